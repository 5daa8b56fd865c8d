' Lists the active accounts of three account types in a grid and opens the matching register when
' a row is selected. Page_Load applies the same session, edition and permission gates as the other
' register pages, with three permission flags here, and fills the grid only on the first request;
' the selection handler then reads the chosen row's ID and type cells and redirects by type.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class UseRegister
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("../../default.aspx")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If (Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If
        ' Access is refused only when all three permissions are False; any one of them is enough.
        If Session("MainSecurity_AccountPayable") = False AndAlso Session("MainSecurity_AccountReceivable") = False AndAlso Session("MainSecurity_BankAccountJournal") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        ' Binding only on the first request keeps the grid's rows and selection stable across the
        ' postback that raises SelectedIndexChanged.
        If Not Page.IsPostBack Then
            fp_AddAccountRegisterMenuItems()
        End If
    End Sub

    Protected Sub fp_AddAccountRegisterMenuItems()
        Dim strSQL As String
        Dim rs As DataTable

        Try


            strSQL = "SELECT AccountID,AccountName,AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            ' Rows come grouped by account type ID in descending order, so each type's accounts
            ' appear together.
            strSQL += "WHERE (AccountList.AccountTypeID=0 OR AccountList.AccountTypeID=1 OR AccountList.AccountTypeID=2) AND (AccountList.IsInActive=0) ORDER BY AccountList.AccountTypeID DESC ;"
            rs = gf_GetDataTable2(Context.Session.Item("cnGlobal"), strSQL, True)
            If Not rs Is Nothing Then
                gridUseRegister.DataSource = rs
                gridUseRegister.DataBind()


            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    Private Sub gridUseRegister_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUseRegister.SelectedIndexChanged

        ' Cells are located by column name through gp_GetCellIndex, so reordering grid columns
        ' does not break this lookup.
        Dim acctID As String = gridUseRegister.SelectedRow.Cells(gp_GetCellIndex(gridUseRegister, "AccountID")).Text
        Dim acctType As String = gridUseRegister.SelectedRow.Cells(gp_GetCellIndex(gridUseRegister, "AccountTypeName")).Text
        Dim strRedirectURL As String = ""

        ' Matching is exact and case-sensitive; a type name outside these three leaves the URL
        ' empty.
        Select Case acctType
            Case "Bank"
                strRedirectURL = "BankRegister.aspx?acctID=" + Uri.EscapeDataString(acctID)
            Case "Accounts Receivable"
                strRedirectURL = "AccountReceivableRegister.aspx?acctID=" + Uri.EscapeDataString(acctID)
            Case "Accounts Payable"
                strRedirectURL = "AccountPayableRegister.aspx?acctID=" + Uri.EscapeDataString(acctID)
        End Select
        Response.Redirect(strRedirectURL, True)

    End Sub
End Class
