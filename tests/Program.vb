Imports 染整行业染化料管理系统

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the program on a fresh dye_rl and answers its windows as a user would.</summary>
Module Program
    ' Stocktake 1 (its middle row without margin) and loss bill 8 in November, stocktake 2 with one
    ' empty row in December, loss bill 9 month-ended; user 2 is no administrator.
    Public Const Data = "
insert into t_Employee values (2, '张三', 'ZS', 0), (3, '王五', 'WW', 0);
insert into t_User values (2, 'zhang', '123', 2, 0);
insert into Base_Storage values (1, '原料仓');
insert into Base_Dye (FID, FName) values (1, '活性红'), (2, '活性黄'), (3, '活性蓝');
insert into Dye_Stock values (1, 1, 10, 100, 7, 70), (2, 1, 5, 50, 9, 90);
insert into Dye_PointStock values ('2026-10-31', 1, 1, 10, 100);
insert into Bill_DyeCheck_Base (FBillID, FBillNo, FDate, FStorageID) values (1, 'PD1', '2026-11-15', 1), (2, 'PD2', '2026-12-05', 1);
insert into Bill_DyeCheck_Detail values (1, 1, 1, 10, -2, -20), (1, 2, 2, 10, 0, 0), (1, 3, 3, 5, 1, 5), (2, 1, 0, 0, 0, 0);
insert into Bill_DyeLoss_Base (FBillID, FBillNo, FBillType, FDate, FStorageID, FPeriod) values (9, 'DyeLoss9', 'DyeLoss', '2026-10-20', 1, '202610'), (8, 'DyeLoss8', 'DyeLoss', '2026-11-01', 1, '000000');
insert into Bill_DyeLoss_Detail values (9, 1, 1, 1, 10, 10);"

    ''' <summary>Every window answered, in order.</summary>
    Public Seen As New List(Of Form)
    Private Answers As Queue(Of Action(Of Form))
    Private WithEvents Clock As Timer

    ''' <summary>A fresh dye_rl, and a fresh user folder for the trial's first use.</summary>
    Public Sub Reset()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName)
        Dim server = Environment.GetEnvironmentVariable("EASY_SERVER")
        Using c As New Npgsql.NpgsqlConnection(server & ";Database=postgres")
            c.Open()
            Call New Npgsql.NpgsqlCommand("drop database if exists dye_rl with (force)", c).ExecuteNonQuery()
            Call New Npgsql.NpgsqlCommand("create database dye_rl", c).ExecuteNonQuery()
            c.ChangeDatabase("dye_rl")
            Call New Npgsql.NpgsqlCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dye_rl.sql")) & Data, c).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Each window that comes up takes the next answer; when none are left, windows are closed.</summary>
    Public Sub Answer(ParamArray Acts() As Action(Of Form))
        Seen.Clear()
        Answers = New Queue(Of Action(Of Form))(Acts)
        If Clock IsNot Nothing Then Clock.Dispose()
        Clock = New Timer With {.Interval = 200, .Enabled = True}
    End Sub

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles Clock.Tick
        If Application.OpenForms.Count = 0 Then Return
        Dim f = Application.OpenForms(Application.OpenForms.Count - 1)
        If Not f.Visible OrElse Seen.Contains(f) AndAlso Answers.Count > 0 Then Return
        If Not Seen.Contains(f) Then Seen.Add(f)
        f.BeginInvoke(If(Answers.Count > 0, Answers.Dequeue(), Sub(x As Form) x.Close()), f)
    End Sub

    ''' <summary>Logs in through ModMain.Main; the answers after the login's start with the main window.</summary>
    Public Sub Start(User As String, Password As String, ParamArray Acts() As Action(Of Form))
        Answer({Typed(User), Typed(Password)}.Concat(Acts).ToArray())
        ModMain.Main()
    End Sub

    Public Sub Login()
        Start("admin", "admin")
    End Sub

    Public Function Typed(Text As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of TextBox).First().Text = Text
                   f.DialogResult = DialogResult.OK
               End Sub
    End Function

    Public Function Reply(Result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = Result
    End Function

    Public Function Menu(Command As String) As Action(Of Form)
        Return Sub(f) f.MainMenuStrip.Items(Command).PerformClick()
    End Function

    Public Sub MonthEnd(Month As Date)
        Start("admin", "admin", Menu("SetMonthEnd"), Sub(f)
                                                          f.Controls.OfType(Of DateTimePicker).First().Value = Month
                                                          Press(f)
                                                      End Sub)
    End Sub

    Public Sub Press(f As Form)
        f.Controls.OfType(Of Button).First().PerformClick()
    End Sub

    Public Function Value(Sql As String) As Object
        Return Cnn.GetSingleValue(Sql)
    End Function
End Module
