Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Partial Public Class PTO_PTOReview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request. Requests without a valid session, or without PTO access in the
    ''' session, get a message and the response ends before any control is touched. On the first
    ''' load the setup calls run in an order that matters. Permissions must be in ViewState before
    ''' fp_FillDD builds its employee filter. The view list must be filled before fp_FillDD reads
    ''' its index. The saved checkbox settings and the date range must be in place before
    ''' fp_BindGrid reads them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The session is valid only while Session("ID") still equals the current session ID. A new
        ' or expired session fails this test and gets the expire message instead of the page.
        If Session("ID") <> Session.SessionID Then
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        If Session("MainSecurity_PTO") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Called on postbacks as well, so the client variables are written into every response.
        gp_AddGlobalClientVar(Page) 'AddGlobal variables to page
        If Page.IsPostBack = False Then
            fp_getUserSecurityPTO()
            fp_ImplementSecurities()
            fp_FillCombos()
            fp_FillDD()
            fp_GetLastUserInfo()
            fp_FillDatedd()

            ' The first bind shows page 0 with 15 rows, newest requests first.
            fp_BindGrid(0, 15, " ORDER BY DateRequested DESC;")
            gp_MessageAlert(10, Page, False)

            ' A PTOID in the query string opens the page on one request. The grid is rebound with
            ' an extra PTOID condition, the first row is selected, and its memos are loaded.
            If Request.QueryString("PTOID") IsNot Nothing AndAlso Request.QueryString("PTOID") <> "" Then

                ' The PTOID condition is passed as the sort argument. fp_BindGrid appends that
                ' argument straight after its WHERE text, so this call filters to one request and
                ' applies no ORDER BY.
                fp_BindGrid(0, 15, " AND PTOID=" & gf_AppendSQLInsertString(Request.QueryString("PTOID").ToString, "GUID", Session("gs_DataProvider")))
                gridPTOReview.SelectedIndex = 0
                gridPTOReview_SelectedIndexChanged(Nothing, Nothing)

            End If

            ' Coming from reminders with ptoBy set, both ends of the From/To range become the same
            ' ID. The refresh then narrows the grid to that one employee, as far as the view and
            ' permissions filter by that range.
            If Request.QueryString("FromReminders") IsNot Nothing AndAlso Request.QueryString("FromReminders") = "true" AndAlso Request.QueryString("ptoBy") IsNot Nothing AndAlso Request.QueryString("ptoBy") <> "" Then
                txtFrom.Text = Request.QueryString("ptoBy")
                txtTo.Text = Request.QueryString("ptoBy")
                lnkRefresh_Click(Nothing, Nothing)
            End If

            ' The details panel starts hidden. Client script is left to show it.
            pnlDetails.Style.Add("display", "none")
        End If
        ' Gives client script the culture's short date pattern in lower case with a two-digit
        ' year. For example "M/d/yyyy" becomes "m/d/yy". Runs on every request.
        currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
    End Sub

    ''' <summary>
    ''' Restores the four status checkboxes from the per-user PTO_REVIEW_Setting value that
    ''' fp_SaveDisplaySettings writes as comma-separated numbers. For example "-1,0,0,-1" ticks
    ''' Approved and Rejected only.
    ''' </summary>
    Private Sub fp_GetLastUserInfo()
        Dim ls_selectValue As String
        Dim ls_Settings() As String
        Dim ls_userID As String
        ls_userID = UCase(Session("gs_UserID"))
        ls_selectValue = gf_GetSettings(Session("cnGlobal"), "PTO_REVIEW_Setting", "0", True, ls_userID, False)
        ls_Settings = Split(ls_selectValue, ",")
        ' Nothing is restored unless the stored value has more than two commas. An empty or
        ' default setting leaves the checkboxes as the markup sets them.
        If UBound(ls_Settings) > 1 Then
            chkApprovedOnly.Checked = ls_Settings(0)
            chkUnApprovedOnly.Checked = ls_Settings(1)
            chkSubmittedOnly.Checked = ls_Settings(2)
            chkRejectedOnly.Checked = ls_Settings(3)
        End If
    End Sub
    ''' <summary>
    ''' Writes the checkbox states back for the current user when the page is closed. Any failure
    ''' while saving is swallowed.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim ls_userID As String
        Dim ls_selectValue As String
        ls_userID = Session("gs_UserID").ToUpper
        Try
            ' CInt(True) is -1 and CInt(False) is 0, so four boxes give text like "-1,0,-1,0".
            ' When read back, "-1" converts to True and "0" to False.
            ls_selectValue = CInt(chkApprovedOnly.Checked)
            ls_selectValue = ls_selectValue & "," & CInt(chkUnApprovedOnly.Checked)
            ls_selectValue = ls_selectValue & "," & CInt(chkSubmittedOnly.Checked)
            ls_selectValue = ls_selectValue & "," & CInt(chkRejectedOnly.Checked)

            gf_WriteSettings(Session("cnGlobal"), "PTO_REVIEW_Setting", ls_selectValue, True, ls_userID, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the view list with five entries built from session labels. Their positions 0 to 4 are
    ''' the SelectedIndex values that fp_FillDD, ff_GetEmpQuery and fp_PrintReport switch on: all,
    ''' employees only, vendors only, employee groups, vendor groups.
    ''' </summary>
    Private Sub fp_FillCombos()
        Dim ls_ArrText() As String
        ReDim ls_ArrText(4)
        ls_ArrText(0) = "All " & Session("gs_Employee_CusLabels_0") & " and " & Session("VNDRCustonLabel") & ""
        ls_ArrText(1) = Session("gs_Employee_CusLabels_0") & " Only"
        ls_ArrText(2) = Session("VNDRCustonLabel") & " Only"
        ls_ArrText(3) = Session("gs_Employee_CusLabels_0") & " Groups"
        ls_ArrText(4) = Session("VNDRCustonLabel") & " Groups"

        ddViewBy.DataSource = ls_ArrText
        ddViewBy.DataBind()

    End Sub
    ''' <summary>
    ''' Attributes are added at PreRender, after the click handlers have run. That way the workflow
    ''' link reflects the grid selection that will be rendered.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        fp_AddControlAttributes()
    End Sub
    ''' <summary>
    ''' Turns the chosen period into From and To dates in txtDateFrom and txtDateTo, which
    ''' fp_BindGrid later parses. Both boxes are disabled except for CUSTOM. Most cases work from
    ''' the current month by stepping back to day 1 and then to the last day of the month.
    ''' </summary>
    Private Sub fp_FillDatedd()
        txtDateTo.Enabled = False
        txtDateFrom.Enabled = False

        Dim oDateFrom As Date
        Dim oDateTo As Date
        Dim iIndex As Integer

        Select Case ddPTOPeriod.SelectedValue.ToString.ToUpper
            Case "ALL"
                ' ALL writes a fixed wide range straight into the text boxes and leaves the Date
                ' variables unset. For that reason the final copy step skips ALL.
                txtDateFrom.Text = CDate("1/1/1970").Date
                txtDateTo.Text = CDate("1/1/2099").Date

            ' Steps back to day 1, then one month on less a day. On 15 March: index 14, From 1
            ' March, To 1 April minus a day, which is 31 March.
            Case "THIS MONTH"
                oDateFrom = Now.ToString
                oDateTo = Now.ToString
                iIndex = CDbl(Val(DatePart(DateInterval.Day, oDateFrom))) - 1
                oDateFrom = DateAdd(DateInterval.Day, -1 * iIndex, oDateFrom)
                oDateTo = DateAdd(DateInterval.Month, 1, oDateFrom)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)

            ' The same calculation on a date one month back. On 15 March it gives From 1 February
            ' and To 28 or 29 February.
            Case "LAST MONTH"
                oDateFrom = DateAdd(DateInterval.Month, -1, Now).ToString
                oDateTo = DateAdd(DateInterval.Month, -1, Now).ToString
                iIndex = CDbl(Val(DatePart(DateInterval.Day, oDateFrom))) - 1
                oDateFrom = DateAdd(DateInterval.Day, -1 * iIndex, oDateFrom)
                oDateTo = DateAdd(DateInterval.Month, 1, oDateFrom)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)

            ' Runs from the 1970 start date to the last day of the previous month. On 15 March, To
            ' becomes 28 or 29 February.
            Case "AS OF LAST MONTH"
                oDateFrom = gf_ConvertDateToString("1", "1", "1970")
                oDateTo = DateAdd(DateInterval.Month, -1, Now).ToString
                iIndex = CDbl(Val(DatePart(DateInterval.Day, oDateTo))) - 1
                oDateTo = DateAdd(DateInterval.Day, -1 * iIndex, oDateTo)
                oDateTo = DateAdd(DateInterval.Month, 1, oDateTo)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)

            ' Today minus (DayOfYear - 1) days is 1 January of the current year. To is today.
            Case "THIS YEAR TO DATE"
                oDateFrom = DateAdd(DateInterval.Day, -Today.DayOfYear + 1, Today)
                oDateTo = Now.ToShortDateString

            ' 1 January plus 12 months less a day gives 31 December.
            Case "THIS YEAR"
                oDateFrom = DateAdd(DateInterval.Day, -Today.DayOfYear + 1, Today)
                oDateTo = DateAdd(DateInterval.Month, 12, oDateFrom)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)

            ' The fiscal periods start at the company fiscal year begin date held in the session.
            ' The full-year case ends 12 months later less a day.
            Case "THIS FISCAL YEAR TO DATE"
                oDateFrom = Session("gs_CoFYBeginDate")
                oDateTo = Now.ToShortDateString

            Case "THIS FISCAL YEAR"
                oDateFrom = Session("gs_CoFYBeginDate")
                oDateTo = DateAdd(DateInterval.Month, 12, oDateFrom)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)

            ' First takes the whole previous month, then moves From back one more month. On 15
            ' March this gives 1 January to the end of February, so the current month is left out.
            Case "LAST 2 MONTHS"
                oDateFrom = DateAdd(DateInterval.Month, -1, Now).ToString
                oDateTo = DateAdd(DateInterval.Month, -1, Now).ToString
                iIndex = CDbl(Val(DatePart(DateInterval.Day, oDateFrom))) - 1
                oDateFrom = DateAdd(DateInterval.Day, -1 * iIndex, oDateFrom)
                oDateTo = DateAdd(DateInterval.Month, 1, oDateFrom)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)
                oDateFrom = DateAdd(DateInterval.Month, -1, oDateFrom).ToString

            ' Like LAST 2 MONTHS but moves From back two months. On 15 March this gives 1 December
            ' to the end of February.
            Case "LAST 3 MONTHS"
                oDateFrom = DateAdd(DateInterval.Month, -1, Now).ToString
                oDateTo = DateAdd(DateInterval.Month, -1, Now).ToString
                iIndex = CDbl(Val(DatePart(DateInterval.Day, oDateFrom))) - 1
                oDateFrom = DateAdd(DateInterval.Day, -1 * iIndex, oDateFrom)
                oDateTo = DateAdd(DateInterval.Month, 1, oDateFrom)
                oDateTo = DateAdd(DateInterval.Day, -1, oDateTo)
                oDateFrom = DateAdd(DateInterval.Month, -2, oDateFrom).ToString

            ' CUSTOM keeps the user's dates and enables the boxes. The typed text is reparsed
            ' through gf_ConvertDateToString, so unparseable text makes CDate throw here.
            Case "CUSTOM"
                txtDateTo.Enabled = True
                txtDateFrom.Enabled = True
                oDateFrom = gf_ConvertDateToString(CDate(txtDateFrom.Text).Day, CDate(txtDateFrom.Text).Month, CDate(txtDateFrom.Text).Year)
                oDateTo = gf_ConvertDateToString(CDate(txtDateTo.Text).Day, CDate(txtDateTo.Text).Month, CDate(txtDateTo.Text).Year)
        End Select
        ' Only the time part is dropped when the dates are written back. Now.ToString kept the
        ' time of day in the Date values above.
        If ddPTOPeriod.SelectedValue.ToString.ToUpper <> "ALL" Then
            txtDateFrom.Text = oDateFrom.Date
            txtDateTo.Text = oDateTo.Date
        End If

    End Sub

    ''' <summary>
    ''' Adds client-side behavior to controls on every render. The From/To boxes drive an
    ''' autocomplete named PTOReviewTableAjax, which reads the table that fp_FillDD stores under
    ''' that session key.
    ''' </summary>
    Private Sub fp_AddControlAttributes()
        ' Any text containing '[' is cleared before the lookup runs. The same rule is applied to
        ' txtTo below.
        txtFrom.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'PTOReviewTableAjax',true)")
        txtFrom.Attributes.Add("autocomplete", "off")
        txtFrom.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtFrom')")
        txtTo.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'PTOReviewTableAjax',true)")
        txtTo.Attributes.Add("autocomplete", "off")
        txtTo.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtTo')")
        lnkReject.Attributes.Add("onclick", "Javascript:return PTORejectMessageConfirm();")
        txtAreaPTORequest.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtAreaPTORequest.Attributes.Add("onkeypress", "javascript:return AlphaNumericMemoOnly(event)")
        txtAreaPTOApproval.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtAreaPTOApproval.Attributes.Add("onkeypress", "javascript:return AlphaNumericMemoOnly(event)")
        ' Delete asks for confirmation and does nothing when the client has disabled the link.
        lnkDelete.Attributes.Add("onclick", "Javascript:if(document.getElementById('lnkDelete').disabled==true){return false;} else{ return confirm('Are you sure you want to delete the PTO Request(s)?');}")
        ' With no grid row selected, the workflow link shows an alert and cancels navigation
        ' instead of opening a workflow window.
        If gridPTOReview.SelectedIndex = -1 Then
            lnkWorkFlow.Attributes.Remove("onclick")
            lnkWorkFlow.Attributes.Add("onclick", "WorkFlowAlert(); return false;")
        End If
    End Sub
    ''' <summary>
    ''' Builds the employee filter kept in ViewState from the permission flags. It then loads the
    ''' From/To lookup list for the current view into Session("PTOReviewTableAjax"). Permission
    ''' levels narrow the filter: all data uses ff_GetEmpQuery plus SUPERVISOR; otherwise the user
    ''' and their direct reports, or the user alone.
    ''' </summary>
    Private Sub fp_FillDD()
        Dim lrdr_TableView As DataTable = Nothing
        Dim ls_SQLString As String = ""
        Dim li_type As Integer
        Dim li_checkType As Integer

        ' The all-data branch embeds ff_GetEmpQuery, which depends on the current From/To text.
        ' The handler for a view change clears that text first, so the filter then covers the
        ' whole view.
        If ViewState("giPTO_AllowReadUpdateAllEmployeeData") = False Then
            If ViewState("giPTO_AllowReadUpdateEmployeeIManage") = True Then
                ' show employees I manage
                ViewState("gs_EmpFilter") = "AND ((EmployeeID = '" & Session("gs_UserID") & "') OR EmployeeID in ( SELECT EmployeeID FROM Employee WHERE EmpManager='" & Session("gs_UserID") & "')) "
            Else
                ViewState("gs_EmpFilter") = "AND (EmployeeID = '" & Session("gs_UserID") & "') "
            End If
        Else
            ViewState("gs_EmpFilter") = "AND (EmployeeID IN (" & ff_GetEmpQuery() & ") OR EmployeeID='SUPERVISOR') "
        End If

        Try
            ' Every case returns the columns ProjectID and ID in the form "code |. name". The SQL
            ' provider concatenates with + and coalesce; others use &. The group views read
            ' EmployeeGroup and do not apply the employee filter. li_type and li_checkType are
            ' only passed on in the full-list popup URLs below.
            Select Case ddViewBy.SelectedIndex
                Case 0
                    ' Case 0 lists all active employees and vendors. Cases 1 and 2 add IsSub=0 and
                    ' IsSub=-1 to split employees from vendors.
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQLString = "SELECT  EmployeeID AS ProjectID, EmployeeID + ' |. ' + coalesce(EmpFName,'')  as ID "
                    Else
                        ls_SQLString = "SELECT EmployeeID AS ProjectID, EmployeeID & "" |. "" & EmpFName  as ID "
                    End If
                    ls_SQLString += " FROM Employee WHERE Status = 'Active' "
                    ls_SQLString += ViewState("gs_EmpFilter") & ";"
                    li_type = 2
                    li_checkType = 1
                Case 1
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQLString = "SELECT  EmployeeID AS ProjectID, EmployeeID + ' |. ' + coalesce(EmpFName,'')  as ID "
                    Else
                        ls_SQLString = "SELECT EmployeeID AS ProjectID, EmployeeID & "" |. "" & EmpFName  as ID "
                    End If
                    ls_SQLString += " FROM Employee WHERE Status = 'Active' AND IsSub=0 "
                    ls_SQLString += ViewState("gs_EmpFilter") & ";"
                    li_type = 1
                    li_checkType = 0
                Case 2

                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQLString = "SELECT  EmployeeID AS ProjectID, EmployeeID + ' |. ' + coalesce(EmpFName,'')  as ID "
                    Else
                        ls_SQLString = "SELECT EmployeeID AS ProjectID, EmployeeID & "" |. "" & EmpFName  as ID "
                    End If
                    ls_SQLString += " FROM Employee WHERE Status = 'Active' AND IsSub=-1 "
                    ls_SQLString += ViewState("gs_EmpFilter") & ";"
                    li_type = 1
                    li_checkType = 2
                Case 3
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQLString = "SELECT  EGID AS ProjectID, EGID + ' |. ' + coalesce(EGName,'')  as ID "
                    Else
                        ls_SQLString = "SELECT EGID AS ProjectID, EGID & "" |. "" & EGName  as ID "
                    End If
                    ls_SQLString += " FROM EmployeeGroup WHERE IsInActive = 0 AND IsVendorGroup=0;"
                    li_type = 6
                    li_checkType = 0
                Case 4
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQLString = "SELECT  EGID AS ProjectID, EGID + ' |. ' + coalesce(EGName,'')  as ID "
                    Else
                        ls_SQLString = "SELECT EGID AS ProjectID, EGID & "" |. "" & EGName  as ID "
                    End If
                    ls_SQLString += " From EmployeeGroup WHERE IsInActive = 0 AND IsVendorGroup=-1;"
                    li_type = 26
                    li_checkType = 0
            End Select
            ' add item 
            imgListFrom.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=" & li_type & "&ReqObj=" & li_checkType & "&reqtextbxName=txtFrom&flts=True&TERUDNUrTEs=" & ViewState("giPTO_AllowReadUpdateAllEmployeeData") & "&EmpMNGR=" & ViewState("giPTO_AllowReadUpdateEmployeeIManage") & "','divFullList','txtFrom');")
            imgListTo.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=" & li_type & "&ReqObj=" & li_checkType & "&reqtextbxName=txtTo&flts=True&TERUDNUrTEs=" & ViewState("giPTO_AllowReadUpdateAllEmployeeData") & "&EmpMNGR=" & ViewState("giPTO_AllowReadUpdateEmployeeIManage") & "','divFullList','txtTo');")

            ' The result is kept in the session for the autocomplete in fp_AddControlAttributes.
            ' Any exception is swallowed, so a failed query leaves whatever table was stored
            ' before.
            lrdr_TableView = gf_GetDataTable(Session("CnGlobal"), ls_SQLString, 1, 10, Session("MaximumRecords"), True)
            Session("PTOReviewTableAjax") = lrdr_TableView
        Catch ex As Exception
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Clears the range because codes from one view, such as employee IDs, don't match another
    ''' view, such as group IDs. It then rebuilds the lookup list for the new view.
    ''' </summary>
    Protected Sub ddViewBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddViewBy.SelectedIndexChanged
        txtFrom.Text = ""
        txtTo.Text = ""
        fp_FillDD()
        txtFrom.Focus()

    End Sub

    ''' <summary>
    ''' Binds one page of PTORequests using custom paging. A COUNT query sets VirtualItemCount, and
    ''' then only the requested page is fetched. pSortField is appended verbatim after the WHERE
    ''' text, so callers use it either for an ORDER BY or for an extra condition.
    ''' </summary>
    Private Sub fp_BindGrid(Optional ByVal pCurrentPage As Int16 = 0, Optional ByVal pPageSize As Int16 = 15, Optional ByVal pSortField As String = " ORDER BY DateRequested DESC;")
        Dim lrdr_BindGrid As DataTable
        Dim ls_SQLWhere As String = ""
        Dim ls_ApprovalStatus As String = ""
        lrdr_BindGrid = New DataTable
        ' The dates are parsed before the Try, so unparseable date text raises out of this method
        ' instead of being swallowed.
        Dim ls_DateFrom As String = gf_ConvertDateToString(CDate(txtDateFrom.Text).Day, CDate(txtDateFrom.Text).Month, CDate(txtDateFrom.Text).Year)
        Dim ls_DateTo As String = gf_ConvertDateToString(CDate(txtDateTo.Text).Day, CDate(txtDateTo.Text).Month, CDate(txtDateTo.Text).Year)
        Dim count As Object

        Try

            ls_SQLWhere = ""
            ' ls_SQLWhere starts part-way through the clause, after "DateRequested BETWEEN ". JET
            ' dates are wrapped in # and other providers in quotes. The closing parenthesis here
            ' matches the "(" that is prefixed later.
            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then

                ls_SQLWhere = "#" & MakeUSDATE(CDate(ls_DateFrom), False) & "# AND #" & MakeUSDATE(CDate(ls_DateTo), False) & "#) "
            Else
                ls_SQLWhere = "'" & MakeUSDATE(CDate(ls_DateFrom), False) & "' AND '" & MakeUSDATE(CDate(ls_DateTo), False) & "') "

            End If


            ' Ticked statuses are OR-ed together. For example Approved plus Rejected gives
            ' "(ApprovalStatus=2 OR ApprovalStatus = 4)". Submitted matches statuses 1 and 3.
            If chkApprovedOnly.Checked = True Then
                ls_ApprovalStatus = "ApprovalStatus=2"
            End If
            If chkUnApprovedOnly.Checked = True Then ls_ApprovalStatus = ls_ApprovalStatus & If(ls_ApprovalStatus.Trim = "", "ApprovalStatus <> 2", " OR ApprovalStatus <> 2")
            If chkSubmittedOnly.Checked = True Then ls_ApprovalStatus = ls_ApprovalStatus & If(ls_ApprovalStatus.Trim = "", "(ApprovalStatus = 1 OR ApprovalStatus = 3)", " OR (ApprovalStatus = 1 OR ApprovalStatus = 3)")
            If chkRejectedOnly.Checked = True Then ls_ApprovalStatus = ls_ApprovalStatus & If(ls_ApprovalStatus.Trim = "", "ApprovalStatus = 4", " OR ApprovalStatus = 4")
            ' With no box ticked, this condition lets through rows whose status is not null.
            If ls_ApprovalStatus.Trim = "" Then ls_ApprovalStatus = "(ApprovalStatus IS NOT NULL) OR (ApprovalStatus > 0)"
            ls_SQLWhere = ls_SQLWhere & " AND (" & ls_ApprovalStatus & ")"
            ' Uses the same three permission levels as fp_FillDD, this time qualified with
            ' PTORequests.EmployeeID.
            If ViewState("giPTO_AllowReadUpdateAllEmployeeData") = False Then
                If ViewState("giPTO_AllowReadUpdateEmployeeIManage") = True Then
                    ' show employees I manage
                    ls_SQLWhere += "AND ((PTORequests.EmployeeID = '" & Session("gs_UserID") & "') OR PTORequests.EmployeeID in (Select EmployeeID from Employee where EmpManager='" & Session("gs_UserID") & "')) "
                Else
                    ls_SQLWhere += "AND (PTORequests.EmployeeID = '" & Session("gs_UserID") & "') "
                End If
            Else
                ls_SQLWhere += "AND (PTORequests.EmployeeID IN (" & ff_GetEmpQuery() & ") or PTORequests.EmployeeID='SUPERVISOR') "
            End If

            ' Stored before the free-text search is appended, so the session copy holds only the
            ' date, status and permission filters.
            Session("PTOReview_SQL_WHERE") = " WHERE (DateRequested BETWEEN " & ls_SQLWhere

            ' Free-text filtering comes from the posted event argument. "UID:" followed by an ID
            ' gives an exact PTOID match with quotes doubled. Any other text is turned into a
            ' clause by clsSearch for the PTORequests module.
            Dim filterFreeEnter As String = IIf(Request.Form(postEventArgumentID) Is Nothing, String.Empty, Request.Form(postEventArgumentID))
            If (filterFreeEnter <> String.Empty) Then
                If filterFreeEnter.Contains("UID:") Then
                    ls_SQLWhere += " AND PTOID = '" + filterFreeEnter.Split(New String() {"UID:"}, StringSplitOptions.None)(1).Replace("'", "''") + "'"
                Else
                    ls_SQLWhere += " AND " & New clsSearch.WSSearch(clsSearch.enModule.PTORequests).GetWhereClause(filterFreeEnter)
                End If
            End If
            ' The count uses the same WHERE as the page query but no sort text. Passing a
            ' condition as pSortField therefore does not affect the page count.
            count = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PTORequests WHERE (DateRequested BETWEEN " & ls_SQLWhere, Session("cnGlobal"))
            ' Visual Basic treats Nothing as equal to "", so an empty or missing count also sets
            ' the count to 0.
            If count <> "" Then
                gridPTOReview.VirtualItemCount = CInt(count)
            Else
                gridPTOReview.VirtualItemCount = 0
            End If
            ' The page index is set before DataBind so the grid's pager matches the slice fetched
            ' below.
            gridPTOReview.CurrentPageIndex = pCurrentPage

            ls_SQLWhere = "SELECT * FROM PTORequests WHERE (DateRequested BETWEEN " & ls_SQLWhere & pSortField
            lrdr_BindGrid = gf_GetDataTable(Session("CnGlobal"), ls_SQLWhere, pCurrentPage, pPageSize, Session("MaximumRecords"), False)

            gridPTOReview.DataSource = lrdr_BindGrid
            gridPTOReview.DataBind()

            ' Rebinding clears the memo boxes. The current selection's memos are loaded again only
            ' through gridPTOReview_SelectedIndexChanged.
            txtAreaPTOApproval.Value = ""
            txtAreaPTORequest.Value = ""
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns a subquery of EmployeeIDs for the current view and the From/To range. It is embedded
    ''' in IN (...) filters and used by fp_PrintReport. Quotes in the typed codes are doubled.
    ''' </summary>
    Private Function ff_GetEmpQuery() As String
        Dim ls_query As String
        ls_query = "SELECT EmployeeID FROM Employee "
        Try
            ' A blank From or To means no range. The query then covers the whole view: every
            ' employee for case 0, IsSub=0 or IsSub=-1 for cases 1 and 2, and every employee for
            ' the group cases.
            Select Case ddViewBy.SelectedIndex
                Case 0
                    If (txtFrom.Text.Trim = "" Or txtTo.Text.Trim = "") Then
                        ls_query = "SELECT EmployeeID  FROM Employee "
                        Return ls_query
                    End If
                    ' For example From "A100" and To "A200" give EmployeeID BETWEEN 'A100' AND
                    ' 'A200'.
                    ls_query = "SELECT EmployeeID FROM Employee where EmployeeID Between '" & txtFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtTo.Text.Trim.Replace("'", "''") & "'"
                    Return ls_query
                Case 1
                    If (txtFrom.Text.Trim = "" Or txtTo.Text.Trim = "") Then
                        ls_query = "SELECT EmployeeID FROM Employee where isSub=0"
                        Return ls_query
                    End If
                    ls_query = "SELECT EmployeeID FROM Employee WHERE EmployeeID BETWEEN '" & txtFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtTo.Text.Trim.Replace("'", "''") & "' AND isSub=0 "
                    Return ls_query
                Case 2
                    If (txtFrom.Text.Trim = "" Or txtTo.Text.Trim = "") Then
                        ls_query = "SELECT EmployeeID FROM Employee where isSub=-1"
                        Return ls_query
                    End If
                    ls_query = "SELECT EmployeeID FROM Employee WHERE EmployeeID BETWEEN '" & txtFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtTo.Text.Trim.Replace("'", "''") & "' AND isSub=-1 "
                    Return ls_query
                ' For group views the range applies to group codes (EGID). Members are joined
                ' through the group detail table and deduplicated. Case 3 keeps IsSub=0 and case 4
                ' keeps IsSub <> 0.
                Case 3
                    If (txtFrom.Text.Trim = "" Or txtTo.Text.Trim = "") Then
                        ls_query = "SELECT EmployeeID  FROM Employee"
                        Return ls_query
                    End If
                    ls_query = "SELECT Distinct Employee.EmployeeID FROM Employee LEFT JOIN employeeGroupDetail ON  employeeGroupDetail.EmployeeID=Employee.EmployeeID  WHERE EGID between '" & txtFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtTo.Text.Trim.Replace("'", "''") & "' AND Employee.IsSub=0"
                    Return ls_query
                Case 4
                    If (txtFrom.Text.Trim = "" Or txtTo.Text.Trim = "") Then
                        ls_query = "SELECT EmployeeID  FROM Employee"
                        Return ls_query
                    End If
                    ls_query = "SELECT Distinct Employee.EmployeeID FROM Employee LEFT JOIN EmployeeGroupDetail ON  EmployeeGroupDetail.EmployeeID=Employee.EmployeeID  WHERE EGID between '" & txtFrom.Text.Trim.Replace("'", "''") & "' AND '" & txtTo.Text.Trim.Replace("'", "''") & "' AND Employee.IsSub <>0 "
                    Return ls_query
            End Select

        Catch ex As Exception

        End Try
        ' Reached only if ddViewBy.SelectedIndex is outside 0 to 4 or an exception occurs. It then
        ' returns every employee.
        Return ls_query
    End Function
    ''' <summary>
    ''' Loads the PTO permission flags into ViewState, and the rest of the page reads only these.
    ''' Every flag starts True. A flag is cleared only when security is on, the user is not
    ''' SUPERVISOR, and the matching position in the stored setting string is 0.
    ''' </summary>
    Private Function fp_getUserSecurityPTO() As Boolean
        Const AllowRead = 0
        Const AllowUpdateDelete = 1
        Const AllowPrint = 2
        Const AllowApproveReject = 3
        Const AllowReadUpdateAllEmployeeData = 4
        Const AllowReadUpdateEmployeeIManage = 5
        Const AllowEditApprovedEntry = 6



        Dim i As Int16
        Dim liCnt As Int16
        Dim ByRet() As Byte
        Dim ls_resultstring As String = ""
        ' Eight slots all start at 1, so a position that is missing or fails to parse counts as
        ' allowed. The constants above use positions 0 to 6.
        ReDim ByRet(7)

        i = 0
        ViewState("giPTO_AllowRead") = True
        ViewState("giPTO_AllowUpdateDelete") = True
        ViewState("giPTO_AllowPrint") = True
        ViewState("giPTO_AllowApproveReject") = True
        ViewState("giPTO_AllowReadUpdateAllEmployeeData") = True
        ViewState("giPTO_AllowReadUpdateEmployeeIManage") = True
        ViewState("giPTO_AllowEditApprovedEntry") = True
        ' start from vew and end with insert
        For liCnt = 0 To 7
            ByRet(liCnt) = "1"
        Next

        ls_resultstring = gf_GetSecuritySettings(49, Session("gs_UserID"), Session("cnGlobal"), True, False)
        ' Empty fields between pipes become "1". The replace runs three times because one pass
        ' leaves every other gap in a run. "1|||0" becomes "1|1||0" after one pass and "1|1|1|0"
        ' after two.
        ls_resultstring = ls_resultstring.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        ' Reads every second character, which assumes one-character values separated by single
        ' pipes. "1|0|1" gives slots 1, 0, 1.
        For liCnt = 0 To Len(Trim(ls_resultstring)) - 1 Step 2
            Try

                ' A character that doesn't convert to a byte, or a ninth or later value, throws
                ' inside the Try and is ignored. The slot keeps its default of 1.
                ByRet(i) = CStr(ls_resultstring.Substring(liCnt, 1))
            Catch
                ' If error, leave permissions at defaults, unless default is set to not allow all
            End Try
            i = i + 1
        Next

        ' Comparing a byte to False is true only for 0, so only an explicit 0 denies a permission.
        If Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            ' check to see if sucurities are turned on then write them to global variables

            If ByRet(AllowRead) = False Then
                ViewState("giPTO_AllowRead") = False
            End If
            If ByRet(AllowUpdateDelete) = False Then
                ViewState("giPTO_AllowUpdateDelete") = False
            End If
            If ByRet(AllowPrint) = False Then
                ViewState("giPTO_AllowPrint") = False
            End If
            If ByRet(AllowApproveReject) = False Then
                ViewState("giPTO_AllowApproveReject") = False
            End If
            If ByRet(AllowReadUpdateAllEmployeeData) = False Then
                ViewState("giPTO_AllowReadUpdateAllEmployeeData") = False
            End If
            If ByRet(AllowReadUpdateEmployeeIManage) = False Then
                ViewState("giPTO_AllowReadUpdateEmployeeIManage") = False
            End If
            If ByRet(AllowEditApprovedEntry) = False Then
                ViewState("giPTO_AllowEditApprovedEntry") = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Applies the ViewState flags to the UI. No read access ends the response. Other missing
    ''' rights disable the matching links. hdnAllowEdit is set to "False" for client script when the
    ''' user may not update, or may not edit approved entries.
    ''' </summary>
    Private Sub fp_ImplementSecurities()

        If ViewState("giPTO_AllowRead") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        If ViewState("giPTO_AllowPrint") = False Then
            lnkPrint.Enabled = False
            lnkPrintPTO1.Enabled = False
            lnkPrintPTO2.Enabled = False
            lnkPrintPTO3.Enabled = False
        End If
        If ViewState("giPTO_AllowApproveReject") = False Then
            lnkReject.Enabled = False
            lnkApprove.Enabled = False
            lnkUnapprove.Enabled = False
        End If
        ' Unapprove is disabled both here and in the approve/reject block above, so it needs both
        ' rights.
        If ViewState("giPTO_AllowUpdateDelete") = False Then
            lnkDelete.Enabled = False
            lnkSave.Enabled = False
            lnkUnapprove.Enabled = False
            hdnAllowEdit.Value = "False"
        End If
        If ViewState("giPTO_AllowEditApprovedEntry") = False Then
            hdnAllowEdit.Value = "False"
        End If
    End Sub
    ''' <summary>
    ''' Only recalculates the date boxes. The grid keeps showing the old range until it is
    ''' refreshed.
    ''' </summary>
    Protected Sub ddPTOPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPTOPeriod.SelectedIndexChanged
        fp_FillDatedd()
        ddPTOPeriod.Focus()
    End Sub


    ''' <summary>
    ''' Approves every ticked row on the current grid page. For each row it sets status 2 with the
    ''' approver and writes a workflow entry. It then notifies the employee if their settings ask
    ''' for it and, outside the BAS and LITE flavors, creates an automatic time record once. Any
    ''' exception is logged and stops the loop, but rows already updated stay approved.
    ''' </summary>
    Protected Sub fp_ApprovePTO()
        Dim li_ctr As Integer
        Dim ls_sql As String = ""
        Dim ls_from_Email_Address As String
        Dim ls_message As String
        Dim ls_email_address As String
        Dim ls_reminder_setting As String
        Dim ls_employeeIDList As String
        Dim ls_subject As String
        Try
            ' The sender address is read once for all notifications in this batch.
            ls_from_Email_Address = gf_GetSettings(Web.HttpContext.Current.Session("cnGlobal"), "SMTP_EMAIL_FROM", "", False, "", False)
            ' Only rows on the displayed page are seen, because custom paging binds one page at a
            ' time.
            For li_ctr = 0 To gridPTOReview.Items.Count - 1
                If CType(gridPTOReview.Items(li_ctr).Cells(1).FindControl("chkSelect"), CheckBox).Checked = True Then
                    ls_sql = "UPDATE PTORequests SET ApprovalStatus = 2, ApprovedBy='" & Session("gs_UserID") & "'"
                    ' The SQL provider gets a quoted, braced GUID string. Other providers get the
                    ' {guid {...}} literal.
                    If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        ls_sql &= " WHERE PTOID ='{" & gridPTOReview.Items(li_ctr).Cells(0).Text.Trim & "}'"
                    Else
                        ls_sql &= " WHERE PTOID = {guid {" & gridPTOReview.Items(li_ctr).Cells(0).Text.Trim & "}}"
                    End If

                    gf_ExecuteQuery(Session("cnGlobal"), ls_sql)
                    ' Cell 0 holds the PTOID and cell 13 supplies the status value passed to the
                    ' workflow entry, with "&nbsp;" stripped from empty cells.
                    gf_WriteToWorkFlow(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, 16, 2, Session("gs_UserID"), "", gridPTOReview.Items(li_ctr).Cells(13).Text.Replace("&nbsp;", ""), "Billing and Payroll", Nothing, Nothing, "", -1)

                    ' Notification settings are per employee, keyed by the upper-cased employee ID
                    ' from cell 4 plus a suffix. The default "0" converts to False, which means no
                    ' notice.
                    If gf_GetSettings(Session("cnGlobal"), gridPTOReview.Items(li_ctr).Cells(4).Text.Trim.ToUpper & "_NOTIFY_PTOAPPREJ_VIA_EMAIL", "0", False, "", False) Then
                        ls_reminder_setting = String.Empty
                        Dim ls_remindersendSetting As String = gf_GetSettings(Session("cnGlobal"), gridPTOReview.Items(li_ctr).Cells(4).Text.Trim.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "", False)
                        ' "1" means email only and "2" means message only. "3", and any other
                        ' value, means both.
                        If (ls_remindersendSetting = "1") Then
                            ls_reminder_setting = "Email"
                        ElseIf (ls_remindersendSetting = "2") Then
                            ls_reminder_setting = "Message"
                        ElseIf (ls_remindersendSetting = "3") Then
                            ls_reminder_setting = "Both"
                        Else
                            ls_reminder_setting = "Both"
                        End If
                        ' Cells 5, 6 and 7 supply the start date, end date and hours quoted in the
                        ' notice. No email is sent when the employee has no address, but the
                        ' in-app message is still sent when it is chosen.
                        ls_employeeIDList = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & gridPTOReview.Items(li_ctr).Cells(4).Text.Trim & "';", Session("cnGlobal"))
                        If (ls_reminder_setting.ToUpper = "BOTH" OrElse ls_reminder_setting.ToUpper = "EMAIL") Then
                            If ls_employeeIDList <> "" Then
                                'Email the employee
                                ls_subject = Session("gs_UserID") & " has approved your Personal Time Off request"
                                ls_email_address = ls_employeeIDList
                                ls_message = Session("gs_UserID") & " has approved your Personal Time Off request for " & gridPTOReview.Items(li_ctr).Cells(7).Text.Trim & " Hours starting on " & gridPTOReview.Items(li_ctr).Cells(5).Text.Trim & " and ending on " & gridPTOReview.Items(li_ctr).Cells(6).Text.Trim & "."
                                gf_SendEmail(ls_email_address, "", "", ls_from_Email_Address, ls_subject, ls_message)
                            End If
                        End If
                        If ls_reminder_setting.ToUpper = "BOTH" OrElse ls_reminder_setting.ToUpper = "MESSAGE" Then
                            'Send a message to the employee
                            ls_message = Session("gs_UserID") & " has approved your Personal Time Off request for " & gridPTOReview.Items(li_ctr).Cells(7).Text.Trim & " Hours starting on " & gridPTOReview.Items(li_ctr).Cells(5).Text.Trim & " and ending on " & gridPTOReview.Items(li_ctr).Cells(6).Text.Trim & "."
                            gf_SendMessage(ls_message, gridPTOReview.Items(li_ctr).Cells(4).Text.Trim, Session("gs_UserID"))
                        End If
                    End If

                    ' The existence check prevents a second automatic time record when an already
                    ' approved request is approved again.
                    If Session("gs_ProdFlavor") <> "BAS" AndAlso Session("gs_ProdFlavor") <> "LITE" Then
                        If gf_AutoTimeRecordPTOExists(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim) = False Then
                            gp_MakeAutomaticTEFromPTO(gridPTOReview.Items(li_ctr).Cells(gp_GetCellIndex(gridPTOReview, "PTOID")).Text.Trim)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

        ' Rebinds the same page with the default sort, so new statuses show and the memo boxes are
        ' cleared.
        fp_BindGrid(gridPTOReview.CurrentPageIndex, pSortField:=" ORDER BY DateRequested DESC;")

    End Sub
    Private Sub GetCompTimeRemaining(ByVal employeeID As String)
    End Sub
    ''' <summary>
    ''' Wires client script into each bound row. The header checkbox selects all rows. Row
    ''' checkboxes enable Delete only when the user has update/delete rights. Status codes from cell
    ''' 12 are turned into tooltip text.
    ''' </summary>
    Protected Sub gridPTOReview_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridPTOReview.ItemDataBound

        If e.Item.ItemType = ListItemType.Header AndAlso e.Item.FindControl("chkSelectHeader") IsNot Nothing Then
            ' The script gets "false" when delete rights are present, because Not True renders as
            ' "false". Unticking the header always disables Delete.
            CType(e.Item.FindControl("chkSelectHeader"), System.Web.UI.WebControls.CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" & CType(e.Item.FindControl("chkSelectHeader"), System.Web.UI.WebControls.CheckBox).ClientID & "','chkSelect','gridPTOReview',3);if(document.getElementById('" & CType(e.Item.FindControl("chkSelectHeader"), System.Web.UI.WebControls.CheckBox).ClientID & "').checked==true){document.getElementById('lnkDelete').disabled=" & (Not ViewState("giPTO_AllowUpdateDelete")).ToString.ToLower & "; bindWorkflowIcon(true); } else {document.getElementById('lnkDelete').disabled=true; bindWorkflowIcon(false); }")
        End If

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            If e.Item.FindControl("chkSelect") IsNot Nothing Then
                CType(e.Item.FindControl("chkSelect"), System.Web.UI.WebControls.CheckBox).Attributes.Add("onclick", "javascript:if(document.getElementById('" & CType(e.Item.FindControl("chkSelect"), System.Web.UI.WebControls.CheckBox).ClientID & "').checked==true){document.getElementById('lnkDelete').disabled=" & (Not ViewState("giPTO_AllowUpdateDelete")).ToString.ToLower & ";} else {  bindWorkflowIcon(false);  }")
            End If

            If e.Item.FindControl("imgStatusButton") IsNot Nothing Then
                ' Codes 1 to 4 map to Submitted, Approved, Forward and Rejected. Any other value
                ' leaves no tooltip.
                If e.Item.Cells(12).Text = "1" Then
                    CType(e.Item.FindControl("imgStatusButton"), System.Web.UI.WebControls.Image).ToolTip = "Submitted"
                ElseIf e.Item.Cells(12).Text = "2" Then
                    CType(e.Item.FindControl("imgStatusButton"), System.Web.UI.WebControls.Image).ToolTip = "Approved"
                ElseIf e.Item.Cells(12).Text = "3" Then
                    CType(e.Item.FindControl("imgStatusButton"), System.Web.UI.WebControls.Image).ToolTip = "Forward"
                ElseIf e.Item.Cells(12).Text = "4" Then
                    CType(e.Item.FindControl("imgStatusButton"), System.Web.UI.WebControls.Image).ToolTip = "Rejected"
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Paging rebinds with the default date sort, so any column sort picked earlier is not carried
    ''' to the new page.
    ''' </summary>
    Protected Sub gridPTOReview_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridPTOReview.PageIndexChanged
        Try
            gridPTOReview.CurrentPageIndex = e.NewPageIndex
            fp_BindGrid(e.NewPageIndex, pSortField:=" ORDER BY DateRequested DESC;")
            gridPTOReview.SelectedIndex = 0
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Loads the selected request's two memo fields into the text areas, ticks that row's checkbox,
    ''' and points the workflow link at this PTOID. It is also called directly, with Nothing
    ''' arguments, from Page_Load and chkSelect_Clicked after they set SelectedIndex.
    ''' </summary>
    Protected Sub gridPTOReview_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPTOReview.SelectedIndexChanged
        Dim ls_sql As String = ""
        Dim lrdr_sql As IDataReader = Nothing
        Dim lstr_ID As String = ""
        txtAreaPTORequest.Value = ""
        txtAreaPTOApproval.Value = ""

        Try
            lstr_ID = gridPTOReview.SelectedItem.Cells(0).Text.Trim
            ' FindControl called on a cell searches the row's naming container, so any cell of the
            ' row finds the row's chkSelect.
            CType(gridPTOReview.SelectedItem.Cells(2).FindControl("chkSelect"), CheckBox).Checked = True
            ls_sql = "SELECT RequestMemo, AdminMemo FROM PTORequests WHERE PTOID = "
            ' This check is for JET. Every other provider gets the quoted form, unlike the approve
            ' and reject methods, which check for SQL.
            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ls_sql &= "{guid {" & lstr_ID & "}}"
            Else
                ls_sql &= "'{" & lstr_ID & "}'"
            End If
            lrdr_sql = gf_ExecuteReader(ls_sql, Session("cnGlobal"))
            If lrdr_sql.Read Then
                'get view information'
                If Not IsDBNull(lrdr_sql.Item("RequestMemo")) Then
                    ' Null memos leave the boxes empty. Other values pass through CRTF2Text before
                    ' display.
                    txtAreaPTORequest.Value = CRTF2Text(lrdr_sql.Item("RequestMemo"))
                End If
                If Not IsDBNull(lrdr_sql.Item("AdminMemo")) Then
                    txtAreaPTOApproval.Value = CRTF2Text(lrdr_sql.Item("AdminMemo"))
                End If
            End If
            gp_CloseReader(lrdr_sql)

            ' Selecting a row re-enables Delete on the server according to the update/delete
            ' right.
            lnkDelete.Enabled = ViewState("giPTO_AllowUpdateDelete")
            If lstr_ID.ToString <> "" Then
                lnkWorkFlow.Attributes.Remove("onclick")
                lnkWorkFlow.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" & lstr_ID.ToString & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();return false;")
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(lrdr_sql)
        End Try
    End Sub

    ''' <summary>
    ''' Rejects ticked rows on the current page. Only rows whose cell 13 holds 1 or 3 are set to
    ''' status 4, get a workflow entry and are notified. The IDs of all ticked rows are still
    ''' collected for the follow-up message screen. Any exception is swallowed, and the grid is
    ''' rebound either way.
    ''' </summary>
    Protected Sub fp_RejectPTORequest()
        Dim li_ctr As Integer
        Dim ls_sql As String = ""
        Dim ls_from_Email_Address As String = ""
        Dim ls_employee_IDS As String = ""
        Dim ls_message As String = ""
        Dim ls_email_address As String
        Dim ls_reminder_setting As String
        ls_from_Email_Address = gf_GetSettings(Web.HttpContext.Current.Session("cnGlobal"), "SMTP_EMAIL_FROM", "", False, "", False)
        Try
            For li_ctr = 0 To gridPTOReview.Items.Count - 1
                If CType(gridPTOReview.Items(li_ctr).Cells(1).FindControl("chkSelect"), CheckBox).Checked = True AndAlso IsDBNull(gridPTOReview.Items(li_ctr).Cells(13).Text.Trim) = False Then
                    ' Collected for every ticked row, rejected or not. ls_message keeps only the
                    ' text for the last ticked row.
                    ls_employee_IDS &= gridPTOReview.Items(li_ctr).Cells(4).Text.Trim & ","
                    ls_message = Session("gs_UserID") & " has rejected your Personal Time Off request for " & gridPTOReview.Items(li_ctr).Cells(7).Text.Trim & " Hours starting on " & gridPTOReview.Items(li_ctr).Cells(5).Text.Trim & " and ending on " & gridPTOReview.Items(li_ctr).Cells(6).Text.Trim & "."

                    ' Rows with other values in cell 13 are skipped, so an already approved or
                    ' rejected request is not changed here.
                    If gridPTOReview.Items(li_ctr).Cells(13).Text.Trim = 1 Or gridPTOReview.Items(li_ctr).Cells(13).Text.Trim = 3 Then
                        ls_sql = "UPDATE PTORequests SET ApprovalStatus = 4, ApprovedBy='" & Session("gs_UserID") & "'"
                        If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                            ls_sql &= " WHERE PTOID ='{" & gridPTOReview.Items(li_ctr).Cells(0).Text.Trim & "}'"
                        Else
                            ls_sql &= " WHERE PTOID = {guid {" & gridPTOReview.Items(li_ctr).Cells(0).Text.Trim & "}}"
                        End If
                        gf_ExecuteQuery(Session("cnGlobal"), ls_sql)
                        gf_WriteToWorkFlow(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, 16, 4, Session("gs_UserID"), "", gridPTOReview.Items(li_ctr).Cells(13).Text.Replace("&nbsp;", ""), "Billing and Payroll", Nothing, Nothing, "", -1)


                        ' The per-employee setting key and the 1/2/3 mapping are the same as in
                        ' fp_ApprovePTO. Here the email address is fetched before the channel is
                        ' chosen.
                        If gf_GetSettings(Session("cnGlobal"), gridPTOReview.Items(li_ctr).Cells(4).Text.Trim.ToUpper & "_NOTIFY_PTOAPPREJ_VIA_EMAIL", "0", False, "", False) Then
                            ls_email_address = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & gridPTOReview.Items(li_ctr).Cells(4).Text.Trim & "';", Session("cnGlobal"))
                            ls_reminder_setting = String.Empty
                            Dim ls_remindersendSetting As String = gf_GetSettings(Session("cnGlobal"), gridPTOReview.Items(li_ctr).Cells(4).Text.Trim.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "", False)
                            If (ls_remindersendSetting = "1") Then
                                ls_reminder_setting = "Email"
                            ElseIf (ls_remindersendSetting = "2") Then
                                ls_reminder_setting = "Message"
                            ElseIf (ls_remindersendSetting = "3") Then
                                ls_reminder_setting = "Both"
                            Else
                                ls_reminder_setting = "Both"
                            End If
                            If (ls_reminder_setting.ToUpper = "BOTH" OrElse ls_reminder_setting.ToUpper = "EMAIL") Then
                                If ls_email_address <> "" Then
                                    'Email the employee
                                    gf_SendEmail(ls_email_address, "", "", ls_from_Email_Address, Session("gs_UserID") & " has rejected your Personal Time Off request for " & gridPTOReview.Items(li_ctr).Cells(7).Text.Trim & " Hours Has been Rejected starting on " & gridPTOReview.Items(li_ctr).Cells(5).Text.Trim & " and ending on " & gridPTOReview.Items(li_ctr).Cells(6).Text.Trim & ".", Session("gs_UserID") & " has rejected your Personal Time Off request for " & gridPTOReview.Items(li_ctr).Cells(7).Text.Trim & " Hours starting on " & gridPTOReview.Items(li_ctr).Cells(5).Text.Trim & " and ending on " & gridPTOReview.Items(li_ctr).Cells(6).Text.Trim & ".")
                                End If
                            End If
                            If (ls_reminder_setting.ToUpper = "BOTH" OrElse ls_reminder_setting.ToUpper = "MESSAGE") Then
                                'Send a message to the employee
                                gf_SendMessage(Session("gs_UserID") & " has rejected your Personal Time Off request for " & gridPTOReview.Items(li_ctr).Cells(7).Text.Trim & " Hours starting on " & gridPTOReview.Items(li_ctr).Cells(5).Text.Trim & " and ending on " & gridPTOReview.Items(li_ctr).Cells(6).Text.Trim & ".", gridPTOReview.Items(li_ctr).Cells(4).Text.Trim, Session("gs_UserID"))
                            End If
                        End If
                    End If

                End If
            Next

            ' HiddenMessage set to 1 by the client asks for the message compose screen. It is
            ' reset to 0 so a later postback does not open it again.
            If HiddenMessage.Value = 1 Then
                HiddenMessage.Value = 0
                ' The trailing comma is removed from the collected list, so "E1,E2," becomes
                ' "E1,E2".
                If ls_employee_IDS <> "" Then
                    'Change Employee ID's list to remove last comma
                    ls_employee_IDS = ls_employee_IDS.Remove(ls_employee_IDS.Length - 1, 1)

                    ' The parent frame is sent to message compose with the last rejection text in
                    ' rMsg. The recipients go through Session("pSubmittedBy") instead of the URL.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(PTO_PTOReview), "MyWin", "<SCRIPT LANGUAGE=JAVASCRIPT>parent.location.href='../wbFrmMain.aspx?pageLink=Message/MessageCompose.aspx?CalledFrm=PTOREVIEW&rMsg=" & ls_message & "&currentTabStrip=ts_home&pagetitle=Message&currentBtn=btnhome&currentTabButton=tab_message" & "';</SCRIPT>")

                    Session("pSubmittedBy") = ls_employee_IDS
                End If
            End If

        Catch ex As Exception
        End Try

        ' Rebinds the current page with the default sort after any outcome, including a swallowed
        ' exception.
        fp_BindGrid(gridPTOReview.CurrentPageIndex, pSortField:=" ORDER BY DateRequested DESC;")

    End Sub
    ''' <summary>
    ''' Sets ticked rows on the current page back to status 1 and records the current user as
    ''' ApprovedBy. It writes no workflow entry, sends no notification and leaves automatic time
    ''' records as they are.
    ''' </summary>
    Protected Sub fp_UnapprovePTORequest()
        Dim li_ctr As Integer
        Dim ls_sql As String = ""
        Try
            For li_ctr = 0 To gridPTOReview.Items.Count - 1
                If CType(gridPTOReview.Items(li_ctr).Cells(1).FindControl("chkSelect"), CheckBox).Checked = True Then
                    ls_sql = "UPDATE PTORequests SET ApprovalStatus = 1, ApprovedBy='" & Session("gs_UserID") & "'"
                    If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        ls_sql &= " WHERE PTOID ='{" & gridPTOReview.Items(li_ctr).Cells(0).Text.Trim & "}'"
                    Else
                        ls_sql &= " WHERE PTOID = {guid {" & gridPTOReview.Items(li_ctr).Cells(0).Text.Trim & "}}"
                    End If

                    gf_ExecuteQuery(Session("cnGlobal"), ls_sql)

                End If
            Next
        Catch ex As Exception
        End Try
        fp_BindGrid(gridPTOReview.CurrentPageIndex, pSortField:=" ORDER BY DateRequested DESC;")
    End Sub
    ''' <summary>
    ''' Saves both memo text areas to the selected request. Without a selected row it does nothing.
    ''' Text is passed through gf_CleanString before being put in the quoted SQL values. Errors are
    ''' swallowed.
    ''' </summary>
    Protected Sub fp_UpdatePTO()
        Dim ls_sql As String = ""
        Try
            If gridPTOReview.SelectedIndex = -1 Then Exit Sub
            ls_sql = "UPDATE PTORequests SET RequestMemo='" & gf_CleanString(txtAreaPTORequest.Value.Trim) & "',"
            ls_sql &= " AdminMemo='" & gf_CleanString(txtAreaPTOApproval.Value.Trim) & "' "
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                ls_sql &= " WHERE PTOID ='{" & gridPTOReview.SelectedItem.Cells(0).Text.Trim & "}'"
            Else
                ls_sql &= " WHERE PTOID = {guid {" & gridPTOReview.SelectedItem.Cells(0).Text.Trim & "}}"
            End If
            gf_ExecuteQuery(Session("cnGlobal"), ls_sql)
            ' Records a Modify activity in the event log against the employee ID in cell 4.
            WriteToEventLogFile(Session("gs_UserID").ToString, "Activity", "Modify", gridPTOReview.SelectedItem.Cells(4).Text.Trim)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every ticked row on the current page. Cleanup of attachments, workflow, automatic
    ''' time record and ID history runs only for rows whose DELETE reported at least one affected
    ''' row. The message reports that count.
    ''' </summary>
    Protected Sub fp_DeletePTORequest()
        Dim li_ctr As Integer
        Dim li_deletedcount As Integer = 0
        Dim ls_sql As String = ""
        For li_ctr = 0 To gridPTOReview.Items.Count - 1
            ' The PTOID is formatted for the active provider by gf_AppendSQLInsertString.
            If CType(gridPTOReview.Items(li_ctr).Cells(2).FindControl("chkSelect"), CheckBox).Checked = True Then
                ls_sql = "DELETE FROM PTORequests WHERE PTOID =" & gf_AppendSQLInsertString(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, "guid", Session("gs_DataProvider")) & ";"
                Dim li_ret As Integer
                li_ret = gf_ExecuteQuery(Session("cnGlobal"), ls_sql)
                If li_ret > 0 Then
                    li_deletedcount = li_deletedcount + 1

                    'delete attached files
                    gp_DeleteAttachedFiles(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, "PTORequests", FileAttachmentEntryType.PTO)

                    'delete from workflow
                    gf_DeleteFromWorkFlow(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, True, Nothing, 16)

                    'delete for Time Record
                    If gf_AutoTimeRecordPTOExists(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim) = True Then
                        gp_DeleteTimeRecordPTO(gridPTOReview.Items(li_ctr).Cells(0).Text.Trim)
                    End If

                    gp_ChangeIDHistoryAddRecord(1, "PTORequests", gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, gridPTOReview.Items(li_ctr).Cells(0).Text.Trim, Session("gs_UserID").ToString)
                End If
            End If
        Next
        ' When no DELETE affected a row, whether because nothing was ticked or nothing matched,
        ' the page shows the select prompt and does not rebind.
        If li_deletedcount > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(PTO_PTOReview), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & li_deletedcount & " record(s) deleted successfully.'); </script>")
            ' After deleting, the grid goes back to page 0 with the default sort.
            fp_BindGrid(pSortField:=" ORDER BY DateRequested DESC;")
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(PTO_PTOReview), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Please select message(s) '); </script>")
        End If

    End Sub
    ''' <summary>
    ''' Saves the checkbox settings that fp_GetLastUserInfo restores on the next visit.
    ''' LogoutNavigator is called with true only when the page was opened from reminders.
    ''' </summary>
    Protected Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        fp_SaveDisplaySettings()
        If Request.QueryString("FromReminders") IsNot Nothing AndAlso Request.QueryString("FromReminders") = "true" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(PTO_PTOReview), "Close", "<script language=Javascript> LogoutNavigator(true); </script>")
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(PTO_PTOReview), "Close", "<script language=Javascript> LogoutNavigator(); </script>")
        End If
    End Sub
    ''' <summary>
    ''' Opens a new PTO request page in a new window through the main frame page.
    ''' </summary>
    Protected Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        Page.ClientScript.RegisterClientScriptBlock(GetType(Object), "Open Timer Window", "<script language=Javascript> window.open('../wbFrmMain.aspx?pageName=" & "ptorequest" & "','_blank','');</script>")
    End Sub
    Protected Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_UpdatePTO()
    End Sub
    Protected Sub lnkApprove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkApprove.Click
        fp_ApprovePTO()
    End Sub
    Protected Sub lnkReject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkReject.Click
        fp_RejectPTORequest()
    End Sub
    Protected Sub lnkUnapprove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkUnapprove.Click
        fp_UnapprovePTORequest()
    End Sub
    Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        fp_DeletePTORequest()
    End Sub

    ''' <summary>
    ''' Clears the selection and rebinds page 0 with the default date sort, applying the current
    ''' dates, checkboxes, range and view.
    ''' </summary>
    Protected Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        gridPTOReview.SelectedIndex = -1
        fp_BindGrid(0, 15, " ORDER BY DateRequested DESC;")
    End Sub
    ''' <summary>
    ''' Clicking the same column again flips between ASC and DESC. A new column starts ASC and
    ''' leaves the stored order unchanged, so the next click on that column toggles from whatever
    ''' order was stored before.
    ''' </summary>
    Protected Sub gridPTOReview_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridPTOReview.SortCommand
        Dim ls_SortString As String
        If ViewState("fs_LastSortField_PTO") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder_PTO") = "ASC" Then
                ls_SortString = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder_PTO") = "DESC"
            Else
                ls_SortString = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder_PTO") = "ASC"
            End If
        Else
            ls_SortString = e.SortExpression.ToString & " ASC"
        End If
        ViewState("fs_LastSortField_PTO") = e.SortExpression.ToString
        ' For example SortExpression "StartDate" after a stored "ASC" becomes " ORDER BY StartDate
        ' DESC;". fp_BindGrid appends this after its WHERE text.
        ls_SortString = " ORDER BY " & ls_SortString & ";"
        fp_BindGrid(gridPTOReview.CurrentPageIndex, pSortField:=ls_SortString)
    End Sub

    ''' <summary>
    ''' Prints a report file found under Session("ReportsPath"). When both From and To are filled, a
    ''' selection formula limits it to the chosen employees or group members. Without a report name
    ''' it does nothing. Print errors are logged.
    ''' </summary>
    Private Sub fp_PrintReport(Optional ByVal ls_report As String = "")
        Dim ls_SelFormula As String = ""
        Dim li_CopyCount As Int16 = 0
        Dim lsa_ReportMemoNames() As String = Nothing
        Dim lsa_ReportMemoValues() As String = Nothing
        Dim ls_FilesToMerge As String = ""
        Dim ls_CrystalReportPath As String = ""

        If ls_report = "" Then Exit Sub

        ' Selection Formula

        If txtFrom.Text.Trim <> "" And txtTo.Text.Trim <> "" Then
            ' For group views the range is on group codes, so the member employee IDs are fetched
            ' with ff_GetEmpQuery and listed explicitly. For example two members give
            ' "({Employee.EmployeeID} IN ['E1','E2'])".
            If ddViewBy.SelectedIndex = 3 OrElse ddViewBy.SelectedIndex = 4 Then
                ' A range of groups: the employees of those groups, as the list's query selects them
                Dim ls_EmpIDs As String = ""
                Dim lt_Emp As DataTable = gf_GetDataTable(Session("CnGlobal"), ff_GetEmpQuery(), 0, 0, 0, True)
                If lt_Emp IsNot Nothing Then
                    For Each lo_Row As DataRow In lt_Emp.Rows
                        ls_EmpIDs &= ",'" & lo_Row(0).ToString.Replace("'", "''") & "'"
                    Next
                End If
                ' An empty member list becomes [''], which matches no employee instead of leaving
                ' the report unfiltered.
                ls_SelFormula = "({Employee.EmployeeID} IN [" & If(ls_EmpIDs = "", "''", ls_EmpIDs.Substring(1)) & "])"
            Else
                ' Employee and vendor views compare EmployeeID directly against the typed From and
                ' To codes.
                ls_SelFormula = "({Employee.EmployeeID} >='" & txtFrom.Text.Trim & "' AND {Employee.EmployeeID} <='" & txtTo.Text.Trim & "')"
            End If
        End If

        ' The session copy is written only when a formula exists, so printing without a range
        ' leaves the previous value in the session.
        If ls_SelFormula <> "" Then
            Session("ls_SelFormula") = ls_SelFormula
        End If

        Try
            ls_CrystalReportPath = Session("ReportsPath") & "\" & ls_report
            gp_PrintReportNET("PV", ls_CrystalReportPath, ls_SelFormula, li_CopyCount, lsa_ReportMemoNames, lsa_ReportMemoValues, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the cursor in the box after its postback. txtTo_TextChanged below does the same for
    ''' txtTo.
    ''' </summary>
    Protected Sub txtFrom_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFrom.TextChanged
        txtFrom.Focus()
    End Sub

    Protected Sub txtTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTo.TextChanged
        txtTo.Focus()
    End Sub
    ''' <summary>
    ''' Handles a row checkbox postback. Ticking a row selects it and loads its memos. Unticking the
    ''' selected row clears the selection and the memo boxes. Unticking any other row changes
    ''' nothing here.
    ''' </summary>
    Protected Sub chkSelect_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim chkSelect As CheckBox = CType(sender, CheckBox)
        ' The checkbox's naming container is its grid row, which gives the index to select.
        Dim lvwItem As DataGridItem = CType(chkSelect.NamingContainer, DataGridItem)
        Dim liRowIndex As Object
        liRowIndex = lvwItem.ItemIndex
        If chkSelect.Checked = True Then
            gridPTOReview.SelectedIndex = liRowIndex
            gridPTOReview_SelectedIndexChanged(Nothing, Nothing)
        ElseIf gridPTOReview.SelectedIndex = liRowIndex Then
            ' if unselecting the selected row
            gridPTOReview.SelectedIndex = -1
            txtAreaPTOApproval.Value = ""
            txtAreaPTORequest.Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Each print link passes its own report file, relative to the reports folder. The other two
    ''' links below do the same.
    ''' </summary>
    Protected Sub lnkPrintPTO1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintPTO1.Click
        fp_PrintReport("Employee\Personal Time Off By Approval Status.rpt")
    End Sub
    Protected Sub lnkPrintPTO2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintPTO2.Click
        fp_PrintReport("Employee\Personal Time Off By Employee.rpt")
    End Sub
    Protected Sub lnkPrintPTO3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintPTO3.Click
        fp_PrintReport("Employee\Employee Vac Sick Holiday Hours.rpt")
    End Sub
    ''' <summary>
    ''' Saves hours and dates edited in the details panel to the request identified by hdnPTOID.
    ''' When hdnStatus starts with "2" it also saves the automatic time record, then reloads the
    ''' page. Any failure, such as an unparseable date or GUID, is swallowed and nothing else runs
    ''' after it.
    ''' </summary>
    Private Sub lnkUpdate_Click(sender As Object, e As System.EventArgs) Handles lnkUpdate.Click
        Dim ls_from As String
        Dim ls_To As String
        Dim tmpSQL As String
        Try
            tmpSQL = ""
            ' The edited dates are rebuilt through gf_ConvertDateToString and then formatted by
            ' MakeUSDATE for the provider's delimiter: quotes for SQL, # for others.
            ls_from = gf_ConvertDateToString(CDate(txtTimeOffFrom.Text).Day, CDate(txtTimeOffFrom.Text).Month, CDate(txtTimeOffFrom.Text).Year)
            ls_To = gf_ConvertDateToString(CDate(txtTimeOffTo.Text).Day, CDate(txtTimeOffTo.Text).Month, CDate(txtTimeOffTo.Text).Year)

            tmpSQL = "Update  PTORequests  Set TotalHours="
            tmpSQL &= gf_ConvertNumToUSDecimal(txtTOPHours.Text) & ", "
            tmpSQL &= "PaidHours ="
            ' Blank paid, unpaid or comp-time boxes are stored as 0. TotalHours has no such
            ' default and is always converted from txtTOPHours.
            tmpSQL &= IIf(txtPaidHours.Text.Trim = "", 0, gf_ConvertNumToUSDecimal(txtPaidHours.Text.Trim)) & ", "
            tmpSQL &= "UnPaidHours ="
            tmpSQL &= IIf(txtUNPaidHours.Text.Trim = "", 0, gf_ConvertNumToUSDecimal(txtUNPaidHours.Text.Trim)) & ", "
            tmpSQL &= "CompTimeHours ="
            tmpSQL &= IIf(txtCompHours.Text.Trim = "", 0, gf_ConvertNumToUSDecimal(txtCompHours.Text.Trim)) & ", "
            tmpSQL &= "StartDate ="
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                tmpSQL &= "'" & MakeUSDATE(CDate(ls_from), True) & "',"
            Else
                tmpSQL &= "#" & MakeUSDATE(CDate(ls_from), True) & "#,"
            End If
            tmpSQL &= "EndDate ="
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                tmpSQL &= "'" & MakeUSDATE(CDate(ls_To), True) & "',"
            Else
                tmpSQL &= "#" & MakeUSDATE(CDate(ls_To), True) & "#,"
            End If
            tmpSQL &= "LastUpdated ="
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                tmpSQL &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            Else
                tmpSQL &= "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            End If
            ' Parsing normalises the hidden ID to the hyphenated "D" form. A value that is not a
            ' GUID throws before the UPDATE runs.
            Dim ls_PTOID As String = Guid.Parse(hdnPTOID.Value.Trim).ToString("D")
            tmpSQL &= " WHERE PTOID ="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                tmpSQL &= " {guid {" & ls_PTOID & "}} "
            Else
                tmpSQL &= " '{" & ls_PTOID & "}' "
            End If

            gf_ExecuteQuery(Session("cnGlobal"), tmpSQL)

            ' hdnStatus holds pipe-separated values. The first is the status code, and the second
            ' and third are passed on to gf_SaveAutoTimeRecordPTO.
            Dim values As String() = hdnStatus.Value.Split("|"c)

            ' Only status "2", shown as Approved in the grid, updates the automatic time record,
            ' using the new total hours.
            If values(0) = "2" Then

                gf_SaveAutoTimeRecordPTO(hdnPTOID.Value, values(1), values(2), gf_ConvertNumToUSDecimal(txtTOPHours.Text), True, True)
            End If

            ' Redirecting to the same URL reloads the page, so the grid and panel show the saved
            ' values.
            Response.Redirect(Web.HttpContext.Current.Request.Url.ToString())

        Catch ex As Exception

        End Try

    End Sub
End Class
