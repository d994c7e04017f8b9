Imports System.Configuration
Imports 中易服装鞋业进销存管理系统

''' <summary>
''' The README's example. It plays the framework's part for a till sale on the database that
''' src/App.config names: opens SaleOutput, scans two barcodes, settles in cash, and prints what
''' was saved. A person's answers at the till's dialogs are given by a timer.
''' </summary>
Module Example
    ''' <summary>
    ''' Reads ConnectionString from the config file beside the assembly that holds frmAbout, so the
    ''' program's own settings are used rather than this example's.
    ''' </summary>
    Sub Main()
        ModMain.Open(ConfigurationManager.OpenExeConfiguration(GetType(frmAbout).Assembly.Location).AppSettings.Settings("ConnectionString").Value)
        ' Logs in without the login dialog that ModMain.Main shows. Begin must come after the
        ' login because it reads EasyUser.LoginStoreID.
        If Not EasyUser.Login("admin", "admin") Then Throw New ApplicationException("admin cannot log in")
        ModMain.Begin()
        ' Seeds one article with two colour/size barcodes only when Product_Detail is empty, so
        ' the query below always finds barcodes to scan.
        If Cnn.GetSingleValue("Select count(*) from Product_Detail") = 0 Then
            Console.WriteLine("No product yet: adding A100 夹克 at 199, red and blue in size 38.")
            Cnn.Execute("Insert into Base_Materiel(FID,FCode,FName,FRetailPrice) Values(1,'A100','夹克',199);" &
                "Insert into Base_Color Values(1,'01','红'),(2,'02','蓝');Insert into Base_Size Values(1,'38','38码');" &
                "Insert into Product_Detail Values(1,1,1,'A1000138',0,0,true),(1,2,1,'A1000238',0,0,true)")
        End If

        Dim Events As Easy.Win.EasyBill.EventHandler = EasyBill.EventHandler
        Dim Bill As Easy.Win.EasyBill.BillDataWindow = EasyBill.OpenBill("SaleOutput").DataWindow
        Bill.AddNew()
        ' Takes the first two barcodes in order. Each scan fills the barcode editor and then
        ' raises Enter on it, as a keyboard scan would.
        For Each BarCode As String In Cnn.GetDataTable("Select FBarCode from Product_Detail Order By FBarCode Limit 2").Rows.Cast(Of DataRow).Select(Function(R) R(0))
            Console.WriteLine("Scan " & BarCode)
            Bill.BaseItemEditor("BarCode").Text = BarCode
            Events.RaiseBaseItemKeyDown(Bill, "BarCode", Keys.Enter)
        Next
        ' Rounds the amount due up to the next hundred. If FMoney is 398, then 398 / 100 = 3.98,
        ' which rounds up to 4, giving 400.
        Dim Paid As Decimal = Math.Ceiling(Bill.BaseItemValue("FMoney") / 100) * 100
        Console.WriteLine("Due " & Bill.BaseItemValue("FMoney") & ", paid in cash " & Paid)
        ' The gather type is set before the amount, in the order a user would fill them.
        Events.RaiseBaseItemValueChanged(Bill, "FGatherType", 1)
        Events.RaiseBaseItemValueChanged(Bill, "FCurGatherMoney", Paid)
        ' Started before the settle command because that command opens modal dialogs and blocks
        ' here. A WinForms timer still ticks inside a modal dialog's message loop, and setting
        ' DialogResult closes the form.
        Dim Person As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler Person.Tick, Sub()
                                    For Each Dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.Modal).ToList
                                        If TypeOf Dialog Is frmPaySettle Then Console.WriteLine(CType(Dialog, frmPaySettle).Label3.Text)
                                        ' The amount paid is not the amount due: yes, it is meant.
                                        Dialog.DialogResult = If(TypeOf Dialog Is frmPaySettle, DialogResult.OK, DialogResult.Yes)
                                    Next
                                End Sub
        ' Returns only after every dialog has been answered, so the timer can then be stopped.
        Events.RaiseCommandClick(Bill, "btnAccount")
        Person.Stop()

        ' The newest sale by FBillID is taken to be the one just saved.
        Dim Sale As DataRow = Cnn.GetSingleRow("Select FBillID,FBillNo,FMoney,FCheck1,FGatherBillID from Bill_SaleOutput_Base Order By FBillID Desc")
        Console.WriteLine("Sale " & Sale("FBillNo") & ": money " & Sale("FMoney") & ", approved " & Sale("FCheck1"))
        For Each Row As DataRow In Cnn.GetDataTable("Select FBarCode,FNumber,FFixedPrice,FMoney from Bill_SaleOutput_Detail Where FBillID=@p0 Order By FOrder", Sale("FBillID")).Rows
            Console.WriteLine("  " & Row("FBarCode") & " x " & Row("FNumber") & " at " & Row("FFixedPrice") & " = " & Row("FMoney"))
        Next
        ' The voucher is found through the sale's FGatherBillID link.
        Dim Voucher As DataRow = Cnn.GetSingleRow("Select FBillNo,FMoney,FComment from Bill_SaleGather_Base Where FBillID=@p0", Sale("FGatherBillID"))
        Console.WriteLine("Voucher " & Voucher("FBillNo") & ": " & Voucher("FMoney") & " " & Voucher("FComment"))
    End Sub
End Module
