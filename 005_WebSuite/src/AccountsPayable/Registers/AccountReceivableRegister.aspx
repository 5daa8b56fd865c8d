<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.ARRegister" %>
<html><head runat="server"><title>ARRegister</title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnSecondLevel" runat="server" />
<asp:HiddenField ID="hdnBlankEntryPresent" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:Label ID="lblSelectedAccount" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkJournal" runat="server" Text="Journal" />
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<asp:LinkButton ID="lnkAcctRecRegister" runat="server" Text="AcctRecRegister" />
<asp:LinkButton ID="lnkInvRegister" runat="server" Text="InvRegister" />
<asp:LinkButton ID="lnkPaymentDetails" runat="server" Text="PaymentDetails" />
<asp:LinkButton ID="lnkARView" runat="server" Text="ARView" />
<asp:LinkButton ID="lnkSendToExcel" runat="server" Text="SendToExcel" />
<asp:Label ID="Label2" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddPeriod" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtFromDate" runat="server" />
<asp:TextBox ID="txtToDate" runat="server" />
<asp:DataGrid ID="gridAR" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:TextBox ID="txtDate" runat="server" Text='<%# Eval("TransactionDate", "{0:d}") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Invoice"><ItemTemplate><asp:TextBox ID="txtInvNumber" runat="server" Text='<%# Eval("TransactionInvNum") %>' /><asp:HiddenField ID="hdnOldInvNumber" runat="server" Value='<%# Eval("TransactionInvNum") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Project"><ItemTemplate><asp:TextBox ID="txtProjectID" runat="server" Text='<%# Eval("ProjectID") %>' /><asp:Image ID="imgListProjectID" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Item"><ItemTemplate><asp:TextBox ID="txtItemID" runat="server" Text='<%# Eval("ManInvItemID") %>' /><asp:HiddenField ID="hdnManInvItemType" runat="server" Value='<%# Eval("ManInvItemType") %>' /><asp:Image ID="imgListItemID" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Description"><ItemTemplate><asp:TextBox ID="txtItemDescription" runat="server" Text='<%# Eval("ManInvDetailDesc") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Units"><ItemTemplate><asp:TextBox ID="txtItemUnits" runat="server" Text='<%# Eval("ItemUnits") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Rate"><ItemTemplate><asp:TextBox ID="txtItemRate" runat="server" Text='<%# Eval("ItemRate") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Invoiced"><ItemTemplate><asp:Label ID="lblInvAmount" runat="server" Text='<%# Eval("TransactionInvBillAmt") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalInvAmount" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Paid"><ItemTemplate><asp:Label ID="lblAmountPaid" runat="server" Text='<%# Eval("TransactionPayAmtApplied") %>' /></ItemTemplate><FooterTemplate><asp:Label ID="lblTotalAmountPaid" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Balance"><ItemTemplate><asp:Label ID="lblBalance" runat="server" /><asp:LinkButton ID="lnkSave" runat="server" CommandName="Select" Text="Save" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkAddNew" runat="server" CommandName="AddNew" Text="Add" /></FooterTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="ClientID" DataField="ClientID" />
<asp:BoundColumn HeaderText="ELMarkUp" DataField="ELMarkUp" />
<asp:BoundColumn HeaderText="EnumEntryType" DataField="EnumEntryType" />
<asp:BoundColumn HeaderText="ExpFlag" DataField="ExpFlag" />
<asp:BoundColumn HeaderText="InvoiceDate" DataField="InvoiceDate" />
<asp:BoundColumn HeaderText="ManInvDetailID" DataField="ManInvDetailID" />
<asp:BoundColumn HeaderText="PayID" DataField="PayID" />
<asp:BoundColumn HeaderText="TermID" DataField="TermID" />
<asp:BoundColumn HeaderText="TransactionID" DataField="TransactionID" />
</Columns></asp:DataGrid>
<asp:Label ID="lblBal" runat="server" />
<asp:Label ID="lblNumBalance" runat="server" />
</form></body></html>
