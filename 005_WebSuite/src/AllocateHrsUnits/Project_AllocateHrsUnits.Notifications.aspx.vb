Imports System.Data.OleDb


Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

#Region " Send Notifications Via Email And Message "

    ''' <summary>
    ''' Sends allocation notices or notification-member notices for one allocation line, chosen by
    ''' pType. Any other pType only reads the SMTP sender setting. Only the NOTIFICATIONS branch
    ''' uses pLineID and the date, expense, ID, unit and project arguments, and it passes them on to
    ''' fp_Send.
    ''' </summary>
    Private Sub fp_SendNotificationsAndEmails(ByVal pType As String, Optional ByVal pLineID As String = "", Optional ByVal StartDate As String = "", Optional ByVal EndDate As String = "", Optional ByVal IsExpense As Short = 0, Optional ByVal ID As String = "", Optional ByVal Units As Double = 0, Optional ByVal ProjectID As String = "")

        Dim lCmh As OleDb.OleDbConnection = System.Web.HttpContext.Current.Session("cnGlobal")

        Dim lsSMTPFrom, lsEmailAddress, lsEmployeeID, lsSQL As String
        Dim lsListOfEmployeeIDs(), lsSubjectLine(), ls_SelectionFormula, ls_ReportFile, lsActivityName As String
        Dim ldt_Employees As DataTable
        Dim li_count As Integer

        ' The sender address is read first but used only in the NOTIFICATIONS branch, where
        ' fp_Send falls back to it when the current user has no email.
        lsSMTPFrom = gf_GetSettings(lCmh, "SMTP_EMAIL_FROM", "", False, "", False)

        Select Case pType
            Case "ALLOCATION"
                lCmh = Session("cnGlobal")
                ' The opt-in setting is keyed per selected employee or group. For example, EMP1
                ' reads EMP1_NOTIFY_ALLOCATE_VIA_EMAIL, which defaults to "0", so nothing is sent
                ' unless that setting is turned on.
                If gf_GetSettings(lCmh, txtEmployee.Text.Trim.ToUpper & "_NOTIFY_ALLOCATE_VIA_EMAIL", "0", False, "", False) = True Then
                    lsEmailAddress = ""
                    ReDim lsListOfEmployeeIDs(0)
                    ReDim lsSubjectLine(0)

                    ls_ReportFile = Session("ReportsPath") & "\Employee\Employee Allocation Units Summary.rpt"
                    lsActivityName = ""
                    ' txtActivity is read here before fp_UpdateAllocation clears it. A filled
                    ' activity box gives "Hours" in the message text and an empty one gives
                    ' "Units".
                    lsActivityName = IIf(txtActivity.Text <> "", "Hours", "Units")


                    ' For a group, each member listed in EmployeeGroupDetail for that EGID gets
                    ' its own report email and message. Otherwise only the employee typed in
                    ' txtEmployee is notified.
                    If hdnEmployee.Value = "IsGroup" Then
                        lCmh = Session("cnGlobal")
                        ldt_Employees = gf_GetDataTable2(lCmh, "SELECT EmployeeID FROM EmployeeGroupDetail WHERE EGID = '" & txtEmployee.Text.Trim.Replace("'", "''") & "';", True)
                        If ldt_Employees.Rows.Count > 0 Then

                            For li_count = 0 To ldt_Employees.Rows.Count - 1
                                lsEmployeeID = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & ldt_Employees.Rows(li_count)("EmployeeID").ToString().Replace("'", "''") & "';", Session("cnGlobal"))
                                ' Tab-separated value: the looked-up address, an empty field, then
                                ' the message text.
                                lsEmailAddress = lsEmployeeID & vbTab & "" & vbTab & Session("gs_UserID") & " has allocated " & lsActivityName & " to you"
                                ' Crystal Reports selection formula that limits the report to this
                                ' member's rows created on or after today's UTC date. Single
                                ' quotes in the ID are doubled so the ID stays one literal.
                                ls_SelectionFormula = "({EmployeeProjectData.EmployeeID}='" & ldt_Employees.Rows(li_count)("EmployeeID").ToString().Replace("'", "''") & "' AND {EmployeeProjectData.CreatedOn}>=Date(" & CStr(DateTime.UtcNow.Year) & "," & CStr(DateTime.UtcNow.Month) & "," & CStr(DateTime.UtcNow.Day) & ") )"
                                ' The report is emailed only when an address was found, but the
                                ' in-app message below is still sent to members who have no
                                ' address.
                                If lsEmployeeID <> "" Then
                                    gp_PrintReport("EMAIL", ls_ReportFile, ls_SelectionFormula, 0, lsListOfEmployeeIDs, lsSubjectLine, lsEmailAddress, False, "", False, Nothing, True, False, "", "", "")
                                End If

                                lCmh = Session("cnGlobal")

                                ' lsSQL holds a setting key here, not SQL. The in-app message is
                                ' suppressed only when the current user's
                                ' _SEND_BQMESSAGES_FOR_NOTIFICATIONS setting is exactly "1".
                                lsSQL = Session("gs_UserID").ToString.ToUpper.Trim & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS"
                                If gf_GetSettings(lCmh, lsSQL, "0", False, "", False) <> "1" Then
                                    gf_SendMessage(Session("gs_UserID") & " has allocated " & lsActivityName & " to you", ldt_Employees.Rows(li_count)("EmployeeID"), Session("gs_UserID"))
                                End If
                            Next
                        End If
                    Else
                        lsEmployeeID = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & txtEmployee.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                        lsEmailAddress = lsEmployeeID & vbTab & "" & vbTab & Session("gs_UserID") & " has allocated " & lsActivityName & " to you"
                        ls_SelectionFormula = "({EmployeeProjectData.EmployeeID}='" & txtEmployee.Text.Trim().Replace("'", "''") & "' AND {EmployeeProjectData.CreatedOn}>=Date(" & CStr(DateTime.UtcNow.Year) & "," & CStr(DateTime.UtcNow.Month) & "," & CStr(DateTime.UtcNow.Day) & ") )"
                        If lsEmployeeID <> "" Then
                            gp_PrintReport("EMAIL", ls_ReportFile, ls_SelectionFormula, 0, lsListOfEmployeeIDs, lsSubjectLine, lsEmailAddress, False, "", False, Nothing, True, False, "", "", "")
                        End If
                        lCmh = Session("cnGlobal")

                        lsSQL = Session("gs_UserID").ToString.ToUpper.Trim & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS"
                        If gf_GetSettings(lCmh, lsSQL, "0", False, "", False) <> "1" Then
                            gf_SendMessage(Session("gs_UserID") & " has allocated " & lsActivityName & " to you", txtEmployee.Text.Trim, Session("gs_UserID"))
                        End If
                    End If
                End If
            Case "NOTIFICATIONS"
                lsSQL = "SELECT EmployeeID,IsGroup,NotificationMethod,NotifyUpon FROM NotificationMembers "
                lsSQL &= "WHERE (EntryType = " & 0 & ") "
                ' LinkedRecordID is matched against the line ID wrapped in braces, and only rows
                ' with EntryType 0 are read.
                lsSQL &= "AND (LinkedRecordID = '{" & pLineID & "}') "
                lsSQL &= " AND (NotifyUpon=1"
                ' NotifyUpon=1 members are always selected. NotifyUpon=2 members are added only
                ' when fb_TaskCompleted is set, giving "AND (NotifyUpon=1 OR NotifyUpon=2);". The
                ' flag is cleared at once, so only one call picks up the completion recipients.
                If fb_TaskCompleted Then
                    lsSQL &= " OR NotifyUpon=2"
                    fb_TaskCompleted = False
                End If
                lsSQL &= ");"
                lCmh = Session("cnGlobal")
                ldt_Employees = gf_GetDataTable2(lCmh, lsSQL, True)
                ' fp_Send is skipped when no members match, so no sender lookup or blank-address
                ' warning happens.
                If ldt_Employees.Rows.Count > 0 Then
                    fp_Send(lsSMTPFrom, ldt_Employees, StartDate, EndDate, IsExpense, ID, Units, ProjectID)
                End If
        End Select
    End Sub

#End Region

End Class
End Namespace
