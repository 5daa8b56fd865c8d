<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.PTO_PTOReview" %>
<html><head runat="server"><title>PTO Review</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlCommands" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="lnkHelp" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="lnkPrint" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="lnkDelete" />
<asp:LinkButton ID="lnkWorkFlow" runat="server" Text="lnkWorkFlow" />
<asp:LinkButton ID="lnkForward" runat="server" Text="lnkForward" />
<asp:LinkButton ID="lnkUnapprove" runat="server" Text="lnkUnapprove" />
<asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
<asp:LinkButton ID="lnkNew" runat="server" Text="lnkNew" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="lnkRefresh" />
<asp:LinkButton ID="lnkClose" runat="server" Text="lnkClose" />
<asp:LinkButton ID="lnkPrintPTO1" runat="server" Text="lnkPrintPTO1" />
<asp:LinkButton ID="lnkPrintPTO2" runat="server" Text="lnkPrintPTO2" />
<asp:LinkButton ID="lnkPrintPTO3" runat="server" Text="lnkPrintPTO3" />
<asp:LinkButton ID="lnkApprove" runat="server" Text="lnkApprove" />
<asp:LinkButton ID="lnkReject" runat="server" Text="lnkReject" />
<asp:Panel ID="pnlMain" runat="server" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:DropDownList ID="ddViewBy" runat="server" AutoPostBack="true" />
<asp:Label ID="lblFrom" runat="server" />
<asp:TextBox ID="txtFrom" runat="server" AutoPostBack="true" />
<asp:Image ID="imgListFrom" runat="server" />
<asp:Label ID="lblTo" runat="server" />
<asp:TextBox ID="txtTo" runat="server" AutoPostBack="true" />
<asp:Image ID="imgListTo" runat="server" />
<asp:TextBox ID="txtEmployeeIDS" runat="server" />
<asp:ImageButton ID="Image1" runat="server" />
<asp:Panel ID="PanFilter" runat="server" />
<asp:CheckBox ID="chkApprovedOnly" runat="server" />
<asp:CheckBox ID="chkUnApprovedOnly" runat="server" />
<asp:CheckBox ID="chkSubmittedOnly" runat="server" />
<asp:CheckBox ID="chkRejectedOnly" runat="server" />
<asp:Label ID="lblPeriod" runat="server" />
<asp:DropDownList ID="ddPTOPeriod" runat="server" AutoPostBack="true"><asp:ListItem>All</asp:ListItem><asp:ListItem>This Month</asp:ListItem><asp:ListItem>Last Month</asp:ListItem><asp:ListItem>As Of Last Month</asp:ListItem><asp:ListItem>This Year To Date</asp:ListItem><asp:ListItem>This Year</asp:ListItem><asp:ListItem>This Fiscal Year To Date</asp:ListItem><asp:ListItem>This Fiscal Year</asp:ListItem><asp:ListItem>Last 2 Months</asp:ListItem><asp:ListItem>Last 3 Months</asp:ListItem><asp:ListItem>Custom</asp:ListItem></asp:DropDownList>
<asp:Label ID="Label4" runat="server" />
<asp:TextBox ID="txtDateFrom" runat="server" />
<asp:Label ID="lblToday" runat="server" />
<asp:TextBox ID="txtDateTo" runat="server" />
<asp:Panel ID="pnlTextBox" runat="server" />
<asp:Label ID="lblRequestText" runat="server" />
<textarea id="txtAreaPTORequest" runat="server"></textarea>
<asp:Label ID="lblApprovedNote" runat="server" />
<textarea id="txtAreaPTOApproval" runat="server"></textarea>
<asp:DataGrid ID="gridPTOReview" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true" AllowPaging="true" AllowCustomPaging="true"><Columns>
<asp:BoundColumn DataField="PTOID" HeaderText="PTOID" SortExpression="PTOID" />
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate> <asp:CheckBox ID="chkSelect" runat="server" AutoPostBack="true" OnCheckedChanged="chkSelect_Clicked" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="DateRequested" HeaderText="Requested" SortExpression="DateRequested" />
<asp:BoundColumn DataField="EmployeeID" HeaderText="Employee Name" SortExpression="EmployeeID" />
<asp:BoundColumn DataField="EmployeeID" HeaderText="Employee" SortExpression="EmployeeID" />
<asp:BoundColumn DataField="StartDate" HeaderText="Start" SortExpression="StartDate" />
<asp:BoundColumn DataField="EndDate" HeaderText="End" SortExpression="EndDate" />
<asp:BoundColumn DataField="TotalHours" HeaderText="Hours" SortExpression="TotalHours" />
<asp:BoundColumn DataField="CompTimeHours" HeaderText="Comp Time" SortExpression="CompTimeHours" />
<asp:BoundColumn DataField="RequestMemo" HeaderText="Request Memo" SortExpression="RequestMemo" />
<asp:BoundColumn DataField="AdminMemo" HeaderText="Admin Memo" SortExpression="AdminMemo" />
<asp:TemplateColumn HeaderText="Status"><ItemTemplate><asp:Image ID="imgStatusButton" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ApprovalStatus" HeaderText="Approval Status" SortExpression="ApprovalStatus" />
<asp:BoundColumn DataField="ApprovalStatus" Visible="False" />
<asp:BoundColumn DataField="ApprovedBy" HeaderText="Approver" SortExpression="ApprovedBy" />
</Columns></asp:DataGrid>
<asp:HiddenField ID="HiddenMessage" runat="server" />
<asp:Panel ID="pnlDetails" runat="server" />
<asp:HiddenField ID="hdnPTOID" runat="server" />
<asp:HiddenField ID="hdnStatus" runat="server" />
<asp:Panel ID="Panel1" runat="server" />
<asp:LinkButton ID="lnkUpdate" runat="server" Text="lnkUpdate" />
<asp:Panel ID="pnlTimeOffPeriod" runat="server" />
<asp:Label ID="lblTimeOffPeriod" runat="server" />
<asp:Label ID="lblTimeOffFrom" runat="server" />
<asp:TextBox ID="txtTimeOffFrom" runat="server" />
<asp:Label ID="lblTimeOffPeriodTo" runat="server" />
<asp:TextBox ID="txtTimeOffTo" runat="server" />
<asp:Label ID="lblTimeOffPeriodHours" runat="server" />
<asp:TextBox ID="txtTOPHours" runat="server" />
<asp:Panel ID="pnlTimeOffDistribution" runat="server" />
<asp:Label ID="lblTimeOffDistribution" runat="server" />
<asp:Label ID="lblPaidHours" runat="server" />
<asp:TextBox ID="txtPaidHours" runat="server" />
<asp:Label ID="lblUNPaidHours" runat="server" />
<asp:TextBox ID="txtUNPaidHours" runat="server" />
<asp:Label ID="lblCompHours" runat="server" />
<asp:TextBox ID="txtCompHours" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnAllowEdit" runat="server" />
</form></body></html>
