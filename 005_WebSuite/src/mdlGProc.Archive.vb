' Helpers that read the current web session for the connection ("cnGlobal"), the user ID and the
' data provider, so they only work inside a request whose session is filled in. They build a
' sync-app URL, give today's date in a configured time zone, and sum retainer amounts. They also
' walk phase parents, map email types to settings keys, and move ProjectControl and WorkFlow rows
' between the live and archive tables. The rest read and write per-user registry values and build
' label text with attachment and note counts. SQL is built as strings with single quotes doubled,
' and where the "SQL" provider and the other provider need different syntax, each statement is
' built in two forms.
Imports BQTimeLock2017Netx64
Imports System.Linq
Imports System.Web
Imports System.Data.OleDb
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.Configuration
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Security.AccessControl
Imports Microsoft.Exchange.WebServices.Data

Partial Public Module mdlGProc
    ''' <summary>
    ''' Returns an empty string unless the session's "Mode" is "HOST". Otherwise it joins the
    ''' request's scheme and authority, the application's virtual path and "/QBOnlineSyncApp/"; for
    ''' an application under "/Suite" the result ends in "/Suite/QBOnlineSyncApp/".
    ''' </summary>
    Function gf_GetQBOnlineAppURL() As String
        Dim strURL As String = String.Empty

        If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
            Dim appURL As String
            Dim req As HttpRequest = HttpContext.Current.Request
            Dim virtualPath As String = HttpRuntime.AppDomainAppVirtualPath
            ' The slash is added only when the virtual path is empty or whitespace, so that the
            ' scheme and authority are still followed by a separator.
            If String.IsNullOrWhiteSpace(virtualPath) Then virtualPath += "/"
            appURL = String.Format("{0}://{1}{2}", req.Url.Scheme, req.Url.Authority, virtualPath)

            strURL = appURL & "/QBOnlineSyncApp/"

        End If

        Return strURL
    End Function

    ''' <summary>
    ''' When a time zone setting is found, the strDate argument is not used at all: the result is
    ''' today's date (DateTime.Now) converted from the server's local zone into that zone, as a
    ''' short date in the current culture. strDate comes back unchanged only when the setting is
    ''' empty or the lookup or conversion throws.
    ''' </summary>
    Public Function gf_ConvertDateToClientTimeZone(ByVal strDate As String) As String
        Try
            ' The setting is read for the upper-cased session user ID, with "Pacific Standard
            ' Time" passed as the default. An ID that FindSystemTimeZoneById does not know raises
            ' TimeZoneNotFoundException, which ends in the catch block.
            Dim strServerTimeZone As String = gf_GetSettings(System.Web.HttpContext.Current.Session("cnGlobal"), "CLIENT_SERVER_TIMEZONE", "Pacific Standard Time", True, System.Web.HttpContext.Current.Session("gs_UserID").ToUpper)
            If strServerTimeZone <> "" Then 'If we have proper settings and If Server time zone is set then convert date to Client time zone
                Dim serverTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(strServerTimeZone)
                Dim strConvertedDate As String = TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, serverTimeZone).ToShortDateString()
                Return strConvertedDate
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
        Return strDate 'No TimeZone found or error, sending same date
    End Function

    ''' <summary>
    ''' Sums TransactionPayAmtApplied over rows with TransactionInvNum '0'. The GROUP BY and HAVING
    ''' keep only the group for the given project, so the query yields one value or no row at all.
    ''' </summary>
    Public Function gf_GetProjectRetainerPaid(ByVal pProjectID As String) As Decimal
        Dim strSQL As String
        Dim strTmp As String

        strSQL = "SELECT  Sum(TransactionPayAmtApplied) AS RetPaid "
        strSQL = strSQL & " From TransactionTable "
        strSQL = strSQL & " WHERE TransactionTable.TransactionInvNum = '0' GROUP BY TransactionTable.ProjectID"
        strSQL = strSQL & " HAVING (((TransactionTable.ProjectID)= '" & Replace(pProjectID, "'", "''") & "'));"

        strTmp = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
        ' An empty scalar result becomes "0" because CDec of an empty string would throw
        ' InvalidCastException.
        If strTmp = "" Then strTmp = "0"

        Return CDec(strTmp)

    End Function 'gf_GetProjectRetainerPaid

    Public Function gf_GetPPRetainerApplied(ByVal pProjectID As String) As Decimal
        ' Returns the value of all retainer applied to Ret Parent 
        ' To non phase child project.
        Dim strSQL As String
        Dim strTmp As String

        ' Unlike the PRA total below, this one sums PPRA over every row whose RootProjectID, not
        ' ProjectID, equals the given project.
        strSQL = "SELECT Sum(TransactionTable.PPRA) "
        strSQL = strSQL & "AS RetAmtApplied From TransactionTable "
        strSQL = strSQL & "WHERE "
        strSQL = strSQL & " (((TransactionTable.RootProjectID)= '" & Replace(pProjectID, "'", "''") & "'));"

        strTmp = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

        If strTmp = "" Then strTmp = "0"

        Return CDec(strTmp)

    End Function 'gf_GetPPRetainerApplied

    ''' <summary>
    ''' Climbs the parent chain while each project is a phase (ProjectIsPhase = -1) and returns the
    ''' first project that is not a phase. Example: phase P3 has parent P2, also a phase, whose
    ''' parent P1 is not a phase; P3 leads to P2 and then to P1, whose query finds no phase row, so
    ''' "P1" is returned. A project that is its own parent yields "". An empty projectID skips every
    ''' Return, so the function gives Nothing.
    ''' </summary>
    Function gf_GetGrandParentOfProject(ByVal projectID As String) As String

        If projectID <> "" Then

            Dim intParentGrandParentID As String
            intParentGrandParentID = gf_ExecuteQueryScalar("SELECT ParentProjectID FROM Project WHERE ProjectID ='" & Replace(projectID, "'", "''") & "' AND ProjectIsPhase=-1", System.Web.HttpContext.Current.Session("cnGlobal"))

            If intParentGrandParentID <> "" Then
                If intParentGrandParentID = projectID Then
                    projectID = ""
                    Return projectID
                Else
                    Return gf_GetGrandParentOfProject(intParentGrandParentID)
                End If

            Else
                Return projectID
            End If


        End If
    End Function

    Public Function gf_GetProjectRetainerApplied(ByVal pProjectID As String) As Decimal
        ' Returns the value of all retainer applied to this project.
        Dim strSQL As String
        Dim strTmp As String

        ' Sums PRA keyed on ProjectID itself, whereas gf_GetPPRetainerApplied keys on
        ' RootProjectID.
        strSQL = "SELECT Sum(TransactionTable.PRA) "
        strSQL = strSQL & "AS RetAmtApplied From TransactionTable "
        strSQL = strSQL & "WHERE "
        strSQL = strSQL & " (((TransactionTable.ProjectID)= '" & Replace(pProjectID, "'", "''") & "'));"

        strTmp = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

        If strTmp = "" Then strTmp = "0"

        Return CDec(strTmp)

    End Function 'gf_GetProjectRetainerApplied

    ''' <summary>
    ''' Maps an email type and field to the settings key name. Pairs with no case, such as
    ''' JointINVPDFFileName for statements or PDFFileName for payment receipts, drop through to the
    ''' final Return "".
    ''' </summary>
    Public Function gf_GetDefaultEmailSettingsKey(ByVal emailType As EmailSettingType, ByVal emailfield As EmailSettingFields) As String

        Select Case emailType
            Case EmailSettingType.Invoices
                Select Case emailfield
                    Case EmailSettingFields.Subject
                        Return "EMAIL_SUBJECT_INV"
                    Case EmailSettingFields.PDFFileName
                        Return "EMAIL_ATTACHMENT_INV"
                    Case EmailSettingFields.JointINVPDFFileName
                        Return "EMAIL_ATTACHMENT_JINV"
                    Case EmailSettingFields.Message
                        Return "EMAIL_MESSAGE"
                End Select

            Case EmailSettingType.Statements
                Select Case emailfield
                    Case EmailSettingFields.Subject
                        Return "EMAIL_SUBJECT_STMTS"
                    Case EmailSettingFields.PDFFileName
                        Return "EMAIL_ATTACHMENT_STMTS"
                    Case EmailSettingFields.Message
                        Return "EMAIL_MESSAGESTATEMENTS"
                End Select

            Case EmailSettingType.ReportsGeneral
                Select Case emailfield
                    Case EmailSettingFields.Subject
                        Return "EMAIL_SUBJECT_REPORTS"
                    Case EmailSettingFields.PDFFileName
                        Return "EMAIL_ATTACHMENT_REPORTS"
                    Case EmailSettingFields.Message
                        Return "EMAIL_MESSAGEREPORTS"
                End Select

            Case EmailSettingType.ReportsPO
                Select Case emailfield
                    Case EmailSettingFields.Subject
                        Return "EMAIL_SUBJECT_REPORTS_PO"
                    Case EmailSettingFields.PDFFileName
                        Return "EMAIL_ATTACHMENT_REPORTS_PO"
                    Case EmailSettingFields.Message
                        Return "EMAIL_MESSAGEREPORTS_PO"
                End Select

            Case EmailSettingType.PaymentReceipt
                Select Case emailfield
                    Case EmailSettingFields.Subject
                        Return "EMAIL_SUBJECT_PAYMENTRECEIPT"
                    Case EmailSettingFields.Message
                        Return "EMAIL_MESSAGE_PAYMENTRECEIPT"
                End Select
        End Select

        Return ""

    End Function

    ''' <summary>
    ''' The key from gf_GetDefaultEmailSettingsKey goes straight to gf_GetSettings, so an unmapped
    ''' pair is passed on as an empty key.
    ''' </summary>
    Public Function gf_GetDefaultEmailSettings(ByVal emailType As EmailSettingType, ByVal emailfield As EmailSettingFields) As String
        Dim strkey As String = gf_GetDefaultEmailSettingsKey(emailType, emailfield)
        Return gf_GetSettings(System.Web.HttpContext.Current.Session("cnGlobal"), strkey)
    End Function

    ''' <summary>
    ''' This function deletes basically moves data projectcontrol & workflow table to resp. archive tables
    ''' </summary>
    ''' <param name="pIsArchive">True If archive is true false is getting back from archived projects</param>
    ''' <param name="pArrayList">Arraylist of projectIDs which are Archived or Unarchived</param>
    ''' <remarks></remarks>
    Public Sub gp_ArchiveProjectData(ByVal pIsArchive As Boolean, ByVal pArrayList As ArrayList)
        Dim strSQL As String
        Dim parrayListProjectCondition As String
        ' Each statement runs on its own with no shared transaction, so a failure leaves the
        ' later steps undone; the error is logged and passed on to the caller.
        Try
            ' A Nothing list leaves both tables untouched.
            If pArrayList Is Nothing Then Exit Sub

            parrayListProjectCondition = ""
            ' Builds an OR chain with quotes doubled; the list {"A", "O'B"} gives "ProjectID='A'
            ' OR ProjectID='O''B'". This condition is used only by the WorkFlow statements.
            For intArrayLoop = 0 To pArrayList.Count - 1
                If parrayListProjectCondition = "" Then
                    parrayListProjectCondition = "ProjectID='" & Replace(CStr(pArrayList(intArrayLoop)), "'", "''") & "'"
                Else
                    parrayListProjectCondition += " OR " & "ProjectID='" & Replace(CStr(pArrayList(intArrayLoop)), "'", "''") & "'"
                End If
            Next

            If pIsArchive Then
                'Insert entry from projectcontrol table to projectcontrolarchive  based on the selected project  

                strSQL = "Insert INTO ProjectControlArchive SELECT ProjectControl.*  FROM ProjectControl INNER JOIN Project ON ProjectControl.ProjectID=Project.ProjectID  WHERE ProjectStatus<>'Active'  AND ProjectStatus<>'Main'"
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

                'Insert entry from workflow table to WorkflowArchive based on Active, InActive Projects
                strSQL = "Insert INTO WorkFlowArchive SELECT WorkFlow.*  " _
                & "FROM WorkFlow  " _
                & "INNER JOIN " _
                & " (SELECT TEID From TimeEntry WHERE " & parrayListProjectCondition & "  UNION ALL SELECT ELID FROM ExpenseLog WHERE " & parrayListProjectCondition & ")  TE  "
                ' The SQL provider turns the ID into NVARCHAR text to compare it with
                ' LinkedRecordID. The other provider instead compares the ID with LinkedRecordID
                ' wrapped in braces.
                If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL = strSQL + " ON CONVERT(NVARCHAR(95),TE.TEID)=WorkFlow.LinkedRecordID "
                Else
                    strSQL = strSQL + " ON TE.TEID=('{' + WorkFlow.LinkedRecordID + '}') "
                End If

                strSQL = strSQL + " WHERE EntryType=7  OR EntryType=8"
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

                ' Removes every live ProjectControl row whose ProjectControlID now exists in the
                ' archive, so this must run after the copy, or rows would be lost instead of
                ' moved. The SQL provider needs "DELETE P FROM"; the other provider needs "DELETE
                ' P.* FROM".
                If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL = "DELETE P FROM     ProjectControl P " _
                             & "INNER JOIN ProjectControlArchive PA " _
                             & "ON PA.ProjectControlID=P.ProjectControlID  "

                Else
                    strSQL = "DELETE P.* FROM     ProjectControl P " _
                             & "INNER JOIN ProjectControlArchive PA " _
                             & "ON PA.ProjectControlID=P.ProjectControlID  "

                End If

                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

                ' Same delete-after-copy step for WorkFlow, matched on WorkFlowId.
                If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL = "DELETE P FROM     WorkFlow P  " _
                             & "INNER JOIN WorkFlowArchive PA " _
                             & "ON PA.WorkFlowId=P.WorkFlowId  "

                Else

                    strSQL = "DELETE P.* FROM     WorkFlow P  " _
                             & "INNER JOIN WorkFlowArchive PA " _
                             & "ON PA.WorkFlowId=P.WorkFlowId  "

                End If

                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)


            Else
                ''InsertProjectControl from ProjectControlArchive  basedon the selected project  
                strSQL = "Insert INTO ProjectControl SELECT ProjectControlArchive.*  " _
                & "FROM ProjectControlArchive " _
                & "INNER JOIN Project ON ProjectControlArchive.ProjectID=Project.ProjectID  " _
                & "WHERE ProjectStatus='Active'  OR ProjectStatus='Main'  "

                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
                'InsertWorkFlow from WorkFlowArchive based on Active, InActive Projects
                strSQL = "Insert INTO WorkFlow SELECT WorkFlowArchive.*  " _
                & "FROM WorkFlowArchive  " _
                & "INNER JOIN " _
                & " (SELECT TEID From TimeEntry WHERE " & parrayListProjectCondition & "  UNION ALL SELECT ELID FROM ExpenseLog WHERE " & parrayListProjectCondition & ")  TE "
                If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL = strSQL + " ON CONVERT(NVARCHAR(95),TE.TEID)=WorkFlowArchive.LinkedRecordID "
                Else
                    strSQL = strSQL + " ON TE.TEID=('{' + WorkFlowArchive.LinkedRecordID + '}') "
                End If

                strSQL = strSQL + " WHERE EntryType=7  OR EntryType=8"

                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

                ' Deletes the archive copy (PA) of each ProjectControl row that is live again, so
                ' a row is never kept in both tables after a restore.
                If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL = "DELETE PA FROM     ProjectControl P " _
                             & "INNER JOIN ProjectControlArchive PA " _
                             & "ON PA.ProjectControlID=P.ProjectControlID  "
                Else
                    strSQL = "DELETE PA.* FROM     ProjectControl P " _
                             & "INNER JOIN ProjectControlArchive PA " _
                             & "ON PA.ProjectControlID=P.ProjectControlID  "
                End If
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

                If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL = "DELETE PA FROM     WorkFlow P " _
                             & "INNER JOIN WorkFlowArchive PA " _
                             & "ON PA.WorkFlowId=P.WorkFlowId  "
                Else
                    strSQL = "DELETE PA.* FROM     WorkFlow P " _
                             & "INNER JOIN WorkFlowArchive PA " _
                             & "ON PA.WorkFlowId=P.WorkFlowId  "
                End If
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
            End If
        Catch ex As Exception
            ' The error is logged here and still reaches the caller through Throw.
            gp_LogExceptionHandler(ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Does the same move for every project not 'Active' or 'Main', with no project list: rows are
    ''' copied into the archive first, then the live rows that have archive copies are deleted. Each
    ''' of the two Try blocks has an empty catch, so a ProjectControl failure does not stop the
    ''' WorkFlow part, and no error is logged or passed on.
    ''' </summary>
    Public Sub gp_ArchiveProjectDataForConvert()
        Dim strSQL As String
        'Insert entry from projectcontrol table to projectcontrolarchive  based on the selected project  
        Try
            strSQL = "Insert INTO ProjectControlArchive SELECT ProjectControl.*  FROM ProjectControl INNER JOIN Project ON ProjectControl.ProjectID=Project.ProjectID  WHERE ProjectStatus<>'Active'  AND ProjectStatus<>'Main'"
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
            If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                ' On the SQL provider, the delete runs in a loop of batches of up to 25000 rows,
                ' each committed in its own transaction. @r starts at 1 so the loop runs at least
                ' once, and it stops when a pass deletes nothing. With 60000 matching rows, the
                ' passes remove 25000, 25000, 10000 and then 0.
                strSQL = "SET NOCOUNT ON; "
                strSQL += "DECLARE @r INT; "
                strSQL += "SET @r = 1; "
                strSQL += "WHILE @r > 0 "
                strSQL += "BEGIN "
                strSQL += "BEGIN TRANSACTION; "
                strSQL += "DELETE TOP (25000) P FROM     ProjectControl P INNER JOIN ProjectControlArchive PA ON PA.ProjectControlID=P.ProjectControlID "
                strSQL += "SET @r = @@ROWCOUNT; "
                strSQL += "COMMIT TRANSACTION; "
                strSQL += "END "

            Else
                strSQL = "DELETE P.* FROM     ProjectControl P " _
                         & "INNER JOIN ProjectControlArchive PA " _
                         & "ON PA.ProjectControlID=P.ProjectControlID  "
            End If
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

        Catch ex As Exception

        End Try
        Try

            ' Here WorkFlow rows are picked by joining time and expense IDs to Project on
            ' ProjectID and filtering on project status, not on a list of IDs.
            strSQL = "Insert INTO WorkFlowArchive SELECT WorkFlow.*  " _
            & "FROM (Project   " _
            & "INNER JOIN " _
            & " (SELECT ProjectID,TEID From TimeEntry  " _
            & " UNION ALL SELECT ProjectID,ELID FROM ExpenseLog )  TE " _
            & " ON Project.ProjectID=TE.ProjectID) INNER JOIN WORKFLOW   "

            If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                strSQL = strSQL + " ON CONVERT(NVARCHAR(95),TE.TEID)=WorkFlow.LinkedRecordID "
            Else
                strSQL = strSQL + " ON TE.TEID=('{' + WorkFlow.LinkedRecordID + '}') "
            End If

            ' The parentheses keep the status filter applied to both EntryType values; without
            ' them, EntryType 7 rows would be copied for active projects too.
            strSQL = strSQL + " WHERE (EntryType=7  OR EntryType=8)  AND ProjectStatus<>'Active'  AND ProjectStatus<>'Main'"

            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

            ' The same batched delete as above, this time for WorkFlow rows matched on WorkFlowId.
            If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                strSQL = "SET NOCOUNT ON; "
                strSQL += "DECLARE @r INT; "
                strSQL += "SET @r = 1; "
                strSQL += "WHILE @r > 0 "
                strSQL += "BEGIN "
                strSQL += "BEGIN TRANSACTION; "
                strSQL += "DELETE TOP (25000) P FROM     WorkFlow P  " _
                                & "INNER JOIN WorkFlowArchive PA " _
                                & "ON PA.WorkFlowId=P.WorkFlowId  "
                strSQL += "SET @r = @@ROWCOUNT;  "
                strSQL += "COMMIT TRANSACTION; "
                strSQL += "END "
            Else
                strSQL = "DELETE P.* FROM     WorkFlow P  " _
                                & "INNER JOIN WorkFlowArchive PA " _
                                & "ON PA.WorkFlowId=P.WorkFlowId  "
            End If

            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads Param3 for the session user (upper-cased), the section (Param1) and the key (Param2).
    ''' </summary>
    Public Function gf_GetUserRegistry(ByVal pSectionName As String, ByVal pKeyName As String, Optional ByVal pDefault As String = "") As String
        Try
            Dim strUserEmployeeID As String
            strUserEmployeeID = UCase(System.Web.HttpContext.Current.Session("gs_UserID"))
            Dim strSQL As String
            strSQL = "SELECT Param3 FROM UserRegistry WHERE EmployeeID = '" & Replace(strUserEmployeeID, "'", "''") & "' AND " _
             & " Param1 = '" & Replace(pSectionName, "'", "''") & "' AND Param2 = '" & Replace(pKeyName, "'", "''") & "';"

            strSQL = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            ' An empty result is replaced by pDefault only when a default was given, so a value
            ' stored as an empty string looks the same as a missing row. Any exception returns "".
            If strSQL = "" And pDefault <> "" Then strSQL = pDefault
            Return strSQL
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Updates the row if one already exists, otherwise inserts it. A count query chooses between
    ''' an INSERT with a new GUID as ParamId and an UPDATE of Param3 for the same user, section and
    ''' key.
    ''' </summary>
    Public Function gf_SetUserRegistry(ByVal pSectionName As String, ByVal pKeyName As String, ByVal pKeyValue As String) As String
        Try
            Dim strUserEmployeeID As String
            strUserEmployeeID = UCase(System.Web.HttpContext.Current.Session("gs_UserID"))
            Dim strSQL As String
            strSQL = "SELECT COUNT(*) FROM UserRegistry WHERE EmployeeID = '" & Replace(strUserEmployeeID, "'", "''") & "' AND Param1 = '" & Replace(pSectionName, "'", "''") & "' AND Param2 = '" & Replace(pKeyName, "'", "''") & "';"

            strSQL = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            If strSQL = "" Or strSQL = "0" Then
                strSQL = "INSERT INTO UserRegistry (ParamId, EmployeeID, Param1, Param2, Param3) Values ('" & Guid.NewGuid().ToString() & "', '" & Replace(strUserEmployeeID, "'", "''") & "', '" & Replace(pSectionName, "'", "''") & "', '" & Replace(pKeyName, "'", "''") & "', '" & Replace(pKeyValue, "'", "''") & "');"
            Else
                strSQL = "UPDATE UserRegistry SET Param3 = '" & Replace(pKeyValue, "'", "''") & "' " & _
                            "WHERE EmployeeID = '" & Replace(strUserEmployeeID, "'", "''") & "' AND Param1 = '" & Replace(pSectionName, "'", "''") & "' AND Param2 = '" & Replace(pKeyName, "'", "''") & "';"
            End If
            ' The return value is whatever gf_ExecuteQuery gives back, converted to a string; an
            ' exception anywhere returns "".
            strSQL = gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
            Return strSQL
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns label text: plain "Attachment" when the user lacks view rights or the count fails,
    ''' otherwise " Attachment (n)" with a leading space, e.g. " Attachment (3)".
    ''' </summary>
    Public Function gf_GetAttachemntCount(ByVal id As String, ByVal type As FileAttachmentEntryType) As String
        Dim strSQL As String
        Dim AttachmentCnt As String = " Attachment"

        If Not gf_GetSingleSecuritySetting(SecurityModuleID.Attachments, MenuSecurity.accView) Then
            Return "Attachment"
        End If

        Try
            strSQL = "SELECT COUNT(*) "
            strSQL = strSQL & "FROM LinkedFiles "
            ' The entry type goes into the SQL as its numeric enum value;
            ' gf_GetFileLinkedRecordIDFormat supplies the whole LinkedRecordID literal, quoting
            ' included.
            strSQL = strSQL & "WHERE (EntryType = " & type & ") "
            strSQL = strSQL & "AND (LinkedRecordID = " & gf_GetFileLinkedRecordIDFormat(type, id) & ") "

            ' Show other user's attachments only if they can make changes to files
            If Not gf_GetSingleSecuritySetting(SecurityModuleID.Attachments, OverrideSecurityPermissionIndex.accChangeExisting) Then
                strSQL += " AND EmployeeID = '" & Replace(CStr(System.Web.HttpContext.Current.Session("gs_UserID")), "'", "''") & "' "
            End If

            ' The "Integer" argument is passed to gf_ExecuteQueryScalar along with the query and
            ' connection.
            Dim count As String = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"), "Integer")
            AttachmentCnt &= " (" & CStr(count) & ")"
        Catch ex As Exception
            Return "Attachment"
        End Try


        Return AttachmentCnt

    End Function

    ''' <summary>
    ''' Builds " Notes (n)" the same way, falling back to plain "Notes" without view rights or on
    ''' error.
    ''' </summary>
    Public Function gf_GetNotesCount(ByVal id As String, ByVal jtype As enTables) As String
        If Not gf_GetSingleSecuritySetting(SecurityModuleID.ProjectJournal, MenuSecurity.accView) Then
            Return "Notes"
        End If

        Dim NotesCnt As String = " Notes"
        Dim strSQL As String = ""
        Try

            strSQL = "Select COUNT(*) FROM ProjectJournal,ProjectJournaltype "
            ' Project notes are matched by ProjectID, while Clients, Vendors and Employees notes
            ' are matched by LinkID and by an EntryType equal to the enum's numeric value. In both
            ' forms, notes whose jType has no row in ProjectJournaltype, or whose Status is 0, are
            ' not counted.
            If jtype = enTables.Projects Then
                strSQL = strSQL & " WHERE ProjectID In(Select ProjectID FROM Project WHERE ProjectID='" & Replace(id, "'", "''") & "') AND (ProjectJournaltype.JType=ProjectJournal.jType) AND ProjectJournal.Status <> 0;"
            Else
                Select Case jtype
                    Case enTables.Clients, enTables.Vendors, enTables.Employees
                        strSQL = strSQL & "WHERE LinkID='" & Replace(id, "'", "''") & "'  AND EntryType=" & jtype & " AND (ProjectJournaltype.JType=ProjectJournal.jType) AND ProjectJournal.Status <> 0;"
                End Select

            End If

            Dim count As String = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"), "Integer")
            NotesCnt &= " (" & CStr(count) & ")"
        Catch ex As Exception
            Return "Notes"
        End Try


        Return NotesCnt

    End Function


End Module
