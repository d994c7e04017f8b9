''' <summary>After a sale is settled: the amount due, paid and the change.</summary>
Public Class frmPaySettle
    Inherits Form
    ''' <summary>
    ''' The constructor sets no text on these labels.
    ''' </summary>
    Friend ReadOnly Label1 As New Label With {.AutoSize = True}
    Friend ReadOnly Label2 As New Label With {.AutoSize = True}
    Friend ReadOnly Label3 As New Label With {.AutoSize = True}

    Public Sub New()
        Text = "结账"
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        ' The top-down flow stacks the three labels above the button.
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Panel.Controls.AddRange({Label1, Label2, Label3, btnOK})
        Controls.Add(Panel)
        AcceptButton = btnOK
    End Sub
End Class
