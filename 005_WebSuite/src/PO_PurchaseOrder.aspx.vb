' Declares one part of a partial page class that derives from BasePage: the server controls its
' code reaches by name, plus a few page-level fields. The controls include print and email link
' buttons, display labels, a set of radio buttons, alert OK and Cancel buttons, and hidden fields.
' No methods appear here, so these members give the rest of the class typed access to the markup's
' controls.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' WithEvents lets event handlers elsewhere in the class attach to these controls with a
    ''' Handles clause.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnkPrintSV1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV3 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintSV4 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkEmail As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblVendorID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblScheduleStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LblEmp As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMemo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDueDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Hidden fields carry their values back to the server on each postback, unlike the plain
    ''' fields below.
    ''' </summary>
    Protected WithEvents txtDecPlaces As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenFieldPOID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lblOTMul As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMinHrs As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LBLItemID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadExpenseOnly As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadServicesOnly As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadBoth As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cmdPnlAlertOk As Global.System.Web.UI.WebControls.Button
    Protected WithEvents cmdPnlAlertCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEmailSendTo As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Dim at class level makes these private instance fields. ASP.NET creates a new page object
    ''' for each request, so they return to their initial values on every postback.
    ''' </summary>
    Dim dtPoDet As DataTable
    Dim lsTemp As String
    Dim dt As DataTable
    ''' <summary>
    ''' Typed as Object, so it can hold a value of any type.
    ''' </summary>
    Dim OldPNum As Object
    Dim msg As String = ""
    Dim sortfield As String = ""
    Private POGuidID As Object
    Private ls_PODate2 As Date
End Class
