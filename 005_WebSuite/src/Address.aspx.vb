''' <summary>
''' Provides an address-entry web form with label and text box pairs for company, name, two street
''' lines, city, state, zip and country, plus OK, Cancel and Help link buttons. The load handler
''' does no work. Before each render, the Help link is given a client-side click script, so help
''' opens in the browser without posting the form.
''' </summary>
Public Class UpdateAddress
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET binds each WithEvents field to the markup control with the same ID, so renaming a
    ''' field requires renaming that control too.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkOK As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblCompanyText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCompany As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStrt1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStrt1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStrt2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStrt2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCity As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblState As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtState As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblZip As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtZip As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCountry As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCountry As Global.System.Web.UI.WebControls.TextBox

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The trailing "return false" cancels the link button's postback script, so clicking Help
        ' only calls DisplayHelp in the browser and never reaches the server.
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Address.htm','false');return false;")
    End Sub

End Class
