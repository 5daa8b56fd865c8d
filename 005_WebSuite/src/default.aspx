<%@ Page Language="C#" Inherits="WebSuite.LogIn" %>
<html><body><form id="form1" runat="server">
User <asp:TextBox ID="txtUserID" runat="server" />
Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
<asp:Button ID="btnLogIn" runat="server" Text="Log in" />
<p><asp:Label ID="lblMessage" runat="server" /></p>
</form></body></html>
