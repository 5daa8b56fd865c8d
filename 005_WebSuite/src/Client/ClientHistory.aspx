<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.ClientHistory" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:Label ID="lblClientHistory" runat="server" />
<asp:Label ID="lblClientID" runat="server" />
<asp:Label ID="lblClientName" runat="server" />
<asp:Label ID="lblTotAmt" runat="server" />
<asp:ImageButton ID="cmdClose" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:DataGrid ID="grdClientHistory" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" AllowCustomPaging="true">
<Columns>
<asp:BoundColumn DataField="TranType" HeaderText="TranType" SortExpression="TranType" />
<asp:BoundColumn DataField="Invoice" HeaderText="Invoice" SortExpression="Invoice" />
<asp:BoundColumn DataField="TranDate" HeaderText="TranDate" SortExpression="TranDate" />
<asp:BoundColumn DataField="ProjectID" HeaderText="ProjectID" SortExpression="ProjectID" />
<asp:BoundColumn DataField="Amount" HeaderText="Amount" SortExpression="Amount" />
<asp:BoundColumn DataField="TranID" Visible="false" />
<asp:ButtonColumn CommandName="Select" Text="View" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
