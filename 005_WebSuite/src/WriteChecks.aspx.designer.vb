Partial Public Class CreditCard
    Inherits BasePage

    '''<summary>
    '''imgPreviousChecks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgPreviousChecks As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''rdPurchase control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdPurchase As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''pnlCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlCheck As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblChkNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblChkNo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCheckNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCheckNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtPaymentDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPaymentDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblPayee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPayee As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtPayee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPayee As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''imgPayee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgPayee As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''lblCurrency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCurrency As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtAmount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAmount As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblMainMemo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMainMemo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtMainMemo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMainMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WriteChecks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents [WriteChecks] As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''divAccountsGridContainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divAccountsGridContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''gridAccountss control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gridAccountss As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''lnkAccountNew control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAccountNew As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''divItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divItems As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''gridItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gridItems As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''lnkItemNew control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkItemNew As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''divGridPaidBills control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divGridPaidBills As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''gridPaidBills control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gridPaidBills As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''pnlBottom2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlBottom2 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lnkHelpDisCredit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkHelpDisCredit As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkDOK control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkDOK As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkDClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkDClose As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblVendor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblVendor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblBillNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblBillNo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAmtDue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAmtDue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDDate As Global.System.Web.UI.WebControls.Label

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
    '''chkDeleteTEEntries control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDeleteTEEntries As Global.System.Web.UI.WebControls.CheckBox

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
    '''hdnAPARIDS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAPARIDS As Global.System.Web.UI.WebControls.HiddenField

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

    '''<summary>
    '''hdnPrevBankAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevBankAccount As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnPrevItemIt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevItemIt As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnPrevDiscountAmt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPrevDiscountAmt As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnAmountUpdated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAmountUpdated As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnIsAmountDueUpdated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIsAmountDueUpdated As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnIsDiscountAmountUpdated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIsDiscountAmountUpdated As Global.System.Web.UI.WebControls.HiddenField

End Class
