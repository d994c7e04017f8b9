' Handles events raised by ModMain's bill and base-data handlers. When a base item is edited or
' imported, it keeps the derived FName_Spell and FBarCode fields in step with their source fields.
' On sale-output bills, double-clicking the barcode field opens a color/size picker that writes
' into the detail grid. The WithEvents fields take their handler objects from ModMain, and every
' Handles clause below depends on those objects.
Imports Easy.Win.EasyUser
Imports Easy.Win.EasyGrid
Imports Easy.Win.Input
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyReport
Imports Easy.Win.DB
Imports Easy.Win.MainMenu
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyPrint
Imports Easy.Win.OA
Imports Easy.Win.SMSC
Imports Easy.Win.FC
Imports Easy.Win.EasyFC
Partial Module ModProc
    Sub Active()

    End Sub

#Region "预定义事件"

    ''' <summary>
    ''' Each field holds the reference ModMain exposes when this module initializes, so later events
    ''' are only received from that same object.
    ''' </summary>
    Private WithEvents BillEvent As Easy.Win.EasyBill.EventHandler = ModMain.EasyBill.EventHandler
    Private WithEvents ReportEvent As Easy.Win.EasyReport.EventHandler = ModMain.EasyReport.EventHandler
    Private WithEvents UserEvent As Easy.Win.EasyUser.EventHandler = ModMain.EasyUser.EventHandler
    Private WithEvents BaseEvent As Easy.Win.EasyBase.EventHandler = ModMain.EasyBase.EventHandler
    Private WithEvents MenuEvent As Easy.Win.MainMenu.EventHandler = ModMain.EasyMenu.EventHandler
    Private WithEvents WhereEvent As Easy.Win.EasyWhere.EventHandler = ModMain.EasyWhere.EventHandler
#End Region

    ''' <summary>
    ''' Dispatches on item class and then on field name, so an edit to any other class or field
    ''' leaves the editor unchanged.
    ''' </summary>
    Private Sub BaseEvent_BasicItemPropChanged(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.BasicItemPropChangedEventArgs) Handles BaseEvent.BasicItemPropChanged
        Select Case e.ItemClassID
            Case "Mat"
                Select Case e.FieldName
                    Case "FCode"
                        ' The grid comes from the editor's window cast to a bill DataWindow, so
                        ' every detail row's barcode is rebuilt whenever the product code changes.
                        With CType(e.DataEditor.BasicDataWindow, Easy.Win.EasyBill.DataWindow).Grid("Product_Detail")
                            Dim Row As Integer
                            For Row = 0 To .Rows.Count - 1
                                ' For example, product code "A1", color code "03" and size code
                                ' "M" concatenate to "A103M".
                                .Item(Row, "FBarCode") = e.NewValue & .Item(Row, "FColorCode") & .Item(Row, "FSizeCode")
                            Next
                        End With
                    Case "FName"
                        e.DataEditor.ItemValue("FName_Spell") = GetChineseSpell(e.NewValue)
                End Select
            Case "Client"
                Select Case e.FieldName
                    Case "FShortName"
                        e.DataEditor.ItemValue("FName_Spell") = GetChineseSpell(e.NewValue)
                End Select
            Case "02", "Expense", "IncomeType", "Comment", "Store"
                Select Case e.FieldName
                    Case "FName"
                        e.DataEditor.ItemValue("FName_Spell") = GetChineseSpell(e.NewValue)
                End Select
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' After an import, this fills FName_Spell only where it is still empty, so a spell that is
    ''' already stored survives a re-import.
    ''' </summary>
    Private Sub BaseEvent_OnImportBasicDataItemComplete(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.OnImportBasicDataItemCompleteEventArgs) Handles BaseEvent.OnImportBasicDataItemComplete
        Select Case e.ItemClassID
            Case "Client"
                If Cnn.GetSingleValue("Select isnull(FName_Spell,'') from Base_Client Where FID=" & e.ItemID) = "" Then
                    ' For clients, the spell is built from FShortName, so an empty short name is
                    ' first filled from FName before the spell is computed.
                    If Cnn.GetSingleValue("Select isnull(FShortName,'') from Base_Client Where FID=" & e.ItemID) = "" Then
                        Cnn.Execute("Update Base_Client set FShortName=FName Where FID=" & e.ItemID)
                    End If
                    ' Single quotes in the spell are doubled so the value stays valid inside the
                    ' SQL string literal.
                    Cnn.Execute("Update Base_Client set FName_Spell='" & Replace(GetChineseSpell(Cnn.GetSingleValue("Select FShortName from Base_Client Where FID=" & e.ItemID)), "'", "''") & "' Where FID=" & e.ItemID)
                End If
            Case "02", "Mat", "Expense", "IncomeType", "Comment"
                Dim FSQLTableName As String
                ' The table name is looked up in t_ItemClass for the item class, which lets all
                ' five classes share one update path.
                FSQLTableName = Cnn.GetSingleValue("Select FSQLTableName from t_ItemClass Where FItemClassID='" & e.ItemClassID & "'")
                If Cnn.GetSingleValue("Select isnull(FName_Spell,'') from " & FSQLTableName & " Where FID=" & e.ItemID) = "" Then
                    Cnn.Execute("Update " & FSQLTableName & " set FName_Spell='" & Replace(GetChineseSpell(Cnn.GetSingleValue("Select FName from " & FSQLTableName & " Where FID=" & e.ItemID)), "'", "''") & "' Where FID=" & e.ItemID)
                End If
            Case Else
                Exit Sub
        End Select
    End Sub

    '选择颜色和尺码
    Private Function GetColorSizeDetail(ByVal SaleGrid As Easy.Win.EasyGrid, ByVal ProductID As Integer, ByVal StorageID As Integer) As Boolean
        ' Returns True only when the dialog closes with OK, and False on any other result, because
        ' that is the function's default value; the form is disposed either way.
        Dim Form As New frmGetColorSizeDetail
        Form.SaleGrid = SaleGrid
        Form.ProductID = ProductID
        Form.StorageID = StorageID
        If Form.ShowDialog() = Windows.Forms.DialogResult.OK Then
            GetColorSizeDetail = True
        End If
        Form.Dispose()
        Form = Nothing
    End Function

    Private Sub BillEvent_BaseItemDoubleClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.BaseItemDoubleClickEventArgs) Handles BillEvent.BaseItemDoubleClick
        Select Case e.TemplateID
            Case "SaleOutput"
                Select Case e.Name
                    Case "BarCode"
                        ' This only acts when the bill is not being browsed.
                        If e.DataWindow.OperateMode <> OperateModeEnum.Browse Then
                            ' Clears the editor's text before the material picker is shown.
                            e.Editor.Text = ""
                            Dim dt As Data.DataTable
                            Dim DetailGrid As Easy.Win.EasyGrid
                            ' Only enabled materials are offered. A Nothing result ends the
                            ' handler, and only the first row's FID is passed to the picker.
                            dt = ModMain.EasyBase.BaseSelect("Base_Materiel", "Base_Materiel.FDisabled=0")
                            If dt Is Nothing Then Exit Sub
                            DetailGrid = e.DataWindow.Grid("Bill_SaleOutput_Detail")
                            ' The storage passed to the picker is read from the bill header's
                            ' FStorageID value.
                            If GetColorSizeDetail(DetailGrid, dt.Rows(0)("FID"), e.DataWindow.BaseItemValue("FStorageID")) Then
                                ' The panel message is refreshed for the grid's current row only
                                ' after the picker confirms with OK.
                                ShowPanelMsg(e.DataWindow, DetailGrid, DetailGrid.Row)
                            End If
                            dt.Dispose()
                            dt = Nothing
                        End If
                    Case Else
                        Exit Sub
                End Select
            Case Else
                Exit Sub
        End Select
    End Sub

End Module
