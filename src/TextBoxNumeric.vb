' Text box that discards keys other than 0–9, backspace (8) and Ctrl+C (3) by marking them
' handled.
Imports System.Windows.Forms
Public Class TextBoxNumeric
    Inherits TextBox

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Dim theChar = Asc(e.KeyChar)

        'Allows Only Numbers & Backspace & paste & copy
        e.Handled = Not(theChar > 47 And theChar < 58 Or theChar = 8 Or theChar = 3)

        MyBase.OnKeyPress(e)
    End Sub
End Class
