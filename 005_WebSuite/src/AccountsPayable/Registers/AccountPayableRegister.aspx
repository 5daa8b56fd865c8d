<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.APRegister" %>
<html><head runat="server" id="Head1"><title>APRegister</title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnDeleteLintItemIDs" runat="server" />
<asp:HiddenField ID="hdnDeleteWholeTrans" runat="server" />
<asp:HiddenField ID="hdnSecondLevel" runat="server" />
<asp:HiddenField ID="hdnNoSplitDialog" runat="server" />
<asp:HiddenField ID="hdnSelectNewAddRow" runat="server" />
<asp:HiddenField ID="hdnBlankEntryPresent" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:Label ID="lblSelectedAccount" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkJournal" runat="server" />
<asp:LinkButton ID="lnkRecord" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkAcctPayableRegister" runat="server" />
<asp:LinkButton ID="lnkAcctPayableSplits" runat="server" />
<asp:LinkButton ID="lnkAPAgingDetail" runat="server" />
<asp:LinkButton ID="lnkAPAgingSummary" runat="server" />
<asp:LinkButton ID="lnkPaidVB" runat="server" />
<asp:LinkButton ID="lnkSplit" runat="server" />
<asp:LinkButton ID="lnkMemorize" runat="server" />
<asp:LinkButton ID="lnkSendToExcel" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="True" />
<asp:DropDownList ID="ddPeriod" runat="server" AutoPostBack="True" />
<asp:TextBox ID="txtFromDate" runat="server" />
<asp:TextBox ID="txtToDate" runat="server" />
<asp:DataGrid ID="gridAP" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" ShowFooter="True"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtVendorID" runat="server" Text='<%# Eval("Vendor") %>' /><asp:TextBox ID="txtAccountID" runat="server" /><asp:Image ID="imgListVendorID" runat="server" /><asp:Image ID="imgListAccountID" runat="server" /><asp:HiddenField ID="hdnAccountID" runat="server" Value='<%# Eval("Account") %>' /><asp:Label ID="lblBilled" runat="server" Text='<%# Eval("Billed") %>' /><asp:TextBox ID="txtPaid" runat="server" Text='<%# Eval("Paid") %>' /><asp:Label ID="lblBalance" runat="server" /><asp:CheckBox ID="chkSelect" runat="server" /><asp:LinkButton ID="imgEditTransButton" runat="server" /><asp:HiddenField ID="hdnIsReimbursable" runat="server" /><asp:TextBox ID="txtBillNumber" runat="server" Text='<%# Eval("BillNumber") %>' /><asp:TextBox ID="txtDate" runat="server" Text='<%# Eval("BillDate", "{0:d}") %>' /><asp:DataGrid ID="gridSplitAccount" runat="server" AutoGenerateColumns="False" AllowSorting="True" OnSortCommand="gridSplitAccount_SortCommand"><Columns><asp:TemplateColumn HeaderText="Account"><ItemTemplate><asp:TextBox ID="txtSplitAccountID" runat="server" Text='<%# Eval("AccountID") %>' /><asp:Image ID="imgListSplitAccountID" runat="server" /><asp:HiddenField ID="hdnSplitAccountID" runat="server" Value='<%# Eval("AccountID") %>' /></ItemTemplate></asp:TemplateColumn><asp:BoundColumn DataField="APTransDetailID" HeaderText="APTransDetailID" SortExpression="APTransDetailID" /><asp:TemplateColumn HeaderText="Amount"><ItemTemplate><asp:TextBox ID="txtAmount" runat="server" Text='<%# Eval("Amount") %>' /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtSplitMemo" runat="server" Text='<%# Eval("TransactionMemo") %>' /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn HeaderText="Project ID"><ItemTemplate><asp:TextBox ID="txtSplitProjectID" runat="server" Text='<%# Eval("payeeid") %>' /><asp:Image ID="imgListSplitProjectID" runat="server" /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn HeaderText="Name"><ItemTemplate><asp:TextBox ID="txtSplitPayeeID" runat="server" /><asp:Image ID="imgListSplitPayeeID" runat="server" /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddSplitClassID" runat="server" /></ItemTemplate></asp:TemplateColumn><asp:BoundColumn DataField="AccountType" HeaderText="AccountType" SortExpression="AccountType" /><asp:BoundColumn DataField="TransactionType" HeaderText="TransactionType" SortExpression="TransactionType" /></Columns></asp:DataGrid><asp:DataGrid ID="gridSplitItems" runat="server" AllowSorting="True" OnSortCommand="gridSplitItems_SortCommand" /><asp:LinkButton ID="lnkSelectRow" runat="server" CommandName="Select" CommandArgument="SelectRow" Text="Select" /><asp:LinkButton ID="lnkEditRow" runat="server" CommandName="EditRow" CommandArgument="EditRow" Text="Edit" /><asp:LinkButton ID="lnkDeleteRow" runat="server" CommandName="DeleteRow" Text="Delete" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddNew" runat="server" CommandName="AddNew" CommandArgument="AddNew" Text="Add" /><asp:Label ID="lblTotalBilledAmount" runat="server" /><asp:Label ID="lblTotalPaidAmount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Type" HeaderText="Type" />
<asp:BoundColumn DataField="ID" HeaderText="ID" />
<asp:BoundColumn DataField="VendorBillID" HeaderText="VendorBillID" />
<asp:BoundColumn DataField="BillMemo" HeaderText="BillMemo" />
<asp:BoundColumn DataField="TransactionType" HeaderText="TransactionType" />
</Columns></asp:DataGrid>
<asp:Label ID="lblBal" runat="server" />
<asp:Label ID="lblNumBalance" runat="server" />
<asp:LinkButton ID="lnkDeleteYes" runat="server" />
<asp:LinkButton ID="lnkDeleteLineItemYes" runat="server" />
<asp:LinkButton ID="lnkDeleteNo" runat="server" />
<asp:LinkButton ID="lnkYesGoParent" runat="server" />
<asp:LinkButton ID="lnkNoGoParent" runat="server" />
</form></body></html>
