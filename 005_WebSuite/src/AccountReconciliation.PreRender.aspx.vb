' The page's pre-render handler attaches client-side script to its controls just before output. It
' adds numeric-only key filtering on the amount boxes and a help popup. For each of four account
' pickers it adds a full-list button, a type-ahead lookup on key-up and list hiding on blur. Each
' picker pairs a visible text box with a hidden field, and the script receives both elements'
' ClientID values. A refresh handler clears three cached session entries and then refills the
' grids.
Imports System.Web.UI.WebControls

Partial Public Class AccountReconciliation
    Inherits BasePage

    ''' <summary>
    ''' The script strings embed ClientID values, which include naming-container prefixes, so the
    ''' IDs passed to the script match the element IDs the browser receives.
    ''' </summary>
    Private Sub AccountReconciliation_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The trailing "return false" cancels the link's own default action, so a click only opens
        ' the help window.
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Reconcile_Accounts.htm',false);return false;")

        ' The handler returns NumericOnly's result, so a false result cancels the keystroke; the
        ' same filter covers all four amount boxes.
        txtServiceCharge.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtInterestEarned.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtFinanceCharge.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtEndingBalance.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")


        ' Unlike the three bank-account pickers below, this one sets skipWarning, passes true, and
        ' adds the account-type hidden field's client ID as an extra argument.
        lstReconciliationAccount.Attributes.Add("onclick", "" &
                    "javascript:skipWarning = true; GetFullList('txtBx=ReconciliationAccountsAP', 'divFullList', '" & txtReconciliationAccount.ClientID & "', true," &
                    "'" & hdnReconciliationAccountID.ClientID & "','0',false,true,'" & hdnReconciliationAccountType.ClientID & "'); ")

        ' If the box holds a '[' the text is cleared before the lookup runs, so each new lookup
        ' starts from an empty box.
        txtReconciliationAccount.Attributes.Add("onkeyup", "" &
        "javascript:skipWarning = true; if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','ReconcialiationAccountsOnly',true,''," &
       "'" & txtReconciliationAccount.ClientID & "','" & hdnReconciliationAccountID.ClientID & "','0',true,'" & hdnReconciliationAccountType.ClientID & "',true);")
        ' Turning off browser autocomplete keeps the browser's own suggestions from covering the
        ' script-driven match list.
        txtReconciliationAccount.Attributes.Add("autocomplete", "off")
        ' Leaving the box hides the shared lstMatch list for this text box.
        txtReconciliationAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtReconciliationAccount.ClientID & "');")


        ' The service-charge, interest and finance-charge pickers use the same full-list query and
        ' differ only in the text box and hidden field they target.
        lstServiceChargeAccount.Attributes.Add("onclick", "" &
                    "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False', 'divFullList', '" & txtServiceChargeAccount.ClientID & "', false," &
                    "'" & hdnServiceChargeAccountID.ClientID & "','0',false,true); ")

        txtServiceChargeAccount.Attributes.Add("onkeyup", "" &
                "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccountsAP','false',''," &
               "'" & txtServiceChargeAccount.ClientID & "','" & hdnServiceChargeAccountID.ClientID & "','0',true,'',true);")
        txtServiceChargeAccount.Attributes.Add("autocomplete", "off")
        txtServiceChargeAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtServiceChargeAccount.ClientID & "');")

        lstInterestEarnedAccount.Attributes.Add("onclick", "" &
                    "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False', 'divFullList', '" & txtInterestEarnedAccount.ClientID & "', false," &
                    "'" & hdnInterestEarnedAccountID.ClientID & "','0',false,true); ")

        txtInterestEarnedAccount.Attributes.Add("onkeyup", "" &
                "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccountsAP','false',''," &
               "'" & txtInterestEarnedAccount.ClientID & "','" & hdnInterestEarnedAccountID.ClientID & "','0',true,'',true);")
        txtInterestEarnedAccount.Attributes.Add("autocomplete", "off")
        txtInterestEarnedAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtInterestEarnedAccount.ClientID & "');")

        lstFinanceChargeAccount.Attributes.Add("onclick", "" &
           "javascript:GetFullList('txtBx=BankAccountAP&ExcludeZeroAccountType=False&ShowActiveAccounts=True&ExcludeUndepositedFundAccount=False', 'divFullList', '" & txtFinanceChargeAccount.ClientID & "', false," &
           "'" & hdnFinanceChargeAccountID.ClientID & "','0',false,true); ")

        txtFinanceChargeAccount.Attributes.Add("onkeyup", "" &
                "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccountsAP','false',''," &
               "'" & txtFinanceChargeAccount.ClientID & "','" & hdnFinanceChargeAccountID.ClientID & "','0',true,'',true);")
        txtFinanceChargeAccount.Attributes.Add("autocomplete", "off")
        txtFinanceChargeAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtFinanceChargeAccount.ClientID & "');")
    End Sub

    ''' <summary>
    ''' The three session entries are cleared before fp_FillGrids runs, so it cannot reuse the
    ''' values cached under those keys.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        Session("dsAP") = Nothing
        Session("daDebitRenconcile") = Nothing
        Session("daCreditRenconcile") = Nothing
        fp_FillGrids()
    End Sub

End Class
