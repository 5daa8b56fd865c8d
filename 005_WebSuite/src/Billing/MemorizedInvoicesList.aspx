<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Billing_MemorizedInvoicesList" %>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="pnlTB" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkExportToExcel" runat="server" />
<asp:LinkButton ID="lnkProcess" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:DataGrid ID="gridMI" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundColumn DataField="RecurringID" HeaderText="RecurringID" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:CheckBox ID="chkB" runat="server" /><asp:Image ID="imgType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="InvoiceNumber" HeaderText="Invoice" />
<asp:BoundColumn DataField="ProjID" HeaderText="ID" />
<asp:BoundColumn DataField="ClientID" HeaderText="ClientID" />
<asp:BoundColumn DataField="RecurringName" HeaderText="Name" />
<asp:BoundColumn DataField="Frequency" HeaderText="Frequency" />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="ScheduledDate" HeaderText="ScheduledDate" />
<asp:TemplateColumn HeaderText="Draft"><ItemTemplate><asp:CheckBox ID="chkDraft" runat="server" Checked='<%# Eval("ProcessAsDraft").ToString() == "-1" || Eval("ProcessAsDraft").ToString() == "True" %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="BQTableID" HeaderText="BQTableID" />
<asp:BoundColumn DataField="AlertType" HeaderText="AlertType" />
<asp:BoundColumn DataField="TransactionOption" HeaderText="TransactionOption" />
<asp:BoundColumn DataField="NextInvNo" HeaderText="NextInvNo" />
<asp:BoundColumn DataField="RecMemo" HeaderText="RecMemo" />
<asp:BoundColumn DataField="UseMemoOnInvoice" HeaderText="UseMemoOnInvoice" />
<asp:BoundColumn DataField="FrequencyCounter" HeaderText="FrequencyCounter" />
<asp:BoundColumn DataField="StartDate" HeaderText="StartDate" />
<asp:BoundColumn DataField="ProcessCounter" HeaderText="ProcessCounter" />
<asp:BoundColumn DataField="TransactionID" HeaderText="TransactionID" />
</Columns></asp:DataGrid>
<asp:Panel ID="PnlConfirmPanel" runat="server" Visible="False">
<asp:Label ID="lblConfirm" runat="server" />
<asp:Button ID="btnYesConfirm" runat="server" Text="Yes" />
<asp:Button ID="btnNoConfirm" runat="server" Text="No" />
</asp:Panel>
</form>
</body>
</html>
