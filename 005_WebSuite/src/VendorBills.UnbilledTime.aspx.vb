' Lets a vendor bill page pull a vendor's open expense-log rows and time entries into the current
' bill through a popup grid. Opening the popup builds a three-part UNION query, binds it to
' grdFrmTE with paging and caches the table in session. The rest of the form stays disabled until
' the popup closes. Confirming collects the checked rows' GUIDs in the provider's literal syntax,
' reloads those rows and passes system-bill expense rows to the reimbursable import. It then
' stamps each row's VendorBillID with the current bill, refreshes the items grid and writes the
' bill into the AP tables. Session keys carry the provider type, permissions and connection, and
' ViewState carries the current bill id.
#Region "Imports"
Imports System.Math
Imports System.Data
Imports System.Data.OleDb
Imports BQTimeLock2017Netx64
Imports System.Web.UI.WebControls
#End Region

Partial Class frmVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Bottom panel of the form, disabled alongside Panel1 and pnlVBItemDetails while the popup is
    ''' open so that only the popup takes input.
    ''' </summary>
    Protected WithEvents pnlBottom As Panel

#Region " TimeExp, Updated on Oct 06, 2015 for BQ-3208, BQ-2769"

    ''' <summary>
    ''' Opens the import popup. A blank vendor ID leaves the page untouched, since every branch of
    ''' the grid query filters on that ID. The grid is filled before the panel is shown, and the
    ''' other three panels are disabled so the popup acts modally; fp_ClickCloseTE undoes exactly
    ''' these changes.
    ''' </summary>
    Protected Sub lnkTD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkTD.Click
        If txtVendorID.Text.Trim = "" Then Exit Sub
        fp_fillTEGrid()
        pnlfrmTE.Visible = True
        pnlfrmTE.Style.Add("top", "150px")
        Panel1.Enabled = False
        pnlVBItemDetails.Enabled = False
        pnlBottom.Enabled = False
    End Sub

    Protected Sub lnkCloseTE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCloseTE.Click
        fp_ClickCloseTE()
    End Sub

    ''' <summary>
    ''' Hides the popup and re-enables the three panels that lnkTD_Click disabled; it neither
    ''' rebinds nor clears the grid.
    ''' </summary>
    Private Sub fp_ClickCloseTE()
        pnlfrmTE.Visible = False
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        pnlBottom.Enabled = True
    End Sub

    ''' <summary>
    ''' Builds one query of three UNION ALL branches with identical columns so they can share one
    ''' grid, where Type '0' marks expense-log rows and '1' time entries. Any failure is logged and
    ''' the grid keeps its earlier binding.
    ''' </summary>
    Private Sub fp_fillTEGrid()
        Dim dtFromTE As DataTable
        Dim sNumberFormat As String, sSQL As String, sCondition As String, lSelCount As Short
        Try
            ' Commas are turned into dots here; the result is used only by the FORMAT call in the
            ' non-SQL branch below.
            sNumberFormat = CStr(Session("NumberFormat")).Replace(",", ".")
            'BQ-3208, BQ-2769
            sSQL = ""
            sCondition = ""
            sSQL = "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID as ItemID, ExpenseLog.ProjectID as ProjectID, "
            sSQL += "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
            sSQL += "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
            sSQL += "'0' AS Type,ExpenseLog.ELXtra as Xtra "
            sSQL += ",PurchaseTaxRate "
            sSQL += "FROM ExpenseLog "
            ' The AP detail join is added when the session has an AP license or is in evaluation
            ' mode, or when Mode is HOST and the flavor is Enterprise; none of its columns are
            ' selected.
            If If(HttpContext.Current.Session("gb_HasAPLicense") = True OrElse HttpContext.Current.Session("InEvalMode") = True, True, False) Or If(Not Session("Mode") = "HOST" OrElse Not HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise", False, True) Then
                sSQL += " LEFT JOIN APTransactionDetails APD ON ExpenseLog.ELID=APD.ItemRecordID "
            End If
            ' First branch: the vendor's expense-log rows that are on no vendor bill and no AP
            ' transaction, matching the vendor ID against EmployeeID with single quotes doubled.
            sSQL = sSQL & "WHERE ExpenseLog.EmployeeID ='" & txtVendorID.Text.Replace("'", "''") & "' AND ExpenseLog.VendorBillID is null AND ExpenseLog.APTransactionID IS NULL "

            ' Status filter built from the checkboxes: Billed gives 'P', Unbilled gives 'N', null
            ' or empty, and a box checked after an earlier one is joined with OR. With no box
            ' checked the string ends as "AND () " and is dropped, so every status is listed.
            sCondition = "AND ("
            If chkBilledTE.Checked = True Then
                sCondition = sCondition & " ExpenseLog.ELBilled='P' "
            End If
            If chkUnbilledTE.Checked = True Then
                If sCondition <> "AND (" Then
                    sCondition = sCondition & " OR ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '') "
                Else
                    sCondition = sCondition & " ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '') "
                End If
            End If
            If chkApprovedUnbilledTE.Checked = True Then ' Added for BQ-1008--Approval Status--Unbilled
                If sCondition <> "AND (" Then
                    sCondition = sCondition & " OR (ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '')  AND ApprovalStatus=2) "
                Else
                    ' When Approved Unbilled is the only box checked, this text closes the first
                    ' parenthesis and opens a second, so the closing ") " below yields AND
                    ' (unbilled status) AND (ApprovalStatus=2 ).
                    sCondition = sCondition & "  ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '')) AND (ApprovalStatus=2 "
                End If
            End If
            sCondition = sCondition & ") "
            If sCondition <> "AND () " Then
                sSQL = sSQL & sCondition
            End If

            sSQL = sSQL & "UNION ALL "

            ' Second branch: the vendor's time entries not yet on a vendor bill, with the cost
            ' rate as Cost and the hours as Units.
            sSQL = sSQL & "SELECT TimeEntry.TEID as gID, TimeEntry.ActivityID as ItemID,TimeEntry.ProjectID as "
            sSQL = sSQL & "ProjectID, TimeEntry.TEDescription as Description,  "

            sSQL = sSQL & "TimeEntry.TECostRate as Cost, TimeEntry.TEDate as dDate, "
            sSQL = sSQL & "TimeEntry.aHours as Units, TimeEntry.TEBillStatus AS BillStatus, "
            sSQL = sSQL & " '1' AS Type,TimeEntry.TEXtraWork as Xtra"

            ' Time entries have no purchase tax rate, so a zero literal fills the column; under
            ' Jet, CDBL(0) makes it a Double to line up with the expense branch's column.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQL += ",CDBL(0) As PurchaseTaxRate "
            Else
                sSQL += ",0.00 As PurchaseTaxRate "
            End If

            sSQL += " FROM TimeEntry "
            sSQL = sSQL & "WHERE TimeEntry.EmployeeID ='" & txtVendorID.Text.Replace("'", "''") & "' AND TimeEntry.VendorBillID is null"

            ' Same checkbox filter applied to TEBillStatus, except that a blank status is not
            ' treated as unbilled and Approved Unbilled alone adds a plain AND inside one
            ' parenthesis.
            sCondition = " AND ("
            If chkBilledTE.Checked = True Then
                sCondition = sCondition & "  TimeEntry.TEBillStatus='P' "
            End If
            If chkUnbilledTE.Checked = True Then
                If sCondition <> " AND (" Then
                    sCondition = sCondition & " OR TimeEntry.TEBillStatus='N' "
                Else
                    sCondition = sCondition & "  TimeEntry.TEBillStatus='N' "
                End If
            End If
            If chkApprovedUnbilledTE.Checked = True Then
                If sCondition <> " AND (" Then
                    sCondition = sCondition & " OR (TimeEntry.TEBillStatus='N' AND ApprovalStatus=2) "
                Else
                    sCondition = sCondition & "  TimeEntry.TEBillStatus='N' AND ApprovalStatus=2 "
                End If
            End If
            sCondition = sCondition & ") "
            If sCondition <> " AND () " Then
                sSQL = sSQL & sCondition
            End If

            ' Third branch: expense-log rows already on one of this vendor's system vendor bills
            ' (IsSystem=-1) where that bill has no AP transaction detail other than types 6, 35 or
            ' 20. No checkbox filter applies to this branch.
            sSQL = sSQL & " UNION ALL "
            sSQL += "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID as ItemID, ExpenseLog.ProjectID as ProjectID, "
            sSQL += "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
            sSQL += "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
            sSQL += "'0' AS Type,ExpenseLog.ELXtra as Xtra "
            sSQL += ",PurchaseTaxRate FROM ExpenseLog INNER JOIN "

            sSQL += " (SELECT  EL.VendorBillID"
            sSQL += " FROM ("
            ' The grouped derived table gives one row per system bill, and only its VendorBillID
            ' feeds the outer join. VBDate and ELAmt are computed per provider, with ROUND over
            ' DECIMAL using the session's decimal places for SQL and FORMAT with the dotted number
            ' format otherwise.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                sSQL = sSQL + " SELECT MAX(VendorBill.BillDate) AS VBDate,VendorBill.VendorBillID, SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS ELAmt  FROM  ExpenseLog "
            Else
                sSQL = sSQL + " SELECT MAX(VendorBill.BillDate) AS VBDate,VendorBill.VendorBillID, SUM(FORMAT(ELCOST*ELUnits,'" & sNumberFormat & "')) AS ELAmt  FROM  ExpenseLog "
            End If
            sSQL = sSQL + " INNER JOIN VendorBill ON ExpenseLog.VendorBillID=VendorBill.VendorBillID " _
                   + "  WHERE EmployeeID='" & txtVendorID.Text.Replace("'", "''") & "'  AND VendorBill.IsSystem=-1 GROUP BY VendorBill.VendorBillID  ) EL "
            ' Anti-join: the left join to AP details keeps only bills with no match. For SQL the
            ' type exclusions sit in the ON clause; for other providers they sit in a filtered
            ' derived table, which yields the same rows.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                sSQL = sSQL + " LEFT JOIN APTransactionDetails AD ON EL.VendorBillID=AD.VendorBillID " _
                           + " AND AD.TransactionType<>" & 6 & _
                       "  AND AD.TransactionType<>" & 35 & _
                       "  AND AD.TransactionType<>" & 20 & _
                       "   WHERE AD.VendorBillID IS NULL"

            Else
                sSQL = sSQL + " LEFT JOIN (SELECT *  FROM APTransactionDetails WHERE TransactionType<>" & 6 & _
                           "  AND  TransactionType<>" & 35 & _
                           "  AND TransactionType<>" & 20 & _
                           " ) AD ON EL.VendorBillID=AD.VendorBillID " _
                           + "   WHERE AD.VendorBillID IS NULL"
            End If
            sSQL = sSQL + " ) OPEL ON ExpenseLog.VendorBillID=OPEL.VendorBillID "

            dtFromTE = gf_GetDataTable(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), sSQL, 0, CShort(ddRowsTE.SelectedValue), CInt(Session("MaximumRecords")), True)
            ' Column 2 takes the session's custom project label; a label of Job gives the header
            ' "Job ID", and with no label the existing header stays.
            If CStr(Session("gs_Project_CusLabels_0") & "") <> "" Then
                grdFrmTE.Columns(2).HeaderText = Session("gs_Project_CusLabels_0") & " ID"

            End If
            ' Paging example: 25 rows at page size 10 give a last page index of floor(24/10)=2, so
            ' a current index of 3 left from a larger earlier result is reset to 0. An empty
            ' result always goes to page 0.
            grdFrmTE.VirtualItemCount = dtFromTE.Rows.Count
            grdFrmTE.PageSize = CType(ddRowsTE.SelectedValue, Integer)
            lSelCount = 0
            If dtFromTE.Rows.Count > 0 Then
                lSelCount = CShort(Math.Floor((dtFromTE.Rows.Count - 1) / grdFrmTE.PageSize))
                If grdFrmTE.CurrentPageIndex > lSelCount Then
                    grdFrmTE.CurrentPageIndex = 0
                End If
            Else
                grdFrmTE.CurrentPageIndex = 0
            End If
            grdFrmTE.DataSource = dtFromTE
            grdFrmTE.DataBind()
            ' The bound table is kept in session under this key; nothing in this file reads it
            ' back.
            Session("dtReImbExpenseDataInVB") = dtFromTE

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' NewMode is cleared first because fp_ClickOkTE sets it back to True when no row was taken.
    ''' Afterward the items grid is shown and saving is enabled, even when the import was refused.
    ''' </summary>
    Protected Sub lnkOkTE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOkTE.Click
        Session("NewMode") = False
        fp_ClickOkTE()
        SetVisibilityCssStyle(gridVendorBillsItems, True)
        lnkSave.Enabled = True
    End Sub
    ''' <summary>
    ''' Collects the checked grid rows as a comma-separated list of GUID literals and imports them
    ''' into the current bill. It then closes the popup and starts a new item through btnAdd_Click.
    ''' </summary>
    Private Sub fp_ClickOkTE()
        Dim shCount As Int16
        Dim IsChecked As Boolean
        Dim sItemPkIDs As String
        sItemPkIDs = ""
        IsChecked = False
        ' An empty grid just closes the popup, with no import and no btnAdd_Click.
        If grdFrmTE.Items.Count = 0 Then
            lnkCloseTE_Click(Nothing, Nothing)
            Exit Sub
        End If
        'Copied code from expense log Grid to insert into Grid and DB
        If Session("giVB_AllowImport") = False Or Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You do not have permission to Import or Updating an Approved Vendor Bill, Please contact your System Administrator.'); </script>")
            pnlfrmTE.Visible = False
            Panel1.Enabled = True
            pnlVBItemDetails.Enabled = True
            pnlBottom.Enabled = True
            Exit Sub
        End If

        If HiddenFieldUnbilledTE.Value = "True" Then
            Try
                For shCount = 0 To grdFrmTE.Items.Count - 1
                    If grdFrmTE.Items(shCount).ItemType = ListItemType.Header Then Continue For
                    If CType(grdFrmTE.Items(shCount).Cells(0).FindControl("chkSel"), CheckBox).Checked Then
                        ' With the project-start-date setting on, a checked row is taken only when
                        ' gf_AllowTimeExpAfterProjectStartDate returns False for the row's project
                        ' and the bill date in txtDate; with it off, every checked row is taken.
                        ' The setting is read again for each checked row.
                        If gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", False, "", False) = True Then 'Time Card Control for Project Start Date
                            If mdlGProc.gf_AllowTimeExpAfterProjectStartDate(grdFrmTE.Items(shCount).Cells(gp_GetCellIndex(grdFrmTE, "ProjectID")).Text, Me.txtDate.Text) = False Then ' BQ-4939 OCT 03 2018:  showing gID instead of TEID
                                ' IsChecked follows the rows taken, even when the cell text fails
                                ' to parse and adds nothing to the list.
                                sItemPkIDs += fp_FormatSelectedGuid(grdFrmTE.Items(shCount).Cells(gp_GetCellIndex(grdFrmTE, "gID")).Text)
                                IsChecked = True
                            End If  'Time Card Control for Project Start Date
                        Else
                            sItemPkIDs += fp_FormatSelectedGuid(grdFrmTE.Items(shCount).Cells(gp_GetCellIndex(grdFrmTE, "gID")).Text)
                            IsChecked = True
                        End If
                    End If
                Next
                If sItemPkIDs <> "" Then
                    ' Drops the trailing comma that every literal carries, so "'{a}','{b}',"
                    ' becomes "'{a}','{b}'".
                    sItemPkIDs = sItemPkIDs.Remove(sItemPkIDs.Length - 1, 1)
                    fp_fillItemReceivedFrmUnbilledTE(sItemPkIDs)
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End If

        pnlfrmTE.Visible = False
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        pnlBottom.Enabled = True
        btnAdd_Click(Nothing, Nothing)
        ' When rows were taken, the page switches to the item edit tab; otherwise it stays in
        ' new-item mode.
        If IsChecked = True Then
            HideControls("Hide Edit Panel")
            hdnInnerTabSel.Value = "ItemsEdit"
        Else
            Session("NewMode") = True
        End If
    End Sub

    ''' <summary>
    ''' Turns one grid cell into a GUID literal followed by a comma for an IN list. Blank or
    ''' unparsable text returns "", which silently leaves that row out. SQL gets quoted braces such
    ''' as "'{...}',", while other providers get bare braces "{...},"; Guid.ToString gives the
    ''' lowercase hyphenated form whatever the input's formatting.
    ''' </summary>
    Private Function fp_FormatSelectedGuid(ByVal sCellText As String) As String
        Dim gSelected As Guid
        If sCellText Is Nothing OrElse Not Guid.TryParse(sCellText.Trim, gSelected) Then Return ""
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            Return "'{" & gSelected.ToString() & "}',"
        End If
        Return "{" & gSelected.ToString() & "},"
    End Function

    ''' <summary>
    ''' Imports the selected ids into the vendor bill held in ViewState. One id list serves both
    ''' tables, since each id matches only the table it came from.
    ''' </summary>
    Private Sub fp_fillItemReceivedFrmUnbilledTE(ByVal GuIDsSelected As String)
        Dim dtTblFromTE As DataTable
        Dim vColFromTE As DataColumn
        Dim ix As Integer
        Dim sAmountExpn As String
        Dim sSQL As String
        Dim sItemGuIDsSelected As String
        Dim iID As Integer
        Dim dTax As Double
        Dim sVendorBillID As String
        Try
            sSQL = ""
            sVendorBillID = ""
            If GuIDsSelected = "" Then Exit Sub
            ' IsService mirrors Type, with '0' for expense and '1' for time, and later picks which
            ' table the UPDATE targets.
            sSQL = "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID as ItemID,'0' as IsService, ExpenseLog.ProjectID as ProjectID, "
            sSQL += "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
            sSQL += "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
            sSQL += "ExpenseLog.VendorBillID as VendorBillID, ExpenseLog.ELMemo as bMemo,'0' AS Type,ExpenseLog.ELXtra AS Xtra, ApprovedBy, ApprovalStatus, ELPosted as Approved,EmployeeID , Classification  "
            sSQL += ",IncomeAccountID,ExpenseAccountID,ClassID "
            sSQL += ",PurchaseTaxRate "
            sSQL += ",HasLinkedFiles,TransactionID "
            sSQL += "FROM ExpenseLog "
            sSQL += "WHERE ExpenseLog.ELID  in (" & GuIDsSelected & ")"

            sSQL += "UNION ALL "
            sSQL += "SELECT TimeEntry.TEID as gID, TimeEntry.ActivityID as ItemID,'1' as IsService,TimeEntry.ProjectID as "
            sSQL += "ProjectID, TimeEntry.TEDescription as Description,  "
            sSQL += "TimeEntry.TECostRate as Cost, TimeEntry.TEDate as dDate, "
            sSQL += "TimeEntry.aHours as Units, TimeEntry.TEBillStatus AS BillStatus, "
            sSQL += "TimeEntry.VendorBillID as  VendorBillID, TimeEntry.TEMemo as bMemo, '1' AS Type, TimeEntry.TEXtraWork AS Xtra, ApprovedBy, ApprovalStatus, TEPosted as Approved,EmployeeID,Classification "
            sSQL += ",IncomeAccountID,ExpenseAccountID,ClassID  "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQL += ",CDBL(0) AS PurchaseTaxRate "
            Else
                sSQL += ",0.0 AS PurchaseTaxRate "
            End If
            sSQL += ",HasLinkedFiles,TransactionID "
            sSQL += " From TimeEntry "
            sSQL = sSQL & "WHERE TimeEntry.TEID  in (" & GuIDsSelected & ");"

            dtTblFromTE = gf_GetDataTable(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), sSQL, 1, 10, CInt(Session("MaximumRecords")), True)

            sAmountExpn = ""
            ' The Amount column is an expression column over Units and Cost built by
            ' gf_GetDataExpression, so the DataTable computes it for each row.
            sAmountExpn = gf_GetDataExpression("Units", "Cost")

            vColFromTE = New DataColumn("Amount", Type.GetType("System.Double"), sAmountExpn)
            dtTblFromTE.Columns.Add(vColFromTE)
            ' Rows that already carry a VendorBillID came from the grid's system-bill branch, and
            ' their ids are gathered for the reimbursable import.
            For ix = 0 To dtTblFromTE.Rows.Count - 1
                If IsDBNull(dtTblFromTE.Rows(ix).Item("VendorBillID")) = False AndAlso dtTblFromTE.Rows(ix).Item("VendorBillID").ToString <> "" Then
                    fs_SystemELIDs.Add(dtTblFromTE.Rows(ix).Item("gID").ToString)
                End If
            Next

            ' fp_AddinVendorBillTable runs before any row is stamped; if blnIsClosed is set
            ' afterward, the method stops and nothing is updated.
            fp_AddinVendorBillTable(False)
            If blnIsClosed Then    ' Checking for closed session
                Exit Sub
            End If
            '---> Insert Reimbursable System Expenselog into VB
            If fs_SystemELIDs.Count > 0 Then
                gp_InsertReimbursableVB(fs_SystemELIDs, False, True)
            End If
            ' The shared list is cleared so its ids do not carry over into the next import.
            fs_SystemELIDs.Clear()

            ' Current bill id from ViewState in the backend's literal form. It is reused in every
            ' UPDATE and, with single quotes stripped, for the AP insert.
            sVendorBillID = gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID_AsString"))
            sItemGuIDsSelected = """"

            For ix = 0 To dtTblFromTE.Rows.Count - 1
                ' IsService comes back as the text '0' or '1'; it is parsed to an integer and
                ' written back into the row.
                dTax = CDbl(dtTblFromTE.Rows(ix).Item("PurchaseTaxRate"))
                iID = CInt(dtTblFromTE.Rows(ix).Item("IsService"))
                dtTblFromTE.Rows(ix).Item("IsService") = iID
                sItemGuIDsSelected = gf_GetBackendCompatibleGuidString(dtTblFromTE.Rows(ix).Item("gID").ToString)
                ' Expense rows get the bill id and their own tax rate, while time entries get only
                ' the bill id.
                If iID = 0 Then
                    sSQL = "UPDATE ExpenseLog SET "
                    sSQL = sSQL & "VendorBillID = " & sVendorBillID & " "
                    sSQL = sSQL & ",PurchaseTaxRate = " & dTax & " "
                    sSQL = sSQL & " WHERE ELID =" & sItemGuIDsSelected & ";"
                    Try
                        ' Exit Sub leaves the whole method, not just this row. Without update
                        ' permission the first row ends the import before any UPDATE, grid refresh
                        ' or AP insert, whereas a failing UPDATE is only logged and the loop goes
                        ' on.
                        If Session("giVB_AllowUpdate") = False Then Exit Sub
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    End Try
                ElseIf iID = 1 Then
                    sSQL = "UPDATE TimeEntry SET "
                    sSQL = sSQL & "VendorBillID = " & sVendorBillID & " "
                    sSQL = sSQL & " WHERE TEID =" & sItemGuIDsSelected & ";"
                    Try
                        If Session("giVB_AllowUpdate") = False Then Exit Sub
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), sSQL)
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    End Try
                End If

            Next
            Dim sVendorBillID_AsString As String
            sVendorBillID_AsString = ViewState("VendorBillGuidID_AsString")
            ' The items grid is reloaded from the bill id so the stamped rows show, and the bill
            ' is then written to the AP tables as a vendor payee.
            fp_fillGridVendorBillItems(sVendorBillID_AsString, 0)

            'AP Tables integration
            gp_InsertVBIntoAPTables(sVendorBillID.Replace("'" & "", ""), PayeeType.VENDOR, Nothing)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


#End Region
End Class
