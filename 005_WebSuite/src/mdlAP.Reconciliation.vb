Imports System.Data.SqlClient
Imports BQAccounting2017
Imports BQTimeLock2017Netx64
Imports System.Web.HttpContext
''' <summary>
''' Detects edits to AP transaction lines that already belong to a reconciliation and turns them
''' into discrepancy records. gf_CheckAndUpdateSplitEntryRenconciliation reads the stored reconciled
''' lines of one transaction and compares them with the edited table. It then either asks the client
''' to confirm, setting pCancel, or returns a table of changes. gp_UpdateReconDiscrepancy takes one
''' such change, whose parameters mirror that table's columns, and inserts, updates or deletes the
''' matching ReconDiscrepancies row. Both rely on the web session for the OleDb connection, the
''' provider name, the user ID and the flags bMsgShown and ReconciledEntry, and every GUID put into
''' SQL text passes through lf_GuidText; gf_GetNewRefNum separately increments the last digit run of
''' a reference.
''' </summary>
Public Module mdlAP
    ''' <summary>
    ''' Returns the change table built from the stored lines of transaction pAPTranID that carry a
    ''' ReconID. pCancel is only ever set to TriState.True, on a confirmation prompt, a permission
    ''' refusal or any exception, so the caller must initialise it. On those paths the returned
    ''' table holds whatever rows were recorded before the stop. pAPTranID must be GUID text,
    ''' otherwise lf_GuidText throws and the Catch takes over.
    ''' </summary>
    Public Function gf_CheckAndUpdateSplitEntryRenconciliation(ByVal pDataTable As DataTable, ByRef pCancel As TriState, ByRef pAPTranID As String, Optional ByVal pConfirmHeaderText As String = "Confirmation") As DataTable

        ' Created up front so the Finally block can dispose it even when building or running the
        ' query throws before gf_GetDataTable2 assigns it.
        Dim rsCheck As DataTable = New DataTable
        Dim rsChange As DataTable = New DataTable
        Dim strSQL As String
        Dim strMessage As String
        Dim drNew As DataRow
        ' The change table uses APDetailID where the stored rows use APTransDetailID, and
        ' ChangeType is a Double column, so codes come back as Double when the table is read.
        Dim dcReconID As New DataColumn("ReconID", Type.GetType("System.String"))
        Dim dcChangeType As New DataColumn("ChangeType", Type.GetType("System.Double"))
        Dim dcAPTransDetailID As New DataColumn("APDetailID", Type.GetType("System.String"))
        Dim dcNewAmount As New DataColumn("NewAmount", Type.GetType("System.Double"))
        Dim dcOriginalAmount As New DataColumn("OriginalAmount", Type.GetType("System.Double"))
        Dim drValue As DataRow()
        Dim drSel As DataRow
        Dim drError As DataRow

        ' VB does not treat \n as an escape, so these are literal backslash-n pairs handed to
        ' Confirm with the rest of the text.
        strMessage = "You have changed a transaction that has already been reconciled. Recording your changes will "
        strMessage = strMessage & "impact your reconciliation balance.\n"
        strMessage = strMessage & "You should not proceed unless you are in the process of correcting a reconciliation problem.\n"
        strMessage = strMessage & "Do you want to record your changes?"

        rsChange.Columns.Add(dcReconID)
        rsChange.Columns.Add(dcChangeType)
        rsChange.Columns.Add(dcAPTransDetailID)
        rsChange.Columns.Add(dcNewAmount)
        rsChange.Columns.Add(dcOriginalAmount)
        ' Assigning the function name makes every Exit Function, and a fall-through after the
        ' Catch, return rsChange with whatever rows were added so far.
        gf_CheckAndUpdateSplitEntryRenconciliation = rsChange

        Try
            strSQL = "SELECT IsCleared,DebitAmount,CreditAmount,DebitAccountID,CreditAccountID,"
            strSQL = strSQL & "ReconID,APTransDetailID,ThisAccountID FROM APTransactionDetails WHERE APTransactionID="
            ' Jet needs a {guid {...}} literal. Other providers compare against the braced text
            ' form.
            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                strSQL = strSQL & " {guid {" & lf_GuidText(pAPTranID) & "}}"
            Else
                strSQL = strSQL & " '{" & lf_GuidText(pAPTranID) & "}'"
            End If
            ' Lines never attached to a reconciliation are not read, so edits to them produce no
            ' change rows.
            strSQL = strSQL & " AND ReconID IS NOT NULL "
            ' Without an IsCleared column in the edited table, only currently cleared lines (-1 or
            ' 1) are read. With it, every line tied to a reconciliation is read so that changes in
            ' cleared status can be compared.
            If Not pDataTable.Columns.Contains("IsCleared") Then
                strSQL = strSQL & "AND (IsCleared=-1 OR IsCleared=1)"
            Else
                strSQL = strSQL & ";"
            End If

            ' Reads the stored lines through the session's shared OleDb connection; these are the
            ' baseline the edited rows are compared with.
            rsCheck = gf_GetDataTable2(CType(Current.Session("cnGlobal"), OleDb.OleDbConnection), strSQL, True)
            ' With no reconciled lines the empty change table is returned and pCancel is left
            ' untouched.
            If rsCheck.Rows.Count > 0 Then
                For Each drSel In rsCheck.Rows
                    ' Matches the edited row by detail ID, and only the first match is used. A
                    ' stored line with no match in pDataTable is treated as deleted in the Else
                    ' branch below.
                    drValue = pDataTable.Select("APTransDetailID='" & drSel("APTransDetailID").ToString & "'")
                    If drValue.Length > 0 Then
                        'Line Still Exists
                        If drSel("DebitAccountID") IsNot DBNull.Value Then
                            ' A null edited amount skips the amount comparison rather than
                            ' counting as a change.
                            If drValue(0)("DebitAmount") IsNot DBNull.Value Then
                                ' Compared late-bound as values. Example: stored 100 and edited
                                ' 120 differ, so this line goes on to the status checks below.
                                If drValue(0)("DebitAmount") <> drSel("DebitAmount") Then
                                    'Amount Changed
                                    If drSel("IsCleared") & "" = "0" Then
                                        GoTo NextRow23
                                    End If
                                    If drSel("IsCleared") & "" = "2" Then
                                        GoTo NextRow23
                                    End If
                                    ' ReconciledEntry stays True while a reconciled change is
                                    ' pending and is set back to False once the change row is
                                    ' recorded.
                                    Current.Session("ReconciledEntry") = True
                                    ' bMsgShown is read from the session and is not set in this
                                    ' module. While it is False, the first reconciled amount or
                                    ' account change prompts instead of being recorded.
                                    If Current.Session("bMsgShown") = False Then
                                        If Current.Session("gb_SecurityOn") = True Then
                                            ' SUPERVISOR bypasses the permission check. Otherwise
                                            ' a zero result from the security setting blocks the
                                            ' edit outright, with no confirmation.
                                            If Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                                                If gf_GetSingleSecuritySetting(70, 3) = 0 Then
                                                    Dim strMess As String
                                                    strMess = "You do not have proper permissions to update a reconciled entry."
                                                    Alert.Show(strMess, "alert", False, "MID", "Information")
                                                    pCancel = TriState.True
                                                    Exit Function
                                                End If
                                            End If
                                        End If

                                        ' When the message has not been shown this request, the
                                        ' scan stops at the first reconciled change: the client is
                                        ' asked to confirm and pCancel tells the caller not to
                                        ' save. Only on a later pass with bMsgShown true are
                                        ' change rows recorded.
                                        BQJavaScriptGlobalLib.Confirm(strMessage, "hdnReconciledEntry", pConfirmHeaderText, "Ok", "Cancel", "false")
                                        pCancel = TriState.True
                                        Exit Function
                                    End If


                                    ' Only reached when bMsgShown is True. With the example above
                                    ' this row holds NewAmount 120 and OriginalAmount 100, which
                                    ' gp_UpdateReconDiscrepancy turns into a Difference of 20 on
                                    ' first record.
                                    drNew = rsChange.NewRow
                                    drNew("ReconID") = drSel("ReconID").ToString
                                    ' ChangeType values used here: 0 amount changed, 1 line
                                    ' deleted, 2 account changed, 3 cleared status changed.
                                    drNew("ChangeType") = 0
                                    drNew("APDetailID") = drSel("APTransDetailID").ToString
                                    drNew("NewAmount") = drValue(0)("DebitAmount")
                                    drNew("OriginalAmount") = drSel("DebitAmount")
                                    rsChange.Rows.Add(drNew)
                                    Current.Session("ReconciledEntry") = False
                                End If
                            End If

                            ' Unlike the amount check, an account change prompts without
                            ' consulting the security setting.
                            If drValue(0)("DebitAccountID") IsNot DBNull.Value Then
                                ' Runs after the amount check, so a line whose amount and account
                                ' both changed yields a type 0 row and a type 2 row on the same
                                ' pass.
                                If drValue(0)("DebitAccountID") <> drSel("DebitAccountID") Then
                                    'Account Changed
                                    If drSel("IsCleared") & "" = "0" Then
                                        GoTo NextRow23
                                    End If
                                    If drSel("IsCleared") & "" = "2" Then
                                        GoTo NextRow23
                                    End If
                                    Current.Session("ReconciledEntry") = True
                                    If Current.Session("bMsgShown") = False Then
                                        BQJavaScriptGlobalLib.Confirm(strMessage, "hdnReconciledEntry", pConfirmHeaderText, "Ok", "Cancel", "false")
                                        pCancel = TriState.True
                                        Exit Function
                                    End If


                                    drNew = rsChange.NewRow
                                    drNew("ReconID") = drSel("ReconID").ToString
                                    drNew("ChangeType") = 2
                                    drNew("APDetailID") = drSel("APTransDetailID").ToString
                                    ' An account change records no new amount; the stored debit is
                                    ' kept as OriginalAmount.
                                    drNew("NewAmount") = 0
                                    drNew("OriginalAmount") = drSel("DebitAmount")
                                    rsChange.Rows.Add(drNew)
                                    Current.Session("ReconciledEntry") = False

                                End If
                            End If
                            ' Cleared-status changes are recorded without any prompt or permission
                            ' check.
                            If pDataTable.Columns.Contains("IsCleared") Then
                                ' A status that is now neither -1 nor 1 records the line as no
                                ' longer cleared, with a new amount of 0.
                                If drValue(0)("IsCleared") <> "-1" AndAlso drValue(0)("IsCleared") <> "1" Then
                                    drNew = rsChange.NewRow
                                    drNew("ReconID") = drSel("ReconID").ToString
                                    drNew("ChangeType") = 3
                                    drNew("APDetailID") = drSel("APTransDetailID").ToString
                                    drNew("NewAmount") = 0
                                    drNew("OriginalAmount") = drSel("DebitAmount")
                                    rsChange.Rows.Add(drNew)
                                ElseIf drValue(0)("IsCleared", DataRowVersion.Original) IsNot DBNull.Value AndAlso drValue(0)("IsCleared") IsNot DBNull.Value Then
                                    If drValue(0)("IsCleared", DataRowVersion.Original).ToString = "0" OrElse drValue(0)("IsCleared", DataRowVersion.Original).ToString = "2" Then
                                        If drValue(0)("IsCleared") = "1" OrElse drValue(0)("IsCleared") = "-1" Then
                                            drNew = rsChange.NewRow
                                            drNew("ReconID") = drSel("ReconID").ToString
                                            drNew("ChangeType") = 3
                                            drNew("APDetailID") = drSel("APTransDetailID").ToString
                                            drNew("NewAmount") = drValue(0)("DebitAmount")
                                            drNew("OriginalAmount") = drSel("DebitAmount")
                                            rsChange.Rows.Add(drNew)
                                        End If

                                    End If
                                End If
                            End If

                        Else
                            ' Credit branch: the same checks as the debit branch, reading
                            ' CreditAmount and CreditAccountID instead.
                            If drValue(0)("CreditAmount") IsNot DBNull.Value Then
                                If drValue(0)("CreditAmount") <> drSel("CreditAmount") Then
                                    'Amount Changed
                                    If drSel("IsCleared") & "" = "0" Then
                                        GoTo NextRow23
                                    End If
                                    If drSel("IsCleared") & "" = "2" Then
                                        GoTo NextRow23
                                    End If
                                    Current.Session("ReconciledEntry") = True
                                    If Current.Session("bMsgShown") = False Then
                                        If Current.Session("gb_SecurityOn") = True Then
                                            If Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                                                If gf_GetSingleSecuritySetting(70, 3) = 0 Then
                                                    Dim strMess As String
                                                    strMess = "You do not have proper permissions to update a reconciled entry."
                                                    Alert.Show(strMess, "alert", False, "MID", "Information")
                                                    pCancel = TriState.True
                                                    Exit Function
                                                End If
                                            End If
                                        End If

                                        BQJavaScriptGlobalLib.Confirm(strMessage, "hdnReconciledEntry", pConfirmHeaderText, "Ok", "Cancel", "false")
                                        pCancel = TriState.True
                                        Exit Function
                                    End If


                                    ' Recorded as on the debit side, with NewAmount from the
                                    ' edited credit and OriginalAmount from the stored credit.
                                    drNew = rsChange.NewRow
                                    drNew("ReconID") = drSel("ReconID").ToString
                                    drNew("ChangeType") = 0
                                    drNew("APDetailID") = drSel("APTransDetailID").ToString
                                    drNew("NewAmount") = drValue(0)("CreditAmount")
                                    drNew("OriginalAmount") = drSel("CreditAmount")
                                    rsChange.Rows.Add(drNew)
                                    Current.Session("ReconciledEntry") = False

                                End If
                            End If

                            If drValue(0)("CreditAccountID") IsNot DBNull.Value Then
                                If drValue(0)("CreditAccountID") <> drSel("CreditAccountID") Then
                                    'Account Changed
                                    If drSel("IsCleared") & "" = "0" Then
                                        GoTo NextRow23
                                    End If
                                    If drSel("IsCleared") & "" = "2" Then
                                        GoTo NextRow23
                                    End If
                                    Current.Session("ReconciledEntry") = True
                                    If Current.Session("bMsgShown") = False Then
                                        BQJavaScriptGlobalLib.Confirm(strMessage, "hdnReconciledEntry", pConfirmHeaderText, "Ok", "Cancel", "false")
                                        pCancel = TriState.True
                                        Exit Function
                                    End If


                                    drNew = rsChange.NewRow
                                    drNew("ReconID") = drSel("ReconID").ToString
                                    drNew("ChangeType") = 2
                                    drNew("APDetailID") = drSel("APTransDetailID").ToString
                                    drNew("NewAmount") = 0
                                    drNew("OriginalAmount") = drSel("CreditAmount")
                                    rsChange.Rows.Add(drNew)
                                    Current.Session("ReconciledEntry") = False
                                End If
                            End If
                            If pDataTable.Columns.Contains("IsCleared") Then
                                ' A status that is not cleared records type 3 with the stored
                                ' credit as OriginalAmount.
                                If drValue(0)("IsCleared") <> "-1" AndAlso drValue(0)("IsCleared") <> "1" Then
                                    drNew = rsChange.NewRow
                                    drNew("ReconID") = drSel("ReconID").ToString
                                    drNew("ChangeType") = 3
                                    drNew("APDetailID") = drSel("APTransDetailID").ToString
                                    drNew("NewAmount") = 0
                                    drNew("OriginalAmount") = drSel("CreditAmount")
                                    rsChange.Rows.Add(drNew)
                                ElseIf pDataTable.Columns.Contains("IsCleared") Then
                                    ' Re-cleared check as on the debit side, with the edited
                                    ' credit amount as NewAmount.
                                    If drValue(0)("IsCleared", DataRowVersion.Original) IsNot DBNull.Value AndAlso drValue(0)("IsCleared") IsNot DBNull.Value Then
                                        If drValue(0)("IsCleared", DataRowVersion.Original).ToString = "0" OrElse drValue(0)("IsCleared", DataRowVersion.Original).ToString = "2" Then
                                            If drValue(0)("IsCleared") = "1" OrElse drValue(0)("IsCleared") = "-1" Then
                                                drNew = rsChange.NewRow
                                                drNew("ReconID") = drSel("ReconID").ToString
                                                drNew("ChangeType") = 3
                                                drNew("APDetailID") = drSel("APTransDetailID").ToString
                                                drNew("NewAmount") = drValue(0)("CreditAmount")
                                                drNew("OriginalAmount") = drSel("CreditAmount")
                                                rsChange.Rows.Add(drNew)
                                            End If

                                        End If
                                    End If

                                End If
                            End If

                        End If
                    Else
                        'line has been deleted
                        If drSel("IsCleared") & "" = "0" Then
                            GoTo NextRow23
                        End If
                        If drSel("IsCleared") & "" = "2" Then
                            GoTo NextRow23
                        End If
                        drError = rsChange.NewRow
                        drError("ReconID") = drSel("ReconID").ToString
                        drError("ChangeType") = 1
                        drError("APDetailID") = drSel("APTransDetailID").ToString
                        drError("NewAmount") = 0
                        ' The credit amount is used whenever it is not null. Example: a stored
                        ' credit of null and a debit of 75 give OriginalAmount 75.
                        If drSel("CreditAmount") IsNot DBNull.Value Then
                            drError("OriginalAmount") = drSel("CreditAmount")
                        Else
                            drError("OriginalAmount") = drSel("DebitAmount")
                        End If


                        rsChange.Rows.Add(drError)

                    End If
' Every skip jumps here, just before Next, so the scan continues with the next stored line.
NextRow23:
                Next
            End If
            ' Returning from inside Try still runs the Finally block.
            Return rsChange
        Catch ex As Exception
            ' After logging, control falls out of the Try and the function returns rsChange
            ' through its name, holding any rows added before the failure.
            gp_LogExceptionHandler(ex, False, "")
            pCancel = TriState.True

        Finally
            ' The scan table is disposed on every exit path, including the early Exit Function
            ' returns.
            rsCheck.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Applies one change: loads the discrepancy rows of the reconciliation, then updates, deletes
    ''' or inserts the row for pAPDetailID, and for an account change also detaches the line. The
    ''' parameters are ByRef but are never assigned. Exceptions, including a pReconID or pAPDetailID
    ''' that is not GUID text, are rethrown to the caller.
    ''' </summary>
    Public Sub gp_UpdateReconDiscrepancy(ByRef pReconID As String, ByRef pChangeType As Integer, ByRef pAPDetailID As String, ByRef pNewAmount As Double, ByRef pOrginalAmount As Double)

        Dim rsReconDiscrepancy As DataSet

        Dim objOLECmdX As OleDb.OleDbCommandBuilder
        Dim strSQL As String
        Dim objOLEDA As OleDb.OleDbDataAdapter
        Dim drUpdate() As DataRow
        Dim drInsert As DataRow

        Try
            ' All discrepancies of the reconciliation are loaded, and the one for this detail is
            ' picked out in memory below.
            strSQL = "SELECT * FROM ReconDiscrepancies WHERE ReconID="
            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                strSQL = strSQL & " {guid {" & lf_GuidText(pReconID) & "}}"
            Else
                strSQL = strSQL & " '{" & lf_GuidText(pReconID) & "}'"
            End If
            strSQL = strSQL & ";"

            objOLEDA = New OleDb.OleDbDataAdapter(strSQL, CType(Current.Session("cnGlobal"), OleDb.OleDbConnection))
            rsReconDiscrepancy = New DataSet
            objOLEDA.Fill(rsReconDiscrepancy, "RECONDIS")
            ' The builder generates the INSERT and UPDATE commands from the SELECT, so the UPDATE
            ' needs the query to return a key column.
            objOLECmdX = New OleDb.OleDbCommandBuilder(objOLEDA)
            ' OverwriteChanges makes the generated UPDATE match on the key only, so this write
            ' replaces whatever is stored.
            objOLECmdX.ConflictOption = ConflictOption.OverwriteChanges
            ' Only the first matching row is used.
            drUpdate = rsReconDiscrepancy.Tables("RECONDIS").Select("APTransDetailID='" & pAPDetailID & "'")
            If drUpdate.Length > 0 Then

                ' The discrepancy is always measured against the originally reconciled amount, not
                ' the previous edit. Example: reconciled 100, edited to 120 gives Difference 20;
                ' edited again to 90 gives -10; edited back to 100 deletes the row. An account
                ' change (type 2) is kept even when the amount matches.
                If pNewAmount - drUpdate(0)("ReconciledAmount") = 0 AndAlso pChangeType <> 2 Then
                    ' The delete runs as direct SQL on the shared connection, so the row loaded
                    ' into the DataSet is left untouched and is not sent back through the adapter.
                    strSQL = "DELETE FROM ReconDiscrepancies WHERE APTransDetailID="

                    If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                        strSQL = strSQL & " {guid {" & lf_GuidText(pAPDetailID) & "}}"
                    Else
                        strSQL = strSQL & " '{" & lf_GuidText(pAPDetailID) & "}'"
                    End If
                    gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDb.OleDbConnection), strSQL)
                    ' A resolved discrepancy is removed and nothing else is done. That is always
                    ' correct here, because type 2 never reaches this point.
                    Exit Sub
                End If

                ' BeginEdit and EndEdit group the field changes into one edit of the row.
                drUpdate(0).BeginEdit()
                ' ChangeDate is local time, while LastUpdated is UTC.
                drUpdate(0)("Difference") = pNewAmount - drUpdate(0)("ReconciledAmount")
                drUpdate(0)("ChangeDate") = Now()
                drUpdate(0)("ChangeType") = pChangeType
                drUpdate(0)("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                drUpdate(0)("LastUpdatedBy") = Current.Session("gs_UserID")
                drUpdate(0).EndEdit()
                ' Passing just this row sends a single UPDATE for it.
                objOLEDA.Update(drUpdate)
            Else
                'Add new
                drInsert = rsReconDiscrepancy.Tables("RECONDIS").NewRow
                ' A new GUID becomes the discrepancy's key.
                drInsert("DiscrepancyID") = System.Guid.NewGuid()
                drInsert("ReconID") = pReconID
                drInsert("APTransDetailID") = pAPDetailID
                drInsert("ReconciledAmount") = pOrginalAmount
                ' On first record, ReconciledAmount keeps the amount before the edit, so later
                ' edits are measured from it.
                drInsert("Difference") = pNewAmount - pOrginalAmount
                drInsert("ChangeDate") = Now()
                drInsert("ChangeType") = pChangeType
                drInsert("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                drInsert("LastUpdatedBy") = Current.Session("gs_UserID")
                rsReconDiscrepancy.Tables("RECONDIS").Rows.Add(drInsert)
                ' Updating the table sends the one added row as an INSERT. The loaded rows are
                ' unchanged and produce no commands.
                objOLEDA.Update(rsReconDiscrepancy.Tables("RECONDIS"))
            End If
            ' An account change takes the line out of its reconciliation: it is uncleared and its
            ' ReconID is cleared.
            If pChangeType = 2 Then
                'Uncleared
                strSQL = "UPDATE APTransactionDetails SET IsCleared=0,ReconID=NULL WHERE APTransDetailID="
                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSQL = strSQL & " {guid {" & lf_GuidText(pAPDetailID) & "}}"
                Else
                    strSQL = strSQL & " '{" & lf_GuidText(pAPDetailID) & "}'"
                End If
                ' Runs after the discrepancy is saved, so the discrepancy row still holds the
                ' ReconID the line has just lost. A failure here leaves the discrepancy saved and
                ' is rethrown.
                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDb.OleDbConnection), strSQL)
            End If

        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its original stack trace.
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Returns pOldRef with its last run of digits increased by one, or an empty string or Nothing
    ''' when that fails, because every exception is swallowed. pOldRef is ByRef but never changed.
    ''' </summary>
    Public Function gf_GetNewRefNum(ByRef pOldRef As String) As String

        Dim strNewRef As String
        Dim i As Integer
        Dim dblMax As String
        Dim strDig As String

        Try
            If pOldRef = "" Then
                ' For an empty or Nothing reference, the loop below throws and the Catch returns
                ' this empty string.
                strNewRef = String.Empty
            End If

            ' Each digit extends the current run and a non-digit resets it, so dblMax ends as the
            ' last digit run. Example: "INV-0099" gives "0099".
            For i = 0 To pOldRef.Length - 1
                ' IsNumeric on a single character is true for a digit.
                If IsNumeric(pOldRef(i)) Then
                    strDig += pOldRef(i)
                    dblMax = strDig
                Else
                    ' A non-digit clears the run being built but not dblMax. In "PO12-7", "12" is
                    ' replaced by "7" as the last run, so the result is "PO12-8" and the earlier
                    ' "12" is left alone.
                    strDig = ""
                End If
            Next
            ' The run plus 1 is added as a number, so leading zeros drop ("INV-0099" becomes
            ' "INV-100"). Only the last run is replaced. With no digits, LastIndexOf throws and the
            ' result is Nothing.
            strNewRef = pOldRef.Substring(0, pOldRef.LastIndexOf(dblMax, StringComparison.Ordinal)) & Convert.ToUInt64(dblMax + 1) & pOldRef.Substring(pOldRef.LastIndexOf(dblMax, StringComparison.Ordinal) + dblMax.Length)

        Catch ex As Exception
        End Try

        Return strNewRef

    End Function

    ''' <summary>
    ''' Each GUID spliced into SQL text in this module goes through here, so only the parsed value,
    ''' not the caller's text as given, reaches the query.
    ''' </summary>
    Private Function lf_GuidText(ByVal pID As String) As String
        ' Parsing first means only a valid GUID reaches the SQL text. Invalid text throws
        ' FormatException. The "D" form has hyphens and no braces, so callers add the braces
        ' themselves.
        Return System.Guid.Parse(pID).ToString("D")
    End Function

End Module
