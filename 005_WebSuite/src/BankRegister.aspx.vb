' Code-behind for a bank account register page. On load it checks the session identity, bank
' journal permission and product edition, and ends the response with a message if any check fails.
' On first load it reads the user's register permissions into session flags and picks the bank
' account. It then restores the user's saved period, fills the transactions and caches lookup
' tables in session for the AJAX grids. Each load that passes the checks then reads posted hidden
' fields to add split rows, confirm deletion of a memorized transaction, or confirm saving a
' reconciled entry.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data
Imports BQS.AccountingData
Imports BQS.MainBQAccounting
Imports BQS.Components
Imports BQS.Utils
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports WebSuite.AJAXEngine
Imports BQTimeLock2017Netx64

Imports System.Web.UI.DataVisualization.Charting
Imports WebSuite.BQENUMS


Partial Class BankRegister
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stored session ID that differs from the live SessionID ends the request with the
        ' expiry message; Response.End stops the rest of this handler, so no later step runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            'User is trying to open another session. Signout current one...
            gp_DisplaySessionTimeOutMessage("../../default.aspx")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        If Session.Item("MainSecurity_BankAccountJournal") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        'Check product flavor.
        If (Session("Mode") = "") = True And (HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") = True Or (Session("Mode") = "HOST") = True And (HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") = True Then
            ' Reached when Mode is empty or HOST and the edition is not Enterprise; And binds
            ' tighter than Or here, so any other Mode value passes whatever the edition.
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Page)

        txtDecPlaces.Value = HttpContext.Current.Session("DecimalPlacesForAmounts")
        ' The culture's short date pattern is lowercased and its four-digit year shortened for the
        ' client, e.g. "M/d/yyyy" becomes "m/d/yy".
        currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

        If Page.IsPostBack = False Then
            fp_GetBankRegisterSecurity()
            ' Relies on fp_GetBankRegisterSecurity having just set the session flags.
            If Session("AllowRead_BAR") = False Then
                MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            ' An acctID in the query string takes precedence over the session's cAPAccount.
            If Not String.IsNullOrEmpty(Request.QueryString("acctID")) Then
                ViewState("BankAccountID") = Request.QueryString("acctID")
            Else
                ViewState("BankAccountID") = System.Web.HttpContext.Current.Session("cAPAccount")
            End If

            gp_FillNumofGridRowsDropdown(ddRows)
            ddRows.SelectedValue = "50"
            gp_FillDateRangeOptionsReviewer(ddPeriod)
            fp_GetLastUserInfo()

            If Not String.IsNullOrEmpty(Request.QueryString("splitOperation")) Then
                ' Split mode replaces the account with pAccountID and forces the period to All,
                ' overriding whatever fp_GetLastUserInfo restored just above.
                ViewState("BankAccountID") = Request.QueryString("pAccountID")
                ViewState("splitOperationBR") = True
                ddPeriod.SelectedValue = "All"
                ddPeriod_SelectedIndexChanged(Nothing, Nothing)
            Else
                ViewState("splitOperationBR") = False
            End If

            'set control to display account by name or account id
            hdnAcctDisplayType.Value = gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False)

            ' fp_BuildAJAXSessions runs after the account is settled, because its account query
            ' excludes ViewState("BankAccountID").
            lblSelectedAccount.Text = gf_SetTitleAccount(ViewState("BankAccountID"))
            fp_FillTransactions()
            fp_BuildAJAXSessions()

            If ViewState("splitOperationBR") = True Then
                ' The AP transaction from the query string is placed in session, then the row is
                ' selected across pages and the split handler is run as if clicked.
                Session("pAPTransactionID") = Nothing
                Session("pAPTransactionID") = Request.QueryString("apTransID")
                fp_MakeSelectionForceAccrossPages()
                lnkSplit_Click(Nothing, Nothing)
            End If
        End If

        ' __EVENTTARGET names the control that caused the postback; its posted value is checked
        ' for the new-split-row link.
        Dim postEventSourceID As String = Request.Form("__EVENTTARGET")
        If Request.Form.Item(postEventSourceID) IsNot Nothing Then
            If Request.Form.Item(postEventSourceID).Contains("lnkNewSplitAccount") Then
                ViewState("FromAddRow") = False
                AddNewSplitRow(False, "")
            End If
        End If

        If Request.Form.Item("hdnCofirmMemorizedDelete") <> Nothing Then
            ' A value of "1" means the user confirmed. When SaveMemorizedCheck is True the current
            ' line is recorded through lnkRecord_Click; when it is False or absent the transaction
            ' is deleted. Both paths run with DeleteMemorized set.
            If Request.Form.Item("hdnCofirmMemorizedDelete") = "1" Then
                Session("DeleteMemorized") = True

                If Not ViewState("SaveMemorizedCheck") Is Nothing Then
                    If ViewState("SaveMemorizedCheck") = True Then 'that means that
                        'this is in editting mode so the user wants to save the current line and delete the memorized line.
                        lnkRecord_Click(Nothing, Nothing)
                    Else
                        fp_DeleteTransaction()
                    End If
                Else
                    fp_DeleteTransaction()
                End If
            End If
        End If

        If Not Request("hdnReconciledEntry") Is Nothing Then
            ' "1" clears bCancel and records the selected row only when hdnReconcileMode is
            ' "Save"; any other non-empty value sets bCancel to True.
            If Not Request("hdnReconciledEntry") = "" Then
                'here we need to call the Save or Update methods on members
                If Request("hdnReconciledEntry") = "1" Then 'Yes we want to save 
                    bCancel = TriState.False
                    HttpContext.Current.Session("bMsgShown") = True
                    If hdnReconcileMode.Value = "Save" Then
                        fp_RecordTransaction(ff_GetSelectedRow())
                    End If
                Else
                    bCancel = TriState.True
                End If
            End If
        End If
    End Sub

    
    ''' <summary>
    ''' All five flags start True and are narrowed only when security is on and the user is not
    ''' SUPERVISOR, so with security off every action is allowed.
    ''' </summary>
    Private Sub fp_GetBankRegisterSecurity()
        Dim i As Short
        Dim permissionFlags(0 To 5) As Byte
        Dim sPermission As String
        Dim y As Short
        Try
            Session("AllowRead_BAR") = True
            Session("AllowAddNew_BAR") = True
            Session("AllowUpdate_BAR") = True
            Session("AllowDelete_BAR") = True
            Session("AllowViewDetails_BAR") = True

            If Session("gb_SecurityOn") = True And Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
                'If supervisor, then no need to check the security.  Supervisor has rights to all...
                sPermission = gf_GetSecuritySettings(65, Session("gs_UserID").ToString, Session("cnGlobal"), True, False)
                ' A single Replace does not catch overlapping matches, so repeated passes are
                ' needed: "|||" becomes "|1||" after one pass and "|1|1|" after the second, giving
                ' empty fields a value of 1.
                sPermission = sPermission.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                If Left$(sPermission, 1) = "|" Then
                    ' Drops the first and last characters, expecting a trailing pipe as well, e.g.
                    ' "|1|0|1|" becomes "1|0|1".
                    sPermission = Mid(sPermission, 2, sPermission.Length - 2)
                End If

                ' Stepping by 2 reads each single-character flag between pipes: "1|0|1" gives
                ' flags 1, 0, 1 for i = 0, 2, 4. Each slot is first set to 1 and then overwritten
                ' by the character. A character that cannot convert leaves the 1. Writes past
                ' index 5 throw and are swallowed.
                For i = 0 To Len(Trim(sPermission)) - 1 Step 2
                    Try
                        permissionFlags(y) = "1"
                    Catch
                    End Try

                    Try
                        permissionFlags(y) = CStr(sPermission.Substring(i, 1))
                    Catch
                    End Try
                    y = y + 1
                Next i

                ' A flag of 0 compares equal to False and clears the permission. Slots the string
                ' did not reach keep the array's initial 0, so they are also cleared.
                If permissionFlags(0) = False Then
                    Session("AllowRead_BAR") = False
                End If

                If permissionFlags(1) = False Then
                    Session("AllowAddNew_BAR") = False
                End If

                If permissionFlags(2) = False Then
                    Session("AllowUpdate_BAR") = False
                End If

                If permissionFlags(3) = False Then
                    Session("AllowDelete_BAR") = False
                End If

                If permissionFlags(4) = False Then
                    Session("AllowViewDetails_BAR") = False
                End If

            End If

        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")
            ' When parsing fails with security on, every permission is denied.
            If Session("gb_SecurityOn") = True Then
                Session("AllowRead_BAR") = False
                Session("AllowAddNew_BAR") = False
                Session("AllowUpdate_BAR") = False
                Session("AllowDelete_BAR") = False
                Session("AllowViewDetails_BAR") = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' ForProject adds one extra table: "Project" adds projects and "Vendor" adds vendors. With the
    ''' default empty value, only the payee and account tables are built.
    ''' </summary>
    Private Sub fp_BuildAJAXSessions(Optional ByVal ForProject As String = "")
        Dim sSQL As String

        'Microsoft Jet limits a cross join to 255, so Jet clients get the data table a different way.
        Dim gridAJAXGetDataTables As GetDataTables
        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            gridAJAXGetDataTables = New GetDataTables(Context.Session("cnGlobal"), BQWS_DataBaseType.MSAccess)
        Else
            gridAJAXGetDataTables = New GetDataTables(Context.Session("cnGlobal"), BQWS_DataBaseType.SQL)
        End If

        Session("BAPayeeIDAjax") = gridAJAXGetDataTables.GetDataTable(BQWS_TableName.EmpVenClient, BQWS_Status.Active, BQWS_CallingPage.None, "", 999, False)

        '----------------------------GetDataTables-Project----start
        If ForProject = "Project" Then
            gridAJAXGetDataTables.FiltersONOFF = True
            ' Project entries are shown as ID and name separated by " |. ".
            gridAJAXGetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            Session("BankSplitProjectTableAJAX") = gridAJAXGetDataTables.GetDataTable(BQWS_TableName.Projects, BQWS_Status.Active, BQWS_CallingPage.None, "", 999, True)
        End If
        '----------------------------GetDataTables-Project----end

        '----------------------------GetDataTables-Vendor----start
        If ForProject = "Vendor" Then
            Session("BankSplitVendorTableAJAX") = gridAJAXGetDataTables.GetDataTable(BQWS_TableName.EmpVen, BQWS_Status.Active, BQWS_CallingPage.None, "", 999, False)
        End If
        '----------------------------GetDataTables-Vendor----end

        sSQL = ""

        Dim tmpExpAccountsDataTable As DataTable
        '-------------- Account Payable---start
        Try
            sSQL = "SELECT  AccountID + ' . ' + AccountName + ' | ' +  AccountTypeName AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID= AccountList.AccountTypeID  "
            ' Inactive accounts, account type 0, accounts 3900 and 12000 and the register's own
            ' account are left out. Single quotes in the account ID are doubled for the SQL
            ' literal.
            sSQL += "WHERE AccountList.AccountTypeID <> 0 And IsInActive=0 And AccountID <> '3900' AND AccountID <> '12000' AND AccountID <> '" & Replace(CStr(ViewState("BankAccountID")), "'", "''") & "'"

            tmpExpAccountsDataTable = mdlGDataAccess.gf_GetDataTable2(Session("cnGlobal"), sSQL, True)
            ' The session table is replaced only when a table comes back, so a null result keeps
            ' the earlier list.
            If Not tmpExpAccountsDataTable Is Nothing Then
                Session("BAAcccountIDAJAX") = tmpExpAccountsDataTable
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try


        '-------------- Account Payable---end
    End Sub

    Private Sub fp_GetLastUserInfo()
        Dim sValues() As String
        Dim sSQL As String
        Dim tmp As String

        tmp = UCase(Session("gs_UserID"))
        ' The setting is keyed by account and stored per upper-cased user, in the
        ' "index,fromDate,toDate" form written by fp_SaveDisplaySettings.
        sSQL = gf_GetSettings(Session("cnGlobal"), "BankAcctRegister_Setting_" & ViewState("BankAccountID") & "", "0", True, tmp, False)
        sValues = Split(sSQL, ",")
        ' At least three values are needed; the default "0" splits into one element, so UBound is
        ' 0 and the period falls back to All.
        If UBound(sValues) > 1 Then
            ddPeriod.SelectedIndex = CInt(sValues(0))
            ' For a preset period the change handler recomputes the dates; only Custom restores
            ' the saved From and To dates.
            If Not ddPeriod.SelectedValue = "Custom" Then
                ddPeriod_SelectedIndexChanged(Nothing, Nothing)

            Else

                txtFromDate.Text = sValues(1)
                txtToDate.Text = sValues(2)

            End If
        Else
            ddPeriod.SelectedValue = "All"
            ddPeriod_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Sub

    Private Sub fp_SaveDisplaySettings()
        Dim tmp As String

        Try
            Dim tmp2 As String = Session("gs_UserID").ToUpper
            ' Builds "periodIndex,fromDate,toDate", the form fp_GetLastUserInfo splits back.
            tmp = ddPeriod.SelectedIndex
            tmp = tmp + "," + txtFromDate.Text
            tmp = tmp + "," + txtToDate.Text


            'Saving  single values at one time.

            gf_WriteSettings(Session("cnGlobal"), "BankAcctRegister_Setting_" & ViewState("BankAccountID") & "", tmp, True, tmp2, False)

        Catch ex As Exception

        End Try
    End Sub
End Class
