<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.APExpenseDetails" %>
<html><head runat="server"><title>APExpenseDetails</title></head><body><form id="form1" runat="server">
<div id="divItems" runat="server"></div>
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkOK" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:GridView ID="grdExpenseDetails" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True"><Columns>
<asp:TemplateField><ItemTemplate><asp:Label ID="lblUnits" runat="server" /><asp:Label ID="lblCostAmount" runat="server" /><asp:Label ID="lblELChgAmt" runat="server" /><asp:Label ID="lblTotalUnit" runat="server" /><asp:Label ID="lblTotalCostAmount" runat="server" /><asp:Label ID="lblTotalELChgAmt" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ELID" HeaderText="ELID" />
</Columns></asp:GridView>
</form></body></html>
