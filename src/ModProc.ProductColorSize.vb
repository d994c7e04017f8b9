' When a new "Mat" item is started, and it is not a copy, the color and size grids are filled from
' the base color and size tables, ordered by code. The other routines keep a detail grid of
' color-size pairs in step with those two grids. Adding a color adds one detail row for each
' listed size, and adding a size adds one for each listed color. Deleting a color or size removes
' its rows. If a pair was deleted earlier, its stock limits and member discount are carried from
' the deleted buffer into the new row.
Imports Easy.Win.EasyBase.EventHandler
Imports Easy.Win.EasyWhere
Imports Easy.Win.EasyGrid
Imports Easy.Win.EasyUser
Imports C1.Win.C1Input
Imports C1.Win.C1Command
Imports C1.Win.C1FlexGrid
Imports System.Data.SqlClient
Imports Easy.Win.EasyPrint

Partial Module ModProc

    Private Sub BaseEvent_BasicBeginAdd(ByVal sender As System.Object, ByVal e As Easy.Win.EasyBase.EventHandler.BasicBeginAddEventArgs) Handles BaseEvent.BasicBeginAdd
        ' Only the "Mat" item class is handled; any other class passes through untouched.
        Select Case e.ItemClassID
            Case "Mat"
                ' A copied item keeps whatever its grids already hold.
                If Not e.IsCopy Then
                    '不需要复制
                    With CType(e.DataEditor.BasicDataWindow, Easy.Win.EasyBill.DataWindow)
                        .Grid("Base_Color").Fill("Select * from Base_Color Order By FCode", False, False, True)
                        .Grid("Base_Size").Fill("Select * from Base_Size Order By FCode", False, False, True)
                    End With
                End If
        End Select
    End Sub

#Region " 商品颜色添加 "
    Private Sub AddColorDetail(ByVal ProductCode As String, ByVal ColorID As Integer, ByVal ColorCode As String, ByVal SizeGrid As Easy.Win.EasyGrid, ByVal DetailGrid As Easy.Win.EasyGrid)
        Dim i As Integer
        Dim DetailRowIndex As Integer
        Dim j As Integer
        For i = 0 To SizeGrid.Rows.Count - 1
            ' Size rows whose ID is zero or less, such as a blank row, produce no detail row.
            If SizeGrid(i, "FSizeID") > 0 Then
                '查找已删除行是否有记录,如有则恢复
                DetailRowIndex = -1
                ' Walks the deleted buffer from its last row backwards and stops at the first row
                ' with this color and size, so the highest-indexed match is the one restored.
                For j = DetailGrid.Rows.DeletedRows - 1 To 0 Step -1
                    If DetailGrid(j, "FColorID", BufferNameEnum.Deleted) = ColorID AndAlso DetailGrid(j, "FSizeID", BufferNameEnum.Deleted) = SizeGrid(i, "FSizeID") Then
                        DetailRowIndex = j
                        Exit For
                    End If
                Next

                '增加一行到明细
                DetailGrid.AllowEditing = False
                ' Editing stays off from just before this row is added until it is fully filled,
                ' then is turned back on.
                With DetailGrid.Rows.Add()
                    .Item("FColorID") = ColorID
                    .Item("FSizeID") = SizeGrid(i, "FSizeID")
                    ' Both key cells are set to the Updated state on the new row.
                    .Cell("FColorID").State = Easy.Win.EasyGrid.ModifiedStateEnum.Updated
                    .Cell("FSizeID").State = Easy.Win.EasyGrid.ModifiedStateEnum.Updated
                    ' Barcode is plain concatenation: product "P01", color "R" and size code "M"
                    ' give "P01RM".
                    .Item("FBarCode") = ProductCode & ColorCode & SizeGrid(i, "FSizeCode")
                    ' Without a deleted match, the stock limits and discount keep the new row's
                    ' defaults.
                    If DetailRowIndex >= 0 Then
                        .Item("FMaxStockNumber") = DetailGrid(DetailRowIndex, "FMaxStockNumber", BufferNameEnum.Deleted)
                        .Item("FMinStockNumber") = DetailGrid(DetailRowIndex, "FMinStockNumber", BufferNameEnum.Deleted)
                        .Item("FMemberDiscount") = DetailGrid(DetailRowIndex, "FMemberDiscount", BufferNameEnum.Deleted)
                    End If
                End With
                DetailGrid.AllowEditing = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes every current detail row that carries this color ID.
    ''' </summary>
    Private Sub DeleColorDetail(ByVal ColorID As Integer, ByVal DetailGrid As Easy.Win.EasyGrid)
        Dim i As Integer
        For i = 0 To DetailGrid.Rows.Count - 1
            ' The For limit is read only once, so after deletions i can pass the shrunken count,
            ' and the bound test stops it. Stepping i back rechecks the row that moved up into
            ' position i. With rows c1, c1, c2, both c1 rows are removed at index 0, and the loop
            ' then ends.
            If i < DetailGrid.Rows.Count AndAlso DetailGrid(i, "FColorID") = ColorID Then
                DetailGrid.Rows.Delete(i)
                i = i - 1
            End If
        Next
    End Sub

#End Region

#Region " 商品尺码添加 "
    ''' <summary>
    ''' Mirrors AddColorDetail with color and size swapped: the size is fixed, and each color row
    ''' with a positive ID gets one detail row.
    ''' </summary>
    Private Sub AddSizeDetail(ByVal ProductCode As String, ByVal SizeID As Integer, ByVal SizeCode As String, ByVal ColorGrid As Easy.Win.EasyGrid, ByVal DetailGrid As Easy.Win.EasyGrid)
        Dim i As Integer
        Dim DetailRowIndex As Integer
        Dim j As Integer
        For i = 0 To ColorGrid.Rows.Count - 1
            If ColorGrid(i, "FColorID") > 0 Then
                '查找已删除行是否有记录,如有则恢复
                DetailRowIndex = -1
                For j = DetailGrid.Rows.DeletedRows - 1 To 0 Step -1
                    If DetailGrid(j, "FColorID", BufferNameEnum.Deleted) = ColorGrid(i, "FColorID") AndAlso DetailGrid(j, "FSizeID", BufferNameEnum.Deleted) = SizeID Then
                        DetailRowIndex = j
                        Exit For
                    End If
                Next

                '增加一行到明细
                DetailGrid.AllowEditing = False
                With DetailGrid.Rows.Add()
                    .Item("FColorID") = ColorGrid(i, "FColorID")
                    .Item("FSizeID") = SizeID
                    .Cell("FColorID").State = Easy.Win.EasyGrid.ModifiedStateEnum.Updated
                    .Cell("FSizeID").State = Easy.Win.EasyGrid.ModifiedStateEnum.Updated
                    ' The color code comes from the color grid row, followed by the fixed size
                    ' code.
                    .Item("FBarCode") = ProductCode & ColorGrid(i, "FColorCode") & SizeCode
                    If DetailRowIndex >= 0 Then
                        .Item("FMaxStockNumber") = DetailGrid(DetailRowIndex, "FMaxStockNumber", BufferNameEnum.Deleted)
                        .Item("FMinStockNumber") = DetailGrid(DetailRowIndex, "FMinStockNumber", BufferNameEnum.Deleted)
                        .Item("FMemberDiscount") = DetailGrid(DetailRowIndex, "FMemberDiscount", BufferNameEnum.Deleted)
                    End If
                End With
                DetailGrid.AllowEditing = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors DeleColorDetail, matching on the size ID instead.
    ''' </summary>
    Private Sub DeleSizeDetail(ByVal SizeID As Integer, ByVal DetailGrid As Easy.Win.EasyGrid)
        Dim i As Integer
        For i = 0 To DetailGrid.Rows.Count - 1
            If i < DetailGrid.Rows.Count AndAlso DetailGrid(i, "FSizeID") = SizeID Then
                DetailGrid.Rows.Delete(i)
                i = i - 1
            End If
        Next
    End Sub

#End Region

End Module
