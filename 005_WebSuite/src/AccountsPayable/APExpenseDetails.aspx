<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.APExpenseDetails" %>
<html><head runat="server"><title>APExpenseDetails</title></head><body><form id="form1" runat="server">
<div id="divItems" runat="server"></div>
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkOK" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:GridView ID="grdExpenseDetails" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" ShowFooter="True"><Columns>
<asp:TemplateField HeaderText="Exclude"><ItemTemplate><asp:CheckBox ID="chkExclude" runat="server" Checked='<%# System.Convert.ToInt32(Eval("Exclude")) != 0 %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Units" SortExpression="ELUnits"><ItemTemplate><asp:Label ID="lblUnits" runat="server" Text='<%# Eval("ELUnits") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalUnit" runat="server" /></FooterTemplate></asp:TemplateField>
<asp:BoundField DataField="ELCost" HeaderText="Cost" SortExpression="ELCost" />
<asp:TemplateField HeaderText="Cost Amount" SortExpression="CostAmount"><ItemTemplate><asp:Label ID="lblCostAmount" runat="server" Text='<%# Eval("CostAmount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalCostAmount" runat="server" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount" SortExpression="ELChgAmt"><ItemTemplate><asp:Label ID="lblELChgAmt" runat="server" Text='<%# Eval("ELChgAmt") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalELChgAmt" runat="server" /></FooterTemplate></asp:TemplateField>
<asp:BoundField DataField="ELID" HeaderText="ELID" SortExpression="ELID" />
</Columns></asp:GridView>
</form></body></html>
