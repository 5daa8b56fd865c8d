' Implements the submit-for-approval step of the expense log page and loads the page's per-user
' and company settings. fp_SubmitAll collects the checked grid rows, stores their IDs and the
' filter flag in Session, and picks an approval route from the resource's Employee.SubmitTo value.
' With no route it redirects to SubmitForm.aspx; with one it reloads the filtered ExpenseLog rows,
' runs the workflow hook, sets approver and status on each row, writes the modified rows back, and
' sends one notification. fp_GetOtherSettings reads settings into Session and ViewState, shows or
' hides the optional tax, purchase tax and foreign amount inputs, and restores saved view and
' filter choices.
Imports System.Data.OleDb
Imports System.Math
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    ''' <summary>
    ''' Purchase tax and tax 1 to 3 controls whose display is switched on or off in
    ''' fp_GetOtherSettings from the matching settings.
    ''' </summary>
    Protected WithEvents lblPurchaseTaxRate As System.Web.UI.WebControls.Label
    Protected WithEvents txtELPurchaseTaxRate As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblELTax1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtELTax1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblELTax2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtELTax2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblELTax3 As System.Web.UI.WebControls.Label
    Protected WithEvents txtELTax3 As System.Web.UI.WebControls.TextBox


    ''' <summary>
    ''' Submits the checked expense rows; it either hands off to SubmitForm.aspx or updates
    ''' ApprovalStatus, ApprovedBy and LastUpdated in place and notifies the approvers, depending on
    ''' the route found for the resource.
    ''' </summary>
    Private Sub fp_SubmitAll()
        ' Set before any early exit, so the page is not scrolled back to its old position after
        ' the alert or message this call may produce.
        Me.MaintainScrollPositionOnPostBack = False
        ' An empty grid returns at once, before any Session value below is cleared.
        If gridEL.Items.Count = 0 Then
            Exit Sub
        End If

        ' A non-empty ShowExpenseEntryDetails query value blocks submission with an alert, and
        ' Session keeps the IDs from any earlier submit.
        If Request.QueryString.Item("ShowExpenseEntryDetails") IsNot Nothing Then
            If Request.QueryString.Item("ShowExpenseEntryDetails") <> "" Then
                Alert.Show("Billed expense entry(s) cannot be submitted", "", False, "", Page.Title)
                Exit Sub
            End If
        End If

        ' Cleared before the new selection is built, so an early exit below leaves no stale IDs
        ' for SubmitForm.aspx to pick up.
        Session("SubmitELIDs") = Nothing
        Session("SubmitFilterOn") = Nothing

        Dim lb_ItemChecked As CheckBox
        Dim lrows() As DataRow
        Dim lds_Time As DataSet
        Dim ls_SQLSelect As String
        Dim ls_sELID As String
        Dim arrELIDs() As String
        Dim i As Integer = 0
        Dim dgItem As DataGridItem
        Dim oleSQLCB As OleDbCommandBuilder
        Dim arrChangeLog As Array
        Dim i_ChangeCount As Short
        Dim ls_UpdatedBy As String
        Dim daELUpdate As OleDbDataAdapter
        Dim ls_txtError As String

        ' Sized to the full grid first and shrunk to the checked count afterwards; i ends as the
        ' number of checked rows and is reused later to size arrChangeLog.
        ReDim arrELIDs(gridEL.Items.Count - 1)
        For Each dgItem In gridEL.Items
            ' Depends on the grid layout: the checkbox must be the second control in cell 1 and
            ' the ELID the text of cell 2, so moving grid columns breaks this loop.
            lb_ItemChecked = CType(dgItem.Cells(1).Controls(1), CheckBox)
            If lb_ItemChecked.Checked = True Then
                arrELIDs(i) = dgItem.Cells(2).Text
                i = i + 1
            End If
        Next
        ' With nothing checked i is 0 and ReDim to -1 gives a zero-length array, which the next
        ' test catches.
        ReDim Preserve arrELIDs(i - 1)

        If arrELIDs.Length < 1 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','None of the expense records have been selected.'); </script>")
            Exit Sub
        End If

        Session.Add("SubmitELIDs", arrELIDs)
        Session.Add("SubmitFilterOn", chkFilters.Checked)

        'Set Session Variable So we know which Page to return to when Hitting Save/Cancel Btn
        Session("FROM_TCSV1") = False
        ' Only FROM_EL3 is set True, so the save or cancel on the submit form returns to this
        ' page.
        Session("FROM_EL1") = False
        Session("FROM_TCWV1") = False
        Session("FROM_TCSV2") = False
        Session("FROM_EL2") = False
        Session("FROM_TCWV2") = False
        Session("FROM_TCSV3") = False
        Session("FROM_EL3") = True
        Session("FROM_TCWV3") = False
        Session("AJAX") = False ' the time card's and the reviewer's submit flags, which the submit form reads first
        Session("TEReviewer") = False

        ' Display settings are saved before either the redirect or the in-place update.
        fp_SaveDisplaySettings()

        Dim ls_ResourceID As String = ""

        ' View index 0 or 2 takes the resource from txtEmpProj and index 1 from txtEmpProj2; any
        ' other index leaves it empty, so both SubmitTo lookups find no employee.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            ls_ResourceID = txtEmpProj.Text
        ElseIf cmbViewBy.SelectedIndex = 1 Then
            ls_ResourceID = txtEmpProj2.Text
        End If

        Dim ls_UseApproval As String = ""

        ' When submit options are not shown, the route comes from Employee.SubmitTo: "1" gives CM,
        ' "2" PM, "3" EM, and "0", empty or any other value gives "", which sends the user to
        ' SubmitForm.aspx. For example SubmitTo "2" gives "PM", and each row is then assigned to
        ' its project's EmployeeID.
        If Session("gi_ELShowSubmitoptionswhensubmitingExpense") = False Then
            ' Single quotes are doubled so the ID fits inside the quoted SQL literal.
            ls_UseApproval = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" & Replace(ls_ResourceID, "'", "''") & "';", Session("cnGlobal"))
            If ls_UseApproval <> "" And ls_UseApproval <> "0" Then
                Select Case ls_UseApproval
                    Case "1"
                        ls_UseApproval = "CM"
                    Case "2"
                        ls_UseApproval = "PM"
                    Case "3"
                        ls_UseApproval = "EM"
                    Case Else
                        ls_UseApproval = ""
                End Select
            End If
        End If
        If ls_UseApproval = "" Then
            ' SubmitTo is stored for the form only when the selected view value differs from the
            ' custom label held in gs_Project_CusLabels_0.
            If cmbViewBy.SelectedValue <> Session("gs_Project_CusLabels_0") Then
                Session("SubmitTowhome") = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" & Replace(ls_ResourceID, "'", "''") & "';", Session("cnGlobal"))
            End If
            ' Response.Redirect with one argument ends the current request, so everything after
            ' this runs only when a CM, PM or EM route was chosen.
            Response.Redirect("SubmitForm.aspx")
        Else
            ' Every branch assigns the value it tests, so ls_UseApproval leaves this block
            ' unchanged.
            Select Case ls_UseApproval
                Case "CM"
                    ls_UseApproval = "CM"
                Case "PM"
                    ls_UseApproval = "PM"
                Case "EM"
                    ls_UseApproval = "EM"
            End Select
        End If

        arrELIDs = CType(Session("SubmitELIDs"), String())

        'Get a copy of the original data so we can compare against it prior to making updates
        lds_Time = New DataSet
        'SQL to Fetch Records: 
        ls_SQLSelect = "SELECT ExpenseLog.ELID, " & _
                    "ExpenseLog.EmployeeID, " & _
                    "ExpenseLog.ProjectID, " & _
                    "ExpenseLog.ExpID, " & _
                    "ExpenseLog.ELDescription, " & _
                    "ExpenseLog.ELCost, " & _
                    "ExpenseLog.ELMarkup, " & _
                    "ExpenseLog.ELBillable, " & _
                    "ExpenseLog.ELChgAmt, " & _
                    "ExpenseLog.ELMemo, " & _
                    "ExpenseLog.ELBilled, " & _
                    "ExpenseLog.ELBilled, " & _
                    "ExpenseLog.ELDate, " & _
                    "ExpenseLog.TransactionID, " & _
                    "ExpenseLog.ELUnits, " & _
                    "ExpenseLog.TransNumOld, " & _
                    "ExpenseLog.ELMemoFlag, " & _
                    "ExpenseLog.ELPosted, " & _
                    "ExpenseLog.ELFlag1, " & _
                    "ExpenseLog.ELFlag2, " & _
                    "ExpenseLog.ELFlag3, " & _
                    "ExpenseLog.ELTax1, " & _
                    "ExpenseLog.ELTax2, " & _
                    "ExpenseLog.ELTax3, " & _
                    "ExpenseLog.ELTaxFlag, " & _
                    "ExpenseLog.Reimbursable, " & _
                    "ExpenseLog.ELPaid, " & _
                    "ExpenseLog.IsProduct, " & _
                    "ExpenseLog.isSub, " & _
                    "ExpenseLog.LastUpdated, " & _
                    "ExpenseLog.ApprovedBy, " & _
                    "ExpenseLog.ApprovalStatus," & _
                                         "ExpenseLog.Classification " & _
                  "FROM ExpenseLog "
        ' The stored Session filter is appended, so only rows matching it are loaded; a checked ID
        ' outside that filter finds no row and takes the skipped branch below.
        ls_SQLSelect += Session("EL_Where")
        ' The adapter's select also defines the table the command builder on the next line writes
        ' back to, so columns added here become part of the generated UPDATE.
        daELUpdate = New OleDbDataAdapter(ls_SQLSelect, CType(Session("cnGlobal"), OleDbConnection))

        ' The command builder supplies the UPDATE command used by daELUpdate.Update after the
        ' loop.
        oleSQLCB = New OleDbCommandBuilder(daELUpdate)
        daELUpdate.Fill(lds_Time, "DataEL")

        ls_txtError = String.Empty

        ' Default result text; it is replaced below once any checked ID has no matching loaded
        ' row.
        ls_txtError = "Selected entries were successfully Submitted for Approval"

        ls_sELID = String.Empty
        ls_UpdatedBy = ""
        ' One slot per checked ID, since i equals arrELIDs.Length; each loop pass fills the next
        ' slot with the current ls_UpdatedBy, including for skipped IDs.
        arrChangeLog = Array.CreateInstance(GetType(String), i)
        i_ChangeCount = 0
        ' Each ID is looked up in the loaded table, routed to an approver, and its status updated
        ' in memory; nothing is written to the database until after the loop.
        For Each ls_sELID In arrELIDs
            'Get the expense Log object to update
            lrows = lds_Time.Tables("DataEL").Select("ELID='" & Replace(ls_sELID.ToString, "'", "''") & "'")

            If lrows.Length > 0 Then

                If lrows IsNot Nothing AndAlso lrows.Length > 0 Then
                    ' The workflow hook gets the row, the table name and the route before this
                    ' method changes the approval fields.
                    gp_ProcessWorkFlow(Nothing, _
                                        lrows(0), _
                                        "ExpenseLog", _
                                        ls_UseApproval, _
                                        Nothing)
                End If


                ' Edits are grouped between BeginEdit and EndEdit; afterwards the row is in the
                ' Modified state that the update step selects.
                lrows(0).BeginEdit()

                ls_UpdatedBy = ""
                If ls_UseApproval = "CM" Then
                    ' CM route: the approver is the EmployeeID on the project's client record, and
                    ' a blank result falls back to the project's own EmployeeID.
                    ls_UpdatedBy = gf_ExecuteQueryScalar("SELECT Client.EmployeeID FROM Project LEFT JOIN Client ON Project.ClientID = Client.ClientID WHERE Project.ProjectID ='" & Replace(Trim(lrows(0).Item("ProjectID")), "'", "''") & "'", Session("cnGlobal"))
                    If ls_UpdatedBy.Trim = "" Then
                        ls_UpdatedBy = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Replace(Trim(lrows(0).Item("ProjectID")), "'", "''") & "'", Session("cnGlobal"))
                    End If
                End If
                ' PM route: the approver is always the project's EmployeeID.
                If ls_UseApproval = "PM" Then
                    ls_UpdatedBy = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Replace(Trim(lrows(0).Item("ProjectID")), "'", "''") & "'", Session("cnGlobal"))
                End If
                ' EM route: the approver is the manager of the logged-in user, not of the
                ' resource; a user ID of SUPERVISOR in any case, or a blank manager, falls back to
                ' the project's EmployeeID.
                If ls_UseApproval = "EM" Then
                    If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                        ls_UpdatedBy = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & Replace(Session("gs_UserID"), "'", "''") & "';", Session("cnGlobal"))
                    End If
                    If ls_UpdatedBy.Trim = "" Or Session("gs_UserID").ToUpper = "SUPERVISOR" Then
                        ls_UpdatedBy = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Replace(Trim(lrows(0).Item("ProjectID")), "'", "''") & "'", Session("cnGlobal"))
                    End If
                End If

                ' Status transitions: null, 0 or 4 become 1 with the new approver; 1 becomes 3
                ' only when the approver changes, e.g. stored approver A and new approver B gives
                ' 3 and B, while A again keeps 1; any other status is left as it is, but the row
                ' still gets a new LastUpdated.
                If IsDBNull(lrows(0)("ApprovalStatus")) Then
                    lrows(0)("ApprovalStatus") = 1
                    lrows(0)("ApprovedBy") = ls_UpdatedBy
                ElseIf lrows(0)("ApprovalStatus") = 0 Then
                    lrows(0)("ApprovalStatus") = 1
                    lrows(0)("ApprovedBy") = ls_UpdatedBy
                ElseIf lrows(0)("ApprovalStatus") = 1 Then
                    If ls_UpdatedBy <> lrows(0)("ApprovedBy") Then
                        lrows(0)("ApprovalStatus") = 3
                    End If
                    lrows(0)("ApprovedBy") = ls_UpdatedBy
                ElseIf lrows(0)("ApprovalStatus") = 4 Then
                    lrows(0)("ApprovalStatus") = 1
                    lrows(0)("ApprovedBy") = ls_UpdatedBy
                End If

                ' Stored as the current server time converted to UTC, which also makes every
                ' processed row Modified even when its status was not changed.
                lrows(0)("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                lrows(0).EndEdit()
            Else
                ls_txtError = "Some of the Entries were skipped because they were already Approved"
            End If

            arrChangeLog(i_ChangeCount) = ls_UpdatedBy
            i_ChangeCount = i_ChangeCount + 1

        Next

        ' Only rows whose state is ModifiedCurrent are sent to the adapter, so rows left unchanged
        ' cause no UPDATE; if nothing changed, no notification is sent either.
        If lds_Time.HasChanges(DataRowState.Modified) Then

            daELUpdate.Update(lds_Time.Tables("DataEL").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent))

            'Send the notification
            If arrChangeLog.Length > 0 Then
                ' One notification is sent for the whole batch, carrying the list of approvers
                ' gathered in loop order.
                gf_SendNotification(Page, _
                                    arrChangeLog, _
                                    Session("gs_UserID"), _
                                    "SUBMIT EXPENSE", _
                                    Session("cnGlobal"), _
                                    "Submit", _
                                    Nothing)

            End If
        End If

        lrows = Nothing
    End Sub

    ''' <summary>
    ''' The Submit link click does all of its work in fp_SubmitAll.
    ''' </summary>
    Private Sub lnkSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSubmit.Click
        fp_SubmitAll()
    End Sub

    ''' <summary>
    ''' Loads settings into Session and ViewState and sets control visibility from them. On Error
    ''' Resume Next means any statement that raises an error is skipped and the next one runs, so a
    ''' failed lookup or conversion leaves that value at whatever it held before.
    ''' </summary>
    Private Sub fp_GetOtherSettings()
        On Error Resume Next
        Dim lArrSettings() As String
        Dim ls_GridSort As String
        Dim lsCustomLabelPostFix As String

        ' The upper-cased user ID is passed as the fifth argument to the per-user lookups; the
        ' grid sort lookup prefixes it with EL.
        lsCustomLabelPostFix = UCase(Session("gs_UserID"))

        ' Looked up only once per session, because later calls find the value already set.
        If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
            Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                        "TURN_OFF_AUTOCOMPLETE", _
                                                        "0", _
                                                        True, _
                                                        Session("gs_UserID").ToUpper, _
                                                        False))
        End If

        'Get Sorting Info for WebGrid
        ls_GridSort = gf_GetSettings(Session("cnGlobal"), _
                                          "EL_GRID_SORTFLD", _
                                          "ELDate", _
                                          True, _
                                          "EL" & lsCustomLabelPostFix, _
                                          False)
        ' Kept as a ready ORDER BY clause with a trailing space, for appending to a query; the
        ' default sorts by ELDate.
        Session("EL_OrderByEL") = "ORDER BY " & ls_GridSort & " "

        Session("EL_EmployeeListSortField") = gf_GetSettings(Session("cnGlobal"), _
                                                         "EL_EMP_SORTFLD", _
                                                         "EmployeeID", _
                                                         True, _
                                                         lsCustomLabelPostFix, _
                                                         False)
        Session("EL_ProjectListSortField") = gf_GetSettings(Session("cnGlobal"), _
                                                        "EL_PROJ_SORTFLD", _
                                                        "ProjectID", _
                                                        True, _
                                                        lsCustomLabelPostFix, _
                                                        False)

        Session("EL_ExpenseListSortField") = gf_GetSettings(Session("cnGlobal"), _
                                                          "EXPENSE_SORTFLD", _
                                                          "ExpID", _
                                                          True, _
                                                          lsCustomLabelPostFix, _
                                                          False)

        'Determine whether or not to load the Vendor list when editing a row.
        'True = Load Vendor, False = Do not load.
        Session("ShowVendors") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                            "SHOW_VENDORS", _
                                            "True", _
                                            True, _
                                            lsCustomLabelPostFix, _
                                            False))

        'Retrieve user preference for when they add a new item. Open in Add New mode or Entry Mode
        'True = Open in Add New mode, False = Open in Entry Mode
        Session("RBAddNewModeEE") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                  "RETURN_NEW_MODE_EE", _
                                                  "False", _
                                                  True, _
                                                  lsCustomLabelPostFix, _
                                                  False))

        ' CBool converts the stored text, so "False" or "0" hide the field and "True" or a
        ' non-zero number shows it.
        Session("ShowTax1FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), _
                "SHOW_TAX1_FLD_EE", _
                "False", _
                True, _
                lsCustomLabelPostFix, _
                False))

        ' The textbox is hidden with CSS but still rendered, so its value still posts back, while
        ' the label's Visible set to False keeps it out of the output entirely; the same pattern
        ' repeats for tax 2, tax 3, purchase tax and foreign amount.
        If Session("ShowTax1FieldforEE") = True Then
            txtELTax1.Style.Add("display", "block")
            txtELTax1.Style.Add("visibility", "visible")
            lblELTax1.Visible = True
        Else
            txtELTax1.Style.Add("display", "none")
            txtELTax1.Style.Add("visibility", "hidden")
            lblELTax1.Visible = False
        End If

        Session("ShowTax2FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), _
                "SHOW_TAX2_FLD_EE", _
                "False", _
                True, _
                lsCustomLabelPostFix, _
                False))

        If Session("ShowTax2FieldforEE") = True Then
            txtELTax2.Style.Add("display", "block")
            txtELTax2.Style.Add("visibility", "visible")
            lblELTax2.Visible = True
        Else
            txtELTax2.Style.Add("display", "none")
            txtELTax2.Style.Add("visibility", "hidden")
            lblELTax2.Visible = False
        End If

        Session("ShowTax3FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), _
                "SHOW_TAX3_FLD_EE", _
                "False", _
                True, _
                lsCustomLabelPostFix, _
                False))

        If Session("ShowTax3FieldforEE") = True Then
            txtELTax3.Style.Add("display", "block")
            txtELTax3.Style.Add("visibility", "visible")
            lblELTax3.Visible = True
        Else
            txtELTax3.Style.Add("display", "none")
            txtELTax3.Style.Add("visibility", "hidden")
            lblELTax3.Visible = False
        End If

        ' The approved checkbox can be changed only when giELAllowPost is True.
        If Session("giELAllowPost") = True Then
            chkApproved.Enabled = True
        Else
            chkApproved.Enabled = False
        End If

        'Retrieve User settings For Display options
        ls_GridSort = gf_GetSettings(Session("cnGlobal"), _
                          "EL_DisplaySettings", _
                          "0", _
                          True, _
                          lsCustomLabelPostFix, _
                          False)

        'Set Arrary For User Display Settings
        lArrSettings = Split(ls_GridSort, " .| ")

        'Check if Project Control Is Turned On For Current Project
        Session("UseProjectCtrl") = True
        ' Project control defaults to True and is looked up only in view index 1 with a non-empty
        ' txtEmpProj.
        If cmbViewBy.SelectedIndex = 1 Then
            'Viewing Expense 
            If txtEmpProj.Text <> "" Then
                Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj.Text.Trim, Session("cnGlobal"))
            End If
        End If

        'Retrieve Setting to Determine how to calculate Billed Hours ****
        HttpContext.Current.Session("EVALTEBILLABLEHRSONLY") = False
        ' Only a stored "0" turns this flag off; the default "-1" or any other value turns it on.
        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), _
                                 "FRMTIMECARD_EVALTEBILLABLEHRSONLY", _
                                 "-1", _
                                 False, _
                                 "", _
                                 False) = "0" Then
            HttpContext.Current.Session("EVALTEBILLABLEHRSONLY") = False
        Else
            HttpContext.Current.Session("EVALTEBILLABLEHRSONLY") = True
        End If

        ' Both date limits are kept as the stored text, with a default of 365 each.
        Session("DATE_ENT_OLDER_EXP") = gf_GetSettings(Session("cnGlobal"), _
                                                        "FRMEXPLOG_ELDATELIMIT", _
                                                        "365", _
                                                        False, _
                                                        "", _
                                                        False)
        Session("DATE_ENT_GREATER_EXP") = gf_GetSettings(Session("cnGlobal"), _
                                                           "FRMEXPLOG_ELDATELIMITFORWARD", _
                                                           "365", _
                                                           False, _
                                                           "", _
                                                           False)
        ' DayNames(0) is Sunday's name in the current culture, so Sunday is the default week start
        ' and the default biweekly start day.
        Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(Session("cnGlobal"), _
                                                        "WEEK_WEEKBEGINDAY", _
                                                         CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), _
                                                        False, _
                                                        "", _
                                                        False))
        Session("FirstDayOfBiWeek") = gf_ConvertBiWeekDayToNumber(gf_GetSettings(Session("cnGlobal"), _
                                                        "BIWEEKLY_BIWEEKLYSTARTDAY", _
                                                         CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), _
                                                        False, _
                                                        "", _
                                                        False))

        ' Index 5 is read whenever there are more than three parts; with only four or five parts
        ' that read raises an error, which On Error Resume Next skips, leaving chkFilters as it
        ' was.
        If UBound(lArrSettings) > 2 Then
            ' The text parts are converted implicitly to the index and Boolean types of these
            ' properties.
            cmbViewBy.SelectedIndex = lArrSettings(0)

            chkFilters.Checked = lArrSettings(5)
            If UBound(lArrSettings) > 5 Then
                chkMatchByName.Checked = lArrSettings(6)
            End If
        End If

        ' The six custom field preferences go into ViewState, so they live with this page across
        ' its postbacks rather than in Session.
        ViewState("ShowCustomEL_1_UserPref") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "SHOW_OTHER1_FLD_EE", _
                                                "False", _
                                                True, _
                                                lsCustomLabelPostFix, _
                                                False))
        ViewState("ShowCustomEL_2_UserPref") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "SHOW_OTHER2_FLD_EE", _
                                                "False", _
                                                True, _
                                                lsCustomLabelPostFix, _
                                                False))
        ViewState("ShowCustomEL_3_UserPref") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "SHOW_OTHER3_FLD_EE", _
                                                "False", _
                                                True, _
                                                lsCustomLabelPostFix, _
                                                False))
        ViewState("ShowCustomEL_4_UserPref") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "SHOW_OTHER4_FLD_EE", _
                                                "False", _
                                                True, _
                                                lsCustomLabelPostFix, _
                                                False))
        ViewState("ShowCustomEL_5_UserPref") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "SHOW_OTHER5_FLD_EE", _
                                                "False", _
                                                True, _
                                                lsCustomLabelPostFix, _
                                                False))
        ViewState("ShowCustomEL_6_UserPref") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "SHOW_OTHER6_FLD_EE", _
                                                "False", _
                                                True, _
                                                lsCustomLabelPostFix, _
                                                False))

        'Retrieve User settings if totals should be shown in EL Screen
        Session("DoNotShowTotalsSys") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                         "SHOW_TOTALS_SYS", _
                                                         "False", _
                                                         False, _
                                                         "", _
                                                         False))

        'Determine if Company is Compliant for SOX
        ViewState("DCAA_Compliant") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                "GENERAL_CMPT", _
                                                "0", _
                                                False, _
                                                "", _
                                                False))

        'Get a value to determine if Purchase Tax Rate should be shown or hidden
        ViewState("ShowPurchaseTaxRate") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                            "FRMEXPLOG_SHOWPURCHASETAX", _
                                                            "-1", _
                                                            False, _
                                                            lsCustomLabelPostFix, _
                                                            False))

        If ViewState("ShowPurchaseTaxRate") = True Then
            txtELPurchaseTaxRate.Style.Add("display", "block")
            txtELPurchaseTaxRate.Style.Add("visibility", "visible")
            lblPurchaseTaxRate.Visible = True
        Else
            txtELPurchaseTaxRate.Style.Add("display", "none")
            txtELPurchaseTaxRate.Style.Add("visibility", "hidden")
            lblPurchaseTaxRate.Visible = False
        End If

        'Get a value to determine if Foreign Amount should be shown or hidden
        ViewState("ShowForeignAmount") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                            "FRMEXPLOG_SHOWFOREIGNCOST", _
                                                            "-1", _
                                                            False, _
                                                            lsCustomLabelPostFix, _
                                                            False))

        If ViewState("ShowForeignAmount") = True Then
            txtForeignAmount.Style.Add("display", "block")
            txtForeignAmount.Style.Add("visibility", "visible")
            lblForeignAmount.Visible = True
        Else
            txtForeignAmount.Style.Add("display", "none")
            txtForeignAmount.Style.Add("visibility", "hidden")
            lblForeignAmount.Visible = False
        End If

        'Get Value to see if Time Entry is allowed on and after the period end date
        ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                              "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", _
                                                              "0", _
                                                              False, _
                                                              "", _
                                                              False))
    End Sub


End Class
