Imports 染整行业染化料管理系统

Public Class ProgramTests
    Public Sub New()
        ' Only the database is rebuilt here; each test logs in itself through Start, with its own
        ' user and answers.
        Reset()
    End Sub

    <Fact>
    Public Sub AdministratorGetsTheMainWindowWithItsMenu()
        Dim title = "", commands As String() = Nothing
        Start("admin", "admin", Sub(f)
                                     title = f.Text
                                     commands = f.MainMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Name).ToArray()
                                 End Sub)
        Assert.Equal(EasyUser.ProgramName, title)
        ' The menu items carry the command names of t_Menu in FOrder order.
        Assert.Equal({"SysInit", "SetMonthEnd", "DyeSavePointStock"}, commands)
    End Sub

    <Fact>
    Public Sub LoginKeepsTheTrialAndChecksThePassword()
        Answer(Typed("admin"), Typed("wrong"))
        ModMain.Main()
        ' The two input boxes and the wrong-password message make three windows, and no main
        ' window follows.
        Assert.Equal(3, Seen.Count)
        ' On Linux, ApplicationData follows XDG_CONFIG_HOME, which Reset points at a new temporary
        ' folder, so the trial's first-use file was created by the login above.
        Dim firstUse = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Easy.Win", "染化料管理.first")
        IO.File.WriteAllText(firstUse, Today.AddDays(-15).ToString("yyyy-MM-dd"))
        Answer(Reply(DialogResult.OK), Typed("admin"), Typed("admin"))
        ModMain.Main()
        ' A first use 15 days back brings up the remaining-days warning before the two input
        ' boxes, so frmMain is the fourth window; at 20 days, only the trial-ended message shows.
        Assert.IsType(Of frmMain)(Seen(3))
        IO.File.WriteAllText(firstUse, Today.AddDays(-20).ToString("yyyy-MM-dd"))
        Answer()
        ModMain.Main()
        Assert.Equal(1, Seen.Count)
    End Sub

    <Fact>
    Public Sub SysInitDeletesBillsAndRestoresOpeningStockForAdministrators()
        Start("zhang", "123", Menu("SysInit"))
        ' User zhang is no administrator, so the initialize window never opens.
        Assert.DoesNotContain(Seen, Function(f) TypeOf f Is frmSysInitialize)
        ' Press clicks the initialize button, and Yes confirms the question.
        Start("admin", "admin", Menu("SysInit"), AddressOf Press, Reply(DialogResult.Yes))
        Assert.Equal(0L, Value("Select (Select count(*) from Bill_DyeCheck_Base)+(Select count(*) from Bill_DyeCheck_Detail)+(Select count(*) from Bill_DyeLoss_Base)+(Select count(*) from Bill_DyeLoss_Detail)+(Select count(*) from Dye_PointStock)"))
        ' Opening quantities 10 and 5 and money 100 and 50 replace the current 7, 9, 70 and 90.
        Assert.Equal(15, CInt(Value("Select sum(FNumber) from Dye_Stock")))
        Assert.Equal(150, CInt(Value("Select sum(FMoney) from Dye_Stock")))
    End Sub

    <Fact>
    Public Sub MonthEndStampsOpenBillsUpToTheMonth()
        MonthEnd(#11/1/2026#)
        ' Ordered by date: loss bill 9 keeps its period, stocktake 1 and loss bill 8 fall within
        ' the month and get 202611, and stocktake 2 lies after it and stays open.
        Assert.Equal("202610,202611,202611,000000", Value("Select string_agg(FPeriod, ',' order by FDate) from (Select FDate, FPeriod from Bill_DyeCheck_Base union all Select FDate, FPeriod from Bill_DyeLoss_Base) b"))
    End Sub

    <Fact>
    Public Sub PointStockSavesTheStockNow()
        Start("admin", "admin", Menu("DyeSavePointStock"), AddressOf Press)
        ' The new snapshot holds the current stock, 7:70 and 9:90, not the opening 10:100 and
        ' 5:50; the older seed snapshot is kept out by the date filter.
        Assert.Equal("1:7:70,2:9:90", Value("Select string_agg(FMaterielID || ':' || FNumber::int || ':' || FMoney::int, ',' order by FMaterielID) from Dye_PointStock Where FDate > current_date"))
    End Sub

    <Fact>
    Public Sub AboutButtonsShowTheProgramsBox()
        Login()
        Answer()
        EasyBase.EventHandler.AboutClick()
        EasyBill.EventHandler.AboutClick()
        EasyReport.EventHandler.AboutClick()
        EasyUser.EventHandler.AboutClick()
        ' Each module's About button raises one box, and every box holds the program name.
        Assert.Equal(4, Seen.Count)
        Assert.All(Seen, Sub(f) Assert.Contains(EasyUser.ProgramName, f.Controls(0).Text))
    End Sub
End Class
