<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Project_ProjectEdit" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
<asp:Label ID="lblSelectedProject" runat="server" />
<asp:LinkButton ID="lnkHelp" runat="server" />
<asp:LinkButton ID="lnkPrint" runat="server" />
<asp:LinkButton ID="lnkViewjournal" runat="server" />
<asp:LinkButton ID="lnkSave" runat="server" />
<asp:LinkButton ID="lnkNew" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<asp:LinkButton ID="lnkPrevious" runat="server" />
<asp:LinkButton ID="lnkNext" runat="server" />
<asp:LinkButton ID="lnkPrintProjectDetailList" runat="server" />
<asp:LinkButton ID="lnkPrintProjectAcctTranDetails" runat="server" />
<asp:LinkButton ID="lnkPrintProjectTEAcct" runat="server" />
<asp:LinkButton ID="lnkPrintProjectExpenseByExp" runat="server" />
<asp:LinkButton ID="lnkPrintProjectGrps" runat="server" />
<asp:LinkButton ID="lnkPrintProjectMgrBillngAnalys" runat="server" />
<asp:LinkButton ID="lnkPrintProjectTE" runat="server" />
<asp:LinkButton ID="lnkPrintProjectTimeRecords" runat="server" />
<asp:LinkButton ID="lnkPrintProjectDueDate" runat="server" />
<asp:LinkButton ID="lnkClone" runat="server" />
<asp:LinkButton ID="lnkAttachFiles" runat="server" />
<asp:LinkButton ID="lnkTasks" runat="server" />
<asp:LinkButton ID="lnkViewTasks" runat="server" />
<asp:CheckBox ID="chkFilters" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlTab" runat="server"></asp:Panel>
<asp:Panel ID="btnGeneral" runat="server"></asp:Panel>
<asp:Panel ID="btnBilling" runat="server"></asp:Panel>
<asp:Panel ID="btnOptions" runat="server"></asp:Panel>
<asp:Panel ID="btnDefaults" runat="server"></asp:Panel>
<asp:Panel ID="btnTemplates" runat="server"></asp:Panel>
<asp:Panel ID="btnAccount" runat="server"></asp:Panel>
<asp:LinkButton ID="lnkAssign" runat="server" />
<asp:LinkButton ID="lnkProjHistory" runat="server" />
<asp:Panel ID="pnlGeneralTab" runat="server"></asp:Panel>
<asp:Label ID="Label4" runat="server" />
<asp:Label ID="lblProjSettelement" runat="server" />
<asp:TextBox ID="txtMangr" runat="server" AutoPostBack="true" />
<asp:Image ID="imgList" runat="server" />
<asp:TextBox ID="txtClientAjax" runat="server" AutoPostBack="true" />
<asp:Image ID="imgLstClient" runat="server" />
<asp:LinkButton ID="listlinkMgr" runat="server" />
<asp:LinkButton ID="lnklistClient" runat="server" />
<asp:TextBox ID="txtStreet2" runat="server" />
<asp:Label ID="lblStreet2" runat="server" />
<asp:Label ID="lblProject" runat="server" />
<asp:Label ID="lblProjCode" runat="server" />
<asp:TextBox ID="txtCode" runat="server" />
<asp:Label ID="lblProjPhase" runat="server" />
<asp:TextBox ID="txtPhase" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:Label ID="lblProjState" runat="server" />
<asp:Label ID="Label6" runat="server" />
<asp:Label ID="lblProjZip" runat="server" />
<asp:Label ID="Label11" runat="server" />
<asp:Label ID="Label12" runat="server" />
<asp:Label ID="Label14" runat="server" />
<asp:Label ID="lblEstimate" runat="server" />
<asp:DropDownList ID="cmbContractType" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:ImageButton ID="imgBillingSchedule" runat="server" />
<asp:Label ID="Label16" runat="server" />
<asp:Label ID="Label17" runat="server" />
<asp:Label ID="Label18" runat="server" />
<asp:DropDownList ID="cmbStatus" runat="server" AutoPostBack="true"></asp:DropDownList>
<asp:TextBox ID="txtContractAmt" runat="server" />
<asp:TextBox ID="txtContAmtHide" runat="server" />
<asp:Label ID="lblFixedFee" runat="server" />
<asp:Label ID="lblPercent" runat="server" />
<asp:TextBox ID="txtFixedFee" runat="server" />
<asp:TextBox ID="txtFixedFeePercentage" runat="server" />
<asp:TextBox ID="lblID" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:TextBox ID="txtCountry" runat="server" />
<asp:TextBox ID="txtCity" runat="server" />
<asp:TextBox ID="txtZip" runat="server" />
<asp:TextBox ID="txtPONumber" runat="server" />
<asp:Label ID="Label20" runat="server" />
<asp:TextBox ID="txtMemo" runat="server" />
<asp:Label ID="lblProjDueDate" runat="server" />
<asp:TextBox ID="txtProjDueDate" runat="server" />
<asp:Label ID="Label76" runat="server" />
<asp:Label ID="lblProjMST" runat="server" />
<asp:TextBox ID="MainServiceTax" runat="server" />
<asp:Label ID="Label87" runat="server" />
<asp:Label ID="Label85" runat="server" />
<asp:TextBox ID="txtInterestMonthly" runat="server" />
<asp:Label ID="Label86" runat="server" />
<asp:Label ID="Label83" runat="server" />
<asp:TextBox ID="txtInterestDays" runat="server" />
<asp:Label ID="Label84" runat="server" />
<asp:Label ID="Label82" runat="server" />
<asp:Label ID="Label81" runat="server" />
<asp:Label ID="Label88" runat="server" />
<asp:Panel ID="PanelCustomContainer2" runat="server"></asp:Panel>
<asp:Label ID="lblProjOther7" runat="server" />
<asp:Label ID="lblProjOther6" runat="server" />
<asp:Label ID="lblProjOther5" runat="server" />
<asp:TextBox ID="txtOther5" runat="server" />
<asp:TextBox ID="txtOther6" runat="server" />
<asp:TextBox ID="txtOther7" runat="server" />
<asp:Panel ID="pnlGrouping" runat="server"></asp:Panel>
<asp:Label ID="Label125" runat="server" />
<asp:TextBox ID="txtDefaultGroup" runat="server" />
<asp:Image ID="lstGpID" runat="server" />
<asp:Label ID="Label126" runat="server" />
<asp:Label ID="Label124" runat="server" />
<img id="imgGroups" runat="server" />
<asp:Panel ID="PnlProjectGroups" runat="server"></asp:Panel>
<asp:TextBox ID="txtProjGrp" runat="server" AutoPostBack="true" />
<asp:CheckBoxList ID="lstGroups" runat="server"></asp:CheckBoxList>
<asp:Panel ID="pnlDefaults" runat="server"></asp:Panel>
<asp:DropDownList ID="ddAccountsReceivable" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddIncomeAccount" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddExpenseAccount" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddRetLiabilityAcct" runat="server"></asp:DropDownList>
<asp:DropDownList ID="ddClassList" runat="server"></asp:DropDownList>
<asp:TextBox ID="txtInactiveClass" runat="server" />
<asp:Panel ID="pnlTemplates" runat="server"></asp:Panel>
<asp:CheckBox ID="ddInvType" runat="server" />
<asp:CheckBox ID="ddJointType" runat="server" />
<asp:CheckBox ID="ddStatType" runat="server" />
<asp:CheckBox ID="ddMIType" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:Label ID="Label22" runat="server" />
<asp:Label ID="Label26" runat="server" />
<asp:Label ID="Label27" runat="server" />
<asp:Label ID="Label28" runat="server" />
<asp:Label ID="Label29" runat="server" />
<asp:Label ID="Label32" runat="server" />
<asp:Label ID="Label33" runat="server" />
<asp:Label ID="Label34" runat="server" />
<asp:TextBox ID="txtInvFile" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtJointFile" runat="server" />
<asp:TextBox ID="txtStatFile" runat="server" />
<asp:TextBox ID="txtMIFile" runat="server" />
<asp:Image ID="cmdBrowseInv" runat="server" />
<asp:Image ID="cmdBrowseJoint" runat="server" />
<asp:Image ID="cmdBrowseStat" runat="server" />
<asp:Image ID="cmdBrowseMI" runat="server" />
<asp:Panel ID="pnlRules" runat="server"></asp:Panel>
<asp:CheckBox ID="chkSkipELEval" runat="server" />
<asp:CheckBox ID="chkSkipTEEval" runat="server" />
<asp:CheckBox ID="chkStopatLimit" runat="server" />
<asp:CheckBox ID="chkCtrlHrs" runat="server" />
<asp:CheckBox ID="chkCtrlUnits" runat="server" />
<asp:CheckBox ID="chkUnPostTEEL" runat="server" />
<asp:CheckBox ID="chkTElnkInv" runat="server" />
<asp:CheckBox ID="chkACRateSwitch" runat="server" />
<asp:CheckBox ID="chkUse_ACfromBudgetOnly" runat="server" />
<asp:CheckBox ID="chkUse_ECfromBudgetOnly" runat="server" />
<asp:CheckBox ID="chkUseEmpfromBudg" runat="server" />
<asp:CheckBox ID="chkMSTExcServiceTax" runat="server" />
<asp:CheckBox ID="chkUnPostEL" runat="server" />
<asp:CheckBox ID="chkELlnkInv" runat="server" />
<asp:CheckBox ID="chkautoappEL" runat="server" />
<asp:CheckBox ID="chkautoappTE" runat="server" />
<asp:CheckBox ID="chkShowGSTOnInvoices" runat="server" />
<asp:CheckBox ID="chkMETExcExpenseTax" runat="server" />
<asp:CheckBox ID="chkProjectMemo" runat="server" />
<asp:CheckBox ID="chkTEMemoRequired" runat="server" />
<asp:CheckBox ID="chkELMemoRequired" runat="server" />
<asp:CheckBox ID="chkAlwaysShowBR" runat="server" />
<asp:CheckBox ID="chkTaxExempted" runat="server" />
<asp:CheckBox ID="chkExpensePartOfContract" runat="server" />
<asp:CheckBox ID="ChkShowAccountSummaryOnInvoices" runat="server" />
<asp:CheckBox ID="ChkPCOff" runat="server" />
<asp:Panel ID="pnlHistory" runat="server"></asp:Panel>
<iframe id="ifProjectHistory" runat="server"></iframe>
<asp:HiddenField ID="hdnParentOnly" runat="server" />
<asp:HiddenField ID="hdnGetClientSFSnEFSConfirm" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="hiddenProPercentComp" runat="server" />
<asp:HiddenField ID="txtBufferState" runat="server" />
<asp:HiddenField ID="hdnPrevClient" runat="server" />
<asp:TextBox ID="HiddenField1" runat="server" />
<asp:TextBox ID="txtpnl" runat="server" />
<asp:TextBox ID="txtTemp" runat="server" />
<asp:LinkButton ID="lnkRetainerInvoice1" runat="server" />
<asp:LinkButton ID="lnkRetainerInvoice2" runat="server" />
<asp:Label ID="Label21" runat="server" />
<asp:TextBox ID="txtStartDay" runat="server" />
<asp:Label ID="Label23" runat="server" />
<asp:Label ID="lblCustomHR" runat="server" />
<asp:Label ID="Label8" runat="server" />
<asp:ImageButton ID="cmdAddNewClient" runat="server" />
<asp:Label ID="Label30" runat="server" />
<asp:Label ID="Label31" runat="server" />
<asp:TextBox ID="txtExpAmt" runat="server" />
<asp:TextBox ID="txtExpAmtHidden" runat="server" />
<asp:TextBox ID="txtLaborAmt" runat="server" />
<asp:TextBox ID="txtLaborAmtHidden" runat="server" />
<asp:TextBox ID="txtState" runat="server" />
<img id="memoTimeStamp" runat="server" />
<asp:TextBox ID="txtStreet" runat="server" />
<asp:TextBox ID="txtProjPercentComplete" runat="server" />
<asp:TextBox ID="txtProjectSettelementAmt" runat="server" />
<asp:CheckBox ID="ChkSameasClient" runat="server" />
<asp:LinkButton ID="lnkClientFilters" runat="server" />
<asp:LinkButton ID="lnkEmpProjFilters" runat="server" />
<asp:Button ID="btnCreatePhase" runat="server" />
<asp:Panel ID="PanelCustomContainer" runat="server"></asp:Panel>
<asp:Label ID="lblProjOther1" runat="server" />
<asp:Label ID="lblProjOther2" runat="server" />
<asp:Label ID="lblProjOther3" runat="server" />
<asp:Label ID="lblProjOther4" runat="server" />
<asp:TextBox ID="txtOther1" runat="server" />
<asp:TextBox ID="txtOther2" runat="server" />
<asp:TextBox ID="txtOther3" runat="server" />
<asp:TextBox ID="txtOther4" runat="server" />
<asp:Panel ID="pnlBillingTab" runat="server"></asp:Panel>
<asp:Label ID="Label35" runat="server" />
<asp:Label ID="Label38" runat="server" />
<asp:Label ID="Label39" runat="server" />
<asp:TextBox ID="mskRecurring" runat="server" />
<asp:Label ID="Label94" runat="server" />
<asp:Label ID="Label96" runat="server" />
<asp:TextBox ID="txtRetainage" runat="server" />
<asp:Label ID="Label95" runat="server" />
<asp:TextBox ID="txtRetainageMaxAmt" runat="server" />
<asp:Label ID="lblMinRetainer" runat="server" />
<asp:TextBox ID="txtMinRetainer" runat="server" />
<asp:DropDownList ID="cmbFreq" runat="server"></asp:DropDownList>
<asp:Label ID="Label45" runat="server" />
<asp:TextBox ID="mskRetainerAmt" runat="server" />
<asp:ImageButton ID="cmdRetainerPrint" runat="server" />
<asp:Label ID="Label36" runat="server" />
<asp:HyperLink ID="lnkSFS" runat="server" />
<asp:HyperLink ID="lnkEFS" runat="server" />
<asp:DropDownList ID="cmbFS2" runat="server"></asp:DropDownList>
<asp:ImageButton ID="cmdAddNewSFS" runat="server" />
<asp:DropDownList ID="cmbFSExp2" runat="server"></asp:DropDownList>
<asp:ImageButton ID="cmdAddNewEFS" runat="server" />
<asp:HyperLink ID="lnkEstimate" runat="server" />
<asp:DropDownList ID="ddlEstimate" runat="server"></asp:DropDownList>
<asp:ImageButton ID="cmdAddNewEstimate" runat="server" />
<asp:HyperLink ID="lnkViewCumulativeEstimate" runat="server" />
<asp:HyperLink ID="lnkBudget" runat="server" />
<asp:DropDownList ID="cmbBudget" runat="server"></asp:DropDownList>
<asp:ImageButton ID="cmdAddNewBudget" runat="server" />
<asp:HyperLink ID="lnkViewCumulativeBudget" runat="server" />
<asp:Label ID="Label9" runat="server" />
<asp:Label ID="Label25" runat="server" />
<asp:DropDownList ID="ddProjectTerm" runat="server"></asp:DropDownList>
<asp:Label ID="Label24" runat="server" />
<asp:DropDownList ID="ddProjectCurrency" runat="server"></asp:DropDownList>
<asp:Label ID="lblTrigType" runat="server" />
<asp:Label ID="Label46" runat="server" />
<asp:DropDownList ID="cmbDFS2" runat="server"></asp:DropDownList>
<asp:Label ID="lblTriggerType" runat="server" />
<asp:Label ID="lblTriggerValue" runat="server" />
<asp:DropDownList ID="ddlTriggerType" runat="server"></asp:DropDownList>
<asp:TextBox ID="txtTriggerValue" runat="server" />
<asp:Label ID="Label37" runat="server" />
<asp:Label ID="Label43" runat="server" />
<asp:TextBox ID="txtProfileCode" runat="server" />
<asp:Label ID="Label44" runat="server" />
<asp:DropDownList ID="cmbContact2" runat="server"></asp:DropDownList>
<asp:ImageButton ID="imgClientContact" runat="server" />
<asp:CheckBox ID="SendInvoiceToContacts" runat="server" />
<asp:Label ID="Label90" runat="server" />
<asp:CheckBox ID="chkCustInvoiceNo" runat="server" />
<asp:CheckBox ID="chkJoint_Invoice" runat="server" />
<asp:CheckBox ID="chkEmail_Invoice" runat="server" />
<asp:Label ID="Label91" runat="server" />
<asp:TextBox ID="txtLastInvNo" runat="server" />
<asp:Label ID="Label92" runat="server" />
<asp:Label ID="Label93" runat="server" />
<asp:TextBox ID="txtLastInvNoSuffix" runat="server" />
<asp:TextBox ID="txtLastInvNoPrefix" runat="server" />
<asp:LinkButton ID="lnkMemorize" runat="server" />
<asp:HiddenField ID="hiddenProjPhase" runat="server" />
<asp:HiddenField ID="hdnIsContactChange" runat="server" />
<asp:HiddenField ID="hdnMainProjAddress" runat="server" />
<asp:DropDownList ID="ddHddAddLst" runat="server"></asp:DropDownList>
<asp:Image ID="imgMemorize" runat="server" />
<asp:Panel ID="pnlAccountTab" runat="server"></asp:Panel>
<asp:Panel ID="pnlDatefilters" runat="server"></asp:Panel>
<asp:Label ID="lblfilter" runat="server" />
<asp:DropDownList ID="ddDateRange" runat="server"></asp:DropDownList>
<asp:Label ID="lblFrom" runat="server" />
<asp:TextBox ID="txtFromDate" runat="server" />
<asp:Label ID="lblTo" runat="server" />
<asp:TextBox ID="txtToDate" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:LinkButton ID="lnkPrintAccount" runat="server" />
<asp:Panel ID="pnlAccountDetails" runat="server"></asp:Panel>
<asp:Label ID="Label47" runat="server" />
<asp:TextBox ID="lblTotAmtBilled" runat="server" />
<asp:Label ID="Label48" runat="server" />
<asp:TextBox ID="lblGrossBilled" runat="server" />
<asp:Label ID="Label49" runat="server" />
<asp:Label ID="Label50" runat="server" />
<asp:TextBox ID="lblEarnedValue" runat="server" />
<asp:Label ID="Label52" runat="server" />
<asp:TextBox ID="lblEarnedValuePercent" runat="server" />
<asp:TextBox ID="lblExtraServicesBilled" runat="server" />
<asp:TextBox ID="lblTotalUnBilled" runat="server" />
<asp:TextBox ID="lblTotalExpUnBilled" runat="server" />
<asp:TextBox ID="lblExtraExpUnBilled" runat="server" />
<asp:TextBox ID="lblExpUnBilled" runat="server" />
<asp:TextBox ID="lblTotalServicesUnBilled" runat="server" />
<asp:TextBox ID="lblExtraServicesUnBilled" runat="server" />
<asp:TextBox ID="lblServicesUnBilled" runat="server" />
<asp:TextBox ID="lblServiceAmtBilledToDt" runat="server" />
<asp:Label ID="Label53" runat="server" />
<asp:Label ID="Label54" runat="server" />
<asp:Label ID="Label55" runat="server" />
<asp:Label ID="Label56" runat="server" />
<asp:Label ID="Label57" runat="server" />
<asp:Label ID="Label58" runat="server" />
<asp:Label ID="Label59" runat="server" />
<asp:Label ID="Label60" runat="server" />
<asp:TextBox ID="lblNetLaborCost" runat="server" />
<asp:TextBox ID="lblExtraLaborCost" runat="server" />
<asp:TextBox ID="lblTotLbrCostAmt" runat="server" />
<asp:TextBox ID="lblNonReimbExpCost" runat="server" />
<asp:TextBox ID="lblReimbExpCost" runat="server" />
<asp:TextBox ID="lblTotExpCostAmt" runat="server" />
<asp:TextBox ID="lblTotalCost" runat="server" />
<asp:Label ID="Label61" runat="server" />
<asp:Label ID="Label62" runat="server" />
<asp:Label ID="Label63" runat="server" />
<asp:Label ID="Label64" runat="server" />
<asp:Label ID="Label65" runat="server" />
<asp:Label ID="Label66" runat="server" />
<asp:Label ID="Label123" runat="server" />
<asp:Label ID="Label68" runat="server" />
<asp:Label ID="Label69" runat="server" />
<asp:Label ID="Label70" runat="server" />
<asp:Label ID="Label71" runat="server" />
<asp:Label ID="Label72" runat="server" />
<asp:Label ID="Label73" runat="server" />
<asp:TextBox ID="LblTotalAHours" runat="server" />
<asp:TextBox ID="LblTotalBHours" runat="server" />
<asp:TextBox ID="lblRetUsed" runat="server" />
<asp:TextBox ID="lblNetLaborBillAmt" runat="server" />
<asp:TextBox ID="lblExtraLaborAmt" runat="server" />
<asp:TextBox ID="lblExpBilled" runat="server" />
<asp:TextBox ID="lblExtraExpBillable" runat="server" />
<asp:TextBox ID="lblTotalServicesBilled" runat="server" />
<asp:TextBox ID="lblTotLbrBillAmt" runat="server" />
<asp:TextBox ID="lblProjRetainerAvl" runat="server" />
<asp:TextBox ID="lblTotalBillable" runat="server" />
<asp:TextBox ID="lblTotalExpBillable" runat="server" />
<asp:TextBox ID="lblTotExpBillAmt" runat="server" />
<asp:TextBox ID="lblTotAmtBillable" runat="server" />
<asp:TextBox ID="lblExtraExpBIlled" runat="server" />
<asp:TextBox ID="lblExpenseAmtBilledToDt" runat="server" />
<asp:TextBox ID="lblRetainerPaid" runat="server" />
<asp:TextBox ID="lblTotAmtPaid" runat="server" />
<asp:TextBox ID="lblTotalAmtOwed" runat="server" />
<asp:Label ID="Label74" runat="server" />
<asp:TextBox ID="lblCliRetainerAvl" runat="server" />
<asp:CheckBox ID="chkCumulativeData" runat="server" AutoPostBack="true" />
<asp:TextBox ID="lblBillAmt" runat="server" />
<asp:Label ID="lblHeaderBilled" runat="server" />
<asp:Label ID="Label122" runat="server" />
<asp:Label ID="Label121" runat="server" />
<asp:Label ID="Label120" runat="server" />
<asp:Label ID="lblTotalSpent" runat="server" />
<asp:TextBox ID="txtTotalSpent" runat="server" />
<asp:Label ID="l2" runat="server" />
<asp:Label ID="l1" runat="server" />
<asp:Label ID="l0" runat="server" />
<asp:Panel ID="pnlOptionTab" runat="server"></asp:Panel>
<asp:Label ID="Label77" runat="server" />
<asp:TextBox ID="txtPhasePercent" runat="server" />
<asp:Label ID="Label78" runat="server" />
<asp:TextBox ID="txtPhaseDescription" runat="server" />
<asp:Label ID="Label89" runat="server" />
<asp:TextBox ID="txtProjPhase" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="lstProject" runat="server" />
<asp:Label ID="Label15" runat="server" />
<asp:CheckBox ID="chkProjectIsPhase" runat="server" />
<asp:TextBox ID="txtMenoOnInvoice" runat="server" />
<asp:Label ID="lblRules" runat="server" />
<asp:Panel ID="pnlSubOptions" runat="server"></asp:Panel>
<asp:Label ID="lblProjMET" runat="server" />
<asp:TextBox ID="MainExpenseTax" runat="server" />
<asp:LinkButton ID="lnkRetainerInvoice3" runat="server" />
<asp:HiddenField ID="hiddenconfirmRetainerInvoice" runat="server" />
<asp:TextBox ID="txtRulesPanelFlag" runat="server" />
<asp:HiddenField ID="hdnOldClient" runat="server" />
<asp:HiddenField ID="hdnSetFocus" runat="server" Value="1" />
<asp:HiddenField ID="hdnPrjPhasesStatusChange" runat="server" />
<asp:HiddenField ID="hdnContractAmountChanged" runat="server" />
<asp:HiddenField ID="hdnPrjPhasesCustomInvoicenoChange" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnPrevContractAmtValue" runat="server" />
<asp:HiddenField ID="hdnContAmtChangeForPhases" runat="server" />
<asp:HiddenField ID="hdnContractAmountPhaseChanged" runat="server" />
<asp:HiddenField ID="ContractAmountValue" runat="server" />
<asp:HiddenField ID="currentDateCulture" runat="server" />
<asp:HiddenField ID="hdnContractTypeChanged" runat="server" />
<asp:HiddenField ID="hdnPrevContractType" runat="server" />
<asp:HiddenField ID="hdnProjectStatusChanged" runat="server" />
<asp:HiddenField ID="hdnPrevProjectStatus" runat="server" />
<asp:HiddenField ID="hdnUpdatePhases" runat="server" />
<asp:HiddenField ID="hdnProjectChangeTrackFields" runat="server" />
<asp:HiddenField ID="hdnProjectChangeTrackPrevValues" runat="server" />
<asp:HiddenField ID="hdnCurrentTab" runat="server" />
<asp:HiddenField ID="hdnIsPhasedProject" runat="server" />
<asp:HiddenField ID="hdnInvoiceChange" runat="server" />
<asp:HiddenField ID="hdnPrevInvTempVal" runat="server" />
<asp:HiddenField ID="hdnOldProjectStatus" runat="server" />
<asp:HiddenField ID="blnProjectOther1" runat="server" />
<asp:HiddenField ID="ls_ProjectOther1" runat="server" />
<asp:HiddenField ID="blnProjectOther2" runat="server" />
<asp:HiddenField ID="ls_ProjectOther2" runat="server" />
<asp:HiddenField ID="blnProjectOther3" runat="server" />
<asp:HiddenField ID="ls_ProjectOther3" runat="server" />
<asp:HiddenField ID="blnProjectOther4" runat="server" />
<asp:HiddenField ID="ls_ProjectOther4" runat="server" />
<asp:HiddenField ID="blnProjectOther5" runat="server" />
<asp:HiddenField ID="ls_ProjectOther5" runat="server" />
<asp:HiddenField ID="blnProjectOther6" runat="server" />
<asp:HiddenField ID="ls_ProjectOther6" runat="server" />
<asp:HiddenField ID="blnProjectOther7" runat="server" />
<asp:HiddenField ID="ls_ProjectOther7" runat="server" />
<asp:HiddenField ID="strCustomFieldMatchedProjects" runat="server" />
<asp:HiddenField ID="blnUpdatePhases" runat="server" />
<asp:HiddenField ID="blnPhaseCustomFieldMatch" runat="server" />
<div id="popDiv" runat="server"></div>
<asp:Panel ID="pnlUpdateCustomFields" runat="server"></asp:Panel>
<asp:Label ID="LblMsgUnbilledTendEl" runat="server" />
<asp:Button ID="BtnOkPnlUpdateCustomFields" runat="server" />
<asp:Button ID="BtnCancelUpdateCustomFields" runat="server" />
<asp:HiddenField ID="HiddenField2" runat="server" />
<asp:HiddenField ID="hdnTrackChangesInAccounting" runat="server" />
<asp:HiddenField ID="hdnOldMangerID" runat="server" />
<asp:HiddenField ID="hdnChangePhasesManager" runat="server" />
<asp:HiddenField ID="hdnOldClassID" runat="server" />
<asp:HiddenField ID="hdnChangeClass" runat="server" />
</form>
</body>
</html>
