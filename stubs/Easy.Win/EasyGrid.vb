' Stand-in for the framework's grid (Easy.Win.EasyGrid), which can't be had. It holds its rows in
' a DataTable, keeps deleted rows apart, and shows the table in a plain DataGridView.
Imports System.Reflection
Imports Easy.Win.DB

Namespace Easy.Win
    <DefaultMember("Item")>
    Public Class EasyGrid
        Inherits UserControl

        Public Enum BufferNameEnum
            Current
            GridBuffer
            Deleted
        End Enum

        Public Enum ModifiedStateEnum
            None
            Updated
        End Enum

        Friend Table As New DataTable
        Friend DeletedTable As New DataTable
        ''' <summary>The window the grid belongs to, which raises its events; Nothing in a form.</summary>
        Friend Owner As EasyBill.DataWindow
        ''' <summary>Query columns renamed when a bill fills the grid, "FBillID=FStockInputBillID;…".</summary>
        Friend FillMap As String
        ''' <summary>The query a record's rows are read with, its key as @p0; "" for the update table's rows.</summary>
        Friend LoadSQL As String = ""
        ''' <summary>The update table's columns, which saving writes.</summary>
        Friend UpdateColumns As DataColumn()
        Private WithEvents View As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
        Private mRow As Integer = -1
        Public ReadOnly Rows As RowCollection
        Public ReadOnly Cols As ColumnCollection
        Public Redraw As Boolean = True
        Public AllowEditing As Boolean = True
        Public UpdateTableName As String = ""
        Public DB_Descript As String = ""

        Public Sub New()
            Rows = New RowCollection(Me)
            Cols = New ColumnCollection(Me)
            View.DataSource = Table
            Controls.Add(View)
        End Sub

        ''' <summary>The current row, -1 for none.</summary>
        Public Property Row As Integer
            Get
                Return mRow
            End Get
            Set(ByVal value As Integer)
                mRow = value
            End Set
        End Property

        Private Sub View_CellMouseDown(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles View.CellMouseDown
            If e.RowIndex >= 0 Then mRow = e.RowIndex
        End Sub

        ''' <summary>Shows the table in the view again, with the columns added since.</summary>
        Private Sub ShowTable()
            View.DataSource = Nothing
            View.DataSource = Table
        End Sub

        ''' <summary>A missing row means the current one; Col is a field name or a column index.</summary>
        Public Property Item(Optional ByVal Row As Object = Nothing, Optional ByVal Col As Object = Nothing, Optional ByVal Buffer As BufferNameEnum = BufferNameEnum.Current, Optional ByVal NoRowGivesNothing As Boolean = True) As Object
            Get
                Dim Source As DataTable = If(Buffer = BufferNameEnum.Deleted, DeletedTable, Table)
                Dim i As Integer = If(Row Is Nothing, mRow, CInt(Row))
                If i >= 0 AndAlso i < Source.Rows.Count Then Return GetValue(Source.Rows(i), FieldOf(Col))
                ' No such row: its cells read as empty ones.
                Return If(Source.Columns.Contains(FieldOf(Col)) AndAlso IsNumericType(Source.Columns(FieldOf(Col)).DataType), CObj(0), Nothing)
            End Get
            Set(ByVal value As Object)
                SetValue(If(Row Is Nothing, mRow, CInt(Row)), FieldOf(Col), value)
            End Set
        End Property

        ''' <summary>The cell of the current row; a grid with no row gets one when its text is set.</summary>
        Public ReadOnly Property Item(ByVal Field As String) As Cell
            Get
                Return New Cell(Me, Nothing, Field)
            End Get
        End Property

        Public Function ItemDisplay(ByVal Row As Integer, ByVal Field As String) As String
            Return CStr(Item(Row, Field))
        End Function

        ''' <summary>
        ''' Files import the grid's members (Imports Easy.Win.EasyGrid), where the control's position
        ''' Left would hide the string function; this keeps Left(Text, Length) working there.
        ''' </summary>
        Public Shared Shadows Function Left(ByVal Text As String, ByVal Length As Integer) As String
            Return Strings.Left(Text, Length)
        End Function

        Private Function FieldOf(ByVal Col As Object) As String
            Return If(TypeOf Col Is String, CStr(Col), Cols(CInt(Col)).FieldName)
        End Function

        ''' <summary>An expression column is worked out; an empty number reads as 0.</summary>
        Friend Function GetValue(ByVal DataRow As DataRow, ByVal Field As String) As Object
            Dim C As Column = Cols.Find(Field)
            If C IsNot Nothing AndAlso C.Expression <> "" AndAlso DataRow.Table Is Table Then
                Return Evaluate(C.Expression, Function(Name) If(Name.StartsWith("Row.") OrElse Table.Columns.Contains(Name), GetValue(DataRow, Name.Replace("Row.", "")), Owner.BaseItemValue(Name)))
            End If
            If Not DataRow.Table.Columns.Contains(Field) Then Return Nothing
            Dim Value As Object = DataRow(Field)
            If Not IsDBNull(Value) Then Return Value
            Return If(IsNumericType(DataRow.Table.Columns(Field).DataType), CObj(0), Nothing)
        End Function

        ''' <summary>A column whose expression is another column's name is that column under a second name.</summary>
        Friend Sub SetValue(ByVal Row As Integer, ByVal Field As String, ByVal Value As Object)
            Dim C As Column = Cols.Find(Field)
            If C IsNot Nothing AndAlso Table.Columns.Contains(C.Expression) Then Field = C.Expression
            Table.Rows(Row)(Field) = ToColumn(Value, Table.Columns(Field).DataType)
        End Sub

        ''' <summary>Stores the worked-out values of the expression columns in the rows.</summary>
        Public Sub ReCalculate(Optional ByVal Col As Integer = -1)
            For Each C As Column In Cols.All
                If C.Expression <> "" AndAlso (Col < 0 OrElse C.Index = Col) Then
                    For Each R As DataRow In Table.Rows
                        R(C.FieldName) = ToColumn(GetValue(R, C.FieldName), Table.Columns(C.FieldName).DataType)
                    Next
                End If
            Next
        End Sub

        ''' <summary>The first row from StartRow on whose field holds the value; -1 for none.</summary>
        Public Function FindRow(ByVal Value As Object, ByVal StartRow As Integer, ByVal Field As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal FullMatch As Boolean = True, Optional ByVal Wrap As Boolean = False) As Integer
            Return FindRow(Field, Value, StartRow, CaseSensitive, FullMatch)
        End Function

        ''' <summary>Pairs of field and value, then, where the count is odd, the start row and two options.</summary>
        Public Function FindRow(ByVal ParamArray FieldsAndValues() As Object) As Integer
            Dim Pairs As Integer = If(FieldsAndValues.Length Mod 2 = 0, FieldsAndValues.Length \ 2, (FieldsAndValues.Length - 3) \ 2)
            Dim StartRow As Integer = If(FieldsAndValues.Length Mod 2 = 0, 0, CInt(FieldsAndValues(Pairs * 2)))
            For i As Integer = Math.Max(StartRow, 0) To Table.Rows.Count - 1
                Dim Found As Boolean = True
                For p As Integer = 0 To Pairs - 1
                    Found = Found AndAlso Same(GetValue(Table.Rows(i), CStr(FieldsAndValues(p * 2))), FieldsAndValues(p * 2 + 1))
                Next
                If Found Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Fills the rows from a query or a DataTable.</summary>
        Public Sub Fill(ByVal Source As Object, Optional ByVal Append As Boolean = False, Optional ByVal ReadOnlyRows As Boolean = False, Optional ByVal AddColumns As Boolean = True)
            If Not Append Then Reset()
            LoadRows(If(TypeOf Source Is String, EasyDB.Main.GetDataTable(CStr(Source)), CType(Source, DataTable)), "", AddColumns)
        End Sub

        Friend Sub LoadRows(ByVal Data As DataTable, ByVal Map As String, ByVal AddColumns As Boolean)
            Dim Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each Pair As String In (Map & "").Split(";"c)
                If Pair.Contains("=") Then Names(Pair.Split("="c)(0)) = Pair.Split("="c)(1)
            Next
            For Each C As DataColumn In Data.Columns
                If Not Names.ContainsKey(C.ColumnName) Then Names(C.ColumnName) = C.ColumnName
                If AddColumns AndAlso Cols.Find(Names(C.ColumnName)) Is Nothing Then
                    Table.Columns.Add(Names(C.ColumnName), C.DataType)
                    Cols.Add().FieldName = Names(C.ColumnName)
                    ShowTable()
                End If
            Next
            For Each R As DataRow In Data.Rows
                Dim NewRow As DataRow = Rows.Add().DataRow
                For Each C As DataColumn In Data.Columns
                    If Table.Columns.Contains(Names(C.ColumnName)) Then NewRow(Names(C.ColumnName)) = R(C)
                Next
            Next
            If Table.Rows.Count > 0 Then mRow = 0
        End Sub

        ''' <summary>Removes the rows, deleted ones too.</summary>
        Public Sub Reset()
            Table.Rows.Clear()
            DeletedTable.Rows.Clear()
            mRow = -1
        End Sub

        ''' <summary>The pending edit of a cell is taken in at once here, so there is none to finish.</summary>
        Public Sub FinishEditing()
        End Sub

        ''' <summary>Scrolls the view to a row; the current row stays as it is.</summary>
        Public Sub ScrollToRow(ByVal Row As Integer)
            If Row >= 0 AndAlso Row < View.Rows.Count AndAlso View.DisplayedRowCount(False) > 0 Then View.FirstDisplayedScrollingRowIndex = Row
        End Sub

        Public Class Cell
            Private ReadOnly Grid As EasyGrid
            Private ReadOnly DataRow As DataRow
            Private ReadOnly Field As String
            Public State As ModifiedStateEnum
            Public IsNew As Boolean

            Friend Sub New(ByVal Grid As EasyGrid, ByVal DataRow As DataRow, ByVal Field As String)
                Me.Grid = Grid
                Me.DataRow = DataRow
                Me.Field = Field
            End Sub

            Public Property Text As String
                Get
                    Return CStr(Grid.Item(Index, Field))
                End Get
                Set(ByVal value As String)
                    If Index < 0 Then Grid.Rows.Add()
                    Grid.SetValue(Index, Field, value)
                End Set
            End Property

            Private Function Index() As Integer
                Return If(DataRow Is Nothing, Grid.mRow, Grid.Table.Rows.IndexOf(DataRow))
            End Function
        End Class

        Public Class RowCollection
            Private ReadOnly Grid As EasyGrid

            Friend Sub New(ByVal Grid As EasyGrid)
                Me.Grid = Grid
            End Sub

            Public ReadOnly Property Count As Integer
                Get
                    Return Grid.Table.Rows.Count
                End Get
            End Property

            Public ReadOnly Property DeletedRows As Integer
                Get
                    Return Grid.DeletedTable.Rows.Count
                End Get
            End Property

            ''' <summary>Adds a row at the end and makes it current.</summary>
            Public Function Add() As Row
                Return New Row(Grid, NewRow(Count))
            End Function

            ''' <summary>Inserts a row before the current one and makes it current.</summary>
            Public Function Insert() As Integer
                Dim Index As Integer = Math.Max(Grid.mRow, 0)
                NewRow(Index)
                Return Index
            End Function

            Private Function NewRow(ByVal Index As Integer) As DataRow
                Dim R As DataRow = Grid.Table.NewRow()
                If Grid.Table.Columns.Contains("FRowKey") Then R("FRowKey") = Guid.NewGuid.ToString
                Grid.Table.Rows.InsertAt(R, Index)
                Grid.mRow = Index
                Return R
            End Function

            ''' <summary>Moves a row, the current one where none is named, to the deleted rows.</summary>
            Public Sub Delete(Optional ByVal Index As Integer = -1)
                If Index < 0 Then Index = Grid.mRow
                If Index < 0 OrElse Index >= Count Then Exit Sub
                For Each C As DataColumn In Grid.Table.Columns
                    If Not Grid.DeletedTable.Columns.Contains(C.ColumnName) Then Grid.DeletedTable.Columns.Add(C.ColumnName, C.DataType)
                Next
                Grid.DeletedTable.ImportRow(Grid.Table.Rows(Index))
                Grid.Table.Rows.RemoveAt(Index)
                Grid.mRow = Math.Min(Grid.mRow, Count - 1)
            End Sub

            Public Sub DeleteAll()
                While Count > 0
                    Delete(0)
                End While
            End Sub

            ''' <summary>Removes the rows without keeping them as deleted.</summary>
            Public Sub Clear()
                Grid.Table.Rows.Clear()
                Grid.mRow = -1
            End Sub

            Public Sub BeginDelete()
                Grid.Redraw = False
            End Sub

            Public Sub EndDelete()
                Grid.Redraw = True
            End Sub

            Public Class Row
                Private ReadOnly Grid As EasyGrid
                Friend ReadOnly DataRow As DataRow

                Friend Sub New(ByVal Grid As EasyGrid, ByVal DataRow As DataRow)
                    Me.Grid = Grid
                    Me.DataRow = DataRow
                End Sub

                ''' <summary>A value set here raises the bill's GridItemChanged unless Notify is False.</summary>
                Default Public Property Item(ByVal Field As String, Optional ByVal Notify As Boolean = True) As Object
                    Get
                        Return Grid.GetValue(DataRow, Field)
                    End Get
                    Set(ByVal value As Object)
                        Dim Index As Integer = Grid.Table.Rows.IndexOf(DataRow)
                        Dim OldValue As Object = Grid.GetValue(DataRow, Field)
                        Grid.SetValue(Index, Field, value)
                        If Notify AndAlso Grid.Owner IsNot Nothing Then Grid.Owner.OnGridItemChanged(Grid, Index, Field, OldValue)
                    End Set
                End Property

                Public Function Cell(ByVal Field As String) As Cell
                    Return New Cell(Grid, DataRow, Field)
                End Function
            End Class
        End Class

        Public Class ColumnCollection
            Private ReadOnly Grid As EasyGrid
            Friend ReadOnly All As New List(Of Column)

            Friend Sub New(ByVal Grid As EasyGrid)
                Me.Grid = Grid
            End Sub

            Default Public ReadOnly Property Item(ByVal Key As Object) As Column
                Get
                    Return If(TypeOf Key Is String, Find(CStr(Key)), All(CInt(Key)))
                End Get
            End Property

            Public ReadOnly Property Count As Integer
                Get
                    Return All.Count
                End Get
            End Property

            Public Function Add() As Column
                Return Insert(All.Count)
            End Function

            Public Function Insert(ByVal Index As Integer) As Column
                Dim C As New Column(Grid)
                All.Insert(Index, C)
                Return C
            End Function

            Public Function IndexOf(ByVal FieldName As String, Optional ByVal IgnoreCase As Boolean = True) As Integer
                Return All.IndexOf(Find(FieldName))
            End Function

            Friend Function Find(ByVal FieldName As String) As Column
                Return All.Find(Function(C) String.Equals(C.FieldName, FieldName, StringComparison.OrdinalIgnoreCase))
            End Function

            ''' <summary>Removes the columns; the rows go with them.</summary>
            Public Sub Clear()
                All.Clear()
                Grid.Table = New DataTable
                Grid.DeletedTable = New DataTable
                Grid.ShowTable()
                Grid.mRow = -1
            End Sub
        End Class

        Public Class Column
            Public Enum FieldTypeEnum
                [Decimal]
                Numeric
            End Enum

            Public Enum AlignEnum
                CenterCenter
                RightCenter
            End Enum

            Private ReadOnly Grid As EasyGrid
            Private mFieldName As String
            Public Caption As String
            Public FieldType As FieldTypeEnum
            Public TextAlign As AlignEnum
            Public Format As String
            Public Width As Integer
            Public Tag As Object
            Public Visible As Boolean = True
            Public Visible2 As Boolean = True
            Public DB_Visible As Integer = 1
            Public AllowEditing As Boolean = True
            Public DB_AllowEditing As Boolean
            ''' <summary>"sum" shows the column's sum in the footer.</summary>
            Public Footer1 As String
            ''' <summary>"@DB:" and a query, [Row.Field] standing for the row's value; or fields joined by +.</summary>
            Public Expression As String = ""
            Public DB_FilterAttachFilter As String

            Friend Sub New(ByVal Grid As EasyGrid)
                Me.Grid = Grid
            End Sub

            Public Property FieldName As String
                Get
                    Return mFieldName
                End Get
                Set(ByVal value As String)
                    mFieldName = value
                    If Not Grid.Table.Columns.Contains(value) Then
                        Grid.Table.Columns.Add(value, GetType(Object))
                        Grid.ShowTable()
                    End If
                End Set
            End Property

            Public ReadOnly Property Index As Integer
                Get
                    Return Grid.Cols.All.IndexOf(Me)
                End Get
            End Property

            ''' <summary>The sum of the column, an empty cell counting 0.</summary>
            Public ReadOnly Property Footer1Value As Decimal
                Get
                    Dim Sum As Decimal = 0
                    For Each R As DataRow In Grid.Table.Rows
                        Dim Value As Object = Grid.GetValue(R, FieldName)
                        If IsNumeric(Value) Then Sum += CDec(Value)
                    Next
                    Return Sum
                End Get
            End Property
        End Class
    End Class
End Namespace
