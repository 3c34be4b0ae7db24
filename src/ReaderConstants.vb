''' <summary>
''' Byte error codes for reader replies, from success to CRC mismatch.
''' </summary>
Module ReaderConstants

    Public Enum ReaderErrorCodes As Byte
        NoError = 0
        UnknownCommand = 1
        WrongDataLength = 2
        CrcError = 3
    End Enum

End Module
