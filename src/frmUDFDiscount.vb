''' <summary>A discount typed by hand: a rate in per cent, or the total wanted.</summary>
Public Class frmUDFDiscount
    Inherits Form
    ''' <summary>
    ''' Rate mode is chosen at start. Both radio buttons sit in one panel, so checking one clears
    ''' the other.
    ''' </summary>
    Friend ReadOnly RadioButton1 As New RadioButton With {.Text = "折扣率(%)", .Checked = True}
    Friend ReadOnly TextBox1 As New TextBox
    Friend ReadOnly RadioButton2 As New RadioButton With {.Text = "折后金额"}
    Friend ReadOnly TextBox2 As New TextBox

    Public Sub New()
        Text = "折扣"
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        ' The top-down order puts each text box under its own radio button.
        Panel.Controls.AddRange({RadioButton1, TextBox1, RadioButton2, TextBox2, btnOK, btnCancel})
        Controls.Add(Panel)
        ' Enter presses OK and Esc presses Cancel. The form does nothing with the typed text
        ' itself; its Friend fields leave that to its user.
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub
End Class
