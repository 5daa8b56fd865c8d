<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.GeneralJournal" %>
<html><head runat="server"><title>GeneralJournal</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkClone" runat="server" Text="Clone" />
<asp:LinkButton ID="lnkReverse" runat="server" Text="Reverse" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
<asp:LinkButton ID="lnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkDeleteLine" runat="server" Text="DeleteLine" />
<asp:LinkButton ID="lnkDeleteTransaction" runat="server" Text="DeleteTransaction" />
<asp:Panel ID="pnlGeneralJournal" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblEntryNo" runat="server" />
<asp:TextBox ID="txtEntryNo" runat="server" />
<asp:Label ID="lblEntrytype" runat="server" />
<asp:DropDownList ID="ddEntryType" runat="server" />
<asp:Label ID="lbRemainingDisplay" runat="server" />
<asp:Label ID="lbRemainingValue" runat="server" />
<asp:GridView ID="gridJournalEntry" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateField HeaderText="Account"><ItemTemplate><asp:TextBox ID="txtFromAccount" runat="server" Text='<%# Eval("Account") %>' /><asp:HiddenField ID="hdnAccountID" runat="server" Value='<%# Eval("ThisAccountID") %>' /><asp:HiddenField ID="hdnAccountType" runat="server" Value='<%# Eval("AccountType") %>' /><asp:Image ID="imgListFromAccount" runat="server" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddGJRow" runat="server" CommandArgument="AddGJRow" Text="AddGJRow" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Debit"><ItemTemplate><asp:TextBox ID="txtDebit" runat="server" /><asp:TextBox ID="txtDebitAmount" runat="server" Text='<%# Eval("DebitAmount") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Credit"><ItemTemplate><asp:TextBox ID="txtCredit" runat="server" /><asp:TextBox ID="txtCreditAmount" runat="server" Text='<%# Eval("CreditAmount") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtPayMemo" runat="server" Text='<%# Eval("TransactionMemo") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Name"><ItemTemplate><asp:TextBox ID="txtName" runat="server" Text='<%# Eval("PayeeID") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:TextBox ID="txtClass" runat="server" /> <asp:Image ID="lstClass" runat="server" /><asp:HiddenField ID="hdnClassID" runat="server" Value='<%# Eval("ClassID") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandArgument="DeleteRow" Text="Delete" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="APTransDetailID" DataField="APTransDetailID" />
<asp:BoundField HeaderText="APTransactionID" DataField="APTransactionID" />
<asp:BoundField HeaderText="AccountLineIDType" DataField="AccountLineIDType" />
<asp:BoundField HeaderText="CreatedOn" DataField="CreatedOn" />
<asp:BoundField HeaderText="CreditAccountID" DataField="CreditAccountID" />
<asp:BoundField HeaderText="DebitAccountID" DataField="DebitAccountID" />
<asp:BoundField HeaderText="LastUpdated" DataField="LastUpdated" />
<asp:BoundField HeaderText="LastUpdatedBy" DataField="LastUpdatedBy" />
<asp:BoundField HeaderText="PayeeID" DataField="PayeeID" />
<asp:BoundField HeaderText="Ref" DataField="Ref" />
<asp:BoundField HeaderText="TransactionDate" DataField="TransactionDate" />
<asp:BoundField HeaderText="TransactionType" DataField="TransactionType" />
</Columns></asp:GridView>
<asp:Panel ID="pnlDateFilters" runat="server" />
<asp:Label ID="lblDatePeriod" runat="server" />
<asp:DropDownList ID="ddPeriod" runat="server" AutoPostBack="true" />
<asp:Label ID="lblFrom" runat="server" />
<asp:TextBox ID="txtFrom" runat="server" AutoPostBack="true" />
<asp:Label ID="LblTo" runat="server" />
<asp:TextBox ID="txtTo" runat="server" AutoPostBack="true" />
<asp:GridView ID="gridPreviousEntry" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Date"><ItemTemplate><asp:LinkButton ID="lnkTransactionDate" runat="server" CommandArgument="SelectRow" Text='<%# Eval("TransactionDate", "{0:d}") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="Entry No" DataField="Entry No" />
<asp:BoundField HeaderText="APTransactionID" DataField="APTransactionID" />
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandArgument="DeleteRow" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:HiddenField ID="hdnTotalDebitAmount" runat="server" />
<asp:HiddenField ID="hdnTotalCreditAmount" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
</form></body></html>
