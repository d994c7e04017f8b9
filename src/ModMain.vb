Imports System.Configuration
Imports Easy.Win.DB

''' <summary>
''' The program's main module: the connection and the framework's modules that ModProc reaches
''' through it, the helpers it calls, and the start.
''' </summary>
Module ModMain
    Public Cnn As EasyDB
    Public EasyBill As Easy.Win.EasyBill.BillManager
    Public EasyReport As Easy.Win.EasyReport.ReportManager
    Public EasyUser As Easy.Win.EasyUser.UserManager
    Public EasyBase As Easy.Win.EasyBase.BaseManager
    Public EasyMenu As Easy.Win.MainMenu.MenuManager
    Public EasyWhere As Easy.Win.EasyWhere.WhereManager
    ''' <summary>The store of the user logged in.</summary>
    Public Login_StoreID As Integer

    Sub Main()
        Application.EnableVisualStyles()
        Open(ConfigurationManager.AppSettings("ConnectionString"))
        If Not EasyUser.ShowLogin() Then Exit Sub
        Begin()
        Application.Run(EasyMenu.CreateForm(My.Application.Info.Title))
    End Sub

    ''' <summary>Opens Cnn and creates the framework's modules.</summary>
    Sub Open(ByVal ConnectionString As String)
        Cnn = New EasyDB(ConnectionString)
        EasyUser = New Easy.Win.EasyUser.UserManager
        EasyBill = New Easy.Win.EasyBill.BillManager
        EasyReport = New Easy.Win.EasyReport.ReportManager
        EasyBase = New Easy.Win.EasyBase.BaseManager
        EasyMenu = New Easy.Win.MainMenu.MenuManager
        EasyWhere = New Easy.Win.EasyWhere.WhereManager
    End Sub

    ''' <summary>After the login: the user's store, then ModProc's handlers.</summary>
    Sub Begin()
        Login_StoreID = EasyUser.LoginStoreID
        ModProc.Active()
    End Sub

    ''' <summary>
    ''' The pinyin initial of each Chinese character, found from its GB2312 code (the first level of
    ''' GB2312 is in pinyin order); other characters are kept. 中国A gives ZGA.
    ''' </summary>
    Function GetChineseSpell(ByVal Name As String) As String
        Dim Starts() As Integer = {45217, 45253, 45761, 46318, 46826, 47010, 47297, 47614, 48119, 49062, 49324, 49896, 50371, 50614, 50622, 50906, 51387, 51446, 52218, 52698, 52980, 53689, 54481, 55290}
        Const Letters As String = "ABCDEFGHJKLMNOPQRSTWXYZ"
        Dim GB2312 As System.Text.Encoding = System.Text.Encoding.GetEncoding(936)
        Dim Spell As New System.Text.StringBuilder
        For Each C As Char In Name & ""
            Dim Bytes() As Byte = GB2312.GetBytes(C)
            Dim Code As Integer = If(Bytes.Length = 2, Bytes(0) * 256 + Bytes(1), 0)
            Dim i As Integer = Array.FindLastIndex(Starts, Function(Start) Start <= Code)
            Spell.Append(If(i >= 0 AndAlso i < Letters.Length, Letters(i), C))
        Next
        Return Spell.ToString
    End Function

    ''' <summary>Text made safe inside a quoted SQL literal: single quotes doubled.</summary>
    Function SQLEncode(ByVal Text As String) As String
        Return Replace(Text & "", "'", "''")
    End Function
End Module
