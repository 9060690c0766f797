''' <summary>Stamps every bill up to the end of the chosen month with that month's period.</summary>
Public Class frmSetMonthEnd
    Inherits Form
    Private dtpMonth As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM"}
    Private WithEvents btnOK As New Button With {.Text = "月结", .Top = 30}

    Public Sub New()
        Text = "月结"
        Controls.Add(dtpMonth)
        Controls.Add(btnOK)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Gives the last day of the picked month, whatever day was picked: for month 11 it takes
        ' the first of the next month and steps back one day to the 30th.
        Dim monthEnd = New Date(dtpMonth.Value.Year, dtpMonth.Value.Month, 1).AddMonths(1).AddDays(-1)
        Dim count = 0
        For Each table In {"Bill_DyeCheck_Base", "Bill_DyeLoss_Base"}
            ' Only bills still open (period '000000') dated up to that day get the period, such as
            ' "202611", while bills already ended keep theirs; count adds up both tables.
            count += Cnn.Execute("Update " & table & " set FPeriod=@p0 Where FDate<=@p1 And FPeriod='000000'", Format(monthEnd, "yyyyMM"), monthEnd)
        Next
        MsgBox("已月结 " & count & " 张单据。", MsgBoxStyle.Information)
        Close()
    End Sub
End Class
