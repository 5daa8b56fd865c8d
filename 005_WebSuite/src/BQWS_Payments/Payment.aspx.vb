Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64
Imports System.Configuration.ConfigurationManager
Imports System.Object
Imports System.Web.UI.Page
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System
Imports System.Math
Imports BQAccounting2017
Imports WebSuite.BQENUMS
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.Services

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region " Variables Declarations "

    ''' <summary>
    ''' Declared without a value, so both adapters are Nothing until code assigns them; they are
    ''' Protected, so subclasses of this page can reach them too.
    ''' </summary>
    Protected da_applypayments As OleDbDataAdapter
    Protected da_Transaction As OleDbDataAdapter
    ''' <summary>
    ''' An OleDbCommandBuilder produces the insert, update and delete commands for the adapter it is
    ''' attached to, working from that adapter's select command.
    ''' </summary>
    Protected cb_Transaction As OleDbCommandBuilder

    Dim liStatusProj As Short
    Dim lstrShowActiveCli As String

    ''' <summary>
    ''' These fields belong to a single page instance, which is built anew on each request, so
    ''' values set here do not carry over to the next postback.
    ''' </summary>
    Dim fdt_TransactionTable As DataTable
    Dim fdt_PaymentTable As DataTable
    Dim fs_VendorBillIDList As String
    ''' <summary>
    ''' Short tops out at 32767, so a row count kept here cannot go past that value.
    ''' </summary>
    Dim fi_TotRows As Short
    ''' <summary>
    ''' These arrays are declared without bounds, so each is Nothing until it is given a size, and
    ''' indexing one before then throws.
    ''' </summary>
    Dim fs_AmtApplied() As String
    Dim fs_ProjectID() As String
    Dim fs_InvNum() As String
    Dim fs_ARAccountID() As String
    Dim fs_CurMult() As String
    Dim fs_CurFormat() As String
    Dim fs_Date() As String
    Dim fs_IsLateFeeInvoice() As String
    Dim fs_Paid() As String
    Dim fs_BillAmt() As String
    Dim fs_RetainageAmount() As String
    Dim ClientIDForNSF As String
    Dim mskpayAmt As String

    Dim PreviouspayID As String
    ''' <summary>
    ''' The bound is inclusive, so this holds nine entries, indices 0 through 8.
    ''' </summary>
    Dim ls_Address(8) As String
    Dim ls_BankAccountID As String = ""

    ''' <summary>
    ''' Each flag starts False on every request, because the page is rebuilt each time.
    ''' </summary>
    Dim fb_SaveEFTCheck As Boolean = False
    Dim fb_SaveNFSEntry As Boolean = False

    Dim fb_SaveBankCharges As Boolean = False
    Dim fb_SaveManualInvoice As Boolean = False

    Protected Obj_BL_Payment As BQENUMS.BL_Payments
    Protected obj_PM As Boolean = False
    Protected obj_PreviousPayment As Boolean = False
    Protected Obj_DL_Payment As DL_Payments

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Handles Me.Init runs this when the page raises its Init event, which ASP.NET does before
    ''' view state is restored.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Does nothing beyond running the BasePage constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

End Class
End Namespace
