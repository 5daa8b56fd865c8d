Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Infragistics.WebUI.UltraWebChart

Imports Infragistics.WebUI.UltraWebGrid
Imports Infragistics.WebUI.Shared
Imports Infragistics.WebUI.WebCombo
Imports Infragistics.WebUI.WebSchedule
Imports Infragistics.WebUI.WebDateChooser
Imports Infragistics.Virtualization
Imports System.Web.UI.HtmlControls
Imports Infragistics.WebUI.Misc

Imports WebSuite.DateProcessing
Imports System.Data.OleDb
Imports System.Web.Mail
Imports BQWS_DataCollection
Imports WebSuite.BQWS_TimeEntry
Imports WebSuite.BQENUMS

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Validates the time-entry form, copies its values into a TimeEntry object and inserts the
    ''' entry. It returns False after the first failed check; each failed check except the memo
    ''' check sends a client-side alert script, and the memo check uses Alert.Show. pIsQuickAdd
    ''' switches the date box to txtQEDate and takes tax rates and Other fields from the activity
    ''' row instead of the form.
    ''' </summary>
    Private Function saveTimeEntry(Optional ByVal pIsQuickAdd As Boolean = False) As Boolean

        Dim vDateDiffercence As Integer
        Dim gc_TimeEntry As TimeEntry

        Dim vDateField As String = ""



        If pIsQuickAdd = False Then
            vDateField = txtTEDate.Text.Trim

        Else
            vDateField = txtQEDate.Text.Trim
        End If


        ' Entries dated on or before the session closing date are refused, so an entry dated on
        ' the closing date itself is also rejected.
        If (CDate(vDateField) <= Session("gs_ClosingDate")) Then
            ' Several rejection paths register a block under the same type and "Alert Message"
            ' key. ClientScriptManager keeps only the first block per key in a request, which
            ' works here because each path returns straight after registering.
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','Time Entries with date prior to the closing date are not permitted.'); </script>")
            Return False
        End If


        ' The difference counts days from the entry date to today, so it is positive for past
        ' dates and negative for future ones. For example, an entry three days ago gives 3, and
        ' one five days ahead gives -5.
        vDateDiffercence = DateDiff(DateInterval.Day, CDate(vDateField), CDate(Now.ToShortDateString))

        ' The age limits apply only when the adjustment permission is False. With vOlder = 30, an
        ' entry 31 days old is refused; an entry dated today is always accepted here.
        If Session("giTEAdjustDateBeyondSystemSettings") = False Then

            Dim vOlder As Integer = Session("DATE_ENT_OLDER")
            Dim vGreater As Integer = Session("DATE_ENT_GREATER")
            Dim Msg1 As String
            Dim Msg2 As String

            Select Case vDateDiffercence
                Case 0
                Case Is > 0
                    If vDateDiffercence > vOlder Then
                        Msg1 = "Your security settings restrict you from recording a time entry "
                        Msg1 = Msg1 & "that is more than " & vOlder & " days old."
                        Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & Msg1 & "') </script>")
                        Return False
                    End If
                Case Is < 0
                    ' The negative difference is negated before the comparison. With vGreater = 7,
                    ' an entry 8 days ahead gives -8, which becomes 8 and is refused.
                    If -vDateDiffercence > vGreater Then
                        Msg2 = "Your security settings restrict you from recording a time entry "
                        Msg2 = Msg2 & "that is more than " & vGreater & " days in advance."
                        Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & Msg2 & "') </script>")
                        Return False
                    End If
            End Select
        End If

        ' If one hours box is empty, it is filled from the other. If both are empty, both become
        ' "0". For example, TEHours "2.5" with an empty aHours gives aHours "2.5".
        If txtaHours.Text.Trim = "" Then
            If txtTEHours.Text.Trim <> "" Then
                txtaHours.Text = txtTEHours.Text
            Else
                txtaHours.Text = 0
            End If
        End If
        If txtTEHours.Text.Trim = "" Then
            txtTEHours.Text = txtaHours.Text
        End If

        ' The dot is replaced by a comma for the FINLAND setting before any CDbl call below reads
        ' the hours.
        If HttpContext.Current.Session("cultureSetting") IsNot Nothing Then
            If HttpContext.Current.Session("cultureSetting").ToString().ToUpper() = "FINLAND" Then
                txtTEHours.Text = txtTEHours.Text.Replace(".", ",")
                txtaHours.Text = txtaHours.Text.Replace(".", ",")
            End If
        End If

        ' When AllowNegTE is False, a negative value in either hours box stops the save.
        If Session("AllowNegTE") = False And (CDbl(txtaHours.Text.Trim) < 0 Or CDbl(txtTEHours.Text.Trim) < 0) Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','Negative Time Entry is not allowed.'); </script>")

            Return False
        End If

        If txtaHours.Text = "" Then
            txtaHours.Text = txtTEHours.Text
        End If
        If txtTEHours.Text = "" Then
            txtTEHours.Text = txtaHours.Text
        End If

        Dim strEmpID As String = String.Empty
        Dim strProjectID As String = String.Empty
        Dim vActivityID As String = txtActivity.Text
        ' The four default activity IDs are reloaded from settings on every save and cached in the
        ' session, with GEN:VAC, GEN:SICK, GEN:HOL and GEN:COMP as defaults.
        Session("gs_DefaultGENVAC") = gf_GetSettings(Session("cnGlobal"), "ACTIVITY_VAC", "GEN:VAC", False, "", False)
        Session("gs_DefaultGENSICK") = gf_GetSettings(Session("cnGlobal"), "ACTIVITY_SICK", "GEN:SICK", False, "", False)
        Session("gs_DefaultGENHOL") = gf_GetSettings(Session("cnGlobal"), "ACTIVITY_HOL", "GEN:HOL", False, "", False)
        Session("gs_DefaultGENCOMP") = gf_GetSettings(Session("cnGlobal"), "ACTIVITY_COMP", "GEN:COMP", False, "", False)
        ' The overtime-rate exemption survives only if the activity is one of the four defaults
        ' and the session flag is already True. Otherwise both the field and the session flag
        ' become False, so later saves in this session also start from False.
        If (vActivityID = Session("gs_DefaultGENVAC") Or vActivityID = Session("gs_DefaultGENSICK") _
                Or vActivityID = Session("gs_DefaultGENHOL") Or vActivityID = Session("gs_DefaultGENCOMP")) And Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = True Then
            Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = True
            IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = True
        Else
            IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False
            Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = False
        End If
        ' Ticking overtime turns the exemption off for this save only; the session flag is left
        ' unchanged.
        If chkOT.Checked Then
            IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False
        End If

        ' A JET provider selects the Access database type; any other provider value uses SQL.
        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            gc_TimeEntry = New TimeEntry(Session("cnGlobal"), BQWS_DataBaseType.MSAccess)
        Else
            gc_TimeEntry = New TimeEntry(Session("cnGlobal"), BQWS_DataBaseType.SQL)
        End If

        gc_TimeEntry.AllowOverTime = Session("gi_TEAllow_OT")
        gc_TimeEntry.EvaluateTEBillableOnly = fb_EvaluateTEBillableOnly
        gc_TimeEntry.EvaluateApplyToBHoursOnly = fb_ApplyToBHoursOnly

        ' Later code reads Rows(0) of the activity and project tables, so both IDs are expected to
        ' match an existing row.
        gc_TimeEntry.ActivityTable = gf_GetDataTable(Session("cnGlobal"), "SELECT * FROM Activity WHERE ActivityID='" & Replace(txtActivity.Text, "'", "''") & "'", 0, 10, 10, False)
        ' In view-by indexes 0 and 2, the first box holds the employee or vendor ID and the second
        ' box holds the project. Index 1 swaps the two boxes.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            'Employee View - So
            gc_TimeEntry.EmployeeTable = gf_GetDataTable(Session("cnGlobal"), "SELECT * FROM Employee WHERE EmployeeID='" & Replace(txtEmpProj.Text, "'", "''") & "'", 0, 10, 10, False)
            gc_TimeEntry.ProjectTable = gf_GetDataTable(Session("cnGlobal"), "SELECT * FROM Project WHERE ProjectID='" & Replace(txtEmpProj2.Text, "'", "''") & "'", 0, 10, 10, False)
            strEmpID = txtEmpProj.Text.Trim
            strProjectID = txtEmpProj2.Text.Trim
        Else
            gc_TimeEntry.EmployeeTable = gf_GetDataTable(Session("cnGlobal"), "SELECT * FROM Employee WHERE EmployeeID='" & Replace(txtEmpProj2.Text, "'", "''") & "'", 0, 10, 10, False)
            gc_TimeEntry.ProjectTable = gf_GetDataTable(Session("cnGlobal"), "SELECT * FROM Project WHERE ProjectID='" & Replace(txtEmpProj.Text, "'", "''") & "'", 0, 10, 10, False)
            strEmpID = txtEmpProj2.Text.Trim
            strProjectID = txtEmpProj.Text.Trim
        End If
        gc_TimeEntry.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = IGNORE_OTRatesFor_COMP_VAC_SICK_HOL


        Dim intTEMemoRequired As Integer
        ' Compute takes MAX over the project rows. Appending "" turns a DBNull result into "", and
        ' Val("") gives 0, so a missing flag means the memo is not required.
        intTEMemoRequired = Val(gc_TimeEntry.ProjectTable.Compute("MAX(TEMemoRequired)", "ProjectID='" & Replace(strProjectID, "'", "''") & "'") & "")
        If intTEMemoRequired Then
            If txtTEMemo.Text.Trim = "" Then

                ' A required but empty memo is filled from the activity's AC_Memo, converted from
                ' RTF. If that is empty, a quick add uses the current date and time, and the full
                ' form refuses the save.
                If gc_TimeEntry.ActivityTable.Rows(0)("AC_Memo") & "" <> "" Then
                    txtTEMemo.Text = CRTF2Text(gc_TimeEntry.ActivityTable.Rows(0)("AC_Memo").ToString)
                Else
                    If pIsQuickAdd = True Then
                        If txtTEMemo.Text = "" Then
                            txtTEMemo.Text = DateTime.Now.ToString()

                        End If

                    Else
                        Alert.Show("Memo is a required field.", "", False, "", Me.Page.Title)

                        Return False
                    End If

                End If

            End If
        End If

        ' The budget-membership check runs only in employee or vendor view.
        If cmbViewBy.SelectedIndex = "0" Or cmbViewBy.SelectedIndex = "2" Then
            Dim vBudgetID As String = gc_TimeEntry.ProjectTable.Rows(0)("BudgetID") & ""
            Dim vUse_EmpfromBudget As Int16 = gc_TimeEntry.ProjectTable.Rows(0)("Use_EmpfromBudgetOnly") & ""
            ' The Int16 value is compared with True, which VB converts to -1, so only a stored -1
            ' turns on the check. A project without a BudgetID is never checked.
            If vUse_EmpfromBudget = True And vBudgetID <> "" Then

                Dim SQLString As String = "SELECT EmployeeID FROM BudgetActivity WHERE "
                SQLString = SQLString & "BudgetID = '" & Replace(vBudgetID, "'", "''") & "' AND "
                SQLString = SQLString & "EmployeeID = '" & Replace(gc_TimeEntry.EmployeeID, "'", "''") & "';"
                Dim myReader As IDataReader = Nothing

                Try
                    myReader = gf_ExecuteReader(SQLString, Session("cnGlobal"))
                    ' The employee passes if listed directly on the budget. Otherwise the second
                    ' query accepts them through membership of an employee group (EGID) assigned
                    ' to the budget. Failing both ends the save, and the Finally block still
                    ' closes the reader.
                    If myReader.Read() Then
                        gp_CloseReader(myReader)
                    Else
                        gp_CloseReader(myReader)
                        SQLString = "SELECT EmployeeGroupDetail.EmployeeID FROM BudgetActivity INNER JOIN EmployeeGroupDetail "
                        SQLString = SQLString & "ON BudgetActivity.EGID = EmployeeGroupDetail.EGID WHERE "
                        SQLString = SQLString & "((BudgetActivity.BudgetID = '" & Replace(vBudgetID, "'", "''") & "') AND (EmployeeGroupDetail.EmployeeID = '" & Replace(gc_TimeEntry.EmployeeID, "'", "''") & "'));"
                        myReader = gf_ExecuteReader(SQLString, Session("cnGlobal"))
                        If myReader.Read() Then
                            'Nothing
                        Else

                            Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "BudgetMessage", "<script language=Javascript>" & " BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & "You are not allowed to record time against this " & Session("gs_Project_CusLabels_0") & ". REASON: The " & Session("gs_Project_CusLabels_0") & " has a " & Session("Budget_CustomLabel") & " associated to it. Also, the " & Session("gs_Project_CusLabels_0") & " settings have been restricted to time entry to those " & Session("gs_Employee_CusLabels_0") & " who are listed in the budget. Your " & Session("gs_Employee_CusLabels_0") & " id is not a part of that budget and therfore is restricted." & "') </script>")
                            Return False
                        End If
                        gp_CloseReader(myReader)
                    End If
                Catch ex As Exception
                Finally
                    gp_CloseReader(myReader)
                End Try
            End If
        End If


        ' Descriptions are kept only when editing is permitted and are cut to 100 characters; a
        ' 130-character text keeps its first 100. Without the permission, Description is not set
        ' here.
        If Session("gi_TEAllowDescriptionEdit") = True Then
            If txtTEDescription.Text <> String.Empty Then
                If txtTEDescription.Text.Length > 100 Then
                    txtTEDescription.Text = txtTEDescription.Text.Substring(0, 100)
                End If

            End If
            gc_TimeEntry.Description = txtTEDescription.Text
        End If
        gc_TimeEntry.GeneralTimeEntry = New GeneralTimeEntry(Session("cnGlobal"))
        gc_TimeEntry.GetCorrectRates = New RatesForTimeEntry(Session("cnGlobal"))

        gc_TimeEntry.IsOverTime = chkOT.Checked
        gc_TimeEntry.ExtraWork = chkXtra.Checked
        ' When the billable box is disabled, billability starts from the activity's
        ' ActivityBillable value. A non-empty control flag then overrides it: the employee control
        ' is read when the skip flag is False, and the project control only when the skip flag is
        ' set and ProjectControlOff is not "-1".
        If chkBillable.Enabled = False Then
            Dim vcontrolBillable As String = ""
            If gc_TimeEntry.ActivityTable IsNot Nothing Then
                gc_TimeEntry.Billable = gc_TimeEntry.ActivityTable.Rows(0)("ActivityBillable")
            End If
            Dim vControlType As String = gc_TimeEntry.ProjectTable.Select("ProjectID='" & Replace(strProjectID, "'", "''") & "'")(0)("ProjectControlOff") & ""

            If Session("giTE_SkipEmployeeControl") = False Then 'If this variable is true then no need to check for employee controls while deciding billability.
                vcontrolBillable = gf_GetControlBillableFlag("EMPLOYEECONTROL", strEmpID, vActivityID, 2)
            ElseIf vControlType <> "-1" Then
                vcontrolBillable = gf_GetControlBillableFlag("PROJECTCONTROL", strProjectID, vActivityID, 2)
            End If
            If vcontrolBillable <> "" Then
                gc_TimeEntry.Billable = vcontrolBillable

            End If
        Else
            gc_TimeEntry.Billable = chkBillable.Checked
        End If

        ' On the full form, a filled tax box is used and a hidden box gives 0. A visible empty box
        ' passes the fixed value 1234567890. Only this path sets UpdateTaxes.
        If pIsQuickAdd = False Then
            gc_TimeEntry.UpdateTaxes = True 'If called from frmTimeCard then only we need to reset Taxes
            If txtTETax1.Text <> "" Then
                gc_TimeEntry.Tax1 = txtTETax1.Text
            ElseIf txtTETax1.Visible = False Then
                gc_TimeEntry.Tax1 = 0
            Else
                gc_TimeEntry.Tax1 = 1234567890
            End If

            If txtTETax2.Text <> "" Then
                gc_TimeEntry.Tax2 = txtTETax2.Text
            ElseIf txtTETax2.Visible = False Then
                gc_TimeEntry.Tax2 = 0
            Else
                gc_TimeEntry.Tax2 = 1234567890
            End If

            If txtTETax3.Text <> "" Then
                gc_TimeEntry.Tax3 = txtTETax3.Text
            ElseIf txtTETax3.Visible = False Then
                gc_TimeEntry.Tax3 = 0
            Else
                gc_TimeEntry.Tax3 = 1234567890
            End If

        Else
            ' Quick add takes the three tax rates from the activity row, and DBNull becomes 0.
            If Not IsDBNull(gc_TimeEntry.ActivityTable.Rows(0)("Tax1_Rate")) Then
                gc_TimeEntry.Tax1 = gc_TimeEntry.ActivityTable.Rows(0)("Tax1_Rate") 'this will be 0 if never set at time of creation
            Else
                gc_TimeEntry.Tax1 = 0
            End If

            If Not IsDBNull(gc_TimeEntry.ActivityTable.Rows(0)("Tax2_Rate")) Then
                gc_TimeEntry.Tax2 = gc_TimeEntry.ActivityTable.Rows(0)("Tax2_Rate") 'this will be 0 if never set at time of creation
            Else
                gc_TimeEntry.Tax2 = 0
            End If

            If Not IsDBNull(gc_TimeEntry.ActivityTable.Rows(0)("Tax3_Rate")) Then
                gc_TimeEntry.Tax3 = gc_TimeEntry.ActivityTable.Rows(0)("Tax3_Rate") 'this will be 0 if never set at time of creation
            Else
                gc_TimeEntry.Tax3 = 0
            End If

        End If

        ' The time increment defaults to "15" when the session has none.
        gc_TimeEntry.SSTimeIncr = IIf(Session("SSTimeIncr") Is Nothing, "15", Session("SSTimeIncr"))


        ' Start and stop times are built from today's date plus the dropdown text, not from the
        ' entry date. For example, "09:00" becomes today at 09:00.
        If ddStartTime.Visible = True Then
            'Conditionally set Start And Stop Times if they are visible.
            If ddStartTime.SelectedItem.Text <> "" Then
                gc_TimeEntry.StartTime = CDate((Now.ToShortDateString & " " & ddStartTime.SelectedItem.Text).ToString)
            Else
                gc_TimeEntry.StartTime = Nothing

            End If
            If ddStopTime.SelectedItem.Text <> "" Then

                gc_TimeEntry.StopTime = CDate((Now.ToShortDateString & " " & ddStopTime.SelectedItem.Text).ToString)
            Else
                gc_TimeEntry.StopTime = Nothing
            End If

            ' When this setting is on and the entry has positive hours and a start time, the stop
            ' time is recomputed from them. A start of 09:00 with 2.5 hours gives 11:30, replacing
            ' the chosen stop time.
            If gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_START_STOP_B_HOURS_ONLY", "-1", False, "", False) Then
                Dim TimeHoursDiff = CDbl(txtTEHours.Text)
                If TimeHoursDiff > 0 Then
                    If gc_TimeEntry.StartTime <> Nothing Then
                        gc_TimeEntry.StopTime = gc_TimeEntry.StartTime.AddHours(TimeHoursDiff)
                    End If
                End If
            End If
        Else
            gc_TimeEntry.StartTime = Nothing
            gc_TimeEntry.StopTime = Nothing
        End If

        ' Empty rate boxes leave BillRate and CostRate unset, so TimeEntry supplies its own
        ' values.
        If txtTEBillRate.Text <> "" Then
            gc_TimeEntry.BillRate = CDbl(txtTEBillRate.Text)
        End If

        If txtTECostRate.Text <> "" Then
            gc_TimeEntry.CostRate = CDbl(txtTECostRate.Text)
        End If

        ' After the defaulting above, both hours boxes are already non-empty, so the Else branches
        ' act only as a fallback.
        If txtaHours.Text <> "" Then
            gc_TimeEntry.aHours = CDbl(txtaHours.Text)
        Else
            gc_TimeEntry.aHours = CDbl(txtTEHours.Text)
        End If
        If txtTEHours.Text <> "" Then
            gc_TimeEntry.TEHours = CDbl(txtTEHours.Text)
        Else
            gc_TimeEntry.TEHours = CDbl(txtaHours.Text)
        End If

        If chkFlag1.Checked = True Then
            gc_TimeEntry.Flag1 = True
        Else
            gc_TimeEntry.Flag1 = False


        End If

        If chkFlag2.Checked = True Then
            gc_TimeEntry.Flag2 = True
        Else
            gc_TimeEntry.Flag2 = False
        End If

        If chkFlag3.Checked = True Then
            gc_TimeEntry.Flag3 = True
        Else
            gc_TimeEntry.Flag3 = False
        End If

        ' A missing minimum increment is set to "0.25" and stored back into the session, then
        ' converted from US number format before the Decimal cast.
        If Session("MinTimeIncrement") = "" Then Session("MinTimeIncrement") = "0.25"
        gc_TimeEntry.MinimumTimeIncrement = CType(gf_ConvertUSNumToGlobalDecimal(Session("MinTimeIncrement")), Decimal)

        gc_TimeEntry.IsApproved = chkApproved.Checked

        ' ApprovedBy is always the current user in upper case, even when the approved box is
        ' unticked.
        gc_TimeEntry.ApprovedBy = UCase(Session("gs_UserID"))

        ' The date text is wrapped in # before CDate, so the same vDateField checked above becomes
        ' TEDate.
        gc_TimeEntry.TEDate = CDate("#" & vDateField & "#")

        gc_TimeEntry.FirstDayOfWeek = Session("FirstDayOfWeek")

        gc_TimeEntry.Memo = txtTEMemo.Text
        If chkMemoOnJournal.Checked = False Then
            gc_TimeEntry.ShowMemoOnJournal = False
        Else
            gc_TimeEntry.ShowMemoOnJournal = True
        End If

        If chkMemoOnInvoice.Checked = False Then
            gc_TimeEntry.ShowMemoOnInvoice = False
        Else
            gc_TimeEntry.ShowMemoOnInvoice = True
        End If

        ' Ticking submit gives ApprovalStatus 1; otherwise the status is 0.
        If chkSubmit.Checked Then
            gc_TimeEntry.ApprovalStatus = 1
        Else
            gc_TimeEntry.ApprovalStatus = 0
        End If

        If Session("HasCustomField1") = "True" Then
            gc_TimeEntry.TEOther1 = txtTEOther1.Text
        End If

        ' Quick add copies Other1 to Other6 from the activity row, turning DBNull into "". The
        ' full form takes them from the text boxes.
        If pIsQuickAdd = True Then

            gc_TimeEntry.Other1 = gc_TimeEntry.ActivityTable.Rows(0)("Other1") & ""
            gc_TimeEntry.Other2 = gc_TimeEntry.ActivityTable.Rows(0)("Other2") & ""
            gc_TimeEntry.Other3 = gc_TimeEntry.ActivityTable.Rows(0)("Other3") & ""
            gc_TimeEntry.Other4 = gc_TimeEntry.ActivityTable.Rows(0)("Other4") & ""
            gc_TimeEntry.Other5 = gc_TimeEntry.ActivityTable.Rows(0)("Other5") & ""
            gc_TimeEntry.Other6 = gc_TimeEntry.ActivityTable.Rows(0)("Other6") & ""
        Else
            gc_TimeEntry.Other1 = txtOther1.Text
            gc_TimeEntry.Other2 = txtOther2.Text
            gc_TimeEntry.Other3 = txtOther3.Text
            gc_TimeEntry.Other4 = txtOther4.Text
            gc_TimeEntry.Other5 = txtOther5.Text
            gc_TimeEntry.Other6 = txtOther6.Text
        End If


        gc_TimeEntry.TEClassification = txtClassification.Text
        ' A project-level account always wins. Otherwise the visible box only decides whether the
        ' account is blank, and the ID itself comes from the hidden field. The expense account
        ' follows the same order.
        If gc_TimeEntry.ProjectTable.Rows(0)("IncomeAccountID") & "" <> "" Then
            gc_TimeEntry.TEIncomeAccountID = gc_TimeEntry.ProjectTable.Rows(0)("IncomeAccountID") & ""
        ElseIf String.IsNullOrWhiteSpace(txtIncomeAccount.Text) Then
            gc_TimeEntry.TEIncomeAccountID = ""
        Else
            gc_TimeEntry.TEIncomeAccountID = hdnIncomeAccountID.Value
        End If

        If gc_TimeEntry.ProjectTable.Rows(0)("ExpenseAccountID") & "" <> "" Then
            gc_TimeEntry.TEExpenseAccountID = gc_TimeEntry.ProjectTable.Rows(0)("ExpenseAccountID") & ""
        ElseIf String.IsNullOrWhiteSpace(txtExpenseAccount.Text) Then
            gc_TimeEntry.TEExpenseAccountID = ""
        Else
            gc_TimeEntry.TEExpenseAccountID = hdnExpenseAccountID.Value
        End If

        ' The class is cleared when either the hidden ID or the visible text is blank.
        If String.IsNullOrWhiteSpace(hdnClassID.Value.Trim()) OrElse txtClass.Text = String.Empty Then
            gc_TimeEntry.ClassID = String.Empty
        Else
            gc_TimeEntry.ClassID = hdnClassID.Value.Trim()
        End If

        Dim isTESaved As Boolean
        Dim TEStatus As String = ""
        isTESaved = gc_TimeEntry.InsertTimeEntry("")
        ' A failed insert reports ErrorMessage, falling back to ReturnMessage; a successful insert
        ' reports ReturnMessage.
        If isTESaved = False Then
            If gc_TimeEntry.ErrorMessage <> "" Then
                TEStatus = gc_TimeEntry.ErrorMessage
            Else
                TEStatus = gc_TimeEntry.ReturnMessage
            End If
        Else
            TEStatus = gc_TimeEntry.ReturnMessage
        End If

        ' The success text is matched case-insensitively. With the alerts flag at -1, success is
        ' only written to window.status. Any other message gets a modal alert with the text
        ' JavaScript-encoded. Success without the flag uses gf_DisplayUpdateAddMessage. In the
        ' first two cases, a blank memo box is refilled from the saved memo.
        If TEStatus.ToUpper = "DATA SAVED SUCCESSFULLY." And Session("TurnOffSaveUpdateMsgAlerts") = -1 Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript>window.status='" & TEStatus & "' </script>")
            If txtTEMemo.Text = "" Then
                txtTEMemo.Text = CRTF2Text(gc_TimeEntry.Memo & "")
            End If
        ElseIf TEStatus.Trim.ToUpper <> "DATA SAVED SUCCESSFULLY." Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','" & HttpUtility.JavaScriptStringEncode(TEStatus) & "') </script>")
            If txtTEMemo.Text = "" Then
                txtTEMemo.Text = CRTF2Text(gc_TimeEntry.Memo & "")

            End If

        Else
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & TEStatus & "','MID'); </script>")
        End If

        ' The result follows the insert result alone, whichever message was shown.
        Return isTESaved
    End Function

End Class
