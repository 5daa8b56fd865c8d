' Loads an accounts-payable transaction's header, account lines and time/expense item lines
' through OleDb adapters, and shows the account and item lines in two GridViews. The editable
' account and item tables are kept in ViewState between postbacks. fp_APTransactionTable has to
' run before fp_APItemTable, because the item query reads the header cached under
' "TransactionTable_CC" to decide whether costs are negated. Account rows carry a Mode of "Edit"
' when loaded from the database and "Add" when blank, and deleted "Edit" rows are collected in a
' separate ViewState table. Each grid's row commands set hdnAccountsOnly and change that grid's
' rows, and they also call the other grid's add routine with False.
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web.UI
Imports System.Data.OleDb

Partial Public Class CreditCard
    Inherits BasePage

    ''' <summary>
    ''' Removes the account line whose APTransDetailID matches the argument, and always leaves at
    ''' least one row to display. If ViewState holds no account table, nothing happens. Guid.Parse
    ''' throws FormatException when the argument is not a GUID.
    ''' </summary>
    Private Sub DeleteAccountRow(ByVal ApTransID As String)
        Dim dtAccountsSource As DataTable
        Dim i, j As Integer
        Dim drNew As DataRow

        AddNewItemRow(False)

        If ViewState("fdt_AccountsSource") IsNot Nothing Then
            dtAccountsSource = ViewState("fdt_AccountsSource")
            If Me.ViewState("fdt_DeletedAccounts") IsNot Nothing Then
                dt_DeleteAccount = ViewState("fdt_DeletedAccounts")
            Else
                ' Clone copies only the columns, so the deleted-accounts table starts empty with
                ' the same schema, which lets ImportRow below carry over every value.
                dt_DeleteAccount = dtAccountsSource.Clone
            End If

            ' With several rows, the matching row is found by ID; if none matches, nothing is
            ' removed but ViewState and the grid are still refreshed. With a single row, that row
            ' is removed whatever its ID and replaced by a blank row.
            If dtAccountsSource.Rows.Count > 1 Then
                For i = 0 To dtAccountsSource.Rows.Count - 1
                    If (CType(dtAccountsSource.Rows(i)("APTransDetailID"), Guid) = Guid.Parse(ApTransID)) Then
                        If dtAccountsSource.Rows(i)("Mode") = "Edit" Then
                            ' Rows loaded from the database are copied before Delete, because a
                            ' deleted row's current values can no longer be read.
                            dt_DeleteAccount.ImportRow(dtAccountsSource.Rows(i))
                        End If
                        dtAccountsSource.Rows(i).Delete()
                        ' AcceptChanges right after Delete removes the row physically and shifts
                        ' the indexes, so the loop has to stop at once.
                        dtAccountsSource.AcceptChanges()
                        Exit For
                    End If
                Next
            Else
                If dtAccountsSource.Rows(0)("Mode") = "Edit" Then
                    dt_DeleteAccount.ImportRow(dtAccountsSource.Rows(0))
                End If
                dtAccountsSource.Rows(0).Delete()
                dtAccountsSource.AcceptChanges()
                ' The loop runs exactly once and adds one blank "Add" row with a fresh Guid, so
                ' the grid never binds empty.
                For j = 0 To 0
                    drNew = dtAccountsSource.NewRow()
                    drNew("APTransDetailID") = Guid.NewGuid
                    drNew("Mode") = "Add"
                    dtAccountsSource.Rows.Add(drNew)
                Next

            End If
            ' Both tables are written back so the removal and the deleted-row list survive the
            ' next postback.
            ViewState("fdt_AccountsSource") = dtAccountsSource
            ViewState("fdt_DeletedAccounts") = dt_DeleteAccount

            fp_BindGrid(dtAccountsSource, gridAccountss)
        End If
    End Sub
    ''' <summary>
    ''' Binds through the table's single DefaultView, so a Sort set by an earlier call stays in
    ''' place when pSortExpression is empty. fp_toggle picks the direction: for example, "Amount"
    ''' with fp_toggle True gives "Amount ASC".
    ''' </summary>
    Private Sub fp_BindGrid(pDt As DataTable, ByRef pGrid As System.Web.UI.WebControls.GridView, Optional pSortExpression As String = "")
        Dim lo_DV As DataView = Nothing

        lo_DV = pDt.DefaultView
        If pSortExpression <> "" Then
            If fp_toggle = True Then
                lo_DV.Sort = pSortExpression & " " + "ASC"
            Else
                lo_DV.Sort = pSortExpression & " " + "DESC"
            End If
        End If

        pGrid.DataSource = Nothing
        pGrid.DataSource = lo_DV
        pGrid.DataBind()
    End Sub
    ''' <summary>
    ''' Loads APTransactionDetails rows, or only the schema when lb_SchemaOnly is True (WHERE 1=2
    ''' matches nothing). It keeps the full result in Session and filters it into the accounts grid
    ''' source. Type-10 rows are reshaped so their credit side is shown as the debit side. Any
    ''' exception is passed to gp_LogExceptionHandler.
    ''' </summary>
    Private Sub fp_APTransactionDetails(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransactionID As String = "")
        Dim cmdbuilder As OleDbCommandBuilder
        Dim ls_DetailsSQL As String
        Dim dtAccountsSource As DataTable
        Dim ls_TD_WhereCondition As String
        Dim drNew As DataRow
        Dim i As Integer
        Try
            ls_TD_WhereCondition = ""
            If APTransactionID <> "" Then
                ' Parsing and reformatting yields the canonical GUID text, so only GUID characters
                ' are spliced into the SQL. Bad input throws and lands in the Catch.
                APTransactionID = Guid.Parse(APTransactionID).ToString()
                ' Jet needs its {guid {...}} literal syntax; other providers compare against a
                ' braced string.
                If Context.Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                    ls_TD_WhereCondition = "AND AD.APTransactionID = {guid {" & APTransactionID & "}}"
                Else
                    ls_TD_WhereCondition = "AND AD.APTransactionID = '{" & APTransactionID & "}'"
                End If
            End If
            ls_DetailsSQL = "SELECT *,'Edit' AS Mode   "
            ls_DetailsSQL = ls_DetailsSQL & " FROM APTransactionDetails"
            If lb_SchemaOnly = True Then
                ls_DetailsSQL = ls_DetailsSQL & " WHERE 1=2; "
            Else
                ' The fragment is built with an "AD." prefix that this query does not use, so it
                ' is stripped: "AND AD.APTransactionID = ..." becomes "AND APTransactionID = ...".
                ls_DetailsSQL = ls_DetailsSQL & " WHERE 1=1 " + ls_TD_WhereCondition.Replace("AD.", "")
            End If
            da_TransactionDetails = New OleDbDataAdapter(ls_DetailsSQL, CType(Session("cnGlobal"), OleDbConnection))

            cmdbuilder = New OleDbCommandBuilder(da_TransactionDetails)
            ' With OverwriteChanges, the generated UPDATE and DELETE commands match rows by
            ' primary key only.
            cmdbuilder.ConflictOption = ConflictOption.OverwriteChanges
            ' The rows are cleared first because Fill into an existing table would otherwise
            ' append the same rows again on repeated calls.
            If ds_TransactionDetails.Tables("TransactionDetails") IsNot Nothing Then ds_TransactionDetails.Tables("TransactionDetails").Rows.Clear()
            da_TransactionDetails.Fill(ds_TransactionDetails, "TransactionDetails")

            For Each drNew In ds_TransactionDetails.Tables("TransactionDetails").Rows
                ' A null HasTE is treated as 0, so such rows pass the HasTE=0 filter below.
                If drNew("HasTE") Is DBNull.Value Then drNew("HasTE") = 0
                ' Rows flagged -1 get a zero DebitAmount. This also affects the unfiltered table
                ' stored in Session below.
                If drNew("HasTE") = -1 Then
                    drNew("DebitAmount") = 0
                End If
            Next
            If ds_TransactionDetails.Tables("TransactionDetails").Rows.Count > 0 Then
                ' Set True whenever detail rows exist; fp_APItemTable sets it back to False if any
                ' item rows load.
                hdnAccountsOnly.Value = True
            End If

            ' An empty clone is the fallback, so the grid still has every column when no row
            ' qualifies.
            dtAccountsSource = ds_TransactionDetails.Tables("TransactionDetails").Clone()
            Session("fdt_ReconcileDetails") = ds_TransactionDetails.Tables("TransactionDetails")
            If ds_TransactionDetails.Tables("TransactionDetails").Rows.Count > 0 Then
                ' The filter is checked for a non-zero length first, because CopyToDataTable
                ' throws InvalidOperationException when given no rows.
                If ds_TransactionDetails.Tables("TransactionDetails").Select("TransactionType<>" & 20 & "AND HasTE=0").Length > 0 Then
                    dtAccountsSource = ds_TransactionDetails.Tables("TransactionDetails").Select("TransactionType<>" & 20 & "AND HasTE=0").CopyToDataTable()
                End If
            End If

            ' Schema-only loads and empty results get one blank "Add" row. AcceptChanges marks it
            ' Unchanged, like the loaded rows.
            If (lb_SchemaOnly = True) Or (dtAccountsSource.Rows.Count = 0) Then

                For i = 0 To 0
                    drNew = dtAccountsSource.NewRow()
                    drNew("APTransDetailID") = Guid.NewGuid
                    drNew("Mode") = "Add"
                    dtAccountsSource.Rows.Add(drNew)
                Next
                dtAccountsSource.AcceptChanges()
            End If

            Dim li_RowCounter As Integer
            Dim ls_DebitAcct As String
            Dim ls_CreditAcct As String
            Dim lo_DebitAmount As Double
            Dim lo_CreditAmount As Double

            If dtAccountsSource.Rows.Count > 0 Then
                For li_RowCounter = 0 To dtAccountsSource.Rows.Count - 1
                    ' For type-10 rows the credit account and amount move into the debit columns
                    ' and the credit columns are cleared. For example, credit account B with 50
                    ' becomes debit account B with 50, and the credit side becomes null. A null
                    ' CreditAmount becomes a debit of 0.
                    If dtAccountsSource.Rows(li_RowCounter)("TransactionType").ToString = "10" Then
                        ls_DebitAcct = String.Empty
                        ls_CreditAcct = String.Empty
                        lo_DebitAmount = 0.0
                        lo_CreditAmount = 0.0
                        ls_DebitAcct = dtAccountsSource.Rows(li_RowCounter)("DebitAccountID").ToString
                        ls_CreditAcct = dtAccountsSource.Rows(li_RowCounter)("CreditAccountID").ToString
                        If Not IsDBNull(dtAccountsSource.Rows(li_RowCounter)("DebitAmount")) Then
                            lo_DebitAmount = dtAccountsSource.Rows(li_RowCounter)("DebitAmount")
                        End If

                        If Not IsDBNull(dtAccountsSource.Rows(li_RowCounter)("CreditAmount")) Then
                            lo_CreditAmount = dtAccountsSource.Rows(li_RowCounter)("CreditAmount")
                        End If

                        dtAccountsSource.Rows(li_RowCounter)("DebitAccountID") = ls_CreditAcct
                        dtAccountsSource.Rows(li_RowCounter)("CreditAccountID") = DBNull.Value
                        dtAccountsSource.Rows(li_RowCounter)("DebitAmount") = lo_CreditAmount
                        dtAccountsSource.Rows(li_RowCounter)("CreditAmount") = DBNull.Value
                    End If

                Next
                ' Accepting the changes makes the swapped values the rows' original state rather
                ' than pending edits.
                dtAccountsSource.AcceptChanges()
            End If

            ViewState("fdt_AccountsSource") = dtAccountsSource

            fp_BindGrid(dtAccountsSource, gridAccountss)

        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Loads the transaction header, or only its schema, and caches the table in ViewState under
    ''' "TransactionTable_CC" for fp_APItemTable. If an exception occurs, it is caught and the
    ''' method returns with no message.
    ''' </summary>
    Private Sub fp_APTransactionTable(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransactionID As String = "")
        Dim cmdbuilder As OleDbCommandBuilder
        Dim ls_SQl As String
        Try
            ls_SQl = "SELECT * FROM APTransactionTable "
            If lb_SchemaOnly = True Then
                ls_SQl = ls_SQl & " WHERE 1=2; "
            Else
                ls_SQl = ls_SQl & " WHERE 1=1 "
                If APTransactionID <> "" Then
                    APTransactionID = Guid.Parse(APTransactionID).ToString()
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        ls_SQl = ls_SQl & "AND APTransactionID = {guid {" & APTransactionID & "}}"
                    Else
                        ls_SQl = ls_SQl & "AND APTransactionID = '{" & APTransactionID & "}'"
                    End If
                End If
            End If


            da_APTransactionTable = New OleDbDataAdapter(ls_SQl, CType(Session("cnGlobal"), OleDbConnection))
            cmdbuilder = New OleDbCommandBuilder(da_APTransactionTable)
            cmdbuilder.ConflictOption = ConflictOption.OverwriteChanges

            If ds_APTransactionTable.Tables("TransactionTable") IsNot Nothing Then ds_APTransactionTable.Tables("TransactionTable").Rows.Clear()
            da_APTransactionTable.Fill(ds_APTransactionTable, "TransactionTable")
            ViewState("TransactionTable_CC") = ds_APTransactionTable.Tables("TransactionTable")

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds one item list from TimeEntry and ExpenseLog with UNION ALL, renaming each source's
    ''' columns to shared Item* names. The APTransDetailID argument is matched against the
    ''' APTransactionID column. Costs and amounts are negated when the cached header's
    ''' TransactionType equals TransactionType.CCCREDIT. The result goes to ViewState under
    ''' "fdt_ItemsSource" and is bound to gridItems.
    ''' </summary>
    Private Sub fp_APItemTable(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransDetailID As String = "")
        Dim ls_WhereCondition As String
        Dim cmdbuilder As OleDbCommandBuilder
        Dim ls_SQl As String
        Dim ls_NumberFormat As String
        Dim dtTrans As DataTable
        Dim drNew As DataRow
        Dim i As Integer

        Try
            dtTrans = New DataTable
            ' When no header is cached, dtTrans stays empty, every CCCREDIT test below is False,
            ' and costs keep their stored sign.
            If ViewState("TransactionTable_CC") IsNot Nothing Then
                dtTrans = ViewState("TransactionTable_CC")
            End If
            If lb_SchemaOnly = True Then
                ls_WhereCondition = " WHERE 1=2 "
            Else
                ls_WhereCondition = " WHERE 1=1 "
                If APTransDetailID <> "" Then
                    APTransDetailID = Guid.Parse(APTransDetailID).ToString()
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        ls_WhereCondition = ls_WhereCondition & " AND APTransactionID = {guid {" & APTransDetailID & "}}"
                    Else
                        ls_WhereCondition = ls_WhereCondition & " AND APTransactionID = '{" & APTransDetailID & "}'"
                    End If
                End If
            End If

            ls_SQl = "SELECT ActivityID AS ItemID,ProjectID,TEDescription AS ItemDescription,TEBill AS ItemBillable,"
            ls_SQl = ls_SQl & " aHours  AS ItemQuantity,"
            ' AndAlso reads Rows(0) only when a row exists and compares only a non-null value.
            ' Only the first header row decides the sign.
            If dtTrans.Rows.Count > 0 AndAlso dtTrans.Rows(0)("TransactionType") IsNot DBNull.Value AndAlso dtTrans.Rows(0)("TransactionType") = TransactionType.CCCREDIT Then
                ls_SQl = ls_SQl & " -1*TECostRate AS ItemCost,"
            Else
                ls_SQl = ls_SQl & " TECostRate AS ItemCost,"
            End If

            ' Commas in the session number format become dots before it is embedded in FORMAT; for
            ' example, "#,##0.00" becomes "#.##0.00".
            ls_NumberFormat = CStr(Session("NumberFormat")).Replace(",", ".")

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                If dtTrans.Rows.Count > 0 AndAlso dtTrans.Rows(0)("TransactionType") IsNot DBNull.Value AndAlso dtTrans.Rows(0)("TransactionType") = TransactionType.CCCREDIT Then
                    ' On SQL Server the product is cast to DECIMAL(32,4) and then rounded to
                    ' DecimalPlacesForAmounts digits. For example, 12.5 × 1.333 = 16.6625, which
                    ' becomes 16.66 with 2 places.
                    ls_SQl += "ROUND(CAST(-1*TECostRate*aHours AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                Else
                    ls_SQl += "ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                End If
            Else
                If dtTrans.Rows.Count > 0 AndAlso dtTrans.Rows(0)("TransactionType") IsNot DBNull.Value AndAlso dtTrans.Rows(0)("TransactionType") = TransactionType.CCCREDIT Then
                    ' Other providers use FORMAT, so ItemAmount comes back as formatted text
                    ' rather than a number.
                    ls_SQl += "FORMAT(-1*TECostRate*aHours,'" + ls_NumberFormat + "')" & " AS ItemAmount,"
                Else
                    ls_SQl += "FORMAT(TECostRate*aHours,'" + ls_NumberFormat + "')" & " AS ItemAmount,"
                End If
            End If


            ' The constant columns (DATATbl, SavedEntry, HasTE -1, ItemType, Mode) mark each row's
            ' source and saved state. Both SELECTs must list the same number of columns in the
            ' same order for UNION ALL.
            ls_SQl += " TEID AS ItemRecordID,LastUpdated,'TE' AS DATATbl,1 AS SavedEntry,ProjectName,ExpenseAccountID as Account,ClassID,-1 AS HasTE,VendorBillID,APTransactionID,'Activity' AS ItemType,'Edit' As Mode FROM TimeEntry " + ls_WhereCondition
            ls_SQl += " UNION ALL "
            ls_SQl = ls_SQl & "SELECT ExpID AS ItemID,ProjectID,ELDescription AS ItemDescription,ELBillable AS ItemBillable,"
            ls_SQl = ls_SQl & " ELUnits  AS ItemQuantity,"
            If dtTrans.Rows.Count > 0 AndAlso dtTrans.Rows(0)("TransactionType") IsNot DBNull.Value AndAlso dtTrans.Rows(0)("TransactionType") = TransactionType.CCCREDIT Then
                ls_SQl = ls_SQl & " -1*ELCost AS ItemCost,"
            Else
                ls_SQl = ls_SQl & " ELCost AS ItemCost,"
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                If dtTrans.Rows.Count > 0 AndAlso dtTrans.Rows(0)("TransactionType") IsNot DBNull.Value AndAlso dtTrans.Rows(0)("TransactionType") = TransactionType.CCCREDIT Then
                    ls_SQl += "ROUND(CAST(-1*ELCost*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                Else
                    ls_SQl += "ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                End If
            Else
                If dtTrans.Rows.Count > 0 AndAlso dtTrans.Rows(0)("TransactionType") IsNot DBNull.Value AndAlso dtTrans.Rows(0)("TransactionType") = TransactionType.CCCREDIT Then
                    ls_SQl += "FORMAT(-1*ELCost*ELUnits,'" + ls_NumberFormat + "')" & " AS ItemAmount,"
                Else
                    ls_SQl += "FORMAT(ELCost*ELUnits,'" + ls_NumberFormat + "')" & " AS ItemAmount,"
                End If
            End If

            ' The expense half supplies '' for ProjectName so its column list lines up with the
            ' time-entry half.
            ls_SQl += " ELID AS ItemRecordID,LastUpdated,'EL' AS DATATbl,1 AS SavedEntry,'' AS ProjectName,ExpenseAccountID AS Account,ClassID,-1 AS HasTE,VendorBillID,APTransactionID,'Expense' AS ItemType,'Edit' As Mode FROM ExpenseLog " + ls_WhereCondition
            da_APItemTable = New OleDbDataAdapter(ls_SQl, CType(Session("cnGlobal"), OleDbConnection))
            cmdbuilder = New OleDbCommandBuilder(da_APItemTable)
            ' The rows are cleared before Fill so repeated loads do not pile up duplicates.
            If ds_APItemTable.Tables("TimeExpense") IsNot Nothing Then ds_APItemTable.Tables("TimeExpense").Rows.Clear()
            da_APItemTable.Fill(ds_APItemTable, "TimeExpense")

            ' Item rows override the True set by fp_APTransactionDetails, and a still-empty value
            ' defaults to False.
            If ds_APItemTable.Tables("TimeExpense").Rows.Count > 0 Then
                hdnAccountsOnly.Value = False
            End If
            If hdnAccountsOnly.Value = "" Then hdnAccountsOnly.Value = False

            ' A blank "Add" row is added when no items exist. Unlike the account placeholder, it
            ' is not accepted, so it stays in the Added state.
            If (lb_SchemaOnly = True) Or (ds_APItemTable.Tables("TimeExpense").Rows.Count = 0) Then
                For i = 0 To 0
                    drNew = ds_APItemTable.Tables("TimeExpense").NewRow()
                    drNew("ItemBillable") = False
                    drNew("ItemRecordID") = Guid.NewGuid
                    drNew("Mode") = "Add"
                    ds_APItemTable.Tables("TimeExpense").Rows.Add(drNew)
                Next
            End If
            ViewState("fdt_ItemsSource") = ds_APItemTable.Tables("TimeExpense")
            ' The count includes the blank placeholder row when one was added.
            hdnNoOfRows.Value = ds_APItemTable.Tables("TimeExpense").Rows.Count

            gridItems.DataSource = Nothing
            gridItems.DataSource = ds_APItemTable.Tables("TimeExpense")
            gridItems.DataBind()
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets hdnAccountsOnly to "True" for every command. For "DeleteRow", the command argument is
    ''' the row's APTransDetailID.
    ''' </summary>
    Private Sub gridAccountss_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridAccountss.RowCommand
        Dim OBJ_apTransFactory As mdlAP.APWriteChecks = New mdlAP.APWriteChecks()

        hdnAccountsOnly.Value = "True"
        If e.CommandName = "DeleteRow" Then
            Dim ls_APTransID As String = e.CommandArgument.ToString()
            DeleteAccountRow(ls_APTransID)
        ElseIf (e.CommandName = "AddNewAccount") Then
            AddNewAccountRow(True)
            AddNewItemRow(False)
        End If
    End Sub
    ''' <summary>
    ''' Prepares each account row for the page. It wires client-side lookup scripts, keeps the raw
    ''' account ID in a hidden field and shows a display name instead, and binds the class list. The
    ''' header row clears hdnHeaderText, so the first data row with an account decides it.
    ''' </summary>
    Private Sub gridAccountss_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gridAccountss.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim ls_Result As String
            Dim lb_DDL As DropDownList
            Dim lb_HiddenField As HiddenField
            Dim lblClass As Label = DirectCast(e.Row.FindControl("lblClassName"), Label)
            Dim lbl_AccountID As TextBox = DirectCast(e.Row.FindControl("txtAccountID"), TextBox)
            Dim lbl_Lookup As Image = DirectCast(e.Row.FindControl("imgListAccountID"), Image)
            lb_DDL = DirectCast(e.Row.FindControl("ddClassAcct"), DropDownList)
            lb_HiddenField = DirectCast(e.Row.FindControl("hdnAccountID"), HiddenField)
            ' Reads the class ID by column position. Reordering the grid columns breaks this.
            ' Empty bound cells render as &nbsp;, which is stripped.
            Dim ls_SelectedFieldValue As String = e.Row.Cells(7).Text.Replace("&nbsp;", "")
            ' Typing a "[" clears the box; otherwise the BankAccounts lookup runs and fills the
            ' row's hidden account field.
            lbl_AccountID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccounts','false','','" + lbl_AccountID.ClientID + "','" + CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID + "','0',true,'hdnAccountType',true);")
            lbl_AccountID.Attributes.Add("autocomplete", "off")
            ' On blur, the suggestion list is hidden and ValidateTransaction runs with this row's
            ' index.
            lbl_AccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + lbl_AccountID.ClientID + "');ValidateTransaction(this," & e.Row.RowIndex & ",true);")
            If lbl_AccountID.Text <> "" Then
                ' Only the part before the first dot is passed; for example, "4000.01" sends
                ' "4000". A result of "1" sets the header to "Project", "0" sets "Vendor", and
                ' anything else leaves it blank.
                ls_Result = fp_PutAccountLineDetails(lbl_AccountID.Text.Split(".")(0), String.Empty, False, "", True)
                If hdnHeaderText.Value = "" Then
                    If ls_Result = "1" Then
                        hdnHeaderText.Value = "Project"
                    ElseIf ls_Result = "0" Then
                        hdnHeaderText.Value = "Vendor"
                    Else
                        hdnHeaderText.Value = ""
                    End If
                End If
                ' The raw ID goes into the hidden field before the textbox is overwritten with the
                ' display name, so the ID is kept on postback.
                lb_HiddenField.Value = lbl_AccountID.Text
                lbl_AccountID.Text = GetAccountDisplayName(lbl_AccountID.Text.Trim, False)
            End If

            'Bind Class DropDown
            lb_DDL.DataTextField = "ClassName"
            lb_DDL.DataValueField = "ClassID"
            lb_DDL.DataSource = ViewState("ClassIDTable")
            lb_DDL.DataBind()

            ' The value read from cell 7 must match a ClassID in the list bound from
            ' "ClassIDTable".
            lb_DDL.SelectedValue = ls_SelectedFieldValue
            If CType(e.Row.FindControl("txtAccountAmount"), TextBox).Text.Trim <> "" Then
                ' The text is converted to Decimal and rounded half away from zero; for example,
                ' "12.345" with 2 places becomes 12.35. Non-numeric text throws here.
                CType(e.Row.FindControl("txtAccountAmount"), TextBox).Text = Decimal.Round(CType(e.Row.FindControl("txtAccountAmount"), TextBox).Text, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)
            End If
            ' The name box uses the same "["-clearing lookup, but with the Name source and no
            ' hidden field.
            CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','Name','false','','" + CType(e.Row.FindControl("txtName"), TextBox).ClientID + "');")
            CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + CType(e.Row.FindControl("txtName"), TextBox).ClientID + "');")
        ElseIf e.Row.RowType = DataControlRowType.Header Then
            hdnHeaderText.Value = ""
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the account grid's handler for item rows, with hdnAccountsOnly set to "False". For
    ''' "DeleteRow", the command argument is the item row's ID string.
    ''' </summary>
    Private Sub gridItems_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridItems.RowCommand
        Dim OBJ_apTransFactory As mdlAP.APWriteChecks = New mdlAP.APWriteChecks()
        hdnAccountsOnly.Value = "False"

        If e.CommandName = "DeleteRow" Then
            Dim ls_APTransDetailID As String = e.CommandArgument.ToString()
            DeleteItemRow(ls_APTransDetailID)
        ElseIf (e.CommandName = "AddNewItem") Then
            AddNewItemRow(True)
            AddNewAccountRow(False)
        End If
    End Sub

End Class
