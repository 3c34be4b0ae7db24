' Frames commands into serial packets and checks the replies. ExchangeMessage sends start byte,
' length, command, data and an fnCRC checksum. It returns the error byte plus data only when the
' reply's start byte, echoed command, zero error code and checksum all match. ConfigureReaderBlock
' chains commands 2 and 4. Failures show a message box and yield Nothing or False.
Imports System.IO.Ports
Module Communication

    Public USBComPort As String

    Public Function ExchangeMessage(ByVal command As Byte, ByVal data As Byte(), comPort As SerialPort) As Byte()
        Try

            If comPort Is Nothing OrElse Not comPort.IsOpen Then
                ' If the com port has not been opened, then open the port.
                comPort.PortName = USBComPort
                comPort.Open()
            End If
            ' The message must be large enough to hold: Start byte(1), message length(1), command(1), data, CRC(2)
            Dim msg(data.Length + 4) As Byte
            msg(0) = &H56   ' Start byte
            ' More than 254 data bytes overflow this Byte, ending in the Catch with Nothing.
            msg(1) = CInt(data.Length + 1)    ' Message length (command byte + data bytes) 
            msg(2) = command    ' Command
            If data.Length > 0 Then
                ' Copy the data
                Buffer.BlockCopy(data, 0, msg, 3, data.Length)
            End If

            ' Calculate and write the CRC
            Buffer.BlockCopy(fnCRC(msg, 1, msg.Length - 3), 0, msg, msg.Length - 2, 2)

            comPort.DiscardInBuffer()
            comPort.Write(msg, 0, msg.Length)

            ' Command &HF0 reads no reply; the caller gets three zero bytes.
            If command = &HF0 Then
                Return New Byte(2) {}
            End If

            ' Process the reply 
            Dim replyStartByte As Byte = comPort.ReadByte()
            If replyStartByte <> &H56 Then
                MsgBox(String.Format("Wrong start byte: {0}", replyStartByte))
                Return Nothing
            End If

            Dim replySize As Integer = comPort.ReadByte()
            ' reply holds replySize+1 bytes: the length at index 0, then command, error code and
            ' data as received.
            Dim reply(replySize) As Byte
            reply(0) = replySize    ' The first byte of the message
            For i = 1 To replySize
                reply(i) = comPort.ReadByte()
            Next
            Dim replyCommand As Byte = reply(1)
            If command <> replyCommand Then
                ' check that it is the same command as the one issued previously. 
                MsgBox(String.Format("Wrong command: {0}", replyCommand))
                Return Nothing
            End If
            Dim replyErrorCode As Byte = reply(2)
            If replyErrorCode <> 0 Then
                MsgBox(String.Format("Received Error code: {0} ({1}), Error data: {2}", [Enum].GetName(GetType(ReaderConstants.ReaderErrorCodes), replyErrorCode), replyErrorCode, reply(3)))
                Return Nothing
            End If
            Dim crc(1) As Byte
            crc(0) = comPort.ReadByte()
            crc(1) = comPort.ReadByte()
            ' As in the request, the checksum spans length, command, error code and data but not
            ' the start byte.
            If BitConverter.ToUInt16(crc, 0) <> BitConverter.ToUInt16(fnCRC(reply, 0, reply.Length), 0) Then
                MsgBox("CRC error")
                Return Nothing
            End If

            ' Drops length and command: for replySize 5 this returns 4 bytes, the zero error code
            ' then 3 data bytes.
            Dim exchangeMessageReply(replySize - 2) As Byte
            Buffer.BlockCopy(reply, 2, exchangeMessageReply, 0, replySize - 1)
            Return exchangeMessageReply
        Catch ex As Exception
            MsgBox(String.Format("Communication error: {0}", ex.Message))
        End Try

        Return Nothing
    End Function

    Public Function ConfigureReaderBlock(ByVal block As Byte, ByVal data As Byte(), comPort As SerialPort) As Boolean
        Dim blockData(32) As Byte
        blockData(0) = block
        ' data needs at least 32 bytes or BlockCopy throws; the block number goes first.
        Buffer.BlockCopy(data, 0, blockData, 1, 32)
        Dim reply = ExchangeMessage(2, blockData, comPort)
        If reply Is Nothing OrElse reply(0) <> 0 Then
            Return False
        End If
        reply = ExchangeMessage(4, New Byte() {}, comPort)
        If reply Is Nothing OrElse reply(0) <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>The CRC-16/CCITT of count bytes from offset.</summary>
    Public Function fnCRC(ByVal data As Byte(), ByVal offset As Integer, ByVal count As Integer) As Byte()
        Dim crc As Integer = &HFFFF
        For i = offset To offset + count - 1
            crc = crc Xor (CInt(data(i)) << 8)
            For bit = 1 To 8
                ' Masking with &HFFFF keeps the shifted Integer to 16 bits.
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return BitConverter.GetBytes(CUShort(crc))
    End Function

End Module
