Imports System.Configuration
Imports System.IO
Imports Npgsql
Imports 中易服装鞋业进销存管理系统

' The program is one per process (ModProc binds its handlers once), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A test gets a fresh database, a copy of its class's, made from stubs/sqlserver.sql, src/schema.sql
''' and the class's own rows, and the program started on it as Sub Main starts it, without the login dialog. A timer
''' plays the person at the dialogs a test opens: Answer queues what to do with each; any other
''' dialog is cancelled and fails the test.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable
    Private Shared CurrentClass As String
    Private ReadOnly Pending As New Queue(Of Action(Of Form))
    Private ReadOnly Unexpected As New List(Of String)
    Private ReadOnly Timer As New Timer With {.Interval = 50}
    Private Answered As Form
    Protected Shared ReadOnly Yes As Action(Of Form) = Sub(F) F.DialogResult = DialogResult.Yes
    Protected Shared ReadOnly No As Action(Of Form) = Sub(F) F.DialogResult = DialogResult.No
    Protected Shared ReadOnly OK As Action(Of Form) = Sub(F) F.DialogResult = DialogResult.OK
    Protected Shared ReadOnly Cancel As Action(Of Form) = Sub(F) F.DialogResult = DialogResult.Cancel

    Protected Sub New(Optional ByVal Rows As String = "")
        AddHandler Timer.Tick, AddressOf Tick
        Timer.Start()
        Dim Server As New NpgsqlConnectionStringBuilder(ConfigurationManager.AppSettings("ConnectionString")) With {.Pooling = False}
        Dim Name As String = Me.GetType.Name.ToLower
        If Name <> CurrentClass Then
            CurrentClass = Name
            Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
            While Not File.Exists(Path.Combine(Root, "src", "schema.sql"))
                Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
            End While
            Execute(Server.ConnectionString, "Drop Database If Exists " & Name & "_t With (Force); Create Database " & Name & "_t")
            Execute(New NpgsqlConnectionStringBuilder(Server.ConnectionString) With {.Database = Name & "_t"}.ConnectionString,
                File.ReadAllText(Path.Combine(Root, "stubs", "sqlserver.sql")) & File.ReadAllText(Path.Combine(Root, "src", "schema.sql")) & Rows)
        End If
        If Cnn IsNot Nothing Then Cnn.Open(Server.ConnectionString)
        Execute(Server.ConnectionString, "Drop Database If Exists " & Name & " With (Force); Create Database " & Name & " Template " & Name & "_t")
        Server.Database = Name
        If Cnn Is Nothing Then ModMain.Open(Server.ConnectionString) Else Cnn.Open(Server.ConnectionString)
        Assert.True(EasyUser.Login("admin", "admin"))
        ModMain.Begin()
    End Sub

    Private Shared Sub Execute(ByVal ConnectionString As String, ByVal SQL As String)
        Using Connection As New NpgsqlConnection(ConnectionString), Command As New NpgsqlCommand(SQL, Connection)
            Connection.Open()
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>What the person does at each dialog the next calls open, in turn.</summary>
    Protected Sub Answer(ByVal ParamArray Actions() As Action(Of Form))
        For Each Action As Action(Of Form) In Actions
            Pending.Enqueue(Action)
        Next
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim Top As Form = Application.OpenForms.Cast(Of Form).ToList.LastOrDefault(Function(F) F.Modal)
        If Top Is Nothing OrElse Top Is Answered Then Return
        Answered = Top
        If Pending.Count > 0 Then
            ' After this tick: an answer may open the next dialog, which a later tick answers.
            Top.BeginInvoke(Pending.Dequeue(), Top)
        Else
            Unexpected.Add(Top.Text & " " & String.Join(" ", Top.Controls.Cast(Of Control).Select(Function(C) C.Text)))
            Top.DialogResult = DialogResult.Cancel
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Stop()
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
            F.Close()
        Next
        Assert.Empty(Unexpected)
        Assert.Empty(Pending)
    End Sub

    ''' <summary>Values compared as the program compares them: 1, 1D and "1" alike, Nothing and 0.</summary>
    Protected Shared Sub AssertValues(ByVal Expected As IEnumerable, ByVal Actual As IEnumerable)
        Dim E() As Object = Expected.Cast(Of Object).ToArray, A() As Object = Actual.Cast(Of Object).ToArray
        Assert.Equal(E.Length, A.Length)
        For i As Integer = 0 To E.Length - 1
            Assert.True(E(i) = A(i), "at " & i & ": expected " & E(i) & ", got " & A(i))
        Next
    End Sub

    Protected Shared ReadOnly Property Events As Easy.Win.EasyBill.EventHandler
        Get
            Return EasyBill.EventHandler
        End Get
    End Property

    ''' <summary>A query's rows, each its values as numbers joined by "/".</summary>
    Protected Shared Function Rows(ByVal SQL As String, ByVal ParamArray Values() As Object) As String()
        Return Cnn.GetDataTable(SQL, Values).Rows.Cast(Of DataRow).Select(Function(R) String.Join("/", R.ItemArray.Select(Function(V) Val(V & "")))).ToArray
    End Function

    ''' <summary>A bill's window, opened as the person opens it, on a new record.</summary>
    Protected Shared Function NewBill(ByVal TemplateID As String) As EasyBill.BillDataWindow
        Dim Window As EasyBill.BillDataWindow = EasyBill.OpenBill(TemplateID).DataWindow
        Window.AddNew()
        Return Window
    End Function
End Class
