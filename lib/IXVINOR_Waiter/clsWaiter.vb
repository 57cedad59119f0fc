Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A small topmost window asking the user to wait while a treatment runs.
''' </summary>
Public Class clsWaiter

    Private Window As Form
    Private Text As Label

    ''' <summary>
    ''' Shows pText. pPosition places the window on the screen: its first letter vertically (T top,
    ''' C centre, B bottom), its second horizontally (L left, C centre, R right).
    ''' </summary>
    Public Sub Show(ByVal pText As String, ByVal pPosition As String)
        If Window Is Nothing Then
            Window = New Form With {.FormBorderStyle = FormBorderStyle.None, .TopMost = True, .ShowInTaskbar = False,
                .StartPosition = FormStartPosition.Manual, .Size = New Size(280, 70), .BackColor = Color.White}
            Text = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
            Window.Controls.Add(Text)
        End If
        Text.Text = pText
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Window.Top = area.Top + CInt((area.Height - Window.Height) * Math.Max(0, "TCB".IndexOf(pPosition(0))) / 2)
        Window.Left = area.Left + CInt((area.Width - Window.Width) * Math.Max(0, "LCR".IndexOf(pPosition(1))) / 2)
        Window.Show()
        Window.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub Close()
        If Window Is Nothing Then Exit Sub
        Window.Close()
        Window = Nothing
    End Sub

End Class
