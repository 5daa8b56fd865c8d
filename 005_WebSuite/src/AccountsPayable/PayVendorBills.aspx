<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.PayVendorBills" %>
<html><head runat="server"><title>PayVendorBills</title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnVendorBillID" runat="server" />
<asp:HiddenField ID="hdnSelBillNoVBID" runat="server" />
<asp:HiddenField ID="hdnVendorID" runat="server" />
<asp:HiddenField ID="hdnAPAccountID" runat="server" />
<asp:HiddenField ID="hdnDiscountAmt" runat="server" />
<asp:HiddenField ID="hdnDiscountAcct" runat="server" />
<asp:HiddenField ID="hdnApplyCredit" runat="server" />
<asp:HiddenField ID="hdnAPTransactionID" runat="server" />
<asp:HiddenField ID="hdnAmountToUse" runat="server" />
<asp:HiddenField ID="hdnTabSelected" runat="server" />
<asp:HiddenField ID="hdnIsSystem" runat="server" />
<asp:HiddenField ID="hdnIsSystemPrevPay" runat="server" />
<asp:HiddenField ID="hdnModalTrue" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnLaunchCreditDialog" runat="server" />
<asp:HiddenField ID="hdnSelectedCreditAPTransIDs" runat="server" />
<asp:HiddenField ID="hdnIsTabDiscCredit" runat="server" />
<asp:HiddenField ID="hdnCreditApplied" runat="server" />
<asp:HiddenField ID="hdnPayAcctID" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnIsCreditCardPayment" runat="server" />
<asp:HiddenField ID="hdnFromPayment" runat="server" />
<asp:HiddenField ID="hdnIsCreditUsed" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkDelete" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkPrintVendorBills" runat="server" />
<asp:LinkButton ID="lnkPrintEmpReimburseExp" runat="server" />
<asp:LinkButton ID="lnkPrintPaidVendorBils" runat="server" />
<asp:LinkButton ID="lnkPrintEmployeePaidExpenses" runat="server" />
<asp:LinkButton ID="lnkViewBill" runat="server" />
<asp:LinkButton ID="lnkDiscount" runat="server" />
<asp:LinkButton ID="lnkCredit" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="True" />
<asp:RadioButton ID="rdDueOnBefore" runat="server" />
<asp:TextBox ID="txtDueOnBefore" runat="server" />
<asp:TextBox ID="txtFromPayeeID" runat="server" />
<asp:Image ID="imgListFromPayeeID" runat="server" />
<asp:TextBox ID="txtToPayeeID" runat="server" />
<asp:Image ID="imgListToPayeeID" runat="server" />
<asp:RadioButton ID="rdBillNo" runat="server" />
<asp:TextBox ID="txtBillNo" runat="server" />
<asp:Image ID="imgListBillNo" runat="server" />
<asp:RadioButton ID="rdShowAllBills" runat="server" />
<asp:DropDownList ID="ddPaymentMethod" runat="server" />
<asp:RadioButton ID="rdPayMethodToBePrint" runat="server" />
<asp:RadioButton ID="rdAssignChkNo" runat="server" />
<asp:TextBox ID="txtPaymentAcct" runat="server" />
<asp:Image ID="imgPayAcct" runat="server" />
<asp:Label ID="lblEndingBal" runat="server" />
<asp:TextBox ID="txtPaymentDate" runat="server" />
<asp:DataGrid ID="gridPayBills" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" ShowFooter="True"><Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="chkSelectAllPayBills" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelectPayBill" runat="server" /><asp:HiddenField ID="HdnApprovalSatusValue" runat="server" Value='<%# Eval("ApprovalStatus") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Bill Number" HeaderText="Bill Number" SortExpression="Bill Number" />
<asp:BoundColumn DataField="Due Date" HeaderText="Due Date" SortExpression="Due Date" />
<asp:BoundColumn DataField="Vendor ID" HeaderText="Vendor ID" SortExpression="Vendor ID" />
<asp:BoundColumn DataField="Ref" HeaderText="Ref" SortExpression="Ref" />
<asp:BoundColumn DataField="Aged Days" HeaderText="Aged Days" SortExpression="Aged Days" />
<asp:TemplateColumn HeaderText="Amount Due"><ItemTemplate><asp:Label ID="lblAmountDue" runat="server" Text='<%# Eval("Amount Due") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalAmountDue" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Discount"><ItemTemplate><asp:Label ID="lblDiscount" runat="server" Text='<%# Eval("Discount") %>' /><asp:LinkButton ID="lnkDiscount" runat="server" CommandName="Select" CommandArgument="SelectDiscountRow" Text="..." /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalDiscount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Credits"><ItemTemplate><asp:Label ID="lblCredits" runat="server" Text='<%# Eval("Credits") %>' /><asp:LinkButton ID="lnkCredits" runat="server" CommandName="Select" CommandArgument="SelectCreditRow" Text="..." /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalCredits" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Pay Amount"><ItemTemplate><asp:TextBox ID="txtPayAmtGrid" runat="server" Text='<%# Eval("Pay Amount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalPayAmtGrid" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtMemo" runat="server" Text='<%# Eval("Memo") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="imgAttachments" runat="server" /><asp:Image ID="imgSubmit" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CreditAvailable" HeaderText="CreditAvailable" SortExpression="CreditAvailable" />
<asp:BoundColumn DataField="VendorBillID" HeaderText="VendorBillID" SortExpression="VendorBillID" />
</Columns></asp:DataGrid>
<asp:DataGrid ID="gridPreviousPayments" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" ShowFooter="True"><Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:CheckBox ID="chkSelectPreviousPayment" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Type"><ItemTemplate><asp:ImageButton ID="imgType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Check Date" HeaderText="Check Date" SortExpression="Check Date" />
<asp:BoundColumn DataField="Check Number" HeaderText="Check Number" SortExpression="Check Number" />
<asp:BoundColumn DataField="Payee" HeaderText="Payee" SortExpression="Payee" />
<asp:TemplateColumn HeaderText="Amount" SortExpression="Amount"><ItemTemplate><asp:Label ID="lblPreAmount" runat="server" Text='<%# Eval("Amount") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalPreAmount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Memo" HeaderText="Memo" SortExpression="Memo" />
<asp:BoundColumn DataField="BillNumber" HeaderText="Bill Number" SortExpression="BillNumber" />
<asp:BoundColumn DataField="BillDueDate" HeaderText="Due Date" SortExpression="BillDueDate" />
<asp:BoundColumn DataField="Cash Account" HeaderText="Cash Account" SortExpression="Cash Account" />
<asp:BoundColumn DataField="CheckID" HeaderText="CheckID" SortExpression="CheckID" />
<asp:BoundColumn DataField="VendorBillID" HeaderText="VendorBillID" SortExpression="VendorBillID" />
<asp:BoundColumn DataField="APTransactionID" HeaderText="APTransactionID" SortExpression="APTransactionID" />
</Columns></asp:DataGrid>
<asp:Panel ID="pnlBottom2" runat="server" />
<asp:LinkButton ID="lnkHelpDisCredit" runat="server" />
<asp:LinkButton ID="lnkOK" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:Label ID="lblVendor" runat="server" />
<asp:Label ID="lblBillNo" runat="server" />
<asp:Label ID="lblAmtDue" runat="server" />
<asp:Label ID="lblDate" runat="server" />
<asp:Label ID="lblDiscount" runat="server" />
<asp:Label ID="lblOriginalAmt" runat="server" />
<asp:Label ID="lblAmtToPay" runat="server" />
<asp:TextBox ID="txtDiscountAmt" runat="server" />
<asp:DropDownList ID="ddDiscountAcct" runat="server" />
<asp:GridView ID="gridCredit" runat="server" AutoGenerateColumns="False"><Columns>
<asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" Checked='<%# !(Eval("SEL") is System.DBNull) && System.Convert.ToInt32(Eval("SEL")) == 1 %>' /><asp:TextBox ID="txtApplyCredit" runat="server" Text='<%# Eval("AmounttoUse") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="TransactionDate" HeaderText="Date" />
<asp:BoundField DataField="Ref" HeaderText="Ref" />
<asp:BoundField DataField="Amount" HeaderText="Amount" />
<asp:BoundField DataField="CreditBalance" HeaderText="Balance" />
</Columns></asp:GridView>
<asp:LinkButton ID="lnkDeleteYes" runat="server" />
<asp:LinkButton ID="lnkDeleteNo" runat="server" />
</form></body></html>
