''' <summary>A store's sale and batch prices by product; a changed price is saved as today's price.</summary>
Public Class frmStorePriceMgr
    Inherits Form
    Friend ReadOnly cboStore As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "FName", .ValueMember = "FID"}
    Friend ReadOnly EasyGrid1 As New EasyGrid With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' These are the prices as read from the database. The grid gets a copy, so edits in the grid
    ''' leave this table untouched for the comparison at save. Row i here pairs with grid row i, so
    ''' the grid rows must stay in loaded order.
    ''' </summary>
    Private Loaded As DataTable

    Public Sub New()
        Text = "门店价格管理"
        Size = New Size(640, 420)
        Dim btnOK As New Button With {.Text = "保存", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        Panel.Controls.AddRange({cboStore, btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(EasyGrid1)
        Controls.Add(Panel)
        cboStore.DataSource = Cnn.GetDataTable("Select FID,FName from Base_Store Order By FID")
        ' Picking another store reloads the grid and replaces Loaded, so unsaved edits for the old
        ' store are dropped.
        AddHandler cboStore.SelectedIndexChanged, Sub() ShowPrices()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ShowPrices()
    End Sub

    Private Sub ShowPrices()
        ' The {0} placeholder is both the price column and its alias. The subquery takes that
        ' price from the product's newest-dated row for the store, or NULL when the store has no
        ' price row for it.
        Dim Latest As String = "(Select p.{0} from Product_Price p Where p.FMaterielID=m.FID And p.FStoreID=@p0 Order By p.FDate desc limit 1) as {0}"
        ' The store ID goes in as @p0, and both subqueries use it.
        Loaded = Cnn.GetDataTable("Select m.FID as FMaterielID,m.FCode,m.FName," & String.Format(Latest, "FSalePrice") & "," & String.Format(Latest, "FBatchPrice") & " from Base_Materiel m Order By m.FCode", CInt(cboStore.SelectedValue))
        EasyGrid1.Fill(Loaded.Copy)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            Dim Store As Integer = CInt(cboStore.SelectedValue)
            For i As Integer = 0 To EasyGrid1.Rows.Count - 1
                ' The order matches @p0 to @p3 of the statements below: product, store, sale
                ' price, batch price. Index 2 and index 3 are the prices compared next.
                Dim Values() As Object = {EasyGrid1.Item(i, "FMaterielID"), Store, EasyGrid1.Item(i, "FSalePrice"), EasyGrid1.Item(i, "FBatchPrice")}
                Dim Changed As Boolean = False
                For j As Integer = 2 To 3
                    ' A price left as it was keeps its value, an empty one too.
                    Dim Shown As Object = Loaded.Rows(i)(If(j = 2, "FSalePrice", "FBatchPrice"))
                    ' The values are compared as numbers. A shown 12.5 against a typed "12.50"
                    ' counts as unchanged and keeps 12.5. An empty cell against NULL gives 0 = 0,
                    ' and so does a typed 0 where none was shown.
                    If Val(Values(j) & "") = Val(Shown & "") Then Values(j) = Shown Else Changed = True
                Next
                ' Only rows with a changed price are written. The other price in that row goes in
                ' with its shown value, so the new row carries both prices.
                If Changed Then
                    ' Today's row is removed first, so saving twice in one day leaves one row per
                    ' product and store. Rows from earlier dates stay, and the newest one is what
                    ' ShowPrices reads.
                    Cnn.Execute("Delete from Product_Price Where FMaterielID=@p0 And FStoreID=@p1 And FDate=current_date", Values)
                    Cnn.Execute("Insert into Product_Price(FMaterielID,FStoreID,FDate,FSalePrice,FBatchPrice)Values(@p0,@p1,current_date,@p2,@p3)", Values)
                End If
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
