<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.AllocateHrsUnits.Project_AllocateHrsUnits" %>
<html><body><form id="form1" runat="server">
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:TextBox ID="txtProject" runat="server" AutoPostBack="True" />
<input type="hidden" id="hdn_doPostBackProject" value="0" />
<asp:DropDownList ID="ddViewBy" runat="server" AutoPostBack="True" />
<asp:TextBox ID="txtActivity" runat="server" />
<asp:TextBox ID="txtControlUnits" runat="server" />
<asp:TextBox ID="txtStartDate" runat="server" />
<asp:TextBox ID="txtEndDate" runat="server" />
<asp:TextBox ID="txtDelay" runat="server" />
<asp:TextBox ID="txtPercentComplete" runat="server" />
<asp:DropDownList ID="ddPriority" runat="server" />
<asp:DropDownList ID="ddPredecessorTask" runat="server" />
<asp:TextBox ID="txtAllocateMemo" runat="server" />
<asp:TextBox ID="txtEmployee" runat="server" AutoPostBack="True" />
<div id="DivCalendarView" runat="server"></div>
<asp:DropDownList ID="ddViewByCalView" runat="server" AutoPostBack="True" />
<asp:DropDownList ID="ddInterval" runat="server" AutoPostBack="True"><asp:ListItem>Week</asp:ListItem><asp:ListItem>Month</asp:ListItem></asp:DropDownList>
<asp:TextBox ID="txtPeriodIncluding" runat="server" />
<asp:DropDownList ID="ddMode" runat="server" AutoPostBack="True" />
<asp:HiddenField ID="hdnEmployee" runat="server" />
<asp:HiddenField ID="hdnActivity" runat="server" />
<asp:HiddenField ID="hdnExpense" runat="server" />
<asp:HiddenField ID="hdnItemDescription" runat="server" />
<asp:Panel ID="pannelTB" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="ImgNotifications" runat="server" Text="ImgNotifications" />
<asp:LinkButton ID="lnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkUpdate" runat="server" Text="Update" />
<asp:Label ID="lblProjectGroup" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkPrintAllocation1" runat="server" Text="PrintAllocation1" />
<asp:LinkButton ID="lnkPrintAllocation2" runat="server" Text="PrintAllocation2" />
<asp:LinkButton ID="lnkPrintAllocation3" runat="server" Text="PrintAllocation3" />
<asp:LinkButton ID="lnkCopyFromBudget" runat="server" Text="CopyFromBudget" />
<asp:LinkButton ID="lnkCopyFromProject" runat="server" Text="CopyFromProject" />
<asp:Panel ID="divToggleView" runat="server" />
<asp:LinkButton ID="lnkAllocationView" runat="server" Text="AllocationView" />
<asp:LinkButton ID="lnkCalView" runat="server" Text="CalView" />
<div id="toolbar2" runat="server"></div>
<asp:LinkButton ID="lnkPrevious7Weeks" runat="server" Text="Previous7Weeks" />
<asp:LinkButton ID="lnkNext7Weeks" runat="server" Text="Next7Weeks" />
<div id="DivAllocationView" runat="server"></div>
<asp:Panel ID="panelmain" runat="server" />
<asp:Label ID="lblProjectID" runat="server" />
<asp:Image ID="imgList" runat="server" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:CheckBox ID="chk_Vendor" runat="server" AutoPostBack="True" />
<asp:CheckBox ID="chk_Conflict" runat="server" AutoPostBack="True" />
<asp:CheckBox ID="chkShowActiveProjOnly" runat="server" AutoPostBack="True" />
<asp:CheckBox ID="chkGanttView" runat="server" />
<asp:Panel ID="panelmain2" runat="server" />
<asp:Label ID="lblActivity" runat="server" />
<asp:Image ID="imgLstAct" runat="server" />
<asp:Label ID="lblControlUnits" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:Label ID="lblDelay" runat="server" />
<asp:Label ID="lblPercentComplete" runat="server" />
<asp:Label ID="lblPriority" runat="server" />
<asp:Label ID="lblPredecessorTask" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<img id="memoTimeStamp" runat="server" />
<asp:Image ID="imglstEmp" runat="server" />
<asp:Label ID="lblEmployeeID" runat="server" />
<asp:Label ID="lblViewbyCalView" runat="server" />
<asp:Label ID="lblInterval" runat="server" />
<asp:Label ID="lblPeriodIncluding" runat="server" />
<asp:Label ID="lblMode" runat="server" />
<div id="divCopyFromProject" runat="server"></div>
<div id="Div1" runat="server"></div>
<asp:Label ID="lblCopyFromProject" runat="server" />
<asp:TextBox ID="txtCopyFromProject" runat="server" />
<asp:Image ID="imgLstCopyFromProject" runat="server" />
<asp:HiddenField ID="lineid" runat="server" />
<asp:HiddenField ID="hdnViewBY" runat="server" />
<asp:HiddenField ID="hdnMore" runat="server" />
<asp:HiddenField ID="hdnAllocateGrid" runat="server" />
<asp:HiddenField ID="postback" runat="server" />
<asp:HiddenField ID="currentDateCulture" runat="server" />
<asp:HiddenField ID="hdnEndDate" runat="server" />
<asp:HiddenField ID="hdnDelay" runat="server" />
<asp:HiddenField ID="hdnPercentComplete" runat="server" />
<asp:HiddenField ID="hdnAssociatedBudgetID" runat="server" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnAllowAddNew" runat="server" />
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
<asp:HiddenField ID="hdnAllowUpdateGant" runat="server" />
<asp:HiddenField ID="hdnClosingDate" runat="server" />
<asp:DataGrid ID="gridEmpControlData" runat="server" AutoGenerateColumns="False" AllowSorting="True">
<Columns>
<asp:ButtonColumn CommandName="Select" Text="Select" />
<asp:TemplateColumn HeaderText="Gantt"><ItemTemplate><asp:HiddenField ID="hdnDuration" runat="server" /><asp:HiddenField ID="hdnStartDate" runat="server" /><asp:HiddenField ID="hdnEndDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="EmployeeID" HeaderText="Employee ID" SortExpression="EmployeeID" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project ID" SortExpression="ProjectID" />
<asp:BoundColumn DataField="ID" HeaderText="ID" SortExpression="ID" />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="Units" HeaderText="Units" />
<asp:TemplateColumn HeaderText="Expense"><ItemTemplate><asp:CheckBox ID="chkIsExpense" runat="server" Enabled="False" Checked='<%# Eval("IsExpense").ToString() != "0" && Eval("IsExpense").ToString() != "False" %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Group"><ItemTemplate><asp:CheckBox ID="chkIsGroup" runat="server" Enabled="False" Checked='<%# Eval("IsItemGroup").ToString() == "-1" || Eval("IsItemGroup").ToString() == "True" %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Employee Group"><ItemTemplate><asp:CheckBox ID="chkIsEmpGroup" runat="server" Enabled="False" Checked='<%# Eval("IsEmployeeGroup").ToString() == "-1" || Eval("IsEmployeeGroup").ToString() == "True" %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="StartDate" HeaderText="Start Date" SortExpression="StartDate" DataFormatString="{0:d}" />
<asp:BoundColumn DataField="EndDate" HeaderText="End Date" SortExpression="EndDate" DataFormatString="{0:d}" />
<asp:BoundColumn DataField="Delay" HeaderText="Delay(Days)" />
<asp:BoundColumn DataField="PercentComplete" HeaderText="% Complete" />
<asp:BoundColumn DataField="Priority" HeaderText="Priority" />
<asp:BoundColumn DataField="PredecessorTask" HeaderText="Predecessor Task" />
<asp:BoundColumn DataField="TextMemo" HeaderText="TextMemo" Visible="False" />
<asp:BoundColumn DataField="LineID" HeaderText="LineID" Visible="False" />
</Columns>
</asp:DataGrid>
<asp:GridView ID="gridCalview" runat="server" AutoGenerateColumns="False" ShowFooter="True"><Columns><asp:TemplateField><ItemTemplate><asp:GridView ID="gridChildCalview" runat="server" AutoGenerateColumns="False" OnRowDataBound="gridChildCalview_RowDataBound"><Columns><asp:BoundField DataField="EmployeeID" HeaderText="EmployeeID" /><asp:BoundField DataField="ID" HeaderText="ID" /><asp:BoundField DataField="Name" HeaderText="Name" /><asp:BoundField DataField="EmployeeTitle" HeaderText="Title" /><asp:BoundField DataField="Actual Hours" HeaderText="Actual Hours" /><asp:BoundField DataField="SchHours" HeaderText="Scheduled Hours" /><asp:BoundField DataField="WEEK1" HeaderText="WEEK1" /><asp:BoundField DataField="WEEK2" HeaderText="WEEK2" /><asp:BoundField DataField="WEEK3" HeaderText="WEEK3" /><asp:BoundField DataField="WEEK4" HeaderText="WEEK4" /><asp:BoundField DataField="WEEK5" HeaderText="WEEK5" /><asp:BoundField DataField="WEEK6" HeaderText="WEEK6" /><asp:BoundField DataField="WEEK7" HeaderText="WEEK7" /><asp:BoundField DataField="WEEK8" HeaderText="WEEK8" /><asp:BoundField DataField="WEEK9" HeaderText="WEEK9" /><asp:BoundField DataField="WEEK10" HeaderText="WEEK10" /></Columns></asp:GridView></ItemTemplate></asp:TemplateField><asp:BoundField DataField="ID" HeaderText="ID" /><asp:BoundField DataField="EmpName" HeaderText="Name" /><asp:BoundField DataField="EmpTitle" HeaderText="Title" /><asp:BoundField DataField="StandardHours" HeaderText="StandardHours" /><asp:BoundField DataField="Actual Hours" HeaderText="Actual Hours" /><asp:BoundField DataField="SchHours" HeaderText="Scheduled Hours" /><asp:BoundField DataField="WEEK1" HeaderText="WEEK1" /><asp:BoundField DataField="WEEK2" HeaderText="WEEK2" /><asp:BoundField DataField="WEEK3" HeaderText="WEEK3" /><asp:BoundField DataField="WEEK4" HeaderText="WEEK4" /><asp:BoundField DataField="WEEK5" HeaderText="WEEK5" /><asp:BoundField DataField="WEEK6" HeaderText="WEEK6" /><asp:BoundField DataField="WEEK7" HeaderText="WEEK7" /><asp:BoundField DataField="WEEK8" HeaderText="WEEK8" /><asp:BoundField DataField="WEEK9" HeaderText="WEEK9" /><asp:BoundField DataField="WEEK10" HeaderText="WEEK10" /></Columns></asp:GridView>
</form></body></html>
