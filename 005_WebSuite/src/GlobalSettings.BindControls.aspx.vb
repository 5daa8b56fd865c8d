' Fills the global settings page from stored settings. A single long routine reads one key at a
' time through gf_GetSettings, over the OleDbConnection kept in Session("cnGlobal"), and pushes
' each value into a check box, text box, dropdown or radio list. Several flags are cached in
' Session on their first read, so later calls in the same session show the cached copy instead of
' rereading the database. Stored strings are assigned straight to Boolean Checked properties and
' rely on Visual Basic's implicit String-to-Boolean conversion. The two payment-term settings are
' written back when empty, so the routine is not purely a reader, and it ends by calling
' fp_ChangePasswordLabels.
Imports System.Data.OleDb
Imports System.Globalization

Partial Public Class GlobalSettings
    Inherits BasePage


    ''' <summary>
    ''' Runs top to bottom with no early exit, and every control it touches must already exist.
    ''' Dropdowns set through SelectedValue need matching items: ASP.NET throws
    ''' ArgumentOutOfRangeException when SelectedValue names no item in a non-empty list.
    ''' </summary>
    Private Sub fp_BindControlsToPage()
        ' Reused for each of the seven day-of-week keys below.
        Dim strValue As String = String.Empty


        'Day of week display :    Using Global Settings
        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_SUN", "0")
        ' A day's box is checked for any stored value other than the exact string "0", so "", "-1"
        ' or "False" all check it. Sunday and Saturday pass "0" as the default argument and the
        ' five weekdays pass "1".
        If strValue <> "0" Then
            chkDaysOfWeek.Items(0).Selected = True
        Else
            chkDaysOfWeek.Items(0).Selected = False
        End If

        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_MON", "1")
        ' Same test as Sunday; only the key, the default argument and the item index change. Items
        ' 0 to 6 are matched to Sunday through Saturday by these keys, so reordering
        ' chkDaysOfWeek's items would put every day's setting on the wrong box.
        If strValue <> "0" Then
            chkDaysOfWeek.Items(1).Selected = True
        Else
            chkDaysOfWeek.Items(1).Selected = False
        End If

        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_TUE", "1")
        If strValue <> "0" Then
            chkDaysOfWeek.Items(2).Selected = True
        Else
            chkDaysOfWeek.Items(2).Selected = False
        End If

        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_WED", "1")
        If strValue <> "0" Then
            chkDaysOfWeek.Items(3).Selected = True
        Else
            chkDaysOfWeek.Items(3).Selected = False
        End If

        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_THU", "1")
        If strValue <> "0" Then
            chkDaysOfWeek.Items(4).Selected = True
        Else
            chkDaysOfWeek.Items(4).Selected = False
        End If

        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_FRI", "1")
        If strValue <> "0" Then
            chkDaysOfWeek.Items(5).Selected = True
        Else
            chkDaysOfWeek.Items(5).Selected = False
        End If

        strValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CHK_SAT", "0")
        If strValue <> "0" Then
            chkDaysOfWeek.Items(6).Selected = True
        Else
            chkDaysOfWeek.Items(6).Selected = False
        End If

        'Allow zero hour time entries
        chkAllowZeroHrTE.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "0")


        'BQL-5729 auto completed
        If Session("AutoCompleted") IsNot Nothing Then
            ' The session value is late bound here. A cached True checks the box and anything that
            ' compares unequal to True unchecks it.
            If Session("AutoCompleted") = True Then
                ichkAutoCompleteProject.Checked = True
            Else
                ichkAutoCompleteProject.Checked = False
            End If
        Else
            ' First visit in a session: CBool turns "0" into False and any nonzero number into
            ' True, and other non-Boolean text throws InvalidCastException, which nothing here
            ' catches. The Boolean is then cached, so a change written elsewhere shows only once
            ' Session("AutoCompleted") is replaced.
            Session("AutoCompleted") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_AUTO_COMPLETED", "0"))
            ichkAutoCompleteProject.Checked = Session("AutoCompleted")
        End If


        'BQL-4245
        If Session("MaximumRecords") IsNot Nothing Then
            ' After the first load the box shows the session copy of MaximumRecords, not the
            ' current database value.
            itxtMaxRecords.Text = Session("MaximumRecords")
        Else
            ' Cached as the string gf_GetSettings returned, with "10000" offered as the default
            ' argument.
            Session("MaximumRecords") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MAX_RECORDS", "10000")
            itxtMaxRecords.Text = Session("MaximumRecords")
        End If

        ' In HOST mode this block does nothing: txtReportCenterURL keeps whatever it already had,
        ' and Session("ReportCenterURL") is neither read nor set.
        If (HttpContext.Current.Session("Mode") = "HOST") Then
            ' In HOST Mode the reports center link is always assumed to be of the form ~/Reportcenter/(default.aspx)
            ' So the link does not need to be set in the database
        Else
            If Session("ReportCenterURL") Is Nothing Then
                ' Built only to be offered to gf_GetSettings as the default argument below. If
                ' anything in the Try throws, the Catch ignores it and the value stays "".
                Dim strReportCenterURL As String = ""
                Try

                    'Post-9.2 Code, get the url in order to add the reportcenter base

                    Dim request As System.Web.HttpRequest
                    ' Only Url.Scheme and Url.Authority of this request are used.
                    request = System.Web.HttpContext.Current.Request

                    ' The virtual path of the application root: "/" for an application at the site
                    ' root, otherwise a path such as "/wstest" with no trailing slash.
                    Dim appPath As String = System.Web.HttpRuntime.AppDomainAppVirtualPath
                    ' i.e. /wstest

                    If String.IsNullOrWhiteSpace(appPath) Then
                        ' For Nothing or "" the result is "/", because Visual Basic treats Nothing
                        ' as an empty string in concatenation.
                        appPath += "/"
                    End If

                    ' Scheme and authority come from the current request, so the link follows the
                    ' host name, and any non-default port, through which this page was reached.
                    ' Authority leaves the port out when it is the scheme's default.
                    Dim baseURL As String = String.Format("{0}://{1}{2}", request.Url.Scheme, request.Url.Authority, appPath)
                    ' Trimming the trailing slash first keeps exactly one slash before
                    ' ReportCenter. With appPath "/" the base ends in "/", which is removed; with
                    ' "/wstest" nothing is trimmed.
                    strReportCenterURL = baseURL.TrimEnd("/"c) + "/ReportCenter/Default.aspx"

                Catch ex As Exception

                End Try
                ' Reached only when the session holds no URL, so the link is computed at most once
                ' per session and the returned value is cached.
                Session("ReportCenterURL") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTCENTER_URL", strReportCenterURL)
            End If
            ' Runs whether or not the URL was just loaded, so outside HOST mode the box always
            ' mirrors the session copy.
            txtReportCenterURL.Text = Session("ReportCenterURL")
        End If

        ' ToString turns whatever type was cached under LastInvNum into text.
        If Session("LastInvNum") IsNot Nothing Then
            itxtLastPrintInvoice.Text = Session("LastInvNum").ToString()
        Else
            ' gp_GetLastInvNum receives the whole Session object. The next line reads
            ' Session("LastInvNum") at once and calls ToString on it, which throws
            ' NullReferenceException if the call left that key empty.
            gp_GetLastInvNum(Session, -1)
            itxtLastPrintInvoice.Text = Session("LastInvNum").ToString()
        End If
        ' The four date-limit boxes show raw day counts as stored, with 365 as the default
        ' argument for time and expense entries, backward and forward. They are not cached and are
        ' reread on every call.
        itxtDateEntOlder.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_TEDATELIMIT", "365") 'BQL-3054
        itxtDateEntGreater.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_TEDATELIMITFORWARD", "365")
        itxtDateEntOlderexp.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_ELDATELIMIT", "365")
        itxtDateEntGreaterexp.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_ELDATELIMITFORWARD", "365")


        'Allow negative time entries
        If Session("AllowNegTE") IsNot Nothing Then
            If Session("AllowNegTE") = True Then
                ichkAllowNegTE.Checked = True
            Else
                ichkAllowNegTE.Checked = False
            End If
        Else
            ' Same cache-on-first-read pattern as the auto-completed flag, with "0" as the default
            ' argument.
            Session("AllowNegTE") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_NEGATIVE_ENTRY", "0"))
            ichkAllowNegTE.Checked = Session("AllowNegTE")
        End If

        If Session("DoNotShowTotalsSys") IsNot Nothing Then
            If Session("DoNotShowTotalsSys") = True Then
                ichkDoNotShowTotals.Checked = True
            Else
                ichkDoNotShowTotals.Checked = False
            End If
        Else
            ' The check box takes the SHOW_TOTALS_SYS flag as converted, with no inversion despite
            ' the control's wording. If the default "1" is returned, CBool gives True and the box
            ' is checked.
            Session("DoNotShowTotalsSys") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TOTALS_SYS", "1"))
            ichkDoNotShowTotals.Checked = Session("DoNotShowTotalsSys")
        End If


        ' Set on every call to the string "True", not read from a setting and not a Boolean. Code
        ' comparing it must allow for the string form.
        Session("GlobalShowWeekends") = "True"

        'Checkmark from Sort by Recent Project ID in STC dropdown
        If Session("SortRecentProjectInSTC") IsNot Nothing Then
            If Session("SortRecentProjectInSTC") = True Then
                chkSortRecentProjectInSTC.Checked = True
            Else
                chkSortRecentProjectInSTC.Checked = False
            End If
        Else
            ' Cached like the flags above; "0" as the default argument gives an unchecked box.
            Session("SortRecentProjectInSTC") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GLOBAL_SORTPROJECTID_STC", "0"))
            chkSortRecentProjectInSTC.Checked = Session("SortRecentProjectInSTC")
        End If

        'Checkmark from Show A Hours Recalculated at Project level
        If Session("ShowAHrs") IsNot Nothing Then
            If Session("ShowAHrs") = True Then
                ichkShowAHrs.Checked = True
            Else
                ichkShowAHrs.Checked = False
            End If
        Else
            ' The A-hours and B-hours flags follow the same cache pattern, each with "1" as the
            ' default argument.
            Session("ShowAHrs") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_A_HRS", "1"))
            ichkShowAHrs.Checked = Session("ShowAHrs")
        End If
        'end Checkmark from Show A Hours Recalculated at Project level

        'Checkmark from Show B Hours at Project level
        If Session("ShowBHrs") IsNot Nothing Then
            If Session("ShowBHrs") = True Then
                ichkShowBHrs.Checked = True
            Else
                ichkShowBHrs.Checked = False
            End If
        Else
            Session("ShowBHrs") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_B_HRS", "1"))
            ichkShowBHrs.Checked = Session("ShowBHrs")
        End If
        'end Checkmark from Show B Hours at Project level
        'user preferences code block for email settings
        chkAllowOverrideEmailSettings.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS", "0")
        ' From here on, many Checked properties take gf_GetSettings' string directly. "0" gives
        ' False, "-1" or any other nonzero number gives True, and "True" and "False" parse by
        ' name. Any other text throws InvalidCastException, which nothing here catches.
        chkCompareAmountSpentWithBudget.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_COMPAREAMOUNTSPENTWITHBUDGET", "0") 'BQL-4801
        chkTEMemoRequired.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "0") 'BQL-4955
        chkAutoApproveTEEmp.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEMP_AUTO_APPROVE_TE_EMP", "0") 'BQL-5001
        chkIgnoreOT.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_IGNORE_OT", "0") 'BQL-7963

        chkAutoApproveELEmp.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEMP_AUTO_APPROVE_EL_EMP", "0") 'BQL-5088
        chkELMemoRequired.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "0") 'BQL-5087
        ' A default argument of "-1" marks a flag that starts checked when that default is used;
        ' here these are purchase tax and foreign cost on expense logs.
        chkELShowPurchaseTax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_SHOWPURCHASETAX", "-1") 'BQL-4643
        chkShowELForeignAmt.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_SHOWFOREIGNCOST", "-1") 'BQL-4642

        chkPromptSubmitTEEntries.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "0") 'BQL-4502
        chkShowXtra.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_SHOW_XTRA", "0") 'BQL-4778
        chkAddjointInvToParentProj.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_ADDJOINTINV_TOPARENTPROJ", "0") 'BQL-4617
        ' Project-code auto-increment is cached like the flags above. Both cached branches still
        ' reread MODULE_LAST_PROJECTID, so the last project ID is current even when the flag comes
        ' from the session.
        If Session("AUTO_INCR_PROJ_CODE") IsNot Nothing Then
            If Session("AUTO_INCR_PROJ_CODE") = True Then
                chkAutoIncrProjCode.Checked = True
                Session("LastProjectID") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_LAST_PROJECTID", "")
                ' Session("LastProjectID") was assigned just above, so this test depends only on
                ' whether gf_GetSettings returned Nothing. In that case the else branch makes the
                ' same call again.
                If Session("LastProjectID") IsNot Nothing Then
                    txtAutoIncrProjCode.Text = Session("LastProjectID").ToString()
                Else
                    txtAutoIncrProjCode.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_LAST_PROJECTID", "")
                End If
            Else
                chkAutoIncrProjCode.Checked = False
                ' With the flag off, the last ID is still loaded and shown. The first-visit path
                ' below fills txtAutoIncrProjCode only when the flag is on, so the box can be
                ' empty on the first load yet filled on later loads with the same setting.
                Session("LastProjectID") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_LAST_PROJECTID", "")
                txtAutoIncrProjCode.Text = Session("LastProjectID").ToString()
            End If
        Else
            ' BQL-4571
            Session("AUTO_INCR_PROJ_CODE") = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTO_PROJECTID", "0"))
            ' The cached Boolean is assigned to Checked before the test below, so the box state
            ' and the branch taken agree.
            chkAutoIncrProjCode.Checked = Session("AUTO_INCR_PROJ_CODE")

            If Session("AUTO_INCR_PROJ_CODE") = True Then
                Session("LastProjectID") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_LAST_PROJECTID", "")
                txtAutoIncrProjCode.Text = Session("LastProjectID").ToString()
            End If
        End If
        ' The duplicate-number flags for purchase orders and vendor bills are read fresh on each
        ' call, each with "0" as the default argument.
        chkDuplicatePO.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PO_ALLOW_DUPLICATE_PO_NUMBER", "0") 'BQL-5205
        chkDuplicateVB.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "VB_ALLOW_DUPLICATE_VB_NUMBER", "0") 'BQL-4423

        ' Standard weekly and daily hours are shown as stored, with an empty default argument, so
        ' either box can come up blank.
        txtEmpStndHrsWeek.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEMP_STDWEEKHRS", "") 'BQL-3643
        txtEmpStndHrsDay.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEMP_STDDAYHRS", "") 'BQL-4931

        Dim strActivityCodeID As String = ""
        ' Each leave activity code is read with a "GEN:..." default argument and handed, with its
        ' dropdown, to gf_HandleMissingComboItem. This page does not set SelectedValue for these
        ' dropdowns itself.
        strActivityCodeID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_VAC", "GEN:VAC")
        gf_HandleMissingComboItem(ddVacationTime, strActivityCodeID)

        strActivityCodeID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_SICK", "GEN:SICK")
        gf_HandleMissingComboItem(ddSickTime, strActivityCodeID)

        strActivityCodeID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_HOL", "GEN:HOL")
        gf_HandleMissingComboItem(ddHolidayTime, strActivityCodeID)

        strActivityCodeID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_COMP", "GEN:COMP")
        gf_HandleMissingComboItem(ddCompTime, strActivityCodeID)

        ' BQL-4320 : Change the current DB concept of storing hours from analysis module to Global settings
        HttpContext.Current.Session("gs_DefaultGENVAC") = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_VAC", "GEN:VAC")
        ' These lines read the same four keys a second time and refresh the gs_Default... session
        ' values on every call, so other pages see the stored codes once this page loads. The
        ' dropdown selections above are not the source for them.
        HttpContext.Current.Session("gs_DefaultGENSICK") = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_SICK", "GEN:SICK")
        HttpContext.Current.Session("gs_DefaultGENHOL") = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_HOL", "GEN:HOL")
        HttpContext.Current.Session("gs_DefaultGENCOMP") = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_COMP", "GEN:COMP")


        ' The decimal-place dropdowns are selected by value, so each stored string must match an
        ' item value exactly.
        ddDecNo.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_DECIMAL_PLACES", "2")
        ddDecNoUnits.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_DECIMAL_PLACES_UNITS", "2")
        ddDecNoRate.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_DECIMAL_PLACES_RATE", "2")

        ' The default argument is the first entry of the current culture's DayNames, upper-cased.
        ' .NET orders that array from Sunday, so it is the culture's name for Sunday, and the
        ' dropdown values must use that same spelling for the default to select.
        ddDaysofWeek.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "WEEK_WEEKBEGINDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0).ToUpper) 'BQL-5428
        ' The biweekly start day uses the same culture-based Sunday default as the week start.
        ddFirstDayOfBiWeeklyPeriod.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "BIWEEKLY_BIWEEKLYSTARTDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0).ToUpper()) 'BQL-5428

        txtBackupURL.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_BACKUPDIR_LOC", "")
        ' The three tax rates are shown as stored, without the decimal conversion used further
        ' down for the interest rate and the tax ceilings.
        txtRate1.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_TAX1AMT", "0")
        txtRate2.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_TAX2AMT", "0")
        txtRate3.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_TAX3AMT", "0")


        ' The fiscal-year start is stored as month/day/year text. The default argument builds such
        ' text, through MakeUSDATE, for ten years before today.
        Dim strFTrip As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "DATE_FYBEGIN", MakeUSDATE(Now().AddYears(-10), False)) ' (mm/dd/yyyy)   ex. 6/1/2001
        Dim astrFTrip() As String

        ' Any exception inside this block, such as fewer than three parts or an unparsable date,
        ' is swallowed and leaves txtYearFirstDay as it was.
        Try
            If strFTrip <> "" Then
                ' Splitting on "/" gives month, day and year in that order. For "6/1/2001" the
                ' array is {"6","1","2001"}, and the call below receives "1","6","2001", day
                ' before month.
                astrFTrip = strFTrip.Split("/"c)
                ' CDate turns the converted string into a Date, and assigning a Date to Text
                ' formats it with the current culture.
                txtYearFirstDay.Text = CDate(gf_ConvertDateToString(astrFTrip(1), astrFTrip(0), astrFTrip(2)))
            Else
                txtYearFirstDay.Text = "" 'BQL-5326
            End If
        Catch
        End Try

        ' Parsed exactly like the start date; the default argument here is one year after today.
        Dim strLTrip As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "DATE_FYEND", MakeUSDATE(Now().AddYears(1), False))
        Dim astrLTrip() As String

        Try
            If strLTrip <> "" Then
                astrLTrip = strLTrip.Split("/"c)
                txtYearLastDay.Text = CDate(gf_ConvertDateToString(astrLTrip(1), astrLTrip(0), astrLTrip(2)))
            Else
                txtYearLastDay.Text = "" 'BQL-5326
            End If
        Catch
        End Try

        ' The interest rate and interest days pass through gf_ConvertUSNumToGlobalDecimal before
        ' display, with US-form defaults "1.5" and "45".
        txtInterestRate.Text = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "INTEREST_RATE", "1.5"))
        txtIntrestDays.Text = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "INTEREST_DAYS", "45"))
        ' Selected by value with "137 Method" as the default argument, so the item list must hold
        ' the stored text exactly.
        ddCalculationMethod.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_ELECTRONIC_INVOICE_CALC_METHOD", "137 Method") 'BQL-5539
        chkShowReferenceNoOnInvoices.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_SHOW_ELECTRONIC_REFERENCENO_ON_INVOICE", "0") 'BQL-5539

        chkDCAACompliant.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CMPT", "0") 'BQL-5313
        chkPwdClosingDate.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CLOSINGDATEPWD", "0") 'BQL-5129

        txtMinBillAmt.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_MINAMT", "0") 'BQL-3162

        txtAgingPeriod.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMREPORTS_AGING", "30") 'BQL-3166
        chkContAmtIncTax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_CONTRACT_AMOUNT_TAX", "0") 'BQL-5055
        ' Reads FRMBILLREV_AUTO_COMPLETED directly. That key is also cached as
        ' Session("AutoCompleted") near the top, so this box can show the database value while
        ' ichkAutoCompleteProject shows an older session copy.
        chkMrkProCompWenBilled.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_AUTO_COMPLETED", "0") 'BQL-4642
        chkRevWrtUpWrtDwnWenInvRev.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMINVREV_REVERSE_WUD", "0") 'BQL-5526
        chkShowProjMemoOnInv.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_USEMEMO2", "0")
        ' The default argument here is "False" rather than "0"; both convert to False.
        chkShowBillingThruOnInv.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_BILLINGTHROUGH", "False")
        chkAutoApplyRet.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_AUTOAPPLYRETAINER", "0") 'BQL-4584
        chkTElnkInv.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_LINK_TEATTACHMENTS", "0") 'BQL-4170
        chkELlnkInv.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_LINK_ELATTACHMENTS", "0") 'BQL-4170
        chkAutoTrackProjectChanges.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_PROJECT_TRACKING", "-1") 'BQL-3056
        chkExpensePartOfContractAmt.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_EXPENSE_PART_OF_CONTRACT", "0") 'BQL-5194
        chkSkipWUDForExtraTE.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_WUD_XTRATIME", "0") 'BQL-5582

        ' Session("DisplayExceptions") is not read from settings here. Only the exact value "-1"
        ' checks the box, a missing value compares unequal, and any exception raised by the
        ' comparison unchecks the box through the Catch.
        Try
            If Session("DisplayExceptions") = "-1" Then
                chkDisplayErrorMsg.Checked = True
            Else
                chkDisplayErrorMsg.Checked = False
            End If
        Catch ex As Exception
            chkDisplayErrorMsg.Checked = False
        End Try
        ' A default of "-1" means this box starts checked when no other value comes back.
        saveUpdateMsgAlerts.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "BQWS2009_TURN_OFF_SAVEUPDATE_MESSAGE", "-1") ' BQL-4779
        chkAllowZeroRatesSFS.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_ALLOW_ZERO_RATES_IN_SFS", "0") 'BQL-5755
        chkPreprintStatement.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMINVREV_PREPRINTSTATEMENT", "0")

        chkShowAccountSummary.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1") 'BQL-5987
        chkShowTEMemo.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_SHOW_TE_MEMO", "0") 'BQL-5986
        chkShowGST.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_SHOW_GST", "0") 'BQL-5985
        chkShowRetainerSummary.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_SHOW_RETAINER_SUMMARY", "0") 'BQL-5983
        chkShowRates.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_SHOW_RATES", "-1") 'BQL-5840
        chkPasswordRule.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_MPCS", "0")
        chkHNBTEI.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_HIDE_NO_CHARGE_TIMEENTRIES", "0") 'BQL-3642
        chkHNBEEI.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_HIDE_NO_CHARGE_EXPENTRIES", "0") 'BQL-6595

        ' Like most flags here, these are read fresh on every call with "0" defaults and are not
        ' cached in Session.
        chkShowCountryInClientAddress.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MISC_SHOW_COUNTRY_IN_CLIENT_ADDRESS", "0") 'BQL-6894
        chkUseRatesInActivityCodes.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0") 'BQL-3502

        chkAllowReceiveUnapprovedPO.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPURCHASEORDER_ALLOWRECEIVEUNAPPROVEDPO", "0") 'BQL-5852

        chkApplyDiscountToPreTaxAmount.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_APPLYDISCOUNTTOPRETAXAMOUNT", "0") 'BQL-5953

        chkEmailInvoiceOnPaymentReceive.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_EMAIL_INVOICE_ON_PAYMENT_RECEIVE", "-1") 'BQL-7601
        chkEmailRetainerReceipt.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_EMAIL_ON_RETAINER_RECEIVE", "-1") 'BQL-7601

        ' The default argument is built with gs_decChar: "0", then the current decimal character,
        ' then "25". The stored decimal is turned into time text by gf_ConvertDecimalInToTime, and
        ' an empty result leaves the box untouched.
        Dim strMinTIncVal As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_TIMEINCR", "0" + gs_decChar + "25")
        If strMinTIncVal <> "" Then txtMinTIncVal.Text = gf_ConvertDecimalInToTime(strMinTIncVal)


        ' The hide flags for the three taxes on time entries and on expense logs all default to
        ' "0", so each box starts unchecked when the default is used.
        chkTETax1.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_TAX1HIDE", "0")
        chkTETax2.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_TAX2HIDE", "0")
        chkTETax3.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_TAX3HIDE", "0")
        chkELTax1.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_TAX1HIDE", "0")
        chkELTax2.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_TAX2HIDE", "0")
        chkELTax3.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_TAX3HIDE", "0")

        ' The auto-post flags for time entries and expense logs are read fresh with "0" defaults.
        chkTEAuto.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_AUTOPOST", "0")
        chkAppExpLog.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_AUTOPOST", "0") 'BQL-3201

        chkTnEentryEval.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0") 'BQL-6977

        chkAllowTEAfterPSD.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0") 'BQL-5385

        ' The invoice report defaults are relative paths under report folders. Several invoice
        ' types share the same default path, so unset types point at the hourly or fixed file.
        txtDIFixed.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_FIXEDINV", "Fixed Invoices\Fixed Invoice.rpc")
        txtDIHourly.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_HOURLYINV", "Hourly Invoices\Hourly Invoice.rpc")
        txtDIHnte.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_HNTEINV", "Hourly Invoices\Hourly Invoice.rpc")
        txtDIMarketing.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc")
        txtDIOverhead.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_OVERHEADINV", "Hourly Invoices\Hourly Invoice.rpc")
        txtDIPercent.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_PERCENTAGEINV", "Fixed Invoices\Fixed Invoice.rpc")
        txtRecurring.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RECURRINGINV", "Fixed Invoices\Fixed Invoice.rpc") 'BQL-5425
        txtRecurringHourly.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RECURRINGPLUSHOURLYINV", "Fixed Invoices\Fixed Invoice.rpc") 'BQL-5426
        txtDITnte.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RNTEINV", "Fixed Invoices\Fixed Invoice.rpc")
        txtDIManual.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MANUALINV", "Manual Invoices\Manual Invoice.rpc")
        txtDIJoin.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_JOINTINV", "Joint Invoices\Joint Invoice.rpc")
        txtCostPlus.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_COSTPLUSINV", "Cost Plus Invoices\Cost Plus(by emp title).rpc")

        ' All statement report paths default to the same Billing statement file; only the retainer
        ' invoice below has its own.
        txtDSFixed.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_FIXEDST", "Billing\Statement(by project).rpt")
        txtDSHourly.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_HOURLYST", "Billing\Statement(by project).rpt")
        txtDSHnte.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_HNTEST", "Billing\Statement(by project).rpt")
        txtDSMarketing.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MARKETINGST", "Billing\Statement(by project).rpt")
        txtDSOverhead.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_OVERHEADST", "Billing\Statement(by project).rpt")
        txtDSPercent.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_PERCENTAGEST", "Billing\Statement(by project).rpt")
        txtDSRecurring.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RECURRINGST", "Billing\Statement(by project).rpt")
        txtDSRnte.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RNTEST", "Billing\Statement(by project).rpt")
        txtDSManual.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MANUALST", "Billing\Statement(by project).rpt")
        txtDSRetainer.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RETAINERINVOICE", "Payment\Retainer Invoice.rpt")
        ' The PTO request project has an empty default argument, so the box may be blank.
        txtPTOProj.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_PTO_REQUEST_PROJECT", "") 'BQL-7355

        ' The tax ceilings and apply amounts go through the same US-to-local decimal conversion as
        ' the interest rate.
        txtMainServiceTaxCT.Text = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_MSTCEILING", "0"))
        txtMainExpenseTaxCT.Text = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_METCEILING", "0"))
        txtMainServiceTax.Text = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_MSTAPPLY", "0"))
        txtMainExpenseTax.Text = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TAXES_METAPPLY", "0"))

        ' The Select Case blocks below map stored codes onto the positions of these arrays.
        ' Authentication "1","2","3" go to Anonymous, Basic and NTLM, and delivery "1","2","3" go
        ' to Network, Specified Pickup Directory and Pickup from IIS, so reordering an array
        ' changes what every stored code means.
        Dim strArr1() As String = {"Network", "Specified Pickup Directory", "Pickup from IIS"}
        Dim strArr() As String = {"Anonymous", "Basic", "NTLM"}
        ' The lists are rebound on every call, before the SelectedIndex assignments below, so no
        ' later DataBind in this routine undoes those selections.
        ddAuthenticate.DataSource = strArr
        ddDeliveryMethod.DataSource = strArr1
        ddAuthenticate.DataBind()
        ddDeliveryMethod.DataBind()

        Dim strAuthType As String
        Dim strDeliveryMethod As String
        txtOutGoingMailServer.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpOutGoingMailServer", "")
        txtLoginID.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpLoginID", "")
        ' Password mode is set before the text. ASP.NET does not write a password-mode TextBox's
        ' Text into the rendered page, so the decrypted value is not sent to the browser and the
        ' box posts back empty unless the user types into it.
        txtPassword.TextMode = TextBoxMode.Password
        ' DoDecrypt receives the stored smtpPassword, with "" as the default argument.
        txtPassword.Text = DoDecrypt(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPassword", ""))
        ' A default of "-1" leaves SMTP authentication checked when no value comes back.
        chkUseSMTPServerAuth.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpUseAuthentication", "-1")
        chkSendInvAttachmentAsZip.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_SEND_INVOICE_ATTACHMENT_AS_SINGLE_FILE", "-1") 'BQL-4025

        ' A code outside "1" to "3" matches no Case, so the dropdown keeps the state DataBind
        ' left, which a DropDownList shows as its first item, Anonymous. The default "2" selects
        ' Basic.
        strAuthType = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpAuthType", "2")
        Select Case strAuthType
            Case "1"
                ddAuthenticate.SelectedIndex = 0
            Case "2"
                ddAuthenticate.SelectedIndex = 1
            Case "3"
                ddAuthenticate.SelectedIndex = 2
        End Select
        ' Same mapping for delivery: the default "1" selects Network, and an unknown code leaves
        ' the first item.
        strDeliveryMethod = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpDeliveryMethod", "1")
        Select Case strDeliveryMethod
            Case "1"
                ddDeliveryMethod.SelectedIndex = 0
            Case "2"
                ddDeliveryMethod.SelectedIndex = 1
            Case "3"
                ddDeliveryMethod.SelectedIndex = 2
        End Select

        ' The pickup user name, password and directory are shown as stored, with empty defaults.
        txtUserName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpUserName", "")
        txtUserPassword.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpUserPassword", "")
        ' The port is shown as text with "25" as the default argument; no range check is made
        ' here.
        txtPortNo.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPortNo", "25")
        txtDirName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPickupDirname", "")
        chkUseSSL.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpUseSSL", "0") 'BQL-3645

        'New Email Settings
        txtYourName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_YOUR_NAME", "")
        txtEmlFrom.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_FROM", "")
        txtMailCC.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_CC", "")
        txtMailBCC.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_BCC", "")


        txtSSTimeIncr.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_SSTIMEINCR", "15")
        ' The last vendor-bill and purchase-order numbers default to "{1000}", braces included,
        ' and are shown verbatim; the retainer invoice number below defaults to plain "1000".
        txtLstVB.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "VB_LASTVBNUM", "{1000}")
        txtLastPurchaseOrderNo.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PO_LASTPONUM", "{1000}")
        ' The retainer invoice prefix, suffix and number are three separate keys. The suffix key
        ' is spelled SUFIX, and any code reading the same setting must use that spelling.
        txtRIPrefix.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "RETAINER_INV_NUMBER_PREFIX", "") 'BQL-5219
        txtRISuffix.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "RETAINER_INV_NUMBER_SUFIX", "") 'BQL-5219
        txtRetainerInvoiceNumber.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "RETAINER_INV_NUMBER", "1000") 'BQL-5219

        chkMSTExcludeServTax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MSTEXCLUDESERVICETAX", "0") 'BQL-5528
        chkMETExcludeExpTax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "METEXCLUDEEXPENSESTAX", "0") 'BQL-5528

        ' The billable-hours evaluation flag defaults to "-1" and so starts checked when no value
        ' comes back.
        chkEvalTEBillableHrs.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_EVALTEBILLABLEHRSONLY", "-1") 'BQL-5624

        chkBHrsOnly.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_B_HOURS_ONLY", "0") 'BQL-5614
        chkStartStopBHrs.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_START_STOP_B_HOURS_ONLY", "-1") 'BQL-5627

        ' Memo on invoices defaults to checked ("-1"), while memo on journal defaults to unchecked
        ' ("0").
        chkShowMemoOnInvoice.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1")
        chkShowMemoOnJournal.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0")

        txtShowPatchUpdate.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOWPATCHUPDATEMESSAGE", "")

        txtCurrencyExRatesURL.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CURRENCY_EXCHANGE_RATES_URL", "")

        ' BQL-4309
        chkGSDisclaimer.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SECURITY_CHKSHOWDISCLAIMER", "0")
        ' Two fallbacks: the default argument supplies the disclaimer text, and the test below
        ' restores it when the stored text is blank or only whitespace, so the box never ends up
        ' empty.
        txtGSDisclaimerMsg.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SECURITY_TXTDISCLAIMER", "By using this program, I certify all time reported to be complete and accurate.")
        If txtGSDisclaimerMsg.Text.Trim = "" Then
            txtGSDisclaimerMsg.Text = "By using this program, I certify all time reported to be complete and accurate."
        End If

        ' ----------------------------------- [START] - Exchange WebServices -----------------------------------
        txtEWSURL.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EXCHANGE_WEB_SERVICE_URL", "")
        Dim lstrEWSVersion As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EXCHANGE_VERSION", "")
        ' Only a nonblank version is applied, so an unset version leaves ddEWSVersion on its
        ' initial item instead of setting a SelectedValue that no item matches.
        If Not (lstrEWSVersion = "") Then
            ddEWSVersion.SelectedValue = lstrEWSVersion
        End If
        ' The domain, account and login for Exchange Web Services are plain text with empty
        ' defaults; no Exchange password is loaded here.
        txtDomainName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EXCHANGE_DOMAIN_NAME", "")
        txtEWSEmailAccount.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EXCHANGE_EMAIL_ACCOUNT", "")
        txtEWSUserName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EXCHANGE_LOGIN_ID", "")
        ' ----------------------------------- [END] - Exchange WebServices -----------------------------------

        'Client term BQL-8373
        Dim strClientTerm As String = ""
        strClientTerm = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CLIENT_TERM", "")
        ' An empty string and the all-zero Guid string both count as an unset term.
        Select Case strClientTerm
            Case System.Guid.Empty.ToString, String.Empty
                ' FindByText returns Nothing when no item reads "Net 30", and IndexOf then gives
                ' -1.
                Me.ddPaymentTermClient.SelectedIndex = ddPaymentTermClient.Items.IndexOf(ddPaymentTermClient.Items.FindByText("Net 30"))
                ' Writes the chosen term back through gf_WriteSettings, so simply opening this
                ' page can persist a default client term.
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CLIENT_TERM", ddPaymentTermClient.SelectedValue.ToString())
            Case Else
                ' A term that is already set goes to gf_HandleMissingComboItem with its third
                ' argument omitted and False as the fourth. The activity-code calls above pass
                ' only two arguments.
                gf_HandleMissingComboItem(ddPaymentTermClient, strClientTerm, , False)
        End Select

        'Vendor term BQL-8367
        Dim strVendorTerm As String = ""
        ' The vendor term mirrors the client term: blank or the all-zero Guid selects "Net 30" and
        ' writes it back.
        strVendorTerm = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_VENDOR_TERM", "")
        Select Case strVendorTerm
            Case System.Guid.Empty.ToString, String.Empty
                Me.ddPaymentTermVendor.SelectedIndex = ddPaymentTermVendor.Items.IndexOf(ddPaymentTermVendor.Items.FindByText("Net 30"))
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_VENDOR_TERM", ddPaymentTermVendor.SelectedValue.ToString())
            Case Else
                gf_HandleMissingComboItem(ddPaymentTermVendor, strVendorTerm, , False)
        End Select

        Dim strDefaultClass As String
        strDefaultClass = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_PROJECT_CLASS", "")
        ' When the setting is empty, ddDefClass, txtInactiveDefClass and ViewState("DefClassID")
        ' are left in their earlier state.
        If strDefaultClass <> "" Then
            ' The stored class ID is kept in ViewState, so it survives postbacks even when the
            ' dropdown cannot show it.
            Me.ViewState("DefClassID") = strDefaultClass

            'BQL-5712
            If gf_IsClassInActive(strDefaultClass) = True Then
                ' An inactive class is shown by name in a separate text box, and the dropdown
                ' drops to its first item.
                txtInactiveDefClass.Visible = True
                ' ReadOnly is lifted only around the Text assignment and restored right after, so
                ' the box ends read-only.
                txtInactiveDefClass.ReadOnly = False
                txtInactiveDefClass.Text = gf_GetClassName(strDefaultClass)
                txtInactiveDefClass.ReadOnly = True
                ddDefClass.SelectedIndex = 0
            Else
                ' An active class goes to gf_HandleMissingComboItem, and the inactive-class box is
                ' hidden.
                gf_HandleMissingComboItem(ddDefClass, strDefaultClass)
                txtInactiveDefClass.Visible = False
                txtInactiveDefClass.ReadOnly = True
            End If
        End If



        ' The strong-password flag and its reset interval, default 30, are read fresh on each
        ' call.
        chkForceStrongPassword.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_STRONG_PWD", "0")
        txtResetDays.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_STRONG_PWD_DAYS", "30")

        ' Or, not OrElse, so all three session tests are evaluated; only the Enterprise test is
        ' short-circuited by AndAlso. A missing session value compares unequal to True and to
        ' "HOST".
        If (HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise")) Then
            Dim strAPVoucherStyleID As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_VOUCHER_CHECK_STYLE", "VOUCHER")

            ' This check upper-cases the value, but the block further down sets
            ' radVoucherStyle.SelectedValue on every call without doing so, and that later block
            ' decides the final selection. For "voucher", this line picks item 0 and the later
            ' block picks VOUCHERDETAILS.
            If strAPVoucherStyleID.ToUpper = "VOUCHER" Then
                radVoucherStyle.Items(0).Selected = True
            Else
                radVoucherStyle.Items(1).Selected = True
            End If
        End If
        ' BQL-4311
        Dim strAccountID As String = ""
        ' Each default account ID is kept, trimmed, in a hidden field and shown by name through
        ' GetAccountDisplayName. An empty ID leaves both controls as they were.
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_DEFAULT_ACC_WRITE_CHECKS", "")
        If strAccountID <> "" Then
            ' The hidden field gets the trimmed ID, while GetAccountDisplayName receives the
            ' untrimmed one.
            hdnWriteChecks.Value = strAccountID.Trim
            txtWriteChecks.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_DEFAULT_ACC_PAY_BILLS", "")
        If strAccountID <> "" Then
            hdnPayBills.Value = strAccountID.Trim
            txtPayBills.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_DEFAULT_ACC_MAKE_DEPOSITS", "")
        If strAccountID <> "" Then
            hdnMakeDeposits.Value = strAccountID.Trim
            txtMakeDeposits.Text = GetAccountDisplayName(strAccountID)
        End If
        ' These two income-account keys offer Session("cDefaultIncomeAccount") as the default
        ' argument, and that session value is passed as is, even when it is Nothing.
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_DEFAULT_INCOME_ACCOUNT_INVOICES_WO_ITEMS", HttpContext.Current.Session("cDefaultIncomeAccount"))
        If strAccountID <> "" Then
            hdnIncomeAccountWSI.Value = strAccountID.Trim
            txtIncomeAccountWSI.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_DEFAULT_INCOME_ACCOUNT_INVOICES_WO_EXP_ITEMS", HttpContext.Current.Session("cDefaultIncomeAccount"))
        If strAccountID <> "" Then
            hdnIncomeAccountWEI.Value = strAccountID.Trim
            txtIncomeAccountWEI.Text = GetAccountDisplayName(strAccountID)
        End If

        Dim strReportBasisID As String = ""
        strReportBasisID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_REPORT_BASIS", "")
        ' Both inner branches assign the same trimmed value, so any nonblank stored basis is
        ' selected as is and only a blank one falls back to ACCRUAL. A value missing from
        ' radReportBasis's items would make SelectedValue throw.
        If strReportBasisID.ToString.Trim <> "" Then
            If strReportBasisID.ToString.Trim = "CASH" Then
                radReportBasis.SelectedValue = strReportBasisID.ToString.Trim
            Else
                radReportBasis.SelectedValue = strReportBasisID.ToString.Trim
            End If
        Else
            radReportBasis.SelectedValue = "ACCRUAL"
        End If
        ' Reads the same AP_VOUCHER_CHECK_STYLE key as the licence-gated block above, but
        ' unconditionally and case-sensitively. Exact "VOUCHER" keeps Voucher, any other nonblank
        ' value selects VOUCHERDETAILS, and a blank value falls back to VOUCHER.
        Dim strVoucherStyleID As String = "" ' BQL-5214
        strVoucherStyleID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_VOUCHER_CHECK_STYLE", "VOUCHER")
        If strVoucherStyleID.ToString.Trim <> "" Then
            If strVoucherStyleID.ToString.Trim = "VOUCHER" Then
                radVoucherStyle.SelectedValue = strVoucherStyleID.ToString.Trim
            Else
                radVoucherStyle.SelectedValue = "VOUCHERDETAILS"
            End If
        Else
            radVoucherStyle.SelectedValue = "VOUCHER"
        End If
        ' The system default accounts all follow one pattern. The default argument is a
        ' cc-prefixed session value, and a nonblank result fills a hidden field, a hdnDefault...
        ' hidden field and a display box.
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_ACCOUNTSRECEIVABLE", HttpContext.Current.Session("ccARAccount"))
        If strAccountID <> "" Then
            hdnAccountReceivable.Value = strAccountID.Trim
            ' Both hidden fields receive the same trimmed ID, so at load the two always start
            ' equal.
            hdnDefaultAccountReceivable.Value = strAccountID.Trim
            txtAccountReceivable.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_ACCOUNTSPAYABLE", HttpContext.Current.Session("ccAPAccount"))
        If strAccountID <> "" Then
            hdnAccountsPayable.Value = strAccountID.Trim
            hdnDefaultAccountsPayable.Value = strAccountID.Trim
            txtAccountsPayable.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS", HttpContext.Current.Session("ccUnDepositedFundAccount"))
        If strAccountID <> "" Then
            hdnUndepositedFunds.Value = strAccountID.Trim
            hdnDefaultUndepositedFunds.Value = strAccountID.Trim
            txtUndepositedFunds.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_INCOMEACCOUNT", HttpContext.Current.Session("ccDefaultIncomeAccount"))
        If strAccountID <> "" Then
            hdnIncomeAccount.Value = strAccountID.Trim
            hdnDefaultIncomeAccount.Value = strAccountID.Trim
            txtIncomeAccount.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_EXPENSEACCOUNT", HttpContext.Current.Session("ccDefaultExpenseAccount"))
        If strAccountID <> "" Then
            hdnExpenseAccount.Value = strAccountID.Trim
            hdnDefaultExpenseAccount.Value = strAccountID.Trim

            txtExpenseAccount.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_RETAINERANDLIABILITYACCOUNT", HttpContext.Current.Session("ccDefaultRetainerLiabilityAccount"))
        If strAccountID <> "" Then
            hdnRnLAccount.Value = strAccountID.Trim
            hdnDefaultRnLAccount.Value = strAccountID.Trim
            txtRnLAccount.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_MSTP", HttpContext.Current.Session("ccMainServiceTaxAccount"))
        If strAccountID <> "" Then
            hdnMainServiceTP.Value = strAccountID.Trim
            hdnDefaultMainServiceTP.Value = strAccountID.Trim
            txtMainServiceTP.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_METP", HttpContext.Current.Session("ccMainExpenseTaxAccount"))
        If strAccountID <> "" Then
            hdnMaineExpenseTP.Value = strAccountID.Trim
            hdnDefaultMaineExpenseTP.Value = strAccountID.Trim
            txtMaineExpenseTP.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_STP", HttpContext.Current.Session("ccServiceTaxAccount"))
        If strAccountID <> "" Then
            hdnServiceTP.Value = strAccountID.Trim
            hdnDefaultServiceTP.Value = strAccountID.Trim
            txtServiceTP.Text = GetAccountDisplayName(strAccountID)
        End If
        strAccountID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_ETP", HttpContext.Current.Session("ccExpenseTaxAccount"))
        If strAccountID <> "" Then
            hdnExpenseTP.Value = strAccountID.Trim
            hdnDefaultExpenseTP.Value = strAccountID.Trim
            txtExpenseTP.Text = GetAccountDisplayName(strAccountID)
        End If

        ' BQL-4389
        txtInvoiceSubject.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_INV", "")
        txtInvPDFFName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_INV", "")
        txtJInvPDFFName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_JINV", "")
        ' Message bodies pass through gf_RemoveRTFFormatting before display; subjects and
        ' attachment names are shown as stored.
        txtInvoiceMessage.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGE", ""))

        ' BQL-4509
        txtStatementSubject.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_STMTS", "")
        ' The statement subject, attachment name and message follow the same split as the invoice
        ' fields above.
        txtStatmentPDFName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_STMTS", "")
        txtStatementMessage.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGESTATEMENTS", ""))

        ' BQL-3633
        txtReportsSubjectG.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_REPORTS", "")
        ' Order matters here: the purchase-order subject uses the general subject box as its
        ' default argument, so txtReportsSubjectG must be filled first. The attachment name and
        ' message below follow the same pairing.
        txtReportsSubjectPO.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_REPORTS_PO", txtReportsSubjectG.Text)
        txtReportPDFFNameG.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_REPORTS", "")
        txtReportPDFFNamePO.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_REPORTS_PO", txtReportPDFFNameG.Text)

        txtReportMessageG.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGEREPORTS", ""))
        ' The general message is already RTF-stripped, so the PO default argument is plain text,
        ' and whatever comes back is stripped again.
        txtReportMessagePO.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGEREPORTS_PO", txtReportMessageG.Text))

        txtPaymentRSubject.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_PAYMENTRECEIPT", "")
        txtPaymentRMessage.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGE_PAYMENTRECEIPT", ""))


        ' Called last, once every control above has been filled.
        fp_ChangePasswordLabels()

    End Sub

End Class
