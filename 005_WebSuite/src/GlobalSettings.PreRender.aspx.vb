' Sets up the settings page's account and project pickers and its account lookups. At PreRender
' each account textbox gets client script: typing sends the text to a lookup page under a list key
' and pairs the box with its hdn hidden field, leaving the box hides the shared lstMatch listbox,
' and a matching image opens a full list in divFullList filtered by a query string.
' fp_fillAccountsCombo builds a table of active accounts from the session connection. The two
' Apply buttons pass their clicks to fp_ApplySystemAccounts and fp_ApplyTaxAccounts.
Imports TORMENEX.BQAccounting
Imports System.Data.OleDb
Imports TORMENEX.Web.DB
Partial Public Class GlobalSettings
    Inherits BasePage

#Region "Page Events"


    ''' <summary>
    ''' Each Add writes a script string into an HTML attribute of the rendered control. The account
    ''' pickers below all follow the same four-step pattern, and only the list key and the full-list
    ''' query string change between them.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The keypress handler returns the result of checkPhoneFax, so the browser can cancel a
        ' keystroke when that function returns false.
        txtSSTimeIncr.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        ' The trailing return false cancels the link's own click action, so the only effect is the
        ' help window opened by DisplayHelp.
        lnkHelpDCCA.Attributes.Add("onclick", "javascript:DisplayHelp('/Set_DCAA_Password.htm',false);return false;")
        ' Typing a '[' clears the whole box before the lookup runs. GetItemsGeneral gets the
        ' lookup page, the list key 'SettingBankAccounts', and the ids of this textbox and its
        ' hidden field hdnWriteChecks.
        txtWriteChecks.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingBankAccounts',false,'','txtWriteChecks','hdnWriteChecks','0',true,'',true);")
        ' Turning off browser autocomplete stops the browser's own suggestion dropdown from
        ' covering the lstMatch list.
        txtWriteChecks.Attributes.Add("autocomplete", "off")
        ' On blur only the lstMatch list tied to this textbox is hidden.
        txtWriteChecks.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtWriteChecks');")
        ' The full list for Write Checks asks for AccountTypeID=2 with isCreditCard=false and an
        ' empty BankAccountId.
        imgWriteChecks.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=2&isCreditCard=false', 'divFullList', 'txtWriteChecks', false,'hdnWriteChecks',0,false,true);  ")
        ' Pay Bills uses its own list key 'SettingPayBills' instead of the bank-account key shared
        ' by Write Checks and Make Deposits.
        txtPayBills.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingPayBills',false,'','txtPayBills','hdnPayBills','0',true,'',true);")
        txtPayBills.Attributes.Add("autocomplete", "off")
        txtPayBills.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtPayBills');")
        ' This query string differs from the Write Checks one only in isCreditCard=true.
        imgPayBills.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=2&isCreditCard=true', 'divFullList', 'txtPayBills', false,'hdnPayBills',0,false,true);  ")
        ' Make Deposits reuses the 'SettingBankAccounts' key, so its suggestions come from the
        ' same list as Write Checks.
        txtMakeDeposits.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingBankAccounts',false,'','txtMakeDeposits','hdnMakeDeposits','0',true,'',true);")
        txtMakeDeposits.Attributes.Add("autocomplete", "off")
        txtMakeDeposits.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtMakeDeposits');")
        ' This query string is identical to the Write Checks one, type 2 and not credit card, so
        ' both pickers open the same full list.
        imgMakeDeposits.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=2&isCreditCard=false', 'divFullList', 'txtMakeDeposits', false,'hdnMakeDeposits',0,false,true);  ")

        ' Both WSI and WEI income pickers share the list key 'SettingsIncomeAccountWO'.
        txtIncomeAccountWSI.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsIncomeAccountWO',false,'','txtIncomeAccountWSI','hdnIncomeAccountWSI','0',true,'',true);")
        txtIncomeAccountWSI.Attributes.Add("autocomplete", "off")
        txtIncomeAccountWSI.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtIncomeAccountWSI');")
        ' Unlike the other pickers, this query string carries the value of
        ' ccUnDepositedFundAccount as BankAccountId and sends no AccountTypeID. For example, a
        ' value of 12000 yields BankAccountId=12000&AccountTypeID=&.
        imgIncomeAccountWSI.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=" & ccUnDepositedFundAccount & "&AccountTypeID=&isCreditCard=false', 'divFullList', 'txtIncomeAccountWSI', false,'hdnIncomeAccountWSI',0,false,true);  ")

        txtIncomeAccountWEI.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsIncomeAccountWO',false,'','txtIncomeAccountWEI','hdnIncomeAccountWEI','0',true,'',true);")
        txtIncomeAccountWEI.Attributes.Add("autocomplete", "off")
        txtIncomeAccountWEI.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtIncomeAccountWEI');")
        ' Same query string as the WSI picker: it carries ccUnDepositedFundAccount and sends no
        ' account type.
        imgIncomeAccountWEI.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=" & ccUnDepositedFundAccount & "&AccountTypeID=&isCreditCard=false', 'divFullList', 'txtIncomeAccountWEI', false,'hdnIncomeAccountWEI',0,false,true);  ")


        ' Accounts receivable uses the list key 'SettingsARAccounts'.
        txtAccountReceivable.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsARAccounts',false,'','txtAccountReceivable','hdnAccountReceivable','0',true,'',true);")
        txtAccountReceivable.Attributes.Add("autocomplete", "off")
        txtAccountReceivable.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtAccountReceivable');")
        ' The full list for receivables is filtered to AccountTypeID=1.
        imgAccountReceivable.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=1&isCreditCard=false', 'divFullList', 'txtAccountReceivable', false,'hdnAccountReceivable',0,false,true);  ")

        ' Accounts payable uses the list key 'SettingsAPAccounts'.
        txtAccountsPayable.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsAPAccounts',false,'','txtAccountsPayable','hdnAccountsPayable','0',true,'',true);")
        txtAccountsPayable.Attributes.Add("autocomplete", "off")
        txtAccountsPayable.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtAccountsPayable');")
        ' The payables full list sends AccountTypeID=0, a real filter value here and not an empty
        ' one.
        imgAccountsPayable.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=0&isCreditCard=false', 'divFullList', 'txtAccountsPayable', false,'hdnAccountsPayable',0,false,true);  ")

        ' Undeposited funds uses the list key 'SettingsUnDepositedFunds'.
        txtUndepositedFunds.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsUnDepositedFunds',false,'','txtUndepositedFunds','hdnUndepositedFunds','0',true,'',true);")
        txtUndepositedFunds.Attributes.Add("autocomplete", "off")
        txtUndepositedFunds.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtUndepositedFunds');")
        ' The full list is filtered to AccountTypeID=12, the same type for which
        ' fp_fillAccountsCombo additionally drops account '12010'.
        imgUndepositedFunds.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=12&isCreditCard=false', 'divFullList', 'txtUndepositedFunds', false,'hdnUndepositedFunds',0,false,true);  ")

        ' The default income account picker uses 'SettingsIncomeAccount'; the WSI and WEI pickers
        ' use 'SettingsIncomeAccountWO'.
        txtIncomeAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsIncomeAccount',false,'','txtIncomeAccount','hdnIncomeAccount','0',true,'',true);")
        txtIncomeAccount.Attributes.Add("autocomplete", "off")
        txtIncomeAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtIncomeAccount');")
        ' The income full list is filtered to AccountTypeID=8.
        imgIncomeAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=8&isCreditCard=false', 'divFullList', 'txtIncomeAccount', false,'hdnIncomeAccount',0,false,true);  ")

        ' The expense account picker uses the list key 'SettingsExpenseAccount'.
        txtExpenseAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsExpenseAccount',false,'','txtExpenseAccount','hdnExpenseAccount','0',true,'',true);")
        txtExpenseAccount.Attributes.Add("autocomplete", "off")
        txtExpenseAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtExpenseAccount');")
        ' The expense full list is filtered to AccountTypeID=6.
        imgExpenseAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=6&isCreditCard=false', 'divFullList', 'txtExpenseAccount', false,'hdnExpenseAccount',0,false,true);  ")

        ' Five pickers share the 'SettingsTaxAccounts' key and an AccountTypeID=13 full list: RnL,
        ' MainServiceTP, MaineExpenseTP, ServiceTP and ExpenseTP. Changing the tax list means
        ' editing all five.
        txtRnLAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsTaxAccounts',false,'','txtRnLAccount','hdnRnLAccount','0',true,'',true);")
        txtRnLAccount.Attributes.Add("autocomplete", "off")
        txtRnLAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtRnLAccount');")
        imgRnLAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=13&isCreditCard=false', 'divFullList', 'txtRnLAccount', false,'hdnRnLAccount',0,false,true);  ")

        txtMainServiceTP.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsTaxAccounts',false,'','txtMainServiceTP','hdnMainServiceTP','0',true,'',true);")
        txtMainServiceTP.Attributes.Add("autocomplete", "off")
        txtMainServiceTP.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtMainServiceTP');")
        imgMainServiceTP.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=13&isCreditCard=false', 'divFullList', 'txtMainServiceTP', false,'hdnMainServiceTP',0,false,true);  ")

        txtMaineExpenseTP.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsTaxAccounts',false,'','txtMaineExpenseTP','hdnMaineExpenseTP','0',true,'',true);")
        txtMaineExpenseTP.Attributes.Add("autocomplete", "off")
        txtMaineExpenseTP.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtMaineExpenseTP');")
        imgMaineExpenseTP.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=13&isCreditCard=false', 'divFullList', 'txtMaineExpenseTP', false,'hdnMaineExpenseTP',0,false,true);  ")

        txtServiceTP.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsTaxAccounts',false,'','txtServiceTP','hdnServiceTP','0',true,'',true);")
        txtServiceTP.Attributes.Add("autocomplete", "off")
        txtServiceTP.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtServiceTP');")
        imgServiceTP.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=13&isCreditCard=false', 'divFullList', 'txtServiceTP', false,'hdnServiceTP',0,false,true);  ")

        txtExpenseTP.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','SettingsTaxAccounts',false,'','txtExpenseTP','hdnExpenseTP','0',true,'',true);")
        txtExpenseTP.Attributes.Add("autocomplete", "off")
        txtExpenseTP.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtExpenseTP');")
        imgExpenseTP.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False&FromSettings=true&BankAccountId=&AccountTypeID=13&isCreditCard=false', 'divFullList', 'txtExpenseTP', false,'hdnExpenseTP',0,false,true);  ")

    End Sub

    ''' <summary>
    ''' Wires the PTO project picker to the project lookup page Proj_Engine.aspx with the list key
    ''' 'PTOProjList'. It passes only the first four GetItemsGeneral arguments, with no hidden-field
    ''' id, unlike the account pickers.
    ''' </summary>
    Private Sub fp_fillPTOProjectAjax()
        txtPTOProj.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','PTOProjList',false);")
        txtPTOProj.Attributes.Add("autocomplete", "off")
        txtPTOProj.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtPTOProj');")
        ' The full-list request names the target textbox through reqtextbxName and sets flts=True.
        ' HTML attribute names are case-insensitive, so "onClick" behaves like "onclick".
        imgList.Attributes.Add("onClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtPTOProj&flts=True','divFullList','txtPTOProj',false);")

        ' For the BAS and LITE product flavors the picker, its image and its label are hidden,
        ' while the script set above stays attached. If the session key is absent, the late-bound
        ' comparison is false and the controls stay visible.
        If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
            txtPTOProj.Visible = False
            imgList.Visible = False
            lblPTOProj.Visible = False
        End If
    End Sub

#End Region


#Region "Accounts Begin"
    ''' <summary>
    ''' Returns a DataTable (typed as Object) of active accounts, excluding type 10, for filling
    ''' account combos. It can optionally exclude one account id, filter to a single type, and put a
    ''' blank first row. pAccountID is ByRef but is only read here.
    ''' </summary>
    Public Function fp_fillAccountsCombo(Optional ByVal pAccountTypeID As Integer = -1, Optional ByRef pAccountID As String = "", Optional ByVal lb_ExpPriorty As Boolean = False, Optional ByVal lb_IncomePriority As Boolean = False, Optional ByVal pAddNewRow As Boolean = False) As Object
        Dim ls_Sql As String
        Dim lObj_DataTable As DataTable

        ' ID combines id, name and type, for example "1000 . Cash | Bank", while Account leaves
        ' out the type. Callers can bind whichever text form they need.
        ls_Sql = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID, AccountName,AccountID,AccountID + ' . ' + AccountName AS Account,AccountTypeName As [Account Type] "
        ls_Sql = ls_Sql & "FROM AccountList "
        ls_Sql = ls_Sql & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        ls_Sql = ls_Sql & " WHERE IsInActive=0"
        ls_Sql = ls_Sql & " AND  AccountList.AccountTypeID<>10"
        ' Doubling apostrophes keeps an id such as O'B from ending the SQL string literal early.
        ' An empty id adds no exclusion at all.
        If pAccountID <> "" Then
            ls_Sql = ls_Sql & " AND AccountID <> '" + pAccountID.Replace("'", "''") + "'"
        End If
        ' The default of -1 means no type filter. The type is an Integer, so it is appended as a
        ' bare number. For example, type 12 with id "1200" gives "... AND AccountID <> '1200' AND
        ' AccountList.AccountTypeID = 12 AND AccountList.AccountID <> '12010'".
        If pAccountTypeID <> -1 Then
            ls_Sql = ls_Sql & " AND AccountList.AccountTypeID = " & pAccountTypeID
            ' Only for type 12 is the fixed account '12010' also excluded from the list.
            If pAccountTypeID = 12 Then
                ls_Sql = ls_Sql & " AND AccountList.AccountID <> '12010'"
            End If
        End If
        ls_Sql = ls_Sql & " ORDER BY "
        ' The sort clause comes from gf_SetAccountOrderBy, driven by lb_ExpPriorty;
        ' lb_IncomePriority plays no part in the query.
        ls_Sql = ls_Sql & gf_SetAccountOrderBy(lb_ExpPriorty)
        ls_Sql = ls_Sql & ";"

        ' The connection is taken from the session key "cnGlobal". CType throws
        ' InvalidCastException if that key holds anything other than an OleDbConnection.
        lObj_DataTable = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_Sql, True)

        ' Inserting a new, unfilled row at index 0 gives the combo an empty first choice, and it
        ' shifts every real account down by one index.
        If pAddNewRow = True Then
            lObj_DataTable.Rows.InsertAt((lObj_DataTable.NewRow), 0)
        End If

        Return lObj_DataTable
    End Function

#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' Saving the system accounts is done entirely by fp_ApplySystemAccounts.
    ''' </summary>
    Private Sub imgSystemAccountsApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles imgSystemAccountsApply.Click
        fp_ApplySystemAccounts()
    End Sub
    ''' <summary>
    ''' Saving the tax accounts is done entirely by fp_ApplyTaxAccounts.
    ''' </summary>
    Private Sub imgTaxAccountsApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles imgTaxAccountsApply.Click
        fp_ApplyTaxAccounts()
    End Sub
#End Region

End Class
