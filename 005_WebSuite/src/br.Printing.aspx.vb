Imports System.Data.OleDb
Imports System.Text
Imports System.Web.UI.WebControls
Imports BEYOND.BEYONDConn

Partial Public Class br
    Inherits BasePage

#Region "Global Variables"
#End Region

#Region "Print Report"
    'Beyond 2.5 Revision : Function to format and print report
    Private Sub fp_PrintReport(Optional ByVal pReport As String = "", Optional ByVal pShowUnapprovedMessage As Boolean = False)
        ' Builds two date parameters from the date text boxes and a record selection formula, then
        ' opens the named report with both through gp_PrintReportNET; when pReport is empty (the
        ' default) nothing past the parameter setup runs.
        Dim vlReport As String = ""
        ' Both date boxes must hold text that CDate can parse; the conversions below run outside
        ' the Try block, so a bad date raises an exception to the caller.
        Dim vlDateFrom As String = CStr(txtDateFrom.Text)
        Dim vlDateTo As String = CStr(txtDateTo.Text)
        Dim vl_NumParam As Short = 2
        ' An upper bound of 2 gives three slots; only indexes 0 and 1 are filled, and the print
        ' call passes 2 as the parameter count.
        Dim arrParamFields(2) As String
        Dim arrParamValues(2) As String

        Dim vl_DateFrom As String = ""
        Dim vl_DateTo As String = ""
        Dim vlSelectionFormula As String = ""

        Dim vl_param As String
        Dim vlSelFormula As String = "{?PARAM"
        Dim vlSQLString As String = ""
        Dim vl_Value As String

        'Retrieve the Report Name
        vl_param = ""
        vl_Value = ""
        vlReport = pReport

        'Start with some settings

        vl_DateFrom = "Date(" & Format((CDate(vlDateFrom) & vbNullChar), "yyyy,MM,dd") & ")" & vbNullChar
        ' The "yyyy,MM,dd" pattern pads month and day to two digits, so a parsed date becomes
        ' Date(year,month,day) in that form, e.g. month 3 day 5 gives Date(yyyy,03,05).
        vl_DateFrom = "Date(" & Format((CDate(vlDateFrom)), "yyyy,MM,dd") & ")"

        ' The formulas built below and in ff_getFilters refer to these values as {@periodfrom} and
        ' {@periodto}.
        arrParamFields(0) = "periodfrom"
        arrParamValues(0) = vl_DateFrom
        vl_DateTo = "Date(" & Format((CDate(vlDateTo) & vbNullChar), "yyyy,MM,dd") & ")" & vbNullChar
        vl_DateTo = "Date(" & Format((CDate(vlDateTo)), "yyyy,MM,dd") & ")"

        arrParamFields(1) = "periodto"
        arrParamValues(1) = vl_DateTo


        If vlReport <> "" Then
            ' With the unapproved flag set, the project list is skipped here and ff_getFilters
            ' supplies the formula further down.
            If pShowUnapprovedMessage Then

            Else
                'Get the Selection Formula
                'Loop thru gridBR grid to determine which project is selected for statement

                If gridBR.Rows.Count = 1 Then 'just one project is listed
                    ' The formula is still empty on this path, so the first branch runs; cell 2 of
                    ' a row holds the project ID, e.g. ID P1 gives ({Project.ProjectID}='P1').
                    If vlSelectionFormula = "" Then
                        vlSelectionFormula = "({Project.ProjectID}='" & gridBR.Rows(0).Cells(2).Text & "')"
                    Else
                        vlSelectionFormula = vlSelectionFormula & " OR ({Project.ProjectID}='" & gridBR.Rows(0).Cells(2).Text & "')"
                    End If
                Else 'more than one project listed, then only statement printing is allowed with only one project selected
                    ' Set when any row's chkBill box is ticked; rows without that checkbox are
                    ' passed over.
                    Dim blnfound As Boolean = False
                    For i As Integer = 0 To gridBR.Rows.Count - 1
                        Dim chk As CheckBox = CType(gridBR.Rows(i).FindControl("chkBill"), CheckBox)

                        If chk IsNot Nothing Then
                            If chk.Checked Then
                                blnfound = True
                                If vlSelectionFormula = "" Then
                                    vlSelectionFormula = "({Project.ProjectID}='" & gridBR.Rows(i).Cells(2).Text & "')"
                                Else
                                    vlSelectionFormula = vlSelectionFormula & " OR ({Project.ProjectID}='" & gridBR.Rows(i).Cells(2).Text & "')"
                                End If

                            End If
                        End If
                    Next
                    'Don't check any boxes and print report.Automatically should display all the details for the statement.
                    If blnfound = False And gridBR.Rows.Count > 1 Then

                        ' Reached only with more than one row and none ticked, so every listed
                        ' project joins the OR list; with zero rows no branch adds anything and
                        ' the formula stays empty.
                        For i As Integer = 0 To gridBR.Rows.Count - 1
                            If vlSelectionFormula = "" Then
                                vlSelectionFormula = "({Project.ProjectID}='" & gridBR.Rows(i).Cells(2).Text & "')"
                            Else
                                vlSelectionFormula = vlSelectionFormula & " OR ({Project.ProjectID}='" & gridBR.Rows(i).Cells(2).Text & "')"
                            End If

                        Next
                    End If

                End If

                ' The parentheses make the AND below apply to the whole OR list, e.g. IDs A and B
                ' give (({Project.ProjectID}='A') OR ({Project.ProjectID}='B')) AND (...).
                If vlSelectionFormula <> "" Then
                    vlSelectionFormula = "(" & vlSelectionFormula & ")"
                    vlSelectionFormula &= " AND (if not isnull({TimeExpense.ProjectID}) then ({TimeExpense.TEBillStatus} = 'L' "
                Else
                    ' With no projects selected, the conditional clause becomes the whole formula.
                    vlSelectionFormula &= "(if not isnull({TimeExpense.ProjectID}) then ({TimeExpense.TEBillStatus} = 'L' "
                End If

                ' Only entries whose BRID matches this session's GUID (in braces) pass; the update
                ' routines below write that GUID into BRID when an entry is left at status L.
                ' Session BR_SessionGUID must be set, or ToString fails.
                vlSelectionFormula &= "  AND {TimeExpense.BRID} = '{" & Session("BR_SessionGUID").ToString & "}'"
                vlSelectionFormula &= " AND {TimeExpense.TEDate}>={@periodfrom} "
                ' The closing parenthesis ends the then-group, so status, BRID and both date
                ' bounds must hold together.
                vlSelectionFormula &= " AND {TimeExpense.TEDate}<={@periodto}) "   'regular time and expenses should compare with @to date
                ' Inside the then-branch, any of the four recurring contract types passes even if
                ' the status, BRID or dates fail; rows whose TimeExpense.ProjectID is null pass
                ' through "else true".
                vlSelectionFormula &= " OR {Project.ProjectConType} = 'Recurring' OR {Project.ProjectConType} = 'Recurring With Cap' OR {Project.ProjectConType} = 'Recurring + Expense' OR {Project.ProjectConType} = 'Recurring + Hourly' else true )"


                If vlSelectionFormula <> "" Then
                    Session("ls_SelFormula") = vlSelectionFormula
                End If
            End If

            ' On this path the filter text itself goes to the report, while the other path stores
            ' the formula as a setting and passes that setting's name.
            If pShowUnapprovedMessage Then
                vlSelectionFormula = ff_getFilters()
            Else

                Dim vlSettingID As String
                ' Both queries fetch the highest ParamValue stored under this user's BR_SELFOR_
                ' prefix; the non-Jet form casts the column to NVARCHAR(MAX) so the server can
                ' sort it as text.
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    vlSettingID = "SELECT TOP 1 ParamValue FROM BQSTable WHERE ParamName LIKE 'BR_SELFOR_" & Session("gs_UserID") & "_%' ORDER BY ParamValue DESC"
                Else
                    vlSettingID = "SELECT TOP 1 ParamValue FROM BQSTable WHERE ParamName LIKE 'BR_SELFOR_" & Session("gs_UserID") & "_%' ORDER BY CAST(ParamValue AS NVARCHAR(MAX)) DESC"
                End If

                ' An empty result starts the numbering at 1.
                vlSettingID = mdlGDataAccess.gf_ExecuteQueryScalar(vlSettingID, Session("cnGlobal"))
                If vlSettingID = String.Empty Then
                    vlSettingID = 1
                Else
                    ' Only the last character of the fetched value is used: "4" gives 5 and "9"
                    ' gives 10, while a non-digit gives 1.
                    vlSettingID = vlSettingID.Substring(vlSettingID.Length - 1)
                    If IsNumeric(vlSettingID) Then
                        vlSettingID = Val(vlSettingID) + 1
                    Else
                        vlSettingID = 1
                    End If
                End If

                ' The setting name takes the form BR_SELFOR_<user>_<n>; gf_WriteSettings stores
                ' the formula under it, and from then on the name replaces the formula as the
                ' value sent to the print call.
                vlSettingID = "BR_SELFOR_" & Session("gs_UserID") & "_" & vlSettingID
                gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), vlSettingID, vlSelectionFormula, False, "", False)
                vlSelectionFormula = vlSettingID
            End If

            'Open standard report
            Dim vl_Report As String

            ' Only the path build and the print call are guarded; failures in the settings query
            ' or write above reach the caller.
            Try
                ' pReport is treated as a file name inside the folder held in session ReportsPath.
                vl_Report = Session("ReportsPath") & "\" & vlReport
                ' The count of 2 matches the two filled slots in arrParamFields and
                ' arrParamValues.
                gp_PrintReportNET("PV", vl_Report, vlSelectionFormula, 2, arrParamFields, arrParamValues, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")


            Catch ex As Exception
                ' The exception is logged and not rethrown, so the caller sees no failure.
                gp_LogExceptionHandler(ex, False, "")

            End Try
        End If
    End Sub
#End Region

#Region "Subroutines to UPDATE TEMPLATE (Need to modify if something changes)"
    ''' <summary>
    ''' Returns a filter for unposted entries (TEPosted=0) within the period, narrowed to a client
    ''' or project ID range according to the View By choice.
    ''' </summary>
    Private Function ff_getFilters() As String
        Dim strbox As String
        strbox = cmbViewBy.SelectedItem.Text
        ' Either the fixed word or the custom label kept in session selects the branch. The range
        ' bounds compare as strings and include both ends, e.g. from A to C gives ClientID >='A'
        ' and <='C'.
        If strbox = "Client" OrElse strbox = Session.Item("Client_CustomLabel") Then
            ff_getFilters = "{TimeExpense.TEPosted}=0 AND ({Project.ClientID} >='" & txtIDFrom.Text.Trim() & "' and {Project.ClientID} <='" & txtIDTo.Text.Trim() & "') AND {TimeExpense.TEDate}>={@periodfrom} AND {TimeExpense.TEDate}<={@periodto} "

        ElseIf strbox = "Project" OrElse strbox = Session.Item("gs_Project_CusLabels_0") Then
            ff_getFilters = "{TimeExpense.TEPosted}=0 AND ({TimeExpense.ProjectID} >='" & txtIDFrom.Text.Trim() & "' and {TimeExpense.ProjectID} <='" & txtIDTo.Text.Trim() & "') AND {TimeExpense.TEDate}>={@periodfrom} AND {TimeExpense.TEDate}<={@periodto} "

        Else
            ' Any other View By choice filters only on posting state and period.
            ff_getFilters = "{TimeExpense.TEPosted}=0 AND {TimeExpense.TEDate}>={@periodfrom} AND {TimeExpense.TEDate}<={@periodto} "

        End If
    End Function

    ''' <summary>
    ''' Fills the date boxes for the project in query-string ID: the To date comes from
    ''' ScheduledDate, and the From date is the earlier of the latest unpaid invoice date and the
    ''' oldest unbilled entry date.
    ''' </summary>
    Private Sub fp_SetDateForAutoBilling()
        Dim vlSQL As String
        Dim strMinInvoiceDate As String
        Dim strMinTEDate As String
        Dim strMinDate As String

        ' The query takes MAX, so strMinInvoiceDate holds the latest unpaid (PayID null) invoice
        ' dated before now.
        vlSQL = "SELECT MAX(InvoiceDate) From TransactionTable WHERE "
        vlSQL = vlSQL & "(PayID IS NULL) and (ProjectID = '" & gf_CleanString(Request.QueryString("ID")) & "') "
        ' SQL Server takes the date between quotes, while the other provider needs # delimiters.
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            vlSQL = vlSQL & "AND (InvoiceDate < '" & MakeUSDATE(Now(), False) & "');"
        Else
            vlSQL = vlSQL & "AND (InvoiceDate < #" & MakeUSDATE(Now(), False) & "#);"
        End If
        strMinInvoiceDate = gf_ExecuteQueryScalar(vlSQL, Session("CnGlobal"))

        ' With no earlier unpaid invoice, the From box gets the fixed start built from day 1,
        ' month 1 and year 1970, and the method returns before looking at any entries.
        If strMinInvoiceDate = "" Then
            txtDateFrom.Text = gf_ConvertDateToString("1", "1", "1970")
            txtDateTo.Text = Request.QueryString("ScheduledDate")
            Exit Sub
        End If

        ' This finds the oldest entry with TEPosted of -1 or 0 whose bill status is null or N.
        vlSQL = "SELECT MIN(TEDate) FROM TimeExpense WHERE "
        vlSQL = vlSQL & "(TEPosted = -1 OR TEPosted = 0) "
        vlSQL = vlSQL & "AND (TEBillStatus IS NULL OR TEBillStatus = 'N') "
        vlSQL = vlSQL & "AND (ProjectID = '" & gf_CleanString(Request.QueryString("ID")) & "') "
        strMinTEDate = gf_ExecuteQueryScalar(vlSQL, Session("CnGlobal"))

        ' If there are no such entries, the invoice date is used. Otherwise the earlier date wins:
        ' an entry dated after the last invoice yields the invoice date, and an older one yields
        ' its own date.
        If strMinTEDate = "" Then
            strMinDate = strMinInvoiceDate
        Else
            If CDate(strMinTEDate) > CDate(strMinInvoiceDate) Then
                strMinDate = strMinInvoiceDate
            Else
                strMinDate = strMinTEDate
            End If
        End If

        ' The date is written back as text in the current culture's format, which is the form
        ' fp_PrintReport later parses with CDate.
        txtDateFrom.Text = CDate(strMinDate)
        txtDateTo.Text = Request.QueryString("ScheduledDate")


    End Sub

    ''' <summary>
    ''' For each grid row, reloads the TimeEntry record by TEID, applies the row's checkboxes and
    ''' text boxes, saves it, and mirrors the same values into the ViewState TimeDetails table.
    ''' </summary>
    Private Sub fp_UpdateTimeEntries()
        Dim blnExclude As Boolean
        Dim blnMarkBilled As Boolean
        Dim blnBillable As Boolean
        Dim blnXtra As Boolean
        Dim iRow As Integer
        Dim rsTimeExpense As DataTable
        Dim rowFND() As DataRow
        Dim strTEID As String
        Dim sbSQL As New StringBuilder
        Dim daTEDetails As OleDbDataAdapter = Nothing
        Dim cbTEDetails As OleDbCommandBuilder = Nothing
        Dim dt As DataTable

        dt = CType(ViewState("TimeDetails"), DataTable)

        Try
            ' The 1=2 condition returns no rows; the adapter only gives the command builder the
            ' TimeEntry schema so it can generate the UPDATE used at the end of each pass.
            sbSQL.Append("SELECT * FROM TimeEntry WHERE 1=2;")
            daTEDetails = New OleDbDataAdapter(sbSQL.ToString, CType(Session("cnGlobal"), OleDbConnection))
            cbTEDetails = New OleDbCommandBuilder(daTEDetails)
            ' With OverwriteChanges, the generated UPDATE matches on the primary key only, so it
            ' overwrites changes made by others since the record was read.
            cbTEDetails.ConflictOption = ConflictOption.OverwriteChanges

            'Update TimeDetails
            For iRow = 0 To gridTEDetails.Rows.Count - 1
                ' The TEID column's position is found by gp_GetCellIndex rather than fixed.
                strTEID = gridTEDetails.Rows(iRow).Cells(mdlWebUI.gp_GetCellIndex(gridTEDetails, "TEID")).Text

                sbSQL.Clear()
                sbSQL.Append("SELECT * FROM TimeEntry WHERE TEID='" & strTEID & "';")
                ' The first match is indexed directly; a TEID missing from ViewState, or a record
                ' missing from the database, throws. The Catch then logs it and skips the
                ' remaining rows, while earlier rows stay saved.
                rowFND = CType(ViewState("TimeDetails"), DataTable).Select("TEID='" & strTEID & "'")
                rsTimeExpense = mdlGDataAccess.gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), sbSQL.ToString, True)

                ' The row index is offset by 1 here and by 2 more inside ff_GetTemplateCellValue,
                ' so grid row 0 reads gridTEDetails$ctl03$chkExclude.
                blnExclude = ff_GetTemplateCellValue(iRow + 1, "chkExclude", False)
                blnMarkBilled = ff_GetTemplateCellValue(iRow + 1, "chkMarkBilled", False)
                blnBillable = ff_GetTemplateCellValue(iRow + 1, "chkBillable", False)
                blnXtra = ff_GetTemplateCellValue(iRow + 1, "chkExtra", False)

                rsTimeExpense.Rows(0).BeginEdit()

                ' Exclude takes priority: N clears BRID, P leaves BRID as it was, and L links the
                ' entry to this session's GUID, which is the value fp_PrintReport's formula
                ' selects on.
                If blnExclude = True Then
                    rsTimeExpense.Rows(0).Item("TEBillStatus") = "N"
                    rsTimeExpense.Rows(0).Item("BRID") = DBNull.Value
                    rowFND(0).Item("TEBillStatus") = "N"
                Else
                    If blnMarkBilled = True Then
                        rsTimeExpense.Rows(0).Item("TEBillStatus") = "P"
                        rowFND(0).Item("TEBillStatus") = "P"
                    Else
                        rsTimeExpense.Rows(0).Item("TEBillStatus") = "L"
                        rsTimeExpense.Rows(0).Item("BRID") = Session("BR_SessionGUID").ToString()
                        rowFND(0).Item("TEBillStatus") = "L"
                    End If
                End If

                ' Flags are stored as -1 for true and 0 for false.
                If blnBillable = True Then
                    rsTimeExpense.Rows(0).Item("TEBill") = -1
                    rowFND(0).Item("Billable") = -1
                Else
                    rsTimeExpense.Rows(0).Item("TEBill") = 0
                    rowFND(0).Item("Billable") = 0


                End If
                'Added the extra work check box to the template.
                If blnXtra = True Then
                    rsTimeExpense.Rows(0).Item("TEXtraWork") = -1
                    rowFND(0).Item("Xtra") = -1
                Else
                    rsTimeExpense.Rows(0).Item("TEXtraWork") = 0
                    rowFND(0).Item("Xtra") = 0
                End If

                ' The text is converted with CDbl; a control that is not found yields "0", so the
                ' value is 0.
                rsTimeExpense.Rows(0).Item("TEHours") = CDbl(ff_GetTemplateCellValue(iRow + 1, "txtTEHours", True))
                rsTimeExpense.Rows(0).Item("TEBillRate") = CDbl(ff_GetTemplateCellValue(iRow + 1, "txtBillRate", True))
                rowFND(0)("TEHours") = rsTimeExpense.Rows(0).Item("TEHours")
                rowFND(0)("TEBillRate") = rsTimeExpense.Rows(0).Item("TEBillRate")

                'Note save for later
                rsTimeExpense.Rows(0).Item("TEMemo") = ff_GetTemplateCellValue(iRow + 1, "TextMemo", True)
                ' Appending "" turns DBNull into an empty string, so a null memo counts as no
                ' memo.
                If rsTimeExpense.Rows(0).Item("TEMemo") & "" = "" Then
                    rsTimeExpense.Rows(0).Item("TEMemoExists") = 0
                Else
                    rsTimeExpense.Rows(0).Item("TEMemoExists") = -1
                End If

                rsTimeExpense.Rows(0).EndEdit()
                ' Each record is saved as soon as it is edited, one update per grid row.
                daTEDetails.Update(rsTimeExpense)
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            dt.Dispose()
            daTEDetails.Dispose()
            cbTEDetails.Dispose()
            sbSQL = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same per-row pattern as fp_UpdateTimeEntries for ExpenseLog records, but also
    ''' rounds units, cost and markup and recalculates the charge and foreign-currency cost.
    ''' </summary>
    Private Sub fp_UpdateExpenseEntries()
        Dim blnExclude As Boolean
        Dim blnMarkBilled As Boolean
        Dim blnXtra As Boolean
        Dim iRow As Integer
        Dim rsExpenseLog As DataTable
        Dim rowFND() As DataRow
        Dim strELID As String
        Dim sbSQL As New StringBuilder
        Dim daExpenseDetails As OleDbDataAdapter = Nothing
        Dim cbExpenseDetails As OleDbCommandBuilder = Nothing
        Dim dt As DataTable

        dt = CType(ViewState("ExpenseDetails"), DataTable)

        'Expense Variables
        Dim lcost, lmarkup, ltax1, ltax2, ltax3 As Decimal
        ' These are declared once, outside the loop, so any of them keeps the value from an
        ' earlier row when its column below is empty.
        Dim lUnits, purTaxRate As Decimal

        Try
            sbSQL.Append("SELECT * FROM ExpenseLog WHERE 1=2;")
            daExpenseDetails = New OleDbDataAdapter(sbSQL.ToString, CType(Session("cnGlobal"), OleDbConnection))
            cbExpenseDetails = New OleDbCommandBuilder(daExpenseDetails)
            cbExpenseDetails.ConflictOption = ConflictOption.OverwriteChanges

            'Update ExpenseDetails
            For iRow = 0 To gridTEDetails.Rows.Count - 1
                strELID = gridTEDetails.Rows(iRow).Cells(mdlWebUI.gp_GetCellIndex(gridTEDetails, "TEID")).Text

                sbSQL.Clear()
                sbSQL.Append("SELECT * FROM ExpenseLog WHERE ELID='" & strELID & "';")
                rsExpenseLog = mdlGDataAccess.gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), sbSQL.ToString, True)
                ' ViewState ExpenseDetails keys its rows by a TEID column, which holds the ELID
                ' value read from the grid.
                rowFND = CType(ViewState("ExpenseDetails"), DataTable).Select("TEID='" & strELID & "'")

                blnExclude = ff_GetTemplateCellValue(iRow + 1, "chkExclude", False)
                blnMarkBilled = ff_GetTemplateCellValue(iRow + 1, "chkMarkBilled", False)
                blnXtra = ff_GetTemplateCellValue(iRow + 1, "chkExtra", False)

                rsExpenseLog.Rows(0).BeginEdit()

                If blnExclude = True Then
                    rsExpenseLog.Rows(0).Item("ELBilled") = "N"
                    rsExpenseLog.Rows(0).Item("BRID") = DBNull.Value
                    rowFND(0).Item("TEBillStatus") = "N"
                Else
                    If blnMarkBilled = True Then
                        rsExpenseLog.Rows(0).Item("ELBilled") = "P"
                        rowFND(0).Item("TEBillStatus") = "P"
                    Else
                        rsExpenseLog.Rows(0).Item("ELBilled") = "L"
                        rsExpenseLog.Rows(0).Item("BRID") = Session("BR_SessionGUID").ToString()
                        rowFND(0).Item("TEBillStatus") = "L"
                    End If
                End If

                If Convert.ToBoolean(ff_GetTemplateCellValue(iRow + 1, "chkBillable", False)) = True Then
                    rsExpenseLog.Rows(0).Item("ELBillable") = -1
                    rowFND(0).Item("Billable") = -1
                Else
                    rsExpenseLog.Rows(0).Item("ELBillable") = 0
                    rowFND(0).Item("Billable") = 0


                End If

                If blnXtra = True Then
                    rsExpenseLog.Rows(0).Item("ELXtra") = -1
                    rowFND(0).Item("Xtra") = -1
                Else
                    rsExpenseLog.Rows(0).Item("ELXtra") = 0
                    rowFND(0).Item("Xtra") = 0
                End If

                ' FormatNumber rounds to gs_DecimalPlacesForUnits and the text is converted back,
                ' e.g. 2.3456 with 2 places is stored as 2.35.
                rsExpenseLog.Rows(0).Item("ELUnits") = CDbl(FormatNumber(ff_GetTemplateCellValue(iRow + 1, "txtTEHours", True), gs_DecimalPlacesForUnits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                ' Cost is rounded to gs_DecimalPlacesForRates and markup to the session's
                ' DecimalPlacesForAmounts; the ViewState row then copies the rounded values.
                rsExpenseLog.Rows(0).Item("ELCost") = CDec(FormatCurrency(ff_GetTemplateCellValue(iRow + 1, "txtCostRate", True), gs_DecimalPlacesForRates, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                rsExpenseLog.Rows(0).Item("ELMarkup") = CDbl(FormatNumber(ff_GetTemplateCellValue(iRow + 1, "txtBillRate", True), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                rowFND(0)("TECostRate") = rsExpenseLog.Rows(0).Item("ELCost")
                rowFND(0)("TEHours") = rsExpenseLog.Rows(0).Item("ELUnits")
                rowFND(0)("TEBillRate") = rsExpenseLog.Rows(0).Item("ELMarkup")

                ' The purchase tax rate is taken only when the column is non-empty.
                If rsExpenseLog.Rows(0).Item("PurchaseTaxRate") & "" <> "" Then
                    purTaxRate = rsExpenseLog.Rows(0).Item("PurchaseTaxRate")
                End If
                If rsExpenseLog.Rows(0).Item("ELUnits").ToString <> "" Then
                    lUnits = CDbl(rsExpenseLog.Rows(0).Item("ELUnits"))
                End If
                If rsExpenseLog.Rows(0).Item("ELCost").ToString <> "" Then
                    lcost = CDbl(rsExpenseLog.Rows(0).Item("ELCost"))
                End If
                If rsExpenseLog.Rows(0).Item("ELMarkup").ToString <> "" Then
                    lmarkup = CDbl(rsExpenseLog.Rows(0).Item("ELMarkup"))
                End If

                'Note save for later
                rsExpenseLog.Rows(0).Item("ELMemo") = ff_GetTemplateCellValue(iRow + 1, "TextMemo", True)
                If rsExpenseLog.Rows(0).Item("ELMemo") & "" = "" Then
                    rsExpenseLog.Rows(0).Item("ELMemoFlag") = 0
                Else
                    rsExpenseLog.Rows(0).Item("ELMemoFlag") = -1
                End If

                If rsExpenseLog.Rows(0).Item("ELTax1").ToString <> "" Then
                    ltax1 = CDbl(rsExpenseLog.Rows(0).Item("ELTax1"))
                End If
                If rsExpenseLog.Rows(0).Item("ELTax2").ToString <> "" Then
                    ltax2 = CDbl(rsExpenseLog.Rows(0).Item("ELTax2"))
                End If
                If rsExpenseLog.Rows(0).Item("ELTax3").ToString <> "" Then
                    ltax3 = CDbl(rsExpenseLog.Rows(0).Item("ELTax3"))
                End If

                ' The charge is recomputed by fp_GetELChargeAmount from the just-edited units,
                ' cost and markup plus the stored taxes and purchase tax rate.
                rsExpenseLog.Rows(0).Item("ELChgAmt") = CDec(fp_GetELChargeAmount(lcost, lUnits, ltax1, ltax2, ltax3, lmarkup, purTaxRate, False))

                ' The foreign cost is the multiplier times the rounded cost, e.g. 1.5 × 10 gives
                ' 15.
                rsExpenseLog.Rows(0).Item("ELCostForeign") = rsExpenseLog.Rows(0).Item("CurrencyMultiplier") * rsExpenseLog.Rows(0).Item("ELCost")

                rsExpenseLog.Rows(0).EndEdit()
                daExpenseDetails.Update(rsExpenseLog)
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            dt.Dispose()
            daExpenseDetails.Dispose()
            cbExpenseDetails.Dispose()
            sbSQL = Nothing
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Finds a control in gridTEDetails by its composed $-separated name and returns its Checked
    ''' value for checkboxes or its Text for text boxes. It returns "0" if the control is absent,
    ''' and Nothing after logging any exception.
    ''' </summary>
    Private Function ff_GetTemplateCellValue(ByVal rowID As Integer, ByVal controlName As String, Optional ByVal IsTextBox As Boolean = False) As Object
        Try
            ' "0" converts to False for the checkbox callers and to 0 through CDbl for the numeric
            ' text boxes.
            Dim objCellValue As Object = "0" 'Initialized to false by default
            Dim chkBox As CheckBox
            Dim txtBox As TextBox
            Dim strRow As String

            If rowID <= 7 Then
                ' + binds tighter than &, so this is "0" & (rowID + 2): rowID 3 gives "05", rowID
                ' 7 gives "09", and from rowID 8 on no padding is added, e.g. 8 gives "10".
                strRow = "0" & rowID + 2
            Else
                strRow = rowID + 2
            End If

            If IsTextBox = False Then
                ' The name must match the grid's generated row container, ctl followed by two or
                ' more digits.
                chkBox = CType(FindControl("gridTEDetails$ctl" & strRow & "$" & controlName), CheckBox)

                If Not chkBox Is Nothing Then
                    objCellValue = chkBox.Checked
                End If
            Else
                txtBox = CType(FindControl("gridTEDetails$ctl" & strRow & "$" & controlName), TextBox)

                If Not txtBox Is Nothing Then
                    objCellValue = txtBox.Text
                End If

            End If

            Return objCellValue
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

End Class
