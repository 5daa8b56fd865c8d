<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.AccountReconciliation" %>
<html><head runat="server"><title>AccountReconciliation</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkUndoLast" runat="server" Text="UndoLast" />
<a id="lnkReconcile" runat="server"></a>
<asp:LinkButton ID="lnkNext" runat="server" Text="Next" />
<asp:LinkButton ID="lnkBack" runat="server" Text="Back" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkPrintReconcile1" runat="server" Text="PrintReconcile1" />
<asp:LinkButton ID="lnkPrintReconcile2" runat="server" Text="PrintReconcile2" />
<asp:LinkButton ID="lnkReconcileNow" runat="server" Text="ReconcileNow" />
<asp:LinkButton ID="lnkReconcileLater" runat="server" Text="ReconcileLater" />
<asp:Panel ID="pnlSpecifyAccounts" runat="server" />
<fieldset id="fsChooseAccount" runat="server"></fieldset>
<asp:Panel ID="pnlReconciliationAccount" runat="server" />
<asp:Label ID="lblReconciliationAccount" runat="server" />
<asp:TextBox ID="txtReconciliationAccount" runat="server" AutoPostBack="true" />
<asp:Image ID="lstReconciliationAccount" runat="server" />
<asp:Label ID="lbLastReconcilationDisplay" runat="server" />
<asp:Label ID="lbLastReconcilationValue" runat="server" />
<fieldset id="fsStatementDetails" runat="server"></fieldset>
<asp:Panel ID="pnlStatementDetails" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:TextBox ID="txtStatementDate" runat="server" />
<asp:Label ID="lblBeginningBalanceDisplay" runat="server" />
<asp:Label ID="lblBeginningBalanceValue" runat="server" />
<asp:Label ID="lblEndingBalanceDisplay" runat="server" />
<asp:TextBox ID="txtEndingBalance" runat="server" />
<fieldset id="fsServiceChargeInterestEarned" runat="server"></fieldset>
<asp:Panel ID="pnlServiceChargeInterestEarned" runat="server" />
<asp:Label ID="lblServiceCharge" runat="server" />
<asp:TextBox ID="txtServiceCharge" runat="server" />
<asp:Label ID="lblServiceChargeDate" runat="server" />
<asp:TextBox ID="txtServiceChargeDate" runat="server" />
<asp:Label ID="lblServiceChargeAccount" runat="server" />
<asp:TextBox ID="txtServiceChargeAccount" runat="server" />
<asp:Image ID="lstServiceChargeAccount" runat="server" />
<asp:Label ID="lblInterestEarned" runat="server" />
<asp:TextBox ID="txtInterestEarned" runat="server" />
<asp:Label ID="lblInterestEarnedDate" runat="server" />
<asp:TextBox ID="txtInterestEarnedDate" runat="server" />
<asp:Label ID="lblInterestEarnedAccount" runat="server" />
<asp:TextBox ID="txtInterestEarnedAccount" runat="server" />
<asp:Image ID="lstInterestEarnedAccount" runat="server" />
<fieldset id="fsFinanceCharges" runat="server"></fieldset>
<asp:Label ID="lblFinanceCharge" runat="server" />
<asp:TextBox ID="txtFinanceCharge" runat="server" />
<asp:Label ID="lblFinanceChargeDate" runat="server" />
<asp:TextBox ID="txtFinanceChargeDate" runat="server" />
<asp:Label ID="lblFinanceChargeAccount" runat="server" />
<asp:TextBox ID="txtFinanceChargeAccount" runat="server" />
<asp:Image ID="lstFinanceChargeAccount" runat="server" />
<asp:Panel ID="pnlMarkTransactions" runat="server" />
<asp:Label ID="lblCreditGrid" runat="server" />
<asp:GridView ID="gridCredits" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText="Clear"><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" AutoPostBack="true" OnCheckedChanged="chkSelectHeaderCredits_CheckedChanged" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" Checked='<%# Convert.ToBoolean(Eval("Clear")) %>' AutoPostBack="true" OnCheckedChanged="gridCredits_SelectedIndexChanged" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="Date" DataField="Date" />
<asp:BoundField HeaderText="Ref" DataField="Ref" />
<asp:BoundField HeaderText="Payee" DataField="Payee" />
<asp:BoundField HeaderText="Type" DataField="Type" />
<asp:BoundField HeaderText="Amount" DataField="Amount" />
<asp:BoundField HeaderText="ReconID" DataField="ReconID" />
<asp:BoundField HeaderText="IsCleared" DataField="IsCleared" />
<asp:BoundField HeaderText="IsIndeterminate" DataField="IsIndeterminate" />
<asp:BoundField HeaderText="APTransDetailID" DataField="APTransDetailID" />
<asp:BoundField HeaderText="LastUpdated" DataField="LastUpdated" />
<asp:BoundField HeaderText="LastUpdatedBy" DataField="LastUpdatedBy" />
</Columns></asp:GridView>
<asp:Label ID="lblDebitGrid" runat="server" />
<asp:GridView ID="gridDebits" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText="Clear"><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" AutoPostBack="true" OnCheckedChanged="chkSelectHeaderDebits_CheckedChanged" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" Checked='<%# Convert.ToBoolean(Eval("Clear")) %>' AutoPostBack="true" OnCheckedChanged="gridDebits_SelectedIndexChanged" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="Date" DataField="Date" />
<asp:BoundField HeaderText="Ref" DataField="Ref" />
<asp:BoundField HeaderText="Payee" DataField="Payee" />
<asp:BoundField HeaderText="Type" DataField="Type" />
<asp:BoundField HeaderText="Amount" DataField="Amount" />
<asp:BoundField HeaderText="ReconID" DataField="ReconID" />
<asp:BoundField HeaderText="IsCleared" DataField="IsCleared" />
<asp:BoundField HeaderText="IsIndeterminate" DataField="IsIndeterminate" />
<asp:BoundField HeaderText="APTransDetailID" DataField="APTransDetailID" />
<asp:BoundField HeaderText="LastUpdated" DataField="LastUpdated" />
<asp:BoundField HeaderText="LastUpdatedBy" DataField="LastUpdatedBy" />
</Columns></asp:GridView>
<div id="divSummary" runat="server"></div>
<fieldset id="fsCurrentReconciliation" runat="server"></fieldset>
<asp:Label ID="lblBeginBalance_1_Display" runat="server" />
<asp:Label ID="lblBeginBalance_1" runat="server" />
<asp:Label ID="lblDebitsTotal_display" runat="server" />
<asp:Label ID="lblDebitsTotal" runat="server" />
<asp:Label ID="lblCreditsTotal_display" runat="server" />
<asp:Label ID="lblCreditsTotal" runat="server" />
<fieldset id="fsSummary" runat="server"></fieldset>
<asp:Label ID="lblSummaryServCharge" runat="server" />
<asp:Label ID="lblServChg" runat="server" />
<asp:Label ID="lblSummaryIntEarned" runat="server" />
<asp:Label ID="lblIntEarned" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:Label ID="lblEndingBalance" runat="server" />
<asp:Label ID="Label8" runat="server" />
<asp:Label ID="lblClearedBalance" runat="server" />
<asp:Label ID="Label10" runat="server" />
<asp:Label ID="lblDifference" runat="server" />
<asp:Panel ID="conformationPanel" runat="server" Visible="False">
<span id="lblconformationCapVal" runat="server"></span>
<span id="lblconformationTextVal" runat="server"></span>
<asp:Button ID="btnYes" runat="server" Text="btnYes" />
<asp:Button ID="btnNo" runat="server" Text="btnNo" />
<asp:Button ID="btnCancel" runat="server" Text="btnCancel" />
</asp:Panel>
<asp:HiddenField ID="txtBufferState" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnReconciliationAccountID" runat="server" />
<asp:HiddenField ID="hdnReconciliationAccountType" runat="server" />
<asp:HiddenField ID="hdnServiceChargeAccountID" runat="server" />
<asp:HiddenField ID="hdnInterestEarnedAccountID" runat="server" />
<asp:HiddenField ID="hdnFinanceChargeAccountID" runat="server" />
<asp:HiddenField ID="hdnScrollPos" runat="server" />
</form></body></html>
