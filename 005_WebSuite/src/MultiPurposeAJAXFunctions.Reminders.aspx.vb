Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Data
Imports System.Data.OleDb.OleDbDataReader
Imports System.Data.OleDb.OleDbCommand
Imports System.Data.OleDb.OleDbConnection
Imports System.Data.OleDb.OleDbException
Imports System.Data.OleDb
Imports System.Math
Imports System.IO.StringWriter
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpServerUtility
Imports System.Text.RegularExpressions
Imports System.Data.DataRow
Imports BridgeInterfaceWS2017
Imports System.Net.Mail

Partial Class MultiPurposeAJAXFunctions
    Inherits BasePage

#Region "Reminder"

    ''' <summary>
    ''' Builds the reminder tree for the signed-in user starting at pDateFrom. Each section runs in
    ''' its own Try, so a failing query is logged and only that section is missing. liReminderTotal
    ''' counts sections, not rows: five late tasks in one folder add 1.
    ''' </summary>
    Private Sub fp_getReminder(ByVal pDateFrom As Date)
        ' Each section rebuilds lsSQL from scratch with a plain assignment before appending to it,
        ' so no text from an earlier section's query carries over into the next one.
        Dim lsSQL As String = ""
        ' One reader serves every section in turn. A section reassigns it for its own query,
        ' closes it after its loop, and most sections close it again in their Finally. The outer
        ' Finally closes it once more at the end.
        Dim lrdDatareader As System.Data.IDataReader = Nothing
        Dim liReminderTotal As Integer = 0
        ' Holds the whole HTML tree that is written back. It gets its opening list tag inside the
        ' first section, and each section that finds rows appends one folder item to it.
        Dim llReminderDetail As String = ""
        ' Reset at the start of each section and counted up once per row read. A section writes
        ' its folder only when this is above zero.
        Dim liDateTotal As Integer = 0
        ' Collects the employee reminder items; it is wrapped in the first folder's list only when
        ' at least one row was read.
        Dim lsDetail As String = ""
        ' First collects project IDs, each followed by ", ", and is then replaced by the finished
        ' sentence for the due-today folder.
        Dim lsDueTodayList As String = ""
        ' Item buffer reused by the retainer, billing, invoice, draft, purchase order, bill and
        ' PTO sections. Each of them resets it to "<ul>" before reading.
        Dim lsLateList As String
        Dim lsDateOnlyList As String
        ' Item buffer for the important-date section, closed with "</ul></li>" only when that
        ' folder is written.
        Dim lsOut As String
        ' Pass index for the late to-do loop: 0 for own tasks, 1 for tasks assigned by others, 2
        ' for tasks on projects the user manages.
        Dim liCount As Integer
        ' Holds the user's group IDs while a ReminderFor filter is being built. It is released
        ' once the filter text is complete.
        Dim ldtData As DataTable
        Dim ldrData As DataRow
        ' Single quotes are doubled so the ID can sit inside the quoted SQL literals below; a'b
        ' becomes a''b.
        Dim lsUserIDSql As String = Replace(Session("gs_UserID") & "", "'", "''")

        ' The outer Try only catches failures outside the inner section blocks. Each inner block
        ' logs its own exception and lets the following sections run.
        Try
            ' Employee reminder section: rows addressed to the user or to one of the user's
            ' groups, dated on or after pDateFrom and switched on.
            Try
                ' SUPERVISOR gets every active employee reminder, with no ReminderFor filter.
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                    ' ReminderFor holds IDs each wrapped in Chr(254) on both sides, so matching
                    ' the delimiters as well finds the whole ID only. User AB does not match an
                    ' entry for ABC. Group entries carry Chr(251) right after the opening
                    ' delimiter, which keeps a group ID apart from a user ID with the same text.
                    lsSQL = "SELECT EmpReminderDate,  EmpReminderMessage, IsSub, EmployeeID FROM Employee WHERE ((ReminderFor  LIKE '%" & Chr(254) & lsUserIDSql & Chr(254) & "%') "
                    ' Looks up every group the user belongs to. DISTINCT keeps a group listed
                    ' twice for the user from adding the same OR clause twice.
                    ldtData = gf_GetDataTable2(Session("cnGlobal"), "SELECT DISTINCT EGID FROM EmployeeGroupDetail WHERE EmployeeID = '" & lsUserIDSql & "';", True)
                    ' With no groups, the filter keeps only the user's own ReminderFor clause.
                    If ldtData.Rows.Count > 0 Then

                        ' Each group adds one OR alternative inside the parenthesis opened after
                        ' WHERE. For groups G1 and G2 the filter becomes (user clause) OR (G1
                        ' clause) OR (G2 clause), so a reminder aimed at either group matches.
                        For Each ldrData In ldtData.Rows
                            lsSQL = lsSQL & " OR (ReminderFor LIKE '%" & Chr(254) & Chr(251) & Replace(ldrData("EGID") & "", "'", "''") & Chr(254) & "%') "
                        Next
                    End If
                    ' This closes the parenthesis opened after WHERE and opens the date test; the
                    ' provider-specific text below closes it.
                    lsSQL = lsSQL & ") AND( EmpReminderDate "
                    ' Dropped here so the next section starts its own group lookup.
                    ldtData = Nothing
                Else
                    ' The supervisor text opens the same date parenthesis that the
                    ' provider-specific text below closes, so both branches end in the same shape.
                    lsSQL = "SELECT EmpReminderDate,  EmpReminderMessage, IsSub, EmployeeID FROM Employee WHERE ( EmpReminderDate "
                End If

                ' Jet takes date literals between # signs; the other providers get the same date
                ' text in single quotes.
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ' Completes the filter as ") AND( EmpReminderDate >=#date#) " after the user
                    ' and group alternatives, so the date test applies to every alternative at
                    ' once.
                    lsSQL = lsSQL & ">=#" & MakeUSDATE(pDateFrom, False) & "#) "
                Else
                    lsSQL = lsSQL & ">= '" & MakeUSDATE(pDateFrom, False) & "') "
                End If
                ' Only employees whose reminder switch is non-zero are read. The semicolon ends
                ' the statement text.
                lsSQL = lsSQL & " AND (EmpReminderOnOff <> 0);"

                'do not cache this reminder. So we can keep track of reminder changes
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))

                ' Starts the nested item list; the folder text below closes it with "</ul></li>".
                lsDetail = "<ul>"
                ' liIsSub and lsRemind are overwritten on each row, so after the loop they hold
                ' the last row's values, which feed the folder header.
                Dim liIsSub As System.Int32 = 0
                Dim lsRemind As String = ""
                liDateTotal = 0
                ' Opens the outer list that every later section appends its folder to; the closing
                ' "</ul>" is added after the last section.
                llReminderDetail = "<ul id='browser' class='treeview-gray'>"

                ' Each row adds one file item, with the ID and message HTML-encoded and the date
                ' written as the provider returns it.
                While lrdDatareader.Read = True

                    ' IsSub of 0 picks the employee label; any other value picks the vendor label.
                    lsDetail = lsDetail & "<li><span class='file'>" & IIf(lrdDatareader.Item("IsSub") = 0, Session("gs_Employee_CusLabels_0"), Session("VNDRCustonLabel")) & " (" & HttpUtility.HtmlEncode(lrdDatareader.Item("EmployeeID") & "") & ") Reminder dated " & lrdDatareader.Item("EmpReminderDate") & " : " & HttpUtility.HtmlEncode(lrdDatareader.Item("EmpReminderMessage") & "") & "</span></li>"

                    ' Counts rows, so the folder header can say, for example, "You have 3
                    ' reminder(s)" after three rows.
                    liDateTotal = liDateTotal + 1
                    liIsSub = lrdDatareader.Item("IsSub")
                    lsRemind = lrdDatareader.Item("EmpReminderDate") & ""

                End While
                ' Closed right after the loop so the connection is free before the HTML is built;
                ' the Finally closes it again.
                gp_CloseReader(lrdDatareader)
                ' With zero rows, neither the folder nor lsDetail is added, and the section does
                ' not count toward liReminderTotal.
                If liDateTotal > 0 Then
                    ' The folder header uses IsSub and the date of the last row read only; earlier
                    ' rows show only in the list.
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & IIf(liIsSub = 0, Session("gs_Employee_CusLabels_0"), Session("VNDRCustonLabel")) & " Reminder dated " & lsRemind & " :  You have " & liDateTotal & " reminder(s)</span>" & lsDetail & "</ul></li>"
                    ' One folder adds one to the section count, however many rows it holds.
                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                ' The exception is logged and control falls through to the Finally, and then to
                ' the next section.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                ' Closing here as well covers a read that throws before the close after the loop
                ' runs.
                gp_CloseReader(lrdDatareader)

            End Try

            ' Important-date section: it builds the same user and group ReminderFor filter as the
            ' first section, but tests EmpNextImpDate and the EmpLoadReminder switch.
            Try
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                    ' Same delimiter matching as the first section: Chr(254) on both sides of the
                    ' user ID, and Chr(254) plus Chr(251) for group IDs.
                    lsSQL = "SELECT EmpNextImpDate, IsSub, EmployeeID FROM Employee WHERE ((ReminderFor  LIKE '%" & Chr(254) & lsUserIDSql & Chr(254) & "%') "
                    ldtData = gf_GetDataTable2(Session("cnGlobal"), "SELECT DISTINCT EGID FROM EmployeeGroupDetail WHERE EmployeeID = '" & lsUserIDSql & "';", True)
                    If ldtData.Rows.Count > 0 Then

                        For Each ldrData In ldtData.Rows
                            lsSQL = lsSQL & " OR (ReminderFor LIKE '%" & Chr(254) & Chr(251) & Replace(ldrData("EGID") & "", "'", "''") & Chr(254) & "%') "
                        Next
                    End If
                    ' Closes the user and group alternatives and opens the date parenthesis, which
                    ' the provider text below closes.
                    lsSQL = lsSQL & ") AND( EmpNextImpDate "
                    ldtData = Nothing
                Else
                    ' The supervisor sees the important dates of all employees and gets no
                    ' ReminderFor filter.
                    lsSQL = "SELECT EmpNextImpDate, IsSub, EmployeeID FROM Employee WHERE ( EmpNextImpDate "
                End If

                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    lsSQL = lsSQL & ">=#" & MakeUSDATE(pDateFrom, False) & "#) "
                Else
                    lsSQL = lsSQL & ">= '" & MakeUSDATE(pDateFrom, False) & "') "
                End If

                ' Only employees with a non-zero EmpLoadReminder flag are listed.
                lsSQL = lsSQL & " AND (EmpLoadReminder <> 0);"
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                ' The matching </ul> is added only when the folder is written; with no rows this
                ' text is dropped.
                lsOut = "<ul>"
                lsDateOnlyList = ""
                liDateTotal = 0
                While lrdDatareader.Read = True
                    ' A Null EmpNextImpDate fails the >= test in SQL and never reaches this row,
                    ' so CDate receives a date value. The date is shown in short date form.
                    lsOut = lsOut & "<li><span class='file'>" & HttpUtility.HtmlEncode(lrdDatareader.Item("EmployeeID") & "") & " Important Date Reminder : Next important date for you  is " & CDate(lrdDatareader.Item("EmpNextImpDate")).ToShortDateString & "</span></li>"

                    liDateTotal = liDateTotal + 1

                End While
                ' The header counts rows: two employees with upcoming dates give "You have 2
                ' important date reminder(s)".
                If liDateTotal > 0 Then

                    llReminderDetail = llReminderDetail & "<li><span class='folder'>Important Date Reminder :  You have " & liDateTotal & " important date reminder(s)</span>" & lsOut & "</ul></li>"
                    liReminderTotal = liReminderTotal + 1
                End If
                ' The reader is closed after the folder is built; the Finally repeats the close in
                ' case the loop threw.
                gp_CloseReader(lrdDatareader)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try

            ' Project due-date section: projects due exactly on pDateFrom that are still open,
            ' narrowed by the project security settings for non-supervisors.
            Try

                ' Starts bare, so the optional EmployeeControl join can go between the table name
                ' and the WHERE.
                lsSQL = "SELECT ProjectID FROM Project "

                ' And binds tighter than AndAlso, so the security setting is looked up for every
                ' non-supervisor, even with security off. With project setting 14 off, only
                ' projects granted through EmployeeControl (ControlType 1) are kept.
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 14) Then
                    ' The inner join keeps only projects whose ID appears as a ControlID for this
                    ' user with ControlType 1; a project with no such row is dropped.
                    lsSQL = lsSQL & " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeID = '" & lsUserIDSql & "') EC "
                    lsSQL = lsSQL & " ON Project.ProjectID = EC.ControlID "
                End If
                ' Equality on DueDate, so a project due the day before pDateFrom is not listed
                ' here.
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ' Only projects due exactly on pDateFrom, and not Canceled, Inactive or
                    ' Completed, are listed.
                    lsSQL = lsSQL & " WHERE (DueDate=#" & MakeUSDATE(pDateFrom, False) & "# AND ProjectStatus <> 'Canceled' AND ProjectStatus <> 'Inactive' AND ProjectStatus <> 'Completed') "
                Else
                    lsSQL = lsSQL & " WHERE (DueDate='" & MakeUSDATE(pDateFrom, False) & "' AND ProjectStatus <> 'Canceled' AND ProjectStatus <> 'Inactive' AND ProjectStatus <> 'Completed') "
                End If

                ' With project setting 4 off, only projects whose EmployeeID is the user are kept.
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 4) Then
                    ' Appended after the closing parenthesis of the WHERE, so it is ANDed with the
                    ' whole due-date and status condition.
                    lsSQL = lsSQL & " AND Project.EmployeeID = '" & lsUserIDSql & "'"
                End If
                ' Each matching project ID is HTML-encoded and added to the comma list.
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                liDateTotal = 0
                While lrdDatareader.Read = True
                    lsDueTodayList = lsDueTodayList & HttpUtility.HtmlEncode(lrdDatareader.Item("ProjectID") & "") & ", "
                    liDateTotal = liDateTotal + 1
                End While
                ' Closed before the string work below, which needs no reader.
                gp_CloseReader(lrdDatareader)


                ' With no projects, the section adds nothing and lsDueTodayList stays empty.
                If liDateTotal > 0 Then
                    ' Trim drops the last space and Substring the last comma: "P1, P2, " becomes
                    ' "P1, P2".
                    lsDueTodayList = lsDueTodayList.Trim.Substring(0, lsDueTodayList.Trim.Length - 1)
                    If liDateTotal = 1 Then
                        ' One project takes the singular wording; more take the label with "s"
                        ' appended.
                        lsDueTodayList = liDateTotal & " " & Session("gs_Project_CusLabels_0") & " [" & lsDueTodayList & "] is due today."
                    Else
                        lsDueTodayList = liDateTotal & " " & Session("gs_Project_CusLabels_0") & "s [" & lsDueTodayList & "] are due today."
                    End If
                    ' The folder carries the sentence in its span and has no child list, so it
                    ' ends with "</li>" alone and no "</ul>".
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & Session("gs_Project_CusLabels_0") & " Due Date Reminder : " & lsDueTodayList & "</span></li>"

                    ' Counts as one section whether one project or many are due.
                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)

            End Try


            ' Minimum retainer section: it lists projects whose available retainer is below their
            ' MinimumRetainer.
            Try
                ' Available retainer is Received minus Applied. Received sums
                ' TransactionPayAmtApplied on rows with invoice number '0', leaving out the
                ' {CLIENT RETAINER} project. Applied sums PRA over all rows of the project. For
                ' example, received 1000 and applied 700 leave 300, so a minimum of 500 lists the
                ' project.
                lsSQL = "SELECT ProjectID, Project.MinimumRetainer, (Received - Applied) AS RetainerAvailable From (Project LEFT JOIN"
                ' Project is LEFT JOINed to the receipt totals, so projects with no retainer
                ' receipts still reach the WHERE with Received and Applied Null.
                lsSQL = lsSQL & " (SELECT * FROM "
                lsSQL = lsSQL & " (SELECT ProjectID AS P1, SUM(TransactionTable.TransactionPayAmtApplied) AS Received "
                lsSQL = lsSQL & " FROM TransactionTable WHERE TransactionTable.TransactionInvNum='0' And ProjectID <>'{CLIENT RETAINER}' "
                lsSQL = lsSQL & " GROUP BY TransactionTable.ProjectID) AS RetainerReceived "
                lsSQL = lsSQL & " LEFT JOIN "
                ' Inside Q1, receipts are LEFT JOINed to applied totals, so a project with
                ' receipts but no applied rows has Applied Null.
                lsSQL = lsSQL & " (SELECT ProjectID AS P2, SUM(TransactionTable.PRA) AS Applied "
                lsSQL = lsSQL & " FROM TransactionTable "
                lsSQL = lsSQL & " GROUP BY TransactionTable.ProjectID) AS RetainerPaid "
                lsSQL = lsSQL & " ON RetainerReceived.P1 = RetainerPaid.P2"
                ' The outer parentheses close the first join as a group, so the optional
                ' EmployeeControl join can follow it directly.
                lsSQL = lsSQL & " ) Q1 ON Project.ProjectID = Q1.P1)"

                ' Added between the join group and the WHERE, so the retainer test below runs only
                ' on controlled projects.
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 14) Then
                    lsSQL = lsSQL & "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeID = '" & lsUserIDSql & "') EC "
                    lsSQL = lsSQL & "ON Project.ProjectID = EC.ControlID "
                End If
                ' With received 1000, applied 700 and a minimum of 500, 500 > 300 is false and the
                ' project is not listed; a minimum of 400 would list it.
                lsSQL = lsSQL & " WHERE (Project.MinimumRetainer > (Received - Applied) "
                ' When a project has no receipts, or nothing applied, Received - Applied is NULL.
                ' A comparison with NULL is never true, so the first test drops such projects.
                ' This second test brings them back whenever a positive minimum is set.
                lsSQL = lsSQL & " OR (Project.MinimumRetainer > 0 AND (Received - Applied) IS NULL)) "


                ' Appended after the closing parenthesis of the retainer test, so it ANDs with
                ' both retainer alternatives.
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 4) Then
                    lsSQL = lsSQL & " AND Project.EmployeeID = '" & lsUserIDSql & "'"
                End If

                lsSQL = lsSQL & " ;"
                liDateTotal = 0
                lsLateList = "<ul>"
                ' Each row becomes one file item showing the minimum and the available amount.
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    ' A missing minimum or available amount prints as 0.
                    lsLateList = lsLateList & "<li><span class='file'>Minimum Retainer Reminder for " & Session("gs_Project_CusLabels_0") & ": " & HttpUtility.HtmlEncode(lrdDatareader.Item("ProjectID") & "") & " Minimum Retainer/Available Retainer: " & FormatCurrency(If(lrdDatareader.Item("MinimumRetainer") Is System.DBNull.Value, 0, lrdDatareader.Item("MinimumRetainer")),
                    gs_DecimalPlaces) & "/" & FormatCurrency(If(lrdDatareader.Item("RetainerAvailable") Is System.DBNull.Value, 0, lrdDatareader.Item("RetainerAvailable")), gs_DecimalPlaces) & "</span></li>"

                End While
                ' Closed before the folder is built; the Finally closes it again.
                gp_CloseReader(lrdDatareader)
                If liDateTotal > 0 Then
                    ' The header gives the row count, such as "You have 2 Minimum Retainer
                    ' Reminder".
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & Session("gs_Project_CusLabels_0") & " Minimum Retainer Reminder : You have " & liDateTotal & " Minimum Retainer Reminder  </span>" & lsLateList & "</ul></li>"

                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)

            End Try
            ' Billing schedule section: it lists schedule lines not yet processed and totals their
            ' amounts. It applies no user or security filter.
            Try

                'get the total amount of date billscheduledetail from earlier than pDateFrom to Now

                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ' Jet uses DISTINCTROW; other providers take the plain column list.
                    lsSQL = "SELECT DISTINCTROW BSDCounter,  "
                Else
                    ' The same columns follow in both branches; only the leading keyword differs.
                    lsSQL = "SELECT BSDCounter, "
                End If
                lsSQL = lsSQL & " BSDAmount, ProjectID "
                lsSQL = lsSQL & " FROM BillingScheduleDetail"
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ' The OR below sits outside this group: rows with a Null status need a date on
                    ' or before pDateFrom, while rows whose status is anything other than 'P' are
                    ' listed at any date. A Null row dated next month is left out, but a row with
                    ' status 'X' dated next month is listed.
                    lsSQL = lsSQL & " WHERE (((BillingScheduleDetail.BSDDate)<= #" & MakeUSDATE(pDateFrom, False) & "#) AND"
                Else
                    lsSQL = lsSQL & " WHERE (((BillingScheduleDetail.BSDDate)<= '" & MakeUSDATE(pDateFrom, False) & "') AND"
                End If
                ' Null status is tested with Is Null, because <>'P' is not true for a Null status.
                lsSQL = lsSQL & " ((BillingScheduleDetail.BSDStatus) Is Null)) OR "
                lsSQL = lsSQL & " (((BillingScheduleDetail.BSDStatus)<>'P'));"

                ' Declared inside this Try, so the total starts at zero and belongs to this
                ' section only.
                Dim ldAmount As Double = 0.0
                liDateTotal = 0
                lsLateList = "<ul>"
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                ' Each line adds its BSDAmount to the running Double. The item shows the currency
                ' symbol and the raw amount, with no formatting.
                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    ' The total is a Double, printed without currency formatting in the folder
                    ' header.
                    ldAmount = ldAmount + lrdDatareader.Item("BSDAmount")
                    lsLateList = lsLateList & "<li><span class='file'>Process Invoice for " & HttpUtility.HtmlEncode(lrdDatareader.Item("ProjectID") & "") & " :   Amount " & gs_decCurrSym & " " & lrdDatareader.Item("BSDAmount") & "</span></li>"

                End While
                ' Closed before the folder is built; the Finally repeats the close.
                gp_CloseReader(lrdDatareader)

                If liDateTotal > 0 Then
                    ' Two lines of 100 and 250.5 give "You have 2 invoices worth " followed by the
                    ' currency symbol and 350.5.
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>Billing Reminder :  You have " & liDateTotal & " invoices worth " & gs_decCurrSym & ldAmount & " </span>" & lsLateList & "</ul></li>"

                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)

            End Try

            ' Unposted invoice section: it groups sent, non-draft, unpaid transaction lines by
            ' invoice number.
            Try
                'Get the amount needs to be made milestons/billing schedule for 1 month bill date from earlier than pDateFrom to Now

                Dim ldAmount As Double = 0.0
                ' ldAmount sums the invoice totals but is not shown in this section's output.
                liDateTotal = 0
                lsLateList = "<ul>"

                ' Grouped by invoice number, so each row is one invoice, and its amount is the sum
                ' of that invoice's lines. Only sent, non-draft rows with a real invoice number
                ' (not '0') and no PayID count.
                lsSQL = "SELECT Sum(TransactionTable.TransactionInvBillAmt) AS cAmount, TransactionTable.TransactionInvNum "
                ' The join is wrapped in parentheses so that a second INNER JOIN (Prj) can follow
                ' it directly.
                If Session("gs_UserID").ToUpper() <> "SUPERVISOR" AndAlso Session("gb_SecurityOn") = True And Not gf_GetSingleSecuritySetting(SecurityModuleID.Project, 14) Then
                    lsSQL = lsSQL & " FROM (TransactionTable "
                    lsSQL = lsSQL & " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & lsUserIDSql & "') EC "
                    lsSQL = lsSQL & " ON TransactionTable.ProjectID = EC.ControlID "
                    lsSQL = lsSQL & " )"
                Else
                    ' Without the EmployeeControl filter, lines for all projects are grouped.
                    lsSQL = lsSQL & " FROM TransactionTable "
                End If
                ' With InvoiceReview setting 5 off, only invoices on projects the user manages are
                ' counted.
                If (Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR") AndAlso Not gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 5) Then
                    '## For support case no. 677
                    lsSQL = lsSQL & " INNER JOIN (SELECT ProjectID AS PID, EmployeeID as EID FROM Project) AS Prj ON TransactionTable.ProjectID = Prj.PID "
                    ' The WHERE begins with the manager test and ends in AND, so the shared
                    ' conditions below follow either branch.
                    lsSQL = lsSQL & " WHERE EID = '" & lsUserIDSql & "' AND "
                Else
                    ' The open WHERE leads straight into the shared conditions.
                    lsSQL = lsSQL & " WHERE "
                End If

                lsSQL = lsSQL & " (((TransactionTable.TransactionInvSendBillFlag)='Y') AND "
                lsSQL = lsSQL & "((TransactionTable.IsDraft)=0 Or (TransactionTable.IsDraft) Is Null) AND "
                lsSQL = lsSQL & "((TransactionTable.TransactionInvNum)<>'0') AND ((TransactionTable.PayID) Is Null)) "
                lsSQL = lsSQL & "GROUP BY TransactionTable.TransactionInvNum;"

                ' Each row is one invoice; invoice 1001 with lines of 40 and 60 comes back as a
                ' single row with cAmount 100.
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                liDateTotal = 0
                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    ldAmount = ldAmount + lrdDatareader.Item("cAmount")
                    lsLateList = lsLateList & "<li><span class='file'>Unposted invoices for " & HttpUtility.HtmlEncode(lrdDatareader.Item("TransactionInvNum") & "") & " :   Amount " & gs_decCurrSym & " " & lrdDatareader.Item("cAmount") & "</span></li>"
                End While
                gp_CloseReader(lrdDatareader)

                ' IIf picks the plural: one row reads "1 unposted invoice", three rows read "3
                ' unposted invoices".
                If liDateTotal > 0 Then
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "Invoice Reminder : You have " & liDateTotal & " unposted invoice" & IIf(liDateTotal = 1, "", "s") & "</span>" & lsLateList & "</ul></li>"

                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)

            End Try
            ' Draft invoice section: unpaid transaction lines marked as draft, grouped by invoice
            ' number.
            Try

                ' The draft total is summed per row but is not shown in the output.
                Dim ldDraftAmount As Double = 0.0
                liDateTotal = 0
                lsLateList = "<ul>"
                ' Every branch below assigns this variable, so the starting value never reaches
                ' the join test.
                Dim blnUsingEmployeeControl As Boolean = True
                ' A True value here means the EmployeeControl join below is left out. That holds
                ' for BAS and LITE and whenever giIR_SkipEmployeeControl is set.
                If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                    blnUsingEmployeeControl = True
                ElseIf Session("giIR_SkipEmployeeControl") = True Then
                    blnUsingEmployeeControl = True
                Else
                    blnUsingEmployeeControl = False
                End If

                lsSQL = "SELECT Sum(TransactionTable.TransactionInvBillAmt) AS cAmount,TransactionTable.TransactionInvNum "
                ' The EmployeeControl join is added only when the variable is False, security is
                ' on and the user is not SUPERVISOR.
                If blnUsingEmployeeControl = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                    lsSQL = lsSQL & " FROM (TransactionTable "
                    lsSQL = lsSQL & " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & lsUserIDSql & "') EC "
                    lsSQL = lsSQL & " ON TransactionTable.ProjectID = EC.ControlID "
                    lsSQL = lsSQL & " )"
                Else
                    lsSQL = lsSQL & " FROM TransactionTable "
                End If

                ' This block narrows by project manager when AllowRUDAllEmpData_IR is 0, whereas
                ' the unposted block uses InvoiceReview setting 5.
                If (Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR") AndAlso Session("AllowRUDAllEmpData_IR") = 0 Then
                    lsSQL = lsSQL & " INNER JOIN (SELECT ProjectID AS PID, EmployeeID as EID FROM Project) AS Prj ON TransactionTable.ProjectID = Prj.PID "
                    lsSQL = lsSQL & " WHERE EID = '" & lsUserIDSql & "' AND "
                Else
                    lsSQL = lsSQL & " WHERE "
                End If
                ' Only IsDraft = -1 counts as draft; rows with 0 or Null are the ones the unposted
                ' block above picks up.
                lsSQL = lsSQL & "TransactionTable.IsDraft=-1 AND "
                lsSQL = lsSQL & " TransactionTable.PayID Is Null "
                ' Grouping by invoice number makes the count below a count of draft invoices, not
                ' of lines.
                lsSQL = lsSQL & "GROUP BY TransactionTable.TransactionInvNum;"

                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                liDateTotal = 0
                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    ldDraftAmount = ldDraftAmount + lrdDatareader.Item("cAmount")
                    lsLateList = lsLateList & "<li><span class='file'>Draft Invoice for " & HttpUtility.HtmlEncode(lrdDatareader.Item("TransactionInvNum") & "") & " :   Amount " & gs_decCurrSym & " " & lrdDatareader.Item("cAmount") & "</span></li>"
                End While
                gp_CloseReader(lrdDatareader)
                If liDateTotal > 0 Then
                    ' The plural works the same way as for unposted invoices: "1 Draft Invoice",
                    ' "2 Draft Invoices".
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "Draft Invoice Reminder : You have " & liDateTotal & " Draft Invoice" & IIf(liDateTotal = 1, "", "s") & "</span>" & lsLateList & "</ul></li>"

                    liReminderTotal = liReminderTotal + 1
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

            ' Purchase order section: orders with ApprovalStatus 1 whose approver is this user,
            ' with no date filter.
            Try
                'get purchase order waiting for approval
                lsSQL = "SELECT PONumber, VendorID "
                lsSQL = lsSQL & " FROM PurchaseOrder"
                ' Unlike the sections above, the supervisor gets no special branch here; the
                ' approver must match the ID exactly.
                lsSQL = lsSQL & " WHERE ApprovalStatus= 1 AND  ApprovedBy = '" & lsUserIDSql & "'"

                liDateTotal = 0
                lsLateList = "<ul>"
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))

                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    ' The order number and vendor ID are HTML-encoded; the label comes from the
                    ' session unencoded.
                    lsLateList = lsLateList & "<li><span class='file'>" & Session("PurchaseOrder_CustomLabel") & " No. " & HttpUtility.HtmlEncode(lrdDatareader.Item("PONumber") & "") & " for " & HttpUtility.HtmlEncode(lrdDatareader.Item("VendorID") & "") & " waiting for your approval " & "</span></li>"
                End While
                gp_CloseReader(lrdDatareader)
                If liDateTotal > 0 Then
                    ' The count is followed directly by the label with no space between them, then
                    ' " (s)".
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & Session("PurchaseOrder_CustomLabel") & " Reminder : " & liDateTotal & Session("PurchaseOrder_CustomLabel") & " (s) waiting for your approval  </span>" & lsLateList & "</ul></li>"
                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try

            ' Vendor bill section: bills in approval status 1 or 3 waiting on this user.
            Try
                'get bill waiting for approval
                lsSQL = "SELECT BillNumber, VendorID "
                lsSQL = lsSQL & " FROM VendorBill"
                ' The parentheses keep the OR between the two statuses from escaping the
                ' ApprovedBy test.
                lsSQL = lsSQL & " WHERE (ApprovalStatus=1 or ApprovalStatus = 3) AND  ApprovedBy = '" & lsUserIDSql & "'"

                liDateTotal = 0
                lsLateList = "<ul>"
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))

                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    lsLateList = lsLateList & "<li><span class='file'>" & Session("VNDRCustonLabel") & " Bill No. " & HttpUtility.HtmlEncode(lrdDatareader.Item("BillNumber") & "") & " for " & HttpUtility.HtmlEncode(lrdDatareader.Item("VendorID") & "") & " waiting for your approval " & "</span></li>"
                End While
                gp_CloseReader(lrdDatareader)
                If liDateTotal > 0 Then
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & Session("VNDRCustonLabel") & " Bill Reminder : " & liDateTotal & Session("VNDRCustonLabel") & " Bill(s) waiting for your approval  </span>" & lsLateList & "</ul></li>"
                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try

            ' PTO section: pending requests (status 1 or 3) whose approver is this user.
            Try
                'get PTO requests waiting for approval
                lsSQL = "SELECT EmployeeID "
                lsSQL = lsSQL & " FROM PTORequests"
                ' Grouped by requester, so the count is the number of employees with pending
                ' requests, not the number of requests.
                lsSQL = lsSQL & " WHERE (ApprovalStatus=1 or ApprovalStatus = 3) AND  ApprovedBy = '" & lsUserIDSql & "' GROUP BY EmployeeID"

                liDateTotal = 0
                lsLateList = "<ul>"
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))

                While lrdDatareader.Read = True
                    liDateTotal = liDateTotal + 1
                    ' One line per requester, however many requests that person has pending.
                    lsLateList = lsLateList & "<li><span class='file'>PTO request by " & HttpUtility.HtmlEncode(lrdDatareader.Item("EmployeeID") & "") & " waiting for your approval " & "</span></li>"
                End While
                gp_CloseReader(lrdDatareader)
                If liDateTotal > 0 Then
                    ' With two employees holding three requests between them, the header says "2
                    ' PTO request(s)".
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>PTO Request Reminder : " & liDateTotal & " PTO request(s) waiting for your approval  </span>" & lsLateList & "</ul></li>"
                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try


            ' To-do reminder section: one UNION query returns both task sets, each limited to
            ' Active rows whose RemindOn is on or after pDateFrom.
            Try
                'load tasks assigned
                lsSQL = "SELECT  EntryType, Subject,  EndDate, OwnerID, '0' as [MY] FROM ToDoTable WHERE ("
                lsSQL = lsSQL & "( OwnerID <> '" & lsUserIDSql & "' AND AssignedTo ='" & lsUserIDSql & "' ) AND "
                lsSQL = lsSQL & " RemindOn "
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    lsSQL = lsSQL & ">=#" & MakeUSDATE(pDateFrom, False) & "#) "
                Else
                    lsSQL = lsSQL & ">= '" & MakeUSDATE(pDateFrom, False) & "') "
                End If
                lsSQL = lsSQL & "AND (Status='Active') "
                ' UNION drops identical rows. The two halves cannot share a row, because their
                ' OwnerID tests exclude each other and MY differs.
                lsSQL = lsSQL & "UNION "
                ' The second half takes tasks the user owns, whoever they are assigned to, and
                ' tags them '1'.
                lsSQL = lsSQL & "SELECT  EntryType, Subject, EndDate, OwnerID, '1' as [MY] FROM ToDoTable WHERE ("
                lsSQL = lsSQL & "(OwnerID = '" & lsUserIDSql & "') AND "
                lsSQL = lsSQL & " RemindOn "


                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    lsSQL = lsSQL & ">=#" & MakeUSDATE(pDateFrom, False) & "#) "
                Else
                    lsSQL = lsSQL & ">= '" & MakeUSDATE(pDateFrom, False) & "') "
                End If
                lsSQL = lsSQL & "AND (Status='Active')"
                liDateTotal = 0
                ' Rows with MY = 1 go into lsMyTask and are counted in liDateTotal; rows with MY =
                ' 0 go into lsTaskAssignedToMe and are counted in liMyTasks.
                Dim lsMyTask As String = "<ul>"
                Dim lsTaskAssignedToMe As String = "<ul>"
                Dim liMyTasks As Integer = 0
                lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                While lrdDatareader.Read = True
                    ' The MY column comes back as text, so it is compared with "1".
                    If lrdDatareader.Item("MY") = "1" Then
                        lsMyTask &= "<li><span class='file'>"
                        ' Entry types other than 0 to 3 and 17 add no label, leaving the line to
                        ' start with " : ".
                        Select Case lrdDatareader.Item("EntryType")
                            Case 0
                                lsMyTask &= Session("gs_Employee_CusLabels_0")
                            Case 1
                                lsMyTask &= Session("VNDRCustonLabel")
                            Case 2
                                lsMyTask &= Session("Client_CustomLabel")
                            Case 3
                                lsMyTask &= Session("gs_Project_CusLabels_0")
                            Case 17
                                lsMyTask &= "General"
                        End Select
                        ' These item lines end with the task's OwnerID in the "assigned by" text.
                        lsMyTask &= " : " & HttpUtility.HtmlEncode(lrdDatareader.Item("Subject") & "") & " (task assigned by " & HttpUtility.HtmlEncode(lrdDatareader.Item("OwnerID") & "") & ")" & "</span></li>"
                        liDateTotal = liDateTotal + 1
                    Else
                        lsTaskAssignedToMe &= "<li><span class='file'>"
                        Select Case lrdDatareader.Item("EntryType")
                            Case 0
                                lsTaskAssignedToMe &= Session("gs_Employee_CusLabels_0")
                            Case 1
                                lsTaskAssignedToMe &= Session("VNDRCustonLabel")
                            Case 2
                                lsTaskAssignedToMe &= Session("Client_CustomLabel")
                            Case 3
                                lsTaskAssignedToMe &= Session("gs_Project_CusLabels_0")
                            Case 17
                                lsTaskAssignedToMe &= "General"
                        End Select
                        ' These item lines end with EndDate as the provider returns it; an empty
                        ' EndDate leaves nothing after "task end date ".
                        lsTaskAssignedToMe &= " : " & HttpUtility.HtmlEncode(lrdDatareader.Item("Subject") & "") & " (task end date " & lrdDatareader.Item("EndDate") & ")" & "</span></li>"
                        liMyTasks = liMyTasks + 1
                    End If
                End While
                gp_CloseReader(lrdDatareader)
                ' The first folder lists the MY = 1 rows under the heading written here.
                If liDateTotal > 0 Then
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "To-Do Tasks Assigned to Me Reminder : You have " & liDateTotal & " To-Do Task(s) reminder  </span>" & lsMyTask & "</ul></li>"

                    liReminderTotal = liReminderTotal + 1
                End If
                ' The second folder lists the MY = 0 rows. Each non-empty folder counts as its own
                ' section.
                If liMyTasks > 0 Then
                    llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "My To-Do Tasks Reminder : You have " & liMyTasks & " To-Do Task(s) reminder  </span>" & lsTaskAssignedToMe & "</ul></li>"

                    liReminderTotal = liReminderTotal + 1
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try
            ' The three passes share one Try, so a failure in an early pass is logged and skips
            ' the passes after it.
            Try
                ' A task can appear in more than one pass. A task the user owns that is linked to
                ' a project the user manages shows both in pass 0 and in pass 2.
                For liCount = 0 To 2
                    Dim lsHeader As String = ""
                    Dim lsEntryType As String = ""
                    'load tasks that are due
                    lsSQL = "SELECT ToDoID, EntryType, Subject, StartDate, EndDate, Priority, RemindOn, OwnerID "
                    lsSQL = lsSQL & " FROM ToDoTable "
                    If liCount = 0 Then
                        lsSQL = lsSQL & " WHERE ( OwnerID = '" & lsUserIDSql & "' )  "
                        lsHeader = " (My tasks) "
                    ElseIf liCount = 1 Then
                        lsSQL = lsSQL & " WHERE ( OwnerID <> '" & lsUserIDSql & "' AND AssignedTo ='" & lsUserIDSql & "' )  "
                        lsHeader = " (Assigned to me) "
                    Else
                        ' Links tasks to projects through LinkedRecordID; the filter below keeps
                        ' only project tasks (EntryType 3) on projects whose manager is this user.
                        lsSQL = lsSQL & " INNER JOIN Project ON Project.ProjectID = ToDoTable.LinkedRecordID "
                        lsSQL = lsSQL & " WHERE ToDoTable.EntryType = 3 AND Project.EmployeeID = '" & lsUserIDSql & "'"
                        lsHeader = " (" & Session("gs_Project_CusLabels_0") & "s I Manage) "
                    End If
                    ' Requiring an EndDate keeps the CDate below from meeting a DBNull.
                    lsSQL = lsSQL & " AND DateCompleted IS NULL AND EndDate IS NOT NULL "

                    ' Every pass already has a WHERE, so the shared conditions are joined on with
                    ' AND. The test is EndDate on or before pDateFrom.
                    lsSQL = lsSQL & " AND ( EndDate "
                    ' This block tests for "SQL" and sends every other provider down the #
                    ' date-literal path. The other blocks test for "JET" instead, so a third
                    ' provider value gets different date syntax here.
                    Select Case UCase(Session("gs_DataProvider"))
                        Case "SQL"
                            lsSQL = lsSQL & "<= '" & MakeUSDATE(pDateFrom, False) & "') "
                        Case Else
                            lsSQL = lsSQL & "<= #" & MakeUSDATE(pDateFrom, False) & "#) "
                    End Select

                    lsSQL = lsSQL & "AND (Status='Active')"

                    lsSQL = lsSQL & ";"
                    ' The row count and item list are reset for each pass, so each pass writes its
                    ' own folder.
                    liDateTotal = 0
                    Dim lsLate As String = "<ul>"
                    lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                    While lrdDatareader.Read = True
                        ' EntryType is joined with "" before the Select. Types 17 and any unlisted
                        ' value both fall to Case Else and show as General.
                        Select Case lrdDatareader.Item("EntryType") & ""
                            Case 0
                                lsEntryType = Session("gs_Employee_CusLabels_0")
                            Case 1
                                lsEntryType = Session("VNDRCustonLabel")
                            Case 2
                                lsEntryType = Session("Client_CustomLabel")
                            Case 3
                                lsEntryType = Session("gs_Project_CusLabels_0")
                            ' Unlisted entry types show as General here.
                            Case Else
                                lsEntryType = "General"
                        End Select
                        liDateTotal = liDateTotal + 1
                        ' Each item shows the type label, the encoded subject and the end date in
                        ' short date form.
                        lsLate = lsLate & "<li><span class='file'>" & lsEntryType & " Task : " & HttpUtility.HtmlEncode(lrdDatareader.Item("Subject") & "") & " " & CDate(lrdDatareader.Item("EndDate")).ToShortDateString & "</span></li>"

                    End While
                    gp_CloseReader(lrdDatareader)
                    If liDateTotal > 0 Then
                        ' lsHeader names the pass in the folder title, for example "Late To Do
                        ' Tasks  (Assigned to me)".
                        llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "Late To Do Tasks " & lsHeader & " :  You have " & liDateTotal & " Late To-Do Task(s) reminder  </span> " & lsLate & "</ul></li>"

                        liReminderTotal = liReminderTotal + 1
                    End If
                Next
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try

            ' Unsubmitted time entry section. It runs when security is off, or when TimeEntry
            ' setting 1 is on and MainSecurity_TC is True.
            Try
                'get time entries that are not submitted when settings flag is on

                If Session("gb_SecurityOn") = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 1) And Session("MainSecurity_TC") = True) Then
                    ' The submission prompt setting defaults to "0" when absent, which leaves this
                    ' section out.
                    If gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "0", False, "", False) Then

                        ' The non-supervisor query has no EmployeeID filter and leaves out rows
                        ' with a VendorBillID; the supervisor query keeps only rows whose
                        ' EmployeeID is this user.
                        If Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                            lsSQL = "SELECT SUM(Ahours) as SumTE, Timeentry.ProjectID "
                            lsSQL = lsSQL & " FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID WHERE Project.ProjectStatus  <> 'Inactive' AND "
                            ' ApprovalStatus 0 marks entries not yet submitted; one row per
                            ' project, so the count is projects.
                            lsSQL = lsSQL & " TimeEntry.ApprovalStatus = 0 "
                            ' Grouping by project gives one row per project, with its hours
                            ' summed.
                            lsSQL = lsSQL & " AND (VendorBillID IS NULL) GROUP BY Timeentry.ProjectID ;"
                        Else
                            lsSQL = "SELECT SUM(Ahours) as SumTE ,Timeentry.ProjectID "
                            lsSQL = lsSQL & " FROM TimeEntry INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID WHERE Project.ProjectStatus  <> 'Inactive' AND "
                            lsSQL = lsSQL & " TimeEntry.ApprovalStatus = 0 AND TimeEntry.EmployeeID = '" & lsUserIDSql & "' GROUP BY Timeentry.ProjectID ;"
                        End If

                        liDateTotal = 0
                        Dim lsUnSubmit As String = "<ul>"
                        lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                        While lrdDatareader.Read = True
                            liDateTotal = liDateTotal + 1
                            ' The summed hours print raw after the encoded project ID.
                            lsUnSubmit = lsUnSubmit & "<li><span class='file'>" & "Time Entries waiting for submission for " & Session("gs_Project_CusLabels_0") & ": " & HttpUtility.HtmlEncode(lrdDatareader.Item("ProjectID") & "") & " hours " & lrdDatareader.Item("SumTE") & "</span></li>"

                        End While
                        gp_CloseReader(lrdDatareader)
                        If liDateTotal > 0 Then
                            ' The count in the header is projects, not entries: five entries on
                            ' two projects read "You have 2".
                            llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "Time Entry Un-Submitted Reminder :  You have " & liDateTotal & " Un-Submitted Time Entries  </span>" & lsUnSubmit & "</ul></li>"

                            liReminderTotal = liReminderTotal + 1
                        End If
                    End If
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try

            ' Unsubmitted expense section. It runs when security is off, or when ExpenseLog
            ' setting 1 is on and MainSecurity_EL is True.
            Try
                'get Expense Log entries that are not submitted when settings flag is on

                If Session("gb_SecurityOn") = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, 1) And Session("MainSecurity_EL") = True) Then

                    ' The expense section is gated by the same time-card prompt setting as time
                    ' entries.
                    If gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "0", False, "", False) Then

                        ' The branches are split the same way as for time entries: no EmployeeID
                        ' filter plus the VendorBillID test for non-supervisors, and an EmployeeID
                        ' filter for the supervisor.
                        If Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                            lsSQL = "SELECT SUM(ELChgAmt) as SumEL, ExpenseLog.ProjectID "
                            lsSQL = lsSQL & " FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID WHERE Project.ProjectStatus  <> 'Inactive'  AND "
                            lsSQL = lsSQL & " ExpenseLog.ApprovalStatus = 0 "
                            ' ELChgAmt is summed per project, so each row carries one project's
                            ' unsubmitted charge total.
                            lsSQL = lsSQL & " AND (VendorBillID IS NULL) GROUP BY ExpenseLog.ProjectID ;"
                        Else
                            lsSQL = "SELECT SUM(ELChgAmt) as SumEL ,ExpenseLog.ProjectID "
                            lsSQL = lsSQL & " FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID WHERE Project.ProjectStatus  <> 'Inactive'  AND "
                            lsSQL = lsSQL & " ExpenseLog.ApprovalStatus = 0 AND ExpenseLog.EmployeeID = '" & lsUserIDSql & "' GROUP BY ExpenseLog.ProjectID ;"
                        End If
                        liDateTotal = 0
                        Dim lsUnSubmit As String = "<ul>"
                        lrdDatareader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                        While lrdDatareader.Read = True
                            liDateTotal = liDateTotal + 1
                            ' The summed amount prints raw, with no currency symbol or formatting.
                            lsUnSubmit = lsUnSubmit & "<li><span class='file'>" & "Expense Entries waiting for submission for " & Session("gs_Project_CusLabels_0") & ": " & HttpUtility.HtmlEncode(lrdDatareader.Item("ProjectID") & "") & " amount " & lrdDatareader.Item("SumEL") & "</span></li>"

                        End While
                        gp_CloseReader(lrdDatareader)
                        If liDateTotal > 0 Then
                            ' As with time entries, the header counts projects with unsubmitted
                            ' expenses.
                            llReminderDetail = llReminderDetail & "<li><span class='folder'>" & "Expense Entry Un-Submitted Reminder : You have " & liDateTotal & " Un-Submitted Expense Entries  </span>" & lsUnSubmit & "</ul></li>"

                            liReminderTotal = liReminderTotal + 1
                        End If
                    End If
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrdDatareader)
            End Try
            ' Closes the outer browser list opened at the start.
            llReminderDetail = llReminderDetail & "</ul>"
            ' With no sections, the whole tree is replaced by the plain message.
            If liReminderTotal = 0 Then llReminderDetail = "<br><br><center><b>You do not have any reminders</b></center>"

            ' ShowReminder=true returns only the section count, e.g. 3; otherwise the HTML tree is
            ' written.
            If Not Request.QueryString("ShowReminder") Is Nothing AndAlso Request.QueryString("ShowReminder").Trim = "true" Then
                ' Only the number is written, with no markup: two non-empty sections write 2, and
                ' none writes 0.
                Response.Write(liReminderTotal)
            Else
                ' Writes either the full tree or the no-reminders message chosen above.
                Response.Write(llReminderDetail)
            End If
        Catch ex As Exception
            ' Any failure outside the section blocks shows as having no reminders.
            Response.Write("<br><br><center><b>You do not have any reminders</b></center>")
        Finally
            ' A final close for whichever reader the last section left open.
            gp_CloseReader(lrdDatareader)
        End Try
    End Sub


#End Region

End Class
