' Declares the instance state and control references for an ASP.NET code-behind page class that
' derives from BasePage. The state covers an allocation DataSet with slots for a parent and a
' child DataTable, several change and completion flags, a delay value, an interval count and three
' string-to-integer dictionaries. The controls include link buttons, check boxes, labels, a
' DataGrid, a GridView and hidden fields. All of it lives on the page instance. Nothing here
' persists between requests unless it is written to a control or some other store.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ASPNET = System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Services
Imports System.Web.HttpContext
Imports System.Math
Imports WebSuite.BQTimeLock2017Netx64.BQTimeLock
Imports System.Security.Cryptography
Imports System.Web.UI.DataVisualization.Charting
Imports BQ.Controls.WebNotification
Imports WebSuite.BQWS_EmployeeProjectData
Imports BQ.Controls
Imports WebSuite.BQAcctLink2017x64.BQAcctLink


Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage
    ''' <summary>
    ''' ASP.NET creates a new page object for every request, so each field below starts again from
    ''' its initializer or default on every postback.
    ''' </summary>
    Dim fs_FirstDay As String = "1"
    Dim fs_FirstDayStr As String
    Dim fs_FromDateString As String = ""
    ''' <summary>
    ''' The DataSet starts empty with no tables. The two DataTable fields stay Nothing until code
    ''' assigns them, so any use before assignment raises a NullReferenceException.
    ''' </summary>
    Private fds_Allocation As New DataSet
    Private fdt_ParentTable As DataTable
    Private fdt_ChildTable As DataTable
    ''' <summary>
    ''' The Boolean flags default to False and fn_DelayValue defaults to 0. On a postback they keep
    ''' those values until code sets them again.
    ''' </summary>
    Private fb_ChangePredecessorTask As Boolean = False
    ''' <summary>
    ''' fs_DelayChanged is declared Boolean, so it holds True or False despite its prefix.
    ''' </summary>
    Private fs_DelayChanged As Boolean = False
    Private fn_DelayValue As Integer
    Private fb_EndDateChanged As Boolean = False
    Private fb_TaskCompleted As Boolean
    ''' <summary>
    ''' This is a Short, so it can hold values from -32768 to 32767. It starts at 10.
    ''' </summary>
    Private fi_NumberofIntervals As Short = 10
    ''' <summary>
    ''' The three dictionaries are created empty when the page object is built, so they are never
    ''' Nothing. Reading a key that is not present through the indexer throws KeyNotFoundException,
    ''' and Add with an existing key throws ArgumentException, so ContainsKey or TryGetValue guards
    ''' lookups that may miss.
    ''' </summary>
    Private colCalViewGrid As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    Private colCalViewGridChild As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    Private colEmpControlDataGrid As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

#Region "Remember user Selections"


#End Region

#Region "Page Load and pre-render"


#End Region


    ''' <summary>
    ''' The page framework binds each of these fields to the markup control whose ID matches the
    ''' field name. Renaming only the field or only the ID leaves the field Nothing. WithEvents lets
    ''' methods attach to the control's events through Handles clauses.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pannelTB As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents ImgNotifications As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblProjectGroup As System.Web.UI.WebControls.Label
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintAllocation1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintAllocation2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintAllocation3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCopyFromBudget As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCopyFromProject As System.Web.UI.WebControls.LinkButton
    Protected WithEvents divToggleView As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkAllocationView As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCalView As System.Web.UI.WebControls.LinkButton
    Protected WithEvents toolbar2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkPrevious7Weeks As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext7Weeks As System.Web.UI.WebControls.LinkButton
    Protected WithEvents DivAllocationView As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents panelmain As System.Web.UI.WebControls.Panel
    Protected WithEvents lblProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents imgList As System.Web.UI.WebControls.Image
    Protected WithEvents lblViewBy As System.Web.UI.WebControls.Label
    Protected WithEvents chk_Vendor As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_Conflict As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowActiveProjOnly As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkGanttView As System.Web.UI.WebControls.CheckBox
    Protected WithEvents panelmain2 As System.Web.UI.WebControls.Panel
    Protected WithEvents lblActivity As System.Web.UI.WebControls.Label
    Protected WithEvents imgLstAct As System.Web.UI.WebControls.Image
    Protected WithEvents lblControlUnits As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblDelay As System.Web.UI.WebControls.Label
    Protected WithEvents lblPercentComplete As System.Web.UI.WebControls.Label
    Protected WithEvents lblPriority As System.Web.UI.WebControls.Label
    Protected WithEvents lblPredecessorTask As System.Web.UI.WebControls.Label
    Protected WithEvents lblMemo As System.Web.UI.WebControls.Label
    Protected WithEvents memoTimeStamp As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imglstEmp As System.Web.UI.WebControls.Image
    Protected WithEvents lblEmployeeID As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' gridEmpControlData is a DataGrid while gridCalview is a GridView, and the two controls raise
    ''' different item and row events.
    ''' </summary>
    Protected WithEvents gridEmpControlData As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblViewbyCalView As System.Web.UI.WebControls.Label
    Protected WithEvents lblInterval As System.Web.UI.WebControls.Label
    Protected WithEvents lblPeriodIncluding As System.Web.UI.WebControls.Label
    Protected WithEvents lblMode As System.Web.UI.WebControls.Label
    Protected WithEvents gridCalview As System.Web.UI.WebControls.GridView
    Protected WithEvents divCopyFromProject As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblCopyFromProject As System.Web.UI.WebControls.Label
    Protected WithEvents txtCopyFromProject As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgLstCopyFromProject As System.Web.UI.WebControls.Image
    ''' <summary>
    ''' A HiddenField's Value is posted back with the form, which lets client script and server code
    ''' exchange values across requests. The value is always a string, so numbers, dates and flags
    ''' must be parsed when read.
    ''' </summary>
    Protected WithEvents lineid As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnViewBY As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnMore As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAllocateGrid As System.Web.UI.WebControls.HiddenField
    Protected WithEvents postback As System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentDateCulture As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEndDate As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDelay As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPercentComplete As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAssociatedBudgetID As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCurrentTab As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAllowAddNew As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAccordionNodeState As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAllowUpdateGant As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnClosingDate As System.Web.UI.WebControls.HiddenField


End Class
End Namespace
