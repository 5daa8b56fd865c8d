Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports BQCoreEngine.BigQueryCoreEngine
Imports System.Data.SqlClient
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.Services

Partial Class frmVendorBills
    Inherits BasePage



    ''' <summary>
    ''' Returns True when the vendor still has unbilled work: posted expense or time rows with no
    ''' bill, plus expense rows on certain system bills that have no qualifying AP detail. If
    ''' anything throws, the exception is logged and the function exits without a Return, so Visual
    ''' Basic yields the default False.
    ''' </summary>
    Private Function ff_unbilledTE(ByVal _vendorID As String) As Boolean   ' Function added for task TWO-15

        Dim lsNumberFormat As String
        Dim lsSql As String
        Dim lintCount As Integer

        Try

            ' Swaps commas for dots in the session number format. The result is used only by the
            ' FORMAT call in the non-SQL branch below.
            lsNumberFormat = CStr(Session("NumberFormat")).Replace(",", ".")

            lsSql = ""
            ' Before counting, time entries with status 'L' that are posted and not on a bill go
            ' back to 'N', so the count below picks them up. The vendor here comes from the vendor
            ' textbox rather than _vendorID, so both must hold the same vendor for the reset and
            ' the count to cover the same rows.
            lsSql = "UPDATE TimeEntry SET TEBillStatus = 'N' WHERE "
            lsSql = lsSql & "TimeEntry.EmployeeID='" & Replace(txtVendorID.Text, "'", "''") & "' AND (TimeEntry.TEBillStatus='L') "
            lsSql = lsSql & "AND TimeEntry.TEPosted<>0 AND TimeEntry.VendorBillID IS NULL"
            Call mdlGDataAccess.gf_ExecuteQuery(Session("cnGlobal"), lsSql)


            ' Resets expense rows in the same way as the time entries above: 'L' becomes 'N' for
            ' posted rows with no VendorBillID.
            lsSql = "UPDATE ExpenseLog SET ELBilled = 'N' WHERE "
            lsSql = lsSql & "ExpenseLog.EmployeeID ='" & Replace(txtVendorID.Text, "'", "''") & "' "
            lsSql = lsSql & " AND (ExpenseLog.ELBilled='L')"
            lsSql = lsSql & " AND ExpenseLog.ELPosted<>0 "
            lsSql = lsSql & " AND ExpenseLog.VendorBillID is null ;"
            Call mdlGDataAccess.gf_ExecuteQuery(Session("cnGlobal"), lsSql)


            ' Counts three row sets joined by UNION ALL, so duplicates are kept and the result is
            ' their plain sum. The sets are unbilled posted expenses (status null, empty or 'N'),
            ' unbilled posted time entries, and expense rows whose bill appears in the OPEL
            ' subquery built below.
            lsSql = "SELECT COUNT(*) FROM  (SELECT ExpenseLog.ELID as gID "
            lsSql = lsSql & "FROM ExpenseLog "
            lsSql = lsSql & "WHERE ExpenseLog.EmployeeID ='" & Replace(_vendorID, "'", "''") & "' AND (ExpenseLog.ELBilled is null OR ExpenseLog.ELBilled='' OR ExpenseLog.ELBilled='N') AND ExpenseLog.ELPosted<>0 AND ExpenseLog.VendorBillID is null "
            lsSql = lsSql & "UNION ALL "
            lsSql = lsSql & "SELECT TimeEntry.TEID as gID FROM  "
            lsSql = lsSql & "TimeEntry "
            lsSql = lsSql & "WHERE TimeEntry.EmployeeID ='" & Replace(_vendorID, "'", "''") & "' AND (TimeEntry.TEBillStatus is null OR TimeEntry.TEBillStatus='' OR TimeEntry.TEBillStatus='N') AND TimeEntry.TEPosted<>0  AND TimeEntry.VendorBillID is null"

            lsSql = lsSql & " UNION ALL "

            lsSql = lsSql & " Select ExpenseLog.ELID FROM ExpenseLog INNER JOIN "

            lsSql = lsSql & " (SELECT  EL.VendorBillID"

            lsSql = lsSql & " FROM ("

            ' The provider decides how ELAmt is built. SQL rounds a DECIMAL(32,4) product to the
            ' session's decimal places; other providers sum FORMAT output using lsNumberFormat.
            If Session("gs_DataProvider").ToString().ToUpper() = "SQL" Then
                lsSql = lsSql + " SELECT MAX(VendorBill.BillDate) AS VBDate,VendorBill.VendorBillID, SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS ELAmt  FROM  ExpenseLog "
            Else
                lsSql = lsSql & " SELECT MAX(VendorBill.BillDate) AS VBDate,VendorBill.VendorBillID, SUM(FORMAT(ELCOST*ELUnits,'" & lsNumberFormat & "')) AS ELAmt  FROM  ExpenseLog "
            End If

            ' Groups expense rows of bills with IsSystem=-1 for this vendor, giving one row per
            ' VendorBillID.
            lsSql = lsSql & " INNER JOIN VendorBill ON ExpenseLog.VendorBillID=VendorBill.VendorBillID   WHERE EmployeeID='" & Replace(_vendorID, "'", "''") & "'  AND VendorBill.IsSystem=-1 GROUP BY VendorBill.VendorBillID  ) EL "

            ' This is an anti-join that keeps bills with no APTransactionDetails row of a type
            ' other than 6, 35 or 20. The type test sits inside the join (SQL) or inside a
            ' subquery (other providers), not in the outer WHERE. That way a bill whose only AP
            ' rows have those types still comes out with AD.VendorBillID NULL and is kept.
            If Session("gs_DataProvider").ToString().ToUpper() = "SQL" Then
                lsSql = lsSql & " LEFT JOIN APTransactionDetails AD ON EL.VendorBillID=AD.VendorBillID  AND AD.TransactionType<>" & 6 & "  AND AD.TransactionType<>" & 35 & "  AND AD.TransactionType<>" & 20 & "   WHERE AD.VendorBillID IS NULL"
            Else
                lsSql = lsSql & " LEFT JOIN (SELECT *  FROM APTransactionDetails WHERE TransactionType<>" & 6 & "  AND  TransactionType<>" & 35 & "  AND TransactionType<>" & 20 & " ) AD ON EL.VendorBillID=AD.VendorBillID    WHERE AD.VendorBillID IS NULL"
            End If

            lsSql = lsSql & " ) OPEL ON ExpenseLog.VendorBillID=OPEL.VendorBillID "

            lsSql = lsSql & ")  as temp"

            ' The scalar is requested as "Double" and stored in an Integer. Any nonzero count, for
            ' example 3, returns True; 0 returns False.
            lintCount = mdlGDataAccess.gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"), "Double")

            If lintCount = 0 Then
                Return False
            Else
                Return True
            End If


        Catch ex As Exception

            gp_LogExceptionHandler(ex)

        End Try


    End Function

    ''' <summary>
    ''' Returns True when at least one of the vendor's purchase orders has a detail line with
    ''' unbilled received units. Receipts are summed per PODetailID and VendorBillID, so billed and
    ''' unbilled receipts form separate groups. For example, receipts of 5 (billed) and 3 (unbilled)
    ''' give groups (5, bill) and (3, NULL), and the PO counts. Unbilled receipts of +2 and -2 sum
    ''' to 0, and it does not. On an exception the error is logged and False is returned by default.
    ''' </summary>
    Private Function fp_ItemReceivedWithoutBill(ByVal _vendorID As String) As Boolean
        Try
            Dim lsSql As String
            Dim lintCount As Integer

            lsSql = ""
            lsSql = "SELECT Count(*) FROM PurchaseOrder WHERE  PurchaseOrder.POID in (Select PurchaseOrderDetail.POID from PurchaseOrderDetail LEFT JOIN " & _
                     "  (SELECT Sum(UnitsReceived) as RecievedUnits, PODetailID,VendorBillID  FROM PurchaseOrderReceived GROUP BY PODetailID,VendorBillID) AS myPurchaseOrderReceivedTable " & _
                     "ON   PurchaseOrderDetail.PODetailID = myPurchaseOrderReceivedTable.PODetailID " & _
                     " WHERE ( (myPurchaseOrderReceivedTable.RecievedUnits<>0) " & _
                     " AND (myPurchaseOrderReceivedTable.VendorBillID  is null))) and PurchaseOrder.VendorID='" & Replace(_vendorID, "'", "''") & "';"

            lintCount = mdlGDataAccess.gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"), "Double")

            If lintCount = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds vendor-bill lines from every unbilled receipt on the chosen purchase orders, summed
    ''' per detail line. POIDsSelected is placed into the IN clause exactly as given, so the caller
    ''' must pass a ready comma-separated list of ID literals for the backend.
    ''' </summary>
    Private Sub fp_fillItemReceivedWithoutBill(ByVal POIDsSelected As String)
        Try

            Dim lsSql As String
            Dim lsPDetIDSelected As String
            lsSql = ""
            lsPDetIDSelected = ""

            ' Constant columns such as 'NULL' AS gID, '0' AS BillNumber and 0 AS Xtra fill out the
            ' row layout that fp_AddtoTable reads by name. PODetailID must stay first, because
            ' fp_AddtoTable reads it by position (Item(0)).
            lsSql = "SELECT [PurchaseOrderDetail].[PODetailID],'NULL' AS gID, [PurchaseOrderDetail].[ItemID] AS ItemID, " & _
                    "[PurchaseOrderDetail].[ProjectID], [PurchaseOrderDetail].[Description], [PurchaseOrderDetail].[Rate] AS cost, '' AS dDate, " & _
                    "myPurchaseOrderReceivedTable.RecievedUnits AS Units, '0' AS BillNumber, 'NULL' AS VendorBillID, '' AS bMemo ,'' as IsService,0 AS Xtra, ItemType as Type, 1 as ApprovalStatus,'' as BillStatus,'' as ApprovedBy, '' as approved,'' as EmployeeID " & _
                    "FROM PurchaseOrderDetail LEFT JOIN " & _
                    "(SELECT Sum(UnitsReceived) as RecievedUnits, PODetailID, VendorBillID FROM PurchaseOrderReceived where PurchaseOrderReceived.VendorBillID is NULL GROUP BY PODetailID,VendorBillID) AS myPurchaseOrderReceivedTable " & _
                    "ON PurchaseOrderDetail.PODetailID=myPurchaseOrderReceivedTable.PODetailID " & _
                  "where PurchaseOrderDetail.POID in (" & POIDsSelected & ") AND RecievedUnits <> 0 "

            Dim dt As DataTable
            dt = mdlGDataAccess.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), lsSql, 0, 10, Session("MaximumRecords"))

            ' Adds a computed Amount column from Units and Cost, so each row's amount follows its
            ' units times its rate.
            Dim StrExp As String = mdlGDataAccess.gf_GetDataExpression("Units", "Cost")
            Dim col As New DataColumn("Amount", Type.GetType("System.Double"), StrExp)
            dt.Columns.Add(col)

            ' These two calls run before any line is added, because fp_AddtoTable reads
            ' ViewState("VendorBillGuidID_AsString") to stamp receipts. If blnIsClosed is set
            ' afterwards, no lines are added.
            fp_GetVendorBillIDJetSql("")
            fp_AddinVendorBillTable(False)

            If blnIsClosed Then
                Exit Sub
            End If

            fp_AddtoTable(dt)

            ' Locks the vendor textbox and neutralises the vendor picker, so the vendor cannot
            ' change once lines belong to the bill.
            txtVendorID.Enabled = False
            imgListVendorID.Attributes.Add("onclick", "javascript:return false;")
            Dim gID As String = ViewState("VendorBillGuidID_AsString")

            fp_fillGridVendorBillItems(gID)

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns each received-item row into a bill entry. Type 0 goes through the expense path and
    ''' Type 1 through the activity path; any other value is skipped. Each row is copied into the
    ''' page's entry controls before fp_AddNew2EL or fp_AddNew2TE is called, and then the matching
    ''' receipts are stamped with the current bill's ID.
    ''' </summary>
    Private Sub fp_AddtoTable(ByVal dt As DataTable, Optional ByVal IsDetailLevel As Boolean = False)
        Dim lsSql As String
        Dim PODetailID, POReceiveID As String
        Dim i As Integer
        Dim lsVBGuidID As String = ""
        Dim lsPOR_VBGuid As String

        For i = 0 To dt.Rows.Count - 1

            ' Type comes from PurchaseOrderDetail.ItemType in both callers' queries.
            Select Case CInt(dt.Rows(i).Item("Type"))

                Case 0
                    '                 Expense

                    txtActivity.Text = dt.Rows(i).Item("ItemID")
                    TxtDescription.Text = dt.Rows(i).Item("Description")
                    txtrate.Text = dt.Rows(i).Item("cost")
                    ' Only the expense path fills a markup, looked up from the Expense table by
                    ' the item ID.
                    txtMarkUp.Text = fp_getELMarkup("ExpMarkup", "Expense", "ExpID", txtActivity.Text)
                    ' A NULL Units value is written back into the row as 0, because assigning
                    ' DBNull to the textbox text would throw.
                    If dt.Rows(i).Item("Units") Is DBNull.Value Then
                        dt.Rows(i).Item("Units") = 0
                    End If
                    txtUnits.Text = dt.Rows(i).Item("Units")

                    txtProj.Text = dt.Rows(i).Item("ProjectID")

                    ' Extra follows the project's ExpPartofContract setting. If the scalar comes
                    ' back as "-1", Extra is cleared; otherwise Extra matches the item's billable
                    ' status for that project. For example, a project not marked part of contract
                    ' with a billable expense gives Extra checked.
                    Dim lsXtraSql As String = "SELECT ExpPartofContract FROM PROJECT WHERE PROJECTID='" + Replace(txtProj.Text, "'", "''") + "'"
                    If mdlGDataAccess.gf_ExecuteQueryScalar(lsXtraSql, Session("CnGlobal")) = "-1" Then
                        chkXtra.Checked = False
                    Else
                        If fp_getBillableStatus2(txtActivity.Text, "Expense", txtProj.Text) Then
                            chkXtra.Checked = True
                        Else
                            chkXtra.Checked = False
                        End If

                    End If

                    ' Billable is set from the same billable lookup, independent of the Extra
                    ' result.
                    chkBillable.Checked = fp_getBillableStatus2(txtActivity.Text, "Expense", txtProj.Text)

                    'try to insert Memo  from POLineItems
                    fp_getPOLineItemMemo(dt.Rows(i).Item("PODetailID").ToString)

                    'BQ-4125 Time tab: If the PM chooses to have timecard entries still not post on/after the project start date, the timecard tab should not allow posting.
                    If CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0")) Then
                        ' When the setting is on (its default is "0"), the entry is added only if
                        ' gf_AllowTimeExpAfterProjectStartDate returns False for the project and
                        ' date. When the setting is off, the entry is always added. The receipt
                        ' update below runs either way.
                        If mdlGProc.gf_AllowTimeExpAfterProjectStartDate(txtProj.Text, txtDate.Text) = False Then
                            'insert into log
                            fp_AddNew2EL(False)
                        End If
                    Else
                        'insert into log
                        fp_AddNew2EL(False)
                    End If

                    ' Errors while stamping receipts are logged inside this inner Try, so the loop
                    ' moves on to the next row.
                    lsSql = ""
                    Try
                        'get the guid for this Vendor Bill that was just created
                        lsVBGuidID = gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID_AsString"))
                        ' At detail level, only the one receipt named by POReceiveID is stamped.
                        ' Otherwise every receipt of the detail line (PODetailID, taken from
                        ' column 0) is stamped. The "VendorBillID is NULL" guard leaves receipts
                        ' already on a bill untouched, so a receipt is never moved between bills.
                        If IsDetailLevel Then
                            POReceiveID = dt.Rows(i).Item("POReceiveID").ToString
                            lsPOR_VBGuid = gf_GetBackendCompatibleGuidString(POReceiveID)
                            lsSql = "UPDATE PurchaseOrderReceived SET VendorBillID=" & lsVBGuidID & " WHERE POReceiveID=" & lsPOR_VBGuid & " AND VendorBillID is NULL"
                            Call mdlGDataAccess.gf_ExecuteQuery(Session("CnGlobal"), lsSql)
                        Else
                            PODetailID = dt.Rows(i).Item(0).ToString
                            lsPOR_VBGuid = gf_GetBackendCompatibleGuidString(PODetailID)
                            lsSql = "UPDATE PurchaseOrderReceived SET VendorBillID=" & lsVBGuidID & " WHERE PODetailID=" & lsPOR_VBGuid & " AND VendorBillID is NULL"
                            Call mdlGDataAccess.gf_ExecuteQuery(Session("CnGlobal"), lsSql)
                        End If

                    Catch ex As Exception
                        gp_LogExceptionHandler(ex)
                    Finally

                    End Try


                ' The activity path mirrors the expense path, except that Extra is always cleared,
                ' no markup is set, and fp_AddNew2TE is called.
                Case 1
                    '               Activty

                    txtActivity.Text = dt.Rows(i).Item("ItemID")
                    TxtDescription.Text = dt.Rows(i).Item("Description")
                    txtrate.Text = dt.Rows(i).Item("cost")
                    If dt.Rows(i).Item("Units") Is DBNull.Value Then
                        dt.Rows(i).Item("Units") = 0
                    End If
                    txtUnits.Text = dt.Rows(i).Item("Units")
                    txtProj.Text = dt.Rows(i).Item("ProjectID")
                    chkXtra.Checked = False
                    ' Billable status is looked up against the Activity catalogue for this
                    ' project.
                    chkBillable.Checked = fp_getBillableStatus2(txtActivity.Text, "Activity", txtProj.Text)

                    'try to insert Memo  from POLineItems
                    fp_getPOLineItemMemo(dt.Rows(i).Item("PODetailID").ToString)

                    'BQ-4125 Time tab: If the PM chooses to have timecard entries still not post on/after the project start date, the timecard tab should not allow posting.
                    If CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0")) Then
                        ' Uses the same start-date setting check as the expense path; the receipt
                        ' is stamped whether or not the time entry was added.
                        If mdlGProc.gf_AllowTimeExpAfterProjectStartDate(txtProj.Text, txtDate.Text) = False Then
                            'insert into log
                            fp_AddNew2TE(False)
                        End If
                    Else
                        'insert into log
                        fp_AddNew2TE(False)
                    End If

                    lsSql = ""
                    Try
                        'get the guid for this Vendor Bill that was just created
                        lsVBGuidID = gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID_AsString"))

                        ' Detail level stamps by POReceiveID, otherwise by PODetailID from column
                        ' 0, in the same way as the expense branch.
                        If IsDetailLevel Then
                            POReceiveID = dt.Rows(i).Item("POReceiveID").ToString
                            lsPOR_VBGuid = gf_GetBackendCompatibleGuidString(POReceiveID)
                            lsSql = "UPDATE PurchaseOrderReceived SET VendorBillID=" & lsVBGuidID & " WHERE POReceiveID=" & lsPOR_VBGuid & " AND VendorBillID is " & _
                                    " NULL"
                            Call mdlGDataAccess.gf_ExecuteQuery(Session("CnGlobal"), lsSql)
                        Else
                            PODetailID = dt.Rows(i).Item(0).ToString
                            lsPOR_VBGuid = gf_GetBackendCompatibleGuidString(PODetailID)
                            lsSql = "UPDATE PurchaseOrderReceived SET VendorBillID=" & lsVBGuidID & " WHERE PODetailID=" & lsPOR_VBGuid & " AND VendorBillID is " & _
                                   " NULL"
                            Call mdlGDataAccess.gf_ExecuteQuery(Session("CnGlobal"), lsSql)
                        End If

                    Catch ex As Exception
                        gp_LogExceptionHandler(ex)
                    Finally

                    End Try

            End Select

        Next

    End Sub
    ''' <summary>
    ''' Builds bill lines from individually chosen receipts: the list in PODetailIDsSelected is
    ''' matched against POReceiveID, not PODetailID. Activity lines (ItemType 1) and expense lines
    ''' (ItemType 0) are joined with UNION ALL. The inner join to Activity or Expense drops any
    ''' detail line whose ItemID has no row in the matching catalogue.
    ''' </summary>
    Private Sub fp_fillDetailsItemReceivedWithoutBill(ByVal PODetailIDsSelected As String, Optional isDetailLevel As Boolean = False)
        Try

            Dim lsSql As String
            lsSql = ""

            'Activities with received qty but as of yet unbilled across all POs will appear in this list

            lsSql = "SELECT PurchaseOrderDetail.PODetailID, 'NULL' AS gID, PurchaseOrderDetail.ItemID AS ItemID, "
            lsSql = lsSql & "PurchaseOrderDetail.ProjectID, PurchaseOrderDetail.Description, PurchaseOrderDetail.Rate AS cost, '' AS dDate, "
            lsSql = lsSql & "myPurchaseOrderReceivedTable.ReceivedUnits AS Units, '0' AS BillNumber, 'NULL' AS VendorBillID, PODMemo AS bMemo, "
            lsSql = lsSql & "0 AS Xtra, PurchaseOrderDetail.ItemType AS Type, 0 AS ApprovalStatus, '' AS BillStatus, '' AS ApprovedBy, "
            lsSql = lsSql & "'' AS approved, '' AS EmployeeID, Activity.ActivityBillable as Billable, '' AS Classification, 0 AS Markup, "
            lsSql = lsSql & "Activity.IncomeAccountID, Activity.ExpenseAccountID, myPurchaseOrderReceivedTable.POReceiveID "
            lsSql = lsSql & " ,Activity.ClassID "
            ' Both halves of the UNION ALL must list the same columns in the same order. On JET,
            ' CDBL(0) gives this constant a Double type to line up with Expense.PurchaseTaxRate in
            ' the second half; other providers use a decimal literal.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                lsSql = lsSql & " ,CDBL(0) AS PurchaseTaxRate "
            Else
                lsSql = lsSql & " ,0.00 AS PurchaseTaxRate "
            End If
            ' TransactionID is NULL for every row. POReceiveID travels with each row so
            ' detail-level stamping in fp_AddtoTable can find its receipt.
            lsSql = lsSql & ",NULL AS TransactionID,p.ProjectName "
            lsSql = lsSql & "FROM ((PurchaseOrderDetail LEFT JOIN "
            lsSql = lsSql & "(SELECT UnitsReceived as ReceivedUnits, PODetailID, VendorBillID, POReceiveID "
            lsSql = lsSql & "FROM PurchaseOrderReceived "
            lsSql = lsSql & "where PurchaseOrderReceived.VendorBillID is NULL "
            lsSql = lsSql & ")  AS myPurchaseOrderReceivedTable "
            lsSql = lsSql & "ON PurchaseOrderDetail.PODetailID = myPurchaseOrderReceivedTable.PODetailID) "
            lsSql = lsSql & "INNER JOIN Activity ON PurchaseOrderDetail.ItemID = Activity.ActivityID) "
            lsSql = lsSql & "LEFT JOIN Project p ON p.ProjectID=PurchaseOrderDetail.ProjectID "
            ' Only unbilled receipts with nonzero units and ItemType 1 qualify in this half; the
            ' expense half repeats the test with ItemType 0.
            lsSql = lsSql & "WHERE myPurchaseOrderReceivedTable.POReceiveID in (" & PODetailIDsSelected & ") "
            lsSql = lsSql & "AND ReceivedUnits <> 0 AND ItemType = 1 "
            lsSql = lsSql & "UNION ALL "
            'expenses with received qty but as of yet unbilled across all POs
            lsSql = lsSql & "SELECT PurchaseOrderDetail.PODetailID, 'NULL' AS gID, PurchaseOrderDetail.ItemID AS ItemID, "
            lsSql = lsSql & "PurchaseOrderDetail.ProjectID, PurchaseOrderDetail.Description, PurchaseOrderDetail.Rate AS cost, "
            lsSql = lsSql & "'' AS dDate, myPurchaseOrderReceivedTable.ReceivedUnits AS Units, '0' AS BillNumber, 'NULL' AS VendorBillID, "
            lsSql = lsSql & "PODMemo AS bMemo, 0 AS Xtra, PurchaseOrderDetail.ItemType AS Type, 0 AS ApprovalStatus, '' AS BillStatus, "
            lsSql = lsSql & "'' AS ApprovedBy, '' AS approved, '' AS EmployeeID, Expense.ExpBillable as Billable, '' AS Classification, "
            ' The markup constant gets the same provider-specific typing as PurchaseTaxRate in the
            ' activity half, so the union column types agree.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                lsSql = lsSql & "CDBL(0) AS Markup, "
            Else
                lsSql = lsSql & "0.0 AS Markup, "
            End If
            lsSql = lsSql & "  Expense.IncomeAccountID, Expense.ExpenseAccountID, myPurchaseOrderReceivedTable.POReceiveID "
            lsSql = lsSql & " ,Expense.ClassID "
            lsSql = lsSql & ",Expense.PurchaseTaxRate "
            lsSql = lsSql & ",NULL AS TransactionID,p.ProjectName "
            lsSql = lsSql & "FROM ((PurchaseOrderDetail LEFT JOIN "
            lsSql = lsSql & "(SELECT UnitsReceived as ReceivedUnits, PODetailID, VendorBillID, POReceiveID "
            lsSql = lsSql & "FROM PurchaseOrderReceived where PurchaseOrderReceived.VendorBillID is NULL "
            lsSql = lsSql & ")  AS myPurchaseOrderReceivedTable "
            lsSql = lsSql & "ON PurchaseOrderDetail.PODetailID = myPurchaseOrderReceivedTable.PODetailID) "
            lsSql = lsSql & "INNER JOIN Expense ON PurchaseOrderDetail.ItemID = Expense.ExpID) "
            lsSql = lsSql & " LEFT JOIN Project p ON p.ProjectID=PurchaseOrderDetail.ProjectID "
            lsSql = lsSql & "WHERE myPurchaseOrderReceivedTable.POReceiveID in (" & PODetailIDsSelected & ") "
            lsSql = lsSql & "AND ReceivedUnits <> 0 AND ItemType = 0 "

            Dim dt As DataTable
            dt = mdlGDataAccess.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), lsSql, 0, 10, Session("MaximumRecords"))

            Dim strExpr As String = String.Empty
            ' Adds the same computed Amount column as the PO-level path.
            strExpr = gf_GetDataExpression("Units", "Cost")
            Dim col As New DataColumn("Amount", Type.GetType("System.Double"), strExpr)
            dt.Columns.Add(col)

            ' As in the PO-level path, the bill is set up before lines are added, and a closed
            ' bill stops here.
            fp_GetVendorBillIDJetSql("")
            fp_AddinVendorBillTable(False)

            If blnIsClosed Then
                Exit Sub
            End If

            ' Passing isDetailLevel through makes fp_AddtoTable stamp each receipt by its
            ' POReceiveID instead of every receipt on the detail line.
            fp_AddtoTable(dt, isDetailLevel)

            'BQ-4748: Insert Vendor Bill details into APTransactionDetails table once transaction (savereceiveditems) is completed
            If IsNothing(ViewState("NewVBID")) = False Then
                ' The bill is copied into the AP tables only after all lines are added, and only
                ' when ViewState("NewVBID") has been set.
                mdlAP.gp_InsertVBIntoAPTables(ViewState("NewVBID"), mdlAP.PayeeType.VENDOR)
            End If

            txtVendorID.Enabled = False
            imgListVendorID.Attributes.Add("onclick", "javascript:return false;")
            Dim gID As String = ViewState("VendorBillGuidID_AsString")

            ' Rebinds the bill items grid for the bill ID kept in ViewState.
            fp_fillGridVendorBillItems(gID)

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a purchase-order detail memo into the new-memo textbox. The GUID literal depends on
    ''' the provider: JET uses the {guid {...}} form, and the others use a quoted braced string.
    ''' </summary>
    Private Sub fp_getPOLineItemMemo(ByVal pPODetailId As String)


        Dim lspartsSqlOLEDB As String = String.Empty
        Dim lspodmemcrtf As String = String.Empty
        Try
            'Get memo  from PODmemo  
            If Session("gs_DataProvider") = "JET" Then
                lspartsSqlOLEDB = " {guid {" & pPODetailId & "}}"
            Else
                lspartsSqlOLEDB = "'{" & pPODetailId & "}'"
            End If
            ' The memo is cleared first, so a detail with no memo leaves it empty rather than
            ' keeping the previous row's text.
            txtNewMemo.Text = ""
            lspodmemcrtf = mdlGDataAccess.gf_ExecuteQueryScalar("select podmemo from purchaseorderdetail where PODetailID=" & lspartsSqlOLEDB & "", Session("CnGlobal"))
            ' Concatenating with "" turns a Nothing result into an empty string, so a missing memo
            ' skips the CRTF2Text conversion.
            If String.Concat(lspodmemcrtf, "") <> "" Then
                txtNewMemo.Text = mdlGProc.CRTF2Text(lspodmemcrtf)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the received-items panel at a fixed position and disables the other panels, so the
    ''' user can only pick receipts. The vendor ID is passed in the POIDsSelected parameter. The
    ''' vendor text-change handler then runs again with hdnCancel set to 1.
    ''' </summary>
    Protected Sub cmdPnlOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPnlOk.Click
        hdnInnerTabSel.Value = "ItemsEdit"
        pnlPODetails.Style.Add("top", "130px")
        pnlPODetails.Style.Add("left", "105px")
        Panel3.Visible = False
        pnlPODetails.Visible = True
        Panel1.Enabled = False
        pnlVBItemDetails.Enabled = False
        pnlBottom.Enabled = False

        fp_displayReceivedItems(txtVendorID.Text)
        hdnCancel.Value = 1
        txtVendorID_TextChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Despite its name, POIDsSelected holds a vendor ID. The checkbox picks one of two grids.
    ''' Unchecked, the grid shows purchase orders with unbilled received units, grouped the same way
    ''' as fp_ItemReceivedWithoutBill. Checked, the grid shows one row per unbilled receipt. Only
    ''' one of the two grids is visible at a time.
    ''' </summary>
    Private Sub fp_displayReceivedItems(ByVal POIDsSelected As String)
        Dim lsPOSelected As String
        Dim dt, dtDetail As DataTable
        Dim Conn As OleDb.OleDbConnection

        If chkShowItemLevelDetails.Checked = False Then
            lsPOSelected = "SELECT [PurchaseOrder].[POID],[PurchaseOrder].[PODate],  [PurchaseOrder].[PONumber], [PurchaseOrder].[ClientID],[PurchaseOrder].[DueDate] FROM PurchaseOrder " & "WHERE  PurchaseOrder.POID IN (SELECT PurchaseOrderDetail.POID  FROM PurchaseOrderDetail LEFT JOIN " & "(SELECT Sum(UnitsReceived)  AS RecievedUnits, PODetailID,VendorBillID  FROM PurchaseOrderReceived  GROUP BY PODetailID,VendorBillID) AS myPurchaseOrderReceivedTable  ON   PurchaseOrderDetail.PODetailID = myPurchaseOrderReceivedTable.PODetailID"
            lsPOSelected = lsPOSelected & "  WHERE ( (myPurchaseOrderReceivedTable.RecievedUnits<>0)  AND  (myPurchaseOrderReceivedTable.VendorBillID IS NULL))) AND  PurchaseOrder.VendorID='" & Replace(POIDsSelected, "'", "''") & "';"
            Conn = Session("cnGlobal")
            dt = gf_GetDataTable(Conn, lsPOSelected, 0, 10, Session("MaximumRecords"))
            gridPORecv.DataSource = dt
            gridPORecv.DataBind()
            gridPORecv.Visible = True
            gridPORecvItemDetails.Visible = False

        Else
            ' At receipt level, Amount is computed in SQL as UnitsReceived times Rate, and
            ' POReceiveID is included so the chosen rows can be passed to the detail-level fill.
            lsPOSelected = "SELECT POD.POID, " & _
                " POR.DateReceived as PODate, " & _
                "Po.PONumber, "

            'BQ-4625: Expense Tab is not generating item level line details.

            lsPOSelected = lsPOSelected & "POR.UnitsReceived as Units, POD.ItemID, POD.Description, "
            lsPOSelected = lsPOSelected & "POD.Rate, POR.UnitsReceived*POD.Rate as Amount, POD.ProjectID, POD.ClientID, POR.POReceiveID,PO.[DueDate],POR.POReceiveRef "
            lsPOSelected = lsPOSelected & "FROM (PurchaseOrderReceived POR INNER JOIN PurchaseOrderDetail POD "
            lsPOSelected = lsPOSelected & "ON POR.PODetailID = POD.PODetailID) "
            lsPOSelected = lsPOSelected & "INNER JOIN PurchaseOrder PO "
            lsPOSelected = lsPOSelected & "ON pOD.POID = PO.POID "
            lsPOSelected = lsPOSelected & "WHERE POR.UnitsReceived <> 0 "
            lsPOSelected = lsPOSelected & "AND POR.VendorBillID IS NULL "
            lsPOSelected = lsPOSelected & "AND PO.VendorID='" & Replace(POIDsSelected, "'", "''") & "';"
            Conn = Session("cnGlobal")
            dtDetail = gf_GetDataTable(Conn, lsPOSelected, 0, 10, Session("MaximumRecords"))
            gridPORecvItemDetails.DataSource = dtDetail
            gridPORecvItemDetails.DataBind()
            gridPORecv.Visible = False
            gridPORecvItemDetails.Visible = True

        End If

    End Sub
    ''' <summary>
    ''' Re-enables the main panels, hides Panel3 and re-runs the vendor handler with hdnCancel set
    ''' to 1 before returning focus to the vendor field.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        pnlBottom.Enabled = True
        Panel3.Visible = False
        hdnCancel.Value = 1
        txtVendorID_TextChanged(Nothing, Nothing)
        txtVendorID.Focus()
    End Sub

    ''' <summary>
    ''' Closes the received-items panel and restores the main panels to visible and enabled, then
    ''' re-runs the vendor handler in the same way as the other cancel paths.
    ''' </summary>
    Protected Sub lnkPORecvClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPORecvClose.Click
        pnlVBItemDetails.Visible = True
        Panel1.Visible = True
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        pnlBottom.Enabled = True
        Panel3.Visible = False
        pnlPODetails.Visible = False
        hdnCancel.Value = 1
        txtVendorID_TextChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Creates the bill lines for the selected receipts, switches to the items edit view, and only
    ''' then enables Save.
    ''' </summary>
    Protected Sub lnkOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkOk.Click
        fp_CreateVBForReceivedItems()
        fp_VisibleItemPanel(False, "ItemsEdit")
        lnkSave.Enabled = True

    End Sub

End Class
