' Fills the Reviewer page's grid with time-entry and expense-log rows and shows their totals in
' the grid footer. The security routine first sets every expense-log permission flag in session
' and view state to its default. When security is on, it then clears flags from a per-position
' settings string. Those flags, together with TEAllowRead, decide which filter checkboxes are
' enabled and which statement fp_GetReviewerQuery builds. fp_PopulateTEReviewerGrid reads the full
' result to compute totals and a virtual row count, then reads and binds a single page and calls
' fp_AssignTotals. Totals pass from fp_calculateTotals to fp_AssignTotals through view-state keys,
' so the calculation must run before the labels are filled.
#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls

Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic
Imports System.Drawing.Design
#End Region

Partial Public Class Reviewer
	Inherits BasePage

#Region "Global Variables and Form Sieup Code"

#Region "Global Variables"

	''' <summary>
	''' Passed unchanged to every paged gf_GetDataTable call.
	''' </summary>
	Dim fs_MaxRecords As Integer

	''' <summary>
	''' In fp_PopulateTEReviewerGrid this first holds every row, for totals and the row count, and
	''' is then replaced by the single page that is bound.
	''' </summary>
	Dim f_DT As DataTable
#End Region

#Region "Controls"

#End Region

#End Region

#Region "User Access Security"

	''' <summary>
	''' Loads the expense-log permissions for UID into session flags and view-state column flags.
	''' The user ID SUPERVISOR (any letter case) returns straight after the defaults are set, before
	''' any settings are read, so giEL_SelfEditingOnly is not set for that user.
	''' </summary>
	Private Function fp_GetExpenseLogUserSecurity(ByVal UID As String) As Boolean
		Dim lOK As Boolean
		Dim lsUserSecurity As String
		Dim liCount As Short
		Dim liIndex As Short
		' Holds 42 positions (0 to 41). Each position is matched to one permission flag below.
		Dim lAryUserSecurity(41) As Byte

		Session("giAllowToUseEL") = True
		Session("giELAllowUpdate") = True
		Session("giELAllowDelete") = True
		Session("giELReadAllEmpData") = True
		Session("giELAccesTopEval") = True
		Session("giELAllowPrint") = True
		Session("giELAccesBillCol") = True
		Session("giELAllowRemb") = True
		Session("giELAllowMarkPaid") = True
		Session("giELAllowPost") = True
		Session("giELAllowMemo") = True
		Session("gi_ELAllowBilledEdit") = True
		Session("gi_ELAllowPostedEdit") = True
		Session("giELAllowAddNew") = True
		Session("giELAllowAdjustDate") = False
		Session("giELPostWhenEmpIsMgr") = False
		Session("gi_ELAllowDescriptionEdit") = True
		Session("gi_ELAllow_RUD_EmpMNGR") = True
		Session("gi_ELAllowApproveOwnTime") = True
		Session("ELAllowRead") = True

		' Column-visibility flags are kept in view state. fp_calculateTotals and fp_AssignTotals
		' read gi_ELShowChargeAmount from here.
		ViewState("gi_ELShowClassification") = True
		ViewState("gi_ELShowMarkup") = True
		ViewState("gi_ELShowChargeAmount") = True
		ViewState("gi_ELShowCostAmount") = True
		ViewState("gi_ELShowCost") = True
		' Six entries, cleared one by one by settings positions 28 to 30 and 39 to 41.
		ViewState("gi_ELAllowAccessToOtherFields") = New String() {"True", "True", "True", "True", "True", "True"}

		If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
			Return lOK
		End If
		' Seeds every position with 1 (the string converts to a Byte), so a position the settings
		' string never reaches counts as allowed.
		For liCount = 0 To lAryUserSecurity.Length - 1
			lAryUserSecurity(liCount) = "1"
		Next liCount
		lsUserSecurity = mdlGProc.gf_GetSecuritySettings(10, UID, CType(Session("cnGlobal"), OleDbConnection), True, False)
		' Replace does not reuse overlapping matches, so one pass turns "0|||1" into "0|1||1" and
		' a second pass gives "0|1|1|1". Repeating the call fills every empty field with 1.
		lsUserSecurity = lsUserSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

		' Reads one character every two, assuming single-character values with one separator
		' between them: "0|1|1" puts 0, 1 and 1 into positions 0, 1 and 2.
		For liCount = 0 To Len(Trim(lsUserSecurity)) - 1 Step 2
			Try
				' Resets the position before the value is read. If the value that follows cannot
				' convert to a Byte, that conversion error is swallowed and the position stays
				' allowed. Once liIndex passes 41, both assignments throw and are swallowed, so
				' extra values are ignored.
				lAryUserSecurity(liIndex) = "1"
			Catch oExcept As Exception

			End Try
			Try
				lAryUserSecurity(liIndex) = lsUserSecurity.Substring(liCount, 1)
			Catch oExcept As Exception
			End Try
			liIndex += 1
		Next liCount

		' The stored settings are applied only when gb_SecurityOn is True; otherwise the defaults
		' set above stand.
		If Session("gb_SecurityOn") = True Then

			' A 0 clears a flag; any other value leaves its default of True.
			If lAryUserSecurity(0) = 0 Then
				Session("giAllowToUseEL") = False
			End If
			If lAryUserSecurity(1) = 0 Then
				Session("giELAllowUpdate") = False
			End If
			If lAryUserSecurity(2) = 0 Then
				Session("giELAllowDelete") = False
			End If
			If lAryUserSecurity(3) = 0 Then
				Session("giELAllowAddNew") = False
			End If
			If lAryUserSecurity(4) = 0 Then
				Session("giELReadAllEmpData") = False
			End If
			If lAryUserSecurity(5) = 0 Then
				Session("giELPostWhenEmpIsMgr") = False
			End If
			If lAryUserSecurity(6) = 0 Then
				Session("giELAllowPost") = False
			End If
			If lAryUserSecurity(7) = 0 Then
				Session("giELAccesBillCol") = False
			End If
			If lAryUserSecurity(9) = 0 Then
				Session("giELAllowRemb") = False
			End If
			If lAryUserSecurity(10) = 0 Then
				Session("giELAllowMarkPaid") = False
			End If
			If lAryUserSecurity(12) = 0 Then
				Session("giELAccesTopEval") = False
			End If
			' Position 13 sets the flag both ways because its default is False.
			If lAryUserSecurity(13) = 0 Then
				Session("giELAllowAdjustDate") = False
			Else
				Session("giELAllowAdjustDate") = True
			End If
			If lAryUserSecurity(14) = 0 Then
				Session("gi_ELAllowBilledEdit") = False
			End If
			If lAryUserSecurity(15) = 0 Then
				Session("gi_ELAllowPostedEdit") = False
			End If
			If lAryUserSecurity(16) = 0 Then
				Session("giELAllowMemo") = False
			End If

			If lAryUserSecurity(17) = 0 Then
				Session("giELAllowPrint") = False
			End If
			If lAryUserSecurity(18) = 0 Then
				Session("gi_ELAllowDescriptionEdit") = False
			End If
			If lAryUserSecurity(19) = 0 Then
				Session("gi_ELAllow_RUD_EmpMNGR") = False
			End If
			If lAryUserSecurity(21) = 0 Then
				Session("gi_ELAllowApproveOwnTime") = False
			End If

			If lAryUserSecurity(23) = 0 Then
				ViewState("gi_ELShowMarkup") = False
			End If
			If lAryUserSecurity(24) = 0 Then
				ViewState("gi_ELShowChargeAmount") = False
			End If
			If lAryUserSecurity(25) = 0 Then
				ViewState("gi_ELShowCostAmount") = False
			End If
			If lAryUserSecurity(26) = 0 Then
				ViewState("gi_ELShowCost") = False
			End If
			If lAryUserSecurity(27) = 0 Then
				ViewState("gi_ELShowClassification") = False
			End If
			If lAryUserSecurity(28) = 0 Then
				ViewState("gi_ELAllowAccessToOtherFields")(0) = "False"
			End If
			If lAryUserSecurity(29) = 0 Then
				ViewState("gi_ELAllowAccessToOtherFields")(1) = "False"
			End If
			If lAryUserSecurity(30) = 0 Then
				ViewState("gi_ELAllowAccessToOtherFields")(2) = "False"
			End If

			If lAryUserSecurity(39) = 0 Then
				ViewState("gi_ELAllowAccessToOtherFields")(3) = "False"
			End If
			If lAryUserSecurity(40) = 0 Then
				ViewState("gi_ELAllowAccessToOtherFields")(4) = "False"
			End If
			If lAryUserSecurity(41) = 0 Then
				ViewState("gi_ELAllowAccessToOtherFields")(5) = "False"
			End If

			' Position 35 works the other way round: only an exact 1 turns self-editing-only on.
			If lAryUserSecurity(35) = 1 Then
				Session("giEL_SelfEditingOnly") = True
			Else
				Session("giEL_SelfEditingOnly") = False
			End If

			' Or evaluates both sides; the user is denied read access if either this page's flag
			' or MainSecurity_EL is False.
			If Session("giAllowToUseEL") = False Or Session("MainSecurity_EL") = False Then
				Session("ELAllowRead") = False

			End If

		End If

		Return lOK
	End Function

#End Region

#Region "Populate TE Reviewer Grid"

	''' <summary>
	''' PageNumber is the zero-based page to show. lb_AllRows forces the full result to be read
	''' again, which recomputes the totals and the row count.
	''' </summary>
	Sub fp_PopulateTEReviewerGrid(Optional ByVal PageNumber As Integer = 0, Optional ByVal lb_AllRows As Boolean = False)

		Dim lsSelectStmt As String = String.Empty
		Dim liCount As Integer

		Try
			' A filter checkbox for a kind of entry the user cannot read is disabled. If both read
			' flags are False, the first ElseIf branch applies.
			If Session("TEAllowRead") = True And Session("ELAllowRead") = True Then
				Chck_ShowTEntryOnly.Enabled = True
				Chck_ShowExpenseEntryOnly.Enabled = True

			ElseIf Session("TEAllowRead") = False Then
				Chck_ShowTEntryOnly.Enabled = False
				Chck_ShowExpenseEntryOnly.Enabled = True

			ElseIf Session("ELAllowRead") = False Then
				Chck_ShowTEntryOnly.Enabled = True
				Chck_ShowExpenseEntryOnly.Enabled = False
			End If

			lsSelectStmt = fp_GetReviewerQuery()
			' An empty statement means no readable kind of entry was selected; the grid keeps its
			' current contents.
			If lsSelectStmt = String.Empty Then
				Exit Sub
			End If


			ViewState("SqlSelect_Reviewer") = lsSelectStmt
			' The sorted statement is the base query followed by ReviewerOrderBy and a closing
			' semicolon.
			ViewState("SqlSelect_Sorted") = ViewState("SqlSelect_Reviewer") & ViewState("ReviewerOrderBy") & ";"


			' On a normal postback this block is skipped, so the totals and row count from the
			' earlier full read still apply.
			If (lb_AllRows = True) Or (Not Page.IsPostBack) Then

				f_DT = Nothing
				f_DT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ViewState("SqlSelect_Sorted"), True)
				fp_calculateTotals(f_DT)
				liCount = f_DT.Rows.Count

				' IsNothing on an Integer is False, so this test passes and the row count, zero
				' included, is stored.
				If Not IsNothing(liCount) Or liCount < 1 Then
					Session("VirtualItemCount") = liCount
				Else
					Session("VirtualItemCount") = 1
				End If

				' Reads only the requested page, using the page size chosen in ddRows.
				f_DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ViewState("SqlSelect_Sorted"), PageNumber, CShort(ddRows.SelectedValue), fs_MaxRecords, False)

			Else

				f_DT = Nothing
				f_DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ViewState("SqlSelect_Sorted"), PageNumber, CShort(ddRows.SelectedValue), fs_MaxRecords, False)

			End If

			' With only one page of rows bound, the DataGrid takes its page count from
			' VirtualItemCount. It falls back to 1 when the session holds no count.
			grdReviewer.VirtualItemCount = IIf(Session("VirtualItemCount") Is Nothing, 1, Session("VirtualItemCount"))

			' With 45 rows and 20 per page, PageSize is 20 and there are 3 pages. With 12 rows,
			' PageSize becomes 12 and the grid shows page 0. With zero rows, the previous PageSize
			' is kept.
			If grdReviewer.VirtualItemCount > CInt(ddRows.SelectedValue) Then
				grdReviewer.PageSize = CInt(ddRows.SelectedValue)
			Else
				If grdReviewer.VirtualItemCount <> 0 Then
					grdReviewer.PageSize = grdReviewer.VirtualItemCount
				End If
				grdReviewer.CurrentPageIndex = 0
			End If
			gp_BindGrid(grdReviewer, f_DT)
			If PageNumber = 0 Then
				grdReviewer.CurrentPageIndex = 0
			Else
				grdReviewer.CurrentPageIndex = PageNumber
			End If

			gp_BindSubmitImages(f_DT, grdReviewer, True)
			fp_BindTypeImages()
			fp_Bind_VendorBillImage()
			fp_Bind_LinkFileImage()
			' The page count and index are passed so that totals show only on the last page.
			fp_AssignTotals(grdReviewer.PageCount, grdReviewer.CurrentPageIndex)

		Catch ex As Exception
			gp_LogExceptionHandler(ex, False, "")

		End Try

	End Sub

#End Region

#Region "Get Query for Reviewer"

	''' <summary>
	''' Builds the select statement from the read permissions and the two filter checkboxes. It
	''' fills columnlist, passed ByRef, with the column names used by that statement.
	''' </summary>
	Private Function fp_GetReviewerQuery(Optional ByVal pGetSearchQuery As Boolean = False, Optional ByRef columnlist As String() = Nothing) As String
		' If either date is not valid, both dates reset: the range runs from the session's
		' gd_FromDate to 1/1/2099 and the period list returns to its first item.
		If Not IsDate(txtDateFrom.Text) Then
			cmbPeriod.SelectedIndex = 0
			txtDateFrom.Text = CDate(HttpContext.Current.Session("gd_FromDate"))
			txtDateTo.Text = gf_ConvertDateToString("1", "1", "2099")
		End If
		If Not IsDate(txtDateTo.Text) Then
			cmbPeriod.SelectedIndex = 0
			txtDateFrom.Text = CDate(HttpContext.Current.Session("gd_FromDate"))
			txtDateTo.Text = gf_ConvertDateToString("1", "1", "2099")

		End If
		Dim lsSelectStmt As String = String.Empty


		' When both kinds are readable and both boxes or neither box is checked, the time and
		' expense queries are joined with UNION ALL. The search form passes True to both queries
		' and uses the TEEL column names.
		If Session("TEAllowRead") = True And Session("ELAllowRead") = True Then

			If Chck_ShowTEntryOnly.Checked = True And Chck_ShowExpenseEntryOnly.Checked = False Then
				columnlist = {"TimeEntry.ProjectID", "TimeEntry.ActivityID", "TimeEntry.TEDescription"}
				lsSelectStmt = ff_getTEQuery()

			ElseIf Chck_ShowExpenseEntryOnly.Checked = True And Chck_ShowTEntryOnly.Checked = False Then
				columnlist = {"ExpenseLog.ProjectID", "ExpenseLog.ExpID", "ExpenseLog.ELDescription"}
				lsSelectStmt = ff_getELQuery()

			ElseIf pGetSearchQuery = True Then

				columnlist = {"TEEL.ProjectID", "TEEL.EmployeeID", "TEEL.ItemID", "TEEL.Description"}
				lsSelectStmt = ff_getTEQuery(True) & " UNION ALL " & ff_getELQuery(True)
			Else
				columnlist = {"TimeEntry.ProjectID", "TimeEntry.ActivityID", "TimeEntry.TEDescription", "TimeEntry.ProjectID", "TimeEntry.ActivityID", "TimeEntry.TEDescription"}
				lsSelectStmt = ff_getTEQuery() & " UNION ALL " & ff_getELQuery()

			End If

		ElseIf Session("TEAllowRead") = False Then
			If Chck_ShowTEntryOnly.Checked = False And Session("ELAllowRead") = True Then
				lsSelectStmt = ff_getELQuery()
			End If

		ElseIf Session("ELAllowRead") = False Then
			If Chck_ShowExpenseEntryOnly.Checked = False Then
				lsSelectStmt = ff_getTEQuery()
			End If
		End If

		Return lsSelectStmt
	End Function

#End Region

#Region "Assign Totals"

	''' <summary>
	''' Writes the view-state totals into footer labels. The footer is taken as the next-to-last row
	''' of the grid's child table. Each label is visible only on the last page; with 3 pages that is
	''' index 2. Any exception stops the remaining updates without being reported.
	''' </summary>
	Private Sub fp_AssignTotals(ByVal pPageCount As Integer, ByVal pCurrentPageIndex As Integer)

		Dim lblTotal As Label = Nothing

		Try

			lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("lblTotHrs"), Label)
			If Not IsNothing(lblTotal) Then
				lblTotal.Text = "Hrs.=" & ViewState("dblsumHrs")

			End If
			If pPageCount - 1 = pCurrentPageIndex Then
				lblTotal.Visible = True
			Else
				lblTotal.Visible = False
			End If

			lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("LblTotUnits"), Label)
			If Not IsNothing(lblTotal) Then
				lblTotal.Text = "Units=" & FormatNumber(ViewState("dblsumUnits"), gs_DecimalPlacesForUnits)
			End If

			If pPageCount - 1 = pCurrentPageIndex Then
				lblTotal.Visible = True
			Else
				lblTotal.Visible = False
			End If


			' The stored "True" or "False" string converts to Boolean for the If test.
			If ViewState.Item("gi_TEShowAmount").ToString Then
				lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("LblTotCostAmount"), Label)
				If Not IsNothing(lblTotal) Then
					lblTotal.Text = FormatCurrency(ViewState("dblsumCostAmount"), HttpContext.Current.Session("DecimalPlacesForAmounts"))

				End If
			End If

			If pPageCount - 1 = pCurrentPageIndex Then
				lblTotal.Visible = True
			Else
				lblTotal.Visible = False
			End If

			' The charge label is written up to three times and the last matching block wins. With
			' both flags set and charges of 100 (expense) and 250 (time), it shows 350; with only
			' one flag set, it shows that kind's sum.
			If ViewState.Item("gi_ELShowChargeAmount").ToString Then
				lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("LblTotChrgAmount"), Label)
				If Not IsNothing(lblTotal) Then
					lblTotal.Text = FormatCurrency(ViewState("dblsumChargeAmount"), HttpContext.Current.Session("DecimalPlacesForAmounts"))

				End If
			End If

			If (ViewState.Item("gi_TEShowAmount").ToString) Then
				lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("LblTotChrgAmount"), Label)
				If Not IsNothing(lblTotal) Then
					lblTotal.Text = FormatCurrency(ViewState("dblSumChargeAmountTime"), HttpContext.Current.Session("DecimalPlacesForAmounts"))

				End If
			End If

			If (ViewState.Item("gi_ELShowChargeAmount").ToString AndAlso ViewState.Item("gi_TEShowAmount").ToString) Then
				lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("LblTotChrgAmount"), Label)
				If Not IsNothing(lblTotal) Then
					lblTotal.Text = FormatCurrency(ViewState("dblsumChargeAmount") + ViewState("dblSumChargeAmountTime"), HttpContext.Current.Session("DecimalPlacesForAmounts"))

				End If
			End If


			If pPageCount - 1 = pCurrentPageIndex Then
				lblTotal.Visible = True
			Else
				lblTotal.Visible = False
			End If

			' The grand total uses dblSumTEELAmountTime, which fp_calculateTotals has already
			' narrowed to the visible kinds.
			If (CBool(ViewState.Item("gi_TEShowAmount").ToString) Or CBool(ViewState.Item("gi_ELShowChargeAmount").ToString)) Then
				lblTotal = CType(grdReviewer.Controls(0).Controls(grdReviewer.Controls(0).Controls.Count - 2).FindControl("LblGrandAmount"), Label)
				If Not IsNothing(lblTotal) Then
					lblTotal.Text = FormatCurrency(ViewState("dblSumTEELAmountTime"), HttpContext.Current.Session("DecimalPlacesForAmounts"))

				End If
			End If

			If pPageCount - 1 = pCurrentPageIndex Then
				lblTotal.Visible = True
			Else
				lblTotal.Visible = False
			End If

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Sums are computed over the full result. Select is checked first because Compute's SUM over
	''' no matching rows returns DBNull, which CDbl cannot convert; 0 is used instead.
	''' </summary>
	Private Sub fp_calculateTotals(ByVal dt As DataTable)

		Dim dblHrs As Double = CDbl(IIf(dt.Select("TYPE='Time' AND Units IS NOT NULL").Length > 0,
										dt.Compute("SUM(Units)", "TYPE='Time' AND Units IS NOT NULL"), 0))
		Dim dblExpUnits As Double = CDbl(IIf(dt.Select("TYPE='Expense' AND Units IS NOT NULL").Length > 0,
										dt.Compute("SUM(Units)", "TYPE='Expense' AND Units IS NOT NULL"), 0))
		Dim dblTCostAmount As Double = CDbl(IIf(dt.Select("TYPE='Time' AND CAmount IS NOT NULL").Length > 0,
									dt.Compute("SUM(CAmount)", "TYPE='Time' AND CAmount IS NOT NULL"), 0))
		Dim dblTEChargeAmount As Double = CDbl(IIf(dt.Select("TYPE='Time' AND ChgAmount IS NOT NULL").Length > 0,
									dt.Compute("SUM(ChgAmount)", "TYPE='Time' AND ChgAmount IS NOT NULL"), 0))
		' Despite its name, this sums ChgAmount for Expense rows and is stored as
		' dblsumChargeAmount.
		Dim dblELCostAmount As Double = CDbl(IIf(dt.Select("TYPE='Expense' AND ChgAmount IS NOT NULL").Length > 0,
									dt.Compute("SUM(ChgAmount)", "TYPE='Expense' AND ChgAmount IS NOT NULL"), 0))
		Dim dblSumTEELAmountTime As Double = CDbl(IIf(dt.Select("TEELAmount IS NOT NULL").Length > 0,
									dt.Compute("SUM(TEELAmount)", "TEELAmount IS NOT NULL"), 0))

		' If expense charges are hidden, the grand total covers Time rows only. If time amounts
		' are hidden, it covers Expense rows only. If both are hidden, the later test leaves the
		' Expense sum.
		If Not CBool(ViewState.Item("gi_ELShowChargeAmount").ToString) Then
			dblSumTEELAmountTime = CDbl(IIf(dt.Select("TYPE='Time' AND TEELAmount IS NOT NULL").Length > 0,
							dt.Compute("SUM(TEELAmount)", "TYPE='Time' AND TEELAmount IS NOT NULL"), 0))
		End If
		If Not CBool(ViewState.Item("gi_TEShowAmount").ToString) Then
			dblSumTEELAmountTime = CDbl(IIf(dt.Select("TYPE='Expense' AND TEELAmount IS NOT NULL").Length > 0,
							dt.Compute("SUM(TEELAmount)", "TYPE='Expense' AND TEELAmount IS NOT NULL"), 0))
		End If

		' These keys are read by fp_AssignTotals, and they persist across postbacks that skip the
		' full read.
		ViewState("dblsumHrs") = dblHrs
		ViewState("dblsumUnits") = dblExpUnits
		ViewState("dblsumCostAmount") = dblTCostAmount
		ViewState("dblsumChargeAmount") = dblELCostAmount
		ViewState("dblSumChargeAmountTime") = dblTEChargeAmount
		ViewState("dblSumTEELAmountTime") = dblSumTEELAmountTime
	End Sub

#End Region

End Class
