' Shared helpers for the web pages, kept in one module and driven mostly by the current HTTP
' session. The session holds the database connection ("cnGlobal"), the data provider name, the
' logged-in user ID and company details, and most functions read these instead of taking them as
' parameters. SQL is built as strings with single quotes doubled; dates are written as quoted
' strings for the "SQL" provider and between # signs otherwise, and GUIDs use the {guid {...}}
' form only under "JET". Several helpers log errors through gp_LogExceptionHandler and swallow
' them, so callers get a default value rather than an exception. The grid helpers colour rows and
' stream a grid to the browser as an Excel download.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Diagnostics
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Net.Mail
Imports System.Security
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.IO.StringWriter

Partial Public Module mdlGProc
    ''' <summary>
    ''' gp_ColorCoding applies this to the text of rows whose billable column reads "No"; nothing in
    ''' this module assigns it.
    ''' </summary>
    Public gColor_NonBillableGridRowTextColor As System.Drawing.Color
    ''' <summary>Text colours of time and expense grid rows: plain, and locked in a billing review.</summary>
    Public gColor_DefaultGridRowTextColor As System.Drawing.Color
    Public gColor_LockedGridRowTextColor As System.Drawing.Color

#Region "Settings"

    Public Sub gp_InitializeSettingsFilePath()
        'Purpose:   set the settings file path and the start of the "All" and "As of" periods (gd_FromDate)
        'Accepts:   nothing
        'Returns:   nothing
        Dim BQSettingpath As String
        ' MapPath of the application path gives the site's physical root, so the ini file is
        ' looked for in a Setting folder under it; this needs a live request and session, since
        ' both the path and the result go through HttpContext.Current.
        BQSettingpath = (HttpContext.Current.Server.MapPath(HttpContext.Current.Request.ApplicationPath) _
                            + "\Setting\BQWEBIS2017.ini")
        HttpContext.Current.Session("gs_SettingPath") = BQSettingpath
        ' The start of the "All" and "As of" periods, for a log-in and a session restored from a page's view state.
        HttpContext.Current.Session("gd_FromDate") = gf_ConvertDateToString("1", "1", "1970")
    End Sub

#End Region
#Region "WorkFlows"
    Public Function gf_DeleteFromWorkFlow(ByVal psRecordID As String, Optional ByVal pbEntireFlow As Boolean = True,
                                          Optional ByVal lsCheckLatest As String = Nothing, Optional ByVal lsWorkFlowType As String = Nothing) As Integer
        'Purpose:   delete associated records from the workflow table
        'Inputs:    psRecordID --> recordid to delete
        '           pbEntireFlow --> if true delete all records with the linkedrecordid - workflow id, if false then just the estimate whose quote/wip you are deleting
        'Outputs:   integer
        'Effects:   workflow records deleted

        Dim lsSQL As String = ""
        Dim lsLatest As String

        lsSQL = "DELETE FROM WorkFlow WHERE "

        ' A whole flow is removed by its LinkedRecordID; otherwise psRecordID is treated as one
        ' WorkFlowID and only that row is removed.
        If pbEntireFlow = True Then
            lsSQL = lsSQL + " LinkedRecordID = '" & Replace(psRecordID, "'", "''") & "'"
        Else
            ' The optional latest check counts rows whose WorkFlowID equals both psRecordID and
            ' the most recently updated WorkFlowID for the lsCheckLatest linked record and
            ' lsWorkFlowType; a count of "0" means psRecordID is not the newest entry, and -1 is
            ' returned with nothing deleted.
            If lsCheckLatest <> "" Then
                lsLatest = "SELECT Count(*) FROM Workflow "
                lsLatest = lsLatest & " , (SELECT TOP 1 WorkFlowID as WFID FROM Workflow WHERE "
                lsLatest = lsLatest & " LinkedRecordID = '" & Replace(lsCheckLatest, "'", "''") & "'"
                lsLatest = lsLatest & " AND WorkFlowType = '" & Replace(lsWorkFlowType, "'", "''") & "'"
                lsLatest = lsLatest & " ORDER BY LastUpdated DESC) WF "
                lsLatest = lsLatest & "WHERE WorkFlowID = "

                ' Jet takes a GUID literal as {guid {...}}, while other providers compare
                ' WorkFlowID with a quoted '{...}' string, so the same ID is written two ways.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    lsLatest = lsLatest & " {guid {" & Replace(psRecordID, "'", "''") & "}}"
                Else
                    lsLatest = lsLatest & " '{" & Replace(psRecordID, "'", "''") & "}'"
                End If

                lsLatest = lsLatest & " AND WorkFlowID = WFID "

                lsLatest = lsLatest & ";"

                Dim lsResult As String = gf_ExecuteQueryScalar(lsLatest, HttpContext.Current.Session("cnGlobal"))

                If lsResult = "0" Then
                    Return -1
                End If
            End If

            'delete only a specific estimate from the workflow

            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " WorkFlowId = {guid {" & Replace(psRecordID, "'", "''") & "}}"
            Else
                lsSQL = lsSQL & " WorkFlowId = '{" & Replace(psRecordID, "'", "''") & "}'"
            End If
        End If

        lsSQL = lsSQL & ";"

        ' The caller gets whatever gf_ExecuteQuery returns for the delete; -1 from this function
        ' can also mean the latest check refused the delete.
        Return gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
    End Function

#End Region

#Region "License"
    Public Function gf_GetCurrentFiscalYearStartDate(ByVal pStoredStartDate As String) As String

        ' With no stored start date, the fiscal year starts on the first day of the first month of
        ' the current year.
        Dim lsReturnString As String = gf_ConvertDateToString("01", "01", DateAndTime.Today.Year.ToString)
        Try
            ' item 018593
            If pStoredStartDate <> "" Then
                lsReturnString = pStoredStartDate
                ' Only the day and month of the stored date are kept, moved into the current year.
                ' For a stored month 7 when today falls in month 3, this year's date lies ahead,
                ' so the step below takes one year off and gives last year's start.
                lsReturnString = gf_ConvertDateToString(CDate(lsReturnString).Day, CDate(lsReturnString).Month, DateAndTime.Today.Year.ToString)

                If CDate(lsReturnString) > DateAndTime.Today Then
                    lsReturnString = CStr(DateAdd(DateInterval.Year, -1, CDate(lsReturnString)))
                End If
            End If
        Catch ex As Exception
            ' If the stored value cannot be read as a date, the error is logged and the raw stored
            ' string set above is returned unchanged.
            gp_LogExceptionHandler(ex, False, "")
        End Try

        Return lsReturnString
    End Function
#End Region
#Region "User Functions"
    Public Function gf_IsLoggedInUserVendor() As Boolean
        'Purpose:   Identify whether the logged in user is vendor
        'Inputs:    none
        'Outputs:   Boolean
        'Dependencies/Assumptions/Effects: none
        If HttpContext.Current.Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
            Dim lsQuery As String = ""
            lsQuery = "SELECT IsSub FROM Employee " & _
                    "WHERE EmployeeID = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';"

            Dim lsResult As String = gf_ExecuteQueryScalar(lsQuery, HttpContext.Current.Session("cnGlobal"))
            ' IsSub is read back as text, and only "-1" (how Jet stores True) makes the user a
            ' vendor; any other result gives False.
            If lsResult = "-1" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function gf_GetClientComputerNameOnly() As String
        'Purpose:   Get the host name of the client computer, or its address when the name is unknown
        'Inputs:    none
        'Outputs:   host name, or empty string
        Try
            Dim lsHostName As String = ""
            Try
                ' Reverse lookup of the client host; any failure is ignored and leaves the name
                ' empty so the address is used instead.
                Dim lHostEntry As System.Net.IPHostEntry
                lHostEntry = System.Net.Dns.GetHostEntry(HttpContext.Current.Request.ServerVariables("REMOTE_HOST"))
                lsHostName = lHostEntry.HostName.ToUpper()
            Catch exHost As Exception
            End Try

            Dim lsIPAddress As String = ""
            lsIPAddress = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If Not String.IsNullOrEmpty(lsIPAddress) Then
                ' With a proxy chain "a, b, c" in X-Forwarded-For, the last entry "c" is taken as
                ' the client address.
                Dim lsAddresses As String() = lsIPAddress.Split(","c)
                Dim lsLastAddress As String = lsAddresses(lsAddresses.Length - 1).Trim()
                lsIPAddress = lsLastAddress
            Else
                lsIPAddress = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            End If

            If String.IsNullOrEmpty(lsHostName) Then
                lsHostName = lsIPAddress
            End If

            ' A resolved host name is still dropped when no address can be found at all, so an
            ' empty string means one of the two was missing.
            If String.IsNullOrEmpty(lsHostName) OrElse String.IsNullOrEmpty(lsIPAddress) Then
                Return String.Empty
            End If
            Return lsHostName
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function gf_GetDefaultInvoices(ByVal ProjectType As String, ByVal IsStatement As Boolean) As String
        'Purpose:   Get the default invoice or statement report for a project type
        'Inputs:    ProjectType, IsStatement
        'Outputs:   report setting value
        Dim lsProjectTypes As String()
        Dim lsReport As String = ""

        lsProjectTypes = New String() {"FIXED", "HOURLY", "HOURLY NOT TO EXCEED", "MARKETING", "OVERHEAD", "PERCENTAGE", _
                                       "RECURRING", "RECURRING WITH CAP", "RECURRING + EXPENSE", "COST + PERCENTAGE", _
                                       "COST + FIXED FEE", "MANUAL", "JOINT", "RECURRING + HOURLY"}

        ' The project type's position in the list picks the report key part; "COST + PERCENTAGE"
        ' and "COST + FIXED FEE" both map to COSTPLUS. An index with no Case, including -1 for an
        ' unlisted type, leaves lsReport empty, so the key becomes just "REPORTS_INV" or
        ' "REPORTS_ST".
        Select Case Array.IndexOf(lsProjectTypes, ProjectType.ToUpper())
            Case 0
                lsReport = "FIXED"
            Case 1
                lsReport = "HOURLY"
            Case 2
                lsReport = "HNTE"
            Case 3
                lsReport = "MARKETING"
            Case 4
                lsReport = "OVERHEAD"
            Case 5
                lsReport = "PERCENTAGE"
            Case 6
                lsReport = "RECURRING"
            Case 7
                lsReport = "RNTE"
            Case 9, 10
                lsReport = "COSTPLUS"
            Case 11
                lsReport = "MANUAL"
            Case 12
                lsReport = "JOINT"
            Case 13
                lsReport = "RECURRINGPLUSHOURLY"
        End Select

        If IsStatement Then
            lsReport = lsReport & "ST"
        Else
            lsReport = lsReport & "INV"
        End If

        ' For "Cost + Fixed Fee" as a statement this reads the setting "REPORTS_COSTPLUSST".
        Return gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "REPORTS_" & lsReport, "", False, "", False).ToString()
    End Function

    Public Function gf_CheckPasswordExpiration(ByRef pEmpLastPwdChangeDate As Object, ByRef pResetDays As Integer) As Boolean
        'Purpose:   Check whether the logged in user's password has expired
        'Inputs:    pEmpLastPwdChangeDate --> receives the date of the last password change
        '           pResetDays --> receives the number of days a password stays valid
        'Outputs:   True if the password has expired
        Dim lbStrongPwd As Boolean
        Dim lbResult As Boolean
        Dim loValue As Object
        Dim lsSQL As String

        lbStrongPwd = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_STRONG_PWD", "0", False, "", False)

        ' When strong passwords are off, lbResult keeps its default False, so the password is
        ' never reported as expired and the ByRef outputs are left untouched.
        If lbStrongPwd Then
            pResetDays = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_STRONG_PWD_DAYS", "30", False, "", False)

            If UCase(HttpContext.Current.Session("gs_UserID")) = "SUPERVISOR" Then
                loValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_SP_PWD_CHANGE", "", False, "", False)
                ' SUPERVISOR has no Employee row; its last change date lives in the
                ' GENERAL_SP_PWD_CHANGE setting, which is seeded with today on first use so the
                ' count starts now.
                If loValue = "0" OrElse loValue = "" Then
                    gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_SP_PWD_CHANGE", MakeUSDATE(Today, True), False, "", False)
                    pEmpLastPwdChangeDate = Today
                Else
                    pEmpLastPwdChangeDate = DateTime.Parse(MakeUSDATE(CDate(loValue), False))
                End If
            Else
                loValue = gf_ExecuteQueryScalar("SELECT LastModifiedOn FROM Employee WHERE EmployeeID='" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "'", HttpContext.Current.Session("cnGlobal"))
                ' An employee with no LastModifiedOn gets the current UTC time written, and the
                ' check then counts from today, so a first check never expires.
                If loValue Is DBNull.Value OrElse loValue = "" Then
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                        lsSQL = "UPDATE Employee SET LastModifiedOn='" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "' WHERE EmployeeID = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "'"
                    Else
                        lsSQL = "UPDATE Employee SET LastModifiedOn=#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# WHERE EmployeeID = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "'"
                    End If
                    gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
                    pEmpLastPwdChangeDate = Today
                Else
                    pEmpLastPwdChangeDate = DateTime.Parse(CStr(loValue))
                End If
            End If

            ' The password expires on the day the reset period ends: with 30 reset days and a last
            ' change 30 days ago, last change plus 30 is today, so it returns True; 29 days ago
            ' gives tomorrow and False.
            If Convert.ToDateTime(DateAdd(DateInterval.Day, pResetDays, CDate(pEmpLastPwdChangeDate))).Date <= Today Then
                Return True
            End If
            Return False
        End If

        Return lbResult
    End Function
#End Region

#Region "Audit Functions"
    Public Sub gp_ChangeIDHistoryAddRecord(ByVal pOperation As Integer,
                                           ByVal pTableName As String, ByVal pOriginalID As String, ByVal pNewID As String,
                                           ByVal pLastUpdatedBy As String)
        'Purpose: Adds a record into ChangeIDHistory Table
        'Inputs:  pOperation(Insert, Update, Delete), pTableName, pOriginalID, pNewID, pLastUpdatedBy
        Try
            Dim lSql As String
            lSql = "INSERT INTO ChangeIDHistory (OperationID, BQTableName, OriginalID, NewID, LastUpdatedBy, LastUpdated) " & _
            "Values("
            ' The operation code is written as a bare number; the text values pass through
            ' gf_CleanString before being quoted.
            lSql = lSql & "" & pOperation & ","
            lSql = lSql & "'" & gf_CleanString(pTableName) & "',"
            lSql = lSql & "'" & gf_CleanString(pOriginalID) & "',"
            lSql = lSql & "'" & gf_CleanString(pNewID) & "',"
            lSql = lSql & "'" & gf_CleanString(pLastUpdatedBy) & "',"

            ' LastUpdated is stamped in UTC, quoted for the SQL provider and wrapped in # for
            ' others.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                lSql = lSql & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "');"
            Else
                lSql = lSql & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#);"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lSql)

        Catch ex As Exception
            ' A failed audit insert is only logged, so the calling change goes ahead without its
            ' history row.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

#Region "Company"
    Public Sub gp_SetCompanyInfoSession()
        'Purpose: Company Information kept in session variables for use by calling procs for print purposes
        'Inputs: Nothing
        'Outputs: Nothing
        'Assumption: Only one company per system
        'Effects: Session variables set
        Dim lsSQL As String
        Dim lrReader As IDataReader
        ' gp_cnGlobal(True) runs before the reader is opened on the session connection.
        gp_cnGlobal(True)
        lsSQL = "SELECT CoName, COAddress, COAddress2, COCity, COState, COZip,CoPhone,CoFax FROM Company;"

        lrReader = gf_ExecuteReader(lsSQL, HttpContext.Current.Session("cnGlobal"))
        Try
            ' Only the first Company row is read; with no row, the session values keep whatever
            ' they held before.
            If lrReader.Read() = True Then
                HttpContext.Current.Session("gs_CoName") = lrReader("CoName").ToString.Trim()
                HttpContext.Current.Session("gs_CoAddress") = lrReader("CoAddress").ToString.Trim()
                HttpContext.Current.Session("gs_CoAddress2") = lrReader("CoAddress2").ToString.Trim()
                HttpContext.Current.Session("gs_CoCity") = lrReader("CoCity").ToString.Trim()
                HttpContext.Current.Session("gs_CoState") = lrReader("CoState").ToString.Trim()
                HttpContext.Current.Session("gs_CoZip") = lrReader("CoZip").ToString.Trim()
                HttpContext.Current.Session("gs_CoPhone") = lrReader("CoPhone").ToString.Trim()
                HttpContext.Current.Session("gs_CoFax") = lrReader("CoFax").ToString.Trim()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The reader is closed in Finally, so it is released even when copying a field fails.
            gp_CloseReader(lrReader)
        End Try

    End Sub
#End Region

    Function gf_ExtractNumberFromString(pInputExpr As String, pDecimalChar As String) As String
        'Purpose: Retrieve the numbers from a string that has combination of alpha and/or numeric characters
        'Inputs: String Number System originally wanted to use 1.000,00 but got prablems from countries that use 1,000.00
        'Outputs: Number without alpha/other numeric/punctuation characters
        'Effects: None
        If pInputExpr <> "" Then
            ' The pattern matches every character other than a digit or the decimal character, and
            ' joining the pieces drops them: "$1,234.50" with "." gives "1234.50". A Nothing input
            ' compares equal to "" in VB and also returns "0".
            Return String.Join(Nothing, Regex.Split(pInputExpr, "[^" + pDecimalChar + "\d]"))
        Else
            Return "0"
        End If

    End Function

    Public Sub gp_ColorCoding(ByRef pGrid As DataGrid, ByVal pDecisiveColumnID As Integer, ByVal pFindControlID As String)
        'Purpose:   Color the text of non-billable grid rows
        Dim i As Short
        With pGrid
            For i = 0 To .Items.Count - 1
                ' Only cell text exactly "No" marks a row; each such row must hold a LinkButton
                ' with pFindControlID, or the cast yields Nothing and setting its colour throws.
                If .Items(i).Cells(pDecisiveColumnID).Text = "No" Then
                    CType(.Items(i).FindControl(pFindControlID), LinkButton).ForeColor = gColor_NonBillableGridRowTextColor
                    .Items(i).ForeColor = gColor_NonBillableGridRowTextColor
                End If
            Next i
        End With
    End Sub

    Public Sub gp_ExportToExcel(ByRef pGrid As DataGrid, pdExcludeList() As Integer, PFilename As String)
        'Purpose :export data grid to excel file
        'Input:  DataGrid Object, 
        '        pdExcludeList Exclude columns from export numeric u can set to this array, then exclude
        'Efects: Download excel file of DataGrid
        Dim iCol As Integer
        'Remove Column From Export
        If pdExcludeList.Length > 0 Then
            ' Excluded columns are hidden on the grid itself and stay hidden on the control after
            ' the export.
            For Each iCol In pdExcludeList
                If TypeOf pGrid.Columns(iCol) Is TemplateColumn Then
                    CType(pGrid.Columns(iCol), TemplateColumn).Visible = False
                Else
                    pGrid.Columns(iCol).Visible = False
                End If
            Next
        End If
        With HttpContext.Current.Response
            .Clear()
            .Buffer = True
            ' The grid is sent as rendered HTML under an Excel content type, and the file name
            ' gets today's date appended.
            .AddHeader("content-disposition", "attachment;filename=" & PFilename & "_" & Date.Today & ".xls")
            .Charset = ""
            .ContentType = "application/vnd.ms-excel"
            Using sw As New System.IO.StringWriter()
                Dim hw As New System.Web.UI.HtmlTextWriter(sw)
                pGrid.RenderControl(hw)
                .Output.Write(sw.ToString())
                .Flush()
                ' Response.End stops the page here, so no code after this call in the request
                ' runs.
                .End()
            End Using
        End With
    End Sub

    Public Sub gp_ExportToExcel(ByRef pGrid As GridView, pdExcludeList() As Integer, PFilename As String)
        'Purpose :export grid view to excel file
        'Input:  GridView Object, 
        '        pdExcludeList Exclude columns from export numeric u can set to this array, then exclude
        'Efects: Download excel file of GridView
        Dim iCol As Integer
        'Remove Column From Export
        If pdExcludeList.Length > 0 Then
            ' Same steps as the DataGrid overload, with TemplateField in place of TemplateColumn.
            For Each iCol In pdExcludeList
                If TypeOf pGrid.Columns(iCol) Is TemplateField Then
                    CType(pGrid.Columns(iCol), TemplateField).Visible = False
                Else
                    pGrid.Columns(iCol).Visible = False
                End If
            Next
        End If
        With HttpContext.Current.Response
            .Clear()
            .Buffer = True
            .AddHeader("content-disposition", "attachment;filename=" & PFilename & "_" & Date.Today & ".xls")
            .Charset = ""
            .ContentType = "application/vnd.ms-excel"
            Using sw As New System.IO.StringWriter()
                Dim hw As New System.Web.UI.HtmlTextWriter(sw)
                pGrid.RenderControl(hw)
                .Output.Write(sw.ToString())
                .Flush()
                ' Ends the response like the DataGrid version, so the export must be the last
                ' thing the page does.
                .End()
            End Using
        End With
    End Sub

    Sub GetClassFromProjectActivityExpense(context As HttpContext, pProjectID As String, _
                          pActivity_ExpenseID As String, ByRef PClassID As String, ByRef pClassName As String, pLookinExpense As Boolean)

        Try
            Dim lsClassID As String = String.Empty
            ' A class set on the project wins; the expense or activity class is read only when the
            ' project has none, using pLookinExpense to choose the table.
            lsClassID = gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'", context.Session("cnGlobal"))
            If lsClassID <> String.Empty Then
                PClassID = lsClassID
            Else
                If pLookinExpense Then
                    PClassID = gf_ExecuteQueryScalar("SELECT ClassID FROM Expense WHERE ExpID='" & Replace(pActivity_ExpenseID, "'", "''") & "'", context.Session("cnGlobal"))
                Else
                    PClassID = gf_ExecuteQueryScalar("SELECT ClassID FROM Activity WHERE ActivityID='" & Replace(pActivity_ExpenseID, "'", "''") & "'", context.Session("cnGlobal"))
                End If
            End If
            ' The name is looked up from whichever class ID was found. On any error it is only
            ' logged, and PClassID and pClassName may keep the caller's values; context is passed
            ' in rather than read from HttpContext.Current.
            pClassName = gf_GetClassName(PClassID)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
End Module
