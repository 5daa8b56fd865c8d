' Posts one vendor bill into the accounts-payable transaction tables. Any earlier posting is
' removed first, then one master row is written to APTransactionTable. Its detail lines come from
' the bill's time entries, expense log rows, vendor bill detail lines and purchase tax, and are
' added to APTransactionDetails through an OleDb data adapter. A balancing row is added when
' debits and credits differ, and CashRatio and IsTopRow are then computed for the new lines. Every
' statement is built twice, once in SQL Server syntax and once in Access-style syntax, chosen by
' _gs_DataProvider. The order matters: the master row must exist before the balancing join, and
' the ratio correction reads IsTopRow, so IsTopRow has to be set first.
#Region "Imports statements"
Imports System.Xml.Serialization
Imports System.IO.Compression
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

#End Region

Namespace BQAccounting2017.BQAccounting
    Partial Public Class BQAccounting
        Implements IDisposable

#Region "Write To APTransaction Tables"

        ''' <summary>
        ''' Rebuilds the AP posting for bill pVBID, tagging every line with pPayeeType.
        ''' dtVendorAccounts may be passed in already loaded; otherwise it is read from
        ''' VendorBillDetails. An empty id returns after that optional lookup without writing
        ''' anything, and an id that is not a GUID makes Guid.Parse throw into the handler below.
        ''' </summary>
        Public Sub InsertVBIntoAPTables(pVBID As String, pPayeeType As PayeeType, Optional dtVendorAccounts As DataTable = Nothing)
            Try
                ' Guid.Parse followed by ToString rewrites any accepted GUID spelling, such as
                ' braces or upper case, into the lower-case hyphenated form that every later SQL
                ' literal embeds.
                If pVBID <> "" Then pVBID = Guid.Parse(pVBID).ToString()
                If dtVendorAccounts Is Nothing Then
                    ' The id is quoted as a string for SQL Server and written as a {guid {...}}
                    ' literal for the other provider. The same two forms recur in every WHERE
                    ' clause below.
                    dtVendorAccounts = gf_GetDataTable("SELECT *  FROM  VendorBillDetails  WHERE VendorBillID =" &
                                                       IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}") & ";", _cnGlobalBQAccounting)
                End If
                If pVBID = "" Then Exit Sub
                ' The existing transaction id is looked up only after this call, so whatever
                ' type-6 rows this call leaves behind decide whether that id is reused or a new
                ' one is made.
                DeleteVBFromAPTables(pVBID) 'delete the bill from the APTables
                'Insert The Bill Master Table
                Dim SQLStr As New Text.StringBuilder()
                ' One transaction id ties the master row, every detail row, and the stamped
                ' ExpenseLog and TimeEntry rows together.
                Dim APTransID As String
                ' DISTINCT collapses the many type-6 detail rows of one transaction to a single
                ' id, and the scalar call returns the first value found.
                APTransID = gf_ExecuteQueryScalar("SELECT Distinct APTransactionID FROM APTransactionDetails WHERE " &
                                                  " TransactionType=" & 6 & " AND " &
                                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"), Nothing, False)
                ' In Visual Basic, Nothing compared with "" is True, so a missing result, a DBNull
                ' or an empty value all lead to a fresh GUID.
                If APTransID Is DBNull.Value OrElse APTransID = "" Then
                    APTransID = System.Guid.NewGuid.ToString
                End If
                ' Normalizes a reused id into the same lower-case text form as a newly made one.
                APTransID = Guid.Parse(APTransID).ToString()

                Dim expenseTaxAccount As String
                ' The account mapped to MAIN_EXPENSETAX_PAYABLE becomes the debit account of the
                ' purchase-tax line.
                expenseTaxAccount = gf_ExecuteQueryScalar("Select AccountID from AccountMapping WHERE MapTypeID='MAIN_EXPENSETAX_PAYABLE'", Nothing, False)
                ' A missing mapping becomes an empty string. Single quotes are doubled because the
                ' value is spliced into SQL literals.
                expenseTaxAccount = If(expenseTaxAccount, "").Replace("'", "''")
                ' Total of the bill's own detail lines, added later to both the master amount and
                ' the AP credit. Example: detail amounts 100.00 and 25.50 give 125.50.
                Dim dbVendorAmount As Decimal = 0
                If Not dtVendorAccounts Is Nothing AndAlso dtVendorAccounts.Rows.Count > 0 Then
                    ' Compute returns DBNull when every Amount is null, so that case is treated as
                    ' zero rather than passed to CDec.
                    If (dtVendorAccounts.Compute("SUM(Amount)", "") Is DBNull.Value) Then
                        dbVendorAmount = 0
                    Else
                        dbVendorAmount = CDec(dtVendorAccounts.Compute("SUM(Amount)", ""))
                    End If
                End If

                'Get The Bill Data
                Dim dtBillData As DataTable = gf_GetDataTable("SELECT APAccountID,BillDate,BillNumber,VendorID,BillDueDate,BillMemo FROM VendorBill WHERE " &
                                                         " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "';", "{guid {" & pVBID & "}};") _
                                                         , _cnGlobalBQAccounting)
                ' A bill with no VendorBill row ends here, after the old posting has already been
                ' removed at the delete call above.
                If dtBillData.Rows.Count = 0 Then Exit Sub
                Dim ApAccount As String
                ' Appending "" turns a DBNull APAccountID into an empty string, so a null or blank
                ' account falls back to cAPAccount.
                If (dtBillData.Rows(0)("APAccountID") & "").ToString().Trim() = "" Then
                    ApAccount = cAPAccount
                Else
                    ApAccount = dtBillData.Rows(0)("APAccountID")
                End If
                ApAccount = ApAccount.Replace("'", "''")
                Dim vendorID As String = dtBillData.Rows(0)("VendorID").ToString().Replace("'", "''")
                ' The memo is escaped inside the in-memory row because that value is concatenated
                ' straight into the master INSERT.
                If Not String.IsNullOrEmpty(Convert.ToString(dtBillData.Rows(0)("BillMemo"))) Then
                    dtBillData.Rows(0)("BillMemo") = dtBillData.Rows(0)("BillMemo").ToString().Replace("'", "''")
                End If

                'Add The Bill Master
                SQLStr.Append("INSERT INTO APTransactionTable ")
                SQLStr.Append(" ([APTransactionID],[TransactionType],[Ref],[PayeeID],[PayeeType],[CheckID],[TransactionDate],[CreatedOn],[TransactionMemo],[LastUpdated],[LastUpdatedBy],[TransactionAmount],[ParentAccountID],[IsVoid])")
                ' Builds the master row as INSERT ... SELECT: literals for id, type 6, bill number
                ' as Ref, vendor, payee type, a NULL CheckID and the bill date. SQL Server takes
                ' dates in quotes, the other provider in # delimiters.
                SQLStr.Append("SELECT " & "'" & APTransID & "'" & "," & 6 & ",'" &
                              dtBillData.Rows(0).Item("BillNumber").ToString.Replace("'", "''") & "','" &
                              vendorID & "'," & pPayeeType & ",NULL," &
                              If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(CDate(dtBillData.Rows(0).Item("BillDate")), False) & "'", "#" & MakeUSDATE(CDate(dtBillData.Rows(0).Item("BillDate")), False) & "#") & ", ")
                ' CreatedOn and LastUpdated both get the current UTC time; the memo and _gs_UserID
                ' follow.
                SQLStr.Append(If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(DateTime.UtcNow, True) & "'", "#" & MakeUSDATE(DateTime.UtcNow, True) & "#") & ",'" &
                               dtBillData.Rows(0).Item("BillMemo") & "'," &
                               If(_gs_DataProvider.ToUpper = "SQL", "'" & MakeUSDATE(DateTime.UtcNow, True) & "'", "#" & MakeUSDATE(DateTime.UtcNow, True) & "#") &
                               ",'" & _gs_UserID & "',")
                ' TransactionAmount is the summed time and expense cost plus the detail total.
                ' Example: time 200.00, gross expenses 110.00 and details 125.50 give 435.50.
                ' ApAccount becomes ParentAccountID and IsVoid is 0.
                If _gs_DataProvider.ToUpper = "SQL" Then
                    SQLStr.Append("ISNULL(SUM(Amt),0) " & If((Not dtVendorAccounts Is Nothing AndAlso dtVendorAccounts.Rows.Count > 0), "+ " & gf_CleanNumber(Convert.ToDouble(dbVendorAmount)).ToString, "") &
                                     ",'" & ApAccount & "',0")
                Else
                    SQLStr.Append("IIF(ISNULL(SUM(Amt)),0,SUM(Amt)) " & If((Not dtVendorAccounts Is Nothing AndAlso dtVendorAccounts.Rows.Count > 0), "+ " & gf_CleanNumber(Convert.ToDouble(dbVendorAmount)).ToString, "") &
                                     ",'" & ApAccount & "',0")
                End If
                ' The derived table TE holds two aggregate rows, time cost and expense cost.
                ' Because the outer SELECT aggregates without GROUP BY, exactly one master row is
                ' inserted even when the bill has neither kind; SUM is then null and the null
                ' check yields 0.
                SQLStr.Append(" FROM (")
                SQLStr.Append(" SELECT ")
                If _gs_DataProvider = "SQL" Then
                    ' SQL Server rounds each hours-times-rate product to 2 decimals before
                    ' summing; the other branch formats each product as "0.00" text and sums that.
                    SQLStr.Append(" SUM(ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4)),2)) AS Amt FROM TimeEntry WHERE " &
                                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                Else
                    SQLStr.Append(" SUM(FORMAT(TECostRate*aHours,""0.00"")) AS Amt FROM TimeEntry WHERE " &
                                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                End If
                SQLStr.Append(" UNION ALL ")
                SQLStr.Append(" SELECT ")
                If _gs_DataProvider = "SQL" Then
                    ' Expense cost here is gross, meaning unit cost times units including tax.
                    SQLStr.Append(" SUM(ROUND(CAST(ElCost*ELUnits AS DECIMAL(32,4)),2) ) FROM ExpenseLog WHERE " &
                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                Else
                    SQLStr.Append(" SUM(FORMAT(ElCost*ELUnits,""0.00"") ) FROM ExpenseLog WHERE " &
                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                End If
                SQLStr.Append(") TE")
                ' The master row must be committed before the balancing query further down, which
                ' joins to it.
                gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)


                'Insert The Bill Lines
                SQLStr.Clear()

                'line for expense account
                SQLStr.Append("SELECT " & "'00000000-0000-0000-0000-000000000000','" & APTransID & "','" & dtBillData.Rows(0)("BillDate") & "'," &
                              TransactionType.Bill & ",'" & dtBillData.Rows(0).Item("BillNumber").ToString.Replace("'", "''") &
                              "'," & pPayeeType & ",'" & vendorID & "',0")
                ' Columns 8 to 18: the debit account is the expense account, the credit account is
                ' null, the memo is empty, then due date, debit amount, null credit, update time,
                ' user, bill id, a null item record and the payee type as AccountLineIDType.
                SQLStr.Append(",ExpAccount,Null,'','" & dtBillData.Rows(0)("BillDueDate") & "',SUM(AMT),NULL," &
                              "'" & DateTime.UtcNow & "','" & _gs_UserID & "','" & pVBID & "',NULL," & pPayeeType & ",")
                ' Columns 19 to 24: vendor as AccountLineID, CreatedOn, the expense account as
                ' ThisAccountID, null ReconID, the class, and HasTE -1.
                SQLStr.Append("'" & vendorID & "','" & DateTime.UtcNow & "',ExpAccount,NULL,Class,-1")
                SQLStr.Append("  FROM (") ' for item expense 
                SQLStr.Append("SELECT ")
                ' Time entries are grouped by expense account and class; a null ExpenseAccountID
                ' is reported as cDefaultExpenseAccount.
                If _gs_DataProvider = "SQL" Then
                    SQLStr.Append("SUM(ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4)),2)) AS AMT,")
                Else
                    SQLStr.Append("SUM(FORMAT(TECostRate*aHours,""0.00"")) AS AMT,")
                End If
                If (_gs_DataProvider.ToUpper() = "SQL") Then
                    SQLStr.Append(" ISNULL(ExpenseAccountID,'" & cDefaultExpenseAccount & "') AS ExpAccount")
                Else
                    SQLStr.Append(" IIF(ISNULL(ExpenseAccountID) ,'" & cDefaultExpenseAccount & "',ExpenseAccountID) AS ExpAccount")
                End If
                SQLStr.Append(" ,ClassID AS Class")
                SQLStr.Append(" FROM TimeEntry WHERE VendorBillID =" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}") & " Group BY ExpenseAccountID ,ClassID")
                SQLStr.Append(" UNION ALL ")
                SQLStr.Append("SELECT ")
                If _gs_DataProvider.ToUpper() = "SQL" Then
                    ' Expense log amounts are posted net of purchase tax as
                    ' cost*units/(1+rate/100). Example: 10.00 x 11 at 10% gives 110/1.1 = 100.00.
                    ' A null rate counts as 0.
                    SQLStr.Append(" SUM(ROUND(CAST((((ELCost*ELUnits)/(1 + ISNULL(PurchaseTaxRate,0)/100))) AS DECIMAL(32,4)) ,2)),ISNULL(ExpenseAccountID,'" & cDefaultExpenseAccount & "') AS ExpAccount")
                Else
                    SQLStr.Append(" SUM(FORMAT((((ELCost*ELUnits)/(1 + IIF(ISNULL(PurchaseTaxRate),0,PurchaseTaxRate)/100))) ,""0.00"")), IIF(ISNULL(ExpenseAccountID) , '" & cDefaultExpenseAccount & "',ExpenseAccountID) AS ExpAccount")
                End If

                SQLStr.Append(" ,ClassID AS Class")
                SQLStr.Append(" FROM ExpenseLog WHERE VendorBillID =" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}") & " Group BY ExpenseAccountID,ClassID")
                ' The outer GROUP BY merges time and expense rows that fall on the same account
                ' and class into one debit. Example: 200.00 of time plus 100.00 of net expense
                ' gives 300.00.
                SQLStr.Append(") TE  Group BY ExpAccount,Class") ' for expense log

                'line for expense tax account 
                SQLStr.Append(" UNION ALL ")
                ' The purchase-tax line uses the same column layout with type PurchaseTax,
                ' debiting the mapped tax account.
                SQLStr.Append("SELECT " & "'00000000-0000-0000-0000-000000000000','" & APTransID & "','" & dtBillData.Rows(0)("BillDate") & "'," &
                              TransactionType.PurchaseTax & ",'" & dtBillData.Rows(0).Item("BillNumber").ToString.Replace("'", "''") &
                              "'," & pPayeeType & ",'" & vendorID & "',0")

                SQLStr.Append(",'" & expenseTaxAccount & "',Null,'','" & dtBillData.Rows(0)("BillDueDate") & "'")
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' The tax is gross minus net, rounded. In the example that is 110.00 - 100.00
                    ' = 10.00.
                    SQLStr.Append(" ,SUM(ROUND(CAST((ELCost*ELUnits)-(((ELCost*ELUnits)/(1 + ISNULL(PurchaseTaxRate,0)/100))) AS DECIMAL(32,4)) ,2))")
                Else
                    SQLStr.Append(" ,SUM(FORMAT((ELCost*ELUnits)-(((ELCost*ELUnits)/(1 + IIF(ISNULL(PurchaseTaxRate),0,PurchaseTaxRate)/100))) ,""0.00""))")
                End If
                SQLStr.Append(" ,NULL,'" & DateTime.UtcNow & "','" & _gs_UserID & "','" & pVBID & "',NULL," & pPayeeType & ",")
                SQLStr.Append("'" & vendorID & "'")
                ' Only expense rows with a positive rate count. Because this branch aggregates
                ' without GROUP BY it always returns one row; with no taxed rows both amounts are
                ' null, and the final DELETE removes that row.
                SQLStr.Append(",'" & DateTime.UtcNow & "','" & expenseTaxAccount & "',NULL,NULL,0 FROM ExpenseLog WHERE " &
                              " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}") & "" &
                              "  AND PurchaseTaxRate>0")

                'line for the vendor liability
                SQLStr.Append(" UNION ALL ")
                ' Each distinct AccountID and ClassID pair of the bill's detail lines becomes one
                ' debit line of type Bill carrying the summed Amount.
                SQLStr.Append("SELECT " & "'00000000-0000-0000-0000-000000000000','" & APTransID & "','" & dtBillData.Rows(0)("BillDate") & "'," &
                              TransactionType.Bill & ",'" & dtBillData.Rows(0).Item("BillNumber").ToString.Replace("'", "''") &
                              "'," & pPayeeType & ",'" & vendorID & "',0")
                SQLStr.Append(",AccountID,NULL,'','" & dtBillData.Rows(0)("BillDueDate") & "'")
                SQLStr.Append(",SUM(Amount) ,NULL,'" & DateTime.UtcNow & "','" & _gs_UserID & "','" & pVBID & "',NULL," & pPayeeType & ",")
                SQLStr.Append("'" & vendorID & "'")
                SQLStr.Append(",'" & DateTime.UtcNow & "',AccountID,NULL,ClassID,0 FROM VendorBillDetails WHERE " &
                              " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}") & "" &
                              "  GROUP BY AccountID,ClassID")
                SQLStr.Append(" UNION ALL ")
                ' The AP liability line has type JRNL_PARENT_ENTRY, a null debit and ApAccount as
                ' the credit account.
                SQLStr.Append("SELECT " & "'00000000-0000-0000-0000-000000000000','" & APTransID & "','" & dtBillData.Rows(0)("BillDate") & "'," &
                              TransactionType.JRNL_PARENT_ENTRY & ",'" & dtBillData.Rows(0).Item("BillNumber").ToString.Replace("'", "''") &
                              "'," & pPayeeType & ",'" & vendorID & "',0")
                SQLStr.Append(",NULL,'" & ApAccount & "','','" & dtBillData.Rows(0)("BillDueDate") & "',NULL, ")
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' Its credit is the gross time and expense total plus the detail total, which
                    ' is the same figure as the master TransactionAmount. In the example the
                    ' debits are 300.00 + 10.00 + 125.50 and the credit is 435.50.
                    SQLStr.Append(" ISNULL(SUM(AMT),0) + " & gf_CleanNumber(Convert.ToDouble(dbVendorAmount)).ToString())
                Else
                    SQLStr.Append(" IIF(ISNULL(SUM(AMT)),0,SUM(AMT)) + " & gf_CleanNumber(Convert.ToDouble(dbVendorAmount)).ToString())
                End If
                SQLStr.Append(",'" & DateTime.UtcNow & "','" & _gs_UserID & "','" & pVBID & "',NULL," & pPayeeType & ",")
                SQLStr.Append("'" & vendorID & "'")
                SQLStr.Append(",'" & DateTime.UtcNow & "','" & ApAccount & "',NULL,NULL,0 ")

                SQLStr.Append("   FROM (")
                If _gs_DataProvider = "SQL" Then
                    SQLStr.Append("SELECT SUM(ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4)),2)) AS Amt FROM TimeEntry WHERE " &
                    " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                    SQLStr.Append(" UNION ALL ")
                    SQLStr.Append("SELECT SUM(ROUND(CAST(ELUnits*ELCost AS DECIMAL(32,4)),2)) AS Amt FROM ExpenseLog WHERE " &
                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                    SQLStr.Append(") TE")
                Else
                    SQLStr.Append("SELECT SUM(FORMAT(TECostRate*aHours,""0.00"")) AS Amt FROM TimeEntry WHERE " &
                             " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                    SQLStr.Append(" UNION ALL ")
                    SQLStr.Append("SELECT SUM(FORMAT(ELUnits*ELCost,""0.00"")) AS Amt FROM ExpenseLog WHERE " &
                                  " VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                    SQLStr.Append(") TE")
                End If


                ' WHERE 1=2 returns the APTransactionDetails schema with no rows, giving the
                ' adapter a typed empty table to add rows to.
                Dim sqlYearPart As String = "SELECT *  FROM APTransactionDetails WHERE 1=2;"
                Dim da As New System.Data.OleDb.OleDbDataAdapter(sqlYearPart, _cnGlobalBQAccounting)
                ' The command builder derives the INSERT command that da.Update uses for the added
                ' rows.
                Dim cb As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(da)
                cb.ConflictOption = ConflictOption.OverwriteChanges
                Dim dt As New DataTable
                da.Fill(dt)
                ' AcceptChanges leaves the table with no pending changes, so only the rows added
                ' in the loop are sent.
                dt.AcceptChanges()

                ' Runs only when the bill has detail lines. It receives the bill id but not
                ' APTransID.
                If Not dtVendorAccounts Is Nothing AndAlso dtVendorAccounts.Rows.Count > 0 Then
                    InsertVendorAccountsIntoAPTD(dtVendorAccounts, pVBID)
                End If

                ' Runs the whole UNION query; each returned row becomes one detail row.
                Dim dtTemp As DataTable = gf_GetDataTable(SQLStr.ToString, _cnGlobalBQAccounting)
                Dim drTemp As DataRow = Nothing
                Dim drNew As DataRow = Nothing

                For Each drTemp In dtTemp.Rows
                    drNew = dt.NewRow
                    ' Rows whose id is null or equal to Guid.Empty get a new GUID; any other id is
                    ' kept.
                    If drTemp(0) Is DBNull.Value OrElse (Guid.Parse(drTemp(0)) = Guid.Empty) Then drNew("APTransDetailID") = Guid.NewGuid() Else drNew("APTransDetailID") = drTemp(0)
                    drNew("APTransactionID") = drTemp(1)
                    drNew("TransactionDate") = drTemp(2)
                    drNew("TransactionType") = drTemp(3)
                    drNew("Ref") = drTemp(4)
                    drNew("PayeeType") = drTemp(5)
                    drNew("PayeeID") = drTemp(6)
                    drNew("isCleared") = drTemp(7)
                    drNew("DebitAccountID") = drTemp(8)
                    drNew("CreditAccountID") = drTemp(9)
                    drNew("TransactionMemo") = drTemp(10)
                    drNew("DueDate") = drTemp(11)
                    drNew("DebitAmount") = drTemp(12)
                    drNew("CreditAmount") = drTemp(13)
                    drNew("LastUpdated") = drTemp(14)
                    drNew("LastUpdatedBy") = drTemp(15)
                    drNew("VendorBillID") = drTemp(16)
                    ' Column 17 of the query is ignored and ItemRecordID is always left null.
                    drNew("ItemRecordID") = DBNull.Value
                    drNew("AccountLineIDType") = drTemp(18)
                    drNew("AccountLineID") = drTemp(19)
                    drNew("CreatedOn") = drTemp(20)
                    drNew("ThisAccountID") = drTemp(21)
                    drNew("ReconID") = drTemp(22)
                    drNew("ClassID") = drTemp(23)
                    drNew("HasTE") = drTemp(24)
                    dt.Rows.Add(drNew)
                Next drTemp
                ' Sends the added rows as INSERTs over _cnGlobalBQAccounting.
                da.Update(dt)
                SQLStr.Clear()
                ' Adds at most one adjustment row (IsAdjustment -1) that absorbs rounding
                ' differences. The HAVING clause inserts nothing when the summed debits already
                ' equal the summed credits, and the GUID is made once on the client because the
                ' query groups on a single transaction.
                SQLStr.Append(" INSERT INTO [APTransactionDetails]")
                SQLStr.Append(" ([APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[Ref],[PayeeType],[PayeeID],[isCleared],[DebitAccountID],[CreditAccountID],[TransactionMemo],[DueDate],[DebitAmount],[CreditAmount],[LastUpdated],[LastUpdatedBy],[VendorBillID],[ItemRecordID],[AccountLineIDType],[AccountLineID],[CreatedOn],[ThisAccountID],[ReconID],[HasTE],[ClassID],[IsAdjustment])")
                SQLStr.Append(" SELECT '" & System.Guid.NewGuid().ToString & "' AS APTransDetailID, APT.APTransactionID AS ApTransactionID, MAX(APTD.[TransactionDate]) AS [TransactionDate],")
                SQLStr.Append(" MAX(APT.[TransactionType]) AS [TransactionType], MAX(APTD.[Ref]) AS [Ref],MAX(APTD.[PayeeType]) AS [PayeeType], MAX(APTD.[PayeeID]) AS [PayeeID], MAX(APTD.[isCleared]) AS [isCleared], ")
                If _gs_DataProvider.ToUpper = "SQL" Then
                    ' A side whose total differs from the master amount T gets
                    ' cDefaultExpenseAccount and the amount T - (D + C - T), where D and C are the
                    ' debit and credit totals. Example: T 435.50, D 435.49, C 435.50 give a 0.01
                    ' debit, and the credit stays null because C matches T.
                    SQLStr.Append(" CASE WHEN MAX(ISNULL(APT.TransactionAmount,0)) <> SUM(ISNULL(APTD.DebitAmount,0)) ")
                    SQLStr.Append(" THEN 	'" & cDefaultExpenseAccount & "'")
                    SQLStr.Append(" ELSE 	NULL")
                    SQLStr.Append(" END	AS DebitAccountID,")
                    SQLStr.Append(" CASE WHEN 	MAX(ISNULL(APT.TransactionAmount,0)) <> SUM(ISNULL(APTD.CreditAmount,0)) ")
                    SQLStr.Append(" THEN 	'" & cDefaultExpenseAccount & "'")
                    SQLStr.Append(" ELSE	NULL")
                    SQLStr.Append(" END	AS CreditAccountID,")
                    ' Memo, bill, recon and class values are converted to text so that MAX can
                    ' aggregate them inside the grouped query.
                    SQLStr.Append(" MAX(CONVERT(VARCHAR(4000), APTD.[TransactionMemo])), MAX(APTD.[DueDate]),")
                    SQLStr.Append(" CASE WHEN 	MAX(ISNULL(APT.TransactionAmount,0)) <> SUM(ISNULL(APTD.DebitAmount,0)) ")
                    SQLStr.Append(" THEN 	MAX(ISNULL(APT.TransactionAmount,0)) - (SUM(ISNULL(APTD.DebitAmount,0))+ SUM(ISNULL(APTD.CreditAmount,0))-MAX(ISNULL(APT.TransactionAmount,0)))")
                    SQLStr.Append(" ELSE 	NULL")
                    SQLStr.Append(" END	AS DebitAmount,")
                    SQLStr.Append(" CASE WHEN 	MAX(ISNULL(APT.TransactionAmount,0)) <> SUM(ISNULL(APTD.CreditAmount,0)) ")
                    SQLStr.Append(" THEN 	MAX(ISNULL(APT.TransactionAmount,0)) - (SUM(ISNULL(APTD.DebitAmount,0))+ SUM(ISNULL(APTD.CreditAmount,0))-MAX(ISNULL(APT.TransactionAmount,0)))")
                    SQLStr.Append(" ELSE	NULL")
                    SQLStr.Append(" END	AS CreditAmount,")
                    SQLStr.Append(" MAX(APTD.[LastUpdated]) AS [LastUpdated], MAX(APTD.[LastUpdatedBy]) AS [LastUpdatedBy], MAX(CONVERT(VARCHAR(40), APTD.[VendorBillID])) AS [VendorBillID], ")
                    SQLStr.Append(" NULL, MAX(APTD.[AccountLineIDType]) AS [AccountLineIDType], MAX(APTD.[AccountLineID]) AS [AccountLineID],")
                    SQLStr.Append(" MAX(APTD.[CreatedOn]) AS [CreatedOn], '" & cDefaultExpenseAccount & "' AS [AccountID], MAX(CONVERT(VARCHAR(40), APTD.[ReconID])),")
                    SQLStr.Append(" MAX(APTD.[HasTE]),MAX(CONVERT(VARCHAR(40), [ClassID])), -1")
                Else
                    ' Access-style version of the same rules, with IIF and ISNULL standing in for
                    ' CASE and ISNULL with two arguments.
                    SQLStr.Append(" IIF( MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)) <> SUM(IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount)) ")
                    SQLStr.Append(" , 	'" & cDefaultExpenseAccount & "'")
                    SQLStr.Append(" , 	NULL")
                    SQLStr.Append(" )	AS DebitAccountID,")
                    SQLStr.Append(" IIF( 	MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)) <> SUM(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount)) ")
                    SQLStr.Append(" , '" & cDefaultExpenseAccount & "'")
                    SQLStr.Append(" ,	NULL")
                    SQLStr.Append(" )	AS CreditAccountID,")
                    SQLStr.Append(" MAX(IIF(ISNULL( APTD.[TransactionMemo]),NULL,CSTR( APTD.[TransactionMemo]))), MAX(APTD.[DueDate]),")
                    SQLStr.Append(" IIF( 	MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)) <> SUM(IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount)) ")
                    SQLStr.Append(" , 	MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)) - (SUM(IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount))+ SUM(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount))-MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)))")
                    SQLStr.Append(" , 	NULL")
                    SQLStr.Append(" )	AS DebitAmount,")
                    SQLStr.Append(" IIF( 	MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)) <> SUM(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount)) ")
                    SQLStr.Append(" , 	MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount)) - (SUM(IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount))+ SUM(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount))-MAX(IIF(ISNULL(APT.TransactionAmount),0,APT.TransactionAmount))), ")
                    SQLStr.Append(" 	NULL)")
                    SQLStr.Append(" AS CreditAmount,")
                    SQLStr.Append(" MAX(APTD.[LastUpdated]) AS [LastUpdated], MAX(APTD.[LastUpdatedBy]) AS [LastUpdatedBy], MAX(IIF(ISNULL( APTD.[VendorBillID]),NULL,CSTR( APTD.[VendorBillID]))) AS [VendorBillID], ")
                    SQLStr.Append(" NULL, MAX(APTD.[AccountLineIDType]) AS [AccountLineIDType], MAX(APTD.[AccountLineID]) AS [AccountLineID],")
                    SQLStr.Append(" MAX(APTD.[CreatedOn]) AS [CreatedOn],'" & cDefaultExpenseAccount & "'AS [AccountID], MAX(IIF(ISNULL( APTD.[ReconID]),NULL,CSTR( APTD.[ReconID]))),")
                    SQLStr.Append(" MAX(APTD.[HasTE]),MAX(IIF(ISNULL([ClassID]),NULL,CSTR([ClassID]))), -1")
                End If
                SQLStr.Append(" FROM APTransactionTable APT")
                SQLStr.Append(" INNER JOIN APTransactionDetails APTD ON APT.APTransactionID=APTD.ApTransactionID")
                If _gs_DataProvider.ToUpper() = "SQL" Then
                    SQLStr.Append(" WHERE APT.APTransactionID='" & APTransID & "'")
                    SQLStr.Append(" Group By APT.APTransactionID")
                    SQLStr.Append(" HAVING SUM(ISNULL(APTD.DebitAmount,0)) <> SUM(ISNULL(APTD.CreditAmount,0));")
                Else
                    SQLStr.Append(" WHERE APT.APTransactionID={guid {" & APTransID & "}}")
                    SQLStr.Append(" Group By APT.APTransactionID")
                    SQLStr.Append("  Having SUM(IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount)) <> SUM(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount));")

                End If
                gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)
                'add the TransID to the ExpenseLog table
                SQLStr.Clear()
                ' Stamps the transaction id on every expense log row and time entry of the bill so
                ' they can be traced to this posting.
                SQLStr.Append("UPDATE Expenselog Set APTransactionID='" & APTransID & "'  " &
                              " WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                'add the TransID to the TimeEntry table
                SQLStr.Clear()
                SQLStr.Append("UPDATE TimeEntry Set APTransactionID='" & APTransID & "'  " &
                              " WHERE VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & pVBID & "'", "{guid {" & pVBID & "}}"))
                gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                ' CashRatio gives each type-6 or type-35 line its share of the amount of the
                ' transaction's type-20 row, which is credit minus debit. A zero base is replaced
                ' by 1 to avoid dividing by zero. Example: a 300.00 debit over 435.50 gives about
                ' 0.688863.
                If _gs_DataProvider.ToUpper() = "SQL" Then
                    SQLStr.Clear()
                    SQLStr.Append(" UPDATE APTransactionDetails SET CashRatio = Ratio ")
                    SQLStr.Append(" FROM APTransactionDetails")
                    SQLStr.Append(" INNER Join")
                    SQLStr.Append(" (")
                    SQLStr.Append(" SELECT APTD.APTransDetailID,")
                    SQLStr.Append(" APTDVB.VBAmount,")
                    SQLStr.Append(" CONVERT(DECIMAL(18,6),APTD.DebitAmount)/(CASE WHEN APTDVB.VBAmount=0 THEN 1 ELSE APTDVB.VBAmount END) as Ratio,")
                    SQLStr.Append(" APTD.APTransactionID")
                    SQLStr.Append(" FROM APTransactionDetails APTD")
                    SQLStr.Append(" INNER Join")
                    SQLStr.Append(" (SELECT APTransactionID, ")
                    SQLStr.Append(" ISNULL(CreditAmount,0) - ISNULL(DebitAmount,0) as VBAmount ")
                    SQLStr.Append(" FROM APTransactiondetails")
                    SQLStr.Append(" WHERE TransactionType = " & 20 & ") APTDVB")
                    SQLStr.Append(" ON APTD.APTransactionID = APTDVB.APTransactionID")
                    SQLStr.Append(" WHERE (APTD.TransactionType = " & 6 & " OR APTD.TransactionType = " & 35 & ")")
                    SQLStr.Append("  AND APTD.APTransactionID='" & APTransID & "'")

                    SQLStr.Append(" ) G")
                    SQLStr.Append(" ON APTransactionDetails.APTransDetailID = G.APTransDetailID;")

                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    'Update the rows that will be displayed the top row in the grid

                    SQLStr.Clear()
                    ' Within each transaction, the type-6 line with the smallest APTransDetailID
                    ' compared as text gets IsTopRow -1.
                    SQLStr.Append(" UPDATE APTransactionDetails SET IsTopRow = TopRow ")
                    SQLStr.Append("  FROM APTransactionDetails ")
                    SQLStr.Append("  INNER JOIN ")
                    SQLStr.Append("  ( ")
                    SQLStr.Append("  SELECT APTD.APTransDetailID, ")
                    SQLStr.Append("  -1 AS TopRow, ")
                    SQLStr.Append("  APTD.APTransactionID ")
                    SQLStr.Append("  FROM APTransactionDetails APTD ")
                    SQLStr.Append("  INNER JOIN ")
                    SQLStr.Append("  ( ")
                    SQLStr.Append("  SELECT MIN(CONVERT(NVARCHAR(40),APTransDetailID)) as minAPTransDetailID ")
                    SQLStr.Append("  FROM APTransactionDetails  ")
                    SQLStr.Append("  WHERE APTransactionDetails.TransactionType =  " & 6)
                    SQLStr.Append("  GROUP BY APTransactionDetails.APTransactionID ")
                    SQLStr.Append("  ) FR ")
                    SQLStr.Append("  ON APTD.APTransDetailID = FR.minAPTransDetailID ")

                    SQLStr.Append("  WHERE APTD.TransactionType = " & 6 & "  AND APTD.APTransactionID='" & APTransID & "'")
                    SQLStr.Append("  ) G ")
                    SQLStr.Append("  ON APTransactionDetails.APTransDetailID = G.APTransDetailID;")

                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    ' The remaining type-6 lines of this transaction that were left null become 0,
                    ' so the ratio correction below finds exactly one top row.
                    SQLStr.Append("UPDATE APTransactionDetails SET isTopRow = 0 WHERE IsTopRow IS NULL and TransactionType = " & 6 & "  AND " &
                                  "APTransactionID='" & APTransID & "';")

                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    ' Adds 1 minus the sum of the transaction's type-6 and type-35 ratios to the
                    ' top row, so the ratios total exactly 1. Example: ratios summing to 0.999999
                    ' raise the top row by 0.000001. This needs IsTopRow to be set already, and
                    ' lines with a difference of 0 are left unchanged.
                    SQLStr.Append("UPDATE APTransactionDetails SET CashRatio = CalcRatio ")
                    SQLStr.Append("  FROM APTransactionDetails  ")
                    SQLStr.Append("  INNER JOIN ")
                    SQLStr.Append("  ( ")
                    SQLStr.Append("  SELECT APTransDetailID, isTopRow, ")
                    SQLStr.Append("  CashRatio + ISNULL(CashRatioDiff,0) as CalcRatio ")
                    SQLStr.Append("  FROM APTransactionDetails APTD ")
                    SQLStr.Append("  INNER JOIN ")
                    SQLStr.Append("  (SELECT APTransactionID, 1-SUM(CashRatio) as CashRatioDiff ")
                    SQLStr.Append("  FROM APTransactionDetails ")
                    SQLStr.Append("  WHERE TransactionType =  " & 6 & " OR TransactionType = " & 35 & "")
                    SQLStr.Append("  GROUP BY APTransactionID) R ")
                    SQLStr.Append("  ON APTD.APTransactionID = R.APTransactionID ")
                    SQLStr.Append("  WHERE isTopRow = -1 and CashRatioDiff<>0     AND APTD.APTransactionID='" & APTransID & "'")
                    SQLStr.Append("  ) G ")
                    SQLStr.Append("  On APTransactionDetails.APTransDetailID = G.APTransDetailID;")

                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)


                Else
                    ' Access-style path: each derived result is first copied into the scratch
                    ' table APTransactionDetailsTemp1, the update then joins to that table, and
                    ' the table is dropped. Jet will not update through a join to an aggregating
                    ' query. The table must not exist when each SELECT INTO runs.
                    SQLStr.Clear()
                    ' SELECT ... INTO with WHERE 1=2 only creates the empty scratch table with the
                    ' right column types. The row filter that matters is the one in the INSERT
                    ' that follows.
                    SQLStr.Append("  	SELECT APTransDetailID, Ratio INTO APTransactionDetailsTemp1 FROM ( ")
                    SQLStr.Append("  	SELECT APTD.APTransDetailID, ")
                    SQLStr.Append("  	APTDVB.VBAmount, ")
                    SQLStr.Append("  	CDBL(APTD.DebitAmount)/IIF(APTDVB.VBAmount=0, 1, APTDVB.VBAmount) as Ratio, ")
                    SQLStr.Append("  	APTD.APTransactionID ")
                    SQLStr.Append("  	FROM APTransactionDetails APTD ")
                    SQLStr.Append("  	INNER JOIN ")
                    SQLStr.Append("  	(SELECT APTransactionID,  ")
                    SQLStr.Append("  	IIF(ISNULL(creditamount),0,creditamount) - IIF(ISNULL(debitamount),0,debitamount) as VBAmount  ")
                    SQLStr.Append("  	FROM aptransactiondetails  ")
                    SQLStr.Append("  	WHERE TransactionType = 20) APTDVB ")
                    SQLStr.Append("  	ON APTD.APTransactionID = APTDVB.APTransactionID ")
                    SQLStr.Append("  	WHERE APTD.TransactionType = 6  ")
                    SQLStr.Append("  ) G WHERE 1=2")

                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    SQLStr.Append(" INSERT INTO [APTransactionDetailsTemp1] ")
                    SQLStr.Append("  ([APTransDetailID], [Ratio]) ")
                    SQLStr.Append("   ")
                    SQLStr.Append("  SELECT APTransDetailID, Ratio  FROM ( ")
                    SQLStr.Append("  	SELECT APTD.APTransDetailID, ")
                    SQLStr.Append("  	APTDVB.VBAmount, ")
                    ' A null debit counts as 0 and CDBL forces floating-point division; the filter
                    ' limits rows to this transaction.
                    SQLStr.Append("  	CDBL(IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount))/(IIF(APTDVB.VBAmount=0, 1, APTDVB.VBAmount)) as Ratio, ")
                    SQLStr.Append("  	APTD.APTransactionID ")
                    SQLStr.Append("  	FROM APTransactionDetails APTD ")
                    SQLStr.Append("  	INNER JOIN ")
                    SQLStr.Append("  	(SELECT APTransactionID,  ")
                    SQLStr.Append("  	IIF(ISNULL(creditamount),0,creditamount) - IIF(ISNULL(debitamount),0,debitamount) as VBAmount  ")
                    SQLStr.Append("  	FROM aptransactiondetails  ")
                    SQLStr.Append("  	WHERE TransactionType = 20) APTDVB ")
                    SQLStr.Append("  	ON APTD.APTransactionID = APTDVB.APTransactionID  ")
                    SQLStr.Append("  	WHERE (APTD.TransactionType = 6 OR APTD.TransactionType = " & 35 & ")  AND  APTD.APTransactionID={guid {" & APTransID & "}} ")
                    SQLStr.Append("  ) G ")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    ' Copies the computed ratios onto the matching detail rows of this transaction
                    ' only.
                    SQLStr.Append(" UPDATE APTransactionDetails ")
                    SQLStr.Append("  INNER JOIN APTransactionDetailsTemp1 G ")
                    SQLStr.Append("  ON APTransactionDetails.APTransDetailID = G.APTransDetailID ")
                    SQLStr.Append("  SET APTransactionDetails.CashRatio = G.Ratio WHERE APTransactionDetails.APTransactionID={guid {" & APTransID & "}} ;")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    ' Dropped here so that the next SELECT INTO can recreate the table with a
                    ' different column set.
                    SQLStr.Append(" DROP TABLE APTransactionDetailsTemp1")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    SQLStr.Append("  SELECT APTransDetailID, TopRow INTO APTransactionDetailsTemp1 FROM ( ")
                    SQLStr.Append("  	SELECT APTD.APTransDetailID, ")
                    SQLStr.Append("  	-1 AS TopRow, ")
                    SQLStr.Append("  	APTD.APTransactionID ")
                    SQLStr.Append("  	FROM APTransactionDetails APTD ")
                    SQLStr.Append("  	INNER JOIN ")
                    SQLStr.Append("  	( ")
                    ' CSTR turns the id into text so MIN can pick the first line, mirroring the
                    ' NVARCHAR comparison of the SQL Server branch.
                    SQLStr.Append("  	SELECT MIN(CSTR(APTransDetailID)) as minAPTransDetailID ")
                    SQLStr.Append("  	FROM APTransactionDetails  ")
                    SQLStr.Append("  	WHERE APTransactionDetails.TransactionType = 6  ")
                    SQLStr.Append("  	GROUP BY APTransactionDetails.APTransactionID ")
                    SQLStr.Append("  	) FR ")
                    SQLStr.Append("  	ON APTD.APTransDetailID = FR.minAPTransDetailID ")
                    SQLStr.Append("  	WHERE APTD.TransactionType = 6 ")
                    SQLStr.Append("  ) G WHERE 1=2 ")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)
                    SQLStr.Clear()
                    SQLStr.Append("  INSERT INTO [APTransactionDetailsTemp1] ")
                    SQLStr.Append("  ([APTransDetailID], [TopRow]) ")
                    SQLStr.Append("   ")
                    SQLStr.Append("  SELECT APTransDetailID, TopRow  FROM ( ")
                    SQLStr.Append("  	SELECT APTD.APTransDetailID, ")
                    SQLStr.Append("  	-1 AS TopRow, ")
                    SQLStr.Append("  	APTD.APTransactionID ")
                    SQLStr.Append("  	FROM APTransactionDetails APTD ")
                    SQLStr.Append("  	INNER JOIN ")
                    SQLStr.Append("  	( ")
                    SQLStr.Append("  	SELECT MIN(CSTR(APTransDetailID)) as minAPTransDetailID ")
                    SQLStr.Append("  	FROM APTransactionDetails  ")
                    SQLStr.Append("  	WHERE APTransactionDetails.TransactionType = 6  ")
                    SQLStr.Append("  	GROUP BY APTransactionDetails.APTransactionID ")
                    SQLStr.Append("  	) FR ")
                    SQLStr.Append("  	ON APTD.APTransDetailID = FR.minAPTransDetailID ")
                    SQLStr.Append("  	WHERE APTD.TransactionType = 6  AND  APTD.APTransactionID={guid {" & APTransID & "}} ")
                    SQLStr.Append("  ) G ")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    SQLStr.Append("  UPDATE APTransactionDetails ")
                    SQLStr.Append("  INNER JOIN APTransactionDetailsTemp1 G ")
                    SQLStr.Append("  ON APTransactionDetails.APTransDetailID = G.APTransDetailID ")
                    SQLStr.Append("  SET APTransactionDetails.IsTopRow = G.TopRow  WHERE APTransactionDetails.APTransactionID={guid {" & APTransID & "}} ;")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    SQLStr.Append("  DROP TABLE APTransactionDetailsTemp1")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    ' Marks the other type-6 lines of this transaction as 0, so exactly one top
                    ' row remains for the correction step.
                    SQLStr.Append("UPDATE APTransactionDetails SET isTopRow = 0 WHERE IsTopRow IS NULL and TransactionType = 6  AND APTransactionDetails.APTransactionID={guid {" & APTransID & "}} ;")


                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)


                    SQLStr.Clear()
                    SQLStr.Append("  SELECT APTransDetailID, CalcRatio INTO APTransactionDetailsTemp1 FROM ( ")
                    SQLStr.Append("  	SELECT APTransDetailID, isTopRow, ")
                    SQLStr.Append("  	CashRatio + IIF(ISNULL(CashRatioDiff),0,CashRatioDiff) as CalcRatio ")
                    SQLStr.Append("  	FROM APTransactionDetails APTD ")
                    SQLStr.Append("  	INNER JOIN ")
                    ' Creates the scratch table shape only. The populating INSERT below takes the
                    ' difference over both type 6 and type 35 lines.
                    SQLStr.Append("  	(SELECT APTransactionID, 1-SUM(CashRatio) as CashRatioDiff ")
                    SQLStr.Append("  	FROM APTransactionDetails ")
                    SQLStr.Append("  	WHERE TransactionType = 6  ")
                    SQLStr.Append("  	GROUP BY APTransactionID) R ")
                    SQLStr.Append("  	ON APTD.APTransactionID = R.APTransactionID ")
                    SQLStr.Append("  	WHERE isTopRow = -1 and CashRatioDiff<>0  ")
                    SQLStr.Append("  ) G WHERE 1=2")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    SQLStr.Append(" INSERT INTO [APTransactionDetailsTemp1] ")
                    SQLStr.Append("  ([APTransDetailID], [CalcRatio]) ")
                    SQLStr.Append("  SELECT APTransDetailID, CalcRatio  FROM ( ")
                    SQLStr.Append("  	SELECT APTransDetailID, isTopRow, ")
                    SQLStr.Append("  	CashRatio + IIF(ISNULL(CashRatioDiff),0,CashRatioDiff) as CalcRatio ")
                    SQLStr.Append("  	FROM APTransactionDetails APTD ")
                    SQLStr.Append("  	INNER JOIN ")
                    SQLStr.Append("  	(SELECT APTransactionID, 1-SUM(CashRatio) as CashRatioDiff ")
                    SQLStr.Append("  	FROM APTransactionDetails ")
                    SQLStr.Append("  	WHERE TransactionType = 6 OR TransactionType = " & 35)
                    SQLStr.Append("  	GROUP BY APTransactionID) R ")
                    SQLStr.Append("  	ON APTD.APTransactionID = R.APTransactionID ")
                    ' Only the top row of this transaction with a non-zero difference receives the
                    ' correction.
                    SQLStr.Append("  	WHERE isTopRow = -1 and CashRatioDiff<>0 AND  APTD.APTransactionID={guid {" & APTransID & "}}  ")
                    SQLStr.Append("  ) G  ")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    SQLStr.Append("   UPDATE APTransactionDetails ")
                    SQLStr.Append("  INNER JOIN APTransactionDetailsTemp1 G ")
                    SQLStr.Append("  ON APTransactionDetails.APTransDetailID = G.APTransDetailID ")
                    SQLStr.Append("  SET APTransactionDetails.CashRatio = G.CalcRatio WHERE APTransactionDetails.APTransactionID={guid {" & APTransID & "}} ;")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)

                    SQLStr.Clear()
                    ' Removes the scratch table so that a later run can create it again.
                    SQLStr.Append("   DROP TABLE APTransactionDetailsTemp1")
                    gf_ExecuteQuery(SQLStr.ToString, Nothing, 90)
                End If

                ' Deletes detail rows whose debit and credit are both null, such as an empty
                ' purchase-tax line. The filter has no transaction condition, so it applies to
                ' every transaction in the table.
                gf_ExecuteQuery("DELETE FROM APTransactionDetails WHERE DebitAmount IS NULL AND CreditAmount IS NULL", Nothing, 90)
                dtBillData.Dispose()
            Catch ex As Exception
                ' Failures are logged and passed on to the caller. Statements that ran before the
                ' failure are not undone here.
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try
        End Sub

#End Region


    End Class

End Namespace
