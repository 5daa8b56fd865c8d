<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.AssignCheckNo" %>
<html><head runat="server" id="Head1"><title>AssignCheckNo</title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="hdnOKPressed" runat="server" />
<asp:HiddenField ID="hndWinClosePressed" runat="server" />
<asp:Panel ID="Panel1" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkOK" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<div id="divMainContainer" runat="server"></div>
<asp:RadioButton ID="rdAutoAssignChkNo" runat="server" GroupName="AssignChkNo" />
<asp:RadioButton ID="rdManAssignChkNum" runat="server" GroupName="AssignChkNo" />
<asp:Label ID="lblPaymentAcct" runat="server" />
<asp:GridView ID="gridCheck" runat="server" AutoGenerateColumns="False" EnableViewState="False"><Columns>
<asp:BoundField DataField="CheckID" HeaderText="CheckID" />
<asp:BoundField DataField="Check Date" HeaderText="Check Date" />
<asp:BoundField DataField="APTransactionID" HeaderText="APTransactionID" />
<asp:TemplateField HeaderText="Check Number"><ItemTemplate><asp:TextBox ID="txtCheckNumber" runat="server" Text='<%# Eval("Check Number") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Payee" HeaderText="Payee" />
<asp:BoundField DataField="Amount" HeaderText="Amount" />
<asp:BoundField DataField="CreditAccountID" HeaderText="CreditAccountID" />
</Columns></asp:GridView>
</form></body></html>
