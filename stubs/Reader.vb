' Stand-in for the reader: answers on the serial line args(0), writes configured blocks to args(1).
Imports System.IO
Imports System.IO.Ports

Module Reader

    Sub Main(args As String())
        Dim blocks As New SortedDictionary(Of Byte, String)
        Dim line As New SerialPort(args(0))
        line.Open()
        Dim input As New BinaryReader(line.BaseStream)
        Do
            If input.ReadByte() <> &H56 Then Continue Do
            Dim length = input.ReadByte()
            Dim frame = {length}.Concat(input.ReadBytes(length + 2)).ToArray()
            Dim command = frame(1)
            Dim code = ReaderErrorCodes.NoError
            If Not frame.Skip(length + 1).SequenceEqual(fnCRC(frame, 0, length + 1)) Then
                code = ReaderErrorCodes.CrcError
            ElseIf command = &HF0 Then
                Continue Do
            ElseIf command <> 2 AndAlso command <> 4 Then
                code = ReaderErrorCodes.UnknownCommand
            ElseIf length <> If(command = 2, 34, 1) Then
                code = ReaderErrorCodes.WrongDataLength
            ElseIf command = 2 Then
                blocks(frame(2)) = BitConverter.ToString(frame, 3, 32).Replace("-", "")
            Else
                File.WriteAllLines(args(1), blocks.Select(Function(b) b.Key & " " & b.Value))
            End If
            Dim reply = If(code = 0, New Byte() {2, command, 0}, New Byte() {3, command, code, command})
            For Each b In New Byte() {&H56}.Concat(reply).Concat(fnCRC(reply, 0, reply.Length))
                Threading.Thread.Sleep(9)
                line.Write({b}, 0, 1)
            Next
        Loop
    End Sub

End Module
