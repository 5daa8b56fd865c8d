Imports WebSuite.AuditLogDetails

Partial Public Class BankRegister
    Inherits BasePage

#Region "Fill Transactions"
    ''' <summary>
    ''' Builds the bank register for the selected account and date range. It fills dsAP with one
    ''' grouped row per AP transaction that touches the account, plus extra rows for transactions
    ''' the account owns when any exist, plus AR detail lines on the account. It also loads the
    ''' detail lines and empty CheckDetails, Deposit and DepositDetails tables that have insert,
    ''' update and delete commands. The result is stored in session, bound to the grid, and
    ''' balanced. Any exception is logged and not rethrown, so callers carry on with whatever was
    ''' set before the failure.
    ''' </summary>
    Private Sub fp_FillTransactions()
        Try
            hdnBlankEntryPresent.Value = "false"
            If txtFromDate.Text = "" Then
                'This condition is checked when all transactions are deleted and page is refreshed after that
                txtFromDate.Text = Now.Date
            End If
            If txtToDate.Text = "" Then
                'This condition is checked when all transactions are deleted and page is refreshed after that
                txtToDate.Text = Now.Date
            End If
            ' Both bounds are widened by one day because the filter below uses strict > and <
            ' comparisons. A range from day D to day E becomes > D-1 and < E+1, so every row dated
            ' E, including one with a time of day, still passes. Assigning the DateAdd result to a
            ' String turns it into text here.
            Dim sTempFromDate As String = DateAdd(DateInterval.Day, -1, CDate(txtFromDate.Text))
            Dim sTempToDate As String = DateAdd(DateInterval.Day, 1, CDate(txtToDate.Text))

            ' The text dates are rewritten by mdlGProc.MakeUSDATE before they go into the SQL text
            ' as literals.
            sTempFromDate = mdlGProc.MakeUSDATE(sTempFromDate, False)
            sTempToDate = mdlGProc.MakeUSDATE(sTempToDate, False)

            'Only APTransactionTable records with at least one line impacting the bank register

            Dim strFilter As String = ""
            'For SQL comparison for date value should be applied with single quotes
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' SQL Server date literals go in single quotes.
                strFilter += " APT.TransactionDate>'" & sTempFromDate & "'" & _
                    "  AND APT.TransactionDate<'" & sTempToDate & "'  "
            Else
                ' Every other provider takes the Jet/Access form, which wraps dates in #
                ' delimiters.
                strFilter += " APT.TransactionDate>#" & sTempFromDate & "#" & _
                    "  AND APT.TransactionDate<#" & sTempToDate & "#  "
            End If

            Dim strSelQuery, strSelect As String

            ' The inner query Q gives one row per APTransactionID. The outer join to APD adds the
            ' Account column worked out over all of that transaction's detail lines.
            strSelQuery = "SELECT Q.*,APD.Account  FROM (SELECT APT.AptransactionID AS [APTransactionID],"
            ' Only APT.AptransactionID is grouped, so the header columns are wrapped in MAX. Every
            ' joined detail row repeats the same header values, so MAX just picks that value.
            strSelQuery += "MAX(APT.PayeeID) AS Payee,"
            strSelQuery += "Max(APT.TransactionDate) AS [Transaction Date],"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' On SQL Server, CheckID and the memo are converted to varchar before MAX is
                ' applied. On Jet a null memo becomes '' before CSTR.
                strSelQuery += "MAX(CONVERT(varchar(40),APT.CheckID)) AS CheckID,"
                strSelQuery += "MAX(CONVERT(VARCHAR(8000),APT.TransactionMemo)) AS [Transaction Memo],"
            Else
                strSelQuery += "MAX(APT.CheckID) AS CheckID,"
                strSelQuery += " MAX(CSTR(IIF( ISNULL( APT.TransactionMemo),'',APT.TransactionMemo))) AS [Transaction Memo],"
            End If
            strSelQuery += "MAX(APT.TransactionAmount) AS TransactionAmount,"
            strSelQuery += "MAX(APT.TransactionType) AS [Type],"
            ' A constant 0.01 fills the Balance column for every row, so the column exists with a
            ' numeric type.
            strSelQuery += "0.01 AS Balance,"
            strSelQuery += "MAX(APT.Ref) AS Num,"
            strSelQuery += "MAX(APT.PayeeType) AS PayeeType,"
            strSelQuery += "MAX(APT.CreatedOn) AS CreatedOn,"
            strSelQuery += "MAX(APT.LastUpdatedBy) AS LastUpdatedBy,"
            strSelQuery += "MAX(APT.LastUpdated) AS LastUpdated,"
            ' Every row read here carries -1 in IsSavedTransaction.
            strSelQuery += "-1 AS IsSavedTransaction,"
            ' This test has no ToUpper, unlike its neighbours, so only the exact value "SQL" takes
            ' the CASE form. Any other spelling takes the IIF form.
            If Session("gs_DataProvider") = "SQL" Then
                ' The WHERE below keeps only this account's detail lines. Lines with a
                ' CreditAccountID add to Payment and the rest add to Deposit. For example, a
                ' single bank line with a credit of 50 gives Payment 50 and Deposit NULL.
                strSelQuery += "SUM((CASE WHEN CreditAccountID IS NULL THEN NULL ELSE APTD.CreditAmount END)) as Payment,"
                strSelQuery += "SUM((CASE WHEN CreditAccountID IS NULL THEN APTD.DebitAmount ELSE NULL END)) as Deposit,"
            Else
                strSelQuery += "SUM(IIF(CreditAccountID IS NULL,NULL,APTD.CreditAmount)) as Payment,"
                strSelQuery += "SUM(IIF(CreditAccountID IS NULL,APTD.DebitAmount,NULL)) as Deposit,"
            End If

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' -1 marks transactions whose parent account is this bank account, and 0 marks all
                ' others.
                strSelQuery += "MAX(CASE WHEN APT.ParentAccountID='" & ViewState("BankAccountID") & "' THEN -1 ELSE 0 END) AS IsParentEntry,"
            Else
                strSelQuery += "MAX(IIF(APT.ParentAccountID='" & ViewState("BankAccountID") & "' ,-1 , 0)) AS IsParentEntry,"
            End If
            strSelQuery += "MAX(APT.ParentAccountID) AS ParentAccountID ,"

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Owned transactions report their full TransactionAmount here; all others report
                ' 0.
                strSelQuery += "MAX(CASE WHEN APT.ParentAccountID = '" & ViewState("BankAccountID") & "' THEN "
                strSelQuery += "APT.TransactionAmount "
                strSelQuery += "ELSE "
                strSelQuery += "0 "
                strSelQuery += "END) AS OriginalTransAmount,"
            Else
                strSelQuery += "MAX(IIF(APT.ParentAccountID = '" & ViewState("BankAccountID") & "',"
                strSelQuery += "APT.TransactionAmount,"
                strSelQuery += "0)) "
                strSelQuery += "AS OriginalTransAmount,"
            End If

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Each bank line adds its DebitAmount, or its CreditAmount when it has no debit
                ' account. The result is this account's share of the transaction.
                strSelQuery += "SUM(CASE WHEN APTD.DebitAccountID IS NULL THEN "
                strSelQuery += " APTD.CreditAmount "
                strSelQuery += "ELSE "
                strSelQuery += "APTD.DebitAmount "
                strSelQuery += "End "
                strSelQuery += ") AS EntryPartShare, "
            Else
                strSelQuery += "SUM(IIF(APTD.DebitAccountID IS NULL, "
                strSelQuery += " APTD.CreditAmount,"
                strSelQuery += "APTD.DebitAmount)) "
                strSelQuery += "AS EntryPartShare, "
            End If

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Each IsCleared code maps to text, and MAX then compares these as strings, where
                ' 'TRUE' > 'FALSE' > ''. One cleared line makes the whole transaction 'TRUE'.
                ' Codes 0 and 2 together give 'FALSE'. Codes outside the list give NULL, which MAX
                ' ignores.
                strSelQuery += "MAX(CASE WHEN APTD.IsCleared IS NULL THEN 'FALSE' WHEN APTD.IsCleared=0 THEN 'FALSE' WHEN APTD.IsCleared=1 THEN 'TRUE' WHEN APTD.IsCleared=-1 THEN 'TRUE' WHEN APTD.IsCleared=2 THEN '' END) AS [Cleared],"
                strSelQuery += "MAX(CONVERT(varchar(40),APTD.ReconID)) AS [ReconID],"
            Else
                strSelQuery += "MAX(SWITCH (APTD.IsCleared IS NULL,'FALSE',APTD.IsCleared=0,'FALSE',APTD.IsCleared=1,'TRUE',APTD.IsCleared=-1,'TRUE',APTD.IsCleared=2,'')) AS [Cleared],"
                strSelQuery += "MAX(APTD.ReconID) AS [ReconID],"
            End If

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Owned transactions get 0. Others get 1 when the parent account's
                ' ExcludeFromBalanceSheet is 0, and 0 otherwise.
                strSelQuery += "MAX(CASE WHEN APT.ParentAccountID = '" & ViewState("BankAccountID") & "' THEN "
                strSelQuery += "0 "
                strSelQuery += "ELSE "
                strSelQuery += "(CASE WHEN AL.ExcludeFromBalanceSheet=0 THEN 1 ELSE 0 END) "
                strSelQuery += "END) AS PartTransaction "
            Else
                strSelQuery += "MAX(IIF(APT.ParentAccountID = '" & ViewState("BankAccountID") & "',"
                strSelQuery += "0,"
                strSelQuery += "IIF(AL.ExcludeFromBalanceSheet=0,1,0))) "
                strSelQuery += "AS PartTransaction "
            End If

            strSelQuery += ",0 AS IS_CONSOLIDATED_ENTRY "
            strSelQuery += ",MAX(APT.IsVoid) AS IsVoid "
            ' AccountList is joined on the parent account, so the ExcludeFromBalanceSheet test
            ' reads the owning account.
            strSelQuery += "FROM ((APTransactionTable APT INNER JOIN APTransactionDetails APTD "
            strSelQuery += "ON APT.APTransactionID=APTD.APTransactionID) "
            strSelQuery += "INNER JOIN AccountList AL ON (APT.ParentAccountID=AL.AccountID)) "
            ' Only detail lines on the bank account count. A transaction owned by another account
            ' counts through every such line. A transaction owned by this account counts only
            ' through its JRNL_PARENT_ENTRY line.
            strSelQuery += "WHERE  " & strFilter & " AND (APTD.ThisAccountID = '" & ViewState("BankAccountID") & "' AND ((APT.ParentAccountID<>'" & ViewState("BankAccountID") & "')  OR (APT.ParentAccountID='" & ViewState("BankAccountID") & "' AND   APTD.TransactionType=" & TransactionType.JRNL_PARENT_ENTRY & " ) ))"
            strSelQuery += " GROUP BY APT.AptransactionID "
            strSelQuery += ")  Q  INNER JOIN ("
            strSelQuery += "SELECT ApTransactionID,"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' This subquery covers every detail line of a transaction, with no date filter.
                ' More than two lines gives '-split-'. Otherwise it gives the other side's
                ' account, using the credit account or else the debit account. For example, a bank
                ' line plus an expense line gives the expense account, and three lines give
                ' '-split-'.
                strSelQuery += " CASE WHEN  COUNT(ApTransactionID)  > 2 THEN '-split-' ELSE  MAX(CASE WHEN ThisAccountID<>'" & ViewState("BankAccountID") & "'  THEN ISNULL(CreditAccountID , DebitAccountID )END  )END  AS Account"
            Else
                strSelQuery += " IIF (  COUNT(ApTransactionID)  > 2 , '-split-' ,  MAX(IIF ( ThisAccountID<>'" & ViewState("BankAccountID") & "'  , IIF(ISNULL(CreditAccountID), DebitAccountID,CreditAccountID ))  ))  AS Account"
            End If
            strSelQuery += " FROM  APTransactionDetails  Group BY ApTransactionID"
            strSelQuery += ")  APD  ON Q.APTransactionID=APD.ApTransactionID "

            ' The finished query text is copied here, because the branch below rewrites a copy of
            ' it by plain string replacement.
            Dim strunion As String = strSelQuery

            strSelect = "SELECT COUNT(*) FROM ((APTransactionTable APT INNER JOIN APTransactionDetails APTD "
            strSelect += "ON APT.APTransactionID=APTD.APTransactionID) "
            strSelect += "INNER JOIN AccountList AL ON (APT.ParentAccountID=AL.AccountID)) "
            ' This counts this account's own detail lines in range other than type 20. A count
            ' above zero adds a second branch to the UNION.
            strSelect += "WHERE   " & strFilter & " AND (APTD.ThisAccountID = '" & ViewState("BankAccountID") & "' AND  APT.ParentAccountID='" & ViewState("BankAccountID") & "' and APTD.TransactionType<>20) "
            Dim lsplitcounter As Integer
            lsplitcounter = gf_ExecuteQueryScalar(strSelect, Session("cnGlobal"), "Integer")

            If lsplitcounter > 0 Then
                Dim lparets As String
                Dim lreplace As String
                strSelect = strunion
                strSelect = strSelect.Replace(";", " ")

                ' Removing the outer wrapper leaves the inner grouped SELECT text at the front of
                ' the string.
                lparets = "SELECT Q.*,APD.Account  FROM ("
                lreplace = ""
                strSelect = strSelect.Replace(lparets, lreplace)

                ' The added ParentAccount column stands in for APD.Account, which this branch
                ' loses. This keeps both halves of the UNION ALL at the same number of columns.
                lparets = "MAX(APT.IsVoid) AS IsVoid"
                lreplace = "MAX(APT.IsVoid) AS IsVoid,MAX(APT.ParentAccountID) AS ParentAccount "
                strSelect = strSelect.Replace(lparets, lreplace)

                ' The text from the last " WHERE " to the end holds the WHERE clause, the GROUP
                ' BY, and the Q/APD join. All of it is replaced by a filter on this account's own
                ' lines, which drops the grouping and the join.
                lparets = strSelect.Substring(strSelect.LastIndexOf(" WHERE "), strSelect.Substring(strSelect.LastIndexOf(" WHERE ")).Length)
                lreplace = "WHERE   " & strFilter & " AND (APTD.ThisAccountID = '" & ViewState("BankAccountID") & "' AND  APT.ParentAccountID='" & ViewState("BankAccountID") & "' and APTD.TransactionType<>20) "
                strSelect = strSelect.Replace(lparets, lreplace)
                ' Only the exact value "JET" takes this branch; every other value takes the SQL
                ' Server rewrite.
                If Session("gs_DataProvider") = "JET" Then
                    ' Each search string must match the text built earlier character for
                    ' character, or Replace changes nothing. Editing the CASE/IIF text above
                    ' requires the same edit here.
                    lparets = "SELECT APT.AptransactionID AS [APTransactionID],"
                    ' The row key becomes a detail line ID instead of the transaction ID.
                    lreplace = "SELECT  MAX(APTD.APTransDetailID)  AS [APTransactionID],"
                    strSelect = strSelect.Replace(lparets, lreplace)

                    lparets = "MAX(IIF(APT.ParentAccountID='" & ViewState("BankAccountID") & "' ,-1 , 0)) AS IsParentEntry,"
                    ' In this branch IsParentEntry is fixed at 0 and PartTransaction at 1.
                    lreplace = "0 AS IsParentEntry,"
                    strSelect = strSelect.Replace(lparets, lreplace)


                    lparets = "MAX(IIF(APT.ParentAccountID = '" & ViewState("BankAccountID") & "',"
                    lparets += "0,"
                    lparets += "IIF(AL.ExcludeFromBalanceSheet=0,1,0))) "
                    lparets += "AS PartTransaction "
                    lreplace = "1 AS PartTransaction "
                    strSelect = strSelect.Replace(lparets, lreplace)
                Else
                    lparets = "SELECT APT.AptransactionID AS [APTransactionID],"
                    lreplace = "SELECT  MAX(CONVERT(varchar(40),APTD.APTransDetailID))  AS [APTransactionID],"
                    strSelect = strSelect.Replace(lparets, lreplace)

                    lparets = "MAX(CASE WHEN APT.ParentAccountID='" & ViewState("BankAccountID") & "' THEN -1 ELSE 0 END) AS IsParentEntry,"
                    lreplace = "0 AS IsParentEntry,"
                    strSelect = strSelect.Replace(lparets, lreplace)


                    lparets = "MAX(CASE WHEN APT.ParentAccountID = '" & ViewState("BankAccountID") & "' THEN "
                    lparets += "0 "
                    lparets += "ELSE "
                    lparets += "(CASE WHEN AL.ExcludeFromBalanceSheet=0 THEN 1 ELSE 0 END) "
                    lparets += "END) AS PartTransaction "
                    lreplace = "1 AS PartTransaction "
                    strSelect = strSelect.Replace(lparets, lreplace)
                End If
                ' The GROUP BY is put back here because the WHERE rewrite cut it off.
                strSelQuery = strSelQuery & " UNION ALL " & strSelect + "GROUP BY APT.AptransactionID "
            End If
            ' The AR rows must match the first query's 26 columns by position. LinkedRecordID is
            ' the key, TransactionDate fills both the date and CreatedOn slots, CreditAmount and
            ' DebitAmount become Payment and Deposit, and SplitAccount fills Account.
            strSelQuery += " UNION ALL "
            strSelQuery += " SELECT ARTransactionDetails.LinkedRecordID,NULL,TransactionDate,NULL,NULL,  "
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSelQuery += "  ISNULL(DebitAmount,CreditAmount),"
            Else
                strSelQuery += "  IIF(ISNULL(DebitAmount),CreditAmount,DebitAmount),"
            End If
            strSelQuery += " TransactionType, 0.01, NULL, NULL, TransactionDate, "
            strSelQuery += " NULL,Lastupdated,-1,CreditAmount , DebitAmount,IsParent,ThisAccountID,"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSelQuery += "  ISNULL(DebitAmount,CreditAmount),"
                strSelQuery += "  ISNULL(DebitAmount,CreditAmount),"
            Else
                strSelQuery += "  IIF(ISNULL(DebitAmount),CreditAmount,DebitAmount),"
                strSelQuery += "  IIF(ISNULL(DebitAmount),CreditAmount,DebitAmount),"
            End If
            ' AR rows are never cleared or part transactions. Each one sets IS_CONSOLIDATED_ENTRY
            ' to -1, where the AP rows set 0.
            strSelQuery += "'FALSE',NULL,0,-1,0,  SplitAccount "
            strSelQuery += " From ARTransactionDetails INNER JOIN "
            strSelQuery += " (SELECT  "
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' This counts the record's lines on other accounts. More than one gives 'SPLIT';
                ' otherwise it gives that one account. The INNER JOIN drops AR records that have
                ' no line on another account.
                strSelQuery += "  Case WHEN Count(*)>1 THEN 'SPLIT' ELSE MAX(ARD1.ThisAccountID) END AS SplitAccount, "
            Else
                strSelQuery += "  IIF ( Count(*)>1 , 'SPLIT' , MAX(ARD1.ThisAccountID) ) AS SplitAccount, "
            End If
            ' Removing the "APT." prefix lets the same date bounds apply to
            ' ARTransactionDetails.TransactionDate.
            strSelQuery += "ARD1.LinkedRecordID  FROM ARTransactionDetails  ARD1 INNER JOIN "

            'Get those transactions having at least one row for the bank account itself
            strSelQuery += " (SELECT Distinct LinkedRecordID  FROM ARTransactionDetails WHERE  " & strFilter.Replace("APT.", "") + "  AND  ThisAccountID='" & ViewState("BankAccountID") & "'" _
                          & "    GROUP BY LinkedRecordID ) ARD2  ON ARD2.LinkedRecordID=ARD1.LinkedRecordID   WHERE ThisAccountID<>'" & ViewState("BankAccountID") & "'  GROUP BY ARD1.LinkedRecordID "

            strSelQuery += ") ARCount "
            strSelQuery += " ON ARTransactionDetails.LinkedRecordID=ARCount.LinkedRecordID "

            ' Each AR detail line on the bank account in range becomes its own row.
            strSelQuery += " WHERE   " & strFilter.Replace("APT.", "") + " AND ThisAccountID='" & ViewState("BankAccountID") & "'"

            ' The third and eleventh columns are the transaction date and CreatedOn, so both
            ' branches use the same order. The UNION form names them by position.
            If lsplitcounter > 0 Then
                strSelQuery += " ORDER BY 3,11;"
            Else
                strSelQuery += "ORDER BY [Transaction Date], CreatedOn; "
            End If

            ' The balance at the from date is the opening figure. It is kept in both fields and in
            ' ViewState so it is still there on postback.
            fdRunningBalance = gf_AccountBalance(ViewState("BankAccountID"), CDate(txtFromDate.Text))
            fdOpenningBalance = fdRunningBalance

            ViewState("fdRunningBalance") = fdRunningBalance

            ' The assembled UNION query fills the APTransaction table in dsAP.
            daAPTransaction = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            dsAP = New System.Data.DataSet
            daAPTransaction.Fill(dsAP, "APTransaction")
            'Create the Update Schema
            strSelQuery = "SELECT * FROM APTransactionTable WHERE 1=2;"
            ' WHERE 1=2 returns no rows but still loads the table schema. The command builder
            ' needs that schema to generate insert, update and delete commands for
            ' APTransactionTable.
            daAPTransaction_Update = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            daAPTransaction_Update.Fill(dsAP, "APTransaction_1")

            Dim daAPTransaction_Update_Builder As New System.Data.OleDb.OleDbCommandBuilder(daAPTransaction_Update)
            daAPTransaction_Update.InsertCommand = daAPTransaction_Update_Builder.GetInsertCommand
            daAPTransaction_Update.UpdateCommand = daAPTransaction_Update_Builder.GetUpdateCommand
            daAPTransaction_Update.DeleteCommand = daAPTransaction_Update_Builder.GetDeleteCommand
            daAPTransaction_Update_Builder.ConflictOption = ConflictOption.OverwriteChanges

            'Do the APTransactionDetails
            strSelQuery = "SELECT AD1.APTransDetailID,"
            strSelQuery += "AD1.APTransactionID, MAX(AD1.DebitAccountID) AS DebitAccountID,"
            strSelQuery += "MAX(AD1.CreditAccountID) AS CreditAccountID,"
            strSelQuery += "MAX(AD1.DebitAmount) AS DebitAmount, MAX(AD1.CreditAmount) AS CreditAmount, '' AS Account, "
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSelQuery += "MAX(Convert(Varchar(8000),AD1.TransactionMemo)) AS TransactionMemo,MAX(AD1.HasTE) AS HasTE,"
            Else
                strSelQuery += " MAX(CSTR(IIF( ISNULL( AD1.TransactionMemo),'',AD1.TransactionMemo))) AS TransactionMemo,MAX(AD1.HasTE) AS HasTE,"
            End If
            strSelQuery += "MAX(AD1.IsCleared) AS [IsCleared],"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSelQuery += "MAX(CONVERT(varchar(40),AD1.ReconID)) AS [ReconID],"
            Else
                strSelQuery += "MAX(AD1.ReconID) AS [ReconID],"
            End If
            strSelQuery += "MAX(AD1.LastUpdated) AS LastUpdated,MAX(AD1.LastUpdatedBy) AS LastUpdatedBy,"
            strSelQuery += "MAX(AD1.PayeeID) AS PayeeID,MAX(AD1.PayeeType) AS PayeeType,Max(AD1.TransactionType) AS TransactionType,MAX(AD1.TransactionDate) AS TransactionDate,"
            strSelQuery += "MAX(AD1.AccountLineIDType) AS AccountLineIDType,MAX(AD1.AccountLineID) AS AccountLineID,'' AS calcAccountType,MAX(AD1.CreatedOn) AS CreatedOn,MAX(AD1.ThisAccountID) AS ThisAccountID "
            strSelQuery += " ,AD1.ClassID "
            strSelQuery += "FROM APTransactionDetails AD1 INNER JOIN APTransactionDetails AD2 ON  AD1.AptransactionID=AD2.AptransactionID "
            strSelQuery += "WHERE AD1.APtransDetailID <> AD2.APtransDetailID  AND (AD1.ThisAccountID ='" & ViewState("BankAccountID") & "' OR AD2.ThisAccountID='" & ViewState("BankAccountID") & "') "
            strSelQuery += "GROUP BY AD1.APtransDetailID,AD1.APTransactionID, AD1.ClassID "

            ' On Jet the ORDER BY repeats the aggregate expressions, while on SQL Server it uses
            ' the column aliases.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSelQuery += "ORDER BY TransactionDate,CreatedOn;"
            Else
                strSelQuery += "ORDER BY MAX(AD1.TransactionDate), MAX(AD1.CreatedOn);"
            End If

            ' The detail lines fill their own table and have their own empty update adapter, set
            ' up the same way as APTransactionTable.
            daAPTransactionDetails = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))

            daAPTransactionDetails.Fill(dsAP, "APTransactionDetails")
            strSelQuery = "SELECT * FROM APTransactionDetails WHERE 1=2;"
            daAPTransactionDetails_Update = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            daAPTransactionDetails_Update.Fill(dsAP, "APTransactionDetails_1")

            Dim daAPTransactionDetails_Update_Builder As New System.Data.OleDb.OleDbCommandBuilder(daAPTransactionDetails_Update)
            daAPTransactionDetails_Update.InsertCommand = daAPTransactionDetails_Update_Builder.GetInsertCommand
            daAPTransactionDetails_Update.UpdateCommand = daAPTransactionDetails_Update_Builder.GetUpdateCommand
            daAPTransactionDetails_Update.DeleteCommand = daAPTransactionDetails_Update_Builder.GetDeleteCommand
            daAPTransactionDetails_Update_Builder.ConflictOption = ConflictOption.OverwriteChanges

            ' CheckDetails, Deposit and DepositDetails are loaded empty, so each has only its
            ' schema and generated commands, ready for new rows.
            strSelQuery = "SELECT CheckDetails.* FROM CheckDetails WHERE 1=2; "
            daAPCheckDetails = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            Dim daAPCheckDetails_Update_Builder As New System.Data.OleDb.OleDbCommandBuilder(daAPCheckDetails)
            daAPCheckDetails.InsertCommand = daAPCheckDetails_Update_Builder.GetInsertCommand
            daAPCheckDetails.UpdateCommand = daAPCheckDetails_Update_Builder.GetUpdateCommand
            daAPCheckDetails.DeleteCommand = daAPCheckDetails_Update_Builder.GetDeleteCommand
            daAPCheckDetails_Update_Builder.ConflictOption = ConflictOption.OverwriteChanges
            daAPCheckDetails.Fill(dsAP, "CheckDetails")

            strSelQuery = "SELECT Deposit.* FROM Deposit WHERE 1=2; "
            daAPDeposit = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            Dim daAPDeposit_Update_Builder As New System.Data.OleDb.OleDbCommandBuilder(daAPDeposit)
            daAPDeposit.InsertCommand = daAPDeposit_Update_Builder.GetInsertCommand
            daAPDeposit.UpdateCommand = daAPDeposit_Update_Builder.GetUpdateCommand
            daAPDeposit.DeleteCommand = daAPDeposit_Update_Builder.GetDeleteCommand
            daAPDeposit_Update_Builder.ConflictOption = ConflictOption.OverwriteChanges
            daAPDeposit.Fill(dsAP, "Deposit")

            strSelQuery = "SELECT DepositDetails.* FROM DepositDetails WHERE 1=2; "
            daAPDepositDetails = New System.Data.OleDb.OleDbDataAdapter(strSelQuery, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            Dim daAPDepositDetails_Update_Builder As New System.Data.OleDb.OleDbCommandBuilder(daAPDepositDetails)
            daAPDepositDetails.InsertCommand = daAPDepositDetails_Update_Builder.GetInsertCommand
            daAPDepositDetails.UpdateCommand = daAPDepositDetails_Update_Builder.GetUpdateCommand
            daAPDepositDetails.DeleteCommand = daAPDepositDetails_Update_Builder.GetDeleteCommand
            daAPDepositDetails_Update_Builder.ConflictOption = ConflictOption.OverwriteChanges
            daAPDepositDetails.Fill(dsAP, "DepositDetails")

            'Create the Temporary extra Column
            Dim dcPayment As DataColumn = New  _
           DataColumn("Payment", System.Type.GetType("System.Double"))

            Dim dcDeposit As DataColumn = New  _
           DataColumn("Deposit", System.Type.GetType("System.Double"))

            ' Amount is added only to the details table and starts out null on every row.
            Dim dcAmount As DataColumn = New  _
            DataColumn("Amount", System.Type.GetType("System.Double"))
            dsAP.Tables("APTransactionDetails").Columns.Add(dcAmount)

            'Relate the Tables, so it makes life easy
            dsAP.Relations.Add("AP", _
                 dsAP.Tables("APTransaction").Columns("APTransactionID"), _
                 dsAP.Tables("APTransactionDetails").Columns("APTransactionID"), False)

            Dim tblAPTransaction As DataTable = _
                    dsAP.Tables("APTransaction")


            ' The total row count and the page size from the row dropdown drive the grid's paging.
            gridBankRegister.VirtualItemCount = tblAPTransaction.Rows.Count
            gridBankRegister.PageSize = CInt(ddRows.SelectedValue)
            'Set the current page back to 0 if the number of rows in DataList 
            'is less than the rows per page selected
            Dim intMaxPage As Int16 = 0
            ' Example: 45 rows at 20 per page gives a highest page index of Floor(44/20) = 2. A
            ' current index of 3 is then reset to 0. With no rows the index is left as it is.
            If tblAPTransaction.Rows.Count > 0 Then
                intMaxPage = _
                    Math.Floor((tblAPTransaction.Rows.Count - 1) / gridBankRegister.PageSize)
                If gridBankRegister.CurrentPageIndex > intMaxPage Then
                    gridBankRegister.CurrentPageIndex = 0
                End If
            End If

            'store the data source in a session to avoid going to the database
            Session("fdt_BankAcctDataSource") = tblAPTransaction
            ' The detail table goes to session next to the register table, so both can be reused
            ' on later requests without another query.
            Session("APTransactionDetails") = dsAP.Tables("APTransactionDetails")
            ' The grid is bound first and the dummy row is added after that.
            fp_BindGrid(tblAPTransaction, gridBankRegister, "")
            fp_AddDummyRowInBRGrid()

            'Accept the changes 
            dsAP.AcceptChanges()


            ' This runs only after the adapters and tables above are built and their rows
            ' accepted.
            SaveAdapterStateInSessions()

            ' Called last, after the opening balance has been stored and the grid has been bound.
            fp_CalculateBalance()
        Catch ex As Exception
            ' A failure anywhere above lands here. It is logged with no rethrow, so later steps
            ' such as binding and balancing are skipped.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region
End Class
