' Computes a late fee for one invoice transaction and records it as a new late-fee invoice. It
' reads the transaction row and returns "0" for late-fee invoices themselves, for invoices still
' within the grace period, and when the rate is zero. Otherwise it counts the days since the
' invoice date, or since the latest late-fee invoice already linked to it, and prorates the rate
' over 30-day blocks. It then inserts a TransactionTable header and one ManInvDetail line, and
' hands the new ID to mdlAP.gp_InsertInvoicesIntoAR. The SQL text changes with the session's
' gs_DataProvider, and the result is the fee as a string, "0", or a message starting "Error:".
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Mail
Imports System.Data.OleDb
Imports WebSuite.WebSuiteModule
Imports System.Math
Imports System.Web.UI.Page
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationSettings
Imports BQTimeLock2017Netx64
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.UI.WebControls

Partial Public Module mdlGProc
    ''' <summary>
    ''' pIRate is a percentage per 30 days and pBalance is the amount it applies to. Callers must
    ''' tell the three kinds of result apart by their text: a number, "0", or "Error: ...".
    ''' </summary>
    Public Function gf_CalculateLateFee(ByVal pTransactionID As String, ByVal pDateAsOf As Date, ByVal pGraceDays As Integer, ByVal pIRate As Decimal, ByVal pBalance As Decimal) As String
        'Purpose:   To calibrate an appropriate late fee  
        Dim lvDateOfInvoice As Date = CDate("01/01/1900")
        Dim lvInvoiceNum As String = ""
        Dim lvIsLateFeeInvoice As String = "0"
        Dim lvDateOfPrevLFInvoice As String = ""
        Dim lvDaysToLateFee As Integer
        Dim lvDaysLate As Integer
        Dim lvTransactionDateOfPrevLF As Date
        Dim lvLateFee As Decimal
        Dim lvSQLstring As String = ""
        Dim DT As DataTable
        Dim ProjectID As String = ""
        Dim ClientID As String
        Dim CliConID As String
        Dim CurrencyID As String
        Dim MultiCurrencyString As String
        Dim lvNewTransactionID As String
        Dim lvCounter As Integer
        Dim lvProposedNewInvoiceNum As String
        Dim lvExistingTransID As String
        Dim lvNewManInvDetailID As String
        Dim lvResult As String
        Dim lvCurrentMultiplier As Single
        Dim lvClassID As String
        Dim lvARAccountID, lvIncomeAccount As String

        ' A zero rate returns before any database access, so no rows are read or written.
        If pIRate = 0 Then
            Return "0"
        End If

        lvIncomeAccount = ""
        lvARAccountID = ""
        lvClassID = ""
        lvSQLstring = "SELECT InvoiceDate, TransactionDate,TransactionInvNum, ProjectID, IsLateFeeInvoice,ClassID,ARAccountID,IncomeAccountID FROM TransactionTable "
        ' The "SQL" provider gets a quoted brace GUID; any other provider gets the {guid {...}}
        ' literal form.
        Select Case UCase(HttpContext.Current.Session("gs_DataProvider"))
            Case "SQL"
                lvSQLstring &= "WHERE (TransactionID = '{" & gf_CleanString(pTransactionID) & "}');"
            Case Else
                lvSQLstring &= "WHERE (TransactionID = {guid {" & gf_CleanString(pTransactionID) & "}});"
        End Select
        DT = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), lvSQLstring, True)
        If Not DT Is Nothing Then
            If DT.Rows.Count > 0 Then
                ' InvoiceDate takes priority and TransactionDate is the fallback; if both are null
                ' the sentinel date stays and the function returns an error.
                If Not IsDBNull(DT.Rows(0).Item("InvoiceDate")) Then
                    lvDateOfInvoice = CDate(DT.Rows(0).Item("InvoiceDate"))
                ElseIf Not IsDBNull(DT.Rows(0).Item("TransactionDate")) Then
                    lvDateOfInvoice = CDate(DT.Rows(0).Item("TransactionDate"))
                End If
                ' Appending "" turns DBNull into an empty string, which the missing-data check
                ' below relies on.
                lvInvoiceNum = DT.Rows(0).Item("TransactionInvNum") & ""
                ProjectID = DT.Rows(0).Item("ProjectID") & ""
                If Not IsDBNull(DT.Rows(0).Item("IsLateFeeInvoice")) Then
                    ' The flag is kept as text, so any stored value that does not convert to "0"
                    ' marks the row as a late-fee invoice.
                    lvIsLateFeeInvoice = DT.Rows(0).Item("IsLateFeeInvoice")
                Else
                    lvIsLateFeeInvoice = "0"
                End If
                If Not IsDBNull(DT.Rows(0).Item("ClassID")) Then
                    lvClassID = DT.Rows(0).Item("ClassID").ToString
                End If
                ' A blank AR or income account falls back to the module constants, so the new rows
                ' always get some account value.
                If String.IsNullOrWhiteSpace(DT.Rows(0).Item("ARAccountID") & "") Then
                    lvARAccountID = ccARAccount
                Else
                    lvARAccountID = DT.Rows(0).Item("ARAccountID")
                End If
                If String.IsNullOrWhiteSpace(DT.Rows(0).Item("IncomeAccountID") & "") Then
                    lvIncomeAccount = ccDefaultIncomeAccount
                Else
                    lvIncomeAccount = DT.Rows(0).Item("IncomeAccountID")
                End If

            End If
        End If
        DT = Nothing


        ' This stops late fees being charged on late-fee invoices themselves.
        If lvIsLateFeeInvoice <> "0" Then 'If the transaction in question is a late fee invoice itself 
            Return "0"
        End If

        If lvDateOfInvoice = CDate("01/01/1900") Or lvInvoiceNum = "" Or ProjectID = "" Then
            Return "Error: Missing Invoice Date or Invoice Number or ProjectID for transactionid = " & pTransactionID
        End If

        ' Example: invoice dated 1 March, as-of 15 April gives 45 days; with 30 grace days the fee
        ' proceeds, with 45 it returns "0" because the test is <=.
        lvDaysLate = DateDiff(DateInterval.Day, lvDateOfInvoice, pDateAsOf)

        If lvDaysLate <= pGraceDays Then
            Return "0"
        End If

        ' This finds the newest late-fee invoice already created for this transaction. Such rows
        ' store the previous as-of date as their InvoiceDate, so a new charge only covers days not
        ' yet billed.
        lvSQLstring = "SELECT Max(InvoiceDate) FROM TransactionTable WHERE (IsLateFeeInvoice = -1) "
        Select Case UCase(HttpContext.Current.Session("gs_DataProvider"))
            Case "SQL"
                lvSQLstring &= "AND linkedTransactionID = '{" & gf_CleanString(pTransactionID) & "}';"
            Case Else
                lvSQLstring &= "AND linkedTransactionID = {guid {" & gf_CleanString(pTransactionID) & "}};"
        End Select
        lvDateOfPrevLFInvoice = gf_ExecuteQueryScalar(lvSQLstring, HttpContext.Current.Session("cnGlobal"))
        If lvDateOfPrevLFInvoice = "" Then
            ' On the first late fee, the days count from the invoice date, not from the end of the
            ' grace period.
            lvDaysToLateFee = DateDiff(DateInterval.Day, lvDateOfInvoice, pDateAsOf)
            lvTransactionDateOfPrevLF = lvDateOfInvoice
        Else
            lvDaysToLateFee = DateDiff(DateInterval.Day, CDate(lvDateOfPrevLFInvoice), pDateAsOf)
            lvTransactionDateOfPrevLF = CDate(lvDateOfPrevLFInvoice)
        End If
        ' A zero or negative span means an earlier late fee already covers this as-of date.
        If lvDaysToLateFee <= 0 Then 'It is possible if multiple invoices were created in error, 
            Return "0"
        End If

        ' Example: balance 1000, rate 1.5 and 45 days give 1000 * 0.015 * (45 / 30) = 22.50. No
        ' rounding is applied here.
        lvLateFee = pBalance * (pIRate / 100) * (lvDaysToLateFee / 30)
        'Now we have an invoice to charge this interest to the transactionid's project  

        ClientID = ""
        CliConID = ""
        CurrencyID = ""
        ' The project supplies the client, contact and currency that the new invoice is billed
        ' under.
        lvSQLstring = "SELECT ClientID, CliConID, CurrencyID FROM Project WHERE ProjectID = '" & gf_CleanString(ProjectID) & "';"
        DT = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), lvSQLstring, True)
        If Not DT Is Nothing Then
            If DT.Rows.Count > 0 Then
                ClientID = DT.Rows(0).Item("ClientID") & ""
                CliConID = DT.Rows(0).Item("CliConID") & ""
                CurrencyID = DT.Rows(0).Item("CurrencyID").ToString & ""
            End If
        End If
        DT = Nothing
        ' No rows have been written yet, so this error leaves the database unchanged.
        If ClientID = "" Then
            Return "Error: Project not in Project table"
        End If
        MultiCurrencyString = ""
        ' The multiplier and format string passed here are the values written into the new
        ' header's currency columns.
        gp_subGetCurMF(CurrencyID, lvCurrentMultiplier, MultiCurrencyString)

        lvCounter = 0
        ' Candidates are tried in order: "X-LF", then "X-LF1", "X-LF2" and so on, until no
        ' TransactionTable row has that number. The loop has no upper bound.
        lvProposedNewInvoiceNum = lvInvoiceNum & "-LF"
        Do
            If lvProposedNewInvoiceNum.Length > 95 Then
                ' The suffix is kept and the base number is shortened to fit 95 characters.
                ' Example: a 94-character base plus "-LF" is 97 characters, so the base is cut to
                ' 92 characters.
                lvProposedNewInvoiceNum = lvInvoiceNum.Substring(0, 95 - (lvProposedNewInvoiceNum.Length - lvInvoiceNum.Length)) & lvProposedNewInvoiceNum.Substring(lvInvoiceNum.Length)
            End If

            lvSQLstring = "SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum = '" & gf_CleanString(lvProposedNewInvoiceNum) & "';"
            lvExistingTransID = gf_ExecuteQueryScalar(lvSQLstring, HttpContext.Current.Session("cnGlobal"))
            If lvExistingTransID = "" Then 'invoicenumber unique already
                Exit Do
            Else
                lvCounter = lvCounter + 1
                ' Each candidate is rebuilt from the untruncated base, so the length check above
                ' runs again on every pass.
                lvProposedNewInvoiceNum = lvInvoiceNum & "-LF" & CStr(lvCounter)
            End If
        Loop
        ' The same ID becomes the parent TransactionID of the detail line and the argument to the
        ' AR posting.
        lvNewTransactionID = Guid.NewGuid.ToString()
        ' The column list and the values appended below must stay in the same order and count.
        lvSQLstring = "INSERT INTO TransactionTable(TransactionID,LinkedTransactionID,TransactionDate, TransactionInvDateFrom, TransactionInvDateTo,"
        lvSQLstring &= "InvoiceDate, LastUpdated, ProjectID, TransactionInvBillAmt, TransactionInvNum, TransactionInvSendBillFlag,TransactionJointInv,"
        lvSQLstring &= "TransactionManInv,ClientID,CliConID,EmployeeID,IsDraft,CurrentMultiplier,CurrencyDataFormat,IsLateFeeInvoice, ClassID, IncomeAccountID, ARAccountID) "
        lvSQLstring &= "VALUES("
        lvSQLstring &= gf_AppendSQLInsertString(lvNewTransactionID, "GUID", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(pTransactionID, "GUID", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","

        ' The values are TransactionDate (now), TransactionInvDateFrom (start of the charged
        ' period), TransactionInvDateTo and InvoiceDate (both the as-of date), then LastUpdated.
        Select Case UCase(HttpContext.Current.Session("gs_DataProvider"))
            Case "SQL"
                lvSQLstring &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "',"
                lvSQLstring &= "'" & MakeUSDATE(lvTransactionDateOfPrevLF, False) & "',"
                lvSQLstring &= "'" & MakeUSDATE(pDateAsOf, False) & "',"
                lvSQLstring &= "'" & MakeUSDATE(pDateAsOf, False) & "',"
                lvSQLstring &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "',"
            Case Else

                lvSQLstring &= gf_AppendSQLInsertString(MakeUSDATE(Now, False), "Date", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
                lvSQLstring &= gf_AppendSQLInsertString(MakeUSDATE(lvTransactionDateOfPrevLF, False), "Date", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
                lvSQLstring &= gf_AppendSQLInsertString(MakeUSDATE(pDateAsOf, False), "Date", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
                lvSQLstring &= gf_AppendSQLInsertString(MakeUSDATE(pDateAsOf, False), "Date", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
                lvSQLstring &= gf_AppendSQLInsertString(MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True), "Date", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        End Select

        ' String values are always quoted with the "JET" style, while GUIDs, numbers and dates use
        ' the session provider.
        lvSQLstring &= gf_AppendSQLInsertString(ProjectID, "String", "JET") & ","
        lvSQLstring &= gf_ConvertNumToUSDecimal(CStr(lvLateFee)) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvProposedNewInvoiceNum, "String", "JET") & ","
        ' The next values are TransactionSendBillFlag "P", TransactionJointInv 0 and
        ' TransactionManInv -1.
        lvSQLstring &= gf_AppendSQLInsertString("P", "String", "JET") & ","
        lvSQLstring &= gf_AppendSQLInsertString("0", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString("-1", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(ClientID, "String", "JET") & ","
        lvSQLstring &= gf_AppendSQLInsertString(CliConID, "String", "JET") & ","
        ' EmployeeID is taken from the logged-in session user.
        lvSQLstring &= gf_AppendSQLInsertString(HttpContext.Current.Session("gs_UserID").ToString, "String", "JET") & ","
        lvSQLstring &= gf_AppendSQLInsertString("0", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvCurrentMultiplier, "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(MultiCurrencyString, "String", "JET") & ","
        ' This -1 IsLateFeeInvoice is what the earlier late-fee check and the Max(InvoiceDate)
        ' lookup match on.
        lvSQLstring &= gf_AppendSQLInsertString("-1", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvClassID, "GUID", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvIncomeAccount, "String", "JET") & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvARAccountID, "String", "JET")
        lvSQLstring &= ");"

        ' A result of "-1" is treated as a failed insert; the detail line is only written after a
        ' header result other than that.
        lvResult = gf_ExecuteQueryScalar(lvSQLstring, HttpContext.Current.Session("cnGlobal"))

        If lvResult = "-1" Then
            Return "Error: Problem creating Late Fee Invoice"
        End If

        ' The line bills one unit at the fee as its rate, so amount, total and units × rate all
        ' equal the fee.
        lvNewManInvDetailID = Guid.NewGuid.ToString()
        lvSQLstring = "INSERT INTO ManInvDetail(ManInvDetailID,TransactionID,ManInvDetailDesc,ManInvDetailAmt,ManInvDetailTot,ExpFlag,LastUpdated,"
        lvSQLstring &= "ManInvLineNum,ManInvItemType,IsVoid,ItemUnits,ItemRate,ClassID,IncomeAccountID "
        lvSQLstring &= ")VALUES("
        lvSQLstring &= gf_AppendSQLInsertString(lvNewManInvDetailID, "GUID", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvNewTransactionID, "GUID", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString("Late Fee for Invoice Number " & lvInvoiceNum, "String", "JET") & ","
        lvSQLstring &= gf_ConvertNumToUSDecimal(CStr(lvLateFee)) & ","
        lvSQLstring &= gf_ConvertNumToUSDecimal(CStr(lvLateFee)) & ","
        lvSQLstring &= gf_AppendSQLInsertString("0", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        Select Case UCase(HttpContext.Current.Session("gs_DataProvider"))
            Case "SQL"
                lvSQLstring &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "',"
            Case Else
                lvSQLstring &= gf_AppendSQLInsertString(MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True), "Date", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        End Select
        ' The values are ManInvLineNum 1, ManInvItemType 1, IsVoid 0 and ItemUnits 1.
        lvSQLstring &= gf_AppendSQLInsertString("1", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString("1", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString("0", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString("1", "Number", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_ConvertNumToUSDecimal(CStr(lvLateFee)) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvClassID, "GUID", UCase(HttpContext.Current.Session("gs_DataProvider"))) & ","
        lvSQLstring &= gf_AppendSQLInsertString(lvIncomeAccount, "String", "JET")
        lvSQLstring &= ");"

        lvResult = gf_ExecuteQueryScalar(lvSQLstring, HttpContext.Current.Session("cnGlobal"))
        ' This runs after both inserts, so the header and its line exist when the new transaction
        ' ID is handed to the AR step.
        Call mdlAP.gp_InsertInvoicesIntoAR(lvNewTransactionID, False, Nothing)

        ' CStr formats the fee with the current culture.
        Return CStr(lvLateFee)
    End Function

End Module
