' Rebuilds the accounts-receivable detail rows for customer payments and applied retainers,
' choosing which transactions to process from one GUID, a list of GUIDs or every record. It first
' resolves default liability and income accounts from the transaction's project and root project,
' then builds a provider-specific grouped SELECT that yields balanced debit and credit rows per
' transaction. For a single transaction on the SQL provider, it compares those generated rows with
' the rows already stored. It deletes and reinserts only when they differ. In bulk runs it then
' remaps accounts with UPDATE statements, and any exception is logged rather than raised.
Imports System.Text
Imports System.Data.OleDb
Imports System.Math
Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting
    Implements IDisposable

    ''' <summary>
    ''' Scope precedence: pAllRecords wins over pTransactionID, which wins over pTransactionListIDs.
    ''' pNoDelete keeps existing detail rows for a single transaction before the insert. fbFromNSF
    ''' changes only the credit account chosen in the SQL provider's credit branch. The
    ''' project-default account lookups and the row-count comparison run only for the narrower
    ''' scopes described below.
    ''' </summary>
    Public Sub InsertPaymentsIntoAR(ByVal pTransactionID As String, Optional ByVal pAllRecords As Boolean = False, Optional pNoDelete As Boolean = False, Optional pTransactionListIDs As ArrayList = Nothing, Optional fbFromNSF As Boolean = False)
        Try
            ' With no ID, no list and pAllRecords False there is nothing to select, so Exit Try
            ' jumps past the Catch and the method returns without touching the database.
            If pTransactionID = "" Then
                If pAllRecords = False Then
                    If pTransactionListIDs Is Nothing Then
                        Exit Try
                    End If
                End If
            End If
            Dim loGuid As Guid
            ' A non-empty ID that does not parse as a GUID ends the method here, so only
            ' GUID-shaped text is concatenated into the criteria and count queries below.
            If pTransactionID <> "" AndAlso Not Guid.TryParse(pTransactionID, loGuid) Then
                Exit Try
            End If
            Dim lsCriteria As String

            ' " AND 1=1" keeps lsCriteria appendable after any WHERE clause while filtering
            ' nothing, so every query below can concatenate it the same way.
            If pAllRecords Then
                lsCriteria = " AND 1=1"
            Else
                If pTransactionID <> "" Then
                    ' The SQL provider compares TransactionID to a quoted string; the other
                    ' provider needs its {guid {...}} literal, and the same split recurs in every
                    ' query built below.
                    If _gs_DataProvider.ToUpper = "SQL" Then
                        lsCriteria = " AND TT.TransactionID='" & pTransactionID & "'"
                    Else
                        lsCriteria = " AND TT.TransactionID={guid {" & pTransactionID & "}}"
                    End If
                ElseIf pTransactionListIDs IsNot Nothing Then
                    ' For the list ["a-guid", "bad", "b-guid"] on SQL, this produces " AND
                    ' (TT.TransactionID='a-guid' OR TT.TransactionID='b-guid')". "bad" is skipped,
                    ' and the empty-builder test decides which entry opens the parenthesis.
                    Dim lsTransactionIDList As New StringBuilder
                    For Each pstTransactionID As String In pTransactionListIDs
                        If Not Guid.TryParse(pstTransactionID, loGuid) Then
                            Continue For
                        End If
                        If _gs_DataProvider.ToUpper = "SQL" Then
                            If lsTransactionIDList.ToString = "" Then
                                lsTransactionIDList.Append(" AND (TT.TransactionID='" & pstTransactionID & "'")
                            Else
                                lsTransactionIDList.Append(" OR TT.TransactionID=")
                                lsTransactionIDList.Append("'" & pstTransactionID & "'")
                            End If
                        Else
                            If lsTransactionIDList.ToString = "" Then
                                lsTransactionIDList.Append(" AND (TT.TransactionID={guid {" & pstTransactionID & "}}")
                            Else
                                lsTransactionIDList.Append(" OR TT.TransactionID=")
                                lsTransactionIDList.Append("{guid {" & pstTransactionID & "}}")
                            End If
                        End If
                    Next
                    ' If every list entry failed to parse, nothing was appended and there is no
                    ' criteria to apply, so the method stops. Otherwise the group opened by the
                    ' first entry is closed here.
                    If lsTransactionIDList.Length = 0 Then Exit Try
                    lsTransactionIDList.Append(")")
                    lsCriteria = lsTransactionIDList.ToString
                End If
            End If

            ' These start as the global defaults and are replaced by project-specific accounts
            ' only when exactly one transaction is targeted, because a bulk query cannot carry one
            ' project's accounts.
            Dim leDefaultLiabilityAccount As Object = cDefaultRetainerLiabilityAccount
            Dim leDefaultIncomeAccount As Object = cDefaultIncomeAccount
            ' The scalar query returns the ProjectID of the targeted transaction; the variable
            ' temporarily holds that ID before being reassigned to an account.
            If pTransactionID <> "" OrElse (pTransactionListIDs IsNot Nothing AndAlso pTransactionListIDs.Count = 1) Then
                leDefaultLiabilityAccount = gf_ExecuteQueryScalar("SELECT ProjectID " &
                                                            " FROM TransactionTable TT WHERE 1=1 " & lsCriteria, Nothing, False)

                ' The "{CLIENT RETAINER}" project marker keeps both defaults; any other project ID
                ' is looked up in Project.
                If leDefaultLiabilityAccount = "{CLIENT RETAINER}" Then
                    leDefaultLiabilityAccount = cDefaultRetainerLiabilityAccount
                    leDefaultIncomeAccount = cDefaultIncomeAccount
                Else
                    ' Single quotes in the project ID are doubled so the value stays one SQL
                    ' string literal.
                    Dim loDT As DataTable = gf_GetDataTable("SELECT LiabilityAccountID,IncomeAccountID FROM Project  WHERE ProjectID='" & leDefaultLiabilityAccount.ToString.Replace("'", "''") & "'", _cnGlobalBQAccounting)
                    If loDT IsNot Nothing AndAlso loDT.Rows.Count > 0 Then
                        ' Concatenating with "" turns DBNull into an empty string, so a blank or
                        ' NULL column falls back to the default account instead of being written
                        ' as NULL.
                        If (loDT.Rows(0)("LiabilityAccountID") & "") = "" Then
                            leDefaultLiabilityAccount = cDefaultRetainerLiabilityAccount
                        Else
                            leDefaultLiabilityAccount = loDT.Rows(0)("LiabilityAccountID")
                        End If
                        If (loDT.Rows(0)("IncomeAccountID") & "") = "" Then
                            leDefaultIncomeAccount = cDefaultIncomeAccount
                        Else
                            leDefaultIncomeAccount = loDT.Rows(0)("IncomeAccountID")
                        End If
                    End If
                End If
            End If


            ' The root project's liability account is used for rows whose retainer bucket is PPRA;
            ' it defaults to the retainer liability account when there is no root project or the
            ' column is blank.
            Dim lsParentProjectID As String, leDefaultParentLiabilityAccount As String = cDefaultRetainerLiabilityAccount
            If pTransactionID <> "" OrElse (pTransactionListIDs IsNot Nothing AndAlso pTransactionListIDs.Count = 1) Then
                lsParentProjectID = gf_ExecuteQueryScalar("SELECT RootProjectID " &
                                                        " FROM TransactionTable TT WHERE 1=1 " & lsCriteria, Nothing, False) & ""
                If lsParentProjectID <> "" Then
                    leDefaultParentLiabilityAccount = gf_ExecuteQueryScalar("SELECT LiabilityAccountID " &
                                                            " FROM Project TT WHERE ProjectID = '" & lsParentProjectID.Replace("'", "''") & "';", Nothing, False) & ""
                    If leDefaultParentLiabilityAccount = "" Then
                        leDefaultParentLiabilityAccount = cDefaultRetainerLiabilityAccount
                    End If
                End If
            End If

            Dim lsSqlInsert As New StringBuilder
            Dim lsSqlSelectForDetailCount As New StringBuilder
            Dim lsSqlCount As String
            ' Counts the detail rows already stored for this transaction; the result is used only
            ' on the SQL single-transaction path below.
            lsSqlCount = "Select COUNT(*) FROM ARTransactionDetails  WHERE LinkedRecordID=" &
            If(_gs_DataProvider.ToUpper = "SQL", "'" & pTransactionID & "'", "{guid {" & pTransactionID & "}}")

            Dim lsSelectNewForCount, lsJoinNewForCount As String

            ' The prefix and suffix built here wrap the generated SELECT as derived table d,
            ' giving a query that counts stored rows matching a generated row on every column.
            lsSelectNewForCount = " SELECT COUNT(*) FROM ARTransactionDetails t"
            lsSelectNewForCount &= " INNER JOIN ( "
            lsJoinNewForCount = "  ) as d "

            lsJoinNewForCount &= " ON  t.LinkedRecordID = d.actransactionid "
            lsJoinNewForCount &= " AND  t.TransactionType = d.TransactionType "
            If _gs_DataProvider.ToUpper = "SQL" Then
                ' NULLs are replaced by a zero GUID, an empty string or 0 on both sides so that a
                ' NULL in the stored row matches a NULL in the generated row; a plain equality on
                ' two NULLs would not match and would force a rebuild.
                lsJoinNewForCount &= " AND  ISNULL(t.ClassID,'00000000-0000-0000-0000-000000000000') = ISNULL(d.ClassID ,'00000000-0000-0000-0000-000000000000') "
                lsJoinNewForCount &= " AND  t.TransactionDate = d.TransactionDate "
                lsJoinNewForCount &= " AND  ISNULL(t.Debitaccountid,'') = ISNULL(d.DebitaccountID ,'') "
                lsJoinNewForCount &= " AND  ISNULL(t.CreditAccountID,'') =  ISNULL(d.CreditAccountID,'') "
                lsJoinNewForCount &= " AND ISNULL(t.DebitAmount,0) = ISNULL(d.DebitAmount,0) "
                lsJoinNewForCount &= " AND ISNULL(t.CreditAmount,0) = ISNULL(d.CreditAmount,0) "
                lsJoinNewForCount &= " WHERE t.LinkedRecordID ='" & pTransactionID & "'"

            Else
                lsJoinNewForCount &= " AND  IIF(ISNULL(t.ClassID),'00000000-0000-0000-0000-000000000000',t.ClassID) =  IIF(ISNULL(d.ClassID),'00000000-0000-0000-0000-000000000000',d.ClassID) "
                lsJoinNewForCount &= " AND  t.TransactionDate = d.TransactionDate "
                lsJoinNewForCount &= " AND  IIF(ISNULL(t.DebitAccountID),'',t.DebitAccountID) =  IIF(ISNULL(d.DebitAccountID),'',d.DebitAccountID) "
                lsJoinNewForCount &= " AND  IIF(ISNULL(t.CreditAccountID),'',t.CreditAccountID) =  IIF(ISNULL(d.CreditAccountID),'',d.CreditAccountID) "
                lsJoinNewForCount &= " AND  IIF(ISNULL(t.DebitAmount),0,t.DebitAmount) =  IIF(ISNULL(d.DebitAmount),0,d.DebitAmount) "
                lsJoinNewForCount &= " AND  IIF(ISNULL(t.CreditAmount),0,t.CreditAmount) =  IIF(ISNULL(d.CreditAmount),0,d.CreditAmount) "
                lsJoinNewForCount &= " WHERE t.LinkedRecordID ={guid {" & pTransactionID & "}}"


            End If

            ' SQL provider branch: the inner UNION ALL emits one debit row per transaction and
            ' retainer bucket, plus one aggregated credit row per transaction. The outer query
            ' groups them by transaction, account and entry type into final detail rows with a
            ' zero-GUID placeholder ID.
            If _gs_DataProvider.ToUpper = "SQL" Then
                lsSqlInsert.Append("  SELECT ")
                lsSqlInsert.Append(" '00000000-0000-0000-0000-000000000000' AS TransactionDetailID, AcTransactionID, ")
                lsSqlInsert.Append("  MAX(convert(nvarchar(MAX),MasterRecordID)) AS MasterRecordID,")
                lsSqlInsert.Append("  MAX(EntryType ) AS [TransactionType],")
                lsSqlInsert.Append("  MAX(IsParent) AS IsParent,")
                lsSqlInsert.Append("  MAX(convert(nvarchar(MAX),ClassID)) AS ClassID, MAX([Date]) AS TransactionDate, ")
                ' Each grouped row is sided by its amounts. For a group with debits totalling 100
                ' and no credits, MAX(DebitAmount)=100 sets DebitAccountID, and MAX(CreditAmount)
                ' is NULL so CreditAccountID stays NULL. ThisAccountID then equals the debit
                ' account, because the NULL side is turned into '' before concatenation.
                lsSqlInsert.Append("  CASE WHEN MAX(DebitAmount) <>0 THEN AccountID END AS DebitAccountID,")
                lsSqlInsert.Append("  CASE WHEN MAX(CreditAmount) <>0 THEN AccountID END AS CreditAccountID,")
                lsSqlInsert.Append("  SUM(DebitAmount) AS DebitAmount,")
                lsSqlInsert.Append("  SUM(CreditAmount) AS CreditAmount, ")
                lsSqlInsert.Append("   ISNULL(CASE WHEN MAX(DebitAmount) <>0 THEN AccountID END,'')  + ISNULL(CASE WHEN MAX(CreditAmount) <>0 THEN AccountID END,'')  AS ThisAccountID,")
                lsSqlInsert.Append("  GETDATE() AS LastUpdated ")
                lsSqlInsert.Append("  FROM")
                lsSqlInsert.Append("  (")

                ' First half of the union: the debit side. A transaction appears once per nonzero
                ' CRA/PRA/PPRA bucket because of the TT3 join below, or once with a NULL bucket
                ' type if it has none.
                lsSqlInsert.Append("  SELECT  TT.ClassID AS ClassID,TT.TransactionID, TT.TransactionID AS AcTransactionID,   ")

                'master record id
                lsSqlInsert.Append("TT2.TransactionID AS MasterRecordID,")

                'cash / non cash
                lsSqlInsert.Append(" CASE WHEN  ")
                ' Entry type rule: PayRetainer nonzero gives 23. Otherwise, with no invoice
                ' retainer applied, PaymentMethod '3'/'4'/'11'/'6' gives 34/33/30/31, and any
                ' other method gives 16 or 32 by IsLegacy. With a retainer applied, the type is
                ' 24. The credit branch repeats the same rule so both halves of a transaction
                ' share a type.
                lsSqlInsert.Append(" isnull(Payment.PayRetainer,0)<>0  ")
                lsSqlInsert.Append(" THEN  ")
                lsSqlInsert.Append(" 23  ")
                lsSqlInsert.Append(" ELSE  ")

                lsSqlInsert.Append(" CASE WHEN ")
                lsSqlInsert.Append(" isnull(TT.InvRetainerAmtApplied,0)=0  ")
                lsSqlInsert.Append(" THEN ")

                lsSqlInsert.Append(" (CASE TT.PaymentMethod  when '3' THEN 34   WHEN '4' THEN 33    WHEN '11' THEN 30  WHEN '6' THEN 31 ELSE CASE WHEN isnull(payment.IsLegacy, 0)=0 THEN 16 ELSE 32 END  END) ")

                lsSqlInsert.Append(" ELSE" & vbTab & " ")
                lsSqlInsert.Append(" 24 ")


                lsSqlInsert.Append(" END ")
                lsSqlInsert.Append(" END  ")
                lsSqlInsert.Append(" AS EntryType,    ")

                ' The row date falls back from PayDate to InvoiceDate to TransactionDate, taking
                ' the first non-NULL.
                lsSqlInsert.Append("   ISNULL(ISNULL(PayDate,TT.InvoiceDate),TT.TransactionDate) AS [Date], ")

                'Income account

                lsSqlInsert.Append("  CASE WHEN ")
                ' Debit account: when an invoice retainer is applied, the bucket type picks the
                ' account. CRA takes the global retainer liability, PRA the project liability and
                ' PPRA the parent-project liability, and the PayID test leads to the same mapping
                ' either way. Otherwise, payment methods 3, 4 and 6 debit the income account, and
                ' the rest debit undeposited funds or legacy payments by IsLegacy.
                lsSqlInsert.Append("  (TT.InvRetainerAmtApplied <> 0) ")
                lsSqlInsert.Append("  THEN ")
                lsSqlInsert.Append("CASE WHEN TT.PayID IS NULL THEN ")
                lsSqlInsert.Append("CASE TT3.Type WHEN 'CRA' THEN '" & cDefaultRetainerLiabilityAccount & "' ")
                lsSqlInsert.Append("WHEN 'PRA' THEN '" & leDefaultLiabilityAccount & "' ")
                lsSqlInsert.Append("WHEN 'PPRA' THEN '" & leDefaultParentLiabilityAccount & "'  END ")
                lsSqlInsert.Append("ELSE ")
                lsSqlInsert.Append("CASE TT3.Type WHEN 'CRA' THEN '" & cDefaultRetainerLiabilityAccount & "' ")
                lsSqlInsert.Append("WHEN 'PRA' THEN '" & leDefaultLiabilityAccount & "' ")
                lsSqlInsert.Append("WHEN 'PPRA' THEN '" & leDefaultParentLiabilityAccount & "'  END ")
                lsSqlInsert.Append("END ")
                lsSqlInsert.Append("  ELSE       ")
                lsSqlInsert.Append("  CASE WHEN TT.PaymentMethod ='3' OR TT.PaymentMethod ='4' OR TT.PaymentMethod ='6' THEN")
                lsSqlInsert.Append("  '" & leDefaultIncomeAccount & "' ")
                lsSqlInsert.Append("  ELSE ")
                lsSqlInsert.Append(vbTab & "CASE WHEN isnull(payment.IsLegacy, 0)=0 THEN")
                lsSqlInsert.Append("  '" & cUnDepositedFundAccount & "' ELSE ")
                lsSqlInsert.Append("'" & cLegacyPayments & "' END ")

                lsSqlInsert.Append("  END  ")
                lsSqlInsert.Append("  End")
                lsSqlInsert.Append("  AS AccountID,    ")
                ' Debit amount: with no payment applied, it is the bucket's own CRA/PRA/PPRA
                ' value. With a payment and no retainer, it is TransactionPayAmtApplied. With
                ' both, it is the bucket value again. Example: pay applied 0, PRA 50, CRA 20 gives
                ' two debit rows, 50 and 20.
                lsSqlInsert.Append("CASE WHEN isnull(TT.TransactionPayAmtApplied,0)=0 THEN ")
                lsSqlInsert.Append("CASE TT3.Type   ")
                lsSqlInsert.Append("WHEN 'CRA' THEN ISNULL(TT.CRA,0) ")
                lsSqlInsert.Append("WHEN 'PRA' THEN ISNULL(TT.PRA,0) ")
                lsSqlInsert.Append("WHEN 'PPRA' THEN ISNULL(TT.PPRA,0) END ")
                lsSqlInsert.Append("ELSE  ")
                lsSqlInsert.Append("CASE WHEN ISNULL(InvRetainerAmtApplied,0)=0 THEN isnull(TT.TransactionPayAmtApplied,0) ELSE  ")
                lsSqlInsert.Append("CASE TT3.Type   ")
                lsSqlInsert.Append("WHEN 'CRA' THEN ISNULL(TT.CRA,0) ")
                lsSqlInsert.Append("WHEN 'PRA' THEN ISNULL(TT.PRA,0) ")
                lsSqlInsert.Append("WHEN 'PPRA' THEN ISNULL(TT.PPRA,0) END ")
                lsSqlInsert.Append("END ")
                lsSqlInsert.Append("END ")
                lsSqlInsert.Append("as DebitAmount, ")
                lsSqlInsert.Append("  NULL as CreditAmount,  ")
                'cash amount (amount to record distribution)
                lsSqlInsert.Append("CASE TT3.Type   ")
                lsSqlInsert.Append("WHEN 'CRA' THEN ISNULL(TT.CRA,0) ")
                lsSqlInsert.Append("WHEN 'PRA' THEN ISNULL(TT.PRA,0) ")
                lsSqlInsert.Append("WHEN 'PPRA' THEN ISNULL(TT.PPRA,0) END AS Amount, ")
                lsSqlInsert.Append("  0 AS IsParent   ")
                lsSqlInsert.Append("  FROM TransactionTable TT ")
                lsSqlInsert.Append(" LEFT JOIN ")
                lsSqlInsert.Append(" ( ")
                ' TT3 unpivots the three retainer columns into (TransactionID, amount, Type) rows,
                ' keeping only nonzero ones. A transaction with CRA 20 and PRA 30 therefore yields
                ' two TT3 rows.
                lsSqlInsert.Append(" Select TransactionID, CRA, 'CRA' AS Type From TransactionTable WHERE ISNULL(CRA,0)<>0 ")
                lsSqlInsert.Append(" UNION ALL ")
                lsSqlInsert.Append(" Select TransactionID, PPRA, 'PPRA' From TransactionTable WHERE ISNULL(PPRA,0)<>0 ")
                lsSqlInsert.Append(" UNION ALL ")
                lsSqlInsert.Append(" Select TransactionID, PRA, 'PRA' From TransactionTable WHERE ISNULL(PRA,0)<>0 ")
                lsSqlInsert.Append(" ) TT3 ON TT.TransactionID=TT3.TransactionID  ")
                lsSqlInsert.Append("  LEFT JOIN Payment on TT.PayID=Payment.PayID ")
                ' TT2 maps each invoice number and project to the largest TransactionID among rows
                ' without a PayID, used as MasterRecordID. The GUID is converted to text so that
                ' MAX can be applied to it.
                lsSqlInsert.Append("  LEFT JOIN (Select MAX(Convert(VARCHAR(50), TransactionID)) AS TransactionID,TransactionInvNum, ProjectID from TransactionTable Where PayID is null Group by TransactionInvNum, ProjectID) TT2 on TT.TransactionInvNum=TT2.TransactionInvNum and TT.ProjectID=TT2.ProjectID")
                ' Only rows with a nonzero applied amount, not flagged draft (-1) and whose
                ' payment has no APTransactionID are used, narrowed further by the caller's
                ' criteria.
                lsSqlInsert.Append("  WHERE isnull(TT.TransactionPayAmtApplied,0)+isnull(TT.InvRetainerAmtApplied,0)<>0  AND (ISNULL(TT.IsDraft, 0)<>-1)   AND Payment.APTransactionID IS NULL    " & lsCriteria)

                'below are the entries for credit invoice/retainer amounts
                lsSqlInsert.Append("  UNION ALL")
                ' Second half of the union: one credit row per transaction with IsParent -1. The
                ' columns follow the first SELECT by position (ClassID, TransactionID,
                ' AcTransactionID, MasterRecordID, EntryType, Date, AccountID, DebitAmount,
                ' CreditAmount, Amount, IsParent), so the summed credit lands in CreditAmount.
                lsSqlInsert.Append("  SELECT   MAX(convert(nvarchar(MAX),ClassID)) As ClassID,null, AcTransactionID, Null AS MasterRecordID, MAX(EntryType),  MAX([Date]),  MAX(AccountID), NULL, sum(CreditAmount),   null ,-1")
                lsSqlInsert.Append("  FROM")
                lsSqlInsert.Append("  (   ")
                lsSqlInsert.Append("  SELECT TT.ClassID, TT.TransactionID,  TT.TransactionID AS AcTransactionID," & vbTab & vbTab & "TT2.TransactionID AS MasterRecordID,   ")
                'cash / non cash
                lsSqlInsert.Append("  CASE WHEN  ")
                lsSqlInsert.Append("  isnull(Payment.PayRetainer,0)<>0  ")
                lsSqlInsert.Append("  THEN  ")
                lsSqlInsert.Append("  23  ")
                lsSqlInsert.Append("  ELSE  ")

                lsSqlInsert.Append("  CASE WHEN ")
                lsSqlInsert.Append("  isnull(TT.InvRetainerAmtApplied,0)=0  ")
                lsSqlInsert.Append("  THEN ")
                lsSqlInsert.Append("  (CASE TT.PaymentMethod  when '3' THEN 34   WHEN '4' THEN 33    WHEN '11' THEN 30  WHEN '6' THEN 31 ELSE CASE WHEN isnull(payment.IsLegacy, 0)=0 THEN 16 ELSE 32 END  END) ")
                lsSqlInsert.Append("  ELSE" & vbTab & " ")
                lsSqlInsert.Append("  24 ")
                lsSqlInsert.Append("  END ")
                lsSqlInsert.Append("  END  ")
                lsSqlInsert.Append("  AS EntryType,     ")

                lsSqlInsert.Append("   ISNULL(ISNULL(PayDate,TT.InvoiceDate),TT.TransactionDate) AS [Date],     ")


                ' Credit account: for a retainer payment, it is the project liability when there
                ' is no PayID, else the transaction's IncomeAccountID or the retainer liability.
                ' All other rows credit the transaction's AR account, falling back to the global
                ' AR account.
                lsSqlInsert.Append("  Case when isnull(Payment.PayRetainer,0)<>0 then   Case WHEN TT.PayID IS NULL THEN   '" & leDefaultLiabilityAccount.ToString & "' ELSE            ISNULL(TT.IncomeAccountID,'" & cDefaultRetainerLiabilityAccount & "'  )      END       ")
                If Not fbFromNSF Then
                    lsSqlInsert.Append("  ELSE ISNULL(TT.ARAccountID,'" & cARAccount & "') END  AS AccountID,  ")
                Else
                    ' For an NSF call, invoice number '0' credits the retainer liability, and
                    ' other rows fall back to the retainer liability instead of the AR account
                    ' when ARAccountID is NULL.
                    lsSqlInsert.Append(" ELSE CASE WHEN TT.TransactionInvNum='0' THEN '" & cDefaultRetainerLiabilityAccount & "'" &
                                       vbTab & "ELSE ISNULL(TT.ARAccountID, '" & cDefaultRetainerLiabilityAccount & "')  END END  AS AccountID,  ")
                End If

                ' The credit equals the applied payment, or the applied retainer when no payment
                ' was applied. Example: pay 0 and InvRetainerAmtApplied 80 with CRA 80 gives a
                ' credit of 80 against a debit of 80, so the transaction balances.
                lsSqlInsert.Append("  NULL as DebitAmount,  CASE WHEN isnull(TT.TransactionPayAmtApplied,0)=0 THEN TT.InvRetainerAmtApplied ELSE TT.TransactionPayAmtApplied END as CreditAmount,  ")
                'cash amount (amount to record distribution)
                lsSqlInsert.Append("  (TT.TransactionPayAmtApplied-0) as Amount    ")

                lsSqlInsert.Append("  from TransactionTable  TT")
                lsSqlInsert.Append("  LEFT JOIN Payment on TT.PayID=Payment.PayID  ")
                lsSqlInsert.Append("  LEFT JOIN (Select MAX(Convert(Varchar(50), TransactionID)) AS TransactionID,TransactionInvNum, ProjectID from TransactionTable Where PayID is null Group by TransactionInvNum, ProjectID) TT2 on TT.TransactionInvNum=TT2.TransactionInvNum and TT.ProjectID=TT2.ProjectID")

                lsSqlInsert.Append(" " & vbTab & "WHERE isnull(TT.TransactionPayAmtApplied,0)+isnull(TT.InvRetainerAmtApplied,0)<>0   AND (ISNULL(TT.IsDraft, 0)<>-1)   AND Payment.APTransactionID IS NULL " & lsCriteria)
                ' BB collapses the credit rows to one per transaction before the union. AA's
                ' grouping then merges debit rows that share an account and entry type, for
                ' example two buckets mapped to the same liability account.
                lsSqlInsert.Append("  ) BB Group by AcTransactionID")
                lsSqlInsert.Append("  ) AA")
                lsSqlInsert.Append("  Group By AA.AcTransactionID, AA.AccountID, EntryType")
            Else
                ' Provider branch using IIF, SWITCH and ISNULL(x) as a test. The rows have the
                ' same shape but differ in places: there is no bucket unpivot, and the debit
                ' amount is the payment or else the retainer amount. A retained debit goes to the
                ' project liability or IncomeAccountID. ClassID is grouped directly, and fbFromNSF
                ' has no effect here.
                lsSqlInsert.Append("  SELECT  '00000000-0000-0000-0000-000000000000' AS TransactionDetailID,")
                lsSqlInsert.Append("  AcTransactionID, MAX(IIF(ISNULL(AA.MasterRecordID),NULL,CSTR(AA.MasterRecordID))) AS MasterRecordID, ")
                lsSqlInsert.Append("  MAX(EntryType) AS [TransactionType] , ")
                lsSqlInsert.Append("  MAX(AA.IsParent) AS IsParent, ")
                lsSqlInsert.Append(" AA.ClassID AS ClassID, MAX([Date]) As TransactionDate,  ")
                lsSqlInsert.Append("  IIF(MAX(AA.DebitAmount) <>0, AccountID) AS DebitAccountID, ")
                lsSqlInsert.Append("  IIF(MAX(AA.CreditAmount) <>0, AccountID) AS CreditAccountID, ")
                lsSqlInsert.Append("  SUM(AA.DebitAmount) AS DebitAmount, ")
                lsSqlInsert.Append("  SUM(AA.CreditAmount) AS CreditAmount,  ")
                lsSqlInsert.Append("  IIF(ISNULL(IIF(MAX(AA.DebitAmount) <>0, AccountID)),'',IIF(MAX(AA.DebitAmount) <>0, AccountID))  + ")
                lsSqlInsert.Append("  IIF(ISNULL(IIF(MAX(AA.CreditAmount) <>0, AccountID)),'',IIF(MAX(AA.CreditAmount) <>0, AccountID))  AS ThisAccountID, ")
                lsSqlInsert.Append("  Now() AS LastUpdated  ")
                lsSqlInsert.Append("  FROM  ")
                lsSqlInsert.Append("  ( ")
                lsSqlInsert.Append("  SELECT TT.ClassID, TT.TransactionID,  ")
                lsSqlInsert.Append("  TT.TransactionID AS AcTransactionID, ")
                lsSqlInsert.Append("  TT2.aTransactionID AS MasterRecordID, ")
                lsSqlInsert.Append("  IIF( ")
                lsSqlInsert.Append(" IIF(ISNULL(Payment.PayRetainer),0,Payment.PayRetainer)<>0  ")
                lsSqlInsert.Append(" ,  ")
                lsSqlInsert.Append(" 23  ")
                lsSqlInsert.Append("  ,  ")
                lsSqlInsert.Append(" IIF( ")
                lsSqlInsert.Append(" IIF(ISNULL(TT.InvRetainerAmtApplied),0,TT.InvRetainerAmtApplied)=0  ")
                lsSqlInsert.Append(" , ")
                ' SWITCH pairs are tested in order, and the final True pair acts as the ELSE,
                ' giving the same 34/33/30/31/16/32 mapping as the SQL branch.
                lsSqlInsert.Append(" SWITCH(TT.PaymentMethod = '3', 34,TT.PaymentMethod = '4', 33,TT.PaymentMethod = '11', 30,TT.PaymentMethod = '6', 31 ,True,  IIF(IIF(ISNULL(payment.IsLegacy), 0,payment.IsLegacy)=0, 16, 32)) ")
                lsSqlInsert.Append(" ," & vbTab & " ")
                lsSqlInsert.Append(" 24 ")
                lsSqlInsert.Append(" ) ")
                lsSqlInsert.Append(" )  ")
                lsSqlInsert.Append(" AS EntryType,    ")
                lsSqlInsert.Append("  IIF(ISNULL(IIF(ISNULL(PayDate),TT.InvoiceDate,PayDate)), TT.TransactionDate,IIF(ISNULL(PayDate),TT.InvoiceDate,PayDate)) as [Date],  ")
                lsSqlInsert.Append("  IIF( ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "(TT.InvRetainerAmtApplied <> 0)  ")
                lsSqlInsert.Append("  ,  ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "IIF(ISNULL(TT.PayID),  '" & leDefaultLiabilityAccount.ToString & "' ,  IIF(ISNULL(TT.IncomeAccountID),'" & cDefaultRetainerLiabilityAccount & "' ,TT.IncomeAccountID) )  ")
                lsSqlInsert.Append("  ,        ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "(")
                lsSqlInsert.Append("  " & vbTab & vbTab & vbTab & vbTab & "IIF(TT.PaymentMethod ='3' OR TT.PaymentMethod ='4'  OR TT.PaymentMethod ='6', ")
                lsSqlInsert.Append("  " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "'" & leDefaultIncomeAccount & "'  "
                )
                lsSqlInsert.Append("  " & vbTab & vbTab & vbTab & ",  ")
                lsSqlInsert.Append(" " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "IIF(IIF(ISNULL(payment.IsLegacy), 0,payment.IsLegacy)=0, ")
                lsSqlInsert.Append("  " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "'" & cUnDepositedFundAccount & "' ,'" & cLegacyPayments & "')")
                lsSqlInsert.Append("  " & vbTab & vbTab & vbTab & ") ")
                lsSqlInsert.Append("  " & vbTab & ")   ")
                lsSqlInsert.Append("  ) ")
                lsSqlInsert.Append("  AS AccountID,     ")
                lsSqlInsert.Append("  IIF(IIF(ISNULL(TT.TransactionPayAmtApplied),0,TT.TransactionPayAmtApplied)=0, IIF(ISNULL(TT.InvRetainerAmtApplied),0,TT.InvRetainerAmtApplied), IIF(ISNULL(TT.TransactionPayAmtApplied),0,TT.TransactionPayAmtApplied)) as DebitAmount,  NULL as CreditAmount,   ")
                lsSqlInsert.Append("  (TT.TransactionPayAmtApplied-0) as Amount , 0 AS IsParent ")
                lsSqlInsert.Append("  FROM ((TransactionTable TT  ")
                lsSqlInsert.Append("  LEFT JOIN Payment on TT.PayID=Payment.PayID)  ")
                ' The parenthesised nested LEFT JOINs are the form this provider requires for more
                ' than one join in a FROM clause.
                lsSqlInsert.Append("  LEFT JOIN (Select MAX(TransactionID) AS aTransactionID,TransactionInvNum, ProjectID from TransactionTable Where PayID is null Group by TransactionInvNum, ProjectID) TT2 on TT.TransactionInvNum=TT2.TransactionInvNum and TT.ProjectID=TT2.ProjectID) ")
                lsSqlInsert.Append("  WHERE IIF(ISNULL(TT.TransactionPayAmtApplied),0,TT.TransactionPayAmtApplied)+IIF(ISNULL(TT.InvRetainerAmtApplied),0,TT.InvRetainerAmtApplied)<>0  AND (IIF(ISNULL(TT.IsDraft), 0,TT.IsDraft)<>-1)     AND Payment.APTransactionID IS NULL " & lsCriteria)

                lsSqlInsert.Append("  UNION ALL ")
                ' Column order again matches the first SELECT by position, so the NULLs fall in
                ' TransactionID, MasterRecordID, DebitAmount and Amount, and -1 in IsParent.
                lsSqlInsert.Append("  SELECT ClassID  ,null, AcTransactionID, Null AS MasterRecordID, MAX(EntryType), MAX([Date]), MAX(AccountID), Null, sum(CreditAmount), null, -1 ")
                lsSqlInsert.Append("  FROM ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "(    ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "SELECT  TT.ClassID,TT.TransactionID,  ")

                lsSqlInsert.Append("  " & vbTab & vbTab & "TT.TransactionID AS AcTransactionID,   ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "TT2.aTransactionID AS MasterRecordID, ")

                'entry type

                lsSqlInsert.Append("  " & vbTab & "IIF( ")
                lsSqlInsert.Append("  " & vbTab & "IIF(ISNULL(Payment.PayRetainer),0,Payment.PayRetainer)<>0  ")
                lsSqlInsert.Append("  " & vbTab & ",  ")
                lsSqlInsert.Append("  " & vbTab & "23  ")
                lsSqlInsert.Append("  " & vbTab & ",  ")
                lsSqlInsert.Append("  " & vbTab & "IIF( ")
                lsSqlInsert.Append("  " & vbTab & "IIF(ISNULL(TT.InvRetainerAmtApplied),0,TT.InvRetainerAmtApplied)=0  ")
                lsSqlInsert.Append("  " & vbTab & ", ")
                lsSqlInsert.Append("  " & vbTab & "SWITCH(TT.PaymentMethod = '3', 34,TT.PaymentMethod = '4', 33,TT.PaymentMethod = '11', 30,TT.PaymentMethod = '6', 31 ,True,  IIF(IIF(ISNULL(payment.IsLegacy), 0,payment.IsLegacy)=0, 16, 32)) ")
                lsSqlInsert.Append("  " & vbTab & "," & vbTab & " ")
                lsSqlInsert.Append("  " & vbTab & "24 ")
                lsSqlInsert.Append("  " & vbTab & ") ")
                lsSqlInsert.Append("  " & vbTab & ")  ")
                lsSqlInsert.Append("  " & vbTab & "AS EntryType,     ")

                'date
                lsSqlInsert.Append("  " & vbTab & vbTab & "IIF(ISNULL(IIF(ISNULL(PayDate),TT.InvoiceDate,PayDate)), TT.TransactionDate,IIF(ISNULL(PayDate),TT.InvoiceDate,PayDate)) As [Date],        ")

                'account
                lsSqlInsert.Append("  " & vbTab & vbTab & "IIF(IIF(ISNULL(Payment.PayRetainer),0,Payment.PayRetainer)<>0,  " & vbTab & "IIF(ISNULL(TT.PayID),  '" & leDefaultLiabilityAccount.ToString & "' ,  IIF(ISNULL(TT.IncomeAccountID),'" & cDefaultRetainerLiabilityAccount & "' ,TT.IncomeAccountID) )  ")
                lsSqlInsert.Append("  " & vbTab & ", IIF(ISNULL(TT.ARAccountID),'" & cARAccount & "',TT.ARAccountID))  AS AccountID,   ")

                'amount
                lsSqlInsert.Append("  " & vbTab & vbTab & "NULL as DebitAmount,  IIF(IIF(ISNULL(TT.TransactionPayAmtApplied),0,TT.TransactionPayAmtApplied)=0, IIF(ISNULL(TT.InvRetainerAmtApplied),0,TT.InvRetainerAmtApplied), IIF(ISNULL(TT.TransactionPayAmtApplied),0,TT.TransactionPayAmtApplied)) as CreditAmount,   ")
                'cash amount (amount to record distribution)
                lsSqlInsert.Append("  " & vbTab & vbTab & "(TT.TransactionPayAmtApplied-0) as Amount ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "from ((TransactionTable  TT ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "LEFT JOIN Payment on TT.PayID=Payment.PayID)   ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "LEFT JOIN (Select MAX(TransactionID) AS aTransactionID,TransactionInvNum, ProjectID from TransactionTable Where PayID is null Group by TransactionInvNum, ProjectID) TT2 on TT.TransactionInvNum=TT2.TransactionInvNum and TT.ProjectID=TT2.ProjectID) ")
                lsSqlInsert.Append("  " & vbTab & vbTab & "WHERE IIF(ISNULL(TT.TransactionPayAmtApplied),0,TT.TransactionPayAmtApplied)+IIF(ISNULL(TT.InvRetainerAmtApplied),0,TT.InvRetainerAmtApplied)<>0   AND (IIF(ISNULL(TT.IsDraft), 0,TT.IsDraft)<>-1)       AND Payment.APTransactionID IS NULL " & lsCriteria)
                lsSqlInsert.Append("  " & vbTab & vbTab & ") BB Group by AcTransactionID,ClassID ")
                lsSqlInsert.Append("  ) AA ")
                lsSqlInsert.Append("  Group By AA.AcTransactionID, AA.AccountID, EntryType,ClassID ")

            End If


            ' The count query is assembled as prefix, then the generated SELECT, then the join
            ' suffix, so its derived table d yields exactly the rows that would be inserted.
            lsSqlSelectForDetailCount.Append(lsSqlInsert)
            lsSqlSelectForDetailCount.Insert(0, lsSelectNewForCount)
            lsSqlSelectForDetailCount.Append(lsJoinNewForCount)


            Dim lnRecordCountInTransactionDetailTable As Integer = 0
            Dim lnRecordCountInTransactionTable As Integer = 0

            ' Counts are taken only for the SQL provider when a single transaction is targeted. In
            ' every other case both counts stay 0, so the test below always rebuilds.
            If _gs_DataProvider.ToUpper = "SQL" AndAlso pAllRecords = False AndAlso pTransactionID <> "" Then
                lnRecordCountInTransactionTable = Convert.ToInt32(gf_ExecuteQueryScalar(lsSqlCount, Nothing, False))
                If lnRecordCountInTransactionTable > 0 Then
                    lnRecordCountInTransactionDetailTable = Convert.ToInt32(gf_ExecuteQueryScalar(lsSqlSelectForDetailCount.ToString, Nothing, False))
                End If
            End If
            lsSqlSelectForDetailCount.Clear()
            lsSqlSelectForDetailCount.Append(lsSqlInsert)

            ' The generated rows are loaded once and reused both for the size comparison and as
            ' the source for the insert.
            Dim loDKTable As DataTable = gf_GetDataTable(lsSqlInsert.ToString, _cnGlobalBQAccounting)
            Dim lnLoDKTableCount As Integer = 0
            If loDKTable IsNot Nothing AndAlso loDKTable.Rows.Count > 0 Then
                lnLoDKTableCount = loDKTable.Rows.Count
            End If

            ' The rows are rebuilt when nothing is stored yet, when not every stored row matches a
            ' generated one, or when the number of generated rows differs from the stored count.
            ' Example: 2 stored rows that both match and 2 generated rows skip the write; 2 stored
            ' and 3 generated trigger a rebuild.
            If lnRecordCountInTransactionDetailTable <> lnRecordCountInTransactionTable Or lnRecordCountInTransactionTable = 0 Or lnLoDKTableCount <> lnRecordCountInTransactionTable Then
                ' Existing rows are deleted only for a single transaction. In list or all-records
                ' runs, the new rows are added alongside whatever is already stored.
                If pNoDelete = False AndAlso pTransactionID <> "" Then
                    DeleteARTransactionDetail(pTransactionID, Nothing)
                End If

                ' WHERE 1=2 returns no rows but gives the adapter the table's schema, so the
                ' command builder can derive the INSERT statement from this SELECT.
                Dim lsSqlSelect As String = "SELECT *  FROM ARTransactionDetails WHERE 1=2;"

                Dim loDA As New OleDbDataAdapter(lsSqlSelect, _cnGlobalBQAccounting)

                Dim loCB As New OleDbCommandBuilder(loDA)
                ' OverwriteChanges makes the builder's generated UPDATE and DELETE commands match
                ' on the key only; the rows added here are all inserts.
                loCB.ConflictOption = ConflictOption.OverwriteChanges
                Dim loDataTable As New DataTable
                Dim loDataRow As DataRow
                loDA.Fill(loDataTable)
                loDataTable.AcceptChanges()
                For Each loDK As DataRow In loDKTable.Rows
                    loDataRow = loDataTable.NewRow

                    ' The zero-GUID placeholder from the query is replaced by a fresh GUID per
                    ' row. LinkedRecordID ties each detail row back to its TransactionTable
                    ' record.
                    loDataRow("TransactionDetailID") = Guid.NewGuid
                    loDataRow("LinkedRecordID") = loDK("AcTransactionID")

                    loDataRow("TransactionType") = loDK("TransactionType")
                    ' A NULL IsParent is stored as 0; debit rows carry 0 and credit rows -1 from
                    ' the query.
                    loDataRow("IsParent") = IIf(IsDBNull(loDK("IsParent")), 0, loDK("IsParent"))
                    loDataRow("MasterRecordID") = loDK("MasterRecordID")
                    loDataRow("ClassID") = loDK("ClassID")
                    loDataRow("TransactionDate") = loDK("TransacTionDate")
                    loDataRow("DebitAccountID") = loDK("DebitAccountID")
                    loDataRow("CreditAccountID") = loDK("CreditAccountID")
                    loDataRow("DebitAmount") = loDK("DebitAmount")
                    loDataRow("CreditAmount") = loDK("CreditAmount")
                    loDataRow("ThisAccountID") = loDK("ThisAccountID")
                    loDataRow("LastUpdated") = loDK("LastUpdated")
                    ' Every inserted row is marked as neither an adjustment nor a top row, with a
                    ' CashRatio of 1.
                    loDataRow("IsAdjustment") = 0
                    loDataRow("IsTopRow") = 0
                    loDataRow("CashRatio") = 1

                    loDataTable.Rows.Add(loDataRow)
                Next

                ' Update sends each row added in the loop to the database as an INSERT through the
                ' builder's command.
                loDA.Update(loDataTable)

            End If
            ' The account-remapping UPDATEs run only in bulk mode (all records, or a list without
            ' a single ID). The criteria are appended only for a list, so an all-records run
            ' updates every matching row.
            If pAllRecords OrElse pTransactionID = "" Then
                lsSqlInsert.Clear()
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' Invoice-retainer rows with no PayID that still credit the global retainer
                    ' liability are switched to the project's LiabilityAccountID, falling back to
                    ' that same global account when the project has none.
                    lsSqlInsert.Append("UPDATE AR SET AR.CreditAccountID=ISNULL(P.LiabilityAccountID,'" & cDefaultRetainerLiabilityAccount & "'),AR.ThisAccountID=ISNULL(P.LiabilityAccountID,'" & cDefaultRetainerLiabilityAccount & "') ")
                    lsSqlInsert.Append(" FROM ((TransactionTable TT INNER JOIN Project P  ON TT.ProjectID=P.ProjectID) INNER JOIN ARTransactionDetails AR ON AR.LinkedRecordID=TT.TransactionID) WHERE TT.PayID IS NULL AND TT.InvRetainerAmtApplied<>0 AND TT.InvRetainerAmtApplied IS NOT NULL " &
                                           "  AND AR.CreditAccountID='" & cDefaultRetainerLiabilityAccount & "'  " &
                    " ")


                    If pAllRecords = False Then lsSqlInsert.Append(lsCriteria)
                    gf_ExecuteQuery(lsSqlInsert.ToString, Nothing, 90)

                    lsSqlInsert.Clear()
                    ' Method-3 payment rows (PayID set) still debiting the default income account
                    ' are switched to the project's IncomeAccountID, falling back to the default
                    ' when the project has none.
                    lsSqlInsert.Append("UPDATE AR SET AR.DebitAccountID=ISNULL(P.IncomeAccountID,'" & cDefaultIncomeAccount & "'),AR.ThisAccountID=ISNULL(P.IncomeAccountID,'" & cDefaultIncomeAccount & "') ")
                    lsSqlInsert.Append(" FROM ((TransactionTable TT INNER JOIN Project P  ON TT.ProjectID=P.ProjectID) INNER JOIN ARTransactionDetails AR ON AR.LinkedRecordID=TT.TransactionID) WHERE TT.PayID IS NOT NULL  " &
                                            " AND AR.DebitAccountID='" & ccDefaultIncomeAccount & "'  AND TT.PaymentMethod=3  " &
                    " ")

                    If pAllRecords = False Then lsSqlInsert.Append(lsCriteria)
                    gf_ExecuteQuery(lsSqlInsert.ToString, Nothing, 90)

                    lsSqlInsert.Clear()
                    ' Non-parent rows of type 30 take the transaction's own IncomeAccountID when
                    ' it is set; both the debit account and ThisAccountID change, so the two stay
                    ' equal.
                    lsSqlInsert.Append("UPDATE ARTD SET ARTD.DebitAccountID=TT.IncomeAccountID, ARTD.ThisAccountID=TT.IncomeAccountID ")
                    lsSqlInsert.Append("FROM ARTransactionDetails ARTD INNER JOIN TransactionTable TT ON ARTD.LinkedRecordID=TT.TransactionID ")
                    lsSqlInsert.Append("WHERE ARTD.TransactionType=30 AND IsParent=0 AND TT.IncomeAccountID IS NOT NULL ")
                    If pAllRecords = False Then lsSqlInsert.Append(lsCriteria)
                    gf_ExecuteQuery(lsSqlInsert.ToString, Nothing, 90)
                Else
                    ' This provider's UPDATE places the joined tables before SET, but it applies
                    ' the same retainer-liability remapping as the SQL statement above.
                    lsSqlInsert.Append("UPDATE    ((TransactionTable TT INNER JOIN Project P  ON TT.ProjectID=P.ProjectID) INNER JOIN ARTransactionDetails AR ON AR.LinkedRecordID=TT.TransactionID)  SET AR.CreditAccountID=IIF(ISNULL(P.LiabilityAccountID),'" & cDefaultRetainerLiabilityAccount & "',P.LiabilityAccountID),AR.ThisAccountID=IIF(ISNULL(P.LiabilityAccountID),'" & cDefaultRetainerLiabilityAccount & "',P.LiabilityAccountID) ")
                    lsSqlInsert.Append(" WHERE TT.PayID IS NULL AND TT.InvRetainerAmtApplied<>0 AND TT.InvRetainerAmtApplied IS NOT NULL " &
                                      " AND AR.CreditAccountID='" & cDefaultRetainerLiabilityAccount & "' " &
                    "")

                    If pAllRecords = False Then lsSqlInsert.Append(lsCriteria)
                    gf_ExecuteQuery(lsSqlInsert.ToString, Nothing, 90)

                    lsSqlInsert.Clear()
                    ' The same method-3 income remapping as the SQL branch, in this provider's
                    ' join-then-SET form.
                    lsSqlInsert.Append("UPDATE    ((TransactionTable TT INNER JOIN Project P  ON TT.ProjectID=P.ProjectID) INNER JOIN ARTransactionDetails AR ON AR.LinkedRecordID=TT.TransactionID)  SET AR.DebitAccountID=IIF(ISNULL(P.IncomeAccountID),'" & cDefaultIncomeAccount & "',P.IncomeAccountID),AR.ThisAccountID=IIF(ISNULL(P.IncomeAccountID),'" & cDefaultIncomeAccount & "',P.IncomeAccountID) ")
                    lsSqlInsert.Append(" WHERE TT.PayID IS NOT NULL  AND AR.DebitAccountID='" & cDefaultIncomeAccount & "'  AND TT.PaymentMethod=3 ")


                    If pAllRecords = False Then lsSqlInsert.Append(lsCriteria)
                    gf_ExecuteQuery(lsSqlInsert.ToString, Nothing, 90)

                    lsSqlInsert.Clear()

                    lsSqlInsert.Clear()
                    ' The same type-30 IncomeAccountID remapping as the SQL branch.
                    lsSqlInsert.Append("UPDATE ARTransactionDetails ARTD INNER JOIN TransactionTable TT ON ARTD.LinkedRecordID=TT.TransactionID ")
                    lsSqlInsert.Append("SET ARTD.DebitAccountID=TT.IncomeAccountID, ARTD.ThisAccountID=TT.IncomeAccountID ")
                    lsSqlInsert.Append("WHERE ARTD.TransactionType=30 AND IsParent=0 AND TT.IncomeAccountID IS NOT NULL ")
                    If pAllRecords = False Then lsSqlInsert.Append(lsCriteria)
                    gf_ExecuteQuery(lsSqlInsert.ToString, Nothing, 90)

                End If

            End If
        Catch ex As Exception
            ' The exception is logged and the method returns normally, so callers get no signal
            ' that the rows were not written or remapped.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Class
End Namespace
