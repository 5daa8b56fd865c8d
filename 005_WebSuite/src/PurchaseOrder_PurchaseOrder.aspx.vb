' Declares a partial page class, derived from BasePage, holding one shared field.
Imports System.Data.SqlClient
Imports WebChartFX
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' One value shared by every instance and request, starting as boxed zero.
    ''' </summary>
    Private Shared chkValidation As Object = 0

End Class
