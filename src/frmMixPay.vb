''' <summary>A sale paid in several ways: an amount for each pay type; OK puts them into PayGrid.</summary>
Public Class frmMixPay
    Inherits Form
    ''' <summary>
    ''' On OK this grid's rows are all replaced.
    ''' </summary>
    Public PayGrid As EasyGrid
    ''' <summary>The pay types, "1:现金;2:银行卡;…".</summary>
    Public PayType As String
    ''' <summary>
    ''' This is shown only in the label and is not checked against the entered amounts.
    ''' </summary>
    Public SaleMoney As Double
    Friend ReadOnly EasyGrid1 As New EasyGrid With {.Dock = DockStyle.Fill}
    Private ReadOnly Label1 As New Label With {.Dock = DockStyle.Top}

    Public Sub New()
        Text = "混合支付"
        Size = New Size(640, 420)
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        Panel.Controls.AddRange({btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(EasyGrid1)
        Controls.Add(Label1)
        Controls.Add(Panel)
        AcceptButton = btnOK
        For Each Field As String In {"FPayType", "FName", "FMoney"}
            EasyGrid1.Cols.Add().FieldName = Field
        Next
        ' The footer sum shows the total entered across all pay types.
        EasyGrid1.Cols("FMoney").Footer1 = "sum"
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Label1.Text = "应收：" & SaleMoney
        ' Entries without ':' are skipped, so a trailing ';' adds no row. For "1:现金;2:银行卡" this
        ' gives two rows, with FPayType 1 and 2 and the names 现金 and 银行卡.
        For Each Entry As String In Split(PayType, ";")
            If Entry.Contains(":") Then
                Dim Row As EasyGrid.RowCollection.Row = EasyGrid1.Rows.Add()
                ' The code before ':' must be an integer for CInt.
                Row("FPayType") = CInt(Split(Entry, ":")(0))
                Row("FName") = Split(Entry, ":")(1)
                Row("FMoney") = 0
            End If
        Next
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            ' Deleting all rows first makes the entered amounts replace any earlier mix. Cancel
            ' leaves PayGrid untouched.
            PayGrid.Rows.DeleteAll()
            For i As Integer = 0 To EasyGrid1.Rows.Count - 1
                ' Blank or zero amounts are left out, but negative amounts pass. Only the pay type
                ' and money are copied, not the name.
                If Val(EasyGrid1.Item(i, "FMoney") & "") <> 0 Then
                    Dim Row As EasyGrid.RowCollection.Row = PayGrid.Rows.Add()
                    Row("FPayType") = EasyGrid1.Item(i, "FPayType")
                    Row("FMoney") = EasyGrid1.Item(i, "FMoney")
                End If
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
