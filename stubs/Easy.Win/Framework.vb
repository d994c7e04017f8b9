' Stand-in for the application framework Easy.Win, which can't be had: what its parts share,
' the selection dialog and the string helpers of Easy.Win.EasyFC.
Imports System.Text.RegularExpressions
Imports Easy.Win.DB

Namespace Easy.Win
    Friend Module Framework
        ''' <summary>
        ''' "@DB:" and a query whose [Name] are passed as parameters (numbers as numeric), run on the program's connection;
        ''' else names joined by +, summed, an empty value counting 0.
        ''' </summary>
        Friend Function Evaluate(ByVal Expression As String, ByVal Resolve As Func(Of String, Object)) As Object
            If Expression.StartsWith("@DB:") Then
                Dim Values As New List(Of Object)
                Dim SQL As String = Regex.Replace(Expression.Substring(4), "\[([\w.]+)\]", Function(M)
                                                                                              Dim Value As Object = Resolve(M.Groups(1).Value)
                                                                                              Values.Add(If(TypeOf Value Is Double OrElse TypeOf Value Is Single, CDec(Value), Value))
                                                                                              Return "@p" & (Values.Count - 1)
                                                                                          End Function)
                Return EasyDB.Main.GetSingleValue(SQL, Values.ToArray)
            End If
            Dim Sum As Decimal = 0
            For Each Name As String In Expression.Split("+"c)
                Dim Value As Object = Resolve(Name.Trim)
                If IsNumeric(Value) Then Sum += CDec(Value)
            Next
            Return Sum
        End Function

        Friend Function IsNumericType(ByVal T As Type) As Boolean
            Return T Is GetType(Integer) OrElse T Is GetType(Short) OrElse T Is GetType(Long) OrElse T Is GetType(Decimal) OrElse T Is GetType(Double) OrElse T Is GetType(Single)
        End Function

        ''' <summary>A value as a column of the type holds it; nothing and an empty non-text as DBNull.</summary>
        Friend Function ToColumn(ByVal Value As Object, ByVal T As Type) As Object
            If Value Is Nothing OrElse IsDBNull(Value) OrElse (T IsNot GetType(String) AndAlso TypeOf Value Is String AndAlso CStr(Value) = "") Then Return DBNull.Value
            If T Is GetType(Object) Then Return Value
            Return Convert.ChangeType(Value, T)
        End Function

        ''' <summary>Equality as Visual Basic compares: "3" and 3 are the same.</summary>
        Friend Function Same(ByVal A As Object, ByVal B As Object) As Boolean
            Try
                Return CompilerServices.Operators.ConditionalCompareObjectEqual(A, B, False)
            Catch ex As InvalidCastException
                Return False
            End Try
        End Function

        ''' <summary>The framework's own About, shown where no handler undoes it.</summary>
        Friend Sub ShowAbout()
            MsgBox("Easy.Win", MsgBoxStyle.Information, "关于")
        End Sub
    End Module

    ''' <summary>The one plain list dialog behind every selection: OK gives the chosen rows.</summary>
    Public Class SelectDialog
        Inherits Form
        Public ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}

        Private Sub New(ByVal Data As DataTable, ByVal MultiSelect As Boolean)
            Text = "选择"
            Grid.DataSource = Data
            Grid.MultiSelect = MultiSelect
            Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
            Dim OK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
            Buttons.Controls.Add(OK)
            Buttons.Controls.Add(New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel})
            Controls.Add(Grid)
            Controls.Add(Buttons)
            AcceptButton = OK
        End Sub

        ''' <summary>The chosen rows in list order; Nothing on Cancel or when none is chosen.</summary>
        Friend Shared Function Choose(ByVal Data As DataTable, Optional ByVal MultiSelect As Boolean = True) As DataTable
            Using Dialog As New SelectDialog(Data, MultiSelect)
                If Dialog.ShowDialog() <> DialogResult.OK Then Return Nothing
                Dim Chosen As DataTable = Data.Clone
                For Each R As DataGridViewRow In Dialog.Grid.Rows
                    If R.Selected Then Chosen.ImportRow(Data.Rows(R.Index))
                Next
                Return If(Chosen.Rows.Count = 0, Nothing, Chosen)
            End Using
        End Function
    End Class
End Namespace

Namespace Easy.Win.EasyFC
    Public Module FC
        ''' <summary>The Index-th part (from 1) of Text split by Separator; "" past the end.</summary>
        Public Function GetSubString(ByVal Text As String, ByVal Separator As String, ByVal Index As Integer) As String
            Dim Parts() As String = Split(Text & "", Separator)
            Return If(Index >= 1 AndAlso Index <= Parts.Length, Parts(Index - 1), "")
        End Function
    End Module
End Namespace
