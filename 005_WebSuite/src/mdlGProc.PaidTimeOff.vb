' Turns approved paid-time-off requests into time entries and keeps the PTOTimeEntryMapping table
' that links each request ID to the time entry IDs made for it. gf_SaveAutoTimeRecordPTO picks the
' comp or vacation activity from settings. It then either updates the mapped entry or calls
' saveTimeEntryTODO. saveTimeEntryTODO fills a TimeEntry, inserts it and leaves the new IDs in
' Session("TEID"), and the caller must read that key right after the call to write the mapping
' rows. gp_DeleteTimeRecordPTO undoes this, and IsTimeEntryBilled keeps billed entries from being
' deleted. All of them read the connection and user from the session.
Imports BQAccounting2017Net
Imports BQCoreWebFx2017Net
Imports System.Data.OleDb
Imports System.Web
Imports WebSuite.BQENUMS
Imports WebSuite.BQWS_Template
Imports Jayrock.Json

Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data

Partial Public Module mdlGProc

    ''' <summary>
    ''' Returns "True" (the Boolean RetBool converted to String) on success, otherwise a rule or
    ''' insert message. gf_CheckTimeEntryRules creates and validates TimeEntry, so any non-empty
    ''' message from it stops the save before the object is used.
    ''' </summary>
    Public Function saveTimeEntryTODO(ByVal pTEdate As String, ByVal pEmployeeID As String, ByVal pActivityID As String, ByVal paHours As String, ByVal pProjectID As String, ByVal pDescription As String, ByVal pMemo As String, Optional ByVal callingPage As String = "", Optional ByVal IsComp As Boolean = True) As String
        Dim TimeEntry As BQWS_TimeEntry.TimeEntry = Nothing
        Dim RetVal As String = ""
        RetVal = gf_CheckTimeEntryRules(TimeEntry, pTEdate, pEmployeeID, pActivityID, paHours, pProjectID, pDescription, pMemo, "")
        If RetVal <> "" Then Return RetVal

        ' The PTO caller asks the TimeEntry to evaluate billability only, not the other time entry
        ' rules.
        If callingPage = "PTO" Then
            TimeEntry.EvaluateTEBillableOnly = True
        End If
        If Not TimeEntry.ActivityTable Is Nothing AndAlso TimeEntry.ActivityTable.Rows.Count > 0 Then
            ' The activity's billable flag is the default and may be overridden below by an
            ' employee or project control row.
            TimeEntry.Billable = TimeEntry.ActivityTable.Rows(0)("ActivityBillable")
        End If

        If TimeEntry.ProjectTable Is Nothing Then
            TimeEntry.ProjectTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select * FROM Project WHERE ProjectID='" & SqlTextValue(pProjectID) & "'", True)
        End If

        Dim sSQL As String = ""
        Dim aRetVal As String = ""
        ' Reads ProjectControlOff from the row matching the project; appending "" turns a DBNull
        ' into an empty string, so only a stored "-1" skips the project control lookup.
        Dim sProjectControlOff As String = TimeEntry.ProjectTable.Select("ProjectID='" & SqlTextValue(pProjectID) & "'")(0)("ProjectControlOff") & ""

        'Check this first because when it'll fail it's faster to default to billable.
        If Not (gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 22)) Then
            sSQL = "SELECT Billable FROM EmployeeControl WHERE ControlType=2 AND EmployeeID ='" & SqlTextValue(HttpContext.Current.Session("gs_UserID")) & "' AND ControlID = '" & SqlTextValue(pActivityID) & "';"
            aRetVal = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
        ElseIf sProjectControlOff <> "-1" Then
            sSQL = "SELECT Billable FROM ProjectControl WHERE ControlType=2 AND ProjectID ='" & SqlTextValue(pProjectID) & "' AND ControlID = '" & SqlTextValue(pActivityID) & "';"
            aRetVal = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
        End If

        ' No control row leaves the activity default. Any non-"0" value maps to "-1". For example,
        ' activity billable -1 with ProjectControl returning "0" gives Billable "0".
        If aRetVal <> "" Then
            If aRetVal = "0" Then
                TimeEntry.Billable = "0"
            Else
                TimeEntry.Billable = "-1"
            End If
        End If

        ' The increment is kept in the session in the user's number format; an empty result falls
        ' back to 0.25 before CDec converts it.
        HttpContext.Current.Session("MinTimeIncrement") = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_TIMEINCR", "0.25", False, "", False))
        If HttpContext.Current.Session("MinTimeIncrement") = "" Then
            HttpContext.Current.Session("MinTimeIncrement") = "0.25"
        End If
        TimeEntry.MinimumTimeIncrement = CDec(gf_ConvertUSNumToGlobalDecimal(HttpContext.Current.Session("MinTimeIncrement")))

        Dim bHoursOnly As String = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_B_HOURS_ONLY", 0, False, "", False)
        ' A missing or non-numeric setting is treated as 0, so apply-to-B-hours-only stays False.
        If Not IsNumeric(bHoursOnly) Then
            bHoursOnly = 0
        End If
        If CInt(bHoursOnly) = 0 Then
            TimeEntry.EvaluateApplyToBHoursOnly = False
        Else
            TimeEntry.EvaluateApplyToBHoursOnly = True
        End If
        ' Income and expense accounts come from the project first; the activity fills only the
        ' ones still empty.
        If Not TimeEntry.ProjectTable Is Nothing AndAlso TimeEntry.ProjectTable.Rows.Count > 0 Then
            TimeEntry.TEIncomeAccountID = TimeEntry.ProjectTable.Rows(0)("IncomeAccountID") & ""
            TimeEntry.TEExpenseAccountID = TimeEntry.ProjectTable.Rows(0)("ExpenseAccountID") & ""
        End If
        If Not TimeEntry.ActivityTable Is Nothing AndAlso TimeEntry.ActivityTable.Rows.Count > 0 Then
            If TimeEntry.TEIncomeAccountID = String.Empty Then
                TimeEntry.TEIncomeAccountID = TimeEntry.ActivityTable.Rows(0)("IncomeAccountID") & ""
            End If
            If TimeEntry.TEExpenseAccountID = String.Empty Then
                TimeEntry.TEExpenseAccountID = TimeEntry.ActivityTable.Rows(0)("ExpenseAccountID") & ""
            End If

            TimeEntry.Other1 = TimeEntry.ActivityTable.Rows(0)("Other1") & ""
            TimeEntry.Other2 = TimeEntry.ActivityTable.Rows(0)("Other2") & ""
            TimeEntry.Other3 = TimeEntry.ActivityTable.Rows(0)("Other3") & ""
            TimeEntry.Other4 = TimeEntry.ActivityTable.Rows(0)("Other4") & ""
            TimeEntry.Other5 = TimeEntry.ActivityTable.Rows(0)("Other5") & ""
            TimeEntry.Other6 = TimeEntry.ActivityTable.Rows(0)("Other6") & ""
        End If

        ' The SFS classification wins; gf_GetClassification is consulted only when it returns
        ' empty.
        TimeEntry.TEClassification = gf_CheckSFSClassification(pProjectID, pActivityID, pEmployeeID)
        GetClassFromProjectActivityExpense(HttpContext.Current, pProjectID, pActivityID, TimeEntry.ClassID, TimeEntry.ClassName, False)
        If TimeEntry.TEClassification = "" Then
            TimeEntry.TEClassification = gf_GetClassification(TimeEntry.TEClassification, pProjectID, pEmployeeID)
        End If

        ' The date is wrapped in # delimiters as a date literal; an empty date uses today's date.
        TimeEntry.TEDate = "#" & If(pTEdate = String.Empty, Now.Date, pTEdate) & "#"
        TimeEntry.EmployeeID = pEmployeeID.Trim
        TimeEntry.ActivityID = pActivityID.Trim
        TimeEntry.aHours = paHours.Trim
        TimeEntry.TEHours = paHours.Trim
        TimeEntry.ProjectID = pProjectID.Trim
        'Update description to show that this was from a ToDo
        If pDescription.Contains("ToDo") Then
            TimeEntry.Description = pDescription.Trim
        Else
            TimeEntry.Description = "ToDo : " & pDescription.Trim
        End If

        TimeEntry.ShowMemoOnInvoice = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False)
        TimeEntry.ShowMemoOnJournal = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False)

        TimeEntry.Memo = gf_CleanString(pMemo)

        Dim RetBool As Boolean
        ' InsertTimeEntry may create several rows, and InsertedGUIDArray is stored for the caller,
        ' which splits it on commas.
        RetBool = TimeEntry.InsertTimeEntry("TODO")
        If RetBool = True Then
            HttpContext.Current.Session("TEID") = TimeEntry.InsertedGUIDArray
            Return RetBool
        End If
        Return TimeEntry.ReturnMessage
    End Function


    ''' <summary>
    ''' Counts mapping rows for the request, with the ID wrapped in braces as stored for SQL. If an
    ''' exception is logged, the function reaches its end and returns the default False.
    ''' </summary>
    Public Function gf_AutoTimeRecordPTOExists(ByVal ptoID As String) As Boolean
        Try
            Dim sSQL As String = ""
            Dim RetVal As String = ""
            sSQL = "SELECT COUNT(*) FROM PTOTimeEntryMapping WHERE "
            sSQL += "PTOID ='{" & SqlTextValue(ptoID) & "}';"

            RetVal = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
            If RetVal <> "" AndAlso RetVal <> "0" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' isTEUpdate selects between updating the entry already mapped to PtoID and inserting new
    ''' entries plus mapping rows. It returns "True" on success; otherwise it returns a rule message
    ''' or what the insert reported.
    ''' </summary>
    Public Function gf_SaveAutoTimeRecordPTO(ByVal PtoID As String, ByVal DateRequested As String, ByVal EmployeeID As String, ByVal pHours As String, ByVal isTEUpdate As Boolean, Optional IsComp As Boolean = True) As String
        Dim sActivityID As String = ""
        If IsComp Then
            sActivityID = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "ACTIVITY_COMP", "GEN:COMP", False, "", False)
        Else
            sActivityID = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "ACTIVITY_VAC", "GEN:VAC", False, "", False)
        End If
        Dim sProjectAssoc As String = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_PTO_REQUEST_PROJECT", "", False, "", False)
        Dim Description As String = gf_ExecuteQueryScalar("SELECT ActivityDescription FROM Activity WHERE ActivityID='" & SqlTextValue(sActivityID) & "'", HttpContext.Current.Session("cnGlobal"))
        ' The description names the request type and the EmployeeID passed in, replacing the
        ' activity description read just above.
        If IsComp Then
            Description = "Comp Time - PTO Request Approved by " & EmployeeID
        Else
            Description = "Vacation - PTO Request Approved by " & EmployeeID
        End If
        Dim sTEMemo As String = ""


        Dim sError As String = ""
        Dim sSQL As String = ""
        Dim sTEID As String = ""

        If isTEUpdate Then
            ' Only the first mapped TEID is returned by the scalar query, so the update path
            ' changes one entry.
            sTEID = gf_ExecuteQueryScalar("SELECT PTOTimeEntryMapping.TEID From PTOTimeEntryMapping WHERE PTOID='{" & SqlTextValue(PtoID) & "}';", HttpContext.Current.Session("cnGlobal"))
            Dim TimeEntry As BQWS_TimeEntry.TimeEntry = Nothing
            ' Passing sTEID lets the rules check treat this as an edit of that entry.
            sError = gf_CheckTimeEntryRules(TimeEntry, DateRequested, EmployeeID, sActivityID, pHours, sProjectAssoc, Description, sTEMemo, sTEID)
            If sError <> "" Then Return sError
            TimeEntry.TEID = sTEID
            TimeEntry.GetTimeEntryDetails(sTEID)
            TimeEntry.TEHours = pHours
            TimeEntry.aHours = pHours
            TimeEntry.EvaluateTEBillableOnly = True
            ' On success the mapping row is stamped with the current UTC time and the upper-cased
            ' session user.
            If TimeEntry.UpdateTimeEntry(pHours, True) = True Then
                sSQL = "UPDATE PTOTimeEntryMapping SET LastUpdated='" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "', LastUpdatedBy='" & UCase(SqlTextValue(HttpContext.Current.Session("gs_UserID"))) & "'"
                sSQL += " WHERE PTOID='{" & SqlTextValue(PtoID) & "}';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

                sError = "True"
            End If
        Else
            Dim sMemoRequired As String = gf_ExecuteQueryScalar("SELECT TEMemoRequired FROM PROJECT WHERE ProjectID='" & SqlTextValue(sProjectAssoc) & "';", HttpContext.Current.Session("cnGlobal"))
            ' When the PTO project requires a memo, the description doubles as the memo so the
            ' rules check passes.
            If sMemoRequired <> "" AndAlso CBool(sMemoRequired) Then
                sTEMemo = Description
            End If
            ' Passing "PTO" makes saveTimeEntryTODO evaluate billable only; on success it leaves
            ' the new IDs in Session("TEID").
            sError = saveTimeEntryTODO(DateRequested, EmployeeID, sActivityID, pHours, sProjectAssoc, Description, sTEMemo, "PTO", IsComp)
            Dim RecordTEIDArray() As String = Nothing
            If HttpContext.Current.Session("TEID") IsNot Nothing Then
                ' For example, "id1,id2" yields two elements and two mapping rows; a single ID
                ' becomes a one-element array.
                If HttpContext.Current.Session("TEID").ToString.Contains(",") Then
                    RecordTEIDArray = HttpContext.Current.Session("TEID").ToString.Split(",")
                Else
                    ReDim RecordTEIDArray(0)
                    RecordTEIDArray(0) = HttpContext.Current.Session("TEID")
                End If
            End If
            If sError = "True" Then
                For iIndex As Integer = 0 To (RecordTEIDArray.Length - 1)
                    sSQL = "INSERT INTO PTOTimeEntryMapping(PTOTimeEntryMappingID, PTOID, TEID, CreatedOn, CreatedBy,LastUpdated,LastUpdatedBy)"
                    sTEID = RecordTEIDArray(iIndex)
                    ' The SQL form stores IDs in braces and quotes the dates. The other form
                    ' writes the IDs as given and uses # date delimiters. Created and updated
                    ' fields both get the current UTC time and user.
                    If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                        sSQL += " VALUES ('{" & Guid.NewGuid.ToString & "}','{" & SqlTextValue(PtoID) & "}','{" & SqlTextValue(sTEID) & "}','"
                        sSQL += MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "','" & UCase(SqlTextValue(HttpContext.Current.Session("gs_UserID"))) & "','"
                        sSQL += MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "','" & UCase(SqlTextValue(HttpContext.Current.Session("gs_UserID"))) & "');"
                    Else
                        sSQL += " VALUES ('{" & Guid.NewGuid.ToString & "}','" & SqlTextValue(PtoID) & "','" & SqlTextValue(sTEID) & "',#"
                        sSQL += MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#,'" & UCase(SqlTextValue(HttpContext.Current.Session("gs_UserID"))) & "',#"
                        sSQL += MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#,'" & UCase(SqlTextValue(HttpContext.Current.Session("gs_UserID"))) & "');"
                    End If

                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
                Next
            End If
        End If
        Return sError
    End Function

    Public Sub gp_DeleteTimeRecordPTO(ByVal PtoID As String)
        ' Without security setting 2, only the mapping rows are removed and the time entries
        ' remain.
        If Not gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 2) Then
            gf_ExecuteQueryScalar("DELETE FROM PTOTimeEntryMapping WHERE PTOID ='{" & SqlTextValue(PtoID) & "}';", HttpContext.Current.Session("cnGlobal"))
        Else
            Dim sTEID As String = ""
            Dim dtTimeEntryMapping As DataTable = Nothing
            dtTimeEntryMapping = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT TEID From PTOTimeEntryMapping WHERE PTOID='{" & SqlTextValue(PtoID) & "}';", True)
            For iLoop As Integer = 0 To (dtTimeEntryMapping.Rows.Count - 1)
                sTEID = dtTimeEntryMapping.Rows(iLoop)("TEID").ToString
                ' Billed entries are left in place, yet their mapping rows are still removed by
                ' the final delete.
                If IsTimeEntryBilled(sTEID) Then
                    Continue For
                End If
                Dim TimeEntry As BQWS_TimeEntry.TimeEntry = Nothing

                ' The data provider decides whether the TimeEntry is built for an Access or a SQL
                ' database.
                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    TimeEntry = New BQWS_TimeEntry.TimeEntry(HttpContext.Current.Session("cnGlobal"), BQWS_DataBaseType.MSAccess)
                Else
                    TimeEntry = New BQWS_TimeEntry.TimeEntry(HttpContext.Current.Session("cnGlobal"), BQWS_DataBaseType.SQL)
                End If
                TimeEntry.DeleteTimeEntry(sTEID)

                ' After the entry is deleted, its workflow records are removed and the deletion is
                ' recorded in the ID change history.
                gf_DeleteFromWorkFlow(sTEID, True, Nothing, 8)
                gp_ChangeIDHistoryAddRecord(1, "TimeEntry", sTEID, sTEID, HttpContext.Current.Session("gs_UserID"))
            Next
            gf_ExecuteQueryScalar("DELETE FROM PTOTimeEntryMapping WHERE PTOID ='{" & SqlTextValue(PtoID) & "}';", HttpContext.Current.Session("cnGlobal"))
        End If
    End Sub

    Public Function IsTimeEntryBilled(ByVal TEID As String) As Boolean
        Dim sSQL As String = "SELECT TEBillStatus FROM TimeEntry WHERE TEID ='{" & SqlTextValue(TEID) & "}';"
        Dim sTEBillStatus As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
        ' Only the status "P" counts as billed; an empty result (no such entry) returns False.
        If sTEBillStatus = "P" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the value can sit inside a quoted SQL literal, for example O'Neil
    ''' becomes O''Neil; Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Function SqlTextValue(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Module
