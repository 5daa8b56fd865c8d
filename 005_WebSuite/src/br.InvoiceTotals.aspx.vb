Imports System.Threading
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail


Partial Public Class br
	Inherits BasePage

	''' <summary>
	''' Returns True when another non-joint transaction already uses the number. A failed query is
	''' logged and the function returns False.
	''' </summary>
	Private Function ff_IsDuplicateInvoice(ByVal strInvNum As String) As Boolean
		Dim li_Count As Integer
		Dim ls_SQL As String
		Try
			ls_SQL = "SELECT COUNT(*) FROM TransactionTable "
			' Rows marked as joint invoices (-1) are ignored. Quotes are doubled so the number
			' stays inside the SQL literal.
			ls_SQL = ls_SQL & " WHERE TransactionInvNum = '" & Replace(Trim(strInvNum), "'", "''") & "' AND TransactionJointInv <> -1;"

			li_Count = gf_ExecuteQueryScalar(ls_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Number")

			If li_Count > 0 Then Return True
		Catch ex As Exception
			gp_LogExceptionHandler(ex, False, "") ' render generic error message to the screen.
		Finally
		End Try
	End Function
	'---------------------------------------------------------------------------------------
	' Procedure	: fp_CalcInvTotals
	' Purpose	: Recalculates the billed, paid, credited, written off and owed totals of a
	'           : transaction and saves them.
	'---------------------------------------------------------------------------------------
	Private Sub fp_CalcInvTotals(ByRef transaction As Guid, ByRef project As String, ByRef rsTrans2 As System.Data.DataTable)
		Dim rsTrans As DataSet = New DataSet()
		Dim adapter As OleDbDataAdapter = Nothing
		Dim rowsPayment() As DataRow
		Dim ls_RetainerTrg As String
		Dim ll_Loop As Integer
		Dim strPayDate As String
		Dim rowsTrans() As DataRow
		' Used as the FORMAT pattern in the non-SQL branch below.
		Dim ls_Temp As String = CStr(Session("NumberFormat")).Replace(",", ".")

		Try
			Dim ls_SQL As String
			Dim dbl_BillAmtToDate As Double = 0.0
			Dim dbl_PaidAmtToDate As Double = 0.0
			Dim dbl_CreditAmt As Double = 0.0
			Dim dbl_WriteOffAmt As Double = 0.0
			Dim dbl_OwedAmt As Double = 0.0
			Dim ll_HoursWorked As Double = 0
			Dim lv_Guid As Guid
			Dim pgObj As Object
			Dim ll_Value As Double
			Dim ls_LastBillDate As String = CStr(0)
			Dim dbl_CalcLastBillAmt = 0.0
			Dim dbl_CalcLastBillPayAmt = 0.0
			Dim ls_LastBillInvNum As String = CStr(0)
			Dim dbl_RetAmtApplied As Double = 0.0
			Dim dbl_AmtBillableToDate As Double = 0.0
			Dim li_PayMethod As Integer = -1
			Dim li_OrigAcctAdjType As String = "5" 'if there is not a payment when the last trans (pay) is written, default to other
			Dim str_Temp As String
			' An early default date makes the first dated row always count as the latest.
			Dim dtLastBillDate As String = "1/1/1800"
			Dim dtLastPayDate As String = "1/1/1800"
			Dim strHoldDate As String = ""
			Dim curBillAmt As String
			Dim str_PayID As Guid

			ls_LastBillInvNum = CStr(0)

			' First calculate Amount Billed To Date and Amount Paid To Date
			' and Credit Amount
			ls_SQL = "SELECT PayID, PayMethod, PayDate FROM Payment;"
			adapter = New OleDbDataAdapter(ls_SQL, CType(Session("cnGlobal"), OleDbConnection))
			adapter.Fill(rsTrans, "Payment")

			ls_SQL = "SELECT * FROM TransactionTable"
			ls_SQL = ls_SQL & " WHERE ProjectID = '" & Replace(project, "'", "''") & "' And "
			' The transaction being recalculated is left out, and only rows with a real invoice
			' number count.
			ls_SQL = ls_SQL & "(TransactionID <> '{" & transaction.ToString & "}') And "
			ls_SQL = ls_SQL & "TransactionInvNum <> '0';"
			adapter.SelectCommand.CommandText = ls_SQL
			adapter.Fill(rsTrans, "Trans")
			With rsTrans.Tables("Trans")
				For ll_Loop = 0 To rsTrans.Tables("Trans").Rows.Count - 1
					' A row without a PayID is a billing row, and one with a PayID is a payment
					' applied to an invoice.
					If IsDBNull(.Rows(ll_Loop).Item("PayID")) Then
						ls_RetainerTrg = ""
					Else
						pgObj = .Rows(ll_Loop).Item("PayID")
						If (pgObj Is Nothing) Then
							lv_Guid = Nothing
						Else
							lv_Guid = CType(pgObj, Guid)
						End If
						ls_RetainerTrg = lv_Guid.ToString()
					End If


					'If a transaction is a payment (not retainer) then add it to AmtPaidToDate
					'Notice that I explicitly check to see if it is a payment by looking for a zero in PayID
					Select Case ls_RetainerTrg
						Case "", "0"
							'Add this amount to the total amount billed to date
							curBillAmt = .Rows(ll_Loop).Item("TransactionInvBillAmt") & ""
							If curBillAmt = "" Then curBillAmt = "0"
							dbl_BillAmtToDate = dbl_BillAmtToDate + CDbl(curBillAmt)

							' Set Last Bill amount if it is the latest transaction
							If CDate(dtLastBillDate) < rsTrans.Tables("Trans").Rows(ll_Loop).Item("InvoiceDate") _
							  Or (dtLastBillDate = CStr(rsTrans.Tables("Trans").Rows(ll_Loop).Item("InvoiceDate")) And _
								 UCase(ls_LastBillInvNum) <= UCase(rsTrans.Tables("Trans").Rows(ll_Loop).Item("TransactionInvNum"))) Then
								ls_LastBillInvNum = .Rows(ll_Loop).Item("TransactionInvNum")
								dtLastBillDate = .Rows(ll_Loop).Item("InvoiceDate")
								curBillAmt = .Rows(ll_Loop).Item("TransactionInvBillAmt") & ""
								If curBillAmt = "" Then curBillAmt = "0"
								dbl_CalcLastBillAmt = CDbl(curBillAmt)
								strHoldDate = dtLastBillDate
							End If

						Case Else
							' Accumulate retainer amt applied
							curBillAmt = .Rows(ll_Loop).Item("InvRetainerAmtApplied") & ""
							If curBillAmt = "" Then curBillAmt = "0"
							dbl_RetAmtApplied = dbl_RetAmtApplied + CDbl(curBillAmt)


							'Check to see if we are processing a different Payment ID than last time
							'We only want to do this check once per payment.  If we get multiple invoices applied
							'to the same payment, we only want to process the Payment ID once
							If Not str_PayID.Equals(rsTrans.Tables("Trans").Rows(ll_Loop).Item("PayID")) Then
								'Ok, we are processing a NEW payment
								'Set available variables
								pgObj = rsTrans.Tables("Trans").Rows(ll_Loop).Item("PayID")
								If (pgObj Is Nothing) Then
									lv_Guid = Nothing
								Else
									lv_Guid = CType(pgObj, Guid)
								End If
								str_PayID = lv_Guid

								' The Payment lookup runs only when the PayID changes, so several
								' invoices paid by one payment share one method and date.
								rowsPayment = rsTrans.Tables("Payment").Select("PayID = '" & str_PayID.ToString & "'")
								If rowsPayment.Length > 0 Then
									'get the Payment Method
									li_OrigAcctAdjType = rowsPayment(0).Item("PayMethod") & ""
									If (li_OrigAcctAdjType = "") Then
										li_OrigAcctAdjType = "5"
									End If
									strPayDate = CStr(rowsPayment(0).Item("PayDate"))
								End If
							End If

							'Now set the pay date
							If (CDate(dtLastPayDate) <= CDate(strPayDate)) Then
								dtLastPayDate = strPayDate
								'Set the Pay ID
								pgObj = rsTrans.Tables("Trans").Rows(ll_Loop).Item("PayID")
								If (pgObj Is Nothing) Then
									lv_Guid = Nothing
								Else
									lv_Guid = CType(pgObj, Guid)
								End If
								str_PayID = lv_Guid

								'set the amount
								dbl_CalcLastBillPayAmt = CDbl(rsTrans.Tables("Trans").Rows(ll_Loop).Item("TransactionPayAmtApplied"))
							End If

							' Based on different payment methods, either subtract or add
							' to paid or credit (to+, -, or no affect).
							'---------------------------------------------------------------------
							curBillAmt = CStr(.Rows(ll_Loop).Item("TransactionPayAmtApplied") & "")
							If curBillAmt = "" Then curBillAmt = "0"
							' The payment method picks the bucket. Code 3 is credit, code 4 is
							' write-off, and the listed codes are paid. A code not listed adds to
							' no total.
							Select Case li_OrigAcctAdjType
								Case "1", "2", "5", "7", "8", "9", "A", "12", "13", "14"
									' all other payment methods we'll simply subtract when computing amt owed
									dbl_PaidAmtToDate = dbl_PaidAmtToDate + CDbl(curBillAmt)

								Case "3"
									dbl_CreditAmt = dbl_CreditAmt + CDbl(curBillAmt)

								Case "4"
									dbl_WriteOffAmt = dbl_WriteOffAmt + CDbl(curBillAmt)

								Case "6", "11"
									dbl_PaidAmtToDate = dbl_PaidAmtToDate + CDbl(curBillAmt)

							End Select
					End Select
				Next
			End With

			' Example: billed 1000, paid 600, credited 50 and written off 25 leave 325 owed.
			dbl_OwedAmt = dbl_BillAmtToDate - (dbl_PaidAmtToDate + dbl_CreditAmt + dbl_WriteOffAmt)

			' Now calculate hours worked and amount billable to do date.
			ls_SQL = "SELECT Sum(TimeEntry.TEHours) AS SumOfTEHours "
			ls_SQL = ls_SQL & "From Timeentry "
			ls_SQL = ls_SQL & "WHERE (((TimeEntry.TransactionID)= '" & transaction.ToString & "') AND "
			ls_SQL = ls_SQL & "((TimeEntry.TEBillStatus)='P'));"

			ll_Value = gf_ExecuteQueryScalar(ls_SQL, CType(Session("CnGlobal"), OleDbConnection), "Double")

			ll_HoursWorked = 0
			If Not IsDBNull(ll_Value) Then
				ll_HoursWorked = ll_Value
			Else
				ll_HoursWorked = 0
			End If

			If UCase(Session("gs_DataProvider")) = "SQL" Then
				' Each entry is rounded before summing, so the total matches the sum of the
				' rounded line amounts. For example, 1.5 hours at 33.333 gives 49.9995, which
				' counts as 50.00.
				ls_SQL = "SELECT SUM(ROUND(CAST((TimeEntry.WUD)*TEHours*TEBillRate AS Decimal(14,4)),2)) AS AmtBillabletoDate "
			Else
				' Other providers format each amount with the session number format, with commas
				' turned into dots.
				ls_SQL = "SELECT SUM(FORMAT((TimeEntry.WUD)*TEHours*TEBillRate,'" & ls_Temp & "')) AS AmtBillabletoDate "
			End If
			ls_SQL = ls_SQL & "FROM TimeEntry "
			ls_SQL = ls_SQL & "WHERE (((TimeEntry.TransactionID)= '" & transaction.ToString & "') AND "
			ls_SQL = ls_SQL & "((TimeEntry.TEBillStatus)='P'));"

			ll_Value = 0
			ll_Value = gf_ExecuteQueryScalar(ls_SQL, CType(Session("CnGlobal"), OleDbConnection), "Double")
			ll_Value = CType(FormatNumber(ll_Value, CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), , , ), Double)
			dbl_AmtBillableToDate = ll_Value

			ls_SQL = "SELECT SUM(ELChgAmt) AS AmtBillabletoDate "
			ls_SQL = ls_SQL & "From ExpenseLog "
			ls_SQL = ls_SQL & "WHERE (((ExpenseLog.TransactionID)= '" & transaction.ToString & "') AND "
			ls_SQL = ls_SQL & "((ExpenseLog.ElBilled)='P'));"

			ll_Value = 0
			ll_Value = gf_ExecuteQueryScalar(ls_SQL, CType(Session("CnGlobal"), OleDbConnection), "Double")

			dbl_AmtBillableToDate = dbl_AmtBillableToDate + ll_Value

			' Update values and prepare to save.
			rowsTrans = rsTrans2.Select("TransactionID = '" & transaction.ToString & "'")
			If Not rowsTrans Is Nothing Then
				If rowsTrans.Length > 0 Then
					rowsTrans(0).Item("calcAmtBilledtoDate") = dbl_BillAmtToDate
					rowsTrans(0).Item("calcAmtPaidtoDate") = dbl_PaidAmtToDate
					rowsTrans(0).Item("calcAmtCreditedtoDate") = dbl_CreditAmt
					rowsTrans(0).Item("calcAmtWriteOfftoDate") = dbl_WriteOffAmt
					f_daTransaction.Update(rsTrans2)
					rowsTrans(0).Item("calcAmtOwedToDate") = dbl_OwedAmt
					rowsTrans(0).Item("calcHoursWorked") = ll_HoursWorked
					rowsTrans(0).Item("calcLastBillAmt") = dbl_CalcLastBillAmt
					rowsTrans(0).Item("calcLastBillPayAmt") = dbl_CalcLastBillPayAmt
					' The last bill date is only overwritten when a billing row was found.
					If strHoldDate <> "" Then
						rowsTrans(0).Item("calcLastBillDate") = CDate(strHoldDate)
					End If
					rowsTrans(0).Item("calcTotRetAmtApplied") = dbl_RetAmtApplied
					rowsTrans(0).Item("calcLastBillInvNum") = ls_LastBillInvNum
					f_daTransaction.Update(rsTrans2)
				End If
			End If
		Catch ex As Exception
			gp_LogExceptionHandler(ex, False, "") ' render generic error message to the screen.
		Finally
			rowsPayment = Nothing
			rowsTrans = Nothing
			rsTrans.Dispose()
			adapter.Dispose()
		End Try
	End Sub
	''' <summary>
	''' Finds the highest numeric part among the given invoice numbers and raises the stored last
	''' invoice number to it.
	''' </summary>
	Private Sub subUpdateLastInvNum(ByVal strInv() As String)
		Dim boolInvNum As Boolean
		Dim intASCII As Integer
		' One slot per invoice number, by index. With an empty strInv this array is empty and
		' reading llNums(0) below throws, so at least one number is required.
		Dim llNums(strInv.GetUpperBound(0)) As Long
		Dim llIdx As Integer
		Dim llLastLetter As Long
		Dim i As Integer
		Dim ls_Temp As String
		Dim strPrefix As String
		Dim strSuffix As String
		Dim ls_NewInvNum As String
		Dim lngLeftSide As Integer
		Dim lngLastLetter As Integer
		Dim intNumEnd As Integer
		Try
			Dim ll_Loop As Integer
			Dim ll_HalfLen As Integer

			For ll_Loop = 0 To strInv.GetUpperBound(0)
				boolInvNum = False
				For ll_HalfLen = 0 To strInv(ll_Loop).Length - 1
					intASCII = Asc(strInv(ll_Loop).Substring(ll_HalfLen, 1))
					If (intASCII < 48) Or (intASCII > 57) Then ' 0 - 9
						boolInvNum = True
						Exit For
					End If
				Next ll_HalfLen

				' An all-digit number is parsed whole. Otherwise the digit run around the middle
				' of the string is taken.
				If Not boolInvNum Then
					llNums(ll_Loop) = Convert.ToInt64(strInv(ll_Loop).Trim)
				Else
					' save the length of the first part of the string
					ll_HalfLen = CInt((strInv(ll_Loop).Length - 1) / 2)

					' We know that we have at least one non-numeric character
					' in the first half of the string.  Find the end of it
					lngLastLetter = -1
					For lngLeftSide = ll_HalfLen To 0 Step -1
						intASCII = Asc(strInv(ll_Loop).Substring(lngLeftSide, 1))
						If (intASCII < 48) Or (intASCII > 57) Then ' 0 - 9
							lngLastLetter = lngLeftSide
							Exit For
						End If
					Next lngLeftSide

					lngLeftSide = 0
					For ll_HalfLen = ll_HalfLen To strInv(ll_Loop).Length - 1
						intASCII = Asc(strInv(ll_Loop).Substring(ll_HalfLen, 1))
						If (intASCII < 48) Or (intASCII > 57) Then ' 0 - 9
							lngLeftSide = ll_HalfLen
							Exit For
						End If
					Next ll_HalfLen

					' set an offset so we know where the numeric portion starts
					lngLastLetter = lngLastLetter + 1

					' When no letter follows the digits, the number runs to the end of the string.
					' For "AB123" the scan down stops at 'B', so the digits are "123".
					If lngLeftSide < lngLastLetter Then
						lngLeftSide = strInv(ll_Loop).Length
					End If
					If lngLeftSide < lngLastLetter Then
						llNums(ll_Loop) = 0
					Else
						Try
							llNums(ll_Loop) = Convert.ToInt64(strInv(ll_Loop).Substring(lngLastLetter, lngLeftSide - lngLastLetter))
						Catch ex As Exception
							' A segment that will not parse counts as zero rather than stopping
							' the other numbers.
							llNums(ll_Loop) = 0
						End Try
					End If
				End If

			Next ll_Loop

			' Save the first value as highest so far
			llLastLetter = llNums(0)
			' determine the highest invoice number 
			For i = 0 To llNums.GetUpperBound(0)
				If llLastLetter < llNums(i) Then
					llLastLetter = llNums(i)
				End If
			Next

			' remove the "{" and "}" from the string
			intNumEnd = Session("LastInvNum").ToString.IndexOf("{")
			If intNumEnd >= 0 Then
				i = Session("LastInvNum").ToString.IndexOf("}", intNumEnd)
				If (i > 0) And (i > intNumEnd) Then
					strPrefix = Session("LastInvNum").ToString.Substring(0, intNumEnd)
					ls_Temp = Session("LastInvNum").ToString.Substring(intNumEnd + 1, i - intNumEnd - 1)
					strSuffix = Session("LastInvNum").ToString.Substring(i + 1)
				End If
			End If

			' now construct the new last invoice number
			' handle numbers that extend over the preceding zero fill length
			If llLastLetter > CLng(ls_Temp) Then
				Dim li_Loop As Int16
				Dim li_Len As Int16
				Dim ls_Zeros As String
				ls_Zeros = ""
				li_Len = CShort(ls_Temp.Length - Convert.ToString(llLastLetter).Length)
				For li_Loop = 0 To li_Len - 1
					ls_Zeros = ls_Zeros + "0"
				Next
				ls_NewInvNum = strPrefix & "{" & ls_Zeros & llLastLetter & "}" & strSuffix
			Else
				' The stored number never goes backwards, because a lower or equal highest number
				' keeps the old digits.
				ls_NewInvNum = strPrefix & "{" & ls_Temp & "}" & strSuffix
			End If

			' finally update the global setup varaible to the new last invoice number
			gp_UpdateInvoiceNum(Session, "INV", ls_NewInvNum)
		Catch ex As Exception
			gp_LogExceptionHandler(ex, False, "") ' render generic error message to the screen.
		Finally

		End Try
	End Sub



	Private Sub UpdateProjectPercentages()
		'******************************************************************************************************************************************
		'Purpose: Update percentages for parent project from tasks.
		'         This is repeated from ct_manager.aspx.vb
		'*****************************************************************************************************************************************
		Try
			Dim ls_SQL As String
			Dim i As Short
			ls_SQL = ""

			' Nothing to save when no project list was set.
			If fs_ProjID Is Nothing Then
				Exit Sub
			End If

			' At most 2001 entries are saved, and a blank ProjectID ends the list early.
			For i = 0 To 2000
				If fs_ProjID.Length <= i Then
					Exit For
				End If
				If Trim(fs_ProjID(i)) = "" Then
					Exit For
				End If

				' Every ProjectID needs a matching percentage at the same index. One failing
				' update stops the rest, because a single handler wraps the loop.
				ls_SQL = "UPDATE PROJECT SET PercentComplete = " & gf_ConvertNumToUSDecimal(fs_PercentComplete(i)) & " WHERE "
				ls_SQL = ls_SQL & "ProjectID = '" & Replace(fs_ProjID(i), "'", "''") & "';"
				gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQL)
			Next i
		Catch ex As Exception
			gp_LogExceptionHandler(ex, False, "") ' render generic error message to the screen.
		End Try

	End Sub

End Class
