Imports System.Configuration
Imports System.IO
Imports 中易服装鞋业进销存管理系统

''' <summary>Bills with the size matrix.</summary>
Public Class MatrixTests
    Inherits ProgramTest

    Public Sub New()
        ' Product 1 has colours 红 and 蓝 and sizes 38 and 39; product 2 has only 红 and 38. Storage
        ' 1 holds 5 in 红/38 and 3 in 蓝/39. Only product 1 has a price row, with batch price 70.
        ' SO1 is provider 1's order of 10 of product 1 at 50, and XO1 is client 2's order of 4 of
        ' product 2 at 90.
        MyBase.New("insert into Base_Materiel(FID,FCode,FName,FModel,FTradePrice) values (1,'A100','夹克','M1',80),(2,'B200','长裤','M2',90);
            insert into Base_Color values (1,'01','红'),(2,'02','蓝'); insert into Base_Size values (1,'38','38码'),(2,'39','39码');
            insert into Product_Color values (1,1),(1,2),(2,1); insert into Product_Size values (1,1),(1,2),(2,1);
            insert into Materiel_Stock(FStorageID,FMaterielID,FColorID,FSizeID,FStockNumber) values (1,1,1,1,5),(1,1,2,2,3);
            insert into Product_Price values (1,1,'2026-01-01',100,70);
            insert into Base_Client(FID,FName) values (1,'供应商'),(2,'客户'); insert into Base_Account values (1,'现金',0,0);
            insert into Bill_StockOrder_Base(FBillID,FBillNo,FProviderID) values (1,'SO1',1),(2,'SO2',2);
            insert into Bill_StockOrder_DetailSum(FBillID,FMaterielID,FNumber,FPrice) values (1,1,10,50),(2,2,1,1);
            insert into Bill_SaleOrder_Base(FBillID,FBillNo,FClientID) values (1,'XO1',2); insert into Bill_SaleOrder_DetailSum(FBillID,FMaterielID,FNumber,FPrice) values (1,2,4,90);")
    End Sub

    ''' <summary>A summary row of the product, with quantities typed into the matrix: {colour, size, quantity}, ….</summary>
    Private Shared Sub Enter(ByVal Bill As Easy.Win.EasyBill.DataWindow, ByVal Product As Integer, ByVal ParamArray Cells()() As Integer)
        ' The product is chosen through the item-changed event so the matrix is built for it. Each
        ' cell then goes into its colour's row and the column FSize_ plus the size ID, so {2, 2,
        ' 2} puts 2 in the 蓝 row under 39.
        Events.RaiseCommandClick(Bill, "cmdAddRow")
        Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
        Events.RaiseGridItemChanged(Bill, Sum, Sum.Row, "FMaterielID", Product)
        Sum(Sum.Row, "FPrice") = 50
        Dim Matrix As EasyGrid = Bill.Grid("DynInputGrid")
        For Each Cell As Integer() In Cells
            Events.RaiseGridItemChanged(Bill, Matrix, Matrix.FindRow(Cell(0), 0, "FColorID"), "FSize_" & Cell(1), Cell(2))
        Next
    End Sub

    Private Shared Function Saved(ByVal Bill As Easy.Win.EasyBill.DataWindow) As Object()
        Dim Grid As EasyGrid = Bill.Grid("DetailSaveGrid")
        ' Lists the rows to be saved as colour/size=quantity, such as 1/1=4.
        Return Enumerable.Range(0, Grid.Rows.Count).Select(Function(i) Grid(i, "FColorID") & "/" & Grid(i, "FSizeID") & "=" & Grid(i, "FNumber")).ToArray
    End Function

    <Fact>
    Public Sub MatrixShowsStockAndTypedSizesKeepTheSavedRowsAndTotal()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("StockInput")
        Bill.BaseItemValue("FStorageID") = 1
        Enter(Bill, 1, {1, 1, 4}, {2, 2, 2})
        Dim Matrix As EasyGrid = Bill.Grid("DynInputGrid")
        ' For each size a stock column comes before the entry column, and the totals close the
        ' row.
        AssertValues({"FColorID", "FColorCode", "FColorName", "FStock_1", "FSize_1", "FStock_2", "FSize_2", "FTotalStock", "FTotalNumber"}, Enumerable.Range(0, Matrix.Cols.Count).Select(Function(i) Matrix.Cols(i).FieldName))
        ' Stock comes from storage 1: 红 shows 5 under 38 and 蓝 shows 3 under 39.
        AssertValues({"红", 5, 0, "蓝", 0, 3}, {Matrix(0, "FColorName"), Matrix(0, "FStock_1"), Matrix(0, "FStock_2"), Matrix(1, "FColorName"), Matrix(1, "FStock_1"), Matrix(1, "FStock_2")})
        AssertValues({"1/1=4", "2/2=2"}, Saved(Bill).OrderBy(Function(S) S))
        ' Raising 4 to 5 changes the saved row, while a quantity of 0 removes its saved row. The
        ' summary quantity follows the total, 5.
        Events.RaiseGridItemChanged(Bill, Matrix, 0, "FSize_1", 5)
        Events.RaiseGridItemChanged(Bill, Matrix, 1, "FSize_2", 0)
        AssertValues({"1/1=5"}, Saved(Bill))
        AssertValues({5}, {Bill.Grid("DetailSumGrid")(0, "FNumber")})
        ' Switching the summary row to product 2 drops its saved rows and quantity and rebuilds
        ' the matrix with product 2's single colour.
        Events.RaiseGridItemChanged(Bill, Bill.Grid("DetailSumGrid"), 0, "FMaterielID", 2)
        AssertValues({0, 1}, {Saved(Bill).Length, Matrix.Rows.Count})
        AssertValues({0}, {Bill.Grid("DetailSumGrid")(0, "FNumber")})
    End Sub

    <Fact>
    Public Sub RowAndRecordChangesRebuildTheMatrix()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("OtherInput")
        Enter(Bill, 1, {2, 1, 6})
        Enter(Bill, 2, {1, 1, 7})
        Dim Matrix As EasyGrid = Bill.Grid("DynInputGrid")
        ' Moving back to row 0 is expected to rebuild the matrix for product 1, with 6 in the 蓝
        ' row under 38. Saving keeps it that way.
        Events.RaiseGridAfterRowColChange(Bill, Bill.Grid("DetailSumGrid"), 0)
        AssertValues({2, 6}, {Matrix.Rows.Count, Matrix(1, "FSize_1")})
        Assert.True(Bill.Save())
        AssertValues({2, 6}, {Matrix.Rows.Count, Matrix(1, "FSize_1")})
        ' A layout without the matrix: rows are added and changed with nothing to rebuild.
        Cnn.Execute("Delete from t_TemplateGrid Where FTemplateID='CheckInput' And FGridName='DynInputGrid'")
        Bill = NewBill("CheckInput")
        ' Enter is called without cells, so the matrix grid it looks up is never used.
        Enter(Bill, 1)
        Enter(Bill, 2)
        Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
        Events.RaiseGridAfterRowColChange(Bill, Sum, 0)
        AssertValues({2, 0}, {Sum.Rows.Count, Sum.Row})
    End Sub

    <Fact>
    Public Sub RowCommandsActOnTheSummaryAndADeletedRowTakesItsSizes()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("MoveBill")
        Enter(Bill, 1, {1, 1, 1})
        Enter(Bill, 2, {1, 1, 2})
        ' The blank row is inserted into the summary grid at the current row, 1, and becomes
        ' current.
        Events.RaiseCommandClick(Bill, "cmdInsertRow")
        Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
        AssertValues({3, 1, 0}, {Sum.Rows.Count, Sum.Row, Sum(1, "FMaterielID")})
        ' The blank row goes first, then product 1's row. Its saved sizes are expected to go with
        ' it, leaving product 2's 1/1=2 and a one-colour matrix.
        Events.RaiseCommandClick(Bill, "cmdDeleteRow")
        Events.RaiseGridAfterRowColChange(Bill, Sum, 0)
        Events.RaiseCommandClick(Bill, "cmdDeleteRow")
        AssertValues({1, 2}, {Sum.Rows.Count, Sum(0, "FMaterielID")})
        AssertValues({"1/1=2"}, Saved(Bill))
        AssertValues({1}, {Bill.Grid("DynInputGrid").Rows.Count})
    End Sub

    <Fact>
    Public Sub CountBillFillsEveryColourAndSize()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("CheckBill")
        ' With nothing typed, every colour and size of product 1 gets a saved row of 0: 2 colours
        ' by 2 sizes gives 4 rows.
        Enter(Bill, 1)
        AssertValues({"1/1=0", "1/2=0", "2/1=0", "2/2=0"}, Saved(Bill).OrderBy(Function(S) S))
    End Sub

    <Fact>
    Public Sub BatchSaleTakesTheStoresBatchPriceElseTheTradePrice()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("BatchSaleOut")
        Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
        For Each Product As Integer In {1, 2}
            ' Rows are filled without Enter so its price of 50 does not hide the looked-up one.
            ' Product 1 takes its batch price 70, and product 2, with no price row, its trade
            ' price 90.
            Events.RaiseCommandClick(Bill, "cmdAddRow")
            Events.RaiseGridItemChanged(Bill, Sum, Sum.Row, "FMaterielID", Product)
        Next
        AssertValues({70, 90, 1}, {Sum(0, "FPrice"), Sum(1, "FPrice"), Bill.Grid("DynInputGrid").Rows.Count})
    End Sub

    <Fact>
    Public Sub OrderLinesOfTheProviderOrClientAreFetched()
        For Each Bill As Easy.Win.EasyBill.BillDataWindow In {NewBill("StockInput"), NewBill("BatchSaleOut")}
            ' Provider 1 and client 2 each have one order, so each bill is offered only its own;
            ' SO2 belongs to provider 2.
            Bill.BaseItemValue(If(Bill.TemplateID = "StockInput", "FProviderID", "FClientID")) = If(Bill.TemplateID = "StockInput", 1, 2)
            Dim Offered As Integer
            Answer(Sub(F)
                       Offered = CType(F, SelectDialog).Grid.Rows.Count
                       CType(F, SelectDialog).Grid.SelectAll()
                       F.DialogResult = DialogResult.OK
                   End Sub)
            Events.RaiseCommandClick(Bill, "cmdSelOrderDetail")
            Dim Sum As EasyGrid = Bill.Grid("DetailSumGrid")
            ' The chosen line becomes one summary row with its product, quantity and price. The
            ' matrix holds that product's colours: two for product 1, one for product 2.
            AssertValues({1, 1, If(Bill.TemplateID = "StockInput", 2, 1)}, {Offered, Sum.Rows.Count, Bill.Grid("DynInputGrid").Rows.Count})
            AssertValues(If(Bill.TemplateID = "StockInput", {1, 10, 50}, {2, 4, 90}), {Sum(0, "FMaterielID"), Sum(0, "FNumber"), Sum(0, "FPrice")})
        Next
    End Sub

    <Fact>
    Public Sub ApprovalMakesRemakesAndRemovesThePayOrGatherBill()
        ' Each array gives the template, the partner field, the money field, the link to the pay
        ' or gather bill, that bill's table and its link back.
        For Each Kind As String() In {({"StockInput", "FProviderID", "FCurPayMoney", "FPayBillID", "Bill_StockPay_Base", "FStockBillID"}), ({"BatchSaleOut", "FClientID", "FCurGatherMoney", "FGatherBillID", "Bill_SaleGather_Base", "FSaleBillID"})}
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill(Kind(0))
            Bill.BaseItemValue(Kind(1)) = 1
            Bill.BaseItemValue("FAccountID") = 1
            Bill.BaseItemValue(Kind(2)) = 100
            Bill.BaseItemValue("FBillNo") = "NO'1"
            Enter(Bill, 1, {1, 1, 4})
            ' AndAlso runs Check only after a successful save. Check is expected to create one
            ' bill of 100 linked both ways.
            Assert.True(Bill.Save() AndAlso Bill.Check())
            Dim Paid As Object() = Cnn.GetSingleRow("Select FBillID,FBillNo,FMoney," & Kind(5) & " from " & Kind(4)).ItemArray
            AssertValues({Bill.BaseItemValue(Kind(3)), 100, Bill.CurBillID}, {Paid(0), Paid(2), Paid(3)})
            Bill.Edit()
            ' Approving again at 150 is expected to update the same bill, keeping its ID and
            ' number.
            Bill.BaseItemValue(Kind(2)) = 150
            Assert.True(Bill.Save() AndAlso Bill.Check())
            AssertValues({Paid(0), Paid(1), 150}, Cnn.GetSingleRow("Select FBillID,FBillNo,FMoney from " & Kind(4)).ItemArray)
            Bill.Edit()
            ' Money of 0 removes the bill and resets the link to 0.
            Bill.BaseItemValue(Kind(2)) = 0
            Assert.True(Bill.Save() AndAlso Bill.Check())
            AssertValues({0, Nothing}, {Bill.BaseItemValue(Kind(3)), Cnn.GetSingleValue("Select FBillID from " & Kind(4))})
        Next
    End Sub

    <Fact>
    Public Sub PaymentWithoutAnAccountIsNotSaved()
        For Each Kind As String() In {({"StockInput", "FCurPayMoney"}), ({"BatchSaleOut", "FCurGatherMoney"})}
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill(Kind(0))
            ' Paying 10 with no account is expected to bring up a message, answered with OK, and
            ' the save fails. With account 1 the save succeeds.
            Bill.BaseItemValue(Kind(1)) = 10
            Answer(OK)
            Assert.False(Bill.Save())
            Bill.BaseItemValue("FAccountID") = 1
            Assert.True(Bill.Save())
        Next
    End Sub

    <Fact>
    Public Sub SizeHorizontalPrintHasAColumnPerSizeWithItsSum()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill("SaleOrder")
        Enter(Bill, 1, {1, 1, 4}, {1, 2, 2}, {2, 2, 3})
        Assert.True(Bill.Save())
        EasyBill.PrintBill(Bill, "SizeHorizontal")
        Dim Lines() As String = File.ReadAllLines(ConfigurationManager.AppSettings("PrintFile"))
        ' The grid header is the first line naming a size, after the item lines. Cells are
        ' tab-separated and case is ignored.
        Dim Grid As Integer = Array.FindIndex(Lines, Function(L) L.Contains("38码"))
        Assert.Equal("fmaterielcode	fcolorname	fmaterielid	fcolorid	38码	39码	fnumber", Lines(Grid).ToLower)
        ' Blank cells are sizes with nothing typed. The last line sums only the size columns: 4
        ' under 38, and 2+3 = 5 under 39.
        AssertValues({"A100	红	1	1	4.00	2.00	6.00", "A100	蓝	1	2		3.00	3.00", "				4.00	5.00	"}, Lines.Skip(Grid + 1).Take(3))
    End Sub

    <Fact>
    Public Sub MaterielLookupFillsCodeNameAndModel()
        For Each Template As String In {"Screen_MaterielPayInform", "Bill_MaterielCheck", "Bill_MaterielBudget", "Bill_MaterielPlan"}
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill(Template)
            ' The first F2, with no material set, is answered with OK. The second, after
            ' FMaterielID is 1, is expected to fill in the code, the model and the name.
            Answer(OK)
            Events.RaiseBaseItemKeyDown(Bill, "FMaterielID", Keys.F2)
            Bill.BaseItemValue("FMaterielID") = 1
            Events.RaiseBaseItemKeyDown(Bill, "FMaterielID", Keys.F2)
            AssertValues({"A100", "M1", "夹克"}, {Bill.BaseItemEditor("FMaterielID").Text, Bill.BaseItemValue("FModel"), Bill.Grid(0)(0, "FMaterielName")})
        Next
    End Sub
End Class
