' Saves one edited row of the accounts-payable grid as an A/P transaction, together with its
' detail lines, inside one database transaction on the connection held in Session. fp_ApEntry
' first calls ff_IsValidTransaction, which checks the row and also sets lo_TransactionType; the
' save logic later branches on that value. It then writes the header, clears and rewrites the
' detail rows from the Session table dt_VenvorBillDetails, and stamps their date.
' ff_GetVendorUpdateSQLQuery and ff_UpdateTransactionDate build SQL text whose GUID and date
' literals depend on Session("gs_DataProvider"). Every result is False unless the commit is
' reached.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Guid
Partial Public Class APRegister
    Inherits BasePage

    ''' <summary>
    ''' Returns True only after the commit; every early exit returns False, including Exit Function,
    ''' which returns the Boolean default. isNewAPEntry chooses between an insert with a fresh GUID
    ''' and an update keyed by the row's ID cell.
    ''' </summary>
    Private Function fp_ApEntry(ByRef pGridRow As DataGridItem, Optional ByVal isNewAPEntry As Boolean = True) As Boolean
        Dim ld_Date As Date
        Dim ls_Memo As String
        Dim lTrnsType As ApTrasactionEntryType
        Dim ls_AccountID As String
        Dim ls_AccountAPID As String
        Dim ls_ApTransactionId As String
        Dim ls_Paid As String
        Dim ls_Billed As String
        Dim ls_BillNumber As String
        Dim ls_VendorBillID As String
        Dim ls_Vendor As String
        Dim ld_IssueDateTime As Date

        ' A row with a vendor bill ID that gf_IsReimbursableVB accepts is not saved here, and no
        ' message is shown.
        ls_VendorBillID = gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAP, "VendorBillID")).Text)
        If ls_VendorBillID <> "" AndAlso gf_IsReimbursableVB(ls_VendorBillID) Then
            Return False
        End If

        ' This must run before the Date.Parse below, because it confirms that txtDate parses. It
        ' also sets lo_TransactionType, which later branches depend on.
        If (Not ff_IsValidTransaction(pGridRow)) Then
            Return False
        End If

        ld_Date = Date.Parse(CType(pGridRow.FindControl("txtDate"), TextBox).Text)

        If Not ld_Date.ToString() = "" Then
            ' A date on or before the closing date stored in Session stops the save with an alert.
            ' For example, with a closing date of 31 Dec, an entry dated 31 Dec is rejected. No
            ' closing date in Session means no limit.
            If (Not Session("gs_ClosingDate").ToString() = "") Then
                If ld_Date <= Session("gs_ClosingDate") Then
                    Alert.Show("Transaction with date prior to the closing date cannot be Saved.", "alert", False, "MID", "Information")
                    Exit Function
                End If
            End If
        End If

        ls_BillNumber = CType(pGridRow.FindControl("txtBillNumber"), TextBox).Text
        ls_Vendor = CType(pGridRow.FindControl("txtVendorID"), TextBox).Text

        ls_AccountID = CType(pGridRow.FindControl("hdnAccountID"), HiddenField).Value

        lTrnsType = ApTrasactionEntryType.NIL

        ' A blank paid box becomes "0" only so that the sign check below can convert it. The
        ' entry-type test that follows reads the text box again rather than this value.
        ls_Paid = CType(pGridRow.FindControl("txtPaid"), TextBox).Text.Trim()

        If String.IsNullOrEmpty(ls_Paid) Then
            ls_Paid = "0"
        End If

        If CDec(ls_Paid) < 0 Then
            Alert.Show("Please Enter Positive Amount.", "alert", False, "MID", "Information")
            Return False
        End If
        ls_Billed = String.Empty
        ' A non-blank paid box gives DEBIT with the paid amount. If it is blank and the billed
        ' label has text, the result is CREDIT with the label's amount. The "0" default above
        ' therefore never decides the type.
        If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtPaid"), TextBox).Text.Trim()) Then
            lTrnsType = ApTrasactionEntryType.DEBIT
            ls_Billed = ls_Paid
        ElseIf Not String.IsNullOrEmpty(CType(pGridRow.FindControl("lblBilled"), Label).Text) Then
            lTrnsType = ApTrasactionEntryType.CREDIT
            ls_Billed = CType(pGridRow.FindControl("lblBilled"), Label).Text
        Else
            lTrnsType = ApTrasactionEntryType.NIL
        End If

        ' For a new bill credit with no detail table loaded yet, these calls prepare the detail
        ' grid and its entry row before the single-row sync below.
        If isNewAPEntry AndAlso lo_TransactionType = mdlAP.TransactionType.BillCredit AndAlso dt_VenvorBillDetails Is Nothing Then
            fp_FillGridWithBillCreditDetail("", True)
            AddNewItemRow(True, False)
        End If

        ' When the row is not "-SPLIT-" and there is exactly one detail row, that row takes the
        ' grid row's account and amount. For example, account 5000 with paid "125.50" gives
        ' Rows(0) AccountID 5000 and Amount 125.5. Split rows and multi-row details keep their own
        ' values.
        If ls_AccountID.ToString().ToUpper() <> "-SPLIT-" AndAlso dt_VenvorBillDetails IsNot Nothing Then
            If dt_VenvorBillDetails.Rows.Count = 1 Then
                dt_VenvorBillDetails.Rows(0)("AccountID") = ls_AccountID
                dt_VenvorBillDetails.Rows(0)("Amount") = CDbl(ls_Billed)
            End If
        End If

        ls_AccountAPID = CStr(Session("APAccountID"))
        ' Without an A/P account in Session nothing is written, and the function returns False
        ' without any message.
        If String.IsNullOrEmpty(ls_AccountAPID) Then Exit Function

        ls_ApTransactionId = ""
        If isNewAPEntry Then
            ls_ApTransactionId = System.Guid.NewGuid.ToString
        Else
            ' The ID cell must parse as a GUID, otherwise the update is abandoned. Re-emitting it
            ' through Guid.ToString gives the hyphenated form used in the SQL literals below.
            ls_ApTransactionId = gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text)
            Dim lg_ApTransactionId As Guid
            If Not Guid.TryParse(ls_ApTransactionId, lg_ApTransactionId) Then
                Return False
            End If
            ls_ApTransactionId = lg_ApTransactionId.ToString()
            ' For an existing transaction whose details are not in memory yet, they are loaded
            ' from its ID before the rewrite.
            If dt_VenvorBillDetails Is Nothing Then
                fp_FillGridWithAPTransaction(ls_ApTransactionId, False)

            End If
        End If

        ls_Memo = gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAP, "BillMemo")).Text)

        ' The connection is shared through Session, so it is opened here only when closed and is
        ' never closed by this method.
        If CType(Session("cnGlobal"), OleDbConnection).State = ConnectionState.Closed Then
            CType(Session("cnGlobal"), OleDbConnection).Open()
        End If


        ' Any Return inside this Using ends the block without Commit, so the header and detail
        ' writes made so far are not committed.
        Using ldb_Transaction = CType(Session("cnGlobal"), OleDbConnection).BeginTransaction(IsolationLevel.ReadCommitted)

            Try
                ' The header is always built as a BillCredit, whatever lo_TransactionType holds.
                ' The date is passed already wrapped in single quotes, and the amount is
                ' normalised by gf_ConvertNumToUSDecimal.
                Dim lo_Transaction As New APTransaction(ls_ApTransactionId, TransactionType.BillCredit, ls_BillNumber, ls_Vendor, CStr(0), "",
                                                "'" & MakeUSDATE(ld_Date, False) & "'", ls_Memo, gf_ConvertNumToUSDecimal(ls_Billed), ls_AccountAPID, BillingFrequency.None)

                If isNewAPEntry Then
                    ' A result of -1 from gf_ExecuteQuery is treated as failure, and the method
                    ' returns False with no alert.
                    If gf_ExecuteQuery(lo_Transaction.InsertAPTransactionQuery(), CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction) = -1 Then
                        Return False
                    End If
                Else
                    If gf_ExecuteQuery(lo_Transaction.UpdateAPTransactionQuery(), CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction) = -1 Then
                        Return False
                    End If
                    ' On update, this points detail lines that touch the A/P account at the
                    ' current vendor. Its result is not checked.
                    Dim ls_VendorSQLQUERY As String = ff_GetVendorUpdateSQLQuery(ls_ApTransactionId, ls_Vendor, ls_AccountAPID)
                    gf_ExecuteQuery(ls_VendorSQLQUERY, CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction)
                End If

                ld_IssueDateTime = DateTime.UtcNow

                ' The detail table is re-read from Session, so the rows written below are the ones
                ' held in Session. The single-row edit above only carries over if the field and
                ' Session refer to the same table.
                dt_VenvorBillDetails = Session("dt_VenvorBillDetails")

                If Not dt_VenvorBillDetails Is Nothing Then
                    If dt_VenvorBillDetails.Rows.Count > 0 Then
                        ' The whole detail rewrite, including the delete, is skipped when the
                        ' first row is marked deleted. In that case the existing detail rows stay
                        ' as they are.
                        If dt_VenvorBillDetails.Rows(0).RowState <> DataRowState.Deleted Then
                            If UCase(Session("gs_DataProvider")) = "JET" Then
                                ' Existing detail rows are deleted first, and all of them are then
                                ' reinserted, so repeated saves do not duplicate lines. JET needs
                                ' the {guid {...}} literal, while other providers get the GUID as
                                ' a quoted braced string.
                                gf_ExecuteQuery("delete from APTransactionDetails where ApTransactionID= {guid {" & ls_ApTransactionId & "}}", CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction)
                            Else
                                gf_ExecuteQuery("delete from APTransactionDetails where ApTransactionID= '{" & ls_ApTransactionId & "}'", CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction)
                            End If

                            ' The CreatedOn of the first Bill-type detail row, when present and
                            ' parseable, becomes the issue time of the A/P line. Otherwise the
                            ' UtcNow value set above is kept.
                            Dim dtr_BillDetails() As DataRow = dt_VenvorBillDetails.Select("TransactionType= " & TransactionType.Bill)

                            If Not dtr_BillDetails Is Nothing AndAlso dtr_BillDetails.Length > 0 Then
                                If Not dtr_BillDetails(0)("CreatedOn") Is DBNull.Value Then
                                    DateTime.TryParse(dtr_BillDetails(0)("CreatedOn").ToString(), ld_IssueDateTime)
                                End If
                            End If

                            ' This first insert is the A/P-account line. NIL and DEBIT pass
                            ' identical arguments, with the A/P account in the ninth position and
                            ' the amount in the thirteenth. The remaining case, CREDIT, moves the
                            ' account to the tenth position and the amount to the fourteenth.
                            If lTrnsType = ApTrasactionEntryType.NIL Then
                                'this is simple data entry row
                                fp_InsertIntoApTransactionDetail(System.Guid.NewGuid.ToString,
                                                                 ls_ApTransactionId,
                                                                 ld_Date,
                                                                 TransactionType.Bill,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 0,
                                                                 ls_AccountAPID,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 Nothing,
                                                                 CDec(ls_Billed),
                                                                 Nothing,
                                                                 Now,
                                                                 CStr(Session("gs_UserID")),
                                                                 ls_Vendor,
                                                                 ld_IssueDateTime,
                                                                 CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction
                                                                 )


                            ElseIf lTrnsType = ApTrasactionEntryType.DEBIT Then
                                'for account payable debit
                                fp_InsertIntoApTransactionDetail(System.Guid.NewGuid.ToString,
                                                                 ls_ApTransactionId,
                                                                 ld_Date,
                                                                 TransactionType.Bill,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 0,
                                                                 ls_AccountAPID,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 Nothing,
                                                                 CDec(ls_Billed),
                                                                 Nothing,
                                                                 Now,
                                                                 CStr(Session("gs_UserID")),
                                                                 ls_Vendor,
                                                                 ld_IssueDateTime,
                                                                 CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction
                                                                 )

                            Else

                                ' CREDIT entries put the A/P account and amount in the opposite
                                ' positions from the DEBIT line above.
                                fp_InsertIntoApTransactionDetail(System.Guid.NewGuid.ToString,
                                                                 ls_ApTransactionId,
                                                                 ld_Date,
                                                                 TransactionType.Bill,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 String.Empty,
                                                                 0,
                                                                 String.Empty,
                                                                 ls_AccountAPID,
                                                                 String.Empty,
                                                                 Nothing,
                                                                 Nothing,
                                                                 CDec(ls_Billed),
                                                                 Now,
                                                                 CStr(Session("gs_UserID")),
                                                                 ls_Vendor,
                                                                 ld_IssueDateTime,
                                                                 CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction
                                                                )

                            End If

                            ' One line is written per remaining detail row. Rows deleted in the
                            ' grid, journal parent entries and rows with a null Amount produce no
                            ' line. Every line uses lo_TransactionType and an empty vendor.
                            For Each drBillDetail As DataRow In dt_VenvorBillDetails.Rows
                                If drBillDetail.RowState = DataRowState.Deleted Then
                                    'removed in the grid
                                ElseIf Not drBillDetail("TransactionType") Is DBNull.Value AndAlso drBillDetail("TransactionType") = TransactionType.JRNL_PARENT_ENTRY Then
                                    'no need to add parent amount
                                ElseIf drBillDetail("Amount") Is DBNull.Value Then
                                Else
                                    ' Each row gets its own issue time: its CreatedOn when that
                                    ' parses, otherwise the current UTC time. This also resets any
                                    ' MinValue left by a failed TryParse.
                                    If drBillDetail("CreatedOn") Is DBNull.Value OrElse Not DateTime.TryParse(drBillDetail("CreatedOn").ToString(), ld_IssueDateTime) Then
                                        ld_IssueDateTime = DateTime.UtcNow
                                    End If

                                    ' Only a CREDIT entry in a general journal puts the detail
                                    ' account and amount in the ninth and thirteenth positions,
                                    ' opposite to its A/P line. For example, a 100 credit with
                                    ' detail rows of 40 and 60 writes the 100 to the A/P account
                                    ' in the fourteenth slot, and the 40 and 60 to their accounts
                                    ' in the thirteenth.
                                    If lTrnsType = ApTrasactionEntryType.CREDIT AndAlso lo_TransactionType = mdlAP.TransactionType.GENJRNL Then

                                        'we are adding credit in myAccount so we need to debit the ap in genral journal in AP    
                                        'this we have to revers otherwise Ap and expenses will not close, as expenses is credit when debit on 


                                        fp_InsertIntoApTransactionDetail(System.Guid.NewGuid.ToString,
                                                                         ls_ApTransactionId,
                                                                         ld_Date,
                                                                         lo_TransactionType,
                                                                         String.Empty,
                                                                         String.Empty,
                                                                         drBillDetail("payeeID").ToString(),
                                                                         0,
                                                                         drBillDetail("AccountID").ToString(),
                                                                         String.Empty,
                                                                         gf_CleanString(drBillDetail("TransactionMemo").ToString()),
                                                                         Nothing,
                                                                         CDec(drBillDetail("Amount").ToString()),
                                                                         Nothing,
                                                                         Now,
                                                                         CStr(Session("gs_UserID")),
                                                                         String.Empty,
                                                                         ld_IssueDateTime,
                                                                         CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction
                                                                        )
                                    ElseIf lTrnsType = ApTrasactionEntryType.DEBIT AndAlso lo_TransactionType = mdlAP.TransactionType.GENJRNL Then
                                        ' This branch passes the same arguments as the final Else.
                                        ' DataRow column lookup ignores case, so "payeeid" and
                                        ' "PayeeID" read the same column.
                                        fp_InsertIntoApTransactionDetail(System.Guid.NewGuid.ToString,
                                                                            ls_ApTransactionId,
                                                                            ld_Date,
                                                                            lo_TransactionType,
                                                                            String.Empty,
                                                                            String.Empty,
                                                                            drBillDetail("payeeid").ToString(),
                                                                            0,
                                                                            String.Empty,
                                                                            drBillDetail("AccountID").ToString(),
                                                                            gf_CleanString(drBillDetail("TransactionMemo").ToString()),
                                                                            Nothing,
                                                                            Nothing,
                                                                            CDec(drBillDetail("Amount").ToString()),
                                                                            Now,
                                                                            CStr(Session("gs_UserID")),
                                                                           String.Empty,
                                                                           ld_IssueDateTime,
                                                                           CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction
                                                                           )
                                    Else
                                        fp_InsertIntoApTransactionDetail(System.Guid.NewGuid.ToString,
                                                                            ls_ApTransactionId,
                                                                            ld_Date,
                                                                            lo_TransactionType,
                                                                            String.Empty,
                                                                            String.Empty,
                                                                            drBillDetail("PayeeID").ToString(),
                                                                            0,
                                                                            String.Empty,
                                                                            drBillDetail("AccountID").ToString(),
                                                                            gf_CleanString(drBillDetail("TransactionMemo").ToString()),
                                                                            Nothing,
                                                                            Nothing,
                                                                            CDec(drBillDetail("Amount").ToString()),
                                                                            Now,
                                                                            CStr(Session("gs_UserID")),
                                                                            String.Empty,
                                                                            ld_IssueDateTime,
                                                                            CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction
                                                                           )
                                    End If
                                End If

                            Next

                        End If
                    End If
                End If

                ' This runs after the inserts, so every detail row of the transaction, old or new,
                ' ends up with the entered date. Its result is not checked.
                gf_ExecuteQuery(ff_UpdateTransactionDate(ls_ApTransactionId, ld_Date), CType(Session("cnGlobal"), OleDbConnection), ldb_Transaction)


                ldb_Transaction.Commit()


                ' The script block shows the success message on the client after the postback.
                Page.ClientScript.RegisterClientScriptBlock(GetType(APRegister), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Transaction Saved successfully!'); </script>")

                If isNewAPEntry Then
                    ' The event log records the reference number as either a new entry or a
                    ' modification.
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Enter Credits  A/P Reg", "New", "Ref No.  : " + ls_BillNumber)
                Else
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Enter Credits  A/P Reg", "Modify", "Ref No.  : " + ls_BillNumber)
                End If

            Catch ex As Exception
                ' A failed rollback is swallowed so that the original exception is the one
                ' rethrown to the caller.
                Try
                    ldb_Transaction.Rollback()
                Catch exRoleBack As Exception

                End Try
                Throw ex

            End Try
        End Using

        ' The balance is only recalculated after a successful commit.
        fp_CalculateBalance()

        Return True

    End Function

    ''' <summary>
    ''' Checks the row in order: date, vendor, type, account, then amount. At the first failure it
    ''' shows an alert, focuses the offending control and returns False. As a side effect it sets
    ''' lo_TransactionType from the row's Type cell. Any exception, such as unparseable type text,
    ''' is logged and gives False without an alert.
    ''' </summary>
    Private Function ff_IsValidTransaction(ByRef pGridRow As DataGridItem) As Boolean

        Try
            Dim ld_Date As Date
            Dim ls_Amount As String

            ' The date must be non-blank and must parse under the current culture, which is what
            ' makes the later Date.Parse in fp_ApEntry succeed.
            If String.IsNullOrEmpty(CType(pGridRow.FindControl("txtDate"), TextBox).Text.Trim()) OrElse Not Date.TryParse(CType(pGridRow.FindControl("txtDate"), TextBox).Text, ld_Date) Then
                Alert.Show("Invalid Date, please enter a valid date.", "alert", False, "MID", "Information")
                CType(pGridRow.FindControl("txtDate"), TextBox).Focus()
                Return False
            End If

            If String.IsNullOrEmpty(CType(pGridRow.FindControl("txtVendorID"), TextBox).Text.Trim()) Then
                Alert.Show("Transaction to Account payable must include a vendor.", "alert", False, "MID", "Information")
                CType(pGridRow.FindControl("txtVendorID"), TextBox).Focus()
                Return False
            End If
            ' An empty grid cell renders as "&nbsp;", which counts as a bill credit.
            If pGridRow.Cells(gp_GetCellIndex(gridAP, "Type")).Text = "&nbsp;" Then
                lo_TransactionType = TransactionType.BillCredit
            Else
                ' The Type cell text is parsed as a member of mdlAP.TransactionType, by name or by
                ' numeric text, and stored as Short. Text that matches no member throws, and the
                ' Catch below turns that into False.
                lo_TransactionType = CType([Enum].Parse(GetType(mdlAP.TransactionType), pGridRow.Cells(gp_GetCellIndex(gridAP, "Type")).Text), Short)

            End If
            ' An empty account is allowed only for Bill rows. The "&nbsp;" default makes a blank
            ' type a BillCredit, so a blank type requires an account.
            If String.IsNullOrEmpty(CType(pGridRow.FindControl("txtAccountID"), TextBox).Text.Trim()) Then

                If lo_TransactionType <> mdlAP.TransactionType.Bill Then
                    Alert.Show("You must assign an account for this transaction", "alert", False, "MID", "Information")
                    CType(pGridRow.FindControl("txtAccountID"), TextBox).Focus()
                    Return False
                End If

            End If

            ls_Amount = String.Empty

            ' This mirrors the amount choice in fp_ApEntry: the paid box first, then the billed
            ' label. Whitespace in the label counts as no amount here.
            If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtPaid"), TextBox).Text.Trim()) Then

                ls_Amount = CType(pGridRow.FindControl("txtPaid"), TextBox).Text
            ElseIf Not String.IsNullOrEmpty(CType(pGridRow.FindControl("lblBilled"), Label).Text) Then

                ls_Amount = CType(pGridRow.FindControl("lblBilled"), Label).Text
            End If

            If String.IsNullOrEmpty(ls_Amount.ToString().Trim()) Then

                Alert.Show("You must assign an Amount for this transaction", "alert", False, "MID", "Information")
                CType(pGridRow.FindControl("txtPaid"), TextBox).Focus()
                Return False
            End If

            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The query is called with the vendor as AccountLineID and the A/P account as AccountID. It
    ''' touches only detail rows whose debit or credit account is that account. Single quotes in
    ''' both values are doubled, so AB'C becomes AB''C inside the literal.
    ''' </summary>
    Private Function ff_GetVendorUpdateSQLQuery(ApTransactionID As String, AccountLineID As String, AccountID As String) As String
        Dim SQLQuery As String = " Update APTransactionDetails set AccountlineID='" + Replace(AccountLineID, "'", "''") + "' , AccountlineIDType=" & 0 & " where APTransactionID="

        ' The GUID literal mirrors the delete in fp_ApEntry: {guid {...}} for JET, and '{...}' for
        ' any other provider.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            SQLQuery = SQLQuery + " {" + "guid {" + ApTransactionID + "}}"
        Else
            SQLQuery = SQLQuery + " '{" + ApTransactionID + "}'"
        End If

        ' Either account column may hold the A/P account, depending on whether the line was
        ' written as a debit or a credit.
        SQLQuery = SQLQuery + " and (DebitAccountID ='" + Replace(AccountID, "'", "''") + "' or CreditAccountID='" + Replace(AccountID, "'", "''") + "')"


        Return SQLQuery
    End Function

    ''' <summary>
    ''' Builds the statement that sets TransactionDate on every detail row of the transaction.
    ''' </summary>
    Private Function ff_UpdateTransactionDate(ByVal ApTransactionID As String, ByVal transactionDate As Date) As String
        Dim lsSql As String = " Update APTransactionDetails set TransactionDate = {0}  where APTransactionID= {1} "
        Dim ldt_TransDate As String

        ' Only the provider value "SQL" gets a quoted date and a '{...}' GUID. Every other value,
        ' including JET, gets #-delimited dates and {guid {...}}. This differs from the delete in
        ' fp_ApEntry, which tests for "JET" instead.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ldt_TransDate = "'" & MakeUSDATE(CDate(transactionDate.ToString), False) & "'"
            ApTransactionID = " '{" + ApTransactionID + "}'"
        Else
            ldt_TransDate = "#" & MakeUSDATE(CDate(transactionDate.ToString), False) & "#"
            ApTransactionID = " {" + "guid {" + ApTransactionID + "}}"
        End If

        ' Slot {0} takes the delimited date and slot {1} the formatted GUID.
        lsSql = String.Format(lsSql, ldt_TransDate, ApTransactionID)

        Return lsSql
    End Function


End Class
