<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.EnterCredits" %>
<html><head runat="server"><title>EnterCredits</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkJournal" runat="server" Text="Journal" />
<a id="lnkOptions" runat="server"></a>
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
<asp:LinkButton ID="lnkNewEC" runat="server" Text="NewEC" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkCreditRD" runat="server" Text="CreditRD" />
<asp:LinkButton ID="lnkCreditRS" runat="server" Text="CreditRS" />
<asp:Panel ID="EnterCreditsTabs" runat="server" />
<asp:LinkButton ID="lnkViewExpensesTab" runat="server" Text="ViewExpensesTab" />
<asp:LinkButton ID="lnkViewPreviousTab" runat="server" Text="ViewPreviousTab" />
<div id="divEnterCredits" runat="server"></div>
<asp:Panel ID="pnlEnterCredits" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblVendorID" runat="server" />
<asp:TextBox ID="txtVendorID" runat="server" AutoPostBack="true" />
<asp:Image ID="imgListVendorID" runat="server" />
<asp:Label ID="lblAccountsPayable" runat="server" />
<asp:TextBox ID="txtAccountsPayable" runat="server" />
<asp:Image ID="imgListAccountsPayable" runat="server" />
<asp:Label ID="lblReference" runat="server" />
<asp:TextBox ID="txtReference" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:Label ID="lblCreditAmount" runat="server" />
<asp:TextBox ID="txtCreditAmount" runat="server" />
<asp:GridView ID="gridAccounts" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateField HeaderText="Account"><ItemTemplate><asp:TextBox ID="txtAccountID" runat="server" /> <asp:Image ID="imgListAccountID" runat="server" /><asp:HiddenField ID="hdnAccountID" runat="server" Value='<%# Eval("CreditAccountID") %>' /><asp:HiddenField ID="hdnOperationMode" runat="server" Value='<%# Eval("Mode") %>' /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddNewAccount" runat="server" CommandName="AddNewAccount" Text="Add" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtAccountAmount" runat="server" Text='<%# Eval("CreditAmount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblgrdTActAmount" runat="server" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtMemo" runat="server" Text='<%# Eval("TransactionMemo") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Project ID"><ItemTemplate><asp:TextBox ID="txtProjectID" runat="server" Text='<%# Eval("PayeeID") %>' /><asp:Image ID="imgListProjectID" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="lnkDeleteRow" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("APTransDetailID") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="APTransDetailID" DataField="APTransDetailID" />
</Columns></asp:GridView>
<div id="divPrevCredits" runat="server"></div>
<asp:GridView ID="grdPrevCredits" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="lnkEditRow" runat="server" CommandName="EditRow" CommandArgument='<%# Eval("APTransactionID") %>' Text="Edit" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="TransactionDate" DataField="TransactionDate" />
<asp:BoundField HeaderText="Ref" DataField="Ref" />
<asp:BoundField HeaderText="PayeeID" DataField="PayeeID" />
<asp:TemplateField HeaderText="Amount"><ItemTemplate><asp:Label ID="lblgrdAmount" runat="server" Text='<%# Eval("TransactionAmount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblgrdTAmount" runat="server" /></FooterTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnAccountsPayable" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnAPTransactionID" runat="server" />
<asp:HiddenField ID="hdnMode" runat="server" />
<asp:HiddenField ID="hdnClosingDate" runat="server" />
<asp:HiddenField ID="hdnReconcileMode" runat="server" />
</form></body></html>
