Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Imports BQTimeLock2017Netx64
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Json

Partial Public Class BRINOMEXAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Decides whether an expense ID is still in the list table. An empty ID, a missing or empty
    ''' table, or an exception all count as valid, so False comes only from a filter that ran and
    ''' matched nothing. With an ExpenseID column the trimmed ID must match exactly. Otherwise the
    ''' text before the first "|." is used as a prefix on ID; for example "4010 |. Travel" becomes
    ''' ID LIKE '4010%'.
    ''' </summary>
    Private Function IsExpenseIdValid(ByVal context As HttpContext, ByVal pCurrentExpenseID As String, ByVal pAjaxDataTable As Object) As Boolean
        If pCurrentExpenseID = "" Then
            Return True
        End If

        Dim oAJaxDataTable As DataTable = pAjaxDataTable
        Dim bResults = True
        If Not oAJaxDataTable Is Nothing AndAlso oAJaxDataTable.Rows.Count > 0 Then
            Try
                If oAJaxDataTable.Columns.Contains("ExpenseID") Then
                    bResults = If(oAJaxDataTable.Select("ExpenseID = '" & pCurrentExpenseID.Trim & "'").Length > 0, True, False)
                Else
                    bResults = If(oAJaxDataTable.Select("ID LIKE '" & Split(pCurrentExpenseID, "|.")(0).Trim() & "%'").Length > 0, True, False)
                End If
            Catch ex As Exception
                ' A filter that cannot be parsed, for example an ID containing a quote, counts as
                ' valid and does not reject the entry.
                bResults = True
            Finally
                oAJaxDataTable = Nothing
            End Try
        End If
        If bResults = False Then
            Return False
        Else
            Return True

        End If
    End Function
    ''' <summary>
    ''' Returns the time entry's own description through pTEDesciption. It returns "" when the ID
    ''' converts to empty, when no row is found, or when the description equals the activity's
    ''' description.
    ''' </summary>
    Private Sub GetTimeEntryDetails(ByVal context As HttpContext, ByVal TEID As String, ByRef pTEDesciption As String)
        Dim oReader As IDataReader = Nothing
        Dim sSQl As String = ""
        Dim sTEDescription As String
        Dim sActivityDescription As String
        'TEID is a vb6 variable, converting to new format {xxx....} in case according to front end       
        TEID = gf_GetBackendCompatibleGuidString(TEID)
        If TEID = "" Then
            pTEDesciption = ""
            Exit Sub
        End If

        sSQl = "SELECT te.TEDescription, ac.ActivityDescription  FROM TimeEntry te INNER JOIN Activity ac  ON te.ActivityID = ac.ActivityID WHERE te.TEID =   " & TEID & ";"
        ' The query runs on the session's "cnGlobal" connection. Only the first row is read.
        oReader = gf_ExecuteReader(sSQl, System.Web.HttpContext.Current.Session("cnGlobal"))
        sTEDescription = ""
        sActivityDescription = ""
        If oReader.Read Then
            sTEDescription = If(IsDBNull(oReader("TEDescription")), "", oReader("TEDescription"))
            sActivityDescription = If(IsDBNull(oReader("ActivityDescription")), "", oReader("ActivityDescription"))
        End If
        gp_CloseReader(oReader)
        ' The comparison ignores case and surrounding spaces, so "Design " against "design" gives
        ' "".
        If sTEDescription.Trim.ToLower = sActivityDescription.Trim.ToLower Then
            pTEDesciption = ""
        Else
            pTEDesciption = sTEDescription

        End If

    End Sub
    ''' <summary>
    ''' Works like GetTimeEntryDetails, but compares an expense log line's description with its
    ''' expense's description. A description that only repeats the expense name comes back as "".
    ''' </summary>
    Private Sub GeExpenseEntryDetails(ByVal context As HttpContext, ByVal ELID As String, ByRef pELDesciption As String)
        Dim oReader As IDataReader = Nothing
        Dim sSQl As String = ""
        Dim sELDescription As String
        Dim sExpDescription As String
        'ElLID is a vb6 variable, converting to new format {xxx....} in case according to front end       
        ELID = gf_GetBackendCompatibleGuidString(ELID)
        If ELID = "" Then
            pELDesciption = ""
            Exit Sub
        End If
        sSQl = "SELECT el.ELDescription, ec.ExpDescription  " & "FROM ExpenseLog el INNER JOIN Expense ec  " & "ON el.ExpID = ec.ExpID " & "WHERE el.ELID =   " & ELID & ";"
        oReader = gf_ExecuteReader(sSQl, System.Web.HttpContext.Current.Session("cnGlobal"))
        sELDescription = ""
        sExpDescription = ""
        If oReader.Read Then
            sELDescription = If(IsDBNull(oReader("ELDescription")), "", oReader("ELDescription"))
            sExpDescription = If(IsDBNull(oReader("ExpDescription")), "", oReader("ExpDescription"))
        End If
        gp_CloseReader(oReader)
        ' The comparison is trimmed and case-insensitive, as in GetTimeEntryDetails.
        If sELDescription.Trim.ToLower = sExpDescription.Trim.ToLower Then
            pELDesciption = ""
        Else
            pELDesciption = sELDescription

        End If
    End Sub
    ''' <summary>
    ''' Writes the billing and cost rates for an employee, activity and project as two numbers
    ''' separated by Chr(254). For example, 85 and 40 with two rate decimals give "85.00" &amp;
    ''' Chr(254) &amp; "40.00". Any failure is logged and nothing is written.
    ''' </summary>
    Private Sub GetOTRatesFromEmp()
        Try
            Dim sProject As String = System.Web.HttpContext.Current.Request.Item("projectID") & ""
            Dim sEmp As String = System.Web.HttpContext.Current.Request.Item("empID") & ""
            Dim sActivity As String = System.Web.HttpContext.Current.Request.Item("actvityID") & ""
            Dim sClassification As String = System.Web.HttpContext.Current.Request.Item("classification") & ""
            ' An empty tax value becomes 0. A non-numeric value throws into the Catch.
            Dim dTax1 As Double = If(System.Web.HttpContext.Current.Request.Item("tax1") & "" = "", 0, CDbl(System.Web.HttpContext.Current.Request.Item("tax1")))
            Dim dTax2 As Double = If(System.Web.HttpContext.Current.Request.Item("tax2") & "" = "", 0, CDbl(System.Web.HttpContext.Current.Request.Item("tax2")))
            Dim dTax3 As Double = If(System.Web.HttpContext.Current.Request.Item("tax3") & "" = "", 0, CDbl(System.Web.HttpContext.Current.Request.Item("tax3")))

            Dim dBillingRates As Double = 0
            Dim dCostRates As Double = 0
            Dim IsOT As Boolean = CBool(System.Web.HttpContext.Current.Request.Item("isOT") & "")
            ' Both rates start at 0, so they are written as 0 unless this call sets them.
            Call gp_GetCorrectRates(sEmp, sActivity, sProject, IsOT, dBillingRates, dCostRates, "", sClassification, "", "", 0, dTax1, dTax2, dTax3)

            Dim sRates As String = FormatNumber(dBillingRates, gs_DecimalPlacesForRates) & Chr(254) & FormatNumber(dCostRates, gs_DecimalPlacesForRates)
            System.Web.HttpContext.Current.Response.Write(sRates)
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Decodes the input only when a "%" after the first character begins a valid escape. For
    ''' example, "a%20b" becomes "a b". Otherwise the text is escaped and then decoded, which
    ''' returns it unchanged; for example "50%" stays "50%".
    ''' </summary>
    Public Function RemoveEncoding(ByVal pInputString As String) As String
        Dim strUnEncodedString As String = ""
        Dim strEncodedString As String = ""
        Dim strHexEncodedChar As String = ""
        Dim result As Integer = 0
        If (Not pInputString Is Nothing AndAlso pInputString.IndexOf("%") > 0) Then
            ' Counts the characters after the first "%"; fewer than two cannot form an escape. In
            ' that case strHexEncodedChar stays "" and the hex test fails.
            Dim subStrLen As Integer = pInputString.Length - pInputString.IndexOf("%") - 1
            If (subStrLen >= 2) Then
                strHexEncodedChar = pInputString.Substring(pInputString.IndexOf("%"), 3)
            End If
            If (Uri.IsHexEncoding(strHexEncodedChar, result)) Then
                ' Direct decoding converts every escape in the string, and also turns "+" into a
                ' space.
                strUnEncodedString = System.Web.HttpUtility.UrlDecode(pInputString)
            Else

                strEncodedString = Uri.EscapeDataString(pInputString)
                strUnEncodedString = System.Web.HttpUtility.UrlDecode(strEncodedString)
            End If
        Else
            strEncodedString = Uri.EscapeDataString(pInputString)
            strUnEncodedString = System.Web.HttpUtility.UrlDecode(strEncodedString)
        End If


        Return strUnEncodedString

    End Function
    ''' <summary>
    ''' Builds the active account list with each row shaped "AccountID . AccountName |
    ''' AccountTypeName" and caches it in the session. Type 10 is always left out.
    ''' </summary>
    Public Sub fp_UpdateExpenseAccountSession(Optional ByVal pAccountID As String = "", Optional ByVal pAccountTypeID As Integer = -1, Optional ByVal pGetBalance As Boolean = False, Optional ByVal filteroption As Integer = 0)
        Dim sSQL As String = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID "
        sSQL = sSQL & "FROM AccountList "
        sSQL = sSQL & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "

        sSQL = sSQL & " WHERE IsInActive=0"

        If filteroption = 0 Then
            sSQL = sSQL & " AND  AccountList.AccountTypeID<>10"
        Else
            sSQL += " AND  AccountList.AccountTypeID<>10  AND AccountList.AccountTypeID<>1 AND AccountList.AccountTypeID<>0 AND AccountList.AccountID <> '" & System.Web.HttpContext.Current.Session("cUnDepositedFundAccount") & "'"
        End If

        If pAccountID <> "" Then
            ' Leaves out one account. Quotes are doubled so the ID stays inside its literal.
            sSQL = sSQL & " AND " & "AccountID <> '" & Replace(pAccountID, "'", "''") & "'"
        End If
        If pAccountTypeID <> -1 Then
            sSQL = sSQL & " AND " & "AccountList.AccountTypeID = " & pAccountTypeID
            ' When listing type 12, account 12010 is excluded as well.
            If pAccountTypeID = 12 Then sSQL = sSQL & " AND AccountList.AccountID <> '12010'"
        End If
        sSQL = sSQL & " ORDER BY "
        sSQL = sSQL & gf_SetAccountOrderBy(False)
        sSQL = sSQL & ";"
        ' Only filteroption 1 stores to "ExpenseBankAccounts". Every other value, including the
        ' filtered 2, overwrites "BankAccounts".
        If filteroption = 1 Then
            System.Web.HttpContext.Current.Session("ExpenseBankAccounts") = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
        Else
            System.Web.HttpContext.Current.Session("BankAccounts") = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
        End If

    End Sub

    ''' <summary>
    ''' Stores the open or closed state of the time entry "More" section as the current user's
    ''' setting. Errors are logged, not passed on.
    ''' </summary>
    Public Sub SaveTEMoreSectionState(ByVal paramValue As String)
        Try
            Call gf_WriteSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "TEMoreSectionState", paramValue, True, System.Web.HttpContext.Current.Session("gs_UserID"), False)
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")

        End Try
    End Sub

    ''' <summary>
    ''' Same as SaveTEMoreSectionState, but under the expense log key.
    ''' </summary>
    Public Sub SaveELMoreSectionState(ByVal paramValue As String)
        Try

            Call gf_WriteSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "ELMoreSectionState", paramValue, True, System.Web.HttpContext.Current.Session("gs_UserID"), False)
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")

        End Try
    End Sub


    ''' <summary>
    ''' Assigning the session's own ID to the "ID" item is the only effect of this call.
    ''' </summary>
    Public Sub AliveSessions()
        Try

            System.Web.HttpContext.Current.Session().Item("ID") = System.Web.HttpContext.Current.Session().SessionID
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the entered hours as a percentage of the control hours, capped at "100". For example,
    ''' 30 of 40 gives "75.00". Zero control hours give "0.00".
    ''' </summary>
    Public Sub GetControlHourUnits()
        Dim dblHours As Double = 0.0
        Dim dblPercent As Decimal = 0.0
        Dim dblControlUnitHours As Double = 0.0
        Dim dtEnteredDate As DateTime = Now()
        Dim sProjectId As String = System.Web.HttpContext.Current.Request.QueryString("projectID")
        Dim sEmpVendid As String = System.Web.HttpContext.Current.Request.QueryString("empVendID")
        Dim sId As String = System.Web.HttpContext.Current.Request.QueryString("Id")
        ' The query string values convert implicitly to numbers and a date. A missing or
        ' non-numeric value throws here, and this method has no handler for it.
        dblHours = System.Web.HttpContext.Current.Request.QueryString("HourUnits")
        dblControlUnitHours = System.Web.HttpContext.Current.Request.QueryString("ControlHoursUnits")
        Dim bIsAlertExistsForControlHoursUnits As Boolean = False

        dtEnteredDate = System.Web.HttpContext.Current.Request.QueryString("pdate")

        gp_ControlHoursUnits(sProjectId, sEmpVendid, sId, 0, dblHours, dblControlUnitHours, bIsAlertExistsForControlHoursUnits, "", dtEnteredDate, "", "")
        If dblControlUnitHours <> 0 Then
            ' Rounded to two places before the cap is tested, so 100.004 is written as "100.00"
            ' rather than "100".
            dblPercent = FormatNumber(((100 * dblHours) / dblControlUnitHours), 2)
        End If

        If dblPercent > 100 Then
            System.Web.HttpContext.Current.Response.Write("100")
        Else
            System.Web.HttpContext.Current.Response.Write(FormatNumber(dblPercent, 2))
        End If

    End Sub
    ''' <summary>
    ''' Reads a JSON body with LineID, StartDate and EndDate, and moves that project line's dates.
    ''' The dates go through CDate and then MakeUSDATE before being placed in the SQL.
    ''' </summary>
    Private Sub UpdateGantTask(ByVal context As HttpContext)

        Dim sJSON As String = New StreamReader(context.Request.InputStream).ReadToEnd()
        Dim serializer As JavaScriptSerializer
        serializer = New JavaScriptSerializer()
        ' Deserializing to Object yields a dictionary, so keys are read by name. Errors before the
        ' Try, such as bad dates, propagate to the caller.
        Dim myObject = serializer.Deserialize(Of Object)(sJSON)

        Dim sSQL As String = ""
        Dim sEndDate As String
        Dim sLineId As String = myObject("LineID")

        Dim sStartDate As String = MakeUSDATE(CDate(myObject("StartDate")), False)
        sEndDate = MakeUSDATE(CDate(myObject("EndDate")), False)
        sSQL = "UPDATE EmployeeProjectData SET StartDate='" & sStartDate & "', EndDate ='" & sEndDate & "'"

        ' The line ID is wrapped in braces to match the stored GUID form, and quotes are doubled.
        sSQL = sSQL & " WHERE LineID= '{" & Replace(sLineId, "'", "''") & "}';"

        Try
            Call gf_ExecuteQuery(context.Session("cnGlobal"), sSQL)
            ' The serializer wraps the word in JSON quotes, so the client receives "success" or
            ' "failed" as a JSON string.
            context.Response.Write(serializer.Serialize("success"))
        Catch ex As Exception
            context.Response.Write(serializer.Serialize("failed"))
        End Try

    End Sub

End Class
