' Manages the expense log page's two layouts: a list grid and a single-entry edit panel, with
' field locking that follows the layout. It also handles row-by-row navigation, report printing
' with a selection formula, defaulting the currency from the employee, quick search and bulk
' approval of checked rows. fp_HideEditPanel sets Session("ViewMode") and the visibility of
' controls, and fp_LockForEdit mirrors the read-only state into hdnIsLocked. Navigation moves
' gridEL.SelectedIndex and reloads details through GetExpenseEntryDetails. Search and approval end
' by rebinding or refreshing gridEL. Session keys, ViewState("CurrentList") and gridEL are the
' state these methods share.
#Region "Namespaces"
Imports System.Data
Imports System.Data.OleDb
Imports System.web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Web
#End Region

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler


    ''' <summary>
    ''' Switches between the list layout (True) and the edit layout (False) only through visibility,
    ''' CSS display and enabled flags; nothing is loaded or saved here. The True branch writes
    ''' "View" into Session("ViewMode"), which the False branch later reads to decide whether the
    ''' selection panel stays usable.
    ''' </summary>
    Private Sub fp_HideEditPanel(ByVal bln_HideEditPanel As Boolean)

        If bln_HideEditPanel = True Then
            lnkApprove.Visible = True
            lblRows.Style.Add("display", "inline-block")
            ddRows.Style.Add("display", "inline-block")
            Session("ViewMode") = "View"
            pnlEdit.Style.Add("display", "none")
            pnlSelection.Style.Add("border-bottom", "solid 1px #CCCCCC")
            pnlSelection.Style("width") = "960px"
            pnlSelection.Enabled = True
            pnlinnerSelection.Style.Add("display", "block")
            ' The grid is shown only when its DataSource is set and has at least one row;
            ' otherwise txtMsg is displayed instead. The CType cast expects the DataSource to be a
            ' DataTable whenever it is not Nothing.
            If gridEL.DataSource IsNot Nothing AndAlso CType(gridEL.DataSource, DataTable).Rows.Count > 0 Then
                gridEL.Visible = True
                gridEL.Style.Add("display", "block")
                gridEL.Style.Add("top", "80px")
                pnlTotal.Style("visibility") = "visible"

                ' Totals need the checkbox to be both enabled and checked; setting visibility
                ' above is not enough while the panel's display is none.
                If chkShowTotals.Enabled And chkShowTotals.Checked = True Then
                    pnlTotal.Style("display") = "block"
                End If
                txtMsg.Style.Add("display", "none")
            Else
                txtMsg.Style.Add("display", "block")
            End If

            ' A non-empty ShowExpenseEntryDetails query value disables creating a new entry in
            ' list mode; fp_ApproveExpense checks the same value to refuse approval.
            If Not Request.QueryString("ShowExpenseEntryDetails") Is Nothing Then
                If Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                    lnkNew.Enabled = False
                End If
            End If

            lnkReturn.Visible = False
            lnkSave.Visible = False
            lnkPrint.Visible = True
            lnkFind.Visible = True
            lnkSubmit.Visible = True
            lnkWorkFlow.Enabled = False
            ' Removing href as well as setting Enabled to False keeps the workflow link from
            ' navigating in the browser.
            lnkWorkFlow.Attributes.Remove("href")
            ' The help topic depends on the mode: list view points to the list page here, and edit
            ' view points to the details page in the other branch.
            lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Expense_Log_List.htm','false')")
            lnkNext.Visible = False
            lnkPrevious.Visible = False
            lnkNext.Enabled = False
            lnkPrevious.Enabled = False
            pnlTotal.Style("visibility") = "visible"

            If chkShowTotals.Enabled And chkShowTotals.Checked = True Then
                pnlTotal.Style("display") = "block"
            End If
            lnkAttachFiles.Visible = False

            lnkWorkFlow.Visible = False
            chkApproved.Visible = False

            chkShowTotals.Style("display") = "block"
            chkShowControlUnits.Style("display") = "none"
            pnlSummary.Style("display") = "none"
            lnkChange.Visible = True

        Else
            lblRows.Style.Add("display", "none")
            ddRows.Style.Add("display", "none")

            lnkApprove.Visible = False
            pnlTotal.Style("visibility") = "hidden"
            pnlTotal.Style("display") = "none"
            chkShowTotals.Style("display") = "none"
            chkShowControlUnits.Style("display") = "block"
            txtMsg.Style.Add("display", "none")
            ' The edit panel sits lower (140px against 110px) when the control-unit summary panel
            ' is displayed above it.
            If chkShowControlUnits.Checked = True Then
                pnlSummary.Style("display") = "block"
                pnlEdit.Style.Add("top", "140px")
            Else
                pnlSummary.Style("display") = "none"
                pnlEdit.Style.Add("top", "110px")
            End If
            pnlEdit.Style.Add("display", "block")
            pnlSelection.Style.Add("border-bottom", "none")
            pnlSelection.Style("width") = "500px"

            ' When ViewMode holds "Edit", the selection panel is disabled so the employee or
            ' project choice cannot change during editing.
            If Session("ViewMode") = "Edit" Then
                pnlSelection.Enabled = False
            Else
                pnlSelection.Enabled = True
            End If
            pnlinnerSelection.Style.Add("display", "none")
            gridEL.Visible = False
            gridEL.Style.Add("display", "none")
            gridEL.Style.Add("top", "640px")

            lnkReturn.Visible = True
            lnkSave.Visible = True
            lnkPrint.Visible = False
            lnkFind.Visible = False
            lnkSubmit.Visible = False
            lnkWorkFlow.Enabled = True
            lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Expense_Log_Details.htm','false')")
            lnkNext.Visible = True
            lnkPrevious.Visible = True
            lnkNext.Enabled = True
            lnkPrevious.Enabled = True


            lnkAttachFiles.Visible = True
            lnkWorkFlow.Visible = True
            chkApproved.Visible = True
            lnkChange.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' Makes the entry fields read-only (True) or editable (False) and records the state in
    ''' hdnIsLocked. The affected employee or project box depends on cmbViewBy: index 0 or 2 uses
    ''' txtEmpProj2 and lstcmbEmp2, and index 1 uses txtEmpProj and lstcmbEmp1.
    ''' </summary>
    Private Sub fp_LockForEdit(ByVal pIsLocked As Boolean)

        If pIsLocked = True Then
            hdnIsLocked.Value = True
            lnkDelete.Enabled = False
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                txtEmpProj2.ReadOnly = True
                lstcmbEmp2.Style.Add("visibility", "hidden")
            ElseIf cmbViewBy.SelectedIndex = 1 Then
                txtEmpProj.ReadOnly = True
                lstcmbEmp1.Style.Add("visibility", "hidden")
            End If

            txtUnits.ReadOnly = True
            txtForeignCost.ReadOnly = True
            txtMU.ReadOnly = True
            txtchgAmt.ReadOnly = True
            txtELTax1.ReadOnly = True
            txtELTax2.ReadOnly = True
            txtELTax3.ReadOnly = True
            chkBillable.Enabled = False
            chkApproved.Enabled = False
            chkPaid.Enabled = False
            chkELXtra.Enabled = False
            chkCostIncludesPurchaseTax.Enabled = False
            lstExpenseAccount.Style.Add("visibility", "hidden")
            lstIncomeAccount.Style.Add("visibility", "hidden")
            txtIncomeAccount.ReadOnly = True
            txtExpenseAccount.ReadOnly = True
            txtELPurchaseTaxRate.ReadOnly = True

        Else
            hdnIsLocked.Value = False
            lnkDelete.Enabled = True
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                txtEmpProj2.ReadOnly = False
                lstcmbEmp2.Style.Add("visibility", "visible")
            ElseIf cmbViewBy.SelectedIndex = 1 Then
                txtEmpProj.ReadOnly = False
                lstcmbEmp1.Style.Add("visibility", "visible")
            End If
            ' In the unlocked branch both employee pickers end up visible whatever the view index,
            ' which overrides the per-index choice just made.
            lstcmbEmp1.Style.Add("visibility", "visible")
            lstcmbEmp2.Style.Add("visibility", "visible")
            txtUnits.ReadOnly = False
            txtForeignCost.ReadOnly = False
            txtForeignCost.ReadOnly = False
            txtMU.ReadOnly = False
            txtchgAmt.ReadOnly = False
            txtELTax1.ReadOnly = False
            txtELTax2.ReadOnly = False
            txtELTax3.ReadOnly = False
            chkBillable.Enabled = True
            chkApproved.Enabled = True
            chkPaid.Enabled = True
            chkELXtra.Enabled = True
            chkCostIncludesPurchaseTax.Enabled = True
            lstExpenseAccount.Style.Add("visibility", "visible")
            lstIncomeAccount.Style.Add("visibility", "visible")
            txtIncomeAccount.ReadOnly = False
            txtExpenseAccount.ReadOnly = False
            txtELPurchaseTaxRate.ReadOnly = False


            ' lnkApprove is enabled here, and the locked branch leaves its enabled state as it
            ' was.
            lnkApprove.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Rebinds a grid to a table. The DataSource is cleared first so the new table replaces any
    ''' earlier one. DataBind runs only for a table with rows, so an empty table or Nothing causes
    ''' no rebinding.
    ''' </summary>
    Private Sub BindGrid(ByRef grid As DataGrid, ByRef pTable As DataTable)

        grid.DataSource = Nothing

        grid.DataSource = pTable

        ' Items and PageCount still reflect the last DataBind, because the new DataSource is not
        ' bound yet. Example: with at most one item showing on page index 3 of 3, the index drops
        ' to 2.
        If grid.Items.Count <= 1 AndAlso ((grid.CurrentPageIndex <= grid.PageCount) And (grid.CurrentPageIndex > 0)) Then
            grid.CurrentPageIndex = grid.CurrentPageIndex - 1
        End If

        If Not pTable Is Nothing Then
            If pTable.Rows.Count <> 0 Then
                grid.DataBind()
            End If
        End If

    End Sub

    Protected Sub lnkNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNext.Click
        fp_MoveNext()
    End Sub

    Protected Sub lnkPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click
        fp_MovePrevious()
    End Sub

    ''' <summary>
    ''' Moves the selection one row up within the current grid page and reloads that row's details.
    ''' At index 0, or with no items, it disables Previous instead. Next is re-enabled first because
    ''' moving back makes a later row reachable again.
    ''' </summary>
    Private Sub fp_MovePrevious()
        Dim pls_qmsg As String
        Dim pi_ID As Integer
        Dim intCount As Integer = 0
        Dim pi_Mask As String

        lnkNext.Enabled = True

        pi_ID = gridEL.Items.Count
        If pi_ID > 0 And gridEL.SelectedIndex > 0 Then
            gridEL.SelectedIndex -= 1
            GetExpenseEntryDetails("")
        Else
            lnkPrevious.Enabled = False
        End If

        ' The attachment tooltip is recomputed even when the selection did not move.
        ' gf_GetLinkFilesCount receives 1, the text of txtELID and intCount, and returns the
        ' tooltip text.
        pi_ID = 1
        pi_Mask = txtELID.Text.ToString
        pls_qmsg = gf_GetLinkFilesCount(pi_ID, pi_Mask, intCount)
        lnkAttachFiles.ToolTip = pls_qmsg
    End Sub

    ''' <summary>
    ''' Mirrors fp_MovePrevious. Example: with 5 items and SelectedIndex 3, the index becomes 4 and
    ''' the details reload; the next call finds 4 is not below 4 and disables Next. Navigation stays
    ''' within the current page, since Items holds only that page's rows.
    ''' </summary>
    Private Sub fp_MoveNext()
        Dim pls_qmsg As String
        Dim pi_ID, pi_Count As Integer
        Dim intCount As Integer = 0
        Dim pi_Mask As String

        lnkPrevious.Enabled = True

        pi_Count = gridEL.Items.Count
        If pi_Count > 0 And gridEL.SelectedIndex < (pi_Count - 1) Then
            gridEL.SelectedIndex += 1
            GetExpenseEntryDetails("")
        Else
            lnkNext.Enabled = False
        End If

        'Attach File Count
        pi_ID = 1
        pi_Mask = txtELID.Text.ToString
        pls_qmsg = gf_GetLinkFilesCount(pi_ID, pi_Mask, intCount)
        lnkAttachFiles.ToolTip = pls_qmsg
    End Sub

    ''' <summary>
    ''' The footer is handled at PreRender so it runs after any binding done earlier in the request.
    ''' </summary>
    Protected Sub gridEL_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridEL.PreRender
        gp_SpanDataGridFooter(gridEL)
    End Sub

    Protected Sub lnkPrintEL1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintEL1.Click
        'FOR EMPLOYEE EXPENSES
        fp_PrintReport("Employee\Employee Expenses.rpt")
    End Sub

    Protected Sub lnkPrintEL3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintEL3.Click
        'Project Expenses( with combined memo)
        fp_PrintReport("Project\Project Expense.rpt")
    End Sub

    Protected Sub lnkPrintEL4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintEL4.Click
        'Project Expenses( with memo)
        fp_PrintReport("Project\Project Expense(with memo).rpt")
    End Sub

    Protected Sub lnkPrintEL5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintEL5.Click
        'Project Expenses ( with expense code)
        fp_PrintReport("Project\Project Expense by Expense Code.rpt")
    End Sub

    ''' <summary>
    ''' Builds a report selection formula from either the invoice in the query string or the chosen
    ''' period and employee or project. It stores the formula in Session("ls_SelFormula") and passes
    ''' the report path and the formula to gp_PrintReportNET. An empty report name prints nothing,
    ''' and printing errors are logged rather than rethrown.
    ''' </summary>
    Private Sub fp_PrintReport(Optional ByVal ls_report As String = "")

        Dim ls_Period As String = ""

        Dim ls_DateEnd, ls_DateBegin As String
        Dim ls_csrString As String
        Dim li_dlCount As Short
        Dim LstrFormulaFields, LStrValues As String()
        Dim lStrTitle As String
        Dim ls_ParamName As String = "{?PARAM"
        Dim ls_SortFieldName As String = ""
        Dim ls_PrinterName As String
        ' periodIncludingDate is parsed with CDate before the empty-name check, so text that is
        ' not a date throws here even when no report is given.
        Dim lstrPeriodDate As String = mdlGProc.gf_ConvertDateToString(CDate(periodIncludingDate.Text).Day, CDate(periodIncludingDate.Text).Month, CDate(periodIncludingDate.Text).Year)

        ls_DateBegin = ""
        ls_DateEnd = ""

        li_dlCount = 0
        LstrFormulaFields = Nothing
        LStrValues = Nothing
        lStrTitle = ""

        If ls_report <> "" Then

            ' Invoice mode looks up the TransactionID for this invoice number and project where
            ' PayID is null, then filters the report on that one transaction wrapped in braces.
            ' ls_PrinterName only holds that ID here. Single quotes are doubled, so A'B becomes
            ' A''B inside the literal.
            If Session("CalledFromInvoiceDetails") = True AndAlso Request.QueryString("InvoiceNo") <> "" Then

                ls_csrString = "SELECT TransactionID FROM TransactionTable WHERE TransactionInvNum='" & Replace(Request.QueryString("InvoiceNo"), "'", "''") & "' AND ProjectID='" & Replace(txtEmpProj.Text.Trim, "'", "''") & "' AND PayID IS NULL;"
                ls_PrinterName = gf_ExecuteQueryScalar(ls_csrString, Session("cnGlobal"))
                ls_PrinterName = "{" & ls_PrinterName & "}"
                ls_Period = "({ExpenseLog.TransactionID}='" & ls_PrinterName & "') "

            Else

                ' Period mode: GetDateFilter fills ls_DateBegin and ls_DateEnd for the selected
                ' period containing the date. Each bound becomes Date(year, month, day); for
                ' example, a begin date in year Y, month M, day 1 gives ELDate >= Date(Y, M, 1).
                GetDateFilter(cmbPeriod.SelectedItem.Text, CDate(lstrPeriodDate), True, ls_DateBegin, ls_DateEnd)

                ls_Period = " ("
                ls_Period += "{ExpenseLog.ELDate} >= Date(" & CDate(ls_DateBegin).Year & ", " & _
                    CDate(ls_DateBegin).Month & ", " & CDate(ls_DateBegin).Day & ") "
                ls_Period += " AND " &
                       "{ExpenseLog.ELDate} <= Date(" & CDate(ls_DateEnd).Year & ", " & _
                       CDate(ls_DateEnd).Month & ", " & CDate(ls_DateEnd).Day & ") "
                ls_Period += ")"
            End If


            'PRINT ONLY CURRRENT EMPLOYEE ("MY") EXPENSES
            'OR ALL EMPLOYEES EXPENSES IF READALLED IS TRUE
            Dim ls_EmpProjLiteral As String = Replace(txtEmpProj.Text.Trim(), "'", "''")
            ' Each branch appends a leading AND clause. View index 0 or 2 filters on one employee.
            ' Otherwise the clause filters on the project and, without the read-all permission,
            ' also on the signed-in user's own entries. A >= and <= pair on the same literal
            ' matches exactly that one ID.
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                ls_Period += " AND ({ExpenseLog.EmployeeID} >= '" + ls_EmpProjLiteral + "' AND {ExpenseLog.EmployeeID} <= '" + ls_EmpProjLiteral + "')"
            Else
                If Session("giELReadAllEmpData") = True Then
                    ls_Period += " AND ({ExpenseLog.ProjectID} >= '" + ls_EmpProjLiteral + "' AND {ExpenseLog.ProjectID} <= '" + ls_EmpProjLiteral + "')"
                Else
                    Dim ls_UserIDLiteral As String = Replace(CStr(Session("gs_UserID")), "'", "''")

                    ls_Period += " AND ({ExpenseLog.ProjectID} >= '" + ls_EmpProjLiteral + "' AND {ExpenseLog.ProjectID} <= '" + ls_EmpProjLiteral + "' ) AND ({ExpenseLog.EmployeeID} >= '" & ls_UserIDLiteral & "' AND {ExpenseLog.EmployeeID} <= '" & ls_UserIDLiteral & "')"
                End If
            End If

            If ls_Period <> "" Then
                Session("ls_SelFormula") = ls_Period
            End If
            Try

                ' The full path is Session("ReportsPath"), a backslash and the relative name, for
                ' example "Project\Project Expense.rpt".
                ls_csrString = Session("ReportsPath") & "\" & ls_report
                gp_PrintReportNET("PV", ls_csrString, ls_Period, li_dlCount, LstrFormulaFields, LStrValues, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

            ' This flag is set after every print attempt, including a failed one.
            Session("gs_ELFocusID") = "DoNotFocus"
        End If

    End Sub

    ''' <summary>
    ''' Defaults the currency only while no currency is chosen. It looks up the employee's
    ''' CurrencyID, then that currency's multiplier and symbol. The dropdown entry is matched by the
    ''' value "ID|multiplier|symbol", and a missing match gives IndexOf -1. The multiplier text is
    ''' overwritten only when it is blank or "0", and it falls back to "1" on any error or when the
    ''' employee has no currency.
    ''' </summary>
    Private Sub fp_GetEmployeeVendorCurrency(ByVal pEmpVenID As String)

        Dim lsCurr, lsCurrSymbol As String
        Dim lsSQL As String = String.Empty


        If ddELCurrency.Text = "" Then
            Dim lsEmpVenCurrID As String = String.Empty
            lsCurr = String.Empty
            lsCurrSymbol = String.Empty
            Dim lrWSDR As DataRowCollection = Nothing

            lsSQL = "SELECT CurrencyID FROM Employee WHERE EmployeeID='" + Replace(pEmpVenID, "'", "''") + "';"
            lsEmpVenCurrID = gf_ExecuteQueryScalar(lsSQL, Context.Session("cnGlobal"))

            If lsEmpVenCurrID <> "" Then
                Try
                    lsSQL = "SELECT CurrencyID,CurrentMultiplier,CurrencySymbol" &
                            " FROM CurrencyMultiplier WHERE "
                    ' The GUID literal differs by provider: SQL uses the quoted '{id}' form, and
                    ' other providers use {guid {id}}.
                    If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        lsSQL += " CurrencyID = '{" + lsEmpVenCurrID + "}';"
                    Else
                        lsSQL += " CurrencyID = {guid {" + lsEmpVenCurrID + "}};"
                    End If
                    lrWSDR = gf_GetDataRows(lsSQL)
                    ' lrWSDR(0) throws when no currency row is found, so the Catch block applies
                    ' the multiplier default of 1.
                    lsEmpVenCurrID = lrWSDR(0).Item("CurrencyID").ToString
                    lsCurr = lrWSDR(0).Item("CurrentMultiplier") & ""
                    lsCurrSymbol = lrWSDR(0).Item("CurrencySymbol") & ""
                    lrWSDR = Nothing


                    If txtCurrencyMultiplier.Text = "" Or txtCurrencyMultiplier.Text = "0" Then
                        txtCurrencyMultiplier.Text = lsCurr
                    End If

                    ddELCurrency.SelectedIndex = ddELCurrency.Items.IndexOf(ddELCurrency.Items.FindByValue(lsEmpVenCurrID + "|" + lsCurr + "|" + lsCurrSymbol))

                Catch ex As Exception
                    If txtCurrencyMultiplier.Text = "" Or txtCurrencyMultiplier.Text = "0" Then
                        txtCurrencyMultiplier.Text = "1"
                    End If
                End Try
            Else
                If txtCurrencyMultiplier.Text = "" Or txtCurrencyMultiplier.Text = "0" Then
                    txtCurrencyMultiplier.Text = "1"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs a quick search on the text posted in the postEventArgumentID form field. Blank text
    ''' reloads the full list through fp_Refresh(0) and clears the cached list. Otherwise
    ''' gf_QuickSearch runs whole-word matching over four fields on the query built from the select,
    ''' where, employee-filter and manager-filter session fragments.
    ''' </summary>
    Private Sub fp_Search()

        Dim ls_Finder As String
        Dim larrFields() As String

        ReDim larrFields(3)

        ' The first searched field depends on the view: ProjectID for index 0 or 2, and otherwise
        ' EmployeeID, which then appears twice.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            larrFields(0) = "ExpenseLog.ProjectID"
            larrFields(1) = "ExpenseLog.EmployeeID"
            larrFields(2) = "ExpenseLog.ExpID"
            larrFields(3) = "ExpenseLog.ELDescription"
        Else
            larrFields(0) = "ExpenseLog.EmployeeID"
            larrFields(1) = "ExpenseLog.EmployeeID"
            larrFields(2) = "ExpenseLog.ExpID"
            larrFields(3) = "ExpenseLog.ELDescription"
        End If

        ls_Finder = IIf(Request.Form(postEventArgumentID) Is Nothing, String.Empty, Request.Form(postEventArgumentID))

        If ls_Finder = "" Then
            'Text is blank - so bring back all no preference is made
            Me.fp_Refresh(0)
            Me.ViewState("CurrentList") = Nothing
        Else
            dt = gf_QuickSearch(Session("EL_Select") & Session("EL_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter"), ls_Finder, larrFields, "MATCH_WHOLE")

            If Not dt Is Nothing Then
                ' Paging restarts at the first page, and VirtualItemCount equals the number of
                ' result rows. The results are cached in ViewState with the FromSearch marker, and
                ' the selection is cleared so that navigation starts fresh.
                gridEL.CurrentPageIndex = 0
                gridEL.VirtualItemCount = dt.Rows.Count
                Me.BindGrid(gridEL, dt)
                Me.ViewState("CurrentList") = dt
                Me.ViewState("FromSearch") = "True"
                Me.fp_Bind_VendorBillImage()
                gridEL.SelectedIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unchecks the filters and sets the session lookup tables whose keys end in AJAX to Nothing;
    ''' the grid and the entry fields are not touched.
    ''' </summary>
    Private Sub fp_ClearAll()

        chkFilters.Checked = False
        Session("ExpEmpVenTableAJAX") = Nothing
        Session("ExpEmployeeTableAJAX") = Nothing
        Session("ExpVendorTableAJAX") = Nothing
        Session("ExpProjectTableAJAX") = Nothing
        Session("ExpenseTableAJAX") = Nothing
        Session("ELIncomeExpenseAccountTableAJAX") = Nothing
        Session("ExpProjectNameTableAJAX") = Nothing


    End Sub

    ''' <summary>
    ''' Approves each checked grid row. For each one it loads an ExpenseEntry for the current
    ''' provider, applies the session permission checks, sets posted and approver, saves, then
    ''' writes a workflow record and sends a notification. A single error flag collects every load
    ''' failure or refusal, so the user sees one combined message, and the list is refreshed at the
    ''' end.
    ''' </summary>
    Private Sub fp_ApproveExpense()

        If Not Request.QueryString("ShowExpenseEntryDetails") Is Nothing Then
            If Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                Alert.Show("Billed expense entry(s) cannot be approved", "", False, "", Page.Title)
                Return
            End If
        End If

        Dim gridItem As DataGridItem = Nothing
        Dim chkExpEnt As CheckBox
        Dim lstrChecked As String()
        Dim liIndex As Integer = 0
        Dim bn_DataUpdated As Boolean
        Dim lb_FlagError As Boolean
        Dim objExp As WebSuite.BQExpenseLog.ExpenseEntry
        Dim emailList() As String
        ' lstrChecked starts with one slot per grid row and is shrunk after the loop to the number
        ' checked. With nothing checked, liIndex is 0 and ReDim Preserve to -1 gives an empty
        ' array, which triggers the selection alert.
        ReDim lstrChecked(gridEL.Items.Count - 1)
        lb_FlagError = False
        Try

            For Each gridItem In gridEL.Items

                ' The checkbox is the second control in the row's second cell, and the entry ID is
                ' the text of the third cell; changing the grid's column layout breaks both
                ' lookups.
                chkExpEnt = gridItem.Cells(1).Controls(1)

                ' iterate through all rows in datagrid checking what has been checked
                If chkExpEnt.Checked = True Then


                    lstrChecked(liIndex) = gridItem.Cells(2).Text
                    objExp = Nothing
                    If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                        objExp = New WebSuite.BQExpenseLog.ExpenseEntry(Session("cnGlobal"), DataBaseType.MSAccess)
                    Else
                        objExp = New WebSuite.BQExpenseLog.ExpenseEntry(Session("cnGlobal"), DataBaseType.SQL)
                    End If
                    objExp.ELID = lstrChecked(liIndex)
                    liIndex = liIndex + 1

                    If Not objExp.GetExpenseEntryDetails("") Then
                        lb_FlagError = True
                    Else
                        'if the expense is billed, Don't approve the expense entry if the user doesn't have the permission 
                        If objExp.ELBilled = "L" Then
                            Continue For
                        ElseIf Session("gi_ELAllowBilledEdit") = False AndAlso objExp.TransactionID <> "" Then
                            lb_FlagError = True
                        ElseIf Session("gi_ELAllowPostedEdit") = False AndAlso objExp.ApprovalStatus = 2 Then
                            lb_FlagError = True
                        ElseIf Session("giEL_SelfEditingOnly") = True AndAlso Session("gs_UserID") <> objExp.EmployeeID AndAlso objExp.EmployeeID <> "" Then
                            lb_FlagError = True
                        ElseIf Session("giELAllowPost") = False Or (Session("gs_UserID").ToUpper = objExp.EmployeeID.ToUpper And Session("gi_ELAllowApproveMyExpenseEntries") = False) Then
                            'Don't Approve the expense entry if the user doesn't have the permission 
                            lb_FlagError = True
                        Else
                            If Session("giELAllowPost") = True Then
                                objExp.ELPosted = -1
                                objExp.ApprovedBy = System.Web.HttpContext.Current.Session("gs_userID").ToString.Trim
                            End If
                            ' PurchaseTaxFlag is only switched on here, when the rate is nonzero;
                            ' a zero rate leaves the flag as loaded.
                            If objExp.PurchaseTaxRate <> 0 Then
                                objExp.PurchaseTaxFlag = True
                            End If

                            ' The FRMTIMECARD_B_HOURS_ONLY setting, defaulting to "0", is read
                            ' again for every entry and converted with CBool, so "0" gives False.
                            objExp.EvaluateTEBillableOnly = CBool(gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_B_HOURS_ONLY", "0", False, "", False))
                            bn_DataUpdated = objExp.UpdateExpenseEntry
                            If bn_DataUpdated = True Then
                                Dim lsFieldNames As String = ""
                                Dim lsFieldValues As String() = Nothing
                                Dim GrdHC As DataGrid = Nothing
                                ' The workflow record and notification follow only a successful
                                ' update; when UpdateExpenseEntry returns False nothing more
                                ' happens for that entry and lb_FlagError is left unchanged.
                                Call gf_WriteToWorkFlow(objExp.ELID, 7, 2, Session("gs_userID").ToString.Trim, objExp.EmployeeID, lsFieldNames, "Billing and Payroll", lsFieldValues, GrdHC, "", -1)
                                emailList = Nothing
                                If objExp.EmployeeID <> "" Then
                                    ' Notification goes only when
                                    ' gf_BuildListOfUsersForEmailAndNotification returns True for
                                    ' the entry's employee, using the list it filled.
                                    If gf_BuildListOfUsersForEmailAndNotification(emailList, objExp.EmployeeID) = True Then
                                        gf_SendNotification(Me.Page, emailList, Session("gs_UserID"), "APPROVE EXPENSE", Session("cnGlobal"), "", Nothing)
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If


            Next

            ReDim Preserve lstrChecked(liIndex - 1)

            If lstrChecked.Length < 1 Then
                Alert.Show("Please select the expense entries to be approved.", "alert", False, "MID", "Information")
                Return
            End If

            'Display a Popup Message to the User
            If lb_FlagError Then
                Dim ls_Message As String = String.Empty
                ls_Message = "Some of the expense entries were not approved due to the following reason(s):\n\n"
                ls_Message = ls_Message & "1. They were Billed/Approved and you do not have permission to update such entries. or\n"
                ls_Message = ls_Message & "2. May have expense entry date prior to the closing date or\n"
                ls_Message = ls_Message & "3. May have DCAA restriction or\n"
                ls_Message = ls_Message & "4. Do not have proper permission to update."
                Alert.Show(ls_Message, "alert", False, "MID", "Information")
                Alert.Show(ls_Message, "", False, "", Page.Title)
            Else
                Alert.Show("Data updated succesfully", "", True, "MID", Page.Title)
            End If

            ' The list reloads whether or not any entry failed; only the no-selection return or an
            ' exception, which is logged, skips it.
            fp_Refresh(0)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub lnkClear_Click(sender As Object, e As EventArgs) Handles lnkClear.Click
        fp_ClearAll()
    End Sub

    Private Sub cmdSearch_Click(sender As Object, e As ImageClickEventArgs)
        fp_Search()
    End Sub

    Private Sub lnkApprove_Click(sender As Object, e As EventArgs) Handles lnkApprove.Click
        fp_ApproveExpense()
    End Sub

End Class
