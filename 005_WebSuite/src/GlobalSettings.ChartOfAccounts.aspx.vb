' Merges one chart-of-accounts ID into another by repointing every account reference it knows
' about across the accounting tables, for the GlobalSettings page. ff_changeCOA first refuses
' account 3900, then checks for AP transactions that already use both accounts on separate detail
' lines; if any exist, it shows a modal alert and stops. Otherwise it runs a fixed sequence of
' UPDATE statements on the session connection held in Session("cnGlobal"). Each statement writes a
' provider-specific LastUpdated literal chosen from Session("gs_DataProvider"). It then clears
' self-parenting accounts, records the ID change in history, and has fs_UpdateQueryTable move
' saved report queries to the new ID.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class GlobalSettings
    Inherits BasePage

#Region "Functions"

    '---------------------------------------------------------------------------------------
    ' Procedure : ff_changeCOA
    ' DateTime  : 1/14/2008 09:29
    ' Purpose   : Used to change COA
    ' Copied from mdlDataGrid.vb to globalsettings and modified to make it work with globalsettings
    '---------------------------------------------------------------------------------------
    Private Function ff_changeCOA(Optional ByVal pNewID As String = "", Optional ByVal pOldID As String = "", Optional ByVal bDonotUpdateAccountList As Boolean = False)
        ' Every query below runs inside this Try, so the function reports any failure as False
        ' instead of throwing. Callers therefore only ever see True when all statements completed,
        ' or False.
        Try
            Dim strSQL As String
            Dim strFormName As String

            ' These text boxes are never added to the page; they only carry the old and new IDs to
            ' the statement builders below, which read them through .Text.Trim.
            Dim txtOldID As New TextBox
            Dim txtNewID As New TextBox

            strSQL = ""

            ' Account 3900 is never merged. The function returns False before any query runs, so
            ' no alert is shown and nothing is written.
            If pOldID = "3900" Or txtOldID.Text = "3900" Then ' Inter Company Transfer
                Return False
            End If

            ' The conflict check and the copying of the IDs into the text boxes happen only when a
            ' new ID is supplied.
            If pNewID <> "" Then
                ' Self-join on APTransactionDetails: it counts transactions where one detail row
                ' is on the old account and a different row of the same transaction is already on
                ' the new account. For example, if transaction 17 has row A on 4000 and row B on
                ' 5000, merging 4000 into 5000 gives a count of 1, and the merge is refused.
                strSQL = "SELECT Count(AD.APTransactionID) FROM APTransactionDetails AD INNER JOIN APTransactionDetails AD1 ON AD.APTransactionID=AD1.APTransactionID "
                strSQL += " WHERE AD1.APTransDetailID<>AD.APTransDetailID AND AD.ThisAccountID='" & mdlGProc.gf_CleanString(pOldID) & "' AND AD1.ThisAccountID='" & mdlGProc.gf_CleanString(pNewID) & "';"
                ' gf_ExecuteQueryScalar takes the SQL first and the connection second, the reverse
                ' of gf_ExecuteQuery used everywhere below. Any nonzero count stops the merge
                ' here, before anything is changed.
                If mdlGDataAccess.gf_ExecuteQueryScalar(strSQL, Session("cnGlobal")) <> 0 Then
                    ' The IDs are placed inside single-quoted JavaScript string literals in the
                    ' alert call, so they are encoded to keep quotes or backslashes in an ID from
                    ' ending the literal early.
                    Dim sOldIDJs As String = HttpUtility.JavaScriptStringEncode(pOldID)
                    Dim sNewIDJs As String = HttpUtility.JavaScriptStringEncode(pNewID)
                    ' The block is keyed by type GlobalSettings and "Alert Message". ASP.NET ignores a
                    ' second block registered with the same type and key on the same request, so
                    ' only one alert is shown per request.
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','You cannot merge account " & sOldIDJs & " into account " & sNewIDJs & ". Please replace account " & sOldIDJs & " manually where ever it is associated with account " & sNewIDJs & " in a transaction.'); </script>")
                    Return False
                End If
                ' From here on, the text boxes hold the IDs that every UPDATE below uses in its
                ' SET and WHERE clauses.
                txtOldID.Text = pOldID
                txtNewID.Text = pNewID
            End If

            ' This label is passed to the change-ID history record at the end of the function.
            strFormName = "Client"
            ' The AccountList row keyed by the old ID is rewritten only on this branch. When a new
            ' ID is supplied, the old account row stays in AccountList, and only the references in
            ' the tables below are moved to the new ID.
            If pNewID = "" Then

                strSQL = "UPDATE AccountList "
                strSQL += "SET AccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "

                ' The provider name is upper-cased before the comparison, so any casing of "Jet"
                ' takes the Jet path. Jet SQL needs date literals wrapped in # signs, while other
                ' providers get a quoted string. The timestamp is the server's current local time
                ' converted to UTC and formatted by MakeUSDATE.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                Else
                    strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                End If

                ' The WHERE clause matches on the trimmed old ID, which has gone through
                ' gf_CleanString like every other value concatenated into these statements.
                strSQL += " WHERE AccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

                ' gf_ExecuteQuery takes the connection first and the SQL second. No transaction is
                ' opened in this function, so each statement takes effect on its own as soon as it
                ' runs.
                mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            End If

            If pNewID <> "" And 0 Then
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then

                    strSQL = "SELECT a.OpenBalance + (SELECT b.OpenBalance FROM AccountList b "
                    strSQL += " WHERE b.AccountID='" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "') AS Bal FROM AccountList a WHERE a.AccountID='" & mdlGProc.gf_CleanString(pNewID) & "';"

                    Dim sOpenBal As String

                    sOpenBal = mdlGDataAccess.gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))

                    strSQL = "UPDATE AccountList SET OpenBalance=" & sOpenBal & ","

                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                    Else
                        strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                    End If
                    strSQL += " WHERE AccountID = '" & mdlGProc.gf_CleanString(pNewID) & "';"
                    mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

                Else

                    strSQL = "UPDATE AccountList "

                    strSQL += " SET OpenBalance = (SELECT a.OpenBalance + (SELECT b.OpenBalance FROM AccountList b "
                    strSQL += " WHERE b.AccountID='" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "') AS Bal FROM AccountList a WHERE a.AccountID='" & mdlGProc.gf_CleanString(pNewID) & "'),"

                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                    Else
                        strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                    End If
                    strSQL += " WHERE AccountID = '" & mdlGProc.gf_CleanString(pNewID) & "';"

                    mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

                End If

            End If

            ' From here on, each block follows the same pattern: it sets one account column from
            ' the old ID to the new ID, stamps LastUpdated, and runs immediately. The WHERE on the
            ' old ID means rows already on other accounts are untouched.
            strSQL = "UPDATE APTransactionTable "
            strSQL += "SET ParentAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ParentAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Debit and credit sides of AP detail rows are repointed in separate statements. Each
            ' statement also sets ThisAccountID to the new ID, but only on rows whose debit or
            ' credit column matched the old ID.
            strSQL = "UPDATE APTransactionDetails "
            strSQL += "SET DebitAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',ThisAccountID='" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE DebitAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Vendor bill detail lines that post to the old account are moved to the new one.
            strSQL = "UPDATE VendorBillDetails "
            strSQL += "SET AccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE AccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' This is the credit-side counterpart of the debit update above. A row whose debit and
            ' credit were both on the old account is caught by the debit statement first; that
            ' statement leaves CreditAccountID unchanged, so this statement then repoints it.
            strSQL = "UPDATE APTransactionDetails "
            strSQL += "SET CreditAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',ThisAccountID='" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE CreditAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' AR detail rows are handled the same way as the AP rows: first the debit side, then
            ' the credit side, with ThisAccountID following each.
            strSQL = "UPDATE ARTransactionDetails "
            strSQL += "SET DebitAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',ThisAccountID='" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE DebitAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE ARTransactionDetails "
            strSQL += "SET CreditAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',ThisAccountID='" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE CreditAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' TransactionTable carries two account references, the AR account and the income
            ' account. Each is repointed by its own statement.
            strSQL = "UPDATE TransactionTable "
            strSQL += "SET ARAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ARAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE TransactionTable "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Deposits are repointed on both ends: the account deposited to, in Deposit, and each
            ' source line's account, in DepositDetails.
            strSQL = "UPDATE Deposit "
            strSQL += "SET DepositToAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE DepositToAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Source accounts on individual deposit lines.
            strSQL = "UPDATE DepositDetails "
            strSQL += "SET DepositFromAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE DepositFromAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Activity rows have separate income and expense account columns, and each gets its
            ' own UPDATE.
            strSQL = "UPDATE Activity "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Activity "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If

            strSQL += " WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Project has four account columns (income, AR, liability and expense), each repointed
            ' by its own statement. There is no space before WHERE in these strings; it relies on
            ' the preceding LastUpdated fragment ending with a space or a quote.
            strSQL = "UPDATE Project "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "

            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If

            strSQL += "WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Project "
            strSQL += "SET ARAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If

            strSQL += "WHERE ARAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Project "
            strSQL += "SET LiabilityAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += "WHERE LiabilityAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Project "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += "WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Project "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += "WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' AP account assigned to employees.
            strSQL = "UPDATE Employee "
            strSQL += "SET APAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += "WHERE APAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Expense, TimeEntry, ExpenseLog and ManInvDetail each carry an income and an expense
            ' account column. Each pair is repointed with two statements, in the same pattern.
            strSQL = "UPDATE Expense "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Expense "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Time entries: income account first, then expense account.
            strSQL = "UPDATE TimeEntry "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE TimeEntry "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"
            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Expense log entries: income account first, then expense account.
            strSQL = "UPDATE ExpenseLog "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE ExpenseLog "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' ManInvDetail lines: income account first, then expense account.
            strSQL = "UPDATE ManInvDetail "
            strSQL += "SET IncomeAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE IncomeAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE ManInvDetail "
            strSQL += "SET ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ExpenseAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)


            ' Child accounts whose parent was the old ID now hang under the new ID. The statement
            ' at the end of the function handles the case where this makes an account its own
            ' parent.
            strSQL = "UPDATE AccountList "
            strSQL += "SET ParentAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE ParentAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)


            ' The Reconciliation updates set only the account column. Unlike the other tables,
            ' they do not stamp LastUpdated. Four columns are covered, in separate statements:
            ' AccountID, FCAccountID, InterestAccountID and ServiceAccountID.
            strSQL = "UPDATE Reconciliation "
            strSQL += "SET AccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "'"
            strSQL += " WHERE AccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Reconciliation "
            strSQL += "SET FCAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "'"
            strSQL += " WHERE FCAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE Reconciliation "
            strSQL += "SET InterestAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "'"
            strSQL += " WHERE InterestAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' AP account on vendor bill headers.
            strSQL = "UPDATE VendorBill "
            strSQL += "SET APAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE APAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Service account column of Reconciliation, handled like the other Reconciliation
            ' columns above.
            strSQL = "UPDATE Reconciliation "
            strSQL += "SET ServiceAccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "'"
            strSQL += " WHERE ServiceAccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE VendorBillDetails "
            strSQL += "SET AccountID = '" & mdlGProc.gf_CleanString(txtNewID.Text.Trim) & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL += " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                strSQL += " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            strSQL += " WHERE AccountID = '" & mdlGProc.gf_CleanString(txtOldID.Text.Trim) & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Clears any account whose parent is itself, across the whole table. For example, if
            ' 5000 was a child of 4000 and 4000 is merged into 5000, the ParentAccountID update
            ' above sets 5000's parent to 5000; this statement then sets it to null. It must run
            ' after the ParentAccountID repointing.
            strSQL = "UPDATE Accountlist SET parentAccountID=null WHERE ParentAccountID=AccountID "

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' The history record receives the raw pOldID and pNewID parameters, not the trimmed
            ' and cleaned text box values, together with the current user from
            ' Session("gs_UserID").
            mdlGProc.gp_ChangeIDHistoryAddRecord(0, strFormName.Trim, pOldID, pNewID, Session("gs_UserID"))

            ' Saved queries are updated last, using the trimmed and cleaned IDs. The field name
            ' "AccountID" tells the shared routine which kind of ID changed.
            fs_UpdateQueryTable("AccountID", mdlGProc.gf_CleanString(Trim(txtOldID.Text)), mdlGProc.gf_CleanString(Trim(txtNewID.Text)))

            ' True is returned only after every statement above ran without throwing.
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The saved report queries follow the account ID change, as the merge accounts page updates them.</summary>
    Private Sub fs_UpdateQueryTable(ByVal pField As String, ByVal pOldID As String, ByVal pNewID As String)
        ' A new MergeAccounts instance is created only to reuse its fs_UpdateQueryTable, which
        ' receives the three arguments unchanged.
        Call New MergeAccounts().fs_UpdateQueryTable(pField, pOldID, pNewID)
    End Sub


#End Region

End Class
