Imports System.Data.OleDb

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

    ''' <summary>Clears the entry form for a new allocation of the employee or project shown.</summary>
    Private Sub fp_New()
        ViewState("AllocationViewMode") = "New"
        ViewState("lineID") = ""
        For Each lo_Box As TextBox In New TextBox() {txtActivity, txtControlUnits, txtStartDate, txtEndDate, txtDelay, txtPercentComplete, txtAllocateMemo}
            lo_Box.Text = ""
        Next
        For Each lo_Field As HiddenField In New HiddenField() {lineid, hdnActivity, hdnExpense, hdnEmployee, hdnItemDescription, hdnEndDate, hdnDelay, hdnPercentComplete}
            lo_Field.Value = ""
        Next
        ddPriority.SelectedIndex = 0
        ddPredecessorTask.ClearSelection()
        ImgNotifications.Visible = False
        lnkSave.Visible = True
        lnkSave.Enabled = True
        lnkUpdate.Visible = False
        lnkUpdate.Enabled = False
        lnkDelete.Enabled = False
        fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))
    End Sub

    ''' <summary>True when a task that follows pLineID starts on or before pEndDate, its new end.</summary>
    Private Function fp_CheckConflict(ByVal pLineID As String, ByVal pEndDate As String) As Boolean
        Try
            Using cmd As OleDbCommand = lf_Command(Session("cnGlobal"), "SELECT COUNT(*) FROM EmployeeProjectData WHERE PredecessorTask = ? AND StartDate <= ?;", New Guid(pLineID), CDate(pEndDate))
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the tasks that follow the edited task: each starts its delay after its predecessor's end
    ''' and ends its duration later (a Saturday or Sunday moves on to Monday), down the chain.
    ''' </summary>
    Private Sub fp_ChangePredecessorTask()
        Try
            fp_MoveFollowingTasks(New Guid(ViewState("lineID").ToString))
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub fp_MoveFollowingTasks(ByVal pLineID As Guid)
        Dim ld_PredEnd As Date = CDate(ff_getTaskEndDate(pLineID.ToString))
        For Each lo_Row As DataRow In ff_FollowingTasks(pLineID).Rows
            Dim ln_Delay As Integer = Val(lo_Row("Delay") & "")
            Dim ln_Duration As Integer = If(IsDBNull(lo_Row("StartDate")) OrElse IsDBNull(lo_Row("EndDate")), 0, DateDiff(DateInterval.Day, lo_Row("StartDate"), lo_Row("EndDate")) + 1)
            Using cmd As OleDbCommand = lf_Command(Session("cnGlobal"), "UPDATE EmployeeProjectData SET StartDate = ?, EndDate = ?, LastUpdated = ? WHERE LineID = ?;", ff_OffWeekend(ld_PredEnd.AddDays(ln_Delay)), ff_OffWeekend(ld_PredEnd.AddDays(ln_Delay + ln_Duration)), Date.UtcNow, lo_Row("LineID"))
                cmd.ExecuteNonQuery()
            End Using
            fp_MoveFollowingTasks(lo_Row("LineID"))
        Next
    End Sub

    ''' <summary>
    ''' Adds to pFilter (comma-separated, in pLineID's literal form) every task that follows pLineID,
    ''' down the chain: none of them may become its predecessor.
    ''' </summary>
    Private Sub fp_GetTaskIDsRecursively(ByVal pLineID As String, ByRef pFilter As String)
        For Each lo_Row As DataRow In ff_FollowingTasks(New Guid(pLineID.Replace("guid", "").Trim("'"c, "{"c, "}"c, " "c))).Rows
            Dim ls_ID As String = If(pLineID.StartsWith("'"), "'" & lo_Row("LineID").ToString & "'", "{guid {" & lo_Row("LineID").ToString & "}}")
            pFilter &= If(pFilter = "", "", ",") & ls_ID
            fp_GetTaskIDsRecursively(ls_ID, pFilter)
        Next
    End Sub

    Private Function ff_FollowingTasks(ByVal pLineID As Guid) As DataTable
        Dim lo_Tasks As New DataTable
        Using cmd As OleDbCommand = lf_Command(Session("cnGlobal"), "SELECT LineID, StartDate, EndDate, Delay FROM EmployeeProjectData WHERE PredecessorTask = ?;", pLineID)
            lo_Tasks.Load(cmd.ExecuteReader())
        End Using
        Return lo_Tasks
    End Function

    Private Shared Function ff_OffWeekend(ByVal pDate As Date) As Date
        Return pDate.AddDays(If(pDate.DayOfWeek = DayOfWeek.Saturday, 2, If(pDate.DayOfWeek = DayOfWeek.Sunday, 1, 0)))
    End Function

End Class
End Namespace
