' Keeps accounting ledger links consistent for vendor bills, payments, invoices and transactions
' that are missing ledger entries. DeleteVBFromAPTables finds the AP transaction for a vendor
' bill, clears the time-entry and expense references that point at it, and then deletes its detail
' and header rows. CreateAccountInforForOrphanInvoicesPayments fills in blank AR and income
' account IDs, then reposts invoices and payments to AR in batches of 100 through
' DeleteARTransactionDetail and InsertInvoicesIntoAR or InsertPaymentsIntoAR.
' SetDefaultsForInvoiceAndPayment applies the same account defaulting to a given list of IDs. Each
' statement is built per provider: SQL gets quoted strings with doubled apostrophes, and Jet gets
' GUID literals from JetGuidLiteral.
Imports System.Data.OleDb
Imports System.Text
Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting : Implements IDisposable



    ''' <summary>
    ''' Removes the AP posting of one vendor bill. An empty ID or a bill with no matching AP
    ''' transaction leaves everything unchanged.
    ''' </summary>
    Public Sub DeleteVBFromAPTables(pVBID As String)
        Dim lAPTransactionID
        Try

            If pVBID = "" Then
                Exit Sub
            End If
            ' The scalar call yields only one value, so if a bill maps to several AP transactions,
            ' only that first one is cleaned up here.
            lAPTransactionID = gf_ExecuteQueryScalar("SELECT Distinct APTransactionID FROM APTransactionDetails WHERE  TransactionType=" & 6 & " AND  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & Replace(pVBID, "'", "''") & "'", JetGuidLiteral(pVBID)), Nothing, False)

            ' Stops when no AP transaction was found, so the update and delete statements below
            ' never run with an empty ID in their filters.
            If CObj(lAPTransactionID) Is DBNull.Value OrElse lAPTransactionID = "" Then
                Exit Sub
            End If

            ' References are cleared both by bill ID and by AP transaction ID, so entries linked
            ' either way stop pointing at rows that are deleted below.
            gf_ExecuteQuery("UPDATE TimeEntry SET APTransactionID=NULL WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & Replace(pVBID, "'", "''") & "'", JetGuidLiteral(pVBID)), Nothing, 90)

            gf_ExecuteQuery("UPDATE TimeEntry SET APTransactionID=NULL WHERE APTransactionID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & lAPTransactionID & "'", "{guid {" & lAPTransactionID & "}}"), Nothing, 90)

            gf_ExecuteQuery("UPDATE ExpenseLog SET APTransactionID=NULL WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & Replace(pVBID, "'", "''") & "'", JetGuidLiteral(pVBID)), Nothing, 90)
            gf_ExecuteQuery("UPDATE ExpenseLog SET APTransactionID=NULL WHERE APTransactionID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & lAPTransactionID & "'", "{guid {" & lAPTransactionID & "}}"), Nothing, 90)


            ' Detail rows are deleted before the header row, so no detail row is left whose
            ' APTransactionID points at a missing header.
            gf_ExecuteQuery("DELETE FROM APTransactionDetails WHERE APTransactionID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & lAPTransactionID & "';", "{guid {" & lAPTransactionID & "}};"), Nothing, 90)

            gf_ExecuteQuery("Delete FROM APTransactionTable WHERE APTransactionID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & lAPTransactionID & "';", "{guid {" & lAPTransactionID & "}};"), Nothing, 90)


            Exit Sub


        Catch ex As Exception
            ' Errors are logged and not rethrown. Each statement runs on its own, so steps that
            ' already ran stay applied.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    ''' <summary>
    ''' Detaches payments from an AP transaction without deleting them. Any provider value other
    ''' than "JET", in any letter case, gets the quoted form. Exceptions are not caught here.
    ''' </summary>
    Public Sub UPDatePaymentAPID(pAPID As String)

        Dim sSql As String = "UPDATE Payment SET APTransactionID=NULL WHERE APTransactionID = "

        If UCase(_gs_DataProvider) = "JET" Then
            sSql = sSql & " " & JetGuidLiteral(pAPID)
        Else
            sSql = sSql & " '" & Replace(pAPID, "'", "''") & "'"
        End If

        sSql = sSql & ";"

        gf_ExecuteQuery(sSql, _cnGlobalBQAccounting, 90)

    End Sub

    ''' <summary>
    ''' Guid.Parse accepts hyphenated, braced or 32-digit forms and throws on anything else. "D"
    ''' rewrites the value as 36 hyphenated characters, which are then wrapped as {guid {...}} for
    ''' Jet.
    ''' </summary>
    Private Function JetGuidLiteral(pID As String) As String
        Return "{guid {" & Guid.Parse(pID).ToString("D") & "}}"
    End Function
    ''' <summary>
    ''' With a project ID, every transaction of that project is reposted to AR, whether or not it
    ''' already has AR rows. With no project ID, accounts are defaulted first and only transactions
    ''' with no AR detail row are reposted.
    ''' </summary>
    Public Sub CreateAccountInforForOrphanInvoicesPayments(Optional ByVal pProjectID As String = "", Optional ByVal pSetDefaults As Boolean = False)
        Dim sSQL As String
        Dim dt_Invoice_Payments As DataTable
        Dim listOfInvoicesNotInAR As ArrayList, listOfPaymentsNotInAR As ArrayList
        Try
            If pProjectID <> "" Then
                sSQL = "SELECT  TransactionID,PayID  FROM TransactionTable WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "';"
            Else
                ' Empty-string project accounts are turned into NULL first. Otherwise ISNull and
                ' IIF below would copy the empty string instead of falling back to the class
                ' defaults.
                sSQL = "UPDATE Project SET ARAccountID =NULL WHERE ARAccountID='';"

                gf_ExecuteQuery(sSQL, Nothing, 90)

                sSQL = "UPDATE Project SET IncomeAccountID =NULL WHERE IncomeAccountID='';"
                gf_ExecuteQuery(sSQL, Nothing, 90)

                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' Transactions keep any account they already have. A missing AR account comes
                    ' from the project, or from cARAccount when there is no project match.
                    sSQL = "UPDATE TT SET TT.ARAccountID=ISNull(P.ARAccountID,'" & Me.cARAccount & "')  FROM TransactionTable TT LEFT JOIN  Project P ON TT.ProjectID=P.ProjectID WHERE TT.ARAccountID IS NULL  OR  TT.ARAccountID='' ;"
                    gf_ExecuteQuery(sSQL, Nothing, 90)

                    ' Rows with no PayID, meaning invoices, get the project income account. Rows
                    ' with a PayID, meaning payments, get the project liability account, with
                    ' cDefaultRetainerLiabilityAccount as the fallback.
                    sSQL = "UPDATE TT SET TT.IncomeAccountID=ISNull(P.IncomeAccountID,'" & Me.cDefaultIncomeAccount & "')  FROM TransactionTable TT LEFT JOIN  Project P ON TT.ProjectID=P.ProjectID WHERE (TT.IncomeAccountID IS NULL OR TT.IncomeAccountID ='' ) AND PayID IS NULL;"

                    gf_ExecuteQuery(sSQL, Nothing, 90)
                    sSQL = "UPDATE TT SET TT.IncomeAccountID=ISNull(P.LiabilityAccountID,'" & cDefaultRetainerLiabilityAccount & "')  FROM TransactionTable TT LEFT JOIN  Project P ON TT.ProjectID=P.ProjectID WHERE  (TT.IncomeAccountID IS NULL OR TT.IncomeAccountID ='' )  AND PayID IS NOT NULL;"
                    gf_ExecuteQuery(sSQL, Nothing, 90)

                Else
                    ' Jet has no UPDATE ... FROM, so it uses an UPDATE with a joined table and
                    ' IIF(ISNull()) to reach the same result as the SQL branch.
                    sSQL = "UPDATE TransactionTable  LEFT JOIN  Project  ON TransactionTable.ProjectID=Project.ProjectID SET TransactionTable.ARAccountID=IIF(ISNull(Project.ARAccountID),'" & Me.cARAccount & "',Project.ARAccountID)    WHERE TransactionTable.ARAccountID IS NULL  or TransactionTable.ARAccountID='' ;"
                    gf_ExecuteQuery(sSQL, Nothing, 90)

                    sSQL = "UPDATE TransactionTable  LEFT JOIN  Project  ON TransactionTable.ProjectID=Project.ProjectID SET TransactionTable.IncomeAccountID=IIF(ISNull(Project.IncomeAccountID),'" & Me.cDefaultIncomeAccount & "',Project.IncomeAccountID)    WHERE (TransactionTable.IncomeAccountID IS NULL OR TransactionTable.IncomeAccountID='' ) AND PayID IS NULL;"

                    gf_ExecuteQuery(sSQL, Nothing, 90)
                    sSQL = "UPDATE TransactionTable  LEFT JOIN  Project  ON TransactionTable.ProjectID=Project.ProjectID SET TransactionTable.IncomeAccountID=IIF(ISNull(Project.LiabilityAccountID),'" & cDefaultRetainerLiabilityAccount & "',Project.LiabilityAccountID)    WHERE (TransactionTable.IncomeAccountID IS NULL OR TransactionTable.IncomeAccountID='' )  AND PayID IS NOT NULL;"

                    gf_ExecuteQuery(sSQL, Nothing, 90)
                End If

                ' The left join keeps only transactions that have no ARTransactionDetails row with
                ' a matching LinkedRecordID.
                sSQL = "SELECT  TransactionID,PayID  FROM TransactionTable TT LEFT JOIN ARTransactionDetails AR ON TT.TransactionID=AR.LinkedRecordID WHERE AR.TransactionDetailID IS NULL;"

            End If
            dt_Invoice_Payments = gf_GetDataTable(sSQL, _cnGlobalBQAccounting)

            listOfInvoicesNotInAR = New ArrayList()
            listOfPaymentsNotInAR = New ArrayList()

            ' A null PayID marks an invoice, and any other value marks a payment. The two groups
            ' are posted by different insert routines.
            For Each dr As DataRow In dt_Invoice_Payments.Rows
                If dr("PayID") Is DBNull.Value Then
                    listOfInvoicesNotInAR.Add(dr("TransactionID").ToString)
                Else

                    listOfPaymentsNotInAR.Add(dr("TransactionID").ToString)
                End If
            Next
            Dim listOfInvoicesNotInARSplit As ArrayList, invoiceCount As Integer
            listOfInvoicesNotInARSplit = New ArrayList()
            invoiceCount = 100
            ' Example with 250 invoices: m takes 0, 100 and 200. 0+100<250 takes 100 items, and at
            ' 200 the else branch takes the remaining 250-200=50. The batch list is cleared each
            ' pass, so inserting at index 0 only fills an empty list.
            For m = 0 To listOfInvoicesNotInAR.Count - 1 Step invoiceCount
                If m + invoiceCount < listOfInvoicesNotInAR.Count Then
                    listOfInvoicesNotInARSplit.InsertRange(0, listOfInvoicesNotInAR.GetRange(m, invoiceCount))
                Else
                    listOfInvoicesNotInARSplit.InsertRange(0, listOfInvoicesNotInAR.GetRange(m, listOfInvoicesNotInAR.Count - m))

                End If

                ' Account and item defaults are set per batch only in the all-projects mode, and
                ' only when the caller asks for them.
                If pProjectID = "" Then
                    If pSetDefaults Then
                        SetDefaultProjectandItemAccounts(listOfInvoicesNotInARSplit)
                    End If
                End If

                ' One ID goes through the single-ID overload, and larger batches go through the
                ' list overload. Existing AR details are deleted before the insert, so reposting
                ' does not add duplicate rows.
                If listOfInvoicesNotInARSplit.Count = 1 Then
                    DeleteARTransactionDetail(listOfInvoicesNotInARSplit(0).ToString(), Nothing)

                    InsertInvoicesIntoAR(listOfInvoicesNotInARSplit(0).ToString(), False, Nothing)
                Else
                    DeleteARTransactionDetail("", listOfInvoicesNotInARSplit)

                    InsertInvoicesIntoAR("", False, listOfInvoicesNotInARSplit)

                End If

                listOfInvoicesNotInARSplit.Clear()
            Next
            listOfInvoicesNotInARSplit.Clear()
            listOfInvoicesNotInARSplit = Nothing

            Dim listOfPaymentsNotInARSplit As ArrayList, paymentCount As Integer
            listOfPaymentsNotInARSplit = New ArrayList()
            paymentCount = 100
            ' Same batching as for invoices, for example 100 payments give one batch of 100
            ' through the else branch, since 0+100 is not less than 100.
            For n = 0 To listOfPaymentsNotInAR.Count - 1 Step paymentCount
                If n + paymentCount < listOfPaymentsNotInAR.Count Then
                    listOfPaymentsNotInARSplit.InsertRange(0, listOfPaymentsNotInAR.GetRange(n, paymentCount))
                Else
                    listOfPaymentsNotInARSplit.InsertRange(0, listOfPaymentsNotInAR.GetRange(n, listOfPaymentsNotInAR.Count - n))

                End If

                If pProjectID = "" Then
                    If pSetDefaults Then
                        SetDefaultProjectandItemAccounts(listOfPaymentsNotInARSplit)
                    End If

                End If

                If listOfPaymentsNotInARSplit.Count = 1 Then
                    DeleteARTransactionDetail(listOfPaymentsNotInARSplit(0).ToString(), Nothing)

                    ' The same delete-then-insert order is used, with InsertPaymentsIntoAR and its
                    ' three flags left False.
                    InsertPaymentsIntoAR(listOfPaymentsNotInARSplit(0).ToString(), False, False, Nothing, False)
                Else
                    DeleteARTransactionDetail("", listOfPaymentsNotInARSplit)

                    InsertPaymentsIntoAR("", False, False, listOfPaymentsNotInARSplit, False)

                End If

                listOfPaymentsNotInARSplit.Clear()
            Next
            listOfPaymentsNotInARSplit.Clear()
            listOfPaymentsNotInARSplit = Nothing
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The table is disposed even after a logged failure. It is Nothing only when the
            ' failure came before the query returned.
            If dt_Invoice_Payments IsNot Nothing Then
                dt_Invoice_Payments.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Fills blank AR and income accounts for the listed transactions only, then sets project and
    ''' item defaults for the same list. A Nothing list does nothing.
    ''' </summary>
    Public Sub SetDefaultsForInvoiceAndPayment(ByVal pTransactionListIDs As ArrayList)
        Dim sSQL As String
        Dim sCriteria As StringBuilder
        sCriteria = New StringBuilder()
        Dim TransactionID As String
        ' The loop builds a filter appended to each WHERE clause. For IDs a and b on SQL it gives
        ' " AND (TransactionID='a' OR TransactionID='b'", and the closing parenthesis is added
        ' afterwards.
        If pTransactionListIDs Is Nothing = False Then
            For Each TransactionID In pTransactionListIDs
                If _gs_DataProvider.ToUpper() = "SQL" Then

                    If sCriteria.ToString() = "" Then
                        sCriteria.Append(" AND (TransactionID='" & Replace(TransactionID, "'", "''") & "'")
                    Else

                        sCriteria.Append(" OR TransactionID=")
                        sCriteria.Append("'" & Replace(TransactionID, "'", "''") & "'")
                    End If
                Else

                    If sCriteria.ToString() = "" Then
                        ' Jet compares GUID columns with GUID literals, so each ID goes through
                        ' JetGuidLiteral, which throws on non-GUID text. No handler is present in
                        ' this method.
                        sCriteria.Append(" AND (TransactionID=" & JetGuidLiteral(TransactionID))
                    Else

                        sCriteria.Append(" OR TransactionID=")
                        sCriteria.Append(JetGuidLiteral(TransactionID))

                    End If

                End If
            Next
            ' An empty list ends here, so none of the updates and no
            ' SetDefaultProjectandItemAccounts call run.
            If sCriteria.Length = 0 Then Exit Sub
            sCriteria.Append(")")

            ' These are the same three account fallbacks used in
            ' CreateAccountInforForOrphanInvoicesPayments, limited by the ID filter.
            If _gs_DataProvider.ToUpper = "SQL" Then

                sSQL = "UPDATE TT SET TT.ARAccountID=ISNull(P.ARAccountID,'" & cARAccount & "')  FROM TransactionTable TT LEFT JOIN  Project P ON TT.ProjectID=P.ProjectID WHERE (TT.ARAccountID IS NULL  OR  TT.ARAccountID='') " & sCriteria.ToString & ";"

                gf_ExecuteQuery(sSQL, Nothing, 90)
                sSQL = "UPDATE TT SET TT.IncomeAccountID=ISNull(P.IncomeAccountID,'" & Me.cDefaultIncomeAccount & "')  FROM TransactionTable TT LEFT JOIN  Project P ON TT.ProjectID=P.ProjectID WHERE (TT.IncomeAccountID IS NULL OR TT.IncomeAccountID ='' ) AND PayID IS NULL  " & sCriteria.ToString & ";"

                gf_ExecuteQuery(sSQL, Nothing, 90)

                sSQL = "UPDATE TT SET TT.IncomeAccountID=ISNull(P.LiabilityAccountID,'" & Me.cDefaultRetainerLiabilityAccount & "')  FROM TransactionTable TT LEFT JOIN  Project P ON TT.ProjectID=P.ProjectID WHERE  (TT.IncomeAccountID IS NULL OR TT.IncomeAccountID ='' )  AND PayID IS NOT NULL " & sCriteria.ToString & ";"

                gf_ExecuteQuery(sSQL, Nothing, 90)
            Else
                sSQL = "UPDATE TransactionTable  LEFT JOIN  Project  ON TransactionTable.ProjectID=Project.ProjectID SET TransactionTable.ARAccountID=IIF(ISNull(Project.ARAccountID),'" & cARAccount & "',Project.ARAccountID)    WHERE (TransactionTable.ARAccountID IS NULL  or TransactionTable.ARAccountID='') " & sCriteria.ToString & ";"
                gf_ExecuteQuery(sSQL, Nothing, 90)

                sSQL = "UPDATE TransactionTable  LEFT JOIN  Project  ON TransactionTable.ProjectID=Project.ProjectID SET TransactionTable.IncomeAccountID=IIF(ISNull(Project.IncomeAccountID),'" & Me.cDefaultIncomeAccount & "',Project.IncomeAccountID)    WHERE (TransactionTable.IncomeAccountID IS NULL OR TransactionTable.IncomeAccountID='' ) AND PayID IS NULL  " & sCriteria.ToString & ";"

                gf_ExecuteQuery(sSQL, Nothing, 90)

                sSQL = "UPDATE TransactionTable  LEFT JOIN  Project  ON TransactionTable.ProjectID=Project.ProjectID SET TransactionTable.IncomeAccountID=IIF(ISNull(Project.LiabilityAccountID),'" & Me.cDefaultRetainerLiabilityAccount & "',Project.LiabilityAccountID)    WHERE (TransactionTable.IncomeAccountID IS NULL OR TransactionTable.IncomeAccountID='' )  AND PayID IS NOT NULL  " & sCriteria.ToString & ";"

                gf_ExecuteQuery(sSQL, Nothing, 90)
            End If

            ' Runs after the account updates, once for the whole list rather than in batches.
            SetDefaultProjectandItemAccounts(pTransactionListIDs)
        End If

    End Sub


End Class
End Namespace
