' Declares the server-side control fields of an ASP.NET page class that derives from BasePage and
' takes part in client callbacks through ICallbackEventHandler. Each field is Protected
' WithEvents, so ASP.NET assigns it the control that has the same ID in the page markup, and
' handlers in the class can attach to its events with Handles. Because the class is Partial, these
' fields join every other declaration of EL1 into one type that shares the same control instances.
Imports System.Data.SqlClient
Imports System.Math
Imports BQTimeLock2017Netx64
Imports DraroLia.Scorpio.Bridge.BusinessLogic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports System.Web.Services


Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler


	''' <summary>
	''' HtmlGenericControl fields, such as this one and TaxPanel, wrap plain HTML elements marked
	''' runat=server, so server code can change their attributes, style, visibility or inner
	''' content.
	''' </summary>
	Protected WithEvents divMoreSection As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents lblCurrency As System.Web.UI.WebControls.Label
	Protected WithEvents ddELCurrency As System.Web.UI.WebControls.DropDownList
	Protected WithEvents lblCM As System.Web.UI.WebControls.Label
	Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
	Protected WithEvents txtProjectName As System.Web.UI.WebControls.TextBox
	Protected WithEvents lblClass As System.Web.UI.WebControls.Label
	Protected WithEvents txtClass As System.Web.UI.WebControls.TextBox
	''' <summary>
	''' Despite its prefix, lstClass is an Image control rather than a list, so it holds no selected
	''' value and raises no selection events.
	''' </summary>
	Protected WithEvents lstClass As System.Web.UI.WebControls.Image
	Protected WithEvents lblPaidDate As System.Web.UI.WebControls.Label
	Protected WithEvents txtddMonthPaid As System.Web.UI.WebControls.TextBox
	Protected WithEvents TaxPanel As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents chkSubmit As System.Web.UI.WebControls.CheckBox
	Protected WithEvents lblVB As System.Web.UI.WebControls.Label
	Protected WithEvents imgVB As System.Web.UI.WebControls.Image
	''' <summary>
	''' Despite its prefix, txtMsg is an HtmlGenericControl rather than a TextBox, so its content is
	''' set through InnerText or InnerHtml and does not post back as user input.
	''' </summary>
	Protected WithEvents txtMsg As System.Web.UI.HtmlControls.HtmlGenericControl
	''' <summary>
	''' HiddenField values like this one travel between browser and server as strings on each
	''' postback, so client script can set them and server code must parse them before using them as
	''' numbers or flags.
	''' </summary>
	Protected WithEvents txtDecPlaces As System.Web.UI.WebControls.HiddenField
	Protected WithEvents txtBufferState As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnClassID As System.Web.UI.WebControls.HiddenField
	Protected WithEvents currentDateString As System.Web.UI.WebControls.HiddenField
	Protected WithEvents CallFromFrmList As System.Web.UI.WebControls.HiddenField
	''' <summary>
	''' When a Panel's Visible is False, it and all its child labels are left out of the rendered
	''' page.
	''' </summary>
	Protected WithEvents pnlTotal As System.Web.UI.WebControls.Panel
	''' <summary>
	''' As an ImageButton, this control posts the page back and raises Click, which a Handles clause
	''' can catch because the field is WithEvents.
	''' </summary>
	Protected WithEvents imgCloseShowTotalPanel As System.Web.UI.WebControls.ImageButton
	Protected WithEvents lblTotalBillablePerc As System.Web.UI.WebControls.Label
	''' <summary>
	''' Each lblCaption label here is paired with the value label that follows it, so a caption and
	''' its value can be shown, hidden or relabelled separately.
	''' </summary>
	Protected WithEvents lblCaptionBillableUnits As System.Web.UI.WebControls.Label
	Protected WithEvents lblBillableUnits As System.Web.UI.WebControls.Label
	Protected WithEvents lblCaptionNonBillableUnits As System.Web.UI.WebControls.Label
	Protected WithEvents lblNonBillableUnits As System.Web.UI.WebControls.Label
	Protected WithEvents lblCaptionTotalCostAmount As System.Web.UI.WebControls.Label
	Protected WithEvents lblTotalCostAmt As System.Web.UI.WebControls.Label
	Protected WithEvents lblCaptionTotalUnits As System.Web.UI.WebControls.Label
	Protected WithEvents lblTotalUnits As System.Web.UI.WebControls.Label
	Protected WithEvents lblCaptionTotalBillableAmt As System.Web.UI.WebControls.Label
	Protected WithEvents lblTotalBillableAmt As System.Web.UI.WebControls.Label
	Protected WithEvents lblCaptionTotalNonBillableAmt As System.Web.UI.WebControls.Label
	Protected WithEvents lblTotalNonBillableAmt As System.Web.UI.WebControls.Label
	Protected WithEvents pnlSummary As System.Web.UI.WebControls.Panel
	Protected WithEvents lblSummary As System.Web.UI.WebControls.Label
	''' <summary>
	''' Like the other HiddenFields, the hdn fields from here on keep only string values between
	''' requests.
	''' </summary>
	Protected WithEvents hdnIsLocked As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnBatchChangeIDs As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnActualMU As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnActualUnits As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnActualForeignAmount As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnActualChargeAmt As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnActualForeignCost As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnShowZeroCostMsg As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnUserInput As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnisBilledSelected As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnAccordionNodeState As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnELLinkedToAPApproveStatus As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnChangeXtraFlag As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnIncomeAccountID As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnExpenseAccountID As System.Web.UI.WebControls.HiddenField
	Protected WithEvents hdnAcctDisplayType As System.Web.UI.WebControls.HiddenField

End Class
