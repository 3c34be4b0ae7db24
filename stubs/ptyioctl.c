/* Stand-in for the modem lines (ioctls TIOCMGET to TIOCMSET) that Mono's SerialPort needs and a
   pseudo-terminal lacks. */
#define _GNU_SOURCE
#include <asm/ioctls.h>
#include <dlfcn.h>
#include <errno.h>

int ioctl(int fd, unsigned long request, int *arg)
{
    int (*real)(int, unsigned long, int *) = dlsym(RTLD_NEXT, "ioctl");
    int result = real(fd, request, arg);
    if (result < 0 && errno == ENOTTY && request >= TIOCMGET && request <= TIOCMSET) {
        if (request == TIOCMGET)
            *arg = 0;
        return 0;
    }
    return result;
}
