' Reacts to cell edits in bill grids, keyed by template ID, grid name and edited column. A first
' pass fills in a price when a material is picked on a sale-out bill. A second pass keeps three
' grids in step for stock-type bills. DetailSumGrid holds one line per material, DynInputGrid is a
' colour-by-size entry matrix, and DetailSaveGrid stores flat quantity rows keyed by FRowKey,
' material, colour and size. BatchSaleOut appears in both passes, so a material change there first
' sets FPrice and then rebuilds the size rows.
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyReport
Imports Easy.Win.EasyBill
Imports Easy.Win.MainMenu
Imports Easy.Win.EasyUser
Imports Easy.Win.Input
Imports Easy.Win.DB

Partial Module ModProc
    '表格编辑后事件
    Private Sub BillEvent_GridItemChanged(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.GridItemChangedEventArgs) Handles BillEvent.GridItemChanged
        ' Declared once for the whole handler: it holds price lookups in the first pass and is
        ' reused as the loop variable over colour/size combinations in the CheckBill branch.
        Dim pRow As DataRow

        Select Case e.TemplateID
            Case "SaleOutput"
                Select Case e.Name
                    Case "Bill_SaleOutput_Detail"
                        Select Case e.Col
                            Case e.Grid.Cols.IndexOf("FMaterielID", True)
                                ' Takes the store's most recent FSalePrice by FDate; only when the
                                ' store has no price row does it fall back to the material's
                                ' retail price, aliased to the same column name so the assignment
                                ' below reads one field.
                                pRow = Cnn.GetSingleRow("Select top 1 FSalePrice from Product_Price Where FMaterielID=" & e.NewValue & " And FStoreID=" & Login_StoreID & " order by FDate desc")
                                If pRow Is Nothing Then
                                    pRow = Cnn.GetSingleRow("Select FRetailPrice as FSalePrice from Base_Materiel Where FID=" & e.NewValue)
                                End If
                                If Not pRow Is Nothing Then
                                    e.Grid.Item(e.Row, "FFixedPrice") = pRow.Item("FSalePrice")
                                End If
                                Dim strSQL As String = "Select FMemberDiscount from Product_Detail Where FID=" & e.NewValue & " And FColorID=" & e.Grid.Item(e.Row, "FColorID") & " And FSizeID=" & e.Grid.Item(e.Row, "FSizeID")
                                ' The FMemberDiscount value is used directly as the condition.
                                ' When it is true, the header's discount rate is copied to the
                                ' row, with 0 replaced by 1. For example, a header rate of 0 gives
                                ' 1 and 0.85 stays 0.85.
                                If Cnn.GetSingleValue(strSQL) Then
                                    Dim rate As Double = CDbl(e.DataWindow.BaseItemValue("FMemberDiscountRate"))
                                    e.Grid.Item(e.Row, "FMemberDiscountRate") = IIf(rate = 0, 1, rate)
                                End If
                        End Select
                End Select
            Case "BatchSaleOut"
                Select Case e.Name
                    Case "DetailSumGrid"
                        Select Case e.Col
                            Case e.Grid.Cols.IndexOf("FMaterielID", True)
                                ' Same latest-price-then-fallback lookup as the SaleOutput case,
                                ' but using FBatchPrice and the material's FTradePrice, and
                                ' writing FPrice.
                                pRow = Cnn.GetSingleRow("Select top 1 FBatchPrice as FSalePrice from Product_Price Where FMaterielID=" & e.NewValue & " And FStoreID=" & Login_StoreID & " order by FDate desc")
                                If pRow Is Nothing Then
                                    pRow = Cnn.GetSingleRow("Select FTradePrice as FSalePrice from Base_Materiel Where FID=" & e.NewValue)
                                End If
                                If Not pRow Is Nothing Then
                                    e.Grid.Item(e.Row, "FPrice") = pRow.Item("FSalePrice")
                                End If
                        End Select
                End Select
        End Select

        Select Case e.TemplateID
            ' This Select runs after the pricing Select above, so for BatchSaleOut both blocks act
            ' on the same material edit.
            Case "StockOrder", "StockInput", "OtherInput", "SaleOrder", "BatchSaleOut", "OtherOutput", "MoveBill", "MoveInApply", "MoveInInform", "CheckBill", "CheckInput"
                Select Case e.Name
                    Case "DetailSumGrid"
                        Select Case e.Col
                            Case e.Grid.Cols.IndexOf("FMaterielID", True)
                                ' A positive old value means a material was already on this line.
                                ' Its saved size rows that share this line's FRowKey are removed,
                                ' and the line's quantity is reset to 0 before the new material's
                                ' data is shown.
                                If e.OldValue > 0 Then
                                    With e.DataWindow.Grid("DetailSaveGrid")
                                        Dim i As Integer
                                        For i = 0 To .Rows.Count - 1
                                            ' The For bound is fixed when the loop starts, so
                                            ' after a deletion this guard stops reads past the
                                            ' last row. Stepping i back re-checks the row
                                            ' that moved into the deleted slot.
                                            If (i < .Rows.Count) AndAlso (.Item(i, "FRowKey") = e.Grid.Item(e.Row, "FRowKey")) AndAlso (.Item(i, "FMaterielID") = e.OldValue) Then
                                                .Rows.Delete(i)
                                                i = i - 1
                                            End If
                                        Next
                                    End With
                                    e.Grid.Item(e.Row, "FNumber") = 0
                                End If
                                ' For CheckBill, every colour/size combination of the new material
                                ' is pre-seeded as a save row before the matrix is shown. Other
                                ' templates only show the matrix; the two calls differ only in the
                                ' final argument.
                                If e.TemplateID = "CheckBill" Then
                                    Dim strSQL As String
                                    Dim MaterielKey As String
                                    Dim pTable As DataTable
                                    MaterielKey = e.Grid.Item(e.Row, "FRowKey")
                                    With e.DataWindow.Grid("DetailSaveGrid")
                                        ' Redraw is off while rows are added and is turned back on
                                        ' after the loop.
                                        .Redraw = False
                                        ' The join is on the material ID alone, so each colour is
                                        ' paired with each size. For example, 2 colours and 3
                                        ' sizes give 6 rows.
                                        strSQL = "Select a.FColorID,c.FSizeID from Product_Color a full join Product_Size c on a.FID=c.FID Where a.FID=" & e.NewValue
                                        pTable = Cnn.GetDataTable(strSQL)
                                        For Each pRow In pTable.Rows
                                            ' FindRow returns -1 when no row matches all four
                                            ' keys, so combinations already saved for this line
                                            ' are not added twice.
                                            If .FindRow("FRowKey", MaterielKey, "FMaterielID", e.NewValue, "FColorID", pRow.Item("FColorID"), "FSizeID", pRow.Item("FSizeID")) = -1 Then
                                                With .Rows.Add()
                                                    .Item("FRowKey") = MaterielKey
                                                    .Item("FMaterielID") = e.NewValue
                                                    .Item("FColorID") = pRow.Item("FColorID")
                                                    .Item("FSizeID") = pRow.Item("FSizeID")
                                                End With
                                            End If
                                        Next
                                        .Redraw = True
                                    End With
                                    ' Called after seeding so the matrix is built from the now
                                    ' complete DetailSaveGrid.
                                    ShowDynSizeGridData(e.DataWindow.BaseItemValue("FStorageID"), e.NewValue, e.Grid.Item(e.Row, "FRowKey"), e.DataWindow.Grid("DynInputGrid"), e.DataWindow.Grid("DetailSaveGrid"), 1)
                                Else
                                    ShowDynSizeGridData(e.DataWindow.BaseItemValue("FStorageID"), e.NewValue, e.Grid.Item(e.Row, "FRowKey"), e.DataWindow.Grid("DynInputGrid"), e.DataWindow.Grid("DetailSaveGrid"), 0)
                                End If
                        End Select
                    Case "DynInputGrid"
                        Select Case e.Col
                            Case e.Grid.Cols.IndexOf("FTotalNumber", False)
                                ' Copies the total column's Footer1Value into DetailSumGrid's
                                ' FNumber, so the summary quantity follows the sum of the matrix.
                                e.DataWindow.Grid("DetailSumGrid").Item(Nothing, "FNumber") = e.Grid.Cols.Item(e.Col).Footer1Value
                            Case Else
                                ' Only columns whose field name starts with FSize_ are size cells.
                                ' The column Tag carries the size ID used to find and write the
                                ' save row.
                                If Left(e.Grid.Cols.Item(e.Col).FieldName, 6) = "FSize_" Then
                                    Dim iMaterielID As Integer
                                    Dim sRowKey As String
                                    With e.DataWindow.Grid("DetailSumGrid")
                                        ' The material and row key come from DetailSumGrid, tying
                                        ' this matrix edit to the summary line it belongs to.
                                        iMaterielID = .Item(Nothing, "FMaterielID")
                                        sRowKey = .Item(Nothing, "FRowKey")
                                    End With
                                    Dim pGrid As Easy.Win.EasyGrid = e.DataWindow.Grid("DetailSaveGrid")
                                    ' -1 means no saved row exists yet for this line, material,
                                    ' colour and size.
                                    Dim i As Integer = pGrid.FindRow("FRowKey", sRowKey, "FMaterielID", iMaterielID, "FColorID", e.Grid.Item(e.Row, "FColorID"), "FSizeID", e.Grid.Cols.Item(e.Col).Tag)
                                    ' A nonzero quantity always upserts a row. In CheckBill a zero
                                    ' is stored as well instead of removing the row.
                                    If e.NewValue <> 0 Or e.TemplateID = "CheckBill" Then
                                        ' Inserts a blank row only when none matched; an existing
                                        ' row is overwritten in place.
                                        If i = -1 Then i = pGrid.Rows.Insert()

                                        pGrid.Item(i, "FRowKey") = sRowKey
                                        pGrid.Item(i, "FMaterielID") = iMaterielID
                                        pGrid.Item(i, "FColorID") = e.Grid.Item(e.Row, "FColorID")
                                        pGrid.Item(i, "FSizeID") = e.Grid.Cols.Item(e.Col).Tag
                                        pGrid.Item(i, "FNumber") = e.NewValue
                                    ElseIf i >= 0 Then
                                        ' Outside CheckBill, a quantity set to zero removes the
                                        ' matching saved row. If no row matched, nothing changes.
                                        pGrid.Rows.Delete(i)
                                    End If
                                ElseIf Left(e.Grid.Cols.Item(e.Col).FieldName, 7) = "FColor_" Then

                                End If
                        End Select

                End Select
        End Select

    End Sub

End Module
