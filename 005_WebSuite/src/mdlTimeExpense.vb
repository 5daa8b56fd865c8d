Imports System.Data.OleDb

''' <summary>
''' Time and expense entry rules shared by the time card, expense log and billing review screens:
''' project control (ProjectControl / EmployeeControl, types 1 employee or project, 2 activity,
''' 3 expense), classifications, the link of an entry to accounts payable and the billing review lock.
''' </summary>
Public Module mdlTimeExpense

    Friend Function lf_Scalar(ByVal pConn As OleDbConnection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Object
        If pConn Is Nothing Then pConn = HttpContext.Current.Session("cnGlobal")
        Using cmd As OleDbCommand = lf_Command(pConn, pSQL, pValues)
            If pSQL.StartsWith("SELECT") Then Return cmd.ExecuteScalar()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>True when the project uses project control (its ProjectControlOff flag is not set).</summary>
    Public Function gf_IsProjectControlON(ByVal pProjectID As String, ByVal pConn As OleDbConnection) As Boolean
        Try
            Dim v As Object = lf_Scalar(pConn, "SELECT ProjectControlOff FROM Project WHERE ProjectID = ?;", pProjectID & "")
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CInt(v) = 0
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try
    End Function

    ''' <summary>The project's control items of one type, their IDs joined with ","; "" when it has none or they cannot be read.</summary>
    Public Function gf_GetProjectCtrlItems(ByVal pControlType As Integer, ByVal pProjectID As String, ByVal pConn As OleDbConnection) As String
        Try
            Using da As New OleDbDataAdapter(lf_Command(pConn, "SELECT ControlID FROM ProjectControl WHERE ProjectID = ? AND ControlType = ?;", pProjectID & "", pControlType))
                Dim dt As New DataTable
                da.Fill(dt)
                Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ""))
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The Billable flag of a control row of "PROJECTCONTROL" (pOwnerID a project) or
    ''' "EMPLOYEECONTROL" (pOwnerID an employee); "" when there is no such row.
    ''' </summary>
    Public Function gf_GetControlBillableFlag(ByVal pTable As String, ByVal pOwnerID As String, ByVal pControlID As String, ByVal pControlType As Integer) As String
        Dim sOwner As String = If(UCase(pTable) = "EMPLOYEECONTROL", "EmployeeID", "ProjectID")
        Dim sTable As String = If(UCase(pTable) = "EMPLOYEECONTROL", "EmployeeControl", "ProjectControl")
        Try
            Return lf_Scalar(Nothing, "SELECT Billable FROM " & sTable & " WHERE " & sOwner & " = ? AND ControlID = ? AND ControlType = ?;", pOwnerID & "", pControlID & "", pControlType) & ""
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The classification of an entry: pCurrent when set, else the one the project's control gives
    ''' the employee, else the project's class.
    ''' </summary>
    Public Function gf_GetClassification(ByVal pCurrent As String, ByVal pProjectID As String, ByVal pEmployeeID As String) As String
        If pCurrent & "" <> "" Then Return pCurrent
        Try
            Dim s As String = lf_Scalar(Nothing, "SELECT Classification FROM ProjectControl WHERE ProjectID = ? AND ControlType = 1 AND ControlID = ?;", pProjectID & "", pEmployeeID & "") & ""
            If s = "" Then s = lf_Scalar(Nothing, "SELECT ClassID FROM Project WHERE ProjectID = ?;", pProjectID & "") & ""
            Return s
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try
    End Function

    ''' <summary>The markup of an expense item, 0 when it has none.</summary>
    Public Function gf_getMarkUpFromExpense(ByVal pExpenseID As String) As Double
        Try
            Dim v As Object = lf_Scalar(Nothing, "SELECT ExpMarkup FROM Expense WHERE ExpID = ?;", pExpenseID & "")
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            Return CDbl(v)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True when the time or expense entry (TEID or ELID) came from accounts payable; pAPID then
    ''' gets its AP transaction, or its vendor bill.
    ''' </summary>
    Public Function gf_TEELLinkedToAP(ByVal pEntryID As String, Optional ByRef pAPID As String = "") As Boolean
        Dim gID As Guid
        If Not Guid.TryParse(pEntryID & "", gID) Then Return False
        Try
            For Each q As String In {"SELECT APTransactionID, VendorBillID FROM TimeEntry WHERE TEID = ?;", "SELECT APTransactionID, VendorBillID FROM ExpenseLog WHERE ELID = ?;"}
                Using cmd As OleDbCommand = lf_Command(HttpContext.Current.Session("cnGlobal"), q, gID)
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            pAPID = If(dr(0) & "" <> "", dr(0) & "", dr(1) & "")
                            Return pAPID <> ""
                        End If
                    End Using
                End Using
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Frees the entries the session's billing review holds (BRID); with pUnlockStatus their "L"
    ''' (in review) bill status also goes back to "N".
    ''' </summary>
    Public Sub gp_ResetTEEL(ByVal pUnlockStatus As Boolean)
        Dim gBR As Guid
        If Not Guid.TryParse(HttpContext.Current.Session("BR_SessionGUID") & "", gBR) Then Exit Sub
        Try
            If pUnlockStatus Then
                lf_Scalar(Nothing, "UPDATE TimeEntry SET TEBillStatus = 'N' WHERE TEBillStatus = 'L' AND BRID = ?;", gBR)
                lf_Scalar(Nothing, "UPDATE ExpenseLog SET ELBilled = 'N' WHERE ELBilled = 'L' AND BRID = ?;", gBR)
            End If
            lf_Scalar(Nothing, "UPDATE TimeEntry SET BRID = NULL WHERE BRID = ?;", gBR)
            lf_Scalar(Nothing, "UPDATE ExpenseLog SET BRID = NULL WHERE BRID = ?;", gBR)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The reviewer's approve (pApprove True) and un-approve of one time ("Time") or expense entry:
    ''' approving sets ApprovalStatus to approved with the user as ApprovedBy; un-approving puts an
    ''' approved entry back to submitted. The other arguments are the row as the reviewer shows it.
    ''' </summary>
    Public Sub gp_ApproveUnapproveReviewer(ByVal pType As String, ByVal pInvNum As String, ByVal pApprovalStatus As String,
                                           ByVal pEmployeeID As String, ByVal pID As String, ByVal pApprove As Boolean)
        Dim sWhere As String = If(pType = "Time", "TimeEntry SET ApprovalStatus = ?{0} WHERE TEID = ?", "ExpenseLog SET ApprovalStatus = ?{0} WHERE ELID = ?")
        Try
            If pApprove Then
                lf_Scalar(Nothing, "UPDATE " & String.Format(sWhere, ", ApprovedBy = ?") & ";", tCONSTANTS.ConstApprovalStatusApproved, HttpContext.Current.Session("gs_UserID") & "", New Guid(pID))
            Else
                lf_Scalar(Nothing, "UPDATE " & String.Format(sWhere, "") & " AND ApprovalStatus = ?;", tCONSTANTS.ConstApprovalStatusSubmitPending, New Guid(pID), tCONSTANTS.ConstApprovalStatusApproved)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the start and stop time lists with the times of a day every pMinutes minutes
    ''' (30 when not set), in the culture's short time form; pAddBlank puts an empty first item.
    ''' </summary>
    Public Sub PopulateStartTimeAndEndTimeCombos(ByVal pStart As DropDownList, ByVal pStop As DropDownList, ByVal pMinutes As Object, ByVal pAddBlank As Boolean)
        Dim iStep As Integer = If(IsNumeric(pMinutes) AndAlso CInt(pMinutes) > 0, CInt(pMinutes), 30)
        For Each dd As DropDownList In {pStart, pStop}
            dd.Items.Clear()
            If pAddBlank Then dd.Items.Add("")
            For m As Integer = 0 To 24 * 60 - 1 Step iStep
                dd.Items.Add(Date.Today.AddMinutes(m).ToShortTimeString())
            Next
        Next
    End Sub

    ''' <summary>
    ''' The condition the time card list's approval filter (gp_FillTimeExpenseMoreFiltersOptions)
    ''' adds to its WHERE clause on TimeEntry.ApprovalStatus; "" for Show All.
    ''' </summary>
    Public Function gf_ApplyApprovalFilters(ByVal pFilter As ListControl) As String
        Return lf_ApprovalFilter("TimeEntry", pFilter)
    End Function

    ''' <summary>The same condition for the expense log list, on ExpenseLog.ApprovalStatus.</summary>
    Public Function gf_ApplyApprovalFiltersEL(ByVal pFilter As ListControl) As String
        Return lf_ApprovalFilter("ExpenseLog", pFilter)
    End Function

    Private Function lf_ApprovalFilter(ByVal pTable As String, ByVal pFilter As ListControl) As String
        Select Case pFilter.SelectedValue
            Case "Un-Submitted"
                Return " AND ((" & pTable & ".ApprovalStatus IS NULL) OR (" & pTable & ".ApprovalStatus = " & tCONSTANTS.ConstApprovalStatusNotSet & ")) "
            Case "Submitted"
                Return " AND (" & pTable & ".ApprovalStatus IN (" & tCONSTANTS.ConstApprovalStatusSubmitPending & "," & tCONSTANTS.ConstApprovalStatusResubmitPending & ")) "
            Case "Rejected"
                Return " AND (" & pTable & ".ApprovalStatus = " & tCONSTANTS.ConstApprovalStatusNotApproved & ") "
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The ID a time or expense list opens with (the user's last one, or their own) when it still
    ''' names an employee (pViewBy 0), a project (1) or a vendor (2), with pActiveOnly an active one;
    ''' else "".
    ''' </summary>
    Public Function gf_ValidateLastUserInfo(ByVal pID As Object, ByVal pViewBy As Integer, ByVal pActiveOnly As Boolean) As String
        Dim sID As String = pID & ""
        If sID = "" Then Return ""
        Dim sSQL As String
        If pViewBy = 1 Then
            sSQL = "SELECT COUNT(*) FROM Project WHERE ProjectID = ?" & If(pActiveOnly, " AND ProjectStatus = 'Active'", "")
        Else
            sSQL = "SELECT COUNT(*) FROM Employee WHERE EmployeeID = ?" & If(pViewBy = 2, " AND IsSub = -1", " AND (IsSub <> -1 OR IsSub IS NULL)") &
                If(pActiveOnly, " AND Status = 'Active'", "")
        End If
        Try
            If CInt(lf_Scalar(Nothing, sSQL & ";", sID)) > 0 Then Return sID
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function

End Module
