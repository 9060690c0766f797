''' <summary>Saves the dye stock as it stands now.</summary>
Public Class frmSaveDyePointStock
    Inherits Form
    Private WithEvents btnOK As New Button With {.Text = "保存时点库存", .AutoSize = True}

    Public Sub New()
        Text = "保存染料时点库存"
        Controls.Add(btnOK)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Copies every Dye_Stock row as it stands into Dye_PointStock under the server's current
        ' time, so earlier snapshots are kept; count is the number of rows copied.
        Dim count = Cnn.Execute("Insert into Dye_PointStock(FDate,FMaterielID,FStorageID,FNumber,FMoney) Select @p0,FMaterielID,FStorageID,FNumber,FMoney from Dye_Stock", EasyUser.GetServerDate)
        MsgBox("已保存 " & count & " 条染料库存。", MsgBoxStyle.Information)
        Close()
    End Sub
End Class
