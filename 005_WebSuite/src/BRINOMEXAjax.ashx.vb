' Loads the lookup tables that the time-entry screens need into session state and, for some
' callers, writes back a separator-delimited reply that the browser script splits by position. One
' GetDataTables object is built per call on the session's shared OleDb connection; it is set to
' Access or SQL mode, given the record cap and the current employee, project and user, and then
' each branch copies the security flags it needs from session before fetching tables. The
' SHEETVIEW and TIMER branches fetch rates and taxes before writing a fixed sequence of fields.
' SIMPLETC and APPOINTMENTS only fill session keys and write nothing.
Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState
Imports System.Data.OleDb


Partial Public Class BRINOMEXAjax : Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' pSenderID picks the branch without regard to case. pViewByIndex is passed only to some table
    ''' fetches, and pCallingPage only changes the first reply field of the SHEETVIEW branch. Even
    ''' when the sender matches no branch, UseProjectCtrl in session is still recomputed for
    ''' pProjectID.
    ''' </summary>
    Private Sub GetTimeRatesAndClassification(ByVal context As HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, ByVal pFilterOn As Boolean, _
            ByVal pActivityID As String, ByVal pTEIDDate As String, ByVal pViewByIndex As Integer, Optional ByVal pCallingPage As String = "")
        ' All DS properties must be set before any GetDataTable call in a branch, so the property
        ' assignments come first.
        Dim DS As AJAXEngine.GetDataTables
        ' The provider name is upper-cased before the comparison, so "Jet" or "jet" also selects
        ' Access mode, and any other value selects SQL mode.
        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            DS = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            DS = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        ' The session cap is used when present; otherwise every table fetched through DS is capped
        ' at 10000 records.
        If context.Session("MaximumRecords") IsNot Nothing Then
            DS.MaximumRecords = context.Session("MaximumRecords")
        Else
            DS.MaximumRecords = 10000
        End If

        DS.CurrentEmployeeID = pEmployeeID
        DS.CurrentProjectID = pProjectID
        DS.CurrentUserLoggedIn = context.Session("gs_UserID")
        DS.EmpFilter = context.Session("gs_EmpFilter")
        DS.FiltersONOFF = pFilterOn
        ' Project rows are shown as ID, then " |. ", then name. The SIMPLETC branch switches this
        ' order to fetch a second, name-first project table.
        DS.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' The project-control flag is stored in session before branching because the reply query
        ' strings later read it back as the PC value.
        context.Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(pProjectID, CType(context.Session("cnGlobal"), OleDbConnection))
        DS.ProjectControl = context.Session("UseProjectCtrl")
        ' There is no Case Else, so an unknown sender ID returns an empty response.
        Select Case pSenderID.ToUpper

            Case "SHEETVIEW"
                DS.SkipEmployeeControl = context.Session("giTE_SkipEmployeeControl")
                DS.ProjectControlOnEmployeeControl = context.Session("giTE_ApplyPConEC")
                DS.GetAllEmployeeData = context.Session("giTERUDNUrTEs")
                DS.EmployeeManagerSecurity = context.Session("gi_TEAllow_RUD_EmpMNGR")
                DS.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                ' Classification is looked up before the rate call because it is passed into it.
                ' The rate, tax, billable and minimum-hours properties of DS given to that call
                ' are the values written to the reply below.
                DS.Classification = mdlTimeExpense.gf_GetClassification(String.Empty, pProjectID, pEmployeeID)
                GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, DS.BillRate, DS.CostRate, DS.Classification, DS.Billable, DS.Tax1, DS.Tax2, DS.Tax3, False, DS.MinHours)
                ' Only the employee/vendor and project tables use the caller's pViewByIndex. The
                ' other tables pass 999.
                context.Session("TcSVEmpVenTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , pViewByIndex)
                context.Session("TcSVEmployeeTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TcSVVendorTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TcSVProjectTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , pViewByIndex)
                context.Session("TcSVActivityTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                GetIncomeAndExpenseAccountIDs(context, "-1", pActivityID, pProjectID, DS.IncomeAccountID, DS.ExpenseAccountID)
                mdlGProc.GetClassFromProjectActivityExpense(context, pProjectID, pActivityID, DS.ClassID, DS.ClassName, False)
                ' The time-entry ID is read straight from the request, not from a parameter, so
                ' the caller must send TEID with this request.
                GetTimeEntryDetails(context, context.Request("TEID"), DS.TEDescription)
                ' Start and stop times are fetched only when an employee ID is given. Otherwise
                ' the StartTime and StopTime fields carry whatever DS already holds.
                If pEmployeeID <> "" Then
                    GetStartStopTimeValues(context, pTEIDDate, pEmployeeID, DS.StartTime, DS.StopTime)
                End If
                ' The first field tells the client which page the reply belongs to: the calling
                ' page name in upper case, or "TCSV" when none is passed.
                If pCallingPage <> "" Then
                    context.Response.Write(pCallingPage.ToUpper)
                Else
                    context.Response.Write("TCSV")
                End If
                context.Response.Write(fs_Separator)
                ' The three query strings differ only in reqtextbxName (txtEmpProj, txtEmpProj2,
                ' txtActivity). The employee and project IDs are escaped with Uri.EscapeDataString
                ' so that an ID containing "&" or "=" does not split the string, while the session
                ' flags are appended as they are.
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtEmpProj2&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtActivity&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))
                context.Response.Write(fs_Separator)
                ' The client reads fields by position: the caller tag, three query strings,
                ' classification, two rates, billable, three taxes, income and expense accounts,
                ' start, stop, an empty slot, class ID, class name, description and minimum hours.
                ' That is 20 fields and 19 separators, so adding or removing one shifts every
                ' later field.
                context.Response.Write(DS.Classification)
                context.Response.Write(fs_Separator)
                ' Rates are rounded to the global rate precision, so with a precision of 2, a bill
                ' rate of 12.5 is written as "12.50".
                context.Response.Write(FormatNumber(DS.BillRate, gs_DecimalPlacesForRates))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.CostRate, gs_DecimalPlacesForRates))
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.Billable)
                context.Response.Write(fs_Separator)
                ' Taxes use the amount precision kept in session, not the rate precision.
                ' HttpContext.Current refers to the same request as context here.
                context.Response.Write(FormatNumber(DS.Tax1, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.Tax2, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.Tax3, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.IncomeAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.ExpenseAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.StartTime)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.StopTime)
                context.Response.Write(fs_Separator)
                ' This empty field keeps the class, description and minimum-hours fields at their
                ' expected positions.
                context.Response.Write(String.Empty)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.ClassID)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.ClassName)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.TEDescription)
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.MinHours)

            ' SIMPLETC writes no reply. It only refreshes session tables under the TcST keys for
            ' the simple time card page.
            Case "SIMPLETC"
                ' The project ID is stored in session and then read back. Only when it is not
                ' Nothing is project control recomputed from the trimmed ID, replacing the value
                ' computed above; otherwise the earlier value remains.
                context.Session("STC_TempProjectID_PC") = pProjectID
                If Not context.Session("STC_TempProjectID_PC") Is Nothing Then
                    context.Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(context.Session("STC_TempProjectID_PC").ToString.Trim, CType(context.Session("cnGlobal"), OleDbConnection))
                End If
                DS.ProjectControl = context.Session("UseProjectCtrl")
                DS.SkipEmployeeControl = context.Session("giTE_SkipEmployeeControl")
                DS.ProjectControlOnEmployeeControl = context.Session("giTE_ApplyPConEC")
                DS.GetAllEmployeeData = context.Session("giTERUDNUrTEs")
                DS.EmployeeManagerSecurity = context.Session("gi_TEAllow_RUD_EmpMNGR")
                DS.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                context.Session("TcSTEmployeeTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TcSTEmpVenTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                ' The expression is set again before the first project fetch so that table is
                ' ID-first. It is then changed so the second fetch, marked "ByProjectName",
                ' returns name-first rows.
                DS.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                ' These project fetches pass the SimpleTimeCardPage calling page, while the
                ' employee and activity fetches in this branch pass None.
                context.Session("TcSTProjectTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, , 999)
                DS.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("TcSTProjectNameTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "ByProjectName", 999)
                context.Session("TcSTActivityTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)

            ' The timer uses its own session flags for employee control and employee data.
            ' Employee-manager security is forced off, which matches the literal "EmpMNGR=False"
            ' in its query strings.
            Case "TIMER"
                DS.SkipEmployeeControl = context.Session("giTimer_SkipEmployeeControl")
                DS.ProjectControlOnEmployeeControl = context.Session("giTimer_ApplyPConEC")
                DS.GetAllEmployeeData = context.Session("giTimerEmpData")
                DS.EmployeeManagerSecurity = False
                DS.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                DS.Classification = mdlTimeExpense.gf_GetClassification(String.Empty, pProjectID, pEmployeeID)
                ' Minimum hours is passed as a literal 0 here, and the timer reply never includes
                ' it.
                GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, DS.BillRate, DS.CostRate, DS.Classification, DS.Billable, DS.Tax1, DS.Tax2, DS.Tax3, False, 0)
                ' Every timer table uses 999 and ignores pViewByIndex. The project table uses the
                ' TimeCardPage calling page.
                context.Session("TimerEmpVenTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TimerProjectTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, , 999)
                context.Session("TimerActivityTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)

                ' The timer reply has 10 fields: "TIMER", three query strings, two rates, billable
                ' and three taxes. Classification is computed above but not written, so clients
                ' must not expect the SHEETVIEW layout.
                context.Response.Write("TIMER")
                context.Response.Write(fs_Separator)
                ' These query strings carry no ProjMngr value, and the first two use lower-case
                ' text box names (txtempProj, txtempproj2), unlike the SHEETVIEW branch.
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtempProj&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtempproj2&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & System.Uri.EscapeDataString(pEmployeeID) & "&CRul=True" & "&cPID=" & System.Uri.EscapeDataString(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & "&reqtextbxName=txtActivity&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.BillRate, gs_DecimalPlacesForRates))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.CostRate, gs_DecimalPlacesForRates))
                context.Response.Write(fs_Separator)
                context.Response.Write(DS.Billable)
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.Tax1, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.Tax2, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(DS.Tax3, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))))


            ' APPOINTMENTS writes the same TcSV session keys as SHEETVIEW, so whichever branch
            ' runs later replaces the other's tables. It fetches no rates and writes no reply.
            Case "APPOINTMENTS"
                DS.SkipEmployeeControl = context.Session("giTE_SkipEmployeeControl")
                DS.ProjectControlOnEmployeeControl = context.Session("giTE_ApplyPConEC")
                DS.GetAllEmployeeData = context.Session("giTERUDNUrTEs")
                DS.EmployeeManagerSecurity = context.Session("gi_TEAllow_RUD_EmpMNGR")
                DS.ProjectManagerSecurity = context.Session("gi_TEAllow_RUD_ProjMgrOnly")
                context.Session("TcSVEmpVenTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , pViewByIndex)
                context.Session("TcSVEmployeeTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TcSVVendorTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
                context.Session("TcSVProjectTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , pViewByIndex)
                context.Session("TcSVActivityTableAJAX") = DS.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, , 999)
        End Select
    End Sub


End Class
