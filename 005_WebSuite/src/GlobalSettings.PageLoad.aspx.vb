' Builds the global settings page, which stops early for an expired session or a missing settings
' permission. On the first load it fills lists, hidden values, security and several account tables
' kept in the session. It then recomputes the client date pattern on every request, refills
' classes when asked, and applies system or tax account changes that the browser confirms through
' hidden fields. fp_FillFieldsCombo supplies the brace-wrapped placeholder lists for the four
' message boxes.
Imports System
Imports System.Data
Imports System.Globalization
Imports System.Web.Mail
Imports System.Web
Imports System.IO
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports WebSuite.GlobalSettings

Partial Public Class GlobalSettings
    Inherits BasePage

    ''' <summary>
    ''' Runs in a fixed order: session and permission checks first, first-load setup next, then
    ''' steps that run on every request, and the hidden-field confirmations last.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These four optimize links get the same wait message, and they are registered again on
        ' every request, postbacks included.
        LockScreenAfterClick(Me.LnkOptimizeTimeEntryTable, "Optimization in progress. Please wait ...", False)
        LockScreenAfterClick(Me.LnkOptimizeExpLogTable, "Optimization in progress. Please wait ...", False)
        LockScreenAfterClick(Me.LnkOptimizeOtherTables, "Optimization in progress. Please wait ...", False)
        LockScreenAfterClick(Me.LnkOptimizeViews, "Optimization in progress. Please wait ...", False)

        txtpnl.Text = txtpnl.Text
        ' A stored ID that differs from the current SessionID counts as an expired session;
        ' Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Users without the settings permission get only the message, because Response.End again
        ' halts the page here.
        If Session("MainSecurity_SYS_SETTINGS") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        gp_AddGlobalClientVar(Page)
        ' Everything in this block runs only on the first GET, so postbacks depend on the controls
        ' keeping what was filled here.
        If Not Page.IsPostBack Then
            hdnDefaultIncomeID.Value = cDefaultIncomeAccount
            hdnDefaultIncomeName.Value = GetAccountDisplayName(HttpContext.Current.Session("cDefaultIncomeAccount"), False)
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Me.Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Me.Context.Session("gs_UserID").ToUpper(), False)
            gp_FillTermsCombo(Me.ddPaymentTermClient, True, False)
            gp_FillTermsCombo(Me.ddPaymentTermVendor, True, False)
            ddlReportsType.Items.Add("General")
            ddlReportsType.Items.Add(Session("PurchaseOrder_CustomLabel"))
            ddlReportsType.SelectedIndex = 0
            fp_FillFieldsCombo(ddlInvoiceAvailableFields, True, False, False)
            fp_FillFieldsCombo(ddlStatementsAvailableFields, False, False, True)
            fp_FillFieldsCombo(ddlPaymentAvailableFields, False, False, True)
            fp_FillFieldsCombo(ddlReportAvailableFields, False, False, False)
            gp_FillClassList(ddDefClass, False)
            Dim DayNames() As String
            ' DayNames always starts with Sunday whatever the culture's first day is, so the list
            ' follows that order after ConvertToUpperCase is applied to each name.
            DayNames = CultureInfo.CurrentCulture.DateTimeFormat.DayNames
            DayNames = Array.ConvertAll(DayNames, New Converter(Of String, String)(AddressOf ConvertToUpperCase))

            Me.ddDaysofWeek.DataSource = DayNames
            Me.ddDaysofWeek.DataBind()

            ' The user's setting security is read before it is implemented, and both happen before
            ' the controls are bound.
            fp_GetSettingSecurity(Session("gs_UserID").ToString())
            fp_ImplementSettingSecurity()
            fp_ControlAttributes()
            fp_populateActivity()
            fp_BindControlsToPage()
            Me.ddCulture.SelectedValue = CultureInfo.CurrentCulture.Name
            Session("SettingBankAccounts") = fp_fillAccountsCombo(2, "", False, False, True)
            Dim dt1, dt2 As DataTable
            ' Types 2 and 4 are fetched into separate tables and merged, so the pay-bills list
            ' holds the rows of both calls.
            dt1 = fp_fillAccountsCombo(2, "", False, False, True)
            dt2 = fp_fillAccountsCombo(4, "", False, False, False)
            dt1.Merge(dt2)
            Session("SettingPayBills") = dt1
            Session("SettingsIncomeAccountWO") = fp_fillAccountsCombo(-1, HttpContext.Current.Session("cUnDepositedFundAccount"), False, False, False)
            Session("SettingsAPAccounts") = fp_fillAccountsCombo(0, "", False, False, False)
            Session("SettingsARAccounts") = fp_fillAccountsCombo(1, "", False, False, False)
            Session("SettingsUnDepositedFunds") = fp_fillAccountsCombo(12, "", False, False, False)
            Session("SettingsIncomeAccount") = fp_fillAccountsCombo(8, "", False, False, False)
            Session("SettingsExpenseAccount") = fp_fillAccountsCombo(6, "", False, False, False)
            Session("SettingsTaxAccounts") = fp_fillAccountsCombo(13, "", False, False, False)
            fp_CustomLabel()
            ' In HOST mode the password rule checkbox is hidden with CSS rather than Visible, so
            ' it is still rendered and posted, while the other controls are not rendered.
            If HttpContext.Current.Session("Mode") = "HOST" Then
                divLocations.Visible = False
                divShowPatchUpdate.Visible = False
                chkPasswordRule.Style.Add("display", "none")
                txtReportCenterURL.Visible = False
                lblReportCenter.Visible = False
                lblBackup.Visible = False
                txtBackupURL.Visible = False
            Else
                divLocations.Visible = True
                divShowPatchUpdate.Visible = True
                'Added to open Set Log and Link file location in new window
                If Session("strAdminPage") IsNot Nothing Then
                    ' Inserts the extra parameters right after the question mark and keeps the old
                    ' ones after the trailing "&". For example, "frmStartupOptions.aspx?X=1"
                    ' becomes
                    ' "frmStartupOptions.aspx?CalledFromGlobalSetting=True&OpenAs=Open&Mode=Open&DataProviderType=<provider>&X=1".
                    Session("strAdminPageSetting") = Session("strAdminPage").ToString.Replace("frmStartupOptions.aspx?", "frmStartupOptions.aspx?CalledFromGlobalSetting=True&OpenAs=Open&Mode=Open&DataProviderType=" & Session("gs_DataProvider") & "&")


                    ' Both location links open the same rewritten page inside a single-quoted
                    ' script string.
                    lnkSetLogFileLocation.Attributes.Add("href", "javascript:OpenCustomizedPage('" & Session("strAdminPageSetting") & "','Options','status=1,top=20,left=70,toolbar=0,width=850,height=800,scrollbars=1,resizable=1')")
                    lnkSetLinkFileLocation.Attributes.Add("href", "javascript:OpenCustomizedPage('" & Session("strAdminPageSetting") & "','Options','status=1,top=20,left=70,toolbar=0,width=850,height=800,scrollbars=1,resizable=1')")

                End If

            End If

            fp_fillPTOProjectAjax()
        End If
        ' Lower-casing and then shortening the year turns "M/d/yyyy" into "m/d/yy" for client
        ' scripts; this runs on every request.
        currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern().ToLower
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

        ' The flag refills the class list once and is then cleared, so later requests don't refill
        ' it.
        If Session("RefillClass") IsNot Nothing Then
            If Session("RefillClass") = True Then
                gp_FillClassList(ddDefClass, False)
                Session("RefillClass") = Nothing
            End If
        End If

        ' The value "1" applies the system accounts and reloads the defaults, any other non-empty
        ' value cancels, and a missing or empty value leaves bCancel as it was.
        If Not (Request("hdnSystemAccounts") Is Nothing) Then
            If Not (Request("hdnSystemAccounts") = "") Then
                If Request("hdnSystemAccounts") = "1" Then

                    bCancel = TriState.False
                    HttpContext.Current.Session("bMsgShown") = True

                    fp_ApplySystemAccounts()
                    gp_LoadAccountDefaults()
                Else
                    bCancel = TriState.True
                End If
            End If
        End If

        ' This mirrors the system-account block but reloads no defaults, and since it runs later,
        ' its bCancel overrides the earlier one when both fields arrive.
        If Not (Request("hdnTaxAccounts") Is Nothing) Then
            If Not (Request("hdnTaxAccounts") = "") Then
                If Request("hdnTaxAccounts") = "1" Then

                    bCancel = TriState.False
                    HttpContext.Current.Session("bMsgShown") = True

                    fp_ApplyTaxAccounts()

                Else
                    bCancel = TriState.True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a message box's list with the fields that the report centre's e-mail replaces in that
    ''' message: an invoice's, a purchase order's, a statement's or payment's, else a general report's;
    ''' each list ends with the fields every e-mail takes.
    ''' </summary>
    Private Sub fp_FillFieldsCombo(ByVal pDropDown As DropDownList, ByVal pInvoice As Boolean, ByVal pPurchaseOrder As Boolean, ByVal pStatement As Boolean)
        Dim sFields As String = ""
        ' pInvoice wins over the other flags; with no flag set, sFields stays empty and only the
        ' common fields appear.
        If pInvoice Then
            sFields = "PROJECTID|PROJECTNAME|PARENTPROJECTID|PARENTPROJECTNAME|PROJECTMANAGER|PROJECTMANAGERID|CLIENTID|CLIENTNAME|CLIENTCOMPANY|CLIENTMANAGER|CLIENTMANAGERID|INVOICE_NUMBER|INVOICE_DATE|INVOICE_AMOUNT|"
        ElseIf pPurchaseOrder Then
            sFields = "PROJECTID|PROJECTNAME|PROJECTMANAGER|CLIENTID|CLIENTNAME|CLIENTCOMPANY|PO_NUMBER|"
        ElseIf pStatement Then
            sFields = "CLIENTID|CLIENTNAME|CLIENTCOMPANY|CLIENTMANAGER|CLIENTMANAGERID|"
        End If
        ' Clearing first means a repeated call replaces the items instead of adding duplicates.
        pDropDown.Items.Clear()
        ' Each specific list ends in "|", so the join leaves no empty item. For a statement, this
        ' yields "{CLIENTID}" through "{CLIENTMANAGERID}", then "{TODAY_DATE}", "{CURRENT_TIME}",
        ' "{LOGGED_USER_NAME}" and "{COMPANY_NAME}".
        For Each sField As String In (sFields & "TODAY_DATE|CURRENT_TIME|LOGGED_USER_NAME|COMPANY_NAME").Split("|"c)
            pDropDown.Items.Add("{" & sField & "}")
        Next
    End Sub

End Class
