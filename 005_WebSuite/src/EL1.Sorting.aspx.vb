Imports System.Data.OleDb
Imports System.Math
Imports WebSuite.AJAXEngine
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class EL1
    Inherits BasePage
    Implements ICallbackEventHandler
    ''' <summary>
    ''' Table last bound to gridEL. The sort and page handlers refill it, either from
    ''' ViewState("CurrentList") or from a query against the database.
    ''' </summary>
    Dim dt As DataTable
    ''' <summary>
    ''' When its ProjectManagerSecurity flag is True, the sort handler adds a filter to the stored
    ''' query that limits rows to the user's own expenses or projects.
    ''' </summary>
    Dim obj_GetDataTable As GetDataTables

    ''' <summary>
    ''' DisableControls matches this check box by its ID "chkApproved" and keeps it enabled while
    ''' the other inputs on the page are disabled.
    ''' </summary>
    Protected WithEvents chkApproved As Global.System.Web.UI.WebControls.CheckBox

#Region "Procedures"


    ''' <summary>
    ''' Walks the control tree depth-first. Text boxes become read-only, so they still show their
    ''' values. Check boxes, image buttons, images, link buttons and drop-down lists are disabled,
    ''' except the one with ID "chkApproved". Other control types are left as they are, but their
    ''' children are still visited.
    ''' </summary>
    Protected Sub DisableControls(pObjControl As Control)
        Dim objControl As Control
        Dim objWebControl As WebControl
        For Each objControl In pObjControl.Controls

            If TypeOf objControl Is TextBox _
            Or TypeOf objControl Is CheckBox _
            Or TypeOf objControl Is ImageButton _
            Or TypeOf objControl Is Image _
            Or TypeOf objControl Is LinkButton _
            Or TypeOf objControl Is DropDownList Then

                objWebControl = objControl

                ' This is an exact type test. A subclass of TextBox passes the TypeOf test above
                ' but falls into the Enabled branch instead of being made read-only.
                If objControl.GetType Is GetType(TextBox) Then
                    DirectCast(objControl, TextBox).ReadOnly = True
                Else
                    If objWebControl.ID = "chkApproved" Then
                        objWebControl.Enabled = True
                    Else
                        objWebControl.Enabled = False
                    End If
                End If
            End If
            If objControl.HasControls Then
                DisableControls(objControl)
            End If
        Next
        ' This runs on every recursive call, not once. Repeating it gives the same result.
        memoTimeStamp.Disabled = True
    End Sub

    ''' <summary>
    ''' Writes the journal row with JType 8 that is linked to expense pELID. When pIsExisting is
    ''' set, the old row is deleted first and its JournalID is kept for the new row. If the memo
    ''' check box is off or pNoELMemo is True, no row is inserted, so an existing entry is only
    ''' removed.
    ''' </summary>
    Private Sub fp_AddJournal(ByVal pELID As String, ByVal pNoELMemo As Boolean, Optional pIsExisting As Boolean = False)
        Dim sNewDate = gf_ConvertDateToString(CDate(txtNewDate.Text).Day, CDate(txtNewDate.Text).Month, CDate(txtNewDate.Text).Year)
        Dim sSQL As String
        Dim sJournalID As String

        If pIsExisting = True AndAlso pELID <> "" Then
            'The Expense is made editable, save ID and delete
            'Get the JournalID
            sSQL = "SELECT JournalID FROM ProjectJournal WHERE JType = 8 AND LinkID= '" & Replace(pELID, "'", "''") & "';"
            ' The ID is read before the DELETE so that the replacement row can carry the same
            ' JournalID.
            sJournalID = gf_ExecuteQueryScalar(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            sSQL = "DELETE FROM ProjectJournal WHERE JType = 8 AND LinkID= '" & Replace(pELID, "'", "''") & "';"
            gf_ExecuteQuery(Session("cnGlobal"), sSQL)
        End If

        If chkShowELMemoOnJournal.Checked = True And pNoELMemo = False Then
            Dim sPrjNbr As String = ""
            Dim sEmpNbr As String = ""

            'ProjectID
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                ' The two text boxes swap roles with the view mode. Index 0 or 2 takes the project
                ' from txtEmpProj2 and the employee from txtEmpProj. Index 1 takes them the other
                ' way round. Any other index leaves both empty.
                sPrjNbr = txtEmpProj2.Text.Trim
            ElseIf cmbViewBy.SelectedIndex = 1 Then
                sPrjNbr = txtEmpProj.Text.Trim
            End If

            'EmployeeID
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                sEmpNbr = txtEmpProj.Text
            ElseIf cmbViewBy.SelectedIndex = 1 Then
                sEmpNbr = txtEmpProj2.Text
            End If

            ' A new GUID is used only when no earlier JournalID was found.
            If sJournalID = "" Then sJournalID = Guid.NewGuid.ToString()

            sSQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
            sSQL = sSQL & "LinkID,LastUpdated) VALUES ("
            ' GUID literal syntax depends on the provider. Jet needs {guid {...}}, while any other
            ' provider gets a quoted, braced string.
            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                sSQL = sSQL & " {guid {" & sJournalID & "}},'"
            Else
                sSQL = sSQL & " '{" & sJournalID & "}','"
            End If
            sSQL = sSQL & Replace(sPrjNbr, "'", "''") & "',"
            ' The SQL provider takes quoted date strings. Any other provider gets Jet-style #...#
            ' delimiters for JDate and a decimal date value for LastUpdated.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                sSQL = sSQL & "'" & MakeUSDATE(CDate(sNewDate), False) & "','"
            Else
                sSQL = sSQL & "#" & MakeUSDATE(CDate(sNewDate), False) & "#,'"
            End If
            sSQL = sSQL & Replace(sEmpNbr, "'", "''") & "','"
            ' Status is fixed at -1 and JType at 8. JType 8 is the same value the lookup and
            ' delete above filter on.
            sSQL = sSQL & gf_CleanString(txtELMemo.Text.Trim) & "',-1,8,'"
            sSQL = sSQL & Replace(pELID, "'", "''") & "',"
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                sSQL = sSQL & "'" & gf_ConvertDateToISOFormat(Now) & "')"
            Else
                sSQL = sSQL & gf_GetDecimalDate(Now) & ")"
            End If
            gf_ExecuteQuery(Session("cnGlobal"), sSQL)
        End If

    End Sub


#Region "DataGrid Section"

    ''' <summary>
    ''' Builds an ORDER BY from the clicked column and flips the direction on repeated clicks. The
    ''' choice is stored in session and in the user's settings.
    ''' </summary>
    Private Sub gridEL_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridEL.SortCommand
        Dim sExpr As String
        Dim sSortField As String
        Dim bCalculatedColumn As Boolean
        Dim sTable As String

        sSortField = e.SortExpression.ToString
        bCalculatedColumn = False
        ' With a cached list, calculated columns keep their column name for sorting the DataView.
        ' For a database query they are replaced by the SQL expression, which takes no table
        ' prefix.
        Select Case sSortField.ToUpper
            Case "COSTAMT"
                If Not Me.ViewState("CurrentList") Is Nothing Then
                    sSortField = sSortField
                Else
                    sSortField = "(ELunits*ELCostForeign)"
                End If
                bCalculatedColumn = True
            Case "FOREIGNAMOUNT"
                If Not Me.ViewState("CurrentList") Is Nothing Then
                    sSortField = sSortField
                Else
                    sSortField = "((ELunits*ELCostForeign)/(1+PurchaseTaxRate/100)) * (1 + (ELMarkup/100)) * (1 + ((ELTax1 + ELTax2 + ELTax3)/100))"
                End If
                bCalculatedColumn = True

        End Select

        ' A table prefix is added only for database queries. TRANSACTIONINVNUM comes from
        ' TransactionTable, and every other non-calculated field from ExpenseLog.
        sTable = ""
        If Me.ViewState("CurrentList") Is Nothing Then
            If sSortField.ToUpper = "TRANSACTIONINVNUM" Then
                sTable = "TransactionTable."
            Else
                sTable = "ExpenseLog."
            End If
        End If
        ' Example: a first click on ELDate gives "ExpenseLog.ELDate ASC". A second click finds ASC
        ' stored and gives "ExpenseLog.ELDate DESC", and a third returns to ASC. A click on a
        ' different field always starts at ASC.
        If Session("EL_LastSortField") = sSortField Then
            If Session("EL_LastSortOrder") = "ASC" Then
                If bCalculatedColumn = True Then
                    sExpr = sSortField & " DESC"
                Else
                    sExpr = sTable & sSortField & " DESC"
                End If
                Session("EL_LastSortOrder") = "DESC"
            Else
                If bCalculatedColumn = True Then
                    sExpr = sSortField & " ASC"
                Else
                    sExpr = sTable & sSortField & " ASC"
                End If

                Session("EL_LastSortOrder") = "ASC"
            End If
        Else
            If bCalculatedColumn = True Then
                sExpr = sSortField & " ASC"
            Else
                sExpr = sTable & sSortField & " ASC"
            End If
            Session("EL_LastSortOrder") = "ASC"
        End If

        'And finally get the datagrid to display it in the correct order
        If Me.ViewState("CurrentList") Is Nothing Then
            ' Only the database path updates EL_OrderByEL. With a cached list, the previous order
            ' stays in the rebuilt query.
            Session("EL_OrderByEL") = "ORDER BY " & sExpr
        End If

        If obj_GetDataTable.ProjectManagerSecurity = True Then
            Session("gs_ProjManagerFilter") = " AND (Expenselog.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' OR Project.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"

        End If
        ' The query is joined from session fragments that must already be set. The paging handler
        ' reruns this stored string.
        Session("EL_sSQL") = Session("EL_Select") & Session("EL_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter") & Session("EL_OrderByEL") & ";"

        If Not Me.ViewState("CurrentList") Is Nothing Then
            dt = Me.ViewState("CurrentList")
            Dim dataView As DataView = dt.DefaultView
            ' Sorting the DataView leaves the row order of the table itself unchanged.
            dataView.Sort = sExpr
        Else
            ' Passes the current page index, the page size chosen in ddRows and the session value
            ' MaximumRecords.
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), Session("EL_sSQL"), gridEL.CurrentPageIndex, ddRows.SelectedValue, Session("MaximumRecords"), False)
        End If

        BindGrid(gridEL, dt)
        fp_Bind_VendorBillImage()

        'Flag the new sort status
        Session("EL_LastSortField") = sSortField

        'SetDefault no selected items
        gridEL.SelectedIndex = -1

        ' Saves the full sort expression as the ELGRID_SORTFLD setting under the upper-cased user
        ' ID.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "ELGRID_SORTFLD", sExpr, True, Session("gs_UserID").ToUpper, False)

    End Sub


    ''' <summary>
    ''' Reuses the cached list, or reruns EL_sSQL with its last ORDER BY for the new page index.
    ''' </summary>
    Private Sub gridEL_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridEL.PageIndexChanged

        gridEL.CurrentPageIndex = e.NewPageIndex
        If Not Me.ViewState("CurrentList") Is Nothing Then
            dt = Me.ViewState("CurrentList")
        Else
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), Session("EL_sSQL"), e.NewPageIndex, ddRows.SelectedValue, Session("MaximumRecords"), False)
        End If
        BindGrid(gridEL, dt)
        fp_Bind_VendorBillImage()
        ' Clears the selection, since a selected row index belonged to the previous page.
        gridEL.SelectedIndex = -1
    End Sub


#End Region


#End Region

End Class
