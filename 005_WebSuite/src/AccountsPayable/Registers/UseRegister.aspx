<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.UseRegister" %>
<html><head runat="server"><title>UseRegister</title></head><body><form id="form1" runat="server">
<asp:GridView ID="gridUseRegister" runat="server" AutoGenerateColumns="false"><Columns>
<asp:CommandField ShowSelectButton="true" />
<asp:BoundField HeaderText="AccountID" DataField="AccountID" />
<asp:BoundField HeaderText="AccountTypeName" DataField="AccountTypeName" />
</Columns></asp:GridView>
</form></body></html>
