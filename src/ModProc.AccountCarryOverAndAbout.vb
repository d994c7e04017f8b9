' Carries balances into a freshly created account database and shows the about dialog from each
' module. After the account database is created, each kind of balance (stock per storage, then
' payables, receivables, borrowings, lendings, then cash and bank accounts) is read by a stored
' procedure run on Cnn from e.StartDate onward. For every returned row, the balance from before
' the start date is written back to e.ConnectionHistoryAccount as its closing figure. Cnn receives
' that figure as the opening value and the remaining balance as the current value. Triggers on
' each written table are switched off before its section and back on after it, so the sections
' must keep this order.
Imports Easy.Win.EasyBase
Imports System.Data.SqlClient
Imports Easy.Win.DB
Imports System.Data
Imports Easy.Win.EasyUser
Imports Easy.Win.MainMenu

Partial Module ModProc
	Private Sub UserEvent_OnAfterCreateAccountDB(sender As Object, e As Easy.Win.EasyUser.EventHandler.AfterCreateAccountDBEventArgs) Handles UserEvent.OnAfterCreateAccountDB
		'更新起帐数据
		Dim dtStorage As DataTable
		Dim dt As DataTable
		Dim drStorage, dr As DataRow
		Dim cmd As SqlCommand
		Dim da As SqlDataAdapter
		Dim n As Integer
		' Storages are read once up front; each one drives its own stock query and a
		' delete-and-reinsert of its Materiel_Stock rows.
		dtStorage = Cnn.GetDataTable("Select FID,FName from Base_Storage")
		''暂时关闭库存自动计算触发器
		Cnn.Execute("ALTER TABLE Materiel_Stock Disable TRIGGER ALL")
		For Each drStorage In dtStorage.Rows
			e.ProgressText = "正在统计【" & drStorage("FName") & "】的库存数据..."
			' The connection and transaction are assigned before DeriveParameters, which asks the
			' server for the procedure's parameter list through that connection; SqlClient refuses
			' a command that lacks the transaction while its connection has a pending local
			' transaction.
			cmd = New SqlCommand("GET_Materiel_InOut_Color_Size")
			cmd.Connection = Cnn.Connection
			cmd.Transaction = Cnn.Transaction
			cmd.CommandType = CommandType.StoredProcedure
			' A timeout of 0 removes the time limit, so a long summary over many materials is not
			' cut off.
			cmd.CommandTimeout = 0
			SqlCommandBuilder.DeriveParameters(cmd)
			cmd.Parameters("@ID").Value = 0
			cmd.Parameters("@NodeKey").Value = ""
			cmd.Parameters("@StockID").Value = drStorage("FID")
			cmd.Parameters("@startDate").Value = e.StartDate
			' The far-off end date leaves the period open from e.StartDate onward.
			cmd.Parameters("@endDate").Value = "2999-12-31"
			dt = New DataTable()
			da = New SqlDataAdapter(cmd)
			da.Fill(dt)

			' Existing rows for this storage are wiped in Cnn first, so afterwards it holds
			' exactly the material, color and size combinations the procedure returned; any other
			' combination loses its stock row.
			Cnn.Execute("Delete from Materiel_Stock Where FStorageID=" & drStorage("FID"))

			' n is the 1-based position shown in the progress text; with 3 rows it reads 1/3, 2/3,
			' 3/3.
			n = 1
			For Each dr In dt.Rows
				e.ProgressText = "正在更新【" & drStorage("FName") & "】的库存结转数据" & n & "/" & dt.Rows.Count & "..."
				n += 1
				' Example: a row with Before_Number 10, Before_Money 50, Less_Number 4 and
				' Less_Money 20 sets the history row to 10 and 50. The insert below then gives Cnn
				' an opening 10 and 50 with a current stock of 4 and 20. The history update only
				' changes an existing row matching material, color, size and storage, and never
				' creates one.
				e.ConnectionHistoryAccount.Execute("Update Materiel_Stock set FStockNumber=" & dr("Before_Number") & _
				 ",FStockMoney=" & dr("Before_Money") & _
				 " Where FMaterielID=" & dr("FMaterielID") & _
				 " And FColorID=" & dr("FColorID") & _
				 " And FSizeID=" & dr("FSizeID") & _
				 " And FStorageID=" & drStorage("FID")
				)
				Cnn.Execute("Insert Into Materiel_Stock(FStorageID,FMaterielID,FColorID,FSizeID,FInitNumber,FInitMoney,FStockNumber,FStockMoney)" & _
				 "Values(" & drStorage("FID") & "," & dr("FMaterielID") & "," & dr("FColorID") & "," & dr("FSizeID") & "," & dr("Before_Number") & "," & dr("Before_Money") & "," & dr("Less_Number") & "," & dr("Less_Money") & ")"
				)
			Next
			' Each storage gets a new command, adapter and table, released here before the next
			' pass reuses the variables.
			dt.Dispose()
			dt = Nothing
			cmd.Dispose()
			cmd = Nothing
			da.Dispose()
			da = Nothing
		Next
		dtStorage.Dispose()
		dtStorage = Nothing
		Cnn.Execute("ALTER TABLE Materiel_Stock Enable TRIGGER ALL")

		e.ProgressText = "正在统计应付款..."
		' This one client trigger stays off across the payable, receivable, borrow and lend
		' sections, which all update Base_Client on Cnn, and is switched back on only after the
		' lend loop.
		Cnn.Execute("ALTER TABLE Base_Client Disable TRIGGER t_I_SynEditOnClient")
		cmd = New SqlCommand("GET_Pay_InOut")
		cmd.Connection = Cnn.Connection
		cmd.Transaction = Cnn.Transaction
		cmd.CommandType = CommandType.StoredProcedure
		cmd.CommandTimeout = 0
		SqlCommandBuilder.DeriveParameters(cmd)
		cmd.Parameters("@ID").Value = 0
		cmd.Parameters("@NodeKey").Value = ""
		cmd.Parameters("@CustomFilter").Value = ""
		cmd.Parameters("@startDate").Value = e.StartDate
		cmd.Parameters("@endDate").Value = "2999-12-31"
		dt = New DataTable()
		da = New SqlDataAdapter(cmd)
		da.Fill(dt)

		n = 1
		For Each dr In dt.Rows
			e.ProgressText = "正在更新结转应付款数据" & n & "/" & dt.Rows.Count & "..."
			n += 1
			' The history account keeps the pre-start balance as its closing payable, while Cnn
			' takes that same figure as the opening payable and Less_Money as the current one.
			' Suppliers are matched on FProviderID, while the later client sections use FClientID.
			e.ConnectionHistoryAccount.Execute("Update Base_Client set FLessPayable=" & dr("Before_LessMoney") & _
			 " Where FID=" & dr("FProviderID")
			)
			Cnn.Execute("Update Base_Client set FInitPayable=" & dr("Before_LessMoney") & _
			 ",FLessPayable=" & dr("Less_Money") & _
			 " Where FID=" & dr("FProviderID")
			)
		Next
		dt.Dispose()
		dt = Nothing
		cmd.Dispose()
		cmd = Nothing
		da.Dispose()
		da = Nothing

		' Receivables follow the payable pattern with the receivable columns.
		e.ProgressText = "正在统计应收款..."
		cmd = New SqlCommand("GET_Gather_InOut")
		cmd.Connection = Cnn.Connection
		cmd.Transaction = Cnn.Transaction
		cmd.CommandType = CommandType.StoredProcedure
		cmd.CommandTimeout = 0
		SqlCommandBuilder.DeriveParameters(cmd)
		cmd.Parameters("@ID").Value = 0
		cmd.Parameters("@NodeKey").Value = ""
		cmd.Parameters("@CustomFilter").Value = ""
		cmd.Parameters("@startDate").Value = e.StartDate
		cmd.Parameters("@endDate").Value = "2999-12-31"
		dt = New DataTable()
		da = New SqlDataAdapter(cmd)
		da.Fill(dt)

		n = 1
		For Each dr In dt.Rows
			e.ProgressText = "正在更新结转应收款数据" & n & "/" & dt.Rows.Count & "..."
			n += 1
			e.ConnectionHistoryAccount.Execute("Update Base_Client set FLessReceivable=" & dr("Before_LessMoney") & _
			 " Where FID=" & dr("FClientID")
			)
			Cnn.Execute("Update Base_Client set FInitReceivable=" & dr("Before_LessMoney") & _
			 ",FLessReceivable=" & dr("Less_Money") & _
			 " Where FID=" & dr("FClientID")
			)
		Next
		dt.Dispose()
		dt = Nothing
		cmd.Dispose()
		cmd = Nothing
		da.Dispose()
		da = Nothing

		' Borrowings and lendings repeat the same steps with their own procedure and columns. They
		' set no progress text before the query, so the receivable message stays on screen while
		' the procedure runs.
		cmd = New SqlCommand("GET_Borrow_InOut")
		cmd.Connection = Cnn.Connection
		cmd.Transaction = Cnn.Transaction
		cmd.CommandType = CommandType.StoredProcedure
		cmd.CommandTimeout = 0
		SqlCommandBuilder.DeriveParameters(cmd)
		cmd.Parameters("@ID").Value = 0
		cmd.Parameters("@NodeKey").Value = ""
		cmd.Parameters("@CustomFilter").Value = ""
		cmd.Parameters("@startDate").Value = e.StartDate
		cmd.Parameters("@endDate").Value = "2999-12-31"
		dt = New DataTable()
		da = New SqlDataAdapter(cmd)
		da.Fill(dt)

		n = 1
		For Each dr In dt.Rows
			e.ProgressText = "正在更新结转借入款数据" & n & "/" & dt.Rows.Count & "..."
			n += 1
			e.ConnectionHistoryAccount.Execute("Update Base_Client set FLessBorrow=" & dr("Before_LessMoney") & _
			 " Where FID=" & dr("FClientID")
			)
			Cnn.Execute("Update Base_Client set FInitBorrow=" & dr("Before_LessMoney") & _
			 ",FLessBorrow=" & dr("Less_Money") & _
			 " Where FID=" & dr("FClientID")
			)
		Next
		dt.Dispose()
		dt = Nothing
		cmd.Dispose()
		cmd = Nothing
		da.Dispose()
		da = Nothing

		cmd = New SqlCommand("GET_Lend_InOut")
		cmd.Connection = Cnn.Connection
		cmd.Transaction = Cnn.Transaction
		cmd.CommandType = CommandType.StoredProcedure
		cmd.CommandTimeout = 0
		SqlCommandBuilder.DeriveParameters(cmd)
		cmd.Parameters("@ID").Value = 0
		cmd.Parameters("@NodeKey").Value = ""
		cmd.Parameters("@CustomFilter").Value = ""
		cmd.Parameters("@startDate").Value = e.StartDate
		cmd.Parameters("@endDate").Value = "2999-12-31"
		dt = New DataTable()
		da = New SqlDataAdapter(cmd)
		da.Fill(dt)

		n = 1
		For Each dr In dt.Rows
			e.ProgressText = "正在更新结转借出款数据" & n & "/" & dt.Rows.Count & "..."
			n += 1
			e.ConnectionHistoryAccount.Execute("Update Base_Client set FLessLend=" & dr("Before_LessMoney") & _
			 " Where FID=" & dr("FClientID")
			)
			Cnn.Execute("Update Base_Client set FInitLend=" & dr("Before_LessMoney") & _
			 ",FLessLend=" & dr("Less_Money") & _
			 " Where FID=" & dr("FClientID")
			)
		Next
		dt.Dispose()
		dt = Nothing
		cmd.Dispose()
		cmd = Nothing
		da.Dispose()
		da = Nothing
		Cnn.Execute("ALTER TABLE Base_Client Enable TRIGGER t_I_SynEditOnClient")


		'重新计算银行账户与现金账户余额
		Cnn.Execute("ALTER TABLE Base_Account Disable TRIGGER t_I_SynEditOnAccount")
		' Cash and bank balances go to Base_Account with its own trigger off. The history
		' account's FMoney gets the pre-start balance, and Cnn gets it as FInitMoney with
		' Less_Money as FMoney. No @CustomFilter is set here, unlike the client sections.
		cmd = New SqlCommand("GET_Account_InOut")
		cmd.Connection = Cnn.Connection
		cmd.Transaction = Cnn.Transaction
		cmd.CommandType = CommandType.StoredProcedure
		cmd.CommandTimeout = 0
		SqlCommandBuilder.DeriveParameters(cmd)
		cmd.Parameters("@ID").Value = 0
		cmd.Parameters("@NodeKey").Value = ""
		cmd.Parameters("@startDate").Value = e.StartDate
		cmd.Parameters("@endDate").Value = "2999-12-31"
		dt = New DataTable()
		da = New SqlDataAdapter(cmd)
		da.Fill(dt)

		n = 1
		For Each dr In dt.Rows
			e.ProgressText = "正在更新结转现金银行余额数据" & n & "/" & dt.Rows.Count & "..."
			n += 1
			e.ConnectionHistoryAccount.Execute("Update Base_Account set FMoney=" & dr("Before_LessMoney") & _
			 " Where FID=" & dr("FAccountID")
			)
			Cnn.Execute("Update Base_Account set FInitMoney=" & dr("Before_LessMoney") & _
			 ",FMoney=" & dr("Less_Money") & _
			 " Where FID=" & dr("FAccountID")
			)
		Next
		dt.Dispose()
		dt = Nothing
		cmd.Dispose()
		cmd = Nothing
		da.Dispose()
		da = Nothing
		Cnn.Execute("ALTER TABLE Base_Account Enable TRIGGER t_I_SynEditOnAccount")
	End Sub
	''' <summary>
	''' ShowDialog blocks until the about form closes, and only then is UnDoDefault set on the event
	''' args.
	''' </summary>
	Private Sub BaseEvent_OnAboutClick(sender As Object, e As Easy.Win.EasyBase.EventHandler.CommandClickEventArgs) Handles BaseEvent.OnAboutClick
		Dim frmT As frmAbout
		frmT = New frmAbout
		frmT.ShowDialog()
		frmT = Nothing
		e.UnDoDefault = True
	End Sub
	''' <summary>
	''' The bill, report and user variants repeat the base handler and differ only in the event
	''' source and its argument type.
	''' </summary>
	Private Sub BillEvent_OnAboutClick(sender As Object, e As Easy.Win.EasyBill.EventHandler.CommandClickEventArgs) Handles BillEvent.OnAboutClick
		Dim frmT As frmAbout
		frmT = New frmAbout
		frmT.ShowDialog()
		frmT = Nothing
		e.UnDoDefault = True
	End Sub
	Private Sub ReportEvent_OnAboutClick(sender As Object, e As Easy.Win.EasyReport.EventHandler.CommandClickEventArgs) Handles ReportEvent.OnAboutClick
		Dim frmT As frmAbout
		frmT = New frmAbout
		frmT.ShowDialog()
		frmT = Nothing
		e.UnDoDefault = True
	End Sub
	Private Sub UserEvent_OnAboutClick(sender As Object, e As Easy.Win.EasyUser.EventHandler.CommandClickEventArgs) Handles UserEvent.OnAboutClick
		Dim frmT As frmAbout
		frmT = New frmAbout
		frmT.ShowDialog()
		frmT = Nothing
		e.UnDoDefault = True
	End Sub

End Module
