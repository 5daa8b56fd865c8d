#Region "Namespaces"
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web.Script.Serialization
Imports System.Web.Extensions
#End Region

Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage

    ''' <summary>
    ''' The constructor does nothing; all per-request work starts in Page_Load, which reads the
    ''' query string and writes a plain-text or JSON body back to the calling script.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Page Events"
    ''' <summary>
    ''' Called when this foem is loaded. 
    ''' </summary>
    '''	Accepts 2 arguments, event sender and eventargs <c>Arguments</c>
    'For All Ajax functions Define option in query string in following Manner
    'i.e Query String has option values that decide function to be executed
    '1. getProjectsWithAllocation :Gets data from Project table and returns it for in autocomplete control. To be assigned to an ASPX page invoking ajax call
    '2. getDimensionRecords: Gets data from dimension tables in format appropriate for autocomplete control
    ''' <remarks>
    ''' The function
    ''' checks whether request is of some particular type and calls functions to 
    ''' serve the request if it is of that category
    ''' </remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'code to restrict unauthorized access to ajax enabled files
        If Session("ID") <> Session.SessionID Then
            ' If the session's stored "ID" does not match the current session id, an empty body is
            ' written and Response.End stops the request, so none of the operation branches below
            ' run.
            Response.Write("")
            Response.End()
        End If
        'This Page is called from Ajax.
        If Request.QueryString("operation").ToUpper = "GETPROJECTSWITHALLOCATION" Then
            GetProjectsWithAllocation()
        ElseIf Request.QueryString("operation").ToUpper = "GETPTOHOURS" Then
            getPTOHours()
        ElseIf Request.QueryString("operation").ToUpper = "GETFEESCHEDULEDETAIL" Then
            getFeeScheduleDetail()
        ElseIf Request.QueryString("operation").ToUpper = "GETELMOREOPTIONSISTTIME" Then
            getELMoreOptionsIstTime()
        ElseIf Request.QueryString("operation").ToUpper = "GETTEMOREOPTIONSISTTIME" Then
            getTEMoreOptionsIstTime()
        ElseIf Request.QueryString("operation").ToUpper = "GETREMINDERDATA" Then
            ' The current server time from Now is passed as the reference moment for reminder
            ' lookup, so the result depends on when the request arrives.
            fp_getReminder(Now)
        ElseIf Request.QueryString("operation").ToUpper = "GETMESSAGEDATA" Then
            fp_getMessage()
        ElseIf Request.QueryString("operation").ToUpper = "GETMEMORIZEDINVOICES" Then
            fp_getMemorizedInvoices()
        ElseIf Request.QueryString("operation").ToUpper = "GETMEMORIZEDREPORTS" Then
            fp_getMemorizedReports()
        ElseIf Request.QueryString("operation").ToUpper = "GETPROJECTGROUPDATA" Then
            gp_getProjectGroupsDetails()
        ElseIf Request.QueryString("operation").ToUpper = "GETLOGGEDINUSERS" Then
            fp_getLoggedInUsers()
        ElseIf Request.QueryString("operation").ToUpper = "SETLOGGEDINUSERSDATA" Then
            fp_SetLoggedInUsersData()
        ElseIf Request.QueryString("operation").ToUpper = "GETEMAILIDSFORPATCHNOTIFICATION" Then
        ElseIf Request.QueryString("operation").ToUpper = "GETREPORTDESCRIPTION" Then
            fp_getReportDescription()
        ElseIf Request.QueryString("operation").ToUpper = "GETEXPENSEPARTOFCONTRACTAMOUNT" Then
            fp_GetExpensePartOfContractAmount()
        ElseIf Request.QueryString("operation").ToUpper = "GETCONTROLHOURSSUMMARY" Then
            fp_GetControlHoursSummary()
        ElseIf Request.QueryString("operation").ToUpper = "UPDATEINVOICETEMPLATE" Then
            fp_UpdateInvoiceTemplate()
        ElseIf Request.QueryString("operation").ToUpper = "VALIDATESECURITYPROFILETEMPLATE" Then
            fp_ValidateSecurityProfileTemplate()
        ElseIf Request.QueryString("operation").ToUpper = "UPDATEEMPLOYEESECURITY" Then
            fp_UpdateEmployeeSecurity()
        ElseIf Request.QueryString("operation").ToUpper = "CHECKUSERSECURITYPROFILE" Then
            fp_checkUserSecurityProfile()
        ElseIf Request.QueryString("operation").ToUpper = "GETCONTROLUNITSSUMMARY" Then
            fp_GetControlUnitsSummary()
        ElseIf Request.QueryString("operation").ToUpper = "TEMPLATEDELETECONFIRMATION" Then
            fp_TemplateDeleteConfirmation()
        ElseIf Request.QueryString("operation").ToUpper = "RESETCURRENTBRIDSESSION" Then
            ' This operation is handled by a shared module call rather than a method of this page,
            ' with False passed as its only argument.
            mdlTimeExpense.gp_ResetTEEL(False)
        ElseIf Request.QueryString("operation").ToUpper = "DELETELINKEDFILES" Then
            ' The linked-file cleanup runs only if an earlier page stored "HasLinkedFiles" in
            ' session. Its stored value is converted with CBool and passed on, so a missing key
            ' leaves the response empty.
            If System.Web.HttpContext.Current.Session("HasLinkedFiles") IsNot Nothing Then
                fp_DeleteLinkedFilesForUnsavedPayments(CBool(System.Web.HttpContext.Current.Session("HasLinkedFiles")))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETDATES" Then
            fp_GetDateRangeOptions()
        ElseIf Request.QueryString("operation").ToUpper = "GETSUMMARY" Then
            fp_CalculateAvgValuesForPayDetails()
        ElseIf Request.QueryString("operation").ToUpper = "FP_SAVETODO_TE" Then
            ' All seven values are passed exactly as they arrive in the query string; any parsing
            ' or validation happens inside fp_SaveTODO.
            fp_SaveTODO(Request.QueryString("pTEdate"), Request.QueryString("pEmployeeID"), Request.QueryString("pActivityID"), Request.QueryString("paHours"), Request.QueryString("pProjectID"), Request.QueryString("pDescription"), Request.QueryString("pMemo"))
        ElseIf Request.QueryString("operation").ToUpper = "FILTERSERVICEEXPENSE" Then
            fp_FillServiceExpenseItems(Request.QueryString("Option"), Request.QueryString("ProjectID"), Request.QueryString("Filters"))
        ElseIf Request.QueryString("operation").ToUpper = "TYPEAHEAD" Then
            ' The type-ahead lookup runs only when "sqlQuery" is present and non-empty. Otherwise
            ' the client receives an empty response rather than an error.
            If Not Request.QueryString("sqlQuery") Is Nothing AndAlso Request.QueryString("sqlQuery").Length > 0 Then
                fp_GetTypeAheadList(Request.QueryString("sqlQuery"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETPROJECTLISTFORBR" Then
            GetProjectListBR()

        ElseIf Request.QueryString("operation").ToUpper = "TEELLINKEDTOAP" Then
            ' Many branches from here on share one guard: if the required query key is absent, the
            ' handler is skipped and the response body stays empty.
            If Not Request.QueryString("TEELID") Is Nothing Then
                checkIfTEELLinkedToAP(Request.QueryString("TEELID"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "GETMINIMUMHOURS" Then
            fp_GetActivityHours()

        ElseIf Request.QueryString("operation").ToUpper = "SETPROJECTCONTROLTODO" Then
            If Not Request.QueryString("currentEmployeeID") Is Nothing AndAlso Not Request.QueryString("currentProjectID") Is Nothing Then
                updateTODOSessions(Request.QueryString("currentEmployeeID"), Request.QueryString("currentProjectID"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "STOPQBPROGRESSBAR" Then
            fpQBUpdateStopProgressBar(Request.QueryString("qbSessionID"))

        ElseIf Request.QueryString("operation").ToUpper = "UPDATEPROGRESS" Then
            fpQBUpdateProgressBar(Request.QueryString("qbSessionID"))

        ElseIf Request.QueryString("operation").ToUpper = "INITIALSYNCCANCEL" Then
            If Not Request.QueryString("InitialSyncCancelPressed") Is Nothing Then
                fpQInitialSyncCancelled(Request.QueryString("InitialSyncCancelPressed"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "SAVEDONOTSHOWTEDIALOG" Then
            If Not Request.QueryString("userSetting") Is Nothing Then
                ' CBool accepts boolean words such as "true" or "False" and numeric text such as
                ' "1". Any other text throws an exception, which is not caught on this path.
                saveTEDialogSetting(CBool(Request.QueryString("userSetting")))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETDONOTSHOWTEDIALOGSETTING" Then
            getTEDialogSetting()

        ElseIf Request.QueryString("operation").ToUpper = "POEXISTS" Then
            If Not Request.QueryString("PoNumber") Is Nothing Then
                CheckIfPOExists(Request.QueryString("PoNumber"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETSECURITYTEMPLATE" Then
            If Not Request.QueryString("EmpID") Is Nothing Then
                GetSecurityTemplate(Request.QueryString("EmpID"))

            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETBUDGETID" Then
            If Not Request.QueryString("currentProjectID") Is Nothing Then
                GetBudgetAssignedToProject(Request.QueryString("currentProjectID"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "FILLPHASECONTRACTAMT" Then
            If Not Request.QueryString("parentProject") Is Nothing AndAlso Not Request.QueryString("phasePercent") Is Nothing Then
                CalCulateContratAmtFromParent(Request.QueryString("parentProject"), Request.QueryString("phasePercent"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "AUTOSTARTTIME" Then
            ' The state flag is converted once and decides which literal is passed. For example,
            ' state=true leads to fp_SetAutoStartTime(True).
            If CBool(Request.QueryString("state")) Then
                fp_SetAutoStartTime(True)
            Else
                fp_SetAutoStartTime(False)
            End If

        ElseIf Request.QueryString("operation").ToUpper = "GETPREVIOUSCHECKDETAILS" Then
            If Not Request.QueryString("checkno") Is Nothing Then
                GetPreviousCheckDetails(Request.QueryString("checkno"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "GETPAYEEID" Then
            If Not Request.QueryString("transacid") Is Nothing Then
                GetPayeeID(Request.QueryString("transacid"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "ISCHECKMEMORIZED" Then
            If Not Request.QueryString("checkno") Is Nothing Then
                IsCheckMemorized(Request.QueryString("checkno"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "ISCHEQNUMDUP" Then
            If Not Request.QueryString("checkno") Is Nothing Then
                fp_IsChequeNumDuplicate(Request.QueryString("checkno"))
            End If


        ElseIf Request.QueryString("operation").ToUpper = "GETVENDORBILLDETAILS" Then
            If Not Request.QueryString("vendorbillid") Is Nothing Then
                fp_GetVendorBillDetails(Request.QueryString("vendorbillid"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "GETPAYEEADDRESS" Then
            If Not Request.QueryString("payeeid") Is Nothing Then
                ff_GetPayeeAddress(Request.QueryString("payeeid"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETSELECTPAYMENTACCOUNT" Then
            fp_GetPaymentAccounts(Request.QueryString("PaymentMethod"))

        ElseIf Request.QueryString("operation").ToUpper = "UPDATEBANKSESSION" Then
            fp_UpdateBankSession(Request.QueryString("AccountID"))
        ElseIf Request.QueryString("operation").ToUpper = "ISBUDGETMATCH" Then
            fp_AssignProjectToBudget(Request.QueryString("projectID"))
        ElseIf Request.QueryString("operation").ToUpper = "LAUNCHMEMORIZEDREPORT" Then
            fp_LaunchMemorizedReports(Request.QueryString("reportFilePath"))
        ElseIf Request.QueryString("operation").ToUpper = "TEENTRYAFTERPROJECTSTARTDATE" Then
            fp_AllowTimeExpenseEntryAfterProjectStartDate(Request.QueryString("ProjectID"), Request.QueryString("CheckDate"))

        ElseIf Request.QueryString("operation").ToUpper = "UPDATERATESFORTIMEENTRY" Then
            fp_UpdateCostAndBillRateForTimeEntry(Request.QueryString("ItemID"), Request.QueryString("CostRate"), Request.QueryString("BillRate"))
        ElseIf Request.QueryString("operation").ToUpper = "VIEWALLLOGGEDUSERS" Then
            fp_ViewAllLoggedUsers()

        ElseIf Request.QueryString("operation").ToUpper = "GETNEXTCHECKNO" Then
            If Not Request.QueryString("checkid") Is Nothing Then
                GetNextCheckNo(Request.QueryString("checkid"))
            End If
        ElseIf Request.QueryString("operation").ToUpper = "GETPREVCHECKNO" Then
            If Not Request.QueryString("checkid") Is Nothing Then
                GetPrevCheckNo(Request.QueryString("checkid"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "SAVEPAGEPATH" Then
            If Not Request.QueryString("link") Is Nothing Then
                fp_SavePagePathKey(Request.QueryString("link"))
            End If

        ElseIf Request.QueryString("operation").ToUpper = "CHECKLOCKATCONTRACT" Then
            fp_CheckLockAtContractAmount(Request.QueryString("teid"), Request.QueryString("type"))
        ElseIf Request.QueryString("operation").ToUpper = "GETCHILDACCOUNTS" Then
            GetChildAccountsinFB(Request.QueryString("parentAccountID"))
        ElseIf Request.QueryString("operation").ToUpper = "GETCURRENCYFORMAT" Then
            GetCultureCurrencyFormat(Request.QueryString("value"))
        ElseIf Request.QueryString("operation").ToUpper = "STORECHANGEDFIELDS" Then
            StoreFieldsInSession(Request.QueryString("value"))
        ElseIf Request.QueryString("operation").ToUpper = "INCREASEBYPERCENTAGE" Then
            IncreaseByPerentage(Request.QueryString("accountID"), Request.QueryString("increasePerc"))
        ElseIf Request.QueryString("operation").ToUpper = "DELETELINEITEMBUDGET" Then
            DeleteLineItemFB(Request.QueryString("accountID"))
        ElseIf Request.QueryString("operation").ToUpper = "ACCOUNTEXISTS" Then
            IsAccountExistsInGrid(Request.QueryString("accountID"))
        ElseIf Request.QueryString("operation").ToUpper = "GETACCOUNTHIERARCHY" Then
            GetAccountHierarchyFB(Request.QueryString("accountID"))
        ElseIf Request.QueryString("operation").ToUpper = "SETOFFSET" Then
            GetSetOffsetInSession(Request.QueryString("Offset"))
        End If
    End Sub

    ''' <summary>
    ''' Returns the payee and transaction fields for one AP transaction as a single "#"-delimited
    ''' string, or "Failed" if the lookup throws.
    ''' </summary>
    Private Sub GetPayeeID(ByVal pTransacId As String)
        Dim lsSql As String = ""
        Dim lData As DataTable = Nothing
        Dim lCheckno As String
        Try
            lsSql = "Select ap.PayeeID, ap.TransactionMemo,ap.IsVoid,apd.VendorBillID,ap.PayeeType,ap.TransactionType from APTransactionTable as ap inner join APTransactionDetails as apd on ap.APTransactionID=apd.APTransactionID where ap.APTransactionID="
            ' Passing the text through New Guid both checks that it is a GUID and normalises it to
            ' the lowercase hyphenated form. Text that is not a GUID throws FormatException, which
            ' is caught below and yields "Failed".
            pTransacId = New Guid(pTransacId).ToString()
            ' GUID literals are written differently depending on the session's data provider. For
            ' Jet the form is {guid {...}}; for any other provider it is a quoted, brace-wrapped
            ' string.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSql &= "{guid {" & pTransacId & "}}"
            Else
                lsSql &= "'{" & pTransacId & "}'"
            End If
            ' Only detail rows that have a debit account are joined, so a transaction with no such
            ' detail row returns no data.
            lsSql &= "AND DebitAccountID is not null"
            lData = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSql, True)
            lCheckno = String.Empty
            ' Only the first returned row is read. If there are no rows, Rows(0) throws and the
            ' response is "Failed".
            For lLoop As Integer = 0 To lData.Columns.Count - 1
                ' Both branches append the column value followed by "#", and an empty value
                ' becomes just "#". For example, values P1, "", True, V9, 1, 2 produce
                ' "P1##True#V9#1#2#". The client splits this by position in the SELECT column
                ' order.
                If lCheckno <> String.Empty Then
                    lCheckno &= lData.Rows(0).Item(lLoop).ToString & "#"
                Else
                    lCheckno &= If(lData.Rows(0).Item(lLoop).ToString = String.Empty, "#", lData.Rows(0).Item(lLoop).ToString & "#")
                End If
            Next
            Response.Write(lCheckno)
        Catch ex As Exception
            Response.Write("Failed")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the CheckDetails rows for one check as JSON fragments. Nothing is written when no
    ''' rows match.
    ''' </summary>
    Private Sub GetPreviousCheckDetails(ByVal pCheckNo As String)
        Dim lsSql As String = ""
        Dim lData As DataTable = Nothing
        Try
            lsSql = "SELECT * FROM CheckDetails "
            lsSql &= " WHERE 1=1 "
            ' An empty check number skips the filter, leaving only "WHERE 1=1", so every row in
            ' CheckDetails is selected. The dispatcher rejects only a missing key, not an empty
            ' one.
            If Not pCheckNo = "" Then
                pCheckNo = New Guid(pCheckNo).ToString()
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSql &= "AND CheckID = {guid {" & pCheckNo & "}}"
                Else
                    lsSql &= "AND CheckID = '{" & pCheckNo & "}'"
                End If
            End If

            lData = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSql, True)
            ' The JSON content type is set only when rows exist. If no rows match, the response is
            ' empty, with the default content type.
            If Not lData Is Nothing AndAlso lData.Rows.Count > 0 Then
                Context.Response.ContentType = "application/json"
                Dim jSearializer As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim dict As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(lData)

                ' Each dictionary entry is serialised separately as an object with Key and Value
                ' properties. The objects are written back to back, with no enclosing array or
                ' separator, so the client must parse that concatenated form.
                For Each row As KeyValuePair(Of String, Object) In dict

                    Context.Response.Write(jSearializer.Serialize(row))
                Next
            End If

        Catch ex As Exception
            Response.Write("Failed")
        End Try
    End Sub

    ''' <summary>
    ''' Counts the recurring schedules attached to the given transaction and writes the count. "0"
    ''' means the check is not memorized, and an invalid GUID or a query error gives "Failed".
    ''' </summary>
    Public Sub IsCheckMemorized(ByVal pCheckNo As String)
        Dim lSQL As String = ""
        Try
            ' The count is written as returned by gf_ExecuteQueryScalar. The GUID literal format
            ' follows the same Jet versus other-provider rule used in GetPayeeID.
            lSQL = "select COUNT(*) From RecurringSchedules where "
            pCheckNo = New Guid(pCheckNo).ToString()
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lSQL &= " TransactionID = {guid {" & pCheckNo & "}}"
            Else
                lSQL &= " TransactionID = '{" & pCheckNo & "}'"
            End If
            Response.Write(gf_ExecuteQueryScalar(lSQL, System.Web.HttpContext.Current.Session("cnGlobal")))
        Catch ex As Exception
            Response.Write("Failed")
        End Try
    End Sub
    ' This code assigned BudgetID to the FB form automatically if the project is revenue type
    Private Sub GetBudgetAssignedToProject(ByVal pProjectID As String)
        Dim lsReturn As String
        ' Single quotes are doubled so the project id stays inside the quoted SQL string literal.
        pProjectID = Replace(pProjectID, "'", "''")
        lsReturn = gf_ExecuteQueryScalar("Select BudgetID From Project Where ProjectID='" & pProjectID & "'", Session("cnGlobal"))
        Try
            lsReturn = gf_ExecuteQueryScalar("Select BudgetID From Project Where ProjectID='" & pProjectID & "'", Session("cnGlobal"))
            ' Whatever BudgetID holds for the project is written as returned by
            ' gf_ExecuteQueryScalar; no formatting is applied.
            Response.Write(lsReturn)
        Catch ex As Exception
            Response.Write("Failed")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the employee's EMPNSS value for the given EMPLOYEEID, with single quotes in the id
    ''' doubled. A query exception yields "Failed".
    ''' </summary>
    Private Sub GetSecurityTemplate(ByVal pEmpID As String)
        Try
            Response.Write(gf_ExecuteQueryScalar("SELECT EMPNSS FROM EMPLOYEE WHERE EMPLOYEEID='" & Replace(pEmpID, "'", "''") & "'", Session("cnGlobal")))
        Catch ex As Exception
            Response.Write("Failed")
        End Try
    End Sub
    ''' <summary>
    ''' Answers whether a PO number is already taken, writing "true" or "false".
    ''' </summary>
    Private Sub CheckIfPOExists(ByVal pPONumber As String)
        Try
            ' When the PO_ALLOW_DUPLICATE_PO_NUMBER setting is on, the table is never queried and
            ' the answer is always "false". The default passed for the setting is "0", which CBool
            ' reads as False, so an unset setting means the duplicate check runs.
            If Not CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PO_ALLOW_DUPLICATE_PO_NUMBER", "0", False, "", False)) Then
                ' Val turns the scalar count into a number, and any count above zero means the
                ' number exists. For example, a count of 2 writes "true". Any exception also
                ' writes "false", so the client cannot tell a failure apart from an unused number.
                If Val(gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrder WHERE PONumber = '" & Replace(pPONumber, "'", "''") & "';", Session("cnGlobal"))) > 0 Then
                    Response.Write("true")
                Else
                    Response.Write("false")
                End If
            Else
                Response.Write("false")
            End If
        Catch ex As Exception
            Response.Write("false")
        End Try
    End Sub
    ''' <summary>
    ''' The TEEL id is handed to gf_TEELLinkedToAP as the transaction id. The client receives "yes"
    ''' or "no" depending on its Boolean result, and exceptions from that call are not caught here.
    ''' </summary>
    Private Sub checkIfTEELLinkedToAP(ByVal TEELID As String)
        Dim lnAPTransactionID As String = TEELID
        Dim lsCliReference As String = ""
        If gf_TEELLinkedToAP(lnAPTransactionID, lsCliReference) Then
            Response.Write("yes")
        Else
            Response.Write("no")
        End If
    End Sub
#End Region
End Class
