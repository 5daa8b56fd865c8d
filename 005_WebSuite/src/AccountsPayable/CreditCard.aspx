<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.CreditCard" %>
<html><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkJournal" runat="server" Text="Journal" />
<asp:LinkButton ID="lnkDiscount" runat="server" Text="Discount" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkVoid" runat="server" Text="Void" />
<asp:LinkButton ID="lnkMemorize" runat="server" Text="Memorize" />
<asp:LinkButton ID="lnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkReturn" runat="server" Text="Return" />
<asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
<asp:LinkButton ID="lnkPrevious" runat="server" Text="Previous" />
<asp:LinkButton ID="lnkNext" runat="server" Text="Next" />
<asp:Panel ID="pnlSelector" runat="server" />
<asp:Label ID="lblBankAccount" runat="server" />
<asp:TextBox ID="txtBankAccount" runat="server" />
<asp:HiddenField ID="hdnPayAcctID" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:Image ID="imgListBankAccount" runat="server" />
<asp:Label ID="lblEndingBalance" runat="server" />
<asp:TextBox ID="txtEndingBalance" runat="server" />
<asp:Label ID="lblPreviousChecks" runat="server" />
<asp:TextBox ID="txtPreviousChecks" runat="server" />
<asp:HiddenField ID="hdnAccountsOnly" runat="server" />
<asp:HiddenField ID="hdnReImbursableAmount" runat="server" />
<asp:HiddenField ID="hdnOldPayeeId" runat="server" />
<asp:HiddenField ID="hdnIsProjecStartDate" runat="server" />
<asp:HiddenField ID="hdnCheckNo" runat="server" />
<asp:HiddenField ID="hdnCancel" runat="server" />
<asp:HiddenField ID="hdnCancel2" runat="server" />
<asp:HiddenField ID="hdnReImbursable" runat="server" />
<asp:HiddenField ID="hdnPayeeCheck" runat="server" />
<asp:HiddenField ID="hdnRemGrid" runat="server" />
<asp:HiddenField ID="hdnRemTotal" runat="server" />
<asp:HiddenField ID="hdnFromTxtPayee" runat="server" />
<asp:HiddenField ID="hdnReconcileMode" runat="server" />
<asp:HiddenField ID="hdnAccountType" runat="server" />
<asp:HiddenField ID="hdnClosingDate" runat="server" />
<asp:HiddenField ID="hdnHeaderText" runat="server" />
<asp:Image ID="imgPreviousChecks" runat="server" />
<asp:RadioButtonList ID="rdPurchase" runat="server"><asp:ListItem Value="9">Charge</asp:ListItem><asp:ListItem Value="10">Credit</asp:ListItem></asp:RadioButtonList>
<asp:Panel ID="WriteChecks" runat="server" />
<asp:Panel ID="pnlCheck" runat="server" />
<asp:Label ID="lblChkNo" runat="server" />
<asp:TextBox ID="txtCheckNo" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:TextBox ID="txtPaymentDate" runat="server" />
<asp:Label ID="lblPayee" runat="server" />
<asp:TextBox ID="txtPayee" runat="server" />
<asp:Image ID="imgPayee" runat="server" />
<asp:Label ID="lblCurrency" runat="server" />
<asp:TextBox ID="txtAmount" runat="server" />
<asp:Label ID="lblMainMemo" runat="server" />
<asp:TextBox ID="txtMainMemo" runat="server" />
<div id="divAccountsGridContainer" runat="server"></div>
<asp:GridView ID="gridAccountss" runat="server" AutoGenerateColumns="false" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText="Account" SortExpression="DebitAccountID"><ItemTemplate><asp:TextBox ID="txtAccountID" runat="server" Text='<%# Eval("DebitAccountID") %>' /><asp:Image ID="imgListAccountID" runat="server" /><asp:HiddenField ID="hdnAccountID" runat="server" Value='<%# Eval("DebitAccountID") %>' /><asp:HiddenField ID="hdnOperationMode" runat="server" Value='<%# Eval("Mode") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Name"><ItemTemplate><asp:TextBox ID="txtName" runat="server" Text='<%# Eval("AccountLineID") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo" SortExpression="TransactionMemo"><ItemTemplate><asp:TextBox ID="txtMemo" runat="server" Text='<%# Eval("TransactionMemo") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount" SortExpression="DebitAmount"><ItemTemplate><asp:TextBox ID="txtAccountAmount" runat="server" Text='<%# Eval("DebitAmount") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddClassAcct" runat="server" /><asp:Label ID="lblClassName" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkNewAccount" runat="server" CommandName="AddNewAccount" Text="New" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDeleteAccount" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("APTransDetailID") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="CLassID" HeaderText="CLassID" />
</Columns></asp:GridView>
<asp:LinkButton ID="lnkAccountNew" runat="server" Text="AccountNew" />
<div id="divItems" runat="server"></div>
<asp:GridView ID="gridItems" runat="server" AutoGenerateColumns="false" AllowSorting="true"><Columns>
<asp:TemplateField HeaderText="Item" SortExpression="ItemID"><ItemTemplate><asp:TextBox ID="txtItemID" runat="server" Text='<%# Eval("ItemID") %>' /><asp:Image ID="imgListItemID" runat="server" /><asp:HiddenField ID="hdnItemType" runat="server" Value='<%# Eval("ItemType") %>' /><asp:HiddenField ID="hdnItemOperationMode" runat="server" Value='<%# Eval("Mode") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Description"><ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("ItemDescription") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Quantity"><ItemTemplate><asp:TextBox ID="txtQuantity" runat="server" Text='<%# Eval("ItemQuantity") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Cost"><ItemTemplate><asp:TextBox ID="txtCost" runat="server" Text='<%# Eval("ItemCost") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtItemAmount" runat="server" Text='<%# Eval("ItemAmount") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Project"><ItemTemplate><asp:TextBox ID="txtProjectID" runat="server" Text='<%# Eval("ProjectID") %>' /><asp:Image ID="imgListProjectID" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Billable"><ItemTemplate><asp:CheckBox ID="chkBillable" runat="server" Checked='<%# Convert.ToString(Eval("ItemBillable")) == "True" || Convert.ToString(Eval("ItemBillable")) == "1" || Convert.ToString(Eval("ItemBillable")) == "-1" %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Account"><ItemTemplate><asp:TextBox ID="txtExpenseAccountID" runat="server" Text='<%# Eval("Account") %>' /><asp:Image ID="imgListExpenseAccountID" runat="server" /><asp:HiddenField ID="hdnExpenseAccountID" runat="server" Value='<%# Eval("Account") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddItemClass" runat="server" /><asp:Label ID="lblItemClassName" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkNewItem" runat="server" CommandName="AddNewItem" Text="New" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="ItemRecordID" HeaderText="ItemRecordID" />
<asp:BoundField DataField="CLassID" HeaderText="CLassID" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDeleteItem" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("ItemRecordID") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:LinkButton ID="lnkItemNew" runat="server" Text="ItemNew" />
<div id="divGridPaidBills" runat="server"></div>
<asp:GridView ID="gridPaidBills" runat="server" AutoGenerateColumns="false" AllowSorting="true"><Columns>
<asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkSelPaidBill" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Ref No" HeaderText="Ref No" SortExpression="Ref No" />
<asp:BoundField DataField="Vendor" HeaderText="Vendor" SortExpression="Vendor" />
<asp:BoundField DataField="Bill Number" HeaderText="Bill Number" SortExpression="Bill Number" />
<asp:BoundField DataField="Due Date" HeaderText="Due Date" SortExpression="Due Date" />
<asp:BoundField DataField="Bill Amount" HeaderText="Bill Amount" SortExpression="Bill Amount" />
<asp:BoundField DataField="Amount Due" HeaderText="Amount Due" SortExpression="Amount Due" />
<asp:TemplateField HeaderText="Pay Amount"><ItemTemplate><asp:TextBox ID="txtPayAmtGrid" runat="server" Text='<%# Eval("Pay Amount") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Discount"><ItemTemplate><asp:ImageButton ID="imgDiscount" runat="server" CommandArgument="SelectDiscountRow" /><asp:HiddenField ID="hdnPrevDiscountAmt" runat="server" /><asp:HiddenField ID="hdnDiscountAmt" runat="server" /><asp:HiddenField ID="hdnAmountDueUpdated" runat="server" /><asp:HiddenField ID="hdnIsAmountDueUpdated" runat="server" /><asp:HiddenField ID="hdnPrevAmountDue" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="VendorBillID" HeaderText="VendorBillID" />
<asp:BoundField DataField="ApTransactionID" HeaderText="ApTransactionID" />
</Columns></asp:GridView>
<asp:Panel ID="pnlBottom2" runat="server" />
<asp:LinkButton ID="lnkHelpDisCredit" runat="server" Text="HelpDisCredit" />
<asp:LinkButton ID="lnkDOK" runat="server" Text="DOK" />
<asp:LinkButton ID="lnkDClose" runat="server" Text="DClose" />
<asp:Label ID="lblVendor" runat="server" />
<asp:Label ID="lblBillNo" runat="server" />
<asp:Label ID="lblAmtDue" runat="server" />
<asp:Label ID="lblDDate" runat="server" />
<asp:Label ID="lblDiscount" runat="server" />
<asp:Label ID="lblOriginalAmt" runat="server" />
<asp:Label ID="lblAmtToPay" runat="server" />
<asp:TextBox ID="txtDiscountAmt" runat="server" />
<asp:DropDownList ID="ddDiscountAcct" runat="server" />
<asp:CheckBox ID="chkDeleteTEEntries" runat="server" />
<asp:Panel ID="PanelAlert" runat="server" Visible="false">
<asp:CheckBox ID="chk_DeleteTEndEXP_OnVendorBillDelelete" runat="server" />
<asp:Label ID="lblAlertTextDesc" runat="server" />
<asp:Button ID="cmdAlertOk" runat="server" Text="OK" />
<asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" />
</asp:Panel>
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
<asp:HiddenField ID="hdnAPARIDS" runat="server" />
<asp:HiddenField ID="hdnIsSystem" runat="server" />
<asp:HiddenField ID="hdnAllowDiscountsCredits_PayVB" runat="server" />
<asp:HiddenField ID="hdnVendorBillID" runat="server" />
<asp:HiddenField ID="hdnIsPreviousCheck" runat="server" />
<asp:HiddenField ID="hdnAPCompany" runat="server" />
<asp:HiddenField ID="hdnAPPayeeName" runat="server" />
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
<asp:HiddenField ID="hdnPrevBankAccount" runat="server" />
<asp:HiddenField ID="hdnPrevItemIt" runat="server" />
<asp:HiddenField ID="hdnPrevDiscountAmt" runat="server" />
<asp:HiddenField ID="hdnAmountUpdated" runat="server" />
<asp:HiddenField ID="hdnIsAmountDueUpdated" runat="server" />
<asp:HiddenField ID="hdnIsDiscountAmountUpdated" runat="server" />
</form></body></html>
