''' <summary>
''' Day-end settlement: the day's settled sales of the login store by pay type, and their total. The
''' change a sale gave back comes off its cash line, else its first pay type.
''' </summary>
Public Class frmShift
    Inherits Form
    Friend ReadOnly EasyGrid1 As New EasyGrid With {.Dock = DockStyle.Fill}
    Friend ReadOnly Label1 As New Label With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "日终结算"
        Size = New Size(640, 420)
        Controls.Add(EasyGrid1)
        Controls.Add(Label1)
        EasyGrid1.Fill(Cnn.GetDataTable("Select p.FPayType,sum(p.FMoney-case when p.FPayType=(Select min(q.FPayType) from Bill_SaleOutput_Pay q Where q.FBillID=a.FBillID)" &
            " then a.FCurGatherMoney-a.FMoney else 0 end) as FMoney from Bill_SaleOutput_Base a inner join Bill_SaleOutput_Pay p on a.FBillID=p.FBillID" &
            " Where a.FBillType='SaleOutput' And a.FCheck1=1 And a.FDate=current_date And a.FStoreID=@p0 Group By p.FPayType Order By p.FPayType", Login_StoreID))
        Label1.Text = "合计：" & EasyGrid1.Cols("FMoney").Footer1Value
    End Sub
End Class
