' Runs the till screen's actions on a sale bill: settling payment, clearing the bill, saving it
' for later and reopening a saved one. Settlement runs inside one database transaction. It checks
' the tendered amount, debits a member's stored-value balance for pay type 3 and sets up the pay
' grid, then saves the bill. It then creates, rebuilds or deletes a linked gathering bill from the
' pay-type 1 and 2 total, marks the sale checked and commits. Every action that succeeds ends by
' starting a new blank bill.
Imports System.Math
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Easy.Win
Imports Easy.Win.DB
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyPrint
Imports Easy.Win.EasyUser

Partial Module ModProc
    ''' <summary>
    ''' Returns before opening a transaction when the tendered amount is zero or when the user
    ''' declines a mismatch with the due amount FMoney. Every later early return rolls back first.
    ''' </summary>
    Private Sub AccountSale(ByVal dw As BillDataWindow)
        Dim curValue As Double = dw.BaseItemValue("FCurGatherMoney")
        If curValue = 0 Then
            MsgBox("请输入支付金额！", MsgBoxStyle.Exclamation, "提示")
            dw.BaseItemEditor("FCurGatherMoney").Focus()
            Return
        End If
        Dim ysValue As Double = dw.BaseItemValue("FMoney")
        If curValue <> ysValue Then
            If MsgBox("支付金额不等于交易金额！是否确定？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.No Then
                dw.BaseItemEditor("FCurGatherMoney").Focus()
                Return
            End If
        End If

        ' The transaction is opened before any balance update, so a failed or throwing save also
        ' undoes the stored-value debit.
        Cnn.BeginTrans()
        Try
            Dim EG As EasyGrid = dw.Grid("Bill_SaleOutput_Pay")
            Dim PayType As Int16 = dw.BaseItemValue("FGatherType")
            ' A positive pay type means one payment method: after the card checks, the pay grid is
            ' cleared and refilled with a single row carrying the tendered amount.
            If PayType > 0 Then
                If PayType = 3 Then '储值卡
                    Dim FMemberID As Int32 = dw.BaseItemValue("FMemberID")
                    If FMemberID = 0 Then
                        Cnn.RollbackTrans()
                        MsgBox("您如果使用储值卡付账，请输入会员信息！", MsgBoxStyle.Exclamation, "提示")
                        dw.BaseItemEditor("FMemberID").Focus()
                        Return
                    End If
                    ' For a single card payment the balance is checked against the tendered
                    ' amount, not the due amount. For example, tendering 120 on a 100 sale needs
                    ' at least 120 on the card.
                    If dw.BaseItemValue("FMemberLessMoney") < curValue Then
                        Cnn.RollbackTrans()
                        MsgBox("储值卡余额不足！", MsgBoxStyle.Exclamation, "提示")
                        Return
                    End If
                    Cnn.Execute("Update Base_Member set FLessMoney=FLessMoney-" & curValue & " Where FID=" & FMemberID)
                End If

                EG.Rows.DeleteAll()
                With EG.Rows.Add
                    .Item("FPayType") = PayType
                    .Item("FMoney") = curValue
                End With
            Else
                'PayType = 0 则是多种支付方式
                Dim row As Int32 = EG.FindRow(3, 0, "FPayType", False, True, True)
                ' A negative result means the grid has no stored-value row. Otherwise only the one
                ' row found is checked against the balance and debited.
                If row >= 0 Then
                    Dim FMemberID As Int32 = dw.BaseItemValue("FMemberID")
                    If FMemberID = 0 Then
                        Cnn.RollbackTrans()
                        MsgBox("您如果使用储值卡付账，请输入会员信息！", MsgBoxStyle.Exclamation, "提示")
                        dw.BaseItemEditor("FMemberID").Focus()
                        Return
                    End If
                    If dw.BaseItemValue("FMemberLessMoney") < EG.Item(row, "FMoney") Then
                        Cnn.RollbackTrans()
                        MsgBox("储值卡余额不足！", MsgBoxStyle.Exclamation, "提示")
                        Return
                    End If
                    Cnn.Execute("Update Base_Member set FLessMoney=FLessMoney-" & EG.Item(row, "FMoney") & " Where FID=" & FMemberID)
                End If
            End If
            If dw.Save Then
                Dim FGatherBillID As Int32 = dw.BaseItemValue("FGatherBillID")
                ' Only pay types 1 and 2 of the saved bill are summed, so stored-value payments
                ' never reach the gathering bill. A total of zero or less leads to the delete
                ' branch below.
                Dim FYsTotalMoney As Double = Cnn.GetSingleValue("Select sum(FMoney) from Bill_SaleOutput_Pay Where FBillID=" & dw.CurBillID & " And FPayType In (1,2)")
                If FYsTotalMoney > 0 Then
                    Dim BillNo As String
                    ' With no linked gathering bill, a new key and bill number are allocated.
                    ' Otherwise the existing id and number are reused, and the old base and detail
                    ' rows are deleted so that the insert recreates the bill.
                    If FGatherBillID = 0 Then
                        FGatherBillID = EasyUser.GetDBKey("Bill_SaleGather_Base", "FBillID", DBKeyDataType.Int32, "自动", "", "", False, True, DBKeyAddOrEdit.Add, "", "", "", "此代码已使用！")
                        BillNo = EasyUser.GetBillNo("SaleGather", "自动", "", False, True, DBKeyAddOrEdit.Add, "", "", "此单号已使用！")
                    Else
                        BillNo = Cnn.GetSingleValue("Select FBillNo from Bill_SaleGather_Base Where FBillID=" & FGatherBillID)
                        Cnn.Execute("Delete from Bill_SaleGather_Base Where FBillID=" & FGatherBillID)
                        Cnn.Execute("Delete from Bill_SaleGather_Detail Where FBillID=" & FGatherBillID)
                    End If
                    Dim sql As String = "Insert into Bill_SaleGather_Base(FBillID,FBillNo,FBillType,FDate,FStoreID,FClientID,FAccountID," & _
                        "FMoney,FMaker,FMakeDate,FDisabled,FCheck1,FChecker1,FCheckDate1,FComment,FSaleBillID)" & _
                        "Values(" & FGatherBillID & ",'" & Replace(BillNo, "'", "''") & "','SaleGather','" & dw.BaseItemValue("FDate") & "'," & dw.BaseItemValue("FStoreID") & "," & _
                        "" & "0," & dw.BaseItemValue("FAccountID") & "," & _
                        "" & FYsTotalMoney & ",'" & Replace(EasyUser.GetLoginUserRealName(), "'", "''") & "','" & dw.BaseItemValue("FMakeDate") & "',0,0,'" & Replace(EasyUser.GetLoginUserRealName(), "'", "''") & "','" & Format(EasyUser.GetServerDate(), "yyyy-MM-dd") & "'," & _
                        "" & "'由零售出库单" & Replace(dw.BaseItemValue("FBillNo") & "", "'", "''") & "自动生成的收款单，不能对它修改或删除！'," & dw.CurBillID & ")"
                    Cnn.Execute(sql)
                    ' The gathering bill is inserted with FCheck1 set to 0 and then flagged as
                    ' checked in a separate update.
                    Cnn.Execute("Update Bill_SaleGather_Base set FCheck1=1 Where FBillID=" & FGatherBillID)
                    Cnn.Execute("Update Bill_SaleOutput_Base set FGatherBillID=" & FGatherBillID & " Where FBillID=" & dw.CurBillID)
                ElseIf FGatherBillID > 0 Then
                    '删除这个收款单
                    Cnn.Execute("Delete from Bill_SaleGather_Base Where FBillID=" & FGatherBillID)
                    Cnn.Execute("Delete from Bill_SaleGather_Detail Where FBillID=" & FGatherBillID)
                    ' The sale's link is reset to 0 so it no longer points at the deleted
                    ' gathering bill.
                    Cnn.Execute("Update Bill_SaleOutput_Base set FGatherBillID=0 Where FBillID=" & dw.CurBillID)
                End If
                ' The sale is marked checked whether or not a gathering bill was produced.
                Cnn.Execute("Update Bill_SaleOutput_Base set FCheck1=1 Where FBillID=" & dw.CurBillID)
                If Cnn.TransBegined Then
                    Cnn.CommitTrans()
                End If

                ' The summary dialog appears only after commit, so closing it cannot undo the
                ' settlement.
                Dim frm As New frmPaySettle
                frm.Label1.Text = "应付：" & ysValue
                frm.Label2.Text = "实付：" & curValue
                ' Change is tendered minus due: 120 paid on 100 gives 20. After an accepted
                ' mismatch it can be negative, for example 80 on 100 gives -20.
                frm.Label3.Text = "找零：" & curValue - ysValue
                frm.ShowDialog()
                frm.Dispose()
                frm = Nothing

                dw.AddNew()
            Else
                ' When the save fails, the rollback also restores any stored-value balance debited
                ' above, and the bill stays on screen.
                If Cnn.TransBegined Then
                    Cnn.RollbackTrans()
                End If
            End If
        Catch ex As Exception
            If Cnn.TransBegined Then
                Cnn.RollbackTrans()
            End If
            MsgBox("结账错误，信息：" & ex.Message)
        End Try
    End Sub

    Private Sub ClearSale(ByVal dw As BillDataWindow)
        If MsgBox("确定清除当前信息？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.Yes Then
            dw.Cancel()
            dw.AddNew()
        End If
    End Sub

    Private Sub SaveTemp(ByVal dw As BillDataWindow)
        ' A bill with no detail rows is neither saved nor replaced.
        If dw.Grid("Bill_SaleOutput_Detail").Rows.Count = 0 Then
            Return
        End If
        If dw.Save() Then
            dw.AddNew()
        End If
    End Sub

    Private Sub LoadTemp(ByVal dw As BillDataWindow)
        Dim frm As New frmLoadTemp
        If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The current bill is cancelled first, so unsaved edits are discarded before moving to
            ' the FBillID of the row picked in the dialog and reopening it for editing.
            dw.Cancel()
            dw.MoveToRecord(frm.EasyGrid1.Item(Nothing, "FBillID"))
            dw.Edit()
        End If
        frm.Dispose()
        frm = Nothing
    End Sub


End Module
