' Posts a bounced-payment journal entry for the Payment page and sorts its grid of previous
' payments. fp_WriteJournalEntry builds one header row and two balancing detail rows in
' schema-only DataSets, then saves them in a single database transaction on the session
' connection. The sort handler flips a per-user direction kept in settings, rebinds the grid
' through fp_BindGrid, and writes the direction and column back. fp_toggle is shared page state:
' the handler sets it before fp_BindGrid reads it to choose ASC or DESC.
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.DateTime


Imports WELLEZA.Win.mdlLocks
Imports WELLEZA.Win.mdlGeneralUtilities
Imports WELLEZA.Win.mdlGProc
Imports WELLEZA.Win.mdlUtilities

Namespace BQWS_Payments


Partial Public Class Payment
    Inherits BasePage

    ''' <summary>
    ''' Writes a three-row general journal entry for a bounced payment. With fbBankCharges True the
    ''' amount comes from txtBankCharge and the debit goes to an expense account; otherwise the
    ''' amount comes from mskpayAmt and the debit goes to the session's undeposited funds account.
    ''' Either way BankaccountID is credited by the same amount, so a 25.00 charge gives a 25.00
    ''' header, a 25.00 credit and a 25.00 debit.
    ''' </summary>
    Private Sub fp_WriteJournalEntry(ByVal BankaccountID As String, ByVal fbBankCharges As Boolean)
        ' Any failure, including date or amount text that will not convert, reaches the outer
        ' Catch, which logs it and returns without rethrowing, so the caller gets no signal that
        ' nothing was saved.
        Try
            '---------------------------------------------------------------------------------------------------------------------------
            'variables
            '---------------------------------------------------------------------------------------------------------------------------
            Dim drw As DataRow
            Dim dsCurrentAPTransaction As New DataSet
            Dim dsCurrentAPTransDetail As New DataSet
            Dim dadCurrentAPTransaction As OleDbDataAdapter
            Dim dadCurrentAPTransDetail As OleDbDataAdapter
            Dim cmdCurrentAPTransaction As OleDbCommandBuilder
            Dim cmdCurrentAPTransDetail As OleDbCommandBuilder
            Dim ListOfRows As DataRowCollection
            Dim maxRef As String
            Dim sSQLCmd As String
            Dim maxRefScalar As Decimal

            '---------------------------------------------------------------------------------------------------------------------------
            'section GREY_Transaction: Bank Charges
            '---------------------------------------------------------------------------------------------------------------------------

            sSQLCmd = "SELECT * FROM APTransactionTable  WHERE 1=2; "
            ' The WHERE 1=2 filter matches no rows, so Fill brings only the table schema; the
            ' command builder derives INSERT and UPDATE commands from it, and every row sent later
            ' is a new insert.
            dadCurrentAPTransaction = New OleDbDataAdapter(sSQLCmd, CType(Session("cnGlobal"), OleDbConnection))
            cmdCurrentAPTransaction = New OleDbCommandBuilder(dadCurrentAPTransaction)
            cmdCurrentAPTransaction.ConflictOption = ConflictOption.OverwriteChanges
            dadCurrentAPTransaction.InsertCommand = cmdCurrentAPTransaction.GetInsertCommand()
            dadCurrentAPTransaction.UpdateCommand = cmdCurrentAPTransaction.GetUpdateCommand()
            If (Not dsCurrentAPTransaction.Tables("TransactionTable") Is Nothing) Then dsCurrentAPTransaction.Tables("TransactionTable").Rows.Clear()
            ' Filling under a fixed table name lets later code reach the header table by name, and
            ' also as Tables(0), since it is the only table in this DataSet.
            dadCurrentAPTransaction.Fill(dsCurrentAPTransaction, "TransactionTable")

            'get the APTransDetail table  
            sSQLCmd = "SELECT * FROM APTransactionDetails WHERE 1=2;  "
            dadCurrentAPTransDetail = New OleDbDataAdapter(sSQLCmd, CType(Session("cnGlobal"), OleDbConnection))
            cmdCurrentAPTransDetail = New OleDbCommandBuilder(dadCurrentAPTransDetail)
            cmdCurrentAPTransaction.ConflictOption = ConflictOption.OverwriteChanges
            dadCurrentAPTransDetail.InsertCommand = cmdCurrentAPTransDetail.GetInsertCommand()
            dadCurrentAPTransDetail.UpdateCommand = cmdCurrentAPTransDetail.GetUpdateCommand()
            If (Not dsCurrentAPTransDetail.Tables("TransactionDetails") Is Nothing) Then dsCurrentAPTransDetail.Tables("TransactionDetails").Rows.Clear()

            dadCurrentAPTransDetail.Fill(dsCurrentAPTransDetail, "TransactionDetails")

            ' Reads the highest Ref among transaction types 5, 45 and 46 so the new entry's Ref
            ' follows on from them.
            maxRef = gf_ExecuteQueryScalar("SELECT MAX(Ref)  FROM APTransactionTable WHERE (TransactionType=" & 5 & " OR TransactionType = " & 45 & " OR TransactionType = " & 46 & ")  ;", CType(Session("cnGlobal"), OleDbConnection))

            'Once we have determined the MaxRef for this table increment it by 1 to avoid duplicates 
            'also make ref start from the tbRef. bug id 24080
            Try
                ' A numeric maximum such as "1041" becomes "1042"; a missing or non-numeric
                ' maximum such as "A12" fails TryParse, and ClientIDForNSF is used as the Ref
                ' instead. The Catch applies the same fallback if the conversion still throws.
                If maxRef <> "" AndAlso Decimal.TryParse(maxRef, maxRefScalar) Then
                    maxRef = Convert.ToString(CDec(maxRef) + 1)
                Else
                    maxRef = ClientIDForNSF
                End If
            Catch ex As Exception
                'Bug 16632, since maxRef can be an alphanumeric string we cannot always convert it to decimal. Hence try-catch added.
                'If any exception occurred, maxRef = ClientIDForNSF
                maxRef = ClientIDForNSF
            End Try

            '--------------------------------------------------------------------------------------------------------------------------
            'insert new row.
            '---------------------------------------------------------------------------------------------------------------------------


            drw = dsCurrentAPTransaction.Tables("TransactionTable").NewRow()
            drw.BeginEdit()
            ' Each call creates a fresh GUID key, so repeated calls add separate entries rather
            ' than updating one.
            drw("APTransactionID") = Guid.NewGuid
            drw("TransactionType") = TransactionType.GENJRNL
            drw("Ref") = maxRef
            drw("PayeeID") = ClientIDForNSF
            drw("PayeeType") = PayeeType.CLIENT
            ' txtBankChargeDate supplies the date for the header and both detail rows.
            drw("TransactionDate") = CType(txtBankChargeDate.Text, Date)
            drw("CreatedOn") = DateTime.UtcNow
            drw("TransactionMemo") = "Bounce Check Ref " + maxRef
            drw("LastUpdated") = DateTime.UtcNow
            drw("LastUpdatedBy") = Session("gs_UserID")
            ' Links the journal entry to the payment whose GUID was kept in ViewState.
            drw("LinkedRecordID") = ViewState("PayIDGUID")
            If (fbBankCharges) Then
                drw("TransactionAmount") = CType(txtBankCharge.Text.Trim(), Double)
            Else
                drw("TransactionAmount") = CType(mskpayAmt, Double)
            End If
            drw("ParentAccountID") = BankaccountID
            drw("IsVoid") = 0
            drw.EndEdit()
            dsCurrentAPTransaction.Tables("TransactionTable").Rows.Add(drw)

            'insert the first child row into transDetails  
            drw = dsCurrentAPTransDetail.Tables("TransactionDetails").NewRow()
            drw.BeginEdit()
            drw("APTransDetailID") = Guid.NewGuid
            ' Rows(0) is the header added just above, because the table started empty; both detail
            ' rows take its APTransactionID as their parent key.
            drw("APTransactionID") = dsCurrentAPTransaction.Tables(0).Rows(0)("APTransactionID")
            drw("TransactionDate") = CType(txtBankChargeDate.Text, Date)
            drw("TransactionType") = TransactionType.JRNL_PARENT_ENTRY
            drw("Ref") = maxRef
            drw("PayeeType") = PayeeType.CLIENT
            drw("PayeeID") = ClientIDForNSF
            ' This first detail row credits the bank account for the full amount.
            drw("CreditAccountID") = BankaccountID
            drw("TransactionMemo") = "Bounce Check Ref " + maxRef

            If (fbBankCharges) Then
                drw("CreditAmount") = CType(txtBankCharge.Text.Trim(), Double)
            Else
                drw("CreditAmount") = CType(mskpayAmt, Double)
            End If


            drw("LastUpdated") = DateTime.UtcNow
            drw("LastUpdatedBy") = Session("gs_UserID")
            drw("CreatedOn") = DateTime.UtcNow
            drw("ThisAccountID") = BankaccountID
            drw("HasTE") = 0
            drw.EndEdit()
            dsCurrentAPTransDetail.Tables("TransactionDetails").Rows.Add(drw)

            'insert the second child row into transDetails  
            drw = dsCurrentAPTransDetail.Tables("TransactionDetails").NewRow()
            drw.BeginEdit()
            drw("APTransDetailID") = Guid.NewGuid
            drw("APTransactionID") = dsCurrentAPTransaction.Tables(0).Rows(0)("APTransactionID")
            drw("TransactionDate") = CType(txtBankChargeDate.Text, Date)
            drw("TransactionType") = TransactionType.GENJRNL
            drw("Ref") = maxRef
            drw("PayeeType") = PayeeType.CLIENT
            drw("PayeeID") = ClientIDForNSF
            ' Looks up account '6115' in AccountList; the result is used only when no expense
            ' account is picked in the dropdown.
            ListOfRows = gf_GetDataRows("SELECT AccountID FROM AccountList al WHERE al.AccountID = '6115';")
            If (fbBankCharges) Then
                ' Expense account precedence: the dropdown value first. Otherwise the 6115 lookup
                ' value is used. The session default expense account is used instead when the
                ' lookup returns no rows, or when its value is DBNull and that default is
                ' non-empty.
                If (ddExpenseAccount.SelectedValue = "") Then
                    If (Not ListOfRows Is Nothing AndAlso ListOfRows.Count > 0) Then
                        If (ListOfRows(0).Item(0) Is DBNull.Value AndAlso Not String.IsNullOrEmpty(CType(Session("cDefaultExpenseAccount"), String))) Then
                            drw("DebitAccountID") = Session("cDefaultExpenseAccount")
                            drw("ThisAccountID") = Session("cDefaultExpenseAccount")
                        Else
                            drw("DebitAccountID") = ListOfRows(0).Item(0)
                            drw("ThisAccountID") = ListOfRows(0).Item(0)
                        End If
                    Else
                        drw("DebitAccountID") = Session("cDefaultExpenseAccount")
                        drw("ThisAccountID") = Session("cDefaultExpenseAccount")
                    End If
                Else
                    drw("DebitAccountID") = ddExpenseAccount.SelectedValue
                    drw("ThisAccountID") = ddExpenseAccount.SelectedValue
                End If

                drw("DebitAmount") = CType(txtBankCharge.Text.Trim(), Double)
            Else
                ' For a non-charge entry the debit goes to the undeposited funds account held in
                ' session, and no class is set.
                drw("DebitAccountID") = Session("ccUnDepositedFundAccount")
                drw("ThisAccountID") = Session("ccUnDepositedFundAccount")
                drw("DebitAmount") = CType(mskpayAmt, Double)
            End If
            drw("TransactionMemo") = "Bounce Check Ref " + maxRef
            drw("LastUpdated") = DateTime.UtcNow
            drw("LastUpdatedBy") = Session("gs_UserID")
            drw("CreatedOn") = DateTime.UtcNow
            drw("HasTE") = 0

            ' A class is recorded only on the expense debit of a bank charge entry, and only when
            ' one is selected.
            If ("" <> ddClass.SelectedValue) Then
                If (fbBankCharges) Then
                    drw("ClassID") = ddClass.SelectedValue
                End If
            End If

            drw.EndEdit()
            dsCurrentAPTransDetail.Tables("TransactionDetails").Rows.Add(drw)

            Dim cnJournal As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
            ' Remembers whether the shared session connection was closed, so Finally closes it
            ' only in that case and leaves an already open connection as it was.
            Dim bOpenedHere As Boolean = (cnJournal.State <> ConnectionState.Open)
            If bOpenedHere Then cnJournal.Open()
            Dim trnJournal As OleDbTransaction = cnJournal.BeginTransaction()
            Try
                ' Both insert commands are enlisted so the header and its detail rows commit or
                ' roll back together.
                dadCurrentAPTransaction.InsertCommand.Transaction = trnJournal
                dadCurrentAPTransDetail.InsertCommand.Transaction = trnJournal
                ' The header is saved before the detail rows that carry its APTransactionID.
                dadCurrentAPTransaction.Update(dsCurrentAPTransaction, "TransactionTable")
                dadCurrentAPTransDetail.Update(dsCurrentAPTransDetail, "TransactionDetails")
                trnJournal.Commit()
            Catch
                ' On any save error the whole entry is rolled back and the error rethrown to the
                ' outer Catch, which logs it.
                trnJournal.Rollback()
                Throw
            Finally
                If bOpenedHere Then cnJournal.Close()
            End Try
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Sorting runs only when the previous payments table is cached in session; the panel below is
    ''' made visible either way.
    ''' </summary>
    Private Sub gridPreviousPayments_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridPreviousPayments.SortCommand
        If Not Session("PreviousPayments") Is Nothing Then
            ' Every sort click flips the user's saved direction, even when the column changes. With
            ' none saved, the first click turns False into True, which sorts ascending.
            Dim ls_SortOrder As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "Payments_SortOrder", "", True, UCase(Session("gs_UserID")), False)
            If ls_SortOrder <> "" Then fp_toggle = CBool(ls_SortOrder)
            fp_toggle = Not fp_toggle


            ' Rebinds the cached table with the flipped direction; fp_BindGrid reads fp_toggle,
            ' where True gives ASC.
            fp_BindGrid(CType(Session("PreviousPayments"), DataTable), gridPreviousPayments, e.SortExpression.ToString())
            Dim lErrMsg As String
            ' The upper-cased user ID is the key under which both settings are saved per user.
            lErrMsg = UCase(Session("gs_UserID"))

            'Write the User settings
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "Payments_SortOrder", CStr(fp_toggle), True, lErrMsg, False)
            ' Stores the clicked column next to the direction under the same user key.
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "Payments_SortField", e.SortExpression.ToString, True, lErrMsg, False)
        End If
        divPreviousPayment.Style.Item("visibility") = "visible"
        divPreviousPayment.Style.Item("display") = "inline"
    End Sub

    ''' <summary>
    ''' Sorts the table's DefaultView, so the order stays on the DataTable's shared view, and an
    ''' empty pSortExpression leaves any earlier sort in place. For example "Amount" with fp_toggle
    ''' False becomes "Amount DESC".
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As DataGrid, Optional ByVal pSortExpression As String = "")
        Try
            Dim dv As DataView = Nothing
            dv = pDt.DefaultView
            If pSortExpression <> "" Then
                If fp_toggle = True Then
                    dv.Sort = pSortExpression + " ASC"
                Else
                    dv.Sort = pSortExpression + " DESC"
                End If
            End If
            pGrid.DataSource = Nothing
            pGrid.DataSource = dv
            pGrid.DataBind()
        Catch ex As Exception
            ' Errors, such as a sort expression that names no column, are logged rather than
            ' rethrown.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

End Class

End Namespace
