' Stand-in for the framework's report, main menu, query and print modules (Easy.Win.EasyReport,
' Easy.Win.MainMenu, Easy.Win.EasyWhere, Easy.Win.EasyPrint), which can't be had. A printer is a
' device and is not rebuilt: printing writes the print window as text to the file that the
' setting PrintFile names.
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports Easy.Win.DB
Imports Easy.Win.EasyBill

Namespace Easy.Win.EasyReport
    Public Class ReportManager
        Public ReadOnly EventHandler As New EventHandler
    End Class

    Public Class EventHandler
        Public Class CommandClickEventArgs
            Inherits System.EventArgs
            Public UnDoDefault As Boolean
        End Class

        Public Event OnAboutClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)

        Public Sub RaiseOnAboutClick()
            Dim e As New CommandClickEventArgs
            RaiseEvent OnAboutClick(Me, e)
            If Not e.UnDoDefault Then ShowAbout()
        End Sub
    End Class
End Namespace

Namespace Easy.Win.MainMenu
    Public Class MenuManager
        Public ReadOnly EventHandler As New EventHandler

        ''' <summary>The main window: a button for each row of t_Menu.</summary>
        Public Function CreateForm(ByVal Title As String) As Form
            Dim Form As New Form With {.Text = Title, .Width = 640, .Height = 360}
            Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
            For Each R As DataRow In EasyDB.Main.GetDataTable("Select FCommandName,FCaption from t_Menu Order By FOrder").Rows
                Dim CommandName As String = R("FCommandName")
                Dim Button As New Button With {.Name = CommandName, .Text = R("FCaption"), .AutoSize = True}
                AddHandler Button.Click, Sub() EventHandler.RaiseCommandClick(CommandName)
                Panel.Controls.Add(Button)
            Next
            Form.Controls.Add(Panel)
            Return Form
        End Function
    End Class

    Public Class EventHandler
        Public Class CommandClickEventArgs
            Inherits System.EventArgs
            Public CommandName As String
        End Class

        Public Event CommandClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)

        Public Sub RaiseCommandClick(ByVal CommandName As String)
            RaiseEvent CommandClick(Me, New CommandClickEventArgs With {.CommandName = CommandName})
        End Sub
    End Class
End Namespace

Namespace Easy.Win.EasyWhere
    Public Class WhereManager
        Public ReadOnly EventHandler As New EventHandler

        ''' <summary>Runs a query whose @Variables take the values GetVariableValue gives, as parameters.</summary>
        Public Function GetDataTable(ByVal SQL As String) As DataTable
            Dim Values As New List(Of Object)
            SQL = Regex.Replace(SQL, "@(\w+)", Function(M)
                                                  Values.Add(EventHandler.ValueOf(M.Value))
                                                  Return "@p" & (Values.Count - 1)
                                              End Function)
            Return EasyDB.Main.GetDataTable(SQL, Values.ToArray)
        End Function
    End Class

    Public Class EventHandler
        Public Class GetVariableValueEventArgs
            Inherits System.EventArgs
            Public VariableName As String
            Public VariableValue As Object
        End Class

        Public Event GetVariableValue(ByVal sender As Object, ByVal e As GetVariableValueEventArgs)

        Friend Function ValueOf(ByVal VariableName As String) As Object
            Dim e As New GetVariableValueEventArgs With {.VariableName = VariableName}
            RaiseEvent GetVariableValue(Me, e)
            Return e.VariableValue
        End Function
    End Class
End Namespace

Namespace Easy.Win.EasyPrint
    Public Enum PrintTemplateClassEnum
        Label
    End Enum

    Public Module Printer
        Public PrintCopies As Integer = 1

        ''' <summary>The print template chosen from those of a class; "" where none is chosen.</summary>
        Public Function PrintFormatSel(ByVal TemplateClass As PrintTemplateClassEnum) As String
            Dim Chosen As DataTable = SelectDialog.Choose(EasyDB.Main.GetDataTable("Select FTemplateID from t_Template Where FPrintClass=@p0 Order By FTemplateID", TemplateClass.ToString), False)
            Return If(Chosen Is Nothing, "", CStr(Chosen.Rows(0)(0)))
        End Function

        ''' <summary>Writes the print window, PrintCopies times, to the file the setting PrintFile names.</summary>
        Public Sub Print(ByVal TemplateName As String, ByVal Window As DataWindow, ByVal Title As String)
            Dim Page As String = PrintText(TemplateName, Window, Title)
            Dim Text As New System.Text.StringBuilder
            For i As Integer = 1 To PrintCopies
                Text.Append(Page)
            Next
            IO.File.WriteAllText(If(ConfigurationManager.AppSettings("PrintFile"), "print.txt"), Text.ToString)
        End Sub

        Public Sub Preview(ByVal TemplateName As String, ByVal Window As DataWindow, ByVal Title As String)
            Using Form As New Form With {.Text = Title, .Width = 600, .Height = 400}
                Form.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both, .Text = PrintText(TemplateName, Window, Title)})
                Form.ShowDialog()
            End Using
        End Sub

        ''' <summary>The items, one "name: value" a line, then the first grid: captions, rows and sums.</summary>
        Private Function PrintText(ByVal TemplateName As String, ByVal Window As DataWindow, ByVal Title As String) As String
            Dim Text As New System.Text.StringBuilder(Title & " (" & TemplateName & ")" & vbCrLf)
            For Each E As Input.EasyEditor In Window.Items
                Text.AppendLine(E.Name & ": " & CStr(If(E.Expression = "", E.Value, Window.BaseItemValue(E.Name))))
            Next
            Dim Grid As EasyGrid = Window.Grid
            If Grid IsNot Nothing Then
                Dim Cols As List(Of EasyGrid.Column) = Grid.Cols.All
                Text.AppendLine(String.Join(vbTab, Cols.ConvertAll(Function(C) If(C.Caption, C.FieldName))))
                For Each R As DataRow In Grid.Table.Rows
                    Text.AppendLine(String.Join(vbTab, Cols.ConvertAll(Function(C) CStr(Grid.GetValue(R, C.FieldName)))))
                Next
                Text.AppendLine(String.Join(vbTab, Cols.ConvertAll(Function(C) If(C.Footer1 = "sum", CStr(C.Footer1Value), ""))))
            End If
            Return Text.ToString
        End Function
    End Module
End Namespace
