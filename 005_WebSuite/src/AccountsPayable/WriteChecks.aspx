<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.APWriteChecks" %>
<html><head runat="server"><title>APWriteChecks</title></head><body><form id="form1" runat="server">
<asp:Label ID="lblDiscount" runat="server" />
<asp:Label ID="lblOriginalAmt" runat="server" />
<asp:Label ID="lblAmtToPay" runat="server" />
<asp:TextBox ID="txtDiscountAmt" runat="server" />
<asp:DropDownList ID="ddDiscountAcct" runat="server" />
<span id="spnVoidDailog" runat="server"></span>
<asp:Panel ID="PnlUnbilledTes" runat="server" Visible="False">
<asp:Label ID="LblMsgUnbilledTendEl" runat="server" />
<asp:Button ID="BtnOkPnlMsgOnbilled" runat="server" Text="OK" />
<asp:Button ID="BtnCancelPnlMsgOnbilled" runat="server" Text="Cancel" />
</asp:Panel>
<asp:Panel ID="pnlfrmTE" runat="server" Visible="False">
<asp:Panel ID="Panel7" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:Panel ID="Panel8" runat="server" />
<div id="Label5" runat="server"></div>
<asp:CheckBox ID="chkBilledTE" runat="server" />
<asp:CheckBox ID="chkUnbilledTE" runat="server" />
<asp:CheckBox ID="chkApprovedUnbilledTE" runat="server" />
<asp:LinkButton ID="lnkHelpTE" runat="server" />
<asp:LinkButton ID="lnkOkTE" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkCloseTE" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="True" />
<asp:HiddenField ID="HiddenFieldUnbilledTE" runat="server" />
<asp:DataGrid ID="grdFrmTE" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkSels" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="dDate" HeaderText="Date" SortExpression="dDate" />
<asp:BoundColumn DataField="ProjectID" HeaderText="Project ID" SortExpression="ProjectID" />
<asp:BoundColumn DataField="ItemID" HeaderText="Item" SortExpression="ItemID" />
<asp:BoundColumn DataField="Description" HeaderText="Description" SortExpression="Description" />
<asp:BoundColumn DataField="Units" HeaderText="Units" SortExpression="Units" />
<asp:BoundColumn DataField="Cost" HeaderText="Cost" SortExpression="Cost" />
<asp:BoundColumn DataField="gID" HeaderText="gID" SortExpression="gID" />
</Columns></asp:DataGrid>
</asp:Panel>
<asp:Panel ID="PanelAlert" runat="server" Visible="False">
<asp:CheckBox ID="chk_DeleteTEndEXP_OnVendorBillDelelete" runat="server" />
<asp:Label ID="lblAlertTextDesc" runat="server" />
<asp:Button ID="cmdAlertOk" runat="server" Text="OK" />
<asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" />
</asp:Panel>
<asp:Panel ID="pnlCheckCredit" runat="server" Visible="False">
<asp:Label ID="lblCCreditDescription" runat="server" />
<asp:Button ID="lnkYesCCredit" runat="server" Text="Yes" />
<asp:Button ID="lnkNoCCredit" runat="server" Text="No" />
</asp:Panel>
<asp:RadioButton ID="rdAddNewClient" runat="server" />
<asp:RadioButton ID="rdAddNewVendor" runat="server" />
<asp:RadioButton ID="rdAddNewEmployee" runat="server" />
<asp:LinkButton ID="lnkAddPayeeOK" runat="server" />
<asp:LinkButton ID="lnkAddPayeeCancel" runat="server" />
<asp:HiddenField ID="hdnPayeeId" runat="server" />
<asp:HiddenField ID="hdnCheckId" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnMode" runat="server" />
<asp:HiddenField ID="hdnAPTransID" runat="server" />
<asp:HiddenField ID="hdnPayeeType" runat="server" />
<asp:HiddenField ID="hdnAccountMode" runat="server" />
<asp:HiddenField ID="hdnItemMode" runat="server" />
<asp:HiddenField ID="hdnItemType" runat="server" />
<asp:HiddenField ID="hdnAcctSelectedAPTransDetailID" runat="server" />
<asp:HiddenField ID="hdnPrevTransactionAmount" runat="server" />
<asp:HiddenField ID="hdnPrevAccountAmt" runat="server" />
<asp:HiddenField ID="hdnDeleteTEEntries" runat="server" />
<asp:HiddenField ID="hdnAmountPaidVB" runat="server" />
<asp:HiddenField ID="hdnPopupButtonName" runat="server" />
<asp:HiddenField ID="hdnVoidUnVoid" runat="server" />
<asp:HiddenField ID="hdnDelAmount" runat="server" />
<asp:HiddenField ID="hdnFromPayVb" runat="server" />
<asp:HiddenField ID="hdnAddress" runat="server" />
<asp:HiddenField ID="hdnIsSystem" runat="server" />
<asp:HiddenField ID="hdnAllowDiscountsCredits_PayVB" runat="server" />
<asp:HiddenField ID="hdnVendorBillID" runat="server" />
<asp:HiddenField ID="hdnIsPreviousCheck" runat="server" />
<asp:HiddenField ID="hdnAPCompany" runat="server" />
<asp:HiddenField ID="hdnAPPayeeName" runat="server" />
<asp:HiddenField ID="hdnStreet1" runat="server" />
<asp:HiddenField ID="hdnStreet2" runat="server" />
<asp:HiddenField ID="hdnCity" runat="server" />
<asp:HiddenField ID="hdnState" runat="server" />
<asp:HiddenField ID="hdnZip" runat="server" />
<asp:HiddenField ID="hdnCountry" runat="server" />
<asp:HiddenField ID="hdnDiscountAmt" runat="server" />
<asp:HiddenField ID="hdnDiscountAcct" runat="server" />
<asp:HiddenField ID="hdnDiscountVendorBillID" runat="server" />
<asp:HiddenField ID="hdnPrevCheckNo" runat="server" />
<asp:HiddenField ID="hdnDiscountTransactionDetailID" runat="server" />
<asp:HiddenField ID="hdnTabOrder" runat="server" />
<asp:HiddenField ID="hdnPrevAmount" runat="server" />
<asp:HiddenField ID="hdnAvailableAmountDue" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnOldPrevChk" runat="server" />
<asp:HiddenField ID="hdnOpenDiscountDialog" runat="server" />
<asp:HiddenField ID="hdnDiscountAPTransactionID" runat="server" />
<asp:HiddenField ID="hdnApplyDiscount" runat="server" />
<asp:HiddenField ID="hdnNoOfRows" runat="server" />
<asp:HiddenField ID="hdnVoidEntry" runat="server" />
<asp:HiddenField ID="hdnOpenVoidDialog" runat="server" />
<asp:HiddenField ID="hdnPreviousCheckDate" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:TextBox ID="txtPayee" runat="server" AutoPostBack="True" />
<asp:Panel ID="WriteChecks" runat="server" />
<asp:GridView ID="gridItems" runat="server" AutoGenerateColumns="False" AllowSorting="True"><Columns>
<asp:TemplateField HeaderText="Item" SortExpression="ItemID"><ItemTemplate><asp:TextBox ID="txtItemID" runat="server" Text='<%# Eval("ItemID") %>' /><asp:Image ID="imgListItemID" runat="server" /><asp:HiddenField ID="hdnItemType" runat="server" Value='<%# Eval("ItemType") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Description" SortExpression="ItemDescription"><ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("ItemDescription") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Project" SortExpression="ProjectID"><ItemTemplate><asp:TextBox ID="txtProjectID" runat="server" Text='<%# Eval("ProjectID") %>' /><asp:Image ID="imgListProjectID" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Qty" SortExpression="ItemQuantity"><ItemTemplate><asp:TextBox ID="txtQuantity" runat="server" Text='<%# Eval("ItemQuantity") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Cost" SortExpression="ItemCost"><ItemTemplate><asp:TextBox ID="txtCost" runat="server" Text='<%# Eval("ItemCost") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Billable" SortExpression="ItemBillable"><ItemTemplate><asp:CheckBox ID="chkBillable" runat="server" Checked='<%# !(Eval("ItemBillable") is System.DBNull) && System.Convert.ToInt32(Eval("ItemBillable")) != 0 %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ItemAmount" HeaderText="Amount" SortExpression="ItemAmount" />
<asp:TemplateField HeaderText="Expense Account" SortExpression="Account"><ItemTemplate><asp:TextBox ID="txtExpenseAccountID" runat="server" Text='<%# Eval("Account") %>' /><asp:Image ID="imgListExpenseAccountID" runat="server" /><asp:HiddenField ID="hdnExpenseAccountID" runat="server" Value='<%# Eval("Account") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddItemClass" runat="server" /><asp:Label ID="lblItemClassName" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ItemRecordID" HeaderText="ItemRecordID" SortExpression="ItemRecordID" />
<asp:TemplateField HeaderText="" SortExpression="Mode"><ItemTemplate><asp:HiddenField ID="hdnItemOperationMode" runat="server" Value='<%# Eval("Mode") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="CLassID" HeaderText="ClassID" SortExpression="CLassID" />
<asp:TemplateField HeaderText="" SortExpression="ItemRecordID"><ItemTemplate><asp:LinkButton ID="lnkDeleteItem" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("ItemRecordID") %>' Text="Delete" /><asp:LinkButton ID="lnkNewItem" runat="server" CommandName="AddNewItem" Text="Add" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:TextBox ID="txtItemExpAcct" runat="server" />
<asp:Image ID="imgItemExpenseAccountID" runat="server" />
<asp:HiddenField ID="hdnPrevItemIt" runat="server" />
<asp:HiddenField ID="hdnPrevDiscountAmt" runat="server" />
<asp:HiddenField ID="hdnAmountUpdated" runat="server" />
<asp:HiddenField ID="hdnIsAmountDueUpdated" runat="server" />
<asp:HiddenField ID="hdnIsDiscountAmountUpdated" runat="server" />
<asp:HiddenField ID="hdnAccountsOnly" runat="server" />
<asp:HiddenField ID="hdnReImbursableAmount" runat="server" />
<asp:HiddenField ID="hdnOldPayeeId" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnIsProjecStartDate" runat="server" />
<asp:HiddenField ID="hdnCheckNo" runat="server" />
<asp:HiddenField ID="hdnCancel" runat="server" />
<asp:HiddenField ID="hdnCancel2" runat="server" />
<asp:HiddenField ID="hdnPayeeCheck" runat="server" />
<asp:HiddenField ID="hdnRemGrid" runat="server" />
<asp:HiddenField ID="hdnRemTotal" runat="server" />
<asp:HiddenField ID="hdnFromTxtPayee" runat="server" />
<asp:HiddenField ID="hdnHeaderText" runat="server" />
<asp:HiddenField ID="hdnIsLinkedToCreditUsed" runat="server" />
<asp:HiddenField ID="hdnIsMainAccountActive" runat="server" />
<asp:HiddenField ID="hdnPayID" runat="server" />
<asp:TextBox ID="txtItemID" runat="server" />
<asp:TextBox ID="txtItemProject" runat="server" />
<asp:DropDownList ID="ddItemClass" runat="server" />
<asp:HiddenField ID="hdnReImbursable" runat="server" />
<asp:TextBox ID="txtAmount" runat="server" />
<div id="divAccountsGridContainer" runat="server"></div>
<asp:Panel ID="pnlBottom" runat="server" />
<asp:TextBox ID="txtBankAccount" runat="server" />
<asp:TextBox ID="txtPreviousChecks" runat="server" />
<asp:CheckBox ID="chkToPrint" runat="server" />
<asp:TextBox ID="txtCheckNo" runat="server" />
<asp:GridView ID="gridAccountss" runat="server" AutoGenerateColumns="False" AllowSorting="True"><Columns>
<asp:TemplateField HeaderText="Account" SortExpression="DebitAccountID"><ItemTemplate><asp:TextBox ID="txtAccountID" runat="server" Text='<%# Eval("DebitAccountID") %>' /><asp:Image ID="imgListAccountID" runat="server" /><asp:HiddenField ID="hdnAccountID" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount" SortExpression="DebitAmount"><ItemTemplate><asp:TextBox ID="txtAccountAmount" runat="server" Text='<%# Eval("DebitAmount") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo" SortExpression="TransactionMemo"><ItemTemplate><asp:TextBox ID="txtMemo" runat="server" Text='<%# Eval("TransactionMemo") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Line" SortExpression="AccountLineID"><ItemTemplate><asp:TextBox ID="txtName" runat="server" Text='<%# Eval("AccountLineID") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddClassAcct" runat="server" /><asp:Label ID="lblClassName" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="APTransDetailID" HeaderText="APTransDetailID" SortExpression="APTransDetailID" />
<asp:BoundField DataField="CLassID" HeaderText="ClassID" SortExpression="CLassID" />
<asp:TemplateField HeaderText="Class Name"><ItemTemplate></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="" SortExpression="APTransDetailID"><ItemTemplate><asp:LinkButton ID="lnkDeleteAccount" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("APTransDetailID") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:LinkButton ID="lnkAddAccount" runat="server" CommandName="AddNewAccount" Text="Add" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="" SortExpression="Mode"><ItemTemplate><asp:HiddenField ID="hdnOperationMode" runat="server" Value='<%# Eval("Mode") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="AccountLineID" HeaderText="AccountLineID" SortExpression="AccountLineID" />
</Columns></asp:GridView>
<asp:DropDownList ID="ddClassAcct" runat="server" />
<asp:HiddenField ID="hdnPrevBankAccount" runat="server" />
<asp:HiddenField ID="hdnPayAcctID" runat="server" />
<asp:HiddenField ID="hdnAPARIDS" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkDelete" runat="server" />
<asp:LinkButton ID="lnkNew" runat="server" />
<asp:Image ID="imgListBankAccount" runat="server" />
<asp:Image ID="imgPayee" runat="server" />
<asp:Label ID="lblCurrency" runat="server" />
<asp:LinkButton ID="lnkAddress" runat="server" />
<asp:TextBox ID="txtAccountID" runat="server" />
<asp:TextBox ID="txtAcctAmount" runat="server" />
<asp:Image ID="imgItemItemID" runat="server" />
<asp:Image ID="imgItemProjectID" runat="server" />
<asp:TextBox ID="txtItemQuantity" runat="server" />
<asp:TextBox ID="txtItemCost" runat="server" />
<asp:LinkButton ID="lnkHelpDisCredit" runat="server" />
<asp:LinkButton ID="lnkJournal" runat="server" />
<asp:LinkButton ID="lnkDiscount" runat="server" />
<asp:LinkButton ID="lnkMemorize" runat="server" />
<asp:LinkButton ID="lnkReturn" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:LinkButton ID="lnkPrevious" runat="server" />
<asp:LinkButton ID="lnkNext" runat="server" />
<asp:Panel ID="pnlSelector" runat="server" />
<asp:Label ID="lblBankAccount" runat="server" />
<asp:Label ID="lblEndingBalance" runat="server" />
<asp:TextBox ID="txtEndingBalance" runat="server" />
<asp:Label ID="lblPreviousChecks" runat="server" />
<asp:Image ID="imgPreviousChecks" runat="server" />
<asp:Panel ID="pnlCheck" runat="server" />
<div id="chkLblMemorize" runat="server"></div>
<asp:Label ID="lblChkNo" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:Label ID="lblPayee" runat="server" />
<asp:Image ID="imgAddNewPayee" runat="server" />
<asp:Label ID="lblMainMemo" runat="server" />
<asp:Image ID="imgAccountAccountID" runat="server" />
<asp:CheckBox ID="chkDeleteTEEntries" runat="server" />
<asp:Panel ID="pnlBottom2" runat="server" />
<asp:LinkButton ID="lnkDOK" runat="server" />
<asp:LinkButton ID="lnkDClose" runat="server" />
<asp:Label ID="lblVendor" runat="server" />
<asp:Label ID="lblBillNo" runat="server" />
<asp:Label ID="lblAmtDue" runat="server" />
<asp:Label ID="lblDDate" runat="server" />
<asp:LinkButton ID="lnkVoid" runat="server" />
<asp:CheckBox ID="chkMemorizeOnSave" runat="server" />
<asp:TextBox ID="txtPaymentDate" runat="server" />
<asp:Label ID="lblAmountInWords" runat="server" />
<asp:Label ID="lblAPCompany" runat="server" />
<asp:Label ID="lblAPPayeeName" runat="server" />
<asp:Label ID="lblStreet1" runat="server" />
<asp:Label ID="lblStreet2" runat="server" />
<asp:Label ID="lblCity" runat="server" />
<asp:Label ID="lblState" runat="server" />
<asp:Label ID="lblZip" runat="server" />
<asp:Label ID="lblCountry" runat="server" />
<asp:TextBox ID="txtMainMemo" runat="server" />
<asp:LinkButton ID="lnkAccountNew" runat="server" />
<div id="divItems" runat="server"></div>
<asp:LinkButton ID="lnkItemNew" runat="server" />
<div id="divGridPaidBills" runat="server"></div>
<asp:GridView ID="gridPaidBills" runat="server" AutoGenerateColumns="False" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText=""><ItemTemplate><asp:CheckBox ID="chkSelPaidBill" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Bill Number" HeaderText="Bill Number" SortExpression="Bill Number" />
<asp:BoundField DataField="Due Date" HeaderText="Due Date" SortExpression="Due Date" />
<asp:BoundField DataField="Vendor" HeaderText="Vendor" SortExpression="Vendor" />
<asp:BoundField DataField="Bill Amount" HeaderText="Bill Amount" SortExpression="Bill Amount" />
<asp:BoundField DataField="Amount Due" HeaderText="Amount Due" SortExpression="Amount Due" />
<asp:TemplateField HeaderText="Pay Amount" SortExpression="Pay Amount"><ItemTemplate><asp:TextBox ID="txtPayAmtGrid" runat="server" Text='<%# Eval("Pay Amount") %>' /><asp:HiddenField ID="hdnPrevAmountDue" runat="server" /><asp:HiddenField ID="hdnAmountDueUpdated" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Discount"><ItemTemplate><asp:ImageButton ID="imgDiscount" runat="server" CommandArgument="SelectDiscountRow" /><asp:HiddenField ID="hdnPrevDiscountAmt" runat="server" /><asp:HiddenField ID="hdnIsAmountDueUpdated" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="VendorBillID" HeaderText="VendorBillID" SortExpression="VendorBillID" />
<asp:BoundField DataField="ApTransactionID" HeaderText="ApTransactionID" SortExpression="ApTransactionID" />
<asp:BoundField DataField="BillDate" HeaderText="BillDate" SortExpression="BillDate" />
</Columns></asp:GridView>
<asp:TextBox ID="txtAccountMemo" runat="server" />
<asp:TextBox ID="txtItemDescription" runat="server" />
<asp:TextBox ID="txtItemAmount" runat="server" />
<asp:CheckBox ID="chkItemBillable" runat="server" />
</form></body></html>
