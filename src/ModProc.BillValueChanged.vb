' Reacts to edits in a bill's header fields, choosing the logic first by template ID and then by
' field name. For sale-output bills, header edits write product, quantity and discount values into
' the detail grid. Other sale-output edits set header discount and payment values, sometimes
' through a modal dialog or a lookup in Bill_Discount_Base. For stock-payment and sale-gather
' bills, changing the partner or the type clears the window's grid, reloads the partner's
' unapportioned balance from Base_Client, and refills the grid with checked bills that still have
' a balance. All database reads go through the module-level Cnn connection.
Imports Easy.Win
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyReport
Imports Easy.Common
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyUser
Imports Easy.Win.Input
Imports Easy.Win.EasyBd
Imports Easy.Win.EasyPrint
Imports Easy.SQLClient
Imports Easy.Win.EasyGridFind
Imports System.Windows.Forms
Imports Easy.Win.MainMenu
Imports Easy.Win.DB
Imports Easy.Win.EasyBill.ItemType
Imports Easy.Win.EasyBill.EventHandler


Partial Module ModProc

#Region "单据事件"

    ''' <summary>
    ''' Template IDs and field names not listed below fall through with no effect.
    ''' </summary>
    Private Sub BillEvent_BaseItemValueChanged(ByVal sender As Object, ByVal e As BaseItemValueChangedEventArgs) Handles BillEvent.BaseItemValueChanged
        Select Case e.TemplateID
            Case "SaleOutput"
                Select Case e.Name
                    Case "FProductID"
                        ' Only a positive product ID is handled; the product is looked up against
                        ' the warehouse held in the header's FStorageID. If GetColorSizeDetail
                        ' returns False, the editor is reset to 0.
                        If CInt(e.NewValue) > 0 Then
                            Dim AGrid As EasyGrid = e.DataWindow.Grid("Bill_SaleOutput_Detail")
                            If GetColorSizeDetail(AGrid, CInt(e.NewValue), CType(e.DataWindow.BaseItemValue("FStorageID"), Integer)) = False Then
                                e.Editor.Value = 0
                            End If
                            ' The panel message is refreshed even when the editor was just reset
                            ' to 0.
                            ShowPanelMsg(e.DataWindow, AGrid, AGrid.Row)
                        End If
                    Case "BuyNumber"
                        Dim AGrid As EasyGrid = e.DataWindow.Grid("Bill_SaleOutput_Detail")
                        ' The row argument is left out here and in the other header-to-grid
                        ' writes. Only the FMemberDiscountRate loop passes an explicit row index.
                        AGrid.Item(, "FNumber") = e.NewValue
                    Case "Discount1"
                        Dim AGrid As EasyGrid = e.DataWindow.Grid("Bill_SaleOutput_Detail")
                        ' Discount1 encodes three cases: 0 means no discount, -1 means a
                        ' user-defined discount entered in a dialog, and any other value is an
                        ' FBillID in Bill_Discount_Base.
                        Select Case e.NewValue
                            ' A rate of 1 with zero discount money means full price, so the price
                            ' goes back to the fixed price.
                            Case 0
                                AGrid.Item(, "FDiscountBillID") = 0
                                AGrid.Item(, "FDiscountRate") = 1
                                AGrid.Item(, "FDiscountMoney") = 0
                                AGrid.Item(, "FPrice") = AGrid.Item(, "FFixedPrice")
                            Case -1
                                AGrid.Item(, "FDiscountBillID") = -1
                                Dim AData As New frmUDFDiscount
                                If AData.ShowDialog() = DialogResult.OK Then
                                    ' The first option takes a percentage: entering 85 gives a
                                    ' rate of 0.85 and zero money, and FPrice is left unchanged.
                                    If AData.RadioButton1.Checked Then
                                        AGrid.Item(, "FDiscountRate") = Val(AData.TextBox1.Text) / 100
                                        AGrid.Item(, "FDiscountMoney") = 0
                                    Else
                                        ' The other option takes a target line total. For example,
                                        ' with FNumber 3, FFixedPrice 100 and 270 entered,
                                        ' FDiscountMoney becomes 300 - 270 = 30 and FPrice becomes
                                        ' 270 / 3 = 90.
                                        AGrid.Item(, "FDiscountRate") = 1
                                        AGrid.Item(, "FDiscountMoney") = AGrid.Item(, "FNumber") * AGrid.Item(, "FFixedPrice") - Val(AData.TextBox2.Text)
                                        AGrid.Item(, "FPrice") = Val(AData.TextBox2.Text) / AGrid.Item(, "FNumber")
                                    End If
                                End If
                                ' The dialog is disposed on OK and on cancel alike. A cancel keeps
                                ' FDiscountBillID at -1 and leaves the rate, money and price as
                                ' they were.
                                AData.Dispose()
                                AData = Nothing
                            Case Else
                                ' The price is reset before the lookup. If no discount row is
                                ' found, FDiscountBillID, the rate and the money keep their
                                ' earlier values.
                                AGrid.Item(, "FPrice") = AGrid.Item(, "FFixedPrice")
                                ' Appending "" and applying Val turns a null into 0 and reads only
                                ' the leading number.
                                Dim ResultRow As DataRow = Cnn.GetSingleRow("Select FDiscountRate,FDiscountMoney from Bill_Discount_Base Where FBillID=" & Val(e.NewValue & ""))
                                If ResultRow IsNot Nothing Then
                                    AGrid.Item(, "FDiscountBillID") = e.NewValue
                                    ' A positive rate on the discount bill takes priority.
                                    ' Otherwise the bill is treated as a fixed money discount: a
                                    ' rate of 0 with money 20 gives rate 1 and FDiscountMoney 20.
                                    If ResultRow("FDiscountRate") > 0 Then
                                        AGrid.Item(, "FDiscountRate") = ResultRow("FDiscountRate")
                                        AGrid.Item(, "FDiscountMoney") = 0
                                    Else
                                        AGrid.Item(, "FDiscountRate") = 1
                                        AGrid.Item(, "FDiscountMoney") = ResultRow("FDiscountMoney")
                                    End If
                                End If
                        End Select
                    ' Uses the same 0 / -1 / bill-ID encoding as Discount1, but applies it to the
                    ' header's totals instead of the detail row.
                    Case "FDiscountBillID"
                        Select Case e.NewValue
                            Case 0
                                e.DataWindow.BaseItemValue("FDiscountRate") = 1
                                e.DataWindow.BaseItemValue("FDiscountMoney") = 0
                            Case -1
                                Dim AData As New frmUDFDiscount
                                If AData.ShowDialog() = DialogResult.OK Then
                                    If AData.RadioButton1.Checked Then
                                        e.DataWindow.BaseItemValue("FDiscountRate") = Val(AData.TextBox1.Text) / 100
                                        e.DataWindow.BaseItemValue("FDiscountMoney") = 0
                                    Else
                                        e.DataWindow.BaseItemValue("FDiscountRate") = 1
                                        ' The money discount is measured against the footer total
                                        ' of the detail grid's FMoney column: a footer of 500 with
                                        ' 450 entered gives 50.
                                        e.DataWindow.BaseItemValue("FDiscountMoney") = e.DataWindow.Grid("Bill_SaleOutput_Detail").Cols("FMoney").Footer1Value - Val(AData.TextBox2.Text)
                                    End If
                                End If
                                AData.Dispose()
                                AData = Nothing
                            Case Else
                                ' When no discount row matches, the header rate and money keep
                                ' their earlier values.
                                Dim ResultRow As DataRow = Cnn.GetSingleRow("Select FDiscountRate,FDiscountMoney from Bill_Discount_Base Where FBillID=" & Val(e.NewValue & ""))
                                If ResultRow IsNot Nothing Then
                                    If ResultRow("FDiscountRate") > 0 Then
                                        e.DataWindow.BaseItemValue("FDiscountRate") = ResultRow("FDiscountRate")
                                        e.DataWindow.BaseItemValue("FDiscountMoney") = 0
                                    Else
                                        e.DataWindow.BaseItemValue("FDiscountRate") = 1
                                        e.DataWindow.BaseItemValue("FDiscountMoney") = ResultRow("FDiscountMoney")
                                    End If
                                End If
                        End Select
                    Case "FGatherType"
                        ' Only gather type 0 opens the mixed-payment dialog. The dialog receives
                        ' the pay grid, the combo's SourceString from its sixth character on, and
                        ' the bill's FMoney as the sale amount.
                        If e.NewValue = 0 Then
                            Dim AData As New frmMixPay
                            AData.PayGrid = e.DataWindow.Grid("Bill_SaleOutput_Pay")
                            AData.PayType = Mid(CType(e.Editor, EasyComboBox).SourceString, 6)
                            AData.SaleMoney = CDbl(e.DataWindow.BaseItemValue("FMoney"))
                            If AData.ShowDialog() = DialogResult.OK Then
                                ' Only on OK is the collected amount taken from the footer total
                                ' of the dialog grid's FMoney column.
                                e.DataWindow.BaseItemValue("FCurGatherMoney") = AData.EasyGrid1.Cols("FMoney").Footer1Value
                            End If
                            AData.Dispose()
                            AData = Nothing
                        End If
                    Case "SearchBarCode"
                        ' The checkbox state is saved locally as 1 or 0.
                        EasyUser.SaveLocalValue("SearchBarCode", IIf(CBool(e.NewValue), 1, 0))
                    Case "FMemberDiscountRate"
                        Dim AGrid As EasyGrid = e.DataWindow.Grid("Bill_SaleOutput_Detail")
                        ' Every detail row is checked against its product, color and size record
                        ' in Product_Detail. The header rate is applied only where that record's
                        ' FMemberDiscount tests true. A rate of 0 is stored as 1, meaning no
                        ' member discount.
                        For I As Integer = 0 To AGrid.Rows.Count - 1
                            Dim sSql As String = "Select FMemberDiscount from Product_Detail Where FID=" & Val(AGrid.Item(I, "FMaterielID") & "") _
                            & " And FColorID=" & Val(AGrid.Item(I, "FColorID") & "") & " And FSizeID=" & Val(AGrid.Item(I, "FSizeID") & "")
                            If Cnn.GetSingleValue(sSql) Then
                                AGrid.Item(I, "FMemberDiscountRate") = IIf(e.NewValue = 0, 1, e.NewValue)
                            End If
                        Next
                        AGrid = Nothing
                End Select

            Case "StockPay"
                Select Case e.Name
                    Case "FProviderID", "FType"
                        ' Changing either the provider or the type rebuilds the list. Redraw stays
                        ' off while the grid is emptied and refilled.
                        Dim AEasyGrid As EasyGrid = e.DataWindow.Grid
                        AEasyGrid.Redraw = False
                        AEasyGrid.Rows.DeleteAll()
                        ' FLessAbleMoney is set to the provider's unapportioned payment, with
                        ' isnull giving 0 for a null column.
                        e.DataWindow.BaseItemValue("FLessAbleMoney") = CDbl(Cnn.GetSingleValue("Select isnull(FUnApportionPayMoney,0) from Base_Client Where FID=" & Val(e.DataWindow.BaseItemValue("FProviderID") & "")))
                        ' With type 1, all checked stock-input bills with a remaining balance are
                        ' listed, oldest first. The balance is FMoney minus the amount paid,
                        ' rounded to 2 decimals, so 100 minus 99.996 rounds to 0 and that bill is
                        ' left out.
                        If e.DataWindow.BaseItemValue("FType") = 1 Then
                            Dim Dt As DataTable = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FStockMoney,a.FPayMoney,Round(a.FMoney-isnull(a.FPayMoney,0),2) as FLessMoney From Bill_StockInput_Base a" _
                            & " Where a.FProviderID=" & Val(e.DataWindow.BaseItemValue("FProviderID") & "") & " And a.FCheck1 =1 And Round(a.FMoney-isnull(a.FPayMoney,0),2)<>0 Order By a.FDate")
                            EasyBill.FillGrid(AEasyGrid, Dt, Nothing, True, False, False, True)
                            Dt.Dispose()
                            Dt = Nothing
                        Else
                            ' Any other type adds a.FMoney<0, so only bills with a negative amount
                            ' are listed.
                            Dim Dt As DataTable = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FStockMoney,a.FPayMoney,Round(a.FMoney-isnull(a.FPayMoney,0),2) as FLessMoney From Bill_StockInput_Base a" _
                            & " Where a.FProviderID=" & Val(e.DataWindow.BaseItemValue("FProviderID") & "") & " And a.FCheck1 =1 And Round(a.FMoney-isnull(a.FPayMoney,0),2)<>0 And a.FMoney<0 Order By a.FDate")
                            EasyBill.FillGrid(AEasyGrid, Dt, Nothing, True, False, False, True)
                            Dt.Dispose()
                            Dt = Nothing
                        End If
                        ' Redraw is turned back on only after the grid has been filled, in both
                        ' branches.
                        AEasyGrid.Redraw = True
                End Select
            Case "SaleGather"
                Select Case e.Name
                    Case "FClientID", "FType"
                        ' Mirrors StockPay for clients: the balance comes from
                        ' FUnApportionGatherMoney and the bills from Bill_SaleOutput_Base, with
                        ' gathered amounts in place of paid ones.
                        Dim AEasyGrid As EasyGrid = e.DataWindow.Grid
                        AEasyGrid.Redraw = False
                        AEasyGrid.Rows.DeleteAll()
                        e.DataWindow.BaseItemValue("FLessAbleMoney") = CDbl(Cnn.GetSingleValue("Select isnull(FUnApportionGatherMoney,0) from Base_Client Where FID=" & Val(e.DataWindow.BaseItemValue("FClientID") & "")))
                        ' Type 1 lists every checked sale bill with a non-zero rounded balance.
                        ' Other types keep only bills with negative FMoney.
                        If e.DataWindow.BaseItemValue("FType") = 1 Then
                            Dim Dt As DataTable = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FSaleMoney,a.FGatherMoney,Round(a.FMoney-isnull(a.FGatherMoney,0),2) as FLessMoney From Bill_SaleOutput_Base a" _
                            & " Where a.FClientID=" & Val(e.DataWindow.BaseItemValue("FClientID") & "") & " And a.FCheck1 =1 And Round(a.FMoney-isnull(a.FGatherMoney,0),2)<>0 Order By a.FDate")
                            EasyBill.FillGrid(AEasyGrid, Dt, Nothing, True, False, False, True)
                            Dt.Dispose()
                            Dt = Nothing
                        Else
                            Dim Dt As DataTable = Cnn.GetDataTable("Select a.FBillNo,a.FBillID,a.FDate,a.FMoney as FSaleMoney,a.FGatherMoney,Round(a.FMoney-isnull(a.FGatherMoney,0),2) as FLessMoney From Bill_SaleOutput_Base a" _
                            & " Where a.FClientID=" & Val(e.DataWindow.BaseItemValue("FClientID") & "") & " And a.FCheck1 =1 And Round(a.FMoney-isnull(a.FGatherMoney,0),2)<>0 And a.FMoney<0 Order By a.FDate")
                            EasyBill.FillGrid(AEasyGrid, Dt, Nothing, True, False, False, True)
                            Dt.Dispose()
                            Dt = Nothing
                        End If
                        ' Redraw is turned back on after the refill, matching the StockPay branch.
                        AEasyGrid.Redraw = True
                End Select
        End Select
    End Sub

#End Region

End Module
