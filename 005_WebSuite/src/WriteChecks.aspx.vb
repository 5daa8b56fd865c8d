' Holds the per-instance state of a page class derived from BasePage: DataSets, DataTables, a
' fixed-size string array, flag and string fields, and references to web controls declared
' WithEvents. It has no logic of its own. All fields are instance members with initializers, so
' each page object starts with empty containers and default flags.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing.Color
Imports BQTimeLock2017Netx64
#End Region

Partial Public Class APWriteChecks
    Inherits BasePage

    ''' <summary>
    ''' The constructor is empty, but Visual Basic still runs the field initializers when it
    ''' executes, so every DataSet and DataTable below exists before any page event runs.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Dataset"
    ''' <summary>
    ''' These are instance fields, and ASP.NET builds a new page object for each request, so each
    ''' DataSet starts empty on every request; nothing here keeps their contents across postbacks.
    ''' </summary>
    Public ds_TransactionDetails As New DataSet
    Public ds_APTransactionTable As New DataSet
    Public ds_CheckDetails As New DataSet
    Public ds_APItemTable As New DataSet
#End Region

#Region "Variables"
    Dim lb_cmbItemsCloseUp As Boolean = False
    ''' <summary>
    ''' Bounds 0 To 8 give nine elements, each Nothing until assigned.
    ''' </summary>
    Dim ls_Address(0 To 8) As String
#End Region

#Region "DS for Discount"
    Public ds_DiscountAPTD As New DataSet
    Public ds_DiscountAPTT As New DataSet
#End Region

#Region "Variables for New Design"
    ''' <summary>
    ''' Each of these starts as an empty string or False on every new page instance.
    ''' </summary>
    Dim fs_APtransactionID_saved As String = ""
    Dim fb_hasChanges As Boolean = False
    Dim fb_incomplete_Entry As Boolean = False
    Dim fb_incomplete_Entry_split As Boolean = False
    Dim fs_beforecloseup_value As String = ""
    Dim fb_change_txtAmt As Boolean = False
    Dim fs_PayID As String = ""
#End Region

#Region "DataTables"
    ''' <summary>
    ''' Each table is created with no columns, so a schema must be added before rows can be stored.
    ''' </summary>
    Dim dt_VendorCredit As New DataTable
    Dim dt_DeleteAccount As New DataTable
    Dim dt_DeleteItems As New DataTable
    Dim dt_ReImbursable As New DataTable
#End Region

#Region "Check Selector Controls"
    ''' <summary>
    ''' WithEvents lets methods with Handles clauses attach to these controls' events.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnkJournal As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDiscount As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkMemorize As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReturn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlSelector As System.Web.UI.WebControls.Panel
    Protected WithEvents lblBankAccount As System.Web.UI.WebControls.Label
    Protected WithEvents lblEndingBalance As System.Web.UI.WebControls.Label
    Protected WithEvents txtEndingBalance As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPreviousChecks As System.Web.UI.WebControls.Label
    Protected WithEvents imgPreviousChecks As System.Web.UI.WebControls.Image
    Protected WithEvents pnlCheck As System.Web.UI.WebControls.Panel
    Protected WithEvents chkLblMemorize As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblChkNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblPayee As System.Web.UI.WebControls.Label
    Protected WithEvents imgAddNewPayee As System.Web.UI.WebControls.Image
    Protected WithEvents lblMainMemo As System.Web.UI.WebControls.Label
    Protected WithEvents imgAccountAccountID As System.Web.UI.WebControls.Image
    Protected WithEvents chkDeleteTEEntries As System.Web.UI.WebControls.CheckBox
    Protected WithEvents pnlBottom2 As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkDOK As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDClose As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblVendor As System.Web.UI.WebControls.Label
    Protected WithEvents lblBillNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblAmtDue As System.Web.UI.WebControls.Label
    Protected WithEvents lblDDate As System.Web.UI.WebControls.Label
#End Region

End Class
