''' <summary>The held sales of the login store (saved, not settled); OK takes the current one.</summary>
Public Class frmLoadTemp
    Inherits Form
    Friend ReadOnly EasyGrid1 As New EasyGrid With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "装载暂存"
        Size = New Size(640, 420)
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        Panel.Controls.AddRange({btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(EasyGrid1)
        Controls.Add(Panel)
        AcceptButton = btnOK
        ' The grid is filled in the constructor, so Login_StoreID is read when the form is
        ' created. FCheck1=0 keeps only unsettled SaleOutput bills.
        EasyGrid1.Fill(Cnn.GetDataTable("Select FBillID,FBillNo,FDate,FMoney from Bill_SaleOutput_Base Where FBillType='SaleOutput' And FCheck1=0 And FStoreID=@p0 Order By FBillID", Login_StoreID))
    End Sub
End Class
