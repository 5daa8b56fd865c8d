#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Math
Imports System.Web.UI.HtmlControls
#End Region
Partial Public Class APWriteChecks
    Inherits BasePage

#Region "Page Independent Variables"




































    '*** accounts tab

    '*** items tab

#Region "Discount popup dialog"




#End Region
    ''' <summary>
    ''' A new page instance is built for every request. The adapters and datasets below therefore
    ''' start as Nothing on each postback and must be filled again in the request that uses them.
    ''' </summary>

    Dim da_CheckDetails As OleDbDataAdapter



    Dim ls_PreviousPayee As String
    Dim ls_PreviousBankAccount As String


    ''' <summary>
    ''' This table is Nothing until a new DataTable is assigned in the current request.
    ''' </summary>
    Dim dt_Discount As DataTable
    Dim da_DiscountAPTD As OleDbDataAdapter
    Dim da_DiscountAPTT As OleDbDataAdapter





#End Region





























#Region "Page Dependent Variables"

    ''' <summary>
    ''' These flags are False on every new request until set during that request. Friend makes
    ''' fbAllowRead and fs_PayID readable by other types in the same assembly.
    ''' </summary>
    Friend fbAllowRead As Boolean
    Dim fbAllowAddNew As Boolean
    Dim fbAllowUpdate As Boolean
    Dim fbAllowDelete As Boolean
    Dim fbAllowDiscount As Boolean
    ''' <summary>
    ''' A DateTime field left unset holds DateTime.MinValue, not Nothing. Compare it against that
    ''' value rather than testing for Nothing.
    ''' </summary>
    Dim f_dtLastRefreshed As DateTime
    ''' <summary>
    ''' Decimal keeps currency amounts exact; a sum such as 0.1 + 0.2 gives 0.3, which Double would
    ''' not.
    ''' </summary>
    Dim fd_payamt As Decimal
    Dim f_dtLastRefreshedAccounts As DateTime

    Dim fi_transtype As Integer
    ''' <summary>
    ''' Shared makes this one value for the whole application, not one per page. Every user and
    ''' every concurrent request reads and writes the same flag. It keeps its value across postbacks
    ''' and returns to False only when the application restarts.
    ''' </summary>
    ''' <summary>
    ''' This table is Nothing on each request until it is created.
    ''' </summary>
    Dim ldt_Discount As DataTable


#End Region

End Class
