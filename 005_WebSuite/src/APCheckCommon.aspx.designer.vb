Option Strict On
Option Explicit On


Partial Public Class APWriteChecks
    Inherits BasePage
    
    '''<summary>
    '''lblDiscount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDiscount As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblOriginalAmt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOriginalAmt As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblAmtToPay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAmtToPay As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtDiscountAmt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDiscountAmt As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''ddDiscountAcct control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddDiscountAcct As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''spnVoidDailog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spnVoidDailog As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''PnlUnbilledTes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PnlUnbilledTes As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''LblMsgUnbilledTendEl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LblMsgUnbilledTendEl As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''BtnOkPnlMsgOnbilled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnOkPnlMsgOnbilled As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnCancelPnlMsgOnbilled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnCancelPnlMsgOnbilled As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnlfrmTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlfrmTE As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''Panel7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Panel7 As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''Label3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''Panel8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Panel8 As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''Label5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label5 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''chkBilledTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkBilledTE As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''chkUnbilledTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUnbilledTE As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''chkApprovedUnbilledTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkApprovedUnbilledTE As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''lnkHelpTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkHelpTE As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lnkOkTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkOkTE As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lnkRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lnkCloseTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkCloseTE As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''Label2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''ddRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddRows As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''HiddenFieldUnbilledTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HiddenFieldUnbilledTE As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''grdFrmTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdFrmTE As Global.System.Web.UI.WebControls.DataGrid
    
    '''<summary>
    '''PanelAlert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanelAlert As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''chk_DeleteTEndEXP_OnVendorBillDelelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chk_DeleteTEndEXP_OnVendorBillDelelete As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''lblAlertTextDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAlertTextDesc As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''cmdAlertOk control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdAlertOk As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''cmdAlertCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdAlertCancel As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnlCheckCredit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlCheckCredit As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblCCreditDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCCreditDescription As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lnkYesCCredit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkYesCCredit As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''lnkNoCCredit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkNoCCredit As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''rdAddNewClient control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdAddNewClient As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>
    '''rdAddNewVendor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdAddNewVendor As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>
    '''rdAddNewEmployee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdAddNewEmployee As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>
    '''lnkAddPayeeOK control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAddPayeeOK As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lnkAddPayeeCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAddPayeeCancel As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''hdnPayeeId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPayeeId As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnCheckId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnCheckId As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''currentDateString control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnMode As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAPTransID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAPTransID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPayeeType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPayeeType As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAccountMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAccountMode As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnItemMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnItemMode As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnItemType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnItemType As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAcctSelectedAPTransDetailID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAcctSelectedAPTransDetailID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPrevTransactionAmount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevTransactionAmount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPrevAccountAmt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevAccountAmt As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDeleteTEEntries control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDeleteTEEntries As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAmountPaidVB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAmountPaidVB As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPopupButtonName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPopupButtonName As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnVoidUnVoid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnVoidUnVoid As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDelAmount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDelAmount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnFromPayVb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnFromPayVb As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAddress As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnIsSystem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIsSystem As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAllowDiscountsCredits_PayVB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAllowDiscountsCredits_PayVB As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnVendorBillID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnVendorBillID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnIsPreviousCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIsPreviousCheck As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAPCompany control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAPCompany As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAPPayeeName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAPPayeeName As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnStreet1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnStreet1 As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnStreet2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnStreet2 As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnCity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnCity As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnState As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnZip control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnZip As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnCountry As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDiscountAmt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDiscountAmt As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDiscountAcct control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDiscountAcct As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDiscountVendorBillID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDiscountVendorBillID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPrevCheckNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevCheckNo As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDiscountTransactionDetailID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDiscountTransactionDetailID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnTabOrder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnTabOrder As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPrevAmount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevAmount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnAvailableAmountDue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAvailableAmountDue As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''txtDecPlaces control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDecPlaces As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnOldPrevChk control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnOldPrevChk As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnOpenDiscountDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnOpenDiscountDialog As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDiscountAPTransactionID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDiscountAPTransactionID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnApplyDiscount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnApplyDiscount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnNoOfRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnNoOfRows As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnVoidEntry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnVoidEntry As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnOpenVoidDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnOpenVoidDialog As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnPreviousCheckDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPreviousCheckDate As Global.System.Web.UI.WebControls.HiddenField
    
End Class
