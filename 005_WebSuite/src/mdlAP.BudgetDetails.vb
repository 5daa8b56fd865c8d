' Reads one budget's lines for the grid, saves edited lines back and deletes a budget's lines, and
' defines two enums of short codes used alongside them. GetBudgetAccountDetailsTable moves the
' requested range back one year and builds a query that depends on the session value
' "gs_DataProvider". On the "SQL" provider it also adds a placeholder row for each parent account
' that the budget's lines point to. SaveBudgetAccountDetail and DeleteBudgetAccountDetails both
' act on the class field _BudgetAccountID. Save also needs GetBudgetDetailDataTableSchema to fill
' _dt_BD and _da_BD before any row is added. Connection and user come from the "cnGlobal" and
' "gs_UserID" session values.
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Data
Imports System.Exception
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports BQ.Controls
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.Web.Services.Protocols
Partial Public Module mdlAP
#Region "Constants/Enumerations"

    ''' <summary>
    ''' Members take the values of the accounting library's PayeeType (0, 1 and 2).
    ''' </summary>
    Public Enum PayeeType As Short
        'Never change the order of the following 3 fields
        VENDOR = BQAccounting2017.BQAccounting.PayeeType.VENDOR
        EMPLOYEE = BQAccounting2017.BQAccounting.PayeeType.EMPLOYEE
        CLIENT = BQAccounting2017.BQAccounting.PayeeType.CLIENT
    End Enum

    Partial Public Class BudgetAccountDetail

        ''' <summary>
        ''' Removes every character except hex digits and hyphens, so "{ab-12}" becomes "ab-12".
        ''' Callers add their own braces around the result. Concatenating with "" first turns
        ''' Nothing into text before the filter runs.
        ''' </summary>
        Private Shared Function SafeGuidText(ByVal value As Object) As String
            Return Regex.Replace(CStr(value & ""), "[^0-9A-Fa-f-]", "")
        End Function

        ''' <summary>
        ''' Returns one row per account in the budget, with the account's prior-year accrual total
        ''' in PreviousAmount. Parameters are untyped, so callers may pass strings or dates. If an
        ''' exception is raised before the table loads, the result is Nothing.
        ''' </summary>
        Public Function GetBudgetAccountDetailsTable(isSchemaOnly, BudgetAccountID, startdate, enddate) As DataTable
            Dim dtSelected As DataTable = Nothing
            Dim sSQL As String = ""
            Dim psSQL As String = ""
            Dim dNewRow As DataRow
            Dim t_dr As DataRowCollection
            Dim newstartdate As Date
            Dim neenddate As Date
            newstartdate = New Date
            neenddate = New Date
            ' AddYears keeps the day and month, clamping 29 February to the 28th, and .Date drops
            ' any time of day.
            newstartdate = Convert.ToDateTime(startdate).AddYears(-1).Date
            neenddate = Convert.ToDateTime(enddate).AddYears(-1).Date

            ' The parameters are overwritten, so every query below filters on the prior-year range
            ' rather than the range passed in.
            startdate = newstartdate
            enddate = neenddate

            Try
                ' Outer query groups by AccountID. The derived table badold sums
                ' ProfitAndLossAccrual amounts in range per account, and "OR pala.AccountID IS
                ' NULL" keeps accounts with no accruals at all. An account whose accruals all fall
                ' outside the range drops out of badold, so its PreviousAmount comes back NULL.
                If Current.Session("gs_DataProvider") = "SQL" Then
                    ' GUID and memo columns are converted to NVARCHAR(MAX) so they can pass
                    ' through MAX, which SQL Server does not apply to uniqueidentifier columns
                    ' directly.
                    sSQL = " SELECT MAX(CONVERT(NVARCHAR(MAX), bad.BudgetAccountDetailID)) AS BudgetAccountDetailID,	MAX(CONVERT(NVARCHAR(MAX), bad.BudgetAccountID)) AS BudgetAccountID,MAX(bad.AccountID) AS AccountID, "
                    sSQL &= " MAX(al.ParentAccountID) AS ParentAccountID,	MAX(CONVERT(NVARCHAR(MAX), bad.BudgetAccountMemo)) AS BudgetAccountMemo,MAX(bad.Amount) AS Amount,SUM(badold.PreviousAmount) AS PreviousAmount, "
                    ' PercentageChange and difference are empty columns that exist only so the
                    ' returned table has places to fill later.
                    sSQL &= " CAST(NULL AS NVARCHAR(MAX)) AS PercentageChange,CAST(NULL AS MONEY) AS [difference],MAX(bad.CreatedOn) AS CreatedOn,MAX(bad.CreatedBy) AS CreatedBy,MAX(bad.LastUpdated) AS LastUpdated, "
                    sSQL &= " MAX(bad.LastUpdatedBy) AS LastUpdatedBy,MAX(atl.AccountTypeName) AS AccountTypeName,MAX(atl.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel FROM BudgetAccountDetail bad  "

                    sSQL &= " LEFT JOIN ( "
                    sSQL &= " SELECT	MAX(CONVERT(NVARCHAR(MAX), BudgetAccountDetailID)) AS BudgetAccountDetailID,MAX(CONVERT(NVARCHAR(MAX), bad.BudgetAccountID)) AS BudgetAccountID, "
                    sSQL &= " MAX(bad.AccountID) AS AccountID,MAX(CONVERT(NVARCHAR(MAX), BudgetAccountMemo)) AS BudgetAccountMemo,MAX(bad.Amount) AS Amount,SUM(pala.Amount) AS PreviousAmount, "
                    sSQL &= " CAST(NULL AS NVARCHAR(MAX)) AS PercentageChange,CAST(NULL AS MONEY) AS [difference],MAX(bad.CreatedOn) AS CreatedOn,MAX(bad.CreatedBy) AS CreatedBy, "
                    sSQL &= " MAX(bad.LastUpdated) AS LastUpdated,MAX(bad.LastUpdatedBy) AS LastUpdatedBy "
                    sSQL &= " FROM BudgetAccountDetail bad "
                    sSQL &= " LEFT JOIN ProfitAndLossAccrual pala	ON bad.AccountID = pala.AccountID "
                    ' Both range ends are inclusive under BETWEEN, and the budget ID is rebuilt as
                    ' a braced GUID literal.
                    sSQL += " WHERE bad.BudgetAccountID = '{" & SafeGuidText(BudgetAccountID) & "}' AND (pala.InvoiceDate BETWEEN '" & MakeUSDATE(CDate(startdate), False) & "' AND '" & MakeUSDATE(CDate(enddate), False) & "' OR pala.AccountID IS NULL) "
                    sSQL &= " GROUP BY bad.AccountID "
                    sSQL &= " ) badold ON bad.AccountID=badold.AccountID "
                    sSQL &= " LEFT JOIN AccountList al ON bad.AccountID = al.AccountID "
                    sSQL &= " LEFT JOIN AccountTypeList atl ON al.AccountTypeID = atl.AccountTypeID "

                    sSQL += " WHERE bad.BudgetAccountID = '{" & SafeGuidText(BudgetAccountID) & "}' GROUP BY bad.AccountID "
                Else
                    ' In the non-SQL branch the joins are nested in parentheses, as Access
                    ' requires for several joins. IIF(ISNULL(...)) turns null memos and amounts
                    ' into '' and 0. The accrual join is direct here, so PreviousAmount sums the
                    ' accrual rows that pass the date filter for each account.
                    sSQL = " SELECT	MAX( bad.BudgetAccountDetailID) AS BudgetAccountDetailID,MAX(bad.BudgetAccountID) AS BudgetAccountID,MAX(bad.AccountID) AS AccountID,MAX(al.ParentAccountID) AS ParentAccountID,	 "
                    sSQL &= " MAX(cstr(IIF(ISNULL(bad.BudgetAccountMemo),'',bad.BudgetAccountMemo))) AS BudgetAccountMemo,MAX(IIF(ISNULL(bad.Amount),0,bad.Amount)) AS Amount,SUM(IIF(ISNULL(pala.Amount),0,pala.Amount)) AS PreviousAmount, "
                    sSQL &= " CStr('') AS PercentageChange,CStr('') AS [difference],MAX(bad.CreatedOn) AS CreatedOn,MAX(bad.CreatedBy) AS CreatedBy,MAX(bad.LastUpdated) AS LastUpdated,MAX(bad.LastUpdatedBy) AS LastUpdatedBy, "
                    sSQL &= " MAX(atl.AccountTypeName) AS AccountTypeName,MAX(atl.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel "
                    sSQL &= " FROM (((BudgetAccountDetail bad "
                    sSQL &= " LEFT JOIN AccountList al ON bad.AccountID = al.AccountID) "
                    sSQL &= " LEFT JOIN AccountTypeList atl ON al.AccountTypeID = atl.AccountTypeID) "
                    sSQL &= " LEFT JOIN ProfitAndLossAccrual pala	ON bad.AccountID = pala.AccountID) "
                    ' The statement is left open here; the GUID literal and date filter are
                    ' appended in the second provider branch below.
                    sSQL &= " WHERE bad.BudgetAccountID = "
                End If
                If Current.Session("gs_DataProvider") = "SQL" Then
                    ' Builds one row per parent account referenced by this budget's lines, with a
                    ' new NEWID() key, an empty memo and null amounts. Type name and display order
                    ' are taken from the grouped child rows. For example, lines for accounts A1
                    ' and A2 that share parent P give one row for P. "BAD.BudgetAccountDetailID IS
                    ' NOT NULL" keeps only parents with at least one child in the budget.
                    psSQL = " SELECT NEWID() AS BudgetAccountDetailID,MAX(BAD.BudgetAccountID) AS BudgetAccountID,al.AccountID AS AccountID,MAX(al.ParentAccountID) AS ParentAccountID,	MAX(CONVERT(NVARCHAR(MAX), '')) AS BudgetAccountMemo,MAX(CAST(NULL AS MONEY)) AS Amount,MAX(CAST(NULL AS MONEY)) AS PreviousAmount, "
                    psSQL &= " MAX(CAST(NULL AS NVARCHAR(MAX))) AS PercentageChange,MAX(CAST(NULL AS MONEY)) AS [difference],MAX(BAD.CreatedOn) AS CreatedOn,MAX(BAD.CreatedBy) AS CreatedBy,	MAX(BAD.LastUpdated) AS LastUpdated, "
                    psSQL &= " MAX(BAD.LastUpdatedBy) AS LastUpdatedBy,MAX(BAD.AccountTypeName) AS AccountTypeName,MAX(BAD.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel FROM AccountList al LEFT JOIN "
                    psSQL &= " ( "
                    psSQL &= " SELECT MAX(CONVERT(NVARCHAR(MAX), BudgetAccountDetailID)) AS BudgetAccountDetailID,MAX(CONVERT(NVARCHAR(MAX), bad.BudgetAccountID)) AS BudgetAccountID,MAX(bad.AccountID) AS AccountID, "
                    psSQL &= " MAX(al.ParentAccountID) AS ParentAccountID,	MAX(CONVERT(NVARCHAR(MAX), BudgetAccountMemo)) AS BudgetAccountMemo,NULL AS Amount,NULL AS PreviousAmount,CAST(NULL AS NVARCHAR(MAX)) AS PercentageChange, "
                    psSQL &= " CAST(NULL AS MONEY) AS [difference],MAX(bad.CreatedOn) AS CreatedOn,MAX(bad.CreatedBy) AS CreatedBy,MAX(bad.LastUpdated) AS LastUpdated,MAX(bad.LastUpdatedBy) AS LastUpdatedBy, "
                    psSQL &= " MAX(atl.AccountTypeName) AS AccountTypeName,MAX(atl.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel FROM BudgetAccountDetail bad "
                    psSQL &= " LEFT JOIN AccountList al "
                    psSQL &= " ON bad.AccountID = al.AccountID "
                    psSQL &= " LEFT JOIN AccountTypeList atl "
                    psSQL &= " ON al.AccountTypeID = atl.AccountTypeID "
                    psSQL &= " LEFT JOIN ProfitAndLossAccrual pala "
                    psSQL &= " ON bad.AccountID = pala.AccountID "
                    psSQL += " WHERE bad.BudgetAccountID = '{" & SafeGuidText(BudgetAccountID) & "}' AND (pala.InvoiceDate BETWEEN '" & MakeUSDATE(CDate(startdate), False) & "' AND '" & MakeUSDATE(CDate(enddate), False) & "' OR pala.AccountID IS NULL) "
                    psSQL &= " GROUP BY bad.AccountID) BAD  "
                    psSQL &= " ON al.AccountID=BAD.ParentAccountID WHERE BAD.BudgetAccountDetailID IS NOT  NULL GROUP BY al.AccountID "
                Else
                    ' Uses the Access literal forms: {guid {...}} for the ID and # delimiters
                    ' around the dates. psSQL stays empty in this branch.
                    sSQL += "{guid {" & SafeGuidText(BudgetAccountID) & "}} "
                    sSQL += " AND (pala.InvoiceDate BETWEEN #" & MakeUSDATE(CDate(startdate), False) & "# AND #" & MakeUSDATE(CDate(enddate), False) & "# OR pala.AccountID IS NULL) GROUP BY bad.AccountID ;"
                End If
                ' The main result also fixes the column set that the parent rows below are copied
                ' into.
                dtSelected = gf_GetDataTable2(CType(Current.Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                ' The loop runs only when gf_GetDataRows returns rows.
                t_dr = gf_GetDataRows(psSQL)
                If t_dr IsNot Nothing Then
                    For Each dr As DataRow In t_dr
                        dNewRow = dtSelected.NewRow
                        dNewRow("BudgetAccountDetailID") = dr("BudgetAccountDetailID")
                        dNewRow("BudgetAccountID") = dr("BudgetAccountID")
                        dNewRow("AccountID") = dr("AccountID")
                        dNewRow("ParentAccountID") = dr("ParentAccountID")
                        dNewRow("BudgetAccountMemo") = dr("BudgetAccountMemo")
                        dNewRow("Amount") = dr("Amount")
                        dNewRow("PreviousAmount") = dr("PreviousAmount")
                        dNewRow("PercentageChange") = dr("PercentageChange")
                        dNewRow("difference") = dr("difference")
                        dNewRow("CreatedOn") = dr("CreatedOn")
                        dNewRow("CreatedBy") = dr("CreatedBy")
                        dNewRow("LastUpdated") = dr("LastUpdated")
                        dNewRow("LastUpdatedBy") = dr("LastUpdatedBy")
                        dNewRow("AccountTypeName") = dr("AccountTypeName")
                        dNewRow("DisplayOrder") = dr("DisplayOrder")
                        dNewRow("AccountLevel") = dr("AccountLevel")

                        ' A parent row is added only if no row with the same AccountID exists yet.
                        ' An account that has its own budget line therefore keeps that line
                        ' instead of the placeholder.
                        Dim dr_test As DataRow()
                        dr_test = dtSelected.Select("AccountID='" & dNewRow("AccountID") & "'")
                        If dr_test Is Nothing OrElse dr_test.Length = 0 Then
                            dtSelected.Rows.Add(dNewRow)
                        End If
                    Next
                End If
                ' Marks every row, including the added parents, as Unchanged, so the caller starts
                ' with no pending changes.
                dtSelected.AcceptChanges()
            Catch ex As Exception
                ' Errors are logged and swallowed; the caller gets whatever dtSelected held at
                ' that point.
                gp_LogExceptionHandler(ex, False, "")
            End Try
            Return dtSelected
        End Function
        ''' <summary>
        ''' Copies each row of dtSave into a fresh schema-only table and sends them through _da_BD.
        ''' Every copied row is in the Added state, so Update issues inserts only. Returns False on
        ''' any exception, after logging it.
        ''' </summary>
        Public Function SaveBudgetAccountDetail(ByVal dtSave As DataTable) As Boolean
            Try
                Dim dNewRow As DataRow
                ' The "WHERE 1=2" query returns no rows, so _dt_BD gets only the column layout and
                ' starts empty.
                GetBudgetDetailDataTableSchema("SELECT * FROM BudgetAccountDetail WHERE 1=2")
                For i As Integer = 0 To dtSave.Rows.Count - 1
                    dNewRow = _dt_BD.NewRow
                    dNewRow("BudgetAccountDetailID") = dtSave.Rows(i).Item("BudgetAccountDetailID")
                    ' The budget ID comes from the class field, not from the row, so every saved
                    ' line belongs to the current budget.
                    dNewRow("BudgetAccountID") = _BudgetAccountID
                    If Not IsDBNull(dtSave.Rows(i).Item("AccountID")) Then
                        dNewRow("AccountID") = dtSave.Rows(i).Item("AccountID")
                    Else
                        ' Rows with no account are skipped entirely, not saved with a null
                        ' account.
                        Continue For
                    End If
                    ' A memo that is blank or only whitespace is stored as NULL.
                    If dtSave.Rows(i).Item("BudgetAccountMemo").ToString().Trim() = "" Then
                        dNewRow("BudgetAccountMemo") = DBNull.Value
                    Else
                        dNewRow("BudgetAccountMemo") = dtSave.Rows(i).Item("BudgetAccountMemo")
                    End If
                    dNewRow("Amount") = dtSave.Rows(i).Item("Amount")
                    ' Missing audit values are written back into the caller's row, in UTC and with
                    ' an upper-cased user ID. The Else branch below can then copy them.
                    If String.IsNullOrEmpty(dtSave.Rows(i).Item("CreatedOn") & "") Then
                        dtSave.Rows(i).Item("CreatedOn") = DateTime.UtcNow
                    End If
                    If String.IsNullOrEmpty(dtSave.Rows(i).Item("CreatedBy") & "") Then
                        dtSave.Rows(i).Item("CreatedBy") = UCase(Current.Session("gs_UserID"))
                    End If
                    ' A row whose BudgetAccountID is present but empty as text gets fresh creation
                    ' stamps. Any other row keeps its existing CreatedOn and CreatedBy values.
                    If Not IsDBNull(dtSave.Rows(i).Item("BudgetAccountID")) AndAlso String.Concat(dtSave.Rows(i).Item("BudgetAccountID").ToString(), "") = "" Then
                        dNewRow("CreatedOn") = DateTime.UtcNow
                        dNewRow("CreatedBy") = UCase(Current.Session("gs_UserID"))
                    Else
                        dNewRow("CreatedOn") = dtSave.Rows(i).Item("CreatedOn")
                        dNewRow("CreatedBy") = dtSave.Rows(i).Item("CreatedBy")
                    End If
                    ' LastUpdated and LastUpdatedBy are refreshed on every saved row.
                    dNewRow("LastUpdated") = DateTime.UtcNow
                    dNewRow("LastUpdatedBy") = UCase(Current.Session("gs_UserID"))
                    _dt_BD.Rows.Add(dNewRow)
                Next
                _da_BD.Update(_dt_BD)
                Return True
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Removes every detail line of the current budget. Returns True only when gf_ExecuteQuery
        ''' reports a count above zero, so a budget with no lines gives False.
        ''' </summary>
        Public Function DeleteBudgetAccountDetails() As Boolean
            Dim sSQL As String = "DELETE From BudgetAccountDetail WHERE BudgetAccountID='{" & SafeGuidText(_BudgetAccountID) & "}';"
            If gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDb.OleDbConnection), sSQL) > 0 Then
                Return True
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Members without a value continue from the one before. So Check..GENJRNL are 0..5, and Bill =
    ''' 6 runs on to TAXPMT = 19. After Retainer = 23, Retainer_Applied is 24, and JRNL_PARENT_ENTRY
    ''' = 20 makes OTHER 21 and MNLINV 22. All values are distinct.
    ''' </summary>
    Public Enum TransactionType As Short
        Check
        EFT
        Transfer
        Deposit
        BillPay
        GENJRNL
        ''' <summary>
        ''' The two journal variants take 45 and 46 so the count can restart at Bill = 6 without
        ''' clashing.
        ''' </summary>
        GENJRNL_Accrual = 45
        GENJRNL_Cash = 46
        Bill = 6
        BillCredit
        CREDMEMO
        CCCHARGE
        CCCREDIT
        Discount
        Invoice
        ITEMRCPT
        LIABCHK
        PAYCHK
        Payment
        STMTCHG
        RCPT
        TAXPMT
        Retainer = 23
        Retainer_Applied
        JRNL_PARENT_ENTRY = 20
        OTHER
        MNLINV
        PayExpense = -4
        IncoiceCredit = 34
        WriteOff = 33
        NSF = 30
        ExpTaxBilled = 26
        ServiceTaxBilled = 25
        MST = 27
        MET = 29
        Debit = 31
        LegacyPayment = 32
        FixedFee = 42
        Service = 43
        Expense = 44
        PurchaseTax = 35
    End Enum
#End Region

End Module
