' Reads configuration values, formats dates as month/day/year text for SQL literals, syncs a
' vendor bill's detail rows with an edited table, and posts credit-card payments of expense logs
' as AP transactions. InsertCreditCardsIntoAP drives the main flow: it turns the GUID list into
' one ELID filter, removes any earlier pay-with-card transaction for those logs, then writes for
' each qualifying log a header row, two balancing detail rows and a link back on the log. GUIDs
' pass through ToGuidText and dates through MakeUSDATE before going into SQL text, quoted for the
' "SQL" provider and wrapped in # or {guid {...}} otherwise. Statements run one by one on
' _cnGlobalBQAccounting or through gf_ExecuteQuery, with no shared transaction.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text


Namespace BQAccounting2017.BQAccounting
    Partial Public Class BQAccounting
        Implements IDisposable
#Region "Pay Credit Card"
#End Region
        ''' <summary>
        ''' Looks up ParamValue in BQSTable under a composed name: AppName "Main" with KeyName
        ''' "Theme" queries "Main_Theme", while an empty AppName or the key BQDBPASSWORD queries the
        ''' bare KeyName. The result is trimmed before it is returned.
        ''' </summary>
        Public Function gf_GetSettings(ByRef AppName As String, ByRef KeyName As String, Optional ByVal pType As String = "String", Optional ByVal pDefault As String = "") As String
            ' Any failure, such as a closed connection or a missing table, moves on to the next
            ' statement, so callers get pDefault or "" rather than an exception.
            On Error Resume Next
            Dim sSQL As String
            Dim sParamName As String
            Dim cmd As OleDb.OleDbCommand
            If KeyName = "BQDBPASSWORD" Or AppName = "" Then
                sParamName = KeyName & ""
            Else
                sParamName = AppName & "_" & KeyName
            End If
            ' OleDb binds "?" placeholders by position, so the "@ParamName" label below is never
            ' matched by name and only the order of Add calls counts.
            sSQL = "SELECT ParamValue FROM BQSTable WHERE ParamName = ?;"
            cmd = New OleDb.OleDbCommand(sSQL, _cnGlobalBQAccounting)
            cmd.Parameters.AddWithValue("@ParamName", sParamName)
            ' sSQL is reused for the result, so the query text has to be cleared here or it could
            ' be returned as the value.
            sSQL = ""
            ' A missing row or a NULL value becomes "" through the & "", and a failed read keeps "".
            sSQL = cmd.ExecuteScalar & ""
            ' A stored empty value can't be told apart from a missing row, so both fall back to
            ' pDefault. When pDefault is also empty, "" is returned.
            If sSQL = "" And Not pDefault = "" Then
                sSQL = pDefault
            End If
            cmd.Dispose()
            Return sSQL.Trim
        End Function
        ''' <summary>
        ''' Builds M/D/YYYY text without zero padding, so month 7 and day 3 give "7/3/" then the
        ''' four-digit year. With IsLongDate the time of day is appended as hh:mm:ss.
        ''' </summary>
        Public Function MakeUSDATE(ByVal inDate As DateTime, Optional ByVal IsLongDate As Boolean = False) As String
            On Error Resume Next
            Dim sDate As String
            Dim lDate As String

            ' Both strings start the same. lDate keeps the bare date so the long form can be
            ' rebuilt from it after sDate is overwritten.
            sDate = inDate.Month & "/" & inDate.Day & "/" & inDate.Year
            lDate = inDate.Month & "/" & inDate.Day & "/" & inDate.Year
            ' If building the text raised an error under Resume Next, a fixed literal is used in
            ' its place for both forms.
            If Err.Number <> 0 Then
                sDate = "01/01/100"
                lDate = "01/01/100"
            End If
            If IsLongDate = True Then
                Dim tmpTS As TimeSpan = inDate.TimeOfDay
                ' TimeSpan.ToString adds ".fffffff" only when there are fractional seconds, so
                ' "14:05:09.1230000" is cut at the dot to "14:05:09". Whole seconds are used as
                ' printed.
                If tmpTS.ToString.Contains(".") Then
                    sDate = lDate & " " & inDate.TimeOfDay.ToString.Substring(0, inDate.TimeOfDay.ToString.IndexOf("."))
                Else
                    sDate = lDate & " " & inDate.TimeOfDay.ToString
                End If
                ' Rewrites the current culture's time separator to ":" when it differs, so the
                ' time text keeps colons.
                If Not DateTimeFormatInfo.CurrentInfo.TimeSeparator = ":" Then _
                    sDate = sDate.Replace(DateTimeFormatInfo.CurrentInfo.TimeSeparator, ":")
            End If
            Return sDate
        End Function
        ''' <summary>
        ''' Guid.Parse accepts braced, hyphenated or plain 32-digit text, and ToString returns the
        ''' lowercase hyphenated form. Bad or Nothing input throws before any SQL text is built from
        ''' it.
        ''' </summary>
        Private Shared Function ToGuidText(ByVal pID As String) As String
            Return Guid.Parse(pID).ToString()
        End Function
        ''' <summary>
        ''' Reconciles the stored details of one vendor bill with dtAccounts. Rows deleted in
        ''' dtAccounts are removed by their original ID, IDs not yet stored are inserted, and known
        ''' IDs are updated. All changes are then written by one adapter Update.
        ''' </summary>
        Public Sub InsertVendorAccountsIntoAPTD(ByVal dtAccounts As DataTable, ByVal pVBID As String)
            'Get to Accounts DT ready
            'Check all the accounts for this Vendor from the Vendor Details screen
            Dim sVBID As String = ToGuidText(pVBID)
            ' The bill ID literal follows the provider: quoted text for "SQL", and the ODBC-style
            ' {guid {...}} escape for any other.
            Dim oda_VBDetail As New OleDb.OleDbDataAdapter("SELECT *  FROM VendorBillDetails WHERE VendorBillID =" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & sVBID & "'", "{guid {" & sVBID & "}}"), _cnGlobalBQAccounting)
            Dim dt_VBDetail As New DataTable
            ' The builder derives the INSERT, UPDATE and DELETE commands from this single-table
            ' SELECT. It must exist before Update is called, and it needs a key column in the
            ' result to produce UPDATE and DELETE.
            Dim oCB_VBDetail As New OleDb.OleDbCommandBuilder(oda_VBDetail)
            oda_VBDetail.Fill(dt_VBDetail)
            Dim drR As DataRow()
            For Each dr_VBDetail As DataRow In dtAccounts.Rows
                ' A deleted row's values can be read only through DataRowVersion.Original, and
                ' column 0 is read as the detail ID. The matching row must be among the loaded
                ' details, because drR(0) is read without a length check.
                If dr_VBDetail.RowState = DataRowState.Deleted Then
                    drR = dt_VBDetail.Select("VendorBillDetailID='" & dr_VBDetail(0, DataRowVersion.Original).ToString & "'")
                    drR(0).Delete()
                Else 'check if record is not in the AP TD Table
                    ' Rows that are still present are matched on their ID as text. An ID that
                    ' isn't found means the detail was never stored, so it gets a new row.
                    drR = dt_VBDetail.Select("VendorBillDetailID='" & dr_VBDetail("VendorBillDetailID").ToString & "'")
                    If drR.Length = 0 Then
                        'Insert the record into the table
                        Dim drNew As DataRow = dt_VBDetail.NewRow
                        ' A row without an ID gets a new GUID only in the stored copy, and
                        ' dtAccounts itself keeps its DBNull.
                        If dr_VBDetail("VendorBillDetailID") Is DBNull.Value Then
                            drNew("VendorBillDetailID") = Guid.NewGuid
                        Else
                            drNew("VendorBillDetailID") = dr_VBDetail("VendorBillDetailID")
                        End If
                        ' VendorBillID takes pVBID as passed, not the normalised sVBID used in the
                        ' SELECT filter.
                        drNew("VendorBillID") = pVBID
                        drNew("TransactionMemo") = dr_VBDetail("TransactionMemo")
                        drNew("AccountID") = dr_VBDetail("AccountID")
                        drNew("Amount") = dr_VBDetail("Amount")
                        drNew("ClassID") = dr_VBDetail("ClassID")
                        drNew("LastUpdated") = dr_VBDetail("LastUpdated")
                        drNew("LastUpdatedBy") = dr_VBDetail("LastUpdatedBy")
                        drNew("CreatedBy") = dr_VBDetail("CreatedBy")
                        drNew("CreatedOn") = dr_VBDetail("CreatedOn")
                        drNew("LineNumber") = dr_VBDetail("LineNumber")
                        drNew("QBLinkID") = dr_VBDetail("QBLinkID")
                        drNew("MYOBLinkID") = dr_VBDetail("MYOBLinkID")
                        drNew("PTLinkID") = dr_VBDetail("PTLinkID")
                        dt_VBDetail.Rows.Add(drNew)
                    Else
                        'Update 
                        drR(0)("TransactionMemo") = dr_VBDetail("TransactionMemo")
                        ' Existing rows keep their CreatedBy, CreatedOn and VendorBillID, and only
                        ' the editable fields and the three link IDs are overwritten.
                        drR(0)("AccountID") = dr_VBDetail("AccountID")
                        drR(0)("Amount") = dr_VBDetail("Amount")
                        drR(0)("ClassID") = dr_VBDetail("ClassID")
                        drR(0)("LastUpdated") = dr_VBDetail("LastUpdated")
                        drR(0)("LastUpdatedBy") = dr_VBDetail("LastUpdatedBy")
                        drR(0)("LineNumber") = dr_VBDetail("LineNumber")
                        drR(0)("QBLinkID") = dr_VBDetail("QBLinkID")
                        drR(0)("MYOBLinkID") = dr_VBDetail("MYOBLinkID")
                        drR(0)("PTLinkID") = dr_VBDetail("PTLinkID")
                    End If
                End If
            Next
            ' Each row is sent according to its RowState: Added becomes INSERT, Modified becomes
            ' UPDATE and Deleted becomes DELETE. Stored details with no counterpart in dtAccounts
            ' are left as they are.
            oda_VBDetail.Update(dt_VBDetail)
        End Sub
        '  pELID: A list of ExpenseLogs that got paid from a Credit Card.
        '  CreditCardAccID: The Credit Card
        '  aDelete: There are times when we need to just remove the payment of an ExpenseLog which is usually a full payment. (No longer in use) 
        Public Sub InsertCreditCardsIntoAP(ByVal pELID As ArrayList, ByVal CreditCardAccID As String, Optional ByVal aDelete As Boolean = False)
            ' strMaxTransDate holds one current UTC timestamp that is shared by every row's
            ' CreatedOn and LastUpdated. strAPTransID first holds the earlier transaction found
            ' for these logs, and later the ID used for each row.
            Dim strMaxTransDate, strTransDate As String
            Dim strAPTransID As String
            'ApTransTable insert
            Dim str_ApTransTable_SQl As New StringBuilder
            Dim dt_ApTransTable As DataTable = Nothing
            Try
                'No need to process the accounts, if the list is empty
                If pELID Is Nothing Then Exit Sub
                ' Builds one OR filter over every log, for example "ELID='a' OR ELID='b'" on the
                ' SQL provider or the {guid {...}} form on the other. The same filter is reused by
                ' the lookup, the resets and the SELECT below.
                Dim strb As New StringBuilder
                ' Each entry must parse as a GUID. Otherwise ToGuidText throws, and the Catch
                ' below logs the error and rethrows it.
                For Each l_elid As String In pELID
                    Dim sELID As String = ToGuidText(l_elid)
                    If _gs_DataProvider.ToUpper = "SQL" Then
                        If strb.ToString = "" Then
                            strb.Append("ELID='" & sELID & "'")
                        Else
                            strb.Append(" OR ELID=" & "'" & sELID & "'")
                        End If
                    Else
                        If strb.ToString = "" Then
                            strb.Append("ELID={guid {" & sELID & "}}")
                        Else
                            strb.Append(" OR ELID=" & "{guid {" & sELID & "}}")
                        End If

                    End If
                Next

                ' Finds one pay-with-card transaction linked to any of the logs. TOP 1 means only
                ' a single earlier transaction is handled, and & "" turns no match into "".
                strAPTransID = gf_ExecuteQueryScalar("SELECT Top 1  ExpenseLog.APTransactionID FROM ExpenseLog INNER JOIN APTransactionTable  ON ExpenseLog.APTRansactionID=APTransactionTable.APTransactionID WHERE  TransactionType=" & enumTransactionType.PayReimburseWithCC & "    AND  " & strb.ToString & ";", _cnGlobalBQAccounting, False) & ""
                ' When more than one expense log points at that transaction, the method stops
                ' without changing anything, so a transaction shared by several logs is left in
                ' place.
                If Val(gf_ExecuteQueryScalar("SELECT Count(*) FROM ExpenseLog WHERE APTransactionID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & strAPTransID & "'", "{guid {" & strAPTransID & "}}"), _cnGlobalBQAccounting, False) & "") > 1 Then Exit Sub

                ' Detail rows are deleted before their header so that no detail is left pointing
                ' at a missing header.
                If strAPTransID <> "" Then
                    str_ApTransTable_SQl.Clear()
                    If _gs_DataProvider.ToUpper = "SQL" Then
                        str_ApTransTable_SQl.Append(" Delete from APTransactionDetails Where APTransactionID = '" & strAPTransID & "'")
                        gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                        str_ApTransTable_SQl.Clear()
                        str_ApTransTable_SQl.Append(" Delete from APTransactionTable Where APTransactionID = '" & strAPTransID & "'")
                        gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                        str_ApTransTable_SQl.Clear()
                    Else
                        str_ApTransTable_SQl.Append(" Delete from APTransactionDetails Where APTransactionID = {guid {" & strAPTransID & "}}")
                        gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                        str_ApTransTable_SQl.Clear()
                        str_ApTransTable_SQl.Append(" Delete from APTransactionTable Where APTransactionID = {guid {" & strAPTransID & "}}")
                        gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                        str_ApTransTable_SQl.Clear()
                    End If
                    ' With no card account, the logs are unlinked and marked unpaid and not
                    ' reimbursable, and the method then ends at the next check. Calling it this
                    ' way undoes a card payment.
                    If CreditCardAccID Is Nothing OrElse CreditCardAccID = "" Then
                        str_ApTransTable_SQl.Append("UPDATE ExpenseLog Set Reimbursable=0, ELPaid=0, DatePaid=Null,APTransactionID=NUll  WHERE " & strb.ToString)
                        gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                    End If
                End If
                If CreditCardAccID Is Nothing OrElse CreditCardAccID = "" Then Exit Sub
                str_ApTransTable_SQl.Clear()
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' Charge amount is cost times units to two places: 3.333 × 3 = 9.999 gives
                    ' 10.00. The SQL branch returns a decimal, while FORMAT returns text, and CDbl
                    ' below reads either one.
                    str_ApTransTable_SQl.Append("SELECT ExpenseLog.CreatedOn,ELID,ELDate,Employee.EmployeeID,ExpenseLog.ApprovalStatus,Reimbursable,ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4)),2) AS ELChgAmt,Employee.IsSub,ClassID,APTransactionID,ExpenseAccountID,ELMemo,ExpenseLog.VendorBillID,Employee.APAccountID,VB.IsSystem")
                Else
                    str_ApTransTable_SQl.Append("SELECT ExpenseLog.CreatedOn,ELID,ELDate,Employee.EmployeeID,ExpenseLog.ApprovalStatus,Reimbursable,FORMAT(ELCost*ELUnits,""0.00"") AS ELChgAmt,Employee.IsSub,ClassID,APTransactionID,ExpenseAccountID,ELMemo,ExpenseLog.VendorBillID,Employee.APAccountID,VB.IsSystem")
                End If


                ' The LEFT JOIN keeps logs that have no vendor bill, and their IsSystem comes back
                ' as DBNull.
                str_ApTransTable_SQl.Append(" FROM (ExpenseLog  INNER JOIN Employee ON Employee.EmployeeID=ExpenseLog.EmployeeID) LEFT JOIN VendorBill VB ON VB.VendorBillID=ExpenseLog.VendorBillID")
                str_ApTransTable_SQl.Append(" WHERE  " & strb.ToString & "")
                ' Also reloads any logs that still point at the transaction deleted above, so that
                ' they are posted again together with the requested ones.
                If strAPTransID <> "" Then
                    If _gs_DataProvider.ToUpper = "SQL" Then
                        str_ApTransTable_SQl.Append(" OR APTransactionID=  '" & strAPTransID.ToString & "'")
                    Else
                        str_ApTransTable_SQl.Append(" OR APTransactionID=  {guid {" & strAPTransID.ToString & "}}")
                    End If
                End If
                dt_ApTransTable = gf_GetDataTable(str_ApTransTable_SQl.ToString, _cnGlobalBQAccounting)
                str_ApTransTable_SQl.Clear()

                ' Exits with nothing written when no rows match.
                If dt_ApTransTable Is Nothing OrElse dt_ApTransTable.Rows.Count = 0 Then Exit Sub
                ' This value is replaced for each row before it is used.
                strAPTransID = Guid.NewGuid.ToString

                ' Current UTC time in long form, delimited with quotes or # depending on the
                ' provider. The same value is reused for every insert in the loop.
                If _gs_DataProvider.ToUpper = "SQL" Then
                    strMaxTransDate = "'" & MakeUSDATE(Date.UtcNow, True) & "'"
                Else
                    strMaxTransDate = "#" & MakeUSDATE(Date.UtcNow, True) & "#"
                End If

                For i As Integer = 0 To dt_ApTransTable.Rows.Count - 1
                    ' A log tied to a vendor bill is skipped when IsSystem is empty or "0". Only
                    ' system bills, such as those with "-1", go on to be posted.
                    If Not dt_ApTransTable.Rows(i)("VendorBillID") Is DBNull.Value Then
                        'We don't care about this record
                        If dt_ApTransTable.Rows(i)("IsSystem") & "" = "" Then
                            Continue For
                        ElseIf dt_ApTransTable.Rows(i)("IsSystem") & "" = "0" Then
                            Continue For
                        End If
                    End If
                    ' A log whose expense account is the card itself is skipped, so no entry
                    ' debits and credits the same account.
                    If CreditCardAccID = dt_ApTransTable.Rows(i)("ExpenseAccountID") & "" Then Continue For

                    'INSERTING REIMBURSABLE VB HERE BECAUSE OF PRIOR CODE
                    If Not dt_ApTransTable.Rows(i)("VendorBillID") Is DBNull.Value Then
                        ' A system bill created in the current month and year is turned into a
                        ' reimbursable entry. All listed logs are reset, InsertReimbursableVB runs
                        ' on the whole list, and this row's VendorBillID is cleared so it is
                        ' posted as pay-with-card below. System bills from earlier months keep
                        ' their bill ID and are posted as bill payments.
                        If dt_ApTransTable.Rows(i)("IsSystem") & "" = "-1" Then
                            If CDate(dt_ApTransTable.Rows(i)("CreatedOn")).Month = Today.Month Then
                                If CDate(dt_ApTransTable.Rows(i)("CreatedOn")).Year = Today.Year Then
                                    str_ApTransTable_SQl.Clear()
                                    str_ApTransTable_SQl.Append("UPDATE ExpenseLog SET ELPaid=0, Reimbursable=0, DatePaid=Null WHERE " & strb.ToString)
                                    gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                                    str_ApTransTable_SQl.Clear()
                                    InsertReimbursableVB(pELID, False, False)
                                    dt_ApTransTable.Rows(i)("VendorBillID") = DBNull.Value

                                End If
                            End If
                        End If
                    End If
                    'END INSERTING OF CODE

                    If _gs_DataProvider.ToUpper = "SQL" Then
                        ' The transaction date is the log's ELDate in short form, without a time
                        ' part.
                        strTransDate = "'" & MakeUSDATE(CDate(dt_ApTransTable.Rows(i)("ELDate"))) & "'"
                    Else
                        strTransDate = "#" & MakeUSDATE(CDate(dt_ApTransTable.Rows(i)("ELDate"))) & "#"
                    End If

                    ' A row already linked to a transaction reuses that ID, and every other row
                    ' gets a fresh GUID of its own.
                    If Not dt_ApTransTable.Rows(i)("APTransactionID") Is DBNull.Value Then strAPTransID = dt_ApTransTable.Rows(i)("APTransactionID").ToString Else strAPTransID = Guid.NewGuid.ToString
                    str_ApTransTable_SQl.Append("INSERT INTO APTransactionTable ")
                    str_ApTransTable_SQl.Append(" ([APTransactionID],[TransactionType],[PayeeID],[PayeeType],[TransactionDate],[CreatedOn],[TransactionMemo],[LastUpdated],[LastUpdatedBy],[TransactionAmount],[ParentAccountID]) ")
                    str_ApTransTable_SQl.Append(" VALUES ( ")
                    ' The header ID goes in as quoted text on both providers.
                    str_ApTransTable_SQl.Append(" '" & strAPTransID & "',")
                    ' The header type depends on whether the row still has a vendor bill: none
                    ' gives PayReimburseWithCC and a bill gives VendorBillPayment.
                    If dt_ApTransTable.Rows(i)("VendorBillID") Is DBNull.Value Then
                        str_ApTransTable_SQl.Append("" & enumTransactionType.PayReimburseWithCC & ",")
                    Else
                        str_ApTransTable_SQl.Append("" & enumAPTransactionType.VendorBillPayment & ",")
                    End If
                    'Name
                    str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("EmployeeID") & "',")
                    'IsSub
                    If dt_ApTransTable.Rows(i)("IsSub") = 0 Then
                        str_ApTransTable_SQl.Append("" & enumPayeeType.Employee & ",")
                    Else
                        str_ApTransTable_SQl.Append("" & enumPayeeType.SubContractor & ",")
                    End If

                    'Trans Date
                    str_ApTransTable_SQl.Append(strTransDate & ",")
                    'Created On
                    str_ApTransTable_SQl.Append(strMaxTransDate & ",")
                    'Trans Memo
                    str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ELMemo").ToString.Replace("'", "''") & "',")
                    'Last Updated
                    str_ApTransTable_SQl.Append(strMaxTransDate & ",")
                    'Last Updated By
                    str_ApTransTable_SQl.Append("'" & _gs_UserID & "',")
                    'Trans Amount
                    str_ApTransTable_SQl.Append("'" & gf_CleanNumber(CDbl(dt_ApTransTable.Rows(i)("ELChgAmt"))) & "',")
                    'Credit Card AccountID 
                    str_ApTransTable_SQl.Append("'" & CreditCardAccID.Replace("'", "''") & "'")
                    str_ApTransTable_SQl.Append(" ) ")
                    gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                    str_ApTransTable_SQl.Clear()
                    ' First detail row, the credit side: CreditAccountID, CreditAmount and
                    ' ThisAccountID are the card, while the debit account, debit amount, due date,
                    ' HasTE and VendorBillID are NULL. The values follow the column list in order.
                    str_ApTransTable_SQl.Append(" INSERT INTO [APTransactionDetails]")
                    str_ApTransTable_SQl.Append(" ([APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[PayeeType],[PayeeID],[isCleared],[DebitAccountID],[CreditAccountID],[TransactionMemo],[DueDate],[DebitAmount],[CreditAmount],[LastUpdated],[LastUpdatedBy],[CreatedOn],[ThisAccountID],[HasTE],[ClassID],[VendorBillID])")
                    str_ApTransTable_SQl.Append(" SELECT  ")
                    str_ApTransTable_SQl.Append("'" & Guid.NewGuid.ToString & "', ")
                    str_ApTransTable_SQl.Append("'" & strAPTransID & "', ")
                    str_ApTransTable_SQl.Append(strTransDate & ",")
                    ' This row's type is the expense register type, whereas the second detail row
                    ' repeats the header's transaction type.
                    str_ApTransTable_SQl.Append("" & enumAPRegisterType.EmployeeExpensesAccount & ", ")
                    'IsSub
                    If dt_ApTransTable.Rows(i)("IsSub") = 0 Then
                        str_ApTransTable_SQl.Append("" & enumPayeeType.Employee & ", ")
                    Else
                        str_ApTransTable_SQl.Append("" & enumPayeeType.SubContractor & ", ")
                    End If
                    str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("EmployeeID") & "', ")
                    ' isCleared is 0 and DebitAccountID is NULL.
                    str_ApTransTable_SQl.Append("0, ")
                    str_ApTransTable_SQl.Append("NULL, ")
                    str_ApTransTable_SQl.Append("'" & CreditCardAccID.Replace("'", "''") & "', ")
                    If System.Convert.ToString(dt_ApTransTable.Rows(i)("ELMemo")) = "" Then
                        str_ApTransTable_SQl.Append(" NULL, ")
                    Else
                        str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ELMemo").ToString.Replace("'", "''") & "', ")
                    End If

                    str_ApTransTable_SQl.Append("NULL, ")
                    str_ApTransTable_SQl.Append("NULL, ")
                    ' Same amount as the header, placed in CreditAmount, and the DebitAmount
                    ' before it is NULL.
                    str_ApTransTable_SQl.Append("'" & gf_CleanNumber(CDbl(dt_ApTransTable.Rows(i)("ELChgAmt"))) & "', ")
                    str_ApTransTable_SQl.Append(strMaxTransDate & ", ")
                    str_ApTransTable_SQl.Append("'" & _gs_UserID & "', ")
                    str_ApTransTable_SQl.Append(strMaxTransDate & ", ")
                    str_ApTransTable_SQl.Append("'" & CreditCardAccID.Replace("'", "''") & "', ")
                    str_ApTransTable_SQl.Append("NULL, ")

                    If System.Convert.ToString(dt_ApTransTable.Rows(i)("ClassID")) = "" Then
                        str_ApTransTable_SQl.Append(" NULL ")
                    Else
                        str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ClassID").ToString & "' ")
                    End If
                    ' The trailing NULL fills VendorBillID, so the card side never carries the
                    ' bill.
                    str_ApTransTable_SQl.Append(", NULL ")

                    gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                    str_ApTransTable_SQl.Clear()
                    ' Second detail row, the debit side, for the same amount as the credit row, so
                    ' the pair balances within the transaction.
                    str_ApTransTable_SQl.Append(" INSERT INTO [APTransactionDetails]")
                    str_ApTransTable_SQl.Append(" ([APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[PayeeType],[PayeeID],[isCleared],[DebitAccountID],[CreditAccountID],[TransactionMemo],[DueDate],[DebitAmount],[CreditAmount],[LastUpdated],[LastUpdatedBy],[CreatedOn],[ThisAccountID],[HasTE],[ClassID],[VendorBillID])")
                    str_ApTransTable_SQl.Append(" SELECT  ")
                    str_ApTransTable_SQl.Append("'" & Guid.NewGuid.ToString & "', ")
                    str_ApTransTable_SQl.Append("'" & strAPTransID & "', ")
                    str_ApTransTable_SQl.Append(strTransDate & ",")
                    If dt_ApTransTable.Rows(i)("VendorBillID") Is DBNull.Value Then
                        str_ApTransTable_SQl.Append("" & enumTransactionType.PayReimburseWithCC & ",")
                    Else
                        str_ApTransTable_SQl.Append("" & enumAPTransactionType.VendorBillPayment & ",")
                    End If
                    If dt_ApTransTable.Rows(i)("IsSub") = 0 Then
                        str_ApTransTable_SQl.Append("" & enumPayeeType.Employee & ", ")
                    Else
                        str_ApTransTable_SQl.Append("" & enumPayeeType.SubContractor & ", ")
                    End If
                    str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("EmployeeID") & "', ")
                    str_ApTransTable_SQl.Append("0, ")


                    ' The debit account is the log's expense account, or cDefaultExpenseAccount
                    ' when it is empty, for logs without a bill. Bill logs use the employee's AP
                    ' account, or cAPAccount when that is empty.
                    If dt_ApTransTable.Rows(i)("VendorBillID") Is DBNull.Value Then
                        If System.Convert.ToString(dt_ApTransTable.Rows(i)("ExpenseAccountID")) = "" Then
                            str_ApTransTable_SQl.Append("'" & cDefaultExpenseAccount & "', ")
                        Else
                            str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ExpenseAccountID") & "', ")
                        End If
                    Else
                        If System.Convert.ToString(dt_ApTransTable.Rows(i)("APAccountID")) = "" Then
                            str_ApTransTable_SQl.Append("'" & cAPAccount & "', ")
                        Else
                            str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("APAccountID") & "', ")
                        End If
                    End If

                    ' CreditAccountID is NULL on this side.
                    str_ApTransTable_SQl.Append(" NULL, ")
                    If System.Convert.ToString(dt_ApTransTable.Rows(i)("ELMemo")) = "" Then
                        str_ApTransTable_SQl.Append(" NULL, ")
                    Else
                        str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ELMemo").ToString.Replace("'", "''") & "', ")
                    End If

                    str_ApTransTable_SQl.Append("NULL, ")
                    ' The amount goes in DebitAmount, and the NULL after it fills CreditAmount.
                    str_ApTransTable_SQl.Append("'" & gf_CleanNumber(CDbl(dt_ApTransTable.Rows(i)("ELChgAmt"))) & "', ")
                    str_ApTransTable_SQl.Append(" NULL, ")
                    str_ApTransTable_SQl.Append(strMaxTransDate & ", ")
                    str_ApTransTable_SQl.Append("'" & _gs_UserID & "', ")
                    str_ApTransTable_SQl.Append(strMaxTransDate & ", ")
                    ' ThisAccountID repeats the debit account chosen above, so each detail row's
                    ' own account is its non-NULL side.
                    If dt_ApTransTable.Rows(i)("VendorBillID") Is DBNull.Value Then
                        If System.Convert.ToString(dt_ApTransTable.Rows(i)("ExpenseAccountID")) = "" Then
                            str_ApTransTable_SQl.Append("'" & cDefaultExpenseAccount & "', ")
                        Else
                            str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ExpenseAccountID") & "', ")
                        End If
                    Else
                        If System.Convert.ToString(dt_ApTransTable.Rows(i)("APAccountID")) = "" Then
                            str_ApTransTable_SQl.Append("'" & cAPAccount & "', ")
                        Else
                            str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("APAccountID") & "', ")
                        End If
                    End If
                    ' HasTE is -1 on this row only, while the card-side row writes NULL.
                    str_ApTransTable_SQl.Append("-1, ")
                    If System.Convert.ToString(dt_ApTransTable.Rows(i)("ClassID")) = "" Then
                        str_ApTransTable_SQl.Append(" NULL ")
                    Else
                        str_ApTransTable_SQl.Append("'" & dt_ApTransTable.Rows(i)("ClassID").ToString & "' ")
                    End If
                    ' VendorBillID is written only here, on the debit side, and only when the row
                    ' still has a bill after the conversion above.
                    If System.Convert.ToString(dt_ApTransTable.Rows(i)("VendorBillID")) = "" Then
                        str_ApTransTable_SQl.Append(", NULL ")
                    Else
                        str_ApTransTable_SQl.Append(",'" & dt_ApTransTable.Rows(i)("VendorBillID").ToString & "' ")
                    End If
                    gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                    str_ApTransTable_SQl.Clear()
                    'Update the ELID
                    If System.Convert.ToString(dt_ApTransTable.Rows(i)("VendorBillID")) = "" Then
                        If _gs_DataProvider.ToUpper = "SQL" Then
                            str_ApTransTable_SQl.Append(" UPDATE ExpenseLog SET Reimbursable=0,ELPaid=0,DatePaid=NULL, APTransactionID ='" & strAPTransID & "'   Where ELID ='" & System.Convert.ToString(dt_ApTransTable.Rows(i)("ELID")) & "'")
                        Else
                            ' On the non-SQL provider the transaction ID is written as quoted
                            ' text, while ELID is matched through the GUID escape.
                            str_ApTransTable_SQl.Append(" UPDATE ExpenseLog SET  Reimbursable=0,ELPaid=0,DatePaid=NULL,  APTransactionID ='" & strAPTransID & "' Where ELID = {guid {" & System.Convert.ToString(dt_ApTransTable.Rows(i)("ELID")) & "}}")
                        End If
                    End If
                    gf_ExecuteQuery(str_ApTransTable_SQl.ToString, Nothing, 90)
                    str_ApTransTable_SQl.Clear()
                Next
            Catch ex As Exception
                ' Errors are logged and rethrown. Statements already executed stay in place,
                ' since nothing here groups them into one transaction.
                gp_LogExceptionHandler(ex, False, "")
                ' Throw rethrows the original exception with its stack trace unchanged.
                Throw
            Finally
                ' Finally also runs on the early Exit Sub paths inside Try, so the fetched table
                ' is disposed on every exit.
                If Not dt_ApTransTable Is Nothing Then dt_ApTransTable.Dispose()
            End Try
        End Sub
    End Class
End Namespace
