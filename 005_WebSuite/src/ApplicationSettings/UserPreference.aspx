<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.UserPreference" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lblStatementMessage" runat="server" />
<asp:TextBox ID="txtStatementMessage" runat="server" />
<asp:DropDownList ID="ddlStatementsAvailableFields" runat="server"></asp:DropDownList>
<asp:Panel ID="pnlReports" runat="server"></asp:Panel>
<asp:DropDownList ID="ddlReportsType" runat="server"></asp:DropDownList>
<asp:Label ID="lblReportsSubject" runat="server" />
<asp:TextBox ID="txtReportsSubjectG" runat="server" />
<asp:TextBox ID="txtReportsSubjectPO" runat="server" />
<asp:Label ID="lblReportPDFFName" runat="server" />
<asp:TextBox ID="txtReportPDFFNameG" runat="server" />
<asp:TextBox ID="txtReportPDFFNamePO" runat="server" />
<asp:Label ID="lblReportMessage" runat="server" />
<asp:TextBox ID="txtReportMessageG" runat="server" />
<asp:TextBox ID="txtReportMessagePO" runat="server" />
<asp:DropDownList ID="ddlReportAvailableFields" runat="server"></asp:DropDownList>
<asp:Panel ID="pnlPaymentR" runat="server"></asp:Panel>
<asp:Label ID="lblPaymentRSubject" runat="server" />
<asp:TextBox ID="txtPaymentRSubject" runat="server" />
<asp:Label ID="lblPaymentRMessage" runat="server" />
<asp:TextBox ID="txtPaymentRMessage" runat="server" />
<asp:DropDownList ID="ddlPaymentAvailableFields" runat="server"></asp:DropDownList>
<asp:HiddenField ID="txtpnl" runat="server" Value="1" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:Panel ID="Panel2" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabTimeExp" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabMore" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabFilters" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabEmailSettings" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabCalendarServerDetails" runat="server"></asp:Panel>
<asp:Panel ID="pnlTEMiddle" runat="server"></asp:Panel>
<asp:Label ID="lblTimeEntry" runat="server" />
<asp:CheckBox ID="ichkRBAddNewModeTE" runat="server" />
<asp:CheckBox ID="ichkTax1FieldforTE" runat="server" />
<asp:CheckBox ID="ichkTax3FieldforTE" runat="server" />
<asp:CheckBox ID="ichkTax2FieldforTE" runat="server" />
<asp:CheckBox ID="chkbOther1FieldforTE" runat="server" />
<asp:CheckBox ID="chkbOther2FieldforTE" runat="server" />
<asp:CheckBox ID="chkbOther3FieldforTE" runat="server" />
<asp:CheckBox ID="chkbOther4FieldforTE" runat="server" />
<asp:CheckBox ID="chkbOther5FieldforTE" runat="server" />
<asp:CheckBox ID="chkbOther6FieldforTE" runat="server" />
<asp:CheckBox ID="chkStartStopTime" runat="server" />
<asp:CheckBox ID="chkAutoFillSimpleTE" runat="server" />
<asp:CheckBox ID="chkAutoFillStartTime" runat="server" />
<asp:CheckBox ID="chkDefaultStartTime" runat="server" />
<asp:DropDownList ID="ddStartTime" runat="server"></asp:DropDownList>
<asp:CheckBox ID="chkDefaultStopTime" runat="server" />
<asp:DropDownList ID="ddStopTime" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddAutoFillSimpleTECount" runat="server"><asp:ListItem>5</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>30</asp:ListItem></asp:DropDownList>
<asp:Label ID="lblDefaultAppointmentView" runat="server" />
<asp:DropDownList ID="ddCalendarViews" runat="server">
<asp:ListItem Value="">Default</asp:ListItem>
<asp:ListItem Value="0">Day</asp:ListItem>
<asp:ListItem Value="1">Week</asp:ListItem>
<asp:ListItem Value="2">Month</asp:ListItem>
</asp:DropDownList>
<asp:Label ID="lblProject" runat="server" />
<asp:Label ID="lblExpenseEntry0" runat="server" />
<asp:Label ID="lblExpenseEntry" runat="server" />
<asp:CheckBox ID="ichkRBAddNewModeEE" runat="server" />
<asp:CheckBox ID="ichkTax1FieldforEE" runat="server" />
<asp:CheckBox ID="ichkTax2FieldforEE" runat="server" />
<asp:CheckBox ID="ichkTax3FieldforEE" runat="server" />
<asp:CheckBox ID="chkbOther1FieldforEE" runat="server" />
<asp:CheckBox ID="chkbOther2FieldforEE" runat="server" />
<asp:CheckBox ID="chkbOther3FieldforEE" runat="server" />
<asp:CheckBox ID="chkbOther4FieldforEE" runat="server" />
<asp:CheckBox ID="chkbOther5FieldforEE" runat="server" />
<asp:CheckBox ID="chkbOther6FieldforEE" runat="server" />
<asp:CheckBox ID="chkDefaultCurrentWeekSimpleTE" runat="server" />
<asp:Panel ID="pnlMoreMiddle" runat="server"></asp:Panel>
<asp:CheckBox ID="chkEmailMeInvoiceApproval" runat="server" />
<asp:CheckBox ID="chkEmailMeMyInvoiceStatus" runat="server" />
<asp:CheckBox ID="chkEmailMeTEApproval" runat="server" />
<asp:CheckBox ID="chkEmailMeTEReject" runat="server" />
<asp:CheckBox ID="chkNotifyViaEmail" runat="server" />
<asp:CheckBox ID="chkEmailMePOApproval" runat="server" />
<asp:CheckBox ID="chkEmailMeVBApproval" runat="server" />
<asp:CheckBox ID="chkEmailMePTORequestSubmitMe" runat="server" />
<asp:CheckBox ID="chkEmailMePTORequestApprovalReject" runat="server" />
<asp:CheckBox ID="chkToDoTasksAssignedToMe" runat="server" />
<asp:CheckBox ID="chkAllocateHoursUnitsToMe" runat="server" />
<asp:CheckBox ID="chkNotifyProjectDueDate" runat="server" />
<asp:DropDownList ID="ddNotifyProjectDueDate" runat="server"><asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem><asp:ListItem>24</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>26</asp:ListItem><asp:ListItem>27</asp:ListItem><asp:ListItem>28</asp:ListItem><asp:ListItem>29</asp:ListItem><asp:ListItem>30</asp:ListItem></asp:DropDownList>
<asp:CheckBox ID="chkMySubmittedBudget" runat="server" />
<asp:CheckBox ID="chkMySubmittedEstimate" runat="server" />
<asp:CheckBox ID="chkMeSubmittedBudget" runat="server" />
<asp:CheckBox ID="chkMeSubmittedEstimate" runat="server" />
<asp:Label ID="lblDays" runat="server" />
<asp:Label ID="lblNotify" runat="server" />
<asp:CheckBox ID="chkSendEmail" runat="server" />
<asp:CheckBox ID="chkSendWSMessages" runat="server" />
<asp:CheckBox ID="chkShowProjectAssignTab" runat="server" />
<asp:Label ID="lblEmail" runat="server" />
<asp:RadioButton ID="rInvoices" runat="server" GroupName="EmailBody" AutoPostBack="true" />
<asp:RadioButton ID="rStatements" runat="server" GroupName="EmailBody" AutoPostBack="true" />
<asp:RadioButton ID="rReports" runat="server" GroupName="EmailBody" AutoPostBack="true" />
<asp:TextBox ID="txtEmailBdyReports" runat="server" />
<asp:TextBox ID="txtEmailBdyStatements" runat="server" />
<asp:TextBox ID="txtEmailBdyInvoices" runat="server" />
<asp:Label ID="lblTimeEntry0" runat="server" />
<asp:CheckBox ID="chkRememberMyLastVisitedPage" runat="server" />
<asp:CheckBox ID="chkAutoCompleteOff" runat="server" />
<asp:Label ID="lblMessageWindow" runat="server" />
<asp:Label ID="lblOpacity" runat="server" />
<asp:DropDownList ID="ddMessageOpacity" runat="server"></asp:DropDownList>
<asp:Label ID="lblDuration" runat="server" />
<asp:DropDownList ID="ddMessageDuration" runat="server"></asp:DropDownList>
<asp:Label ID="lblSecs" runat="server" />
<asp:Label ID="lblShowAccounts" runat="server" />
<asp:RadioButtonList ID="radAccountDisplay" runat="server">
<asp:ListItem Value="AccountNameOnly">Account name only</asp:ListItem>
<asp:ListItem Value="AccountNumberAndName">Account number and name</asp:ListItem>
</asp:RadioButtonList>
<asp:Label ID="lblIncludeSubProjects" runat="server" />
<asp:CheckBox ID="chkIncludeSubProjects" runat="server" />
<asp:CheckBox ID="chkSortByInvoiceDatePayment" runat="server" />
<asp:Panel ID="pnlReminders" runat="server"></asp:Panel>
<asp:Label ID="lblReminder" runat="server" />
<asp:Label ID="lblRemindMeDue" runat="server" />
<asp:TextBox ID="txtRemindMeDueDate" runat="server" />
<asp:Label ID="lblDaysAhead" runat="server" />
<asp:Panel ID="pnlStartUp" runat="server"></asp:Panel>
<asp:Label ID="lblStart" runat="server" />
<asp:CheckBox ID="chkLoadRemStartUp" runat="server" />
<asp:Panel ID="pnlSelectTimeZone" runat="server"></asp:Panel>
<asp:Label ID="lblSelectTimeZone" runat="server" />
<asp:Label ID="lblTimeZoneDD" runat="server" />
<asp:DropDownList ID="ddSelTimeZones" runat="server">
<asp:ListItem>UTC</asp:ListItem>
<asp:ListItem>Eastern Standard Time</asp:ListItem>
<asp:ListItem>Central Standard Time</asp:ListItem>
<asp:ListItem>Mountain Standard Time</asp:ListItem>
<asp:ListItem>Pacific Standard Time</asp:ListItem>
</asp:DropDownList>
<asp:Panel ID="pnlFilterMiddle" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkClientFilter" runat="server" />
<asp:LinkButton ID="lnkProjectFilter" runat="server" />
<asp:LinkButton ID="lnkEmployeeFilter" runat="server" />
<asp:LinkButton ID="lnkActivityFilter" runat="server" />
<asp:LinkButton ID="lnkExpenseFilter" runat="server" />
<asp:Label ID="lblFilters" runat="server" />
<asp:Button ID="btnMigrate" runat="server" />
<asp:Panel ID="pnlCalendarServerDetails" runat="server"></asp:Panel>
<asp:Label ID="lblCalendarHeading" runat="server" />
<asp:Label ID="lblCalendarEmailAddress" runat="server" />
<asp:TextBox ID="txtCalendarEmailAddress" runat="server" />
<asp:Label ID="lblUserName" runat="server" />
<asp:TextBox ID="txtLoginID" runat="server" />
<asp:Label ID="lblPassword" runat="server" />
<asp:TextBox ID="txtPassword" runat="server" />
<asp:Label ID="lblRetypePassword" runat="server" />
<asp:TextBox ID="txtRetypePassword" runat="server" />
<asp:Label ID="lblDomain" runat="server" />
<asp:TextBox ID="txtDomain" runat="server" />
<asp:Label ID="lblURL" runat="server" />
<asp:TextBox ID="txtURL" runat="server" />
<asp:Label ID="lblEWSVersion" runat="server" />
<asp:DropDownList ID="ddEWSVersion" runat="server">
<asp:ListItem>Exchange2007_SP1</asp:ListItem>
<asp:ListItem>Exchange2010</asp:ListItem>
<asp:ListItem>Exchange2010_SP1</asp:ListItem>
<asp:ListItem>Exchange2010_SP2</asp:ListItem>
<asp:ListItem>Exchange2013</asp:ListItem>
</asp:DropDownList>
<asp:Label ID="lblTimeZone" runat="server" />
<asp:DropDownList ID="ddTimeZones" runat="server">
<asp:ListItem>UTC</asp:ListItem>
<asp:ListItem>Eastern Standard Time</asp:ListItem>
<asp:ListItem>Central Standard Time</asp:ListItem>
<asp:ListItem>Mountain Standard Time</asp:ListItem>
<asp:ListItem>Pacific Standard Time</asp:ListItem>
</asp:DropDownList>
<asp:Button ID="btnTestConnection" runat="server" />
<asp:Label ID="lblWarnMsgBeforeSave" runat="server" />
<asp:Panel ID="pnlMail" runat="server"></asp:Panel>
<asp:Label ID="Label47" runat="server" />
<asp:Label ID="lblOutgoingserver" runat="server" />
<asp:TextBox ID="txtOutGoingMailServer" runat="server" />
<asp:Label ID="Label48" runat="server" />
<asp:TextBox ID="txtEmailUserName" runat="server" />
<asp:Label ID="Label49" runat="server" />
<asp:TextBox ID="txtEmailPassword" runat="server" />
<asp:Label ID="Label50" runat="server" />
<asp:TextBox ID="txtOutGoingEmailAdd" runat="server" />
<asp:Label ID="Label51" runat="server" />
<asp:CheckBox ID="chkUseSMTPServerAuth" runat="server" />
<asp:Label ID="Label52" runat="server" />
<asp:DropDownList ID="ddAuthenticate" runat="server">
<asp:ListItem Value="1">Anonymous</asp:ListItem>
<asp:ListItem Value="2">Basic</asp:ListItem>
<asp:ListItem Value="3">NTLM</asp:ListItem>
</asp:DropDownList>
<asp:Label ID="Label53" runat="server" />
<asp:DropDownList ID="ddDeliveryMethod" runat="server">
<asp:ListItem Value="1">Network</asp:ListItem>
<asp:ListItem Value="2">Specified pickup directory</asp:ListItem>
<asp:ListItem Value="3">Pick from IIS</asp:ListItem>
</asp:DropDownList>
<asp:Label ID="Label54" runat="server" />
<asp:TextBox ID="txtUserName" runat="server" />
<asp:Label ID="Label55" runat="server" />
<asp:TextBox ID="txtUserPassword" runat="server" />
<asp:Label ID="Label56" runat="server" />
<asp:TextBox ID="txtPortNo" runat="server" />
<asp:Label ID="Label57" runat="server" />
<asp:TextBox ID="txtDirName" runat="server" />
<asp:Image ID="Image1" runat="server" />
<asp:CheckBox ID="chkUseSSL" runat="server" />
<asp:Label ID="Label61" runat="server" />
<asp:ImageButton ID="cmdTestSMTP" runat="server" />
<asp:Label ID="Label78" runat="server" />
<div id="divUserInfo" runat="server"></div>
<asp:Label ID="Label1" runat="server" />
<asp:TextBox ID="txtYourName" runat="server" />
<asp:Label ID="lblEmlFrom" runat="server" />
<asp:TextBox ID="txtEmlFrom" runat="server" />
<asp:Label ID="lblMailCC" runat="server" />
<asp:TextBox ID="txtMailCC" runat="server" />
<asp:Label ID="lblMailBCC" runat="server" />
<asp:TextBox ID="txtMailBCC" runat="server" />
<div id="divSettingTest" runat="server"></div>
<asp:Label ID="Label83" runat="server" />
<asp:Label ID="Label16" runat="server" />
<asp:Panel ID="pnlDefaultEmailSettings" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabInvoices" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabStatements" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabReports" runat="server"></asp:Panel>
<asp:Panel ID="pnlTabPaymentR" runat="server"></asp:Panel>
<asp:Panel ID="pnlInvoices" runat="server"></asp:Panel>
<asp:Label ID="lblInvoiceSubject" runat="server" />
<asp:TextBox ID="txtInvoiceSubject" runat="server" />
<asp:Label ID="lblInvPDFFName" runat="server" />
<asp:TextBox ID="txtInvPDFFName" runat="server" />
<asp:Label ID="lblJInvPDFFName" runat="server" />
<asp:TextBox ID="txtJInvPDFFName" runat="server" />
<asp:Label ID="lblInvoiceMessage" runat="server" />
<asp:TextBox ID="txtInvoiceMessage" runat="server" />
<asp:Label ID="lblAvailableFields" runat="server" />
<asp:DropDownList ID="ddlInvoiceAvailableFields" runat="server"></asp:DropDownList>
<asp:Panel ID="pnlStatements" runat="server"></asp:Panel>
<asp:Label ID="lblStatementSubject" runat="server" />
<asp:TextBox ID="txtStatementSubject" runat="server" />
<asp:Label ID="lblStatmentPDFName" runat="server" />
<asp:TextBox ID="txtStatmentPDFName" runat="server" />
</form>
</body>
</html>
