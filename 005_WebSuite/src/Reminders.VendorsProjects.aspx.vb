' Builds reminder entries from the database for four kinds of reminders: vendor reminders, overdue
' projects, employee next-important dates and unposted invoices. Each method runs one SQL query
' that filters dates against fs_StartDate. It turns the reader rows into rows of
' f_dtReminderDetails, skips any whose key appears in fsRemoveRemindersString, and adds one count
' row to f_dtReminderSummary when anything is left. Detail rows use column 0 for the message, 1
' for a date or amount, 2 for the type key, 3 for the item ID and 4 for the group label. That
' label also fills column 0 of the matching summary row. All four methods share the fdr_Reader
' field, so each closes it in Finally before another can reuse it.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls

#End Region

Partial Public Class Reminders
    Inherits BasePage

#Region " Variable Declaration "

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds one detail row per employee record whose reminder is switched on and whose reminder
    ''' date is on or before the start date, then one summary row with the count that survived
    ''' dismissal.
    ''' </summary>
    Private Sub fp_getVendReminder()
        Dim ls_SQL As String
        Dim ls_StartDate As String
        Dim ldtr_Reminders As DataRow
        Dim ls_Amount As String
        Dim ls_Date As String
        Dim ls_Account As String
        Dim li_RecCount As Integer
        Dim ls_Debug As String

        Try
            ls_StartDate = fs_StartDate
            ' The WHERE clause is left open after "(EmpReminderDate " so the provider-specific
            ' comparison and closing parenthesis can be appended below.
            ls_SQL = "SELECT EmployeeId, EmpReminderDate, EmpReminderOnOff, isSub, EmpReminderMessage " &
                     "FROM Employee " &
                     "WHERE (EmpReminderDate "

            ' SQL Server takes quoted date literals, while the other provider branch wraps the
            ' date in # as Access/Jet expects; both use MakeUSDATE so the literal is in month/day
            ' order.
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    ls_SQL &= "<= '" & MakeUSDATE(CDate(ls_StartDate), False) & "')"
                    ls_SQL &= " AND (EmpReminderOnOff <> 0)" &
                              "AND isSub<>0;"
                Case Else
                    ls_SQL &= "<= #" & MakeUSDATE(CDate(ls_StartDate), False) & "#)"
                    ls_SQL &= " AND (EmpReminderOnOff <> 0) " &
                        "AND isSub<>0;"
            End Select

            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))

            While fdr_Reader.Read
                li_RecCount = li_RecCount + 1
                ldtr_Reminders = f_dtReminderDetails.NewRow
                Dim ls_ID As String
                ' Appending "" turns a DBNull into an empty string, so CStr does not throw on a
                ' missing ID.
                ls_ID = CStr(fdr_Reader("EmployeeID") & "")

                Dim ls_AmountText As String = " Reminder message for " & ls_ID
                ls_Account = CStr(fdr_Reader("EmpReminderDate")) & ""
                ls_Amount = CStr(fdr_Reader("EmpReminderMessage") & "")
                ' The type label chosen here becomes column 2 and part of the dismissal key, so
                ' changing these strings would bring back reminders the user already dismissed.
                If fdr_Reader("isSub") = 0 Then
                    ls_Date = "Employee"
                Else
                    ls_Date = "Vendor"
                End If
                Dim ls_EMPID As String = CStr(fdr_Reader("EmployeeID") & "")
                ls_Debug = ls_AmountText & vbTab & ls_Account & vbTab & ls_Date & vbTab & ls_EMPID

                ' ls_Amount holds the reminder message and ls_Account holds the reminder date
                ' here, despite their names.
                ldtr_Reminders(0) = ls_AmountText & ": [Message] " & ls_Amount 'Due Date Message
                ldtr_Reminders(1) = ls_Account    'Due Date
                ldtr_Reminders(2) = ls_Date 'Vendor
                ldtr_Reminders(3) = ls_EMPID 'Vendor ID
                ' Column 4 is the group label and must match column 0 of the summary row built
                ' below so details can be tied to their summary.
                ldtr_Reminders(4) = Session("VNDRCustonLabel") & " Reminders"

                ' A dismissed reminder is stored as Chr(254) + "[type]" + ID + Chr(254); for type
                ' "Vendor" and ID "V100" the key searched for is Chr(254)&"[Vendor]V100"&Chr(254).
                ' The delimiters on both sides stop "V1" from matching "V100".
                If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & ldtr_Reminders(2) & "]" & ldtr_Reminders(3) & "" & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(ldtr_Reminders)
                Else
                    ' The counter was already raised for this row, so it is lowered to keep the
                    ' summary count equal to the rows actually added.
                    li_RecCount = li_RecCount - 1
                End If

            End While

            'Add record to the summary dtatable
            If li_RecCount > 0 Then
                ' Only one summary row is written per call, and only when at least one detail row
                ' was added; with zero matches the group does not appear at all.
                ldtr_Reminders = f_dtReminderSummary.NewRow
                ldtr_Reminders(0) = Session("VNDRCustonLabel") & " Reminders"
                ldtr_Reminders(1) = Session("VNDRCustonLabel") & " Reminders (" & li_RecCount & ")"
                f_dtReminderSummary.Rows.Add(ldtr_Reminders)
            End If

        Catch ex As Exception
            ' Errors are logged without rethrowing, so a failed query leaves this group empty and
            ' the page keeps loading the others.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a detail row for each project that is due on or before the start date and is not
    ''' Canceled, Inactive or Completed. Results are narrowed to the current user's projects when
    ''' security settings require it.
    ''' </summary>
    Private Sub fp_getProjectReminder()

        Dim ls_SQL As String
        Dim ls_StartDate As String
        Dim ldtr_Reminders As DataRow
        Dim ls_ActualDueDate As String = ""
        Dim ls_DueDate As String = Today
        Dim li_RecCount As Integer
        Dim ls_ProjectID As String = ""

        Try
            ls_StartDate = Me.fs_StartDate
            ls_SQL = "SELECT ProjectID, DueDate FROM Project"
            ' For non-supervisors with security on and without project setting 14, the query joins
            ' to the user's EmployeeControl entries of ControlType 1, so only projects assigned to
            ' them are returned. Because And is not short-circuiting, the security setting is
            ' looked up even when the first part is False.
            If (Session("gs_UserID").ToUpper <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True) And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 14) Then
                ls_SQL += " INNER JOIN (SELECT ControlID FROM EmployeeControl " &
                          "WHERE ControlType = 1 AND EmployeeID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "') EC "
                ls_SQL &= " ON Project.ProjectID = EC.ControlID "
            End If
            ' The join above must be appended before this WHERE clause, and the owner filter below
            ' is appended after it, since it adds an AND term.
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    ls_SQL &= " WHERE (DueDate<='" & MakeUSDATE(CDate(ls_StartDate), False) & "' " &
                                "AND ProjectStatus <> 'Canceled' " &
                                "AND ProjectStatus <> 'Inactive' " &
                                "AND ProjectStatus <> 'Completed')"
                Case Else
                    ls_SQL &= " WHERE (DueDate<=#" & MakeUSDATE(CDate(ls_StartDate), False) & "# " &
                              "AND ProjectStatus <> 'Canceled' " &
                              "AND ProjectStatus <> 'Inactive' " &
                              "AND ProjectStatus <> 'Completed')"
            End Select

            ' Without project setting 4, a non-supervisor sees only projects whose EmployeeID is
            ' their own user ID, on top of any assignment join.
            If (Session("gs_UserID").ToUpper <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True) And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 4) Then
                ls_SQL += " AND Project.EmployeeID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "'"
            End If

            ls_SQL += " ;"
            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))
            li_RecCount = 0

            While fdr_Reader.Read
                li_RecCount += 1
                ' The trailing space means a null DueDate becomes " " rather than raising an
                ' error.
                ls_DueDate = CStr(fdr_Reader("DueDate") & " ")
                ls_ProjectID = CStr(fdr_Reader("ProjectID"))
                ' The message ends at "is due on." and the date itself is shown from column 1.
                ls_ActualDueDate = Session("gs_Project_CusLabels_0") & " " & fdr_Reader("ProjectID") & " is due on."
                ldtr_Reminders = f_dtReminderDetails.NewRow
                ldtr_Reminders(0) = ls_ActualDueDate 'Due Date Message
                ldtr_Reminders(1) = ls_DueDate  'Due Date
                ldtr_Reminders(2) = "Project"
                ldtr_Reminders(3) = ls_ProjectID
                ldtr_Reminders(4) = Session("gs_Project_CusLabels_0") & " Reminders"

                If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & ldtr_Reminders(2) & "]" & ldtr_Reminders(3) & "" & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(ldtr_Reminders)
                Else
                    li_RecCount -= 1
                End If

            End While

            'Add record to the summary dtatable
            If li_RecCount > 0 Then
                ldtr_Reminders = f_dtReminderSummary.NewRow
                ldtr_Reminders(0) = Session("gs_Project_CusLabels_0") & " Reminders"
                ldtr_Reminders(1) = Session("gs_Project_CusLabels_0") & " Reminders (" & li_RecCount & ")"
                f_dtReminderSummary.Rows.Add(ldtr_Reminders)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try

    End Sub

    ''' <summary>
    ''' Adds reminders for employee records whose next important date is on or before the start date
    ''' and whose EmpLoadReminder flag is set. Non-supervisors only see records whose ReminderFor
    ''' list names them or one of their groups.
    ''' </summary>
    Private Sub fp_getNextImpDate()
        Dim ls_SQL As String
        Dim ls_StartDate As String
        Dim ldtr_Reminders As DataRow
        Dim ls_Date As String
        Dim ls_Account As String
        Dim li_RecCount As Integer
        Dim ls_Debug As String
        Dim gb_Sub_Security As String
        Dim ldt_GroupData As DataTable
        Dim ldr_GroupData As DataRow

        'FYI: what is the next important date you ask?
        'This date is found on the entyered in an employee record.

        Try
            ls_StartDate = Me.fs_StartDate
            gb_Sub_Security = ""

            ' The filter applies to every user other than SUPERVISOR, whatever the gb_SecurityOn
            ' setting. gb_Sub_Security stays empty for a supervisor, so the WHERE clause gets no
            ' extra term.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                gb_Sub_Security = "( "
                gb_Sub_Security += " (ReminderFor LIKE '%" & Chr(254) & Replace(Session("gs_UserID") & "", "'", "''") & Chr(254) & "%') "

                ' Fetches the groups the user belongs to so that reminders aimed at a group also
                ' reach its members.
                ldt_GroupData = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT DISTINCT EGID FROM EmployeeGroupDetail WHERE EmployeeID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "';", True)

                If ldt_GroupData.Rows.Count > 0 Then
                    For Each ldr_GroupData In ldt_GroupData.Rows
                        ' Group entries in ReminderFor are matched with Chr(251) after the
                        ' Chr(254) delimiter, which keeps a group ID from matching a user ID with
                        ' the same text.
                        gb_Sub_Security += " OR (ReminderFor LIKE '%" & Chr(254) & Chr(251) & Replace(ldr_GroupData("EGID") & "", "'", "''") & Chr(254) & "%') "
                    Next
                End If

                ' The fragment ends in ") AND " so it can be spliced directly before the date
                ' comparison inside the WHERE parenthesis.
                gb_Sub_Security += " ) AND "
            End If

            ls_SQL = "SELECT EmployeeId, EmpNextImpDate, isSub " &
                "FROM Employee " &
                "WHERE (" & gb_Sub_Security & "EmpNextImpDate "

            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' This branch formats the date with gf_ConvertDateToISOFormat rather than
                    ' MakeUSDATE, unlike the other provider branch.
                    ls_SQL &= "<= '" & gf_ConvertDateToISOFormat(CDate(ls_StartDate)) & "') "
                    ls_SQL &= " AND (EmpLoadReminder <> 0);"
                Case Else
                    ls_SQL &= "<= #" & MakeUSDATE(CDate(ls_StartDate), False) & "#) "
                    ls_SQL &= " AND (EmpLoadReminder <> 0);"
            End Select

            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))
            'Get reminder entries for dates are past or the current date
            While fdr_Reader.Read
                li_RecCount = li_RecCount + 1
                ldtr_Reminders = f_dtReminderDetails.NewRow

                Dim ls_ID As String
                ls_ID = CStr(fdr_Reader("EmployeeID") & "")
                Dim ls_AmountText As String = " Reminder - Next important date for " & ls_ID & ""
                ls_Account = CStr(fdr_Reader("EmpNextImpDate")) & ""

                If fdr_Reader("isSub") = 0 Then
                    ' The "-R" suffix gives these reminders dismissal keys separate from the
                    ' vendor reminders, so dismissing one kind leaves the other for the same ID
                    ' showing.
                    ls_Date = "Employee-R"
                Else
                    ls_Date = "Vendor-R"
                End If

                Dim ls_EMPID As String = CStr(fdr_Reader("EmployeeID") & "")
                ls_Debug = ls_AmountText & vbTab & ls_Account & vbTab & ls_Date & vbTab & ls_EMPID

                ldtr_Reminders(0) = ls_AmountText    'Next Important Date description
                ldtr_Reminders(1) = ls_Account    'Next Important Date
                ldtr_Reminders(2) = ls_Date        'Vendor
                ldtr_Reminders(3) = ls_EMPID     'Vendor ID
                ldtr_Reminders(4) = "Important Dates"

                If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & ldtr_Reminders(2) & "]" & ldtr_Reminders(3) & "" & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(ldtr_Reminders)
                Else
                    li_RecCount = li_RecCount - 1
                End If

            End While

            'Add record to the summary dtatable
            If li_RecCount > 0 Then
                ldtr_Reminders = f_dtReminderSummary.NewRow
                ldtr_Reminders(0) = "Important Dates"
                ldtr_Reminders(1) = "Important Dates (" & li_RecCount & ")"
                f_dtReminderSummary.Rows.Add(ldtr_Reminders)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try

    End Sub

    ''' <summary>
    ''' Produces at most one detail row summarising invoices that are marked to send, not drafts,
    ''' numbered and not yet linked to a payment, with their count and total amount.
    ''' </summary>
    Private Sub fp_getUnprintedInv()

        Dim ls_SQL As String
        Dim ldtr_Reminders As DataRow
        Dim ldt_Amount As Double = 0.00
        Dim ls_Amount As String
        Dim ls_Date As String
        Dim ls_Account As String
        Dim li_RecCount As Integer = 0
        Dim ls_Debug As String
        Dim lb_SubSec As Boolean = True

        Try

            ' BAS and LITE flavors skip the InvoiceReview setting 11 check and are never
            ' restricted to assigned projects.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                lb_SubSec = True
            Else
                lb_SubSec = gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 11)
            End If

            ' Grouping by TransactionInvNum below makes each result row one invoice total, so
            ' counting rows counts invoices.
            ls_SQL = "SELECT Sum(TransactionTable.TransactionInvBillAmt) AS cAmount "

            If (lb_SubSec = False And Session("gb_SecurityOn") = True) And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then

                ' The first join is parenthesised so that the optional Project join below can
                ' follow it, which Access/Jet syntax requires for more than one INNER JOIN.
                ls_SQL &= " FROM (TransactionTable "
                ls_SQL &= " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "') EC "
                ls_SQL &= " ON TransactionTable.ProjectID = EC.ControlID "
                ls_SQL &= " )"

            Else

                ls_SQL &= " FROM TransactionTable "

            End If

            ' Without InvoiceReview setting 5, a non-supervisor only sees invoices on projects
            ' whose EmployeeID is their own; the WHERE then ends in AND so the fixed conditions
            ' can follow.
            If (Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR") AndAlso Not gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 5) Then
                ls_SQL &= " INNER JOIN (SELECT ProjectID AS PID, EmployeeID as EID FROM Project) AS Prj ON TransactionTable.ProjectID = Prj.PID "
                ls_SQL &= " WHERE EID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "' AND "
            Else
                ls_SQL &= " WHERE "
            End If

            ls_SQL &= " (((TransactionTable.TransactionInvSendBillFlag)='Y') AND "
            ls_SQL &= "((TransactionTable.IsDraft)=0 Or (TransactionTable.IsDraft) Is Null) AND "
            ls_SQL &= "((TransactionTable.TransactionInvNum)<>'0') AND ((TransactionTable.PayID) Is Null)) "
            ls_SQL &= "GROUP BY TransactionTable.TransactionInvNum;"
            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))

            ' Example: invoices totalling 100, 250.5 and 49.5 give li_RecCount 3 and ldt_Amount
            ' 400, and the message reads " You have 3 unposted Invoices".
            While fdr_Reader.Read
                li_RecCount = li_RecCount + 1
                ldt_Amount = ldt_Amount + fdr_Reader(0)
            End While
            fdr_Reader.Close()

            If li_RecCount > 0 Then
                ldtr_Reminders = f_dtReminderDetails.NewRow
                Dim ls_RecCount As String = CStr(li_RecCount)
                Dim ls_AmountText As String = " You have " & ls_RecCount & " unposted Invoices"
                ls_Account = ls_RecCount
                ls_Amount = CStr(ldt_Amount)


                ' For this reminder type, column 1 holds the formatted total rather than a date.
                ls_Amount = Format(ls_Amount, "Currency")

                ls_Date = "Invoice"
                Dim ls_EMPID As String = ls_RecCount
                ls_Debug = ls_AmountText & vbTab & ls_Amount & vbTab & ls_Date & vbTab & ls_EMPID

                ldtr_Reminders(0) = ls_AmountText
                ldtr_Reminders(1) = ls_Amount     'Amount
                ldtr_Reminders(2) = ls_Date
                ldtr_Reminders(3) = ls_Account
                ldtr_Reminders(4) = "Unposted Invoices"


                ' The dismissal key uses the invoice count as its ID, so a dismissed invoice
                ' reminder comes back once the number of unposted invoices changes.
                If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & ls_Date & "]" & ls_Account & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(ldtr_Reminders)
                Else
                    ' Setting the count to zero suppresses the summary row when the single detail
                    ' row was dismissed.
                    li_RecCount = 0
                End If
            End If

            'Add record to the summary dtatable
            If li_RecCount > 0 Then
                ldtr_Reminders = f_dtReminderSummary.NewRow
                ldtr_Reminders(0) = "Unposted Invoices"
                ldtr_Reminders(1) = "Unposted Invoices (" & li_RecCount & ")"
                f_dtReminderSummary.Rows.Add(ldtr_Reminders)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try

    End Sub
#End Region

End Class
