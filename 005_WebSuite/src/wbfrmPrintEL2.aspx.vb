#Region " Namespaces "

Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic

#End Region

''' <summary>
''' Code-behind for a printable expense-log report. It fills company header labels from session
''' values, then binds gridELPrint to the expense rows plus one appended totals row. Sorting
''' rebuilds the same query with a new ORDER BY.
''' </summary>
Public Class wbfrmPrintEL2
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Runs all of its work only on the first request. Postbacks from sorting or closing skip this
	''' method and rely on the session keys it leaves behind, mainly ELPrint_Where and gs_EmpFilter.
	''' </summary>
	Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

		' The view is chosen by comparing ViewBy with the customisable employee, project and
		' vendor labels, not with fixed words. The employee and vendor views share one branch, and
		' anything else is treated as the project view.
		Dim sViewBy As String = CStr( Session( "ViewBy" ))
		Dim sEmployeeWord As String = CStr(Session("gs_Employee_CusLabels_0"))
		Dim sProjectWord As String = CStr(Session("gs_Project_CusLabels_0"))
		Dim sVendorText As String = CStr(Session("VNDRCustonLabel"))
		Dim sNwFltr As String = ""
		' Commas become periods before the pattern is spliced into the FORMAT calls used by
		' non-SQL providers.
		Dim sFmtNum As String = gs_NumberFormat.Replace(",", ".")

		If Me.Page.IsPostBack = False Then
			Try

				' Replacement for a Dataview to avoid Field Alias conflict in Sort
				Dim DT As DataTable
				Dim DR As DataRow
				Dim sSQL, sWhere, sVal, sSource As String

				sSource = Request.QueryString("Source")

				' Any Source other than these two leaves ELPrint_Where holding whatever an earlier
				' print stored in the session.
				If sSource = "SimpleEL" Then
					Session("ELPrint_Where") = Session("ELST_Where")
				ElseIf sSource = "EL1" Then
					Session("ELPrint_Where") = Session("EL_Where")
				End If
				lblCoName.Text = CStr(Session("gs_CoName"))
				lblAddress.Text = CStr(Session("gs_CoAddress"))
				lblCity.Text = CStr(Session("gs_CoCity") & ", " & Session("gs_CoState") & " " & Session("gs_CoZip"))

				' The stored number is converted to Double and shaped by the pattern, so
				' 1234567890 prints as (123)-456-7890. The phone and fax labels stay empty when
				' the session value is blank.
				If Trim(Session("gs_CoPhone") & "") <> "" Then lblPhone.Text = "Tel: " & Format(CDbl(Session("gs_CoPhone")), "(###)-###-####")
				If Trim(Session("gs_CoFax") & "") <> "" Then lblFax.Text = "Fax " & Format(CDbl(Session("gs_CoFax")), "(###)-###-####")
				lblPrintedOn.Text = "Printed on: " & Today
				lblID.Text = CStr(Session("ItemID"))

				' In both the employee and vendor views, the ID in the header is resolved through
				' the Employee table and shown as the ID followed by the first and last name.
				If sViewBy = sEmployeeWord Or sViewBy = sVendorText Then
					sSQL = "SELECT EmpFName + ' ' + EmpLName as ID FROM Employee WHERE EmployeeID='" & lblID.Text.Replace("'", "''") & "'"
					sVal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
					lblID.Text = CStr(Session("ItemID") & " " & sVal)
					If sViewBy = sVendorText Then
						lblEmpProj.Text = sVendorText
						lblReportTitle.Text = sVendorText & " Expense Records"
					Else
						lblEmpProj.Text = sEmployeeWord
						lblReportTitle.Text = sEmployeeWord & " Expense Records"
					End If

				Else
					lblProjName.Visible = True
					lblProjName.Text = sProjectWord & " Name"
					lblProjNameText.Visible = True

					lblEmpProj.Text = sProjectWord
					lblReportTitle.Text = sProjectWord & " Expense Records"
					' If the project lookup fails, the name label is simply left empty and the
					' report still builds.
					Try
						sSQL = "SELECT ProjectName FROM Project WHERE ProjectID='" & lblID.Text.Replace("'", "''") & "'"
						lblProjNameText.Text = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
					Catch
					End Try
				End If ' End If for If sViewBy = "Employee" or sViewBy = "Vendor"

				' The empty Catch stops a grid without a tenth column from aborting the report.
				Try
					If Session("gs_DataProvider") = "SQL" Then
						gridELPrint.Columns(9).SortExpression = "" ''Expense reimbursement amount sort does not work in SQL server
					End If
				Catch
				End Try

				' Only for non-simple sources opened from invoice details: a join to
				' TransactionTable under the alias TTable is put in front of the stored clause.
				' Column references are rewritten to that alias, and the result is written back to
				' the session so the sort handler and the total queries use the same join.
				If Not sSource = "SimpleEL" Then
					If Not Session("CalledFromInvoiceDetails") Is Nothing Then
						If Session("CalledFromInvoiceDetails") = True Then
							Dim sWhereJoin As String = "INNER JOIN TransactionTable TTable ON ExpenseLog.TransactionID=TTable.TransactionID " & Session("ELPrint_Where")
							sWhereJoin = sWhereJoin.Replace("TransactionTable.", "TTable.")
							Session("ELPrint_Where") = sWhereJoin
						End If
					End If

				End If
				sWhere = CStr(Session("ELPrint_Where"))

				' In the employee and vendor views the ID column carries ProjectID. In the project
				' view it carries EmployeeID, so the grid always shows the other side of the
				' relation.
				If sViewBy = sEmployeeWord Or sViewBy = sVendorText Then
					' Note: Do not change the formatting on Cost - must be double for excel export
					sSQL = "SELECT ELDate, ExpenseLog.ProjectID as ID, ExpID, ELDescription, ELUnits, ELCost, "
					If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
						' ABS(1-ABS(ELPaid)) is 1 when ELPaid is 0 and 0 when ELPaid is 1 or -1,
						' so paid rows contribute nothing. For example, Reimbursable -1, Elunits
						' 2, ELcost 15, ELPaid 0 gives -1*-1*2*15*1 = 30.
						sSQL += " ROUND(CAST((-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid))) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ELReimbAmt, ELMarkUp, "
						sSQL += " ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ElchgAmt , ELMemo FROM ExpenseLog " & sWhere
					Else
						sSQL += " FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & sFmtNum & "') as ELReimbAmt, ELMarkUp, "
						sSQL += " FORMAT(ExpenseLog.ELchgAmt,'" & sFmtNum & "') as ElchgAmt , ELMemo FROM ExpenseLog " & sWhere
					End If
				Else
					sSQL = "SELECT ELDate, ExpenseLog.EmployeeID as ID,  ExpID, ELDescription, ELUnits, ELCost, "
					If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
						sSQL += " ROUND(CAST((-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid))) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ELReimbAmt, ELMarkUp, "
						sSQL += " ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ElchgAmt , ELMemo  FROM ExpenseLog " & sWhere
					Else
						sSQL += " FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & sFmtNum & "') as ELReimbAmt, ELMarkUp, "
						sSQL += " FORMAT(ExpenseLog.ELchgAmt,'" & sFmtNum & "') as ElchgAmt , ELMemo  FROM ExpenseLog " & sWhere
					End If
				End If

				'Users with this right are either super-users or members of Admin group OR a vendor, so no group-filter applied
				If Session("giELReadAllEmpData") = False Then
					' The filter starts with AND, so the stored where clause must already hold a
					' condition. It is saved in the session so the sort handler can apply the same
					' restriction.
					Session("gs_EmpFilter") = "AND (ExpenseLog.EmployeeID = '" & Session("gs_UserID") & "') "
				Else
					Session("gs_EmpFilter") = ""
				End If
				sNwFltr = CStr(Session("gs_EmpFilter"))

				'Reorder for summary
				sSQL += Session("gs_EmpFilter") & Session("fs_OrderByEL") & ";"

				' The filter and the fs_OrderByEL text are appended directly after the where
				' clause just above, with no separator added. The DataTable created here is
				' immediately replaced by the one gf_GetDataTable returns.
				DT = New DataTable
				DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, 0, 10, CInt(Session("MaximumRecords")), True)

				' Both totals are computed over the full where clause and employee filter,
				' independently of how many rows gf_GetDataTable returned.
				If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
					sSQL = "SELECT SUM(ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) FROM ExpenseLog " & Session("ELPrint_Where") & sNwFltr & ";"
				Else
					sSQL = "SELECT SUM(FORMAT(ExpenseLog.ELchgAmt,'" & sFmtNum & "')) FROM ExpenseLog " & Session("ELPrint_Where") & sNwFltr & ";"
				End If
				sVal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
				' The totals row is built from the result table's own schema, so its column names
				' must match the aliases in the main SELECT.
				DR = DT.NewRow
				' An empty scalar leaves the cell blank, for example when no rows match. Otherwise
				' the sum is reformatted to DecimalPlacesForAmounts digits.
				If sVal <> "" Then
					sVal = FormatNumber(sVal, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
					DR("ELchgAmt") = sVal
				End If


				If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
					sSQL = "SELECT SUM(ROUND(CAST(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as ELSumReimbAmt FROM ExpenseLog " & Session("ELPrint_Where") & sNwFltr & ";"

				Else
					sSQL = "SELECT SUM(FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & sFmtNum & "')) as ELSumReimbAmt FROM ExpenseLog " & Session("ELPrint_Where") & sNwFltr & ";"
				End If
				sVal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
				If sVal <> "" Then
					sVal = FormatNumber(sVal, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
					DR("ELReimbAmt") = sVal
				End If

				' The label is HTML markup placed in the description column, so it appears
				' right-aligned and bold in the last grid row.
				DR("ELDescription") = "<B><p align=""right"">Total(s) :</B>"
				DT.Rows.Add(DR)

				gridELPrint.DataSource = DT
				gridELPrint.DataBind()

			Catch ex As Exception
				' Any failure writes the message into the response instead of binding the grid.
				Response.Write("An Error Occurred while intializing report. Error: " & ex.Message)
			End Try
		End If
	End Sub

	Private Sub gridELPrint_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridELPrint.ItemDataBound
  
		' Header, footer and other item types are skipped, so only data rows are converted,
		' including the appended totals row.
		If ((e.Item.ItemType = ListItemType.AlternatingItem) _
		 Or (e.Item.ItemType = ListItemType.Item)) Then
			' Render the Expense Log Description HTML as literal text in the grid
			e.Item.Cells(9).Text = CRTF2Text(e.Item.Cells(9).Text)
		End If
	End Sub

	''' <summary>
	''' Rebuilds the report query with an ORDER BY derived from the clicked column. It reuses
	''' ELPrint_Where, which Page_Load left in the session.
	''' </summary>
	Protected Sub gridELPrint_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridELPrint.SortCommand

		Dim sViewBy As String = CStr(Session("ViewBy"))
		Dim sEmployeeWord As String = CStr(Session("gs_Employee_CusLabels_0"))
		Dim sProjectWord As String = CStr(Session("gs_Project_CusLabels_0"))
		Dim sVendorText As String = CStr(Session("VNDRCustonLabel"))
		Dim sFmtNum As String = gs_NumberFormat.Replace(",", ".")
		' Alias names are mapped to real expressions before use, because the ORDER BY is applied
		' to the base table columns and not to the SELECT aliases.
		Dim sLastSort As String = e.SortExpression.ToString()

		' Sort on the proper field and not conflicting Aliases (By default ID sorts on ProjectID)
		Try
			If Session("gs_DataProvider") = "SQL" Then
				Me.gridELPrint.Columns(9).SortExpression = ""   ''Expense reimbursement amount sort does not work in SQL server
			End If
		Catch
		End Try
		' Sorting by reimbursement uses the same paid-aware expression as the column itself.
		If sLastSort = "ELReimbAmt" Then sLastSort = "(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)))"
		' A header click can deliver either "ID" or, after the reassignments further down, the
		' qualified column name. Both resolve to the same field.
		If sLastSort = "ID" Then
			If sViewBy = sEmployeeWord Or sViewBy = sVendorText Then
				sLastSort = "ExpenseLog.ProjectID"
			Else
				sLastSort = "ExpenseLog.EmployeeID"
			End If
		End If

		Dim sLastOrder As String
		' The direction toggles only when the same resolved field is clicked again. For example,
		' ELDate gives ASC, a second ELDate click gives DESC, a third gives ASC, and switching to
		' ELUnits restarts at ASC.
		If Session("fs_LastSortField") = sLastSort Then 'Same field... 
			If Session("fs_LastSortOrder") = "ASC" Then 'was ASC now DESC
				sLastOrder = sLastSort & " DESC"
				Session("fs_LastSortOrder") = "DESC"
			Else
				sLastOrder = sLastSort & " ASC"
				Session("fs_LastSortOrder") = "ASC"
			End If
		Else
			sLastOrder = sLastSort & " ASC"
			Session("fs_LastSortOrder") = "ASC"
		End If
		Session("fs_LastSortField") = sLastSort

		'Users with this right are either super-users or members of Admin group OR a vendor, so no group-filter applied
		If Session("giELReadAllEmpData") = False Then
			' This version of the filter uses the unqualified EmployeeID and replaces the value
			' Page_Load stored.
			Session("gs_EmpFilter") = "AND (EmployeeID = '" & Session("gs_UserID") & "') "
		Else
			Session("gs_EmpFilter") = ""
		End If

		Dim sSQL As String
		If sViewBy = sEmployeeWord Or sViewBy = sVendorText Then
			sSQL = "SELECT ELDate, ExpenseLog.ProjectID as ID, ExpID, ELDescription, ELUnits, ELCost, "
			If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
				sSQL += " ROUND(CAST((-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid))) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ELReimbAmt, ELMarkUp, "
				sSQL += " ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ElchgAmt , ELMemo FROM ExpenseLog "
			Else
				sSQL += " FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & sFmtNum & "') as ELReimbAmt, ELMarkUp, "
				sSQL += " FORMAT(ExpenseLog.ELchgAmt,'" & sFmtNum & "') as ElchgAmt , ELMemo FROM ExpenseLog "
			End If
			' Sets the ID column's sort key to the real field for the next header click.
			Me.gridELPrint.Columns(1).SortExpression = "ExpenseLog.ProjectID"

		Else
			' ELCost is now double (must remain so for account export)
			sSQL = "SELECT ELDate, ExpenseLog.EmployeeID as ID,  ExpID, ELDescription, ELUnits, ELCost, "
			If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
				sSQL += " ROUND(CAST((-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid))) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ELReimbAmt, ELMarkUp, "
				sSQL += " ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ElchgAmt , ELMemo  FROM ExpenseLog "
			Else
				sSQL += " FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & sFmtNum & "') as ELReimbAmt, ELMarkUp, "
				sSQL += " FORMAT(ExpenseLog.ELchgAmt,'" & sFmtNum & "') as ElchgAmt , ELMemo  FROM ExpenseLog "
			End If
			Me.gridELPrint.Columns(1).SortExpression = "ExpenseLog.EmployeeID"
		End If
		' A space is inserted before the employee filter and an explicit ORDER BY is built, unlike
		' Page_Load, which appends fs_OrderByEL.
		sSQL += Session("ELPrint_Where") & " " & Session("gs_EmpFilter") & " ORDER BY " & sLastOrder & ";"

		Dim DT As New DataTable
		DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, 0, 10, CInt(Session("MaximumRecords")), True)

		' Now calculate the Subtotals for this view with any Filters!
		Dim sVal As String
		Dim DR As DataRow

		If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
			sSQL = "SELECT SUM(ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) FROM ExpenseLog " & Session("ELPrint_Where") & " " & Session("gs_EmpFilter") & ";"
		Else
			sSQL = "SELECT SUM(FORMAT(ExpenseLog.ELchgAmt,'" & sFmtNum & "')) FROM ExpenseLog " & Session("ELPrint_Where") & " " & Session("gs_EmpFilter") & ";"
		End If
		sVal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
		' The totals row is recomputed on every sort, with the same rules as Page_Load, and added
		' after sorting so it stays last.
		DR = DT.NewRow
		If sVal <> "" Then
			sVal = FormatNumber(sVal, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
			DR("ELchgAmt") = sVal
		End If

		If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
			sSQL = "SELECT SUM(ROUND(CAST(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as ELSumReimbAmt FROM ExpenseLog " & Session("ELPrint_Where") & " " & Session("gs_EmpFilter") & ";"
		Else
			sSQL = "SELECT SUM(FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & sFmtNum & "')) as ELSumReimbAmt FROM ExpenseLog " & Session("ELPrint_Where") & " " & Session("gs_EmpFilter") & ";"
		End If
		sVal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
		If sVal <> "" Then
			sVal = FormatNumber(sVal, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
			DR("ELReimbAmt") = sVal
		End If

		DR("ELDescription") = "<B><p align=""right"">Total(s) :</B>"
		DT.Rows.Add(DR)

		Me.gridELPrint.DataSource = DT
		Me.gridELPrint.DataBind()

	End Sub

	Private Sub cmdClose_Click(sender As Object, e As System.EventArgs) Handles cmdClose.Click
		' The script is emitted into the page rendered after this postback, so the browser window
		' closes once that response loads.
		Page.ClientScript.RegisterClientScriptBlock(GetType(wbfrmPrintEL2), "MyWin", "<script language=Javascript>" & "window.close();" & "</script>")
	End Sub


End Class
