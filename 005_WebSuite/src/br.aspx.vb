' Declares, for a page class that inherits WebSuite.BasePage, the server controls it handles
' events from, an OleDb data adapter with select, insert, update and delete commands, and a large
' set of page-level fields. Most fields are arrays of String, Guid, Short or Boolean declared
' without bounds, so they stay Nothing until code in the class sizes them with ReDim. A few Short
' counters sit beside those arrays. The Option lines apply to the whole file: string comparisons
' with = and Like are case-sensitive, every variable must be declared, and narrowing conversions
' such as Integer to Short must be written out.
Option Compare Binary
Option Explicit On
Option Strict On
Imports System.Data.Common
Imports System.data.oledb
Imports BQA.Utility
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class br
    Inherits WebSuite.BasePage

    Protected WithEvents BR As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' WithEvents lets Handles clauses in this class attach to these controls' events. ASP.NET
    ''' fills each field from the control in the markup whose ID matches the field name.
    ''' </summary>
    Protected WithEvents pnlactionstrip As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAddProjects As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewjournal As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClose As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkBRReportDetails As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkBRReportSummary As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkBRReportMemos As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkBRPhasedProjectsDetail As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkBRPhasedProjectsSummary As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClear As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkFilters As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lnkProcessDraft As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkProcess As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents selectionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblViewBy As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cmbViewBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblItemFrom As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtIDFrom As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Declared as an Image rather than a LinkButton, so despite the prefix it raises no Click
    ''' event on the server.
    ''' </summary>
    Protected WithEvents lnkListIDFrom As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblItemTo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtIDTo As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Also an Image, like lnkListIDFrom, so it has no server-side click.
    ''' </summary>
    Protected WithEvents lnkListIDTo As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblPeriod As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cmbPeriod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDateFrom As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDateFrom As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDateTo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDateTo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtminBillAmt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkFilter As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlBRGrid As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTEDToolbar As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp_ted As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClose_ted As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblRows As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkExcludeAll As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents divTEDetails As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Hidden fields round-trip their Value through the browser on each postback, and client script
    ''' can read and change them. Their values arrive as strings and must be converted explicitly
    ''' under Option Strict.
    ''' </summary>
    Protected WithEvents CurrentRowIndex As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentMode As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents PageTitleMode As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents gridTEDetails As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents pnlDetails As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblCurrentID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectID As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A Label, not a TextBox, like the other txt fields in this block. It only displays text, and
    ''' nothing the user types is posted back into it.
    ''' </summary>
    Protected WithEvents txtProjectID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblConType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtConType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblConAmount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtConAmount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblManager As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtManager As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblClientID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtClientID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblBilled As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtBilled As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPaid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPaid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblOwed As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtOwed As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblFixedFee As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtFixedFee As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPProjectRetainer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPProjectRetainer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblRetainage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtRetainage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectRetainer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectRetainer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblClientRetainer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtClientRetainer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMST As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMST As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Selected items in a ListBox are posted back, but the item list itself survives a postback
    ''' only through view state.
    ''' </summary>
    Protected WithEvents lstDetails As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents txtSearchProj As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlMemo As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPercentageChanged As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFromWUD As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnBillable As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSelectedRowNumber As Global.System.Web.UI.WebControls.HiddenField

    '#----- Billing Review page level variables
    Dim f_dtBillingReview As DataTable = New DataTable("f_dtBillingReview") ' Holds table of trans to be reviewed (supplemented with filters, etc.)
    ''' <summary>
    ''' Like every field below, this exists for a single request, because ASP.NET builds a new page
    ''' instance for each request. A value needed after a postback has to be kept outside these
    ''' fields, for example in the hidden fields above. Strings with no initializer start as
    ''' Nothing.
    ''' </summary>
    Dim fs_UnApprovedTE As String
    Dim fs_UnApprovedEL As String

    Dim fb_TEDetailsClicked As Boolean = False
    Dim fb_ELDetailsClicked As Boolean = False
    ''' <summary>
    ''' Starts True, unlike the other Boolean flags here, which start False.
    ''' </summary>
    Dim fb_DeleteJournalEntries As Boolean = True
    ''' <summary>
    ''' The only Public field in the class, so code outside the assembly can set it. It starts as an
    ''' empty string rather than Nothing, so string members can be called on it before it is
    ''' assigned.
    ''' </summary>
    Public ls_ProjectFromReminder As String = ""
    Dim strTempInvNum As String
    ''' <summary>
    ''' Sized with (0), so this array and the one below each start with one element at index 0,
    ''' unlike the unbounded arrays, which are Nothing. Index 0 can therefore be read before any
    ''' ReDim.
    ''' </summary>
    Dim fd_ClientRetainerMinus(0) As Decimal
    Dim fs_ClientRetainerMinusClient(0) As String
    Dim fb_pretaxdiscount As Boolean
    Dim blnUsePercent As Boolean
    ''' <summary>
    ''' Starts True, whereas blnUsePercent and fb_pretaxdiscount start False by default.
    ''' </summary>
    Dim blnConAmtIncTax As Boolean = True
    Dim fb_DraftInvoice As Boolean = False
    ''' <summary>
    ''' Holds values from -32768 to 32767. Under Option Strict, an Integer must be converted with
    ''' CShort to be stored here, and CShort throws OverflowException outside that range.
    ''' </summary>
    Dim fi_LastRow As Short
    ''' <summary>
    ''' The adapter and commands are not created here and stay Nothing until assigned. WithEvents
    ''' lets handlers attach to the adapter's RowUpdating and RowUpdated events.
    ''' </summary>
    Protected WithEvents f_daTransaction As OleDb.OleDbDataAdapter
    Protected WithEvents f_cmdTranSel As OleDb.OleDbCommand
    Protected WithEvents f_cmdTranIns As OleDb.OleDbCommand
    Protected WithEvents f_cmdTranUpd As OleDb.OleDbCommand
    Protected WithEvents f_cmdTranDel As OleDb.OleDbCommand
    Protected WithEvents f_BillSchedUpdCmd As OleDb.OleDbCommand
    ''' <summary>
    ''' Created empty with each page instance. It has no tables until something fills it.
    ''' </summary>
    Private f_dsTransaction As DataSet = New DataSet
    ''' <summary>
    ''' A Guid is a structure, so this starts as Guid.Empty, not Nothing.
    ''' </summary>
    Dim BR_SessionGUID As Guid
    Dim fb_Confirm As Boolean = False
    ''' <summary>
    ''' Running totals that start at 0 on every request. The String fields below are kept apart from
    ''' them.
    ''' </summary>
    Dim f_UnitsOrHoursTotal As Double = 0
    Dim f_AmountTotal As Double = 0
    Dim f_HrsTotal As Double = 0
    Dim f_billableTotal As Double = 0
    Dim f_expenseTotal As Double = 0
    Dim f_netbillTotal As Double = 0
    Dim f_Hrs As String
    Dim f_ExpAmount As String
    Dim f_Billable As String
    Dim f_NetBill As String
    Dim f_amount As String
    ''' <summary>
    ''' From here on, arrays declared with () are Nothing. Reading Length or an element before ReDim
    ''' throws NullReferenceException, and resizing with ReDim Preserve keeps existing elements.
    ''' </summary>
    Dim fs_Grp() As String
    Dim fs_Description() As String
    Dim fs_ConType() As String
    Dim fs_DueDate() As String
    Dim fs_VenServiceAmt() As String
    Dim fs_VenServiceTaxAmt() As String
    Dim fs_VenExpAmt() As String
    Dim fs_VenExpTaxAmt() As String
    Dim fs_HasRules() As String
    Dim fs_ExpMarkup() As String
    Dim fs_PONum() As String
    Dim fs_Memo2() As String
    Dim fs_TermID() As String
    Dim fs_CurID() As String
    Dim fs_AmtBilled() As String
    Dim fs_AmtPaid() As String
    Dim fs_AmtOwed() As String
    Dim fs_Hrs() As String
    Dim fs_AmtBillable() As String
    Dim fs_Bill() As String
    Dim fs_Joint() As String
    Dim fs_ParentProject() As String
    Dim fs_PhaseDescription() As String
    Dim fs_ProjectStatus() As String
    Dim fs_ProjMgr() As String
    Dim fs_BillSched() As String
    ''' <summary>
    ''' Elements of a Guid array start as Guid.Empty after ReDim.
    ''' </summary>
    Dim fs_BSDCounter() As Guid
    Dim fi_BSDInclExp() As Short ' If the exp are included in Labor Contingency of Labour and Exp are included in Exp Contingency then we will set it 2.
    ''' <summary>
    ''' Short elements default to 0 after ReDim.
    ''' </summary>
    Dim fi_BSDInclExtra() As Short
    Dim fs_Memo() As String
    ''' <summary>
    ''' Typed Boolean despite its fs_ prefix, so its elements default to False.
    ''' </summary>
    Dim fs_ProjJointFlag() As Boolean
    Dim fs_InvDate() As String
    Dim fs_CliConID() As String
    ''' <summary>
    ''' Starts at 0, since Short fields without an initializer default to zero.
    ''' </summary>
    Dim fi_BillSchedCount As Short
    Dim fs_BillSchedProjects() As String
    Dim fs_bsRetainer() As String
    Dim fs_BillSchedAmount() As String
    ''' <summary>
    ''' A second Guid array alongside fs_BSDCounter. Both are separate arrays and are sized
    ''' independently.
    ''' </summary>
    Dim fs_BSDCounterReal() As Guid
    Dim fs_BSDNotes() As String
    ' vars for Grid Transaction ToDateTotals
    Dim fs_TotalLabour() As String
    Dim fs_TotalExpense() As String
    Dim fs_ServiceTaxAmtBilledtoDate() As String
    Dim fs_RetApply() As String
    Dim fs_RetPaid() As String

    ''' <summary>
    ''' Friend makes this array visible to other code in the same assembly. Class-level Dim fields,
    ''' by contrast, are Private.
    ''' </summary>
    Friend fs_RetainageAmt() As String
    Dim fs_retainageTillDate() As String
    Dim fs_MaxRetainageAmt() As String
    ''' <summary>
    ''' Friend, like fs_RetainageAmt. Neighbouring arrays declared with Dim stay Private to this
    ''' class.
    ''' </summary>
    Friend fs_fixedFee() As String
    Dim fs_fixedFeeToDate() As String
    Dim fs_ProjectFixedFee() As String
    Friend fs_ExcludeServiceLineTaxes() As String
    Friend fs_ExcludeExpenseLineTaxes() As String
    Dim fs_ExpensesPartOfContract() As String
    Dim fs_SkipCustomInvoiceUpdate() As String
    Dim fs_RetainagePayAmtToDate() As String
    ''' <summary>
    ''' The Friend arrays in this block can be read or replaced by other classes in the assembly, so
    ''' resizing them here affects those callers too.
    ''' </summary>
    Friend fs_ExtraTaxAmount() As String
    Dim fs_ExtraTaxAmtBilledToDate() As String
    Friend fs_ExtraExpAmount() As String
    Dim fs_ExtraExpAmountBilledToDate() As String
    Friend fs_ExtraExpTaxAmount() As String
    Dim fs_ExtraExpTaxAmtBilledToDate() As String
    Dim fs_ExtraAmountBilledToDate() As String
    Dim fs_MSTBilledToDate() As String
    Dim fs_METBilledToDate() As String
    Dim fs_ExpTaxAmtBilledToDate() As String
    Dim fs_ExpAmtBilledtoDate() As String

    ''' <summary>
    ''' Friend, unlike the group and print arrays below it.
    ''' </summary>
    Friend fs_USEDWUD() As String
    Dim fs_GroupID() As String
    Dim fs_GroupInv() As String
    ''' <summary>
    ''' A Short counter declared next to the group arrays. Nothing shown ties its value to their
    ''' lengths.
    ''' </summary>
    Dim fi_GroupCount As Short
    Dim fs_GroupCLient() As String
    Dim fs_PrintInvoiceNum() As String
    Dim fs_PrintContractType() As String
    ''' <summary>
    ''' Starts at 0. Like fi_GroupCount, it is a separate Short field and is not derived from the
    ''' print arrays' lengths.
    ''' </summary>
    Dim fi_PrintCount As Short
    ''' <summary>
    ''' A Guid array despite the fl_ prefix, so its elements start as Guid.Empty after ReDim.
    ''' </summary>
    Dim fl_PrintTransactionID() As Guid
    Dim fs_ClassID() As String
    Dim fs_CustomInvoiceNumber() As String
    Dim fs_ARAccountID() As String
    Dim fs_IncomeAccountID() As String
    ''' <summary>
    ''' Explicitly False, which is also the default for a Boolean field.
    ''' </summary>
    Dim fb_AddjointInvToParentProj As Boolean = False

    ''' <summary>
    ''' Does nothing beyond the implicit call to the parameterless BasePage constructor and the
    ''' field initializers above, which run right after that base call.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
