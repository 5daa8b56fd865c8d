Imports System.Web.Mail
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Math

Partial Public Module mdlAP
   Partial Public Class APWriteChecks

      ''' <summary>
      ''' Counts the RecurringSchedules rows whose TransactionId matches CheckID, and deletes them
      ''' only when the count is above zero. It returns True when both steps finish without an
      ''' exception, including when there was nothing to delete. It returns False after logging any
      ''' exception.
      ''' </summary>
      Public Function DeleteMemorizedCheck() As Boolean
         Try
            Dim lsSQL As String
            Dim lsTmp As String
            lsSQL = "SELECT COUNT(*) FROM RecurringSchedules WHERE RecurringSchedules.TransactionId="
            Select Case UCase(Current.Session("gs_DataProvider"))
               Case "JET"
                  ' Jet takes a GUID literal in the {guid {...}} form. Guid.Parse both normalizes
                  ' CheckID and throws on a non-GUID value, which the Catch turns into a False
                  ' result.
                  lsSQL = lsSQL & " {guid {" & Guid.Parse(CheckID).ToString() & "}}"
               Case Else
                  ' For other providers, CheckID is wrapped in braces inside a quoted string, with
                  ' single quotes doubled so the literal stays closed.
                  lsSQL = lsSQL & " '{" & Replace(CheckID, "'", "''") & "}'"
            End Select
            
            lsTmp = gf_ExecuteQueryScalar(lsSQL,
                                          DirectCast(Current.Session("cnGlobal"), 
                                                     System.Data.OleDb.OleDbConnection))
                                       
            ' This compares the scalar as text, so a count such as "3" or "12" sorts above "0" and
            ' triggers the delete, while "0" does not.
            If lsTmp > "0" Then
               lsSQL = "DELETE FROM RecurringSchedules "
               Select Case UCase(Current.Session("gs_DataProvider"))
                  Case "JET"
                     ' The DELETE repeats the provider switch because each provider needs its own
                     ' GUID literal form. Unlike the count query, the non-Jet branch here quotes
                     ' CheckID without braces.
                     lsSQL = lsSQL & "WHERE RecurringSchedules.TransactionId={guid {" & Guid.Parse(CheckID).ToString() & "}};"
                  Case Else
                     lsSQL = lsSQL & "WHERE RecurringSchedules.TransactionId='" & Replace(CheckID, "'", "''") & "';"
               End Select
               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), 
                    lsSQL)
               
            End If

            ' True here means the method completed; it does not mean any rows were removed.
            Return True
         Catch ex As Exception
            gp_LogExceptionHandler(ex)
            Return False
         End Try

      End Function

      ''' <summary>
      ''' Builds two journal entries from an existing AP transaction and gives both the same entry
      ''' number. The first copies the original header and detail lines, dated PreviousCheckDate,
      ''' with debits and credits on their original sides. The second carries the number plus "R",
      ''' is dated CheckDate, and swaps every line's side so it offsets the first. The SQL branch
      ''' copies rows server-side with INSERT...SELECT; the other branch reads the details into a
      ''' DataTable and inserts them one row at a time. Exceptions are not caught here.
      ''' </summary>
      Public Sub CreateGeneralJournalEntries(ByVal APTransactionID As String,
                                           ByVal CheckNo As String,
                                           ByVal CheckDate As String,
                                           ByVal PreviousCheckDate As String)

         'creates a regular journal entry at a transaction level to reverse the void
         'the least amount of information is saved here as this is going to be the ultimate Source of truth for
         'the voided Check or Batch. Reason may be needed she thinks. Or the Original Check/Batch ID and Type

         Dim lsSQL As String
         ' Holds the key of the entry being written; it gets a fresh GUID before the second entry
         ' so the two headers never share a key.
         Dim lsApTransactionId As String
         Dim lsCurrentEntryNo As String
         Dim rs As DataTable
         'Insert From and update Boths the APTRansactiontable and the APTransactiondetails 
         Dim i As Integer

         ' The quote doubling applies to the string values placed in literals. PreviousCheckDate
         ' is not escaped because it only ever passes through CDate and MakeUSDATE.
         APTransactionID = Replace(APTransactionID, "'", "''")
         CheckNo = Replace(CheckNo, "'", "''")
         CheckDate = Replace(CheckDate, "'", "''")

         lsApTransactionId = Guid.NewGuid().ToString()
         ' Only reads the next entry number here (get without save). The number is stored back at
         ' the end, after both entries are written, so both headers share it.
         Call gp_GetSaveEntryNumber(lsCurrentEntryNo, True)

         Select Case UCase(Current.Session("gs_DataProvider"))
            Case "SQL"
               '*************
               '* CREATE A GL ENTRY THAT REVERSES THE ENTRY CREATED BY THE VOID AP ACTION
               '*************
               'Insert into APTransactionTable Table
               lsSQL = "INSERT INTO APTransactionTable (Ref,APTransactionID,TransactionType,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID)"
               ' INSERT...SELECT takes TransactionAmount and ParentAccountID from the original
               ' header. If APTransactionID matches no row, no header is inserted and the
               ' statement does not fail.
               lsSQL = lsSQL & " Select '" & lsCurrentEntryNo & "','" & lsApTransactionId & "'," & CInt(TransactionType.GENJRNL)
               ' The memo reads "For <value of session key CMainCheck> <CheckNo> voided On
               ' <CheckDate>". TransactionDate is the previous check date, while CreatedOn and
               ' LastUpdated are the current time converted to UTC.
               lsSQL = lsSQL & _
                  " ,'" & MakeUSDATE(CDate(PreviousCheckDate)) & "','" &
                  MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "','For " &
                  Current.Session("CMainCheck".ToString) & " " &
                  CheckNo & " voided On " & CheckDate & " '," &
                  "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "','" & Current.Session("gs_UserID") & "'," & 
                  "TransactionAmount,ParentAccountID FROM APTransactionTable WHERE"
               lsSQL = lsSQL & " APTransactionID = '" & APTransactionID & "'"
               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), 
                    lsSQL)

               'INSERT INTO APTransactionDetails 
               lsSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,CreditAccountID,DebitAccountID,CreditAmount,DebitAmount,LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID)"
               ' NEWID() gives each copied detail line its own key, all pointing at the new
               ' header.
               lsSQL = lsSQL & "Select  NEWID(),'" & lsApTransactionId & "','" & MakeUSDATE(CDate(PreviousCheckDate)) & "'," &
                              " CASE WHEN TransactionType=" & CInt(TransactionType.JRNL_PARENT_ENTRY) & " THEN TransactionType"
               lsSQL = lsSQL & " ELSE " & CInt(TransactionType.GENJRNL) & " END,"
               ' The columns are selected in the same order as the insert list, so this first copy
               ' keeps each amount on its original side.
               lsSQL = lsSQL & _
                  " CreditAccountID,DebitAccountID,CreditAmount,DebitAmount" _
                  & ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "'," _
                  & "'" & Current.Session("gs_UserID") & "','" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "'," _
                  & "ThisAccountID FROM APTransactionDetails WHERE "
               lsSQL = lsSQL & " APTransactionID = '" & APTransactionID & "'"
               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), 
                    System.Data.OleDb.OleDbConnection), lsSQL)

               '*************
               '* UPDATE THE TRANSACTION TABLE TO REFLECT THE ORIGINAL UNVOIDING ENTRY
               '*************
               lsApTransactionId = Guid.NewGuid().ToString()
               'BUG610-- CREATE A REVERSAL OF THE UNVOID JOURNAL
               'Insert into APTransactionTable Table
               lsSQL = "INSERT INTO APTransactionTable (Ref,APTransactionID,TransactionType,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID)"
               ' The same entry number is reused with an "R" suffix; for example, entry "57"
               ' yields headers with Ref "57" and "57R".
               lsSQL = lsSQL & " Select '" & lsCurrentEntryNo & "R','" & lsApTransactionId & "'," & CInt(TransactionType.GENJRNL)
               lsSQL = lsSQL & " ,'" & MakeUSDATE(CDate(CheckDate)) & "','" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "','Void:Reverse GJE,RGJE created On " & CheckDate & " '," & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "','" & Current.Session("gs_UserID") & "',TransactionAmount,ParentAccountID FROM APTransactionTable WHERE"

               lsSQL = lsSQL & " APTransactionID = '" & APTransactionID & "'"
               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), 
                    lsSQL)

               'INSERT INTO APTransactionDetails 
               lsSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,CreditAccountID,DebitAccountID,CreditAmount,DebitAmount,LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID)"
               lsSQL = lsSQL & "Select NEWID(),'" & lsApTransactionId & "','" & MakeUSDATE(CDate(CheckDate)) & "'," &
                              " CASE WHEN TransactionType=" & CInt(TransactionType.JRNL_PARENT_ENTRY) & " THEN TransactionType"
               lsSQL = lsSQL & " ELSE " & CInt(TransactionType.GENJRNL) & " END,"
               ' Selecting DebitAccountID/DebitAmount into the credit columns, and the reverse,
               ' flips every line. For example, a line debiting account A by 100 in the first copy
               ' becomes a 100 credit to A here, so the two entries net to zero.
               lsSQL = lsSQL & " DebitAccountID,CreditAccountID,DebitAmount,CreditAmount" _
                               & ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "'," _
                               & "'" & Current.Session("gs_UserID") & "','" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "'," _
                               & "ThisAccountID FROM APTransactionDetails WHERE "
               lsSQL = lsSQL & " APTransactionID = '" & APTransactionID & "'"
               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), 
                    System.Data.OleDb.OleDbConnection), lsSQL)

            Case Else
               ' Guid.Parse validates the ID before it is placed in Jet GUID literals. A non-GUID
               ' value throws out of this method before anything is inserted.
               APTransactionID = Guid.Parse(APTransactionID).ToString()
               '*************
               '* CREATE A GL ENTRY THAT REVERSES THE ENTRY CREATED BY THE VOID AP ACTION
               '*************
               'Insert into APTransaction Table
               lsSQL = "INSERT INTO APTransactionTable (Ref,APTransactionID,TransactionType,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID)"
               lsSQL = lsSQL & " Select '" & lsCurrentEntryNo & "','" & lsApTransactionId & "'," & CInt(TransactionType.GENJRNL)
               ' Jet date literals are delimited with # instead of quotes; the memo and column
               ' sources otherwise match the SQL branch.
               lsSQL = lsSQL & " ,#" & MakeUSDATE(CDate(PreviousCheckDate)) & "#,#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#,'For " & Current.Session("CMainCheck".ToString) & " " & CheckNo & " voided On " & CheckDate & " ',#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#,'" & Current.Session("gs_UserID") & "',TransactionAmount,ParentAccountID FROM APTransactionTable WHERE"
               lsSQL = lsSQL & " APTransactionID = {guid {" & APTransactionID & "}}"
               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), 
                    lsSQL)

               'Get table to insert to 
               lsSQL = "Select TransactionType,"
               lsSQL = lsSQL & " CreditAccountID,DebitAccountID,CreditAmount,DebitAmount,ThisAccountID FROM APTransactionDetails WHERE "
               lsSQL = lsSQL & " APTransactionID = {guid {" & APTransactionID & "}}"
               ' The original detail lines are loaded once and reused by both insert loops below.
               ' The loops must therefore run before anything changes APTransactionDetails for the
               ' source ID.
               rs = New DataTable
               Using loAdapter As New System.Data.OleDb.OleDbDataAdapter(lsSQL, DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
                  loAdapter.Fill(rs)
               End Using

               For i = 0 To rs.Rows.Count - 1
                  lsSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,CreditAccountID,DebitAccountID,CreditAmount,DebitAmount,LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID)"
                  lsSQL = lsSQL & " Values(  '" & Guid.NewGuid().ToString & "','" & lsApTransactionId & "',#" & MakeUSDATE(CDate(PreviousCheckDate)) & "#"

                  ' This applies the same type rule as the SQL CASE: parent entries keep
                  ' JRNL_PARENT_ENTRY and everything else becomes GENJRNL.
                  If rs.Rows(i).Item("TransactionType") = TransactionType.JRNL_PARENT_ENTRY Then
                     lsSQL = lsSQL & "," & CInt(TransactionType.JRNL_PARENT_ENTRY)
                  Else
                     lsSQL = lsSQL & "," & CInt(TransactionType.GENJRNL)
                  End If

                  ' Each line written here carries only one side. A null CreditAccountID makes it
                  ' a debit line with the credit columns set to Null; otherwise it becomes a
                  ' credit line with the debit columns set to Null.
                  If rs.Rows(i).Item("CreditAccountID") Is System.DBNull.Value Then
                     lsSQL = lsSQL & ",Null"
                     lsSQL = lsSQL & ", '" & rs.Rows(i).Item("DebitAccountID") & "'"
                     lsSQL = lsSQL & " ,Null"
                     ' gf_CleanNumber formats the amount as a numeric SQL literal, so it is not
                     ' quoted.
                     lsSQL = lsSQL & " ," & gf_CleanNumber(rs.Rows(i).Item("DebitAmount")) & ""

                  Else
                     lsSQL = lsSQL & ",'" & rs.Rows(i).Item("CreditAccountID") & "'"
                     lsSQL = lsSQL & ",Null"
                     lsSQL = lsSQL & " ," & gf_CleanNumber(rs.Rows(i).Item("CreditAmount")) & ""
                     lsSQL = lsSQL & ",Null"
                  End If

                  ' This closes the VALUES list with LastUpdated, LastUpdatedBy, CreatedOn and
                  ' ThisAccountID, matching the column order declared in the INSERT.
                  lsSQL = lsSQL & _
                     ", #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#," _
                     & "'" & Current.Session("gs_UserID") & "',#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#,'" & rs.Rows(i).Item("ThisAccountID") & "') "
                  gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), 
                       lsSQL)

               Next

               '*************
               '* UPDATE THE TRANSACTION TABLE TO REFLECT THE ORIGINAL UNVOIDING ENTRY
               '*************
               lsApTransactionId = Guid.NewGuid().ToString()
               ' CREATE A REVERSAL OF THE ORIGINAL JOURNAL
               'TO INSERT FROM
               lsSQL = "INSERT INTO APTransactionTable (Ref,APTransactionID,TransactionType,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID)"
               ' The reversal header is again copied from the original header, so its
               ' TransactionAmount equals the original's and is not negated.
               lsSQL = lsSQL & " Select '" & lsCurrentEntryNo & "R','" & lsApTransactionId & "'," & CInt(TransactionType.GENJRNL)
               lsSQL = lsSQL & " ,#" & MakeUSDATE(CDate(CheckDate)) & "#,#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#,'Void:Reverse GJE,RGJE created On " & CheckDate & " ',#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#,'" & Current.Session("gs_UserID") & "',TransactionAmount,ParentAccountID FROM APTransactionTable WHERE"
               lsSQL = lsSQL & " APTransactionID = {guid {" & APTransactionID & "}}"

               gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), 
                    lsSQL)

               For i = 0 To rs.Rows.Count - 1
                  lsSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,CreditAccountID,DebitAccountID,CreditAmount,DebitAmount,LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID)"
                  lsSQL = lsSQL & " Values(  '" & Guid.NewGuid().ToString & "','" & lsApTransactionId & "',#" & MakeUSDATE(CDate(CheckDate)) & "#"
                  If rs.Rows(i).Item("TransactionType") = TransactionType.JRNL_PARENT_ENTRY Then
                     lsSQL = lsSQL & "," & CInt(TransactionType.JRNL_PARENT_ENTRY)
                  Else
                     lsSQL = lsSQL & "," & CInt(TransactionType.GENJRNL)
                  End If
                  ' The roles are mirrored from the first loop. A line with no debit account (an
                  ' original credit) is written as a debit of CreditAmount to the credit account,
                  ' and an original debit is written as a credit.
                  If rs.Rows(i).Item("DebitAccountID") Is System.DBNull.Value Then
                     lsSQL = lsSQL & ",Null"
                     lsSQL = lsSQL & ", '" & rs.Rows(i).Item("CreditAccountID") & "'"
                     lsSQL = lsSQL & " ,Null"
                     lsSQL = lsSQL & " ," & gf_CleanNumber(rs.Rows(i).Item("CreditAmount")) & ""
                  Else
                     lsSQL = lsSQL & ",'" & rs.Rows(i).Item("DebitAccountID") & "'"
                     lsSQL = lsSQL & ",Null"
                     lsSQL = lsSQL & " ," & gf_CleanNumber(rs.Rows(i).Item("DebitAmount")) & ""
                     lsSQL = lsSQL & ",Null"
                  End If
                  lsSQL = lsSQL & "," & " #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#," _
                        & "'" & Current.Session("gs_UserID") & "',#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "#,'" & rs.Rows(i).Item("ThisAccountID") & "') "
                  gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), 
                       System.Data.OleDb.OleDbConnection), lsSQL)

               Next

         End Select

         ' Stores the shared entry number back to the ENTRY_NUMBER setting, so the next call to
         ' the numbering routine starts after it.
         Call gp_GetSaveEntryNumber(lsCurrentEntryNo, False, True)
      End Sub

      ''' <summary>
      ''' Sets ELPaid=0 and clears DatePaid on ExpenseLog rows whose VendorBillID appears on a
      ''' non-parent detail line of the given AP transaction. The update is driven entirely by a
      ''' subquery.
      ''' </summary>
      Public Sub UpdateReImbursableItemsAfterDelete(ByVal ApTransactionID As String)
         Dim lsSQL As String
         ApTransactionID = Replace(ApTransactionID, "'", "''")
         'Update Appropriate Expense To household Not Paid
         lsSQL = "UPDATE ExpenseLog Set ELPaid=0, DatePaid=NULL WHERE VendorBillID IN(SELECT " &
                 "VendorBillID FROM APTransactionDetails " &
                 "WHERE ApTransactionID= "
         Select Case UCase(Current.Session("gs_DataProvider"))
            Case "JET"
               lsSQL = lsSQL & " {guid {" & Guid.Parse(ApTransactionID).ToString() & "}}"
            Case Else
               ' Mirrors the Jet/non-Jet GUID literal forms used in DeleteMemorizedCheck's count
               ' query.
               lsSQL = lsSQL & " '{" & ApTransactionID & "}'"
         End Select
         ' Parent journal lines are excluded from the subquery, so only detail lines contribute
         ' VendorBillIDs.
         lsSQL = lsSQL & "AND TransactionType <>" & CInt(TransactionType.JRNL_PARENT_ENTRY) & ")"
         gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), 
                         System.Data.OleDb.OleDbConnection), 
                         lsSQL)
      End Sub

   ''' <summary>
   ''' Sets one ExpenseLog row to ELPaid=1 and Reimbursable=-1, and sets its DatePaid, with the row
   ''' chosen by ELID. An unparseable DatePaid or a non-GUID ID under Jet throws to the caller.
   ''' </summary>
   Public Sub UpdateExpenseEntryForItem(ByVal ItemRecordID As String, ByVal DatePaid As String)
      Dim lsSQL As String
      ItemRecordID = Replace(ItemRecordID, "'", "''")
      'Update Appropriate Expense To household Paid
      lsSQL = "Update ExpenseLog Set ELPaid=1,Reimbursable=-1,DatePaid="
      Select Case UCase(Current.Session("gs_DataProvider"))
         Case "JET"
            ' Jet needs #-delimited dates, while other providers take a quoted string. Both
            ' branches receive the same MakeUSDATE output.
            lsSQL = lsSQL & "#" & MakeUSDATE(CDate(DatePaid)) & "#"
         Case Else
            lsSQL = lsSQL & "'" & MakeUSDATE(CDate(DatePaid)) & "'"
      End Select
      lsSQL = lsSQL & " Where ELID="
      Select Case UCase(Current.Session("gs_DataProvider"))
         Case "JET"
            lsSQL = lsSQL & " {guid {" & Guid.Parse(ItemRecordID).ToString() & "}}"
         Case Else
            lsSQL = lsSQL & " '{" & ItemRecordID & "}'"
      End Select
      gf_ExecuteQuery(DirectCast(Current.Session("cnGlobal"), 
                      System.Data.OleDb.OleDbConnection), 
                      lsSQL)
   End Sub
   ''' <summary>
   ''' Passes straight through to clsAPTransaction.InsertAPTransaction. Any exception is logged and
   ''' then rethrown with Throw, so the caller still sees the failure with its original stack trace.
   ''' </summary>
   Public Sub InsertApTransactionOnly()
      Try
         clsAPTransaction.InsertAPTransaction()
      Catch ex As Exception
         gp_LogExceptionHandler(ex)
         Throw
      End Try
   End Sub
   End Class


End Module
