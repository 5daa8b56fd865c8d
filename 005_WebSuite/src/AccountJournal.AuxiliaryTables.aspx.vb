' Keeps the check and deposit records of one journal grid row in step with that row's transaction
' type. A Check row gets a CheckDetails row, inserted or updated. Its CheckID is copied into
' APTransactionTable, and any Deposit with its DepositDetails for the same AP transaction is
' deleted. A Deposit row gets a Deposit header and one DepositDetails row per non-Bill line of the
' nested split grid, and its CheckDetails row is removed. BillPay leaves everything alone, and any
' other type deletes both sides. The session adapters, the dsAP field, dt_SplitGridDetails and
' ViewState are shared with the rest of the page, and each save is a separate database call with
' no enclosing transaction.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Drawing.Color
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class AccountJournal
    Inherits BasePage

#Region "Update Auxiliary Table"

    ' ** Purpose: This is used to update Check and Deposit table if we change the class at grid level **
    Private Sub fp_UpdateAuxiliaryTables(ByVal pGridRow As DataGridItem)
        ' Every value below is read from one row of gridAcctJournal. Type decides the branch, and
        ' APTransactionID is the key that joins CheckDetails, Deposit and APTransactionTable.
        Dim ls_APTransactionID As String
        Dim ls_CheckNo As String
        Dim ls_CheckDate As String
        Dim ls_PayeeID As String
        Dim ls_Amount As String
        Dim ls_MemoText As String
        Dim ls_AccountID As String
        Dim ldr_Check As DataRow
        Dim ldr_Deposit As DataRow
        Dim larr_Rows() As DataRow
        Dim ls_SQL As String
        Dim lo_PayeeDT As DataTable
        Dim lg_CheckID As Guid
        Dim lg_APTransactionID As Guid
        Dim ldr_APTransaction() As DataRow
        Dim larr_PayeeRows() As DataRow
        Try

            ' The split table is reloaded from session here because the Deposit branches rebind
            ' the nested split grid from dt_SplitGridDetails before reading its lines.
            dt_SplitGridDetails = Session("APTransactionDetails_AJ")
            lo_TransactionType = gf_CleanTransactionType(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)
            ls_APTransactionID = pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text
            ' When the ID cell does not parse as a Guid, for example when it is empty, the method
            ' returns before touching any table.
            If Not Guid.TryParse(ls_APTransactionID, lg_APTransactionID) Then
                Exit Sub
            End If
            ' The reference textbox supplies the check number and the date textbox supplies the
            ' check date. The same date also becomes the deposit TransactionDate in the Deposit
            ' branch.
            ls_CheckNo = DirectCast(pGridRow.FindControl("txtRefernce"), TextBox).Text
            ls_CheckDate = DirectCast(pGridRow.FindControl("txtTransDate"), TextBox).Text
            ls_PayeeID = DirectCast(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value
            ' Amount and memo come from cell text rather than controls. Amount text that is not
            ' numeric makes CDec throw later, which lands in the outer Catch.
            ls_Amount = pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text
            ls_MemoText = pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "Transaction Memo")).Text
            ls_AccountID = DirectCast(pGridRow.FindControl("hdnAccountID"), HiddenField).Value
            If lo_TransactionType = TransactionType.Check Then
                'Update CheckDetails table
                daAPCheckDetails = Session("daAPCheckDetails_AJ")
                dsAP = New DataSet
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                ' The ID literal depends on the provider. JET gets " {guid {X}}", and any other
                ' provider gets " '{X}'", for an ID X.
                ls_SQL = "SELECT * FROM CheckDetails WHERE APTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPCheckDetails.SelectCommand.CommandText = ls_SQL
                dsAP.Tables("CheckDetails").Clear()
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                ' No row here means no check exists yet, so the Else path inserts one. Otherwise
                ' the first matching row is edited.
                larr_Rows = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                If larr_Rows.Length > 0 Then
                    ' ** FORM VARIABLES into ROW **
                    If Not String.IsNullOrEmpty(ls_CheckNo) Then
                        larr_Rows(0).Item("CheckNumber") = ls_CheckNo
                    Else
                        larr_Rows(0).Item("CheckNumber") = "To Print"
                    End If
                    If larr_Rows(0).Item("CheckNumber") = "To Print" Then
                        larr_Rows(0).Item("PrintStatus") = -1
                    End If
                    ' A blank date leaves the stored CheckDate as it was.
                    If Not String.IsNullOrEmpty(ls_CheckDate) Then
                        larr_Rows(0).Item("CheckDate") = ls_CheckDate
                    End If
                    If Not String.IsNullOrEmpty(ls_PayeeID) Then

                        ' The payee lookup must return at least one row. An empty result throws at
                        ' Rows(0), the outer Catch logs it, and the check is not saved.
                        lo_PayeeDT = ff_GetPayeeAddress(ls_PayeeID)
                        larr_Rows(0).Item("PayeeCompany") = lo_PayeeDT.Rows(0).Item("company")
                        ' PayeeFullName receives the payee ID itself, not a name from the address
                        ' lookup.
                        larr_Rows(0).Item("PayeeFullName") = ls_PayeeID
                        larr_Rows(0).Item("PayeeStreet1") = lo_PayeeDT.Rows(0).Item("street1")
                        larr_Rows(0).Item("PayeeStreet2") = lo_PayeeDT.Rows(0).Item("street2")
                        larr_Rows(0).Item("PayeeCity") = lo_PayeeDT.Rows(0).Item("city")
                        larr_Rows(0).Item("PayeeState") = lo_PayeeDT.Rows(0).Item("state")
                        larr_Rows(0).Item("PayeeZip") = lo_PayeeDT.Rows(0).Item("zip")
                        larr_Rows(0).Item("PayeeCountry") = lo_PayeeDT.Rows(0).Item("country")
                    End If
                    ' LastUpdated is stored as UTC, converted from the server's local time.
                    larr_Rows(0).Item("Amount") = CDec(ls_Amount)
                    larr_Rows(0).Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    larr_Rows(0).Item("LastUpdatedBy") = Session("gs_UserID")
                Else
                    ' New check path: a fresh CheckID is created for the row.
                    ldr_Check = dsAP.Tables("CheckDetails").NewRow
                    ldr_Check.Item("APTransactionID") = ls_APTransactionID
                    lg_CheckID = System.Guid.NewGuid
                    ldr_Check.Item("CheckID") = lg_CheckID
                    ' The CheckID is copied into the ViewState APTransaction table so the page's
                    ' in-memory copy matches. The database link is made by the UPDATE join after
                    ' the save.
                    ldr_APTransaction = CType(ViewState("APTransaction"), DataTable).Select("APTransactionID ='" & ls_APTransactionID & "'")
                    If ldr_APTransaction.Length > 0 Then
                        ' update check Id in APTabel
                        ldr_APTransaction(0).Item("CheckID") = lg_CheckID
                    End If


                    ' ** FORM VARIABLES into ROW **
                    If Not String.IsNullOrEmpty(ls_CheckNo) Then
                        ldr_Check.Item("CheckNumber") = ls_CheckNo
                    Else
                        ldr_Check.Item("CheckNumber") = "To Print"
                    End If

                    If Not String.IsNullOrEmpty(ls_CheckDate) Then
                        ldr_Check.Item("CheckDate") = ls_CheckDate
                    End If
                    If Not String.IsNullOrEmpty(ls_PayeeID) Then

                        lo_PayeeDT = ff_GetPayeeAddress(ls_PayeeID)
                        ldr_Check.Item("PayeeCompany") = lo_PayeeDT.Rows(0).Item("company")
                        ldr_Check.Item("PayeeFullName") = ls_PayeeID
                        ldr_Check.Item("PayeeStreet1") = lo_PayeeDT.Rows(0).Item("street1")
                        ldr_Check.Item("PayeeStreet2") = lo_PayeeDT.Rows(0).Item("street2")
                        ldr_Check.Item("PayeeCity") = lo_PayeeDT.Rows(0).Item("city")
                        ldr_Check.Item("PayeeState") = lo_PayeeDT.Rows(0).Item("state")
                        ldr_Check.Item("PayeeZip") = lo_PayeeDT.Rows(0).Item("zip")
                        ldr_Check.Item("PayeeCountry") = lo_PayeeDT.Rows(0).Item("country")
                    End If
                    ' TransactionDate is stamped only when the check row is first created. The
                    ' update path never changes it.
                    ldr_Check.Item("TransactionDate") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    ldr_Check.Item("Amount") = CDec(ls_Amount)
                    ' ** Default Entries **
                    If ldr_Check.Item("CheckNumber") = "To Print" Then
                        ldr_Check.Item("PrintStatus") = -1
                    Else
                        ldr_Check.Item("PrintStatus") = 0
                    End If
                    ldr_Check.Item("TaxIncluded") = 0
                    ldr_Check.Item("TaxAmountTotal") = 0
                    ldr_Check.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    ldr_Check.Item("LastUpdatedBy") = Session("gs_UserID")
                    ' ** INSERT the Row into the Table **
                    dsAP.Tables("CheckDetails").Rows.Add(ldr_Check)

                    ' ** ASSIGN the new row to an array **
                    larr_Rows = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                End If

                ' A failure saving the check is logged here and ends the method, so the deposit
                ' is kept.
                Try
                    ' ** Update the database with the new/updated ROW **
                    daAPCheckDetails.Update(larr_Rows)
                    ' *** Update Checkid in APTransaction Table ***
                    If Session("gs_DataProvider").ToUpper = "SQL" Then
                        ' SQL provider form: an UPDATE ... FROM join copies CheckID from the saved
                        ' CheckDetails row into APTransactionTable.
                        ls_SQL = "UPDATE AP SET AP.CheckID =C.CheckID" &
                                    " FROM APTransactionTable AP INNER JOIN CheckDetails C ON C.APTransactionID=AP.APTransactionID" &
                                    " WHERE C.APTransactionID='" & ls_APTransactionID & "'"
                    Else
                        ' Any provider name other than SQL gets the
                        ' UPDATE-with-INNER-JOIN-before-SET form with the {guid {...}} literal.
                        ls_SQL = "UPDATE APTransactionTable " &
                                     " INNER JOIN CheckDetails  ON CheckDetails.APTransactionID=APTransactionTable.APTransactionID" &
                                    " SET APTransactionTable.CheckID =CheckDetails.CheckID " &
                                    "  WHERE CheckDetails.APTransactionID={guid {" & ls_APTransactionID & "}}"
                    End If

                    ' This runs on the session connection cnGlobal, separately from the adapter
                    ' save, so the check can be saved while the link update fails. Both failures
                    ' reach the Catch below.
                    gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)

                Catch lo_Exception As Exception
                    gp_LogExceptionHandler(lo_Exception, False, "")
                    Exit Sub
                End Try
                ''''''''''''''''''''''''''''''
                'update Deposit table
                daAPDeposit = Session("daAPDeposit_AJ")
                ' With the check saved, any deposit left from an earlier type of this row is
                ' looked up with the same fill, replace, refill pattern.
                dsAP = New DataSet
                daAPDeposit.Fill(dsAP, "Deposit")
                ls_SQL = "SELECT * FROM Deposit WHERE APTransactionID=" & IIf(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPDeposit.SelectCommand.CommandText = ls_SQL
                dsAP.Tables("Deposit").Clear()
                daAPDeposit.Fill(dsAP, "Deposit")
                larr_Rows = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                If larr_Rows.Length > 0 Then
                    ' DepositDetails rows are deleted before their Deposit header, so no detail
                    ' rows are left pointing at a removed header.
                    ls_SQL = "DELETE FROM DepositDetails WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & larr_Rows(0).Item("DepositTransactionID").ToString & "}}", " '{" & larr_Rows(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
                    ls_SQL = "DELETE FROM Deposit WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & larr_Rows(0).Item("DepositTransactionID").ToString & "}}", " '{" & larr_Rows(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
                End If

            ElseIf lo_TransactionType = TransactionType.Deposit Then

                ' Deposit branch: the Deposit table is loaded for this AP transaction in the same
                ' two-pass way as CheckDetails.
                daAPDeposit = Session("daAPDeposit_AJ")
                dsAP = New DataSet
                daAPDeposit.Fill(dsAP, "Deposit")
                ls_SQL = "SELECT * FROM Deposit WHERE APTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPDeposit.SelectCommand.CommandText = ls_SQL
                dsAP.Tables("Deposit").Clear()
                daAPDeposit.Fill(dsAP, "Deposit")
                larr_Rows = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                If larr_Rows.Length > 0 Then
                    ' ** FORM VARIABLES into ROW **
                    If Not String.IsNullOrEmpty(ls_CheckDate) Then
                        ' The grid's date feeds the deposit TransactionDate. A blank date keeps
                        ' the stored one.
                        larr_Rows(0).Item("TransactionDate") = ls_CheckDate
                    End If
                    ' The hidden account field only decides whether to write. The value written
                    ' comes from ViewState AccountID_AJ, not from that field.
                    If Not String.IsNullOrEmpty(ls_AccountID) Then
                        larr_Rows(0).Item("DepositToAccountID") = ViewState("AccountID_AJ")
                    End If
                    If Not String.IsNullOrEmpty(ls_MemoText) Then
                        larr_Rows(0).Item("TransactionMemo") = ls_MemoText
                    End If
                    larr_Rows(0).Item("DepositTotal") = CDec(ls_Amount)
                    ' CreatedOn is set only when it is still null, so an existing creation time
                    ' survives later edits.
                    If IsDBNull(larr_Rows(0).Item("CreatedOn")) Then
                        larr_Rows(0).Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    End If
                    larr_Rows(0).Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    larr_Rows(0).Item("LastUpdatedBy") = Session("gs_UserID")
                    ' The header is saved before its details, so the details below refer to a
                    ' DepositTransactionID that is already stored.
                    daAPDeposit.Update(larr_Rows)

                    ' The details adapter is refilled with only the lines that belong to this
                    ' header's DepositTransactionID.
                    daAPDepositDetails = Session("daAPDepositDetails_AJ")
                    dsAP = New DataSet
                    daAPDepositDetails.Fill(dsAP, "DepositDetails")

                    ls_SQL = "SELECT * FROM DepositDetails WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & larr_Rows(0).Item("DepositTransactionID").ToString & "}}", " '{" & larr_Rows(0).Item("DepositTransactionID").ToString & "}'") & ";"
                    daAPDepositDetails.SelectCommand.CommandText = ls_SQL
                    dsAP.Tables("DepositDetails").Clear()
                    daAPDepositDetails.Fill(dsAP, "DepositDetails")
                    Dim lGrid As DataGrid
                    ' The split grid sits inside the journal row. It is rebound from
                    ' dt_SplitGridDetails after fp_APDetailsFilter is called with this
                    ' transaction's ID, so the values read below are those the binding puts into
                    ' its controls.
                    lGrid = DirectCast(pGridRow.FindControl("gridSplitAccount"), DataGrid)
                    ' ** Filter the grid
                    fp_APDetailsFilter(ls_APTransactionID)
                    fp_BindGrid(dt_SplitGridDetails, lGrid, "")
                    Dim ldg_Item As DataGridItem
                    ' Each split line is matched to a stored detail by APTransDetailID. A match is
                    ' updated in place and no match adds a new row. Stored details with no
                    ' matching line are left as they are.
                    For Each ldg_Item In lGrid.Items
                        larr_PayeeRows = dsAP.Tables("DepositDetails").Select("APTransDetailID='" & ldg_Item.Cells(gp_GetCellIndex(lGrid, "APTransDetailID")).Text & "'")
                        ' Split rows of type Bill never get a deposit detail
                        ' row.
                        If ldg_Item.Cells(gp_GetCellIndex(lGrid, "TransactionType")).Text = TransactionType.Bill Then
                            Continue For
                        Else
                            If larr_PayeeRows.Length > 0 Then
                                ' ** FORM VARIABLES into ROW **
                                ldr_Check = larr_PayeeRows(0)
                                ' The detail date follows the header's TransactionDate, which may
                                ' have just been changed above.
                                ldr_Check.Item("TransactionDate") = larr_Rows(0).Item("TransactionDate")
                                ldr_Check.Item("DepositFromAccountID") = DirectCast(ldg_Item.FindControl("hdnSplitAccountID"), HiddenField).Value
                                ' Only the magnitude is stored, so a split amount of -25.50 is
                                ' saved as 25.50.
                                ldr_Check.Item("Amount") = Math.Abs(CDec(DirectCast(ldg_Item.FindControl("txtAmount"), TextBox).Text))
                                ' The memo textbox text passes through gf_CleanedHTMLDecode before
                                ' it is stored.
                                ldr_Check.Item("TransactionMemo") = gf_CleanedHTMLDecode(DirectCast(ldg_Item.FindControl("txtSplitMemo"), TextBox).Text)
                                ldr_Check.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                                ldr_Check.Item("LastUpdatedBy") = Session("gs_UserID")
                                ldr_Check.Item("APTransDetailID") = ldg_Item.Cells(gp_GetCellIndex(lGrid, "APTransDetailID")).Text
                            Else

                                ' A new detail row gets its own Guid and the existing header's
                                ' DepositTransactionID. It is saved by the Update after the loop
                                ' together with the edited rows.
                                ldr_Check = dsAP.Tables("DepositDetails").NewRow
                                ldr_Check.Item("DepositDetailTransactionID") = System.Guid.NewGuid
                                ldr_Check.Item("DepositTransactionID") = larr_Rows(0).Item("DepositTransactionID")
                                ldr_Check.Item("TransactionDate") = larr_Rows(0).Item("TransactionDate")
                                ldr_Check.Item("DepositFromAccountID") = DirectCast(ldg_Item.FindControl("hdnSplitAccountID"), HiddenField).Value
                                ldr_Check.Item("Amount") = Math.Abs(CDec(DirectCast(ldg_Item.FindControl("txtAmount"), TextBox).Text))
                                ldr_Check.Item("TransactionMemo") = gf_CleanedHTMLDecode(DirectCast(ldg_Item.FindControl("txtSplitMemo"), TextBox).Text)
                                ldr_Check.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                                ldr_Check.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                                ldr_Check.Item("LastUpdatedBy") = Session("gs_UserID")
                                ldr_Check.Item("APTransDetailID") = ldg_Item.Cells(gp_GetCellIndex(lGrid, "APTransDetailID")).Text
                                ' ** INSERT the Row into the Table **

                                dsAP.Tables("DepositDetails").Rows.Add(ldr_Check)

                            End If

                        End If
                    Next

                    ' ** Update the database with the new/updated ROW **
                    daAPDepositDetails.Update(dsAP.Tables("DepositDetails").Select("DepositTransactionID='" & larr_Rows(0).Item("DepositTransactionID").ToString & "'"))

                Else
                    ' ** of deposit table

                    ' ** A new row was added. **
                    ldr_Deposit = dsAP.Tables("Deposit").NewRow
                    ' New deposit path: dsAP still holds the Deposit table from the fill above,
                    ' and the header gets a freshly generated DepositTransactionID.
                    ldr_Deposit.Item("APTransactionID") = ls_APTransactionID
                    ldr_Deposit.Item("DepositTransactionID") = System.Guid.NewGuid
                    If Not String.IsNullOrEmpty(ls_CheckDate) Then
                        ldr_Deposit.Item("TransactionDate") = ls_CheckDate
                    End If
                    If Not String.IsNullOrEmpty(ls_AccountID) Then
                        ldr_Deposit.Item("DepositToAccountID") = ViewState("AccountID_AJ")
                    End If
                    If Not String.IsNullOrEmpty(ls_MemoText) Then
                        ldr_Deposit.Item("TransactionMemo") = ls_MemoText
                    End If
                    ' DepositTotal is the journal row's amount as entered, without Math.Abs,
                    ' unlike the detail amounts.
                    ldr_Deposit.Item("DepositTotal") = CDec(ls_Amount)
                    ' ** Default Entries **
                    ldr_Deposit.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    ' CreatedOn and LastUpdated both take the current UTC time on insert.
                    ldr_Deposit.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    ldr_Deposit.Item("LastUpdatedBy") = Session("gs_UserID")
                    ' ** INSERT the Row into the Table **
                    dsAP.Tables("Deposit").Rows.Add(ldr_Deposit)
                    ' ** ASSIGN the new row to an array **
                    larr_Rows = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                    ' ** Update the database with the new/updated ROW **
                    daAPDeposit.Update(larr_Rows)

                    ' ** Deposit Table update is completed here
                    ' ** update DepositDetail table with memo and from Account and amount
                    ' ** Update Splits 
                    ' ** *** DepositdetailsTable Update ** fill 
                    daAPDepositDetails = Session("daAPDepositDetails_AJ")
                    ' dsAP is replaced, but ldr_Deposit still holds the new header, whose
                    ' DepositTransactionID keys every child row below.
                    dsAP = New DataSet
                    daAPDepositDetails.Fill(dsAP, "DepositDetails")

                    ' ** Make a new row for the table
                    Dim lGrid As DataGrid
                    ' The split grid is rebound the same way as in the update path before its
                    ' lines are read.
                    lGrid = DirectCast(pGridRow.FindControl("gridSplitAccount"), DataGrid)
                    ' ** Filter the grid
                    fp_APDetailsFilter(ls_APTransactionID)
                    fp_BindGrid(dt_SplitGridDetails, lGrid, "")
                    Dim ldg_Item As DataGridItem
                    ' The header is brand new, so there is nothing to match against, and every
                    ' non-Bill line becomes a new detail row.
                    For Each ldg_Item In lGrid.Items

                        ' Same rule as the update path: Bill split rows are
                        ' skipped.
                        If ldg_Item.Cells(gp_GetCellIndex(lGrid, "TransactionType")).Text = TransactionType.Bill Then
                            Continue For
                        Else
                            ldr_Check = dsAP.Tables("DepositDetails").NewRow
                            ldr_Check.Item("DepositDetailTransactionID") = System.Guid.NewGuid
                            ' Each child takes the header's generated ID, which was already saved
                            ' by daAPDeposit.Update above.
                            ldr_Check.Item("DepositTransactionID") = ldr_Deposit.Item("DepositTransactionID")
                            ' Uses the header value, which was just built from the entered date
                            ' and stays empty when no date was entered.
                            ldr_Check.Item("TransactionDate") = ldr_Deposit.Item("TransactionDate")
                            ldr_Check.Item("DepositFromAccountID") = DirectCast(ldg_Item.FindControl("hdnSplitAccountID"), HiddenField).Value

                            ' Only the magnitude is stored, as in the update path.
                            ldr_Check.Item("Amount") = Math.Abs(CDec(DirectCast(ldg_Item.FindControl("txtAmount"), TextBox).Text))
                            ldr_Check.Item("TransactionMemo") = gf_CleanedHTMLDecode(DirectCast(ldg_Item.FindControl("txtSplitMemo"), TextBox).Text)
                            ldr_Check.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            ldr_Check.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            ldr_Check.Item("LastUpdatedBy") = Session("gs_UserID")
                            ldr_Check.Item("APTransDetailID") = ldg_Item.Cells(gp_GetCellIndex(lGrid, "APTransDetailID")).Text
                            ' ** INSERT the Row into the Table **
                            dsAP.Tables("DepositDetails").Rows.Add(ldr_Check)

                        End If
                    Next

                    ' ** ASSIGN the new row to an array **

                    larr_Rows = dsAP.Tables("DepositDetails").Select("DepositTransactionID='" & ldr_Deposit.Item("DepositTransactionID").ToString & "'")
                    ' ** Update the database with the new/updated ROW **
                    daAPDepositDetails.Update(larr_Rows)

                End If


                ' *** check details table should be updated with clear all values 

                'Update CheckDetails table
                daAPCheckDetails = Session("daAPCheckDetails_AJ")
                ' A Deposit row must not keep a check, so the CheckDetails row for this
                ' transaction is loaded for removal.
                dsAP = New DataSet
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                ls_SQL = "SELECT * FROM CheckDetails WHERE APTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                daAPCheckDetails.SelectCommand.CommandText = ls_SQL
                dsAP.Tables("CheckDetails").Clear()
                daAPCheckDetails.Fill(dsAP, "CheckDetails")
                larr_Rows = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                If larr_Rows.Length > 0 Then
                    ' Delete only marks the row. The adapter Update on the next line sends the
                    ' delete to the database.
                    larr_Rows(0).Delete()

                    daAPCheckDetails.Update(larr_Rows)

                End If

            Else

                ' BillPay rows leave CheckDetails and Deposit untouched.
                If lo_TransactionType = TransactionType.BillPay Then
                    Exit Sub
                Else
                    ' ** clear check details and delete deposit and depositdetails
                    If daAPCheckDetails Is Nothing Then
                        ' The adapter and a new dsAP are taken from session only when the field is
                        ' still Nothing. Otherwise the existing adapter and dsAP are reused as
                        ' they are.
                        daAPCheckDetails = Session("daAPCheckDetails_AJ")
                        dsAP = New DataSet
                        daAPCheckDetails.Fill(dsAP, "CheckDetails")
                    End If

                    'Update CheckDetails table

                    ls_SQL = "SELECT * FROM CheckDetails WHERE APTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                    ' The same select-and-refill pattern finds this transaction's check row so it
                    ' can be deleted.
                    daAPCheckDetails.SelectCommand.CommandText = ls_SQL
                    dsAP.Tables("CheckDetails").Clear()
                    daAPCheckDetails.Fill(dsAP, "CheckDetails")
                    larr_Rows = dsAP.Tables("CheckDetails").Select("APTransactionID='" & ls_APTransactionID & "'")
                    ' At most the first matching check row is deleted and saved.
                    If larr_Rows.Length > 0 Then
                        larr_Rows(0).Delete()
                        daAPCheckDetails.Update(larr_Rows)
                    End If
                    ''''''''''''''''''''''''''''''
                    If daAPDeposit Is Nothing Then
                        ' The deposit adapter is likewise fetched from session only when the field
                        ' is Nothing.
                        daAPDeposit = Session("daAPDeposit_AJ")
                        dsAP = New DataSet
                        daAPDeposit.Fill(dsAP, "Deposit")
                    End If
                    ls_SQL = "SELECT * FROM Deposit WHERE APTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_APTransactionID & "}}", " '{" & ls_APTransactionID & "}'") & ";"
                    daAPDeposit.SelectCommand.CommandText = ls_SQL
                    dsAP.Tables("Deposit").Clear()
                    daAPDeposit.Fill(dsAP, "Deposit")
                    larr_Rows = dsAP.Tables("Deposit").Select("APTransactionID='" & ls_APTransactionID & "'")
                    If larr_Rows.Length > 0 Then
                        ' As in the Check branch, details are deleted before the Deposit header
                        ' they belong to.
                        ls_SQL = "DELETE FROM DepositDetails WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & larr_Rows(0).Item("DepositTransactionID").ToString & "}}", " '{" & larr_Rows(0).Item("DepositTransactionID").ToString & "}'") & ";"
                        gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
                        ls_SQL = "DELETE FROM Deposit WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & larr_Rows(0).Item("DepositTransactionID").ToString & "}}", " '{" & larr_Rows(0).Item("DepositTransactionID").ToString & "}'") & ";"
                        gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
                    End If

                End If

            End If
        Catch lo_Exception As Exception
            ' Any other exception is logged and swallowed. Saves already made to one table stay in
            ' place even when a later step fails.
            gp_LogExceptionHandler(lo_Exception, False, "")
        End Try
    End Sub

#End Region

End Class
