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
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
</Columns>
</asp:DataGrid>
<asp:Label ID="lblVendorHistory" runat="server" />
<asp:Label ID="lblTotAmt" runat="server" />
<asp:DataGrid ID="grdVendorHistory" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="Status" DataField="Status" />
<asp:BoundColumn HeaderText="APTransactionID" DataField="APTransactionID" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
</Columns>
</asp:DataGrid>
<asp:Label ID="lblCredits" runat="server" />
<asp:Label ID="lblTotAmtCredits" runat="server" />
<asp:HiddenField ID="hdnTotalCreditAmount" runat="server" />
<asp:DataGrid ID="gridVendorCredit" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
<asp:BoundColumn HeaderText="" DataField="" />
</Columns>
</asp:DataGrid>
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
</form></body></html>
