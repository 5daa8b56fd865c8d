Imports System.Data.OleDb
Imports System.Web

Partial Public Class PayVendorBills
    Inherits BasePage

#Region " Functions/Procedures that are called in multiple Events "
    Private Sub fp_SavePayment()
        ' Without the pay-bills right set by the page's security routine, the save returns before
        ' any check or database write.
        If Session("AllowPayBills_PayVB") = False Then Exit Sub
        Dim blnPayToPrint As Boolean
        Dim strTransID, strDedTransDetail, strDedTransDetailID As String
        Dim ldt_PayBillTable As New DataTable
        Dim ldbl_PayListTotal As Double
        Dim ldt_BillListTable As New DataTable
        Dim ldbl_BilllistTotal As Double
        Dim lintCounter, lintCounter2 As Integer
        Dim lblnDiscount As Boolean = False

        ' The empty first branch skips the date check when either date is blank. Otherwise a
        ' payment dated on or before the closing date is rejected. For example, with closing date
        ' 12/31 a payment dated 12/31 is refused, but 1/1 passes.
        If txtPaymentDate.Text.ToString = "" OrElse Session("gs_ClosingDate").ToString = "" Then
        ElseIf CDate(txtPaymentDate.Text) <= CDate(Session("gs_ClosingDate")) Then
            Alert.Show("Transaction date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
            Exit Sub
        End If

        ' The save stops when gf_IsAccountInactive reports the chosen pay account as inactive. The
        ' user sees the required-fields message in that case.
        If Not gf_IsAccountInactive(hdnPayAcctID.Value) Then
        Else
            Alert.Show("Some of the required fields are empty. Please fill all the required fields to proceed.", "alert", False, "MID", "Information")
            Exit Sub
        End If

        ' Runs before any rows are written, so whatever it changes on the page is in place for the
        ' loop below.
        fp_CheckMultipleBills()

        Dim strPayTransDetailID As String
        Dim lcolReimExpense As ArrayList = Nothing

        ''Retrieve the EL ID's of the Reimbursable VBs if the Other bank account, payment tracking accounts are changed to a non payment tracking account.
        If Not Session("ExcludedELs") Is Nothing Then
            ' Excluded expense-log IDs from the session are passed to gp_InsertReimbursableVB now
            ' with a last argument of True. The same list is passed again with False after all
            ' vendors are paid. The session entry is then cleared.
            lcolReimExpense = New ArrayList
            lcolReimExpense = Session("ExcludedELs")
            gp_InsertReimbursableVB(lcolReimExpense, False, True)
        End If
        ''end

        ldt_BillListTable = CType(ViewState("PayGridBillsTable"), DataTable)
        ' The grid's bill table comes from ViewState. Its rows are both read and modified below,
        ' for example when a missing AP account is filled in.
        Dim dv As DataView = New DataView(ldt_BillListTable)

        Dim lstrTranGuid, strPayTransIDs, strCheckIDs, strEmployeeID, strQuery, strVendorBillIDs, lstrApparentAcct As String
        Dim OleDbCommand_updateapcreditused As OleDbCommandBuilder
        Dim OleDbAdapter_updateapcreditused As OleDbDataAdapter
        Dim ldr_Bill() As DataRow
        Dim ldt_APcredused As DataTable
        Dim strCreditQuery As String
        Dim lintApCreditused As Integer
        Dim strVendorEntry, strParentID, strPayTransDetail, strParentDetailID As String
        Dim ldt_Emp As DataTable

        ' Builds one row per distinct pair of vendor and IsSystem value. Each pair becomes one
        ' payment header, so a vendor with both system and ordinary bills gets two headers.
        ldt_PayBillTable = dv.ToTable(True, "Vendor ID", "IsSystem")
        ' Only a starting value. The flag is recomputed for each bill from the discount table
        ' before it is used.
        lblnDiscount = ViewState("ApplyDiscount")

        ' The discount table is read by VendorBillID. Column 1 supplies the discount amount and
        ' column 2 the account it is booked to.
        ldt_Discount = DirectCast(ViewState("DiscountTable"), DataTable)

        For lintCounter = 0 To ldt_PayBillTable.Rows.Count - 1
            ' A blank IsSystem is replaced by 0 so that the filter text below stays a valid
            ' expression ("IsSystem = 0" rather than "IsSystem = ").
            If ldt_PayBillTable.Rows(lintCounter)(1).ToString = "" Then
                ldt_PayBillTable.Rows(lintCounter)(1) = 0
            End If

            ' Picks this vendor's bills with a positive pay amount and a matching or null
            ' IsSystem. Single quotes are doubled for the filter, so vendor O'Neil is matched as
            ' 'O''Neil'.
            ldr_Bill = ldt_BillListTable.Select("[Pay Amount]> 0 AND [Vendor ID] ='" & ldt_PayBillTable.Rows(lintCounter)(0).ToString.Replace("'", "''") & "' AND ( IsSystem = " & ldt_PayBillTable.Rows(lintCounter)(1).ToString & " OR  IsSystem IS NULL)")

            ' Reset for every vendor, so a check row is written only for vendors that actually had
            ' bills to pay.
            blnPayToPrint = False

            'required for Apply discount check
            lstrTranGuid = System.Guid.NewGuid.ToString

            ' Loads this vendor's AP credits not yet tied to a payment. Each is stamped with the
            ' new transaction ID, and the change is written back only when there are bills. If a
            ' vendor appears in two pairs, the first pair with bills claims the credits.
            strCreditQuery = "SELECT * FROM APCreditUsed WHERE PayBillTransactionID IS NULL AND VendorID='" & ldt_PayBillTable.Rows(lintCounter)(0).ToString.Replace("'", "''") & "'"
            OleDbAdapter_updateapcreditused = New OleDbDataAdapter(strCreditQuery, CType(Session("cnGlobal"), OleDbConnection))
            OleDbCommand_updateapcreditused = New OleDbCommandBuilder(OleDbAdapter_updateapcreditused)
            ' OverwriteChanges makes the builder's update commands match rows on the key only. A
            ' row changed by someone else since it was read is still overwritten rather than
            ' raising a concurrency error.
            OleDbCommand_updateapcreditused.ConflictOption = ConflictOption.OverwriteChanges

            ldt_APcredused = New DataTable
            OleDbAdapter_updateapcreditused.Fill(ldt_APcredused)

            For lintApCreditused = 0 To ldt_APcredused.Rows.Count - 1
                ldt_APcredused.Rows(lintApCreditused)("PayBillTransactionID") = lstrTranGuid
            Next

            If ldr_Bill.Length > 0 Then OleDbAdapter_updateapcreditused.Update(ldt_APcredused)

            If ldr_Bill.Length > 0 Then
                ' Payment methods 0 and 2 need a check record, and 2 is treated as EFT below. Any
                ' other method writes no CHECKDETAILS row.
                If ddPaymentMethod.SelectedValue = 0 OrElse ddPaymentMethod.SelectedValue = 2 Then
                    blnPayToPrint = True
                Else
                    blnPayToPrint = False
                End If

                '#38024 :AP : During pay bills, if there is a discount and one VB which has the discount to be applied before another on the bill list..
                lstrApparentAcct = ldr_Bill(0)("Vendor ID").ToString

                ' Both totals start at zero for each vendor. The bill total is rebuilt with
                ' Compute before it is written.
                ldbl_BilllistTotal = 0
                ldbl_PayListTotal = 0

                '#38024 :AP : During pay bills, if there is a discount and one VB which has the discount to be applied before another on the bill list..
                strQuery = "INSERT INTO APTransactionTable (APTransactionID,TransactionType,Ref,PayeeID,PayeeType,CheckID,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID) "
                strQuery += "VALUES ("

                ' Jet takes the {guid {...}} literal and other providers a quoted '{...}' string.
                ' The same header ID is also added to a comma-separated list that later shows
                ' whether any header was written.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strQuery += " {guid {" & lstrTranGuid & "}},"
                    ' strPayTransIDs starts as Nothing, and VB string comparison treats Nothing as
                    ' equal to "", so the first ID takes this branch.
                    If strPayTransIDs = "" Then
                        strPayTransIDs = " {guid {" & lstrTranGuid & "}}"
                    Else
                        strPayTransIDs += ", {guid {" & lstrTranGuid & "}}"
                    End If
                Else
                    strQuery += " '{" & lstrTranGuid & "}',"
                    If strPayTransIDs = "" Then
                        strPayTransIDs = " '{" & lstrTranGuid & "}'"
                    Else
                        strPayTransIDs += ", '{" & lstrTranGuid & "}'"
                    End If
                End If

                ' A system bill, with IsSystem = -1, makes the header type -4; any other value or
                ' null makes it 4.
                If ldr_Bill(0)("IsSystem") IsNot DBNull.Value AndAlso ldr_Bill(0)("IsSystem") = -1 Then
                    strQuery += "-4,"
                Else
                    strQuery += "4,"
                End If

                ' Ref carries 'To Print' for method 0 with the to-be-printed option chosen, 'EFT'
                ' for method 2, and NULL otherwise.
                If ddPaymentMethod.SelectedValue = 0 Then
                    If rdPayMethodToBePrint.Checked = True Then
                        strQuery += "'To Print',"
                    Else
                        strQuery += "NULL,"
                    End If
                ElseIf ddPaymentMethod.SelectedValue = 2 Then
                    strQuery += "'EFT',"
                Else
                    strQuery += "NULL,"
                End If

                strQuery += "'" & lstrApparentAcct.Replace("'", "''") & "',"

                ' PayeeType is 1 when fp_GetEmployeeType returns 0, and 0 for any other result.
                ' The same mapping is repeated for every detail row.
                If fp_GetEmployeeType(lstrApparentAcct) = 0 Then
                    strQuery += "1,"
                Else
                    strQuery += "0,"
                End If

                ' A new check ID is made only for methods 0 and 2. The same strTransID later
                ' becomes the CHECKDETAILS key, so the header and check row point at each other.
                If ddPaymentMethod.SelectedValue = 0 Or ddPaymentMethod.SelectedValue = 2 Then
                    strTransID = System.Guid.NewGuid.ToString
                    If UCase(Session("gs_DataProvider")) = "JET" Then ''#1412
                        strQuery += " {guid {" & strTransID & "}},"
                    Else
                        strQuery += " '{" & strTransID & "}',"
                    End If
                Else
                    strQuery += "NULL,"
                End If

                ' SQL Server gets quoted date strings and Jet gets #...# literals, both formatted
                ' by MakeUSDATE.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strQuery += "'" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "',"
                Else
                    strQuery += "#" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "#,"
                End If

                ' Issue 683: When created on is established for transactions, convert to Universal Time
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' CreatedOn uses UtcNow, and LastUpdated below converts the local time to UTC,
                    ' so both stamps are in universal time.
                    strQuery += "'" & MakeUSDATE(Date.UtcNow, False) & "',"
                Else
                    strQuery += "#" & MakeUSDATE(Date.UtcNow, False) & "#,"
                End If

                strQuery += "'" & ldr_Bill(0)("Memo").ToString.Replace("'", "''") & "',"

                ' Issue 683: When last updated is established for transactions, convert to Universal Time
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strQuery += "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "',"
                Else
                    strQuery += "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#,"
                End If

                strQuery += "'" & Session("gs_UserID") & "',"
                ' Only the first bill's pay amount is written here. The header amount is
                ' overwritten with the vendor's full total once all detail rows exist.
                strQuery += gf_CleanNumber(CDbl(ldr_Bill(0)("Pay Amount").ToString)) & ","
                strQuery += "'" & hdnPayAcctID.Value.Replace("'", "''") & "'"

                strQuery += ")"
                strQuery += ";"

                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strQuery)

                WriteToEventLogFile(Session("gs_UserID").ToString, "Pay Vendor Bills", "New", lstrApparentAcct)

                ''START- to delete reimbursable records having the created bill is / also is a part of excluded ELs.
                fp_ExcludeRemExpense()
                ''END- to delete reimbursable records having the created bill is / also is a part of excluded ELs.

                For lintCounter2 = 0 To ldr_Bill.Length - 1
                    ' A bill without an AP account gets the session's default AP account. The
                    ' value is written into the grid table row itself, not only into the SQL.
                    If ldr_Bill(lintCounter2)("APAccountID") Is DBNull.Value Then
                        ldr_Bill(lintCounter2)("APAccountID") = HttpContext.Current.Session("cAPAccount")
                    End If

                    ' A bill counts as discounted only when the discount table has a row for its
                    ' VendorBillID with a non-zero DiscountAmount. This flag decides whether the
                    ' deduction and parent rows are written.
                    If ldt_Discount IsNot Nothing AndAlso ldt_Discount.Select("VendorBillID='" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "' AND DiscountAmount<>0").Length > 0 Then
                        lblnDiscount = True
                    Else
                        lblnDiscount = False
                    End If

                    '#20999: Pay Bills: Issue with payment amount when discount is applied. Added HasTE field
                    '#38024 :AP : During pay bills, if there is a discount and one VB which has the discount to be applied before another on the bill list..
                    strPayTransDetail = ""
                    ' Three inserts are built side by side for each bill: the payment line, a
                    ' deduction line and a parent line. Only the payment line also sets HasTE.
                    strPayTransDetail = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
                    strPayTransDetail += "Ref,PayeeType,PayeeID,isCleared,DebitAccountID,ThisAccountID,TransactionMemo,DueDate,DebitAmount,"
                    strPayTransDetail += "LastUpdated,LastUpdatedBy,AccountLineID,AccountLineIDType,VendorBillID,CreatedOn,HasTE) VALUES ("

                    strDedTransDetail = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
                    strDedTransDetail += "Ref,PayeeType,PayeeID,isCleared,DebitAccountID,ThisAccountID,TransactionMemo,DueDate,DebitAmount,"
                    strDedTransDetail += "LastUpdated,LastUpdatedBy,AccountLineID,AccountLineIDType,VendorBillID,CreatedOn) VALUES ("

                    strParentID = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
                    strParentID += "Ref,PayeeType,PayeeID,isCleared,CreditAccountID,ThisAccountID,TransactionMemo,DueDate,CreditAmount,"
                    strParentID += "LastUpdated,LastUpdatedBy,VendorBillID,CreatedOn) VALUES ("

                    ' Each of the three rows gets its own new ID but shares the vendor's
                    ' transaction ID added next.
                    strPayTransDetailID = System.Guid.NewGuid.ToString
                    strDedTransDetailID = System.Guid.NewGuid.ToString
                    strParentDetailID = System.Guid.NewGuid.ToString
                    '#2746 - Pay Vendor Bills,during pay bill transaction
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        strPayTransDetail = strPayTransDetail & " {guid {" & strPayTransDetailID & "}},"
                        strDedTransDetail = strDedTransDetail & " {guid {" & strDedTransDetailID & "}},"
                        strParentID = strParentID & " {guid {" & strParentDetailID & "}},"
                    Else
                        strPayTransDetail = strPayTransDetail & " '{" & strPayTransDetailID & "}',"
                        strDedTransDetail = strDedTransDetail & " '{" & strDedTransDetailID & "}',"
                        strParentID = strParentID & " '{" & strParentDetailID & "}',"
                    End If

                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        strPayTransDetail = strPayTransDetail & " {guid {" & lstrTranGuid & "}},"
                        strDedTransDetail = strDedTransDetail & " {guid {" & lstrTranGuid & "}},"
                        strParentID = strParentID & " {guid {" & lstrTranGuid & "}},"
                    Else
                        strPayTransDetail = strPayTransDetail & " '{" & lstrTranGuid & "}',"
                        strDedTransDetail = strDedTransDetail & " '{" & lstrTranGuid & "}',"
                        strParentID = strParentID & " '{" & lstrTranGuid & "}',"
                    End If

                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        strPayTransDetail = strPayTransDetail & "'" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "',"
                        strDedTransDetail = strDedTransDetail & "'" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "',"
                        strParentID = strParentID & "'" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "',"
                    Else
                        strPayTransDetail = strPayTransDetail & "#" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "#,"
                        strDedTransDetail = strDedTransDetail & "#" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "#,"
                        strParentID = strParentID & "#" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "#,"
                    End If

                    '#38024 :AP : During pay bills, if there is a discount and one VB which has the discount to be applied before another on the bill list..
                    strPayTransDetail = strPayTransDetail & If(ldr_Bill(lintCounter2)("IsSystem") IsNot DBNull.Value AndAlso ldr_Bill(lintCounter2)("IsSystem") = -1, -4, 4) & ",'" & ldr_Bill(lintCounter2)("Ref").ToString.Replace("'", "''") & "',"
                    ' Deduction and parent lines are type 11 with a NULL Ref, while the payment
                    ' line copies the bill's type sign and Ref.
                    strDedTransDetail = strDedTransDetail & "11,NULL,"
                    strParentID = strParentID & "11,NULL,"

                    If fp_GetEmployeeType(lstrApparentAcct) = 0 Then
                        strPayTransDetail = strPayTransDetail & "'1',"
                        strDedTransDetail = strDedTransDetail & "'1',"
                        strParentID = strParentID & "'1',"
                    Else
                        strPayTransDetail = strPayTransDetail & "'0',"
                        strDedTransDetail = strDedTransDetail & "'0',"
                        strParentID = strParentID & "'0',"
                    End If

                    ' PayeeID is the vendor ID on all three lines, followed by isCleared = 0 for
                    ' each.
                    strPayTransDetail = strPayTransDetail & "'" & lstrApparentAcct.Replace("'", "''") & "',"
                    strDedTransDetail = strDedTransDetail & "'" & lstrApparentAcct.Replace("'", "''") & "',"
                    strParentID = strParentID & "'" & lstrApparentAcct.Replace("'", "''") & "',"

                    strPayTransDetail += "0,"
                    strDedTransDetail += "0,"
                    strParentID += "0,"

                    '#38024 :AP : During pay bills, if there is a discount and one VB which has the discount to be applied before another on the bill list..
                    strPayTransDetail += "'" & ldr_Bill(lintCounter2)("APAccountID") & "',"
                    strDedTransDetail += "'" & ldr_Bill(lintCounter2)("APAccountID") & "',"

                    If lblnDiscount Then
                        ' The parent line takes the discount row's account for both
                        ' CreditAccountID and ThisAccountID. These values are appended only when
                        ' the bill is discounted, which is also the only case in which that line
                        ' is executed.
                        strParentID += "'" & ldt_Discount.Select("VendorBillID='" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "'")(0)(2) & "',"
                    End If

                    strPayTransDetail += "'" & ldr_Bill(lintCounter2)("APAccountID") & "',"
                    strDedTransDetail += "'" & ldr_Bill(lintCounter2)("APAccountID") & "',"

                    If lblnDiscount Then
                        strParentID += "'" & ldt_Discount.Select("VendorBillID='" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "'")(0)(2) & "',"
                    End If
                    strPayTransDetail = strPayTransDetail & "'" & ldr_Bill(lintCounter2)("Memo").ToString.Replace("'", "''") & "',"
                    strDedTransDetail = strDedTransDetail & "'" & ldr_Bill(lintCounter2)("Memo").ToString.Replace("'", "''") & "',"
                    strParentID = strParentID & "'" & ldr_Bill(lintCounter2)("Memo").ToString.Replace("'", "''") & "',"

                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        strPayTransDetail = strPayTransDetail & "'" & MakeUSDATE(CDate(ldr_Bill(lintCounter2)("Due Date").ToString), False) & "',"
                        strDedTransDetail = strDedTransDetail & "'" & MakeUSDATE(CDate(ldr_Bill(lintCounter2)("Due Date").ToString), False) & "',"
                        strParentID = strParentID & "'" & MakeUSDATE(CDate(ldr_Bill(lintCounter2)("Due Date").ToString), False) & "',"
                    Else
                        strPayTransDetail = strPayTransDetail & "#" & MakeUSDATE(CDate(ldr_Bill(lintCounter2)("Due Date").ToString), False) & "#,"
                        strDedTransDetail = strDedTransDetail & "#" & MakeUSDATE(CDate(ldr_Bill(lintCounter2)("Due Date")), False) & "#,"
                        strParentID = strParentID & "#" & MakeUSDATE(CDate(ldr_Bill(lintCounter2)("Due Date").ToString), False) & "#,"
                    End If
                    ' The payment line debits the bill's pay amount. The deduction line debits,
                    ' and the parent line credits, the discount amount. For example, paying 90 on
                    ' a bill with a 10 discount debits 90 and 10 to the AP account and credits 10
                    ' to the discount account.
                    strPayTransDetail = strPayTransDetail & gf_CleanNumber(CDbl(ldr_Bill(lintCounter2)("Pay Amount").ToString)) & ","

                    If lblnDiscount Then
                        strDedTransDetail = strDedTransDetail & gf_CleanNumber(CDbl(ldt_Discount.Select("VendorBillID='" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "'")(0)(1))) & ","
                        strParentID = strParentID & gf_CleanNumber(CDbl(ldt_Discount.Select("VendorBillID='" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "'")(0)(1))) & ","
                    End If

                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        strPayTransDetail = strPayTransDetail & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "',"
                        strDedTransDetail = strDedTransDetail & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "',"
                        strParentID = strParentID & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "',"
                    Else
                        strPayTransDetail = strPayTransDetail & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#,"
                        strDedTransDetail = strDedTransDetail & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#,"
                        strParentID = strParentID & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#,"
                    End If

                    ' LastUpdatedBy is the session user ID, placed between quotes.
                    strPayTransDetail += "'" & Session("gs_UserID") & "',"
                    strDedTransDetail += "'" & Session("gs_UserID") & "',"
                    strParentID += "'" & Session("gs_UserID") & "',"

                    ' AccountLineID is the vendor ID and AccountLineIDType uses the same 1/0
                    ' mapping as PayeeType. The parent line has neither column.
                    strPayTransDetail = strPayTransDetail & "'" & lstrApparentAcct.Replace("'", "''") & "',"
                    strDedTransDetail = strDedTransDetail & "'" & lstrApparentAcct.Replace("'", "''") & "',"

                    If fp_GetEmployeeType(lstrApparentAcct) = 0 Then
                        strPayTransDetail = strPayTransDetail & "'1',"
                        strDedTransDetail = strDedTransDetail & "'1',"
                    Else
                        strPayTransDetail = strPayTransDetail & "'0',"
                        strDedTransDetail = strDedTransDetail & "'0',"
                    End If
                    '21104 Pay bill : Issue with deduction link while paying the bill using discount
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        ' The bill ID closes all three value lists without a trailing comma. It is
                        ' also collected into a comma-separated list of paid bill IDs.
                        strPayTransDetail = strPayTransDetail & " {guid {" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}}"
                        strDedTransDetail = strDedTransDetail & " {guid {" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}}"
                        strParentID = strParentID & " {guid {" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}}"

                        If strVendorBillIDs <> "" Then
                            strVendorBillIDs = strVendorBillIDs & ", {guid {" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}}"
                        Else
                            strVendorBillIDs = " {guid {" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}}"
                        End If
                    Else
                        strPayTransDetail = strPayTransDetail & " '{" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}'"
                        strDedTransDetail = strDedTransDetail & " '{" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}'"
                        strParentID = strParentID & " '{" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}'"

                        If strVendorBillIDs <> "" Then
                            strVendorBillIDs = strVendorBillIDs & ", '{" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}'"
                        Else
                            strVendorBillIDs = " '{" & ldr_Bill(lintCounter2)("VendorBillID").ToString & "}'"
                        End If
                    End If

                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ' CreatedOn is the last value for the deduction and parent lines. The
                        ' payment line then adds HasTE = -1.
                        strPayTransDetail = strPayTransDetail & ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "'"
                        strDedTransDetail = strDedTransDetail & ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "'"
                        strParentID = strParentID & ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "'"
                    Else
                        strPayTransDetail = strPayTransDetail & ",#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#"
                        strDedTransDetail = strDedTransDetail & ",#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#"
                        strParentID = strParentID & ",#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now), False) & "#"
                    End If
                    strPayTransDetail += ",-1)"
                    strPayTransDetail += ";"

                    strDedTransDetail += ")"
                    strDedTransDetail += ";"

                    strParentID += ")"
                    strParentID += ";"
                    ' The payment line is always written. The deduction and parent lines are
                    ' written only for a discounted bill.
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strPayTransDetail)

                    If lblnDiscount Then
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strDedTransDetail)
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strParentID)
                    End If

                    ldbl_BilllistTotal = ldbl_BilllistTotal + CDbl(ldr_Bill(lintCounter2)("Pay Amount").ToString)

                    ''#42405 - Changing the status of pay vendor bill, if paid via other bank account.
                    If ldr_Bill(lintCounter2)("VendorbillID") IsNot DBNull.Value Then
                        ' Marks the bill's expense-log rows as paid and reimbursable with the
                        ' payment date. When fs_ELID is not "''", the listed ELIDs are excluded.
                        strQuery = "UPDATE ExpenseLog SET ELPaid=-1,Reimbursable=-1,"

                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            strQuery += "DatePaid=#" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "# WHERE VendorBillID="
                            strQuery += "{guid {" & ldr_Bill(lintCounter2)("VendorbillID").ToString & "}}"
                        Else
                            strQuery += "DatePaid='" & MakeUSDATE(CDate(txtPaymentDate.Text), False) & "' WHERE VendorBillID="
                            strQuery += "'{" & ldr_Bill(lintCounter2)("VendorbillID").ToString & "}'"
                        End If

                        If fs_ELID <> "''" Then
                            strQuery += "   AND ELID NOT IN (" & fs_ELID & ") "
                        End If

                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strQuery)
                    End If
                    ''END#42405
                Next

                '*** Insert Pay Vendor Entry
                strVendorEntry = ""
                ' The vendor entry is one type 20 credit line per vendor header. It credits the
                ' pay account for the vendor's total and has no due date and no bill ID.
                strVendorEntry = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
                strVendorEntry += "Ref,PayeeType,PayeeID,isCleared,CreditAccountID,ThisAccountID,TransactionMemo,DueDate,CreditAmount,"
                strVendorEntry += "LastUpdated,LastUpdatedBy,VendorBillID,CreatedOn) VALUES ("

                strPayTransDetailID = System.Guid.NewGuid.ToString
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strVendorEntry = strVendorEntry & " {guid {" & strPayTransDetailID & "}},"
                Else
                    strVendorEntry = strVendorEntry & " '{" & strPayTransDetailID & "}',"
                End If

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strVendorEntry = strVendorEntry & " {guid {" & lstrTranGuid & "}},"
                Else
                    strVendorEntry = strVendorEntry & " '{" & lstrTranGuid & "}',"
                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' These inserts format dates with gf_ConvertDateToISOFormat for SQL Server and
                    ' gf_GetDecimalDate for Jet, rather than MakeUSDATE.
                    strVendorEntry = strVendorEntry & "'" & gf_ConvertDateToISOFormat(CDate(txtPaymentDate.Text)) & "',"
                Else
                    strVendorEntry = strVendorEntry & gf_GetDecimalDate(CDate(txtPaymentDate.Text)) & ","
                End If

                ' Appending "" turns a null Ref into an empty string before quotes are doubled.
                strVendorEntry = strVendorEntry & "20,'" & (ldr_Bill(0)("Ref") & "").ToString.Replace("'", "''") & "',"
                If fp_GetEmployeeType(lstrApparentAcct) = 0 Then
                    strVendorEntry = strVendorEntry & "'1',"
                Else
                    strVendorEntry = strVendorEntry & "'0',"
                End If

                strVendorEntry = strVendorEntry & "'" & lstrApparentAcct.Replace("'", "''") & "',"
                strVendorEntry += "0,"
                ' The pay account is both CreditAccountID and ThisAccountID.
                strVendorEntry = strVendorEntry & "'" & hdnPayAcctID.Value.Replace("'", "''") & "',"
                strVendorEntry = strVendorEntry & "'" & hdnPayAcctID.Value.Replace("'", "''") & "',"
                strVendorEntry = strVendorEntry & "'" & ldr_Bill(0)("Memo").ToString.Replace("'", "''") & "',"
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strVendorEntry += "NULL,"
                Else
                    strVendorEntry += "NULL,"
                End If

                ' The credit is the sum of positive pay amounts for this vendor in the same
                ' IsSystem group as the first bill. For example, bills paying 100 and 50 give a
                ' credit of 150.
                If ldr_Bill(0)("IsSystem") IsNot DBNull.Value AndAlso ldr_Bill(0)("IsSystem") = -1 Then
                    strVendorEntry = strVendorEntry & gf_CleanNumber(CDbl(ldt_BillListTable.Compute("SUM([Pay Amount])", "[Pay Amount]> 0 AND IsSystem = -1  AND [Vendor ID] ='" & ldt_PayBillTable.Rows(lintCounter)(0).ToString.Replace("'", "''") & "'"))) & ","
                Else
                    strVendorEntry = strVendorEntry & gf_CleanNumber(CDbl(ldt_BillListTable.Compute("SUM([Pay Amount])", "[Pay Amount]> 0 AND (IsSystem = 0 OR IsSystem IS NULL) AND [Vendor ID] ='" & ldt_PayBillTable.Rows(lintCounter)(0).ToString.Replace("'", "''") & "'"))) & ","
                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strVendorEntry = strVendorEntry & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now)) & "',"
                Else
                    strVendorEntry = strVendorEntry & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now)) & ","
                End If

                strVendorEntry += "'" & Session("gs_UserID") & "',"

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strVendorEntry += " Null"
                Else
                    strVendorEntry += "NULL"
                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strVendorEntry = strVendorEntry & ",'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now)) & "'"
                Else
                    strVendorEntry = strVendorEntry & "," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now))
                End If
                strVendorEntry += ")"
                strVendorEntry += ";"
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strVendorEntry)

                If ldr_Bill(0)("IsSystem") IsNot DBNull.Value AndAlso ldr_Bill(0)("IsSystem") = -1 Then
                    ' Recomputed with the same filter, so the header amount matches the vendor
                    ' entry's credit. The earlier header value of 100 in that example becomes 150.
                    ldbl_BilllistTotal = CDbl(ldt_BillListTable.Compute("SUM([Pay Amount])", "[Pay Amount]> 0 AND IsSystem = -1  AND [Vendor ID] ='" & ldt_PayBillTable.Rows(lintCounter)(0).ToString.Replace("'", "''") & "'"))
                Else
                    ldbl_BilllistTotal = CDbl(ldt_BillListTable.Compute("SUM([Pay Amount])", "[Pay Amount]> 0 AND (IsSystem = 0 OR IsSystem IS NULL)  AND [Vendor ID] ='" & ldt_PayBillTable.Rows(lintCounter)(0).ToString.Replace("'", "''") & "'"))
                End If

                'Update the Payment Record in the AP Transactions table
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strQuery = "UPDATE APTransactionTable SET TransactionAmount=" & gf_CleanNumber(ldbl_BilllistTotal) & " WHERE APTransactionID={guid {" & lstrTranGuid & "}}"
                Else
                    strQuery = "UPDATE APTransactionTable SET TransactionAmount=" & gf_CleanNumber(ldbl_BilllistTotal) & " WHERE APTransactionID= '{" & lstrTranGuid & "}'"
                End If

                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strQuery)
            End If

            '' Update Need paycheck
            If blnPayToPrint Then
                ' Written only for methods 0 and 2, keyed by the check ID already stored on the
                ' header. CheckNumber holds 'EFT', 'To Print' or NULL until a number is assigned.
                strQuery = "INSERT INTO CHECKDETAILS (CheckID,APTransactionID,CheckNumber,CheckDate,PayeeFullName,PayeeStreet1,PayeeStreet2,PayeeCity,PayeeState,PayeeZip,PayeeCountry,TransactionDate,"
                strQuery += "Amount,PrintStatus,TaxIncluded,TaxAmountTotal,LastUpdated,LastUpdatedBy) VALUES ("

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & " {guid {" & strTransID & "}},"
                    If strCheckIDs <> "" Then
                        strCheckIDs = strCheckIDs & ", {guid {" & strTransID & "}}"
                    Else
                        strCheckIDs = " {guid {" & strTransID & "}}"
                    End If
                Else
                    strQuery = strQuery & " '{" & strTransID & "}',"
                    If strCheckIDs <> "" Then
                        strCheckIDs = strCheckIDs & ", '{" & strTransID & "}'"
                    Else
                        strCheckIDs = " '{" & strTransID & "}'"
                    End If
                End If

                ' Holds all check IDs written so far in this save, for use by the check-number
                ' assignment window.
                Session("AssignCheckNo_CheckIDs") = strCheckIDs

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & " {guid {" & lstrTranGuid & "}},"
                Else
                    strQuery = strQuery & " '{" & lstrTranGuid & "}',"
                End If

                If ddPaymentMethod.SelectedValue = 2 Then ' Bug #18426. Payment mode EFT in checkdetails table
                    strQuery += "'EFT',"
                Else
                    If rdPayMethodToBePrint.Checked = True Then
                        strQuery += "'To Print',"
                    Else
                        strQuery += "NULL,"
                    End If
                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strQuery = strQuery & "'" & gf_ConvertDateToISOFormat(CDate(txtPaymentDate.Text)) & "',"
                Else
                    strQuery = strQuery & gf_GetDecimalDate(CDate(txtPaymentDate.Text)) & ","
                End If

                strEmployeeID = "SELECT "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' The payee name is the company, or else first and last names joined by a
                    ' space. If that gives a single space because both names are empty, the
                    ' employee ID is used instead.
                    strEmployeeID += "IIF( IIF(  IsNULL(EmpCompany),IIF( ISNULL( EmpFName),'',EmpFName) + ' ' + IIF( ISNULL( EmpLName),'',EmpLName)  , EmpCompany)=' ',EmployeeID , IIF(  IsNULL(EmpCompany),IIF( ISNULL( EmpFName),'',EmpFName) + ' ' + IIF( ISNULL( EmpLName),'',EmpLName)  , EmpCompany)) "
                Else
                    strEmployeeID += "CASE WHEN ISNull(EmpCompany,ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,''))=' ' THEN EMPloyeeID ELSE ISNull(EmpCompany,ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')) END"
                End If

                strEmployeeID += ",EmpStreet,EmpStreet2,EmpCity,EmpState,EmpZip,EmpCountry "
                strEmployeeID = strEmployeeID & "FROM Employee WHERE EmployeeID='" & lstrApparentAcct.Replace("'", "''") & "';"
                ldt_Emp = New DataTable
                ' Row 0 is read directly, so the Employee table must hold a row for this payee ID.
                ldt_Emp = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strEmployeeID, True)
                ' Columns 0 to 6 map in order to name, street, street 2, city, state, zip and
                ' country. Each is passed through gf_CleanString before being quoted.
                If Not ldt_Emp.Rows(0)(0).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(0).ToString) & "',"
                Else
                    strQuery += "'',"
                End If
                If Not ldt_Emp.Rows(0)(1).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(1).ToString) & "',"
                Else
                    strQuery += "'',"
                End If
                If Not ldt_Emp.Rows(0)(2).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(2).ToString) & "',"
                Else
                    strQuery += "'',"
                End If
                If Not ldt_Emp.Rows(0)(3).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(3).ToString) & "',"
                Else
                    strQuery += "'',"
                End If
                If Not ldt_Emp.Rows(0)(4).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(4).ToString) & "',"
                Else
                    strQuery += "'',"
                End If
                If Not ldt_Emp.Rows(0)(5).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(5).ToString) & "',"
                Else
                    strQuery += "'',"
                End If
                If Not ldt_Emp.Rows(0)(6).ToString Is DBNull.Value Then
                    strQuery = strQuery & "'" & gf_CleanString(ldt_Emp.Rows(0)(6).ToString) & "',"
                Else
                    strQuery += "'',"
                End If

                ' TransactionDate on the check row is the current UTC time, while CheckDate above
                ' is the payment date.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strQuery = strQuery & "'" & gf_ConvertDateToISOFormat(Date.UtcNow) & "',"
                Else
                    strQuery = strQuery & gf_GetDecimalDate(Date.UtcNow) & ","
                End If
                ' The check amount is the vendor total computed for the vendor entry.
                strQuery = strQuery & gf_CleanNumber(ldbl_BilllistTotal) & ","
                ' PrintStatus is 1 only when method 0 is paired with the to-be-printed option.
                ' TaxIncluded and TaxAmountTotal are then both 0.
                If rdPayMethodToBePrint.Checked = True AndAlso ddPaymentMethod.SelectedValue = 0 Then
                    strQuery += "1,"
                Else
                    strQuery += "0,"
                End If
                strQuery += "0,0,"
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strQuery = strQuery & "'" & gf_ConvertDateToISOFormat(Date.UtcNow) & "',"
                Else
                    strQuery = strQuery & gf_GetDecimalDate(Date.UtcNow) & ","
                End If
                strQuery += "'" & Session("gs_UserID") & "')"
                strQuery += ";"
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strQuery)
            End If
        Next

        ''Update the payment account deatils to reimbursable vendor bills 
        If Not lcolReimExpense Is Nothing AndAlso lcolReimExpense.Count > 0 Then
            ' Runs once after all vendors, with the same list passed before the loop. The session
            ' list is then cleared so a later save does not reuse it.
            gp_InsertReimbursableVB(lcolReimExpense, False, False)
        End If
        Session("ExcludedELs") = Nothing

        ' With check-number assignment chosen, the client opens the assignment window and the bill
        ' grid is refilled.
        If rdAssignChkNo.Checked Then
            Session("PaymentAccount") = txtPaymentAcct.Text

            Page.ClientScript.RegisterClientScriptBlock(GetType(PayVendorBills), "AssignCheckNumber", "<script language=Javascript> AssignCheckNumberWin(); </script>")

            hdnModalTrue.Value = True
            fp_FillGridPayBills(False, "", "")
        Else
            ' Nothing means no vendor had a bill with a positive pay amount, so no header was
            ' written. Only the bill grid is refreshed in that case.
            If strPayTransIDs Is Nothing Then
                fp_FillGridPayBills(False, "", "")
                Exit Sub
            Else
                ' After a payment, the discounts are cleared and both the bill grid and the
                ' previous-payments grid are refilled.
                If Not ldt_Discount Is Nothing Then
                    ldt_Discount.Clear()
                End If
                fp_FillGridPayBills(False, "", "")
                fp_FillGridPreviousPayments("")
            End If
        End If

    End Sub

#End Region

End Class
