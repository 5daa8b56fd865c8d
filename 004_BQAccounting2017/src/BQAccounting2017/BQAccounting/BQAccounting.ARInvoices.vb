' Posts sales invoices into the ARTransactionDetails journal table, on SQL Server or on Jet
' depending on _gs_DataProvider. InsertInvoicesIntoAR first turns its scope arguments into one
' WHERE fragment. It then builds a UNION ALL select that yields, for each invoice, one parent
' debit row for the receivable total and grouped credit rows for income, discount and tax lines.
' For a single invoice it compares that result with what the table already holds and stops if they
' agree. Otherwise it inserts the rows through an OleDbDataAdapter, calls InsertPaymentsIntoAR,
' adds a balancing row for any debit/credit gap, and recomputes CashRatio and IsTopRow on the
' child rows, each statement reusing the same WHERE fragment rewritten by string Replace.
Imports System.Data.OleDb
Imports System.Text

Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting

    Implements IDisposable

#Region "AR functions"

    ''' <summary>
    ''' Scope comes from three arguments checked in a fixed order: pAllRecords wins over
    ''' pTransactionID, which wins over pTransactionListIDs, so passing an ID together with a list
    ''' posts only the ID. With none of them the sub returns at once. Input that is not a GUID is
    ''' dropped without notice: a bad single ID ends the call, bad list entries are skipped, and a
    ''' list with no valid entry ends the call. Nothing is returned; the only outputs are rows
    ''' written to ARTransactionDetails.
    ''' </summary>
    Public Sub InsertInvoicesIntoAR(ByVal pTransactionID As String,
                                    Optional ByVal pAllRecords As Boolean = False,
                                    Optional ByVal pTransactionListIDs As ArrayList = Nothing
                                     )
        Try
            ' Holds the existence check: the generated select wrapped between
            ' sSQLCommandInsertPart and sSQLCommandFromPart, so that it counts stored rows that
            ' line up exactly with a generated row.
            Dim sbSQLCountCommand As New StringBuilder
            Dim sSQLCommandInsertPart As String
            Dim sSQLCommandFromPart As String
            ' With no scope at all there is nothing to filter on, and sWhereCondition below would
            ' never be assigned, so the call ends before any SQL is built.
            If pTransactionID = "" AndAlso Not pAllRecords AndAlso pTransactionListIDs Is Nothing Then
                Exit Sub
            End If
            If pTransactionID <> "" Then
                Dim gTransactionID As Guid
                ' Guid.TryParse accepts the common layouts, with or without braces or hyphens, and
                ' ToString writes the value back in lower-case hyphenated form, so the text
                ' embedded in every statement has the same shape whatever the caller passed; a
                ' braced upper-case value comes back without braces and in lower case.
                If Not Guid.TryParse(pTransactionID, gTransactionID) Then
                    Exit Sub
                End If
                pTransactionID = gTransactionID.ToString
            End If
            ' Counts every stored AR row linked to the invoice, whatever its type or parent flag.
            ' SQL Server takes the GUID as a quoted string while Jet needs its {guid {...}}
            ' literal; the same provider switch recurs wherever an ID is embedded. The text is
            ' built in every mode but only run in single-invoice mode.
            Dim sSQLInvCheckTDInsert As String =
                "Select COUNT(*) FROM ARTransactionDetails WHERE LinkedRecordID=" _
                    & If(_gs_DataProvider.ToUpper = "SQL", "'" & pTransactionID & "'" _
                    , "{guid {" & pTransactionID & "}}")
            ' The one filter shared by every statement in the method. It always begins with "
            ' AND", so it is appended after an existing condition, and it names
            ' TransactionTable.TransactionID; statements on ARTransactionDetails or on an alias
            ' swap that exact text through Replace, so the column reference has to keep this
            ' spelling for those rewrites to work.
            Dim sWhereCondition As String
            If pAllRecords Then
                ' " AND 1=1" is always true, so in all-records mode every union branch and every
                ' update acts on the whole table, and each later Replace call finds nothing to
                ' rewrite.
                sWhereCondition = " AND 1=1"
            ElseIf pTransactionID <> "" Then
                ' Filters to one invoice; the trailing space keeps the next concatenated clause
                ' apart from the closing quote or brace.
                sWhereCondition = " AND TransactionTable.TransactionID" _
                    & If(_gs_DataProvider.ToUpper = "SQL", "='" & pTransactionID & "' " _
                        , "={guid {" & pTransactionID & "}} ")
            ElseIf pTransactionListIDs IsNot Nothing Then
                ' Builds " AND (id=a OR id=b ...)". The parentheses keep the ORs from escaping the
                ' surrounding AND chain. Example on SQL with entries a, x and c where x is not a
                ' GUID: " AND (TransactionTable.TransactionID='a' OR
                ' TransactionTable.TransactionID='c')". The first valid entry opens the
                ' parenthesis, which is why the builder is tested for emptiness on each pass
                ' rather than by loop position.
                Dim sWhereStr As New StringBuilder
                ' A duplicate ID only repeats an OR term and selects the same rows, so duplicates
                ' in the list change nothing.
                For Each sTransactionID As String In pTransactionListIDs
                    Dim gListID As Guid
                    If Not Guid.TryParse(sTransactionID, gListID) Then
                        Continue For
                    End If
                    sTransactionID = gListID.ToString
                    ' Each entry is written in the provider's literal form, the same split as for
                    ' the single ID.
                    If _gs_DataProvider.ToUpper = "SQL" Then
                        If sWhereStr.ToString = "" Then
                            sWhereStr.Append(" AND (TransactionTable.TransactionID" _
                                & "='" & sTransactionID & "'")
                        Else
                            sWhereStr.Append(" OR TransactionTable.TransactionID=")
                            sWhereStr.Append("'" & sTransactionID & "'")
                        End If
                    Else
                        If sWhereStr.ToString = "" Then
                            sWhereStr.Append(" AND (TransactionTable.TransactionID" _
                                & "={guid {" & sTransactionID & "}}")
                        Else
                            sWhereStr.Append(" OR TransactionTable.TransactionID=")
                            sWhereStr.Append("{guid {" & sTransactionID & "}}")
                        End If
                    End If
                Next
                ' Every entry failed to parse: there is no valid filter, so nothing is posted.
                If sWhereStr.Length = 0 Then
                    Exit Sub
                End If
                sWhereStr.Append(")")
                sWhereCondition = sWhereStr.ToString
            End If

            '----------------------------------------------------------------------
            'we need to fill the TimeEntry UNION:
            '----------------------------------------------------------------------
            Dim sbSQLCommand As New StringBuilder
            ' The count query is assembled from three pieces: this prefix, the generated select as
            ' derived table d, and the ON/WHERE suffix below. It counts stored rows t that match a
            ' generated row on link, type, class, date, both accounts and both amounts. Because it
            ' is a join, a stored row that matches two generated rows counts twice.
            sSQLCommandInsertPart = " SELECT COUNT(*) FROM ARTransactionDetails t"
            sSQLCommandInsertPart += " INNER JOIN ( "

            sSQLCommandFromPart = "  ) as d "
            sSQLCommandFromPart += " ON  t.LinkedRecordID = d.actransactionid "
            sSQLCommandFromPart += " AND  t.TransactionType = d.TransactionType "
            ' NULL never equals NULL in SQL, so each nullable column is replaced on both sides by
            ' the same fallback before comparing; a stored row with a null ClassID then matches a
            ' generated row whose ClassID is also null. This test compares the provider name
            ' exactly, unlike the ToUpper tests around it, so any other casing takes the IIF
            ' branch.
            If _gs_DataProvider = "SQL" Then
                sSQLCommandFromPart += " AND  ISNULL(t.ClassID,'00000000-0000-0000-0000-000000000000') = ISNULL(d.ClassID ,'00000000-0000-0000-0000-000000000000') "
                sSQLCommandFromPart += " AND  t.TransactionDate = d.TransactionDate "
                sSQLCommandFromPart += " AND  ISNULL(t.Debitaccountid,'') = ISNULL(d.DebitaccountID ,'') "
                sSQLCommandFromPart += " AND  ISNULL(t.CreditAccountID,'') =  ISNULL(d.CreditAccountID,'') "
                sSQLCommandFromPart += " AND ISNULL(t.DebitAmount,0) = ISNULL(d.DebitAmount,0) "
                sSQLCommandFromPart += " AND ISNULL(t.CreditAmount,0) = ISNULL(d.CreditAmount,0) "
                ' The filter is rewritten to t.LinkedRecordID so that only stored rows of the
                ' invoices in scope are counted; the generated side is already filtered inside d.
                sSQLCommandFromPart += " WHERE 1=1 " & sWhereCondition.Replace("TransactionTable.TransactionID", "t.LinkedRecordID")

            Else
                ' Jet's ISNULL takes one argument and returns a Boolean, so the same
                ' null-to-fallback mapping is spelled with IIF here.
                sSQLCommandFromPart += " AND  IIF(ISNULL(t.ClassID),'00000000-0000-0000-0000-000000000000',t.ClassID) =  IIF(ISNULL(d.ClassID),'00000000-0000-0000-0000-000000000000',d.ClassID) "
                sSQLCommandFromPart += " AND  t.TransactionDate = d.TransactionDate "
                sSQLCommandFromPart += " AND  IIF(ISNULL(t.DebitAccountID),'',t.DebitAccountID) =  IIF(ISNULL(d.DebitAccountID),'',d.DebitAccountID) "
                sSQLCommandFromPart += " AND  IIF(ISNULL(t.CreditAccountID),'',t.CreditAccountID) =  IIF(ISNULL(d.CreditAccountID),'',d.CreditAccountID) "
                sSQLCommandFromPart += " AND  IIF(ISNULL(t.DebitAmount),0,t.DebitAmount) =  IIF(ISNULL(d.DebitAmount),0,d.DebitAmount) "
                sSQLCommandFromPart += " AND  IIF(ISNULL(t.CreditAmount),0,t.CreditAmount) =  IIF(ISNULL(d.CreditAmount),0,d.CreditAmount) "
                sSQLCommandFromPart += " WHERE 1=1 " & sWhereCondition.Replace("TransactionTable.TransactionID", "t.LinkedRecordID")
            End If


            ' The outer query turns the flat rows of derived table AA into journal lines. AA is
            ' grouped by transaction, account, class, entry type and parent flag, so several lines
            ' of one kind posted to the same account and class collapse into one row whose amount
            ' is their SUM. TransactionDetailID is a fixed placeholder; the insert loop gives
            ' every row a fresh GUID. Enum members concatenated into the SQL text appear as their
            ' numeric values.
            If _gs_DataProvider.ToUpper = "SQL" Then
                sbSQLCommand.Append(" SELECT ")
                sbSQLCommand.Append("'00000000-0000-0000-0000-000000000000' AS TransactionDetailID, ")
                sbSQLCommand.Append("  AcTransactionID, ")
                ' EntryType is part of the GROUP BY, so MAX returns the group's single value; the
                ' aggregate is only there so the column can be selected under that name.
                sbSQLCommand.Append("MAX(EntryType) AS [TransactionType],")
                sbSQLCommand.Append("(IsParent) AS ParentEntry,")
                sbSQLCommand.Append(" AA.ClassID AS ClassID, MAX([InvoiceDate]) AS TransactionDate, ")
                '--------------------------------------------------------------------
                'we select the debit account and if it is a Parent (the SUM of all entries
                'for the concerned transaction) it is always AR Account (except for Bill Payments apparently)
                'although if there are several AR Accounts the issue is tricky!!
                '--------------------------------------------------------------------
                sbSQLCommand.Append(" Case EntryType")
                ' Debit account: rows of type Prepayments_Payments_Applied debit the literal
                ' account '40199'; a parent row (IsParent -1) debits its AccountID, which for the
                ' parent is TT.ARAccountID, or cARAccount when that is NULL. The inner CASE has no
                ' ELSE, so child rows get NULL here.
                sbSQLCommand.Append(" WHEN " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " THEN  '40199' ELSE")
                sbSQLCommand.Append(" CASE WHEN MAX(IsParent) =-1 THEN ISNull(AccountID,'" & BQAccounting.cARAccount & "') END  ")
                sbSQLCommand.Append(" End")
                sbSQLCommand.Append(" AS DebitAccountID,")
                sbSQLCommand.Append("                 Case ")
                ' Credit account mirrors the debit: NULL for parent and prepayment rows, AccountID
                ' for every child row. Example: a child group on income account X gives
                ' DebitAccountID NULL and CreditAccountID X.
                sbSQLCommand.Append(" WHEN EntryType= " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & "  OR   MAX(IsParent) =-1  THEN  null ELSE")
                sbSQLCommand.Append(" AccountID END")
                sbSQLCommand.Append(" AS CreditAccountID,")
                sbSQLCommand.Append("     Case EntryType")
                ' DebitAmount carries SUM(Amount) for prepayment and parent rows; CreditAmount,
                ' next, carries it for child rows that have an AccountID. A child row without an
                ' AccountID ends with both amounts NULL, and the DELETE at the end of the method
                ' removes such rows.
                sbSQLCommand.Append(" WHEN  " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & "  THEN SUM(Amount)")
                sbSQLCommand.Append(" ELSE ")
                sbSQLCommand.Append(" CASE WHEN MAX(IsParent) =-1 THEN SUM(Amount) END ")
                sbSQLCommand.Append(" END AS DebitAmount,")
                sbSQLCommand.Append("     Case ")
                sbSQLCommand.Append(" WHEN  EntryType= " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & "  OR   MAX(IsParent) =-1  THEN null")
                sbSQLCommand.Append(" ELSE ")
                sbSQLCommand.Append(" CASE WHEN NOT AccountID IS NULL THEN SUM(Amount) END ")
                sbSQLCommand.Append(" END AS CreditAmount, ")
                ' ThisAccount joins the debit-side and credit-side account into one string, with
                ' '' standing in for NULL so that + does not return NULL. A parent row with a null
                ' AccountID gives cARAccount + ''; a parent row with AccountID A gives '' + A; a
                ' child row on account X gives '' + X.
                sbSQLCommand.Append("ISNULL(CASE EntryType WHEN  " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & "  THEN  '40199' ELSE CASE WHEN AccountID IS NULL THEN '" & BQAccounting.cARAccount & "' END  END,'') + ISNULL(CASE EntryType")
                sbSQLCommand.Append(" WHEN  " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & "  THEN  null ELSE AccountID END,'') AS ThisAccount,")
                ' LastUpdated is the server time when the select runs; the insert loop copies it
                ' as it is.
                sbSQLCommand.Append(" GETDATE() AS LastUpdated ")
                sbSQLCommand.Append("             FROM ")
                ' AA is a UNION ALL of one SELECT per income source, each yielding
                ' AcTransactionID, AccountID, Amount, InvoiceDate, EntryType, IsParent and ClassID
                ' in that order; UNION matches by position, so every branch must keep that order
                ' and count. Every branch also excludes drafts (IsDraft -1) and appends
                ' sWhereCondition. First branch, billable time on non-manual invoices: with TEBill
                ' -1, rate 80, hours 2.5 and WUD 1 the amount is 80*2.5*1*-1*-1 = 200.00.
                sbSQLCommand.Append("(")
                '-------------------------------------------------------------------------
                ' TIME UNION:
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT  TimeEntry.TransactionID AS AcTransactionID," _
                    & " " _
                    & " (CASE WHEN (TimeEntry.IncomeAccountID IS NULL OR TimeEntry.IncomeAccountID = '') " _
                    & " THEN  " _
                        & " '" & BQAccounting.cDefaultIncomeAccount & "' " _
                    & " ELSE TimeEntry.IncomeAccountID END) AS AccountID," _
                    & " ROUND((TEBillRate*TEHours*WUD*TEBill*-1),2) AS Amount," _
                    & " InvoiceDate, " & BQAccounting.JournalEntryType.Sales_Item_User_Time & " " _
                    & " AS EntryType, 0 AS IsParent,TimeEntry.ClassID " _
                    & "   FROM TimeEntry    " _
                    & " INNER JOIN TransactionTable ON TimeEntry.TransactionID = TransactionTable.TransactionID " _
                    & " WHERE (TimeEntry.TEBill <> 0) AND (TransactionManInv = 0) " _
                        & " AND (TimeEntry.TransactionID IS NOT NULL) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                        & "  " _
                        & sWhereCondition)
                ' Next, billable expense lines: the charged amount is divided by one plus the sum
                ' of its three tax percentages to remove tax, then multiplied by ELBillable and -1
                ' and rounded. Example: ElchgAmt 115 with taxes 5, 10 and 0 and ELBillable -1
                ' gives 115/1.15*-1*-1 = 100.00. Only the first branch names its columns; later
                ' ones, such as this bare 0 for IsParent, take their names from it.
                sbSQLCommand.Append("             UNION ALL")

                '-------------------------------------------------------------------------
                ' EXPENSELOG UNION
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT  ExpenseLog.TransactionID AS AcTransactionID,   " _
                   & " (CASE WHEN (ExpenseLog.IncomeAccountID IS NULL OR ExpenseLog.IncomeAccountID = '') " _
                   & " THEN  " _
                       & " '" & BQAccounting.cDefaultIncomeAccount & "'" _
                   & " ELSE ExpenseLog.IncomeAccountID END) AS AccountID,   " _
                   & " Round((ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*ELBillable*-1,2) AS Amount," _
                   & " InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User_Expense & "  " _
                  & " AS EntryType ,0,ExpenseLog.ClassID " _
                  & " FROM ExpenseLog " _
                  & "INNER JOIN TransactionTable ON ExpenseLog.TransactionID = TransactionTable.TransactionID " _
                  & " WHERE (ExpenseLog.ELBillable <> 0) AND (ExpenseLog.TransactionID IS NOT NULL) AND (TransactionManInv = 0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & " " _
                  & sWhereCondition)
                ' Next, invoices with no TimeEntry row at all (the LEFT JOIN leaves
                ' TimeEntry.TransactionID NULL) and no PayID. The amount is ServiceAmt minus
                ' FixedFee because FixedFee has its own branch further down: ServiceAmt 500 with
                ' FixedFee 200 gives 300 here and 200 there, 500 in total.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' NON-ITEM UNION
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID," _
                  & " ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID," _
                  & "     (ISNULL(ServiceAmt,0)-ISNULL(FixedFee,0)) AS Amount, " _
                  & "     InvoiceDate," _
                  & BQAccounting.JournalEntryType.Sales_Item_NonItem & " AS EntryType,0,TransactionTable.ClassID " _
                  & "  FROM (TransactionTable LEFT JOIN TimeEntry " _
                  & "    ON TransactionTable.TransactionID = TimeEntry.TransactionID)    "
                )

                ' The WHERE is split into two ORed groups, and each repeats sWhereCondition so the
                ' scope filter binds both. This first group takes invoices with a non-zero service
                ' or expense amount and a non-zero service-minus-fee value.
                sbSQLCommand.Append(" WHERE ((TimeEntry.TransactionID IS NULL) " _
                  & " AND (TransactionTable.PayID IS NULL) " _
                  & sWhereCondition _
                  & "  AND (TransactionManInv = 0)   " _
                  & " AND (isnull(ServiceAmt,0)<>0 OR isnull(ExpAmt,0)<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "  AND (ISNULL(ServiceAmt,0)-ISNULL(FixedFee,0)) <> 0  " _
                  & " ) ")
                ' The second group takes invoices whose service, expense and service-minus-fee
                ' values are all zero, so FixedFee is zero as well; such an invoice still yields a
                ' line with Amount 0, which later becomes a credit row holding 0 rather than NULL
                ' and so survives the final DELETE.
                sbSQLCommand.Append(" OR ")
                sbSQLCommand.Append(" ((TimeEntry.TransactionID IS NULL) " _
                  & " AND (TransactionTable.PayID IS NULL) " _
                  & sWhereCondition _
                  & "  AND (TransactionManInv = 0)   " _
                  & " AND (isnull(ServiceAmt,0)=0) AND isnull(ExpAmt,0)=0 " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "  AND (ISNULL(ServiceAmt,0)-ISNULL(FixedFee,0)) = 0 )   ")

                ' Next, invoices with no ExpenseLog row but a non-zero header ExpAmt and no PayID:
                ' the header amount is posted as one line. An invoice with neither time nor
                ' expense rows can produce rows here and in the branch above, each under its own
                ' EntryType.
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' ONLY EXPENSES UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID," _
                  & " ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID," _
                  & "     ISNULL(ExpAmt,0) AS Amount, " _
                  & "     InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_OnlyExpenses & "   AS EntryType, 0,TransactionTable.ClassID  " _
                  & " FROM (TransactionTable LEFT JOIN ExpenseLog " _
                  & "    ON TransactionTable.TransactionID = ExpenseLog.TransactionID)   " _
                  & " WHERE (ExpenseLog.TransactionID IS NULL) " _
                  & " AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0)   " _
                  & " AND isnull(ExpAmt,0)<>0 " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "        " _
                  & sWhereCondition
                )
                ' Next, invoices that have TimeEntry rows with TEBillStatus 'P' (count above 0)
                ' whose TEBill values sum to zero, and that carry a non-zero ServiceAmt: the
                ' header ServiceAmt is posted. Time rows are aggregated first in a derived table
                ' aliased TimeEntry, so the join sees one row per invoice and cannot repeat the
                ' amount. The tab characters in the text are plain whitespace to SQL.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ONLY SERVICES UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID," _
                  & " ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID," _
                  & "  (ISNULL(ServiceAmt,0))  AS Amount, " _
                  & "  InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_OnlyServices & "   AS EntryType,0,TransactionTable.ClassID " _
                  & "    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                  & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(TEBill) as TEBillx " & vbTab & "  " & vbTab _
                  & "FROM TimeEntry " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND TEBillStatus='P'  " & vbTab _
                  & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") TimeEntry " _
                  & "  ON TransactionTable.TransactionID = TimeEntry.TransactionID  ) " _
                  & "   WHERE (NOT TimeEntry.TransactionID IS NULL) " _
                  & " AND TimeEntry.TEBillx=0 AND TimeEntry.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0) " _
                  & " AND (isnull(ServiceAmt,0)<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition
                )

                ' Next, the same test on ExpenseLog rows with ELBilled 'P', the ELBillable sum
                ' aliased TEBillx so the shape matches the time version. These rows carry
                ' Sales_Item_OnlyServices, the same EntryType as the branch above, so when both
                ' hit one invoice on one income account and class, the outer GROUP BY adds
                ' ServiceAmt and ExpAmt into a single credit row.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ONLY EXPENSES(WO BILLABLE TIME) UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT    TransactionTable.TransactionID AS AcTransactionID," _
                  & " ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID," _
                  & "     (ISNULL(ExpAmt,0))  AS Amount, " _
                  & "  InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_OnlyServices & "   AS EntryType, 0,TransactionTable.ClassID " _
                  & "    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                  & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(ELBillable) as TEBillx " & vbTab & "  " & vbTab _
                  & "FROM ExpenseLog " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND ELBilled='P'  " & vbTab _
                  & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") ExpenseLog " _
                  & "  ON TransactionTable.TransactionID = ExpenseLog.TransactionID  ) " _
                  & "   WHERE (NOT ExpenseLog.TransactionID IS NULL) " _
                  & " AND ExpenseLog.TEBillx=0 AND ExpenseLog.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0) " _
                  & " AND (isnull(ExpAmt,0)<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "       " _
                  & sWhereCondition)
                ' Next, detail lines of manual invoices (TransactionManInv <> 0), split into two
                ' branches: ManInvItemType 1, or null with ExpFlag 0, here, and type 0, or null
                ' with ExpFlag 1, in the next. The amount is scaled by PercentComplete when that
                ' is non-zero: ManInvDetailAmt 1000 at 25 gives ROUND(1000*0.25, 2) = 250.00, and
                ' at 0 or null the full 1000 counts. The WHERE repeats the same expression to skip
                ' lines that round to zero.
                sbSQLCommand.Append(" UNION ALL")


                '-------------------------------------------------------------------------
                ' ITEMS (2010-05-17 I reverse the Amount to be positive instead of negative)
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT    TransactionTable.TransactionID AS AcTransactionID," _
                  & "   (CASE WHEN (ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '') " _
                  & " THEN    '" & BQAccounting.cDefaultIncomeAccount & "'" _
                  & " ELSE ManInvDetail.IncomeAccountID END)  , " _
                  & "     Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) AS Amount," _
                  & " InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & "   AS EntryType,0,ManInvDetail.ClassID " _
                  & " FROM ManInvDetail" _
                  & " INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID  " _
                  & " WHERE (ManInvDetail.ManInvItemType = 1 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=0)) AND (TransactionManInv <> 0) " _
                  & " AND (Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) <> 0) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "       " _
                  & sWhereCondition)
                ' The second detail branch differs only in its item-type test; both post under
                ' Sales_Item_User, so lines of both kinds on one income account and class merge in
                ' the outer grouping.
                sbSQLCommand.Append(" UNION ALL")

                sbSQLCommand.Append(" SELECT    TransactionTable.TransactionID AS AcTransactionID," _
                  & " (CASE WHEN (ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '') " _
                  & "     THEN '" & BQAccounting.cDefaultIncomeAccount & "'" _
                  & " ELSE ManInvDetail.IncomeAccountID END) AS AccountID, " _
                  & "       Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) AS Amount," _
                  & " InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & "   AS EntryType, 0,ManInvDetail.ClassID " _
                  & "   FROM ManInvDetail " _
                  & " INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID  " _
                  & " WHERE (ManInvDetail.ManInvItemType = 0 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=1)) AND (TransactionManInv <> 0) " _
                  & " AND (Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) <> 0) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "       " _
                  & sWhereCondition)

                ' Next, the invoice discount: one row per invoice with a non-zero
                ' TransactionInvDiscount, posted to the literal account '40199' as a positive
                ' amount, so it becomes a CreditAmount like the income lines. The matching branch
                ' inside the total subquery negates it, but that sign reaches no result, because
                ' the parent row takes its amount from TransactionTable columns.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ITEMS DISCOUNT UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID, " _
                  & " '40199' As AccountID, " _
                  & "   (CASE WHEN TransactionInvDiscount IS NOT  NULL THEN TransactionInvDiscount ELSE 0 END) AS Amount,  " _
                  & " InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_DiscountUser & " AS EntryType,0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE (TransactionInvDiscount IS NOT NULL AND TransactionInvDiscount<>0) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition)
                ' Next, the header amounts: ServiceTaxAmt here, then ExpTaxAmt, the manual misc
                ' amount, FixedFee and the two main tax amounts, each giving one row per invoice
                ' when non-zero and not a draft. These branches read TransactionTable alone and
                ' have no TransactionManInv test, so they apply to manual and non-manual invoices
                ' alike.
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' SERVICE TAX UNION
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID, " _
                  & " '" & BQAccounting.cServiceTax & "' As AccountID,  " _
                  & " isnull(ServiceTaxAmt,0) AS Amount,  " _
                  & " InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_Stax & " AS EntryType,0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(ServiceTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition)
                ' A null ExpTaxAmt counts as zero and is therefore excluded by the WHERE; the
                ' isnull in the select list only shapes the value.
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' EXPENSES TAX UNION
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID,  " _
                  & " '" & BQAccounting.cExpenseTax & "'  As AccountID,   " _
                  & " isnull(ExpTaxAmt,0) AS Amount,  " _
                  & " InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_Exptax & " AS EntryType,0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(ExpTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition)

                ' TransactionManInvMiscAmt posts to the invoice's income account, or
                ' cDefaultIncomeAccount, under Sales_Item_User, the same type as the detail lines,
                ' so it merges with detail lines that share its account and class.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' MANUALINVOICE UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID, " _
                  & "ISNULL(TransactionTable.IncomeAccountID, '" & BQAccounting.cDefaultIncomeAccount & "') As AccountID,  " _
                  & " (CASE WHEN TransactionManInvMiscAmt IS NOT  NULL THEN TransactionManInvMiscAmt ELSE 0 END) AS Amount, " _
                  & " InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & "   AS EntryType, 0,TransactionTable.ClassID " _
                  & "   FROM TransactionTable " _
                  & " WHERE (TransactionManInvMiscAmt IS NOT NULL AND TransactionManInvMiscAmt<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "       " _
                  & sWhereCondition)
                ' FixedFee posts on its own EntryType to the invoice income account; with the
                ' non-item branch, which subtracts it, the header ServiceAmt is split into fee and
                ' remainder rather than counted twice.
                sbSQLCommand.Append(" UNION ALL")


                '-------------------------------------------------------------------------
                ' FIXED FEE UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID,  " _
                  & " ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeAccount & "') As AccountID,  " _
                  & " (CASE WHEN FixedFee IS NOT  NULL THEN FixedFee ELSE 0 END) AS Amount, " _
                  & " InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_FixedFee & "   AS EntryType,0,TransactionTable.ClassID " _
                  & "   FROM TransactionTable " _
                  & " WHERE (FixedFee IS NOT NULL AND FixedFee<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition)
                ' MainServiceTaxAmt here and MainExpenseTaxAmt next post to cMainServiceTax and
                ' cMainExpenseTax on their own entry types; a zero or null amount yields no row.
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' Main SERVICE TAX UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID,   " _
                  & "'" & BQAccounting.cMainServiceTax & "' As AccountID, " _
                  & " ISNULL(mainservicetaxamt,0) AS Amount, " _
                  & "InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_Main_Stax & " AS EntryType, " _
                  & "  0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(MainServiceTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' Main EXPENSES TAX UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT  " _
                  & "TransactionTable.TransactionID AS AcTransactionID,    " _
                  & "'" & BQAccounting.cMainExpenseTax & "' As AccountID, " _
                  & " isnull(mainexpensetaxamt, 0) AS Amount, " _
                  & "  InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_Main_Exptax & " AS EntryType, " _
                  & " 0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(MainExpenseTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "      " _
                  & sWhereCondition)
                ' Last AA branch: the parent row, one per invoice and class. Its amount is the
                ' invoice bill amount plus applied payments plus applied retainer, read from
                ' TransactionTable, not the sum of the child lines; the balancing insert further
                ' down covers any gap between the two. Example: bill 1150, applied 0 and retainer
                ' 0 give a debit of 1150. IsParent is -1 and EntryType Sales_Invoice.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' TOTAL TRANSACTION UNION:
                '-------------------------------------------------------------------------
                sbSQLCommand.Append("  SELECT AcTransactionID, MAX(TT.ARAccountID),")


                ' Every SS row of one invoice joins the same TT row, so MAX just reads that header
                ' value inside the grouped query. ISNULL on each part keeps one missing amount
                ' from turning the whole sum NULL: bill 1150 with a NULL retainer still gives
                ' 1150.
                sbSQLCommand.Append(" ( ISNULL(MAX(TT.TransactionInvBillAmt), 0) + ISNULL(MAX(TT.TransactionPayAmtApplied), 0)  + ISNULL(MAX(TT.InvRetainerAmtApplied), 0) ),")

                ' The date is the latest InvoiceDate among the invoice's rows in SS; the account
                ' is MAX(TT.ARAccountID), and the outer CASE swaps in cARAccount when that is
                ' NULL.
                sbSQLCommand.Append(" MAX(SS.InvoiceDate), " & BQAccounting.JournalEntryType.Sales_Invoice & ",-1,TT.ClassID")
                sbSQLCommand.Append(" FROM")

                ' SS repeats the child branches without the IsParent column. It only decides which
                ' invoices get a parent row (an invoice with no child line in scope gets none) and
                ' supplies the date; the parent select does not read its AccountID, Amount or
                ' EntryType.
                sbSQLCommand.Append(" (") 'begining of union subquery
                '-------------------------------------------------------------------------
                ' TIME UNION:
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT  TimeEntry.TransactionID AS AcTransactionID , " _
                    & "(CASE WHEN (TimeEntry.IncomeAccountID IS NULL OR TimeEntry.IncomeAccountID = '') " _
                    & " THEN '" & BQAccounting.cDefaultIncomeAccount & "'" _
                    & "  ELSE TimeEntry.IncomeAccountID END) AS AccountID,   ")
                sbSQLCommand.Append(" ROUND((TEBillRate*TEHours*WUD*TEBill*-1),2) AS Amount," _
                    & " InvoiceDate," & BQAccounting.JournalEntryType.Sales_Item_User_Time & " AS EntryType ,TransactionTable.ClassID " _
                    & "  FROM TimeEntry " _
                    & " INNER JOIN TransactionTable ON TimeEntry.TransactionID = TransactionTable.TransactionID " _
                    & " WHERE (TimeEntry.TEBill <> 0) AND (TransactionManInv = 0) " _
                    & " AND (TimeEntry.TransactionID IS NOT NULL) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                    & "   " _
                    & sWhereCondition)

                ' Inside SS each branch has six columns, one fewer than in AA, and its ClassID is
                ' never read, because the parent groups by TT.ClassID instead.
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' EXPENSELOG UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT  ExpenseLog.TransactionID AS AcTransactionID, " _
                    & " (CASE WHEN (ExpenseLog.IncomeAccountID IS NULL OR ExpenseLog.IncomeAccountID = '') " _
                    & "     THEN '" & BQAccounting.cDefaultIncomeAccount & "'  " _
                    & "ELSE ExpenseLog.IncomeAccountID END) AS AccountID,    " _
                    & " Round((ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*ELBillable*-1,2) AS Amount," _
                    & " InvoiceDate, " _
                    & BQAccounting.JournalEntryType.Sales_Item_User_Expense & "  " _
                    & " AS EntryType,  TransactionTable.ClassID " _
                    & "  FROM ExpenseLog " _
                    & "INNER JOIN  TransactionTable ON ExpenseLog.TransactionID = TransactionTable.TransactionID " _
                    & " WHERE (ExpenseLog.ELBillable <> 0) AND (ExpenseLog.TransactionID IS NOT NULL) AND (TransactionManInv = 0) " _
                    & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                    & "     " _
                    & sWhereCondition)

                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ONLY NON ITEMS UNION:
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT  TransactionTable.TransactionID AS AcTransactionID," _
                  & " ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID,   " _
                  & " (ISNULL(ServiceAmt,0)-ISNULL(FixedFee,0)) AS Amount,     " _
                  & " InvoiceDate," _
                  & BQAccounting.JournalEntryType.Sales_Item_NonItem & " AS EntryType, TransactionTable.ClassID" _
                  & "   FROM TransactionTable LEFT JOIN TimeEntry " _
                  & "    ON TransactionTable.TransactionID = TimeEntry.TransactionID    "
                  )

                ' The same two-group non-item filter as in AA, written on one line;
                ' sWhereCondition sits inside each ORed group so the scope holds for both.
                sbSQLCommand.Append(" WHERE " _
                  & "((TimeEntry.TransactionID Is NULL) " & sWhereCondition & " And (TransactionTable.PayID Is NULL) And (TransactionManInv = 0) And (isnull(ServiceAmt, 0) <> 0 Or isnull(ExpAmt, 0) <> 0) And (ISNULL(TransactionTable.IsDraft, 0) <> -1) And (ISNULL(ServiceAmt, 0) - ISNULL(FixedFee, 0)) <> 0)")
                sbSQLCommand.Append(" OR ")
                sbSQLCommand.Append(" ((TimeEntry.TransactionID IS NULL)  " _
                  & sWhereCondition _
                  & " AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0)   " _
                  & " AND (isnull(ServiceAmt,0)=0) AND isnull(ExpAmt,0)=0 " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "  AND (ISNULL(ServiceAmt,0)-ISNULL(FixedFee,0)) = 0 )   " _
                )

                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' ONLY EXPENSES UNION:
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                    & "ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID,     " _
                    & "ISNULL(ExpAmt,0) AS Amount,      " _
                    & "InvoiceDate, " _
                    & BQAccounting.JournalEntryType.Sales_Item_OnlyExpenses & "   AS EntryType, TransactionTable.ClassID " _
                    & "  FROM (TransactionTable LEFT JOIN ExpenseLog " _
                    & "    ON TransactionTable.TransactionID = ExpenseLog.TransactionID)    " _
                    & "WHERE (ExpenseLog.TransactionID IS NULL) " _
                    & " AND (TransactionTable.PayID IS NULL) " _
                    & " AND (TransactionManInv = 0)   " _
                    & " AND isnull(ExpAmt,0)<>0 " _
                    & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                    & "      " _
                    & sWhereCondition
                )
                sbSQLCommand.Append(" UNION ALL")


                '-------------------------------------------------------------------------
                ' ONLY SERVICES UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                  & "ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID,  " _
                  & "    (ISNULL(ServiceAmt,0))  AS Amount,   " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_OnlyServices & "   AS EntryType,TransactionTable.ClassID " _
                  & "    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                  & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(TEBill) as TEBillx " & vbTab & "  " & vbTab _
                  & "FROM TimeEntry " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND TEBillStatus='P'  " & vbTab _
                  & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") TimeEntry " _
                  & "  ON TransactionTable.TransactionID = TimeEntry.TransactionID  ) " _
                  & "   WHERE (NOT TimeEntry.TransactionID IS NULL) " _
                  & " AND TimeEntry.TEBillx=0 AND TimeEntry.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0) " _
                  & " AND (isnull(ServiceAmt,0)<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition
                )

                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ONLY EXPENSES(WO BILLABLE TIME) UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                  & "ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "') As AccountID,  " _
                  & "  (ISNULL(ExpAmt,0))  AS Amount,   " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_OnlyServices & "   AS EntryType, TransactionTable.ClassID " _
                  & "    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                  & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(ELBillable) as TEBillx " & vbTab & "  " & vbTab _
                  & "FROM ExpenseLog " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND ELBilled='P'  " & vbTab _
                  & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") ExpenseLog " _
                  & "  ON TransactionTable.TransactionID = ExpenseLog.TransactionID  ) " _
                  & "   WHERE (NOT ExpenseLog.TransactionID IS NULL) " _
                  & " AND ExpenseLog.TEBillx=0 AND ExpenseLog.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0) " _
                  & " AND (isnull(ExpAmt,0)<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "     " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ITEMS UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                  & "  (CASE WHEN (ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '') " _
                  & " THEN '" & BQAccounting.cDefaultIncomeAccount & "'" _
                  & " ELSE ManInvDetail.IncomeAccountID END) AS AccountID,  " _
                  & "Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) AS Amount, " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & "   AS EntryType,TransactionTable.ClassID " _
                  & " FROM ManInvDetail " _
                  & " INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID  " _
                  & " WHERE (ManInvDetail.ManInvItemType = 1 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=0)) AND (TransactionManInv <> 0) " _
                  & " AND (Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) <> 0) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "     " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")


                '----------------------------------------------
                sbSQLCommand.Append(" SELECT    TransactionTable.TransactionID AS AcTransactionID, " _
                  & " (CASE WHEN (ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '') " _
                  & " THEN '" & BQAccounting.cDefaultIncomeAccount & "'" _
                  & "  ELSE ManInvDetail.IncomeAccountID END) AS AccountID,   " _
                  & " Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) AS Amount, " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & "   AS EntryType, TransactionTable.ClassID " _
                  & "   FROM ManInvDetail  " _
                  & " INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID  " _
                  & " WHERE (ManInvDetail.ManInvItemType = 0 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=1)) AND (TransactionManInv <> 0) " _
                  & " AND (Round(ManInvDetailAmt * (CASE WHEN (isnull(ManInvDetail.PercentComplete,0)<>0) THEN (ManInvDetail.PercentComplete/100) ELSE 1 END),2) <> 0) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "     " _
                  & sWhereCondition)

                ' Here the discount is negated, unlike its twin in AA; since SS amounts are not
                ' read, the sign has no effect on the parent row.
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ITEMS DISCOUNT UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT    " _
                  & "TransactionTable.TransactionID AS AcTransactionID ," _
                  & "  '40199' As AccountID, " _
                  & "   (CASE WHEN TransactionInvDiscount IS NOT  NULL THEN -TransactionInvDiscount ELSE 0 END) AS Amount,  " _
                  & " InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_DiscountUser & " AS EntryType,ClassID" _
                  & "  FROM TransactionTable " _
                  & " WHERE (TransactionInvDiscount IS NOT NULL AND TransactionInvDiscount<>0) AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' SERVICE TAX UNION
                '-------------------------------------------------------------------------

                sbSQLCommand.Append(" SELECT   " _
                  & " TransactionTable.TransactionID AS AcTransactionID,    " _
                  & "'" & BQAccounting.cServiceTax & "' As AccountID, " _
                  & "isnull(ServiceTaxAmt,0) AS Amount,   " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_Stax & " AS EntryType, ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(ServiceTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' EXPENSES TAX UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT  " _
                  & "TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "'" & BQAccounting.cExpenseTax & "' As AccountID,   " _
                  & "isnull(ExpTaxAmt,0) AS Amount,   " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_Exptax & " AS EntryType,  ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(ExpTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition)

                sbSQLCommand.Append(" UNION ALL")

                '-------------------------------------------------------------------------
                ' ITEMS MANUALINVOICE UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & "TransactionTable.TransactionID AS AcTransactionID ,  " _
                  & "ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeAccount & "') As AccountID,   " _
                  & "(CASE WHEN TransactionManInvMiscAmt IS NOT  NULL THEN TransactionManInvMiscAmt ELSE 0 END) AS Amount,  " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & "   AS EntryType, ClassID " _
                  & "    FROM TransactionTable " _
                  & " WHERE (TransactionManInvMiscAmt IS NOT NULL AND TransactionManInvMiscAmt<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "     " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")


                '-------------------------------------------------------------------------
                ' FIXED FEE UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT    " _
                  & "TransactionTable.TransactionID AS AcTransactionID ,  " _
                  & "ISNULL(TransactionTable.IncomeAccountID,'" & BQAccounting.cDefaultIncomeAccount & "') As AccountID,  " _
                  & "(CASE WHEN FixedFee IS NOT  NULL THEN FixedFee ELSE 0 END) AS Amount,  " _
                  & "InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_FixedFee & "   AS EntryType," _
                  & " ClassID    " _
                  & " FROM TransactionTable " _
                  & " WHERE (FixedFee IS NOT NULL AND FixedFee<>0) " _
                  & " AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' Main SERVICE TAX UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & "TransactionTable.TransactionID AS AcTransactionID,   " _
                  & "'" & BQAccounting.cMainServiceTax & "' As AccountID,   " _
                  & "ISNULL(mainservicetaxamt,0) AS Amount, " _
                  & "InvoiceDate,   " _
                  & BQAccounting.JournalEntryType.Sales_Item_Main_Stax & " AS EntryType,ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(MainServiceTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition)
                sbSQLCommand.Append(" UNION ALL")
                '-------------------------------------------------------------------------
                ' Main EXPENSES TAX UNION
                '-------------------------------------------------------------------------
                sbSQLCommand.Append(" SELECT   " _
                  & "TransactionTable.TransactionID AS AcTransactionID,   " _
                  & "'" & BQAccounting.cMainExpenseTax & "' As AccountID,    " _
                  & "isnull(mainexpensetaxamt, 0) AS Amount,   " _
                  & "InvoiceDate,   " _
                  & BQAccounting.JournalEntryType.Sales_Item_Main_Exptax & " AS EntryType,ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE ISNULL(MainExpenseTaxAmt,0)<>0 AND (ISNULL(TransactionTable.IsDraft, 0)<>-1) " _
                  & "    " _
                  & sWhereCondition)

                ' SS joins back to TransactionTable as TT so the header totals can be read;
                ' grouping by AcTransactionID and TT.ClassID gives one parent row per invoice and
                ' class.
                sbSQLCommand.Append(" ) SS " _
                   & "INNER JOIN TransactionTable TT ON SS.AcTransactionID=TT.TransactionID Group By AcTransactionID,TT.ClassID ")
                sbSQLCommand.Append(" ) AA")
                ' IsParent is part of the key, so the parent row never merges with a child line,
                ' even on the same account.
                sbSQLCommand.Append(" Group By AA.AcTransactionID, AA.AccountID,AA.ClassID, EntryType,IsParent")
            Else
                ' Jet form of the same select. It adds a NULL MasterRecordID column that the
                ' insert loop ignores, uses SWITCH where SQL uses CASE, and IIF(ISNULL(x), y, x)
                ' where SQL uses ISNULL(x, y). SWITCH returns Null when none of its conditions
                ' holds, which is what leaves the debit columns empty on child rows.
                sbSQLCommand.Append(" SELECT   '00000000-0000-0000-0000-000000000000' AS TransactionDetailID,")
                sbSQLCommand.Append("  AcTransactionID,  ")
                sbSQLCommand.Append("  NULL AS [MasterRecordID], ")
                sbSQLCommand.Append("  MAX(EntryType) AS [TransactionType], ")
                sbSQLCommand.Append("  (IsParent) AS ParentEntry, ")
                sbSQLCommand.Append("  AA.ClassID AS ClassID, MAX([InvoiceDate]) AS TransactionDate,  ")
                ' SWITCH pairs: the prepayment type gives '40199', a parent row gives its
                ' AccountID or cARAccount. No pair matches a child row, so it gets Null, as the
                ' SQL CASE does.
                sbSQLCommand.Append("  SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & ", '40199' ,MAX(IsParent) =-1,  ")
                sbSQLCommand.Append("  " & vbTab & "IIF( ISNULL(AccountID),'" & BQAccounting.cARAccount & "',AccountID)) ")
                sbSQLCommand.Append("  AS DebitAccountID, ")
                ' True as the last condition acts as the ELSE, so every child row gets its
                ' AccountID and prepayment and parent rows get Null.
                sbSQLCommand.Append("  SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " OR   MAX(IsParent) =-1, null ,True,  ")
                sbSQLCommand.Append("  AccountID) ")
                sbSQLCommand.Append("  AS CreditAccountID, ")
                ' DebitAmount follows the same SWITCH pattern: the group SUM for prepayment and
                ' parent rows, Null otherwise.
                sbSQLCommand.Append("  SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & ", SUM(Amount) ")
                sbSQLCommand.Append("  ,MAX(IsParent) =-1,   ")
                sbSQLCommand.Append("  " & vbTab & " SUM(Amount)) AS DebitAmount, ")
                ' Nested IIF for CreditAmount: Null for prepayment and parent rows, Null again for
                ' a child row without AccountID, otherwise the group SUM.
                sbSQLCommand.Append("  IIF(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " OR   MAX(IsParent) =-1, null ")
                sbSQLCommand.Append("  ,   ")
                sbSQLCommand.Append("  " & vbTab & "IIF( ISNULL(AccountID), NULL,SUM(Amount))) AS CreditAmount,  ")
                ' Same concatenation as the SQL ThisAccount. Each SWITCH is wrapped in
                ' IIF(ISNULL(...),'',...) because + with a Null operand yields Null in Jet, so a
                ' missing side must become '' before the two parts are joined.
                sbSQLCommand.Append("  IIF(ISNULL(SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & ", '40199' ,True,  ")
                sbSQLCommand.Append("  " & vbTab & "IIF(  ISNULL(AccountID), '" & BQAccounting.cARAccount _
                    & "'))),'',SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & ", '40199' ,True,  ")
                sbSQLCommand.Append("  " & vbTab & "IIF( ISNULL(AccountID), '" & BQAccounting.cARAccount _
                    & "')))+IIF(ISNULL(SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & ", null ,True,  ")
                sbSQLCommand.Append("  AccountID)),'',SWITCH(EntryType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & ", null ,True,  ")
                sbSQLCommand.Append("  AccountID)) AS ThisAccount, ")
                ' Now() stamps the local time, where the SQL branch uses GETDATE().
                sbSQLCommand.Append("  Now() AS LastUpdated  ")
                sbSQLCommand.Append("  FROM  ")
                sbSQLCommand.Append("  ( ")


                ' Jet time branch. FORMAT(...,"0.00") rounds the amount to two decimals and
                ' returns it as text, and the IIF guard turns a Null product into 0. The WHERE
                ' tests still compare the raw numeric columns.
                sbSQLCommand.Append("  SELECT  TimeEntry.TransactionID AS AcTransactionID,IIF((TimeEntry.IncomeAccountID IS NULL OR TimeEntry.IncomeAccountID = '') , " _
                & "  '" & BQAccounting.cDefaultIncomeAccount & "', TimeEntry.IncomeAccountID) AS AccountID,  " _
                & " FORMAT(IIF(ISNULL((TEBillRate*TEHours*WUD*TEBill*-1)),0,(TEBillRate*TEHours*WUD*TEBill*-1)),""0.00"") AS Amount, " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User_Time & " AS EntryType, 0 AS IsParent,TimeEntry.ClassID  " _
                  & " FROM TimeEntry" _
                  & " INNER JOIN TransactionTable ON TimeEntry.TransactionID = TransactionTable.TransactionID " _
                  & " WHERE (TimeEntry.TEBill <> 0) AND (TransactionManInv = 0) " _
                  & " AND (TimeEntry.TransactionID IS NOT NULL) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                  & sWhereCondition)
                ' Jet expense branch, the same tax-removing formula as in SQL, guarded against
                ' Null and formatted to two decimals.
                sbSQLCommand.Append("  UNION ALL       ")

                sbSQLCommand.Append("  SELECT  ExpenseLog.TransactionID AS AcTransactionID,IIF((ExpenseLog.IncomeAccountID IS NULL OR ExpenseLog.IncomeAccountID = '') , " _
                & "  '" & BQAccounting.cDefaultIncomeAccount & "',  ExpenseLog.IncomeAccountID) AS AccountID,  " _
                & " FORMAT(IIF(ISNULL((ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*ELBillable*-1),0,((ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*ELBillable*-1)),""0.00"") AS Amount, " _
                  & " InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User_Expense & " AS EntryType,  0,ExpenseLog.ClassID  " _
                  & " FROM ExpenseLog  " _
                  & " INNER JOIN TransactionTable ON ExpenseLog.TransactionID = TransactionTable.TransactionID " _
                  & " WHERE (ExpenseLog.ELBillable <> 0) AND (ExpenseLog.TransactionID IS NOT NULL) AND (TransactionManInv = 0) " _
                  & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                  & sWhereCondition)
                ' Jet non-item branch: ServiceAmt minus FixedFee with Null treated as 0, on
                ' invoices with no TimeEntry row.
                sbSQLCommand.Append("  UNION ALL           ")

                'changed on 2010 01 09
                sbSQLCommand.Append("  SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID)" _
                & " As AccountID, " _
                & "(IIF(ISNULL(ServiceAmt),0,ServiceAmt)-IIF(ISNULL(FixedFee),0,FixedFee)) AS Amount,      InvoiceDate, " _
                & BQAccounting.JournalEntryType.Sales_Item_NonItem & " AS EntryType, 0,TransactionTable.ClassID  " _
                & " FROM (TransactionTable LEFT JOIN TimeEntry     ON TransactionTable.TransactionID = TimeEntry.TransactionID)     ")
                sbSQLCommand.Append("  WHERE  ")

                ' First ORed group: non-zero service or expense and a non-zero service-minus-fee
                ' value; sWhereCondition is repeated in each group so the scope binds both.
                sbSQLCommand.Append("  ((TimeEntry.TransactionID IS NULL) " _
                    & sWhereCondition _
                    & "  AND (TransactionTable.PayID IS NULL) " _
                    & " AND (TransactionManInv = 0)   " _
                    & " AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)<>0 OR IIF(ISNULL(ExpAmt),0,ExpAmt)<>0) " _
                    & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1) " _
                    & "  AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)-IIF(ISNULL(FixedFee),0,FixedFee)) <> 0 " _
                & "  )  ")
                sbSQLCommand.Append("  OR  ")
                ' Second ORed group: all of service, expense and service-minus-fee are zero,
                ' giving a zero-amount line for such an invoice.
                sbSQLCommand.Append("  ((TimeEntry.TransactionID IS NULL)  " _
                  & sWhereCondition _
                  & "   AND (TransactionTable.PayID IS NULL) " _
                  & " AND (TransactionManInv = 0)   " _
                  & " AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)=0) AND IIF(ISNULL(ExpAmt),0,ExpAmt)=0 " _
                  & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1) " _
                  & "  AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)-IIF(ISNULL(FixedFee),0,FixedFee)) = 0 )    " _
                )

                ' Jet only-expenses branch: header ExpAmt for invoices without ExpenseLog rows and
                ' without PayID.
                sbSQLCommand.Append("  UNION ALL           ")

                sbSQLCommand.Append("  SELECT  TransactionTable.TransactionID AS AcTransactionID, " _
                    & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID)" _
                    & " As AccountID, " _
                    & "  IIF(ISNULL(ExpAmt),0,ExpAmt) AS Amount,      InvoiceDate, " _
                    & BQAccounting.JournalEntryType.Sales_Item_OnlyExpenses & " AS EntryType,  0,TransactionTable.ClassID  " _
                    & " FROM (TransactionTable LEFT JOIN ExpenseLog     ON TransactionTable.TransactionID = ExpenseLog.TransactionID)    " _
                    & "WHERE (ExpenseLog.TransactionID IS NULL) " _
                    & " AND (TransactionTable.PayID IS NULL) " _
                    & " AND (TransactionManInv = 0)   " _
                    & " AND IIF(ISNULL(ExpAmt),0,ExpAmt)<>0 " _
                    & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1) " _
                    & "       " _
                    & sWhereCondition
                      )
                ' Jet only-services branch: time rows with TEBillStatus 'P' are aggregated first,
                ' and ServiceAmt is posted when their TEBill sum is zero and the count is above
                ' zero.
                sbSQLCommand.Append("  UNION ALL           ")

                '2010-05-24
                sbSQLCommand.Append("  SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID)" _
                & " As AccountID, " _
                                    & " (IIF(ISNULL(ServiceAmt),0,ServiceAmt))  AS Amount,   " _
                                    & "InvoiceDate, " _
                                    & BQAccounting.JournalEntryType.Sales_Item_OnlyServices & " AS EntryType, 0,TransactionTable.ClassID " _
                                    & "    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                                    & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(TEBill) as TEBillx " & vbTab & "  " & vbTab _
                                    & "FROM TimeEntry " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND TEBillStatus='P'  " & vbTab _
                                    & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") TimeEntry " _
                                    & "  ON TransactionTable.TransactionID = TimeEntry.TransactionID  ) " _
                                    & "   WHERE (NOT TimeEntry.TransactionID IS NULL) " _
                                    & " AND TimeEntry.TEBillx=0 AND TimeEntry.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                                    & " AND (TransactionManInv = 0) " _
                                    & " AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)<>0) " _
                                    & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1) " _
                                    & "     " _
                                    & sWhereCondition)

                ' Jet counterpart on ExpenseLog rows with ELBilled 'P', posting ExpAmt under
                ' Sales_Item_OnlyServices like the SQL branch.
                sbSQLCommand.Append("  UNION ALL           ")

                sbSQLCommand.Append("  SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID)" _
                & " As AccountID, " _
                                    & "  (IIF(ISNULL(ExpAmt),0,ExpAmt))  AS Amount,   " _
                                    & "InvoiceDate, " _
                                    & BQAccounting.JournalEntryType.Sales_Item_OnlyServices & " AS EntryType,  0,TransactionTable.ClassID " _
                                    & "    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                                    & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(ELBillable) as TEBillx " & vbTab & "  " & vbTab _
                                    & "FROM ExpenseLog " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND ELBilled='P'  " & vbTab _
                                    & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") ExpenseLog " _
                                    & "  ON TransactionTable.TransactionID = ExpenseLog.TransactionID  ) " _
                                    & "   WHERE (NOT ExpenseLog.TransactionID IS NULL) " _
                                    & " AND ExpenseLog.TEBillx=0 AND ExpenseLog.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                                    & " AND (TransactionManInv = 0) " _
                                    & " AND (IIF(ISNULL(ExpAmt),0,ExpAmt)<>0) " _
                                    & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1) " _
                                    & "      " _
                                    & sWhereCondition)

                ' Jet detail lines of manual invoices, first item-type group; PercentComplete
                ' scaling as in SQL, and a Null PercentComplete counts as 0, meaning the full
                ' amount.
                sbSQLCommand.Append("  UNION ALL       ")

                ' FORMAT gives the two-decimal amount in the select list, while the WHERE rounds
                ' the same expression with Round(...,2) to drop lines worth zero; 0.004 rounds to
                ' 0.00 and is skipped.
                sbSQLCommand.Append("  SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                & "(IIF((ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '') ,  " _
                & "  '" & BQAccounting.cDefaultIncomeAccount & "', ManInvDetail.IncomeAccountID)) AS AccountID,  " _
                & "FORMAT(IIF(ISNULL((ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),0,(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),""0.00"") AS Amount, " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & " AS EntryType, 0,ManInvDetail.ClassID  " _
                  & "FROM ManInvDetail  " _
                  & "INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID  " _
                  & " WHERE (ManInvDetail.ManInvItemType = 1 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=0)) AND (TransactionManInv <> 0) " _
                  & " AND (Round(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)),2) <> 0) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                  & sWhereCondition)

                ' Second item-type group: type 0, or null with ExpFlag 1.
                sbSQLCommand.Append("  UNION ALL       ")

                sbSQLCommand.Append("  SELECT   TransactionTable.TransactionID AS AcTransactionID,  " _
                & "(IIF((ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '') , " _
                & "  '" & BQAccounting.cDefaultIncomeAccount & "',  ManInvDetail.IncomeAccountID)) AS AccountID,  " _
                & "FORMAT(IIF(ISNULL((ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),0,(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),""0.00"") AS Amount, " _
                  & "InvoiceDate, " _
                  & BQAccounting.JournalEntryType.Sales_Item_User & " AS EntryType, 0,ManInvDetail.ClassID " _
                  & "   FROM ManInvDetail  " _
                  & "INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID  " _
                  & " WHERE (ManInvDetail.ManInvItemType = 0 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=1)) AND (TransactionManInv <> 0) " _
                  & " AND (Round(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)),2) <> 0) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                  & sWhereCondition)

                ' Jet discount posts the positive TransactionInvDiscount to '40199', matching the
                ' SQL branch in AA.
                sbSQLCommand.Append("  UNION ALL       ")


                sbSQLCommand.Append("  SELECT  TransactionTable.TransactionID AS AcTransactionID, " _
                  & "'40199' As AccountID, " _
                  & " (IIF(TransactionInvDiscount IS NOT  NULL, TransactionInvDiscount, 0)) AS Amount,   " _
                  & "InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_DiscountUser & " AS EntryType, 0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE (TransactionInvDiscount IS NOT NULL AND TransactionInvDiscount<>0) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                & sWhereCondition)

                ' Jet service tax: IIF stands in for isnull both in the value and in the non-zero
                ' test.
                sbSQLCommand.Append("  UNION ALL       ")

                sbSQLCommand.Append("  SELECT    TransactionTable.TransactionID AS AcTransactionID,  '" & BQAccounting.cServiceTax & "' As AccountID,  " _
                  & "IIF(ISNULL(ServiceTaxAmt),0,ServiceTaxAmt) AS Amount,   " _
                  & "InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_Stax & " AS EntryType,  0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE IIF(ISNULL(ServiceTaxAmt),0,ServiceTaxAmt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                & sWhereCondition)

                ' Jet expense tax, one row per invoice with a non-zero ExpTaxAmt.
                sbSQLCommand.Append("  UNION ALL       ")

                sbSQLCommand.Append("  SELECT    TransactionTable.TransactionID AS AcTransactionID,  '" & BQAccounting.cExpenseTax & "' As AccountID,   " _
                  & "IIF(ISNULL(ExpTaxAmt),0,ExpTaxAmt) AS Amount,   " _
                  & "InvoiceDate,  " _
                  & BQAccounting.JournalEntryType.Sales_Item_Exptax & " AS EntryType, 0,TransactionTable.ClassID " _
                  & " FROM TransactionTable " _
                  & " WHERE IIF(ISNULL(ExpTaxAmt),0,ExpTaxAmt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                & sWhereCondition)


                ' Jet manual misc amount on the invoice income account under Sales_Item_User.
                sbSQLCommand.Append("  UNION ALL        ")


                sbSQLCommand.Append("  SELECT    TransactionTable.TransactionID AS AcTransactionID,   " _
                  & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeAccount & "',TransactionTable.IncomeAccountID) As AccountID,   " _
                & "(IIF(TransactionManInvMiscAmt IS NOT  NULL, TransactionManInvMiscAmt, 0)) AS Amount,  InvoiceDate, " _
                & BQAccounting.JournalEntryType.Sales_Item_User & " AS EntryType, 0,TransactionTable.ClassID    " _
                & " FROM TransactionTable " _
                & " WHERE (TransactionManInvMiscAmt IS NOT NULL AND TransactionManInvMiscAmt<>0) " _
                & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                & sWhereCondition)


                ' Jet fixed fee on the invoice income account under Sales_Item_FixedFee.
                sbSQLCommand.Append("  UNION ALL        ")
                sbSQLCommand.Append("  SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeAccount & "',TransactionTable.IncomeAccountID)  As AccountID,    " _
                & "(IIF(FixedFee IS NOT  NULL, FixedFee, 0)) AS Amount,  InvoiceDate, " _
                & BQAccounting.JournalEntryType.Sales_Item_FixedFee & " AS EntryType, 0,TransactionTable.ClassID    " _
                & " FROM TransactionTable " _
                & " WHERE (FixedFee IS NOT NULL AND FixedFee<>0) " _
                & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                & sWhereCondition)

                ' Jet main service tax, posted to the ccMainServiceTax constant; the main expense
                ' tax follows with ccMainExpenseTax.
                sbSQLCommand.Append("  UNION ALL       ")

                sbSQLCommand.Append("  SELECT    TransactionTable.TransactionID AS AcTransactionID, " _
                  & "'" & BQAccounting.ccMainServiceTax & "' As AccountID,  IIF(ISNULL(mainservicetaxamt),0,mainservicetaxamt) AS Amount, " _
                                    & "InvoiceDate,  " _
                                    & BQAccounting.JournalEntryType.Sales_Item_Main_Stax & " AS EntryType,    0,TransactionTable.ClassID " _
                                    & " FROM TransactionTable " _
                                    & " WHERE IIF(ISNULL(mainservicetaxamt),0,mainservicetaxamt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                                    & sWhereCondition)

                sbSQLCommand.Append("  UNION ALL       ")

                sbSQLCommand.Append("  SELECT   TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "'" & BQAccounting.ccMainExpenseTax & "' As AccountID,  IIF(ISNULL(mainexpensetaxamt), 0,mainexpensetaxamt) AS Amount,   InvoiceDate,  " _
                                    & BQAccounting.JournalEntryType.Sales_Item_Main_Exptax & " AS EntryType, 0,TransactionTable.ClassID " _
                                    & " FROM TransactionTable " _
                                    & " WHERE IIF(ISNULL(MainExpenseTaxAmt),0,MainExpenseTaxAmt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                                    & sWhereCondition)
                ' Jet parent row: AR account, bill amount plus applied payments plus applied
                ' retainer, each part guarded with IIF so a Null part counts as 0, then the latest
                ' SS date, Sales_Invoice and -1.
                sbSQLCommand.Append("  UNION ALL ")
                sbSQLCommand.Append("  SELECT  AcTransactionID, MAX(TT.ARAccountID)," _
                & "( IIF(ISNULL(MAX(TT.TransactionInvBillAmt)), 0,MAX(TT.TransactionInvBillAmt)) + IIF(ISNULL(MAX(TT.TransactionPayAmtApplied)), 0,MAX(TT.TransactionPayAmtApplied))  + IIF(ISNULL(MAX(TT.InvRetainerAmtApplied)), 0,MAX(TT.InvRetainerAmtApplied))" _
                & " ), ")
                sbSQLCommand.Append("  MAX(SS.InvoiceDate), " & BQAccounting.JournalEntryType.Sales_Invoice & ",  -1,TT.ClassID ")
                ' Jet SS. Several of its branches write EntryType as a bare number instead of an
                ' enum member; the parent select never reads SS.EntryType, so those numbers do not
                ' reach the output.
                sbSQLCommand.Append("  FROM ( ")
                ' The SS time and expense branches are written on one line each, with TimeEntry
                ' and ExpenseLog ClassID, which the parent ignores in favour of TT.ClassID.
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT TimeEntry.TransactionID AS AcTransactionID, (IIF((TimeEntry.IncomeAccountID IS NULL OR TimeEntry.IncomeAccountID = '') , '" & BQAccounting.cDefaultIncomeAccount & "',TimeEntry.IncomeAccountID)) AS AccountID,  FORMAT(IIF(ISNULL(TEBillRate*TEHours*WUD*TEBill*-1),0,(TEBillRate*TEHours*WUD*TEBill*-1)),""0.00"") AS Amount, InvoiceDate,12 AS EntryType,TimeEntry.ClassID   FROM TimeEntry  INNER JOIN TransactionTable ON TimeEntry.TransactionID = TransactionTable.TransactionID  WHERE (TimeEntry.TEBill <> 0) AND (TransactionManInv = 0)  AND (TimeEntry.TransactionID IS NOT NULL) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " & sWhereCondition)
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT  ExpenseLog.TransactionID AS AcTransactionID,  (IIF((ExpenseLog.IncomeAccountID IS NULL OR ExpenseLog.IncomeAccountID = '') ,   '" & BQAccounting.cDefaultIncomeAccount & "', ExpenseLog.IncomeAccountID)) AS AccountID,FORMAT(IIF(ISNULL(((ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*ELBillable*-1)),0,((ExpenseLog.ElchgAmt / (1 + ((ExpenseLog.ElTax1+ExpenseLog.ElTax2+ExpenseLog.ElTax3)/100)))*ELBillable*-1)),""0.00"") AS Amount,  InvoiceDate,12 AS EntryType,ExpenseLog.ClassID FROM ExpenseLog  INNER JOIN TransactionTable ON ExpenseLog.TransactionID = TransactionTable.TransactionID  WHERE (ExpenseLog.ELBillable <> 0) AND (ExpenseLog.TransactionID IS NOT NULL) AND (TransactionManInv = 0)  AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " & sWhereCondition)
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL           ")
                ' SS non-item branch; its WHERE follows in the next statements with the same two
                ' ORed groups as above.
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID)" _
                & " As AccountID, " _
                                    & " (IIF(ISNULL(ServiceAmt),0,ServiceAmt)-IIF(ISNULL(FixedFee),0,FixedFee)) AS Amount,      InvoiceDate," _
                                    & BQAccounting.JournalEntryType.Sales_Item_NonItem & " AS EntryType,TransactionTable.ClassID" _
                                    & " FROM (TransactionTable LEFT JOIN TimeEntry     ON TransactionTable.TransactionID = TimeEntry.TransactionID)     ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "WHERE  ")
                sbSQLCommand.Append("  " & vbTab & vbTab _
                                        & "((TimeEntry.TransactionID IS NULL) " & sWhereCondition & "  AND (TransactionTable.PayID IS NULL)  AND (TransactionManInv = 0)    AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)<>0 OR IIF(ISNULL(ExpAmt),0,ExpAmt)<>0)  AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)   AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)-IIF(ISNULL(FixedFee),0,FixedFee)) <> 0   )  ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "OR  ")
                sbSQLCommand.Append("  " & vbTab & vbTab _
                                        & "((TimeEntry.TransactionID IS NULL) " & sWhereCondition & " AND (TransactionTable.PayID IS NULL)  AND (TransactionManInv = 0)    AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)=0) AND IIF(ISNULL(ExpAmt),0,ExpAmt)=0  AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)   AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)-IIF(ISNULL(FixedFee),0,FixedFee)) = 0 )    ")

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL           ")

                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT   TransactionTable.TransactionID AS AcTransactionID, " _
                  & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID)" _
                & " As AccountID, " _
                & " IIF(ISNULL(ExpAmt),0,ExpAmt) AS Amount,      InvoiceDate," _
                & BQAccounting.JournalEntryType.Sales_Item_OnlyExpenses & " AS EntryType,TransactionTable.ClassID  " _
                & "FROM (TransactionTable LEFT JOIN ExpenseLog     ON TransactionTable.TransactionID = ExpenseLog.TransactionID)    WHERE (ExpenseLog.TransactionID IS NULL)  AND (TransactionTable.PayID IS NULL)  AND (TransactionManInv = 0)    AND IIF(ISNULL(ExpAmt),0,ExpAmt)<>0  AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)        " _
                & sWhereCondition
                           )
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL           ")

                'SERVICE
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID, IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID) As AccountID,   (IIF(ISNULL(ServiceAmt),0,ServiceAmt))  AS Amount,   InvoiceDate, " _
                                    & "12 AS EntryType,TransactionTable.ClassID FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                                    & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(TEBill) as TEBillx " & vbTab & "  " & vbTab _
                                    & "FROM TimeEntry " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND TEBillStatus='P'  " & vbTab _
                                    & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") TimeEntry   ON TransactionTable.TransactionID = TimeEntry.TransactionID  )    WHERE (NOT TimeEntry.TransactionID IS NULL) " _
                                    & " AND TimeEntry.TEBillx=0 AND TimeEntry.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                                    & " AND (TransactionManInv = 0) " _
                                    & " AND (IIF(ISNULL(ServiceAmt),0,ServiceAmt)<>0) " _
                                    & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                                    & sWhereCondition)

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL           ")

                'EXPENSES
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID, IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                                         & "'" & BQAccounting.cDefaultIncomeWithOutItemsAccount & "',TransactionTable.IncomeAccountID) As AccountID,   (IIF(ISNULL(ExpAmt),0,ExpAmt))  AS Amount,   InvoiceDate,12 AS EntryType,TransactionTable.ClassID    FROM   (  TransactionTable   LEFT JOIN   " & vbTab & "(" & vbTab & "  " & vbTab _
                                      & "SELECT TransactionID, count(TransactionID) as TransactionCount, sum(ELBillable) as TEBillx " & vbTab & "  " & vbTab _
                                      & "FROM ExpenseLog " & vbTab & "  " & vbTab & "WHERE " & vbTab & "NOT TransactionID IS NULL AND ELBilled='P'  " & vbTab _
                                      & "GROUP BY TransactionID " & vbTab & "  " & vbTab & ") ExpenseLog   ON TransactionTable.TransactionID = ExpenseLog.TransactionID  )    WHERE (NOT ExpenseLog.TransactionID IS NULL) " _
                                      & " AND ExpenseLog.TEBillx=0 AND ExpenseLog.TransactionCount>0 AND (TransactionTable.PayID IS NULL) " _
                                      & " AND (TransactionManInv = 0) " _
                                      & " AND (IIF(ISNULL(ExpAmt),0,ExpAmt)<>0) " _
                                      & " AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                                       & sWhereCondition)
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")

                'item
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID,   " _
                                  & "(IIF((ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '')  , " _
                                  & "'" & BQAccounting.cDefaultIncomeAccount & "', ManInvDetail.IncomeAccountID)) " _
                                  & "AS AccountID,  " _
                  & "FORMAT(IIF(ISNULL((ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),0,(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),""0.00"") AS Amount, InvoiceDate,12 AS EntryType,ManInvDetail.ClassID " _
                                & "FROM ManInvDetail" _
                                & " INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID   WHERE (ManInvDetail.ManInvItemType = 1 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=0)) AND (TransactionManInv <> 0) " _
                                & " AND (Round(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)),2) <> 0) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                                & sWhereCondition)
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")

                'item
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                                  & "(IIF((ManInvDetail.IncomeAccountID IS NULL OR ManInvDetail.IncomeAccountID = '')     , " _
                                  & "'" & BQAccounting.cDefaultIncomeAccount & "', ManInvDetail.IncomeAccountID)) " _
                                  & "AS AccountID,  " _
                  & "FORMAT(IIF(ISNULL((ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),0,(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)))),""0.00"") AS Amount, InvoiceDate,12 AS EntryType,ManInvDetail.ClassID  " _
                                & "FROM ManInvDetail" _
                                & " INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID   WHERE (ManInvDetail.ManInvItemType = 0 or (ManInvDetail.ManInvItemType is null and ManInvDetail.ExpFlag=1)) AND (TransactionManInv <> 0) " _
                                & " AND (Round(ManInvDetailAmt * (IIF((IIF(ISNULL(ManInvDetail.PercentComplete),0,ManInvDetail.PercentComplete)<>0), (ManInvDetail.PercentComplete/100), 1)),2) <> 0) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                                & sWhereCondition)
                ' Negated discount, as in the SQL SS; it has no effect on the parent amount.
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")

                'DISCOUNT  '2011-01-27
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID, '40199'  As AccountID, " _
                                   & "(IIF(TransactionInvDiscount IS NOT  NULL, -TransactionInvDiscount, 0)) AS Amount,   " _
                                   & "InvoiceDate, " _
                                   & "11 AS EntryType,TransactionTable.ClassID " _
                                   & "FROM TransactionTable " _
                                   & " WHERE (TransactionInvDiscount IS NOT NULL AND TransactionInvDiscount<>0) AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                                   & sWhereCondition)

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")

                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "'" & BQAccounting.cServiceTax & "' As AccountID, " _
                  & "IIF(ISNULL(ServiceTaxAmt),0,ServiceTaxAmt) AS Amount,   " _
                  & "InvoiceDate, " _
                  & "25 AS EntryType,TransactionTable.ClassID " _
                  & "FROM TransactionTable " _
                  & " WHERE IIF(ISNULL(ServiceTaxAmt),0,ServiceTaxAmt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                  & sWhereCondition)

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT   TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "'" & BQAccounting.cExpenseTax & "' As AccountID,  " _
                  & "IIF(ISNULL(ExpTaxAmt),0,ExpTaxAmt) AS Amount,   " _
                  & "InvoiceDate, " _
                  & "26 AS EntryType,TransactionTable.ClassID " _
                  & "FROM TransactionTable " _
                  & " WHERE IIF(ISNULL(ExpTaxAmt),0,ExpTaxAmt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                  & sWhereCondition)

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL        ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeAccount & "',TransactionTable.IncomeAccountID)  As AccountID, (IIF(TransactionManInvMiscAmt IS NOT  NULL, TransactionManInvMiscAmt, 0)) AS Amount,  InvoiceDate," _
                & "12 AS EntryType,TransactionTable.ClassID  " _
                & "FROM TransactionTable " _
                & " WHERE (TransactionManInvMiscAmt IS NOT NULL AND TransactionManInvMiscAmt<>0)  AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)       " _
                & sWhereCondition)

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL        ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "IIF(ISNULL(TransactionTable.IncomeAccountID )," _
                & "'" & BQAccounting.cDefaultIncomeAccount & "',TransactionTable.IncomeAccountID)  As AccountID, (IIF(FixedFee IS NOT  NULL, FixedFee, 0)) AS Amount,  InvoiceDate, " _
                                & "42 AS EntryType,TransactionTable.ClassID " _
                                & "FROM TransactionTable " _
                                & " WHERE (FixedFee IS NOT NULL AND FixedFee<>0)  AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1) " _
                                & sWhereCondition)

                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID,  " _
                  & "'" & BQAccounting.ccMainServiceTax & "' As AccountID, IIF(ISNULL(mainservicetaxamt),0,mainservicetaxamt) AS Amount, InvoiceDate,  " _
                                & "27 AS EntryType,TransactionTable.ClassID " _
                                & "FROM TransactionTable " _
                                & " WHERE IIF(ISNULL(mainservicetaxamt),0,mainservicetaxamt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                                & sWhereCondition)
                sbSQLCommand.Append("  " & vbTab & vbTab & "UNION ALL       ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "SELECT    TransactionTable.TransactionID AS AcTransactionID, " _
                  & "'" & BQAccounting.ccMainExpenseTax & "' As AccountID, IIF(ISNULL(mainexpensetaxamt), 0,mainexpensetaxamt) AS Amount,   InvoiceDate,  " _
                                & "29 AS EntryType,TransactionTable.ClassID " _
                                & "FROM TransactionTable " _
                                & " WHERE IIF(ISNULL(MainExpenseTaxAmt),0,MainExpenseTaxAmt)<>0 AND (IIF(ISNULL(TransactionTable.IsDraft), 0,TransactionTable.IsDraft)<>-1)      " _
                                & sWhereCondition)
                ' Close SS and join TransactionTable as TT to read the header totals for the
                ' parent row.
                sbSQLCommand.Append("  " & vbTab & vbTab & ") SS  ")
                sbSQLCommand.Append("  " & vbTab & vbTab & "INNER JOIN TransactionTable TT ON SS.AcTransactionID=TT.TransactionID ")
                ' One parent row per invoice and class.
                sbSQLCommand.Append("  " & vbTab & vbTab & "Group By AcTransactionID,TT.ClassID ")
                sbSQLCommand.Append("  ) AA ")
                ' Same grouping key as the SQL branch.
                sbSQLCommand.Append("  Group By AA.AcTransactionID, AA.AccountID, AA.ClassID,EntryType,IsParent ")
            End If

            ' Forms the count query: the generated select is appended, the prefix is inserted in
            ' front with Insert(0, ...), and the ON/WHERE suffix closes it.
            sbSQLCountCommand.Append(sbSQLCommand)
            sbSQLCountCommand.Insert(0, sSQLCommandInsertPart)
            sbSQLCountCommand.Append(sSQLCommandFromPart)
            '----------------------------------------------------------------------
            'we check if the items sold has already been installed into the AR:
            '----------------------------------------------------------------------
            Dim lCount1 As Integer = 0
            ' lCount2 is the number of stored rows linked to the invoice; lCount1 is how many
            ' stored rows line up with a generated row. Both stay 0 outside single-invoice mode.
            Dim lCount2 As Integer = 0
            ' The check runs only for a single invoice; in list or all-records mode both counts
            ' stay 0, which forces the rebuild below. The match count is skipped when nothing is
            ' stored, since it could only be 0.
            If Not pAllRecords _
            AndAlso pTransactionID <> "" Then
                lCount2 = Convert.ToInt32(gf_ExecuteQueryScalar(sSQLInvCheckTDInsert, Nothing, False))
                If lCount2 > 0 Then
                    'we get the number of entries in the AR for the concerned InvoiceID:
                    lCount1 = Convert.ToInt32(gf_ExecuteQueryScalar(sbSQLCountCommand.ToString, Nothing, False))
                End If
            End If

            sbSQLCountCommand.Clear()
            sbSQLCountCommand.Append(sbSQLCommand)
            '----------------------------------------------------------------------
            'we check cie if nb of entries are the same in Select Union for TD
            'or if we have already entries in TD table:
            '----------------------------------------------------------------------
            Dim dt2Check As DataTable = gf_GetDataTable(sbSQLCommand.ToString, _cnGlobalBQAccounting)
            ' dt2Check holds the generated journal rows; it is the third count and also the source
            ' of the insert loop.
            Dim lNbEntries2Check As Integer = 0
            If Not dt2Check Is Nothing _
            AndAlso dt2Check.Rows.Count > 0 Then
                lNbEntries2Check = dt2Check.Rows.Count
            End If
            ' Rebuild unless all three numbers agree and are non-zero. Example: 5 stored, 5
            ' matching and 5 generated skips every step below, so the stored rows and ratios stay
            ' as they are; 5 stored with 4 matching, or 5 stored with 6 generated, rebuilds. A
            ' stored row the select does not produce, such as the balancing row added below,
            ' raises lCount2 alone, so an invoice holding one is rebuilt on each call.
            If lCount1 <> lCount2 Or lCount2 = 0 Or lNbEntries2Check <> lCount2 Then
                ' Only single-invoice mode clears the invoice's stored rows before inserting; in
                ' list and all-records mode the rows are added without clearing.
                If pTransactionID <> "" Then
                    'we delete the related record in AR
                    DeleteARTransactionDetail(pTransactionID, Nothing)
                End If

                '----------------------------------------------------------------------
                'we use an AccessDataAdapter to insert the Data for cieved Invoices
                '----------------------------------------------------------------------

                Dim sSQLDA As String = "SELECT *  FROM ARTransactionDetails WHERE 1=2;"
                ' WHERE 1=2 returns no rows, so Fill loads only the ARTransactionDetails column
                ' layout into dt. The command builder derives an INSERT from this select, and
                ' Update later sends one INSERT per row added in the loop.
                Dim objDataAdapter As New OleDbDataAdapter(sSQLDA, _cnGlobalBQAccounting)
                Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(objDataAdapter)
                cb.ConflictOption = ConflictOption.OverwriteChanges
                Dim dt As New DataTable
                objDataAdapter.Fill(dt)
                dt.AcceptChanges()

                Dim dr As DataRow

                ' Each generated row becomes one stored row with a new GUID key; the select's
                ' placeholder TransactionDetailID and Jet's MasterRecordID are not copied. Every
                ' row starts as non-adjustment and not top, with CashRatio 1; the ratio statements
                ' below overwrite CashRatio and IsTopRow on child rows in scope.
                For Each row As DataRow In dt2Check.Rows
                    dr = dt.NewRow()
                    dr("TransactionDetailID") = Guid.NewGuid
                    dr("LinkedRecordID") = row("AcTransactionID")
                    dr("TransactionType") = row("TransactionType")
                    ' ParentEntry is -1 for the invoice row and 0 for lines; a DBNull is stored as
                    ' 0.
                    dr("IsParent") = IIf(IsDBNull(row("ParentEntry")), 0, row("ParentEntry"))
                    dr("ClassID") = row("ClassID")
                    dr("TransactionDate") = row("TransactionDate")
                    dr("DebitAccountID") = row("DebitAccountID")
                    dr("CreditAccountID") = row("CreditAccountID")
                    dr("DebitAmount") = row("DebitAmount")
                    dr("CreditAmount") = row("CreditAmount")
                    dr("ThisAccountID") = row("ThisAccount")
                    dr("LastUpdated") = row("LastUpdated")
                    dr("IsAdjustment") = 0
                    dr("IsTopRow") = 0
                    dr("CashRatio") = 1
                    dt.Rows.Add(dr)
                Next

                ' All inserts go out in this single call on the shared connection.
                objDataAdapter.Update(dt)

                '-----------------------------------------------------------------------
                ' Now we determine and insert into the payment and apply to payments:
                ' (TD / CreditAccountID is ok per item of ARTDetails LinkedtransactionID is ok)
                '-----------------------------------------------------------------------
                If Not pAllRecords Then
                    ' Payments are handled after the invoice rows and before balancing, so
                    ' anything that call writes for these invoices is present when the balancing
                    ' and ratio statements read ARTransactionDetails. In all-records mode this
                    ' step is left out.
                    InsertPaymentsIntoAR(pTransactionID, False, True, pTransactionListIDs, False)
                End If
                '-----------------------------------------------------------------------
                'we group entries in ARTD to create a single entry with total amount:
                '-----------------------------------------------------------------------
                Try
                ' On Jet the grouped rows are written to ARTDTemp first and copied over
                ' afterwards, so the INSERT never reads and writes ARTransactionDetails in the
                ' same statement. SELECT INTO with WHERE 1=2 copies only the column layout; the
                ' ALTER gives TransactionDetailID a GenGUID() default because the Jet INSERT below
                ' leaves that column out.
                If _gs_DataProvider = "JET" Then 'in case of JET we use a temp table
                    gf_ExecuteQuery("SELECT * INTO ARTDTemp FROM ArTransactionDetails WHERE 1=2;", Nothing, 90)
                    gf_ExecuteQuery("ALTER TABLE ARTDTemp Alter COLUMN TransactionDetailID GUID NOT NULL DEFAULT GenGUID()", Nothing, 90)
                End If
                sbSQLCommand.Clear()
                ' The SQL Server column list names TransactionDetailID and fills it with NewID();
                ' the Jet list starts at LinkedRecordID and relies on the default just added.
                If _gs_DataProvider = "JET" Then
                    sbSQLCommand.Append(" INSERT INTO ARTDTemp ")
                    sbSQLCommand.Append(" ( ")
                Else
                    sbSQLCommand.Append(" INSERT INTO ARTransactionDetails ")
                    sbSQLCommand.Append(" ([TransactionDetailID], ")
                End If
                sbSQLCommand.Append(" [LinkedRecordID],[MasterRecordID],[TransactionType],[ClassID],[TransactionDate],[DebitAccountID],[CreditAccountID]," _
                    & "[DebitAmount],[CreditAmount], [ThisAccountID],[LastUpdated],[IsAdjustment],[isParent],[CashRatio],[isTopRow])")
                sbSQLCommand.Append(" SELECT ")
                ' Both branches append the same NewID(), so only the provider decides.
                If pAllRecords Then
                    If _gs_DataProvider = "SQL" Then
                        sbSQLCommand.Append(" NewID(), ")
                    End If
                Else
                    If _gs_DataProvider = "SQL" Then
                        sbSQLCommand.Append(" NewID(), ")
                    End If
                End If
                'NB: Changed from MAX() to performance / longer time
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' LinkedRecordID is a grouping column, so MAX returns its one value; the GUID
                    ' is turned into text for the aggregate and written back into the column in
                    ' that form.
                    sbSQLCommand.Append(" MAX(CONVERT(VARCHAR(MAX), [LinkedRecordID])),MAX(CONVERT(VARCHAR(40), [MasterRecordID]))")
                Else

                    sbSQLCommand.Append(" MAX(CSTR(IIF(ISNULL(LinkedRecordID),'', LinkedRecordID))),MAX(CSTR(IIF(ISNULL(MasterRecordID),'', MasterRecordID)))")
                End If
                ' Values line up with the column list: Sales_Invoice, class, latest date, NULL
                ' debit account, then the income account as credit account, NULL debit amount, the
                ' imbalance as CreditAmount, the income account again as ThisAccountID, latest
                ' LastUpdated, IsAdjustment -1, isParent 0, CashRatio 1, isTopRow 0.
                sbSQLCommand.Append("," & BQAccounting.JournalEntryType.Sales_Invoice & ",TT.ClassID,MAX(ARTD.[TransactionDate]),NULL,")
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' Example: stored debits 1150.00 and credits 1000.00 + 149.99 give a credit of
                    ' 0.01 to the invoice income account, or cDefaultIncomeAccount when it has
                    ' none. If credits exceed debits the value is negative, e.g. -0.01.
                    sbSQLCommand.Append("ISNULL( TT.IncomeAccountID, '" & cDefaultIncomeAccount & "'),NULL,SUM(DebitAmount)- SUM(CreditAmount),ISNULL( TT.IncomeAccountID, '" & cDefaultIncomeAccount & "'),MAX(ARTD.[LastUpdated]),-1,0,1,0")
                Else
                    sbSQLCommand.Append("IIF(ISNULL( TT.IncomeAccountID), '" & cDefaultIncomeAccount & "',TT.IncomeAccountID),NULL,SUM(DebitAmount)- SUM(CreditAmount),IIF(ISNULL( TT.IncomeAccountID), '" & cDefaultIncomeAccount & "',TT.IncomeAccountID),MAX(ARTD.[LastUpdated]),-1,0,1,0")
                End If

                sbSQLCommand.Append(" FROM ARTransactionDetails ARTD ")
                ' Only invoices without a PayID are balanced, and the filter's TransactionTable.
                ' prefix is rewritten to TT. to match the alias. All stored rows linked to the
                ' invoice take part in the sums.
                sbSQLCommand.Append(" INNER JOIN TransactionTable TT ON ARTD.LinkedRecordID=TT.TransactionID WHERE  TT.PayID IS NULL " &
                   sWhereCondition.Replace("TransactionTable.", "TT.")) 'NEW IN THE WHERE CONDITION

                ' ClassID and IncomeAccountID come from the joined TransactionTable row, so for
                ' one invoice they add no further split.
                sbSQLCommand.Append(" GROUP BY LinkedRecordID,TT.ClassID,TT.IncomeAccountID")
                ' Balanced invoices get no row; a group whose debit or credit sum is NULL also
                ' yields none, since the difference is then NULL.
                sbSQLCommand.Append(" HAVING SUM(DebitAmount)- SUM(CreditAmount)<>0;")

                gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)

                If _gs_DataProvider = "JET" Then 'in case of JET we use a temp table
                    ' SELECT * copies by column position; ARTDTemp was made by SELECT * INTO from
                    ' this table, so the layouts line up.
                    gf_ExecuteQuery("INSERT INTO ARTransactionDetails SELECT * FROM ARTDTemp;", Nothing, 90)
                End If
                Finally
                    ' Runs even when the grouped insert fails, so ARTDTemp does not stay behind to
                    ' make the next SELECT INTO fail.
                    If _gs_DataProvider = "JET" Then
                        gf_ExecuteQuery("DROP TABLE ARTDTemp;", Nothing, 90)
                    End If
                End Try
                'NOW WE NEED TO UPDATE ALL CASH RATIOS AND TOP ROW FOR THE TRANSACTIONS
                ' WHERE A PAYMENT WERE DONE:
                'I- first the simplest way (sql):
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' CashRatio of each child line is its CreditAmount over the invoice's
                    ' receivable amount InvAmount, so an invoice's ratios add up to about 1.
                    ' InvAmount sums DebitAmount of parent rows of the listed types plus
                    ' prepayment rows that have a debit account. Example: InvAmount 1150 with
                    ' credits 1000 and 150 gives 0.869565 and 0.130435. An InvAmount of 0 divides
                    ' by 1, so the ratio then equals the credit.
                    sbSQLCommand.Clear()
                    'we update cash ratio):
                    sbSQLCommand.Append(" UPDATE ARTransactionDetails SET CashRatio = Ratio ")
                    sbSQLCommand.Append("  FROM ARTransactionDetails ")
                    sbSQLCommand.Append("  INNER JOIN ")
                    sbSQLCommand.Append("  ( ")
                    sbSQLCommand.Append("  SELECT   ")
                    ' CONVERT to DECIMAL(18,6) makes the division keep six decimal places; a NULL
                    ' CreditAmount gives a NULL ratio.
                    sbSQLCommand.Append("  ARTDInv.InvAmount,CONVERT(DECIMAL(18,6),ARTD.CreditAmount)/(CASE WHEN ARTDInv.InvAmount=0 THEN 1 ELSE ARTDInv.InvAmount END) as Ratio, ")
                    sbSQLCommand.Append("  ARTD.TransactionDetailID, ARTD.LinkedRecordID ")
                    sbSQLCommand.Append("  FROM ARTransactionDetails ARTD ")
                    sbSQLCommand.Append("  INNER JOIN ")
                    sbSQLCommand.Append("  ( ")
                    sbSQLCommand.Append("  SELECT LinkedRecordID,  ")
                    sbSQLCommand.Append("  SUM(ISNULL(DebitAmount,0)) as InvAmount  ")
                    sbSQLCommand.Append("  FROM ARTransactiondetails  ")
                    ' This subquery scans all invoices; the join to the in-scope ARTD rows narrows
                    ' it.
                    sbSQLCommand.Append("  WHERE ((isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Sales_Invoice & ") OR (TransactionType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " and DebitAccountID IS NOT NULL)  OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Inventory_Sales_Taxes & ") ")
                    sbSQLCommand.Append("  OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Item_Sale_Revenue & ") OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Expense & ")) ")
                    sbSQLCommand.Append("  GROUP BY LinkedRecordID ")
                    sbSQLCommand.Append("  )  ARTDInv ")
                    sbSQLCommand.Append("  ON ARTD.LinkedRecordID = ARTDInv.LinkedRecordID ")
                    sbSQLCommand.Append("   ")
                    ' Only child rows are updated, leaving out the Inventory_Purchase_Tax and
                    ' prepayment types. The balancing row inserted above is a child row of type
                    ' Sales_Invoice, so it also gets a ratio, e.g. 0.01/1150.
                    sbSQLCommand.Append("  WHERE ARTD.isParent = 0 and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " " _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G ")
                    sbSQLCommand.Append("  ON ARTransactionDetails.TransactionDetailID = G.TransactionDetailID;")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    ' One child row per invoice is marked as top row: the one whose
                    ' TransactionDetailID, taken as text, is smallest among its child rows of the
                    ' four listed types. The choice is arbitrary but repeatable, and the top row
                    ' later absorbs the rounding gap.
                    sbSQLCommand.Append("UPDATE ARTransactionDetails SET IsTopRow = TopRow ")
                    sbSQLCommand.Append("  FROM ARTransactionDetails ")
                    sbSQLCommand.Append("  INNER JOIN ")
                    sbSQLCommand.Append("  ( ")
                    sbSQLCommand.Append("  SELECT   ")
                    sbSQLCommand.Append("  -1 AS TopRow, ")
                    sbSQLCommand.Append("  ARTD.TransactionDetailID, ARTD.LinkedRecordID ")
                    sbSQLCommand.Append("  FROM ARTransactionDetails ARTD ")
                    sbSQLCommand.Append("  INNER JOIN ")
                    sbSQLCommand.Append("  ( ")
                    ' The GUID is converted to NVARCHAR so MIN can compare it as text; the join
                    ' back compares that text with the GUID column.
                    sbSQLCommand.Append("  SELECT MIN(CONVERT(NVARCHAR(40),TransactionDetailID)) as minTransactionDetailID ")
                    sbSQLCommand.Append(" FROM ARTransactionDetails WHERE (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Sales_Invoice & ") OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Inventory_Sales_Taxes & ")")
                    sbSQLCommand.Append(" OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Item_Sale_Revenue & ") OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Expense & ") ")
                    sbSQLCommand.Append("  GROUP BY LinkedRecordID ")
                    sbSQLCommand.Append("  ) FR ")
                    sbSQLCommand.Append("  ON ARTD.TransactionDetailID = FR.minTransactionDetailID ")
                    sbSQLCommand.Append("  WHERE ARTD.isParent = 0 and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " " _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G ")
                    sbSQLCommand.Append("  ON ARTransactionDetails.TransactionDetailID = G.TransactionDetailID;")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    ' Child rows the marking did not reach and that hold NULL get 0; rows from the
                    ' insert loop already hold 0.
                    sbSQLCommand.Append(" UPDATE ARTransactionDetails SET isTopRow = 0 WHERE IsTopRow IS NULL and isParent = 0 and TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "LinkedRecordID"))
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)

                    'we repartition the amount in case there are discrepencies:
                    sbSQLCommand.Clear()
                    ' CashRatioDiff is 1 minus the sum of an invoice's child ratios and is added
                    ' to its top row. Example: three lines at 0.333333 sum to 0.999999, so the top
                    ' row becomes 0.333334 and the invoice totals exactly 1. An invoice without a
                    ' top row is left as it is.
                    sbSQLCommand.Append(" UPDATE ARTransactionDetails SET CashRatio = CalcRatio ")
                    sbSQLCommand.Append("  FROM ARTransactionDetails  ")
                    sbSQLCommand.Append("  INNER JOIN ")
                    sbSQLCommand.Append("  ( ")
                    sbSQLCommand.Append("  SELECT TransactionDetailID, isTopRow, ")
                    sbSQLCommand.Append("  CashRatio + ISNULL(CashRatioDiff,0) as CalcRatio ")
                    sbSQLCommand.Append("  FROM ArTransactionDetails ARTD ")
                    sbSQLCommand.Append("  INNER JOIN ")
                    sbSQLCommand.Append("  (SELECT LinkedRecordID, 1-SUM(CashRatio) as CashRatioDiff ")
                    sbSQLCommand.Append("  FROM ARTransactionDetails ")
                    sbSQLCommand.Append("  WHERE isParent = 0 and ARTransactionDetails.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTransactionDetails.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied)
                    sbSQLCommand.Append("  GROUP BY LinkedRecordID) R ")
                    sbSQLCommand.Append("  ON ARTD.LinkedRecordID = R.LinkedRecordID ")
                    ' isTopRow = -1 picks the row to adjust, and CashRatioDiff <> 0 skips invoices
                    ' that already total 1.
                    sbSQLCommand.Append("  WHERE isTopRow = -1 and CashRatioDiff<>0  " & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G ")
                    sbSQLCommand.Append("  On ARTransactionDetails.TransactionDetailID = G.TransactionDetailID;")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                Else
                    'II) now for Access sql:
                    '2010-10-24
                    'A) IMPORTANT: WE USE A TEMP TABLE AS WE GOT PBM WITH SUBQUERIES IN A FROM (ERROR CONCERNING PERMISSIONS)
                    sbSQLCommand.Clear()
                    ' SELECT ... INTO with WHERE 1=2 creates ARTransactionDetailsTemp1 with the
                    ' result's columns and no rows; the INSERT that follows fills it, the UPDATE
                    ' joins it back, and the table is dropped. The same create, fill, update, drop
                    ' sequence repeats for IsTopRow and for the rebalance, and each drop must run
                    ' before the next create because all three share the table name.
                    sbSQLCommand.Append("  SELECT TransactionDetailID, Ratio INTO ARTransactionDetailsTemp1 FROM ( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT   ")
                    ' CDBL forces floating-point division. Unlike the SQL branch, a Null
                    ' CreditAmount counts as 0, so its ratio is 0 rather than Null.
                    sbSQLCommand.Append("  " & vbTab & "ARTDInv.InvAmount,CDBL(IIF(ISNULL(ARTD.CreditAmount),0,ARTD.CreditAmount))/(IIF(ARTDInv.InvAmount=0, 1, ARTDInv.InvAmount)) as Ratio, ")
                    sbSQLCommand.Append("  " & vbTab & "ARTD.TransactionDetailID, ARTD.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails ARTD ")
                    sbSQLCommand.Append("  " & vbTab & "INNER JOIN ")
                    sbSQLCommand.Append("  " & vbTab & "( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT LinkedRecordID,  ")
                    sbSQLCommand.Append("  " & vbTab & "SUM(IIF(ISNULL(debitamount),0,debitamount)) as InvAmount  ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactiondetails  ")
                    sbSQLCommand.Append(vbTab & "WHERE ((isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Sales_Invoice & ") OR (TransactionType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " and DebitAccountID IS NOT NULL) OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Inventory_Sales_Taxes & ") ")
                    sbSQLCommand.Append("   OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Item_Sale_Revenue & ") OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Expense & ")) ")
                    sbSQLCommand.Append("  " & vbTab & "GROUP BY LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & ")  ARTDInv ")
                    sbSQLCommand.Append("  " & vbTab & "ON ARTD.LinkedRecordID = ARTDInv.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE ARTD.isParent = 0 and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & "  " _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G WHERE 1=2")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    ' Same select as the create statement, now without WHERE 1=2, inserting the
                    ' ratio rows of the invoices in scope.
                    sbSQLCommand.Append("  INSERT INTO [ARTransactionDetailsTemp1] ")
                    sbSQLCommand.Append("  ([TransactionDetailID], [Ratio]) ")
                    sbSQLCommand.Append("   ")
                    sbSQLCommand.Append("  SELECT TransactionDetailID, Ratio  FROM ( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT   ")
                    sbSQLCommand.Append("  " & vbTab & "ARTDInv.InvAmount,CDBL(IIF(ISNULL(ARTD.CreditAmount),0,ARTD.CreditAmount))/(IIF(ARTDInv.InvAmount=0, 1, ARTDInv.InvAmount)) as Ratio, ")
                    sbSQLCommand.Append("  " & vbTab & "ARTD.TransactionDetailID, ARTD.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails ARTD ")
                    sbSQLCommand.Append("  " & vbTab & "INNER JOIN ")
                    sbSQLCommand.Append("  " & vbTab & "( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT LinkedRecordID,  ")
                    sbSQLCommand.Append("  " & vbTab & "SUM(IIF(ISNULL(debitamount),0,debitamount)) as InvAmount  ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactiondetails  ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE ((isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Sales_Invoice & ") OR (TransactionType = " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " and DebitAccountID IS NOT NULL) OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Inventory_Sales_Taxes & ") ")
                    sbSQLCommand.Append("   OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Item_Sale_Revenue & ") OR (isParent = -1 and TransactionType = " & BQAccounting.JournalEntryType.Expense & ")) ")
                    sbSQLCommand.Append("  " & vbTab & "GROUP BY LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & ")  ARTDInv ")
                    sbSQLCommand.Append("  " & vbTab & "ON ARTD.LinkedRecordID = ARTDInv.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE ARTD.isParent = 0 and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " " _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G ")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    'THEN UPDATE WITH JOIN:
                    sbSQLCommand.Clear()
                    ' Jet accepts UPDATE ... INNER JOIN ... SET, which takes the place of SQL
                    ' Server's UPDATE ... FROM.
                    sbSQLCommand.Append("  UPDATE ARTransactionDetails ")
                    sbSQLCommand.Append("  INNER JOIN ARTransactionDetailsTemp1 G ")
                    sbSQLCommand.Append("  ON ARTransactionDetails.TransactionDetailID = G.TransactionDetailID ")
                    sbSQLCommand.Append("  SET ARTransactionDetails.CashRatio = G.Ratio WHERE 1=1 " & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTransactionDetails.LinkedRecordID"))
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    sbSQLCommand.Append(" DROP TABLE ARTransactionDetailsTemp1")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)

                    'REPEAT THE SAME WITH TOPROW FOR ACCESS:
                    sbSQLCommand.Clear()
                    ' Creates the temp table again, this time with TopRow; with WHERE 1=2 the
                    ' missing scope filter makes no difference.
                    sbSQLCommand.Append("  SELECT TransactionDetailID, TopRow INTO ARTransactionDetailsTemp1 FROM ( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT   ")
                    sbSQLCommand.Append("  " & vbTab & "-1 AS TopRow, ")
                    sbSQLCommand.Append("  " & vbTab & "ARTD.TransactionDetailID, ARTD.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails ARTD ")
                    sbSQLCommand.Append("  " & vbTab & "INNER JOIN ")
                    sbSQLCommand.Append("  " & vbTab & "( ")
                    ' CSTR turns the GUID into text so MIN can compare it, the Jet counterpart of
                    ' the NVARCHAR conversion.
                    sbSQLCommand.Append("  " & vbTab & "SELECT MIN(CSTR(TransactionDetailID)) as minTransactionDetailID ")
                    sbSQLCommand.Append(" FROM ARTransactionDetails WHERE (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Sales_Invoice & ") OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Inventory_Sales_Taxes & ") ")
                    sbSQLCommand.Append(" OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Item_Sale_Revenue & ") OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Expense & ") ")

                    sbSQLCommand.Append("  " & vbTab & "GROUP BY LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & ") FR ")
                    sbSQLCommand.Append("  " & vbTab & "ON ARTD.TransactionDetailID = FR.minTransactionDetailID ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE ARTD.isParent = 0 and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " ")
                    sbSQLCommand.Append("  ) G WHERE 1=2")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    ' Fills the temp table with one top row per invoice in scope.
                    sbSQLCommand.Append("  INSERT INTO [ARTransactionDetailsTemp1] ")
                    sbSQLCommand.Append("  ([TransactionDetailID], [TopRow]) ")
                    sbSQLCommand.Append("   ")
                    sbSQLCommand.Append("  SELECT TransactionDetailID, TopRow  FROM ( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT   ")
                    sbSQLCommand.Append("  " & vbTab & "-1 AS TopRow, ")
                    sbSQLCommand.Append("  " & vbTab & "ARTD.TransactionDetailID, ARTD.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails ARTD ")
                    sbSQLCommand.Append("  " & vbTab & "INNER JOIN ")
                    sbSQLCommand.Append("  " & vbTab & "( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT MIN(CSTR(TransactionDetailID)) as minTransactionDetailID ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails WHERE (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Sales_Invoice & ") OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Inventory_Sales_Taxes & ") ")
                    sbSQLCommand.Append(" OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Item_Sale_Revenue & ") OR (isParent = 0 and TransactionType = " & BQAccounting.JournalEntryType.Expense & ") ")
                    sbSQLCommand.Append("  " & vbTab & "GROUP BY LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & ") FR ")
                    sbSQLCommand.Append("  " & vbTab & "ON ARTD.TransactionDetailID = FR.minTransactionDetailID ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE ARTD.isParent = 0 and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTD.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " " _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G ")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    'THEN UPDATE WITH JOIN:
                    sbSQLCommand.Clear()
                    ' Writes -1 into IsTopRow of the picked rows only.
                    sbSQLCommand.Append("  UPDATE ARTransactionDetails ")
                    sbSQLCommand.Append("  INNER JOIN ARTransactionDetailsTemp1 G ")
                    sbSQLCommand.Append("  ON ARTransactionDetails.TransactionDetailID = G.TransactionDetailID ")
                    sbSQLCommand.Append("  SET ARTransactionDetails.IsTopRow = G.TopRow WHERE 1=1 " & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTransactionDetails.LinkedRecordID"))
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    sbSQLCommand.Append("DROP TABLE ARTransactionDetailsTemp1")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)

                    ' Child rows still holding Null get 0, as in the SQL branch.
                    sbSQLCommand.Clear()
                    sbSQLCommand.Append("UPDATE ARTransactionDetails SET isTopRow = 0 WHERE IsTopRow IS NULL and isParent = 0 and TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " " _
                        & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTransactionDetails.LinkedRecordID"))
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)

                    'we repartition the amount in case there are discrepencies:
                    sbSQLCommand.Clear()
                    ' Creates the temp table for the rebalance with TransactionDetailID and
                    ' CalcRatio.
                    sbSQLCommand.Append(" SELECT TransactionDetailID, CalcRatio INTO ARTransactionDetailsTemp1 FROM ( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT TransactionDetailID, isTopRow, ")
                    ' IIF stands in for ISNULL, so a Null CashRatioDiff adds 0.
                    sbSQLCommand.Append("  " & vbTab & "CashRatio + IIF(ISNULL(CashRatioDiff),0,CashRatioDiff) as CalcRatio ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ArTransactionDetails ARTD ")
                    sbSQLCommand.Append("  " & vbTab & "INNER JOIN ")
                    sbSQLCommand.Append("  " & vbTab & "(SELECT LinkedRecordID, 1-SUM(CashRatio) as CashRatioDiff ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE isParent = 0 and ARTransactionDetails.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTransactionDetails.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " ")
                    sbSQLCommand.Append("  " & vbTab & "GROUP BY LinkedRecordID) R ")
                    sbSQLCommand.Append("  " & vbTab & "ON ARTD.LinkedRecordID = R.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE isTopRow = -1 and CashRatioDiff<>0   ")
                    sbSQLCommand.Append("  ) G WHERE 1=2")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    ' Fills it with the top rows of invoices whose ratios do not total 1, limited
                    ' to the scope.
                    sbSQLCommand.Append(" INSERT INTO [ARTransactionDetailsTemp1] ")
                    sbSQLCommand.Append("  ([TransactionDetailID], [CalcRatio]) ")
                    sbSQLCommand.Append("  SELECT TransactionDetailID, CalcRatio  FROM ( ")
                    sbSQLCommand.Append("  " & vbTab & "SELECT TransactionDetailID, isTopRow, ")
                    sbSQLCommand.Append("  " & vbTab & "CashRatio + IIF(ISNULL(CashRatioDiff),0,CashRatioDiff) as CalcRatio ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ArTransactionDetails ARTD ")
                    sbSQLCommand.Append("  " & vbTab & "INNER JOIN ")
                    sbSQLCommand.Append("  " & vbTab & "(SELECT LinkedRecordID, 1-SUM(CashRatio) as CashRatioDiff ")
                    sbSQLCommand.Append("  " & vbTab & "FROM ARTransactionDetails ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE isParent = 0 and ARTransactionDetails.TransactionType <> " & BQAccounting.JournalEntryType.Inventory_Purchase_Tax & " and ARTransactionDetails.TransactionType <> " & BQAccounting.JournalEntryType.Prepayments_Payments_Applied & " ")
                    sbSQLCommand.Append("  " & vbTab & "GROUP BY LinkedRecordID) R ")
                    sbSQLCommand.Append("  " & vbTab & "ON ARTD.LinkedRecordID = R.LinkedRecordID ")
                    sbSQLCommand.Append("  " & vbTab & "WHERE isTopRow = -1 and CashRatioDiff<>0 " & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTD.LinkedRecordID"))
                    sbSQLCommand.Append("  ) G ")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    'THEN UPDATE WITH JOIN:
                    sbSQLCommand.Clear()
                    ' Adds the difference to each top row through the join, then the temp table is
                    ' dropped.
                    sbSQLCommand.Append("  UPDATE ARTransactionDetails ")
                    sbSQLCommand.Append("  INNER JOIN ARTransactionDetailsTemp1 G ")
                    sbSQLCommand.Append("  ON ARTransactionDetails.TransactionDetailID = G.TransactionDetailID ")
                    sbSQLCommand.Append("  SET ARTransactionDetails.CashRatio = G.CalcRatio  WHERE 1=1 " & sWhereCondition.Replace("TransactionTable.TransactionID", "ARTransactionDetails.LinkedRecordID"))
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                    sbSQLCommand.Clear()
                    sbSQLCommand.Append("   DROP TABLE ARTransactionDetailsTemp1")
                    gf_ExecuteQuery(sbSQLCommand.ToString, Nothing, 90)
                End If

                '2010 05 06 REPLACED BY NEW ACCESS CODING
                'We delete all the records where debit and credit = 0
                gf_ExecuteQuery("DELETE FROM ARTransactionDetails WHERE DebitAmount IS NULL AND CreditAmount IS NULL" _
                    & sWhereCondition.Replace("TransactionTable.TransactionID", "LinkedRecordID"), Nothing, 90)
            End If
        Catch ex As Exception
            ' The catch only logs. Callers are not told the posting failed, and nothing here
            ' undoes statements that have already run, including the ratio temporary tables
            ' created by the Jet path.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

#End Region

End Class
End Namespace
