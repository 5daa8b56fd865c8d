' Serves the accounts payable register page and gates each request on three checks: a matching
' session ID, the AP security flag, and the product flavor; any failure writes a message and ends
' the response. On the first request it settles which AP account to show, fills the row-count and
' period dropdowns, restores saved user settings, and refreshes the grid. When a split operation
' is requested through the query string, it selects the given transaction and opens the split view
' right away. On every request, including postbacks, a postback raised by the new-split-account
' link adds a blank split row.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.CompilerServices
Imports BQtiponeclass.BQtipone
Imports System.Data.OleDb
Imports System.Web.UI.HtmlControls
Imports matchstringsClass
Imports functionRW
Imports System.Web.HttpServerUtility
Imports System.Web.Hosting
Imports classArrangeGridColumns
Imports ionclass.Slkionclass
Imports PersianCalendarMadinat
Imports System.Globalization
Imports matchstringsCommonClass

Partial Public Class APRegister
    Inherits BasePage

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents txtDecPlaces As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDeleteLintItemIDs As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDeleteWholeTrans As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSecondLevel As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnNoSplitDialog As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSelectNewAddRow As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnBlankEntryPresent As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblSelectedAccount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkJournal As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRecord As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAcctPayableRegister As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAcctPayableSplits As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAPAgingDetail As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAPAgingSummary As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPaidVB As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSplit As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkMemorize As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSendToExcel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddPeriod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtFromDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtToDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents gridAP As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblBal As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblNumBalance As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkDeleteYes As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteLineItemYes As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteNo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkYesGoParent As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNoGoParent As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Being Shared, this single instance is shared by every instance of the page, across all
    ''' requests in the application domain.
    ''' </summary>
    Private Shared fo_CreditBill As New CreditBill
    'personal declaration
    Dim fdRunningBalance, fdOpenningBalance As Decimal
    Private lo_TransactionType As TransactionType
    Private fs_LastVendorBillID As String
    Private dt_VenvorBillDetails As DataTable
    ''' <summary>
    ''' Assigning Nothing to a Decimal gives its default, so this starts at 0.
    ''' </summary>
    Private fd_TotalSplitLineItemAmount As Decimal = Nothing

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Response.End ends the request here, so nothing below runs when the stored ID differs
        ' from the current session's ID.
        If Session("ID") <> Session.SessionID Then
            '       Return to the login page if the session ID is invalid 
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("../../default.aspx")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        If Session("MainSecurity_AccountPayable") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Only modes "" and "HOST" are restricted, and both need the "Enterprise" flavor; any
        ' other mode passes this check. And/Or evaluate every operand.
        If ((Session("Mode") = "" And System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" And System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise")) Then
            'Return to the default page
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If

        Call gp_AddGlobalClientVar(Me.Page)
        txtDecPlaces.Value = System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")
        ' The short date pattern is lowercased for client script, e.g. "M/d/yyyy" becomes
        ' "m/d/yyyy" and then, on the next line, "m/d/yy".
        currentDateString.Value = CultureInfo.CurrentCulture().DateTimeFormat.ShortDatePattern.ToLower()
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

        ' Setup below runs once per page visit; postbacks rely on the values placed in session and
        ' view state here.
        If Not Page.IsPostBack Then

            fp_GetAPRegisterSecurity()

            ' This read flag is tested only after fp_GetAPRegisterSecurity has run on this first
            ' request, so the two steps must stay in this order.
            If Session("AllowRead_AP") = False Then
                Me.MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If



            ' An acctID in the query string takes precedence over the account stored in session.
            If Not String.IsNullOrEmpty(Request.QueryString("acctID")) Then ' added to resolve issue 2015 224 20903
                Session("APAccountID") = Request.QueryString("acctID")
            Else
                Session("APAccountID") = HttpContext.Current.Session("cAPAccount")
            End If

            Call gp_FillNumofGridRowsDropdown(ddRows)
            ' The default of 50 rows must be one of the values gp_FillNumofGridRowsDropdown adds,
            ' otherwise setting SelectedValue throws.
            ddRows.SelectedValue = "50"

            Call gp_FillDateRangeOptionsReviewer(ddPeriod)

            Call fp_GetLastUserInfo()

            ' A split request overrides the account chosen above with pAccountID, forces the
            ' period to "All", and calls the period handler directly with Nothing for sender and
            ' e.
            If Not String.IsNullOrEmpty(Request.QueryString("splitOperation")) Then
                Session("APAccountID") = Request.QueryString("pAccountID")
                Me.ViewState("splitOperationAP") = True
                ddPeriod.SelectedValue = "All"
                ddPeriod_SelectedIndexChanged(Nothing, Nothing)
            Else
                ' Setting False explicitly gives the split check further down a defined value on
                ' every first load.
                Me.ViewState("splitOperationAP") = False
            End If


            ' The display setting is read before the title is built on the next line.
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            lblSelectedAccount.Text = gf_SetTitleAccount(Session("APAccountID"))

            ' The refresh comes after the account and the period are settled, so the grid reflects
            ' both.
            fp_RefreshForm()

            Call fp_BuildAJAXSessions()

            'Below condition is added so that Split Operation will work from APVouchers & Payment Transactions
            If Me.ViewState("splitOperationAP") = True Then
                ' The transaction to split comes from apTransID. It is stored before the selection
                ' and the split handler run, and neither step receives it as an argument.
                Session("pTransactionID") = Request.QueryString("apTransID")
                fp_MakeSelectionForceAccrossPages()
                ' The split handler is invoked directly with Nothing arguments, just like the
                ' period handler above.
                lnkSplit_Click(Nothing, Nothing)
            End If
        End If

        ' Runs on every request. Contains matches any event source ID that includes
        ' "lnkNewSplitAccount", so a control ID with a naming-container prefix still counts.
        If Not Request.Form(postEventSourceID) Is Nothing Then
            If Request.Form(postEventSourceID).Contains("lnkNewSplitAccount") Then
                ' FromAddRow is reset to False before AddNewSplitRow runs for this postback.
                Me.ViewState("FromAddRow") = False
                AddNewSplitRow("") 'here we are passing an empty lineitemAccountID since the new account has not yet selected for the split row
            End If
        End If

    End Sub

End Class
