Imports Easy.Win.MainMenu
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyBill
Imports Easy.Win.EasyBill.EventHandler
Imports Easy.Win.EasyUser

Partial Module ModProc

    '** ----------单据事件处理代码开始------------>>

    Private Sub BillEvent_AfterCheck1(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CancelEventArgs) Handles BillEvent.AfterCheck1
        ' After approval, three templates each build a linked bill: StockInput builds a StockPay
        ' bill, BatchSaleOut builds a SaleGather bill, and CheckBill builds a LossBill. Any other
        ' template does nothing here.
        Select Case e.TemplateID
            Case "StockInput"
                '** 自动生成付款单
                Dim FPayBillID As Integer
                Dim FBillNo, sSql As String
                Dim Err As Exception

                ' Zero means no pay bill is linked yet. A positive value is the pay bill made at
                ' an earlier approval.
                FPayBillID = CInt(e.DataWindow.BaseItemValue("FPayBillID"))
                ' Only a non-zero current payment yields a pay bill. A zero payment takes the Else
                ' branch, which removes any pay bill already linked.
                If e.DataWindow.BaseItemValue("FCurPayMoney") <> 0 Then
                    Try
                        ' A new pay bill gets a fresh key and number. An existing one keeps its ID
                        ' and number, has its header and detail deleted, and is then re-inserted.
                        ' Re-approving therefore rewrites the same pay bill.
                        If FPayBillID = 0 Then
                            FPayBillID = CInt(EasyUser.GetDBKey("Bill_StockPay_Base", "FBillID"))
                            FBillNo = EasyUser.GetBillNo("StockPay")
                        Else
                            FBillNo = CStr(Cnn.GetSingleValue("Select FBillNo from Bill_StockPay_Base Where FBillID=" & FPayBillID))
                            Cnn.Execute("Delete from Bill_StockPay_Base Where FBillID=" & FPayBillID)
                            Cnn.Execute("Delete from Bill_StockPay_Detail Where FBillID=" & FPayBillID)
                        End If

                        ' The arguments fill @p0 to @p11 in order. @p7, the logged-in user's real
                        ' name, is used twice, so the maker is also stored as FChecker1. FMakeDate
                        ' comes from the bill and FCheckDate1 from the server date. FStockBillID
                        ' points back to the input bill.
                        sSql = "Insert into Bill_StockPay_Base" & _
                               "(FBillID,FBillNo,FBillType,FDate,FStoreID,FProviderID,FAccountID,FMoney,FMaker," & _
                               "FMakeDate,FDisabled,FCheck1,FChecker1,FCheckDate1,FComment,FStockBillID)" & _
                               "Values(@p0,@p1,'StockPay',@p2,@p3,@p4,@p5,@p6,@p7,@p8,0,0,@p7,@p9,@p10,@p11)"
                        Cnn.Execute(sSql, FPayBillID, FBillNo, e.DataWindow.BaseItemValue("FDate"), _
                               e.DataWindow.BaseItemValue("FStoreID"), e.DataWindow.BaseItemValue("FProviderID"), _
                               e.DataWindow.BaseItemValue("FAccountID"), e.DataWindow.BaseItemValue("FCurPayMoney"), _
                               EasyUser.GetLoginUserRealName, e.DataWindow.BaseItemValue("FMakeDate"), EasyUser.GetServerDate, _
                               "由加工入库单" & e.DataWindow.BaseItemValue("FBillNo") & "自动生成的付款单，不能对它修改或删除！", e.BillID)

                        ' Writes a single detail row with FOrder 1. FInputMoney and FLessMoney
                        ' both take the bill's FMoney, FPayMoney is 0, and FMoney is the current
                        ' payment. For example, a 1000 bill paid 600 gives
                        ' (ID,1,BillID,1000,0,1000,600).
                        sSql = "Insert into Bill_StockPay_Detail" & _
                               "(FBillID,FOrder,FStockInputBillID,FInputMoney,FPayMoney,FLessMoney,FMoney)" & _
                               "values(" & FPayBillID & ",1," & e.BillID & "," & _
                               e.DataWindow.BaseItemValue("FMoney") & "," & _
                               "0," & e.DataWindow.BaseItemValue("FMoney") & "," & _
                               e.DataWindow.BaseItemValue("FCurPayMoney") & ")"
                        ' Afterwards the input bill's FPayBillID is set to this ID, so the next
                        ' approval takes the rewrite path and the Else branch can find the pay
                        ' bill to delete.
                        Cnn.Execute(sSql)

                        '更新入库单的付款单头表ID
                        Cnn.Execute("Update Bill_StockInput_Base set FPayBillID=" & FPayBillID & _
                                    " Where FBillID=" & e.BillID)
                    Catch Err
                        ' Any failure in the steps above marks the event cancelled and calls
                        ' Cnn.RollbackTrans. The message box is skipped during batch processing,
                        ' so a batch run is not stopped by a dialog.
                        e.Cancel = True
                        Cnn.RollbackTrans()
                        If EasyBill.BatchProcessing = False Then
                            MsgBox("自动生成付款单时出错，信息：" & Err.Message, MsgBoxStyle.Exclamation)
                        End If
                    End Try
                Else
                    ' With no payment but a linked pay bill, both tables are cleared and the link
                    ' is reset to 0. A later non-zero payment then creates a pay bill with a new
                    ' key and number.
                    If FPayBillID > 0 Then
                        Cnn.Execute("Delete from Bill_StockPay_Base Where FBillID=" & FPayBillID)
                        Cnn.Execute("Delete from Bill_StockPay_Detail Where FBillID=" & FPayBillID)
                        Cnn.Execute("Update Bill_StockInput_Base set FPayBillID=0 Where FBillID=" & e.BillID)
                    End If
                End If
            ' Mirrors StockInput on the sales side. FCurGatherMoney drives the SaleGather bill,
            ' FClientID replaces FProviderID, and the link is written to FGatherBillID in
            ' Bill_SaleOutput_Base.
            Case "BatchSaleOut"
                '** 自动生成收款单
                Dim FGatherBillID As Integer
                Dim FBillNo, sSql As String
                Dim Err As Exception

                FGatherBillID = CInt(e.DataWindow.BaseItemValue("FGatherBillID"))
                If e.DataWindow.BaseItemValue("FCurGatherMoney") <> 0 Then
                    Try
                        If FGatherBillID = 0 Then
                            ' New gather bills take a fresh key and number. Existing ones keep
                            ' both and are deleted before being re-inserted below.
                            FGatherBillID = CInt(EasyUser.GetDBKey("Bill_SaleGather_Base", "FBillID"))
                            FBillNo = EasyUser.GetBillNo("SaleGather")
                        Else
                            FBillNo = CStr(Cnn.GetSingleValue("Select FBillNo from Bill_SaleGather_Base Where FBillID=" & FGatherBillID))
                            Cnn.Execute("Delete from Bill_SaleGather_Base Where FBillID=" & FGatherBillID)
                            Cnn.Execute("Delete from Bill_SaleGather_Detail Where FBillID=" & FGatherBillID)
                        End If

                        sSql = "Insert into Bill_SaleGather_Base" & _
                               "(FBillID,FBillNo,FBillType,FDate,FStoreID,FClientID,FAccountID,FMoney,FMaker," & _
                               "FMakeDate,FDisabled,FCheck1,FChecker1,FCheckDate1,FComment,FSaleBillID)" & _
                               "Values(@p0,@p1,'SaleGather',@p2,@p3,@p4,@p5,@p6,@p7,@p8,0,0,@p7,@p9,@p10,@p11)"
                        ' As with the pay bill, @p7 serves as both maker and first checker, @p9 is
                        ' the server date, and FSaleBillID holds this bill's ID.
                        Cnn.Execute(sSql, FGatherBillID, FBillNo, e.DataWindow.BaseItemValue("FDate"), _
                               e.DataWindow.BaseItemValue("FStoreID"), e.DataWindow.BaseItemValue("FClientID"), _
                               e.DataWindow.BaseItemValue("FAccountID"), e.DataWindow.BaseItemValue("FCurGatherMoney"), _
                               EasyUser.GetLoginUserRealName, e.DataWindow.BaseItemValue("FMakeDate"), EasyUser.GetServerDate, _
                               "由销售出库单" & e.DataWindow.BaseItemValue("FBillNo") & "自动生成的收款单，不能对它修改或删除！", e.BillID)

                        ' A single detail row again: FSaleMoney and FLessMoney are the bill's
                        ' FMoney, FGatherMoney is 0, and FMoney is the amount gathered now.
                        sSql = "Insert into Bill_SaleGather_Detail" & _
                               "(FBillID,FOrder,FSaleOutBillID,FSaleMoney,FGatherMoney,FLessMoney,FMoney)" & _
                               "values(" & FGatherBillID & ",1," & e.BillID & "," & _
                               e.DataWindow.BaseItemValue("FMoney") & "," & _
                               "0," & e.DataWindow.BaseItemValue("FMoney") & "," & _
                               e.DataWindow.BaseItemValue("FCurGatherMoney") & ")"
                        Cnn.Execute(sSql)

                        '更新出库单的收款单头表ID
                        Cnn.Execute("Update Bill_SaleOutput_Base set FGatherBillID=" & FGatherBillID & _
                                    " Where FBillID=" & e.BillID)
                    Catch Err
                        ' Same failure handling as above: the event is cancelled, RollbackTrans is
                        ' called, and a message appears only outside batch processing.
                        e.Cancel = True
                        Cnn.RollbackTrans()
                        If EasyBill.BatchProcessing = False Then
                            MsgBox("自动生成收款单时出错，信息：" & Err.Message, MsgBoxStyle.Exclamation)
                        End If
                    End Try
                Else
                    ' With no amount gathered, any linked gather bill is deleted and FGatherBillID
                    ' is reset to 0.
                    If FGatherBillID > 0 Then
                        Cnn.Execute("Delete from Bill_SaleGather_Base Where FBillID=" & FGatherBillID)
                        Cnn.Execute("Delete from Bill_SaleGather_Detail Where FBillID=" & FGatherBillID)
                        Cnn.Execute("Update Bill_SaleOutput_Base set FGatherBillID=0 Where FBillID=" & e.BillID)
                    End If
                End If
            ' Unlike the two cases above, the loss bill is built on every approval, with no amount
            ' condition and no branch that deletes it.
            Case "CheckBill"
                '** 自动生成损溢单
                Dim FLossBillID As Integer
                Dim FBillNo, sSql As String
                Dim i As Integer
                Dim Grid As Easy.Win.EasyGrid
                Dim Err As Exception

                ' Zero means no loss bill is linked yet. Otherwise the existing loss bill is
                ' cleared and rebuilt under its own ID and number.
                FLossBillID = CInt(e.DataWindow.BaseItemValue("FLossBillID"))
                Try
                    If FLossBillID = 0 Then
                        FLossBillID = CInt(EasyUser.GetDBKey("Bill_Loss_Base", "FBillID"))
                        FBillNo = EasyUser.GetBillNo("LossBill")
                    Else
                        FBillNo = CStr(Cnn.GetSingleValue("Select FBillNo from Bill_Loss_Base Where FBillID=" & FLossBillID))
                        Cnn.Execute("Delete from Bill_Loss_Base Where FBillID=" & FLossBillID)
                        Cnn.Execute("Delete from Bill_Loss_Detail Where FBillID=" & FLossBillID)
                    End If

                    ' Here @p5 is both maker and first checker, @p6 is the bill's make date, @p7
                    ' the server date, and the note goes into FRemark.
                    sSql = "Insert into Bill_Loss_Base" & _
                           "(FBillID,FBillNo,FBillType,FDate,FStoreID,FStorageID,FMaker," & _
                           "FMakeDate,FDisabled,FCheck1,FChecker1,FCheckDate1,FRemark,FCheckBillID)" & _
                           "Values(@p0,@p1,'LossBill',@p2,@p3,@p4,@p5,@p6,0,0,@p5,@p7,@p8,@p9)"
                    Cnn.Execute(sSql, FLossBillID, FBillNo, e.DataWindow.BaseItemValue("FDate"), _
                           e.DataWindow.BaseItemValue("FStoreID"), e.DataWindow.BaseItemValue("FStorageID"), _
                           EasyUser.GetLoginUserRealName, e.DataWindow.BaseItemValue("FMakeDate"), EasyUser.GetServerDate, _
                           "由盘点单" & e.DataWindow.BaseItemValue("FBillNo") & "自动生成的损溢单，不能对它修改或删除！", e.BillID)

                    ' Only grid rows with a non-zero margin number or margin money become loss
                    ' lines. FOrder is the grid index plus 1, so skipped rows leave gaps. For
                    ' example, margins on rows 0 and 2 give orders 1 and 3.
                    Grid = e.DataWindow.Grid("Bill_StorageCheck_Detail")
                    For i = 0 To Grid.Rows.Count - 1
                        If Grid.Item(i, "FMarginNumber") <> 0 Or Grid.Item(i, "FMarginMoney") <> 0 Then
                            sSql = "Insert into Bill_Loss_Detail(FBillID,FOrder,FMaterielID,FColorID,FSizeID,FNumber,FPrice,FMoney)" & _
                                   "values(" & FLossBillID & "," & i + 1 & "," & Grid.Item(i, "FMaterielID") & "," & _
                                   Grid.Item(i, "FColorID") & "," & Grid.Item(i, "FSizeID") & "," & _
                                   Grid.Item(i, "FMarginNumber") & "," & Grid.Item(i, "FPrice") & "," & _
                                   Grid.Item(i, "FMarginMoney") & ")"
                            Cnn.Execute(sSql)
                        End If
                    Next
                    Grid = Nothing

                    '更新盘点单的损溢单头表ID
                    Cnn.Execute("Update Bill_StorageCheck_Base set FLossBillID=" & FLossBillID & _
                                " Where FBillID=" & e.BillID)
                Catch Err
                    ' Any failure cancels the event, calls RollbackTrans, and shows a message only
                    ' outside batch processing.
                    e.Cancel = True
                    Cnn.RollbackTrans()
                    If EasyBill.BatchProcessing = False Then
                        MsgBox("自动生成损溢单时出错，信息：" & Err.Message, MsgBoxStyle.Exclamation)
                    End If
                End Try
        End Select
    End Sub

    '** 菜单事件处理代码
    Private Sub MenuEvent_CommandClick(ByVal sender As Object, ByVal e As Easy.Win.MainMenu.EventHandler.CommandClickEventArgs) Handles MenuEvent.CommandClick
        ' Each menu command opens its form modally and disposes it once it closes.
        Select Case e.CommandName
            Case "SysInitialize"
                ' SysInitialize and SetPeriod pass True and show no message of their own when
                ' refused. MatInitMgr passes False and shows its own message instead.
                If EasyUser.CheckIsAdministrator(0, True) = True Then
                    Dim frmInit As New frmSysInitialize
                    frmInit.ShowDialog()
                    frmInit.Dispose()
                    frmInit = Nothing
                End If
            Case "MatInitMgr"
                If EasyUser.CheckIsAdministrator(0, False) = True Then
                    Dim frmInit As New frmInitInput
                    frmInit.ShowDialog()
                    frmInit.Dispose()
                    frmInit = Nothing
                Else
                    MsgBox("请以超级用户登录才能管理期初数！", MsgBoxStyle.Exclamation, "提示")
                End If
            Case "SetPeriod"
                If EasyUser.CheckIsAdministrator(0, True) = True Then
                    Dim frmPara As New frmSetPara
                    frmPara.ShowDialog()
                    frmPara.Dispose()
                    frmPara = Nothing
                End If
            Case "MonthEnd"
                ' Month-end is gated by an extended right rather than by an administrator check.
                If EasyUser.CheckEnabledExtend("01", True, 0) = True Then
                    Dim frmMonthEnd As New frmSetMonthEnd
                    frmMonthEnd.ShowDialog()
                    frmMonthEnd.Dispose()
                    frmMonthEnd = Nothing
                End If
            Case "CreateAccountDB"
                ' Creating the account database is handed straight to EasyUser, with no check
                ' here.
                EasyUser.CreateAccountDB()
            Case "cmdSavePointStock"
                ' Sending down stock data requires the right to create a new CheckBill.
                If EasyUser.CheckEnabledBillCommand("CheckBill", "cmdNew", False, Nothing, 0) = True Then
                    Dim frmPointStock As New frmSavePointStock
                    frmPointStock.ShowDialog()
                    frmPointStock.Dispose()
                    frmPointStock = Nothing
                Else
                    MsgBox("对不起，您没有盘点单的录入权限，所以不能下发库存数据！", MsgBoxStyle.Exclamation, "提示")
                End If
            Case "StorePriceMgr"
                ' The store price form opens with no permission check.
                Dim frmStorePriceMgr As New frmStorePriceMgr
                frmStorePriceMgr.ShowDialog()
                frmStorePriceMgr.Dispose()
                frmStorePriceMgr = Nothing
        End Select
    End Sub

    '** 设置单据控件的状态
    Private Sub BillEvent_SetCommandState(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.SetCommandStateEventArgs) Handles BillEvent.SetCommandState
        ' For StockPay and SaleGather bills, these three commands are enabled in every mode except
        ' Browse. Other templates are left as the framework set them.
        Select Case e.TemplateID
            Case "StockPay", "SaleGather"
                e.Commands.Item("cmdRetrive").Enabled = Not (e.OperateMode = Easy.Win.EasyBill.OperateModeEnum.Browse)
                e.Commands.Item("cmdSetAll").Enabled = Not (e.OperateMode = Easy.Win.EasyBill.OperateModeEnum.Browse)
                e.Commands.Item("cmdAutoApportion").Enabled = Not (e.OperateMode = Easy.Win.EasyBill.OperateModeEnum.Browse)
        End Select
    End Sub

        '<<----------单据事件处理代码结束----------

End Module
