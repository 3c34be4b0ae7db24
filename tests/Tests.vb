Imports System.IO.Ports
Imports System.Reflection
Imports System.Windows.Forms
Imports PROX_USB_X_Configurator
Imports Xunit

Public Class Tests

    ''' <summary>
    ''' PTY names a directory whose entries the tests open as serial devices and read as the file of
    ''' configured blocks.
    ''' </summary>
    Private ReadOnly Pty As String = Environ("PTY")
    Private Const Hidden = BindingFlags.NonPublic Or BindingFlags.Instance

    ' The keys that box lets through
    Private Shared Function Passed(box As TextBox, keys As String) As String
        ' The protected OnKeyPress is invoked through reflection for each key, and only keys the
        ' box leaves unhandled are kept.
        Return String.Concat(keys.Where(Function(key)
            Dim e As New KeyPressEventArgs(key)
            GetType(TextBox).GetMethod("OnKeyPress", Hidden).Invoke(box, {e})
            Return Not e.Handled
        End Function))
    End Function

    ' The text of the last message box that action opens, closing each
    Private Shared Function MessageOf(action As Action) As String
        Dim text As String = Nothing
        ' The timer ticks on the UI thread while the message box runs its modal loop, so it can
        ' read and close the box; without it, action would block.
        Dim timer As New Timer With {.Enabled = True}
        AddHandler timer.Tick, Sub()
            ' The boxes are copied to a list first because closing them changes OpenForms during
            ' the loop.
            For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                text = box.GetType().GetField("msgbox_text", Hidden).GetValue(box)
                box.Close()
            Next
        End Sub
        action()
        timer.Stop()
        Return text
    End Function

    <Fact>
    Sub InputBoxesLetOnlyTheirKeysThrough()
        ' The keys sit on both sides of each allowed range ('/' and ':' around the digits, '@' and
        ' 'G' around A–F, '`' and 'g' around a–f), alongside space, backspace and Ctrl+C.
        Dim keys = "09AFaf/:@G`g " & vbBack & ChrW(3)
        Assert.Equal("09AFaf" & vbBack & ChrW(3), Passed(New TextBoxHex, keys))
        Assert.Equal("09" & vbBack & ChrW(3), Passed(New TextBoxNumeric, keys))
    End Sub

    <Fact>
    Sub ExchangeMessageRefusesBadReplies()
        USBComPort = Pty & "/line"
        ' The peer acts as the reader on the far end, and port gets no name, so the exchange must
        ' take the device from USBComPort.
        Dim peer As New SerialPort(Pty & "/peer") With {.ReadTimeout = 5000}, port As New SerialPort With {.ReadTimeout = 2000}
        peer.Open()
        ' Each answer breaks one check: start byte 0x55 is 85, command 2 differs from the 1 that
        ' was sent, and the last frame's CRC bytes are wrong.
        For Each answer In {(New Byte() {&H55}, "Wrong start byte: 85"), (New Byte() {&H56, 2, 2, 0}, "Wrong command: 2"),
                            (New Byte() {&H56, 2, 1, 0, 0, 0}, "CRC error")}
            Dim peerAnswers = Task.Run(Sub()
                ' The request for command 1 with no data is the start byte, length 1, the command
                ' and two CRC bytes.
                Assert.Equal(New Byte() {&H56, 1, 1, &H1F, &H3E}, Enumerable.Range(0, 5).Select(Function(i) CByte(peer.ReadByte())))
                peer.Write(answer.Item1, 0, answer.Item1.Length)
            End Sub)
            Assert.Equal(answer.Item2, MessageOf(Sub() Assert.Null(ExchangeMessage(1, {}, port))))
            ' Waiting lets a failed assertion in the peer task fail the test.
            peerAnswers.Wait()
        Next
    End Sub

    <Fact>
    Sub ConfigureWritesBlocksToTheReader()
        Dim form As New MainForm
        form.Show()
        form.Port.Text = Pty & "/port"
        form.Block.Text = "1"
        ' Block is filled but BlockData is empty, so the guard's "Enter" message appears.
        Assert.StartsWith("Enter", MessageOf(AddressOf form.Configure.PerformClick))
        Dim expected As New List(Of String)
        For Each block In {1, 7}
            form.Block.Text = block
            ' The data counts up from the block number, so block 7 gives 07, 08, …, 26 in hex.
            form.BlockData.Text = String.Concat(Enumerable.Range(block, 32).Select(Function(b) b.ToString("X2")))
            Assert.Equal("Block configured", MessageOf(AddressOf form.Configure.PerformClick))
            expected.Add(block & " " & form.BlockData.Text)
        Next
        ' The reader file lists the blocks by number, so the expected lines follow the loop order
        ' 1, 7.
        Assert.Equal(expected, IO.File.ReadAllLines(Pty & "/blocks.txt"))
    End Sub

    <Fact>
    Sub SendShowsTheReply()
        Dim form As New MainForm
        form.Show()
        form.Port.Text = Pty & "/port"
        form.Command.Text = "F0"
        Assert.Equal("00-00-00", MessageOf(AddressOf form.Send.PerformClick))
        form.Command.Text = "07"
        ' An unknown command must produce a message naming the UnknownCommand error code.
        Assert.Contains("UnknownCommand", MessageOf(AddressOf form.Send.PerformClick))
    End Sub

End Class
