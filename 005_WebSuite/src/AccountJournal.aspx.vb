' Declares the server controls and per-request state behind an account journal page, built on
' BasePage as a partial class. The controls include a DataGrid, date-range and row-count inputs,
' hidden fields, balance labels and link buttons. Alongside them sit OleDb adapters, a shared
' DataSet and running-balance fields that the class's methods can fill and read. All of this state
' lives in one page instance, so it is rebuilt on every request.
Partial Class AccountJournal : Inherits BasePage
    ''' <summary>
    ''' The WithEvents modifier lets methods handle these controls' events through Handles clauses,
    ''' and ASP.NET assigns each field from the markup control whose ID matches its name.
    ''' </summary>
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' HiddenField values travel with the form, so values set in the browser come back to the
    ''' server on postback.
    ''' </summary>
    Protected WithEvents currentDateString As System.Web.UI.WebControls.HiddenField
    Protected WithEvents txtDecPlaces As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSelAcctType As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDeleteLintItemIDs As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDeleteWholeTrans As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSecondLevel As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnARRequiredField As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAPRequiredField As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPartTransaction As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSelectNewAddRow As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReconcileMode As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnBlankEntryPresent As System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel
    Protected WithEvents lblSelectedAccount As System.Web.UI.WebControls.Label
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents lnkPrintWithoutOptions As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkJournal As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRecord As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAcctRegister As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAcctRegisterSplits As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSplit As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSendToExcel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddPeriod As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtFromDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtToDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents gridAcctJournal As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblBal As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumBalance As System.Web.UI.WebControls.Label
    Protected WithEvents lnkDeleteYes As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteLineItemYes As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteNo As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkYesGoParent As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNoGoParent As System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Because these two values are Public, inline expressions in the page markup can read them as
    ''' well as code.
    ''' </summary>
    Public fAccountID As String
    Public fAccountType As String
    ''' <summary>
    ''' None of the adapters is created here, so each stays Nothing until assigned, and calling Fill
    ''' or Update on one before then throws a NullReferenceException.
    ''' </summary>
    Dim daAPTransaction As OleDb.OleDbDataAdapter
    Dim daAPTransactionDetails As OleDb.OleDbDataAdapter
    Dim daAPCheckDetails As OleDb.OleDbDataAdapter
    Dim daAPDeposit As OleDb.OleDbDataAdapter
    Dim daAPDepositDetails As OleDb.OleDbDataAdapter
    Dim daAPTransaction_Update As OleDb.OleDbDataAdapter
    Dim daAPTransactionDetails_Update As OleDb.OleDbDataAdapter
    ''' <summary>
    ''' The DataSet is created with the page instance, so it starts empty on every request,
    ''' including postbacks.
    ''' </summary>
    Dim dsAP As New DataSet
    Dim fIsDebitAccount As Boolean = False

    ''' <summary>
    ''' Both balances start at zero, the Decimal default, until code sets them.
    ''' </summary>
    Dim fdRunningBalance As Decimal
    Dim fdOpenningBalance As Decimal

    Dim lo_TransactionType As mdlAP.TransactionType
    Dim fs_LastVendorBillID As String
    Dim dt_SplitGridDetails As DataTable
    ''' <summary>
    ''' The 0.0 literal is a Double that is converted to Decimal zero at initialization.
    ''' </summary>
    Dim fd_TotalSplitLineItemAmount As Decimal = 0.0
    Dim fIsInvalidTransferAccounts As Integer = 0
    Dim fb_ReconEntry As Boolean
    Dim fGNJRNLNEGADJ As Double
    Dim AP_AP_AccountCtr As Integer = 0
    ''' <summary>
    ''' The field starts at UseDefault, a TriState value distinct from both True and False.
    ''' </summary>
    Dim bCancel As TriState = TriState.UseDefault

    ''' <summary>
    ''' The constructor does nothing and runs before ASP.NET assigns the control fields above.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
