''' <summary>Deletes every bill and saved point stock and puts the stock back to its opening values.</summary>
Public Class frmSysInitialize
    Inherits Form
    Private WithEvents btnOK As New Button With {.Text = "初始化", .AutoSize = True}

    Public Sub New()
        Text = "系统初始化"
        Controls.Add(btnOK)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Any answer but Yes leaves all data untouched.
        If MsgBox("系统初始化将删除所有单据及时点库存，并把库存恢复为期初数，是否继续？", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Return
        ' The deletes and the stock reset run in one transaction on Cnn and are committed together
        ' at the end.
        Cnn.BeginTrans()
        For Each table In {"Bill_DyeCheck_Detail", "Bill_DyeCheck_Base", "Bill_DyeLoss_Detail", "Bill_DyeLoss_Base", "Dye_PointStock"}
            Cnn.Execute("Delete from " & table)
        Next
        ' Current quantity and money go back to the opening columns, so a stock of 7 returns to
        ' 10.
        Cnn.Execute("Update Dye_Stock set FNumber=FInitNumber,FMoney=FInitMoney")
        Cnn.CommitTrans()
        MsgBox("系统初始化完成！", MsgBoxStyle.Information)
        Close()
    End Sub
End Class
