#Region "IMPORTS"
Imports System.Data.OleDb
Imports BQA.DateFormat
Imports BQA.Validation
Imports System.Math
Imports System.Drawing.Color
Imports System.Web.UI.WebControls

Imports BQTime.AccessControl
Imports BQTime.DataAccess
Imports BQTime.Security
Imports BQTime.Utility
Imports BQTime.ErrorHandler
Imports BQTime.Utility.DateFormat
Imports BQTime.Utility.Validation
Imports BQTime.Configuration
Imports BQTime.Diagnostics
Imports System.Web.UI.HtmlControls

#End Region

Partial Public Class Reviewer
    Inherits BasePage

#Region "  Variable Declarations  "
    ''' <summary>
    ''' This is the column fp_SortDefaultView sorts by; when it is empty, the table keeps its
    ''' current order.
    ''' </summary>
    Private fs_sortField As String

#End Region

#Region "Paging events..."
    ''' <summary>
    ''' The page's rows come from the first source present: the sorted SQL, then the cached table in
    ''' CurrentList, then the unsorted SqlSelect_Reviewer. Because sorting always stores
    ''' SqlSelect_Sorted, a sorted list is read again from the database on paging even when a cached
    ''' table exists.
    ''' </summary>
    Private Sub grdReviewer_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grdReviewer.PageIndexChanged
        Try
            If Not ViewState("SqlSelect_Sorted") Is Nothing Then
                ' gf_GetDataTable receives the new page index, the rows per page from ddRows and
                ' the session record cap.
                f_DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), CType(ViewState("SqlSelect_Sorted"), String), e.NewPageIndex, CType(ddRows.SelectedValue, Short), CType(Session("MaximumRecords"), Integer), False)
            ElseIf Not ViewState("CurrentList") Is Nothing Then
                f_DT = CType(ViewState("CurrentList"), DataTable)
            Else
                f_DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), CType(ViewState("SqlSelect_Reviewer"), String), e.NewPageIndex, CType(ddRows.SelectedValue, Short), CType(Session("MaximumRecords"), Integer), False)
            End If

            ' The page index is set before binding. The type, vendor bill and attachment images
            ' and the totals are then redone for the new rows, and the selection is cleared
            ' because its row index belonged to the previous page.
            grdReviewer.CurrentPageIndex = e.NewPageIndex
            gp_BindGrid(grdReviewer, f_DT)
            gp_BindSubmitImages(f_DT, grdReviewer, True)

            fp_BindTypeImages()
            fp_Bind_VendorBillImage()
            fp_Bind_LinkFileImage()
            fp_AssignTotals(grdReviewer.PageCount, grdReviewer.CurrentPageIndex)
            grdReviewer.SelectedIndex = -1
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

#Region "Sorting events..."

    ''' <summary>
    ''' Rebuilds f_DT in the order of fs_sortField. While fp_toggle is True the order is descending,
    ''' and each call with a sort field flips fp_toggle, so successive calls alternate. ToTable
    ''' copies the rows in view order and the grid's data source is cleared, so the grid has to be
    ''' bound again to show the new order.
    ''' </summary>
    Private Sub fp_SortDefaultView()
        Dim dvSource As DataView = Nothing

        dvSource = Nothing
        dvSource = f_DT.DefaultView()
        If fs_sortField <> "" Then
            dvSource.Sort = ""
            If fp_toggle Then
                dvSource.Sort = fs_sortField & " DESC "
            Else
                dvSource.Sort = fs_sortField & " ASC "
            End If
            fp_toggle = Not fp_toggle
        End If

        grdReviewer.DataSource = Nothing
        f_DT = Nothing
        f_DT = dvSource.ToTable()

    End Sub

    ''' <summary>
    ''' Clicking the column sorted last flips its direction, and any other column starts ascending.
    ''' For example, Date gives Date ASC, Date again gives Date DESC, and then Units gives Units
    ''' ASC.
    ''' </summary>
    Private Sub grdReviewer_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grdReviewer.SortCommand
        Dim ls_SortField As String
        Try
            If ViewState("Reviewer_LastSortField") = e.SortExpression.ToString Then
                If ViewState("Reviewer_LastSortOrder") = "ASC" Then
                    ls_SortField = e.SortExpression.ToString + " DESC"
                    ViewState("Reviewer_LastSortOrder") = "DESC"
                Else
                    ls_SortField = e.SortExpression.ToString + " ASC"
                    ViewState("Reviewer_LastSortOrder") = "ASC"
                End If
            Else
                ls_SortField = e.SortExpression.ToString + " ASC"
                ViewState("Reviewer_LastSortOrder") = "ASC"
            End If
            ' The ORDER BY and a closing semicolon are appended to SqlSelect_Reviewer, so that
            ' statement must end where an ORDER BY can follow; paging reads this sorted form first
            ' from now on.
            ViewState("ReviewerOrderBy") = " ORDER BY " + ls_SortField
            ViewState("SqlSelect_Sorted") = ViewState("SqlSelect_Reviewer") & ViewState("ReviewerOrderBy") & ";"

            ' A cached list is sorted in memory through its DefaultView; without one, the current
            ' page is read again in the new order.
            If Not ViewState("CurrentList") Is Nothing Then
                f_DT = CType(ViewState("CurrentList"), DataTable)
                'Sort the temp datatable that stores all the record 
                f_DT.DefaultView.Sort = ls_SortField
            Else
                f_DT = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), CType(ViewState("SqlSelect_Sorted"), String), grdReviewer.CurrentPageIndex, CType(ddRows.SelectedValue, Short), CType(Session("MaximumRecords"), Integer), False)
            End If

            ' The field is recorded only after the direction is chosen, so the comparison above
            ' sees the previous click.
            ViewState("Reviewer_LastSortField") = e.SortExpression.ToString

            gp_BindGrid(grdReviewer, f_DT)
            gp_BindSubmitImages(f_DT, grdReviewer, True)

            fp_BindTypeImages()
            fp_Bind_VendorBillImage()
            fp_Bind_LinkFileImage()
            fp_AssignTotals(grdReviewer.PageCount, grdReviewer.CurrentPageIndex)
            grdReviewer.SelectedIndex = -1
            txtFrom.Focus()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The selected index, not the row count, is saved under NUMBER_OF_ROWS_REVIEWER for the user.
    ''' The list goes back to page 0 because the old page number can lie past the new page count.
    ''' </summary>
    Protected Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddRows.SelectedIndexChanged
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "NUMBER_OF_ROWS_REVIEWER", ddRows.SelectedIndex, True, UCase(Session("gs_UserID")), False)
        grdReviewer.SelectedIndex = -1
        grdReviewer.CurrentPageIndex = 0
        fp_PopulateTEReviewerGrid(0, False)
    End Sub

    ''' <summary>
    ''' Adds one ID to the list kept for its entry type and action and returns the whole list so
    ''' far, each item followed by a comma: {guid {id}} when the provider is JET, '{id}' for any
    ''' other. For example, approving expenses A then B on SQL returns '{A}', and then '{A}','{B}',.
    ''' Time and Expense keep separate lists for every action, billed and unbilled included. The
    ''' lists are Static locals of an instance method, so they last as long as this page object. Any
    ''' other type or action returns an empty string and changes no list.
    ''' </summary>
    Private Function ff_getSelectedTEID(ByVal ls_SelectedList As String, ByVal strType As String, ByVal approvalType As mdlGProc.ApprovalTypes) As String
        Static gs_ListForApprove As String = String.Empty
        Static gs_ListForReject As String = String.Empty
        Static gs_ListForUnapprove As String = String.Empty
        Static gs_ExpenseListForApprove As String = String.Empty
        Static gs_ExpenseListForReject As String = String.Empty
        Static gs_ExpenseListForUnapprove As String = String.Empty
        Static gs_ListForBilledFinal As String = String.Empty
        Static gs_ListForUnbilledFinal As String = String.Empty
        Static gs_ListForBilled As String = String.Empty
        Static gs_ListForUnbilled As String = String.Empty

        Select Case strType
            Case "Expense"
                Select Case approvalType
                    Case mdlGProc.ApprovalTypes.APPROVE
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ExpenseListForApprove = gs_ExpenseListForApprove + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ExpenseListForApprove = gs_ExpenseListForApprove + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ExpenseListForApprove
                    Case mdlGProc.ApprovalTypes.REJECT
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ExpenseListForReject = gs_ExpenseListForReject + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ExpenseListForReject = gs_ExpenseListForReject + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ExpenseListForReject
                    Case mdlGProc.ApprovalTypes.UNAPPROVE
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ExpenseListForUnapprove = gs_ExpenseListForUnapprove + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ExpenseListForUnapprove = gs_ExpenseListForUnapprove + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ExpenseListForUnapprove
                    Case mdlGProc.ApprovalTypes.Billed
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForBilled = gs_ListForBilled + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForBilled = gs_ListForBilled + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForBilled
                    Case mdlGProc.ApprovalTypes.UnBilled
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForUnbilled = gs_ListForUnbilled + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForUnbilled = gs_ListForUnbilled + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForUnbilled
                End Select
            Case "Time"
                Select Case approvalType
                    Case mdlGProc.ApprovalTypes.APPROVE
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForApprove = gs_ListForApprove + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForApprove = gs_ListForApprove + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForApprove
                    Case mdlGProc.ApprovalTypes.REJECT
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForReject = gs_ListForReject + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForReject = gs_ListForReject + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForReject
                    Case mdlGProc.ApprovalTypes.UNAPPROVE
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForUnapprove = gs_ListForUnapprove + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForUnapprove = gs_ListForUnapprove + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForUnapprove
                    Case mdlGProc.ApprovalTypes.Billed
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForBilledFinal = gs_ListForBilledFinal + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForBilledFinal = gs_ListForBilledFinal + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForBilledFinal
                    Case mdlGProc.ApprovalTypes.UnBilled
                        If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                            gs_ListForUnbilledFinal = gs_ListForUnbilledFinal + "{guid {" + ls_SelectedList + "}},"
                        Else
                            gs_ListForUnbilledFinal = gs_ListForUnbilledFinal + "'{" + ls_SelectedList + "}',"
                        End If
                        Return gs_ListForUnbilledFinal
                End Select
        End Select
        Return String.Empty
    End Function

#Region "Approve Events..."
    Protected Sub lnkApprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkApprove.Click

        fp_ApproveTEEL()

    End Sub
    Private Sub lnkUnApprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUnApprove.Click

        fp_UnApproveTEEL()

    End Sub
    ''' <summary>
    ''' Refresh returns to the first page and lists the entries again before the display settings
    ''' are saved.
    ''' </summary>
    Protected Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        grdReviewer.CurrentPageIndex = 0

        fp_PopulateTEReviewerGrid(0, True)
        fp_SaveDisplaySettings()
    End Sub
    Protected Sub lnkSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSubmit.Click
        fp_SubmitAll()
    End Sub

    ''' <summary>
    ''' The page starts from the user's time and expense rights, the saved rows per page, the
    ''' views named with the custom labels and the user's last selection, then lists the entries.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' If the session's stored ID does not match the current session ID, the user gets the
        ' timeout message and Response.End stops the request, so nothing below runs.
        gp_HandleSessionTimeout(ViewState)
        If Session("ID") <> Session.SessionID Then
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Val of the session value with an empty string appended gives 0 when MaximumRecords is
        ' not set.
        fs_MaxRecords = Val(Session("MaximumRecords") & "")
        ' Everything below runs only on the first load, in order: rights first, then the
        ' rows-per-page list and saved settings, then the view names before the last selection and
        ' From/To lists, with the grid filled last.
        If Page.IsPostBack Then Exit Sub
        fp_GetTimeCardUserSecurity(Session("gs_UserID"))
        fp_GetExpenseLogUserSecurity(Session("gs_UserID"))
        gp_FillNumofGridRowsDropdown(ddRows)
        fp_GetReviewerSettings()
        fp_SetCustomLabelsViewBy()
        fp_GetLastUserInfo()
        fp_FillFromToCombos()
        fp_setListAttributes()
        fp_PopulateTEReviewerGrid(0, True)
    End Sub

    ''' <summary>
    ''' Names the views with the company's custom labels, as the list code compares the item text
    ''' with them; views 3, 4, 6 and 10 pick from cmbFrom and cmbTo.
    ''' </summary>
    Private Sub fp_SetCustomLabelsViewBy()
        Dim E As String = Session("gs_Employee_CusLabels_0"), V As String = Session("VNDRCustonLabel")
        Dim P As String = Session("gs_Project_CusLabels_0"), C As String = Session("Client_CustomLabel")
        ' These texts must match those ff_getELQuery compares against: a label plus s or Groups,
        ' and the literals Approved By and Class.
        Dim ls_Views() As String = {"All " & E & "s and " & V & "s", E & "s Only", V & "s Only", E & " Groups", V & " Groups", P & "s", P & " Groups", C & "s", C & " Groups", "Approved By", "Class"}
        ' The old index is kept across the rebuild, with -1 (nothing selected) becoming 0, the All
        ' view.
        Dim li_Selected As Integer = Math.Max(cmbViewBy.SelectedIndex, 0)
        cmbViewBy.Items.Clear()
        For Each ls_View As String In ls_Views
            cmbViewBy.Items.Add(ls_View)
        Next
        cmbViewBy.SelectedIndex = li_Selected
    End Sub

    ' The attachment column (25) shows while a row of the page has linked files; the rows get
    ' their icons as they bind.
    Private Sub fp_Bind_LinkFileImage()
        ' HasLinkedFiles is compared as text with -1; with no table, or no matching row, the
        ' column is hidden.
        grdReviewer.Columns(25).Visible = f_DT IsNot Nothing AndAlso f_DT.Select("Convert(HasLinkedFiles, 'System.String') = '-1'").Length > 0
    End Sub

    ' A period works out its dates from today; All takes every date (the open range of the time
    ' and expense lists), and Custom keeps the dates typed.
    Private Sub cmbPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPeriod.SelectedIndexChanged
        ' Index 0 sets 1/1/1900 to 1/1/2099. Named periods start both ends at today and pass them
        ' through gp_selStaticDate before they are shown as short dates.
        If cmbPeriod.SelectedIndex = 0 Then
            txtDateFrom.Text = gf_ConvertDateToString("1", "1", "1900")
            txtDateTo.Text = gf_ConvertDateToString("1", "1", "2099")
        ElseIf cmbPeriod.SelectedItem.Text <> "Custom" Then
            Dim ld_From As Date = Today, ld_To As Date = Today
            gp_selStaticDate(cmbPeriod.SelectedItem.Text, ld_From, ld_To)
            txtDateFrom.Text = ld_From.ToShortDateString
            txtDateTo.Text = ld_To.ToShortDateString
        End If
        ' Every period change, Custom included, reloads from page 0 with the dates now in the
        ' boxes and saves the display settings.
        fp_PopulateTEReviewerGrid(0, True)
        fp_SaveDisplaySettings()
    End Sub

    ' The From/To pick lists follow the filters.
    Private Sub chkFilters_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilters.CheckedChanged
        fp_FillFromToCombos()
        fp_setListAttributes()
        fp_PopulateTEReviewerGrid(0, True)
    End Sub

    Private Sub lnkShowFilters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkShowFilters.Click
        PanelMoreFilters.Visible = Not PanelMoreFilters.Visible
    End Sub

    ' Each header cell tells its column's name.
    Private Sub grdReviewer_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grdReviewer.ItemCreated
        If e.Item.ItemType = ListItemType.Header Then
            ' Math.Min keeps the loop inside both the cells and the columns collections, so a
            ' header with more or fewer cells than columns raises no index error.
            For li As Integer = 0 To Math.Min(e.Item.Cells.Count, grdReviewer.Columns.Count) - 1
                e.Item.Cells(li).ToolTip = grdReviewer.Columns(li).HeaderText
            Next
        End If
    End Sub

    ' A row's memo link opens its memo (column Memo22) for editing; lnkSaveMemo writes it back.
    Private Sub grdReviewer_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grdReviewer.ItemCommand
        ' Only the Memo command is handled; all other commands leave at once.
        If e.CommandName <> "Memo" Then Exit Sub
        ' The ID and type are kept in hidden fields so that lnkSaveMemo_Click, on a later
        ' post-back, knows which row and which table to update.
        hdnTEELID.Value = e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ID")).Text
        hdnType.Value = CType(e.Item.FindControl("LBLType"), Label).Text
        ' An empty cell renders as &nbsp;, which HtmlDecode turns into Chr(160); removing that
        ' character and trimming makes an empty memo show as an empty box.
        txtMemo.Text = HttpUtility.HtmlDecode(e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "Memo22")).Text).Replace(Chr(160), "").Trim
        pnlMemo.Visible = True
    End Sub

    Private Sub lnkSaveMemo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSaveMemo.Click
        Try
            ' Type Time updates TimeEntry and any other type updates ExpenseLog. OleDb parameters
            ' are positional, so they are added in the order of the question marks: memo, flag,
            ' ID.
            Dim ls_SQL As String = If(hdnType.Value = "Time", "UPDATE TimeEntry SET TEMemo = ?, TEMemoExists = ? WHERE TEID = ?", "UPDATE ExpenseLog SET ELMemo = ?, ELMemoFlag = ? WHERE ELID = ?")
            Using cmd As New OleDbCommand(ls_SQL, CType(Session("cnGlobal"), OleDbConnection))
                cmd.Parameters.AddWithValue("Memo", txtMemo.Text.Trim)
                ' The flag is 0 for a blank memo and -1 otherwise, so clearing a memo also clears
                ' its flag.
                cmd.Parameters.AddWithValue("Flag", If(txtMemo.Text.Trim = "", 0, -1))
                ' New Guid throws on a value that is not a GUID; the catch below then logs the
                ' error, the panel stays open and nothing is written.
                cmd.Parameters.AddWithValue("ID", New Guid(hdnTEELID.Value))
                ' The session's shared connection is opened only if it is not already open.
                If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
            pnlMemo.Visible = False
            ' The current page is listed again so the row shows the saved memo.
            fp_PopulateTEReviewerGrid(grdReviewer.CurrentPageIndex, False)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

End Class
