' These are private helpers for a time-entry page, working through Session values and page
' controls. ff_GetSelectQueryPart builds the SELECT/FROM head of a time-entry query. For the
' "SUBMIT" case, ff_GetTESubmittalWorkflow supplies the join that closes that head's open
' parenthesis. fp_GetLastUserInfo reads the user's saved comma-separated display settings back
' into the view, period, paging and filter controls. fp_NavigateToHome drops cached tables and
' session permissions and saves display settings before logging out on the client.
Imports System.Data.OleDb
Imports System.Drawing

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' fp_NavigateToHome sets fdt_Emp, fdt_Proj, fdt_Activity and fdt_Vendor to Nothing when
    ''' leaving the page.
    ''' </summary>
    Dim fdt_Emp As DataTable
    Dim fdt_Proj As DataTable
    Dim fdt_Activity As DataTable
    Dim fdt_Vendor As DataTable
    Dim fdt_Emp_Ven As DataTable
    Private fb_EvaluateTEBillableOnly As Boolean
    Private fb_ApplyToBHoursOnly As Boolean
    Private fbGridFillInProgress As Boolean
    Private fbAllowNegativeEntry As Boolean
    Dim IGNORE_OTRatesFor_COMP_VAC_SICK_HOL As Boolean

#Region "Private Procedures & Functions"

    ''' <summary>
    ''' Copies the client display state of the two hours text boxes onto the matching grid columns.
    ''' Only an inline display of exactly "none" hides a column; any other value, or no display
    ''' style at all, shows it. Columns are found by name through gp_GetCellIndex, so reordering the
    ''' grid needs no change here.
    ''' </summary>
    Private Sub fp_ShowHideHoursColumns()
        If txtaHours.Attributes.CssStyle("display") = "none" Then
            gridTE.Columns(gp_GetCellIndex(gridTE, "aHours")).Visible = False
        Else
            gridTE.Columns(gp_GetCellIndex(gridTE, "aHours")).Visible = True
        End If
        If txtTEHours.Attributes.CssStyle("display") = "none" Then
            gridTE.Columns(gp_GetCellIndex(gridTE, "TEHours")).Visible = False
        Else
            gridTE.Columns(gp_GetCellIndex(gridTE, "TEHours")).Visible = True
        End If
    End Sub

    ''' <summary>
    ''' The key is upper-cased, so "load" and "LOAD" match; an unrecognised key returns an empty
    ''' string. Every result stops after FROM/JOIN, and the caller appends the WHERE clause. REFRESH
    ''' and SUBMIT return an empty TransactionInvNum literal, so their column set matches
    ''' TIMEENTRYDETAILS; LOAD omits VendorBillID and TransactionInvNum.
    ''' </summary>
    Private Function ff_GetSelectQueryPart(ByVal pSelectStatementFor As String) As String
        Dim s_SelectQueryPart As String = ""
        Select Case pSelectStatementFor.ToUpper
            Case "LOAD"
                s_SelectQueryPart = "SELECT TEID, TEDate, TimeEntry.ProjectID, " & _
                    "TimeEntry.EmployeeID, ActivityID, aHours, TEHours, TEDescription, " & _
                    "TimeEntry.ProjectName, Project.ClientID as ClientID, TEBill, TEPosted, TEBillStatus, " & _
                    "TEMemoExists,CreatedOn,TransactionID,ApprovalStatus,TEOT" & _
                " FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID=Project.ProjectID "
            Case "REFRESH"
                s_SelectQueryPart = "SELECT TEID, TEDate, TimeEntry.ProjectID, " & _
                    "TimeEntry.EmployeeID, ActivityID, aHours, TEHours, TEDescription, " & _
                    "TimeEntry.ProjectName, Project.ClientID as ClientID, TEBill, TEPosted, TEBillStatus, " & _
                    "TEMemoExists,VendorBillID,CreatedOn,'' AS [TransactionInvNum],TransactionID,ApprovalStatus,TEOT " & _
                " FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID=Project.ProjectID "
            Case "SUBMIT"

                s_SelectQueryPart = " SELECT TEID, TEDate, TimeEntry.ProjectID," & _
                " TimeEntry.EmployeeID, ActivityID, aHours, TEHours, TEDescription," & _
                " TimeEntry.ProjectName, Project.ClientID as ClientID, TEBill, TEPosted, TEBillStatus, TEMemoExists,VendorBillID,CreatedOn,'' AS [TransactionInvNum],TransactionID,ApprovalStatus,TEOT "
                ' Two parentheses are opened but only one is closed here. This fragment must be
                ' followed by ff_GetTESubmittalWorkflow, whose text ends with the closing
                ' parenthesis.
                s_SelectQueryPart &= " FROM (( TimeEntry "
                s_SelectQueryPart &= " INNER JOIN Project ON TimeEntry.ProjectID=Project.ProjectID ) "

            Case "TIMEENTRYDETAILS"
                s_SelectQueryPart =
                "SELECT TimeEntry.TEID, " &
                "TimeEntry.TEDate, " &
                "TimeEntry.ProjectID,TimeEntry.EmployeeID,TimeEntry.ActivityID, TimeEntry.aHours, TimeEntry.TEHours," &
                " TimeEntry.TEDescription, TimeEntry.ProjectName, Project.ClientID as ClientID," &
                " TimeEntry.TEBill, TimeEntry.TEPosted," &
                " TimeEntry.TEBillStatus, TimeEntry.TEMemoExists, TimeEntry.VendorBillID,TimeEntry.CreatedOn," &
                " TransactionTable.TransactionInvNum AS [TransactionInvNum]," &
                " TransactionTable.TransactionID,TimeEntry.ApprovalStatus  AS [ApprovalStatus],TEOT "

                s_SelectQueryPart &=
                    " FROM (TimeEntry" &
                    " INNER JOIN Project ON TimeEntry.ProjectID=Project.ProjectID) "
                ' This is an inner join, so entries whose TransactionID has no TransactionTable
                ' row are left out of the details query.
                s_SelectQueryPart &= " INNER JOIN TransactionTable ON TimeEntry.TransactionID=TransactionTable.TransactionID "
        End Select
        ff_GetSelectQueryPart = s_SelectQueryPart
    End Function

    ''' <summary>
    ''' Returns an INNER JOIN to a derived table named WorkFlow that holds, for each LinkedRecordID
    ''' and WorkFlowType, the most recent workflow row. The join therefore keeps only time entries
    ''' that have a qualifying latest workflow row.
    ''' </summary>
    Private Function ff_GetTESubmittalWorkflow() As String
        ' Get String to Join WorkFlows with the TimeEnty for the running user ,
        Dim s_Query As String = ""
        s_Query = " INNER JOIN "
        s_Query &= " (SELECT WorkFlow.LinkedRecordID, "
        s_Query &= " Workflow.WorkFlowType "
        s_Query &= " FROM WorkFlow "
        s_Query &= " INNER JOIN"
        ' The inner grouping finds the latest LastUpdated per record and type. Joining back on all
        ' three columns keeps the row or rows carrying that timestamp; two rows with the same
        ' maximum both survive.
        s_Query &= " (SELECT WorkFlow.LinkedRecordID, "
        s_Query &= " WorkFlow.WorkFlowType, "
        s_Query &= " MAX(WorkFlow.LastUpdated) AS MaxOfLastUpdated "
        s_Query &= " FROM WorkFlow "
        s_Query &= " GROUP BY WorkFlow.LinkedRecordID, "
        s_Query &= " WorkFlow.WorkFlowType) LastWFItems ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID "
        s_Query &= " AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType "
        s_Query &= " AND WorkFlow.LastUpdated = LastWFItems.MaxofLastUpdated) "
        ' The EntryType and action filter runs after the latest row is chosen. An entry whose
        ' newest workflow row has an action other than 1 or 3 is therefore excluded, rather than
        ' falling back to an older qualifying row.
        s_Query &= " WHERE(WorkFlow.EntryType = 8) "
        s_Query &= " AND (WorkFlow.WorkFlowAction=1 "
        s_Query &= " OR WorkFlow.WorkFlowAction=3)) WorkFlow ON  "
        ' The provider decides how the text LinkedRecordID is compared with TEID. On SQL, TEID is
        ' cast to varchar. Otherwise LinkedRecordID is wrapped in braces before comparing. The
        ' trailing parenthesis closes the one left open by the SUBMIT select fragment.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            s_Query &= " WorkFlow.LinkedRecordID = CAST(TimeEntry.TEID AS Varchar(255)) ) "
        Else
            s_Query &= " ('{' + WorkFlow.LinkedRecordID + '}') = TimeEntry.TEID )"
        End If

        Return s_Query
    End Function

    Private Sub fp_NavigateToHome()

        f_dt = Nothing
        fdt_Emp = Nothing
        fdt_Proj = Nothing
        fdt_Activity = Nothing
        fdt_Vendor = Nothing

        ' The shared permission and default keys are removed only when no other page that uses
        ' them has its loaded flag set, so an open sibling page keeps its settings.
        If Session("IS_FRMTC2_LOADED") Is Nothing And Session("IS_FRMST_LOADED") Is Nothing And Session("IS_FRMTIMER_LOADED") Is Nothing Then
            Session.Remove("giTEAllowUpdate")
            Session.Remove("giTEAllowDelete")
            Session.Remove("giTERUDNUrTEs")
            Session.Remove("giTEAccesTopEval")
            Session.Remove("giAllowPostTEs")
            Session.Remove("giAllowBN_NB")
            Session.Remove("giTEAllowPrint") ' Permission for Print
            Session.Remove("giTEAllowMemo")
            Session.Remove("giTEAllowAddNew")
            Session.Remove("gi_TEAllowPostedEdit")
            Session.Remove("gi_TEAllowBilledEdit")
            Session.Remove("gi_TEShowBill_CostRates")
            Session.Remove("gi_TEAllowDescriptionEdit")
            Session.Remove("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL")
            Session.Remove("HideTaxFieldforTE")
            Session.Remove("gs_DefaultGENVAC")
            Session.Remove("gs_DefaultGENSICK")
            Session.Remove("gs_DefaultGENHOL")
            Session.Remove("gs_DefaultGENCOMP")
            Session.Remove("DATE_ENT_OLDER")
            Session.Remove("DATE_ENT_GREATER")
            Session.Remove("SHOW_START_STOP")
            Session.Remove("gi_TEAllow_RUD_EmpMNGR")
            Session.Remove("gi_TEAllow_OT")
            Session.Remove("giAllowEditSubmittedTE")
        End If
        Session.Remove("gs_TC1FocusID")
        ' Display settings are saved while the page's session state is still present, before
        ' IS_FRMTC1_LOADED is removed.
        fp_SaveDisplaySettings()
        MaintainScrollPositionOnPostBack = False
        Session.Remove("IS_FRMTC1_LOADED")
        ' The redirect happens on the client: LogoutNavigator runs when the rendered response
        ' loads, not through a server-side redirect.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message",
                "<script language=Javascript> LogoutNavigator(); </script>")
    End Sub

    Private Sub fp_GetLastUserInfo()
        ' Any failing statement, such as a missing array index or a non-numeric index value, is
        ' skipped and the rest still runs. A damaged settings string therefore restores only the
        ' fields that convert.
        On Error Resume Next

        Dim s_SettingValue As String, as_DefaultValues() As String
        Dim s_User As String = UCase(Session("gs_UserID"))
        Dim s_IsVendor As String = ""
        s_SettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TCSV_DisplaySettings", "0", True, s_User, False)
        ' Positions read below are: 0 view-by index, 1 last employee/project/vendor, 2 period
        ' index, 3 include date, 6 rows index, 7 filters, 9–11 checkboxes, 12 apply-filters index,
        ' and 13–14 custom from/to dates.
        as_DefaultValues = Split(s_SettingValue, ",")

        ' At least four fields are needed; otherwise only the include date is set, to today.
        If UBound(as_DefaultValues) > 2 Then
            cmbViewBy.Items(0).Text = Session("gs_Employee_CusLabels_0")
            cmbViewBy.Items(1).Text = Session("gs_Project_CusLabels_0")
            cmbViewBy.Items(2).Text = Session("VNDRCustonLabel")
            cmbViewBy.SelectedIndex = as_DefaultValues(0)

            If cmbViewBy.SelectedIndex = 0 Then
                lblEmpProj.Text = Session("gs_Employee_CusLabels_0")
                lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"

            ElseIf cmbViewBy.SelectedIndex = 1 Then
                lblEmpProj.Text = Session("gs_Project_CusLabels_0")
                lblEmpProj2.Text = Session("gs_Employee_CusLabels_0") & "/" & Session("VNDRCustonLabel") & ":"
            Else
                lblEmpProj.Text = Session("VNDRCustonLabel")
                lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            End If
            ' The last saved selection is restored only when giTERUDNUrTEs is true.
            If Session("giTERUDNUrTEs") = False Then
            Else
                txtEmpProj.Text = gf_ValidateLastUserInfo(as_DefaultValues(1), cmbViewBy.SelectedIndex, False)
            End If
            ' Consider a non-supervisor without that permission and without
            ' gi_TEAllow_RUD_EmpMNGR. In employee or vendor view, the first box is forced to their
            ' own ID and locked. It is blanked when the user type does not fit the view, for
            ' example a vendor user in employee view. In project view they may pick a project, but
            ' the second box is locked.
            If Session("gs_UserID") <> "" And Not (Session("gs_UserID").ToString().ToUpper() = "SUPERVISOR") Then
                If Session("giTERUDNUrTEs") = False Then
                    If Session("gi_TEAllow_RUD_EmpMNGR") = True Then
                    Else
                        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                            txtEmpProj.Text = gf_ValidateLastUserInfo(Session("gs_UserID"), cmbViewBy.SelectedIndex, False)
                            If cmbViewBy.SelectedIndex = 0 And Session("gs_IsLoggedInUserVendor") = True Then

                                txtEmpProj.Text = ""
                            ElseIf cmbViewBy.SelectedIndex = 2 And Session("gs_IsLoggedInUserVendor") = False Then
                                txtEmpProj.Text = ""

                            End If
                            txtEmpProj.ReadOnly = True
                            txtEmpProj2.ReadOnly = False
                        Else
                            txtEmpProj.Text = gf_ValidateLastUserInfo(as_DefaultValues(1), cmbViewBy.SelectedIndex, False)
                            txtEmpProj2.ReadOnly = True
                            txtEmpProj.ReadOnly = False
                        End If

                    End If
                Else
                    txtEmpProj.Text = gf_ValidateLastUserInfo(as_DefaultValues(1), cmbViewBy.SelectedIndex, False)

                End If
            End If

            ' In project view, a project with no status or a MAIN status is not restored. Doubling
            ' single quotes keeps the ID a single SQL literal.
            If cmbViewBy.SelectedIndex = 1 And as_DefaultValues(1) <> "" Then
                Dim sStatus As String = CStr(gf_ExecuteQueryScalar("SELECT ProjectStatus FROM Project WHERE ProjectID = '" & Replace(as_DefaultValues(1), "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection)) & "")
                If sStatus = "" Or sStatus.ToUpper = "MAIN" Then
                    txtEmpProj.Text = ""
                End If
            End If

            cmbPeriod.SelectedIndex = as_DefaultValues(2)

            If IsDate(as_DefaultValues(3)) Then
                txtPeriodIncludeDate.Text = as_DefaultValues(3)
            Else
                txtPeriodIncludeDate.Text = gf_ConvertDateToString(Now.Date.Day, Now.Date.Month, Now.Date.Year)
            End If

            ddRows.SelectedIndex = as_DefaultValues(6)
            chkFilters.Checked = as_DefaultValues(7)
            ' These guards allow shorter, older settings strings. With UBound 9 the check passes,
            ' but index 10 raises an error that is skipped, so chkSetStartTime and
            ' chkShowControlHours keep their prior values.
            If UBound(as_DefaultValues) > 8 Then
                chkShowTotals.Checked = as_DefaultValues(9)
                chkSetStartTime.Checked = as_DefaultValues(10)
                chkShowControlHours.Checked = as_DefaultValues(11)
            Else
                chkShowTotals.Checked = False
                chkSetStartTime.Checked = False
                chkShowControlHours.Checked = False
            End If
            If as_DefaultValues.Length > 12 Then
                ddApplyFilters.SelectedIndex = as_DefaultValues(12)
            End If

            ' Saved custom dates are applied only when the restored period is Custom.
            If cmbPeriod.SelectedValue = "Custom" Then
                If as_DefaultValues.Length > 13 Then
                    txtDateFrom.Text = as_DefaultValues(13)
                End If
                If as_DefaultValues.Length > 14 Then
                    txtDateTo.Text = as_DefaultValues(14)
                End If
            End If
        Else
            txtPeriodIncludeDate.Text = gf_ConvertDateToString(Now.Date.Day, Now.Date.Month, Now.Date.Year)
        End If
    End Sub

    ''' <summary>
    ''' Custom field 1 is shown only when the session value converts to "True". Its label is
    ''' replaced only by a non-empty custom caption. The six Other fields are always made visible.
    ''' </summary>
    Private Sub fp_ControlStylesforMAC()
        If Session("HasCustomField1") = "True" Then
            lblTEOther1.Visible = True
            txtTEOther1.Visible = True
            If Session("LabelCustomField1") <> "" Then lblTEOther1.Text = Session("LabelCustomField1")
        Else
            lblTEOther1.Visible = False
            txtTEOther1.Visible = False
        End If
        lblOther1.Visible = True
        txtOther1.Visible = True
        lblOther2.Visible = True
        txtOther2.Visible = True
        lblOther3.Visible = True
        txtOther3.Visible = True
        lblOther4.Visible = True
        txtOther4.Visible = True
        lblOther5.Visible = True
        txtOther5.Visible = True
        lblOther6.Visible = True
        txtOther6.Visible = True
    End Sub

#End Region

End Class
