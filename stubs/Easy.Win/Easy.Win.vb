' Stand-in for the Easy.Win platform (login and account centre, menus, base data, bills, reports,
' printing), which is the maker's and cannot be had. Its windows are plain methods that stand for
' their buttons; its database is PostgreSQL through Npgsql instead of SQL Server.

''' <summary>A connection to one account's database; SQL values go as parameters @p0, @p1, ...</summary>
Public Class EasyDBConnection
    Public Connection As DbConnection
    Public Transaction As DbTransaction

    Public Sub New(ConnectionString As String)
        Connection = New Npgsql.NpgsqlConnection(ConnectionString)
        Connection.Open()
    End Sub

    Private Function Command(Sql As String, Values() As Object) As DbCommand
        Command = Connection.CreateCommand()
        Command.CommandText = Sql
        Command.Transaction = Transaction
        For i = 0 To Values.Length - 1
            Dim p = Command.CreateParameter()
            p.ParameterName = "p" & i
            p.Value = Values(i)
            Command.Parameters.Add(p)
        Next
    End Function

    Public Function Execute(Sql As String, ParamArray Values() As Object) As Integer
        Return Command(Sql, Values).ExecuteNonQuery()
    End Function

    Public Function GetSingleValue(Sql As String, ParamArray Values() As Object) As Object
        Return Command(Sql, Values).ExecuteScalar()
    End Function

    Public Function GetDataTable(Sql As String, ParamArray Values() As Object) As DataTable
        GetDataTable = New DataTable
        Using r = Command(Sql, Values).ExecuteReader()
            GetDataTable.Load(r)
        End Using
    End Function

    Public Sub BeginTrans()
        Transaction = Connection.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        Transaction.Commit()
        Transaction = Nothing
    End Sub

    ''' <summary>Does nothing when no transaction is open.</summary>
    Public Sub RollbackTrans()
        If Transaction IsNot Nothing Then Transaction.Rollback()
        Transaction = Nothing
    End Sub
End Class

Public Class EasyFC
    Public Function SQLEncode(Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    ' Where each initial starts in GB2312's first level, which is in pinyin order.
    Private Shared ReadOnly SpellStarts() As Integer = {&HB0A1, &HB0C5, &HB2C1, &HB4EE, &HB6EA, &HB7A2, &HB8C1, &HB9FE, &HBBF7, &HBFA6, &HC0AC, &HC2E8, &HC4C3, &HC5B6, &HC5BE, &HC6DA, &HC8BB, &HC8F6, &HCBFA, &HCDDA, &HCEF4, &HD1B9, &HD4D1}

    ''' <summary>The first pinyin letter of each Chinese character; other characters are kept.</summary>
    Public Function GetChineseSpell(Value As String) As String
        Dim gb = Text.Encoding.GetEncoding(936), spell = ""
        For Each c In Value
            Dim b = gb.GetBytes(c), code = If(b.Length = 2, b(0) * 256 + b(1), 0)
            Dim i = If(code < &HD7FA, Array.FindLastIndex(SpellStarts, Function(s) s <= code), -1)
            spell &= If(i < 0, c, "ABCDEFGHJKLMNOPQRSTWXYZ"(i))
        Next
        Return spell
    End Function
End Class

''' <summary>The About button of a module: the platform's box shows unless a handler undoes it.</summary>
Public Class AboutHandler
    Public Class CommandClickEventArgs
        Inherits EventArgs
        Public UnDoDefault As Boolean
    End Class

    Public Event OnAboutClick(sender As Object, e As CommandClickEventArgs)

    Public Sub AboutClick()
        Dim e As New CommandClickEventArgs
        RaiseEvent OnAboutClick(Me, e)
        If Not e.UnDoDefault Then MsgBox("Easy.Win", MsgBoxStyle.Information)
    End Sub
End Class

''' <summary>What Main hands each module.</summary>
Public Class Part(Of Handler As New)
    Public ConnectionMain, ConnectionAccount As EasyDBConnection
    Public UserID As Integer
    Public BatchProcessing As Boolean
    Public EventHandler As New Handler
End Class

''' <summary>An open bill: its head row and its grid.</summary>
Public Class DataWindow
    Public TemplateID As String
    Public Head As DataRow
    Public Grid As New EasyGrid

    Public Sub New(Connection As EasyDBConnection, TemplateID As String, BillID As Integer)
        Me.TemplateID = TemplateID
        Head = Connection.GetDataTable("Select * from Bill_" & TemplateID & "_Base Where FBillID=@p0", BillID).Rows(0)
        Grid.Rows.AddRange(Connection.GetDataTable("Select * from Bill_" & TemplateID & "_Detail Where FBillID=@p0 Order by FOrder", BillID).Select())
    End Sub

    Public Property BaseItemValue(Name As String) As Object
        Get
            Return Head(Name)
        End Get
        Set(Value As Object)
            Head(Name) = Value
        End Set
    End Property

    ''' <summary>Nothing where the template has no such field.</summary>
    Public Function BaseItemEditor(Name As String) As Object
        Return Head.Table.Columns(Name)
    End Function
End Class

Public Class EasyGrid
    Public Enum BufferNameEnum
        Primary
    End Enum

    Public Class RowList
        Inherits List(Of DataRow)
        Public Sub DeleteAll()
            Clear()
        End Sub
    End Class

    Public Rows As New RowList

    Public ReadOnly Property Item(Row As Integer, Column As String, Buffer As BufferNameEnum, Original As Boolean) As Object
        Get
            Return Rows(Row)(Column)
        End Get
    End Property
End Class

''' <summary>A base data item's editor: field name to value.</summary>
Public Class DataEditor
    Inherits Dictionary(Of String, Object)
    Public Property ItemValue(Name As String) As Object
        Get
            Return Me(Name)
        End Get
        Set(Value As Object)
            Me(Name) = Value
        End Set
    End Property
End Class

Namespace EasyUser
    Public Enum DBKeyDataType
        System
    End Enum

    Public Enum DBKeyAddOrEdit
        Add
    End Enum

    Public Class EventHandler
        Inherits AboutHandler
        Public Class AfterCreateAccountDBEventArgs
            Inherits EventArgs
            Public ProgressText As String
            Public StartDate As Date
            Public ConnectionHistoryAccount As EasyDBConnection
        End Class

        Public Event OnAfterCreateAccountDB(sender As Object, e As AfterCreateAccountDBEventArgs)
    End Class

    Public Class EasyUser
        Public ProgramName, SoftKey, ProgramVersion, DBName As String
        Public TryDays, TryAdvancePromptDays, LoginUserID As Integer
        Public AccountAction, ClientNameShow As Boolean
        Public Connection, ConnectionAccount As EasyDBConnection
        Public EventHandler As New EventHandler

        ''' <summary>Keeps the trial, connects to DBName on the server of setting EASY_SERVER and asks
        ''' for a user of t_User.</summary>
        Public Function Login(ShowAccountCenter As Boolean) As Boolean
            Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Easy.Win")
            Dim file = IO.Path.Combine(IO.Directory.CreateDirectory(folder).FullName, SoftKey & ".first")
            If Not IO.File.Exists(file) Then IO.File.WriteAllText(file, Today.ToString("yyyy-MM-dd"))
            Dim left = TryDays - (Today - Date.ParseExact(IO.File.ReadAllText(file), "yyyy-MM-dd", Nothing)).Days
            If left <= 0 OrElse left > TryDays Then
                MsgBox("试用期已结束，不能再使用本软件！", MsgBoxStyle.Critical, ProgramName)
                Return False
            ElseIf left <= TryAdvancePromptDays Then
                MsgBox("试用期还剩 " & left & " 天。", MsgBoxStyle.Exclamation, ProgramName)
            End If
            Connection = New EasyDBConnection(If(Environment.GetEnvironmentVariable("EASY_SERVER"), "Host=localhost") & ";Database=" & DBName)
            ConnectionAccount = Connection
            Dim id = Connection.GetSingleValue("Select FID from t_User Where FName=@p0 And FPassword=@p1", InputBox("用户名：", ProgramName), InputBox("密码：", ProgramName))
            If id Is Nothing Then
                MsgBox("用户名或密码错误！", MsgBoxStyle.Exclamation, ProgramName)
                Return False
            End If
            LoginUserID = id
            Return True
        End Function

        ''' <summary>The next free value of the key field.</summary>
        Public Function GetDBKey(Table As String, Field As String, ParamArray Options() As Object) As Object
            Return Connection.GetSingleValue("Select coalesce(max(" & Field & "),0)+1 from " & Table)
        End Function

        ''' <summary>A number that no bill of the template holds yet.</summary>
        Public Function GetBillNo(TemplateID As String, ParamArray Options() As Object) As String
            Dim n = 0
            Do
                n += 1
            Loop While Connection.GetSingleValue("Select count(*) from Bill_" & TemplateID & "_Base Where FBillNo=@p0", TemplateID & n) > 0
            Return TemplateID & n
        End Function

        Public Function GetLoginUserRealName() As String
            Return Connection.GetSingleValue("Select e.FName from t_User u join t_Employee e on e.FID=u.FEmpID Where u.FID=@p0", LoginUserID)
        End Function

        Public Function GetServerDate() As Date
            Return Connection.GetSingleValue("Select localtimestamp")
        End Function

        ''' <summary>UserID 0 means the login user.</summary>
        Public Function CheckIsAdministrator(UserID As Integer, ShowMessage As Boolean) As Boolean
            CheckIsAdministrator = Connection.GetSingleValue("Select FAdmin from t_User Where FID=@p0", If(UserID = 0, LoginUserID, UserID)) = 1
            If Not CheckIsAdministrator AndAlso ShowMessage Then MsgBox("只有系统管理员才能使用此功能！", MsgBoxStyle.Exclamation, ProgramName)
        End Function
    End Class
End Namespace

Namespace MainMenu
    Public Class EventHandler
        Public Class CommandClickEventArgs
            Inherits EventArgs
            Public CommandName As String
        End Class

        Public Event CommandClick(sender As Object, e As CommandClickEventArgs)

        Friend Sub Fire(e As CommandClickEventArgs)
            RaiseEvent CommandClick(Me, e)
        End Sub
    End Class

    Public Class EasyMenu
        Public Connection As EasyDBConnection
        Public UserID As Integer
        Public EventHandler As New EventHandler

        ''' <summary>Puts the menu of t_Menu into the main window.</summary>
        Public Sub ShowMenu(Window As Form)
            Dim menu As New MenuStrip
            For Each r As DataRow In Connection.GetDataTable("Select FCommandName,FCaption from t_Menu Order by FOrder").Rows
                Dim e As New EventHandler.CommandClickEventArgs With {.CommandName = r(0)}
                menu.Items.Add(CStr(r(1)), Nothing, Sub() EventHandler.Fire(e)).Name = e.CommandName
            Next
            Window.MainMenuStrip = menu
            Window.Controls.Add(menu)
        End Sub
    End Class
End Namespace

Namespace EasyBase
    Public Class EventHandler
        Inherits AboutHandler
        Public Class BasicDeleteEventArgs
            Inherits ComponentModel.CancelEventArgs
            Public ItemClassID As String
            Public ItemID As Integer
            Public LogicDelete As Boolean
        End Class

        Public Class BasicItemPropChangedEventArgs
            Inherits EventArgs
            Public ItemClassID, FieldName As String
            Public NewValue As Object
            Public DataEditor As DataEditor
        End Class

        Public Class OnImportBasicDataItemCompleteEventArgs
            Inherits EventArgs
            Public ItemClassID As String
            Public ItemID As Integer
        End Class

        Public Event BasicBeforeDelete(sender As Object, e As BasicDeleteEventArgs)
        Public Event BasicItemPropChanged(sender As Object, e As BasicItemPropChangedEventArgs)
        Public Event OnImportBasicDataItemComplete(sender As Object, e As OnImportBasicDataItemCompleteEventArgs)

        Friend Sub Fire(e As BasicDeleteEventArgs)
            RaiseEvent BasicBeforeDelete(Me, e)
        End Sub

        Friend Sub Fire(e As BasicItemPropChangedEventArgs)
            RaiseEvent BasicItemPropChanged(Me, e)
        End Sub

        Friend Sub Fire(e As OnImportBasicDataItemCompleteEventArgs)
            RaiseEvent OnImportBasicDataItemComplete(Me, e)
        End Sub
    End Class

    ''' <summary>The base data window: its delete, edit and import buttons.</summary>
    Public Class EasyBase
        Inherits Part(Of EventHandler)
        Private Shared ReadOnly Tables As New Dictionary(Of String, String) From {{"Emp", "t_Employee"}, {"Mat", "Base_Materiel"}, {"Dye", "Base_Dye"}, {"Client", "Base_Client"}, {"Provider", "Base_Provider"}}

        ''' <summary>A logical delete marks the item disabled.</summary>
        Public Function Delete(ItemClassID As String, ItemID As Integer, LogicDelete As Boolean) As Boolean
            Dim e As New EventHandler.BasicDeleteEventArgs With {.ItemClassID = ItemClassID, .ItemID = ItemID, .LogicDelete = LogicDelete}
            EventHandler.Fire(e)
            If Not e.Cancel Then ConnectionMain.Execute(If(LogicDelete, "Update " & Tables(ItemClassID) & " set FDisabled=1", "Delete from " & Tables(ItemClassID)) & " Where FID=@p0", ItemID)
            Return Not e.Cancel
        End Function

        Public Sub ChangeItem(ItemClassID As String, Editor As DataEditor, FieldName As String, NewValue As Object)
            Editor.ItemValue(FieldName) = NewValue
            EventHandler.Fire(New EventHandler.BasicItemPropChangedEventArgs With {.ItemClassID = ItemClassID, .FieldName = FieldName, .NewValue = NewValue, .DataEditor = Editor})
        End Sub

        Public Sub Import(ItemClassID As String, ParamArray Items() As DataEditor)
            For Each item In Items
                item("FID") = ConnectionMain.GetSingleValue("Select coalesce(max(FID),0)+1 from " & Tables(ItemClassID))
                Dim values = Enumerable.Range(0, item.Count).Select(Function(i) "@p" & i)
                ConnectionMain.Execute("Insert into " & Tables(ItemClassID) & "(" & String.Join(",", item.Keys) & ")Values(" & String.Join(",", values) & ")", item.Values.ToArray())
                EventHandler.Fire(New EventHandler.OnImportBasicDataItemCompleteEventArgs With {.ItemClassID = ItemClassID, .ItemID = item("FID")})
            Next
        End Sub
    End Class
End Namespace

Namespace EasyBill
    Public Class EventHandler
        Inherits AboutHandler
        Public Class CancelEventArgs
            Inherits ComponentModel.CancelEventArgs
            Public TemplateID, Name As String
            Public BillID As Integer
            Public DataWindow As DataWindow
        End Class

        Public Class BaseItemBeforeValueChangedEventArgs
            Inherits CancelEventArgs
        End Class

        Public Class CheckEventArgs
            Inherits CancelEventArgs
        End Class

        Public Class BeforeUnCheckEventArgs
            Inherits CancelEventArgs
        End Class

        Public Event AfterCheck1(sender As Object, e As CancelEventArgs)
        Public Event BaseItemBeforeValueChanged(sender As Object, e As BaseItemBeforeValueChangedEventArgs)
        Public Event BeforeCheck(sender As Object, e As CheckEventArgs)
        Public Event BeforeUnCheck(sender As Object, e As BeforeUnCheckEventArgs)

        Friend Sub Fire(e As CancelEventArgs)
            RaiseEvent AfterCheck1(Me, e)
        End Sub

        Friend Sub Fire(e As BaseItemBeforeValueChangedEventArgs)
            RaiseEvent BaseItemBeforeValueChanged(Me, e)
        End Sub

        Friend Sub Fire(e As CheckEventArgs)
            RaiseEvent BeforeCheck(Me, e)
        End Sub

        Friend Sub Fire(e As BeforeUnCheckEventArgs)
            RaiseEvent BeforeUnCheck(Me, e)
        End Sub
    End Class

    ''' <summary>The bill window: open, head item change, check and uncheck.</summary>
    Public Class EasyBill
        Inherits Part(Of EventHandler)

        Public Function Open(TemplateID As String, BillID As Integer) As DataWindow
            Return New DataWindow(ConnectionMain, TemplateID, BillID)
        End Function

        Public Function ChangeBaseItem(Window As DataWindow, Name As String, Value As Object) As Boolean
            Dim e As New EventHandler.BaseItemBeforeValueChangedEventArgs With {.TemplateID = Window.TemplateID, .Name = Name, .DataWindow = Window}
            EventHandler.Fire(e)
            If Not e.Cancel Then Window.BaseItemValue(Name) = Value
            Return Not e.Cancel
        End Function

        Public Function Check(TemplateID As String, BillID As Integer) As Boolean
            Dim e As New EventHandler.CheckEventArgs With {.TemplateID = TemplateID, .BillID = BillID, .DataWindow = Open(TemplateID, BillID)}
            EventHandler.Fire(e)
            If e.Cancel Then Return False
            ConnectionMain.BeginTrans()
            ConnectionMain.Execute("Update Bill_" & TemplateID & "_Base set FCheck1=1 Where FBillID=@p0", BillID)
            Dim after As New EventHandler.CancelEventArgs With {.TemplateID = TemplateID, .BillID = BillID, .DataWindow = e.DataWindow}
            EventHandler.Fire(after)
            If after.Cancel Then ConnectionMain.RollbackTrans() Else ConnectionMain.CommitTrans()
            Return Not after.Cancel
        End Function

        Public Function UnCheck(TemplateID As String, BillID As Integer) As Boolean
            Dim e As New EventHandler.BeforeUnCheckEventArgs With {.TemplateID = TemplateID, .BillID = BillID, .DataWindow = Open(TemplateID, BillID)}
            EventHandler.Fire(e)
            If Not e.Cancel Then ConnectionMain.Execute("Update Bill_" & TemplateID & "_Base set FCheck1=0 Where FBillID=@p0", BillID)
            Return Not e.Cancel
        End Function
    End Class
End Namespace

Namespace EasyReport
    Public Class EventHandler
        Inherits AboutHandler
    End Class

    Public Class EasyReport
        Inherits Part(Of EventHandler)
    End Class
End Namespace

Namespace EasyWhere
    Public Class EventHandler
    End Class

    Public Class EasyWhere
        Inherits Part(Of EventHandler)
    End Class
End Namespace

Namespace EasyPrint
    Public Class EasyPrint
        Public Connection As EasyDBConnection
        Public UserID As Integer
    End Class
End Namespace
