' Sets up the Account Journal page and loads the user's permissions for it. Page_Load first runs
' several gates: session expiry, the main security flag, product edition and, on first load, the
' per-page read right. Each gate writes a message and ends the response. On first load it picks
' the account from the query string, restores the saved period, sets captions and transactions,
' and caches lookup tables in session for the AJAX controls. On every request it then handles the
' split-row, memorized-delete and reconciled-entry signals from the client. fp_SaveDisplaySettings
' writes the same "index,from,to" value that fp_GetLastUserInfo reads back.
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AccountJournal
    Inherits BasePage

#Region "Local Variables Declaration"
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A session whose stored ID no longer matches the live SessionID is treated as expired.
        ' Response.End stops all later processing, so none of the gates below run for such a
        ' request.
        If Session("ID") <> Session.SessionID Then ''This is the Check for Session Expire
            Page.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("../../default.aspx")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        If Session("MainSecurity_AccountJournal") = False Then
            Page.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Blocks the page for an empty or HOST mode unless the product edition is Enterprise;
        ' other modes pass regardless of edition.
        If (Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then
            Page.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If

        gp_AddGlobalClientVar(Page)

        txtDecPlaces.Value = HttpContext.Current.Session("DecimalPlacesForAmounts")
        ' The client date mask is lowercased and its four-digit year shortened, so "M/d/yyyy"
        ' becomes "m/d/yy".
        currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

        If Not (Page.IsPostBack) Then

            ''Get the Accounts Security
            fp_GetAccountJournalSecurity()

            ' Runs after fp_GetAccountJournalSecurity has refreshed the flags, because the read
            ' right is only known once that call has run.
            If Session("AllowRead_AJ") = False Then
                Page.MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            ' An acctID in the query string selects the account. The print button is set up only
            ' when acctType is also supplied.
            If Not String.IsNullOrEmpty(Request.QueryString("acctID")) Then ' Redirect from Account Balance
                ViewState("AccountID_AJ") = Request.QueryString("acctID")
                fAccountID = ViewState("AccountID_AJ")
                If Not String.IsNullOrEmpty(Request.QueryString("acctType")) Then
                    Session("AccountType_AJ") = Request.QueryString("acctType")
                    fAccountType = Session("AccountType_AJ")
                    fp_VisiblePrintButton()
                End If
            End If

            '//by default set the number of rows
            gp_FillNumofGridRowsDropdown(ddRows)
            ddRows.SelectedValue = 50 ''by default grid rows is 50

            ''Fiscal Period Setting
            gp_FillDateRangeOptionsReviewer(ddPeriod)

            ''Get Last User Info
            fp_GetLastUserInfo()


            ' The split path replaces any account chosen above with pAccountID, looks up its type
            ' and forces the "All" period. fp_GetLastUserInfo has already run by this point, so it
            ' used the account ID that was in ViewState before this override.
            If Not String.IsNullOrEmpty(Request.QueryString("splitOperation")) Then
                ViewState("AccountID_AJ") = Request.QueryString("pAccountID")
                fAccountID = ViewState("AccountID_AJ")
                fAccountType = gf_GetAccountTypeNameofAccount(ViewState("AccountID_AJ"))
                Session("AccountType_AJ") = fAccountType
                ViewState("splitOperationAJ") = True
                ddPeriod.SelectedValue = "All"
                ddPeriod_SelectedIndexChanged(Nothing, Nothing)

            Else
                ViewState("splitOperationAJ") = False
            End If



            hdnAcctDisplayType.Value = mdlGProc.gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False)

            ' Stores whether the account is a debit account in ViewState, so the flag survives
            ' postbacks.
            fIsDebitAccount = IIf(gf_IsCreditOrDebitAccount("", False, ViewState("AccountID_AJ")).ToUpper = "DEBIT", True, False)
            ViewState("fIsDebitAccount") = fIsDebitAccount

            lblSelectedAccount.Text = gf_SetTitleAccount(ViewState("AccountID_AJ"))

            ''Caption Setting
            fp_SetJournalCaptions()

            ''Fill Transaction if Account is Selected from Dashboard Chart or Account Balance
            fp_FillTransactions()

            ''Build the AJAX Sessions
            fp_BuildAJAXSessions()
            ' The selected AP transaction is forced into the selection across grid pages first, so
            ' lnkSplit_Click has a row to split.
            If ViewState("splitOperationAJ") = True Then
                ViewState("pAPTransactionID") = Request.QueryString("apTransID")
                fp_MakeSelectionForceAccrossPages()
                lnkSplit_Click(Nothing, Nothing)
            End If
        End If
        ' A postback raised by the new-split-account link adds one split row. Account 12000 is
        ' skipped.
        If (Request.Form(postEventSourceID) IsNot Nothing) Then
            If (Request.Form(postEventSourceID).Contains("lnkNewSplitAccount")) Then
                ViewState("FromAddRow") = False
                If (ViewState("AccountID_AJ") IsNot Nothing) Then
                    If ViewState("AccountID_AJ").ToString().Trim() <> "12000" Then
                        AddNewSplitRow(False)
                    End If
                End If
            End If

        End If


        ' Deletes only when the hidden confirmation field is "1". Session("DeleteMemorized") is
        ' set first so fp_DeleteTransaction sees it.
        If Request.Form("hdnCofirmMemorizedDelete") <> Nothing Then
            If Request.Form("hdnCofirmMemorizedDelete") = "1" Then
                Session("DeleteMemorized") = True
                fp_DeleteTransaction()
            End If
        End If

        ' "1" means the user chose to go on with a reconciled entry. It clears bCancel and saves
        ' only when the reconcile mode is "Save". Any other non-empty value sets bCancel.
        If Request("hdnReconciledEntry") IsNot Nothing Then
            If Request("hdnReconciledEntry") <> "" Then
                If Request("hdnReconciledEntry") = "1" Then
                    bCancel = False
                    HttpContext.Current.Session("bMsgShown") = True
                    If hdnReconcileMode.Value = "Save" Then
                        fp_RecordTransaction(ff_GetSelectedRow)
                    End If
                Else
                    bCancel = True
                End If
            End If
        End If

    End Sub

    ''Purpose:    This procedure gets the Account Journal Security.
    Private Sub fp_GetAccountJournalSecurity()

        Try
            ' Holds one flag per right: read, add, update, delete, view details.
            Dim arr(5) As Byte
            Dim mSetting As String
            Dim i As Int16
            Dim n As Int16

            ' Every right starts as allowed. Only the supervisor user and the security-off case
            ' keep these defaults.
            Session("AllowRead_AJ") = True
            Session("AllowAddNew_AJ") = True
            Session("AllowUpdate_AJ") = True
            Session("AllowDelete_AJ") = True
            Session("AllowViewDetails_AJ") = True

            ''If Enable Security
            If Session("gb_SecurityOn") = True And Not (Session("gs_UserID").ToString.ToUpper() = "SUPERVISOR") Then

                ' The setting is a pipe-separated string of flags, and 64 selects the Account
                ' Journal entry.
                mSetting = gf_GetSecuritySettings(64, Session("gs_UserID").ToString(), Session("cnGlobal"), True, False) '' 64 for Account Journal

                ' An empty slot between pipes is filled with 1, which means allowed. The replace
                ' runs three times because one pass cannot fill adjacent empty slots: "|||"
                ' becomes "|1||" after the first pass and "|1|1|" after the second.
                mSetting = mSetting.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' Drops the leading pipe and the last character. "|1|0|1|" (length 7) becomes
                ' Mid(s, 2, 5) = "1|0|1".
                If Left(mSetting, 1) = "|" Then
                    mSetting = Mid(mSetting, 2, mSetting.Length - 2)
                End If

                ' Reads every second character, so "1|0|1" gives flags 1, 0, 1. Each slot is set
                ' to "1" before the read, so a failed Substring leaves it allowed. Writes past the
                ' sixth slot throw inside the inner Try and are ignored.
                For i = 0 To Len(Trim(mSetting)) - 1 Step 2
                    Try
                        arr(n) = "1"
                    Catch
                    End Try
                    Try
                        arr(n) = mSetting.Substring(i, 1)
                    Catch
                    End Try
                    n = n + 1
                Next

                If arr(0) = "0" Then
                    Session("AllowRead_AJ") = False
                End If
                If arr(1) = "0" Then
                    Session("AllowAddNew_AJ") = False
                End If
                If arr(2) = "0" Then
                    Session("AllowUpdate_AJ") = False
                End If
                If arr(3) = "0" Then
                    Session("AllowDelete_AJ") = False
                End If
                If arr(4) = "0" Then
                    Session("AllowViewDetails_AJ") = False
                End If

            End If


        Catch ex As Exception
            ' Any failure while reading security denies every right, so the read gate in Page_Load
            ' then stops the page.
            Session("AllowRead_AJ") = False
            Session("AllowAddNew_AJ") = False
            Session("AllowUpdate_AJ") = False
            Session("AllowDelete_AJ") = False
            Session("AllowViewDetails_AJ") = False
            gp_LogExceptionHandler(ex, False)
        End Try

    End Sub

    Private Sub fp_BuildAJAXSessions(Optional ByVal ForProject As String = "")
        Dim SQL As String = ""
        Dim dtTemp As DataTable
        Dim DataTables As WebSuite.AJAXEngine.GetDataTables
        ' The JET provider uses the Access query engine; every other provider is treated as SQL.
        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            DataTables = New WebSuite.AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            DataTables = New WebSuite.AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' Active employees, vendors and clients are cached in session as the payee source for the
        ' AJAX lookups.
        Session("AJPayeeIDAjax") = CType(DataTables.GetDataTable(BQENUMS.BQWS_TableName.EmpVenClient, Status:=BQENUMS.BQWS_Status.Active, pCallingPage:=BQENUMS.BQWS_CallingPage.None, pArgument:=""), System.Data.DataTable)
        ' Project and vendor tables are loaded only when the caller asks for them. The default
        ' empty argument loads neither.
        If ForProject = "Project" Then
            DataTables.FiltersONOFF = True
            DataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            Session("AJSplitProjectTableAJAX") = DataTables.GetDataTable(BQENUMS.BQWS_TableName.Projects, Status:=BQENUMS.BQWS_Status.Active, pCallingPage:=BQENUMS.BQWS_CallingPage.None, pArgument:="")
        End If
        If ForProject = "Vendor" Then
            Session("AJSplitVendorTableAJAX") = CType(DataTables.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, Status:=BQENUMS.BQWS_Status.Active, pCallingPage:=BQENUMS.BQWS_CallingPage.None, pArgument:=""), System.Data.DataTable)
        End If

        Try
            ' Builds the transfer-account list for the client. It shows active accounts of the
            ' listed types, excludes 3900, 12000 and the current account, and doubles quotes in
            ' the current account ID before joining it into the SQL text.
            SQL = "SELECT  AccountID + ' . ' + AccountName + ' | ' +  AccountTypeName AS ID FROM AccountList " &
                  "INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID= AccountList.AccountTypeID  " &
                     "WHERE AccountList.AccountTypeID IN (0,1,7,13,5,2,12,9,11,4)" &
                      " AND IsInActive=0 AND AccountID <> '3900' AND AccountID <> '12000'" &
                      " AND  AccountID <> '" & Replace(CStr(ViewState("AccountID_AJ")), "'", "''") & "'"
            dtTemp = gf_GetDataTable2(Context.Session("cnGlobal"), SQL, True)
            ' The session entry is left unchanged when no table is returned.
            If dtTemp IsNot Nothing Then Session("AJAcccountIDAJAX") = dtTemp
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try
    End Sub

    Private Sub fp_GetLastUserInfo()
        Dim strSettingCodeValue As String
        Dim arrListofSetting As String()

        ' The setting is stored per user and per account as "periodIndex,fromDate,toDate". The
        ' default "0" splits into one part.
        strSettingCodeValue = gf_GetSettings(Session("cnGlobal"), "AccountJournal_Setting_" & ViewState("AccountID_AJ") & "", "0", True, UCase(Session("gs_UserID")), False)
        arrListofSetting = Split(strSettingCodeValue, ",")

        ' Needs all three parts (UBound 2 or more). Anything shorter falls back to the "All"
        ' period.
        If UBound(arrListofSetting) > 1 Then
            ddPeriod.SelectedIndex = arrListofSetting(0)
            ' A preset period recomputes its dates through the change handler. Only "Custom"
            ' restores the saved from and to dates.
            If ddPeriod.SelectedValue <> "Custom" Then
                ddPeriod_SelectedIndexChanged(Nothing, Nothing)
            Else
                txtFromDate.Text = arrListofSetting(1)
                txtToDate.Text = arrListofSetting(2)
            End If

        Else
            ddPeriod.SelectedValue = "All"
            ddPeriod_SelectedIndexChanged(Nothing, Nothing)
        End If

    End Sub

    Private Sub fp_SaveDisplaySettings()
        Dim strSetValueForSetting As String
        Dim mSession As String
        Try
            mSession = Session("gs_UserID").ToUpper
            ' Writes the value format that fp_GetLastUserInfo reads. Period index 2 with empty
            ' date boxes is saved as "2,,". Write errors are swallowed, so a failed save leaves
            ' the previous setting in place.
            strSetValueForSetting = ddPeriod.SelectedIndex
            strSetValueForSetting = strSetValueForSetting & "," & txtFromDate.Text
            strSetValueForSetting = strSetValueForSetting & "," & txtToDate.Text
            gf_WriteSettings(Session("cnGlobal"), "AccountJournal_Setting_" & ViewState("AccountID_AJ") & "", strSetValueForSetting, True, mSession, False)

        Catch ex As Exception
        End Try
    End Sub


End Class
