<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.TC1_AJAX" %>
<html><head runat="server"><title>Time Card</title></head><body><form id="Form1" runat="server">
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:DataGrid ID="gridTE" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgEdit" runat="server" CommandName="Select" Text="Edit" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate> <asp:CheckBox ID="chkSelected" runat="server" /><asp:HiddenField ID="hdnTransactionID" runat="server" Value='<%# Eval("TransactionID") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="TEID" HeaderText="TEID" SortExpression="TimeEntry.TEID" />
<asp:BoundColumn DataField="TEDate" HeaderText="Date" SortExpression="TimeEntry.TEDate" />
<asp:BoundColumn DataField="EmployeeID" HeaderText="Employee" SortExpression="TimeEntry.EmployeeID" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project" SortExpression="TimeEntry.ProjectID" />
<asp:BoundColumn DataField="ActivityID" HeaderText="Activity" SortExpression="TimeEntry.ActivityID" />
<asp:BoundColumn DataField="TEDescription" HeaderText="Description" SortExpression="TimeEntry.TEDescription" />
<asp:BoundColumn DataField="ProjectName" HeaderText="Project Name" SortExpression="TimeEntry.ProjectName" />
<asp:BoundColumn DataField="aHours" HeaderText="A Hours" SortExpression="TimeEntry.aHours" />
<asp:BoundColumn DataField="TEHours" HeaderText="B Hours" SortExpression="TimeEntry.TEHours" />
<asp:BoundColumn DataField="ClientID" HeaderText="Client" SortExpression="TimeEntry.ClientID" />
<asp:BoundColumn DataField="TEBill" HeaderText="Billable" SortExpression="TimeEntry.TEBill" />
<asp:BoundColumn DataField="TEPosted" HeaderText="Approved" SortExpression="TimeEntry.TEPosted" />
<asp:BoundColumn DataField="TEBillStatus" HeaderText="Bill Status" SortExpression="TimeEntry.TEBillStatus" />
<asp:BoundColumn DataField="TEMemoExists" HeaderText="Memo" SortExpression="TimeEntry.TEMemoExists" />
<asp:TemplateColumn HeaderText="Status" SortExpression="TimeEntry.ApprovalStatus"><ItemTemplate><asp:Image ID="imgSubmit" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Bill"><ItemTemplate><asp:Image ID="imgVendorBill" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="TransactionInvNum" HeaderText="Invoice" SortExpression="TimeEntry.TransactionInvNum" />
<asp:BoundColumn DataField="CreatedOn" HeaderText="Created On" SortExpression="TimeEntry.CreatedOn" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandName="Delete" Text="Delete" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="TEOT" HeaderText="OT" SortExpression="TimeEntry.TEOT" />
</Columns></asp:DataGrid>
<asp:DropDownList ID="cmbViewBy" runat="server" AutoPostBack="true"><asp:ListItem>Employee</asp:ListItem><asp:ListItem>Project</asp:ListItem><asp:ListItem>Vendor</asp:ListItem></asp:DropDownList>
<asp:HiddenField ID="hdnOldBillable" runat="server" />
<asp:HiddenField ID="hdnOldApproved" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" Text="lnkAttachFiles" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="lnkDelete" />
<asp:TextBox ID="txtEmpProj" runat="server" AutoPostBack="true" />
<asp:HiddenField ID="hdnTrackManuallyCustomChange" runat="server" />
<asp:DropDownList ID="cmbPeriod" runat="server" />
<asp:TextBox ID="txtDateFrom" runat="server" />
<asp:TextBox ID="txtDateTo" runat="server" />
<asp:HiddenField ID="hdnClassID" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="CallFromFrmList" runat="server" />
<asp:HiddenField ID="hidSelectedRow" runat="server" />
<asp:HiddenField ID="hdnBatchChangeIDs" runat="server" />
<asp:Panel ID="pnlSummary" runat="server" />
<asp:Label ID="lblSummary" runat="server" />
<asp:HiddenField ID="hdnIsLocked" runat="server" />
<asp:HiddenField ID="hdnIsInEditMode" runat="server" />
<asp:HiddenField ID="hdnTCSVScroll" runat="server" />
<asp:HiddenField ID="hdnisBilledSelected" runat="server" />
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
<asp:HiddenField ID="hdnClearQuickEntry" runat="server" />
<asp:HiddenField ID="hdnEditBilledEntry" runat="server" />
<asp:HiddenField ID="hdnIncomeAccountID" runat="server" />
<asp:HiddenField ID="hdnExpenseAccountID" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnSubmitClicked" runat="server" />
<asp:HiddenField ID="hdnTEMoreSectionState" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="lnkHelp" />
<asp:LinkButton ID="lnkWorkFlow" runat="server" Text="lnkWorkFlow" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="lnkPrint" />
<asp:LinkButton ID="lnkSubmit" runat="server" Text="lnkSubmit" />
<asp:LinkButton ID="lnkApprove" runat="server" Text="lnkApprove" />
<asp:LinkButton ID="lnkUpdate" runat="server" Text="lnkUpdate" />
<asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
<asp:LinkButton ID="lnkNew" runat="server" Text="lnkNew" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="lnkRefresh" />
<asp:LinkButton ID="lnkCancelAll" runat="server" Text="lnkCancelAll" />
<asp:LinkButton ID="lnkPrintSV1" runat="server" Text="lnkPrintSV1" />
<asp:LinkButton ID="lnkPrintSV2" runat="server" Text="lnkPrintSV2" />
<asp:LinkButton ID="lnkPrinSV2Customize" runat="server" Text="lnkPrinSV2Customize" />
<asp:LinkButton ID="lnkPrintSV3" runat="server" Text="lnkPrintSV3" />
<asp:LinkButton ID="lnkPrintSV4" runat="server" Text="lnkPrintSV4" />
<asp:LinkButton ID="lnkPrintSV5" runat="server" Text="lnkPrintSV5" />
<asp:LinkButton ID="lnkPrintSV6" runat="server" Text="lnkPrintSV6" />
<asp:LinkButton ID="lnkPrintSV7" runat="server" Text="lnkPrintSV7" />
<asp:LinkButton ID="lnkPrintSV8" runat="server" Text="lnkPrintSV8" />
<asp:LinkButton ID="lnkPrintSV9" runat="server" Text="lnkPrintSV9" />
<asp:LinkButton ID="lnkPrintSV10" runat="server" Text="lnkPrintSV10" />
<asp:CheckBox ID="chkSetStartTime" runat="server" />
<asp:CheckBox ID="chkShowTotals" runat="server" />
<asp:CheckBox ID="chkShowControlHours" runat="server" />
<asp:CheckBox ID="chkMatchByName" runat="server" />
<asp:LinkButton ID="LnkPaste" runat="server" Text="LnkPaste" />
<asp:LinkButton ID="LnkPasteSpecial" runat="server" Text="LnkPasteSpecial" />
<asp:LinkButton ID="lnkFind" runat="server" Text="lnkFind" />
<asp:LinkButton ID="lnkUpdateRates" runat="server" Text="lnkUpdateRates" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkClear" runat="server" Text="lnkClear" />
<asp:LinkButton ID="lnkChange" runat="server" Text="lnkChange" />
<asp:LinkButton ID="lnkPrevious" runat="server" Text="lnkPrevious" />
<asp:LinkButton ID="lnkNext" runat="server" Text="lnkNext" />
<a id="divLink" runat="server"></a>
<div id="txtMsg" runat="server"></div>
<asp:Panel ID="pnlSelection" runat="server" />
<asp:Label ID="lblPeriod" runat="server" />
<asp:DropDownList ID="ddApplyFilters" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:Label ID="lblPeriodIncl" runat="server" />
<asp:TextBox ID="txtPeriodIncludeDate" runat="server" />
<asp:Panel ID="pnlViewBy" runat="server" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:Label ID="lblEmpProj" runat="server" />
<asp:LinkButton ID="LnkEmpProjFilters" runat="server" Text="LnkEmpProjFilters" />
<asp:Image ID="lstcmbEmp1" runat="server" />
<asp:Panel ID="pnlEdit" runat="server" />
<asp:Label ID="lblTEDate" runat="server" />
<asp:Panel ID="pnlMain" runat="server">
<asp:TextBox ID="txtEmpProj2" runat="server" AutoPostBack="true" />
<asp:Image ID="lstcmbEmp2" runat="server" />
<asp:TextBox ID="txtTEDate" runat="server" />
<asp:Label ID="lblEmpProj2" runat="server" />
<asp:LinkButton ID="lnkEmpProj2Filters" runat="server" Text="lnkEmpProj2Filters" />
<asp:Label ID="lblActivityID" runat="server" />
<asp:TextBox ID="txtActivity" runat="server" AutoPostBack="true" />
<asp:Image ID="lstActivity" runat="server" />
<asp:LinkButton ID="lnkActivityFilters" runat="server" Text="lnkActivityFilters" />
<asp:Label ID="lblTEDescription" runat="server" />
<asp:TextBox ID="txtTEDescription" runat="server" />
<asp:Label ID="lblaHours" runat="server" />
<asp:TextBox ID="txtaHours" runat="server" />
<asp:Label ID="lblTEHours" runat="server" />
<asp:TextBox ID="txtTEHours" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:DropDownList ID="ddStartTime" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddStopTime" runat="server" />
<asp:Label ID="Label3" runat="server" />
<img id="memoTimeStamp" runat="server" alt="" />
<asp:TextBox ID="txtTEMemo" runat="server" />
<asp:CheckBox ID="chkMemoOnInvoice" runat="server" />
<asp:CheckBox ID="chkMemoOnJournal" runat="server" />
<asp:CheckBox ID="chkBillable" runat="server" />
<asp:CheckBox ID="chkOT" runat="server" />
<div id="divMoreSection" runat="server"></div>
<asp:Label ID="lblIncomeAcount" runat="server" />
<asp:TextBox ID="txtIncomeAccount" runat="server" />
<asp:Image ID="lstIncomeAccount" runat="server" />
<asp:Label ID="lblExpenseAccount" runat="server" />
<asp:TextBox ID="txtExpenseAccount" runat="server" />
<asp:Image ID="lstExpenseAccount" runat="server" />
<asp:Label ID="lblProjectName" runat="server" />
<asp:TextBox ID="txtProjectName" runat="server" />
<asp:Label ID="lblClass" runat="server" />
<asp:TextBox ID="txtClass" runat="server" />
<asp:Image ID="lstClass" runat="server" />
<asp:Label ID="lblClassification" runat="server" />
<asp:TextBox ID="txtClassification" runat="server" />
<asp:Image ID="lstClassification" runat="server" />
<asp:Label ID="lblTEBillRate" runat="server" />
<asp:TextBox ID="txtTEBillRate" runat="server" />
<asp:Label ID="lblTECostRate" runat="server" />
<asp:TextBox ID="txtTECostRate" runat="server" />
<asp:Label ID="lblTEOther1" runat="server" />
<asp:TextBox ID="txtTEOther1" runat="server" />
<asp:Label ID="lblOther1" runat="server" />
<asp:TextBox ID="txtOther1" runat="server" />
<asp:Label ID="lblOther2" runat="server" />
<asp:TextBox ID="txtOther2" runat="server" />
<asp:Label ID="lblOther3" runat="server" />
<asp:TextBox ID="txtOther3" runat="server" />
<asp:Label ID="lblOther4" runat="server" />
<asp:TextBox ID="txtOther4" runat="server" />
<asp:Label ID="lblOther5" runat="server" />
<asp:TextBox ID="txtOther5" runat="server" />
<asp:Label ID="lblOther6" runat="server" />
<asp:TextBox ID="txtOther6" runat="server" />
<asp:Label ID="lblTETax1" runat="server" />
<asp:TextBox ID="txtTETax1" runat="server" />
<asp:Label ID="lblTETax2" runat="server" />
<asp:TextBox ID="txtTETax2" runat="server" />
<asp:Label ID="lblTETax3" runat="server" />
<asp:TextBox ID="txtTETax3" runat="server" />
<asp:CheckBox ID="chkApproved" runat="server" />
<asp:CheckBox ID="chkSubmit" runat="server" />
<asp:CheckBox ID="chkBillStatus" runat="server" />
<asp:CheckBox ID="chkXtra" runat="server" />
<asp:CheckBox ID="chkComp" runat="server" />
<asp:CheckBox ID="chkFlag1" runat="server" />
<asp:CheckBox ID="chkFlag2" runat="server" />
<asp:CheckBox ID="chkFlag3" runat="server" />
<asp:Label ID="lblVB" runat="server" />
<asp:Image ID="imgVB" runat="server" />
<asp:Label ID="lblCompany" runat="server" />
<asp:TextBox ID="txtTEID" runat="server" />
</asp:Panel>
<asp:Image ID="ImgCover" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="txtBufferState" runat="server" />
<asp:HiddenField ID="HiddenField1" runat="server" />
<asp:Panel ID="pnlTotal" runat="server" />
<asp:Label ID="lblBillableHours" runat="server" />
<asp:Label ID="lblNonBillableHours" runat="server" />
<asp:Label ID="lblBillablePercentage" runat="server" />
<asp:Label ID="lblTotHrs" runat="server" />
<asp:ImageButton ID="imgCloseShowTotalPanel" runat="server" />
<asp:Label ID="lblQuickEntry" runat="server" />
<asp:Panel ID="pnlNewEntry" runat="server">
<asp:Label ID="lblQEDateHeader" runat="server" />
<asp:TextBox ID="txtQEDate" runat="server" />
<asp:Label ID="lblQEProjectHeader" runat="server" />
<asp:TextBox ID="txtQEEmpProj" runat="server" />
<asp:Label ID="lblQEAct" runat="server" />
<asp:TextBox ID="txtQEActivity" runat="server" />
<asp:Label ID="lblQEDesc" runat="server" />
<asp:TextBox ID="txtQEDescription" runat="server" />
<asp:Label ID="lblQEHours" runat="server" />
<asp:TextBox ID="txtQEAHrs" runat="server" />
<asp:Label ID="lblBillable" runat="server" />
<asp:CheckBox ID="chkQEBillable" runat="server" />
<asp:Label ID="lblQEApprove" runat="server" />
<asp:CheckBox ID="chkQEApprove" runat="server" />
<asp:LinkButton ID="btnQEAdd" runat="server" Text="btnQEAdd" />
<asp:LinkButton ID="btnQEClear" runat="server" Text="btnQEClear" />
<asp:HiddenField ID="txtQETEID" runat="server" />
<asp:HiddenField ID="hdnQEBHrs_original" runat="server" />
<asp:HiddenField ID="hdnQEAHrs_original" runat="server" />
</asp:Panel>
</form></body></html>
