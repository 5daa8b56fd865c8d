<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.SubmitForm" %>
<html><head runat="server"><title>Submit</title></head><body><form id="Form1" runat="server">
<asp:Panel ID="pnlTB" runat="server" />
<asp:LinkButton ID="lnkOK" runat="server" Text="lnkOK" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="lnkCancel" />
<asp:Panel ID="pnlMain" runat="server" />
<asp:Label ID="lblSubmitTo" runat="server" />
<div id="divSubmitTo" runat="server"></div>
<asp:RadioButton ID="rbClientmanager" runat="server" GroupName="grp" />
<asp:RadioButton ID="rbProjManager" runat="server" GroupName="grp" />
<asp:RadioButton ID="rbEmpManager" runat="server" GroupName="grp" />
<asp:RadioButton ID="rbSubmitTo" runat="server" GroupName="grp" />
<asp:DropDownList ID="cmbEmp" runat="server" />
<asp:CheckBox ID="chk_ShowVendors" runat="server" AutoPostBack="true" />
<div id="divCustom" runat="server"></div>
<asp:Label ID="lblCustom" runat="server" />
<asp:DropDownList ID="cmbCustomValidationDropDown" runat="server" />
<asp:RadioButton ID="rbApprove" runat="server" GroupName="grp" />
<asp:RadioButton ID="rbReject" runat="server" GroupName="grp" />
<asp:RadioButton ID="rbUnSubmit" runat="server" GroupName="grp" />
<asp:Label ID="lblWorkFlowType" runat="server" />
<asp:DropDownList ID="cmbSubmitType" runat="server" />
<asp:Panel ID="pnlDisclaimer" runat="server" />
<asp:CheckBox ID="chkDisclaimer" runat="server" />
<asp:TextBox ID="txtDisclaimer" runat="server" />
<asp:Panel ID="pnlMemo" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<img id="memoTimeStamp" runat="server" alt="" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:HiddenField ID="hdnDisplayName" runat="server" />
</form></body></html>
