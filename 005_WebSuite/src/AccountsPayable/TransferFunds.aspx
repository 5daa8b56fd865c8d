<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.TransferFunds" %>
<html><head runat="server"><title>TransferFunds</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkJournal" runat="server" Text="Journal" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
<asp:LinkButton ID="lnkNewFT" runat="server" Text="NewFT" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<div id="divTransferFunds" runat="server"></div>
<asp:Panel ID="pnlTransferFunds" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblFromAcct" runat="server" />
<asp:TextBox ID="txtFromAccount" runat="server" />
<asp:Image ID="imgListFromAccount" runat="server" />
<asp:Label ID="lblToAccount" runat="server" />
<asp:TextBox ID="txtToAccount" runat="server" />
<asp:Image ID="imgListToAccount" runat="server" />
<asp:Label ID="lblTransferAmount" runat="server" />
<asp:TextBox ID="txtTransferAmount" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:Label ID="lblFromAcctBalance" runat="server" />
<asp:TextBox ID="txtFromAcctBalance" runat="server" />
<asp:Label ID="lblToAcctBalance" runat="server" />
<asp:TextBox ID="txtToAcctBalance" runat="server" />
<div id="divPrevTransferFunds" runat="server"></div>
<asp:GridView ID="grdPrevTransferFunds" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:CheckBox ID="chkSels" runat="server" /><asp:LinkButton ID="lnkEditRow" runat="server" CommandName="EditRow" CommandArgument='<%# Eval("APTransactionID") %>' Text="Edit" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="TransactionDate" DataField="TransactionDate" />
<asp:BoundField HeaderText="From" DataField="From" />
<asp:BoundField HeaderText="To" DataField="To" />
<asp:BoundField HeaderText="DebitAmount" DataField="DebitAmount" />
<asp:BoundField HeaderText="TransactionMemo" DataField="TransactionMemo" />
<asp:BoundField HeaderText="APTransactionID" DataField="APTransactionID" />
<asp:BoundField HeaderText="APTransDetailID" DataField="APTransDetailID" />
<asp:BoundField HeaderText="APTransDetailID1" DataField="APTransDetailID1" />
</Columns></asp:GridView>
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnFromAccount" runat="server" />
<asp:HiddenField ID="hdnToAccount" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnMode" runat="server" />
<asp:HiddenField ID="hdnAPTransactionID" runat="server" />
<asp:HiddenField ID="hdnAPTransDetailID1" runat="server" />
<asp:HiddenField ID="hdnAPTransDetailID" runat="server" />
<asp:HiddenField ID="hdnClosingDate" runat="server" />
<asp:HiddenField ID="hdnReconcileMode" runat="server" />
</form></body></html>
