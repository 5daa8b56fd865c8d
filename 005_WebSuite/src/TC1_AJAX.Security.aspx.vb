Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpServerUtility
Imports System.Configuration
Imports WebSuite.WebUI


Imports Core.Sessions
Imports Core.BQWeb
Imports System.Web.Script.Serialization


Partial Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets every feature flag to its default, then, unless the user is SUPERVISOR, reads a
    ''' security string from mdlGProc.gf_GetSecuritySettings, unpacks it one character per position
    ''' into lc_ProdSecurity and clears or sets each flag from its position. The flags are kept in
    ''' Session, with two in ViewState, for the other page methods. fp_GetOtherSettings reads
    ''' giAllowToApproveTEs, so it must run after this method.
    ''' </summary>
    Private Sub fp_GetTimeCardUserSecurity(ByVal UID As String)
        ' Next slot of the array to fill. It advances by one for each character read and is reset
        ' before the second string is parsed.
        Dim Ln_PrevIndex As Short = 0 'Will Indicate where to Start With the Previous Feature
        Dim lc_UserSecurity() As Byte
        Dim lc_ProdSecurity() As Byte
        Dim ls_UserSec As String = "" 'Need to initilize this, simpily binggnes
        ' ReDim 44 gives 45 slots, indexes 0 through 44, which covers the highest position checked
        ' below.
        ReDim lc_ProdSecurity(44)
        'DEFAULT Security for everything to be accessed in the Pages.
        'This is in case we don't have access to the Security Database. We need user to be able
        'to do work without having to restart the application.
        Session("giAllowToUseTC") = True
        Session("Module_AllowToUse_SV_Only") = True
        Session("Module_AllowToUse_STC_Only") = True
        Session("giTEAllowUpdate") = True
        Session("giTEAllowDelete") = True
        Session("giTEAllowAddNew") = True
        Session("giTERUDNUrTEs") = True
        Session("giAllowToApproveTEs") = True
        Session("giAllowBN_NB") = True
        Session("giTEAllowPrint") = True
        Session("giTEAdjustDateBeyondSystemSettings") = True
        Session("gi_TEAllowBilledEdit") = True
        Session("giTEAllowMemo") = True
        Session("gi_TEShowBill_CostRates") = True
        Session("gi_TEAllowPostedEdit") = True
        Session("gi_TEAllowDescriptionEdit") = True
        Session("gi_TEAllow_RUD_EmpMNGR") = True
        Session("gi_TEAllow_OT") = True
        Session("giTEAccesTopEval") = True
        Session("gi_TEAllowApproveOwnTime") = True
        Session("giTEAllowBatchChange") = True
        Session("gi_ShowSubmitOptionsWhenSubmittingTime") = True
        Session("gi_TEShowClassification") = True
        Session("giTE_SkipEmployeeControl") = True
        Session("fbAllowCopyPate") = True
        Session("gi_TEHideCostRate") = False    'By default should be False
        Session("gi_TEShowCustom_1") = True
        Session("gi_TEShowCustom_2") = True
        Session("gi_TEShowCustom_3") = True
        Session("gi_TEShowCustom_4") = True
        Session("gi_TEShowCustom_5") = True
        Session("gi_TEShowCustom_6") = True
        Session("gi_TEAllowMarkTimeAsXtra") = True
        ' Like gi_TEHideCostRate, these five start False and are only turned on when their
        ' position holds 1.
        Session("giTE_ApplyPConEC") = False
        Session("giTE_SelfEditingOnly") = False
        ' These two are kept in ViewState rather than Session, so they last across postbacks of
        ' this page but not for the whole session.
        ViewState("giTE_HideIncomeAccount") = False
        ViewState("giTE_HideExpenseAccount") = False
        Session("gi_TEAllow_RUD_ProjMgrOnly") = False
        Session("giAllowClassificationTE") = True
        Session("giAllowEditSubmittedTE") = True

        ' SUPERVISOR keeps every default above and skips the parsing, the permission check that
        ' ends the response, and the second string entirely.
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then Exit Sub

        Dim li_Loop As Short = 0
        ' Every slot starts at 1, so any position the stored string does not reach counts as
        ' allowed. The implicit conversion turns "1" into byte 1.
        For li_Loop = 0 To lc_ProdSecurity.Length - 1
            lc_ProdSecurity(li_Loop) = "1"
        Next

        'Admin module will always return eqaul or more than the Modules


        ls_UserSec = mdlGProc.gf_GetSecuritySettings(8, UID, Session("cnGlobal"), True, False)
        ' Empty fields between pipes become 1. Replace does not overlap its matches, so a run of
        ' empty fields needs repeated passes: "1|||0" becomes "1|1||0" after the first pass and
        ' "1|1|1|0" after the second.
        ls_UserSec = ls_UserSec.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        ' A leading pipe is taken to mean there is a trailing one too, and both are cut, so
        ' "|1|0|1|" becomes "1|0|1".
        If Left(ls_UserSec, 1) = "|" Then ls_UserSec = Mid(ls_UserSec, 2, ls_UserSec.Length - 2)
        ' Step 2 reads only the even offsets, so each value must be a single character between
        ' pipes. For example, "1|0|1" fills positions 0, 1 and 2 with 1, 0 and 1.
        For li_Loop = 0 To Len(Trim(ls_UserSec)) - 1 Step 2
            Try
                ' Writing 1 first keeps the slot allowed if the next assignment fails. Positions
                ' past 44 throw, and the empty Catch ignores them.
                lc_ProdSecurity(Ln_PrevIndex) = "1"
            Catch : End Try
            Try
                ' A character that does not convert to a byte throws here, which leaves the 1
                ' written above.
                lc_ProdSecurity(Ln_PrevIndex) = ls_UserSec.Substring(li_Loop, 1)
            Catch : End Try

            Ln_PrevIndex += 1
        Next

        'Checking the Task Manager Features
        If Session("gb_SecurityOn") = True Then 'Start Checking the Security Settings for the features only when GB_SECURITYON is true
            ' Positions are applied only when gb_SecurityOn is True; otherwise every flag keeps
            ' its default. Most positions clear a flag on 0. Positions 26 and 34 to 38 instead set
            ' a flag on 1. Because unreached positions stay 1, a string too short to reach them
            ' turns those flags on.
            If lc_ProdSecurity(0) = 0 Then 'GI_VIEWALLTIME
                Session("giAllowToUseTC") = False
            End If
            If lc_ProdSecurity(1) = 0 Then 'GI_DATAENTRY
                Session("giTEAllowUpdate") = False
            End If
            If lc_ProdSecurity(2) = 0 Then  'GI_ALLOW_DELETE_TASKS
                Session("giTEAllowDelete") = False
            End If
            If lc_ProdSecurity(3) = 0 Then 'GI_ALLOWNEWROWS
                Session("giTEAllowAddNew") = False
            End If
            If lc_ProdSecurity(4) = 0 Then
                Session("giTERUDNUrTEs") = False
            End If
            If lc_ProdSecurity(6) = 0 Then  'GI_ALLOW_CHANGING_STATUS_TO_SUBMIT_APPROVE_POST
                Session("giAllowToApproveTEs") = False
            End If
            If lc_ProdSecurity(7) = 0 Then
                Session("giAllowBN_NB") = False
            End If
            If lc_ProdSecurity(8) = 0 Then
                Session("giTEAllowBatchChange") = False
            End If
            If lc_ProdSecurity(9) = 0 Then
                Session("giTEAccesTopEval") = False
            End If
            If lc_ProdSecurity(10) = 0 Then
                Session("giTEAllowPrint") = False
            End If
            If lc_ProdSecurity(11) = 0 Then
                Session("fbAllowCopyPate") = False
            End If
            If lc_ProdSecurity(12) = 0 Then
                Session("giTEAdjustDateBeyondSystemSettings") = False
            End If
            If lc_ProdSecurity(13) = 0 Then
                Session("gi_TEAllowBilledEdit") = False
            End If
            If lc_ProdSecurity(14) = 0 Then
                Session("giTEAllowMemo") = False
            End If
            If lc_ProdSecurity(15) = 0 Then
                Session("gi_TEShowBill_CostRates") = False
            End If
            If lc_ProdSecurity(16) = 0 Then
                Session("gi_TEAllowPostedEdit") = False
            End If
            If lc_ProdSecurity(17) = 0 Then
                Session("gi_TEAllowDescriptionEdit") = False
            End If
            If lc_ProdSecurity(18) = 0 Then
                Session("gi_TEAllow_RUD_EmpMNGR") = False
            End If
            If lc_ProdSecurity(19) = 0 Then
                Session("gi_TEAllow_OT") = False
            End If
            If lc_ProdSecurity(20) = 0 Then
                Session("gi_ShowSubmitOptionsWhenSubmittingTime") = False
            End If
            If lc_ProdSecurity(21) = 0 Then
                Session("gi_TEAllowApproveOwnTime") = False
            End If
            ' The test is inverted here: 1 means hide the cost rate, and this flag starts False.
            If lc_ProdSecurity(26) = 1 Then
                Session("gi_TEHideCostRate") = True
            End If
            If lc_ProdSecurity(27) = 0 Then
                Session("gi_TEShowClassification") = False
            End If
            If lc_ProdSecurity(28) = 0 Then
                ' Custom fields 1 to 3 use positions 28 to 30, while custom fields 4 to 6 use
                ' positions 39 to 41.
                Session("gi_TEShowCustom_1") = False
            End If
            If lc_ProdSecurity(29) = 0 Then
                Session("gi_TEShowCustom_2") = False
            End If
            If lc_ProdSecurity(30) = 0 Then
                Session("gi_TEShowCustom_3") = False
            End If
            If lc_ProdSecurity(31) = 0 Then
                Session("Module_AllowToUse_SV_Only") = False
            End If
            If lc_ProdSecurity(32) = 0 Then
                Session("Module_AllowToUse_STC_Only") = False
            End If

            ' Positions 34 to 38 all switch a flag on when they hold 1, like position 26.
            If lc_ProdSecurity(34) = 1 Then
                Session("giTE_ApplyPConEC") = True
            End If

            If lc_ProdSecurity(35) = 1 Then
                Session("giTE_SelfEditingOnly") = True
            End If

            If lc_ProdSecurity(36) = 1 Then
                ViewState("giTE_HideIncomeAccount") = True
            End If

            If lc_ProdSecurity(37) = 1 Then
                ViewState("giTE_HideExpenseAccount") = True
            End If

            If lc_ProdSecurity(38) = 1 Then
                Session("gi_TEAllow_RUD_ProjMgrOnly") = True
            End If

            If lc_ProdSecurity(39) = 0 Then
                Session("gi_TEShowCustom_4") = False
            End If

            If lc_ProdSecurity(40) = 0 Then
                Session("gi_TEShowCustom_5") = False
            End If

            If lc_ProdSecurity(41) = 0 Then
                Session("gi_TEShowCustom_6") = False
            End If

            If lc_ProdSecurity(42) = 0 Then
                Session("gi_TEAllowMarkTimeAsXtra") = False
            End If

            'Skip Employee Control In Time Card Page.
            'For BAS and Lite version assign this variable value to True, otherwise assig the value from database.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                ' BAS and LITE always skip employee control regardless of position 22; other
                ' flavors skip it only when position 22 is nonzero. This branch sits inside the
                ' security test, so with security off the default True stands.
                Session("giTE_SkipEmployeeControl") = True
            Else
                Session("giTE_SkipEmployeeControl") = (lc_ProdSecurity(22) <> 0)
            End If

            'Does User Also Have Access to See Classification fields on screen
            If lc_ProdSecurity(43) = 0 Then
                Session("giAllowClassificationTE") = False
            End If

            If lc_ProdSecurity(44) = 0 Then
                Session("giAllowEditSubmittedTE") = False
            End If

        End If 'GB_SECURITYON
        'Checks for PVViewTimeSheets.aspx Page Level Security on Features
        If Session("giAllowToUseTC") = False OrElse Session("Module_AllowToUse_SV_Only") = False Then
            'TimeSheet Stuff
            Response.Write(mdlGProc.gs_SecurityPermissionMessage)
            ' Response.End stops the request, so for a user blocked by either flag the second
            ' string is never read and gi_AllowProjectControl is left untouched.
            Response.End()
        End If

        'Here is the description that helps understand how teh user sipply and the data stored inside the
        'Database Field is converted to be used by the ASPX:
        '-----------------------------------------------------------------------------------------------
        '1.   ls_UserProd 
        '     - Will be converted to lc_ProdSecurity and this feild is always = to a sting of 10 numbers
        '       1 means the feature, module or project, ECetra is avaialbe. THis information comes pricily
        '       from the database and know matter what we do it will always retruned a string thast looks like
        '       1|1|0|1|1. SO it is avaialbe, avaibale, not, avaible, avaible. It means that we do not have
        '       access to 3rd feature.
        '-----------------------------------------------------------------------------------------------

        'The reason this is not as simple as the previous one is that we have a defined length possible
        'for teh which we did not have previous. So, the logic is revers. All the fields are disbled first
        'And the security settings on from the ActiveX and set and DB. But if it returns and emtpy string
        'like aboce we assume that everything is anable and that the admin doesnot care
        '-----------------------------------------------------------------------------------------------
        ReDim lc_UserSecurity(4)
        ' A second array of five slots is filled the same way from the second
        ' gf_GetSecuritySettings call, with every slot starting at 1.
        For li_Loop = 0 To lc_UserSecurity.Length - 1 ' Initialize the global and companprod string
            lc_UserSecurity(li_Loop) = "1"
        Next

        ls_UserSec = mdlGProc.gf_GetSecuritySettings(31, UID, Session("cnGlobal"), True, False)
        ' The same normalization and single-character parsing as for the first string.
        ls_UserSec = ls_UserSec.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(ls_UserSec, 1) = "|" Then ls_UserSec = Mid(ls_UserSec, 2, ls_UserSec.Length - 2)
        ' This reset is required. Left at the count from the first loop, the writes would start
        ' past slot 4 and be discarded by the empty Catch blocks.
        Ln_PrevIndex = 0
        For li_Loop = 0 To Len(Trim(ls_UserSec)) - 1 Step 2
            Try
                lc_UserSecurity(Ln_PrevIndex) = "1"
            Catch : End Try
            Try
                lc_UserSecurity(Ln_PrevIndex) = ls_UserSec.Substring(li_Loop, 1)
            Catch : End Try
            Ln_PrevIndex += 1
        Next

        ' '-----------------------------------------------------------------------------------------------

        If lc_UserSecurity(0) = 0 Then 'Enable Task Manager
            ' This method never sets gi_AllowProjectControl to True. A 0 at position 0 or 1 clears
            ' it; otherwise it keeps whatever the session already held.
            Session("gi_AllowProjectControl") = False
        End If
        If lc_UserSecurity(1) = 0 Then 'Enable Cost Sales
            Session("gi_AllowProjectControl") = False
        End If

    End Sub

    ''' <summary>
    ''' Loads display and entry settings through mdlGProc.gf_GetSettings into Session and ViewState
    ''' and shows, hides or enables the matching controls. Calls that pass True also pass the
    ''' upper-cased user ID; the rest pass False and an empty string. CBool turns string results
    ''' into Booleans, so "0" and "False" both give False.
    ''' </summary>
    Private Sub fp_GetOtherSettings()
        Dim ls_SortField As String
        Dim ls_TCSVDisplaySettings As String
        Dim ls_UserProd As String
        Dim la_TCSVDisplaySettings() As String
        Dim Ex As Exception
        ' The upper-cased user ID is passed to the per-user settings lookups below.
        ls_UserProd = UCase(Session("gs_UserID"))
        'Examines whether or not to turn off the History Box
        If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then Session("TURN_OFF_AUTOCOMPLETE") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper, False))

        'Setting Defined in Marketing Services
        ls_SortField = mdlGProc.gf_GetSettings(Session("cnGlobal"), "TCSV_GRID_SORTFLD", "TEDate", True, ls_UserProd, False)
        ' The sort field is stored as a ready clause with a trailing space, for example "ORDER BY
        ' TEDate " for the default.
        Session("TCSV_OrderBy") = "ORDER BY " & ls_SortField & " "

        Session("TCSV_EmployeeListSortField") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "TCSV_EMP_SORTFLD", "EmployeeID", True, ls_UserProd, False)
        Session("TCSV_ProjectListSortField") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "TCSV_PROJ_SORTFLD", "ProjectID", True, ls_UserProd, False)
        Session("TCSV_ActivityListSortField") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "TCSV_ACTIVITY_SORTFLD", "ActivityID", True, ls_UserProd, False)
        Session("ShowVendors") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_VENDORS", "True", True, ls_UserProd, False))
        Session("RBAddNewModeTE") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "RETURN_NEW_MODE_TE", "True", True, ls_UserProd, False))


        Session("ShowTax1FieldforTE") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_TAX1_FLD_TE", "False", True, ls_UserProd, False))

        ' A shown field uses Visible True. A hidden text box is hidden through its CSS style while
        ' its label gets Visible False, so the box still renders and the label does not.
        If Session("ShowTax1FieldforTE") = True Then
            txtTETax1.Visible = True
            lblTETax1.Visible = True
        Else
            mdlWebUI.SetVisibilityCssStyle(txtTETax1, False)
            lblTETax1.Visible = False
        End If

        Session("ShowTax2FieldforTE") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_TAX2_FLD_TE", "False", True, ls_UserProd, False))
        If Session("ShowTax2FieldforTE") = True Then
            txtTETax2.Visible = True
            lblTETax2.Visible = True
        Else
            mdlWebUI.SetVisibilityCssStyle(txtTETax2, False)
            lblTETax2.Visible = False
        End If

        Session("ShowTax3FieldforTE") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_TAX3_FLD_TE", "False", True, ls_UserProd, False))
        If Session("ShowTax3FieldforTE") = True Then
            txtTETax3.Visible = True
            lblTETax3.Visible = True
        Else
            mdlWebUI.SetVisibilityCssStyle(txtTETax3, False)
            lblTETax3.Visible = False
        End If


        ' This reads the flag that fp_GetTimeCardUserSecurity sets, so the checkbox state is
        ' correct only once that method has run.
        If Session("giAllowToApproveTEs") = True Then
            chkApproved.Enabled = True
        Else
            chkApproved.Enabled = False
        End If

        ' Neither call passes a user ID. A hours default to shown and B hours to hidden.
        Session("ShowAHrs") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_A_HRS", "True", False, "", False))
        Session("ShowBHrs") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_B_HRS", "False", False, "", False))

        If Session("ShowAHrs") = False Then
            ' When one box has display style none, fp_Save copies the visible box's hours into it,
            ' so both boxes carry the same value when one is hidden this way.
            mdlWebUI.SetVisibilityCssStyle(txtaHours, False)
            lblaHours.Visible = False
        End If

        If Session("ShowBHrs") = False Then
            mdlWebUI.SetVisibilityCssStyle(txtTEHours, False)
            lblTEHours.Visible = False
        End If

        Session("DoNotShowTotalsSys") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_TOTALS_SYS", "False", False, "", False))
        ' Kept as the returned string and not converted to a number.
        Session("MaximumRecords") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "MAX_RECORDS", "10000", False, "", False)

        'VBS #86 getting the First Weekday from AM Settings and not MS Settings
        Session("UseProjectCtrl") = True

        ' Project control is looked up only when viewing by index 1 with a value entered;
        ' otherwise UseProjectCtrl stays True. At this point cmbViewBy still has its selection
        ' from before the saved display settings below are applied.
        If cmbViewBy.SelectedIndex = 1 AndAlso txtEmpProj.Text <> "" Then
            Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(txtEmpProj.Text.Trim, Session("cnGlobal"))
        End If

        ' The default is the current culture's name for DayNames(0), which is Sunday, in that
        ' culture's language. Both day settings are converted to numbers by mdlGProc helpers.
        Session("FirstDayOfWeek") = mdlGProc.gf_ConvertWeekDayToNumber(mdlGProc.gf_GetSettings(Session("cnGlobal"), "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, "", False))
        Session("FirstDayOfBiWeek") = mdlGProc.gf_ConvertBiWeekDayToNumber(mdlGProc.gf_GetSettings(Session("cnGlobal"), "BIWEEKLY_BIWEEKLYSTARTDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, "", False))
        Session("MinTimeIncrement") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_TIMEINCR", "0.25", False, "", False)
        ' The setting is held in US decimal format ("0.25" by default) and converted to the
        ' culture's decimal format before it is stored.
        Session("MinTimeIncrement") = mdlGProc.gf_ConvertUSNumToGlobalDecimal(Session("MinTimeIncrement")) 'Country Support
        Session("SSTimeIncr") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_SSTIMEINCR", "15", False, "", False)
        ' The date-entry limits default to 365 in each direction and stay strings.
        Session("DATE_ENT_OLDER") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_TEDATELIMIT", "365", False, "", False)
        Session("DATE_ENT_GREATER") = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_TEDATELIMITFORWARD", "365", False, "", False)

        Session("SHOW_START_STOP") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_START_STOP", "0", True, ls_UserProd, False))
        Session("AUTOFILL_START_TIME_FLAG") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "AUTOFILL_START_TIME_FLAG", "0", True, ls_UserProd, False))
        Session("DEFAULT_TC_START_TIME_FLAG") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_START_TIME_FLAG", "0", True, ls_UserProd, False))
        Session("DEFAULT_TC_STOP_TIME_FLAG") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_STOP_TIME_FLAG", "0", True, ls_UserProd, False))

        Session("AllowNegTE") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_ALLOW_NEGATIVE_ENTRY", "0", False, "", False))

        ' Display settings and filters
        ls_TCSVDisplaySettings = mdlGProc.gf_GetSettings(Session("cnGlobal"), "TCSV_DisplaySettings", "0", True, ls_UserProd, False)
        ' The settings are comma-separated and are applied only when there are four or more
        ' values, since UBound above 2 means at least four. The default "0" gives one value and
        ' changes nothing.
        la_TCSVDisplaySettings = Split(ls_TCSVDisplaySettings, ",")
        If UBound(la_TCSVDisplaySettings) > 2 Then
            ' Index 0 sets the view. Indexes 7 and 8 may be absent, and the Catch then leaves the
            ' remaining checkbox as it was; with eight values, chkFilters is set and
            ' chkMatchByName is not.
            cmbViewBy.SelectedIndex = CInt(la_TCSVDisplaySettings(0))
            Try
                chkFilters.Checked = CBool(la_TCSVDisplaySettings(7))
                chkMatchByName.Checked = CBool(la_TCSVDisplaySettings(8))
            Catch Ex
            End Try
        End If

        ' These are per-user preferences for the six custom fields, all defaulting to False. They
        ' are kept in ViewState, separate from the gi_TEShowCustom security flags.
        ViewState("ShowCustomTE_1_UserPref") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER1_FLD_TE", "False", True, ls_UserProd, False))
        ViewState("ShowCustomTE_2_UserPref") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER2_FLD_TE", "False", True, ls_UserProd, False))
        ViewState("ShowCustomTE_3_UserPref") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER3_FLD_TE", "False", True, ls_UserProd, False))
        ViewState("ShowCustomTE_4_UserPref") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER4_FLD_TE", "False", True, ls_UserProd, False))
        ViewState("ShowCustomTE_5_UserPref") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER5_FLD_TE", "False", True, ls_UserProd, False))
        ViewState("ShowCustomTE_6_UserPref") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER6_FLD_TE", "False", True, ls_UserProd, False))

        ' fp_SaveClick uses this flag to allow saves only under the user's own ID. fp_Save uses
        ' the next flag to check the entry date against the project start date.
        ViewState("DCAA_Compliant") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "GENERAL_CMPT", "0", False, "", False))

        ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", False, "", False))

    End Sub

End Class
