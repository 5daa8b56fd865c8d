<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.ProjectClone" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="pnlClone" runat="server"></asp:Panel>
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:Label ID="Label1" runat="server" />
<asp:TextBox ID="txtProjClone" runat="server" AutoPostBack="true" />
<asp:Image ID="imgList" runat="server" />
<asp:CheckBox ID="chkCloneClients" runat="server" />
<asp:LinkButton ID="lnkClientFilters" runat="server" />
<asp:CheckBox ID="chk_Status" runat="server" />
<asp:DataGrid ID="gridClient" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkSelectedlist" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ClientID" HeaderText="ClientID" />
<asp:BoundColumn DataField="ClientCompany" HeaderText="ClientCompany" />
</Columns>
</asp:DataGrid>
<asp:Label ID="Label2" runat="server" />
<asp:TextBox ID="txtCloneID" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:TextBox ID="txtCloneCode" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:TextBox ID="txtClonePhase" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:TextBox ID="txtCloneDescrpt" runat="server" />
<asp:Label ID="Label6" runat="server" />
<asp:TextBox ID="txtClientID" runat="server" />
<asp:Image ID="imgClientList" runat="server" />
<asp:Label ID="lblSetting" runat="server" />
<asp:CheckBoxList ID="chklistProjectCloneSetting" runat="server">
<asp:ListItem>Phases</asp:ListItem>
<asp:ListItem>Group associations</asp:ListItem>
<asp:ListItem>Rules</asp:ListItem>
<asp:ListItem>To do list</asp:ListItem>
<asp:ListItem>Project control</asp:ListItem>
<asp:ListItem>Allocations</asp:ListItem>
<asp:ListItem>Memo</asp:ListItem>
<asp:ListItem>Templates</asp:ListItem>
<asp:ListItem>Accounts</asp:ListItem>
<asp:ListItem>Class</asp:ListItem>
</asp:CheckBoxList>
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
<input type="hidden" id="hdnOldClient" /><input type="hidden" id="hdnSetFocus" />
</form>
</body>
</html>
