Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Threading
Imports System.Web.UI
Imports System.Web.Mail.SmtpMail
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Microsoft.Exchange.WebServices.Data
Imports WebSuite.mdlXMLAccess
Imports WebSuite.mdlGDataAccess

Partial Public Module mdlGProc

#Region "Work Flow Module"

#Region " ** Entry Types:  "
    '    ' Entry Type  Entry Description  Entry Name (used in function parameters "EntryType") 
    '    ' 0  Account Approval
    '    ' 1  Customer Follow up Note 1
    '    ' 2  Customer Follow up Note 2
    '    ' 3  Customer Follow up Note 3
    '    ' 4  Customer Follow up Note 4
    '    ' 5  Customer Follow up Note 5
    '    ' 6  Customer Invoice Note 1
    '    ' 7  Customer Invoice Note 2
    '    ' Note, Account, CustomerID, Sentto
    '    ' 8  Customer Invoice Approval
    '    ' Note, Invoice, CustomerID Sentto
    '    ' 9  Receiving Inspection Note
    '    ' Note, Receiving Inspection, Requisition ID
    '    ' 10 Vendor Return Note
    '    ' Note, Vendor Return, VendorID, SentTo
    '    ' 11 Vendor Bill Note
    '    ' Note, Vendor Bill, Vendor ID, sent to
    '    ' 12 Pay Summary Note
    '    ' Note, Pay Summary, Employee ID, Sent to
    '    ' 13 Pay Summary Approval
    '    ' Note, Pay Summary, Employee ID, Sentto
    '    ' 14 Check Request Approval
    '    ' Note, Requisition ID, Person being reimbursed, Sent to
    '    ' 15 Purchase Order Approval
    '    ' Note, Purchase order, Vendor ID, Sent to
    '    ' 16 Opportunity Log
    '    ' Note, Account ID, "", Sent to
    '    ' 17 Bug Note
    '    ' Note, Bug ID, Employee ID, Sent to
    '    ' 18 Task Note
    '    ' Note, Bug ID, Employee ID, Assigned To(Sent To)
    '    ' 19 Receive Check Note, 
    '    'Note, CheckID, *CustomerID?? or SupplierID, Sent To 
    '' 20 REIMBURSE REQUEST 
    '''  Note, RequisitionID, EmployeeID, SentTo
#End Region

#Region "Work Flow Actions"
    '    ' 1  - Approval 
    ' 2  - Revision
    ' 3  - Pending
    ' 4  - Submit for Approval
    ' 5 - Disapproval
#End Region

    ''' <summary>
    ''' Returns False when the record ID is empty, a state check refuses the step, or an exception
    ''' is caught. Returns True once the inserts run, even if the recipient step fails. A blank
    ''' SentTo is filled from defaults, and that value is both written and added to ps_EmailTo.
    ''' </summary>
    Public Function gf_WriteToWorkFlow(ByVal LinkedRecordID As String, ByVal EntryType As Integer, ByVal WorkFlowAction As Integer, ByVal ActionBy As String, ByVal SentTo As String, ByRef Notes As String, ByVal WorkFlowType As String, Optional ByRef ps_EmailTo() As String = Nothing, Optional ByRef pGrid As DataGrid = Nothing, Optional ByVal psEmpID As String = "", Optional ByVal piIndex As Integer = -1) As Boolean
        '******************************************************************
        'Purpose: to insert a note/approval into the workflow database
        'Inputs:  LinkedRecordID, EntryType, WorkFlowAction, ActionBy, SentTo, Notes, WorkFlowType
        'Outputs: True when the workflow was written; ps_EmailTo receives SentTo
        '******************************************************************
        Dim szSQL As String
        Dim astrObjects() As String
        Dim szWFID As String
        Dim szPayDateNext As String
        Dim dtTemp As Data.DataTable
        Dim iWFCount As Integer, ix As Integer
        Dim szCheck As String
        Dim gLinkedRecordID As System.Guid

        ' An empty record ID returns False without touching the database or ps_EmailTo.
        If LinkedRecordID = "" Then Exit Function

        Try
            ' With no recipient given, the default is the ActionBy of an approval entry for this
            ' record and entry type. The per-type fallbacks below are tried only when that is also
            ' blank.
            If SentTo.Trim = "" Then
                szSQL = "SELECT ActionBy FROM WorkFlow WHERE "
                szSQL &= " EntryType = " & EntryType
                szSQL &= " AND LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                szSQL &= " AND WorkFlowAction = " & 1
                szSQL &= " ;"

                szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                SentTo = szCheck

                If SentTo.Trim = "" Then
                    If EntryType = 11 Then  'VENDOR BILL
                        ' A record ID that is not a GUID skips the lookup and leaves SentTo blank.
                        If System.Guid.TryParse(LinkedRecordID, gLinkedRecordID) Then
                            szCheck = "SELECT VendorID From VendorBill WHERE VendorBillID = "
                            ' Jet needs the {guid {...}} literal; other providers get the GUID as
                            ' a quoted, braced string.
                            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                szCheck &= " {guid {" & gLinkedRecordID.ToString() & "}}"
                            Else
                                szCheck &= " '{" & gLinkedRecordID.ToString() & "}'"
                            End If
                            szCheck &= ";"

                            SentTo = gf_ExecuteQueryScalar(szCheck, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                        End If

                    ElseIf EntryType = 15 Then  'PURCHASE ORDER
                        If System.Guid.TryParse(LinkedRecordID, gLinkedRecordID) Then
                            szCheck = "SELECT VendorID From PurchaseOrder WHERE POID = "
                            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                szCheck &= " {guid {" & gLinkedRecordID.ToString() & "}}"
                            Else
                                szCheck &= " '{" & gLinkedRecordID.ToString() & "}'"
                            End If
                            szCheck &= ";"

                            SentTo = gf_ExecuteQueryScalar(szCheck, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                        End If
                    ElseIf EntryType = 9 Then
                        'Get the last person that was assigned to this transaction
                        szCheck = "SELECT MAX(EmployeeID) From TransactionTable WHERE TransactionInvNum = "
                        ' For entry type 9 the record ID is matched as text against
                        ' TransactionInvNum, and the highest EmployeeID is taken.
                        szCheck &= "'" & lf_SqlText(LinkedRecordID) & "'"
                        szCheck &= ";"

                        SentTo = gf_ExecuteQueryScalar(szCheck, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    ElseIf EntryType = 12 OrElse EntryType = 18 Then 'ALL PAY SUMMARIES AND TASKs
                        ' Pay summaries (12) and tasks (18) fall back to the literal SUPERVISOR.
                        SentTo = "SUPERVISOR"
                    End If
                End If
            End If

            'set first workflow in the array to be the workflow being passed.
            ReDim Preserve astrObjects(0)
            astrObjects(0) = WorkFlowType
            'add to workflow array to include the first WorkFlow (that began the workflow)
            ' workflow type is only applicable to Task approvals or bug approvals since all other workflow types only have 1 type- either 0 as 'Approval' or blank
            If Not WorkFlowAction = 1 And Not WorkFlowAction = 3 Then
                'add the workflowtype from first workflow in workflow table to array
                szSQL = " SELECT DISTINCT Workflow.WorkFlowType FROM WorkFlow INNER JOIN"
                szSQL &= " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                szSQL &= " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
                szSQL &= " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
                szSQL &= " LastWFItems.MaxofLastUpdated)"
                szSQL &= " WHERE (WorkFlow.EntryType = " & EntryType & ") "
                ' Filter by requested action. Submit (4) needs a latest approval or pending,
                ' disapproval (5) needs a latest revision, new (0) needs a latest approval, and
                ' revision (2) accepts anything but a revision. Other action values add no filter.
                If WorkFlowAction = 4 Then  'submit for approval
                    szSQL &= " AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "
                ElseIf WorkFlowAction = 5 Then  ' disapproval
                    szSQL &= " AND (WorkFlow.WorkFlowAction=2) "
                ElseIf WorkFlowAction = 0 Then  'approval
                    szSQL &= " AND (WorkFlow.WorkFlowAction=1) "
                ElseIf WorkFlowAction = 2 Then  'Revision
                    szSQL &= " AND (WorkFlow.WorkFlowAction<>2) "
                End If

                szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                szSQL &= ";"
                dtTemp = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), szSQL, True)

                If dtTemp.Rows.Count > 0 Then
                    'if the worflow already exists, then the first workflowtype will be contained in the returned datatable, so dont add it if it already exists.
                    If dtTemp.Select("WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'").Length = 0 Then
                        ' Drop the passed type; the array is rebuilt from the query rows, one slot
                        ' per row.
                        ReDim astrObjects(0)
                        'if the worflowtype is not in the returned datatable (bug brought about with disapprovals or revisions since
                        'the back arrow and submit for approval button remove the newly added lastest workflow}
                        For ix = 0 To dtTemp.Rows.Count - 1
                            ReDim Preserve astrObjects(ix)
                            astrObjects(ix) = dtTemp.Rows(ix)("WorkFlowType").ToString
                        Next
                    End If
                End If
            End If
            '******************************
            For iWFCount = 0 To astrObjects.Length - 1 'only 1 item for all cases, but adding bug WFs to array also

                ' The checks and the insert run once per type. A False return in a later pass
                ' leaves the entries inserted by earlier passes in place.
                WorkFlowType = astrObjects(iWFCount)
                If WorkFlowAction = 3 Then 'Is Pending
                    '(1) validate if its ok to approve or not. If the last WF is a set to pending by another resource, 
                    'do not allow approval.
                    'if rower creates wf0 then approver approves changing wf0 status to 1...rower makes changes this will create wf2.
                    'approver then attempts to approve again this time on wf2(last wf) it should allow an approval and create wf3
                    szSQL = "SELECT Count(*) FROM WorkFlow "
                    ' Every check below uses this latest-step pattern. The subquery takes, per
                    ' record, the maximum LastUpdated among rows of this WorkFlowType, and the
                    ' join keeps only rows at that timestamp. EntryType is applied afterwards, so
                    ' if the latest row for the record and type has a different EntryType the
                    ' count is 0.
                    szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                    szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                    szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                    szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                    szSQL &= " WHERE "
                    szSQL &= " EntryType = " & EntryType
                    szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                    szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " AND WorkFlowAction = " & 3

                    szSQL &= ";"

                    szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                    If szCheck <> "0" Then ' Already pending 
                        gf_WriteToWorkFlow = False
                        Exit Function
                    Else
                        'Check if the last inserted is approval if not you cannot change to pending
                        szSQL = "SELECT Count(*) FROM WorkFlow "
                        szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                        szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                        szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                        szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                        szSQL &= " WHERE "
                        szSQL &= " EntryType = " & EntryType
                        szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                        szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " AND WorkFlowAction = " & 1

                        szSQL &= ";"

                        szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                        If szCheck = "0" Then ' Can change to pending
                            ' The latest step is not an approval, so the pending request is
                            ' written as an approval (action 1) instead. WorkFlowAction keeps this
                            ' value for later loop passes and for the recipient step below.
                            WorkFlowAction = 1
                        Else
                            'To change to pending 
                            'The Last should not be approval to be able to change to pending
                            szSQL = "SELECT Count(*) FROM WorkFlow "
                            szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                            szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                            szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                            szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                            szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                            szSQL &= " WHERE "
                            szSQL &= " EntryType = " & EntryType
                            szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                            szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                            szSQL &= " AND ((WorkFlowAction <> 1 ) OR (WorkFlowAction = 1 AND SentTo = '" & lf_SqlText(SentTo) & "' ))"

                            szSQL &= ";"

                            szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                            ' Here the latest step is an approval. Pending is refused when that
                            ' approval went to the same SentTo, so pending is only recorded when
                            ' the work passes to a different person.
                            If szCheck <> "0" Then
                                gf_WriteToWorkFlow = False
                                Exit Function
                            End If
                        End If

                    End If
                ElseIf WorkFlowAction = 0 Then 'New
                    'Workflow is new do not change.
                    szSQL = "SELECT Count(*) FROM WorkFlow "
                    szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                    szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                    szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                    szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                    szSQL &= " WHERE "
                    szSQL &= " EntryType = " & EntryType
                    szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                    szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " AND WorkFlowAction = " & 0

                    szSQL &= ";"

                    szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                    If szCheck <> "0" Then 'Already New
                        gf_WriteToWorkFlow = False
                        Exit Function
                    Else
                        'Check if the last inserted is approval if not you cannot change to new
                        szSQL = "SELECT Count(*) FROM WorkFlow "
                        szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                        szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                        szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                        szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                        szSQL &= " WHERE "
                        szSQL &= " EntryType = " & EntryType
                        szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                        szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " AND WorkFlowAction = " & 1

                        szSQL &= ";"
                        szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                        ' New is allowed only when the latest step is an approval; the empty
                        ' branch goes on to the insert.
                        If szCheck <> "0" Then 'The last Wf is approval 
                        Else
                            'Cannot Change to NEW
                            gf_WriteToWorkFlow = False
                            Exit Function
                        End If
                    End If
                ElseIf WorkFlowAction = 5 Then ' Is Disapproval
                    'If last WF is disapproval don not insert new wf
                    szSQL = "SELECT Count(*) FROM WorkFlow "
                    szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                    szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                    szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                    szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                    szSQL &= " WHERE "
                    szSQL &= " EntryType = " & EntryType
                    szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                    szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " AND WorkFlowAction = " & 5

                    szSQL &= ";"

                    szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                    ' Empty branch: the disapproval goes on to the insert unless the latest step
                    ' is already a disapproval.
                    If szCheck = "0" Then ' Can Insert New
                    Else
                        gf_WriteToWorkFlow = False
                        Exit Function
                    End If
                ElseIf WorkFlowAction = 1 Then ' Is Approval
                    'validate to not allow same user to approve again.
                    szSQL = "SELECT Count(*) FROM WorkFlow "
                    szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                    szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                    szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                    szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                    szSQL &= " WHERE "
                    szSQL &= " EntryType = " & EntryType
                    szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                    szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " AND WorkFlowAction = " & 1
                    szSQL &= " AND SentTo = '" & lf_SqlText(SentTo) & "'"

                    szSQL &= ";"

                    szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    ' Approval is refused when the latest step is already an approval to the same
                    ' SentTo.
                    If szCheck <> "0" Then ' User cannot be assigned twice in a row 
                        gf_WriteToWorkFlow = False
                        Exit Function
                    Else
                        'Cannot submit for approval if the last is submit for approval or approval
                        szSQL = "SELECT Count(*) FROM WorkFlow "
                        szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                        szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                        szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                        szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                        szSQL &= " WHERE "
                        szSQL &= " EntryType = " & EntryType
                        szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                        szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " AND WorkFlowAction = " & 2

                        szSQL &= ";"
                        szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                        ' A latest revision step also blocks approval.
                        If szCheck <> "0" Then 'The last Wf is submit for approval (new)
                            gf_WriteToWorkFlow = False
                            Exit Function
                        Else
                            szSQL = "SELECT MAX(WorkFlowAction) AS WorkFlowAction FROM WorkFlow "
                            szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                            szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                            szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                            szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                            szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                            szSQL &= " WHERE "
                            szSQL &= " EntryType = " & EntryType
                            szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                            szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"

                            szSQL &= ";"
                            'TASK # 11579 - wrong workflow was getting changed because szCheck variables was not getting reset from last value returned in the above queries.
                            szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                            ' MAX(WorkFlowAction) of the latest rows decides the outcome. Blank
                            ' (no history), 0, 4 or 5 keep the approval. 1 turns it into pending
                            ' (3), because a latest approval to someone else already exists. 3 or
                            ' any other value refuses. Example: the latest step is an approval to
                            ' A, so an approval to B is written as pending.
                            If szCheck = "" Or szCheck = "0" Or szCheck = "4" Or szCheck = "5" Then 'Insert wf has not yet been created.
                            ElseIf szCheck = "1" Then 'Make insert become a pending
                                WorkFlowAction = 3
                            Else
                                gf_WriteToWorkFlow = False
                                Exit Function
                            End If
                        End If
                    End If
                ElseIf WorkFlowAction = 2 Then 'Submit for revision
                    'Can only do a submit for revision if the last workflow is not submit for revision or submit for approval
                    szSQL = "SELECT Count(*) FROM WorkFlow "
                    ' Unlike the other checks, this one counts the record's whole history, not
                    ' just the latest step. If no approval, pending or revision has ever been
                    ' recorded, the revision is written without further checks.
                    szSQL &= " WHERE "
                    szSQL &= " EntryType = " & EntryType
                    szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                    szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " AND (WorkFlowAction = " & 2 & " OR WorkFlowAction = " & 1 & " OR WorkFlowAction = " & 3 & ")"
                    szSQL &= ";"

                    szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    If szCheck <> "0" Then 'If last workflow is submit for revision or submit for approval or pending, verify that the current
                        'last workflow for this workflowtype is not submit for revision or approval. In the same workflow,
                        'revision and approval cannot happen in the same workflow.
                        szSQL = "SELECT Count(*) FROM WorkFlow "
                        szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                        szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                        szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                        szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                        szSQL &= " WHERE "
                        szSQL &= " EntryType = " & EntryType
                        szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                        szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " AND WorkFlowAction = " & 2
                        szSQL &= ";"
                        szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                        ' Some earlier approval, pending or revision exists; the revision is
                        ' refused only when the latest step is itself a revision.
                        If szCheck <> "0" Then
                            gf_WriteToWorkFlow = False
                            Exit Function
                        End If

                    End If
                ElseIf WorkFlowAction = 4 Then ' Is Submit for Approval
                    'submit for approval can only happen after revision, pending or new.
                    szSQL = "SELECT Count(*) FROM WorkFlow "
                    szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                    szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                    szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                    szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                    szSQL &= " WHERE "
                    szSQL &= " EntryType = " & EntryType
                    szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                    szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                    'Must be revision or pending to have submit for approval.
                    szSQL &= " AND (WorkFlowAction = " & 1 & " OR WorkFlowAction = " & 3 & ")"

                    szSQL &= ";"

                    szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                    If szCheck = "0" Then 'Cannot Submit for approval
                        gf_WriteToWorkFlow = False
                        Exit Function
                    Else
                        'Last Wf cannot be submit for approval this writes duplicate entry
                        szSQL = "SELECT Count(*) FROM WorkFlow "
                        szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                        szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                        szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                        szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                        szSQL &= " WHERE "
                        szSQL &= " EntryType = " & EntryType
                        szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                        szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                        szSQL &= " AND WorkFlowAction = " & 4

                        szSQL &= ";"

                        szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                        If szCheck <> "0" Then 'Cannot Submit for approval for the same user
                            gf_WriteToWorkFlow = False
                            Exit Function
                        Else

                            'Cannot submit for approval if the last wf is submit for revision
                            szSQL = "SELECT Count(*) FROM WorkFlow "
                            szSQL &= " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                            szSQL &= " FROM WorkFlow WHERE WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                            szSQL &= " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                            szSQL &= " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                            szSQL &= " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                            szSQL &= " WHERE "
                            szSQL &= " EntryType = " & EntryType
                            szSQL &= " AND WorkFlow.LinkedRecordID = '" & lf_SqlText(LinkedRecordID) & "'"
                            szSQL &= " AND WorkFlowType = '" & lf_SqlText(WorkFlowType) & "'"
                            szSQL &= " AND WorkFlowAction = " & 2

                            szSQL &= ";"
                            szCheck = gf_ExecuteQueryScalar(szSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                            If szCheck <> "0" Then 'Cannot Submit for approval for the same user
                                gf_WriteToWorkFlow = False
                                Exit Function
                            End If

                        End If
                    End If
                End If

                'add a record to the workflow table
                szWFID = System.Guid.NewGuid.ToString()

                szSQL = "INSERT INTO WorkFlow(WorkFlowId,EventDate,LinkedRecordID,EntryType,WorkFlowAction,ActionBy"
                szSQL &= ",SentTo,Notes,WorkFlowType,LastUpdated) VALUES("
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    szSQL &= " {guid {" & szWFID & "}},"
                Else
                    szSQL &= " '{" & szWFID & "}',"
                End If

                ' EventDate is the local clock in US date format: quoted for the SQL provider, in
                ' # delimiters otherwise. LastUpdated below uses UTC instead.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                    szSQL &= "'" & MakeUSDATE(Now, True) & "','"
                Else
                    szSQL &= "#" & MakeUSDATE(Now, True) & "#,'"
                End If
                szSQL &= lf_SqlText(LinkedRecordID) & "',"
                szSQL &= EntryType.ToString & ","
                szSQL &= WorkFlowAction.ToString & ",'"
                szSQL &= lf_SqlText(ActionBy) & "','"
                szSQL &= lf_SqlText(SentTo) & "',"

                ' An empty Notes string is stored as NULL rather than an empty literal.
                szSQL &= If(Notes = "", "NULL", "'" & lf_SqlText(Notes) & "'") & ",'"
                szSQL &= lf_SqlText(astrObjects(iWFCount)) & "',"
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                    'TIMEZONEFIX
                    'TASK #: 07-09-09-011
                    szPayDateNext = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                    ' LastUpdated must be later than every row already in WorkFlow, not just this
                    ' record's rows. Every state check above treats the rows at Max(LastUpdated)
                    ' as the latest step. If the table maximum is 10:00:00 UTC and the clock also
                    ' reads 10:00:00, the new row gets 10:00:01. A tie would leave two rows as
                    ' "latest", and both would be counted. When one call writes several workflow
                    ' types, each later insert lands at least one second after the one before it.
                    szCheck = "SELECT MAX(LastUpdated) FROM Workflow ;"
                    szCheck = gf_ExecuteQueryScalar(szCheck, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    If Not szCheck = "" Then
                        If CDate(szCheck) >= CDate(szPayDateNext) Then
                            szPayDateNext = CDate(szCheck).AddSeconds(1)
                        End If
                    End If

                    'convert to ISOFormat before insterting into db
                    szPayDateNext = gf_ConvertDateToISOFormat(szPayDateNext)
                    szSQL &= "'" & szPayDateNext & "'"
                Else
                    'TIMEZONEFIX
                    'TASK #: 07-09-09-011
                    szPayDateNext = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                    ' Same rule as the SQL branch: when the UTC clock has not moved past the table
                    ' maximum, LastUpdated is pushed one second beyond it, so the new row alone is
                    ' the latest.
                    szCheck = "SELECT MAX(LastUpdated) FROM Workflow ;"
                    szCheck = gf_ExecuteQueryScalar(szCheck, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    If Not szCheck = "" Then
                        If CDate(szCheck) >= CDate(szPayDateNext) Then
                            szPayDateNext = CDate(szCheck).AddSeconds(1)
                        End If
                    End If

                    ' Non-SQL providers store LastUpdated as a decimal date number, so it is
                    ' appended without quotes. The SQL branch writes a quoted ISO string instead.
                    szPayDateNext = gf_GetDecimalDate(CDate(szPayDateNext))
                    szSQL &= szPayDateNext
                End If
                szSQL &= " );"
                'execute the query
                gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), szSQL)

            Next

            Try

                ' This uses WorkFlowAction after the checks, so a pending rewritten to approval,
                ' or an approval rewritten to pending, still adds a recipient. New (0) and
                ' disapproval (5) never add one.
                If WorkFlowAction = 2 Or WorkFlowAction = 4 Or WorkFlowAction = 1 Or WorkFlowAction = 3 Then
                    If Not ps_EmailTo Is Nothing Then
                        ' SentTo is added only when that exact string is not already listed; the
                        ' array grows by one slot.
                        If System.Array.IndexOf(ps_EmailTo, SentTo) < 0 Then
                            ReDim Preserve ps_EmailTo(ps_EmailTo.Length)
                            ps_EmailTo(ps_EmailTo.Length - 1) = SentTo
                        End If
                    Else
                        ' A missing array becomes a one-element array holding SentTo. SentTo can
                        ' be blank when no default was found.
                        ReDim ps_EmailTo(0)
                        ps_EmailTo(ps_EmailTo.Length - 1) = SentTo

                    End If
                End If

            Catch ex As Exception
                ' Failures here are only logged; the entries are already written, so the function
                ' still returns True.
                gp_LogExceptionHandler(ex, False, "")
            End Try


            gf_WriteToWorkFlow = True

        Catch ex As Exception
            ' Any failure is logged and returns False. Inserts already executed are not undone
            ' here.
            gp_LogExceptionHandler(ex, False, "")
            gf_WriteToWorkFlow = False
        End Try

    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil. Nothing becomes an empty string.
    ''' </summary>
    Private Function lf_SqlText(ByVal psValue As String) As String
        If psValue Is Nothing Then Return ""
        Return psValue.Replace("'", "''")
    End Function


#End Region

End Module
