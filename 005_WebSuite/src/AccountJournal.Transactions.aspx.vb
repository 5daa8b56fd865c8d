' Loads the account journal grid for one account and date range. One UNION ALL query is built and
' run: grouped AP transactions that touch the account, an extra AP branch (only when the account
' owns non-type-20 detail rows), and AR detail rows. The results go into the shared DataSet dsAP.
' Empty schema-only tables with generated commands are added for saving edits later. The adapters,
' the result table and the detail rows are kept in Session and ViewState for later postbacks, and
' the opening balance is stored before fp_CalculateBalance runs. The SQL and Jet providers get
' different expressions, and Jet text such as IIF, SWITCH and #dates# is used whenever the
' provider is not "SQL".
Imports System.Data
Imports System.Web
Imports BQTimeLock2017
Imports System.Web.UI.WebControls

Partial Public Class AccountJournal
    Inherits BasePage

    ''' <summary>
    ''' Rebuilds every data adapter and the dsAP DataSet from scratch on each call, then rebinds
    ''' gridAcctJournal. Any exception is logged, not rethrown, so a failure part-way can leave some
    ''' fields and session entries from this call and others from the previous one.
    ''' </summary>
    Private Sub fp_FillTransactions()
        Try

            hdnBlankEntryPresent.Value = "false"
            ' The account ID comes from ViewState. fp_SqlText doubles its quotes for use inside
            ' '...' literals, and turns Nothing into "".
            fAccountID = CStr(ViewState("AccountID_AJ"))
            Dim lsAccountID As String = fp_SqlText(fAccountID)

            ' An empty date box defaults to today, and the box itself is updated, so the user sees
            ' the range that was used.
            If txtFromDate.Text = "" Then txtFromDate.Text = CStr(Now.Date)
            If txtToDate.Text = "" Then txtToDate.Text = CStr(Now.Date)
            Dim lsFromDate As String = CStr(DateAdd(DateInterval.Day, 0, CDate(txtFromDate.Text)))
            ' The end date is moved one day forward and compared with <, which makes the To date
            ' inclusive for any time of day. For example, a To date of 5 March becomes < 6 March,
            ' so an entry at 5 March 23:59 is still included.
            Dim lsToDate As String = CStr(DateAdd(DateInterval.Day, 1, CDate(txtToDate.Text)))
            lsFromDate = MakeUSDATE(CDate(lsFromDate), False)
            lsToDate = MakeUSDATE(CDate(lsToDate), False)

            Dim sSplitQuery As String = ""
            Dim sTransactionsQuery As String = ""
            Dim lsCriteria As String = ""

            ' SQL Server takes dates as quoted strings, while Jet needs #...# date delimiters. The
            ' same lsCriteria is reused with "APT." stripped for the AR branch.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                lsCriteria = lsCriteria & " APT.TransactionDate>='" & lsFromDate & "'  " & _
                                          "AND APT.TransactionDate<'" & lsToDate & "'  "
            Else
                lsCriteria = lsCriteria & " APT.TransactionDate>=#" & lsFromDate & "#  " & _
                                          "AND APT.TransactionDate<#" & lsToDate & "#  "
            End If

            ' The outer SELECT wraps the grouped AP query as Q and joins it to APD, which supplies
            ' the Account column. The column order here sets the positions that every UNION ALL
            ' branch below must follow.
            sTransactionsQuery = "SELECT Q.*,APD.Account  FROM (" & _
            "SELECT APT.AptransactionID AS [APTransactionID],"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.PayeeID) AS Payee,"
            sTransactionsQuery = sTransactionsQuery + "Max(APT.TransactionDate) AS [Transaction Date],"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' On SQL Server, CheckID and the memo are converted to varchar so that MAX can
                ' aggregate them under the GROUP BY.
                sTransactionsQuery = sTransactionsQuery + "MAX(CONVERT(varchar(40),APT.CheckID)) AS CheckID,"
                sTransactionsQuery = sTransactionsQuery + "MAX(CONVERT(VARCHAR(8000),APT.TransactionMemo)) AS [Transaction Memo],"
            Else
                sTransactionsQuery = sTransactionsQuery + "MAX(APT.CheckID) AS CheckID,"
                ' On Jet, a Null memo becomes '' before CSTR, so the aggregated memo is always a
                ' string.
                sTransactionsQuery = sTransactionsQuery + " MAX(CSTR(IIF( ISNULL( APT.TransactionMemo),'',APT.TransactionMemo))) AS [Transaction Memo],"
            End If
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.TransactionAmount) AS TransactionAmount,"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.TransactionType) AS [Type],"
            sTransactionsQuery = sTransactionsQuery + "0.01 AS Balance,"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.Ref) AS Ref,"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.PayeeType) AS PayeeType,"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.CreatedOn) AS CreatedOn,"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.LastUpdatedBy) AS LastUpdatedBy,"
            sTransactionsQuery = sTransactionsQuery + "MAX(APT.LastUpdated) AS LastUpdated,"
            ' Rows from this branch are flagged -1 as saved. The AR branch supplies -1 at the same
            ' position.
            sTransactionsQuery = sTransactionsQuery + "-1 AS IsSavedTransaction,"
            ' Increase and Decrease depend on the account's side. For a debit account, debits
            ' raise the balance. For example, a 100 debit and a 30 credit show as Increase 100 and
            ' Decrease 30. The sides swap otherwise, including when the ViewState flag is missing.
            If Me.ViewState("fIsDebitAccount") IsNot Nothing AndAlso _
               Me.ViewState("fIsDebitAccount") = True Then
                sTransactionsQuery = sTransactionsQuery & "SUM(DebitAmount) as Increase,"
                sTransactionsQuery = sTransactionsQuery & "SUM(CreditAmount) as Decrease,"
            Else
                sTransactionsQuery = sTransactionsQuery & "SUM(CreditAmount) as Increase,"
                sTransactionsQuery = sTransactionsQuery & "SUM(DebitAmount) as Decrease,"
            End If
            ' IsParentEntry is -1 when the transaction's parent account is the journal account,
            ' and 0 otherwise.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & _
                "MAX(CASE WHEN APT.ParentAccountID='" & lsAccountID & "' THEN -1 ELSE 0 END) AS IsParentEntry,"
            Else
                sTransactionsQuery = sTransactionsQuery & _
                "MAX(IIF(APT.ParentAccountID='" & lsAccountID & "' ,-1 , 0)) AS " & _
                "IsParentEntry,"
            End If

            sTransactionsQuery = sTransactionsQuery & "MAX(APT.ParentAccountID) AS ParentAccountID ,"
            ' OriginalTransAmount holds the header TransactionAmount only for transactions
            ' parented by this account, and 0 for the others.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & _
                "MAX(CASE WHEN APT.ParentAccountID = '" & lsAccountID & "' THEN "
                sTransactionsQuery = sTransactionsQuery & _
                "APT.TransactionAmount "
                sTransactionsQuery = sTransactionsQuery & _
                "ELSE "
                sTransactionsQuery = sTransactionsQuery & _
                "0 "
                sTransactionsQuery = sTransactionsQuery & _
                "END) AS OriginalTransAmount,"
            Else
                sTransactionsQuery = sTransactionsQuery & _
                "MAX(IIF(APT.ParentAccountID = '" & lsAccountID & "',"
                sTransactionsQuery = sTransactionsQuery & _
                "APT.TransactionAmount,"
                sTransactionsQuery = sTransactionsQuery & _
                "0)) "
                sTransactionsQuery = sTransactionsQuery & _
                "AS OriginalTransAmount,"
            End If
            ' EntryPartShare adds up each detail row's own amount. It takes CreditAmount when
            ' DebitAccountID is Null, and DebitAmount otherwise.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & _
                "SUM(CASE WHEN APTD.DebitAccountID IS NULL THEN "
                sTransactionsQuery = sTransactionsQuery & _
                " APTD.CreditAmount "
                sTransactionsQuery = sTransactionsQuery & _
                "ELSE "
                sTransactionsQuery = sTransactionsQuery & _
                "APTD.DebitAmount "
                sTransactionsQuery = sTransactionsQuery & _
                "End "
                sTransactionsQuery = sTransactionsQuery & _
                ") AS EntryPartShare, "

            Else
                sTransactionsQuery = sTransactionsQuery & _
                "SUM(IIF(APTD.DebitAccountID IS NULL, "
                sTransactionsQuery = sTransactionsQuery & _
                " APTD.CreditAmount,"
                sTransactionsQuery = sTransactionsQuery & _
                "APTD.DebitAmount)) "
                sTransactionsQuery = sTransactionsQuery & _
                "AS EntryPartShare, "
            End If
            ' IsCleared maps as follows: Null or 0 gives 'FALSE', 1 or -1 gives 'TRUE', and 2
            ' gives ''. MAX then compares strings, so 'TRUE' beats 'FALSE', which beats ''. If any
            ' matching detail row is cleared, the whole transaction shows TRUE.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & "MAX(CASE WHEN APTD.IsCleared IS NULL THEN 'FALSE' WHEN APTD.IsCleared=0 THEN 'FALSE' WHEN APTD.IsCleared=1 THEN 'TRUE' WHEN APTD.IsCleared=-1 THEN 'TRUE' WHEN APTD.IsCleared=2 THEN '' END) AS [Cleared],"
                sTransactionsQuery = sTransactionsQuery + "MAX(CONVERT(varchar(40),APTD.ReconID)) AS [ReconID],"
            Else
                sTransactionsQuery = sTransactionsQuery & "MAX(SWITCH (APTD.IsCleared IS NULL,'FALSE',APTD.IsCleared=0,'FALSE',APTD.IsCleared=1,'TRUE',APTD.IsCleared=-1,'TRUE',APTD.IsCleared=2,'')) AS [Cleared],"
                sTransactionsQuery = sTransactionsQuery & "MAX(APTD.ReconID) AS [ReconID],"
            End If
            ' PartTransaction is 0 for this account's own parent entries. Otherwise it is 1 unless
            ' the parent account is flagged ExcludeFromBalanceSheet.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & _
                "MAX(CASE WHEN APT.ParentAccountID = '" & lsAccountID & _
                "' THEN "
                sTransactionsQuery = sTransactionsQuery & _
                "0 "
                sTransactionsQuery = sTransactionsQuery & _
                "ELSE "
                sTransactionsQuery = sTransactionsQuery & _
                "(CASE WHEN AL.ExcludeFromBalanceSheet=0 THEN 1 ELSE 0 END) "
                sTransactionsQuery = sTransactionsQuery & _
                "END) AS PartTransaction "
            Else
                sTransactionsQuery = sTransactionsQuery & _
                "MAX(IIF(APT.ParentAccountID = '" & lsAccountID & _
                "',"
                sTransactionsQuery = sTransactionsQuery & _
                "0,"
                sTransactionsQuery = sTransactionsQuery & _
                    "IIF(AL.ExcludeFromBalanceSheet=0,1,0))) "
                sTransactionsQuery = sTransactionsQuery & _
                "AS PartTransaction "
            End If
            sTransactionsQuery = sTransactionsQuery & ",0 AS IS_CONSOLIDATED_ENTRY "
            sTransactionsQuery = sTransactionsQuery & ",MAX(APT.IsVoid) AS IsVoid "
            ' The joins keep only detail rows posted to this account. Transactions parented
            ' elsewhere are kept whole, but this account's own parent entries keep only detail
            ' rows of TransactionType 20. The count query below looks for the remaining rows.
            sTransactionsQuery = sTransactionsQuery & _
            "FROM ((APTransactionTable APT INNER JOIN APTransactionDetails APTD " & _
                "ON APT.APTransactionID=APTD.APTransactionID) " & _
                "INNER JOIN AccountList AL ON (APT.ParentAccountID=AL.AccountID)) " & _
                "WHERE " & lsCriteria & _
                "  AND (APTD.ThisAccountID = '" & lsAccountID & "' AND ((APT.ParentAccountID<>'" & lsAccountID & "')  OR (APT.ParentAccountID='" & lsAccountID & "' AND   APTD.TransactionType=" & 20 & " ) ))" & _
            "GROUP BY APT.AptransactionID "

            ' APD looks at all detail rows of each transaction, not just this account's. When
            ' there are more than two rows it shows '-split-'. Otherwise it shows the credit or
            ' debit account of a row posted to another account. For example, a three-row entry
            ' shows '-split-'.
            sTransactionsQuery = sTransactionsQuery & _
                ")  Q  INNER JOIN ("
            sTransactionsQuery = sTransactionsQuery & "SELECT ApTransactionID,"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & " CASE WHEN  COUNT(*)  > 2 THEN '-split-' ELSE  MAX(CASE WHEN ThisAccountID<>'" & lsAccountID & "' THEN ISNULL(CreditAccountID , DebitAccountID )END  )END  AS Account"
            Else
                sTransactionsQuery = sTransactionsQuery & " IIF (  COUNT(*)  > 2 , '-split-' ,  MAX(IIF ( ThisAccountID<>'" & lsAccountID & "' , IIF(ISNULL(CreditAccountID), DebitAccountID,CreditAccountID ))  ))  AS Account"
            End If
            sTransactionsQuery = sTransactionsQuery & " FROM  APTransactionDetails  " & _
                                                "Group BY ApTransactionID"
            sTransactionsQuery = sTransactionsQuery & ")  APD  ON Q.APTransactionID=APD.ApTransactionID "

            ' A copy of the finished Q-plus-APD text is kept as the template for the extra branch,
            ' before anything else is appended.
            sSplitQuery = sTransactionsQuery

            Dim lSplitCount As Integer
            Dim lsCriteria_For_Split_Count_query As String = ""
            Dim lsCount_Query As String = ""

            ' Counts this account's own parent-entry detail rows that are not type 20, in the same
            ' date range. These are exactly the rows the first branch left out.
            lsCount_Query = "SELECT COUNT(*) FROM ((APTransactionTable APT INNER JOIN APTransactionDetails APTD " & _
                "ON APT.APTransactionID=APTD.APTransactionID) " & _
                "INNER JOIN AccountList AL ON (APT.ParentAccountID=AL.AccountID)) "
            lsCount_Query = lsCount_Query & "WHERE  " & lsCriteria & _
                "  AND (APTD.ThisAccountID = '" & lsAccountID & "' AND  APT.ParentAccountID='" & lsAccountID & "' and APTD.TransactionType<>20) "

            lSplitCount = gf_ExecuteQueryScalar(lsCount_Query, Session("cnGlobal"), "Integer")
            ' When such rows exist, a second branch is made by text replacement on the template
            ' and added with UNION ALL.
            If lSplitCount > 0 Then

                Dim lsSpltQuery As String = ""
                lsSpltQuery = sSplitQuery
                ' Semicolons are removed so the branch can sit in the middle of the combined
                ' statement.
                lsSpltQuery = lsSpltQuery.Replace(";", " ")

                ' The outer "SELECT Q.*,APD.Account FROM (" wrapper is dropped, leaving the inner
                ' grouped SELECT.
                Dim sOldWord As String = "SELECT Q.*,APD.Account  FROM ("
                Dim sNewWord As String = ""
                lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)

                ' An extra ParentAccountID is added after IsVoid. It fills the position of the
                ' outer Account column, so both branches have 26 columns.
                sOldWord = "MAX(APT.IsVoid) AS IsVoid"
                sNewWord = "MAX(APT.IsVoid) AS IsVoid,MAX(APT.ParentAccountID) AS ParentAccountID "
                lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)

                ' Everything from the last " WHERE " to the end is replaced: the original filter,
                ' its GROUP BY, and the whole APD join. The new WHERE selects the rows the count
                ' query found, and the GROUP BY is added back when the branch is appended.
                sOldWord = lsSpltQuery.Substring(lsSpltQuery.LastIndexOf(" WHERE "), lsSpltQuery.Substring(lsSpltQuery.LastIndexOf(" WHERE ")).Length)
                sNewWord = "WHERE " & lsCriteria & " AND (APTD.ThisAccountID = '" & lsAccountID & "' AND  APT.ParentAccountID='" & lsAccountID & "' and APTD.TransactionType<>20) "
                lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)

                ' This is an exact comparison with "JET", unlike the ToUpper = "SQL" tests
                ' elsewhere. Any other value takes the SQL Server replacements.
                If Session("gs_DataProvider") = "JET" Then
                    sOldWord = "SELECT APT.AptransactionID AS [APTransactionID],"
                    ' The branch is still grouped by transaction, but its key column now carries
                    ' the largest APTransDetailID of each group.
                    sNewWord = "SELECT  MAX(APTD.APTransDetailID)  AS [APTransactionID],"
                    lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)


                    ' Each old fragment must match, character for character, the text built
                    ' earlier, including spacing and the quoted account ID. String.Replace does
                    ' nothing when there is no match, so both places must change together.
                    sOldWord = "MAX(IIF(APT.ParentAccountID='" & lsAccountID & "' ,-1 , 0)) AS " & _
                "IsParentEntry,"
                    sNewWord = "0 AS IsParentEntry,"
                    lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)

                    sOldWord = "MAX(IIF(APT.ParentAccountID = '" & lsAccountID & "',"
                    sOldWord = sOldWord & "0,"
                    sOldWord = sOldWord & _
                        "IIF(AL.ExcludeFromBalanceSheet=0,1,0))) "
                    sOldWord = sOldWord & _
                    "AS PartTransaction "
                    ' In this branch, PartTransaction is always 1 and IsParentEntry is always 0.
                    sNewWord = "1 AS PartTransaction "
                    lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)

                Else
                    sOldWord = "SELECT APT.AptransactionID AS [APTransactionID],"
                    sNewWord = "SELECT  MAX(CONVERT(varchar(40),APTD.APTransDetailID))  AS [APTransactionID],"
                    lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)


                    sOldWord = "MAX(CASE WHEN APT.ParentAccountID='" & lsAccountID & "' THEN -1 ELSE 0 END) AS " & _
                "IsParentEntry,"
                    sNewWord = "0 AS IsParentEntry,"
                    lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)

                    sOldWord = "MAX(CASE WHEN APT.ParentAccountID = '" & lsAccountID & "' THEN "
                    sOldWord = sOldWord & _
                        "0 "
                    sOldWord = sOldWord & _
                    "ELSE "
                    sOldWord = sOldWord & _
                    "(CASE WHEN AL.ExcludeFromBalanceSheet=0 THEN 1 ELSE 0 END) "
                    sOldWord = sOldWord & _
                    "END) AS PartTransaction "
                    sNewWord = "1 AS PartTransaction "
                    lsSpltQuery = lsSpltQuery.Replace(sOldWord, sNewWord)
                End If

                ' Anything from a trailing ORDER BY onward is cut, so the only ordering clause is
                ' the one added at the end of the whole union.
                If sTransactionsQuery.LastIndexOf(" ORDER BY ") > 0 Then
                    sTransactionsQuery = sTransactionsQuery.Replace(sTransactionsQuery.Substring(sTransactionsQuery.LastIndexOf(" ORDER BY ")), " ")
                End If
                sTransactionsQuery = sTransactionsQuery + " UNION ALL " & lsSpltQuery & "GROUP BY APT.AptransactionID "

            End If

            ' The AR branch fills the same 26 positions. LinkedRecordID goes in the key column,
            ' TransactionDate doubles as CreatedOn, and IsParent and ThisAccountID map to
            ' IsParentEntry and ParentAccountID. The signed amount fills both OriginalTransAmount
            ' and EntryPartShare. IS_CONSOLIDATED_ENTRY is -1 and SplitAccount goes in Account.
            sTransactionsQuery = sTransactionsQuery & _
                                        " UNION ALL "
            sTransactionsQuery = sTransactionsQuery + " SELECT ARTransactionDetails.LinkedRecordID,NULL,TransactionDate,NULL,NULL,  "
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & "  ISNULL(DebitAmount,CreditAmount),"
            Else
                sTransactionsQuery = sTransactionsQuery & "  IIF(ISNULL(DebitAmount),CreditAmount,DebitAmount),"
            End If
            sTransactionsQuery = sTransactionsQuery + " TransactionType, 0.01, NULL, NULL, TransactionDate, "
            sTransactionsQuery = sTransactionsQuery + " NULL,Lastupdated,-1,"

            Dim sFilter As String

            sFilter = CStr(0)
            ' Here the debit/credit side comes from gf_IsCreditOrDebitAccount, not from the
            ' ViewState flag used above. "CREDIT" puts CreditAmount in the Increase position.
            If gf_IsCreditOrDebitAccount(sFilter, False, fAccountID) = "CREDIT" Then
                sTransactionsQuery = sTransactionsQuery + " CreditAmount, DebitAmount, "
            Else
                sTransactionsQuery = sTransactionsQuery + " DebitAmount, CreditAmount, "
            End If


            sTransactionsQuery = sTransactionsQuery + " IsParent, ThisAccountID, "

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & "  ISNULL(DebitAmount,CreditAmount),"
                sTransactionsQuery = sTransactionsQuery & "  ISNULL(DebitAmount,CreditAmount),"
            Else
                sTransactionsQuery = sTransactionsQuery & "  IIF(ISNULL(DebitAmount),CreditAmount,DebitAmount),"
                sTransactionsQuery = sTransactionsQuery & "  IIF(ISNULL(DebitAmount),CreditAmount,DebitAmount),"
            End If
            sTransactionsQuery = sTransactionsQuery + "'FALSE',NULL,0,-1,0, SplitAccount  "

            sTransactionsQuery = sTransactionsQuery + " From ARTransactionDetails INNER JOIN "

            ' ARCount finds the linked records that have a row on this account in the date range,
            ' then counts their rows on other accounts. More than one gives 'SPLIT'; otherwise it
            ' gives that single other account. The inner join drops AR records with no row on
            ' another account.
            sTransactionsQuery = sTransactionsQuery + " (SELECT  "
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sTransactionsQuery = sTransactionsQuery & "  Case WHEN Count(*)>1 THEN 'SPLIT' ELSE MAX(ARD1.ThisAccountID) END AS SplitAccount, "
            Else
                sTransactionsQuery = sTransactionsQuery & "  IIF ( Count(*)>1 , 'SPLIT' , MAX(ARD1.ThisAccountID) ) AS SplitAccount, "
            End If
            sTransactionsQuery = sTransactionsQuery + "ARD1.LinkedRecordID  FROM ARTransactionDetails  ARD1 INNER JOIN "
            ' Removing "APT." lets the shared date criteria refer to the unqualified
            ' ARTransactionDetails columns.
            sTransactionsQuery = sTransactionsQuery + " (SELECT Distinct LinkedRecordID  FROM ARTransactionDetails WHERE  " & lsCriteria.Replace("APT.", "") & "  AND  ThisAccountID='" & lsAccountID & "'    " + _
            "GROUP BY LinkedRecordID ) ARD2  ON ARD2.LinkedRecordID=ARD1.LinkedRecordID   WHERE ThisAccountID<>'" & lsAccountID & "'  GROUP BY ARD1.LinkedRecordID "
            sTransactionsQuery = sTransactionsQuery + ") ARCount "
            sTransactionsQuery = sTransactionsQuery + " ON ARTransactionDetails.LinkedRecordID=ARCount.LinkedRecordID "
            sTransactionsQuery = sTransactionsQuery & _
                                        "  WHERE  " & lsCriteria.Replace("APT.", "") & "  AND  ThisAccountID='" & lsAccountID & "'"
            ' With the extra branch present, ordering is by position. Positions 3 and 11 are
            ' Transaction Date and CreatedOn. Without it, the column names from the first branch
            ' are used.
            If lSplitCount > 0 Then
                sTransactionsQuery = sTransactionsQuery & " ORDER BY 3,11 "
            Else
                sTransactionsQuery = sTransactionsQuery & _
                "ORDER BY [Transaction Date], CreatedOn; "
            End If

            daAPTransaction = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            dsAP = New DataSet
            daAPTransaction.Fill(dsAP, "APTransaction")

            ' The opening balance is the account balance as of the From date. It is kept in
            ' ViewState as the starting point for the running balance.
            fdRunningBalance = CDec(gf_AccountBalance(fAccountID, CDate(txtFromDate.Text)))
            fdOpenningBalance = fdRunningBalance

            Me.ViewState("fdRunningBalance") = fdOpenningBalance

            ' WHERE 1=2 returns no rows but loads the table schema. The command builder uses that
            ' schema to generate INSERT, UPDATE and DELETE commands.
            sTransactionsQuery = "SELECT * FROM APTransactionTable WHERE 1=2;"
            daAPTransaction_Update = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            daAPTransaction_Update.Fill(dsAP, "APTransaction_1")

            Dim cmdBuilder As New OleDb.OleDbCommandBuilder(daAPTransaction_Update)
            ' OverwriteChanges makes the generated UPDATE and DELETE match on the primary key
            ' only, so the values are not checked against what was originally read.
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            daAPTransaction_Update.InsertCommand = cmdBuilder.GetInsertCommand()
            daAPTransaction_Update.UpdateCommand = cmdBuilder.GetUpdateCommand()
            daAPTransaction_Update.DeleteCommand = cmdBuilder.GetDeleteCommand()


            ' Loads every detail row of the transactions that touch this account, including rows
            ' on other accounts. The relation below links these rows to the grid rows.
            sTransactionsQuery = GetAPTransDetailQuery()
            daAPTransactionDetails = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            daAPTransactionDetails.Fill(dsAP, "APTransactionDetails")

            sTransactionsQuery = "SELECT * FROM APTransactionDetails WHERE 1=2;"
            daAPTransactionDetails_Update = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            daAPTransactionDetails_Update.Fill(dsAP, "APTransactionDetails_1")

            cmdBuilder = New OleDb.OleDbCommandBuilder(daAPTransactionDetails_Update)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            daAPTransactionDetails_Update.InsertCommand = cmdBuilder.GetInsertCommand()
            daAPTransactionDetails_Update.UpdateCommand = cmdBuilder.GetUpdateCommand()
            daAPTransactionDetails_Update.DeleteCommand = cmdBuilder.GetDeleteCommand()

            'CheckDetails Adapter Definition
            sTransactionsQuery = "SELECT CheckDetails.* FROM CheckDetails WHERE 1=2; "
            daAPCheckDetails = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            cmdBuilder = New OleDb.OleDbCommandBuilder(daAPCheckDetails)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            daAPCheckDetails.InsertCommand = cmdBuilder.GetInsertCommand()
            daAPCheckDetails.UpdateCommand = cmdBuilder.GetUpdateCommand()
            daAPCheckDetails.DeleteCommand = cmdBuilder.GetDeleteCommand()

            ' This Fill only adds an empty CheckDetails table to dsAP, because the query returns
            ' no rows. It runs after the commands are generated. Deposit and DepositDetails follow
            ' the same pattern.
            daAPCheckDetails.Fill(dsAP, "CheckDetails")

            'Deposit Adapter Definition
            sTransactionsQuery = "SELECT Deposit.* FROM Deposit WHERE 1=2; "
            daAPDeposit = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            cmdBuilder = New OleDb.OleDbCommandBuilder(daAPDeposit)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            daAPDeposit.InsertCommand = cmdBuilder.GetInsertCommand()
            daAPDeposit.UpdateCommand = cmdBuilder.GetUpdateCommand()
            daAPDeposit.DeleteCommand = cmdBuilder.GetDeleteCommand()

            daAPDeposit.Fill(dsAP, "Deposit")

            'DepositDetails Adapter Definition
            sTransactionsQuery = "SELECT DepositDetails.* FROM DepositDetails WHERE 1=2; "
            daAPDepositDetails = New OleDb.OleDbDataAdapter(sTransactionsQuery, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            cmdBuilder = New OleDb.OleDbCommandBuilder(daAPDepositDetails)
            cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            daAPDepositDetails.InsertCommand = cmdBuilder.GetInsertCommand()
            daAPDepositDetails.UpdateCommand = cmdBuilder.GetUpdateCommand()
            daAPDepositDetails.DeleteCommand = cmdBuilder.GetDeleteCommand()

            daAPDepositDetails.Fill(dsAP, "DepositDetails")

            Dim decAmount As DataColumn
            Dim decDecrease As New System.Data.DataColumn("Decrease", Type.GetType("System.Double"))
            Dim decIncrease As New System.Data.DataColumn("Increase", Type.GetType("System.Double"))

            ' Amount is added empty to the detail table, for later code to fill in.
            decAmount = New System.Data.DataColumn("Amount", Type.GetType("System.Double"))
            dsAP.Tables("APTransactionDetails").Columns.Add(decAmount)
            ' Passing False skips creating unique and foreign-key constraints. Duplicate or
            ' unmatched APTransactionID values across the union branches therefore do not make Add
            ' throw.
            dsAP.Relations.Add("AP", dsAP.Tables("APTransaction").Columns("APTransactionID"), dsAP.Tables("APTransactionDetails").Columns("APTransactionID"), False)
            Dim dt As DataTable = dsAP.Tables("APTransaction")

            gridAcctJournal.VirtualItemCount = dt.Rows.Count
            gridAcctJournal.PageSize = CInt(ddRows.SelectedValue)

            Dim lnMaxPageIndex As Int16 = 0
            If dt.Rows.Count > 0 Then
                ' This is the last valid page index. For example, 45 rows at 20 per page gives
                ' Floor(44/20) = 2, so an index of 3 left from an earlier, larger result resets to
                ' 0.
                lnMaxPageIndex = CShort(Math.Floor((dt.Rows.Count - 1) / CDbl(gridAcctJournal.PageSize)))
                If gridAcctJournal.CurrentPageIndex > lnMaxPageIndex Then
                    gridAcctJournal.CurrentPageIndex = 0
                End If
            End If

            ' The bound table and the detail rows are stored in Session for later postbacks.
            Session("fdt_AccountJournal") = dt
            Session("APTransactionDetails_AJ") = dsAP.Tables("APTransactionDetails")
            fp_BindGrid(dt, gridAcctJournal, "")
            ' The blank row is added only after binding, when the grid has no items.
            fp_AddDummyRowInAJGrid()

            SaveAdapterStateInSessions()

            ' The balance calculation runs last, after binding and after the opening balance is
            ' stored in ViewState.
            fp_CalculateBalance()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the detail-row query by joining APTransactionDetails to itself. A row appears when
    ''' some other row of the same transaction exists and either row is on this account, so all
    ''' sibling rows of the account's transactions are returned. GROUP BY AD1's keys collapses the
    ''' repeats: in a three-row transaction, each row matches two siblings and appears once.
    ''' Transactions with a single detail row never appear. Account and calcAccountType are returned
    ''' as empty strings.
    ''' </summary>
    Private Function GetAPTransDetailQuery() As String
        Dim sTransactionsQuery As String

        sTransactionsQuery = "SELECT AD1.APTransDetailID,"
        sTransactionsQuery = sTransactionsQuery & "AD1.APTransactionID, MAX(AD1.DebitAccountID) AS DebitAccountID,"
        sTransactionsQuery = sTransactionsQuery & "MAX(AD1.CreditAccountID) AS CreditAccountID,"
        sTransactionsQuery = sTransactionsQuery & "MAX(AD1.DebitAmount) AS DebitAmount, MAX(AD1.CreditAmount) AS CreditAmount, '' AS Account, "
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            sTransactionsQuery = sTransactionsQuery + "MAX(Convert(Varchar(8000),AD1.TransactionMemo)) AS TransactionMemo,"
        Else
            sTransactionsQuery = sTransactionsQuery & " MAX(CSTR(IIF( ISNULL( AD1.TransactionMemo),'',AD1.TransactionMemo))) AS TransactionMemo,"
        End If
        sTransactionsQuery = sTransactionsQuery & "MAX(AD1.IsCleared) AS [IsCleared],"
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            sTransactionsQuery = sTransactionsQuery & "MAX(CONVERT(varchar(40),AD1.ReconID)) AS [ReconID],"
        Else
            sTransactionsQuery = sTransactionsQuery & "MAX(AD1.ReconID) AS [ReconID],"
        End If
        sTransactionsQuery = sTransactionsQuery & "MAX(AD1.LastUpdated) AS LastUpdated,MAX(AD1.LastUpdatedBy) AS LastUpdatedBy,"
        sTransactionsQuery = sTransactionsQuery & "MAX(AD1.PayeeID) AS PayeeID,MAX(AD1.PayeeType) AS PayeeType,Max(AD1.TransactionType) AS TransactionType,MAX(AD1.TransactionDate) AS TransactionDate,"
        sTransactionsQuery = sTransactionsQuery & "MAX(AD1.AccountLineIDType) AS AccountLineIDType,MAX(AD1.AccountLineID) AS AccountLineID,'' AS calcAccountType,MAX(AD1.CreatedOn) AS CreatedOn,MAX(AD1.ThisAccountID) AS ThisAccountID "
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            sTransactionsQuery = sTransactionsQuery + ",MAX(AD1.HasTE) AS HasTE, MAX(CAST(AD1.ClassID AS nVARCHAR(65))) AS ClassID, MAX(AD1.Ref) As Ref "
        Else
            sTransactionsQuery = sTransactionsQuery + ",MAX(AD1.HasTE) AS HasTE, MAX(AD1.ClassID) AS ClassID, MAX(AD1.Ref) As Ref "
        End If
        sTransactionsQuery = sTransactionsQuery & "FROM APTransactionDetails AD1 INNER JOIN APTransactionDetails AD2 ON  AD1.AptransactionID=AD2.AptransactionID "
        sTransactionsQuery = sTransactionsQuery + "WHERE AD1.APtransDetailID <> AD2.APtransDetailID  AND (AD1.ThisAccountID ='" & fp_SqlText(fAccountID) & "' OR AD2.ThisAccountID='" & fp_SqlText(fAccountID) & "') "
        sTransactionsQuery = sTransactionsQuery + "GROUP BY AD1.APtransDetailID,AD1.APTransactionID "
        ' Jet orders by the aggregate expressions themselves, while SQL Server orders by their
        ' aliases.
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            sTransactionsQuery = sTransactionsQuery & "ORDER BY TransactionDate, CreatedOn;"
        Else
            sTransactionsQuery = sTransactionsQuery & "ORDER BY MAX(AD1.TransactionDate), MAX(AD1.CreatedOn);"
        End If
        GetAPTransDetailQuery = sTransactionsQuery
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can be placed inside a '...' SQL literal, and returns
    ''' "" for Nothing.
    ''' </summary>
    Private Function fp_SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Stores each adapter under a key ending in _AJ so later postbacks can reuse them. It must run
    ''' after fp_FillTransactions has created all of them.
    ''' </summary>
    Private Sub SaveAdapterStateInSessions()
        Session("daAPTransaction_AJ") = daAPTransaction
        Session("daAPTransaction_Update_AJ") = daAPTransaction_Update
        Session("daAPTransactionDetails_AJ") = daAPTransactionDetails
        Session("daAPTransactionDetails_Update_AJ") = daAPTransactionDetails_Update
        Session("daAPCheckDetails_AJ") = daAPCheckDetails
        Session("daAPDeposit_AJ") = daAPDeposit
        Session("daAPDepositDetails_AJ") = daAPDepositDetails
    End Sub

    ''' <summary>
    ''' Adds one blank row through AddNewRow when the bound grid shows no items, so the journal
    ''' always has a row to edit.
    ''' </summary>
    Private Sub fp_AddDummyRowInAJGrid()
        If gridAcctJournal.Items.Count = 0 Then
            AddNewRow(True, False)
        End If
    End Sub

End Class
