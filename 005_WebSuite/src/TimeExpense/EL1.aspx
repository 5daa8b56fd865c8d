<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.EL1" %>
<html><body><form id="form1" runat="server">
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkWorkFlow" runat="server" Text="WorkFlow" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" Text="AttachFiles" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkSubmit" runat="server" Text="Submit" />
<asp:LinkButton ID="lnkApprove" runat="server" Text="Approve" />
<asp:LinkButton ID="lnkFind" runat="server" Text="Find" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkReturn" runat="server" Text="Return" />
<asp:LinkButton ID="lnkPrintEL1" runat="server" Text="PrintEL1" />
<asp:LinkButton ID="lnkPrintEL2" runat="server" Text="PrintEL2" />
<asp:LinkButton ID="lnkPrintEL3" runat="server" Text="PrintEL3" />
<asp:LinkButton ID="lnkPrintEL4" runat="server" Text="PrintEL4" />
<asp:LinkButton ID="lnkPrintEL5" runat="server" Text="PrintEL5" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="True" />
<asp:CheckBox ID="chkShowTotals" runat="server" />
<asp:CheckBox ID="chkShowControlUnits" runat="server" />
<asp:CheckBox ID="chkMatchByName" runat="server" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="True" />
<asp:LinkButton ID="lnkClear" runat="server" Text="Clear" />
<asp:LinkButton ID="lnkChange" runat="server" Text="Change" />
<asp:LinkButton ID="lnkPrevious" runat="server" Text="Previous" />
<asp:LinkButton ID="lnkNext" runat="server" Text="Next" />
<asp:LinkButton ID="lnkEmpProj2Filters" runat="server" Text="EmpProj2Filters" />
<asp:LinkButton ID="lnkExpenseFilters" runat="server" Text="ExpenseFilters" />
<asp:Panel ID="pnlSelection" runat="server">
<asp:LinkButton ID="LnkEmpProjFilters" runat="server" Text="EmpProjFilters" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:Label ID="lblEmpProj" runat="server" />
<asp:DropDownList ID="cmbViewBy" runat="server" AutoPostBack="True"><asp:ListItem>Employee</asp:ListItem><asp:ListItem>Project</asp:ListItem><asp:ListItem>Vendor</asp:ListItem></asp:DropDownList>
<asp:TextBox ID="txtEmpProj" runat="server" AutoPostBack="True" />
<asp:Image ID="lstcmbEmp1" runat="server" />
<asp:Label ID="lblPeriod" runat="server" />
<asp:Label ID="lblPeriodIncl" runat="server" />
<asp:DropDownList ID="cmbPeriod" runat="server" />
<asp:TextBox ID="periodIncludingDate" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:DropDownList ID="ddApplyFilters" runat="server" />
<asp:TextBox ID="txtDateFromEL" runat="server" />
<asp:TextBox ID="txtDateToEL" runat="server" />
<div id="pnlinnerSelection" runat="server"></div>
</asp:Panel>
<div id="txtMsg" runat="server">No entries.</div>
<a id="divLink" runat="server"></a>
<asp:DataGrid ID="gridEL" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowCustomPaging="True" AllowSorting="True">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Image ID="imgVendorBill" runat="server" /><asp:HiddenField ID="hdnTransactionID" runat="server" Value='<%# Eval("TransactionID") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate> <asp:CheckBox ID="chkSelected" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ELID" Visible="False" />
<asp:BoundColumn DataField="ELDate" HeaderText="Date" SortExpression="ELDate" DataFormatString="{0:d}" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project ID" SortExpression="ExpenseLog.ProjectID" />
<asp:BoundColumn DataField="EmployeeID" HeaderText="Employee" SortExpression="ExpenseLog.EmployeeID" />
<asp:BoundColumn DataField="ExpID" HeaderText="Expense" SortExpression="ExpID" />
<asp:BoundColumn DataField="ELUnits" HeaderText="Units" />
<asp:BoundColumn DataField="ELCostForeign" HeaderText="Cost" />
<asp:BoundColumn DataField="CostAmt" HeaderText="Cost Amount" />
<asp:BoundColumn DataField="ELChgAmt" HeaderText="Charge Amount" />
<asp:BoundColumn DataField="ELBillable" HeaderText="Billable" />
<asp:BoundColumn DataField="ELPosted" HeaderText="Approved" />
<asp:BoundColumn DataField="ELBilled" HeaderText="Billed" />
<asp:BoundColumn DataField="ELDescription" HeaderText="Description" />
<asp:BoundColumn DataField="ForeignAmount" HeaderText="Foreign Amount" />
<asp:BoundColumn DataField="CurrencySymbol" HeaderText="Currency" />
<asp:BoundColumn DataField="TransactionInvNum" HeaderText="Invoice No" />
<asp:BoundColumn DataField="Classification" HeaderText="Classification" />
<asp:TemplateColumn HeaderText="Check No"><ItemTemplate><asp:Label ID="lblCheckNumber" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ELMemoFlag" HeaderText="Memo" />
<asp:BoundColumn DataField="CreatedOn" HeaderText="Created On" />
<asp:BoundColumn DataField="VendorBillID" Visible="False" />
<asp:BoundColumn DataField="CurrencyID" Visible="False" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgEdit" runat="server" CommandName="Select" Text="Edit" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandName="Delete" Text="Delete" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<asp:Panel ID="pnlTotal" runat="server">
<asp:ImageButton ID="imgCloseShowTotalPanel" runat="server" />
<asp:Label ID="lblTotalBillablePerc" runat="server" />
<asp:Label ID="lblCaptionBillableUnits" runat="server" />
<asp:Label ID="lblBillableUnits" runat="server" />
<asp:Label ID="lblCaptionNonBillableUnits" runat="server" />
<asp:Label ID="lblNonBillableUnits" runat="server" />
<asp:Label ID="lblCaptionTotalCostAmount" runat="server" />
<asp:Label ID="lblTotalCostAmt" runat="server" />
<asp:Label ID="lblCaptionTotalUnits" runat="server" />
<asp:Label ID="lblTotalUnits" runat="server" />
<asp:Label ID="lblCaptionTotalBillableAmt" runat="server" />
<asp:Label ID="lblTotalBillableAmt" runat="server" />
<asp:Label ID="lblCaptionTotalNonBillableAmt" runat="server" />
<asp:Label ID="lblTotalNonBillableAmt" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlSummary" runat="server"><asp:Label ID="lblSummary" runat="server" /></asp:Panel>
<asp:Panel ID="pnlEdit" runat="server">
<asp:Label ID="lblTEDate" runat="server" />
<asp:TextBox ID="txtNewDate" runat="server" />
<asp:Label ID="lblEmpProj2" runat="server" />
<asp:TextBox ID="txtEmpProj2" runat="server" AutoPostBack="True" />
<asp:Image ID="lstcmbEmp2" runat="server" />
<asp:Label ID="lblExpenseID" runat="server" />
<asp:TextBox ID="txtExpense" runat="server" AutoPostBack="True" />
<asp:Image ID="lstExpense" runat="server" />
<asp:Label ID="lblUnits" runat="server" />
<asp:TextBox ID="txtUnits" runat="server" />
<asp:Label ID="lblCost" runat="server" />
<asp:TextBox ID="txtForeignCost" runat="server" />
<asp:TextBox ID="txtCost" runat="server" />
<asp:Label ID="lblmu" runat="server" />
<asp:TextBox ID="txtMU" runat="server" />
<asp:Label ID="lblchgAmt" runat="server" />
<asp:TextBox ID="txtchgAmt" runat="server" />
<asp:Label ID="lblELDescription" runat="server" />
<asp:TextBox ID="txtELDescription" runat="server" />
<asp:Label ID="lblCostAmt" runat="server" />
<asp:TextBox ID="txtCostAmt" runat="server" />
<asp:Label ID="lblCreditCard" runat="server" />
<asp:DropDownList ID="ddCreditCard" runat="server" />
<div id="pnlMemo" runat="server"></div>
<asp:Label ID="Label1" runat="server" />
<img id="memoTimeStamp" runat="server" />
<asp:TextBox ID="txtELMemo" runat="server" />
<asp:CheckBox ID="chkShowELMemoOnInvoice" runat="server" />
<asp:CheckBox ID="chkShowELMemoOnJournal" runat="server" />
<asp:Label ID="lblPurchaseTaxRate" runat="server" />
<asp:TextBox ID="txtELPurchaseTaxRate" runat="server" />
<asp:Label ID="lblELTax1" runat="server" />
<asp:TextBox ID="txtELTax1" runat="server" />
<asp:Label ID="lblELTax2" runat="server" />
<asp:TextBox ID="txtELTax2" runat="server" />
<asp:Label ID="lblELTax3" runat="server" />
<asp:TextBox ID="txtELTax3" runat="server" />
<asp:CheckBox ID="chkFlag1" runat="server" />
<asp:CheckBox ID="chkBillStatus" runat="server" />
<asp:CheckBox ID="chkFlag2" runat="server" />
<asp:CheckBox ID="chkFlag3" runat="server" />
<asp:TextBox ID="txtELID" runat="server" />
<asp:CheckBox ID="chkApproved" runat="server" />
<asp:CheckBox ID="chkCostIncludesPurchaseTax" runat="server" />
<asp:CheckBox ID="chkReimb" runat="server" />
<asp:CheckBox ID="chkBillable" runat="server" />
<asp:TextBox ID="txtCurrencyMultiplier" runat="server" />
<asp:Label ID="lblForeignAmount" runat="server" />
<asp:TextBox ID="txtForeignAmount" runat="server" />
<asp:Label ID="lblIncomeAcount" runat="server" />
<asp:TextBox ID="txtIncomeAccount" runat="server" />
<asp:Image ID="lstIncomeAccount" runat="server" />
<asp:Label ID="lblExpenseAccount" runat="server" />
<asp:TextBox ID="txtExpenseAccount" runat="server" />
<asp:Image ID="lstExpenseAccount" runat="server" />
<asp:Label ID="lblClassification" runat="server" />
<asp:TextBox ID="txtClassification" runat="server" />
<asp:Image ID="lstClassification" runat="server" />
<asp:CheckBox ID="chkPaid" runat="server" AutoPostBack="True" />
<asp:Label ID="LblExpnsOthr1" runat="server" />
<asp:TextBox ID="TxtCstm1" runat="server" />
<asp:Label ID="LblExpnsOthr2" runat="server" />
<asp:TextBox ID="TxtCstm2" runat="server" />
<asp:Label ID="LblExpnsOthr3" runat="server" />
<asp:TextBox ID="TxtCstm3" runat="server" />
<asp:Label ID="LblExpnsOthr4" runat="server" />
<asp:TextBox ID="TxtCstm4" runat="server" />
<asp:Label ID="LblExpnsOthr5" runat="server" />
<asp:TextBox ID="TxtCstm5" runat="server" />
<asp:Label ID="LblExpnsOthr6" runat="server" />
<asp:TextBox ID="TxtCstm6" runat="server" />
<asp:CheckBox ID="chkELXtra" runat="server" />
<div id="divMoreSection" runat="server"></div>
<asp:Label ID="lblCurrency" runat="server" />
<asp:DropDownList ID="ddELCurrency" runat="server" />
<asp:Label ID="lblCM" runat="server" />
<asp:Label ID="lblProjectName" runat="server" />
<asp:TextBox ID="txtProjectName" runat="server" />
<asp:Label ID="lblClass" runat="server" />
<asp:TextBox ID="txtClass" runat="server" />
<asp:Image ID="lstClass" runat="server" />
<asp:Label ID="lblPaidDate" runat="server" />
<asp:TextBox ID="txtddMonthPaid" runat="server" />
<div id="TaxPanel" runat="server"></div>
<asp:CheckBox ID="chkSubmit" runat="server" />
<asp:Label ID="lblVB" runat="server" />
<asp:Image ID="imgVB" runat="server" />
</asp:Panel>
<asp:HiddenField ID="hdnFromHome" runat="server" Value="Clear" />
<asp:HiddenField ID="hdnELMoreSectionState" runat="server" />
<asp:HiddenField ID="hdnTrackManuallyCustomChange" runat="server" Value="C1-No|C2-No|C3-No|C4-No|C5-No|C6-No" />
<asp:HiddenField ID="hdn_gi_ELShowCostAmount" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="txtBufferState" runat="server" />
<asp:HiddenField ID="hdnClassID" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="CallFromFrmList" runat="server" />
<asp:HiddenField ID="hdnIsLocked" runat="server" />
<asp:HiddenField ID="hdnBatchChangeIDs" runat="server" />
<asp:HiddenField ID="hdnActualMU" runat="server" />
<asp:HiddenField ID="hdnActualUnits" runat="server" />
<asp:HiddenField ID="hdnActualForeignAmount" runat="server" />
<asp:HiddenField ID="hdnActualChargeAmt" runat="server" />
<asp:HiddenField ID="hdnActualForeignCost" runat="server" />
<asp:HiddenField ID="hdnShowZeroCostMsg" runat="server" />
<asp:HiddenField ID="hdnUserInput" runat="server" />
<asp:HiddenField ID="hdnisBilledSelected" runat="server" />
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
<asp:HiddenField ID="hdnELLinkedToAPApproveStatus" runat="server" />
<asp:HiddenField ID="hdnChangeXtraFlag" runat="server" />
<asp:HiddenField ID="hdnIncomeAccountID" runat="server" />
<asp:HiddenField ID="hdnExpenseAccountID" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
</form></body></html>
