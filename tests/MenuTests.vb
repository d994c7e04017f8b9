Imports 中易服装鞋业进销存管理系统

Public Class MenuTests
    Inherits ProgramTest

    Public Sub New()
        MyBase.New("insert into Base_Store values (2,'02','分店','FD');
            insert into Bill_SaleOutput_Base(FBillID,FStoreID) values (1,1),(2,2);")
    End Sub

    <Fact>
    Public Sub QueryStoreIsTheLoginStore()
        Dim Rows As DataTable = EasyWhere.GetDataTable("Select FBillID from Bill_SaleOutput_Base Where FStoreID=@StoreID")
        Assert.Equal({1}, Rows.Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))))
    End Sub
End Class
