<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.download.frmFolderLists" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="Panel1" runat="server"></asp:Panel>
<asp:DataList ID="filegrid" runat="server"><ItemTemplate><a href='<%# Eval("Name") %>'><%# Eval("Name") %></a></ItemTemplate></asp:DataList>
</form>
</body>
</html>
