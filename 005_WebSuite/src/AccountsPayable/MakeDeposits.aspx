<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.MakeDeposits" %>
<html><head runat="server"><title>MakeDeposits</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkJournal" runat="server" Text="Journal" />
<asp:LinkButton ID="lnkNewDeposit" runat="server" Text="NewDeposit" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkPrintDepositSlip" runat="server" Text="PrintDepositSlip" />
<asp:LinkButton ID="lnkPrintDepositDetail" runat="server" Text="PrintDepositDetail" />
<asp:LinkButton ID="lnkSendToExcel" runat="server" Text="SendToExcel" />
<asp:Panel ID="MakeDepositTabs" runat="server" />
<asp:LinkButton ID="lnkMakeDeposits" runat="server" Text="MakeDeposits" />
<asp:LinkButton ID="lnkPreviousDeposits" runat="server" Text="PreviousDeposits" />
<div id="divMakeDeposits" runat="server"></div>
<asp:Panel ID="pnlMakeDeposits" runat="server" />
<asp:Label ID="lblDepositTo" runat="server" />
<asp:TextBox ID="txtDepositTo" runat="server" AutoPostBack="true" />
<asp:Image ID="imgListDepositTo" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblBalance" runat="server" />
<asp:TextBox ID="txtBalance" runat="server" />
<asp:Label ID="lblReference" runat="server" />
<asp:TextBox ID="txtReference" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<img id="memoTimeStamp" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:Label ID="lblDepositTotalName" runat="server" />
<asp:Label ID="lblDepositTotal" runat="server" />
<asp:GridView ID="gridUnDepositedPayments" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateField HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" Checked='<%# Convert.ToInt32(Eval("SEL")) != 0 %>' /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkNew" runat="server" CommandArgument="AddDepositRow" Text="Add" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Received From"><ItemTemplate><asp:TextBox ID="txtDepositorID" runat="server" Text='<%# Eval("DepositorID") %>' /><asp:HiddenField ID="hdnDepositorType" runat="server" Value='<%# Eval("DepositorType") %>' /><asp:Image ID="imgDepositorType" runat="server" /> <asp:Image ID="imgListDepositorID" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="From Account"><ItemTemplate><asp:TextBox ID="txtFromAccount" runat="server" Text='<%# Eval("FromAccount") %>' /><asp:HiddenField ID="hdnFromAccount" runat="server" /> <asp:Image ID="imgListFromAccount" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtPayMemo" runat="server" Text='<%# Eval("PayMemo") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Pay Ref"><ItemTemplate><asp:TextBox ID="txtPayRef" runat="server" Text='<%# Eval("Pay Ref") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Pay Method"><ItemTemplate><asp:DropDownList ID="ddPayMethod" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtPayAmt" runat="server" Text='<%# Eval("PayAmt") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="PayID" DataField="PayID" />
<asp:BoundField HeaderText="DepositTransactionID" DataField="DepositTransactionID" />
<asp:BoundField HeaderText="DepositDetailTransactionID" DataField="DepositDetailTransactionID" />
<asp:BoundField HeaderText="APTransDetailID" DataField="APTransDetailID" />
<asp:BoundField HeaderText="Pay Method" DataField="Pay Method" />
<asp:BoundField HeaderText="DepositorType" DataField="DepositorType" />
<asp:BoundField HeaderText="PayDate" DataField="PayDate" />
<asp:BoundField HeaderText="SEL" DataField="SEL" />
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandArgument="DeleteRow" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<div id="divPreviousDeposits" runat="server"></div>
<asp:GridView ID="gridPreviousDeposits" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="lnkSelect" runat="server" CommandArgument="SelectDepositRow" Text="Select" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="TransactionDate" DataField="TransactionDate" />
<asp:BoundField HeaderText="DepositAccountID" DataField="DepositAccountID" />
<asp:BoundField HeaderText="Reference Number" DataField="Reference Number" />
<asp:BoundField HeaderText="AccountID" DataField="AccountID" />
<asp:BoundField HeaderText="CardNumber" DataField="CardNumber" />
<asp:BoundField HeaderText="APTransactionID" DataField="APTransactionID" />
<asp:BoundField HeaderText="DepositTransactionID" DataField="DepositTransactionID" />
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandArgument="DeleteRow" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnScrollPos" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnPayAcctID" runat="server" />
</form></body></html>
