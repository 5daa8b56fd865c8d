' Lets the user pick an account from an auto-complete text box or a full list and opens the
' register page that fits its account type. Page_Load rejects expired sessions, unsupported
' product editions and users with none of the four register permissions, then restores the user's
' last saved account and, on first load only, caches the candidate account list in session for the
' client-side lookup script. The client fills hdnSelParams with a Chr(254)-separated selection
' whose second and third fields are the account ID and type; lnkOKDialog_Click reads those fields,
' saves the selection as the user's last account and redirects.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Public Class OtherRegister
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current session ID is treated as expired;
        ' Response.End stops the page here so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("../../default.aspx")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Only the "" and "HOST" modes require the Enterprise edition; any other mode value passes
        ' this check.
        If (Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If
        If Session("MainSecurity_AccountPayable") = False AndAlso Session("MainSecurity_AccountReceivable") = False AndAlso Session("MainSecurity_BankAccountJournal") = False AndAlso Session("MainSecurity_AccountJournal") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Me.Page)

        txtDecPlaces.Value = System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")
        ' Hands the client a lower-cased short date pattern with a two-digit year, e.g. "M/d/yyyy"
        ' becomes "m/d/yyyy" and then "m/d/yy".
        currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

        If Not IsPostBack Then
            ' These settings are read only on the first request, so the restored account survives
            ' postbacks through the controls' own state.
            hdnAcctDisplayType.Value = gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            Dim lastSavedAccount As String = gf_GetSettings(Session("cnGlobal"), "Last_Saved_Account", "", True, Session("gs_UserID"), False)
            If lastSavedAccount <> "" Then
                Dim selResults() As String
                hdnSelParams.Value = lastSavedAccount
                ' Field 1 of the saved selection is the account ID and field 2 is its type, the
                ' same layout lnkOKDialog_Click reads.
                selResults = (hdnSelParams.Value).Split(Chr(254))
                Dim acctID As String = selResults(1)
                ' An account that has since gone inactive is not pre-selected; the visible box and
                ' hidden fields are blanked instead.
                If gf_IsAccountInactive(acctID) = True Then
                    hdnAccountID.Value = ""
                    hdnAccountType.Value = ""
                    txtSelectAccount.Text = ""
                Else
                    hdnAccountID.Value = acctID
                    hdnAccountType.Value = selResults(2)
                    txtSelectAccount.Text = GetAccountDisplayName(acctID, False)
                End If
            End If

            fpBuildAJAXSessions()
        End If
    End Sub
    Private Sub OtherRegister_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' The 'AcccountIDAJAX_Other' argument names the session key that fpBuildAJAXSessions
        ' fills, so the two spellings must stay identical.
        txtSelectAccount.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','AcccountIDAJAX_Other',false,'','txtSelectAccount','hdnAccountID','0',true,'hdnAccountType',true);")
        txtSelectAccount.Attributes.Add("autocomplete", "off")
        txtSelectAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtSelectAccount')")
        imgListAccountID.Attributes.Add("onclick", "javascript: GetFullList('WC=&txtBx=WriteCheckBankAccountAP&pfrmOtherRegister=true&ReqObj=0&reqtextbxName=txtSelectAccount&flts=false','divFullList','txtSelectAccount', false , 'hdnAccountID',0 , true,true,'hdnAccountType');")
        lnkHelpDialog.Attributes.Add("onclick", "javascript: DisplayHelp('/Other_Registers.htm','false');return false;")
    End Sub
    Private Sub lnkCancelDialog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancelDialog.Click
        ' Runs LogoutNavigator in the browser when the dialog is cancelled; no server state is
        ' changed.
        Page.ClientScript.RegisterClientScriptBlock(GetType(OtherRegister), "Close Window", "<script language=Javascript> LogoutNavigator(); </script>")
    End Sub
    Private Sub lnkOKDialog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOKDialog.Click
        'if no account selected, show a message
        If hdnSelParams.Value <> "" Then
            hdnOKPressed.Value = "true"

            Dim selResults() As String
            Dim acctID As String
            Dim acctType As String
            Dim strRedirectURL As String = ""

            selResults = (hdnSelParams.Value).Split(Chr(254))
            acctID = selResults(1)
            acctType = selResults(2)


            ' Type names are compared upper-cased, so "Bank" and "BANK" both match.
            Select Case (selResults(2)).ToUpper
                Case "BANK"
                    strRedirectURL = "BankRegister.aspx?acctID=" + Uri.EscapeDataString(acctID)
                Case "ACCOUNTS PAYABLE"
                    strRedirectURL = "AccountPayableRegister.aspx?acctID=" + Uri.EscapeDataString(acctID)
                Case "ACCOUNTS RECEIVABLE"
                    strRedirectURL = "AccountReceivableRegister.aspx?acctID=" + Uri.EscapeDataString(acctID)
                Case "OTHER ASSET", "OTHER CURRENT ASSET", "FIXED ASSET", "CREDIT CARD", "OTHER CURRENT LIABILITY", "LONG TERM LIABILITY", "EQUITY"
                    ' Journal-style accounts share one page, which also receives the type so it
                    ' can tell them apart.
                    strRedirectURL = "AccountJournal.aspx?acctID=" + Uri.EscapeDataString(acctID) + "&acctType=" + acctType
                Case Else
                    'show error account register for types user cannot access
                    'through these links
                    Alert.Show("Register for accounts of type '" + acctType + "' is not available.", "alert", False, "MID", "Information")
                    ' Resetting the flag and leaving before the settings write means an
                    ' unsupported type is never saved as the last account.
                    hdnOKPressed.Value = "false"
                    Exit Sub
            End Select
            'save last selected account 
            gf_WriteSettings(Session("cnGlobal"), "Last_Saved_Account", hdnSelParams.Value, True, Session("gs_UserID"), False)

            ' Passing True ends the response, so nothing after the redirect runs.
            Response.Redirect(strRedirectURL, True)
        Else
            Alert.Show("Please select an account.", "alert", False, "MID", "Information")
        End If
    End Sub

    Private Sub fpBuildAJAXSessions()
        Dim strSQL As String = ""
        Dim rs As DataTable

        Try
            ' Each row holds one string like "AccountID . AccountName | AccountTypeName"; the
            ' client lookup matches against this combined text.
            strSQL = "SELECT  AccountID + ' . ' + AccountName + ' | ' +  AccountTypeName AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID= AccountList.AccountTypeID "
            strSQL += "WHERE AccountList.AccountTypeID IN (0,1,2,4,5,7,9,11,12,13) AND IsInActive=0 AND AccountID <> '3900'"

            rs = gf_GetDataTable2(Session("cnGlobal"), strSQL, True)
            If Not rs Is Nothing Then
                ' The session entry keeps its previous contents when the query returns Nothing.
                Session("AcccountIDAJAX_Other") = rs
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try

    End Sub

End Class
