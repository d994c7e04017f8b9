' Stand-in for the framework's database class (Easy.Win.DB), which can't be had.
' It runs on PostgreSQL through Npgsql; stubs/sqlserver.sql supplies isnull and + on strings.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Easy.Win.DB
    Public Class EasyDB
        ''' <summary>The program's connection: the first one opened. Grids and managers use it.</summary>
        Friend Shared Main As EasyDB
        Private mConnection As NpgsqlConnection
        Private mTransaction As NpgsqlTransaction

        Public Sub New(ByVal ConnectionString As String)
            Open(ConnectionString)
            If Main Is Nothing Then Main = Me
        End Sub

        ''' <summary>Closes the current database, if any, and opens the one named.</summary>
        Public Sub Open(ByVal ConnectionString As String)
            If mConnection IsNot Nothing Then
                mConnection.Dispose()
                NpgsqlConnection.ClearPool(mConnection)
            End If
            mTransaction = Nothing
            mConnection = New NpgsqlConnection(ConnectionString)
            mConnection.Open()
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return mConnection.ConnectionString
            End Get
        End Property

        Public ReadOnly Property Connection As DbConnection
            Get
                Return mConnection
            End Get
        End Property

        Public ReadOnly Property Transaction As DbTransaction
            Get
                Return mTransaction
            End Get
        End Property

        Public ReadOnly Property TransBegined As Boolean
            Get
                Return mTransaction IsNot Nothing
            End Get
        End Property

        Public Sub BeginTrans()
            mTransaction = mConnection.BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            mTransaction.Commit()
            mTransaction = Nothing
        End Sub

        Public Sub RollbackTrans()
            mTransaction.Rollback()
            mTransaction = Nothing
        End Sub

        ''' <summary>Values are passed as parameters @p0, @p1, … in the order given.</summary>
        Public Function Execute(ByVal SQL As String, ByVal ParamArray Values() As Object) As Integer
            Using Cmd As NpgsqlCommand = Command(SQL, Values)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of the first row; Nothing for no row or NULL.</summary>
        Public Function GetSingleValue(ByVal SQL As String, ByVal ParamArray Values() As Object) As Object
            Using Cmd As NpgsqlCommand = Command(SQL, Values)
                Dim Value As Object = Cmd.ExecuteScalar()
                Return If(IsDBNull(Value), Nothing, Value)
            End Using
        End Function

        Public Function GetSingleRow(ByVal SQL As String, ByVal ParamArray Values() As Object) As DataRow
            Dim Table As DataTable = GetDataTable(SQL, Values)
            Return If(Table.Rows.Count = 0, Nothing, Table.Rows(0))
        End Function

        Public Function GetDataTable(ByVal SQL As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Table As New DataTable
            Using Cmd As NpgsqlCommand = Command(SQL, Values), Adapter As New NpgsqlDataAdapter(Cmd)
                Adapter.Fill(Table)
            End Using
            Return Table
        End Function

        Private Function Command(ByVal SQL As String, ByVal Values() As Object) As NpgsqlCommand
            Dim Cmd As New NpgsqlCommand(Rewrite(SQL), mConnection, mTransaction)
            For i As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("p" & i, If(Values(i), DBNull.Value))
            Next
            Return Cmd
        End Function

        ''' <summary>
        ''' Rewrites the two T-SQL forms PostgreSQL cannot parse: "Select top N …" and
        ''' "Update b set b.X=… from A a inner join B b on … Where …".
        ''' </summary>
        Friend Shared Function Rewrite(ByVal SQL As String) As String
            Dim M As Match = Regex.Match(SQL, "^\s*Select\s+top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If M.Success Then Return "Select " & M.Groups(2).Value & " limit " & M.Groups(1).Value
            M = Regex.Match(SQL, "^\s*Update\s+(\w+)\s+set\s+(.*?)\s+from\s+(\w+)\s+(\w+)\s+inner\s+join\s+(\w+)\s+(\w+)\s+on\s+(.*?)\s+Where\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If M.Success AndAlso String.Equals(M.Groups(1).Value, M.Groups(6).Value, StringComparison.OrdinalIgnoreCase) Then
                Dim Alias1 As String = M.Groups(1).Value
                Dim SetList As String = Regex.Replace(M.Groups(2).Value, "(^|,)\s*" & Alias1 & "\.(\w+)\s*=", "$1$2=", RegexOptions.IgnoreCase)
                Return "Update " & M.Groups(5).Value & " " & Alias1 & " set " & SetList & " from " & M.Groups(3).Value & " " & M.Groups(4).Value & " Where (" & M.Groups(7).Value & ") And " & M.Groups(8).Value
            End If
            Return SQL
        End Function
    End Class
End Namespace
