<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.UpdateAddress" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="Panel1" runat="server"></asp:Panel>
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkOK" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:Label ID="lblCompanyText" runat="server" />
<asp:TextBox ID="txtCompany" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="lblStrt1" runat="server" />
<asp:TextBox ID="txtStrt1" runat="server" />
<asp:Label ID="lblStrt2" runat="server" />
<asp:TextBox ID="txtStrt2" runat="server" />
<asp:Label ID="lblCity" runat="server" />
<asp:TextBox ID="txtCity" runat="server" />
<asp:Label ID="lblState" runat="server" />
<asp:TextBox ID="txtState" runat="server" />
<asp:Label ID="lblZip" runat="server" />
<asp:TextBox ID="txtZip" runat="server" />
<asp:Label ID="lblCountry" runat="server" />
<asp:TextBox ID="txtCountry" runat="server" />
</form>
</body>
</html>
