''' <summary>Asks the date a transfer is received.</summary>
Public Class frmGetReceiveDate
    Inherits Form
    ''' <summary>
    ''' This is the nested DateEdit, so code that uses this field sees its Object-typed Value.
    ''' </summary>
    Friend ReadOnly C1DateEdit1 As New DateEdit

    Public Sub New()
        Text = "收货日期"
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        Panel.Controls.AddRange({C1DateEdit1, btnOK, btnCancel})
        Controls.Add(Panel)
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>A date picker that takes an empty value and then shows today.</summary>
    Friend Class DateEdit
        Inherits DateTimePicker

        ''' <summary>
        ''' Shadows hides the base property only when accessed through a DateEdit reference. Through
        ''' a DateTimePicker reference the base Date property is used.
        ''' </summary>
        Public Shadows Property Value As Object
            Get
                Return MyBase.Value
            End Get
            Set(ByVal value As Object)
                ' Any value that IsDate rejects, such as Nothing or DBNull, becomes today's date,
                ' and a date string is converted by CDate.
                MyBase.Value = If(IsDate(value), CDate(value), Today)
            End Set
        End Property
    End Class
End Class
