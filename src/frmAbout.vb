''' <summary>
''' Shows the program's name and version above an OK button. The button also answers the Enter key
''' and closes the dialog with OK.
''' </summary>
Public Class frmAbout
    Inherits Form

    Public Sub New()
        Dim ok As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Top = 60}
        Text = "关于"
        Controls.Add(New Label With {.Text = EasyUser.ProgramName & vbCrLf & "版本 " & EasyUser.ProgramVersion, .AutoSize = True})
        Controls.Add(ok)
        AcceptButton = ok
    End Sub
End Class
