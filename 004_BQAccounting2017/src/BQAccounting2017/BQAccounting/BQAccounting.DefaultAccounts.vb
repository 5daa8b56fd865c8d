' Fills in missing class and account ids on transactions, time entries, expense lines and manual
' invoice detail lines, creates AP entries for vendor bills that have none, and clears the paid
' flag on expense lines once a reimbursement no longer covers their vendor bills. Every method
' builds SQL text in one of two dialects chosen by _gs_DataProvider: "SQL" uses UPDATE...FROM with
' quoted string ids, and any other value uses join-first UPDATE...SET with ids wrapped by
' lf_GuidLiteral or in {guid {...}}. Statements run one at a time through gf_ExecuteQuery,
' gf_ExecuteQueryScalar or gf_GetDataTable. Every method catches its own exceptions and passes
' them to gp_LogExceptionHandler, so callers never see a failure.
Imports BQAccounting2017.BQAccounting.CurrencyConverter
Imports System.Data.Odbc
Imports System.Text
Imports BQAccounting2017.BQAccounting.BQAccountingEngines
Namespace BQAccounting2017.BQAccounting
    Partial Public Class BQAccounting
        Implements IDisposable
#Region "Class Variables"

#End Region
        ''' <summary>
        ''' Builds a GUID literal for the non-"SQL" dialect. Guid.Parse accepts the usual GUID
        ''' layouts, such as 32 plain hex digits or a braced form, and ToString("D") always emits
        ''' the hyphenated 8-4-4-4-12 form without braces, which is then wrapped as {guid {...}}. A
        ''' value that is not a GUID makes Guid.Parse throw FormatException, which ends up in the
        ''' caller's Catch block.
        ''' </summary>
        Private Shared Function lf_GuidLiteral(ByVal pValue As String) As String
            Return "{guid {" & Guid.Parse(pValue).ToString("D") & "}}"
        End Function
#Region "Set Default Account for transactions"
        ''' <summary>
        ''' Copies ClassID, IncomeAccountID and ExpenseAccountID from Project, then Activity, then
        ''' Expense onto rows where that column is still NULL, so existing values are never
        ''' overwritten. Because each later pass only sees columns the earlier passes left NULL,
        ''' project defaults take precedence over activity defaults, and activity defaults over
        ''' expense defaults on manual invoice lines. Passing Nothing applies every statement to all
        ''' rows, while a list restricts them to those transaction ids.
        ''' </summary>
        Public Sub SetDefaultProjectandItemAccounts(ByVal pTransactionListIDs As ArrayList)
            Try
                Dim lvSQLCommand As StringBuilder
                Dim lvSQL As String

                lvSQLCommand = New StringBuilder
                ' A Nothing list skips this block entirely and leaves the filter empty, so every
                ' later UPDATE runs over whole tables. For example, the ids a and b in "SQL" mode
                ' build " AND (TransactionID='a' OR TransactionID='b')".
                If Not (pTransactionListIDs Is Nothing) Then
                    For Each lvTransactionID As String In pTransactionListIDs
                        If Me._gs_DataProvider.ToUpper = "SQL" Then
                            If lvSQLCommand.ToString = "" Then
                                ' Single quotes inside an id are doubled so the value stays inside
                                ' its string literal.
                                lvSQLCommand.Append(" AND (TransactionID='" & Replace(lvTransactionID, "'", "''") & "'")
                            Else
                                lvSQLCommand.Append(" OR TransactionID=")
                                lvSQLCommand.Append("'" & Replace(lvTransactionID, "'", "''") & "'")
                            End If
                        Else
                            If lvSQLCommand.ToString = "" Then
                                ' Each id in the non-"SQL" dialect goes through lf_GuidLiteral. A
                                ' single id that is not a GUID throws here, before any UPDATE has
                                ' run.
                                lvSQLCommand.Append(" AND (TransactionID=" & lf_GuidLiteral(lvTransactionID))
                            Else
                                lvSQLCommand.Append(" OR TransactionID=")
                                lvSQLCommand.Append(lf_GuidLiteral(lvTransactionID))
                            End If
                        End If
                    Next
                    ' A non-null but empty list leaves the builder empty. The method then returns
                    ' without updating anything, instead of falling through to the unfiltered
                    ' updates that Nothing produces.
                    If lvSQLCommand.Length = 0 Then Exit Sub
                    ' Closes the parenthesis opened by the first id, so the OR chain stays grouped
                    ' under the AND that follows the IS NULL test.
                    lvSQLCommand.Append(")")
                End If
                ' SQL Server dialect: UPDATE alias SET ... FROM table JOIN ... WHERE.
                ' TransactionTable only gets ClassID, while TimeEntry and ExpenseLog get all three
                ' columns.
                If Me._gs_DataProvider.ToUpper = "SQL" Then
                    lvSQL = "UPDATE TT SET TT.ClassID=P.ClassID  " _
                        & "FROM TransactionTable TT INNER JOIN " _
                        & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.ClassID IS NULL   " _
                         & lvSQLCommand.ToString & " ;"
                    ' Each statement runs on its own. If one throws, the rest are skipped and the
                    ' ones already run stay applied.
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TT SET TT.IncomeAccountID=P.IncomeAccountID  " _
                        & "FROM TimeEntry TT INNER JOIN " _
                        & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.IncomeAccountID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TT SET TT.ExpenseAccountID=P.ExpenseAccountID  " _
                        & "FROM TimeEntry TT INNER JOIN " _
                        & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.ExpenseAccountID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TT SET TT.ClassID=P.ClassID  " _
                         & "FROM TimeEntry TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.ClassID IS NULL  " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TT SET TT.IncomeAccountID=P.IncomeAccountID  " _
                      & "FROM ExpenseLog TT INNER JOIN " _
                      & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.IncomeAccountID IS NULL  " _
                       & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TT SET TT.ExpenseAccountID=P.ExpenseAccountID  " _
                        & "FROM ExpenseLog TT INNER JOIN " _
                        & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.ExpenseAccountID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TT SET TT.ClassID=P.ClassID  " _
                        & "FROM ExpenseLog TT INNER JOIN " _
                        & " Project P ON TT.ProjectID=P.ProjectID WHERE TT.ClassID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    'Now,call the accounts for Activity/Expense
                    lvSQL = "UPDATE TT SET TT.IncomeAccountID=P.IncomeAccountID  " _
                        & "FROM TimeEntry TT INNER JOIN " _
                        & " Activity P ON TT.ActivityID=P.ActivityID WHERE TT.IncomeAccountID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    ' The activity pass fills only columns that the project passes above left
                    ' NULL, so an activity's accounts apply only where the project gave none.
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TT SET TT.ExpenseAccountID=P.ExpenseAccountID  " _
                        & "FROM TimeEntry TT INNER JOIN " _
                        & " Activity P ON TT.ActivityID=P.ActivityID" _
                        & " WHERE TT.ExpenseAccountID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TT SET TT.ClassID=P.ClassID  " _
                         & "FROM TimeEntry TT INNER JOIN " _
                         & " Activity P ON TT.ActivityID=P.ActivityID" _
                         & " WHERE TT.ClassID IS NULL  " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    ' ExpenseLog lines match their Expense definition through ExpID and get the
                    ' same three columns, again only where still NULL.
                    lvSQL = "UPDATE TT SET TT.IncomeAccountID=P.IncomeAccountID  " _
                      & "FROM ExpenseLog TT INNER JOIN " _
                      & " Expense P ON TT.ExpID=P.ExpID WHERE TT.IncomeAccountID IS NULL  " _
                       & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TT SET TT.ExpenseAccountID=P.ExpenseAccountID  " _
                        & "FROM ExpenseLog TT INNER JOIN " _
                        & " Expense P ON TT.ExpID=P.ExpID" _
                        & " WHERE TT.ExpenseAccountID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TT SET TT.ClassID=P.ClassID  " _
                        & "FROM ExpenseLog TT INNER JOIN " _
                        & " Expense P ON TT.ExpID=P.ExpID" _
                        & " WHERE TT.ClassID IS NULL  " _
                         & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    ''un-invoiced ITEMS
                    ''Class should come from the Project
                    lvSQL = " Update M SET M.ClassID=P.ClassID  " _
                                & " FROM " _
                                & " (ManInvDetail M INNER JOIN " _
                                & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                                & " INNER JOIN Project P ON  " _
                                & " P.ProjectID=T.ProjectID WHERE M.ClassID IS NULL  " _
                                 & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    ' The filter's TransactionID is renamed to M.TransactionID because both
                    ' ManInvDetail and TransactionTable have that column, and an unqualified name
                    ' would be ambiguous. Replace changes every occurrence, for example " AND
                    ' (TransactionID='a' OR TransactionID='b')" becomes " AND (M.TransactionID='a'
                    ' OR M.TransactionID='b')".
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update  M SET M.IncomeAccountID=P.IncomeAccountID " _
                       & "FROM " _
                        & " (ManInvDetail M INNER JOIN " _
                         & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                         & " INNER JOIN Project P ON  " _
                         & " P.ProjectID=T.ProjectID " _
                         & " WHERE M.IncomeAccountID IS NULL  " _
                             & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update M  SET M.ExpenseAccountID=P.ExpenseAccountID " _
        & "FROM " _
         & " (ManInvDetail M INNER JOIN " _
          & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
          & " INNER JOIN Project P ON  " _
          & " P.ProjectID=T.ProjectID" _
          & " WHERE M.ExpenseAccountID IS NULL  " _
              & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    ' ManInvItemID is matched against ActivityID here and against ExpID further
                    ' down, so a manual line takes defaults from whichever table holds its item
                    ' id. When both match, the Activity values land first and the Expense pass
                    ' finds the column no longer NULL.
                    lvSQL = " Update  M   SET M.ClassID=P.ClassID " _
                                & " FROM " _
                                & " (ManInvDetail M INNER JOIN " _
                            & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                            & " INNER JOIN Activity P ON  " _
                              & " P.ActivityID=M.ManInvItemID " _
                              & " WHERE M.ClassID IS NULL  " _
                                 & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update  M SET M.IncomeAccountID=P.IncomeAccountID " _
       & " FROM (ManInvDetail M INNER JOIN " _
        & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
         & " INNER JOIN Activity P ON  " _
           & " P.ActivityID=M.ManInvItemID " _
           & " WHERE M.IncomeAccountID IS NULL  " _
             & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)


                    lvSQL = " Update M   SET M.ExpenseAccountID=P.ExpenseAccountID " _
         & "FROM (ManInvDetail M INNER JOIN " _
          & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
          & " INNER JOIN Activity P ON  " _
            & " P.ActivityID=M.ManInvItemID" _
            & " WHERE M.ExpenseAccountID IS NULL  " _
              & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)


                    ' Last fallback for manual invoice lines: Expense values fill only what
                    ' neither Project nor Activity supplied.
                    lvSQL = " Update M SET M.ClassID=P.ClassID" _
                                            & " FROM" _
                                            & " (ManInvDetail M INNER JOIN " _
                                            & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                                            & " INNER JOIN Expense P ON  " _
                                              & " P.ExpID=M.ManInvItemID" _
                                              & " WHERE M.ClassID IS NULL  " _
                                                 & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update M SET M.IncomeAccountID=P.IncomeAccountID" _
                        & " FROM " _
                        & " (ManInvDetail M INNER JOIN " _
                        & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                        & " INNER JOIN Expense P ON  " _
                          & " P.ExpID=M.ManInvItemID " _
                          & " WHERE M.IncomeAccountID IS NULL  " _
                             & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = " Update M SET M.ExpenseAccountID=P.ExpenseAccountID" _
                        & " FROM " _
                        & " (ManInvDetail M INNER JOIN " _
                        & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                        & " INNER JOIN Expense P ON  " _
                          & " P.ExpID=M.ManInvItemID " _
                          & " WHERE M.ExpenseAccountID IS NULL  " _
                             & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                Else
                    ' Non-"SQL" dialect: the joins come directly after UPDATE and SET follows
                    ' them. The tables, columns and order match the "SQL" branch, so the same
                    ' precedence holds (Project, then Activity, then Expense).
                    lvSQL = "UPDATE TransactionTable TT INNER JOIN " _
                           & " Project P ON TT.ProjectID=P.ProjectID " _
                           & " SET TT.ClassID=P.ClassID   WHERE TT.ClassID IS NULL  " _
                            & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TimeEntry TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID " _
                         & " SET TT.IncomeAccountID=P.IncomeAccountID   WHERE TT.IncomeAccountID IS NULL " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TimeEntry TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID " _
                         & " SET TT.ExpenseAccountID=P.ExpenseAccountID   WHERE TT.ExpenseAccountID IS NULL   " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TimeEntry TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID " _
                         & " SET TT.ClassID=P.ClassID   WHERE TT.ClassID IS NULL   " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TimeEntry TT INNER JOIN " _
                           & " Activity P ON TT.ActivityID=P.ActivityID " _
                           & " SET TT.IncomeAccountID=P.IncomeAccountID   WHERE TT.IncomeAccountID IS NULL   " _
                            & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE TimeEntry TT INNER JOIN " _
                             & " Activity P ON TT.ActivityID=P.ActivityID " _
                             & " SET TT.ExpenseAccountID=P.ExpenseAccountID   WHERE TT.ExpenseAccountID IS NULL   " _
                              & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE TimeEntry TT INNER JOIN " _
                             & " Activity P ON TT.ActivityID=P.ActivityID " _
                             & " SET TT.ClassID=P.ClassID   WHERE TT.ClassID IS NULL  " _
                              & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)


                    lvSQL = "UPDATE ExpenseLog TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID " _
                         & " SET TT.IncomeAccountID=P.IncomeAccountID   WHERE TT.IncomeAccountID IS NULL   " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = "UPDATE ExpenseLog TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID " _
                         & " SET TT.ExpenseAccountID=P.ExpenseAccountID   WHERE TT.ExpenseAccountID IS NULL  " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE ExpenseLog TT INNER JOIN " _
                         & " Project P ON TT.ProjectID=P.ProjectID " _
                         & " SET TT.ClassID=P.ClassID   WHERE TT.ClassID IS NULL  " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE ExpenseLog TT INNER JOIN " _
                           & " Expense P ON TT.ExpID=P.ExpID " _
                           & " SET TT.IncomeAccountID=P.IncomeAccountID   WHERE TT.IncomeAccountID IS NULL  " _
                            & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE ExpenseLog TT INNER JOIN " _
                         & " Expense P ON TT.ExpID=P.ExpID " _
                         & " SET TT.ExpenseAccountID=P.ExpenseAccountID   WHERE TT.ExpenseAccountID IS NULL  " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = "UPDATE ExpenseLog TT INNER JOIN " _
                         & " Expense P ON TT.ExpID=P.ExpID " _
                         & " SET TT.ClassID=P.ClassID   WHERE TT.ClassID IS NULL   " _
                          & lvSQLCommand.ToString & " ;"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    'Uninvoiced Items
                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                      & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                      & " INNER JOIN Project P ON  " _
                      & " P.ProjectID=T.ProjectID" _
                      & " SET M.ClassID=P.ClassID" _
                      & " WHERE M.ClassID IS NULL  " _
                           & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    ' As in the "SQL" branch, the shared filter is rewritten to M.TransactionID so
                    ' it refers to the manual invoice line rather than the joined transaction.
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                        & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                        & " INNER JOIN Project P ON  " _
                        & " P.ProjectID=T.ProjectID" _
                        & " SET M.IncomeAccountID=P.IncomeAccountID" _
                        & " WHERE M.IncomeAccountID IS NULL  " _
                             & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                  & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                  & " INNER JOIN Project P ON  " _
                  & " P.ProjectID=T.ProjectID" _
                  & " SET M.ExpenseAccountID=P.ExpenseAccountID" _
                  & " WHERE M.ExpenseAccountID IS NULL  " _
                       & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)
                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                + " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                & " INNER JOIN Activity P ON  " _
                 & " P.ActivityID=M.ManInvItemID" _
                 & " SET M.ClassID=P.ClassID" _
                 & " WHERE M.ClassID IS NULL  " _
                      & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)


                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                    & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                    & " INNER JOIN Activity P ON  " _
                     & " P.ActivityID=M.ManInvItemID" _
                     & " SET M.IncomeAccountID=P.IncomeAccountID" _
                     & " WHERE M.IncomeAccountID IS NULL  " _
                          & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                & " INNER JOIN Activity P ON  " _
                 & " P.ActivityID=M.ManInvItemID" _
                 & " SET M.ExpenseAccountID=P.ExpenseAccountID" _
                 & " WHERE M.ExpenseAccountID IS NULL  " _
                      & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
              & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
              & " INNER JOIN Expense P ON  " _
               & " P.ExpID=M.ManInvItemID" _
               & " SET M.ClassID=P.ClassID" _
               & " WHERE M.ClassID IS NULL  " _
                    & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                  & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                  & " INNER JOIN Expense P ON  " _
                   & " P.ExpID=M.ManInvItemID" _
                   & " SET M.IncomeAccountID=P.IncomeAccountID" _
                   & " WHERE M.IncomeAccountID IS NULL  " _
                        & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                    lvSQL = " Update (ManInvDetail M INNER JOIN " _
                       & " TransactionTable T ON T.TransactionID=M.TransactionID) " _
                       & " INNER JOIN Expense P ON  " _
                        & " P.ExpID=M.ManInvItemID" _
                        & " SET M.ExpenseAccountID=P.ExpenseAccountID" _
                        & " WHERE M.ExpenseAccountID IS NULL  " _
                             & lvSQLCommand.ToString.Replace("TransactionID", "M.TransactionID") & ";"
                    gf_ExecuteQuery(lvSQL, Nothing, 90)

                End If

            Catch ex As Exception
                ' The exception is logged and not rethrown, so the caller cannot tell how many of
                ' the updates were applied.
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Selects vendor bills and writes an AP entry for each through InsertVBIntoAPTables. With
        ''' no project id, it first gives vendor bills a default AP account, then picks bills that
        ''' have no vendor-type row in APTransactionDetails and refreshes their account and class
        ''' through UpdateAccountClassForOrphanVB. With a project id, it takes every vendor bill
        ''' referenced by that project's time entries and expense lines and only inserts the AP
        ''' entries.
        ''' </summary>
        Public Sub CreateAccountInforForOrphanVBs(Optional ByVal pProjectID As String = "")
            Dim lvSQLCmd As String

            Dim lvSQLQuery As String
            ' Starts as Nothing so the Finally block can tell whether a table was ever loaded.
            Dim lvVBDataTable As DataTable = Nothing
            Dim lvDataRow As DataRow
            Try
                'This SP is fired when version is updated. When running for first time, accounts are null for old records. 
                'So updated all the accounts that are null in empty string.
                lvSQLCmd = "UPDATE Employee SET APAccountID=NULL WHERE APAccountID ='';"
                ' Blank Employee AP accounts become NULL so the ISNULL/IIF fallbacks below treat
                ' them as missing. Otherwise an empty string would be copied onto the vendor bill
                ' instead of cAPAccount.
                gf_ExecuteQuery(lvSQLCmd, Nothing, 90)
                If pProjectID = "" Then
                    'Orphan Vendor bills are those VBs which are not part of either AP transaction table or any VB that has VEndor as a payee
                    '  but there is no entry in APTransactionDetails.Or any VB that has employee as payee but has no ELPaid=1 in ExpenseLog

                    '1)Get VBs that belong to vendors. For employee we dont need to create entry as long as VB dont need to reflect in TI.
                    If Me._gs_DataProvider.ToUpper = "SQL" Then
                        ' Only bills whose APAccountID is NULL are changed. Each takes its payee's
                        ' Employee AP account, or cAPAccount when that is NULL. Because of the
                        ' INNER JOIN, a bill whose VendorID matches no Employee row keeps its
                        ' NULL.
                        lvSQLCmd = "UPDATE VB  SET VB.APAccountID=ISNULL(E.APAccountID,'" & Replace(cAPAccount, "'", "''") & "')" _
                                    & " FROM VendorBill VB INNER JOIN Employee E ON VB.VendorID=E.EmployeeID WHERE VB.APAccountID IS NULL"
                        gf_ExecuteQuery(lvSQLCmd, Nothing, 90)
                        ' The payee-type test sits in the ON clause rather than WHERE, so a bill
                        ' that has only non-vendor-type detail rows still comes back with a NULL
                        ' APTransDetailID and counts as orphaned.
                        lvSQLQuery = "SELECT  VB.VendorBillID " _
                                    & " FROM VendorBill VB LEFT JOIN APTransactionDetails AP" _
                                    & " ON VB.VendorBillID=AP.VendorBillID AND AP.TransactionType =" & PayeeType.VENDOR _
                                    & " WHERE AP.APTransDetailID IS NULL;"
                    Else
                        'Or use VB.CLassID=E.DeptID, They changed the code such that for new employee added into MSP,first Department assigned to 
                        'default class. But for the reverse is not true, We cannot cross meantion the deptid of employee to class id.
                        lvSQLCmd = "UPDATE   VendorBill VB" _
                                    & " INNER JOIN Employee E ON VB.VendorID=E.EmployeeID" _
                                    & " SET VB.APAccountID=IIF(ISNULL(E.APAccountID),'" & Replace(cAPAccount, "'", "''") & "',E.APAccountID) " _
                                    & " WHERE VB.APAccountID IS NULL"
                        gf_ExecuteQuery(lvSQLCmd, Nothing, 90)

                        ' Same result as the "SQL" query: the derived table keeps only vendor-type
                        ' detail rows before the LEFT JOIN, so bills without such a row are
                        ' selected.
                        lvSQLQuery = "SELECT VB.VendorBillID FROM VendorBill VB" _
                        & " LEFT JOIN" _
                        & " ( Select VendorBillID,APTransDetailID from APTransactionDetails where TransactionType = " & PayeeType.VENDOR & ") APTD" _
                        & " on VB.VendorBillID = APTD.VendorBillID" _
                        & " WHERE APTD.APTransDetailID IS NULL;"

                    End If
                Else
                    'I will get a project id when one transactions create a payee=vendoe id that is not available in system then user create a new vendor.
                    'Just for saftly ,will iterate thru orphan VBs and again create accounnt info for them.
                    lvSQLQuery = "SELECT Distinct VendorBillID FROM (SELECT Distinct VendorBillID " _
                      & " FROM TimeEntry WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'"

                    ' UNION ALL can return the same bill from both TimeEntry and ExpenseLog. The
                    ' outer SELECT Distinct collapses those, so each bill is inserted only once.
                    lvSQLQuery = lvSQLQuery & " UNION ALL "

                    lvSQLQuery = lvSQLQuery & "SELECT Distinct VendorBillID " _
                     & " FROM ExpenseLog WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "') Q"
                End If
                ' The same loop below handles both the orphan query and the project query.
                lvVBDataTable = gf_GetDataTable(lvSQLQuery, _cnGlobalBQAccounting)
                'If there is any VB for vendor then insert into APTables.
                For Each lvDataRow In lvVBDataTable.Rows
                    ' Account and class are recomputed only for the orphan case. In the project
                    ' case the bill's accounts are left as they are, and only the AP entry is
                    ' written.
                    If pProjectID = "" Then
                        'Previously we have created account info for all VB using the Employee/customer default acct/
                        'Now Check all orphan vb's get the account from the latest active project corressponding to the vb.
                        'Update accounts for orphan VBS
                        'If called for reset account then no more need to update account info
                        'Only in case of reset account ,just need to create a entry in APTransactionDetails
                        UpdateAccountClassForOrphanVB(lvDataRow.Item("VendorBillID").ToString)
                    End If

                    ' Every selected bill is inserted as a vendor payee, whichever query selected
                    ' it.
                    InsertVBIntoAPTables(lvDataRow.Item("VendorBillID").ToString, PayeeType.VENDOR, Nothing)
                Next

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                ' The table is disposed whether the loop finished or threw.
                If Not (lvVBDataTable Is Nothing) Then
                    lvVBDataTable.Dispose()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Collects the vendor bills attached to one AP transaction, leaving out VendorPay rows. It
        ''' then checks whether any of those bills also appears in another AP transaction whose type
        ''' is not Reimbursments, VendorBill or VendorPay. When none does, the ExpenseLog lines of
        ''' those bills are marked unpaid (ELPaid=0) and their DatePaid is cleared. The same bill
        ''' filter text is reused in both the lookup and the UPDATE.
        ''' </summary>
        Public Sub UpdateReimbPayExpenses(ByVal APTransactionID As String)
            Dim lvSQLCommand As String
            ' Accumulates the parenthesised OR list of vendor bill ids shared by the second query
            ' and the UPDATE.
            Dim lvTIVBIDs As String = String.Empty
            Dim lvSQLQuery As String
            Dim lvDataTable As DataTable
            Dim lvDataRow As DataRow
            ' Declared as Object because the scalar lookup can return DBNull as well as a value.
            Dim lvVBRcount As Object
            Try
                'Get all the VBS Assigned to this APTRansactionID
                'exclude all the VBS of other thtrantype
                lvSQLQuery = "SELECT Distinct VendorBillID" _
                            & " FROM APTransactionDetails" _
                            & " WHERE  TransactionType<>" & TransactionType.VendorPay _
                            & "  AND "

                ' The AP transaction id is quoted with doubled single quotes for "SQL", or turned
                ' into a GUID literal otherwise. A non-GUID id throws in lf_GuidLiteral and is
                ' logged.
                lvSQLQuery = lvSQLQuery _
                             & " APTransactionID=" & If(Me._gs_DataProvider.ToUpper = "SQL", "'" & Replace(APTransactionID, "'", "''") & "'", lf_GuidLiteral(APTransactionID))
                lvDataTable = gf_GetDataTable(lvSQLQuery, _cnGlobalBQAccounting)
                If Not (lvDataTable Is Nothing) Then
                    For Each lvDataRow In lvDataTable.Rows
                        ' Two rows with ids x and y in "SQL" mode give " ( VendorBillID ='x'  OR
                        ' VendorBillID ='y'  ) " once the closing parenthesis is added below.
                        If lvTIVBIDs = String.Empty Then
                            If Me._gs_DataProvider.ToUpper = "SQL" Then
                                lvTIVBIDs = " ( VendorBillID ='" & Convert.ToString(lvDataRow.Item("VendorBillID")) & "' "
                            Else
                                ' Row values are placed directly inside {guid {...}} here, without
                                ' passing through lf_GuidLiteral.
                                lvTIVBIDs = " ( VendorBillID ={guid {" & Convert.ToString(lvDataRow.Item("VendorBillID")) & "}} "
                            End If
                        Else
                            If Me._gs_DataProvider.ToUpper = "SQL" Then
                                lvTIVBIDs = lvTIVBIDs & " OR VendorBillID ='" & Convert.ToString(lvDataRow.Item("VendorBillID")) & "' "
                            Else
                                lvTIVBIDs = lvTIVBIDs & " OR VendorBillID ={guid {" & Convert.ToString(lvDataRow.Item("VendorBillID")) & "}} "
                            End If
                        End If

                    Next
                    ' Closes the group opened by the first id, so the list can be joined with AND
                    ' in the next query.
                    lvTIVBIDs = lvTIVBIDs & " ) "
                End If
                'If the vb does not have any entry again expenss Return 0 rcrds then
                'update the paid status to 0
                lvSQLQuery = "SELECT VendorBillID FROM APTransactionDetails" _
                            & " WHERE  TransactionType<>" & TransactionType.Reimbursments _
                            & "  AND  TransactionType<>" & TransactionType.VendorBill _
                            & "  AND TransactionType<>" & TransactionType.VendorPay _
                            & "  AND "
                ' The bill list limits the lookup to this transaction's bills. The APTransactionID
                ' condition below excludes this transaction itself, so only other AP transactions
                ' are checked.
                lvSQLQuery = lvSQLQuery & lvTIVBIDs
                lvSQLQuery = lvSQLQuery _
                     & " AND APTransactionID<>" & If(Me._gs_DataProvider.ToUpper = "SQL", "'" & Replace(APTransactionID, "'", "''") & "'", lf_GuidLiteral(APTransactionID))
                ' Only the emptiness of the result matters here: any bill id returned means at
                ' least one of the bills is still covered elsewhere, and nothing is reset.
                lvVBRcount = gf_ExecuteQueryScalar(lvSQLQuery, Nothing, False)
                ' A DBNull or empty-string result is taken to mean no other AP transaction of a
                ' remaining type refers to these bills.
                If lvVBRcount Is DBNull.Value OrElse lvVBRcount = "" Then
                    ' Every ExpenseLog line on any of the collected bills loses its paid flag and
                    ' paid date, regardless of which bill triggered the reset.
                    lvSQLCommand = "UPDATE ExpenseLog Set    ELPaid=0, DatePaid=null Where " & lvTIVBIDs
                    gf_ExecuteQuery(lvSQLCommand, _cnGlobalBQAccounting, 90)
                End If

            Catch ex As Exception
                ' Errors are logged and swallowed. A failure after the lookup leaves ExpenseLog
                ' unchanged.
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub


    End Class

End Namespace
