''' <summary>About: the program's title and version.</summary>
Public Class frmAbout
    Inherits Form
    Friend ReadOnly Label1 As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Text = "关于"
        ' The title and version come from the assembly attributes through My.Application.Info, and
        ' vbCrLf puts them on two lines.
        Label1.Text = My.Application.Info.Title & vbCrLf & "版本 " & My.Application.Info.Version.ToString
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Controls.Add(Label1)
        Controls.Add(btnOK)
        ' Enter closes the form with OK.
        AcceptButton = btnOK
    End Sub
End Class
