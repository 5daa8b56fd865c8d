<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.PrintChecks" %>
<html><head runat="server"><title>PrintChecks</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkAlignment" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="True" />
<asp:Panel ID="pnlPrintChecks" runat="server" />
<asp:Label ID="lblBankAccount" runat="server" />
<asp:TextBox ID="txtBankAccount" runat="server" />
<asp:Image ID="imgListBankAccount" runat="server" />
<asp:Label ID="lblCheckNumber" runat="server" />
<asp:TextBox ID="txtCheckNumber" runat="server" AutoPostBack="True" />
<asp:Label ID="lblCheckStyle" runat="server" />
<asp:DropDownList ID="ddCheckStyle" runat="server" />
<div id="divChecksToPrint" runat="server"></div>
<asp:GridView ID="gridChecks" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True"><Columns>
<asp:TemplateField><HeaderTemplate><asp:CheckBox ID="chkSelectHeader" runat="server" AutoPostBack="True" OnCheckedChanged="chkSelectHeader_CheckedChanged" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkSelected" runat="server" AutoPostBack="True" OnCheckedChanged="chkSelected_CheckedChanged" Checked='<%# System.Convert.ToInt32(Eval("SEL")) == 1 %>' /><asp:TextBox ID="txtCheckNum" runat="server" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="CheckDate" HeaderText="Date" SortExpression="CheckDate" />
<asp:BoundField DataField="PayeeFullName" HeaderText="Payee" SortExpression="PayeeFullName" />
<asp:BoundField DataField="Amount" HeaderText="Amount" SortExpression="Amount" />
</Columns></asp:GridView>
<asp:TextBox ID="txtCheckNumberPrompt" runat="server" />
<asp:LinkButton ID="lnkSaveYes" runat="server" />
<asp:LinkButton ID="lnkSaveNo" runat="server" />
<asp:HiddenField ID="hdnCheckNumberProblem" runat="server" />
<asp:HiddenField ID="hdnCheckNumbers" runat="server" />
<asp:HiddenField ID="hdnAcctDisplayType" runat="server" />
<asp:HiddenField ID="hdnAccountIDPC" runat="server" />
<asp:HiddenField ID="hdnCheckNumberPrompt" runat="server" />
</form></body></html>
