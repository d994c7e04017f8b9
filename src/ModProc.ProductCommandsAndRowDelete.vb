' Handles three kinds of events in this module: command buttons in the basic-data editor for items
' of class "Mat", row deletion in several bill templates, and variable lookup for query
' conditions. The editor handler moves colors and sizes between pool grids (Base_Color, Base_Size)
' and the product's chosen grids (Product_Color, Product_Size), and passes Product_Detail to the
' AddColorDetail, AddSizeDetail, DeleColorDetail and DeleSizeDetail helpers on each move. It also
' rebuilds barcodes and prints labels from the selected detail row. The delete handler removes
' DetailSaveGrid rows that match a DetailSumGrid row before that row goes, and the variable
' handler supplies the logged-in store ID.
Imports Easy.Win
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyBill.DataWindow
Imports Easy.Win.EasyBill.EventHandler
Imports Easy.Win.EasyUser
Imports Easy.Win.DB
Imports Easy.Win.MainMenu
Imports Easy.Win.EasyBase.EventHandler
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyWhere.EventHandler


Partial Module ModProc
    ''' <summary>
    ''' Acts only when ItemClassID is "Mat"; other item classes and command names not listed here
    ''' fall through with no effect. The add commands move pool rows into the product grids and the
    ''' delete commands rebuild pool rows from product rows, so each color or size sits in one of
    ''' the two grids.
    ''' </summary>
    Private Sub BaseEvent_BasicDataEditorCommandClick(ByVal sender As Object, ByVal e As BasicDataEditorCommandClickEventArgs) Handles BaseEvent.BasicDataEditorCommandClick
        If e.ItemClassID = "Mat" Then
            Select Case e.CommandName
                Case "btnAddColor"
                    Dim tmpBaseColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Color")
                    ' A negative Row means the pool has no current row, so there is nothing to
                    ' move.
                    If tmpBaseColorGrid.Row < 0 Then
                        Exit Sub
                    End If
                    ' Only a pool row with a positive FID is copied; a row with FID 0 or less is
                    ' still removed by the Delete below, so it is discarded rather than moved.
                    If tmpBaseColorGrid.Item(, "FID") > 0 Then
                        ' The new product row gets only FColorID; the color code goes to
                        ' AddColorDetail straight from the pool row.
                        Dim tmpProductColorRow As RowCollection.Row = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Color").Rows.Add
                        tmpProductColorRow.Item("FColorID") = tmpBaseColorGrid.Item(, "FID")
                        tmpProductColorRow = Nothing
                        ' FID and FCode are read from the pool's current row here, which has to
                        ' happen before the Delete below removes that row.
                        AddColorDetail(e.DataEditor.ItemValue("FCode"), tmpBaseColorGrid.Item(, "FID"), tmpBaseColorGrid.Item(, "FCode"), CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Size"), CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail"))
                    End If
                    tmpBaseColorGrid.Rows.Delete()
                Case "btnAddAllColor"
                    Dim tmpCode As String = e.DataEditor.ItemValue("FCode")
                    Dim tmpGridS As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Size")
                    Dim tmpGridD As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail")
                    Dim tmpBaseColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Color")
                    Dim tmpProductColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Color")
                    Dim tmpBaseColorRowIndex As Integer
                    Dim tmpProductColorRow As RowCollection.Row
                    ' The bound is taken from the pool before anything changes, and the pool is
                    ' not altered inside the loop, so every index stays valid; an empty pool skips
                    ' the body.
                    For tmpBaseColorRowIndex = 0 To tmpBaseColorGrid.Rows.Count - 1
                        If tmpBaseColorGrid.Item(tmpBaseColorRowIndex, "FID") > 0 Then
                            tmpProductColorRow = tmpProductColorGrid.Rows.Add
                            tmpProductColorRow.Item("FColorID") = tmpBaseColorGrid.Item(tmpBaseColorRowIndex, "FID")
                            tmpProductColorRow = Nothing
                            AddColorDetail(tmpCode, tmpBaseColorGrid.Item(tmpBaseColorRowIndex, "FID"), tmpBaseColorGrid.Item(tmpBaseColorRowIndex, "FCode"), tmpGridS, tmpGridD)
                        End If
                    Next
                    tmpProductColorGrid = Nothing
                    ' Clearing after the loop empties the pool all at once, including rows skipped
                    ' for a non-positive FID.
                    tmpBaseColorGrid.Rows.Clear()
                Case "btnDelColor"
                    Dim tmpBaseColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Color")
                    Dim tmpProductColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Color")
                    If tmpProductColorGrid.Row < 0 Then
                        Exit Sub
                    End If
                    ' Reverse of btnAddColor: a pool row is rebuilt from the product row's ID,
                    ' code and name, so the color can be added again later.
                    If tmpProductColorGrid.Item(, "FColorID") > 0 Then
                        tmpBaseColorGrid.Rows.Insert()
                        tmpBaseColorGrid.Item(, "FID") = tmpProductColorGrid.Item(, "FColorID")
                        tmpBaseColorGrid.Item(, "FCode") = tmpProductColorGrid.Item(, "FColorCode")
                        tmpBaseColorGrid.Item(, "FName") = tmpProductColorGrid.Item(, "FColorName")
                        ' DeleColorDetail receives only the color ID and the detail grid, not the
                        ' size grid.
                        DeleColorDetail(tmpProductColorGrid.Item(, "FColorID"), CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail"))
                    End If
                    tmpProductColorGrid.Rows.Delete()
                    tmpProductColorGrid = Nothing
                Case "btnDelAllColor"
                    Dim tmpGridD As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail")
                    Dim tmpBaseColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Color")
                    Dim tmpProductColorGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Color")
                    Dim tmpProductColorRowIndex As Integer
                    ' Product rows are only read inside the loop; DeleteAll runs after it, so the
                    ' indexes do not shift while the loop runs.
                    For tmpProductColorRowIndex = 0 To tmpProductColorGrid.Rows.Count - 1
                        If tmpProductColorGrid.Item(tmpProductColorRowIndex, "FColorID") > 0 Then
                            tmpBaseColorGrid.Rows.Insert()
                            tmpBaseColorGrid.Item(, "FID") = tmpProductColorGrid.Item(tmpProductColorRowIndex, "FColorID")
                            tmpBaseColorGrid.Item(, "FCode") = tmpProductColorGrid.Item(tmpProductColorRowIndex, "FColorCode")
                            tmpBaseColorGrid.Item(, "FName") = tmpProductColorGrid.Item(tmpProductColorRowIndex, "FColorName")
                            DeleColorDetail(tmpProductColorGrid.Item(tmpProductColorRowIndex, "FColorID"), tmpGridD)
                        End If
                    Next
                    tmpProductColorGrid.Rows.DeleteAll()
                    tmpProductColorGrid = Nothing
                Case "btnAddSize"
                    Dim tmpBaseSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Size")
                    If tmpBaseSizeGrid.Row < 0 Then
                        Exit Sub
                    End If
                    ' Same pattern as btnAddColor with the roles swapped: the size goes to
                    ' Product_Size, and AddSizeDetail receives the Product_Color grid.
                    If tmpBaseSizeGrid.Item(, "FID") > 0 Then
                        Dim tmpProductSizeRow As RowCollection.Row = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Size").Rows.Add
                        tmpProductSizeRow.Item("FSizeID") = tmpBaseSizeGrid.Item(, "FID")
                        tmpProductSizeRow = Nothing
                        AddSizeDetail(CType(e.DataEditor.ItemValue("FCode"), String), CType(tmpBaseSizeGrid.Item(, "FID"), Integer), CType(tmpBaseSizeGrid.Item(, "FCode"), String), CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Color"), CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail"))
                    End If
                    tmpBaseSizeGrid.Rows.Delete()
                Case "btnAddAllSize"
                    Dim tmpCode As String = e.DataEditor.ItemValue("FCode")
                    Dim tmpGridC As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Color")
                    Dim tmpGridD As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail")
                    Dim tmpBaseSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Size")
                    Dim tmpProductSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Size")
                    Dim tmpBaseSizeRowIndex As Integer
                    Dim tmpProductSizeRow As RowCollection.Row
                    ' Mirrors btnAddAllColor; skipped rows are still lost when the pool is cleared
                    ' afterwards.
                    For tmpBaseSizeRowIndex = 0 To tmpBaseSizeGrid.Rows.Count - 1
                        If tmpBaseSizeGrid.Item(tmpBaseSizeRowIndex, "FID") > 0 Then
                            tmpProductSizeRow = tmpProductSizeGrid.Rows.Add
                            tmpProductSizeRow.Item("FSizeID") = tmpBaseSizeGrid.Item(tmpBaseSizeRowIndex, "FID")
                            tmpProductSizeRow = Nothing
                            AddSizeDetail(tmpCode, tmpBaseSizeGrid.Item(tmpBaseSizeRowIndex, "FID"), tmpBaseSizeGrid.Item(tmpBaseSizeRowIndex, "FCode"), tmpGridC, tmpGridD)
                        End If
                    Next
                    tmpProductSizeGrid = Nothing
                    tmpBaseSizeGrid.Rows.Clear()
                Case "btnDelSize"
                    Dim tmpBaseSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Size")
                    Dim tmpProductSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Size")
                    If tmpProductSizeGrid.Row < 0 Then
                        Exit Sub
                    End If
                    ' Mirrors btnDelColor, rebuilding the size pool row from FSizeID, FSizeCode
                    ' and FSizeName.
                    If tmpProductSizeGrid.Item(, "FSizeID") > 0 Then
                        tmpBaseSizeGrid.Rows.Insert()
                        tmpBaseSizeGrid.Item(, "FID") = tmpProductSizeGrid.Item(, "FSizeID")
                        tmpBaseSizeGrid.Item(, "FCode") = tmpProductSizeGrid.Item(, "FSizeCode")
                        tmpBaseSizeGrid.Item(, "FName") = tmpProductSizeGrid.Item(, "FSizeName")
                        DeleSizeDetail(tmpProductSizeGrid.Item(, "FSizeID"), CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail"))
                    End If
                    tmpProductSizeGrid.Rows.Delete()
                    tmpProductSizeGrid = Nothing
                Case "btnDelAllSize"
                    Dim tmpGridD As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail")
                    Dim tmpBaseSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Base_Size")
                    Dim tmpProductSizeGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Size")
                    Dim tmpProductSizeRowIndex As Integer
                    ' As with colors, all size rows are read first and removed together by
                    ' DeleteAll after the loop.
                    For tmpProductSizeRowIndex = 0 To tmpProductSizeGrid.Rows.Count - 1
                        If tmpProductSizeGrid.Item(tmpProductSizeRowIndex, "FSizeID") > 0 Then
                            tmpBaseSizeGrid.Rows.Insert()
                            tmpBaseSizeGrid.Item(, "FID") = tmpProductSizeGrid.Item(tmpProductSizeRowIndex, "FSizeID")
                            tmpBaseSizeGrid.Item(, "FCode") = tmpProductSizeGrid.Item(tmpProductSizeRowIndex, "FSizeCode")
                            tmpBaseSizeGrid.Item(, "FName") = tmpProductSizeGrid.Item(tmpProductSizeRowIndex, "FSizeName")
                            DeleSizeDetail(tmpProductSizeGrid.Item(tmpProductSizeRowIndex, "FSizeID"), tmpGridD)
                        End If
                    Next
                    tmpProductSizeGrid.Rows.DeleteAll()
                    tmpProductSizeGrid = Nothing
                Case "btnReBuildBarCode"
                    ' Answering No leaves every barcode as it was.
                    If MsgBox("确定重新生成条码？", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "提示") = MsgBoxResult.Yes Then
                        Dim tmpCode As String = e.DataEditor.ItemValue("FCode")
                        Dim tmpGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail")
                        Dim Ix As Integer
                        For Ix = 0 To tmpGrid.Rows.Count - 1
                            ' Each barcode is the product code followed by the row's color code
                            ' and size code; for example, product "P01", color "RD" and size "M"
                            ' give "P01RDM". Every detail row is overwritten, including barcodes
                            ' that were entered by hand.
                            tmpGrid.Item(Ix, "FBarCode") = tmpCode & tmpGrid.Item(Ix, "FColorCode") & tmpGrid.Item(Ix, "FSizeCode")
                        Next
                        tmpGrid = Nothing
                    End If
                Case "btnPrintLabel"
                    Dim tmpGrid As EasyGrid = CType(e.DataEditor.BasicDataWindow, DataWindow).Grid("Product_Detail")
                    ' Label content comes from the detail grid's current row, so without one there
                    ' is nothing to print.
                    If tmpGrid.Row < 0 Then
                        Exit Sub
                    End If
                    ' The user picks a label-class template; an empty name means no template was
                    ' chosen.
                    Dim tmpPrintTemplateName As String = EasyPrint.PrintFormatSel(Easy.Win.EasyPrint.PrintTemplateClassEnum.Label)
                    If tmpPrintTemplateName = "" Then
                        Exit Sub
                    End If
                    ' Only the two template names below produce output; any other selection does
                    ' nothing.
                    Select Case tmpPrintTemplateName
                        Case "ProdLabel"
                            ' ProdLabel fills only the barcode image and its text from the current
                            ' detail row.
                            Dim tmpBill As DataWindow = EasyBill.GetCustomPrintDataWindow(tmpPrintTemplateName)
                            tmpBill.BaseItemBarCode("FBarCode").Value = tmpGrid.Item(, "FBarCode")
                            tmpBill.BaseItemTextBox("FBarCode").Value = tmpGrid.Item(, "FBarCode")
                            ' Copies are set from FStockNumber only when it is positive; otherwise
                            ' PrintCopies keeps whatever value it already had.
                            If tmpGrid.Item(, "FStockNumber") > 0 Then
                                EasyPrint.PrintCopies = CType(tmpGrid.Item(, "FStockNumber"), Integer)
                            End If
                            ' Yes previews, No prints at once, and Cancel does neither.
                            Select Case MsgBox("是否进行预览？", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "提示")
                                Case MsgBoxResult.Yes
                                    EasyPrint.Preview(tmpPrintTemplateName, tmpBill, "条码标签")
                                Case MsgBoxResult.No
                                    EasyPrint.Print(tmpPrintTemplateName, tmpBill, "条码标签")
                                Case MsgBoxResult.Cancel
                            End Select
                            ' The print window is disposed after the dialog whatever the answer,
                            ' Cancel included.
                            tmpBill.Dispose()
                            tmpBill = Nothing
                        Case "ProdLabel1"
                            Dim tmpBill As DataWindow = EasyBill.GetCustomPrintDataWindow(tmpPrintTemplateName)
                            ' ProdLabel1 mixes editor header values (FCode, FFabric, the FName of
                            ' the FParentID selection and three check boxes) with the current
                            ' detail row's color, sizes and barcode.
                            tmpBill.BaseItemValue("FProductCode") = CType(e.DataEditor.BasicDataWindow, DataWindow).BaseItemValue("FCode")
                            tmpBill.BaseItemValue("FColorName") = tmpGrid.Item(, "FColorName")
                            tmpBill.BaseItemBarCode("FBarCode").Value = tmpGrid.Item(, "FBarCode")
                            tmpBill.BaseItemTextBox("FBarCode").Value = tmpGrid.Item(, "FBarCode")
                            tmpBill.BaseItemValue("FFabric") = CType(e.DataEditor.BasicDataWindow, DataWindow).BaseItemValue("FFabric")
                            tmpBill.BaseItemValue("FProductName") = CType(e.DataEditor.BasicDataWindow, DataWindow).BaseItemComboBox("FParentID").Field("FName")
                            tmpBill.BaseItemValue("FSizeName") = tmpGrid.Item(, "FSizeName")
                            tmpBill.BaseItemValue("FSizeName2") = tmpGrid.Item(, "FSizeName2")
                            tmpBill.BaseItemCheckBox("FZXBZ1").Value = CType(e.DataEditor.BasicDataWindow, DataWindow).BaseItemCheckBox("FZXBZ1").Value
                            tmpBill.BaseItemCheckBox("FZXBZ2").Value = CType(e.DataEditor.BasicDataWindow, DataWindow).BaseItemCheckBox("FZXBZ2").Value
                            tmpBill.BaseItemCheckBox("FZXBZ3").Value = CType(e.DataEditor.BasicDataWindow, DataWindow).BaseItemCheckBox("FZXBZ3").Value
                            If tmpGrid.Item(, "FStockNumber") > 0 Then
                                EasyPrint.PrintCopies = CType(tmpGrid.Item(, "FStockNumber"), Integer)
                            End If
                            ' As in the ProdLabel branch, Yes previews, No prints, and Cancel
                            ' gives no output.
                            Select Case MsgBox("是否进行预览？", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "提示")
                                Case MsgBoxResult.Yes
                                    EasyPrint.Preview(tmpPrintTemplateName, tmpBill, "条码标签")
                                Case MsgBoxResult.No
                                    EasyPrint.Print(tmpPrintTemplateName, tmpBill, "条码标签")
                                Case MsgBoxResult.Cancel
                            End Select
                            tmpBill.Dispose()
                            tmpBill = Nothing
                    End Select
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Runs before a grid row is deleted, and only for the listed bill templates and the grid named
    ''' DetailSumGrid.
    ''' </summary>
    Private Sub BillEvent_GridBeforeDeleteRow(ByVal sender As Object, ByVal e As GridBeforeDeleteRowEventArgs) Handles BillEvent.GridBeforeDeleteRow
        Select Case e.TemplateID
            Case "StockOrder", "StockInput", "OtherInput", "SaleOrder", "BatchSaleOut", "OtherOutput", "MoveBill", "MoveInApply", "MoveInInform", "CheckBill", "CheckInput"
                Select Case e.Name
                    Case "DetailSumGrid"
                        ' DetailSaveGrid holds the rows behind each summary row; a row belongs to
                        ' the summary row when both FRowKey and FMaterielID match.
                        Dim tmpGrid As EasyGrid = e.DataWindow.Grid("DetailSaveGrid")
                        Dim Ix As Integer
                        ' Turning redraw off and wrapping the loop in BeginDelete/EndDelete lets
                        ' the deletions go through as one batch without repainting after each one.
                        tmpGrid.Redraw = False
                        tmpGrid.Rows.BeginDelete()

                        ' The For bound is evaluated once, but rows are removed inside the loop.
                        ' The Ix < Count guard stops reads past the shrinking end, and Ix -= 1
                        ' rechecks the row that moves into the deleted slot. For example, with
                        ' three rows where rows 0 and 1 match, row 0 is deleted and Ix becomes -1,
                        ' then 0, so the former row 1 is checked and deleted too.
                        For Ix = 0 To tmpGrid.Rows.Count - 1
                            If Ix < tmpGrid.Rows.Count Then
                                If tmpGrid.Item(Ix, "FRowKey") = e.Grid.Item(e.Row, "FRowKey") AndAlso tmpGrid.Item(Ix, "FMaterielID") = e.Grid.Item(e.Row, "FMaterielID") Then
                                    tmpGrid.Rows.Delete(Ix)
                                    Ix -= 1
                                End If
                            End If
                        Next
                        tmpGrid.Rows.EndDelete()
                        tmpGrid.Redraw = True
                        tmpGrid = Nothing
                        ' DynInputGrid is reset only when the row being deleted is the only one left in the
                        ' summary grid: this runs before the delete, so the count still includes it.
                        If e.Grid.Rows.Count <= 1 Then
                            ' The ?. makes the call do nothing if Grid returns Nothing.
                            e.DataWindow.Grid("DynInputGrid")?.Reset()
                        End If
                End Select
            ' Deletions in any other template are left to their default handling.
            Case Else
                Exit Sub
        End Select

    End Sub
    Private Sub WhereEvent_GetVariableValue(ByVal sender As Object, ByVal e As GetVariableValueEventArgs) Handles WhereEvent.GetVariableValue
        Select Case e.VariableName
            Case "@StoreID"
                e.VariableValue = Login_StoreID
        End Select
    End Sub
End Module
