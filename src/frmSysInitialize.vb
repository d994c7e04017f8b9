''' <summary>System initialisation: after a Yes, the bills and the stock are cleared; base data stays.</summary>
Public Class frmSysInitialize
    Inherits Form

    Public Sub New()
        Text = "系统初始化"
        Dim btnOK As New Button With {.Text = "初始化", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Panel.Controls.AddRange({New Label With {.Text = "清除所有单据和库存数据，基础资料保留。", .AutoSize = True}, btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(Panel)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            ' The OK button alone clears nothing; the data is cleared only after this second Yes.
            If MsgBox("确定清除所有单据和库存数据？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.Yes Then
                ' The escaped underscore matches a literal "_" (backslash is PostgreSQL's default
                ' LIKE escape). The match covers every public base table named bill_… or starting
                ' with materiel_stock, including materiel_stock_check; views are left out.
                For Each R As DataRow In Cnn.GetDataTable("Select table_name from information_schema.tables Where table_schema='public' And table_type='BASE TABLE' And (table_name like 'bill\_%' Or table_name like 'materiel\_stock%')").Rows
                    Cnn.Execute("Delete from " & R(0))
                Next
            Else
                ' The form still closes, but it reports Cancel to whoever opened it.
                DialogResult = DialogResult.Cancel
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
