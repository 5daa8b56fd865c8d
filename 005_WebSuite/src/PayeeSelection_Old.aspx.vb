#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Math
Imports System.Web.UI.HtmlControls
#End Region
Partial Public Class WriteCheckPage
    Inherits BasePage

#Region "Page Independent Variables"




































    '*** accounts tab

    '*** items tab

#Region "Discount popup dialog"
    Protected WithEvents lblDiscount As Label
    Protected WithEvents lblOriginalAmt As Label
    Protected WithEvents lblAmtToPay As Label


    Protected WithEvents txtDiscountAmt As TextBox


    Protected WithEvents ddDiscountAcct As DropDownList
#End Region
    ''' <summary>
    ''' A new page instance is built for every request. The adapters and datasets below therefore
    ''' start as Nothing on each postback and must be filled again in the request that uses them.
    ''' </summary>
    Dim da_TransactionDetails As OleDbDataAdapter

    Dim da_CheckDetails As OleDbDataAdapter

    Dim da_APItemTable As OleDbDataAdapter


    Dim ls_PreviousPayee As String
    Dim ls_PreviousBankAccount As String


    ''' <summary>
    ''' This table is Nothing until a new DataTable is assigned in the current request.
    ''' </summary>
    Dim dt_Discount As DataTable
    Dim da_DiscountAPTD As OleDbDataAdapter
    Dim da_DiscountAPTT As OleDbDataAdapter

    Protected WithEvents spnVoidDailog As HtmlGenericControl
    Protected WithEvents PnlUnbilledTes As Panel
    Protected WithEvents LblMsgUnbilledTendEl As Label
    Protected WithEvents BtnOkPnlMsgOnbilled As Button
    Protected WithEvents BtnCancelPnlMsgOnbilled As Button


    Protected WithEvents pnlfrmTE As Panel

    Protected WithEvents Panel7 As Panel
    Protected WithEvents Label3 As Label
    Protected WithEvents Panel8 As Panel
    ''' <summary>
    ''' This is an HtmlGenericControl rather than a Label, so its text is set through InnerText or
    ''' InnerHtml.
    ''' </summary>
    Protected WithEvents Label5 As HtmlControls.HtmlGenericControl
    Protected WithEvents chkBilledTE As CheckBox
    Protected WithEvents chkUnbilledTE As CheckBox
    Protected WithEvents chkApprovedUnbilledTE As CheckBox
    Protected WithEvents lnkHelpTE As LinkButton
    Protected WithEvents lnkOkTE As LinkButton
    Protected WithEvents lnkRefresh As LinkButton
    Protected WithEvents lnkCloseTE As LinkButton
    Protected WithEvents Label2 As Label
    Protected WithEvents ddRows As DropDownList
    Protected WithEvents HiddenFieldUnbilledTE As HiddenField
    ''' <summary>
    ''' This is a DataGrid, not a GridView. Its item events and column handling follow the DataGrid
    ''' API.
    ''' </summary>
    Protected WithEvents grdFrmTE As DataGrid
    Protected WithEvents PanelAlert As Panel
    Protected WithEvents chk_DeleteTEndEXP_OnVendorBillDelelete As CheckBox
    Protected WithEvents lblAlertTextDesc As Label
    Protected WithEvents cmdAlertOk As Button
    Protected WithEvents cmdAlertCancel As Button
    Protected WithEvents pnlCheckCredit As Panel
    Protected WithEvents lblCCreditDescription As Label
    Protected WithEvents lnkYesCCredit As Button
    Protected WithEvents lnkNoCCredit As Button
    Protected WithEvents rdAddNewClient As RadioButton
    Protected WithEvents rdAddNewVendor As RadioButton
    Protected WithEvents rdAddNewEmployee As RadioButton
    Protected WithEvents lnkAddPayeeOK As LinkButton
    Protected WithEvents lnkAddPayeeCancel As LinkButton

#End Region

    Protected WithEvents currentDateString As HiddenField


    Protected WithEvents hdnAmountPaidVB As HiddenField

    Protected WithEvents hdnPopupButtonName As HiddenField

    Protected WithEvents hdnAllowDiscountsCredits_PayVB As HiddenField

    Protected WithEvents hdnDiscountAmt As HiddenField
    Protected WithEvents hdnDiscountAcct As HiddenField
    Protected WithEvents hdnDiscountVendorBillID As HiddenField

    Protected WithEvents hdnPrevCheckNo As HiddenField
    Protected WithEvents hdnDiscountTransactionDetailID As HiddenField
    Protected WithEvents hdnPrevAmount As HiddenField
    Protected WithEvents hdnAvailableAmountDue As HiddenField
    ''' <summary>
    ''' This is a HiddenField, not a TextBox, so its content is read through Value rather than Text.
    ''' </summary>
    Protected WithEvents txtDecPlaces As HiddenField
    Protected WithEvents hdnOldPrevChk As HiddenField

    Protected WithEvents hdnOpenDiscountDialog As HiddenField

    Protected WithEvents hdnDiscountAPTransactionID As HiddenField

    Protected WithEvents hdnApplyDiscount As HiddenField

    Protected WithEvents hdnNoOfRows As HiddenField

    Protected WithEvents hdnVoidEntry As HiddenField
    Protected WithEvents hdnOpenVoidDialog As HiddenField

    Protected WithEvents hdnPrevBankAccount As HiddenField
    Protected WithEvents hdnPrevItemIt As HiddenField


    Protected WithEvents hdnPrevDiscountAmt As HiddenField

    Protected WithEvents hdnAmountUpdated As HiddenField

    Protected WithEvents hdnIsAmountDueUpdated As HiddenField

    Protected WithEvents hdnIsDiscountAmountUpdated As HiddenField

    Protected WithEvents hdnReImbursableAmount As HiddenField

    Protected WithEvents hdnOldPayeeId As HiddenField

    Protected WithEvents hdnIsProjecStartDate As HiddenField

    Protected WithEvents hdnCheckNo As HiddenField

    Protected WithEvents hdnCancel As HiddenField
    Protected WithEvents hdnCancel2 As HiddenField

    Protected WithEvents hdnRemGrid As HiddenField

    Protected WithEvents hdnRemTotal As HiddenField

    Protected WithEvents hdnAPARIDS As HiddenField

    Protected WithEvents hdnHeaderText As HiddenField


#Region "Page Dependent Variables"

    ''' <summary>
    ''' These flags are False on every new request until set during that request. Friend makes
    ''' fbAllowRead and fs_PayID readable by other types in the same assembly.
    ''' </summary>
    Friend fbAllowRead As Boolean
    Dim fbAllowAddNew As Boolean
    Dim fbAllowUpdate As Boolean
    Dim fbAllowDelete As Boolean
    Dim fbAllowDiscount As Boolean
    ''' <summary>
    ''' A DateTime field left unset holds DateTime.MinValue, not Nothing. Compare it against that
    ''' value rather than testing for Nothing.
    ''' </summary>
    Dim f_dtLastRefreshed As DateTime
    ''' <summary>
    ''' Decimal keeps currency amounts exact; a sum such as 0.1 + 0.2 gives 0.3, which Double would
    ''' not.
    ''' </summary>
    Dim fd_payamt As Decimal
    Dim f_dtLastRefreshedAccounts As DateTime

    Dim fi_transtype As Integer
    Dim fbIsVoid As Boolean
    ''' <summary>
    ''' Shared makes this one value for the whole application, not one per page. Every user and
    ''' every concurrent request reads and writes the same flag. It keeps its value across postbacks
    ''' and returns to False only when the application restarts.
    ''' </summary>
    Shared fp_toggle As Boolean
    ''' <summary>
    ''' This table is Nothing on each request until it is created.
    ''' </summary>
    Dim ldt_Discount As DataTable

    ''' <summary>
    ''' The list is Nothing until it is constructed, so calling Add or Contains first throws.
    ''' </summary>
    Dim fs_ExcludeArrayList As ArrayList

#End Region

End Class
