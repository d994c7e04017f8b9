' Stand-in for the framework's user module (Easy.Win.EasyUser), which can't be had. Sign-in is not
' rebuilt: a plain check of name and password against t_User; rights come from t_UserRight.
Imports Easy.Win.DB
Imports Npgsql

Namespace Easy.Win.EasyUser
    Public Enum DBKeyDataType
        Int32
    End Enum

    Public Enum DBKeyAddOrEdit
        Add
    End Enum

    Public Class UserManager
        Friend Shared Current As UserManager
        Public ReadOnly EventHandler As New EventHandler
        Private UserID As Integer
        Private RealName As String
        Private StoreID As Integer
        Private ReadOnly LocalFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LocalValues.txt")

        Public Sub New()
            Current = Me
        End Sub

        ''' <summary>The store of the user logged in.</summary>
        Public ReadOnly Property LoginStoreID As Integer
            Get
                Return StoreID
            End Get
        End Property

        Public Function Login(ByVal UserName As String, ByVal Password As String) As Boolean
            Dim R As DataRow = EasyDB.Main.GetSingleRow("Select FID,FRealName,FStoreID from t_User Where FName=@p0 And FPassword=@p1", UserName, Password)
            If R Is Nothing Then Return False
            UserID = R("FID")
            RealName = R("FRealName") & ""
            StoreID = R("FStoreID")
            Return True
        End Function

        ''' <summary>A plain sign-in dialog, asked again until the check passes or Cancel.</summary>
        Public Function ShowLogin() As Boolean
            Using Form As New Form With {.Text = "登录", .Width = 260, .Height = 220}
                Dim UserName As New TextBox
                Dim Password As New TextBox With {.UseSystemPasswordChar = True}
                Dim OK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK}
                Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
                Panel.Controls.AddRange({New Label With {.Text = "用户名"}, UserName, New Label With {.Text = "密码"}, Password, OK, New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}})
                Form.Controls.Add(Panel)
                Form.AcceptButton = OK
                Do
                    If Form.ShowDialog() <> DialogResult.OK Then Return False
                    If Login(UserName.Text, Password.Text) Then Return True
                    MsgBox("用户名或密码不正确！", MsgBoxStyle.Exclamation, "登录")
                Loop
            End Using
        End Function

        Public Function GetLoginUserRealName() As String
            Return RealName
        End Function

        ''' <summary>The database's date.</summary>
        Public Function GetServerDate() As Date
            Return CDate(EasyDB.Main.GetSingleValue("Select current_date"))
        End Function

        ''' <summary>UserID 0 is the user logged in; ShowMessage: the refusal is said here.</summary>
        Public Function CheckIsAdministrator(ByVal UserID As Integer, ByVal ShowMessage As Boolean) As Boolean
            Return Granted(IsAdministrator(UserID), ShowMessage, "对不起，只有系统管理员才能执行此操作！")
        End Function

        Public Function CheckEnabledExtend(ByVal RightCode As String, ByVal ShowMessage As Boolean, ByVal UserID As Integer) As Boolean
            Return Granted(HasRight("Extend:" & RightCode, UserID), ShowMessage, "对不起，您没有此权限！")
        End Function

        Public Function CheckEnabledBillCommand(ByVal TemplateID As String, ByVal CommandName As String, ByVal ShowMessage As Boolean, ByVal Owner As Object, ByVal UserID As Integer) As Boolean
            Return Granted(HasRight(TemplateID & ":" & CommandName, UserID), ShowMessage, "对不起，您没有此权限！")
        End Function

        Private Function IsAdministrator(ByVal ID As Integer) As Boolean
            Return CInt(EasyDB.Main.GetSingleValue("Select FAdmin from t_User Where FID=@p0", If(ID = 0, UserID, ID))) = 1
        End Function

        ''' <summary>An administrator may do all, others what t_UserRight grants them.</summary>
        Private Function HasRight(ByVal Right As String, ByVal ID As Integer) As Boolean
            Return IsAdministrator(ID) OrElse CInt(EasyDB.Main.GetSingleValue("Select count(*) from t_UserRight Where FUserID=@p0 And FRight=@p1", If(ID = 0, UserID, ID), Right)) > 0
        End Function

        Private Function Granted(ByVal Allowed As Boolean, ByVal ShowMessage As Boolean, ByVal Message As String) As Boolean
            If Not Allowed AndAlso ShowMessage Then MsgBox(Message, MsgBoxStyle.Exclamation, "提示")
            Return Allowed
        End Function

        ''' <summary>The next key of a table: the largest one plus 1.</summary>
        Public Function GetDBKey(ByVal TableName As String, ByVal FieldName As String, ByVal ParamArray Options() As Object) As Integer
            Return CInt(EasyDB.Main.GetSingleValue("Select coalesce(max(" & FieldName & "),0)+1 from " & TableName))
        End Function

        ''' <summary>A new bill number: the template, today's date and a number counted on from the day's last.</summary>
        Public Function GetBillNo(ByVal TemplateID As String, ByVal ParamArray Options() As Object) As String
            Dim Table As String = EasyDB.Main.GetSingleValue("Select FBaseTable from t_Template Where FTemplateID=@p0", TemplateID)
            Dim Prefix As String = TemplateID & Format(GetServerDate(), "yyyyMMdd")
            Dim Last As String = EasyDB.Main.GetSingleValue("Select max(FBillNo) from " & Table & " Where FBillNo like @p0", Prefix & "%") & ""
            Return Prefix & Format(Val(Mid(Last, Prefix.Length + 1)) + 1, "0000")
        End Function

        Public Function ReadPublicValue(ByVal Name As String, ByVal DefaultValue As Object) As Object
            Dim Value As Object = EasyDB.Main.GetSingleValue("Select FValue from t_PublicValue Where FName=@p0", Name)
            Return If(Value Is Nothing, DefaultValue, Value)
        End Function

        Public Sub SavePublicValue(ByVal Name As String, ByVal Value As Object)
            EasyDB.Main.Execute("Delete from t_PublicValue Where FName=@p0", Name)
            EasyDB.Main.Execute("Insert into t_PublicValue(FName,FValue)Values(@p0,@p1)", Name, CStr(Value))
        End Sub

        ''' <summary>A value kept in this machine's settings file.</summary>
        Public Function ReadLocalValue(ByVal Name As String, ByVal DefaultValue As Object) As Object
            If IO.File.Exists(LocalFile) Then
                For Each Line As String In IO.File.ReadAllLines(LocalFile)
                    If Line.StartsWith(Name & "=") Then Return Line.Substring(Name.Length + 1)
                Next
            End If
            Return DefaultValue
        End Function

        Public Sub SaveLocalValue(ByVal Name As String, ByVal Value As Object)
            Dim Lines As New List(Of String)(If(IO.File.Exists(LocalFile), IO.File.ReadAllLines(LocalFile), New String() {}))
            Lines.RemoveAll(Function(Line) Line.StartsWith(Name & "="))
            Lines.Add(Name & "=" & CStr(Value))
            IO.File.WriteAllLines(LocalFile, Lines)
        End Sub

        Public Sub WriteOperateLog(ByVal Text As String, ByVal Kind As Integer)
            EasyDB.Main.Execute("Insert into t_OperateLog(FUserID,FDate,FText,FKind)Values(@p0,now(),@p1,@p2)", UserID, Text, Kind)
        End Sub

        ''' <summary>
        ''' Makes a new account database as a copy of this one and goes on in it, the old one kept as
        ''' ConnectionHistoryAccount; OnAfterCreateAccountDB carries the balances over in a
        ''' transaction. Where it fails, the new database is dropped and the old one used again.
        ''' </summary>
        Public Sub CreateAccountDB()
            Dim Cnn As EasyDB = EasyDB.Main
            Dim Old As New NpgsqlConnectionStringBuilder(Cnn.ConnectionString)
            Dim Server As New NpgsqlConnectionStringBuilder(Old.ConnectionString) With {.Database = "postgres"}
            Dim NewAccount As New NpgsqlConnectionStringBuilder(Old.ConnectionString) With {.Database = Old.Database & "_" & Format(Now, "yyyyMMddHHmmss")}
            Cnn.Open(Server.ConnectionString)
            Cnn.Execute("Create Database " & NewAccount.Database & " Template " & Old.Database)
            Cnn.Open(NewAccount.ConnectionString)
            Dim e As New EventHandler.AfterCreateAccountDBEventArgs With {.StartDate = Format(GetServerDate(), "yyyy-MM-dd"), .ConnectionHistoryAccount = New EasyDB(Old.ConnectionString)}
            Cnn.BeginTrans()
            Try
                EventHandler.DoAfterCreateAccountDB(e)
                Cnn.CommitTrans()
                MsgBox("新帐套" & NewAccount.Database & "已建立。", MsgBoxStyle.Information, "提示")
            Catch ex As Exception
                If Cnn.TransBegined Then Cnn.RollbackTrans()
                Cnn.Open(Server.ConnectionString)
                Cnn.Execute("Drop Database " & NewAccount.Database)
                Cnn.Open(Old.ConnectionString)
                MsgBox("建立新帐套失败：" & ex.Message, MsgBoxStyle.Exclamation, "提示")
            End Try
        End Sub
    End Class

    Public Class EventHandler
        Public Class CommandClickEventArgs
            Inherits System.EventArgs
            Public UnDoDefault As Boolean
        End Class

        Public Class AfterCreateAccountDBEventArgs
            Inherits System.EventArgs
            ''' <summary>The first day of the new account, yyyy-MM-dd.</summary>
            Public StartDate As String
            Public ProgressText As String
            Public ConnectionHistoryAccount As EasyDB
        End Class

        Public Event OnAboutClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)
        Public Event OnAfterCreateAccountDB(ByVal sender As Object, ByVal e As AfterCreateAccountDBEventArgs)

        Public Sub RaiseOnAboutClick()
            Dim e As New CommandClickEventArgs
            RaiseEvent OnAboutClick(Me, e)
            If Not e.UnDoDefault Then ShowAbout()
        End Sub

        Friend Sub DoAfterCreateAccountDB(ByVal e As AfterCreateAccountDBEventArgs)
            RaiseEvent OnAfterCreateAccountDB(Me, e)
        End Sub
    End Class
End Namespace
