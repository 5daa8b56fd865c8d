Imports BQAccounting2017
Imports AjaxControlToolkit
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQCoreWebBusiness
Imports BQCoreWebCommon
Imports System.Drawing
Imports System.Math
Imports WebSuite.FinancialsAccount
Imports WebSuite.AP
Partial Public Class AccountJournal
	Inherits BasePage

#Region " Private Variables "
#End Region

#Region " Adapters "
	''' <summary>
	''' Update APTransaction table
	''' </summary>
	''' <param name="pAPTransactionID">Transaction ID to be saved</param>
	''' <remarks></remarks>
	Private Sub fp_UpdateAdapter(ByRef pAPTransactionID As String)
		Try
			'Get APTransaction data adapter
			daAPTransaction_Update = CType(Session("daAPTransaction_Update_AJ"), OleDb.OleDbDataAdapter)
			dsAP = New DataSet()

			' Fill the data set
			daAPTransaction_Update.Fill(dsAP, "APTransaction_1")

			Dim strSQLString As String = "SELECT * FROM APTransactionTable WHERE APTransactionID=" & _
							 If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & Guid.Parse(pAPTransactionID).ToString("D") & "}}", " '{" & Replace(pAPTransactionID, "'", "''") & "}'") & ";"
			daAPTransaction_Update.SelectCommand.CommandText = strSQLString

			' Reset the APTransaction table
			dsAP.Tables("APTransaction_1").Clear()

			' Fill the APTransaction table to the latest
			daAPTransaction_Update.Fill(dsAP, "APTransaction_1")

			Dim drAPTransaction() As DataRow
			drAPTransaction = dsAP.Tables("APTransaction_1").Select("APTransactionID='" & pAPTransactionID & "'")
			If drAPTransaction.Length > 0 Then
				' Update APTransaction table
				drAPTransaction(0).BeginEdit()
				'Get the changes from state maintainence table
				Dim drNewAPTransaction() As DataRow
				drNewAPTransaction = CType(ViewState("APTransaction"), DataTable).Select("APTransactionID='" & pAPTransactionID & "'")
				For Each col As DataColumn In dsAP.Tables("APTransaction_1").Columns
					If col.Caption.ToUpper = "TRANSACTIONTYPE" Then
						drAPTransaction(0)("TRANSACTIONTYPE") = drNewAPTransaction(0)("Type")
					ElseIf col.Caption.ToUpper = "TRANSACTIONDATE" Then
						drAPTransaction(0)("TRANSACTIONDATE") = drNewAPTransaction(0)("Transaction Date")
					ElseIf col.Caption.ToUpper = "PAYEEID" Then
						drAPTransaction(0)("PAYEEID") = drNewAPTransaction(0)("PAYEE")
					ElseIf col.Caption.ToUpper = "TRANSACTIONMEMO" Then
						drAPTransaction(0)("TRANSACTIONMEMO") = drNewAPTransaction(0)("TRANSACTION MEMO")
					ElseIf col.Caption.ToUpper = "LINKEDRECORDID" Then
						'no need to insert linked record id
					Else
						drAPTransaction(0)(col.Caption) = drNewAPTransaction(0)(col.Caption)
					End If
				Next
				drAPTransaction(0).EndEdit()

				daAPTransaction_Update.Update(drAPTransaction)
			Else
				' Add a new APTransaction row
				Dim drNewRow As DataRow = dsAP.Tables("APTransaction_1").NewRow
				drNewRow.BeginEdit()
				'Get the changes from state maintainence table
				Dim drNewAPTransaction() As DataRow
				drNewAPTransaction = CType(ViewState("APTransaction"), DataTable).Select("APTransactionID='" & pAPTransactionID & "'")
				For Each col As DataColumn In dsAP.Tables("APTransaction_1").Columns
					If col.Caption.ToUpper = "TRANSACTIONTYPE" Then
						drNewRow("TRANSACTIONTYPE") = drNewAPTransaction(0)("Type")
					ElseIf col.Caption.ToUpper = "TRANSACTIONDATE" Then
						drNewRow("TRANSACTIONDATE") = drNewAPTransaction(0)("Transaction Date")
					ElseIf col.Caption.ToUpper = "PAYEEID" Then
						drNewRow("PAYEEID") = drNewAPTransaction(0)("PAYEE")
					ElseIf col.Caption.ToUpper = "TRANSACTIONMEMO" Then
						drNewRow("TRANSACTIONMEMO") = drNewAPTransaction(0)("TRANSACTION MEMO")
					ElseIf col.Caption.ToUpper = "LINKEDRECORDID" Then
						'no need to insert linked record id
					Else
						drNewRow(col.Caption) = drNewAPTransaction(0)(col.Caption)
					End If
				Next
				drNewRow.EndEdit()
				dsAP.Tables("APTransaction_1").Rows.Add(drNewRow)

				daAPTransaction_Update.Update(dsAP.Tables("APTransaction_1"))
			End If

		Catch ex As Exception
			gp_LogExceptionHandler(ex)
		End Try
	End Sub
	''' <summary>
	''' Update APTransactionDetails table
	''' </summary>
	''' <param name="pAPTransactionID">Transaction ID of the record</param>
	''' <remarks></remarks>
	Private Sub fp_UpdateAdapter_Details(ByRef pAPTransactionID As String)
		Try
			'Get APTransactionDetails data adapter
			daAPTransactionDetails_Update = CType(Session("daAPTransactionDetails_Update_AJ"), OleDb.OleDbDataAdapter)
			dsAP = New DataSet()

			' Fill the data set
			daAPTransactionDetails_Update.Fill(dsAP, "APTransactionDetails_1")

			'Reset the APTransactionDetails table
			gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), "delete from APTransactionDetails where ApTransactionID= '{" & Replace(pAPTransactionID, "'", "''") & "}'")
			If Not dsAP.Tables("APTransaction") Is Nothing Then
				dsAP.Tables("APTransaction").Select("ApTransactionID= '" & pAPTransactionID & "'")(0).Delete()
				dsAP.Tables("APTransaction").AcceptChanges()
			End If
			Dim strSQLString As String = "SELECT * FROM APTransactionDetails WHERE 1=2;"
			daAPTransactionDetails_Update.SelectCommand.CommandText = strSQLString
			If Not dsAP.Tables("APTransactionDetails_1") Is Nothing Then
				dsAP.Tables("APTransactionDetails_1").Clear()
			End If

			' Fill the APTransactionDetails table
			daAPTransactionDetails_Update.Fill(dsAP, "APTransactionDetails_1")

			'Insert APTransactionDetails data for the APTransactionID
			Dim drAPDetails() As DataRow, drAPDetail As DataRow, drNewRow As DataRow
			drAPDetails = CType(Session("APTransactionDetails_AJ"), DataTable).Select("APTransactionID='" & pAPTransactionID & "'")

			For Each drAPDetail In drAPDetails
				drNewRow = dsAP.Tables("APTransactionDetails_1").NewRow
				drNewRow.BeginEdit()
				For Each col As DataColumn In dsAP.Tables("APTransactionDetails_1").Columns
					If CType(Session("APTransactionDetails_AJ"), DataTable).Columns.Contains(col.Caption) Then
						drNewRow(col.Caption) = drAPDetail(col.Caption)
					End If
				Next
				drNewRow.EndEdit()
				dsAP.Tables("APTransactionDetails_1").Rows.Add(drNewRow)
			Next

			daAPTransactionDetails_Update.Update(dsAP.Tables("APTransactionDetails_1"))

		Catch ex As Exception
			gp_LogExceptionHandler(ex)
			Throw
		End Try
	End Sub
#End Region

#Region "Common : helpers and flash"
#Region "fp_UpdateChildGrid"
    ''' <summary>
    ''' Collects all changes into the APTransactionDetails table
    ''' </summary>
    ''' <remarks></remarks>
	Private Sub fp_UpdateChildGridTable(ByVal pGridrow As System.Web.UI.WebControls.DataGridItem, Optional ByVal IsApDetailsExist As Boolean = True)
		Try

			Dim pParentAPTransactionID As String ' Holds the PrimaryKey for the Transaction Record currently viewed by the user
			Dim pGridSplitAccount As System.Web.UI.WebControls.DataGrid
			Dim pAccountType As String
			Dim pstrTransType As TransactionType
			Dim dr As DataRow
			Dim i, k As Integer
			Dim pdecAmount As Decimal
			Dim pAPTransDetailID As String
			Dim pDebitID As String
			Dim pCreditID As String
			Dim pTextbox As System.Web.UI.WebControls.TextBox

			'Exit the sub if nothing was selected from the grid
			If pGridrow Is Nothing Then
				Exit Sub
			End If

			Me.ViewState("AmountMissing") = False

			' //Identify the amount
			If ViewState("AmountIn") Is Nothing Then
				If Not String.IsNullOrEmpty(CType(pGridrow.FindControl("txtIncrease"), TextBox).Text) AndAlso String.IsNullOrEmpty(CType(pGridrow.FindControl("txtDecrease"), TextBox).Text) Then
					Me.ViewState("AmountIn") = "Increase"
				Else
					Me.ViewState("AmountIn") = "Decrease"
				End If
			End If

			pAccountType = ""

			pGridSplitAccount = Nothing
			'Get the value of the variable that holds the PrimaryKey of the Transaction Record currently viewed by the user
			pGridSplitAccount = CType(pGridrow.FindControl("gridSplitAccount"), DataGrid)
			mdlWebUI.SetVisibilityCssStyle(pGridSplitAccount, True)
			' This key is required, irrespective of the whether current page require it or not
			pParentAPTransactionID = mdlGProc.gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)
			pstrTransType = gf_CleanTransactionType(pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)

			' Counter to count the number of AP/AR lines
			AP_AP_AccountCtr = 0

			If Not Session("APTransactionDetails_AJ") Is Nothing Then

				'Filter rows to those that have the selected APTransactionID
				fp_APDetailsFilter(pParentAPTransactionID)

				' To maintain the amount column
				fp_UpdateAmountColumn(pstrTransType, pGridrow)

				If dt_SplitGridDetails.Rows.Count > 0 Then
					If pGridSplitAccount.Items.Count = 0 Then fp_BindGrid(fp_ExcludeParentEntries(dt_SplitGridDetails), pGridSplitAccount, "")

					' To update the APTransactionDetails Table
					fp_AcceptChangesIntoChildGrid(pGridrow, pGridSplitAccount)

					ViewState("DeleteLineItemOperation") = False

					' This will delete the account line
					If hdnDeleteLintItemIDs.Value <> "" Then
						' Delete Account Line
						fp_DeleteAccountLine()
						ViewState("DeleteLineItemOperation") = True
					End If

					k = 0

					For i = 0 To pGridSplitAccount.Items.Count - 1

						pTextbox = CType(pGridSplitAccount.Items(i).FindControl("txtAmount"), TextBox)
						pAPTransDetailID = mdlGProc.gf_CleanedHTMLDecode(pGridSplitAccount.Items(i).Cells(gp_GetCellIndex(pGridSplitAccount, "APTransDetailID")).Text & "")

						If String.IsNullOrEmpty(pAPTransDetailID) Then
							If (pTextbox.Text = "" Or CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value = "") Then Continue For
							'A new row to be added to the underlying datatable
							dr = dt_SplitGridDetails.NewRow()
							dt_SplitGridDetails.Rows.Add(dr)
							dt_SplitGridDetails.AcceptChanges()
						End If

						If k < dt_SplitGridDetails.Rows.Count AndAlso Not IsDBNull(dt_SplitGridDetails.Rows(k)("TransactionType")) AndAlso dt_SplitGridDetails.Rows(k)("TransactionType") = TransactionType.JRNL_PARENT_ENTRY Then
							k += 1
						End If

						If Not String.IsNullOrEmpty(pAPTransDetailID) Then
							If dt_SplitGridDetails.Rows.Count = k Then Continue For
							dt_SplitGridDetails.Rows(k)("APTransDetailID") = pAPTransDetailID
							If ViewState("DeleteLineItemOperation") IsNot Nothing AndAlso ViewState("DeleteLineItemOperation") = True AndAlso IsDeletedLineItem(pAPTransDetailID) Then
								Continue For
							End If
						Else
							'generate a unique guid batch id
							dt_SplitGridDetails.Rows(k)("APTransDetailID") = Guid.NewGuid.ToString
							dt_SplitGridDetails.Rows(k)("LastUpdated") = Date.UtcNow
							dt_SplitGridDetails.Rows(k)("LastUpdatedBy") = Session("gs_UserID")
							dt_SplitGridDetails.Rows(k)("CreatedOn") = Date.UtcNow
						End If

						dt_SplitGridDetails.Rows(k)("APTransactionID") = pParentAPTransactionID

						'Get PayeeID from parent grid control that is in the context.
						dt_SplitGridDetails.Rows(k)("PayeeID") = CType(pGridrow.FindControl("hdnPayeeID"), HiddenField).Value
						'assign payee type.
						If CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
							dt_SplitGridDetails.Rows(k)("PayeeType") = PayeeType.EMPLOYEE
						ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
							dt_SplitGridDetails.Rows(k)("PayeeType") = PayeeType.VENDOR
						ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
							dt_SplitGridDetails.Rows(k)("PayeeType") = PayeeType.CLIENT
						Else
							dt_SplitGridDetails.Rows(k)("PayeeType") = DBNull.Value
						End If

						dt_SplitGridDetails.Rows(k)("TransactionType") = pstrTransType
						dt_SplitGridDetails.Rows(k)("TransactionDate") = CType(pGridrow.FindControl("txtTransDate"), TextBox).Text

						If CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value = "" Then
							CType(pGridSplitAccount.Items(i).FindControl("txtSplitAccountID"), TextBox).Focus()
							Me.ViewState("AccountMissing") = True
							Exit Sub
						Else
							If CType(pGridSplitAccount.Items(i).FindControl("hdnfGNJRNLNEGADJ"), HiddenField).Value <> "" Then
								fGNJRNLNEGADJ += Convert.ToDouble(CType(CType(pGridSplitAccount.Items(i).FindControl("hdnfGNJRNLNEGADJ"), HiddenField).Value, Decimal))
							End If
						End If

						' All values i the dataset are asumed positive, so when we insert the value from the screen the AMount field in the grid
						' we assume the value is not negative
						' that is why __AmountIn variable is used.
						' Get The Amount


						pdecAmount = 0
						pTextbox.Text = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pTextbox.Text)
						If pTextbox.Text <> "" Then
							pdecAmount = pTextbox.Text
						Else
							Me.ViewState("AmountMissing") = True
						End If

						' Each row from the credit/debit grid contains the hdnCreditID or hdnDebitID hidden fields - not the parent
						pDebitID = CType(pGridSplitAccount.Items(i).FindControl("hdnDebitAccountID"), HiddenField).Value
						pCreditID = CType(pGridSplitAccount.Items(i).FindControl("hdnCreditAccountID"), HiddenField).Value

						' if the Debit Button is checked, then the default value is Debit
						' Based on the property that keeps the record of the amount coloumn of the parent row.
						' Save the value into splitted grid.
						If Not ViewState("fIsDebitAccount") Is Nothing AndAlso ViewState("fIsDebitAccount") = True Then
							If ViewState("AmountIn") IsNot Nothing AndAlso ViewState("AmountIn") <> "Decrease" Then
								If (pdecAmount) < 0 Then
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = DBNull.Value
								Else
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = DBNull.Value
								End If
							Else
								If pdecAmount >= 0 Then
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = DBNull.Value
								Else
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = DBNull.Value
								End If
							End If

						Else
							' if the credit button is checked, then the default value is credit
							' Based on the property in that keeps the record of the amount column of the parent row. 
							' Save the value into the dataset
							If ViewState("AmountIn") IsNot Nothing AndAlso ViewState("AmountIn") <> "Decrease" Then
								If pdecAmount >= 0 Then
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = DBNull.Value
								Else
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = DBNull.Value
								End If
							Else
								If pdecAmount >= 0 Then
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = DBNull.Value
								Else
									dt_SplitGridDetails.Rows(k)("DebitAccountID") = CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
									dt_SplitGridDetails.Rows(k)("DebitAmount") = pdecAmount
									dt_SplitGridDetails.Rows(k)("CreditAccountID") = DBNull.Value
									dt_SplitGridDetails.Rows(k)("CreditAmount") = DBNull.Value
								End If
							End If

						End If
						' Save the Amount
						dt_SplitGridDetails.Rows(k)("Amount") = pdecAmount
						fd_TotalSplitLineItemAmount += dt_SplitGridDetails.Rows(k)("Amount")

						'********************************************
						'' Enter the account Account  ......
						'********************************************
						' Enter the Account ID
						dt_SplitGridDetails.Rows(k)("Account") = _
						CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
						dt_SplitGridDetails.Rows(k)("ThisAccountID") = _
						CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value
						' ACCOUNT MEMO
						dt_SplitGridDetails.Rows(k)("TransactionMemo") = _
						CType(pGridSplitAccount.Items(i).FindControl("txtSplitMemo"), TextBox).Text
						' REFERENCE
						dt_SplitGridDetails.Rows(k)("Ref") = CType(pGridrow.FindControl("txtRefernce"), TextBox).Text

						'*****************************************
						' PAYOR
						'*****************************************
						pAccountType = CType(pGridSplitAccount.Items(i).FindControl("hdnAccountType"), HiddenField).Value
						If String.IsNullOrEmpty(pAccountType) Then
							pAccountType = mdlAP.gf_GetAccountTypeNameofAccount(CType(pGridSplitAccount.Items(i).FindControl("hdnSplitAccountID"), HiddenField).Value)
							CType(pGridSplitAccount.Items(i).FindControl("hdnAccountType"), HiddenField).Value = pAccountType
						End If
						If pAccountType.ToUpper = "ACCOUNTS PAYABLE" Then
							If String.IsNullOrEmpty(CType(pGridSplitAccount.Items(i).FindControl("txtSplitPayeeID"), TextBox).Text) Then
								Me.ViewState("APVendorMissing") = True
							Else
								dt_SplitGridDetails.Rows(k)("AccountLineID") = CType(pGridSplitAccount.Items(i).FindControl("txtSplitPayeeID"), TextBox).Text
							End If
							AP_AP_AccountCtr += 1
						ElseIf pAccountType.ToUpper = "ACCOUNTS RECEIVABLE" Then
							If String.IsNullOrEmpty(CType(pGridSplitAccount.Items(i).FindControl("txtSplitProjectID"), TextBox).Text) Then
								Me.ViewState("ARProjectMissing") = True
							Else
								dt_SplitGridDetails.Rows(k)("AccountLineID") = CType(pGridSplitAccount.Items(i).FindControl("txtSplitProjectID"), TextBox).Text
							End If
							AP_AP_AccountCtr += 1
						Else
							dt_SplitGridDetails.Rows(k)("AccountLineID") = DBNull.Value
						End If
						k += 1
					Next
					Session("APTransactionDetails_AJ") = dt_SplitGridDetails
				End If
			End If

		Catch ex As Exception
			gp_LogExceptionHandler(ex)
		End Try
	End Sub
#Region "fp_DeleteAccountLine"
	''' <summary>
	''' Deletes the account lines listed in hdnDeleteLintItemIDs from the APTransactionDetails table
	''' </summary>
	''' <remarks></remarks>
	Private Sub fp_DeleteAccountLine()
		Try
			Dim strSplited() As String = hdnDeleteLintItemIDs.Value.Split(Chr(254))
			Dim dv As New DataView(dt_SplitGridDetails)
			For i = 0 To strSplited.Length - 1
				dt_SplitGridDetails.Select("APTransDetailID='" & strSplited(i) & "'")(0).Delete()
			Next
			dt_SplitGridDetails.AcceptChanges()
			Session("APTransactionDetails_AJ") = dt_SplitGridDetails

		Catch ex As Exception
			gp_LogExceptionHandler(ex)
		End Try
	End Sub
#End Region
#End Region
	''' <summary>
	''' Gets the address for the PayeeID from Employee, Client and ClientContact tables
	''' </summary>
	''' <param name="PayeeID">PayeeID</param>
	''' <returns>DataTable</returns>
	''' <remarks>PayeeID can be represent the Employee, Client or ClientContact tables</remarks>
	Private Function ff_GetPayeeAddress(ByVal PayeeID As String) As DataTable
		Dim dtPayeeAddress As DataTable
		Try
			Dim _query As String = String.Empty
			_query = "select e.EmpCompany as company,e.EmpStreet as street1,e.EmpStreet2 as street2,e.EmpCity as city,e.EmpState as state,e.EmpZip as zip,e.EmpCountry as country,e.EmpFName AS FName,e.EmpMI AS MI,e.EmpLName AS LName from Employee as e where e.EmployeeID='" & Replace(PayeeID, "'", "''") & "'"
			_query = _query & " union "
			_query = _query & "select c.ClientCompany as company,c.ClientStreet as street1,c.ClientStreet2 as street2,c.ClientCity as city,c.ClientState as state, c.ClientZip as zip,c.ClientCountry as country,c.ClientFName AS FName,c.ClientMI AS MI,c.ClientLName AS LName from Client as c where c.ClientID='" & Replace(PayeeID, "'", "''") & "'"
			_query = _query & " union "
			_query = _query & "select cc.CliConCompany as company,cc.CliConStreet as street1,cc.CliConStreet2 as street2,cc.CliConCity as city,cc.CliConState as state,cc.CliConZip as zip,cc.CliConCountry as country,cc.CliConFName AS FName,cc.CliConMI AS MI,cc.CliConLName as LName from ClientContact as cc where cc.CliConID='" & Replace(PayeeID, "'", "''") & "'"
			dtPayeeAddress = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), _query)
			Return dtPayeeAddress
		Catch ex As Exception
			gp_LogExceptionHandler(ex)
		End Try
	End Function
#End Region

End Class
