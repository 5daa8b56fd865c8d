Imports System.IO
Imports System.Data.OleDb
Imports BQA.Utility
Imports System.Collections.Specialized
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports System.Security.Cryptography
Imports BQA.Utility.Encryption
Imports System.Math
Imports System.Reflection
Imports System.Globalization

Partial Public Module mdlGProc


    ''' <summary>
    ''' Sets the HasLinkedFiles flag on one record, using -1 for true and 0 for false. It also
    ''' stamps LastUpdated with the current UTC time. The row is picked by comparing pFiedname
    ''' against the linked record ID, and pTablename and pFiedname go into the SQL exactly as
    ''' passed.
    ''' </summary>
    Public Sub gp_UpdateHasLinkedFiles(ByVal pTablename As String, _
                             ByVal pFiedname As String, ByVal pDataType As String, _
                             ByVal pLinkedRecordID As String, Optional ByVal pDeleteLinkedFile As Boolean = False)
        Dim strSQL As String = ""
        Dim strLastupdate As String = ""
        ' Converts the ID once up front. An empty result means the GUID-style comparison cannot be
        ' used, and the quoted-string form below is used instead.
        Dim strLinkedRecordID As String = gf_GetBackendCompatibleGuidString(pLinkedRecordID & "")

        ' The SQL provider takes a quoted date literal. Every other provider value gets the #...#
        ' date form, which is the same choice gf_GetLastUpdatedDateString makes.
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            strLastupdate = "'" & MakeUSDATE(Date.UtcNow, True) & "'"
        Else
            strLastupdate = " #" & MakeUSDATE(Date.UtcNow, True) & "# "
        End If

        If pDeleteLinkedFile = True Then
            ' For GUID keys the converted ID is inserted without any added quotes. Otherwise the
            ' raw ID is wrapped in quotes with apostrophes doubled, so O'Brien becomes 'O''Brien'.
            If pDataType.ToUpper = "GUID" AndAlso strLinkedRecordID <> "" Then
                strSQL = "UPDATE " & pTablename & " SET HasLinkedFiles = 0 , LastUpdated=" & strLastupdate & " WHERE " & _
                                pFiedname & " = " & strLinkedRecordID & ";"
            Else
                strSQL = "UPDATE " & pTablename & " SET HasLinkedFiles = 0 , LastUpdated=" & strLastupdate & " WHERE " & _
                                pFiedname & " = '" & Replace(pLinkedRecordID, "'", "''") & "';"
            End If
        Else
            If pDataType.ToUpper = "GUID" AndAlso strLinkedRecordID <> "" Then
                strSQL = "UPDATE " & pTablename & " SET HasLinkedFiles =-1 , LastUpdated=" & strLastupdate & " WHERE " & _
                                pFiedname & " = " & strLinkedRecordID & ";"
            Else
                strSQL = "UPDATE " & pTablename & " SET HasLinkedFiles =-1 , LastUpdated=" & strLastupdate & " WHERE " & _
                                pFiedname & " = '" & Replace(pLinkedRecordID, "'", "''") & "';"
            End If
        End If
        gf_ExecuteQuery(HttpContext.Current.Session("CnGlobal"), strSQL)
    End Sub

    ''' <summary>
    ''' Builds the SQL literal for a file attachment's linked record ID, and the literal's form
    ''' depends on the entry type and the data provider. pLinkedRecordID must not be Nothing: And
    ''' does not short-circuit, so ToUpper runs for every entry type.
    ''' </summary>
    Public Function gf_GetFileLinkedRecordIDFormat(ByVal pFileEntryType As FileAttachmentEntryType, ByVal pLinkedRecordID As String) As String
        Dim functionReturnValue As String = ""
        Dim strQuotedRecordID As String = Replace(pLinkedRecordID & "", "'", "''")
        ' The unsaved-payment placeholder is matched without regard to case and is returned as a
        ' plain quoted string rather than as a GUID.
        If pFileEntryType = FileAttachmentEntryType.Payment And pLinkedRecordID.ToUpper = "{}UNSAVEDPAYMENTATTACHMENTS{}" Then
            functionReturnValue = "'" & strQuotedRecordID & "'"
        ElseIf pFileEntryType = FileAttachmentEntryType.ExpenseLog OrElse _
         pFileEntryType = FileAttachmentEntryType.TimeEntry OrElse _
         pFileEntryType = FileAttachmentEntryType.VendorBill OrElse _
         pFileEntryType = FileAttachmentEntryType.Purchase_Order OrElse _
         pFileEntryType = FileAttachmentEntryType.Messaging OrElse _
         pFileEntryType = FileAttachmentEntryType.ProjectJournal OrElse _
         pFileEntryType = FileAttachmentEntryType.PTO Then
            ' On JET a valid GUID becomes a {guid {...}} literal in "D" format. For example,
            ' 3f2504e0-4f89-11d3-9a0c-0305e82c3301 gives {guid
            ' {3f2504e0-4f89-11d3-9a0c-0305e82c3301}}. Text that does not parse as a GUID falls
            ' back to a quoted string.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                Dim objGuid As Guid
                If Guid.TryParse(pLinkedRecordID & "", objGuid) Then
                    functionReturnValue = "{guid {" & objGuid.ToString("D") & "}}"
                Else
                    functionReturnValue = "'" & strQuotedRecordID & "'"
                End If
            Else
                ' Other providers get the ID wrapped in braces inside quotes without any parsing,
                ' so the same example gives '{3f2504e0-4f89-11d3-9a0c-0305e82c3301}'.
                functionReturnValue = "'{" & strQuotedRecordID & "}'"
            End If

        Else
            functionReturnValue = "'" & strQuotedRecordID & "'"
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The parsed Date has an unspecified Kind, which ToLocalTime treats as UTC before shifting it
    ''' to server local time. The function returns a String, so the Date is turned back into text by
    ''' implicit conversion.
    ''' </summary>
    Public Function gf_ConvertUTCDateTimeToLocalTime(ByVal objInputUtcDate As Object) As String
        Try
            ' A DBNull input, or any value that fails to parse, yields the current time in local
            ' form rather than an error.
            If IsDBNull(objInputUtcDate) Then
                Return Date.Parse(Date.UtcNow.ToString).ToLocalTime
            Else
                Return Date.Parse(objInputUtcDate.ToString).ToLocalTime
            End If
        Catch ex As Exception
            Return Date.Parse(Date.UtcNow.ToString).ToLocalTime
        End Try
    End Function
    ''' <summary>
    ''' Counts matching Project rows and returns True when there is at least one. The ID is trimmed
    ''' first. Trim runs outside the Try, so a Nothing ID throws to the caller instead of returning
    ''' False.
    ''' </summary>
    Public Function gf_IsProjectExists(ByVal pProjectID As String) As Boolean
        Dim bResult As Boolean = False
        Dim strThisString As String

        strThisString = pProjectID.Trim
        Try
            ' A blank or whitespace-only ID returns False without querying the database.
            If strThisString <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                strSQL = "SELECT COUNT(ProjectID) FROM Project WHERE ProjectID='" & Replace(strThisString, "'", "''") & "';"
                ' The scalar is requested as Double and converted implicitly to Integer for the
                ' comparison below.
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    bResult = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Works like gf_IsProjectExists but against Employee.EmployeeID. Trimming, the empty-ID
    ''' shortcut and logging failures as False all behave the same way.
    ''' </summary>
    Public Function gf_IsEmployeeExists(ByVal pEmployeeID As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim strThisString As String

        strThisString = pEmployeeID.Trim
        Try
            If strThisString <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                strSQL = "SELECT COUNT(EmployeeID) FROM Employee WHERE EmployeeID='" & Replace(strThisString, "'", "''") & "';"
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    functionReturnValue = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return functionReturnValue
    End Function
    Public Function gf_IsVendorExists(ByVal pVendorID As String) As Boolean
        Dim bResult As Boolean = False
        Dim strThisString As String

        strThisString = pVendorID.Trim
        Try
            If strThisString <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                ' Vendors are stored as Employee rows. Only rows with IsSub = -1 count, so a plain
                ' employee with the same ID returns False.
                strSQL = "SELECT COUNT(EmployeeID) FROM Employee WHERE EmployeeID='" & Replace(strThisString, "'", "''") & "' AND IsSub=-1;"
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    bResult = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Works like gf_IsProjectExists but against Client.ClientID.
    ''' </summary>
    Public Function gf_IsClientExists(ByVal pClientID As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim strThisString As String

        strThisString = pClientID.Trim
        Try
            If strThisString <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                strSQL = "SELECT COUNT(ClientID) FROM Client WHERE ClientID='" & Replace(strThisString, "'", "''") & "';"
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    functionReturnValue = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Works like gf_IsProjectExists but against Activity.ActivityID.
    ''' </summary>
    Public Function gf_IsActivityExists(ByVal pActivityID As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim strThisString As String

        strThisString = pActivityID.Trim
        Try
            If strThisString <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                strSQL = "SELECT COUNT(ActivityID) FROM Activity WHERE ActivityID='" & Replace(strThisString, "'", "''") & "';"
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    functionReturnValue = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Works like gf_IsProjectExists but against Expense.ExpID.
    ''' </summary>
    Public Function gf_IsExpenseExists(ByVal pExpenseID As String) As Boolean
        Dim bResult As Boolean = False
        Dim strThisString As String

        strThisString = pExpenseID.Trim
        Try
            If strThisString <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                strSQL = "SELECT COUNT(ExpID) FROM Expense WHERE ExpID='" & Replace(strThisString, "'", "''") & "';"
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    bResult = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Checks whether any row in pTableName has pGuidFieldName equal to the converted GUID. The
    ''' converted value goes into the SQL without any added quotes.
    ''' </summary>
    Public Function gf_IsGuidValueExists(ByVal pTableName As String, ByVal pGuidFieldName As String, pGuidID As String) As Boolean
        Dim strGuidID As String = gf_GetBackendCompatibleGuidString(pGuidID)

        Try
            If strGuidID <> "" Then
                Dim strSQL As String = ""
                Dim intCount As Integer = 0
                strSQL = "SELECT COUNT(*) FROM " & pTableName & " WHERE " & pGuidFieldName & "=" & strGuidID & ";"
                intCount = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")
                If intCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            ' A failed query is logged and treated as not found.
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the current UTC time as a date literal ready to drop into SQL. It is quoted for the
    ''' SQL provider and #-delimited with a trailing space for every other provider.
    ''' </summary>
    Public Function gf_GetLastUpdatedDateString() As String
        Dim strDateString As String = ""
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            strDateString = "'" & MakeUSDATE(Date.UtcNow, True) & "'"
        Else
            strDateString = "#" & MakeUSDATE(Date.UtcNow, True) & "# "
        End If
        Return strDateString
    End Function
    ''' <summary>
    ''' Turns the WEEK_WEEKBEGINDAY setting into a weekday number from "1" for Sunday to "7" for
    ''' Saturday. The match ignores case and surrounding spaces. If the setting is absent, the
    ''' default is the current culture's name for Sunday.
    ''' </summary>
    Public Function gf_GetDefaultWeekBeginDay() As String
        Dim strDayOfWeek As String
        Dim strTemp As String
        Dim strDayOfWeekString As String

        strTemp = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "WEEK_WEEKBEGINDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, "", False) & ""
        ' An empty setting is replaced with SUNDAY. WeekdayName uses current-culture names, so
        ' under a non-English culture this may not match any case, but it still ends at "1"
        ' through Case Else.
        If strTemp.Trim.Length = 0 Then strTemp = "SUNDAY"
        Select Case strTemp.Trim.ToLower
            ' The comparison values come from WeekdayName counted from Sunday, so a stored
            ' "Monday" gives "2" and "saturday" gives "7".
            Case WeekdayName(1, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "1"
            Case WeekdayName(2, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "2"
            Case WeekdayName(3, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "3"
            Case WeekdayName(4, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "4"
            Case WeekdayName(5, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "5"
            Case WeekdayName(6, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "6"
            Case WeekdayName(7, , FirstDayOfWeek.Sunday).ToLower
                strDayOfWeekString = "7"
            ' Any unrecognised day name falls back to Sunday.
            Case Else
                strDayOfWeekString = "1"
        End Select
        strDayOfWeek = strDayOfWeekString

        Return strDayOfWeek
    End Function

    ''' <summary>
    ''' Returns the physical folder used for report exports and creates it when missing. An empty
    ''' string means the folder could not be created or resolved. Files older than two days are
    ''' cleared from an existing folder each time it is requested.
    ''' </summary>
    Public Function gf_GetReportExportsPhysicalFolderPath(Optional ByVal pUseSessionIDAsFolder As Boolean = False) As String
        Dim strReturn As String = ""
        Dim objSavePath As String = ""
        Try
            ' In HOST mode each database gets its own subfolder, DBID, under the configured
            ' exports path. If no path is configured, it falls back to ReportExports under the
            ' application root without the DBID subfolder.
            If HttpContext.Current.Session("Mode") & "" = "HOST" Then
                Dim strExportsPath As String = HttpContext.Current.Session("gs_ReportExportsPath") & ""

                If strExportsPath = "" Then
                    objSavePath = HttpContext.Current.Request.PhysicalApplicationPath &
                                          "ReportExports\"
                ElseIf strExportsPath.EndsWith("\") Then
                    ' With a trailing separator on the configured path, the result ends at DBID
                    ' with no trailing backslash. Later code therefore cannot assume the path ends
                    ' in "\".
                    objSavePath = HttpContext.Current.Session("gs_ReportExportsPath") & HttpContext.Current.Session("DBID")
                Else
                    objSavePath = HttpContext.Current.Session("gs_ReportExportsPath") & "\" & HttpContext.Current.Session("DBID")
                End If

            Else
                objSavePath = HttpContext.Current.Request.PhysicalApplicationPath &
                                      "ReportExports\"
            End If


            ' Adding the session ID keeps each user's exports in a separate folder. A separator is
            ' inserted only when the path does not already end with one.
            If pUseSessionIDAsFolder = True Then
                If objSavePath.EndsWith("\") Then
                    objSavePath = objSavePath & HttpContext.Current.Session.SessionID & "\"
                Else
                    objSavePath = objSavePath & "\" & HttpContext.Current.Session.SessionID
                End If
            End If


            If Directory.Exists(objSavePath) = False Then
                Try
                    ' A newly created folder gets permissions applied and is returned without any
                    ' cleanup. If creation fails, the result is an empty string.
                    Directory.CreateDirectory(objSavePath)
                    gp_ApplyFolderFilePermission(objSavePath)
                    strReturn = objSavePath
                Catch
                    strReturn = ""
                End Try
            Else
                Try
                    Dim objDir As New DirectoryInfo(objSavePath)
                    Dim objFile As FileInfo
                    For Each objFile In objDir.GetFiles("*.*")
                        ' TimeSpan.Days counts whole days only, so a file created 2 days and 23
                        ' hours ago shows Days = 2 and is kept. Deletion starts at three full
                        ' days.
                        If (Now - objFile.CreationTime).Days > 2 Then
                            objFile.Delete()
                        End If
                    Next
                Catch ex As Exception
                    ''middle trap
                End Try

                strReturn = objSavePath
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ''outer trap
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Escapes a value for use in a filter expression. Each listed character is wrapped in square
    ''' brackets, and single quotes are doubled. For example, a*b becomes a[*]b and O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Public Function EscapeFilter(ByVal pRawFilter As String) As String
        Dim anArray As String()
        Dim strRawFilter As String = pRawFilter
        ''NOTE CareFully Review escaping [..] for " and ' with appropriate wildcards ( "['" and "']" )

        anArray = New String() {"~", "(", ")", "#", "\", "/", "=", ">", "<", "+", "-", "*", "%", "&", "|", "^", "'", Chr(34)}

        ' Brackets are not in the list, so the brackets added by earlier passes are never escaped
        ' again. Each character is therefore wrapped exactly once, whatever its order in the
        ' array.
        For Each strItem As String In anArray
            If strItem = Chr(39) Then
                strRawFilter = strRawFilter.Replace(strItem, Chr(39) & strItem)
            Else
                strRawFilter = strRawFilter.Replace(strItem, "[" & strItem & "]")
            End If
        Next
        anArray = Nothing
        Return strRawFilter
    End Function

    ''' <summary>
    ''' Reduces a report path to a file name without folder or extension and strips spaces and the
    ''' listed punctuation. For example, C:\Reports\Sales (2).rpt becomes Sales2.
    ''' </summary>
    Public Function gf_CleanReportFilePathName(ByVal pReportFilePathName As String) As String
        Dim strReport As String
        strReport = ""
        ' Nothing and "" make both checks false and return "". A whitespace-only value still
        ' passes and is reduced to "" once its spaces are removed.
        If String.IsNullOrEmpty(pReportFilePathName) = False Or String.IsNullOrWhiteSpace(pReportFilePathName) = False Then
            ' The name is cut out only when the last dot comes after the last backslash. A path
            ' with no extension, or a dot only in a folder name, is cleaned whole.
            If pReportFilePathName.Contains("\") = True And pReportFilePathName.LastIndexOf(".") > pReportFilePathName.LastIndexOf("\") Then
                strReport = pReportFilePathName.Substring(pReportFilePathName.LastIndexOf("\") + 1, pReportFilePathName.LastIndexOf(".") - pReportFilePathName.LastIndexOf("\") - 1)
            Else
                strReport = pReportFilePathName
            End If
            strReport = Replace(strReport, " ", "")
            strReport = Replace(strReport, "(", "")
            strReport = Replace(strReport, ")", "")
            strReport = Replace(strReport, "-", "")
            strReport = Replace(strReport, ",", "")
            strReport = Replace(strReport, "-", "")
            strReport = Replace(strReport, "&", "")
            strReport = Replace(strReport, "+", "")
            strReport = Replace(strReport, "%", "")
        Else
            strReport = ""
        End If

        Return strReport
    End Function

    ''' <summary>
    ''' Returns the current request's query string after re-parsing it into a NameValueCollection.
    ''' Its ToString produces a URL-encoded key=value&amp;... form. A request with no parameters
    ''' gives an empty string.
    ''' </summary>
    Public Function gf_GetHostQueryString() As String
        Dim strQueryString As String = String.Empty
        If (HttpContext.Current.Request.QueryString IsNot Nothing) AndAlso (HttpContext.Current.Request.QueryString.Count > 0) Then
            Dim p_PreHostNvc As NameValueCollection = System.Web.HttpUtility.ParseQueryString(HttpContext.Current.Request.QueryString.ToString)
            strQueryString = p_PreHostNvc.ToString
        End If
        Return strQueryString
    End Function

    ''' <summary>
    ''' Reads one column of the CustomLabel row for the given table and field. pColumnName goes into
    ''' the SELECT exactly as passed, while the table and field values are quoted with apostrophes
    ''' doubled.
    ''' </summary>
    Public Function gf_GetSingleCustomLabelSetting(ByVal pTableName As String, ByVal pFieldName As String, ByVal pColumnName As String, ByVal pdefValue As String) As String
        Dim strDBValue As String

        Try
            strDBValue = gf_ExecuteQueryScalar("SELECT " & pColumnName & " FROM CustomLabel WHERE cTableName='" & Replace(pTableName, "'", "''") & "' AND cFieldName='" & Replace(pFieldName, "'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
            ' An empty result or any query error returns pdefValue, so a blank value stored in the
            ' database can never be returned as-is.
            If strDBValue = "" Then
                Return pdefValue
            Else
                Return strDBValue
            End If
        Catch ex As Exception
            Return pdefValue
        End Try
    End Function
End Module
