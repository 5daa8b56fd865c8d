<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Billing_MemorizedInvoicesMain" %>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkInvoice" runat="server" />
<a id="lnkOptions" runat="server"></a>
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkUpdate" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:LinkButton ID="lnkEditClose" runat="server" />
<asp:LinkButton ID="lnkManualInvoice" runat="server" />
<asp:LinkButton ID="lnkInvoiceReview" runat="server" />
<asp:LinkButton ID="lnkRetainerHistory" runat="server" />
<asp:Panel ID="pnlMain" runat="server" />
<asp:DataGrid ID="gridMI" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundColumn DataField="RecurringID" HeaderText="RecurringID" />
<asp:BoundColumn DataField="InvoiceNumber" HeaderText="Invoice" />
<asp:BoundColumn DataField="ProjID" HeaderText="ID" />
<asp:BoundColumn DataField="ClientID" HeaderText="ClientID" />
<asp:BoundColumn DataField="RecurringName" HeaderText="Name" />
<asp:BoundColumn DataField="Frequency" HeaderText="Frequency" />
<asp:BoundColumn DataField="StartDate" HeaderText="StartDate" />
<asp:BoundColumn DataField="TransactionID" HeaderText="TransactionID" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:Image ID="imgType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="RecurOption" HeaderText="RecurOption" />
<asp:BoundColumn DataField="RecurValue" HeaderText="RecurValue" />
<asp:BoundColumn DataField="EmployeeID" HeaderText="EmployeeID" />
<asp:BoundColumn DataField="TransactionOption" HeaderText="TransactionOption" />
<asp:BoundColumn DataField="NextInvNo" HeaderText="NextInvNo" />
<asp:BoundColumn DataField="RecMemo" HeaderText="RecMemo" />
<asp:BoundColumn DataField="CreatedBy" HeaderText="CreatedBy" />
<asp:TemplateColumn HeaderText="Inactive"><ItemTemplate><asp:CheckBox ID="chkGridInactive" runat="server" Checked='<%# Eval("isInActive").ToString() == "-1" || Eval("isInActive").ToString() == "True" %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ProcessCounter" HeaderText="ProcessCounter" />
<asp:BoundColumn DataField="BQTableID" HeaderText="BQTableID" />
<asp:BoundColumn DataField="UseMemoOnInvoice" HeaderText="UseMemoOnInvoice" />
<asp:BoundColumn DataField="InvBillAmt" HeaderText="Amount" />
<asp:BoundColumn DataField="AlertType" HeaderText="AlertType" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="imgEdit" runat="server" CommandName="Select" Text="Edit" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="imgDeleteButton" runat="server" CommandName="Delete" Text="Delete" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ProcessAsDraft" HeaderText="ProcessAsDraft" />
</Columns></asp:DataGrid>
<asp:Panel ID="pnlEditPanel" runat="server" />
<asp:Label ID="lblInvoice" runat="server" />
<asp:Label ID="lblInvoice0" runat="server" />
<asp:Label ID="lblInvoice1" runat="server" />
<asp:Label ID="lblSchedule" runat="server" />
<asp:Label ID="lblchgAmt" runat="server" />
<asp:TextBox ID="txtAmount" runat="server" />
<asp:TextBox ID="txtInvoice" runat="server" />
<asp:TextBox ID="txtDescription" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="lblInvoice4" runat="server" />
<asp:Label ID="lblInvoice3" runat="server" />
<asp:DropDownList ID="ddFrequency" runat="server"><asp:ListItem>Daily</asp:ListItem><asp:ListItem>Weekly</asp:ListItem><asp:ListItem>BiWeekly</asp:ListItem><asp:ListItem>SemiMonthly</asp:ListItem><asp:ListItem>Monthly</asp:ListItem><asp:ListItem>BiMonthly</asp:ListItem><asp:ListItem>Quarterly</asp:ListItem><asp:ListItem>Semi-Annually</asp:ListItem><asp:ListItem>Annually</asp:ListItem></asp:DropDownList>
<asp:RadioButton ID="optNeverExpires" runat="server" GroupName="Expires" />
<asp:RadioButton ID="optRepeat" runat="server" GroupName="Expires" />
<asp:RadioButton ID="optEndDate" runat="server" GroupName="Expires" />
<asp:Label ID="lblNotifySettings" runat="server" />
<asp:RadioButton ID="optProcessedBy" runat="server" GroupName="Process" />
<asp:RadioButton ID="optAutomaticallyProcess" runat="server" GroupName="Process" />
<asp:TextBox ID="txtProcessedByEmp" runat="server" AutoPostBack="true" />
<asp:Image ID="lstEmp1" runat="server" />
<asp:TextBox ID="txtInformToEmp" runat="server" AutoPostBack="true" />
<asp:Image ID="lstEmp2" runat="server" />
<asp:TextBox ID="txtRepeat" runat="server" />
<asp:Label ID="lblTimes" runat="server" />
<asp:TextBox ID="txtStartDate" runat="server" />
<asp:TextBox ID="txtEndDate" runat="server" />
<asp:Panel ID="pnlNotifySettings" runat="server">
<asp:Label ID="lblOtherSettings" runat="server" />
<asp:RadioButton ID="optNextInvoiceNo" runat="server" GroupName="InvoiceNo" />
<asp:RadioButton ID="optCustomInvoiceNo" runat="server" GroupName="InvoiceNo" />
<asp:CheckBox ID="chkUseMemo" runat="server" />
<asp:CheckBox ID="chkReleaseTime" runat="server" />
<asp:CheckBox ID="chkReleaseExpenses" runat="server" />
<asp:Label ID="lblPrefix" runat="server" />
<asp:Label ID="lblSuffix" runat="server" />
<asp:Label ID="lblLastInvoiceNumber" runat="server" />
<asp:TextBox ID="txtPrefix" runat="server" />
<asp:TextBox ID="txtLastInvoiceNo" runat="server" />
<asp:TextBox ID="txtSuffix" runat="server" />
</asp:Panel>
<asp:CheckBox ID="chkProcessAsDraft" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<div id="dvTimeStamp" runat="server"></div>
<asp:TextBox ID="txtMemo" runat="server" />
<asp:CheckBox ID="chkInactive" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
</form>
</body>
</html>
