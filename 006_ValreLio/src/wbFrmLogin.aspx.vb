Imports System.Web

''' <summary>
''' Entry page reached without the calling application's parameters.
''' </summary>
Public Class wbFrmLogin
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' It still connects to the report centre, but it only writes a message. No report runs here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call gp_ConnectToReportCenter()
        HttpContext.Current.Response.Write("Report Center Application needs be called by another application - Report Center Params are either missing or incorrect")
    End Sub

End Class
