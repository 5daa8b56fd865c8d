' Declares an ASP.NET page class whose constructor puts each new instance into a known starting
' state before any page events run. The fields it resets include empty DataTables, two counters at
' 0, Boolean switches at False, and two references left at Nothing, so every request begins with
' no loaded rows and every option off. The WithEvents fields bind server controls declared in the
' page markup, so handlers elsewhere in the class can attach to their events with Handles clauses.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports BQAppLib.StringMethods
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports BQAppLib
Imports BQAppLib.CalendarMethods
Imports BQAppLib.Selvevio.BusinessLogicLayer
Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET builds a fresh page object for every request and postback, so these assignments run
    ''' each time and nothing set here survives between requests on its own.
    ''' </summary>
    Public Sub New()
        ' Starts as Nothing, so any code that reads it before a control is assigned must check for
        ' Nothing first.
        _RequestingControl = Nothing
        ' Each table is created empty, with no columns and no rows, so code that reads it before
        ' filling it finds zero rows instead of a null reference.
        f_dt = New System.Data.DataTable()
        fdt_Emp = New System.Data.DataTable()
        fdt_Proj = New System.Data.DataTable()
        fdt_Activity = New System.Data.DataTable()
        fdt_Vendor = New System.Data.DataTable()
        fdt_Emp_Ven = New System.Data.DataTable()
        ' fi_isOT and fi_isComp both start at 0, which is their off or unset value until later
        ' code changes them.
        fi_isOT = 0
        fi_isComp = 0
        ' All of these Boolean switches start False, so each behaviour they guard stays off unless
        ' later code turns it on.
        IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False
        fb_EvaluateTEBillableOnly = False
        fb_ApplyToBHoursOnly = False
        fbGridFillInProgress = False
        fbCopyAsIs = False
        fbAllowNegativeEntry = False
        ' Left as Nothing rather than an empty array, so callers must test for Nothing before
        ' reading its length or elements.
        fda_CopyPaste = Nothing
    End Sub

#Region "Controls"
    'Controls
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Each WithEvents field is paired with the markup control that has the same ID; if the names
    ''' differ, the field stays Nothing and its Handles clauses never fire.
    ''' </summary>
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel
    'Top LinkButtons
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkWorkFlow As System.Web.UI.WebControls.LinkButton

    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSubmit As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkApprove As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton

    Protected WithEvents lnkCancelAll As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrinSV2Customize As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV4 As System.Web.UI.WebControls.LinkButton

    Protected WithEvents lnkPrintSV5 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV6 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV7 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV8 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV9 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV10 As System.Web.UI.WebControls.LinkButton

    Protected WithEvents chkSetStartTime As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowTotals As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowControlHours As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMatchByName As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LnkPaste As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LnkPasteSpecial As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkFind As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUpdateRates As System.Web.UI.WebControls.LinkButton

    Protected WithEvents lblRows As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A DropDownList keeps its selected value across postbacks through view state, not through
    ''' this field, which is rebound on every request.
    ''' </summary>
    Protected WithEvents ddRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkClear As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkChange As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton

    'TimeSheet Entries Div and Grid
    Protected WithEvents divLink As System.Web.UI.HtmlControls.HtmlAnchor
    'TimeSheet Entries Div and Grid ends
    'Message Board
    Protected WithEvents txtMsg As System.Web.UI.HtmlControls.HtmlGenericControl
    ' ------------------------------------------------------
    ' -START-
    Protected WithEvents pnlSelection As System.Web.UI.WebControls.Panel
    Protected WithEvents lblPeriod As System.Web.UI.WebControls.Label
    Protected WithEvents ddApplyFilters As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblPeriodIncl As System.Web.UI.WebControls.Label
    Protected WithEvents txtPeriodIncludeDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlViewBy As System.Web.UI.WebControls.Panel
    Protected WithEvents lblViewBy As System.Web.UI.WebControls.Label
    Protected WithEvents lblEmpProj As System.Web.UI.WebControls.Label
    Protected WithEvents LnkEmpProjFilters As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Declared as an Image control, so only Image members are available through this field.
    ''' </summary>
    Protected WithEvents lstcmbEmp1 As System.Web.UI.WebControls.Image
    'Edit Layout
    Protected WithEvents pnlEdit As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTEDate As System.Web.UI.WebControls.Label
    Protected WithEvents txtTEDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEmpProj2 As System.Web.UI.WebControls.Label
    Protected WithEvents lnkEmpProj2Filters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblActivityID As System.Web.UI.WebControls.Label

#End Region
End Class
