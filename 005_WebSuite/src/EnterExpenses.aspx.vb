Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Partial Public Class APWriteChecks
    Inherits BasePage

#Region "User Defined Variables"

    ''' <summary>
    ''' Rebuilt on each OK click in fp_ClickOkTE. It holds the gID strings of session expense rows
    ''' that were not turned into reimbursable item rows. It is copied to
    ''' ViewState("fs_ExcludeArrayList") because a page field does not keep its value across
    ''' postbacks. It stays empty when no item row was built.
    ''' </summary>
    Dim fs_ExcludeArrayList As ArrayList

#End Region

    ''' <summary>
    ''' Receives the summed ItemAmount of the selected reimbursable rows in fp_ClickOkTE.
    ''' </summary>
    Protected WithEvents txtAmount As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Hidden through fp_SetVisibilityCssStyle once reimbursable entries are loaded into the items
    ''' grid, whatever their total.
    ''' </summary>
    Protected WithEvents divAccountsGridContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl


#Region "Enter Expense Screen Events"

    ''' <summary>
    ''' On a payee change the address and a fresh account row are always set up, and an item row is
    ''' added unless hdnRemGrid holds "True". For an unsaved transaction (empty hdnAPTransID), Save
    ''' stays enabled only in New mode. In that mode, when the ENT flavor is active and
    ''' ff_unbilledTE reports entries for hdnPayeeId, a prompt panel offers to review them.
    ''' </summary>
    Private Sub txtPayee_TextChanged(sender As Object, e As EventArgs) Handles txtPayee.TextChanged
        fp_AssignAddress()
        AddNewAccountRow(False)
        If hdnRemGrid.Value <> "True" Then
            AddNewItemRow(False)
        End If
        ' Any mode other than New with no transaction ID leaves Save disabled.
        If hdnAPTransID.Value = "" Then
            lnkSave.Enabled = False
            If hdnMode.Value = "New" Then
                lnkSave.Enabled = True
                If hdnPayeeCheck.Value = "True" Then
                    hdnFromTxtPayee.Value = "true"
                    If Session("gs_ProdFlavor") = "ENT" Then
                        If ff_unbilledTE(hdnPayeeId.Value) Then
                            Dim fs_message As String = ""
                            fs_message = "There are reimbursable " & Session("ELCustomLabel") & " entries for this payee."
                            fs_message = fs_message & " Would you like to review these entries?"
                            LblMsgUnbilledTendEl.Text = fs_message
                            ' The prompt is placed at fixed offsets, and pnlBottom is disabled so
                            ' the prompt must be answered first. fp_ClickCloseTE and fp_ClickOkTE
                            ' both re-enable pnlBottom.
                            PnlUnbilledTes.Style.Add("top", "170px")
                            PnlUnbilledTes.Style.Add("left", "270px")
                            PnlUnbilledTes.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                End If
            End If
        End If

        
    End Sub
#End Region


    '****************************************************************************************************************
    'Procedure		:	Sub Section where the TE popup related Logic starts

    '****************************************************************************************************************
    Protected Sub lnkCloseTE_Click(sender As Object, e As EventArgs) Handles lnkCloseTE.Click
        fp_ClickCloseTE()
    End Sub
    ''' <summary>
    ''' Closes the TE grid panel without changing any data. fp_ClickOkTE also reaches it through
    ''' lnkCloseTE_Click when the grid is empty.
    ''' </summary>
    Private Sub fp_ClickCloseTE()
        pnlfrmTE.Visible = False
        pnlBottom.Enabled = True
    End Sub
    Protected Sub lnkOkTE_Click(sender As Object, e As EventArgs) Handles lnkOkTE.Click
        fp_ClickOkTE()
    End Sub
    ''' <summary>
    ''' For each checked TE grid row, this finds the session expense row with the same gID (grid
    ''' cell 7). It builds an item row shaped like ViewState("fdt_ItemsSource"), fills amount,
    ''' account and class, and adds the row to dt_ReImbursable. It then records the unselected
    ''' session rows, rebinds gridItems and switches the page to Edit mode.
    ''' </summary>
    Private Sub fp_ClickOkTE()
        Dim fs_Rows As String = ""
        ' With nothing listed there is nothing to select, so the panel simply closes.
        If grdFrmTE.Items.Count = 0 Then
            lnkCloseTE_Click(Nothing, Nothing)
            Exit Sub
        End If
        fs_ExcludeArrayList = New ArrayList
        Try
            Dim rowCount As Integer = 0
            For Itx As Int16 = rowCount To grdFrmTE.Items.Count - 1
                If CType(grdFrmTE.Items(Itx).Cells(0).FindControl("chkSels"), CheckBox).Checked = True Then

                    ' fs_Rows collects the selected IDs as a comma list in braces, quoted only for
                    ' the SQL provider. For example, cell text x gives "'{x}'," under SQL and
                    ' "{x}," otherwise. The trailing comma is trimmed after the loop.
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        fs_Rows += "'{" & grdFrmTE.Items(Itx).Cells(7).Text & "}',"
                    Else
                        fs_Rows += "{" & grdFrmTE.Items(Itx).Cells(7).Text & "},"
                    End If

                    If Session("dtReImbExpenseDataInWC") IsNot Nothing Then
                        Dim DT_Temp = DirectCast(Session("dtReImbExpenseDataInWC"), DataTable)
                        If DT_Temp.Rows.Count > 0 Then
                            For Each DR_expenselog As DataRow In DT_Temp.Rows
                                Dim current_guid As Guid
                                current_guid = DR_expenselog("gID")

                                ' Cell 7 must parse as a GUID. Otherwise Guid.Parse throws, and
                                ' the outer Catch logs the error and abandons the remaining rows.
                                If current_guid = Guid.Parse(grdFrmTE.Items(Itx).Cells(7).Text) Then
                                Else
                                    Continue For
                                End If
                                'Receive Items ItemSource From ViewState
                                If ViewState("fdt_ItemsSource") Is Nothing Then
                                    Exit For
                                Else
                                    Dim ft_Items = DirectCast(ViewState("fdt_ItemsSource"), DataTable)
                                    ' The first time through, dt_ReImbursable takes the template's
                                    ' columns only, with no rows.
                                    If dt_ReImbursable.Rows.Count <= 0 Then
                                        dt_ReImbursable = ft_Items.Clone()
                                    End If
                                    Dim DR_ReImbursable As DataRow = dt_ReImbursable.NewRow()
                                    DR_ReImbursable("ItemBillable") = True
                                    DR_ReImbursable("ItemRecordID") = Guid.Parse(DR_expenselog("gID").ToString())
                                    DR_ReImbursable("ItemID") = DR_expenselog("ItemID")
                                    DR_ReImbursable("ItemType") = "Expense"
                                    DR_ReImbursable("ItemDescription") = DR_expenselog("Description")
                                    DR_ReImbursable("ProjectID") = DR_expenselog("ProjectID")

                                    Dim gb_ValidateTimeExp As Boolean
                                    ' When this setting is on and
                                    ' gf_AllowTimeExpAfterProjectStartDate returns True for the
                                    ' row's project and date, Continue For moves past this
                                    ' expense. Because only one gID matches, the expense is never
                                    ' added.
                                    gb_ValidateTimeExp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", False, "", False)
                                    If (gb_ValidateTimeExp AndAlso gf_AllowTimeExpAfterProjectStartDate(DR_ReImbursable("ProjectID").ToString(), DR_expenselog("dDate").ToString())) Then
                                        Continue For
                                    End If

                                    DR_ReImbursable("ItemQuantity") = DR_expenselog("Units")
                                    DR_ReImbursable("ItemCost") = DR_expenselog("Cost")

                                    ' Amounts already held in ViewState("AllReImbursable") take
                                    ' precedence over the database. When that ViewState entry is
                                    ' absent, ItemAmount, Account and CLassID are left unset.
                                    If ViewState("AllReImbursable") IsNot Nothing Then
                                        Dim DT_ReimbData As DataTable = DirectCast(ViewState("AllReImbursable"), DataTable)
                                        Dim DR_ReimbDataR As DataRow
                                        DR_ReimbDataR = DT_ReimbData.Select("ItemRecordID='" + DR_ReImbursable("ItemRecordID").ToString() + "'").FirstOrDefault()

                                        If DR_ReimbDataR IsNot Nothing Then

                                            DR_ReImbursable("ItemAmount") = DR_ReimbDataR("ItemAmount")
                                            DR_ReImbursable("Account") = DR_ReimbDataR("Account")
                                            DR_ReImbursable("CLassID") = DR_ReimbDataR("CLassID")
                                        Else
                                            ' JET needs a {guid {...}} literal, while other
                                            ' providers compare against the braced GUID text. The
                                            ' amount is cost times units, so ELCost 12.5 and
                                            ' ELUnits 4 give 50.
                                            Dim fs_sql As String = "Select * from ExpenseLog where ELID="
                                            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                                fs_sql &= " {guid {" & DR_ReImbursable("ItemRecordID").ToString() & "}}"
                                            Else
                                                fs_sql &= " '{" & DR_ReImbursable("ItemRecordID").ToString() & "}'"
                                            End If
                                            Dim DT_ELLOP As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), fs_sql, True)
                                            If DT_ELLOP.Rows.Count > 0 Then
                                                DR_ReImbursable("ItemAmount") = DT_ELLOP(0)("ELCost") * DT_ELLOP(0)("ELUnits")
                                                DR_ReImbursable("Account") = DT_ELLOP(0)("ExpenseAccountID")
                                                DR_ReImbursable("CLassID") = DT_ELLOP(0)("CLassID")
                                            End If
                                        End If
                                    End If

                                    ' The match is complete, so Exit For stops scanning the
                                    ' session rows for this grid row.
                                    DR_ReImbursable("Mode") = "Add"
                                    dt_ReImbursable.Rows.Add(DR_ReImbursable)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            'Add Expense descriptions which are present in database but won't come under search criteria(ex. If user has saved some expense with HST tax violation)
            If Session("dtReImbExpenseDataInWC") IsNot Nothing Then
                ' Second pass: every session expense whose gID is not among the built
                ' ItemRecordIDs goes into the exclude list. This only happens when at least one
                ' row was built.
                Dim DT_Temp2 = DirectCast(Session("dtReImbExpenseDataInWC"), DataTable)
                For Each Dataro_Exp As DataRow In DT_Temp2.Rows
                    Dim New_rowfound As Boolean = False

                    If dt_ReImbursable.Rows.Count > 0 Then
                        For Each Data_Reiem As DataRow In dt_ReImbursable.Rows
                            If Dataro_Exp("gID") = Data_Reiem("ItemRecordID") Then
                                New_rowfound = True
                                Exit For
                            Else
                                Continue For
                            End If
                        Next
                        If New_rowfound = False Then
                            fs_ExcludeArrayList.Add(Dataro_Exp("gID").ToString())
                        End If
                    End If

                Next
            End If
            ' Saved so the exclude list survives later postbacks.
            ViewState("fs_ExcludeArrayList") = fs_ExcludeArrayList
            'Binding grid with the reimbursable entries
            Dim ldec_totalAmount As Double = 0.0
            ' SUM gives DBNull for no rows or all-null amounts, which maps to 0. IIf evaluates
            ' both arguments, so Compute runs twice. Rows of 50 and 25.5 give 75.5.
            ldec_totalAmount = IIf(IsDBNull(dt_ReImbursable.Compute("SUM(ItemAmount)", "")), 0, dt_ReImbursable.Compute("SUM(ItemAmount)", ""))
            ' A positive total binds the built rows and puts the total in txtAmount. hdnIsSystem
            ' is set to -1 and the built table replaces the items source.
            If ldec_totalAmount > 0 Then
                hdnReImbursable.Value = "True"
                fp_BindGrid(dt_ReImbursable, gridItems, "")
                txtAmount.Text = dt_ReImbursable.Compute("SUM(ItemAmount)", "")
                hdnIsSystem.Value = -1
                hdnMode.Value = "Edit"
                ViewState("fdt_ItemsSource") = dt_ReImbursable
                fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
                fp_SetVisibilityCssStyle(WriteChecks, False)
                ' Safe here, because every built row came from a checked row that also appended to
                ' fs_Rows.
                fs_Rows = fs_Rows.Remove(fs_Rows.Length - 1, 1)
            Else
                ' A zero or negative total still switches to Edit mode, but binds an empty copy of
                ' the schema and disables Save.
                hdnReImbursable.Value = "True"
                Dim dt_ReImbursable1 As DataTable = dt_ReImbursable.Clone()
                fp_BindGrid(dt_ReImbursable1, gridItems, "")
                hdnIsSystem.Value = -1
                hdnMode.Value = "Edit"
                ViewState("fdt_ItemsSource") = dt_ReImbursable1
                fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
                fp_SetVisibilityCssStyle(WriteChecks, False)
                ' No checked row leaves fs_Rows empty, and Remove(-1, 1) would throw.
                If fs_Rows.Length > 0 Then
                    fs_Rows = fs_Rows.Remove(fs_Rows.Length - 1, 1)
                End If
                lnkSave.Enabled = False
            End If
        Catch ex As Exception
            ' Errors are logged without rethrowing, so the panel still closes below.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        pnlfrmTE.Visible = False
        pnlBottom.Enabled = True

    End Sub

    ''' <summary>
    ''' The session expense table is reloaded before fp_fillTEGrid runs.
    ''' </summary>
    Protected Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        GetOpenAsUnbilledSystemVB()
        fp_fillTEGrid()
    End Sub
    ''' <summary>
    ''' Declared as a Function but returns nothing. Its effects are hdnVendorBillID and
    ''' Session("dtReImbExpenseDataInWC").
    ''' </summary>
    Private Function GetOpenAsUnbilledSystemVB()
        Try
            Dim Payees As String = fp_GetOpenVBLinkedtoEL()
            Dim oDataTable As DataTable
            ' The quoted list 'a','b' is stored as a,b.
            hdnVendorBillID.Value = Payees.Replace("'", "").Trim()
            ' With no open bills for the payee, the session data is cleared so the later IsNot
            ' Nothing checks find nothing.
            If Payees = "" Then
                Session("dtReImbExpenseDataInWC") = Nothing
                Exit Function
            End If
            ' The column aliases gID, ItemID, ProjectID, Description, Cost, dDate and Units are
            ' the names fp_ClickOkTE reads.
            Dim fs_sql As String = "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID as ItemID, ExpenseLog.ProjectID as ProjectID, "
            fs_sql &= "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
            fs_sql &= "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
            fs_sql &= " 0 AS Type,0 as Xtra "
            fs_sql &= "FROM ExpenseLog "
            fs_sql &= "WHERE  ExpenseLog.VendorBillID IN ( " & Payees & " ) "
            ' Each checked status box adds a term, joined by OR after the first. If none is
            ' checked the text stays "AND () " and is dropped, so every status is returned. Billed
            ' plus Unbilled gives AND ( ELBilled='P' OR (unbilled test) ).
            Dim fs_whereaddon = "AND ("
            If chkBilledTE.Checked = True Then
                fs_whereaddon &= " ExpenseLog.ELBilled='P' "
            End If
            If chkUnbilledTE.Checked = True Then
                If fs_whereaddon <> "AND (" Then
                    fs_whereaddon &= " OR (ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '') ) "
                Else
                    fs_whereaddon &= " (ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '') ) "
                End If
            End If
            If chkApprovedUnbilledTE.Checked = True Then
                If fs_whereaddon <> "AND (" Then
                    ' In SQL, AND binds tighter than OR, so ApprovalStatus=2 is tied only to this
                    ' term's unbilled test.
                    fs_whereaddon &= " OR (ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '') ) AND ExpenseLog.ApprovalStatus=2 "
                Else
                    fs_whereaddon &= "  (ExpenseLog.ELBilled='N' OR (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled = '') ) AND ExpenseLog.ApprovalStatus=2 "
                End If
            End If
            fs_whereaddon &= ") "
            If fs_whereaddon <> "AND () " Then
                fs_sql &= fs_whereaddon

            End If
            oDataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), fs_sql, True)
            ' An empty result is stored as Nothing, matching the no-bills case.
            If oDataTable.Rows.Count > 0 Then
                Session("dtReImbExpenseDataInWC") = oDataTable
            Else
                Session("dtReImbExpenseDataInWC") = Nothing
            End If
        Catch ex As Exception
            ' On failure the previous session value is left in place.
            gp_LogExceptionHandler(ex, False, "")

        End Try
    End Function
    ''' <summary>
    ''' Returns a comma list of quoted VendorBillIDs for the current payee's system bills (IsSystem
    ''' = -1) that are still open. A bill's amount due sums type 20 details of type 6 transactions.
    ''' Its paid amount sums debits of the other types (excluding 6, 35 and 20) plus APCreditUsed. A
    ''' bill is open when it has no payment or pays less than due.
    ''' </summary>
    Private Function fp_GetOpenVBLinkedtoEL()
        Dim fs_IdsForGroupBy = ""
        Dim dr_Row As DataRow
        Dim dt_Temp6 As DataTable
        Try
            Try
                Dim fs_command As String = "Select Q.* From ("
                fs_command &= "SELECT 0 AS Pay,MAX(VendorBill.IsSystem) AS IsSystem,MAX(BillNumber) AS [Bill Number],"

                ' The branches differ by SQL dialect: SQL Server uses ISNULL and GETDATE, while
                ' the other provider uses IIF with ISNULL and Now.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    fs_command &= " ISNull(MAX(BillDueDate),Getdate()) AS [Due Date]"
                Else
                    fs_command &= " IIF(ISnull(MAX(BillDueDate)),Now,MAX(BillDueDate))  AS [Due Date]"
                End If
                fs_command &= ",MAX(VendorID) AS [Vendor ID],MAX(BillRef) AS [Ref]"
                ' The session number format has commas turned to dots, so #,##0.00 becomes
                ' #.##0.00, for the FORMAT branches.
                Dim Val As String = CStr(Session("NumberFormat")).Replace(",", ".")
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    fs_command &= " , SUM(ROUND(VBDetail.CreditAmount," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & "))  AS [Amount Due] ,"
                Else
                    fs_command &= ", SUM(FORMAT( VBDetail.CreditAmount,'" & Val & "')) AS [Amount Due],"
                End If

                fs_command &= "VendorBill.VendorBillID AS VendorBillID"
                fs_command &= ",VendorBill.APAccountID "
                fs_command &= " FROM VendorBill INNER JOIN "
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    fs_command &= " ( SELECT Max( Convert(NVARCHAR(Max),APTD.VendorBillID)) as VendorBillID  "
                Else
                    fs_command &= " ( SELECT Max( CSTR(IIF( ISNULL(APTD.VendorBillID),'',APTD.VendorBillID  ))) as VendorBillID  "
                End If
                If UCase(Session("gs_DataProvider")) = "SQL" Then

                    fs_command &= " ,SUM(ROUND( ISNULL(APTD.CreditAmount,0)," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as CreditAmount "
                Else
                    fs_command &= " ,SUM(FORMAT(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount),'" & Val & "')) AS CreditAmount "
                End If
                fs_command &= " FROM APTransactionTable AP INNER JOIN APTransactionDetails APTD On	AP.APTransactionID = APTD.ApTransactionID "
                fs_command &= " WHERE AP.TransactionType = 6 AND APTD.TransactionType = 20 GROUP BY APTD.VendorBillID ) VBDetail On VendorBill.VendorBillID = VBDetail.VendorBillID "
                fs_command &= " 	Where VendorBill.IsSystem = -1 GROUP BY VendorBill.BillNumber,VendorBill.VendorBillID,VendorBill.APAccountID  ) Q LEFT JOIN "
                fs_command &= "(SELECT VendorBillID,SUM(PVBG.PaidAmount) AS PaidAmount FROM (SELECT VendorBillID,SUM(DebitAmount) as PaidAmount  FROM APTransactionDetails WHERE TransactionType<>" & 6 & "   AND TransactionType<>" & 35 & "  AND   TransactionType<>" & 20 & "   Group BY VendorBillID"
                fs_command &= " UNION ALL"
                fs_command &= " SELECT VendorBillID,SUM(Amount) AS PaidAmount  FROM APCreditUsed  GROUP BY VendorBillID) PVBG GROUP BY VendorBillID ) PVB   ON Q.VendorBillID=PVB.VendorBillID"
                fs_command &= " WHERE (PVB.PaidAmount IS NULL OR PVB.PaidAmount<Q.[Amount Due])"
                ' BETWEEN with the same bound on both sides acts as equality, and single quotes
                ' are doubled inside the literal.
                fs_command &= " AND Q.[Vendor ID] BETWEEN '" & hdnPayeeId.Value.Replace("'", "''") & "' AND '" & hdnPayeeId.Value.Replace("'", "''") & "' "

                dt_Temp6 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), fs_command, True)
                ' Two rows give 'id1','id2', ready for an IN clause.
                For Each dr_Row In dt_Temp6.Rows
                    If fs_IdsForGroupBy = "" Then
                        fs_IdsForGroupBy = "'" & Convert.ToString(dr_Row("VendorBillID")) & "'"
                    Else
                        fs_IdsForGroupBy = fs_IdsForGroupBy & ",'" & Convert.ToString(dr_Row("VendorBillID")) & "'"
                    End If
                Next
            Catch ex As Exception
                ' On error, the IDs gathered so far are returned, and the Finally block still
                ' runs.
                Return fs_IdsForGroupBy
            End Try
        Finally
            ' Runs on both the normal and the error path, after the result is fixed.
            If dt_Temp6 IsNot Nothing Then
                dt_Temp6.Dispose()
            End If
        End Try
        Return fs_IdsForGroupBy
    End Function

    ''' <summary>
    ''' The index is set first so the refill shows the requested page.
    ''' </summary>
    Private Sub grdFrmTE_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles grdFrmTE.PageIndexChanged
        grdFrmTE.CurrentPageIndex = e.NewPageIndex
        fp_fillTEGrid()
    End Sub
    ''' <summary>
    ''' fp_toggle flips on every sort click, even when the session data is missing, so the direction
    ''' alternates across columns too. The sort sits on the session table's DefaultView and is bound
    ''' directly, without fp_fillTEGrid.
    ''' </summary>
    Private Sub grdFrmTE_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles grdFrmTE.SortCommand
        fp_toggle = Not (fp_toggle)
        If Session("dtReImbExpenseDataInWC") IsNot Nothing Then
            Dim reDataView As DataView = Nothing
            reDataView = DirectCast(Session("dtReImbExpenseDataInWC"), DataTable).DefaultView
            If e.SortExpression.ToString() <> "" Then
                If fp_toggle = True Then
                    reDataView.Sort = e.SortExpression.ToString() & " ASC"
                Else
                    reDataView.Sort = e.SortExpression.ToString() & " DESC"
                End If
            End If
            grdFrmTE.DataSource = Nothing
            grdFrmTE.DataSource = reDataView
            grdFrmTE.DataBind()

        End If

    End Sub

    ''' <summary>
    ''' Loads checks whose AP transaction has type 20 details crediting the account in hdnPayAcctID.
    ''' The amount is rounded to the session's decimal places, and the result is stored in
    ''' Session("CheckNos") for use on later requests.
    ''' </summary>
    Private Sub GetAllCheckNos()
        Dim fs_GetSql As String = String.Empty
        Dim fdt_CheckNos As DataTable
        fs_GetSql = "SELECT Cast(CheckDetails.CheckID AS nvarchar(50)) AS ID,CheckNumber AS [CheckNumber],"
        fs_GetSql &= "APTransactionTable.PayeeID AS Payee,CheckDetails.APTransactionID as APTransactionID,"
        fs_GetSql &= "ROUND(CAST(CheckDetails.Amount AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Amount FROM CheckDetails "
        fs_GetSql &= "INNER JOIN (APTransactionTable INNER JOIN APTransactionDetails "
        fs_GetSql &= "ON APTransactionTable.APTransactionID=APTransactionDetails.APTransactionID) "
        fs_GetSql &= "ON CheckDetails.APTransactionID= APTransactionTable.APTransactionID WHERE APTransactionDetails.CreditAccountID='" & hdnPayAcctID.Value.Replace("'", "''") & "' "
        fs_GetSql &= "AND APTransactionDetails.TransactionType=" & 20 & ";"
        fdt_CheckNos = New DataTable
        fdt_CheckNos = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), fs_GetSql, True)
        Session("CheckNos") = fdt_CheckNos
    End Sub


End Class
