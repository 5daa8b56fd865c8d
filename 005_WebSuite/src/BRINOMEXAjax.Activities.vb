' Builds lookup tables for the time-entry screens and writes a reply for an AJAX request in one
' handler method. It first prepares a GetDataTables provider from session settings. It then picks
' a branch by the sender name, and each branch loads employee, project and activity tables into
' session keys and usually writes a reply. A reply is a tag followed by values joined with
' fs_Separator, with no field names, so each value is known only by its position and the order of
' the Write calls is the reply's layout. Session keys carry state both ways: settings are read
' from them, and UseProjectCtrl and the loaded tables are stored back into them.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb

Partial Public Class BRINOMEXAjax
    Implements System.Web.IHttpHandler,
    System.Web.SessionState.IRequiresSessionState

    'Field Separator to identify each AJAX return values


    Private Sub BuildActivityTable(context As HttpContext, pSenderID As String, pEmployeeID As String,
                                   pProjectID As String, pFilterOn As Boolean, pActivityID As String,
                                   pTEIDDate As String, pViewByIndex As Integer)
        ' The provider's database type follows gs_DataProvider. Only the value "JET" in any letter
        ' case selects MSAccess, and every other value, including an empty string, selects SQL. If
        ' the key is missing from the session, ToString throws before any table is loaded.
        Dim ajaxDP As AJAXEngine.GetDataTables

        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            ajaxDP = New AJAXEngine.GetDataTables(context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            ajaxDP = New AJAXEngine.GetDataTables(context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' MaximumRecords falls back to 10000 only when the session key is absent. A stored value
        ' is assigned as it is, with no range check.
        If context.Session("MaximumRecords") IsNot Nothing Then
            ajaxDP.MaximumRecords = context.Session("MaximumRecords")
        Else
            ajaxDP.MaximumRecords = 10000
        End If

        ajaxDP.CurrentEmployeeID = pEmployeeID
        ajaxDP.CurrentProjectID = pProjectID
        ajaxDP.CurrentUserLoggedIn = context.Session("gs_UserID")
        ajaxDP.EmpFilter = context.Session("gs_EmpFilter")
        ajaxDP.FiltersONOFF = pFilterOn
        ' This string is the project display format. If it is evaluated as string concatenation,
        ' project "P-01" named "Design" would show as "P-01 |. Design". The SIMPLETC branch swaps
        ' this format and then restores it.
        ajaxDP.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' The flag is stored in the session before any branch runs because the reply strings below
        ' read Session("UseProjectCtrl") back rather than ajaxDP.ProjectControl.
        context.Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(pProjectID, context.Session("cnGlobal"))
        ajaxDP.ProjectControl = context.Session("UseProjectCtrl")

        ' The sender name is compared in upper case, so "SheetView" and "SHEETVIEW" take the same
        ' branch. An unmatched name writes no reply but has still updated UseProjectCtrl, and a
        ' Nothing sender throws here.
        Select Case pSenderID.ToUpper
            Case Is = "SHEETVIEW"
                ajaxDP.SkipEmployeeControl = context.Session("giTE_SkipEmployeeControl")
                ajaxDP.ProjectControlOnEmployeeControl = context.Session("giTE_ApplyPConEC")
                ajaxDP.GetAllEmployeeData = context.Session("giTERUDNUrTEs")
                ajaxDP.EmployeeManagerSecurity = context.Session("gi_TEAllow_RUD_EmpMNGR")
                ajaxDP.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                ' Classification is looked up before the rates call because it is passed in
                ' alongside the rate fields. The values written later are read from ajaxDP after
                ' this call.
                ajaxDP.Classification = mdlTimeExpense.gf_GetClassification(String.Empty, pProjectID, pEmployeeID)
                Me.GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, ajaxDP.BillRate,
                                                ajaxDP.CostRate, ajaxDP.Classification, ajaxDP.Billable, ajaxDP.Tax1,
                                                ajaxDP.Tax2, ajaxDP.Tax3, False, 0)
                ' Only the EmpVen and Projects tables take the caller's view-by index, while the
                ' others use 999. APPOINTMENTS overwrites these same TcSV session keys, so
                ' whichever branch ran last owns them.
                context.Session("TcSVEmpVenTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex, True)
                context.Session("TcSVEmployeeTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TcSVVendorTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TcSVProjectTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex, True)
                context.Session("TcSVActivityTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)

                ' The literal "-1" is passed as the first argument, and the resolved account IDs
                ' are read from ajaxDP when the reply is written.
                Me.GetIncomeAndExpenseAccountIDs(context, "-1", pActivityID, pProjectID, ajaxDP.IncomeAccountID,
                                    ajaxDP.ExpenseAccountID)

                mdlGProc.GetClassFromProjectActivityExpense(context, pProjectID, pActivityID, ajaxDP.ClassID, ajaxDP.ClassName, False)

                ' With an empty employee ID the lookup is skipped, and StartTime and StopTime are
                ' written with whatever values ajaxDP already holds.
                If pEmployeeID <> "" Then
                    Me.GetStartStopTimeValues(context, pTEIDDate, pEmployeeID, ajaxDP.StartTime, ajaxDP.StopTime)
                End If

                ' The TCSV reply has 18 positions: the tag, three parameter strings for
                ' txtEmpProj, txtEmpProj2 and txtActivity, then classification, bill rate, cost
                ' rate, billable, three taxes, income and expense account IDs, start and stop
                ' times, the activity-validity slot, class ID and class name.
                context.Response.Write("TCSV")
                context.Response.Write(fs_Separator)
                ' Each parameter string is built in query-string form. The employee and project
                ' IDs go through EscapeDataString, so an ID containing "&" or "=" cannot split
                ' into extra parameters, but the session flags are appended unescaped. CRul is
                ' always "True", and the three strings differ only in reqtextbxName.
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" &
                                       context.Session("giTERUDNUrTEs") & "&cEID=" &
                                       System.Uri.EscapeDataString(pEmployeeID) & "&CRul=" & "True" & "&cPID=" &
                                       System.Uri.EscapeDataString(pProjectID) & "&PC=" &
                                       context.Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" &
                                       pFilterOn & "&SkipEmployeeControl=" &
                                       context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" &
                                       context.Session("giTE_ApplyPConEC") & "&ProjMngr=" &
                                       context.Session("gi_TEAllow_RUD_ProjMgrOnly"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" &
                                       context.Session("giTERUDNUrTEs") & "&cEID=" &
                                       System.Uri.EscapeDataString(pEmployeeID) & "&CRul=" & "True" & "&cPID=" &
                                       System.Uri.EscapeDataString(pProjectID) & "&PC=" &
                                       context.Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" &
                                       pFilterOn & "&SkipEmployeeControl=" &
                                       context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" &
                                       context.Session("giTE_ApplyPConEC") & "&ProjMngr=" &
                                       context.Session("gi_TEAllow_RUD_ProjMgrOnly"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" &
                                       context.Session("giTERUDNUrTEs") & "&cEID=" &
                                       System.Uri.EscapeDataString(pEmployeeID) & "&CRul=" & "True" & "&cPID=" &
                                       System.Uri.EscapeDataString(pProjectID) & "&PC=" &
                                       context.Session("UseProjectCtrl") & "&reqtextbxName=txtActivity&flts=" &
                                       pFilterOn & "&SkipEmployeeControl=" &
                                       context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" &
                                       context.Session("giTE_ApplyPConEC") & "&ProjMngr=" &
                                       context.Session("gi_TEAllow_RUD_ProjMgrOnly"))
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.Classification)
                context.Response.Write(fs_Separator)
                ' Rates use gs_DecimalPlacesForRates, so with 2 places a bill rate of 85.5 is
                ' written as "85.50". FormatNumber follows the current culture, so 1234.5 becomes
                ' "1,234.50" under en-US.
                context.Response.Write(FormatNumber(ajaxDP.BillRate, gs_DecimalPlacesForRates))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(ajaxDP.CostRate, gs_DecimalPlacesForRates))
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.Billable)
                context.Response.Write(fs_Separator)
                ' Taxes use DecimalPlacesForAmounts, read through HttpContext.Current instead of
                ' the context parameter. If that key is missing, CInt(Nothing) gives 0, and a tax
                ' of 12.34 is written as "12".
                context.Response.Write(FormatNumber(ajaxDP.Tax1, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(ajaxDP.Tax2, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(ajaxDP.Tax3, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.IncomeAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.ExpenseAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.StartTime)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.StopTime)
                context.Response.Write(fs_Separator)
                ' The slot is empty for a valid activity and holds "invalid_activity" otherwise.
                ' The separator after it is written in both cases, so class ID and class name keep
                ' their positions.
                If Not Me.IsActivityIdValid(context, pActivityID, context.Session("TcSVActivityTableAJAX")) Then
                    context.Response.Write("invalid_activity")
                End If
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.ClassID)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.ClassName)

            Case "SIMPLETC"
                ' The project ID is stored in a session key and then tested. A Nothing project ID
                ' skips the recompute, so UseProjectCtrl keeps the value set before the Select,
                ' and a non-Nothing ID is trimmed before the check.
                context.Session("STC_TempProjectID_PC") = pProjectID
                If context.Session("STC_TempProjectID_PC") IsNot Nothing Then context.Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(context.Session("STC_TempProjectID_PC").ToString.Trim, context.Session("cnGlobal"))
                ' The provider's flag is assigned again because the line above may have changed
                ' the session value since ajaxDP.ProjectControl was first set.
                ajaxDP.ProjectControl = context.Session("UseProjectCtrl")
                ajaxDP.SkipEmployeeControl = context.Session("giTE_SkipEmployeeControl")
                ajaxDP.ProjectControlOnEmployeeControl = context.Session("giTE_ApplyPConEC")
                ajaxDP.GetAllEmployeeData = context.Session("giTERUDNUrTEs")
                ajaxDP.EmployeeManagerSecurity = context.Session("gi_TEAllow_RUD_EmpMNGR")
                ajaxDP.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                context.Session("TcSTEmployeeTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TcSTEmpVenTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                ' The display format is set right before each Projects call. The first table lists
                ' ID then name, and the "ByProjectName" table lists name then ID, so moving either
                ' assignment would swap the formats.
                ajaxDP.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("TcSTProjectTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "", 999, True)
                ajaxDP.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("TcSTProjectNameTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "ByProjectName", 999, True)
                context.Session("TcSTActivityTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)

                ' The SIMPLETC reply has only the tag, one separator and the activity-validity
                ' slot. No parameter strings or rates are written.
                context.Response.Write("SIMPLETC")

                context.Response.Write(fs_Separator)
                If Not Me.IsActivityIdValid(context, pActivityID, context.Session("TcSTActivityTableAJAX")) Then
                    context.Response.Write("invalid_activity")
                End If
            ' TIMER reads its own giTimer_ session flags and forces employee-manager security off.
            ' ProjectManagerSecurity is not assigned in this branch, so it keeps the provider's
            ' default.
            Case "TIMER"
                ajaxDP.SkipEmployeeControl = context.Session("giTimer_SkipEmployeeControl")
                ajaxDP.ProjectControlOnEmployeeControl = context.Session("giTimer_ApplyPConEC")
                ajaxDP.GetAllEmployeeData = context.Session("giTimerEmpData")
                ajaxDP.EmployeeManagerSecurity = False

                ' The same order as SHEETVIEW applies here: classification first, then rates.
                ' Classification itself is never written in the TIMER reply.
                ajaxDP.Classification = mdlTimeExpense.gf_GetClassification(String.Empty, pProjectID, pEmployeeID)
                Me.GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, ajaxDP.BillRate,
                    ajaxDP.CostRate, ajaxDP.Classification, ajaxDP.Billable, ajaxDP.Tax1,
                    ajaxDP.Tax2, ajaxDP.Tax3, False, 0)
                context.Session("TimerEmpVenTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TimerProjectTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
                context.Session("TimerActivityTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Response.Write("TIMER")
                context.Response.Write(fs_Separator)
                ' TIMER parameter strings send EmpMNGR as the literal "False" and have no ProjMngr
                ' parameter. The textbox names are given in lower case ("txtempProj" and
                ' "txtempproj2"), unlike the SHEETVIEW strings.
                context.Response.Write("&EmpMNGR=" & "False" & "&TERUDNUrTEs=" & context.Session("giTimerEmpData") &
                                       "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=" & "True" &
                                       "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" &
                                       context.Session("UseProjectCtrl") & "&reqtextbxName=txtempProj&flts=" &
                                       pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") &
                                       "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & "False" & "&TERUDNUrTEs=" & context.Session("giTimerEmpData") &
                                       "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=" & "True" &
                                       "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" &
                                       context.Session("UseProjectCtrl") & "&reqtextbxName=txtempproj2&flts=" &
                                       pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") &
                                       "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & "False" & "&TERUDNUrTEs=" & context.Session("giTimerEmpData") &
                                       "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=" & "True" &
                                       "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" &
                                       context.Session("UseProjectCtrl") & "&reqtextbxName=txtActivity&flts=" &
                                       pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") &
                                       "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                ' The TIMER reply has 11 positions: the tag, three parameter strings, bill rate,
                ' cost rate, billable, three taxes and the validity slot. Rates and taxes are
                ' written unformatted, so their text follows the default conversion of the value
                ' rather than the session decimal settings.
                context.Response.Write(ajaxDP.BillRate)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.CostRate)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.Billable)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.Tax1)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.Tax2)
                context.Response.Write(fs_Separator)
                context.Response.Write(ajaxDP.Tax3)
                context.Response.Write(fs_Separator)
                If Not Me.IsActivityIdValid(context, pActivityID, context.Session("TimerActivityTableAJAX")) Then
                    context.Response.Write("invalid_activity")
                End If
            ' APPOINTMENTS only refreshes five of the TcSV session tables, leaving out the
            ' income/expense account table that SHEETVIEW loads. It writes nothing to the
            ' response.
            Case "APPOINTMENTS"
                ajaxDP.SkipEmployeeControl = context.Session("giTE_SkipEmployeeControl")
                ajaxDP.ProjectControlOnEmployeeControl = context.Session("giTE_ApplyPConEC")
                ajaxDP.GetAllEmployeeData = context.Session("giTERUDNUrTEs")
                ajaxDP.EmployeeManagerSecurity = context.Session("gi_TEAllow_RUD_EmpMNGR")
                ajaxDP.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                ' Project-control and security flags were already copied into ajaxDP above, so
                ' these tables are filtered by the same settings as the SHEETVIEW tables stored
                ' under the same keys.
                context.Session("TcSVEmpVenTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex, True)
                context.Session("TcSVEmployeeTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TcSVVendorTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("TcSVProjectTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex, True)
                context.Session("TcSVActivityTableAJAX") = ajaxDP.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
        End Select

    End Sub

End Class
