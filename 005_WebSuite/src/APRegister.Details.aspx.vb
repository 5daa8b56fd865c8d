' Builds the SQL that writes and reads AP transaction detail rows, and drives the expandable
' split-detail grids under each row of gridAP. Every statement is assembled as text, and its
' syntax branches on Session("gs_DataProvider"). "JET" selects the {guid {…}} form for
' identifiers, "SQL" selects quoted dates, and any other value gets quoted braces for identifiers
' and #-delimited dates. Loaded detail rows are shared through the page-level dt_VenvorBillDetails
' table and the Session("dt_VenvorBillDetails") copy. fp_SplitDetail picks a loader from the row's
' type, and fp_FillChildGrid then binds one of the two child grids. ViewState("FromAddRow") skips
' the reload so that rows already held in the session are kept.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports WebSuite.mdlAP
Partial Public Class APRegister
    Inherits BasePage

    ''' <summary>
    ''' Checks an identifier before it is pasted into SQL text. Null or empty input comes back
    ''' unchanged. Any other text that Guid.TryParse rejects throws FormatException, so no statement
    ''' is built from it. Text that parses is returned as given, not reformatted, so the braces
    ''' around it are added by the caller.
    ''' </summary>
    Private Shared Function ff_GuidText(ByVal value As String) As String
        Dim lg_Value As Guid
        If String.IsNullOrEmpty(value) Then Return value
        If Not Guid.TryParse(value, lg_Value) Then
            Throw New FormatException("Invalid identifier.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Inserts one APTransactionDetails row through gf_ExecuteQuery on the given connection and
    ''' optional transaction, and returns that call's result. Values are concatenated in the same
    ''' order as the 19-column list, so a value added, removed or moved here must also change in the
    ''' column list.
    ''' </summary>
    Public Function fp_InsertIntoApTransactionDetail(ByVal APTransDetailID As String,
                                      ByVal APTransactionID As String,  _
                                      ByVal TransactionDate As DateTime, _
                                      ByVal TransactionType As Integer, _
                                      ByVal Ref As String, _
                                      ByVal PayeeName As String, _
                                      ByVal PayeeID As String, _
                                      ByVal isCleared As Integer, _
                                      ByVal DebitAccountID As String, _
                                      ByVal CreditAccountID As String,  _
                                      ByVal TransactionMemo As String, _
                                      ByVal DueDate As Nullable(Of DateTime), _
                                      ByVal DebitAmount As Nullable(Of Decimal), _
                                      ByVal CreditAmount As Nullable(Of Decimal), _
                                      ByVal LastUpdated As DateTime, _
                                      ByVal LastUpdatedBy As String,  _
                                      ByVal AccountLineID As String, _
                                      ByVal createdon As DateTime, _
                                      ByRef lc_Connection As OleDbConnection, _
                                      Optional  ByRef tTransaction As OleDbTransaction = Nothing) As Integer
        Dim ls_SQL As String = ""
        Dim ls_ThisAccountID As String

        ' Each value fragment up to LastUpdatedBy ends with its own comma. The AccountLine
        ' fragment has no trailing comma, so the createdOn and ThisAccountID fragments after it
        ' start with one.
        ls_SQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
        ls_SQL += "Ref,PayeeID,isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,"
        ls_SQL += "LastUpdated,LastUpdatedBy,AccountlineID,AccountlineIDType,createdOn,ThisAccountID ) VALUES ("

        'APTransDetailID
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ' An ID G becomes {guid {G}} under JET and '{G}' under every other provider.
            ' ff_GuidText throws first if G is not a GUID.
            ls_SQL = ls_SQL + " {guid {" & ff_GuidText(APTransDetailID) & "}},"
        Else
            ls_SQL = ls_SQL + " '{" & ff_GuidText(APTransDetailID) & "}',"
        End If

        'APTransactionID
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_SQL = ls_SQL + " {guid {" & ff_GuidText(APTransactionID) & "}},"
        Else
            ls_SQL = ls_SQL + " '{" & ff_GuidText(APTransactionID) & "}',"
        End If

        'TransactionDate
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ' The date is passed to MakeUSDATE as given, with no time-zone conversion, unlike
            ' LastUpdated below.
            ls_SQL = ls_SQL + "'" & MakeUSDATE(TransactionDate, False) & "',"
        Else
            ls_SQL = ls_SQL + "#" & MakeUSDATE(TransactionDate, False) & "#,"
        End If

        'TransactionType
        ls_SQL = ls_SQL & TransactionType & ","

        ' Ref
        If String.IsNullOrEmpty(Ref) Then
            ls_SQL = ls_SQL & " Null,"
        Else
            ' Single quotes are doubled so that the text stays inside one literal. For example,
            ' it's becomes 'it''s'.
            ls_SQL = ls_SQL & " '" & Replace(Ref, "'", "''") & "',"
        End If

        'PayeeID
        If Not String.IsNullOrEmpty(PayeeID) Then
            ls_SQL = ls_SQL + "'" & Replace(PayeeID, "'", "''") + "',"
        Else
            ls_SQL += "NULL,"
        End If

        'isCleared
        ls_SQL = ls_SQL & isCleared.ToString & ","

        'DebitAccountID
        If Not String.IsNullOrEmpty(DebitAccountID) Then
            ' Sets ls_ThisAccountID, the last column of the insert.
            ls_SQL += "'" & Replace(DebitAccountID, "'", "''") & "',"
            ls_ThisAccountID = DebitAccountID
        Else
            ls_SQL = ls_SQL & " NULL ,"
        End If


        'CreditAccountID
        If Not String.IsNullOrEmpty(CreditAccountID) Then
            ls_SQL += "'" & Replace(CreditAccountID, "'", "''") & "',"
            ' This runs after the debit branch, so the credit account wins when both are given.
            ' With debit A1 and credit B2, ThisAccountID is B2.
            ls_ThisAccountID = CreditAccountID
        Else
            ls_SQL = ls_SQL & " NULL ,"
        End If

        'TransactionMemo
        If String.IsNullOrEmpty(TransactionMemo) Then
            ls_SQL = ls_SQL & " Null,"
        Else
            ls_SQL = ls_SQL & " '" & Replace(TransactionMemo, "'", "''") & "',"
        End If

        'DueDate
        If Not DueDate.HasValue Then
            ls_SQL += "NULL ,"
        Else
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' The nullable date is turned into a string and back with CDate before formatting.
                ' Both conversions use the current culture.
                ls_SQL = ls_SQL & "'" + MakeUSDATE(CDate(DueDate.Value.ToString), False) & "',"
            Else
                ls_SQL = ls_SQL & "#" + MakeUSDATE(CDate(DueDate.Value.ToString), False) & "#,"
            End If
        End If

        'DebitAmount
        If DebitAmount.HasValue Then
            ' Amounts go through Double and gf_CleanNumber and are written unquoted as numeric
            ' literals.
            ls_SQL = ls_SQL & gf_CleanNumber(Convert.ToDouble(DebitAmount.Value)) & ","
        Else
            ls_SQL = ls_SQL & " NULL,"
        End If

        'CreditAmount
        If CreditAmount.HasValue Then
            ls_SQL = ls_SQL & gf_CleanNumber(Convert.ToDouble(CreditAmount.Value)) & ","
        Else
            ls_SQL = ls_SQL & " NULL,"
        End If


        'LastUpdated
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ' LastUpdated is the only date converted, from the server's local zone to UTC, before
            ' it is formatted.
            ls_SQL = ls_SQL & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(LastUpdated), False) & "',"
        Else
            ls_SQL = ls_SQL & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(LastUpdated), False) & "#,"
        End If

        'LastUpdatedBy
        If String.IsNullOrEmpty(LastUpdatedBy) Then
            ls_SQL += " Null,"
        Else
            ls_SQL += "'" & Replace(LastUpdatedBy, "'", "''") & "',"
        End If

        'AccountLineID ,AccountlineIDType default 0
        If String.IsNullOrEmpty(AccountLineID) Then
            ' Fills both AccountlineID and AccountlineIDType with Null when there is no line ID.
            ' Otherwise the ID is quoted and the type is written as 0.
            ls_SQL += " Null , Null "
        Else
            ls_SQL += "'" & Replace(AccountLineID, "'", "''") & "'," & 0
        End If

        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ls_SQL = ls_SQL & ",'" & MakeUSDATE(createdon, False) & "'"
        Else
            ls_SQL = ls_SQL & ",#" & MakeUSDATE(createdon, False) & "#"
        End If

        If Not String.IsNullOrEmpty(ls_ThisAccountID) Then
            ls_SQL += ",'" & Replace(ls_ThisAccountID, "'", "''") & "'"
        Else
            ls_SQL = ls_SQL & ",Null "
        End If

        '-- end of insert into
        ls_SQL += ")"

        ' line separater
        ls_SQL += ";"

        ' The trailing semicolon is part of the command text handed to gf_ExecuteQuery.
        Return gf_ExecuteQuery(ls_SQL, lc_Connection, tTransaction)
    End Function

    ''' <summary>
    ''' will add one row for new Lines
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddNewItemRow(Optional ByVal AddNewRecord As Boolean = False, Optional ByVal isUpdate As Boolean = False)
        'Will Only Handle new Lines entry
        Try
            'If default value is False, only one row will be added in the grid'
            If Not Session("dt_VenvorBillDetails") Is Nothing Then
                ' Does nothing when the session holds no detail table. It appends a blank row only
                ' when AddNewRecord is set or the table is empty, so repeated calls with the
                ' default keep at most one placeholder row. Exceptions are logged and not
                ' rethrown.
                Dim ldt_Table As DataTable
                Dim ldr_newRow As DataRow
                ldt_Table = Session("dt_VenvorBillDetails")

                If AddNewRecord OrElse ldt_Table.Rows.Count = 0 Then
                    ' New rows take column defaults, such as the CreatedOn default set by the
                    ' loaders below.
                    ldr_newRow = ldt_Table.NewRow
                    ldt_Table.Rows.Add(ldr_newRow)
                End If

                ' The same table object goes back into the session, so the page-level and session
                ' references stay shared.
                Session("dt_VenvorBillDetails") = ldt_Table
            End If
        Catch er As Exception
            gp_LogExceptionHandler(er, False, "")
        End Try
    End Sub

    Private Sub fp_FillGridWithAPTransaction(Optional ByVal ls_APTransactionID As String = "", Optional ByVal isNewGENEntry As Boolean = False)
        ' Returns at once for an empty transaction ID. With isNewGENEntry set and a table already
        ' loaded, the query is skipped and the existing table is republished to the session.
        Dim ls_SQL = ""
        If String.IsNullOrEmpty(ls_APTransactionID) Then
            Exit Sub
        End If

        If Not isNewGENEntry OrElse dt_VenvorBillDetails Is Nothing Then
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Folds each detail row's credit and debit sides into one AccountID, Amount and
                ' AccountType. The account and the amount are chosen separately. A row with
                ' creditAccountID B2, creditAmount 0 and debitAmount 30 shows AccountID B2, Amount
                ' 30 and type Credit.
                ls_SQL = "select APTransDetailid as ID,iif(len(creditAccountID)>0,creditAccountID,debitAccountID) as AccountID  " &
                         ",iif(creditAmount>0,creditAmount,debitAmount) as Amount ,payeeid, TransactionMemo " &
                          ",iif(len(creditaccountid)>0,'Credit','debit') as AccountType,createdOn,TransactionType, ClassID from APTransactionDetails APD  " &
                          "where ApTransactionID = {guid {" & ff_GuidText(ls_APTransactionID) & "}} "
            Else
                ' The same folding as the JET query, written with CASE because IIF is JET syntax.
                ls_SQL = "select APTransDetailid as ID,case" &
                          "  when len(creditAccountID)>0 then creditAccountID else debitAccountID " &
                          "end as AccountID  " &
                           ",case when creditAmount>0 then creditAmount else debitAmount end as Amount ,payeeid, TransactionMemo " &
                          ",case when len(creditaccountid)>0 then 'Credit' else 'debit' end as AccountType,createdOn,TransactionType , ClassID from APTransactionDetails APD  " &
                          "where ApTransactionID = '{" & ff_GuidText(ls_APTransactionID) & "}' "
            End If

            dt_VenvorBillDetails = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQL, True)
            ' DefaultValue is a fixed value, so every row added later gets this load time, not the
            ' time it was added.
            dt_VenvorBillDetails.Columns("CreatedOn").DefaultValue = DateTime.UtcNow
        End If
        Session("dt_VenvorBillDetails") = dt_VenvorBillDetails
        ' A fresh GUID is stored on every call that gets past the empty-ID check.
        fs_LastVendorBillID = Guid.NewGuid.ToString
    End Sub

    Private Sub fp_FillGridWithBillCreditDetail(Optional ByVal ls_APTransactionID As String = "", Optional ByVal isNewCreditEntry As Boolean = False)
        Dim ls_SQL = ""
        ' New credit entries query with the false condition 1>2. This returns no rows but gives
        ' the table the same columns as an existing entry, so rows can be added to it.
        If isNewCreditEntry Then
            ls_SQL = "select APTransDetailid as ID,creditAccountID as AccountID  " &
                   ",creditAmount as Amount , TransactionMemo " &
                    ",null as AccountType,createdOn, payeeid,TransactionType from APTransactionDetails APD  " &
                    " where 1>2 "

            dt_VenvorBillDetails = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQL, True)
        ElseIf Not isNewCreditEntry Then
            ' Existing bill credits load only their credit columns, with AccountType as null.
            ls_SQL = "select APTransDetailid as ID,creditAccountID as  AccountID  " &
                   ",creditAmount as Amount , TransactionMemo,null as AccountType, " &
                   "createdOn,payeeid ,TransactionType from APTransactionDetails APD  " &
                    "where ApTransactionID = " & If(UCase(Session("gs_DataProvider")) = "JET", "{guid {" & ff_GuidText(ls_APTransactionID) & "}}", "'{" & ff_GuidText(ls_APTransactionID) & "}'")
            dt_VenvorBillDetails = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQL, True)
            dt_VenvorBillDetails.Columns("CreatedOn").DefaultValue = DateTime.UtcNow
        End If
        Session("dt_VenvorBillDetails") = dt_VenvorBillDetails
    End Sub

    Private Sub fp_SplitDetail(ByVal pGridRow As DataGridItem)
        Dim GridCells As TableCellCollection = pGridRow.Cells
        Dim ls_ID, ls_VendorBillID As String
        Dim ll_TransactionType As mdlAP.TransactionType

        ' When the row has a vendor bill, count its Bill-type detail lines whose HasTE is not -1.
        ' Any such line stops the split before session state or grids are touched.
        ls_VendorBillID = gf_CleanedHTMLDecode(GridCells(gp_GetCellIndex(gridAP, "VendorBillID")).Text)
        ' A vendor bill with any Bill detail line whose HasTE is not -1 is not split at
        ' all, and no child grid is shown.
        If ls_VendorBillID <> "" Then
            Dim strSQL = "SELECT Count(*)  FROM  APTransactionDetails " & _
                      "WHERE TransactionType=" & TransactionType.Bill & "  AND VendorBillID= "
            strSQL += IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & ff_GuidText(ls_VendorBillID) & "'", "{guid {" & ff_GuidText(ls_VendorBillID) & "}}") & " AND HasTE <> -1; "
            If CInt(gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))) > 0 Then

                Exit Sub
            End If
        End If

        ' An empty Type cell is treated as BillCredit. The result goes into the page-level
        ' lo_TransactionType, which the branches below and the child grid read.
        If String.IsNullOrEmpty(gf_CleanedHTMLDecode(GridCells(gp_GetCellIndex(gridAP, "Type")).Text & ""))  Then
            lo_TransactionType = TransactionType.BillCredit
        Else
            lo_TransactionType = mdlAP.gf_CleanTransactionType(GridCells(gp_GetCellIndex(gridAP, "Type")).Text)
        End If

        ' An empty TransactionType cell means Check. Otherwise Enum.Parse accepts a member name or
        ' number and throws on any other text.
        If  String.IsNullOrEmpty(gf_CleanedHTMLDecode(GridCells(gp_GetCellIndex(gridAP, "TransactionType")).Text & ""))  Then
            ll_TransactionType = TransactionType.Check
        Else
            ll_TransactionType = CShort([Enum].Parse(GetType(TransactionType), GridCells(gp_GetCellIndex(gridAP, "TransactionType")).Text))
        End If
        ls_ID = gf_CleanedHTMLDecode(GridCells(gp_GetCellIndex(gridAP, "ID")).Text)

        ' The row's ID and type are stored in the session for the child-grid code.
        Session("pTransactionID") = Nothing 'for the child grid method
        Session("pTransactionID") = ls_ID
        Session("pTransactionType") = Nothing
        Session("pTransactionType") = lo_TransactionType 'for the child grid method

        If lo_TransactionType = TransactionType.BillCredit Then
            ' When FromAddRow is set, the reload is skipped so that rows already added to the
            ' session table survive this redraw.
            If Me.ViewState("FromAddRow") = False Then
                fp_FillGridWithBillCreditDetail(ls_ID)
            End If

            fp_FillChildGrid(pGridRow, "gridSplitAccount", lo_TransactionType)
        ElseIf lo_TransactionType = TransactionType.GENJRNL OrElse _
             lo_TransactionType = TransactionType.GENJRNL_Accrual OrElse _
             lo_TransactionType = TransactionType.GENJRNL_Cash Then
            ' Of the journal types, only rows whose TransactionType cell is JRNL_PARENT_ENTRY load
            ' and show the account split. Every other row raises the no-split dialog and leaves
            ' FromAddRow as it is.
            If ll_TransactionType <> TransactionType.Check AndAlso _
                ll_TransactionType = TransactionType.JRNL_PARENT_ENTRY Then
                If Me.ViewState("FromAddRow") = False Then
                    fp_FillGridWithAPTransaction(ls_ID)
                End If

                fp_FillChildGrid(pGridRow, "gridSplitAccount", lo_TransactionType)

            Else
                'cant split this entry
                fp_NotSplitAbleEntry()
                Exit Sub
            End If
        Else
            ' Types other than bill credits and journals go through fp_SplitVB, and the item grid
            ' appears only when the row carries a vendor bill ID.
            fp_SplitVB(ls_VendorBillID)
            If ls_VendorBillID <> "" Then
                fp_FillChildGrid(pGridRow, "gridSplitItems", lo_TransactionType)
            End If
        End If

        ' Clears the add-row flag so that the next expansion reloads from the database.
        Me.ViewState("FromAddRow") = False
        Exit Sub
    End Sub

    Private Sub fp_NotSplitAbleEntry()
        ' Sets the hidden field's value to "true" and shows no grid.
        hdnNoSplitDialog.Value = "true"
    End Sub

    Private Sub lnkYesGoParent_Click(sender As Object, e As EventArgs) Handles lnkYesGoParent.Click
        Try
            Dim ls_ID As String
            Dim lt_GridSelectedRow As DataGridItem
            Dim GridCells As TableCellCollection
            Dim lt_AccountID, lt_AccountType, ls_sql As String
            Dim ldt_Table As DataTable

            ' Works from the selected gridAP row. With no selection it shows an alert and stops.
            lt_GridSelectedRow = ff_GetSelectedRow()
            If lt_GridSelectedRow Is Nothing Then
                Alert.Show("Please select the row to be deleted.", "alert", False, "MID", "Information")
                Exit Sub
            End If
            GridCells = lt_GridSelectedRow.Cells
            ' The row ID is checked by ff_GuidText, and the checked value is later embedded
            ' without being checked again.
            ls_ID = ff_GuidText(GridCells(gp_GetCellIndex(gridAP, "ID")).Text)

            ' Gets the account type name for the GENJRNL detail line of the transaction with this
            ' ID. The subquery is compared with =, so it must yield a single account. On failure
            ' an error reaches the catch below, where it is logged and the click does nothing.
            ls_sql = "SELECT AccountTypeName,AccountID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID = AccountTypeList.AccountTypeID" & _
                            " WHERE AccountID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_sql = ls_sql & "(select iif(isnull(creditaccountid),debitaccountid,creditaccountid) as accountid from ApTransactionDetails where APTransactionID= {guid {" & ls_ID & "}} and TransactionType=" & TransactionType.GENJRNL & ")"
            Else
                ls_sql = ls_sql & "(select isnull(creditaccountid,debitaccountid) as accountid from ApTransactionDetails where APTransactionID= '{" & ls_ID & "}' and TransactionType=" & TransactionType.GENJRNL & ")"
            End If

            ldt_Table = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_sql, True)

            ' No matching account means no journal is opened.
            If ldt_Table Is Nothing OrElse ldt_Table.Rows.Count = 0 Then
                Exit Sub
            End If

            lt_AccountType = ldt_Table.Rows(0)("AccountTypeName").ToString
            lt_AccountID = ldt_Table.Rows(0)("AccountID").ToString

            ' When the account is the session's AP account, the selected ID is taken to be a
            ' detail ID and replaced by its parent APTransactionID.
            If lt_AccountID = Session("APAccountID") Then
                Dim GL_ID As String = gf_ExecuteQueryScalar("SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_ID & "}}", " '{" & ls_ID & "}'") & ";", CType(Session("cnGlobal"), OleDbConnection))
                ls_ID = GL_ID
            End If

            Session("pTransactionID") = Nothing
            ' The script block is keyed by account type, so ASP.NET registers only the first block
            ' per key in one request.
            ClientScript.RegisterClientScriptBlock(GetType(APRegister), lt_AccountType, gf_OpenJournal(lt_AccountType, lt_AccountID, ls_ID))
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' its possible to create more than one detail filling grid:gridsplititem,gridsplitAccount
    ''' </summary>
    ''' <param name="pGridRow">grid row that holds the child grid</param>
    ''' <param name="childGridName">which grid needs to be made available</param>
    ''' <param name="ls_TransactionType">grid Transaction Type</param>
    ''' <remarks></remarks>
    Private Sub fp_FillChildGrid(ByVal pGridRow As DataGridItem, ByVal childGridName As String, ByVal ls_TransactionType As TransactionType, Optional ByVal pSortExpression As String = "")
        ' The named grid is looked up inside the given row and made visible before it is bound.
        Dim GridSplit As DataGrid
        GridSplit = pGridRow.FindControl(childGridName)
        SetVisibilityCssStyle(GridSplit, True)

        If childGridName = "gridSplitItems" Then
            Dim Classcolumn As DataColumn
            Dim strvalue As String = ""

            ' Adds a Class column filled from each row's ClassID. Adding a second column named
            ' Class throws, so this runs once per loaded table.
            Classcolumn = New DataColumn("Class", System.Type.GetType("System.String"), strvalue)
            dt_VenvorBillDetails.Columns.Add(Classcolumn)

            For li_Row As Integer = 0 To dt_VenvorBillDetails.Rows.Count - 1
                dt_VenvorBillDetails.Rows(li_Row)("Class") = gf_GetClassName(dt_VenvorBillDetails.Rows(li_Row)("ClassID").ToString)
            Next

            fp_BindGrid(dt_VenvorBillDetails, GridSplit, pSortExpression)

        ElseIf childGridName = "gridSplitAccount" Then

            ' For bill credits not coming from an add-row, rows whose AccountID is empty or null
            ' are dropped. With three rows and one blank AccountID, two stay. When every row is
            ' blank the table is kept as is, because CopyToDataTable throws on an empty set.
            If ls_TransactionType = TransactionType.BillCredit And Me.ViewState("FromAddRow") = False Then
                If dt_VenvorBillDetails Is Nothing Then
                    dt_VenvorBillDetails = Session("dt_VenvorBillDetails")
                End If
                If dt_VenvorBillDetails.Rows.Count > 0 Then
                    Dim lr_Return() As DataRow = dt_VenvorBillDetails.Select("[AccountID] <> ''")
                    If lr_Return.Length > 0 Then
                        dt_VenvorBillDetails = lr_Return.CopyToDataTable
                        Session("dt_VenvorBillDetails") = dt_VenvorBillDetails
                    End If
                End If

            End If

            fp_BindGrid(dt_VenvorBillDetails, GridSplit, pSortExpression)

            ' AJAX handlers are attached after binding, so they see the grid's new rows.
            fp_BindAJAXToChildGrid(GridSplit, ls_TransactionType)
        End If
    End Sub


End Class
