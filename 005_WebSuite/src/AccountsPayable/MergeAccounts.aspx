<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.MergeAccounts" %>
<html><head runat="server"><title>MergeAccounts</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkOK" runat="server" Text="OK" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
<asp:DropDownList ID="cmbMergeAccountID" runat="server" />
</form></body></html>
