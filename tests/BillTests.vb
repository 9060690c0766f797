Imports 染整行业染化料管理系统

Public Class BillTests
    Public Sub New()
        Reset()
        Login()
    End Sub

    <Fact>
    Public Sub CheckedStocktakeMakesItsLossBill()
        Dim head = "Select FBillID || FBillNo || FCheckBillID || FRemark from Bill_DyeLoss_Base Where FCheckBillID=1"
        Dim lines = "Select string_agg(FOrder || ':' || FMaterielID || ':' || FNumber::int || ':' || FMoney::int, ',' order by FOrder) from Bill_DyeLoss_Detail Where FBillID=10"
        ' Loss bills 8 and 9 already exist, so the new one gets FBillID 10 and the first free
        ' number, DyeLoss1; joined with FCheckBillID 1 and the remark, this reads
        ' "10DyeLoss11...".
        Dim expectedHead = "10DyeLoss11由盘点单PD1自动生成的损溢单，不能对它修改或删除！"
        Assert.True(EasyBill.Check("DyeCheck", 1))
        Assert.Equal(expectedHead, Value(head))
        ' Only stocktake rows with a margin become loss rows: rows 1 and 3 keep their FOrder, and
        ' row 2, with a margin of 0, is left out.
        Assert.Equal("1:1:-2:-20,3:3:1:5", Value(lines))
        Assert.Equal(10, Value("Select FLossBillID from Bill_DyeCheck_Base Where FBillID=1"))
        Cnn.Execute("Update Bill_DyeCheck_Detail set FMarginNumber=4 Where FOrder=3")
        ' Unchecking and checking again rebuilds the loss bill with the same head, now carrying
        ' the new margin of 4 on row 3.
        Assert.True(EasyBill.UnCheck("DyeCheck", 1))
        Assert.True(EasyBill.Check("DyeCheck", 1))
        Assert.Equal(expectedHead, Value(head))
        Assert.Equal("1:1:-2:-20,3:3:4:5", Value(lines))
    End Sub

    <Fact>
    Public Sub FailedLossBillCancelsTheCheck()
        ' Material 0 makes building the loss bill fail, so the check is rolled back: no loss bill
        ' exists, and FCheck1 plus FLossBillID stays 0.
        Cnn.Execute("Update Bill_DyeCheck_Detail set FMaterielID=0 Where FOrder=3")
        EasyBill.BatchProcessing = True
        Assert.False(EasyBill.Check("DyeCheck", 1))
        EasyBill.BatchProcessing = False
        Assert.Equal(0L, Value("Select count(*) from Bill_DyeLoss_Base Where FCheckBillID=1"))
        Assert.Equal(0, Value("Select FCheck1 + FLossBillID from Bill_DyeCheck_Base Where FBillID=1"))
    End Sub

    <Fact>
    Public Sub StorageChangeAsksBeforeClearingTheRows()
        Dim bill = EasyBill.Open("DyeCheck", 1)
        ' The first change is answered No and keeps storage 1 with its three rows; the second is
        ' answered Yes and clears them. Stocktake 2's only row is empty, so its change asks
        ' nothing and Seen stays at two.
        Answer(Reply(DialogResult.No), Reply(DialogResult.Yes))
        Assert.False(EasyBill.ChangeBaseItem(bill, "FStorageID", 2))
        Assert.Equal(1, bill.BaseItemValue("FStorageID"))
        Assert.Equal(3, bill.Grid.Rows.Count)
        Assert.True(EasyBill.ChangeBaseItem(bill, "FStorageID", 2))
        Assert.Equal(2, bill.BaseItemValue("FStorageID"))
        Assert.Equal(0, bill.Grid.Rows.Count)
        Assert.True(EasyBill.ChangeBaseItem(EasyBill.Open("DyeCheck", 2), "FStorageID", 2))
        Assert.Equal(2, Seen.Count)
    End Sub

    <Fact>
    Public Sub MonthEndedBillsAreNotCheckedOrUnchecked()
        MonthEnd(#11/1/2026#)
        ' With no answers queued, each message is closed; the two windows seen are the refusals
        ' for the month-ended stocktake 1 and loss bill 8.
        Answer()
        Assert.False(EasyBill.Check("DyeCheck", 1))
        Assert.False(EasyBill.UnCheck("DyeLoss", 8))
        Assert.Equal(2, Seen.Count)
    End Sub
End Class
