Imports System.Drawing
Imports System.Web.Mail
Imports System.Math
Imports System.Web.UI

Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

#Region " Form Procedures "

    ''' <summary>
    ''' Forwards one record from approval status 1 into approval status 3 for the supervisor picked
    ''' in cmbEmp. It reads the record from the request parameters pWorkFlowType, pLinkedRecordID
    ''' and pEntryType, and writes a matching WorkFlow row. It returns quietly when the record's
    ''' latest workflow state blocks the move.
    ''' </summary>
    Private Sub fp_ForwardWorkFlow()
        Dim lsSupervisor As String = Nothing

        ' IndexOf must be greater than 0, so the separator cannot sit at the very start. For
        ' example, "A |. B" gives "A", while "|. B" leaves lsSupervisor as Nothing unless the
        ' whole text is "Supervisor" in any letter case.
        If cmbEmp.SelectedItem.Text.IndexOf("|. ") > 0 Then
            lsSupervisor = cmbEmp.SelectedItem.Text.Substring(0, cmbEmp.SelectedItem.Text.IndexOf("|. ")).Trim
        ElseIf cmbEmp.SelectedItem.Text.ToUpper = "SUPERVISOR" Then
            lsSupervisor = cmbEmp.SelectedItem.Text
        End If

        Try
            Dim lsSQL, lsResult As String
            ' Single quotes are doubled so each value can sit inside a quoted SQL literal; for
            ' example, O'Neil becomes O''Neil.
            Dim lsWorkFlowType As String = Replace(Request.Params("pWorkFlowType"), "'", "''")
            Dim lsLinkedRecordID As String = Replace(Request.Params("pLinkedRecordID"), "'", "''")
            ' Val makes the entry type numeric before it is pasted unquoted into SQL. For example,
            ' "8abc" gives "8" and "abc" gives "0".
            Dim lsEntryType As String = CStr(Val(Request.Params("pEntryType")))
            Dim lsSupervisorSQL As String = Replace(lsSupervisor, "'", "''")
            Dim lsUserIDSQL As String = Replace(CStr(Session("gs_UserID")), "'", "''")

            lsResult = ""

            '----- Determine if record has been voided
            lsSQL = "SELECT Count(*) FROM WorkFlow "
            ' The derived table finds each record's newest LastUpdated within this workflow type.
            ' Joining on it keeps only the latest WorkFlow row per LinkedRecordID, so older rows
            ' with action 3 are not counted.
            lsSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            lsSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lsWorkFlowType & "'"
            lsSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
            lsSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
            lsSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
            lsSQL &= " WHERE "
            lsSQL &= " EntryType = " & lsEntryType
            lsSQL &= " AND WorkFlow.LinkedRecordID = '" & lsLinkedRecordID & "'"
            lsSQL &= " AND WorkFlowType = '" & lsWorkFlowType & "'"
            lsSQL &= " AND WorkFlowAction = " & 3
            lsSQL &= ";"
            ' Any count other than "0" stops the procedure before anything is updated.
            lsResult = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

            '----- Exit if record already voided
            If lsResult <> "0" Then
                Exit Sub
            End If

            '----- Determine if record has been already submitted
            lsSQL = "SELECT Count(*) FROM WorkFlow "
            lsSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            lsSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lsWorkFlowType & "'"
            lsSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
            lsSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
            lsSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
            lsSQL &= " WHERE "
            lsSQL &= " EntryType = " & lsEntryType
            lsSQL &= " AND WorkFlow.LinkedRecordID = '" & lsLinkedRecordID & "'"
            lsSQL &= " AND WorkFlowType = '" & lsWorkFlowType & "'"
            ' On the latest row, any action other than 1 blocks the forward. Action 1 blocks it
            ' only when that row was already sent to this same supervisor, so action 1 sent to
            ' someone else lets the forward continue.
            lsSQL &= " AND ((WorkFlowAction <> 1 ) OR (WorkFlowAction = 1 AND SentTo = '" & lsSupervisorSQL & "' ))"
            lsSQL &= ";"
            lsResult = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

            '----- Exit if record is already in the workflow
            If lsResult <> "0" Then
                Exit Sub
            End If

            ' The branches below test the raw pEntryType parameter, while the queries above used
            ' its Val form.
            If Request.Params("pEntryType") = 8 Then

                lsSQL = "UPDATE TimeEntry SET "
                lsSQL &= " ApprovalStatus = 3 "
                lsSQL = lsSQL & " , ApprovedBy = '" & Replace(lsSupervisor.Trim, "'", "''") & "'"
                ' Jet wants date literals between # signs, while other providers get a quoted
                ' string. In both cases the timestamp is the current time converted to UTC.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = lsSQL & ",LastUpdated = #" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(System.DateTime.Now), True) & "# "
                Else
                    lsSQL = lsSQL & ",LastUpdated = '" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(System.DateTime.Now), True) & "' "
                End If
                ' The ApprovalStatus = 1 filter means that only records still at status 1 move to
                ' 3. Running it a second time changes no rows.
                lsSQL &= " WHERE (ApprovalStatus = 1) AND TEID = "
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ' For Jet, the ID is re-formatted by fp_GuidLiteral and wrapped as a {guid
                    ' {...}} literal. Other providers get the raw ID as a quoted string inside
                    ' braces.
                    lsSQL &= " {guid {" & fp_GuidLiteral(lsLinkedRecordID) & "}}"
                Else
                    lsSQL &= " '{" & lsLinkedRecordID & "}'"
                End If
                lsSQL &= ";"

                lsResult = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

                ' The workflow row is written after the table update and carries the cleaned memo
                ' text, entry type 8 and the chosen supervisor.
                Call gf_WriteToWorkFlow(Request.Params("pLinkedRecordID"), 8, 3, Session("gs_UserID"), lsSupervisor, gf_CleanString(txtMemo.Text), Request.Params("pWorkFlowType"), Nothing, Nothing, "", -1)

            ElseIf Request.Params("pEntryType") = 7 Then
                lsSQL = "UPDATE ExpenseLog SET "
                lsSQL &= " ApprovalStatus = 3 "
                lsSQL = lsSQL & " , ApprovedBy = '" & Replace(lsSupervisor.Trim, "'", "''") & "'"
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = lsSQL & ",LastUpdated = #" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(System.DateTime.Now), True) & "# "
                Else
                    lsSQL = lsSQL & ",LastUpdated = '" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(System.DateTime.Now), True) & "' "
                End If
                ' Expense entries follow the same steps as time entries, but they are keyed on
                ' ELID in ExpenseLog.
                lsSQL &= " WHERE (ApprovalStatus = 1) AND ELID = "
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    lsSQL &= " {guid {" & fp_GuidLiteral(lsLinkedRecordID) & "}}"
                Else
                    lsSQL &= " '{" & lsLinkedRecordID & "}'"
                End If
                lsSQL &= ";"

                lsResult = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

                Call gf_WriteToWorkFlow(Request.Params("pLinkedRecordID"), 7, 3, Session("gs_UserID"), lsSupervisor, gf_CleanString(txtMemo.Text), Request.Params("pWorkFlowType"), Nothing, Nothing, "", -1)


            ElseIf Request.Params("pEntryType") = 9 Then
                ' Unlike the time and expense branches, this update also records the session user
                ' as SubmittedBy. It leaves LastUpdated untouched.
                lsSQL = "Update TransactionTable SET ApprovalStatus = 3, SubmittedBy='" & lsUserIDSQL & "', ApprovedBy='" & lsSupervisorSQL & "'"
                lsSQL &= " WHERE (ApprovalStatus = 1) "
                ' Rows are matched by invoice number rather than a GUID, and only rows with no
                ' PayID are changed.
                lsSQL &= " AND TransactionInvNum= '" & lsLinkedRecordID & "' AND (PayID IS NULL);"
                Call gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                Call gf_WriteToWorkFlow(Request.Params("pLinkedRecordID"), 9, 3, Session("gs_UserID"), lsSupervisor, gf_CleanString(txtMemo.Text), Request.Params("pWorkFlowType"), Nothing, Nothing, "", -1)

            ElseIf Request.Params("pEntryType") = 15 Then
                ' Purchase orders are keyed on POID, using the same Jet and non-Jet ID formats as
                ' the time and expense branches.
                lsSQL = "Update PurchaseOrder SET ApprovalStatus = 3, SubmittedBy='" & lsUserIDSQL & "', ApprovedBy='" & lsSupervisorSQL & "'"
                lsSQL &= " WHERE (ApprovalStatus = 1) "
                lsSQL &= " AND POID = "
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    lsSQL &= " {guid {" & fp_GuidLiteral(lsLinkedRecordID) & "}}"
                Else
                    lsSQL &= " '{" & lsLinkedRecordID & "}'"
                End If
                lsSQL &= ";"
                Call gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                Call gf_WriteToWorkFlow(Request.Params("pLinkedRecordID"), 15, 3, Session("gs_UserID"), lsSupervisor, gf_CleanString(txtMemo.Text), Request.Params("pWorkFlowType"), Nothing, Nothing, "", -1)

            ElseIf Request.Params("pEntryType") = 11 Then
                ' Vendor bills follow the purchase-order pattern, keyed on VendorBillID.
                lsSQL = "Update VendorBill SET ApprovalStatus = 3, SubmittedBy='" & lsUserIDSQL & "', ApprovedBy='" & lsSupervisorSQL & "'"
                lsSQL &= " WHERE (ApprovalStatus = 1) "
                lsSQL &= " AND VendorBillID = "
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    lsSQL &= " {guid {" & fp_GuidLiteral(lsLinkedRecordID) & "}}"
                Else
                    lsSQL &= " '{" & lsLinkedRecordID & "}'"
                End If
                lsSQL &= ";"
                Call gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                Call gf_WriteToWorkFlow(Request.Params("pLinkedRecordID"), 11, 3, Session("gs_UserID"), lsSupervisor, gf_CleanString(txtMemo.Text), Request.Params("pWorkFlowType"), Nothing, Nothing, "", -1)
            End If

        Catch ex As Exception
            ' Any failure, such as an ID that will not parse as a GUID, is logged here and not
            ' passed on to the caller. Updates that already ran stay in place.
            gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Guid.Parse throws on text that is not a GUID. The "D" format gives the 36-character
    ''' hyphenated form without braces, which the callers then wrap in braces themselves.
    ''' </summary>
    Private Function fp_GuidLiteral(ByVal psValue As String) As String
        Return Guid.Parse(psValue).ToString("D")
    End Function

#End Region


End Class
