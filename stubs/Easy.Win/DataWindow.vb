' Stand-in for the framework's bill window (Easy.Win.EasyBill.DataWindow), which can't be had.
' A window is opened from its template rows in the database: t_TemplateItem names its items, with
' their editor kind, combo source and expression (each column of the base table is an item too);
' t_TemplateGrid names its grids, with their update tables and extra columns. The bill screens are
' not rebuilt: items and grids are laid out plainly.
Imports System.Linq
Imports Easy.Win.DB
Imports Easy.Win.EasyBill.EventHandler
Imports Easy.Win.EasyUser
Imports Easy.Win.Input

Namespace Easy.Win.EasyBill
    Public Enum OperateModeEnum
        Browse
        AddNew
        Edit
    End Enum

    Public Class Command
        Public Enabled As Boolean = True
        Public Shortcut As Shortcut
    End Class

    Public Class CommandCollection
        Private ReadOnly List As New Dictionary(Of String, Command)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A window's command by name, made when first asked for.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As Command
            Get
                If Not List.ContainsKey(Name) Then List(Name) = New Command
                Return List(Name)
            End Get
        End Property
    End Class

    Public Class DataWindow
        Inherits ContainerControl

        Public ReadOnly TemplateID As String
        Public ReadOnly Commands As New CommandCollection
        Friend ReadOnly BaseTable As String
        Friend ReadOnly KeyField As String
        Friend BillEvents As EventHandler
        Friend ReadOnly Items As New List(Of EasyEditor)
        Friend ReadOnly Grids As New List(Of EasyGrid)
        Private ReadOnly Buttons As New Dictionary(Of String, Button)
        Private ReadOnly Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Private mOperateMode As OperateModeEnum

        ''' <summary>ForPrint opens the grids the template keeps for printing too, before the others.</summary>
        Public Sub New(ByVal TemplateID As String, ByVal BaseTable As String, ByVal KeyField As String, Optional ByVal ForPrint As Boolean = False)
            Me.TemplateID = TemplateID
            Me.BaseTable = BaseTable
            Me.KeyField = KeyField
            Controls.Add(Panel)
            Dim Cnn As EasyDB = EasyDB.Main
            For Each R As DataRow In Cnn.GetDataTable("Select * from t_TemplateItem Where FTemplateID=@p0 Order By FOrder", TemplateID).Rows
                Dim E As EasyEditor
                Select Case R("FKind") & ""
                    Case "Combo" : E = New EasyComboBox With {.SourceString = R("FSource") & ""}
                    Case "Check" : E = New EasyCheckBox
                    Case "BarCode" : E = New EasyBarCode
                    Case Else : E = New EasyTextBox
                End Select
                E.Name = R("FName")
                E.Expression = R("FExpression") & ""
                Items.Add(E)
            Next
            If BaseTable <> "" Then
                For Each C As DataColumn In Cnn.GetDataTable("Select * from " & BaseTable & " Where 1=0").Columns
                    If BaseItemEditor(C.ColumnName) Is Nothing Then Items.Add(New EasyTextBox With {.Name = C.ColumnName})
                    BaseItemEditor(C.ColumnName).ColumnType = C.DataType
                Next
            End If
            Panel.Controls.AddRange(Items.ToArray)
            For Each R As DataRow In Cnn.GetDataTable("Select * from t_TemplateGrid Where FTemplateID=@p0 And (FPrint=0 Or @p1) Order By FPrint Desc,FOrder", TemplateID, ForPrint).Rows
                Dim G As New EasyGrid With {.Name = R("FGridName"), .UpdateTableName = R("FUpdateTable") & "", .FillMap = R("FFillMap") & "", .LoadSQL = R("FLoadSQL") & "", .Owner = Me}
                If G.UpdateTableName <> "" AndAlso G.LoadSQL = "" Then
                    Dim Schema As DataTable = Cnn.GetDataTable("Select * from " & G.UpdateTableName & " Where 1=0")
                    G.UpdateColumns = Schema.Columns.Cast(Of DataColumn).ToArray
                    G.Fill(Schema)
                End If
                ' FColumns: "Field" or "Field=Expression", joined by ";".
                For Each Col As String In (R("FColumns") & "").Split(";"c)
                    If Col = "" Then Continue For
                    Dim i As Integer = Col.IndexOf("=")
                    Dim Name As String = If(i < 0, Col, Col.Substring(0, i))
                    Dim Column As EasyGrid.Column = If(G.Cols.Find(Name), G.Cols.Add())
                    Column.FieldName = Name
                    If i >= 0 Then Column.Expression = Col.Substring(i + 1)
                Next
                Grids.Add(G)
                Panel.Controls.Add(G)
            Next
        End Sub

        Public ReadOnly Property OperateMode As OperateModeEnum
            Get
                Return mOperateMode
            End Get
        End Property

        Public ReadOnly Property IsAddNew As Boolean
            Get
                Return mOperateMode = OperateModeEnum.AddNew
            End Get
        End Property

        Public ReadOnly Property CurBillID As Integer
            Get
                Return If(KeyField = "", 0, CInt(Val(BaseItemValue(KeyField) & "")))
            End Get
        End Property

        ''' <summary>An item with an expression is worked out: [Item], or [Grid.Field] for a column's sum.</summary>
        Public Property BaseItemValue(ByVal Name As String) As Object
            Get
                Dim E As EasyEditor = Item(Name)
                Return If(E.Expression = "", E.Value, Evaluate(E.Expression, AddressOf Resolve))
            End Get
            Set(ByVal value As Object)
                Item(Name).Value = value
            End Set
        End Property

        Private Function Resolve(ByVal Name As String) As Object
            If Not Name.Contains(".") Then Return BaseItemValue(Name)
            Return Grid(Name.Split("."c)(0)).Cols(Name.Split("."c)(1)).Footer1Value
        End Function

        Private Function Item(ByVal Name As String) As EasyEditor
            Item = BaseItemEditor(Name)
            If Item Is Nothing Then Throw New ArgumentException("模板" & TemplateID & "没有项目" & Name)
        End Function

        Private Function Editor(Of T As EasyEditor)(ByVal Name As String) As T
            Return Items.OfType(Of T).FirstOrDefault(Function(E) String.Equals(E.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The item's editor; Nothing where the template has no such item.</summary>
        Public Function BaseItemEditor(ByVal Name As String) As EasyEditor
            Return Editor(Of EasyEditor)(Name)
        End Function

        Public Function BaseItemTextBox(ByVal Name As String) As EasyTextBox
            Return Editor(Of EasyTextBox)(Name)
        End Function

        Public Function BaseItemComboBox(ByVal Name As String) As EasyComboBox
            Return Editor(Of EasyComboBox)(Name)
        End Function

        Public Function BaseItemBarCode(ByVal Name As String) As EasyBarCode
            Return Editor(Of EasyBarCode)(Name)
        End Function

        Public Function BaseItemCheckBox(ByVal Name As String) As EasyCheckBox
            Return Editor(Of EasyCheckBox)(Name)
        End Function

        ''' <summary>A grid by its name or update table, by index, or the first; "DetailSaveGrid" is also the grid saving to a _Detail table.</summary>
        Public ReadOnly Property Grid(Optional ByVal Key As Object = Nothing) As EasyGrid
            Get
                If Key Is Nothing Then Return Grids.FirstOrDefault
                If TypeOf Key Is String Then Return If(Grids.Find(Function(G) String.Equals(G.Name, Key, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(G.UpdateTableName, Key, StringComparison.OrdinalIgnoreCase)),
                    If(String.Equals(Key, "DetailSaveGrid", StringComparison.OrdinalIgnoreCase), Grids.Find(Function(G) G.UpdateTableName.EndsWith("_Detail", StringComparison.OrdinalIgnoreCase)), Nothing))
                Return If(CInt(Key) < Grids.Count, Grids(CInt(Key)), Nothing)
            End Get
        End Property

        Public Function Button(ByVal Name As String) As Button
            If Not Buttons.ContainsKey(Name) Then
                Buttons(Name) = New Button With {.Name = Name, .Text = Name}
                Panel.Controls.Add(Buttons(Name))
            End If
            Return Buttons(Name)
        End Function

        Friend Function Args(Of T As BillEventArgs)(ByVal e As T) As T
            e.TemplateID = TemplateID
            e.DataWindow = Me
            e.BillID = CurBillID
            Return e
        End Function

        Friend Sub SetMode(ByVal Mode As OperateModeEnum)
            mOperateMode = Mode
            If BillEvents IsNot Nothing Then BillEvents.DoSetCommandState(Me, Args(New SetCommandStateEventArgs With {.Commands = Commands, .OperateMode = Mode}))
        End Sub

        ''' <summary>
        ''' Starts a new record: dates are today, the maker and store the login's, the storage the
        ''' store's first, numbers 0, and an item with a fixed list "1:付款;2:退款" its first entry.
        ''' </summary>
        Public Sub AddNew()
            Dim User As UserManager = UserManager.Current
            For Each E As EasyEditor In Items
                E.Text = ""
                E.Value = Nothing
                If E.ColumnType Is Nothing Then Continue For
                Select Case E.Name.ToUpper
                    Case "FMAKER" : E.Value = User.GetLoginUserRealName()
                    Case "FSTOREID" : E.Value = User.LoginStoreID
                    Case "FSTORAGEID" : E.Value = If(EasyDB.Main.GetSingleValue("Select min(FID) from Base_Storage Where FParentID=@p0", User.LoginStoreID), 0)
                    Case "FBILLTYPE" : E.Value = TemplateID
                    Case "FPERIOD" : E.Value = "000000"
                    Case Else
                        If IsNumericType(E.ColumnType) Then E.Value = 0
                        If E.ColumnType Is GetType(Date) Then E.Value = User.GetServerDate()
                        If TypeOf E Is EasyComboBox AndAlso CType(E, EasyComboBox).SourceString Like "#*:*" Then E.Value = CInt(Val(CType(E, EasyComboBox).SourceString))
                End Select
            Next
            For Each G As EasyGrid In Grids
                G.Reset()
            Next
            SetMode(OperateModeEnum.AddNew)
            If BillEvents IsNot Nothing Then BillEvents.DoBeginAddNew(Me, Args(New BeginAddNewEventArgs))
        End Sub

        Public Sub Edit()
            SetMode(OperateModeEnum.Edit)
        End Sub

        ''' <summary>Drops the edit: a changed record is read again, a new one cleared.</summary>
        Public Sub Cancel()
            If mOperateMode = OperateModeEnum.Edit Then
                RefreshData()
            ElseIf mOperateMode = OperateModeEnum.AddNew Then
                For Each E As EasyEditor In Items
                    E.Value = Nothing
                Next
                For Each G As EasyGrid In Grids
                    G.Reset()
                Next
                SetMode(OperateModeEnum.Browse)
            End If
        End Sub

        ''' <summary>
        ''' Writes the base row and the grid rows in the current transaction, or in its own; a new
        ''' record gets its key and number. BeforeSave may refuse.
        ''' </summary>
        Public Function Save() As Boolean
            If BillEvents IsNot Nothing Then
                Dim e As BeforeSaveEventArgs = Args(New BeforeSaveEventArgs)
                BillEvents.DoBeforeSave(Me, e)
                If e.Cancel Then Return False
            End If
            Dim Cnn As EasyDB = EasyDB.Main
            Dim Own As Boolean = Not Cnn.TransBegined
            If Own Then Cnn.BeginTrans()
            Try
                If IsAddNew Then
                    BaseItemValue(KeyField) = UserManager.Current.GetDBKey(BaseTable, KeyField)
                    If BaseItemEditor("FBillNo") IsNot Nothing AndAlso BaseItemValue("FBillNo") & "" = "" Then BaseItemValue("FBillNo") = UserManager.Current.GetBillNo(TemplateID)
                End If
                Dim Columns As List(Of EasyEditor) = Items.FindAll(Function(E) E.ColumnType IsNot Nothing)
                Dim Values As List(Of Object) = Columns.ConvertAll(Function(E) ToColumn(BaseItemValue(E.Name), E.ColumnType))
                If IsAddNew Then
                    Cnn.Execute("Insert into " & BaseTable & "(" & String.Join(",", Columns.Select(Function(E) E.Name)) & ")Values(" & String.Join(",", Columns.Select(Function(E, i) "@p" & i)) & ")", Values.ToArray)
                Else
                    Values.Add(CurBillID)
                    Cnn.Execute("Update " & BaseTable & " set " & String.Join(",", Columns.Select(Function(E, i) E.Name & "=@p" & i)) & " Where " & KeyField & "=@p" & Columns.Count, Values.ToArray)
                End If
                For Each G As EasyGrid In Grids.FindAll(Function(X) X.UpdateColumns IsNot Nothing)
                    Cnn.Execute("Delete from " & G.UpdateTableName & " Where " & KeyField & "=@p0", CurBillID)
                    Dim Fields As DataColumn() = G.UpdateColumns
                    For i As Integer = 0 To G.Rows.Count - 1
                        Dim RowValues As New List(Of Object)
                        For Each C As DataColumn In Fields
                            Select Case C.ColumnName.ToUpper
                                Case KeyField.ToUpper : RowValues.Add(CurBillID)
                                Case "FORDER" : RowValues.Add(i + 1)
                                Case Else : RowValues.Add(ToColumn(If(G.Table.Columns.Contains(C.ColumnName), G.Item(i, C.ColumnName), Nothing), C.DataType))
                            End Select
                        Next
                        Cnn.Execute("Insert into " & G.UpdateTableName & "(" & String.Join(",", Fields.Select(Function(C) C.ColumnName)) & ")Values(" & String.Join(",", Fields.Select(Function(C, j) "@p" & j)) & ")", RowValues.ToArray)
                    Next
                Next
                If Own Then Cnn.CommitTrans()
            Catch
                If Own AndAlso Cnn.TransBegined Then Cnn.RollbackTrans()
                Throw
            End Try
            MoveToRecord(CurBillID)
            Return True
        End Function

        ''' <summary>Reads a record and its grid rows, then raises RecordChanged.</summary>
        Public Sub MoveToRecord(ByVal ID As Object)
            Dim Cnn As EasyDB = EasyDB.Main
            Dim Row As DataRow = Cnn.GetSingleRow("Select * from " & BaseTable & " Where " & KeyField & "=@p0", CInt(ID))
            For Each E As EasyEditor In Items.FindAll(Function(X) X.ColumnType IsNot Nothing)
                E.Value = If(IsDBNull(Row(E.Name)), Nothing, Row(E.Name))
            Next
            For Each G As EasyGrid In Grids
                G.Reset()
                If G.LoadSQL <> "" Then
                    G.Fill(Cnn.GetDataTable(G.LoadSQL, CInt(ID)))
                ElseIf G.UpdateTableName <> "" Then
                    G.Fill(Cnn.GetDataTable("Select * from " & G.UpdateTableName & " Where " & KeyField & "=@p0" & If(G.Table.Columns.Contains("FOrder"), " Order By FOrder", ""), CInt(ID)))
                End If
            Next
            SetMode(OperateModeEnum.Browse)
            If BillEvents IsNot Nothing Then BillEvents.DoRecordChanged(Me, Args(New RecordChangedEventArgs))
        End Sub

        Public Sub RefreshData()
            MoveToRecord(CurBillID)
        End Sub

        ''' <summary>
        ''' Approves the record at a level: BeforeCheck, BeforeCheck1 at the first level, then FCheck
        ''' is set and AfterCheck1 or AfterCheck3 raised in a transaction that their Cancel rolls back.
        ''' </summary>
        Public Function Check(Optional ByVal Level As Integer = 1) As Boolean
            Dim Before As CheckEventArgs = Args(New CheckEventArgs)
            BillEvents.DoBeforeCheck(Me, Before)
            If Before.Cancel Then Return False
            Dim e As CancelEventArgs = Args(New CancelEventArgs)
            If Level = 1 Then BillEvents.DoBeforeCheck1(Me, e)
            If e.Cancel Then Return False
            Dim Cnn As EasyDB = EasyDB.Main
            Cnn.BeginTrans()
            Try
                Cnn.Execute("Update " & BaseTable & " set FCheck" & Level & "=1 Where " & KeyField & "=@p0", CurBillID)
                If Level = 1 Then BillEvents.DoAfterCheck1(Me, e)
                If Level = 3 Then BillEvents.DoAfterCheck3(Me, e)
                If e.Cancel Then
                    If Cnn.TransBegined Then Cnn.RollbackTrans()
                    Return False
                End If
                Cnn.CommitTrans()
            Catch
                If Cnn.TransBegined Then Cnn.RollbackTrans()
                Throw
            End Try
            RefreshData()
            Return True
        End Function

        Public Function UnCheck(Optional ByVal Level As Integer = 1) As Boolean
            Dim e As BeforeUnCheckEventArgs = Args(New BeforeUnCheckEventArgs)
            BillEvents.DoBeforeUnCheck(Me, e)
            If e.Cancel Then Return False
            EasyDB.Main.Execute("Update " & BaseTable & " set FCheck" & Level & "=0 Where " & KeyField & "=@p0", CurBillID)
            RefreshData()
            Return True
        End Function

        Public Sub GridAddRow(ByVal Grid As EasyGrid)
            Dim OldRow As Integer = Grid.Row
            Grid.Rows.Add()
            MoveRow(Grid, Grid.Row, OldRow)
        End Sub

        Public Sub GridInsertRow(ByVal Grid As EasyGrid)
            Dim OldRow As Integer = Grid.Row
            Grid.Rows.Insert()
            MoveRow(Grid, Grid.Row, OldRow)
        End Sub

        ''' <summary>Deletes the current row after GridBeforeDeleteRow; the row after it becomes current.</summary>
        Public Sub GridDeleteRow(ByVal Grid As EasyGrid)
            If Grid.Row < 0 Then Exit Sub
            Dim e As GridBeforeDeleteRowEventArgs = Args(New GridBeforeDeleteRowEventArgs With {.Name = Grid.Name, .Grid = Grid, .Row = Grid.Row})
            If BillEvents IsNot Nothing Then BillEvents.DoGridBeforeDeleteRow(Me, e)
            If e.Cancel Then Exit Sub
            Grid.Rows.Delete(e.Row)
            ' The deleted row is gone, so a row that moved into its place counts as a new row.
            MoveRow(Grid, Grid.Row, If(Grid.Row = e.Row, -1, e.Row))
        End Sub

        Friend Sub MoveRow(ByVal Grid As EasyGrid, ByVal NewRow As Integer, ByVal OldRow As Integer)
            Grid.Row = NewRow
            If BillEvents IsNot Nothing Then BillEvents.DoGridAfterRowColChange(Me, Args(New GridAfterRowColChangeEventArgs With {.Name = Grid.Name, .Grid = Grid, .NewRow = NewRow, .OldRow = OldRow}))
        End Sub

        Friend Sub OnGridItemChanged(ByVal Grid As EasyGrid, ByVal Row As Integer, ByVal Field As String, ByVal OldValue As Object)
            If BillEvents IsNot Nothing Then BillEvents.DoGridItemChanged(Me, Args(New GridItemChangedEventArgs With {.Name = Grid.Name, .Grid = Grid, .Row = Row, .Col = Grid.Cols.IndexOf(Field), .OldValue = OldValue, .NewValue = Grid.Item(Row, Field)}))
        End Sub
    End Class

    ''' <summary>The window a bill hands out.</summary>
    Public Class BillDataWindow
        Inherits DataWindow

        Public Sub New(ByVal TemplateID As String, ByVal BaseTable As String, ByVal KeyField As String, Optional ByVal ForPrint As Boolean = False)
            MyBase.New(TemplateID, BaseTable, KeyField, ForPrint)
        End Sub
    End Class

    ''' <summary>The form a bill's window opens in; it raises Load, then the command state of the opening mode.</summary>
    Public Class BillManagerForm
        Inherits Form
        Public ReadOnly DataWindow As BillDataWindow

        Friend Sub New(ByVal Window As BillDataWindow)
            DataWindow = Window
            Text = Window.TemplateID
            Window.Dock = DockStyle.Fill
            Controls.Add(Window)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            DataWindow.BillEvents.DoLoad(Me, DataWindow.Args(New LoadEventArgs))
            DataWindow.SetMode(DataWindow.OperateMode)
        End Sub
    End Class
End Namespace
