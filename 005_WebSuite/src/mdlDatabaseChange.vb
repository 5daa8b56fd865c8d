Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpServerUtility

''' <summary>
''' Each routine runs a one-off change to the schema or data through the session connection
''' "cnGlobal", and logs any exception through gp_LogExceptionHandler instead of raising it. Several
''' are guarded by a ParamName row in BQSTable, which gf_GetSettings reads with a "FALSE" default.
''' That row is inserted as "TRUE" only after every other statement, so a run that fails before that
''' point repeats on a later call.
''' </summary>
Module mdlDatabaseChange

    ''' <summary>
    ''' As a Module member, this constant is in scope across the project without naming the module.
    ''' </summary>
    Public Const ACCESS_ARCHIVE_FILE_EXTENSION As String = ".ar16"

    ''' <summary>
    ''' Adds PaymentDate and PaymentMethod to both TransactionTable and TransactionArchive and
    ''' widens Employee.ReminderFor to varchar(255). It then fills the new TransactionTable columns
    ''' from the matching Payment row by PayID.
    ''' </summary>
    Public Sub gp_DBChangeTransactionTable()
        Try
            Dim lsSQLStr = ""

            Dim lsResult = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "CHANGE_TRANSACTIONTABLE", "FALSE", False, "", False)
            ' Any value other than exactly "TRUE" runs the migration, including the default
            ' "FALSE" returned when no flag row exists.
            If Not lsResult = "TRUE" Then
                Call gp_cnGlobal(True)
                lsSQLStr = "ALTER TABLE TransactionTable  ADD  PaymentDate datetime NULL;"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                lsSQLStr = "ALTER TABLE TransactionTable  ADD  PaymentMethod varchar(2) NULL;"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                lsSQLStr = "ALTER TABLE TransactionArchive  ADD  PaymentDate datetime NULL;"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                lsSQLStr = "ALTER TABLE TransactionArchive  ADD  PaymentMethod varchar(2) NULL;"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                lsSQLStr = "ALTER TABLE Employee ALTER COLUMN ReminderFor varchar(255);"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)


                ' The backfill must follow the ALTERs because it writes the new columns. When the
                ' provider is "SQL", the T-SQL UPDATE ... FROM form is used; the other branch puts
                ' the join right after UPDATE and before SET.
                If (HttpContext.Current.Session("gs_DataProvider") & "".ToUpper = "SQL") Then
                    lsSQLStr = "UPDATE T SET T.PaymentDate=P.PayDate,T.PaymentMethod=P.PayMethod FROM TransactionTable T INNER JOIN Payment P ON T.PayID=P.PayID;"
                Else
                    lsSQLStr = "UPDATE  TransactionTable T INNER JOIN Payment P ON T.PayID=P.PayID  SET T.PaymentDate=P.PayDate,T.PaymentMethod=P.PayMethod ;"
                End If
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                ' The flag is written last so it marks the change done only after every earlier
                ' statement has run. TransactionArchive gets the new columns but no backfill.
                lsSQLStr = "INSERT INTO BQSTable(ParamName,ParamValue) VALUES('CHANGE_TRANSACTIONTABLE','TRUE');"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when the session Mode is "HOST", and is guarded by its own BQSTable flag.
    ''' </summary>
    Public Sub gp_DBUpdateAccountTypeDisplayOrder()
        Try
            If HttpContext.Current.Session("Mode") = "HOST" Then
                Dim lsSQLStr = ""
                Dim lsResult = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "UPDATE2_ACCOUNTYPELIST", "FALSE", False, "", False)
                If Not lsResult = "TRUE" Then
                    Call gp_cnGlobal(True)
                    ' Maps each AccountTypeID from 0 to 15 to a fixed DisplayOrder. For example,
                    ' type 2 gets 0 and sorts first, type 1 gets 10 and type 10 gets 1000. An ID
                    ' outside 0 to 15 matches no WHEN, so the CASE yields NULL.
                    lsSQLStr = "UPDATE  AL SET DisplayOrder = CASE AccountTypeID WHEN 0 THEN 100 WHEN 1 THEN 10 WHEN 2 THEN 0 WHEN 3 THEN 520"
                    lsSQLStr = lsSQLStr & " WHEN 4 THEN 110 WHEN 5 THEN 300 WHEN 6 THEN 600 WHEN 7 THEN 20 WHEN 8 THEN 500 WHEN 9 THEN 130"
                    lsSQLStr = lsSQLStr & " WHEN 10 THEN 1000 WHEN 11 THEN 30 WHEN 12 THEN 40 WHEN 13 THEN 120 WHEN 14 THEN 700 WHEN 15 THEN 510 END"
                    lsSQLStr = lsSQLStr & " FROM AccountTypeList AL;"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                    ' Copies each type's new order onto its AccountList rows, so it must run after
                    ' the update above.
                    lsSQLStr = "UPDATE  AL SET DisplayOrder =ATL.DisplayOrder FROM AccountList AL"
                    lsSQLStr = lsSQLStr & " INNER JOIN AccountTypeList ATL ON AL.AccountTypeID=ATL.AccountTypeID;"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

                    lsSQLStr = "INSERT INTO BQSTable(ParamName,ParamValue) VALUES('UPDATE2_ACCOUNTYPELIST','TRUE');"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                End If
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Seeds default account mappings, HOST only, and is guarded by the table's row count rather
    ''' than a BQSTable flag. The twelve inserts run only when AccountMapping is empty, and all use
    ''' the same LastUpdated literal. If one insert fails after others succeed, the table is no
    ''' longer empty, so later calls add none of the missing rows.
    ''' </summary>
    Public Sub gp_DBInsertAccountMappingTable()
        Try
            If HttpContext.Current.Session("Mode") = "HOST" Then
                Dim lsSQLStr = ""
                Dim lnCount As Double
                Call gp_cnGlobal(True)
                lsSQLStr = "SELECT COUNT(*) FROM AccountMapping;"
                ' gf_ExecuteQueryScalar takes the SQL first and the connection second, the reverse
                ' order of gf_ExecuteQuery.
                lnCount = gf_ExecuteQueryScalar(lsSQLStr, HttpContext.Current.Session("cnGlobal"), "double")
                If lnCount < 1 Then
                    ' Each SplitAccount value joins the AccountID and AccountName, and several map
                    ' types point at the same account 40000.
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'ACCOUNTS_PAYABLE', N'20000', N'Accounts Payable', N'20000 - Accounts Payable', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'ACCOUNTS_RECEIVABLE', N'11000', N'Accounts Receivable', N'11000 - Accounts Receivable', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'CUSTOMER_DEPOSITS_RETAINERS', N'2200', N'Customer Deposits/Retainers', N'2200 - Customer Deposits/Retainers', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'EXPENSE_ACCOUNT', N'60001', N'Default Item Expense Account', N'60001 - Default Item Expense Account', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'EXPENSE_ACCOUNT_WO_ITEMS', N'40000', N'Default Item Income Account', N'40000 . Default Item Income Account', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'EXPENSETAX_PAYABLE', N'25400', N'Expense Tax Payable', N'25400 - Expense Tax Payable', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'INCOME_ACCOUNT', N'40000', N'Default Item Income Account', N'40000 - Default Item Income Account', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'INCOME_ACCOUNT_WO_ITEMS', N'40000', N'Default Item Income Account', N'40000 . Default Item Income Account', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'MAIN_EXPENSETAX_PAYABLE', N'25200', N'Main Expense Tax Payable', N'25200 - Main Expense Tax Payable', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'MAIN_SERVICETAX_PAYABLE', N'25100', N'Main Service Tax Payable', N'25100 - Main Service Tax Payable', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'SERVICETAX_PAYABLE', N'25300', N'Service Tax Payable', N'25300 - Service Tax Payable', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT [AccountMapping] ([MapTypeID], [AccountID], [AccountName], [SplitAccount], [LastUpdated]) VALUES (N'UNDEPOSITED_FUNDS', N'12000', N'Undeposited  funds', N'12000 - Undeposited  funds', CAST(0x0000A59F0138411C AS DateTime))"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                End If
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs in any Mode and has no BQSTable flag; it runs only if no Payment already has IsLegacy =
    ''' -1. It marks payments dated before a fixed cutoff as legacy, then sets TransactionType 32 on
    ''' the ARTransactionDetails rows linked to those payments' transactions.
    ''' </summary>
    Public Sub gp_DBSetLegacyPaymentFlag()
        Try
            Dim lsSQLStr = ""
            Call gp_cnGlobal(True)
            lsSQLStr = "SELECT COUNT(*) FROM Payment WHERE IsLegacy=-1;"
            Dim lnCount As Double = gf_ExecuteQueryScalar(lsSQLStr, HttpContext.Current.Session("cnGlobal"), "double")
            ' If no payment predates the cutoff, none is marked, so the count stays 0 and both
            ' updates run again on every call.
            If lnCount < 1 Then
                lsSQLStr = "UPDATE Payment Set IsLegacy=-1 WHERE PayDate < '09/01/2015';"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                lsSQLStr = "UPDATE ARTD SET ARTD.TransactionType=32 FROM ARTransactionDetails ARTD INNER JOIN "
                lsSQLStr = lsSQLStr & "(SELECT T.TransactionID FROM Payment P INNER JOIN TransactionTable T ON P.PayID=T.PayID "
                ' ISNULL maps a NULL IsLegacy to 0, so only payments with a non-zero flag are
                ' matched. The link runs from Payment.PayID to TransactionTable, then from
                ' TransactionID to ARTransactionDetails.LinkedRecordID.
                lsSQLStr = lsSQLStr & "WHERE ISNULL(P.IsLegacy,0)<>0) PMT ON ARTD.LinkedRecordID=PMT.TransactionID"
                Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' HOST only and guarded by a flag. Rewrites the stored local folder prefix in
    ''' LinkedFiles.FileURL to a network share prefix.
    ''' </summary>
    Public Sub gp_DBUpdateLinkedFileTable()
        Try
            If HttpContext.Current.Session("Mode") = "HOST" Then
                Dim lsSQLStr = ""

                Dim lsResult = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "UPDATE_LINKEDFILETABLE", "FALSE", False, "", False)
                If Not lsResult = "TRUE" Then
                    Call gp_cnGlobal(True)
                    ' The three subfolder prefixes are replaced before the bare root folder,
                    ' because replacing the root first would leave the subfolder name inside each
                    ' rewritten path. REPLACE leaves any URL without a matching prefix unchanged.
                    lsSQLStr = "UPDATE LinkedFiles SET FileURL= REPLACE([FileURL],'C:\VelroVioData\2010\','\\10.209.131.187\Storage\')"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "UPDATE LinkedFiles SET FileURL= REPLACE([FileURL],'C:\VelroVioData\2012\','\\10.209.131.187\Storage\')"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "UPDATE LinkedFiles SET FileURL= REPLACE([FileURL],'C:\VelroVioData\2014\','\\10.209.131.187\Storage\')"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "UPDATE LinkedFiles SET FileURL= REPLACE([FileURL],'C:\VelroVioData\','\\10.209.131.187\Storage\')"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                    lsSQLStr = "INSERT INTO BQSTable(ParamName,ParamValue) VALUES('UPDATE_LINKEDFILETABLE','TRUE');"
                    Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLStr)
                End If
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Module
