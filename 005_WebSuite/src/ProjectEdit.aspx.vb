' Holds the server-side state for a project editing page, in a partial class derived from
' BasePage. It declares per-request data fields (tables, a data adapter, flags and counters) and
' the server controls of the form, tab panels and general tab, all bound with WithEvents. ASP.NET
' creates a new page instance for every request, so these field values start fresh each time and
' do not carry over between postbacks by themselves.
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.Configuration
Imports System.Net.Sockets
Imports BQModules
Imports System.web.UI
Imports System.Web.UI.WebControls
Imports BQModules.BQReports
Imports BQModules.BQCore
Imports System.Data.SqlClient

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    ''' <summary>
    ''' Created with New in the field initializer, so every page instance starts with an empty table
    ''' rather than Nothing, and code can add rows without a null check.
    ''' </summary>
    Dim dt As New System.Data.DataTable
    ''' <summary>
    ''' Like dt, this table is created empty for each request, so code can read its Rows collection
    ''' even before anything is loaded into it.
    ''' </summary>
    Dim f_dtProject As New System.Data.DataTable
    ''' <summary>
    ''' Starts as Nothing. Code must assign an adapter before it calls Fill or Update on this field,
    ''' or the call throws a NullReferenceException.
    ''' </summary>
    Dim dAdapterDest As SqlDataAdapter = Nothing
    Dim fs_HierarchyData As String = String.Empty
    ''' <summary>
    ''' ArrayList stores elements as Object, so code that reads an item back must cast it to the
    ''' type that was added.
    ''' </summary>
    Dim FSChildNodes As New ArrayList
    Dim lsSQL As String = ""
    ''' <summary>
    ''' Holds a Boolean even though its prefix matches the string fields. It starts False on every
    ''' request.
    ''' </summary>
    Dim fs_isUpdate As Boolean = False
    ''' <summary>
    ''' Starts at 1 rather than the Integer default of 0, so code that reads it before assigning it
    ''' sees level 1.
    ''' </summary>
    Dim fs_projectLevel As Integer = 1
    Dim fb_HasProjectPhases As Boolean = False
    Dim fb_FromNextPrevious As Boolean = False
    ''' <summary>
    ''' Has no initializer, so it holds 0 until it is assigned.
    ''' </summary>
    Dim fs_MaxRecords As Integer
    ''' <summary>
    ''' Has no initializer, so it defaults to False on each new page instance.
    ''' </summary>
    Dim AutoProjectID As Boolean

    ''' <summary>
    ''' WithEvents lets methods attach to these controls' events through Handles clauses. If code
    ''' assigns a different instance to the field, those handlers move to the new control.
    ''' </summary>
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel

    Protected WithEvents lblSelectedProject As System.Web.UI.WebControls.Label
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewjournal As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClose As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectDetailList As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectAcctTranDetails As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectTEAcct As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectExpenseByExp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectGrps As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectMgrBillngAnalys As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectTE As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectTimeRecords As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintProjectDueDate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClone As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAttachFiles As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkTasks As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewTasks As System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkFilters As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' The tab fields named btn are declared as Panel, not Button. A WebControls.Panel has no Click
    ''' event, so nothing can handle a click on them the way it would on a button.
    ''' </summary>
    Protected WithEvents pnlTab As System.Web.UI.WebControls.Panel
    Protected WithEvents btnGeneral As System.Web.UI.WebControls.Panel
    Protected WithEvents btnBilling As System.Web.UI.WebControls.Panel
    Protected WithEvents btnOptions As System.Web.UI.WebControls.Panel
    Protected WithEvents btnDefaults As System.Web.UI.WebControls.Panel
    Protected WithEvents btnTemplates As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAccount As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkAssign As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkProjHistory As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlGeneralTab As System.Web.UI.WebControls.Panel
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjSettelement As System.Web.UI.WebControls.Label
    Protected WithEvents txtMangr As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgList As System.Web.UI.WebControls.Image
    Protected WithEvents txtClientAjax As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgLstClient As System.Web.UI.WebControls.Image
    Protected WithEvents listlinkMgr As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnklistClient As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtStreet2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStreet2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjCode As System.Web.UI.WebControls.Label
    Protected WithEvents txtCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblProjPhase As System.Web.UI.WebControls.Label
    Protected WithEvents txtPhase As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjState As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjZip As System.Web.UI.WebControls.Label
    Protected WithEvents Label11 As System.Web.UI.WebControls.Label
    Protected WithEvents Label12 As System.Web.UI.WebControls.Label
    Protected WithEvents Label14 As System.Web.UI.WebControls.Label
    Protected WithEvents lblEstimate As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' As a DropDownList, its SelectedValue is an empty string when the list has no items.
    ''' </summary>
    Protected WithEvents cmbContractType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents imgBillingSchedule As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label16 As System.Web.UI.WebControls.Label
    Protected WithEvents Label17 As System.Web.UI.WebControls.Label
    Protected WithEvents Label18 As System.Web.UI.WebControls.Label
    Protected WithEvents cmbStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtContractAmt As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' A second TextBox declared next to txtContractAmt. The two are separate controls, so each
    ''' keeps its own Text value.
    ''' </summary>
    Protected WithEvents txtContAmtHide As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblFixedFee As System.Web.UI.WebControls.Label
    Protected WithEvents lblPercent As System.Web.UI.WebControls.Label
    Protected WithEvents txtFixedFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFixedFeePercentage As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Declared as a TextBox despite the lbl prefix, so code sees TextBox members such as Text and
    ''' ReadOnly, not Label members.
    ''' </summary>
    Protected WithEvents lblID As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCountry As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtZip As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPONumber As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label20 As System.Web.UI.WebControls.Label
    Protected WithEvents txtMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblProjDueDate As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A TextBox, so its Text is a plain string. Code that reads a due date from it must parse that
    ''' string itself.
    ''' </summary>
    Protected WithEvents txtProjDueDate As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' The empty public parameterless constructor lets ASP.NET create the page. It calls the
    ''' BasePage parameterless constructor implicitly before the field initializers above run.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
