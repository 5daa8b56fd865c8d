<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.InvReview" %>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:LinkButton ID="lnkClientManager" runat="server" />
<asp:LinkButton ID="lnkProjectManager" runat="server" />
<asp:LinkButton ID="lnkSWPreview" runat="server" />
<asp:CheckBox ID="chkSWP" runat="server" />
<asp:LinkButton ID="lnkOther" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" />
<asp:LinkButton ID="lnkSelectExisting" runat="server" />
<asp:LinkButton ID="lnkExportPDF" runat="server" />
<asp:LinkButton ID="lnkExportExcel" runat="server" />
<asp:LinkButton ID="lnkExportWord" runat="server" />
<asp:Label ID="lblCompany" runat="server" />
<asp:Panel ID="pnlMain" runat="server" />
<asp:Panel ID="Panel3" runat="server" />
<asp:Button ID="lnkCalLateFee" runat="server" />
<asp:Label ID="lblLateFeeUpTo" runat="server" />
<asp:TextBox ID="txtLateFeeDate" runat="server" />
<asp:CheckBox ID="chkLateFee" runat="server" />
<asp:CheckBox ID="chkUseBalance" runat="server" />
<asp:Label ID="lblViewBy" runat="server" />
<asp:CheckBox ID="chkInv" runat="server" />
<asp:TextBox ID="txtInvNo" runat="server" />
<asp:Image ID="lstInvo" runat="server" />
<asp:ListBox ID="lbInvNo" runat="server" SelectionMode="Multiple" />
<asp:Label ID="Label1" runat="server" />
<asp:CheckBox ID="chkProj" runat="server" />
<asp:TextBox ID="txtProj" runat="server" />
<asp:Image ID="lstproj" runat="server" />
<asp:ListBox ID="lbProject" runat="server" SelectionMode="Multiple" />
<asp:Label ID="Label2" runat="server" />
<asp:CheckBox ID="chkClient" runat="server" />
<asp:TextBox ID="txtClient" runat="server" />
<asp:Image ID="lstclient" runat="server" />
<asp:ListBox ID="lbClient" runat="server" SelectionMode="Multiple" />
<asp:Panel ID="pnlStatus" runat="server" />
<asp:CheckBox ID="chkISO" runat="server" />
<asp:CheckBox ID="chkISC" runat="server" />
<asp:CheckBox ID="chkPrinted" runat="server" />
<asp:CheckBox ID="chkUnprinted" runat="server" />
<asp:CheckBox ID="chkDraftInv" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkShowLateFeeInv" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkShowVoidInvoices" runat="server" />
<asp:CheckBox ID="chkVoidInvoicesOnly" runat="server" />
<asp:Panel ID="pnlMore" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:TextBox ID="txtPM" runat="server" />
<asp:Image ID="lstemp" runat="server" />
<asp:CheckBox ID="chkPG" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:TextBox ID="txtPG" runat="server" />
<asp:CheckBox ID="chkCG" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:TextBox ID="txtCG" runat="server" />
<asp:Label ID="Label7" runat="server" />
<asp:Label ID="Label6" runat="server" />
<asp:TextBox ID="txtDateFrom" runat="server" />
<asp:CheckBox ID="chkDated" runat="server" />
<asp:TextBox ID="txtDateTo" runat="server" />
<asp:CheckBox ID="chkPM" runat="server" />
<asp:LinkButton ID="lnkPMFilters" runat="server" />
<asp:ListBox ID="lbPM" runat="server" SelectionMode="Multiple" />
<asp:ListBox ID="lbPG" runat="server" SelectionMode="Multiple" />
<asp:ListBox ID="lbCG" runat="server" SelectionMode="Multiple" />
<div id="DivgridHeaderid" runat="server"></div>
<div id="Divgrid" runat="server"></div>
<asp:DataGrid ID="gridIR" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="lstProjJournal" runat="server" CommandName="Select" Text="Journal" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Inv#"><ItemTemplate><asp:TextBox ID="txtInvoiceNo" runat="server" Text='<%# Eval("Inv#") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:TextBox ID="txtInvoiceDate" runat="server" Text='<%# Eval("Date") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Project ID" HeaderText="Project ID" SortExpression="[Project ID]" />
<asp:BoundColumn DataField="Project Name" HeaderText="Project Name" SortExpression="[Project Name]" />
<asp:TemplateColumn HeaderText="Net Amount"><ItemTemplate><asp:TextBox ID="txtEditNetAmnt" runat="server" Text='<%# Eval("Net Amount") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Paid" HeaderText="Paid" SortExpression="[Paid]" />
<asp:BoundColumn DataField="Balance" HeaderText="Balance" SortExpression="[Balance]" />
<asp:BoundColumn DataField="Late Fee" HeaderText="Late Fee" SortExpression="[Late Fee]" />
<asp:BoundColumn DataField="Client ID" HeaderText="Client ID" SortExpression="[Client ID]" />
<asp:BoundColumn DataField="Amount" HeaderText="Amount" SortExpression="[Amount]" />
<asp:BoundColumn DataField="MST" HeaderText="MST" SortExpression="[MST]" />
<asp:BoundColumn DataField="MET" HeaderText="MET" SortExpression="[MET]" />
<asp:BoundColumn DataField="Total Tax" HeaderText="Total Tax" SortExpression="[Total Tax]" />
<asp:BoundColumn DataField="Due Date" HeaderText="Due Date" SortExpression="[Due Date]" />
<asp:BoundColumn DataField="OverDue" HeaderText="OverDue" SortExpression="[OverDue]" />
<asp:TemplateColumn HeaderText="Void"><ItemTemplate><asp:CheckBox ID="chkIsVoid" runat="server" Checked='<%# Eval("IsVoid").ToString() == "True" %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Memo" HeaderText="Memo" SortExpression="[Memo]" />
<asp:BoundColumn DataField="ProjectManager" HeaderText="ProjectManager" SortExpression="[ProjectManager]" />
<asp:BoundColumn DataField="RetainagePaid" HeaderText="RetainagePaid" SortExpression="[RetainagePaid]" />
<asp:BoundColumn DataField="Retainage" HeaderText="Retainage" SortExpression="[Retainage]" />
<asp:BoundColumn DataField="FixedFee" HeaderText="FixedFee" SortExpression="[FixedFee]" />
<asp:BoundColumn DataField="SubmittedBy" HeaderText="SubmittedBy" SortExpression="[SubmittedBy]" />
<asp:BoundColumn DataField="ApprovedBy" HeaderText="ApprovedBy" SortExpression="[ApprovedBy]" />
<asp:BoundColumn DataField="ApprovalStatus" HeaderText="ApprovalStatus" SortExpression="[ApprovalStatus]" />
<asp:TemplateColumn HeaderText="Template"><ItemTemplate><asp:TextBox ID="txtInvoiceTemplate" runat="server" Text='<%# Eval("InvFile") %>' /><asp:ImageButton ID="cmdBrowseInvTemplate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Row" HeaderText="Row" SortExpression="[Row]" />
<asp:TemplateColumn HeaderText="LastPrintedOn"><ItemTemplate><asp:TextBox ID="txtPrintedOn" runat="server" Text='<%# Eval("LastPrintedOn") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="LastEmailedOn"><ItemTemplate><asp:TextBox ID="txtEmailedOn" runat="server" Text='<%# Eval("LastEmailedOn") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ReferenceNum" HeaderText="ReferenceNum" SortExpression="[ReferenceNum]" />
<asp:BoundColumn DataField="RFNumber" HeaderText="RFNumber" SortExpression="[RFNumber]" />
<asp:BoundColumn DataField="TransactionJointInv" Visible="false" />
<asp:BoundColumn DataField="IsManualInv" Visible="false" />
<asp:TemplateColumn HeaderText="Project PO"><ItemTemplate><asp:TextBox ID="txtProjectPONumber" runat="server" Text='<%# Eval("ProjectPO") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Custom 1"><ItemTemplate><asp:TextBox ID="txtOther1" runat="server" Text='<%# Eval("Other1") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Custom 2"><ItemTemplate><asp:TextBox ID="txtOther2" runat="server" Text='<%# Eval("Other2") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Custom 3"><ItemTemplate><asp:TextBox ID="txtOther3" runat="server" Text='<%# Eval("Other3") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Custom 4"><ItemTemplate><asp:TextBox ID="txtOther4" runat="server" Text='<%# Eval("Other4") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Custom 5"><ItemTemplate><asp:TextBox ID="txtOther5" runat="server" Text='<%# Eval("Other5") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CustomInvoiceNumber" Visible="false" />
<asp:TemplateColumn HeaderText="Class"><ItemTemplate><asp:TextBox ID="txtClassName" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="AR Account"><ItemTemplate><asp:TextBox ID="txtARAccountName" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ClassID" Visible="false" />
<asp:BoundColumn DataField="ARAccountID" Visible="false" />
</Columns></asp:DataGrid>
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="Hdn_viewbyfilter" runat="server" />
<asp:HiddenField ID="Hdn_postback" runat="server" />
<asp:HiddenField ID="Hdn_Morefilters" runat="server" />
<asp:HiddenField ID="Hdn_CheckTemplateChange" runat="server" />
<asp:HiddenField ID="Hdn_PreviousInvTemplate" runat="server" />
<asp:HiddenField ID="Hdn_ConvertToPdfFlag" runat="server" />
<asp:HiddenField ID="hdnMultipleSelected" runat="server" />
<asp:HiddenField ID="hdnAttachMultiple" runat="server" />
<asp:HiddenField ID="hdnSelectedProjects" runat="server" />
<asp:HiddenField ID="hdnSelectedInvoices" runat="server" />
<asp:HiddenField ID="hdnSelectedCG" runat="server" />
<asp:HiddenField ID="hdnSelectedClient" runat="server" />
<asp:HiddenField ID="hdnSelectedPM" runat="server" />
<asp:HiddenField ID="hdnSelectedPG" runat="server" />
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
<asp:HiddenField ID="hdnEmailSendTo" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkUpdateInvNo" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkPDF" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkMemo" runat="server" />
<asp:LinkButton ID="lnkMarkPrinted" runat="server" />
<asp:LinkButton ID="lnkProcessAndPreview" runat="server" />
<asp:LinkButton ID="LnkBtnChangeInvoice" runat="server" />
<asp:LinkButton ID="lnkClear" runat="server" />
<asp:LinkButton ID="LinkInvoiceDetails" runat="server" />
<asp:LinkButton ID="lnkWorkFlow" runat="server" />
<asp:LinkButton ID="lnkProjFilter" runat="server" />
<asp:LinkButton ID="lnkClientFilters" runat="server" />
<asp:Label ID="Label8" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkSubmit" runat="server" />
<asp:LinkButton ID="lnkApprove" runat="server" />
<asp:LinkButton ID="lnkReverse" runat="server" />
<asp:LinkButton ID="lnkVoid" runat="server" />
<asp:LinkButton ID="lnkMemorize" runat="server" />
<asp:LinkButton ID="lnkClient" runat="server" />
</form>
</body>
</html>
