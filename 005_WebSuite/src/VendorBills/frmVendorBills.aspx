<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.frmVendorBills" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:LinkButton ID="lnkSubmit" runat="server" />
<asp:LinkButton ID="lnkDelete" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" />
<asp:LinkButton ID="lnkWorkFlow" runat="server" />
<asp:LinkButton ID="lnkTD" runat="server" />
<asp:LinkButton ID="lnkMemorize" runat="server" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:LinkButton ID="lnkPrintVendorBills" runat="server" />
<asp:LinkButton ID="lnkPrintUnPaidVendorBills" runat="server" />
<asp:LinkButton ID="lnkPrintVendorBalDetail" runat="server" />
<asp:LinkButton ID="lnkPrintVendorBalSummary" runat="server" />
<asp:Panel ID="VendorBillsTabs" runat="server" />
<asp:LinkButton ID="lnkViewGeneralTab" runat="server" />
<asp:LinkButton ID="lnkEPreviousBillsTab" runat="server" />
<asp:Panel ID="Panel1" runat="server" />
<asp:TextBox ID="txtVendorID" runat="server" />
<asp:Image ID="imgListVendorID" runat="server" />
<asp:Label ID="lblReference" runat="server" />
<asp:TextBox ID="txtReference" runat="server" />
<asp:Label ID="lblVBTerm" runat="server" />
<asp:DropDownList ID="ddVBTerm" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:Label ID="lblAcctPayable" runat="server" />
<asp:DropDownList ID="ddAcctPayable" runat="server"></asp:DropDownList>
<asp:Label ID="lblVendorID" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:TextBox ID="txtDate" runat="server" AutoPostBack="true" />
<asp:Label ID="lblMemo" runat="server" />
<asp:Label ID="lblBillNo" runat="server" />
<asp:TextBox ID="txtBillNo" runat="server" />
<asp:Label ID="lblDueDate" runat="server" />
<asp:TextBox ID="txtDueDate" runat="server" />
<asp:LinkButton ID="FilterEmpVen" runat="server" />
<asp:Image ID="imgBillNo" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:LinkButton ID="LnkBtnViewVB" runat="server" />
<asp:Image ID="imgSubmitVB" runat="server" />
<asp:CheckBox ID="chkChangeBillNo" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtChangeBillNo" runat="server" />
<asp:Label ID="lblTotalVBAmount" runat="server" />
<asp:Label ID="lblBalanceDisplay" runat="server" />
<asp:Label ID="lblBalanceValue" runat="server" />
<asp:Panel ID="Panel3" runat="server" Visible="False">
<asp:Label ID="lblTextDesc" runat="server" Text="There are received purchase order items not yet billed for this vendor. Would you like to review and include them?" />
<asp:Button ID="cmdPnlOk" runat="server" Text="OK" />
<asp:Button ID="Button1" runat="server" Text="Cancel" />
</asp:Panel>
<asp:Panel ID="pnlVBItemDetails" runat="server" />
<asp:Label ID="LblDetails" runat="server" />
<div id="hrDetails" runat="server"></div>
<asp:TextBox ID="txtrate" runat="server" />
<asp:TextBox ID="txtUnits" runat="server" />
<asp:Label ID="lblItem" runat="server" />
<asp:Label ID="lblRate" runat="server" />
<asp:Label ID="lblUnits" runat="server" />
<asp:Label ID="Lblproject" runat="server" />
<asp:TextBox ID="txtProj" runat="server" />
<asp:Image ID="imgListPro" runat="server" />
<asp:TextBox ID="txtActivity" runat="server" />
<asp:Image ID="ImgListActivity" runat="server" />
<asp:TextBox ID="txtAmount" runat="server" />
<asp:Label ID="lblAmount" runat="server" />
<asp:TextBox ID="TxtDescription" runat="server" />
<asp:Label ID="lblDescription" runat="server" />
<asp:TextBox ID="txtNewMemo" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:LinkButton ID="lnkAttachmentItems" runat="server" />
<asp:LinkButton ID="FilterAct" runat="server" />
<asp:LinkButton ID="FilterExp" runat="server" />
<asp:CheckBox ID="chkdServiceOrExp" runat="server" />
<asp:CheckBox ID="chkXtra" runat="server" />
<asp:LinkButton ID="FilterProject" runat="server" />
<asp:CheckBox ID="chkBillable" runat="server" />
<asp:TextBox ID="txtClassification" runat="server" />
<asp:TextBox ID="txtMarkUp" runat="server" />
<asp:Label ID="lblMarkUp" runat="server" />
<asp:Label ID="lblPurchaseTax" runat="server" />
<asp:TextBox ID="txtPurchaseTax" runat="server" />
<asp:DropDownList ID="ddClassList" runat="server"></asp:DropDownList>
<asp:TextBox ID="txtInactiveClass" runat="server" />
<asp:RadioButton ID="RadExpenseOnly" runat="server" />
<asp:RadioButton ID="RadServicesOnly" runat="server" />
<asp:RadioButton ID="RadBoth" runat="server" />
<asp:Panel ID="pnlVBTabs" runat="server" />
<div id="divGrid" runat="server"></div>
<asp:DataGrid ID="gridVendorBillsItems" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText="Type"><ItemTemplate><asp:ImageButton ID="imgSelect" runat="server" CommandName="Select" CommandArgument="SelectRow" /><asp:Image ID="imgSubmit" runat="server" /><asp:LinkButton ID="imgAttachments" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText=""><ItemTemplate> <asp:CheckBox ID="chkSel" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="Date" DataField="dDate" SortExpression="dDate" />
<asp:BoundColumn HeaderText="Project ID" DataField="ProjectID" SortExpression="ProjectID" />
<asp:BoundColumn HeaderText="Project Name" DataField="ProjectName" SortExpression="ProjectName" />
<asp:BoundColumn HeaderText="Item ID" DataField="ItemID" SortExpression="ItemID" />
<asp:BoundColumn HeaderText="Description" DataField="Description" SortExpression="Description" />
<asp:BoundColumn HeaderText="Units" DataField="Units" SortExpression="Units" />
<asp:BoundColumn HeaderText="Cost" DataField="Cost" SortExpression="Cost" />
<asp:BoundColumn HeaderText="Mark Up" DataField="MarkUp" SortExpression="MarkUp" />
<asp:BoundColumn HeaderText="Amount" DataField="Amount" SortExpression="Amount" />
<asp:BoundColumn HeaderText="gID" DataField="gID" SortExpression="gID" />
<asp:BoundColumn HeaderText="BillStatus" DataField="BillStatus" SortExpression="BillStatus" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:ImageButton ID="btnDel" runat="server" Enabled="false" OnClick="btnDel_Click" /><asp:LinkButton ID="btnDel2" runat="server" CommandName="Select" CommandArgument="DeleteRow" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="S/E" SortExpression="IsService"><ItemTemplate><asp:CheckBox ID="chkService" runat="server" Checked='<%# !(Eval("IsService") is System.DBNull) && System.Convert.ToInt32(Eval("IsService")) != 0 %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Xtra" SortExpression="Xtra"><ItemTemplate><asp:CheckBox ID="chkXtrag" runat="server" Checked='<%# !(Eval("Xtra") is System.DBNull) && System.Convert.ToInt32(Eval("Xtra")) != 0 %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Billable" SortExpression="Billable"><ItemTemplate><asp:CheckBox ID="chkBillable" runat="server" Checked='<%# !(Eval("Billable") is System.DBNull) && System.Convert.ToInt32(Eval("Billable")) != 0 %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="Type" DataField="Type" SortExpression="Type" />
<asp:BoundColumn HeaderText="Status" DataField="ApprovalStatus" SortExpression="ApprovalStatus" />
<asp:BoundColumn HeaderText="TransactionID" DataField="TransactionID" SortExpression="TransactionID" />
<asp:BoundColumn HeaderText="VendorBillID" DataField="VendorBillID" SortExpression="VendorBillID" />
<asp:BoundColumn HeaderText="bMemo" DataField="bMemo" SortExpression="bMemo" />
<asp:BoundColumn HeaderText="Classification" DataField="Classification" SortExpression="Classification" />
<asp:BoundColumn HeaderText="PurchaseTaxRate" DataField="PurchaseTaxRate" SortExpression="PurchaseTaxRate" />
<asp:BoundColumn HeaderText="ClassID" DataField="ClassID" SortExpression="ClassID" />
<asp:BoundColumn HeaderText="EmployeeID" DataField="EmployeeID" SortExpression="EmployeeID" />
</Columns>
</asp:DataGrid>
<div id="divVBAccount" runat="server"></div>
<asp:GridView ID="gridVBAccounts" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true">
<Columns>
<asp:TemplateField HeaderText="Account" SortExpression="AccountID"><ItemTemplate><asp:TextBox ID="txtAccountID" runat="server" Text='<%# Eval("AccountID") %>' /><asp:HiddenField ID="hdnRowAccountID" runat="server" Value='<%# Eval("AccountID") %>' /><asp:Image ID="imgListAccountID" runat="server" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddNewAccount" runat="server" CommandName="AddNewAccount" Text="Add" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo" SortExpression="TransactionMemo"><ItemTemplate><asp:TextBox ID="txtMemo" runat="server" Text='<%# Eval("TransactionMemo") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount" SortExpression="Amount"><ItemTemplate><asp:TextBox ID="txtAccountAmount" runat="server" Text='<%# Eval("Amount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblgrdTActAmount" runat="server" /></FooterTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddClassAcct" runat="server" /><asp:TextBox ID="txtACCTInactiveClass" runat="server" /><asp:HiddenField ID="hdnAcctInactiveClass" runat="server" /><asp:Label ID="lblClassName" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDeleteRow" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("VendorBillDetailID") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
<asp:BoundField HeaderText="VendorBillDetailID" DataField="VendorBillDetailID" />
<asp:BoundField HeaderText="ClassID" DataField="ClassID" />
</Columns>
</asp:GridView>
<asp:LinkButton ID="lnkAccountNew" runat="server" />
<asp:Panel ID="pnlGridPreviousVBs" runat="server" />
<asp:DataGrid ID="gridPreviousVBs" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText="Status" SortExpression="ApprovalStatus"><ItemTemplate><asp:Image ID="imgSubmit" runat="server" /><asp:HiddenField ID="HdnApprovalSatusValue" runat="server" Value='<%# Eval("ApprovalStatus") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="VendorBillID" DataField="VendorBillID" SortExpression="VendorBillID" />
<asp:TemplateColumn HeaderText="Bill Number" SortExpression="BillNumber"><ItemTemplate><asp:LinkButton ID="LnkBillNumber" runat="server" CommandName="Select" Text='<%# Eval("BillNumber") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="Bill Date" DataField="BillDate" SortExpression="BillDate" />
<asp:BoundColumn HeaderText="VendorID" DataField="VendorID" SortExpression="VendorID" />
<asp:BoundColumn HeaderText="Amount" DataField="VBAmount" SortExpression="VBAmount" />
<asp:BoundColumn HeaderText="Paid" DataField="PaidAmount" SortExpression="PaidAmount" />
<asp:BoundColumn HeaderText="Due Date" DataField="BillDueDate" SortExpression="BillDueDate" />
<asp:BoundColumn HeaderText="PO Number" DataField="PONumber" SortExpression="PONumber" />
<asp:BoundColumn HeaderText="POID" DataField="POID" SortExpression="POID" />
<asp:BoundColumn HeaderText="Reference" DataField="BillRef" SortExpression="BillRef" />
<asp:BoundColumn HeaderText="Payment Date" DataField="PaymentDate" SortExpression="PaymentDate" />
<asp:TemplateColumn HeaderText="" />
<asp:BoundColumn HeaderText="Linked" DataField="Linked" SortExpression="Linked" />
</Columns>
</asp:DataGrid>
<asp:Panel ID="pnlPODetails" runat="server" Visible="False">
<asp:Panel ID="Panel4" runat="server" />
<asp:Label ID="lblTitle" runat="server" />
<asp:Panel ID="Panel5" runat="server" />
<asp:CheckBox ID="chkShowItemLevelDetails" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkPORecvHelp" runat="server" />
<asp:LinkButton ID="lnkPORecvPrint" runat="server" />
<asp:ImageButton ID="cmdPORecvPrint" runat="server" />
<asp:LinkButton ID="lnkPORecvClose" runat="server" />
<asp:LinkButton ID="lnkOk" runat="server" />
<asp:HiddenField ID="HiddenFieldUnReceivedPOs" runat="server" />
<asp:DataGrid ID="gridPORecv" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelAll" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSel" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="PO Number" DataField="PONumber" />
<asp:BoundColumn HeaderText="PO Date" DataField="PODate" />
<asp:BoundColumn HeaderText="POID" DataField="POID" />
</Columns>
</asp:DataGrid>
<asp:DataGrid ID="gridPORecvItemDetails" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelAll" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSel" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="PO Number" DataField="PONumber" />
<asp:BoundColumn HeaderText="PO Date" DataField="PODate" />
<asp:BoundColumn HeaderText="POReceiveID" DataField="POReceiveID" />
</Columns>
</asp:DataGrid>
</asp:Panel>
<asp:Panel ID="pnlfrmTE" runat="server" Visible="False">
<asp:Panel ID="pnlfrmTETitle" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:Panel ID="pnlfrmTEToolBar" runat="server" />
<div id="Label5" runat="server"></div>
<asp:CheckBox ID="chkBilledTE" runat="server" />
<asp:CheckBox ID="chkUnbilledTE" runat="server" />
<asp:CheckBox ID="chkApprovedUnbilledTE" runat="server" />
<asp:LinkButton ID="lnkHelpTE" runat="server" />
<asp:LinkButton ID="lnkPrintTE" runat="server" />
<asp:LinkButton ID="lnkOkTE" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkCloseTE" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRowsTE" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:HiddenField ID="HiddenFieldUnbilledTE" runat="server" />
<asp:DataGrid ID="grdFrmTE" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelAll" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSel" runat="server" /><asp:Image ID="imgType" runat="server" /><asp:HiddenField ID="hdnType" runat="server" Value='<%# Eval("Type") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="Date" DataField="dDate" SortExpression="dDate" />
<asp:BoundColumn HeaderText="Item" DataField="ItemID" SortExpression="ItemID" />
<asp:BoundColumn HeaderText="Description" DataField="Description" SortExpression="Description" />
<asp:BoundColumn HeaderText="Units" DataField="Units" SortExpression="Units" />
<asp:BoundColumn HeaderText="Cost" DataField="Cost" SortExpression="Cost" />
<asp:BoundColumn HeaderText="ProjectID" DataField="ProjectID" SortExpression="ProjectID" />
<asp:BoundColumn HeaderText="gID" DataField="gID" SortExpression="gID" />
</Columns>
</asp:DataGrid>
</asp:Panel>
<asp:Panel ID="PnlUnbilledTes" runat="server" Visible="False">
<asp:Label ID="LblMsgUnbilledTendEl" runat="server" />
<asp:Button ID="BtnOkPnlMsgOnbilled" runat="server" Text="OK" />
<asp:Button ID="BtnCancelPnlMsgOnbilled" runat="server" Text="Cancel" />
</asp:Panel>
<asp:Panel ID="PanelAlert" runat="server" Visible="False">
<asp:CheckBox ID="chk_DeleteTEndEXP_OnVendorBillDelelete" runat="server" />
<asp:Label ID="lblAlertTextDesc" runat="server" />
<asp:Button ID="cmdAlertOk" runat="server" Text="OK" />
<asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" />
</asp:Panel>
<asp:LinkButton ID="lnkSaveYes" runat="server" />
<asp:LinkButton ID="lnkSaveNo" runat="server" />
<asp:HiddenField ID="HiddenField1" runat="server" />
<asp:HiddenField ID="HiddenField2" runat="server" />
<asp:HiddenField ID="hdnCancel" runat="server" Value="0" />
<asp:HiddenField ID="hdnCancel2" runat="server" Value="0" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnInnerTabSel" runat="server" />
<asp:HiddenField ID="hdnProdFlavor" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnIsPaymentAplied" runat="server" />
<input type="hidden" id="HiddnDoPostBkActivity" value="0" />
<input type="hidden" id="HiddencDoPostBackProject" value="0" />
<asp:Panel ID="pnlBottom" runat="server">
<asp:LinkButton ID="lnklistProjJournal" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkUpdateVB" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:LinkButton ID="lnkNew" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkJournalReport" runat="server" />
<asp:LinkButton ID="lnkViewjournal" runat="server" />
</asp:Panel>
</form></body></html>
