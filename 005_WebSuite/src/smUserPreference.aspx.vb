' Fills the user preference page's controls from stored settings, reading each one with
' gf_GetSettings against the session's cnGlobal connection and the current gs_UserID. Some values
' are read from the store only when their Session entry is still Nothing, and the Session copy is
' reused after that. Other values are read again on every call and their Session entry is
' overwritten each time. Several values are only written to controls and never cached. Calendar
' server fields fall back to a global Exchange setting when the user's own value is empty. In one
' case an empty account display setting is written back as "0".
Imports BQ2017Data.sql
Imports BQ2017Data.sql.GeneralTables
Imports BQ2017Data.sql.PostFinacePeriod
Imports BQ2017Data.sql.FinancePeriod
Imports BQ2017Data.sql.MasterData
Imports BQ2017Data.sql.Transactional
Imports BQ2017Data.sql.Tasks
Imports BQ2017BIZ.BusinessLogics
Imports BQ2017Data.sql.Budgeting
Imports BQ2017Data.sql.TimeLock
Imports BQ2017Data.sql.Estimation

Imports BQ2017BIZ.Helpers
Imports BQ2017BIZ.Transactional
Imports BQ2017Data.sql.Terms

Partial Public Class UserPreference
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets every preference control on the page and several Session flags in one pass. It needs
    ''' Session("cnGlobal") and Session("gs_UserID") to be set first, because almost every read
    ''' calls ToUpper or ToString on the user ID. The time combos are filled before their saved
    ''' values are selected, so that order must stay.
    ''' </summary>
    Private Sub fp_BindControlsToPage()

        Dim strReturnNewModeTE As String = ""
        Dim strReturnNewModeEE As String = ""
        Dim strShowStartStopTime As String = ""
        Dim strAddStartTime As String = ""
        Dim strAddStopTime As String = ""
        Dim strAddIncrementTime As String = ""
        Dim strAutoFillRowCount As String = ""
        Dim strBlankDefaultValue As String = ""

        'we now need that control variabel TO GET the correct new enty method
        If Session("RBAddNewModeTE") IsNot Nothing Then
            If Session("RBAddNewModeTE") = True Then
                ichkRBAddNewModeTE.Checked = True
            Else
                ichkRBAddNewModeTE.Checked = False
            End If
        Else
            ' On the first visit the value comes from the store with a default of "1", which CBool
            ' turns into True. That Boolean is cached in Session, so later calls skip the store
            ' and use the branch above.
            Session("RBAddNewModeTE") = CBool(gf_GetSettings(Session("cnGlobal"), "RETURN_NEW_MODE_TE", "1", True, Session("gs_UserID").ToUpper))
            ichkRBAddNewModeTE.Checked = Session("RBAddNewModeTE")
        End If

        If Session("RBAddNewModeEE") IsNot Nothing Then
            If Session("RBAddNewModeEE") = True Then
                ichkRBAddNewModeEE.Checked = True
            Else
                ichkRBAddNewModeEE.Checked = False
            End If
        Else
            ' The same caching pattern as the TE flag, but with a default of "0", so with no
            ' stored value CBool gives False and the box starts unchecked.
            Session("RBAddNewModeEE") = CBool(gf_GetSettings(Session("cnGlobal"), _
                                                       "RETURN_NEW_MODE_EE", "0", True, Session("gs_UserID").ToUpper))
            ichkRBAddNewModeEE.Checked = Session("RBAddNewModeEE")
        End If

        ' Unlike the cached flags above, this setting is read from the store on every call and the
        ' Session entry is overwritten each time. A change saved elsewhere is therefore picked up
        ' the next time the page binds.
        Session("SHOW_START_STOP") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_START_STOP", "0", True, Session("gs_UserID").ToUpper))
        If Session("SHOW_START_STOP") = True Then
            chkStartStopTime.Checked = True
        Else
            chkStartStopTime.Checked = False
        End If

        'TO GET THE SETTING for Showing the Reserved Text Code for TE

        Session("ShowTax1FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_TAX1_FLD_TE", "False", True, Session("gs_UserID").ToUpper))
        ' The Session value is a Boolean after CBool, and it is compared here with the string
        ' "False". The box is left unchecked only when that comparison holds. The same test is
        ' repeated for the other five tax field flags.
        If Session("ShowTax1FieldforTE") = "False" Then
            ichkTax1FieldforTE.Checked = False
        Else
            ichkTax1FieldforTE.Checked = True
        End If

        Session("ShowTax2FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_TAX2_FLD_TE", "False", True, Session("gs_UserID").ToUpper))
        If Session("ShowTax2FieldforTE") = "False" Then
            ichkTax2FieldforTE.Checked = False
        Else
            ichkTax2FieldforTE.Checked = True
        End If

        Session("ShowTax3FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_TAX3_FLD_TE", "False", True, Session("gs_UserID").ToUpper))
        If Session("ShowTax3FieldforTE") = "False" Then
            ichkTax3FieldforTE.Checked = False
        Else
            ichkTax3FieldforTE.Checked = True
        End If

        ''check wether to show the Simple TE Autofill processes feature
        If Session("AUTOFILL_SIMPLE_TC") IsNot Nothing Then
            If (Session("AUTOFILL_SIMPLE_TC") = True) Then
                chkAutoFillSimpleTE.Checked = True
            Else
                chkAutoFillSimpleTE.Checked = False
            End If
        Else
            ' The default is "-1", which CBool converts to True, so simple autofill starts enabled
            ' when nothing has been saved.
            Session("AUTOFILL_SIMPLE_TC") = CBool(gf_GetSettings(Session("cnGlobal"), "AUTOFILL_SIMPLE_TC", "-1", True, Session("gs_UserID").ToUpper))
            chkAutoFillSimpleTE.Checked = Session("AUTOFILL_SIMPLE_TC")
        End If

        If Session("AUTOFILL_SIMPLE_ROWCOUNT") IsNot Nothing Then
            ' An empty string cached in Session falls back to selecting the value 10, which is the
            ' same as the store default on the branch below.
            If Session("AUTOFILL_SIMPLE_ROWCOUNT") <> "" Then
                ddAutoFillSimpleTECount.SelectedValue = Session("AUTOFILL_SIMPLE_ROWCOUNT")
            Else
                ddAutoFillSimpleTECount.SelectedValue = 10
            End If
        Else
            Session("AUTOFILL_SIMPLE_ROWCOUNT") = gf_GetSettings(Session("cnGlobal"), "AUTOFILL_SIMPLE_ROWCOUNT", "10", True, Session("gs_UserID").ToUpper)
            ddAutoFillSimpleTECount.SelectedValue = Session("AUTOFILL_SIMPLE_ROWCOUNT")
        End If

        If Session("NOTIFY_PROJECT_DUE_DATE") IsNot Nothing Then
            If Session("NOTIFY_PROJECT_DUE_DATE") = True Then
                chkNotifyProjectDueDate.Checked = True
            Else
                chkNotifyProjectDueDate.Checked = False
            End If
        Else
            ' This value is cached without CBool, so Session holds whatever gf_GetSettings
            ' returned. The assignment to Checked and the later "= True" test both depend on VB's
            ' implicit conversion of that value.
            Session("NOTIFY_PROJECT_DUE_DATE") = gf_GetSettings(Session("cnGlobal"), "NOTIFY_PROJECT_DUE_DATE", "0", True, Session("gs_UserID").ToUpper)
            chkNotifyProjectDueDate.Checked = Session("NOTIFY_PROJECT_DUE_DATE")
        End If

        If Session("NOTIFY_PROJECT_DUE_DATE_DAYS") IsNot Nothing Then
            If Session("NOTIFY_PROJECT_DUE_DATE_DAYS") <> "" Then
                ' The cached value is used as a list position, not as an item value. For example,
                ' the default "7" selects the eighth entry, whatever that entry's text is.
                ddNotifyProjectDueDate.SelectedIndex = Session("NOTIFY_PROJECT_DUE_DATE_DAYS")
            Else
                ddNotifyProjectDueDate.SelectedIndex = 7
            End If
        Else
            Session("NOTIFY_PROJECT_DUE_DATE_DAYS") = gf_GetSettings(Session("cnGlobal"), "NOTIFY_PROJECT_DUE_DATE_DAYS", "7", True, Session("gs_UserID").ToUpper)
            ddNotifyProjectDueDate.SelectedIndex = Session("NOTIFY_PROJECT_DUE_DATE_DAYS")
        End If

        Session("ShowTax1FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_TAX1_FLD_EE", "False", True, Session("gs_UserID").ToUpper))
        If Session("ShowTax1FieldforEE") = "False" Then
            ichkTax1FieldforEE.Checked = False
        Else
            ichkTax1FieldforEE.Checked = True
        End If

        Session("ShowTax2FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_TAX2_FLD_EE", "False", True, Session("gs_UserID").ToUpper))
        If Session("ShowTax2FieldforEE") = "False" Then
            ichkTax2FieldforEE.Checked = False
        Else
            ichkTax2FieldforEE.Checked = True
        End If

        Session("ShowTax3FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_TAX3_FLD_EE", "False", True, Session("gs_UserID").ToUpper))
        If Session("ShowTax3FieldforEE") = "False" Then
            ichkTax3FieldforEE.Checked = False
        Else
            ichkTax3FieldforEE.Checked = True
        End If

        ' Per-user notification keys are built as the upper-cased user ID plus a suffix, and they
        ' are read with the fourth argument set to False. The result is assigned straight to
        ' Checked, so the default "0" leaves the box unchecked.
        chkMySubmittedBudget.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_BUDGET_APPREJ", "0", False, Session("gs_UserID").ToUpper)
        chkMySubmittedEstimate.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_ESTIMATE_APPREJ", "0", False, Session("gs_UserID").ToUpper)
        chkMeSubmittedBudget.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_BUDGET_VIA_EMAIL", "0", False, Session("gs_UserID").ToUpper)
        chkMeSubmittedEstimate.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_ESTIMATE_VIA_EMAIL", "0", False, Session("gs_UserID").ToUpper)


        ' The six EE and six TE "other field" flags are reread on every call and stored in Session
        ' as Booleans. The default "0" means each one is hidden until it is saved as on.
        Session("ShowOther1FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER1_FLD_EE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther1FieldforEE.Checked = Session("ShowOther1FieldforEE")

        Session("ShowOther2FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER2_FLD_EE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther2FieldforEE.Checked = Session("ShowOther2FieldforEE")

        Session("ShowOther3FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER3_FLD_EE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther3FieldforEE.Checked = Session("ShowOther3FieldforEE")

        Session("ShowOther4FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER4_FLD_EE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther4FieldforEE.Checked = Session("ShowOther4FieldforEE")

        Session("ShowOther5FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER5_FLD_EE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther5FieldforEE.Checked = Session("ShowOther5FieldforEE")

        Session("ShowOther6FieldforEE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER6_FLD_EE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther6FieldforEE.Checked = Session("ShowOther6FieldforEE")

        Session("ShowOther1FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER1_FLD_TE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther1FieldforTE.Checked = Session("ShowOther1FieldforTE")

        Session("ShowOther2FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER2_FLD_TE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther2FieldforTE.Checked = Session("ShowOther2FieldforTE")

        Session("ShowOther3FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER3_FLD_TE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther3FieldforTE.Checked = Session("ShowOther3FieldforTE")

        Session("ShowOther4FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER4_FLD_TE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther4FieldforTE.Checked = Session("ShowOther4FieldforTE")

        Session("ShowOther5FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER5_FLD_TE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther5FieldforTE.Checked = Session("ShowOther5FieldforTE")

        Session("ShowOther6FieldforTE") = CBool(gf_GetSettings(Session("cnGlobal"), "SHOW_OTHER6_FLD_TE", "0", True, Session("gs_UserID").ToUpper))
        chkbOther6FieldforTE.Checked = Session("ShowOther6FieldforTE")
        ' These per-user email keys also embed the user ID in the key name. From here on, similar
        ' keys pass an empty string or the user ID as the last argument, and both forms are used
        ' below.
        chkEmailMeTEApproval.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_TNEAPPREJ_VIA_EMAIL", "0", False, Session("gs_UserID").ToUpper)
        chkEmailMeTEReject.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_TNEREJ_VIA_EMAIL", "0", False, Session("gs_UserID").ToUpper)

        chkEmailMeInvoiceApproval.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToUpper & "_NOTIFY_INV_VIA_EMAIL", "0", False, Session("gs_UserID").ToUpper)
        chkShowProjectAssignTab.Checked = gf_GetSettings(Session("cnGlobal"), "SHOW_PROJECT_ASSIGN_TAB", "0", True, Session("gs_UserID").ToUpper)
        chkNotifyViaEmail.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_VIA_EMAIL", "0", False, "")

        chkEmailMePOApproval.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_PO_VIA_EMAIL", "0", False, "")
        chkEmailMeVBApproval.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_VB_VIA_EMAIL", "0", False, "")
        ' Each stored email body passes through mdlGProc.CRTF2Text before it is shown. An empty
        ' default is passed to that call when no message has been saved.
        txtEmailBdyInvoices.Text = mdlGProc.CRTF2Text(gf_GetSettings(Session("cnGlobal"), "EMAIL_MESSAGE", "", True, UCase(Session("gs_UserID"))))
        txtEmailBdyReports.Text = mdlGProc.CRTF2Text(gf_GetSettings(Session("cnGlobal"), "EMAIL_MESSAGEREPORTS", "", True, UCase(Session("gs_UserID"))))
        txtEmailBdyStatements.Text = mdlGProc.CRTF2Text(gf_GetSettings(Session("cnGlobal"), "EMAIL_MESSAGESTATEMENTS", "", True, UCase(Session("gs_UserID"))))

        chkEmailMePTORequestApprovalReject.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_PTOAPPREJ_VIA_EMAIL", "0", False, "")

        chkEmailMePTORequestSubmitMe.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_PTO_VIA_EMAIL", "0", False, "")

        chkRememberMyLastVisitedPage.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_REMEMBER_MY_LAST_VISITED_PAGE", "0", False, "")

        chkToDoTasksAssignedToMe.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_TODO_VIA_EMAIL", "0", False, "")

        chkAllocateHoursUnitsToMe.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_ALLOCATE_VIA_EMAIL", "0", False, "")

        ' One stored code drives two checkboxes: "3" checks both, "2" checks only WS messages, and
        ' "1" checks only email. Any other value, including the default "0", falls to the Else
        ' branch and checks both.
        Dim sSendBQMessagesForNotifications As String = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "")
        If sSendBQMessagesForNotifications = "3" Then
            chkSendEmail.Checked = True
            chkSendWSMessages.Checked = True
        ElseIf sSendBQMessagesForNotifications = "2" Then
            chkSendEmail.Checked = False
            chkSendWSMessages.Checked = True
        ElseIf sSendBQMessagesForNotifications = "1" Then
            chkSendEmail.Checked = True
            chkSendWSMessages.Checked = False
        Else
            chkSendEmail.Checked = True
            chkSendWSMessages.Checked = True
        End If

        chkDefaultCurrentWeekSimpleTE.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_DEFAULT_CURRENT_WEEK", "0", False, "")

        chkEmailMeMyInvoiceStatus.Checked = gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString().ToUpper() + "_NOTIFY_INV_APPREJ", "0", False, UCase(Session("gs_UserID")))

        ' The start and stop combos are filled using the session's SSTimeIncr before any saved
        ' time is selected. Without this step the SelectedValue assignments below would have no
        ' items to match.
        mdlTimeExpense.PopulateStartTimeAndEndTimeCombos(ddStartTime, ddStopTime, Session("SSTimeIncr"), True)
        '----------------------------------------------------------------------------
        'PURPOSE - TO POPULATE THE DEFAUL VALUES FOR THE STAARTTIME and
        'ENDTIME

        '----------------------------------------------------------------------------
        strAddStartTime = gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_START_TIME_VALUE", "", True, UCase(Session("gs_UserID")))
        ' The saved start time is applied only when it is non-empty. gf_HandleMissingComboItem is
        ' called with it first, because a DropDownList throws when SelectedValue names a value
        ' that is not among its items.
        If strAddStartTime IsNot Nothing AndAlso strAddStartTime <> "" Then
            gf_HandleMissingComboItem(ddStartTime, strAddStartTime, False, True)
            ddStartTime.SelectedValue = strAddStartTime
        End If

        ' The stop time follows the same rule as the start time: it is skipped when empty and
        ' passed to gf_HandleMissingComboItem before selection.
        strAddStopTime = gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_STOP_TIME_VALUE", "", True, UCase(Session("gs_UserID")))

        If strAddStopTime IsNot Nothing AndAlso strAddStopTime <> "" Then
            gf_HandleMissingComboItem(ddStopTime, strAddStopTime, False, True)
            ddStopTime.SelectedValue = strAddStopTime
        End If

        ' The returned setting is used directly as the If condition, so it is converted to Boolean
        ' implicitly. The default "0" becomes False, which leaves the box unchecked.
        If gf_GetSettings(Session("cnGlobal"), "AUTOFILL_START_TIME_FLAG", "0", True, UCase(Session("gs_UserID"))) Then
            chkAutoFillStartTime.Checked = True
        Else
            chkAutoFillStartTime.Checked = False
        End If

        If gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_START_TIME_FLAG", "0", True, UCase(Session("gs_UserID"))) Then
            chkDefaultStartTime.Checked = True
        Else
            chkDefaultStartTime.Checked = False
        End If

        If gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_STOP_TIME_FLAG", "0", True, UCase(Session("gs_UserID"))) Then
            chkDefaultStopTime.Checked = True
        Else
            chkDefaultStopTime.Checked = False
        End If


        'Turn Autocomplete off
        Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(Session("cnGlobal"), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper))
        ' The Session flag is refreshed on every bind and then mirrored into the checkbox.
        chkAutoCompleteOff.Checked = Session("TURN_OFF_AUTOCOMPLETE")

        'set the opacity and duration for the message box
        ddMessageOpacity.SelectedValue = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), _
                                    "OPACITY", _
                                    "100", _
                                    True, Session("gs_UserID").ToString)
        ' Opacity defaults to "100" and duration to "10". These two reads pass the user ID as
        ' stored, not upper-cased as most other reads here do.
        ddMessageDuration.SelectedValue = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), _
                                            "DURATION", _
                                            "10", _
                                            True, Session("gs_UserID").ToString)

        'GET WEB SERVICE URL
        txtCalendarEmailAddress.Text = gf_GetSettings(Session("cnGlobal"), "CALENDAR_SERVER_EMAIL_ADDRESS", "", True, Session("gs_UserID").ToUpper)
        ' An empty per-user calendar address falls back to the global EXCHANGE_EMAIL_ACCOUNT
        ' setting, which is read with False and a blank user. The domain and URL fields below use
        ' the same fallback, but the login ID has none.
        If txtCalendarEmailAddress.Text = "" Then
            txtCalendarEmailAddress.Text = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EXCHANGE_EMAIL_ACCOUNT", "", False, "")
        End If

        txtLoginID.Text = gf_GetSettings(Session("cnGlobal"), "CALENDAR_SERVER_LOGIN_ID", "", True, Session("gs_UserID").ToUpper)

        txtDomain.Text = gf_GetSettings(Session("cnGlobal"), "CALENDAR_SERVER_DOMAIN", "", True, Session("gs_UserID").ToUpper)
        If txtDomain.Text = "" Then
            txtDomain.Text = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EXCHANGE_DOMAIN_NAME", "", False, "")
        End If

        txtURL.Text = gf_GetSettings(Session("cnGlobal"), "CALENDAR_SERVER_URL", "", True, Session("gs_UserID").ToUpper)
        If txtURL.Text = "" Then
            txtURL.Text = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EXCHANGE_WEB_SERVICE_URL", "", False, "")
        End If

        ' strAutoFillRowCount is reused here to hold the Exchange version. The user's
        ' CALENDAR_SERVER_VERSION is tried first, then the global EXCHANGE_VERSION. If both are
        ' empty, the version dropdown keeps its current selection.
        strAutoFillRowCount = gf_GetSettings(Session("cnGlobal"), "CALENDAR_SERVER_VERSION", "", True, Session("gs_UserID").ToUpper)
        If strAutoFillRowCount <> "" Then
            ddEWSVersion.SelectedValue = strAutoFillRowCount
        Else
            strAutoFillRowCount = gf_GetSettings(Session("cnGlobal"), "EXCHANGE_VERSION", "", False, "")
            If strAutoFillRowCount <> "" Then
                ddEWSVersion.SelectedValue = strAutoFillRowCount
            End If

        End If

        'timezone
        strAutoFillRowCount = gf_GetSettings(Session("cnGlobal"), "CALENDAR_SERVER_TIMEZONE", "", True, Session("gs_UserID").ToUpper)
        ' When no time zone is saved, the second list entry is selected by position rather than by
        ' value.
        If strAutoFillRowCount <> "" Then
            ddTimeZones.SelectedValue = strAutoFillRowCount
        Else
            ddTimeZones.SelectedIndex = 1
        End If

        ' The string "-1" is kept in ViewState, so it survives postbacks of this page rather than
        ' living in Session.
        Me.ViewState("ShowCalendarView") = "-1"


        ' strReturnNewModeEE is reused here for the account display setting. "-1" selects the
        ' first option. An empty value is written back as "0" for this user and selects the second
        ' option. Any other value also selects the second option.
        strReturnNewModeEE = gf_GetSettings(Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "", True, Session("gs_UserID").ToUpper)
        'SET THE CONTROL
        If strReturnNewModeEE = "-1" Then
            radAccountDisplay.SelectedIndex = 0
        ElseIf strReturnNewModeEE = "" Then
            gf_WriteSettings(Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "0", True, UCase(Session("gs_UserID")))
            radAccountDisplay.SelectedIndex = 1
        Else
            radAccountDisplay.SelectedIndex = 1
        End If

        ' Including sub-projects defaults to "-1", so the box starts checked when nothing has been
        ' saved.
        chkIncludeSubProjects.Checked = gf_GetSettings(Session("cnGlobal"), "INCLUDE_SUBPROJS_ON_PARENT_PROJ_SELEC", "-1", True, Session("gs_UserID").ToUpper)


        chkSortByInvoiceDatePayment.Checked = gf_GetSettings(Session("cnGlobal"), "SORT_BY_INVDATE", "0", True, Session("gs_UserID").ToUpper)

        ddCalendarViews.SelectedValue = gf_GetSettings(Session("cnGlobal"), "APPOINTMENT_DEFAULTVIEW", "", True, Session("gs_UserID").ToUpper)

        ' The reminder lead time is copied into the textbox as stored, and it shows as blank when
        ' no value exists.
        txtRemindMeDueDate.Text = gf_GetSettings(Session("cnGlobal"), "FRMREMINDER_DAYS_AHEAD", "", True, Session("gs_UserID").ToUpper)

        chkLoadRemStartUp.Checked = gf_GetSettings(Session("cnGlobal"), "GENERAL_START_REMINDER", "0", True, Session("gs_UserID").ToUpper)

    End Sub


End Class
