<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.wbfrmPrintEL" %>
<html><head runat="server"><title>Print Expense Log</title></head><body><form id="Form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="cmdPrint" runat="server" Text="cmdPrint" />
<asp:LinkButton ID="lnkShowMemos" runat="server" Text="lnkShowMemos" />
<asp:LinkButton ID="cmdClose" runat="server" Text="cmdClose" />
<asp:Label ID="lblCoName" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:Label ID="lblProjName" runat="server" />
<asp:Label ID="lblProjNameText" runat="server" />
<asp:Label ID="lblID" runat="server" />
<asp:Label ID="lblEmpProj" runat="server" />
<asp:Label ID="lblPrintedOn" runat="server" />
<asp:Label ID="lblFax" runat="server" />
<asp:Label ID="lblPhone" runat="server" />
<asp:Label ID="lblCity" runat="server" />
<asp:Label ID="lblAddress" runat="server" />
<asp:DataGrid ID="gridELPrint" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true"><Columns>
<asp:BoundColumn DataField="ELDate" HeaderText="Date" SortExpression="ELDate" />
<asp:BoundColumn DataField="ID" HeaderText="ID" SortExpression="ID" />
<asp:BoundColumn DataField="ExpID" HeaderText="Expense" SortExpression="ExpID" />
<asp:BoundColumn DataField="ELDescription" HeaderText="Description" SortExpression="ELDescription" />
<asp:BoundColumn DataField="ELUnits" HeaderText="Units" SortExpression="ELUnits" />
<asp:BoundColumn DataField="ELCostForeign" HeaderText="Cost" SortExpression="ELCostForeign" />
<asp:BoundColumn DataField="ELChgAmt" HeaderText="Amount" SortExpression="ELChgAmt" />
<asp:BoundColumn DataField="ELBillable" HeaderText="Billable" SortExpression="ELBillable" />
<asp:BoundColumn DataField="ELPosted" HeaderText="Approved" SortExpression="ELPosted" />
<asp:BoundColumn DataField="ELBilled" HeaderText="Billed" SortExpression="ELBilled" />
<asp:TemplateColumn HeaderText="Bill"><ItemTemplate><asp:Image ID="imgVendorBill" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CreatedOn" HeaderText="Created On" SortExpression="CreatedOn" />
<asp:BoundColumn DataField="TransactionInvNum" HeaderText="Invoice" SortExpression="TransactionInvNum" />
<asp:BoundColumn DataField="ForeignAmount" HeaderText="Foreign Amount" SortExpression="ForeignAmount" />
<asp:BoundColumn DataField="CostAmt" HeaderText="Cost Amount" SortExpression="CostAmt" />
<asp:TemplateColumn HeaderText="Check"><ItemTemplate><asp:Label ID="lblCheckNumber" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ELReimbAmt" HeaderText="Reimbursable" SortExpression="ELReimbAmt" />
<asp:BoundColumn DataField="ELID" HeaderText="ELID" SortExpression="ELID" />
<asp:BoundColumn DataField="ELMarkUp" HeaderText="Markup" SortExpression="ELMarkUp" />
<asp:BoundColumn DataField="Classification" HeaderText="Classification" SortExpression="Classification" />
<asp:TemplateColumn HeaderText="Files"><ItemTemplate><asp:LinkButton ID="imgAttachments" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:Label ID="lblReportTitle" runat="server" />
</form></body></html>
