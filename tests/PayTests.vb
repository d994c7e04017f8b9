Imports 中易服装鞋业进销存管理系统

''' <summary>Payments to providers and collections from clients (StockPay, SaleGather).</summary>
Public Class PayTests
    Inherits ProgramTest

    ''' <summary>
    ''' Seeds the rows these tests read. Provider 1 has 50 of unapportioned pay money, and its
    ''' purchase bills are SI1 (300, open), SI2 (400, open), SI3 (fully paid) and SI4 (not approved,
    ''' FCheck1 0). Provider 3 has SI5 (-50) and SI6 (70). Client 2 has 20 of unapportioned gather
    ''' money, XS1 with 150 still owed (200 less 50 gathered) and XS2 with 80 owed, dated before
    ''' XS1.
    ''' </summary>
    Public Sub New()
        MyBase.New("insert into Base_Client(FID,FName,FUnApportionPayMoney,FUnApportionGatherMoney) values (1,'甲',50,0),(2,'乙',0,20),(3,'丙',0,0);
            insert into Bill_StockInput_Base(FBillID,FBillNo,FDate,FProviderID,FMoney,FPayMoney,FCheck1) values
              (1,'SI1','2026-01-05',1,300,0,1),(2,'SI2','2026-01-10',1,400,0,1),(3,'SI3','2026-01-03',1,100,100,1),(4,'SI4','2026-01-01',1,90,0,0),
              (5,'SI5','2026-01-01',3,-50,0,1),(6,'SI6','2026-01-02',3,70,0,1);
            insert into Bill_SaleOutput_Base(FBillID,FBillNo,FDate,FClientID,FMoney,FGatherMoney,FCheck1) values (1,'XS1','2026-02-01',2,200,50,1),(2,'XS2','2026-01-01',2,80,0,1);")
    End Sub

    ''' <summary>A payment to provider 1 of type 1 with its open bills listed, or a collection from client 2.</summary>
    Private Shared Function Listed(ByVal Template As String, Optional ByVal Who As Integer = 0, Optional ByVal Type As Integer = 1) As Easy.Win.EasyBill.BillDataWindow
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = NewBill(Template)
        ' The type is changed before the provider or client, so the bill list read on the next
        ' change is the one for that type.
        If Type <> 1 Then Events.RaiseBaseItemValueChanged(Bill, "FType", Type)
        ' When Who is 0, StockPay uses provider 1 and SaleGather uses client 2, the parties the
        ' seeded open bills belong to.
        Events.RaiseBaseItemValueChanged(Bill, If(Template = "StockPay", "FProviderID", "FClientID"), If(Who > 0, Who, If(Template = "StockPay", 1, 2)))
        Return Bill
    End Function

    Private Shared Function Column(ByVal Grid As EasyGrid, ByVal Field As String) As IEnumerable(Of Object)
        ' Select is deferred, so cells are read when the caller enumerates, not when this returns.
        Return Enumerable.Range(0, Grid.Rows.Count).Select(Function(i) Grid(i, Field))
    End Function

    <Fact>
    Public Sub OpenBillsAreListedOldestFirstWithTheUnapportionedMoney()
        Dim Pay As Easy.Win.EasyBill.BillDataWindow = Listed("StockPay")
        ' SI3 is fully paid and SI4 is not approved, so neither is listed. SI1 comes before SI2
        ' because its date is earlier.
        AssertValues({"SI1", "SI2"}, Column(Pay.Grid, "FBillNo"))
        ' The 50 is provider 1's FUnApportionPayMoney, offered as FLessAbleMoney.
        AssertValues({1, 2, 300, 400, 50}, Column(Pay.Grid, "FStockInputBillID").Concat(Column(Pay.Grid, "FLessMoney")).Concat({Pay.BaseItemValue("FLessAbleMoney")}))
        Events.RaiseBaseItemValueChanged(Pay, "FProviderID", 3)
        AssertValues({"SI5", "SI6"}, Column(Pay.Grid, "FBillNo"))
        Events.RaiseBaseItemValueChanged(Pay, "FType", 2)
        ' Under type 2, provider 3 lists only SI5, its negative bill.
        AssertValues({"SI5", 0}, Column(Pay.Grid, "FBillNo").Concat({Pay.BaseItemValue("FLessAbleMoney")}))
        Dim Gather As Easy.Win.EasyBill.BillDataWindow = Listed("SaleGather")
        ' XS2 is listed before XS1 by date. XS1's balance is 200 - 50 = 150, and the 20 is client
        ' 2's unapportioned gather money.
        AssertValues({"XS2", "XS1", 2, 1, 80, 150, 20}, Column(Gather.Grid, "FBillNo").Concat(Column(Gather.Grid, "FSaleOutBillID")).Concat(Column(Gather.Grid, "FLessMoney")).Concat({Gather.BaseItemValue("FLessAbleMoney")}))
        Events.RaiseBaseItemValueChanged(Gather, "FType", 2)
        Assert.Equal(0, Gather.Grid.Rows.Count)
    End Sub

    <Fact>
    Public Sub RetrievingAgainReplacesTheRowsOnYes()
        For Each Template As String In {"StockPay", "SaleGather"}
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = Listed(Template)
            Bill.Grid.Rows.Delete(0)
            ' With one row deleted, answering No keeps the grid as it is (one row). Answering Yes
            ' re-reads both open bills.
            Answer(No)
            Events.RaiseCommandClick(Bill, "cmdRetrive")
            Assert.Equal(1, Bill.Grid.Rows.Count)
            Answer(Yes)
            Events.RaiseCommandClick(Bill, "cmdRetrive")
            Assert.Equal(2, Bill.Grid.Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub SetAllPaysEveryBalanceLessTheUnapportionedMoney()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = Listed("StockPay")
        Events.RaiseCommandClick(Bill, "cmdSetAll")
        ' Each row gets its full balance (300 and 400, total 700). The header pays 700 - 50 = 650
        ' because the 50 unapportioned money covers the rest.
        AssertValues({300, 400, 650, 700}, Column(Bill.Grid, "FMoney").Concat({Bill.BaseItemValue("FMoney"), Bill.BaseItemValue("FTotalMoney")}))
        Bill = Listed("StockPay", 3, 2)
        Events.RaiseCommandClick(Bill, "cmdSetAll")
        ' The single type-2 row, SI5, is set to -50 and so is the header.
        AssertValues({-50, -50}, Column(Bill.Grid, "FMoney").Concat({Bill.BaseItemValue("FMoney")}))
    End Sub

    <Fact>
    Public Sub AutoApportionPaysTheOldestFirst()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = Listed("StockPay")
        ' Each case is header money plus the 50 unapportioned, spread oldest first: 450 + 50 = 500
        ' gives 300 and 200, 250 + 50 = 300 gives 300 and 0, and 10 + 50 = 60 gives 60 and 0.
        For Each Case1 In {(450, {300, 200}), (250, {300, 0}), (10, {60, 0})}
            Bill.BaseItemValue("FMoney") = Case1.Item1
            Events.RaiseCommandClick(Bill, "cmdAutoApportion")
            AssertValues(Case1.Item2, Column(Bill.Grid, "FMoney"))
        Next
    End Sub

    <Fact>
    Public Sub SavingRefusesMoneyLeftWhileARowIsShortAndATotalTooSmall()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = Listed("StockPay")
        ' Available money is the header plus 50. In (450, 100), 500 against rows of 400 leaves 100
        ' over while SI2 is short. In (700, 400), rows total 700 and 50 is left over, and the
        ' question is answered No. In (100, 400), the rows need 700 but only 150 is available.
        For Each Case1 In {(450, 100, OK), (700, 400, No), (100, 400, OK)}
            Bill.BaseItemValue("FMoney") = Case1.Item1
            Bill.Grid()(0, "FMoney") = 300
            Bill.Grid()(1, "FMoney") = Case1.Item2
            Answer(Case1.Item3)
            Assert.False(Bill.Save())
        Next
        ' None of the refused saves wrote a payment bill.
        Assert.Equal(0, Cnn.GetSingleValue("Select count(*) from Bill_StockPay_Base"))
    End Sub

    <Fact>
    Public Sub SavingTakesTheLeftoverAsPrepaymentDropsEmptyRowsAndStoresOtherTypesNegative()
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = Listed("SaleGather")
        Bill.BaseItemValue("FMoney") = 60
        ' 60 + 20 unapportioned = 80 covers XS2 exactly. XS1's row stays at zero and is not saved,
        ' so the save asks nothing and stores one detail row.
        Bill.Grid()(0, "FMoney") = 80
        Assert.True(Bill.Save())
        AssertValues({1, 2, 80}, Cnn.GetSingleRow("Select count(*),max(FSaleOutBillID),max(FMoney) from Bill_SaleGather_Detail").ItemArray)
        Bill = Listed("StockPay")
        Bill.BaseItemValue("FMoney") = 700
        Bill.Grid()(0, "FMoney") = 300
        Bill.Grid()(1, "FMoney") = 400
        ' 750 available against rows of 700 leaves 50, which Yes accepts as prepayment.
        Answer(Yes)
        Assert.True(Bill.Save())
        Bill = Listed("StockPay", 3, 2)
        Bill.BaseItemValue("FMoney") = 50
        Assert.True(Bill.Save())
        ' A type-2 payment entered as 50 is stored as -50.
        AssertValues({-50}, {Bill.BaseItemValue("FMoney")})
    End Sub

    <Fact>
    Public Sub ApportionCommandsAreOffWhileBrowsing()
        For Each Template As String In {"StockPay", "SaleGather"}
            Dim Bill As Easy.Win.EasyBill.BillDataWindow = EasyBill.OpenBill(Template).DataWindow
            Dim States = Function() {"cmdRetrive", "cmdSetAll", "cmdAutoApportion"}.Select(Function(C) Bill.Commands(C).Enabled)
            AssertValues({False, False, False}, States())
            ' The click comes while the commands are disabled. Any dialog it opened would be
            ' cancelled and reported by Dispose.
            Events.RaiseCommandClick(Bill, "cmdRetrive")
            Bill.AddNew()
            AssertValues({True, True, True}, States())
            ' A new bill with no rows saves successfully, returning the window to browsing.
            Assert.True(Bill.Save())
            AssertValues({False, False, False}, States())
            Bill.Edit()
            AssertValues({True, True, True}, States())
        Next
    End Sub
End Class
