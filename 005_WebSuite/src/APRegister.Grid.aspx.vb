' Handles the events of an accounts-payable register grid. As each row is bound, it wires
' client-side lookup scripts to the vendor and account boxes, carries a running balance from row
' to row through ViewState, and replaces numeric type codes with readable names. Split, save and
' delete all act on the row whose chkSelect box is ticked, found by ff_GetSelectedRow, which also
' records that row's ID in Session("pTransactionID") the first time a row is found. Deletion runs
' several statements in one OleDb transaction on the session connection, writing GUID literals in
' the syntax of the configured provider. fp_fillGrid loads a vendor bill's expense and time lines
' into a session-held DataTable.
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Partial Public Class APRegister
    Inherits BasePage

#Region "Event Handlers"
    ''' <summary>
    ''' Rows are bound in display order, so each row adds its amounts to the balance the previous
    ''' row left in ViewState; the value stored before the first row is the starting point.
    ''' </summary>
    Private Sub gridAP_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridAP.ItemDataBound
        Dim ltxtVendorID As TextBox
        Dim ltxtAccountID As TextBox
        Dim limgVendorID As System.Web.UI.WebControls.Image
        Dim limgAccountID As System.Web.UI.WebControls.Image
        Dim lOper As String
        Dim ldecRecdAmt As Decimal
        Dim ldecPaidAmt As Decimal

        ' Only data rows hold the template controls looked up below.
        If e.Item.ItemType <> ListItemType.Header AndAlso e.Item.ItemType <> ListItemType.Footer Then
            ' DirectCast throws if a found control is not of the expected type.
            ltxtVendorID = DirectCast(e.Item.FindControl("txtVendorID"), TextBox)
            ltxtAccountID = DirectCast(e.Item.FindControl("txtAccountID"), TextBox)
            limgVendorID = DirectCast(e.Item.FindControl("imgListVendorID"), System.Web.UI.WebControls.Image)
            limgAccountID = DirectCast(e.Item.FindControl("imgListAccountID"), System.Web.UI.WebControls.Image)
            ' ajax support
            ltxtVendorID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','APVendorID',false,'','" & ltxtVendorID.ClientID & "')")
            ' Turning off browser autocomplete keeps the browser's own suggestions from covering
            ' the AJAX match list.
            ltxtVendorID.Attributes.Add("autocomplete", "off")
            ' Leaving the box hides the lstMatch suggestion list for this row's box.
            ltxtVendorID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & ltxtVendorID.ClientID & "')")
            ' ClientID is used because every grid row renders its controls with a distinct client
            ' id, so the full list must write back to this row's box.
            limgVendorID.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=2&reqtextbxName=" & ltxtVendorID.ClientID & "&EmpMNGR=True&status=1&CRul=False&flts=false&pfrmAPRegister=true','divFullList','" & ltxtVendorID.ClientID & "', false , 'noDisplayValue',0 , true);")

            ' The account lookup also passes the client id of hdnAccountID, so a chosen account's
            ' ID goes into the hidden field while the box shows its name.
            ltxtAccountID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','APAcccountIDAJAX',false,'','" & ltxtAccountID.ClientID & "','" & DirectCast(e.Item.FindControl("hdnAccountID"), HiddenField).ClientID & "','0',true,'',true);")
            ltxtAccountID.Attributes.Add("autocomplete", "off")
            ltxtAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & ltxtAccountID.ClientID & "')")
            'ajax support
            limgAccountID.Attributes.Add("onclick", "javascript: GetFullList('WC=" + Session("APAccountID") + "&txtBx=WriteCheckBankAccountAP&pfrmARRegister=true&ReqObj=0&reqtextbxName" + ltxtAccountID.ClientID + "=txtAccountID&flts=false','divFullList','" + ltxtAccountID.ClientID + "', false , '" + DirectCast(e.Item.FindControl("hdnAccountID"), HiddenField).ClientID + "',0 , true,true);")

            ' The "-split-" value marks an entry spread over several accounts, so there is no
            ' single name to show; an empty value means no account is set.
            If DirectCast(e.Item.FindControl("hdnAccountID"), HiddenField).Value <> "" AndAlso DirectCast(e.Item.FindControl("hdnAccountID"), HiddenField).Value <> "-split-" Then
                ltxtAccountID.Text = GetAccountDisplayName(DirectCast(e.Item.FindControl("hdnAccountID"), HiddenField).Value, False)
            End If

            ' Empty text counts as zero, so a blank row leaves the balance unchanged. Example:
            ' billed 100, paid 30 and a carried balance of 50 give a new balance of 120.
            ldecRecdAmt = CDec(IIf(String.IsNullOrEmpty(DirectCast(e.Item.FindControl("lblBilled"), Label).Text), 0, DirectCast(e.Item.FindControl("lblBilled"), Label).Text))
            ldecPaidAmt = CDec(IIf(String.IsNullOrEmpty(DirectCast(e.Item.FindControl("txtPaid"), TextBox).Text), 0, DirectCast(e.Item.FindControl("txtPaid"), TextBox).Text))

            ' BugID:13959
            fdRunningBalance = ldecRecdAmt - ldecPaidAmt + Me.ViewState("fdRunningBalance")
            ' Saving the value back lets the next row continue from this row's total.
            ViewState("fdRunningBalance") = fdRunningBalance

            ' The number of decimal places comes from the session setting.
            DirectCast(e.Item.FindControl("lblBalance"), Label).Text = FormatCurrency(fdRunningBalance, CInt(Session("DecimalPlacesForAmounts")))

            ' A negative balance is shown in a red tone and any other balance in black; both
            ' branches set the color, so each row gets its own color.
            If fdRunningBalance < 0 Then
                DirectCast(e.Item.FindControl("lblBalance"), Label).ForeColor = Color.FromArgb(235, 75, 48)
            Else
                DirectCast(e.Item.FindControl("lblBalance"), Label).ForeColor = Color.Black
            End If
            ' The Type cell arrives as a TransactionType number. Underscores in the enum name
            ' become spaces, so GENJRNL_Cash is shown as "GENJRNL Cash".
            If Not String.IsNullOrEmpty(e.Item.Cells(gp_GetCellIndex(gridAP, "Type")).Text) Then
                ' A DataGrid renders an empty cell as "&nbsp;", so only a real value is
                ' treated as a TransactionType number.
                If e.Item.Cells(gp_GetCellIndex(gridAP, "Type")).Text <> "&nbsp;" Then
                    lOper = [Enum].GetName(GetType(TransactionType), CInt(e.Item.Cells(gp_GetCellIndex(gridAP, "Type")).Text))
                    lOper = lOper.Replace("_", " ")
                    e.Item.Cells(gp_GetCellIndex(gridAP, "Type")).Text = lOper
                End If
            End If
            ' Called after the Type cell has been changed to its display name.
            fp_EditTransaction(e.Item)
        End If
    End Sub

    ''' <summary>
    ''' Settings are saved before the refresh so the refresh uses them. The page index goes back to
    ''' 0 because the new filter may produce fewer pages.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        fp_SaveDisplaySettings()
        gridAP.CurrentPageIndex = 0
        fp_RefreshForm()
    End Sub

    ''' <summary>
    ''' Empty date boxes default to today so gp_selStaticDate always receives dates; the refresh
    ''' handler is then reused, and it ignores its arguments.
    ''' </summary>
    Private Sub ddPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged
        If txtFromDate.Text = "" Then txtFromDate.Text = Now.ToShortDateString
        If txtToDate.Text = "" Then txtToDate.Text = Now.ToShortDateString


        gp_selStaticDate(ddPeriod.SelectedItem.Text, txtFromDate.Text, txtToDate.Text)

        lnkRefresh_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' DataGrid paging only takes effect once the grid is rebound, which fp_FillTransactions does.
    ''' </summary>
    Private Sub gridAP_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles gridAP.PageIndexChanged
        Me.gridAP.CurrentPageIndex = e.NewPageIndex

        fp_FillTransactions()
    End Sub

    ''' <summary>
    ''' A selected row is recorded only while ViewState("Operation") is "Select".
    ''' </summary>
    Private Sub gridAP_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gridAP.SelectedIndexChanged
        If ViewState("Operation") = "Select" Then
            fp_RecordTransaction(gridAP.SelectedItem)
        End If

    End Sub
    ''' <summary>
    ''' Returns False when there is no row or when update permission is missing. A row with an empty
    ''' ID cell is a new entry, and fp_ApEntry gets True for it; otherwise fp_ApEntry gets False.
    ''' Appending "" keeps a Nothing cell text from reaching the decode.
    ''' </summary>
    Private Function fp_Save(ByRef selectedRow As DataGridItem) As Boolean
        If selectedRow Is Nothing Then
            Return False
        Else
            hdnBlankEntryPresent.Value = "false"

            If Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text & "")) Then
                ' Any value already in the session is left as it is.
                If Session("pTransactionID") Is Nothing Then
                    'save id of selected transaction
                    If selectedRow IsNot Nothing Then
                        Session("pTransactionID") = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text)
                    End If
                End If
                ' Without update permission, the method shows the alert and falls through to
                ' return False.
                If Session("AllowUpdate_AP") = False Then
                    Alert.Show("You do not have permission to update record", "alert", False, "MID", "Information")
                Else
                    Return fp_ApEntry(selectedRow, False)
                End If
            Else
                Return fp_ApEntry(selectedRow, True)
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' With a vendor bill ID, this loads that bill's detail lines. With no ID, it only looks up the
    ''' ticked row, which can record that row's ID in the session. Any exception is logged rather
    ''' than thrown.
    ''' </summary>
    Private Sub fp_SplitVB(Optional ByVal ls_VendorBillID As String = "")
        Try
            Dim lobjSelectedRow As DataGridItem = Nothing
            'Get current selected row for given transaction type.
            If ls_VendorBillID = "" Then lobjSelectedRow = ff_GetSelectedRow()

            If ls_VendorBillID <> "" Then fp_fillGrid(ls_VendorBillID)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' fs_LastVendorBillID keeps the argument as it was passed in, before it is normalized.
    ''' </summary>
    Private Sub fp_fillGrid(ByVal sVendorBillID As String)
        Dim lsSQL As String
        Dim lstrExpression As String
        Dim newCol As DataColumn
        Dim lguidVendorBill As Guid

        fs_LastVendorBillID = sVendorBillID
        If sVendorBillID <> "" Then
            ' Text that is not a GUID becomes Guid.Empty, so the query always gets a well-formed
            ' GUID literal in the lowercase hyphenated form.
            If Guid.TryParse(sVendorBillID, lguidVendorBill) Then
                sVendorBillID = lguidVendorBill.ToString()
            Else
                sVendorBillID = Guid.Empty.ToString()
            End If
        End If
        lsSQL = "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID as ItemID, ExpenseLog.ProjectID as ProjectID, "
        lsSQL += "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
        lsSQL += "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
        lsSQL += "ExpenseLog.VendorBillID as VendorBillID, ExpenseLog.ELMemo as bMemo,'0' AS Type, ExpenseLog.ELBillable as Billable, ExpenseLog.ELXtra AS Xtra,ApprovedBy,ApprovalStatus, ELPosted as Approved, EmployeeID ,ExpenseLog.ClassID "
        lsSQL += "FROM ExpenseLog "
        ' This is only true when the argument was empty. "WHERE 1=2" returns no rows but keeps the
        ' column layout, so the table still has its columns.
        If sVendorBillID = "" Then
            lsSQL += "WHERE 1=2 "
        Else
            lsSQL += "WHERE ExpenseLog.VendorBillID ="
            ' For the SQL provider the GUID is a quoted braced string; other providers get the
            ' ODBC guid escape.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                lsSQL += "'{" & sVendorBillID & "}' "
            Else
                lsSQL += "{guid {" & sVendorBillID & "}} "
            End If
        End If
        ' UNION ALL stacks expense lines (Type '0') on top of time entries (Type '1'). Columns
        ' match by position and take their names from the first SELECT, so both lists must stay in
        ' the same order.
        lsSQL += "UNION ALL "
        lsSQL += "SELECT TimeEntry.TEID as gID, TimeEntry.ActivityID as ItemID,TimeEntry.ProjectID as "
        lsSQL += "ProjectID, TimeEntry.TEDescription as Description,  "
        lsSQL += "TimeEntry.TECostRate as Cost, TimeEntry.TEDate as dDate, "
        lsSQL += "TimeEntry.TEHours as Units, TimeEntry.TEBillStatus AS BillStatus, "
        lsSQL += "TimeEntry.VendorBillID as  VendorBillID, TimeEntry.TEMemo as bMemo, '1' AS Type, TimeEntry.TEBill as Billable,  TimeEntry.TEXtraWork AS Xtra, ApprovedBy, ApprovalStatus, TEPosted as Approved,EmployeeID , TimeEntry.ClassID FROM  "
        lsSQL += "TimeEntry "
        If sVendorBillID = "" Then
            lsSQL += "WHERE 1=2;"
        Else
            lsSQL += "WHERE TimeEntry.VendorBillID ="
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                lsSQL += "'{" & sVendorBillID & "}' "
            Else
                lsSQL += "{guid {" & sVendorBillID & "}};"
            End If
        End If
        ' Called before the session connection is read.
        gp_cnGlobal(True)
        dt_VenvorBillDetails = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSQL, True)
        ' Amount is an expression column built from Units and Cost, so the DataTable computes it
        ' from those two fields rather than storing it.
        lstrExpression = gf_GetDataExpression("Units", "Cost")
        newCol = New DataColumn("Amount", Type.GetType("System.Double"), lstrExpression)
        dt_VenvorBillDetails.Columns.Add(newCol)

        ' Kept in the session so later postbacks can reuse the loaded lines.
        Session("dt_VenvorBillDetails") = dt_VenvorBillDetails
    End Sub

    ''' <summary>
    ''' If several boxes are ticked, the last ticked row wins; if none is ticked, Nothing is
    ''' returned.
    ''' </summary>
    Private Function ff_GetSelectedRow() As DataGridItem
        Dim lobjCheckBox As CheckBox
        Dim llngCounter As Integer
        Dim lobjSelectedRow As DataGridItem = Nothing


        'Check which row is check, and return the cooresponding datagrid item.
        For llngCounter = 0 To gridAP.Items.Count - 1
            lobjCheckBox = (CType(gridAP.Items(llngCounter).FindControl("chkSelect"), CheckBox))
            If lobjCheckBox.Checked Then
                lobjSelectedRow = gridAP.Items(llngCounter)
            End If
        Next

        ' Only the first row found is recorded; later lookups do not overwrite it.
        If Session("pTransactionID") Is Nothing Then
            'save id of selected transaction
            If lobjSelectedRow IsNot Nothing Then
                Session("pTransactionID") = gf_CleanedHTMLDecode(lobjSelectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text)
            End If
        End If
        Return lobjSelectedRow
    End Function

    ''' <summary>
    ''' Requires a ticked row. A voided check ends the handler with no further message from this
    ''' code.
    ''' </summary>
    Private Sub lnkSplit_Click(sender As Object, e As EventArgs) Handles lnkSplit.Click
        Try

            Dim lobjSelectedRow As DataGridItem
            Dim lstrGLID As String

            lobjSelectedRow = Nothing

            lobjSelectedRow = ff_GetSelectedRow()

            If lobjSelectedRow Is Nothing Then
                Alert.Show("Please select record first.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            lo_TransactionType = gf_CleanTransactionType(lobjSelectedRow.Cells(gp_GetCellIndex(gridAP, "Type")).Text)
            lstrGLID = lobjSelectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text

            If gf_IsCheckVoid(lstrGLID) Then
                Exit Sub
            End If

            ' Bill payments and discounts are refused. Bills, bill credits and general journals
            ' open the split detail, and every other type goes to fp_NotSplitAbleEntry.
            Select Case lo_TransactionType
                Case TransactionType.BillPay, TransactionType.Discount
                    Alert.Show("Bill payment cannot be shown as a split in the register. To modify it, click Edit Transaction", "alert", False, "MID", "Information")

                Case TransactionType.Bill, TransactionType.GENJRNL, TransactionType.BillCredit, TransactionType.GENJRNL_Cash, TransactionType.GENJRNL_Accrual
                    fp_SplitDetail(lobjSelectedRow)
                Case Else
                    fp_NotSplitAbleEntry()
            End Select


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the ticked transaction, its details and its credit allocations, and clears links
    ''' from expense and time entries, all in one database transaction.
    ''' </summary>
    Public Sub fp_DeleteTransaction()
        Dim lstrSql As String
        Dim lstrVendorBillID As String
        Dim lstrVendorID As String
        Dim lstrBillNumber As String
        Dim loTransactionType As TransactionType
        Dim lstrTransactionID As String
        Dim lstrTransactionDate As String
        Dim lobjSelectedRow As DataGridItem
        Dim loAPTrans As OleDbTransaction
        Dim lguidVendorBill As Guid

        Try
            lobjSelectedRow = ff_GetSelectedRow()

            If lobjSelectedRow Is Nothing Then
                Alert.Show("Please select the row to be deleted.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            lstrVendorBillID = String.Empty
            lstrTransactionID = String.Empty
            lstrBillNumber = String.Empty
            ' This type is only used as the label written to the event log.
            loTransactionType = TransactionType.BillCredit

            lstrTransactionDate = CType(lobjSelectedRow.FindControl("txtDate"), TextBox).Text
            ' The check includes the closing date itself: a transaction dated exactly on that date
            ' is also refused. CDate parses both dates using the current culture.
            If lstrTransactionDate <> "" AndAlso Session("gs_ClosingDate").ToString <> "" AndAlso CDate(lstrTransactionDate) <= CDate(Session("gs_ClosingDate")) Then
                Alert.Show("Transaction with date prior to the closing date cannot be deleted.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            ' An ID that is not a GUID becomes Guid.Empty, so the statements then match nothing.
            lstrVendorBillID = lobjSelectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text
            If Guid.TryParse(lstrVendorBillID, lguidVendorBill) Then
                lstrVendorBillID = lguidVendorBill.ToString()
            Else
                lstrVendorBillID = Guid.Empty.ToString()
            End If

            lstrVendorID = CType(lobjSelectedRow.FindControl("txtVendorID"), TextBox).Text
            ' The bill number is used only as the reference in the event log.
            lstrBillNumber = CType(lobjSelectedRow.FindControl("txtBillNumber"), TextBox).Text

            'Delete Bill Credit record

            lstrSql = "delete from APTransactionDetails where ApTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lstrVendorBillID & "}}", " '{" & lstrVendorBillID & "}'")

            ' The session connection is opened if needed, and every statement below shares
            ' loAPTrans, so they apply together or not at all.
            If CType(Session("cnGlobal"), OleDbConnection).State = ConnectionState.Closed Then CType(Session("cnGlobal"), OleDbConnection).Open()
            loAPTrans = CType(Session("cnGlobal"), OleDbConnection).BeginTransaction

            Try
                ' Order: detail rows, then the header, then the credit allocations against this
                ' transaction, then unlinking of expense and time entries.
                gf_ExecuteQuery(lstrSql, CType(Session("cnGlobal"), OleDbConnection), loAPTrans)
                lstrSql = "DELETE FROM APTransactionTable WHERE ApTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lstrVendorBillID & "}}", " '{" & lstrVendorBillID & "}'")
                gf_ExecuteQuery(lstrSql, CType(Session("cnGlobal"), OleDbConnection), loAPTrans)

                'UnAllocate Bill Credit Amount applied to different bill against this bill credit.
                lstrSql = "DELETE FROM APCreditUsed WHERE BillCreditTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lstrVendorBillID & "}}", " '{" & lstrVendorBillID & "}'")
                gf_ExecuteQuery(lstrSql, CType(Session("cnGlobal"), OleDbConnection), loAPTrans)

                ' Expense lines go back to unpaid with no paid date, besides losing their link.
                lstrSql = "UPDATE ExpenseLog Set ELPaid=0, DatePaid=null,APTransactionID=NULL Where APTransactionID = "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lstrSql = lstrSql & " {guid {" & lstrVendorBillID & "}}"
                Else
                    lstrSql = lstrSql & " '{" & lstrVendorBillID & "}'"
                End If
                gf_ExecuteQuery(lstrSql, CType(Session("cnGlobal"), OleDbConnection), loAPTrans)

                ' Time entries only lose their link; their paid status is not touched.
                lstrSql = "UPDATE TimeEntry Set APTransactionID=NULL Where APTransactionID = "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lstrSql = lstrSql & " {guid {" & lstrVendorBillID & "}}"
                Else
                    lstrSql = lstrSql & " '{" & lstrVendorBillID & "}'"
                End If
                gf_ExecuteQuery(lstrSql, CType(Session("cnGlobal"), OleDbConnection), loAPTrans)

                Try
                    ' A failed commit is logged and reported, and no event-log entry is
                    ' written.
                    loAPTrans.Commit()
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                    Alert.Show("The transaction could not be deleted.", "alert", False, "MID", "Information")
                    Exit Sub
                End Try

                ' The log entry is written only after a successful commit.
                WriteToEventLogFile(Session("gs_UserID").ToString, loTransactionType.ToString.Trim, "Deleted", "Ref No.  : " & lstrBillNumber)

            Finally
                ' Disposing a transaction that was never committed rolls it back, so a failed
                ' statement leaves no partial delete.
                If loAPTrans IsNot Nothing Then loAPTrans.Dispose()
            End Try

            ' An exception raised earlier skips this refresh and is logged by the outer handler.
            fp_FillTransactions()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Delete permission is checked here, before the delete routine runs.
    ''' </summary>
    Private Sub lnkDeleteYes_Click(sender As Object, e As EventArgs) Handles lnkDeleteYes.Click
        If Session("AllowDelete_AP") = False Then
            Alert.Show("You do not have permission to delete transaction.", "alert", False, "MID", "Information")
        Else
            fp_DeleteTransaction()
        End If
    End Sub


#End Region


End Class
