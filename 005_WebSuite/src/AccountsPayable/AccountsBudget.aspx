<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.AccountsBudget" %>
<html><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkClearAll" runat="server" Text="ClearAll" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkPrintFBDetails" runat="server" Text="PrintFBDetails" />
<asp:LinkButton ID="lnkPrintFBAtual" runat="server" Text="PrintFBAtual" />
<asp:LinkButton ID="lnkPrintFB" runat="server" Text="PrintFB" />
<asp:LinkButton ID="lnkIncreasePerc" runat="server" Text="IncreasePerc" />
<asp:Panel ID="AccountBudgetTabs" runat="server" />
<asp:LinkButton ID="lnkBudgetTab" runat="server" Text="BudgetTab" />
<asp:LinkButton ID="lnkPreviousAcctBudgetsTab" runat="server" Text="PreviousAcctBudgetsTab" />
<div id="divAcctBudget" runat="server"></div>
<asp:TextBox ID="txtName" runat="server" />
<asp:TextBox ID="txtCreatedBy" runat="server" />
<asp:Image ID="imgListCreatedBy" runat="server" />
<asp:TextBox ID="txtStartDate" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtEndDate" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtDesc" runat="server" />
<asp:Label ID="lblbudIncVal" runat="server" />
<asp:Label ID="lblbudExpVal" runat="server" />
<asp:Label ID="lblProfitVal" runat="server" />
<div id="divAccountGrid" runat="server"></div>
<asp:GridView ID="gridBudAccounts" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true"><Columns>
<asp:TemplateField HeaderText="Account" SortExpression="AccountID"><ItemTemplate><asp:ImageButton ID="ImageParent" runat="server" /><asp:TextBox ID="txtAccountID" runat="server" Text='<%# Eval("AccountID") %>' /><asp:Image ID="imgListAccountID" runat="server" /><asp:HiddenField ID="hdnAccountID" runat="server" Value='<%# Eval("AccountID") %>' /><asp:HiddenField ID="hdnAccountType" runat="server" /><asp:HiddenField ID="hdnIsNewEntry" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="AccountTypeName" HeaderText="AccountTypeName" SortExpression="AccountTypeName" />
<asp:TemplateField HeaderText="Class"><ItemTemplate><asp:DropDownList ID="ddClassAcct" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Memo"><ItemTemplate><asp:TextBox ID="txtMemo" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="PreviousAmount" HeaderText="PreviousAmount" SortExpression="PreviousAmount" />
<asp:TemplateField HeaderText="Amount" SortExpression="Amount"><ItemTemplate><asp:TextBox ID="txtAccountAmount" runat="server" Text='<%# Eval("Amount") %>' /><asp:HiddenField ID="hdnAmountPerRow" runat="server" Value='<%# Eval("Amount") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="PercentageChange" HeaderText="PercentageChange" />
<asp:BoundField DataField="Difference" HeaderText="Difference" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkNewAccount" runat="server" CommandName="AddNewAccount" Text="New" /><asp:LinkButton ID="lnkDeleteAccount" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("BudgetAccountDetailID") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:LinkButton ID="lnkAccountNew" runat="server" Text="AccountNew" />
<div id="divPreviousAcctBudget" runat="server"></div>
<asp:DataGrid ID="gridPreviousBudget" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true"><Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:CheckBox ID="chkPreviousSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:ButtonColumn CommandName="Select" DataTextField="Name" HeaderText="Name" SortExpression="Name" />
<asp:BoundColumn DataField="Description" HeaderText="Description" SortExpression="Description" />
<asp:BoundColumn DataField="StartDate" HeaderText="StartDate" SortExpression="StartDate" />
<asp:BoundColumn DataField="EndDate" HeaderText="EndDate" SortExpression="EndDate" />
<asp:BoundColumn DataField="BudgetAccountID" HeaderText="BudgetAccountID" SortExpression="BudgetAccountID" />
</Columns></asp:DataGrid>
<asp:LinkButton ID="lnkOKIP" runat="server" Text="OKIP" />
<asp:LinkButton ID="lnkCancelIP" runat="server" Text="CancelIP" />
<asp:TextBox ID="txtPercIncrease" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnDisableSort" runat="server" />
<asp:HiddenField ID="hdnCustomLabel" runat="server" />
</form></body></html>
