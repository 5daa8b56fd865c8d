' Records bank deposits on a web page with two tabs: one for building a deposit from undeposited
' payments or typed lines, and one listing saved deposits for editing, deleting and printing. On
' first load the page runs its guard checks and then builds a blank deposit; on postback it
' restores the grid's DataTable from session. fp_AcceptGridData copies what the user typed back
' into that table before any save or row change. fp_FillDataTables must run before fp_SaveDeposit
' or fp_DeleteDeposit, because it creates the four adapters and fills the fds_APDeposit DataSet
' that both of them read and write. A save writes an AP transaction header, a Deposit row, a
' parent AP detail, and one AP detail plus one DepositDetails row for each ticked line.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class MakeDeposits
    Inherits BasePage
    ''' <summary>
    ''' Rows behind gridUnDepositedPayments. Member fields do not survive a postback, so Page_Load
    ''' reads this table back from the session key of the same name, and ff_GetUndepositedPayments
    ''' and fp_AddDepositAccountRow store their results under that key.
    ''' </summary>
    Private fdt_GridDepositsDataSource As DataTable
    ''' <summary>
    ''' Working set filled by fp_FillDataTables with tables named Deposit, DepositDetails,
    ''' APTransactionTable and APTransactionDetails. It is built again on each request and stays
    ''' Nothing until that method runs.
    ''' </summary>
    Private fds_APDeposit As DataSet
    ''' <summary>
    ''' Each adapter serves one table in fds_APDeposit. fp_FillDataTables attaches an
    ''' OleDbCommandBuilder to each one, so the Update calls in fp_SaveDeposit generate their
    ''' INSERT, UPDATE and DELETE commands from the adapter's SELECT text.
    ''' </summary>
    Private fda_APTransactionTable, fda_APTransactionDetail, fda_Deposit, fda_DepositDetails As OleDbDataAdapter
    ''' <summary>
    ''' Holds the answer to the split-entry reconciliation prompt. It is UseDefault until Page_Load
    ''' reads the posted hdnReconciledEntry field, False when that field is 1 and True for any other
    ''' non-empty value. fp_SaveDeposit passes it to the reconciliation helper, and a True value
    ''' makes the save reject all pending changes.
    ''' </summary>
    Private bCancel As TriState = TriState.UseDefault
    ''' <summary>
    ''' Lookup helper created on every load from the session connection, with a database-type flag
    ''' chosen from gs_DataProvider. It supplies the depositor list, and its MaximumRecords limit is
    ''' set only on the first request.
    ''' </summary>
    Private obj_GetDataTable As AJAXEngine.GetDataTables
    ''' <summary>
    ''' Runs the guard checks in order; each failing check writes a message and ends the response.
    ''' On the first request the page builds a new deposit and may open the deposit named in the
    ''' query string. On a postback it restores the grid table and, if needed, resumes a save or
    ''' delete that was waiting for the reconciliation answer.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Items As Object

        ' The session ID stored at login must match the current session, and a mismatch shows the
        ' timeout message. Response.End stops the request, so none of the later checks or loading
        ' run.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            Call mdlGProc.gp_DisplaySessionTimeOutMessage("")
            Response.Write(mdlGProc.gs_SessionExpireMessage)
            Response.End()
        End If

        ' When there is no mode or the mode is HOST, only the edition whose full name is
        ' Enterprise may open the page. Any other mode skips this check.
        If (Session("Mode") = "" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(mdlGProc.gs_ProdFlavorPermissionMessage)
            Response.End()
        End If

        ' Page-level permission flag kept in session; when it is False, the permission message
        ' replaces the whole page.
        If Session("MainSecurity_MakeDeposits") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(mdlGProc.gs_SecurityPermissionMessage)
            Response.End()
        End If

        'Abort process if bank account does not exist
        If gp_CheckBankAccountExists(2, "MakeDeposits") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(mdlGProc.gs_NotExistBankAccountMessage)
            Response.End()
        End If

        mdlWebUI.gp_AddGlobalClientVar(Me.Page)
        ' The provider name picks the helper's database type: JET selects MSAccess and any other
        ' name selects SQL. The queries in this class use the same JET test to choose their GUID
        ' literal syntax.
        If Context.Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
            obj_GetDataTable = New AJAXEngine.GetDataTables(CType(Context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            obj_GetDataTable = New AJAXEngine.GetDataTables(CType(Context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        If Not Page.IsPostBack Then
            ' Stores the culture's short date pattern in lower case for client script, with a
            ' four-digit year cut to two digits. For example, the en-US pattern M/d/yyyy becomes
            ' m/d/yy.
            currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            ' Per-user setting with a default of -1. A value of -1 makes the deposit box show only
            ' the text after the first dot of an 'ID . Name' entry; any other value shows the
            ' whole entry (see fp_NewDeposit, fp_EditDeposit and GetDisplaySettings).
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False)
            Session("AcctDisplayType") = hdnAcctDisplayType.Value

            ' Record limit for helper lookups. It falls back to 10000 when the session holds no
            ' value.
            If Not Context.Session("MaximumRecords") Is Nothing Then
                obj_GetDataTable.MaximumRecords = CInt(Context.Session("MaximumRecords"))
            Else
                obj_GetDataTable.MaximumRecords = 10000
            End If

            ' The account and depositor lists go into session under the keys that the autocomplete
            ' script set up in Page_PreRender and RowDataBound asks for. fp_NewDeposit reads
            ' MakeDepositsAP a few lines later, so this step has to come first.
            Context.Session("MakeDepositsAP") = GetPaymentAccounts("0", hdnAcctDisplayType.Value)
            Context.Session("DepositorsAP") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Depositor, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            ' Sets the Allow*_Deposits session flags before any grid is bound, because
            ' RowDataBound, the footer and fp_SetSecurity read them.
            Call fp_GetSecurity()

            'Add pay method items to combo box
            Call fp_fillPayMethodCombo()
            ' Builds the blank deposit and binds the undeposited payments. It has to follow
            ' fp_fillPayMethodCombo, because every grid row binds its method drop-down from the
            ' ViewState list that method stores.
            Call fp_NewDeposit()
            Call fp_ShowHideControls(True)

            'Multicurrency Account
            gp_fillBankAccount(hdnPayAcctID.Value, -1, False, 0)

            ' Coming from a register with pRegister=true and a non-empty apTransID opens that
            ' saved deposit. The previous-deposits grid is loaded, the row whose APTransactionID
            ' cell equals the ID is ticked, and fp_EditDeposit loads it. If no row matches, the
            ' blank deposit built above stays on screen.
            If Not Request.QueryString("pRegister") Is Nothing Then
                If Request.QueryString("pRegister") = "true" Then
                    If Not Request.QueryString("apTransID") Is Nothing Then
                        If Request.QueryString("apTransID") <> "" Then
                            Call fp_GetPreviousDeposits()

                            ' Items is declared Object, so Cells and FindControl are resolved at
                            ' run time against each GridViewRow.
                            For Each Items In gridPreviousDeposits.Rows
                                If Items.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.Trim() = Request.QueryString("apTransID") Then
                                    CType(Items.FindControl("chkSelected"), CheckBox).Checked = True
                                    Session("CurrentSelectedDepositID") = Items.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.Trim
                                    Call fp_EditDeposit(Session("CurrentSelectedDepositID"))
                                    ' The search stops at the first matching row, so only one
                                    ' deposit is ever opened.
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Else
            ' On a postback the grid table is taken from session. fp_AcceptGridData, the row
            ' commands and fp_SaveDeposit all change this same instance.
            fdt_GridDepositsDataSource = Session("fdt_GridDepositsDataSource")
            ' hdnReconciledEntry comes back after the reconciliation confirmation raised during a
            ' save or delete. A value of 1 means go ahead: the step named in
            ' SplitEntryReconciliation-Source runs again with bCancel False. Any other non-empty
            ' value sets bCancel True, and an empty or missing field changes nothing.
            If Not Request("hdnReconciledEntry") Is Nothing Then
                If Request("hdnReconciledEntry") <> "" Then
                    If Request("hdnReconciledEntry") = "1" Then
                        bCancel = TriState.False
                        ' Marks in session that the reconciliation prompt has already been
                        ' answered.
                        System.Web.HttpContext.Current.Session("bMsgShown") = True
                        If Session("SplitEntryReconciliation-Source") = "SAVE" Then
                            fp_Save()
                        ElseIf Session("SplitEntryReconciliation-Source") = "DELETE" Then
                            ' Repeats the delete for the grid row that fp_DeleteDeposit stored in
                            ' session before the prompt appeared.
                            fp_DeleteDeposit(CType(Session("SelectedRow"), GridViewRow))
                        End If
                    Else
                        bCancel = TriState.True
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reloads the payments not yet deposited, stores them in session and binds them. When there
    ''' are none, fp_AddDepositAccountRow adds a single blank ticked line instead, so the user still
    ''' has a row to type into.
    ''' </summary>
    Private Sub fp_GetUndepositedPayments()
        Dim ldt_DepositTable As DataTable

        ldt_DepositTable = ff_GetUndepositedPayments()
        Session("fdt_GridDepositsDataSource") = ldt_DepositTable
        If ldt_DepositTable.Rows.Count = 0 Then
            Call fp_AddDepositAccountRow()
        Else
            Call fp_BindGrid(ldt_DepositTable, gridUnDepositedPayments)
        End If
    End Sub
    ''' <summary>
    ''' Builds the one-column list of method names used by every row's drop-down. The check entry
    ''' and its E- variant take their text from the CMainCheck session value. The names must match
    ''' those produced by the SQL in ff_GetUndepositedPayments and read by ff_ReturnPayValue,
    ''' because rows select and save their method by its text.
    ''' </summary>
    Private Sub fp_fillPayMethodCombo()
        Dim ldt_PayMethodTable As DataTable
        Dim ldr_PayMethodRow As DataRow
        Try
            ldt_PayMethodTable = New DataTable
            ldt_PayMethodTable.Columns.Add("Method", GetType(System.String))

            'Add the records
            'Check Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = Session("CMainCheck")
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            'Cash Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "Cash"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            'Credit Card Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "Credit Card"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            'Electronic Funds Transfer Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "EFT"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            'Money Order Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "Money Order"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            'Other Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "Other"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            'PayPal Pay Method
            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "PayPal"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "E-" & Session("CMainCheck")
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            ldr_PayMethodRow = ldt_PayMethodTable.NewRow
            ldr_PayMethodRow("Method") = "Wire Transfer"
            ldt_PayMethodTable.Rows.Add(ldr_PayMethodRow)

            ' Kept in ViewState because this method runs only on the first request, while the grid
            ' binds again on many postbacks.
            ViewState("PaymentMethods") = ldt_PayMethodTable
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates the four adapters and fills fds_APDeposit for one deposit, or with empty tables when
    ''' no ID is given. Empty tables still carry the column layout that fp_SaveDeposit needs to add
    ''' new rows. The command builders are attached here, so the adapters can write back later in
    ''' the same request.
    ''' </summary>
    Private Sub fp_FillDataTables(Optional ByVal lsDepositID As String = "")
        Dim lsSql As String = Nothing
        Dim lsChartAccountTransactionID As String = ""
        Dim DepositTransDetail, DepositTransTable, APTransDetail, APTransactionTable As OleDbCommandBuilder
        Try

            fds_APDeposit = New DataSet


            'Deposit Table
            lsSql = "SELECT * FROM Deposit "
            If lsDepositID = "" Then
                ' The condition 1=2 matches no row, so the fill returns only the column layout,
                ' which is what a new deposit needs.
                lsSql &= " WHERE 1=2"
            Else
                lsSql &= " WHERE DepositTransactionID = "
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        ' JET takes a {guid {...}} literal and other providers take a quoted,
                        ' braced string. ff_SqlGuid returns Guid.Empty's text for an ID that does
                        ' not parse, so only GUID-shaped text reaches the query.
                        lsSql &= " {guid {" & ff_SqlGuid(lsDepositID) & "}}"
                    Case Else
                        lsSql &= " '{" & ff_SqlGuid(lsDepositID) & "}'"
                End Select
            End If
            lsSql &= ";"
            fda_Deposit = New OleDbDataAdapter(lsSql, CType(Context.Session("cnGlobal"), OleDbConnection))


            'DepositDetails Table
            lsSql = "SELECT * FROM DepositDetails "
            If lsDepositID = "" Then
                lsSql &= " WHERE 1=2"
            Else
                lsSql &= " WHERE DepositTransactionID = "
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        lsSql &= " {guid {" & ff_SqlGuid(lsDepositID) & "}}"
                    Case Else
                        lsSql &= " '{" & ff_SqlGuid(lsDepositID) & "}'"
                End Select
            End If
            lsSql &= ";"
            fda_DepositDetails = New OleDbDataAdapter(lsSql, CType(Context.Session("cnGlobal"), OleDbConnection))


            'APTransactionTable Table
            lsChartAccountTransactionID = ""
            ' The AP tables are keyed by the deposit's APTransactionID rather than by the deposit
            ' ID, so that ID is read from the Deposit row first.
            If lsDepositID <> "" Then
                lsSql = "SELECT APTransactionID FROM Deposit "
                lsSql &= " WHERE DepositTransactionID = "
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        lsSql &= " {guid {" & ff_SqlGuid(lsDepositID) & "}}"
                    Case Else
                        lsSql &= " '{" & ff_SqlGuid(lsDepositID) & "}'"
                End Select
                lsSql &= ";"
                ' When this returns empty text, the two AP tables below are filled with no rows,
                ' as for a new deposit.
                lsChartAccountTransactionID = gf_ExecuteQueryScalar(lsSql, CType(Context.Session("cnGlobal"), OleDbConnection))
            End If


            lsSql = "SELECT * FROM APTransactionTable "
            If lsChartAccountTransactionID = "" Then
                lsSql &= " WHERE 1=2"
            Else
                lsSql &= " WHERE APTransactionID = "
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        lsSql &= " {guid {" & ff_SqlGuid(lsChartAccountTransactionID) & "}}"
                    Case Else
                        lsSql &= " '{" & ff_SqlGuid(lsChartAccountTransactionID) & "}'"
                End Select
            End If
            lsSql &= ";"
            fda_APTransactionTable = New OleDbDataAdapter(lsSql, CType(Context.Session("cnGlobal"), OleDbConnection))

            'APTransactionDetail Table
            lsSql = "SELECT * FROM APTransactionDetails "
            If lsChartAccountTransactionID = "" Then
                lsSql &= " WHERE 1=2 "
            Else
                lsSql &= " WHERE APTransactionID = "
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        lsSql &= " {guid {" & ff_SqlGuid(lsChartAccountTransactionID) & "}}"
                    Case Else
                        lsSql &= " '{" & ff_SqlGuid(lsChartAccountTransactionID) & "}'"
                End Select
            End If
            lsSql &= ";"
            fda_APTransactionDetail = New OleDbDataAdapter(lsSql, CType(Context.Session("cnGlobal"), OleDbConnection))

            'Fill the datasets
            fda_Deposit.Fill(fds_APDeposit, "Deposit")
            ' Each command builder is attached after its fill. OverwriteChanges makes the
            ' generated UPDATE and DELETE find rows by key alone, so changes others made after the
            ' fill do not block the write.
            DepositTransTable = New OleDbCommandBuilder(fda_Deposit)
            DepositTransTable.ConflictOption = ConflictOption.OverwriteChanges
            fda_DepositDetails.Fill(fds_APDeposit, "DepositDetails")
            DepositTransDetail = New OleDbCommandBuilder(fda_DepositDetails)
            DepositTransDetail.ConflictOption = ConflictOption.OverwriteChanges
            fda_APTransactionTable.Fill(fds_APDeposit, "APTransactionTable")
            APTransactionTable = New OleDbCommandBuilder(fda_APTransactionTable)
            APTransactionTable.ConflictOption = ConflictOption.OverwriteChanges
            fda_APTransactionDetail.Fill(fds_APDeposit, "APTransactionDetails")
            APTransDetail = New OleDbCommandBuilder(fda_APTransactionDetail)
            APTransDetail.ConflictOption = ConflictOption.OverwriteChanges

        Catch ex As Exception
            ' On an error the exception is logged and the method returns normally, without
            ' rethrowing.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' With no ID, returns every payment that no deposit line refers to, that has no AP
    ''' transaction, is not legacy and has a listed method code; these rows come unticked (SEL 0)
    ''' from the undeposited funds account. With an ID, returns the lines of that saved deposit,
    ''' ticked (SEL 1). Both shapes share column names, so one grid and fp_SaveDeposit handle
    ''' either. The result is also kept in fdt_GridDepositsDataSource.
    ''' </summary>
    Private Function ff_GetUndepositedPayments(Optional ByVal lsDepositID As String = "") As DataTable
        Dim lsSql As String
        Try
            lsSql = ""
            If lsDepositID = "" Then
                ' FromAccount is the undeposited funds account ID written in as a quoted constant;
                ' ff_SqlText doubles any single quote in it.
                lsSql = "SELECT 0 AS SEL, " &
                "Payment.ClientID AS DepositorID," & "'" & ff_SqlText(System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")) & "' AS FromAccount, " &
                "PayMemo, " &
                "Payment.PayRef AS [Pay Ref],"
                ' Numeric method codes become the same names the drop-down offers; for example,
                ' code 7 becomes 'Credit Card'. JET uses nested IIF, and other providers use CASE.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSql = lsSql & "IIF(PayMethod='1','Check', IIF(PayMethod='2','Cash', " &
                    "IIF(PayMethod='7','Credit Card', " &
                     "IIF(PayMethod='8','EFT', " &
                "IIF(PayMethod='9','Money Order', " &
                     "IIF(PayMethod='5','Other',IIF(PayMethod='12','PayPal',IIF(PayMethod='13','E-" & ff_SqlText(Session("CMainCheck")) & "',IIF(PayMethod='14','Wire Transfer',IIF( PayMethod='5','Other','')      )  )     ))))))) AS [Pay Method],"
                Else
                    lsSql = lsSql & "CASE PayMethod WHEN 1 THEN '" & ff_SqlText(Session("CMainCheck")) & "' WHEN 2 THEN 'Cash' WHEN 7 THEN 'Credit Card' WHEN 8 THEN 'EFT'" &
                    " WHEN 9 THEN 'Money Order' WHEN 5 THEN 'Other' WHEN 12 THEN 'PayPal' WHEN 13 THEN 'E-" & ff_SqlText(Session("CMainCheck")) & "' WHEN 14 THEN 'Wire Transfer' ELSE '' END AS [Pay Method],"
                End If
                ' Payments always get DepositorType 2, the code that RowDataBound shows with the
                ' client icon and that fp_AcceptGridData writes for CLIENT. An empty
                ' APTransDetailID makes fp_SaveDeposit create new AP rows for these lines.
                lsSql &= " PayAmt AS PayAmt," &
                 "Payment.PayID, " &
                 "DepositTransactionID, DepositDetailTransactionID," &
                 2 & " AS DepositorType, '' AS APTransDetailID "
                lsSql &= ",PayDate "
                ' The LEFT JOIN with DepositDetails.PayID IS NULL keeps only payments that no
                ' deposit line points to yet.
                lsSql &= " FROM Payment LEFT JOIN DepositDetails ON Payment.PayID = DepositDetails.PayID " &
                     " WHERE DepositDetails.PayID IS NULL " &
                     " AND Payment.PayMethod IN ('1','2','7','8','9','5','12','13','14') AND (Payment.IsLegacy IS NULL OR Payment.IsLegacy=0) " &
                     " AND Payment.APTransactionID IS NULL "
                'deposit of the entire batch
            Else
                ' Loading a saved deposit returns only the lines whose AP detail has
                ' TransactionType 3. Payment is joined with LEFT JOIN, so lines with no payment,
                ' such as typed lines, still appear.
                lsSql = "SELECT 1 AS SEL, " &
                "DepositorID, " &
                "DepositFromAccountID AS FromAccount, " &
                "DepositDetails.TransactionMemo AS PayMemo, DepositDetails.PayRef AS [Pay Ref],"

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSql = lsSql & "IIF(DepositDetails.PaymentMethod='1','" & ff_SqlText(Session("CMainCheck")) & "', IIF(DepositDetails.PaymentMethod='2','Cash', " &
                      "IIF(DepositDetails.PaymentMethod='7','Credit Card', " &
                      "IIF(DepositDetails.PaymentMethod='8','EFT', " &
                "IIF(DepositDetails.PaymentMethod='9','Money Order', " &
                "IIF(DepositDetails.PaymentMethod='5','Other',IIF(DepositDetails.PaymentMethod='12','PayPal',IIF(PaymentMethod='13','E-" & ff_SqlText(Session("CMainCheck")) & "',IIF(DepositDetails.PaymentMethod='14','Wire Transfer',IIF( DepositDetails.PaymentMethod='5','Other','')      )  )     ))))))) AS [Pay Method],"
                Else
                    lsSql = lsSql & "CASE DepositDetails.PaymentMethod WHEN 1 THEN '" & ff_SqlText(Session("CMainCheck")) & "' WHEN 2 THEN 'Cash' WHEN 7 THEN 'Credit Card' WHEN 8 THEN 'EFT'" &
                    " WHEN 9 THEN 'Money Order' WHEN 5 THEN 'Other' WHEN 12 THEN 'PayPal' WHEN 13 THEN 'E-" & ff_SqlText(Session("CMainCheck")) & "' WHEN 14 THEN 'Wire Transfer' ELSE '' END AS [Pay Method],"
                End If

                lsSql &= " Amount AS PayAmt, " &
                 "DepositDetails.PayID, " &
                 "DepositDetails.DepositTransactionID, " &
                 "DepositDetailTransactionID, " &
                 "DepositorType, " &
                 "DepositDetails.APTransDetailID "
                lsSql &= ",PayDate "
                lsSql &= " FROM " &
                 " (DepositDetails INNER JOIN APTransactionDetails " &
                 " ON DepositDetails.APTransDetailID = APTransactionDetails.APTransDetailID) LEFT JOIN Payment ON Payment.PayId=DepositDetails.PayID "
                lsSql &= " WHERE APTransactionDetails.TransactionType = " & 3 &
                     "  AND DepositDetails.DepositTransactionID = "

                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        lsSql &= " {guid {" & ff_SqlGuid(lsDepositID) & "}}"
                    Case Else
                        lsSql &= " '{" & ff_SqlGuid(lsDepositID) & "}'"
                End Select
            End If
            lsSql &= ";"
            ' Stored in the field as well, so fp_AcceptGridData and fp_AddDepositAccountRow see
            ' the new rows in the same request.
            fdt_GridDepositsDataSource = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSql, True)
            Return fdt_GridDepositsDataSource
        Catch ex As Exception
            ' After an error the function logs it and returns Nothing.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Function

    ''' <summary>
    ''' Lists every saved deposit with its reference and target account details and binds it with
    ''' the optional sort. It then sets the mode to EDIT, which turns on the print links in
    ''' fp_ShowHideControls. The inner joins leave out deposits whose AP transaction or account row
    ''' is missing.
    ''' </summary>
    Private Function fp_GetPreviousDeposits(Optional ByVal pSortexpression As String = "")
        Dim ldt_DepositTable As DataTable
        Dim lsSql As String = ""

        ' DepositAccountID is built as 'ID . Name'. CardNumber and AccountID are the columns
        ' fp_Print reads to build the routing text for the deposit slip.
        lsSql = "SELECT D.*,D.DepositToAccountID + ' . ' + AL.AccountName AS DepositAccountID,A.Ref AS [Reference Number],AL.CardNumber,AL.AccountID FROM "
        lsSql &= "  (Deposit D INNER JOIN APTransactionTable A ON A.APTransactionID=D.APTransactionID)  INNER JOIN AccountList AL ON AL.AccountID=D.DepositToAccountID;"
        ldt_DepositTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), lsSql, True)
        Call fp_BindGrid(ldt_DepositTable, gridPreviousDeposits, pSortexpression)
        ViewState("DepositMode") = "EDIT"
    End Function

    ''' <summary>
    ''' Appends a blank, ticked line to the grid. An empty table is cloned for its columns, and a
    ''' non-empty one is copied with its rows. The new table is stored in session, which Page_Load
    ''' reads back on the next postback; the field itself still points to the earlier table.
    ''' </summary>
    Private Sub fp_AddDepositAccountRow()
        Dim ldt_DepositTable As New DataTable
        Dim ldr_NewRow As DataRow
        ldr_NewRow = Nothing
        ' Copies the visible grid edits into the table first, without removing blank lines, so the
        ' copy made below keeps what the user typed.
        Call fp_AcceptGridData(False)

        If fdt_GridDepositsDataSource.Rows.Count = 0 Then
            ldt_DepositTable = fdt_GridDepositsDataSource.Clone
        Else
            ldt_DepositTable = fdt_GridDepositsDataSource.Copy
        End If

        ldr_NewRow = ldt_DepositTable.NewRow
        ldr_NewRow("SEL") = 1
        ldr_NewRow("DepositorID") = ""
        ldr_NewRow("FromAccount") = ""
        ldr_NewRow("Pay Method") = ""
        ldr_NewRow("PayAmt") = 0
        ldr_NewRow("PayMemo") = ""
        ldr_NewRow("Pay Ref") = ""

        ' Guid.Empty marks a line typed in rather than taken from a payment. fp_SaveDeposit
        ' credits such a line to its own FromAccount instead of the undeposited funds account.
        ldr_NewRow("PayID") = System.Guid.Empty
        ldr_NewRow("DepositTransactionID") = System.Guid.Empty
        ldr_NewRow("DepositDetailTransactionID") = System.Guid.Empty
        ldr_NewRow("APTransDetailID") = System.Guid.Empty

        ldr_NewRow("PayDate") = System.DateTime.Now

        ldt_DepositTable.Rows.Add(ldr_NewRow)
        Session("fdt_GridDepositsDataSource") = ldt_DepositTable
        Call fp_BindGrid(ldt_DepositTable, gridUnDepositedPayments)
    End Sub

    ''' <summary>
    ''' Checks the header fields, then writes the ticked grid lines into the four tables of
    ''' fds_APDeposit and sends them through the adapters. fp_FillDataTables must already have run
    ''' for the same deposit, because existing rows are found by key in those tables and reused,
    ''' while missing ones are created with new GUIDs. Each failed check shows an alert and returns
    ''' before anything is written.
    ''' </summary>
    Private Sub fp_SaveDeposit()
        Dim lsChartAccID, lsAPTransactionID, lsAPDetailId, lsDepositDetailID As String
        Dim ldr_DeletedRows As DataRow()
        Dim ldr_SelectedDepositDetail As DataRow()
        Dim ldr_APDetail As DataRow()
        Dim liRecordCount As Int32
        Dim ldr_APTransactionTable, ldr_AddedAPTransactionDetails As DataRow
        Dim deletedRow As DataRow
        Dim ldt_TableRenconciledEntries As DataTable
        Dim ldt_DepositTable As DataTable

        Try
            ' An empty grid means there is nothing to deposit.
            If gridUnDepositedPayments.Rows.Count = 0 Then
                Alert.Show("Blank transaction cannot be recorded.", "alert", False, "MID", "Information")
                Return
            End If

            ' Check if deposit account is specified
            If txtDepositTo.Text = "" Then
                Alert.Show("Please specify account for which you want to deposit funds.", "alert", False, "MID", "Information")
                Return
            End If

            ' Check if date is specified
            If txtDate.Text = "" OrElse Not IsDate(txtDate.Text) Then
                Alert.Show("Please specify date before fund deposit.", "alert", False, "MID", "Information")
                Return
            End If

            ' The test uses <=, so a deposit dated on the closing date itself is refused as well
            ' as any earlier date. With no closing date set, the check is skipped.
            If txtDate.Text.ToString() <> "" AndAlso Session("gs_ClosingDate").ToString <> "" Then
                If CDate(txtDate.Text) <= CDate(Session("gs_ClosingDate")) Then
                    Alert.Show("Transaction date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
                    Return
                End If
            End If

            'To check whether account is inactive
            If gf_IsAccountInactive(hdnPayAcctID.Value) Then
                ' An inactive target account gets the same message as a missing one.
                Alert.Show("Please specify account for which you want to deposit funds.", "alert", False, "MID", "Information")
                Return
            End If

            ldt_DepositTable = New DataTable

            'Routine to remove all deleted rows from the database
            ldr_DeletedRows = fdt_GridDepositsDataSource.Select(Nothing, Nothing, DataViewRowState.Deleted)
            ' Lines removed with the grid's delete command are still in the table in Deleted
            ' state. Their stored IDs find the matching DepositDetails and APTransactionDetails
            ' rows, which are marked for deletion. The original version is read because a deleted
            ' row has no current values. If a match is missing, indexing (0) throws, and the inner
            ' Catch logs it and skips the remaining deleted lines.
            If ldr_DeletedRows.Length > 0 Then
                Try
                    For Each deletedRow In ldr_DeletedRows
                        If String.Concat(deletedRow("DepositDetailTransactionID", DataRowVersion.Original).ToString(), "") <> "" Then
                            ldr_AddedAPTransactionDetails = fds_APDeposit.Tables("DepositDetails").Select("DepositDetailTransactionID = '" & deletedRow("DepositDetailTransactionID", DataRowVersion.Original).ToString() & "'")(0)
                            ldr_AddedAPTransactionDetails.Delete()
                        End If
                        If String.Concat(deletedRow("APTransDetailID", DataRowVersion.Original).ToString(), "") <> "" Then
                            ldr_AddedAPTransactionDetails = fds_APDeposit.Tables("APTransactionDetails").Select("APTransDetailID = '" & deletedRow("APTransDetailID", DataRowVersion.Original).ToString() & "'")(0)
                            ldr_AddedAPTransactionDetails.Delete()
                        End If
                    Next
                    ' This has to follow the loop, because fp_AcceptGridData returns early while
                    ' any deleted row remains in the table.
                    fdt_GridDepositsDataSource.AcceptChanges()
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                End Try
            End If

            ' Updating the deposit total label
            Call fp_AcceptGridData(True)
            ' The total covers ticked lines only. Compute returns DBNull when no row has SEL=1,
            ' which becomes empty text and shows as zero. For example, ticked lines of 100 and
            ' 50.25 give 150.25, shown as currency.
            If fdt_GridDepositsDataSource.Compute("SUM(PayAmt)", "SEL=1") & "" = "" Then
                lblDepositTotal.Text = FormatCurrency("0", gs_DecimalPlaces)
            Else
                lblDepositTotal.Text = CDbl(fdt_GridDepositsDataSource.Compute("SUM(PayAmt)", "SEL=1") & "").ToString("c")
            End If


            ldt_DepositTable = fdt_GridDepositsDataSource
            ' SEL <> 0 picks the ticked lines. When none are ticked, the whole save below is
            ' skipped and no message is shown.
            ldr_SelectedDepositDetail = ldt_DepositTable.Select("SEL <> 0")

            If ldr_SelectedDepositDetail.Length > 0 Then
                ' Unticked lines of a loaded deposit are removed from it.
                For Each deletedRow In ldt_DepositTable.Select("SEL = 0")
                    ' Each unticked line that has stored IDs removes its matching DepositDetails
                    ' and APTransactionDetails rows. A line that matches no row changes nothing.
                    If String.Concat(deletedRow("DepositDetailTransactionID").ToString(), "") <> "" Then
                        For Each ldr_AddedAPTransactionDetails In fds_APDeposit.Tables("DepositDetails").Select("DepositDetailTransactionID = '" & deletedRow("DepositDetailTransactionID").ToString() & "'")
                            ldr_AddedAPTransactionDetails.Delete()
                        Next
                    End If
                    If String.Concat(deletedRow("APTransDetailID").ToString(), "") <> "" Then
                        For Each ldr_AddedAPTransactionDetails In fds_APDeposit.Tables("APTransactionDetails").Select("APTransDetailID = '" & deletedRow("APTransDetailID").ToString() & "'")
                            ldr_AddedAPTransactionDetails.Delete()
                        Next
                    End If
                Next

                If Not String.IsNullOrWhiteSpace(txtDepositTo.Text) Then
                    ' hdnPayAcctID may hold 'ID |. rest', and only the part before that separator
                    ' is used as the account ID.
                    lsChartAccID = Split(hdnPayAcctID.Value, " |. ")(0)
                End If

                ' A new GUID is made first and then replaced by the loaded header's ID when
                ' editing, so every row written below links to the same AP transaction.
                lsAPTransactionID = System.Guid.NewGuid.ToString()
                If fds_APDeposit.Tables("APTransactionTable").Rows.Count > 0 Then
                    ldr_APTransactionTable = fds_APDeposit.Tables("APTransactionTable").Rows(0)
                    lsAPTransactionID = ldr_APTransactionTable("APTransactionID").ToString()
                    ldr_APTransactionTable.BeginEdit()
                Else
                    ldr_APTransactionTable = fds_APDeposit.Tables("APTransactionTable").NewRow
                    ldr_APTransactionTable.BeginEdit()
                    ldr_APTransactionTable("APTransactionID") = lsAPTransactionID
                    ldr_APTransactionTable("TransactionType") = TransactionType.Deposit
                    ldr_APTransactionTable("CreatedOn") = Date.UtcNow
                End If


                ldr_APTransactionTable("Ref") = txtReference.Text
                ldr_APTransactionTable("TransactionDate") = CStr(txtDate.Text)
                ldr_APTransactionTable("TransactionMemo") = CStr(txtMemo.Text)
                ldr_APTransactionTable("LastUpdated") = Date.UtcNow
                ldr_APTransactionTable("LastUpdatedBy") = Session("gs_UserID")
                ldr_APTransactionTable("ParentAccountID") = lsChartAccID
                ' CDbl reads the currency-formatted label text set from the grid total above. The
                ' same value is used for the parent debit and the Deposit total.
                ldr_APTransactionTable("TransactionAmount") = CDbl(lblDepositTotal.Text)
                ldr_APTransactionTable.EndEdit()
                ' A row from NewRow stays Detached until it is added. Loaded rows are Unchanged or
                ' Modified, so only new rows are added to the table here.
                If ldr_APTransactionTable.RowState = DataRowState.Added Or ldr_APTransactionTable.RowState = DataRowState.Detached Then
                    fds_APDeposit.Tables("APTransactionTable").Rows.Add(ldr_APTransactionTable)
                End If

                'Update APDetail table
                ldr_APTransactionTable = Nothing
                If fds_APDeposit.Tables("APTransactionDetails").Rows.Count > 0 Then
                    ' When editing, the existing parent line is the AP detail with TransactionType
                    ' 20; a new deposit creates it as JRNL_PARENT_ENTRY. It carries the deposit
                    ' total as a debit to the deposit account, the same amount as the sum of the
                    ' line credits written below.
                    ldr_APTransactionTable = fds_APDeposit.Tables("APTransactionDetails").Select("TransactionType = " & 20)(0)
                    ldr_APTransactionTable.BeginEdit()
                Else
                    ldr_APTransactionTable = fds_APDeposit.Tables("APTransactionDetails").NewRow
                    ldr_APTransactionTable.BeginEdit()
                    ldr_APTransactionTable("APTransDetailID") = System.Guid.NewGuid.ToString()
                    ldr_APTransactionTable("APTransactionID") = lsAPTransactionID
                    ldr_APTransactionTable("CreatedOn") = Date.UtcNow
                    ldr_APTransactionTable("TransactionType") = TransactionType.JRNL_PARENT_ENTRY
                End If

                ldr_APTransactionTable("TransactionDate") = CStr(txtDate.Text)
                ldr_APTransactionTable("DebitAccountID") = lsChartAccID
                ldr_APTransactionTable("ThisAccountID") = lsChartAccID
                ldr_APTransactionTable("DebitAmount") = CDbl(lblDepositTotal.Text)
                ldr_APTransactionTable("LastUpdated") = Date.UtcNow
                ldr_APTransactionTable("LastUpdatedBy") = Session("gs_UserID")
                ldr_APTransactionTable("Ref") = txtReference.Text

                ldr_APTransactionTable.EndEdit()
                If ldr_APTransactionTable.RowState = DataRowState.Added Or ldr_APTransactionTable.RowState = DataRowState.Detached Then
                    fds_APDeposit.Tables("APTransactionDetails").Rows.Add(ldr_APTransactionTable)
                End If

                ' Holds the Deposit row's DepositTransactionID: a new GUID, or the loaded
                ' deposit's ID when editing. New DepositDetails rows point to it.
                lsDepositDetailID = System.Guid.NewGuid.ToString()

                ldr_APTransactionTable = Nothing
                If fds_APDeposit.Tables("Deposit").Rows.Count > 0 Then
                    ldr_APTransactionTable = fds_APDeposit.Tables("Deposit").Rows(0)
                    lsDepositDetailID = ldr_APTransactionTable("DepositTransactionID").ToString()
                    ldr_APTransactionTable.BeginEdit()
                Else
                    ldr_APTransactionTable = fds_APDeposit.Tables("Deposit").NewRow
                    ldr_APTransactionTable.BeginEdit()
                    ldr_APTransactionTable("DepositTransactionID") = lsDepositDetailID
                    ldr_APTransactionTable("APTransactionID") = lsAPTransactionID
                    ldr_APTransactionTable("CreatedOn") = Date.UtcNow
                End If


                ldr_APTransactionTable("TransactionDate") = CStr(txtDate.Text)
                ldr_APTransactionTable("DepositToAccountID") = lsChartAccID
                ldr_APTransactionTable("TransactionMemo") = CStr(txtMemo.Text)
                ldr_APTransactionTable("DepositTotal") = CDbl(lblDepositTotal.Text)
                ldr_APTransactionTable("LastUpdated") = Date.UtcNow
                ldr_APTransactionTable("LastUpdatedBy") = Session("gs_UserID")
                ldr_APTransactionTable.EndEdit()
                If ldr_APTransactionTable.RowState = DataRowState.Added Or ldr_APTransactionTable.RowState = DataRowState.Detached Then
                    fds_APDeposit.Tables("Deposit").Rows.Add(ldr_APTransactionTable)
                End If

                ' Each ticked line gets one AP detail and one DepositDetails row. An existing line
                ' reuses the rows found by its stored IDs. Otherwise new rows are created, and the
                ' new DepositDetails row stores the new AP detail's ID so a later edit can find
                ' the pair.
                For liRecordCount = 0 To ldr_SelectedDepositDetail.Length - 1

                    lsAPDetailId = System.Guid.NewGuid.ToString()

                    ldr_APTransactionTable = Nothing
                    ldr_APDetail = Nothing
                    ' Payment lines from the undeposited query carry an empty APTransDetailID, so
                    ' they always get new AP rows.
                    If String.Concat(ldr_SelectedDepositDetail(liRecordCount)("APTransDetailID").ToString(), "") <> "" Then
                        ldr_APDetail = fds_APDeposit.Tables("APTransactionDetails").Select("APTransDetailID = '" & ldr_SelectedDepositDetail(liRecordCount)("APTransDetailID").ToString() & "'")
                    End If
                    If Not ldr_APDetail Is Nothing AndAlso ldr_APDetail.Length > 0 Then
                        ldr_APTransactionTable = ldr_APDetail(0)
                        ldr_APTransactionTable.BeginEdit()
                    Else
                        ldr_APTransactionTable = fds_APDeposit.Tables("APTransactionDetails").NewRow
                        ldr_APTransactionTable.BeginEdit()
                        ldr_APTransactionTable("APTransDetailID") = lsAPDetailId
                        ldr_APTransactionTable("APTransactionID") = lsAPTransactionID
                        ldr_APTransactionTable("CreatedOn") = Date.UtcNow
                        ldr_APTransactionTable("TransactionType") = TransactionType.Deposit
                    End If

                    ''Asset Account
                    If ldr_SelectedDepositDetail(liRecordCount)("PayID").ToString <> "" Then
                        ' A line with a real PayID is credited to the undeposited funds account. A
                        ' typed line with Guid.Empty, or a line with no PayID, is credited to its
                        ' own FromAccount.
                        Select Case ldr_SelectedDepositDetail(liRecordCount)("PayID").ToString
                            Case System.Guid.Empty.ToString
                                ldr_APTransactionTable("CreditAccountID") = ldr_SelectedDepositDetail(liRecordCount)("FromAccount")
                                ldr_APTransactionTable("ThisAccountID") = ldr_SelectedDepositDetail(liRecordCount)("FromAccount")
                            Case Else
                                ldr_APTransactionTable("CreditAccountID") = System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")
                                ldr_APTransactionTable("ThisAccountID") = System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")
                        End Select
                    Else
                        ldr_APTransactionTable("CreditAccountID") = ldr_SelectedDepositDetail(liRecordCount)("FromAccount")
                        ldr_APTransactionTable("ThisAccountID") = ldr_SelectedDepositDetail(liRecordCount)("FromAccount")
                    End If

                    ldr_APTransactionTable("TransactionDate") = CStr(txtDate.Text)
                    ldr_APTransactionTable("CreditAmount") = ldr_SelectedDepositDetail(liRecordCount)("PayAmt")
                    ldr_APTransactionTable("LastUpdated") = Date.UtcNow
                    ldr_APTransactionTable("LastUpdatedBy") = Session("gs_UserID")
                    ldr_APTransactionTable("Ref") = txtReference.Text
                    ldr_APTransactionTable.EndEdit()
                    If ldr_APTransactionTable.RowState = DataRowState.Added Or ldr_APTransactionTable.RowState = DataRowState.Detached Then
                        fds_APDeposit.Tables("APTransactionDetails").Rows.Add(ldr_APTransactionTable)
                    End If

                    ''Update DepositDetail table
                    ldr_APTransactionTable = Nothing
                    ldr_APDetail = Nothing

                    ' Looks up the deposit line by the grid line's DepositDetailTransactionID. A
                    ' line with no matching row gets a new one linked to the Deposit row and the
                    ' AP detail above.
                    ldr_APDetail = fds_APDeposit.Tables("DepositDetails").Select("DepositDetailTransactionID = '" & ldr_SelectedDepositDetail(liRecordCount)("DepositDetailTransactionID").ToString() & "'")
                    If ldr_APDetail.Length > 0 Then
                        ldr_APTransactionTable = ldr_APDetail(0)
                        ldr_APTransactionTable.BeginEdit()
                    Else
                        ldr_APTransactionTable = fds_APDeposit.Tables("DepositDetails").NewRow
                        ldr_APTransactionTable.BeginEdit()
                        ldr_APTransactionTable("DepositDetailTransactionID") = System.Guid.NewGuid.ToString()
                        ldr_APTransactionTable("DepositTransactionID") = lsDepositDetailID
                        ldr_APTransactionTable("CreatedOn") = Date.UtcNow
                        ldr_APTransactionTable("APTransDetailID") = lsAPDetailId
                    End If

                    ldr_APTransactionTable("TransactionDate") = CStr(txtDate.Text)
                    ldr_APTransactionTable("DepositFromAccountID") = ldr_SelectedDepositDetail(liRecordCount)("FromAccount")
                    ' Stores the numeric code for the selected method name. A name outside the
                    ' list stores DBNull.
                    ldr_APTransactionTable("PaymentMethod") = ff_ReturnPayValue(ldr_SelectedDepositDetail(liRecordCount)("Pay Method") & "")
                    ldr_APTransactionTable("PayRef") = ldr_SelectedDepositDetail(liRecordCount)("Pay Ref")
                    ldr_APTransactionTable("Amount") = ldr_SelectedDepositDetail(liRecordCount)("PayAmt")
                    ldr_APTransactionTable("DepositorID") = ldr_SelectedDepositDetail(liRecordCount)("DepositorID")
                    ldr_APTransactionTable("DepositorType") = ldr_SelectedDepositDetail(liRecordCount)("DepositorType")
                    ldr_APTransactionTable("TransactionMemo") = DBNull.Value
                    ldr_APTransactionTable("LastUpdated") = Date.UtcNow
                    ldr_APTransactionTable("LastUpdatedBy") = Session("gs_UserID")
                    ldr_APTransactionTable("PayID") = ldr_SelectedDepositDetail(liRecordCount)("PayID")

                    ldr_APTransactionTable.EndEdit()
                    If ldr_APTransactionTable.RowState = DataRowState.Added Or ldr_APTransactionTable.RowState = DataRowState.Detached Then
                        fds_APDeposit.Tables("DepositDetails").Rows.Add(ldr_APTransactionTable)
                    End If
                Next

                ldt_TableRenconciledEntries = New DataTable
                Try
                    ' Runs only when an existing AP transaction changes. The reconciliation helper
                    ' compares the AP detail changes with reconciled entries. When entries are
                    ' returned and bCancel is False, each discrepancy is recorded; when bCancel is
                    ' True, every pending change is rejected and nothing is written. The source
                    ' flag tells Page_Load to call fp_Save again once the user answers.
                    If fds_APDeposit.Tables("APTransactionTable").Rows(0).RowState <> DataRowState.Added Then
                        ldt_TableRenconciledEntries = gf_CheckAndUpdateSplitEntryRenconciliation(fds_APDeposit.Tables("APTransactionDetails"), bCancel, lsAPTransactionID, "Confirmation")
                        Session("SplitEntryReconciliation-Source") = "SAVE"
                        If ldt_TableRenconciledEntries.Rows.Count > 0 AndAlso bCancel = TriState.False Then
                            For Each rowEntry As DataRow In ldt_TableRenconciledEntries.Rows
                                gp_UpdateReconDiscrepancy(rowEntry("ReconID").ToString(), rowEntry("ChangeType"), rowEntry("APDetailID").ToString(), rowEntry("NewAmount"), rowEntry("OriginalAmount"))
                            Next

                        ElseIf bCancel = TriState.True Then
                            fds_APDeposit.RejectChanges()
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception

                Finally
                    ' Finally disposes the helper's table even when the empty Catch has swallowed
                    ' an error, and the save then goes on to the adapters.
                    ldt_TableRenconciledEntries.Dispose()
                End Try
                ' Each adapter writes the added, changed and deleted rows of its own table using
                ' the builder's commands, in the order Deposit, header, AP details, deposit lines.
                fda_Deposit.Update(fds_APDeposit, "Deposit")
                fda_APTransactionTable.Update(fds_APDeposit, "APTransactionTable")
                fda_APTransactionDetail.Update(fds_APDeposit, "APTransactionDetails")
                fda_DepositDetails.Update(fds_APDeposit, "DepositDetails")

                ' Registers a client script that shows the saved message once the page renders.
                Page.ClientScript.RegisterClientScriptBlock(GetType(MakeDeposits), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")

                ' Logging in eventLog file
                If ldr_APDetail.Length > 0 Then
                    ' ldr_APDetail here is the DepositDetails lookup for the last ticked line.
                    ' Modify is logged when that line already had a row, and New otherwise.
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Make Deposits", "Modify", "Account :" & lsChartAccID)
                Else
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Make Deposits", "New", "Account :" & lsChartAccID)
                End If

            End If
        Catch ex As Exception
            ' Any other error is logged and swallowed. fp_Save then still resets the page to a new
            ' deposit unless ReconciledEntry is set.
            gp_LogExceptionHandler(ex, False, False)
        End Try

    End Sub
    ''' <summary>
    ''' Copies the control values of the visible grid page back into fdt_GridDepositsDataSource.
    ''' Table index = page size × page index + grid row index; for example, page size 10 on page
    ''' index 2 maps grid row 3 to table row 23. Rows on other pages are not touched. With
    ''' pIsUpdate, lines with both DepositorID and FromAccount empty are then removed.
    ''' </summary>
    Private Sub fp_AcceptGridData(ByVal pIsUpdate As Boolean)
        Dim ldr_SelectedDepositDetail As DataRow()
        Dim gRowBuildIndex As Integer
        Dim liRecordCount As Int32
        Dim ldr_DepositDetailArray As DataRow()
        Dim ldr_DepositDetailRow As DataRow

        Try
            gRowBuildIndex = gridUnDepositedPayments.PageSize * gridUnDepositedPayments.PageIndex
            ldr_DepositDetailArray = fdt_GridDepositsDataSource.Select(Nothing, Nothing, DataViewRowState.Deleted)
            ' Returns without copying anything while the table holds deleted rows, because those
            ' rows stay in Rows and would shift the index mapping.
            If ldr_DepositDetailArray.Length > 0 Then
                Exit Sub
            End If
            For liRecordCount = 0 To fdt_GridDepositsDataSource.Rows.Count - 1
                If liRecordCount > gRowBuildIndex - 1 AndAlso liRecordCount - gRowBuildIndex < gridUnDepositedPayments.Rows.Count Then
                    ' Only ticked rows are copied back. An unticked row keeps its earlier values,
                    ' but its SEL is set to 0.
                    If CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("chkSelected"), CheckBox).Checked Then

                        fdt_GridDepositsDataSource.Rows(liRecordCount).BeginEdit()
                        ' SEL always becomes 1 here, since this branch runs only for ticked rows.
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("SEL") = IIf((CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("chkSelected"), CheckBox).Checked = True), CInt(1), CInt(0))
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositorID") = CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("txtDepositorID"), TextBox).Text
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("FromAccount") = CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("hdnFromAccount"), HiddenField).Value
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("PayMemo") = CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("txtPayMemo"), TextBox).Text
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("Pay Ref") = CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("txtPayRef"), TextBox).Text
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("Pay Method") = CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("ddPayMethod"), DropDownList).SelectedItem.Text
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("PayAmt") = CDbl(gf_ConvertUSNumToGlobalDecimal(CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("txtPayAmt"), TextBox).Text))
                        ' ID and date columns are bound cells, and an empty cell renders as
                        ' &nbsp;, so both empty text and &nbsp; are stored as DBNull.
                        If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "PayID")).Text <> String.Empty Then
                            If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "PayID")).Text.Replace("&nbsp;", "").Trim() <> "" Then
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("PayID") = gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "PayID")).Text
                            Else
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("PayID") = DBNull.Value
                            End If
                        Else
                            fdt_GridDepositsDataSource.Rows(liRecordCount)("PayID") = DBNull.Value
                        End If
                        If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositTransactionID")).Text <> String.Empty Then
                            If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositTransactionID")).Text.Replace("&nbsp;", "").Trim() <> "" Then
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositTransactionID") = gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositTransactionID")).Text
                            Else
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositTransactionID") = DBNull.Value
                            End If
                        Else
                            fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositTransactionID") = DBNull.Value
                        End If

                        If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositDetailTransactionID")).Text <> String.Empty Then
                            If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositDetailTransactionID")).Text.Replace("&nbsp;", "").Trim() <> "" Then
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositDetailTransactionID") = gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositDetailTransactionID")).Text
                            Else
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositDetailTransactionID") = DBNull.Value
                            End If
                        Else
                            fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositDetailTransactionID") = DBNull.Value
                        End If

                        If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "APTransDetailID")).Text <> String.Empty Then
                            If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "APTransDetailID")).Text.Replace("&nbsp;", "").Trim() <> "" Then
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("APTransDetailID") = gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "APTransDetailID")).Text
                            Else
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("APTransDetailID") = DBNull.Value
                            End If
                        Else
                            fdt_GridDepositsDataSource.Rows(liRecordCount)("APTransDetailID") = DBNull.Value
                        End If

                        ' The hidden depositor type text maps to code 1, 2 or 0 for employee,
                        ' client or vendor, the same codes RowDataBound turns into icons. Any
                        ' other text leaves the stored code as it was.
                        Select Case CType(gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).FindControl("hdnDepositorType"), HiddenField).Value.ToUpper()
                            Case PayeeType.EMPLOYEE.ToString()
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositorType") = 1
                            Case PayeeType.CLIENT.ToString()
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositorType") = 2
                            Case PayeeType.VENDOR.ToString()
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("DepositorType") = 0
                        End Select


                        If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "PayDate")).Text <> String.Empty Then
                            If gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "PayDate")).Text.Replace("&nbsp;", "").Trim() <> "" Then
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("PayDate") = gridUnDepositedPayments.Rows(liRecordCount - gRowBuildIndex).Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "PayDate")).Text
                            Else
                                fdt_GridDepositsDataSource.Rows(liRecordCount)("PayDate") = DBNull.Value
                            End If
                        Else
                            fdt_GridDepositsDataSource.Rows(liRecordCount)("PayDate") = DBNull.Value
                        End If

                        fdt_GridDepositsDataSource.Rows(liRecordCount).EndEdit()
                        ' AcceptChanges after each row makes the copied values the row's original
                        ' version too, so the table keeps no Modified rows.
                        fdt_GridDepositsDataSource.Rows(liRecordCount).AcceptChanges()
                    Else
                        fdt_GridDepositsDataSource.Rows(liRecordCount)("SEL") = 0
                        fdt_GridDepositsDataSource.Rows(liRecordCount).AcceptChanges()
                    End If
                End If
            Next

            If pIsUpdate = True Then
                ' Blank lines, such as ones added but never filled in, are deleted and accepted at
                ' once, so they are neither saved nor counted.
                ldr_SelectedDepositDetail = fdt_GridDepositsDataSource.Select("DepositorID = '" & String.Empty & "' AND FromAccount='" & String.Empty & "'")
                For Each ldr_DepositDetailRow In ldr_SelectedDepositDetail
                    If String.Concat(ldr_DepositDetailRow("DepositorID", DataRowVersion.Default).ToString(), "") = "" Then
                        ldr_DepositDetailRow.Delete()
                    End If
                Next
                fdt_GridDepositsDataSource.AcceptChanges()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Resets the page to a blank deposit. The target account comes from the user's default
    ''' setting, then the saved display setting, then the first entry of MakeDepositsAP. The method
    ''' also sets the date, loads empty tables and the undeposited payments, and clears the selected
    ''' deposit ID that fp_Save uses to choose between edit and new.
    ''' </summary>
    Private Sub fp_NewDeposit()
        ViewState("DepositMode") = "NEW"
        Dim lsDefaultAcc As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_DEFAULT_ACC_MAKE_DEPOSITS", "", False, UCase(Session("gs_UserID")), False)

        If lsDefaultAcc <> "" Then
            hdnPayAcctID.Value = lsDefaultAcc
            txtDepositTo.Text = GetAccountDisplayName(lsDefaultAcc, False)
        Else
            GetDisplaySettings()
            If txtDepositTo.Text = String.Empty Then
                ' Fallback to the first account in the list, which is split on '|' and then on
                ' '.'.
                Dim depositAccounts As DataTable = CType(Session("MakeDepositsAP"), DataTable)
                If hdnAcctDisplayType.Value = "-1" Then
                    ' For an ID of the form "A . B|C", the box gets "B" and the hidden ID gets "A".
                    txtDepositTo.Text = depositAccounts.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(1).Trim()
                    hdnPayAcctID.Value = depositAccounts.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(0).Trim()
                Else
                    txtDepositTo.Text = depositAccounts.Rows(0)("ID").ToString().Split("|")(0).Trim()
                    hdnPayAcctID.Value = depositAccounts.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(0)
                End If

                ' Stores the chosen account as this user's display setting, so the next new
                ' deposit starts with it.
                SaveDisplaySettings()
            End If
        End If


        Session("CurrentSelectedAccount") = hdnPayAcctID.Value
        gp_fillBankAccount(hdnPayAcctID.Value, -1, False, 0)
        ' The date box gets today's UTC date, turned into text in the current culture.
        txtDate.Text = Date.UtcNow.Date
        ' With no ID, fp_FillDataTables loads empty tables ready for new rows.
        Call fp_FillDataTables()
        Call fp_GetUndepositedPayments()
        txtMemo.Text = ""
        lblDepositTotal.Text = 0
        ' Clearing this makes the next fp_Save create a new deposit instead of reloading one.
        Session("CurrentSelectedDepositID") = Nothing
    End Sub

    ''' <summary>
    ''' Deletes one saved deposit, given its row in the previous-deposits grid. It loads the
    ''' deposit's tables, refuses deposits dated on or before the closing date, checks
    ''' reconciliation, and then runs direct DELETE statements. The row is kept in session so
    ''' Page_Load can repeat the delete after the reconciliation answer.
    ''' </summary>
    Private Sub fp_DeleteDeposit(ByVal pSelectedRow As GridViewRow)
        Dim ldt_DeletedDepositDetailRow As DataRow()
        Dim ldr_DeleteDepositDeatil As DataRow
        Dim lsSql As String
        Dim ldt_Detail As DataTable
        Dim llDeletFromPayment As Boolean
        Dim lsAPDetailID As String
        Dim lsDetailID As String
        Dim liChangeType As Integer
        Dim ldbNewAmount As Double
        Dim ldbOriginalAmount As Double

        Session("SelectedRow") = pSelectedRow
        Call fp_FillDataTables(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString())


        If pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "TransactionDate")).Text <> "" Then
            If Session("gs_ClosingDate").ToString <> "" Then
                If CDate(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "TransactionDate")).Text) <= CDate(Session("gs_ClosingDate")) Then
                    ' A deposit in a closed period is skipped without any message.
                    Exit Sub
                End If
            End If
        End If

        ldt_Detail = New DataTable
        Try
            ' The AP detail rows are marked deleted in memory only, so the reconciliation helper
            ' can see what would change; the real removal is the SQL below. When
            ' llDeletFromPayment is True after the helper returns, the method stops before any
            ' delete.
            If fds_APDeposit.Tables("APTransactionTable").Rows(0).RowState <> DataRowState.Added Then
                ldt_DeletedDepositDetailRow = fds_APDeposit.Tables("APTransactionDetails").Select("APTransactionID='" & pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString() & "'")
                For Each ldr_DeleteDepositDeatil In ldt_DeletedDepositDetailRow
                    ldr_DeleteDepositDeatil.Delete()
                Next
                ldt_Detail = gf_CheckAndUpdateSplitEntryRenconciliation(fds_APDeposit.Tables("APTransactionDetails"), llDeletFromPayment, pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString(), "Confirmation")
                Session("SplitEntryReconciliation-Source") = "DELETE"
                If ldt_Detail.Rows.Count > 0 AndAlso Not llDeletFromPayment Then
                    For Each rowEntry As DataRow In ldt_Detail.Rows
                        lsDetailID = rowEntry("ReconID").ToString()
                        liChangeType = CInt(rowEntry("ChangeType"))
                        lsAPDetailID = rowEntry("APDetailID").ToString()
                        ldbNewAmount = CDbl(rowEntry("NewAmount"))
                        ldbOriginalAmount = CDbl(rowEntry("OriginalAmount"))
                        gp_UpdateReconDiscrepancy(lsDetailID, liChangeType, lsAPDetailID, ldbNewAmount, ldbOriginalAmount)
                    Next
                ElseIf llDeletFromPayment Then
                    Exit Sub
                End If
            End If
        Catch ex As Exception
        Finally
            ldt_Detail.Dispose()
        End Try

        ' Errors in the reconciliation step are swallowed, so these deletes still run. The deposit
        ' tables are cleared by DepositTransactionID and the AP tables by APTransactionID, both
        ' taken from the grid row's cells.
        lsSql = "DELETE FROM DepositDetails WHERE DepositTransactionID = "

        Select Case UCase(CStr(Session("gs_DataProvider")))
            Case "JET"
                lsSql &= " {guid {" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString()) & "}}"
            Case Else
                lsSql &= " '{" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString()) & "}'"
        End Select
        gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDbConnection), lsSql)

        lsSql = "DELETE FROM Deposit WHERE DepositTransactionID = "


        Select Case UCase(CStr(Session("gs_DataProvider")))
            Case "JET"
                lsSql &= " {guid {" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString()) & "}}"
            Case Else
                lsSql &= " '{" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString()) & "}'"
        End Select
        gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDbConnection), lsSql)

        lsSql = "DELETE FROM APTransactionDetails WHERE APTransactionID = "


        Select Case UCase(CStr(Session("gs_DataProvider")))
            Case "JET"
                lsSql &= " {guid {" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString()) & "}}"
            Case Else
                lsSql &= " '{" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString()) & "}'"
        End Select
        gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDbConnection), lsSql)

        lsSql = "DELETE FROM APTransactionTable WHERE APTransactionID = "


        Select Case UCase(CStr(Session("gs_DataProvider")))
            Case "JET"
                lsSql &= " {guid {" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString()) & "}}"
            Case Else
                lsSql &= " '{" & ff_SqlGuid(pSelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString()) & "}'"
        End Select
        gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDbConnection), lsSql)

        ' Logging in eventLog file
        WriteToEventLogFile(Session("gs_UserID").ToString(), "Make Deposits", "Delete", "Account :" & txtDepositTo.Text)
    End Sub
    ''' <summary>
    ''' Reverses the name mapping in ff_GetUndepositedPayments and returns the code as text; for
    ''' example, 'Money Order' gives "9", and an unknown name gives DBNull. The return type is
    ''' Object, so DBNull goes straight into the PaymentMethod column.
    ''' </summary>
    Private Function ff_ReturnPayValue(ByVal lsPayMethod As String)
        Select Case lsPayMethod
            ' Cases are tried in order, so a CMainCheck value equal to one of the fixed names maps
            ' to 1.
            Case Session("CMainCheck")
                Return "1"
            Case "Cash"
                Return "2"
            Case "Credit Card"
                Return "7"
            Case "EFT"
                Return "8"
            Case "Money Order"
                Return "9"
            Case "Other"
                Return "5"
            Case "PayPal"
                Return "12"
            Case "E-" & Session("CMainCheck")
                Return "13"
            Case "Wire Transfer"
                Return "14"
            Case Else
                Return System.DBNull.Value
        End Select
    End Function
    ''' <summary>
    ''' fp_toggle is kept in the page's ViewState, so each page has its own value. Each Sorting
    ''' event flips it before binding.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        Dim ldv_View As DataView
        ldv_View = Nothing
        ' DefaultView is the table's own view, so a sort set here stays on that table. The row
        ' delete command reads rows through that view.
        ldv_View = pDt.DefaultView

        ' An empty sort expression leaves any earlier sort in place. When fp_toggle is True the
        ' sort is ascending; otherwise it is descending.
        If pSortExpression <> "" Then
            If fp_toggle Then
                ldv_View.Sort = pSortExpression & " ASC"
            Else
                ldv_View.Sort = pSortExpression & " DESC"
            End If
        End If

        pGrid.DataSource = Nothing
        pGrid.DataSource = ldv_View
        pGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Loads a saved deposit into the make-deposits view. It binds the deposit's lines, fills the
    ''' tables used for saving, and sets the account box, date, memo, reference and total from the
    ''' loaded rows. It reads Rows(0) of Deposit and APTransactionTable, so the ID must name an
    ''' existing deposit.
    ''' </summary>
    Private Sub fp_EditDeposit(Optional ByVal pDepositID As String = "")
        Dim ldt_DepositDetailTable As DataTable
        Dim lsPayAcctID, lsPayAccountName As String
        Dim ldt_TableInput As DataTable
        Dim ldr_ResultRow() As DataRow
        Dim i As Integer

        If pDepositID <> "" Then
            ldt_DepositDetailTable = ff_GetUndepositedPayments(pDepositID)
            Session("fdt_GridDepositsDataSource") = ldt_DepositDetailTable
            Call fp_BindGrid(ldt_DepositDetailTable, gridUnDepositedPayments)
            Call fp_FillDataTables(pDepositID)

            lsPayAcctID = CStr(fds_APDeposit.Tables("Deposit").Rows(0)("DepositToAccountID"))


            If lsPayAcctID <> "" AndAlso Session("MakeDepositsAP") IsNot Nothing Then

                ldt_TableInput = CType(Session("MakeDepositsAP"), DataTable)
                ' LIKE finds entries that contain the ID, and the loop keeps only the entry whose
                ' part before the first dot equals it. For example, ID 1000 matches '1000 .
                ' Operating|...' but not '11000 . Other|...'.
                ldr_ResultRow = ldt_TableInput.Select("ID like '%" + lsPayAcctID + "%'")
                If ldr_ResultRow.Length > 0 AndAlso lsPayAcctID <> "" Then
                    For i = 0 To ldr_ResultRow.Length - 1
                        lsPayAccountName = ldr_ResultRow(i)(0).ToString().Split("|")(0)
                        If lsPayAccountName <> "" Then
                            If lsPayAcctID.Trim() = lsPayAccountName.Split(".")(0).Trim() Then
                                If hdnAcctDisplayType.Value = "-1" Then
                                    txtDepositTo.Text = lsPayAccountName.Split(".")(1).Trim()
                                Else
                                    txtDepositTo.Text = lsPayAccountName.Trim()
                                End If
                                hdnPayAcctID.Value = lsPayAccountName.Split(".")(0).Trim()
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            ' Session gets the stored account ID as read, not the trimmed hidden value.
            Session("CurrentSelectedAccount") = lsPayAcctID

            'Multicurrency Account
            gp_fillBankAccount(hdnPayAcctID.Value, -1, False, 0)

            ' Only the date part is shown, formatted by the current culture.
            txtDate.Text = CType(CDate(fds_APDeposit.Tables("Deposit").Rows(0)("TransactionDate")).Date, String)

            txtMemo.Text = CStr(IIf(fds_APDeposit.Tables("Deposit").Rows(0)("TransactionMemo") IsNot DBNull.Value, fds_APDeposit.Tables("Deposit").Rows(0)("TransactionMemo"), ""))
            txtReference.Text = CType(fds_APDeposit.Tables("APTransactionTable").Rows(0)("Ref") & "", String)
            lblDepositTotal.Text = CType(fds_APDeposit.Tables("Deposit").Rows(0)("DepositTotal"), String)
            ' A date on or before the closing date locks the date box, in line with the save check
            ' that refuses such dates.
            If txtDate.Text.ToString() <> "" AndAlso Session("gs_ClosingDate").ToString() <> "" AndAlso CDate(txtDate.Text) <= CDate(Session("gs_ClosingDate")) Then
                txtDate.Enabled = False
            Else
                txtDate.Enabled = True
            End If
            Call fp_ShowHideControls(True)
        End If
    End Sub

    ''' <summary>
    ''' Sets the four Allow*_Deposits flags and ShowRoutingNumberOnDepositSlip, all True by default.
    ''' Only when security is on and the user is not SUPERVISOR are they narrowed, using a
    ''' '|'-separated setting in which every other character is a flag digit. A flag of 0 turns its
    ''' permission off, and a denied read ends the response.
    ''' </summary>
    Private Sub fp_GetSecurity()
        Dim lsSecuritySetting As String
        Dim liJ As Int16
        Dim ls_Perms() As Byte
        Dim liCount As Int16

        ' Five slots, each starting at 1, which means allowed; the string "1" converts to byte 1.
        ReDim ls_Perms(4)
        For liJ = 0 To ls_Perms.Length - 1
            ls_Perms(liJ) = "1"
        Next

        Session("AllowRead_Deposits") = True
        Session("AllowAddNew_Deposits") = True
        Session("AllowUpdate_Deposits") = True
        Session("AllowDelete_Deposits") = True
        Session("ShowRoutingNumberOnDepositSlip") = True

        Try
            If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString().ToUpper() <> "SUPERVISOR" Then
                lsSecuritySetting = gf_GetSecuritySettings(57, Session("gs_UserID"), CType(Session("cnGlobal"), OleDbConnection), True, False)

                'if empty then there are no user specific security
                lsSecuritySetting = lsSecuritySetting.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                'get rid of the leading |
                If Left(lsSecuritySetting, 1) = "|" Then
                    ' Empty slots were filled with 1 by the repeated Replace, which also covers
                    ' neighbouring empty slots. The first and last characters are then dropped.
                    ' For example, '|1||0|' becomes '|1|1|0|' and then '1|1|0', read at indexes 0,
                    ' 2 and 4 as 1, 1 and 0.
                    lsSecuritySetting = Mid(lsSecuritySetting, 2, lsSecuritySetting.Length - 2)
                End If
                ' Positions past index 4 hit the array bound, and the empty Catch blocks ignore
                ' them, so extra flags are dropped.
                For liJ = 0 To Len(Trim(lsSecuritySetting)) - 1 Step 2
                    Try
                        ls_Perms(liCount) = "1"
                    Catch ex As Exception
                    End Try
                    Try
                        ls_Perms(liCount) = lsSecuritySetting.Substring(liJ, 1)
                    Catch
                    End Try
                    liCount = liCount + 1
                Next

                ' A '0' digit was stored as byte 0, so comparing with 0 detects a denied
                ' permission.
                If ls_Perms(0) = 0 Then
                    Session("AllowRead_Deposits") = False
                End If

                If Session("AllowRead_Deposits") = False Then
                    Me.MaintainScrollPositionOnPostBack = False
                    Response.Write(mdlGProc.gs_SecurityPermissionMessage)
                    Response.End()
                End If

                If ls_Perms(1) = 0 Then
                    Session("AllowAddNew_Deposits") = False
                End If

                If ls_Perms(2) = 0 Then
                    Session("AllowUpdate_Deposits") = False
                End If

                If ls_Perms(3) = 0 Then
                    Session("AllowDelete_Deposits") = False
                End If

                ' Showing routing numbers on the deposit slip follows a separate bank account
                ' journal setting, and they are hidden whenever that module is not allowed at all.
                If Session("MainSecurity_BankAccountJournal") = True Then
                    If gf_GetSingleSecuritySetting(SecurityModuleID.BankAccountJournal, 5) = True Then
                        Session("ShowRoutingNumberOnDepositSlip") = True
                    Else
                        Session("ShowRoutingNumberOnDepositSlip") = False
                    End If
                Else
                    Session("ShowRoutingNumberOnDepositSlip") = False
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' In NEW mode the add permission enables New, Save and grid editing; in EDIT mode the update
    ''' permission does. Delete follows the delete permission in either mode. Page_PreRender calls
    ''' this method, so it applies after the event handlers have set the final mode.
    ''' </summary>
    Private Sub fp_SetSecurity()
        If ViewState("DepositMode") IsNot Nothing Then
            If ViewState("DepositMode") = "NEW" Then
                lnkNewDeposit.Enabled = Session("AllowAddNew_Deposits")
                lnkSave.Enabled = Session("AllowAddNew_Deposits")
                gridUnDepositedPayments.Enabled = Session("AllowAddNew_Deposits")
            ElseIf ViewState("DepositMode") = "EDIT" Then
                lnkNewDeposit.Enabled = Session("AllowUpdate_Deposits")
                gridUnDepositedPayments.Enabled = Session("AllowUpdate_Deposits")
                lnkSave.Enabled = Session("AllowUpdate_Deposits")
            End If
        End If
        lnkDelete.Enabled = Session("AllowDelete_Deposits")
    End Sub
    ''' <summary>
    ''' Builds a report filter from every ticked row of the previous-deposits grid and prints.
    ''' DepositSlip filters DepositDetails by deposit IDs, while the detail report and the journal
    ''' filter TransactionDetail by AP transaction IDs. Each ID is wrapped as '{id}' and joined with
    ''' commas, so two ticked rows give ['{a}','{b}']. With no ticked row an alert appears; with an
    ''' empty report name nothing happens.
    ''' </summary>
    Private Sub fp_Print(ByVal ls_Type As String, pReportName As String)
        Dim lsEntryID As String = ""
        Dim lsSelectionFormula As String
        Dim lsReportLocation As String
        Dim lsDepositTransactionID As String = ""
        Dim lsAPTransactionID As String = ""
        Dim GrdRow As Integer
        Dim llSelected As Boolean = False
        Dim liParamCount As Short = 0
        Dim ls_ParaValueName(0) As String
        Dim ls_ParaValue(0) As String
        Dim lsRoutingAccountID As String
        Dim lsConcatinatedString As String
        Dim lsConcatinatedAccountString As String

        For GrdRow = 0 To gridPreviousDeposits.Rows.Count - 1
            If (CType(gridPreviousDeposits.Rows(GrdRow).FindControl("chkSelected"), CheckBox).Checked = True) Then
                llSelected = True
                If lsDepositTransactionID = "" Then
                    lsDepositTransactionID = "'{" & gridPreviousDeposits.Rows(GrdRow).Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString() & "}'"
                    lsAPTransactionID = "'{" & gridPreviousDeposits.Rows(GrdRow).Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString() & "}'"
                Else
                    lsDepositTransactionID = lsDepositTransactionID & ",'{" & gridPreviousDeposits.Rows(GrdRow).Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text.ToString() & "}'"
                    lsAPTransactionID = lsAPTransactionID & ",'{" & gridPreviousDeposits.Rows(GrdRow).Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "APTransactionID")).Text.ToString() & "}'"
                End If

            End If
        Next GrdRow

        If llSelected = False Then
            Alert.Show("Please select a record first", "alert", False, "MID", "Information")
            Exit Sub
        End If
        If ls_Type = "Print" Then
            If pReportName = "" Then
                Exit Sub
            End If
            If pReportName = "DepositSlip" Then
                lsSelectionFormula = "{DepositDetails.DepositTransactionID} IN [" & lsDepositTransactionID & "]"

                lsReportLocation = Session("ReportsPath") & "\Accounts Payable\Deposit Slip.rpl"
            Else
                lsSelectionFormula = "{TransactionDetail.AcTransactionID} IN [" & lsAPTransactionID & "]"

                lsReportLocation = Session("ReportsPath") & "\Accounts Payable\Deposit Detail.rpt"
            End If
        Else
            lsReportLocation = Session("ReportsPath") & "\Accounts Payable\Journal.rpl"
            lsSelectionFormula = "{TransactionDetail.AcTransactionID} IN [" & lsAPTransactionID & "]"
        End If


        'Print the routing number on the deposit slip.
        If Session("gs_ProdFlavor") <> "BAS" AndAlso Session("gs_ProdFlavor") <> "LITE" Then
            ' Every row on the grid page that has card text adds 'AccountID,number|'. The number
            ' is decrypted when routing display is allowed and replaced by ****** otherwise; rows
            ' whose cell renders as &nbsp; add nothing.
            If lsReportLocation.Contains("\Deposit Slip.rpl") Then
                lsConcatinatedAccountString = ""
                For GrdRow = 0 To gridPreviousDeposits.Rows.Count - 1
                    lsConcatinatedString = gridPreviousDeposits.Rows(GrdRow).Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "CardNumber")).Text
                    lsRoutingAccountID = gridPreviousDeposits.Rows(GrdRow).Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "AccountID")).Text
                    lsConcatinatedString = lsConcatinatedString.Replace("&nbsp;", "")
                    lsRoutingAccountID = lsRoutingAccountID.Replace("&nbsp;", "")
                    If lsConcatinatedString <> "" Then
                        If lsConcatinatedAccountString = "" Then
                            If Session("ShowRoutingNumberOnDepositSlip") = True Then
                                lsConcatinatedAccountString = lsRoutingAccountID & "," & DoDecrypt(lsConcatinatedString) & "|"
                            Else
                                lsConcatinatedAccountString = lsRoutingAccountID & ",******|"
                            End If
                        Else
                            If Session("ShowRoutingNumberOnDepositSlip") = True Then
                                lsConcatinatedAccountString = lsConcatinatedAccountString & lsRoutingAccountID & "," & DoDecrypt(lsConcatinatedString) & "|"
                            Else
                                lsConcatinatedAccountString = lsConcatinatedAccountString & lsRoutingAccountID & ",******|"
                            End If
                        End If
                    End If
                Next
                If lsConcatinatedAccountString <> "" Then
                    liParamCount = 1
                    ' The routing text is wrapped in double quotes as the report parameter, and a
                    ' per-user RoutingNumber setting is written as true.
                    ls_ParaValue(0) = """" & lsConcatinatedAccountString & """"

                    ls_ParaValueName(0) = "RoutingNumber"
                    gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "RoutingNumber", "true", True, Session("gs_UserID"), False)
                End If
            End If
        End If

        ' The parameter arrays always have one slot; when no routing text was built, the name and
        ' value in that slot stay Nothing.
        gp_PrintReportNET("PV", lsReportLocation, lsSelectionFormula, ls_ParaValueName.Length, ls_ParaValueName, ls_ParaValue, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

    End Sub

    ''' <summary>
    ''' Binds the active tab again. On make deposits, a new deposit reloads the payments, an edited
    ''' one binds the session table again so unsaved edits stay, and with no mode a fresh query is
    ''' bound without being stored. On the other tab the list of previous deposits reloads. A client
    ''' script registered at the end runs BRINOMEXRemoveAlertModalBox.
    ''' </summary>
    Private Sub fp_Refresh()
        Dim ldt_DepositTable As DataTable
        If hdnCurrentTab.Value = "lnkMakeDeposits" Then
            If ViewState("DepositMode") IsNot Nothing Then
                If ViewState("DepositMode") = "NEW" Then
                    fp_GetUndepositedPayments()
                ElseIf ViewState("DepositMode") = "EDIT" Then
                    Call fp_BindGrid(CType(Session("fdt_GridDepositsDataSource"), DataTable), gridUnDepositedPayments)
                End If
            Else
                ldt_DepositTable = ff_GetUndepositedPayments()
                Call fp_BindGrid(ldt_DepositTable, gridUnDepositedPayments)
                ldt_DepositTable.Dispose()
            End If
        Else
            Call fp_GetPreviousDeposits()
        End If

        Page.ClientScript.RegisterClientScriptBlock(GetType(MakeDeposits), "RemoveAlerts", "<script language=Javascript> BRINOMEXRemoveAlertModalBox(); </script>")
    End Sub

    ''' <summary>
    ''' Switches between the two tabs with CSS display and shows each tab's buttons: Save and New on
    ''' make deposits, Journal and Delete on previous deposits. hdnCurrentTab records the tab for
    ''' fp_Refresh and the export. The print links depend on the mode, not the tab, and are on only
    ''' in EDIT mode.
    ''' </summary>
    Private Sub fp_ShowHideControls(ByVal pMainView As Boolean)
        If pMainView Then
            divMakeDeposits.Style.Add("display", "block")
            divPreviousDeposits.Style.Add("display", "none")
            lnkJournal.Visible = False
            lnkDelete.Visible = False
            lnkSave.Visible = True
            lnkNewDeposit.Visible = True
            hdnCurrentTab.Value = "lnkMakeDeposits"
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Make_Deposits_Overview.htm','false');return false;")
        Else
            divMakeDeposits.Style.Add("display", "none")
            divPreviousDeposits.Style.Add("display", "block")
            lnkJournal.Visible = True
            lnkDelete.Visible = True
            lnkSave.Visible = False
            lnkNewDeposit.Visible = False
            hdnCurrentTab.Value = "lnkPreviousDeposits"
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Make_Deposits-Previous_Deposits_Tab.htm','false');return false;")
        End If
        If ViewState("DepositMode") = "EDIT" Then
            lnkPrint.Visible = True
            lnkPrintDepositSlip.Enabled = True
            lnkPrintDepositDetail.Enabled = True
        Else
            lnkPrintDepositSlip.Enabled = False
            lnkPrintDepositDetail.Enabled = False
            lnkPrint.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Clicking the tab starts a new deposit, so unsaved grid edits are dropped.
    ''' </summary>
    Private Sub lnkMakeDeposits_Click(sender As Object, e As EventArgs) Handles lnkMakeDeposits.Click
        hdnCurrentTab.Value = "lnkMakeDeposits"
        Call fp_NewDeposit()
        Call fp_ShowHideControls(True)
    End Sub

    ''' <summary>
    ''' Loading the list sets EDIT mode, so the print links appear on this tab.
    ''' </summary>
    Private Sub lnkPreviousDeposits_Click(sender As Object, e As EventArgs) Handles lnkPreviousDeposits.Click
        hdnCurrentTab.Value = "lnkPreviousDeposits"
        Call fp_GetPreviousDeposits()
        Call fp_ShowHideControls(False)
    End Sub

    ''' <summary>
    ''' Runs after the event handlers, so the security settings and client attributes reflect the
    ''' final mode and tab.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Call fp_SetSecurity()
        lnkMakeDeposits.Attributes.Add("onclick", "Javascript:__doPostBack('lnkMakeDeposits','')")
        lnkPreviousDeposits.Attributes.Add("onclick", "Javascript:__doPostBack('lnkPreviousDeposits','')")
        If Session("AllowDelete_Deposits") = True Then
            lnkDelete.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to delete the selected record(s)?')")
        End If
        ' Typing '[' clears the box; otherwise the autocomplete script is given the MakeDepositsAP
        ' key together with txtDepositTo and hdnPayAcctID.
        txtDepositTo.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','MakeDepositsAP','false','','txtDepositTo','hdnPayAcctID',0,true,'',true);")
        txtDepositTo.Attributes.Add("autocomplete", "off")
        txtDepositTo.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtDepositTo');")
        imgListDepositTo.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&FromPayVB=true&PaymentMethod=2&getBalance=true', 'divFullList', 'txtDepositTo', false); ")
        memoTimeStamp.Attributes.Add("OnClick", "javascript:insertTimeStamp('txtMemo','" & Session("ShortDateTimePattern") & "');")
    End Sub

    ''' <summary>
    ''' Changing page reloads the payments not yet deposited and stores them in session again, so
    ''' edits made on the old page are not kept.
    ''' </summary>
    Private Sub gridUnDepositedPayments_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles gridUnDepositedPayments.PageIndexChanging
        gridUnDepositedPayments.PageIndex = e.NewPageIndex
        Call fp_GetUndepositedPayments()
    End Sub

    Private Sub gridUnDepositedPayments_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles gridUnDepositedPayments.RowCommand
        Dim lst_DepositDetailTransactionID As String
        Dim ldr_SelectedDepositDetail As DataRow()
        Dim la_seletedRow As GridViewRow
        ' AddDepositRow first moves to the page where the appended row will appear, then appends
        ' the row.
        If e.CommandArgument = "AddDepositRow" Then
            If fdt_GridDepositsDataSource.Rows.Count > 0 Then
                ' Count \ PageSize is integer division. For example, 20 rows at size 10 give
                ' page 2, where the new 21st row lands, and 16 rows give page 1.
                gridUnDepositedPayments.PageIndex = fdt_GridDepositsDataSource.Rows.Count \ gridUnDepositedPayments.PageSize
            End If
            Call fp_AddDepositAccountRow()
        ElseIf e.CommandArgument = "DeleteRow" Then
            la_seletedRow = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            lst_DepositDetailTransactionID = la_seletedRow.Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositDetailTransactionID")).Text
            ' Maps the clicked grid row to the table through DefaultView with the page offset, so
            ' the current sort is respected; for example, row 2 on page 1 with page size 10 is
            ' view index 12. The row is only marked Deleted, and fp_SaveDeposit later uses its
            ' original IDs to remove the stored lines.
            ldr_SelectedDepositDetail = New DataRow() {fdt_GridDepositsDataSource.DefaultView(gridUnDepositedPayments.PageSize * gridUnDepositedPayments.PageIndex + la_seletedRow.RowIndex).Row}
            If ldr_SelectedDepositDetail.Count > 0 Then
                ldr_SelectedDepositDetail(0).Delete()
            End If
            Call fp_BindGrid(fdt_GridDepositsDataSource, gridUnDepositedPayments)
        End If
    End Sub

    ''' <summary>
    ''' Sets up each grid row: the depositor icon from the type code, the method list and its
    ''' selection, amount checks, and account lookups. Rows drawn from the undeposited funds account
    ''' get an onmousedown handler that calls EnableDisableDepositsGrid instead of lookup scripts.
    ''' Lines already saved get a handler on their tick box.
    ''' </summary>
    Private Sub gridUnDepositedPayments_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gridUnDepositedPayments.RowDataBound
        Dim lsDepositType As Int16 = -1

        Select Case e.Row.RowType
            Case DataControlRowType.Header
                If ViewState("DepositMode") = "EDIT" Then
                    gridUnDepositedPayments.Columns(15).Visible = True
                Else
                    gridUnDepositedPayments.Columns(15).Visible = False
                End If
                If Not e.Row.FindControl("chkSelectHeader") Is Nothing Then
                    CType(e.Row.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" & CType(e.Row.FindControl("chkSelectHeader"), CheckBox).ClientID & "','chkSelected','gridUnDepositedPayments',2)")
                End If
            Case DataControlRowType.DataRow
                CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to delete this record?')")

                ' DBNull leaves the value at -1, so no icon is set.
                If Not IsDBNull((CType(e.Row.DataItem, DataRowView)("DepositorType"))) Then
                    lsDepositType = CType(CType(e.Row.DataItem, DataRowView)("DepositorType"), Short)
                End If

                If lsDepositType <> -1 Then
                    Select Case lsDepositType
                        Case 1
                            CType(e.Row.FindControl("imgDepositorType"), Image).ImageUrl = "../Theme/CustomImages/employee_16x16.png"
                        Case 2
                            CType(e.Row.FindControl("imgDepositorType"), Image).ImageUrl = "../Theme/CustomImages/client16x16.png"
                        Case 0
                            CType(e.Row.FindControl("imgDepositorType"), Image).ImageUrl = "../Theme/CustomImages/vendor_16x16.png"
                    End Select
                End If

                ' The drop-down is bound per row from the ViewState list that
                ' fp_fillPayMethodCombo built once.
                With CType(e.Row.FindControl("ddPayMethod"), DropDownList)
                    .DataTextField = "Method"
                    .DataValueField = "Method"
                    .DataSource = ViewState("PaymentMethods")
                    .DataBind()
                End With

                ' The text of cell 11 is matched against the method names; when it renders as
                ' &nbsp;, the first item stays selected.
                If e.Row.Cells(11).Text.Replace("&nbsp;", "") <> "" Then
                    CType(e.Row.FindControl("ddPayMethod"), DropDownList).Items.FindByText(e.Row.Cells(11).Text).Selected = True
                End If

                CType(e.Row.FindControl("txtPayAmt"), TextBox).Attributes.Add("onblur", "javascript:ValidateTransaction(this," & e.Row.RowIndex & ");")
                CType(e.Row.FindControl("txtPayAmt"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

                ' The row's from-account is compared with the undeposited funds account before the
                ' display name replaces the box text. hdnFromAccount keeps the plain ID, which
                ' fp_AcceptGridData reads back.
                If CType(e.Row.FindControl("txtFromAccount"), TextBox).Text.Trim() = System.Web.HttpContext.Current.Session("cUnDepositedFundAccount") Then
                    CType(e.Row.FindControl("hdnFromAccount"), HiddenField).Value = System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")
                    CType(e.Row.FindControl("txtFromAccount"), TextBox).Text = GetAccountDisplayName(CStr(System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")), False)
                    e.Row.Attributes.Add("onmousedown", "javascript:EnableDisableDepositsGrid(" & e.Row.RowIndex & ");")
                Else
                    CType(e.Row.FindControl("txtDepositorID"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','DepositorsAP','false','','','" + CType(e.Row.FindControl("hdnDepositorType"), HiddenField).ClientID + "',2);")
                    CType(e.Row.FindControl("txtDepositorID"), TextBox).Attributes.Add("autocomplete", "off")
                    CType(e.Row.FindControl("txtDepositorID"), TextBox).Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + CType(e.Row.FindControl("txtDepositorID"), TextBox).ClientID + "');")
                    CType(e.Row.FindControl("imgListDepositorID"), Image).Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=DepositorsAP&ReqObj=0&reqtextbxName=DepositorsAP&flts=false&checkAccountDisplayType=true','divFullList','" + CType(e.Row.FindControl("txtDepositorID"), TextBox).ClientID + "','false','" + CType(e.Row.FindControl("hdnDepositorType"), HiddenField).ClientID + "',1);")
                    CType(e.Row.FindControl("txtFromAccount"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccountsAP','false','','" + CType(e.Row.FindControl("txtFromAccount"), TextBox).ClientID + "','" + CType(e.Row.FindControl("hdnFromAccount"), HiddenField).ClientID + "','0',true,'',true);")
                    CType(e.Row.FindControl("txtFromAccount"), TextBox).Attributes.Add("autocomplete", "off")
                    CType(e.Row.FindControl("txtFromAccount"), TextBox).Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + CType(e.Row.FindControl("txtFromAccount"), TextBox).ClientID + "');ValidateTransaction(this," & e.Row.RowIndex & ",true);")
                    CType(e.Row.FindControl("imgListFromAccount"), Image).Attributes.Add("onclick", "javascript:GetFullList('WC=" & hdnPayAcctID.Value & "&txtBx=WriteCheckBankAccountAP&ReqObj=0&reqtextbxName=txtAccountID&flts=false&UnDepositedID=true&pfrmARRegister=true','divFullList','" + CType(e.Row.FindControl("txtFromAccount"), TextBox).ClientID + "',false,'" + CType(e.Row.FindControl("hdnFromAccount"), HiddenField).ClientID + "','0',false,true);")
                    ' A typed from-account moves to the hidden field as the ID, and the box then
                    ' shows its display name.
                    If CType(e.Row.FindControl("txtFromAccount"), TextBox).Text <> "" Then
                        CType(e.Row.FindControl("hdnFromAccount"), HiddenField).Value = CType(e.Row.FindControl("txtFromAccount"), TextBox).Text
                        CType(e.Row.FindControl("txtFromAccount"), TextBox).Text = GetAccountDisplayName(CType(e.Row.FindControl("txtFromAccount"), TextBox).Text, False)
                    End If
                End If
                If e.Row.Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositDetailTransactionID")).Text.Replace("&nbsp;", "").Trim() <> "" Then
                    ' Only lines with a real detail ID, not empty and not Guid.Empty, get the
                    ' handler on their tick box.
                    If e.Row.Cells(mdlWebUI.gp_GetCellIndex(gridUnDepositedPayments, "DepositDetailTransactionID")).Text.Replace("&nbsp;", "").Trim() <> Guid.Empty.ToString Then
                        CType(e.Row.FindControl("chkSelected"), CheckBox).Attributes.Add("onmousedown", "javascript:EnableDisableDepositsGrid(" & (e.Row.RowIndex) & ",true);")
                    End If
                End If
                CType(e.Row.FindControl("imgDepositorType"), Image).Enabled = False

            Case DataControlRowType.Footer
                ' The footer buttons follow the same permission rule as fp_SetSecurity for each
                ' mode.
                If ViewState("DepositMode") = "NEW" Then
                    CType(e.Row.FindControl("lnkNew"), LinkButton).Enabled = Session("AllowAddNew_Deposits")
                    lnkNewDeposit.Enabled = Session("AllowAddNew_Deposits")
                    lnkSave.Enabled = Session("AllowAddNew_Deposits")
                End If
                If ViewState("DepositMode") = "EDIT" Then
                    CType(e.Row.FindControl("lnkNew"), LinkButton).Enabled = Session("AllowUpdate_Deposits")
                    lnkNewDeposit.Enabled = Session("AllowUpdate_Deposits")
                    lnkSave.Enabled = Session("AllowUpdate_Deposits")
                End If
        End Select
    End Sub

    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        Call fp_Save()
    End Sub
    ''' <summary>
    ''' Reloads the tables for the selected deposit, or empty ones for a new deposit, then saves.
    ''' Page_Load also calls this method directly when the reconciliation answer comes back.
    ''' </summary>
    Private Sub fp_Save()
        If Not Session("CurrentSelectedDepositID") Is Nothing AndAlso Session("CurrentSelectedDepositID").ToString <> "" Then
            Call fp_FillDataTables(Session("CurrentSelectedDepositID"))
        Else
            Call fp_FillDataTables()
        End If
        Call fp_SaveDeposit()
        ' When ReconciledEntry is True, the current deposit stays on screen instead of being
        ' reset.
        If Session("ReconciledEntry") Is Nothing OrElse System.Web.HttpContext.Current.Session("ReconciledEntry") = False Then
            Call fp_NewDeposit()
        End If
    End Sub
    ''' <summary>
    ''' Deletes each ticked row of the previous-deposits grid in turn, each with its own
    ''' closing-date and reconciliation checks, then refreshes. With no ticked row it shows an alert
    ''' and does nothing; an empty grid returns with no message.
    ''' </summary>
    Private Sub fp_DeleteAll()
        Dim llSelected As Boolean
        Dim GrdRowIndx As Object
        If gridPreviousDeposits.Rows.Count > 0 Then
            llSelected = False
            For Each GrdRowIndx In gridPreviousDeposits.Rows
                If CType(GrdRowIndx.FindControl("chkSelected"), CheckBox).Checked = True Then
                    llSelected = True
                    Call fp_DeleteDeposit(GrdRowIndx)
                End If
            Next GrdRowIndx

            If llSelected = False Then
                Alert.Show("Please select a record to delete", "alert", False, "MID", "Information")
                Exit Sub
            End If
            Call fp_Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Reloads the full list before binding the new page.
    ''' </summary>
    Private Sub gridPreviousDeposits_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles gridPreviousDeposits.PageIndexChanging
        gridPreviousDeposits.PageIndex = e.NewPageIndex
        fp_GetPreviousDeposits()
    End Sub

    ''' <summary>
    ''' SelectDepositRow ticks the row, records its ID for fp_Save and opens the deposit in the
    ''' make-deposits view. DeleteRow deletes the deposit and reloads the list.
    ''' </summary>
    Private Sub gridPreviousDeposits_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles gridPreviousDeposits.RowCommand
        Dim lst_depositTransactionID As String
        Dim la_seletedRow As GridViewRow
        If e.CommandArgument = "SelectDepositRow" Then
            ViewState("DepositMode") = "EDIT"
            la_seletedRow = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            lst_depositTransactionID = la_seletedRow.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousDeposits, "DepositTransactionID")).Text
            CType(la_seletedRow.FindControl("chkSelected"), CheckBox).Checked = True
            Session("CurrentSelectedDepositID") = lst_depositTransactionID
            Call fp_EditDeposit(lst_depositTransactionID)
        ElseIf e.CommandArgument = "DeleteRow" Then
            la_seletedRow = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            Call fp_DeleteDeposit(la_seletedRow)
            Call fp_GetPreviousDeposits()
        End If
    End Sub

    ''' <summary>
    ''' Delete buttons are disabled without delete permission and get the confirm prompt only when
    ''' deletion is allowed.
    ''' </summary>
    Private Sub gridPreviousDeposits_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gridPreviousDeposits.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.Header
                If Not e.Row.FindControl("chkSelectHeader") Is Nothing Then
                    CType(e.Row.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" & CType(e.Row.FindControl("chkSelectHeader"), CheckBox).ClientID & "','chkSelected','gridPreviousDeposits',2)")
                End If
            Case DataControlRowType.DataRow
                CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Enabled = Session("AllowDelete_Deposits")
                If Session("AllowDelete_Deposits") = True Then
                    CType(e.Row.FindControl("imgDeleteButton"), LinkButton).Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to delete this record?')")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Each sort click flips the direction, so a second click reverses it. Both grids share the
    ''' same flag.
    ''' </summary>
    Private Sub gridUnDepositedPayments_Sorting(sender As Object, e As GridViewSortEventArgs) Handles gridUnDepositedPayments.Sorting
        fp_toggle = Not fp_toggle
        If Not Session("fdt_GridDepositsDataSource") Is Nothing Then
            Call fp_BindGrid(CType(Session("fdt_GridDepositsDataSource"), DataTable), gridUnDepositedPayments, e.SortExpression.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Reloads the list from the database with the chosen sort.
    ''' </summary>
    Private Sub gridPreviousDeposits_Sorting(sender As Object, e As GridViewSortEventArgs) Handles gridPreviousDeposits.Sorting
        fp_toggle = Not fp_toggle
        Call fp_GetPreviousDeposits(e.SortExpression.ToString())
    End Sub
    Private Sub lnkPrintDepositSlip_Click(sender As Object, e As EventArgs) Handles lnkPrintDepositSlip.Click
        Call fp_Print("Print", "DepositSlip")
    End Sub

    Private Sub lnkPrintDepositDetail_Click(sender As Object, e As EventArgs) Handles lnkPrintDepositDetail.Click
        Call fp_Print("Print", "DepositDetail")
    End Sub

    ''' <summary>
    ''' The journal prints the AP transactions of the ticked rows.
    ''' </summary>
    Private Sub lnkJournal_Click(sender As Object, e As EventArgs) Handles lnkJournal.Click
        Call fp_Print("Journal", "")
    End Sub

    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        Call fp_Refresh()
    End Sub

    Private Sub lnkDelete_Click(sender As Object, e As EventArgs) Handles lnkDelete.Click
        Call fp_DeleteAll()
    End Sub

    ''' <summary>
    ''' Jumps to the page where the new line will land, as the grid's AddDepositRow command does,
    ''' before appending a blank line.
    ''' </summary>
    Private Sub lnkNewDeposit_Click(sender As Object, e As EventArgs) Handles lnkNewDeposit.Click
        If fdt_GridDepositsDataSource.Rows.Count > 0 Then
            gridUnDepositedPayments.PageIndex = fdt_GridDepositsDataSource.Rows.Count \ gridUnDepositedPayments.PageSize
        End If
        Call fp_AddDepositAccountRow()
    End Sub

    ''' <summary>
    ''' A newly chosen account is saved as the user's display setting, and the bank account details
    ''' are refreshed for it.
    ''' </summary>
    Private Sub txtDepositTo_TextChanged(sender As Object, e As EventArgs) Handles txtDepositTo.TextChanged
        SaveDisplaySettings()
        Session("CurrentSelectedAccount") = hdnPayAcctID.Value
        gp_fillBankAccount(hdnPayAcctID.Value, -1, False, 0)
    End Sub

    ''' <summary>
    ''' Reads the 'name|ID' setting written by SaveDisplaySettings. With display type -1 the box
    ''' gets the text after the first dot of the name part; otherwise it gets the ID, and
    ''' SetDepositTo puts the full list entry in its place. For example, '1000 . Operating|1000'
    ''' gives 'Operating' and hidden ID 1000.
    ''' </summary>
    Private Sub GetDisplaySettings()

        Dim arr() As String
        Dim obj As String
        Dim ls_UserID As String

        Try
            ls_UserID = UCase(Session("gs_UserID"))
            obj = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MakeDeposits_DisplaySettings", "", True, ls_UserID, False)

            If obj <> "" Then
                arr = Split(obj, "|")


                If arr.Length > 0 Then
                    If hdnAcctDisplayType.Value = "-1" Then
                        txtDepositTo.Text = arr(0).Split(".")(1).Trim()
                    Else
                        txtDepositTo.Text = arr(1).Trim()
                        SetDepositTo()
                    End If

                    hdnPayAcctID.Value = arr(1)
                End If
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Copies the box text to the hidden ID. For the full display type it then replaces the box
    ''' text with the list entry whose part before the first dot matches; for example, '1000'
    ''' becomes '1000 . Operating'. MakeDepositsAP must already be in session.
    ''' </summary>
    Private Sub SetDepositTo()
        hdnPayAcctID.Value = txtDepositTo.Text
        If hdnAcctDisplayType.Value <> "-1" Then
            Dim myTbl As DataTable = CType(Session("MakeDepositsAP"), DataTable)
            Dim acctName As String
            Dim MydtRows() As DataRow = myTbl.Select("ID like '%" + txtDepositTo.Text + "%'")
            If MydtRows.Length > 0 AndAlso txtDepositTo.Text <> "" Then
                For i As Integer = 0 To MydtRows.Length - 1
                    acctName = MydtRows(i)(0).ToString().Split("|")(0)
                    If acctName <> "" Then
                        If txtDepositTo.Text.Trim() = acctName.Split(".")(0).Trim() Then
                            txtDepositTo.Text = acctName.Trim()
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes 'name|ID' for the current account. The name is the box text when it already contains
    ''' a dot, and 'ID . text' otherwise. For example, box 'Operating' with hidden ID 1000 gives
    ''' '1000 . Operating|1000'. The setting is first cleared and then written.
    ''' </summary>
    Private Sub SaveDisplaySettings()

        Dim strID As String
        Dim accNumber As String
        Dim accName As String
        Dim returnValue As String

        Try

            Dim userID As String = UCase(Session("gs_UserID"))
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "MakeDeposits_DisplaySettings", "", True, userID, False)

            strID = txtDepositTo.Text
            accNumber = hdnPayAcctID.Value

            accName = ""

            ' A dot means the box already holds the 'ID . Name' form.
            If strID.Split(".").Length > 1 Then
                accName = strID
            Else
                accName = hdnPayAcctID.Value & " . " & strID.Trim()
            End If

            returnValue = accName & "|" & accNumber
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "MakeDeposits_DisplaySettings", returnValue, True, userID, False)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' The export follows the tab recorded in hdnCurrentTab, and each array lists the column
    ''' indexes passed to gp_ExportToExcel for that grid.
    ''' </summary>
    Private Sub lnkSendToExcel_Click(sender As Object, e As EventArgs) Handles lnkSendToExcel.Click
        If hdnCurrentTab.Value = "lnkPreviousDeposits" Then
            'export previous deposit grid to excel.
            Dim liColArray() As Integer = {0, 5, 6, 7}
            gp_ExportToExcel(gridPreviousDeposits, liColArray, "Previous Deposits - Register")
        Else
            'export make deposit grid to excel.
            Dim liColArray() As Integer = {0, 7, 8, 9, 10, 11, 13, 14, 15}
            gp_ExportToExcel(gridUnDepositedPayments, liColArray, "Deposit Slips - Register")
        End If
    End Sub

    ''' <summary>
    ''' Turns an ID into plain GUID text for the queries above. TryParse accepts braces and ToString
    ''' drops them, so the callers add their own braces. Text that does not parse becomes
    ''' Guid.Empty's text.
    ''' </summary>
    Private Function ff_SqlGuid(ByVal psID As String) As String
        Dim lg_ID As Guid
        If Guid.TryParse(psID, lg_ID) Then
            Return lg_ID.ToString()
        End If
        Return Guid.Empty.ToString()
    End Function

    ''' <summary>
    ''' Prepares text for a quoted SQL literal: Nothing becomes empty through the concatenation, and
    ''' each single quote is doubled, so it's becomes it''s.
    ''' </summary>
    Private Function ff_SqlText(ByVal pValue As Object) As String
        Return CStr(pValue & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The empty override skips the base check that a control renders inside a server form, so
    ''' controls can be rendered on their own without that exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

End Class
