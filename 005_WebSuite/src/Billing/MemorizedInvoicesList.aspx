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
<asp:DataGrid ID="gridMI" runat="server" AutoGenerateColumns="false"><Columns><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /><asp:BoundColumn /></Columns></asp:DataGrid>
<asp:Panel ID="PnlConfirmPanel" runat="server" />
<asp:Label ID="lblConfirm" runat="server" />
<asp:Button ID="btnYesConfirm" runat="server" />
<asp:Button ID="btnNoConfirm" runat="server" />
</form>
</body>
</html>
