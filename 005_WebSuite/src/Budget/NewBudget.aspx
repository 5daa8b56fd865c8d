<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.NewBudget" %>
<html><body><form id="Form1" runat="server">
<asp:HiddenField ID="hdnAssignToProject" runat="server" />
<asp:HiddenField ID="hdnAssignToProjectID" runat="server" />
<asp:Panel ID="Panel2" runat="server" />
<asp:LinkButton ID="lnkNewHelp" runat="server" Text="NewHelp" />
<asp:LinkButton ID="lnkNewOk" runat="server" Text="NewOk" />
<asp:LinkButton ID="lnkNewCancel" runat="server" Text="NewCancel" />
<asp:Panel ID="pnlNewScheduleID" runat="server" />
<asp:Label ID="lblID2" runat="server" />
<asp:Label ID="lblSchedDesc" runat="server" />
<asp:CheckBox ID="chkBasedOn" runat="server" />
<asp:TextBox ID="txtNewID" runat="server" />
<asp:TextBox ID="txtNewDesc" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtNewID" />
<asp:DropDownList ID="ddBudgetBased" runat="server" />
<asp:Panel ID="Panel1" runat="server" />
<asp:Label ID="lblTitle" runat="server" />
<asp:LinkButton ID="lnkAssignYes" runat="server" Text="AssignYes" />
<asp:LinkButton ID="lnkAssignNo" runat="server" Text="AssignNo" />
</form></body></html>
