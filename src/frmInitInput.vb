''' <summary>
''' Opening stock of a storage by product, colour and size; the stock trigger moves the current
''' stock with it when it is saved.
''' </summary>
Public Class frmInitInput
    Inherits Form
    Friend ReadOnly cboStorage As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "FName", .ValueMember = "FID"}
    Friend ReadOnly EasyGrid1 As New EasyGrid With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "期初数管理"
        Size = New Size(640, 420)
        Dim btnOK As New Button With {.Text = "保存", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        Panel.Controls.AddRange({cboStorage, btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(EasyGrid1)
        Controls.Add(Panel)
        ' The list is bound before the handler is attached, so binding does not trigger a fill;
        ' OnLoad does the first one.
        cboStorage.DataSource = Cnn.GetDataTable("Select FID,FName from Base_Storage Order By FID")
        AddHandler cboStorage.SelectedIndexChanged, Sub() ShowStock()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' The base OnLoad runs first, then the grid is filled for the storage already selected.
        MyBase.OnLoad(e)
        ShowStock()
    End Sub

    Private Sub ShowStock()
        ' The left join keeps every product, colour and size pair even when the storage has no
        ' stock record. The opening number and money are then empty for that pair.
        EasyGrid1.Fill(Cnn.GetDataTable("Select d.FID as FMaterielID,d.FCode,d.FMaterielName,d.FColorID,d.FSizeID,m.FInitNumber,m.FInitMoney from vieProduct_Detail d left join Materiel_Stock m" &
            " on m.FMaterielID=d.FID And m.FColorID=d.FColorID And m.FSizeID=d.FSizeID And m.FStorageID=@p0 Order By d.FCode,d.FColorID,d.FSizeID", CInt(cboStorage.SelectedValue)))
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            ' The storage is read once, so every row is saved against the same storage.
            Dim Storage As Integer = CInt(cboStorage.SelectedValue)
            For i As Integer = 0 To EasyGrid1.Rows.Count - 1
                ' The order of Values matches @p0 to @p5 in both the update and the insert.
                Dim Values() As Object = {EasyGrid1.Item(i, "FInitNumber"), EasyGrid1.Item(i, "FInitMoney"), Storage, EasyGrid1.Item(i, "FMaterielID"), EasyGrid1.Item(i, "FColorID"), EasyGrid1.Item(i, "FSizeID")}
                ' The update goes first, and a new record is inserted only when no record matched
                ' and a value is nonzero. For example, a pair with no record and an opening number
                ' of 5 gets inserted, while a pair with 0 and 0 gets nothing.
                If Cnn.Execute("Update Materiel_Stock set FInitNumber=@p0,FInitMoney=@p1 Where FStorageID=@p2 And FMaterielID=@p3 And FColorID=@p4 And FSizeID=@p5", Values) = 0 AndAlso (Values(0) <> 0 OrElse Values(1) <> 0) Then
                    Cnn.Execute("Insert into Materiel_Stock(FInitNumber,FInitMoney,FStorageID,FMaterielID,FColorID,FSizeID)Values(@p0,@p1,@p2,@p3,@p4,@p5)", Values)
                End If
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
