' Checks a bill before it is saved and stops the save by setting e.Cancel when a rule fails or the
' user answers No. A date check runs first for every template: the bill date may not be earlier
' than the FStartDate of period '000000', and a date after the server date needs confirmation.
' e.TemplateID then picks the template's own rules. These cover the payment or receipt account,
' allocation of totals on StockPay and SaleGather, different source and target storages on moves,
' and a database lookup per row for duplicate stock checks.
Imports Easy.Win.EasyBill.EventHandler
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyBill
Partial Module ModProc

#Region "单据内置事件处理过程"
    Private Sub BillEvent_BeforeSave(ByVal sender As Object, ByVal e As BeforeSaveEventArgs) Handles BillEvent.BeforeSave
        Dim MinDate As Date = Cnn.GetSingleValue("Select FStartDate from Period Where FPeriod='000000'")
        If e.DataWindow.BaseItemValue("FDate") < MinDate Then
            MsgBox("日期不能小于本月起始日期{" & MinDate & "}！", MsgBoxStyle.Exclamation, "提示")
            ' The date check never leaves the method, so the template checks below still run after
            ' a cancel and can show more messages.
            e.Cancel = True
        ElseIf e.DataWindow.BaseItemValue("FDate") > EasyUser.GetServerDate() Then
            ' Only a No answer cancels. Yes keeps the future date.
            If MsgBox("日期大于当前日期！是否继续？", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "提示") = MsgBoxResult.No Then
                e.Cancel = True
            End If
        End If
        Dim i As Int32, j As Int32, strBillNo As String, strDate As String, intStorageID As Integer, k As Integer
        Select Case e.TemplateID
            Case "StockInput"
                ' An account is only required when the payment amount is above zero. A zero or
                ' negative amount saves without an account.
                If e.DataWindow.BaseItemValue("FCurPayMoney") > 0 AndAlso e.DataWindow.BaseItemValue("FAccountID") = 0 Then
                    MsgBox("请指定本次付款的帐户！", MsgBoxStyle.Exclamation, "提示")
                    e.Cancel = True
                End If
            Case "BatchSaleOut"
                If e.DataWindow.BaseItemValue("FCurGatherMoney") > 0 AndAlso e.DataWindow.BaseItemValue("FAccountID") = 0 Then
                    MsgBox("请指定本次收款的帐户！", MsgBoxStyle.Exclamation, "提示")
                    e.Cancel = True
                End If
            Case "StockPay"
                ' When FType is 1, the header FTotalMoney is compared with the FMoney column
                ' footer. For example, with a total of 1000 and a footer of 800, any row whose
                ' FLessMoney is above its FMoney cancels the save, because more could still be
                ' allocated. If no row qualifies, the user is asked whether the remaining 200.00
                ' becomes an advance payment.
                If e.DataWindow.BaseItemValue("FType") = 1 Then
                    With e.DataWindow.Grid
                        If e.DataWindow.BaseItemValue("FTotalMoney") > .Cols("FMoney").Footer1Value Then
                            For i = 0 To .Rows.Count - 1
                                If .Item(i, "FLessMoney") > .Item(i, "FMoney") Then
                                    MsgBox("还有多余的可用分摊金额！", MsgBoxStyle.Exclamation, "提示")
                                    e.Cancel = True
                                    Exit Sub
                                End If
                            Next
                            If MsgBox(Format(e.DataWindow.BaseItemValue("FTotalMoney") - .Cols("FMoney").Footer1Value, "#,##0.00") & "元不能分摊到采购入库单上，是否作为预付款？", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "提示") = MsgBoxResult.No Then
                                e.Cancel = True
                                Exit Sub
                            End If
                        ElseIf e.DataWindow.BaseItemValue("FTotalMoney") < .Cols("FMoney").Footer1Value Then
                            MsgBox("可用总额不够分摊！", MsgBoxStyle.Exclamation, "提示")
                            e.Cancel = True
                            Exit Sub
                        End If
                        ' Rows with zero FMoney are removed. After a delete, i steps back so the
                        ' row that moved into index i is checked. The For bound is read only once,
                        ' so the guard skips indexes past the shrunken grid. For example, with 3
                        ' rows and row 0 at zero, the loop still reaches i = 2, but only 2 rows
                        ' remain.
                        For i = 0 To .Rows.Count - 1
                            If i <= .Rows.Count - 1 AndAlso .Item(i, "FMoney") = 0 Then
                                .Rows.Delete(i)
                                i -= 1
                            End If
                        Next
                    End With
                Else
                    ' For any other FType, FMoney is forced negative: both 500 and -500 become
                    ' -500.
                    e.DataWindow.BaseItemValue("FMoney") = Math.Abs(e.DataWindow.BaseItemValue("FMoney")) * -1
                End If
            ' Same logic as StockPay, using j, with the leftover offered as an advance receipt
            ' against sale-out bills.
            Case "SaleGather"
                If e.DataWindow.BaseItemValue("FType") = 1 Then
                    With e.DataWindow.Grid
                        If e.DataWindow.BaseItemValue("FTotalMoney") > .Cols("FMoney").Footer1Value Then
                            For j = 0 To .Rows.Count - 1
                                If .Item(j, "FLessMoney") > .Item(j, "FMoney") Then
                                    MsgBox("还有多余的可用分摊金额！", MsgBoxStyle.Exclamation, "提示")
                                    e.Cancel = True
                                    Exit Sub
                                End If
                            Next
                            If MsgBox(Format(e.DataWindow.BaseItemValue("FTotalMoney") - .Cols("FMoney").Footer1Value, "#,##0.00") & "元不能分摊到销售出库单上，是否作为预收款？", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "提示") = MsgBoxResult.No Then
                                e.Cancel = True
                                Exit Sub
                            End If
                        ElseIf e.DataWindow.BaseItemValue("FTotalMoney") < .Cols("FMoney").Footer1Value Then
                            MsgBox("可用总额不够分摊！", MsgBoxStyle.Exclamation, "提示")
                            e.Cancel = True
                            Exit Sub
                        End If
                        For j = 0 To .Rows.Count - 1
                            If j <= .Rows.Count - 1 AndAlso .Item(j, "FMoney") = 0 Then
                                .Rows.Delete(j)
                                j -= 1
                            End If
                        Next
                    End With
                Else
                    e.DataWindow.BaseItemValue("FMoney") = Math.Abs(e.DataWindow.BaseItemValue("FMoney")) * -1
                End If
            Case "MoveBill"
                ' MoveBill and MoveInInform share this rule: the out and in storage IDs must
                ' differ.
                If e.DataWindow.BaseItemValue("FStorageOutID") = e.DataWindow.BaseItemValue("FStorageInID") Then
                    MsgBox("调入调出仓库不能相同！", MsgBoxStyle.Exclamation)
                    e.Cancel = True
                End If
            Case "MoveInInform"
                If e.DataWindow.BaseItemValue("FStorageOutID") = e.DataWindow.BaseItemValue("FStorageInID") Then
                    MsgBox("调入调出仓库不能相同！", MsgBoxStyle.Exclamation)
                    e.Cancel = True
                End If
            Case "CheckBill"
                intStorageID = e.DataWindow.BaseItemValue("FStorageID")
                ' The date is formatted as yyyy-MM-dd so it can be compared as a string inside the
                ' SQL below.
                strDate = Format(e.DataWindow.BaseItemValue("FDate"), "yyyy-MM-dd")
                With e.DataWindow.Grid("Bill_StorageCheck_DetailSum")
                    For k = 0 To .Rows.Count - 1
                        ' For each detail row, the query looks for a different stock-check bill
                        ' (CurBillID excluded) with the same storage, date and materiel. The
                        ' values are joined straight into the SQL text, and an empty result means
                        ' no such bill exists.
                        strBillNo = Cnn.GetSingleValue("Select a.FBillNo from Bill_StorageCheck_Base a inner join Bill_StorageCheck_DetailSum b on a.FBillID=b.FBillID Where a.FBillID<>" & e.DataWindow.CurBillID & " And a.FStorageID=" & intStorageID & " And FDate='" & strDate & "' And b.FMaterielID=" & .Item(k, "FMaterielID"))
                        If strBillNo <> "" Then
                            ' The grid scrolls to the matching row first. DefaultButton2 makes No
                            ' the default. No cancels the save, and Yes moves on to check the next
                            ' row.
                            .ScrollToRow(k)
                            If MsgBox("盘点单【" & strBillNo & "】已经存在款号【" & .Item(k, "FMaterielCode") & "】的盘点数据！是否忽略？", MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, "提示") = MsgBoxResult.No Then
                                e.Cancel = True
                                Exit Sub
                            End If
                        End If
                    Next
                End With
        End Select
    End Sub
#End Region

End Module
