<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.PurchaseOrder_PurchaseOrder" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:LinkButton ID="lnkPrintSV1" runat="server" />
<asp:LinkButton ID="lnkPrintSV2" runat="server" />
<asp:LinkButton ID="lnkPrintSV3" runat="server" />
<asp:LinkButton ID="lnkPrintSV4" runat="server" />
<asp:LinkButton ID="lnkEmail" runat="server" />
<asp:Panel ID="Panel1" runat="server" />
<asp:Label ID="lblVendorID" runat="server" />
<asp:Label ID="lblScheduleStatus" runat="server" />
<asp:Label ID="LblEmp" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:Label ID="lblDueDate" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="HiddenFieldPOID" runat="server" Value="3" />
<asp:Label ID="lblOTMul" runat="server" />
<asp:Label ID="lblProjID" runat="server" />
<asp:Label ID="lblMinHrs" runat="server" />
<asp:Label ID="LBLItemID" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:Label ID="Label8" runat="server" />
<asp:RadioButton ID="RadExpenseOnly" runat="server" />
<asp:RadioButton ID="RadServicesOnly" runat="server" />
<asp:RadioButton ID="RadBoth" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnEmailSendTo" runat="server" />
<asp:TextBox ID="txtShipAddress" runat="server" />
<asp:DropDownList ID="DDPONo" runat="server"></asp:DropDownList>
<asp:TextBox ID="txtPODate" runat="server" />
<asp:TextBox ID="txtDueDate" runat="server" />
<asp:Image ID="imgSubmit" runat="server" />
<asp:TextBox ID="TxtMemmo" runat="server" />
<asp:Label ID="LblCreatedBy" runat="server" />
<asp:HiddenField ID="hdnGetNewPONumber" runat="server" />
<input type="hidden" id="HiddencDoPostBackProject" value="0" />
<input type="hidden" id="HiddnDoPostBkPONO" value="0" />
<input type="hidden" id="HiddencDoPostBackActivity" value="0" />
<input type="hidden" id="Hidden3" value="0" />
<input type="hidden" id="Hidden2" value="0" />
<asp:Panel ID="CommandPanel" runat="server" />
<asp:LinkButton ID="LnlClose" runat="server" />
<asp:Panel ID="pnlSchedule" runat="server" />
<asp:Label ID="lblShipTo" runat="server" />
<asp:Panel ID="PanelEditPOdetail" runat="server">
<asp:TextBox ID="txtProjectIDajxForPoDet" runat="server" />
<asp:Image ID="ImgListprojectForPoDet" runat="server" />
<asp:LinkButton ID="FilterProject" runat="server" />
<asp:TextBox ID="txtItemIDajxForPoDet" runat="server" />
<asp:Image ID="ImgListItemForPoDet" runat="server" />
<asp:LinkButton ID="FilterAct" runat="server" />
<asp:LinkButton ID="FilterExp" runat="server" />
<asp:TextBox ID="txtUnits" runat="server" />
<asp:TextBox ID="txtrate" runat="server" />
<asp:TextBox ID="TxtDescription" runat="server" />
<asp:TextBox ID="txtAmount" runat="server" />
<asp:CheckBox ID="chkdServiceOrExp" runat="server" />
<asp:TextBox ID="TxtLineItemMemo" runat="server" />
</asp:Panel>
<asp:Panel ID="PanelAlert" runat="server" Visible="False">
<asp:Label ID="lblTextDesc" runat="server" />
<asp:Button ID="cmdPnlAlertOk" runat="server" Text="OK" />
<asp:Button ID="cmdPnlAlertCancel" runat="server" Text="Cancel" />
</asp:Panel>
<asp:Image ID="Image1" runat="server" />
<asp:LinkButton ID="FilterEmpVen" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="LnkNewRecord" runat="server" />
<asp:Label ID="lblRows" runat="server" />
<asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:Label ID="lblTotAmt" runat="server" />
<asp:Label ID="LblDetails" runat="server" />
<div id="hrDetails" runat="server"></div>
<asp:DataGrid ID="gridPreviousPO" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
<Columns>
<asp:BoundColumn HeaderText="POID" DataField="POID" />
<asp:BoundColumn HeaderText="PO Number" DataField="PONumber" SortExpression="PONumber" />
<asp:BoundColumn HeaderText="Amount" DataField="POAmount" SortExpression="POAmount" />
<asp:BoundColumn HeaderText="Date" DataField="PODate" SortExpression="PODate" />
<asp:BoundColumn HeaderText="Vendor ID" DataField="VendorID" SortExpression="VendorID" />
<asp:TemplateColumn HeaderText="Status"><ItemTemplate><asp:Image ID="imgSubmit" runat="server" /><asp:HiddenField ID="HdnApprovalSatusValue" runat="server" Value='<%# Eval("ApprovalStatus") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="CreatedOn" DataField="CreatedOn" SortExpression="CreatedOn" />
</Columns>
</asp:DataGrid>
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<a id="lnkOptions" runat="server"></a>
<asp:LinkButton ID="lnkUpdate" runat="server" />
<asp:LinkButton ID="LnkSave" runat="server" />
<asp:LinkButton ID="LinkBtnRI" runat="server" />
<asp:LinkButton ID="lnkSubmit" runat="server" />
<asp:LinkButton ID="LnkBttnPOhistory" runat="server" />
<asp:LinkButton ID="lnkWorkFlow" runat="server" />
<asp:LinkButton ID="lnkDelete" runat="server" />
<asp:LinkButton ID="LnkClone" runat="server" />
<asp:LinkButton ID="lnkAddLineItem" runat="server" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lnkViewGeneralPOTab" runat="server" />
<asp:LinkButton ID="lnkViewPreviousPOTab" runat="server" />
<asp:TextBox ID="txtShipToAjx" runat="server" />
<asp:Image ID="ImgListShipToAddress" runat="server" />
<asp:TextBox ID="TxtAjxVendor" runat="server" />
<asp:Image ID="imgListVendorID" runat="server" />
<asp:DropDownList ID="cmbShipTo" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:DropDownList ID="cmbPaymentTerm" runat="server"></asp:DropDownList>
<asp:TextBox ID="TxtPONOAjx" runat="server" />
<asp:LinkButton ID="LnkBtnViewPO" runat="server" />
<asp:CheckBox ID="ChkIsActive" runat="server" />
<asp:TextBox ID="TxtBxAjxListPON" runat="server" />
<asp:Image ID="ImgListPONOS" runat="server" />
<asp:LinkButton ID="FilterClient" runat="server" />
<asp:LinkButton ID="FilterProjAddrs" runat="server" />
<asp:DataGrid ID="GridPODetail" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:ImageButton ID="imgSelect" runat="server" CommandName="Select" CommandArgument="SelectRow" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="PODetailID" DataField="PODetailID" SortExpression="PODetailID" />
<asp:BoundColumn HeaderText="POID" DataField="POID" SortExpression="POID" />
<asp:BoundColumn HeaderText="Memo" DataField="PODMemo" SortExpression="PODMemo" />
<asp:BoundColumn HeaderText="Project ID" DataField="ProjectID" SortExpression="ProjectID" />
<asp:BoundColumn HeaderText="Client ID" DataField="ClientID" SortExpression="ClientID" />
<asp:BoundColumn HeaderText="Item ID" DataField="ItemID" SortExpression="ItemID" />
<asp:BoundColumn HeaderText="Description" DataField="Description" SortExpression="Description" />
<asp:BoundColumn HeaderText="Units" DataField="Units" SortExpression="Units" />
<asp:BoundColumn HeaderText="Rate" DataField="Rate" SortExpression="Rate" />
<asp:BoundColumn HeaderText="Amount" DataField="Amount" SortExpression="Amount" />
<asp:BoundColumn HeaderText="Line" DataField="LineNumber" SortExpression="LineNumber" />
<asp:BoundColumn HeaderText="S/E" DataField="ItemType" SortExpression="ItemType" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:ImageButton ID="imgDeleteButton" runat="server" CommandName="Select" CommandArgument="DeleteRow" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<asp:Panel ID="pnlGridPreviousPOs" runat="server" style="display:none" />
<asp:Button ID="btnAdd2" runat="server" OnClick="btnAdd2_Click" />
</form></body></html>
