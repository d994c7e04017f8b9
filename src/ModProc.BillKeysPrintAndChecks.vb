Option Strict Off
Option Explicit On
Imports Easy.Win
Imports Easy.Win.EasyFC
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyBill.Prompt
Imports Easy.Win.EasyBill.EventHandler
Imports Easy.Win.EasyBill.Method
Imports Easy.Win.EasyBase

Partial Module ModProc
    ''' <summary>
    ''' Handles key presses in header editors, dispatching first on the bill template and then on
    ''' the editor name. Templates or editors not listed fall through with no effect. For the sale
    ''' checkout, the barcode editor either adds one detail row per scanned code (Enter) or opens a
    ''' material picker (F2). Four other templates share an identical F2 refill of the material
    ''' fields.
    ''' </summary>
    Private Sub BillEvent_BaseItemKeyDown(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.BaseItemKeyEventArgs) Handles BillEvent.BaseItemKeyDown
        Select Case e.TemplateID
            Case "SaleOutput"
                Select Case e.Name
                    Case "BarCode"
                        ' While browsing, the barcode editor's keys are ignored, so nothing
                        ' is added to the detail grid.
                        If e.DataWindow.OperateMode = OperateModeEnum.Browse Then Exit Sub
                        ' Handled is set first so the Enter key is consumed here and goes no
                        ' further after the lookup.
                        If e.KeyCode = Keys.Enter Then
                            e.Handled = True
                            ' The typed text goes through SQLEncode before being placed in the
                            ' quoted literal. When no Product_Detail row matches, rowBM is Nothing
                            ' and the user gets a warning instead of a new row.
                            Dim rowBM As DataRow = Cnn.GetSingleRow("Select FID,FColorID,FSizeID,FBarCode from Product_Detail Where FBarCode='" & SQLEncode(e.Editor.Text) & "'")
                            If Not rowBM Is Nothing Then
                                ' Every successful scan appends a fresh row, even if the same
                                ' barcode is already in the grid. Scanning one code twice
                                ' therefore gives two rows with FNumber 1 each, not one row with
                                ' 2. The product row's FID is stored as FMaterielID.
                                With e.DataWindow.Grid("Bill_SaleOutput_Detail").Rows.Add()
                                    .Item("FBarCode") = rowBM.Item("FBarCode")
                                    .Item("FColorID") = rowBM.Item("FColorID")
                                    .Item("FSizeID") = rowBM.Item("FSizeID")
                                    .Item("FMaterielID") = rowBM.Item("FID")
                                    .Item("FNumber") = 1
                                End With
                            Else : MsgBox("没有对应条码的商品！", MsgBoxStyle.Exclamation, "提示")
                            End If
                            ' Cleared on both the found and the not-found path, so the next scan
                            ' always starts from an empty editor.
                            e.Editor.Text = ""
                        ElseIf e.KeyCode = Keys.F2 Then
                            ' F2 discards any half-typed barcode before opening the material
                            ' picker.
                            e.Editor.Text = ""
                            ' The picker is limited to materials whose FDisabled is 0. A Nothing
                            ' result is treated as no selection, and nothing changes.
                            Dim dtMateriel As DataTable = EasyBase.BaseSelect("Base_Materiel", "Base_Materiel.FDisabled=0", "", False)
                            If Not dtMateriel Is Nothing Then
                                Dim DetailGrid As EasyGrid = e.DataWindow.Grid("Bill_SaleOutput_Detail")
                                ' Only the first selected row's FID is used, together with the
                                ' header FStorageID. ShowPanelMsg runs for the grid's current row
                                ' only when GetColorSizeDetail returns True.
                                If GetColorSizeDetail(DetailGrid, CInt(dtMateriel.Rows(0).Item("FID")), e.DataWindow.BaseItemValue("FStorageID")) Then
                                    ShowPanelMsg(e.DataWindow, DetailGrid, DetailGrid.Row)
                                End If
                                ' The picker's table is released whether or not GetColorSizeDetail
                                ' succeeded.
                                dtMateriel.Dispose()
                                dtMateriel = Nothing
                            End If
                        End If
                End Select
            ' This template and the three below carry the same F2 logic for FMaterielID, so a
            ' change to one should be made to all four.
            Case "Screen_MaterielPayInform"
                Select Case e.Name
                    Case "FMaterielID"
                        If e.DataWindow.OperateMode = OperateModeEnum.Browse Then Exit Sub
                        If e.KeyCode = Keys.F2 Then
                            ' A value of zero or less counts as no material chosen. The comparison
                            ' is late-bound because Option Strict is Off.
                            If e.DataWindow.BaseItemValue("FMaterielID") <= 0 Then
                                MsgBox("请先选择商品！", MsgBoxStyle.Exclamation, "提示")
                            Else
                                ' Grouping on the descriptive columns collapses the view's many
                                ' detail rows into one row per distinct FCode/name/area/model
                                ' combination. If a material has more than one such combination,
                                ' Count is above 1 and the header is left untouched.
                                Dim drBase As DataRowCollection = Cnn.GetDataTable("Select FID,FCode as 款号,FMaterielName as 品名,FAreaID,FModel as 型号 from vieProduct_Detail where FID=" + e.DataWindow.BaseItemValue("FMaterielID").ToString + " group by FID,FCode,FMaterielName,FAreaID,FModel").Rows
                                If drBase.Count = 1 Then
                                    e.DataWindow.BaseItemValue("FMaterielID") = drBase.Item(0).Item("FID")
                                    ' The editor shows the FCode value, while the ID is written
                                    ' back to FMaterielID.
                                    e.Editor.Text = drBase.Item(0).Item("款号")
                                    e.DataWindow.BaseItemValue("FModel") = drBase.Item(0).Item("型号")
                                    If Not e.DataWindow.Grid(0) Is Nothing Then
                                        With e.DataWindow.Grid(0).Item("FMaterielName")
                                            ' IsNew is True only when the window is adding a new
                                            ' record and its Tag is Nothing. In every other case
                                            ' the name cell is marked as not new.
                                            .IsNew = e.DataWindow.IsAddNew AndAlso e.DataWindow.Tag Is Nothing
                                            .Text = drBase(0).Item("品名")
                                        End With
                                    End If
                                End If
                            End If
                        End If
                End Select
            ' Same F2 refill as Screen_MaterielPayInform, applied to the material check bill.
            Case "Bill_MaterielCheck"
                Select Case e.Name
                    Case "FMaterielID"
                        If e.DataWindow.OperateMode = OperateModeEnum.Browse Then Exit Sub
                        If e.KeyCode = Keys.F2 Then
                            If e.DataWindow.BaseItemValue("FMaterielID") <= 0 Then
                                MsgBox("请先选择商品！", MsgBoxStyle.Exclamation, "提示")
                            Else
                                Dim drBase As DataRowCollection = Cnn.GetDataTable("Select FID,FCode as 款号,FMaterielName as 品名,FAreaID,FModel as 型号 from vieProduct_Detail where FID=" + e.DataWindow.BaseItemValue("FMaterielID").ToString + " group by FID,FCode,FMaterielName,FAreaID,FModel").Rows
                                If drBase.Count = 1 Then
                                    e.DataWindow.BaseItemValue("FMaterielID") = drBase.Item(0).Item("FID")
                                    e.Editor.Text = drBase.Item(0).Item("款号")
                                    e.DataWindow.BaseItemValue("FModel") = drBase.Item(0).Item("型号")
                                    If Not e.DataWindow.Grid(0) Is Nothing Then
                                        With e.DataWindow.Grid(0).Item("FMaterielName")
                                            .IsNew = e.DataWindow.IsAddNew AndAlso e.DataWindow.Tag Is Nothing
                                            .Text = drBase(0).Item("品名")
                                        End With
                                    End If
                                End If
                            End If
                        End If
                End Select
            ' Same F2 refill, applied to the material budget bill.
            Case "Bill_MaterielBudget"
                Select Case e.Name
                    Case "FMaterielID"
                        If e.DataWindow.OperateMode = OperateModeEnum.Browse Then Exit Sub
                        If e.KeyCode = Keys.F2 Then
                            If e.DataWindow.BaseItemValue("FMaterielID") <= 0 Then
                                MsgBox("请先选择商品！", MsgBoxStyle.Exclamation, "提示")
                            Else
                                Dim drBase As DataRowCollection = Cnn.GetDataTable("Select FID,FCode as 款号,FMaterielName as 品名,FAreaID,FModel as 型号 from vieProduct_Detail where FID=" + e.DataWindow.BaseItemValue("FMaterielID").ToString + " group by FID,FCode,FMaterielName,FAreaID,FModel").Rows
                                If drBase.Count = 1 Then
                                    e.DataWindow.BaseItemValue("FMaterielID") = drBase.Item(0).Item("FID")
                                    e.Editor.Text = drBase.Item(0).Item("款号")
                                    e.DataWindow.BaseItemValue("FModel") = drBase.Item(0).Item("型号")
                                    If Not e.DataWindow.Grid(0) Is Nothing Then
                                        With e.DataWindow.Grid(0).Item("FMaterielName")
                                            .IsNew = e.DataWindow.IsAddNew AndAlso e.DataWindow.Tag Is Nothing
                                            .Text = drBase(0).Item("品名")
                                        End With
                                    End If
                                End If
                            End If
                        End If
                End Select
            ' Same F2 refill, applied to the material plan bill.
            Case "Bill_MaterielPlan"
                Select Case e.Name
                    Case "FMaterielID"
                        If e.DataWindow.OperateMode = OperateModeEnum.Browse Then Exit Sub
                        If e.KeyCode = Keys.F2 Then
                            If e.DataWindow.BaseItemValue("FMaterielID") <= 0 Then
                                MsgBox("请先选择商品！", MsgBoxStyle.Exclamation, "提示")
                            Else
                                Dim drBase As DataRowCollection = Cnn.GetDataTable("Select FID,FCode as 款号,FMaterielName as 品名,FAreaID,FModel as 型号 from vieProduct_Detail where FID=" + e.DataWindow.BaseItemValue("FMaterielID").ToString + " group by FID,FCode,FMaterielName,FAreaID,FModel").Rows
                                If drBase.Count = 1 Then
                                    e.DataWindow.BaseItemValue("FMaterielID") = drBase.Item(0).Item("FID")
                                    e.Editor.Text = drBase.Item(0).Item("款号")
                                    e.DataWindow.BaseItemValue("FModel") = drBase.Item(0).Item("型号")
                                    If Not e.DataWindow.Grid(0) Is Nothing Then
                                        With e.DataWindow.Grid(0).Item("FMaterielName")
                                            .IsNew = e.DataWindow.IsAddNew AndAlso e.DataWindow.Tag Is Nothing
                                            .Text = drBase(0).Item("品名")
                                        End With
                                    End If
                                End If
                            End If
                        End If
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Maps function keys on the sale checkout window to focus moves and actions. Keys without a
    ''' Case are ignored, and so is every other template.
    ''' </summary>
    Private Sub BillEvent_KeyUp(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.KeyEventArgs) Handles BillEvent.KeyUp
        Select Case e.TemplateID
            Case "SaleOutput"
                ' While browsing, none of the checkout function keys below do anything.
                If e.DataWindow.OperateMode = OperateModeEnum.Browse Then Exit Sub
                Select Case e.KeyCode
                    Case Keys.F2 '查询
                        ' SearchBarCode equal to 1 sends F2 to the barcode editor. Any other value
                        ' sends it to the product editor. The value is seeded in Load and
                        ' BeginAddNew.
                        If e.DataWindow.BaseItemValue("SearchBarCode") = 1 Then
                            e.DataWindow.BaseItemEditor("BarCode").Focus()
                        Else : e.DataWindow.BaseItemEditor("FProductID").Focus()
                        End If
                    Case Keys.F3 '结账
                        ' Focus moves to the button before the action runs, so the action starts
                        ' with focus off whichever editor was active. F4, F5 and F6 follow the
                        ' same order.
                        e.DataWindow.Button("btnAccount").Focus()
                        AccountSale(e.DataWindow)
                    Case Keys.F4 '清除
                        e.DataWindow.Button("btnClear").Focus()
                        ClearSale(e.DataWindow)
                    Case Keys.F5
                        e.DataWindow.Button("btnSaveTemp").Focus()
                        SaveTemp(e.DataWindow)
                    Case Keys.F6
                        e.DataWindow.Button("btnLoadTemp").Focus()
                        LoadTemp(e.DataWindow)
                    Case Keys.F7
                        ' F7 through F12 only move focus to an editor and perform no action
                        ' themselves.
                        e.DataWindow.BaseItemEditor("BuyNumber").Focus()
                    Case Keys.F8 '抹零
                        e.DataWindow.BaseItemEditor("Discount1").Focus()
                    Case Keys.F9 '优惠
                        e.DataWindow.BaseItemEditor("FDiscountBillID").Focus()
                    Case Keys.F11 '结算方式
                        e.DataWindow.BaseItemEditor("FGatherType").Focus()
                    Case Keys.F12 '实收
                        e.DataWindow.BaseItemEditor("FCurGatherMoney").Focus()
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Prepares the sale checkout window when it loads. Removes the cmdGridDataSeek command's
    ''' shortcut for this form, so no key combination triggers that command here.
    ''' </summary>
    Private Sub BillEvent_Load(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.LoadEventArgs) Handles BillEvent.Load
        Select Case e.TemplateID
            Case "SaleOutput"
                EasyBill.Commands(CType(sender, BillManagerForm))("cmdGridDataSeek").Shortcut = Shortcut.None
                ' The stored local setting decides the search mode. When nothing is stored, the
                ' default 1 selects barcode search.
                e.DataWindow.BaseItemValue("SearchBarCode") = EasyUser.ReadLocalValue("SearchBarCode", 1)
        End Select
    End Sub
    ''' <summary>
    ''' Each new sale re-reads the search mode, so a setting changed elsewhere takes effect on the
    ''' next record.
    ''' </summary>
    Private Sub BillEvent_BeginAddNew(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.BeginAddNewEventArgs) Handles BillEvent.BeginAddNew
        Select Case e.TemplateID
            Case "SaleOutput"
                e.DataWindow.BaseItemValue("SearchBarCode") = EasyUser.ReadLocalValue("SearchBarCode", 1)
                ' Focus goes to the barcode editor only if it is visible. Otherwise it falls back
                ' to the product editor, matching the F2 choice in KeyUp.
                With e.DataWindow.BaseItemEditor("BarCode")
                    If .Visible Then
                        .Focus()
                    Else : e.DataWindow.BaseItemEditor("FProductID").Focus()
                    End If
                End With
        End Select
    End Sub
    ''' <summary>
    ''' After the third-level check of a MoveInInform bill, asks for the receive date, starting from
    ''' the bill's current FReceiveDate. OK writes the chosen date straight to Bill_StoreMove_Base
    ''' for this bill. Any other dialog result sets Cancel.
    ''' </summary>
    Private Sub BillEvent_AfterCheck3(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.CancelEventArgs) Handles BillEvent.AfterCheck3
        Select Case e.TemplateID
            Case "MoveInInform"
                Dim frm As New frmGetReceiveDate
                frm.C1DateEdit1.Value = e.DataWindow.BaseItemValue("FReceiveDate")
                If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' The date is written as year-month-day text, and any time part of the picker
                    ' value is dropped.
                    Cnn.Execute("Update Bill_StoreMove_Base set FReceiveDate='" + Format(frm.C1DateEdit1.Value, "yyyy-MM-dd") + "' Where FBillID=" + e.BillID.ToString)
                Else : e.Cancel = True
                End If
                ' The dialog is released on both the OK path and the cancel path.
                frm.Dispose()
                frm = Nothing
        End Select
    End Sub
    ''' <summary>
    ''' Limits the Discount1 lookup on the sale checkout to a set of discount bills. Allowed are an
    ''' FBillID of zero or less, discount bills with no detail rows at all, and discount bills whose
    ''' detail lists the material on the current sale-detail row.
    ''' </summary>
    Private Sub BillEvent_BaseItemSetDynamicFilter(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.BaseItemSetDynamicFilterEventArgs) Handles BillEvent.BaseItemSetDynamicFilter
        Select Case e.TemplateID
            Case "SaleOutput"
                Select Case e.Name
                    Case "Discount1"
                        ' Val turns an empty or non-numeric current FMaterielID into 0. In that
                        ' case only header-only discounts and the FBillID<=0 entry can match
                        ' through the material test.
                        e.DynamicFixedFilter = "FBillID<=0 Or FBillID In (Select FBillID from Bill_Discount_Base Where not exists (Select FBillID from Bill_Discount_Detail Where FBillID=Bill_Discount_Base.FBillID) Or exists(Select FBillID from Bill_Discount_Detail Where FBillID=Bill_Discount_Base.FBillID And FMaterielID=" & Val(e.DataWindow.Grid("Bill_SaleOutput_Detail").Item(, "FMaterielID")) & "))"
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' For the SizeHorizontal print format, turns sizes into columns. One numeric column per size
    ''' found in the bill is inserted into the print grid, and detail quantities are added into the
    ''' column of their size on the matching material/color row.
    ''' </summary>
    Private Sub BillEvent_OnFormatPrint(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.OnFormatPrintEventArgs) Handles BillEvent.OnFormatPrint
        Select Case e.PrintFormatID
            Case "SizeHorizontal"
                Dim PrintGrid As EasyGrid = e.PrintDataWindow.Grid
                ' Returns one row per distinct size in this bill's detail table, ordered by size
                ' code. A size with no Base_Size match gets the fallback name.
                Dim sSQL As String = "Select b.FSizeID,IsNull(s.FName,'无尺码') as FSizeName from " & PrintGrid.UpdateTableName & " b left outer join Base_Size s on b.FSizeID=s.FID Where b.FBillID=" & e.BillID & " group by b.FSizeID,s.FCode,s.FName Order by s.FCode"
                Dim dtTemp As DataTable = Cnn.GetDataTable(sSQL)
                ' New columns go in just before FNumber, and nInsert advances after each, so sizes
                ' keep their code order from left to right. Example: if FNumber is at index 5 and
                ' the sizes are S and M, then S lands at 5, M at 6, and FNumber moves to 7.
                Dim nInsert As Integer = PrintGrid.Cols.IndexOf("FNumber")
                For Each dr As DataRow In dtTemp.Rows
                    With PrintGrid.Cols.Insert(nInsert)
                        .Caption = dr("FSizeName")
                        ' The size ID in the field name is the key the loop below uses to find the
                        ' right column for each detail row.
                        .FieldName = "FSize_" & dr("FSizeID")
                        .Tag = dr("FSizeID")
                        .FieldType = Column.FieldTypeEnum.Numeric
                        .TextAlign = Column.AlignEnum.CenterCenter
                        ' Each size column gets a summing footer, so the printout totals every
                        ' size.
                        .Footer1 = "sum"
                        .Width = 60
                    End With
                    nInsert += 1
                Next
                dtTemp.Dispose()
                dtTemp = Nothing
                ' Walks every row of DetailSaveGrid in the Current buffer. For each, it finds the
                ' first print row with the same FMaterielID and FColorID, searching from row 0,
                ' and adds the row's FNumber to that row's size column. Example: detail rows (M1,
                ' red, S, 2), (M1, red, M, 3) and (M1, red, S, 1) give the red M1 print row S = 3
                ' and M = 3. Detail rows with no matching print row are skipped.
                With e.DataWindow.Grid("DetailSaveGrid")
                    Dim nRow As Integer
                    For i As Integer = 0 To .Rows.Count - 1
                        nRow = PrintGrid.FindRow("FMaterielID", .Item(i, "FMaterielID", EasyGrid.BufferNameEnum.Current), "FColorID", .Item(i, "FColorID", EasyGrid.BufferNameEnum.Current), 0, False, False)
                        If nRow >= 0 Then
                            PrintGrid.Item(nRow, "FSize_" & .Item(i, "FSizeID", EasyGrid.BufferNameEnum.Current)) += .Item(i, "FNumber", EasyGrid.BufferNameEnum.Current)
                        End If
                    Next
                End With
        End Select
    End Sub
    ''' <summary>
    ''' Applies only to windows that have an FPeriod editor. A bill whose FDate falls before the
    ''' start date of the Period row with FYear 0 is refused and the check is cancelled. The start
    ''' date is queried a second time just to build the message.
    ''' </summary>
    Private Sub BillEvent_BeforeCheck(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.CheckEventArgs) Handles BillEvent.BeforeCheck
        If Not e.DataWindow.BaseItemEditor("FPeriod") Is Nothing Then
            If e.DataWindow.BaseItemValue("FDate") < Cnn.GetSingleValue("Select FStartDate from Period Where FYear=0") Then
                MsgBox("业务日期不能小于本月起始日期【" & Cnn.GetSingleValue("Select FStartDate from Period Where FYear=0") & "】！", MsgBoxStyle.Exclamation, "提示")
                e.Cancel = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Also applies only where an FPeriod editor exists. Any FPeriod other than "000000" means the
    ''' data has been closed for the month, so the uncheck is cancelled with a warning.
    ''' </summary>
    Private Sub BillEvent_BeforeUnCheck(ByVal sender As Object, e As Easy.Win.EasyBill.EventHandler.BeforeUnCheckEventArgs) Handles BillEvent.BeforeUnCheck
        If Not e.DataWindow.BaseItemEditor("FPeriod") Is Nothing Then
            If e.DataWindow.BaseItemValue("FPeriod") <> "000000" Then
                MsgBox("当前数据已经月结，不能反审核！", MsgBoxStyle.Exclamation, "提示")
                e.Cancel = True
            End If
        End If
    End Sub
End Module
