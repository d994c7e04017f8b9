Imports 中易服装鞋业进销存管理系统

''' <summary>The till (SaleOutput).</summary>
Public Class TillTests
    Inherits ProgramTest

    ''' <summary>
    ''' Product 1 has store-1 prices of 80 and then 90 from a later date, plus a store-2 price of
    ''' 70. Product 2 has only its retail price of 120. Barcode A1000138 is product 1 red size 38,
    ''' A1000238 is product 1 blue, and B2000139 is product 2 red size 39. Their last flag decides
    ''' whether the member rate applies. Member 1 holds 500 and member 2 holds 10. Discount 1 is a
    ''' 0.85 rate, discount 2 takes 10 off, and discount 2 is tied to product 2.
    ''' </summary>
    Public Sub New()
        MyBase.New("insert into Base_Materiel(FID,FCode,FName,FRetailPrice) values (1,'A100','夹克',100),(2,'B200','长裤',120);
            insert into Product_Price values (1,1,'2026-01-01',80,60),(1,1,'2026-02-01',90,70),(1,2,'2026-03-01',70,50);
            insert into Base_Color values (1,'01','红'),(2,'02','蓝'); insert into Base_Size values (1,'38','38码'),(2,'39','39码');
            insert into Product_Detail values (1,1,1,'A1000138',0,0,true),(1,2,1,'A1000238',0,0,false),(2,1,2,'B2000139',0,0,true);
            insert into Materiel_Stock(FStorageID,FMaterielID,FColorID,FSizeID,FStockNumber) values (1,1,1,1,5);
            insert into Base_Member values (1,'张三',500),(2,'李四',10);
            insert into Bill_Discount_Base values (1,'八五折',0.85,0),(2,'减10',0,10); insert into Bill_Discount_Detail values (2,2);")
    End Sub

    Private Shared Function Scan(ByVal Bill As EasyBill.BillDataWindow, ByVal BarCode As String) As EasyGrid
        ' The text is typed into the barcode editor and confirmed with Enter, which is how the
        ' window reads a scan.
        Bill.BaseItemEditor("BarCode").Text = BarCode
        Events.RaiseBaseItemKeyDown(Bill, "BarCode", Keys.Enter)
        Return Bill.Grid("Bill_SaleOutput_Detail")
    End Function

    Private Sub Settle(ByVal Bill As EasyBill.BillDataWindow, ByVal PayType As Integer, ByVal Paid As Decimal, ByVal ParamArray Answers() As Action(Of Form))
        Events.RaiseBaseItemValueChanged(Bill, "FGatherType", PayType)
        Events.RaiseBaseItemValueChanged(Bill, "FCurGatherMoney", Paid)
        ' The answers are queued before the click, so they meet the dialogs that settling opens,
        ' in order.
        Answer(Answers)
        Events.RaiseCommandClick(Bill, "btnAccount")
    End Sub

    <Fact>
    Public Sub ScanAddsARowOfOneAndClearsTheEditor()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Dim Grid As EasyGrid = Scan(Bill, "A1000138")
        ' The fixed price is 90, store 1's latest price, not the retail price of 100.
        AssertValues({"A1000138", 1, 1, 1, 1, 90D}, {Grid(0, "FBarCode"), Grid(0, "FMaterielID"), Grid(0, "FColorID"), Grid(0, "FSizeID"), Grid(0, "FNumber"), Grid(0, "FFixedPrice")})
        Assert.Equal("", Bill.BaseItemEditor("BarCode").Text)
        ' An unknown barcode shows a message and adds no row, and the editor is still cleared.
        Answer(OK)
        Scan(Bill, "X'9")
        Assert.Equal(1, Grid.Rows.Count)
        Assert.Equal("", Bill.BaseItemEditor("BarCode").Text)
    End Sub

    <Fact>
    Public Sub PickedProductAddsTheRowsGivenAQuantityAndShowsTheLast()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        ' Selects the first product in the picker.
        Dim Pick As Action(Of Form) = Sub(F)
                                          Dim List As DataGridView = CType(F, SelectDialog).Grid
                                          List.ClearSelection()
                                          List.Rows(0).Selected = True
                                          F.DialogResult = DialogResult.OK
                                      End Sub
        Dim Stock As Object = Nothing
        Answer(Pick, Sub(F)
                         ' Records the stock shown on the first row (5) and orders 2 of the second
                         ' row (blue).
                         Stock = CType(F, frmGetColorSizeDetail).EasyGrid1(0, "FStockNumber")
                         CType(F, frmGetColorSizeDetail).EasyGrid1(1, "FNumber") = 2
                         F.DialogResult = DialogResult.OK
                     End Sub)
        Events.RaiseBaseItemDoubleClick(Bill, "BarCode")
        Answer(Pick, Sub(F)
                         CType(F, frmGetColorSizeDetail).EasyGrid1(0, "FNumber") = 1
                         F.DialogResult = DialogResult.OK
                     End Sub)
        Events.RaiseBaseItemKeyDown(Bill, "BarCode", Keys.F2)
        Dim Grid As EasyGrid = Bill.Grid("Bill_SaleOutput_Detail")
        ' Only rows given a quantity are added: 2 blue from the double-click and 1 red from F2.
        AssertValues({5, 2, 2, 1, 1}, {Stock, Grid(0, "FColorID"), Grid(0, "FNumber"), Grid(1, "FColorID"), Grid(1, "FNumber")})
        ' The panel shows the last row added, red, with its stock of 5.
        AssertValues({"A100", "夹克", "红", "38码", 5D, 1}, {"ProductCode", "ProductName", "ColorName", "SizeName", "StockNumber", "BuyNumber"}.Select(Function(N) Bill.BaseItemValue(N)))
    End Sub

    <Fact>
    Public Sub ProductTypedInGoesBackToNoughtWhenNothingIsTakenElseIsShown()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        ' Cancel at the colour-size dialog resets FProductID to 0 and adds no row.
        Answer(Cancel)
        Events.RaiseBaseItemValueChanged(Bill, "FProductID", 2)
        AssertValues({0}, {Bill.BaseItemValue("FProductID")})
        Assert.Equal(0, Bill.Grid("Bill_SaleOutput_Detail").Rows.Count)
        Answer(Sub(F)
                   CType(F, frmGetColorSizeDetail).EasyGrid1(0, "FNumber") = 1
                   F.DialogResult = DialogResult.OK
               End Sub)
        Events.RaiseBaseItemValueChanged(Bill, "FProductID", 2)
        Assert.Equal("B200", Bill.BaseItemValue("ProductCode"))
    End Sub

    <Fact>
    Public Sub QuantitySetsTheCurrentRow()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Dim Grid As EasyGrid = Scan(Bill, "A1000138")
        Scan(Bill, "B2000139")
        Events.RaiseBaseItemValueChanged(Bill, "BuyNumber", 3)
        AssertValues({1, 3}, {Grid(0, "FNumber"), Grid(1, "FNumber")})
        ' BuyNumber changes only the current row, the last one scanned: 1 × 90 + 3 × 120 = 450.
        AssertValues({450}, {Bill.BaseItemValue("FMoney")})
    End Sub

    <Fact>
    Public Sub LineDiscountTypedOrFromABillOrNone()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Dim Grid As EasyGrid = Scan(Bill, "B2000139")
        Events.RaiseBaseItemValueChanged(Bill, "BuyNumber", 3)
        Dim Line = Function() {Grid(0, "FDiscountBillID"), Grid(0, "FDiscountRate"), Grid(0, "FDiscountMoney"), Grid(0, "FPrice"), Grid(0, "FMoney")}
        Answer(Sub(F)
                   CType(F, frmUDFDiscount).TextBox1.Text = "85"
                   F.DialogResult = DialogResult.OK
               End Sub)
        ' A value of -1 asks for a typed discount. 85 becomes a rate of 0.85, so the money is 3 ×
        ' 120 × 0.85 = 306.
        Events.RaiseBaseItemValueChanged(Bill, "Discount1", -1)
        AssertValues({-1, 0.85D, 0D, 0, 306D}, Line())
        Answer(Sub(F)
                   CType(F, frmUDFDiscount).RadioButton2.Checked = True
                   CType(F, frmUDFDiscount).TextBox2.Text = "300"
                   F.DialogResult = DialogResult.OK
               End Sub)
        Events.RaiseBaseItemValueChanged(Bill, "Discount1", -1)
        ' A typed total of 300 on 360 gives a discount of 60 and a price of 100 each.
        AssertValues({-1, 1D, 60D, 100D, 300D}, Line())
        Events.RaiseBaseItemValueChanged(Bill, "Discount1", 2)
        ' Discount bill 2 takes 10 off the line: 360 - 10 = 350.
        AssertValues({2, 1D, 10D, 120D, 350D}, Line())
        Events.RaiseBaseItemValueChanged(Bill, "Discount1", 0)
        ' A value of 0 removes the discount, so the price is back at 120 and the money at 360.
        AssertValues({0, 1D, 0D, 120D, 360D}, Line())
    End Sub

    <Fact>
    Public Sub BillDiscountTypedOrFromABillOrNone()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Scan(Bill, "B2000139")
        Answer(Sub(F)
                   CType(F, frmUDFDiscount).RadioButton2.Checked = True
                   CType(F, frmUDFDiscount).TextBox2.Text = "100"
                   F.DialogResult = DialogResult.OK
               End Sub)
        Events.RaiseBaseItemValueChanged(Bill, "FDiscountBillID", -1)
        ' A typed bill total of 100 on 120 keeps the rate at 1 with a discount of 20.
        AssertValues({1D, 20D, 100D}, {Bill.BaseItemValue("FDiscountRate"), Bill.BaseItemValue("FDiscountMoney"), Bill.BaseItemValue("FMoney")})
        Events.RaiseBaseItemValueChanged(Bill, "FDiscountBillID", 1)
        ' Bill discount 1 applies 0.85: 120 × 0.85 = 102.
        AssertValues({0.85D, 0D, 102D}, {Bill.BaseItemValue("FDiscountRate"), Bill.BaseItemValue("FDiscountMoney"), Bill.BaseItemValue("FMoney")})
        Events.RaiseBaseItemValueChanged(Bill, "FDiscountBillID", 0)
        AssertValues({120}, {Bill.BaseItemValue("FMoney")})
    End Sub

    <Fact>
    Public Sub MixedPaymentFillsThePayRows()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Scan(Bill, "B2000139")
        Dim Types As Object() = Nothing
        Answer(Sub(F)
                   Dim Pay As EasyGrid = CType(F, frmMixPay).EasyGrid1
                   ' The mixed-payment dialog lists pay types 1, 2 and 3.
                   Types = {Pay(0, "FPayType"), Pay(1, "FPayType"), Pay(2, "FPayType")}
                   Pay(0, "FMoney") = 50
                   Pay(1, "FMoney") = 70
                   F.DialogResult = DialogResult.OK
               End Sub)
        Events.RaiseBaseItemValueChanged(Bill, "FGatherType", 0)
        AssertValues({1, 2, 3}, Types)
        Dim Rows As EasyGrid = Bill.Grid("Bill_SaleOutput_Pay")
        ' Only the two types given amounts become pay rows, and together they make 120 collected.
        AssertValues({1, 50, 2, 70}, {Rows(0, "FPayType"), Rows(0, "FMoney"), Rows(1, "FPayType"), Rows(1, "FMoney")})
        AssertValues({120}, {Bill.BaseItemValue("FCurGatherMoney")})
    End Sub

    <Fact>
    Public Sub BarCodeSearchIsKeptPerMachineAndSteersF2()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Events.RaiseBaseItemValueChanged(Bill, "SearchBarCode", 0)
        Events.RaiseKeyUp(Bill, Keys.F2)
        ' With SearchBarCode 0, F2 focuses the product field.
        Assert.Same(Bill.BaseItemEditor("FProductID"), Bill.ActiveControl)
        Bill.AddNew()
        AssertValues({0}, {Bill.BaseItemValue("SearchBarCode")})
        Events.RaiseBaseItemValueChanged(Bill, "SearchBarCode", 1)
        ' A newly opened window shows the setting, so it persists outside this bill. It also
        ' survives AddNew.
        AssertValues({1}, {EasyBill.OpenBill("SaleOutput").DataWindow.BaseItemValue("SearchBarCode")})
        Events.RaiseKeyUp(Bill, Keys.F2)
        Assert.Same(Bill.BaseItemEditor("BarCode"), Bill.ActiveControl)
    End Sub

    <Fact>
    Public Sub FunctionKeysMoveToTheirFields()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        For Each Pair In {(Keys.F7, "BuyNumber"), (Keys.F8, "Discount1"), (Keys.F9, "FDiscountBillID"), (Keys.F11, "FGatherType"), (Keys.F12, "FCurGatherMoney")}
            Events.RaiseKeyUp(Bill, Pair.Item1)
            Assert.Same(Bill.BaseItemEditor(Pair.Item2), Bill.ActiveControl)
        Next
    End Sub

    <Fact>
    Public Sub MemberRateReachesTheRowsThatAllowIt()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Scan(Bill, "A1000138")
        Dim Grid As EasyGrid = Scan(Bill, "A1000238")
        ' The rate reaches only A1000138's row. The A1000238 row, whose barcode flag is false,
        ' stays at 0.
        Events.RaiseBaseItemValueChanged(Bill, "FMemberDiscountRate", 0.9)
        AssertValues({0.9, 0}, {Grid(0, "FMemberDiscountRate"), Grid(1, "FMemberDiscountRate")})
        Events.RaiseBaseItemValueChanged(Bill, "FMemberDiscountRate", 0)
        ' Clearing the rate sets 1 on the allowed row and leaves the other row at 0.
        AssertValues({1, 0}, {Grid(0, "FMemberDiscountRate"), Grid(1, "FMemberDiscountRate")})
    End Sub

    <Fact>
    Public Sub ProductTakesTheStoresLatestPriceElseTheRetailPrice()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Dim Grid As EasyGrid = Bill.Grid("Bill_SaleOutput_Detail")
        ' The rate is set before any rows, so later rows must take it on as they are added.
        Events.RaiseBaseItemValueChanged(Bill, "FMemberDiscountRate", 0.8)
        For Each Product As Integer In {1, 2}
            Bill.GridAddRow(Grid)
            Grid(Grid.Row, "FColorID") = 1
            Grid(Grid.Row, "FSizeID") = Product
            Events.RaiseGridItemChanged(Bill, Grid, Grid.Row, "FMaterielID", Product)
        Next
        Scan(Bill, "A1000138")
        ' Product 1 takes store 1's latest price of 90. Product 2 has none and takes its retail
        ' price of 120.
        AssertValues({90, 120, 0.8, 0.8, 0.8}, {Grid(0, "FFixedPrice"), Grid(1, "FFixedPrice"), Grid(0, "FMemberDiscountRate"), Grid(1, "FMemberDiscountRate"), Grid(2, "FMemberDiscountRate")})
    End Sub

    <Fact>
    Public Sub SettlingNothingIsRefusedAndAnotherAmountAsked()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Scan(Bill, "A1000138")
        ' Paying 0 is refused with a message. Paying 50 against 90 asks a question, and No leaves
        ' the sale unsaved and still new.
        Settle(Bill, 1, 0, OK)
        Settle(Bill, 1, 50, No)
        Assert.True(Bill.IsAddNew)
        Assert.Null(Cnn.GetSingleValue("Select FBillID from Bill_SaleOutput_Base"))
    End Sub

    <Fact>
    Public Sub StoredValueCardNeedsAMemberAndBalanceAndIsCharged()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Scan(Bill, "A1000138")
        ' The stored-value card is refused first with no member, then for member 2, whose 10 is
        ' less than 90. Nothing is charged and no bill is saved.
        Settle(Bill, 3, 90, OK)
        Events.RaiseBaseItemValueChanged(Bill, "FMemberID", 2)
        Settle(Bill, 3, 90, OK)
        AssertValues({10, 0}, {Cnn.GetSingleValue("Select FLessMoney from Base_Member Where FID=2"), Cnn.GetSingleValue("Select count(*) from Bill_SaleOutput_Base")})
        Events.RaiseBaseItemValueChanged(Bill, "FMemberID", 1)
        Settle(Bill, 3, 90, OK)
        ' Member 1 is charged 500 - 90 = 410, the sale is approved with one pay row of type 3, and
        ' no gather voucher is linked.
        AssertValues({410, 1, 3, 0}, Cnn.GetSingleRow("Select (Select FLessMoney from Base_Member Where FID=1),FCheck1,(Select FPayType from Bill_SaleOutput_Pay),FGatherBillID from Bill_SaleOutput_Base").ItemArray)
        Assert.Equal(0, Bill.Grid("Bill_SaleOutput_Detail").Rows.Count)
    End Sub

    <Fact>
    Public Sub CashSaleGetsAVoucherThatASecondSettlingRemakes()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Scan(Bill, "B2000139")
        Dim Change As String = Nothing
        ' Cash of 150 on 120 asks a question first. The settle dialog then shows change of 150 -
        ' 120 = 30.
        Settle(Bill, 1, 150, Yes, Sub(F)
                                      Change = CType(F, frmPaySettle).Label3.Text
                                      F.DialogResult = DialogResult.OK
                                  End Sub)
        Assert.Equal("找零：30", Change)
        Dim Voucher As Object() = Cnn.GetSingleRow("Select g.FBillID,g.FBillNo,g.FMoney,g.FCheck1 from Bill_SaleOutput_Base s inner join Bill_SaleGather_Base g on g.FBillID=s.FGatherBillID And g.FSaleBillID=s.FBillID").ItemArray
        ' The voucher records the 150 paid and is approved.
        AssertValues({1, 150, 1}, {Voucher(0), Voucher(2), Voucher(3)})
        Bill.MoveToRecord(Cnn.GetSingleValue("Select max(FBillID) from Bill_SaleOutput_Base"))
        Bill.Edit()
        Settle(Bill, 2, 120, OK)
        ' Settling again as type 2 for 120 keeps the voucher's id and number and changes only its
        ' money.
        AssertValues({Voucher(0), Voucher(1), 120}, Cnn.GetSingleRow("Select FBillID,FBillNo,FMoney from Bill_SaleGather_Base").ItemArray)
    End Sub

    <Fact>
    Public Sub SaleIsClearedHeldAndRecalled()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        ' Holding an empty sale writes nothing.
        Events.RaiseCommandClick(Bill, "btnSaveTemp")
        Assert.Null(Cnn.GetSingleValue("Select FBillID from Bill_SaleOutput_Base"))
        Scan(Bill, "A1000138")
        Answer(Yes)
        Events.RaiseCommandClick(Bill, "btnClear")
        Assert.Equal(0, Bill.Grid("Bill_SaleOutput_Detail").Rows.Count)
        Scan(Bill, "B2000139")
        ' F5 leaves the window on a new bill. The held bill loaded afterwards carries product 2,
        ' the one scanned before F5.
        Events.RaiseKeyUp(Bill, Keys.F5)
        Assert.True(Bill.IsAddNew)
        Dim Held As Object = Nothing
        Answer(Sub(F)
                   Held = CType(F, frmLoadTemp).EasyGrid1(0, "FBillID")
                   F.DialogResult = DialogResult.OK
               End Sub)
        Events.RaiseCommandClick(Bill, "btnLoadTemp")
        AssertValues({Held, Easy.Win.EasyBill.OperateModeEnum.Edit, 2}, {Bill.CurBillID, Bill.OperateMode, Bill.Grid("Bill_SaleOutput_Detail")(0, "FMaterielID")})
    End Sub

    <Fact>
    Public Sub DaySettlementShowsTheDaysTakings()
        For Each Paid As Decimal In {150, 90}
            Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
            Scan(Bill, If(Paid = 150, "B2000139", "A1000138"))
            ' Two sales are made: product 2 paid 150 in cash on 120, and product 1 paid 90 with
            ' type 2.
            Settle(Bill, If(Paid = 150, 1, 2), Paid, If(Paid = 150, {Yes, OK}, {OK}))
        Next
        Dim Takings As String = Nothing
        Answer(Sub(F)
                   Dim Grid As EasyGrid = CType(F, frmShift).EasyGrid1
                   Takings = CType(F, frmShift).Label1.Text & " " & Grid(0, "FPayType") & ":" & Grid(0, "FMoney") & " " & Grid(1, "FPayType") & ":" & Grid(1, "FMoney")
                   F.DialogResult = DialogResult.OK
               End Sub)
        Events.RaiseCommandClick(NewBill("SaleOutput"), "cmdDaySettle")
        ' The total is 120 + 90 = 210, and cash is counted at the sale amount of 120, not the 150
        ' handed over.
        Assert.Equal("合计：210.00 1:120.00 2:90.00", Takings)
    End Sub

    <Fact>
    Public Sub PanelFollowsTheRowAndDiscountListFitsItsProduct()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Dim Grid As EasyGrid = Scan(Bill, "A1000138")
        Scan(Bill, "B2000139")
        Events.RaiseGridAfterRowColChange(Bill, Grid, 0)
        ' Moving to row 0 puts product 1 and its stock back on the panel.
        AssertValues({"A100", 5}, {Bill.BaseItemValue("ProductCode"), Bill.BaseItemValue("StockNumber")})
        AssertValues({0, -1, 1}, Events.RaiseBaseItemSetDynamicFilter(Bill, "Discount1").Rows.Cast(Of DataRow).Select(Function(R) R(0)))
        Events.RaiseGridAfterRowColChange(Bill, Grid, 1)
        ' Product 2's row also lists discount 2, which Bill_Discount_Detail ties to that product.
        AssertValues({0, -1, 1, 2}, Events.RaiseBaseItemSetDynamicFilter(Bill, "Discount1").Rows.Cast(Of DataRow).Select(Function(R) R(0)))
    End Sub
End Class
