' Text box that swallows every key except 0–9, A–F, a–f, backspace (8) and Ctrl+C (3).
Imports System.Windows.Forms
Public Class TextBoxHex
    Inherits TextBox

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Dim theChar = Asc(e.KeyChar)
        'Allows Only Hex & Backspace & paste & copy
        e.Handled = Not((theChar > 47 And theChar < 58) Or (theChar > 64 And theChar < 71) Or (theChar > 96 And theChar < 103) Or theChar = 8 Or theChar = 3)
        MyBase.OnKeyPress(e)
    End Sub

End Class
