Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
''' <summary>
''' Lists the logged-in user's due recurring schedules and, for the rows chosen, creates the
''' documents they describe by copying a template: manual and retainer invoices on the project side,
''' vendor bills and checks on the payables side. Page_Load and fp_fillGrid build the list.
''' fp_StartInvoiceProcessing and fp_ProcessInvoices create the documents, advance each schedule and
''' rebuild the list.
''' </summary>
Public Class Billing_MemorizedInvoicesList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Assigned from the session connection at the start of fp_ProcessInvoices. Every creation
    ''' helper below reads this field: numbering, invoice, retainer, bill and check copies, and
    ''' totals. None of them may therefore run before that assignment.
    ''' </summary>
    Private fcn_Connection As OleDbConnection
    ''' <summary>
    ''' Set by fp_AddNewInvoice and read again by fp_CalcInvTotals. That method saves the totals it
    ''' writes onto the new invoice row through this same adapter and dataset, so the pair is only
    ''' meaningful within one fp_AddNewInvoice call.
    ''' </summary>
    Private fda_TransactionTable As OleDbDataAdapter
    Private fds_TransactionTable As DataSet
    ''' <summary>
    ''' The session check runs on every request; the rest runs only on the first request. On that
    ''' first request the page fills the grid and at once calls fp_ProcessInvoices. Rows whose cell
    ''' 11 reads "2" are therefore created without any click, and the grid is rebuilt when anything
    ''' was handled.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' A session whose "ID" entry differs from its own SessionID is treated as not logged in.
        ' Response.End stops the request by throwing ThreadAbortException, so nothing below runs
        ' for such a session.
        If Session.Item("ID") <> Session.SessionID Then 'User does not Login

            'If Call is from a pop-up window, it does not get timed-out properly
            'Causing the page behind the popup to get time-out
            'To solve this, when the session value is compromised the value should be set to false to not 
            'time-out the page under the popup window
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If Not Page.IsPostBack Then

            'hide process link if user doesn't have Create access 
            If Session("gb_SecurityOn") = True _
               And Session("gs_UserID").ToUpper <> "SUPERVISOR" _
               And (Not gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.Main, 4) _
               Or Not gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.BillingFunction, 0) _
               Or Not gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.BillingFunction, 2)) Then

                ' VB's And and Or do not short-circuit, so all three security lookups always run.
                ' The link is hidden when security is on, the user is not SUPERVISOR, and any one
                ' of the three rights is missing; the supervisor account always keeps it.
                lnkProcess.Visible = False

            End If

            ' The query-string value picks the mode that is kept in ViewState for later postbacks.
            ' Any value other than WriteChecks, Bills or All leaves ViewState empty, which
            ' fp_fillGrid, the empty-list notice and the export title treat the same as a call
            ' with no CalledFrom at all.
            If Not Request.QueryString.Item("CalledFrom") Is Nothing Then
                'This Call is coming from either WriteChecks.aspx or SubmittedBills.aspx
                If Request.QueryString.Item("CalledFrom") = "WriteChecks" Then
                    ' WriteChecks is stored as "Check" and Bills as "Bill"; these stored words,
                    ' not the query-string words, are what fp_fillGrid and ChangeGridColumns
                    ' compare against.
                    ViewState.Item("CalledFrom") = "Check"
                ElseIf Request.QueryString.Item("CalledFrom") = "Bills" Then
                    ViewState.Item("CalledFrom") = "Bill"
                ElseIf Request.QueryString.Item("CalledFrom") = "All" Then
                    ViewState.Item("CalledFrom") = "All"
                End If
                ' "All" is shown as "Schedule" and other modes verbatim, so CalledFrom=WriteChecks
                ' gives a title ending in "[ Memorized Check Due ]".
                Me.Page.Title = CStr(Session("gs_MyProductName") + "[ Memorized " + If(ViewState.Item("CalledFrom") = "All", "Schedule", ViewState.Item("CalledFrom")) + " Due ]")

                ' Headers change before binding. If nothing is due, fp_fillGrid ends the response
                ' with a notice, and the header change is never seen.
                ChangeGridColumns(CStr(ViewState.Item("CalledFrom")))
                fp_fillGrid() 'For All Invoices
                ' Same first-load order as the project-billing branch below: fill first, then
                ' process the rows that need no tick, because fp_ProcessInvoices walks the bound
                ' grid items.
                fp_ProcessInvoices() 'return new list for checks/bills

            Else
                'This call is coming from Project Billing screen

                ' if they came to this screen from the billing by rate requires
                ' this message to be shown  "Memorized Invoices Due"
                Me.Page.Title = CStr(Session("gs_MyProductName") + "[ Memorized Schedule Due ]")


                'Change grid columns headings according to label settings
                gridMI.Columns(3).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
                ' Columns 3 and 4 take the custom project and client labels from the session, so a
                ' project label "Job" gives the heading "Job ID".
                gridMI.Columns(4).HeaderText = Session("Client_CustomLabel") & " ID"

                'Fill the grid with all the memorized invoices that are due date with in Due X number of days
                fp_fillGrid()

                'Start processing the invoices
                fp_ProcessInvoices()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs for each bound row. Only data rows carry the chkDraft and imgType controls, so header,
    ''' footer and separator rows are skipped.
    ''' </summary>
    Protected Sub gridMI_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridMI.ItemDataBound

        'Execute the following block for items in the DataGrid ONLY
        If e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.EditItem Or _
           e.Item.ItemType = ListItemType.AlternatingItem Then

            'Disable draft column for each row
            Dim lbtn As CheckBox = CType(e.Item.FindControl("chkDraft"), System.Web.UI.WebControls.CheckBox)
            ' The draft box starts disabled on every row and only the fallback branch below turns
            ' it back on. fp_ProcessInvoices reads it only for type "2" rows, where it becomes the
            ' ProcessAsDraft value sent to br.aspx.
            lbtn.Enabled = False

            'Sets the relevant invoice type image if images exists in project level else its based on the invoice type setting
            If e.Item.Cells(10).Text.Trim = "0" Then
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ImageUrl = "../Theme/CustomImages/ManualInvoice.png"
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ToolTip = "Manual Invoice"
            ElseIf e.Item.Cells(10).Text.Trim = "1" Then
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ImageUrl = "../Theme/CustomImages/Retainer.png"
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ToolTip = "Retainer Invoice"
            ElseIf e.Item.Cells(10).Text.Trim = "3" Then
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ImageUrl = "../Theme/CustomImages/VendorBills.png"
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ToolTip = "Bill"
            ElseIf e.Item.Cells(10).Text.Trim = "4" Then
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ImageUrl = "../Theme/CustomImages/WriteCheck.png"
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ToolTip = "Check"
            Else
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ImageUrl = "../Theme/CustomImages/project.png"
                CType(e.Item.FindControl("imgType"), System.Web.UI.WebControls.Image).ToolTip = CStr(Session.Item("gs_Project_CusLabels_0"))
                CType(e.Item.FindControl("chkDraft"), System.Web.UI.WebControls.CheckBox).Enabled = True
            End If


        End If 'End of item type check
    End Sub
    ''' <summary>
    ''' Processing goes through fp_StartInvoiceProcessing, which may first show the skipped-dates
    ''' warning instead of processing.
    ''' </summary>
    Protected Sub lnkProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkProcess.Click
        fp_StartInvoiceProcessing()
    End Sub
    ''' <summary>
    ''' Only registers a client script that calls LogoutNavigator(true); nothing on the server side
    ''' is cleared here.
    ''' </summary>
    Protected Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        'End the session
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesList), "Alert Message", "<script language=Javascript> LogoutNavigator(true); </script>")
    End Sub
    ''' <summary>
    ''' Reached after fp_StartInvoiceProcessing showed the skipped-dates warning. The tick states
    ''' from the postback are still in the grid, so fp_ProcessInvoices handles exactly the rows the
    ''' user had marked.
    ''' </summary>
    Protected Sub btnYesConfirm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYesConfirm.Click
        PnlConfirmPanel.Visible = False
        pnlTB.Enabled = True
        gridMI.Enabled = True
        fp_ProcessInvoices()
    End Sub
    ''' <summary>
    ''' Cancels the warning. The toolbar and grid are restored so the user can change the marks;
    ''' nothing is processed and the schedules keep their counters.
    ''' </summary>
    Protected Sub btnNoConfirm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoConfirm.Click
        PnlConfirmPanel.Visible = False
        pnlTB.Enabled = True
        gridMI.Enabled = True

    End Sub

    ''' <summary>
    ''' Builds the due list. One query, in SQL Server or Access/Jet syntax, returns one row per due
    ''' schedule. The loop then adds a row for each later occurrence that has also fallen due, so a
    ''' weekly schedule missed for three weeks shows three rows. Rows are sorted by schedule and
    ''' date and bound; an empty result ends the response with a notice.
    ''' </summary>
    Protected Sub fp_fillGrid()

        Dim lsSQL As String = ""
        Dim liNumDaysLate As Integer
        Dim liFreq As Short
        Dim dtMI As DataTable = Nothing
        Dim dr() As DataRow
        Dim ProcessCounter, iCounter As Integer
        Dim NewRow As DataRow
        Try
            'Get all information from memorized invoices for the given employee
            lsSQL = "SELECT RecurringSchedules.*, (RecurringSchedules.Startdate + RecurringSchedules.ProcessCounter) AS ScheduledDate, "
            ' ScheduledDate is StartDate + ProcessCounter. ProcessCounter counts days from
            ' StartDate to the next occurrence, as the AddDays(ProcessCounter) further down also
            ' shows, and grows only when an occurrence is processed. SQL Server gets CASE
            ' expressions; every other provider gets Jet's IIF and SWITCH.
            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then
                ' A schedule's TransactionID points into one of four tables depending on its type,
                ' so each computed column takes its value from whichever joined table matched.
                ' ClientID falls back to RetainerHistory when no TransactionTable row matched.
                lsSQL &= "(SELECT CASE WHEN(TransactionTable.ClientID IS NULL) THEN RetainerHistory.ClientID ELSE TransactionTable.ClientID END) AS ClientID, "
                ' InvoiceNumber: type 4 takes the check's AP Ref, type 3 the vendor bill number,
                ' any other type the TransactionTable invoice number, falling back to
                ' RetainerHistory's.
                lsSQL &= "CASE WHEN BQTableID=" & CStr(4) _
                                & " THEN APTransactionTable.Ref ELSE CASE WHEN BQTableID=" & CStr(3) _
                                & " THEN VendorBill.BillNumber ELSE (SELECT CASE WHEN(TransactionTable.TransactionInvNum IS NULL) THEN RetainerHistory.TransactionInvNum ELSE TransactionTable.TransactionInvNum END) END END AS InvoiceNumber, "
                ' ProjID holds the payee for checks and the vendor for bills. Other types prefer
                ' the schedule's own ProjectID, then the template invoice's, then the retainer's.
                lsSQL &= "CASE WHEN BQTableID=" & CStr(4) _
                    & " THEN APTransactionTable.PayeeID ELSE CASE WHEN BQTableID=" & CStr(3) _
                    & " THEN VendorBill.VendorId ELSE (SELECT CASE WHEN(RecurringSchedules.ProjectID IS NULL) THEN (SELECT CASE WHEN(TransactionTable.ProjectID IS NULL) THEN RetainerHistory.ProjectID ELSE TransactionTable.ProjectID END) ELSE RecurringSchedules.ProjectID END) END END AS ProjID "
            Else
                lsSQL &= "IIF(TransactionTable.ClientID IS NULL, RetainerHistory.ClientID, TransactionTable.ClientID) AS ClientID, "
                ' Jet's SWITCH yields Null when no condition holds. In this branch only types 0 to
                ' 4 get an InvoiceNumber or ProjID, whereas the SQL branch's ELSE also covers
                ' every other type.
                lsSQL &= "SWITCH(BQTableID=" & CStr(4) _
                                & ", APTransactionTable.Ref,BQTableID=" & CStr(3) _
                                & " ,VendorBill.BillNumber,BQTableID=" & CStr(2) _
                                & " OR BQTableID=" & CStr(1) _
                                & " OR BQTableID=" & CStr(0) _
                                & ",  IIF(TransactionTable.TransactionInvNum IS NULL, RetainerHistory.TransactionInvNum, TransactionTable.TransactionInvNum)) AS InvoiceNumber, "
                lsSQL &= "SWITCH(BQTableID=" & CStr(4) _
                                & ", APTransactionTable.PayeeID,BQTableID=" & CStr(3) _
                                & " ,VendorBill.VendorId,BQTableID=" & CStr(2) _
                                & " OR BQTableID=" & CStr(1) _
                                & " OR BQTableID=" & CStr(0) _
                                & ",  IIF(RecurringSchedules.ProjectID IS NULL,IIF(TransactionTable.ProjectID IS NULL, RetainerHistory.ProjectID, TransactionTable.ProjectID),RecurringSchedules.ProjectID)) AS ProjID "
            End If
            ' ForProcess is a constant 0 column. FrequencyCounter starts as ProcessCounter + 1 and
            ' is rewritten in the loop below into the counter value that is saved once the row's
            ' occurrence is processed.
            lsSQL &= ", 0 AS ForProcess, (RecurringSchedules.ProcessCounter + 1) AS FrequencyCounter FROM ((((RecurringSchedules LEFT JOIN TransactionTable ON RecurringSchedules.TransactionID = TransactionTable.TransactionID) "
            lsSQL &= "LEFT JOIN RetainerHistory ON RecurringSchedules.TransactionID = RetainerHistory.TransactionID)"
            lsSQL &= "LEFT JOIN APTransactionTable ON APTransactiontable.CheckId=RecurringSchedules.TransactionID) "
            lsSQL &= "LEFT JOIN VendorBill ON VendorBill.VendorBillId=RecurringSchedules.TransactionID) "
            ' Keeps only active schedules that belong to the logged-in user and have a
            ' non-negative counter. The next clause keeps only those whose next date is today or
            ' earlier: SQL Server compares against today's date as yyyy-mm-dd text, Jet against
            ' Now().
            lsSQL += " WHERE ProcessCounter >= 0 AND isInActive=0 AND RecurringSchedules.EmployeeID='" & fp_SqlText(Session.Item("gs_UserID")) & _
                "' "
            'Show all memorized invoices that are due today and one's that are past due 
            lsSQL += "AND (RecurringSchedules.Startdate + RecurringSchedules.ProcessCounter)<= " & _
                    If(Session.Item("gs_DataProvider").ToUpper = "SQL", "CONVERT(VARCHAR(10),GETDATE(),126)", "Now()") & " AND "

            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then
                ' RecurOption 1 repeats without end, 2 repeats until the date in RecurValue, and 3
                ' repeats RecurValue times. RecurValue is read as an OLE date serial further down
                ' via FromOADate. SQL Server's datetime counts days from 1900-01-01, two days
                ' after the OLE base of 1899-12-30, which matches the RecurValue-2 used in this
                ' branch.
                lsSQL += "(1=CASE WHEN(RecurOption = 1) THEN 1 ELSE" & _
                        " CASE WHEN(RecurOption = 2 AND (StartDate+ProcessCounter)<= RecurValue-2) THEN 1 ELSE" & _
                        " CASE WHEN(RecurOption = 3 AND ProcessCounter < RecurValue) THEN 1 ELSE 0" & _
                        " END END END)"
            Else
                ' Jet dates share the OLE serial base, so the until-date test compares StartDate +
                ' ProcessCounter with RecurValue directly. Any RecurOption other than 1, 2 or 3
                ' yields 0 and drops the schedule.
                lsSQL += "(1=IIF(RecurOption=1, 1," & _
                        "IIF(RecurOption=2 AND (StartDate+ProcessCounter)<= RecurValue, 1," & _
                        " IIF(RecurOption=3 AND ProcessCounter < RecurValue, 1,0))))"
            End If

            ''This following line is added to filter the values from two different screeens 'Add New Checks/Bills'
            If ViewState.Item("CalledFrom") Is Nothing Then 'if not from CheckBills or VendorBills
                ' Project-billing mode (no CalledFrom) leaves out types 3 and 4. "Bill" and
                ' "Check" keep only type 3 or only type 4, and "All" adds no type filter.
                lsSQL &= " AND RecurringSchedules.BQTableID<> " & CStr(4) & " AND  RecurringSchedules.BQTableID <>" & CStr(3) & " "
            Else
                If ViewState.Item("CalledFrom") = "Bill" Then
                    lsSQL &= " AND RecurringSchedules.BQTableID= " & CStr(3)
                ElseIf ViewState.Item("CalledFrom") = "Check" Then
                    lsSQL &= " AND RecurringSchedules.BQTableID= " & CStr(4)
                End If
            End If

            dtMI = gf_GetDataTable2(CType(Session.Item("CnGlobal"), OleDb.OleDbConnection), lsSQL, True)
            ' The loop below enumerates GetChanges(Unchanged), a separate table of the loaded
            ' rows. The rows it appends to dtMI are therefore not enumerated and expanded again;
            ' all edits and additions go to dtMI, which is what gets bound.
            If dtMI.Rows.Count > 0 Then

                'Loop through the grid to check the the Schedule date and process
                For Each drMIinForLoop As DataRow In dtMI.GetChanges(DataRowState.Unchanged).Rows
                    'Check if any invoice remains to generate with in number of days
                    ProcessCounter = CInt(drMIinForLoop.Item("ProcessCounter"))
                    ' Measuring from the day before StartDate makes StartDate itself count:
                    ' StartDate on the 1st and today the 10th gives 10. The next step computes the
                    ' period from this row's due date, so monthly schedules follow real month
                    ' lengths.
                    liNumDaysLate = DateDiff(DateInterval.Day, (DateAdd(DateInterval.Day, -1, CDate(drMIinForLoop.Item("StartDate")))), Now())

                    'Sets the frequency for each record
                    liFreq = fp_GetFrequency(drMIinForLoop.Item("Frequency").ToString, CDate(drMIinForLoop.Item("ScheduledDate")))

                    'Edit the original row before saving
                    dr = dtMI.Select("RecurringID='" & drMIinForLoop.Item("RecurringID").ToString & "'")
                    ' The loop variable belongs to the copy, so its dtMI twin is found by
                    ' RecurringID. That ID is unique per loaded schedule, so dr(0) is the
                    ' schedule's own row. Its FrequencyCounter becomes ((ProcessCounter + 1 - 1) /
                    ' liFreq + 1) * liFreq, which equals ProcessCounter + liFreq: weekly with
                    ' ProcessCounter 7 gives 14. Its date becomes StartDate + ProcessCounter days,
                    ' passed through gp_GetWorkingDay.
                    If Not dr Is Nothing AndAlso dr.Length > 0 Then

                        'Set the Initial value of the frequency counter
                        dr(0).Item("FrequencyCounter") = _
                            ((drMIinForLoop("FrequencyCounter") - 1) / liFreq + 1) * liFreq

                        'Calculate the updated schedule date
                        dtMI.Rows.Item(dtMI.Rows.IndexOf(dr(0)))("ScheduledDate") = _
                            gp_GetWorkingDay(CDate(drMIinForLoop("StartDate")).AddDays(ProcessCounter))
                    End If

                    'check if the recur option is 'until date' then use schedule date to calculate
                    'the total number of invoices to be added(day difference) NOT USING THE PROCESSCOUNTER
                    Try
                        ' For until-date schedules the span runs from this row's date to the stop
                        ' date instead of from StartDate to today. A row already at or past the
                        ' stop date gets no extra rows. Due on the 5th with a stop on the 20th:
                        ' DateDiff from the 4th to the 20th is 16, plus 1 gives 17.
                        If drMIinForLoop("RecurOption") = 2 Then
                            'Do a day difference calculation from the Schedule date to stop date 
                            Dim ldStopDate As Date = DateTime.FromOADate(CDbl(drMIinForLoop("RecurValue")))
                            ' Late-bound comparison of the recomputed ScheduledDate with the stop
                            ' date; an equal date already counts as finished.
                            If drMIinForLoop("ScheduledDate") >= ldStopDate Then
                                Continue For
                            Else
                                'Adding +1 is current date itself to be considered because day difference excludes the current date is from the difference
                                liNumDaysLate = DateDiff(DateInterval.Day, (DateAdd(DateInterval.Day, -1, CDate(drMIinForLoop("ScheduledDate")))), ldStopDate) + 1
                            End If
                        ElseIf drMIinForLoop("RecurOption") = 3 Then
                            ' For count-limited schedules the span is capped at RecurValue. Once
                            ' ProcessCounter has reached RecurValue, no extra rows are added.
                            If drMIinForLoop("RecurValue") > ProcessCounter Then
                                'until num times recurrence cases
                                liNumDaysLate = If(liNumDaysLate > drMIinForLoop("RecurValue"), drMIinForLoop("RecurValue"), liNumDaysLate)
                            Else
                                'then we are simply allowed to create the remaining inventory                            
                                Continue For
                            End If
                        End If
                    Catch ex As Exception

                    End Try


                    ' Extra rows appear only when the span exceeds the current counter. Weekly
                    ' example, StartDate the 1st, ProcessCounter 0, today the 15th: the span stays
                    ' 15 - 0 = 15 and ProcessCounter becomes 7. The loop then runs for iCounter 0
                    ' and 7 and adds rows for the 8th and the 15th beside the original row for the
                    ' 1st, assuming those days are working days.
                    If liNumDaysLate > ProcessCounter Then

                        ' From here on the span counts only the days not yet covered by the
                        ' counter.
                        liNumDaysLate = liNumDaysLate - ProcessCounter
                        ' Points the counter at the second occurrence, the first one not already
                        ' represented by the loaded row.
                        ProcessCounter += liFreq

                        'Add additional rows
                        For iCounter = 0 To liNumDaysLate - 2 Step liFreq
                            'Create a new row by replicating the current row
                            NewRow = dtMI.NewRow()
                            ' Copying the whole ItemArray keeps RecurringID, type code and
                            ' template columns. The extra row therefore sorts with its schedule
                            ' and processes the same template; only date and counter differ.
                            NewRow.ItemArray = drMIinForLoop.ItemArray
                            ' Uses the counter before it is advanced, so the first extra row lands
                            ' one period after the original (the 8th in the example). A row whose
                            ' working-day date falls after now is not added below, so the list
                            ' never shows a future occurrence.
                            NewRow.Item("ScheduledDate") = _
                                gp_GetWorkingDay(CDate(NewRow.Item("StartDate")).AddDays(ProcessCounter))
                            ' Recomputing liFreq changes the spacing of the following rows but not
                            ' how many iterations run: VB evaluates a For loop's end and Step
                            ' once, when the loop starts.
                            liFreq = fp_GetFrequency(drMIinForLoop.Item("Frequency").ToString, CDate(NewRow.Item("ScheduledDate")))
                            ProcessCounter += liFreq
                            ' Counter saved when this row is processed. In the example the 8th
                            ' carries 14 and the 15th carries 21, so processing the 8th alone
                            ' leaves the 15th due.
                            NewRow.Item("FrequencyCounter") = ProcessCounter

                            'Now the new row is ready, need to modify the interval info
                            If NewRow.Item("ScheduledDate") <= Date.Now Then
                                'Add the new row in the DataTable
                                dtMI.Rows.Add(NewRow)
                            End If
                        Next
                    End If

                Next drMIinForLoop


            End If
            ' Marks the added rows Unchanged so the table is bound without pending changes.
            dtMI.AcceptChanges()

            ' Binding a DataTable uses its DefaultView, so each schedule's rows appear together,
            ' oldest first. fp_StartInvoiceProcessing relies on that adjacency and order.
            dtMI.DefaultView.Sort = "RecurringID, ScheduledDate"

            ' Nothing due: a notice for the current mode is written and the response ends. When
            ' fp_ProcessInvoices refills after handling the last due row, the user sees only this
            ' notice.
            If dtMI.Rows.Count = 0 Then
                ' Same precaution as in Page_Load's timeout path before the response is cut short.
                Me.MaintainScrollPositionOnPostBack = False
                'If Call is from a pop-up window, it does not get timed-out properly
                'Causing the page behind the popup to get time-out
                'To solve this, when the session value is compromised the value should be set to false to not 
                'time-out the page under the popup window
                Dim invoicestring As String = ""
                ' The notice text depends on the mode: "All" and the project-billing mode both say
                ' invoices, while "Bill" and "Check" say bills and checks.
                If ViewState.Item("CalledFrom") Is Nothing Then
                    invoicestring = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #b6d7e8;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:115px;color: white;background-color:  #6E9B2B;background-image: url(""../imagescss/AlertIcons/info.png"");'><center> There are no invoices due.</center></div>"
                ElseIf ViewState.Item("CalledFrom") = "Bill" Then
                    invoicestring = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #b6d7e8;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:115px;color: white;background-color:  #6E9B2B;background-image: url(""../imagescss/AlertIcons/info.png"");'><center> There are no bills due.</center></div>"
                ElseIf ViewState.Item("CalledFrom") = "Check" Then
                    invoicestring = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #b6d7e8;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:115px;color: white;background-color:  #6E9B2B;background-image: url(""../imagescss/AlertIcons/info.png"");'><center> There are no checks due.</center></div>"
                ElseIf ViewState.Item("CalledFrom") = "All" Then
                    invoicestring = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #b6d7e8;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:115px;color: white;background-color:  #6E9B2B;background-image: url(""../imagescss/AlertIcons/info.png"");'><center> There are no invoices due.</center></div>"
                End If
                Response.Write(invoicestring)
                ' Throws ThreadAbortException, which the handler below rethrows.
                Response.End()
            End If

            ' Rebinds with the expanded, sorted table; the grid's item order now matches the
            ' view's sort.
            gridMI.DataSource = dtMI
            gridMI.DataBind()
        Catch ex As System.Threading.ThreadAbortException
            ' Response.End works by throwing ThreadAbortException. Rethrowing it keeps the normal
            ' end of the request from being logged as a failure.
            Throw
        Catch ex As Exception
            ' Any other failure is logged, and the grid keeps whatever it was bound to before.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Returns the number of days from pScheduledDate to the next occurrence. Month-based periods
    ''' measure the real calendar gap: monthly from 31 January ends on the last day of February,
    ''' giving 28 or 29, and from 15 March gives 31. BIWEEKLY is always 14 and SEMIMONTHLY always
    ''' 15. Matching ignores case, and an unrecognised name yields 1, a daily period.
    ''' </summary>
    Private Function fp_GetFrequency(ByVal pFrequency As String, ByVal pScheduledDate As DateTime) As Integer
        Dim liFrequency As Short = 1

        Select Case pFrequency.ToUpper
            Case "WEEKLY" : liFrequency = 7
            Case "BIWEEKLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddDays(14))
            Case "SEMIMONTHLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddDays(15))
            Case "MONTHLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddMonths(1))
            Case "BIMONTHLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddMonths(2))
            Case "QUARTERLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddMonths(3))
            Case "SEMI-ANNUALLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddMonths(6))
            Case "ANNUALLY" : liFrequency = DateDiff(DateInterval.Day, pScheduledDate, pScheduledDate.AddMonths(12))
        End Select
        Return liFrequency
    End Function
    ''' <summary>
    ''' Doubles apostrophes so any value fits inside a single-quoted SQL literal, so O'Neil becomes
    ''' O''Neil. Nothing becomes "".
    ''' </summary>
    Private Shared Function fp_SqlText(ByVal pValue As Object) As String
        Return Convert.ToString(pValue).Replace("'", "''")
    End Function
    ''' <summary>
    ''' Parses a GUID given with or without braces and returns the hyphenated form without braces;
    ''' callers add the braces or quotes each provider needs. Text that is not a GUID raises
    ''' FormatException, which the callers' handlers catch.
    ''' </summary>
    Private Shared Function fp_GuidText(ByVal pValue As String) As String
        Return New Guid(pValue.Trim()).ToString()
    End Function
    ''' <summary>
    ''' Walks every grid row and handles those that are ticked or whose cell 11 reads "2". For each
    ''' one it creates the document for the type code in cell 10, moves the schedule's
    ''' ProcessCounter to the row's FrequencyCounter, and adds a summary entry for cell-11 "2" rows.
    ''' Afterwards it shows the count, stores the summary in MessageTable and refills the grid.
    ''' </summary>
    Private Sub fp_ProcessInvoices()

        'Start processing invoices

        Dim strSQLString As String = ""
        Dim intSuccessCount As Integer = 0
        Dim i As Integer = 0
        Dim strMessage As String = ""
        Dim flag As Boolean = False
        Dim autoIncrementcounter As Integer = 0

        ' Every helper called below reads this field, so it is set before the loop.
        fcn_Connection = CType(Session.Item("cnGlobal"), OleDbConnection)

        ' autoIncrementcounter is raised once on every path through the body (handled, skipped or
        ' failed), so it always equals i and both index the same grid row.
        For i = 0 To gridMI.Items.Count - 1
            ' Cell-11 "2" rows are taken even when unticked; this is how the first-load call from
            ' Page_Load processes rows without user action.
            Try
                ' If the invoice/bill is checked for processing

                If CType(gridMI.Items(autoIncrementcounter).FindControl("chkB"), CheckBox).Checked _
                   OrElse gridMI.Items(autoIncrementcounter).Cells(11).Text = "2" Then

                    ' All cell reads below come from this row's bound columns, so any change to
                    ' the grid's column order has to be mirrored here.
                    Dim item As DataGridItem = gridMI.Items.Item(autoIncrementcounter)
                    Dim lsInvRefNum As String = ""
                    Dim ldbInvoicedAmount As Decimal = 0
                    Dim intProcessCounter As Integer

                    'Get a new Invoice #, update the Last Invoice # in TableSettings
                    'Add the new invoice to TransactionTable or Retainer History table
                    If item.Cells(10).Text = "0" Then
                        ' Manual invoice. Cell 2 names the template invoice, cell 8 supplies the
                        ' date used as invoice date, and cells 15 and 14 say whether the
                        ' schedule's memo replaces the template's.
                        Dim inclSetflag As Boolean = False
                        Dim exclSetflag As Boolean = False

                        ' Cell 12 decides which unbilled work is attached to the copy: "10" or
                        ' "11" both time and expenses, "4" or "5" time only, "7" or "8" expenses
                        ' only, anything else neither. The flags go to fp_AddNewInvoice as
                        ' pAssociateTE and pAssociateEL.
                        If item.Cells(12).Text = "10" OrElse item.Cells(12).Text = "11" Then
                            inclSetflag = True
                            exclSetflag = True
                        ElseIf item.Cells(12).Text = "4" OrElse item.Cells(12).Text = "5" Then
                            inclSetflag = True

                        ElseIf item.Cells(12).Text = "7" OrElse item.Cells(12).Text = "8" Then
                            exclSetflag = True
                        End If
                        ' With cell 12 "2" the returned number holds Chr(254) separators between
                        ' prefix, number and suffix. They are stripped for the invoice itself but
                        ' kept for NextInvNo below.
                        lsInvRefNum = fp_GetNewInvoiceNumber(item.Cells(3).Text, item.Cells(12).Text, item.Cells(13).Text)
                        ldbInvoicedAmount = fp_AddNewInvoice(item.Cells(2).Text, lsInvRefNum.Replace(Chr(254).ToString, ""), CDate(item.Cells(8).Text), inclSetflag, exclSetflag, CBool(item.Cells(15).Text), item.Cells(14).Text)
                    ElseIf item.Cells(10).Text = "1" Then
                        ' Retainer numbers always come back Chr(254)-separated, so the separators
                        ' are stripped before the copy is stored.
                        lsInvRefNum = fp_GetRetainerInvoiceNumber(item.Cells(12).Text, item.Cells(13).Text)
                        'Adds the copy of the current invoice to the RetainerHistory table
                        ldbInvoicedAmount = fp_SaveToRetainerHistory(item.Cells(2).Text, lsInvRefNum.Replace(Chr(254), ""), CDate(item.Cells(8).Text), CBool(item.Cells(15).Text), item.Cells(14).Text)

                    ElseIf item.Cells(10).Text = "2" Then  'add new transaction through browse screen.
                        ' Type "2" is created by running br.aspx within this request, with its
                        ' HTML output going to a writer that is then thrown away. The summary code
                        ' below reads the amount and number from the session entries
                        ' TransactionInvBillAmtForMI and TransactionInvNumForMI. Passing False
                        ' keeps this request's form and query string from being handed on.
                        Try
                            Dim writer As New StringWriter
                            ' CInt of a Boolean gives -1 for True and 0 for False, so
                            ' ProcessAsDraft is -1 or 0. ID and ScheduledDate are escaped so
                            ' spaces and slashes survive the query string.
                            Server.Execute("br.aspx?pCalledFromMI=MI" & _
                                                "&ID=" & System.Uri.EscapeDataString(item.Cells(3).Text) & _
                                                "&ProcessAsDraft=" & CInt(CType(item.FindControl("chkDraft"), CheckBox).Checked) & _
                                                "&ScheduledDate=" & System.Uri.EscapeDataString(item.Cells(8).Text), writer, False)
                            writer.Close()
                            writer.Dispose()
                            writer = Nothing
                        Catch ex As Exception
                            ' Rethrown, so a failure in br.aspx lands in the row handler below and
                            ' skips the schedule update for this row.
                            Throw
                        End Try
                        'else if TableStamp is 3 for Bill Manual Invoices
                        'else if TableStamp is 4 for Bill Manual Invoices(Check)
                    ElseIf item.Cells(10).Text = 3 Then
                        'Copy existing Vendor Bill
                        Call fp_ProcessVendorBills(item.Cells(19).Text, lsInvRefNum, ldbInvoicedAmount)
                    ElseIf item.Cells(10).Text = 4 Then
                        'Copy existing Checks
                        Call fp_ProcessChecks(item.Cells(19).Text, lsInvRefNum, ldbInvoicedAmount)
                    End If

                    'Increments the counter and save it to the database
                    'FrequencyCounter is passed from 'ScheduledDate' section of 'fillDataGrid' procedure
                    intProcessCounter = CInt(item.Cells(16).Text)
                    ' Cell 16 carries the row's FrequencyCounter from fp_fillGrid, so the schedule
                    ' advances just past this occurrence. Bills and checks reach this point even
                    ' when their copy failed, because fp_ProcessVendorBills and fp_ProcessChecks
                    ' catch their own exceptions. For those types the number and amount come back
                    ' through their ByRef arguments.
                    strSQLString = ""

                    ' The ProcessCounter <= condition appended below never lowers the counter: if
                    ' a later occurrence already stored 21, processing the 8th row (counter 14)
                    ' leaves 21. Grid order is oldest first, so ticking several rows of one
                    ' schedule raises the counter step by step to the latest.
                    strSQLString = "UPDATE RecurringSchedules SET ProcessCounter =  " & intProcessCounter
                    'Keeps the next invoice number handy
                    If item.Cells(12).Text = "2" Then
                        ' NextInvNo is written only for cell-12 "2" rows, in the
                        ' Chr(254)-separated form, with apostrophes doubled.
                        strSQLString &= ", NextInvNo = '" & fp_SqlText(lsInvRefNum) & "'"
                    End If
                    If CStr(Session.Item("gs_DataProvider")).ToUpper = "JET" Then
                        ' Jet needs a {guid {...}} literal to compare a GUID column.
                        strSQLString &= " WHERE RecurringID= {guid {" & fp_GuidText(item.Cells(0).Text) & "}} "
                    Else
                        ' SQL Server compares against a quoted, braced GUID string.
                        strSQLString &= " WHERE RecurringID= '{" & fp_GuidText(item.Cells(0).Text) & "}'"
                    End If
                    'Add this condition to not let the ProcessCounter go below frequency
                    strSQLString &= " AND ProcessCounter <=" & intProcessCounter & ";"
                    'Updates the processcounter and next invoice # for the checked recurring entry
                    gf_ExecuteQuery(fcn_Connection, strSQLString)
                    ' A type "2" row with no amount left in the session is neither counted nor
                    ' summarised. Every other handled row is counted whatever cell 11 holds, so
                    ' the count can exceed the number of summary entries. VB's And evaluates both
                    ' sides here.
                    If Not (item.Cells(10).Text = "2" And Session("TransactionInvBillAmtForMI") Is Nothing) Then
                        If item.Cells(11).Text = "2" Then
                            ' The record name from cell 5 heads a block only once; further rows of
                            ' the same record append beneath it.
                            If Not (strMessage.Contains("Record Name: " & item.Cells(5).Text.ToString)) Then
                                strMessage = strMessage & ControlChars.CrLf _
                                 & ControlChars.CrLf & "Record Name: " & item.Cells(5).Text.ToString & ControlChars.CrLf & "=============================================" & ControlChars.CrLf & ControlChars.CrLf
                            End If

                            ' Every type other than "0" and "1", bills and checks included, is
                            ' labelled "General Billing".
                            strMessage += "Invoice Type: " & IIf(item.Cells(10).Text = "0", "Manual Invoice", IIf(item.Cells(10).Text = "1", "Retainer Invoice", "General Billing")) & ControlChars.CrLf
                            ' Type "2" rows show the number br.aspx left in the session; the
                            ' others show the generated number without its separators.
                            strMessage += "Invoice Number: " & IIf(item.Cells(10).Text = "2", Session("TransactionInvNumForMI"), lsInvRefNum.Replace(Chr(254).ToString, "")) & ControlChars.CrLf

                            Dim stramount As String = ""

                            If item.Cells(10).Text = "2" Then 'incase of transactions added through the browse screen
                                'formating the amount
                                stramount = Format(Session("TransactionInvBillAmtForMI").ToString, "Currency")
                                ' Both session entries are removed after use, so the next type "2"
                                ' row reads only its own result and the test above works per row.
                                Session.Remove("TransactionInvBillAmtForMI")
                                Session.Remove("TransactionInvNumForMI")
                            Else
                                ' Amount returned by the creation helper: the new invoice total,
                                ' the retainer amount, or the bill or check amount from the ByRef
                                ' argument.
                                stramount = Format(ldbInvoicedAmount.ToString, "Currency")
                            End If
                            strMessage = strMessage & "Amount: " & stramount & ControlChars.CrLf & ControlChars.CrLf
                        End If

                        'Keep the successful invoice/bill count updated
                        intSuccessCount += 1
                    End If

                    ' flag marks that at least one row was handled, which decides the refill
                    ' below.
                    autoIncrementcounter += 1
                    flag = True
                    item = Nothing
                    Continue For
                End If
                autoIncrementcounter += 1

            Catch ex As Exception
                ' A failure in any row skips only that row and is not reported. Steps already done
                ' for it, such as an invoice already saved, stay in place, and its schedule
                ' counter is not advanced.
                autoIncrementcounter += 1
            End Try

        Next

        If intSuccessCount > 0 Then
            ' gf_DisplayUpdateAddMessage is called in the browser with text such as "3 invoice(s)
            ' processed".
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_MemorizedInvoicesList), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & intSuccessCount & " invoice(s) processed','" & "MID" & "'); </script>")

        End If

        If Not strMessage.Trim = "" Then 'if message field is MT then the message is not created in messages
            ' A summary exists only when a cell-11 "2" row was handled, and it is stored as a
            ' message the user sends to themselves.
            strMessage = "Following memorized invoice(s) were successfully processed." & strMessage
            Dim strLogSQLString As String = ""
            'SQl is processed taking the header
            strLogSQLString = ""
            strLogSQLString = "INSERT INTO MessageTable (MessageID,MessageDate,LastUpdated,MessageFrom,MessageTo,MessageAction,MessageReaded,Message)"
            strLogSQLString += " VALUES("

            'Create new GUID if LogID is null only for JET DB
            If CStr(Session.Item("gs_DataProvider")).ToUpper = "JET" Then
                ' Jet takes a {guid {...}} literal for the new MessageID and #-delimited dates;
                ' other providers take quoted text.
                strLogSQLString &= " {guid {" & System.Guid.NewGuid().ToString & "}}, "
                ' Both date columns get the current time converted to UTC.
                strLogSQLString &= "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#, "
                strLogSQLString &= "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#, "
            Else
                strLogSQLString &= " '{" & System.Guid.NewGuid().ToString & "}', "
                strLogSQLString &= "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "', "
                strLogSQLString &= "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "', "
            End If

            strLogSQLString += "'" & fp_SqlText(Session.Item("gs_UserID")) & "', "
            strLogSQLString += "'" & fp_SqlText(Session.Item("gs_UserID")) & "', "
            strLogSQLString &= "6, " 'miscellaneous user
            strLogSQLString &= "0, "
            ' Apostrophes in the summary, for example from record names, are doubled so the
            ' literal stays closed.
            strLogSQLString &= "'" & strMessage.Replace("'", "''") & "')"
            'Executes the query
            gf_ExecuteQuery(fcn_Connection, strLogSQLString)
        End If


        ' Refilled whenever a row was handled, even if it was not counted. fp_fillGrid re-queries,
        ' so handled occurrences drop out, and it may end the response with a notice.
        If flag = True Then
            'Refill the data grid with the new memorized invoice data
            fp_fillGrid()
        End If
    End Sub

    ''' <summary>
    ''' Returns the next manual-invoice number, or "" when the project ID is blank. Cell-12 "2" rows
    ''' use the schedule's own prefix, number and suffix; projects with UseCustomInvNum use the
    ''' project's; all others use the global counter. In the first two cases the number part is
    ''' raised until TransactionTable lacks it: "INV-" with "0041" first tries "INV-42", because the
    ''' Int64 round trip drops leading zeros.
    ''' </summary>
    Private Function fp_GetNewInvoiceNumber(ByVal pProjectID As String, ByVal pTransactionOption As String, ByVal pCustomInvoiceNumber As String) As String
        ' Generate next invoice number
        ' Included functionality that would increment the invoice number if duplicate is entered

        Dim strSQLString As String = ""
        Dim dr As DataRow
        Dim strInvPrefix As String = ""
        Dim strInvNum As String = ""
        Dim strNewInvNum As String = ""
        Dim strInvPostfix As String = ""
        Dim strInvRefNum As String = ""

        pProjectID = pProjectID.Trim

        If pProjectID <> "" Then

            strSQLString = "SELECT UseCustomInvNum, InvPrefix, InvNum, InvPostFix" & _
                            " FROM Project" & _
                            " WHERE ProjectID = '" & fp_SqlText(pProjectID) & "';"

            ' Rows(0) throws when no project matches. The exception reaches fp_ProcessInvoices,
            ' which skips the row.
            dr = gf_GetDataTable2(fcn_Connection, strSQLString, True).Rows(0)
            strInvPrefix = ""
            strInvPostfix = ""
            strInvNum = ""

            If pTransactionOption = "2" Then
                'If manual invoice is checked, Split the text into three parts
                Dim lsCusInvNumArray As String() = pCustomInvoiceNumber.Split(Chr(254))
                ' Needs three Chr(254)-separated parts; a value with fewer raises
                ' IndexOutOfRangeException, so the row is skipped.
                strInvPrefix = lsCusInvNumArray(0)
                strInvNum = lsCusInvNumArray(1)
                strInvPostfix = lsCusInvNumArray(2)
            ElseIf dr("UseCustomInvNum") = -1 Then 'if custom invoice number is checked
                ' -1 is the stored True value; any other value leaves the project on global
                ' numbering.
                strInvPrefix = dr("InvPrefix").ToString
                strInvNum = dr("InvNum").ToString
                strInvPostfix = dr("InvPostfix").ToString
            End If

            'If Manual Invoice is checked or UseCustomInvNum is checked
            If pTransactionOption = "2" OrElse dr("UseCustomInvNum") = -1 Then
                ' The number is always raised before the first lookup, so the stored value means
                ' the last number used.
                Dim lNewInvNum As Long


                Do
                    ' Convert.ToInt64 throws on a blank or non-numeric number part.
                    lNewInvNum = ((Convert.ToInt64(strInvNum)) + 1)
                    strInvNum = lNewInvNum.ToString
                    strNewInvNum = strInvPrefix & strInvNum & strInvPostfix
                    ' The loop ends only when this lookup returns "", meaning no invoice already
                    ' has the candidate number.
                    strInvRefNum = gf_ExecuteQueryScalar("SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum ='" & fp_SqlText(strNewInvNum) & "';", CType(Session.Item("cnGlobal"), OleDb.OleDbConnection))
                Loop Until strInvRefNum = ""
                strInvRefNum = strInvPrefix & strInvNum & strInvPostfix

                ' Comparing the text with 2 converts it to a number. Schedule-owned numbers go
                ' back in separated form so the caller can save them as NextInvNo; only
                ' project-level numbering writes the new number back to the Project table.
                If pTransactionOption = 2 Then
                    'Storing information in the format "prefix(254)number(254)postfix"
                    strInvRefNum = strInvPrefix & Chr(254) & strInvNum & Chr(254) & strInvPostfix
                Else
                    'Save new invoice number in the Project table only if it is not copied from a previous invoice
                    gf_ExecuteQuery(fcn_Connection, "UPDATE Project SET InvNum='" & fp_SqlText(strInvNum) & "' WHERE ProjectID='" & fp_SqlText(pProjectID) & "';")
                End If

            Else 'If global settings-invoice num generation is selected

                ' Global numbering through gf_AutoIncrement. The result is cut to 95 characters
                ' and its braces are removed before use.
                strInvRefNum = gf_AutoIncrement(gs_LastInvNum, "LastInvNum", False, "INV")

                If strInvRefNum.Trim <> "" AndAlso strInvRefNum.Length > 95 Then
                    strInvRefNum = strInvRefNum.Substring(0, 95)
                End If

                strInvRefNum = strInvRefNum.Replace("{", "").Replace("}", "")
            End If
        End If

        Return strInvRefNum

    End Function
    ''' <summary>
    ''' Copies every unpaid row (PayID null) carrying the template invoice number into a new
    ''' TransactionTable row with a new ID, dates and number. It refreshes project-dependent fields,
    ''' saves the row, updates running totals, copies manual detail lines and posts the row to AR.
    ''' The return value is the sum of the new rows' bill amounts; with no matching rows it returns
    ''' 0 and writes only the event-log entry.
    ''' </summary>
    Private Function fp_AddNewInvoice(ByVal pBasedOnInvoiceNumber As String, ByVal pTransactionInvNum As String, ByVal pInvoiceDate As Date, Optional ByVal pAssociateTE As Boolean = False, Optional ByVal pAssociateEL As Boolean = False, Optional ByVal pUseMemoOnInvoice As Boolean = False, Optional ByVal pInvocieMemo As String = "") As Decimal
        Dim dbInvTotal As Decimal = 0
        Try
            Dim sSQLstring As String
            Dim oCommandBuilder As OleDbCommandBuilder
            Dim cmdDataAdapter As OleDbCommand

            'Extracts information from TransactionTable to BaseOnInvoiceNumber
            sSQLstring = "SELECT * FROM TransactionTable WHERE TransactionInvNum = '" & fp_SqlText(pBasedOnInvoiceNumber) & _
                         "' AND PayID IS NULL;"
            ' Kept in fields because fp_CalcInvTotals saves through the same adapter and dataset.
            fda_TransactionTable = New OleDbDataAdapter(sSQLstring, fcn_Connection)
            fds_TransactionTable = New DataSet()
            ' The command builder derives the INSERT used by Update from this SELECT, and
            ' OverwriteChanges makes its generated WHERE clauses match on the key only.
            oCommandBuilder = New OleDbCommandBuilder(fda_TransactionTable)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            cmdDataAdapter = oCommandBuilder.GetUpdateCommand()
            cmdDataAdapter.Connection = fcn_Connection
            fda_TransactionTable.UpdateCommand = cmdDataAdapter
            fda_TransactionTable.Fill(fds_TransactionTable, "TransactionTable")

            Dim dr As DataRow
            Dim i As Integer
            Dim lguidID As Guid
            'Adds additional information needed so that old invoice copies into new invoice as a new transaction
            For i = 0 To fds_TransactionTable.Tables("TransactionTable").Rows.Count - 1

                ' VB evaluates a For loop's end once, so the new rows appended to this same table
                ' are not copied again.
                dr = fds_TransactionTable.Tables("TransactionTable").NewRow()
                ' New key and dates; the template's payment state is not carried over because only
                ' the columns set below are filled.
                dr.Item("TransactionID") = System.Guid.NewGuid()
                dr.Item("TransactionDate") = System.TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                dr.Item("InvoiceDate") = pInvoiceDate
                dr.Item("TransactionInvNum") = pTransactionInvNum
                dr.Item("TransactionInvSendBillFlag") = "Y"
                dr.Item("InvSendStatementFlag") = "Y"
                dr.Item("isLateFeeInvoice") = 0
                dr.Item("LastUpdated") = Date.UtcNow
                dr.Item("EmployeeID") = Session.Item("gs_UserID")
                dr.Item("HasLinkedFiles") = 0
                dr.Item("ApprovalStatus") = 0
                ' -1 marks a joint invoice, where the template number covers more than one row. A
                ' single-row template has Count 1 at i = 0 and gets 0.
                dr.Item("TransactionJointInv") = IIf(fds_TransactionTable.Tables(0).Rows.Count = 1, 0, -1)
                With fds_TransactionTable.Tables(0).Rows(i)
                    dr.Item("ProjectID") = .Item("ProjectID").ToString

                    ' Retainer applied on the template is added back, so the copy bills the gross
                    ' amount: 800 billed with 200 retainer applied becomes 1000. The copy's own
                    ' InvRetainerAmtApplied is reset to 0 below. A non-numeric value leaves the
                    ' amount as copied, because the error is absorbed.
                    dr.Item("TransactionInvBillAmt") = .Item("TransactionInvBillAmt")
                    Try
                        If .Item("InvRetainerAmtApplied").ToString <> "" AndAlso _
                           dr.Item("TransactionInvBillAmt").ToString <> "" Then
                            dr.Item("TransactionInvBillAmt") = CDec(dr.Item("TransactionInvBillAmt")) + CDec(.Item("InvRetainerAmtApplied"))
                        End If
                    Catch ex As Exception

                    End Try

                    dr.Item("TransactionManInv") = .Item("TransactionManInv")
                    dr.Item("TransactionManInvMiscAmt") = .Item("TransactionManInvMiscAmt")
                    dr.Item("TransactionInvDiscount") = .Item("TransactionInvDiscount")
                    dr.Item("MainServiceTaxAmt") = .Item("MainServiceTaxAmt")
                    dr.Item("MainExpenseTaxAmt") = .Item("MainExpenseTaxAmt")
                    dr.Item("Fixedfee") = .Item("Fixedfee")
                    dr.Item("ClientID") = .Item("ClientID")
                    dr.Item("ServiceAmt") = .Item("ServiceAmt")
                    dr.Item("ServiceTaxAmt") = .Item("ServiceTaxAmt")
                    dr.Item("ExpAmt") = .Item("ExpAmt")
                    dr.Item("ExpTaxAmt") = .Item("ExpTaxAmt")
                    dr.Item("IsDraft") = .Item("IsDraft")
                    dr.Item("CurrentMultiplier") = .Item("CurrentMultiplier")
                    dr.Item("CurrencyDataFormat") = .Item("CurrencyDataFormat")
                    ' Payments, retainage and the extra amounts start at zero on the copy.
                    dr.Item("UsedWUD") = 0
                    dr.Item("RetainageAmount") = 0
                    dr.Item("InvRetainerAmtApplied") = 0
                    dr.Item("TransactionManInvPaidToday") = 0
                    dr.Item("CRA") = 0
                    dr.Item("PRA") = 0
                    dr.Item("RetainagePayAmt") = 0
                    dr.Item("ExtraTaxAmount") = 0
                    dr.Item("calcExtraTaxAmtBilledToDate") = 0
                    dr.Item("ExtraExpAmount") = 0
                    dr.Item("calcExtraExpAmountBilledToDate") = 0
                    dr.Item("ExtraExpTaxAmount") = 0
                    dr.Item("calcExtraExpTaxAmtBilledToDate") = 0
                    ' Reference and RF numbers are derived from the new invoice number, not the
                    ' template's.
                    dr.Item("ReferenceNum") = gf_GETReferenceNum(pTransactionInvNum)
                    dr.Item("RFNumber") = gf_GetRFNumber(pTransactionInvNum)
                    ' The schedule's memo replaces the template's only when cell 15 is true.
                    If pUseMemoOnInvoice Then
                        dr.Item("TransactionMemo") = gf_CleanString(pInvocieMemo)
                    Else
                        dr.Item("TransactionMemo") = .Item("TransactionMemo")
                    End If
                    'Get message from the project table.
                    'Get adjusted fee for cost+fixedfee
                    'Get Term Id for the project
                    'Mark project to complete if all the service amount has been billed
                    sSQLstring = "SELECT MessageOnInvoice, ProjectConType, FixedFee, MSTNoItemTax, MainServiceTax, TermID, CurrencyID, ProjectStatus, ProjectConAmt,IncomeAccountID,ARAccountID ,ClassID "
                    sSQLstring &= "FROM Project WHERE ProjectID='" & fp_SqlText(.Item("ProjectID").ToString) & "';"

                    ' Project settings override template values: message, term, currency rate,
                    ' accounts, class and contract amount. They also drive the fixed-fee cap
                    ' below.
                    Dim drProjInfo As DataTable = gf_GetDataTable2(fcn_Connection, sSQLstring, True)

                    If Not drProjInfo Is Nothing AndAlso drProjInfo.Rows.Count > 0 Then
                        dr.Item("MessageOnInvoice") = drProjInfo.Rows(0).Item("MessageOnInvoice").ToString
                        ' For Cost + Fixed Fee contracts, a copy whose fee would take the project
                        ' past its fixed fee bills only the remainder, and the service amount
                        ' shrinks by the difference. With fee 1000, 900 already billed and a
                        ' template fee of 200, 1100 exceeds 1000, so the fee becomes 100 and a
                        ' service amount of 500 becomes 500 - 200 + 100 = 400.
                        If drProjInfo.Rows(0).Item("ProjectConType").ToString = "Cost + Fixed Fee" Then
                            ' Fee billed to date counts the project's invoices whose number is not
                            ' '0'. None yields "", which is turned into 0.
                            sSQLstring = "SELECT Sum(TransactionTable.FixedFee) AS SumfixedfeeAmountToDate From TransactionTable "
                            sSQLstring &= "WHERE TransactionTable.TransactionInvNum <> '0' GROUP BY TransactionTable.ProjectID "
                            sSQLstring &= "HAVING TransactionTable.ProjectID= '" & fp_SqlText(.Item("ProjectID").ToString) & "';"
                            Dim sumfixedfeeAmountToDate As String = gf_ExecuteQueryScalar(sSQLstring, fcn_Connection)
                            If sumfixedfeeAmountToDate.ToString.Trim = "" Then sumfixedfeeAmountToDate = "0"

                            Dim fixedFee As String = drProjInfo.Rows(0).Item("FixedFee").ToString
                            If fixedFee.ToString.Trim = "" Then fixedFee = "0"

                            Dim invoiceFixedFee As String = CStr(.Item("Fixedfee"))
                            If invoiceFixedFee.ToString.Trim = "" Then invoiceFixedFee = "0"
                            'Check inorder to find whether the fixed fee is the last bill
                            'If it's the last bill, you need to adjust the service amount
                            If CDbl(sumfixedfeeAmountToDate) + CDbl(invoiceFixedFee) > CDbl(fixedFee) Then
                                Dim adjustedfixedfee As Double = CDbl(fixedFee) - CDbl(sumfixedfeeAmountToDate)
                                Dim adjustedServiceAmt As Double = CDbl(.Item("ServiceAmt") - .Item("FixedFee") + adjustedfixedfee)
                                Dim adjustedServiceTaxAmt As Double = 0
                                dr.Item("Fixedfee") = adjustedfixedfee
                                dr.Item("ServiceAmt") = adjustedServiceAmt
                                'if MST no item tax is checked then adjustedServiceTaxAmt remains 0 
                                If drProjInfo.Rows(0).Item("MSTNoItemTax") <> -1 Then
                                    ' MSTNoItemTax -1 keeps the line-item service tax out of the
                                    ' base for the main service tax.
                                    adjustedServiceTaxAmt = CDbl(.Item("ServiceTaxAmt"))
                                End If
                                Dim strDiscountPreTaxAmt As String = mdlGProc.gf_GetSettings(fcn_Connection, "GENERAL_APPLYDISCOUNTTOPRETAXAMOUNT", "0", False, "", False)

                                ' With the setting blank or "0", main service tax is charged on
                                ' the whole base: 10% of 400 is 40. Otherwise the invoice discount
                                ' comes off first, so a discount of 50 gives 10% of 350 = 35, and
                                ' a discount at least as large as the base gives 0.
                                If strDiscountPreTaxAmt = "" Or strDiscountPreTaxAmt = "0" Then
                                    dr.Item("MainServiceTaxAmt") = ((adjustedServiceAmt + adjustedServiceTaxAmt) * drProjInfo.Rows(0).Item("MainServiceTax")) / 100
                                Else
                                    If (adjustedServiceAmt + adjustedServiceTaxAmt) > .Item("TransactionInvDiscount") Then
                                        dr.Item("MainServiceTaxAmt") = (((adjustedServiceAmt + adjustedServiceTaxAmt) - .Item("TransactionInvDiscount")) * drProjInfo.Rows(0).Item("MainServiceTax")) / 100
                                    Else
                                        dr.Item("MainServiceTaxAmt") = 0
                                    End If

                                End If

                                dr.Item("TransactionInvBillAmt") = (-1) * (.Item("ServiceAmt") + .Item("MainServiceTaxAmt"))
                                ' The bill total becomes adjusted service plus recomputed main
                                ' service tax, 400 + 40 = 440 in the example.
                                dr.Item("TransactionInvBillAmt") = adjustedServiceAmt + dr.Item("MainServiceTaxAmt")
                            End If
                        End If


                        ' TermID replaces the copied value only when the project has one.
                        If drProjInfo.Rows(0).Item("TermID").ToString.Trim <> "" Then
                            Dim lTermID As Guid = New Guid(drProjInfo.Rows(0).Item("TermID").ToString)
                            dr.Item("TermID") = lTermID
                        End If

                        'If project is in foreign currency then get the exchange rate and add into transaction table
                        If drProjInfo.Rows(0).Item("CurrencyID").ToString.Trim <> "" Then
                            Dim strCurrentMultiplier As Single
                            Dim strdataFormat As String

                            ' For a project in a foreign currency, gp_subGetCurMF fills the
                            ' multiplier and data format through its ByRef arguments.
                            lguidID = New Guid(drProjInfo.Rows(0).Item("CurrencyID").ToString)
                            With lguidID
                                gp_subGetCurMF(.ToString, strCurrentMultiplier, strdataFormat)
                                dr.Item("CurrentMultiplier") = strCurrentMultiplier
                                dr.Item("CurrencyDataFormat") = strdataFormat
                            End With
                        End If
                        'Inorder to add income account to new transaction
                        If String.IsNullOrEmpty(Convert.ToString(drProjInfo.Rows(0).Item("IncomeAccountID"))) = True Then
                            'if project income account is added as "Blank(use Client income account)"
                            dr.Item("IncomeAccountID") = ccDefaultIncomeAccount

                        ElseIf Not String.IsNullOrEmpty(Convert.ToString(drProjInfo.Rows(0).Item("IncomeAccountID"))) = True Then
                            ' A blank project income account falls back to ccDefaultIncomeAccount,
                            ' otherwise the project's own is used. AR accounts follow the same
                            ' rule with ccARAccount.
                            dr.Item("IncomeAccountID") = drProjInfo.Rows(0).Item("IncomeAccountID")
                        End If
                        If String.IsNullOrEmpty(Convert.ToString(drProjInfo.Rows(0).Item("ARAccountID"))) = True Then
                            'if project AR account is added as"Blank(use Client AR account)"
                            dr.Item("ARAccountID") = ccARAccount
                        ElseIf Not String.IsNullOrEmpty(Convert.ToString(drProjInfo.Rows(0).Item("ARAccountID"))) = True Then
                            dr.Item("ARAccountID") = drProjInfo.Rows(0).Item("ARAccountID")
                        End If
                        If Not String.IsNullOrEmpty(Convert.ToString(drProjInfo.Rows(0).Item("ClassID"))) = True Then
                            dr.Item("ClassID") = drProjInfo.Rows(0).Item("ClassID")
                        End If
                        If Not String.IsNullOrEmpty(Convert.ToString(drProjInfo.Rows(0).Item("ProjectConAmt"))) = True Then
                            dr.Item("ProjectConAmt") = drProjInfo.Rows(0).Item("ProjectConAmt")
                        End If


                    End If

                    ' Update sends only pending rows. The loaded template rows are Unchanged, so
                    ' only this new row is inserted, and it is accepted afterwards so the next
                    ' pass does not insert it again.
                    fds_TransactionTable.Tables("TransactionTable").Rows.Add(dr)

                    fda_TransactionTable.Update(fds_TransactionTable.Tables("TransactionTable"))

                    ' With FRMBILLREV_AUTO_COMPLETED set to "1", the project is marked Completed
                    ' once its total service plus service tax reaches the contract amount. A
                    ' project already Completed, or one without a contract amount, leaves
                    ' strConAmount at "0" and is not touched. With a contract of 5000, billing
                    ' 4600 plus 400 tax reaches it.
                    If mdlGProc.gf_GetSettings(fcn_Connection, "FRMBILLREV_AUTO_COMPLETED", "0", False, "", False) = "1" Then
                        sSQLstring = "SELECT SUM(TransactionTable.ServiceAmt), SUM(TransactionTable.ServiceTaxAmt) FROM " & _
                            "TransactionTable WHERE ProjectID ='" & fp_SqlText(.Item("ProjectID").ToString) & "';"
                        Dim dtTrans As DataTable = gf_GetDataTable2(fcn_Connection, sSQLstring, True)
                        Dim strServiceAmt As String = ""
                        Dim strServiceTaxAmt As String = ""
                        Dim strConAmount As String = ""

                        If Not dtTrans Is Nothing AndAlso dtTrans.Rows.Count > 0 Then
                            strServiceAmt = dtTrans.Rows(0).Item(0).ToString.Trim
                            strServiceTaxAmt = dtTrans.Rows(0).Item(1).ToString.Trim
                        End If
                        dtTrans.Dispose()


                        If Not drProjInfo Is Nothing AndAlso drProjInfo.Rows.Count > 0 Then
                            If drProjInfo.Rows(0).Item("ProjectStatus").ToString <> "Completed" Then
                                strConAmount = drProjInfo.Rows(0).Item("ProjectConAmt")
                            End If
                        End If


                        If strConAmount.ToString.Trim = "" Then
                            strConAmount = "0"
                        End If
                        If strServiceAmt = "" Then
                            strServiceAmt = "0"
                        End If
                        If strServiceTaxAmt = "" Then
                            strServiceTaxAmt = "0"
                        End If

                        If CDbl(strConAmount) > 0 AndAlso CDbl(strServiceAmt) + CDbl(strServiceTaxAmt) >= CDbl(strConAmount) Then
                            Dim strMsg As String
                            strMsg = "One or More of your projects has been billed 100%." & vbLf & "Would you like to change the Status of those Project to 'Completed'?"
                            ' The status change is logged under the user as a Modify on the
                            ' project.
                            gf_ExecuteQuery(fcn_Connection, "UPDATE Project SET ProjectStatus ='Completed' WHERE ProjectID ='" & fp_SqlText(.Item("ProjectID").ToString) & "';")
                            mdlGProc.WriteToEventLogFile(Session.Item("gs_UserID").ToString, "Memorized Invoices", "Modify", .Item("ProjectID").ToString)
                        End If
                    End If



                    ' Passes the new row's ID: totals are computed over the project's other
                    ' transactions, written onto this row, and saved through fda_TransactionTable.
                    fp_CalcInvTotals(dr.Item("TransactionID"), .Item("ProjectID"), fds_TransactionTable.Tables(0), 0)
                    ' Manual invoices get the template transaction's detail lines copied to the
                    ' new transaction. Depending on cell 12, unbilled time and expenses are
                    ' attached as well.
                    If .Item("TransactionManInv") <> 0 Then 'if transaction is Manual invoice tye then insert relevant manual details into ManInvDetail table.
                        Dim oCommandBuilderMD As OleDbCommandBuilder
                        Dim sSQLstringMD As String
                        Dim fda_ManInvDetail As OleDbDataAdapter
                        Dim fds_ManInvDetail As DataSet
                        Dim drMID As DataRow
                        Dim jj As Integer


                        ' The template's TransactionID is written as a GUID literal in each
                        ' provider's syntax.
                        If UCase(Session.Item("gs_DataProvider")) = "SQL" Then
                            sSQLstringMD = "SELECT * FROM ManInvDetail WHERE TransactionID = " _
                                    & "'{" & .Item("TransactionID").ToString & "}' ;"
                        Else
                            sSQLstringMD = "SELECT * FROM ManInvDetail WHERE TransactionID = " _
                                   & "{guid {" & .Item("TransactionID").ToString & "}} ;"

                        End If


                        fda_ManInvDetail = New OleDbDataAdapter(sSQLstringMD, fcn_Connection)
                        fds_ManInvDetail = New DataSet
                        oCommandBuilderMD = New OleDbCommandBuilder(fda_ManInvDetail)

                        fda_ManInvDetail.Fill(fds_ManInvDetail, "ManInvDetail")


                        ' The loop bound is fixed at the loaded count, so the copies added here
                        ' are not copied again.
                        For jj = 0 To fds_ManInvDetail.Tables(0).Rows.Count - 1
                            drMID = fds_ManInvDetail.Tables("ManInvDetail").NewRow()
                            ' Each copied detail line gets its own new key and points at the new
                            ' transaction.
                            drMID.Item("ManInvDetailID") = System.Guid.NewGuid()
                            drMID.Item("TransactionID") = dr.Item("TransactionID")
                            drMID.Item("LastUpdated") = Date.UtcNow
                            With fds_ManInvDetail.Tables("ManInvDetail").Rows(jj)
                                drMID.Item("ManInvDetailDesc") = .Item("ManInvDetailDesc")
                                drMID.Item("ManInvDetailAmt") = .Item("ManInvDetailAmt")
                                drMID.Item("ManInvDetailTaxPerc") = .Item("ManInvDetailTaxPerc")
                                drMID.Item("ManInvDetailTaxAmt") = .Item("ManInvDetailTaxAmt")
                                drMID.Item("ManInvDetailTot") = .Item("ManInvDetailTot")
                                drMID.Item("ExpFlag") = .Item("ExpFlag")
                                drMID.Item("ManInvLineNum") = .Item("ManInvLineNum")
                                drMID.Item("PercentComplete") = .Item("PercentComplete")
                                drMID.Item("ManInvItemID") = .Item("ManInvItemID")
                                drMID.Item("ManInvItemType") = .Item("ManInvItemType")
                                drMID.Item("ItemUnits") = .Item("ItemUnits")
                                drMID.Item("ItemRate") = .Item("ItemRate")

                            End With

                            'Add the new row to the DataTable.
                            fds_ManInvDetail.Tables("ManInvDetail").Rows.Add(drMID)
                        Next
                        'Update the Database Table (Query) with the updated DataTable (dataAdapter)
                        fda_ManInvDetail.Update(fds_ManInvDetail.Tables("ManInvDetail"))

                        If pAssociateTE = True Then
                            ' Time entries receive the service share: bill total minus expenses
                            ' and expense tax, so 440 - (0 + 0) = "440" in the example.
                            fp_TEProcessedForB(.Item("ProjectID"), CType(dr.Item("TransactionID"), System.Guid), _
                                CStr(dr.Item("TransactionInvBillAmt") - (dr.Item("ExpAmt") + dr.Item("ExptaxAmt"))))
                        End If

                        If pAssociateEL = True Then
                            ' Expenses are linked by project and transaction only, so every
                            ' unbilled, posted expense of the project is attached.
                            fp_ExpProcessedForB(.Item("ProjectID"), CType(dr.Item("TransactionID"), System.Guid))
                        End If
                    End If

                    ' Adds to the total returned to the caller for the summary; each new row is
                    ' also posted to the AR tables right after this.
                    dbInvTotal += CDec(dr.Item("TransactionInvBillAmt"))
                End With
                'Insert records into AR-GL table
                gp_InsertInvoicesIntoAR(dr.Item("TransactionID").ToString, False, Nothing)
            Next

            ' One event-log entry per template number, whatever the number of rows copied.
            mdlGProc.WriteToEventLogFile(Session.Item("gs_UserID").ToString, "Memorized Invoices", "Bill", pTransactionInvNum + ": Manual Invoice")

        Catch ex As Exception
            ' Rethrown so fp_ProcessInvoices skips the row; rows already saved stay in place.
            Throw
        End Try
        Return dbInvTotal

    End Function


    ''' <summary>
    ''' Recomputes project-to-date totals for one transaction from every other transaction of the
    ''' project with a number other than '0'. Rows without PayID add to billed amounts and the
    ''' last-bill details. Rows with PayID add payments, credits and write-offs according to their
    ''' payment's method. Results go onto the row of pDtTrans2 with that ID and are saved through
    ''' fda_TransactionTable; exceptions are swallowed.
    ''' </summary>
    Private Sub fp_CalcInvTotals(ByRef guidTransaction As System.Guid, ByRef project As String, ByRef pDtTrans2 As DataTable, ByVal pPaidToday As Decimal)
        '----------------------------------------------------------------------------
        ' Proc: CalcInvTotals
        ' Desc: Update the transaction table totals.
        '----------------------------------------------------------------------------
        Dim da As OleDbDataAdapter
        Dim ds As New DataSet
        Dim drPay() As DataRow
        Dim guidPayID As Guid
        Dim l As Integer
        Dim drTrans() As DataRow
        Dim cmdDataAdapter As New OleDbCommand
        Dim sSQLstring As String = ""

        Try
            Dim AmountBilledtoDate As Double = 0
            Dim AmountPaidtoDate As Double = 0
            Dim AmtWriteOfftoDate As Double = 0
            Dim AmtCreditedtoDate As Double = 0
            Dim AmtOwedToDate As Double = 0
            Dim AmtExpBilledtoDate As Double = 0
            Dim AmtServiceBilledtoDate As Double = 0
            Dim AmtSrvTaxBilledtoDate As Double = 0
            Dim MSTBilledToDate As Double = 0
            Dim METBilledToDate As Double = 0
            Dim AmtExpTaxBilledtoDate As Double = 0
            Dim LastBillAmt As Double = 0
            Dim LastBillPaymentAmt As Double = 0
            Dim HoursWorked As Double = 0
            Dim AmtBillabletoDate As Double = 0

            Dim guidRowPayID As Guid
            Dim lsPayMethod As String
            Dim lsPayDate As String
            Dim lsNewPayDate As String
            Dim lsLastBillDate As String
            Dim lsLastBillInvNum As String = "0"
            Dim lsLastBill As String = ""
            Dim lngHoursWorked As Double
            Dim lngBillable As Long
            Dim retainerAmtApplied As Double = 0
            Dim RetainagePayAmt As Double = 0
            Dim RetainageAmount As Double = 0

            'Modify the next statement if multi-currency is impemented
            mdlGDataAccess.gp_cnGlobal(True)

            With cmdDataAdapter
                .CommandType = CommandType.Text
                .Connection = fcn_Connection
                'CommandTimeOut Read From web.config
                If Web.HttpContext.Current.Session.Item("BQCommandTimeOut") IsNot Nothing Then
                    ' The session's BQCommandTimeOut, in seconds, overrides the default timeout.
                    cmdDataAdapter.CommandTimeout = CInt(Web.HttpContext.Current.Session.Item("BQCommandTimeOut"))
                End If
            End With

            ' Defaults: pay method "5" and a 1900 floor date, so any real invoice or payment date
            ' replaces them.
            lsPayMethod = "5"
            lsLastBillInvNum = "0"
            lsPayDate = "1/1/1900"
            lsLastBillDate = "1/1/1900"
            lsLastBill = ""
            ' get data from payment
            sSQLstring = "SELECT PayID, PayMethod, PayDate FROM Payment;"
            ' The whole Payment table is loaded once so each PayID can be resolved in memory.
            da = New OleDbDataAdapter(sSQLstring, fcn_Connection)


            da.Fill(ds, "Payment")
            '//PAYMENTS FOR EACH TRANSACTION W.R.T TO CURRENT TRANSACTION
            'Get Data from TransactionTable except joined transactions and redundant transactions
            'No GUIDS ARE WRITTEN--- THEY ARE ALREADY IN TABLE AS GUID
            sSQLstring = "SELECT * FROM TransactionTable"
            sSQLstring &= " WHERE ProjectID = '" & fp_SqlText(project) & "' And "
            ' The transaction being totalled is excluded, as are rows whose invoice number is '0'.
            sSQLstring &= "(TransactionID <> '{" & guidTransaction.ToString & "}') And TransactionInvNum <> '0';"
            cmdDataAdapter.CommandText = sSQLstring
            ' Reuses the adapter with the timed-out command to fill a second table in the same
            ' dataset.
            da.SelectCommand = cmdDataAdapter
            da.Fill(ds, "Trans")
            'If both DB has GUID as field, hence, comparision is done thru quotes for JET although GUID is normally done thru squares
            For l = 0 To ds.Tables("Trans").Rows.Count - 1
                Dim segvalue As String

                ' An empty PayID marks an invoice row; any other value marks a payment applied to
                ' the project.
                If IsDBNull(ds.Tables("Trans").Rows(l).Item("PayID")) Then
                    segvalue = ""
                Else
                    guidRowPayID = ds.Tables("Trans").Rows(l).Item("PayID")
                    segvalue = guidRowPayID.ToString
                End If
                Select Case segvalue
                    Case "", "0" 'if no row with transaction pay ID
                        'this is the original transaction.
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("TransactionInvBillAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        ' Implicit conversion turns the text into a Double before adding, so "250"
                        ' adds 250.
                        AmountBilledtoDate += sSQLstring
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("ServiceAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        AmtServiceBilledtoDate += sSQLstring
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("ExpAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        AmtExpBilledtoDate += sSQLstring
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("ServiceTaxAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        AmtSrvTaxBilledtoDate += sSQLstring
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("MainServiceTaxAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        MSTBilledToDate += sSQLstring
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("MainExpenseTaxAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        METBilledToDate += sSQLstring
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("ExpTaxAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        AmtExpTaxBilledtoDate += sSQLstring
                        'Get last transaction to bill for each project here
                        If CDate(lsLastBillDate) < ds.Tables("Trans").Rows(l).Item("InvoiceDate") Or _
                            (lsLastBillDate = CStr(ds.Tables("Trans").Rows(l).Item("InvoiceDate")) And _
                             UCase(lsLastBillInvNum) <= UCase(ds.Tables("Trans").Rows(l).Item("TransactionInvNum"))) Then
                            ' The last bill is the latest InvoiceDate. On a tie, invoice numbers
                            ' are compared as upper-case text, so "INV9" wins over "INV10".
                            lsLastBillInvNum = ds.Tables("Trans").Rows(l).Item("TransactionInvNum")
                            lsLastBillDate = ds.Tables("Trans").Rows(l).Item("InvoiceDate")
                            sSQLstring = CStr(ds.Tables("Trans").Rows(l).Item("TransactionInvBillAmt")) & ""
                            If sSQLstring = "" Then sSQLstring = "0"
                            LastBillAmt = sSQLstring
                            lsLastBill = lsLastBillDate
                        End If
                        'Retainage Amount Applied to Date
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("RetainageAmount") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        RetainageAmount += sSQLstring
                    Case Else '//All other transactions of this project

                        'Retainer Amount Applied to Date
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("InvRetainerAmtApplied") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        retainerAmtApplied += sSQLstring
                        '//When processing the next invoice paid by the last pay,
                        '//record the payment effect on last invoice.
                        'Ensure pay ID has changed from earlier to avoid adding again
                        If Not (guidPayID.Equals(ds.Tables("Trans").Rows(l).Item("PayID"))) Then
                            ' The Payment table is searched only when PayID changes from the
                            ' previous row. Consecutive rows of one payment reuse its method and
                            ' date, and an unknown PayID keeps the previous values.
                            guidPayID = ds.Tables("Trans").Rows(l).Item("PayID")
                            drPay = ds.Tables("Payment").Select("PayID = '" & guidPayID.ToString & "'")

                            If drPay.Length > 0 Then
                                lsPayMethod = drPay(0).Item("PayMethod") & ""
                                If lsPayMethod = "" Then lsPayMethod = "5"
                                lsNewPayDate = drPay(0).Item("PayDate")
                            End If
                        End If
                        '//Use the latest payment on the transaction to calc paid amt & writeoff
                        ' compare whether the date of the current transaction pay id is less than or equal to
                        ' the last transactions pay id, if it is
                        ' store the current transaction pay id date and make the pay date equal to the current pay id date
                        If CDate(lsPayDate) <= CDate(lsNewPayDate) Then
                            ' Keeps the latest payment's date and its applied amount as the last
                            ' bill payment.
                            lsPayDate = lsNewPayDate
                            guidPayID = ds.Tables("Trans").Rows(l).Item("PayID")
                            LastBillPaymentAmt = ds.Tables("Trans").Rows(l).Item("TransactionPayAmtApplied")
                        End If
                        '//Apply the Pay or Writeoff
                        'Not COngesting on finding out whether the transaction is the latest paid txn id
                        'adding just all payments attached to the transaction
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("TransactionPayAmtApplied") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        ' Methods 1, 2, 5, 7, 8, 9, A, 12, 13, 14 and 6 count as paid, 3 as
                        ' credited and 4 as written off; any other method is not counted.
                        Select Case lsPayMethod
                            Case "1", "2", "5", "7", "8", "9", "A", "12", "13", "14"
                                AmountPaidtoDate += sSQLstring 'CashReceipt or CreditCard or Deposit or Misc.Cost or Retainer or IncAdj-Pos or IncAdj-Neg
                            Case "3"
                                AmtCreditedtoDate += sSQLstring  'CRWrBill (to previous years credit account)
                            Case "4"
                                AmtWriteOfftoDate += sSQLstring 'WriteOff current payment (to current years writeoff account)
                            Case "6" 'InvoicePayment
                                AmountPaidtoDate += sSQLstring
                        End Select

                        'Retainage Amount Applied by Pay
                        sSQLstring = ds.Tables("Trans").Rows(l).Item("RetainagePayAmt") & ""
                        If sSQLstring = "" Then sSQLstring = "0"
                        RetainagePayAmt += sSQLstring
                End Select
            Next

            'Calculations here...
            AmountPaidtoDate = AmountPaidtoDate - CDbl(pPaidToday)
            ' pPaidToday is 0 when called from fp_AddNewInvoice. Owed = billed - (paid + credited
            ' + written off), so 5000 - (3000 + 200 + 100) = 1700.
            AmtOwedToDate = AmountBilledtoDate - (AmountPaidtoDate + AmtCreditedtoDate + AmtWriteOfftoDate)

            sSQLstring = "SELECT Sum(TimeEntry.TEHours) AS SumOfTEHours "
            sSQLstring &= "From Timeentry "
            sSQLstring &= "WHERE (((TimeEntry.TransactionID)= '" & guidTransaction.ToString & "') AND "
            sSQLstring &= "((TimeEntry.TEBillStatus)='P'));"
            ' Hours of time entries already linked to this transaction with status 'P'.
            lngHoursWorked = CDbl(gf_ExecuteQueryScalar(sSQLstring, CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), "Double"))
            HoursWorked = 0
            If lngHoursWorked <> 0 Then
                'awip it is a straight 'ADD' processm no 'MULTIPLY' involved
                HoursWorked = lngHoursWorked
            Else
                'Avoid the <NULL Value> Error
                HoursWorked = 0
            End If

            'Get Amount Front Fill Billed to Date from TimeEntry by joining
            sSQLstring = "SELECT Sum(TEHours*TEBillRate) AS AmtBillabletoDate "
            sSQLstring &= "From TimeEntry "
            sSQLstring &= "WHERE (((TimeEntry.TransactionID)= '" & guidTransaction.ToString & "') AND "
            sSQLstring &= "((TimeEntry.TEBillStatus)='P'));"
            cmdDataAdapter.CommandText = sSQLstring
            ' CLng rounds to whole units with halves going to even, so 1234.5 gives 1234.
            lngBillable = CLng(gf_ExecuteQueryScalar(sSQLstring, CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), "Double"))
            If lngBillable <> 0 Then
                'awip it is a straight 'ADD' processm no 'MULTIPLY' involved
                AmtBillabletoDate = lngBillable
            Else
                'Avoid the <NULL Value> Error
                AmtBillabletoDate = 0
            End If

            sSQLstring = "SELECT Sum(ELChgAmt) AS AmtBillabletoDate "
            sSQLstring &= "From ExpenseLog "
            sSQLstring &= "WHERE (((ExpenseLog.TransactionID)= '" & guidTransaction.ToString & "') AND "
            sSQLstring &= "((ExpenseLog.ElBilled)='P'));"

            If lngBillable <> 0 Then
                'awip it is a straight 'ADD' processm no 'MULTIPLY' involved
                AmtBillabletoDate += lngBillable

            End If


            ' copied from browse.aspx.vb
            drTrans = pDtTrans2.Select("TransactionID = '" & guidTransaction.ToString & "'")
            ' The row is looked up in the table passed in, the one fda_TransactionTable filled, so
            ' saving through that adapter writes it.
            If drTrans.Length > 0 Then
                drTrans(0).BeginEdit()
                drTrans(0).Item("calcAmtBilledtoDate") = AmountBilledtoDate
                drTrans(0).Item("calcAmtPaidtoDate") = AmountPaidtoDate
                drTrans(0).Item("calcAmtCreditedtoDate") = AmtCreditedtoDate
                drTrans(0).Item("calcAmtWriteOfftoDate") = AmtWriteOfftoDate 'Amt Wrote Off
                drTrans(0).Item("calcAmtOwedToDate") = AmtOwedToDate
                drTrans(0).Item("calcHoursWorked") = HoursWorked
                drTrans(0).Item("calcLastBillAmt") = LastBillAmt
                drTrans(0).Item("calcLastBillPayAmt") = LastBillPaymentAmt

                'Date field should never be set to a null value
                If lsLastBill <> "" Then
                    ' Without an earlier invoice the last-bill date is left as it is and never set
                    ' to a null value.
                    drTrans(0).Item("calcLastBillDate") = CDate(lsLastBill)
                End If
                drTrans(0).Item("calcTotRetAmtApplied") = retainerAmtApplied
                drTrans(0).Item("calcLastBillInvNum") = lsLastBillInvNum


                drTrans(0).Item("calcServiceAmtBilledtoDate") = AmtServiceBilledtoDate
                drTrans(0).Item("calcExpAmtBilledtoDate") = AmtExpBilledtoDate
                drTrans(0).Item("calcServiceTaxAmtBilledtoDate") = AmtSrvTaxBilledtoDate
                ' new fields added
                drTrans(0).Item("calcMSTBilledToDate") = MSTBilledToDate
                drTrans(0).Item("calcMETBilledToDate") = METBilledToDate
                drTrans(0).Item("calcExpTaxAmtBilledToDate") = AmtExpTaxBilledtoDate
                drTrans(0).Item("CalcRetainageAmtToDate") = RetainageAmount
                drTrans(0).Item("CalcRetainagePayAmtToDate") = RetainagePayAmt
                drTrans(0).EndEdit()
                If fds_TransactionTable.HasChanges Then
                    ' Depends on fp_AddNewInvoice having filled the fields; writes the calc
                    ' columns onto the row it has just inserted.
                    fda_TransactionTable.Update(fds_TransactionTable, "TransactionTable")
                End If
            End If
        Catch ex As Exception
        Finally
            drTrans = Nothing
            drPay = Nothing
            ds.Dispose()
            da.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Links the project's unbilled, posted time entries without BRID to the transaction and marks
    ''' them 'P'. It then scales each linked entry's WUD so their billed value matches the pre-tax
    ''' service amount passed in, and renumbers them in creation order. On Error sends any failure
    ''' to the cleanup label; the status update may already be saved by then.
    ''' </summary>
    Private Sub fp_TEProcessedForB(ByVal ls_ProjectID As String, ByVal lg_TransactionID As Guid, ByVal ls_currentServiceAmount As String)
        On Error GoTo BM_General_Err
        Dim strSqlString As String
        Dim fda_TE As OleDbDataAdapter
        Dim dtTE As DataTable
        Dim oCommandBuilderTE As OleDbCommandBuilder
        Dim strTEServiceAmt As String
        Dim strTESrvTaxAmt As String
        Dim strPercentage As String
        Dim dblPercentage As Double
        Dim OleDbCmdAdapTE As New OleDb.OleDbCommand
        Dim cmdTE As OleDb.OleDbCommand
        Dim intCount As Integer

        '//this fn is repeatedly called to associate all applicable T/E's with transaction
        strSqlString = "UPDATE TimeEntry SET TEBillStatus = 'P', "
        ' Entries with status 'N' or blank, no BRID and TEPosted -1 are linked, using the
        ' provider's GUID literal.
        Select Case CStr(Session.Item("gs_DataProvider"))
            Case "SQL" : strSqlString &= "TransactionID ='{" & lg_TransactionID.ToString & "}' "
            Case Else : strSqlString &= "TransactionID ={guid {" & lg_TransactionID.ToString & "}} "
        End Select

        strSqlString &= " WHERE ((TEBillStatus='N' OR TEBillStatus='') AND  BRID IS NULL AND " & _
          " ProjectID= '" & fp_SqlText(ls_ProjectID) & "') AND TEPosted=-1;"

        gf_ExecuteQueryScalar(strSqlString, CType(fcn_Connection, OleDb.OleDbConnection))
        Select Case CStr(Session.Item("gs_DataProvider"))
            Case "SQL"
                ' SQL Server rounds each WUD × hours × rate to gs_DecimalPlaces. Jet formats it
                ' with the session NumberFormat, commas turned into dots.
                strSqlString = "SELECT SUM(ROUND(CAST((TimeEntry.WUD)*TEHours*TEBillRate AS DECIMAL(14,4)),"
                strSqlString &= "" & CStr(gs_DecimalPlaces) & ")) FROM TimeEntry "
                strSqlString &= "WHERE TransactionID ='{" & lg_TransactionID.ToString & "}' AND TEBill<>0;"
            Case Else
                Dim ls_NumericFormat As String = CStr(Session("NumberFormat")).Replace(CChar(","), CChar("."))
                strSqlString = "SELECT SUM(FORMAT((TimeEntry.WUD)*TEHours*TEBillRate,'" & ls_NumericFormat & "')) FROM TimeEntry "
                strSqlString &= "WHERE TransactionID ={guid {" & lg_TransactionID.ToString & "}} AND TEBill<>0;"
        End Select

        strTEServiceAmt = gf_ExecuteQueryScalar(strSqlString, CType(fcn_Connection, OleDb.OleDbConnection))
        'Rounding based on the Decimal places setting (0.5 becomes 1 and vice versa)
        strSqlString = "SELECT SUM(ROUND((TimeEntry.WUD)*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
        ' Line tax = value × (tetax1 + tetax2 + tetax3) / 100, rounded to gs_DecimalPlaces.
        strSqlString += "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)),"
        strSqlString += "" & CStr(gs_DecimalPlaces) & ")) AS ServiceTaxAmt FROM TimeEntry "

        Select Case CStr(Session.Item("gs_DataProvider"))
            Case "SQL" : strSqlString += "WHERE TransactionID ='{" & lg_TransactionID.ToString & "}' AND TEBill<>0;"
            Case Else : strSqlString += "WHERE TransactionID ={guid {" & lg_TransactionID.ToString & "}}  AND TEBill<>0;"
        End Select

        strTESrvTaxAmt = gf_ExecuteQueryScalar(strSqlString, CType(fcn_Connection, OleDb.OleDbConnection))
        'Error proof
        If strTEServiceAmt = "" Then
            ' No billable linked entries: WUD stays as it is.
            Exit Sub
        End If

        ' Gross-up factor: a service amount of 1000 with 100 tax gives 1.1. Below 0.01 the factor
        ' is 1, which avoids dividing by a zero amount.
        If CDbl(strTEServiceAmt) < 0.01 Then
            dblPercentage = 1
        Else
            dblPercentage = (CDbl(strTEServiceAmt) + CDbl(strTESrvTaxAmt)) / CDbl(strTEServiceAmt)

        End If
        ' Removes tax from the amount passed in, so 880 / 1.1 = 800.
        ls_currentServiceAmount = CDbl(ls_currentServiceAmount) / dblPercentage

        ' The comparison yields True or False, which CDec turns into -1 or 0, and If treats any
        ' non-zero value as true. The ratio is therefore used exactly when the entries' service
        ' amount is positive: 800 / 1000 = 0.8 scales every WUD by 0.8.
        If CDec(CDec(strTEServiceAmt) > 0) Then

            strPercentage = (CDec(CDec((ls_currentServiceAmount)) / CDec(strTEServiceAmt))).ToString

        Else
            strPercentage = "1"

        End If

        dtTE = New DataTable

        'Getting the TEIDs of those entrys which has been applied with this invocie
        strSqlString = "SELECT TEID, LineNumber, WUD FROM TimeEntry "

        ' All entries linked to the transaction, earlier ones included, are renumbered 1, 2, 3 in
        ' CreatedOn order.
        Select Case CStr(Session.Item("gs_DataProvider"))
            Case "SQL" : strSqlString &= "WHERE TransactionID ='{" & lg_TransactionID.ToString & "}' AND TEBill<>0 "
            Case Else : strSqlString &= "WHERE TransactionID ={guid {" & lg_TransactionID.ToString & "}} AND TEBill<>0 "
        End Select
        strSqlString += " ORDER BY CreatedOn;"

        'Following steps are not being using DB.Transaction just because EL amount should not depend on T/E amount, it should be different from one another.
        cmdTE = New OleDb.OleDbCommand(strSqlString, CType(fcn_Connection, OleDb.OleDbConnection))
        fda_TE = New OleDbDataAdapter(cmdTE)
        oCommandBuilderTE = New OleDbCommandBuilder(fda_TE)
        fda_TE.Fill(dtTE)
        If Not dtTE Is Nothing Then
            For intCount = 0 To dtTE.Rows.Count - 1
                dtTE.Rows(intCount).BeginEdit()
                dtTE.Rows(intCount).Item("LineNumber") = intCount + 1
                dtTE.Rows(intCount).Item("WUD") = CDbl(strPercentage) * CDbl(dtTE.Rows(intCount).Item("WUD"))
                dtTE.Rows(intCount).EndEdit()
            Next
        End If

        ' Writes LineNumber and WUD back through the command builder's UPDATE.
        fda_TE.Update(dtTE)

        fda_TE.Dispose()
        cmdTE.Dispose()
        dtTE.Dispose()
        GoTo closing_options
' Error path: disposes the command and exits through closing_options, with no message or log.
BM_General_Err:
        OleDbCmdAdapTE.Dispose()
        Resume closing_options
closing_options:

    End Sub
    ''' <summary>
    ''' Links the project's unbilled expense entries (ELBilled 'N', blank or null; no BRID; ELPosted
    ''' -1 or 1) to the transaction as 'P', then renumbers LineNumber in CreatedOn order. Failures
    ''' are swallowed.
    ''' </summary>
    Private Sub fp_ExpProcessedForB(ByVal ls_ProjectID As String, ByVal lg_TransactionID As Guid) 'only project is passed because of same purpose with TE update
        Dim strSqlString As String
        Dim fda_EL As OleDbDataAdapter
        Dim dtEL As DataTable
        Dim oCommandBuilderEL As OleDbCommandBuilder
        Dim OleDbCmdAdapEL As New OleDb.OleDbCommand
        Dim cmdEL As OleDb.OleDbCommand
        Dim intCount As Integer

        Try

            '//this fn is repeatedly called to associate all applicable T/E's with transaction

            Select Case UCase(Session.Item("gs_DataProvider"))
                ' Same provider split for the GUID literal as in fp_TEProcessedForB.
                Case "SQL"
                    strSqlString = "UPDATE ExpenseLog SET ELBilled = 'P', TransactionID ='{" & lg_TransactionID.ToString & "}'"
                Case Else
                    strSqlString = "UPDATE ExpenseLog SET ELBilled = 'P', TransactionID ={guid {" & lg_TransactionID.ToString & "}}"
            End Select
            'WUD is always going to be '1',( WUD is multiplied while billing by TEUnits)
            strSqlString = strSqlString & " WHERE ((ELBilled='N' OR ELBilled='' OR ELBilled IS NULL) AND (ProjectID = '" & fp_SqlText(ls_ProjectID) & "') And "
            strSqlString &= "BRID IS NULL And ((ELPosted) =-1  or (ELPosted) = 1));"

            gf_ExecuteQueryScalar(strSqlString, CType(fcn_Connection, OleDb.OleDbConnection))
            dtEL = New DataTable

            'Getting the TEIDs of those entrys which has been applied with this invocie
            Select Case UCase(Session.Item("gs_DataProvider"))
                Case "SQL"
                    strSqlString = "SELECT * FROM ExpenseLog WHERE TransactionID ='{" & lg_TransactionID.ToString & "}'"
                Case Else
                    strSqlString = "SELECT * FROM ExpenseLog WHERE TransactionID ={guid {" & lg_TransactionID.ToString & "}}"
            End Select

            strSqlString += " ORDER BY CreatedOn;"
            cmdEL = New OleDb.OleDbCommand(strSqlString, CType(fcn_Connection, OleDb.OleDbConnection))
            fda_EL = New OleDbDataAdapter(cmdEL)
            oCommandBuilderEL = New OleDbCommandBuilder(fda_EL)
            fda_EL.Fill(dtEL)

            If Not dtEL Is Nothing Then
                For intCount = 0 To dtEL.Rows.Count - 1
                    ' Line numbers restart at 1 for all entries linked to the transaction.
                    dtEL.Rows(intCount).Item("LineNumber") = intCount + 1
                Next
            End If

            fda_EL.Update(dtEL)

            fda_EL.Dispose()
            cmdEL.Dispose()
            dtEL.Dispose()

        Catch ex As Exception

        Finally
            OleDbCmdAdapEL.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Numbers retainer invoices. It starts from RETAINER_INV_NUMBER with the prefix and suffix
    ''' settings, or the schedule's own parts when the option is "2", and a blank start becomes
    ''' 1001. Unlike manual numbers, the start itself is tried first and raised until
    ''' RetainerHistory lacks it. With 1001 and 1002 taken it returns 1003, which is also saved as
    ''' the setting unless the option is "2".
    ''' </summary>
    Private Function fp_GetRetainerInvoiceNumber(ByVal pTransactionOption As String, ByVal pCustomInvoiceNumber As String) As String
        Dim lsRITemp, lsRILast, lsRIPrefix, lsRIPostfix As String
        Dim strSQLString As String
        Dim lsInvNum As String

        lsRITemp = mdlGProc.gf_GetSettings(fcn_Connection, "RETAINER_INV_NUMBER", "", False, "", False)
        lsRIPrefix = mdlGProc.gf_GetSettings(fcn_Connection, "RETAINER_INV_NUMBER_PREFIX", "", False, "", False)
        lsRIPostfix = mdlGProc.gf_GetSettings(fcn_Connection, "RETAINER_INV_NUMBER_SUFIX", "", False, "", False)

        If pTransactionOption = "2" Then
            'If manual invoice is checked, Split the text into three parts
            Dim lsCusInvNumArray As String() = pCustomInvoiceNumber.Split(Chr(254))
            ' Needs three Chr(254)-separated parts; fewer raises IndexOutOfRangeException, so the
            ' caller skips the row.
            lsRIPrefix = lsCusInvNumArray(0)
            lsRITemp = lsCusInvNumArray(1)
            lsRIPostfix = lsCusInvNumArray(2)
        End If

        If lsRITemp.Trim = "" Then
            lsRITemp = "1001"
        End If

        lsInvNum = lsRIPrefix & Chr(254) & lsRITemp & Chr(254) & lsRIPostfix
        Do
            ' Existence is checked on the number without separators, as it is stored.
            strSQLString = "SELECT COUNT(*) FROM RetainerHistory WHERE TransactionInvNum='" & fp_SqlText(lsInvNum.Replace(Chr(254).ToString, "")) & "';"
            lsRILast = gf_ExecuteQueryScalar(strSQLString, fcn_Connection)
            If lsRILast.ToString = "" OrElse lsRILast.ToString = "0" Then Exit Do
            ' CInt throws on a non-numeric number part, so the caller skips the row.
            lsRITemp = CStr(CInt(lsRITemp) + 1)
            lsInvNum = lsRIPrefix & Chr(254) & lsRITemp & Chr(254) & lsRIPostfix
        Loop

        If pTransactionOption <> "2" Then
            gf_WriteSettings(fcn_Connection, "RETAINER_INV_NUMBER", lsRITemp, False, "", False)
        End If
        Return lsInvNum.ToString
    End Function

    ''' <summary>
    ''' Copies the template retainer invoice, the first unpaid row with that number, into a new
    ''' RetainerHistory row with a fresh GUID, today's dates and the new number. It returns that
    ''' row's amount, or 0 when no template row exists.
    ''' </summary>
    Private Function fp_SaveToRetainerHistory(ByVal lsInvNum As String, ByVal TransactionInvNum As String, ByVal ldInvoiceDate As Date, Optional ByVal UseMemoOnInvoice As Boolean = False, Optional ByVal InvocieMemo As String = "") As Decimal
        Dim strSQLString As String
        Dim dt As DataTable
        Dim SaveToRetainerHistory As New Decimal

        'Gets basic information about the Retainer invoice
        strSQLString = "SELECT * FROM RetainerHistory WHERE TransactionInvNum = '" & fp_SqlText(lsInvNum) & "' AND PayID IS NULL;"
        dt = gf_GetDataTable2(fcn_Connection, strSQLString, True)

        If dt.Rows.Count > 0 Then

            strSQLString = "INSERT INTO RetainerHistory (ProjectID, TransactionDate, InvoiceDate, LastUpdated, TransactionID, TransactionInvBillAmt,"
            strSQLString += "TransactionInvNum, ClientID, TransactionMemo) VALUES('" & fp_SqlText(dt.Rows(0).Item("ProjectID")) & "',"

            'MakeSQLDate actually take care of invoice date, don't change anything here.
            If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                ' Jet gets #-delimited US dates and a decimal LastUpdated; SQL Server gets ISO
                ' text.
                strSQLString &= "#" & mdlGProc.MakeUSDATE(Now(), False) & "#,"
                strSQLString &= "#" & mdlGProc.MakeUSDATE(ldInvoiceDate, False) & "#,"
                strSQLString &= gf_GetDecimalDate(Now()) & ","
                strSQLString &= "{guid {" & System.Guid.NewGuid().ToString & "}},"
            Else
                strSQLString &= "'" & gf_ConvertDateToISOFormat(Now()) & "',"
                strSQLString &= "'" & gf_ConvertDateToISOFormat(ldInvoiceDate) & "',"
                strSQLString &= "'" & gf_ConvertDateToISOFormat(Now()) & "',"
                strSQLString &= "'{" & System.Guid.NewGuid().ToString & "}',"
            End If

            ' Amount, project and client come from the template; project and client have
            ' apostrophes doubled.
            strSQLString += "" & dt.Rows(0).Item("TransactionInvBillAmt") & ",'" & fp_SqlText(TransactionInvNum) & "',"
            strSQLString += "'" & fp_SqlText(dt.Rows(0).Item("ClientID")) & "','"
            ' The template memo has apostrophes doubled, while the schedule's memo goes through
            ' gf_CleanString.
            If UseMemoOnInvoice Then
                strSQLString &= gf_CleanString(InvocieMemo)
            Else
                strSQLString &= dt.Rows(0).Item("TransactionMemo").ToString.Replace("'", "''")
            End If
            strSQLString &= "');"

            ' Inserts actual Invoice amount into RetainerHistory table (Not the amount of negative copy)
            gf_ExecuteQuery(fcn_Connection, strSQLString)
            mdlGProc.WriteToEventLogFile(Session.Item("gs_UserID").ToString, "Memorized Invoices", "Bill", TransactionInvNum + ": Retainer")
            SaveToRetainerHistory = dt.Rows(0).Item("TransactionInvBillAmt")
        End If
        Return SaveToRetainerHistory
    End Function

    ''' <summary>
    ''' Before processing, checks each schedule's group of rows (adjacent after the sort) for a
    ''' ticked row that follows an unticked one. With the 1st unticked and the 8th ticked, the
    ''' warning appears, because processing the 8th moves the counter past the 1st, which then never
    ''' shows again. With the 1st ticked and the 8th unticked it does not.
    ''' </summary>
    Private Sub fp_StartInvoiceProcessing()
        Dim intStartDate As New DateTime
        Dim intStopDate As New DateTime
        Dim flag As Integer
        Dim strMessage As String
        Dim iCount, iCount1 As Integer
        Try
            If gridMI.Items.Count > 0 Then
                flag = 0
                intStartDate = DateTime.Now.Date
                intStopDate = DateTime.Now.Date

                For iCount = 0 To gridMI.Items.Count - 1
                    flag = 0
                    intStartDate = DateTime.Now.Date
                    intStopDate = DateTime.Now.Date
                    ' Only groups of two or more rows with the same RecurringID in cell 0 are
                    ' examined; a single-row group cannot skip anything.
                    If iCount + 1 < gridMI.Items.Count AndAlso _
                    gridMI.Items(iCount).Cells(0).Text = gridMI.Items(iCount + 1).Cells(0).Text Then
                        For iCount1 = iCount To gridMI.Items.Count - 1
                            'search until recurringID is same

                            If CType(gridMI.Items(iCount1).FindControl("chkB"), CheckBox).Checked = False Then
                                ' intStopDate starts at today, later than any due row. A ticked
                                ' row therefore raises the warning only after an unticked row of
                                ' the same group has set an earlier stop date.
                                intStopDate = CDate(gridMI.Items(iCount1).Cells(8).Text)
                            ElseIf CType(gridMI.Items(iCount1).FindControl("chkB"), CheckBox).Checked = True Then 'else recrringID has changed
                                intStartDate = CDate(gridMI.Items(iCount1).Cells(8).Text)
                                If intStopDate < intStartDate Then
                                    flag = -1
                                    Exit For
                                End If
                            End If

                            ' The group's last row has been reached. The outer loop resumes at the
                            ' row after it, because iCount takes this index and is then raised by
                            ' Next.
                            If iCount1 + 1 < gridMI.Items.Count AndAlso gridMI.Items(iCount1).Cells(0).Text <> gridMI.Items(iCount1 + 1).Cells(0).Text Then
                                'if the Recurrig Id of next record in the grid is different then stop the loop
                                Exit For
                            End If

                        Next iCount1

                        'for value of i need to go further so need to put the counter of the second for loop here
                        iCount = iCount1
                        'end of loop
                        If flag = -1 Then Exit For
                    End If
                Next iCount

                'Evaluates whether it is picked up an older memorized invoice for this selected invoice.
                strMessage = "You have skipped one or more invoices with schedule date "
                strMessage &= "older than the date of the selected invoice. The older ones "
                strMessage &= "will be removed from future reminder notifications. "
                strMessage &= "Would you like to continue?"

                ' The warning panel disables the toolbar and grid until btnYesConfirm or
                ' btnNoConfirm restores them.
                If flag <> 0 Then

                    lblConfirm.Text = strMessage
                    PnlConfirmPanel.Visible = True
                    pnlTB.Enabled = False
                    gridMI.Enabled = False

                Else
                    ' Nothing would be skipped, so processing starts at once.
                    fp_ProcessInvoices()
                End If


            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub fp_ExportToExcel()
        Dim lintCols() As Integer = {1, 9, 18}
        Dim lstrTitle As String = ""

        If ViewState.Item("CalledFrom") Is Nothing Then
            lstrTitle = "Memorized Invoice List"
        ElseIf ViewState.Item("CalledFrom") = "Bill" Then
            lstrTitle = "Memorized Bill List"
        ElseIf ViewState.Item("CalledFrom") = "Check" Then
            lstrTitle = "Memorized Check List"
        Else
            lstrTitle = "Memorized List"
        End If
        ' Columns 1, 9 and 18 are passed to gp_ExportToExcel together with a title that follows
        ' the mode.
        gp_ExportToExcel(gridMI, lintCols, lstrTitle)

    End Sub

    Private Sub lnkExportToExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkExportToExcel.Click
        fp_ExportToExcel()
    End Sub

    ''' <summary>
    ''' Sets mode-specific headers. "Check" and "Bill" also hide column 18, and any unrecognised
    ''' mode changes nothing.
    ''' </summary>
    Private Sub ChangeGridColumns(ByVal FromScreen As String)
        'This function is added to change the header text of the columns 
        'according to the projectbilling and recurringbase requirement
        Dim lsScreenName As String = FromScreen

        Select Case lsScreenName

            Case "Check"
                'from RecurCheckMaster
                gridMI.Columns(1).HeaderText = ""
                gridMI.Columns(2).HeaderText = "Number"
                gridMI.Columns(3).HeaderText = "ID"
                gridMI.Columns(18).Visible = False
                lnkProcess.ToolTip = "Process Checks for the marked entrie(s)"

            Case "Bill"
                'From RecurVBMaster
                gridMI.Columns(1).HeaderText = ""
                gridMI.Columns(2).HeaderText = "Number"
                gridMI.Columns(3).HeaderText = "ID"
                gridMI.Columns(18).Visible = False
                lnkProcess.ToolTip = "Process Bills for the marked entrie(s)"


            Case "All"
                'from RecurringInvoice
                gridMI.Columns(1).HeaderText = ""
                gridMI.Columns(2).HeaderText = "Number"
                gridMI.Columns(3).HeaderText = "ID"
                lnkProcess.ToolTip = "Process marked entrie(s)"

        End Select

    End Sub
    ''' <summary>
    ''' The help link is chosen from the query-string mode on every request; an unrecognised
    ''' CalledFrom value sets no link.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If Not Request.QueryString.Item("CalledFrom") Is Nothing Then
            'This Call is coming from either WriteChecks.aspx or SubmittedBills.aspx

            If Request.QueryString.Item("CalledFrom") = "WriteChecks" Then
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorized_Checks_Due.htm',false)")
            ElseIf Request.QueryString.Item("CalledFrom") = "Bills" Then
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Memorized_Bills_Due.htm',false)")
            ElseIf Request.QueryString.Item("CalledFrom") = "All" Then
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/memorized_invoices_due.htm',false)")
            End If

        Else
            lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/memorized_invoices_due.htm',false)")
        End If
    End Sub

    ''' <summary>
    ''' Copies the template vendor bill with a new ID, a number from ff_getVBNum, today's bill date
    ''' and the same due-date gap. Its time and expense entries are copied as fresh, unbilled,
    ''' unposted lines tied to the new bill, and its detail lines go to gp_InsertVBIntoAPTables. The
    ''' number and cost amount return through ByRef, and failures are swallowed, leaving whatever
    ''' was already saved.
    ''' </summary>
    Private Sub fp_ProcessVendorBills(ByVal pBaseVBId As String, ByRef strVBNumber As String, ByRef pAmt As Decimal)

        Try
            Dim ds As DataSet
            Dim oCommandBuilder As OleDbCommandBuilder
            Dim da As OleDbDataAdapter
            Dim drs As DataRow()
            Dim drVB As DataRow
            Dim DtlTable As DataTable
            Dim VBID As Guid
            Dim sSQL, NumberFormat As String
            Dim i As Integer 'to run the for loop
            Dim dr, dr1 As DataRow 'to copy the for loop
            ds = New DataSet

            ' Inserting into vendor Bill table.
            If Session.Item("gs_DataProvider").ToUpper = "JET" Then
                ' Template ID in braces for Jet, quoted for other providers.
                pBaseVBId = "{" & fp_GuidText(pBaseVBId) & "}"

            Else
                pBaseVBId = "'" & fp_GuidText(pBaseVBId) & "'"

            End If

            NumberFormat = CStr(Session.Item("NumberFormat")).Replace(",", ".")

            sSQL = "SELECT * FROM VendorBill WHERE VendorBillID = " & pBaseVBId & ";"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "VendorBill")

            VBID = System.Guid.NewGuid()
            drVB = ds.Tables("VendorBill").NewRow()
            drVB.ItemArray = ds.Tables("VendorBill").Rows(0).ItemArray

            drVB.Item("VendorBillID") = VBID
            drVB.Item("BillNumber") = Me.ff_getVBNum()
            strVBNumber = CStr(drVB.Item("BillNumber"))
            drVB.Item("BillDate") = Date.Now
            ' Keeps the template's payment term in days: billed on the 1st and due on the 31st
            ' gives a due date 30 days from now.
            drVB.Item("BillDueDate") = DateAdd(DateInterval.Day, DateDiff(DateInterval.Day, CDate(ds.Tables("VendorBill").Rows(0).Item("BillDate")), CDate(ds.Tables("VendorBill").Rows(0).Item("BillDueDate")), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Date.Now)
            ' The new bill carries no links to outside systems and starts unapproved, with no
            ' submitter or approver.
            drVB.Item("QBLinkID") = System.DBNull.Value
            drVB.Item("SBALinkID") = System.DBNull.Value
            drVB.Item("PTLinkID") = System.DBNull.Value
            drVB.Item("MYOBLinkID") = System.DBNull.Value
            drVB.Item("HasLinkedFiles") = 0
            drVB.Item("ApprovalStatus") = 0
            drVB.Item("SubmittedBy") = ""
            drVB.Item("ApprovedBy") = ""
            drVB.Item("TermID") = ds.Tables("VendorBill").Rows(0).Item("TermID")

            ds.Tables("VendorBill").Rows.Add(drVB)
            drs = ds.Tables("VendorBill").Select("VendorBillID='" & VBID.ToString & "'")
            ' Only the new row is saved; the template row stays untouched.
            da.Update(drs)
            ' Insert into Time Entry table


            sSQL = "SELECT * FROM TimeEntry WHERE VendorBillID = " & pBaseVBId & ";"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "TimeEntry")

            'Copy all the rows to Time Entry
            For i = ds.Tables("TimeEntry").Rows.Count - 1 To 0 Step -1

                ' The loop walks downward over the loaded rows and appends the copies after them,
                ' so they are not revisited and end up in reverse order.
                dr1 = ds.Tables("TimeEntry").Rows(i)
                dr = ds.Tables("TimeEntry").NewRow()
                dr.ItemArray = dr1.ItemArray
                dr.Item("TEID") = Guid.NewGuid()
                dr.Item("TEDate") = Date.Now
                ' Copies restart as unbilled, unposted, unlinked entries with WUD 1 and new
                ' creation dates.
                dr.Item("TEBillStatus") = "N"
                dr.Item("TransactionID") = DBNull.Value
                dr.Item("TEPosted") = 0
                dr.Item("StartTime") = DBNull.Value
                dr.Item("StopTime") = DBNull.Value
                dr.Item("LastUpdated") = Date.UtcNow
                dr.Item("ApprovedBy") = ""
                dr.Item("ApprovalStatus") = 0
                dr.Item("WUD") = 1
                dr.Item("SBALinkID") = DBNull.Value
                dr.Item("PTLinkID") = DBNull.Value
                dr.Item("MYOBLinkID") = DBNull.Value
                dr.Item("VendorBillID") = drVB.Item("VendorBillID")
                dr.Item("LineNumber") = DBNull.Value
                dr.Item("HasLinkedFiles") = 0
                dr.Item("BRID") = DBNull.Value
                dr.Item("CreatedOn") = Date.UtcNow

                ds.Tables("TimeEntry").Rows.Add(dr)
            Next i

            ' Copies carry the new bill's ID and originals the template's, so only the copies are
            ' saved.
            drs = ds.Tables("TimeEntry").Select("VendorBillID='" & VBID.ToString & "'")

            If drs.Length > 0 Then
                da.Update(drs)
            End If


            ' Insert to Expense Log table
            sSQL = "SELECT * FROM ExpenseLog WHERE VendorBillID = " & pBaseVBId & ";"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "ExpenseLog")

            'Copy all the rows to Expense Log
            For i = ds.Tables("ExpenseLog").Rows.Count - 1 To 0 Step -1

                dr1 = ds.Tables("ExpenseLog").Rows(i)
                dr = ds.Tables("ExpenseLog").NewRow()
                dr.ItemArray = dr1.ItemArray
                dr.Item("ELID") = Guid.NewGuid()
                dr.Item("ELDate") = Date.Now
                ' Copied expense lines are reset to unbilled, unposted and unpaid.
                dr.Item("ELBilled") = 0
                dr.Item("TransactionID") = DBNull.Value
                dr.Item("ELPosted") = 0
                dr.Item("ELPaid") = 0
                dr.Item("DatePaid") = DBNull.Value
                dr.Item("LastUpdated") = Date.UtcNow
                dr.Item("ApprovedBy") = ""
                dr.Item("ApprovalStatus") = 0
                dr.Item("WUD") = 1
                dr.Item("SBALinkID") = DBNull.Value
                dr.Item("PTLinkID") = DBNull.Value
                dr.Item("MYOBLinkID") = DBNull.Value
                dr.Item("VendorBillID") = drVB.Item("VendorBillID")
                dr.Item("LineNumber") = DBNull.Value
                dr.Item("HasLinkedFiles") = 0
                dr.Item("BRID") = DBNull.Value
                dr.Item("CreatedOn") = Date.UtcNow

                ds.Tables("ExpenseLog").Rows.Add(dr)
            Next i

            drs = ds.Tables("ExpenseLog").Select("VendorBillID='" & VBID.ToString & "'")

            da.Update(drs)

            ' Insert to Vendor Bill Details
            sSQL = "SELECT  NULL AS VendorBillDetailID,[VendorBillID] ,[TransactionMemo],[Amount] ,[AccountID],[ClassID],[LastUpdated],[LastUpdatedBy],[CreatedBy],[CreatedOn],[LineNumber],null as QBLinkID,null as PTLinkID,null as MYOBLinkID FROM VendorBillDetails WHERE VendorBillID = " & pBaseVBId & ";"
            ' Detail and sync-link IDs come back as NULL so the detail lines can be inserted again
            ' for the new bill.
            DtlTable = gf_GetDataTable2(fcn_Connection, sSQL, True)
            gp_InsertVBIntoAPTables(VBID.ToString, PayeeType.VENDOR, DtlTable)
            ' The amount is summed from TimeExpense for the template bill, whose lines equal the
            ' copied ones: cost rate × aHours for 'TE' rows and × TEHours otherwise. Each product
            ' is rounded to gs_DecimalPlaces on SQL Server and formatted with NumberFormat on Jet.
            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then
                pAmt = gf_ExecuteQueryScalar("SELECT SUM( " & _
                                             IIf(Session.Item("gs_DataProvider").ToUpper = "SQL", "CASE WHEN Datatbl='TE' THEN  ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4))," & CStr(gs_DecimalPlaces) & ") ELSE " & _
                                                                                                        " ROUND(CAST(TECostRate*TEHours AS DECIMAL(32,4))," & CStr(gs_DecimalPlaces) & ") END" _
                                                                                                     , "IIF(Datatbl='TE',FORMAT(TECostRate*aHours,'" & NumberFormat & "'),FORMAT(TECostRate*TEHours,'" & NumberFormat & "'))") & _
                                             " )AS VBAmount FROM TimeExpense WHERE VendorBillID = " & pBaseVBId & ";", fcn_Connection)
            Else
                pAmt = gf_ExecuteQueryScalar("SELECT SUM( " & _
                        IIf(Session.Item("gs_DataProvider").ToUpper = "SQL", "CASE WHEN Datatbl='TE' THEN  FORMAT(TECostRate*aHours,'" & NumberFormat & "') ELSE " & _
                                                                                " FORMAT(TECostRate*TEHours,'" & NumberFormat & "') END" _
                                                                             , "IIF(Datatbl='TE',FORMAT(TECostRate*aHours,'" & NumberFormat & "'),FORMAT(TECostRate*TEHours,'" & NumberFormat & "'))") & _
                        " )AS VBAmount FROM TimeExpense WHERE VendorBillID = " & pBaseVBId & ";", fcn_Connection)

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies a template check with a new CheckID and AP transaction ID, "To Print" as number and
    ''' Ref, and print status -1. It copies the AP transaction row, then the time entries, expense
    ''' entries and AP detail lines of the template AP transaction under the new AP ID, and returns
    ''' the template's amount. Failures are swallowed, keeping what was already saved.
    ''' </summary>
    Private Sub fp_ProcessChecks(ByVal pBaseCheckId As String, ByRef strCheckNumber As String, ByRef pAmt As Decimal)
        Try
            Dim ds As New DataSet
            Dim oCommandBuilder As OleDbCommandBuilder
            Dim da As OleDbDataAdapter
            Dim drs As DataRow()
            Dim drAP, drCheck, drTE, drEL, dr, dr1 As DataRow
            Dim table, table2 As DataTable
            Dim sSQL As String
            Dim APTransID As String

            Dim CheckID, NewAPID As Guid

            If Session.Item("gs_DataProvider").ToUpper = "JET" Then
                pBaseCheckId = "{" & fp_GuidText(pBaseCheckId) & "}"
            Else
                pBaseCheckId = "'" & fp_GuidText(pBaseCheckId) & "'"
            End If
            table = New DataTable

            'Copy Check Details into new Check Details
            sSQL = "SELECT * FROM CheckDetails WHERE CheckID = " & pBaseCheckId & ";"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "CheckDetails")

            CheckID = System.Guid.NewGuid()
            NewAPID = System.Guid.NewGuid()
            drCheck = ds.Tables("CheckDetails").NewRow()
            ' Rows(0) throws when the template check does not exist, so nothing is created.
            drCheck.ItemArray = ds.Tables("CheckDetails").Rows(0).ItemArray
            drCheck.Item("CheckID") = CheckID
            drCheck.Item("APTransactionID") = NewAPID
            ' "To Print" is returned to the caller and also written as Ref on the AP transaction
            ' and its detail lines.
            strCheckNumber = "To Print"
            drCheck.Item("CheckNumber") = strCheckNumber
            drCheck.Item("CheckDate") = Date.Now
            pAmt = CDec(ds.Tables("CheckDetails").Rows(0).Item("Amount"))
            drCheck.Item("TransactionDate") = Date.UtcNow
            drCheck.Item("PrintStatus") = -1
            drCheck.Item("LastUpdated") = Date.UtcNow
            drCheck.Item("LastUpdatedBy") = Session.Item("gs_UserID")
            ds.Tables("CheckDetails").Rows.Add(drCheck)
            drs = ds.Tables("CheckDetails").Select("CheckID='" & CheckID.ToString & "'")
            da.Update(drs)

            'Copy APTransactionTable
            sSQL = "SELECT * FROM APTransactionTable WHERE CheckID = " & pBaseCheckId & ";"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "APTransactionTable")
            ' Template AP ID, used to find the child rows to copy.
            APTransID = ds.Tables("APTransactionTable").Rows(0).Item("APTransactionID").ToString

            drAP = ds.Tables("APTransactionTable").NewRow()
            drAP.ItemArray = ds.Tables("APTransactionTable").Rows(0).ItemArray
            drAP.Item("APTransactionID") = NewAPID
            drAP.Item("CheckID") = CheckID
            drAP.Item("TransactionDate") = Date.Now
            drAP.Item("Ref") = strCheckNumber
            drAP.Item("CreatedOn") = Date.UtcNow
            drAP.Item("LastUpdated") = Date.UtcNow
            drAP.Item("LastUpdatedBy") = Session.Item("gs_UserID")

            ds.Tables("APTransactionTable").Rows.Add(drAP)
            drs = ds.Tables("APTransactionTable").Select("CheckID='" & CheckID.ToString & "'")
            da.Update(drs)

            'Insert TE
            table.Clear()
            table = gf_GetDataTable2(fcn_Connection, "SELECT TimeEntry.* FROM TimeEntry WHERE APTransactionID=" & _
                                    If(Session.Item("gs_DataProvider").ToUpper = "SQL", "'" & APTransID & "'", "{guid {" & APTransID & "}}"), True)

            ' WHERE 1=2 returns no rows, only the columns, giving an empty table whose
            ' builder-generated INSERT saves the copies.
            sSQL = "SELECT * FROM TimeEntry WHERE 1=2;"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "TimeEntry")

            Dim i As Integer

            For i = table.Rows.Count - 1 To 0 Step -1
                drTE = ds.Tables("TimeEntry").NewRow()
                table2 = table.Copy()
                dr = table2.Rows.Item(i)
                drTE.ItemArray = dr.ItemArray
                drTE.Item("TEID") = Guid.NewGuid()
                drTE.Item("TEDate") = Date.Now
                drTE.Item("TEBillStatus") = "N"
                drTE.Item("TransactionID") = DBNull.Value
                drTE.Item("TEPosted") = 0
                drTE.Item("StartTime") = DBNull.Value
                drTE.Item("StopTime") = DBNull.Value
                drTE.Item("LastUpdated") = Date.UtcNow
                drTE.Item("ApprovedBy") = ""
                drTE.Item("ApprovalStatus") = 0
                drTE.Item("WUD") = 1
                drTE.Item("SBALinkID") = DBNull.Value
                drTE.Item("PTLinkID") = DBNull.Value
                drTE.Item("MYOBLinkID") = DBNull.Value
                drTE.Item("VendorBillID") = System.DBNull.Value
                drTE.Item("LineNumber") = System.DBNull.Value
                drTE.Item("HasLinkedFiles") = 0
                drTE.Item("BRID") = DBNull.Value
                drTE.Item("CreatedOn") = Date.UtcNow
                ' Copies point at the new AP transaction instead of the template's.
                drTE.Item("APTransactionID") = NewAPID

                ds.Tables("TimeEntry").Rows.Add(drTE)
            Next
            da.Update(ds.Tables("TimeEntry"))

            'Insert EL
            table.Rows.Clear()
            table = gf_GetDataTable2(fcn_Connection, "SELECT ExpenseLog.* FROM ExpenseLog WHERE APTransactionID=" & _
                                    If(Session.Item("gs_DataProvider").ToUpper = "SQL", "'" & APTransID & "'", "{guid {" & APTransID & "}}"), True)

            sSQL = "SELECT * FROM ExpenseLog WHERE 1=2;"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "ExpenseLog")


            For i = table.Rows.Count - 1 To 0 Step -1
                drEL = ds.Tables("ExpenseLog").NewRow()
                table2 = table.Copy()
                dr = table2.Rows.Item(i)
                drEL.ItemArray = dr.ItemArray
                drEL.Item("ELID") = Guid.NewGuid()
                drEL.Item("ELDate") = Date.Now
                drEL.Item("TransactionID") = DBNull.Value
                drEL.Item("ELPosted") = 0
                drEL.Item("ELPaid") = -1
                ' Copied expenses are marked paid today, whereas the vendor-bill copy sets ELPaid
                ' to 0.
                drEL.Item("DatePaid") = Date.Today
                drEL.Item("LastUpdated") = Date.UtcNow
                drEL.Item("ApprovalStatus") = 0
                drEL.Item("WUD") = 1
                drEL.Item("SBALinkID") = DBNull.Value
                drEL.Item("PTLinkID") = DBNull.Value
                drEL.Item("MYOBLinkID") = DBNull.Value
                drEL.Item("VendorBillID") = System.DBNull.Value
                drEL.Item("LineNumber") = System.DBNull.Value
                drEL.Item("HasLinkedFiles") = 0
                drEL.Item("BRID") = DBNull.Value
                drEL.Item("CreatedOn") = Date.UtcNow
                drEL.Item("APTransactionID") = NewAPID

                ds.Tables("ExpenseLog").Rows.Add(drEL)
            Next
            da.Update(ds.Tables("ExpenseLog"))

            'Insert APTransactionDetails
            table.Rows.Clear()
            table = gf_GetDataTable2(fcn_Connection, "SELECT APTransactionDetails.* FROM APTransactionDetails WHERE APTransactionID=" & _
                                    If(Session.Item("gs_DataProvider").ToUpper = "SQL", "'" & APTransID & "'", "{guid {" & APTransID & "}}"), True)

            sSQL = "SELECT * FROM APTransactionDetails WHERE 1=2;"
            da = New OleDbDataAdapter(sSQL, fcn_Connection)
            oCommandBuilder = New OleDbCommandBuilder(da)
            oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
            da.Fill(ds, "APTransactionDetails")


            For i = table.Rows.Count - 1 To 0 Step -1
                dr = table.Rows(i)
                dr1 = ds.Tables("APTransactionDetails").NewRow()
                dr1.ItemArray = dr.ItemArray
                ' Each detail line gets a new key and uncleared, unreconciled status.
                dr1.Item("APTransDetailID") = Guid.NewGuid()
                dr1.Item("ApTransactionID") = NewAPID
                dr1.Item("TransactionDate") = Date.Now
                dr1.Item("LastUpdated") = Date.UtcNow
                dr1.Item("LastUpdatedBy") = Session.Item("gs_UserID")
                dr1.Item("isCleared") = 0
                dr1.Item("Ref") = strCheckNumber
                dr1.Item("CreatedOn") = Date.UtcNow
                dr1.Item("ReconID") = System.DBNull.Value
                ds.Tables("APTransactionDetails").Rows.Add(dr1)
            Next
            ' Selects only rows carrying the new AP ID, which are the copies.
            drs = ds.Tables("APTransactionDetails").Select("APTransactionId='" & NewAPID.ToString & "'")
            If drs.Length > 0 Then
                da.Update(drs)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Computes the next vendor bill number from the VB_LASTVBNUM setting (default "{1000}"), where
    ''' braces mark the numeric part. That part is raised, or lowered with ReducebyOne, keeping its
    ''' zero-padded width, and this repeats while VendorBill already has the number. "VB-{0099}X"
    ''' yields "VB-0100X", with "VB-{0100}X" put into ls_VBInvNumFull and ViewState; the setting
    ''' itself is not written here.
    ''' </summary>
    Function ff_getVBNum(Optional ByRef ls_VBInvNumFull As String = "", _
                            Optional ByVal ReducebyOne As Boolean = False) As String
        ' Increments the number part only, not blindly at any location of the number in the ASCII Table
        Dim a As Integer, b As Integer, L As Integer
        Dim ls_Temp As String
        Dim ls_VBLast As String
        Dim li_VBLast As Integer
        Dim ls_Prefix As String, ls_Tag As String, ls_Postfix As String

        ls_VBLast = gf_GetSettings(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), "VB_LASTVBNUM", "{1000}", False, "", False)
        'Modifies the code to add braces for Existing Invoices 
        If ls_VBLast.IndexOf("}") <= 0 Then
            ' Without a closing brace, braces are first placed around the first digit run, so
            ' "INV42" becomes "INV{42}".
            ls_VBLast = Me.ff_AddCurlyBrackets(ls_VBLast, False)
        End If

        Do
            '   "Invoice {142}a" format is decomposed into "Invoice {142}a"
            ' L value is 3
            a = -1 : b = -1 : L = 0
            ' Splits "prefix{digits}postfix" at the first brace pair.
            a = ls_VBLast.IndexOf("{")
            If a >= 0 Then
                b = ls_VBLast.IndexOf("}", a)
                If b > 0 And b > a Then
                    ls_Prefix = ls_VBLast.Substring(0, a)
                    ls_Tag = ls_VBLast.Substring(a + 1, b - a - 1)
                    ls_Postfix = ls_VBLast.Substring(b + 1)
                    L = ls_Tag.Length
                    'Increment by one and set the new current invoice number

                    If ReducebyOne Then
                        ' CInt throws when the braced part is not numeric.
                        li_VBLast = CInt(ls_Tag) - 1
                    Else
                        li_VBLast = CInt(ls_Tag) + 1
                    End If

                    '   Format is prefix + "{" + ZeroFilledString + "}" + postfix
                    ls_Temp = li_VBLast
                    ' Width is kept: "0099" + 1 pads "100" to "0100", while 9999 + 1 gives
                    ' "10000", one digit wider.
                    If ls_Temp.Length < L Then
                        ls_Temp = Space(L - ls_Temp.Length) & ls_Temp
                        ls_Temp = ls_Temp.Replace(" ", "0")
                    End If
                    ls_VBLast = ls_Prefix + "{" + ls_Temp + "}" + ls_Postfix
                    ff_getVBNum = ls_Prefix + ls_Temp + ls_Postfix

                    'Check for current transaction number in DB
                    Dim strWhere As String = String.Empty
                    ' When the number is taken, Continue Do repeats with the raised ls_VBLast.
                    strWhere = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM VendorBill WHERE BillNumber='" & _
                                                fp_SqlText(ff_getVBNum.ToString) & "';", CType(Session.Item("CnGlobal"), OleDb.OleDbConnection))
                    'loop here only if there s duplicate key
                    If strWhere <> "" AndAlso strWhere <> "0" Then Continue Do
                Else
                    'The invoice will be written as it is and next invoice with increment option will not work
                End If
            Else
                'If there no "{" in the invoice
                'Do not increment
            End If
            ' Without a brace pair the function result is never assigned, so the function returns
            ' Nothing.
            Exit Do
        Loop
        ls_VBInvNumFull = ls_VBLast
        ViewState("LastVenBillNoCreatedThroRI") = ls_VBLast
    End Function

    ''' <summary>
    ''' Wraps the first run of digits in braces and keeps the text around it, so "INV0042A" becomes
    ''' "INV{0042}A". Blank input gives "{1000}". Input with no digit gets a 0 appended and braced,
    ''' so "ABC" becomes "ABC{0}". Errors are swallowed and return Nothing.
    ''' </summary>
    Friend Function ff_AddCurlyBrackets(ByVal pLastInvNum As String, Optional ByVal lbUpdate As Boolean = True)

        Dim odr As DataRow
        Try

            Dim iCount As Short
            Dim pos As Short
            Dim pos_start As Short
            Dim pos_end As Short

            If Trim(pLastInvNum) = "" Then
                ff_AddCurlyBrackets = "{1000}"
                Exit Function
            End If

            Dim ls_LastInvNum As String
            ls_LastInvNum = Trim(pLastInvNum)

            '   Find the least positioned digit in pLastInvNum
            pos_start = 9999
            ' InStr positions are 1-based, and 9999 means no digit was found.
            For iCount = 0 To 9
                pos = InStr(1, ls_LastInvNum, CStr(iCount))
                If pos < pos_start And pos <> 0 Then
                    pos_start = pos
                End If
            Next

            '   Find the least positioned symbol/letter in pLastInvNum
            pos_end = 9999
            ' pos_end matters only for the test below, where text with neither digits nor
            ' characters in these ranges becomes "{" & Val(text) & "}".
            For iCount = 33 To 47
                pos = InStr(1, ls_LastInvNum, Chr(iCount))
                If pos < pos_end And pos <> 0 Then
                    pos_end = pos
                End If
            Next
            For iCount = 65 To 90
                pos = InStr(1, ls_LastInvNum, Chr(iCount))
                If pos < pos_end And pos <> 0 Then
                    pos_end = pos
                End If
            Next
            For iCount = 97 To 126
                pos = InStr(1, ls_LastInvNum, Chr(iCount))
                If pos < pos_end And pos <> 0 Then
                    pos_end = pos
                End If
            Next

            Dim theStartChar As String = ""
            Dim theEndChar As String = ""
            Dim theNumericPart As String = ""

            If pos_end = 9999 And pos_start = 9999 Then
                '   no digits and no symbol/letters: the number field is zero
                pLastInvNum = "{" & Val(pLastInvNum) & "}"
            Else
                Select Case pos_start
                    Case Else

                        'if the invoice starts with alphabet and the last part of the invoice is not numbers then
                        If pos_start = 9999 Then
                            'add zero to the last part of the invoice then
                            ls_LastInvNum = ls_LastInvNum & "0"
                            ' The appended 0 becomes the numeric part, starting at the last
                            ' position.
                            pLastInvNum = ls_LastInvNum
                            pos_start = Len(ls_LastInvNum)
                        End If
                        'the digit run keeps its zero padding and the text after it is kept
                        theStartChar = Left(ls_LastInvNum, pos_start - 1)
                        pos = pos_start
                        ' Extends the run while each character is a digit, so zero padding is kept
                        ' inside the braces.
                        Do While pos <= Len(ls_LastInvNum) AndAlso Mid(ls_LastInvNum, pos, 1) Like "[0-9]"
                            pos = pos + 1
                        Loop
                        ' The digit run and the text after it, so "0042" and "A" in the example.
                        theNumericPart = Mid(ls_LastInvNum, pos_start, pos - pos_start)
                        theEndChar = Mid(ls_LastInvNum, pos)
                        pLastInvNum = theStartChar + "{" + theNumericPart + "}" + theEndChar

                End Select
            End If

            pLastInvNum = Trim(pLastInvNum)
            ff_AddCurlyBrackets = pLastInvNum

        Catch ex As Exception

        Finally
            odr = Nothing

        End Try
    End Function

End Class
