Imports 中易服装鞋业进销存管理系统

''' <summary>Transfers, stock-taking, stock checks and periods.</summary>
Public Class StockTests
    Inherits ProgramTest

    ''' <summary>
    ''' Seeds store and storage 2, three products, a store-2 price of 70 for product 1, two colours
    ''' and one size. It adds 5 in stock of product 1, red, in storage 1. Stock-check rows are read
    ''' by the tests as storage, date, product, colour, size and quantity; today's rows are product
    ''' 1 red 5, blue 3 and product 2 red 4, while yesterday has 7 and 9. Count-input bill 1 is
    ''' approved and dated today, bill 2 is unapproved, and bill 3 is approved but dated yesterday.
    ''' </summary>
    Public Sub New()
        MyBase.New("insert into Base_Store values (2,'02','分店','FD'); insert into Base_Storage values (2,'02','分仓','FC',2);
            insert into Base_Materiel(FID,FCode,FName,FRetailPrice,FPrice) values (1,'A100','夹克',100,50),(2,'B200','长裤',120,30),(3,'C300','衬衫',80,20);
            insert into Product_Price values (1,2,'2026-01-01',70,60);
            insert into Base_Color values (1,'01','红'),(2,'02','蓝'); insert into Base_Size values (1,'38','38码');
            insert into Product_Color values (1,1),(1,2),(2,1); insert into Product_Size values (1,1),(2,1);
            insert into Materiel_Stock(FStorageID,FMaterielID,FColorID,FSizeID,FStockNumber) values (1,1,1,1,5);
            insert into Materiel_Stock_Check values (1,current_date-1,1,1,1,7),(1,current_date,1,1,1,5),(1,current_date,1,2,1,3),(1,current_date,2,1,1,4),(1,current_date-1,3,1,1,9);
            insert into Bill_StorageCheckInput_Base(FBillID,FStorageID,FDate,FCheck1) values (1,1,current_date,1),(2,1,current_date,0),(3,1,current_date-1,1);
            insert into Bill_StorageCheckInput_DetailSum(FBillID,FMaterielID,FNumber) values (1,1,3),(1,3,2),(2,1,100),(3,1,100);
            insert into Bill_StorageCheckInput_Detail(FBillID,FMaterielID,FColorID,FSizeID,FNumber) values (1,1,1,1,2),(1,1,2,1,1),(1,3,1,1,2),(2,1,1,1,100);")
    End Sub

    ''' <summary>A count of storage 1 for today, numbered with a quote, saved with summary rows {product, price} and their detail rows {product, colour, book, counted}.</summary>
    Private Shared Function CountBill(ByVal Summary As Integer()(), ByVal ParamArray Detail As Integer()()) As Easy.Win.EasyBill.BillDataWindow
        Dim ID As Integer = EasyUser.GetDBKey("Bill_StorageCheck_Base", "FBillID")
        ' FLossBillID 0 and FCheck1 0 leave the count unapproved and without a loss bill, so
        ' approval tests start from nothing.
        Cnn.Execute("Insert into Bill_StorageCheck_Base(FBillID,FBillNo,FDate,FMakeDate,FStoreID,FStorageID,FLossBillID,FPeriod,FCheck1)Values(@p0,@p1,current_date,current_date,1,1,0,'000000',0)", ID, "PD'" & ID)
        For Each Row As Integer() In Summary
            ' The product id, @p1, serves as both FOrder and FMaterielID. The key "K" plus the
            ' product id is what detail rows use to point at their summary row.
            Cnn.Execute("Insert into Bill_StorageCheck_DetailSum(FBillID,FOrder,FRowKey,FMaterielID,FPrice)Values(@p0,@p1,@p2,@p1,@p3)", ID, Row(0), "K" & Row(0), Row(1))
        Next
        For i As Integer = 0 To Detail.Length - 1
            ' Detail arrays are {product, colour, book, counted}. Size is fixed at 1 and price at
            ' 10, FOrder is the array index, and FRowKey matches the summary row of the same
            ' product.
            Cnn.Execute("Insert into Bill_StorageCheck_Detail(FBillID,FOrder,FRowKey,FMaterielID,FColorID,FSizeID,FPrice,FAccountNumber,FStockNumber)Values(@p0,@p6,@p1,@p2,@p3,1,10,@p4,@p5)", ID, "K" & Detail(i)(0), Detail(i)(0), Detail(i)(1), Detail(i)(2), Detail(i)(3), i)
        Next
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = EasyBill.OpenBill("CheckBill").DataWindow
        ' The window shows the record written above, in browse mode, rather than a new record.
        Bill.MoveToRecord(ID)
        Return Bill
    End Function

    Private Shared Function Cells(ByVal Grid As EasyGrid, ByVal ParamArray Fields() As String) As IEnumerable(Of String)
        ' Numeric cells pass through Val, so 2.00 becomes "2". Lines are sorted as strings, so
        ' assertions do not depend on grid row order.
        Return Enumerable.Range(0, Grid.Rows.Count).Select(Function(i) String.Join("/", Fields.Select(Function(F) If(IsNumeric(Grid(i, F)), CStr(Val(Grid(i, F) & "")), CStr(Grid(i, F)))))).OrderBy(Function(S) S)
    End Function

    <Fact>
    Public Sub TransferIntoItsOwnStorageIsRefused()
        For Each Template As String In {"MoveBill", "MoveInInform"}
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill(Template)
            Bill.BaseItemValue("FStorageOutID") = 1
            Bill.BaseItemValue("FStorageInID") = 1
            ' Equal out and in storages give a message, answered OK, and the save is refused.
            ' Storage 2 then saves.
            Answer(OK)
            Assert.False(Bill.Save())
            Bill.BaseItemValue("FStorageInID") = 2
            Assert.True(Bill.Save())
        Next
    End Sub

    <Fact>
    Public Sub TransferPricesAreReadAgainForTheReceivingStore()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("MoveInInform")
        Bill.BaseItemValue("FStorageOutID") = 1
        Bill.BaseItemValue("FStorageInID") = 2
        Bill.BaseItemValue("FInStoreID") = 2
        Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
        For Each Product As Integer In {1, 2}
            Bill.GridAddRow(Sum)
            Sum(Sum.Row, "FMaterielID") = Product
            Sum(Sum.Row, "FNumber") = 3
        Next
        Answer(Yes)
        ' With the receiving store set to 2, product 1 takes store 2's price of 70. Product 2 has
        ' no store price and falls back to its retail price of 120.
        Events.RaiseCommandClick(Bill, "cmdUpdateSalePrice")
        AssertValues({70, 120}, {Sum(0, "FPrice"), Sum(1, "FPrice")})
        Sum(0, "FPrice") = 1
        Assert.True(Bill.Save())
        ' The hand-typed price of 1 is saved, so product 1's money is 1 × 3 = 3.
        Assert.Equal({"1/1/3", "2/120/360"}, Rows("Select FMaterielID,FPrice,FMoney from Bill_StoreMove_DetailSum Order By FMaterielID"))
        Answer(Yes)
        Events.RaiseCommandClick(Bill, "cmdUpdateSalePrice")
        ' After the bill is saved, the command rewrites the stored rows too: 70 × 3 = 210.
        Assert.Equal({"1/70/210", "2/120/360"}, Rows("Select FMaterielID,FPrice,FMoney from Bill_StoreMove_DetailSum Order By FMaterielID"))
        AssertValues({70, 210}, {Sum(0, "FPrice"), Sum(0, "FMoney")})
    End Sub

    <Fact>
    Public Sub ReceivingDateIsAskedAtTheThirdApprovalAndCancelStopsIt()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("MoveInInform")
        Bill.BaseItemValue("FStorageOutID") = 1
        Bill.BaseItemValue("FStorageInID") = 2
        Bill.BaseItemValue("FReceiveDate") = Nothing
        Assert.True(Bill.Save())
        Dim Shown As Date
        ' The dialog proposes today's date when FReceiveDate is empty. Cancel makes the third
        ' approval fail.
        Answer(Sub(F)
                   Shown = CType(F, frmGetReceiveDate).C1DateEdit1.Value
                   F.DialogResult = DialogResult.Cancel
               End Sub)
        Assert.False(Bill.Check(3))
        Assert.Equal(Today, Shown)
        Answer(Sub(F)
                   CType(F, frmGetReceiveDate).C1DateEdit1.Value = #12/25/2026#
                   F.DialogResult = DialogResult.OK
               End Sub)
        ' OK stores the date chosen in the dialog and sets FCheck3.
        Assert.True(Bill.Check(3))
        AssertValues({#12/25/2026#, 1}, {Bill.BaseItemValue("FReceiveDate"), Bill.BaseItemValue("FCheck3")})
    End Sub

    <Fact>
    Public Sub BookQuantitiesAreReadAgain()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = CountBill({({1, 50})}, {1, 1, 0, 0}, {1, 2, 0, 0})
        Events.RaiseCommandClick(Bill, "cmdReloadAccount")
        Dim Detail As EasyGrid = Bill.Grid("Bill_StorageCheck_Detail")
        ' Book quantities come from today's stock-check rows, red 5 and blue 3, not yesterday's 7.
        ' Each reload writes one operation log entry.
        AssertValues({5, 3}, {Detail(0, "FAccountNumber"), Detail(1, "FAccountNumber")})
        AssertValues({1}, {Cnn.GetSingleValue("Select count(*) from t_OperateLog Where FText like '重读帐存%'")})
    End Sub

    <Fact>
    Public Sub ApprovedCountEntriesAreReadInAndOverwrittenOnASecondRead()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = CountBill({({1, 50}), ({2, 30})})
        Bill.Edit()
        ' The cursor is put on product 2's row before reading, and after the read it is on product
        ' 3's row.
        Events.RaiseGridAfterRowColChange(Bill, Bill.Grid("DetailSumGrid"), 1)
        For Each Time As Integer In {1, 2}
            Events.RaiseCommandClick(Bill, "cmdReadInput")
            Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
            Dim Detail As EasyGrid = Bill.Grid("DetailSaveGrid")
            ' Only bill 1 qualifies: bill 2 is unapproved and bill 3 is dated yesterday. Product 1
            ' sums 2 + 1 = 3, product 3 gets 2, and product 2 stays on the bill at 0. The second
            ' pass shows the same figures, so reading again overwrites rather than adds.
            Assert.Equal({"1/3", "2/0", "3/2"}, Cells(Sum, "FMaterielID", "FStockNumber"))
            ' Product 1's rows take its summary price 50 and key K1. Product 3's new row takes its
            ' product price 20 and the key of the summary row the read created.
            Assert.Equal({"1/1/2/50/K1", "1/2/1/50/K1", "3/1/2/20/" & Sum(2, "FRowKey")}, Cells(Detail, "FMaterielID", "FColorID", "FStockNumber", "FPrice", "FRowKey"))
            Dim Matrix As EasyGrid = Bill.Grid("DynInputGrid")
            AssertValues({3, 2}, {Sum(Sum.Row, "FMaterielID"), Matrix(Matrix.FindRow(1, 0, "FColorID"), "FSize_1")})
        Next
    End Sub

    <Fact>
    Public Sub UncountedStockIsOfferedAtApproval()
        ' Product 11 has 6 in book today and appears on no count bill.
        Cnn.Execute("insert into Base_Materiel(FID,FCode,FName,FPrice) values (11,'K110','外套',10); insert into Materiel_Stock_Check values (1,current_date,11,2,1,6)")
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = CountBill({({1, 50})}, {1, 1, 5, 5}, {1, 12, 0, 0})
        ' Cancel at the question about uncounted stock stops approval. No approves without adding
        ' rows.
        Answer(Cancel)
        Assert.False(Bill.Check())
        Answer(No)
        Assert.True(Bill.Check())
        Assert.Equal(2, Bill.Grid("DetailSaveGrid").Rows.Count)
        Assert.True(Bill.UnCheck())
        Answer(Yes)
        Assert.True(Bill.Check())
        ' Yes adds a row for each uncounted book entry today with counted 0, so margin equals
        ' minus book: -3, -4 and -6.
        Assert.Equal({"1/1/5/5/0", "1/2/3/0/-3", "1/12/0/0/0", "2/1/4/0/-4", "11/2/6/0/-6"}, Rows("Select FMaterielID,FColorID,FAccountNumber,FStockNumber,FMarginNumber from Bill_StorageCheck_Detail Order By FMaterielID,FColorID"))
        ' Margin money is margin times product price: product 2 gives -4 × 30 = -120, and product
        ' 11 gives -6 × 10 = -60.
        Assert.Equal({"1/0/0", "2/4/-120", "11/6/-60"}, Rows("Select FMaterielID,FAccountNumber,FMarginMoney from Bill_StorageCheck_DetailSum Order By FMaterielID"))
    End Sub

    <Fact>
    Public Sub ProductCountedOnAnotherBillThatDayIsAsked()
        CountBill({({1, 50})})
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = CountBill({({1, 50})})
        Bill.Edit()
        ' Product 1 is already on another count dated today. No refuses the save and Yes allows
        ' it.
        Answer(No)
        Assert.False(Bill.Save())
        Answer(Yes)
        Assert.True(Bill.Save())
    End Sub

    <Fact>
    Public Sub ApprovedCountMakesAndRemakesItsLossBill()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = CountBill({({1, 50})}, {1, 1, 5, 2}, {1, 2, 3, 3})
        ' No declines the offer of today's uncounted stock, product 2, so only the bill's own rows
        ' are used.
        Answer(No)
        Assert.True(Bill.Check())
        Dim Loss As Object() = Cnn.GetSingleRow("Select FBillID,FBillNo,FCheckBillID from Bill_Loss_Base").ItemArray
        AssertValues({Bill.BaseItemValue("FLossBillID"), Bill.CurBillID}, {Loss(0), Loss(2)})
        ' Red was 5 in book and 2 counted, so -3 × 50 = -150. Blue matches (3/3) and makes no loss
        ' row.
        Assert.Equal({"1/1/-3/50/-150"}, Rows("Select FMaterielID,FColorID,FNumber,FPrice,FMoney from Bill_Loss_Detail"))
        Assert.True(Bill.UnCheck())
        Bill.Edit()
        Dim Matrix As EasyGrid = Bill.Grid("DynInputGrid")
        Events.RaiseGridItemChanged(Bill, Matrix, Matrix.FindRow(2, 0, "FColorID"), "FSize_1", 4)
        Assert.True(Bill.Save())
        Answer(No)
        Assert.True(Bill.Check())
        ' Re-approval keeps the same loss bill id and number and replaces its rows. Blue is now
        ' counted 4 against book 3, giving +1 × 50.
        AssertValues({Loss(0), Loss(1)}, Cnn.GetSingleRow("Select FBillID,FBillNo from Bill_Loss_Base").ItemArray)
        Assert.Equal({"1/1/-3/50/-150", "1/2/1/50/50"}, Rows("Select FMaterielID,FColorID,FNumber,FPrice,FMoney from Bill_Loss_Detail Order By FColorID"))
    End Sub

    <Fact>
    Public Sub StockShortageAtApprovalFollowsThePublicSettings()
        ' Each case is the Allow setting, the Prompt setting, the answers, the expected approval
        ' result and the template. Selling 6 against a stock of 5 is always short by 1. With no
        ' settings, approval passes without a dialog. When allowed with a prompt, No refuses and
        ' Yes passes. When disallowed on SaleOutput, a message is shown and approval is refused.
        For Each Setting In {("", "", Array.Empty(Of Action(Of Form))(), True, "BatchSaleOut"), ("1", "1", {No}, False, "BatchSaleOut"), ("1", "1", {Yes}, True, "BatchSaleOut"), ("0", "", {OK}, False, "SaleOutput")}
            ' Clearing the table first keeps one case's settings from reaching the next.
            Cnn.Execute("Delete from t_PublicValue")
            If Setting.Item1 <> "" Then EasyUser.SavePublicValue("Allow负库存", Setting.Item1)
            If Setting.Item2 <> "" Then EasyUser.SavePublicValue("PromptFor负库存", Setting.Item2)
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill(Setting.Item5)
            Dim Detail As EasyGrid.RowCollection.Row = Bill.Grid("DetailSaveGrid").Rows.Add()
            For Each Pair In {("FMaterielID", 1), ("FColorID", 1), ("FSizeID", 1), ("FNumber", 6)}
                Detail(Pair.Item1) = Pair.Item2
            Next
            Assert.True(Bill.Save())
            Answer(Setting.Item3)
            Assert.Equal(Setting.Item4, Bill.Check())
        Next
    End Sub

    <Fact>
    Public Sub BillDatesAreKeptInsideTheOpenPeriod()
        Dim Today As Date = EasyUser.GetServerDate()
        Dim Start As Date = Cnn.GetSingleValue("Select FStartDate from Period Where FPeriod='000000'")
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("OtherOutput")
        ' A date before the period start is refused with a message. A date after the server's
        ' today is asked about: No refuses and Yes saves.
        For Each Case1 In {(Start.AddDays(-1), OK, False), (Today.AddDays(1), No, False), (Today.AddDays(1), Yes, True)}
            Bill.BaseItemValue("FDate") = Case1.Item1
            Answer(Case1.Item2)
            Assert.Equal(Case1.Item3, Bill.Save())
        Next
        Cnn.Execute("Update Bill_OtherOutput_Base set FDate=@p0", Start.AddDays(-1))
        ' The stored date is moved outside the period behind the window's back, so approval must
        ' check the reloaded record.
        Bill.RefreshData()
        Answer(OK)
        Assert.False(Bill.Check())
        ' An approved bill whose FPeriod is no longer '000000' cannot be unapproved.
        Cnn.Execute("Update Bill_OtherOutput_Base set FDate=@p0,FCheck1=1,FPeriod='202611'", Start)
        Bill.RefreshData()
        Answer(OK)
        Assert.False(Bill.UnCheck())
    End Sub
End Class
