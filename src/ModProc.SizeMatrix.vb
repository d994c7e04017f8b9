' Builds a colour-by-size entry matrix for a group of bill templates, and fills a product panel
' for the sales output bill. The two BillEvent handlers dispatch on the template ID. A record
' change, or a move to a new row of DetailSumGrid, passes the header storage, the line's material
' and its row key to ShowDynSizeGridData. That method rebuilds DynInputGrid with one row per
' colour and a stock/quantity column pair per size. It then copies the matching saved quantities
' from DetailSaveGrid into the cells. All database reads go through the module's shared Cnn
' object.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyBill.TemplateEnum
Imports Easy.Win.EasyBill.EventHandler
Imports Easy.Win.EasyBill.PublicHandler
Imports Easy.Win.EasyReport
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyBase.InterfaceEnum
Imports Easy.Win.Input
Imports Easy.Win.EasyPrint
Imports Microsoft.VisualBasic

Partial Module ModProc

    ''' <summary>
    ''' Rebuilds the matrix whenever the bill's record changes, always in database stock mode
    ''' (ShowStockType 0). The material and row key are read from DetailSumGrid through Item with no
    ''' row index, so they come from whichever row that call resolves to.
    ''' </summary>
    Private Sub BillEvent_RecordChanged(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.RecordChangedEventArgs) Handles BillEvent.RecordChanged
        Select Case e.TemplateID
            ' This template list is repeated in BillEvent_GridAfterRowColChange, and the two lists
            ' must change together or one trigger will stop working.
            Case "StockOrder", "StockInput", "OtherInput", "SaleOrder", "BatchSaleOut", "OtherOutput", _
                    "MoveBill", "MoveInApply", "MoveInInform", "CheckBill", "CheckInput"
                Dim Temp_DynInputGrid As Easy.Win.EasyGrid = e.DataWindow.Grid("DynInputGrid")
                ' Templates whose layout lacks DynInputGrid get Nothing back from Grid and are
                ' skipped here.
                If Temp_DynInputGrid Is Nothing = False Then
                    ShowDynSizeGridData(CType(e.DataWindow.BaseItemValue("FStorageID"), Integer), _
                         CType(e.DataWindow.Grid("DetailSumGrid").Item(Nothing, "FMaterielID", BufferNameEnum.GridBuffer, True), Integer), _
                         CType(e.DataWindow.Grid("DetailSumGrid").Item(Nothing, "FRowKey", BufferNameEnum.GridBuffer, True), String), _
                         Temp_DynInputGrid, e.DataWindow.Grid("DetailSaveGrid"), 0)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds DynGrid for one material in one storage. DetailSaveGrid holds one row per material,
    ''' colour and size, keyed to its summary line by FRowKey, with the quantity in FNumber. With
    ''' ShowStockType 0, stock cells are per-row database expressions. With 1, they are copied from
    ''' the saved FAccountNumber and totalled by a column expression.
    ''' </summary>
    Private Sub ShowDynSizeGridData(ByVal StorageID As Integer, ByVal MaterielID As Integer, ByVal RowKey As String, ByVal DynGrid As Easy.Win.EasyGrid, ByVal DetailSaveGrid As Easy.Win.EasyGrid, Optional ByVal ShowStockType As Int16 = 0)
        ' Templates whose layout has no DynInputGrid pass Nothing: there is no grid to rebuild.
        If DynGrid Is Nothing Then Exit Sub
        ' Redraw is switched off while columns are rebuilt, and both exits (the early return below
        ' and the end) turn it back on.
        DynGrid.Redraw = False
        DynGrid.Reset()
        DynGrid.Cols.Clear()
        ' A material ID of 0 leaves the grid with no columns and no rows.
        If MaterielID = 0 Then
            DynGrid.Redraw = True
            Exit Sub
        End If

        Dim Temp_Index As Int32

        ' The hidden FColorID column is the row key. FindRow searches it, and every stock
        ' expression refers to it through [Row.FColorID].
        Dim Temp_Col As Easy.Win.EasyGrid.Column
        Temp_Col = DynGrid.Cols.Add()
        Temp_Col.FieldName = "FColorID"
        Temp_Col.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal

        Temp_Col.DB_Visible = 0
        Temp_Col.Visible = False
        Temp_Col.Visible2 = False
        Temp_Col.AllowEditing = False
        Temp_Col = Nothing

        Temp_Col = DynGrid.Cols.Add()
        ' Captions are two parts split by a bar. Each size column uses the size name as the first
        ' part, so its stock and quantity columns share that part.
        Temp_Col.Caption = "色号|色号"
        Temp_Col.FieldName = "FColorCode"
        Temp_Col.AllowEditing = False
        Temp_Col = Nothing

        Temp_Col = DynGrid.Cols.Add()
        Temp_Col.Caption = "色别|色别"
        Temp_Col.FieldName = "FColorName"
        Temp_Col.AllowEditing = False
        Temp_Col = Nothing

        Dim Temp_SqlStr As String
        ' Colours are listed in colour-code order, and the integer MaterielID is written straight
        ' into the SQL.
        Temp_SqlStr = "Select a.FColorID,c.FCode as FColorCode,c.FName as FColorName from Product_Color a inner join Base_Color c on a.FColorID=c.FID Where a.FID=" & MaterielID & " Order By c.FCode"
        Dim Temp_Table As DataTable
        Temp_Table = Cnn.GetDataTable(Temp_SqlStr)
        If Temp_Table.Rows.Count > 0 Then
            ' Fill adds one row per colour. If the product has no colours, a single placeholder
            ' row is added instead so quantities can still be typed; its FColorID stays unset.
            DynGrid.Fill(Temp_Table, False, False, True)
        Else
            Dim Temp_Row As Easy.Win.EasyGrid.RowCollection.Row = DynGrid.Rows.Add
            Temp_Row("FColorName") = "无颜色"
            Temp_Row = Nothing
        End If

        ' DB_Descript is read as "stockLabel,numberLabel", and an empty part falls back to the
        ' built-in label. For example, "A,B" gives the labels A and B, while an empty DB_Descript
        ' gives both defaults.
        Dim Flag_StockName As String = IIf(EasyFC.GetSubString(DynGrid.DB_Descript, ",", 1) = "", "现存", EasyFC.GetSubString(DynGrid.DB_Descript, ",", 1))
        Dim Flag_NumberName As String = IIf(EasyFC.GetSubString(DynGrid.DB_Descript, ",", 2) = "", "数量", EasyFC.GetSubString(DynGrid.DB_Descript, ",", 2))

        ' Sizes are listed in size-code order, and each size produces a stock column followed by a
        ' quantity column.
        Temp_SqlStr = "Select a.FSizeID,c.FName as FSizeName from Product_Size a inner join Base_Size c on a.FSizeID=c.FID Where a.FID=" & MaterielID & " Order By c.FCode"
        Temp_Table = Cnn.GetDataTable(Temp_SqlStr)

        ' These strings build up column-sum expressions for the two total columns added at the
        ' end.
        Dim TotalNumberExp As String = ""
        Dim TotalStockExp As String = ""
        If Temp_Table.Rows.Count > 0 Then
            For Each Temp_Row As DataRow In Temp_Table.Rows

                ' FStock_<sizeID> is a read-only stock column, totalled in the footer.
                Dim col0 As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
                col0.FieldName = "FStock_" & Temp_Row("FSizeID")
                col0.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
                col0.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
                col0.AllowEditing = False
                col0.Footer1 = "sum"
                col0.Caption = Temp_Row("FSizeName") & "|" & Flag_StockName
                col0.Format = "#.##"
                col0.Width = 50
                If ShowStockType = 0 Then
                    ' Expression looks up stock in the fixed StorageID. DB_FilterAttachFilter
                    ' holds the same query with an [FStorageID] placeholder in place of the fixed
                    ' storage.
                    col0.Expression = "@DB:Select FStockNumber from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=" & StorageID & " And FColorID=[Row.FColorID] And FSizeID=" & Temp_Row("FSizeID")
                    col0.DB_FilterAttachFilter = "@DB:Select FStockNumber from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=[FStorageID] And FColorID=[Row.FColorID] And FSizeID=" & Temp_Row("FSizeID")
                Else
                    ' In saved-stock mode, no query is attached; the column name is instead
                    ' appended to the stock total expression.
                    TotalStockExp &= IIf(TotalNumberExp = "", "", "+") & col0.FieldName
                End If
                col0 = Nothing

                ' FSize_<sizeID> is the editable quantity column. Its Tag holds the size ID, which
                ' is later used to find the partner FStock_ column.
                Dim col As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
                col.FieldName = "FSize_" & Temp_Row("FSizeID")
                col.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
                col.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
                col.DB_AllowEditing = True
                col.Footer1 = "sum"
                col.Caption = Temp_Row("FSizeName") & "|" & Flag_NumberName
                col.Width = 50
                col.Tag = Temp_Row("FSizeID")
                ' For example, size IDs 3 and 5 produce "FSize_3+FSize_5".
                TotalNumberExp &= IIf(TotalNumberExp = "", "", "+") & col.FieldName
                col = Nothing
            Next
        Else
            ' A product with no sizes gets one pair with size ID 0, which matches stock rows
            ' stored with FSizeID=0.
            Dim col0 As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
            col0.FieldName = "FStock_0"
            col0.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
            col0.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
            col0.AllowEditing = False
            col0.Footer1 = "sum"
            col0.Caption = "无尺码|" & Flag_StockName
            col0.Format = "#.##"
            col0.Width = 50
            If ShowStockType = 0 Then
                col0.Expression = "@DB:Select FStockNumber from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=" & StorageID & " And FColorID=[Row.FColorID] And FSizeID=0"
                col0.DB_FilterAttachFilter = "@DB:Select FStockNumber from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=[FStorageID] And FColorID=[Row.FColorID] And FSizeID=0"
            Else
                TotalStockExp &= IIf(TotalNumberExp = "", "", "+") & col0.FieldName
            End If
            col0 = Nothing
            Dim col As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
            col.FieldName = "FSize_0"
            col.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
            col.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
            col.Caption = "无尺码|" & Flag_NumberName
            col.Width = 50
            col.DB_AllowEditing = True
            col.Footer1 = "sum"
            col.Tag = 0
            TotalNumberExp = col.FieldName
            col = Nothing
        End If
        '---------------　赋值

        For Temp_Index = 0 To DetailSaveGrid.Rows.Count - 1
            ' Only saved rows belonging to this summary line and this material are placed in the
            ' matrix.
            If DetailSaveGrid.Item(Temp_Index, "FRowKey") = RowKey AndAlso DetailSaveGrid.Item(Temp_Index, "FMaterielID") = MaterielID Then
                ' A result of -1 means the saved colour is not among the product's current
                ' colours.
                Dim DynRow As Int32 = DynGrid.FindRow(DetailSaveGrid.ItemDisplay(Temp_Index, "FColorID"), 0, "FColorID")
                If DynRow = -1 Then
                    ' The missing colour gets its own row, with code and name read from
                    ' Base_Color, so its saved quantity is still shown.
                    DynRow = DynGrid.Rows.Insert
                    DynGrid.Item(DynRow, "FColorID") = DetailSaveGrid.Item(Temp_Index, "FColorID")
                    DynGrid.Item(DynRow, "FColorCode") = Cnn.GetSingleValue("Select FCode from Base_Color Where FID=" & DetailSaveGrid.Item(Temp_Index, "FColorID"))
                    DynGrid.Item(DynRow, "FColorName") = Cnn.GetSingleValue("Select FName from Base_Color Where FID=" & DetailSaveGrid.Item(Temp_Index, "FColorID"))
                End If
                ' When the saved size has no column, a stock/quantity pair is appended at the
                ' right, built the same way as the pairs above.
                Dim DynCol As Int32 = DynGrid.Cols.IndexOf("FSize_" & DetailSaveGrid.Item(Temp_Index, "FSizeID"))
                If DynCol = -1 Then
                    Dim NewCol As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
                    DynCol = NewCol.Index
                    NewCol.FieldName = "FStock_" & DetailSaveGrid.Item(Temp_Index, "FSizeID")
                    NewCol.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
                    NewCol.Width = 50
                    NewCol.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
                    NewCol.AllowEditing = False
                    NewCol.Footer1 = "sum"
                    NewCol.Format = "#.##"
                    ' Size 0 uses the no-size caption, because Base_Size is only queried for real
                    ' size IDs.
                    If DetailSaveGrid.Item(Temp_Index, "FSizeID") = 0 Then
                        NewCol.Caption = "无尺码|" & Flag_StockName
                    Else
                        NewCol.Caption = Cnn.GetSingleValue("Select FName from Base_Size Where FID=" & DetailSaveGrid.Item(Temp_Index, "FSizeID")) & "|" & Flag_StockName
                    End If

                    If ShowStockType = 0 Then
                        NewCol.Expression = "@DB:Select FStockNumber from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=" & StorageID & " And FColorID=[Row.FColorID] And FSizeID=" & DetailSaveGrid.Item(Temp_Index, "FSizeID")
                        NewCol.DB_FilterAttachFilter = "@DB:Select FStockNumber from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=[FStorageID] And FColorID=[Row.FColorID] And FSizeID=" & DetailSaveGrid.Item(Temp_Index, "FSizeID")
                    End If

                    NewCol = Nothing

                    Dim NewCol1 As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
                    ' DynCol is left pointing at the quantity column, so the cell write below goes
                    ' to FSize_ and not FStock_.
                    DynCol = NewCol1.Index
                    NewCol1.FieldName = "FSize_" & DetailSaveGrid.Item(Temp_Index, "FSizeID")
                    NewCol1.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
                    NewCol1.Width = 50
                    NewCol1.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
                    NewCol1.DB_AllowEditing = True
                    NewCol1.Footer1 = "sum"
                    If DetailSaveGrid.Item(Temp_Index, "FSizeID") = 0 Then
                        NewCol1.Caption = "无尺码|" & Flag_NumberName
                    Else
                        NewCol1.Caption = Cnn.GetSingleValue("Select FName from Base_Size Where FID=" & DetailSaveGrid.Item(Temp_Index, "FSizeID")) & "|" & Flag_NumberName
                    End If
                    NewCol1.Tag = DetailSaveGrid.Item(Temp_Index, "FSizeID")
                    ' The appended quantity column joins the row total; the stock column appended
                    ' with it is not added to TotalStockExp.
                    TotalNumberExp &= IIf(TotalNumberExp = "", "", "+") & NewCol1.FieldName
                    NewCol1 = Nothing
                End If
                ' If two saved rows share a colour and size, the later row overwrites the earlier
                ' one.
                DynGrid.Item(DynRow, DynCol) = DetailSaveGrid.Item(Temp_Index, "FNumber")
                If ShowStockType = 1 Then
                    ' The partner stock column is found by rebuilding its name from the quantity
                    ' column's Tag. For example, Tag 5 gives "FStock_5".
                    DynGrid.Item(DynRow, "FStock_" & DynGrid.Cols(DynCol).Tag) = DetailSaveGrid.Item(Temp_Index, "FAccountNumber")
                End If

            End If

        Next
        ' The total stock column queries the whole storage in database mode, summing every size
        ' for the row's colour, and otherwise sums the stock columns.
        Dim TotalStockColumn As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
        TotalStockColumn.FieldName = "FTotalStock"
        TotalStockColumn.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
        TotalStockColumn.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
        TotalStockColumn.Caption = "合计|" & Flag_StockName

        TotalStockColumn.Footer1 = "sum"
        TotalStockColumn.Format = "#.##"
        If ShowStockType = 0 Then
            TotalStockColumn.Expression = "@DB:Select sum(FStockNumber) from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=" & StorageID & " And FColorID=[Row.FColorID]"
            TotalStockColumn.DB_FilterAttachFilter = "@DB:Select sum(FStockNumber) from Materiel_Stock Where FMaterielID=" & MaterielID & " And FStorageID=[FStorageID] And FColorID=[Row.FColorID]"
        Else
            TotalStockColumn.Expression = TotalStockExp
        End If
        TotalStockColumn.AllowEditing = False
        TotalStockColumn = Nothing

        ' The row total of quantities evaluates the "+"-joined FSize_ expression built above.
        Dim TotalNumberColumn As Easy.Win.EasyGrid.Column = DynGrid.Cols.Add()
        TotalNumberColumn.FieldName = "FTotalNumber"
        TotalNumberColumn.FieldType = Easy.Win.EasyGrid.Column.FieldTypeEnum.Decimal
        TotalNumberColumn.TextAlign = Easy.Win.EasyGrid.Column.AlignEnum.RightCenter
        TotalNumberColumn.Caption = "合计|" & Flag_NumberName

        TotalNumberColumn.Footer1 = "sum"
        TotalNumberColumn.Expression = TotalNumberExp
        TotalNumberColumn.AllowEditing = False
        ' The total column is recalculated first, then the whole grid, so that footer sums are
        ' current before Redraw is restored.
        DynGrid.ReCalculate(TotalNumberColumn.Index)
        TotalNumberColumn = Nothing
        DynGrid.ReCalculate()
        DynGrid.Redraw = True
    End Sub

    ''' <summary>
    ''' Copies the chosen sales line into the header panel. The stock figure is summed over every
    ''' storage whose FParentID equals Login_StoreID, for that exact material, colour and size. The
    ''' Discount1 combo is set to the line's FDiscountBillID.
    ''' </summary>
    Private Sub ShowPanelMsg(ByVal dw As Easy.Win.EasyBill.BillDataWindow, ByVal SaleGrid As Easy.Win.EasyGrid, ByVal Row As Int32)
        dw.BaseItemValue("ProductCode") = SaleGrid.Item(Row, "FMaterielCode")
        dw.BaseItemValue("ProductName") = SaleGrid.Item(Row, "FMaterielName")
        dw.BaseItemValue("ColorName") = SaleGrid.Item(Row, "FColorName")
        dw.BaseItemValue("SizeName") = SaleGrid.Item(Row, "FSizeName")
        dw.BaseItemValue("StockNumber") = Cnn.GetSingleValue("Select sum(a.FStockNumber) from Materiel_Stock a inner join Base_Storage s on a.FStorageID=s.FID Where a.FMaterielID=" & SaleGrid.Item(Row, "FMaterielID") & " And a.FColorID=" & SaleGrid.Item(Row, "FColorID") & " And a.FSizeID=" & SaleGrid.Item(Row, "FSizeID") & " And s.FParentID=" & Login_StoreID)
        dw.BaseItemValue("BuyNumber") = SaleGrid.Item(Row, "FNumber")

        dw.BaseItemComboBox("Discount1").Value = SaleGrid.Item(Row, "FDiscountBillID")
    End Sub


    ''' <summary>
    ''' Reacts only when the current row actually changes, so moving between columns in the same row
    ''' does no work.
    ''' </summary>
    Private Sub BillEvent_GridAfterRowColChange(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.GridAfterRowColChangeEventArgs) Handles BillEvent.GridAfterRowColChange
        Select Case e.TemplateID
            Case "SaleOutput"
                Select Case e.Name
                    Case "Bill_SaleOutput_Detail"
                        If e.NewRow <> e.OldRow Then
                            ShowPanelMsg(e.DataWindow, e.Grid, e.NewRow)
                        End If
                End Select
            Case "StockOrder", "StockInput", "OtherInput", "SaleOrder", "BatchSaleOut", "OtherOutput", _
                "MoveBill", "MoveInApply", "MoveInInform", "CheckBill", "CheckInput"
                Select Case e.Name
                    Case "DetailSumGrid"
                        If e.NewRow <> e.OldRow Then
                            ' Unlike the record-change handler, this reads the material and row
                            ' key from the newly entered row of the grid that raised the event.
                            ShowDynSizeGridData(CType(e.DataWindow.BaseItemValue("FStorageID"), Integer), CType(e.Grid.Item(e.NewRow, "FMaterielID", BufferNameEnum.GridBuffer, True), Integer), _
                                CType(e.Grid.Item(e.NewRow, "FRowKey", BufferNameEnum.GridBuffer, True), String), _
                                e.DataWindow.Grid("DynInputGrid"), e.DataWindow.Grid("DetailSaveGrid"), 0)
                        End If
                End Select
        End Select
    End Sub

End Module
