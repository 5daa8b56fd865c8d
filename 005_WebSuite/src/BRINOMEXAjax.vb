Imports System.Web

Partial Public Class BRINOMEXAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState


    Private fs_Separator As String = " |. "
    ''' <summary>
    ''' ASP.NET creates a new handler instance for each request, so fields such as fs_Separator are
    ''' never shared between requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            'instance of class is not re-usable, so return false.
            Return False

        End Get
    End Property

    ''' <summary>
    ''' Picks a branch from the uppercased "operation" request value, so matching ignores case. Most
    ''' branches read query-string values, call a helper and either write a JSON string or only
    ''' update session state. Any operation not named falls through to the last branch, which
    ''' rebuilds activity or expense data only when the request's filter values differ from the
    ''' previous call's.
    ''' </summary>
    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements IHttpHandler.ProcessRequest
        ' An expired session comes back without the "ID" value it was given, so it no longer
        ' matches the current SessionID. Response.End stops the request after the timeout message,
        ' so no branch below runs.
        If HttpContext.Current.Session("ID") <> HttpContext.Current.Session.SessionID Then
            gp_DisplaySessionTimeOutMessage("")
            context.Response.Write(gs_SessionExpireMessage)
            context.Response.End()
        End If
        'Fetch the parameters for Ajax call
        Dim ls_ProjectID, ls_EmployeeID, ls_SenderID, ls_ViewBy As String
        Dim ls_ActivityID As String
        Dim ls_TEID As String
        Dim ls_ExpenseID As String
        Dim lb_IsFilteredOnLocation As Boolean
        Dim lb_SelfEditingOnly As Boolean ' to know if self editing is set to true in org maint, used for special cases.

        Dim operation As String

        ' Copies the current culture by LCID and swaps in the company currency symbol, so
        ' FormatCurrency in the balance branches shows that symbol. Only the current thread's
        ' culture changes, and only when the session value is not blank.
        If HttpContext.Current.Session("gs_CoCurrencySymbol") <> "" Then
            Dim newCultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.LCID)
            newCultureInfo.NumberFormat.CurrencySymbol = HttpContext.Current.Session("gs_CoCurrencySymbol")
            System.Threading.Thread.CurrentThread.CurrentCulture = newCultureInfo
        End If

        ls_ViewBy = "999"
        lb_IsFilteredOnLocation = False
        lb_SelfEditingOnly = False

        operation = context.Request("operation")
        ' Fills Session("Name") with a name list for the accounts pages and writes nothing to the
        ' response.
        If operation.ToUpper = "UPDATENAME_AP_AR_SESSIONS" Then

            Dim AccountType As String = context.Request.QueryString("AccountType")
            Dim objUtils As AJAXEngine.GetDataTables

            ' Here a "JET" provider selects MSAccess and any other provider selects SQL.
            If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                objUtils = New AJAXEngine.GetDataTables(context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                objUtils = New AJAXEngine.GetDataTables(context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
            End If

            ' Caps the rows the list may return: the session limit if one is set, otherwise 10000.
            If context.Session("MaximumRecords") IsNot Nothing Then
                objUtils.MaximumRecords = CInt(context.Session("MaximumRecords"))
            Else
                objUtils.MaximumRecords = 10000
            End If
            objUtils.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            ' AccountType is uppercased, so "accounts payable" picks employees and vendors,
            ' "Accounts Receivable" picks projects, and any other value picks employees, vendors
            ' and clients.
            If AccountType.ToUpper = "ACCOUNTS RECEIVABLE" Then
                context.Session("Name") = objUtils.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            ElseIf AccountType.ToUpper = "ACCOUNTS PAYABLE" Then
                context.Session("Name") = objUtils.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            Else
                context.Session("Name") = objUtils.GetDataTable(BQENUMS.BQWS_TableName.EmpVenClient, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            End If

        ElseIf operation.ToUpper = "GETACCOUNTBALANCE_AP" Then
            Dim BankAccount As String = context.Request.QueryString("BankAccount")
            If BankAccount <> "" Then
                Dim BankBalance As Double = WebSuite.mdlAP.gf_AccountBalance(BankAccount, Date.MinValue)
                Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
                context.Response.Write(js.Serialize(FormatCurrency(BankBalance, gs_DecimalPlaces)))
            End If

        ElseIf operation.ToUpper = "VALIDATE_DEPOSITTRANSACTION_AP" Then

            Dim currentAccount As String = context.Request.QueryString("currentAccount")
            If currentAccount <> "" Then
                ' Runs only when currentAccount is non-blank.
                ValidateMakeDepositTransaction(context, currentAccount)
            End If

        ElseIf operation.ToUpper = "GETBANKBALANCE_AP" Then
            Dim BankAccount As String = context.Request.QueryString("BankAccount")
            If BankAccount <> "" Then
                Dim BankBalance As Double = gf_GetBankBalance(BankAccount)
                Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
                context.Response.Write(js.Serialize(FormatCurrency(BankBalance, gs_DecimalPlaces)))
            End If
        ElseIf operation.ToUpper = "POSTUPDATESELECTIONFLAG" Then
            ' Without an "action" value the request ends with no response body.
            If context.Request.QueryString("action") IsNot Nothing Then
                PostUpdateSelectionFlag(context, context.Request.QueryString("action"))
            Else
                Exit Sub
            End If

        ElseIf operation.ToUpper = "UPDATEGANTTASK" Then
            UpdateGantTask(context)
        ElseIf operation.ToUpper() = "APPROVEUNAPPROVEREVIEWER" Then
            ' The request body is a JSON object. JavaScriptSerializer turns it into a dictionary,
            ' so count and the key lookups below are late-bound. All six keys must be present,
            ' spelled as written, including "CheckboxState".
            Dim jsonData As String = New IO.StreamReader(context.Request.InputStream).ReadToEnd()
            Dim serializer As New Script.Serialization.JavaScriptSerializer
            Dim listObj As Object = (serializer.Deserialize(Of Object)(jsonData))
            If listObj.count > 0 Then
                Dim Type As String = listObj("Type")
                Dim InvNum As String = listObj("InvNum")
                Dim ApprovalStatus As String = listObj("ApprovalStatus")
                Dim EmpID As String = listObj("EmpID")
                Dim ID As String = listObj("ID")
                Dim CheckBoxState As String = listObj("CheckboxState")
                mdlTimeExpense.gp_ApproveUnapproveReviewer(Type, InvNum, ApprovalStatus, EmpID, ID, CheckBoxState)
            End If
        ElseIf operation.ToUpper = "GETREPORTFILTERDROPDOWNDASHBOARD" Then
            Dim filtersFor As String = context.Request.QueryString("ReportsFor")
            ' A blank ReportsFor value writes nothing.
            If filtersFor <> "" Then
                FillReportsFilterDropdown(context, filtersFor)
            End If
        ElseIf operation.ToUpper = "GETYEARFILTERDROPDOWNDASHBOARD" Then
            FillYearDropdown(context)

        ElseIf operation.ToUpper = "SAVEDASHBOARDSETTINGS" Then
            Dim widget_id As String = context.Request.QueryString("widget_id")
            ' The query value is converted to Integer implicitly, so a missing or non-numeric
            ' flag_checked raises an error before the settings are saved.
            Dim flag_checked As Integer = context.Request.QueryString("flag_checked")
            SaveDashboardSettings(widget_id, flag_checked)
        ElseIf operation.ToUpper = "SAVEDASHBOARDSTATE" Then
            Dim paramValue As String = context.Request.QueryString("paramValue")
            SaveDashboardState(paramValue)
        ElseIf operation.ToUpper = "SAVECHARTFILTERS" Then
            ' The project filter arrives under the "filtersFor" key and is passed as the first
            ' argument.
            Dim projectnamefilter As String = context.Request.QueryString("filtersFor")
            Dim reportsnamefilter As String = context.Request.QueryString("ReportsNameFilter")
            Dim yearfilter As String = context.Request.QueryString("YearFilter")
            SaveChartFilters(projectnamefilter, reportsnamefilter, yearfilter)
        ElseIf operation.ToUpper = "GETCHARTFILTERS" Then
            Dim filtersFor As String = context.Request.QueryString("filtersFor")
            GetChartFilters(context, filtersFor)
        ElseIf operation.ToUpper = "GETPROJECTDROPDOWNDASHBOARD" Then

            GetProjectListDashboard(context)
        ElseIf operation.ToUpper = "GETTIMEENTRYDETAILSFORAPPOINTMENT" Then
            ' Request(...) searches query string, form, cookies and server variables, so TEID may
            ' come from any of them.
            GetTimeEntryDetailsForAppointment(context, context.Request("TEID"))
        ElseIf operation.ToUpper = "MORESECTION_STATE" Then
            SaveTEMoreSectionState(context.Request.QueryString("param"))
        ElseIf operation.ToUpper = "MORESECTION_STATE_EL" Then
            SaveELMoreSectionState(context.Request.QueryString("param"))
        ElseIf operation.ToUpper = "MAKE_SESSIONS_ALIVE" Then
            AliveSessions()
        ElseIf operation.ToUpper = "CONTROLHOURSUNITS" Then
            GetControlHourUnits()
        ElseIf operation.ToUpper = "RESETBRID" Then
            ' Returns "done" so the caller knows the reset finished.
            gp_ResetTEEL(False)
            context.Response.Write("done")
        ElseIf operation.ToUpper = "UPDATESESSIONS" Then

            'When a click is made on the date cell just get the first and last date to view and set it in session and the call back function will retrieve the data .
            'this is to do update date when user changes "pView" i.e all ,current week,month and other such customized views if any added later
            System.Web.HttpContext.Current.Session("HiddenLastView") = context.Request.QueryString("pView") & ""
            ' pView is stored even when it is missing ("" is appended). The goto date changes only
            ' when pDate is present and non-blank.
            If context.Request.QueryString("pDate") IsNot Nothing AndAlso context.Request.QueryString("pDate") <> "" Then
                Dim pDate As DateTime = context.Request.QueryString("pDate")
                System.Web.HttpContext.Current.Session("txtGotoDate") = gf_ConvertDateToString(pDate.Day, pDate.Month, pDate.Year)
            End If


        ElseIf operation.ToUpper = "GETITEMCLASSID" Then
            Dim sclassid As String
            ' Without an ItemID nothing is written. A missing or "0" isActivity value looks in the
            ' Expense table. Any other value looks in the Activity table.
            If context.Request.QueryString("ItemID") IsNot Nothing AndAlso context.Request.QueryString("ItemID") <> "" Then
                If context.Request.QueryString("isActivity") IsNot Nothing AndAlso context.Request.QueryString("isActivity") <> "0" Then
                    ' Single quotes in the ID are doubled so they stay inside the SQL literal; for
                    ' example O'K becomes 'O''K'.
                    sclassid = "SELECT ClassID FROM Activity WHERE ActivityID='" & Replace(context.Request.QueryString("ItemID"), "'", "''") & "'"
                Else
                    sclassid = "SELECT ClassID FROM Expense WHERE ExpID='" & Replace(context.Request.QueryString("ItemID"), "'", "''") & "'"

                End If
                ' The scalar ClassID is returned as a JSON string.
                sclassid = gf_ExecuteQueryScalar(sclassid, context.Session("cnGlobal"))
                Dim js As New System.Web.Script.Serialization.JavaScriptSerializer
                context.Response.Write(js.Serialize(sclassid))
            End If
        ElseIf operation.ToUpper() = "PCASSIGN" Then
            Dim objPCECData As New BQWebSuite_ProjectControl.DL_ProjectControl
            objPCECData.DatabaseType = IIf(context.Session("gs_DataProvider").ToString.ToUpper = "SQL", BQENUMS.BQWS_DataBaseType.SQL, BQENUMS.BQWS_DataBaseType.MSAccess)
            objPCECData.ControlID = context.Request.QueryString("ControlID") 'TEID 
            objPCECData.ProjectID = context.Request.QueryString("ProjectID")
            ' Without a project the request ends before any database call.
            If String.IsNullOrEmpty(objPCECData.ProjectID) = True Then
                Exit Sub
            End If
            objPCECData.EClassification = context.Request.QueryString("ClassID")
            ' The client sends the text "undefined" when it has no billable value. Billable is
            ' then left as the object sets it. Otherwise "true"/"false" is converted with CBool.
            If context.Request.QueryString("ContrlBillable").ToUpper() <> "UNDEFINED" Then
                objPCECData.Billable = CBool(context.Request.QueryString("ContrlBillable"))
            End If
            ' A Module value not listed leaves ControlType unset.
            Select Case context.Request.QueryString("Module").ToString().ToUpper()
                Case "EMPLOYEE"
                    objPCECData.ControlType = BQENUMS.BQWS_ProjectControlType.Employee
                Case "ACTIVITY"
                    objPCECData.ControlType = BQENUMS.BQWS_ProjectControlType.Activity
                Case "EXPENSE"
                    objPCECData.ControlType = BQENUMS.BQWS_ProjectControlType.Expense
            End Select
            ' InsertPC true adds the project-control link; any other value removes it.
            If CBool(context.Request.QueryString("InsertPC")) = True Then
                objPCECData.InsertPCItem("")
            Else
                objPCECData.DeletePCItem()
            End If

        ElseIf operation.ToUpper() = "ECASSIGN" Then
            ' Mirrors PCASSIGN for employee control: EmployeeID is required, and the Module list
            ' has PROJECT in place of EMPLOYEE.
            Dim objPCECData As New BQWebSuite_ProjectControl.DL_ProjectControl
            objPCECData.DatabaseType = IIf(context.Session("gs_DataProvider").ToString.ToUpper = "SQL", BQENUMS.BQWS_DataBaseType.SQL, BQENUMS.BQWS_DataBaseType.MSAccess)
            objPCECData.ControlID = context.Request.QueryString("ControlID") 'TEID 
            objPCECData.EmployeeID = context.Request.QueryString("EmployeeID")
            If String.IsNullOrEmpty(objPCECData.EmployeeID) = True Then
                Exit Sub
            End If
            If context.Request.QueryString("ContrlBillable").ToUpper() <> "UNDEFINED" Then
                objPCECData.Billable = CBool(context.Request.QueryString("ContrlBillable"))
            End If
            Select Case context.Request.QueryString("Module").ToString().ToUpper()
                Case "PROJECT"
                    objPCECData.ControlType = BQENUMS.BQWS_ProjectControlType.Project
                Case "ACTIVITY"
                    objPCECData.ControlType = BQENUMS.BQWS_ProjectControlType.Activity
                Case "EXPENSE"
                    objPCECData.ControlType = BQENUMS.BQWS_ProjectControlType.Expense
            End Select
            ' InsertEC true adds the employee-control link; any other value removes it.
            If CBool(context.Request.QueryString("InsertEC")) = True Then
                objPCECData.InsertECItem("")
            Else
                objPCECData.DeleteECItem()
            End If
        ElseIf operation.ToUpper = "UPDATENAME_EXPENSE_ACCOUNT_SESSIONS" Then
            Dim AccID As String = context.Request.QueryString("AccountID")
            Dim FilterOption As String = context.Request.QueryString("FilterOption")
            ' A blank FilterOption becomes 0. Otherwise it is converted with CInt, so non-numeric
            ' text raises an error.
            fp_UpdateExpenseAccountSession(AccID, -1, False, CInt(If(FilterOption <> "", CInt(FilterOption), 0)))
        ElseIf operation.ToUpper = "GETOTRATES" Then
            GetOTRatesFromEmp()
        Else
            ls_SenderID = context.Request("senderid")
            ' IDs arrive encoded and RemoveEncoding turns them back into plain text first, so the
            ' cache comparison below sees the plain values.
            ls_ProjectID = RemoveEncoding(context.Request("projectid"))
            ls_EmployeeID = RemoveEncoding(context.Request("employeeid"))
            ' In VB a string compared with Nothing also matches "", so missing, empty and
            ' "undefined" all become "".
            If context.Request("activityid") = "undefined" OrElse context.Request("activityid") = Nothing Then
                ls_ActivityID = ""
            Else
                ls_ActivityID = RemoveEncoding(context.Request("activityid"))
            End If

            If context.Request("expenseid") = "undefined" OrElse context.Request("expenseid") = Nothing Then
                ls_ExpenseID = ""
            Else
                ls_ExpenseID = RemoveEncoding(context.Request("expenseid"))
            End If

            'Set the location filter check
            If context.Request("filteron") IsNot Nothing AndAlso context.Request("filteron") <> "" Then
                ' A non-blank filteron value must convert with CBool, for example "true", "False"
                ' or "1".
                lb_IsFilteredOnLocation = CBool(context.Request("filteron"))
            End If

            ' Only "undefined" becomes "". A missing teiddate stays Nothing.
            If context.Request("teiddate") = "undefined" Then
                ls_TEID = ""
            Else
                ls_TEID = context.Request("teiddate")

            End If
            If Not String.IsNullOrWhiteSpace(context.Request("viewby")) AndAlso context.Request("viewby") <> "undefined" Then
                ls_ViewBy = context.Request("viewby")
            End If
            ' Self-editing is read only for the four list and rate operations. When it is on, the
            ' rebuild below always runs.
            Select Case operation.ToUpper
                Case "REFRESHACTIVITYCODELIST", "REFRESHTIMERACTIVITYCODELIST", "GETTIMERATESANDCLASSIFICATION"
                    'for activity we get the self editing option from TE_SelfEditingOnly
                    lb_SelfEditingOnly = CBool(context.Session("giTE_SelfEditingOnly"))
                Case "REFRESHEXPENSECODELIST", "GETEXPENSERATESANDCLASSIFICATION"
                    'for expense we get the self editing option from EL_SelfEditingOnly
                    lb_SelfEditingOnly = CBool(context.Session("giEL_SelfEditingOnly"))
            End Select

            'call gBuildActivityTable only if any of the filter criteria(session employeeID,SenderID and LocationID) changes or senderID changes,then only set the session of filtering criteria
            If lb_SelfEditingOnly _
            Or context.Session("LastAjaxSenderID") <> ls_SenderID _
            Or context.Session("LastAjaxEmployeeID") <> ls_EmployeeID _
            Or context.Session("LastAjaxProjectID") <> ls_ProjectID _
            Or context.Session("LastAjaxFilterOn") <> lb_IsFilteredOnLocation _
            Or context.Session("LastAjaxActivityID") <> ls_ActivityID Or context.Session("LastAjaxExpenseID") <> ls_ExpenseID Then
                ' Runs when self-editing is on or when sender, employee, project, location filter,
                ' activity or expense differ from the last call's values. ViewBy and TEID are not
                ' compared, so changing only those, such as view 999 to another value with the
                ' same project, rebuilds nothing.
                Select Case operation.ToUpper
                    Case "REFRESHACTIVITYCODELIST", "REFRESHTIMERACTIVITYCODELIST"
                        BuildActivityTable(context, ls_SenderID, ls_EmployeeID, ls_ProjectID, lb_IsFilteredOnLocation, ls_ActivityID, ls_TEID, ls_ViewBy)
                    Case "REFRESHEXPENSECODELIST"
                        BuildExpenseTable(context, ls_SenderID, ls_EmployeeID, ls_ProjectID, lb_IsFilteredOnLocation, ls_ExpenseID, ls_ViewBy)
                    Case "GETTIMERATESANDCLASSIFICATION" 'This is for TimeExpense_Time.aspx page
                        ' callingpage is passed through unchanged so the helper can tell which
                        ' page asked.
                        GetTimeRatesAndClassification(context, ls_SenderID, ls_EmployeeID, ls_ProjectID, lb_IsFilteredOnLocation, ls_ActivityID, ls_TEID, ls_ViewBy, context.Request("callingpage"))
                    Case "GETEXPENSERATESANDCLASSIFICATION" 'This is for TimeExpense_Expense.aspx page
                        GetExpenseRatesAndClassification(context, ls_SenderID, ls_EmployeeID, ls_ProjectID, lb_IsFilteredOnLocation, ls_ExpenseID, ls_ViewBy, context.Request("callingpage"))
                End Select

            End If
            ' save the current settings in session for later comparision .
            context.Session("LastAjaxSenderID") = ls_SenderID
            ' The values are saved after every fallback call, including unknown operations and
            ' calls that rebuilt nothing, so the next request always compares against this one.
            context.Session("LastAjaxEmployeeID") = ls_EmployeeID
            context.Session("LastAjaxProjectID") = ls_ProjectID
            context.Session("LastAjaxFilterOn") = lb_IsFilteredOnLocation
            context.Session("LastAjaxActivityID") = ls_ActivityID
            context.Session("LastAjaxExpenseID") = ls_ExpenseID

        End If

    End Sub
End Class
