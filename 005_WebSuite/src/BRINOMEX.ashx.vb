' Works out the default rates, taxes, billable or reimbursable flags, income and expense accounts
' and currency for time and expense entries in an Ajax handler. It reads project, activity,
' expense, employee, fee-schedule and currency rows through the session connection stored under
' "cnGlobal". Each lookup hands its results back through ByRef parameters, so callers pass
' starting values in and read back whatever the queries filled. Where a query finds no row, the
' related outputs generally keep their incoming values. Project-level settings such as NoTax,
' ACRateSwitch and an expense fee schedule are read first and decide which table supplies the
' values. Typed activity IDs are also checked against a cached lookup table, with filter text
' escaped for DataTable.Select.
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.SessionState

Partial Public Class BRINOMEXAjax : Implements IHttpHandler, IRequiresSessionState
#Region "Timekeeping Display Process"


#Region "Ajax"

#Region "Retrieve Time Rates From System Settings"


    ''' <summary>
    ''' Fills bill and cost rates, classification, billable flag and three taxes for a time entry.
    ''' Rates come from gp_GetCorrectRates, and billable and taxes come from the activity.
    ''' </summary>
    Private Function GetAjaxTimeRatesAndClassification(ByVal context As System.Web.HttpContext, ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pActivityID As String, ByRef pBillRate As Double, ByRef pCostRate As Double, ByRef pClassification As String, ByRef pBillable As Integer, _
        ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double, Optional ByRef pIsOT As Boolean = False, Optional ByRef pMinHrs As Double = 0) As Boolean


        Dim lrstTcADD As DataRowCollection
        Dim lstrACMemo As String
        Dim lstrNoTax As String
        Dim lstrSQL As String
        Dim ldecBillRate As Decimal
        Dim ldecCostRate As Decimal
        Dim lstrTaxCode As String
        ' Rates pass through Decimal locals for gp_GetCorrectRates and are copied back
        ' afterwards. The incoming values are its starting point.
        ldecBillRate = CType(pBillRate, Decimal)
        ldecCostRate = CType(pCostRate, Decimal)

        ' The rates are read back from the Decimal locals below, so whatever gp_GetCorrectRates
        ' sets reaches the caller only through those copies. Classification, minimum hours and the
        ' three taxes are passed straight through.
        Call gp_GetCorrectRates(pEmployeeID, pActivityID, pProjectID, pIsOT, ldecBillRate, ldecCostRate, lstrTaxCode, pClassification, "", "", pMinHrs, pTax1, pTax2, pTax3)


        ' Converting from Decimal to Double can round values beyond about 15 significant digits.
        pCostRate = CType(ldecCostRate, Double)
        pBillRate = CType(ldecBillRate, Double)
        'Need to gets the Billable and Taxjuridsiction information


        'Check here for an Activity Level Setup
        lstrSQL = "SELECT ActivityBillable, Tax1_Rate, Tax2_Rate, Tax3_Rate, AC_Memo FROM Activity WHERE ActivityID='" & Replace(pActivityID, "'", "''") & "';"
        ' The activity row comes from gf_GetDataRows, while the NoTax query below passes the
        ' session connection explicitly.
        lrstTcADD = gf_GetDataRows(lstrSQL)

        lstrSQL = "SELECT NoTax FROM Project WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'"
        ' Only the exact text "-1" marks a no-tax project. Any other value, including empty text
        ' for a missing project, falls through to the activity taxes.
        lstrNoTax = gf_ExecuteQueryScalar(lstrSQL, CType(context.Session("cnGlobal"), OleDbConnection))

        ' With no activity row, billable and taxes stay as gp_GetCorrectRates left them, and
        ' NoTax is not applied.
        If Not lrstTcADD Is Nothing Then
            If lrstTcADD.Count > 0 Then
                ' CBool turns any nonzero value into True, and CInt(True) is -1 in VB. So a stored
                ' ActivityBillable of 1 comes back as -1, and null comes back as 0.
                pBillable = CInt(CBool(IIf(IsDBNull(lrstTcADD(0).Item("ActivityBillable")), 0, lrstTcADD(0).Item("ActivityBillable"))))

                ' NoTax overrides all three taxes, including positive ones that gp_GetCorrectRates
                ' supplied.
                If lstrNoTax = "-1" Then
                    pTax1 = 0
                    pTax2 = 0
                    pTax3 = 0
                Else

                    ' A positive tax from gp_GetCorrectRates or the caller wins, and only zero
                    ' or negative ones take the activity rate. Example: pTax1 = 5 stays 5, while
                    ' pTax2 = 0 becomes the activity's Tax2_Rate.
                    If pTax1 <= 0 Then pTax1 = CDbl(If(IsDBNull(lrstTcADD(0).Item("Tax1_Rate")), 0, lrstTcADD(0).Item("Tax1_Rate")))
                    If pTax2 <= 0 Then pTax2 = CDbl(If(IsDBNull(lrstTcADD(0).Item("Tax2_Rate")), 0, lrstTcADD(0).Item("Tax2_Rate")))
                    If pTax3 <= 0 Then pTax3 = CDbl(If(IsDBNull(lrstTcADD(0).Item("Tax3_Rate")), 0, lrstTcADD(0).Item("Tax3_Rate")))
                End If

            End If
        End If
        lrstTcADD = Nothing

        ' The method returns True whenever it returns at all. There is no Try block here, so any
        ' exception goes to the caller.
        Return True

    End Function
    ''' <summary>
    ''' Sets one rate, the bill rate when pIsBillRate is true and the cost rate otherwise. The
    ''' project's ACRateSwitch chooses whether it comes from the activity or the employee. The
    ''' billable flag and taxes then come from the activity. Unlike
    ''' GetAjaxTimeRatesAndClassification, this method ignores the project's NoTax and lets the
    ''' activity taxes overwrite the incoming ones.
    ''' </summary>
    Private Sub GetRatesFromEmpActivity(ByVal context As System.Web.HttpContext, ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pActivityID As String, ByRef pRate As Double, ByVal pIsBillRate As Boolean, _
                                        ByRef pACBillable As Integer, ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double)
        Dim sSQL As String
        Dim rdoTmp As IDataReader = Nothing

        sSQL = ""
        Dim objResult As Object

        ' Any failure is logged, not rethrown, leaving the ByRef values as far as they got.
        Try

            sSQL = "SELECT ACRateSwitch FROM Project WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'"
            objResult = gf_ExecuteQueryScalar(sSQL, CType(context.Session("cnGlobal"), OleDbConnection))


            ' The Object result is compared as text, so an empty result counts as "0". For
            ' example, a missing project means the switch is off and employee rates are used.
            If objResult = "" Then
                objResult = "0"
            End If

            ' Any value other than "0", such as "-1" or "1", selects the activity's rates.
            If objResult <> "0" Then
                sSQL = "SELECT AC_CostRate, AC_BillRate FROM Activity WHERE ActivityID='" & Replace(pActivityID, "'", "''") & "'"

                rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))


                ' No activity row leaves pRate as passed in. A null rate throws and is logged
                ' by the Catch.
                If rdoTmp.Read Then

                    If pIsBillRate = True Then
                        pRate = CDbl(rdoTmp("AC_BillRate"))
                    Else
                        pRate = CDbl(rdoTmp("AC_CostRate"))
                    End If

                End If

                Call gp_CloseReader(rdoTmp)
                ' The billable and tax lookup below runs for activity rates as well.

            Else
                ' Load the time rate from employee settings.

                sSQL = "SELECT EmpCostRate, EmpBillRate FROM Employee WHERE EmployeeID='" + Replace(pEmployeeID, "'", "''") + "';"
                rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

                If rdoTmp.Read Then
                    If pIsBillRate = True Then
                        ' A null employee rate throws, just as a null activity rate does. Going to
                        ' the Catch also skips the billable and tax lookup below.
                        pRate = CDbl(rdoTmp("EmpBillRate"))
                    Else
                        pRate = CDbl(rdoTmp("EmpCostRate"))
                    End If
                End If

                Call gp_CloseReader(rdoTmp)


            End If

            'Need to gets the Billable and Taxjuridsiction information

            'Check here for an Activity Level Setup
            sSQL = "SELECT ActivityBillable, Tax1_Rate, Tax2_Rate, Tax3_Rate, AC_Memo FROM Activity WHERE ActivityID='" & Replace(pActivityID, "'", "''") & "'"

            rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

            If rdoTmp.Read Then
                ' CInt is applied without CBool here, so a stored 1 stays 1, unlike the -1 that
                ' the other time-rate method produces.
                pACBillable = CInt(If(IsDBNull(rdoTmp("ActivityBillable")), 0, rdoTmp("ActivityBillable")))
                pTax1 = CDbl(If(IsDBNull(rdoTmp("Tax1_Rate")), 0, rdoTmp("Tax1_Rate")))
                pTax2 = CDbl(If(IsDBNull(rdoTmp("Tax2_Rate")), 0, rdoTmp("Tax2_Rate")))
                pTax3 = CDbl(If(IsDBNull(rdoTmp("Tax3_Rate")), 0, rdoTmp("Tax3_Rate")))
            End If

            Call gp_CloseReader(rdoTmp)

        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        Finally
            ' Closing the reader again in Finally releases a reader that an exception left open
            ' partway through.
            gp_CloseReader(rdoTmp)
        End Try

    End Sub

    ''' <summary>
    ''' Tries the project's active expense fee schedule first. The first detail row by priority that
    ''' matches the expense (directly or through an expense group) and the employee (directly or
    ''' through an employee group) supplies amount, cost, markup, taxes, reimbursable flag and
    ''' classification. Otherwise the Expense row supplies the defaults, and the project's NoTax
    ''' zeroes the taxes. Returns True on success and False on any exception.
    ''' </summary>
    Friend Shared Function GetAjaxExpenseRatesAndClassification(ByVal context As System.Web.HttpContext, ByVal pProjectID As String, ByVal pEmployeeID As String, _
                                            ByVal pExpenseID As String, ByRef pEFSAmount As Double, ByRef pCostRate As Double, ByRef pMarkUp As Double, _
                                            ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double, ByRef pReimbursable As Integer, ByRef pClassification As String, _
                                            ByRef pPurchaseTaxRate As Double) As Boolean

        Dim rdoTmp As IDataReader = Nothing
        Dim sSQL As String


        Try
            'Need to determine if a FS was assigned to get the correct billingrate

            Dim vExpMarkUp As Object
            sSQL = ""

            ' The project filter sits inside the ON clause with the status test. A FSExpID comes
            ' back only when the project links to a fee schedule whose Status is not 'InActive',
            ' and empty text means the fee-schedule path is skipped.
            sSQL = " SELECT Project.FSExpID FROM Project INNER JOIN FeeScheduleExp "
            sSQL = sSQL & " ON (Project.FSExpID = FeeScheduleExp.FSExpID and FeeScheduleExp.Status <> 'InActive' "
            sSQL = sSQL & " AND Project.ProjectID='" & Replace(pProjectID, "'", "''") & "') "

            vExpMarkUp = gf_ExecuteQueryScalar(sSQL, CType(context.Session("cnGlobal"), OleDbConnection))

            If vExpMarkUp <> "" Then

                sSQL = "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable, "
                sSQL = sSQL & "fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID,fsd.Classification, "
                sSQL = sSQL & "ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID "
                ' The LEFT JOINs expand a group-based detail row into one row per group member,
                ' and the RIGHT JOIN keeps every detail row whether or not a group member matches.
                ' The WHERE clause then narrows the rows to this expense and employee.
                sSQL = sSQL & " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail "
                sSQL = sSQL & "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON "
                sSQL = sSQL & "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
                sSQL = sSQL & "fsd.EmployeeID = Employee_1.EmployeeID) ON "
                sSQL = sSQL & "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
                sSQL = sSQL & " WHERE ((FSExpID = '" & Replace(vExpMarkUp.ToString, "'", "''") & "') "
                sSQL = sSQL & " AND ((fsd.ExpID = '" & Replace(Trim(pExpenseID), "'", "''") & "' OR "
                sSQL = sSQL & "ExpenseGroupDetail.ExpID = '" & Replace(Trim(pExpenseID), "'", "''") & "') AND "
                sSQL = sSQL & "(fsd.EmployeeID = '" & Replace(Trim(pEmployeeID), "'", "''") & "' OR "
                ' Only the first row is read, so the lowest PriorityNumber wins. For example, a
                ' direct employee row with priority 1 beats a group row with priority 2.
                sSQL = sSQL & "EmployeeGroupDetail.EmployeeID = '" & Replace(Trim(pEmployeeID), "'", "''") & "'))) ORDER BY PriorityNumber ASC;"

                rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

                If rdoTmp.Read() Then
                    ' Appending "" turns a null Amount or ExpCost into empty text. Empty text
                    ' cannot convert to Double, so the Catch runs and the method returns False.
                    pEFSAmount = rdoTmp("Amount") & ""
                    pCostRate = rdoTmp("ExpCost") & ""
                    If Not IsDBNull(rdoTmp("FSExpMarkup")) Then
                        pMarkUp = CDbl(rdoTmp("FSExpMarkup"))
                    Else
                        ' When the schedule row has no markup, the expense's own markup is used
                        ' instead.
                        pMarkUp = mdlTimeExpense.gf_getMarkUpFromExpense(pExpenseID.Trim)
                    End If
                    pTax1 = CDbl(If(IsDBNull(rdoTmp("Tax1_Rate")), 0, rdoTmp("Tax1_Rate")))
                    pTax2 = CDbl(If(IsDBNull(rdoTmp("Tax2_Rate")), 0, rdoTmp("Tax2_Rate")))
                    pTax3 = CDbl(If(IsDBNull(rdoTmp("Tax3_Rate")), 0, rdoTmp("Tax3_Rate")))
                    pReimbursable = CInt(If(IsDBNull(rdoTmp("Reimbursable")), 0, rdoTmp("Reimbursable")))
                    pClassification = rdoTmp("Classification") & ""

                    ' The purchase tax rate still comes from the Expense table on this path. Empty
                    ' text leaves the caller's value unchanged.
                    sSQL = "SELECT PurchaseTaxRate FROM Expense WHERE ExpID='" & Replace(pExpenseID, "'", "''") & "'"
                    Dim strPurchaseTaxRate As String = gf_ExecuteQueryScalar(sSQL, CType(context.Session("cnGlobal"), OleDbConnection))
                    If strPurchaseTaxRate <> "" Then
                        pPurchaseTaxRate = CDbl(strPurchaseTaxRate)
                    End If

                    GetAjaxExpenseRatesAndClassification = True
                    ' The reader is closed by the Finally block. NoTax is not applied to
                    ' fee-schedule taxes.
                    Exit Function
                Else
                    ' With no matching schedule row, control falls through to the Expense defaults
                    ' below.
                    Call gp_CloseReader(rdoTmp)
                End If
            End If

            'Retrieve CostRate, Markup and the tax codes
            sSQL = "SELECT ExpCost, ExpMarkup,Reimbursable, Tax1_Rate, Tax2_Rate, Tax3_Rate,PurchaseTaxRate FROM Expense WHERE ExpID='" & Replace(pExpenseID, "'", "''") & "'"

            rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

            sSQL = "SELECT NoTax FROM Project WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'"
            Dim lstrNoTax As String
            lstrNoTax = gf_ExecuteQueryScalar(sSQL, CType(context.Session("cnGlobal"), OleDbConnection))

            ' A missing Expense row leaves every output as passed in, and the method still returns
            ' True. Classification is never set on this path.
            If rdoTmp.Read Then
                pCostRate = CDbl(If(IsDBNull(rdoTmp("ExpCost")), 0, rdoTmp("ExpCost")))
                pMarkUp = CDbl(If(IsDBNull(rdoTmp("ExpMarkup")), 0, rdoTmp("ExpMarkup")))



                ' Same "-1" rule as for time entries. The purchase tax rate and reimbursable flag
                ' are not affected by NoTax.
                If lstrNoTax = "-1" Then
                    pTax1 = 0
                    pTax2 = 0
                    pTax3 = 0
                Else

                    pTax1 = CDbl(If(IsDBNull(rdoTmp("Tax1_Rate")), 0, rdoTmp("Tax1_Rate")))
                    pTax2 = CDbl(If(IsDBNull(rdoTmp("Tax2_Rate")), 0, rdoTmp("Tax2_Rate")))
                    pTax3 = CDbl(If(IsDBNull(rdoTmp("Tax3_Rate")), 0, rdoTmp("Tax3_Rate")))
                End If

                pPurchaseTaxRate = CDbl(If(IsDBNull(rdoTmp("PurchaseTaxRate")), 0, rdoTmp("PurchaseTaxRate")))

                pReimbursable = CInt(If(IsDBNull(rdoTmp("Reimbursable")), 0, rdoTmp("Reimbursable")))

            End If

            Call gp_CloseReader(rdoTmp)

            GetAjaxExpenseRatesAndClassification = True
            Return GetAjaxExpenseRatesAndClassification
        Catch ex As Exception
            ' Outputs assigned before the failure keep their new values.
            GetAjaxExpenseRatesAndClassification = False
            Return GetAjaxExpenseRatesAndClassification
        Finally
            gp_CloseReader(rdoTmp)
        End Try
    End Function

#End Region

#Region "Get Multi Currency Details"
    ''' <summary>
    ''' Uses the project's income and expense accounts when both are set. When both are empty, it
    ''' falls back to the activity row (pIsActivity "-1") or the expense row. Each ID is then mapped
    ''' to its display ID through a session-cached account table, and the default undeposited-funds
    ''' account is left out.
    ''' </summary>
    Private Sub GetIncomeAndExpenseAccountIDs(ByVal context As System.Web.HttpContext, ByVal pIsActivity As String, ByVal pItemID As String, ByVal pProjectID As String, ByRef pIncomeAccountDisplayText As String, ByRef pExpenseAccountDisplayText As String)

        Dim rdoTmp As IDataReader = Nothing
        Dim sSQL As String = ""
        Dim lAccountID As String = ""
        Dim lClassID As String = ""
        Dim mbRecordExists As Boolean = False

        Try

            'Get the Income and Expense Account IDs from Project table.

            sSQL = "SELECT IncomeAccountID, ExpenseAccountID FROM Project " & "WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'"

            rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

            If rdoTmp.Read Then
                lAccountID = CStr(If(IsDBNull(rdoTmp("IncomeAccountID")), "", rdoTmp("IncomeAccountID")))
                lClassID = CStr(If(IsDBNull(rdoTmp("ExpenseAccountID")), "", rdoTmp("ExpenseAccountID")))
                ' The project pair counts only when both IDs are present. For example, a project
                ' with an income account but no expense account leaves this False, yet the
                ' both-empty test below blocks the fallback, so the single project account is
                ' kept.
                If lAccountID <> [String].Empty AndAlso lClassID <> [String].Empty Then
                    mbRecordExists = True
                End If
            End If

            gp_CloseReader(rdoTmp)

            'Get the Income and Expense Account IDs from Activity Level or Expense table if nothing is available from Project level.

            If pIsActivity = "-1" Then
                sSQL = "SELECT IncomeAccountID, ExpenseAccountID FROM Activity " & "WHERE ActivityID='" & Replace(pItemID, "'", "''") & "'"

                If Not mbRecordExists Then
                    If lAccountID = [String].Empty AndAlso lClassID = [String].Empty Then

                        rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

                        If rdoTmp.Read Then
                            lAccountID = CStr(If(IsDBNull(rdoTmp("IncomeAccountID")), "", rdoTmp("IncomeAccountID")))
                            lClassID = CStr(If(IsDBNull(rdoTmp("ExpenseAccountID")), "", rdoTmp("ExpenseAccountID")))
                        End If

                    End If
                End If
                gp_CloseReader(rdoTmp)
            Else
                sSQL = "SELECT IncomeAccountID, ExpenseAccountID FROM Expense " & "WHERE ExpID ='" & Replace(pItemID, "'", "''") & "'"

                If Not mbRecordExists Then
                    If lAccountID = [String].Empty AndAlso lClassID = [String].Empty Then

                        rdoTmp = gf_ExecuteReader(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

                        If rdoTmp.Read Then
                            lAccountID = CStr(If(IsDBNull(rdoTmp("IncomeAccountID")), "", rdoTmp("IncomeAccountID")))
                            lClassID = CStr(If(IsDBNull(rdoTmp("ExpenseAccountID")), "", rdoTmp("ExpenseAccountID")))
                        End If

                    End If
                End If

                gp_CloseReader(rdoTmp)
            End If

            ' The account table is loaded once per session under this key, so later account
            ' changes are not seen while it stays cached.
            If context.Session("TcSVIncomeExpenseAccountTableAJAX") Is Nothing Then
                Dim il As AJAXEngine.GetDataTables = Nothing
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = il.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            End If
            Dim pTcSVAccountTable As DataTable = CType(context.Session("TcSVIncomeExpenseAccountTableAJAX"), DataTable)

            ' A missing or empty table leaves both display texts as passed in.
            If pTcSVAccountTable IsNot Nothing AndAlso pTcSVAccountTable.Rows.Count > 0 Then

                ' Clearing both first means an empty ID, or the undeposited-funds account, returns
                ' empty text.
                pIncomeAccountDisplayText = ""
                pExpenseAccountDisplayText = ""

                ' Currency functionality should not show the AP System Default Undeposited Funds account.
                Dim strIncomeExpenseUndepositedFundsAccount As String = gf_GetSettings(System.Web.HttpContext.Current.Session("cnGlobal"), "AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS",
                                                                                        System.Web.HttpContext.Current.Session("ccUnDepositedFundAccount"), False, "", False)
                Dim lDv As DataRow

                If lAccountID <> "" AndAlso lAccountID <> strIncomeExpenseUndepositedFundsAccount Then

                    Try
                        ' Select(...)(0) throws when no account matches, and the Catch then shows
                        ' the raw ID instead.
                        lDv = pTcSVAccountTable.Select("AccountID='" & lAccountID & "'")(0)
                        pIncomeAccountDisplayText = CStr(lDv("ID"))
                    Catch ex As Exception
                        pIncomeAccountDisplayText = lAccountID
                    End Try
                End If

                If lClassID <> "" AndAlso lClassID <> strIncomeExpenseUndepositedFundsAccount Then

                    Try
                        lDv = pTcSVAccountTable.Select("AccountID='" & lClassID & "'")(0)
                        pExpenseAccountDisplayText = CStr(lDv("ID"))
                    Catch ex As Exception
                        pExpenseAccountDisplayText = lClassID
                    End Try
                End If
                lDv = Nothing
            End If

            pTcSVAccountTable = Nothing

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the outputs stay as far as they got.
            Call gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(rdoTmp)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the employee's CurrencyID and then its multiplier and symbol. When anything is
    ''' missing the multiplier defaults to "1", while the ID and symbol keep their incoming values.
    ''' </summary>
    Private Sub GetEmployeeVendorCurrency(ByVal context As System.Web.HttpContext, ByVal pEmpVenID As String, ByRef pCurrencyID As String, ByRef pCurrencyMultiplier As String, ByRef pCurrencySymbol As String)

        Dim sSQL As String = ""
        Dim Rows As DataRowCollection = Nothing
        Dim objResult As String

        sSQL = "SELECT CurrencyID FROM Employee WHERE EmployeeID='" & Replace(pEmpVenID, "'", "''") & "';"
        objResult = gf_ExecuteQueryScalar(sSQL, CType(context.Session("cnGlobal"), OleDbConnection))

        ' To get EV or EMP currency should be uniform.

        If objResult <> "" Then

            sSQL = "SELECT CurrencyID,CurrentMultiplier,CurrencySymbol FROM CurrencyMultiplier WHERE "
            ' For the "SQL" provider (any letter case) the GUID is written as quoted text in
            ' braces. Other providers use the {guid {...}} literal form.
            If context.Session("gs_DataProvider").ToString().ToUpper() = "SQL" Then
                sSQL = sSQL & " CurrencyID = '{" & objResult & "}';"
            Else
                sSQL = sSQL & " CurrencyID = {guid {" & objResult & "}};"
            End If

            Try
                Rows = gf_GetDataRows(sSQL)
                ' Rows(0) throws when no currency row exists, and the Catch handles it.
                pCurrencyID = Rows(0).Item("CurrencyID").ToString
                pCurrencyMultiplier = Rows(0).Item("CurrentMultiplier") & ""
                ' A null multiplier becomes empty text through the concatenation and is then
                ' replaced with "1".
                If pCurrencyMultiplier = "" Then
                    pCurrencyMultiplier = "1"
                End If
                pCurrencySymbol = Rows(0).Item("CurrencySymbol") & ""

                Rows = Nothing
            Catch ex As Exception
                ' The integer 1 is stored in the String parameter as "1".
                pCurrencyMultiplier = 1
            End Try

        Else
            pCurrencyMultiplier = 1
        End If

    End Sub
#End Region

#End Region

#Region "Unbound"

    ''' <summary>
    ''' Entered Activity ID should be validated.
    ''' Validates and checks is the entered Activityid is in the list or not
    ''' </summary>
    Private Function IsActivityIdValid(ByVal context As System.Web.HttpContext, ByVal pCurrentActivityID As String, ByVal pAjaxDataTable As Object) As Boolean
        ' Empty text and "*" are accepted without checking the table.
        If pCurrentActivityID = "" Or pCurrentActivityID = "*" Then
            Return True
        End If

        Dim dtTable As DataTable = CType(pAjaxDataTable, DataTable)
        Dim dr() As DataRow
        Dim bl As Boolean = True
        ' bl starts True, so a missing or empty table accepts any ID.
        If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
            Try
                Try
                    If dtTable.Columns.Contains("ActivityID") Then
                        ' Accepts an exact match or a prefix match, so "AB" is valid when "ABC"
                        ' exists. Only the LIKE operand has its wildcards bracketed.
                        dr = dtTable.Select("ActivityID = '" + EscapeActivityFilterValue(pCurrentActivityID.Trim, False) + "' OR ActivityID Like '" + EscapeActivityFilterValue(pCurrentActivityID.Trim, True) + "%'")
                    Else
                        ' Without an ActivityID column, the text before "|." is prefix-matched
                        ' against ID. For example, "DES|.Design" becomes ID Like 'DES%'.
                        dr = dtTable.Select("ID Like '" & EscapeActivityFilterValue(Split(pCurrentActivityID, "|.")(0).Trim, True) & "%'")
                    End If
                    bl = If(dr.Length() > 0, True, False)
                Catch ex As Exception
                    ' In case if we do not found the field name as product we should not validate. Let it go.
                    bl = True
                End Try
            Finally
                dtTable = Nothing
            End Try
        End If
        If Not bl Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Doubles single quotes in both modes. In LIKE mode it also wraps *, %, [ and ] in brackets so
    ''' they match literally. For example, A*1' becomes A[*]1'' for LIKE and A*1'' for an equality
    ''' test.
    ''' </summary>
    Private Shared Function EscapeActivityFilterValue(ByVal pValue As String, ByVal pForLike As Boolean) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In pValue
            Select Case c
                Case "'"c
                    sb.Append("''")
                Case "*"c, "%"c, "["c, "]"c
                    If pForLike Then
                        sb.Append("[").Append(c).Append("]")
                    Else
                        sb.Append(c)
                    End If
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

#End Region

#End Region

End Class
