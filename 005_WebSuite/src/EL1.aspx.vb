Imports BQTimeLock2017Netx64
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Services

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Each field is filled in by the page's generated class, which sets the protected field whose
    ''' name matches the control's ID in the markup. A renamed field or ID leaves the field as
    ''' Nothing, and a mismatched type fails when the page builds its controls. Keep these Protected
    ''' so the generated subclass can assign them.
    ''' </summary>
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkWorkFlow As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAttachFiles As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these controls. Assigning a different control to a
    ''' WithEvents field moves those handlers to the new control.
    ''' </summary>
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSubmit As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkApprove As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkFind As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReturn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL5 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkFilters As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowTotals As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowControlUnits As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMatchByName As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblRows As System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkClear As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkChange As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton

    '************ Panel Selection Objets  *******************
    Protected WithEvents pnlSelection As System.Web.UI.WebControls.Panel
    Protected WithEvents LnkEmpProjFilters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblViewBy As System.Web.UI.WebControls.Label
    Protected WithEvents lblEmpProj As System.Web.UI.WebControls.Label
    Protected WithEvents cmbViewBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtEmpProj As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstcmbEmp1 As System.Web.UI.WebControls.Image
    ''' <summary>
    ''' HtmlGenericControl fields need an element with runat="server" and the same ID; a plain HTML
    ''' element in the markup is not bound.
    ''' </summary>
    Protected WithEvents pnlinnerSelection As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblPeriod As System.Web.UI.WebControls.Label
    Protected WithEvents lblPeriodIncl As System.Web.UI.WebControls.Label
    Protected WithEvents cmbPeriod As System.Web.UI.WebControls.DropDownList
    Protected WithEvents periodIncludingDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents ddApplyFilters As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDateFromEL As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDateToEL As System.Web.UI.WebControls.TextBox
    Protected WithEvents divLink As System.Web.UI.HtmlControls.HtmlAnchor
    ''' <summary>
    ''' Paging and row handling for this grid depend on it keeping this DataGrid type; changing it
    ''' to a GridView in the markup also requires changing this declaration.
    ''' </summary>
    Protected WithEvents gridEL As System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnlEdit As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTEDate As System.Web.UI.WebControls.Label
    Protected WithEvents txtNewDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEmpProj2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtEmpProj2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstcmbEmp2 As System.Web.UI.WebControls.Image
    Protected WithEvents lnkEmpProj2Filters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblExpenseID As System.Web.UI.WebControls.Label
    Protected WithEvents txtExpense As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstExpense As System.Web.UI.WebControls.Image
    Protected WithEvents lnkExpenseFilters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblUnits As System.Web.UI.WebControls.Label
    Protected WithEvents txtUnits As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCost As System.Web.UI.WebControls.Label
    Protected WithEvents txtForeignCost As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCost As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblmu As System.Web.UI.WebControls.Label
    Protected WithEvents txtMU As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblchgAmt As System.Web.UI.WebControls.Label
    Protected WithEvents txtchgAmt As System.Web.UI.WebControls.TextBox

    Protected WithEvents lblELDescription As System.Web.UI.WebControls.Label
    Protected WithEvents txtELDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCostAmt As System.Web.UI.WebControls.Label
    Protected WithEvents txtCostAmt As System.Web.UI.WebControls.TextBox

    Protected WithEvents lblCreditCard As System.Web.UI.WebControls.Label
    Protected WithEvents ddCreditCard As System.Web.UI.WebControls.DropDownList

    ' Controls for memos
    Protected WithEvents pnlMemo As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents memoTimeStamp As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents txtELMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkShowELMemoOnInvoice As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowELMemoOnJournal As System.Web.UI.WebControls.CheckBox
    Protected WithEvents hdnFromHome As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnELMoreSectionState As System.Web.UI.WebControls.HiddenField

#End Region

    Private objCustomUIExpenseLog As clsCustomFields

    ''' <summary>
    ''' Builds objCustomUIExpenseLog again on every request, first load and postback alike. Init
    ''' runs before Page_Load, so the object is ready for the rest of the page cycle. It holds the
    ''' six custom text boxes, the module name "Expense Log" and whether this request is a postback.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        objCustomUIExpenseLog = New clsCustomFields
        With objCustomUIExpenseLog
            ' The boxes go to clsCustomFields as one array, in the order TxtCstm1 through
            ' TxtCstm6.
            .CustomTextBoxes = New TextBox() {TxtCstm1, TxtCstm2, TxtCstm3, TxtCstm4, TxtCstm5, TxtCstm6}
            .CustomModuleID = "Expense Log"
            .IsPagePostBack = Page.IsPostBack
        End With
    End Sub

    ''' <summary>
    ''' Security, settings and custom labels on the first load (in the time card's order), then the
    ''' user's last view and its list; a postback from the search box runs the search.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, first load and postback, before any other work in Page_Load.
        gp_HandleSessionTimeout(ViewState)
        If Not Page.IsPostBack Then
            ' These session values are written only on the first load; postbacks leave whatever
            ' the session already holds.
            Session("ReturnURL") = "TimeExpense/EL1.aspx"
            Session("ViewMode") = "View"
            ' The drop-downs are filled only here, on the first load; postbacks do not rebuild
            ' their items.
            gp_FillNumofGridRowsDropdown(ddRows)
            gp_FillDateRangeOptionsTimeExp(cmbPeriod)
            gp_FillTimeExpenseMoreFiltersOptions(ddApplyFilters, "EL")
            fp_GetExpenseLogUserSecurity(Session("gs_UserID"))
            fp_GetOtherSettings()
            fp_GetCustomLabelAndTypes_CustomFields()
        End If
        ' A new page object serves each request, so this is rebuilt every time. Appending "" turns
        ' a missing session value into an empty string, so the comparison never meets Nothing.
        ' Only the exact text "JET" selects MSAccess; any other value, or none, selects SQL.
        obj_GetDataTable = New AJAXEngine.GetDataTables(Session("cnGlobal"), If(Session("gs_DataProvider") & "" = "JET", BQENUMS.BQWS_DataBaseType.MSAccess, BQENUMS.BQWS_DataBaseType.SQL))
        ' CBool of an unset session value gives False, so the property is False unless the session
        ' holds a true value.
        obj_GetDataTable.ProjectManagerSecurity = CBool(Session("gi_ELAllow_RUD_ProjMgrOnly"))
        ' This block runs after obj_GetDataTable is assigned above. fp_Refresh(0) opens page index
        ' 0, where lnkReturn_Click passes the grid's current page index instead.
        If Not Page.IsPostBack Then
            fp_GetLastUserInfo()
            fillCheckNumbers()
            fp_Refresh(0)
        ElseIf Request.Form(postEventSourceID) = "cmdSearch_Click" Then
            cmdSearch_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub gridEL_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridEL.Init
        ' Columns and formats pair by position: zero-based column 7 gets "Unit", 8 gets "Rate",
        ' and 9, 10 and 15 get "Amount". Adding or moving a column in the markup shifts these
        ' indexes, so a format would land on the wrong column. This runs at the grid's Init,
        ' before any data binding.
        gf_ApplyDecimalFormatterToGridColumn(New Object() {gridEL.Columns(7), gridEL.Columns(8), gridEL.Columns(9), gridEL.Columns(10), gridEL.Columns(15)}, New Object() {"Unit", "Rate", "Amount", "Amount", "Amount"}, False)
    End Sub

    ''' <summary>Select-all in the header; per row the delete confirmation and right, and no edit or delete of a billed entry without the right to edit billed entries.</summary>
    Private Sub gridEL_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridEL.ItemDataBound
        ' Only the header and the Item, AlternatingItem and SelectedItem rows are changed.
        ' EditItem, Footer, Pager and Separator rows bind unchanged.
        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim lo_Header As CheckBox = e.Item.FindControl("chkSelectHeader")
                ' The null check skips a header that has no chkSelectHeader. The script gets the
                ' header box's client ID and the name chkSelected that each row's box uses.
                If lo_Header IsNot Nothing Then lo_Header.Attributes.Add("onclick", "javascript:selectAllChk('" & lo_Header.ClientID & "','chkSelected','gridEL',3)")
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem
                Dim lo_Delete As LinkButton = e.Item.FindControl("imgDeleteButton")
                ' The confirm call is built per row with that row's chkSelected client ID. When
                ' the script returns false, the click does not post back.
                lo_Delete.Attributes.Add("onclick", "javascript: return gfConfirm('" & CType(e.Item.FindControl("chkSelected"), CheckBox).ClientID & "');")
                ' The delete button is enabled only when giELAllowDelete converts to True.
                lo_Delete.Enabled = CBool(Session("giELAllowDelete"))
                ' A row counts as billed when hdnTransactionID holds any text. For a billed row
                ' without billed-edit rights, both buttons show a message and return false, so no
                ' postback happens. Assigning the delete onclick replaces the confirm added above
                ' rather than adding to it.
                If CType(e.Item.FindControl("hdnTransactionID"), HiddenField).Value <> "" AndAlso Session("gi_ELAllowBilledEdit") = False Then
                    CType(e.Item.FindControl("imgEdit"), LinkButton).Attributes.Add("onclick", "Javascipt:showMessageOnBilledEntries('edit');return false;")
                    lo_Delete.Attributes("onclick") = "Javascipt:showMessageOnBilledEntries('delete');return false;"
                End If
        End Select
    End Sub

    Private Sub gridEL_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridEL.SelectedIndexChanged
        ' Selecting a row loads that entry's details through GetExpenseEntryDetails.
        GetExpenseEntryDetails("")
    End Sub

    Private Sub gridEL_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridEL.DeleteCommand
        ' fp_DeleteEL is called only after this row's chkSelected is set, so the clicked row is
        ' checked when it runs. Other rows keep the checked state they posted back with.
        CType(e.Item.FindControl("chkSelected"), CheckBox).Checked = True
        fp_DeleteEL()
    End Sub

    Private Sub lnkReturn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkReturn.Click
        ' Hides the edit panel, then refreshes at CurrentPageIndex, so the list reopens on the
        ' page the user left rather than the first page.
        fp_HideEditPanel(True)
        fp_Refresh(gridEL.CurrentPageIndex)
    End Sub

    ''' <summary>The classification picker opens the list of classifications.</summary>
    Private Sub fp_PopulateClassification()
        ' The click first runs SwapListMatch on the image itself. It then calls GetFullList with
        ' divFullList as the container, and names txtClassification both in the query string and
        ' as the last argument.
        lstClassification.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=el&txtBx=31&ReqObj=0&reqtextbxName=txtClassification&flts=false','divFullList','txtClassification');")
    End Sub

    Private Sub fp_ControlAttributes()
        ' The help link's href is replaced with a script call for the Expense Log list topic, so a
        ' click runs DisplayHelp instead of navigating.
        lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Expense_Log_List.htm','false')")
    End Sub

End Class
