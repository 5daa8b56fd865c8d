' Lets a user enter, edit, clone, reverse, print and delete general journal entries, each saved as
' one header row in APTransactionTable and its lines in APTransactionDetails. Page_Load checks the
' session and permission, loads lookup lists into Session, and on the first request starts a blank
' new entry and fills the list of earlier entries; on postbacks it restores the adapters and the
' DataSet from Session and the add-mode flag and transaction ID from ViewState. Grid edits reach
' the DataSet through fp_FillGridFields, then fp_AcceptGridData, and fp_Save writes them with the
' adapters that fp_FillDataSet configured. Confirm dialogs for reconciliation and duplicate entry
' numbers return through hidden form fields that Page_Load reads on the next postback.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports WebSuite.BQENUMS
Imports WebSuite.AJAXEngine

Public Class GeneralJournal
    Inherits BasePage

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClone As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReverse As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteLine As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDeleteTransaction As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlGeneralJournal As System.Web.UI.WebControls.Panel
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label
    Protected WithEvents txtDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEntryNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtEntryNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEntrytype As System.Web.UI.WebControls.Label
    Protected WithEvents ddEntryType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lbRemainingDisplay As System.Web.UI.WebControls.Label
    Protected WithEvents lbRemainingValue As System.Web.UI.WebControls.Label
    Protected WithEvents gridJournalEntry As System.Web.UI.WebControls.GridView
    Protected WithEvents pnlDateFilters As System.Web.UI.WebControls.Panel
    Protected WithEvents lblDatePeriod As System.Web.UI.WebControls.Label
    Protected WithEvents ddPeriod As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblFrom As System.Web.UI.WebControls.Label
    Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblTo As System.Web.UI.WebControls.Label
    Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents gridPreviousEntry As System.Web.UI.WebControls.GridView
    Protected WithEvents hdnTotalDebitAmount As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnTotalCreditAmount As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentDateString As System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Holds the tables APTransactionTable, APTransactionDetails and dtPreviousEntries. It is
    ''' stored in Session after changes and read back on every postback, so clearing or replacing it
    ''' here also affects later requests.
    ''' </summary>
    Dim dsGenJournal As New DataSet
    ''' <summary>
    ''' Built by fp_FillDataSet with command-builder insert, update and delete commands, then kept
    ''' in Session so that postbacks can call Update without rebuilding it.
    ''' </summary>
    Dim fda_APTransactionTable As OleDbDataAdapter
    ''' <summary>
    ''' Detail-line adapter, kept in Session like the header adapter. fp_FillDataSet reuses it when
    ''' a custom select text is passed, so it must already exist at that point.
    ''' </summary>
    Dim fda_APTransactionDetail As OleDbDataAdapter
    ''' <summary>
    ''' GUID string of the entry being edited or added. Header and line rows are stamped with it at
    ''' save, and it is mirrored in ViewState so that it survives postbacks.
    ''' </summary>
    Dim fs_APTransactionID As String
    ''' <summary>
    ''' True while the grid holds an unsaved entry, which includes clones and reversals. fp_Save
    ''' uses it to choose between the insert path and the update path.
    ''' </summary>
    Dim fb_Addnew As Boolean = False
    Dim fb_SkipDDChange As Boolean
    Dim fb_autofill As Boolean = True
    Dim fb_incompleteEntry As Boolean = False
    ''' <summary>
    ''' When False, fp_Save skips the gp_GetSaveEntryNumber call once after an insert and sets the
    ''' flag back to True.
    ''' </summary>
    Dim fb_changeEntryNo As Boolean = True
    Dim fbSelectByAccountName As Boolean
    ''' <summary>
    ''' Holds the posted answer to the reconciliation confirm: False when it was accepted, True when
    ''' it was declined, and UseDefault when no answer was posted in this request.
    ''' </summary>
    Dim bCancel As TriState = TriState.UseDefault

    ''' <summary>
    ''' Created again on every request in Page_Load for the current data provider, so its settings
    ''' such as MaximumRecords do not carry over between requests.
    ''' </summary>
    Dim obj_GetDataTable As GetDataTables
    ''' <summary>
    ''' Runs before any control event handler, so the state restored in the postback branch is ready
    ''' when Save, Delete and the grid events run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Check for Session Time Out
        If Session("ID") <> Session.SessionID Then

            ' A Session ID that does not match the current SessionID counts as an expired session;
            ' Response.End stops the request, so nothing below runs.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()

        End If

        ' Without the General Journal permission the page writes only the message and ends the
        ' request.
        If (Session("MainSecurity_GeneralJournal") = False) Then

            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()

        End If
        gp_AddGlobalClientVar(Page)
        ' A provider of "JET" selects the Access dialect for the lookup helper; any other value is
        ' treated as SQL.
        If Context.Session("gs_DataProvider").ToString.ToUpper() = "JET" Then
            obj_GetDataTable = New GetDataTables(Context.Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            obj_GetDataTable = New GetDataTables(Context.Session("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
        End If


        'Lock screen when button is clicked and a postback is happening
        LockScreenAfterClick(lnkRefresh, "Processing refresh request ...", False)
        LockScreenAfterClick(ddPeriod, "Loading records ...", True)

        If Not Me.Page.IsPostBack Then
            ' Lower-cases the culture's short date pattern and shortens a four-digit year, e.g.
            ' "M/d/yyyy" becomes "m/d/yy". The hidden field carries the result to the page.
            currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

            ' The stored value is kept in Session as well. Later, "-1" makes the Account column of
            ' the previous-entries list show only the account text, and any other value puts the
            ' account ID and " . " in front of it.
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME" _
                                     , "-1", True, CStr(Context.Session("gs_UserID").ToUpper()), False) '  -1 by default account display will be by account name.
            Session("AcctDisplayType") = hdnAcctDisplayType.Value
            ' Caps the lookup rows at the session's MaximumRecords when one is set, and at 10000
            ' otherwise.
            If Context.Session("MaximumRecords") IsNot Nothing Then

                obj_GetDataTable.MaximumRecords = CInt(Context.Session("MaximumRecords"))
            Else
                obj_GetDataTable.MaximumRecords = 10000
            End If

            ' Must run before the new entry is set up, because fp_NewGenralJournalEntry enables
            ' Save and the grid from the AllowAddNew_GJ flag that this call writes.
            fp_GetSecurity()

            obj_GetDataTable.ExcludeZeroAccountType = False
            obj_GetDataTable.ExcludeUndepositedFundAccount = False
            obj_GetDataTable.ShowActiveAccounts = True
            ' The Session keys BankAccountsAP and Name match the list names that the client-side
            ' lookups in gridJournalEntry_RowDataBound request, so the account and name
            ' autocompletes read these tables.
            Context.Session("BankAccountsAP") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Accounts, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)

            Context.Session("Name") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.EmpVenClient, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)

            ' The entry-type combo must be filled before a new line is added, because
            ' fp_AddNewJounalEntryRow reads ddEntryType.SelectedItem.
            Call fp_FillEntryTypeCombo()
            gp_FillDateRangeOptions(ddPeriod)
            ' Sets the From/To boxes for the default period and loads the filtered list; the
            ' unfiltered fp_FillPreviousGrid call below then refills the same grid.
            ddPeriod_SelectedIndexChanged(Nothing, Nothing)

            ' Creates both adapters with empty result sets, which fp_BindJournalEntryGrid needs
            ' for FillSchema when the blank entry is built.
            Call fp_FillDataSet()
            Call fp_NewGenralJournalEntry()

            ' Called without the date filter, so after the first load the list holds every journal
            ' entry while the From/To boxes still show the period.
            Call fp_FillPreviousGrid()
            ' When the page is opened with pRegister=true and an apTransID, the matching entry is
            ' selected in the list and loaded for editing.
            If Request.QueryString("pRegister") IsNot Nothing Then
                If Request.QueryString("pRegister") = "true" Then
                    Dim dRow As Object
                    If Request.QueryString("apTransID") IsNot Nothing Then
                        If Request.QueryString("apTransID") <> "" Then

                            ' Only the rows on the list's current page are searched, since
                            ' GridView.Rows holds one page; the first match is loaded and the
                            ' handler stops.
                            For Each dRow In gridPreviousEntry.Rows
                                If dRow.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text.Trim = Request.QueryString("apTransID") Then
                                    gridPreviousEntry.SelectedIndex = dRow.RowIndex
                                    fp_EditGJEntry(dRow)
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Else
            ' Restores the per-request fields from ViewState and Session; every save, delete and
            ' grid handler uses these objects rather than reloading them.
            fb_Addnew = ViewState("fb_Addnew")
            fs_APTransactionID = ViewState("fs_APTransactionID")
            fda_APTransactionTable = Session("fda_APTransactionTable")
            fda_APTransactionDetail = Session("fda_APTransactionDetails")
            dsGenJournal = Session("dsGenJournal")

            ' hdnReconciledEntry carries the answer to the reconciliation confirm raised during an
            ' earlier save or delete; "1" means confirmed.
            If Request("hdnReconciledEntry") IsNot Nothing AndAlso Request("hdnReconciledEntry") <> "" Then
                If Request("hdnReconciledEntry") = "1" Then
                        ' The confirmed operation is run again here, and
                        ' SplitEntryReconciliation-Source tells which one: "SAVE" reruns fp_Save,
                        ' and "DELETE" reruns fp_DeleteGJEntry with the GridViewRow stored in
                        ' Session by the first attempt.
                        bCancel = TriState.False

                        HttpContext.Current.Session("bMsgShown") = True
                        If Session("SplitEntryReconciliation-Source") = "SAVE" Then
                            fp_Save()
                        ElseIf Session("SplitEntryReconciliation-Source") = "DELETE" Then
                            fp_DeleteGJEntry(Session("SelectedRow"))
                        End If
                Else
                    bCancel = TriState.True
                End If
            End If

            ' hdnDuplicateEntryNo carries the answer to the duplicate entry number confirm raised
            ' by fp_ValidateGJEntry.
            If Request("hdnDuplicateEntryNo") IsNot Nothing AndAlso Request("hdnDuplicateEntryNo") <> "" Then
                If Request("hdnDuplicateEntryNo") = "1" Then

                    ' DuplicateEntryNoDisplayed is still set, so validation skips the duplicate
                    ' check on this second pass and the save goes ahead with the repeated number.
                    fp_Save()
                Else
                    ' On Cancel the flag is cleared, so the next save checks the entry number
                    ' again.
                    Session("DuplicateEntryNoDisplayed") = Nothing
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the header row and the lines of one transaction into dsGenJournal; with no ID, the
    ''' "WHERE 1=2" condition returns no rows but still gives the table columns. The
    ''' OleDbCommandBuilder then builds insert, update and delete commands from each select, and
    ''' both adapters go to Session.
    ''' </summary>
    Private Sub fp_FillDataSet(Optional ByVal pTransactionID As String = "", Optional ByVal pCommandText As String = "")

        Dim cbTrans As OleDb.OleDbCommandBuilder
        Dim cbTransDetail As OleDb.OleDbCommandBuilder

        Dim lsSqlString As String = ""

        lsSqlString = "SELECT * FROM APTransactionTable "
        ' An empty ID chooses the no-rows query, which has no ? placeholder, so no parameter is
        ' added for it.
        If pTransactionID = "" Then
            lsSqlString = lsSqlString & " WHERE 1=2"
        Else
            lsSqlString = lsSqlString & " WHERE APTransactionID = ?"
        End If

        lsSqlString = lsSqlString & ";"

        ' The header adapter is always created again, unlike the detail adapter below, which is
        ' reused when a custom select text is given.
        fda_APTransactionTable = New OleDbDataAdapter(lsSqlString, CType(Context.Session("cnGlobal"), OleDbConnection))
        If pTransactionID <> "" Then
            fp_AddTransactionIDParameter(fda_APTransactionTable.SelectCommand, pTransactionID)
        End If

        ' Fill adds to whatever the table already holds, so callers that load a different entry
        ' clear the tables first.
        fda_APTransactionTable.Fill(dsGenJournal, "APTransactionTable")

        cbTrans = New OleDbCommandBuilder(fda_APTransactionTable)
        ' With OverwriteChanges, the generated update and delete commands match rows on the
        ' primary key only, so a save replaces the stored values even if another user changed them
        ' after this page loaded them.
        cbTrans.ConflictOption = Data.ConflictOption.OverwriteChanges
        fda_APTransactionTable.InsertCommand = cbTrans.GetInsertCommand()
        fda_APTransactionTable.UpdateCommand = cbTrans.GetUpdateCommand()
        fda_APTransactionTable.DeleteCommand = cbTrans.GetDeleteCommand()

        lsSqlString = "SELECT * FROM APTransactionDetails "

        If pTransactionID = "" Then
            lsSqlString = lsSqlString & " WHERE 1=2"
        Else
            lsSqlString = lsSqlString & " WHERE APTransactionID = ?"
        End If
        lsSqlString = lsSqlString & ";"
        ' A custom select text replaces the command text on the adapter already held.
        ' fp_EditGJEntry passes a query with one ? placeholder, which is filled by the parameter
        ' added just below.
        If Not pCommandText = "" Then
            fda_APTransactionDetail.SelectCommand.CommandText = pCommandText
        Else
            fda_APTransactionDetail = New OleDbDataAdapter(lsSqlString, CType(Context.Session("cnGlobal"), OleDbConnection))
        End If
        If pTransactionID <> "" Then
            fp_AddTransactionIDParameter(fda_APTransactionDetail.SelectCommand, pTransactionID)
        Else
            ' The reused adapter could still hold a parameter from an earlier load, and the
            ' no-rows query has no placeholder for one.
            fda_APTransactionDetail.SelectCommand.Parameters.Clear()
        End If

        ' The detail select determines the row order in the table, and fp_AcceptGridData relies on
        ' that order when it pairs table rows with grid rows.
        fda_APTransactionDetail.Fill(dsGenJournal, "APTransactionDetails")

        cbTransDetail = New OleDbCommandBuilder(fda_APTransactionDetail)
        cbTransDetail.ConflictOption = Data.ConflictOption.OverwriteChanges
        fda_APTransactionDetail.InsertCommand = cbTransDetail.GetInsertCommand()
        fda_APTransactionDetail.UpdateCommand = cbTransDetail.GetUpdateCommand()
        fda_APTransactionDetail.DeleteCommand = cbTransDetail.GetDeleteCommand()
        ' Both adapters are stored in Session so that the next postback can write with them.
        Session("fda_APTransactionTable") = fda_APTransactionTable
        Session("fda_APTransactionDetails") = fda_APTransactionDetail

    End Sub

    ''' <summary>
    ''' Clears earlier parameters first, since OleDb binds ? placeholders by position and a leftover
    ''' parameter would shift the values.
    ''' </summary>
    Private Sub fp_AddTransactionIDParameter(ByVal pCommand As OleDbCommand, ByVal pTransactionID As String)
        pCommand.Parameters.Clear()
        ' Jet gets a typed Guid built from the text, which throws for text that is not a GUID; for
        ' other providers the ID is sent as a string wrapped in braces, e.g. abc… becomes {abc…}.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            pCommand.Parameters.Add("@APTransactionID", OleDbType.Guid).Value = New Guid(pTransactionID)
        Else
            pCommand.Parameters.AddWithValue("@APTransactionID", "{" & pTransactionID & "}")
        End If
    End Sub

    ''' <summary>
    ''' Clears the detail lines and restores their schema, adds the display-only columns the grid
    ''' binds to (AccountType, Debit, Credit), then either starts one blank line or binds the rows
    ''' that are present.
    ''' </summary>
    Private Sub fp_BindJournalEntryGrid()
        Try
            If Not dsGenJournal.Tables("APTransactionDetails") Is Nothing Then
                dsGenJournal.Tables("APTransactionDetails").Clear()
                gridJournalEntry.DataSource = Nothing
            End If

            ' FillSchema brings back the columns and key of the database table after the Clear, so
            ' NewRow in fp_AddNewJounalEntryRow has every column.
            fda_APTransactionDetail.FillSchema(dsGenJournal, SchemaType.Mapped, "APTransactionDetails")

            'Add columns to datatable if it doesnot contains the columns as it cannot be added in the data table else it gives duplicate column exception
            If Not dsGenJournal.Tables("APTransactionDetails").Columns.Contains("AccountType") Then
                dsGenJournal.Tables("APTransactionDetails").Columns.Add("AccountType", System.Type.GetType("System.String"))
            End If

            ' Debit and Credit are added together, so testing for one of them covers both. These
            ' columns hold amounts for display, while DebitAmount and CreditAmount are the stored
            ' ones.
            If Not dsGenJournal.Tables("APTransactionDetails").Columns.Contains("Debit") Then
                dsGenJournal.Tables("APTransactionDetails").Columns.Add("Debit", System.Type.GetType("System.Decimal"))
                dsGenJournal.Tables("APTransactionDetails").Columns.Add("Credit", System.Type.GetType("System.Decimal"))
            End If

            ' An empty line table gets one blank line, so the grid never appears without an
            ' editable row.
            If dsGenJournal.Tables("APTransactionDetails") Is Nothing OrElse dsGenJournal.Tables("APTransactionDetails").Rows.Count = 0 Then

                fp_AddNewJounalEntryRow()
            Else

                fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)

            End If


        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub
    ''' <summary>
    ''' to Save Journal Entry Transaction 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_Save()

        ' Local flag read after the reconciliation check on the update path. Add mode inserts a
        ' new header and its lines; edit mode validates, runs the reconciliation check, then
        ' updates. Both paths store the DataSet in Session and rebind the list at the end.
        Dim bCancel As Boolean
        Try
            ' The add path is gated by the AllowAddNew_GJ permission before any validation.
            If fb_Addnew Then

                If Session("AllowAddNew_GJ") = False Then
                    WebSuite.Alert.Show("You do not have permission to make new transaction.", "alert", False, "MID", "Information")
                    Exit Sub
                End If

                ' Validation runs before any grid value is written to the table, so a rejected
                ' save leaves the DataSet as it was.
                If Not fp_ValidateGJEntry(fb_Addnew) Then
                    Exit Sub
                End If

                ' Writes IDs, account columns, dates and user stamps into the grid cells first;
                ' fp_AcceptGridData then copies those cells into the table, so the order of the
                ' two calls matters.
                Call fp_FillGridFields(True, fb_Addnew)

                ' Gives the header table its columns and key, so NewRow below has every field even
                ' when no header row was ever loaded.
                fda_APTransactionTable.FillSchema(dsGenJournal, SchemaType.Mapped, "APTransactionTable")
                Call fp_AcceptGridData(True)


                Dim drNewTrans As DataRow
                drNewTrans = dsGenJournal.Tables("APTransactionTable").NewRow

                With drNewTrans
                    ' The header takes the page's fields; TransactionAmount comes from the posted
                    ' debit total, which validation has already compared with the credit total.
                    .Item("APTransactionID") = fs_APTransactionID
                    .Item("TransactionType") = ddEntryType.SelectedItem.Value
                    .Item("Ref") = txtEntryNo.Text.Trim
                    .Item("TransactionDate") = CDate(txtDate.Text.Trim)
                    .Item("CreatedOn") = Date.UtcNow
                    .Item("LastUpdated") = Date.UtcNow
                    .Item("LastUpdatedBy") = Session("gs_UserID")
                    .Item("TransactionAmount") = CDbl(hdnTotalDebitAmount.Value.Trim())
                    ' The first grid row supplies the header's ParentAccountID, the same row that
                    ' fp_FillGridFields marks as the parent line.
                    .Item("ParentAccountID") = CType(gridJournalEntry.Rows(0).FindControl("hdnAccountID"), HiddenField).Value
                End With

                dsGenJournal.Tables("APTransactionTable").Rows.Add(drNewTrans)


                Dim drPrevEntry As DataRow

                ' Adds the new entry to the in-memory previous-entries list, using the same
                ' columns as the list query.
                drPrevEntry = dsGenJournal.Tables("dtPreviousEntries").NewRow

                With drPrevEntry
                    .Item("APTransactionID") = fs_APTransactionID
                    .Item("APTransDetailID") = gridJournalEntry.Rows(0).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text
                    .Item("Entry No") = txtEntryNo.Text.Trim()
                    .Item("TransactionDate") = CDate(txtDate.Text.Trim())
                    .Item("TransactionMemo") = CType(gridJournalEntry.Rows(0).FindControl("txtPayMemo"), TextBox).Text
                    If hdnAcctDisplayType.Value = "-1" Then
                        .Item("Account") = CType(gridJournalEntry.Rows(0).FindControl("txtFromAccount"), TextBox).Text
                    Else
                        .Item("Account") = CType(gridJournalEntry.Rows(0).FindControl("hdnAccountID"), HiddenField).Value _
                                               & " . " & CType(gridJournalEntry.Rows(0).FindControl("txtFromAccount"), TextBox).Text
                    End If
                    ' A filled debit box gives a positive value; otherwise the credit is negated,
                    ' e.g. a credit of 250 is stored as -250. This is the same sign rule the list
                    ' query uses.
                    If CType(gridJournalEntry.Rows(0).FindControl("txtDebit"), TextBox).Text IsNot DBNull.Value And _
                            Not CType(gridJournalEntry.Rows(0).FindControl("txtDebit"), TextBox).Text = "" Then
                        .Item("Debit/Credit(+/-)") = CDbl(CType(gridJournalEntry.Rows(0).FindControl("txtDebit"), TextBox).Text)
                    Else
                        .Item("Debit/Credit(+/-)") = CDbl(CType(gridJournalEntry.Rows(0).FindControl("txtCredit"), TextBox).Text) * (-1)
                    End If
                End With


                dsGenJournal.Tables("dtPreviousEntries").Rows.Add(drPrevEntry)

                ' The header is inserted before its lines; AcceptChanges after both writes keeps
                ' later Update calls from sending these rows again.
                fda_APTransactionTable.Update(dsGenJournal.Tables("APTransactionTable"))
                fda_APTransactionDetail.Update(dsGenJournal.Tables("APTransactionDetails"))
                dsGenJournal.AcceptChanges()

                ' The saved number is kept before fp_NewGenralJournalEntry replaces txtEntryNo, so
                ' the event log records the number that was actually saved.
                Dim lsSavedEntryNo As String = txtEntryNo.Text
                If fb_changeEntryNo Then
                    With txtEntryNo
                        gp_GetSaveEntryNumber(.Text, False, True)
                    End With
                Else
                    fb_changeEntryNo = True
                End If

                ' Switches the page to a fresh entry with a new GUID and number and a blank line.
                fp_NewGenralJournalEntry()

                'Save Confirmation Message
                Page.ClientScript.RegisterClientScriptBlock(GetType(GeneralJournal), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                WriteToEventLogFile(Session("gs_UserID").ToString(), "General Journal", "New", "Entry No :" & lsSavedEntryNo)
                ' Clears the duplicate-confirm flag so the next new entry's number is checked
                ' again.
                Session("DuplicateEntryNoDisplayed") = Nothing
                ' Reloads data for the new blank entry's ID and refills the previous-entries list
                ' from the database.
                lnkRefresh_Click(Nothing, Nothing)
            Else

                ' Edit path: a permission flag is not checked here; validation is the first gate.
                If Not fp_ValidateGJEntry(fb_Addnew) Then
                    Exit Sub
                End If

                Call fp_FillGridFields(True, fb_Addnew)

                ' The second argument also copies type, number, date, parent account, user and
                ' total into the loaded header row.
                Call fp_AcceptGridData(True, True)


                Dim dtDisc As New DataTable

                Try
                    ' Compares the edited lines with reconciliation records. The source is set to
                    ' "SAVE" so that, if a confirm is answered, Page_Load reruns this save.
                    dtDisc = gf_CheckAndUpdateSplitEntryRenconciliation(dsGenJournal.Tables("APTransactionDetails"), bCancel, fs_APTransactionID, "Confirmation")

                    Session("SplitEntryReconciliation-Source") = "SAVE"


                    ' Confirmed discrepancies are recorded one by one before the writes; a
                    ' cancelled check returns without writing anything.
                    If dtDisc.Rows.Count > 0 AndAlso Not bCancel Then

                        For Each drRow As DataRow In dtDisc.Rows
                            Dim sTransReconID As String = drRow("ReconID").ToString()
                            Dim sAPTransDetailID As String = drRow("APDetailID").ToString()
                            gp_UpdateReconDiscrepancy(sTransReconID, drRow("ChangeType"), sAPTransDetailID, drRow("NewAmount"), drRow("OriginalAmount"))

                        Next
                    ElseIf bCancel Then
                        Exit Sub
                    End If

                Catch ex As Exception
                Finally
                    ' An exception from the check is caught by the empty Catch, and the save goes
                    ' on to the writes below.
                    dtDisc.Dispose()
                End Try


                ' On update the lines are written before the header, the opposite order from the
                ' insert path.
                fda_APTransactionDetail.Update(dsGenJournal.Tables("APTransactionDetails"))
                fda_APTransactionTable.Update(dsGenJournal.Tables("APTransactionTable"))

                ' Keeps the in-memory list row in step with the saved values, without a new query.
                fp_UpdatePreviousGJEntry()


                With txtEntryNo
                    gp_GetSaveEntryNumber(.Text, False, True)
                End With

                dsGenJournal.AcceptChanges()
                'Save Confirmation Message

                Page.ClientScript.RegisterClientScriptBlock(GetType(GeneralJournal), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                WriteToEventLogFile(Session("gs_UserID").ToString(), "General Journal", "Modify", "Entry No :" & txtEntryNo.Text)
            End If
            ' The DataSet goes back to Session only when the save reaches this point; the early
            ' exits above leave the Session copy unchanged.
            Session("dsGenJournal") = dsGenJournal
            fp_BindGrid(dsGenJournal.Tables("dtPreviousEntries"), gridPreviousEntry)

        Catch ex As Exception
            ' Only this request's fields are cleared; Session still holds the adapters and DataSet
            ' stored before the failure, and the next postback reads those.
            gp_LogExceptionHandler(ex, False, "")
            fda_APTransactionDetail = Nothing
            fda_APTransactionTable = Nothing
            dsGenJournal = Nothing

            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the list row of the current entry with the page's values. If that entry is not in
    ''' the loaded list, for example because the date filter excludes it, indexing the empty result
    ''' throws and the error is logged.
    ''' </summary>
    Private Sub fp_UpdatePreviousGJEntry()
        Try
            Dim drUpdatePrev As DataRow()

            ' The filter compares APTransactionID as text in single quotes, which matches the GUID
            ' string held in fs_APTransactionID.
            drUpdatePrev = dsGenJournal.Tables("dtPreviousEntries").Select("APTransactionID='" & _
                         fs_APTransactionID & "'")

            drUpdatePrev(0).Item("Entry No") = txtEntryNo.Text.Trim
            drUpdatePrev(0).Item("TransactionDate") = CDate(txtDate.Text.Trim)
            drUpdatePrev(0).Item("TransactionMemo") = CType(gridJournalEntry.Rows(0).FindControl("txtPayMemo"), TextBox).Text
            If hdnAcctDisplayType.Value = "-1" Then
                drUpdatePrev(0).Item("Account") = CType(gridJournalEntry.Rows(0).FindControl("txtFromAccount"), TextBox).Text
            Else
                drUpdatePrev(0).Item("Account") = CType(gridJournalEntry.Rows(0).FindControl("hdnAccountID"), HiddenField).Value _
                                       & " . " & CType(gridJournalEntry.Rows(0).FindControl("txtFromAccount"), TextBox).Text
            End If
            If CType(gridJournalEntry.Rows(0).FindControl("txtDebit"), TextBox).Text IsNot DBNull.Value And _
                    Not CType(gridJournalEntry.Rows(0).FindControl("txtDebit"), TextBox).Text = "" Then
                drUpdatePrev(0).Item("Debit/Credit(+/-)") = CDbl(CType(gridJournalEntry.Rows(0).FindControl("txtDebit"), TextBox).Text)
            Else
                drUpdatePrev(0).Item("Debit/Credit(+/-)") = CDbl(CType(gridJournalEntry.Rows(0).FindControl("txtCredit"), TextBox).Text) * (-1)
            End If
            ' Amount shows the entry's debit total, which validation requires to equal the credit
            ' total.
            drUpdatePrev(0).Item("Amount") = CDbl(hdnTotalDebitAmount.Value)


            ' AcceptChanges on the whole DataSet commits every table's pending changes, not just
            ' the list table.
            dsGenJournal.AcceptChanges()

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub


    ''' <summary>
    ''' Prints only an entry that is already saved, choosing the report and selection formula from
    ''' the entry type.
    ''' </summary>
    Private Sub fp_Print()

        If fb_Addnew Then Exit Sub
        Dim lswhere As String
        Dim lsFormula() As String = New String(0) {}
        Dim lsFieldVal() As String = New String(0) {}
        Dim lsPath As String

        ' The ID goes into the formula in braces and quotes, e.g. ID x gives
        ' {TransactionDetail.AcTransactionID} = '{x}'.
        lswhere = "{TransactionDetail.AcTransactionID} = '{" & fs_APTransactionID & "}'"

        ' Cash Only entries use their own report and the TransactionDetailCash table; Accrual Only
        ' and any other type share the standard journal report.
        If CDbl(ddEntryType.SelectedItem.Value) = TransactionType.GENJRNL_Cash Then
            lsPath = Session("ReportsPath") & "Accounts Payable\Journal - Cash.rpl"
            lswhere = "{TransactionDetailCash.AcTransactionID} = '{" & fs_APTransactionID & "}'"

        ElseIf CDbl(ddEntryType.SelectedItem.Value) = TransactionType.GENJRNL_Accrual Then
            lsPath = Session("ReportsPath") & "Accounts Payable\Journal.rpl"

        Else
            lsPath = Session("ReportsPath") & "Accounts Payable\Journal.rpl"
        End If


        gp_PrintReportNET("PV", lsPath, lswhere, 0, lsFormula, lsFieldVal, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
    End Sub

    ''' <summary>
    ''' Saves what is typed on the grid into the table before adding a blank line, so that rebinding
    ''' does not lose it.
    ''' </summary>
    Private Sub fp_AddNewJounalEntryRow()
        Dim dTransactionDetail As New DataTable
        Dim drAddRecord As DataRow = Nothing

        Try
            ' Called with no save flags: only the detail ID and the debit/credit account cells are
            ' set, and fp_AcceptGridData(False) keeps blank lines.
            fp_FillGridFields()
            fp_AcceptGridData(False)

            drAddRecord = dsGenJournal.Tables("APTransactionDetails").NewRow()
            ' Each new line gets its own detail GUID at once, so fp_DeleteLineItem can find it by
            ' the ID shown in the grid.
            drAddRecord.Item("APTransDetailID") = System.Guid.NewGuid.ToString

            drAddRecord.Item("ThisAccountID") = ""
            drAddRecord.Item("DebitAmount") = DBNull.Value
            drAddRecord.Item("CreditAmount") = DBNull.Value
            drAddRecord.Item("Debit") = DBNull.Value
            drAddRecord.Item("Credit") = DBNull.Value
            drAddRecord.Item("TransactionMemo") = ""
            ' Guid.Empty stands in for no class until the user picks one; fp_AcceptGridData later
            ' stores DBNull when the class is blank.
            drAddRecord.Item("ClassID") = Guid.Empty
            ' A fresh GUID, not fs_APTransactionID; at save, fp_FillGridFields writes the entry's
            ' ID into every line.
            drAddRecord.Item("APTransactionID") = System.Guid.NewGuid.ToString
            drAddRecord.Item("TransactionType") = ddEntryType.SelectedItem.Value
            ' Session must get the new row too, since the next postback reads dsGenJournal from
            ' there.
            dsGenJournal.Tables("APTransactionDetails").Rows.Add(drAddRecord)
            Session("dsGenJournal") = dsGenJournal

            fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try
    End Sub

    ''' <summary>
    ''' Binds through the table's DefaultView. A sort set here stays on that view, so later binds
    ''' without a sort expression keep showing the sorted order.
    ''' </summary>
    Private Overloads Sub fp_BindGrid(ByVal pDt As DataTable, _
                                            ByRef pGrid As GridView, _
                                            Optional ByVal pSortExpression As String = "")

        Dim dvSortView As DataView = Nothing

        ' The toggle described below chooses ascending or descending for the column given.
        dvSortView = pDt.DefaultView

        If Not pSortExpression = "" Then

            ' fp_toggle is kept in the page's ViewState, so each page has its own value.
            ' Each sort event flips it, and both grids read it.
            If fp_toggle = True Then
                dvSortView.Sort = (pSortExpression + " ASC")
            Else
                dvSortView.Sort = (pSortExpression + " DESC")

            End If

        End If

        ' Setting the source to Nothing first makes DataBind rebuild the rows from the view.
        pGrid.DataSource = Nothing
        pGrid.DataSource = dvSortView
        pGrid.DataBind()

    End Sub

    ''' <summary>
    ''' Loads one row per journal entry into dtPreviousEntries, optionally limited to the From/To
    ''' dates, and binds it to the list grid.
    ''' </summary>
    Private Sub fp_FillPreviousGrid(Optional ByVal pDateFiltersOn As Boolean = False, _
                                    Optional ByVal pSortexpression As String = "")

        Dim WebStringDr As OleDbDataAdapter
        Dim lsQuery As String
        Try

            ' The SQL dialect uses CASE and quoted dates; the Jet branch uses IIF and # delimiters
            ' with the same columns.
            If UCase(Session("gs_DataProvider")) = "SQL" Then

                lsQuery = "SELECT APTransDetailID,AP.APTransactionID,AP.TransactionDate,AP.Ref AS [Entry No],AL.AccountID + '  .  ' + AccountName AS [Account],"
                lsQuery &= "APD.TransactionMemo,CASE WHEN DebitAmount IS NULL THEN-1*CreditAmount ELSE DebitAmount END AS [Debit/Credit(+/-)],TransactionAmount As Amount "
                lsQuery &= "FROM APTransactionTable AP INNER JOIN (APTransactionDetails APD "
                ' AccountList is joined on either the debit or the credit account, so each line
                ' shows the account on whichever side it was posted.
                lsQuery &= "INNER JOIN AccountList AL ON AL.AccountID=APD.DebitAccountID OR AL.AccountID=APD.CreditAccountID)  "
                ' Headers are limited to the three journal types and lines to the parent-entry
                ' type, so each entry appears once, with the line that fp_FillGridFields marked as
                ' the parent.
                lsQuery &= "ON AP.APtransactionID=APD.APTransactionID WHERE (AP.TransactionType=" & TransactionType.GENJRNL & _
                            " OR AP.TransactionType = " & TransactionType.GENJRNL_Accrual & _
                            " OR AP.TransactionType = " & TransactionType.GENJRNL_Cash & _
                            ") " & " AND APD.TransactionType=" & TransactionType.JRNL_PARENT_ENTRY
                ' The From date is formatted with the second argument False and the To date
                ' without it, so the two ends may be written differently by MakeUSDATE.
                If pDateFiltersOn Then
                    lsQuery &= " AND AP.TransactionDate BETWEEN '" & MakeUSDATE(CDate(txtFrom.Text.Trim), False) & "' AND '" & MakeUSDATE(CDate(txtTo.Text.Trim)) & "';"
                End If
            Else
                lsQuery = "SELECT APTransDetailID,AP.APTransactionID,AP.TransactionDate,AP.Ref AS [Entry No],AL.AccountID + '  .  ' + AccountName AS [Account],"
                lsQuery &= "APD.TransactionMemo,IIF(DebitAccountID is null,-1*CreditAmount,DebitAmount) AS [Debit/Credit(+/-)] ,TransactionAmount As Amount "
                lsQuery &= "FROM APTransactionTable AP INNER JOIN (APTransactionDetails APD "
                lsQuery &= "INNER JOIN AccountList AL ON AL.AccountID=APD.DebitAccountID OR AL.AccountID=APD.CreditAccountID)  "
                lsQuery &= "ON AP.APtransactionID=APD.APTransactionID WHERE (AP.TransactionType=" & TransactionType.GENJRNL & _
                            " OR AP.TransactionType = " & TransactionType.GENJRNL_Accrual & _
                            " OR AP.TransactionType = " & TransactionType.GENJRNL_Cash & _
                            ") " & " AND APD.TransactionType=" & TransactionType.JRNL_PARENT_ENTRY
                If pDateFiltersOn Then
                    lsQuery &= " AND AP.TransactionDate BETWEEN #" & MakeUSDATE(CDate(txtFrom.Text.Trim), False) & "# AND #" & MakeUSDATE(CDate(txtTo.Text.Trim)) & "#;"
                End If
            End If

            ' The query is built before this clear. A date that CDate cannot parse throws first,
            ' and the Catch reports it and leaves the previous list in place.
            If Not dsGenJournal.Tables("dtPreviousEntries") Is Nothing Then
                dsGenJournal.Tables("dtPreviousEntries").Clear()
                gridPreviousEntry.DataSource = Nothing
            End If
            ' A new adapter is built for each refresh, and the plain Fill adds rows to the table
            ' that was just cleared.
            WebStringDr = New OleDb.OleDbDataAdapter(lsQuery, CType(Session("cnGlobal"), OleDbConnection))
            WebStringDr.Fill(dsGenJournal, "dtPreviousEntries")

            fp_BindGrid(dsGenJournal.Tables("dtPreviousEntries"), gridPreviousEntry, pSortexpression)
            ' Clears the selection so that an index from the old list does not point to a
            ' different entry.
            gridPreviousEntry.SelectedIndex = -1

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            If pDateFiltersOn Then WebSuite.Alert.Show("The list of entries could not be loaded. Please check the From and To dates.", "alert", False, "MID", "Information")
        End Try
    End Sub


    ''' <summary>
    ''' The dictionary key is the text shown and the value is the type code, converted to a string
    ''' under Option Strict Off.
    ''' </summary>
    Private Sub fp_FillEntryTypeCombo()
        Dim dictEntryTypes As New Dictionary(Of String, String)
        dictEntryTypes.Add("Accrual and Cash", TransactionType.GENJRNL)
        dictEntryTypes.Add("Accrual Only", TransactionType.GENJRNL_Accrual)
        dictEntryTypes.Add("Cash Only", TransactionType.GENJRNL_Cash)

        ' A Dictionary binds as KeyValuePair items, which is why the field names are "Key" and
        ' "Value".
        ddEntryType.DataSource = dictEntryTypes
        ddEntryType.DataTextField = "Key"
        ddEntryType.DataValueField = "Value"
        ddEntryType.DataBind()

        Return
    End Sub

    ''' <summary>
    ''' Copies the current grid page's cells and template controls into the matching table rows.
    ''' With pIsUpdate it then deletes lines that are fully blank, and with pUpdateTransactionTable
    ''' it writes the page's header fields into row 0 of APTransactionTable.
    ''' </summary>
    Private Sub fp_AcceptGridData(ByVal pIsUpdate As Boolean, Optional ByVal pUpdateTransactionTable As Boolean = False)

        Dim dr() As DataRow
        Dim iStartIndex As Integer
        Dim iCount As Integer
        Dim iGridRowIndex As Integer
        Dim y As DataRow = Nothing
        Try

            ' First table row on the page being shown, e.g. PageSize 10 and PageIndex 1 give 10.
            iStartIndex = gridJournalEntry.PageSize * gridJournalEntry.PageIndex

            dr = dsGenJournal.Tables("APTransactionDetails").Select(Nothing, Nothing, DataViewRowState.Deleted)

            ' Deleted rows are skipped in the loop below, so the lines still shown keep what was typed.

                iGridRowIndex = 0

                ' Table rows and grid rows are walked together: iGridRowIndex minus iStartIndex
                ' names the grid row that receives the current table row.
                For iCount = 0 To dsGenJournal.Tables("APTransactionDetails").Rows.Count - 1

                    ' Only table rows from the page start onward are copied, and only while grid
                    ' rows remain on this page.
                    If iCount > iStartIndex - 1 AndAlso iGridRowIndex - iStartIndex < gridJournalEntry.Rows.Count Then

                        If dsGenJournal.Tables("APTransactionDetails").Rows(iCount).RowState = DataRowState.Deleted Then
                            Continue For
                        End If

                            ' BeginEdit and EndEdit group the field writes into one change per
                            ' row.
                            dsGenJournal.Tables("APTransactionDetails").Rows(iCount).BeginEdit()
                            ' GridView renders an empty bound cell as "&nbsp;", so both an empty
                            ' string and "&nbsp;" are stored as DBNull.
                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("APTransDetailID") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("APTransDetailID") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("APTransDetailID") = DBNull.Value
                            End If

                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "APTransactionID")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "APTransactionID")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("APTransactionID") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "APTransactionID")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("APTransactionID") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("APTransactionID") = DBNull.Value
                            End If


                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionDate")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionDate")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionDate") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionDate")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionDate") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionDate") = DBNull.Value
                            End If


                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionType")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionType")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionType") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionType")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionType") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionType") = DBNull.Value
                            End If


                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "Ref")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "Ref")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Ref") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "Ref")).Text
                                Else
                                    ' Ref stores an empty string rather than DBNull, because
                                    ' DBNull.Value.ToString returns "".
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Ref") = DBNull.Value.ToString
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Ref") = DBNull.Value.ToString
                            End If

                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "DebitAccountID")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "DebitAccountID")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAccountID") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "DebitAccountID")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAccountID") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAccountID") = DBNull.Value
                            End If

                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "CreditAccountID")).Text = String.Empty Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "CreditAccountID")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAccountID") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "CreditAccountID")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAccountID") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAccountID") = DBNull.Value
                            End If

                            ' The memo is copied as typed, with no blank-to-null conversion.
                            dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionMemo") = CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtPayMemo"), TextBox).Text

                            ' An empty amount box becomes DBNull and anything else goes through
                            ' CDbl; text that CDbl cannot read throws and is logged by the Catch.
                            If CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtDebit"), TextBox).Text = "" Then
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAmount") = DBNull.Value
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAmount") = CDbl(CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtDebit"), TextBox).Text)
                            End If

                            If CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtCredit"), TextBox).Text = "" Then
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAmount") = DBNull.Value
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAmount") = CDbl(CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtCredit"), TextBox).Text)
                            End If

                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdated")).Text = "" Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdated")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("LastUpdated") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdated")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("LastUpdated") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("LastUpdated") = DBNull.Value
                            End If

                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdatedBy")).Text = "" Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdatedBy")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("LastUpdatedBy") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdatedBy")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("LastUpdatedBy") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("LastUpdatedBy") = DBNull.Value
                            End If

                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "AccountLineIDType")).Text = "" Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "AccountLineIDType")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountLineIDType") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "AccountLineIDType")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountLineIDType") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountLineIDType") = DBNull.Value
                            End If

                            ' AP and AR accounts keep the name in AccountLineID and every other
                            ' type keeps it in PayeeID; fp_EditGJEntry and
                            ' gridJournalEntry_RowDataBound read the name back with the same
                            ' split.
                            Select Case CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("hdnAccountType"), HiddenField).Value.Trim()
                                Case "Accounts Payable", "Accounts Receivable"
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountLineID") = CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtName"), TextBox).Text
                                Case Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("PayeeID") = CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtName"), TextBox).Text
                            End Select
                            If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "CreatedOn")).Text = "" Then
                                If Not gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "CreatedOn")).Text.Replace("&nbsp;", "").Trim = "" Then
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreatedOn") = gridJournalEntry.Rows(iGridRowIndex - iStartIndex).Cells(gp_GetCellIndex(gridJournalEntry, "CreatedOn")).Text
                                Else
                                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreatedOn") = DBNull.Value
                                End If
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreatedOn") = DBNull.Value
                            End If

                            ' ThisAccountID always takes the hidden account ID, even on blank
                            ' lines, which the blank-line filter below relies on.
                            dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("ThisAccountID") = CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("hdnAccountID"), HiddenField).Value.Trim()
                            ' Clearing the visible class text drops the class even when the hidden
                            ' field still holds an ID.
                            If CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("hdnClassID"), HiddenField).Value.Trim() = "" OrElse _
                            CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtClass"), TextBox).Text.Trim() = "" Then
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("ClassID") = DBNull.Value
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("ClassID") = CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("hdnClassID"), HiddenField).Value.Trim()
                            End If

                            ' Account type is stored only when both the hidden type and the
                            ' visible account text are present.
                            If CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("hdnAccountType"), HiddenField).Value.Trim() = "" OrElse _
                            CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("txtFromAccount"), TextBox).Text.Trim() = "" Then
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountType") = DBNull.Value
                            Else
                                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountType") = CType(gridJournalEntry.Rows(iGridRowIndex - iStartIndex).FindControl("hdnAccountType"), HiddenField).Value.Trim()
                            End If


                            dsGenJournal.Tables("APTransactionDetails").Rows(iCount).EndEdit()

                    End If


                    iGridRowIndex = iGridRowIndex + 1

                Next iCount

            'For grid button to find all the blank lines and to delete line from grid
            If pIsUpdate Then
                ' A line counts as blank when it has no account, no debit, no credit and an empty
                ' memo; rows matching all four are deleted, and rows with only a class or a name
                ' still match.
                dr = dsGenJournal.Tables("APTransactionDetails").Select("ThisAccountID = '" & _
                                                   String.Empty & "' AND DebitAmount IS NULL AND CreditAmount IS NULL AND TransactionMemo ='" & _
                                                   String.Empty & "'")

                For Each y In dr
                    y.Delete()

                Next
            End If
            'Update the transaction type and the total transaction amount of the AP transaction.
            If pUpdateTransactionTable Then
                    ' Writes the page's header values into the loaded header row. LastUpdated is
                    ' the current UTC time in the format of gf_ConvertDateToISOFormat.
                    dsGenJournal.Tables("APTransactionTable").Rows(0).BeginEdit()
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("TransactionType") = ddEntryType.SelectedItem.Value
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("Ref") = txtEntryNo.Text.Trim
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("TransactionDate") = CDate(txtDate.Text)
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("LastUpdated") = gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now()))
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("ParentAccountID") = CType(gridJournalEntry.Rows(0).FindControl("hdnAccountID"), HiddenField).Value
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("LastUpdatedBy") = Session("gs_UserID")
                    dsGenJournal.Tables("APTransactionTable").Rows(0).Item("TransactionAmount") = CDbl(hdnTotalDebitAmount.Value)
                    dsGenJournal.Tables("APTransactionTable").Rows(0).EndEdit()
                End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub

    ''' <summary>
    ''' Prepares each visible grid row so that fp_AcceptGridData can copy it. It ensures a detail
    ''' GUID, moves the row's account and amount to the debit or credit side, and with IsSave stamps
    ''' the user, times, type, entry ID, number and date.
    ''' </summary>
    Private Sub fp_FillGridFields(Optional ByVal IsSave As Boolean = False, Optional ByVal pNewEntry As Boolean = False)

        Dim sNewGuid As String
        Dim i As Integer
        Try
            For i = 0 To gridJournalEntry.Rows.Count - 1

                ' An empty cell or one holding only "&nbsp;" gets a new GUID; an existing ID is
                ' written back unchanged.
                If gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text = "" OrElse _
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text.Replace("&nbsp;", "").Trim() = "" Then
                    sNewGuid = System.Guid.NewGuid.ToString
                Else

                    sNewGuid = gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text

                End If

                gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text = sNewGuid

                ' When the debit box has a value, the account goes to the debit side and the
                ' credit side is blanked; a line with both boxes filled is treated as a debit.
                If Not CType(gridJournalEntry.Rows(i).FindControl("txtDebit"), TextBox).Text = "" Then

                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "DebitAccountID")).Text = CType(gridJournalEntry.Rows(i).FindControl("hdnAccountID"), HiddenField).Value.Trim()
                    CType(gridJournalEntry.Rows(i).FindControl("txtDebitAmount"), TextBox).Text = CType(gridJournalEntry.Rows(i).FindControl("txtDebit"), TextBox).Text
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "CreditAccountID")).Text = DBNull.Value.ToString()
                    CType(gridJournalEntry.Rows(i).FindControl("txtCreditAmount"), TextBox).Text = DBNull.Value.ToString()

                ElseIf Not CType(gridJournalEntry.Rows(i).FindControl("txtCredit"), TextBox).Text = "" Then

                    ' Credit-side counterpart; when both boxes are empty neither branch runs, so
                    ' the account cells stay as they were.
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "CreditAccountID")).Text = CType(gridJournalEntry.Rows(i).FindControl("hdnAccountID"), HiddenField).Value.Trim()
                    CType(gridJournalEntry.Rows(i).FindControl("txtCreditAmount"), TextBox).Text = CType(gridJournalEntry.Rows(i).FindControl("txtCredit"), TextBox).Text
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "DebitAccountID")).Text = DBNull.Value.ToString()
                    CType(gridJournalEntry.Rows(i).FindControl("txtDebitAmount"), TextBox).Text = DBNull.Value.ToString()

                End If

                ' The save stamps apply to every visible row, including ones the user did not
                ' change.
                If IsSave Then

                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdated")).Text = System.DateTime.UtcNow
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "LastUpdatedBy")).Text = CType(Session("gs_UserID"), String)

                    ' Index 0 is the first row of the page shown and becomes the parent line that
                    ' the list query and the header's ParentAccountID read.
                    If i = 0 Then
                        gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionType")).Text = TransactionType.JRNL_PARENT_ENTRY
                    Else
                        gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionType")).Text = ddEntryType.SelectedItem.Value
                    End If
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "APTransactionID")).Text = fs_APTransactionID
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "Ref")).Text = txtEntryNo.Text.Trim

                    If pNewEntry Then

                        ' A new entry with no date gets today's date.
                        If txtDate.Text = "" Then
                            txtDate.Text = CStr(Date.Today.Date)
                        End If

                        gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionDate")).Text = CDate(txtDate.Text.Trim)

                    Else

                        ' When editing, an empty date box is filled from the row's stored date
                        ' before it is copied back.
                        If txtDate.Text = "" Then
                            txtDate.Text = CType(gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionDate")).Text, Date).Date
                        End If

                        gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "TransactionDate")).Text = CDate(txtDate.Text.Trim)

                    End If

                    ' CreatedOn is set to the current UTC time on every save, edits included.
                    gridJournalEntry.Rows(i).Cells(gp_GetCellIndex(gridJournalEntry, "CreatedOn")).Text = TimeZone.CurrentTimeZone.ToUniversalTime(Now())

                End If

            Next

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. Each Exit Function returns the Boolean default,
    ''' False, usually after showing an alert.
    ''' </summary>
    Private Function fp_ValidateGJEntry(ByVal pNewMode As Boolean) As Boolean

        Dim pMissingAccount As Boolean = False
        Dim i As Integer
        Dim pEntryNo As String


        Dim gdt_AccountTypes As DataTable
        Dim lsSqlString As String
        Dim gar_Rows() As DataRow
        Dim cRowIndex As Integer

        'Ensure accounts are entered for each line.


        If gridJournalEntry.Rows.Count = 0 Then
            ' With no grid rows the save stops without a message.
            Return False
        End If

        ' A line needs an account and an amount. A line with neither counts as blank, e.g. no
        ' account with empty or "0" amounts, and so does a line with an account and no amounts.
        For i = 0 To gridJournalEntry.Rows.Count - 1

            If CType(gridJournalEntry.Rows(i).FindControl("txtFromAccount"), TextBox).Text & "" = "" OrElse _
                (CType(gridJournalEntry.Rows(i).FindControl("txtDebit"), TextBox).Text & "" = "" And _
                CType(gridJournalEntry.Rows(i).FindControl("txtCredit"), TextBox).Text & "" = "") Then
                If ((CType(gridJournalEntry.Rows(i).FindControl("txtDebit"), TextBox).Text & "" = "" Or _
                    CType(gridJournalEntry.Rows(i).FindControl("txtDebit"), TextBox).Text & "" = "0") And _
                (CType(gridJournalEntry.Rows(i).FindControl("txtCredit"), TextBox).Text & "" = "" Or _
                CType(gridJournalEntry.Rows(i).FindControl("txtCredit"), TextBox).Text & "" = "0")) Then
                    pMissingAccount = True
                Else
                    ' An amount with no account, e.g. account empty and debit "100", stops at once
                    ' with this alert.
                    WebSuite.Alert.Show("Account is required for each Entry", "alert", False, "MID", "Information")
                    Exit Function
                End If
            ElseIf CType(gridJournalEntry.Rows(i).FindControl("hdnAccountID"), HiddenField).Value = cAPAccount Then
            End If

        Next

        If Not CStr(txtDate.Text) = "" Then

            'Check to see if the transaction date is set to a date earlier than the global
            'closing date.  If so, skip the update, record addition, or posting.
            If Not CStr(Session("gs_ClosingDate").ToString) = "" Then
                ' Compare returns 0 for equal dates, so a date on the closing date is rejected as
                ' well as earlier ones.
                If Date.Compare(CDate(txtDate.Text), CDate(Session("gs_ClosingDate").ToString)) <= 0 Then
                    WebSuite.Alert.Show("Transaction date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
                    Exit Function
                End If
            End If
        End If

        ' Blank lines stop the save with a message, after the closing-date check.
        ' fp_AcceptGridData deletes blank lines only after validation passes, so a blank line
        ' cannot reach the database.
        If pMissingAccount Then

            WebSuite.Alert.Show("Account and amount are required for each Entry. Please complete or delete blank lines.", "alert", False, "MID", "Information")
            Exit Function

        End If

        ' Both totals come from posted hidden fields; validation rejects the save when they
        ' differ.
        If CDbl(hdnTotalDebitAmount.Value) <> CDbl(hdnTotalCreditAmount.Value) Then
            WebSuite.Alert.Show("Transaction Amount in Debit and Credit columns are not equal.", "alert", False, "MID", "Information")
            Exit Function
        End If

        ' The duplicate number check applies only to new entries and only until the confirm has
        ' been shown once.
        If pNewMode Then
            pEntryNo = txtEntryNo.Text.Trim
            If Session("DuplicateEntryNoDisplayed") Is Nothing Then

            ' Counts other journal headers with the same Ref, leaving out this entry's own ID.
            Dim lSqlString As String = "SELECT COUNT(*) " & _
                       " FROM APTransactionTable WHERE (TransactionType=" & TransactionType.GENJRNL _
                      & " OR TransactionType = " & TransactionType.GENJRNL_Accrual & _
                        " OR TransactionType = " & TransactionType.GENJRNL_Cash & _
                        ") " & _
                        " AND   Ref=? AND APTransactionID<>?"

            Dim cnDuplicate As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
            Dim lbOpened As Boolean = False
            Dim loCount As Object = Nothing
            ' The command is disposed by Using; the shared connection is not.
            Using cmdDuplicate As New OleDbCommand(lSqlString, cnDuplicate)
                ' OleDb binds ? by position, so Ref must be added before the ID, matching their
                ' order in the SQL.
                cmdDuplicate.Parameters.AddWithValue("@Ref", pEntryNo)
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    cmdDuplicate.Parameters.AddWithValue("@APTransactionID", fs_APTransactionID)
                Else
                    cmdDuplicate.Parameters.Add("@APTransactionID", OleDbType.Guid).Value = New Guid(fs_APTransactionID)
                End If
                ' The connection is opened only if it was closed, and closed only if it was opened
                ' here, so a connection already open stays open for other callers.
                If cnDuplicate.State = ConnectionState.Closed Then
                    cnDuplicate.Open()
                    lbOpened = True
                End If
                Try
                    loCount = cmdDuplicate.ExecuteScalar()
                Finally
                    If lbOpened Then cnDuplicate.Close()
                End Try
            End Using

            ' Val turns a Nothing or DBNull result into 0, so a failed count does not stop the
            ' save.
            If Val(loCount & "") > 0 Then

                    ' The answer is posted in hdnDuplicateEntryNo and handled by Page_Load; the
                    ' flag set next makes the rerun skip this check.
                    BQJavaScriptGlobalLib.Confirm("Entry number you have entered has been already assigned to other transaction.Do you want to continue?", "hdnDuplicateEntryNo", "General Journal", "Ok", "Cancel", "false")
                Session("DuplicateEntryNoDisplayed") = True
                Return False
            End If
            End If
        End If


        ' For Accrual Only and Cash Only, every line's account type is checked against the account
        ' list.
        If ddEntryType.SelectedItem.Value = TransactionType.GENJRNL_Accrual Or _
           ddEntryType.SelectedItem.Value = TransactionType.GENJRNL_Cash Then
            lsSqlString = _
                   "SELECT AccountID, AccountTypeID " & _
                   "FROM AccountList;"


            ' The whole account list is loaded once and searched in memory for each line.
            gdt_AccountTypes = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSqlString, True)
            If Not gdt_AccountTypes Is Nothing AndAlso gdt_AccountTypes.Rows.Count > 0 Then
                ' Lines are checked from the bottom up, and the first line that breaks the rule
                ' ends the check.
                For cRowIndex = gridJournalEntry.Rows.Count - 1 To 0 Step -1
                    gar_Rows = gdt_AccountTypes.Select("AccountID = '" & CType(gridJournalEntry.Rows(cRowIndex).FindControl("hdnAccountID"), HiddenField).Value.Trim() & "'")
                    If gar_Rows.Length > 0 Then
                        If ddEntryType.SelectedItem.Value = TransactionType.GENJRNL_Accrual Then
                            ' For Accrual Only, a line whose account has AccountTypeID 2 or 4
                            ' stops the save with this alert; Cash Only lines pass.
                            If gar_Rows(0).Item("AccountTypeID") = 2 Or gar_Rows(0).Item("AccountTypeID") = 4 Then
                                WebSuite.Alert.Show("Accrual Only Journal Types cannot post to Bank or Credit Card Type Accounts.", "alert", False, "MID", "Information")
                                Return False
                            End If
                        ElseIf ddEntryType.SelectedItem.Value = TransactionType.GENJRNL_Cash Then

                        End If
                    End If

                Next

            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Puts the page into add mode for a new entry, with a new GUID, the next entry number, today's
    ''' date and one blank line, and enables controls from the add permission.
    ''' </summary>
    Private Sub fp_NewGenralJournalEntry()

        fb_Addnew = True
        ViewState("fb_Addnew") = True
        ' Both the field and ViewState get the new ID so that later postbacks save under it.
        fs_APTransactionID = System.Guid.NewGuid.ToString
        ViewState("fs_APTransactionID") = fs_APTransactionID
        Dim lsEntryNo As String
        ' lsEntryNo is read right after this call to fill the entry number box.
        gp_GetSaveEntryNumber(lsEntryNo, True, False)
        txtEntryNo.Text = lsEntryNo
        txtDate.Text = CStr(Date.Today.Date)
        fp_BindJournalEntryGrid()

        ' Print stays off until an entry is saved and loaded again.
        lnkPrint.Enabled = False
        lnkCancel.Enabled = True
        lnkSave.Enabled = Session("AllowAddNew_GJ")
        gridJournalEntry.Enabled = Session("AllowAddNew_GJ")
        txtEntryNo.Enabled = Session("AllowAddNew_GJ")
        txtDate.Enabled = True

    End Sub

    ''' <summary>
    ''' Sets six Session flags (read, add, update, delete, clone, reverse), all True by default.
    ''' When security is on and the user is not SUPERVISOR, each flag comes from one character of
    ''' the stored rights string.
    ''' </summary>
    Private Sub fp_GetSecurity()

        Dim lsAccessRights As String

        Dim iRightIndex As Short
        Dim pCount As Short
        ' Six slots, 0 to 5, one per flag below, each starting at 1 so that a right missing from
        ' the string stays granted.
        Dim laAccessRights(5) As Byte
        For pCount = 0 To laAccessRights.Length - 1
            ' Under Option Strict Off the string "1" converts to the byte 1.
            laAccessRights(pCount) = "1"
        Next pCount

        ' The defaults apply as they are when security is off or the user is SUPERVISOR.
        Session("AllowRead_GJ") = True
        Session("AllowAddNew_GJ") = True
        Session("AllowUpdate_GJ") = True
        Session("AllowDelete_GJ") = True
        Session("AllowClone_GJ") = True
        Session("AllowReverse_GJ") = True
        Try
            ' SUPERVISOR is compared in upper case, so any letter case of that user ID skips the
            ' check.
            If Session("gb_SecurityOn") = True And Not Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then

                lsAccessRights = gf_GetSecuritySettings(SecurityOptions.Reports_And_General_Journal, CStr(Session("gs_UserID")), Session("cnGlobal"), True, False)

                ' One Replace pass fills alternate gaps in a run of empty slots, so three passes
                ' are applied; e.g. "|0||1|" becomes "|0|1|1|".
                lsAccessRights = lsAccessRights.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' Removes the first and last characters, e.g. "|0|1|1|" becomes "0|1|1".
                If Microsoft.VisualBasic.Left(lsAccessRights, 1) = "|" Then
                    lsAccessRights = Microsoft.VisualBasic.Mid(lsAccessRights, 2, lsAccessRights.Length - 2)
                End If

                ' Reads every second character: "0|1|1" gives 0, 1 and 1 for slots 0 to 2, and
                ' slots 3 to 5 keep 1.
                For pCount = 0 To Len(Trim(lsAccessRights)) - 1 Step 2

                    Try
                        ' Each slot is reset to 1 and then overwritten; the Catch blocks absorb
                        ' slots past 5 and characters that are not digits, which leave the slot at
                        ' 1.
                        laAccessRights(iRightIndex) = "1"
                    Catch
                    End Try
                    Try
                        laAccessRights(iRightIndex) = lsAccessRights.Substring(pCount, 1)
                    Catch
                    End Try

                    iRightIndex = iRightIndex + 1

                Next pCount

                ' Slot 0 is the read right; without it the page writes the message and ends the
                ' request.
                If laAccessRights(0) = 0 Then
                    Session("AllowRead_GJ") = False
                End If

                If Session("AllowRead_GJ") = False Then
                    MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)

                    Response.End()
                End If

                If laAccessRights(1) = 0 Then

                    Session("AllowAddNew_GJ") = False

                End If
                If laAccessRights(2) = 0 Then

                    Session("AllowUpdate_GJ") = False

                End If
                If laAccessRights(3) = 0 Then

                    Session("AllowDelete_GJ") = False

                End If
                If laAccessRights(4) = 0 Then

                    Session("AllowClone_GJ") = False

                End If
                If laAccessRights(5) = 0 Then

                    Session("AllowReverse_GJ") = False

                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handles the toolbar delete: "TRANSACTION" deletes the entry selected in the list, and
    ''' "TRANSACTIONDETAILS" marks each checked line in the grid as deleted.
    ''' </summary>
    Private Sub fp_DeleteAll(ByVal pTransactionType As String)

        Dim lblnDeleted As Boolean = False
        Dim drSelectedRow As GridViewRow
        Dim drRow As Object


        Select Case pTransactionType.ToString.ToUpper()
            Case "TRANSACTION"
                ' When the list has no rows nothing happens and no message is shown.
                If gridPreviousEntry.Rows.Count > 0 Then
                    If Not gridPreviousEntry.SelectedIndex = -1 Then
                        drSelectedRow = gridPreviousEntry.SelectedRow()
                        lblnDeleted = True
                        fp_DeleteGJEntry(drSelectedRow)
                    End If
                    If Not lblnDeleted Then
                        WebSuite.Alert.Show("Please select a record to delete", "alert", False, "MID", "Information")
                        Exit Sub
                    End If

                    fp_NewGenralJournalEntry()
                    fp_FillPreviousGrid()

                End If
            ' Lines are only marked deleted in the table; the database changes on the next save,
            ' when Update sends the deletes.
            Case "TRANSACTIONDETAILS"
                For Each drRow In gridJournalEntry.Rows

                    ' Only checked rows on the grid's current page are seen, since Rows holds one
                    ' page.
                    If CType(drRow.FindControl("chkSelected"), CheckBox).Checked Then
                        lblnDeleted = True
                        fp_DeleteLineItem(drRow)
                    End If
                Next

                If Not lblnDeleted Then
                    WebSuite.Alert.Show("Please select a record to delete", "alert", False, "MID", "Information")
                    Exit Sub
                End If
                ' The rebind reads the DefaultView, which leaves out deleted rows.
                fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)

        End Select

    End Sub

    ''' <summary>
    ''' Builds a reversing entry from the loaded one: every line gets a new ID, debit and credit are
    ''' swapped, and the page switches to add mode so that Save inserts it as a new transaction.
    ''' </summary>
    Private Sub fp_Swap_Entry()

        Dim dtSourceTable As DataTable
        Dim drEachRow() As DataRow
        Dim pEachRow As DataRow
        Dim ipRowCount As Integer

        ' Needs a saved entry loaded; an unsaved new entry cannot be reversed.
        If fb_Addnew Then Exit Sub

        If gridJournalEntry.Rows.Count = 0 Then

            Exit Sub

        End If

        'New Transaction ID for the swap transaction
        fs_APTransactionID = System.Guid.NewGuid.ToString
        ViewState("fs_APTransactionID") = fs_APTransactionID

        dtSourceTable = New DataTable()

        ' Works on a copy, because the live table is emptied and refilled with the new rows.
        dtSourceTable = dsGenJournal.Tables("APTransactionDetails").Copy

        ' AcceptChanges right after Clear keeps the old lines from being sent as deletes.
        dsGenJournal.Tables("APTransactionDetails").Clear()
        dsGenJournal.Tables("APTransactionDetails").AcceptChanges()


        ' Deleted lines are deleted again and then removed from the copy by AcceptChanges, so only
        ' live lines are carried over.
        drEachRow = dtSourceTable.Select(Nothing, Nothing, DataViewRowState.Deleted)

        For Each pEachRow In drEachRow
            pEachRow.Delete()
        Next

        'This table will be used to populate the Add New Transaction Grid
        dtSourceTable.AcceptChanges()

        ' Each row gets a new detail GUID, the memo prefix on the parent line and the new
        ' transaction ID.
        For ipRowCount = 0 To dtSourceTable.Rows.Count - 1

            ' Assign new guid for the individual detail row so that there is no key/constraint valioation 
            dtSourceTable.Rows(ipRowCount).Item("APTransDetailID") = System.Guid.NewGuid()

            'For the journal detail line, prefix the memo with the reversed entry number
            If Val(dtSourceTable.Rows(ipRowCount).Item("TransactionType") & "") = TransactionType.JRNL_PARENT_ENTRY Then
                ' The memo names the reversed entry, e.g. Ref 105 and memo Rent give "Reverse of
                ' GJE 105--Rent".
                dtSourceTable.Rows(ipRowCount).Item("TransactionMemo") _
                    = "Reverse of GJE " & dtSourceTable.Rows(ipRowCount).Item("Ref") & "--" & dtSourceTable.Rows(ipRowCount).Item("TransactionMemo")
            End If

            'Swap the credit and debit amount
            If dtSourceTable.Rows(ipRowCount).Item("Debit") Is DBNull.Value Then
                ' Tests the Debit display column that fp_EditGJEntry fills: a credit of 100
                ' becomes a debit of 100, and a debit becomes a credit.
                dtSourceTable.Rows(ipRowCount).Item("DebitAmount") = dtSourceTable.Rows(ipRowCount).Item("CreditAmount")
                dtSourceTable.Rows(ipRowCount).Item("Debit") = dtSourceTable.Rows(ipRowCount).Item("CreditAmount")
                dtSourceTable.Rows(ipRowCount).Item("CreditAmount") = DBNull.Value
                dtSourceTable.Rows(ipRowCount).Item("Credit") = DBNull.Value

            Else
                dtSourceTable.Rows(ipRowCount).Item("CreditAmount") = dtSourceTable.Rows(ipRowCount).Item("DebitAmount")
                dtSourceTable.Rows(ipRowCount).Item("Credit") = dtSourceTable.Rows(ipRowCount).Item("DebitAmount")
                dtSourceTable.Rows(ipRowCount).Item("DebitAmount") = DBNull.Value
                dtSourceTable.Rows(ipRowCount).Item("Debit") = DBNull.Value

            End If


            'Assign the New Transaction ID generated above
            dtSourceTable.Rows(ipRowCount).Item("APTransactionID") = fs_APTransactionID

            ' New Row added. Enabling the save button
            dtSourceTable.Rows(ipRowCount).AcceptChanges()
            ' SetAdded needs an Unchanged row, which the AcceptChanges above ensures; the Added
            ' state makes Update insert the row.
            dtSourceTable.Rows(ipRowCount).SetAdded()

            ' ImportRow keeps the Added state in the live table.
            dsGenJournal.Tables("APTransactionDetails").ImportRow(dtSourceTable.Rows(ipRowCount))
            ' Each row sets the number again, so the last row's Ref plus "R" remains, e.g. 105
            ' becomes 105R.
            txtEntryNo.Text = dtSourceTable.Rows(ipRowCount).Item("Ref") + "R"

        Next

        Session("dsGenJournal") = dsGenJournal
        fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)
        txtDate.Enabled = True
        ' Add mode sends the next save down the insert path, where a new header is built from the
        ' page's fields.
        fb_Addnew = True
        ViewState("fb_Addnew") = True

    End Sub

    ''' <summary>
    ''' Same steps as fp_Swap_Entry without swapping amounts: lines get new IDs, the parent memo
    ''' gets a clone prefix, and the number gets a "C" suffix.
    ''' </summary>
    Private Sub fp_Clone_Entry()

        Dim dtSourceTable As DataTable
        Dim drEachRow() As DataRow
        Dim pEachRow As DataRow
        Dim ipRowCount As Integer

        ' Needs a saved entry loaded; unsaved new entries are not cloned.
        If fb_Addnew Then Exit Sub

        If gridJournalEntry.Rows.Count = 0 Then
            Exit Sub

        End If

        'New Transaction ID for the cloned transaction
        fs_APTransactionID = System.Guid.NewGuid.ToString
        ViewState("fs_APTransactionID") = fs_APTransactionID

        dtSourceTable = New DataTable()

        ' Copies the live table and empties it, then removes deleted lines from the copy before
        ' the rows go back in as new.
        dtSourceTable = dsGenJournal.Tables("APTransactionDetails").Copy

        dsGenJournal.Tables("APTransactionDetails").Clear()
        dsGenJournal.Tables("APTransactionDetails").AcceptChanges()

        drEachRow = dtSourceTable.Select(Nothing, Nothing, DataViewRowState.Deleted)

        For Each pEachRow In drEachRow
            pEachRow.Delete()
        Next

        'This table will be used to populate the Add New Transaction Grid
        dtSourceTable.AcceptChanges()

        For ipRowCount = 0 To dtSourceTable.Rows.Count - 1

            ' Assign new guid for the individual detail row so that there is no key/constraint valioation 
            dtSourceTable.Rows(ipRowCount).Item("APTransDetailID") = System.Guid.NewGuid()


            'For the journal detail line, prefix the memo with the cloned entry number
            If dtSourceTable.Rows(ipRowCount).Item("TransactionType") = TransactionType.JRNL_PARENT_ENTRY Then


                ' The memo names the source entry, e.g. Ref 105 and memo Rent give "Clone of GJE
                ' 105--Rent".
                dtSourceTable.Rows(ipRowCount).Item("TransactionMemo") _
                    = "Clone of GJE " & dtSourceTable.Rows(ipRowCount).Item("Ref") & "--" & dtSourceTable.Rows(ipRowCount).Item("TransactionMemo")
            End If

            'Assign the New Transaction ID generated above
            dtSourceTable.Rows(ipRowCount).Item("APTransactionID") = fs_APTransactionID

            ' New Row added. Enabling the save button
            dtSourceTable.Rows(ipRowCount).AcceptChanges()
            ' AcceptChanges and then SetAdded mark the row as new, so the next save inserts it.
            dtSourceTable.Rows(ipRowCount).SetAdded()

            dsGenJournal.Tables("APTransactionDetails").ImportRow(dtSourceTable.Rows(ipRowCount))
            ' The last row's Ref plus "C" remains, e.g. 105 becomes 105C.
            txtEntryNo.Text = dtSourceTable.Rows(ipRowCount).Item("Ref") + "C"

        Next

        Session("dsGenJournal") = dsGenJournal
        fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)
        txtDate.Enabled = True
        fb_Addnew = True
        ViewState("fb_Addnew") = True

    End Sub

    ''' <summary>
    ''' Deletes the chosen list entry from the database. It checks the closing date, reloads the
    ''' entry, runs the reconciliation check, deletes the lines and then the header.
    ''' </summary>
    Private Sub fp_DeleteGJEntry(ByVal pSelectedRow As GridViewRow)
        Dim bCancel As Boolean

            ' The check reads the date of the selected list entry.
            Dim lsDeleteDate As String = CType(pSelectedRow.FindControl("lnkTransactionDate"), LinkButton).Text.Trim()
            ' The date comes from the list row's date link; a date on or before the closing date
            ' blocks the delete.
            If Not CStr(lsDeleteDate) = "" Then
                If Not CStr(Session("gs_ClosingDate").ToString) = "" Then
                    If Date.Compare(CDate(lsDeleteDate), CDate(Session("gs_ClosingDate").ToString)) <= 0 Then
                        WebSuite.Alert.Show("Transaction with date prior to the closing date cannot be deleted.", "alert", False, "MID", "Information")
                        Exit Sub
                    End If
                End If
            End If

        Dim dtDisc As New DataTable
        Dim drDeleteRows As DataRow()
        Dim dr As DataRow
        Dim drTable As DataRow()
        Dim y As DataRow = Nothing
            Try

                    ' The row is kept in Session so that Page_Load can rerun this delete after a
                    ' reconciliation confirm is answered.
                    Session("SelectedRow") = pSelectedRow

                    If Not dsGenJournal.Tables("APTransactionDetails") Is Nothing Then
                        dsGenJournal.Tables("APTransactionDetails").Clear()
                        gridJournalEntry.DataSource = Nothing
                    End If
                    If Not dsGenJournal.Tables("APTransactionTable") Is Nothing Then
                        dsGenJournal.Tables("APTransactionTable").Clear()
                    End If


                    ' Reloads the chosen entry's header and lines into the cleared tables, with
                    ' the default detail query.
                    fp_FillDataSet(pSelectedRow.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text, "")

                    ' Checks the reconciliation links of the lines being removed; "DELETE" is
                    ' recorded as the source for the rerun.
                    dtDisc = gf_CheckAndUpdateSplitEntryRenconciliation(dsGenJournal.Tables("APTransactionDetails"), _
                                                                                 bCancel, pSelectedRow.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text, "Confirmation")

                    Session("SplitEntryReconciliation-Source") = "DELETE"

                    ' Confirmed discrepancies are recorded before deleting; a cancelled check
                    ' leaves the entry in place.
                    If dtDisc.Rows.Count > 0 AndAlso Not bCancel Then

                        For Each drRow As DataRow In dtDisc.Rows
                            Dim sTransReconID As String = drRow("ReconID").ToString()
                            Dim sAPTransDetailID As String = drRow("APDetailID").ToString()

                            gp_UpdateReconDiscrepancy(sTransReconID, drRow("ChangeType"), sAPTransDetailID, drRow("NewAmount"), drRow("OriginalAmount"))

                        Next
                    ElseIf bCancel Then
                        Exit Sub
                    End If


                ' Marks lines with no amounts and an empty memo as deleted first; the next select
                ' covers the rest of the entry's lines.
                drDeleteRows = dsGenJournal.Tables("APTransactionDetails").Select("DebitAmount IS NULL AND CreditAmount IS NULL AND TransactionMemo ='" & String.Empty & "'")

                For Each y In drDeleteRows

                    y.Delete()

                Next

                ' Deleted rows are left out of Select, so this second pass marks only the lines
                ' still live.
                drTable = dsGenJournal.Tables("APTransactionDetails").Select("APTransactionID = '" & pSelectedRow.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text & "'")

                For Each dr In drTable
                        dr.Delete()
                    Next
                ' Lines are deleted in the database before their header.
                fda_APTransactionDetail.Update(dsGenJournal.Tables("APTransactionDetails"))

                drTable = dsGenJournal.Tables("APTransactionTable").Select("APTransactionID = '" & pSelectedRow.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text & "'")

                For Each dr In drTable

                        dr.Delete()

                    Next
                    ' The header delete runs after its lines have been removed.
                    fda_APTransactionTable.Update(dsGenJournal.Tables("APTransactionTable"))


                    dsGenJournal.AcceptChanges()

                    Session("dsGenJournal") = dsGenJournal

                Catch ex As Exception
                    ' Only this request's fields are cleared; the Session copies stored earlier
                    ' stay in place.
                    gp_LogExceptionHandler(ex, False, "")
                    fda_APTransactionDetail = Nothing
                    fda_APTransactionTable = Nothing
                    dsGenJournal = Nothing
                    Exit Sub
                Finally
                    dtDisc.Dispose()
                End Try
    End Sub

    ''' <summary>
    ''' Marks one grid line deleted by its detail ID; the database changes on the next save. A line
    ''' that was never saved is removed from the table outright.
    ''' </summary>
    Private Sub fp_DeleteLineItem(ByVal pSelectedRow As GridViewRow)

        Dim lsAPDetailID As String
        Dim ldrTransDetail() As DataRow

        lsAPDetailID = pSelectedRow.Cells(gp_GetCellIndex(gridJournalEntry, "APTransDetailID")).Text

        ' The ID comes from the grid cell; a cell holding only "&nbsp;" matches nothing, and
        ' nothing is deleted.
        ldrTransDetail = dsGenJournal.Tables("APTransactionDetails").Select("APTransDetailID ='" & lsAPDetailID & "'")

        If ldrTransDetail.Count > 0 Then
            ' Only the first match is deleted; detail IDs are GUIDs, so only one row is expected
            ' to match.
            ldrTransDetail(0).Delete()
        End If

    End Sub
    ''' <summary>
    ''' Loads a saved entry for editing. It reads the lines, fills the display columns and the
    ''' entry-type combo, sets the page fields from the list row, and enables controls from the
    ''' update, clone and reverse rights.
    ''' </summary>
    Private Sub fp_EditGJEntry(ByVal row As GridViewRow)
        Dim lblnAccrualOnly As Boolean = False
        Dim strSqlString As String = ""
        ' Selects lines of the three journal types and the parent-entry type for one ID, bound
        ' through the single ? placeholder.
        strSqlString = "SELECT * FROM APTransactionDetails WHERE (TransactionType =" & mdlAP.TransactionType.GENJRNL _
                   & " OR TransactionType = " & mdlAP.TransactionType.GENJRNL_Accrual & _
                     " OR TransactionType = " & mdlAP.TransactionType.GENJRNL_Cash & _
                     " OR  TransactionType =" & TransactionType.JRNL_PARENT_ENTRY & ") And "

        If UCase(Session("gs_DataProvider").ToString()) = "SQL" Then
            strSqlString &= " APTransactionID = ? "

        Else
            strSqlString &= " APTransactionID = ?"
        End If

        ' Both dialects sort lines with TransactionType 20 ahead of the rest.
        If UCase(Session("gs_DataProvider").ToString()) = "SQL" Then
            strSqlString &= " ORDER BY (CASE WHEN TransactionType = 20 THEN 1 ELSE 2 END) "

        Else
            strSqlString &= " ORDER BY IIF(TransactionType = 20 , 1 , 2) "

        End If
        Try
            ' Both tables are cleared before the load, since Fill adds to existing rows.
            If Not dsGenJournal.Tables("APTransactionDetails") Is Nothing Then
                dsGenJournal.Tables("APTransactionDetails").Clear()
                gridJournalEntry.DataSource = Nothing
            End If

            If Not dsGenJournal.Tables("APTransactionTable") Is Nothing Then
                dsGenJournal.Tables("APTransactionTable").Clear()
            End If

            ' Passes the custom query, so the detail adapter from Session is reused with this
            ' text.
            fp_FillDataSet(row.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text, strSqlString)

            If Not dsGenJournal.Tables("APTransactionDetails").Columns.Contains("AccountType") Then
                dsGenJournal.Tables("APTransactionDetails").Columns.Add("AccountType")
            End If

            ' Account and Name are added together, so testing for one of them covers both.
            If Not dsGenJournal.Tables("APTransactionDetails").Columns.Contains("Account") Then
                dsGenJournal.Tables("APTransactionDetails").Columns.Add("Account")
                dsGenJournal.Tables("APTransactionDetails").Columns.Add("Name")
            End If

            Dim lsEntryType As String
            ' The first line whose type name is one of the three journal types sets the combo;
            ' lblnAccrualOnly then records that it has been set.
            For iCount As Integer = 0 To dsGenJournal.Tables("APTransactionDetails").Rows.Count - 1

                lsEntryType = System.Enum.GetName(GetType(mdlAP.TransactionType), CInt(dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionType")))

                If Not lblnAccrualOnly And _
                    (lsEntryType = TransactionType.GENJRNL.ToString _
                    Or lsEntryType = TransactionType.GENJRNL_Accrual.ToString _
                    Or lsEntryType = TransactionType.GENJRNL_Cash.ToString) Then
                    ddEntryType.SelectedIndex = ddEntryType.Items.IndexOf(ddEntryType.Items.FindByValue(dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("TransactionType").ToString()))
                    lblnAccrualOnly = True
                End If

                ' A debit account fills Account and Debit; otherwise the credit account fills
                ' Account and Credit.
                If dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAccountID") IsNot DBNull.Value Then
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Account") = dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAccountID")
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Debit") = dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("DebitAmount")
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Credit") = DBNull.Value
                Else
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Account") = dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAccountID")
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Debit") = DBNull.Value
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Credit") = dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("CreditAmount")

                End If

                ' The account type is looked up by the account ID just stored in Account.
                dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountType") = mdlAP.gf_GetAccountTypeNameofAccount(dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Account"))
                ' The name comes from PayeeID when it has one, otherwise from AccountLineID,
                ' matching the split in fp_AcceptGridData.
                If dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("PayeeID") & "" <> "" Then
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Name") = dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("PayeeID")

                Else
                    dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("Name") = dsGenJournal.Tables("APTransactionDetails").Rows(iCount).Item("AccountLineID")

                End If
            Next


            ' Edit mode sends the next save down the update path, with this ID.
            fb_Addnew = False
            ViewState("fb_Addnew") = False
            fs_APTransactionID = row.Cells(gp_GetCellIndex(gridPreviousEntry, "APTransactionID")).Text
            ViewState("fs_APTransactionID") = fs_APTransactionID
            ' Bound cell text is HTML-encoded, so it is decoded, e.g. A&amp;B becomes A&B.
            txtEntryNo.Text = HttpUtility.HtmlDecode(row.Cells(gp_GetCellIndex(gridPreviousEntry, "Entry No")).Text)
            ' The date is taken from the row's link text, the same source the delete check reads.
            txtDate.Text = CType(row.FindControl("lnkTransactionDate"), LinkButton).Text.Trim()

            'Disable Date Text Box, if it is Closed
            If Not CStr(txtDate.Text.Trim) = "" AndAlso _
               Not CStr(Session("gs_ClosingDate").ToString) = "" AndAlso _
               Date.Compare(CDate(txtDate.Text.Trim), CDate(Session("gs_ClosingDate").ToString)) <= 0 Then
                txtDate.Enabled = False
            Else
                txtDate.Enabled = True
            End If

            ' The grid is bound before AcceptChanges runs on the line below.
            fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)
            ' Commits the display-column fills above, so these rows are not Modified and a later
            ' Update does not rewrite every line.
            dsGenJournal.AcceptChanges()


        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")


        End Try

        ' These run even when loading failed, since they sit after the Try.
        lnkNew.Enabled = Session("AllowAddNew_GJ")
        lnkPrint.Enabled = True
        lnkCancel.Enabled = False
        lnkSave.Enabled = Session("AllowUpdate_GJ")
        gridJournalEntry.Enabled = Session("AllowUpdate_GJ")
        ' A date on or before the closing date stays locked even for users with the update right.
        txtDate.Enabled = txtDate.Enabled AndAlso Session("AllowUpdate_GJ")
        txtEntryNo.Enabled = Session("AllowUpdate_GJ")
        lnkClone.Enabled = Session("AllowClone_GJ")
        lnkReverse.Enabled = Session("AllowReverse_GJ")
    End Sub


#Region "GridView Events"
    ''' <summary>
    ''' Handles the grid's add-line and delete-line buttons, which are told apart by their
    ''' CommandArgument.
    ''' </summary>
    Private Sub gridJournalEntry_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridJournalEntry.RowCommand

        If e.CommandArgument = "AddGJRow" Then
            If dsGenJournal.Tables("APTransactionDetails").Rows.Count > 0 Then
                ' Row count divided by page size, rounded down. For example, 10 rows with page
                ' size 10 give page 1, where the 11th line lands.
                gridJournalEntry.PageIndex = dsGenJournal.Tables("APTransactionDetails").Rows.Count \ gridJournalEntry.PageSize
            End If
            fp_AddNewJounalEntryRow()
        End If

        'If Delete button is clicked on the grid
        If e.CommandArgument = "DeleteRow" Then
            ' The clicked button's NamingContainer is the GridViewRow that holds it.
            Dim drSelectedRow As GridViewRow = _
                                CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            fp_DeleteLineItem(drSelectedRow)
            fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)

        End If

    End Sub


    ''' <summary>
    ''' Adds client-side script to each line and converts stored IDs into display text as rows bind.
    ''' </summary>
    Private Sub gridJournalEntry_RowDataBound(ByVal sender As Object, _
                                              ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridJournalEntry.RowDataBound
        Select Case (e.Row.RowType)

            Case DataControlRowType.Header

                ' The header checkbox toggles every chkSelected box in this grid.
                If Not e.Row.FindControl("chkSelectHeader") Is Nothing Then

                    CType(e.Row.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" _
                                                                + CType(e.Row.FindControl("chkSelectHeader"), CheckBox).ClientID + "','chkSelected','gridJournalEntry',2)")

                End If

            Case DataControlRowType.DataRow

                ' Restricts key presses in both amount boxes through NumericOnly.
                CType(e.Row.FindControl("txtDebit"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
                CType(e.Row.FindControl("txtCredit"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")


                ' The account picker writes the chosen name, ID and type into this row's text box
                ' and hidden fields, which fp_AcceptGridData reads back.
                CType(e.Row.FindControl("imgListFromAccount"), Image).Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP" & _
                                                            "&ExcludeZeroAccountType=False" & _
                                                            "&ShowActiveAccounts=True" & _
                                                            "&ExcludeUndepositedFundAccount=False" & _
                                                            "', 'divFullList', '" & CType(e.Row.FindControl("txtFromAccount"), TextBox).ClientID _
                                                            & "', false,'" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID _
                                                            & "','0',false,true,'" & CType(e.Row.FindControl("hdnAccountType"), HiddenField).ClientID & "'); ")

                ' Typing a '[' empties the box; otherwise the autocomplete searches the
                ' BankAccountsAP list stored in Session.
                CType(e.Row.FindControl("txtFromAccount"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?" & _
                                                            "','BankAccountsAP" & _
                                                            "','false','','" & CType(e.Row.FindControl("txtFromAccount"), TextBox).ClientID _
                                                            & "','" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID _
                                                            & "','0',true,'" & CType(e.Row.FindControl("hdnAccountType"), HiddenField).ClientID & "',true);")

                CType(e.Row.FindControl("txtFromAccount"), TextBox).Attributes.Add("autocomplete", "off")
                ' Leaving the box hides the match list and runs ValidateTransaction with this
                ' row's index.
                CType(e.Row.FindControl("txtFromAccount"), TextBox).Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & _
                                                            CType(e.Row.FindControl("txtFromAccount"), TextBox).ClientID & "');ValidateTransaction(this," & e.Row.RowIndex & ",true);")


                CType(e.Row.FindControl("lstClass"), Image).Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=TEELClass&ReqObj=0&reqtextbxName=txtClass" & _
                          "&flts=false','divFullList','" & CType(e.Row.FindControl("txtClass"), TextBox).ClientID _
                          & "',false,'" & CType(e.Row.FindControl("hdnClassID"), HiddenField).ClientID _
                          & "',1);")

                CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?" & _
                                                           "','Name','false','','" & CType(e.Row.FindControl("txtName"), TextBox).ClientID & "');")
                CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("autocomplete", "off")
                CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" _
                           & CType(e.Row.FindControl("txtName"), TextBox).ClientID & "');")


                ' The account text box is bound to the stored ID and turned into the display name
                ' here.
                If Not CType(e.Row.FindControl("txtFromAccount"), TextBox).Text = "" Then
                    CType(e.Row.FindControl("txtFromAccount"), TextBox).Text = GetAccountDisplayName(CType(e.Row.FindControl("txtFromAccount"), TextBox).Text, False)
                End If

                If Not CType(e.Row.FindControl("txtClass"), TextBox).Text = "" Then
                    CType(e.Row.FindControl("txtClass"), TextBox).Text = gf_GetClassName(CType(e.Row.FindControl("txtClass"), TextBox).Text)
                End If

                ' The hidden stored amounts are copied into the visible boxes; fp_FillGridFields
                ' copies them back the other way at save.
                If Not CType(e.Row.FindControl("txtDebitAmount"), TextBox).Text = "" Then
                    CType(e.Row.FindControl("txtDebit"), TextBox).Text = CType(e.Row.FindControl("txtDebitAmount"), TextBox).Text
                End If

                If Not CType(e.Row.FindControl("txtCreditAmount"), TextBox).Text = "" Then
                    CType(e.Row.FindControl("txtCredit"), TextBox).Text = CType(e.Row.FindControl("txtCreditAmount"), TextBox).Text
                End If

                ' The line delete button follows the delete right on every bind.
                If Session("AllowDelete_GJ") = False Then
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Enabled = False
                Else
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Enabled = True
                End If

                Dim sAccountType As String = ""
                Dim sAccountLineID As String = ""

                sAccountType = CType(e.Row.FindControl("hdnAccountType"), HiddenField).Value
                ' GridView shows an empty bound cell as "&nbsp;", so it is removed before the text
                ' is used.
                sAccountLineID = e.Row.Cells(gp_GetCellIndex(gridJournalEntry, "PayeeID")).Text.Replace("&nbsp;", "")


                ' For accounts other than AP and AR, the name box is filled from PayeeID; for AP
                ' and AR it is left as bound.
                Select Case sAccountType
                    Case "Accounts Payable", "Accounts Receivable"

                    Case Else
                        CType(e.Row.FindControl("txtName"), TextBox).Text = sAccountLineID
                End Select


        End Select
    End Sub
    ''' <summary>
    ''' All save logic, including the add/edit choice, is in fp_Save.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_Save()

    End Sub
    Private Sub lnkNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        fp_NewGenralJournalEntry()
    End Sub
    ''' <summary>
    ''' Handles the list's row buttons: SELECTROW loads the entry for editing, and DELETEROW deletes
    ''' it.
    ''' </summary>
    Private Sub gridPreviousEntry_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridPreviousEntry.RowCommand

        Dim row As GridViewRow

        'If command argument for the button clicked is Select
        If e.CommandArgument.ToString.ToUpper() = "SELECTROW" Then

            ' The row is loaded first and the highlight is set afterwards, to the clicked row's
            ' index.
            row = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            fp_EditGJEntry(row)
            gridPreviousEntry.SelectedIndex = row.RowIndex()

            'If command argument for the button clicked is Delete
        ElseIf e.CommandArgument.ToString.ToUpper() = "DELETEROW" Then
            ' After a delete the page starts a new entry and refills the list from the database.
            row = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            fp_DeleteGJEntry(row)

            fp_NewGenralJournalEntry()
            fp_FillPreviousGrid()

        End If

    End Sub

    ''' <summary>
    ''' Sorts the lines while keeping typed values and keeping table order in step with grid order.
    ''' </summary>
    Private Sub gridJournalEntry_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridJournalEntry.Sorting

        ' Flips this page's direction, so clicking the same column again reverses the sort.
        fp_toggle = fp_toggle Xor True
        ' Typed values must reach the table before the rebind, or the sorted grid would show old
        ' values.
        fp_AcceptGridData(False)
        fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry, e.SortExpression.ToString())
        ' fp_AcceptGridData pairs grid rows with table rows by position, so the table is put in
        ' the order just displayed.
        fp_ApplyDetailSortOrder(dsGenJournal.Tables("APTransactionDetails"))

    End Sub

    ''' <summary>
    ''' Puts the table rows in the order the sorted view shows them and clears the view sort, so
    ''' grid rows and table rows keep the same order. Row states are kept.
    ''' </summary>
    Private Sub fp_ApplyDetailSortOrder(ByVal pDt As DataTable)
        ' ImportRow keeps each row's state and original values, so Added, Modified and Deleted
        ' rows still save as before.
        Dim dtOrdered As DataTable = pDt.Clone()
        For Each drvRow As DataRowView In pDt.DefaultView
            dtOrdered.ImportRow(drvRow.Row)
        Next
        ' DefaultView leaves out deleted rows, so they are added at the end to keep their pending
        ' deletes.
        For Each drDeleted As DataRow In pDt.Select(Nothing, Nothing, DataViewRowState.Deleted)
            dtOrdered.ImportRow(drDeleted)
        Next
        ' The view sort is cleared before the rows go back in, so the view follows the new table
        ' order.
        pDt.Clear()
        pDt.DefaultView.Sort = ""
        For Each drOrdered As DataRow In dtOrdered.Rows
            pDt.ImportRow(drOrdered)
        Next
    End Sub
    ''' <summary>
    ''' Rebinds the new page from the table.
    ''' </summary>
    Private Sub gridJournalEntry_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridJournalEntry.PageIndexChanging

        gridJournalEntry.PageIndex = e.NewPageIndex
        fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)


    End Sub

    ''' <summary>
    ''' Uses the same page-level toggle as the line grid, so sorting either grid flips the direction
    ''' for both.
    ''' </summary>
    Private Sub gridPreviousEntry_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridPreviousEntry.Sorting

        fp_toggle = fp_toggle Xor True
        fp_BindGrid(dsGenJournal.Tables("dtPreviousEntries"), gridPreviousEntry, e.SortExpression.ToString())

    End Sub

    ''' <summary>
    ''' Rebinds the list's new page from the in-memory table without a new query.
    ''' </summary>
    Private Sub gridPreviousEntry_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridPreviousEntry.PageIndexChanging

        gridPreviousEntry.PageIndex = e.NewPageIndex
        fp_BindGrid(dsGenJournal.Tables("dtPreviousEntries"), gridPreviousEntry)


    End Sub

#End Region

    ''' <summary>
    ''' Runs after every event, so the delete buttons show the current delete right on each
    ''' response.
    ''' </summary>
    Private Sub GeneralJournal_PreRender(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles Me.PreRender

        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/General_Journal.htm',false);return false;")

        ' A confirm that returns false cancels the postback in the browser.
        If Session("AllowDelete_GJ") = True Then

            lnkDeleteTransaction.Enabled = True
            ' A confirm that returns false cancels the postback in the browser.
            lnkDeleteTransaction.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to delete the selected record(s)?')")
            lnkDeleteLine.Enabled = True

        Else

            lnkDeleteTransaction.Attributes.Remove("onclick")
            lnkDeleteTransaction.Enabled = False
            lnkDeleteLine.Enabled = False

        End If
    End Sub

    ''' <summary>
    ''' Deletes the entry selected in the list.
    ''' </summary>
    Private Sub lnkDeleteTransaction_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDeleteTransaction.Click
        Call fp_DeleteAll("TRANSACTION")
    End Sub

    Private Sub lnkDeleteLine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDeleteLine.Click
        Call fp_DeleteAll("TRANSACTIONDETAILS")
    End Sub

    ''' <summary>
    ''' Reloads the current entry from the database and then refills the list without the date
    ''' filter.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        ' An empty ID loads the empty schema instead.
        If Not fs_APTransactionID = "" Then
            fp_FillDataSet(fs_APTransactionID)
        Else
            fp_FillDataSet()
        End If

        fp_BindGrid(dsGenJournal.Tables("APTransactionDetails"), gridJournalEntry)
        ' The list is reloaded without dates, so the From/To boxes can differ from what is listed.
        fp_FillPreviousGrid()
    End Sub
    Private Sub lnkClone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClone.Click
        Call fp_Clone_Entry()
    End Sub
    Private Sub lnkReverse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkReverse.Click
        Call fp_Swap_Entry()
    End Sub
    ''' <summary>
    ''' Enables each list row's delete button, with a confirm, only for users with the delete right.
    ''' </summary>
    Private Sub gridPreviousEntry_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridPreviousEntry.RowDataBound
        Select Case (e.Row.RowType)


            Case DataControlRowType.Header

                If Not e.Row.FindControl("chkSelectHeader") Is Nothing Then

                    CType(e.Row.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" _
                                                                + CType(e.Row.FindControl("chkSelectHeader"), CheckBox).ClientID + "','chkSelected','gridPreviousEntry',2)")

                End If

            Case DataControlRowType.DataRow
                ' A confirm that returns false stops the postback in the browser.
                If Session("AllowDelete_GJ") = True Then
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Enabled = True
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to delete the selected record?')")
                Else
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Attributes.Remove("onclick")
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Enabled = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Printing is skipped inside fp_Print while the page is in add mode.
    ''' </summary>
    Private Sub lnkPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        fp_Print()
    End Sub

    ''' <summary>
    ''' This function allows to change the dates in the dsgjfilter datasource when the user changes
    ''' a different period from the dd period
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ddPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged
        ' gp_selStaticDate fills the first and last dates of the period chosen by its text; the
        ' dates go into the boxes as text and are parsed again by fp_FillPreviousGrid. Page_Load
        ' also calls this directly with Nothing arguments.
        Dim lastdate As Date
        Dim firstdate As Date
        ' The period's dates are written through the two ByRef-style locals and then shown in the
        ' boxes.
        gp_selStaticDate(ddPeriod.SelectedItem.Text, firstdate, lastdate)
        txtFrom.Text = firstdate
        txtTo.Text = lastdate
        ' Reloads the list limited to the new From/To range.
        fp_FillPreviousGrid(True)
    End Sub

    ''' <summary>
    ''' This function allows to refresh the gridview when change the date in the From text box filter.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub txtFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFrom.TextChanged

        ' Runs on a postback in which the From text changed; text that CDate cannot parse is
        ' handled by fp_FillPreviousGrid.
        fp_FillPreviousGrid(True)

    End Sub

    ''' <summary>
    ''' This function allows to refresh the gridview when change the date in the To text box filter.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub txtTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTo.TextChanged

        ' Runs on a postback in which the To text changed, with the same date handling as the From
        ' box.
        fp_FillPreviousGrid(True)

    End Sub
End Class
