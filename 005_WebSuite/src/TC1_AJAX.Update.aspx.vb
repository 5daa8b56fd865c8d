Imports BQ.TimeLock
Imports BQEncryptLib
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web
Imports System.Web.UI.WebControls
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.Configuration

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Validates the time-entry form, or the quick-entry popup when pIsQuickEntry is True, then
    ''' loads the stored entry by its ID, applies the edited values to it and saves it. It returns
    ''' False when a date-window, negative-hours, project-start, submitted-entry or memo rule
    ''' rejects the edit; otherwise it returns the result of UpdateTimeEntry. pSender only controls
    ''' whether hidden hours boxes are filled from the visible one.
    ''' </summary>
    Private Function updateTimeEntry(Optional pIsQuickEntry As Boolean = False, Optional pSender As Object = Nothing) As Boolean
        fp_GetCustomLabelAndTypes_CustomFields()
        Dim lsCStartDate As String = ""
        ' Quick entry reads its date from its own popup box and the regular form reads txtTEDate.
        ' The string is later parsed with CDate, so the value must be a date the current culture
        ' can parse.
        If Not pIsQuickEntry Then
            lsCStartDate = txtTEDate.Text.Trim()
        Else 'it's qe
            lsCStartDate = txtQEDate.Text.Trim()
        End If

        ' The six Other textboxes and the six session type settings are paired by position, so
        ' index 0 of each array describes the first custom field.
        Dim laActTax() As TextBox = New TextBox() {txtOther1, txtOther2, txtOther3, txtOther4, txtOther5, txtOther6}
        Dim laActParam() As String = New String() {Session("Other1TypeAct").ToString, Session("Other2TypeAct").ToString, Session("Other3TypeAct").ToString, Session("Other4TypeAct").ToString, Session("Other5TypeAct").ToString, Session("Other6TypeAct").ToString}
        ' Only the regular form runs the activity custom-field check, and a failed check moves
        ' focus to the first custom field.
        If Not pIsQuickEntry AndAlso Not fp_ValidateActivity_CustomFields(laActTax, laActParam) Then
            txtOther1.Focus()
        End If

        ' A positive result is a past entry and a negative one is a future entry. Now is cut to
        ' its short date, so the comparison is whole days: an entry dated three days ago gives 3,
        ' and one dated two days ahead gives -2.
        Dim lnDaysFromNow As Integer = DateDiff(DateInterval.Day, CDate(lsCStartDate), CDate(Now.ToShortDateString))
        ' Users allowed to adjust beyond the system settings skip the whole date-window check.
        If Session("giTEAdjustDateBeyondSystemSettings") = False Then 'Only enforce date entry limits if we are not allowing them to adjust beyond limits
            Dim lnOlderThanDaysAllowed As Integer = CInt(Session("DATE_ENT_OLDER"))
            Dim lnMoreThanDaysAllowed As Integer = CInt(Session("DATE_ENT_GREATER"))

            ' With DATE_ENT_OLDER at 30, an entry 30 days old passes and one 31 days old is
            ' rejected. With DATE_ENT_GREATER at 7, an entry eight days ahead (-8) is rejected.
            ' Today's entries always pass.
            Select Case lnDaysFromNow
                Case Is = 0 'Is today's TE
                Case Is > 0 'past TE
                    If lnDaysFromNow <= lnOlderThanDaysAllowed Then

                    Else
                        Dim lsMessage As String = "Your security settings restrict you from recording a time entry "
                        lsMessage &= "that is more than " & lnOlderThanDaysAllowed & " days old."
                        ' The rejection appears through a startup script under the key
                        ' Alert1Message. Both branches return at once, so at most one of these
                        ' alerts is registered per call.
                        Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & lsMessage & "') </script>")
                        Return False
                    End If
                Case Is < 0 'Is future TE
                    ' Flips the sign so the future distance can be compared with the positive
                    ' allowance, e.g. -8 becomes 8.
                    If lnDaysFromNow * -1 <= lnMoreThanDaysAllowed Then

                    Else
                        Dim lsMessage As String = "Your security settings restrict you from recording a time entry "
                        lsMessage &= "that is more than " & lnMoreThanDaysAllowed & " days in advance."
                        Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & lsMessage & "') </script>")
                        Return False
                    End If
            End Select
        End If

        ' When negative entries are not allowed, a value below zero in either hours box rejects
        ' the save without an alert. Both boxes are converted from US number format before
        ' parsing. This check runs before the empty-box copying further down.
        If Session("AllowNegTE") = False And (CDbl(mdlGProc.gf_ConvertUSNumToGlobalDecimal(txtaHours.Text.Trim)) < 0 Or CDbl(mdlGProc.gf_ConvertUSNumToGlobalDecimal(txtTEHours.Text.Trim)) < 0) Then
            Return False
        End If
        Dim lsActivity As String = txtActivity.Text
        Dim lsEmployee As String = String.Empty
        Dim lsProject As String = String.Empty
        'Fix TE's with date prior to the project start date
        If Me.ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = True Then
            ' Views 0 and 2 keep the project in txtEmpProj2, and the other views keep it in
            ' txtEmpProj, matching the table lookups later in the method.
            If pIsQuickEntry Then
                lsCStartDate = txtQEDate.Text.Trim()
                lsProject = txtQEEmpProj.Text.Trim()
            Else
                lsCStartDate = txtTEDate.Text.Trim()
            End If

            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                lsProject = txtEmpProj2.Text.Trim
            Else
                lsProject = txtEmpProj.Text.Trim
            End If

            ' A True result from gf_AllowTimeExpAfterProjectStartDate rejects the entry. The alert
            ' uses the project label stored in session.
            If gf_AllowTimeExpAfterProjectStartDate(lsProject, lsCStartDate) Then
                Alert.Show("Your settings prevent you from entering a date before " & Session("gs_Project_CusLabels_0") & " start date.", "alert", False, "MID", "Information")
                Return False
            End If
        End If

        'Copy aHours to TEHours to handle schema issue
        If txtaHours.Text = "" Then
            ' Mirrors the hours so that aHours and TEHours both hold a value. If both boxes are
            ' empty they stay empty, and the later hour assignments are skipped.
            txtaHours.Text = txtTEHours.Text
        End If
        If txtTEHours.Text = "" Then
            txtTEHours.Text = txtaHours.Text
        End If

        ' Reloads the four leave activity IDs from settings on each call, with GEN:VAC, GEN:SICK,
        ' GEN:HOL and GEN:COMP as defaults, so the comparison below uses current values.
        Session("gs_DefaultGENVAC") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_VAC", "GEN:VAC", False, "", False)
        Session("gs_DefaultGENSICK") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_SICK", "GEN:SICK", False, "", False)
        Session("gs_DefaultGENHOL") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_HOL", "GEN:HOL", False, "", False)
        Session("gs_DefaultGENCOMP") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_COMP", "GEN:COMP", False, "", False)

        ' The ignore-overtime-rates flag stays True only when it was already True in session and
        ' the activity is one of the four leave activities. Any other case writes False back to
        ' session too, so later calls in the session see False until other code sets it again.
        If (lsActivity = Session("gs_DefaultGENVAC") Or lsActivity = Session("gs_DefaultGENSICK") Or _
            lsActivity = Session("gs_DefaultGENHOL") Or lsActivity = Session("gs_DefaultGENCOMP")) _
            And Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = True Then
            Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = True
            IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = True
        Else
            Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = False
            IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False
        End If
        ' A ticked overtime box always wins, so overtime rates apply even to leave activities.
        If chkOT.Checked Then IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False

        Dim ltimeentry As WebSuite.BQWS_TimeEntry.TimeEntry
        ' The JET provider selects the Access database type; any other provider string is treated
        ' as SQL.
        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            ltimeentry = New WebSuite.BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            ltimeentry = New WebSuite.BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
        End If
        ' Quick entry keeps the entry ID in a hidden field rather than a textbox.
        If pIsQuickEntry = False Then
            ltimeentry.TEID = txtTEID.Text
        Else
            ltimeentry.TEID = txtQETEID.Value
        End If
        ' Loads the stored entry so its current values act as the baseline. The form values below
        ' overwrite it field by field, and fields the form does not set keep their stored values.
        Call ltimeentry.GetTimeEntryDetails("")
        ' When called with a sender, a hidden hours box takes the visible box's value. TEHours is
        ' left as typed for entries whose BillStatus is P.
        If pSender IsNot Nothing Then
            If txtaHours.Attributes.CssStyle("display") = "none" Then
                txtaHours.Text = txtTEHours.Text
            End If
            If txtTEHours.Attributes.CssStyle("display") = "none" Then
                If ltimeentry.BillStatus <> "P" Then
                    txtTEHours.Text = txtaHours.Text
                End If
            End If
        End If
        ltimeentry.EvaluateTEBillableOnly = fb_EvaluateTEBillableOnly
        ltimeentry.EvaluateApplyToBHoursOnly = fb_ApplyToBHoursOnly
        ' Original hours, cost and memo are captured before any form value is applied, and
        ' lnOriginalHours is passed to UpdateTimeEntry. Example: 2 stored hours at cost rate 50
        ' give an original cost of 100.
        Dim lnOriginalHours As Double = ltimeentry.aHours
        Dim lnOriginalCost As Double = ltimeentry.aHours * ltimeentry.CostRate
        Dim lsOriginalMemo As String = ltimeentry.Memo
        ' When the activity is unchanged, the regular form supplies the taxes, and an empty tax
        ' box writes the fixed 1234567890 value instead of a parsed rate. When the activity has
        ' changed, the tax rates and the Other1 to Other6 defaults come from the new activity's
        ' row.
        If ltimeentry.ActivityID = txtActivity.Text Then 'Tax changes are tracked and saved manually from the main page, so we only want to update these attributes if the activity changes
            If pIsQuickEntry = False Then
                If txtTETax1.Text <> "" Then
                    ltimeentry.Tax1 = CDbl(txtTETax1.Text)
                Else
                    ltimeentry.Tax1 = 1234567890
                End If
                If txtTETax2.Text <> "" Then
                    ltimeentry.Tax2 = CDbl(txtTETax2.Text)
                Else
                    ltimeentry.Tax2 = 1234567890
                End If
                If txtTETax3.Text <> "" Then
                    ltimeentry.Tax3 = CDbl(txtTETax3.Text)
                Else
                    ltimeentry.Tax3 = 1234567890
                End If
            End If
            ' The activity ID is quoted with doubled apostrophes, so a name such as O'Neil stays
            ' inside the SQL string literal.
            ltimeentry.ActivityTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Activity WHERE ActivityID='" & Replace(txtActivity.Text, "'", "''") & "'", 0, 10, 10, False)

        Else
            ltimeentry.ActivityTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Activity WHERE ActivityID='" & Replace(txtActivity.Text, "'", "''") & "'", 0, 10, 10, False)
            ' Rows(0) expects the activity to exist; an unknown ID leaves the table empty, and
            ' indexing row 0 throws. A null tax rate becomes 0, and a null Other value keeps the
            ' stored value.
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Tax1_Rate")) Then
                ltimeentry.Tax1 = CDbl(ltimeentry.ActivityTable.Rows(0).Item("Tax1_Rate"))
            Else
                ltimeentry.Tax1 = 0
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Tax2_Rate")) Then
                ltimeentry.Tax2 = CDbl(ltimeentry.ActivityTable.Rows(0).Item("Tax2_Rate"))
            Else
                ltimeentry.Tax2 = 0
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Tax3_Rate")) Then
                ltimeentry.Tax3 = CDbl(ltimeentry.ActivityTable.Rows(0).Item("Tax3_Rate"))
            Else
                ltimeentry.Tax3 = 0
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Other1")) Then
                ltimeentry.Other1 = ltimeentry.ActivityTable.Rows(0).Item("Other1")
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Other2")) Then
                ltimeentry.Other2 = ltimeentry.ActivityTable.Rows(0).Item("Other2")
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Other3")) Then
                ltimeentry.Other3 = ltimeentry.ActivityTable.Rows(0).Item("Other3")
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Other4")) Then
                ltimeentry.Other4 = ltimeentry.ActivityTable.Rows(0).Item("Other4")
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Other5")) Then
                ltimeentry.Other5 = ltimeentry.ActivityTable.Rows(0).Item("Other5")
            End If
            If Not IsDBNull(ltimeentry.ActivityTable.Rows(0).Item("Other6")) Then
                ltimeentry.Other6 = ltimeentry.ActivityTable.Rows(0).Item("Other6")
            End If
        End If
        ' Views 0 and 2 hold the employee in txtEmpProj and the project in txtEmpProj2; the other
        ' views swap them. lsEmployee and lsProject set here feed the billable, memo and workflow
        ' steps below.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            ltimeentry.EmployeeTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Employee WHERE EmployeeID='" & Replace(txtEmpProj.Text, "'", "''") & "'", 0, 10, 10, False)
            ltimeentry.ProjectTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Project WHERE ProjectID='" & Replace(txtEmpProj2.Text, "'", "''") & "'", 0, 10, 10, False)
            lsEmployee = txtEmpProj.Text.Trim
            lsProject = txtEmpProj2.Text.Trim
        Else
            ltimeentry.EmployeeTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Employee WHERE EmployeeID='" & Replace(txtEmpProj2.Text, "'", "''") & "'", 0, 10, 10, False)
            ltimeentry.ProjectTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM Project WHERE ProjectID='" & Replace(txtEmpProj.Text, "'", "''") & "'", 0, 10, 10, False)
            lsEmployee = txtEmpProj2.Text.Trim
            lsProject = txtEmpProj.Text.Trim
        End If
        If Session("gi_TEAllowDescriptionEdit") = True Then
            ' Descriptions longer than 100 characters are cut to their first 100. When description
            ' editing is off, the stored description is kept.
            If txtTEDescription.Text <> String.Empty AndAlso txtTEDescription.Text.Length > 100 Then
                txtTEDescription.Text = txtTEDescription.Text.Substring(0, 100)
            End If
            ltimeentry.Description = txtTEDescription.Text
        End If
        'Comparing this value to the user's security setting privilege happens in the database property. A raise error is raised
        If pIsQuickEntry Then 'It is a quick entry, so we have to specifically do these validations below. They are done for regular edits in the main TC1 page
            ' Submitted and WriteApproved entries can be changed from the popup only when
            ' giAllowEditSubmittedTE is set.
            If ltimeentry.ApprovalStatus = WebSuite.BQWS_TimeEntry.TimeEntryApprovalStatus.Submitted OrElse ltimeentry.ApprovalStatus = WebSuite.BQWS_TimeEntry.TimeEntryApprovalStatus.WriteApproved Then
                If Session("giAllowEditSubmittedTE") = False Then
                    Alert.Show("Your security settings prevent you from editing a submitted entry", "", False, "", Page.Title)
                    Return False
                End If
            End If
        End If
        ' The overtime, extra-work and comp flags come only from the regular form, and comp is
        ' applied only while its checkbox is enabled.
        If Not pIsQuickEntry Then
            ltimeentry.IsOverTime = chkOT.Checked
            ltimeentry.ExtraWork = chkXtra.Checked
            If chkComp.Enabled Then
                ltimeentry.IsCompTime = chkComp.Checked
            End If
        End If

        'set billable status
        If chkBillable.Enabled = False Then
            ' With the billable box disabled, the billable value starts from the activity default.
            ' An employee-control flag can replace it; when employee control is skipped, a
            ' project-control flag can replace it instead, unless the project's ProjectControlOff
            ' value is -1. An empty control result leaves the activity default in place.
            Dim lsControlBillable As String = ""
            If ltimeentry.ActivityTable IsNot Nothing Then ltimeentry.Billable = ltimeentry.ActivityTable.Rows(0).Item("ActivityBillable")
            ' Select(...)(0) expects the project row to be in ProjectTable, and a missing row
            ' throws. Appending "" turns a null ProjectControlOff into an empty string.
            Dim projControlObjectName As String = ltimeentry.ProjectTable.Select("ProjectID='" & Replace(lsProject, "'", "''") & "'")(0).Item("ProjectControlOff") & ""
            If Session("giTE_SkipEmployeeControl") = False Then
                lsControlBillable = gf_GetControlBillableFlag("EMPLOYEECONTROL", lsEmployee, lsActivity, 2)
            Else
                If projControlObjectName <> "-1" Then
                    lsControlBillable = gf_GetControlBillableFlag("PROJECTCONTROL", lsProject, lsActivity, 2)
                End If
            End If
            If lsControlBillable <> "" Then
                ltimeentry.Billable = lsControlBillable
            End If
        Else
            ' An enabled checkbox overrides both the activity default and the control flags.
            ltimeentry.Billable = chkBillable.Checked
        End If
        If pIsQuickEntry = False Then


            ' Uses an increment of 15 when the session holds no SSTimeIncr value.
            ltimeentry.SSTimeIncr = IIf(Session("SSTimeIncr") Is Nothing, "15", Session("SSTimeIncr"))


            ' Hidden time dropdowns clear both times rather than keep the stored ones.
            If ddStartTime.Visible Then 'Handle instance where user does not have permission to these values and the fields are not visible to them
                If ddStartTime.SelectedItem.Text <> "" Then
                    ' The chosen time is attached to the current date, not to the entry date, so
                    ' only the time-of-day part carries the selection.
                    ltimeentry.StartTime = CDate((Now.ToShortDateString & " " & ddStartTime.SelectedItem.Text).ToString)
                Else
                    ltimeentry.StartTime = Nothing
                End If
                If ddStopTime.SelectedItem.Text <> "" Then
                    ltimeentry.StopTime = CDate((Now.ToShortDateString & " " & ddStopTime.SelectedItem.Text).ToString)
                Else
                    ltimeentry.StopTime = Nothing
                End If

                'Setting to adjust the stop time by the B hours only
                If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_START_STOP_B_HOURS_ONLY", "-1", False, "", False) Then
                    Dim lnThours As Double = CDbl(txtTEHours.Text)
                    If lnThours > 0 Then
                        If ltimeentry.StartTime <> Nothing Then
                            ltimeentry.StopTime = ltimeentry.StartTime.AddHours(lnThours)
                        End If
                    End If
                End If
            Else
                ltimeentry.StartTime = Nothing
                ltimeentry.StopTime = Nothing
            End If
        End If
        ' Rates are taken only when typed on the regular form; quick entry keeps the stored rates.
        If txtTEBillRate.Text <> "" And pIsQuickEntry = False Then
            ltimeentry.BillRate = CDbl(txtTEBillRate.Text)
        End If
        If txtTECostRate.Text <> "" And pIsQuickEntry = False Then
            ltimeentry.CostRate = CDbl(txtTECostRate.Text)
        End If
        ltimeentry.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
        ' Both hours boxes are converted from US number format before parsing, and an empty box
        ' keeps the stored value.
        If Not txtaHours.Text = "" Then ltimeentry.aHours = CDbl(gf_ConvertUSNumToGlobalDecimal(txtaHours.Text))
        If Not txtTEHours.Text = "" Then ltimeentry.TEHours = CDbl(gf_ConvertUSNumToGlobalDecimal(txtTEHours.Text))
        If pIsQuickEntry = False Then
            ' Checked flags are stored as -1 and unchecked flags as 0.
            If chkFlag1.Checked Then : ltimeentry.Flag1 = -1 : Else : ltimeentry.Flag1 = 0 : End If
            If chkFlag2.Checked Then : ltimeentry.Flag2 = -1 : Else : ltimeentry.Flag2 = 0 : End If
            If chkFlag3.Checked Then : ltimeentry.Flag3 = -1 : Else : ltimeentry.Flag3 = 0 : End If
        End If

        'Min Time Inc
        If Session("MinTimeIncrement") = "" Then
            ' An empty increment setting is set to 0.25 in session, so later calls find it already
            ' filled.
            Session("MinTimeIncrement") = "0.25"
        End If

        ltimeentry.MinimumTimeIncrement = CDec(gf_ConvertUSNumToGlobalDecimal(Session("MinTimeIncrement")))
        ' TEDate is parsed from the same date string that passed the window checks, wrapped in #
        ' delimiters.
        ltimeentry.TEDate = CDate("#" & lsCStartDate & "#")
        ltimeentry.FirstDayOfWeek = Session("FirstDayOfWeek")
        If pIsQuickEntry = False Then
            ltimeentry.Memo = txtTEMemo.Text
        End If
        Dim lnval As Integer
        ' Takes the highest TEMemoRequired value among the rows for the project, and any nonzero
        ' result means the project requires a memo.
        lnval = Val(ltimeentry.ProjectTable.Compute("MAX(TEMemoRequired)", "ProjectID='" & Replace(lsProject, "'", "''") & "'") & "")
        If lnval <> 0 Then
            ' With a blank memo box, the activity's AC_Memo, converted from RTF, fills the memo.
            ' Otherwise quick entry stamps the current time when the stored memo is empty, and the
            ' regular form rejects the save. The blank test reads txtTEMemo in both modes.
            If txtTEMemo.Text.Trim = "" Then
                If ltimeentry.ActivityTable.Rows(0).Item("AC_Memo") & "" <> "" Then
                    ltimeentry.Memo = CRTF2Text(ltimeentry.ActivityTable.Rows(0).Item("AC_Memo").ToString)
                Else
                    If pIsQuickEntry Then 'Because the popup doesn't allow for the entry of a memo, the memo is filled with the current time as text
                        If ltimeentry.Memo = "" Then
                            ltimeentry.Memo = DateTime.Now.ToString
                        End If
                    Else
                        Alert.Show("Memo is a required field.", "", False, "", Page.Title)
                        Return False
                    End If
                End If
            End If
        End If

        ' The change test compares against chkApproved. The value written comes from chkQEApprove
        ' for quick entry and from chkApproved otherwise, and the status maps False to NotApproved
        ' and True to Approved.
        If ltimeentry.IsApproved <> chkApproved.Checked Then
            If pIsQuickEntry Then
                ltimeentry.IsApproved = chkQEApprove.Checked
                ltimeentry.ApprovalStatus = IIf(chkQEApprove.Checked = False, BQWS_TimeEntry.TimeEntryApprovalStatus.NotApproved, BQWS_TimeEntry.TimeEntryApprovalStatus.Approved)
            Else
                ltimeentry.IsApproved = chkApproved.Checked
                ltimeentry.ApprovalStatus = IIf(chkApproved.Checked = False, BQWS_TimeEntry.TimeEntryApprovalStatus.NotApproved, BQWS_TimeEntry.TimeEntryApprovalStatus.Approved)
            End If

            ' Any approval change records the current user, upper-cased, as the approver.
            ltimeentry.ApprovedBy = UCase(Session("gs_UserID"))

            ' A workflow record is written with the arguments 8 and 2 when chkApproved is ticked,
            ' and with 8 and 5 otherwise. The second case also clears the submit checkbox.
            If chkApproved.Checked Then
                Call gf_WriteToWorkFlow(ltimeentry.TEID.ToString, 8, 2, Session("gs_UserID"), lsEmployee & "", "", "Billing and Payroll", Nothing, Nothing, "", -1)
            Else
                Call gf_WriteToWorkFlow(ltimeentry.TEID.ToString, 8, 5, Session("gs_UserID"), lsEmployee & "", "", "Billing and Payroll", Nothing, Nothing, "", -1)
                chkSubmit.Checked = False
            End If

        End If
        ' Custom fields, classification, accounts and class are set only from the regular form.
        ' TEOther1 is set only when the session marks the first custom field as present.
        If pIsQuickEntry = False Then
            If Session("HasCustomField1") = "True" Then
                ltimeentry.TEOther1 = txtTEOther1.Text
            End If
            ltimeentry.Other1 = txtOther1.Text
            ltimeentry.Other2 = txtOther2.Text
            ltimeentry.Other3 = txtOther3.Text
            ltimeentry.Other4 = txtOther4.Text
            ltimeentry.Other5 = txtOther5.Text
            ltimeentry.Other6 = txtOther6.Text
            ltimeentry.TEClassification = txtClassification.Text
            ' An account whose visible box is blank is cleared even if its hidden ID still holds a
            ' value, so the saved ID follows only a visible selection.
            If String.IsNullOrWhiteSpace(txtIncomeAccount.Text) Then
                ltimeentry.TEIncomeAccountID = ""
            Else
                ltimeentry.TEIncomeAccountID = hdnIncomeAccountID.Value
            End If
            If String.IsNullOrWhiteSpace(txtExpenseAccount.Text) Then
                ltimeentry.TEExpenseAccountID = ""
            Else
                ltimeentry.TEExpenseAccountID = hdnExpenseAccountID.Value
            End If
            ' The class is cleared when either the hidden ID or the visible class text is empty.
            If String.IsNullOrWhiteSpace(hdnClassID.Value.Trim()) OrElse txtClass.Text = String.Empty Then
                ltimeentry.ClassID = String.Empty
            Else
                ltimeentry.ClassID = hdnClassID.Value.Trim()
            End If
        End If
        ' The invoice and journal memo flags mirror their checkboxes in both entry modes.
        If chkMemoOnInvoice.Checked = False Then
            ltimeentry.ShowMemoOnInvoice = False
        Else
            ltimeentry.ShowMemoOnInvoice = True
        End If

        If chkMemoOnJournal.Checked = False Then
            ltimeentry.ShowMemoOnJournal = False
        Else
            ltimeentry.ShowMemoOnJournal = True
        End If
        ' Resets the manual-change tracking of all six custom fields to No now that their values
        ' have been read into the entry.
        hdnTrackManuallyCustomChange.Value = "C1-No|C2-No|C3-No|C4-No|C5-No|C6-No"

        ' Only entries dated after the closing date are saved. An entry dated on the closing date
        ' itself is refused, and the next day passes.
        If CDate(lsCStartDate) > CDate(Session("gs_ClosingDate")) Then
            'Update the record in the data base
            Dim bUpdated As Boolean = ltimeentry.UpdateTimeEntry(lnOriginalHours, False)
            ' The success path runs only when the return message matches "Data updated
            ' successfully." (ignoring case and outer spaces) and TurnOffSaveUpdateMsgAlerts is
            ' -1. It flags the changed fields and logs any automatic project note.
            If ltimeentry.ReturnMessage.Trim.ToUpper = "DATA UPDATED SUCCESSFULLY." And Session("TurnOffSaveUpdateMsgAlerts") = -1 Then
                fp_SetChangedFieldFlags()
                If fs_AutomaticPJNote = String.Empty Then
                Else
                    ' A logging failure is caught and passed to the exception handler, so it does
                    ' not change the method's result.
                    Try
                        Call WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString, "Time Entry", "Modify", lsProject & fs_AutomaticPJNote)
                    Catch ex As Exception
                        'Catch blocks should not be empty - handle the exception by logging it.
                        Call gp_LogExceptionHandler(ex, False, "")
                    End Try
                End If
                ' The return message is JavaScript-encoded before being embedded in the script
                ' string.
                Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript>window.status='" & HttpUtility.JavaScriptStringEncode(ltimeentry.ReturnMessage) & "' </script>")
            Else
                ' Otherwise an error message is shown as an alert. Without one, the return message
                ' goes to the client-side update-message function.
                If ltimeentry.ErrorMessage <> "" Then

                    Alert.Show(ltimeentry.ErrorMessage, "", False, "", Page.Title)
                Else
                    Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & HttpUtility.JavaScriptStringEncode(ltimeentry.ReturnMessage) & "','MID'); </script>")
                End If
            End If
            ' Returns UpdateTimeEntry's own result, whichever message was shown.
            Return bUpdated
        Else
            ' Past the closing date, the method shows a modal alert and ends without an explicit
            ' Return, so it yields False, the Boolean default.
            Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','time Entries with date prior to the closing date cannot be updated.'); </script>")
        End If
    End Function

End Class
