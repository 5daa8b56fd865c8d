' Creates a manual invoice for a client charge and formats payee mailing addresses for the Payment
' page. fp_CreateManualInvoice reads project defaults and inserts one TransactionTable row through
' a command-built adapter. It then adds one ManInvDetail line tied to the saved TransactionID, and
' only after both saves does it post to receivables and advance the invoice counter. fp_GetAddress
' fills the class's shared ls_Address array from the Client or Employee table, and
' ff_GetAddressString turns that array into text, so it must run after the array is filled. All
' data access uses the OleDbConnection held in Session("cnGlobal").
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports BQTimeLock2017Netx64
Imports System.Net.Mail
Imports BQCommon.Common
Imports System.Web.HttpContext

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

    ''' <summary>
    ''' Builds one manual invoice in TransactionTable for ClientIDForNSF, charging the amount in
    ''' txtClientCharge. It adds one ManInvDetail line, posts to receivables and advances the
    ''' invoice counter. Any exception is logged and rethrown, so the caller shows no success
    ''' message; fb_SaveManualInvoice is still set to True. The function always returns Nothing.
    ''' </summary>
    Private Function fp_CreateManualInvoice()
        'Ticket #11297 - create manual invoice when payment is NSF or Refund
        Dim lo_Ds As New DataSet
        Dim ls_SQL As String
        Dim lo_Da, lo_SubDA, lo_BankDa As OleDbDataAdapter
        Dim lo_Cmd As OleDbCommandBuilder
        Dim lo_Row As DataRow
        Dim lo_BankCmd, lo_SubCmd As OleDbCommandBuilder
        Dim lg_TransactionID, lg_SavedTransactionID, lg_TermID, lg_ClientCurrencyID, lg_MICurrencyID As Guid
        Dim ls_LastInvNum As String
        Dim li_Rows As DataRowCollection
        Dim li_CRowIndex, li_PRowIndex As Int16
        Dim lc_ClientExchangeRate As Single
        Dim ls_ClientCurrencyFormat As String
        Dim lo_Command As New OleDbCommand

        lo_SubDA = New OleDbDataAdapter
        lo_BankDa = New OleDbDataAdapter

        Try
            If lo_Ds.Tables.Item("TransactionTable") IsNot Nothing Then
                lo_Ds.Tables.Item("TransactionTable").Clear()
            End If
            ' The client ID is embedded with single quotes doubled, so a value such as O'Neil
            ' stays inside the SQL literal.
            ls_SQL = "SELECT * FROM TransactionTable WHERE ClientID = '" & Replace(ClientIDForNSF, "'", "''") & "';"
            lo_Da = New OleDbDataAdapter(ls_SQL, CType(Session("cnGlobal"), OleDbConnection))
            ' The command builder derives the insert and update statements from this SELECT, so
            ' the adapter can later save the new row without hand-written SQL.
            lo_Cmd = New OleDbCommandBuilder(lo_Da)
            lo_Da.InsertCommand = lo_Cmd.GetInsertCommand
            lo_Da.UpdateCommand = lo_Cmd.GetUpdateCommand
            lo_Da.Fill(lo_Ds, "TransactionTable")
            lo_SubCmd = New OleDbCommandBuilder(lo_SubDA)
            lo_BankCmd = New OleDbCommandBuilder(lo_BankDa)
            ' Both indexes are -1 here, and nothing in this method changes them afterwards.
            li_PRowIndex = -1 'Indicates a Manual Invoice Transaction
            li_CRowIndex = -1
            '-------------------------------Updating Manual Invoice in AR table
            gp_cnGlobal(True)
            ' This command is configured now but only gets its text when the detail table is read,
            ' so it carries the session's timeout to that later query.
            With lo_Command
                .Connection = Session("cnGlobal")
                .CommandType = CommandType.Text

                If Current.Session("BQCommandTimeOut") IsNot Nothing Then
                    .CommandTimeout = CInt(Current.Session("BQCommandTimeOut"))
                End If
            End With

            lo_Row = lo_Ds.Tables("TransactionTable").NewRow
            lg_TransactionID = Guid.NewGuid
            ' The new ID is kept in lg_TransactionID and used again when the invoice is posted to
            ' receivables.
            lo_Row("TransactionID") = lg_TransactionID.ToString
            lo_Row("TransactionDate") = DateTime.UtcNow

            ' CDate throws on text that is not a date, and the Catch block then logs and rethrows
            ' before any row is saved.
            lo_Row("InvoiceDate") = CDate(txtBankChargeDate.Text)
            lo_Row("ProjectID") = fs_ProjectID(0)
            'TK#2875
            Dim lsSQL As String = "SELECT MessageOnInvoice FROM Project Where ProjectID='" + Replace(fs_ProjectID(0), "'", "''") + "';"
            Dim lsMessage As String = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            ' MessageOnInvoice is copied only when the project has a non-empty message, and
            ' otherwise the column keeps its default.
            If lsMessage <> "" Then
                lo_Row("MessageOnInvoice") = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            End If
            lsSQL = ""
            'TK#2875
            lo_Row("TransactionInvBillAmt") = CDec(txtClientCharge.Text)
            lo_Row("TransactionInvSendBillFlag") = "Y"
            lo_Row("InvSendStatementFlag") = "Y"
            ls_LastInvNum = gf_AutoIncrement(gs_LastInvNum, "LastInvNum", False, "INV_NEXT")
            If ls_LastInvNum <> "" Then
                ' Invoice numbers are capped at 95 characters, so a 100-character value keeps only
                ' its first 95.
                If ls_LastInvNum.Length > 95 Then
                    ls_LastInvNum = ls_LastInvNum.Substring(0, 95)
                End If
            End If
            ' Curly braces are stripped, so a generated value like {1042} becomes 1042 before it
            ' is used as the invoice number.
            ls_LastInvNum = Replace(Replace(ls_LastInvNum, "{", ""), "}", "")

            Dim ls_RefGen As String = ls_LastInvNum
            lo_Row("TransactionInvNum") = ls_RefGen '#Ticket #4101 
            lo_Row("ReferenceNum") = gf_GETReferenceNum(Trim(ls_RefGen) & "")  ' #Ticket #3809
            lo_Row("RFNumber") = gf_GET_RFNumber(Trim(ls_RefGen) & "") ' #4145
            ' -1 is the VB numeric form of True, which marks the row as a manual invoice.
            lo_Row("TransactionManInv") = -1 'set manual flag to true
            lo_Row("TransactionManInvMiscAmt") = 0D
            lo_Row("TransactionManInvPaidToday") = 0D
            lo_Row("TransactionInvDiscount") = 0D
            lo_Row("InvRetainerAmtApplied") = 0D
            lo_Row("MainServiceTaxAmt") = 0D 'Ticket # 3827 
            lo_Row("MainExpenseTaxAmt") = 0D
            lo_Row("RetainageAmount") = 0.0
            lo_Row("Fixedfee") = 0.0
            lo_Row("CRA") = 0.0
            lo_Row("PRA") = 0.0
            lo_Row("PPRA") = 0.0
            lo_Row("RootProjectID") = gf_GetGrandParentOfProject(fs_ProjectID(0)) ' ticket #3582 
            lo_Row("isLateFeeInvoice") = 0D 'default new invoice to not being a late fee invoice


            If Trim(ClientIDForNSF) <> "" Then
                lo_Row("ClientID") = ClientIDForNSF
            End If
            lo_Row("ServiceAmt") = CDec(txtClientCharge.Text)
            lo_Row("ServiceTaxAmt") = 0D
            lo_Row("ExpAmt") = 0D
            lo_Row("ExpTaxAmt") = 0D
            lo_Row("IsDraft") = 0
            lo_Row("LastUpdated") = DateTime.UtcNow()
            lo_Row("ExtraExpAmount") = 0D
            lo_Row("ExtraExpTaxAmount") = 0D
            '.......Updating ARACcountID.Project,IncomeAccountID,ClassID in AR..........
            li_Rows = gf_GetDataRows("SELECT ProjectPONum,TermID,CurrencyID,ClassID,ProjectConAmt,IncomeAccountID,ARAccountID FROM Project WHERE ProjectID='" _
                                     & Replace(fs_ProjectID(0), "'", "''") & "';")

            ' The project row's columns are read by position: 0 PO number, 1 TermID, 2 CurrencyID,
            ' 3 ClassID, 4 contract amount, 5 income account, 6 AR account.
            If li_Rows IsNot Nothing AndAlso li_Rows(0)(0) IsNot System.DBNull.Value Then
                lo_Row("ProjectPO") = li_Rows(0)(0)
            End If

            If li_Rows IsNot Nothing AndAlso li_Rows(0)(1) IsNot System.DBNull.Value Then
                lg_TermID = CType(li_Rows(0)(1), Guid)
            Else
                lg_TermID = Guid.Empty
            End If

            If li_Rows IsNot Nothing AndAlso li_Rows(0)(2) IsNot System.DBNull.Value Then
                lg_ClientCurrencyID = CType(li_Rows(0)(2), Guid)
            Else
                lg_ClientCurrencyID = Guid.Empty
            End If

            If li_Rows IsNot Nothing Then
                ' The session's default AR account replaces the project's only when the project
                ' has none and the session value is non-empty. Otherwise the project value is
                ' copied, even if it is DBNull.
                If li_Rows(0)(6) Is System.DBNull.Value _
                        AndAlso Not String.IsNullOrEmpty(Current.Session("cARAccount")) Then
                    lo_Row("ARAccountID") = Current.Session("cARAccount")
                Else
                    lo_Row("ARAccountID") = li_Rows(0)(6)
                End If

                ' The income account follows the same rule, using the session default income
                ' account.
                If li_Rows IsNot Nothing AndAlso li_Rows(0)(5) Is System.DBNull.Value _
                        AndAlso Not String.IsNullOrEmpty(Current.Session("cDefaultIncomeAccount")) Then
                    lo_Row("IncomeAccountID") = Current.Session("cDefaultIncomeAccount")
                Else
                    lo_Row("IncomeAccountID") = li_Rows(0)(5)
                End If

                ' ClassID is parsed as a Guid and written back in canonical string form. Text that
                ' is not a Guid makes Parse throw, which aborts the save.
                lo_Row("ClassID") = If(li_Rows(0)(3) IsNot System.DBNull.Value, _
                                       System.Guid.Parse(CStr(li_Rows(0)(3))).ToString, System.DBNull.Value)
                lo_Row("ProjectConAmt") = li_Rows(0)(4)
            Else
                ' With no project rows, every account and class value comes from the session
                ' defaults or is left as DBNull.
                lo_Row("ARAccountID") = Current.Session("cARAccount")
                lo_Row("IncomeAccountID") = Current.Session("cDefaultIncomeAccount")
                lo_Row("ClassID") = System.DBNull.Value
                lo_Row("ProjectConAmt") = System.DBNull.Value
            End If

            ' TermID is written only when the project supplied one, which is when the value
            ' differs from the all-zero Guid text that Guid.Empty produces.
            If lg_TermID.ToString <> "00000000-0000-0000-0000-000000000000" Then lo_Row("TermID") = lg_TermID
            'Ticket #3120
            gp_subGetCurMF(lg_ClientCurrencyID.ToString, lc_ClientExchangeRate, ls_ClientCurrencyFormat)
            ' The two variables handed to gp_subGetCurMF are stored here as the invoice's exchange
            ' multiplier and currency display format.
            lo_Row("CurrentMultiplier") = lc_ClientExchangeRate
            lo_Row("CurrencyDataFormat") = ls_ClientCurrencyFormat
            lo_Row("TransactionMemo") = DBNull.Value
            lo_Row("TransactionJointInv") = 0
            lo_Row("EmployeeID") = Session("gs_UserID")
            lo_Row("TransactionInvDateFrom") = Date.Now.Date
            lo_Row("TransactionInvDateTo") = Date.Now.Date
            ' The invoice is linked to the payment whose ID is kept in ViewState under PayIDGUID.
            lo_Row("LinkedPayID") = Me.ViewState("PayIDGUID")
            lo_Ds.Tables.Item("TransactionTable").Rows.Add(lo_Row)
            ' Update runs the generated insert for the single Added row, so the invoice header
            ' exists before any detail line refers to it.
            lo_Da.Update(lo_Ds.Tables("TransactionTable"))
            ' Rows.Add appends, so the last row is the one just inserted, and its TransactionID
            ' becomes the key for the detail line.
            lg_SavedTransactionID = CType(lo_Ds.Tables("TransactionTable").Rows(lo_Ds.Tables("TransactionTable").Rows.Count - 1)("TransactionID"), Guid)


            '------------------Manual Invoice details
            lg_MICurrencyID = lg_SavedTransactionID
            ' Every ManInvDetail row is loaded, though only the table's column layout is needed to
            ' build the new line.
            ls_SQL = "SELECT * FROM ManInvDetail;"
            lo_Command.CommandText = ls_SQL
            lo_SubDA.SelectCommand = lo_Command
            If lo_Ds.Tables.Item("ManInv") IsNot Nothing Then
                lo_Ds.Tables.Item("ManInv").Clear()
            End If
            lo_SubDA.Fill(lo_Ds, "ManInv")
            ' The builder is attached after the adapter has its SELECT, so the Update below can
            ' generate the detail insert.
            lo_SubCmd = New OleDbCommandBuilder(lo_SubDA)
            lo_Row = lo_Ds.Tables.Item("ManInv").NewRow
            lo_Row("ManInvDetailID") = Guid.NewGuid
            lo_Row("TransactionID") = lg_SavedTransactionID
            lo_Row("ItemUnits") = 1
            ' With one unit and no tax, rate, amount and total are all equal: a charge of 25.00
            ' gives ItemRate 25.00, ManInvDetailAmt 25.00 and ManInvDetailTot 25.00.
            lo_Row("ItemRate") = CDec(txtClientCharge.Text.Trim)
            lo_Row("IncomeAccountID") = ""
            lo_Row("ExpenseAccountID") = ""
            lo_Row("ClassID") = DBNull.Value 'Ticket #3346
            lo_Row("ManInvDetailDesc") = "NSF for Client"
            lo_Row("ManInvDetailAmt") = CDec(txtClientCharge.Text.Trim)
            lo_Row("ManInvDetailTaxPerc") = 0D 'Ticket #3442
            lo_Row("ManInvDetailTaxAmt") = 0D 'Ticket #3442
            lo_Row("ManInvDetailTot") = CDec(txtClientCharge.Text.Trim)
            lo_Row("ExpFlag") = False
            lo_Row("ManInvLineNum") = 0
            lo_Row("LastUpdated") = DateTime.UtcNow()
            lo_Ds.Tables.Item("ManInv").Rows.Add(lo_Row)
            lo_SubDA.Update(lo_Ds.Tables("ManInv"))
            ' Attaching and posting happen only after both the header and the detail line are
            ' saved, so a failure in either save leaves receivables untouched.
            gp_AttachTEELToInvoices(lg_SavedTransactionID.ToString, Trim(ls_RefGen), "0", "0")
            gp_InsertInvoicesIntoAR(lg_TransactionID.ToString, False, Nothing)
            'Ticket# 3663 
            Dim stringtoCheck = Replace(Replace(ls_RefGen, "{", ""), "}", "")
            ' The stored invoice counter is advanced, this time with the commit flag True, only
            ' when the reference contains no braces.
            If stringtoCheck.ToUpper = ls_RefGen.ToUpper Then
                gf_AutoIncrement(Session, ls_RefGen, "LastInvNum", True, "INV")
            End If
        Catch ex As Exception
            ' The exception is logged without being handled, then rethrown so the caller sees the
            ' failure.
            gp_LogExceptionHandler(ex, False, "")
            Throw
        Finally
            fb_SaveManualInvoice = True
            ' The command and the detail and bank adapters are disposed on both success and
            ' failure.
            lo_Command.Dispose()
            If lo_SubCmd IsNot Nothing Then lo_SubCmd.Dispose()
            lo_SubDA.Dispose()
            If lo_BankCmd IsNot Nothing Then lo_BankCmd.Dispose()
            lo_BankDa.Dispose()
            lo_Row = Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a client's or an employee's name and address, stores the parts in ls_Address and
    ''' returns them as one formatted text, or "" when no row is found or an error occurs. Employee
    ''' and Vendor payees are both read from the Employee table.
    ''' </summary>
    Private Function fp_GetAddress(ByRef pPayee As String, ByVal lb_Edit As Boolean, Optional ByVal payeeType As String = "Client") As String
        Dim lo_Dt As New DataTable
        Dim ls_AddressString, ls_SQL As String
        ls_SQL = ""
        Try
            If lb_Edit = False Then
                ' Column aliases give both queries the same field names, so a single reader below
                ' handles either table. Any other payeeType leaves the SQL empty.
                Select Case payeeType
                    Case "Employee", "Vendor"
                        ls_SQL = "SELECT EmpCompany AS Company, EmpFName AS FName,EmpMI AS MI,EmpLName AS LName,EmpStreet AS Street1,EmpStreet2 AS Street2, "
                        ls_SQL &= "EmpCity AS City,EmpState AS State,EmpZip AS Zip,EmpCountry AS Country "
                        ls_SQL &= "From Employee " & _
                                  "WHERE EmployeeID='" & Replace(pPayee, "'", "''") & "';"
                    Case "Client"
                        ls_SQL = "SELECT  ClientCompany AS Company, ClientFName AS FName,ClientMI AS MI,ClientLName AS LName,ClientStreet AS Street1,ClientStreet2 AS Street2, "
                        ls_SQL &= "ClientCity AS City,ClientState AS State,ClientZip AS Zip,ClientCountry AS Country "
                        ls_SQL &= "From Client " & _
                                  "WHERE ClientID='" & Replace(pPayee, "'", "''") & "';"
                End Select
            End If
            'Ticket #3176
            Dim lConnection = CType(Session("cnGlobal"), OleDbConnection)
            lo_Dt = gf_GetDataTable2(lConnection, ls_SQL, True)
            ' Only the first returned row is used. With no rows the method falls through and
            ' returns "".
            If lo_Dt IsNot Nothing AndAlso lo_Dt.Rows.Count > 0 Then
                ' Appending "" turns a DBNull column into an empty string before it is stored.
                ls_Address(0) = lo_Dt.Rows(0)("Company") & "" 'Ticket #3443
                If lb_Edit = False Then
                    ls_Address(1) = lo_Dt.Rows(0)("FName") & ""
                    ' The middle initial plus a period sits between single spaces. Without one,
                    ' FName "Ann" and LName "Lee" give "Ann Lee".
                    If (Not (lo_Dt.Rows(0)("MI") Is System.DBNull.Value Or lo_Dt.Rows(0)("MI") & "" = "")) Then
                        ls_Address(1) += " " & lo_Dt.Rows(0)("MI") & ". "
                    Else
                        ls_Address(1) &= " " 'Ticket #3443
                    End If
                    ls_Address(1) += lo_Dt.Rows(0)("LName") & "" 'Ticket #3443
                Else
                    ' In edit mode the name comes from a single PayeeName column instead of first,
                    ' middle and last name, and no query text is built here.
                    ls_Address(1) = lo_Dt.Rows(0)("PayeeName") & ""
                End If
                ls_Address(2) = lo_Dt.Rows(0)("Street1") & ""
                ls_Address(3) = lo_Dt.Rows(0)("Street2") & ""
                ls_Address(4) = lo_Dt.Rows(0)("City") & ""
                ls_Address(5) = lo_Dt.Rows(0)("State") & ""
                ls_Address(6) = lo_Dt.Rows(0)("Zip") & ""
                ls_Address(7) = lo_Dt.Rows(0)("Country") & ""
                ' ff_GetAddressString reads the ls_Address array just filled, so this call must
                ' follow the assignments above.
                ls_AddressString = ff_GetAddressString()
                Return ls_AddressString
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller receives "" in place of an
            ' exception.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Joins the ls_Address parts into lines and skips any blank part: company, name and the two
    ''' street lines each take their own line. City, state and zip share one line, such as Austin TX
    ''' 78701, and country comes last with no trailing line break.
    ''' </summary>
    Private Function ff_GetAddressString() As String
        Try
            Dim ls_AddressText As String = ""
            If (ls_Address(0) & "").Trim <> "" Then ls_AddressText = ls_Address(0) & vbNewLine
            If (ls_Address(1) & "").Trim <> "" Then ls_AddressText &= ls_Address(1) & vbNewLine
            If (ls_Address(2) & "").Trim <> "" Then ls_AddressText &= ls_Address(2) & vbNewLine
            If (ls_Address(3) & "").Trim <> "" Then ls_AddressText &= ls_Address(3) & vbNewLine
            If (ls_Address(4) & "").Trim <> "" Then ls_AddressText &= ls_Address(4) & " "
            If (ls_Address(5) & "").Trim <> "" Then ls_AddressText &= ls_Address(5) & " "
            ' Only zip ends the city line with a line break, so when zip is blank the country text
            ' continues on the same line after the state.
            If (ls_Address(6) & "").Trim <> "" Then ls_AddressText &= ls_Address(6) & vbNewLine
            If (ls_Address(7) & "").Trim <> "" Then ls_AddressText &= ls_Address(7)
            Return ls_AddressText
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function
End Class
End Namespace
