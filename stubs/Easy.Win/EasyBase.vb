' Stand-in for the framework's base data module (Easy.Win.EasyBase), which can't be had. A base
' data editor is a window of an item class (t_ItemClass) over its table; the screens are not rebuilt.
Imports System.Linq
Imports Easy.Win.DB
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyUser

Namespace Easy.Win.EasyBase
    Public Class DataEditor
        Public ReadOnly ItemClassID As String
        Public ReadOnly BasicDataWindow As DataWindow
        Private ReadOnly Events As EventHandler

        Friend Sub New(ByVal ItemClassID As String, ByVal Events As EventHandler)
            Me.ItemClassID = ItemClassID
            Me.Events = Events
            BasicDataWindow = New DataWindow(ItemClassID, EasyDB.Main.GetSingleValue("Select FSQLTableName from t_ItemClass Where FItemClassID=@p0", ItemClassID), "FID")
        End Sub

        Public Property ItemValue(ByVal Name As String) As Object
            Get
                Return BasicDataWindow.BaseItemValue(Name)
            End Get
            Set(ByVal value As Object)
                BasicDataWindow.BaseItemValue(Name) = value
            End Set
        End Property

        ''' <summary>Starts a new item, or a copy of the one shown, and raises BasicBeginAdd.</summary>
        Public Sub AddNew(Optional ByVal IsCopy As Boolean = False)
            If IsCopy Then
                ItemValue("FID") = 0
                BasicDataWindow.SetMode(OperateModeEnum.AddNew)
            Else
                BasicDataWindow.AddNew()
            End If
            Events.DoBasicBeginAdd(Me, New EventHandler.BasicBeginAddEventArgs With {.ItemClassID = ItemClassID, .IsCopy = IsCopy, .DataEditor = Me})
        End Sub

        Public Function Save() As Boolean
            Return BasicDataWindow.Save()
        End Function
    End Class

    Public Class BaseManager
        Public ReadOnly EventHandler As New EventHandler

        ''' <summary>Opens the editor of an item class, on an item where one is named.</summary>
        Public Function OpenEditor(ByVal ItemClassID As String, Optional ByVal ItemID As Integer = 0) As DataEditor
            Dim Editor As New DataEditor(ItemClassID, EventHandler)
            If ItemID > 0 Then Editor.BasicDataWindow.MoveToRecord(ItemID)
            Return Editor
        End Function

        ''' <summary>The chosen rows of a base table under a filter; Nothing on Cancel.</summary>
        Public Function BaseSelect(ByVal TableName As String, ByVal Filter As String, Optional ByVal OrderBy As String = "", Optional ByVal MultiSelect As Boolean = True) As DataTable
            Return SelectDialog.Choose(EasyDB.Main.GetDataTable("Select * from " & TableName & " Where " & Filter & If(OrderBy = "", "", " Order By " & OrderBy)), MultiSelect)
        End Function

        ''' <summary>Adds rows to an item class's table, raising OnImportBasicDataItemComplete for each.</summary>
        Public Sub ImportBasicData(ByVal ItemClassID As String, ByVal Data As DataTable)
            Dim Cnn As EasyDB = EasyDB.Main
            Dim Table As String = Cnn.GetSingleValue("Select FSQLTableName from t_ItemClass Where FItemClassID=@p0", ItemClassID)
            Dim Fields As DataColumnCollection = Cnn.GetDataTable("Select * from " & Table & " Where 1=0").Columns
            For Each R As DataRow In Data.Rows
                Dim ID As Integer = UserManager.Current.GetDBKey(Table, "FID")
                Dim Names As New List(Of String) From {"FID"}
                Dim Values As New List(Of Object) From {ID}
                For Each C As DataColumn In Data.Columns
                    If Fields.Contains(C.ColumnName) AndAlso Not C.ColumnName.Equals("FID", StringComparison.OrdinalIgnoreCase) Then
                        Names.Add(C.ColumnName)
                        Values.Add(ToColumn(R(C), Fields(C.ColumnName).DataType))
                    End If
                Next
                Cnn.Execute("Insert into " & Table & "(" & String.Join(",", Names) & ")Values(" & String.Join(",", Names.Select(Function(N, i) "@p" & i)) & ")", Values.ToArray)
                EventHandler.DoOnImportBasicDataItemComplete(Me, New EventHandler.OnImportBasicDataItemCompleteEventArgs With {.ItemClassID = ItemClassID, .ItemID = ID})
            Next
        End Sub
    End Class

    Public Class EventHandler
        Public Class BasicItemPropChangedEventArgs
            Inherits System.EventArgs
            Public ItemClassID As String
            Public FieldName As String
            Public NewValue As Object
            Public DataEditor As DataEditor
        End Class

        Public Class BasicBeginAddEventArgs
            Inherits System.EventArgs
            Public ItemClassID As String
            Public IsCopy As Boolean
            Public DataEditor As DataEditor
        End Class

        Public Class BasicDataEditorCommandClickEventArgs
            Inherits System.EventArgs
            Public ItemClassID As String
            Public CommandName As String
            Public DataEditor As DataEditor
        End Class

        Public Class OnImportBasicDataItemCompleteEventArgs
            Inherits System.EventArgs
            Public ItemClassID As String
            Public ItemID As Integer
        End Class

        Public Class CommandClickEventArgs
            Inherits System.EventArgs
            Public UnDoDefault As Boolean
        End Class

        Public Event BasicItemPropChanged(ByVal sender As Object, ByVal e As BasicItemPropChangedEventArgs)
        Public Event BasicBeginAdd(ByVal sender As Object, ByVal e As BasicBeginAddEventArgs)
        Public Event BasicDataEditorCommandClick(ByVal sender As Object, ByVal e As BasicDataEditorCommandClickEventArgs)
        Public Event OnImportBasicDataItemComplete(ByVal sender As Object, ByVal e As OnImportBasicDataItemCompleteEventArgs)
        Public Event OnAboutClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)

        ''' <summary>A value typed into an editor's item.</summary>
        Public Sub RaiseBasicItemPropChanged(ByVal Editor As DataEditor, ByVal FieldName As String, ByVal Value As Object)
            Editor.ItemValue(FieldName) = Value
            RaiseEvent BasicItemPropChanged(Editor, New BasicItemPropChangedEventArgs With {.ItemClassID = Editor.ItemClassID, .FieldName = FieldName, .NewValue = Value, .DataEditor = Editor})
        End Sub

        ''' <summary>A button clicked in an editor.</summary>
        Public Sub RaiseBasicDataEditorCommandClick(ByVal Editor As DataEditor, ByVal CommandName As String)
            RaiseEvent BasicDataEditorCommandClick(Editor, New BasicDataEditorCommandClickEventArgs With {.ItemClassID = Editor.ItemClassID, .CommandName = CommandName, .DataEditor = Editor})
        End Sub

        Public Sub RaiseOnAboutClick()
            Dim e As New CommandClickEventArgs
            RaiseEvent OnAboutClick(Me, e)
            If Not e.UnDoDefault Then ShowAbout()
        End Sub

        Friend Sub DoBasicBeginAdd(ByVal sender As Object, ByVal e As BasicBeginAddEventArgs)
            RaiseEvent BasicBeginAdd(sender, e)
        End Sub

        Friend Sub DoOnImportBasicDataItemComplete(ByVal sender As Object, ByVal e As OnImportBasicDataItemCompleteEventArgs)
            RaiseEvent OnImportBasicDataItemComplete(sender, e)
        End Sub
    End Class
End Namespace
