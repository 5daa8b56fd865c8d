<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.BQWS_Payments.Payment" %>
<html><head runat="server"><title></title></head><body>
<form id="Form1" runat="server">
<asp:Panel ID="pnlTB" runat="server" />
<asp:Label ID="lblPreviousPayments" runat="server" />
<asp:TextBox ID="txtPreviousPayment" runat="server" />
<img id="imgbtnPaymentgrid" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkDelete" runat="server" />
<asp:LinkButton ID="lnkNew" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkVoid" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:LinkButton ID="lnkDeleteAndReenter" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" />
<asp:LinkButton ID="lnkBouncedChecks" runat="server" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true"></asp:DropDownList>
<div id="divPreviousPayment" runat="server"></div>
<asp:DataGrid ID="gridPreviousPayments" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
<Columns>
<asp:ButtonColumn CommandName="Select" Text="Select" />
<asp:BoundColumn HeaderText="Invoice" DataField="TransactionInvNum" SortExpression="TransactionInvNum" />
<asp:BoundColumn HeaderText="PaymentID" DataField="PaymentID" SortExpression="PaymentID" />
<asp:BoundColumn HeaderText="Client ID" DataField="ClientID" SortExpression="ClientID" />
<asp:BoundColumn HeaderText="Date" DataField="PayDate" SortExpression="PayDate" />
<asp:BoundColumn HeaderText="Amount" DataField="PayAmt" SortExpression="PayAmt" />
<asp:BoundColumn HeaderText="Applied" DataField="TransactionPayAmtApplied" SortExpression="TransactionPayAmtApplied" />
<asp:BoundColumn HeaderText="Pay ID" DataField="PayID" SortExpression="PayID" />
<asp:BoundColumn HeaderText="PayRef" DataField="PayRef" SortExpression="PayRef" />
<asp:BoundColumn HeaderText="PayMethod" DataField="PayMethod" SortExpression="PayMethod" />
<asp:BoundColumn HeaderText="PayMemo" DataField="PayMemo" SortExpression="PayMemo" />
<asp:BoundColumn HeaderText="PayRetainer" DataField="PayRetainer" SortExpression="PayRetainer" />
<asp:BoundColumn HeaderText="IsVoid" DataField="IsVoid" SortExpression="IsVoid" />
<asp:BoundColumn HeaderText="ProjectID" DataField="ProjectID" SortExpression="ProjectID" />
</Columns>
</asp:DataGrid>
<asp:Image ID="ImageProgressBars" runat="server" />
<asp:Panel ID="pnlMain" runat="server" />
<asp:ListBox ID="lstbxReference" runat="server"></asp:ListBox>
<asp:CheckBox ID="chkHidePaidInvoices" runat="server" AutoPostBack="true" />
<asp:Label ID="lblReference" runat="server" />
<asp:DropDownList ID="ddViewBy" runat="server" AutoPostBack="true"><asp:ListItem Value="Client" /><asp:ListItem Value="Project" /><asp:ListItem Value="Invoice" /><asp:ListItem Value="Reference" /></asp:DropDownList>
<asp:Label ID="lblClient_Inv_ID" runat="server" />
<asp:Label ID="lblProjectID" runat="server" />
<asp:CheckBox ID="chkShowActiveClientOnly" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkShowActiveProjectIDonly" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkApplyRet" runat="server" />
<asp:DropDownList ID="ddPayMethod" runat="server"></asp:DropDownList>
<asp:CheckBox ID="chkAutoApply" runat="server" />
<asp:TextBox ID="txtAmount" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:TextBox ID="txtPaymentDate" runat="server" />
<asp:Label ID="lblClientRetainerAvailable" runat="server" />
<asp:Label ID="lblProjectRetainerAvailable" runat="server" />
<asp:TextBox ID="txtClientRetainerAvailable" runat="server" />
<asp:Label ID="lblPPRetainerAvailable" runat="server" />
<asp:TextBox ID="txtPPRA" runat="server" />
<asp:TextBox ID="txtProjectRetainerAvailable" runat="server" />
<asp:Label ID="lblBalance" runat="server" />
<asp:Label ID="lblUnUsedPayment" runat="server" />
<asp:TextBox ID="txtBalance" runat="server" />
<asp:TextBox ID="txtrem" runat="server" />
<asp:Label ID="lblprojname" runat="server" />
<asp:Label ID="lblPaymethod" runat="server" />
<asp:Label ID="lblAmount" runat="server" />
<asp:TextBox ID="txtReference" runat="server" />
<asp:Image ID="imgbtnReference" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:Image ID="imgbtnmemo" runat="server" />
<asp:TextBox ID="txtInv_ClientID" runat="server" />
<asp:Image ID="lstclient" runat="server" />
<asp:TextBox ID="txtProjectID" runat="server" />
<asp:Image ID="lstproject" runat="server" />
<input type="hidden" id="HiddenDoPostBackProj" value="0" />
<asp:CheckBox ID="ChkShowVoidPayments" runat="server" AutoPostBack="true" />
<asp:ListBox ID="lstReporttypes" runat="server"></asp:ListBox>
<asp:ListBox ID="lstbxmemo" runat="server"></asp:ListBox>
<div id="DivgridHeaderid" runat="server"></div>
<div id="Divgrid" runat="server"></div>
<asp:DataGrid ID="grdApplyPayments" runat="server" AutoGenerateColumns="false" AllowPaging="true">
<Columns>
<asp:TemplateColumn HeaderText="Apply"><ItemTemplate><asp:CheckBox ID="chkSelInv" runat="server" /><asp:ImageButton ID="imgDetails" runat="server" CommandName="View_Details" /><asp:LinkButton ID="lstProjJournal" runat="server" /><asp:HiddenField ID="hdnIsNegativeInvoice" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Amount Applied"><ItemTemplate> <asp:TextBox ID="txtAmntApp" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="LateFee Applied" />
<asp:BoundColumn HeaderText="Project ID" DataField="ProjectID" />
<asp:BoundColumn HeaderText="Project Name" DataField="ProjectName" />
<asp:BoundColumn HeaderText="Invoice No" DataField="InvNum" />
<asp:BoundColumn HeaderText="Invoice Date" DataField="InvDate" />
<asp:BoundColumn HeaderText="Net Bill" DataField="NetBill" />
<asp:BoundColumn HeaderText="Paid" DataField="Paid" />
<asp:BoundColumn HeaderText="Balance" DataField="Bal" />
<asp:TemplateColumn HeaderText="Late Fee" />
<asp:BoundColumn HeaderText="Foreign" DataField="Foreign" />
<asp:BoundColumn HeaderText="Multiplier" DataField="Multiplier" />
<asp:BoundColumn HeaderText="RetainageAmount" DataField="RetainageAmount" />
<asp:BoundColumn HeaderText="IsLateFeeInvoice" DataField="IsLateFeeInvoice" />
<asp:BoundColumn HeaderText="ARAccountID" DataField="ARAccountID" />
<asp:BoundColumn HeaderText="cInvRetainerAmtApplied" DataField="cInvRetainerAmtApplied" />
<asp:BoundColumn HeaderText="cTransactionInvDiscount" DataField="cTransactionInvDiscount" />
</Columns>
</asp:DataGrid>
<asp:TextBox ID="lblJsRtn" runat="server" />
<asp:LinkButton ID="lnkHelpBC" runat="server" />
<asp:LinkButton ID="lnkSaveBC" runat="server" />
<asp:LinkButton ID="lnkCloseBC" runat="server" />
<asp:TextBox ID="txtBankCharge" runat="server" />
<asp:TextBox ID="txtBankChargeDate" runat="server" />
<asp:DropDownList ID="ddExpenseAccount" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddClass" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddBankAccounts" runat="server"></asp:DropDownList>
<div id="lblClientCharge" runat="server"></div>
<asp:TextBox ID="txtClientCharge" runat="server" />
<asp:HiddenField ID="hdnConfirm" runat="server" />
<asp:HiddenField ID="hdnjson" runat="server" />
<asp:HiddenField ID="hdnAmountAvailable" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnPaymentSavedMode" runat="server" />
<asp:HiddenField ID="hdnCompanyClosingDateExpired" runat="server" />
<asp:HiddenField ID="hdnUnPaidVB" runat="server" />
<asp:HiddenField ID="hdnUnPaidVBIDS" runat="server" />
<asp:HiddenField ID="hdnProdName" runat="server" />
<asp:HiddenField ID="hdnCWriteCheck" runat="server" />
<asp:HiddenField ID="hdnShowWriteCheck" runat="server" />
<asp:HiddenField ID="hdnIsAssoCheck" runat="server" />
<asp:HiddenField ID="hdnShowBouncedCheckDialog" runat="server" />
<asp:HiddenField ID="hdnParamsBC" runat="server" />
</form></body></html>
