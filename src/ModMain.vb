' Program entry point: it sets the login object's program settings, then calls Login. Only if
' Login succeeds does it copy the resulting main connection, account connection and user ID into
' each shared component and show the main form modally. The components are wired only after Login,
' so none of them holds a connection before a successful login.
Option Strict Off
Option Explicit On

Imports Easy.Win.EasyBase
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyPrint
Imports Easy.Win.EasyReport
Imports Easy.Win.EasyUser
Imports Easy.Win.MainMenu
Imports Easy.Win.EasyWhere

''' <summary>
''' The component instances are created once and shared program-wide through these public fields.
''' </summary>
Module ModMain
    Public EasyUser As New EasyUser
    Public EasyBase As New EasyBase
    Public EasyBill As New EasyBill
    Public EasyWhere As New EasyWhere
    Public EasyReport As New EasyReport
    Public EasyPrint As New EasyPrint
    Public EasyFc As New Easy.Win.EasyFC
    Public EasyMenu As New EasyMenu
    Public Cnn As Easy.Win.EasyDBConnection     '主体数据库连接
    Public CnnAccount As Easy.Win.EasyDBConnection 'Account数据库连接 
    ''' <summary>
    ''' Stays 0 until a login succeeds.
    ''' </summary>
    Public UserID As Integer
    <STAThread()>
    Public Sub Main()
        EasyUser.ProgramName = "中易染整行业染化料配方管理系统"
        EasyUser.SoftKey = "染化料管理"
        EasyUser.TryDays = 20
        EasyUser.TryAdvancePromptDays = 6
        EasyUser.ProgramVersion = "1.0"
        EasyUser.AccountAction = True
        EasyUser.DBName = "dye_rl"
        EasyUser.ClientNameShow = False 'true 显示证书公司
        ' If Login returns False, no component gets a connection, no form is shown, and Main
        ' returns.
        If EasyUser.Login(True) Then  '显示 账户中心        
            Cnn = EasyUser.Connection
            CnnAccount = EasyUser.ConnectionAccount
            UserID = EasyUser.LoginUserID

            EasyBase.ConnectionMain = Cnn
            EasyBase.ConnectionAccount = CnnAccount
            EasyBase.UserID = UserID

            EasyBill.ConnectionMain = Cnn
            EasyBill.ConnectionAccount = CnnAccount
            EasyBill.UserID = UserID

            EasyWhere.ConnectionMain = Cnn
            EasyWhere.ConnectionAccount = CnnAccount
            EasyWhere.UserID = UserID

            EasyReport.ConnectionMain = Cnn
            EasyReport.ConnectionAccount = CnnAccount
            EasyReport.UserID = UserID

            ' EasyPrint and EasyMenu receive only the main connection, not the account connection.
            EasyPrint.Connection = Cnn
            EasyPrint.UserID = UserID
            EasyMenu.UserID = UserID
            EasyMenu.Connection = Cnn
            Dim frm As frmMain = New frmMain
            ' ShowDialog blocks until the main form closes, and then Main returns.
            frm.ShowDialog()
        End If
    End Sub
End Module
