' Turns the ticked rows of a billing review grid into saved invoice transactions, then marks the
' linked time and expense entries as billed and passes the new invoices on to AR.
' fp_InitializeDataAdapter must run first to build an empty, schema-only transaction table and its
' adapter. fp_ReFillArrays then rebuilds the module-level per-row string arrays from the grid and
' view state, and fp_ProcessBills walks those arrays by grid row index. Session values carry the
' connection, the review session GUID and per-row retainer amounts. Group and print arrays collect
' invoice numbers across rows, and after the loop the non-draft transaction IDs go to
' gp_InsertInvoicesIntoAR in chunks of 100. Option Strict Off allows the late-bound use of Session
' and ViewState values as connections, strings and arrays.
Option Strict Off
Imports System.Drawing.Color
Imports BQTimeLock2017Netx64.BQContext
Partial Public Class br
    Inherits BasePage

    ''' <summary>
    ''' For each ticked row it picks an invoice number and skips the row on a duplicate. Otherwise
    ''' it builds and saves a Transaction row. Only if that save succeeds does it link expenses,
    ''' time entries and the billing schedule row, number their lines, attach files, offer project
    ''' completion and store the custom counter. The order inside a row matters: later steps select
    ''' entries by the new TransactionID, so they need the saved row.
    ''' </summary>
    Private Sub fp_ProcessBills()
        ' Any error jumps to ProcessBills_Error, which shows it to the user and resumes with the
        ' statement after the failing one, so later rows are still processed.
        On Error GoTo ProcessBills_Error

        ' The adapter and empty table must exist before rows are added at the save step. The
        ' refill sets fi_Rows, which bounds the main loop.
        Call fp_InitializeDataAdapter()
        Call fp_ReFillArrays()

        ' Collects the numbers of non-draft invoices taken from the automatic sequence, growing by
        ' one slot per number. It stays Nothing when none qualify, and the check after the loop
        ' relies on that.
        Dim farrInvNum() As String
        Dim fi_InvNum As Integer = 0
        Dim lsConnectionString As String
        Dim da As OleDb.OleDbDataAdapter
        ' Reset for every scheduled row before use, so a value from an earlier row is never
        ' written to a later one.
        Dim fsBSDBillNum As String = "0"
        ' Reused for every row. Only the "BillSched" table inside it is refilled per row.
        Dim ds As New DataSet()
        Dim fsTransactionID As System.Guid
        Dim m_markProjectsCompleted As Boolean = False
        Dim lb_DuplicateInvoice As Boolean = False
        Dim fsNewInvNum As String
        Dim fsInvoiceNum As String
        Dim lsSQL As String

        Dim fcnLocal1 As New OleDb.OleDbCommand()
        fcnLocal1.Connection = Session("cnGlobal")

        'Clear out the group arrays
        Erase fs_GroupID
        Erase fs_GroupInv
        fi_GroupCount = 0
        Erase fs_GroupCLient
        Erase fs_CustomInvoiceNumber

        ReDim fs_GroupID(gridBR.Rows.Count)
        ReDim fs_GroupInv(gridBR.Rows.Count)
        ReDim fs_GroupCLient(gridBR.Rows.Count)
        ReDim fs_CustomInvoiceNumber(gridBR.Rows.Count)

        ' Print slots are filled only for rows whose save succeeds. fi_PrintCount is both the next
        ' free slot and the final count.
        Erase fs_PrintInvoiceNum
        Erase fs_PrintContractType
        Erase fl_PrintTransactionID
        fi_PrintCount = 0
        ReDim fs_PrintInvoiceNum(gridBR.Rows.Count)
        ReDim fs_PrintContractType(gridBR.Rows.Count)
        ReDim fl_PrintTransactionID(gridBR.Rows.Count)

        Dim fi_Counter As Short
        Dim fi_GroupPointer As Short
        Dim fb_HaveInvNoBeenAllocated As Boolean

        ' Becomes True as soon as any row is ticked, even if that row later fails to save or is a
        ' duplicate.
        fb_validProcess = False
        ' Despite its name, this list receives transaction IDs of saved non-draft invoices, not
        ' project IDs.
        Dim m_MarkProjectsCompletedProjectIDList As New ArrayList

        ' fi_Rows comes from fp_ReFillArrays and equals the grid row count.
        For fi_Counter = 0 To fi_Rows - 1

            ' fp_ReFillArrays stores "-1" for a checked Bill box and "0" otherwise.
            If fs_Bill(fi_Counter) = "-1" Then
                fb_validProcess = True
                ' Only the first matching Project row is used. UseCustomInvNum = -1 selects
                ' per-project custom numbering, and InvPrefix/InvPostFix are needed later to
                ' reduce the number to its bare counter.
                Dim dtProjectSettings1 As DataRow = gf_GetDataTable(Session("cnGlobal"), "SELECT UseCustomInvNum,InvPrefix,InvPostFix, InvNum FROM Project Where ProjectID='" & Replace(fs_ProjID(fi_Counter), "'", "''") & "';", 1, 10, Session("MaximumRecords"), True).Rows(0)
                ' Three numbering cases. An empty joint flag gets a plain INV number. Joint True
                ' shares one number per group and client. Joint False gives each row its own
                ' number.
                If Not fs_Joint(fi_Counter) = "" Then
                    If CBool(fs_Joint(fi_Counter)) Then
                        ' On joint rows the custom number is fetched ahead into
                        ' fs_CustomInvoiceNumber, which only the draft branch of the save uses.
                        If dtProjectSettings1("UseCustomInvNum") = -1 Then
                            fs_CustomInvoiceNumber(fi_Counter) = Replace(Replace(fp_GetNextInvNo(fs_ProjID(fi_Counter)), "{", ""), "}", "")
                        End If
                        fb_HaveInvNoBeenAllocated = False
                        ' Searches groups already allocated in this run; a match needs both the
                        ' group text and the client. Example: rows A (group "1", client X), B
                        ' (group "1", client X) and C (group "1", client Y). A allocates a number,
                        ' B reuses it, and C allocates a new one.
                        For fi_GroupPointer = 0 To fi_GroupCount
                            If fs_GroupID(fi_GroupPointer) = fs_Grp(fi_Counter) And fs_GroupCLient(fi_GroupPointer) = fs_ClientID(fi_Counter) Then
                                fsInvoiceNum = fs_GroupInv(fi_GroupPointer)
                                fb_HaveInvNoBeenAllocated = True
                                Exit For
                            End If
                        Next

                        ' Only the first row of a group and client pair draws a number, so the
                        ' sequence advances once per joint invoice.
                        If Not fb_HaveInvNoBeenAllocated Then
                            'it does not already exist so allocate it
                            fi_GroupCount = fi_GroupCount + 1
                            fs_GroupID(fi_GroupCount) = fs_Grp(fi_Counter)
                            ' Drafts draw from the "DRAFT" sequence. Non-drafts use the project's
                            ' custom number when enabled, otherwise the "INV" sequence.
                            If fb_DraftInvoice Then
                                fsNewInvNum = gf_AutoIncrement(Session("LastInvNum"), "LastInvNum", False, "DRAFT")
                            Else
                                If dtProjectSettings1("UseCustomInvNum") = -1 Then
                                    fsNewInvNum = Replace(Replace(fp_GetNextInvNo(fs_ProjID(fi_Counter)), "{", ""), "}", "")
                                Else
                                    fsNewInvNum = gf_AutoIncrement(Session("LastInvNum"), "LastInvNum", False, "INV")
                                End If
                            End If
                            ' Braces are removed and the number is cut to 95 characters. A
                            ' 100-character number keeps its first 95. The shortened value is what
                            ' the group shares.
                            fsNewInvNum = fsNewInvNum.Replace("{", "")
                            fsNewInvNum = fsNewInvNum.Replace("}", "")
                            If fsNewInvNum.Length > 95 Then
                                fsInvoiceNum = fsNewInvNum.Substring(0, 95)
                            Else
                                fsInvoiceNum = fsNewInvNum
                            End If
                            fs_GroupInv(fi_GroupCount) = fsInvoiceNum
                            fs_GroupCLient(fi_GroupCount) = fs_ClientID(fi_Counter)
                        End If
                    Else
                        ' A non-joint row never shares, so every such row draws its own number. A
                        ' draft still stores a custom number for later display.
                        If fb_DraftInvoice Then
                            If dtProjectSettings1("UseCustomInvNum") = -1 Then
                                fs_CustomInvoiceNumber(fi_Counter) = Replace(Replace(fp_GetNextInvNo(fs_ProjID(fi_Counter)), "{", ""), "}", "")
                            End If
                            fsNewInvNum = gf_AutoIncrement(Session("LastInvNum"), "LastInvNum", False, "DRAFT")
                        Else
                            If dtProjectSettings1("UseCustomInvNum") = -1 Then
                                fsNewInvNum = Replace(Replace(fp_GetNextInvNo(fs_ProjID(fi_Counter)), "{", ""), "}", "")
                            Else
                                fsNewInvNum = gf_AutoIncrement(Session("LastInvNum"), "LastInvNum", False, "INV")
                            End If
                        End If
                        fsNewInvNum = fsNewInvNum.Replace("{", "")
                        fsNewInvNum = fsNewInvNum.Replace("}", "")
                        If fsNewInvNum.Length > 95 Then
                            fsInvoiceNum = fsNewInvNum.Substring(0, 95)
                        Else
                            fsInvoiceNum = fsNewInvNum
                        End If
                    End If
                Else
                    ' With no joint flag the INV sequence is used regardless of the draft setting
                    ' or custom numbering.
                    fsNewInvNum = gf_AutoIncrement(Session("LastInvNum"), "LastInvNum", False, "INV")
                    fsNewInvNum = fsNewInvNum.Replace("{", "")
                    fsNewInvNum = fsNewInvNum.Replace("}", "")
                    If fsNewInvNum.Length > 95 Then
                        fsInvoiceNum = fsNewInvNum.Substring(0, 95)
                    Else
                        fsInvoiceNum = fsNewInvNum
                    End If
                End If

                'if draft dont check for duplicate invoices
                If Not fb_DraftInvoice And ff_IsDuplicateInvoice(fsInvoiceNum) Then
                    lb_DuplicateInvoice = True
                Else
                    If CBool(fs_BillSched(fi_Counter)) Then
                        Dim strSQL As String = "SELECT BillingScheduleDetail.*" & " FROM BillingScheduleDetail "
                        strSQL = strSQL & " WHERE BSDCounter = '" & Replace(fs_BSDCounter(fi_Counter).ToString, "'", "''") & "';"

                        ' Loads the schedule detail row named by the grid's BSDCounter, to read
                        ' its bill number and later to decide whether to mark it billed.
                        da = New OleDb.OleDbDataAdapter(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                        Dim dcb As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(da)
                        ' ds lives across the loop, so "BillSched" is cleared first and holds
                        ' only this row's detail. The bill number is taken from its last row.
                        If Not ds.Tables("BillSched") Is Nothing Then ds.Tables("BillSched").Clear()
                        da.Fill(ds, "BillSched")
                        Dim dt As DataTable
                        dt = ds.Tables("BillSched")

                        ' The bill number falls back to "0" when no detail row exists or the field
                        ' is empty. Appending "" turns DBNull into an empty string first.
                        If dt.Rows.Count = 0 Then
                            fsBSDBillNum = "0"
                        Else
                            fsBSDBillNum = (dt.Rows(dt.Rows.Count - 1).Item("BSDBillNum") & "")
                            If fsBSDBillNum = "" Then
                                fsBSDBillNum = "0"
                            End If
                        End If
                        dt = Nothing
                    End If

                    ' The row takes its columns from the schema loaded in
                    ' fp_InitializeDataAdapter. A fresh GUID becomes its key and, after saving,
                    ' links all entries to it.
                    Dim drNew As DataRow = f_dsTransaction.Tables("Transaction").NewRow()
                    fsTransactionID = System.Guid.NewGuid
                    drNew("TransactionID") = fsTransactionID
                    drNew("TransactionDate") = FormatDateTime(Now(), DateFormat.GeneralDate)
                    drNew("ProjectID") = fs_ProjID(fi_Counter)
                    drNew("TransactionInvBillAmt") = CDec(fs_AmtNextDue(fi_Counter))
                    ' Overwritten for each row and set before the save. After the loop it holds
                    ' the last ticked row's amount, even if that save failed.
                    Session("TransactionInvBillAmtForMI") = drNew("TransactionInvBillAmt")
                    drNew("TransactionInvSendBillFlag") = "Y"
                    drNew("InvSendStatementFlag") = "Y"
                    drNew("ProjectPO") = fs_PONum(fi_Counter)
                    ' The array may be Nothing when the grid lacks the column. An empty entry is
                    ' stored as DB null.
                    If Not fs_ClassID Is Nothing Then
                        drNew("ClassID") = If(fs_ClassID(fi_Counter) <> "", fs_ClassID(fi_Counter), DBNull.Value)
                    Else
                        drNew("ClassID") = DBNull.Value
                    End If
                    ' When the whole array is missing, the default AR account applies. An empty
                    ' entry in a present array is stored as null instead.
                    If Not fs_ARAccountID Is Nothing Then
                        drNew("ARAccountID") = If(fs_ARAccountID(fi_Counter) <> "", fs_ARAccountID(fi_Counter), DBNull.Value)
                    Else
                        drNew("ARAccountID") = mdlGProc.ccARAccount
                    End If

                    ' An empty or missing income account always falls back to the default income
                    ' account.
                    If Not fs_IncomeAccountID Is Nothing Then
                        drNew("IncomeAccountID") = If(fs_IncomeAccountID(fi_Counter) = "", mdlGProc.ccDefaultIncomeAccount, fs_IncomeAccountID(fi_Counter))
                    Else
                        drNew("IncomeAccountID") = mdlGProc.ccDefaultIncomeAccount
                    End If

                    If Not fs_ConAmt Is Nothing Then
                        drNew("ProjectConAmt") = CDec(fs_ConAmt(fi_Counter))
                    Else
                        drNew("ProjectConAmt") = DBNull.Value
                    End If


                    ' Despite the variable name, this holds a SELECT for the project's invoice
                    ' message. When the message is empty the column is left unset.
                    lsConnectionString = "SELECT MessageOnInvoice FROM Project Where ProjectID='" & Replace(fs_ProjID(fi_Counter), "'", "''") & "';"
                    Dim MessageOnInvoice As String = gf_ExecuteQueryScalar(lsConnectionString, Session("cnGlobal"))
                    If MessageOnInvoice <> "" Then
                        drNew("MessageOnInvoice") = gf_ExecuteQueryScalar(lsConnectionString, Session("cnGlobal"))
                    End If


                    ' Defaults to 0. Drafts are switched to -1 below.
                    drNew("IsDraft") = 0

                    ' A draft's number is wrapped in angle brackets, so "X" is stored, printed and
                    ' referenced as "<X>".
                    If fb_DraftInvoice Then
                        drNew("IsDraft") = -1
                        drNew("CustomInvoiceNumber") = fs_CustomInvoiceNumber(fi_Counter)
                        fsInvoiceNum = "<" & fsInvoiceNum & ">"
                    Else
                        ' Numbers go to farrInvNum unless custom numbering is on and the joint
                        ' flag is set. Those custom numbers are written back to Project.InvNum
                        ' after the save.
                        If dtProjectSettings1("UseCustomInvNum") <> -1 Or fs_Joint(fi_Counter) = "" Then
                            drNew("IsDraft") = 0
                            Dim s As String = fsInvoiceNum
                            Dim newElement As String = CStr(s)
                            ReDim Preserve farrInvNum(fi_InvNum)
                            farrInvNum(fi_InvNum) = CStr(newElement)
                            fi_InvNum = fi_InvNum + 1
                        End If
                    End If
                    ' From here on fs_InvNum holds the final number. Reference numbers, logging,
                    ' printing and attachments all use it.
                    fs_InvNum(fi_Counter) = fsInvoiceNum
                    drNew("TransactionInvNum") = fs_InvNum(fi_Counter)
                    Session("TransactionInvNumForMI") = fs_InvNum(fi_Counter)
                    drNew("ReferenceNum") = gf_GETReferenceNum(fs_InvNum(fi_Counter))
                    drNew("RFNumber") = gf_GetRFNumber(fs_InvNum(fi_Counter))
                    drNew("calcHoursWorked") = CDbl(fs_Hrs(fi_Counter))
                    If Not fs_Memo(fi_Counter) Is Nothing Then
                        If fs_Memo(fi_Counter).Trim <> "" Then
                            drNew("TransactionMemo") = fs_Memo(fi_Counter)
                        End If
                    End If

                    If Not fs_Memo2(fi_Counter) Is Nothing Then
                        If fs_Memo2(fi_Counter).Trim <> "" Then
                            drNew("TransactionMemo2") = fs_Memo2(fi_Counter)
                        End If
                    End If

                    ' Retainer amounts come from Session keys named with the row index, for
                    ' example "fs_Retainer2" for row 2. An empty client amount is stored back as
                    ' "0" so CDec below can read it.
                    If Session("fs_ClientRetApplied" & fi_Counter) = "" Then Session("fs_ClientRetApplied" & fi_Counter) = "0"
                    ' The total applied is the sum of the three parts, which are also stored
                    ' separately in CRA, PPRA and PRA. Example: 100 + 50 + 25 gives 175.
                    drNew("InvRetainerAmtApplied") = CDec(Session("fs_Retainer" & fi_Counter)) + CDec(Session("fs_ClientRetApplied" & fi_Counter)) + CDec(Session("fs_PPRetApplied" & fi_Counter))

                    ' Bugzilla 1682: Use the Client Retainer Applied and PP Retainer Applied in the DB
                    drNew("CRA") = CDec(Session("fs_ClientRetApplied" & fi_Counter))
                    drNew("PPRA") = CDec(Session("fs_PPRetApplied" & fi_Counter))
                    ' Appending "" turns a Nothing result into an empty string before storing.
                    fs_RootProject(fi_Counter) = gf_GetGrandParentOfProject(fs_ProjID(fi_Counter)) + ""
                    drNew("RootProjectID") = fs_RootProject(fi_Counter)

                    drNew("PRA") = CDec(Session("fs_Retainer" & fi_Counter))


                    drNew("TransactionInvDiscount") = CDec(fs_Discount(fi_Counter))
                    ' The period dates come from the page's text boxes and are the same for every
                    ' row in the run.
                    drNew("TransactionInvDateFrom") = CDate(txtDateFrom.Text)
                    drNew("TransactionInvDateTo") = CDate(txtDateTo.Text)
                    ' The pay-period number is set only for scheduled rows and comes from the bill
                    ' number read above. It must fit a Short.
                    If (fs_BillSched(fi_Counter) <> "") Then
                        If (CBool(fs_BillSched(fi_Counter))) Then
                            drNew("TransactionInvPPNum") = CShort(fsBSDBillNum)
                        End If
                    End If
                    '5S-54
                    If Not fs_Joint(fi_Counter) = "" Then
                        If (CBool(fs_Joint(fi_Counter))) Then
                            drNew("TransactionJointInv") = -1
                        Else
                            drNew("TransactionJointInv") = 0
                        End If
                    Else
                        drNew("TransactionJointInv") = 0
                    End If

                    drNew("TransactionManInv") = False
                    drNew("ExtraAmount") = CDec(fs_ExtraAmount(fi_Counter))
                    drNew("ServiceAmt") = CDec(fs_ServiceAmt(fi_Counter))
                    drNew("ServiceTaxAmt") = CDec(fs_ServiceTaxAmt(fi_Counter))
                    drNew("ExpAmt") = CDec(fs_ExpAmt(fi_Counter))
                    drNew("ExpTaxAmt") = CDec(fs_ExpTaxAmt(fi_Counter))
                    drNew("VendorServiceAmt") = Convert.ToDecimal(fs_VenServiceAmt(fi_Counter))
                    drNew("VendorServiceTaxAmt") = Convert.ToDecimal(fs_VenServiceTaxAmt(fi_Counter))
                    drNew("VendorExpenseAmt") = Convert.ToDecimal(fs_VenExpAmt(fi_Counter))
                    drNew("VendorExpenseTaxAmt") = Convert.ToDecimal(fs_VenExpTaxAmt(fi_Counter))

                    ' An empty term is stored as null. Other text must parse as a GUID or the row
                    ' errors.
                    If (fs_TermID(fi_Counter) & "" = "") Then
                        drNew("TermID") = DBNull.Value
                    Else
                        drNew("TermID") = New System.Guid(fs_TermID(fi_Counter))
                    End If

                    Dim stCurMultiplier As Single
                    Dim stDataFormat As String
                    ' The multiplier and format are returned through the two ByRef locals.
                    Call gp_subGetCurMF(fs_CurID(fi_Counter), stCurMultiplier, stDataFormat)

                    drNew("CurrentMultiplier") = stCurMultiplier
                    drNew("CurrencyDataFormat") = stDataFormat

                    drNew("MainServiceTaxAmt") = CDec(fs_MainServiceTaxAmt(fi_Counter))
                    drNew("MainExpenseTaxAmt") = CDec(fs_MainExpenseTaxAmt(fi_Counter))

                    drNew("InvoiceDate") = CDate(fs_InvDate(fi_Counter))
                    drNew("ClientID") = fs_ClientID(fi_Counter)
                    If Not Trim(fs_CliConID(fi_Counter)) = "" Then
                        drNew("CliConID") = fs_CliConID(fi_Counter)
                    End If
                    drNew("PercentComplete") = CSng(fs_PercentComplete(fi_Counter))

                    ' Billable to date = billable amount + expenses + main service tax + main
                    ' expense tax. Example: 1000 + 200 + 50 + 10 gives 1260.
                    Dim ccAmtBilltoDate As Decimal
                    Dim ccExpAmtBilltoDate As Decimal
                    Dim AmtExpsBilltoDate As Decimal
                    ccAmtBilltoDate = CDec(fs_AmtBillable(fi_Counter))
                    ccExpAmtBilltoDate = CDec(fs_Exp(fi_Counter))
                    AmtExpsBilltoDate = ccAmtBilltoDate + ccExpAmtBilltoDate
                    AmtExpsBilltoDate = AmtExpsBilltoDate + CDec(fs_MainServiceTaxAmt(fi_Counter)) + CDec(fs_MainExpenseTaxAmt(fi_Counter))
                    drNew("calcAmtBillabletoDate") = AmtExpsBilltoDate
                    drNew("EmployeeID") = Session("gs_UserID")
                    ' LastUpdated is stored in UTC, while TransactionDate above holds local time.
                    drNew("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())

                    drNew("calcServiceAmtBilledtoDate") = CDec(fs_ServiceAmtBilledtoDate(fi_Counter))
                    drNew("calcExpAmtBilledtoDate") = CDec(fs_ExpAmtBilledtoDate(fi_Counter))
                    drNew("calcExtraAmountBilledtoDate") = CDec(fs_ExtraAmountBilledToDate(fi_Counter))
                    drNew("calcExtraTaxAmtBilledtoDate") = CDec(fs_ExtraTaxAmtBilledToDate(fi_Counter))
                    drNew("calcExtraExpAmountBilledtoDate") = CDec(fs_ExtraExpAmountBilledToDate(fi_Counter))
                    drNew("calcExtraExpTaxAmtBilledtoDate") = CDec(fs_ExtraExpTaxAmtBilledToDate(fi_Counter))
                    drNew("calcServiceTaxAmtBilledtoDate") = CDec(fs_ServiceTaxAmtBilledtoDate(fi_Counter))
                    drNew("calcMSTBilledtoDate") = CDec(fs_MSTBilledToDate(fi_Counter))
                    drNew("calcMETBilledtoDate") = CDec(fs_METBilledToDate(fi_Counter))
                    drNew("calcExpTaxAmtBilledToDate") = CDec(fs_ExpTaxAmtBilledToDate(fi_Counter))

                    If Not fs_USEDWUD(fi_Counter) = "" Then
                        drNew("UsedWUD") = CInt(fs_USEDWUD(fi_Counter))  'WUD must always be 0 when no WUD has been used because it is an aggregate field; UsedWUD in the Transaction table records whether WUD has been used.
                    Else
                        drNew("UsedWUD") = 0 'WUD must always be 0 when no WUD has been used because it is an aggregate field; UsedWUD in the Transaction table records whether WUD has been used.
                    End If
                    drNew("RetainageAmount") = CDec(fs_RetainageAmt(fi_Counter))
                    drNew("FixedFee") = CDec(fs_fixedFee(fi_Counter))
                    drNew("CalcRetainageAmtToDate") = CDec(fs_retainageTillDate(fi_Counter))
                    drNew("CalcRetainagePayAmtToDate") = CDec(fs_RetainagePayAmtToDate(fi_Counter))

                    drNew("ExtraTaxAmount") = CDec(fs_ExtraTaxAmount(fi_Counter))
                    drNew("ExtraExpAmount") = CDec(fs_ExtraExpAmount(fi_Counter))
                    drNew("ExtraExpTaxAmount") = CDec(fs_ExtraExpTaxAmount(fi_Counter))

                    drNew("calcExtraTaxAmtBilledToDate") = CDec(fs_ExtraTaxAmtBilledToDate(fi_Counter))
                    drNew("calcExtraExpAmountBilledToDate") = CDec(fs_ExtraExpAmountBilledToDate(fi_Counter))
                    drNew("calcExtraExpTaxAmtBilledToDate") = CDec(fs_ExtraExpTaxAmtBilledToDate(fi_Counter))

                    ' The row must be in the table before Update, which inserts every row still in
                    ' the Added state.
                    Dim dtOrigTran As DataTable = f_dsTransaction.Tables("Transaction")
                    dtOrigTran.Rows.Add(drNew)

                    ' If the save fails, the user is shown why and the row is left out of every
                    ' later step: it is not printed, its entries are not marked, and it is not posted.
                    Err.Clear()
                    ' Switches to inline error checking only around the save, so a failure can be
                    ' handled here instead of resuming into the follow-up steps.
                    On Error Resume Next
                    f_daTransaction.Update(f_dsTransaction.Tables("Transaction"))

                    ' A failed row is removed from the table; otherwise the next row's Update
                    ' would try to insert it again. The normal handler is restored in both
                    ' branches.
                    If Not Err.Number = 0 Then
                        gp_LogExceptionHandler(Err.GetException(), True, "")
                        On Error GoTo ProcessBills_Error
                        dtOrigTran.Rows.Remove(drNew)
                    Else
                        Call WriteToEventLogFile(Session("gs_UserID"), "Billing Review", "Bill", fs_InvNum(fi_Counter))
                        On Error GoTo ProcessBills_Error

                        Dim lnew_row As DataRow
                        ' The last row in the table is the one just added, so its TransactionID is
                        ' the saved key.
                        lnew_row = dtOrigTran.Rows(dtOrigTran.Rows.Count - 1)
                        fsTransactionID = lnew_row("TransactionID")
                        dtOrigTran = Nothing

                        ' Print entries follow the order of successful saves, not grid positions.
                        fs_PrintInvoiceNum(fi_PrintCount) = fs_InvNum(fi_Counter)
                        fs_PrintContractType(fi_PrintCount) = fs_ConType(fi_Counter)
                        fl_PrintTransactionID(fi_PrintCount) = fsTransactionID
                        fi_PrintCount = fi_PrintCount + 1

                        Dim ldToday As String
                        Dim ldNow As String
                        Dim lngGMTDateAndTime As String

                        Select Case UCase(Session("gs_DataProvider"))
                            Case "SQL"
                                ldToday = "'" & fs_InvDate(fi_Counter) & "'"
                                ldNow = "'" & FormatDateTime(Now(), DateFormat.GeneralDate) & "'"
                                lngGMTDateAndTime = "'" & TimeZone.CurrentTimeZone.ToUniversalTime(Now()) & "'"

                            Case Else
                                ldToday = "#" & fs_InvDate(fi_Counter) & "#"
                                ldNow = "#" & FormatDateTime(Now(), DateFormat.GeneralDate) & "#"
                                lngGMTDateAndTime = "#" & TimeZone.CurrentTimeZone.ToUniversalTime(Now()) & "#"

                        End Select

                        ' Bug 2003
                        If fs_ExpMarkup(fi_Counter) Is Nothing Then
                            fs_ExpMarkup(fi_Counter) = "1"
                        End If
                        If Convert.ToDouble(fs_ExpMarkup(fi_Counter)) < 0 Then
                            fs_ExpMarkup(fi_Counter) = "1"
                        End If

                        ' The Session value is a pipe-delimited list of row numbers; it must not
                        ' be Nothing. For example, "|3||7|" contains "|3|", and removing it leaves
                        ' "|7|", so each row's markup is applied only once.
                        If Session("RowsWithModifiedExp").ToString.Contains("|" & fs_Row(fi_Counter) & "|") Then
                            Session("RowsWithModifiedExp") = Session("RowsWithModifiedExp").ToString.Replace("|" & fs_Row(fi_Counter) & "|", "")
                            ' New markup = ((1 + old/100) * factor - 1) * 100. Example: old 10 and
                            ' factor 1.2 give (1.1 * 1.2 - 1) * 100 = 32. Only entries flagged 'L'
                            ' for this review session, project and posted state are moved to 'P'
                            ' and linked.
                            lsSQL = "UPDATE ExpenseLog SET ExpenseLog.ELBilled = 'P', ExpenseLog.ELMarkup=(((1+(ExpenseLog.ELMarkup/100)) * " & gf_CleanNumber(CDec(fs_ExpMarkup(fi_Counter))) & ")-1) *100,"
                            lsSQL = lsSQL & "ExpenseLog.TransactionID = '" & fsTransactionID.ToString() & "'"
                            lsSQL = lsSQL & " WHERE ExpenseLog.ELBilled='L' AND "

                            Select Case UCase(Session("gs_DataProvider"))
                                ' Jet needs the {guid {...}} literal; other providers compare
                                ' against the braced GUID as quoted text.
                                Case "JET" : lsSQL = lsSQL & " ((ExpenseLog.BRID)= {guid {" & Session("BR_SessionGUID").ToString() & "}}) AND "
                                Case Else : lsSQL = lsSQL & " ((ExpenseLog.BRID)= '{" & Session("BR_SessionGUID").ToString() & "}') AND "
                            End Select

                            lsSQL = lsSQL & "ExpenseLog.ProjectID= '" & Replace(fs_ProjID(fi_Counter), "'", "''") & "' AND (ExpenseLog.ELPosted=-1 or ExpenseLog.ELPosted = 1)"
                            Dim lb_ret As Boolean
                            lb_ret = gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                            'ticket:742 updating the expenses amount after the change of markup i expense markup
                            lsSQL = "UPDATE ExpenseLog SET ExpenseLog.ELChgAmt=((ExpenseLog.ELCost*ExpenseLog.ELUnits/(1+ExpenseLog.PurchaseTaxRate/100)) * (1+ExpenseLog.ELMarkup/100) * (1+(ExpenseLog.ELTax1+ExpenseLog.ELTax2+ExpenseLog.ELTax3)/100))"
                            lsSQL = lsSQL & " WHERE "

                            Select Case UCase(Session("gs_DataProvider"))
                                Case "JET" : lsSQL = lsSQL & " ((ExpenseLog.TransactionID)= {guid {" & fsTransactionID.ToString() & "}}) ;"
                                Case Else : lsSQL = lsSQL & " ((ExpenseLog.TransactionID)= '{" & fsTransactionID.ToString() & "}') ;"
                            End Select

                            lb_ret = gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                        Else
                            ' Rows whose markup was not changed are only marked billed and linked;
                            ' their amounts stay as they are.
                            lsSQL = "UPDATE ExpenseLog SET ExpenseLog.ELBilled = 'P',ExpenseLog.TransactionID = '" & fsTransactionID.ToString() & "'"
                            lsSQL = lsSQL & " WHERE ExpenseLog.ELBilled='L' AND "

                            Select Case UCase(Session("gs_DataProvider"))
                                Case "JET" : lsSQL = lsSQL & " ((ExpenseLog.BRID)= {guid {" & Session("BR_SessionGUID").ToString() & "}}) AND "
                                Case Else : lsSQL = lsSQL & " ((ExpenseLog.BRID)= '{" & Session("BR_SessionGUID").ToString() & "}') AND "
                            End Select

                            lsSQL = lsSQL & "ExpenseLog.ProjectID= '" & Replace(fs_ProjID(fi_Counter), "'", "''") & "' AND (ExpenseLog.ELPosted=-1 or ExpenseLog.ELPosted = 1)"
                            Dim lb_ret As Boolean
                            lb_ret = gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                        End If
                        'Update Every Active (All "Live" Bill Status) TimeEntry Record For This Project & Mark
                        ' them as Billed.  Note, it will not update "Standard" or "Prebill" (Memo) TEs
                        ' Bug #1125 WUD not handled correctly when Xtra Work exists
                        If Convert.ToDouble(fs_WUD(fi_Counter)) < 0 Then
                            fs_WUD(fi_Counter) = "0"
                        End If

                        ' Moves this session's 'L' time entries for the project to 'P', links them
                        ' and multiplies WUD by the factor.
                        lsSQL = "UPDATE TimeEntry SET TimeEntry.TEBillStatus = 'P', "
                        'Bugzilla 560
                        If ViewState("skipWUDXtraTE") = True Then
                            Select Case UCase(Session("gs_DataProvider"))
                                Case "SQL" : lsSQL = lsSQL & "  TimeEntry.WUD = CASE WHEN TEXtraWork=0 THEN (TimeEntry.WUD * " & gf_CleanNumber(CDec(fs_WUD(fi_Counter))) & ") ELSE TimeEntry.WUD END, "
                                Case Else : lsSQL = lsSQL & "  TimeEntry.WUD = IIF ( TEXtraWork=0 , (TimeEntry.WUD * " & gf_CleanNumber(CDec(fs_WUD(fi_Counter))) & ") , TimeEntry.WUD ), "
                            End Select
                        Else
                            lsSQL = lsSQL & "  TimeEntry.WUD = TimeEntry.WUD * " & gf_CleanNumber(CDec(fs_WUD(fi_Counter))) & ", "
                        End If

                        lsSQL = lsSQL & "TimeEntry.TransactionID = '" & fsTransactionID.ToString() & "'"
                        lsSQL = lsSQL & " WHERE (((TimeEntry.TEBillStatus)='L') AND "

                        Select Case UCase(Session("gs_DataProvider"))
                            Case "JET" : lsSQL = lsSQL & " ((TimeEntry.BRID)= {guid {" & Session("BR_SessionGUID").ToString() & "}}) AND "
                            Case Else : lsSQL = lsSQL & " ((TimeEntry.BRID)= '{" & Session("BR_SessionGUID").ToString() & "}') AND "
                        End Select

                        lsSQL = lsSQL & "((TimeEntry.ProjectID)= '" & Replace(fs_ProjID(fi_Counter), "'", "''") & "') AND ((TimeEntry.TEPosted)= -1 or TimeEntry.TEPosted = 1));"
                        Dim lb_ret2 As Boolean
                        lb_ret2 = gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                        ' Numbers the lines of the time entries now on this transaction as 1, 2, 3
                        ' and so on, ordered by date and then creation time. The command builder
                        ' needs the key column (TEID) in the SELECT to generate the UPDATE used
                        ' below.
                        Dim dtTimeEntries As DataTable = New DataTable
                        ' Added CreatedOn per bugs 1481/1485
                        lsSQL = "SELECT TEID,TEDate,LineNumber,CreatedOn FROM TimeEntry"
                        Select Case UCase(Session("gs_DataProvider"))
                            Case "SQL" : lsSQL = lsSQL & " WHERE TransactionID = '{" & fsTransactionID.ToString() & "}'"
                            Case Else : lsSQL = lsSQL & " WHERE TransactionID = {guid {" & fsTransactionID.ToString() & "}}"
                        End Select
                        lsSQL = lsSQL & " ORDER BY TEDate,CreatedOn;"
                        Dim cmdTimeEntries As OleDb.OleDbCommand = New OleDb.OleDbCommand(lsSQL, Session("cnGlobal"))
                        Dim adpTimeEntries As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(cmdTimeEntries)
                        Dim cmbTimeEntries As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(adpTimeEntries)
                        adpTimeEntries.Fill(dtTimeEntries)
                        If Not dtTimeEntries Is Nothing Then
                            Dim fi_count As Integer
                            For fi_count = 0 To dtTimeEntries.Rows.Count - 1
                                dtTimeEntries.Rows(fi_count).Item("LineNumber") = fi_count + 1
                            Next
                        End If
                        ' Writes back only the LineNumber values changed above.
                        adpTimeEntries.Update(dtTimeEntries)
                        adpTimeEntries.Dispose()
                        cmdTimeEntries.Dispose()
                        dtTimeEntries.Dispose()

                        'Update Every Active Expense Record For This Project
                        Dim dtExpenses As DataTable = New DataTable
                        ' Added CreatedOn per bugs 1481/1485
                        lsSQL = "SELECT ELID,ELDate,LineNumber,CreatedOn FROM ExpenseLog"
                        Select Case UCase(Session("gs_DataProvider"))
                            Case "SQL" : lsSQL = lsSQL & " WHERE TransactionID = '{" & fsTransactionID.ToString() & "}'"
                            Case Else : lsSQL = lsSQL & " WHERE TransactionID = {guid {" & fsTransactionID.ToString() & "}}"
                        End Select
                        lsSQL = lsSQL & " ORDER BY ELDate,CreatedOn;"
                        Dim cmdExpenses As OleDb.OleDbCommand = New OleDb.OleDbCommand(lsSQL, Session("cnGlobal"))
                        Dim adpExpenses As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(cmdExpenses)
                        Dim cmbExpenses As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(adpExpenses)
                        adpExpenses.Fill(dtExpenses)
                        If Not dtExpenses Is Nothing Then
                            Dim fi_count As Integer
                            For fi_count = 0 To dtExpenses.Rows.Count - 1
                                dtExpenses.Rows(fi_count).Item("LineNumber") = fi_count + 1
                            Next
                        End If
                        adpExpenses.Update(dtExpenses)
                        adpExpenses.Dispose()
                        cmdExpenses.Dispose()
                        dtExpenses.Dispose()

                        'If the project is billed according to schedule, set related billing schedule detail record to billed
                        If CBool(fs_BillSched(fi_Counter)) Then
                            If ds.Tables("BillSched").Rows.Count <> 0 Then
                                'update billing schedule
                                lsSQL = "UPDATE BillingScheduleDetail " & "SET TransactionID = '{" & fsTransactionID.ToString() & "}', "
                                lsSQL = lsSQL & "BSDStatus = 'P' "
                                lsSQL = lsSQL & "WHERE BSDCounter = '{" & Replace(fs_BSDCounter(fi_Counter).ToString, "'", "''") & "}';"
                                Dim lb As Boolean = gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                            End If
                        End If

                        ' Runs only after a successful save and after the entries are linked to
                        ' fsTransactionID.
                        fp_CalcInvTotals(fsTransactionID, fs_ProjID(fi_Counter), f_dsTransaction.Tables("Transaction"))

                        ' Attachment link lists are read from mdlGProc arrays at the same row
                        ' index.
                        Call gp_AttachTEELToInvoices(fsTransactionID.ToString(), fs_InvNum(fi_Counter), mdlGProc.gs_LinkELAttachments(fi_Counter), mdlGProc.gs_LinkTEAttachments(fi_Counter))
                        'START: Bug 3513
                        If gf_GetSettings(Session("cnGlobal"), "FRMBILLREV_AUTO_COMPLETED", "0", False, "", False) = "-1" Then
                            Dim projStatus As String
                            projStatus = gf_ExecuteQueryScalar("SELECT ProjectStatus FROM Project WHERE ProjectID ='" & Replace(fs_ProjID(fi_Counter), "'", "''") & "';", Session("cnGlobal"))
                            If projStatus <> "Completed" Then
                                If CBool(CDec(fs_ConAmt(fi_Counter) > 0)) Then
                                    Dim TotalAmounToDateBilled As Double
                                    ' Billed total = billed to date + this invoice, service plus
                                    ' service tax. Expenses and their tax count only when
                                    ' fs_ExpensesPartOfContract is "1". Example: contract 1000,
                                    ' 800 + 40 to date, 150 + 10 now gives 1000, which qualifies.
                                    If fs_ExpensesPartOfContract(fi_Counter) = "1" Then
                                        TotalAmounToDateBilled = CDec(fs_ServiceAmtBilledtoDate(fi_Counter)) + CDec(fs_ExpAmtBilledtoDate(fi_Counter)) + CDec(fs_ServiceTaxAmtBilledtoDate(fi_Counter)) + CDec(fs_ExpTaxAmtBilledToDate(fi_Counter) + CDec(fs_ServiceAmt(fi_Counter)) + CDec(fs_ExpAmt(fi_Counter)) + CDec(fs_ServiceTaxAmt(fi_Counter)) + CDec(fs_ExpTaxAmt(fi_Counter)))
                                    Else
                                        TotalAmounToDateBilled = CDec(fs_ServiceAmtBilledtoDate(fi_Counter)) + CDec(fs_ServiceTaxAmtBilledtoDate(fi_Counter) + CDec(fs_ServiceAmt(fi_Counter)) + CDec(fs_ServiceTaxAmt(fi_Counter)))
                                    End If
                                    If TotalAmounToDateBilled >= CDec(fs_ConAmt(fi_Counter)) Then
                                        ' The confirmation is queued only once per run. Each
                                        ' qualifying project is still appended to ViewState as a
                                        ' quoted, comma-terminated ID, for example "'A','B',".
                                        If Not m_markProjectsCompleted Then
                                            Dim s As String
                                            s = "One or more of your " & Session("gs_Project_CusLabels_0") & "(s) have been billed 100% of the Contract Amount." & Chr(13) & Chr(10)
                                            s = s & "Would you like to change the status of such " & Session("gs_Project_CusLabels_0") & "(s) to 'Completed'?"
                                            ' The message is JavaScript-encoded; the confirm call
                                            ' is given the hidden field "hid_f" for the user's
                                            ' answer.
                                            BQJavaScriptGlobalLib.Confirm(Web.HttpUtility.JavaScriptStringEncode(s), "hid_f", "Billing Review", "Ok", "Cancel", "false")
                                            m_markProjectsCompleted = True
                                        End If
                                        ViewState("MarkProjectsCompleted") = ViewState("MarkProjectsCompleted") & "'" & fs_ProjID(fi_Counter) & "'" & ","
                                    End If
                                End If
                            End If
                        End If
                        'END: Bug 3513
                        'START: Task #20160714130253
                        If Not fb_DraftInvoice Then
                            ' Stores the bare counter in Project.InvNum by removing the prefix
                            ' and postfix. Example: prefix "P-", postfix "-X" and number
                            ' "P-17-X" give "17". Replace removes every occurrence, not only
                            ' the ends. Skipped when fs_SkipCustomInvoiceUpdate is "-1" or the joint flag is empty.
                            If (dtProjectSettings1("UseCustomInvNum") = -1 And fs_SkipCustomInvoiceUpdate(fi_Counter) & "" <> "-1" And fs_Joint(fi_Counter) <> "") Then
                                Dim cusPre As String = dtProjectSettings1("InvPrefix") & ""
                                Dim cusPost As String = dtProjectSettings1("InvPostFix") & ""
                                Dim cuInvNumber As String
                                If cusPre <> "" Then
                                    cuInvNumber = fs_InvNum(fi_Counter).Replace(cusPre, "")
                                Else
                                    cuInvNumber = fs_InvNum(fi_Counter)
                                End If
                                If cusPost <> "" Then
                                    cuInvNumber = cuInvNumber.Replace(cusPost, "")
                                End If
                                ' Stores the bare counter so later custom numbers continue from
                                ' this invoice.
                                lsSQL = "UPDATE PROJECT SET InvNum = '" & Replace(cuInvNumber, "'", "''") & "' where ProjectID ='" & Replace(fs_ProjID(fi_Counter), "'", "''") & "'"
                                Dim lb_lastCustInvNum As Boolean
                                lb_lastCustInvNum = gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                            End If
                        End If


                        'END: Task #20160714130253
                        '#2179 - NETX - Invoices which generated from EC exptoAP, are not reflecting in Cashflow report, due to duplicate in "AP.PONUM"
                        If Not fb_DraftInvoice Then
                            ' Only saved non-draft transactions reach this list, so drafts,
                            ' duplicates and failed saves are never sent to AR.
                            m_MarkProjectsCompletedProjectIDList.Add(fsTransactionID.ToString)
                        End If
                    End If
                End If
            End If
        Next

        '#2179 - NETX - Invoices which generated from EC exptoAP, are not reflecting in Cashflow report, due to duplicate in "AP.PONUM"
        If Not fb_DraftInvoice Then
            ' Sends IDs in chunks of at most 100. Example: 250 IDs go as 0-99, 100-199 and
            ' 200-249. The list is cleared after each call, so InsertRange at 0 keeps each chunk
            ' in its original order. An empty list makes no call.
            Dim fin_MarkProjectsCompletedProjecIDSubLists As New ArrayList

            Dim SubGroupSize As Integer = 100
            For i As Integer = 0 To m_MarkProjectsCompletedProjectIDList.Count - 1 Step SubGroupSize
                ' When exactly 100 IDs remain, the else branch takes Count - i, which is also 100.
                If i + SubGroupSize < m_MarkProjectsCompletedProjectIDList.Count Then
                    fin_MarkProjectsCompletedProjecIDSubLists.InsertRange(0, m_MarkProjectsCompletedProjectIDList.GetRange(i, SubGroupSize))
                Else
                    fin_MarkProjectsCompletedProjecIDSubLists.InsertRange(0, m_MarkProjectsCompletedProjectIDList.GetRange(i, m_MarkProjectsCompletedProjectIDList.Count - i))
                End If
                gp_InsertInvoicesIntoAR("", False, fin_MarkProjectsCompletedProjecIDSubLists)
                fin_MarkProjectsCompletedProjecIDSubLists.Clear()
            Next

            fin_MarkProjectsCompletedProjecIDSubLists.Clear()
            fin_MarkProjectsCompletedProjecIDSubLists = Nothing
        End If

        ' farrInvNum is Nothing when no number qualified. Otherwise subUpdateLastInvNum receives
        ' every collected number in allocation order.
        If Not farrInvNum Is Nothing Then
            If farrInvNum.GetUpperBound(0) >= 0 Then
                Call subUpdateLastInvNum(farrInvNum)
            End If
        End If

        ' The normal exit ignores errors from disposal.
        On Error Resume Next
        fcnLocal1.Dispose()
        Exit Sub

' Logs and shows the error, then continues with the statement after the one that failed, so one
' bad row does not stop the rest.
ProcessBills_Error:
        gp_LogExceptionHandler(Err.GetException(), True, "")
        Resume Next
        fcnLocal1.Dispose()

    End Sub

    ''' <summary>
    ''' The per-row arrays that processing reads, filled again from the review grid (a page is
    ''' built anew for each request): the reverse of fp_AddData, each row's columns by name and the
    ''' amounts, group and date as entered in its boxes; a ticked row bills ("-1"). What the grid
    ''' does not show comes from the view state the build kept per row (gridBR_RowDataBound).
    ''' </summary>
    Private Sub fp_ReFillArrays()
        ' n is the last row index. An empty grid gives n = -1, so ReDim yields empty arrays and
        ' fi_Rows is 0.
        Dim n As Integer = gridBR.Rows.Count - 1
        ' Every array is sized to the grid and indexed by grid row position, the same index the
        ' processing loop and the per-row ViewState and Session keys use.
        ReDim fs_ProjID(n), fs_Description(n), fs_ConType(n), fs_ConAmt(n), fs_PONum(n), fs_DueDate(n), fs_ClientRetAvail(n), fs_ParentProjectRetAvail(n)
        ReDim fs_RootProject(n), fs_AmtBilled(n), fs_AmtPaid(n), fs_AmtOwed(n), fs_Hrs(n), fs_AmtBillable(n), fs_RetainageAmt(n), fs_retainageTillDate(n)
        ReDim fs_MaxRetainageAmt(n), fs_fixedFee(n), fs_Joint(n), fs_ClientID(n), fs_ParentProject(n), fs_PhaseDescription(n), fs_ProjectStatus(n), fs_ProjMgr(n)
        ReDim fs_Row(n), fs_ClassID(n), fs_ARAccountID(n), fs_IncomeAccountID(n), fs_BillSched(n), fs_Memo(n), fs_Memo2(n), fs_RetPaid(n)
        ReDim fs_RetApply(n), fs_RetAvail(n), fs_ExtraAmount(n), fs_ExtraAmountBilledToDate(n), fs_ExtraTaxAmtBilledToDate(n), fs_ExtraExpAmountBilledToDate(n), fs_ExtraExpTaxAmtBilledToDate(n), fs_ServiceAmt(n)
        ReDim fs_ExpAmt(n), fs_ServiceTaxAmt(n), fs_ExpTaxAmt(n), fs_CliConID(n), fs_MainServiceTaxAmt(n), fs_MainExpenseTaxAmt(n), fs_MainServiceTax(n), fs_MainExpenseTax(n)
        ReDim fs_TotalLabour(n), fs_TotalExpense(n), fs_ServiceAmtBilledtoDate(n), fs_fixedFeeToDate(n), fs_ServiceTaxAmtBilledtoDate(n), fs_MSTBilledToDate(n), fs_METBilledToDate(n), fs_ExpTaxAmtBilledToDate(n)
        ReDim fs_ExpAmtBilledtoDate(n), fs_WUD(n), fs_ExtraTaxAmount(n), fs_ExtraExpAmount(n), fs_ExtraExpTaxAmount(n), fs_TermID(n), fs_CurID(n), fs_AmtNextDue(n)
        ReDim fs_Discount(n), fs_Retainer(n), fs_PercentComplete(n), fs_Exp(n), fs_Grp(n), fs_InvDate(n), fs_Bill(n), fs_PPRetApplied(n)
        ReDim fs_ClientRetApplied(n), fs_USEDWUD(n), fs_InvNum(n), fs_ExpMarkup(n), fs_VenServiceAmt(n), fs_VenServiceTaxAmt(n), fs_VenExpAmt(n), fs_VenExpTaxAmt(n)
        ReDim fs_SkipCustomInvoiceUpdate(n), fs_RetainagePayAmtToDate(n), fs_ExpensesPartOfContract(n), fs_BSDCounter(n), fs_ProjJointFlag(n)
        fi_Rows = n + 1
        For i As Integer = 0 To n
            Dim r As GridViewRow = gridBR.Rows(i)
            ' Reads a cell by column name and decodes its HTML, so entity-encoded text returns to
            ' its plain form before parsing.
            Dim lf = Function(pColumn As String) gf_CleanedHTMLDecode(mdlWebUI.gp_GetCellText(r, pColumn))
            fs_ProjID(i) = lf("ProjectID")
            fs_Description(i) = lf("Description")
            fs_ConType(i) = lf("ContractType")
            fs_ConAmt(i) = lf("ContractAmount")
            fs_PONum(i) = lf("ProjectPONum")
            fs_DueDate(i) = lf("DueDate")
            fs_ClientRetAvail(i) = lf("ClientRetAvail")
            fs_ParentProjectRetAvail(i) = lf("ParentProjectRetAvail")
            fs_RootProject(i) = lf("RootProjectID")
            fs_AmtBilled(i) = lf("AmtBilled")
            fs_AmtPaid(i) = lf("AmtPaid")
            fs_AmtOwed(i) = lf("AmtOwed")
            fs_Hrs(i) = lf("Hrs")
            fs_AmtBillable(i) = lf("AmtBillable")
            fs_RetainageAmt(i) = lf("RetainageAmt")
            fs_retainageTillDate(i) = lf("RetainageTillDate")
            fs_MaxRetainageAmt(i) = lf("MaxRetainageAmt")
            fs_fixedFee(i) = lf("FixedFeeAmt")
            fs_Joint(i) = lf("Joint")
            fs_ClientID(i) = lf("ClientID")
            fs_ParentProject(i) = lf("ParentProject")
            fs_PhaseDescription(i) = lf("PhaseDescription")
            fs_ProjectStatus(i) = lf("ProjectStatus")
            fs_ProjMgr(i) = lf("ProjMgr")
            fs_Row(i) = lf("Row")
            fs_ClassID(i) = lf("ClassID")
            fs_ARAccountID(i) = lf("ARAccountID")
            fs_IncomeAccountID(i) = lf("IncomeAccountID")
            fs_BillSched(i) = lf("BillSched")
            fs_Memo(i) = lf("Memo")
            fs_Memo2(i) = lf("Memo2")
            fs_RetPaid(i) = lf("RetPaid")
            fs_RetApply(i) = lf("RetApply")
            fs_RetAvail(i) = lf("RetAvail")
            fs_ExtraAmount(i) = lf("ExtraAmount")
            fs_ExtraAmountBilledToDate(i) = lf("ExtraAmountBilledToDate")
            fs_ExtraTaxAmtBilledToDate(i) = lf("ExtraTaxAmtBilledToDate")
            fs_ExtraExpAmountBilledToDate(i) = lf("ExtraExpAmountBilledToDate")
            fs_ExtraExpTaxAmtBilledToDate(i) = lf("ExtraExpTaxAmtBilledToDate")
            fs_ServiceAmt(i) = lf("ServiceAmt")
            fs_ExpAmt(i) = lf("ExpAmt")
            fs_ServiceTaxAmt(i) = lf("ServiceTaxAmt")
            fs_ExpTaxAmt(i) = lf("ExpTaxAmt")
            fs_CliConID(i) = lf("CliConID")
            fs_MainServiceTaxAmt(i) = lf("MainServiceTaxAmt")
            fs_MainExpenseTaxAmt(i) = lf("MainExpenseTaxAmt")
            fs_MainServiceTax(i) = lf("MST")
            fs_MainExpenseTax(i) = lf("MET")
            fs_TotalLabour(i) = lf("TotalLabour")
            fs_TotalExpense(i) = lf("TotalExpense")
            fs_ServiceAmtBilledtoDate(i) = lf("ServiceAmtBilledtoDate")
            fs_fixedFeeToDate(i) = lf("FixedFeeAmtBilledtoDate")
            fs_ServiceTaxAmtBilledtoDate(i) = lf("ServiceTaxAmtBilledtoDate")
            fs_MSTBilledToDate(i) = lf("MSTBilledToDate")
            fs_METBilledToDate(i) = lf("METBilledToDate")
            fs_ExpTaxAmtBilledToDate(i) = lf("ExpTaxAmtBilledToDate")
            fs_ExpAmtBilledtoDate(i) = lf("ExpAmtBilledtoDate")
            fs_ExtraTaxAmount(i) = lf("ExtraTaxAmount")
            fs_ExtraExpAmount(i) = lf("ExtraExpAmount")
            fs_ExtraExpTaxAmount(i) = lf("ExtraExpTaxAmount")
            fs_TermID(i) = lf("TermID")
            fs_CurID(i) = lf("CurrencyID")
            ' Typed amounts pass through gf_ConvertUSNumToGlobalDecimal so the later CDec calls
            ' can read them.
            fs_AmtNextDue(i) = gf_ConvertUSNumToGlobalDecimal(CType(r.FindControl("txtAmtNextDue"), TextBox).Text)
            fs_Discount(i) = gf_ConvertUSNumToGlobalDecimal(CType(r.FindControl("txtDiscount"), TextBox).Text)
            fs_Retainer(i) = gf_ConvertUSNumToGlobalDecimal(CType(r.FindControl("txtRetainer"), TextBox).Text)
            fs_PercentComplete(i) = gf_ConvertUSNumToGlobalDecimal(CType(r.FindControl("txtPercentComplete"), TextBox).Text)
            fs_Exp(i) = gf_ConvertUSNumToGlobalDecimal(CType(r.FindControl("txtExpenses"), TextBox).Text)
            fs_Grp(i) = CType(r.FindControl("txtGrp"), TextBox).Text
            fs_InvDate(i) = CType(r.FindControl("txtInvDate"), TextBox).Text
            ' "-1" marks a row to bill; fp_ProcessBills tests for exactly that string.
            fs_Bill(i) = If(CType(r.FindControl("chkBill"), CheckBox).Checked, "-1", "0")
            ' These array entries start at "0". Processing reads the applied retainer amounts from
            ' Session keys instead.
            fs_PPRetApplied(i) = "0"
            fs_ClientRetApplied(i) = "0"
            fs_USEDWUD(i) = CType(r.FindControl("UsedWUD"), HiddenField).Value
            fs_WUD(i) = CType(r.FindControl("hdnWUDGrid"), HiddenField).Value
            ' Values kept per row under the field name plus the row index, for example
            ' "fs_ExpMarkup3". A missing key gives Nothing, which processing turns into a markup
            ' factor of "1".
            fs_ExpMarkup(i) = ViewState("fs_ExpMarkup" & i)
            fs_VenServiceAmt(i) = ViewState("fs_VenServiceAmt" & i)
            fs_VenServiceTaxAmt(i) = ViewState("fs_VenServiceTaxAmt" & i)
            fs_VenExpAmt(i) = ViewState("fs_VenExpAmt" & i)
            fs_VenExpTaxAmt(i) = ViewState("fs_VenExpTaxAmt" & i)
            fs_ExpensesPartOfContract(i) = ViewState("fs_ExpensesPartOfContract" & i)
            fs_RetainagePayAmtToDate(i) = ViewState("fs_RetainagePayAmtToDate" & i)
            ' Left unset when the cell is empty. Non-empty text must parse as a GUID.
            If lf("BSDCounter") <> "" Then fs_BSDCounter(i) = New Guid(lf("BSDCounter"))
            ' Only the exact text "True" sets the flag.
            fs_ProjJointFlag(i) = (lf("ProjJointFlag") = "True")
        Next
        ' The unrounded percentages replace the text box values only when their length matches the
        ' row count. For example, 5 rows need a stored array of length 5; otherwise the box values
        ' stay.
        If ViewState("PercentCompleteArrayWithoutRounding") IsNot Nothing AndAlso ViewState("PercentCompleteArrayWithoutRounding").Length = n + 1 Then fs_PercentComplete = ViewState("PercentCompleteArrayWithoutRounding")
    End Sub

    ''' <summary>The invoice rows are saved through this adapter: TransactionTable's columns, its commands built from them.</summary>
    Private Sub fp_InitializeDataAdapter()
        ' WHERE 1=2 returns no rows, so only the columns are loaded. The command builder derives
        ' the INSERT that Update uses from this SELECT.
        f_daTransaction = New OleDb.OleDbDataAdapter("SELECT * FROM TransactionTable WHERE 1=2;", CType(Session("cnGlobal"), OleDb.OleDbConnection))
        Dim cb As New OleDb.OleDbCommandBuilder(f_daTransaction)
        ' A fresh DataSet on every call, so rows from an earlier run are never re-sent.
        f_dsTransaction = New DataSet
        ' The schema goes into a table named "Transaction", the name fp_ProcessBills uses to
        ' create and save rows.
        f_daTransaction.FillSchema(f_dsTransaction, SchemaType.Source, "Transaction")
    End Sub
End Class
