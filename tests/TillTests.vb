Imports 中易服装鞋业进销存管理系统

Public Class TillTests
    Inherits ProgramTest

    Public Sub New()
        MyBase.New("insert into Base_Materiel(FID,FCode,FName,FRetailPrice) values (1,'A100','夹克',100),(2,'B200','长裤',120);
            insert into Product_Price values (1,1,'2026-01-01',80,60),(1,1,'2026-02-01',90,70),(1,2,'2026-03-01',70,50);")
    End Sub

    <Fact>
    Public Sub ProductTakesTheStoresLatestPriceElseTheRetailPrice()
        Dim Bill As EasyBill.BillDataWindow = NewBill("SaleOutput")
        Dim Grid As EasyGrid = Bill.Grid("Bill_SaleOutput_Detail")
        For Each Product As Integer In {1, 2}
            Bill.GridAddRow(Grid)
            EasyBill.EventHandler.RaiseGridItemChanged(Bill, Grid, Grid.Row, "FMaterielID", Product)
        Next
        Assert.Equal({90D, 120D}, {Grid(0, "FFixedPrice"), Grid(1, "FFixedPrice")})
    End Sub
End Class
