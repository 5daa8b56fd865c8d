Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class frmVendorBills
    Inherits BasePage

#Region "Variable Declaration"
  
#End Region

    ''' <summary>
    ''' Runs for every bound row, but acts only on the header row that holds the chkSelAll checkbox.
    ''' It hooks that checkbox's client click to selectAllChk, passing its rendered client ID, the
    ''' row checkbox ID "chkSel", the grid name and the number 2. Headers without the checkbox are
    ''' skipped, so FindControl never feeds Nothing into CType.
    ''' </summary>
    Private Sub gridPORecv_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridPORecv.ItemDataBound
        If e.Item.ItemType = ListItemType.Header AndAlso e.Item.FindControl("chkSelAll") IsNot Nothing Then
            CType(e.Item.FindControl("chkSelAll"), CheckBox).Attributes.Add("onclick", "javascript: selectAllChk('" + CType(e.Item.FindControl("chkSelAll"), CheckBox).ClientID + "','chkSel','gridPORecv',2);")
        End If
    End Sub

    ''' <summary>
    ''' Wires the header checkbox the same way as the other grids, but passes 3 as the last
    ''' argument. It also sets the per-row type icon for data rows.
    ''' </summary>
    Private Sub grdFrmTE_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles grdFrmTE.ItemDataBound
        If e.Item.ItemType = ListItemType.Header AndAlso e.Item.FindControl("chkSelAll") IsNot Nothing Then
            CType(e.Item.FindControl("chkSelAll"), CheckBox).Attributes.Add("onclick", "javascript: selectAllChk('" + CType(e.Item.FindControl("chkSelAll"), CheckBox).ClientID + "','chkSel','grdFrmTE',3);")
        End If
        ' Only item and alternating rows are checked, because only those rows carry the imgType
        ' image and the hdnType hidden field; header and footer rows would make FindControl return
        ' Nothing.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim imgType As Image = CType(e.Item.FindControl("imgType"), Image)
            Dim hType = CType(e.Item.FindControl("hdnType"), HiddenField)
            ' A hidden type of "1" shows the time icon with the tooltip "Time". Any other value
            ' keeps whatever image the row template defines.
            If hType.Value = "1" Then
                imgType.ImageUrl = "~/Theme/CustomImages/time16x16.png"
                imgType.ToolTip = "Time"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refresh reuses the lnkTD_Click handler and passes Nothing for both sender and event args, so
    ''' that handler must not rely on either argument.
    ''' </summary>
    Protected Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        lnkTD_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The sort state lives in Session, so it survives postbacks. Clicking the column that is
    ''' already sorted flips ASC and DESC; clicking a new column stores it and starts at ASC. For
    ''' example, clicking the same column twice gives ASC and then DESC.
    ''' </summary>
    Private Sub gridPreviousVBs_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridPreviousVBs.SortCommand
        If Session("SortPreVBField") = e.SortExpression Then
            If Session("SortPreVBOrder") = "ASC" Then
                Session("SortPreVBOrder") = "DESC"
            Else
                Session("SortPreVBOrder") = "ASC"
            End If
        Else
            Session("SortPreVBField") = e.SortExpression
            Session("SortPreVBOrder") = "ASC"
        End If
        ' Refills the previous-bills grid on its current page, with the page size taken from the
        ' ddRows value.
        fp_fillGridPreviousVendorBill(gridPreviousVBs.CurrentPageIndex, "", CInt(ddRows.SelectedItem.Value))
    End Sub

    ''' <summary>
    ''' The due date is recalculated only when the text parses as a date and a grace-day count is
    ''' already stored in ViewState. With 30 stored days, the due date becomes the bill date plus 30
    ''' days. Without a stored count, the due date is left unchanged.
    ''' </summary>
    Private Sub txtDate_TextChanged(sender As Object, e As EventArgs) Handles txtDate.TextChanged
        Dim ldt_DueDate As Date
        If IsDate(txtDate.Text.Trim()) Then
            If Not ViewState("Previous_GraceDays") Is Nothing Then
                ldt_DueDate = DateAdd(DateInterval.Day, CInt(ViewState("Previous_GraceDays")), CDate(txtDate.Text.Trim()))
                txtDueDate.Text = ldt_DueDate.ToShortDateString
            End If
        End If
    End Sub

#Region "Previous Bill"

    ''' <summary>
    ''' Counts bills with the trimmed number, doubling single quotes inside the literal. A count
    ''' above zero alerts the user and sets ViewState("blnExitSave") to True for the save flow to
    ''' read. If the query throws, the function returns False and leaves blnExitSave as it was.
    ''' </summary>
    Private Function ff_IsDuplicateVBNum(ByVal NewVBNumber As String) As Boolean
        Dim ls_Sql As String = ""
        Dim li_Count As Integer

        ls_Sql = "SELECT COUNT(VendorBillID) FROM VendorBill WHERE BillNumber='" & Trim(NewVBNumber).Replace("'", "''") & "';"
        Try
            li_Count = CInt(gf_ExecuteQueryScalar(ls_Sql, Session("cnGlobal"), "Double"))
            If li_Count > 0 Then
                ' The session's custom vendor label appears twice in the message, so it reads as
                ' that label followed by "Bill Number".
                Alert.Show(HttpContext.Current.Session("VNDRCustonLabel") & " Bill Number: " & NewVBNumber.Trim & " already exists in your company file. Please provide a different " & HttpContext.Current.Session("VNDRCustonLabel") & " Bill Number.", "alert", False, "MID", "Information")
                ViewState("blnExitSave") = True
                Return True
            Else
                ViewState("blnExitSave") = False
                Return False
            End If
        Catch objException As Exception
            Return False
        End Try
    End Function

    Private Sub fp_GetVBSettings()
        ' Restores this user's saved rows-per-page index. The current index is passed as the
        ' fallback.
        ddRows.SelectedIndex = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "NUMBER_OF_ROWS_VB", ddRows.SelectedIndex, True, Session("gs_UserID").ToUpper, False)
    End Sub

    ''' <summary>
    ''' Acts only after a grace-day count has been stored, and writes the new count back so
    ''' txtDate_TextChanged uses it later. If txtDate holds no valid date, CDate throws and the
    ''' error is only logged.
    ''' </summary>
    Private Sub ddVBTerm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddVBTerm.SelectedIndexChanged
        Dim li_DueDate As Integer
        Try
            If Not ViewState("Previous_GraceDays") Is Nothing Then
                li_DueDate = gf_GetGraceDays(ddVBTerm.SelectedItem.Value)
                ' A term that yields 0 grace days falls back to 30. For example, a bill dated on
                ' the 10th gets a due date 30 days later, and 30 is stored.
                If li_DueDate = 0 Then
                    ' DateAdd returns a Date, and assigning it to Text converts it to a string
                    ' with the default format, not ToShortDateString.
                    txtDueDate.Text = DateAdd(DateInterval.Day, 30, CDate(txtDate.Text.Trim))
                    ViewState("Previous_GraceDays") = 30
                Else
                    txtDueDate.Text = DateAdd(DateInterval.Day, li_DueDate, CDate(txtDate.Text.Trim))
                    ViewState("Previous_GraceDays") = li_DueDate
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub ddRows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddRows.SelectedIndexChanged
        ' Saves the chosen index per user first. The grid then returns to page 0, because the old
        ' page index can be past the last page once the page size grows.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "NUMBER_OF_ROWS_VB", ddRows.SelectedIndex, True, UCase(Session("gs_UserID")), False)
        gridPreviousVBs.CurrentPageIndex = 0
        fp_fillGridPreviousVendorBill(gridPreviousVBs.CurrentPageIndex, "", CInt(ddRows.SelectedItem.Value))
    End Sub

#End Region

    ''' <summary>
    ''' Does nothing for an empty report name. A selection formula on the bill ID is built only when
    ''' the view link reads "View Previous Bills" and the stored bill ID is not the empty GUID.
    ''' </summary>
    Private Sub fp_PrintReport(Optional ByVal ls_report As String = "")
        Dim ls_qrystring As String = ""
        Dim ls_DateOption As String = ""
        Dim ls_Branch As String = ""
        Dim li_copies As Int16 = 0
        Dim lsa_namefield As String() = Nothing
        Dim lsa_valuefield As String() = Nothing
        Dim ls_path As String = ""
        Dim ls_Param As String = "{?PARAM"
        Dim ls_error As String = ""

        If ls_report <> "" Then
            If LnkBtnViewVB.Text = "View Previous Bills" Then
                If ViewState("VendorBillGuidID") <> Guid.Empty.ToString Then
                    ls_qrystring = "{VendorBill.VendorBillID}='{" & ViewState("VendorBillGuidID") & "}'"
                Else
                    ls_qrystring = ""
                End If
            Else
                ls_qrystring = ""
            End If

            ' Session("ls_SelFormula") is overwritten only for a non-empty formula, so a formula
            ' stored by an earlier call stays when this one builds none.
            If ls_qrystring <> "" Then Session("ls_SelFormula") = ls_qrystring

            Try
                ls_path = Session("ReportsPath") & "\" & ls_report

                Dim strLogopath As String = ""
                Dim hasLogo As Boolean = True
                Dim legalDisclaimer As String = ""

                ' Prints under the "PV" code with zero copies, no name or value arrays, an empty
                ' logo path with hasLogo True, and an empty disclaimer. Any failure is logged
                ' rather than shown.
                mdlReports.gp_PrintReportNET("PV", ls_path, ls_qrystring, li_copies, lsa_namefield, lsa_valuefield, strLogopath, hasLogo, legalDisclaimer, False, Nothing, "", False, False, "", Nothing, "", "", "")

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")

            End Try
        End If
    End Sub

    Protected Sub chkShowItemLevelDetails_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowItemLevelDetails.CheckedChanged
        ' Rebuilds the received-items view for the current vendor so the item-level checkbox takes
        ' effect.
        fp_displayReceivedItems(Me.txtVendorID.Text)
    End Sub

    Private Sub gridPORecvItemDetails_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridPORecvItemDetails.ItemDataBound
        ' Header select-all wiring for the item-details grid, with the same column argument as
        ' gridPORecv.
        If e.Item.ItemType = ListItemType.Header AndAlso e.Item.FindControl("chkSelAll") IsNot Nothing Then
            CType(e.Item.FindControl("chkSelAll"), CheckBox).Attributes.Add("onclick", "javascript: selectAllChk('" + CType(e.Item.FindControl("chkSelAll"), CheckBox).ClientID + "','chkSel','gridPORecvItemDetails',2);")
        End If
    End Sub

    ''' <summary>
    ''' Saves header edits of an existing bill through one UPDATE statement. Users without the
    ''' update privilege are stopped with an alert before anything is built.
    ''' </summary>
    Private Sub lnkUpdateVB_Click(sender As Object, e As EventArgs) Handles lnkUpdateVB.Click
        Dim ls_Sql As String
        Dim ls_Today As String
        Dim ld_BillAmount As Decimal
        Dim ls_Terms As String
        Try
            'If the user does not have privilege of update vendor bill, prevent it.
            If Session("giVB_AllowUpdate") = False Then
                Alert.Show("You do not have privilege to use this feature.", "", False, "", Me.Page.Title)
                Exit Sub
            End If
            ls_Today = ""
            ls_Terms = ""
            ' Date and GUID literal syntax depends on the provider. JET gets #date# and {guid
            ' {...}}, while other providers get quoted strings. The date literals are stored in
            ' the shared fields ls_VBdate and ls_VBduedate, and each ends in a comma that the SET
            ' list below relies on.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Quotes and commas are removed before CDate, so a text date written with a comma
                ' still parses.
                ls_VBdate = "#" & MakeUSDATE(CDate(txtDate.Text.Replace("'", "").Replace(",", "")), False) & "#,"
                ls_VBduedate = "#" & MakeUSDATE(CDate(txtDueDate.Text.Replace("'", "").Replace(",", "")), False) & "#,"
                ' LastUpdated is stamped in UTC and is the last fixed column with no trailing
                ' comma. The optional TermID and APAccountID clauses therefore begin with ", ".
                ls_Today = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
                If ddVBTerm.SelectedValue <> String.Empty Then
                    ls_Terms = "{guid {" & Guid.Parse(ddVBTerm.SelectedValue.ToString).ToString() & "}}"
                End If
            Else
                ls_VBdate = "'" & MakeUSDATE(CDate(txtDate.Text.Replace("'", "").Replace(",", "")), False) & "',"
                ls_VBduedate = "'" & MakeUSDATE(CDate(txtDueDate.Text.Replace("'", "").Replace(",", "")), False) & "',"
                ls_Today = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                ls_Terms = "'" & ddVBTerm.SelectedValue.ToString.Replace("'", "''") & "'"
            End If

            ls_Sql = ""
            ls_Sql = "UPDATE VendorBill SET "
            ls_Sql += "BillRef = '" & gf_CleanString(txtReference.Text) & "', "
            ls_Sql += "BillDate= " & ls_VBdate & ""
            ls_Sql += "BillDueDate =" & ls_VBduedate & ""
            ls_Sql += "BillMemo = '" & gf_CleanString(txtMemo.Text) & "',"
            ls_Sql += "LastUpdated = " & ls_Today & ""

            ' TermID is written only when a term is selected. On JET, ls_Terms stays empty
            ' otherwise, so the clause must stay guarded.
            If ddVBTerm.SelectedValue <> String.Empty Then
                ls_Sql += ", TermID = " & ls_Terms & ""
            End If

            If ddAcctPayable.SelectedValue <> String.Empty Then
                ls_Sql += ",APAccountID='" & ddAcctPayable.SelectedValue.ToString.Replace("'", "''") & "'"
            End If
            ' The bill ID is formatted for the active provider by
            ' gf_GetBackendCompatibleGuidString.
            ls_Sql += " WHERE VendorBillID = " & gf_GetBackendCompatibleGuidString(CStr(ViewState("VendorBillGuidID"))) & ";"
            gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
        Catch ex As Exception
            ' Failures, including unparsable dates, are only logged, and the user gets no message.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    ''' <summary>
    ''' Looks up the stored bill number for a bill ID given without braces. The braces and guid
    ''' wrapper are added here according to the provider.
    ''' </summary>
    Private Function GetCorrectBillNumber(ByVal vendorBillID As String) As String
        Dim query As String = "SELECT BillNumber FROM VendorBill WHERE VendorBillID ="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            query += " {guid {" & vendorBillID & "}};"
        Else
            query += " '{" & vendorBillID & "}';"
        End If

        Return gf_ExecuteQueryScalar(query, Session("cnGlobal"))

    End Function

    ''' <summary>
    ''' Switches the page into edit mode for a bill arriving from the pay screen. It sets the flags,
    ''' hides the rows selector and the previous-bills grid, and shows the edit panel.
    ''' </summary>
    Private Sub CloneEditModeFromPayVB(vendorBillID As String)
        'For Restore unpaid VB
        ViewState("FromPayVB") = True
        ViewState("PayVB_VendorBillID") = vendorBillID
        lnkNew.Enabled = CBool(Session("giVB_AllowAddNew"))
        lnkNew.Visible = CBool(Session("giVB_AllowAddNew"))
        pnlBottom.Enabled = True

        lnkWorkFlow.Enabled = True
        lnkHelp.Enabled = True
        lblRows.Style.Add("display", "none")
        ddRows.Style.Add("display", "none")

        lnkUpdateVB.Visible = True
        lnkUpdateVB.Enabled = True
        ' A ViewState value that is not yet set is treated as 0 by late binding, so the first call
        ' stores 1.
        ViewState("CheckPreviousTab_IsClickedFirstTime") = ViewState("CheckPreviousTab_IsClickedFirstTime") + 1
        Panel1.Style.Add("display", "block")
        pnlGridPreviousVBs.Style.Add("display", "none")
        ' The bill number must be in txtBillNo before txtBillNo_TextChanged is called, because
        ' that handler is invoked directly here to load the bill.
        Me.txtBillNo.Text = GetCorrectBillNumber(vendorBillID)
        ViewState("txtBillNo") = txtBillNo.Text
        Call txtBillNo_TextChanged(Nothing, Nothing)
        lnkNew.Enabled = CBool(Session("giVB_AllowAddNew"))
        lnkPrint.Enabled = True
        lnkPrint.Visible = True
        lnkSave.Enabled = True
        ' Marks the general tab as current. NewMode False tells the other handlers that an
        ' existing bill is being edited.
        hdnCurrentTab.Value = "lnkViewGeneralTab"
        Session("NewMode") = False
        fp_VisibleItemPanel(False, "Items")
        fp_SetGraceDays()
    End Sub

    ' Fetches AP Account Details
    Private Sub fp_APTransactionDetails(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal VBID As String = "")
        ' The schema-only mode uses WHERE 1=2 to get the columns without rows. The SQL provider
        ' compares the ID as a quoted string, and the others use {guid {...}}.
        Try
            Dim ls_Sql As String
            ls_Sql = "SELECT *   "
            ls_Sql += " FROM VendorBillDetails"
            If lb_SchemaOnly Then
                ls_Sql += " WHERE 1=2; "
            Else
                If Session("gs_DataProvider").ToUpper = "SQL" Then
                    ls_Sql += " WHERE VendorBillID='" & VBID & "'"
                Else
                    ls_Sql += " WHERE VendorBillID={guid {" & VBID & "}}"
                End If
            End If
            da_TransactionDetails = New OleDbDataAdapter(ls_Sql, CType(Session("cnGlobal"), OleDbConnection))
            Dim cb As New OleDbCommandBuilder(da_TransactionDetails)
            ' OverwriteChanges makes the builder's UPDATE and DELETE commands match rows on the
            ' primary key only, so concurrent edits are overwritten rather than rejected.
            cb.ConflictOption = ConflictOption.OverwriteChanges
            If Not ds_TransactionDetails.Tables("TransactionDetails") Is Nothing Then
                ' Existing rows are cleared before Fill, so calling this again replaces the rows
                ' instead of appending to them.
                ds_TransactionDetails.Tables("TransactionDetails").Rows.Clear()
            End If
            da_TransactionDetails.Fill(ds_TransactionDetails, "TransactionDetails")
            ' When there are no rows, one blank row with a fresh VendorBillDetailID is added so
            ' the grid has a line to edit.
            If lb_SchemaOnly Or ds_TransactionDetails.Tables("TransactionDetails").Rows.Count = 0 Then
                Dim dR As DataRow
                dR = ds_TransactionDetails.Tables("TransactionDetails").NewRow
                dR("VendorBillDetailID") = Guid.NewGuid
                ds_TransactionDetails.Tables("TransactionDetails").Rows.Add(dR)
            End If
            ' AcceptChanges marks every row as Unchanged, so the placeholder row is not sent as an
            ' insert if this adapter updates the table.
            ds_TransactionDetails.AcceptChanges()
            ' The table is kept in ViewState before binding, and the dummy row and totals are
            ' applied after binding the grid.
            ViewState("fdt_AccountsSource") = ds_TransactionDetails.Tables("TransactionDetails")
            fp_BindGrid(ds_TransactionDetails.Tables("TransactionDetails"), gridVBAccounts)
            fp_AddDummyRowInAcctGrid()
            fp_CalCulateTotalAmount()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sorts only when an expression is given; fp_toggle True means ASC and False means DESC. The
    ''' sort is set on the table's DefaultView, so it persists for later binds of the same table.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        Dim dg_View As DataView = Nothing
        dg_View = pDt.DefaultView
        If pSortExpression <> "" Then
            If fp_toggle = True Then
                dg_View.Sort = pSortExpression + " " + "ASC"
            Else
                dg_View.Sort = pSortExpression + " " + "DESC"
            End If
        End If

        pGrid.DataSource = Nothing
        pGrid.DataSource = dg_View
        pGrid.DataBind()
    End Sub

    ''' <summary>
    ''' DeleteRow expects the row's identifier in CommandArgument. AddNewAccount adds a row with the
    ''' flags True and False.
    ''' </summary>
    Private Sub gridVBAccounts_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles gridVBAccounts.RowCommand
        If e.CommandName = "DeleteRow" Then
            Dim RowID As String = e.CommandArgument.ToString()
            DeleteAccountRow(RowID)
        ElseIf e.CommandName = "AddNewAccount" Then
            AddNewAccountRow(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Adds up every non-blank amount textbox in the accounts grid; for example, 10.50, a blank and
    ''' 4.25 give 14.75. A non-numeric entry makes CDec throw, and the result is logged and returned
    ''' as 0 rather than a partial sum.
    ''' </summary>
    Private Function AccountsTotalAmount() As Decimal
        Dim Total As Decimal
        Dim index As Integer
        Try
            Total = 0
            For index = 0 To gridVBAccounts.Rows.Count - 1
                If CType(gridVBAccounts.Rows(index).FindControl("txtAccountAmount"), TextBox).Text <> "" Then
                    Total += CDec(CType(gridVBAccounts.Rows(index).FindControl("txtAccountAmount"), TextBox).Text)
                End If
            Next
            Return Total
        Catch exc As Exception
            gp_LogExceptionHandler(exc, False, "")
        End Try
        Return 0
    End Function

End Class
