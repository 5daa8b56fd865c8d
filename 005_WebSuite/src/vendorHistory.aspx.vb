' Shows one vendor's bills with their payments, credits used, discounts and checks, the vendor's
' purchase orders, and its credits and payment discounts, in three grids. On the first request,
' Page_Load resets the running totals, fills the history and PO grids and then the credit grid,
' and finally resets the sort state. Totals and the loaded tables are kept in Session, and the
' credit total in a hidden field, so later postbacks can redisplay labels and re-sort without
' querying again. The ItemDataBound handlers attach double-click scripts that open the matching
' edit page in a popup. Each query branches on Session("gs_DataProvider") between SQL Server and
' Jet syntax.
Imports BQDataAccess
Imports BusinessLayer

Public Class Vendor_frmVendorHistory
    Inherits BasePage

    Private l_ds As New DataSet
#Region "Page Load"
    ''' <summary>
    ''' The close script is only emitted in the postback response, so the window closes after the
    ''' round trip. Both close handlers register under the same type and key, so at most one copy is
    ''' emitted per response.
    ''' </summary>
    Protected Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
        MaintainScrollPositionOnPostBack = False
        Page.ClientScript.RegisterClientScriptBlock(GetType(Vendor_frmVendorHistory), "Close Window", "<script language=Javascript> window.close(); </script>")
    End Sub
    ''' <summary>
    ''' Same behaviour as cmdClose_Click, for the link control.
    ''' </summary>
    Protected Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        MaintainScrollPositionOnPostBack = False
        Page.ClientScript.RegisterClientScriptBlock(GetType(Vendor_frmVendorHistory), "Close Window", "<script language=Javascript> window.close(); </script>")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stored ID that is missing or differs from the current SessionID means the session was
        ' replaced. The expiry message is written and Response.End stops all further page
        ' processing, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' The totals are zeroed before the fill methods add into them. The sort reset runs last,
        ' after the grids are bound.
        If Not Page.IsPostBack Then
            Session("TotAmt") = 0
            Session("TotPOAmt") = 0
            fp_DisplayCustomLabels()
            fp_FillHistoryGrid(0)
            fp_FillCredits()
            fp_SortSessionsGrid()
        End If
        ' The totals are only computed on the first load, so the labels are rebuilt on every
        ' request from Session and from the hidden field that fp_FillCredits sets.
        lblTotAmt.Text = "Total: " & Format(Session("TotAmt"), "C")
        lblTotAmtPO.Text = "Total: " & Format(Session("TotPOAmt"), "C")
        lblTotAmtCredits.Text = "Total: " & Format(CDbl(hdnTotalCreditAmount.Value), "C")

    End Sub
    ''' <summary>
    ''' With each field blank, the first sort click on any column falls into the "new field" branch
    ''' of the sort handlers and sorts ascending. The stored order is overwritten there before it is
    ''' ever compared.
    ''' </summary>
    Public Sub fp_SortSessionsGrid()
        Session("SortPOField") = ""
        Session("SortPOOrder") = "DESC"
        Session("SortVHField") = ""
        Session("SortVHOrder") = "DESC"
        Session("SortCreditField") = ""
        Session("SortCreditOrder") = "DESC"
    End Sub
    Private Sub fp_DisplayCustomLabels()
        Try
            ' Labels come from Session custom captions. A failure is logged and not rethrown, so
            ' the page still renders.
            lblVendorHistory.Text = Session("VNDRCustonLabel") & " History:"
            lblHeadingPO.Text = Session("PurchaseOrder_CustomLabel") & ":"
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds one UNION query of bill rows and their movements, plus a PO query. On the first load
    ''' it also derives each PO's status and amount, each bill's billing status and amount, and both
    ''' Session totals. The resulting tables are stored in Session("VH") and Session("PO") for the
    ''' sort handlers, then bound to the grids.
    ''' </summary>
    Private Sub fp_FillHistoryGrid(Optional ByVal PageNumber As Int32 = 0)
        Dim PO As DataTable = Nothing
        Dim dt As DataTable = Nothing
        Dim lintTotalRecords As Int32
        Dim historyQry As String = ""
        Dim POQry As String = ""
        Dim vendorID As String
        Try
            vendorID = Session("VendorID")
            ' A missing vendor id compares equal to "" in VB, so the method returns with neither
            ' grid bound.
            If vendorID = "" Then Exit Sub

            ' Both grids always get the same page index.
            If PageNumber = 0 Then
                grdVendorHistory.CurrentPageIndex = 0
                grdPO.CurrentPageIndex = 0
            Else
                grdVendorHistory.CurrentPageIndex = PageNumber
                grdPO.CurrentPageIndex = PageNumber
            End If
            ' Counts every VendorBill row of the vendor. The count drives the grid's virtual
            ' paging and is the only thing that makes the history grid visible; nothing here hides
            ' it.
            lintTotalRecords = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM VendorBill Where VendorBill.VendorID = '" & fp_SqlText(Session("VendorID")) & "';", Session("cnGlobal"), "Double")
            grdVendorHistory.VirtualItemCount = lintTotalRecords

            If lintTotalRecords > 0 Then
                grdVendorHistory.Visible = True
            End If

            ' The two branches differ only in how the zero Amount literal is typed. Every bill row
            ' starts as 'Not Billed' with amount 0, and both values are refined later from
            ' time-expense and AP data.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                historyQry = "SELECT VendorBillID, BillNumber, BillDate, BillDueDate, " _
                    & "'Not Billed' AS [Status], 0.00 AS Amount, NULL as APTransactionID FROM VendorBill WHERE "
            Else
                historyQry = "SELECT VendorBillID, BillNumber, BillDate, BillDueDate, " _
                    & "'Not Billed' AS [Status], CDbl(0.00) AS Amount, NULL as APTransactionID FROM VendorBill WHERE "
            End If
            ' Bills flagged as system bills are left out; a NULL flag counts as not system.
            historyQry += "VendorID='" & fp_SqlText(vendorID.Trim) & "' AND (IsSystem=0 OR IsSystem IS NULL) "

            ' Payment rows are detail lines of type 4 that are tied to a bill. The amount is
            ' negated so that payments reduce the total. The Ref is prefixed with a dot and
            ' spaces, which sets it apart from bill numbers in the same column.
            historyQry += " UNION ALL SELECT VendorBillID, '.    ' + Ref, TransactionDate, NULL, 'Payment', (DebitAmount*-1) as Amount, APTransactionID FROM APTransactionDetails "
            historyQry += " WHERE PayeeID='" & fp_SqlText(vendorID.Trim) & "' AND TransactionType = 4 and VendorBillID IS NOT NULL "

            ' Credits applied to the vendor's bills appear as negated 'Credit Used' rows with no
            ' reference.
            historyQry += "UNION ALL SELECT VendorBillID, NULL, TransactionDate as BillDate, NULL, 'Credit Used', Amount*-1, NULL FROM ApCreditUsed "
            historyQry += " WHERE VendorID='" & fp_SqlText(vendorID.Trim) & "'"

            ' Discount rows are type-11 detail lines tied to a bill that have a debit amount,
            ' negated like payments.
            historyQry += " UNION ALL SELECT VendorBillID, '.    ' + Ref, TransactionDate, NULL, 'Discount', (DebitAmount*-1) as Amount, APTransactionID FROM APTransactionDetails "
            historyQry += " WHERE PayeeID='" & fp_SqlText(vendorID.Trim) & "' AND TransactionType = 11 and VendorBillID IS NOT NULL AND DebitAmount IS NOT NULL "
            ' Check rows are type-0 lines with no bill. They are grouped per AP transaction so
            ' each check appears once with the negated sum of its debits. MAX over the converted
            ' ids yields one value per group. The final ORDER BY applies to the whole union and
            ' uses the first SELECT's column names, so each bill's movements sort next to it by
            ' VendorBillID and then by date.
            historyQry += " UNION ALL SELECT MAX(CONVERT(NVARCHAR(MAX),VendorBillID)) AS VendorBillID, MAX(Ref) AS Ref, MAX(TransactionDate) AS TransactionDate, NULL, 'Check', SUM(DebitAmount*-1) as Amount,  MAX(CONVERT(NVARCHAR(MAX),ApTransactionID)) AS ApTransactionID FROM APTransactionDetails "
            historyQry += " WHERE PayeeID='" & fp_SqlText(vendorID.Trim) & "' AND TransactionType = " & 0 & " and VendorBillID IS NULL GROUP BY APTRansactionid ORDER BY VendorBillID, BillDate;"

            ' Status is an empty placeholder that the detail loop below fills.
            POQry = "SELECT POID, PONumber, ClientID, PODate, IsInActive, '' AS Status FROM PurchaseOrder WHERE "

            POQry += " VendorID='" & fp_SqlText(vendorID.Trim) & "' ORDER BY PODate"

            Dim PageSize As Int32 = 1000

            ' Only the first load does the PO status, bill status and total work. A postback only
            ' re-reads the history query.
            If Not Me.Page.IsPostBack Then
                dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), historyQry, PageNumber, PageSize, 15, False)
                PO = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), POQry, PageNumber, PageSize, 15, False)
                dt.Columns("Status").DefaultValue = ""
                dt.Columns("Amount").DefaultValue = 0
                ' PO amount is not stored on the header, so a column is added and filled by
                ' summing detail line amounts.
                PO.Columns.Add("Amount", GetType(Decimal))
                PO.Columns("Amount").DefaultValue = 0
                'Update the POs with their status by matching the ordered units with the received units
                Dim ds As New DataSet
                ' Loads every PO detail line with its line amount (Units * Rate). Rows are matched
                ' to POs in memory by POID rather than filtered in the query.
                POQry = "SELECT PODetailID, POID, Units, Rate, (Units * Rate) AS Amount FROM PurchaseOrderDetail"
                Dim da As New OleDb.OleDbDataAdapter(POQry, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                da.Fill(ds, "PurchaseOrderDetail")
                ' Sums received units per detail line, so each detail line has at most one
                ' received row.
                POQry = "SELECT PODetailID "
                POQry += ", SUM(UnitsReceived) AS UnitsReceived FROM PurchaseOrderReceived GROUP BY PODetailID"
                Dim da2 As New OleDb.OleDbDataAdapter(POQry, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                da2.Fill(ds, "PurchaseOrderReceived")
                ' The status is folded across a PO's detail lines. A received line sets Closed
                ' when ordered units are at or below received units, else Partial Received. An
                ' unreceived line turns Closed into Partial Received, keeps Partial Received, and
                ' otherwise sets Open. Example: line A ordered 10, received 10 gives Closed; then
                ' line B with no receipt gives Partial Received.
                For Each dr As DataRow In PO.Rows
                    Dim drDetails As DataRow
                    ' POID is quoted, so the DataTable filter compares it as text.
                    Dim match() As DataRow = ds.Tables("PurchaseOrderDetail").Select("POID='" & dr("POID").ToString & "'")
                    For Each drDetails In match
                        Dim drReceived() As DataRow = ds.Tables("PurchaseOrderReceived").Select("PODetailID='" & drDetails("PODetailID").ToString.Trim & "'")
                        If drReceived.Length = 0 Then
                            If dr("Status").ToString = "Closed" Then
                                dr("Status") = "Partial Received"
                            Else
                                If dr("Status").ToString <> "Partial Received" Then
                                    dr("Status") = "Open"
                                End If

                            End If
                        Else
                            ' Column 2 of the detail query is Units; column 1 of the received row
                            ' is the summed UnitsReceived.
                            If Double.Parse(drDetails(2).ToString) <= Double.Parse(drReceived(0)(1).ToString) Then
                                dr("Status") = "Closed"
                            Else
                                dr("Status") = "Partial Received"
                            End If
                        End If
                        ' The added column starts as DBNull, so the first detail line sets it to 0
                        ' before adding its amount.
                        If dr("Amount") Is DBNull.Value Then dr("Amount") = 0
                        dr("Amount") = Double.Parse(dr("Amount").ToString) + Double.Parse(drDetails("Amount").ToString)

                        If dr("IsInActive") Is DBNull.Value Then dr("IsInActive") = 0

                    Next
                    ' A PO with no detail lines never gets a status in the loop, so it is shown as
                    ' Open.
                    If dr("Status") Is DBNull.Value Or dr("Status").ToString.Trim = "" Then dr("Status") = "Open"

                Next
                'Calculating total PO Amount
                For i As Int32 = 0 To PO.Rows.Count - 1
                    ' The PO total adds each PO's summed line amount into Session.
                    Session("TotPOAmt") += PO.Rows(i).Item("Amount")
                Next
                'Update the history bill status from the billing status of the time and expense entries of each vendor bill

                Dim dtPaid As DataTable = New DataTable
                Dim strQuery As String
                Dim BilledStatusMin As String
                Dim BilledStatusMax As String
                Try

                    ' Each bill row's status and amount are replaced from its time-expense entries
                    ' and its AP transaction. Any exception in this loop leaves the remaining rows
                    ' with their 'Not Billed' and 0 defaults.
                    For Each dr As DataRow In dt.Rows

                        ' Payment, credit, discount and check rows keep the values they came with;
                        ' only bill rows are looked up.
                        If (dr("Status") <> "Payment" And dr("Status") <> "Credit Used" And dr("Status") <> "Discount" And dr("Status") <> "Check") Then


                            If Not String.IsNullOrEmpty(dr("VendorBillID").ToString) Then

                                ' The derived table Ven takes the lowest and highest TEBillStatus
                                ' of the time-expense entries on this one bill. It is joined to
                                ' the bill's AP detail lines and their header, and the WHERE keeps
                                ' only header type 6 with detail type 20. A bill without such a
                                ' transaction returns no row and stays unchanged.
                                strQuery = " SELECT	" & _
                                                 "MIN(Ven.BS_MIN) AS BS_MIN,	" & _
                                                 "Max(Ven.BS_MAX) AS BS_MAX,	" & _
                                                 "Max(AP.TransactionAmount) AS Amount	 " & _
                                              "FROM "
                                strQuery += " ((( VendorBill LEFT JOIN (  SELECT "
                                strQuery += " MIN(TimeExpense.TEBillStatus) AS BS_MIN,	MAX(TimeExpense.TEBillStatus) AS BS_MAX,"
                                ' SQL Server compares the id as quoted text after converting it to
                                ' nvarchar; Jet needs a {guid {...}} literal instead.
                                If Session("gs_DataProvider").ToUpper() = "SQL" Then
                                    strQuery = strQuery & "	Max(Convert(nvarchar(max),TimeExpense.VendorBillID)) as VendorBillID FROM TimeExpense Where VendorBillID ='" & fp_SqlText(dr("VendorBillID").ToString) & "') AS Ven "
                                Else
                                    strQuery = strQuery & "	Max(TimeExpense.VendorBillID) as VendorBillID FROM TimeExpense Where VendorBillID = {guid {" & dr("VendorBillID").ToString & "}}) AS Ven "
                                End If

                                strQuery += " ON VendorBill.VendorBillID = Ven.VendorBillID) " & _
                                                    "LEFT JOIN ApTransactionDetails APTD" & _
                                                    "	ON VendorBill.VendorBillID = APTD.VendorBillID) " & _
                                                    "LEFT JOIN APTransactionTable AP" & _
                                                    "	ON APTD.APTransactionID = AP.APTransactionID) "
                                strQuery = strQuery & " WHERE AP.TransactionType = " & 6 & " AND APTD.TransactionType = " & 20 & " "

                                If Session("gs_DataProvider").ToUpper() = "SQL" Then
                                    strQuery = strQuery & "AND VendorBill.VendorBillID ='" & fp_SqlText(dr("VendorBillID").ToString) & "'"
                                Else
                                    strQuery = strQuery & "AND VendorBill.VendorBillID ={guid {" & dr("VendorBillID").ToString & "}}"
                                End If

                                dtPaid = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), strQuery, True)

                            Else
                                dtPaid = Nothing
                            End If

                            If Not dtPaid Is Nothing Then
                                If dtPaid.Rows.Count > 0 Then
                                    ' Concatenating "" turns a DBNull status into an empty string,
                                    ' so the comparisons below cannot fail on nulls.
                                    BilledStatusMin = dtPaid.Rows(0).Item("BS_MIN") & ""
                                    BilledStatusMax = dtPaid.Rows(0).Item("BS_MAX") & ""

                                    ' The mapping depends on text order, where 'N' sorts before
                                    ' 'P'. Entries marked N and P give MIN N and MAX P, so the
                                    ' bill is Partially Billed. All P gives Billed. All N, or any
                                    ' other combination such as no entries at all, gives Not
                                    ' Billed.
                                    If BilledStatusMin = "N" AndAlso BilledStatusMax = "P" Then
                                        dr("Status") = "Partially Billed"
                                    ElseIf BilledStatusMin = "P" AndAlso BilledStatusMax = "P" Then
                                        dr("Status") = "Billed"
                                    ElseIf BilledStatusMin = "N" AndAlso BilledStatusMax = "N" Then
                                        dr("Status") = "Not Billed"
                                    Else
                                        dr("Status") = "Not Billed"
                                    End If
                                    ' The bill amount becomes the AP header's TransactionAmount.
                                    dr("Amount") = Double.Parse(dtPaid.Rows(0).Item("Amount"))

                                End If
                            End If

                        End If

                    Next
                Catch ex As Exception

                End Try


                ' Bill amounts are positive and every movement is negative, so the total is net.
                ' Example: a bill of 500 with a 200 payment gives 500 + (-200) = 300. Null amounts
                ' are skipped.
                For i As Int32 = 0 To dt.Rows.Count - 1
                    If IsDBNull(dt.Rows(i).Item("Amount")) = True Then

                    Else
                        Session("TotAmt") += dt.Rows(i).Item("Amount")
                    End If
                Next
            Else
                dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), historyQry, PageNumber, PageSize, 10, False)
            End If

            ' These Session tables are what the sort handlers re-sort, so they must be stored
            ' before binding.
            Session("VH") = dt

            grdVendorHistory.DataSource = dt
            grdVendorHistory.DataBind()

            Session("PO") = PO
            grdPO.DataSource = PO
            grdPO.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Bill rows open the vendor bill page for that bill. Payment and check rows open the
    ''' write-checks page, but only when a check exists for their AP transaction. Credit Used and
    ''' Discount rows get no script.
    ''' </summary>
    Protected Sub grdVendorHistory_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
    Handles grdVendorHistory.ItemDataBound
        Dim lstrAPTransactionID As String
        Dim lstrVendorBillRef As String
        Dim lstrAcctRef As String
        Dim lstrQuery As String


        ' Header and footer rows get no script.
        If (e.Item.ItemType = ListItemType.Item Or ListItemType.EditItem) And e.Item.ItemType <> ListItemType.Footer And e.Item.ItemType <> ListItemType.Header Then
            With e.Item.Cells
                If .Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text <> "Payment" And .Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text <> "Credit Used" And .Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text <> "Discount" And .Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text <> "Check" Then

                    ' The sixth cell's text is passed as the bill id in the query string.
                    e.Item.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../VendorBills/frmVendorBills.aspx?VBcaldFrm=VH&VendorBillIDFrmOtherScreen=" _
                    & e.Item.Cells(5).Text & "','VendorBills','status=0,top=200,left=50,toolbar=0,width=955,height=600,scrollbars=1,resizable=0');Nwnd.focus();")
                    e.Item.Attributes.Add("onmouseover", "this.style.cursor='hand'")
                    e.Item.ToolTip = "Open " & Session("VNDRCustonLabel") & " Bill"

                ElseIf e.Item.Cells.Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text = "Payment" OrElse e.Item.Cells.Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text = "Check" Then

                    ' The AP transaction id is read from the cell under the "APTransactionID"
                    ' header.
                    lstrAPTransactionID = e.Item.Cells.Item(gp_GetCellIndex(grdVendorHistory, "APTransactionID")).Text.ToString
                    lstrQuery = "SELECT CheckID FROM CheckDetails "
                    If Session("gs_DataProvider").ToUpper() = "SQL" Then
                        lstrQuery &= "WHERE APTransactionID = '" & fp_SqlText(lstrAPTransactionID) & "';"
                    Else
                        lstrQuery &= "WHERE APTransactionID = {guid {" & lstrAPTransactionID & "}};"
                    End If
                    ' An empty result means no check references this transaction, and the row is
                    ' left without a double-click action.
                    lstrVendorBillRef = gf_ExecuteQueryScalar(lstrQuery, Session("cnGlobal"))
                    If lstrVendorBillRef <> "" Then     ' AP cash payment on receipt
                        lstrQuery = "SELECT CreditAccountID FROM APTransactionDetails "
                        If Session("gs_DataProvider").ToUpper() = "SQL" Then
                            lstrQuery &= "WHERE APTransactionID = '" & fp_SqlText(lstrAPTransactionID) & "' AND CreditAccountID IS NOT NULL;"
                        Else    'ACCESS
                            lstrQuery &= "WHERE APTransactionID = {guid {" & lstrAPTransactionID & "}} AND CreditAccountID IS NOT NULL;"
                        End If
                        lstrAcctRef = gf_ExecuteQueryScalar(lstrQuery, Session("cnGlobal"))
                        ' Check rows open the register view (pRegister=true) and payment rows open
                        ' with FromPayVB=true. Both pass the check id, and the seventh cell as
                        ' both apTransID and vendorBillID. Values are escaped with
                        ' EscapeDataString so they stay intact inside the query string.
                        If .Item(gp_GetCellIndex(grdVendorHistory, "Status")).Text = "Check" Then
                            e.Item.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../AccountsPayable/Writechecks.aspx?pRegister=true&checkID=" _
                            & System.Uri.EscapeDataString(lstrVendorBillRef) & "&apTransID=" & System.Uri.EscapeDataString(e.Item.Cells(6).Text) & "&vendorBillID=" & System.Uri.EscapeDataString(e.Item.Cells(6).Text) _
                            & "&isSytem=0" _
                            & "','WriteChecks','status=0,top=200,left=50,toolbar=0,width=1020,height=700,scrollbars=1,resizable=0');Nwnd.focus();")
                        Else
                            e.Item.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../AccountsPayable/Writechecks.aspx?FromPayVB=true&checkID=" _
                           & System.Uri.EscapeDataString(lstrVendorBillRef) & "&apTransID=" & System.Uri.EscapeDataString(e.Item.Cells(6).Text) & "&vendorBillID=" & System.Uri.EscapeDataString(e.Item.Cells(6).Text) _
                           & "&isSytem=0" _
                           & "','WriteChecks','status=0,top=200,left=50,toolbar=0,width=1020,height=700,scrollbars=1,resizable=0');Nwnd.focus();")
                        End If
                        e.Item.Attributes.Add("onmouseover", "this.style.cursor='hand'")
                        ' The tooltip uses the check caption from Session("CMainCheck").
                        e.Item.ToolTip = "Open  Write " + Session("CMainCheck") + "s"

                    End If
                End If
            End With
        End If

    End Sub


    Protected Sub grdPO_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
    Handles grdPO.ItemDataBound

        If (e.Item.ItemType = ListItemType.Item Or ListItemType.EditItem) And e.Item.ItemType <> ListItemType.Footer And e.Item.ItemType <> ListItemType.Header Then
            ' The seventh cell is sent as the POID and the first cell as the PO number.
            e.Item.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../PurchaseOrder/PurchaseOrder.aspx?POcaldFrom=PH&POID=" & e.Item.Cells(6).Text & "&PONumberFrmVendorHistory=" & e.Item.Cells(0).Text & "','ReceiveItems','status=0,top=200,left=50,toolbar=0,width=955,height=600,scrollbars=1,resizable=0');Nwnd.focus();")
            e.Item.Attributes.Add("onmouseover", "this.style.cursor='hand'")
            e.Item.ToolTip = "Open " & Session("PurchaseOrder_CustomLabel") & ""
        End If

    End Sub

    ''' <summary>
    ''' Runs once on the first load. It stores the table in Session("Credit") for sorting and the
    ''' amount total in a hidden field for later postbacks.
    ''' </summary>
    Private Sub fp_FillCredits()
        ' Gets the vendor credits and the payment discounts of the vendor.
        ' Both queries are merged in a subquery and the combined result set is ordered by date.
        Dim dtCredits As DataTable
        Dim l_strSQL As String
        Dim lstrAmount As String
        Dim ldblAmount As Double
        Dim lintCount As Integer
        Try

            ' Builds a null-safe amount expression so credits with no usage rows sum to 0 instead
            ' of NULL.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                lstrAmount = "IIF(ISNULL(Amount),0,Amount)"
            Else    'SQL
                lstrAmount = "ISNULL(Amount,0)"
            End If

            l_strSQL = "Select * From ( "
            l_strSQL += "SELECT MAX(Ref) AS [Ref],"
            l_strSQL += "MAX(AP.TransactionDate) AS [Date],"
            l_strSQL += "MAX(TransactionAmount) AS [Amount],"
            ' Used totals the amounts applied from this credit, taken from the left-joined
            ' APCreditUsed rows.
            l_strSQL += "SUM(" & lstrAmount & ")" & " AS [Used],"
            l_strSQL += "MAX(TransactionType) AS [TransactionType],"
            If Session("gs_DataProvider").ToUpper() = "JET" Then
                l_strSQL += "MAX(APTransactionID) AS [APID], "
                l_strSQL += "SWITCH(SUM(TransactionAmount) - SUM(" & lstrAmount & ") = MAX(TransactionAmount),"
                l_strSQL += "'Not Used',"
                l_strSQL += "MAX(TransactionAmount) - SUM(" & lstrAmount & ") <= 0,'Fully Used',"
                l_strSQL += "MAX(TransactionAmount) - SUM(" & lstrAmount & ") > 0,'Partially Used') AS [Status] "
            Else
                ' On SQL Server the id is cast to text, and the grouping on APTransactionID keeps
                ' it as one value per row.
                l_strSQL += "CAST(APTransactionID AS VARCHAR(100)) AS [APID],"
                ' Remaining is the amount minus the used total. Example: credit 100, used 0 gives
                ' 100, equal to the amount, so Not Used. Used 40 gives 60 > 0, so Partially Used.
                ' Used 100 gives 0, so Fully Used.
                l_strSQL += "CASE "
                l_strSQL += " WHEN MAX(TransactionAmount) - SUM(" & lstrAmount & ")=MAX(TransactionAmount) THEN 'Not Used' "
                l_strSQL += "WHEN MAX(TransactionAmount) - SUM(" & lstrAmount & ") <= 0 THEN 'Fully Used' "
                l_strSQL += "WHEN MAX(TransactionAmount) - SUM(" & lstrAmount & ") > 0 THEN 'Partially Used' "
                l_strSQL += "END AS [Status] "
            End If
            l_strSQL += "FROM APTransactionTable AP "
            ' The LEFT JOIN keeps credits that were never applied. The header repeats once per
            ' usage row, so MAX keeps the credit amount from multiplying while SUM totals the
            ' usage.
            l_strSQL += "LEFT JOIN APCreditUsed CU ON AP.APTransactionID=CU.BillCreditTransactionID "
            ' Only type-7 transactions whose payee is this vendor are included.
            l_strSQL += "WHERE TransactionType=7 AND PayeeID='" & fp_SqlText(Session("VendorID")) & "' "
            l_strSQL += "GROUP BY APTransactionID"
            l_strSQL += " UNION ALL "
            ' The second part uses the same column layout so the UNION lines up, and takes its
            ' Amount from the detail line's debit.
            l_strSQL += " SELECT	MAX(Ref) AS [Ref],	MAX(APTD.TransactionDate) AS [Date],  " 'AP payment discount
            l_strSQL += IIf(Session("gs_DataProvider").ToUpper() = "SQL", "MAX(ISNULL(DebitAmount,0))", "MAX(IIF(ISNULL(DebitAmount),0,DebitAmount))") & "  AS [Amount], "
            l_strSQL += IIf(Session("gs_DataProvider").ToUpper() = "SQL", " SUM(ISNULL(Amount, 0)) ", " SUM(IIF(ISNULL(Amount),0,Amount))") & " AS [Used], "
            l_strSQL += "MAX(TransactionType) AS [TransactionType],"
            If Session("gs_DataProvider").ToUpper() = "JET" Then
                l_strSQL += "MAX(APTransactionID) AS [APID], "
                ' Jet's SWITCH picks the first true condition, in the same order as the SQL CASE.
                l_strSQL += "SWITCH(SUM(DebitAmount) - SUM(" & lstrAmount & ") = MAX(DebitAmount),"
                l_strSQL += "'Not Used',"
                l_strSQL += "MAX(DebitAmount) - SUM(" & lstrAmount & ") <= 0,'Fully Used',"
                l_strSQL += "MAX(DebitAmount) - SUM(" & lstrAmount & ") > 0,'Partially Used') AS [Status] "
            Else
                l_strSQL += "CAST(APTransactionID AS VARCHAR(100)) AS [APID],"
                l_strSQL += "CASE "
                l_strSQL += " WHEN MAX(DebitAmount) - SUM(" & lstrAmount & ")=MAX(DebitAmount) THEN 'Not Used' "
                l_strSQL += "WHEN MAX(DebitAmount) - SUM(" & lstrAmount & ") <= 0 THEN 'Fully Used' "
                l_strSQL += "WHEN MAX(DebitAmount) - SUM(" & lstrAmount & ") > 0 THEN 'Partially Used' "
                l_strSQL += "END AS [Status] "
            End If

            l_strSQL += " FROM APTransactionDetails APTD LEFT JOIN APCreditUsed CU	ON APTD.APTransactionID = CU.BillCreditTransactionID "
            ' Keeps type-0 detail lines where the vendor is both the line's account (line type 0)
            ' and the payee, posted to the account in ccAPAccount.
            l_strSQL += " WHERE APTD.TransactionType = " & 0 & " AND AccountLineID = '" & fp_SqlText(Session("VendorID")) &
            "' AND APTD.ThisAccountID = '" & ccAPAccount & "' AND AccountLineIDType = 0 AND PayeeID = '" & fp_SqlText(Session("VendorID")) & "'  "
            ' Only lines with a positive debit count, with a null debit treated as 0.
            l_strSQL += " AND " & IIf(Session("gs_DataProvider").ToUpper = "SQL", "ISNULL(APTD.DebitAmount,0) > 0 ", "IIF(ISNULL(APTD.DebitAmount),0,APTD.DebitAmount) > 0")

            l_strSQL += " GROUP BY APTransactionID "
            ' Wrapping the union in Q lets a single ORDER BY sort the combined rows by date.
            l_strSQL += " ) as Q ORDER BY Q.Date "

            dtCredits = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_strSQL, True)
            Session("Credit") = dtCredits
            gridVendorCredit.DataSource = dtCredits
            gridVendorCredit.DataBind()

            'Calculating total Credits
            ldblAmount = 0
            ' The total adds each row's original Amount, not what remains unused.
            For lintCount = 0 To dtCredits.Rows.Count - 1
                ldblAmount = (ldblAmount) + (dtCredits.Rows(lintCount).Item("Amount"))
            Next

            ' A hidden field keeps the total across postbacks, because this method does not run
            ' again on postback.
            hdnTotalCreditAmount.Value = ldblAmount

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Clicking the same column again flips the order; a new column starts ascending. Example:
    ''' Amount gives ASC, Amount again gives DESC, then BillDate gives ASC. The sort runs on the
    ''' Session copy of the table through a DataView, so the database is not queried again.
    ''' </summary>
    Private Sub grdVendorHistory_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grdVendorHistory.SortCommand
        Dim l_strSortList As String = ""
        Dim dv As DataView = Nothing

        Try

            If Session("SortVHField") = e.SortExpression.ToString Then
                If Session("SortVHOrder") = "ASC" Then
                    l_strSortList = e.SortExpression.ToString & " DESC"
                    Session("SortVHOrder") = "DESC"
                Else
                    l_strSortList = e.SortExpression.ToString & " ASC"
                    Session("SortVHOrder") = "ASC"
                End If
            Else
                l_strSortList = e.SortExpression.ToString & " ASC"
                Session("SortVHOrder") = "ASC"
            End If

            ''Sort the dv and fill the grid
            dv = New DataView(Session("VH"))
            dv.Sort = l_strSortList
            grdVendorHistory.DataSource = dv
            grdVendorHistory.DataBind()

            ' The field is saved after binding, so the next click is compared with this one.
            Session("SortVHField") = e.SortExpression.ToString

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same toggle scheme as the history grid, using the PO sort keys and Session("PO").
    ''' </summary>
    Private Sub grdPO_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grdPO.SortCommand
        Dim l_strSortList As String = ""
        Dim dv As DataView = Nothing

        Try

            If Session("SortPOField") = e.SortExpression.ToString Then
                If Session("SortPOOrder") = "ASC" Then
                    l_strSortList = e.SortExpression.ToString & " DESC"
                    Session("SortPOOrder") = "DESC"
                Else
                    l_strSortList = e.SortExpression.ToString & " ASC"
                    Session("SortPOOrder") = "ASC"
                End If
            Else
                l_strSortList = e.SortExpression.ToString & " ASC"
                Session("SortPOOrder") = "ASC"
            End If

            ''Sort the dv and fill the grid
            dv = New DataView(Session("PO"))
            dv.Sort = l_strSortList
            grdPO.DataSource = dv
            grdPO.DataBind()

            Session("SortPOField") = e.SortExpression.ToString

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When the seventh cell reads 0, the journal parent entry of the transaction is checked for a
    ''' credit account. The row opens the write-checks page only when one is found. Any other row
    ''' opens the enter-credits page. The sixth cell is passed as the AP transaction id in both
    ''' cases.
    ''' </summary>
    Private Sub gridVendorCredit_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridVendorCredit.ItemDataBound

        Dim lstr As String
        Dim strRefID As String = ""

        If (e.Item.ItemType = ListItemType.Item Or ListItemType.EditItem) And e.Item.ItemType <> ListItemType.Footer And e.Item.ItemType <> ListItemType.Header Then
            If e.Item.Cells(6).Text.ToString() = 0 Then
                ' The id is quoted for SQL Server and written as a {guid {...}} literal for Jet.
                lstr = "SELECT ad.CreditAccountID FROM APTransactionDetails ad WHERE ad.ApTransactionID=" & IIf(Session("gs_DataProvider").ToUpper() = "SQL", "'" & fp_SqlText(Convert.ToString(e.Item.Cells(5).Text)) & "'", "{guid {" & Convert.ToString(e.Item.Cells(5).Text) & "}}") & " AND ad.TransactionType=" & TransactionType.JRNL_PARENT_ENTRY
                strRefID = gf_ExecuteQueryScalar(lstr, Session("cnGlobal"))

                If Not (String.IsNullOrEmpty(strRefID)) Then
                    e.Item.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../AccountsPayable/WriteChecks.aspx?&pRegister=true&apTransID=" _
                  & e.Item.Cells(5).Text & "' ,'EnterCredits','status=0,top=200,left=50,toolbar=0,width=955,height=600,scrollbars=1,resizable=0');Nwnd.focus();")
                    e.Item.Attributes.Add("onmouseover", "this.style.cursor='hand'")

                    e.Item.ToolTip = "Open Check"
                End If
            Else
                e.Item.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../AccountsPayable/EnterCredits.aspx?&pRegister=true&apTransID=" _
              & e.Item.Cells(5).Text & "' ,'EnterCredits','status=0,top=200,left=50,toolbar=0,width=955,height=600,scrollbars=1,resizable=0');Nwnd.focus();")
                e.Item.Attributes.Add("onmouseover", "this.style.cursor='hand'")

                e.Item.ToolTip = "Open Credits"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same toggle scheme as the other grids, using the credit sort keys and Session("Credit").
    ''' </summary>
    Private Sub gridVendorCredit_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridVendorCredit.SortCommand
        Dim l_strSortList As String = ""
        Dim dv As DataView = Nothing

        Try

            If Session("SortCreditField") = e.SortExpression.ToString Then
                If Session("SortCreditOrder") = "ASC" Then
                    l_strSortList = e.SortExpression.ToString & " DESC"
                    Session("SortCreditOrder") = "DESC"
                Else
                    l_strSortList = e.SortExpression.ToString & " ASC"
                    Session("SortCreditOrder") = "ASC"
                End If
            Else
                l_strSortList = e.SortExpression.ToString & " ASC"
                Session("SortCreditOrder") = "ASC"
            End If

            ''Sort the dv and fill the grid
            dv = New DataView(Session("Credit"))
            dv.Sort = l_strSortList
            gridVendorCredit.DataSource = dv
            gridVendorCredit.DataBind()

            Session("SortCreditField") = e.SortExpression.ToString

        Catch ex As Exception

        End Try

    End Sub

    ' Doubles the single quotes of a value that is placed inside a quoted SQL literal.
    Private Function fp_SqlText(ByVal value As Object) As String
        ' Concatenating with "" turns Nothing into an empty string. Each quote is then doubled,
        ' for example A'B becomes A''B, so the value stays inside its SQL literal.
        Return Replace("" & value, "'", "''")
    End Function
#End Region

End Class
