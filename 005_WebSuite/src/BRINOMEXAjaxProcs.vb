' Serves two AJAX lookups for the expense and time entry screens, inside an HTTP handler that can
' use session state. The expense routine builds a GetDataTables helper over the session's shared
' OleDb connection and sets it up from session flags. It caches several lookup tables back into
' session under fixed keys. For the full expense log it also writes a separator-delimited reply of
' rates, taxes, accounts, currency and class values. The time routine fills ByRef start and stop
' strings for a new time card, either from per-user default settings or from the latest stop time
' the employee logged that day, and both routines need session keys such as cnGlobal and
' gs_DataProvider to be set first.
Imports System.Data.OleDb
Imports System.Math
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class BRINOMEXAjax : Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState


#Region "Expense Log"

    ''' <summary>
    ''' Sender IDs are matched case-insensitively through ToUpper. Only EXPENSELOG writes a response
    ''' body; SIMPLEEL only caches tables, and any other sender sets up the helper but caches and
    ''' writes nothing.
    ''' </summary>
    Private Sub GetExpenseRatesAndClassification(ByVal context As HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, ByVal pFilterOn As Boolean, ByVal pExpenseID As String, ByVal pViewByIndex As Integer, Optional ByVal pCallingPage As String = "")
        Dim myAjax As AJAXEngine.GetDataTables
        ' JET selects the Access dialect, and every other provider value is treated as SQL. A
        ' missing gs_DataProvider entry throws here, because ToString is called on Nothing.
        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            myAjax = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            myAjax = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        ' A session cap, when present, replaces the 10000-row limit the helper gets otherwise.
        If Not context.Session("MaximumRecords") Is Nothing Then
            myAjax.MaximumRecords = CInt(context.Session("MaximumRecords"))
        Else
            myAjax.MaximumRecords = 10000
        End If

        With myAjax
            .CurrentEmployeeID = pEmployeeID
            .CurrentProjectID = pProjectID
            .CurrentUserLoggedIn = context.Session("gs_UserID")
            .EmpFilter = context.Session("gs_EmpFilter")
            .FiltersONOFF = pFilterOn
            ' A SQL concatenation expression used as the project display text, with the ID first
            ' and the name after a ' |. ' joiner; the SIMPLEEL branch swaps it for a while.
            .ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            ' The result is kept in session before it is copied to the helper, because the reply
            ' below echoes the session copy in its PC parameter.
            context.Session("UseProjectCtrl") = gf_IsProjectControlON(pProjectID, CType(context.Session("cnGlobal"), OleDbConnection))
            .ProjectControl = CBool(context.Session("UseProjectCtrl"))
        End With

        Dim myTable As DataTable
        Select Case pSenderID.ToUpper
            Case "EXPENSELOG"
                With myAjax
                    ' The same five security flags are read from session in both branches.
                    .SkipEmployeeControl = CBool(context.Session("giEL_SkipEmployeeControl"))
                    .ProjectControlOnEmployeeControl = CBool(context.Session("giEL_ApplyPConEC"))
                    .GetAllEmployeeData = CBool(context.Session("giELReadAllEmpData"))
                    .EmployeeManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_EmpMNGR"))
                    .ProjectManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_ProjMgrOnly"))

                    ' Classification is set before the next call, which receives it along with the
                    ' rate properties.
                    .Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)
                    ' The reply later reads EFSAmount, CostRate, MarkUp, the three taxes,
                    ' Reimbursable, Classification and ExpPurchaseTaxRate from the helper, so this
                    ' call and the lookups below are what the written values depend on.
                    GetAjaxExpenseRatesAndClassification(context, pProjectID, pEmployeeID, pExpenseID, .EFSAmount, .CostRate, .MarkUp, .Tax1, .Tax2, .Tax3, .Reimbursable, .Classification, .ExpPurchaseTaxRate)
                    ' The employee/vendor and project tables use the caller's view index, and the
                    ' other tables pass 999. Each table is cached in session under its own key for
                    ' later requests.
                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex, True)
                    context.Session("ExpEmpVenTableAJAX") = myTable

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
                    context.Session("ExpEmployeeTableAJAX") = myTable

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
                    context.Session("ExpVendorTableAJAX") = myTable

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex, True)
                    context.Session("ExpProjectTableAJAX") = myTable

                    ' ExpenseTableAJAX is the same key the SIMPLEEL branch writes, so whichever
                    ' branch ran last decides what it holds.
                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
                    context.Session("ExpenseTableAJAX") = myTable

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    context.Session("TcSVIncomeExpenseAccountTableAJAX") = myTable

                    ' The literal "0" is passed as the first argument, alongside the expense and
                    ' project IDs.
                    GetIncomeAndExpenseAccountIDs(context, "0", pExpenseID, pProjectID, .IncomeAccountID, .ExpenseAccountID)

                    GetEmployeeVendorCurrency(context, pEmployeeID, .CurrencyID, .CurrentMultiplier, .CurrencySymbol)

                    GetClassFromProjectActivityExpense(context, pProjectID, pExpenseID, .ClassID, .ClassName, True)

                    ' The entry ID comes straight from the ELID request value rather than from a
                    ' parameter.
                    GeExpenseEntryDetails(context, context.Request("ELID"), .ELDescription)
                End With

                ' The first reply field names the target: the calling page in upper case, or ELSV
                ' when none was given.
                If Not pCallingPage = "" Then
                    context.Response.Write(pCallingPage.ToUpper)
                Else
                    context.Response.Write("ELSV")
                End If
                context.Response.Write(fs_Separator)

                ' Three query strings follow that differ only in reqtextbxName (txtEmpProj,
                ' txtEmpProj2, txtExpense). Only the employee and project IDs are URI-escaped; the
                ' session flags are written as their string form.
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtExpense&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                ' From here on each value sits at a fixed position between separators. Removing or
                ' reordering a write shifts every later field for whoever splits this reply.
                context.Response.Write(myAjax.Classification)
                context.Response.Write(fs_Separator)
#If focalizer Then
#Else
                ' When focalizer is defined, the amount is left out but the separator after it is
                ' still written, so the field count stays the same. Amounts use the session's
                ' DecimalPlacesForAmounts.
                context.Response.Write(FormatNumber(myAjax.EFSAmount, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
#End If
                context.Response.Write(fs_Separator)
                ' The cost rate uses the rate precision instead of the amount precision.
                context.Response.Write(FormatNumber(myAjax.CostRate, gs_DecimalPlacesForRates, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                context.Response.Write(fs_Separator)
#If focalizer Then
#Else
                context.Response.Write(FormatNumber(myAjax.ExpPurchaseTaxRate, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
#End If
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.MarkUp)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.Reimbursable)
                context.Response.Write(fs_Separator)
#If Focalizer Then
#Else
                context.Response.Write(FormatNumber(myAjax.Tax1, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
#End If
                context.Response.Write(fs_Separator)
#If Focalizer Then
#Else
                context.Response.Write(FormatNumber(myAjax.Tax2, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
#End If
                context.Response.Write(fs_Separator)
#If Focalizer Then
#Else
                context.Response.Write(FormatNumber(myAjax.Tax3, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
#End If
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.IncomeAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.ExpenseAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.CurrencyID)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.CurrentMultiplier)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.CurrencySymbol)
                context.Response.Write(fs_Separator)
                ' These two empty fields hold their places in the sequence.
                context.Response.Write("")
                context.Response.Write(fs_Separator)
                context.Response.Write("")
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.ClassID)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.ClassName)
                context.Response.Write(fs_Separator)
                context.Response.Write(myAjax.ELDescription)
                context.Response.Write(fs_Separator)
                ' The cost rate is repeated unformatted as the last field, with no separator after
                ' it.
                context.Response.Write(myAjax.CostRate)


            ' Records the project ID under two session keys and caches tables; nothing is written
            ' to the response.
            Case "SIMPLEEL"
                context.Session("ELST_CurrentProjectID") = pProjectID
                context.Session("SEL_TempProjectID_PC") = pProjectID

                With myAjax
                    .SkipEmployeeControl = CBool(context.Session("giEL_SkipEmployeeControl"))
                    .ProjectControlOnEmployeeControl = CBool(context.Session("giEL_ApplyPConEC"))
                    .GetAllEmployeeData = CBool(context.Session("giELReadAllEmpData"))
                    .EmployeeManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_EmpMNGR"))
                    .ProjectManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_ProjMgrOnly"))

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    context.Session("ELSTEmployeeTableAJAX") = myTable

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    context.Session("ELSTVendorTableAJAX") = myTable

                    ' Projects are fetched twice, first name-first with the ByProjectName option
                    ' and then ID-first. ProjectFieldNames ends in the same ID-first form it had
                    ' on entry.
                    .ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "ByProjectName", 999, True)
                    context.Session("ELSTProjectNameTableAJAX") = myTable

                    .ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "", 999, True)
                    context.Session("ELSTProjectTableAJAX") = myTable

                    myTable = .GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    context.Session("ExpenseTableAJAX") = myTable
                End With
        End Select

    End Sub

#End Region


    ''' <summary>
    ''' Leaves both ByRef values untouched unless an employee is given, the time card is in New mode
    ''' and start/stop display is on. Defaults come from per-user settings, and autofill may then
    ''' replace the start time and clear the stop time.
    ''' </summary>
    Private Sub GetStartStopTimeValues(ByVal context As HttpContext, ByVal pTEIDDate As String, ByVal pEmpID As String, ByRef pStartTime As String, ByRef pStopTime As String)

        If Not pEmpID = String.Empty Then
            If context.Session("TCViewMode") = "New" Then
                If context.Session("SHOW_START_STOP") = True Then
                    Dim vSqlStrPlan, vTimeInMins As String
                    Dim tmpDbTime As Double

                    Dim vNewHour, vNewMin As Integer
                    Dim vStartTime As String

                    ' Each default flag is checked on its own, so either time can be preset
                    ' without the other.
                    If context.Session("DEFAULT_TC_START_TIME_FLAG") = True Then
                        pStartTime = gf_GetSettings(CType(context.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "DEFAULT_TC_START_TIME_VALUE", "", True, UCase(context.Session("gs_UserID")), False)
                    End If
                    If context.Session("DEFAULT_TC_STOP_TIME_FLAG") = True Then
                        pStopTime = gf_GetSettings(CType(context.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "DEFAULT_TC_STOP_TIME_VALUE", "", True, UCase(context.Session("gs_UserID")), False)
                    End If

                    If context.Session("AUTOFILL_START_TIME_FLAG") = True Then
                        vSqlStrPlan = ""
                        ' CDate throws if the date text cannot be parsed.
                        Dim vDate As DateTime = CDate(pTEIDDate.Trim)
                        'GET THE HIGHEST STOP TIME FOR THE EMPLOYEE
                        vSqlStrPlan = "SELECT TOP 1 StopTime FROM TimeEntry WHERE EmployeeID='" & pEmpID.Trim.Replace("'", "''") & "'"
                        ' Quotes in the employee ID are doubled before it is embedded in the
                        ' query. SQL takes a quoted date literal, and any other provider gets
                        ' Access-style #date# delimiters. TOP 1 with a descending sort on StopTime
                        ' gives the latest stop time that day.
                        Select Case UCase(context.Session("gs_DataProvider"))
                            Case "SQL"
                                vSqlStrPlan &= " AND TEDate='" & MakeUSDATE(vDate, False) & "'"
                            Case Else
                                vSqlStrPlan &= " AND TEDate=#" & MakeUSDATE(vDate, False) & "#"
                        End Select
                        vSqlStrPlan &= " ORDER BY StopTime Desc;"

                        vTimeInMins = gf_ExecuteQueryScalar(vSqlStrPlan, CType(context.Session("cnGlobal"), OleDbConnection))

                        ' An empty result means no entry was found, so the defaults set above stay
                        ' as they are.
                        If Not vTimeInMins = String.Empty Then
                            tmpDbTime = CDbl(vTimeInMins)

                            vStartTime = ""
                            ' StopTime is treated as minutes after midnight, so 810 gives hour 13
                            ' and minute 30.
                            vNewHour = tmpDbTime \ 60
                            vNewMin = tmpDbTime - (vNewHour * 60)

                            ' Converts to 12-hour text: 0 gives 12:00 AM, 720 gives 12:00 PM, 545
                            ' gives 09:05 AM, and 810 gives 1:30 PM, because afternoon hours use
                            ' format 0 and morning hours use 00. An hour of 24 or more matches no
                            ' branch and leaves an empty string.
                            If vNewHour = 0 Then
                                vStartTime = Format(12, "00") & ":" & Format(vNewMin, "00") & " AM"
                            ElseIf vNewHour = 12 Then
                                vStartTime = Format(12, "00") & ":" & Format(vNewMin, "00") & " PM"
                            ElseIf (vNewHour >= 1 And vNewHour <= 11) Then
                                vStartTime = Format(vNewHour, "00") & ":" & Format(vNewMin, "00") & " AM"
                            ElseIf (vNewHour > 12 And vNewHour <= 23) Then
                                vStartTime = Format(vNewHour - 12, "0") & ":" & Format(vNewMin, "00") & " PM"
                            End If

                            ' The computed start replaces any default, and the stop time is
                            ' cleared even when a default stop time was loaded above.
                            pStartTime = vStartTime
                            pStopTime = Nothing
                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Class
