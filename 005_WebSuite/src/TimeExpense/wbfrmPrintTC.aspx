<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.wbfrmPrintTC" %>
<html><head runat="server"><title>Print Time Card</title></head><body><form id="Form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="cmdPrint" runat="server" Text="cmdPrint" />
<asp:LinkButton ID="lnkShowMemoswithTime" runat="server" Text="lnkShowMemoswithTime" />
<asp:LinkButton ID="lnkShowMemos" runat="server" Text="lnkShowMemos" />
<asp:LinkButton ID="cmdClose" runat="server" Text="cmdClose" />
<asp:Label ID="lblCoName" runat="server" />
<asp:Label ID="Label7" runat="server" />
<asp:Label ID="lblTotalHrs" runat="server" />
<asp:Label ID="lblOTHrs" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:Label ID="lblRegHrs" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:Label ID="lblProjName" runat="server" />
<asp:Label ID="lblProjNameText" runat="server" />
<asp:Label ID="lblID" runat="server" />
<asp:Label ID="lblEmpProj" runat="server" />
<asp:Label ID="lblPrintedOn" runat="server" />
<asp:Label ID="lblReportTitle" runat="server" />
<asp:Label ID="lblFax" runat="server" />
<asp:Label ID="lblPhone" runat="server" />
<asp:Label ID="lblCity" runat="server" />
<asp:Label ID="lblAddress" runat="server" />
<asp:DataGrid ID="gridTEPrint" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true"><Columns>
<asp:BoundColumn DataField="TEDate" HeaderText="Date" SortExpression="TEDate" />
<asp:BoundColumn DataField="ID" HeaderText="ID" SortExpression="ID" />
<asp:BoundColumn DataField="ProjectName" HeaderText="Project Name" SortExpression="ProjectName" />
<asp:BoundColumn DataField="ActivityID" HeaderText="Activity" SortExpression="ActivityID" />
<asp:BoundColumn DataField="TEDescription" HeaderText="Description" SortExpression="TEDescription" />
<asp:BoundColumn DataField="aHours" HeaderText="Hours" SortExpression="aHours" />
<asp:BoundColumn DataField="TEHours" HeaderText="B Hours" SortExpression="TEHours" />
<asp:BoundColumn DataField="TEBill" HeaderText="Billable" SortExpression="TEBill" />
<asp:BoundColumn DataField="TEPosted" HeaderText="Approved" SortExpression="TEPosted" />
<asp:BoundColumn DataField="TEMemoExists" HeaderText="Memo" SortExpression="TEMemoExists" />
<asp:TemplateColumn HeaderText="Bill"><ItemTemplate><asp:Image ID="imgVendorBill" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CreatedOn" HeaderText="Created On" SortExpression="CreatedOn" />
<asp:TemplateColumn HeaderText="Status" SortExpression="ApprovalStatus"><ItemTemplate><asp:Image ID="imgSubmit" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="TEOT" HeaderText="OT" SortExpression="TEOT" />
</Columns></asp:DataGrid>
<asp:Label ID="lblBHours" runat="server" />
<asp:Label ID="Label6" runat="server" />
<asp:Label ID="lblNBHours" runat="server" />
<asp:Label ID="Label8" runat="server" />
</form></body></html>
