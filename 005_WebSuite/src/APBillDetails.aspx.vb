' Runs the load step of the check-writing page. It first passes the request through four gates:
' session validity, product edition, write-check permission and an existing bank account. Any
' failed gate writes a message and ends the response. On the first request it loads display
' settings and caches lookup tables in Session and ViewState, then branches on the query string:
' opened from Pay Vendor Bills, from the check register, from a payment, or as a blank new check.
' On postbacks it reacts to the posted event source, so hidden fields, Session and ViewState carry
' state between requests.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Web.UI.Page
Imports System.Web
Imports System.Globalization
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports BQBusinessClassLibrary.WebSuite
Partial Public Class APWriteChecks
    Inherits BasePage

#Region "Page Objects"
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtPayee As System.Web.UI.WebControls.TextBox
    Protected WithEvents WriteChecks As System.Web.UI.WebControls.Panel
    Protected WithEvents gridItems As System.Web.UI.WebControls.GridView
    Protected WithEvents txtItemExpAcct As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgItemExpenseAccountID As System.Web.UI.WebControls.Image
#End Region

#Region "Page Methods"

#Region "Page Level initializations and Functions"


    ''' <summary>
    ''' The hidden fields below round-trip through the posted form, so client script and server code
    ''' can share values between requests.
    ''' </summary>
    Protected WithEvents hdnPrevItemIt As HiddenField


    Protected WithEvents hdnPrevDiscountAmt As HiddenField


    Protected WithEvents hdnAmountUpdated As HiddenField


    Protected WithEvents hdnIsAmountDueUpdated As HiddenField


    Protected WithEvents hdnIsDiscountAmountUpdated As HiddenField


    ''' <summary>
    ''' Set to True only when the page is opened from a payment, which limits entry to account
    ''' lines.
    ''' </summary>
    Protected WithEvents hdnAccountsOnly As HiddenField


    Protected WithEvents hdnReImbursableAmount As HiddenField

    Protected WithEvents hdnOldPayeeId As HiddenField

    Protected WithEvents hdnAcctDisplayType As HiddenField


    Protected WithEvents hdnIsProjecStartDate As HiddenField


    Protected WithEvents hdnCheckNo As HiddenField


    Protected WithEvents hdnCancel As HiddenField

    Protected WithEvents hdnCancel2 As HiddenField


    Protected WithEvents hdnPayeeCheck As HiddenField

    ''' <summary>
    ''' Reset to "False" on every request that gets past the early exits in Page_Load.
    ''' </summary>
    Protected WithEvents hdnRemGrid As HiddenField

    Protected WithEvents hdnRemTotal As HiddenField


    Protected WithEvents hdnFromTxtPayee As HiddenField


    Protected WithEvents hdnHeaderText As HiddenField


    Protected WithEvents hdnIsLinkedToCreditUsed As HiddenField


    Protected WithEvents hdnIsMainAccountActive As HiddenField

    ''' <summary>
    ''' Filled from the PayID query value only in the payment branch of Page_Load.
    ''' </summary>
    Protected WithEvents hdnPayID As HiddenField

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Check for session expire message
        If Not (Session("ID") = Session.SessionID) Then
            ' A stored session ID that no longer matches the current one counts as an expired
            ' session. Response.End stops the page, so none of the later gates or loading runs.
            Me.MaintainScrollPositionOnPostBack = False
            mdlGProc.gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' Both the empty mode and HOST mode require the Enterprise edition. Any other edition is
        ' refused here.
        If (Session("Mode") = "" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If

        ' Users without the write-checks right get the permission message and nothing else.
        If Session("MainSecurity_WriteChecks") = False Then
            'write permission denied
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If


        ' A company with no usable bank account for writing checks cannot continue, because every
        ' check needs a paying account.
        If gp_CheckBankAccountExists(2, "WriteChecks") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_NotExistBankAccountMessage)
            Response.End()
        End If

        lnkPrint.Visible = False
        ' The project column takes the custom project label from Session and falls back to
        ' "Project" when that label is empty.
        gridItems.Columns(2).HeaderText = IIf(Session("gs_Project_CusLabels_0") = "", "Project", Session("gs_Project_CusLabels_0"))

        Page.Title = ""

        gp_AddGlobalClientVar(Page)

        ' Client script reads the decimal places for amounts from this field, so the value is
        ' refreshed on every request.
        Me.txtDecPlaces.Value = System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")

        If Not Page.IsPostBack Then

            '---- Reset the display settings
            hdnAcctDisplayType.Value = gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            Session("AcctDisplayType") = hdnAcctDisplayType.Value

            '---- ADDED FOR FILLING NUMBER OF GRID ROWS DROPDOWN
            gp_FillNumofGridRowsDropdown(ddRows)

            ' The culture's short date pattern is lowercased and its four-digit year shortened for
            ' client-side date handling. For example, "M/d/yyyy" becomes "m/d/yy".
            currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

            Dim objGetDataTables As WebSuite.AJAXEngine.GetDataTables
            ' A JET provider loads tables in MS Access mode. Every other provider uses SQL mode.
            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                objGetDataTables = New WebSuite.AJAXEngine.GetDataTables(Context.Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                objGetDataTables = New WebSuite.AJAXEngine.GetDataTables(Context.Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
            End If
            System.Web.HttpContext.Current.Session("bMsgShown") = False
            fp_GetSecurity()

            '---- State variable getting the bank account

            Session("WriteCheckBankAccounts") = mdlAP.GetPaymentAccounts("0", Me.hdnAcctDisplayType.Value)

            objGetDataTables.FiltersONOFF = True
            ' Project list entries show the project ID and name joined by a separator.
            objGetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            Session("WCProjectTableAJAX") = objGetDataTables.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)

            '--Get the ClassIDTable for the grid
            If (Me.ViewState.Item("ClassIDTable") Is Nothing) Then
                ' The class table is fetched only while ViewState lacks it, so it is loaded once
                ' per page lifetime.
                Me.ViewState.Item("ClassIDTable") = mdlGProc.gf_GetClassTable(False)
            End If

            fp_ControlAttributes()

            'Fill previous checks
            mdlAP.gp_FillPayee()

            fp_FillPreviousChecks()


            fp_FillActExpItems()

            '---- Check if we are calling this page from the Pay Vendor Bills Register
            If Not Request.QueryString("FromPayVB") Is Nothing AndAlso Request.QueryString("FromPayVB") = "true" Then
                ' In this branch and the two after it, Exit Sub skips the rest of Page_Load. That
                ' includes the save-link enabling, gridsInitialization and the expense-account
                ' lookup script at the end.
                Me.ViewState.Item("FromPayVB") = True

                fp_FillPayVBCombo()

                Me.hdnFromPayVb.Value = "True"
                hdnMode.Value = "Edit"

                If Not Request.QueryString("hdnAllowDiscountsCredits_PayVB") Is Nothing AndAlso Request.QueryString("hdnAllowDiscountsCredits_PayVB") <> "" Then
                    hdnAllowDiscountsCredits_PayVB.Value = Request.QueryString("hdnAllowDiscountsCredits_PayVB")
                End If

                If Not Request.QueryString("isSytem") Is Nothing AndAlso Request.QueryString("isSytem") <> "" Then
                    hdnIsSystem.Value = Request.QueryString("isSytem")
                End If

                fp_APPayVendorBillMode(hdnIsSystem.Value, False)

                ' Without update rights on checks, the save link's client click returns false, so
                ' no save postback is sent.
                If Session.Item("AllowUpdate_Checks") = False Then
                    lnkSave.Attributes.Add("onclick", "javascript: return false;")
                End If

                GetAllCheckNos()
                Exit Sub

            ElseIf Not Request.QueryString("pRegister") Is Nothing AndAlso Request.QueryString("pRegister") = "true" Then

                'APReceivePaymentsLight.aspx: If called from view Check register
                '-------
                hdnMode.Value = "Edit"

                ' Opened from the check register: the transaction ID from the query string
                ' identifies the check to show in edit mode.
                If Not Request.QueryString("apTransID") Is Nothing AndAlso Request.QueryString("apTransID") <> "" Then
                    hdnAPTransID.Value = Request.QueryString("apTransID")
                End If

                Dim strSql As String = ""
                Dim strBankAccount As String
                Dim gidAPTrans As Guid
                Guid.TryParse(hdnAPTransID.Value, gidAPTrans)
                ' The literal syntax for the GUID depends on the provider. SQL Server gets a
                ' quoted, braced GUID, while other providers get the {guid {...}} form. The "D"
                ' format writes the hyphenated digits inside the braces.
                strSql = "Select ParentAccountID from APTransactionTable where ApTransactionID="

                Select Case UCase(Session("gs_DataProvider"))
                    Case "SQL"
                        strSql &= "'{" & gidAPTrans.ToString("D") & "}'; "

                    Case Else
                        strSql &= "{guid {" & gidAPTrans.ToString("D") & "}}; "
                End Select

                ' The transaction's parent account becomes the pay account, so the check number
                ' lookups below run against that bank account.
                strBankAccount = gf_ExecuteQueryScalar(strSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                hdnPayAcctID.Value = strBankAccount

                GetAllCheckNos()

                GetAPandARAccounts()

                If hdnAPTransID.Value <> "" Then
                    GetCheckNoFromAPID()
                    ' After the DOM is ready, the client loads that check's details through
                    ' getPreviousCheckDetails, using the previous check number found by
                    ' GetCheckNoFromAPID.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(APWriteChecks), "Get Checks", "$(function() { getPreviousCheckDetails('nxtPrv','" + hdnPrevCheckNo.Value + "');}) ", True)
                End If
                Exit Sub

            ElseIf Not Request.QueryString("CalledFrom") Is Nothing AndAlso Request.QueryString("CalledFrom") = "Payment" Then
                ' Opened from a payment: the transaction and item tables are reset to a new check,
                ' and the payee, amount, memo, account and pay ID query values then prefill it.
                fp_APTransactionDetails(True, "")
                fp_APItemTable(True, "")
                fp_New()

                Dim fltDebitAmount As String = ""
                Dim strTransactionMemo As String = ""
                Dim strAccountID As String = ""

                hdnMode.Value = "New"

                If Not Request.QueryString("PayeeID") Is Nothing AndAlso Request.QueryString("PayeeID") <> "" Then
                    txtPayee.Text = Request.QueryString("PayeeID")
                    hdnPayeeId.Value = Request.QueryString("PayeeID")
                End If

                If Not Request.QueryString("DebitAmount") Is Nothing AndAlso Request.QueryString("DebitAmount") <> "" Then
                    fltDebitAmount = Request.QueryString("DebitAmount")
                End If

                If Not Request.QueryString("TransactionMemo") Is Nothing AndAlso Request.QueryString("TransactionMemo") <> "" Then
                    strTransactionMemo = Request.QueryString("TransactionMemo")
                End If

                If Not Request.QueryString("AccountID") Is Nothing AndAlso Request.QueryString("AccountID") <> "" Then
                    strAccountID = Request.QueryString("AccountID")
                End If

                If Not Request.QueryString("PayID") Is Nothing AndAlso Request.QueryString("PayID") <> "" Then
                    hdnPayID.Value = Request.QueryString("PayID")
                End If


                hdnTabOrder.Value = "lnkAccounts"
                ' The payee type is Other and entry is limited to accounts, with the tab order
                ' starting on the accounts link.
                hdnPayeeType.Value = WebSuite.BQENUMS.BQWS_PayeeType.Other
                hdnAccountsOnly.Value = True

                ' The bank account text is resolved from whatever pay account ID the hidden field
                ' holds at this point.
                txtBankAccount.Text = GetAccountDisplayName(hdnPayAcctID.Value, False)

                ' The account, memo and amount stay strings here and are passed unchanged to build
                ' the first account line.
                AddDataToAccountsGrid(strAccountID, strTransactionMemo, fltDebitAmount)
                Exit Sub

            Else
                ' Default entry: a blank new check with the vendor bill list filled, the AP and AR
                ' accounts loaded and the check numbers read.
                fp_FillPayVBCombo() '---- Fill the order number in the pay vendor bills
                fp_APTransactionDetails(True, "")
                fp_APItemTable(True, "")
                fp_New()
                GetAPandARAccounts()
                ' The void dialog text uses the session's check label and product name, so the
                ' wording follows the company's own terminology.
                Me.spnVoidDailog.InnerText = "To maintain the accuracy of your financial reports and balance the accounts affected by the " + System.Web.HttpContext.Current.Session("CMainCheck".ToString) + ",  " + System.Web.HttpContext.Current.Session("gs_MyProductName") + " can create a journal entry in the earlier period and a reversing journal entry in the current period. Would you like "
                Me.spnVoidDailog.InnerText += System.Web.HttpContext.Current.Session("gs_MyProductName") + " to void the check and enter the appropriate journal entries for you?"

                GetAllCheckNos()
            End If


        Else
            ' On postback, a hidden flag of "1" runs the void handler directly, with no sender or
            ' event arguments.
            If Request.Form("hdnVoidMemorized") <> Nothing Then
                If Request.Form("hdnVoidMemorized") = "1" Then
                    Call lnkVoid_Click(Nothing, Nothing)
                End If
            End If
        End If

        hdnRemGrid.Value = "False"

        ' A postback raised by divMainContainer reloads the current check. A non-empty system flag
        ' reloads pay-vendor-bill mode; otherwise the check reloads in edit mode.
        If Request.Form(postEventSourceID) = "divMainContainer" Then
            If Me.hdnIsSystem.Value <> "" Then
                Me.ViewState.Item("FromPayVB") = False
                Me.hdnReImbursable.Value = ""
                '---- If we are coming from Pay vendor bill
                fp_APPayVendorBillMode(hdnIsSystem.Value, True)
            Else
                Me.ViewState.Item("FromPayVB") = False
                fp_Edit()
            End If

        End If


        ' A postback raised by the bank account box means the paying account changed. Settings are
        ' saved, a new account row is added and the next check number for that account is shown.
        If Request.Form(postEventSourceID) = "txtBankAccount" Then
            SaveDisplaySettings()
            AddNewAccountRow(False)
            '---- GET THE Next Check number here
            Dim varCheckNo As String
            Dim objAPChecks As New mdlAP.APWriteChecks
            objAPChecks.GetCheckNumber(varCheckNo, True, False, hdnPayAcctID.Value)
            Me.txtCheckNo.Text = varCheckNo

            ' With cached grid rows, a system flag of "-1" reloads pay-vendor-bill mode for the
            ' new account. Otherwise the grid is rebound from the cached DataTable.
            If Not Me.ViewState.Item("fdt_ItemsSource") Is Nothing Then
                If Me.hdnIsSystem.Value = "-1" Then
                    Me.ViewState.Item("FromPayVB") = False
                    fp_APPayVendorBillMode(hdnIsSystem.Value, True)
                    GetDisplaySettings()
                Else
                    fp_BindGrid(CType(Me.ViewState("fdt_ItemsSource"), DataTable), Me.gridItems, "")
                End If
            End If

            '---- Check all the check nos available for a particular bank account
            GetAllCheckNos()

        End If

        ' A check whose void state shows "Un-Void" cannot be saved. Any other state enables
        ' saving.
        If Me.hdnVoidUnVoid.Value = "Un-Void" Then
            lnkSave.Enabled = False
        Else
            lnkSave.Enabled = True
        End If

        gridsInitialization()

        ' The lookup script embeds the current pay account ID, so it is rebuilt on each request to
        ' follow the chosen bank account.
        imgItemExpenseAccountID.Attributes.Add("onclick", "javascript:SwapListMatch(this);" & _
                "GetFullList('WC=" & hdnPayAcctID.Value & "&txtBx=WriteCheckBankAccountAP&ReqObj=0" & _
                "&reqtextbxName=txtItemExpAcct" & _
                "&flts=false" & _
                "','divFullList','txtItemExpAcct');")

    End Sub

#End Region


#End Region

End Class
