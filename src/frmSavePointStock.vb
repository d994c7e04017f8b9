''' <summary>Copies a storage's stock for counting on a date, replacing an earlier copy of that storage and date.</summary>
Public Class frmSavePointStock
    Inherits Form
    Friend ReadOnly cboStorage As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "FName", .ValueMember = "FID"}
    Friend ReadOnly dtpDate As New DateTimePicker

    Public Sub New()
        Text = "下发盘点库存"
        Dim btnOK As New Button With {.Text = "下发", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Panel.Controls.AddRange({cboStorage, dtpDate, btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(Panel)
        ' SelectedValue is the storage's FID and the text shown is its FName, so the closing code
        ' reads the ID directly.
        cboStorage.DataSource = Cnn.GetDataTable("Select FID,FName from Base_Storage Order By FID")
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            ' Both statements use this one array: @p0 is the storage ID and @p1 is the date with
            ' its time dropped. Copies made at different hours of the same day therefore match on
            ' FDate.
            Dim Values() As Object = {CInt(cboStorage.SelectedValue), dtpDate.Value.Date}
            ' The delete runs before the insert, and both run in one transaction. A second copy
            ' for the same storage and date replaces the earlier rows instead of adding to them.
            ' Every stock line of the storage is copied with its current FStockNumber.
            Cnn.BeginTrans()
            Cnn.Execute("Delete from Materiel_Stock_Check Where FStorageID=@p0 And FDate=@p1", Values)
            Cnn.Execute("Insert into Materiel_Stock_Check(FStorageID,FDate,FMaterielID,FColorID,FSizeID,FStockNumber) Select FStorageID,@p1,FMaterielID,FColorID,FSizeID,FStockNumber from Materiel_Stock Where FStorageID=@p0", Values)
            Cnn.CommitTrans()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
