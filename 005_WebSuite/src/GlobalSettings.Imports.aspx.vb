Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Public Class GlobalSettings
    Inherits BasePage


End Class
