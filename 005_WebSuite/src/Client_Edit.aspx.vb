' Defines the server-side half of a client editing page as a partial class that derives from
' BasePage. It exposes the page's controls as protected fields and holds working values for the
' request. No logic runs here. ASP.NET fills each control field from the markup control whose ID
' matches the field name, and because every control is declared WithEvents, any Handles clause in
' the class can bind to its events. A new page instance serves each request, so every field here
' starts empty on every postback.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports Microsoft.Exchange.WebServices.Data



Partial Public Class Client_Edit
    Inherits BasePage

    ''' <summary>
    ''' Each control field must keep the same name as its control ID in the markup; if one is
    ''' renamed without the other, the field stays Nothing at run time.
    ''' </summary>
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents title1 As System.Web.UI.HtmlControls.HtmlTitle
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel
    Protected WithEvents lblSelectedClient As System.Web.UI.WebControls.Label
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewjournal As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClose As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientDetailList As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientList As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientWorkInHand As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientInvRegister As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientGraphServices As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientTranDetails As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientRetainerStatus As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintClientTESummary As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Some actions come as an ImageButton and LinkButton pair, such as cmdContact with LnkContact
    ''' and cmdTasks with lnkTasks; each is a separate control with its own Click event, so handling
    ''' one does not cover the other.
    ''' </summary>
    Protected WithEvents cmdContact As System.Web.UI.WebControls.ImageButton
    Protected WithEvents LnkContact As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdTasks As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkTasks As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdViewTasks As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkViewTasks As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClone As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAttachFiles As System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkFilters As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_Status As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Despite their names, btnGeneral, btnBilling, btnOther, btnAccount and btnInvTemplates are
    ''' Panel controls, not buttons, so none of them raises a Click event.
    ''' </summary>
    Protected WithEvents btnGeneral As System.Web.UI.WebControls.Panel
    Protected WithEvents btnBilling As System.Web.UI.WebControls.Panel
    Protected WithEvents btnOther As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAccount As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkClientHistory As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnInvTemplates As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents ClientGeneral As System.Web.UI.WebControls.Panel
    Protected WithEvents chkAutoAdd As System.Web.UI.WebControls.CheckBox
    Protected WithEvents pnlAddNewProj As System.Web.UI.WebControls.Panel
    Protected WithEvents Label14 As System.Web.UI.WebControls.Label
    Protected WithEvents txtcProjectID As System.Web.UI.WebControls.TextBox
    Protected WithEvents ImgListCliProj As System.Web.UI.WebControls.Image
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjPhase As System.Web.UI.WebControls.TextBox
    Protected WithEvents FilterProject As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblClient As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblClientCompany As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliCo As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label17 As System.Web.UI.WebControls.Label
    Protected WithEvents txtcClientManager As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgListCli As System.Web.UI.WebControls.Image
    Protected WithEvents lblClientFedID As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliFedId As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents txtClientSince As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label16 As System.Web.UI.WebControls.Label
    Protected WithEvents cmbClientStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label94 As System.Web.UI.WebControls.Label
    Protected WithEvents txtClientDefaultGroup As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgLstDefaultGroup As System.Web.UI.WebControls.Image
    Protected WithEvents Label59 As System.Web.UI.WebControls.Label
    Protected WithEvents lblStreet As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliSt As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliCountry As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label18 As System.Web.UI.WebControls.Label
    Protected WithEvents txtStreet2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label8 As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblClientState As System.Web.UI.WebControls.Label
    Protected WithEvents txtCliState As System.Web.UI.WebControls.TextBox

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Dim at class level makes these private instance fields; objCustomUIClient starts as Nothing
    ''' until an instance is assigned.
    ''' </summary>
    Dim objCustomUIClient As clsCustomFields
    ''' <summary>
    ''' As an Integer field it starts at 0 on each request.
    ''' </summary>
    Dim fs_MaxRecords As Integer
    ''' <summary>
    ''' In VB.NET one As clause applies to every name in the list, so all five names here and all
    ''' seven on the next line are String, and each starts as Nothing rather than an empty string.
    ''' </summary>
    Dim f_strcmbProj, f_strProjCode, f_strProjPhase, f_strProjectManger, f_strCliID As String
    Dim f_strCliCo, f_strCliSt, f_strCliCity, f_strCliState, f_strCliZip, f_strCliMgr, f_strCliCountry As String
    ''' <summary>
    ''' Both DataTable fields start as Nothing and are not created by their declarations, so code
    ''' must assign a table before reading rows from them.
    ''' </summary>
    Dim f_TempDT As DataTable
    Dim fs_AutomaticPJNote As String
    ''' <summary>
    ''' As a page field, this lasts for only one request, so any table held here is lost at the next
    ''' postback unless it is also kept in ViewState, Session or similar storage.
    ''' </summary>
    Dim dt_ClientBeforeChanges As DataTable

End Class
