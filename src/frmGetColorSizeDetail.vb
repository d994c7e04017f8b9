''' <summary>
''' A product's colour and size pairs with barcode and stock in StorageID; OK adds a row to SaleGrid
''' for each pair given a quantity, and is the result only where a row was added.
''' </summary>
Public Class frmGetColorSizeDetail
    Inherits Form
    Public SaleGrid As EasyGrid
    Public ProductID As Integer
    Public StorageID As Integer
    Friend ReadOnly EasyGrid1 As New EasyGrid With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "选择颜色尺码"
        Size = New Size(640, 420)
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        Panel.Controls.AddRange({btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(EasyGrid1)
        Controls.Add(Panel)
        AcceptButton = btnOK
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        EasyGrid1.Fill(Cnn.GetDataTable("Select d.FColorID,c.FName as FColorName,d.FSizeID,s.FName as FSizeName,d.FBarCode," &
            "(Select sum(m.FStockNumber) from Materiel_Stock m Where m.FMaterielID=d.FID And m.FColorID=d.FColorID And m.FSizeID=d.FSizeID And m.FStorageID=@p1) as FStockNumber,0 as FNumber" &
            " from Product_Detail d left join Base_Color c on d.FColorID=c.FID left join Base_Size s on d.FSizeID=s.FID Where d.FID=@p0 Order By c.FCode,s.FCode", ProductID, StorageID))
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            DialogResult = DialogResult.Cancel
            For i As Integer = 0 To EasyGrid1.Rows.Count - 1
                If Val(EasyGrid1.Item(i, "FNumber") & "") > 0 Then
                    ' The product goes in last, so its price and member rate find the colour and size.
                    Dim Row As EasyGrid.RowCollection.Row = SaleGrid.Rows.Add()
                    For Each Field As String In {"FColorID", "FSizeID", "FBarCode", "FNumber"}
                        Row(Field) = EasyGrid1.Item(i, Field)
                    Next
                    Row("FMaterielID") = ProductID
                    DialogResult = DialogResult.OK
                End If
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
