' Declares the server-side members of the InvReview page, which inherits BasePage. The WithEvents
' fields reference the form, panel, link buttons, row drop-down, filter checkbox and label, so
' Handles clauses can bind to their events. The private fields hold per-request state: filter ID
' lists, file paths, report names, custom fields and two lookup collections. Nothing runs here
' beyond the field initializers and an empty constructor.
Imports BQTimeLock2017Netx64
Imports System.Data
Imports System.Web.UI
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization
Imports System.Web.UI.DataVisualization.Charting
Imports System.Data.SqlClient
Imports System.Drawing
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.Script.Serialization

Partial Public Class InvReview
Inherits BasePage

    '''<summary>form1 control.</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>pnlBottom control.</summary>
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel

    '''<summary>lnkHelp control.</summary>
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkUpdateInvNo control.</summary>
    Protected WithEvents lnkUpdateInvNo As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkPrint control.</summary>
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkPDF control.</summary>
    Protected WithEvents lnkPDF As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkRefresh control.</summary>
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkMemo control.</summary>
    Protected WithEvents lnkMemo As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkMarkPrinted control.</summary>
    Protected WithEvents lnkMarkPrinted As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkProcessAndPreview control.</summary>
    Protected WithEvents lnkProcessAndPreview As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>LnkBtnChangeInvoice control.</summary>
    Protected WithEvents LnkBtnChangeInvoice As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkClear control.</summary>
    Protected WithEvents lnkClear As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>LinkInvoiceDetails control.</summary>
    Protected WithEvents LinkInvoiceDetails As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkWorkFlow control.</summary>
    Protected WithEvents lnkWorkFlow As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkProjFilter control.</summary>
    Protected WithEvents lnkProjFilter As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkClientFilters control.</summary>
    Protected WithEvents lnkClientFilters As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>Label8 control.</summary>
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label

    '''<summary>ddRows control.</summary>
    Protected WithEvents ddRows As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>chkFilters control.</summary>
    Protected WithEvents chkFilters As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>lnkSubmit control.</summary>
    Protected WithEvents lnkSubmit As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkApprove control.</summary>
    Protected WithEvents lnkApprove As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkReverse control.</summary>
    Protected WithEvents lnkReverse As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkVoid control.</summary>
    Protected WithEvents lnkVoid As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkMemorize control.</summary>
    Protected WithEvents lnkMemorize As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lnkClient control.</summary>
    Protected WithEvents lnkClient As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Holds a row count and starts at 0. ASP.NET builds a new page instance for every request and
    ''' postback, so this field and those below keep no value between postbacks unless it is saved
    ''' somewhere else.
    ''' </summary>
    Private fi_Rows As Integer
    ''' <summary>
    ''' Starts as Nothing, so any code that reads the table must test for Nothing before using it.
    ''' </summary>
    Private dtIR As DataTable = Nothing
    ''' <summary>
    ''' These four file-path strings start empty rather than Nothing, so they can be compared or
    ''' concatenated before any value is assigned.
    ''' </summary>
    Private fs_ProjectInvoiceFile As String = ""
    Private fs_ProjectStatementFile As String = ""
    Private fs_ProjectMIFile As String = ""
    Private fs_JointInvFile As String = ""
    ''' <summary>
    ''' Declared without New, so it is Nothing until assigned.
    ''' </summary>
    Private obj_GetDataTable As WebSuite.AJAXEngine.GetDataTables
    ''' <summary>
    ''' These ID arrays, including the invoice-number one, are Nothing until assigned. Check for
    ''' Nothing before reading Length or looping over them.
    ''' </summary>
    Private getProjectIds As String()
    Private getEmplyeeIds As String()
    Private getClientIds As String()
    Private getInvNums As String() '*** Issue#8648
    Private getPGIds As String()
    Private getCGIds As String()
    ''' <summary>
    ''' The parentheses after the name make this a String array, and it is Nothing until it is
    ''' assigned or ReDim'd.
    ''' </summary>
    Private fs_CustomInvNumber() As String
    ''' <summary>
    ''' Starts False on each request.
    ''' </summary>
    Dim fb_ProcessAndPrint As Boolean = False
    ''' <summary>
    ''' These seven report-name strings start empty, not Nothing.
    ''' </summary>
    Dim REPORTS_FIXEDINV As String = String.Empty
    Dim REPORTS_HOURLYINV As String = String.Empty
    Dim REPORTS_HNTEINV As String = String.Empty
    Dim REPORTS_MARKETINGINV As String = String.Empty
    Dim REPORTS_OVERHEADINV As String = String.Empty
    Dim REPORTS_PERCENTAGEINV As String = String.Empty
    Dim REPORTS_COSTPLUSINV As String = String.Empty
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Dim objCustomUIIR As clsCustomFields

    ''' <summary>
    ''' Created with New, so it is never Nothing and starts empty on each request. A
    ''' NameValueCollection can hold several values under one key, and by default its keys compare
    ''' case-insensitively.
    ''' </summary>
    Dim IsBatchInvoiceEligible_Client As New Specialized.NameValueCollection    '13-feb-2017
    ''' <summary>
    ''' Same kind of collection as the one above, also created empty for each page instance.
    ''' </summary>
    Dim IsBatchInvoiceTemplates As New Specialized.NameValueCollection           '20-feb-2017

    ''' <summary>
    ''' The constructor is empty, but the field initializers above still run whenever the page is
    ''' constructed.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
