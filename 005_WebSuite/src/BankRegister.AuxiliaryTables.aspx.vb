' Saves one bank-register grid row into the CheckDetails or Deposit tables tied to its AP
' transaction, choosing the work by the row's transaction type. Values are read from the row's
' cells and template controls, and the transaction ID must parse as a GUID before any query runs.
' A check gets its CheckDetails row inserted or updated, its CheckID is copied into
' APTransactionTable, and any Deposit for the transaction is deleted; a deposit gets its Deposit
' row and split detail lines saved and any CheckDetails row deleted. BillPay rows change nothing,
' and any other type loses both kinds of record. Adapters come from Session, rows are staged in
' the page-level dsAP (rebuilt for each table), and errors are logged rather than rethrown.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpServerUtility
Imports System.Data.DataSet
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class BankRegister
    Inherits BasePage

#Region "UpdateAuxiliaryTables"

    'This procedure will update the check details and Deposit tables
    Private Sub fp_UpdateAuxiliaryTables(ByVal pGridRow As DataGridItem)
        ' Grid values are kept as text and converted only where a column needs it, such as CDec
        ' for amounts; empty text means the matching column is left alone on most paths.
        Dim ls_DepositAccID As String = ""
        Dim ls_APTransactionID As String = ""
        Dim ldt_TransDate As String = ""
        ' The date stays as the typed string and is assigned straight into date columns, so the
        ' DataRow column does the conversion.
        Dim ls_RefNumber As String = ""
        Dim ls_PayeeID As String = ""
        Dim ls_Amount As String = ""
        Dim ls_Memo As String = ""
        Try
            ' The split-line table is taken from Session here; only the deposit branch later binds
            ' it to the row's split grid.
            dt_SplitGridDetails = Session("APTransactionDetails")
            ' The cleaned Type cell selects one of four paths below: Check, Deposit, BillPay, or
            ' every other value.
            lo_TransactionType = mdlAP.gf_CleanTransactionType(pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text)

            ' The ID and amount come from plain cell text, while the reference number, date, payee
            ' and account come from controls inside the row's template columns.
            ls_APTransactionID = pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
            ls_RefNumber = CType(pGridRow.FindControl("txtRefNumber"), TextBox).Text
            ldt_TransDate = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text
            ls_PayeeID = CType(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value
            ls_Amount = pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text
            ls_Memo = pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "Transaction Memo")).Text
            ' This hidden value only decides whether the deposit account is written; the value
            ' actually stored is ViewState("BankAccountID").
            ls_DepositAccID = CType(pGridRow.FindControl("hdnAccountID"), HiddenField).Value

            'Only a valid identifier may be placed into the queries
            Dim lo_ParsedTransactionID As Guid
            ' Text that is not a GUID ends the procedure before any table is read or written,
            ' because every query and filter below embeds ls_APTransactionID.
            If Not Guid.TryParse(ls_APTransactionID, lo_ParsedTransactionID) Then
                Exit Sub
            End If

            ' Check path: insert or update CheckDetails, copy its CheckID to the AP transaction,
            ' then remove any deposit records for the same transaction.
            If (lo_TransactionType = mdlAP.TransactionType.Check) Then
                daAPCheckDetails = Session("daAPCheckDetails")
                dsAP = New DataSet
                ' This first Fill runs the adapter's current select command and builds the
                ' CheckDetails table schema; the table is then cleared and refilled from the
                ' narrowed query so it holds only this transaction.
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                ' The GUID literal depends on the provider: for ID abcd-... Jet gets {guid
                ' {abcd-...}}, and any other provider gets the quoted text '{abcd-...}'.
                Dim ll_Query As String = "SELECT * FROM CheckDetails WHERE APTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPCheckDetails.SelectCommand.CommandText = ll_Query
                dsAP.Tables("CheckDetails").Clear()
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                Dim lr_CheckDetailsRow() As System.Data.DataRow
                Dim lr_CheckDetails As System.Data.DataRow
                Dim ldt_CheckPayee As DataTable
                Dim lo_CheckID As Guid

                ' The in-memory filter compares the GUID column with the unbraced ID text; at most
                ' the rows of this one transaction can match after the narrowed fill.
                lr_CheckDetailsRow = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")

                ' An existing CheckDetails row is edited in place; only the first match is used.
                If lr_CheckDetailsRow.Length > 0 Then
                    'Check the ref number
                    If Not String.IsNullOrEmpty(ls_RefNumber) Then
                        ' A blank reference number turns the check back into a pending one by
                        ' storing the "To Print" marker instead of a number.
                        lr_CheckDetailsRow(0).Item("CheckNumber") = ls_RefNumber
                    Else
                        lr_CheckDetailsRow(0).Item("CheckNumber") = "To Print"
                    End If

                    'Set the transaction to be printed by default
                    If lr_CheckDetailsRow(0).Item("CheckNumber") = "To Print" Then
                        lr_CheckDetailsRow(0).Item("PrintStatus") = -1
                    ElseIf Not IsDBNull(lr_CheckDetailsRow(0).Item("PrintStatus")) AndAlso CInt(lr_CheckDetailsRow(0).Item("PrintStatus")) = -1 Then
                        lr_CheckDetailsRow(0).Item("PrintStatus") = 0
                    End If
                    'Check date
                    If Not String.IsNullOrEmpty(ldt_TransDate) Then
                        ' A blank date keeps the stored CheckDate.
                        lr_CheckDetailsRow(0).Item("CheckDate") = ldt_TransDate
                    End If
                    'fill the address information
                    If Not String.IsNullOrEmpty(ls_PayeeID) Then
                        ' The payee lookup's first row supplies the address, so a lookup returning
                        ' no rows throws and ends the save through the outer handler.
                        ldt_CheckPayee = ff_GetPayeeAddress(ls_PayeeID)
                        lr_CheckDetailsRow(0).Item("PayeeCompany") = ldt_CheckPayee.Rows(0).Item("company")
                        ' PayeeFullName receives the payee identifier itself, not a name column
                        ' from the lookup.
                        lr_CheckDetailsRow(0).Item("PayeeFullName") = ls_PayeeID
                        lr_CheckDetailsRow(0).Item("PayeeStreet1") = ldt_CheckPayee.Rows(0).Item("street1")
                        lr_CheckDetailsRow(0).Item("PayeeStreet2") = ldt_CheckPayee.Rows(0).Item("street2")
                        lr_CheckDetailsRow(0).Item("PayeeCity") = ldt_CheckPayee.Rows(0).Item("city")
                        lr_CheckDetailsRow(0).Item("PayeeState") = ldt_CheckPayee.Rows(0).Item("state")
                        lr_CheckDetailsRow(0).Item("PayeeZip") = ldt_CheckPayee.Rows(0).Item("zip")
                        lr_CheckDetailsRow(0).Item("PayeeCountry") = ldt_CheckPayee.Rows(0).Item("country")
                    End If
                    ' CDec parses the cell text with the current culture, so "1250.00" stores
                    ' 1250.00 and non-numeric text throws into the outer handler.
                    lr_CheckDetailsRow(0).Item("Amount") = CDec(ls_Amount)
                    ' Audit timestamps are stored in UTC by converting the server's local Now.
                    lr_CheckDetailsRow(0).Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lr_CheckDetailsRow(0).Item("LastUpdatedBy") = Session("gs_UserID")
                Else
                    ' No CheckDetails row exists yet, so one is built with a fresh CheckID.
                    lr_CheckDetails = dsAP.Tables("CheckDetails").NewRow
                    lr_CheckDetails.Item("APTransactionID") = ls_APTransactionID
                    lo_CheckID = Guid.NewGuid
                    lr_CheckDetails.Item("CheckID") = lo_CheckID
                    Dim lrows() As DataRow
                    ' The same CheckID is written into the matching row of the page's
                    ' APTransaction table in ViewState, so the page's copy shows the link before
                    ' any reload.
                    lrows = CType(ViewState("APTransaction"), DataTable).Select("APTransactionID ='" & ls_APTransactionID & "'")
                    If lrows.Length > 0 Then
                        lrows(0).Item("CheckID") = lo_CheckID
                    End If
                    'Check the ref number
                    If Not String.IsNullOrEmpty(ls_RefNumber) Then
                        lr_CheckDetails.Item("CheckNumber") = ls_RefNumber
                    Else
                        lr_CheckDetails.Item("CheckNumber") = "To Print"
                    End If
                    'Check date
                    If Not String.IsNullOrEmpty(ldt_TransDate) Then
                        lr_CheckDetails.Item("CheckDate") = ldt_TransDate
                    End If
                    'fill the address information
                    If Not String.IsNullOrEmpty(ls_PayeeID) Then
                        ldt_CheckPayee = ff_GetPayeeAddress(ls_PayeeID)
                        lr_CheckDetails.Item("PayeeCompany") = ldt_CheckPayee.Rows(0).Item("company")
                        lr_CheckDetails.Item("PayeeFullName") = ls_PayeeID
                        lr_CheckDetails.Item("PayeeStreet1") = ldt_CheckPayee.Rows(0).Item("street1")
                        lr_CheckDetails.Item("PayeeStreet2") = ldt_CheckPayee.Rows(0).Item("street2")
                        lr_CheckDetails.Item("PayeeCity") = ldt_CheckPayee.Rows(0).Item("city")
                        lr_CheckDetails.Item("PayeeState") = ldt_CheckPayee.Rows(0).Item("state")
                        lr_CheckDetails.Item("PayeeZip") = ldt_CheckPayee.Rows(0).Item("zip")
                        lr_CheckDetails.Item("PayeeCountry") = ldt_CheckPayee.Rows(0).Item("country")
                    End If
                    ' On a new check, TransactionDate records when the row was created, while the
                    ' typed date goes to CheckDate.
                    lr_CheckDetails.Item("TransactionDate") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lr_CheckDetails.Item("Amount") = CDec(ls_Amount)
                    'Set the transaction to be printed by default
                    If lr_CheckDetails.Item("CheckNumber") = "To Print" Then
                        lr_CheckDetails.Item("PrintStatus") = -1
                    Else
                        lr_CheckDetails.Item("PrintStatus") = 0
                    End If
                    ' New checks start with no tax applied.
                    lr_CheckDetails.Item("TaxIncluded") = 0
                    lr_CheckDetails.Item("TaxAmountTotal") = 0
                    lr_CheckDetails.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lr_CheckDetails.Item("LastUpdatedBy") = Session("gs_UserID")

                    dsAP.Tables("CheckDetails").Rows.Add(lr_CheckDetails)
                    ' The table is searched again to get the row array that Update needs; the
                    ' added row is sent as an INSERT.
                    lr_CheckDetailsRow = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                End If
                Try
                    ' Update issues an INSERT or UPDATE per row state; the CheckID link below runs
                    ' only if this succeeds.
                    daAPCheckDetails.Update(lr_CheckDetailsRow)
                    Dim ls_str As String
                    ' The link statement is written in two dialects because SQL Server and Jet
                    ' place the join differently in an UPDATE.
                    If Session("gs_DataProvider").ToUpper = "SQL" Then

                        ' SQL Server form: UPDATE ... FROM with the join, copying
                        ' CheckDetails.CheckID into the matching APTransactionTable row.
                        ls_str = "UPDATE AP " & _
                                 "SET AP.CheckID =C.CheckID " & _
                                 "FROM APTransactionTable AP " & _
                                 "INNER JOIN CheckDetails C " & _
                                 "ON C.APTransactionID=AP.APTransactionID " & _
                                 "WHERE C.APTransactionID='" & ls_APTransactionID & "'"

                    Else

                        ' Jet form, used for every provider other than "SQL": the join comes
                        ' before SET and the ID uses the guid literal.
                        ls_str = "UPDATE APTransactionTable " & _
                                " INNER JOIN CheckDetails " & _
                                " ON CheckDetails.APTransactionID=APTransactionTable.APTransactionID" & _
                                " SET APTransactionTable.CheckID =CheckDetails.CheckID  " & _
                                " WHERE CheckDetails.APTransactionID={guid {" & ls_APTransactionID & "}}"

                    End If
                    ' Runs on the session's global connection object, outside the adapter.
                    gf_ExecuteQuery(Session("cnGlobal"), ls_str)
                Catch ex As Exception
                    ' A failure in saving the check or linking it is logged. The deposit
                    ' cleanup below is then skipped.
                    gp_LogExceptionHandler(ex, False, "")
                    Exit Sub
                End Try

                'the transaction is a check, so remove any deposit records for it
                daAPDeposit = Session("daAPDeposit")
                ' A new DataSet replaces the one holding CheckDetails, so the deposit work starts
                ' from an empty set.
                dsAP = New DataSet
                daAPDeposit.Fill(dsAP, "Deposit")
                ' IIf builds the same provider-specific literal as If; both of its string branches
                ' are built before one is picked.
                Dim ll_SelectDeposit As String = "SELECT * FROM Deposit WHERE APTransactionID=" & IIf(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPDeposit.SelectCommand.CommandText = ll_SelectDeposit
                dsAP.Tables("Deposit").Clear()
                daAPDeposit.Fill(dsAP, "Deposit")

                Dim ll_SplitQuery As String
                Dim lr_DepositRow() As System.Data.DataRow
                ' The narrowed refill means this search only sees the transaction's own Deposit
                ' rows.
                lr_DepositRow = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                ' Only the first matching Deposit row and its details are removed.
                If lr_DepositRow.Length > 0 Then
                    ll_SplitQuery = "DELETE FROM DepositDetails " & _
                                     "WHERE DepositTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}}", " '{" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    ' Detail lines are deleted before their parent Deposit row, the order a
                    ' foreign key from DepositDetails to Deposit would need.
                    gf_ExecuteQuery(Session("cnGlobal"), ll_SplitQuery)

                    ll_SplitQuery = "DELETE FROM Deposit " & _
                                    "WHERE DepositTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}}", " '{" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ll_SplitQuery)
                End If
                'end the manipulation for the Check details

            ElseIf (lo_TransactionType = mdlAP.TransactionType.Deposit) Then
                ' Deposit path: insert or update the Deposit row and its split lines, then delete
                ' any CheckDetails row for the transaction.
                daAPDeposit = Session("daAPDeposit")
                dsAP = New DataSet
                daAPDeposit.Fill(dsAP, "Deposit")
                Dim ll_SelectDeposit As String = "SELECT * FROM Deposit WHERE APTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPDeposit.SelectCommand.CommandText = ll_SelectDeposit
                dsAP.Tables("Deposit").Clear()
                daAPDeposit.Fill(dsAP, "Deposit")
                Dim lr_DepositRow() As System.Data.DataRow
                Dim lo_Deposit As DataRow
                lr_DepositRow = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")

                ' The existing Deposit row is edited; blank date, account or memo inputs leave the
                ' stored values unchanged.
                If lr_DepositRow.Length > 0 Then
                    'update the changes on the Master Deposit record
                    'Transaction Date
                    If Not String.IsNullOrEmpty(ldt_TransDate) Then
                        lr_DepositRow(0).Item("TransactionDate") = ldt_TransDate
                    End If
                    'Deposit Account
                    If Not String.IsNullOrEmpty(ls_DepositAccID) Then
                        ' The deposit-to account is always the register's current bank account
                        ' held in ViewState.
                        lr_DepositRow(0).Item("DepositToAccountID") = ViewState("BankAccountID")
                    End If
                    'Memo
                    If Not String.IsNullOrEmpty(ls_Memo) Then
                        lr_DepositRow(0).Item("TransactionMemo") = ls_Memo
                    End If
                    ' DepositTotal is always overwritten with the grid amount, even when other
                    ' fields stay unchanged.
                    lr_DepositRow(0).Item("DepositTotal") = CDec(ls_Amount)
                    ' Rows saved without a creation time get one the first time they are edited
                    ' here.
                    If IsDBNull(lr_DepositRow(0).Item("CreatedOn")) Then
                        lr_DepositRow(0).Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    End If
                    lr_DepositRow(0).Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lr_DepositRow(0).Item("LastUpdatedBy") = Session("gs_UserID")
                    'post the changes
                    daAPDeposit.Update(lr_DepositRow)

                    'Update the details lines
                    daAPDepositDetails = Session("daAPDepositDetails")
                    ' Detail lines are loaded into a new DataSet, narrowed to this deposit's
                    ' DepositTransactionID.
                    dsAP = New DataSet
                    daAPDepositDetails.Fill(dsAP, "DepositDetails")
                    Dim ll_SelectDepositDetails As String = "SELECT * FROM DepositDetails WHERE DepositTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}}", " '{" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    daAPDepositDetails.SelectCommand.CommandText = ll_SelectDepositDetails
                    dsAP.Tables("DepositDetails").Clear()
                    daAPDepositDetails.Fill(dsAP, "DepositDetails")
                    Dim lr_DepositDetailRow() As System.Data.DataRow
                    Dim lr_DepositDetail As System.Data.DataRow
                    ' The split grid inside the register row is rebound from the session split
                    ' table before its lines are read, so the loop sees freshly bound items.
                    Dim lo_gridSplitAccount As DataGrid = pGridRow.FindControl("gridSplitAccount")
                    Call fp_APDetailsFilter(ls_APTransactionID)
                    Call fp_BindGrid(dt_SplitGridDetails, lo_gridSplitAccount, "")
                    ' Each split line is matched to a saved detail by APTransDetailID; saved
                    ' details with no matching grid line are left untouched, not deleted.
                    For Each liRow As DataGridItem In lo_gridSplitAccount.Items
                        lr_DepositDetailRow = dsAP.Tables("DepositDetails").Select("APTransDetailID='" & liRow.Cells(gp_GetCellIndex(lo_gridSplitAccount, "APTransDetailID")).Text & "'")

                        ' The type cell is parsed as a number, so non-numeric text throws; bill
                        ' lines are never stored as deposit details.
                        If (CDbl(liRow.Cells(gp_GetCellIndex(lo_gridSplitAccount, "TransactionType")).Text) = mdlAP.TransactionType.Bill) Then
                            'Do not save the bill
                        ElseIf lr_DepositDetailRow.Length > 0 Then
                            lr_DepositDetail = lr_DepositDetailRow(0)

                            ' Detail dates follow the master Deposit row, so a changed deposit
                            ' date moves every updated line with it.
                            lr_DepositDetail.Item("TransactionDate") = lr_DepositRow(0).Item("TransactionDate")
                            lr_DepositDetail.Item("DepositFromAccountID") = CType(liRow.FindControl("hdnSplitAccountID"), HiddenField).Value
                            ' Amounts are stored as absolute values: a split typed as -125.50 is
                            ' saved as 125.50.
                            lr_DepositDetail.Item("Amount") = System.Math.Abs(CDec(CType(liRow.FindControl("txtAmount"), TextBox).Text))
                            ' Memo text from the textbox is HTML-decoded through
                            ' gf_CleanedHTMLDecode before it is stored.
                            lr_DepositDetail.Item("TransactionMemo") = gf_CleanedHTMLDecode(CType(liRow.FindControl("txtSplitMemo"), TextBox).Text)
                            lr_DepositDetail.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            lr_DepositDetail.Item("LastUpdatedBy") = Session("gs_UserID")
                            lr_DepositDetail.Item("APTransDetailID") = liRow.Cells(gp_GetCellIndex(lo_gridSplitAccount, "APTransDetailID")).Text
                        Else    'The record does not exist yet.
                            ' A split line with no saved detail gets a new detail row tied to the
                            ' existing deposit.
                            lr_DepositDetail = dsAP.Tables("DepositDetails").NewRow
                            lr_DepositDetail.Item("DepositDetailTransactionID") = Guid.NewGuid
                            lr_DepositDetail.Item("DepositTransactionID") = lr_DepositRow(0).Item("DepositTransactionID")
                            lr_DepositDetail.Item("TransactionDate") = lr_DepositRow(0).Item("TransactionDate")
                            lr_DepositDetail.Item("DepositFromAccountID") = CType(liRow.FindControl("hdnSplitAccountID"), HiddenField).Value
                            lr_DepositDetail.Item("Amount") = System.Math.Abs(CDec(CType(liRow.FindControl("txtAmount"), TextBox).Text))
                            lr_DepositDetail.Item("TransactionMemo") = gf_CleanedHTMLDecode(CType(liRow.FindControl("txtSplitMemo"), TextBox).Text)
                            lr_DepositDetail.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            lr_DepositDetail.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            lr_DepositDetail.Item("LastUpdatedBy") = Session("gs_UserID")
                            lr_DepositDetail.Item("APTransDetailID") = liRow.Cells(gp_GetCellIndex(lo_gridSplitAccount, "APTransDetailID")).Text
                            dsAP.Tables("DepositDetails").Rows.Add(lr_DepositDetail)
                        End If
                    Next

                    ' Only this deposit's rows are sent, and only added or changed ones produce
                    ' SQL.
                    daAPDepositDetails.Update(dsAP.Tables("DepositDetails").Select("DepositTransactionID='" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "'"))

                Else    'New record
                    ' No Deposit row exists, so one is created with a fresh DepositTransactionID.
                    lo_Deposit = dsAP.Tables("Deposit").NewRow
                    lo_Deposit.Item("APTransactionID") = ls_APTransactionID
                    lo_Deposit.Item("DepositTransactionID") = Guid.NewGuid
                    'Transaction Date
                    If Not String.IsNullOrEmpty(ldt_TransDate) Then
                        lo_Deposit.Item("TransactionDate") = ldt_TransDate
                    End If
                    'Deposit Account
                    If Not String.IsNullOrEmpty(ls_DepositAccID) Then
                        lo_Deposit.Item("DepositToAccountID") = ViewState("BankAccountID")
                    End If
                    'Memo
                    If Not String.IsNullOrEmpty(ls_Memo) Then
                        lo_Deposit.Item("TransactionMemo") = ls_Memo
                    End If
                    ' The amount from the grid becomes the deposit total.
                    lo_Deposit.Item("DepositTotal") = CDec(ls_Amount)
                    lo_Deposit.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lo_Deposit.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lo_Deposit.Item("LastUpdatedBy") = Session("gs_UserID")

                    dsAP.Tables("Deposit").Rows.Add(lo_Deposit)
                    lr_DepositRow = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                    ' The new Deposit row is saved before its details, so the parent exists when
                    ' the detail inserts run.
                    daAPDeposit.Update(lr_DepositRow)

                    daAPDepositDetails = Session("daAPDepositDetails")
                    dsAP = New DataSet
                    ' This Fill uses the adapter's current select command without narrowing; only
                    ' the new rows added below are later sent to the database.
                    daAPDepositDetails.Fill(dsAP, "DepositDetails")
                    Dim lr_DepositDetail As System.Data.DataRow
                    Dim lo_gridSplitAccount As DataGrid = pGridRow.FindControl("gridSplitAccount")
                    Call fp_APDetailsFilter(ls_APTransactionID)
                    Call fp_BindGrid(dt_SplitGridDetails, lo_gridSplitAccount, "")
                    For Each liRow As DataGridItem In lo_gridSplitAccount.Items
                        ' Every non-bill line becomes a new detail row; there are no saved ones to
                        ' match on a new deposit.
                        If (CDbl(liRow.Cells(gp_GetCellIndex(lo_gridSplitAccount, "TransactionType")).Text) = mdlAP.TransactionType.Bill) Then
                            'Do not save the bill
                        Else
                            lr_DepositDetail = dsAP.Tables("DepositDetails").NewRow
                            lr_DepositDetail.Item("DepositDetailTransactionID") = Guid.NewGuid
                            lr_DepositDetail.Item("DepositTransactionID") = lo_Deposit.Item("DepositTransactionID")
                            ' Here a blank typed date leaves the detail date empty, since the new
                            ' master row has no other date to copy.
                            If Not String.IsNullOrEmpty(ldt_TransDate) Then
                                lr_DepositDetail.Item("TransactionDate") = ldt_TransDate
                            End If
                            lr_DepositDetail.Item("DepositFromAccountID") = CType(liRow.FindControl("hdnSplitAccountID"), HiddenField).Value
                            lr_DepositDetail.Item("Amount") = System.Math.Abs(CDec(CType(liRow.FindControl("txtAmount"), TextBox).Text))
                            lr_DepositDetail.Item("TransactionMemo") = gf_CleanedHTMLDecode(CType(liRow.FindControl("txtSplitMemo"), TextBox).Text)
                            lr_DepositDetail.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            lr_DepositDetail.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            lr_DepositDetail.Item("LastUpdatedBy") = Session("gs_UserID")
                            lr_DepositDetail.Item("APTransDetailID") = liRow.Cells(gp_GetCellIndex(lo_gridSplitAccount, "APTransDetailID")).Text
                            dsAP.Tables("DepositDetails").Rows.Add(lr_DepositDetail)
                        End If
                    Next

                    ' Filtering by the new DepositTransactionID passes only the rows just added,
                    ' which Update inserts.
                    Dim dr() As DataRow = dsAP.Tables("DepositDetails").Select("DepositTransactionID='" & lo_Deposit.Item("DepositTransactionID").ToString & "'")
                    daAPDepositDetails.Update(dr)
                End If

                'Delete the components for Check Adapter
                'first the check adapter
                daAPCheckDetails = Session("daAPCheckDetails")
                ' A deposit cannot also be a check, so any CheckDetails row for the transaction is
                ' removed next.
                dsAP = New DataSet
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                Dim ll_Query As String = "SELECT * FROM CheckDetails WHERE APTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPCheckDetails.SelectCommand.CommandText = ll_Query
                dsAP.Tables("CheckDetails").Clear()
                daAPCheckDetails.Fill(dsAP, "CheckDetails")

                ' The deposit row variable is reused here and now holds CheckDetails rows.
                lr_DepositRow = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                If lr_DepositRow.Length > 0 Then
                    ' Delete only marks the row; the adapter's Update issues the actual DELETE.
                    lr_DepositRow(0).Delete()
                    daAPCheckDetails.Update(lr_DepositRow)
                End If

            ElseIf (lo_TransactionType = mdlAP.TransactionType.BillPay) Then
                'We do not need to update anything.
            Else

                ' The adapter and DataSet are loaded here when the page instance has no check
                ' adapter yet or the DataSet holds no CheckDetails table.
                If daAPCheckDetails Is Nothing OrElse dsAP Is Nothing OrElse Not dsAP.Tables.Contains("CheckDetails") Then
                    'load the Check adapter
                    daAPCheckDetails = Session("daAPCheckDetails")
                    ' Reloading replaces dsAP, so the Contains test above decides whether tables
                    ' from earlier work are reused or rebuilt.
                    dsAP = New DataSet
                    daAPCheckDetails.Fill(dsAP, "CheckDetails")
                End If
                Dim lr_DepositRow() As System.Data.DataRow
                ' Every other transaction type keeps neither record, so the check row is removed
                ' first, then any deposit.
                Dim ll_Query As String = "SELECT * FROM CheckDetails WHERE APTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPCheckDetails.SelectCommand.CommandText = ll_Query
                ' Clearing before the narrowed refill drops rows from any earlier fill.
                dsAP.Tables("CheckDetails").Clear()
                daAPCheckDetails.Fill(dsAP, "CheckDetails")

                lr_DepositRow = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                ' Only the first CheckDetails match is deleted.
                If lr_DepositRow.Length > 0 Then
                    lr_DepositRow(0).Delete()
                    daAPCheckDetails.Update(lr_DepositRow)
                End If

                ' The deposit adapter is loaded when the page instance has none yet or the
                ' DataSet holds no Deposit table.
                If daAPDeposit Is Nothing OrElse dsAP Is Nothing OrElse Not dsAP.Tables.Contains("Deposit") Then
                    'load the Deposit adapter
                    daAPDeposit = Session("daAPDeposit")
                    dsAP = New DataSet
                    daAPDeposit.Fill(dsAP, "Deposit")
                End If
                Dim ll_SelectDeposit As String = "SELECT * FROM Deposit WHERE APTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPDeposit.SelectCommand.CommandText = ll_SelectDeposit
                dsAP.Tables("Deposit").Clear()
                daAPDeposit.Fill(dsAP, "Deposit")

                ' The Deposit table is refilled with a narrowed query, so the search covers
                ' only this transaction's rows.
                lr_DepositRow = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                If lr_DepositRow.Length > 0 Then
                    ' As in the check path, details go before their Deposit row.
                    Dim ll_SplitQuery As String = "DELETE FROM DepositDetails " & _
                                     "WHERE DepositTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}}", " '{" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ll_SplitQuery)

                    ll_SplitQuery = "DELETE FROM Deposit " & _
                                    "WHERE DepositTransactionID=" & If(Strings.UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}}", " '{" & lr_DepositRow(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ll_SplitQuery)
                End If
            End If

        Catch ex As Exception
            ' Any failure, such as a bad amount, a missing control or an empty payee lookup, is
            ' logged and ends the save; database changes already sent by earlier Update or query
            ' calls are not undone here.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

End Class
