' Runs before a bill is checked and can stop the check by setting e.Cancel. For stock-out
' templates, it compares each detail row's quantity with the summed stock for the bill's storage
' and that material, color and size. Two public settings decide whether a shortage is ignored,
' offered as a choice, or blocks the check. For a stock-check bill, it looks for nonzero stock
' snapshot rows for the bill's storage and date that no check bill for that storage and date has
' counted. The user may then add them as zero-counted rows, written directly to the database.
Imports Easy.Win.EasyWhere
Imports C1.Win.C1FlexGrid
Imports System.Data.Odbc
Imports System.Reflection
Imports Easy.Win.Input
Imports C1.Win.C1Command
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyBase
Imports Easy.Win.EasyReport
Imports Easy.Win.EasyUser
Imports Easy.Win.EasyBill
Imports Easy.Win.DB
Imports Easy.Win.FC
Imports Easy.Win.MainMenu
Imports Easy.Win.OA
Imports Easy.Win.SMSC
Imports Easy.Win.EasyPrint
Imports Easy.Win.EasyBill.EventHandler

Partial Module ModProc

    Private Sub BillEvent_BeforeCheck1(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CancelEventArgs) Handles BillEvent.BeforeCheck1
        Select Case e.TemplateID
            Case "MoveInInform", "SaleOutput", "BatchSaleOut"
                ' "Allow负库存" reads as "1" when unset, so negative stock is allowed by default. The
                ' prompt setting is on only when it reads exactly "1".
                Dim bAllow负库存 As Boolean = EasyUser.ReadPublicValue("Allow负库存", "1") = "1"
                Dim bPromptFor负库存 As Boolean = EasyUser.ReadPublicValue("PromptFor负库存", Nothing) = "1"
                ' With negative stock allowed and no prompt, no check is made. With the prompt,
                ' each short row asks the user, and answering No cancels. Without the allowance,
                ' the first short row cancels.
                If bAllow负库存 Then
                    If bPromptFor负库存 Then
                        Dim iStorage As Integer = e.DataWindow.BaseItemValue("FStorageID")
                        With e.DataWindow.Grid("DetailSaveGrid")
                            Dim i As Integer
                            For i = 0 To .Rows.Count - 1
                                ' Sums every stock row for this material, color, size and the
                                ' bill's storage, then compares the sum with the row's FNumber.
                                ' For example, stock 3 against FNumber 5 counts as a shortage. The
                                ' loop stops at the first row the user refuses.
                                If Cnn.GetSingleValue("Select sum(FStockNumber) from Materiel_Stock Where FMaterielID=" & .Item(i, "FMaterielID") & " And FColorID=" & .Item(i, "FColorID") & " And FSizeID=" & .Item(i, "FSizeID") & " And FStorageID=" & iStorage) < .Item(i, "FNumber") Then
                                    ' Scrolls to the offending row so it is visible while the
                                    ' message is shown.
                                    .ScrollToRow(i)
                                    If MsgBox("对不起，款号[" & Cnn.GetSingleValue("Select FName from Base_Materiel Where FID=" & .Item(i, "FMaterielID")) & "]的指定仓库的库存量不够，是否忽略？", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "提示") = MsgBoxResult.No Then
                                        e.Cancel = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End With
                    End If
                Else
                    Dim iStorage As Integer = e.DataWindow.BaseItemValue("FStorageID")
                    With e.DataWindow.Grid("DetailSaveGrid")
                        Dim i As Integer
                        For i = 0 To .Rows.Count - 1
                            ' Uses the same test as the prompting branch but offers no override,
                            ' so any single short row blocks the check.
                            If Cnn.GetSingleValue("Select sum(FStockNumber) from Materiel_Stock Where FMaterielID=" & .Item(i, "FMaterielID") & " And FColorID=" & .Item(i, "FColorID") & " And FSizeID=" & .Item(i, "FSizeID") & " And FStorageID=" & iStorage) < .Item(i, "FNumber") Then
                                .ScrollToRow(i)
                                MsgBox("对不起，款号[" & Cnn.GetSingleValue("Select FName from Base_Materiel Where FID=" & .Item(i, "FMaterielID")) & "]的指定仓库的库存量不够！", MsgBoxStyle.Exclamation, "提示")
                                e.Cancel = True
                                Exit Sub
                            End If
                        Next
                    End With
                End If
            Case "CheckBill"
                Dim iStorage As Integer = e.DataWindow.BaseItemValue("FStorageID")
                ' Doubles single quotes so the date can be placed inside a quoted SQL literal.
                Dim sCheckDate As String = Replace(CStr(e.DataWindow.BaseItemValue("FDate")), "'", "''")
                ' Builds a key of the form "materiel/color/size", for example "12/3/5", on both
                ' sides of a left join. Snapshot rows whose key has no match in any check bill
                ' detail for this storage and date remain, and zero-quantity rows are excluded.
                Dim sSQL As String = "Select a.FMaterielID,a.FColorID,a.FSizeID,a.FStockNumber,m.FPrice from Materiel_Stock_Check a Inner Join Base_Materiel m on a.FMaterielID=m.FID left outer join (Select cast(b.FMaterielID as varchar(10))+'/'+cast(b.FColorID as varchar(10))+'/'+cast(b.FSizeID as varchar(10)) as FKey from Bill_StorageCheck_Base a Inner Join Bill_StorageCheck_Detail b on a.FBillID=b.FBillID where a.FStorageID=" & iStorage & " And a.FDate='" & sCheckDate & "') b on cast(a.FMaterielID as varchar(10))+'/'+cast(a.FColorID as varchar(10))+'/'+cast(a.FSizeID as varchar(10))=b.FKey Where a.FStorageID=" & iStorage & " And a.FDate='" & sCheckDate & "' And a.FStockNumber<>0 And b.FKey Is Null"
                Dim dt As DataTable = Cnn.GetDataTable(sSQL)
                If dt.Rows.Count > 0 Then
                    ' Yes inserts the missing rows, No lets the check continue unchanged, and
                    ' Cancel stops the check.
                    Select Case (MsgBox("有【" & dt.Rows.Count & "】条库存数据未盘到，是否让系统自动添加到本盘点单内？", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, "提示"))
                        Case MsgBoxResult.Yes
                            Dim drCur As DataRow
                            Dim rowkey As String
                            Dim dStockNumber As Double
                            For Each drCur In dt.Rows
                                ' Detail rows link to this bill's per-material summary row through
                                ' FRowKey. The existing key is reused, and a new GUID key and
                                ' summary row are created only when none exists.
                                rowkey = Cnn.GetSingleValue("Select FRowKey from Bill_StorageCheck_DetailSum Where FBillID=" & e.BillID & " And FMaterielID=" & drCur("FMaterielID"))
                                If rowkey = "" Then
                                    rowkey = System.Guid.NewGuid.ToString
                                    ' The summary quantity covers all colors and sizes of the
                                    ' material in the snapshot. The row is recorded as book
                                    ' quantity, counted quantity 0 and a negative margin. For
                                    ' example, 4 at price 25 gives money 100 and margin -4 and
                                    ' -100.
                                    dStockNumber = Cnn.GetSingleValue("Select sum(FStockNumber) from Materiel_Stock_Check Where FMaterielID=" & drCur("FMaterielID") & " And FStorageID=" & iStorage & " And FDate='" & sCheckDate & "'")
                                    ' FOrder is the bill's highest order plus one, or 1 for a bill
                                    ' without summary rows.
                                    sSQL = "Insert Into Bill_StorageCheck_DetailSum(FBillID,FOrder,FRowKey,FMaterielID,FAccountNumber,FPrice,FAccountMoney,FStockNumber,FStockMoney,FMarginNumber,FMarginMoney)Values(" & e.BillID & "," & Cnn.GetSingleValue("Select IsNull(Max(FOrder),0)+1 from Bill_StorageCheck_DetailSum Where FBillID=" & e.BillID) & ",'" & rowkey & "'," & drCur("FMaterielID") & "," & dStockNumber & "," & drCur("FPrice") & "," & Math.Round(dStockNumber * drCur("FPrice"), 2) & ",0,0," & dStockNumber * -1 & "," & Math.Round(dStockNumber * drCur("FPrice"), 2) * -1 & ")"
                                    Cnn.Execute(sSQL)
                                End If
                                ' Adds one detail row per color and size, with the same book,
                                ' zero-count and negative-margin layout as the summary row.
                                sSQL = "Insert Into Bill_StorageCheck_Detail(FBillID,FOrder,FRowKey,FMaterielID,FColorID,FSizeID,FAccountNumber,FPrice,FAccountMoney,FStockNumber,FStockMoney,FMarginNumber,FMarginMoney)Values(" & e.BillID & "," & Cnn.GetSingleValue("Select IsNull(Max(FOrder),0)+1 from Bill_StorageCheck_Detail Where FBillID=" & e.BillID) & ",'" & rowkey & "'," & drCur("FMaterielID") & "," & drCur("FColorID") & "," & drCur("FSizeID") & "," & drCur("FStockNumber") & "," & drCur("FPrice") & "," & Math.Round(drCur("FStockNumber") * drCur("FPrice"), 2) & ",0,0," & drCur("FStockNumber") * -1 & "," & Math.Round(drCur("FStockNumber") * drCur("FPrice"), 2) * -1 & ")"
                                Cnn.Execute(sSQL)
                            Next
                            ' Reloads the window so that rows inserted directly into the database
                            ' appear in the bill.
                            e.DataWindow.RefreshData()
                        Case MsgBoxResult.No
                        Case MsgBoxResult.Cancel
                            dt.Dispose()
                            dt = Nothing
                            e.Cancel = True
                            Exit Sub
                    End Select
                    dt.Dispose()
                    dt = Nothing
                End If
        End Select
    End Sub

End Module
