Imports System.Data.OleDb
Imports System.Text
Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting
    Implements IDisposable

    ''' <summary>
    ''' Each entry's bill link is brought into step with its current state. Entries with no bill may
    ''' be attached to a system reimbursable bill or get a new one. Entries already on a system bill
    ''' may have the bill's dates moved, or be detached and re-placed. Every bill touched has its AP
    ''' rows rebuilt. IsDeletedEntry forces the detach step, and IsMainEntry changes the fallback
    ''' when no detach reason applies.
    ''' </summary>
    Public Sub InsertReimbursableVB(pELID As ArrayList, Optional IsDeletedEntry As Boolean = False, Optional ByVal IsMainEntry As Boolean = False)
        Dim dtIDS As DataTable = Nothing, dtAPAccount As DataTable
        Dim blnIsBalancedVB As Boolean, ELID As String
        Dim iCounter As Integer, str_APAccount As String, sb As StringBuilder
        Dim sbSQL As StringBuilder, strVBID As String, dblVBTerm As Integer
        Dim dblVBDue As DateTime
        Dim dtVBMonth As DataTable = Nothing, VendorFlag As Boolean, DateFlag As Boolean, DeleteFlag As Boolean
        Try
            ' Only a Nothing list returns early. An empty list leaves the WHERE clause below with
            ' no condition text.
            If pELID Is Nothing Then Exit Sub
            Dim IDs As New System.Text.StringBuilder
            ' The first ID is written without the OR prefix. Two IDs A and B on SQL give "ELID='A'
            ' OR ELID='B'". On Access the ID goes inside a {guid {...}} literal with no quote
            ' doubling.
            For Each ELID In pELID
                If _gs_DataProvider.ToUpper = "SQL" Then
                    If IDs.ToString = "" Then
                        IDs.Append("ELID='" + ELID.Replace("'", "''") & "'")
                    Else
                        IDs.Append(" OR ELID=")
                        IDs.Append("'" + ELID.Replace("'", "''") & "'")
                    End If
                Else
                    'MY-234
                    If IDs.ToString = "" Then
                        IDs.Append("ELID={guid {" & ELID & "}}")
                    Else
                        IDs.Append(" OR ELID=")
                        IDs.Append("{guid {" & ELID & "}}")
                    End If
                End If
            Next

            'MY-8853 Reimbursable VB has a problem when Employee and Vendor have the same ID
            dtIDS = gf_GetDataTable("SELECT ELID,ELDate,EmployeeID,EL.ApprovalStatus,Reimbursable,ELPaid," + _
                                    "EL.VendorBillID,IsSystem,IsSub,APTransactionID,VendorID,BillDate FROM ExpenseLog EL " + _
                                    "LEFT JOIN VendorBill VB ON VB.VendorBillID=EL.VendorBillID " + _
                                    "WHERE " & IDs.ToString & ";", _cnGlobalBQAccounting)
            ' A missing or empty result leaves nothing to do, and the Finally block still disposes
            ' whatever was loaded.
            If dtIDS Is Nothing Then Exit Sub
            If dtIDS.Rows.Count = 0 Then Exit Sub
            'CREATE NEW VB AND ADD TO VBTABLE Fields(VBID,BillDate,VendorID,VBTerms, ApprovalStatus, VBNo(Reimb), 
            'SubmittedBy and ApprovedBy and IsSystem true)===> ADd Lines to APVB View

            For iCounter = 0 To dtIDS.Rows.Count - 1
                ' These flags are reset for every entry because they decide, at checkVB, whether
                ' this entry is detached from its bill.
                VendorFlag = False
                DateFlag = False
                blnIsBalancedVB = False

                ' A null VendorBillID means the entry is on no bill yet. This branch always ends
                ' with Continue For, so it never reaches checkVB.
                If dtIDS.Rows(iCounter)("VendorBillID") Is DBNull.Value Then
                    ' An entry already linked to an AP transaction without a bill is left alone.
                    If Not (dtIDS.Rows(iCounter)("APTransactionID") Is DBNull.Value) Then
                        Continue For
                    End If
                    'MY-2119 RCVT SP-27 INSERT INTO VB SHOULD NOT BE +VE
                    If dtIDS.Rows(iCounter)("ApprovalStatus") = 2 AndAlso dtIDS.Rows(iCounter)("ELPaid") = 0 AndAlso _
                       dtIDS.Rows(iCounter)("Reimbursable") <> 0 Then


                        ' Rows(0) throws when the employee has no row. The Catch then logs it and
                        ' stops work on all remaining entries.
                        dtAPAccount = gf_GetDataTable("Select TermID,APAccountID FROM Employee WHERE EmployeeID='" & dtIDS.Rows(iCounter)("EmployeeID").ToString.Replace("'", "''") & "'", _cnGlobalBQAccounting)
                        ' Appending "" turns a DBNull account into an empty string, so a blank or
                        ' null employee account falls back to cAPAccount.
                        If (dtAPAccount.Rows(0).Item("APAccountID") & "").ToString.Trim = "" Then
                            str_APAccount = cAPAccount
                        Else
                            str_APAccount = dtAPAccount.Rows(0).Item("APAccountID")
                        End If
                        sb = New StringBuilder
                        sb.Append("SELECT  EL.VendorBillID,EL.VBDate,Month(EL.VBDate) As VBDateMonth,Year(EL.VBDate) as VBDateYear" + _
                                    "	FROM ")
                        If _gs_DataProvider = "SQL" Then
                            sb.Append("(SELECT MAX(VendorBill.BillDate) AS VBDate,VendorBill.VendorBillID, SUM(ROUND(CAST(ELCOST*ELUnits" + _
                                      "  AS DECIMAL(32,4)),2)) AS ELAmt  FROM  ")
                        Else
                            sb.Append("(SELECT MAX(VendorBill.BillDate) AS VBDate,VendorBill.VendorBillID, SUM(FORMAT(ELCOST*ELUnits" + _
                                     ",""0.00"")) AS ELAmt  FROM  ")
                        End If
                        sb.Append("ExpenseLog INNER JOIN VendorBill ON ExpenseLog.VendorBillID=VendorBill.VendorBillID   ")
                        sb.Append("WHERE EmployeeID='" & dtIDS.Rows(iCounter)("EmployeeID").ToString.Replace("'", "''") & "'" + _
                                    "  AND VendorBill.IsSystem=-1  AND VendorBill.APAccountID='" & str_APAccount.Replace("'", "''") & "' GROUP BY VendorBill.VendorBillID  ) EL ")

                        'MY-6369 Reimbursable VB should include even those ELs that are not paid
                        'The condition has limitation when the EL is in between the transaction dates
                        If _gs_DataProvider.ToUpper() = "SQL" Then
                            ' MY-3788 Quickfix
                            sb.Append("LEFT JOIN APTransactionDetails AD ON EL.VendorBillID=AD.VendorBillID " + _
                                       " AND AD.TransactionType<>" & enuAPTransactionType.VendorBill & _
                                       "  AND AD.TransactionType<>" & enuAPTransactionType.CancelledTransaction & _
                                       "  AND AD.TransactionType<>" & enuAPTransactionType.VoidVB & _
                                       "   WHERE AD.VendorBillID IS NULL ORDER BY EL.VBDate  DESC;")
                        Else
                            ' MY-3788 Quickfix
                            sb.Append("LEFT JOIN (SELECT *  FROM APTransactionDetails WHERE TransactionType<>" & enuAPTransactionType.VendorBill & _
                                       "  AND  TransactionType<>" & enuAPTransactionType.CancelledTransaction & _
                                       "  AND TransactionType<>" & enuAPTransactionType.VoidVB & " ) AD ON EL.VendorBillID=AD.VendorBillID   " + _
                                       " WHERE AD.VendorBillID IS NULL ORDER BY EL.VBDate  DESC ;")

                        End If

                        ' The anti-join with WHERE AD.VendorBillID IS NULL keeps only this
                        ' employee's system bills, under the same AP account, that have no
                        ' payment-type AP rows. Bill, cancelled and void rows are the only AP rows
                        ' that do not count as payments. A bill that has been paid against is
                        ' never reused.
                        dtVBMonth = gf_GetDataTable(sb.ToString, _cnGlobalBQAccounting)
                        If Not dtVBMonth Is Nothing Then
                            ' A bill is reused only when its bill date falls in the same month and
                            ' year as the entry date. The first matching row's ID is taken.
                            If dtVBMonth.Select("VBDateMonth=" & dtIDS.Rows(iCounter)("ELDate").Month & _
                                                "  AND VBDateYear =" & dtIDS.Rows(iCounter)("ELDate").Year).Length > 0 Then
                                strVBID = dtVBMonth.Select("VBDateMonth=" & dtIDS.Rows(iCounter)("ELDate").Month & _
                                                            "  AND VBDateYear =" & dtIDS.Rows(iCounter)("ELDate").Year)(0)("VendorBillID").ToString
                            Else
                                strVBID = ""
                            End If
                        Else
                            strVBID = ""
                        End If
                        ' No reusable bill was found, so a new bill is created with a fresh GUID.
                        If strVBID = "" Then
                            strVBID = System.Guid.NewGuid().ToString()
                            ' An employee without a term gets a due date 30 days after the entry
                            ' date.
                            If dtAPAccount.Rows(0).Item("TermID") Is DBNull.Value Then
                                dblVBDue = DateAdd(DateInterval.Day, 30, dtIDS.Rows(iCounter)("ELDate"))
                            Else
                                ' Val of a missing GraceDays gives 0, so the due date equals the
                                ' entry date. With 15 grace days, the due date is 15 days after
                                ' the entry date.
                                dblVBTerm = Val(gf_ExecuteQueryScalar("SELECT GraceDays  FROM TermsTable WHERE TermID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtAPAccount.Rows(0).Item("TermID").ToString & "'", "{guid {" & dtAPAccount.Rows(0).Item("TermID").ToString & "}}"), Nothing, False) & "")
                                dblVBDue = DateAdd(DateInterval.Day, dblVBTerm, dtIDS.Rows(iCounter)("ELDate"))
                            End If
                            sbSQL = New System.Text.StringBuilder
                            sbSQL.Append("INSERT INTO VendorBill")
                            sbSQL.Append(" ([VendorBillID],[BillNumber],[BillDate],[VendorID],[BillMemo],[BillDueDate],[BillRef],[LastUpdated]," + _
                                          "[QBLinkID],[SBALinkID],[PTLinkID],[MYOBLinkID],[HasLinkedFiles],[ApprovalStatus],[SubmittedBy],[ApprovedBy]," + _
                                          "[TermID], [IsSystem],APAccountID,CreatedOn)")
                            ' The bill number is "Reimb", then the first 38 characters of
                            ' EmployeeID, then month/two-digit year. An entry in month 3 gives a
                            ' suffix of 3/ followed by the year's last two digits. VendorID is set
                            ' to EmployeeID, which the VendorFlag test later relies on.
                            sbSQL.Append(" Select '" & strVBID & "' ,'" & _
                                         "Reimb " & Microsoft.VisualBasic.Left(dtIDS.Rows(iCounter)("EmployeeID").ToString, 38).Replace("'", "''") + " " & dtIDS.Rows(iCounter)("ELDate").Month & _
                                         "/" & Microsoft.VisualBasic.Right(dtIDS.Rows(iCounter)("ELDate").Year, 2) & "' ," & _
                                         If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(dtIDS.Rows(iCounter)("ELDate"), False) & "'", "#" & MakeUSDATE(dtIDS.Rows(iCounter)("ELDate"), False) & "#") & ",'" & dtIDS.Rows(iCounter)("EmployeeID").ToString.Replace("'", "''") & "',NULL," & _
                                         If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(dblVBDue, False) & "'", "#" & MakeUSDATE(dblVBDue, False) & "#") & ",'Reimbursable Expense'")
                            'MY-10638 Mark all expense reimbursable entries as system entries (Important: Otherwise VB added shows on To-Process Employee Side)
                            sbSQL.Append("," & If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(DateTime.UtcNow, True) & "'", "#" & MakeUSDATE(DateTime.UtcNow, True) & "#") + ",NULL,NULL,NULL,NULL,0,0,'" & _
                                         (_gs_UserID & "").Replace("'", "''") & "',NULL,NULL,-1,'" & str_APAccount.Replace("'", "''") & "'," & _
                                         If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(DateTime.UtcNow, True) & "'", "#" & MakeUSDATE(DateTime.UtcNow, True) & "#"))
                            ' The twenty values match the column list in order, with IsSystem
                            ' written as -1. The TermID column itself is stored as NULL.
                            gf_ExecuteQuery(sbSQL.ToString, Nothing, 90)
                        End If
                        dtAPAccount.Dispose()
                        ' The entry is attached before the bill date is recalculated, so the MAX
                        ' below includes it.
                        gf_ExecuteQuery("UPDATE ExpenseLog SET VendorBillID='" & strVBID & "' WHERE ELID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("ELID").ToString & "';", "{guid {" & dtIDS.Rows(iCounter)("ELID").ToString & "}};"), Nothing, 90)

                        ' The bill date tracks the latest entry on the bill. Entries on day 5 and
                        ' day 20 of a month give the bill day 20.
                        gf_ExecuteQuery("UPDATE VendorBill SET BillDate= (SELECT  MAX(ELDATE) FROM ExpenseLog WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & strVBID.ToString & "')", "{guid {" & strVBID.ToString & "}})") & _
                            "  WHERE  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & strVBID.ToString & "'", "{guid {" & strVBID.ToString & "}}"), Nothing, 90)
                        ' An IsSub of -1 makes the payee a vendor; any other value makes the payee
                        ' an employee.
                        If dtIDS.Rows(iCounter)("IsSub") = -1 Then
                            InsertVBIntoAPTables(strVBID, PayeeType.VENDOR, Nothing)
                        Else
                            InsertVBIntoAPTables(strVBID, PayeeType.EMPLOYEE, Nothing)
                        End If

                    End If
                    ' Entries that fail the approved, unpaid and reimbursable test are also
                    ' skipped here, with no bill created.
                    Continue For
                Else
                    ' A bill that is not a system bill only has its AP rows rebuilt as a vendor
                    ' bill, and is never detached here.
                    If dtIDS.Rows(iCounter)("IsSystem") Is DBNull.Value OrElse dtIDS.Rows(iCounter)("IsSystem") = 0 Then
                        InsertVBIntoAPTables(dtIDS.Rows(iCounter)("VendorBillID").ToString, PayeeType.VENDOR, Nothing)
                        Continue For
                    End If
                    ' Both -1 and 1 count as paid. A paid entry whose bill has no payment-type AP
                    ' rows marks the bill as balanced, which later forces a detach.
                    If dtIDS.Rows(iCounter)("ELPaid") = -1 OrElse dtIDS.Rows(iCounter)("ELPaid") = 1 Then
                        If (Val(gf_ExecuteQueryScalar("Select Count(APTransactionID) FROM APTransactionDetails WHERE TransactionType<>" & enuAPTransactionType.VendorBill &
                                                        " AND TransactionType<>" & enuAPTransactionType.CancelledTransaction &
                                                        " AND TransactionType<>" & enuAPTransactionType.VoidVB &
                                                        "  AND  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "';", "{guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}};"), Nothing, False) & "")) = 0 Then blnIsBalancedVB = True
                    End If
                    ' System bills carry the employee as VendorID, so a mismatch means the entry
                    ' sits on another payee's bill.
                    If dtIDS.Rows(iCounter)("EmployeeID") <> dtIDS.Rows(iCounter)("VendorID") Then
                        VendorFlag = True
                    End If
                    ' A different month or year means the entry belongs on another month's bill.
                    ' The date update below is skipped for it.
                    If dtIDS.Rows(iCounter)("ELDate") <> dtIDS.Rows(iCounter)("BillDate") Then
                        If dtIDS.Rows(iCounter)("ELDate").Year <> dtIDS.Rows(iCounter)("BillDate").Year OrElse
                            dtIDS.Rows(iCounter)("ELDate").Month <> dtIDS.Rows(iCounter)("BillDate").Month Then
                            DateFlag = True
                            GoTo checkVB
                        End If
                    End If
                    ' Reached only when the day differs within the same month and year. The bill
                    ' date is then moved to the latest entry date.
                    If dtIDS.Rows(iCounter)("ELDate") <> dtIDS.Rows(iCounter)("BillDate") Then
                        ' This entry is still attached at this point, so the MAX has at least one
                        ' row.
                        Dim dteLastDate As DateTime = CType(gf_ExecuteQueryScalar("SELECT  MAX(ELDATE) FROM ExpenseLog WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "'", "{guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}}"), Nothing, False), DateTime)

                        If _gs_DataProvider.ToUpper = "SQL" Then
                            gf_ExecuteQuery("UPDATE VendorBill SET BillDate ='" & MakeUSDATE(dteLastDate, False) & "' WHERE VendorBillID = '" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "'", Nothing, 90)
                        Else
                            gf_ExecuteQuery("UPDATE VendorBill SET BillDate =#" & MakeUSDATE(dteLastDate, False) & "# WHERE VendorBillID = {guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}}", Nothing, 90)
                        End If
                        ' Update Corresponding Date field of APTransaction Table
                        Dim strAPTransaction As Object

                        ' The bill's own Bill-type row gives the AP transaction whose dates must
                        ' follow the new bill date. A Nothing result also compares equal to "" in
                        ' VB, so no transaction skips the update.
                        strAPTransaction = gf_ExecuteQueryScalar("SELECT Distinct APTransactionID FROM APTransactionDetails WHERE  TransactionType=" & enuAPTransactionType.VendorBill & " AND  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "'", "{guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}}"), Nothing, False)
                        If strAPTransaction Is DBNull.Value Then
                            GoTo checkVB
                        ElseIf strAPTransaction = "" Then
                            GoTo checkVB
                        Else

                            ' The header and every detail row are updated together, so both AP
                            ' tables show the same transaction date.
                            If _gs_DataProvider.ToUpper = "SQL" Then
                                gf_ExecuteQuery("UPDATE APTransactionTable SET TransactionDate ='" & MakeUSDATE(dteLastDate, False) & "' WHERE APTransactionID = '" & strAPTransaction & "'", Nothing, 90)
                                gf_ExecuteQuery("UPDATE APTransactionDetails SET TransactionDate ='" & MakeUSDATE(dteLastDate, False) & "' WHERE APTransactionID = '" & strAPTransaction & "'", Nothing, 90)
                            Else
                                gf_ExecuteQuery("UPDATE APTransactionTable SET TransactionDate =#" & MakeUSDATE(dteLastDate, False) & "#  WHERE APTransactionID = {guid {" & strAPTransaction & "}}", Nothing, 90)
                                gf_ExecuteQuery("UPDATE APTransactionDetails SET TransactionDate =#" & MakeUSDATE(dteLastDate, False) & "#  WHERE APTransactionID = {guid {" & strAPTransaction & "}}", Nothing, 90)
                            End If

                        End If
                    End If
                End If

' Only entries on an existing system bill get here. DeleteFlag records whether that bill was
' removed.
checkVB:        DeleteFlag = False
                ' For an approved entry, any detach reason goes to DeleteVB. Without one, a call
                ' with IsMainEntry False keeps the bill. An approved call with IsMainEntry True,
                ' or any entry not approved, falls through to DeleteVB.
                If Not (dtIDS.Rows(iCounter)("ApprovalStatus") <> 2) Then
                    If dtIDS.Rows(iCounter)("Reimbursable") = 0 Then
                        GoTo DeleteVB
                    ElseIf IsDeletedEntry Then
                        GoTo DeleteVB
                    ElseIf VendorFlag Then
                        GoTo DeleteVB
                    ElseIf blnIsBalancedVB Then
                        GoTo DeleteVB
                    ElseIf DateFlag Then
                        GoTo DeleteVB
                    ElseIf Not IsMainEntry Then
                        GoTo removeVB
                    End If
                End If
' The entry loses both its bill and its AP transaction link, while the bill itself stays until its
' entry count is checked.
DeleteVB:
                'Remove VB details from APTransactionTables only if VB is used
                gf_ExecuteQuery("UPDATE ExpenseLog SET VendorBillID=NULL,APTransactionID=NULL WHERE ELID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("ELID").ToString & "';", "{guid {" & dtIDS.Rows(iCounter)("ELID").ToString & "}};"), Nothing, 90)

                ' The old bill's date is recalculated from its remaining entries. With none left,
                ' the subquery yields NULL.
                gf_ExecuteQuery("UPDATE VendorBill SET BillDate= (SELECT  MAX(ELDATE) FROM ExpenseLog WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "')", "{guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}})") & _
                    "  WHERE  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "'", "{guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}}"), Nothing, 90)
                ' A bill left with no entries is deleted together with its AP rows through
                ' DeleteReimbursableVB.
                If CDbl(gf_ExecuteQueryScalar("SELECT Count(ELID)  FROM ExpenseLog WHERE  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "';", "{guid {" & dtIDS.Rows(iCounter)("VendorBillID").ToString & "}};"), Nothing, False)) = 0 Then
                    DeleteReimbursableVB(dtIDS.Rows(iCounter)("VendorBillID").ToString)
                    DeleteFlag = True
                End If
                ' After a payee or month mismatch, the now-unlinked entry is run again alone. It
                ' takes the no-bill branch and lands on a bill for its own employee and month, or
                ' a new one.
                If VendorFlag OrElse DateFlag Then
                    Dim arrID As ArrayList = New ArrayList
                    arrID.Add(dtIDS.Rows(iCounter)("ELID").ToString)
                    InsertReimbursableVB(arrID, False, False)
                End If
' Reached both after a detach and straight from checkVB. The old bill's AP rows are rebuilt unless
' the bill was just deleted.
removeVB:
                If DeleteFlag = False Then
                    If dtIDS.Rows(iCounter)("IsSub") = -1 Then
                        InsertVBIntoAPTables(dtIDS.Rows(iCounter)("VendorBillID").ToString, PayeeType.VENDOR, Nothing)
                    Else
                        InsertVBIntoAPTables(dtIDS.Rows(iCounter)("VendorBillID").ToString, PayeeType.EMPLOYEE, Nothing)
                    End If
                Else
                    DeleteFlag = False
                End If
            Next

        Catch ex As Exception
            ' Any failure is logged and ends the loop, and entries already processed keep their
            ' changes.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' Only the last dtVBMonth assigned is still referenced here, so that one table is what
            ' gets disposed.
            If Not (dtIDS Is Nothing) Then
                dtIDS.Dispose()
            End If
            If Not (dtVBMonth Is Nothing) Then
                dtVBMonth.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
