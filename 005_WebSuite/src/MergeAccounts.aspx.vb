' Merges one chart-of-accounts entry into another account of the same type from a pop-up window.
' On the first load, the query string value "ID,TypeID" picks the account to remove. Its ID is
' kept in ViewState, and the drop-down is filled with the other active accounts of that type.
' Clicking OK runs ff_changeCOA, which refuses the merge when an AP transaction already uses both
' accounts. Otherwise it repoints the listed account columns from the old ID to the new one,
' records the ID change and rewrites saved report queries through fs_UpdateQueryTable. Only after
' a True result is the old AccountList row deleted and the opener reloaded; every statement runs
' one by one on the session connection in Session("cnGlobal"), with no enclosing transaction.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class MergeAccounts
    Inherits BasePage
    ''' <summary>
    ''' Only the first request reads the query string. On postbacks the drop-down keeps its items
    ''' through view state, and the account being merged stays in ViewState("AccountID"). Without
    ''' the parameter the list stays empty and the OK handler does nothing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack AndAlso Not Request.QueryString("ls_accountdetals") Is Nothing Then
            ' The value is expected as "ID,TypeID", for example "1200,3"; Trim removes outer
            ' spaces only, not spaces around the comma.
            fp_FillMergeAccountID(Request.QueryString("ls_accountdetals").ToString().Trim())
        End If
    End Sub
    ''' <summary>
    ''' Reads the source account from the "ID,TypeID" text, remembers it for the OK postback and
    ''' binds the drop-down to every other active account of the same type.
    ''' </summary>
    Private Sub fp_FillMergeAccountID(ByVal fs_accountDetail As String)
        Dim ls_AccountID As String
        Dim li_AccountTypeID As Integer
        Dim ls_SQLstring As String

        Try
            ' For "1200,3", element 0 is "1200" and element 1 is "3". A value without a comma has
            ' no element 1, so the next Split throws, and the empty Catch below leaves the list
            ' unbound while ViewState already holds the ID.
            ls_AccountID = fs_accountDetail.Split(","c)(0)
            ' Stored before the query runs so lnkOK_Click can read it on the postback; this is the
            ' account that will be merged away and then deleted.
            ViewState("AccountID") = ls_AccountID
            ' Integer.Parse throws on a non-numeric type part such as "1200,x"; the Catch below
            ' swallows it and the list stays empty.
            li_AccountTypeID = Integer.Parse(fs_accountDetail.Split(","c)(1))

            ' The display column joins ID, name and type name, e.g. "1300 . Rent | Expense", while
            ' AccountID is the value posted back.
            ls_SQLstring = "SELECT AccountName,AccountID,AccountID + ' . ' + AccountName + ' | '+ AccountTypeName As Account "
            ls_SQLstring = ls_SQLstring & "FROM AccountList "
            ls_SQLstring = ls_SQLstring & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            ' Only active accounts are offered, and the two conditions that follow restrict the
            ' list to the source account's type and exclude the source itself, so an account can't
            ' be merged into itself or into another type from this page.
            ls_SQLstring = ls_SQLstring & " WHERE IsInActive=0 "
            ' The type ID is an Integer, so it is appended bare. The account ID has its single
            ' quotes doubled, so an ID such as A'1 still forms a well-formed literal.
            ls_SQLstring = ls_SQLstring & " AND AccountTypeList.AccountTypeID=" & li_AccountTypeID & " AND AccountID<>'" & Replace(ls_AccountID, "'", "''") & "';"

            cmbMergeAccountID.DataSource = Nothing
            cmbMergeAccountID.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLstring, True)


            ' DataBind has to come after both field names are set, since it reads them to build
            ' each list item's value and text.
            cmbMergeAccountID.DataValueField = "AccountID"
            cmbMergeAccountID.DataTextField = "Account"
            cmbMergeAccountID.DataBind()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves every reference to pOldID onto pNewID across the listed tables. It returns True when
    ''' all statements finish, or False when the merge is refused or a statement throws. With no As
    ''' clause the result is an Object holding a Boolean, which lnkOK_Click's If converts. The old
    ''' AccountList row itself is not removed here; the caller deletes it after True.
    ''' </summary>
    Private Function ff_changeCOA(Optional ByVal pNewID As String = "", Optional ByVal pOldID As String = "", Optional ByVal bDonotUpdateAccountList As Boolean = False)
        Try

            Dim ID_Infixed As String
            Dim cs As ClientScriptManager
            Dim oCB As Type
            Dim w_sSQL As String
            ' These TextBoxes are local objects, never added to the page. They only carry the old
            ' and new IDs as Text for the statement builders below, and they stay empty unless the
            ' pNewID branch fills them.
            Dim txtNewID As New TextBox
            Dim lbOldText As New TextBox

            w_sSQL = ""
            ' An old ID of "3900" is refused before any query runs, so that account can't be
            ' merged away from this page.
            If pOldID = "3900" OrElse lbOldText.Text = "3900" Then
                Return False
            End If

            '----Get old & new Account ID to merge if executes from BQAdmin -----
            If pNewID <> "" Then
                ' Self-join of AP detail lines: counts pairs of different lines in the same
                ' transaction where one line is on the old account and another is on the new one.
                ' E.g. if transaction 77 has lines on 1200 and 1300, merging 1200 into 1300 counts
                ' 1, and the merge is refused.
                w_sSQL = "SELECT Count(AD.APTransactionID) FROM APTransactionDetails AD"
                w_sSQL = w_sSQL & " INNER JOIN APTransactionDetails AD1" & " ON AD.APTransactionID=AD1.APTransactionID "
                w_sSQL = w_sSQL & " WHERE AD1.APTransDetailID<>AD.APTransDetailID AND AD.ThisAccountID='" & Replace(pOldID, "'", "''") & "' AND AD1.ThisAccountID='" & Replace(pNewID, "'", "''") & "';"
                ' Any non-zero count stops the merge before anything is written, because the
                ' detail updates below would otherwise leave that transaction with two lines whose
                ' ThisAccountID is the same new account.
                If gf_ExecuteQueryScalar(w_sSQL, CType(Session("cnGlobal"), OleDbConnection)) <> 0 Then
                    cs = Page.ClientScript
                    oCB = GetType(MergeAccounts)
                    ' The alert names both accounts, and its button handler closes the pop-up, so
                    ' the user must change the clashing transactions elsewhere before trying
                    ' again.
                    cs.RegisterClientScriptBlock(oCB, "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','You cannot merge account " & pOldID & " into account " & pNewID & ". Please replace account " & pOldID & " manually where ever it is associated with account " & pNewID & " in a transaction.');$('#alertModelBoxButton').click(function(){ window.close();}); </script>")
                    Return False
                Else

                    ' Only on this path are the carrier TextBoxes filled. Every statement below
                    ' that names an account reads the IDs from them, trimmed, rather than from the
                    ' parameters.
                    lbOldText.Text = pOldID
                    txtNewID.Text = pNewID
                End If

            End If

            ' This label is only passed, trimmed, to the ID-change history call after all updates.
            ID_Infixed = "Client"


            '----change account IDs in transaction and activity tables
            If pNewID = "" Then
                ' Runs only when pNewID is empty, renaming the AccountList row itself. lnkOK_Click
                ' always passes a non-empty selected value, so from that handler this branch is
                ' skipped and the old row is deleted there instead.
                w_sSQL = "UPDATE AccountList "
                w_sSQL = w_sSQL & "SET AccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' JET takes date literals inside # signs, while other providers get a quoted
                    ' string; the same switch repeats in each statement below. The time is the
                    ' server's local Now converted to UTC, and UCase makes the provider-name check
                    ' case-insensitive.
                    w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                Else
                    w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                End If
                ' Throughout, the old ID in WHERE clauses goes through gf_CleanString, while the
                ' new ID in SET clauses has its single quotes doubled by Replace; both are trimmed
                ' first.
                w_sSQL = w_sSQL & " WHERE AccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"

                gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)
            End If

            'TransactionTable ------------------------------------
            w_sSQL = "UPDATE APTransactionTable "
            ' From here on each statement runs whatever pNewID was. Each one repoints a single
            ' column from the old ID to the new one and stamps LastUpdated; a statement that
            ' matches no rows leaves its table as it was.
            w_sSQL = w_sSQL & "SET ParentAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ParentAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Transaction - Debit ---------------------------------
            w_sSQL = "UPDATE APTransactionDetails "
            ' Rows whose debit side was the old account get both DebitAccountID and ThisAccountID
            ' set to the new ID. This is the case the duplicate check above guards against.
            w_sSQL = w_sSQL & "SET DebitAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',ThisAccountID='" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE DebitAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)


            w_sSQL = "UPDATE VendorBillDetails "
            w_sSQL = w_sSQL & "SET AccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE AccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)




            'Transaction - Credit ---------------------------------
            w_sSQL = "UPDATE APTransactionDetails "
            ' Credit sides are moved by a second statement. A line naming the old account on both
            ' sides is matched by both statements and ends with debit, credit and ThisAccountID
            ' all on the new ID.
            w_sSQL = w_sSQL & "SET CreditAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',ThisAccountID='" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE CreditAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'ARTransactionDetails - Debit ---------------------------------
            w_sSQL = "UPDATE ARTransactionDetails "
            ' AR detail lines follow the same debit-then-credit pattern as the AP lines, with
            ' ThisAccountID following whichever side matched.
            w_sSQL = w_sSQL & "SET DebitAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',ThisAccountID='" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE DebitAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'ARTransactionDetails - Credit ---------------------------------
            w_sSQL = "UPDATE ARTransactionDetails "
            w_sSQL = w_sSQL & "SET CreditAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',ThisAccountID='" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE CreditAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'TransActionTable AR Transaction
            w_sSQL = "UPDATE TransactionTable "
            ' ARAccountID and IncomeAccountID are moved by separate statements, so a row holding
            ' the old ID in both columns is corrected by both.
            w_sSQL = w_sSQL & "SET ARAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ARAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)


            w_sSQL = "UPDATE TransactionTable "
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Deposit ---------------------------------
            w_sSQL = "UPDATE Deposit "
            ' Deposits are repointed on both ends: the account deposited to here, and each detail
            ' line's source account in the statement that follows.
            w_sSQL = w_sSQL & "SET DepositToAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE DepositToAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'DepositDetails ---------------------------------
            w_sSQL = "UPDATE DepositDetails "
            w_sSQL = w_sSQL & "SET DepositFromAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE DepositFromAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Activity
            w_sSQL = "UPDATE Activity "
            ' Activity carries separate income and expense accounts, each moved by its own
            ' statement.
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Activity "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Project
            w_sSQL = "UPDATE Project "
            ' Project holds four distinct account columns (income, AR, liability and expense),
            ' each moved by its own statement.
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & "WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Project "
            w_sSQL = w_sSQL & "SET ARAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & "WHERE ARAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Project "
            w_sSQL = w_sSQL & "SET LiabilityAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & "WHERE LiabilityAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Project "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & "WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Project "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & "WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Employee
            w_sSQL = "UPDATE Employee "
            ' Employees whose AP account was the old one are moved to the new account.
            w_sSQL = w_sSQL & "SET APAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & "WHERE APAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Expense
            w_sSQL = "UPDATE Expense "
            ' Expense, TimeEntry, ExpenseLog and ManInvDetail each carry an income and an expense
            ' account, moved in two statements per table.
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Expense "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'TimeEntry
            w_sSQL = "UPDATE TimeEntry "
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE TimeEntry "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'ExpenseLog
            w_sSQL = "UPDATE ExpenseLog "
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE ExpenseLog "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            ' ManInvDetail
            w_sSQL = "UPDATE ManInvDetail "
            w_sSQL = w_sSQL & "SET IncomeAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE IncomeAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), w_sSQL)

            w_sSQL = "UPDATE ManInvDetail "
            w_sSQL = w_sSQL & "SET ExpenseAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ExpenseAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Account list-------------------------------------------------------------------------------------------
            w_sSQL = "UPDATE AccountList "
            ' Children of the old account are moved under the new one. E.g. account 1210 with
            ' parent 1200 gets parent 1300 when 1200 is merged into 1300.
            w_sSQL = w_sSQL & "SET ParentAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "',"
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE ParentAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            ' Banking
            w_sSQL = "UPDATE Reconciliation "
            ' Reconciliation statements set only the ID column, with no LastUpdated stamp, and
            ' cover the account, FC, interest and service account columns.
            w_sSQL = w_sSQL & "SET AccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "'"
            w_sSQL = w_sSQL & " WHERE AccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Reconciliation "
            w_sSQL = w_sSQL & "SET FCAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "'"
            w_sSQL = w_sSQL & " WHERE FCAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            w_sSQL = "UPDATE Reconciliation "
            w_sSQL = w_sSQL & "SET InterestAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "'"
            w_sSQL = w_sSQL & " WHERE InterestAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'accounts payable
            w_sSQL = "UPDATE VendorBill "
            ' Vendor bills whose AP account was the old one are moved to the new account.
            w_sSQL = w_sSQL & "SET APAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE APAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Services
            w_sSQL = "UPDATE Reconciliation "
            w_sSQL = w_sSQL & "SET ServiceAccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "'"
            w_sSQL = w_sSQL & " WHERE ServiceAccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'VendorBill Details - AccountID
            w_sSQL = "UPDATE VendorBillDetails "
            w_sSQL = w_sSQL & "SET AccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "', "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                w_sSQL = w_sSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
            Else
                w_sSQL = w_sSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            w_sSQL = w_sSQL & " WHERE AccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'BudgetAccountDetail
            w_sSQL = "UPDATE BudgetAccountDetail "
            ' Budget rows are moved without a LastUpdated stamp.
            w_sSQL = w_sSQL & "SET AccountID = '" & Replace(txtNewID.Text.Trim, "'", "''") & "' "
            w_sSQL = w_sSQL & "WHERE AccountID = '" & gf_CleanString(lbOldText.Text.Trim) & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            'Update BudgetAccountDetail with Amount is Null; Added if already exists 123 -> 456 amount is null > delete extra 
            w_sSQL = "DELETE FROM BudgetAccountDetail "
            ' The delete is keyed on the new ID alone, so it removes every null-amount budget row
            ' on the new account, including ones that were there before the merge.
            w_sSQL = w_sSQL & "WHERE AccountID = '" & gf_CleanString(txtNewID.Text.Trim) & "' AND Amount IS NULL ;"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            ' Runs across the whole table and clears any self-parent. E.g. if 1300's parent was
            ' 1200, the parent update above made 1300 its own parent when 1200 was merged into
            ' 1300, and this resets it to null.
            w_sSQL = "UPDATE Accountlist SET parentAccountID=null WHERE ParentAccountID=AccountID "
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), w_sSQL)

            ' The history record gets the raw pOldID and pNewID parameters, not the trimmed
            ' TextBox values, together with 0, the label set above and the session user ID.
            gp_ChangeIDHistoryAddRecord(0, ID_Infixed.Trim, pOldID, pNewID, Session("gs_UserID"))
            ' Saved report queries are rewritten last, after all table updates. This call logs
            ' its own errors, so a failure inside it still lets this function return True.
            fs_UpdateQueryTable("AccountID", gf_CleanString(Trim(lbOldText.Text)), gf_CleanString(Trim(txtNewID.Text)))

            ' Reaching this line means every statement completed; lnkOK_Click then deletes the old
            ' AccountList row.
            Return True


        Catch ex As Exception
            ' Returning False makes lnkOK_Click keep the old account, even if some updates above
            ' have already run; the error is logged and the user told.
            gp_LogExceptionHandler(ex, False)
            Page.ClientScript.RegisterClientScriptBlock(GetType(MergeAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','The accounts could not be merged: an error stopped the merge. Any entries it had already moved stay on the new account, and the old account is kept.'); </script>")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites saved report queries whose Q3 to Q6 field matches ls_Filed. It replaces ls_OldID
    ''' with ls_NewID in the From list and the To value. Each slot is loaded, edited and written
    ''' back on its own. Any error ends the method and is logged, and the slots already saved stay
    ''' saved.
    ''' </summary>
    Public Sub fs_UpdateQueryTable(ByVal ls_Filed As String, ByVal ls_OldID As String, ByVal ls_NewID As String)

        Dim lo_DataAdapter As OleDbDataAdapter
        Dim lo_DataSet As DataSet
        Dim lo_Row As DataRow
        Dim lo_Cmb As OleDbCommandBuilder
        Dim ls_SQLstring As String
        Dim ls_LCondition As String

        Try
            ls_SQLstring = ""


            ' The WHERE 1=2 select is never filled. It only creates an adapter bound to the
            ' session connection, and its text is replaced before the first Fill.
            ls_SQLstring = "SELECT QueryID, Q3Field as qField, Q3From as qFrom, Q3To as qTo FROM Query WHERE 1=2"
            lo_DataAdapter = New OleDbDataAdapter(ls_SQLstring, CType(Session("cnGlobal"), OleDbConnection))
            lo_DataSet = New DataSet()

            ' Starting value only; each row below resets the separator from its IsLegacy flag.
            ls_LCondition = Chr(254)
            ls_SQLstring = "SELECT QueryID, Q3Field as qField, Q3From as qFrom, Q3To as qTo, IsLegacy,EmployeeID FROM Query"
            ' Selects queries whose Q3 field text ends with the ".Field}" form or with
            ' ff_ReturnID's alternative. IsLegacy is selected so each row's separator can be
            ' chosen.
            ls_SQLstring = ls_SQLstring & " WHERE Q3Field Like '%." & ls_Filed & "}' OR Q3Field Like '%" & ff_ReturnID(ls_Filed) & "'"
            lo_DataAdapter.SelectCommand.CommandText = ls_SQLstring
            lo_DataAdapter.Fill(lo_DataSet, "Query")
            ' The builder supplies the UPDATE commands that the adapter's Update uses for edited
            ' rows. Generated updates need a key column in the select, and QueryID is the
            ' identifying column selected.
            lo_Cmb = New OleDbCommandBuilder(lo_DataAdapter)

            For Each lo_Row In lo_DataSet.Tables("Query").Rows
                ' An IsLegacy of 0 means the From list is split by Chr(254); any other value means
                ' commas.
                If lo_Row("IsLegacy") = "0" Then
                    ls_LCondition = Chr(254)
                Else
                    ls_LCondition = ","
                End If

                ' A separator is appended so the last entry can match the bounded pattern too.
                ' Example with commas, old 1200 and new 1300: "^1200,1250,1200" becomes
                ' "^1200,1250,1200,". The caret replace gives "^1300,1250,1200,", the bounded
                ' replace gives "^1300,1250,1300,", and the trim below yields "^1300,1250,1300".
                lo_Row("qFrom") = lo_Row("qFrom") & ls_LCondition
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace("^" & ls_OldID & ls_LCondition, "^" & ls_NewID & ls_LCondition)
                ' Requiring a separator on both sides keeps similar IDs intact: ",12001," doesn't
                ' contain ",1200,", so 12001 is left alone.
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace(ls_LCondition & ls_OldID & ls_LCondition, ls_LCondition & ls_NewID & ls_LCondition)
                ' LSet to one character less than the current length removes the separator
                ' appended above, giving back the list's own end.
                lo_Row("qFrom") = LSet(lo_Row("qFrom").ToString(), Len(lo_Row("qFrom").ToString()) - 1)
                ' The To value is replaced only when it is exactly the old ID or the old ID behind
                ' a caret: "^1200" becomes "^1300", while "12001" is left as it is.
                If lo_Row("qTo").ToString() = ls_OldID OrElse lo_Row("qTo").ToString() = "^" & ls_OldID Then lo_Row("qTo") = lo_Row("qTo").ToString().Replace(ls_OldID, ls_NewID)

            Next
            ' Sends the edited Q3 rows back through the builder's generated commands before the
            ' next slot is read.
            lo_DataAdapter.Update(lo_DataSet.Tables("Query"))

            ' The next slot fills this same DataTable. Without clearing, the next loop would also
            ' edit and resend this slot's leftover rows alongside the new ones.
            lo_DataSet.Tables("Query").Clear()

            ' Q4 pass: the same selection and edits as Q3, with the Q4 columns aliased to the same
            ' qField, qFrom and qTo names so the loop body is unchanged.
            ls_SQLstring = "SELECT QueryID, Q4Field as qField, Q4From as qFrom, Q4To as qTo, IsLegacy,EmployeeID FROM Query "
            ls_SQLstring = ls_SQLstring & " WHERE Q4Field Like '%." & ls_Filed & "}' OR Q4Field Like '%" & ff_ReturnID(ls_Filed) & "'"
            lo_DataAdapter.SelectCommand.CommandText = ls_SQLstring
            lo_DataAdapter.Fill(lo_DataSet, "Query")
            ' A fresh builder is attached after the select text has changed to the Q4 columns.
            lo_Cmb = New OleDbCommandBuilder(lo_DataAdapter)


            For Each lo_Row In lo_DataSet.Tables("Query").Rows
                If lo_Row("IsLegacy") = "0" Then
                    ls_LCondition = Chr(254)
                Else
                    ls_LCondition = ","
                End If

                lo_Row("qFrom") = lo_Row("qFrom") & ls_LCondition
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace("^" & ls_OldID & ls_LCondition, "^" & ls_NewID & ls_LCondition)
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace(ls_LCondition & ls_OldID & ls_LCondition, ls_LCondition & ls_NewID & ls_LCondition)
                lo_Row("qFrom") = LSet(lo_Row("qFrom").ToString(), Len(lo_Row("qFrom").ToString()) - 1)
                If lo_Row("qTo").ToString() = ls_OldID OrElse lo_Row("qTo").ToString() = "^" & ls_OldID Then lo_Row("qTo") = lo_Row("qTo").ToString().Replace(ls_OldID, ls_NewID)
            Next
            lo_DataAdapter.Update(lo_DataSet.Tables("Query"))

            lo_DataSet.Tables("Query").Clear()

            ' Q5 pass, identical to the Q4 pass apart from the column prefix.
            ls_SQLstring = "SELECT QueryID, Q5Field as qField, Q5From as qFrom, Q5To as qTo, IsLegacy,EmployeeID FROM Query "
            ls_SQLstring = ls_SQLstring & " WHERE Q5Field Like '%." & ls_Filed & "}' OR Q5Field Like '%" & ff_ReturnID(ls_Filed) & "'"
            lo_DataAdapter.SelectCommand.CommandText = ls_SQLstring
            lo_DataAdapter.Fill(lo_DataSet, "Query")
            lo_Cmb = New OleDbCommandBuilder(lo_DataAdapter)

            For Each lo_Row In lo_DataSet.Tables("Query").Rows
                If lo_Row("IsLegacy") = "0" Then
                    ls_LCondition = Chr(254)
                Else
                    ls_LCondition = ","
                End If

                lo_Row("qFrom") = lo_Row("qFrom") & ls_LCondition
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace("^" & ls_OldID & ls_LCondition, "^" & ls_NewID & ls_LCondition)
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace(ls_LCondition & ls_OldID & ls_LCondition, ls_LCondition & ls_NewID & ls_LCondition)
                lo_Row("qFrom") = LSet(lo_Row("qFrom").ToString(), Len(lo_Row("qFrom").ToString()) - 1)
                If lo_Row("qTo").ToString() = ls_OldID OrElse lo_Row("qTo").ToString() = "^" & ls_OldID Then lo_Row("qTo") = lo_Row("qTo").ToString().Replace(ls_OldID, ls_NewID)
            Next
            lo_DataAdapter.Update(lo_DataSet.Tables("Query"))

            lo_DataSet.Tables("Query").Clear()

            ' Q6 pass, the last slot; its table is not cleared afterwards, since the DataSet is
            ' dropped when the method ends.
            ls_SQLstring = "SELECT QueryID, Q6Field as qField, Q6From as qFrom, Q6To as qTo, IsLegacy,EmployeeID FROM Query"
            ls_SQLstring = ls_SQLstring & " WHERE Q6Field Like '%." & ls_Filed & "}' OR Q6Field Like '%" & ff_ReturnID(ls_Filed) & "'"
            lo_DataAdapter.SelectCommand.CommandText = ls_SQLstring
            lo_DataAdapter.Fill(lo_DataSet, "Query")
            lo_Cmb = New OleDbCommandBuilder(lo_DataAdapter)

            For Each lo_Row In lo_DataSet.Tables("Query").Rows
                If lo_Row("IsLegacy") = "0" Then
                    ls_LCondition = Chr(254)
                Else
                    ls_LCondition = ","
                End If

                lo_Row("qFrom") = lo_Row("qFrom") & ls_LCondition
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace("^" & ls_OldID & ls_LCondition, "^" & ls_NewID & ls_LCondition)
                lo_Row("qFrom") = lo_Row("qFrom").ToString().Replace(ls_LCondition & ls_OldID & ls_LCondition, ls_LCondition & ls_NewID & ls_LCondition)
                lo_Row("qFrom") = LSet(lo_Row("qFrom").ToString(), Len(lo_Row("qFrom").ToString()) - 1)
                If lo_Row("qTo").ToString() = ls_OldID OrElse lo_Row("qTo").ToString() = "^" & ls_OldID Then lo_Row("qTo") = lo_Row("qTo").ToString().Replace(ls_OldID, ls_NewID)
            Next
            lo_DataAdapter.Update(lo_DataSet.Tables("Query"))

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try


    End Sub
    ''' <summary>
    ''' Maps a field name to the alternative text matched by the second LIKE pattern in
    ''' fs_UpdateQueryTable. For any name not listed, including "AccountID", it returns the same
    ''' text as the first pattern, so the second pattern matches nothing more.
    ''' </summary>
    Private Function ff_ReturnID(ByVal ls_Filed As String) As String

        If ls_Filed = "ClientID" Then
            Return "Clinet ID"
        ElseIf ls_Filed = "FSID" Then
            Return "Fee Schedule ID"
        ElseIf ls_Filed = "FSExpID" Then
            Return "FSExpID"
        ElseIf ls_Filed = "BudgetID" Then
            Return "Budget ID"
        ElseIf ls_Filed = "EmployeeID" Then
            Return "Employee ID"
        ElseIf ls_Filed = "ProjectID" Then
            ' E.g. "ProjectID" gives the patterns '%.ProjectID}' and '%Project ID', so a field
            ' stored in either form is found.
            Return "Project ID"
        ElseIf ls_Filed = "ActivityID" Then
            Return "Activity ID"
        ElseIf ls_Filed = "ExpID" Then
            Return "Expense ID"
        Else
            Return "." & ls_Filed & "}"
        End If

    End Function
    ''' <summary>
    ''' Runs the merge into the selected account and, only when it returns True, deletes the old
    ''' account row and closes the pop-up.
    ''' </summary>
    Private Sub lnkOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkOK.Click

        Dim Sopertor As String
        ' ViewState("AccountID") is set only by the first load with a query string, and an empty
        ' selection, as when the list has no items, also skips everything.
        If Not (ViewState("AccountID")) Is Nothing AndAlso cmbMergeAccountID.SelectedValue <> "" Then
            ' The selected account is the new ID and the stored one is the old ID, so the account
            ' the page was opened for is the one that disappears. E.g. opened with "1200,3" and
            ' 1300 picked, references to 1200 move to 1300.
            If ff_changeCOA(cmbMergeAccountID.SelectedValue, ViewState("AccountID")) Then
                ' The delete comes only after the references were moved, so a refused or failed
                ' merge leaves the old account in place.
                Sopertor = "DELETE FROM AccountList WHERE AccountID='" & Replace(CStr(ViewState("AccountID")), "'", "''") & "'"
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), Sopertor)
                ' On unload the opener reloads its own URL so its account list reflects the merge,
                ' and then the pop-up closes itself.
                Page.RegisterStartupScript("Script", "<script language=Javascript>window.onunload = refreshParent;function refreshParent() {window.opener.location.href=window.opener.location.href} javascript:window.close() </script>")
            End If
        End If
    End Sub
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The click calls DisplayHelp with the help page path and returns false, so the link
        ' neither navigates nor posts back.
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Merge_Account.htm','false');return false;")
    End Sub
End Class
