Imports System.Data.SqlClient

' Workflow, linked files and billing rules of the library: the WorkFlow table's steps for time and
' expense entries, the entries' approval and attachment flags, classification, contract amount
' spent, retainer and tax exemption, all on the caller's SqlConnection.
Partial Public Module mdlGlobal

    ''' <summary>
    ''' Writes one WorkFlow step per workflow type of the record (WorkFlowAction 0 new, 1 approval,
    ''' 2 revision, 3 pending, 4 submit for approval, 5 disapproval). False when the record ID is
    ''' empty, the record's latest step refuses this one, or the database fails. A blank SentTo is
    ''' taken from the record's approval step, then from the entry type's default. ps_EmailTo,
    ''' pGrid, psEmpID, piIndex and psEntry (the entry's date, employee, project, activity or
    ''' expense and units) serve a page's notice: the library sends none and leaves them unused.
    ''' </summary>
    Public Function gf_WriteToWorkFlow(ByVal LinkedRecordID As String, ByVal EntryType As Integer, ByVal WorkFlowAction As Integer, ByVal ActionBy As String,
                                       ByVal SentTo As String, ByRef Notes As String, ByVal WorkFlowType As String, Optional ByVal ps_EmailTo() As String = Nothing,
                                       Optional ByVal pGrid As Object = Nothing, Optional ByVal psEmpID As String = "", Optional ByVal piIndex As Integer = -1,
                                       Optional ByVal psEntry() As String = Nothing, Optional ByVal pCN As SqlConnection = Nothing) As Boolean
        If LinkedRecordID & "" = "" Then Return False
        Try
            Dim gID As Guid
            If (SentTo & "").Trim = "" Then
                SentTo = lf_Query("SELECT ActionBy FROM WorkFlow WHERE EntryType = @p0 AND LinkedRecordID = @p1 AND WorkFlowAction = 1;", pCN, True, EntryType, LinkedRecordID)
                If SentTo.Trim = "" Then
                    If EntryType = 11 AndAlso Guid.TryParse(LinkedRecordID, gID) Then 'VENDOR BILL
                        SentTo = lf_Query("SELECT VendorID From VendorBill WHERE VendorBillID = @p0;", pCN, True, gID)
                    ElseIf EntryType = 15 AndAlso Guid.TryParse(LinkedRecordID, gID) Then 'PURCHASE ORDER
                        SentTo = lf_Query("SELECT VendorID From PurchaseOrder WHERE POID = @p0;", pCN, True, gID)
                    ElseIf EntryType = 9 Then 'the last person assigned to the invoice
                        SentTo = lf_Query("SELECT MAX(EmployeeID) From TransactionTable WHERE TransactionInvNum = @p0;", pCN, True, LinkedRecordID)
                    ElseIf EntryType = 12 OrElse EntryType = 18 Then 'PAY SUMMARIES AND TASKS
                        SentTo = "SUPERVISOR"
                    End If
                End If
            End If

            ' A step other than approval or pending follows the types the record's workflow already has.
            Dim astrObjects() As String = {WorkFlowType}
            If WorkFlowAction <> 1 AndAlso WorkFlowAction <> 3 Then
                Dim sFilter As String = ""
                Select Case WorkFlowAction
                    Case 4 : sFilter = " AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "
                    Case 5 : sFilter = " AND (WorkFlow.WorkFlowAction=2) "
                    Case 0 : sFilter = " AND (WorkFlow.WorkFlowAction=1) "
                    Case 2 : sFilter = " AND (WorkFlow.WorkFlowAction<>2) "
                End Select
                Dim dtTemp As DataTable = lf_Table(" SELECT DISTINCT Workflow.WorkFlowType FROM WorkFlow INNER JOIN" &
                    " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated" &
                    " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems" &
                    " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated =" &
                    " LastWFItems.MaxofLastUpdated) WHERE (WorkFlow.EntryType = @p0) " & sFilter & " AND WorkFlow.LinkedRecordID = @p1;", pCN, EntryType, LinkedRecordID)
                If dtTemp.Rows.Count > 0 AndAlso dtTemp.Select("WorkFlowType = '" & gf_CleanString(WorkFlowType) & "'").Length = 0 Then
                    ReDim astrObjects(dtTemp.Rows.Count - 1)
                    For ix As Integer = 0 To dtTemp.Rows.Count - 1
                        astrObjects(ix) = dtTemp.Rows(ix)("WorkFlowType").ToString
                    Next
                End If
            End If

            For Each sType As String In astrObjects
                WorkFlowType = sType
                ' Count of the record's latest steps of this type that meet the condition.
                Dim fLatest = Function(pCondition As String) lf_WFLatest("Count(*)", " AND " & pCondition, pCN, EntryType, LinkedRecordID, WorkFlowType, SentTo)
                Select Case WorkFlowAction
                    Case 3 'Pending: not twice; written as approval unless the latest is an approval to someone else
                        If fLatest("WorkFlowAction = 3") <> "0" Then Return False
                        If fLatest("WorkFlowAction = 1") = "0" Then
                            WorkFlowAction = 1
                        ElseIf fLatest("((WorkFlowAction <> 1 ) OR (WorkFlowAction = 1 AND SentTo = @p3 ))") <> "0" Then
                            Return False
                        End If
                    Case 0 'New: only after an approval
                        If fLatest("WorkFlowAction = 0") <> "0" OrElse fLatest("WorkFlowAction = 1") = "0" Then Return False
                    Case 5 'Disapproval: not twice
                        If fLatest("WorkFlowAction = 5") <> "0" Then Return False
                    Case 1 'Approval: not to the same person twice nor after a revision; after an approval to another it becomes pending
                        If fLatest("WorkFlowAction = 1 AND SentTo = @p3") <> "0" OrElse fLatest("WorkFlowAction = 2") <> "0" Then Return False
                        Dim sMax As String = lf_WFLatest("MAX(WorkFlowAction) AS WorkFlowAction", "", pCN, EntryType, LinkedRecordID, WorkFlowType, SentTo)
                        If sMax = "1" Then
                            WorkFlowAction = 3
                        ElseIf Not (sMax = "" Or sMax = "0" Or sMax = "4" Or sMax = "5") Then
                            Return False
                        End If
                    Case 2 'Revision: not when the latest step is a revision, once the record has had an approval, pending or revision
                        If lf_Query("SELECT Count(*) FROM WorkFlow WHERE EntryType = @p0 AND WorkFlow.LinkedRecordID = @p1 AND WorkFlowType = @p2" &
                                    " AND (WorkFlowAction = 2 OR WorkFlowAction = 1 OR WorkFlowAction = 3);", pCN, True, EntryType, LinkedRecordID, WorkFlowType) <> "0" AndAlso
                           fLatest("WorkFlowAction = 2") <> "0" Then Return False
                    Case 4 'Submit for approval: only after an approval or pending, and not after a submit or revision
                        If fLatest("(WorkFlowAction = 1 OR WorkFlowAction = 3)") = "0" OrElse fLatest("WorkFlowAction = 4") <> "0" OrElse
                           fLatest("WorkFlowAction = 2") <> "0" Then Return False
                End Select

                ' LastUpdated (UTC) lands after every row in the table, so the new step alone is the latest.
                Dim dNext As DateTime = Date.UtcNow
                Dim sMaxDate As String = lf_Query("SELECT MAX(LastUpdated) FROM Workflow ;", pCN, True)
                If sMaxDate <> "" AndAlso CDate(sMaxDate) >= dNext Then dNext = CDate(sMaxDate).AddSeconds(1)
                lf_Query("INSERT INTO WorkFlow(WorkFlowId,EventDate,LinkedRecordID,EntryType,WorkFlowAction,ActionBy,SentTo,Notes,WorkFlowType,LastUpdated)" &
                         " VALUES(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9);", pCN, False, "{" & Guid.NewGuid.ToString & "}", Now,
                         LinkedRecordID, EntryType, WorkFlowAction, ActionBy & "", SentTo & "", If(Notes & "" = "", CObj(DBNull.Value), Notes),
                         WorkFlowType & "", gf_ConvertDateToISOFormat(dNext))
            Next
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try
    End Function

    ''' <summary>pSelect over the record's latest WorkFlow steps of its type (@p0 entry type, @p1 record, @p2 type, @p3 SentTo), plus pCondition.</summary>
    Private Function lf_WFLatest(ByVal pSelect As String, ByVal pCondition As String, ByVal pCN As SqlConnection, ByVal pEntryType As Integer,
                                 ByVal pRecordID As String, ByVal pWorkFlowType As String, ByVal pSentTo As String) As String
        Return lf_Query("SELECT " & pSelect & " FROM WorkFlow INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated" &
                        " FROM WorkFlow WHERE WorkFlowType = @p2 GROUP BY WorkFlow.LinkedRecordID) AS WF ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID)" &
                        " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) WHERE EntryType = @p0 AND WorkFlow.LinkedRecordID = @p1 AND WorkFlowType = @p2" &
                        pCondition & ";", pCN, True, pEntryType, pRecordID, pWorkFlowType & "", pSentTo & "")
    End Function

    ''' <summary>
    ''' Deletes the record's WorkFlow steps of entry type pEntryType; with pbEntireFlow False only the
    ''' step whose WorkFlowID is psRecordID, and with lsCheckLatest only when it is the latest step of
    ''' lsWorkFlowType linked to lsCheckLatest (else -1). Rows deleted, or -1 when it fails.
    ''' </summary>
    Public Function gf_DeleteFromWorkFlow(ByVal pCN As SqlConnection, ByVal pEntryType As Integer, ByVal psRecordID As String, Optional ByVal pbEntireFlow As Boolean = True,
                                          Optional ByVal lsCheckLatest As String = Nothing, Optional ByVal lsWorkFlowType As String = Nothing) As Integer
        If pbEntireFlow Then Return CInt(lf_Query("DELETE FROM WorkFlow WHERE EntryType = @p0 AND LinkedRecordID = @p1;", pCN, False, pEntryType, psRecordID & ""))
        If lsCheckLatest & "" <> "" AndAlso lf_Query("SELECT Count(*) FROM (SELECT TOP 1 WorkFlowID AS WFID FROM Workflow WHERE LinkedRecordID = @p1" &
                " AND WorkFlowType = @p2 ORDER BY LastUpdated DESC) WF WHERE WFID = @p0;", pCN, True, "{" & psRecordID & "}", lsCheckLatest, lsWorkFlowType & "") = "0" Then Return -1
        Return CInt(lf_Query("DELETE FROM WorkFlow WHERE WorkFlowId = @p0;", pCN, False, "{" & psRecordID & "}"))
    End Function

    ''' <summary>
    ''' EmployeeID of the approver of a time (entry type 8) or expense (7) entry submitted by
    ''' psEmployeeID: for "[[Client Manager]]" the project client's employee, for "[[My Manager]]"
    ''' the employee's EmpManager (a SUPERVISOR has none), else or in their absence the project's
    ''' EmployeeID. "" when none is found or the database fails.
    ''' </summary>
    Public Function gp_GetSubmitToID(ByVal psSubmitTo As String, ByVal psEmployeeID As String, ByVal psLinkedRecordID As String, ByVal piEntryType As Integer,
                                     ByVal pCN As SqlConnection) As String
        Dim lsEmpID As String = ""
        Dim psProjectID As String = lf_Query(If(piEntryType = enTables.ExpenseLog, "SELECT ProjectID FROM ExpenseLog WHERE ELID = @p0;",
                                                "SELECT ProjectID FROM TimeEntry WHERE TEID = @p0;"), pCN, True, psLinkedRecordID & "")
        If psSubmitTo = "[[Client Manager]]" Then
            lsEmpID = lf_Query("SELECT Client.EmployeeID FROM Project LEFT JOIN Client ON Project.ClientID = Client.ClientID WHERE Project.ProjectID = @p0", pCN, True, psProjectID)
        ElseIf psSubmitTo = "[[My Manager]]" AndAlso (psEmployeeID & "").ToUpper <> "SUPERVISOR" Then
            lsEmpID = lf_Query("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID = @p0;", pCN, True, psEmployeeID & "")
        End If
        If lsEmpID.Trim = "" Then lsEmpID = lf_Query("SELECT EmployeeID FROM Project WHERE ProjectID = @p0;", pCN, True, psProjectID)
        Return lsEmpID
    End Function

    ''' <summary>
    ''' Sets the approval status of the time (entry type 8) or expense (7) entry to the workflow
    ''' step written for it: a submit (1) or forward (3) makes a new, unsubmitted or rejected entry
    ''' submitted (1) and a submitted one resubmitted (3) when psSentTo differs, with psSentTo as
    ''' ApprovedBy; an approval (2) approves it; a rejection (4) rejects a submitted one; an
    ''' unsubmit (5) takes a submitted one back to 0. False for another type or action, or when it fails.
    ''' </summary>
    Public Function gf_UpdateTEELFromWorkFlow(ByVal psLinkedRecordID As String, ByVal piEntryType As Integer, ByVal piWorkFlowAction As Integer,
                                              ByVal psSentTo As String, ByVal pCN As SqlConnection) As Boolean
        Dim sSet, sWhere As String
        Select Case piWorkFlowAction
            Case 1, 3
                sSet = "CASE WHEN ApprovalStatus = 1 THEN 3 ELSE 1 END, ApprovedBy = @p1"
                sWhere = "ApprovalStatus IS NULL OR ApprovalStatus IN (0, 4) OR (ApprovalStatus = 1 AND ISNULL(ApprovedBy, '') <> @p1)"
            Case 2 : sSet = "2" : sWhere = "ISNULL(ApprovalStatus, 0) <> 2"
            Case 4 : sSet = "4" : sWhere = "ApprovalStatus = 1 OR ApprovalStatus = 3"
            Case 5 : sSet = "0" : sWhere = "ApprovalStatus IS NULL OR ApprovalStatus = 1"
            Case Else : Return False
        End Select
        Dim sTable() As String = lf_EntryTable(piEntryType, enTables.TimeEntries, enTables.ExpenseLog)
        If sTable Is Nothing Then Return False
        Return CInt(lf_Query("UPDATE " & sTable(0) & " SET ApprovalStatus = " & sSet & ", LastUpdated = @p2 WHERE " & sTable(1) &
                             " = @p0 AND (" & sWhere & ");", pCN, False, psLinkedRecordID & "", psSentTo & "", Date.UtcNow)) >= 0
    End Function

    ''' <summary>
    ''' Sets HasLinkedFiles of the time (LinkedFiles entry type "2") or expense ("1") entry to -1
    ''' while LinkedFiles holds a file for it, else 0. False for another type, no such entry, or when it fails.
    ''' </summary>
    Public Function gf_UpdateTEELFromLinkedFiles(ByVal psLinkedID As String, ByVal psEntryType As String, ByVal pCN As SqlConnection) As Boolean
        Dim sTable() As String = lf_EntryTable(Val(psEntryType & ""), 2, 1)
        If sTable Is Nothing Then Return False
        Return CInt(lf_Query("UPDATE " & sTable(0) & " SET HasLinkedFiles = CASE WHEN EXISTS (SELECT * FROM LinkedFiles WHERE EntryType = @p1 AND LinkedRecordID = @p2)" &
                             " THEN -1 ELSE 0 END, LastUpdated = @p3 WHERE " & sTable(1) & " = @p0;", pCN, False,
                             psLinkedID & "", CInt(Val(psEntryType)), "{" & psLinkedID & "}", Date.UtcNow)) > 0
    End Function

    ''' <summary>Table and key of the time entries for pTimeEntryType, of the expense log for pExpenseType, else Nothing.</summary>
    Private Function lf_EntryTable(ByVal pEntryType As Integer, ByVal pTimeEntryType As Integer, ByVal pExpenseType As Integer) As String()
        If pEntryType = pTimeEntryType Then Return {"TimeEntry", "TEID"}
        If pEntryType = pExpenseType Then Return {"ExpenseLog", "ELID"}
        Return Nothing
    End Function

    ''' <summary>FileURL (the stored file's path) of a LinkedFiles row; "" when there is none or the database fails.</summary>
    Public Function gf_GetAttachementFilePath(ByVal pLinkedFileID As String, ByVal pCN As SqlConnection) As String
        Return lf_Query("SELECT FileURL FROM LinkedFiles WHERE LinkedFileID = @p0;", pCN, True, pLinkedFileID & "")
    End Function

    ''' <summary>
    ''' The entry's classification: the one it has (from the fee schedule) wins, else the
    ''' employee's classification on the project (ProjectControl, ControlType 1), else "".
    ''' </summary>
    Public Function gf_Classification_priority_Chk(ByVal psClassification As String, ByVal psProjectID As String, ByVal psEmployeeID As String,
                                                   ByVal pCN As SqlConnection) As String
        If psClassification & "" <> "" Then Return psClassification
        Return lf_Query("SELECT Classification FROM ProjectControl WHERE ProjectID = @p0 AND ControlType = 1 AND ControlID = @p1;", pCN, True, psProjectID & "", psEmployeeID & "")
    End Function

    ''' <summary>
    ''' Amount the project's entries have spent of its contract, by the rules the entries' own
    ''' checks use: time at bill rate with taxes, extra work left out; expenses at cost, or when
    ''' expenses are part of the contract billable ones with markup and taxes. With
    ''' pEvaluateBillableOnly only billable entries count. pSpent gets the total, pExpenseSpent
    ''' the expenses' share; both are 0 when the database fails.
    ''' </summary>
    Public Sub gp_ContractAmountSpent(ByVal pProjectID As String, ByVal pEvaluateBillableOnly As Boolean, ByVal pExpPartOfContract As Boolean,
                                      ByRef pSpent As Double, ByRef pExpenseSpent As Double, ByVal pCN As SqlConnection)
        Dim sBillable As String = If(pEvaluateBillableOnly, " AND ELBillable=-1 AND ELXtra=0", " AND (ELBillable=0 OR ELXtra=0)")
        Dim sExpense As String = "SELECT SUM(ELCost*ELUnits) FROM ExpenseLog WHERE ProjectID=@p0 AND ELXtra=0" & If(pEvaluateBillableOnly, " AND ELBillable=-1", "")
        If pExpPartOfContract Then sExpense = "SELECT SUM(CASE WHEN ELBillable=0 THEN ELCost*ELUnits ELSE (ELCost*ELUnits)*(1+ELMarkup/100.0)*(1+(ELTax1+ELTax2+ELTax3)/100.0) END)" &
                                              " FROM ExpenseLog WHERE ProjectID=@p0" & sBillable
        pExpenseSpent = lf_Number(lf_Query(sExpense, pCN, True, pProjectID & ""))
        pSpent = pExpenseSpent + lf_Number(lf_Query("SELECT SUM(TEHours*TEBillRate*(1+(TETax1+TETax2+TETax3)/100.0)) FROM TimeEntry WHERE ProjectID=@p0 AND TEXtraWork=0" &
                                              If(pEvaluateBillableOnly, " AND TEBill=-1", ""), pCN, True, pProjectID & ""))
    End Sub

    ''' <summary>
    ''' Retainer left on the project: retainer payments less retainer applied to invoices less
    ''' unbilled billable time, rounded to DecimalPlaces. E.g. 1000 - 400 - (5 h x 80) = 200.
    ''' </summary>
    Public Function gp_CheckRetainer(ByVal project As String, ByVal pCN As SqlConnection) As Double
        Dim payRet As Double = lf_Number(lf_Query("SELECT Sum(Payment.PayAmt) AS SumOfPayAmt FROM [TransactionTable] INNER JOIN Payment ON TransactionTable.PayID = Payment.PayID " &
                                            "WHERE TransactionTable.ProjectID = @p0 AND Payment.PayRetainer=-1;", pCN, True, project & ""))
        Dim payRetApplied As Double = lf_Number(lf_Query("SELECT Sum(TransactionTable.InvRetainerAmtApplied) AS RetAmtApplied From TransactionTable " &
                                                   "Where (TransactionTable.InvRetainerAmtApplied <> 0) AND (TransactionTable.ProjectID = @p0) GROUP BY TransactionTable.ProjectID;", pCN, True, project & ""))
        Dim unbilled As Double = lf_Number(lf_Query("SELECT SUM(TEHours*TEBillRate) as Amount FROM TimeEntry WHERE (TEBill = -1) AND (ProjectID = @p0) " &
                                              "AND ((TEBillStatus = 'N') OR (TEBillStatus IS NULL) OR (TEBillStatus = ''));", pCN, True, project & ""))
        Return Math.Round(CDbl(CDec(payRet) - CDec(payRetApplied) - CDec(unbilled)), DecimalPlaces)
    End Function

    ''' <summary>True when the project is marked NoTax; False when not, unknown, or the database fails.</summary>
    Public Function gf_IsProjectTaxExempted(ByVal strProjectID As String, ByVal pCN As SqlConnection) As Boolean
        Dim sNoTax As String = lf_Query("SELECT NoTax FROM Project WHERE ProjectID = @p0;", pCN, True, (strProjectID & "").Trim)
        Return sNoTax <> "" AndAlso CBool(sNoTax)
    End Function

    ''' <summary>
    ''' Runs pSQL with pValues as @p0, @p1 ... on pCN (opened if closed): the first column of the
    ''' first row as text with pScalar ("" for none or NULL), else the rows affected; "" or "-1" when it fails.
    ''' </summary>
    Private Function lf_Query(ByVal pSQL As String, ByVal pCN As SqlConnection, ByVal pScalar As Boolean, ParamArray pValues() As Object) As String
        Dim bOpened As Boolean = False
        Try
            Using cmd As SqlCommand = lf_Command(pCN, pSQL, pValues)
                bOpened = lf_Open(pCN)
                Return If(pScalar, cmd.ExecuteScalar() & "", CStr(cmd.ExecuteNonQuery()))
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, pSQL)
            Return If(pScalar, "", "-1")
        Finally
            If bOpened Then pCN.Close()
        End Try
    End Function

    ''' <summary>The rows of pSQL with pValues as @p0, @p1 ...; Nothing when it fails.</summary>
    Private Function lf_Table(ByVal pSQL As String, ByVal pCN As SqlConnection, ParamArray pValues() As Object) As DataTable
        Try
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(lf_Command(pCN, pSQL, pValues))
                da.Fill(dt)
            End Using
            Return dt
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, pSQL)
            Return Nothing
        End Try
    End Function

    ''' <summary>A number as gf_ExecuteQueryScalar writes it (current culture); 0 for "".</summary>
    Private Function lf_Number(ByVal pValue As String) As Double
        Return If(pValue = "", 0, CDbl(pValue))
    End Function

End Module
