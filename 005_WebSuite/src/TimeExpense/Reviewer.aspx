<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Reviewer" %>
<html><head runat="server"><title>Reviewer</title></head><body><form id="form1" runat="server">
<asp:LinkButton ID="lnkHelp" runat="server" Text="lnkHelp" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="lnkPrint" />
<asp:LinkButton ID="lnkApprove" runat="server" Text="lnkApprove" />
<asp:LinkButton ID="lnkUnApprove" runat="server" Text="lnkUnApprove" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="lnkRefresh" />
<asp:LinkButton ID="lnkSubmit" runat="server" Text="lnkSubmit" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlSelectionPanel" runat="server" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:DropDownList ID="cmbViewBy" runat="server" AutoPostBack="true"><asp:ListItem>All</asp:ListItem></asp:DropDownList>
<asp:Label ID="lblFrom" runat="server" />
<asp:TextBox ID="txtFrom" runat="server" />
<asp:Image ID="imgListFrom" runat="server" />
<asp:DropDownList ID="cmbFrom" runat="server" />
<asp:Label ID="lblTo" runat="server" />
<asp:TextBox ID="txtTo" runat="server" />
<asp:Image ID="imgListTo" runat="server" />
<asp:DropDownList ID="cmbTo" runat="server" />
<asp:LinkButton ID="lnkShowFilters" runat="server" Text="lnkShowFilters" />
<asp:Label ID="lblPeriod" runat="server" />
<asp:DropDownList ID="cmbPeriod" runat="server" AutoPostBack="true" />
<asp:Label ID="Label3" runat="server" />
<asp:TextBox ID="txtDateFrom" runat="server" />
<asp:Label ID="lblToday" runat="server" />
<asp:TextBox ID="txtDateTo" runat="server" />
<asp:Panel ID="PanelMoreFilters" runat="server" />
<asp:CheckBox ID="chkApprovedOnly" runat="server" />
<asp:CheckBox ID="chkUnApprovedOnly" runat="server" />
<asp:CheckBox ID="chkBilledOnly" runat="server" />
<asp:CheckBox ID="chkUnBilledOnly" runat="server" />
<asp:CheckBox ID="chkSubmittedOnly" runat="server" />
<asp:CheckBox ID="chkUnSubmittedOnly" runat="server" />
<asp:CheckBox ID="chkRejectedOnly" runat="server" />
<asp:CheckBox ID="Chck_ShowVendorBills" runat="server" />
<asp:CheckBox ID="Chck_ShowBillableOnly" runat="server" />
<asp:CheckBox ID="Chck_ShowNonBillableOnly" runat="server" />
<asp:CheckBox ID="Chck_ShowTEntryOnly" runat="server" />
<asp:CheckBox ID="Chck_ShowExpenseEntryOnly" runat="server" />
<asp:HiddenField ID="hdnTEELID" runat="server" />
<asp:HiddenField ID="hdnType" runat="server" />
<asp:HiddenField ID="HiddenFieldProjectID" runat="server" />
<div id="DivgridHeaderid" runat="server"></div>
<div id="Divgrid" runat="server"></div>
<asp:DataGrid ID="grdReviewer" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true" AllowPaging="true" AllowCustomPaging="true"><Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate> <asp:CheckBox ID="chkSelected" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="dDate" HeaderText="Date" SortExpression="dDate" />
<asp:BoundColumn DataField="EmployeeID" HeaderText="Employee" SortExpression="EmployeeID" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project" SortExpression="ProjectID" />
<asp:BoundColumn DataField="ProjectName" HeaderText="Project Name" SortExpression="ProjectName" />
<asp:BoundColumn DataField="ItemID" HeaderText="Item" SortExpression="ItemID" />
<asp:BoundColumn DataField="ClassName" HeaderText="Class" SortExpression="ClassName" />
<asp:TemplateColumn HeaderText="Units"><ItemTemplate><asp:Label ID="lblHrs" runat="server" Text='<%# Eval("Units") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotHrs" runat="server" /><asp:Label ID="LblTotUnits" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Description" HeaderText="Description" SortExpression="Description" />
<asp:TemplateColumn HeaderText="Cost Rate"><ItemTemplate><asp:Label ID="LblCostRate" runat="server" Text='<%# Eval("CRate") %>' /><asp:TextBox ID="txtCRate" runat="server" Visible="false" /></ItemTemplate><FooterTemplate><asp:Label ID="LblTotCostRate" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="InvNum" HeaderText="Invoice" SortExpression="InvNum" />
<asp:TemplateColumn HeaderText="Bill Rate"><ItemTemplate><asp:Label ID="LblBillRate" runat="server" Text='<%# Eval("BRate") %>' /><asp:TextBox ID="txtBRate" runat="server" Visible="false" /></ItemTemplate><FooterTemplate><asp:Label ID="LblTotBillRate" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Charge Amount"><ItemTemplate><asp:Label ID="LblChrgAmount" runat="server" Text='<%# Eval("ChgAmount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="LblTotChrgAmount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Cost Amount"><ItemTemplate><asp:Label ID="LblCostAmount" runat="server" Text='<%# Eval("CAmount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="LblTotCostAmount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Amount"><ItemTemplate><asp:Label ID="LblTEELAmount" runat="server" Text='<%# Eval("TEELAmount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="LblTotTEELAmount" runat="server" /><asp:Label ID="LblGrandAmount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Type"><ItemTemplate> <asp:Image ID="imgType" runat="server" /> <asp:Label ID="LBLType" runat="server" Text='<%# Eval("TYPE") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="MU"><ItemTemplate><asp:Label ID="Lblwud" runat="server" Text='<%# Eval("MU") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Memo"><ItemTemplate><asp:LinkButton ID="LnkMemo" runat="server" CommandName="Memo" Text="Memo" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Approved"><HeaderTemplate><asp:CheckBox ID="chkSelectHeaderApprove" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkApproved" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Billed"><ItemTemplate><asp:CheckBox ID="chkBilled" runat="server" Enabled="false" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ApprovalStatus" HeaderText="Status" SortExpression="ApprovalStatus" />
<asp:BoundColumn DataField="BillStatus" HeaderText="Bill Status" SortExpression="BillStatus" />
<asp:BoundColumn DataField="ID" HeaderText="ID" SortExpression="ID" />
<asp:BoundColumn DataField="Memo22" HeaderText="Memo Text" SortExpression="Memo22" />
<asp:TemplateColumn HeaderText="Bill"><ItemTemplate><asp:Image ID="imgVendorBill" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Files"><ItemTemplate><asp:LinkButton ID="imgAttachments" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Approval"><ItemTemplate><asp:Image ID="imgSubmit" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:Panel ID="pnlMemo" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:LinkButton ID="lnkSaveMemo" runat="server" Text="lnkSaveMemo" />
<asp:Panel ID="pnlDetails" runat="server" />
<asp:Label ID="lblCurrentID" runat="server" />
<asp:Label ID="lblCostRate" runat="server" />
<asp:Label ID="txtCostRate" runat="server" />
<asp:Label ID="lblBillRate" runat="server" />
<asp:Label ID="txtBillRate" runat="server" />
<asp:Label ID="lblInvNum" runat="server" />
<asp:Label ID="txtInvNum" runat="server" />
<asp:Label ID="lblApprovedBy" runat="server" />
<asp:Label ID="txtApprovedBy" runat="server" />
<asp:Label ID="lblBilled" runat="server" />
<asp:Label ID="txtBilled" runat="server" />
<asp:CheckBox ID="chkMemoOnInv" runat="server" />
<asp:CheckBox ID="chkMemoOnJournal" runat="server" />
<asp:CheckBox ID="chkExtra" runat="server" />
<asp:CheckBox ID="chkOT" runat="server" />
<asp:CheckBox ID="chkCT" runat="server" />
<asp:CheckBox ID="chkFlag1" runat="server" />
<asp:CheckBox ID="chkFlag2" runat="server" />
<asp:CheckBox ID="chkFlag3" runat="server" />
<asp:Label ID="lblVendorBill" runat="server" />
<asp:LinkButton ID="lnkVendorBill" runat="server" Text="lnkVendorBill" />
<asp:Label ID="lblCostAmount" runat="server" />
<asp:Label ID="txtCostAmount" runat="server" />
<asp:Label ID="lblMarkup" runat="server" />
<asp:Label ID="txtMarkup" runat="server" />
<asp:Label ID="lblOther1" runat="server" />
<asp:Label ID="txtOther1" runat="server" />
<asp:Label ID="lblOther2" runat="server" />
<asp:Label ID="txtOther2" runat="server" />
<asp:Label ID="lblOther3" runat="server" />
<asp:Label ID="txtOther3" runat="server" />
<asp:Label ID="lblOther4" runat="server" />
<asp:Label ID="txtOther4" runat="server" />
<asp:Label ID="lblOther5" runat="server" />
<asp:Label ID="txtOther5" runat="server" />
<asp:Label ID="lblOther6" runat="server" />
<asp:Label ID="txtOther6" runat="server" />
<asp:Label ID="lblCreatedOn" runat="server" />
<asp:Label ID="txtCreatedOn" runat="server" />
<asp:Label ID="lblLinkFile" runat="server" />
<asp:LinkButton ID="lnkLinkFile" runat="server" Text="lnkLinkFile" />
<asp:Label ID="lblClassification" runat="server" />
<asp:Label ID="txtClassification" runat="server" />
<asp:Label ID="lblAhoursUnits" runat="server" />
<asp:Label ID="txtAhoursUnits" runat="server" />
<asp:HiddenField ID="HidenFocus" runat="server" />
<asp:HiddenField ID="HdnChkSecurity_ShowExpnsCostAmunt" runat="server" />
<asp:HiddenField ID="HdnChkScrity_ShowBillCostRate" runat="server" />
</form></body></html>
