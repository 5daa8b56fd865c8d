' Shows a grid of posted, approved, reimbursable expense-log rows, optionally limited to one
' vendor bill, and lets the user tick rows to exclude before closing. Page_Load fills the grid on
' the first request when the query string has FromPayVB=true and a reimburVBID. Paging and sorting
' reload the rows through fp_GetRembExpense, using the bill ID kept in ViewState. Ticked ELIDs are
' kept as an ArrayList of strings in ViewState across grid pages and saved to Session on OK, and
' fp_CheckExcludedELIds applies them to each freshly loaded table before binding. Footer totals
' are added up in ViewState while rows bind and are zeroed before each bind.
Imports System.Collections
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Data
Imports System.Data.OleDb

Public Class APExpenseDetails
    Inherits BasePage

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents divItems As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkOK As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents grdExpenseDetails As System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Holds the expense rows for the current request only; each fp_GetRembExpense call rebuilds
    ''' it, because page fields are not kept across postbacks.
    ''' </summary>
    Private f_dtExplog As New DataTable
    Private fs_ELID As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'TimeOut Issue
        If (Session("ID") <> Session.SessionID) Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If Not Page.IsPostBack Then
            If Not Request.QueryString("FromPayVB") Is Nothing Then
                If Request.QueryString("FromPayVB") = "true" Then
                    If Not Request.QueryString("reimburVBID") Is Nothing Then
                        ' Toggle starts True, so the first sort click flips it to False and sorts
                        ' descending.
                        ViewState("Toggle") = True
                        ViewState("reimburVBID") = Request.QueryString("reimburVBID")
                        fp_GetRembExpense(Request.QueryString("reimburVBID"))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the query, loads it into f_dtExplog, marks excluded rows, then binds the grid either
    ''' directly or through a sorted view. Any error is logged and not rethrown, so the grid can be
    ''' left unbound.
    ''' </summary>
    Public Sub fp_GetRembExpense(Optional ByVal ls_VendorBillID As String = "", Optional ByVal sortExp As String = "")
        Dim gs_SqlString As String
        Dim sExpctype As String
        Dim dcol As Data.DataColumnCollection
        Dim newcol As Data.DataColumn
        Dim ls_NumberFormat As String
        Try
            gs_SqlString = ""
            ' Commas in the session number format become dots, e.g. "#,##0.00" becomes "#.##0.00";
            ' only the non-SQL FORMAT branch uses it.
            ls_NumberFormat = CStr(HttpContext.Current.Session("NumberFormat")).Replace(",", ".")

            ' The constant 0 gives every row an unticked Exclude value for the checkbox to bind
            ' to.
            gs_SqlString = "SELECT 0 as Exclude," _
                         & "ELID, " _
                         & "ELDate, " _
                         & "ProjectID, " _
                         & "EmployeeID, " _
                         & "ExpID, " _
                         & "ELDescription, " _
                         & "ELUnits, "

            ' The SQL provider rounds CostAmount to DecimalPlacesForAmounts, e.g. 3 units at 2.125
            ' with 2 places gives 6.38; the other provider returns FORMAT's text instead.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                gs_SqlString = gs_SqlString _
                & "ELCost,ROUND(CAST(ELUnits*ELCost AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") As CostAmount, ELMarkup, ELTaxFlag, ELChgAmt, ElPosted, ELBillable, "
            Else
                gs_SqlString = gs_SqlString _
                & "ELCost,FORMAT(ELUnits*ELCost,'" + ls_NumberFormat + "') As CostAmount, ELMarkup, ELTaxFlag, ELChgAmt, ElPosted, ELBillable, "
            End If

            gs_SqlString = gs_SqlString _
            & "ELBilled, " _
            & "ELTax1, " _
            & "ELTax2, " _
            & "ELMemo,ELMemoFlag, " _
            & "ELTax3, " _
            & "isSub, " _
            & "ELXtra, " _
            & "BRID,VendorBillID "

            ' Posted is stored as -1, and only rows with a non-zero, non-null Reimbursable flag
            ' and ApprovalStatus 2 are returned.
            gs_SqlString = gs_SqlString _
            & "FROM ExpenseLog " _
            & "WHERE  " _
            & "(Reimbursable<>0 AND  Reimbursable IS NOT NULL) AND (ELPosted = -1 ) AND (ApprovalStatus = 2) "


            If ls_VendorBillID <> "" Then
                Dim lg_VendorBillID As Guid = Guid.Empty
                ' If parsing fails, lg_VendorBillID stays Guid.Empty and the filter is still
                ' added, not skipped; each provider gets its own GUID literal syntax.
                Guid.TryParse(ls_VendorBillID, lg_VendorBillID)
                If Session("gs_DataProvider").ToUpper = "SQL" Then
                    gs_SqlString = gs_SqlString & " AND VendorBillID ='" & lg_VendorBillID.ToString() & "'"
                Else
                    gs_SqlString = gs_SqlString & "AND VendorBillID ={guid {" & lg_VendorBillID.ToString() & "}}"
                End If
            End If
            gs_SqlString = gs_SqlString & " ORDER BY ELDate;"

            ' Clears the old rows before the reference is replaced with the new table.
            If Not f_dtExplog Is Nothing Then f_dtExplog.Clear()
            f_dtExplog = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), gs_SqlString, True)

            ' Adds the column only when the query result lacks it, with a default of 0 so new rows
            ' start unticked.
            If Not f_dtExplog.Columns.Contains("Exclude") Then
                dcol = f_dtExplog.Columns
                newcol = dcol.Add("Exclude", System.Type.GetType("System.Boolean"))
                newcol.ReadOnly = False
                newcol.Unique = False
                newcol.DefaultValue = 0
            End If
            ' Marks the loaded rows unchanged before the exclusion flags are set on them.
            f_dtExplog.AcceptChanges()

            ' Totals must be zeroed before DataBind, because RowDataBound adds to whatever
            ' ViewState already holds.
            ResetViewStates()
            ' This runs after the reload and before binding, so the checkboxes show the exclusions
            ' kept in the session or chosen on other pages.
            fp_CheckExcludedELIds()

            '------sorting-------
            If sortExp <> "" Then
                Dim dsort As DataView = Nothing
                ' Sorting goes through the table's DefaultView, with an expression such as
                ' "[ELDate] DESC" built by the Sorting handler.
                dsort = f_dtExplog.DefaultView
                dsort.Sort = sortExp
                grdExpenseDetails.DataSource = Nothing
                grdExpenseDetails.DataSource = dsort
                grdExpenseDetails.DataBind()
            Else
                grdExpenseDetails.DataSource = f_dtExplog
                grdExpenseDetails.DataBind()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Checkbox states on the current page are saved before the page changes, because rebinding
    ''' replaces the rows and their checkboxes.
    ''' </summary>
    Private Sub grdExpenseDetails_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdExpenseDetails.PageIndexChanging
        ViewState("ExcludedELs") = fp_GetExcludedList()
        grdExpenseDetails.PageIndex = e.NewPageIndex
        fp_GetRembExpense(ViewState("reimburVBID"))
    End Sub

    ''' <summary>
    ''' Starts from the ViewState list, or from the Session list if ViewState has none. Each visible
    ''' row's ELID is removed and then re-added only if its box is ticked, so unticking works and
    ''' nothing is duplicated. Example: {A,B} with B unticked and C ticked on screen gives {A,C}.
    ''' </summary>
    Private Function fp_GetExcludedList() As ArrayList
        Dim XList As New ArrayList
        If ViewState("ExcludedELs") IsNot Nothing Then
            XList.AddRange(CType(ViewState("ExcludedELs"), ArrayList))
        ElseIf Session("ExcludedELs") IsNot Nothing Then
            XList.AddRange(CType(Session("ExcludedELs"), ArrayList))
        End If
        Dim xgvRow As GridViewRow
        Dim ls_ELID As String
        For AT = 0 To grdExpenseDetails.Rows.Count - 1
            xgvRow = grdExpenseDetails.Rows(AT)
            ' Reads the ELID from the text of the grid's ELID column, so that column must render
            ' the plain ID.
            ls_ELID = xgvRow.Cells(gp_GetCellIndex(grdExpenseDetails, "ELID")).Text
            XList.Remove(ls_ELID)
            If (CType(xgvRow.Cells(0).FindControl("chkExclude"), System.Web.UI.WebControls.CheckBox)).Checked = True Then
                XList.Add(ls_ELID)
            End If
        Next
        Return XList
    End Function

    Private Sub fp_CheckExcludedELIds()
        Try
            '----to show selected checkbox checked ---
            Dim rowELID() As DataRow
            Dim XList As ArrayList
            If Not f_dtExplog Is Nothing Then
                If (f_dtExplog.Rows.Count = 0) Then Return
                If Session("ExcludedELs") IsNot Nothing OrElse ViewState("ExcludedELs") IsNot Nothing Then
                    XList = New ArrayList
                    ' When both exist, the ViewState list wins over the Session list, because it
                    ' carries the latest choices from paging.
                    XList = CType(If(ViewState("ExcludedELs"), Session("ExcludedELs")), ArrayList)
                    For b = 0 To XList.Count - 1
                        rowELID = f_dtExplog.Select("ELID='" & XList.Item(b) & "'")
                        If rowELID.Length > 0 Then  ' found
                            ' Only the first matching row is marked, and -1 binds as a ticked
                            ' checkbox.
                            rowELID(0).Item("Exclude") = -1
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds up each data row's units, cost and charge labels, then writes the totals into the
    ''' footer, which binds after the data rows. A label whose text won't convert to Decimal throws,
    ''' and the exception is logged.
    ''' </summary>
    Private Sub grdExpenseDetails_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdExpenseDetails.RowDataBound
        Try
            Select Case e.Row.RowType
                Case DataControlRowType.DataRow, DataControlRowType.EmptyDataRow, DataControlRowType.Separator

                    ' ResetViewStates stores Integer 0, and late-bound += with a Decimal carries
                    ' the sum on as a Decimal.
                    Me.ViewState("TotalUnits") += CType(CType(e.Row.FindControl("lblUnits"), Label).Text, Decimal)
                    Me.ViewState("TotalCostAmount") += CType(CType(e.Row.FindControl("lblCostAmount"), Label).Text, Decimal)
                    Me.ViewState("TotalAmount") += CType(CType(e.Row.FindControl("lblELChgAmt"), Label).Text, Decimal)

                Case DataControlRowType.Footer
                    CType(e.Row.FindControl("lblTotalUnit"), Label).Text = FormatNumber(Me.ViewState("TotalUnits").ToString, gs_DecimalPlaces)
                    CType(e.Row.FindControl("lblTotalCostAmount"), Label).Text = FormatCurrency(Me.ViewState("TotalCostAmount").ToString, gs_DecimalPlaces)
                    CType(e.Row.FindControl("lblTotalELChgAmt"), Label).Text = FormatCurrency(Me.ViewState("TotalAmount").ToString, gs_DecimalPlaces)
                Case DataControlRowType.Pager
            End Select
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    Private Sub ResetViewStates()
        Me.ViewState("TotalUnits") = 0
        Me.ViewState("TotalCostAmount") = 0
        Me.ViewState("TotalAmount") = 0
        Me.ViewState("TotalCost") = 0
    End Sub

    ''' <summary>
    ''' Flips Toggle to alternate ASC and DESC on each click, brackets the column name for the
    ''' DataView, and reloads with the saved bill ID.
    ''' </summary>
    Private Sub grdExpenseDetails_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdExpenseDetails.Sorting
        ResetViewStates()
        Dim sortExpression As String = ""
        ViewState("Toggle") = Not (ViewState("Toggle"))
        If ViewState("Toggle") = True Then
            sortExpression = "[" + e.SortExpression + "]" & " ASC"
        Else
            sortExpression = "[" + e.SortExpression + "]" & " DESC"
        End If
        fp_GetRembExpense(ViewState("reimburVBID"), sortExpression)
    End Sub

    Private Sub APExpenseDetails_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Opens help on the client, and return false stops the link from posting back.
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Expense_Details_Accounts_Payable.htm',false);return false;")
    End Sub

    Private Sub fp_ExcludeRemExpenseDataTable()
        Try
            If Not f_dtExplog Is Nothing Then
                If (f_dtExplog.Rows.Count = 0) Then Return
                If fs_ELID <> "" Then
                    If fs_ELID <> "''" Then
                        Dim arrExcludeELIDs() As String = fs_ELID.Split(",")
                        Dim ELIDRow() As DataRow
                        For AT = 0 To arrExcludeELIDs.Length - 1
                            ELIDRow = f_dtExplog.Select("ELID=" & arrExcludeELIDs(AT).Replace("{", "").Replace("}", "").Replace("guid", "").Replace(",", ""))
                            If ELIDRow.Length > 0 Then
                                ELIDRow(0).Item("Exclude") = -1
                            End If
                        Next
                    End If
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    'EXCLUDE EXPENSE LOG
    Private Sub lnkOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOK.Click
        ' Rows on the current grid page are merged into the exclusions kept from other pages.
        Dim XList As ArrayList = fp_GetExcludedList()
        ' An empty list clears the saved exclusions; otherwise the list and a flag are stored in
        ' Session for the opener page.
        If XList.Count = 0 Then
            Session("ExcludedELs") = Nothing
        Else
            Session("ExcludedELs") = XList 'Saved Excluded ELIDs
            Session("FromExcludeExpenseDetails") = True
        End If
        ' Closes this popup and reloads the opener, so the opener re-reads the Session values just
        ' set.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(APExpenseDetails), "Confirmation Message", "<script language=Javascript> window.close(); parent.window.opener.document.location.reload();  </script>")
    End Sub

End Class
