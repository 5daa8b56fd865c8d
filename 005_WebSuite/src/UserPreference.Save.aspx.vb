' Saves the user preference page: it reads the page's checkboxes, drop-downs and text boxes and
' writes each choice to the settings store through gf_WriteSettings. Every write uses the
' connection kept in Session("cnGlobal") and the user ID from Session("gs_UserID"), so both must
' be set before the routine runs. Many choices are also copied into session keys, so the running
' session reflects them at once. The order is fixed: display and time-entry options, notification
' flags, message and calendar defaults, a success script and log entry, a calendar password check,
' calendar server and time-zone settings, and finally fp_SaveEMailSettings. A failed password
' check stops the routine after the earlier settings have already been written.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web.UI.HtmlControls
Imports System.Configuration


Partial Public Class UserPreference
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs the whole save and returns nothing; it reports only through a client script, alert
    ''' boxes and the settings it writes. Each setting is a separate call with no shared
    ''' transaction, so an exception partway through leaves earlier keys updated and later ones
    ''' untouched. Flag formats vary by key: some store "1"/"0", some "-1"/"0" (the VB integer form
    ''' of True/False) and some "True"/"False". Any reader of a key must expect the format written
    ''' here.
    ''' </summary>
    Private Sub fp_SaveSettings()
        'This function will save the users settings

        '****Get all the values from the form
        Dim a, d, e, i, l, s As String

        '*********************************************
        'save the users setting for the return to Edit mode on T&E, like the GUI steps
        '*********************************************
        If ichkRBAddNewModeTE.Checked = True Then
            ' Generic key name, user ID passed separately and fourth argument True. This is the
            ' usual form for settings that are also mirrored into the session. The session flag is
            ' set next to the write, so the current session matches the stored value without
            ' reading it back.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "RETURN_NEW_MODE_TE", "1", True, UCase(Session("gs_UserID")), False)
            Session("RBAddNewModeTE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "RETURN_NEW_MODE_TE", "0", True, UCase(Session("gs_UserID")), False)
            Session("RBAddNewModeTE") = False
        End If

        '****Show Start and Stop Time
        If chkStartStopTime.Checked = True Then
            ' Stored as "1"/"0" while the session holds a real Boolean, so the store and the
            ' session hold different types for the same choice.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_START_STOP", "1", True, UCase(Session("gs_UserID")), False)
            Session("SHOW_START_STOP") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_START_STOP", "0", True, UCase(Session("gs_UserID")), False)
            Session("SHOW_START_STOP") = False
        End If
        '*********************************************
        'save the users setting for the return to Edit mode on E&E, like the GUI steps
        '*********************************************
        If ichkRBAddNewModeEE.Checked = True Then
            ' EE counterpart of the T&E return-mode flag above, with the same "1"/"0" encoding and
            ' a Boolean in the session.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "RETURN_NEW_MODE_EE", "1", True, UCase(Session("gs_UserID")), False)
            Session("RBAddNewModeEE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "RETURN_NEW_MODE_EE", "0", True, UCase(Session("gs_UserID")), False)
            Session("RBAddNewModeEE") = False
        End If
        '*********************************************
        'save the users setting for the Auto Fill Number of Rows for Simple Interface, like the GUI steps
        '*********************************************
        d = ddAutoFillSimpleTECount.SelectedValue
        ' An empty selected value falls back to "10" in both the store and the session, so this
        ' branch never leaves an empty row count in the session.
        If d <> "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTOFILL_SIMPLE_ROWCOUNT", d, True, UCase(Session("gs_UserID")), False)
            Session("AUTOFILL_SIMPLE_ROWCOUNT") = d
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTOFILL_SIMPLE_ROWCOUNT", "10", True, UCase(Session("gs_UserID")), False)
            Session("AUTOFILL_SIMPLE_ROWCOUNT") = "10"
        End If

        '*********************************************
        'save the users setting for the Auto Fill Time Card Information for Simple Interface, like the GUI steps
        '*********************************************

        Session("AUTOFILL_SIMPLE_TC") = True
        '***** New way of doing this
        If chkAutoFillSimpleTE.Checked = True Then
            ' Uses "-1"/"0" rather than "1"/"0". Whichever branch runs replaces the True placed in
            ' the session just above.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTOFILL_SIMPLE_TC", "-1", True, UCase(Session("gs_UserID")), False)
            Session("AUTOFILL_SIMPLE_TC") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTOFILL_SIMPLE_TC", "0", True, UCase(Session("gs_UserID")), False)
            Session("AUTOFILL_SIMPLE_TC") = False
        End If


        '*********************************************
        'save the users setting for the show and hide tax1 field, like the GUI steps
        '*********************************************
        If ichkTax1FieldforTE.Checked = True Then
            ' The tax flags store the words "True"/"False", unlike the numeric flags above. The
            ' session key (ShowTax1FieldforTE) is spelled differently from the stored key
            ' (SHOW_TAX1_FLD_TE).
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX1_FLD_TE", "True", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax1FieldforTE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX1_FLD_TE", "False", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax1FieldforTE") = False
        End If


        '*********************************************
        'save the users setting for the show and hide tax2 field, like the GUI steps
        '*********************************************
        If ichkTax2FieldforTE.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX2_FLD_TE", "True", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax2FieldforTE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX2_FLD_TE", "False", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax2FieldforTE") = False
        End If

        '*********************************************
        'save the users setting for the show and hide tax3 field, like the GUI steps
        '*********************************************
        If ichkTax3FieldforTE.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX3_FLD_TE", "True", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax3FieldforTE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX3_FLD_TE", "False", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax3FieldforTE") = False
        End If

        '*********************************************
        'save the users setting for the show and hide tax1 field, like the GUI steps
        '*********************************************
        If ichkTax1FieldforEE.Checked = True Then
            ' The same three tax flags again for the EE side, each with its own stored key and
            ' session key.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX1_FLD_EE", "True", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax1FieldforEE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX1_FLD_EE", "False", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax1FieldforEE") = False
        End If


        '*********************************************
        'save the users setting for the show and hide tax2 field, like the GUI steps
        '*********************************************
        If ichkTax2FieldforEE.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX2_FLD_EE", "True", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax2FieldforEE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX2_FLD_EE", "False", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax2FieldforEE") = False
        End If

        '*********************************************
        'save the users setting for the show and hide tax3 field, like the GUI steps
        '*********************************************
        If ichkTax3FieldforEE.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX3_FLD_EE", "True", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax3FieldforEE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_TAX3_FLD_EE", "False", True, UCase(Session("gs_UserID")), False)
            Session("ShowTax3FieldforEE") = False
        End If

        '*********************************************
        'save the users setting for the show and hide other1 field, like the GUI steps
        '*********************************************
        If chkbOther1FieldforEE.Enabled = True Then
            ' A disabled checkbox is skipped entirely: neither the stored value nor the session
            ' flag is written, so whatever was there before this save is kept. Example: if Other1
            ' for EE is disabled and was last saved as "1", it stays "1" even when the box now
            ' shows unchecked.
            If chkbOther1FieldforEE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER1_FLD_EE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther1FieldforEE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER1_FLD_EE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther1FieldforEE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other2 field, like the GUI steps
        '*********************************************
        If chkbOther2FieldforEE.Enabled = True Then
            ' Same enabled-then-checked test as Other1; the stored value is "1"/"0" and the
            ' session gets a Boolean.
            If chkbOther2FieldforEE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER2_FLD_EE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther2FieldforEE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER2_FLD_EE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther2FieldforEE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other3 field, like the GUI steps
        '*********************************************
        If chkbOther3FieldforEE.Enabled = True Then
            If chkbOther3FieldforEE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER3_FLD_EE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther3FieldforEE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER3_FLD_EE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther3FieldforEE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other4 field, like the GUI steps
        '*********************************************
        If chkbOther4FieldforEE.Enabled = True Then
            If chkbOther4FieldforEE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER4_FLD_EE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther4FieldforEE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER4_FLD_EE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther4FieldforEE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other5 field, like the GUI steps
        '*********************************************
        If chkbOther5FieldforEE.Enabled = True Then
            If chkbOther5FieldforEE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER5_FLD_EE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther5FieldforEE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER5_FLD_EE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther5FieldforEE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other6 field, like the GUI steps
        '*********************************************
        If chkbOther6FieldforEE.Enabled = True Then
            If chkbOther6FieldforEE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER6_FLD_EE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther6FieldforEE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER6_FLD_EE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther6FieldforEE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other1 field, like the GUI steps
        '*********************************************
        If chkbOther1FieldforTE.Enabled = True Then
            ' The TE set repeats the EE pattern for the six Other fields. Again, each is written
            ' only when its box is enabled.
            If chkbOther1FieldforTE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER1_FLD_TE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther1FieldforTE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER1_FLD_TE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther1FieldforTE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other2 field, like the GUI steps
        '*********************************************
        If chkbOther2FieldforTE.Enabled = True Then
            If chkbOther2FieldforTE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER2_FLD_TE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther2FieldforTE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER2_FLD_TE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther2FieldforTE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other3 field, like the GUI steps
        '*********************************************
        If chkbOther3FieldforTE.Enabled = True Then
            If chkbOther3FieldforTE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER3_FLD_TE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther3FieldforTE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER3_FLD_TE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther3FieldforTE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other4 field, like the GUI steps
        '*********************************************
        If chkbOther4FieldforTE.Enabled = True Then
            If chkbOther4FieldforTE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER4_FLD_TE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther4FieldforTE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER4_FLD_TE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther4FieldforTE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other5 field, like the GUI steps
        '*********************************************
        If chkbOther5FieldforTE.Enabled = True Then
            If chkbOther5FieldforTE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER5_FLD_TE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther5FieldforTE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER5_FLD_TE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther5FieldforTE") = False
            End If
        End If

        '*********************************************
        'save the users setting for the show and hide other6 field, like the GUI steps
        '*********************************************
        If chkbOther6FieldforTE.Enabled = True Then
            If chkbOther6FieldforTE.Checked = True Then
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER6_FLD_TE", "1", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther6FieldforTE") = True
            Else
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_OTHER6_FLD_TE", "0", True, UCase(Session("gs_UserID")), False)
                Session("ShowOther6FieldforTE") = False
            End If
        End If


        '*********************************************
        'save the users setting for the Notify via email on Timecards Approval
        '*********************************************
        If chkEmailMeTEApproval.Checked = True Then
            ' From here many notification keys carry the upper-cased user ID as a prefix, and the
            ' fourth argument is False. For example, user ID abc gives
            ' ABC_NOTIFY_TNEAPPREJ_VIA_EMAIL. These notification settings are not copied into the
            ' session.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_NOTIFY_TNEAPPREJ_VIA_EMAIL", "-1", False, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_NOTIFY_TNEAPPREJ_VIA_EMAIL", "0", False, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting for the Notify via email on Timecards Reject
        '*********************************************
        If chkEmailMeTEReject.Checked = True Then
            ' The reject notice has its own key, separate from the approval key above, so the two
            ' boxes are saved independently.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_NOTIFY_TNEREJ_VIA_EMAIL", "-1", False, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_NOTIFY_TNEREJ_VIA_EMAIL", "0", False, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting for the Notify via email on Invoices Approval
        '*********************************************
        If chkEmailMeInvoiceApproval.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_NOTIFY_INV_VIA_EMAIL", "-1", False, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_NOTIFY_INV_VIA_EMAIL", "0", False, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting for "Show Project Assignment Tab", like the GUI steps
        '*********************************************
        If chkShowProjectAssignTab.Checked = True Then
            ' Back to the generic key with the user ID passed separately. It is stored only, with
            ' no session copy.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_PROJECT_ASSIGN_TAB", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SHOW_PROJECT_ASSIGN_TAB", "0", True, UCase(Session("gs_UserID")), False)
        End If


        If chkNotifyViaEmail.Checked = True Then
            ' This group builds the prefix with ToString.ToUpper, which throws a
            ' NullReferenceException if Session("gs_UserID") is missing. It also passes an empty
            ' user argument instead of the upper-cased ID.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_VIA_EMAIL", "0", False, "", False)
        End If
        ' PO and vendor bill approval notices use the same prefixed-key form, with one key per
        ' checkbox.
        If chkEmailMePOApproval.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_PO_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_PO_VIA_EMAIL", "0", False, "", False)
        End If
        '*****Vendor Bill
        If chkEmailMeVBApproval.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_VB_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_VB_VIA_EMAIL", "0", False, "", False)
        End If

        ' The three email body texts are saved trimmed. An empty box is passed as an empty string
        ' rather than skipped.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGE", txtEmailBdyInvoices.Text.Trim(), True, UCase(Session("gs_UserID")), False)
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGEREPORTS", txtEmailBdyReports.Text.Trim(), True, UCase(Session("gs_UserID")), False)
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGESTATEMENTS", txtEmailBdyStatements.Text.Trim(), True, UCase(Session("gs_UserID")), False)

        ' The approve/reject box writes the _NOTIFY_PTOAPPREJ_VIA_EMAIL key, and the submit box
        ' writes _NOTIFY_PTO_VIA_EMAIL.
        If chkEmailMePTORequestApprovalReject.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_PTOAPPREJ_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_PTOAPPREJ_VIA_EMAIL", "0", False, "", False)
        End If
        If chkEmailMePTORequestSubmitMe.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_PTO_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_PTO_VIA_EMAIL", "0", False, "", False)
        End If
        If chkToDoTasksAssignedToMe.Checked = True Then
            ' Unlike its neighbours, this key is written with the fourth argument True while still
            ' carrying the user ID prefix and an empty user argument.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_TODO_VIA_EMAIL", "-1", True, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_TODO_VIA_EMAIL", "0", True, "", False)
        End If
        If chkAllocateHoursUnitsToMe.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_ALLOCATE_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_ALLOCATE_VIA_EMAIL", "0", False, "", False)
        End If

        ' Two checkboxes fold into one code: email counts 1 and the second messaging option counts
        ' 2. Both checked gives 3, messages only gives 2, email only gives 1 and neither gives 0.
        ' The both-checked case must be tested first; otherwise the single-box branches would
        ' catch it and store 1 or 2.
        If chkSendEmail.Checked And chkSendWSMessages.Checked Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "3", False, "", False)
        ElseIf chkSendWSMessages.Checked Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "2", False, "", False)
        ElseIf chkSendEmail.Checked Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "", False)
        End If

        If chkRememberMyLastVisitedPage.Checked = True Then
            ' Per-user prefixed key; "-1" when checked, "0" otherwise.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_REMEMBER_MY_LAST_VISITED_PAGE", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_REMEMBER_MY_LAST_VISITED_PAGE", "0", False, "", False)
        End If


        If chkDefaultCurrentWeekSimpleTE.Checked = True Then
            ' Default-to-current-week flag for the simple interface, stored under the user ID
            ' prefix with no session copy.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_DEFAULT_CURRENT_WEEK", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_DEFAULT_CURRENT_WEEK", "0", False, "", False)
        End If

        '*********************************************
        'save the users setting for the Notify via email for Project Due Date, like the GUI steps
        '*********************************************
        Session("NOTIFY_PROJECT_DUE_DATE") = True
        '*****
        If chkNotifyProjectDueDate.Checked = True Then
            ' The session flag was set True just above; this branch replaces it with the actual
            ' choice.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "NOTIFY_PROJECT_DUE_DATE", "-1", True, UCase(Session("gs_UserID")), False)
            Session("NOTIFY_PROJECT_DUE_DATE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "NOTIFY_PROJECT_DUE_DATE", "0", True, UCase(Session("gs_UserID")), False)
            Session("NOTIFY_PROJECT_DUE_DATE") = False
        End If

        ' SelectedIndex is the zero-based position, not the item's value, and it is turned into
        ' text on assignment. Picking the fourth entry stores "3". With no item selected the index
        ' is -1, and that text is what the next line compares.
        e = ddNotifyProjectDueDate.SelectedIndex
        If e <> "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "NOTIFY_PROJECT_DUE_DATE_DAYS", e, True, UCase(Session("gs_UserID")), False)
            ' The same text goes to the session. When e is empty, both the store and the session
            ' get "7" instead.
            Session("NOTIFY_PROJECT_DUE_DATE_DAYS") = e
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "NOTIFY_PROJECT_DUE_DATE_DAYS", "7", True, UCase(Session("gs_UserID")), False)
            Session("NOTIFY_PROJECT_DUE_DATE_DAYS") = "7"
        End If

        '*********************************************
        'save the users setting for the Notify via email on the status of my invoices, like the GUI steps
        '*********************************************
        If chkEmailMeMyInvoiceStatus.Checked = True Then
            ' Prefixed key, but unlike the budget and estimate keys below, the upper-cased user ID
            ' is also passed as the user argument.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_INV_APPREJ", "-1", False, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_INV_APPREJ", "0", False, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting for the Notify via email on my submitted budgets, like the GUI steps
        '*********************************************
        If chkMySubmittedBudget.Checked = True Then
            ' The chkMySubmitted boxes map to the _APPREJ keys and the chkMeSubmitted boxes map to
            ' the _VIA_EMAIL keys, so budget and estimate each have two independent settings.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_BUDGET_APPREJ", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_BUDGET_APPREJ", "0", False, "", False)
        End If

        '*********************************************
        'save the users setting for the Notify via email on my submitted estimates, like the GUI steps
        '*********************************************
        If chkMySubmittedEstimate.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_ESTIMATE_APPREJ", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_ESTIMATE_APPREJ", "0", False, "", False)
        End If

        '*********************************************
        'save the users setting for the Notify via email on budgets submitted to me, like the GUI steps
        '*********************************************
        If chkMeSubmittedBudget.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_BUDGET_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_BUDGET_VIA_EMAIL", "0", False, "", False)
        End If

        '*********************************************
        'save the users setting for the Notify via email on estimates submitted to me, like the GUI steps
        '*********************************************
        If chkMeSubmittedEstimate.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_ESTIMATE_VIA_EMAIL", "-1", False, "", False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), Session("gs_UserID").ToString.ToUpper & "_NOTIFY_ESTIMATE_VIA_EMAIL", "0", False, "", False)
        End If

        '*********************************************
        'save the users setting for the time entry default Start Time and Stop Time, like the GUI steps
        '*********************************************
        i = ddStartTime.SelectedValue.ToString
        ' An empty start time writes nothing, so the previously stored default start time is left
        ' as it was. There is no fallback value here, unlike the row count above.
        If i <> "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_START_TIME_VALUE", i, True, UCase(Session("gs_UserID")), False)
        End If

        l = ddStopTime.SelectedValue.ToString
        If l <> "" Then
            ' Same rule for the stop time: written only when a value is selected.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_STOP_TIME_VALUE", l, True, UCase(Session("gs_UserID")), False)
        End If

        If chkAutoFillStartTime.Checked = True Then
            ' This flag and the two default-time flags below are written whether or not a time
            ' value was chosen above. A flag can therefore be stored as "-1" while its time value
            ' was skipped.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTOFILL_START_TIME_FLAG", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTOFILL_START_TIME_FLAG", "0", True, UCase(Session("gs_UserID")), False)
        End If

        If chkDefaultStartTime.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_START_TIME_FLAG", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_START_TIME_FLAG", "0", True, UCase(Session("gs_UserID")), False)
        End If

        If chkDefaultStopTime.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_STOP_TIME_FLAG", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_STOP_TIME_FLAG", "0", True, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting for Turn Off Auto Complete, like the GUI steps
        '*********************************************
        If chkAutoCompleteOff.Checked = True Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "TURN_OFF_AUTOCOMPLETE", "-1", True, UCase(Session("gs_UserID")), False)
            ' Mirrored into the session as a Boolean, while the store gets "-1"/"0".
            Session("TURN_OFF_AUTOCOMPLETE") = True
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "TURN_OFF_AUTOCOMPLETE", "0", True, UCase(Session("gs_UserID")), False)
            Session("TURN_OFF_AUTOCOMPLETE") = False
        End If

        '*********************************************
        'save the users setting for Message Opacity, like the GUI steps
        '*********************************************
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "OPACITY", ddMessageOpacity.SelectedItem.Value.ToString, True, UCase(Session("gs_UserID")), False)

        '*********************************************
        'save the users setting for Message Duration, like the GUI steps
        '*********************************************
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DURATION", ddMessageDuration.SelectedItem.Value.ToString, True, UCase(Session("gs_UserID")), False)

        '*********************************************
        'save the users setting for displaying accounts by name only, like the GUI steps
        '*********************************************
        If radAccountDisplay.SelectedItem.Value = "AccountNameOnly" Then
            ' Only the exact value "AccountNameOnly" stores "-1"; any other option stores "0". The
            ' radio list above, and the opacity and duration lists before it, each need a selected
            ' item. Otherwise SelectedItem is Nothing and reading .Value throws.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "0", True, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting to include subprojects information when parent project a project is selected
        '*********************************************

        If chkIncludeSubProjects.Checked = True Then
            ' Stored as "-1"/"0" under a generic key with the user ID passed separately.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "INCLUDE_SUBPROJS_ON_PARENT_PROJ_SELEC", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "INCLUDE_SUBPROJS_ON_PARENT_PROJ_SELEC", "0", True, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users default sort to IP on invoice date
        '*********************************************

        If chkSortByInvoiceDatePayment.Checked = True Then
            ' Default sort on invoice date, same "-1"/"0" form.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SORT_BY_INVDATE", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "SORT_BY_INVDATE", "0", True, UCase(Session("gs_UserID")), False)
        End If

        '*********************************************
        'save the users setting for loading reminders at start up
        '*********************************************

        If chkLoadRemStartUp.Checked = True Then
            ' Like the flags near it, this start-up reminder setting is stored only and not
            ' mirrored into the session.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_START_REMINDER", "-1", True, UCase(Session("gs_UserID")), False)
        Else
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_START_REMINDER", "0", True, UCase(Session("gs_UserID")), False)
        End If

        '*****************************************************
        'added new selected value not in the list
        '*************************************************
        a = ""
        ' An empty calendar view selection falls back to "0"; otherwise the selected value is
        ' stored as it is.
        If ddCalendarViews.SelectedValue = "" Then
            a = "0"
        Else
            a = ddCalendarViews.SelectedValue
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "APPOINTMENT_DEFAULTVIEW", CStr(a), True, UCase(Session("gs_UserID")), False)
        '*****************************************************
        'written to Message Log History
        '*****************************************************
        Try
            ' txtpnl.Value is compared with 3 through late-bound conversion. When it equals 3 no
            ' script is registered; otherwise the client function gf_DisplayUpdateAddMessage is
            ' called with the text and the position 'MID'. A non-numeric value makes the
            ' comparison throw. The Catch below absorbs that, so then neither the message nor the
            ' log entry happens.
            If txtpnl.Value = 3 Then
            Else
                ' The script is registered under the key "Alert Message" for type UserPreference.
                ' Registering the same type and key again in one request emits it only once.
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(UserPreference), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Data Saved Successfully.','MID') ; </script>")
            End If

            ' The log entry sits in the same Try as the message. A failure in either is swallowed,
            ' and the routine continues to the calendar section.
            mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Settings", "Modify", "User Preference")
        Catch ex As Exception

        End Try
        ' s carries the calendar server password in plain text to the encrypt call below. It stays
        ' Nothing when no login ID is entered.
        s = Nothing
        ' Password rules apply only when a login ID is given. A typed password must match its
        ' retype. A blank password box reuses the stored password. A blank box with nothing stored
        ' stops with an alert.
        If txtLoginID.Text.Trim <> "" Then
            s = txtPassword.Text.Trim
            If s = "" Then
                ' The stored password is kept encrypted, so it is decrypted here. The later write
                ' then encrypts the plain text again, rather than encrypting an already encrypted
                ' value a second time.
                s = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_PASSWORD", "", True, Session("gs_UserID").ToUpper, False)
                If s <> "" Then
                    s = mdlEncryption.DoDecrypt(s)
                Else
                    ' Exit Sub here and at the mismatch check skips every remaining write: the
                    ' calendar server settings, the time zones, the reminder days and
                    ' fp_SaveEMailSettings. All settings above are already stored, and the success
                    ' script is already registered.
                    Alert.Show("Please enter password", "Password", False, "", Page.Title)
                    Exit Sub
                End If
            Else
                ' Both sides are trimmed before comparing. "a" against "a " passes; "a" against
                ' "b" stops with the mismatch alert.
                If txtPassword.Text.Trim <> txtRetypePassword.Text.Trim Then
                    Alert.Show("Passwords do not match", "Password", False, "", Page.Title)
                    Exit Sub
                End If
            End If
        End If

        ' The SUPERVISOR account, compared in upper case, never gets calendar server settings
        ' written by this routine. Every other user gets all seven written, even when the login ID
        ' box is empty.
        If Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_VERSION", CStr(ddEWSVersion.SelectedValue), True, UCase(Session("gs_UserID")), False)
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_EMAIL_ADDRESS", CStr(txtCalendarEmailAddress.Text), True, UCase(Session("gs_UserID")), False)
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_LOGIN_ID", CStr(txtLoginID.Text), True, UCase(Session("gs_UserID")), False)
            ' DoEncrypt receives the password resolved above: the typed one, or the decrypted
            ' stored one when the box was left empty.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_PASSWORD", CStr(mdlEncryption.DoEncrypt(s)), True, UCase(Session("gs_UserID")), False)
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_DOMAIN", CStr(txtDomain.Text), True, UCase(Session("gs_UserID")), False)
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_URL", CStr(txtURL.Text), True, UCase(Session("gs_UserID")), False)
            ' ddTimeZones needs a selected item; SelectedItem is Nothing otherwise, and reading
            ' .Value throws.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CALENDAR_SERVER_TIMEZONE", CStr(ddTimeZones.SelectedItem.Value), True, UCase(Session("gs_UserID")), False)
        End If

        ' Session("Mode") is compared as text; only the value "HOST" writes the client server time
        ' zone.
        If Session("Mode") = "HOST" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_SERVER_TIMEZONE", CStr(ddSelTimeZones.SelectedItem.Value), True, UCase(Session("gs_UserID")), False)
        End If

        ' The reminder day count is stored as typed text; an empty box leaves the stored value
        ' untouched.
        If txtRemindMeDueDate.Text <> "" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMREMINDER_DAYS_AHEAD", CStr(txtRemindMeDueDate.Text), True, UCase(Session("gs_UserID")), False)
        End If

        ' Email settings are saved last, and only when the password checks above did not exit
        ' early.
        fp_SaveEMailSettings()

    End Sub

End Class
