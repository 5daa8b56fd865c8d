<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuiteAdmin.frmStartupOptions" %>
<!DOCTYPE html>
<html>
<head><title>Company file options</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lblVersion" runat="server" /> <asp:HyperLink ID="Hyperlink1" runat="server" />
<div id="divContent" runat="server">
<asp:Panel ID="Panel3" runat="server"><asp:Label ID="lblCaption" runat="server" Text="Company file options" /> <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" /></asp:Panel>
<asp:Panel ID="pnlLogin" runat="server">
<asp:RadioButtonList ID="radCompanyFileOptions" runat="server" AutoPostBack="true">
<asp:ListItem Value="0" Text="Open an existing company file" />
<asp:ListItem Value="1" Text="Create a new company file" />
<asp:ListItem Value="2" Text="Open the sample company file" />
</asp:RadioButtonList>
<asp:Panel ID="Panel1" runat="server">
<asp:RadioButton ID="radStandard" runat="server" GroupName="DataProvider" Text="Standard (Access)" />
<asp:RadioButton ID="radSQL" runat="server" GroupName="DataProvider" Text="SQL Server" />
</asp:Panel>
<asp:Label ID="txtMessage" runat="server" /> <asp:Label ID="lblStatus" runat="server" />
<asp:Panel ID="Panel2" runat="server"><asp:LinkButton ID="cmdOK" runat="server" Text="OK" /> <asp:LinkButton ID="cmdCancel" runat="server" Text="Cancel" /></asp:Panel>
</asp:Panel>
</div>
</form>
</body>
</html>
