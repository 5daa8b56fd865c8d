<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.br" %>
<html>
<head runat="server"><title></title></head>
<body>
<form id="BR" runat="server">
<asp:Panel ID="pnlactionstrip" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkAddProjects" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkViewjournal" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:LinkButton ID="lnkBRReportDetails" runat="server" />
<asp:LinkButton ID="lnkBRReportSummary" runat="server" />
<asp:LinkButton ID="lnkBRReportMemos" runat="server" />
<asp:LinkButton ID="lnkBRPhasedProjectsDetail" runat="server" />
<asp:LinkButton ID="lnkBRPhasedProjectsSummary" runat="server" />
<asp:LinkButton ID="lnkClear" runat="server" />
<asp:CheckBox ID="chkFilters" runat="server" />
<asp:LinkButton ID="lnkProcessDraft" runat="server" />
<asp:LinkButton ID="lnkProcess" runat="server" />
<asp:Panel ID="selectionPanel" runat="server" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:DropDownList ID="cmbViewBy" runat="server" AutoPostBack="true" />
<asp:Label ID="lblItemFrom" runat="server" />
<asp:TextBox ID="txtIDFrom" runat="server" />
<asp:Image ID="lnkListIDFrom" runat="server" />
<asp:Label ID="lblItemTo" runat="server" />
<asp:TextBox ID="txtIDTo" runat="server" />
<asp:Image ID="lnkListIDTo" runat="server" />
<asp:Label ID="lblPeriod" runat="server" />
<asp:DropDownList ID="cmbPeriod" runat="server"><asp:ListItem>All</asp:ListItem><asp:ListItem>As Of</asp:ListItem><asp:ListItem>This Month</asp:ListItem><asp:ListItem>Last Month</asp:ListItem><asp:ListItem>As Of Last Month</asp:ListItem><asp:ListItem>This Year To Date</asp:ListItem><asp:ListItem>This Year</asp:ListItem><asp:ListItem>This Fiscal Year To Date</asp:ListItem><asp:ListItem>This Fiscal Year</asp:ListItem><asp:ListItem>Last 2 Months</asp:ListItem><asp:ListItem>Last 3 Months</asp:ListItem><asp:ListItem>Custom</asp:ListItem></asp:DropDownList>
<asp:Label ID="lblDateFrom" runat="server" />
<asp:TextBox ID="txtDateFrom" runat="server" />
<asp:Label ID="lblDateTo" runat="server" />
<asp:TextBox ID="txtDateTo" runat="server" />
<asp:TextBox ID="txtminBillAmt" runat="server" />
<asp:LinkButton ID="lnkFilter" runat="server" />
<asp:Panel ID="pnlBRGrid" runat="server" />
<asp:Panel ID="pnlTEDToolbar" runat="server" />
<asp:LinkButton ID="lnkHelp_ted" runat="server" />
<asp:LinkButton ID="lnkClose_ted" runat="server" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkExcludeAll" runat="server" />
<asp:Panel ID="divTEDetails" runat="server" />
<asp:HiddenField ID="CurrentRowIndex" runat="server" />
<asp:HiddenField ID="currentMode" runat="server" />
<asp:HiddenField ID="PageTitleMode" runat="server" />
<asp:GridView ID="gridTEDetails" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:BoundField DataField="TEID" HeaderText="TEID" SortExpression="TEID" />
<asp:BoundField DataField="TEDate" HeaderText="TEDate" SortExpression="TEDate" />
<asp:BoundField DataField="ProjectID" HeaderText="ProjectID" SortExpression="ProjectID" />
<asp:BoundField DataField="Description" HeaderText="Description" SortExpression="Description" />
<asp:BoundField DataField="EmployeeID" HeaderText="EmployeeID" SortExpression="EmployeeID" />
<asp:BoundField DataField="ActivityID" HeaderText="ActivityID" SortExpression="ActivityID" />
<asp:TemplateField HeaderText="Exclude"><ItemTemplate><asp:CheckBox ID="chkExclude" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Billed"><ItemTemplate><asp:CheckBox ID="chkMarkBilled" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="B-Hrs"><ItemTemplate><asp:TextBox ID="txtTEHours" runat="server" Text='<%# Eval("TEHours") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Cost Rate"><ItemTemplate><asp:TextBox ID="txtCostRate" runat="server" Text='<%# Eval("TECostRate") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Bill Rate"><ItemTemplate><asp:TextBox ID="txtBillRate" runat="server" Text='<%# Eval("TEBillRate") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Amount" HeaderText="Amount" SortExpression="Amount" />
<asp:TemplateField HeaderText="Billable"><ItemTemplate><asp:CheckBox ID="chkBillable" runat="server" Checked='<%# Eval("Billable").ToString() == "-1" || Eval("Billable").ToString() == "True" %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Xtra"><ItemTemplate><asp:CheckBox ID="chkExtra" runat="server" Checked='<%# Eval("Xtra").ToString() == "-1" || Eval("Xtra").ToString() == "True" %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo"><ItemTemplate><asp:LinkButton ID="LnkMemo" runat="server" Text="Memo" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:Panel ID="pnlDetails" runat="server" />
<asp:Label ID="lblCurrentID" runat="server" />
<asp:Label ID="lblProjectID" runat="server" />
<asp:Label ID="txtProjectID" runat="server" />
<asp:Label ID="lblConType" runat="server" />
<asp:Label ID="txtConType" runat="server" />
<asp:Label ID="lblConAmount" runat="server" />
<asp:Label ID="txtConAmount" runat="server" />
<asp:Label ID="lblProjectName" runat="server" />
<asp:Label ID="txtProjectName" runat="server" />
<asp:Label ID="lblManager" runat="server" />
<asp:Label ID="txtManager" runat="server" />
<asp:Label ID="lblClientID" runat="server" />
<asp:Label ID="txtClientID" runat="server" />
<asp:Label ID="lblBilled" runat="server" />
<asp:Label ID="txtBilled" runat="server" />
<asp:Label ID="lblPaid" runat="server" />
<asp:Label ID="txtPaid" runat="server" />
<asp:Label ID="lblOwed" runat="server" />
<asp:Label ID="txtOwed" runat="server" />
<asp:Label ID="lblFixedFee" runat="server" />
<asp:Label ID="txtFixedFee" runat="server" />
<asp:Label ID="lblPProjectRetainer" runat="server" />
<asp:Label ID="txtPProjectRetainer" runat="server" />
<asp:Label ID="lblRetainage" runat="server" />
<asp:Label ID="txtRetainage" runat="server" />
<asp:Label ID="lblProjectRetainer" runat="server" />
<asp:Label ID="txtProjectRetainer" runat="server" />
<asp:Label ID="lblClientRetainer" runat="server" />
<asp:Label ID="txtClientRetainer" runat="server" />
<asp:Label ID="lblMST" runat="server" />
<asp:Label ID="txtMST" runat="server" />
<asp:ListBox ID="lstDetails" runat="server" />
<asp:TextBox ID="txtSearchProj" runat="server" />
<asp:Panel ID="pnlMemo" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnPercentageChanged" runat="server" Value="false" />
<asp:HiddenField ID="hdnFromWUD" runat="server" />
<asp:HiddenField ID="hdnBillable" runat="server" />
<asp:HiddenField ID="hdnSelectedRowNumber" runat="server" />
<asp:GridView ID="gridBR" runat="server" AutoGenerateColumns="false"><Columns>
<asp:TemplateField><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkBill" runat="server" Checked='<%# Eval("Bill") is bool && (bool)Eval("Bill") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="G"><ItemTemplate><asp:TextBox ID="txtGrp" runat="server" Text='<%# Eval("G") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ProjectID" HeaderText="ProjectID" />
<asp:BoundField DataField="Description" HeaderText="Description" />
<asp:BoundField DataField="AmtBilled" HeaderText="AmtBilled" />
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="lnkProjJournal" runat="server" Text="Journal" /> <asp:LinkButton ID="LnkMemo" runat="server" Text="Memo" /> <asp:LinkButton ID="lnkWUD" runat="server" Text="WUD" OnClick="lnkWUD_Click" /> <asp:LinkButton ID="gridTimeDetails" runat="server" Text="Time" OnClick="fp_GridBRShowTimeDetails" /> <asp:LinkButton ID="gridExpenseDetails" runat="server" Text="Expenses" OnClick="fp_GridBRShowExpenseDetails" /> <asp:DropDownList ID="ddClassID_BR" runat="server" /> <asp:DropDownList ID="ddARAccountID_BR" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ContractType" HeaderText="ContractType" />
<asp:BoundField DataField="DueDate" HeaderText="DueDate" />
<asp:TemplateField HeaderText="Net Bill"><ItemTemplate><asp:TextBox ID="txtAmtNextDue" runat="server" Text='<%# Eval("AmtNextDue") %>' AutoPostBack="true" OnTextChanged="txtAmtNextDue_TextChanged" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Retainer"><ItemTemplate><asp:TextBox ID="txtRetainer" runat="server" Text='<%# Eval("Retainer") %>' AutoPostBack="true" OnTextChanged="txtRetainer_TextChanged" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Discount"><ItemTemplate><asp:TextBox ID="txtDiscount" runat="server" Text='<%# Eval("Discount") %>' AutoPostBack="true" OnTextChanged="txtDiscount_TextChanged" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Percent Complete"><ItemTemplate><asp:TextBox ID="txtPercentComplete" runat="server" Text='<%# Eval("PercentComplete") %>' AutoPostBack="true" OnTextChanged="txtPercentComplete_TextChanged" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Expenses"><ItemTemplate><asp:TextBox ID="txtExpenses" runat="server" Text='<%# Eval("Exp") %>' AutoPostBack="true" OnTextChanged="txtExpenses_TextChanged" /><asp:HiddenField ID="UsedWUD" runat="server" Value="0" /><asp:HiddenField ID="hdnoriginalExpenseAmnt" runat="server" /><asp:HiddenField ID="hdnWUDGrid" runat="server" /><asp:HiddenField ID="hdnTotalLabour" runat="server" /><asp:HiddenField ID="hdnServiceTaxAmt" runat="server" /><asp:HiddenField ID="hdnServiceAmt" runat="server" /><asp:HiddenField ID="hdnMainServiceTaxAmt" runat="server" /><asp:HiddenField ID="hdnFixedFeeAmt" runat="server" /><asp:HiddenField ID="hdnBillableGrid" runat="server" /><asp:HiddenField ID="hdnNetBill" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Invoice Date"><ItemTemplate><asp:TextBox ID="txtInvDate" runat="server" Text='<%# Eval("InvDate") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Hrs" HeaderText="Hrs" />
<asp:BoundField DataField="ProjectPONum" HeaderText="ProjectPONum" />
<asp:BoundField DataField="ContractAmount" HeaderText="ContractAmount" />
<asp:BoundField DataField="PhaseDescription" HeaderText="PhaseDescription" />
<asp:BoundField DataField="AmtPaid" HeaderText="AmtPaid" />
<asp:BoundField DataField="AmtOwed" HeaderText="AmtOwed" />
<asp:BoundField DataField="AmtBillable" HeaderText="AmtBillable" />
<asp:BoundField DataField="RetPaid" HeaderText="RetPaid" />
<asp:BoundField DataField="RetApply" HeaderText="RetApply" />
<asp:BoundField DataField="RetAvail" HeaderText="RetAvail" />
<asp:BoundField DataField="ClientRetAvail" HeaderText="ClientRetAvail" />
<asp:BoundField DataField="ParentProjectRetAvail" HeaderText="ParentProjectRetAvail" />
<asp:BoundField DataField="RetainageAmt" HeaderText="RetainageAmt" />
<asp:BoundField DataField="RootProjectID" HeaderText="RootProjectID" />
<asp:BoundField DataField="MaxRetainageAmt" HeaderText="MaxRetainageAmt" />
<asp:BoundField DataField="ParentProject" HeaderText="ParentProject" />
<asp:BoundField DataField="ClientID" HeaderText="ClientID" />
<asp:BoundField DataField="ProjectStatus" HeaderText="ProjectStatus" />
<asp:BoundField DataField="Row" HeaderText="Row" />
<asp:BoundField DataField="ProjMgr" HeaderText="ProjMgr" />
<asp:BoundField DataField="ClassID" HeaderText="ClassID" />
<asp:BoundField DataField="Joint" HeaderText="Joint" />
<asp:BoundField DataField="BillSched" HeaderText="BillSched" />
<asp:BoundField DataField="RetainageTillDate" HeaderText="RetainageTillDate" />
<asp:BoundField DataField="ExpAmt" HeaderText="ExpAmt" />
<asp:BoundField DataField="FixedFeeAmt" HeaderText="FixedFeeAmt" />
<asp:BoundField DataField="TaxAmt" HeaderText="TaxAmt" />
<asp:BoundField DataField="BSDCounter" HeaderText="BSDCounter" />
<asp:BoundField DataField="Memo" HeaderText="Memo" />
<asp:BoundField DataField="ServiceAmt" HeaderText="ServiceAmt" />
<asp:BoundField DataField="MainExpenseTaxAmt" HeaderText="MainExpenseTaxAmt" />
<asp:BoundField DataField="Memo2" HeaderText="Memo2" />
<asp:BoundField DataField="ProjJointFlag" HeaderText="ProjJointFlag" />
<asp:BoundField DataField="ServiceTaxAmt" HeaderText="ServiceTaxAmt" />
<asp:BoundField DataField="Exp" HeaderText="Exp" />
<asp:BoundField DataField="CliConID" HeaderText="CliConID" />
<asp:BoundField DataField="MST" HeaderText="MST" />
<asp:BoundField DataField="MET" HeaderText="MET" />
<asp:BoundField DataField="TermID" HeaderText="TermID" />
<asp:BoundField DataField="CurrencyID" HeaderText="CurrencyID" />
<asp:BoundField DataField="ARAccountID" HeaderText="ARAccountID" />
<asp:BoundField DataField="ExpTaxAmt" HeaderText="ExpTaxAmt" />
<asp:BoundField DataField="MainServiceTaxAmt" HeaderText="MainServiceTaxAmt" />
<asp:BoundField DataField="IncomeAccountID" HeaderText="IncomeAccountID" />
<asp:BoundField DataField="TotalLabour" HeaderText="TotalLabour" />
<asp:BoundField DataField="TotalExpense" HeaderText="TotalExpense" />
<asp:BoundField DataField="ServiceAmtBilledtoDate" HeaderText="ServiceAmtBilledtoDate" />
<asp:BoundField DataField="FixedFeeAmtBilledtoDate" HeaderText="FixedFeeAmtBilledtoDate" />
<asp:BoundField DataField="ExpAmtBilledtoDate" HeaderText="ExpAmtBilledtoDate" />
<asp:BoundField DataField="ServiceTaxAmtBilledtoDate" HeaderText="ServiceTaxAmtBilledtoDate" />
<asp:BoundField DataField="MSTBilledToDate" HeaderText="MSTBilledToDate" />
<asp:BoundField DataField="METBilledToDate" HeaderText="METBilledToDate" />
<asp:BoundField DataField="ExpTaxAmtBilledToDate" HeaderText="ExpTaxAmtBilledToDate" />
<asp:BoundField DataField="ExtraAmount" HeaderText="ExtraAmount" />
<asp:BoundField DataField="ExtraAmountBilledToDate" HeaderText="ExtraAmountBilledToDate" />
<asp:BoundField DataField="ExtraTaxAmount" HeaderText="ExtraTaxAmount" />
<asp:BoundField DataField="ExtraExpAmount" HeaderText="ExtraExpAmount" />
<asp:BoundField DataField="ExtraExpTaxAmount" HeaderText="ExtraExpTaxAmount" />
<asp:BoundField DataField="ExtraTaxAmtBilledToDate" HeaderText="ExtraTaxAmtBilledToDate" />
<asp:BoundField DataField="ExtraExpAmountBilledToDate" HeaderText="ExtraExpAmountBilledToDate" />
<asp:BoundField DataField="ExtraExpTaxAmtBilledToDate" HeaderText="ExtraExpTaxAmtBilledToDate" />
<asp:TemplateField HeaderText="OriginalNetBill" />
</Columns></asp:GridView>
<asp:HiddenField ID="txtBufferState" runat="server" />
</form>
</body>
</html>
