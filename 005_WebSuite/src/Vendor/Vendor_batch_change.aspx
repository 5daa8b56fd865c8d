<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.VendorBatchChange" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:HiddenField ID="CountHiddenField" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:Panel ID="pnlBottom" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:Panel ID="PnlEmployeeBatchChange" runat="server" />
<asp:Label ID="lblApplyChangesTo" runat="server" />
<asp:RadioButton ID="optEmps" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtSelectEmp" runat="server" />
<asp:ImageButton ID="Image1" runat="server" />
<asp:Panel ID="PanEmp" runat="server" />
<asp:DataGrid ID="gridEmployee" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn><ItemTemplate> <asp:CheckBox ID="chkSel" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="ID" DataField="EmployeeID" />
<asp:BoundColumn HeaderText="Last Name" DataField="EmpLName" />
<asp:BoundColumn HeaderText="First Name" DataField="EmpFName" />
<asp:BoundColumn HeaderText="Title" DataField="EmpTitle" />
</Columns>
</asp:DataGrid>
<asp:RadioButton ID="optEmpGrp" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtVendorGroups" runat="server" />
<asp:Image ID="imgListGroups" runat="server" />
<asp:Label ID="lblMainDetails" runat="server" />
<asp:CheckBox ID="chkCompany" runat="server" />
<asp:TextBox ID="txtCompany" runat="server" />
<asp:CheckBox ID="chkEmpTitle" runat="server" />
<asp:TextBox ID="txtEmpTitle" runat="server" />
<asp:CheckBox ID="chkEmpMgr" runat="server" />
<asp:TextBox ID="txtMangr" runat="server" />
<asp:Image ID="imgListMangr" runat="server" />
<asp:CheckBox ID="chkEmpSubmitTo" runat="server" />
<asp:DropDownList ID="ddSubmitTo" runat="server"></asp:DropDownList>
<asp:CheckBox ID="chkEmpRole" runat="server" />
<asp:DropDownList ID="ddEmpRole" runat="server"></asp:DropDownList>
<asp:CheckBox ID="chkEmpStatus" runat="server" />
<asp:DropDownList ID="ddEmpStatus" runat="server"></asp:DropDownList>
<div id="Div1" runat="server"></div>
<asp:Label ID="lblAddressDetails" runat="server" />
<asp:CheckBox ID="chkEmpCity" runat="server" />
<asp:TextBox ID="txtEmpCity" runat="server" />
<asp:CheckBox ID="chkEmpState" runat="server" />
<asp:TextBox ID="txtEmpState" runat="server" />
<asp:CheckBox ID="chkEmpCountry" runat="server" />
<asp:TextBox ID="txtEmpCountry" runat="server" />
<asp:CheckBox ID="chkEmpZIP" runat="server" />
<asp:TextBox ID="txtEmpZip" runat="server" />
<asp:Label ID="lblContact" runat="server" />
<asp:CheckBox ID="chkEmpConName" runat="server" />
<asp:TextBox ID="txtContactName" runat="server" />
<asp:CheckBox ID="chkEmpConRelation" runat="server" />
<asp:TextBox ID="txtContactRelationship" runat="server" />
<asp:CheckBox ID="chkEmpPhone" runat="server" />
<asp:TextBox ID="txtEmpPhone" runat="server" />
<asp:Label ID="lblStandardHours" runat="server" />
<asp:CheckBox ID="chkStanHrsDaily" runat="server" />
<asp:TextBox ID="txtStanHrsDaily" runat="server" />
<asp:CheckBox ID="chkEmpStanHrsWeekly" runat="server" />
<asp:TextBox ID="txtStanHrsWeekly" runat="server" />
<asp:CheckBox ID="chkAutoApproveTime" runat="server" />
<asp:CheckBox ID="chkAutoApproveExp" runat="server" />
<asp:CheckBox ID="chkAutoOT" runat="server" />
<asp:Label ID="lblChangeRates" runat="server" />
<asp:CheckBox ID="chkEmpCostRate" runat="server" />
<asp:TextBox ID="txtCostRate" runat="server" />
<asp:CheckBox ID="chkEmpBillRate" runat="server" />
<asp:TextBox ID="txtBillRate" runat="server" />
<asp:CheckBox ID="chkEmpOHF" runat="server" />
<asp:TextBox ID="txtEmpOHF" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:CheckBox ID="chkVendorType" runat="server" />
<asp:DropDownList ID="ddVendorType" runat="server"></asp:DropDownList>
<asp:Label ID="lblSecurity" runat="server" />
<asp:CheckBox ID="chkSecurity" runat="server" />
<asp:DropDownList ID="ddEmpSecurity" runat="server"></asp:DropDownList>
<asp:Label ID="lblAccountPayable" runat="server" />
<asp:CheckBox ID="chkAcctPayable" runat="server" />
<asp:DropDownList ID="ddAccountsPayable" runat="server"></asp:DropDownList>
<asp:Label ID="lblPaymentTerm" runat="server" />
<asp:CheckBox ID="chkPaymentTerm" runat="server" />
<asp:DropDownList ID="ddPaymentTerm" runat="server"></asp:DropDownList>
<asp:CheckBox ID="chkMemo" runat="server" />
<asp:TextBox ID="txtEmpMemo" runat="server" />
<asp:RadioButtonList ID="MemoTextOptions" runat="server"></asp:RadioButtonList>
<asp:HiddenField ID="hdnAccordionNodeState" runat="server" />
</form></body></html>
