' Declares the server controls of an ASP.NET Web Forms page as protected fields of a partial
' class, so the page framework can bind each one to the markup control with the same ID and other
' parts of the class can reach it. WithEvents lets handlers attach to control events through
' Handles clauses. The controls form a statement message area, a reports panel with paired G and
' PO text boxes, and a payment panel.
Partial Public Class UserPreference
    Inherits System.Web.UI.Page

    Protected WithEvents lblStatementMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStatementMessage As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlStatementsAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlReports As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents ddlReportsType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblReportsSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReportsSubjectG As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportsSubjectPO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblReportPDFFName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReportPDFFNameG As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportPDFFNamePO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblReportMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReportMessageG As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportMessagePO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlReportAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlPaymentR As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblPaymentRSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPaymentRSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPaymentRMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPaymentRMessage As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlPaymentAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Hidden fields send their string value back to the server on each postback, so client script
    ''' and server code can share state between requests.
    ''' </summary>
    Protected WithEvents txtpnl As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCurrentTab As Global.System.Web.UI.WebControls.HiddenField

    Private designerPlaceholderDeclaration As System.Object

End Class
