' Collects every control on the global settings page and saves each one as a named setting through
' gf_WriteSettings, using the OleDb connection kept in Session("cnGlobal"). Some values are also
' copied into session state, page properties or shared globals, so the current user sees them
' without reloading settings. Checkboxes become flag strings, while text boxes and drop-downs are
' stored as typed or after light normalising. A few sections run direct SQL against EMPLOYEE and
' AccountMapping, or rewrite the culture in web.config. Keys are written one at a time in page
' order, and the numbered-series checks can leave the method early, so earlier keys stay saved
' while later ones, the success message and the event log entry are skipped.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.Configuration
Imports BQTM_Enterprise
Imports BQTM_Enterprise.clsTimeEntries

Partial Public Class GlobalSettings
    Inherits BasePage
#Region "Saving/Editing Time and Expense data"

    ''' <summary>
    ''' No transaction wraps these writes: each gf_WriteSettings call stands alone, so an exception
    ''' or an Exit Sub part-way leaves the earlier keys already changed. Flag values follow a
    ''' convention fixed per key, and any code reading a key must use the same form. Most keys use
    ''' "-1"/"0", some use "1"/"0", and FRMBILLREV_BILLINGTHROUGH and the single-file attachment
    ''' flag hold "True"/"False".
    ''' </summary>
    Private Sub fp_SaveSettings()
        ' Counts the ticked weekdays, so after the seven checks below it holds a value from 0 to
        ' 7.
        Dim lintStartDay As Integer
        ' Scratch text reused for several sections in turn: the date limits, the time increment
        ' and the fiscal-year dates.
        Dim lstrValue As String
        ' The site's root configuration, opened only when the chosen display culture differs from
        ' the running one.
        Dim lstrCulture As System.Configuration.Configuration
        ' The system.web/globalization section of that configuration, whose Culture property is
        ' rewritten.
        Dim loTimeConfig As GlobalizationSection

        'CheckBoxers------------->>
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_SUN", IIf(Me.chkDaysOfWeek.Items.Item(0).Selected = True, "1", "0"), False, "", False)
        ' Items 0 to 6 of chkDaysOfWeek are read as Sunday to Saturday, so reordering that list
        ' changes which key and which property each box feeds.
        lintStartDay = 0
        ' For each day the GENERAL_CHK_ key is written as "1"/"0" and the matching page property
        ' is set, so the in-memory working-day flags agree with what was stored.
        If Me.chkDaysOfWeek.Items.Item(0).Selected = True Then
            lintStartDay += 1
            SunAsWorkingDay = True
        Else
            SunAsWorkingDay = False
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_MON", IIf(Me.chkDaysOfWeek.Items.Item(1).Selected = True, "1", "0"), False, "", False)
        If Me.chkDaysOfWeek.Items.Item(1).Selected = True Then
            lintStartDay += 1
            MonAsWorkingDay = True
        Else
            MonAsWorkingDay = False
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_TUE", IIf(Me.chkDaysOfWeek.Items.Item(2).Selected = True, "1", "0"), False, "", False)
        If Me.chkDaysOfWeek.Items.Item(2).Selected = True Then
            lintStartDay += 1
            TueAsWorkingDay = True
        Else
            TueAsWorkingDay = False
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_WED", IIf(Me.chkDaysOfWeek.Items.Item(3).Selected = True, "1", "0"), False, "", False)
        If Me.chkDaysOfWeek.Items.Item(3).Selected = True Then
            lintStartDay += 1
            WedAsWorkingDay = True
        Else
            WedAsWorkingDay = False
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_THU", IIf(Me.chkDaysOfWeek.Items.Item(4).Selected = True, "1", "0"), False, "", False)
        If Me.chkDaysOfWeek.Items.Item(4).Selected = True Then
            lintStartDay += 1
            ThuAsWorkingDay = True
        Else
            ThuAsWorkingDay = False
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_FRI", IIf(Me.chkDaysOfWeek.Items.Item(5).Selected = True, "1", "0"), False, "", False)
        If Me.chkDaysOfWeek.Items.Item(5).Selected = True Then
            lintStartDay += 1
            FriAsWorkingDay = True
        Else
            FriAsWorkingDay = False
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CHK_SAT", IIf(Me.chkDaysOfWeek.Items.Item(6).Selected = True, "1", "0"), False, "", False)
        If Me.chkDaysOfWeek.Items.Item(6).Selected = True Then
            lintStartDay += 1
            SatAsWorkingDay = True
        Else
            SatAsWorkingDay = False
        End If
        ' Example: ticking Monday to Friday gives 5. Ticking nothing gives 0, and that 0 is
        ' assigned without any lower bound.
        NumberOfWorkingDays = lintStartDay
        'CheckBoxers<<------------------

        'GridSettings----->>
        If Me.ichkAllowNegTE.Checked = True Then
            ' The negative-entry, totals and A/B hour flags are written and also copied into
            ' session as Booleans, so later pages in this session read the new value directly.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_NEGATIVE_ENTRY", "-1", False, "", False)
            Session("AllowNegTE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_NEGATIVE_ENTRY", "0", False, "", False)
            Session("AllowNegTE") = False

        End If

        ' Same pattern as above: "-1" or "0" goes to the store, and True or False goes to
        ' Session("DoNotShowTotalsSys").
        If Me.ichkDoNotShowTotals.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOW_TOTALS_SYS", "-1", False, "", False)
            Session("DoNotShowTotalsSys") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOW_TOTALS_SYS", "0", False, "", False)
            Session("DoNotShowTotalsSys") = False
        End If

        ' Same pattern again, with "-1" or "0" stored under SHOW_A_HRS and a Boolean copy kept in
        ' session.
        If Me.ichkShowAHrs.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOW_A_HRS", "-1", False, "", False)
            Session("ShowAHrs") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOW_A_HRS", "0", False, "", False)
            Session("ShowAHrs") = False
        End If
        ' Same pattern again, with "-1" or "0" stored under SHOW_B_HRS and a Boolean copy kept in
        ' session.
        If Me.ichkShowBHrs.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOW_B_HRS", "-1", False, "", False)
            Session("ShowBHrs") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOW_B_HRS", "0", False, "", False)
            Session("ShowBHrs") = False
        End If

        '''''''' Date Settings for Employee

        lstrValue = itxtDateEntOlder.Text

        lstrValue = itxtDateEntOlder.Text
        ' The date-limit boxes are written only when they are not empty. Clearing a box keeps the
        ' stored limit and its session copy instead of erasing them. The text is stored as typed,
        ' with no numeric check.
        If Not lstrValue = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TEDATELIMIT", lstrValue, False, "", False)
            Session("DATE_ENT_OLDER") = lstrValue
        End If

        ' This zero-hour flag is only stored; no session copy is refreshed, unlike the flags
        ' above.
        If chkAllowZeroHrTE.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "0", False, "", False)
        End If

        lstrValue = itxtDateEntGreater.Text
        ' The forward time-entry limit follows the same empty-means-keep rule as the backward one.
        If Not lstrValue = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TEDATELIMITFORWARD", lstrValue, False, "", False)
            Session("DATE_ENT_GREATER") = lstrValue
        End If

        'Expense Log
        lstrValue = itxtDateEntOlderexp.Text
        ' Expense-log limits follow the same rule: an empty box leaves FRMEXPLOG_ELDATELIMIT and
        ' its session copy unchanged.
        If Not lstrValue = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_ELDATELIMIT", lstrValue, False, "", False)
            Session("DATE_ENT_OLDER_EXP") = lstrValue
        End If
        'End of Expense Log

        lstrValue = itxtDateEntGreaterexp.Text
        ' Same empty-means-keep rule for the forward expense-log limit.
        If Not lstrValue = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_ELDATELIMITFORWARD", lstrValue, False, "", False)
            Session("DATE_ENT_GREATER_EXP") = lstrValue
        End If

        ' From here on, many flags are stored only. Pages that already cached them in session keep
        ' the old value until they read settings again.
        If Me.chkCompareAmountSpentWithBudget.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_COMPAREAMOUNTSPENTWITHBUDGET", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_COMPAREAMOUNTSPENTWITHBUDGET", "0", False, "", False)
        End If

        'DATES------<<

        If Me.chkTEMemoRequired.Checked = True Then
            ' Memo-required and auto-approve flags for time entries and expense logs all use
            ' "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "0", False, "", False)
        End If

        If Me.chkAutoApproveTEEmp.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEMP_AUTO_APPROVE_TE_EMP", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEMP_AUTO_APPROVE_TE_EMP", "0", False, "", False)
        End If

        ' FRMTIMECARD_IGNORE_OT is stored as "-1" when checked and "0" otherwise.
        If Me.chkIgnoreOT.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_IGNORE_OT", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_IGNORE_OT", "0", False, "", False)
        End If

        If Me.chkAutoApproveELEmp.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEMP_AUTO_APPROVE_EL_EMP", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEMP_AUTO_APPROVE_EL_EMP", "0", False, "", False)
        End If

        If Me.chkELMemoRequired.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "0", False, "", False)
        End If

        'Expense Log
        If chkELShowPurchaseTax.Checked = True Then
            ' The purchase-tax and foreign-amount display flags for the expense log use "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_SHOWPURCHASETAX", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_SHOWPURCHASETAX", "0", False, "", False)
        End If

        If chkShowELForeignAmt.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_SHOWFOREIGNCOST", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_SHOWFOREIGNCOST", "0", False, "", False)
        End If
        'Expense Log End

        If Me.chkPromptSubmitTEEntries.Checked = True Then
            ' The prompt-to-submit and extra-time flags for the timecard use "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "0", False, "", False)
        End If

        If Me.chkShowXtra.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_SHOW_XTRA", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_SHOW_XTRA", "0", False, "", False)
        End If

        'BillRev

        If Me.chkAddjointInvToParentProj.Checked = True Then
            ' This key uses "1"/"0" rather than "-1"/"0", so readers of
            ' FRMBILLREV_ADDJOINTINV_TOPARENTPROJ must test for "1".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_ADDJOINTINV_TOPARENTPROJ", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_ADDJOINTINV_TOPARENTPROJ", "0", False, "", False)
        End If

        'Hide New No Charge Time Related Work----->
        If Me.chkHNBTEI.Checked = True Then
            ' Both no-charge hiding keys and the country-in-address key below also use "1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_HIDE_NO_CHARGE_TIMEENTRIES", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_HIDE_NO_CHARGE_TIMEENTRIES", "0", False, "", False)
        End If

        If Me.chkHNBEEI.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_HIDE_NO_CHARGE_EXPENTRIES", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_HIDE_NO_CHARGE_EXPENTRIES", "0", False, "", False)
        End If
        '<-----Hide New No Charge Time Related Work

        'Show Country in Client Address
        If Me.chkShowCountryInClientAddress.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_SHOW_COUNTRY_IN_CLIENT_ADDRESS", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_SHOW_COUNTRY_IN_CLIENT_ADDRESS", "0", False, "", False)
        End If
        'End Country in Client Address


        If Me.txtMinTIncVal.Text.Contains(":") = True Then
            ' Text containing a colon is read as hours:minutes and turned into a decimal by
            ' gf_ConvertTimeInToDecimal. Text without a colon is stored unchanged, so "0.5" and
            ' "0:30" take different paths.
            lstrValue = gf_ConvertTimeInToDecimal(Me.txtMinTIncVal.Text.Trim, 8)
            ' The string result is compared with the number 0, so VB converts it numerically. A
            ' zero result falls back to a quarter hour: "0", the culture's decimal separator and
            ' "25" are joined ("0,25" with a comma separator), and the box is reset to 0:15 to
            ' match.
            If lstrValue = 0 Then
                lstrValue = "0" & gs_DecimalSeperator & "25"
                Me.txtMinTIncVal.Text = "0:15"
            End If
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TIMEINCR", lstrValue, False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TIMEINCR", Me.txtMinTIncVal.Text, False, "", False)
        End If

        '''''''''Start Stop''''''''

        If Me.chkTEAuto.Checked = True Then
            ' The auto-post flags for time entries and expense logs use "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_AUTOPOST", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_AUTOPOST", "0", False, "", False)
        End If

        If Me.chkAppExpLog.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False)
        End If

        If Me.chkTnEentryEval.Checked = True Then
            ' FRMTIMECARD_SKIP_EVAL is stored as "-1" when chkTnEentryEval is ticked and "0"
            ' otherwise.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False)
        End If

        If Me.chkAllowTEAfterPSD.Checked = True Then
            ' This key uses "1"/"0", unlike its neighbours.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", False, "", False)
        End If

        If Me.chkShowMemoOnJournal.Checked = True Then
            ' The memo-on-journal and memo-on-invoice flags use "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARDMEMO_MEMOONJOURNAL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False)
        End If

        If Me.chkShowMemoOnInvoice.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARDMEMO_MEMOONINVOICES", "0", False, "", False)
        End If

        If Me.chkEvalTEBillableHrs.Checked = True Then
            ' The billable-hours evaluation flag uses "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_EVALTEBILLABLEHRSONLY", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_EVALTEBILLABLEHRSONLY", "0", False, "", False)
        End If

        If Me.chkBHrsOnly.Checked = True Then
            ' The B-hours-only flag uses "1"/"0", while the start/stop variant just below uses
            ' "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_B_HOURS_ONLY", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_B_HOURS_ONLY", "0", False, "", False)
        End If

        If Me.chkStartStopBHrs.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_START_STOP_B_HOURS_ONLY", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_START_STOP_B_HOURS_ONLY", "0", False, "", False)
        End If

        'Start/stop time increment
        If Val(Me.txtSSTimeIncr.Text) = 0 Then
            ' Val reads leading digits and always uses a period as the decimal point. Empty text,
            ' letters and "0" all give zero and are replaced by 1, while "2.5" is kept. The text
            ' is then passed through gf_ConvertUSNumToGlobalDecimal before it is stored.
            Me.txtSSTimeIncr.Text = 1
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_SSTIMEINCR", gf_ConvertUSNumToGlobalDecimal(Me.txtSSTimeIncr.Text), False, "", False)

        '''''''''End Start Stop''''''''

        'Time Entry
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_PTO_REQUEST_PROJECT", Me.txtPTOProj.Text.Trim, False, "", False)

        'TimeEntry
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_VAC", Me.ddVacationTime.SelectedValue, False, "", False)
        ' The sick, holiday and compensatory activity codes are stored straight from the selected
        ' values of their drop-downs.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_SICK", Me.ddSickTime.SelectedValue, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_HOL", Me.ddHolidayTime.SelectedValue, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_COMP", Me.ddCompTime.SelectedValue, False, "", False)
        ' After the four activity keys are written, each is read back from the settings store into
        ' session, with its GEN: code passed as the third argument. Session then holds what the
        ' store returns, not simply the drop-down value.
        HttpContext.Current.Session.Item("gs_DefaultGENVAC") = gf_GetSettings(CType(HttpContext.Current.Session.Item("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_VAC", "GEN:VAC", False, "", False)
        HttpContext.Current.Session.Item("gs_DefaultGENSICK") = gf_GetSettings(CType(HttpContext.Current.Session.Item("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_SICK", "GEN:SICK", False, "", False)
        HttpContext.Current.Session.Item("gs_DefaultGENHOL") = gf_GetSettings(CType(HttpContext.Current.Session.Item("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_HOL", "GEN:HOL", False, "", False)
        HttpContext.Current.Session.Item("gs_DefaultGENCOMP") = gf_GetSettings(CType(HttpContext.Current.Session.Item("cnGlobal"), Data.OleDb.OleDbConnection), "ACTIVITY_COMP", "GEN:COMP", False, "", False)


        ' Standard hours per week and per day are stored as trimmed text, with no numeric check.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEMP_STDWEEKHRS", Me.txtEmpStndHrsWeek.Text.Trim, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEMP_STDDAYHRS", Me.txtEmpStndHrsDay.Text.Trim, False, "", False)

        ' The three decimal-place choices are stored here and applied to globals and session at
        ' the end of the method, after everything else is written.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_DECIMAL_PLACES", Me.ddDecNo.SelectedValue, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_DECIMAL_PLACES_UNITS", Me.ddDecNoUnits.SelectedValue, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_DECIMAL_PLACES_RATE", Me.ddDecNoRate.SelectedValue, False, "", False)

        ' WEEK_WEEKBEGINDAY holds the selected value of ddDaysofWeek, not its display text.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "WEEK_WEEKBEGINDAY", Me.ddDaysofWeek.SelectedValue, False, "", False)

        ' The first day of the bi-weekly period is stored as the drop-down's selected value.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "BIWEEKLY_BIWEEKLYSTARTDAY", Me.ddFirstDayOfBiWeeklyPeriod.SelectedValue, False, "", False)

        ' The backup location is trimmed before it is stored.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MISC_BACKUPDIR_LOC", Trim(Me.txtBackupURL.Text), False, "", False)

        ' The three tax rates are stored as typed and untrimmed; an empty box passes an empty
        ' string.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_TAX1AMT", Me.txtRate1.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_TAX2AMT", Me.txtRate2.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_TAX3AMT", Me.txtRate3.Text, False, "", False)

        'Year Settings

        lstrValue = String.Empty
        ' The fiscal-year start is parsed by CDate under the current culture and split into day,
        ' month and year. It is then rebuilt through gf_ConvertDateToString and MakeUSDATE, so the
        ' stored form comes from MakeUSDATE and not from the typed text. Text that CDate cannot
        ' parse raises an exception that this method does not catch, which ends the save at this
        ' point.
        lstrValue = MakeUSDATE(gf_ConvertDateToString(CDate(txtYearFirstDay.Text).Day, CDate(txtYearFirstDay.Text).Month, CDate(txtYearFirstDay.Text).Year), False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "DATE_FYBEGIN", lstrValue, False, "", False)

        ' The fiscal-year end is handled the same way. Nothing checks that the end falls after the
        ' start.
        lstrValue = MakeUSDATE(gf_ConvertDateToString(CDate(txtYearLastDay.Text).Day, CDate(txtYearLastDay.Text).Month, CDate(txtYearLastDay.Text).Year), False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "DATE_FYEND", lstrValue, False, "", False)

        ' The interest rate and interest days are stored as typed.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "INTEREST_RATE", Me.txtInterestRate.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "INTEREST_DAYS", Me.txtIntrestDays.Text, False, "", False)


        ' This stores the visible text of the selected item, not its value, so renaming an item's
        ' text changes what gets saved.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_ELECTRONIC_INVOICE_CALC_METHOD", Me.ddCalculationMethod.SelectedItem.Text, False, "", False)

        ' GENERAL_SHOW_ELECTRONIC_REFERENCENO_ON_INVOICE is stored as "-1" when checked and "0"
        ' otherwise.
        If chkShowReferenceNoOnInvoices.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_SHOW_ELECTRONIC_REFERENCENO_ON_INVOICE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_SHOW_ELECTRONIC_REFERENCENO_ON_INVOICE", "0", False, "", False)
        End If

        ' GENERAL_CMPT is a "-1"/"0" flag taken from chkDCAACompliant.
        If chkDCAACompliant.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CMPT", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CMPT", "0", False, "", False)
        End If

        If chkPwdClosingDate.Checked = True Then
            ' The EMPLOYEE update below runs on every save made with this box ticked, not only
            ' when it is first turned on. Its IS NULL filter keeps it from touching rows that
            ' already have a stamp.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CLOSINGDATEPWD", "-1", False, "", False)
            ' Only employees whose LastModifiedOn is still NULL get the current time, so existing
            ' stamps are kept. Now is turned into ISO 8601 text with the invariant culture.
            gf_ExecuteQueryScalar("UPDATE EMPLOYEE SET LastModifiedOn='" & Now.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' WHERE LastModifiedOn IS NULL", Session("cnGlobal"))
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CLOSINGDATEPWD", "0", False, "", False)
        End If

        ' GENERAL_STRONG_PWD is stored as "-1" when checked and "0" otherwise.
        If chkForceStrongPassword.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_STRONG_PWD", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_STRONG_PWD", "0", False, "", False)
        End If

        ' The reset-days value is stored as typed, whether or not strong passwords are switched
        ' on.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_STRONG_PWD_DAYS", Me.txtResetDays.Text, False, "", False)

        'END Year Settings

        'Change the display culture at runtime
        If ddCulture.SelectedValue <> System.Globalization.CultureInfo.CurrentCulture.Name Then
            ' This block runs only when the selected culture name differs from
            ' CultureInfo.CurrentCulture.Name, the culture of the current request. Choosing the
            ' culture already in use writes nothing.
            Try
                ' Opens the application root ("~"). Saving changes web.config, and ASP.NET
                ' normally restarts the application when that file changes, so in-process sessions
                ' end after a successful save.
                lstrCulture = WebConfigurationManager.OpenWebConfiguration("~")
                loTimeConfig = lstrCulture.GetSection("system.web/globalization")
                If loTimeConfig IsNot Nothing Then
                    ' If a parent configuration has locked the section, nothing is changed and no
                    ' message is shown.
                    If Not loTimeConfig.SectionInformation.IsLocked Then
                        loTimeConfig.Culture = ddCulture.SelectedValue
                        lstrCulture.Save()
                    End If
                End If

            Catch ex As Exception
                ' Any failure, such as no write access to web.config, is logged and reported by an
                ' alert, and the rest of the settings are still saved. This alert uses the "Alert
                ' Message" key, so the success message registered later under the same type and
                ' key is not added to the page.
                gp_LogExceptionHandler(ex, False, "")
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                          "The display culture could not be saved." & "'); </script>")
            End Try
        End If

        '.......................................Min Billing Amt...........................................

        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_MINAMT", Me.txtMinBillAmt.Text.Trim, False, "", False)


        '.......................................Aging Period..................................

        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMREPORTS_AGING", Me.txtAgingPeriod.Text.Trim, False, "", False)
        '...........Last Purchase Order .............

        Try
            ' Purchase-order number validation. An exception inside this block is caught below,
            ' but each Exit Sub here ends the whole save.
            Dim lstrLastPurchaseOrder As String
            ' The box holds the whole number pattern, for example "PO-{0042}", where the digits
            ' inside the braces are the counter.
            lstrLastPurchaseOrder = (txtLastPurchaseOrderNo.Text.Trim)

            ' Missing braces are added only at the ends: "123" becomes "{123" and then "{123}",
            ' and the box shows the corrected text. "A}12" becomes "{A}12", which then fails the
            ' number check.
            If lstrLastPurchaseOrder.IndexOf("{") < 0 Then
                lstrLastPurchaseOrder = "{" & lstrLastPurchaseOrder
                txtLastPurchaseOrderNo.Text = lstrLastPurchaseOrder
            End If

            If lstrLastPurchaseOrder.IndexOf("}") < 0 Then
                lstrLastPurchaseOrder = lstrLastPurchaseOrder & "}"
                txtLastPurchaseOrderNo.Text = lstrLastPurchaseOrder
            End If

            If lstrLastPurchaseOrder.IndexOf("{") < 0 Then
                ' The alert is registered and Exit Sub stops the save, so every setting after this
                ' point keeps its old stored value.
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                            "Please enclose Purchase Order Number in curly brackets." & "'); </script>")

                Exit Sub

            ElseIf lstrLastPurchaseOrder.IndexOf("}", lstrLastPurchaseOrder.IndexOf("{") + 1) < 0 Then
                ' Reached when a closing brace exists only before the opening one, as in "12}{".
                ' Both characters are present, so nothing was added, but no "}" follows the "{".
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                           "Please enclose Purchase Order Number in curly brackets." & "'); </script>")

                Exit Sub
            End If

            ' For "PO-{0042}", "{" is at index 3 and the first "}" after it is at 8, so
            ' Substring(4, 8 - 3 - 1) gives "0042". Only the first brace pair is checked; anything
            ' after it is ignored.
            lstrLastPurchaseOrder = lstrLastPurchaseOrder.Substring((lstrLastPurchaseOrder.IndexOf("{") + 1), (lstrLastPurchaseOrder.IndexOf("}", lstrLastPurchaseOrder.IndexOf("{") + 1) - lstrLastPurchaseOrder.IndexOf("{") - 1))

            Try
                ' Int32.Parse checks the digits. Empty braces, letters, decimals or a value beyond
                ' the Int32 range raise an exception. Surrounding spaces and a leading sign are
                ' accepted.
                Int32.Parse(lstrLastPurchaseOrder)
            Catch objExcep As Exception
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                    "Invalid Purchase Order Number within curly brackets." & "'); </script>")


                Exit Sub
            End Try


            ' A negative value such as "{-5}" passes the parse but is rejected here. Zero is
            ' allowed.
            If CInt(lstrLastPurchaseOrder) < 0 Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                          "Please enter a Purchase Order Number." & "'); </script>")


                Exit Sub
            End If
            ' What gets stored is the full trimmed text with prefix and braces, not the extracted
            ' digits, so "PO-{0042}" is saved exactly as typed.
            lstrLastPurchaseOrder = txtLastPurchaseOrderNo.Text.Trim

            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "PO_LASTPONUM", lstrLastPurchaseOrder, False, "", False)
        Catch ex As Exception
            ' Unexpected exceptions are logged and the save continues with the vendor bill number.
            ' The validation exits above are not exceptions and still end the method.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        '...........Last Vendor Bill .............
        Try
            Dim lstrLastVB As String
            ' Vendor bill numbers follow the same steps as purchase orders: braces are added at
            ' the ends if missing, the first brace pair is extracted and parsed, and the full text
            ' is stored as VB_LASTVBNUM.
            lstrLastVB = (txtLstVB.Text.Trim)

            If lstrLastVB.IndexOf("{") < 0 Then
                lstrLastVB = "{" & lstrLastVB
                txtLstVB.Text = lstrLastVB
            End If

            If lstrLastVB.IndexOf("}") < 0 Then
                lstrLastVB = lstrLastVB & "}"
                txtLstVB.Text = lstrLastVB
            End If

            If lstrLastVB.IndexOf("{") < 0 Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                          "Please enclose the Vendor Bill Number in curly brackets." & "'); </script>")

                Exit Sub

            ElseIf lstrLastVB.IndexOf("}", lstrLastVB.IndexOf("{") + 1) < 0 Then
                ' A closing brace that appears only before the opening one, as in "9}{", lands
                ' here. The alert is shown and the rest of the save is skipped.
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                          "Please enclose the Vendor Bill Number in curly brackets." & "'); </script>")

                Exit Sub
            End If

            ' For "VB{7}x", "{" is at 2 and "}" is at 4, so Substring(3, 1) gives "7".
            lstrLastVB = lstrLastVB.Substring((lstrLastVB.IndexOf("{") + 1), (lstrLastVB.IndexOf("}", lstrLastVB.IndexOf("{") + 1) - lstrLastVB.IndexOf("{") - 1))

            Try
                ' Non-numeric or out-of-range digits inside the braces stop the save with an
                ' alert.
                Int32.Parse(lstrLastVB)
            Catch objExcep As Exception
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                         "Invalid Vendor Bill Number within curly brackets." & "'); </script>")



                Exit Sub

            End Try

            ' Negative numbers are rejected; zero is allowed.
            If CInt(lstrLastVB) < 0 Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                          "Please enter a valid Vendor Bill Number." & "'); </script>")

                Exit Sub

            End If
            ' As with purchase orders, the whole pattern text is what gets stored.
            lstrLastVB = txtLstVB.Text.Trim

            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "VB_LASTVBNUM", lstrLastVB, False, "", False)
        Catch ex As Exception
            ' Only unexpected exceptions reach this point; they are logged and the save continues.
            gp_LogExceptionHandler(ex, False, "")
        End Try

        ' The retainer invoice prefix, suffix and number are stored trimmed, with none of the
        ' brace or number checks used for the other series.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "RETAINER_INV_NUMBER_PREFIX", txtRIPrefix.Text.Trim, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "RETAINER_INV_NUMBER_SUFIX", txtRISuffix.Text.Trim, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "RETAINER_INV_NUMBER", txtRetainerInvoiceNumber.Text.Trim, False, "", False)

        'Tax-----------------------------------------------------

        If chkTETax1.Checked = True Then
            ' The timecard tax-hiding flags and the expense-log ones below all use "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TAX1HIDE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TAX1HIDE", "0", False, "", False)
        End If

        If chkTETax2.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TAX2HIDE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TAX2HIDE", "0", False, "", False)
        End If

        If chkTETax3.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TAX3HIDE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMTIMECARD_TAX3HIDE", "0", False, "", False)
        End If

        'Expense Log
        If chkELTax1.Checked = True Then
            ' FRMEXPLOG_TAX1HIDE is stored as "-1" when chkELTax1 is ticked and "0" otherwise; tax
            ' 2 and 3 follow the same way.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_TAX1HIDE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_TAX1HIDE", "0", False, "", False)
        End If

        If chkELTax2.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_TAX2HIDE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_TAX2HIDE", "0", False, "", False)
        End If

        If chkELTax3.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_TAX3HIDE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMEXPLOG_TAX3HIDE", "0", False, "", False)
        End If

        ' GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS is stored as "-1" when checked and "0" otherwise.
        If chkAllowOverrideEmailSettings.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS", "0", False, "", False)
        End If

        'Invoice Number...........................................................

        Dim strLastInvNumber As String
        ' Holds the project-code pattern. It is filled in one of the two branches of the
        ' auto-increment check further down.
        Dim strLastProjID As String

        ' The last invoice number goes through the same brace and number checks as purchase
        ' orders. Unlike those, this code has no surrounding Try.
        strLastInvNumber = (itxtLastPrintInvoice.Text.Trim)

        ' Missing braces are added at the ends and shown back in the box, so "100" becomes
        ' "{100}".
        If strLastInvNumber.IndexOf("{") < 0 Then
            strLastInvNumber = "{" & strLastInvNumber
            itxtLastPrintInvoice.Text = strLastInvNumber
        End If
        If strLastInvNumber.IndexOf("}") < 0 Then
            strLastInvNumber = strLastInvNumber & "}"
            itxtLastPrintInvoice.Text = strLastInvNumber
        End If

        If strLastInvNumber.IndexOf("{") < 0 Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                      "Please enclose the numerical part in curly brackets." & "'); </script>")

            ' Reaching this point means no "{" is present at all, and the rest of the save is
            ' skipped.
            Exit Sub
        ElseIf strLastInvNumber.IndexOf("}", strLastInvNumber.IndexOf("{") + 1) < 0 Then
            ' Also reached when "}" appears only before "{", as in "5}{".
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                      "Please enclose the numerical part in curly brackets." & "'); </script>")

            Exit Sub
        End If

        ' For "INV{100}", "{" is at 3 and "}" is at 7, so Substring(4, 3) gives "100".
        strLastInvNumber = strLastInvNumber.Substring((strLastInvNumber.IndexOf("{") + 1), (strLastInvNumber.IndexOf("}", strLastInvNumber.IndexOf("{") + 1) - strLastInvNumber.IndexOf("{") - 1))

        Try
            ' Letters, decimals or a value beyond the Int32 range inside the braces stop the save
            ' here.
            Int32.Parse(strLastInvNumber)
        Catch objExcep As Exception
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                    "Invalid Number within curly brackets." & "'); </script>")

            Exit Sub
        End Try


        ' A negative invoice number stops the save; zero is allowed.
        If CInt(strLastInvNumber) < 0 Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                      "Please enter a valid Invoice Number." & "'); </script>")

            Exit Sub

        End If

        ' The counter goes through gp_UpdateInvoiceNum only when the trimmed text differs from the
        ' number already in session, so saving an unchanged page does not reset it. Session is
        ' updated first, and the whole pattern text is passed, not the extracted digits.
        If Session("LastInvNum").ToString.Trim <> itxtLastPrintInvoice.Text.Trim Then
            Session("LastInvNum") = itxtLastPrintInvoice.Text.Trim
            gp_UpdateInvoiceNum(Session, "INV", Session("LastInvNum"))
        End If

        ' Project-code auto-increment. When it is on, the pattern may need braces. Whether it is
        ' on or off, the pattern is always stored as LAST_PROJECTID.
        If Me.chkAutoIncrProjCode.Checked = True Then
            strLastProjID = txtAutoIncrProjCode.Text
            ' An empty box skips the brace checks, so auto-increment can be switched on with an
            ' empty pattern. No braces are added automatically here and the digits are never
            ' parsed, so "{ab}" passes.
            If txtAutoIncrProjCode.Text <> "" Then
                If strLastProjID.IndexOf("{") < 0 Then

                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                         "Please enclose the numerical part in curly brackets." & "'); </script>")
                    ' The alert is shown and Exit Sub stops the save, so AUTO_PROJECTID and
                    ' everything after it keep their old values.
                    Exit Sub
                ElseIf strLastProjID.IndexOf("}", strLastProjID.IndexOf("{") + 1) < 0 Then
                    ' Also catches a "}" that appears only before the "{".
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                                              "Please enclose the numerical part in curly brackets." & "'); </script>")

                    Exit Sub
                End If
            End If

            ' Switching on writes "1", flags session and passes the pattern to gp_UpdateInvoiceNum
            ' under "PROJ" on every save, even an unchanged one, unlike the invoice number above.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AUTO_PROJECTID", "1", False, "", False)
            Session("AUTO_INCR_PROJ_CODE") = True
            Session("LastProjectID") = txtAutoIncrProjCode.Text


            gp_UpdateInvoiceNum(Session, "PROJ", Session("LastProjectID"))
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "LAST_PROJECTID", strLastProjID, False, "", False)
        Else
            ' Switching off still stores the box text as LAST_PROJECTID without any check, so the
            ' pattern is kept for when auto-increment is switched back on.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AUTO_PROJECTID", "0", False, "", False)
            Session("AUTO_INCR_PROJ_CODE") = False
            strLastProjID = txtAutoIncrProjCode.Text

            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "LAST_PROJECTID", strLastProjID, False, "", False)
        End If

        ' The duplicate-number flags for purchase orders and vendor bills use "-1"/"0".
        If chkDuplicatePO.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "PO_ALLOW_DUPLICATE_PO_NUMBER", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "PO_ALLOW_DUPLICATE_PO_NUMBER", "0", False, "", False)
        End If

        If chkDuplicateVB.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "VB_ALLOW_DUPLICATE_VB_NUMBER", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "VB_ALLOW_DUPLICATE_VB_NUMBER", "0", False, "", False)
        End If

        'Save the Payment Term drop downs
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_CLIENT_TERM", ddPaymentTermClient.SelectedValue.ToString, False, "", False)
        ' The client and vendor payment terms are stored as the selected values of their
        ' drop-downs.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_VENDOR_TERM", ddPaymentTermVendor.SelectedValue.ToString, False, "", False)

        'Class
        If ViewState("DefClassID") IsNot Nothing Then
            ' If a default class was kept in ViewState and gf_IsClassInActive reports it as
            ' inactive, txtInactiveDefClass is hidden. The drop-down's current value is stored
            ' either way.
            If gf_IsClassInActive(ViewState("DefClassID")) = True Then
                txtInactiveDefClass.Visible = False
            End If
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_PROJECT_CLASS", ddDefClass.SelectedValue.ToString, False, "", False)
        'End of Class

        'Contract Amount includes tax
        If chkContAmtIncTax.Checked = True Then
            ' FRMBILLREV_CONTRACT_AMOUNT_TAX is stored as "-1" when checked and "0" otherwise.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_CONTRACT_AMOUNT_TAX", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_CONTRACT_AMOUNT_TAX", "0", False, "", False)
        End If

        'MRKComplete Procdure when Invoice is Billed.
        If chkMrkProCompWenBilled.Checked = True Then
            ' This key uses "1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_AUTO_COMPLETED", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_AUTO_COMPLETED", "0", False, "", False)
        End If

        'Rev wrt-up wrt-down when invoice revised
        If chkRevWrtUpWrtDwnWenInvRev.Checked = True Then
            ' FRMINVREV_REVERSE_WUD is stored as "-1" when checked and "0" otherwise.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMINVREV_REVERSE_WUD", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMINVREV_REVERSE_WUD", "0", False, "", False)
        End If

        'End of Rev wrt-up wrt-down when invoice revised

        '  Code added for To show Profile Memo in Job Invoice
        If chkShowProjMemoOnInv.Checked = True Then
            ' FRMBILLREV_USEMEMO2 is a "-1"/"0" flag taken from chkShowProjMemoOnInv.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_USEMEMO2", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_USEMEMO2", "0", False, "", False)
        End If
        ' End of Code added for To show Profile Memo in Job Invoice
        '   Code added for To show the Billing Trough date in Job Invoice
        If chkShowBillingThruOnInv.Checked = True Then
            ' This key holds the words "True" and "False", not a number.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_BILLINGTHROUGH", "True", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_BILLINGTHROUGH", "False", False, "", False)
        End If
        ' End of Code added for To show the Billing Trough date in Job Invoice

        If chkAutoApplyRet.Checked = True Then
            ' FRMBILLREV_AUTOAPPLYRETAINER is stored as "-1" when checked and "0" otherwise.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_AUTOAPPLYRETAINER", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_AUTOAPPLYRETAINER", "0", False, "", False)
        End If

        If Me.chkDisplayErrorMsg.Checked = True Then
            ' The show-exceptions choice is kept only in session and never written to the settings
            ' store, so it lasts only for this user's session.
            Session("DisplayExceptions") = "-1"
        Else
            Session("DisplayExceptions") = "0"
        End If

        If saveUpdateMsgAlerts.Checked = True Then
            ' The save/update message setting is stored and also mirrored in session as the
            ' strings "-1" or "0", not as Booleans.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "BQWS2009_TURN_OFF_SAVEUPDATE_MESSAGE", "-1", False, "", False)
            Session("TurnOffSaveUpdateMsgAlerts") = "-1"
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "BQWS2009_TURN_OFF_SAVEUPDATE_MESSAGE", "0", False, "", False)
            Session("TurnOffSaveUpdateMsgAlerts") = "0"
        End If

        ' The zero-rate, pre-print statement and password-rule flags use "-1"/"0".
        If chkAllowZeroRatesSFS.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_ALLOW_ZERO_RATES_IN_SFS", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_ALLOW_ZERO_RATES_IN_SFS", "0", False, "", False)
        End If

        If Me.chkPreprintStatement.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMINVREV_PREPRINTSTATEMENT", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMINVREV_PREPRINTSTATEMENT", "0", False, "", False)
        End If

        If chkPasswordRule.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_MPCS", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_MPCS", "0", False, "", False)
        End If

        'Settings for From Project

        If Me.chkShowAccountSummary.Checked = True Then
            ' These project-page display flags use "-1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "0", False, "", False)
        End If

        If Me.chkShowTEMemo.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_TE_MEMO", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_TE_MEMO", "0", False, "", False)
        End If

        If Me.chkShowGST.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_GST", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_GST", "0", False, "", False)
        End If

        If Me.chkShowRetainerSummary.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_RETAINER_SUMMARY", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_RETAINER_SUMMARY", "0", False, "", False)
        End If

        If Me.chkShowRates.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_RATES", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_SHOW_RATES", "0", False, "", False)
        End If

        ' The discount, unapproved-PO receiving, tax-exclusion, e-mail and activity-rate flags use
        ' "-1"/"0".
        If chkApplyDiscountToPreTaxAmount.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_APPLYDISCOUNTTOPRETAXAMOUNT", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_APPLYDISCOUNTTOPRETAXAMOUNT", "0", False, "", False)
        End If

        If chkAllowReceiveUnapprovedPO.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPURCHASEORDER_ALLOWRECEIVEUNAPPROVEDPO", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPURCHASEORDER_ALLOWRECEIVEUNAPPROVEDPO", "0", False, "", False)
        End If

        If chkMETExcludeExpTax.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "METEXCLUDEEXPENSESTAX", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "METEXCLUDEEXPENSESTAX", "0", False, "", False)
        End If

        If chkMSTExcludeServTax.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MSTEXCLUDESERVICETAX", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MSTEXCLUDESERVICETAX", "0", False, "", False)
        End If

        If chkEmailInvoiceOnPaymentReceive.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_EMAIL_INVOICE_ON_PAYMENT_RECEIVE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_EMAIL_INVOICE_ON_PAYMENT_RECEIVE", "0", False, "", False)
        End If

        If chkUseRatesInActivityCodes.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0", False, "", False)
        End If

        If chkEmailRetainerReceipt.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_EMAIL_ON_RETAINER_RECEIVE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_EMAIL_ON_RETAINER_RECEIVE", "0", False, "", False)
        End If

        If chkTElnkInv.Checked = True Then
            ' The attachment-linking keys for time entries and expense logs use "1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_LINK_TEATTACHMENTS", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_LINK_TEATTACHMENTS", "0", False, "", False)
        End If

        If chkELlnkInv.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_LINK_ELATTACHMENTS", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_LINK_ELATTACHMENTS", "0", False, "", False)
        End If


        ' FRMPROJECT_PROJECT_TRACKING and the contract-amount key below use "-1"/"0".
        If chkAutoTrackProjectChanges.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_PROJECT_TRACKING", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_PROJECT_TRACKING", "0", False, "", False)
        End If

        'Save Exp part of contract amount settings
        If chkExpensePartOfContractAmt.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_EXPENSE_PART_OF_CONTRACT", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMPROJECT_EXPENSE_PART_OF_CONTRACT", "0", False, "", False)
        End If

        'Skip wrt-up wrt-down for Extra Time Setup
        If chkSkipWUDForExtraTE.Checked = True Then
            ' This key uses "1"/"0".
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_WUD_XTRATIME", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "FRMBILLREV_WUD_XTRATIME", "0", False, "", False)
        End If


        ' The default report name for each invoice type is stored as typed and untrimmed. An empty
        ' box passes an empty string rather than keeping the previous name.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_FIXEDINV", Me.txtDIFixed.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_HOURLYINV", Me.txtDIHourly.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_HNTEINV", Me.txtDIHnte.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_MARKETINGINV", Me.txtDIMarketing.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_OVERHEADINV", Me.txtDIOverhead.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_PERCENTAGEINV", Me.txtDIPercent.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_RECURRINGINV", Me.txtRecurring.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_RECURRINGPLUSHOURLYINV", Me.txtRecurringHourly.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_RNTEINV", Me.txtDITnte.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_MANUALINV", Me.txtDIManual.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_JOINTINV", Me.txtDIJoin.Text, False, "", False)

        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_COSTPLUSINV", Me.txtCostPlus.Text, False, "", False)
        ' The statement report names follow the same rule, with no trimming and no empty check.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_FIXEDST", Me.txtDSFixed.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_HOURLYST", Me.txtDSHourly.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_HNTEST", Me.txtDSHnte.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_MARKETINGST", Me.txtDSMarketing.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_OVERHEADST", Me.txtDSOverhead.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_PERCENTAGEST", Me.txtDSPercent.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_RECURRINGST", Me.txtDSRecurring.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_RNTEST", Me.txtDSRnte.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_MANUALST", Me.txtDSManual.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTS_RETAINERINVOICE", Me.txtDSRetainer.Text, False, "", False)

        ' The outgoing mail server and login ID are stored as typed.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpOutGoingMailServer", Me.txtOutGoingMailServer.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpLoginID", Me.txtLoginID.Text, False, "", False)

        ' The alert fires only for text that is exactly one space, and the save continues. The
        ' trimmed check below then skips the write, so the stored password is left as it was.
        If txtPassword.Text = " " Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                      "Password cannot be blank." & "'); </script>")

        End If

        ' A blank box leaves the stored SMTP password in place. The untrimmed text is encrypted
        ' with DoEncrypt, so surrounding spaces become part of the password; the user password
        ' below is trimmed first.
        If Not txtPassword.Text.Trim = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpPassword", DoEncrypt(txtPassword.Text), False, "", False)
        End If

        If Me.chkUseSMTPServerAuth.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpUseAuthentication", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpUseAuthentication", "0", False, "", False)
        End If

        ' CType on a Boolean yields "True" or "False", so this key holds words, not -1 or 0.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "GENERAL_SEND_INVOICE_ATTACHMENT_AS_SINGLE_FILE", CType(Me.chkSendInvAttachmentAsZip.Checked, String), False, "", False)

        ' Drop-down positions are stored counting from 1, so the first item is saved as 1.
        ' Reordering or inserting items changes what previously stored numbers mean.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpAuthType", Me.ddAuthenticate.SelectedIndex + 1, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpDeliveryMethod", Me.ddDeliveryMethod.SelectedIndex + 1, False, "", False)
        ' The SMTP user name and the sender name, from, CC and BCC addresses are stored as typed.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpUserName", Me.txtUserName.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SMTP_YOUR_NAME", Me.txtYourName.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SMTP_EMAIL_FROM", Me.txtEmlFrom.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SMTP_EMAIL_CC", Me.txtMailCC.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SMTP_EMAIL_BCC", Me.txtMailBCC.Text, False, "", False)

        ' Same single-space alert as for the SMTP password; it does not stop the save.
        If txtUserPassword.Text = " " Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & _
                                      "Password cannot be blank." & "'); </script>")
        End If

        ' A blank box keeps the stored user password. Any other entry is trimmed and then
        ' encrypted.
        If Not txtUserPassword.Text.Trim = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpUserPassword", DoEncrypt(txtUserPassword.Text.Trim), False, "", False)

        End If

        ' The port number and pickup directory are stored as typed, with no numeric check on the
        ' port.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpPortNo", Me.txtPortNo.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpPickupDirname", Me.txtDirName.Text, False, "", False)

        ' smtpUseSSL is stored as "-1" when checked and "0" otherwise.
        If Me.chkUseSSL.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpUseSSL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "smtpUseSSL", "0", False, "", False)
        End If

        'Set the Taxes field to 0 if the textbox is empty.
        If txtMainServiceTaxCT.Text.Trim = "" Then
            ' An empty ceiling or apply box stores "0" instead of an empty value. Any other text,
            ' numeric or not, is stored untrimmed.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_MSTCEILING", "0", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_MSTCEILING", txtMainServiceTaxCT.Text, False, "", False)
        End If

        If txtMainExpenseTaxCT.Text.Trim = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_METCEILING", "0", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_METCEILING", txtMainExpenseTaxCT.Text, False, "", False)
        End If

        If txtMainServiceTax.Text.Trim = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_MSTAPPLY", "0", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_MSTAPPLY", txtMainServiceTax.Text, False, "", False)
        End If

        If txtMainExpenseTax.Text.Trim = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_METAPPLY", "0", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "TAXES_METAPPLY", txtMainExpenseTax.Text, False, "", False)
        End If
        'End Taxes

        'By Default Check for Patch
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SHOWPATCHUPDATEMESSAGE", txtShowPatchUpdate.Text, False, "", False)

        'Currency
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "CURRENCY_EXCHANGE_RATES_URL", Me.txtCurrencyExRatesURL.Text.Trim, False, "", False)

        'New Parameter
        If itxtMaxRecords.Text = "" Then
            ' An empty box is refilled from the session's current maximum before parsing, so
            ' leaving it blank keeps the existing limit.
            itxtMaxRecords.Text = Session("MaximumRecords")
        End If
        Dim lintMaxRecords As Integer
        ' Val keeps only a leading number: "250rows" gives 250 and "abc" gives 0. Zero falls back
        ' to 1000, and "2.7" rounds to 3 when assigned to the Integer.
        lintMaxRecords = Val(itxtMaxRecords.Text)
        If lintMaxRecords = 0 Then
            lintMaxRecords = 1000
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "MAX_RECORDS", lintMaxRecords, False, "", False)
        ' The new limit takes effect for this session at once.
        Session("MaximumRecords") = lintMaxRecords
        ' In HOST mode the report center URL is neither stored nor copied to session. Otherwise a
        ' blank box leaves the stored URL alone but still blanks the session copy, so the two can
        ' differ.
        If HttpContext.Current.Session.Item("Mode") = "HOST" Then
        Else
            If Not Me.txtReportCenterURL.Text = "" Then
                gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "REPORTCENTER_URL", Me.txtReportCenterURL.Text, False, "", False)
            End If

            Session("ReportCenterURL") = Me.txtReportCenterURL.Text
        End If

        'Disclaimer on the Time Entry page

        If chkGSDisclaimer.Checked = True Then
            ' SECURITY_CHKSHOWDISCLAIMER is stored as "-1" when checked and "0" otherwise.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SECURITY_CHKSHOWDISCLAIMER", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SECURITY_CHKSHOWDISCLAIMER", "0", False, "", False)
        End If


        Dim lstrNewDisclaimertxt As String = txtGSDisclaimerMsg.Text.Trim

        ' Single quotes are doubled, the escaping used for SQL string literals, before the text
        ' reaches gf_WriteSettings, so "Don't" is passed as "Don''t".
        lstrNewDisclaimertxt = lstrNewDisclaimertxt.Replace("'", "''")

        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "SECURITY_TXTDISCLAIMER", lstrNewDisclaimertxt, False, "", False)

        'Exchange Web Service
        If txtEWSURL.Text <> "" Then
            ' The Exchange URL is stored only when it is not empty and gf_IsWebLink accepts it. A
            ' rejected URL is dropped without a message and the old value stays.
            If gf_IsWebLink(txtEWSURL.Text) = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_WEB_SERVICE_URL", txtEWSURL.Text.Trim, False, "", False)
            End If
        End If

        ' The version is always written. The domain, account and login are written only when not
        ' empty, so clearing one of those boxes does not clear its stored value.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_VERSION", ddEWSVersion.SelectedValue, False, "", False)
        If txtDomainName.Text <> String.Empty Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_DOMAIN_NAME", txtDomainName.Text.Trim, False, "", False)
        End If
        If txtEWSEmailAccount.Text <> String.Empty Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_EMAIL_ACCOUNT", txtEWSEmailAccount.Text.Trim, False, "", False)
        End If
        If txtEWSUserName.Text <> String.Empty Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_LOGIN_ID", txtEWSUserName.Text.Trim, False, "", False)
        End If

        ' A typed password is encrypted and stored. A blank box reloads the stored value, decrypts
        ' it and writes it back re-encrypted, so the password is kept. If nothing is stored and
        ' the box is blank, nothing is written.
        Dim lstrEWSPWD As String = txtEWSPassword.Text.Trim
        If lstrEWSPWD = "" Then
            lstrEWSPWD = gf_GetSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_EMAIL_PASSWORD", "", False, "", False)

            If lstrEWSPWD <> "" Then
                lstrEWSPWD = DoDecrypt(lstrEWSPWD)
            End If
        End If
        If lstrEWSPWD <> "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EXCHANGE_EMAIL_PASSWORD", DoEncrypt(lstrEWSPWD), False, "", False)
        End If

        'To save default settings for Voucher Style-----------
        If ((HttpContext.Current.Session.Item("gb_HasAPLicense") = True) Or (HttpContext.Current.Session.Item("InEvalMode") = True)) Or _
           (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session.Item("gs_ProdFlavorFullName") = "Enterprise") Then
            ' With an AP licence, evaluation mode, or HOST mode with the Enterprise flavour, the
            ' radio choice is mapped to VOUCHER or VOUCHER_DETAILS. A later unconditional write of
            ' the raw radio value to the same key runs after this, so that later value is what the
            ' store keeps.
            If Me.radVoucherStyle.SelectedItem.Value.ToUpper = "VOUCHER" Then
                gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_VOUCHER_CHECK_STYLE", "VOUCHER", False, "", False)
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_VOUCHER_CHECK_STYLE", "VOUCHER_DETAILS", False, "", False)
            End If
        End If
        'To save default settings for Voucher Style<----------

        'To save default settings for AP Account-----------
        If txtWriteChecks.Text = "" Then
            ' An empty account box writes the empty text and clears the default. Otherwise the
            ' account ID from the hidden field is stored, not the displayed text.
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_ACC_WRITE_CHECKS", txtWriteChecks.Text, False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_ACC_WRITE_CHECKS", hdnWriteChecks.Value, False, "", False)
        End If
        ' The pay-bills default follows the same rule: empty text is written when the box is
        ' empty, otherwise the ID from the hidden field.
        If txtPayBills.Text = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_ACC_PAY_BILLS", txtPayBills.Text, False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_ACC_PAY_BILLS", hdnPayBills.Value, False, "", False)
        End If
        ' The make-deposits default follows the same rule.
        If txtMakeDeposits.Text = "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_ACC_MAKE_DEPOSITS", txtMakeDeposits.Text, False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_ACC_MAKE_DEPOSITS", hdnMakeDeposits.Value, False, "", False)
        End If
        'To save default settings for AP Account-----------

        'To save default settings for VoucherStyle-----------
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_VOUCHER_CHECK_STYLE", radVoucherStyle.SelectedItem.Value, False, "", False)
        'To save default settings for VoucherStyle<----------

        'To save default settings for ReportBasis-----------
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_REPORT_BASIS", radReportBasis.SelectedItem.Value, False, "", False)
        'To save default settings for ReportBasis-----------

        'To save default setting for Items in Account Mapping 
        gf_ExecuteQuery(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "UPDATE AccountMapping SET AccountID='" & hdnIncomeAccountWSI.Value.Replace("'", "''") & "',SplitAccount='" & txtIncomeAccountWSI.Text.Trim.Replace("'", "''") & "',AccountName='" & txtIncomeAccountWSI.Text.Trim.Replace(hdnIncomeAccountWSI.Value & " . ", "").Replace("'", "''") & "'  WHERE MapTypeID='INCOME_ACCOUNT_WO_ITEMS'")
        ' The mapping row above takes AccountID from the hidden field, SplitAccount from the
        ' displayed text, and AccountName from that text with the "ID . " prefix removed. For
        ' example, hidden "4000" and text "4000 . Sales" give AccountName "Sales". Quotes are
        ' doubled for the SQL literal.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_INCOME_ACCOUNT_INVOICES_WO_ITEMS", hdnIncomeAccountWSI.Value, False, "", False) 'If Service Item is not used
        ' Same update for the EXPENSE_ACCOUNT_WO_ITEMS row, except that the displayed text is not
        ' trimmed, so surrounding spaces reach SplitAccount and AccountName.
        gf_ExecuteQuery(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "UPDATE AccountMapping SET AccountID='" & hdnIncomeAccountWEI.Value.Replace("'", "''") & "',SplitAccount='" & txtIncomeAccountWEI.Text.Replace("'", "''") & "',AccountName='" & txtIncomeAccountWEI.Text.Replace(hdnIncomeAccountWEI.Value & " . ", "").Replace("'", "''") & "'  WHERE MapTypeID='EXPENSE_ACCOUNT_WO_ITEMS'")
        ' The settings key gets only the account ID from the hidden field, matching the AccountID
        ' just written to the mapping row.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "AP_DEFAULT_INCOME_ACCOUNT_INVOICES_WO_EXP_ITEMS", hdnIncomeAccountWEI.Value, False, "", False) 'If Expense Item is not used
        'To save default setting for Items in Account Mapping 


        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_SUBJECT_INV", txtInvoiceSubject.Text, False, "", False)
        ' The e-mail subjects, attachment file names and messages for invoices, statements,
        ' reports, purchase orders and payment receipts are stored exactly as typed.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_ATTACHMENT_INV", txtInvPDFFName.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_ATTACHMENT_JINV", txtJInvPDFFName.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_MESSAGE", txtInvoiceMessage.Text, False, "", False)

        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_SUBJECT_STMTS", txtStatementSubject.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_ATTACHMENT_STMTS", txtStatmentPDFName.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_MESSAGESTATEMENTS", txtStatementMessage.Text, False, "", False)

        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_SUBJECT_REPORTS", txtReportsSubjectG.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_ATTACHMENT_REPORTS", txtReportPDFFNameG.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_MESSAGEREPORTS", txtReportMessageG.Text, False, "", False)
        'PO Transaction
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_SUBJECT_REPORTS_PO", txtReportsSubjectPO.Text, False, "", False)
        ' The purchase-order attachment name and message use their own keys, separate from the
        ' general report ones above.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_ATTACHMENT_REPORTS_PO", txtReportPDFFNamePO.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_MESSAGEREPORTS_PO", txtReportMessagePO.Text, False, "", False)


        ' The payment-receipt subject and message have no attachment name key.
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_SUBJECT_PAYMENTRECEIPT", txtPaymentRSubject.Text, False, "", False)
        gf_WriteSettings(CType(Session("cnGlobal"), Data.OleDb.OleDbConnection), "EMAIL_MESSAGE_PAYMENTRECEIPT", txtPaymentRMessage.Text, False, "", False)


        ' This message uses the same type and key as the earlier alerts. ClientScriptManager keeps
        ' only the first block for a given type and key, so if an alert was registered earlier in
        ' this save, the success message is not added.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Data Saved Successfully.','MID') ; </script>")

        'Create EventLogs
        WriteToEventLogFile(Session("gs_UserID").ToString(), "Settings", "Modify", "Global Settings")

        'Update decimal place for rates
        gs_DecimalPlacesForRates = Convert.ToInt16(ddDecNoRate.SelectedValue)
        ' The rate and unit decimal places go into the shared globals and into session at once, so
        ' they apply without reloading settings. Convert.ToInt16 throws if the selected value is
        ' not a whole number.
        HttpContext.Current.Session.Item("DecimalPlacesForRates") = gs_DecimalPlacesForRates

        gs_DecimalPlacesForUnits = Convert.ToInt16(ddDecNoUnits.SelectedValue)
        HttpContext.Current.Session.Item("DecimalPlacesForUnits") = gs_DecimalPlacesForUnits

        ' The decimal places for amounts go only into session; no global is updated here.
        HttpContext.Current.Session.Item("DecimalPlacesForAmounts") = Convert.ToInt16(ddDecNo.SelectedValue)

    End Sub
#End Region

End Class
