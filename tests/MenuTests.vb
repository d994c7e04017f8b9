Imports 中易服装鞋业进销存管理系统

''' <summary>The main menu's commands and their forms.</summary>
Public Class MenuTests
    Inherits ProgramTest

    Public Sub New()
        ' Store 2 and the user clerk (ID 2) sit beside login store 1. Product 1 has a price row of
        ' 90 and batch price 80; product 2 has none. Storage 1 holds 5 of product 1, and each
        ' store has one sale bill.
        MyBase.New("insert into Base_Store values (2,'02','分店','FD'); insert into t_User values (2,'clerk','clerk','店员',1,0);
            insert into Base_Materiel(FID,FCode,FName,FRetailPrice) values (1,'A100','夹克',100),(2,'B200','长裤',120);
            insert into Product_Detail values (1,1,1,'A1000101',0,0,true),(1,2,1,'A1000201',0,0,true);
            insert into Product_Price values (1,1,'2026-01-01',90,80);
            insert into Materiel_Stock(FStorageID,FMaterielID,FColorID,FSizeID,FStockNumber) values (1,1,1,1,5);
            insert into Materiel_Stock_Check values (1,current_date,2,1,1,7);
            insert into Bill_SaleOutput_Base(FBillID,FStoreID,FDate) values (1,1,current_date),(2,2,current_date);")
    End Sub

    Private Shared Sub Click(ByVal Command As String)
        EasyMenu.EventHandler.RaiseCommandClick(Command)
    End Sub

    Private Shared Function Count(ByVal Table As String) As Integer
        Return CInt(Cnn.GetSingleValue("Select count(*) from " & Table))
    End Function

    <Fact>
    Public Sub QueryStoreIsTheLoginStore()
        ' @StoreID is expected to take the login store, 1, so only bill 1 comes back and not bill
        ' 2 of store 2.
        Dim Rows As DataTable = EasyWhere.GetDataTable("Select FBillID from Bill_SaleOutput_Base Where FStoreID=@StoreID")
        Assert.Equal({1}, Rows.Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))))
    End Sub

    <Fact>
    Public Sub OthersAreRefusedWhatOnlyTheAdministratorOrARightAllows()
        Assert.True(EasyUser.Login("clerk", "clerk"))
        Dim Shown As New List(Of String)
        ' Records the type of each window shown, then cancels it.
        Dim Note As Action(Of Form) = Sub(F)
                                          Shown.Add(F.GetType.Name)
                                          F.DialogResult = DialogResult.Cancel
                                      End Sub
        Answer(Note, Note, Note, Note, Note)
        For Each Command As String In {"SysInitialize", "MatInitMgr", "SetPeriod", "MonthEnd", "cmdSavePointStock"}
            Click(Command)
        Next
        ' As clerk, none of the five commands may open one of the frm forms.
        Assert.DoesNotContain(Shown, Function(Name) Name.StartsWith("frm"))
        Cnn.Execute("Insert into t_UserRight Values(2,'Extend:01'),(2,'CheckBill:cmdNew')")
        Shown.Clear()
        ' With these two rights, MonthEnd and cmdSavePointStock are expected to open their forms,
        ' in that order.
        Answer(Note, Note)
        Click("MonthEnd")
        Click("cmdSavePointStock")
        Assert.Equal({"frmSetMonthEnd", "frmSavePointStock"}, Shown)
    End Sub

    <Fact>
    Public Sub SystemInitialisationClearsBillsAndStockOnYes()
        ' OK then No leaves everything in place. OK then Yes clears bills, stock and snapshots but
        ' keeps the two products.
        Answer(OK, No)
        Click("SysInitialize")
        AssertValues({2, 1}, {Count("Bill_SaleOutput_Base"), Count("Materiel_Stock")})
        Answer(OK, Yes)
        Click("SysInitialize")
        AssertValues({0, 0, 0, 2}, {Count("Bill_SaleOutput_Base"), Count("Materiel_Stock"), Count("Materiel_Stock_Check"), Count("Base_Materiel")})
    End Sub

    <Fact>
    Public Sub OpeningStockMovesTheCurrentStock()
        Answer(Sub(F)
                   Dim Grid As EasyGrid = CType(F, frmInitInput).EasyGrid1
                   ' Opening stock is added to what is there. Colour 1 goes from 5 to 15 with 10
                   ' typed, and colour 2, which had none, goes to 4.
                   Grid(Grid.FindRow("FColorID", 1, "FSizeID", 1), "FInitNumber") = 10
                   Grid(Grid.FindRow("FColorID", 2, "FSizeID", 1), "FInitNumber") = 4
                   F.DialogResult = DialogResult.OK
               End Sub)
        Click("MatInitMgr")
        Assert.Equal({"1/10/15", "2/4/4"}, Rows("Select FColorID,FInitNumber,FStockNumber from Materiel_Stock Where FStorageID=1 Order By FColorID"))
    End Sub

    <Fact>
    Public Sub PeriodAndNegativeStockSettingsAreSaved()
        Answer(Sub(F)
                   ' A cleared box is stored as the public value "0" and a ticked one as "1". The
                   ' date becomes the start of period 000000.
                   With CType(F, frmSetPara)
                       .dtpStartDate.Value = #11/1/2026#
                       .chkAllow负库存.Checked = False
                       .chkPromptFor负库存.Checked = True
                   End With
                   F.DialogResult = DialogResult.OK
               End Sub)
        Click("SetPeriod")
        AssertValues({#11/1/2026#, "0", "1"}, {Cnn.GetSingleValue("Select FStartDate from Period Where FPeriod='000000'"), EasyUser.ReadPublicValue("Allow负库存", ""), EasyUser.ReadPublicValue("PromptFor负库存", "")})
    End Sub

    <Fact>
    Public Sub MonthEndClosesTheOpenMonth()
        Dim Start As Date = Cnn.GetSingleValue("Select FStartDate from Period Where FPeriod='000000'")
        Answer(OK)
        Click("MonthEnd")
        ' The latest sale bill and the period row starting at Start are expected to carry its
        ' yyyyMM, and the open period, year 0, moves a month on. For example, a start of 1 Nov
        ' 2026 gives 202611 and then 1 Dec 2026.
        AssertValues({Format(Start, "yyyyMM"), Format(Start, "yyyyMM"), Start.AddMonths(1)}, {Cnn.GetSingleValue("Select max(FPeriod) from Bill_SaleOutput_Base"), Cnn.GetSingleValue("Select FPeriod from Period Where FStartDate=@p0", Start), Cnn.GetSingleValue("Select FStartDate from Period Where FYear=0")})
    End Sub

    <Fact>
    Public Sub NewAccountDatabaseIsJoinedButItsCarryOverNeedsSqlServer()
        Answer(OK)
        ' The connection stays on menutests, and no menutests_20… database is left behind. The
        ' backslash makes the underscore in LIKE literal.
        Click("CreateAccountDB")
        Assert.Equal("menutests", Cnn.Connection.Database)
        AssertValues({0}, {Cnn.GetSingleValue("Select count(*) from pg_database Where datname like 'menutests\_20%'")})
    End Sub

    <Fact>
    Public Sub StockSnapshotForCountingReplacesTheDays()
        Answer(Sub(F)
                   ' Today's snapshot is expected to hold just the 5 pieces of colour 1, size 1,
                   ' with the row of 7 seeded for today gone.
                   CType(F, frmSavePointStock).cboStorage.SelectedValue = 1
                   F.DialogResult = DialogResult.OK
               End Sub)
        Click("cmdSavePointStock")
        Assert.Equal({"1/1/5"}, Rows("Select FMaterielID,FColorID,FStockNumber from Materiel_Stock_Check Where FDate=current_date"))
    End Sub

    <Fact>
    Public Sub ChangedStorePriceIsTodaysPrice()
        Answer(Sub(F)
                   Dim Grid As EasyGrid = CType(F, frmStorePriceMgr).EasyGrid1
                   ' Row 0 is product 1 and row 1 is product 2. Each change adds a price row dated
                   ' today, making 3. Product 1's batch price 80 carries over, while product 2,
                   ' with no earlier row, gets none.
                   Grid(0, "FSalePrice") = 95
                   Grid(1, "FSalePrice") = 130
                   F.DialogResult = DialogResult.OK
               End Sub)
        Click("StorePriceMgr")
        AssertValues({3, 95, 80, 130}, {Count("Product_Price"), Cnn.GetSingleValue("Select dbo.getSalePrice(1,1)"), Cnn.GetSingleValue("Select FBatchPrice from Product_Price Where FMaterielID=1 And FDate=current_date"), Cnn.GetSingleValue("Select dbo.getSalePrice(2,1)")})
        Assert.Null(Cnn.GetSingleValue("Select FBatchPrice from Product_Price Where FMaterielID=2"))
    End Sub
End Class
