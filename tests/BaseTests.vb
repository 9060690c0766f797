Imports 染整行业染化料管理系统

''' <summary>
''' Each test starts from a rebuilt dye_rl holding Program.Data and a fresh admin login, so no test
''' sees another's changes.
''' </summary>
Public Class BaseTests
    Public Sub New()
        Reset()
        Login()
    End Sub

    <Fact>
    Public Sub EmployeesWithUsersAndStockedDyesAreNotDeleted()
        EasyBase.BatchProcessing = True
        Assert.False(EasyBase.Delete("Emp", 2, False))
        Assert.True(EasyBase.Delete("Emp", 2, True))
        Assert.True(EasyBase.Delete("Emp", 3, False))
        Assert.False(EasyBase.Delete("Dye", 1, False))
        ' Expects "21", which is FID 2 joined with FDisabled 1: employee 2 has a user and could
        ' only be disabled, while employee 3 was deleted.
        Assert.Equal("21", Value("Select string_agg(FID || '' || FDisabled, ',') from t_Employee Where FID > 1"))
        ' Dye 1 has stock, so all three dyes remain.
        Assert.Equal(3L, Value("Select count(*) from Base_Dye"))
    End Sub

    <Fact>
    Public Sub EditorsSpellTheirNames()
        Dim employee As New Easy.Win.DataEditor, client As New Easy.Win.DataEditor
        EasyBase.ChangeItem("Emp", employee, "FName", "张三")
        EasyBase.ChangeItem("Client", client, "FShortName", "华纺B厂")
        Assert.Equal("ZS", employee.ItemValue("FName_Spell"))
        ' The client's spelling comes from its short name, and the Latin B is kept as it is,
        ' giving HFBC.
        Assert.Equal("HFBC", client.ItemValue("FName_Spell"))
    End Sub

    <Fact>
    Public Sub ImportedItemsGetTheirSpelling()
        EasyBase.Import("Emp", New Easy.Win.DataEditor From {{"FName", "李四"}})
        EasyBase.Import("Provider", New Easy.Win.DataEditor From {{"FShortName", "恒信化工"}})
        ' The imported employee gets FID 4, one past the highest existing FID of 3; providers keep
        ' the spelling in FNameSpell, not FName_Spell.
        Assert.Equal("LS", Value("Select FName_Spell from t_Employee Where FID=4"))
        Assert.Equal("HXHG", Value("Select FNameSpell from Base_Provider"))
    End Sub
End Class
