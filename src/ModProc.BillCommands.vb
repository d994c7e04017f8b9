' Handles command buttons raised through BillEvent on bill windows. A first Select handles the
' generic add, insert and delete of rows on DetailSumGrid. A second Select, keyed on the bill's
' TemplateID, runs template-specific commands. These commands pull outstanding orders into the
' grid, re-price transfer lines, pass point-of-sale buttons to AccountSale, ClearSale, SaveTemp
' and LoadTemp, and retrieve and apportion settlement money against unpaid bills. They also reload
' book and pre-counted quantities for stock checks. The data comes from Cnn queries built by
' joining header fields and grid cells into the SQL text.
Imports Easy.Win
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyUser
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyReport
Imports Easy.Win.EasyPrint

Partial Module ModProc
    ''' <summary>
    ''' Both Select blocks run on each click, so one command name can be handled by the generic
    ''' block and then again by a template case. For example, on SaleOutput, cmdAddRow is caught by
    ''' both blocks.
    ''' </summary>
    Private Sub BillEvent_CommandClick(ByVal sender As System.Object, ByVal e As Easy.Win.EasyBill.EventHandler.CommandClickEventArgs) Handles BillEvent.CommandClick
        Select Case e.CommandName
            Case "cmdAddRow" '集合的添加
                ' On templates that have no DetailSumGrid, Grid returns Nothing here, UnDoDefault
                ' is left unset and the framework's own handling of the command goes ahead.
                Dim mGrid As EasyGrid = e.DataWindow.Grid("DetailSumGrid")
                If Not mGrid Is Nothing Then
                    ' When the user is typing in DynInputGrid, FinishEditing commits that pending
                    ' cell before a row is added, so the entry is not left open while the summary
                    ' grid changes.
                    If TypeOf e.DataWindow.ActiveControl Is EasyGrid Then
                        Dim mActGrid As EasyGrid = CType(e.DataWindow.ActiveControl, EasyGrid)
                        If mActGrid.Name = "DynInputGrid" Then
                            mActGrid.FinishEditing()
                        End If
                    End If
                    e.DataWindow.GridAddRow(mGrid)
                    ' UnDoDefault is set only after the row has been added to DetailSumGrid, which
                    ' stops the framework from doing its own add as well.
                    e.UnDoDefault = True
                End If
            Case "cmdInsertRow" '集合的插入
                Dim mGrid As EasyGrid = e.DataWindow.Grid("DetailSumGrid")
                If Not mGrid Is Nothing Then
                    If TypeOf e.DataWindow.ActiveControl Is EasyGrid Then
                        Dim mActGrid As EasyGrid = CType(e.DataWindow.ActiveControl, EasyGrid)
                        If mActGrid.Name = "DynInputGrid" Then
                            mActGrid.FinishEditing()
                        End If
                    End If
                    e.DataWindow.GridInsertRow(mGrid)
                    e.UnDoDefault = True
                End If
            ' Deleting does not finish a pending DynInputGrid edit first, unlike the add and
            ' insert branches.
            Case "cmdDeleteRow" '集合的删除
                Dim mGrid As EasyGrid = e.DataWindow.Grid("DetailSumGrid")
                If Not mGrid Is Nothing Then
                    e.DataWindow.GridDeleteRow(mGrid)
                    e.UnDoDefault = True
                End If
        End Select

        Select Case e.TemplateID
            Case "StockInput" '商品入库（从订码变化）
                Select Case e.CommandName
                    Case "cmdSelOrderDetail"
                        Dim mData As DataTable
                        ' The custom selection is limited to orders from the bill's provider by
                        ' adding a where clause on FProviderID to the StockOrderData set. A
                        ' returned table fills the bill's default grid and is then disposed.
                        mData = EasyBill.SelCustomData("StockOrderData", "a.FProviderID=" & e.DataWindow.BaseItemValue("FProviderID"))
                        If Not mData Is Nothing Then
                            EasyBill.FillGrid(e.DataWindow.Grid, mData)
                            mData.Dispose()
                            mData = Nothing
                        End If
                End Select
            Case "MoveInInform" '内部调入通知单（从仓库－金额为0 的不读入）
                Select Case e.CommandName
                    Case "cmdUpdateSalePrice"
                        ' Prices are re-read only after the user answers Yes.
                        If MsgBox("确定重新读取定价？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.Yes Then
                            ' While browsing, the saved rows are updated in the database
                            ' and the window is reloaded. In any other mode only the grid's
                            ' prices are changed.
                            If e.DataWindow.OperateMode = OperateModeEnum.Browse Then
                                ' The price update must run before the FMoney update below,
                                ' because FMoney is computed from the new FPrice. Each detail line
                                ' gets dbo.getSalePrice for its materiel at the transfer's
                                ' in-store.
                                Cnn.Execute("Update b set b.FPrice=dbo.getSalePrice(b.FMaterielID,a.FInStoreID) from Bill_StoreMove_Base a inner join " & _
                                "Bill_StoreMove_DetailSum b on a.FBillID=b.FBillID Where a.FBillID=" & e.BillID)
                                ' Line money is number times price, rounded to 2 places; for
                                ' example, 3 × 12.5 gives 37.5.
                                Cnn.Execute("Update Bill_StoreMove_DetailSum set FMoney=round(FNumber*FPrice,2) Where FBillID=" & e.BillID)
                                ' RefreshData reloads the window so it shows the prices and money
                                ' just written to the database.
                                e.DataWindow.RefreshData()
                            Else
                                ' Outside Browse mode nothing is written to the database. Each
                                ' grid row runs its own scalar query for the price at the header's
                                ' in-store, so the cost grows with the row count.
                                Dim mInStoreID As Integer = CType(e.DataWindow.BaseItemValue("FInStoreID"), Integer)
                                Dim mGrid As EasyGrid = e.DataWindow.Grid("DetailSumGrid")
                                Dim i As Integer
                                For i = 0 To mGrid.Rows.Count - 1
                                    mGrid(i, "FPrice") = Cnn.GetSingleValue("Select dbo.getSalePrice(" & mGrid(i, "FMaterielID") & "," & mInStoreID & ")")
                                Next
                                mGrid = Nothing
                            End If
                        End If
                End Select
            Case "SaleOutput" '商品销售结算（从仓库）
                Select Case e.CommandName
                    ' In the sale-settlement window, adding a row by command is suppressed,
                    ' whether or not the generic block above has already run.
                    Case "cmdAddRow"
                        e.UnDoDefault = True
                    Case "btnAccount" '结帐==========
                        AccountSale(e.DataWindow)
                    Case "btnClear" '清空==========
                        ClearSale(e.DataWindow)
                    Case "btnSaveTemp" '暂存==========
                        SaveTemp(e.DataWindow)
                    Case "btnLoadTemp" '装载暂存==========
                        LoadTemp(e.DataWindow)
                    Case "cmdDaySettle" '日终结算
                        ' The day-end shift form is shown modally and is disposed as soon as it
                        ' closes.
                        Dim mfrmShift As New frmShift
                        mfrmShift.ShowDialog()
                        mfrmShift.Dispose()
                        mfrmShift = Nothing
                End Select
            Case "BatchSaleOut" '批量商品结算
                Select Case e.CommandName
                    Case "cmdSelOrderDetail"
                        Dim mData As DataTable
                        ' This mirrors the StockInput case, but filters the SaleOrderData set on
                        ' the bill's client instead of a provider.
                        mData = EasyBill.SelCustomData("SaleOrderData", "a.FClientID=" & e.DataWindow.BaseItemValue("FClientID"))
                        If Not mData Is Nothing Then
                            EasyBill.FillGrid(e.DataWindow.Grid, mData)
                            mData.Dispose()
                            mData = Nothing
                        End If
                End Select
            Case "StockPay", "SaleGather" '供应商货款结算，客户货款收款
                Select Case e.CommandName
                    Case "cmdRetrive"
                        ' Retrieval wipes the grid, so it runs only after the user confirms.
                        If MsgBox("执行重新检索结算单将清除当前已检索到的数据，确定执行？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.Yes Then
                            Dim mGrid As EasyGrid
                            Dim mData As DataTable
                            mGrid = e.DataWindow.Grid
                            ' Redraw stays off while the rows are deleted and refilled, and is
                            ' turned back on at the end of this branch.
                            mGrid.Redraw = False
                            mGrid.Rows.DeleteAll()
                            ' With FType 1, every checked bill (FCheck1=1) whose rounded unpaid
                            ' balance is nonzero is listed, oldest first. Any other FType keeps
                            ' only bills with negative FMoney. For example, FMoney 100 with
                            ' FPayMoney 40 gives FLessMoney 60, and a null FPayMoney counts as 0,
                            ' giving 100.
                            If e.DataWindow.BaseItemValue("FType") = 1 Then '采购入库
                                If e.TemplateID = "StockPay" Then  '供应商货款结算
                                    ' FLessAbleMoney is the partner's unapportioned money from
                                    ' Base_Client. Provider payments read FUnApportionPayMoney by
                                    ' FProviderID, and client receipts read
                                    ' FUnApportionGatherMoney by FClientID.
                                    e.DataWindow.BaseItemValue("FLessAbleMoney") = Cnn.GetSingleValue("Select isnull(FUnApportionPayMoney,0) from Base_Client Where FID=" & e.DataWindow.BaseItemValue("FProviderID"))
                                    mData = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FStockMoney,a.FPayMoney,Round(a.FMoney-isnull(a.FPayMoney,0),2) as FLessMoney " & _
                                    "From Bill_StockInput_Base a Where a.FProviderID=" & e.DataWindow.BaseItemValue("FProviderID") & " And a.FCheck1 =1" & _
                                    " And Round(a.FMoney-isnull(a.FPayMoney,0),2)<>0 Order By a.FDate")
                                Else '客户收款
                                    e.DataWindow.BaseItemValue("FLessAbleMoney") = Cnn.GetSingleValue("Select isnull(FUnApportionGatherMoney,0) from Base_Client Where FID=" & e.DataWindow.BaseItemValue("FClientID"))
                                    mData = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FSaleMoney,a.FGatherMoney,Round(a.FMoney-isnull(a.FGatherMoney,0),2) as FLessMoney " & _
                                    "From Bill_SaleOutput_Base a Where a.FClientID=" & e.DataWindow.BaseItemValue("FClientID") & " And a.FCheck1 =1" & _
                                    " And Round(a.FMoney-isnull(a.FGatherMoney,0),2)<>0 Order By a.FDate")
                                End If
                                e.DataWindow.Grid.Rows.DeleteAll()
                                EasyBill.FillGrid(mGrid, mData)
                                mData.Dispose()
                                mData = Nothing
                            Else '采购入库为负的单据
                                If e.TemplateID = "StockPay" Then  '供应商货款结算
                                    e.DataWindow.BaseItemValue("FLessAbleMoney") = Cnn.GetSingleValue("Select isnull(FUnApportionPayMoney,0) from Base_Client Where FID=" & e.DataWindow.BaseItemValue("FProviderID"))
                                    mData = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FStockMoney,a.FPayMoney,Round(a.FMoney-isnull(a.FPayMoney,0),2) as FLessMoney " & _
                                    "From Bill_StockInput_Base a Where a.FProviderID=" & e.DataWindow.BaseItemValue("FProviderID") & " And a.FCheck1 =1" & _
                                    " And Round(a.FMoney-isnull(a.FPayMoney,0),2)<>0 And a.FMoney<0 Order By a.FDate")
                                Else '客户收款
                                    e.DataWindow.BaseItemValue("FLessAbleMoney") = Cnn.GetSingleValue("Select isnull(FUnApportionGatherMoney,0) from Base_Client Where FID=" & e.DataWindow.BaseItemValue("FClientID"))
                                    mData = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FSaleMoney,a.FGatherMoney,Round(a.FMoney-isnull(a.FGatherMoney,0),2) as FLessMoney " & _
                                    "From Bill_SaleOutput_Base a Where a.FClientID=" & e.DataWindow.BaseItemValue("FClientID") & " And a.FCheck1 =1" & _
                                    " And Round(a.FMoney-isnull(a.FGatherMoney,0),2)<>0 And a.FMoney<0 Order By a.FDate")
                                End If
                                EasyBill.FillGrid(mGrid, mData)
                                mData.Dispose()
                                mData = Nothing
                            End If
                            mGrid.Redraw = True
                        End If
                    ' Each row is marked as fully settled by copying its outstanding FLessMoney
                    ' into FMoney.
                    Case "cmdSetAll"
                        Dim mGrid As EasyGrid = e.DataWindow.Grid
                        Dim i As Integer
                        For i = 0 To mGrid.Rows.Count - 1
                            mGrid(i, "FMoney") = mGrid(i, "FLessMoney")
                        Next
                        If e.DataWindow.BaseItemValue("FType") = 1 Then
                            ' For FType 1, the header FMoney is the FMoney footer value minus the
                            ' money already held unapportioned. For example, a footer of 500 with
                            ' FLessAbleMoney 120 gives 380.
                            e.DataWindow.BaseItemValue("FMoney") = mGrid.Cols("FMoney").Footer1Value - e.DataWindow.BaseItemValue("FLessAbleMoney")
                        Else
                            e.DataWindow.BaseItemValue("FMoney") = mGrid.Cols("FMoney").Footer1Value
                        End If
                        mGrid = Nothing
                    ' The available amount is spread over the rows in grid order, which after
                    ' retrieval is oldest bill first. Every row is zeroed before the amount is
                    ' spread.
                    Case "cmdAutoApportion"
                        Dim mGrid As EasyGrid = e.DataWindow.Grid
                        Dim i As Integer
                        Dim mApportionMoney As Double
                        For i = 0 To mGrid.Rows.Count - 1
                            mGrid(i, "FMoney") = 0
                        Next
                        Select Case CShort(e.DataWindow.BaseItemValue("FType"))
                            Case 1
                                ' For FType 1, the amount to spread is the absolute value of
                                ' FTotalMoney. Any other type spreads the header FMoney as it
                                ' stands.
                                mApportionMoney = Math.Abs(e.DataWindow.BaseItemValue("FTotalMoney"))
                            Case Else
                                mApportionMoney = e.DataWindow.BaseItemValue("FMoney")
                        End Select
                        For i = 0 To mGrid.Rows.Count - 1
                            ' Each row's outstanding amount is subtracted in turn. While money
                            ' remains, the row is paid in full. The first row that exhausts the
                            ' money gets what was left before its subtraction, and the loop stops.
                            ' For example, 150 over rows of 60, 70 and 50 gives 60, 70 and 20.
                            ' With 130, the second row leaves exactly 0, gets 70, and the loop
                            ' ends. If the amount covers every row, the loop simply runs out of
                            ' rows.
                            mApportionMoney = mApportionMoney - mGrid(i, "FLessMoney")
                            If mApportionMoney > 0 Then
                                mGrid(i, "FMoney") = mGrid(i, "FLessMoney")
                            Else
                                mGrid(i, "FMoney") = mApportionMoney + mGrid(i, "FLessMoney")
                                Exit For
                            End If
                        Next
                        mGrid = Nothing
                End Select
            Case "CheckBill"
                Select Case e.CommandName
                    Case "cmdReloadAccount" '重读帐存
                        ' Each row's book quantity is read from Materiel_Stock_Check for its
                        ' materiel, colour and size in the bill's store on the bill's date.
                        Dim iStorageID As Integer = CType(e.DataWindow.BaseItemValue("FStorageID"), Integer)
                        ' The date is formatted as yyyy-MM-dd because it is compared as a quoted
                        ' string literal in the queries below.
                        Dim sBillDate As String = Format(e.DataWindow.BaseItemValue("FDate"), "yyyy-MM-dd")
                        Dim mGrid As EasyGrid
                        mGrid = e.DataWindow.Grid("Bill_StorageCheck_Detail")
                        Dim i As Integer
                        For i = 0 To mGrid.Rows.Count - 1
                            ' One scalar query runs per detail row, keyed on materiel, colour,
                            ' size, store and date, so the row count sets the number of round
                            ' trips.
                            mGrid(i, "FAccountNumber") = Cnn.GetSingleValue("Select FStockNumber from Materiel_Stock_Check Where FMaterielID=" & _
                            mGrid(i, "FMaterielID") & " And FColorID=" & mGrid(i, "FColorID") & " And FSizeID=" & _
                            mGrid(i, "FSizeID") & " And FStorageID=" & iStorageID & " And FDate='" & sBillDate & "'")
                        Next
                        mGrid = Nothing
                        ' The reload is written to the operation log with the bill number.
                        EasyUser.WriteOperateLog("重读帐存。单号：" & e.DataWindow.BaseItemValue("FBillNo"), 0)
                    ' Approved pre-count input bills (FCheck1=1) for the same store and date are
                    ' merged into this check. Materiel totals go into DetailSumGrid, and colour
                    ' and size totals go into DetailSaveGrid.
                    Case "cmdReadInput"
                        Dim iStorageID As Integer = CType(e.DataWindow.BaseItemValue("FStorageID"), Integer)
                        Dim sBillDate As String = Format(e.DataWindow.BaseItemValue("FDate"), "yyyy-MM-dd")
                        Dim mGrid As EasyGrid
                        mGrid = e.DataWindow.Grid("DetailSumGrid")
                        ' Editing of the summary grid is blocked during the import and is
                        ' re-enabled once every materiel has been processed.
                        mGrid.AllowEditing = False
                        Dim mData As DataTable
                        mData = Cnn.GetDataTable("Select b.FMaterielID,sum(IsNull(b.FNumber,0)) as FStockNumber from Bill_StorageCheckInput_Base a inner join Bill_StorageCheckInput_DetailSum b" & _
                        " on a.FBillID=b.FBillID Where a.FStorageID=" & iStorageID & " And a.FDate='" & _
                        sBillDate & "' And a.FCheck1=1 Group By b.FMaterielID")
                        Dim iRows As Integer = 0
                        Dim pfrm As New frmProgress
                        pfrm.Show()
                        Dim mRow As System.Data.DataRow
                        Dim iMainRow As Integer
                        Dim mPrice As Double
                        Dim sRowKey As String
                        For Each mRow In mData.Rows
                            ' The counter shows the rows already finished, so the first pass reads
                            ' 0 of N.
                            pfrm.Label1.Text = "正在读入盘点预录数据(" & iRows & "/" & mData.Rows.Count & ")..."
                            pfrm.Refresh()
                            ' A negative result means the materiel is not yet in the summary grid.
                            ' In that case a new row is added, and an existing row has its counted
                            ' quantity overwritten rather than added to.
                            iMainRow = mGrid.FindRow(mRow("FMaterielID"), 0, "FMaterielID", False, True, True)
                            If iMainRow >= 0 Then
                                mGrid(iMainRow, "FStockNumber") = mRow("FStockNumber")
                                sRowKey = mGrid(iMainRow, "FRowKey")
                                mPrice = mGrid(iMainRow, "FPrice")
                            Else
                                Dim mMainRow As EasyGrid.RowCollection.Row
                                mMainRow = mGrid.Rows.Add()
                                mMainRow("FMaterielID") = mRow("FMaterielID")
                                mMainRow("FStockNumber") = mRow("FStockNumber")
                                ' FRowKey and FPrice are read from the summary row so that the
                                ' detail rows created below can carry the same key and price. The
                                ' key is what links them back to this row.
                                sRowKey = mMainRow("FRowKey")
                                mPrice = mMainRow("FPrice")
                                mMainRow = Nothing
                            End If
                            Dim mDetailData As DataTable
                            mDetailData = Cnn.GetDataTable("Select b.FColorID,b.FSizeID,sum(IsNull(b.FNumber,0)) as FStockNumber from Bill_StorageCheckInput_Base a inner join Bill_StorageCheckInput_Detail b" & _
                            " on a.FBillID=b.FBillID Where a.FStorageID=" & iStorageID & " And a.FDate='" & _
                            sBillDate & "' And b.FMaterielID=" & mRow("FMaterielID") & " And a.FCheck1=1 Group By b.FColorID,b.FSizeID")
                            Dim mDataGrid As EasyGrid
                            mDataGrid = e.DataWindow.Grid("DetailSaveGrid")
                            Dim mDetailRow As System.Data.DataRow
                            For Each mDetailRow In mDetailData.Rows
                                ' Detail rows are matched on the materiel, colour and size triple.
                                ' A match has its quantity replaced, and a miss creates a new row
                                ' tied to the summary row through sRowKey.
                                Dim iDataRow As Integer = mDataGrid.FindRow("FMaterielID", mRow("FMaterielID"), "FColorID", mDetailRow("FColorID"), "FSizeID", mDetailRow("FSizeID"), 0, False, False)
                                If iDataRow >= 0 Then
                                    mDataGrid.Item(iDataRow, "FStockNumber") = mDetailRow("FStockNumber")
                                Else
                                    Dim mMainRow As EasyGrid.RowCollection.Row
                                    mMainRow = mDataGrid.Rows.Add()
                                    mMainRow.Item("FMaterielID", False) = mRow("FMaterielID")
                                    mMainRow.Item("FColorID", False) = mDetailRow("FColorID")
                                    mMainRow.Item("FSizeID", False) = mDetailRow("FSizeID")
                                    mMainRow.Item("FPrice", False) = mPrice
                                    mMainRow.Item("FStockNumber", True) = mDetailRow("FStockNumber")
                                    mMainRow.Item("FRowKey", False) = sRowKey
                                    mMainRow = Nothing
                                End If
                            Next
                            mDataGrid = Nothing
                            ' iRows advances once per materiel, driving the progress text.
                            iRows = iRows + 1
                        Next
                        mData.Dispose()
                        mData = Nothing
                        mGrid.AllowEditing = True
                        ' After the import, the size-entry grid DynInputGrid is rebuilt from
                        ' DetailSaveGrid for the summary row that Item returns when no row index
                        ' is given.
                        ShowDynSizeGridData(e.DataWindow.BaseItemValue("FStorageID"), CType(e.DataWindow.Grid("DetailSumGrid").Item(, "FMaterielID"), Integer), CType(e.DataWindow.Grid("DetailSumGrid").Item(, "FRowKey"), String), e.DataWindow.Grid("DynInputGrid"), e.DataWindow.Grid("DetailSaveGrid"), 0)
                        ' The progress form is closed only after the size grid has been redrawn.
                        pfrm.Close()
                        pfrm.Dispose()
                        pfrm = Nothing
                        mGrid = Nothing
                End Select
        End Select

    End Sub

End Module
