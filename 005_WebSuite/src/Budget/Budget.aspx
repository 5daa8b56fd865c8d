<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Budget" %>
<html><body><form id="Form1" runat="server">
<input type="hidden" id="Hidden2" value="0" />
<asp:TextBox ID="txtCreatedby" runat="server" AutoPostBack="true" />
<asp:Image ID="lstEmp" runat="server" />
<asp:Label ID="Label10" runat="server" />
<asp:TextBox ID="txtBudgetDesc" runat="server" />
<asp:Label ID="Label9" runat="server" />
<asp:DropDownList ID="ddSFS" runat="server" AutoPostBack="true" />
<asp:Label ID="Label12" runat="server" />
<asp:DropDownList ID="ddEFS" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkShowVendors" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkApprove" runat="server" />
<asp:LinkButton ID="lnkbtnshowEst" runat="server" Text="btnshowEst" />
<asp:CheckBox ID="ChkApprovedOnly" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlTotalSummary" runat="server">
<asp:Label ID="Label1" runat="server" />
<asp:TextBox ID="txtLabTotal" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:TextBox ID="txtExpTotal" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:TextBox ID="txtMiscAmt" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:TextBox ID="txtTotal" runat="server" />
</asp:Panel>
<asp:CheckBox ID="chkGetRatesFromActivity" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkAddNewItem" runat="server" Text="AddNewItem" />
<asp:Panel ID="Panel1" runat="server" />
<asp:LinkButton ID="btnService" runat="server" Text="btnService" />
<asp:LinkButton ID="btnExpense" runat="server" Text="btnExpense" />
<asp:Panel ID="pnlToolBarNewEdit" runat="server" />
<asp:LinkButton ID="lnkHelpPnlEdit" runat="server" Text="HelpPnlEdit" />
<asp:LinkButton ID="lnkPrintPnlEdit" runat="server" Text="PrintPnlEdit" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
<asp:LinkButton ID="lnkUpdate" runat="server" Text="Update" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkAddNewExpPnlEdit" runat="server" Text="AddNewExpPnlEdit" />
<asp:LinkButton ID="lnkAddNewActPnlEdit" runat="server" Text="AddNewActPnlEdit" />
<asp:LinkButton ID="lnkNewClose" runat="server" Text="NewClose" />
<asp:Panel ID="pnlEditPanel" runat="server" style="display:none" />
<asp:Label ID="Label25" runat="server" />
<asp:Label ID="Label13" runat="server" />
<asp:TextBox ID="txtEmp" runat="server" AutoPostBack="true" />
<asp:Image ID="lnkEmpList" runat="server" />
<asp:Label ID="lblEC" runat="server" />
<asp:TextBox ID="txtExp" runat="server" AutoPostBack="true" />
<asp:Image ID="lnkExpList" runat="server" />
<asp:Label ID="lblAC" runat="server" />
<asp:TextBox ID="txtact" runat="server" AutoPostBack="true" />
<asp:Image ID="lnkactList" runat="server" />
<asp:Label ID="lblHrs" runat="server" />
<asp:TextBox ID="txtHrs" runat="server" />
<asp:Label ID="lblUnit" runat="server" />
<asp:TextBox ID="txtUnit" runat="server" />
<asp:Label ID="Label14" runat="server" />
<asp:DropDownList ID="ddEmpGroupId" runat="server" AutoPostBack="true" />
<asp:Label ID="lblAGID" runat="server" />
<asp:DropDownList ID="ddAGID" runat="server" AutoPostBack="true" />
<asp:Label ID="lblXGID" runat="server" />
<asp:DropDownList ID="ddXGID" runat="server" AutoPostBack="true" />
<asp:Label ID="lblCost" runat="server" />
<asp:TextBox ID="txtCost" runat="server" />
<asp:Label ID="lblCostRate" runat="server" />
<asp:TextBox ID="TxtCostRate" runat="server" />
<asp:Label ID="Label17" runat="server" />
<asp:TextBox ID="txtDesc" runat="server" />
<asp:Label ID="lblRate" runat="server" />
<asp:TextBox ID="txtRate" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:Panel ID="PanelCustomFields22" runat="server" />
<asp:Label ID="Lbl1Other1" runat="server" />
<asp:TextBox ID="TxtOther1" runat="server" />
<asp:Image ID="imgCustom1" runat="server" />
<asp:Label ID="Lbl1Other2" runat="server" />
<asp:TextBox ID="TxtOther2" runat="server" />
<asp:Image ID="imgCustom2" runat="server" />
<asp:LinkButton ID="lnkInvoice" runat="server" Text="Invoice" />
<asp:LinkButton ID="lnkAssign" runat="server" Text="Assign" />
<asp:LinkButton ID="lnkDeleteBudget" runat="server" Text="DeleteBudget" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkPrintBud" runat="server" Text="PrintBud" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" Text="AttachFiles" />
<asp:LinkButton ID="lnkSubmit" runat="server" Text="Submit" />
<asp:LinkButton ID="lnkExit" runat="server" Text="Exit" />
<asp:LinkButton ID="lnkCancel0" runat="server" Text="Cancel0" />
<asp:Panel ID="Panel8" runat="server" />
<asp:LinkButton ID="lnkShowCustomFields" runat="server" Text="ShowCustomFields" />
<asp:TextBox ID="TxtOther3" runat="server" />
<asp:TextBox ID="txtTax1" runat="server" />
<asp:TextBox ID="txtDone" runat="server" />
<asp:TextBox ID="txtTax2" runat="server" />
<asp:TextBox ID="txtMU" runat="server" />
<asp:TextBox ID="txtTax3" runat="server" />
<asp:TextBox ID="txtBudget_ItemMemo" runat="server" />
<asp:DropDownList ID="ddStatus" runat="server"><asp:ListItem>Active</asp:ListItem><asp:ListItem>Inactive</asp:ListItem></asp:DropDownList>
<asp:DropDownList ID="ddCProjectID" runat="server" />
<div id="toolbar" runat="server"></div>
<asp:LinkButton ID="lnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkCreateEst" runat="server" Text="CreateEst" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkClose" runat="server" Text="Close" />
<asp:LinkButton ID="lnkAddActivityCumulative" runat="server" Text="AddActivityCumulative" />
<asp:LinkButton ID="lnkAddExpenseCumulative" runat="server" Text="AddExpenseCumulative" />
<asp:Panel ID="pnlMain" runat="server" />
<asp:Label ID="lblCProjectID" runat="server" />
<asp:DropDownList ID="ddBudgetId" runat="server" />
<asp:Panel ID="pnlContractMessage" runat="server" Visible="false">
<asp:Label ID="LblMsgContractMessage" runat="server" />
<asp:Button ID="BtnOkPnlMsgOnbilled" runat="server" Text="OK" />
<asp:Button ID="BtnCancelPnlMsgOnbilled" runat="server" Text="Cancel" />
</asp:Panel>
<asp:HiddenField ID="fbIsExpPartOfCont" runat="server" />
<asp:HiddenField ID="fbIsBudgetEqToConAmnt" runat="server" />
<asp:DataGrid ID="gridService" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" PageSize="10" AllowSorting="true" ShowFooter="true"><Columns>
<asp:BoundColumn DataField="BAID" HeaderText="BAID" SortExpression="BAID" />
<asp:BoundColumn DataField="Employee" HeaderText="Employee" SortExpression="Employee" />
<asp:BoundColumn DataField="Activity" HeaderText="Activity" SortExpression="Activity" />
<asp:BoundColumn DataField="BADescription" HeaderText="Description" SortExpression="BADescription" />
<asp:BoundColumn DataField="BAHours" HeaderText="Hours" SortExpression="BAHours" />
<asp:BoundColumn DataField="PercentComplete" HeaderText="% Done" SortExpression="PercentComplete" />
<asp:BoundColumn DataField="Other1" HeaderText="Other1" SortExpression="Other1" />
<asp:BoundColumn DataField="Other2" HeaderText="Other2" SortExpression="Other2" />
<asp:BoundColumn DataField="BARate" HeaderText="Bill Rate" SortExpression="BARate" />
<asp:BoundColumn DataField="BACostRate" HeaderText="Cost Rate" SortExpression="BACostRate" />
<asp:BoundColumn DataField="Other3" HeaderText="Other3" SortExpression="Other3" />
<asp:BoundColumn DataField="ActualHours" HeaderText="Actual Hours" SortExpression="ActualHours" />
<asp:BoundColumn DataField="CostAmount" HeaderText="Cost Amount" SortExpression="CostAmount" />
<asp:BoundColumn DataField="ChargeAmount" HeaderText="Charge Amount" SortExpression="ChargeAmount" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project" SortExpression="ProjectID" />
<asp:TemplateColumn HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtAmt" runat="server" ReadOnly="true" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgEditSrvc" runat="server" Text="Edit" CommandName="Select" CommandArgument="SelectRow" /><asp:LinkButton ID="imgDeleteButtonSrvc" runat="server" Text="Delete" CommandName="Select" CommandArgument="DeleteRow" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddNewAct" runat="server" Text="Add" OnClick="lnkAddNewAct_Click" /></FooterTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:DataGrid ID="GridExpense" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" PageSize="10" AllowSorting="true" ShowFooter="true"><Columns>
<asp:BoundColumn DataField="BEID" HeaderText="BEID" SortExpression="BEID" />
<asp:BoundColumn DataField="Employee" HeaderText="Employee" SortExpression="Employee" />
<asp:BoundColumn DataField="Expense" HeaderText="Expense" SortExpression="Expense" />
<asp:BoundColumn DataField="BEDescription" HeaderText="Description" SortExpression="BEDescription" />
<asp:BoundColumn DataField="Other1" HeaderText="Other1" SortExpression="Other1" />
<asp:BoundColumn DataField="Other2" HeaderText="Other2" SortExpression="Other2" />
<asp:BoundColumn DataField="Other3" HeaderText="Other3" SortExpression="Other3" />
<asp:BoundColumn DataField="BEUnits" HeaderText="Units" SortExpression="BEUnits" />
<asp:BoundColumn DataField="BEAmt" HeaderText="Cost" SortExpression="BEAmt" />
<asp:BoundColumn DataField="BEMarkup" HeaderText="Markup" SortExpression="BEMarkup" />
<asp:BoundColumn DataField="ELCostAmount" HeaderText="Cost Amount" SortExpression="ELCostAmount" />
<asp:BoundColumn DataField="ELChargeAmount" HeaderText="Charge Amount" SortExpression="ELChargeAmount" />
<asp:BoundColumn DataField="ActualUnits" HeaderText="Actual Units" SortExpression="ActualUnits" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project" SortExpression="ProjectID" />
<asp:TemplateColumn HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtAmountExp" runat="server" ReadOnly="true" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgEditExpense" runat="server" Text="Edit" CommandName="Select" CommandArgument="SelectRow" /><asp:LinkButton ID="imgDeleteButtonExpense" runat="server" Text="Delete" CommandName="Select" CommandArgument="DeleteRow" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddNewExp" runat="server" Text="Add" OnClick="lnkAddNewExp_Click" /></FooterTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
</form></body></html>
