<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.OtherRegister" %>
<html><head id="Head1" runat="server"><title>OtherRegister</title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnOKPressed" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnSelParams" runat="server" />
<asp:HiddenField ID="hdnSecondLevel" runat="server" />
<asp:LinkButton ID="lnkHelpDialog" runat="server" Text="HelpDialog" />
<asp:LinkButton ID="lnkOKDialog" runat="server" Text="OKDialog" />
<asp:LinkButton ID="lnkCancelDialog" runat="server" Text="CancelDialog" />
<asp:TextBox ID="txtSelectAccount" runat="server" />
<asp:HiddenField ID="hdnAccountID" runat="server" />
<asp:HiddenField ID="hdnAccountType" runat="server" />
<asp:Image ID="imgListAccountID" runat="server" />
</form></body></html>
