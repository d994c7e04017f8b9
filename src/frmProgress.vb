''' <summary>Shows how far a long run has come.</summary>
Public Class frmProgress
    Inherits Form
    Friend ReadOnly Label1 As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}

    Public Sub New()
        Text = "请稍候"
        Width = 420
        Height = 100
        Controls.Add(Label1)
    End Sub
End Class
