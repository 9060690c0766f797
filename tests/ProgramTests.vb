Imports 染整行业染化料管理系统

Public Class ProgramTests
    Public Sub New()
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
        Assert.Equal({"SysInit", "SetMonthEnd", "DyeSavePointStock"}, commands)
    End Sub

    <Fact>
    Public Sub SysInitDeletesBillsAndRestoresOpeningStock()
        Start("admin", "admin", Menu("SysInit"), AddressOf Press, Reply(DialogResult.Yes))
        Assert.Equal(0L, Value("Select (Select count(*) from Bill_DyeCheck_Base)+(Select count(*) from Bill_DyeCheck_Detail)+(Select count(*) from Bill_DyeLoss_Base)+(Select count(*) from Bill_DyeLoss_Detail)+(Select count(*) from Dye_PointStock)"))
        Assert.Equal(15, CInt(Value("Select sum(FNumber) from Dye_Stock")))
        Assert.Equal(150, CInt(Value("Select sum(FMoney) from Dye_Stock")))
    End Sub
End Class
