''' <summary>
''' Month end: the open month's bills get the period yyyyMM, the month is written to Period, and the
''' open period starts on the first day of the next month.
''' </summary>
Public Class frmSetMonthEnd
    Inherits Form
    ''' <summary>
    ''' This is read once, when the form is built, from the open period's row (FPeriod '000000').
    ''' The label and the closing both use this value, so a change made elsewhere while the form is
    ''' open is not seen.
    ''' </summary>
    Private ReadOnly StartDate As Date = Cnn.GetSingleValue("Select FStartDate from Period Where FPeriod='000000'")

    Public Sub New()
        Text = "月末结账"
        Dim btnOK As New Button With {.Text = "结账", .DialogResult = DialogResult.OK}
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Panel.Controls.AddRange({New Label With {.Text = "结账月份：" & Format(StartDate, "yyyy-MM"), .AutoSize = True}, btnOK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
        Controls.Add(Panel)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            ' This is the first day of the month after the open period's start. A start on the
            ' 15th gives the 1st of the next month, and only bills dated before that day are
            ' closed.
            Dim NextStart As Date = New Date(StartDate.Year, StartDate.Month, 1).AddMonths(1)
            Dim Period As String = Format(StartDate, "yyyyMM")
            Cnn.BeginTrans()
            ' The loop covers every public table with an fperiod column except period itself. Each
            ' such table must also have FDate, or its update fails. Its open bills take the yyyyMM
            ' period.
            For Each R As DataRow In Cnn.GetDataTable("Select table_name from information_schema.columns Where table_schema='public' And column_name='fperiod' And table_name<>'period'").Rows
                Cnn.Execute("Update " & R(0) & " set FPeriod=@p0 Where FPeriod='000000' And FDate<@p1", Period, NextStart)
            Next
            ' The closed period runs from the open start, which need not be the 1st, to the day
            ' before NextStart, the month's last day.
            Cnn.Execute("Insert into Period(FPeriod,FYear,FStartDate,FEndDate)Values(@p0,@p1,@p2,@p3)", Period, StartDate.Year, StartDate, NextStart.AddDays(-1))
            ' Moving the open start forward makes the next run close the following month.
            Cnn.Execute("Update Period set FStartDate=@p0 Where FPeriod='000000'", NextStart)
            Cnn.CommitTrans()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
