Imports System.IO.Ports
Imports System.Runtime.Remoting.Metadata.W3cXsd2001
Imports System.Windows.Forms

Public Class MainForm
    Inherits Form

    Friend Port As New ComboBox
    ''' <summary>
    ''' The port name is never set on this object here; each click copies the chosen name into
    ''' USBComPort before passing this port to the reader call.
    ''' </summary>
    Friend ComPort As New SerialPort With {.ReadTimeout = 2000}
    Friend Block As New TextBoxNumeric
    ''' <summary>
    ''' 64 hex digits make the 32 data bytes of one block, and Configure_Click refuses any other
    ''' length.
    ''' </summary>
    Friend BlockData As New TextBoxHex With {.MaxLength = 64, .Width = 450}
    Friend WithEvents Configure As New Button With {.Text = "Configure"}
    ''' <summary>
    ''' Two hex digits are one command byte, which Send_Click parses in base 16, so "F0" becomes
    ''' 240.
    ''' </summary>
    Friend Command As New TextBoxHex With {.MaxLength = 2}
    Friend Data As New TextBoxHex
    Friend WithEvents Send As New Button With {.Text = "Send"}

    Shared Sub Main()
        Application.Run(New MainForm)
    End Sub

    Sub New()
        Text = "PROX USB X Configurator"
        AutoSize = True
        ' The list is filled once, when the form is built, so ports that appear later are not
        ' listed, though a name can still be typed into the box.
        Port.Items.AddRange(SerialPort.GetPortNames())
        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}
        panel.Controls.AddRange({New Label With {.Text = "Port"}, Port, New Label With {.Text = "Block"}, Block,
            New Label With {.Text = "Block data"}, BlockData, Configure, New Label With {.Text = "Command"}, Command,
            New Label With {.Text = "Data"}, Data, Send})
        Controls.Add(panel)
    End Sub

    Private Sub Configure_Click() Handles Configure.Click
        If Block.Text = "" OrElse BlockData.TextLength <> 64 Then
            MsgBox("Enter the block and 64 hex digits.")
            Return
        End If
        USBComPort = Port.Text
        ' SoapHexBinary turns the 64 digits into 32 bytes, for example "0102…" into {1, 2, …}, and
        ' the Boolean result picks which message is shown.
        MsgBox(If(ConfigureReaderBlock(Block.Text, SoapHexBinary.Parse(BlockData.Text).Value, ComPort), "Block configured", "Block not configured"))
    End Sub

    Private Sub Send_Click() Handles Send.Click
        If Command.Text = "" Then
            MsgBox("Enter the command.")
            Return
        End If
        USBComPort = Port.Text
        Dim reply = ExchangeMessage(Convert.ToByte(Command.Text, 16), SoapHexBinary.Parse(Data.Text).Value, ComPort)
        ' A Nothing reply shows nothing here; any other reply is shown as dash-separated hex, so
        ' {0, 0, 0} appears as "00-00-00".
        If reply IsNot Nothing Then MsgBox(BitConverter.ToString(reply))
    End Sub

End Class
