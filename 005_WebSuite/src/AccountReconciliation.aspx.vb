' Holds the per-request state and the server control references for the account reconciliation
' page, which derives from BasePage. The private fields keep reconciliation figures, flags and
' data-access objects. Each starts at its type default or at the initialiser shown. The Protected
' WithEvents fields give code access to the page's labels, text boxes, grids, panels, buttons and
' hidden fields, and let handlers bind to their events. The constructor does no work, so nothing
' here is prepared before the page's own lifecycle events run.
Imports BQClass = BQData._GlobalFunctionality
Imports BQData
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Partial Public Class AccountReconciliation
	Inherits BasePage

	''' <summary>
	''' Class-level Dim fields are Private. ASP.NET creates a new page instance for every request,
	''' so these values start again from their defaults (0, False, Nothing) on each postback unless
	''' something restores them from the posted form or other storage.
	''' </summary>
	Dim fCurrentReconNumber As Integer
	''' <summary>
	''' Both grid text strings are Nothing, not empty, until assigned, so calling a member such as
	''' Length on them before assignment throws a NullReferenceException.
	''' </summary>
	Dim fsGridCreditText As String
	Dim fsGridDebitText As String
	''' <summary>
	''' The reconciliation account ID is kept as a String, while the reconciliation itself is
	''' identified by the Guid field below, so the two are compared or converted differently.
	''' </summary>
	Dim fsCurrentReconAccountID As String
	Dim fbIsDebitAccount As Boolean
	Dim fReconSaved As Boolean
	Dim fbIsDraftRecon As Boolean
	Dim fReconID As Guid
	''' <summary>
	''' Both adapters and the data set start as Nothing and must be created before use. As fields,
	''' the same objects can be reached from more than one method within a single request.
	''' </summary>
	Dim daCreditRenconcile As OleDb.OleDbDataAdapter = Nothing
	Dim daDebitRenconcile As OleDb.OleDbDataAdapter = Nothing
	Dim dsAP As DataSet = Nothing

    ''' <summary>
    ''' This is typed Object rather than String, so it can hold whatever value is later assigned to
    ''' it. The empty-string initialiser means it is not Nothing at the start of a request.
    ''' </summary>
    Dim fsReconciliationStatus As Object = ""
    ''' <summary>
    ''' There is no initialiser, so this stays Nothing until code creates or assigns it.
    ''' </summary>
    Dim obj_GetDataTable As AJAXEngine.GetDataTables

    ''' <summary>
    ''' Protected WithEvents lets these fields appear in Handles clauses. ASP.NET assigns each field
    ''' the control whose ID matches its name, so renaming a field without renaming the markup ID
    ''' leaves it Nothing.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUndoLast As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Unlike the LinkButtons around it, this is an HtmlAnchor, so its server-side event is
    ''' ServerClick rather than Click.
    ''' </summary>
    Protected WithEvents lnkReconcile As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents lnkNext As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkBack As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintReconcile1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintReconcile2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReconcileNow As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReconcileLater As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlSpecifyAccounts As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents fsChooseAccount As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlReconciliationAccount As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblReconciliationAccount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReconciliationAccount As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' This is declared as an Image, not a list control, and so are the other lst fields further
    ''' down.
    ''' </summary>
    Protected WithEvents lstReconciliationAccount As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lbLastReconcilationDisplay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbLastReconcilationValue As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fsStatementDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlStatementDetails As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStatementDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblBeginningBalanceDisplay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblBeginningBalanceValue As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblEndingBalanceDisplay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtEndingBalance As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents fsServiceChargeInterestEarned As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlServiceChargeInterestEarned As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblServiceCharge As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtServiceCharge As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblServiceChargeDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtServiceChargeDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblServiceChargeAccount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtServiceChargeAccount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lstServiceChargeAccount As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblInterestEarned As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInterestEarned As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblInterestEarnedDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInterestEarnedDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblInterestEarnedAccount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInterestEarnedAccount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lstInterestEarnedAccount As Global.System.Web.UI.WebControls.Image
    Protected WithEvents fsFinanceCharges As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblFinanceCharge As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtFinanceCharge As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblFinanceChargeDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtFinanceChargeDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblFinanceChargeAccount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtFinanceChargeAccount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lstFinanceChargeAccount As Global.System.Web.UI.WebControls.Image
    Protected WithEvents pnlMarkTransactions As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblCreditGrid As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The credit and debit transactions are shown in two separate GridViews, and each can have its
    ''' own event handlers.
    ''' </summary>
    Protected WithEvents gridCredits As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblDebitGrid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridDebits As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents divSummary As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents fsCurrentReconciliation As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblBeginBalance_1_Display As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblBeginBalance_1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDebitsTotal_display As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDebitsTotal As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCreditsTotal_display As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCreditsTotal As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fsSummary As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblSummaryServCharge As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblServChg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSummaryIntEarned As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblIntEarned As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblEndingBalance As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblClearedBalance As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label10 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDifference As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The panel holds a caption element, a text element and three server Buttons. On postback,
    ''' only the Click event of the button that was pressed is raised.
    ''' </summary>
    Protected WithEvents conformationPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblconformationCapVal As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblconformationTextVal As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnYes As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A HiddenField's Value is posted back with the form, so client script and server code can
    ''' pass values such as account IDs, account types and the display type between requests through
    ''' these fields.
    ''' </summary>
    Protected WithEvents txtBufferState As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReconciliationAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReconciliationAccountType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnServiceChargeAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnInterestEarnedAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFinanceChargeAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnScrollPos As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' This explicit constructor takes no parameters and does nothing beyond the base call. ASP.NET
    ''' needs a parameterless constructor to create the page, and the field initialisers above run
    ''' as part of it.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
