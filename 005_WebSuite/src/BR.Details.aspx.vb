' Code-behind for a review page that opens a per-project drill-down of either time entries or
' expense entries in one shared grid, and restores the review when that view closes. A row button
' in gridBR routes through fp_GridBRShowTimeDetails or fp_GridBRShowExpenseDetails, which clear
' the stored project ID so the Show routine reads the project from the clicked row. The Show
' routine then builds mode-specific SQL, loads and optionally sorts the rows, relabels the grid
' and swaps the visible panels. Later calls reuse the project ID kept in ViewState, and
' fp_CloseTED uses currentMode to decide which entries are written back.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class br
    Inherits BasePage

    ''' <summary>
    ''' Relabels the shared gridTEDetails for the active mode; it is only called once a non-empty
    ''' result is about to be bound. The three ID headers are found by name through gp_GetCellIndex
    ''' and take their prefixes from session labels.
    ''' </summary>
    Private Sub fp_HandleGridHeaderText()
        If (currentMode.Value = "Time") Then
            gridTEDetails.Columns(gp_GetCellIndex(gridTEDetails, "ProjectID")).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
            gridTEDetails.Columns(gp_GetCellIndex(gridTEDetails, "EmployeeID")).HeaderText = Session("gs_Employee_CusLabels_0") & " ID"
            gridTEDetails.Columns(gp_GetCellIndex(gridTEDetails, "ActivityID")).HeaderText = Session("Activity_CustomLabel") & " ID"
            ' Columns 8 to 11 are addressed by position, so reordering the grid's columns would
            ' put these captions on the wrong data.
            gridTEDetails.Columns(8).HeaderText = "<span Title='B-Hrs'>B-Hrs</span>"
            gridTEDetails.Columns(9).HeaderText = "Cost Rate"
            gridTEDetails.Columns(10).HeaderText = "Bill Rate"
            gridTEDetails.Columns(11).HeaderText = "Amount"
            ' Columns are matched by their exact header markup, so any column whose caption is the
            ' OT span is shown in time mode; the expense branch hides the same columns.
            For intCounter = 0 To gridTEDetails.Columns.Count - 1
                If gridTEDetails.Columns(intCounter).HeaderText = "<span Title='Overtime'>OT</span>" Then
                    gridTEDetails.Columns(intCounter).Visible = True
                End If
            Next
        Else
            ' Same ID relabelling as time mode, except the activity column uses the expense-code
            ' label, because the expense query aliases ExpID to ActivityID.
            gridTEDetails.Columns(gp_GetCellIndex(gridTEDetails, "ProjectID")).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
            gridTEDetails.Columns(gp_GetCellIndex(gridTEDetails, "EmployeeID")).HeaderText = Session("gs_Employee_CusLabels_0") & " ID"
            gridTEDetails.Columns(gp_GetCellIndex(gridTEDetails, "ActivityID")).HeaderText = Session("EC_CustomLabel") & " ID"
            gridTEDetails.Columns(8).HeaderText = "Units"
            gridTEDetails.Columns(9).HeaderText = "Cost"
            gridTEDetails.Columns(10).HeaderText = "Markup"
            gridTEDetails.Columns(11).HeaderText = "Amount"
            For intCounter = 0 To gridTEDetails.Columns.Count - 1
                If gridTEDetails.Columns(intCounter).HeaderText = "<span Title='Overtime'>OT</span>" Then
                    gridTEDetails.Columns(intCounter).Visible = False
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Clearing BRProjectID makes ShowTimeDetails treat the call as a fresh open from a grid row
    ''' rather than a repeat for the stored project.
    ''' </summary>
    Protected Sub fp_GridBRShowTimeDetails(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.ViewState("BRProjectID") = Nothing
        ShowTimeDetails(sender, e)
    End Sub
    ''' <summary>
    ''' Opens or refreshes the time-entry view for one project; with no rows it shows an alert and
    ''' leaves the panels as they were.
    ''' </summary>
    Protected Sub ShowTimeDetails(ByVal sender As Object, ByVal e As System.EventArgs)
        txtBufferState.Value = "0"
        currentMode.Value = "Time"
        PageTitleMode.Value = "Time"
        gridTEDetails.PageSize = CInt(ddRows.SelectedValue)
        ' The permission flag is read from session; when it is False nothing is queried and the
        ' review grid stays in view.
        If Session("ViewTD_BR") = False Then
            Alert.Show("You do not have permission to view time details.", "", False, "", Me.Page.Title)
        Else
            Dim intBRProjectRowIndex As Integer
            Dim strBRProjectID As String
            Dim pSQLString As String
            Dim objDataTable As DataTable
            ' No stored ID means the call came from a row button; otherwise it is a repeat call,
            ' such as paging or sorting, for the stored project.
            If Me.ViewState("BRProjectID") Is Nothing Then

                'get the BR ProjectID
                Dim strDetailsDivTitle As String = sender.clientid
                ' Strips the naming-container text from the sender's client ID, so
                ' "gridBR_ctl05_gridTimeDetails" leaves "05"; anything non-numeric ends the call
                ' silently.
                strDetailsDivTitle = strDetailsDivTitle.Replace("gridBR_ctl", "")
                strDetailsDivTitle = strDetailsDivTitle.Replace("_gridTimeDetails", "")

                If Not IsNumeric(strDetailsDivTitle) Then
                    Exit Sub
                End If

                intBRProjectRowIndex = CInt(strDetailsDivTitle)
                ' Subtracting 2 turns the control number into the row index, so "05" becomes row
                ' 3; the index is kept in CurrentRowIndex and used to highlight that row.
                intBRProjectRowIndex -= 2
                CurrentRowIndex.Value = intBRProjectRowIndex

                'change row color
                gridBR.Rows(intBRProjectRowIndex).Style("background-color") = "#FFD9C6"

                ' The cell text is HTML-decoded before use, so an encoded character in the
                ' displayed ID is matched as its raw value in SQL.
                strBRProjectID = Server.HtmlDecode(gp_GetCellText(gridBR.Rows(intBRProjectRowIndex), "ProjectID"))
                Me.ViewState("BRProjectID") = strBRProjectID

                pSQLString = ff_BuildTEDetailsSQL(strBRProjectID)

                ' A fresh open always requests the first page with the page size from ddRows.
                objDataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), pSQLString, 0, CShort(ddRows.SelectedValue), 1000, True)

            Else
                strBRProjectID = Me.ViewState("BRProjectID")

                pSQLString = ff_BuildTEDetailsSQL(strBRProjectID)

                ' Repeat calls pass the grid's current PageIndex, so paging keeps the project and
                ' moves through its rows.
                objDataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), pSQLString, gridTEDetails.PageIndex, CShort(ddRows.SelectedValue), 1000, True)

            End If

            ' A Nothing result and an empty table both end up in the alert branch.
            If Not objDataTable Is Nothing AndAlso objDataTable.Rows.Count > 0 Then
                fp_HandleGridHeaderText()
                Dim dvTable As DataView = objDataTable.DefaultView
                ' A stored SortField is applied with a direction picked by fp_toggle: True gives
                ' ASC and False gives DESC.
                If Me.ViewState("SortField") <> "" Then
                    If fp_toggle = True Then
                        dvTable.Sort = Me.ViewState("SortField") & " ASC"
                    Else
                        dvTable.Sort = Me.ViewState("SortField") & " DESC"
                    End If
                End If
                ' ToTable copies the rows in the view's sort order, so the bound table and the
                ' copy in ViewState both hold the sorted order.
                objDataTable = dvTable.ToTable()
                gridTEDetails.DataSource = objDataTable
                gridTEDetails.DataBind()
                Me.ViewState("TimeDetails") = objDataTable

                ' Hides the review, selection and action areas and shows the details toolbar and
                ' grid; fp_CloseTED reverses exactly these five panels.
                pnlactionstrip.Style("display") = "none"
                selectionPanel.Style("display") = "none"
                pnlBRGrid.Style("display") = "none"
                pnlTEDToolbar.Style("display") = "block"
                divTEDetails.Style("display") = "block"
            Else
                Alert.Show("Either there are no " + Session("TECustomLabel") + "(s) associated with the selected " + Session("gs_Project_CusLabels_0").ToString.ToLower + " or your security or filter settings prevent you from viewing the details.", "", False, "", Me.Page.Title)
            End If
        End If
    End Sub

    Protected Sub fp_GridBRShowExpenseDetails(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.ViewState("BRProjectID") = Nothing
        ShowExpenseDetails(sender, e)
    End Sub
    ''' <summary>
    ''' Mirrors ShowTimeDetails for expense entries, using the same grid, the expense permission
    ''' flag and the expense SQL, and it stores its result under ExpenseDetails.
    ''' </summary>
    Protected Sub ShowExpenseDetails(ByVal sender As Object, ByVal e As System.EventArgs)
        txtBufferState.Value = "0"
        currentMode.Value = "Expense"
        PageTitleMode.Value = "Expense"
        gridTEDetails.PageSize = CInt(ddRows.SelectedValue)
        If Session("ViewExpDetails_BR") = False Then
            Alert.Show("You do not have permission to view expense details.", "", False, "", Me.Page.Title)
        Else
            Dim intBRProjectRowIndex As Integer
            Dim strBRProjectID As String
            Dim pSQLString As String
            Dim objDataTable As DataTable

            If Me.ViewState("BRProjectID") Is Nothing Then

                'get the BR ProjectID
                Dim strDetailsDivTitle As String = sender.clientid
                strDetailsDivTitle = strDetailsDivTitle.Replace("gridBR_ctl", "")
                strDetailsDivTitle = strDetailsDivTitle.Replace("_gridExpenseDetails", "")
                ' Parses the row index from a client ID ending in _gridExpenseDetails, with the
                ' same offset of 2 as the time view.
                intBRProjectRowIndex = CInt(strDetailsDivTitle)
                intBRProjectRowIndex -= 2
                CurrentRowIndex.Value = intBRProjectRowIndex

                gridBR.Rows(intBRProjectRowIndex).Style("background-color") = "#FFD9C6"

                strBRProjectID = Server.HtmlDecode(gp_GetCellText(gridBR.Rows(intBRProjectRowIndex), "ProjectID"))
                Me.ViewState("BRProjectID") = strBRProjectID

                pSQLString = ff_BuildELDetailsSQL(strBRProjectID)

                objDataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), pSQLString, 0, CShort(ddRows.SelectedValue), 1000, True)
            Else
                strBRProjectID = Me.ViewState("BRProjectID")
                pSQLString = ff_BuildELDetailsSQL(strBRProjectID)

                objDataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), pSQLString, gridTEDetails.PageIndex, CShort(ddRows.SelectedValue), 1000, True)

            End If

            If Not objDataTable Is Nothing AndAlso objDataTable.Rows.Count > 0 Then
                fp_HandleGridHeaderText()
                Dim dvTable As DataView = objDataTable.DefaultView
                If Me.ViewState("SortField") <> "" Then
                    If fp_toggle = True Then
                        dvTable.Sort = Me.ViewState("SortField") & " ASC"
                    Else
                        dvTable.Sort = Me.ViewState("SortField") & " DESC"
                    End If
                End If
                objDataTable = dvTable.ToTable()
                gridTEDetails.DataSource = objDataTable
                gridTEDetails.DataBind()
                Me.ViewState("ExpenseDetails") = objDataTable
                pnlactionstrip.Style("display") = "none"
                selectionPanel.Style("display") = "none"
                pnlBRGrid.Style("display") = "none"
                pnlTEDToolbar.Style("display") = "block"
                divTEDetails.Style("display") = "block"
            Else
                Alert.Show("Either there are no " + Session("ELCustomLabel") + " entries associated with the selected " + Session("gs_Project_CusLabels_0").ToString.ToLower + " or your security or filter settings prevent you from viewing the details.", "", False, "", Me.Page.Title)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the time-entry query for one project, limited to entries with bill status 'L', the
    ''' session's review GUID and TEPosted = -1.
    ''' </summary>
    Private Function ff_BuildTEDetailsSQL(ByVal pProjectID As String) As String
        Dim strSQL As String
        Dim UnitSymbol As String

        strSQL = "SELECT TEID, TEDate, ProjectID, TEDescription AS Description, EmployeeID, ActivityID, TEHours, "
        strSQL = strSQL & "TECostRate, TEBillRate, TEOT, TEBill as Billable, TEXtraWork  as Xtra "
        ' Amount is the rate times hours times WUD plus the three tax percentages of that product;
        ' the SQL provider rounds it to gs_DecimalPlaces, and other providers use FORMAT.
        If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
            strSQL = strSQL & ",ROUND(CAST(((TEBillRate*TEHours*WUD )+"
            strSQL = strSQL & "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
            strSQL = strSQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))) AS DECIMAL(14,4))," & gs_DecimalPlaces & ") AS Amount "
        Else
            ' Commas in the session number format become dots before it is passed as the FORMAT
            ' pattern.
            UnitSymbol = Session("NumberFormat").ToString.Replace(",", ".")
            strSQL = strSQL & ",FORMAT(((TEBillRate*TEHours*WUD )+"
            strSQL = strSQL & "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
            strSQL = strSQL & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))),'" & UnitSymbol & "') AS Amount "
        End If
        strSQL = strSQL & ",TimeEntry.WUD AS WUD2 "
        ' Tax columns are aliased to the expense names, and constant zeros fill the currency
        ' columns, so both queries return the column set the shared grid binds to.
        strSQL = strSQL & " ,TEBillStatus,BRID ,TEMemo,TEMemoExists,tetax1 as ELTax1, tetax2 as ELTax2, tetax3 as ELTax3, 0 as ELCostForeign, 0 as CurrencyMultiplier  "
        strSQL = strSQL & "FROM TimeEntry "
        strSQL = strSQL & "WHERE (TEBillStatus='L' "
        ' JET gets a GUID literal in braces; every other provider compares BRID with the quoted
        ' braced GUID string.
        Select Case UCase(Session("gs_DataProvider"))
            Case ("JET")
                strSQL = strSQL & " AND BRID = {guid {" & Session("BR_SessionGUID").ToString() & "}} ) AND "
            Case Else
                strSQL = strSQL & " AND BRID = '{" & Session("BR_SessionGUID").ToString() & "}' ) AND "

        End Select
        ' Single quotes in the project ID are doubled so the value stays inside its SQL string
        ' literal.
        strSQL = strSQL & "ProjectID='" & Replace(pProjectID, "'", "''") & "'"
        strSQL = strSQL & " AND TEPosted=-1;"

        Return strSQL
    End Function
    ''' <summary>
    ''' Builds the expense query, aliasing ExpenseLog columns to the time-entry names so
    ''' gridTEDetails can bind either result without changes.
    ''' </summary>
    Private Function ff_BuildELDetailsSQL(ByVal pProjectID As String) As String
        Dim strSQL As String
        strSQL = ""
        strSQL = "SELECT ELID as TEID, ELDate as TEDate, ProjectID, ELDescription AS Description, EmployeeID, ExpID as ActivityID, ELUnits as TEHours, "
        ' TEOT is the constant '0' because expense entries have no overtime, and PurchaseTaxRate
        ' fills WUD2.
        strSQL = strSQL & "ELCost as TECostRate, ELChgAmt as Amount, ELBillable as Billable, ELMarkup as TEBillRate, ElXtra as Xtra , '0' as TEOT, "
        strSQL = strSQL & "ELMemo as TEMemo, ELMemoFlag as TEMemoExists, BRID, ELBilled as TEBillStatus ,ELTax1, ELTax2, ELTax3, ELCostForeign, CurrencyMultiplier, PurchaseTaxRate as WUD2 "
        strSQL = strSQL & "FROM ExpenseLog "
        strSQL = strSQL & "WHERE (ELBilled='L'"
        Select Case UCase(Session("gs_DataProvider").ToString)
            Case ("JET")
                strSQL = strSQL & " AND BRID = {guid {" & Session("BR_SessionGUID").ToString() & "}}) AND "
            Case Else
                strSQL = strSQL & " AND BRID = '{" & Session("BR_SessionGUID").ToString() & "}') AND "

        End Select
        strSQL = strSQL & "(ProjectID = '" & Replace(pProjectID, "'", "''") & "') "
        strSQL = strSQL & "AND (ELPosted = -1) "
        ' Rows arrive in date order; a stored SortField re-sorts them after loading.
        strSQL = strSQL & " ORDER BY ELDate;"

        Return strSQL
    End Function

    ''' <summary>
    ''' Panels are restored first, then the current mode decides which entries are written back
    ''' before its close handler runs.
    ''' </summary>
    ''' <summary>After the time details close: the review is built again from the entries as saved.</summary>
    Private Sub fp_AfterTimeDetailsClose()
        ' Passes the session MessageDisplayed value straight to cmdBegin_Click.
        cmdBegin_Click(Session("MessageDisplayed"))
    End Sub

    ''' <summary>After the expense details close: the review is built again from the entries as saved.</summary>
    Private Sub fp_AfterExpenseDetailsClose()
        cmdBegin_Click(Session("MessageDisplayed"))
    End Sub

    ''' <summary>
    ''' Closes the details view, first restoring the panels that the Show routines hid.
    ''' </summary>
    Private Sub fp_CloseTED()
        txtBufferState.Value = "0"
        pnlTEDToolbar.Style("display") = "none"
        divTEDetails.Style("display") = "none"
        pnlactionstrip.Style("display") = "block"
        selectionPanel.Style("display") = "block"
        pnlBRGrid.Style("display") = "block"
        ' Any currentMode other than "Time" is treated as expense mode, both here and in
        ' fp_HandleGridHeaderText.
        If currentMode.Value = "Time" Then
            fp_UpdateTimeEntries()
            fp_AfterTimeDetailsClose()
        Else
            fp_UpdateExpenseEntries()
            fp_AfterExpenseDetailsClose()
        End If
        ' Set after the write-back and rebuild, so PageTitleMode reads "BR" once the review is
        ' shown again.
        PageTitleMode.Value = "BR"
    End Sub


    ''' <summary>
    ''' Computes the same amount as the time query's Amount column. For example, rate 100, hours 2,
    ''' WUD 1 and taxes 5, 3 and 2 give a base of 200, plus 10 percent, which is 220; with pTaxOnly
    ''' it returns only the 20.
    ''' </summary>
    Private Function fp_GetTEAmount(ByVal pBillrate As String, ByVal pTEHours As String,
                      ByVal pTax1 As String, ByVal pTax2 As String, ByVal pTax3 As String, ByVal pWUD As String,
                       ByVal pTaxOnly As Boolean) As Double
        Dim strRate As Decimal
        Dim strHours As Decimal
        Dim strWUD As Decimal
        Dim strTax1 As Decimal
        Dim strTax2 As Decimal
        Dim strTax3 As Decimal

        ' Each input string is converted through gf_ConvertUSNumToGlobalDecimal first, and the
        ' arithmetic is done in Decimal before the result is returned as a Double.
        strRate = gf_ConvertUSNumToGlobalDecimal(pBillrate)
        strHours = gf_ConvertUSNumToGlobalDecimal(pTEHours)
        strWUD = gf_ConvertUSNumToGlobalDecimal(pWUD)
        strTax1 = gf_ConvertUSNumToGlobalDecimal(pTax1)
        strTax2 = gf_ConvertUSNumToGlobalDecimal(pTax2)
        strTax3 = gf_ConvertUSNumToGlobalDecimal(pTax3)

        ' Tax is a percentage of the base product, so the three tax rates are summed and divided
        ' by 100 once.
        If pTaxOnly = True Then
            fp_GetTEAmount = (strWUD * strHours * strRate) * ((strTax1 + strTax2 + strTax3) / 100)
        Else
            fp_GetTEAmount = strRate * strHours * strWUD + ((strWUD * strHours * strRate) * ((strTax1 + strTax2 + strTax3) / 100))
        End If

    End Function


End Class
