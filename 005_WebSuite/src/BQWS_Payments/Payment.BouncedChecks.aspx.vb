' Records a bounced (NSF) check against an earlier saved payment by posting a reversing payment
' and follow-up entries. fp_SaveBouncedChecks loads the earlier payment's invoice lines into
' page-level arrays and totals their applied amounts into mskpayAmt. It then calls
' fp_SaveNSFEntry, which inserts a negative payment linked to the earlier one and one negated
' transaction row per paid invoice line. After that it may write bank and bank-charge journal
' entries and a manual invoice for a client charge. Each step after the NSF entry runs only while
' its page flag is False, and the arrays, PreviouspayID and ClientIDForNSF must be filled before
' fp_SaveNSFEntry runs.
Imports BQTimeLock2017Netx64.BQTimeLock2017Netx64
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.HtmlControls.HtmlTableRow
Imports System.Web.UI.HtmlControls.HtmlGenericControl
Imports System.Net.Mail
Imports BQAccounting2017

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

    ''' <summary>
    ''' Drives the whole NSF save: it normalizes the charge amounts, snapshots the earlier payment's
    ''' invoice lines, checks the closing date, then runs the NSF entry, journal and invoice steps
    ''' in that order, showing a success message only if it reaches the end.
    ''' </summary>
    Private Sub fp_SaveBouncedChecks()
        Dim lds_NSFClientInvoices As DataTable
        Dim lds_PreviousPayments As DataTable
        Dim lds_Invoices As DataTable
        Dim ls_BankCharge As String
        Dim ls_ClientCharge As String
        Dim ls_SQLString As String
        Dim ls_PreviousPayAmt As Double
        Dim lds_ExistingPayAmtApll As DataTable
        Dim lrow_ExistingPayAmtApll() As DataRow
        Dim li_Row As Integer

        Try
            ' The converted text is written back into the boxes, so the later CDec checks on both
            ' charges parse the converted value, not the raw input.
            txtBankCharge.Text = gf_ConvertUSNumToGlobalDecimal(txtBankCharge.Text)
            txtClientCharge.Text = gf_ConvertUSNumToGlobalDecimal(txtClientCharge.Text)
            ls_BankCharge = txtBankCharge.Text
            ls_ClientCharge = txtClientCharge.Text

            'When Payment is made from Edit Payment form and the payment is deliberately deleted instead we want to void the payment
            If String.IsNullOrEmpty(Session("PrevPayID")) = False Then
                ' The sentinel string is skipped; for any other ID, the session's PreviousPayments
                ' table is narrowed to the rows of that one payment.
                If (Session("PrevPayID") <> "{}UnSavedPaymentAttachments{}") Then
                    lds_ExistingPayAmtApll = Nothing
                    ' If no row matches, lds_ExistingPayAmtApll stays Nothing and Nothing is
                    ' stored in the session, so lds_PreviousPayments below is also left Nothing.
                    lrow_ExistingPayAmtApll = CType(Session("PreviousPayments"), DataTable).Select("PayID='" & Session("PrevPayID") & "'")
                    If lrow_ExistingPayAmtApll.Length > 0 Then
                        lds_ExistingPayAmtApll = lrow_ExistingPayAmtApll.CopyToDataTable
                    End If
                    Session("PreviousPayments") = lds_ExistingPayAmtApll 'to avoid duplicate process to 'Process paid entries'
                End If
            End If
            ls_PreviousPayAmt = 0
            lds_PreviousPayments = Nothing
            If (Session("PreviousPayments") Is Nothing) = False Then
                lds_PreviousPayments = CType(Session("PreviousPayments"), DataTable)
            End If
            ' Loads the invoice lines of the earlier payment. Under the Jet provider the ID is
            ' written as a guid literal; other providers get a quoted string. Single quotes are
            ' doubled in both forms.
            ls_SQLString = "SELECT ProjectID,TransactionInvNum,ARAccountID,CurrentMultiplier,InvoiceDate,CurrencyDataFormat,isLateFeeInvoice,TransactionPayAmtApplied,TransactionInvBillAmt,RetainageAmount FROM TransactionTable WHERE PayID = " & If(UCase(Session.Item("gs_DataProvider")) = "JET", " {guid {" & Replace(CStr(Session("PrevPayID")), "'", "''") & "}}", "'" & Replace(CStr(Session("PrevPayID")), "'", "''") & "'") & ";"
            lds_NSFClientInvoices = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLString, True) 'need to compare w/ current invoices for remaining balance to void
            If (lds_NSFClientInvoices Is Nothing) = False AndAlso lds_NSFClientInvoices.Rows.Count > 0 Then
                ' ReDim uses fi_TotRows as the upper bound, so each array has one more slot than
                ' there are rows. With 3 rows the arrays hold 4 elements and only indexes 0 to 2
                ' are filled. If the query returns no rows, fi_TotRows and the arrays keep
                ' whatever they held before.
                fi_TotRows = lds_NSFClientInvoices.Rows.Count
                ReDim fs_ProjectID(fi_TotRows)
                ReDim fs_InvNum(fi_TotRows)
                ReDim fs_ARAccountID(fi_TotRows)
                ReDim fs_CurMult(fi_TotRows)
                ReDim fs_Date(fi_TotRows)
                ReDim fs_CurFormat(fi_TotRows)
                ReDim fs_IsLateFeeInvoice(fi_TotRows)
                ReDim fs_Paid(fi_TotRows)
                ReDim fs_BillAmt(fi_TotRows)
                ReDim fs_RetainageAmount(fi_TotRows)
                ReDim fs_AmtApplied(fi_TotRows)
                For li_Row = 0 To lds_NSFClientInvoices.Rows.Count - 1
                    fs_ProjectID(li_Row) = Convert.ToString(lds_NSFClientInvoices.Rows(li_Row)("ProjectID"))
                    fs_InvNum(li_Row) = Convert.ToString(lds_NSFClientInvoices.Rows(li_Row)("TransactionInvNum"))
                    ' Appending "" turns a DBNull column into an empty string, which the checks
                    ' below then replace with a default.
                    fs_ARAccountID(li_Row) = lds_NSFClientInvoices.Rows(li_Row)("ARAccountID") & ""
                    fs_CurMult(li_Row) = lds_NSFClientInvoices.Rows(li_Row)("CurrentMultiplier") & ""
                    ' A missing multiplier defaults to "1", so the stored amounts are left
                    ' unscaled.
                    If fs_CurMult(li_Row) = "" Then
                        fs_CurMult(li_Row) = "1"
                    End If
                    fs_Date(li_Row) = Convert.ToString(lds_NSFClientInvoices.Rows(li_Row)("InvoiceDate"))
                    fs_CurFormat(li_Row) = lds_NSFClientInvoices.Rows(li_Row)("CurrencyDataFormat") & ""
                    fs_IsLateFeeInvoice(li_Row) = lds_NSFClientInvoices.Rows(li_Row)("IsLateFeeInvoice") & ""
                    If fs_IsLateFeeInvoice(li_Row) = "" Then
                        fs_IsLateFeeInvoice(li_Row) = "0"
                    End If
                    ' Convert.ToString gives "" for DBNull. fp_SaveNSFEntry treats an empty paid
                    ' amount as zero and writes no transaction for that line.
                    fs_Paid(li_Row) = Convert.ToString(lds_NSFClientInvoices.Rows(li_Row)("TransactionPayAmtApplied"))
                    fs_BillAmt(li_Row) = lds_NSFClientInvoices.Rows(li_Row)("TransactionInvBillAmt") & ""
                    If fs_BillAmt(li_Row) = "" Then
                        fs_BillAmt(li_Row) = "0"
                    End If
                    fs_RetainageAmount(li_Row) = lds_NSFClientInvoices.Rows(li_Row)("RetainageAmount") & ""
                    If fs_RetainageAmount(li_Row) = "" Then
                        fs_RetainageAmount(li_Row) = "0"
                    End If
                Next li_Row
            End If
            ' fp_SaveNSFEntry uses PreviouspayID in its queries and stores it as LinkPaymentID on
            ' the new payment.
            PreviouspayID = Session("PrevPayID")
            ' A client ID kept in ViewState from an earlier postback takes priority over the text
            ' box.
            If (Me.ViewState("ClientIDForNSF") Is Nothing) = False Then
                ClientIDForNSF = ViewState("ClientIDForNSF")
            Else
                ClientIDForNSF = txtInv_ClientID.Text
            End If


            ' Sums the applied amounts of the earlier payment and skips null values. For example,
            ' lines of 150 and 50 give 200, which is stored in mskpayAmt as "200" and becomes a
            ' PayAmt of -200 in fp_SaveNSFEntry. This query wraps the ID in braces for non-Jet
            ' providers.
            lds_Invoices = gf_GetDataTable2(CType(Session.Item("cnGlobal"), OleDbConnection), "Select TransactionPayAmtApplied,TransactionInvNum FROM TransactionTable WHERE PayID = " & If(UCase(Session.Item("gs_DataProvider")) = "JET", " {guid {" & Replace(PreviouspayID, "'", "''") & "}}", " '{" & Replace(PreviouspayID, "'", "''") & "}'") & ";", True)
            For li_Row = 0 To lds_Invoices.Rows.Count - 1
                If Not lds_Invoices.Rows(li_Row).IsNull("TransactionPayAmtApplied") Then
                    ls_PreviousPayAmt = ls_PreviousPayAmt + lds_Invoices.Rows(li_Row)("TransactionPayAmtApplied")
                End If
            Next
            mskpayAmt = ls_PreviousPayAmt.ToString

            ' An empty closing date lets any date through. Otherwise the bank charge date must be
            ' strictly later, so a date equal to the closing date goes to the alert. A date that
            ' cannot be parsed throws and ends up in the Catch below.
            If Session.Item("gs_ClosingDate").ToString = "" OrElse CDate(txtBankChargeDate.Text) > CDate(Session.Item("gs_ClosingDate")) Then
                ' fp_SaveNSFEntry sets fb_SaveNFSEntry only after every row is written, so a False
                ' flag after the call means it failed and nothing further is attempted.
                If fb_SaveNFSEntry = False Then
                    fp_SaveNSFEntry()
                    If fb_SaveNFSEntry = False Then
                        Exit Sub
                    End If
                End If
                ' Journal entries need a bank account ID in ViewState and are skipped once
                ' fb_SaveEFTCheck is True.
                If ViewState("ls_BankAccountID") <> "" AndAlso fb_SaveEFTCheck = False Then

                    ' With an AP license, in evaluation mode, or on the Enterprise flavor in mode
                    ' "" or "HOST", both the bank/AR entry and the bank-charge entry are written.
                    ' In any other case only the bank-charge entry can be written.
                    If HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or (Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Then
                        fp_WriteJournalEntry(ViewState("ls_BankAccountID"), False) 'Bank & AR Acc
                        ' The second argument True selects the bank-charges pairing. It is written
                        ' only for a positive charge and only once, guarded by fb_SaveBankCharges.
                        If txtBankCharge.Text <> "" AndAlso CDec(txtBankCharge.Text) > 0 Then
                            If (Me.ViewState("ls_BankAccountID") Is Nothing) = False AndAlso ViewState("ls_BankAccountID") <> "" AndAlso fb_SaveBankCharges = False Then
                                fp_WriteJournalEntry(ViewState("ls_BankAccountID"), True) 'Bank & Bank charges account
                            End If
                        End If
                    Else
                        If txtBankCharge.Text <> "" AndAlso CDec(txtBankCharge.Text) > 0 Then
                            If (Me.ViewState("ls_BankAccountID") Is Nothing) = False AndAlso ViewState("ls_BankAccountID") <> "" AndAlso fb_SaveBankCharges = False Then
                                fp_WriteJournalEntry(ViewState("ls_BankAccountID"), True) 'Bank & Bank charges account
                            End If
                        End If
                    End If
                End If

                ' A positive client charge creates one manual invoice. fb_SaveManualInvoice stops
                ' a second one when this runs again.
                If txtClientCharge.Text <> "" AndAlso CDec(txtClientCharge.Text) > 0 Then
                    If fb_SaveManualInvoice = False Then
                        fp_CreateManualInvoice()
                    End If
                End If

            Else
                Alert.Show("Payment date cannot be older than the closing date.", "alert", False, "MID", "Information")
                ' Leaving here also skips clearing hdnParamsBC and the success message.
                Exit Sub
            End If
            ' The hidden parameters are cleared only after a run that got past the closing-date
            ' check.
            hdnParamsBC.Value = ""
            Page.ClientScript.RegisterClientScriptBlock(GetType(Payment), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('NSF Entry Saved Successfully.','MID') ; </script>")
        Catch ex As Exception
            ' fp_SaveNSFEntry logs its own exceptions; the later steps and the success message
            ' run only when it completed.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Writes the NSF payment and its reversing transaction rows for the lines loaded by
    ''' fp_SaveBouncedChecks, using mskpayAmt, PreviouspayID and ClientIDForNSF set there. It
    ''' reports success only by setting fb_SaveNFSEntry True at its end; any exception is logged and
    ''' the flag stays False.
    ''' </summary>
    Private Sub fp_SaveNSFEntry()
        Dim lcmd_Insert As OleDbCommand
        Dim lcn_Connection As OleDbConnection
        Dim ls_SQLString As String
        Dim ls_SQLClientInvoice As String
        Dim ls_ClientInvRef As String
        Dim tmpselect_statement As String
        Dim INGuidID As Guid
        Dim li_Row As Short
        Dim li_BillRow As Integer
        Dim lds_PaymentToInsert As DataSet
        Dim li_Amount As Double
        Dim lds_ExistingPayments As DataSet
        Dim lds_TransactionToInsert As DataSet
        Dim lds_PaymentTransactionToInsert As DataSet
        Dim lds_Client As DataSet
        Dim lda_InsertPayment As OleDbDataAdapter
        Dim lda_InsertTransaction As OleDbDataAdapter
        Dim lda_TransacationInsert As OleDbDataAdapter
        Dim lcb_Update As OleDbCommandBuilder
        Dim lcmd_ClientDeposts As OleDbCommand
        Dim li_ChargesAccountAmount As Short
        Dim li_ClientDeposits As Short
        Dim ldr_NewRow As DataRow
        Dim PayIDGUID As Guid
        Dim TransactionIDGUID As Guid
        Dim ls_Reference As String
        Dim ls_NextControlNum As String
        Dim ls_PaymentMethod As String
        Dim li_NSFFeeRow As Short
        Dim ldbc_NSFFees As Double
        Dim ldbc_PrevAmtApplied As Double
        Dim ldbc_NewAmtApplied As Double
        Dim ldt_InvoicesInCurrentNSF As DataTable
        Dim ldr_InvoicesInCurrentNSF() As DataRow
        Dim lguid_ParentPayID As Guid
        Dim ldt_ProjectIDs As DataTable
        Try
            TransactionIDGUID = System.Guid.NewGuid
            ' INGuidID becomes the new payment's PayID and is also kept in ViewState("PayIDGUID").
            INGuidID = System.Guid.NewGuid
            ls_ClientInvRef = ""
            ' With the method fixed at "11", the PayAmt test below takes the negating branch and
            ' li_ClientDeposits is set to 0.
            ls_PaymentMethod = "11"
            li_NSFFeeRow = 0
            
            lds_PaymentToInsert = New DataSet
            lds_ExistingPayments = New DataSet
            lds_TransactionToInsert = New DataSet
            lds_Client = New DataSet

            ldt_InvoicesInCurrentNSF = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT TransactionPayAmtApplied,TransactionInvNum FROM TransactionTable WHERE PayID = " & If(UCase(Session.Item("gs_DataProvider")) = "JET", " {guid {" & Replace(PreviouspayID, "'", "''") & "}}", " '{" & Replace(PreviouspayID, "'", "''") & "}'") & ";", True)

            fp_GetAddress(ClientIDForNSF, False, "Client")

            ' The condition 1 = 2 returns no rows but gives the Payment schema, so the command
            ' builder can generate the INSERT used when the new row is saved.
            ls_SQLString = "SELECT Payment.* FROM Payment Where 1 = 2;"
            lda_InsertPayment = New OleDbDataAdapter(ls_SQLString, CType(Session("cnGlobal"), OleDbConnection))
            lcb_Update = New OleDbCommandBuilder(lda_InsertPayment)
            lda_InsertPayment.Fill(lds_PaymentToInsert, "rsPayment")
            ldr_NewRow = lds_PaymentToInsert.Tables("rsPayment").NewRow

            ldr_NewRow("PayID") = INGuidID
            ViewState("PayIDGUID") = INGuidID
            ' The text is parsed with CDate under the current culture, the same way the
            ' closing-date check parsed it.
            ldr_NewRow("PayDate") = CDate(txtBankChargeDate.Text)
            If ls_PaymentMethod <> "6" And ls_PaymentMethod <> "11" Then
                ldr_NewRow("PayAmt") = CDbl(mskpayAmt)
            Else
                ' An mskpayAmt of "200" is stored as a PayAmt of -200, reversing the earlier
                ' payment's total.
                ldr_NewRow("PayAmt") = (CDbl(mskpayAmt) * -1)
            End If
            ldr_NewRow("PayMethod") = ls_PaymentMethod
            If ls_PaymentMethod = "3" Then
                li_ClientDeposits = -1
            Else
                li_ClientDeposits = 0
            End If
            If txtReference.Text <> "" Then
                ldr_NewRow("PayRef") = txtReference.Text & ""
            End If
            If txtMemo.Text <> "" Then
                ldr_NewRow("PayMemo") = txtMemo.Text & ""
            End If
            ldr_NewRow("ClientID") = ClientIDForNSF
            ' PayLastModifiedOn gets a short-date string of local time, while LastUpdated gets the
            ' UTC time.
            ldr_NewRow("PayLastModifiedOn") = FormatDateTime(Now, DateFormat.ShortDate)
            ldr_NewRow("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            ldr_NewRow("PayRetainer") = li_NSFFeeRow
            ldr_NewRow("HasLinkedFiles") = DBNull.Value
            ' Links the new payment to the bounced one by storing the earlier PayID.
            ldr_NewRow("LinkPaymentID") = PreviouspayID
            lds_PaymentToInsert.Tables("rsPayment").Rows.Add(ldr_NewRow)
            ' Update sends the INSERT now, so the payment row exists before any transaction row
            ' that refers to its PayID.
            lda_InsertPayment.Update(lds_PaymentToInsert, "rsPayment")

            PayIDGUID = ldr_NewRow("PayID")

            'Inserting data into Transaction table.

            ls_SQLString = "SELECT * FROM TransactionTable "
            ' Fills the adapter with the TransactionTable schema so new rows can be built and
            ' inserted through the command builder.
            ls_SQLString = ls_SQLString & "WHERE ProjectID = '' AND TransactionInvNum = '0';"

            lda_TransacationInsert = New OleDbDataAdapter(ls_SQLString, CType(Session("cnGlobal"), OleDbConnection))
            lcb_Update = New OleDbCommandBuilder(lda_TransacationInsert)

            lda_TransacationInsert.Fill(lds_TransactionToInsert, "Transaction")
            lcb_Update = New OleDbCommandBuilder(lda_InsertTransaction)
            lcmd_Insert = New OleDbCommand

            ' li_NSFFeeRow is set to 0 above, so the Case 0 branch runs and Case -1 does nothing.
            Select Case li_NSFFeeRow
                Case -1
                Case 0
                    gp_cnGlobal(True)
                    With lcmd_Insert
                        .CommandType = CommandType.Text
                        .Connection = CType(Session("cnGlobal"), OleDbConnection)
                        ' The session's command timeout applies only when one is set; otherwise
                        ' the command keeps its default.
                        If HttpContext.Current.Session("BQCommandTimeOut") IsNot Nothing Then
                            .CommandTimeout = CType(HttpContext.Current.Session("BQCommandTimeOut"), Integer)
                        End If
                    End With
                    tmpselect_statement = ""
                    ' Walks the rows filled by fp_SaveBouncedChecks; fi_TotRows excludes the extra
                    ' array slot added by ReDim.
                    For li_Row = 0 To fi_TotRows - 1 'Client

                        ' Each paid amount is negated to reverse it: a line paid 150 gets a
                        ' TransactionPayAmtApplied of -150. An empty value gives 0, and the check
                        ' below skips that line.
                        If fs_Paid(li_Row) = "" Then
                            li_Amount = 0
                        Else
                            li_Amount = CDbl(fs_Paid(li_Row)) * -1
                        End If

                        If li_Amount <> 0 Then

                            ldr_NewRow = lds_TransactionToInsert.Tables("Transaction").NewRow
                            ldr_NewRow("TransactionID") = System.Guid.NewGuid
                            TransactionIDGUID = ldr_NewRow("TransactionID")
                            ' TransactionDate uses the user's local date, while PaymentDate below
                            ' uses the bank charge date from the form.
                            ldr_NewRow("TransactionDate") = Session("UserLocaleTodayDate")
                            ldr_NewRow("ProjectID") = fs_ProjectID(li_Row)
                            ldr_NewRow("RootProjectID") = gf_GetGrandParentOfProject(fs_ProjectID(li_Row))
                            ldr_NewRow("TransactionInvSendBillFlag") = "B"
                            ldr_NewRow("TransactionInvNum") = fs_InvNum(li_Row)
                            ' An empty account ID or invoice date is stored as DBNull instead of
                            ' an empty string.
                            ldr_NewRow("ARAccountID") = If(fs_ARAccountID(li_Row) <> "", fs_ARAccountID(li_Row), DBNull.Value)
                            ldr_NewRow("CurrentMultiplier") = fs_CurMult(li_Row)
                            ldr_NewRow("CurrencyDataFormat") = fs_CurFormat(li_Row)
                            ldr_NewRow("PayID") = PayIDGUID
                            ldr_NewRow("TransactionPayAmtApplied") = li_Amount
                            ldr_NewRow("TransactionJointInv") = 0
                            ldr_NewRow("TransactionManInv") = 0
                            ldr_NewRow("ClientID") = ClientIDForNSF
                            ldr_NewRow("InvoiceDate") = If(fs_Date(li_Row) <> "", fs_Date(li_Row), DBNull.Value)
                            ldr_NewRow("IsLateFeeInvoice") = fs_IsLateFeeInvoice(li_Row)
                            ldr_NewRow("EmployeeID") = Session("gs_UserID")
                            ldr_NewRow("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            ldr_NewRow("RetainagePayAmt") = If(fs_RetainageAmount(li_Row) <> "", fs_RetainageAmount(li_Row), DBNull.Value)
                            Try
                                ' Copies the highest reference numbers already stored for this
                                ' invoice. Any error here is ignored and leaves both columns
                                ' unset.
                                ldr_NewRow("ReferenceNum") = gf_ExecuteQueryScalar("SELECT MAX(ReferenceNum) FROM TransactionTable WHERE TransactionInvNum = '" & Replace(fs_InvNum(li_Row), "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                                ldr_NewRow("RFNumber") = gf_ExecuteQueryScalar("SELECT MAX(RFNumber) FROM TransactionTable WHERE TransactionInvNum = '" & Replace(fs_InvNum(li_Row), "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            Catch ex As Exception
                            End Try

                            ldr_NewRow("PaymentDate") = CDate(txtBankChargeDate.Text)
                            ldr_NewRow("PaymentMethod") = ls_PaymentMethod
                            Dim ldr_SelDR As DataRowCollection
                            ldr_SelDR = gf_GetDataRows("SELECT ProjectPONum,TermID,CurrencyID,ClassID,ProjectConAmt,IncomeAccountID,ARAccountID FROM Project WHERE ProjectID='" & Replace(fs_ProjectID(li_Row), "'", "''") & "';")
                            If (ldr_SelDR Is Nothing) = False Then
                                ' Index 5 is IncomeAccountID in the select list. A null project
                                ' value is replaced by the session default when one exists. With
                                ' no project rows returned, the default is used directly.
                                If ldr_SelDR(0)(5) Is DBNull.Value AndAlso Not String.IsNullOrEmpty(Session("cDefaultIncomeAccount")) Then
                                    ldr_NewRow("IncomeAccountID") = HttpContext.Current.Session("cDefaultIncomeAccount")
                                Else
                                    ldr_NewRow("IncomeAccountID") = ldr_SelDR(0)(5)
                                End If
                            Else
                                ldr_NewRow("IncomeAccountID") = Session("cDefaultIncomeAccount")
                            End If

                            lds_TransactionToInsert.Tables("Transaction").Rows.Add(ldr_NewRow)

                            ' Each loop pass adds one row and calls Update. Update accepts the
                            ' changes it saves, so each call inserts only the row just added.
                            lda_TransacationInsert.Update(lds_TransactionToInsert, "Transaction")


                            ' Posts the new transaction to AR by its TransactionID, which needs
                            ' the row saved by the Update above.
                            Call gp_InsertPaymentsIntoAR(ldr_NewRow("TransactionID").ToString, False, False, Nothing, True)


                            'Updating date in TransactionTable, which will be inserted as a Transaction record into the database.
                            ls_SQLString = "UPDATE TransactionTable SET TransactionInvSendBillFlag = 'B' WHERE "
                            ' Flags the invoice's unpaid lines (those with no PayID) with 'B'.
                            ' gf_CleanString is applied to the invoice number here in place of
                            ' quote doubling.
                            ls_SQLString = ls_SQLString & "(TransactionInvNum = '" & gf_CleanString(fs_InvNum(li_Row)) & "' AND "
                            ls_SQLString = ls_SQLString & "PayID IS Null);"

                            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQLString)

                            ' Finds the vendor bills linked through TimeExpense to this project's
                            ' unpaid lines on the invoice, excluding bills whose IsSystem is -1.
                            ' Their IDs are appended to tmpselect_statement as "{id} ".
                            ls_SQLString = " Select VendorBill.VendorBillID From VendorBill INNER JOIN ("
                            ls_SQLString = ls_SQLString & "SELECT TimeExpense.VendorBillID "
                            ls_SQLString = ls_SQLString & "FROM TransactionTable INNER JOIN TimeExpense ON TransactionTable.TransactionID = TimeExpense.TransactionID "
                            ls_SQLString = ls_SQLString & "WHERE (((TransactionTable.ProjectID)='" & Replace(fs_ProjectID(li_Row), "'", "''") & "') AND "
                            ls_SQLString = ls_SQLString & "((TransactionTable.TransactionInvNum)='" & gf_CleanString(fs_InvNum(li_Row)) & "') "
                            ls_SQLString = ls_SQLString & "AND ((TransactionTable.PayID) Is Null)) "
                            ls_SQLString = ls_SQLString & "GROUP BY TimeExpense.VendorBillID "
                            ls_SQLString = ls_SQLString & "HAVING (((TimeExpense.VendorBillID) Is Not Null)) "
                            ls_SQLString = ls_SQLString & " ) Q ON VendorBill.VendorBillID = Q.VendorBillID Where IsSystem <> -1"
                            Dim lds_VendorBills As DataTable

                            lds_VendorBills = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLString, True)
                            If lds_VendorBills Is Nothing = False AndAlso lds_VendorBills.Rows.Count > 0 Then
                                For li_BillRow = 0 To lds_VendorBills.Rows.Count - 1
                                    tmpselect_statement = tmpselect_statement & "{" & lds_VendorBills.Rows(li_BillRow)("VendorBillID").ToString & "} "
                                Next
                            End If
                            lds_VendorBills = Nothing
                        End If
                    Next 'Client
            End Select

            ' The flag is set only after every line is written; fp_SaveBouncedChecks checks it to
            ' decide whether to continue.
            ViewState("PayIDGUID") = INGuidID
            fb_SaveNFSEntry = True
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller learns of the failure only
            ' through fb_SaveNFSEntry staying False.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
End Class
End Namespace
