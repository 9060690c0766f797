' Attaches handlers to the framework's bill, report, user, base-data, condition and menu event
' sources through shared WithEvents fields, and adds this dye-stock application's own rules to
' them. Checking a stock-count bill rebuilds its linked loss bill from the grid rows that have a
' non-zero margin. Base-data handlers block some deletions and keep the phonetic spelling columns
' in step with names. After a new account database is created, each storage's dye stock is
' recalculated and split between the history account and the new one. Menu commands open the
' initialisation, month-end and stock-saving forms.
Imports System.Data.SqlClient
Imports Easy.Win
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyUser
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyReport
Imports Easy.Win.MainMenu
Imports Easy.Win.EasyFC

Module ModProc
    ''' <summary>
    ''' The body is empty, but calling it is the first access to the module, which runs the shared
    ''' field initialisers below and so hooks up every Handles clause in this module.
    ''' </summary>
    Public Sub Active()

    End Sub

    ' 所有开发语言的事件定义
    ' 单据系统事件
    Private WithEvents BillEvent As Easy.Win.EasyBill.EventHandler = EasyBill.EventHandler
    ' 报表系统事件
    Private WithEvents ReportEvent As Easy.Win.EasyReport.EventHandler = EasyReport.EventHandler
    ' 系统管理事件
    Private WithEvents UserEvent As Easy.Win.EasyUser.EventHandler = EasyUser.EventHandler
    ' 数据字典事件
    Private WithEvents BaseEvent As Easy.Win.EasyBase.EventHandler = EasyBase.EventHandler
    ' 灵活条件事件
    Private WithEvents WhereEvent As Easy.Win.EasyWhere.EventHandler = EasyWhere.EventHandler
    ' 主菜单事件
    Private WithEvents MenuEvent As Easy.Win.MainMenu.EventHandler = EasyMenu.EventHandler

    '--单据模板事件
    Private Sub BillEvent_AfterCheck1(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CancelEventArgs) Handles BillEvent.AfterCheck1
        ' Only stock-count bills get a loss bill. An FLossBillID of 0 on the header means none has
        ' been generated yet; any other value is the loss bill to overwrite.
        If e.TemplateID = "DyeCheck" Then
            Dim FLossBillID As Integer = CInt(CType(e.DataWindow, DataWindow).BaseItemValue("FLossBillID"))
            Try
                Dim FBillNo As String
                ' A first check allocates a new key and bill number. A later check keeps the old
                ' ID and number, deletes the old rows and inserts them again, so the reference on
                ' the count bill stays valid.
                If FLossBillID = 0 Then
                    FLossBillID = CInt(EasyUser.GetDBKey("Bill_DyeLoss_Base", "FBillID", Easy.Win.EasyUser.DBKeyDataType.System, "自动", "", "", False, True, Easy.Win.EasyUser.DBKeyAddOrEdit.Add, "", "", "", "此代码已使用！"))
                    FBillNo = EasyUser.GetBillNo("DyeLoss", "自动", "", False, True, Easy.Win.EasyUser.DBKeyAddOrEdit.Add, "", "", "此单号已使用！")
                Else
                    ' 删除原有的单据头和单据体
                    FBillNo = Cnn.GetSingleValue("Select FBillNo from Bill_DyeLoss_Base Where FBillID=" & FLossBillID)
                    Cnn.Execute("Delete from Bill_DyeLoss_Base Where FBillID=" & FLossBillID)
                    Cnn.Execute("Delete from Bill_DyeLoss_Detail Where FBillID=" & FLossBillID)
                End If
                ' 增加单据头
                Dim sql As String = "Insert into Bill_DyeLoss_Base(FBillID,FBillNo,FBillType,FDate,FStorageID,FMaker,FMakeDate,FDisabled,FCheck1,FChecker1,FCheckDate1,FRemark,FCheckBillID)" & _
                    "Values(" & FLossBillID & ",'" & _
                    EasyFC.SQLEncode(FBillNo & "") & "','DyeLoss','" & _
                EasyFC.SQLEncode(CType(e.DataWindow, DataWindow).BaseItemValue("FDate") & "") & "'," & _
                CType(e.DataWindow, DataWindow).BaseItemValue("FStorageID") & ",'" & _
                EasyFC.SQLEncode(EasyUser.GetLoginUserRealName & "") & "','" & _
                EasyFC.SQLEncode(CType(e.DataWindow, DataWindow).BaseItemValue("FMakeDate") & "") & "',0,0,'" & _
                EasyFC.SQLEncode(EasyUser.GetLoginUserRealName & "") & "','" & _
                Format(EasyUser.GetServerDate, "yyyy-MM-dd") & "','由盘点单" & EasyFC.SQLEncode(CType(e.DataWindow, DataWindow).BaseItemValue("FBillNo") & "") & "自动生成的损溢单，不能对它修改或删除！'," & _
                e.BillID & ")"
                ' The header is written as already checked by the login user on the server date.
                ' Its remark names the source count bill, and FCheckBillID = e.BillID links it
                ' back to that bill.
                Cnn.Execute(sql)
                ' 增加单据体
                With CType(e.DataWindow, DataWindow).Grid
                    Dim idx As Integer
                    For idx = 0 To .Rows.Count - 1
                        ' Rows whose quantity margin and money margin are both 0 are skipped. For
                        ' example, a row with FMarginNumber 0 and FMarginMoney 5.2 is still
                        ' written.
                        If .Item(idx, "FMarginNumber", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) <> 0 Or .Item(idx, "FMarginMoney", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) <> 0 Then
                            ' FOrder is the grid position plus one, so it can have gaps: if only
                            ' grid rows 0 and 2 qualify, they are stored with FOrder 1 and 3.
                            sql = "Insert into Bill_DyeLoss_Detail(FBillID,FOrder,FMaterielID,FNumber,FPrice,FMoney)values(" & FLossBillID & "," & _
                                idx + 1 & "," & _
                                .Item(idx, "FMaterielID", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) & "," & _
                                .Item(idx, "FMarginNumber", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) & "," & _
                                .Item(idx, "FPrice", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) & "," & _
                                .Item(idx, "FMarginMoney", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) & ")"
                            Cnn.Execute(sql)
                        End If
                    Next
                End With
                ' 更新盘点单据头的相关引用字段
                Cnn.Execute("Update Bill_DyeCheck_Base set FLossBillID=" & FLossBillID & " Where FBillID=" & e.BillID)
            Catch ex As Exception
                ' Cancelling the check and rolling back the transaction on Cnn reports a failure
                ' of the whole step. The message box is suppressed during batch runs, but the
                ' cancel still applies.
                e.Cancel = True
                Cnn.RollbackTrans()
                If Not EasyBill.BatchProcessing Then
                    MsgBox("自动生成损溢单时出错，信息：" & ex.Message, MsgBoxStyle.Exclamation)
                End If
            End Try
        End If
    End Sub
    ' 基础资料非活动事件
    Private Sub BillEvent_BaseItemBeforeValueChanged(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.BaseItemBeforeValueChangedEventArgs) Handles BillEvent.BaseItemBeforeValueChanged
        ' Changing the storage of a count bill invalidates the rows already entered, so the user
        ' is asked before they are cleared.
        If e.TemplateID = "DyeCheck" AndAlso e.Name = "FStorageID" Then
            ' AndAlso binds tighter than Or, so the test is (exactly one row whose FMaterielID >
            ' 0) or (more than one row). A single blank row with FMaterielID 0 changes without a
            ' prompt.
            If CType(e.DataWindow, DataWindow).Grid.Rows.Count = 1 AndAlso CType(e.DataWindow, DataWindow).Grid.Item(0, "FMaterielID", Easy.Win.EasyGrid.BufferNameEnum.Primary, True) > 0 Or CType(e.DataWindow, DataWindow).Grid.Rows.Count > 1 Then
                If MsgBox("更改盘点仓库将清除表格内所有已输入的盘点数据，是否更改？", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    CType(e.DataWindow, DataWindow).Grid.Rows.DeleteAll()
                Else
                    ' Answering No cancels the change, so the storage keeps its old value and the
                    ' grid is left untouched.
                    e.Cancel = True
                End If
            End If
        End If
    End Sub


    '--基础资料单据事件
    Private Sub BaseEvent_BasicBeforeDelete(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.BasicDeleteEventArgs) Handles BaseEvent.BasicBeforeDelete
        ' Only physical deletes are checked; a logical delete always passes. Any count above 0
        ' cancels the delete, with the message shown only outside batch processing.
        If e.ItemClassID = "Emp" Then
            If Not e.LogicDelete AndAlso Cnn.GetSingleValue("Select count(*) from t_User Where FEmpID=" & e.ItemID) > 0 Then
                If Not EasyBase.BatchProcessing Then
                    MsgBox("该职员建立有相关的操作用户，请先使用管理员身份将该职员的相关用户名删除！", MsgBoxStyle.Exclamation, "提示")
                End If
                e.Cancel = True
            End If
        ElseIf e.ItemClassID = "Dye" Then
            ' A dye that has rows in Dye_Stock cannot be physically deleted.
            If Not e.LogicDelete AndAlso Cnn.GetSingleValue("Select count(*) from Dye_Stock Where FMaterielID=" & e.ItemID) > 0 Then
                If Not EasyBase.BatchProcessing Then
                    MsgBox("该染料存在期初数，不能删除！", MsgBoxStyle.Exclamation, "提示")
                End If
                e.Cancel = True
            End If
        End If
    End Sub
    Private Sub BaseEvent_BasicItemPropChanged(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.BasicItemPropChangedEventArgs) Handles BaseEvent.BasicItemPropChanged
        ' Employees, materials and dyes derive their spelling from FName, while providers and
        ' clients derive it from FShortName. Edits to other fields do nothing here.
        If e.ItemClassID = "Emp" OrElse e.ItemClassID = "Mat" OrElse e.ItemClassID = "Dye" Then
            Select Case e.FieldName
                Case "FName"
                    e.DataEditor.ItemValue("FName_Spell") = EasyFC.GetChineseSpell(CType(e.NewValue, String))
            End Select
        ElseIf e.ItemClassID = "Provider" OrElse e.ItemClassID = "Client" Then
            Select Case e.FieldName
                Case "FShortName"
                    e.DataEditor.ItemValue("FName_Spell") = EasyFC.GetChineseSpell(CType(e.NewValue, String))
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Imported items skip the editor event above, so after each import the spelling is recomputed
    ''' from the name just stored. The employee table uses column FName_Spell; the other tables use
    ''' FNameSpell.
    ''' </summary>
    Private Sub BaseEvent_OnImportBasicDataItemComplete(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.OnImportBasicDataItemCompleteEventArgs) Handles BaseEvent.OnImportBasicDataItemComplete
        If e.ItemClassID = "Emp" Then
            Cnn.Execute("Update t_Employee set FName_Spell='" & EasyFC.SQLEncode(EasyFC.GetChineseSpell(CType(Cnn.GetSingleValue("Select FName from t_Employee Where FID=" & e.ItemID), String))) & "' Where FID=" & e.ItemID)
        ElseIf e.ItemClassID = "Mat" Then
            Cnn.Execute("Update Base_Materiel set FNameSpell='" & EasyFC.SQLEncode(EasyFC.GetChineseSpell(CType(Cnn.GetSingleValue("Select FName from Base_Materiel Where FID=" & e.ItemID), String))) & "' Where FID=" & e.ItemID)
        ElseIf e.ItemClassID = "Dye" Then
            Cnn.Execute("Update Base_Dye set FNameSpell='" & EasyFC.SQLEncode(EasyFC.GetChineseSpell(CType(Cnn.GetSingleValue("Select FName from Base_Dye Where FID=" & e.ItemID), String))) & "' Where FID=" & e.ItemID)
        ElseIf e.ItemClassID = "Client" Then
            Cnn.Execute("Update Base_Client set FNameSpell='" & EasyFC.SQLEncode(EasyFC.GetChineseSpell(CType(Cnn.GetSingleValue("Select FShortName from Base_Client Where FID=" & e.ItemID), String))) & "' Where FID=" & e.ItemID)
        ElseIf e.ItemClassID = "Provider" Then
            Cnn.Execute("Update Base_Provider set FNameSpell='" & EasyFC.SQLEncode(EasyFC.GetChineseSpell(CType(Cnn.GetSingleValue("Select FShortName from Base_Provider Where FID=" & e.ItemID), String))) & "' Where FID=" & e.ItemID)
        End If

    End Sub
    ''' <summary>
    ''' This is one of four identical about handlers (base, bill, report, user). Each shows frmAbout
    ''' modally and then sets e.UnDoDefault.
    ''' </summary>
    Private Sub BaseEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.CommandClickEventArgs) Handles BaseEvent.OnAboutClick
        Dim FmAbout As New frmAbout
        FmAbout.ShowDialog()
        FmAbout = Nothing
        e.UnDoDefault = True
    End Sub
    '--业务单据事件
    Private Sub BillEvent_BeforeCheck(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CheckEventArgs) Handles BillEvent.BeforeCheck
        ' A template without an FPeriod editor is never blocked. Otherwise any period other than
        ' "000000" marks the data as already month-closed, and checking is refused.
        If CType(e.DataWindow, DataWindow).BaseItemEditor("FPeriod") IsNot Nothing AndAlso CType(e.DataWindow, DataWindow).BaseItemValue("FPeriod") <> "000000" Then
            MsgBox("当前数据已经月结，不能审核！", MsgBoxStyle.Exclamation, "提示")
            e.Cancel = True
        End If

    End Sub
    Private Sub BillEvent_BeforeUnCheck(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.BeforeUnCheckEventArgs) Handles BillEvent.BeforeUnCheck
        ' This applies the same month-closed rule as BeforeCheck, but to un-checking.
        If CType(e.DataWindow, DataWindow).BaseItemEditor("FPeriod") IsNot Nothing AndAlso CType(e.DataWindow, DataWindow).BaseItemValue("FPeriod") <> "000000" Then
            MsgBox("当前数据已经月结，不能反审核！", MsgBoxStyle.Exclamation, "提示")
            e.Cancel = True
        End If
    End Sub
    Private Sub BillEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CommandClickEventArgs) Handles BillEvent.OnAboutClick
        Dim FmAbout As New frmAbout
        FmAbout.ShowDialog()
        FmAbout = Nothing
        e.UnDoDefault = True
    End Sub
    '--报表事件
    Private Sub ReportEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyReport.EventHandler.CommandClickEventArgs) Handles ReportEvent.OnAboutClick
        Dim FmAbout As New frmAbout
        FmAbout.ShowDialog()
        FmAbout = Nothing
        e.UnDoDefault = True
    End Sub
    ' 用户事件
    Private Sub UserEvent_OnAfterCreateAccountDB(ByVal sender As Object, ByVal e As Easy.Win.EasyUser.EventHandler.AfterCreateAccountDBEventArgs) Handles UserEvent.OnAfterCreateAccountDB
        ' 禁止触发器
        Cnn.Execute("ALTER TABLE Dye_Stock Disable TRIGGER ALL")
        ' 查询出所有仓库
        Dim dtStorage As DataTable = Cnn.GetDataTable("Select FID,FName from Base_Storage")
        ' Dye_Stock triggers are disabled above and re-enabled after the loop, so the bulk delete
        ' and insert below do not fire them. An exception in between skips the re-enable.
        Dim drStorage, drInOut As DataRow
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim dt As DataTable
        Dim idx As Integer
        For Each drStorage In dtStorage.Rows
            e.ProgressText = "正在统计仓库【" & drStorage("FName") & "】的染化料数据..."
            ' For each storage, GET_Dye_InOut returns per-material figures for the range from the
            ' new account's start date to 2999-12-31. That end date takes in every movement after
            ' the start.
            cmd = New SqlCommand("GET_Dye_InOut")
            ' Sharing Cnn's connection and transaction lets the procedure run inside the same unit
            ' of work as the Cnn.Execute calls around it.
            cmd.Connection = CType(Cnn.Connection, SqlConnection)
            cmd.Transaction = CType(Cnn.Transaction, SqlTransaction)
            cmd.CommandType = CommandType.StoredProcedure
            ' A timeout of 0 makes ADO.NET wait indefinitely, since the procedure may run for a
            ' long time on large storages.
            cmd.CommandTimeout = 0
            ' DeriveParameters asks the server for the procedure's parameter list, so the names
            ' set below must match the procedure's own.
            SqlCommandBuilder.DeriveParameters(cmd)
            cmd.Parameters("@ID").Value = 0
            cmd.Parameters("@NodeKey").Value = ""
            cmd.Parameters("@StockID").Value = drStorage("FID")
            cmd.Parameters("@Sdate").Value = e.StartDate
            cmd.Parameters("@Edate").Value = "2999-12-31"
            dt = New DataTable
            adp = New SqlDataAdapter(cmd)
            adp.Fill(dt)
            '删除旧的库存
            Cnn.Execute("delete from Dye_Stock Where FStorageID=" & drStorage("FID"))
            ' The progress counter runs from 1 to the row count. With 3 rows it shows 1/3, 2/3 and
            ' 3/3.
            idx = 1
            For Each drInOut In dt.Rows
                e.ProgressText = "正在更新染化料仓库数据" & idx & "/" & dt.Rows.Count & "..."
                idx += 1
                ' The history account keeps the balance as of the start date (Before_*). Only rows
                ' that already exist there are updated; a material with no history row is not
                ' added.
                e.ConnectionHistoryAccount.Execute("Update Dye_Stock set FNumber=" & drInOut("Before_Number") & ",FMoney=" & drInOut("Before_Money") & " Where FMaterielID=" & drInOut("FMaterielID") & " And FStorageID=" & drStorage("FID"))
                ' In the new account, the start-date balance becomes the initial figures, and
                ' Less_Number/Less_Money become the current figures.
                Cnn.Execute("Insert Into Dye_Stock(FMaterielID,FStorageID,FInitNumber,FInitMoney,FNumber,FMoney)Values(" & drInOut("FMaterielID") & "," & drStorage("FID") & "," & drInOut("Before_Number") & "," & drInOut("Before_Money") & "," & drInOut("Less_Number") & "," & drInOut("Less_Money") & ")")
            Next
            ' The table, command and adapter are recreated for every storage, so they are disposed
            ' at the end of each pass.
            dt.Dispose()
            dt = Nothing
            cmd.Dispose()
            cmd = Nothing
            adp.Dispose()
            adp = Nothing
        Next
        '起用触发器
        Cnn.Execute("ALTER TABLE Dye_Stock Enable TRIGGER ALL")
    End Sub
    Private Sub UserEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyUser.EventHandler.CommandClickEventArgs) Handles UserEvent.OnAboutClick
        Dim FmAbout As New frmAbout
        FmAbout.ShowDialog()
        FmAbout = Nothing
        e.UnDoDefault = True
    End Sub

    '主菜单事件
    Private Sub MenuEvent_CommandClick(ByVal sender As Object, ByVal e As Easy.Win.MainMenu.EventHandler.CommandClickEventArgs) Handles MenuEvent.CommandClick
        ' Command names not listed here fall through with no action.
        Select Case e.CommandName
            Case "SysInit"
                ' Only system initialisation requires an administrator; the month-end and
                ' stock-saving forms open for any user.
                If EasyUser.CheckIsAdministrator(0, True) Then
                    Dim FmSysInitial As New frmSysInitialize
                    FmSysInitial.ShowDialog()
                    ' A form shown with ShowDialog is not disposed when it closes, so it is
                    ' disposed explicitly here and in the cases below.
                    FmSysInitial.Dispose()
                    FmSysInitial = Nothing
                End If
            Case "SetMonthEnd"
                Dim FmSetMonthEnd As New frmSetMonthEnd
                FmSetMonthEnd.ShowDialog()
                FmSetMonthEnd.Dispose()
                FmSetMonthEnd = Nothing
            Case "DyeSavePointStock"
                Dim FmSavePointStock As New frmSaveDyePointStock
                FmSavePointStock.ShowDialog()
                FmSavePointStock.Dispose()
                FmSavePointStock = Nothing
        End Select


    End Sub

End Module
