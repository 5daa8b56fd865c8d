' Declares the server controls and per-request data holders of a BasePage page for choosing bills,
' applying discounts and credits, and recording payments. The page's parts are hidden fields that
' carry IDs, amounts and flags across postbacks, filter and payment-option inputs, three grids,
' and the link buttons of a main panel and a discount/credit panel. Each control is declared
' WithEvents so Handles clauses can attach handlers to it. ASP.NET builds a new page object for
' every request, so the DataTable, adapter and flag fields below start fresh each time. Anything a
' later postback needs must travel through the hidden fields or other persisted state.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Web.UI
Imports System.Math
Imports System.Data
Imports WELLEZA.Timelock.Data

Partial Public Class PayVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Controls that post back must sit inside this server-side form.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' A HiddenField's Value is a String that goes to the browser and comes back unchanged unless
    ''' client script edits it. That makes these fields the channel for selections made in the
    ''' browser. Numeric IDs and amounts held here have to be parsed before use.
    ''' </summary>
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnVendorBillID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSelBillNoVBID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnVendorID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAPAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDiscountAmt As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDiscountAcct As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnApplyCredit As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAPTransactionID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAmountToUse As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnTabSelected As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsSystem As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsSystemPrevPay As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnModalTrue As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Despite its prefix this is a HiddenField, so its content is read and written through Value,
    ''' not Text.
    ''' </summary>
    Protected WithEvents txtDecPlaces As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnLaunchCreditDialog As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSelectedCreditAPTransIDs As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsTabDiscCredit As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCreditApplied As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPayAcctID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsCreditCardPayment As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFromPayment As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsCreditUsed As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintVendorBills As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEmpReimburseExp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintPaidVendorBils As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEmployeePaidExpenses As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewBill As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDiscount As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCredit As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rdDueOnBefore As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtDueOnBefore As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFromPayeeID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgListFromPayeeID As Global.System.Web.UI.WebControls.Image
    Protected WithEvents txtToPayeeID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgListToPayeeID As Global.System.Web.UI.WebControls.Image
    Protected WithEvents rdBillNo As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtBillNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgListBillNo As Global.System.Web.UI.WebControls.Image
    Protected WithEvents rdShowAllBills As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents ddPaymentMethod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rdPayMethodToBePrint As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdAssignChkNo As Global.System.Web.UI.WebControls.RadioButton
    ''' <summary>
    ''' An Image control raises no server click event, so any picker opened from imgPayAcct or the
    ''' other list images must be driven by client script.
    ''' </summary>
    Protected WithEvents txtPaymentAcct As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgPayAcct As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblEndingBal As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPaymentDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' These two grids are DataGrids, while gridCredit is a GridView. Their item types and event
    ''' arguments differ (DataGridItem versus GridViewRow), so handler code cannot be shared between
    ''' them as is.
    ''' </summary>
    Protected WithEvents gridPayBills As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents gridPreviousPayments As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnlBottom2 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelpDisCredit As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkOK As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClose As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblVendor As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblBillNo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAmtDue As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDiscount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblOriginalAmt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAmtToPay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDiscountAmt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddDiscountAcct As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents gridCredit As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lnkDeleteYes As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteNo As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' This table starts as Nothing and must be assigned before any member is touched.
    ''' </summary>
    Dim ldt_Discount As DataTable
    ''' <summary>
    ''' This table is created empty, with no columns, each time the page object is constructed. It
    ''' is never Nothing, but it holds nothing until columns and rows are added in this request.
    ''' </summary>
    Dim f_dtExplog As New DataTable
    ''' <summary>
    ''' This field starts as an empty string rather than Nothing, so string calls on it do not need
    ''' a null guard.
    ''' </summary>
    Dim fs_ELID As String = ""

    ''' <summary>
    ''' Friend makes these fields reachable from other code in the same assembly, not only from this
    ''' page. fPaidVBString starts as Nothing, while fdt_PaidVB starts as an empty table.
    ''' </summary>
    Friend fPaidVBString As String
    Friend fdt_PaidVB As DataTable = New DataTable
    Friend dt_Credits As DataTable

    ''' <summary>
    ''' The adapter and dt_billcredit start as Nothing, while dt_VendorCredit exists from
    ''' construction but has no columns or rows.
    ''' </summary>
    Dim da_VedorCredit As OleDbDataAdapter
    Dim dt_VendorCredit As New DataTable
    Dim dt_billcredit As DataTable

    ''' <summary>
    ''' This flag defaults to False and is reset on every request, because the page object is
    ''' rebuilt.
    ''' </summary>
    Dim fb_toggle As Boolean

    ''' <summary>
    ''' The body is empty. BasePage's constructor runs first, then the field initializers above
    ''' create the two empty tables and the empty string.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
