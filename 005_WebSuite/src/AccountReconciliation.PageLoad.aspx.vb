' Serves the account reconciliation page's load step and the reading of its screen permissions.
' Page_Load first ends the response if the session ID does not match or the screen-level flag is
' off. It then picks a database type for the shared table loader from the session's data provider.
' On a first request it sets defaults, calls fp_GetSecurity, restores the user's last
' reconciliation account and caches the account tables in session. On a postback it copies
' reconciliation state back from session into fields, then acts on the undo or same-date hidden
' flags.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.UI
Imports BTProcs
Imports BTProcs.mod_Procedures
Partial Public Class AccountReconciliation
    Inherits BasePage

#Region " My Code "
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' A missing "ID" entry compares as an empty string, so it never matches and is treated as
        ' an expired session.
        If Not (Session.Item("ID") = Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' An absent key compares equal to False under late binding, so a user without this session
        ' entry is also refused.
        If Session.Item("MainSecurity_AccountReconciliation") = False Then 'screen level
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Page)
        ' Only "JET" selects the Access table loader; any other value, including an empty or
        ' missing one, selects SQL.
        Select Case UCase(Session.Item("gs_DataProvider"))

            Case "JET"
                obj_GetDataTable = New AJAXEngine.GetDataTables(Context.Session.Item("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)

            Case Else
                obj_GetDataTable = New AJAXEngine.GetDataTables(Context.Session.Item("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End Select
        If Not Page.IsPostBack Then
            ' A culture pattern such as "M/d/yyyy" becomes "m/d/yy" here, shortening the year for
            ' the client-side date format.
            currentDateString.Value = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

            hdnAcctDisplayType.Value = mdlGProc.gf_GetSettings(CType(Context.Session.Item("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Session.Item("gs_UserID"), False)
            Session.Item("AcctDisplayType") = hdnAcctDisplayType.Value
            ' Runs before the last account is restored, so a user without read permission is
            ' stopped before any account data is loaded.
            Call Me.fp_GetSecurity()
            txtServiceChargeDate.Text = DateTime.Now.Date
            txtFinanceChargeDate.Text = DateTime.Now.Date
            txtInterestEarnedDate.Text = DateTime.Now.Date
            txtStatementDate.Text = DateTime.Now.Date
            Call Me.fp_GetLastUserInfo()
            ' All three saved values must be present before the account is reloaded; otherwise
            ' they are left as restored.
            If hdnReconciliationAccountID.Value <> "" AndAlso hdnReconciliationAccountType.Value <> "" AndAlso txtReconciliationAccount.Text <> "" Then
                If gf_AccountExists(hdnReconciliationAccountID.Value) Then
                    ' Passing Nothing for both arguments reuses the text-changed handler to fill
                    ' the page for the restored account.
                    txtReconciliationAccount_TextChanged(Nothing, Nothing)
                Else
                    ' An account that no longer exists is cleared so the page opens with no
                    ' account selected.
                    hdnReconciliationAccountID.Value = ""
                    hdnReconciliationAccountType.Value = ""
                    txtReconciliationAccount.Text = ""

                End If
            End If
            obj_GetDataTable.ExcludeZeroAccountType = False
            obj_GetDataTable.ExcludeUndepositedFundAccount = False
            obj_GetDataTable.ShowActiveAccounts = True

            Context.Session.Item("BankAccountsAP") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Accounts, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            Context.Session.Item("ReconcialiationAccountsOnly") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.ReconciliationAccounts, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)

            'toolbar initilisations go here
            Call Me.fp_SetToolBar(True)
        Else
            ' Page fields do not survive between requests, so each postback copies them back from
            ' session before any handler uses them.
            Me.fsGridCreditText = CType(Session.Item("fsGridCreditText"), String)
            Me.fsGridDebitText = CType(Session.Item("fsGridDebitText"), String)
            Me.fbIsDebitAccount = CType(Session.Item("fbIsDebitAccount"), Boolean)
            Me.fCurrentReconNumber = CType(Session.Item("fCurrentReconNumber"), Integer)
            Me.fReconID = CType(Session.Item("fReconID"), Guid)
            Me.fbIsDraftRecon = CType(Session.Item("fbIsDraftRecon"), Boolean)
            Me.fReconSaved = CType(Session.Item("fReconSaved"), Boolean)
            Me.fsCurrentReconAccountID = CType(Session.Item("fsCurrentReconAccountID"), String)
            Me.fsReconciliationStatus = Session.Item("fsReconciliationStatus")

            Me.dsAP = CType(Session.Item("dsAP"), DataSet)

            Me.daDebitRenconcile = CType(Session.Item("daDebitRenconcile"), OleDbDataAdapter)
            Me.daCreditRenconcile = CType(Session.Item("daCreditRenconcile"), OleDbDataAdapter)

            ' Only the exact value "1" triggers the step; an absent or empty field is skipped.
            If Not Request("hdnUndoPreviousReconciliation") Is Nothing AndAlso Request("hdnUndoPreviousReconciliation") <> "" AndAlso Request("hdnUndoPreviousReconciliation") = "1" Then
                Call Me.fp_ConfirmUndo()
            End If

            If Not Request("hdnSameDateRecon") Is Nothing AndAlso Request("hdnSameDateRecon") <> "" AndAlso Request("hdnSameDateRecon") = "1" Then
                'do recon next here
                Call Me.fp_Next()
                ' Reset only after fp_Next has run for this same-date request.
                Me.ViewState.Item("SameDateMsgShown") = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Starts with all four permissions granted, then narrows them from the stored security string
    ''' when security is on and the user is not SUPERVISOR. The Allow*_Reconcile session flags and
    ''' the link Enabled states are set together. Any unexpected error denies everything and ends
    ''' the response.
    ''' </summary>
    Private Sub fp_GetSecurity()
        'get this screens security from the Usersecurity
        Dim Count As Short
        Dim li_SecurityField As Short = 0
        Dim ls_SecurityLevel As String = ""
        ' Five slots, indices 0 to 4, each defaulting to 1 (allowed); only slots 0 to 3 are read
        ' below.
        Dim bytSecurityArray(4) As Byte
        For Count = 0 To bytSecurityArray.Length - 1 Step 1
            bytSecurityArray(Count) = CByte("1")
        Next Count
        Session.Item("AllowRead_Reconcile") = True
        Session.Item("AllowAddNew_Reconcile") = True
        Session.Item("AllowPrint_Reconcile") = True
        Session.Item("AllowUpdate_Reconcile") = True
        Try
            ' And evaluates both sides, so a missing user ID throws here and falls into the
            ' deny-all handler.
            If Session.Item("gb_SecurityOn") = True And Not (Session.Item("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
                ls_SecurityLevel = gf_GetSecuritySettings(70, Session.Item("gs_UserID"), Session.Item("cnGlobal"), True, False)
                ' The replace runs three times because one pass does not rewrite pairs that
                ' overlap, such as "|||". Each empty field becomes "1" and so counts as allowed.
                ls_SecurityLevel = ls_SecurityLevel.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                If Left(ls_SecurityLevel, 1) = "|" Then
                    ' Mid removes both the first and the last character, so "|1|0|1|1|" becomes
                    ' "1|0|1|1".
                    ls_SecurityLevel = Mid(ls_SecurityLevel, 2, ls_SecurityLevel.Length - 2)
                End If
                ' Digits sit at even offsets. In "1|0|1|1" offsets 0, 2, 4 and 6 give read=1,
                ' add=0, print=1, update=1.
                For Count = 0 To Len(Trim(ls_SecurityLevel)) - 1 Step 2
                    Try
                        ' Resets the slot to allowed first, so a character CByte cannot convert
                        ' leaves it at 1. A field past index 4 throws, and the empty Catch ignores
                        ' it.
                        bytSecurityArray(li_SecurityField) = CByte("1")
                    Catch
                    End Try

                    Try
                        bytSecurityArray(li_SecurityField) = CByte(ls_SecurityLevel.Substring(Count, 1))
                    Catch
                    End Try

                    li_SecurityField = li_SecurityField + 1
                Next
                If bytSecurityArray(0) = 0 Then Session.Item("AllowRead_Reconcile") = False
                If Session.Item("AllowRead_Reconcile") = False Then
                    Me.MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If
                ' Denying add-new also disables undo, because both links are switched off
                ' together.
                If bytSecurityArray(1) = 0 Then
                    'we have no permission
                    Session.Item("AllowAddNew_Reconcile") = False
                    lnkNext.Enabled = False
                    lnkUndoLast.Enabled = False
                Else
                    Session.Item("AllowAddNew_Reconcile") = True
                    lnkNext.Enabled = True
                    lnkUndoLast.Enabled = True
                End If

                If bytSecurityArray(2) = 0 Then
                    'we have no permission
                    Session.Item("AllowPrint_Reconcile") = False
                    lnkPrintReconcile1.Enabled = False
                    lnkPrintReconcile2.Enabled = False
                Else
                    Session.Item("AllowPrint_Reconcile") = True
                    lnkPrintReconcile1.Enabled = True
                    lnkPrintReconcile2.Enabled = True
                End If

                ' Update only ever disables undo. When update is allowed, undo keeps whatever the
                ' add-new check set.
                If bytSecurityArray(3) = 0 Then
                    'we have no permission
                    Session.Item("AllowUpdate_Reconcile") = False
                    lnkUndoLast.Enabled = False
                End If

            End If

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End raises ThreadAbortException. It is rethrown so the deny-all handler
            ' below does not catch the normal end of the response.
            Throw
        Catch ex As Exception
            Session.Item("AllowRead_Reconcile") = False
            Session.Item("AllowAddNew_Reconcile") = False
            Session.Item("AllowPrint_Reconcile") = False
            Session.Item("AllowUpdate_Reconcile") = False
            lnkNext.Enabled = False
            lnkUndoLast.Enabled = False
            lnkPrintReconcile1.Enabled = False
            lnkPrintReconcile2.Enabled = False
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End Try

    End Sub

#End Region


End Class
