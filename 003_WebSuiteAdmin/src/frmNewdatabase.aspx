<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuiteAdmin.frmNewdatabase" %>
<!DOCTYPE html>
<html>
<head><title>Company file</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lblVersion" runat="server" /> <asp:HyperLink ID="Hyperlink1" runat="server" />
<asp:Panel ID="Panel1" runat="server"><asp:Label ID="lblCaption" runat="server" /> <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" /></asp:Panel>
<asp:Panel ID="pnlLogin" runat="server">
<asp:Label ID="lblCompanyName" runat="server" Text="Company name" AssociatedControlID="txtCompanyName" /> <asp:TextBox ID="txtCompanyName" runat="server" /><br />
<asp:Label ID="lblDBName" runat="server" Text="Data file / database name" AssociatedControlID="txtDatabaseName" /> <asp:TextBox ID="txtDatabaseName" runat="server" /> <asp:Image ID="cmdBrowse" runat="server" AlternateText="Browse" /><br />
<asp:Label ID="lblPassword" runat="server" Text="Password" AssociatedControlID="txtPassword" /> <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
<fieldset id="fsSQLServer" runat="server"><legend>SQL Server</legend>
<asp:Panel ID="pnlSQLServer" runat="server">
<asp:CheckBox ID="chkSQLDB" runat="server" AutoPostBack="true" Text="SQL Server database" /><br />
<asp:Label ID="lblServerName" runat="server" Text="Server name" AssociatedControlID="txtSQLServerName" /> <asp:TextBox ID="txtSQLServerName" runat="server" /><br />
<asp:Label ID="lblSQLUserID" runat="server" Text="User ID" AssociatedControlID="txtSQLUserID" /> <asp:TextBox ID="txtSQLUserID" runat="server" /><br />
<asp:Label ID="lblSQLPassword" runat="server" Text="Password" AssociatedControlID="txtSQLPassword" /> <asp:TextBox ID="txtSQLPassword" runat="server" TextMode="Password" /><br />
<asp:CheckBox ID="chkUseWinAuth" runat="server" Text="Use Windows authentication" />
</asp:Panel>
</fieldset>
<fieldset id="fsFileAttachment" runat="server"><legend>File attachments</legend>
<asp:Panel ID="pnlFileAttachment" runat="server"><asp:Label ID="lblFileAttachment" runat="server" Text="Folder" AssociatedControlID="txtFileAttachment" /> <asp:TextBox ID="txtFileAttachment" runat="server" /> <asp:Image ID="cmdBrowseFileLink" runat="server" AlternateText="Browse" /></asp:Panel>
</fieldset>
<fieldset id="fsReportsLocation" runat="server"><legend>Reports and invoices</legend>
<asp:Panel ID="pnlReportsLocation" runat="server">
<asp:Label ID="lblReportsLocation" runat="server" Text="Reports" AssociatedControlID="txtReportsLocation" /> <asp:TextBox ID="txtReportsLocation" runat="server" /> <asp:Image ID="cmdBrowseReports" runat="server" AlternateText="Browse" /><br />
<asp:Label ID="lblInvoicesLocation" runat="server" Text="Invoices" AssociatedControlID="txtInvoicesLocation" /> <asp:TextBox ID="txtInvoicesLocation" runat="server" /> <asp:Image ID="cmdBrowseInvoices" runat="server" AlternateText="Browse" />
</asp:Panel>
</fieldset>
<fieldset id="fsLogFile" runat="server"><legend>Log file</legend>
<asp:Panel ID="pnlLogFile" runat="server">
<asp:CheckBox ID="chkLogPath" runat="server" Text="Log events" /> <asp:Label ID="lblLogPath" runat="server" Text="Folder" AssociatedControlID="txtLogPath" /> <asp:TextBox ID="txtLogPath" runat="server" /> <asp:Image ID="cmdBrowseLogPath" runat="server" AlternateText="Browse" /><br />
<asp:CheckBox ID="chkMigratePreviousFilterSettings" runat="server" Text="Move the filter settings of the previous version" />
</asp:Panel>
</fieldset>
<asp:Label ID="lblTips" runat="server" /><br />
<asp:Label ID="txtMessage" runat="server" />
<div id="toolbar2" runat="server"><asp:Button ID="cmdOK" runat="server" Text="OK" /> <asp:Button ID="cmdCancel" runat="server" Text="Cancel" /></div>
</asp:Panel>
</form>
</body>
</html>
