<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Client_Edit" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title id="title1" runat="server"></title></head>
<body>
<form id="Form1" runat="server">
<asp:TextBox ID="lblExpBilled" runat="server" />
<asp:TextBox ID="lblExpUnbilled" runat="server" />
<asp:Label ID="Label75" runat="server" />
<asp:TextBox ID="lblExtraExpCost" runat="server" />
<asp:TextBox ID="lblReimbExpCost" runat="server" />
<asp:TextBox ID="lblExtraExpBilled" runat="server" />
<asp:TextBox ID="lblExtraExpUnbilled" runat="server" />
<asp:Label ID="Label76" runat="server" />
<asp:TextBox ID="lblTotExpCostAmt" runat="server" />
<asp:TextBox ID="lblTotExpBillAmt" runat="server" />
<asp:TextBox ID="lblTotalExpBilled" runat="server" />
<asp:TextBox ID="lblTotalExpUnbilled" runat="server" />
<asp:Label ID="Label80" runat="server" />
<asp:TextBox ID="lblTotalCost" runat="server" />
<asp:TextBox ID="lblTotAmtBillable" runat="server" />
<asp:TextBox ID="lblTotalBilled" runat="server" />
<asp:TextBox ID="lblTotalUnbilled" runat="server" />
<asp:Label ID="LabelTotHrs5" runat="server" />
<asp:Label ID="Label90" runat="server" />
<asp:Label ID="LabelRetPaid2" runat="server" />
<asp:Label ID="Label91" runat="server" />
<asp:Label ID="LabelRetPaid3" runat="server" />
<asp:Label ID="Label89" runat="server" />
<asp:Label ID="LabelRetUsed2" runat="server" />
<asp:TextBox ID="lblaHours" runat="server" />
<asp:TextBox ID="lblRetainerPaid" runat="server" />
<asp:TextBox ID="lblRetainerUsed" runat="server" />
<asp:TextBox ID="lblRetainerAvail" runat="server" />
<asp:Label ID="LabelBilledPre_Tax" runat="server" />
<asp:Label ID="LabelNetBilled2" runat="server" />
<asp:Label ID="LabelTotBilled2" runat="server" />
<asp:Label ID="LabelTotPaid2" runat="server" />
<asp:TextBox ID="lblPreTaxBilled" runat="server" />
<asp:TextBox ID="lblNetAmtBilled" runat="server" />
<asp:TextBox ID="lblTotAmtPaid" runat="server" />
<asp:Label ID="Label104" runat="server" />
<asp:TextBox ID="lblTotalAmtOwed" runat="server" />
<asp:Label ID="lbl_TotalSpent" runat="server" />
<asp:TextBox ID="lbl_TotalSpents" runat="server" />
<asp:TextBox ID="lblTotAmtBilled" runat="server" />
<asp:Panel ID="ClientHistory" runat="server"></asp:Panel>
<iframe id="ifClientHistory" runat="server"></iframe>
<asp:Panel ID="ClientTemplates" runat="server"></asp:Panel>
<asp:CheckBox ID="chkInvType" runat="server" />
<asp:CheckBox ID="chkJointType" runat="server" />
<asp:CheckBox ID="chkStatType" runat="server" />
<asp:CheckBox ID="chkMIType" runat="server" />
<asp:Label ID="Label21" runat="server" />
<asp:Label ID="Label22" runat="server" />
<asp:Label ID="Label26" runat="server" />
<asp:Label ID="Label27" runat="server" />
<asp:Label ID="Label28" runat="server" />
<asp:Label ID="Label29" runat="server" />
<asp:Label ID="Label32" runat="server" />
<asp:Label ID="Label33" runat="server" />
<asp:Label ID="Label34" runat="server" />
<asp:TextBox ID="txtInvFile" runat="server" />
<asp:TextBox ID="txtJointFile" runat="server" />
<asp:TextBox ID="txtStatFile" runat="server" />
<asp:TextBox ID="txtMIFile" runat="server" />
<asp:Image ID="cmdBrowseInv" runat="server" />
<asp:Image ID="cmdBrowseJoint" runat="server" />
<asp:Image ID="cmdBrowseStat" runat="server" />
<asp:Image ID="cmdBrowseMI" runat="server" />
<asp:LinkButton ID="lnkSkip" runat="server" />
<asp:LinkButton ID="lnkAll" runat="server" />
<asp:LinkButton ID="lnkSkipEFS" runat="server" />
<asp:LinkButton ID="lnkAllEFS" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hdnClientViewFocus" runat="server" />
<asp:HiddenField ID="txtBufferState" runat="server" />
<asp:HiddenField ID="PanelToShow" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="Hidden1" runat="server" />
<input type="hidden" id="Hidden2" name="Hidden2" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnPrevClientTemplateValues" runat="server" />
<asp:HiddenField ID="hdnUpdateProjectTemplate" runat="server" />
<asp:HiddenField ID="hdnPrevSFS" runat="server" />
<asp:HiddenField ID="hdnPrevEFS" runat="server" />
<asp:HiddenField ID="hdnChangeInSFS" runat="server" />
<asp:HiddenField ID="hdnChangeInEFS" runat="server" />
<asp:HiddenField ID="hdnOldAddress" runat="server" />
<asp:Label ID="lblClientZip" runat="server" />
<asp:TextBox ID="txtCliZip" runat="server" />
<asp:Label ID="Label10" runat="server" />
<asp:TextBox ID="txtCliFax" runat="server" />
<asp:Label ID="Label11" runat="server" />
<asp:TextBox ID="txtCliWeb" runat="server" />
<asp:Label ID="Label9" runat="server" />
<asp:TextBox ID="txtCliEmail" runat="server" />
<asp:Label ID="lblClientOther1" runat="server" />
<asp:TextBox ID="txtOther1" runat="server" />
<asp:Label ID="lblClientOther2" runat="server" />
<asp:TextBox ID="txtOther2" runat="server" />
<asp:Label ID="lblMemo" runat="server" />
<img id="memoTimeStamp" runat="server" />
<asp:TextBox ID="txtCliMemo" runat="server" />
<asp:LinkButton ID="FilterEmpVen" runat="server" />
<asp:Panel ID="ClientBilling" runat="server"></asp:Panel>
<asp:Label ID="Label13" runat="server" />
<asp:Label ID="Label20" runat="server" />
<asp:DropDownList ID="ddClientTerm" runat="server"></asp:DropDownList>
<asp:Label ID="Label19" runat="server" />
<asp:DropDownList ID="ddClientCurrency" runat="server"></asp:DropDownList>
<asp:Label ID="Label1" runat="server" />
<asp:Label ID="Label15" runat="server" />
<asp:DropDownList ID="cmbsFS" runat="server"></asp:DropDownList>
<asp:Label ID="Label47" runat="server" />
<asp:DropDownList ID="cmbFSExp" runat="server"></asp:DropDownList>
<asp:Label ID="Label43" runat="server" />
<asp:Label ID="lblClientMST" runat="server" />
<asp:TextBox ID="MainServiceTax" runat="server" />
<asp:Label ID="lblClientMET" runat="server" />
<asp:TextBox ID="MainExpenseTax" runat="server" />
<asp:CheckBox ID="chkTaxExempted" runat="server" />
<asp:CheckBox ID="ChckMstToExcludeSrvctax" runat="server" />
<asp:CheckBox ID="ChckMetToExcludeExpnstax" runat="server" />
<asp:Label ID="Label2" runat="server" />
<asp:CheckBox ID="chkEmailInvoice" runat="server" />
<asp:CheckBox ID="chkJointInvoice" runat="server" />
<asp:Label ID="Label57" runat="server" />
<asp:TextBox ID="txtMsgOnInvoice" runat="server" />
<asp:Panel ID="ClientDetails" runat="server"></asp:Panel>
<asp:Label ID="Label35" runat="server" />
<asp:Label ID="Label36" runat="server" />
<asp:DropDownList ID="ddClientSalute" runat="server"></asp:DropDownList>
<asp:Label ID="Label37" runat="server" />
<asp:TextBox ID="txtFName" runat="server" />
<asp:Label ID="Label38" runat="server" />
<asp:TextBox ID="txtMI" runat="server" />
<asp:Label ID="Label39" runat="server" />
<asp:TextBox ID="txtLastName" runat="server" />
<asp:Label ID="Label40" runat="server" />
<asp:TextBox ID="txtPhone" runat="server" />
<asp:Label ID="Label41" runat="server" />
<asp:TextBox ID="txtExt" runat="server" />
<asp:Label ID="Label42" runat="server" />
<asp:TextBox ID="txtFax" runat="server" />
<asp:Label ID="Label56" runat="server" />
<asp:TextBox ID="txtMobile" runat="server" />
<asp:Label ID="Label44" runat="server" />
<asp:Label ID="lblClientOther3" runat="server" />
<asp:TextBox ID="txtOther3" runat="server" />
<asp:Label ID="lblClientOther4" runat="server" />
<asp:TextBox ID="txtOther4" runat="server" />
<asp:Label ID="lblClientOther5" runat="server" />
<asp:TextBox ID="txtOther5" runat="server" />
<asp:LinkButton ID="lblAdditionalcontacts" runat="server" />
<asp:GridView ID="gridAdditionalContacts" runat="server"></asp:GridView>
<asp:Label ID="lblNoAdditionalContacts" runat="server" />
<asp:Panel ID="ClientAccounts" runat="server"></asp:Panel>
<asp:Panel ID="pnlClientDatefilters" runat="server"></asp:Panel>
<asp:Label ID="lblfilter" runat="server" />
<asp:DropDownList ID="ddDateRange" runat="server"></asp:DropDownList>
<asp:Label ID="lblFrom" runat="server" />
<asp:TextBox ID="txtDateFrom" runat="server" />
<asp:Label ID="lblTo" runat="server" />
<asp:TextBox ID="txtDateTo" runat="server" />
<asp:LinkButton ID="Linkbutton1" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:Panel ID="pnlCientAccountDetails" runat="server"></asp:Panel>
<asp:TextBox ID="lblTEHours" runat="server" />
<asp:Label ID="LabelCostth" runat="server" />
<asp:Label ID="Label63" runat="server" />
<asp:Label ID="Label64" runat="server" />
<asp:Label ID="Label12" runat="server" />
<asp:Label ID="Label65" runat="server" />
<asp:TextBox ID="lblNetLaborCost" runat="server" />
<asp:TextBox ID="lblNetLaborBillAmt" runat="server" />
<asp:TextBox ID="lblServicesBilled" runat="server" />
<asp:TextBox ID="lblServicesUnbilled" runat="server" />
<asp:Label ID="Label66" runat="server" />
<asp:TextBox ID="lblExtraLaborCost" runat="server" />
<asp:TextBox ID="lblExtraLaborAmt" runat="server" />
<asp:TextBox ID="lblExtraServicesBilled" runat="server" />
<asp:TextBox ID="lblExtraServicesUnbilled" runat="server" />
<asp:Label ID="Label67" runat="server" />
<asp:TextBox ID="lblTotLbrCostAmt" runat="server" />
<asp:TextBox ID="lblTotLbrBillAmt" runat="server" />
<asp:TextBox ID="lblTotalServicesBilled" runat="server" />
<asp:TextBox ID="lblTotalServicesUnbilled" runat="server" />
<asp:Label ID="Label74" runat="server" />
<asp:TextBox ID="lblExpCost" runat="server" />
<asp:TextBox ID="lblNonReimbExpCost" runat="server" />
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:Label ID="lblSelectedClient" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkViewjournal" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkUpdate" runat="server" />
<asp:LinkButton ID="lnkNew" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:LinkButton ID="lnkCancel" runat="server" />
<asp:LinkButton ID="lnkPrintClientDetailList" runat="server" />
<asp:LinkButton ID="lnkPrintClientList" runat="server" />
<asp:LinkButton ID="lnkPrintClientWorkInHand" runat="server" />
<asp:LinkButton ID="lnkPrintClientInvRegister" runat="server" />
<asp:LinkButton ID="lnkPrintClientGraphServices" runat="server" />
<asp:LinkButton ID="lnkPrintClientTranDetails" runat="server" />
<asp:LinkButton ID="lnkPrintClientRetainerStatus" runat="server" />
<asp:LinkButton ID="lnkPrintClientTESummary" runat="server" />
<asp:ImageButton ID="cmdContact" runat="server" />
<asp:LinkButton ID="LnkContact" runat="server" />
<asp:ImageButton ID="cmdTasks" runat="server" />
<asp:LinkButton ID="lnkTasks" runat="server" />
<asp:ImageButton ID="cmdViewTasks" runat="server" />
<asp:LinkButton ID="lnkViewTasks" runat="server" />
<asp:LinkButton ID="lnkClone" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chk_Status" runat="server" AutoPostBack="true" />
<asp:Panel ID="Panel1" runat="server"></asp:Panel>
<asp:Panel ID="btnGeneral" runat="server"></asp:Panel>
<asp:Panel ID="btnBilling" runat="server"></asp:Panel>
<asp:Panel ID="btnOther" runat="server"></asp:Panel>
<asp:Panel ID="btnAccount" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkClientHistory" runat="server" />
<asp:Panel ID="btnInvTemplates" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkPrevious" runat="server" />
<asp:LinkButton ID="lnkNext" runat="server" />
<asp:Panel ID="ClientGeneral" runat="server"></asp:Panel>
<asp:CheckBox ID="chkAutoAdd" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlAddNewProj" runat="server"></asp:Panel>
<asp:Label ID="Label14" runat="server" />
<asp:TextBox ID="txtcProjectID" runat="server" />
<asp:Image ID="ImgListCliProj" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:TextBox ID="txtProjCode" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:TextBox ID="txtProjPhase" runat="server" />
<asp:LinkButton ID="FilterProject" runat="server" />
<asp:Label ID="lblClient" runat="server" />
<asp:TextBox ID="txtCliID" runat="server" />
<asp:Label ID="lblClientCompany" runat="server" />
<asp:TextBox ID="txtCliCo" runat="server" />
<asp:Label ID="Label17" runat="server" />
<asp:TextBox ID="txtcClientManager" runat="server" />
<asp:Image ID="imgListCli" runat="server" />
<asp:Label ID="lblClientFedID" runat="server" />
<asp:TextBox ID="txtCliFedId" runat="server" />
<asp:Label ID="Label6" runat="server" />
<asp:TextBox ID="txtClientSince" runat="server" />
<asp:Label ID="Label16" runat="server" />
<asp:DropDownList ID="cmbClientStatus" runat="server"><asp:ListItem>Active</asp:ListItem><asp:ListItem>InActive</asp:ListItem></asp:DropDownList>
<asp:Label ID="Label94" runat="server" />
<asp:TextBox ID="txtClientDefaultGroup" runat="server" />
<asp:Image ID="imgLstDefaultGroup" runat="server" />
<asp:Label ID="Label59" runat="server" />
<asp:Label ID="lblStreet" runat="server" />
<asp:TextBox ID="txtCliSt" runat="server" />
<asp:Label ID="Label7" runat="server" />
<asp:TextBox ID="txtCliCountry" runat="server" />
<asp:Label ID="Label18" runat="server" />
<asp:TextBox ID="txtStreet2" runat="server" />
<asp:Label ID="Label4" runat="server" />
<asp:TextBox ID="txtCliCity" runat="server" />
<asp:Label ID="Label8" runat="server" />
<asp:TextBox ID="txtCliPhone" runat="server" />
<asp:Label ID="lblClientState" runat="server" />
<asp:TextBox ID="txtCliState" runat="server" />
</form>
</body>
</html>
