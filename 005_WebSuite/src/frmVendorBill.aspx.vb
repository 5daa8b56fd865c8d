' Serves the previous-bills tab of the vendor bill page. It builds one grouped SQL query, in Jet
' or SQL Server syntax depending on the session's data provider, returning each non-system vendor
' bill with its payment credit total, linked purchase order and paid amount. The result is
' filtered and sorted in a DataView, paged into gridPreviousVBs, and each row then gets an
' approval-status icon. Tab handlers switch panels and toolbar state between the grid and the
' general tab. Selecting a row loads that bill into the form through txtBillNo, and paging reruns
' the fill with the new page index.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Microsoft
Imports WebChart
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports BQTimeLock2017Netx64
Imports Microsoft.Exchange.WebServices.Data
Imports ION.Ops


Partial Public Class frmVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Builds the statement in four blocks: VendorBill columns, then left joins to the APTD credit
    ''' subquery, the PD purchase-order subquery and the Paymentdetail payments subquery. Non-key
    ''' values are wrapped in MAX or SUM because the whole statement ends in a GROUP BY. pfind
    ''' filters rows in memory and is not sent to the database.
    ''' </summary>
    Public Sub fp_fillGridPreviousVendorBill(Optional ByVal PageNumber As Integer = 0, Optional ByVal pfind As String = "", Optional ByVal pPageSize As Integer = 10)
        Dim Decimals As String
        Try

            Dim strSQLstatement As String
            Dim filterString As String
            ' On the Jet path this becomes the FORMAT pattern for credit amounts, with any comma
            ' turned into a dot first.
            Decimals = CStr(Session("NumberFormat")).Replace(",", ".")

            strSQLstatement = "SELECT VendorBill.VendorBillID, VendorBill.BillNumber, VendorBill.BillDate, VendorBill.VendorID, VendorBill.BillDueDate, VendorBill.BillRef, VendorBill.LastUpdated, VendorBill.QBLinkID, VendorBill.SBALinkID, VendorBill.PTLinkID, VendorBill.MYOBLinkID, VendorBill.HasLinkedFiles, VendorBill.ApprovalStatus, VendorBill.SubmittedBy, VendorBill.ApprovedBy"

            ' Jet has no CASE, so IIF, ISNULL and SWITCH are used. Linked is 1 when any of the
            ' four link IDs is set and 0 only when all four are null.
            If UCase(Session("gs_DataProvider")) = "JET" Then

                strSQLstatement = strSQLstatement & ",MAX(CSTR(IIF(ISNULL(VendorBill.BillMemo),'',VendorBill.BillMemo))) AS BillMemo, MAX(SWITCH(Not (VendorBill.QBLinkID Is Null AND VendorBill.ptlinkid Is Null AND  VendorBill.MYOBLinkID Is Null AND VendorBill.SBAlinkID Is Null),1, (VendorBill.QBLinkID Is Null AND VendorBill.ptlinkid Is Null AND  VendorBill.MYOBLinkID Is Null AND VendorBill.SBAlinkID Is Null),0)) AS Linked "
                strSQLstatement = strSQLstatement & ",MAX( Cstr(IIF(ISNULL(PD.POID),'',PD.POID)))  AS POID"

                strSQLstatement = strSQLstatement & " ,SUM(FORMAT(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount),'" & Decimals & "'))  "
                strSQLstatement = strSQLstatement & " AS VBAmount "
            Else
                ' The SQL Server path computes the same columns with CONVERT and CASE. The memo
                ' and POID are converted to VARCHAR(MAX) before MAX so they aggregate as strings.
                strSQLstatement = strSQLstatement & ",MAX(CONVERT(VARCHAR(MAX),VendorBill.BillMemo)) AS BillMemo, Linked = MAX(CASE WHEN VendorBill.QBLinkID IS NULL AND VendorBill.ptlinkid Is Null AND  VendorBill.MYOBLinkID Is Null AND VendorBill.SBAlinkID Is Null THEN 0 ELSE 1 END) "
                strSQLstatement = strSQLstatement & ",MAX(CONVERT(VARCHAR(MAX),PD.POID)) AS POID"
                ' Each credit line is rounded to the session's decimal places before summing, so
                ' VBAmount is a sum of rounded values.
                strSQLstatement += " ,SUM(ROUND(ISNULL(APTD.CreditAmount,0)," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) "
                strSQLstatement = strSQLstatement & " AS VBAmount "
            End If

            strSQLstatement = strSQLstatement & ",MAX(PD.PONumber) AS PONumber "
            ' These Paymentdetail columns are not aggregated, which is why they also appear in the
            ' GROUP BY.
            strSQLstatement = strSQLstatement & ",Paymentdetail.PaidAmount AS PaidAmount,Paymentdetail.PaymentDate AS PaymentDate "
            ' Jet needs each extra join nested in parentheses. The two opened here are closed
            ' after the APTD join and after the PD join.
            strSQLstatement = strSQLstatement & " FROM ((VendorBill "

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' APTD yields one row per bill: details of transaction type 20 under AP headers of
                ' the payment-made type, with CreditAmount summed per VendorBillID.
                strSQLstatement = strSQLstatement & " LEFT JOIN ( SELECT Max( Convert(NVARCHAR(Max), APTD.VendorBillID)) as VendorBillID  "
            Else
                strSQLstatement = strSQLstatement & " LEFT JOIN ( SELECT 	MAX(CSTR(IIF(ISNULL(APTD.VendorBillID),'',APTD.VendorBillID))) AS VendorBillID "
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQLstatement += " ,SUM(ROUND(ISNULL(APTD.CreditAmount,0)," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as CreditAmount  "
            Else
                strSQLstatement = strSQLstatement & " ,SUM(FORMAT(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount),'" & Decimals & "')) AS CreditAmount "
            End If
            strSQLstatement = strSQLstatement & " FROM APTransactionTable AP INNER JOIN APTransactionDetails APTD On	AP.APTransactionID = APTD.ApTransactionID  "
            strSQLstatement = strSQLstatement & " WHERE AP.TransactionType = " & enumBankTransType.enPaymentMade & " AND APTD.TransactionType = " & 20 & " GROUP BY APTD.VendorBillID ) APTD "
            strSQLstatement = strSQLstatement & " ON VendorBill.VendorBillID = APTD.VendorBillID "
            strSQLstatement = strSQLstatement & ")"
            ' PD works in two levels. PoTemp has one row per bill and purchase order. The outer
            ' group then counts rows per bill, and more than one gives the text 'Multiple PO
            ' Linked' with a null POID. For example, receipts from two POs on one bill give two
            ' PoTemp rows, a count of 2, and that text.
            strSQLstatement = strSQLstatement & " LEFT JOIN (SELECT PoTemp.VendorBillID "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQLstatement = strSQLstatement & " ,CASE WHEN Count(*)>1 THEN 'Multiple PO Linked' ELSE MAX(PoTemp.PONumber) END AS PONumber "
                strSQLstatement = strSQLstatement & " ,CASE WHEN Count(*)>1 THEN NULL ELSE MAX(CONVERT(VARCHAR(MAX),PoTemp.POID))END AS POID "
            Else
                strSQLstatement = strSQLstatement & " ,IIF ( Count(*)>1 ,'Multiple PO Linked' , MAX(PoTemp.PONumber) ) AS PONumber "
                strSQLstatement = strSQLstatement & " ,IIF ( Count(PoTemp.POID)>1 ,Null ,  MAX(CSTR(PoTemp.POID)))  AS POID "
            End If
            strSQLstatement = strSQLstatement & " FROM (SELECT POR.VendorBillID,MAX(PONumber) as PONumber,"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQLstatement = strSQLstatement & " MAX(Convert(varchar(max),PO.POID)) AS POID   "
            Else
                strSQLstatement = strSQLstatement & " MAX(Cstr(PO.POID)) AS POID   "
            End If
            strSQLstatement = strSQLstatement & " FROM (PurchaseOrderReceived POR "
            strSQLstatement = strSQLstatement & " LEFT JOIN PurchaseOrderDetail  POD  ON  POR.PODetailID=POD.PODetailID)"
            strSQLstatement = strSQLstatement & " LEFT JOIN PurchaseOrder  PO  ON  PO.POID=POD.POID Group By POR.VendorBillID,PO.POID ) PoTemp  Group By PoTemp.VendorBillID) PD ON PD.VendorBillID=VendorBill.VendorBillID) "

            ' Paymentdetail sums two sources per bill. The first is AP detail DebitAmount,
            ' excluding invoice, debit-note and manual-credit-applied rows. The second is
            ' APCreditUsed amounts. PaymentDate is the latest date found.
            strSQLstatement += " LEFT JOIN (SELECT SUM(Amt) AS PaidAmount, " & IIf(Session("gs_DataProvider").ToUpper() = "SQL", "MAX(Convert(nvarchar(max),Q.VendorBillID)) AS VendorBillID,", "MAX(Q.VendorBillID) AS VendorBillID,") & "	MAX(Q.PaymentDate) AS PaymentDate	"

            strSQLstatement = strSQLstatement & " FROM (SELECT DebitAmount AS Amt,APTransactionDetails.VendorBillID AS VendorBillID,APTransactionDetails.TransactionDate AS PaymentDate "
            strSQLstatement = strSQLstatement & " FROM APTransactionDetails WHERE TransactionType <> " & enumAPTransType.enInvoice & " AND TransactionType <> " & enumAPTransType.enDebitNote & " AND TransactionType <> " & enumAPTransType.enManualCreditApplied & " "
            strSQLstatement = strSQLstatement & " UNION ALL "
            strSQLstatement = strSQLstatement & " SELECT Amount AS Amt,APCreditUsed.VendorBillID AS VendorBillID,	APCreditUsed.TransactionDate AS PaymentDate "
            strSQLstatement = strSQLstatement & " FROM APCreditUsed INNER JOIN VendorBill vb	ON vb.VendorBillID=APCreditUsed.VendorBillID "
            strSQLstatement = strSQLstatement & "  ) Q GROUP BY Q.VendorBillID) Paymentdetail "
            strSQLstatement = strSQLstatement & " ON VendorBill.VendorBillID=Paymentdetail.VendorBillID "

            ' A null IsSystem counts as a user bill. The clause is also stored in Session under
            ' PreviousVBs_WHERE.
            Session("PreviousVBs_WHERE") = " WHERE (VendorBill.IsSystem=0 OR VendorBill.IsSystem IS NULL)"
            strSQLstatement += Session("PreviousVBs_WHERE")
            ' The search text comes from the query string, not from pfind. AddWhereClause extends
            ' a statement that already has a WHERE, so this must run before the GROUP BY is
            ' appended.
            Dim searchString As String = IIf(Request.QueryString("SearchString") Is Nothing, String.Empty, Request.QueryString("SearchString"))
            If searchString <> String.Empty Then
                Dim strwhere As String = strSQLstatement
                Dim SearchObj As New clsSearch.WSSearch(clsSearch.enModule.VendorBill)
                strwhere = SearchObj.AddWhereClause(strwhere, searchString, True)
                strSQLstatement = strwhere
                fp_ShowHideControlsForPreviousVBs()
            End If
            ' Every non-aggregated selected column must be listed here. A new plain column in the
            ' SELECT needs a matching entry, or the grouped query will fail.
            strSQLstatement += " GROUP BY VendorBill.VendorBillID,VendorBill.BillNumber, VendorBill.BillDate, VendorBill.VendorID, VendorBill.BillDueDate, VendorBill.BillRef, VendorBill.LastUpdated, VendorBill.QBLinkID, VendorBill.SBALinkID, VendorBill.PTLinkID, VendorBill.MYOBLinkID, VendorBill.HasLinkedFiles, VendorBill.ApprovalStatus, VendorBill.SubmittedBy, VendorBill.ApprovedBy,VendorBill.TermID,VendorBill.APAccountID,VendorBill.CreatedOn,Paymentdetail.VendorBillID,Paymentdetail.PaymentDate,Paymentdetail.PaidAmount "

            gridPreviousVBs.DataSource = Nothing
            ' The DataView lets pfind filtering and the stored sort run without another database
            ' call.
            Dim TempTable As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQLstatement, True)
            Dim MyView As New DataView(TempTable)
            ' The filter covers only the five listed columns, so pfind cannot match other fields
            ' such as PONumber or the memo.
            filterString = gf_GetDataViewRowFilterString(TempTable, pfind, False, "BillNumber,BillDate,VendorID,BillRef,VBAmount")
            MyView.RowFilter = filterString
            ' The sort string joins the stored field and order, for example "BillDate DESC". It is
            ' skipped when no field is stored.
            If Session("SortPreVBField") <> Nothing Then
                If Session("SortPreVBField") <> "" Then
                    MyView.Sort = Session("SortPreVBField").ToString + " " + Session("SortPreVBOrder")
                End If
            End If
            ' The alert appears only for a non-empty pfind that leaves no rows. An empty grid with
            ' no search text shows nothing.
            If pfind <> "" Then
                If MyView IsNot Nothing AndAlso MyView.Count = 0 Then
                    Dim str As String = ""
                    str = "Your search did not return any results.\n\nApplication only returns results that contain all of the words in your search text. Make sure you have entered the correct text.\nTo display the data without any search criterion, leave the search box blank and click on the Find icon."
                    Alert.Show(str, "", False, "", Page.Title)
                End If
            End If
            gridPreviousVBs.PageSize = pPageSize
            gridPreviousVBs.DataSource = MyView
            ' This clamps the requested page to the last page. With 23 rows and a page size of 10,
            ' (23-1)\10 = 2, so a request for page 5 shows page 2. With 0 rows, (0-1)\10 truncates
            ' to 0, so page 0 is used.
            gridPreviousVBs.CurrentPageIndex = Math.Max(0, Math.Min(PageNumber, (MyView.Count - 1) \ pPageSize))
            gridPreviousVBs.DataBind()

            ' Icons are set after DataBind because the grid items exist only then.
            fp_BindSubmitImages()

        Catch ex As Exception
            ' Any failure, including a bad query, is logged without rethrowing, and the grid keeps
            ' whatever state it reached.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' For each grid row, reads the hidden approval status and shows
    ''' "~/Theme/CustomImages/&lt;status&gt;.png" with a matching tooltip for statuses 0 to 4. A
    ''' missing hidden field counts as "0", and any other value hides the image. Exceptions are
    ''' swallowed, so a failing row stops the loop silently.
    ''' </summary>
    Private Sub fp_BindSubmitImages()
        Dim dgitem As DataGridItem = Nothing
        Dim status As String = ""
        Dim htHoveringText As New Hashtable()
        htHoveringText.Add("0", "Un Submitted")
        htHoveringText.Add("1", "Submitted")
        htHoveringText.Add("2", "Approved")
        htHoveringText.Add("3", "Forwarded")
        htHoveringText.Add("4", "Rejected")
        Try
            For index As Integer = 0 To gridPreviousVBs.Items.Count - 1
                If (gridPreviousVBs.Items.Count = index) Then
                    Exit Sub
                End If
                Dim img As System.Web.UI.WebControls.Image = gridPreviousVBs.Items(index).FindControl("imgSubmit")
                Dim strStatus As String
                If IsNothing(CType(gridPreviousVBs.Items(index).FindControl("HdnApprovalSatusValue"), HiddenField)) Then
                    strStatus = "0"
                Else
                    strStatus = (CType(gridPreviousVBs.Items(index).FindControl("HdnApprovalSatusValue"), HiddenField)).Value
                End If
                Select Case strStatus & ""
                    Case "1", "2", "3", "4", "0"
                        If (img IsNot Nothing) Then
                            img.ImageUrl = "~/Theme/CustomImages/" & strStatus & ".png"
                            img.ToolTip = htHoveringText(strStatus)
                        End If
                    Case Else
                        If img IsNot Nothing Then
                            CType(gridPreviousVBs.Items(index).FindControl("imgSubmit"), System.Web.UI.WebControls.Image).Visible = False
                        End If
                End Select

            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Shows the grid and then disables the web controls in pnlBottom. Close, Help and the rows
    ''' dropdown are enabled, and lnkViewjournal keeps its current state.
    ''' </summary>
    Private Sub lnkEPreviousBillsTab_Click(sender As Object, e As System.EventArgs) Handles lnkEPreviousBillsTab.Click
        fp_ShowHideControlsForPreviousVBs()
        hdnCurrentTab.Value = "lnkEPreviousBillsTab"
        Dim ctl As Control
        For Each ctl In pnlBottom.Controls
            If TypeOf ctl Is WebControl Then
                Dim ctlWebControl As WebControl
                ctlWebControl = ctl
                If ctl.ID.Equals("lnkClose") Or ctl.ID.Equals("lnkHelp") Or ctl.ID.Equals("ddRows") Then
                    ctlWebControl.Enabled = True
                    lnkClose.ToolTip = "Close"
                    lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Vendor_Bills_-_View_Previous_Bills_Tab.htm',false)")
                Else
                    If Not ctl.ID.Equals("lnkViewjournal") Then
                        ctlWebControl.Enabled = False
                    End If
                End If

            End If
        Next
        ' Refills at the grid's current page, with the rows dropdown value as the page size and no
        ' in-memory filter.
        fp_fillGridPreviousVendorBill(gridPreviousVBs.CurrentPageIndex, , ddRows.SelectedItem.Value)
        pnlVBTabs.Visible = False
        SetVisibilityCssStyle(gridVBAccounts, False)
    End Sub
    ''' <summary>
    ''' Hides the bill detail and item areas and shows the grid with its rows picker. The fill
    ''' method also calls this when a query-string search is applied.
    ''' </summary>
    Private Sub fp_ShowHideControlsForPreviousVBs()
        lnkNew.Visible = False
        hdnCurrentTab.Value = "lnkEPreviousBillsTab"
        pnlVBItemDetails.Style.Add("display", "none")
        LblDetails.Style.Add("display", "none")
        hrDetails.Style.Add("display", "none")
        Panel1.Style.Add("display", "none")
        gridVendorBillsItems.Style.Add("display", "none")
        pnlGridPreviousVBs.Style.Add("display", "block")
        SetVisibilityCssStyle(gridVBAccounts, False)
        lblRows.Style.Add("display", "inline-block")
        ddRows.Style.Add("display", "inline-block")
        lnkJournalReport.Enabled = True

    End Sub
    ''' <summary>
    ''' Restores toolbar permissions from session flags. Resetting the selection counter to 0 makes
    ''' the next row selection take the first-time load path. A selected grid row decides whether
    ''' the bill detail or the new/edit layout is shown.
    ''' </summary>
    Private Sub lnkViewGeneralTab_Click(sender As Object, e As System.EventArgs) Handles lnkViewGeneralTab.Click
        hdnCurrentTab.Value = "lnkViewGeneralTab"
        ViewState("CheckPreviousTab_IsClickedFirstTime") = 0
        pnlBottom.Enabled = True
        lnkWorkFlow.Enabled = True
        lnkHelp.Enabled = True
        lnkNew.Enabled = Session("giVB_AllowAddNew")
        lnkNew.Visible = Session("giVB_AllowAddNew")
        lnkTD.Enabled = Session("giVB_AllowImport")
        lnkSubmit.Enabled = Session("giVB_AllowSubmit")
        lblRows.Style.Add("display", "none")
        ddRows.Style.Add("display", "none")
        If gridPreviousVBs.SelectedIndex <> -1 Then
            Panel1.Style.Add("display", "block")
            gridVendorBillsItems.Style.Add("display", "block")
            pnlGridPreviousVBs.Style.Add("display", "none")
            pnlVBTabs.Visible = True
            lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Vendor_Bills_-_View_Previous_Bills_Tab.htm',false)")
        Else
            ' Without a selected row, an open item editor is kept. Otherwise the tabs are shown
            ' only outside new mode.
            If (hdnInnerTabSel.Value = "ItemsEdit") Or (hdnInnerTabSel.Value = "ItemsNew") Then
                fp_VisibleItemPanel(True, "ItemsEdit")
            Else
                If Session("NewMode") = False Then
                    pnlVBTabs.Visible = True
                End If
            End If
            SetVisibilityCssStyle(gridVBAccounts, False)
            pnlGridPreviousVBs.Style.Add("display", "none")
            Panel1.Style.Add("display", "block")
            lnkSave.Enabled = True

            ' When arriving from paying a bill, the form is switched into edit mode for the bill
            ' ID stored in ViewState.
            If ViewState("FromPayVB") = True Then
                CloneEditModeFromPayVB(ViewState("PayVB_VendorBillID"))
            End If
        End If
    End Sub

    Private Sub gridPreviousVBs_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPreviousVBs.Init
        ' Applies the amount decimal format to column 5 before data binding.
        gf_ApplyDecimalFormatterToGridColumn(New Object() {gridPreviousVBs.Columns(5)}, New Object() {"Amount"}, False)
    End Sub

    Private Sub gridPreviousVBs_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridPreviousVBs.ItemCreated
        ' Only the header row gets tooltips. Cells 2 to 4 are the bill number, date and vendor
        ' columns.
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(2).ToolTip = "Vendor Bill Number"
            e.Item.Cells(3).ToolTip = "Vendor Bill Date"
            e.Item.Cells(4).ToolTip = "Vendor ID"
        End If
    End Sub

    Private Sub gridPreviousVBs_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridPreviousVBs.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            ' Cell 8 holds PONumber and cell 9 holds POID. An empty cell renders as &nbsp;, so
            ' that is stripped before the emptiness test. Only a single linked PO gets a click
            ' handler, and the else branch removes any handler left from an earlier binding.
            If e.Item.Cells(8).Text.Replace("&nbsp;", "").Trim <> "" AndAlso e.Item.Cells(8).Text <> "Multiple PO Linked" Then
                ' PO number and POID are URL-encoded into the query string, and the parent frame's
                ' pageLoadfromTabs opens the purchase order in the Purchase Orders tab.
                e.Item.Cells(8).Attributes.Add("onclick", "javascript:parent.pageLoadfromTabs('PurchaseOrder/PurchaseOrder.aspx?RedirectedFrom=VendorBill&PONumber=" & HttpUtility.UrlEncode(e.Item.Cells(8).Text) & "&POID=" & HttpUtility.UrlEncode(e.Item.Cells(9).Text) & "','ts_accounting','Purchase Orders','tab_purchaseorder')")
                e.Item.Cells(8).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
                e.Item.Cells(8).ToolTip = "Open Purchase Order"
            Else
                e.Item.Cells(8).Attributes.Remove("onclick")
                e.Item.Cells(8).Attributes.Remove("onMouseOver")
                e.Item.Cells(8).ToolTip = ""
            End If

            ' Runs one scalar query per bound row. It fills cell 12 with the first and last name
            ' of the employee whose EmployeeID equals the row's VendorID cell, with single quotes
            ' doubled for the literal.
            e.Item.Cells(12).Text = gf_ExecuteQueryScalar("SELECT EmpFName + ' ' + EmpLName FROM Employee WHERE EmployeeID='" & e.Item.Cells(gp_GetCellIndex(gridPreviousVBs, "VendorID")).Text.Replace("'", "''") & "';", Session("cnGlobal"))

        End If
    End Sub

    Private Sub gridPreviousVBs_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridPreviousVBs.PageIndexChanged
        ' The index is set before refilling, and the fill clamps it if the new page size leaves
        ' fewer pages.
        gridPreviousVBs.CurrentPageIndex = e.NewPageIndex
        fp_fillGridPreviousVendorBill(e.NewPageIndex, , ddRows.SelectedItem.Value)
    End Sub
    ''' <summary>
    ''' Loads the chosen bill into the general tab. The first selection since the counter was reset
    ''' goes through LnkBtnViewVB_Click, and later ones through txtBillNo_TextChanged. Both paths
    ''' use the bill number from the row's LnkBillNumber link.
    ''' </summary>
    Protected Sub gridPreviousVBs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPreviousVBs.SelectedIndexChanged
        lnkNew.Enabled = Session("giVB_AllowAddNew")
        lnkNew.Visible = Session("giVB_AllowAddNew")
        Session("NewMode") = False
        pnlBottom.Enabled = True
        lnkWorkFlow.Enabled = True
        lnkHelp.Enabled = True
        lblRows.Style.Add("display", "none")
        ddRows.Style.Add("display", "none")
        lnkUpdateVB.Visible = True
        lnkUpdateVB.Enabled = True

        ' An unset ViewState entry counts as 0 here, so the first selection after a reset makes it
        ' 1.
        ViewState("CheckPreviousTab_IsClickedFirstTime") = ViewState("CheckPreviousTab_IsClickedFirstTime") + 1
        If ViewState("CheckPreviousTab_IsClickedFirstTime") = 1 Then
            txtBillNo.Text = CType(gridPreviousVBs.SelectedItem.FindControl("LnkBillNumber"), LinkButton).Text
            ViewState("txtBillNo") = txtBillNo.Text
            LnkBtnViewVB_Click(Nothing, Nothing)
            Panel1.Style.Add("display", "block")
            pnlGridPreviousVBs.Style.Add("display", "none")
        Else
            Panel1.Style.Add("display", "block")
            pnlGridPreviousVBs.Style.Add("display", "none")
            txtBillNo.Text = CType(gridPreviousVBs.SelectedItem.FindControl("LnkBillNumber"), LinkButton).Text
            ViewState("txtBillNo") = txtBillNo.Text
            txtBillNo_TextChanged(Nothing, Nothing)
            lnkNew.Enabled = Session("giVB_AllowAddNew")
        End If

        ' The accounts grid and totals are built from the VendorBillGuidID held in ViewState after
        ' the bill load above.
        fp_fillAccountsGrid(ViewState("VendorBillGuidID"))
        CalcTotalAmount()
        hdnCurrentTab.Value = "lnkViewGeneralTab"
        fp_SetGraceDays()
        pnlVBTabs.Visible = True
        ' For an approved bill (status "2") without the edit-approved permission, Save is left as
        ' is and the update link stays visible. Otherwise Save is enabled and the update link
        ' hidden.
        If Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2" Then
        Else
            lnkSave.Enabled = True
            lnkUpdateVB.Visible = False
        End If
        fp_VisibleItemPanel(False, "ItemsEdit")
    End Sub

End Class
