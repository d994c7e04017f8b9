' Stand-in for the framework's bill module (Easy.Win.EasyBill), which can't be had. Events that
' follow a person's action in a bill screen are raised through the Raise methods; the others by
' the window's operations.
Imports Easy.Win.DB
Imports Easy.Win.EasyPrint
Imports Easy.Win.Input

Namespace Easy.Win.EasyBill
    Public Class BillManager
        Public ReadOnly EventHandler As New EventHandler
        Public BatchProcessing As Boolean

        ''' <summary>Opens a bill's window in its form, which raises Load.</summary>
        Public Function OpenBill(ByVal TemplateID As String) As BillManagerForm
            Dim Form As New BillManagerForm(NewWindow(TemplateID, False))
            Form.Show()
            Return Form
        End Function

        Private Function NewWindow(ByVal TemplateID As String, ByVal ForPrint As Boolean) As BillDataWindow
            Dim R As DataRow = EasyDB.Main.GetSingleRow("Select FBaseTable,FKeyField from t_Template Where FTemplateID=@p0", TemplateID)
            Return New BillDataWindow(TemplateID, R("FBaseTable") & "", R("FKeyField") & "", ForPrint) With {.BillEvents = If(ForPrint, Nothing, EventHandler)}
        End Function

        Public Function Commands(ByVal Form As BillManagerForm) As CommandCollection
            Return Form.DataWindow.Commands
        End Function

        ''' <summary>Adds the rows of Data to the grid by column name, renamed by the grid's fill map; a new current row raises the row change.</summary>
        Public Sub FillGrid(ByVal Grid As EasyGrid, ByVal Data As DataTable, Optional ByVal FieldMap As String = Nothing, Optional ByVal Append As Boolean = True, Optional ByVal Reserved1 As Boolean = False, Optional ByVal Reserved2 As Boolean = False, Optional ByVal AddColumns As Boolean = True)
            Dim OldRow As Integer = If(Append, Grid.Row, -1)
            If Not Append Then Grid.Reset()
            Grid.LoadRows(Data, If(FieldMap, Grid.FillMap), AddColumns)
            If Grid.Row <> OldRow AndAlso Grid.Owner IsNot Nothing Then Grid.Owner.MoveRow(Grid, Grid.Row, OldRow)
        End Sub

        ''' <summary>The chosen rows of a custom data source (t_CustomData) under a filter.</summary>
        Public Function SelCustomData(ByVal Name As String, ByVal Filter As String) As DataTable
            Return SelectDialog.Choose(EasyDB.Main.GetDataTable(EasyDB.Main.GetSingleValue("Select FSQL from t_CustomData Where FName=@p0", Name) & " Where " & Filter))
        End Function

        ''' <summary>A print window of a print template's items.</summary>
        Public Function GetCustomPrintDataWindow(ByVal TemplateID As String) As DataWindow
            Return New DataWindow(TemplateID, "", "")
        End Function

        ''' <summary>Prints a saved bill with a format: OnFormatPrint works on a print copy, which is printed.</summary>
        Public Sub PrintBill(ByVal Window As DataWindow, ByVal PrintFormatID As String)
            Using Copy As BillDataWindow = NewWindow(Window.TemplateID, True)
                Copy.MoveToRecord(Window.CurBillID)
                EventHandler.DoOnFormatPrint(Window, Window.Args(New EventHandler.OnFormatPrintEventArgs With {.PrintFormatID = PrintFormatID, .PrintDataWindow = Copy}))
                Printer.Print(PrintFormatID, Copy, Window.TemplateID)
            End Using
        End Sub
    End Class

    Public Class EventHandler
        Public Class BillEventArgs
            Inherits System.EventArgs
            Public TemplateID As String
            Public Name As String
            Public DataWindow As DataWindow
            Public BillID As Integer
            Public Cancel As Boolean
        End Class

        Public Class CancelEventArgs
            Inherits BillEventArgs
        End Class

        Public Class CheckEventArgs
            Inherits BillEventArgs
        End Class

        Public Class BeforeUnCheckEventArgs
            Inherits BillEventArgs
        End Class

        Public Class BeforeSaveEventArgs
            Inherits BillEventArgs
        End Class

        Public Class LoadEventArgs
            Inherits BillEventArgs
        End Class

        Public Class BeginAddNewEventArgs
            Inherits BillEventArgs
        End Class

        Public Class RecordChangedEventArgs
            Inherits BillEventArgs
        End Class

        Public Class KeyEventArgs
            Inherits BillEventArgs
            Public KeyCode As Keys
        End Class

        Public Class BaseItemDoubleClickEventArgs
            Inherits BillEventArgs
            Public Editor As EasyEditor
        End Class

        Public Class BaseItemValueChangedEventArgs
            Inherits BaseItemDoubleClickEventArgs
            Public OldValue As Object
            Public NewValue As Object
        End Class

        Public Class BaseItemKeyEventArgs
            Inherits BaseItemDoubleClickEventArgs
            Public KeyCode As Keys
            Public Handled As Boolean
        End Class

        Public Class BaseItemSetDynamicFilterEventArgs
            Inherits BaseItemDoubleClickEventArgs
            Public DynamicFixedFilter As String = ""
        End Class

        Public Class CommandClickEventArgs
            Inherits BillEventArgs
            Public CommandName As String
            Public UnDoDefault As Boolean
        End Class

        Public Class SetCommandStateEventArgs
            Inherits BillEventArgs
            Public Commands As CommandCollection
            Public OperateMode As OperateModeEnum
        End Class

        Public Class GridAfterRowColChangeEventArgs
            Inherits BillEventArgs
            Public Grid As EasyGrid
            Public NewRow As Integer
            Public OldRow As Integer
        End Class

        Public Class GridBeforeDeleteRowEventArgs
            Inherits BillEventArgs
            Public Grid As EasyGrid
            Public Row As Integer
        End Class

        Public Class GridItemChangedEventArgs
            Inherits GridBeforeDeleteRowEventArgs
            Public Col As Integer
            Public OldValue As Object
            Public NewValue As Object
        End Class

        Public Class OnFormatPrintEventArgs
            Inherits BillEventArgs
            Public PrintFormatID As String
            Public PrintDataWindow As DataWindow
        End Class

        Public Event BaseItemValueChanged(ByVal sender As Object, ByVal e As BaseItemValueChangedEventArgs)
        Public Event BaseItemDoubleClick(ByVal sender As Object, ByVal e As BaseItemDoubleClickEventArgs)
        Public Event BaseItemKeyDown(ByVal sender As Object, ByVal e As BaseItemKeyEventArgs)
        Public Event BaseItemSetDynamicFilter(ByVal sender As Object, ByVal e As BaseItemSetDynamicFilterEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event CommandClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)
        Public Event OnAboutClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)
        Public Event GridItemChanged(ByVal sender As Object, ByVal e As GridItemChangedEventArgs)
        Public Event GridAfterRowColChange(ByVal sender As Object, ByVal e As GridAfterRowColChangeEventArgs)
        Public Event GridBeforeDeleteRow(ByVal sender As Object, ByVal e As GridBeforeDeleteRowEventArgs)
        Public Event BeforeSave(ByVal sender As Object, ByVal e As BeforeSaveEventArgs)
        Public Event BeforeCheck(ByVal sender As Object, ByVal e As CheckEventArgs)
        Public Event BeforeCheck1(ByVal sender As Object, ByVal e As CancelEventArgs)
        Public Event AfterCheck1(ByVal sender As Object, ByVal e As CancelEventArgs)
        Public Event AfterCheck3(ByVal sender As Object, ByVal e As CancelEventArgs)
        Public Event BeforeUnCheck(ByVal sender As Object, ByVal e As BeforeUnCheckEventArgs)
        Public Event Load(ByVal sender As Object, ByVal e As LoadEventArgs)
        Public Event BeginAddNew(ByVal sender As Object, ByVal e As BeginAddNewEventArgs)
        Public Event RecordChanged(ByVal sender As Object, ByVal e As RecordChangedEventArgs)
        Public Event SetCommandState(ByVal sender As Object, ByVal e As SetCommandStateEventArgs)
        Public Event OnFormatPrint(ByVal sender As Object, ByVal e As OnFormatPrintEventArgs)

        ' A person's actions in a bill screen.

        ''' <summary>A value typed into an item.</summary>
        Public Sub RaiseBaseItemValueChanged(ByVal Window As DataWindow, ByVal Name As String, ByVal Value As Object)
            Dim e As BaseItemValueChangedEventArgs = Window.Args(New BaseItemValueChangedEventArgs With {.Name = Name, .Editor = Window.BaseItemEditor(Name), .OldValue = Window.BaseItemValue(Name), .NewValue = Value})
            Window.BaseItemValue(Name) = Value
            RaiseEvent BaseItemValueChanged(Window, e)
        End Sub

        Public Sub RaiseBaseItemDoubleClick(ByVal Window As DataWindow, ByVal Name As String)
            RaiseEvent BaseItemDoubleClick(Window, Window.Args(New BaseItemDoubleClickEventArgs With {.Name = Name, .Editor = Window.BaseItemEditor(Name)}))
        End Sub

        ''' <summary>A key pressed in an item; True where a handler took it.</summary>
        Public Function RaiseBaseItemKeyDown(ByVal Window As DataWindow, ByVal Name As String, ByVal Key As Keys) As Boolean
            Dim e As BaseItemKeyEventArgs = Window.Args(New BaseItemKeyEventArgs With {.Name = Name, .Editor = Window.BaseItemEditor(Name), .KeyCode = Key})
            RaiseEvent BaseItemKeyDown(Window, e)
            Return e.Handled
        End Function

        ''' <summary>An item's list opened: the rows it offers under the handlers' filter.</summary>
        Public Function RaiseBaseItemSetDynamicFilter(ByVal Window As DataWindow, ByVal Name As String) As DataTable
            Dim e As BaseItemSetDynamicFilterEventArgs = Window.Args(New BaseItemSetDynamicFilterEventArgs With {.Name = Name, .Editor = Window.BaseItemEditor(Name)})
            RaiseEvent BaseItemSetDynamicFilter(Window, e)
            Return Window.BaseItemComboBox(Name).List(e.DynamicFixedFilter)
        End Function

        Public Sub RaiseKeyUp(ByVal Window As DataWindow, ByVal Key As Keys)
            RaiseEvent KeyUp(Window, Window.Args(New KeyEventArgs With {.KeyCode = Key}))
        End Sub

        ''' <summary>A command clicked, unless it is off; unless a handler undoes it, a row command acts on the active grid.</summary>
        Public Sub RaiseCommandClick(ByVal Window As DataWindow, ByVal CommandName As String)
            If Not Window.Commands(CommandName).Enabled Then Exit Sub
            Dim e As CommandClickEventArgs = Window.Args(New CommandClickEventArgs With {.CommandName = CommandName})
            RaiseEvent CommandClick(Window, e)
            If e.UnDoDefault Then Exit Sub
            Dim Grid As EasyGrid = If(TryCast(Window.ActiveControl, EasyGrid), Window.Grid)
            Select Case CommandName
                Case "cmdAddRow" : Window.GridAddRow(Grid)
                Case "cmdInsertRow" : Window.GridInsertRow(Grid)
                Case "cmdDeleteRow" : Window.GridDeleteRow(Grid)
            End Select
        End Sub

        Public Sub RaiseOnAboutClick(ByVal Window As DataWindow)
            Dim e As CommandClickEventArgs = Window.Args(New CommandClickEventArgs With {.CommandName = "About"})
            RaiseEvent OnAboutClick(Window, e)
            If Not e.UnDoDefault Then ShowAbout()
        End Sub

        ''' <summary>A cell edited; a column worked out from it that changes raises its own event.</summary>
        Public Sub RaiseGridItemChanged(ByVal Window As DataWindow, ByVal Grid As EasyGrid, ByVal Row As Integer, ByVal Field As String, ByVal Value As Object)
            Dim Worked As New Dictionary(Of String, Object)
            For Each C As EasyGrid.Column In Grid.Cols.All.FindAll(Function(X) X.Expression <> "")
                Worked(C.FieldName) = Grid.Item(Row, C.FieldName)
            Next
            Dim OldValue As Object = Grid.Item(Row, Field)
            Grid.Item(Row, Field) = Value
            Window.OnGridItemChanged(Grid, Row, Field, OldValue)
            For Each Pair As KeyValuePair(Of String, Object) In Worked
                If Not Same(Pair.Value, Grid.Item(Row, Pair.Key)) Then Window.OnGridItemChanged(Grid, Row, Pair.Key, Pair.Value)
            Next
        End Sub

        ''' <summary>A row clicked in a grid.</summary>
        Public Sub RaiseGridAfterRowColChange(ByVal Window As DataWindow, ByVal Grid As EasyGrid, ByVal Row As Integer)
            Window.MoveRow(Grid, Row, Grid.Row)
        End Sub

        ' The window's own operations.

        Friend Sub DoGridItemChanged(ByVal sender As Object, ByVal e As GridItemChangedEventArgs)
            RaiseEvent GridItemChanged(sender, e)
        End Sub

        Friend Sub DoGridAfterRowColChange(ByVal sender As Object, ByVal e As GridAfterRowColChangeEventArgs)
            RaiseEvent GridAfterRowColChange(sender, e)
        End Sub

        Friend Sub DoGridBeforeDeleteRow(ByVal sender As Object, ByVal e As GridBeforeDeleteRowEventArgs)
            RaiseEvent GridBeforeDeleteRow(sender, e)
        End Sub

        Friend Sub DoBeforeSave(ByVal sender As Object, ByVal e As BeforeSaveEventArgs)
            RaiseEvent BeforeSave(sender, e)
        End Sub

        Friend Sub DoBeforeCheck(ByVal sender As Object, ByVal e As CheckEventArgs)
            RaiseEvent BeforeCheck(sender, e)
        End Sub

        Friend Sub DoBeforeCheck1(ByVal sender As Object, ByVal e As CancelEventArgs)
            RaiseEvent BeforeCheck1(sender, e)
        End Sub

        Friend Sub DoAfterCheck1(ByVal sender As Object, ByVal e As CancelEventArgs)
            RaiseEvent AfterCheck1(sender, e)
        End Sub

        Friend Sub DoAfterCheck3(ByVal sender As Object, ByVal e As CancelEventArgs)
            RaiseEvent AfterCheck3(sender, e)
        End Sub

        Friend Sub DoBeforeUnCheck(ByVal sender As Object, ByVal e As BeforeUnCheckEventArgs)
            RaiseEvent BeforeUnCheck(sender, e)
        End Sub

        Friend Sub DoLoad(ByVal sender As Object, ByVal e As LoadEventArgs)
            RaiseEvent Load(sender, e)
        End Sub

        Friend Sub DoBeginAddNew(ByVal sender As Object, ByVal e As BeginAddNewEventArgs)
            RaiseEvent BeginAddNew(sender, e)
        End Sub

        Friend Sub DoRecordChanged(ByVal sender As Object, ByVal e As RecordChangedEventArgs)
            RaiseEvent RecordChanged(sender, e)
        End Sub

        Friend Sub DoSetCommandState(ByVal sender As Object, ByVal e As SetCommandStateEventArgs)
            RaiseEvent SetCommandState(sender, e)
        End Sub

        Friend Sub DoOnFormatPrint(ByVal sender As Object, ByVal e As OnFormatPrintEventArgs)
            RaiseEvent OnFormatPrint(sender, e)
        End Sub
    End Class
End Namespace
