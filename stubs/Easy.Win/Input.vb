' Stand-in for the framework's editors (Easy.Win.Input), which can't be had. An editor keeps its
' value apart from the text typed into it, as a lookup editor shows a code for an ID.
Imports Easy.Win.DB

Namespace Easy.Win.Input
    Public Class EasyEditor
        Inherits TextBox
        Public Value As Object
        ''' <summary>The type of the base table's column the item stands for; Nothing for other items.</summary>
        Friend ColumnType As Type
        Friend Expression As String = ""
    End Class

    Public Class EasyTextBox
        Inherits EasyEditor
    End Class

    Public Class EasyBarCode
        Inherits EasyEditor
    End Class

    Public Class EasyCheckBox
        Inherits EasyEditor
    End Class

    Public Class EasyComboBox
        Inherits EasyEditor
        ''' <summary>A query whose first column is the value, or a list "0:混合;1:现金;…".</summary>
        Public SourceString As String = ""

        ''' <summary>A field of the source row that holds the value.</summary>
        Public Function Field(ByVal Name As String) As Object
            For Each R As DataRow In List("").Rows
                If Same(R(0), Value) Then Return R(Name)
            Next
            Return Nothing
        End Function

        ''' <summary>The rows the list offers, cut down by a filter on the source's fields.</summary>
        Friend Function List(ByVal Filter As String) As DataTable
            Return EasyDB.Main.GetDataTable("Select * from (" & SourceString & ") t" & If(Filter = "", "", " Where " & Filter))
        End Function
    End Class
End Namespace
