Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls
Imports WELLEZA.Controls.Default
''' <summary>
''' Page for recording a transfer between two accounts. A transfer is stored as one
''' APTransactionTable header of type 2 plus two APTransactionDetails lines: a credit line of type
''' 20 on the from-account and a debit line of type 2 on the to-account. Existing transfers are
''' listed in grdPrevTransferFunds, where they can be loaded for editing or checked for deletion.
''' Edits and deletions first go through a reconciliation check.
''' </summary>
Public Class TransferFunds
    Inherits BasePage
    ''' <summary>
    ''' Adapter for the current query; fp_FillcmbThisAcc and fp_FillTFPreviuosGrid each create a new
    ''' one over the session connection before filling.
    ''' </summary>
    Dim da_TF As OleDbDataAdapter
    ''' <summary>
    ''' Holds the "Accountlist" and "PreviousDetails" tables. As a page field it starts empty on
    ''' every request, so the grid data that must survive postbacks is also copied into ViewState.
    ''' </summary>
    Dim ds_TransferFunds As New DataSet
    Dim cmd_TF As New OleDbCommand
    ''' <summary>
    ''' Reconciliation answer for this request. It stays UseDefault unless the posted
    ''' hdnReconciledEntry is non-empty: "1" makes it False (go ahead and undo reconciliation
    ''' changes), and any other value makes it True (stop). fp_Save and fp_Delete pass it to the
    ''' reconciliation check and then test it.
    ''' </summary>
    Dim bCancel As TriState = TriState.UseDefault
#Region "Web controls Events"
    ''' <summary>
    ''' Order matters here: session check, permission check, client globals, first-load setup,
    ''' replay of a confirmed reconciliation, then refresh of both balances. Response.End in the
    ''' first two checks stops the request, so nothing after them runs for an expired or
    ''' unauthorised user.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session("ID") is compared with the live SessionID; when they differ the session is
        ' treated as expired.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            '' Session Expired. Refresh Parent
            Call gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If Session("MainSecurity_TransferFunds") = False Then

            Me.MaintainScrollPositionOnPostBack = False

            '' You do not have permission to view this page. ...
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        gp_AddGlobalClientVar(Page)
        ' Copied into a hidden field on every request, postbacks included, so the page markup
        ' always carries the current closing date.
        hdnClosingDate.Value = Session("gs_ClosingDate").ToString
        ' First-load order is significant. ddRows must be filled before fp_FillTFPreviuosGrid,
        ' which reads its SelectedValue as the page size. fp_GetSecurity must run before fp_New,
        ' which reads AllowAddNew_TransferFunds to decide whether Save shows.
        If Not Page.IsPostBack Then
            gp_FillNumofGridRowsDropdown(ddRows)
            fp_FillTFPreviuosGrid()
            fp_GetSecurity()
            fp_New()
            ' "-1" is the default when the setting is absent. When the value is "-1", the edit
            ' handler shows only the name part of each account in the text boxes.
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            ' Stores the account list in Session under "TransferFundAccountList", the same key the
            ' lookup scripts wired in Page_PreRender pass to the lookup page.
            fp_FillcmbThisAcc()
            ' The short date pattern is lower-cased and the year shortened. For example,
            ' "M/d/yyyy" becomes "m/d/yyyy" and then "m/d/yy".
            currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            ' Opened with pRegister=true: an apTransID in the query string is copied to
            ' hdnAPTransactionID. If an ID is present, the grid is enabled through lnkCancel_Click
            ' and an EditRow command is raised for that ID, as if the user had clicked the row.
            If Request.QueryString("pRegister") IsNot Nothing Then
                If Request.QueryString("pRegister") = "true" Then
                    If Request.QueryString("apTransID") IsNot Nothing Then
                        If Not Request.QueryString("apTransID") = "" Then
                            hdnAPTransactionID.Value = Request.QueryString("apTransID")
                        End If
                    End If
                    If Not hdnAPTransactionID.Value = "" Then
                        ' fp_New has just disabled the grid, and the edit path needs it enabled so
                        ' rows can be checked and deleted.
                        lnkCancel_Click(Nothing, Nothing)
                        Call grdPrevTransferFunds_RowCommand(grdPrevTransferFunds, New GridViewCommandEventArgs(grdPrevTransferFunds, New CommandEventArgs("EditRow", hdnAPTransactionID.Value)))
                        ' Leaving here skips the reconciliation replay and the balance refresh
                        ' below; the edit handler already fills both balances.
                        Exit Sub
                    End If
                    ' With pRegister=true but no transaction ID, the page stays in the blank New
                    ' state set up above.
                    Exit Sub
                End If
            End If
        End If

        ' Second pass after the reconciliation prompt. With "1", bMsgShown is set and the
        ' operation recorded in hdnReconcileMode ("Save" or "Delete", set just before the check)
        ' runs again with bCancel False. Any other non-empty value only sets bCancel to True, so a
        ' save or delete in this same request stops after its check.
        If Not Request("hdnReconciledEntry") Is Nothing AndAlso Not Request("hdnReconciledEntry") = "" Then
            If Request("hdnReconciledEntry") = "1" Then
                bCancel = TriState.False
                System.Web.HttpContext.Current.Session("bMsgShown") = True
                If hdnReconcileMode.Value = "Save" Then
                    fp_Save()
                ElseIf hdnReconcileMode.Value = "Delete" Then
                    fp_Delete()
                End If
            Else
                bCancel = TriState.True
            End If
        End If
        ' The balances are recalculated from the hidden account IDs on every load, so they follow
        ' whatever accounts the lookups last chose.
        If Not hdnFromAccount.Value = "" Then
            txtFromAcctBalance.Text = FormatCurrency(gf_GetBankBalance(hdnFromAccount.Value), gs_DecimalPlaces)
        End If
        If Not hdnToAccount.Value = "" Then
            txtToAcctBalance.Text = FormatCurrency(gf_GetBankBalance(hdnToAccount.Value), gs_DecimalPlaces)
        End If

    End Sub
    ''' <summary>
    ''' Resets the page to entering a new transfer: clears the fields, sets today's date and mode
    ''' "New", hides Journal, Delete and New, and shows Cancel. It then refills the grid and
    ''' disables it.
    ''' </summary>
    Sub fp_New()
        fp_SetVisibilityCssStyle(lnkJournal, False)
        fp_SetVisibilityCssStyle(lnkDelete, False)
        fp_SetVisibilityCssStyle(lnkNewFT, False)
        fp_SetVisibilityCssStyle(lnkSave, True)
        ' Save stays hidden for users without add permission, so in New mode they have no way to
        ' submit.
        If Session("AllowAddNew_TransferFunds") = False Then
            fp_SetVisibilityCssStyle(lnkSave, False)
        End If
        fp_SetVisibilityCssStyle(lnkCancel, True)
        txtFromAccount.Text = ""
        txtToAccount.Text = ""
        txtFromAcctBalance.Text = ""
        txtToAcctBalance.Text = ""
        txtMemo.Text = ""
        txtTransferAmount.Text = ""
        ' Assigning a Date to Text converts it with the current culture; at midnight the
        ' conversion gives only the date part.
        txtDate.Text = Date.Now.Date
        hdnMode.Value = "New"
        hdnFromAccount.Value = ""
        hdnToAccount.Value = ""
        fp_FillTFPreviuosGrid()
        ' A disabled grid makes fp_Delete return at once, so nothing can be deleted until
        ' lnkCancel_Click re-enables it.
        grdPrevTransferFunds.Enabled = False
        ' Cleared so a later reconciliation confirmation does not replay an earlier save or
        ' delete.
        hdnReconcileMode.Value = ""
    End Sub
    ''' <summary>
    ''' Runs from Page_PreRender, after all click handlers, so its hiding of New and Delete
    ''' overrides lnkCancel_Click, which shows them.
    ''' </summary>
    Private Sub fp_SetSecurity()
        Try
            If Session("AllowAddNew_TransferFunds") = False Then
                fp_SetVisibilityCssStyle(lnkNewFT, False)
            End If
            If Session("AllowDelete_TransferFunds") = False Then
                fp_SetVisibilityCssStyle(lnkDelete, False)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Starts with every permission granted in Session. Only when security is on and the user is
    ''' not SUPERVISOR is the stored security string for setting 60 read and mapped onto the four
    ''' Allow flags. A denied read ends the response.
    ''' </summary>
    Private Sub fp_GetSecurity()
        '' Sets default security. All options enabled
        Dim i_Security As Short
        ' Five flags, indexes 0 to 4; index 4 is never read below.
        Dim S(4) As Byte
        '' S(0) = Read
        '' S(1) = AddNew/Modify
        '' S(2) = Modify
        '' S(3) = Delete
        '' S(4) = Reserved
        '' Load All to start with
        For i_Security = 0 To S.Length - 1
            ' The string "1" converts implicitly to the Byte 1.
            S(i_Security) = "1"
        Next
        Session("AllowRead_TransferFunds") = True
        Session("AllowAddNew_TransferFunds") = True
        Session("AllowUpdate_TransferFunds") = True
        Session("AllowDelete_TransferFunds") = True


        Try
            ' Users named SUPERVISOR (compared in upper case) keep every permission set above.
            If Session("gb_SecurityOn") = True And (Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR")) Then
                '' 60 = Edit Other A/P Transactions
                Dim s_Temp As String = gf_GetSecuritySettings(60, Session("gs_UserID"), Session("cnGlobal"), True, False)
                '' Modify the user's settings to comply with system general settings
                '' Replace ||0
                s_Temp = s_Temp.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                ' The three Replace calls above turn each empty field into 1; three passes are
                ' needed because Replace does not reuse the "|" it has just written, so "|||"
                ' needs two passes. Then the first and last characters are dropped. Example:
                ' "|1||0|1|1|" becomes "|1|1|0|1|1|" and then "1|1|0|1|1".
                If Left(s_Temp, 1) = "|" Then s_Temp = Mid(s_Temp, 2, s_Temp.Length - 2)
                Dim j As Short = 0
                ' Reads the characters at every even position, one per flag. For "1|1|0|1|1" the
                ' loop visits indexes 0, 2, 4, 6 and 8 and gives S = 1, 1, 0, 1, 1, which denies
                ' only Modify.
                For i_Security = 0 To Len(Trim(s_Temp)) - 1 Step 2
                    ' When the string has more than five fields, j passes 4; the assignment throws
                    ' and is swallowed, so extra fields are ignored.
                    Try
                        S(j) = "1"
                    Catch
                    End Try
                    ' A character that will not convert to Byte leaves the "1" just set, so an
                    ' unreadable field counts as allowed. Only a 0 denies.
                    Try
                        S(j) = CType(s_Temp.Substring(i_Security, 1), Byte)
                    Catch
                    End Try
                    j = j + 1
                Next i_Security

                If S(0) = 0 Then '' Read
                    Session("AllowRead_TransferFunds") = False
                End If
                '' You now have the values translated from the security table into
                '' Usable variables for the rest of your program.
                '' Now you need to set the enabled/disabled property of every control
                '' On the screen
                If Session("AllowRead_TransferFunds") = False Then
                    Me.MaintainScrollPositionOnPostBack = False

                    '' You do not have permission to view this page. ...
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If

                ' S(1) controls adding; fp_New and fp_SetSecurity read the resulting session flag.
                If S(1) = 0 Then
                    Session("AllowAddNew_TransferFunds") = False

                End If
                If S(2) = 0 Then
                    '' Modify Button
                    Session("AllowUpdate_TransferFunds") = False
                End If
                ' The delete flag is read by fp_SetSecurity on every PreRender to hide lnkDelete.
                If S(3) = 0 Then
                    Session("AllowDelete_TransferFunds") = False
                End If

            End If

        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' The control is late-bound, so any object with a Style collection works, and Nothing is
    ''' ignored. The control stays in the rendered page and keeps its server events; only the
    ''' browser display changes.
    ''' </summary>
    Sub fp_SetVisibilityCssStyle(ByVal pObjControl As Object, ByVal pDisplay As Boolean)
        If (pObjControl IsNot Nothing) Then
            If pDisplay = True Then
                pObjControl.Style.Add("display", "inline-block")
                pObjControl.Style.Add("visibility", "visible")
            Else
                pObjControl.Style.Add("display", "none")
                pObjControl.Style.Add("visibility", "hidden")
            End If
        End If
    End Sub
    ''' <summary>
    ''' PreRender runs after every event handler, so the permission-based hiding and the client
    ''' script wiring reflect the final state of the request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        fp_SetSecurity()
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Transfer_Funds.htm','false');return false;")

        ' Typing a "[" clears the box. Otherwise the typed text is matched against the session
        ' list "TransferFundAccountList" through the lookup page, and the chosen account is
        ' written to txtFromAccount and hdnFromAccount. The hidden field is what Page_Load and
        ' fp_Save read.
        txtFromAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';" & _
        "GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','TransferFundAccountList',true,'','txtFromAccount','hdnFromAccount','0',true,'',true);")

        ' Turning off browser autocomplete keeps its suggestions from covering the lstMatch list;
        ' leaving the box hides that list.
        txtFromAccount.Attributes.Add("autocomplete", "off")
        txtFromAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtFromAccount');")
        ' Opens the full account list in divFullList with balances requested, writing the choice
        ' back to txtFromAccount and hdnFromAccount.
        imgListFromAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountTransferFunds&FromPayVB=true&PaymentMethod=2&getBalance=true', 'divFullList', 'txtFromAccount', true,'hdnFromAccount',0,false,true);  ")

        ' Same wiring as the from-account box, but targeting txtToAccount and hdnToAccount.
        txtToAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';" & _
        "GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','TransferFundAccountList',true,'','txtToAccount','hdnToAccount','0',true,'',true);")

        txtToAccount.Attributes.Add("autocomplete", "off")
        txtToAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtToAccount');")
        imgListToAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountTransferFunds&FromPayVB=true&PaymentMethod=2&getBalance=true', 'divFullList', 'txtToAccount', true,'hdnToAccount',0,false,true);  ")

    End Sub
#End Region

    ''' <summary>
    ''' Loads the transferable accounts and keeps them in Session for the lookup scripts. On failure
    ''' the error is logged and the session keeps whatever list it had.
    ''' </summary>
    Public Sub fp_FillcmbThisAcc()
        Dim sSQL As String = ""
        Try
            sSQL = ThisAccountsSQL()

            da_TF = New OleDbDataAdapter(sSQL, CType(Session("cnGlobal"), OleDbConnection))
            ' Fill appends rows to an existing table, so any earlier rows are cleared first to
            ' avoid duplicates.
            If Not ds_TransferFunds.Tables("Accountlist") Is Nothing Then
                ds_TransferFunds.Tables("Accountlist").Clear()
            End If
            da_TF.Fill(ds_TransferFunds, "Accountlist")
            Session("TransferFundAccountList") = ds_TransferFunds.Tables("Accountlist")

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try

    End Sub

    ''' <summary>The active accounts funds can be transferred between (account types 7, 13, 5, 2, 12, 9, 11 and 4).</summary>
    Friend Shared Function ThisAccountsSQL() As String
        ' Returns a single column, ID, made by concatenation. For example, account 1000 named
        ' Operating gives "1000 . Operating | " followed by its account type name.
        Return "SELECT  AccountID + ' . ' + AccountName + ' | ' +  AccountTypeName AS ID" _
                & " FROM AccountList INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID= AccountList.AccountTypeID " _
                & " WHERE AccountList.AccountTypeID IN (7,13,5,2,12,9,11,4) AND IsInActive=0"
    End Function
    ''' <summary>
    ''' Fills the grid with one row per transfer by pairing the debit line (AD1, type 2, the To
    ''' account) with the credit line (AD2, type 20, the From account) of the same transaction,
    ''' joined to the header. A transaction with more than one line of either type produces one row
    ''' per pairing.
    ''' </summary>
    Private Sub fp_FillTFPreviuosGrid()
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT AD1.APTransDetailID AS APTransDetailID ,AD2.APTransDetailID AS APTransDetailID1,AD1.DebitAccountID + ' .  ' + AL1.AccountName AS [To],AD1.TransactionDate,AD1.DebitAccountID,"
            sSQL = sSQL & " AD1.DebitAmount,AD2.CreditAccountID + ' .  ' + AL2.AccountName AS [From],AD2.CreditAccountID,AP.TransactionMemo,AP.APTransactionID"
            ' The nested parentheses around each INNER JOIN are the form Access/Jet requires for
            ' multiple joins; SQL Server also accepts them.
            sSQL = sSQL & " FROM (APTransactionTable AP INNER JOIN ((APTransactionDetails AD1 " _
                        & " INNER JOIN AccountList AL1 ON AD1.DebitAccountID=AL1.AccountID)" _
                        & " INNER JOIN (APTransactionDetails AD2 " _
                        & " INNER JOIN AccountList AL2 ON AD2.CreditAccountID=AL2.AccountID)" _
                        & " ON AD1.APTransactionID=AD2.APTransactionID)" _
                        & " ON  AP.APTransactionID=AD1.APTransactionID)"
            sSQL = sSQL & " WHERE AD1.TransactionType = " & 2 _
                        & " And AD2.TransactionType =" & 20 & ";"
            ' Detaching the data source before refilling keeps the grid from binding to a table
            ' that is being emptied.
            If Not ds_TransferFunds.Tables("PreviousDetails") Is Nothing Then
                ds_TransferFunds.Tables("PreviousDetails").Clear()
                grdPrevTransferFunds.DataSource = Nothing
            End If
            da_TF = New OleDbDataAdapter(sSQL, CType(Session("cnGlobal"), OleDbConnection))
            da_TF.Fill(ds_TransferFunds, "PreviousDetails")
            grdPrevTransferFunds.VirtualItemCount = ds_TransferFunds.Tables("PreviousDetails").Rows.Count
            ' The page size comes from ddRows, so that dropdown must already be filled when this
            ' runs.
            grdPrevTransferFunds.PageSize = CInt(ddRows.SelectedValue)
            Dim i_TotalPages As Short = 0
            If ds_TransferFunds.Tables("PreviousDetails").Rows.Count > 0 Then
                ' i_TotalPages is the last valid page index. With 25 rows and page size 10 it is
                ' floor(24/10) = 2, so a PageIndex of 3 or more is reset to 0. With no rows the
                ' index is left as it was.
                i_TotalPages = Math.Floor((ds_TransferFunds.Tables("PreviousDetails").Rows.Count - 1) / grdPrevTransferFunds.PageSize)
                If grdPrevTransferFunds.PageIndex > i_TotalPages Then
                    grdPrevTransferFunds.PageIndex = 0
                End If
            End If
            ' The table is saved in ViewState so that sorting and the edit handler can work from
            ' it on later postbacks without querying again.
            Me.ViewState("PreviousDetails") = ds_TransferFunds.Tables("PreviousDetails")
            Dim SortedView As DataView = Nothing
            ' A sort saved by the Sorting handler is reapplied, so every refill keeps the user's
            ' chosen order.
            If Not Me.ViewState("SortExpression") Is Nothing Then
                SortedView = ds_TransferFunds.Tables("PreviousDetails").DefaultView
                SortedView.Sort = Me.ViewState("SortExpression").ToString()
                grdPrevTransferFunds.DataSource = SortedView
                grdPrevTransferFunds.DataBind()
            Else
                grdPrevTransferFunds.DataSource = ds_TransferFunds.Tables("PreviousDetails")
                grdPrevTransferFunds.DataBind()
            End If
        Catch ex As Exception
            ' Failures are logged, and the grid keeps the data it was last bound to.
            gp_LogExceptionHandler(ex, False, True)
        End Try

    End Sub
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click

        fp_Save()
    End Sub
    ''' <summary>
    ''' In "New" mode it inserts a header and two detail lines. In "Edit" mode it runs the
    ''' reconciliation check first and then updates the header and both lines. Any exception,
    ''' including a failed CDate or CDbl on the entered date or amount, is logged by the outer
    ''' Catch; statements already executed stay done.
    ''' </summary>
    Private Sub fp_Save()
        ''Variable Declaration
        Dim sSQL As String = ""
        Dim sAPTransactionID As String
        Dim sAPDebitTransactionID As String
        Dim sFromAccount As String
        Dim sToAccount As String
        Dim gTemp As Guid

        Try

            ' A new GUID identifies the header and links both detail lines to it. The hidden
            ' account IDs are trimmed and their quotes doubled before going into the SQL text.
            If hdnMode.Value = "New" Then
                '' Insert the Transaction ID Based on New ID
                '' By creating a New GUID and assigning it 
                sAPTransactionID = Guid.NewGuid.ToString
                hdnFromAccount.Value = hdnFromAccount.Value.Trim
                hdnToAccount.Value = hdnToAccount.Value.Trim
                sFromAccount = hdnFromAccount.Value.Replace("'", "''")
                sToAccount = hdnToAccount.Value.Replace("'", "''")

                '----------------------------------------
                ''------------APTransactionTable----------
                '----------------------------------------
                sSQL = "INSERT INTO APTransactionTable (APTransactionID,TransactionType,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID)"
                ' Provider "SQL" gets quoted dates and ISO timestamps. Any other provider gets
                ' #-delimited dates and gf_GetDecimalDate values for CreatedOn and LastUpdated.
                ' The header has type 2, the entered amount, and the from-account as
                ' ParentAccountID.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sSQL = sSQL & " VALUES ('" & sAPTransactionID & "'," & 2 & ",'" & MakeUSDATE(CDate(txtDate.Text), False) & "','" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "','" & txtMemo.Text.Replace("'", "''") & "','" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "','" & Session("gs_UserID") & "'," & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ",'" & sFromAccount & "')"
                Else
                    sSQL = sSQL & " VALUES ('" & sAPTransactionID & "'," & 2 & ",#" & MakeUSDATE(CDate(txtDate.Text), False) & "#," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",'" & txtMemo.Text.Replace("'", "''") & "'," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",'" & Session("gs_UserID") & "'," & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ",'" & sFromAccount & "')"
                End If
                ' The three inserts run one after another: header, credit line, debit line.
                gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                '----------------------------------------
                ''------------APTransactionDetails----------
                '----------------------------------------
                sSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,CreditAccountID,CreditAmount,LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID)"
                ' Credit line: type 20, with the from-account as both CreditAccountID and
                ' ThisAccountID, the amount as CreditAmount, and its own new GUID.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sSQL = sSQL & " VALUES ('" & Guid.NewGuid.ToString & "', '" & sAPTransactionID & "'," _
                          & "'" & MakeUSDATE(CDate(txtDate.Text), False) & "'," & 20 & ",'" & sFromAccount & "'," _
                          & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ",'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "','" & Session("gs_UserID") & "','" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "','" & sFromAccount & "')"
                Else
                    sSQL = sSQL & " VALUES ('" & Guid.NewGuid.ToString & "', '" & sAPTransactionID & "'," _
                          & "#" & MakeUSDATE(CDate(txtDate.Text), False) & "#," & 20 & ",'" & sFromAccount & "'," _
                          & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & "," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",'" & Session("gs_UserID") & "'," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",'" & sFromAccount & "')"
                End If
                gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                sAPDebitTransactionID = Guid.NewGuid.ToString
                '----------------------------------------
                ''------------APTransactionDetails----------
                '----------------------------------------
                sSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,DebitAccountID,DebitAmount,LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID)"
                ' Debit line: type 2, with the to-account as both DebitAccountID and
                ' ThisAccountID, and the amount as DebitAmount.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sSQL = sSQL & " VALUES ('" & sAPDebitTransactionID & "', '" & sAPTransactionID & "'," _
                          & "'" & MakeUSDATE(CDate(txtDate.Text), False) & "'," & 2 & ",'" & sToAccount & "'," _
                          & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ",'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "','" & Session("gs_UserID") & "','" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "','" & sToAccount & "')"
                Else
                    sSQL = sSQL & " VALUES ('" & sAPDebitTransactionID & "', '" & sAPTransactionID & "'," _
                          & "#" & MakeUSDATE(CDate(txtDate.Text), False) & "#," & 2 & ",'" & sToAccount & "'," _
                          & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & "," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",'" & Session("gs_UserID") & "'," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",'" & sToAccount & "')"
                End If
                gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                WriteToEventLogFile(Session("gs_UserID").ToString, "Transfer Funds", "New", "FROM :" & hdnFromAccount.Value & "-- To  : " & hdnToAccount.Value)
                ' The script block shows the confirmation after the page renders.
                Page.ClientScript.RegisterClientScriptBlock(GetType(TransferFunds), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                ' fp_New clears the form back to New mode and disables the grid; the refill after
                ' it rebinds the grid with the new row.
                fp_New()
                fp_FillTFPreviuosGrid()
                '' Update edited data in database
            ElseIf hdnMode.Value = "Edit" Then
                ' Edit mode relies on hdnAPTransactionID, hdnAPTransDetailID (debit line) and
                ' hdnAPTransDetailID1 (credit line), which the EditRow handler filled from the
                ' selected grid row.
                sFromAccount = hdnFromAccount.Value.Replace("'", "''")
                sToAccount = hdnToAccount.Value.Replace("'", "''")
                Dim ds_table As DataTable
                Dim dc_oCol_APTransactionID As DataColumn
                Dim dc_oCol_APTransDetailID As DataColumn
                Dim dc_oCol_DebitAccountID As DataColumn
                Dim dc_oCol_CreditAccountID As DataColumn
                Dim dc_oCol_DebitAmount As DataColumn
                Dim dc_oCol_CreditAmount As DataColumn
                Dim dc_oCol_ThisAccountID As DataColumn
                Dim dr_oRow As DataRow
                Dim dt_UnreconciledItems As DataTable
                ' Builds an in-memory picture of the two lines as they will look after the edit,
                ' to hand to the reconciliation check.
                ds_table = New DataTable

                dc_oCol_APTransactionID = New DataColumn("APTransactionID", System.Type.GetType("System.String"))
                dc_oCol_APTransDetailID = New DataColumn("APTransDetailID", System.Type.GetType("System.String"))
                dc_oCol_DebitAccountID = New DataColumn("DebitAccountID", System.Type.GetType("System.String"))
                dc_oCol_CreditAccountID = New DataColumn("CreditAccountID", System.Type.GetType("System.String"))
                dc_oCol_DebitAmount = New DataColumn("DebitAmount", System.Type.GetType("System.Double"))
                dc_oCol_CreditAmount = New DataColumn("CreditAmount", System.Type.GetType("System.Double"))
                dc_oCol_ThisAccountID = New DataColumn("ThisAccountID", System.Type.GetType("System.String"))
                ds_table.Columns.Add(dc_oCol_APTransactionID)
                ds_table.Columns.Add(dc_oCol_APTransDetailID)
                ds_table.Columns.Add(dc_oCol_DebitAccountID)
                ds_table.Columns.Add(dc_oCol_CreditAccountID)
                ds_table.Columns.Add(dc_oCol_DebitAmount)
                ds_table.Columns.Add(dc_oCol_CreditAmount)
                ds_table.Columns.Add(dc_oCol_ThisAccountID)
                dr_oRow = ds_table.NewRow
                ' Row 0 is the debit line: the to-account with the entered amount, keyed by
                ' hdnAPTransDetailID.
                dr_oRow.Item("APTransactionID") = hdnAPTransactionID.Value.ToString
                dr_oRow.Item("APTransDetailID") = hdnAPTransDetailID.Value.ToString
                dr_oRow.Item("DebitAccountID") = hdnToAccount.Value
                dr_oRow.Item("CreditAccountID") = DBNull.Value
                dr_oRow.Item("DebitAmount") = gf_ConvertUSNumToGlobalDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text)))
                dr_oRow.Item("CreditAmount") = DBNull.Value
                dr_oRow.Item("ThisAccountID") = hdnToAccount.Value
                ds_table.Rows.Add(dr_oRow)
                ''Insert From Lines for above transaction no
                dr_oRow = ds_table.NewRow
                dr_oRow.Item("APTransactionID") = hdnAPTransactionID.Value.ToString
                ' Row 0 was just given hdnAPTransDetailID, so this test picks hdnAPTransDetailID1,
                ' the credit line's ID from the grid.
                If ds_table.Rows(0).Item("APTransDetailID").ToString = hdnAPTransDetailID.Value.ToString Then
                    dr_oRow.Item("APTransDetailID") = hdnAPTransDetailID1.Value.ToString
                Else
                    dr_oRow.Item("APTransDetailID") = hdnAPTransDetailID.Value.ToString
                End If

                dr_oRow.Item("DebitAccountID") = DBNull.Value
                dr_oRow.Item("CreditAccountID") = hdnFromAccount.Value
                dr_oRow.Item("DebitAmount") = DBNull.Value
                dr_oRow.Item("CreditAmount") = gf_ConvertUSNumToGlobalDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text)))
                dr_oRow.Item("ThisAccountID") = hdnFromAccount.Value
                ds_table.Rows.Add(dr_oRow)

                dt_UnreconciledItems = New DataTable()
                Try
                    ' Recorded before the check so that, when the user confirms, Page_Load can
                    ' replay fp_Save with bCancel set to False.
                    hdnReconcileMode.Value = "Save"
                    dt_UnreconciledItems = gf_CheckAndUpdateSplitEntryRenconciliation(ds_table, bCancel, hdnAPTransactionID.Value.ToString, "Confirmation")
                    ' Page_Load sets bMsgShown to True before replaying; it is reset here once the
                    ' check has run.
                    If System.Web.HttpContext.Current.Session("bMsgShown") = True Then
                        System.Web.HttpContext.Current.Session("bMsgShown") = False
                    End If
                    ' Unreconciled items with bCancel False: each item is passed to
                    ' gp_UpdateReconDiscrepancy with its reconciliation ID, change type, detail ID
                    ' and both amounts. If bCancel is still UseDefault when tested here, neither
                    ' branch runs and the update below goes ahead.
                    If dt_UnreconciledItems.Rows.Count > 0 AndAlso bCancel = TriState.False Then
                        Dim dr As DataRow
                        Dim sRecID As String
                        Dim iChangeType As Integer
                        Dim sAPDetailID As String
                        Dim dNewAmnt As Double
                        Dim dOrigAmt As Double
                        'Undo Reconciliation Changes.
                        For Each dr In dt_UnreconciledItems.Rows
                            sRecID = dr.Item("ReconID").ToString
                            iChangeType = CInt(dr.Item("ChangeType"))
                            sAPDetailID = dr.Item("APDetailID").ToString
                            dNewAmnt = CDbl(dr.Item("NewAmount"))
                            dOrigAmt = CDbl(dr.Item("OriginalAmount"))
                            gp_UpdateReconDiscrepancy(sRecID, iChangeType, sAPDetailID, dNewAmnt, dOrigAmt)
                            dr.Item("OriginalAmount") = dOrigAmt
                            dr.Item("NewAmount") = dNewAmnt
                            dr.Item("ChangeType") = iChangeType
                        Next
                    ElseIf bCancel = TriState.True Then
                        ' The user declined, so nothing is updated.
                        Exit Sub
                    End If
                Catch
                    ' Rethrown to the outer handler, which logs it; the Finally still disposes the
                    ' returned table.
                    Throw
                Finally
                    dt_UnreconciledItems.Dispose()
                End Try

                ' With no rows on the current grid page, the method returns without saving and
                ' without a message.
                If Not grdPrevTransferFunds.Rows.Count = 0 Then
                    ' Both IDs must parse as GUIDs, because they are inserted straight into the
                    ' WHERE clauses below. An edit whose row was not found (IDs cleared by the
                    ' edit handler) returns here.
                    If Not Guid.TryParse(hdnAPTransactionID.Value, gTemp) OrElse Not Guid.TryParse(hdnAPTransDetailID.Value, gTemp) Then Exit Sub
                    ''Update data in DB
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ' For provider "SQL", IDs are compared as '{guid}' strings and timestamps
                        ' are in ISO format.
                        sSQL = "UPDATE APTransactionTable SET TransactionDate='" & MakeUSDATE(CDate(txtDate.Text), False) & "',TransactionMemo='" & txtMemo.Text.Replace("'", "''") & "',LastUpdated='" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
                        sSQL = sSQL & " LastUpdatedBy='" & Session("gs_UserID") & "',ParentAccountID='" & sFromAccount & "',TransactionAmount=" & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & " Where APTransactionID='{" & hdnAPTransactionID.Value & "}'"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                        ' The debit line is updated by its own detail ID, receiving the to-account
                        ' and the amount.
                        sSQL = "UPDATE  APTransactionDetails SET TransactionDate='" & MakeUSDATE(CDate(txtDate.Text), False) & "',DebitAccountID='" & sToAccount & "',ThisAccountID='" & sToAccount & "',"
                        sSQL = sSQL & "DebitAmount=" & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ","
                        sSQL = sSQL & "LastUpdated='" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',LastUpdatedBy='" & Session("gs_UserID") & "'"
                        sSQL = sSQL & " Where APTransDetailID='{" & hdnAPTransDetailID.Value & "}'"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                        ' Every other line of the transaction, meaning every line whose ID is not
                        ' the debit line's, receives the from-account as credit account and the
                        ' amount.
                        sSQL = "UPDATE  APTransactionDetails SET TransactionDate='" & MakeUSDATE(CDate(txtDate.Text), False) & "',CreditAccountID='" & sFromAccount & "',ThisAccountID='" & sFromAccount & "',"
                        sSQL = sSQL & "CreditAmount=" & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ","
                        sSQL = sSQL & "LastUpdated='" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',LastUpdatedBy='" & Session("gs_UserID") & "'"
                        sSQL = sSQL & " Where APTransDetailID<>'{" & hdnAPTransDetailID.Value & "}' and APTransactionID='{" & hdnAPTransactionID.Value & "}'"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                    Else

                        ' The non-SQL branch uses the {guid {...}} literal for IDs, #-delimited
                        ' dates, and gf_GetDecimalDate values for LastUpdated.
                        sSQL = "UPDATE APTransactionTable SET TransactionDate=#" & MakeUSDATE(CDate(txtDate.Text), False) & "#,TransactionMemo='" & txtMemo.Text.Replace("'", "''") & "',LastUpdated=" & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
                        sSQL = sSQL & " LastUpdatedBy='" & Session("gs_UserID") & "',ParentAccountID='" & sFromAccount & "',TransactionAmount=" & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & " Where APTransactionID={guid {" & hdnAPTransactionID.Value & "}}"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                        sSQL = "UPDATE  APTransactionDetails SET TransactionDate=#" & MakeUSDATE(CDate(txtDate.Text), False) & "#,DebitAccountID='" & sToAccount & "',ThisAccountID='" & sToAccount & "',"
                        sSQL = sSQL & "DebitAmount=" & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ","
                        sSQL = sSQL & "LastUpdated=" & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",LastUpdatedBy='" & Session("gs_UserID") & "'"
                        sSQL = sSQL & " Where APTransDetailID={guid {" & hdnAPTransDetailID.Value & "}}"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                        sSQL = "UPDATE  APTransactionDetails SET TransactionDate=#" & MakeUSDATE(CDate(txtDate.Text), False) & "#,CreditAccountID='" & sFromAccount & "',ThisAccountID='" & sFromAccount & "',"
                        sSQL = sSQL & "CreditAmount=" & gf_ConvertNumToUSDecimal(gf_CleanNumber(CDbl(txtTransferAmount.Text))) & ","
                        sSQL = sSQL & "LastUpdated=" & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",LastUpdatedBy='" & Session("gs_UserID") & "'"
                        sSQL = sSQL & " Where APTransDetailID<>{guid {" & hdnAPTransDetailID.Value & "}} and APTransactionID={guid {" & hdnAPTransactionID.Value & "}}"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)
                    End If
                Else
                    Exit Sub
                End If
                ' After an update the form stays in Edit mode with its fields in place; only the
                ' grid is refreshed.
                WriteToEventLogFile(Session("gs_UserID").ToString, "Transfer Funds", "Modify", "FROM :" & hdnFromAccount.Value & "-- To  : " & hdnToAccount.Value)
                Page.ClientScript.RegisterClientScriptBlock(GetType(TransferFunds), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                fp_FillTFPreviuosGrid()

            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try

    End Sub
    ''' <summary>
    ''' A manually bound GridView has to be rebound after its page index changes.
    ''' </summary>
    Private Sub grdPrevTransferFunds_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdPrevTransferFunds.PageIndexChanging
        grdPrevTransferFunds.PageIndex = e.NewPageIndex
        fp_FillTFPreviuosGrid()
    End Sub
    ''' <summary>
    ''' "EditRow" loads one transfer into the form. It finds the grid row whose APTransactionID
    ''' matches the command argument, switching to the page that holds it if needed, and then copies
    ''' the row's date, amount, memo, accounts and detail IDs into the controls.
    ''' </summary>
    Private Sub grdPrevTransferFunds_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdPrevTransferFunds.RowCommand
        Dim grdRow As GridViewRow
        Dim i_Selected As Integer = -1

        If e.CommandName = "EditRow" Then
            hdnMode.Value = "Edit"
            hdnReconcileMode.Value = ""
            hdnAPTransactionID.Value = e.CommandArgument.ToString
            ' Every row on the page is unchecked and unhighlighted first, so at most one row ends
            ' up selected.
            For i As Integer = 0 To grdPrevTransferFunds.Rows.Count - 1
                CType(grdPrevTransferFunds.Rows(i).FindControl("chkSels"), CheckBox).Checked = False
                grdPrevTransferFunds.Rows(i).CssClass = ""
                ''To get Row index of selected value
                If grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text.Trim = hdnAPTransactionID.Value Then
                    i_Selected = i
                End If
            Next
            ' When the row is not on the current page, its position in the stored table (in the
            ' saved sort order) gives the page. For example, position 23 with page size 10 gives
            ' page 23 \ 10 = 2. The grid is refilled on that page and searched again.
            If i_Selected = -1 AndAlso Me.ViewState("PreviousDetails") IsNot Nothing Then
                ''Not on this page (e.g. opened from a register): show the page that holds it
                Dim dv_Prev As New DataView(CType(Me.ViewState("PreviousDetails"), DataTable))
                If Me.ViewState("SortExpression") IsNot Nothing Then dv_Prev.Sort = Me.ViewState("SortExpression").ToString()
                For i As Integer = 0 To dv_Prev.Count - 1
                    If dv_Prev(i).Item("APTransactionID").ToString = hdnAPTransactionID.Value Then
                        grdPrevTransferFunds.PageIndex = i \ grdPrevTransferFunds.PageSize
                        fp_FillTFPreviuosGrid()
                        For j As Integer = 0 To grdPrevTransferFunds.Rows.Count - 1
                            If grdPrevTransferFunds.Rows(j).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text.Trim = hdnAPTransactionID.Value Then i_Selected = j
                        Next
                        Exit For
                    End If
                Next
            End If
            ' Still not found: the detail IDs are cleared. hdnMode is already "Edit", so a later
            ' save stops at the GUID check.
            If i_Selected = -1 Then
                hdnAPTransDetailID.Value = ""
                hdnAPTransDetailID1.Value = ""
                Exit Sub
            End If
            grdRow = grdPrevTransferFunds.Rows(i_Selected)
            ' The values come from the rendered cell text. The memo is HTML-decoded back to plain
            ' text, and the amount cell holds the currency text produced by the RowDataBound
            ' handler.
            txtDate.Text = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "TransactionDate")).Text
            txtTransferAmount.Text = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "DebitAmount")).Text
            txtMemo.Text = gf_CleanedHTMLDecode(grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "TransactionMemo")).Text)
            ' The checked box is what fp_Delete looks for, so editing a row also marks it for
            ' deletion.
            CType(grdRow.FindControl("chkSels"), CheckBox).Checked = True
            grdRow.CssClass = "BQGridNewSelectedRow"

            ' Cells hold "ID .  Name" and are split on ".". For "1000 .  Operating", index 0 gives
            ' the hidden ID "1000" and index 1 gives the displayed "Operating". A name containing
            ' a period keeps only its text before that period.
            If hdnAcctDisplayType.Value = "-1" Then
                txtFromAccount.Text = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "From")).Text.Split(".")(1).Trim
                hdnFromAccount.Value = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "From")).Text.Split(".")(0).Trim
                txtToAccount.Text = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text.Split(".")(1).Trim
                hdnToAccount.Value = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text.Split(".")(0).Trim
            Else
                txtFromAccount.Text = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "From")).Text.Trim
                hdnFromAccount.Value = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "From")).Text.Split(".")(0).Trim
                txtToAccount.Text = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text.Trim
                hdnToAccount.Value = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text.Split(".")(0).Trim
            End If
            If Not hdnFromAccount.Value = "" Then
                txtFromAcctBalance.Text = FormatCurrency(gf_GetBankBalance(hdnFromAccount.Value), gs_DecimalPlaces)
            End If
            If Not hdnToAccount.Value = "" Then
                txtToAcctBalance.Text = FormatCurrency(gf_GetBankBalance(hdnToAccount.Value), gs_DecimalPlaces)
            End If
            ' Per the grid query, APTransDetailID1 is the credit line (AD2) and APTransDetailID is
            ' the debit line (AD1), which is how fp_Save uses them.
            hdnAPTransDetailID1.Value = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransDetailID1")).Text.Trim
            hdnAPTransDetailID.Value = grdRow.Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransDetailID")).Text.Trim

            ' Save appears for an existing transfer only with update permission; Journal appears
            ' because a transaction ID is now set.
            If Session("AllowUpdate_TransferFunds") = True Then
                fp_SetVisibilityCssStyle(lnkSave, True)
            ElseIf Session("AllowUpdate_TransferFunds") = False Then
                fp_SetVisibilityCssStyle(lnkSave, False)
            End If
            fp_SetVisibilityCssStyle(lnkJournal, True)
        End If
    End Sub
    ''' <summary>
    ''' The raw DebitAmount is rounded half away from zero to the session's decimal places and shown
    ''' as currency. For example, 12.345 with 2 places becomes 12.35.
    ''' </summary>
    Private Sub grdPrevTransferFunds_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdPrevTransferFunds.RowDataBound
        Select Case e.Row.RowType

            Case DataControlRowType.DataRow
                e.Row.Cells(gp_GetCellIndex(grdPrevTransferFunds, "DebitAmount")).Text = FormatCurrency(Math.Round(CDec(e.Row.Cells(gp_GetCellIndex(grdPrevTransferFunds, "DebitAmount")).Text), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero), -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        End Select
    End Sub
    ''' <summary>
    ''' Each sort click flips fp_toggle, so the direction alternates between ASC and DESC whatever
    ''' column is clicked. The resulting sort is saved in ViewState for fp_FillTFPreviuosGrid to
    ''' reapply.
    ''' </summary>
    Private Sub grdPrevTransferFunds_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdPrevTransferFunds.Sorting
        fp_toggle = Not fp_toggle
        If Not Me.ViewState("PreviousDetails") Is Nothing Then
            Dim SortedView As DataView = Nothing
            SortedView = CType(Me.ViewState("PreviousDetails"), DataTable).DefaultView
            If e.SortExpression.ToString <> "" Then
                If fp_toggle = True Then
                    SortedView.Sort = e.SortExpression.ToString() + " ASC"
                Else
                    SortedView.Sort = e.SortExpression.ToString() + " DESC"
                End If
            End If
            Me.ViewState("SortExpression") = SortedView.Sort
            grdPrevTransferFunds.DataSource = Nothing
            grdPrevTransferFunds.DataSource = SortedView
            grdPrevTransferFunds.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Leaves New mode without clearing the fields or hdnMode: Save and Cancel are hidden, New and
    ''' Delete shown, and the grid is enabled. fp_SetSecurity may still hide New and Delete at
    ''' PreRender.
    ''' </summary>
    Private Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        fp_SetVisibilityCssStyle(lnkSave, False)
        fp_SetVisibilityCssStyle(lnkCancel, False)
        fp_SetVisibilityCssStyle(lnkNewFT, True)
        fp_SetVisibilityCssStyle(lnkDelete, True)
        grdPrevTransferFunds.Enabled = True
        hdnReconcileMode.Value = ""

    End Sub

    Private Sub lnkNewFT_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNewFT.Click
        fp_New()
    End Sub
    ''' <summary>
    ''' Prints the transferred-funds report from the session ReportsPath with no record selection
    ''' formula, so nothing is filtered here.
    ''' </summary>
    Private Sub lnkPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrint.Click


        Dim sFormulae(0) As String, sValues(0) As String
        Dim sRptPath As String
        sRptPath = Session("ReportsPath") & "\Accounts Payable\Transferred Funds.rpt"
        gp_PrintReportNET("PV", sRptPath, Nothing, 0, sFormulae, sValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

    End Sub
    Private Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        fp_Delete()
    End Sub
    ''' <summary>
    ''' Deletes every checked row on the current grid page. Rows dated on or before the closing date
    ''' are skipped without notice. Each remaining row goes through the reconciliation check before
    ''' its details and header are deleted.
    ''' </summary>
    Private Sub fp_Delete()
        Dim bSelected As Boolean = False
        Dim i As Integer
        Try
            ' The grid is disabled in New mode, so nothing is deleted until lnkCancel_Click or an
            ' edit has enabled it.
            If grdPrevTransferFunds.Enabled = False Then Exit Sub

            For i = 0 To grdPrevTransferFunds.Rows.Count - 1

                If CType(grdPrevTransferFunds.Rows(i).FindControl("chkSels"), CheckBox).Checked = True Then
                    bSelected = True
                    ' The date check needs both values. With a closing date of 12/31, a row dated
                    ' 12/31 is skipped because the test is <=.
                    If Not grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "TransactionDate")).Text = "" AndAlso Not Session("gs_ClosingDate").ToString = "" Then
                        If CDate(grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "TransactionDate")).Text) <= CDate(Session("gs_ClosingDate").ToString) Then
                            Continue For
                        End If
                    End If
                    Dim ds_table As DataTable
                    Dim dc_oCol_APTransactionID As DataColumn
                    Dim dc_oCol_APTransDetailID As DataColumn
                    Dim dc_oCol_DebitAccountID As DataColumn
                    Dim dc_oCol_CreditAccountID As DataColumn
                    Dim dc_oCol_DebitAmount As DataColumn
                    Dim dc_oCol_CreditAmount As DataColumn
                    Dim dc_oCol_ThisAccountID As DataColumn
                    Dim dr_oRow As DataRow
                    Dim dt_UnreconciledItems As DataTable
                    Dim sSQL As String
                    ds_table = New DataTable

                    dc_oCol_APTransactionID = New DataColumn("APTransactionID", System.Type.GetType("System.String"))
                    dc_oCol_APTransDetailID = New DataColumn("APTransDetailID", System.Type.GetType("System.String"))
                    dc_oCol_DebitAccountID = New DataColumn("DebitAccountID", System.Type.GetType("System.String"))
                    dc_oCol_CreditAccountID = New DataColumn("CreditAccountID", System.Type.GetType("System.String"))
                    dc_oCol_DebitAmount = New DataColumn("DebitAmount", System.Type.GetType("System.Double"))
                    dc_oCol_CreditAmount = New DataColumn("CreditAmount", System.Type.GetType("System.Double"))
                    dc_oCol_ThisAccountID = New DataColumn("ThisAccountID", System.Type.GetType("System.String"))
                    ds_table.Columns.Add(dc_oCol_APTransactionID)
                    ds_table.Columns.Add(dc_oCol_APTransDetailID)
                    ds_table.Columns.Add(dc_oCol_DebitAccountID)
                    ds_table.Columns.Add(dc_oCol_CreditAccountID)
                    ds_table.Columns.Add(dc_oCol_DebitAmount)
                    ds_table.Columns.Add(dc_oCol_CreditAmount)
                    ds_table.Columns.Add(dc_oCol_ThisAccountID)
                    ' The check receives only the debit line (the To account and DebitAmount)
                    ' under a fresh GUID as its detail ID.
                    dr_oRow = ds_table.NewRow
                    dr_oRow.Item("APTransactionID") = grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text.ToString
                    dr_oRow.Item("APTransDetailID") = Guid.NewGuid
                    dr_oRow.Item("DebitAccountID") = grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text.Split(".")(0).Trim
                    dr_oRow.Item("CreditAccountID") = DBNull.Value
                    If Session("gs_DataProvider").ToUpper = "SQL" Then
                        dr_oRow.Item("DebitAmount") = gf_ConvertUSNumToGlobalDecimal(gf_CleanNumber(CDbl(grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "DebitAmount")).Text)))
                    Else
                        dr_oRow.Item("DebitAmount") = gf_ConvertUSNumToGlobalDecimal(gf_CleanNumber(CDbl(grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "DebitAmount")).Text)))
                    End If
                    dr_oRow.Item("CreditAmount") = DBNull.Value
                    dr_oRow.Item("ThisAccountID") = grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text.Split(".")(0).Trim
                    ds_table.Rows.Add(dr_oRow)

                    dt_UnreconciledItems = New DataTable()
                    Try
                        ' Recorded so a confirmed prompt makes Page_Load replay fp_Delete.
                        hdnReconcileMode.Value = "Delete"
                        dt_UnreconciledItems = gf_CheckAndUpdateSplitEntryRenconciliation(ds_table, bCancel, grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text.ToString, "Confirmation")
                        If System.Web.HttpContext.Current.Session("bMsgShown") = True Then
                            System.Web.HttpContext.Current.Session("bMsgShown") = False
                        End If
                        ' Same handling as in fp_Save: undo reconciliation changes when bCancel is
                        ' False.
                        If dt_UnreconciledItems.Rows.Count > 0 AndAlso bCancel = TriState.False Then

                            'Undo Reconciliation Changes.
                            Dim dr As DataRow
                            Dim sRecID As String
                            Dim iChangeType As Integer
                            Dim sAPDetailID As String
                            Dim dNewAmnt As Double
                            Dim dOrigAmt As Double
                            For Each dr In dt_UnreconciledItems.Rows
                                sRecID = dr.Item("ReconID").ToString
                                iChangeType = CInt(dr.Item("ChangeType"))
                                sAPDetailID = dr.Item("APDetailID").ToString
                                dNewAmnt = CDbl(dr.Item("NewAmount"))
                                dOrigAmt = CDbl(dr.Item("OriginalAmount"))
                                gp_UpdateReconDiscrepancy(sRecID, iChangeType, sAPDetailID, dNewAmnt, dOrigAmt)
                                dr.Item("OriginalAmount") = dOrigAmt
                                dr.Item("NewAmount") = dNewAmnt
                                dr.Item("ChangeType") = iChangeType
                            Next
                        ElseIf bCancel = TriState.True Then
                            ' Declining leaves the whole method, so later checked rows are not
                            ' processed and fp_New is not called.
                            Exit Sub
                        End If
                    Catch
                        Throw
                    Finally
                        dt_UnreconciledItems.Dispose()
                    End Try


                    ' Detail lines are deleted before their header.
                    sSQL = "DELETE from APTransactionDetails"
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sSQL = sSQL _
                            & " Where APTransactionID='{" & grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text & "}'"
                    Else
                        sSQL = sSQL _
                            & " Where APTransactionID={guid {" & grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text & "}}"
                    End If
                    gf_ExecuteQuery(Session("cnGlobal"), sSQL)

                    sSQL = "DELETE from APTransactionTable"
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sSQL = sSQL _
                            & " Where APTransactionID='{" & grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text & "}'"
                    Else
                        sSQL = sSQL _
                            & " Where APTransactionID={guid {" & grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "APTransactionID")).Text & "}}"
                    End If
                    gf_ExecuteQuery(Session("cnGlobal"), sSQL)
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Transfer Funds", "Delete", "FROM :" & grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "From")).Text & "-- To  : " & grdPrevTransferFunds.Rows(i).Cells(gp_GetCellIndex(grdPrevTransferFunds, "To")).Text)
                End If
            Next i
            ' The alert appears only when no row was checked; rows skipped for the closing date
            ' still count as selected.
            If Not bSelected Then
                ''Nothing is Selected.
                Alert.Show("Nothing is Selected.", "alert", False, "MID", "Information")
                Exit Sub
            End If
            fp_New()
            fp_FillTFPreviuosGrid()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try
    End Sub
    ''' <summary>
    ''' Prints the journal for the transaction in hdnAPTransactionID, which the edit handler sets;
    ''' lnkJournal is shown only after a row is loaded. The ID is wrapped in braces inside the
    ''' selection formula.
    ''' </summary>
    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJournal.Click

        Dim sFormulae(0) As String, sValues(0) As String
        Dim sRptPath As String
        Dim sRecordSelectionFormula As String
        sRptPath = Session("ReportsPath") & "\Accounts Payable\Journal.rpl"
        sRecordSelectionFormula = "{TransactionDetail.AcTransactionID} = '{" & hdnAPTransactionID.Value.ToString & "}'"
        gp_PrintReportNET("PV", sRptPath, sRecordSelectionFormula, 0, sFormulae, sValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

    End Sub

    ''' <summary>
    ''' A new page size can make the old index invalid, so paging restarts at the first page before
    ''' the refill.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        grdPrevTransferFunds.PageIndex = 0
        Call fp_FillTFPreviuosGrid()
    End Sub

End Class
