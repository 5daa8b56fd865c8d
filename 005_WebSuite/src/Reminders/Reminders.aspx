<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Reminders" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkRemove" runat="server" />
<asp:LinkButton ID="lnkView" runat="server" />
<asp:LinkButton ID="lnkSaveSettings" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:Panel ID="pnlTabs" runat="server"></asp:Panel>
<asp:LinkButton ID="btnReminders" runat="server" />
<asp:LinkButton ID="btnSettings" runat="server" />
<div id="divRemindersContent" runat="server"></div>
<asp:DataGrid ID="gridReminder" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:BoundColumn DataField="ReminderGroup" HeaderText="ReminderGroup" Visible="false" />
<asp:TemplateColumn><ItemTemplate>
<asp:ImageButton ID="ImageP" runat="server" CommandName="Expand" ImageUrl="~/Theme/CustomImages/tplus.gif" /><%# Eval("ReminderGroupDesc") %>
<asp:DataGrid ID="gridReminderDetails" runat="server" AutoGenerateColumns="false" style="display:none" OnDeleteCommand="gridReminderDetails_DeleteCommand" OnSelectedIndexChanged="gridReminderDetails_SelectedIndexChanged">
<Columns>
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="Index" HeaderText="Index" Visible="false" />
<asp:BoundColumn DataField="FromName" HeaderText="FromName" Visible="false" />
<asp:BoundColumn DataField="Date" HeaderText="Date" />
<asp:BoundColumn DataField="ReminderGroup" HeaderText="ReminderGroup" Visible="false" />
<asp:ButtonColumn Text="Open" CommandName="Select" />
<asp:ButtonColumn Text="Remove" CommandName="Delete" />
</Columns>
</asp:DataGrid>
</ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<div id="divSettingsContent" runat="server"></div>
<asp:DataGrid ID="gridSettings" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn DataField="ReminderType" HeaderText="ReminderType" Visible="false" />
<asp:BoundColumn DataField="ReminderName" HeaderText="Reminder" SortExpression="ReminderName" />
<asp:TemplateColumn HeaderText="Remind me"><ItemTemplate><asp:CheckBox ID="chkRemindMe" runat="server" Checked='<%# Eval("Remind") %>' /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
