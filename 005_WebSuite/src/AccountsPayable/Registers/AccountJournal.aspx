<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.AccountJournal" %>
<html><head id="Head1" runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnSelAcctType" runat="server" />
<asp:HiddenField ID="hdnDeleteLintItemIDs" runat="server" />
<asp:HiddenField ID="hdnDeleteWholeTrans" runat="server" />
<asp:HiddenField ID="hdnSecondLevel" runat="server" />
<asp:HiddenField ID="hdnARRequiredField" runat="server" />
<asp:HiddenField ID="hdnAPRequiredField" runat="server" />
<asp:HiddenField ID="hdnPartTransaction" runat="server" />
<asp:HiddenField ID="hdnSelectNewAddRow" runat="server" />
<asp:HiddenField ID="hdnReconcileMode" runat="server" />
<asp:HiddenField ID="hdnBlankEntryPresent" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:Label ID="lblSelectedAccount" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<a id="lnkPrint" runat="server"></a>
<asp:LinkButton ID="lnkPrintWithoutOptions" runat="server" Text="PrintWithoutOptions" />
<asp:LinkButton ID="lnkJournal" runat="server" Text="Journal" />
<asp:LinkButton ID="lnkRecord" runat="server" Text="Record" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkAcctRegister" runat="server" Text="AcctRegister" />
<asp:LinkButton ID="lnkAcctRegisterSplits" runat="server" Text="AcctRegisterSplits" />
<asp:LinkButton ID="lnkSplit" runat="server" Text="Split" />
<asp:LinkButton ID="lnkSendToExcel" runat="server" Text="SendToExcel" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddPeriod" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtFromDate" runat="server" />
<asp:TextBox ID="txtToDate" runat="server" />
<asp:DataGrid ID="gridAcctJournal" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /><asp:CheckBox ID="chkClearTransactions" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:TextBox ID="txtTransDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Number"><ItemTemplate><asp:TextBox ID="txtRefernce" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Payee"><ItemTemplate><asp:TextBox ID="txtPayeeID" runat="server" /><asp:Image ID="imgListPayeeID" runat="server" /><asp:HiddenField ID="hdnPayeeID" runat="server" /><asp:HiddenField ID="hdnPayeeType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Account"><ItemTemplate><asp:TextBox ID="txtAccountID" runat="server" /><asp:Image ID="imgListAccountID" runat="server" /><asp:HiddenField ID="hdnAccountID" runat="server" /><asp:HiddenField ID="hdnAccountType" runat="server" /><asp:HiddenField ID="hdnOldAccountID" runat="server" /><asp:HiddenField ID="hdnOldType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Increase"><ItemTemplate><asp:TextBox ID="txtIncrease" runat="server" /><asp:HiddenField ID="hdnOldIncreasePayment" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Decrease"><ItemTemplate><asp:TextBox ID="txtDecrease" runat="server" /><asp:HiddenField ID="hdnOldDecreasePayment" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Balance"><ItemTemplate><asp:Label ID="lblBalance" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Type" HeaderText="Type" SortExpression="Type" />
<asp:BoundColumn DataField="Transaction Memo" HeaderText="Transaction Memo" SortExpression="Transaction Memo" />
<asp:BoundColumn DataField="TransactionAmount" HeaderText="TransactionAmount" SortExpression="TransactionAmount" />
<asp:BoundColumn DataField="APTransactionID" HeaderText="APTransactionID" SortExpression="APTransactionID" />
<asp:BoundColumn DataField="CheckID" HeaderText="CheckID" SortExpression="CheckID" />
<asp:BoundColumn DataField="IS_CONSOLIDATED_ENTRY" HeaderText="IS_CONSOLIDATED_ENTRY" SortExpression="IS_CONSOLIDATED_ENTRY" />
<asp:BoundColumn DataField="IsSavedTransaction" HeaderText="IsSavedTransaction" SortExpression="IsSavedTransaction" />
<asp:BoundColumn DataField="IsVoid" HeaderText="IsVoid" SortExpression="IsVoid" />
<asp:BoundColumn DataField="ParentAccountID" HeaderText="ParentAccountID" SortExpression="ParentAccountID" />
<asp:BoundColumn DataField="PartTransaction" HeaderText="PartTransaction" SortExpression="PartTransaction" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkRecord" runat="server" CommandName="Select" CommandArgument="AddUpdateRow" Text="Record" /><asp:LinkButton ID="imgEditTransButton" runat="server" Text="Edit" /><asp:LinkButton ID="lnkAddNew" runat="server" CommandArgument="AddNew" Text="New" /><asp:LinkButton ID="lnkDeleteRow" runat="server" CommandName="DeleteRow" Text="Delete" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Splits"><ItemTemplate>
<asp:DataGrid ID="gridSplitAccount" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSortCommand="gridSplitAccount_SortCommand"><Columns>
<asp:TemplateColumn HeaderText="Account"><ItemTemplate><asp:TextBox ID="txtSplitAccountID" runat="server" /><asp:Image ID="imgListSplitAccountID" runat="server" /><asp:HiddenField ID="hdnSplitAccountID" runat="server" /><asp:HiddenField ID="hdnAccountType" runat="server" /><asp:HiddenField ID="hdnCreditAccountID" runat="server" /><asp:HiddenField ID="hdnDebitAccountID" runat="server" /><asp:HiddenField ID="hdnfGNJRNLNEGADJ" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Vendor ID"><ItemTemplate><asp:TextBox ID="txtSplitPayeeID" runat="server" /><asp:Image ID="imgListSplitPayeeID" runat="server" /><asp:HiddenField ID="hdnPayeeType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Project ID"><ItemTemplate><asp:TextBox ID="txtSplitProjectID" runat="server" /><asp:Image ID="imgListSplitProjectID" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtSplitMemo" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtAmount" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="APTransDetailID" HeaderText="APTransDetailID" SortExpression="APTransDetailID" />
<asp:BoundColumn DataField="TransactionType" HeaderText="TransactionType" SortExpression="TransactionType" />
<asp:BoundColumn DataField="HasTE" HeaderText="HasTE" SortExpression="HasTE" />
<asp:TemplateColumn HeaderText="Class" /></Columns></asp:DataGrid>
</ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:Label ID="lblBal" runat="server" />
<asp:Label ID="lblNumBalance" runat="server" />
<asp:LinkButton ID="lnkDeleteYes" runat="server" Text="DeleteYes" />
<asp:LinkButton ID="lnkDeleteLineItemYes" runat="server" Text="DeleteLineItemYes" />
<asp:LinkButton ID="lnkDeleteNo" runat="server" Text="DeleteNo" />
<asp:LinkButton ID="lnkYesGoParent" runat="server" Text="YesGoParent" />
<asp:LinkButton ID="lnkNoGoParent" runat="server" Text="NoGoParent" />
</form></body></html>
