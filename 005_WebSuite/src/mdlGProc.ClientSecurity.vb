' Records which activities, expenses or projects the session user has touched, loads client and
' client-contact rights into session flags, validates three custom text fields, and logs
' exceptions to a daily text file. The routines share session state: gs_UserID and cnGlobal for
' database work, gs_DataProvider for SQL dialect, gb_SecurityOn for rights, and DisplayExceptions
' for whether errors are shown. The catch blocks here pass errors to gp_LogExceptionHandler, which
' appends to the log and may raise a client alert, showing only the text from
' gf_ExtractCustomExceptionMessage when there is one. gp_HandleInheritedCustomValuesAndTypes fills
' the custom boxes from a query row and then runs gf_ValidateCustomFields in edit mode, so bad
' inherited values are cleared without an alert.
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64

Partial Public Module mdlGProc
    ''' <summary>
    ''' Initialised from gs_SecurityPermissionMessageRoot and written as the whole response when
    ''' gf_GetClientSecurity finds the client use right denied.
    ''' </summary>
    Public gs_SecurityPermissionMessage As String = gs_SecurityPermissionMessageRoot
    ''' <summary>
    ''' Keeps one EmployeeControl row per session user, control type and pID: Project maps to type
    ''' 1, Activity to 2, Expense to 3, and any other table name does nothing. The employee is
    ''' always the session user, never a parameter; DoAll only lets a blank pID past the first
    ''' guard.
    ''' </summary>
    Public Sub gp_UpdateEmployeeControlTable(ByVal pID As String, ByVal pTable As String, Optional ByVal pType As String = "", Optional ByVal DoAll As Boolean = False)
        If pID.Trim = "" And DoAll = False Then Exit Sub
        If pTable.Trim = "" Then Exit Sub
        Dim sSQL As String
        Dim lsResult As String
        ' Doubling single quotes lets the ID sit inside a quoted SQL literal, e.g. O'Neil becomes
        ' O''Neil.
        Dim sSafeID As String = pID.Replace("'", "''")
        Try
            ' A DELETE request returns at once without touching the table; every other pType falls
            ' through to the insert logic.
            Select Case pType
                Case "DELETE"
                    Exit Sub
                Case Else
                    'nothing for now
            End Select

            Select Case pTable
                Case "Activity"
                    'Control Type 2
                    sSQL = "SELECT COUNT(*) FROM EmployeeControl WHERE EmployeeID = '" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "' AND ControlType =2 AND ControlID='" & sSafeID & "';"
                    lsResult = gf_ExecuteQueryScalar(sSQL, Current.Session("cnGlobal"))
                    ' The count comes back as text, and an empty result is treated like a zero
                    ' count, so the row is inserted in both cases.
                    If lsResult = "0" Or lsResult = "" Then
                        'insert new record into the EmployeeControl
                        sSQL = "INSERT INTO EmployeeControl(EmployeeControlID, EmployeeID, ControlType, ControlID, LastUpdated)"
                        ' UCase makes the provider match case-insensitive. "SQL" gets a quoted
                        ' braced GUID and an ISO date string; any other provider gets a {guid
                        ' {...}} literal and the numeric date from gf_GetDecimalDate. Both stamp
                        ' UTC time.
                        Select Case UCase(Current.Session("gs_DataProvider"))
                            Case "SQL"
                                sSQL = sSQL & " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "',2,'" & sSafeID & "','" & gf_ConvertDateToISOFormat(System.DateTime.UtcNow) & "');"
                            Case Else
                                sSQL = sSQL & " VALUES ({guid {" & System.Guid.NewGuid.ToString & "}},'" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "',2,'" & sSafeID & "'," & gf_GetDecimalDate(System.DateTime.UtcNow) & ");"
                        End Select
                        gf_ExecuteQuery(Current.Session("cnGlobal"), sSQL)
                    End If
                Case "Expense"
                    'Control Type 3
                    sSQL = "SELECT COUNT(*) FROM EmployeeControl WHERE EmployeeID = '" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "' AND ControlType =3 AND ControlID='" & sSafeID & "';"
                    lsResult = gf_ExecuteQueryScalar(sSQL, Current.Session("cnGlobal"))
                    If lsResult = "0" Or lsResult = "" Then
                        'insert new record into the EmployeeControl
                        sSQL = "INSERT INTO EmployeeControl(EmployeeControlID, EmployeeID, ControlType, ControlID, LastUpdated)"
                        Select Case UCase(Current.Session("gs_DataProvider"))
                            Case "SQL"
                                sSQL = sSQL & " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "',3,'" & sSafeID & "','" & gf_ConvertDateToISOFormat(System.DateTime.UtcNow) & "');"
                            Case Else
                                sSQL = sSQL & " VALUES ({guid {" & System.Guid.NewGuid.ToString & "}},'" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "',3,'" & sSafeID & "'," & gf_GetDecimalDate(System.DateTime.UtcNow) & ");"
                        End Select
                        gf_ExecuteQuery(Current.Session("cnGlobal"), sSQL)
                    End If
                Case "Project"
                    'Control Type 1
                    sSQL = "SELECT COUNT(*) FROM EmployeeControl WHERE EmployeeID = '" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "' AND ControlType =1 AND ControlID='" & sSafeID & "';"
                    lsResult = gf_ExecuteQueryScalar(sSQL, Current.Session("cnGlobal"))
                    If lsResult = "0" Or lsResult = "" Then
                        'insert new record into the EmployeeControl
                        sSQL = "INSERT INTO EmployeeControl(EmployeeControlID, EmployeeID, ControlType, ControlID, LastUpdated)"
                        Select Case UCase(Current.Session("gs_DataProvider"))
                            Case "SQL"
                                sSQL = sSQL & " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "',1,'" & sSafeID & "','" & gf_ConvertDateToISOFormat(System.DateTime.UtcNow) & "');"
                            Case Else
                                sSQL = sSQL & " VALUES ({guid {" & System.Guid.NewGuid.ToString & "}},'" & Current.Session("gs_UserID").ToString.Replace("'", "''") & "',1,'" & sSafeID & "'," & gf_GetDecimalDate(System.DateTime.UtcNow) & ");"
                        End Select
                        gf_ExecuteQuery(Current.Session("cnGlobal"), sSQL)
                    End If
            End Select
        Catch ex As Exception
            ' Errors are logged, not rethrown, so the caller cannot tell whether the insert
            ' happened.
            gp_LogExceptionHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the text after the trigger marker, JavaScript-encoded for Alert.Show, or an empty
    ''' string when the marker is absent. For example, "Error. BRINOMEX Custom Trigger: Budget
    ''' exceeded" yields "Budget exceeded".
    ''' </summary>
    Public Function gf_ExtractCustomExceptionMessage(objEx As Exception) As String
        If objEx IsNot Nothing AndAlso objEx.Message.Contains("BRINOMEX Custom Trigger:") Then
            Dim strEx As String = objEx.Message
            ' The marker match is case-sensitive; Replace strips every copy of the marker left in
            ' the remainder, and Trim removes the spaces around the text.
            strEx = strEx.Substring(strEx.IndexOf("BRINOMEX Custom Trigger:")).Replace("BRINOMEX Custom Trigger:", "").Trim()
            Return System.Web.HttpUtility.JavaScriptStringEncode(strEx)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' On Error Resume Next makes each failing statement be skipped and the next one run, so
    ''' logging never throws back to the caller, e.g. a failed directory creation still lets the
    ''' temp-folder fallback run.
    ''' </summary>
    Public Sub gp_LogExceptionHandler(ByVal ex As System.Exception, Optional ByVal pForceMessageDisplay As Boolean = False, Optional ByVal pLogInfo As String = "")
        On Error Resume Next

        ' If the fixed folder cannot be created, the temp path is used with its trailing backslash
        ' removed so that appending "\WS2017Log_" gives a single separator.
        Dim sDirectoryPath As String = "C:" & "\VelroVioData\" & "AppLog"
        ' The inner-exception loop below walks ex down to Nothing, so the original is kept here
        ' for the alert.
        Dim objSaveEx As Exception = ex
        If IO.Directory.Exists(sDirectoryPath) = False Then IO.Directory.CreateDirectory(sDirectoryPath)

        If IO.Directory.Exists(sDirectoryPath) = False Then
            sDirectoryPath = System.IO.Path.GetTempPath
            If sDirectoryPath.Last = "\" Then
                'Remove the last "\"
                sDirectoryPath = sDirectoryPath.Substring(0, sDirectoryPath.Length - 1)
            End If
        End If

        '---- check length and rename if necessary
        Dim sFileName As String = sDirectoryPath & "\WS2017Log_" & Now.Date.Day & "_" & Now.Date.Month & "_" & Now.Date.Year & ".txt"
        ' The name has no zero padding (day 5, month 3 gives WS2017Log_5_3_<year>.txt). Once that
        ' file passes 2,000,000 bytes it is renamed with a GUID suffix, and this entry starts a
        ' fresh file under the plain name.
        If IO.File.Exists(sFileName) Then
            Dim fi As New System.IO.FileInfo(sFileName)
            If fi.Length > 2000000 Then
                fi.MoveTo(sDirectoryPath & "\WS2017Log_" & Now.Date.Day & "_" & Now.Date.Month & "_" & Now.Date.Year & "_" & System.Guid.NewGuid.ToString & ".txt")
            End If
        End If
        Dim objErr As StringBuilder = New StringBuilder()

        If ex IsNot Nothing Then
            objErr.AppendLine()
            objErr.AppendLine("****** EXCEPTION BEGIN ********")
            ''Loop inner exceptions
            While ex IsNot Nothing
                objErr.AppendLine(ex.Message)
                objErr.AppendLine(ex.StackTrace)
                ex = ex.InnerException
            End While
            objErr.AppendLine()
            ''Get frames to find calling method
            Dim st As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace(True)
            ''Display
            objErr.AppendLine("****** STACK TRACE BEGIN ********")
            objErr.AppendLine()
            ' This trace is captured inside the logger, so it shows the path that called
            ' gp_LogExceptionHandler, not where the exception was thrown.
            objErr.AppendLine(st.ToString())
            objErr.AppendLine()
            objErr.AppendLine("****** STACK TRACE ENDS ********")
            objErr.AppendLine()
            objErr.AppendLine(pLogInfo.ToString())
            objErr.AppendLine("****** EXCEPTION END ********")
        ElseIf pLogInfo.ToString() <> "" Then
            objErr.AppendLine("******* LOG INFO ONLY BEGIN *************")
            objErr.AppendLine(pLogInfo.ToString())
            objErr.AppendLine("******* LOG INFO ONLY END *************")
        End If


        ' Each entry is three newlines, the local timestamp, a newline, the body and a newline; it
        ' is written even when both ex and pLogInfo are empty and the body is blank.
        IO.File.AppendAllText(sFileName, String.Format("{0}{1}{2}{3}{4}{5}{6}", Environment.NewLine, Environment.NewLine, Environment.NewLine, DateTime.Now.ToString(), Environment.NewLine, objErr.ToString, Environment.NewLine))

        ' A missing DisplayExceptions counts as 0; the alert appears when it is nonzero or when
        ' the caller forces display.
        If Current.Session("DisplayExceptions") Is Nothing Then Current.Session("DisplayExceptions") = 0
        If Current.Session("DisplayExceptions") <> 0 OrElse pForceMessageDisplay = True Then
            If ex Is Nothing Then ex = objSaveEx
            Dim sCustomMessage As String = gf_ExtractCustomExceptionMessage(ex)
            ' A custom trigger message is shown on its own, without technical detail, and ends the
            ' routine.
            If sCustomMessage <> "" Then
                Alert.Show(sCustomMessage, "alert", False, "MID", "Information")
                Return
            End If
            Dim strException As String
            strException = ex.Message.ToString & vbCrLf & ex.TargetSite.ToString & vbCrLf
            Dim sArrStr As String = ex.StackTrace.ToString
            Dim sarr() As String = sArrStr.Split("\")
            strException = strException + sarr(sarr.Length - 1)
            strException = System.Web.HttpUtility.JavaScriptStringEncode(strException)
            Alert.Show(strException, "alert", False, "MID", "Information")
        End If
    End Sub


    ' Sets every client and client-contact right that gf_GetClientSecurity reads to one value.
    Private Sub gp_SetClientRights(ByVal pAllowed As Boolean)
        Current.Session("AllowToUse_Client") = pAllowed
        Current.Session("AllowUpdate_Client") = pAllowed
        Current.Session("AllowDelete_Client") = pAllowed
        Current.Session("AllowAddNew_Client") = pAllowed
        Current.Session("AllowGroupToUse_Client") = pAllowed
        Current.Session("AllowGroupUpdate_Client") = pAllowed
        Current.Session("AllowGroupDelete_Client") = pAllowed
        Current.Session("AllowAccessToAccTab_Client") = pAllowed
        Current.Session("AllowAutoAddProject") = pAllowed
        Current.Session("AllowClientHistory") = pAllowed
        Current.Session("giClient_SkipEmployeeControl") = pAllowed
        Current.Session("showCostOnAccountTabclient") = pAllowed
        Current.Session("AllowToUse_ClientCon") = pAllowed
        Current.Session("AllowUpdate_ClientCon") = pAllowed
        Current.Session("AllowDelete_ClientCon") = pAllowed
        Current.Session("AllowAddNew_ClientCon") = pAllowed
        Current.Session("AllowAcsessClientNotes") = pAllowed
    End Sub

    ''' <summary>
    ''' Starts with every right True, and only when security is on and the user is not SUPERVISOR
    ''' reads the pipe-separated flags from gf_GetSecuritySettings(6, ...) and turns each right off
    ''' whose flag is 0.
    ''' </summary>
    Public Sub gf_GetClientSecurity(ByVal UID As String, ByVal objPage As System.Web.UI.Page)
        Dim i As Short, sSecurity As String, ii As Short
        ' Nineteen slots, 0 to 18; slots 7 and 18 are never read in this routine.
        Dim gbytSecurity(18) As Byte
        Try
            gp_SetClientRights(True)

            'initialize security to 1
            For i = 0 To 18
                ' The string "1" converts to the byte 1, so a slot never overwritten below stays
                ' allowed.
                gbytSecurity(i) = "1"
            Next i
            '
            '    -- If supervisor, then don't bother to check - full permissions

            If (Current.Session("gb_SecurityOn") = True) And (Current.Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR") Then
                sSecurity = gf_GetSecuritySettings(6, UID, Current.Session("cnGlobal"), True, False)
                ' Empty fields become 1 (allowed). One pass only fills every other gap in a run,
                ' so it is repeated: "1|||0" becomes "1|1||0" and then "1|1|1|0".
                sSecurity = sSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                If Left(sSecurity, 1) = "|" Then
                    ' Drops both the first and last character, e.g. "|1|0|" becomes "1|0".
                    sSecurity = Mid(sSecurity, 2, sSecurity.Length - 2)
                End If

                ' Reads every second character, so each flag must be one character: "1|0|1" sets
                ' slots 0, 1 and 2 to 1, 0 and 1, while a two-character field shifts every later
                ' flag. Each slot is reset to 1 before the overwrite, so a non-digit that fails
                ' byte conversion leaves it allowed, and flags past slot 18 are swallowed by the
                ' empty Catch.
                For i = 0 To Len(Trim(sSecurity)) - 1 Step 2
                    Try
                        gbytSecurity(ii) = "1"
                    Catch
                    End Try
                    Try
                        gbytSecurity(ii) = sSecurity.Substring(i, 1)
                    Catch
                    End Try
                    ii = ii + 1
                Next i
                ' format of sSecurity string returned: "bytSecurity(0)|bytSecurity(1)|..."
                ' AllowToUse
                If gbytSecurity(0) = 0 Then Current.Session("AllowToUse_Client") = False

                ' Response.End raises ThreadAbortException, which the Catch below also receives,
                ' so a denied user ends with every right False and a log entry.
                If Current.Session("AllowToUse_Client") = False Then
                    objPage.MaintainScrollPositionOnPostBack = False

                    Current.Response.Write(gs_SecurityPermissionMessage)
                    Current.Response.End()
                End If
                'AllowUpdate
                If gbytSecurity(1) = 0 Then Current.Session("AllowUpdate_Client") = False

                'AllowDelete
                If gbytSecurity(2) = 0 Then Current.Session("AllowDelete_Client") = False

                'AllowAddNew
                If gbytSecurity(3) = 0 Then Current.Session("AllowAddNew_Client") = False

                'AllowGroupToUse
                If gbytSecurity(4) = 0 Then Current.Session("AllowGroupToUse_Client") = False


                'AllowGroupUpdate
                If gbytSecurity(5) = 0 Then Current.Session("AllowGroupUpdate_Client") = False

                'AllowGroupDelete
                If gbytSecurity(6) = 0 Then Current.Session("AllowGroupDelete_Client") = False

                ' Slots 12 to 17 hold the extra client rights; slot 15 is handled separately
                ' below.
                If gbytSecurity(12) = 0 Then Current.Session("AllowAccessToAccTab_Client") = False
                If gbytSecurity(13) = 0 Then Current.Session("AllowAutoAddProject") = False
                If gbytSecurity(14) = 0 Then Current.Session("AllowClientHistory") = False
                If gbytSecurity(16) = 0 Then Current.Session("showCostOnAccountTabclient") = False
                If gbytSecurity(17) = 0 Then Current.Session("AllowAcsessClientNotes") = False

                ' BAS and LITE always skip employee control; other flavors take slot 15 through
                ' CBool, so 0 gives False and any other digit True.
                If Current.Session("gs_ProdFlavor") = "BAS" OrElse Current.Session("gs_ProdFlavor") = "LITE" Then
                    Current.Session("giClient_SkipEmployeeControl") = True
                Else
                    Current.Session("giClient_SkipEmployeeControl") = CBool(gbytSecurity(15))
                End If

                ' Slots 8 to 11 hold the client-contact rights.
                If gbytSecurity(8) = 0 Then Current.Session("AllowToUse_ClientCon") = False
                'AllowUpdate
                If gbytSecurity(9) = 0 Then Current.Session("AllowUpdate_ClientCon") = False
                'AllowDelete
                If gbytSecurity(10) = 0 Then Current.Session("AllowDelete_ClientCon") = False
                'AllowAddNew
                If gbytSecurity(11) = 0 Then Current.Session("AllowAddNew_ClientCon") = False
            End If

        Catch ex As Exception
            ' Any failure while reading or applying the flags denies every client and contact
            ' right.
            gp_SetClientRights(False)
            gp_LogExceptionHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Checks each non-empty box against its type (NUMERIC, DATE or CURRENCY, case-insensitive;
    ''' other types pass unchecked). In edit mode an invalid box is cleared silently and checking
    ''' continues; otherwise the first invalid box gets an alert, is cleared and focused, and False
    ''' is returned. If an exception is logged, the function ends without a Return and so yields
    ''' False, the Boolean default.
    ''' </summary>
    Public Function gf_ValidateCustomFields(ByVal txtOther1 As System.Web.UI.WebControls.TextBox, ByVal txtOther2 As System.Web.UI.WebControls.TextBox, ByVal txtOther3 As System.Web.UI.WebControls.TextBox, ByVal othertype1 As String, ByVal othertype2 As String, ByVal othertype3 As String, ByVal PageName As System.Web.UI.Page, Optional ByVal pCheckOnEdit As Boolean = False) As Boolean
        '-- This routine validates custom fields for a particular Table.
        'txtOther1.text 'earlier department. uses the sameValue for all modules controls
        'txtOther2.text 'earlier Other2
        'txtOther3.text 'earlier Other3

        'othertype1    'Field Type for txtOther1
        'othertype2    'Field Type for txtOther2
        'othertype3    'Field Type for txtOther3
        Dim valTypes(2) As String, valControls(2) As System.Web.UI.WebControls.TextBox
        Dim ai As Short

        valControls(0) = txtOther1
        valControls(1) = txtOther2
        valControls(2) = txtOther3
        valTypes(0) = othertype1
        valTypes(1) = othertype2
        valTypes(2) = othertype3
        Try
            For ai = 0 To valControls.Length - 1
                If valControls(ai).Text <> "" Then
                    Select Case valTypes(ai).ToUpper()
                        Case "NUMERIC"
                            If IsNumeric(valControls(ai).Text.Trim()) = False Then
                                If pCheckOnEdit Then
                                    valControls(ai).Text = ""
                                Else
                                    ' With the same type and key "Alert Message", ClientScript
                                    ' registers the block only once per page, so a second alert in
                                    ' the same request is ignored.
                                    PageName.Page.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert(" & "'Custom Fields'" & "," & "'Please enter a valid Numeric Value.'" & "); </script>")
                                    valControls(ai).Text = ""
                                    valControls(ai).Focus()
                                    Return False
                                End If
                            End If
                        Case "DATE"
                            If Not IsDate(valControls(ai).Text.Trim()) Then
                                If pCheckOnEdit Then
                                    valControls(ai).Text = ""
                                Else
                                    PageName.Page.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert(" & "'Custom Fields'" & "," & "'Please enter a valid Date.'" & "); </script>")
                                    valControls(ai).Text = ""
                                    valControls(ai).Focus()
                                    Return False
                                End If
                            End If
                        Case "CURRENCY"
                            Try
                                ' Double.Parse with NumberStyles.Currency accepts the current
                                ' culture's symbol and group separators, e.g. "$1,234.5" under
                                ' en-US gives 1234.5; text it rejects lands in the Catch below.
                                valControls(ai).Text = Convert.ToString(Double.Parse(valControls(ai).Text.Trim(), System.Globalization.NumberStyles.Currency))
                                valControls(ai).Text = Format(valControls(ai).Text.Trim(), "Currency")
                            Catch ex As Exception
                                If pCheckOnEdit Then
                                    valControls(ai).Text = ""
                                Else
                                    PageName.Page.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert(" & "'Custom Fields'" & "," & "'Please enter a valid Currency Value.'" & "); </script>")
                                    valControls(ai).Text = ""
                                    valControls(ai).Focus()
                                    Return False
                                End If
                            End Try
                    End Select
                End If
            Next ai
            ' Reached when every box is empty, of an unchecked type or valid, or when edit mode
            ' cleared the invalid ones.
            Return True
        Catch exp As Exception
            gp_LogExceptionHandler(exp)
        End Try
    End Function

    ''' <summary>
    ''' Gives the three custom fields the values that the picked item (activity, expense ...) holds
    ''' in Other1 to Other3 of pSQL's row, where it holds one, and clears those not valid for the
    ''' field's type. pSource names the item in the log.
    ''' </summary>
    Public Sub gp_HandleInheritedCustomValuesAndTypes(ByVal pSQL As String, ByVal txtOther1 As System.Web.UI.WebControls.TextBox, ByVal othertype1 As String,
                                                      ByVal txtOther2 As System.Web.UI.WebControls.TextBox, ByVal othertype2 As String,
                                                      ByVal txtOther3 As System.Web.UI.WebControls.TextBox, ByVal othertype3 As String, ByVal pSource As String)
        Try
            ' Columns are read by position from the first row only, so pSQL must select Other1,
            ' Other2 and Other3 in that order.
            Dim dt As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), pSQL, True)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
            Dim boxes() As System.Web.UI.WebControls.TextBox = {txtOther1, txtOther2, txtOther3}
            For i As Integer = 0 To 2
                ' Concatenating "" turns DBNull into an empty string, so a null column leaves the
                ' box's current text in place.
                If dt.Rows(0)(i) & "" <> "" Then boxes(i).Text = dt.Rows(0)(i) & ""
            Next
            ' Edit mode clears inherited values that do not fit the field type without an alert;
            ' appending "" turns a Nothing type into "" so ToUpper cannot fail.
            gf_ValidateCustomFields(txtOther1, txtOther2, txtOther3, othertype1 & "", othertype2 & "", othertype3 & "", CType(HttpContext.Current.Handler, System.Web.UI.Page), True)
        Catch ex As Exception
            ' pSource is passed as the log info so the entry names which item's values were being
            ' inherited.
            gp_LogExceptionHandler(ex, False, pSource)
        End Try
    End Sub

End Module
