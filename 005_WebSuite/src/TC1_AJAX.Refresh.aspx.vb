Imports System.Web
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports BQTimeLock2017Netx64
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.HttpResponse
Imports System.Drawing

Imports System.Data
Imports System.Data.OleDb

Imports System.Windows
Imports Microsoft.VisualBasic

Imports BQAccounting2017
Imports BQAccounting2017.DateCode.DateCodeFunctions
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

#Region " Fill Page Virtual Procedures "
    ''' <summary>
    ''' Rebuilds the time-entry query from the page controls and Session, then sizes the grid's
    ''' virtual paging from a row count, binds one page and fills the hour totals. The query pieces
    ''' are kept in Session("TCSV_Select"), Session("TCSV_Where") and Session("TCSV_sSQL"), so later
    ''' requests see the last refresh. A PageNumber of 0 means the first page; any other value
    ''' becomes the grid's page index.
    ''' </summary>
    Private Sub fp_Refresh(Optional ByVal PageNumber As Integer = 0)
        ' Sep 9, 2014: added calculation for Total Hours, Non-Billable hours, and Billable hours
        Dim lsFilter As String
        Dim ldDate As String
        Dim lsSQL As String             ' 11/20/08: Modified the way the Total Hour is calculated!!!!!
        Dim VirtualCount As Integer     ' So Hours AGREES with the Detail Screen
        Dim lsMsg As String

        ' 11/22/16  Check whether date is empty this reset date to today date
        If txtPeriodIncludeDate.Text.Trim() = "" OrElse Not IsDate(txtPeriodIncludeDate.Text.Trim()) Then
            ' A blank or unparsable include date is replaced by the session's locale-formatted
            ' today's date, so the period filter below always has a date to work from.
            txtPeriodIncludeDate.Text = Session("UserLocaleTodayDate")
            gf_ConvertDateToString(Today.Day, Today.Month, Today.Year)
        End If

        ' Save the Display settings
        fp_SaveDisplaySettings()

        'Reset the Buffer State and Current PageNumber
        txtBufferState.Value = "0"
        ' The same PageNumber is passed to gf_GetDataTable further down, so the grid's page index
        ' and the fetched page stay in step.
        If PageNumber = 0 Then
            gridTE.CurrentPageIndex = 0
        Else
            gridTE.CurrentPageIndex = PageNumber
        End If

        ' The rows dropdown sets the grid page size and is also the page size passed to
        ' gf_GetDataTable, so paging and the fetched rows agree.
        gridTE.PageSize = CInt(ddRows.SelectedValue())

        ' This block runs only when there is no ShowTimeEntryDetails value in the query string.
        If Request.QueryString("ShowTimeEntryDetails") Is Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") = "" Then
            If Not (Me.Page.Request.UrlReferrer Is Nothing) Then
                ' Arriving from InvoiceDetails.aspx with no employee or project chosen hides the
                ' grid and the totals panel and unchecks totals. It then returns before any query
                ' is built or run, so the Session query pieces keep their earlier values.
                If (Me.Page.Request.UrlReferrer.ToString().Contains("InvoiceDetails.aspx")) Then
                    If (txtEmpProj.Text.Trim().Equals(String.Empty)) Then
                        gridTE.Visible = False
                        txtMsg.Visible = True
                        pnlTotal.Style("visibility") = "hidden"
                        pnlTotal.Style("display") = "none"
                        chkShowTotals.Checked = False
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' The lookup text can carry a display suffix after "|. ". In the employee and VNDR views
        ' only the part before it is kept, so "E100|. Smith" becomes "E100". The project view
        ' (index 1) uses the full text.
        Dim lupProjID As String = txtEmpProj.Text

        If cmbViewBy.SelectedIndex = 0 OrElse cmbViewBy.SelectedIndex = 2 Then
            If lupProjID.Length > 0 Then
                If lupProjID.IndexOf("|. ") > -1 Then
                    lupProjID = lupProjID.Substring(0, lupProjID.IndexOf("|. "))
                End If
            End If
        End If

        ' The detail path below overwrites this with the decoded project ID from the query string.
        Session("ItemID") = lupProjID

        ' Non-custom periods build the date filter around the include date, or today's date if it
        ' is not a date. The Custom period passes Nothing as the date instead.
        If Not (cmbPeriod.SelectedValue = "Custom") Then
            If IsDate(txtPeriodIncludeDate.Text.Trim()) Then
                ldDate = txtPeriodIncludeDate.Text.Trim()
            Else
                ldDate = gf_ConvertDateToString(Now.Date.Day, Now.Date.Month, Now.Date.Year)
            End If
            lsFilter = Me.GetDateFilter(cmbPeriod.SelectedItem.Text, CDate(ldDate), False, "", "")
        Else ' Custom Filter using txtPeriodFromDate - txtPeriodToDate
            lsFilter = Me.GetDateFilter(cmbPeriod.SelectedItem.Text, Nothing, False, "", "")
        End If

        ' The default select part is stored first; the detail path and the submitted workflow
        ' below may replace or extend it.
        Session("TCSV_Select") = ff_GetSelectQueryPart("REFRESH") ' aded 8/27/07 was missing for hours=0 see lsSQL

        ' The employee view filters on TimeEntry.EmployeeID, hides the employee column and shows
        ' the project column. Single quotes in the ID are doubled before it is placed in the SQL
        ' text.
        If cmbViewBy.SelectedIndex = 0 Then
            Session("TCSV_Where") = " WHERE TimeEntry.EmployeeID = '" & Replace(lupProjID, "'", "''") & "' AND " & lsFilter & " "
            Session("ViewBy") = Session("gs_Employee_CusLabels_0")
            GetColumnByHeaderText(gridTE, Session("gs_Employee_CusLabels_0")).Visible = False
            GetColumnByHeaderText(gridTE, Session("gs_Project_CusLabels_0")).Visible = True

            ' fp_GetCurrentIDs is called first so the current and last IDs can be compared. When
            ' they differ, or a refill is flagged, the billable box is reset from the activity
            ' text. With three or more " |. " parts, a third part ending in "NB" unchecks it;
            ' otherwise it is checked. With fewer parts the box is left as it is. The flag is then
            ' cleared.
            fp_GetCurrentIDs()
            If Session("TCSV_ReFillDDs") = True Or Session("TCSV_CurrentProjectID") <> Session("TCSV_LastProjectID") Or Session("TCSV_CurrentEmployeeID") <> Session("TCSV_LastEmployeeID") Then
                Dim sDescriptionArray() As String = Split(txtActivity.Text, " |. ")
                If sDescriptionArray.Length >= 3 Then
                    If sDescriptionArray(2).Trim.EndsWith("NB") Then
                        chkBillable.Checked = False
                    Else
                        chkBillable.Checked = True
                    End If
                End If
                Session("TCSV_ReFillDDs") = False
            End If

        ElseIf cmbViewBy.SelectedIndex = 1 Then
            ' The name will not work for Projects on VNDR and CLNT Views
            ' so, ONLY do this if NOT from details
            If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") <> "" Then

                'Session("gs_ProjectName") could be wrong here becuase this code
                '   is from the DETAIL screen which called this page

                Dim CDateFrom As String = ""
                Dim CDateTo As String = ""
                Dim sInvoiceNo As String = ""
                Dim ProjectID As String = ""

                ' In detail mode the project, date range and invoice number all come from the
                ' query string. DateFrom and DateTo must parse for CDate, and MakeUSDATE turns
                ' them into the text placed in the BETWEEN clause.
                ProjectID = Server.UrlDecode(Request.QueryString("ShowTimeEntryDetails"))
                Session("ItemID") = ProjectID

                CDateFrom = MakeUSDATE(CDate(Request.QueryString("DateFrom")), False)
                CDateTo = MakeUSDATE(CDate(Request.QueryString("DateTo")), False)
                sInvoiceNo = Request.QueryString("InvoiceNo")
                txtEmpProj.Text = ProjectID


                GetColumnByHeaderText(gridTE, Session("gs_Project_CusLabels_0")).Visible = False
                GetColumnByHeaderText(gridTE, Session("gs_Employee_CusLabels_0")).Visible = True
                ' Set to "Show All" before the select and where parts for the invoice's entries
                ' are replaced.
                ddApplyFilters.SelectedValue = "Show All"

                Session("TCSV_Select") = ff_GetSelectQueryPart("TIMEENTRYDETAILS")
                Session("TCSV_Where") = " WHERE TimeEntry.ProjectID = '" & Replace(ProjectID, "'", "''") & "'"
                ' Because this time entry detail is generated from an invoice detail screen for one project, 
                '   we want to show ALL the time entries for that project regardless of the custodian, alternate, owner etc.

                Select Case Session("gs_DataProvider").ToUpper()
                    ' The date literal syntax depends on the provider: "SQL" gets quoted strings,
                    ' and any other provider gets #...# delimiters, as the Jet/Access OLE DB
                    ' syntax expects.
                    Case "SQL"
                        ' SHOW EVERYTHING REGARDLESS OF WHO WORKED ON IT
                        Session("TCSV_Where") += " AND TimeEntry.TEDate BETWEEN '" + CDateFrom + "' AND "
                        Session("TCSV_Where") += "'" + CDateTo + "'"
                    Case Else
                        ' SHOW EVERYTHING REGARDLESS OF WHO WORKED ON IT
                        Session("TCSV_Where") += " AND TimeEntry.TEDate BETWEEN #" + CDateFrom + "# AND "
                        Session("TCSV_Where") += "#" + CDateTo + "#"
                End Select
                ' This limits rows to entries whose transaction carries the invoice number.
                ' Because of that, the detail count and sum queries below join TransactionTable
                ' too.
                Session("TCSV_Where") += " AND TransactionTable.TransactionInvNum='" + Replace(sInvoiceNo, "'", "''") + "'"
                ' Column 18 is chosen by position, so reordering the grid's columns changes which
                ' column this shows or hides.
                gridTE.Columns(18).Visible = True
            Else
                gridTE.Columns(18).Visible = False
                ' Outside detail mode the project view filters on ProjectID with the period filter
                ' and shows the employee column in place of the project column.
                Session("TCSV_Where") = " WHERE TimeEntry.ProjectID = '" & Replace(lupProjID, "'", "''") & "' AND " & lsFilter & " "
                GetColumnByHeaderText(gridTE, Session("gs_Project_CusLabels_0")).Visible = False
                GetColumnByHeaderText(gridTE, Session("gs_Employee_CusLabels_0")).Visible = True

                fp_GetCurrentIDs()
                If Session("TCSV_ReFillDDs") = True Or Session("TCSV_CurrentProjectID") <> Session("TCSV_LastProjectID") Or Session("TCSV_CurrentEmployeeID") <> Session("TCSV_LastEmployeeID") Then
                    Dim sDescriptionArray() As String = Split(txtActivity.Text, " |. ")
                    If sDescriptionArray.Length >= 3 Then
                        If sDescriptionArray(2).Trim.EndsWith("NB") Then
                            chkBillable.Checked = False
                        Else
                            chkBillable.Checked = True
                        End If
                    End If
                    Session("TCSV_ReFillDDs") = False
                End If

            End If
            Session("ViewBy") = Session("gs_Project_CusLabels_0")

        ElseIf cmbViewBy.SelectedIndex = 2 Then

            ' The VNDR view (index 2) filters on EmployeeID like the employee view, but is
            ' labelled with Session("VNDRCustonLabel").
            Session("TCSV_Where") = " WHERE TimeEntry.EmployeeID = '" & Replace(lupProjID, "'", "''") & "' AND " & lsFilter & " "

            Session("ViewBy") = Session("VNDRCustonLabel")
            GetColumnByHeaderText(gridTE, Session("gs_Project_CusLabels_0")).Visible = True
            GetColumnByHeaderText(gridTE, Session("gs_Employee_CusLabels_0")).Visible = False

            fp_GetCurrentIDs()
            If Session("TCSV_ReFillDDs") = True Or Session("TCSV_CurrentProjectID") <> Session("TCSV_LastProjectID") Or Session("TCSV_CurrentEmployeeID") <> Session("TCSV_LastEmployeeID") Then
                Dim sDescriptionArray() As String = Split(txtActivity.Text, " |. ")
                If sDescriptionArray.Length >= 3 Then
                    If sDescriptionArray(2).Trim.EndsWith("NB") Then
                        chkBillable.Checked = False
                    Else
                        chkBillable.Checked = True
                    End If
                End If
                Session("TCSV_ReFillDDs") = False
            End If

        End If

        ' This flag decides below whether the row count comes from running the full query or from
        ' the COUNT statement.
        Me.ViewState("CalculateVirtualCountSubmitWorkflow") = False

        ' ShowSubmitted acts once: this branch builds the submitted-workflow query and then clears
        ' ShowSubmitted, ApprovedBy, ShowOnlyEmployee and SelectSubmittedFilter, so the next
        ' refresh takes the normal branch. For "Rejected", the select part is left as it is and
        ' the approval filters are appended instead.
        If Session("ShowSubmitted") = True Then
            ' If ANY rows in the list are Submitted ONLY SHOW Submitted (TEsStatus = 'S'), NOT already Billed
            If Session("SelectSubmittedFilter") <> "Rejected" Then
                Session("TCSV_Select") = ff_GetSelectQueryPart("SUBMIT")

                Dim SubmitWorkflowStr As String = ff_GetTESubmittalWorkflow()
                Session("TCSV_Select") += SubmitWorkflowStr

            End If
            ' Users other than SUPERVISOR get Session("ApprovedBy") appended to the where text,
            ' except when viewing rejected entries.
            If Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") And Session("SelectSubmittedFilter") <> "Rejected" Then
                Session("TCSV_Where") += Session("ApprovedBy")
            End If

            ' The single-employee restriction is skipped in the project view.
            If (Not Session("ShowOnlyEmployee") = "") AndAlso Not cmbViewBy.SelectedIndex = 1 Then
                Session("TCSV_Where") += " AND (TimeEntry.EmployeeID = '" & Session("ShowOnlyEmployee") & "') "
            End If
            If Session("SelectSubmittedFilter") = "Rejected" Then
                Session("TCSV_Where") = Session("TCSV_Where") & gf_ApplyApprovalFilters(ddApplyFilters)
            End If
            ' The COUNT statement is built only from the where text and filters, not from the
            ' workflow select part, so this flag makes the count use the rows returned by the full
            ' query.
            Me.ViewState("CalculateVirtualCountSubmitWorkflow") = True

            Session("ShowSubmitted") = False
            Session("ApprovedBy") = ""
            Session("ShowOnlyEmployee") = ""
            Session("SelectSubmittedFilter") = Nothing
        Else
            ' On the normal path the approval filters are appended and fp_BuildEmpMgrFilterString
            ' is called; the submitted path calls neither.
            Session("TCSV_Where") = Session("TCSV_Where") & gf_ApplyApprovalFilters(ddApplyFilters)

            fp_BuildEmpMgrFilterString()
        End If

        ' With the project-manager-only setting on, entries are limited to those logged by the
        ' user or on projects whose Project.EmployeeID is the user. This filter is appended to the
        ' full, count and sum queries alike.
        If Session("gi_TEAllow_RUD_ProjMgrOnly") Then
            ' Allow Project Managers to see all TimeEntries for the project Managed
            Session("gs_ProjManagerFilter") = " AND (TimeEntry.EmployeeID='" & Session("gs_UserID") & "' OR Project.EmployeeID='" & Session("gs_UserID") & "')"
        End If

        ' Any ordering on TimeEntry.ClientID is rewritten to use Project.ClientID from the joined
        ' Project table.
        If (Session("TCSV_OrderBy").ToString.Contains("TimeEntry.ClientID")) Then
            Session("TCSV_OrderBy") = Session("TCSV_OrderBy").ToString.Replace("TimeEntry.ClientID", "Project.ClientID")
        End If

        ' 2/5/09: Calc HOURS will NOT handle ALL being checked correctly so use getdatatable
        ' 4/26/10: Since all the time entry screens have Projectcustomlabel field, that 
        'condition is no longer necessary when it comes to total hours calculation
        '   TC29680.  This change is in getdatatable to use the new function 
        Session("TCSV_sSQL") = Session("TCSV_Select") & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & Session("TCSV_OrderBy") & ";"
        ' The count query repeats the full query's joins, where text and filters but leaves out
        ' the ORDER BY. In detail mode it adds the TransactionTable join that the invoice
        ' condition needs. When IsSQL2000 is set, COUNT(*) is used instead of counting TEID.
        If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") <> "" Then
            lsSQL = "SELECT COUNT(TimeEntry.TEID) FROM (TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON TimeEntry.TransactionID=TransactionTable.TransactionID " & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & ";"

            If Session("IsSQL2000") = True Then
                lsSQL = "SELECT COUNT(*) FROM (TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON TimeEntry.TransactionID=TransactionTable.TransactionID " & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & ";"
            End If
        Else
            lsSQL = "SELECT COUNT(TEID) FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID " & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & ";" ' TC7649 ' remove the OrderBy clause from ls_SQL when counting
            If Session("IsSQL2000") = True Then
                lsSQL = "SELECT COUNT(*) FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID " & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & ";" ' TC7649 ' remove the OrderBy clause from ls_SQL when counting
            End If
        End If


        ' In workflow mode the count is the number of rows the full query returns, and it stays 0
        ' if no table or no rows come back. Otherwise the COUNT statement's scalar result is used.
        If Me.ViewState("CalculateVirtualCountSubmitWorkflow") = True Then
            Dim ldtWorkflow As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), Session("TCSV_sSQL"), True)
            If ldtWorkflow IsNot Nothing AndAlso ldtWorkflow.Rows.Count > 0 Then
                VirtualCount = ldtWorkflow.Rows.Count
            End If
            Me.ViewState("CalculateVirtualCountSubmitWorkflow") = False
        Else
            VirtualCount = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"), "Double")
        End If

        ' A zero count is raised to 1, so VirtualItemCount is never zero. For example, 45 matching
        ' rows with 20 rows per page gives the grid 3 pages.
        If VirtualCount = 0 Then
            VirtualCount = 1
        End If

        ' Set the Virtual Item Count to the actualy number of records in the dataset containing data
        gridTE.VirtualItemCount = VirtualCount

        If VirtualCount > 0 Then
            gridTE.Visible = True
            txtMsg.Visible = False
        Else
            gridTE.Visible = False
            txtMsg.Visible = True
            pnlTotal.Style("visibility") = "hidden"
            pnlTotal.Style("display") = "none"
            chkShowTotals.Checked = False
        End If


        f_dt = Nothing
        ' Only the requested page of the full query is fetched, limited by
        ' Session("MaximumRecords"). f_dt is cleared first and then shared by the binding calls
        ' that follow.
        f_dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), Session("TCSV_sSQL"), PageNumber, ddRows.SelectedValue, Session("MaximumRecords"), True)

        Call BindGrid(gridTE, f_dt, True)

        ' These calls run after BindGrid because they act on the rows and columns already bound.
        gp_BindSubmitImages(f_dt, gridTE, False)

        fp_Bind_VendorBillImage()

        fp_ShowHideHoursColumns()
        fp_ColorCoding()

        'Total Hours is needed to calculate percent
        'Need the select query to calculate the total and get breakouts for billable/non
        'Can not perform the 3 calculations in one query since it sums the seletions for all 3 Questions
        'Additionally this tight integration of 2 screens does not allow for duplication of code

        On Error Resume Next
        ' Each total is a separate SUM over the same joins, where text and filters as the count.
        ' Only the appended TEBill condition differs, because one combined query would sum all
        ' three selections together.
        If Session("DoNotShowTotalsSys") = False Then
            ' Only Total the hours for INTERNAL USERS
            Dim ls_SQL As String = ""
            Dim lsSQL2 As String = ""
            Dim lsimples As String


            'Total Hours
            If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") <> "" Then
                ls_SQL = "SELECT SUM(aHours) FROM (TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON TimeEntry.TransactionID=TransactionTable.TransactionID " & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & " "
            Else
                ls_SQL = "SELECT SUM(aHours) FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID " & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & " "
            End If

            lsSQL2 = ";"
            ' An empty scalar result, such as a SUM over no rows, becomes "0" so it can be
            ' formatted and checked below.
            lsMsg = gf_ExecuteQueryScalar(ls_SQL & lsSQL2, Session("cnGlobal"))
            If lsMsg = "" Then lsMsg = "0"
            lblTotHrs.Visible = True
            lblTotHrs.Text = "Total Hours = " & FormatNumber(lsMsg, HttpContext.Current.Session("DecimalPlacesForAmounts"))

            'Billable Hours
            lsSQL2 = "AND (TEBill = -1);"
            ' Billable hours are rows where TEBill is -1, which is how Visual Basic and Access
            ' store True.
            lsimples = gf_ExecuteQueryScalar(ls_SQL & lsSQL2, Session("cnGlobal"))
            If lsimples = "" Then lsimples = "0"
            lblBillablePercentage.Visible = True
            lblBillableHours.Visible = True
            lblNonBillableHours.Visible = True
            ' The division is skipped when the total is "0". Otherwise the percentage is 100 ×
            ' billable ÷ total: for example, 30 billable out of 40 total shows 75 with the
            ' session's decimal places.
            If lsMsg = "0" Then
                lblBillablePercentage.Text = "Billable Percentage = 0%"
                lblBillableHours.Text = "Billable Hours = 0 "
            Else
                lblBillablePercentage.Text = "Billable Percentage = " & FormatNumber(100 * lsimples / lsMsg, HttpContext.Current.Session("DecimalPlacesForAmounts")) & "%"
                lblBillableHours.Text = "Billable Hours = " & lsimples
            End If

            'NonBillable Hours
            lsSQL2 = "AND (TEBill = 0);"

            ' Non-billable hours are rows where TEBill is 0; an empty or zero result shows 0.
            lsimples = gf_ExecuteQueryScalar(ls_SQL & lsSQL2, Session("cnGlobal"))
            If lsimples = "0" Or lsimples = "" Then
                lblNonBillableHours.Text = "Non-Billable Hours = 0 "
            Else
                lblNonBillableHours.Text = "Non-Billable Hours = " & lsimples
            End If
        Else
            ' Otherwise hide all the caculated totals
            lblTotHrs.Visible = False
            lblBillablePercentage.Visible = False
            lblNonBillableHours.Visible = False
            lblBillableHours.Visible = False
            pnlTotal.Visible = False
        End If

        ' After binding, security is reapplied, the edit panel is hidden, and the copy link and
        ' the CopyEntriesClicked flag are reset, so a pending copy does not carry over a refresh.
        setSecurity()

        fp_HideEditPanel(True)
        '. 07-12-09. set the menu back to copy
        LnkPaste.Text = "Copy"
        ViewState("CopyEntriesClicked") = "False"
    End Sub

#End Region

End Class
