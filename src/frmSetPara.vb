''' <summary>The open period's first day and the public settings on negative stock.</summary>
Public Class frmSetPara
    Inherits Form
    Friend ReadOnly dtpStartDate As New DateTimePicker
    Friend ReadOnly chkAllow负库存 As New CheckBox With {.Text = "允许负库存", .AutoSize = True}
    Friend ReadOnly chkPromptFor负库存 As New CheckBox With {.Text = "负库存时提示", .AutoSize = True}

    Public Sub New()
        Text = "期间及参数设置"
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Panel.Controls.AddRange({New Label With {.Text = "本期起始日期"}, dtpStartDate, chkAllow负库存, chkPromptFor负库存, btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(Panel)
        ' This is the same open-period start that month end reads. Changing it here shifts which
        ' month the next close covers and which bills it stamps.
        dtpStartDate.Value = Cnn.GetSingleValue("Select FStartDate from Period Where FPeriod='000000'")
        ' Negative stock is allowed unless "0" has been saved. The prompt is off unless "1" has
        ' been saved.
        chkAllow负库存.Checked = EasyUser.ReadPublicValue("Allow负库存", "1") = "1"
        chkPromptFor负库存.Checked = EasyUser.ReadPublicValue("PromptFor负库存", Nothing) = "1"
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            ' Only the date part is stored, matching the FDate comparisons that month end makes
            ' against the next period's start.
            Cnn.Execute("Update Period set FStartDate=@p0 Where FPeriod='000000'", dtpStartDate.Value.Date)
            ' Both settings are written as "1" or "0", so the "1" tests that load them read back
            ' what was saved.
            EasyUser.SavePublicValue("Allow负库存", If(chkAllow负库存.Checked, "1", "0"))
            EasyUser.SavePublicValue("PromptFor负库存", If(chkPromptFor负库存.Checked, "1", "0"))
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
