<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Vendor_frmVendorHistory" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:Label ID="lblHeadingPO" runat="server" />
<asp:Panel ID="Panel1" runat="server" />
<asp:DropDownList ID="ddRows" runat="server"></asp:DropDownList>
<asp:Label ID="Label4" runat="server" />
<asp:Label ID="lblTotAmtPO" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:ImageButton ID="cmdClose" runat="server" />
<asp:DataGrid ID="grdPO" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn HeaderText="PO Number" DataField="PONumber" SortExpression="PONumber" />
<asp:BoundColumn HeaderText="Date" DataField="PODate" SortExpression="PODate" />
<asp:BoundColumn HeaderText="Client ID" DataField="ClientID" SortExpression="ClientID" />
<asp:BoundColumn HeaderText="Status" DataField="Status" SortExpression="Status" />
<asp:BoundColumn HeaderText="Amount" DataField="Amount" SortExpression="Amount" />
<asp:BoundColumn HeaderText="IsInActive" DataField="IsInActive" SortExpression="IsInActive" />
<asp:BoundColumn HeaderText="POID" DataField="POID" SortExpression="POID" />
</Columns>
</asp:DataGrid>
<asp:Label ID="lblVendorHistory" runat="server" />
<asp:Label ID="lblTotAmt" runat="server" />
<asp:DataGrid ID="grdVendorHistory" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn HeaderText="Bill Number" DataField="BillNumber" SortExpression="BillNumber" />
<asp:BoundColumn HeaderText="Date" DataField="BillDate" SortExpression="BillDate" />
<asp:BoundColumn HeaderText="Due Date" DataField="BillDueDate" SortExpression="BillDueDate" />
<asp:BoundColumn HeaderText="Status" DataField="Status" SortExpression="Status" />
<asp:BoundColumn HeaderText="Amount" DataField="Amount" SortExpression="Amount" />
<asp:BoundColumn HeaderText="VendorBillID" DataField="VendorBillID" SortExpression="VendorBillID" />
<asp:BoundColumn HeaderText="APTransactionID" DataField="APTransactionID" SortExpression="APTransactionID" />
</Columns>
</asp:DataGrid>
<asp:Label ID="lblCredits" runat="server" />
<asp:Label ID="lblTotAmtCredits" runat="server" />
<asp:HiddenField ID="hdnTotalCreditAmount" runat="server" />
<asp:DataGrid ID="gridVendorCredit" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn HeaderText="Ref" DataField="Ref" SortExpression="Ref" />
<asp:BoundColumn HeaderText="Date" DataField="Date" SortExpression="Date" />
<asp:BoundColumn HeaderText="Amount" DataField="Amount" SortExpression="Amount" />
<asp:BoundColumn HeaderText="Used" DataField="Used" SortExpression="Used" />
<asp:BoundColumn HeaderText="Status" DataField="Status" SortExpression="Status" />
<asp:BoundColumn HeaderText="APID" DataField="APID" SortExpression="APID" />
<asp:BoundColumn HeaderText="TransactionType" DataField="TransactionType" SortExpression="TransactionType" />
</Columns>
</asp:DataGrid>
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
</form></body></html>
