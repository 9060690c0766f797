''' <summary>The main window: the platform's menu, with ModProc's handlers bound.</summary>
Public Class frmMain
    Inherits Form

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = EasyUser.ProgramName
        WindowState = FormWindowState.Maximized
        ModProc.Active()
        EasyMenu.ShowMenu(Me)
    End Sub
End Class
