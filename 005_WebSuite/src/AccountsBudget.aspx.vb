' Runs the financial budget page, where a user builds a budget by account from last year's profit
' and loss figures, edits it, saves it, lists earlier budgets, deletes them and prints reports.
' Page_Load first runs the session, product and permission guards, then on the first request fills
' the lookup tables and calls lnkNew_Click, which loads the history rows into a working DataTable
' held in Session("dtTempPnL"). The grid only ever shows the top-level rows that GetParentRowTable
' picks out. Rows typed into the grid are merged back by AcceptGridChanges, and every bind
' recalculates the income, expense and profit labels from the whole session table. ViewState
' "Mode" ("New" or "Edit") and "BudgetAccountID" tell save, delete, refresh and the history loader
' which budget is open across postbacks.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web.UI.WebControls

Partial Class AccountsBudget
    Inherits BasePage
    ''' <summary>
    ''' Collects rows removed from the detail table. Page fields do not survive a postback, so
    ''' DeleteBudgetAccountDetail reloads this table from ViewState("DeletedBudgetAcctDetails")
    ''' before adding to it and writes it back afterwards.
    ''' </summary>
    Dim dt_DeleteBudgetAccountDetail As New DataTable

#Region "Page Events"

    ''' <summary>
    ''' The three guards run before anything else, and each one writes its message and ends the
    ''' response. The first-request setup runs only after all of them pass.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Verify that the current user has access to this page
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            ' Response.End stops the request here, so none of the later guards or setup run for an
            ' expired session.
            Response.End()
        End If

        ' Because of the first clause, this reduces to any non-empty Mode together with a product
        ' flavour other than Enterprise. The "HOST" clause is already covered by that test.
        If (Session("Mode") <> "" _
            AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") _
            Or (Session("Mode") = "HOST" _
            AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then

            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If

        ' Session values compare late-bound. A flag that was never set is Nothing, and Nothing
        ' compares equal to False, so a missing flag also blocks the page.
        If Session("MainSecurity_AccountsBudget") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        gp_AddGlobalClientVar(Me.Page)

        If IsPostBack = False Then
            ' Reads the per-user account display setting, with "-1" as the default. The value is
            ' copied into the session as well, so other requests can use it without reading the
            ' hidden field.
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            Session("AcctDisplayType") = hdnAcctDisplayType.Value
            ' Gives client script the culture's short date pattern in lower case with a two-digit
            ' year. For example, "M/d/yyyy" becomes "m/d/yy".
            currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            ' Permissions are loaded only on the first request, and later postbacks rely on the
            ' Allow*_FB session flags set here. This call has to come before the AllowRead_FB
            ' check that follows it.
            fp_GetFinancialBudgetSecurity()
            If Session("AllowRead_FB") = False Then
                Me.MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If
            fillCreatedByAjax()
            ' Fills the account autocomplete list. Filter option 1 also drops account types 1 and
            ' 0 in addition to type 10.
            fp_fillBudgetAccountsAjax("", -1, False, 1)
            ' Starting a new budget runs here, after both lookup tables are filled. It sets Mode
            ' to "New", fills in the default dates and loads the history grid.
            lnkNew_Click(Nothing, Nothing)

            'Set TogglePreBudgets
            ViewState("TogglePreBudgets") = True

            hdnCustomLabel.Value = "Financial " & Session("Budget_CustomLabel")
            lnkBudgetTab.Text = CStr(Session("Budget_CustomLabel"))
            lnkPreviousAcctBudgetsTab.Text = "Previous " & Session("Budget_CustomLabel")
        End If

        ' The client sets this form or query value to "1" to ask for a cleared grid. Only the
        ' "BudgetAccountDetails" session entry and the grid binding are reset;
        ' Session("dtTempPnL") is left as it is.
        If Request("hdnEditClearAll") IsNot Nothing AndAlso Request("hdnEditClearAll") <> "" AndAlso Request("hdnEditClearAll") = "1" Then
            ResetBudgetDetailAccountGrid()
        End If

        ' When the postback came from the percentage box, the grid is rebound from the session
        ' table, showing its top-level rows in the default order.
        If Request.Form(postEventSourceID) = "txtPercIncrease" Then

            fp_BindGrid(GetParentRowTable(CType(Session("dtTempPnL"), DataTable)), gridBudAccounts)
        End If

    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal or a DataTable
    ''' filter. Convert.ToString turns Nothing into an empty string, so a missing session value
    ''' gives "".
    ''' </summary>
    Private Function fp_EscapeQuotes(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the rows to display: those with no parent account. An empty input adds a blank entry
    ''' row through AcceptGridChanges and returns the input unchanged. AcceptGridChanges only calls
    ''' back here when its table has rows, so the two methods do not recurse forever.
    ''' </summary>
    Private Function GetParentRowTable(dt As DataTable,
                                       Optional ByVal isEditMode As Boolean = False) As DataTable
        If dt.Rows.Count = 0 Then
            AcceptGridChanges(True)
            Return dt
        End If
        If dt.Rows.Count > 0 Then
            ' The filter matches both a NULL parent and an empty string. CopyToDataTable builds a
            ' new table, so rows added to the result later do not reach the session table.
            Dim parentRow() As DataRow = dt.Select("ParentAccountID Is NULL OR ParentAccountID=''")
            If parentRow.Length > 0 Then
                dt = parentRow.CopyToDataTable()
            Else
                'The function should come to this block only when user is editing existing BudgetAccount
                If ViewState("BudgetAccountID") IsNot Nothing AndAlso ViewState("BudgetAccountID") <> "" Then
                    ' This branch runs when every row has a parent and a saved budget is open. It
                    ' builds an empty table with the detail columns (the schema-only query returns
                    ' no rows) and adds one blank entry row. The date boxes must hold valid dates,
                    ' because they are converted even though the schema query ignores them.
                    dt = GetProfiltandLossTable(CStr(ViewState("BudgetAccountID")), CStr(Convert.ToDateTime(txtStartDate.Text).AddYears(-1).Date), CStr(Convert.ToDateTime(txtEndDate.Text).AddYears(-1).Date), True)

                    Dim newRow As DataRow = dt.NewRow()
                    newRow("BudgetAccountDetailID") = Guid.NewGuid()
                    newRow("BudgetAccountID") = ViewState("BudgetAccountID")

                    ' Remembers the blank row's id, so AcceptGridChanges gives the same
                    ' BudgetAccountDetailID to the row once the user fills it in.
                    Session("NewBudgetAccountDetailID") = newRow("BudgetAccountDetailID")
                    dt.Rows.Add(newRow)
                    dt.AcceptChanges()
                End If
            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Sets the five AllowX_FB session flags for this page. All of them start as allowed. When
    ''' security is on and the user is not SUPERVISOR, any field stored as 0 turns its flag off, and
    ''' an exception turns all five off.
    ''' </summary>
    Private Sub fp_GetFinancialBudgetSecurity()

        ''Then under No option are allow all 
        ''Read, Update, Delete, Add, Print permissions 
        Dim BudgetSecValues(5) As Byte
        Dim i As Int16
        For i = 0 To BudgetSecValues.Length - 1
            ' Each slot defaults to 1, meaning allowed. Only indexes 0 to 4 are read later.
            BudgetSecValues(i) = CType("1", Byte)
        Next

        Session("AllowRead_FB") = True
        Session("AllowUpdate_FB") = True
        Session("AllowDelete_FB") = True
        Session("AllowAdd_FB") = True
        Session("AllowPrint_FB") = True


        Try

            'Now first check whether Security enforcement is on or off
            If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                Dim sSecurityInfo As String
                Dim DBRowLocation As Int16


                'If enforcement is on then load up current user permissions for this event
                sSecurityInfo = gf_GetSecuritySettings(76, Session("gs_UserID").ToString, CType(Session("cnGlobal"), OleDbConnection), True, False)

                ' Turns empty fields into "1" so a blank permission counts as allowed. Replace
                ' does not overlap matches, so it is repeated: "|||" becomes "|1||" after the
                ' first pass and "|1|1|" after the second.
                sSecurityInfo = sSecurityInfo.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                If Left(sSecurityInfo, 1) = "|" Then
                    ' Strips the first and last characters. For example, "|1|0|1|" (length 7)
                    ' becomes Mid(s, 2, 5) = "1|0|1".
                    sSecurityInfo = Mid(sSecurityInfo, 2, sSecurityInfo.Length - 2)
                End If

                ' Steps over the separators by reading every second character. With "1|0|1", i
                ' takes the values 0, 2 and 4, giving slot values 1, 0 and 1.
                For i = 0 To Len(Trim(sSecurityInfo)) - 1 Step 2
                    Try
                        ' Each slot is set back to 1 first, so a character that does not convert
                        ' to a Byte leaves that permission allowed. Positions past the array end
                        ' throw in both Try blocks and are ignored.
                        BudgetSecValues(DBRowLocation) = CType("1", Byte)
                    Catch
                    End Try
                    Try
                        BudgetSecValues(DBRowLocation) = CType(sSecurityInfo.Substring(i, 1), Byte)
                    Catch
                    End Try

                    DBRowLocation += 1

                Next
                ' Only an exact 0 revokes a permission. Any other digit leaves it allowed.
                If BudgetSecValues(0) = 0 Then Session("AllowRead_FB") = False
                If BudgetSecValues(1) = 0 Then Session("AllowUpdate_FB") = False
                If BudgetSecValues(2) = 0 Then Session("AllowDelete_FB") = False
                If BudgetSecValues(3) = 0 Then Session("AllowAdd_FB") = False
                If BudgetSecValues(4) = 0 Then Session("AllowPrint_FB") = False
            End If 'do not enforce permissions 


        Catch ex As Exception
            ' The exception is logged and swallowed. All permissions are then turned off.
            Session("AllowRead_FB") = False
            Session("AllowUpdate_FB") = False
            Session("AllowDelete_FB") = False
            Session("AllowAdd_FB") = False
            Session("AllowPrint_FB") = False
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the SQL Server query for the history rows. It returns one row per account whose
    ''' ExcludeFromBalanceSheet is -1 and whose type is not 10. PreviousAmount is the sum of that
    ''' account's ProfitAndLossAccrual amounts between the two dates, and Amount, the memo,
    ''' PercentageChange and Difference are left NULL for the user to fill. NEWID gives every row a
    ''' fresh detail id.
    ''' </summary>
    Private Function GetProfiltandLossTable(ByVal ls_BudgetAccountID As String,
                                            ByVal PLStartDate As String,
                                            ByVal PLEndDate As String,
                                            Optional ByVal isSchemaOnly As Boolean = False) As DataTable
        Dim dtTempPnL As DataTable = Nothing
        Dim ls_Sql As String = ""
        ls_Sql = " SELECT NEWID() AS BudgetAccountDetailID,CAST('" & ls_BudgetAccountID & "' AS UNIQUEIDENTIFIER) AS BudgetAccountID,al.AccountID,MAX(al.ParentAccountID) AS ParentAccountID, "
        ls_Sql += " MAX(CONVERT(NVARCHAR(MAX), ClassID)) AS ClassID,CAST(NULL AS NVARCHAR(MAX)) AS BudgetAccountMemo,SUM(pnl.PreviousAmount) AS PreviousAmount,MAX(Cast(NUll AS Money)) AS Amount,CAST(NULL AS NVARCHAR(MAX)) AS PercentageChange, "
        ' CreatedOn and LastUpdated are today's UTC date formatted by MakeUSDATE. LastUpdatedBy is
        ' the fixed literal 'SUPERVISOR', while CreatedBy is the session user with its quotes
        ' doubled.
        ls_Sql += " CAST(NULL AS NVARCHAR(MAX)) AS Difference,CAST('" & CStr(MakeUSDATE(Date.UtcNow.Date, False)) & "' AS DATETIME) AS CreatedOn,'" & fp_EscapeQuotes(Session("gs_UserID")) & "' AS CreatedBy,CAST('" & CStr(MakeUSDATE(Date.UtcNow.Date, False)) & "' AS DATETIME) AS LastUpdated,'SUPERVISOR' AS LastUpdatedBy,MAX(atl.AccountTypeName) AS AccountTypeName, "
        ls_Sql += " MAX(al.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel from AccountList al "

        ls_Sql += " LEFT JOIN "
        ' The inner query sums Amount per account, then exposes that sum as PreviousAmount. The
        ' outer query sums that column again, one row per account.
        ls_Sql += " (Select NEWID() AS BudgetAccountDetailID,CAST('" & ls_BudgetAccountID & "' AS UNIQUEIDENTIFIER) AS BudgetAccountID,al.AccountID,MAX(al.ParentAccountID) AS ParentAccountID, "
        ls_Sql += " MAX(CONVERT(NVARCHAR(MAX), ClassID)) AS ClassID,CAST(NULL AS NVARCHAR(MAX)) AS BudgetAccountMemo,SUM(pnl.Amount) AS PreviousAmount,MAX(Cast(NUll AS Money)) AS Amount,CAST(NULL AS NVARCHAR(MAX)) AS PercentageChange, "
        ls_Sql += " CAST(NULL AS NVARCHAR(MAX)) AS Difference,'" & CStr(MakeUSDATE(Date.UtcNow.Date, False)) & "' AS CreatedOn,'" & fp_EscapeQuotes(Session("gs_UserID")) & "' AS CreatedBy,'" & CStr(MakeUSDATE(Date.UtcNow.Date, False)) & "' AS LastUpdated,'SUPERVISOR' AS LastUpdatedBy,MAX(atl.AccountTypeName) AS AccountTypeName, "
        ls_Sql += " MAX(al.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel "
        ls_Sql += " from AccountList al  "
        ls_Sql += " left JOIN ProfitAndLossAccrual pnl on al.AccountID=pnl.AccountID   "
        ls_Sql += " left JOIN AccountTypeList atl on al.AccountTypeID=atl.AccountTypeID "

        ' The dates are converted with CDate here, before the schema-only branch can replace the
        ' query. Both arguments must therefore parse as dates in every mode.
        ls_Sql += " where al.ExcludeFromBalanceSheet=-1 AND al.AccountTypeID <> 10 AND pnl.InvoiceDate BETWEEN '" & MakeUSDATE(CDate(PLStartDate), False) & "' AND '" & MakeUSDATE(CDate(PLEndDate), False) & "' "
        If isSchemaOnly Then
            ' Replaces the whole query with a zero-row select (WHERE 1=2) over BudgetAccountDetail
            ' that has the same column names. It yields an empty table of the right shape for
            ' entry rows.
            ls_Sql = " SELECT BudgetAccountDetailID,BudgetAccountID,AccountID,CAST(NULL AS NVARCHAR(MAX)) AS ParentAccountID,ClassID,BudgetAccountMemo,Amount,Amount AS PreviousAmount, "
            ls_Sql += " CAST(NULL AS NVARCHAR(MAX)) AS PercentageChange,CAST(NULL AS MONEY) AS [Difference],CreatedOn,CreatedBy,LastUpdated,LastUpdatedBy,CAST(NULL AS NVARCHAR(MAX)) AS AccountTypeName, "
            ls_Sql += " CAST(NULL AS SMALLINT) AS DisplayOrder,	CAST(NULL AS SMALLINT) AS AccountLevel FROM BudgetAccountDetail bad "
            ls_Sql += " WHERE 1=2 "
        Else
            ' Closes the inner query and left-joins it back to AccountList. Accounts with no
            ' postings in the range still appear, with a NULL PreviousAmount.
            ls_Sql += " GROUP BY al.AccountID) pnl ON al.accountID=pnl.AccountID LEFT JOIN AccountTypeList atl on al.AccountTypeID=atl.AccountTypeID" +
        " where al.ExcludeFromBalanceSheet=-1  AND al.AccountTypeID <> 10 " +
        " GROUP BY al.AccountID "
        End If
        dtTempPnL = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Sql, True)

        Return dtTempPnL
    End Function

    ''' <summary>
    ''' Loads history rows for a new budget into Session("dtTempPnL") and binds the top-level rows.
    ''' DateChanged True uses the given dates as they are. False moves both dates back one year: a
    ''' budget period of 1/1/2025 to 12/31/2025 reads history from 1/1/2024 to 12/31/2024.
    ''' </summary>
    Private Sub fp_fillGridWithProfitLossData(startDate As String, endDate As String,
                                              Optional ByVal DateChanged As Boolean = False, Optional ByVal isSchemaOnly As Boolean = False)
        Dim PLEndtDate, PLstartdate As Date
        Dim dr As DataRow

        Try
            If DateChanged Then
                PLstartdate = CType(startDate, DateTime)
                PLEndtDate = CType(endDate, DateTime)
            Else

                PLstartdate = CType(Convert.ToDateTime(startDate).AddYears(-1).Date, DateTime)
                PLEndtDate = CType(Convert.ToDateTime(endDate).AddYears(-1).Date, DateTime)
                startDate = PLstartdate
                endDate = PLEndtDate

            End If


            ' Only a new budget is loaded. In Edit mode nothing happens, so changing the dates of
            ' a saved budget does not reload its history.
            If ViewState("Mode") = "New" Then
                Dim dtTempPnL As New DataTable
                dr = Nothing
                Dim ls_Sql As String = ""
                ' This id becomes the BudgetAccountID of every row in the working table. It is
                ' kept in the session because AcceptGridChanges and lnkClearAll_Click stamp it on
                ' rows they add.
                Dim ls_BudgetAccountID As String = Guid.NewGuid.ToString
                Session("ls_BudgetAccountID") = ls_BudgetAccountID
                ' SQL Server uses GetProfiltandLossTable. Any other provider uses the Access/Jet
                ' syntax below, with braces around GUID literals and # around dates.
                If (Session("gs_DataProvider").ToUpper = "SQL") Then
                    dtTempPnL = GetProfiltandLossTable(ls_BudgetAccountID, PLstartdate, PLEndtDate)
                Else
                    ' With WHERE 1=2 this returns no rows; it only gives dtTempPnL its columns.
                    ' The rows themselves are copied in by hand from the second query.
                    ls_Sql = " Select {00000000-0000-0000-0000-000000000000} As BudgetAccountDetailID, {" & ls_BudgetAccountID & "} As BudgetAccountID, AccountID,ParentAccountID,ClassID,CStr('') AS BudgetAccountMemo,Amount , Amount As PreviousAmount, CStr('') AS PercentageChange, CStr('') AS Difference , #" & CStr(MakeUSDATE(Date.UtcNow.Date, False)) &
                        "# AS CreatedOn, '" & fp_EscapeQuotes(Session("gs_UserID")) & "' AS CreatedBy,#" & CStr(MakeUSDATE(Date.UtcNow.Date, False)) &
                        "# AS LastUpdated, '" & fp_EscapeQuotes(Session("gs_UserID")) & "' AS LastUpdatedBy , CStr('') AS AccountTypeName,DisplayOrder,AccountLevel FROM ( SELECT * FROM ProfitAndLossAccrual WHERE InvoiceDate BETWEEN #" &
                        MakeUSDATE(PLstartdate, False) & "# AND #" & MakeUSDATE(PLEndtDate, False) & "#) BudgetAccountDetail  where 1=2"
                    dtTempPnL = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Sql, True)
                    dr = Nothing
                    ' Two sets are unioned. One is each account with accruals in the range, summed
                    ' per account. The other is the parents of those accounts, with zero amounts,
                    ' so a parent shows even without its own postings. The outer GROUP BY sums an
                    ' account that appears in both sets into one row, ordered by DisplayOrder.
                    ls_Sql = " SELECT AA.AccountID AS AccountID,MAX(AA.ParentAccountID) AS ParentAccountID,SUM(AA.Amount) AS Amount,SUM(AA.Amount) AS PreviousAmount, "
                    ls_Sql += " MAX(AA.ClassID) AS ClassID,MAX(AA.AccountTypeName) AS AccountTypeName,MAX(AA.DisplayOrder) AS DisplayOrder,	MAX(AA.AccountLevel) AS AccountLevel "
                    ls_Sql += " FROM ( "
                    ls_Sql += " SELECT BudgetAccountDetail.AccountID AS AccountID , BudgetAccountDetail.ParentAccountID AS ParentAccountID,BudgetAccountDetail.Amount AS Amount, "
                    ls_Sql += " Amount AS PreviousAmount,BudgetAccountDetail.ClassID AS ClassID,BudgetAccountDetail.AccountTypeName AS AccountTypeName,BudgetAccountDetail.DisplayOrder AS DisplayOrder, "
                    ls_Sql += " BudgetAccountDetail.AccountLevel AS AccountLevel "
                    ls_Sql += " FROM ( "

                    ls_Sql += " SELECT MAX(pala.AccountID) AS AccountID,MAX(pala.ParentAccountID) AS ParentAccountID,SUM(pala.Amount) AS Amount,SUM(pala.Amount) AS PreviousAmount, "
                    ls_Sql += " MAX(pala.ClassID) AS ClassID , MAX(atl.AccountTypeName) AS AccountTypeName,MAX(pala.DisplayOrder) AS DisplayOrder,MAX(pala.AccountLevel) AS AccountLevel "
                    ls_Sql += "  FROM ProfitAndLossAccrual pala "
                    ls_Sql += " INNER JOIN  "
                    ls_Sql += " AccountTypeList atl "
                    ls_Sql += " ON pala.AccountTypeID = atl.AccountTypeID "
                    ls_Sql += " WHERE atl.ExcludeFromBalanceSheet = -1 AND pala.InvoiceDate BETWEEN #" & MakeUSDATE(PLstartdate, False) & "# AND #" & MakeUSDATE(PLEndtDate, False) & "# GROUP BY  pala.AccountID ) AS BudgetAccountDetail  "
                    ls_Sql += " UNION  "
                    ls_Sql += " SELECT	al.AccountID,MAX(al.ParentAccountID) AS ParentAccountID,CCur(0) AS Amount,CCur(0) AS PreviousAmount,MAX(pnl.ClassID) AS ClassID,		 "
                    ls_Sql += " MAX(pnl.AccountTypeName) AS AccountTypeName,MAX(al.DisplayOrder) AS DisplayOrder,MAX(al.AccountLevel) AS AccountLevel FROM AccountList al  "
                    ls_Sql += " LEFT JOIN   "
                    ls_Sql += " (SELECT	BudgetAccountDetail.AccountID,BudgetAccountDetail.ParentAccountID,CCur(0) AS Amount,CCur(0) AS PreviousAmount,BudgetAccountDetail.ClassID AS ClassID,  "
                    ls_Sql += " BudgetAccountDetail.AccountTypeName AS AccountTypeName,	DisplayOrder,AccountLevel "
                    ls_Sql += " FROM ( "
                    ls_Sql += " SELECT	MAX(pala.AccountID) AS AccountID,SUM(pala.Amount) AS Amount,MAX( pala.ClassID) AS ClassID,MAX(atl.AccountTypeName) AS AccountTypeName,  "
                    ls_Sql += " MAX(pala.DisplayOrder) AS DisplayOrder,MAX(pala.ParentAccountID) AS ParentAccountID,MAX(pala.AccountLevel) AS AccountLevel FROM ProfitAndLossAccrual pala  "
                    ls_Sql += " INNER JOIN AccountTypeList atl "
                    ls_Sql += " ON pala.AccountTypeID = atl.AccountTypeID "
                    ls_Sql += " WHERE atl.ExcludeFromBalanceSheet = -1 AND pala.InvoiceDate BETWEEN #" & MakeUSDATE(PLstartdate, False) & "# AND #" & MakeUSDATE(PLEndtDate, False) & "# "
                    ls_Sql += " GROUP BY pala.AccountID) BudgetAccountDetail) AS pnl "
                    ' al here is the parent: it is matched to the ParentAccountID of each account
                    ' that had postings.
                    ls_Sql += " ON al.AccountID = pnl.ParentAccountID "
                    ls_Sql += " WHERE pnl.AccountID IS NOT NULL AND al.ExcludeFromBalanceSheet = -1 "
                    ls_Sql += " GROUP BY al.AccountID) AS AA "
                    ls_Sql += " GROUP BY 	aa.AccountID,aa.DisplayOrder "
                    ls_Sql += " ORDER BY aa.DisplayOrder "

                    Dim cmd As OleDbCommand
                    Dim rd As OleDbDataReader
                    cmd = New OleDbCommand(ls_Sql, CType(Session("cnGlobal"), OleDbConnection))
                    rd = cmd.ExecuteReader
                    ' The command is disposed while the reader stays open. The reader is read to
                    ' the end and then closed below.
                    cmd.Dispose()
                    Dim tr As DataRowCollection
                    tr = Nothing
                    While rd.Read()

                        dr = Nothing
                        dr = dtTempPnL.NewRow()
                        ' Ids are written in braces to match the Jet GUID literals in the shape
                        ' query.
                        dr.Item("BudgetAccountDetailID") = "{" & Guid.NewGuid().ToString & "}"
                        dr.Item("BudgetAccountID") = "{" & ls_BudgetAccountID & "}"
                        dr.Item("AccountID") = rd.Item("AccountID")
                        dr.Item("ParentAccountID") = rd.Item("ParentAccountID")
                        dr.Item("ClassID") = rd.Item("ClassID")
                        dr.Item("BudgetAccountMemo") = DBNull.Value
                        ' On this path Amount is pre-filled with last year's sum, the same as
                        ' PreviousAmount. On the SQL Server path Amount starts NULL.
                        dr.Item("Amount") = rd.Item("Amount")
                        dr.Item("CreatedOn") = Date.UtcNow
                        dr.Item("CreatedBy") = Session("gs_UserID")
                        dr.Item("LastUpdated") = Date.UtcNow
                        dr.Item("LastUpdatedBy") = Session("gs_UserID")
                        dr.Item("PreviousAmount") = rd.Item("PreviousAmount")
                        dr.Item("PercentageChange") = DBNull.Value
                        dr.Item("Difference") = DBNull.Value
                        dr.Item("AccountTypeName") = rd.Item("AccountTypeName")
                        dr.Item("DisplayOrder") = rd.Item("DisplayOrder")
                        dr.Item("AccountLevel") = rd.Item("AccountLevel")
                        dtTempPnL.Rows.Add(dr)
                    End While
                    rd.Close()
                End If
                ' The same table is stored under both session keys. DeleteBudgetAccountDetail and
                ' ResetBudgetDetailAccountGrid use "BudgetAccountDetails"; the other methods use
                ' "dtTempPnL".
                Session("dtTempPnL") = dtTempPnL
                Session("BudgetAccountDetails") = dtTempPnL
                fp_BindGrid(GetParentRowTable(dtTempPnL), gridBudAccounts)

            End If

        Catch ex As Exception
            ' Failures are logged and swallowed, and the grid keeps whatever it was bound to
            ' before.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub


    Private Sub fp_APBudgetDetails(Optional ByVal lb_SchemaOnly As Boolean = False,
                                   Optional ByVal BudgetAccountID As String = "")
        Try
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub fp_GetSelectedBudgetDetails(Optional ByVal lb_SchemaOnly As Boolean = False,
                                   Optional ByVal BudgetAccountID As String = "")
        Dim dtTempPnL As DataTable = Nothing
        Dim BudgetAcctDetailObj As mdlAP.BudgetAccountDetail
        Try
            BudgetAcctDetailObj = New mdlAP.BudgetAccountDetail
            ' Loads the saved detail rows for one budget through mdlAP.BudgetAccountDetail,
            ' passing the date boxes as text. Callers must therefore fill txtStartDate and
            ' txtEndDate first, as fp_GetBudgetDetails does.
            dtTempPnL = BudgetAcctDetailObj.GetBudgetAccountDetailsTable(lb_SchemaOnly, BudgetAccountID, txtStartDate.Text, txtEndDate.Text)
            Session("dtTempPnL") = dtTempPnL
            Session("BudgetAccountDetails") = dtTempPnL
            dtTempPnL = GetParentRowTable(dtTempPnL)
            fp_BindGrid(dtTempPnL, gridBudAccounts)
            fp_CalCulateTotalAmount()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' With no sort expression and hdnDisableSort "False", the view is sorted by AccountID
    ''' ascending and the toggle is reset. Any other hdnDisableSort value leaves the view
    ''' unsorted unless an expression is passed.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        Dim dv As DataView = Nothing
        dv = pDt.DefaultView
        ' hdnDisableSort is compared as text. Only the exact string "False" turns on the default
        ' AccountID sort.
        If pSortExpression = "" AndAlso hdnDisableSort.Value = "False" Then
            pSortExpression = "AccountID"

            fp_toggle = True
        End If

        If pSortExpression <> "" Then

            If fp_toggle Then
                dv.Sort = pSortExpression + " ASC"

            Else
                dv.Sort = pSortExpression + " DESC"

            End If

        End If
        ' Clearing DataSource first makes sure the new view replaces the old one before DataBind.
        pGrid.DataSource = Nothing
        pGrid.DataSource = dv
        pGrid.DataBind()

        ' The totals are read from Session("dtTempPnL"), not from pDt. The labels therefore
        ' include child rows the grid does not show.
        CalculateLabelTotals()

    End Sub

    ''' <summary>
    ''' Sums the amount text boxes of the grid rows on the current page, skipping blank ones. Text
    ''' that does not convert to Decimal is logged, and the function then returns the Decimal
    ''' default, 0.
    ''' </summary>
    Private Function AccountsTotalAmount() As Decimal
        Dim Total As Decimal
        Dim i As Integer
        Try
            Total = 0
            For i = 0 To gridBudAccounts.Rows.Count - 1
                If CType(gridBudAccounts.Rows(i).FindControl("txtAccountAmount"), TextBox).Text <> "" Then
                    Total = Total + CType(CType(gridBudAccounts.Rows(i).FindControl("txtAccountAmount"), TextBox).Text, Decimal)
                End If
            Next
            Return Total
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies rows the user typed into the grid into Session("dtTempPnL"), then rebinds the
    ''' top-level rows. AddNewRecord True, or an empty result, appends one blank entry row. A grid
    ''' row is copied only if it is marked new, has both an account and an amount, and that account
    ''' is not already in the table. Existing rows are never updated here.
    ''' </summary>
    Private Sub AcceptGridChanges(Optional ByVal AddNewRecord As Boolean = False,
                                  Optional ByVal isUpdate As Boolean = False)
        If Session("dtTempPnL") IsNot Nothing Then
            Dim dtTempPnL As DataTable
            Dim newrow As DataRow
            Dim accountID As String
            Dim amountValue As String
            Dim alreadyExist As Boolean
            Dim dtTemp() As DataRow
            Dim hdnIsNewEntry As HiddenField
            Dim rowNumber As Integer

            dtTempPnL = CType(Session("dtTempPnL"), DataTable)
            For rowNumber = 0 To gridBudAccounts.Rows.Count - 1
                hdnIsNewEntry = CType(gridBudAccounts.Rows(rowNumber).FindControl("hdnIsNewEntry"), HiddenField)
                accountID = CType(gridBudAccounts.Rows(rowNumber).FindControl("hdnAccountID"), HiddenField).Value
                amountValue = CType(gridBudAccounts.Rows(rowNumber).FindControl("txtAccountAmount"), TextBox).Text
                alreadyExist = False

                dtTemp = Nothing
                ' The account id is quote-escaped inside the filter. A match means the account is
                ' already budgeted, and the typed row is skipped.
                dtTemp = dtTempPnL.[Select]("AccountID='" + fp_EscapeQuotes(accountID) + "'")
                If dtTemp.Length > 0 Then
                    alreadyExist = True
                Else
                    alreadyExist = False
                End If

                If hdnIsNewEntry.Value = "True" AndAlso alreadyExist = False _
                                            AndAlso accountID <> "" AndAlso amountValue <> "" Then
                    Dim Amount As Double = 0
                    Dim previousAmount As Double = 0
                    Dim difference As Double = 0
                    Dim percentageChange As Double = 0

                    newrow = dtTempPnL.NewRow()

                    ' Uses the id stored when the blank row was created, so the detail row keeps
                    ' the id it was shown with.
                    newrow("BudgetAccountDetailID") = Session("NewBudgetAccountDetailID")

                    newrow("BudgetAccountID") = Session("ls_BudgetAccountID")
                    newrow("AccountID") = CType(gridBudAccounts.Rows(rowNumber).FindControl("hdnAccountID"), HiddenField).Value
                    ' The type name comes from the rendered grid cell, found by column name
                    ' through gp_GetCellIndex.
                    newrow("AccountTypeName") = CStr(gridBudAccounts.Rows(rowNumber).Cells(gp_GetCellIndex(gridBudAccounts, "AccountTypeName")).Text)


                    newrow("Amount") = CType(CType(gridBudAccounts.Rows(rowNumber).FindControl("txtAccountAmount"), TextBox).Text, Decimal)
                    newrow("BudgetAccountMemo") = CType(gridBudAccounts.Rows(rowNumber).FindControl("txtMemo"), TextBox).Text
                    newrow("PreviousAmount") = 0

                    Amount = CType(newrow("Amount"), Decimal)
                    previousAmount = CType(newrow("PreviousAmount"), Decimal)
                    ' Difference is Amount minus PreviousAmount, rounded away from zero to
                    ' gs_DecimalPlacesForRates places.
                    newrow("Difference") = Decimal.Round(Amount - previousAmount, gs_DecimalPlacesForRates, System.MidpointRounding.AwayFromZero)
                    ' PreviousAmount is always 0 for a typed row, so only the first two branches
                    ' can run, and neither divides by zero. Amount 500 gives Difference 500 and
                    ' +100 %; Amount 0 or less gives -100 %.
                    If previousAmount = 0 AndAlso Amount > 0 Then
                        percentageChange = Decimal.Round(100, gs_DecimalPlacesForRates, System.MidpointRounding.AwayFromZero)
                    ElseIf previousAmount = 0 Then
                        percentageChange = Decimal.Round(-100, gs_DecimalPlacesForRates, System.MidpointRounding.AwayFromZero)
                    Else
                        percentageChange = Decimal.Round(CDec(difference) / CDec(previousAmount) * 100, gs_DecimalPlacesForRates, System.MidpointRounding.AwayFromZero)
                    End If

                    newrow("PercentageChange") = percentageChange

                    dtTempPnL.Rows.Add(newrow)
                    ' The stored id is cleared once used, so it cannot be given to a second row.
                    Session("NewBudgetAccountDetailID") = Nothing

                    ' Resetting the flag stops the same grid row being added again on a later
                    ' merge.
                    CType(gridBudAccounts.Rows(rowNumber).FindControl("hdnIsNewEntry"), HiddenField).Value = "False"
                End If
            Next

            Session("dtTempPnL") = dtTempPnL

            If dtTempPnL.Rows.Count > 0 Then
                ' From here on dtTempPnL refers to the display rows, usually a copy. A blank row
                ' added below goes only into that copy, which is why its id is remembered in the
                ' session.
                dtTempPnL = GetParentRowTable(dtTempPnL)
            End If

            If AddNewRecord = True OrElse dtTempPnL.Rows.Count = 0 Then
                newRow = dtTempPnL.NewRow()
                newRow("BudgetAccountDetailID") = Guid.NewGuid()
                newRow("BudgetAccountID") = Session("ls_BudgetAccountID")

                Session("NewBudgetAccountDetailID") = newRow("BudgetAccountDetailID")
                dtTempPnL.Rows.Add(newRow)
            End If

            ' Marks every row Unchanged, so a later Delete on these rows leaves them in place with
            ' state Deleted instead of removing them.
            dtTempPnL.AcceptChanges()

            fp_BindGrid(dtTempPnL, gridBudAccounts)


        End If
    End Sub

    Private Sub fp_CalCulateTotalAmount()
        Try


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the "BudgetAccountDetails" entry and the grid; Session("dtTempPnL") is not
    ''' touched.
    ''' </summary>
    Private Sub ResetBudgetDetailAccountGrid()
        Session("BudgetAccountDetails") = Nothing

        gridBudAccounts.DataSource = Nothing
        gridBudAccounts.DataBind()
    End Sub

    ''' <summary>
    ''' Removes the row with the given detail id, plus every row that has no AccountID (blank entry
    ''' rows), from the session detail table. Each removed row is copied into a table of deleted
    ''' rows kept in ViewState, so deletes on later postbacks add to the same list.
    ''' </summary>
    Private Sub DeleteBudgetAccountDetail(BudgetAccountDetailID As String)
        Dim dt As DataTable
        If Session("BudgetAccountDetails") IsNot Nothing Then
            dt = CType(Session("BudgetAccountDetails"), DataTable)

            If ViewState("DeletedBudgetAcctDetails") IsNot Nothing Then
                dt_DeleteBudgetAccountDetail = CType(ViewState("DeletedBudgetAcctDetails"), DataTable)
            Else
                dt_DeleteBudgetAccountDetail = dt.Clone()
            End If


            If dt.Rows.Count >= 1 Then
                Dim i, j As Integer
                For i = 0 To dt.Rows.Count - 1
                    ' Rows already marked Deleted are skipped. Their fields can no longer be read
                    ' in the current version.
                    If dt.Rows(i).RowState <> DataRowState.Deleted Then
                        ' The argument must be GUID text, because Guid.Parse throws otherwise.
                        ' Only the first match is removed.
                        If CType(CType(dt.Rows(i).Item("BudgetAccountDetailID"), Guid), Guid) = Guid.Parse(BudgetAccountDetailID) Then
                            dt_DeleteBudgetAccountDetail.ImportRow(dt.Rows(i))
                            dt.Rows(i).Delete()
                            Exit For
                        End If
                    End If
                Next
                For j = 0 To dt.Rows.Count - 1
                    If dt.Rows.Count > 0 AndAlso dt.Rows(j).RowState <> DataRowState.Deleted Then
                        ' DBNull is tested first, because comparing a DBNull AccountID with ""
                        ' would throw.
                        If IsDBNull(dt.Rows(j)("AccountID")) OrElse dt.Rows(j)("AccountID") = "" Then
                            dt_DeleteBudgetAccountDetail.ImportRow(dt.Rows(j))
                            dt.Rows(j).Delete()
                        End If
                    End If
                Next
            End If


            Session("BudgetAccountDetails") = dt
            ViewState("DeletedBudgetAcctDetails") = dt_DeleteBudgetAccountDetail

            fp_BindGrid(dt, gridBudAccounts)
        End If
    End Sub


#End Region

#Region "Grid Events"

    ''' <summary>
    ''' "DeleteRow" carries the detail id as its CommandArgument. "AddNewAccount" merges the typed
    ''' rows and appends a fresh blank row.
    ''' </summary>
    Private Sub gridBudAccounts_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridBudAccounts.RowCommand
        If e.CommandName = "DeleteRow" Then
            Dim BudgetAccountDetailID As String = e.CommandArgument.ToString()
            DeleteBudgetAccountDetail(BudgetAccountDetailID)
        Else
            If e.CommandName = "AddNewAccount" Then
                AcceptGridChanges(True)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Prepares each data row: it wires the account lookup scripts, shows the account display name
    ''' and formatted amount, recalculates Difference and percentage change, and sets up the row as
    ''' either a locked existing row or an editable new entry.
    ''' </summary>
    Private Sub gridBudAccounts_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridBudAccounts.RowDataBound
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                'AccountID
                Dim txtAccountID As TextBox = CType(e.Row.FindControl("txtAccountID"), TextBox)
                Dim imgAccountID As Image = CType(e.Row.FindControl("imgListAccountID"), Image)

                Dim ddClassAcct As DropDownList = CType(e.Row.FindControl("ddClassAcct"), DropDownList)

                Dim txtAccountAmount As TextBox = CType(e.Row.FindControl("txtAccountAmount"), TextBox)
                ' Typing '[' clears the box. The autocomplete reads the "BudgetAccountsAjax" list
                ' that fp_fillBudgetAccountsAjax stores in the session.
                txtAccountID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BudgetAccountsAjax','false','','" + txtAccountID.ClientID + "','undefined','0',false,'',true);")
                txtAccountID.Attributes.Add("autocomplete", "off")
                txtAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + txtAccountID.ClientID + "'); fp_IsAccountAlreadyExist(this); AssignAccountTypeName('" & CType(e.Row.FindControl("hdnAccountType"), HiddenField).ClientID & "');  ")

                imgAccountID.Attributes.Add("onclick", "javascript: if ( isNewMode(this)==true) { GetFullList('txtBx=WriteCheckBankAccountAP&FromFB=true&ReqObj=0&reqtextbxName=" & txtAccountID.ClientID & "&flts=false','divFullList','" & txtAccountID.ClientID & "', false , '" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID & "',0 , false,true,'" & CType(e.Row.FindControl("hdnAccountType"), HiddenField).ClientID & "'); }")
                ' Keeps the raw account id before the box is changed to the display name. The
                ' child-row lookup below needs the raw id.
                Dim txtID As String = txtAccountID.Text
                If txtAccountID.Text <> "" Then
                    txtAccountID.Text = mdlAP.GetAccountDisplayName(txtAccountID.Text, False)
                End If
                If txtAccountAmount.Text <> "" Then
                    txtAccountAmount.Text = FormatCurrency(CDbl(txtAccountAmount.Text), CType(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer))
                End If

                Dim sAmount, sPrevAmount As String
                sAmount = CType(e.Row.FindControl("hdnAmountPerRow"), HiddenField).Value
                ' GridView renders an empty cell as "&nbsp;", so that entity is removed before the
                ' value is compared.
                sPrevAmount = CStr(e.Row.Cells(gp_GetCellIndex(gridBudAccounts, "PreviousAmount")).Text.Replace("&nbsp;", ""))
                ' Recalculates only when both values exist and their text differs. For example,
                ' amount 1200 and previous 1000 give Difference 200 and 20 %; a positive amount
                ' over a previous of 0 gives 100, and any other amount over 0 gives -100.
                If sAmount <> "" AndAlso sAmount <> sPrevAmount AndAlso sPrevAmount <> "" Then
                    Dim Amt As Double = Nothing
                    Dim PrevAmt As Double = Nothing
                    Dim Diffrence As Double = Nothing
                    Dim PercChange As Double = Nothing
                    If sAmount <> "" AndAlso sAmount <> "&nbsp;" Then
                        Amt = CDec(sAmount)
                    Else
                        Amt = 0
                    End If
                    If sPrevAmount <> "" AndAlso sPrevAmount <> "&nbsp;" Then
                        PrevAmt = CDec(Server.HtmlDecode(sPrevAmount))
                    Else
                        PrevAmt = 0
                    End If

                    Diffrence = CDec(Amt) - CDec(PrevAmt)

                    If Amt > 0 AndAlso PrevAmt = 0 Then
                        PercChange = 100
                    ElseIf PrevAmt = 0 Then
                        PercChange = -100
                    Else
                        PercChange = CDec(Diffrence) / CDec(PrevAmt) * 100
                    End If
                    ' Difference is formatted with gs_DecimalPlacesForRates places, and the
                    ' percentage is rounded to DecimalPlacesForAmounts places.
                    e.Row.Cells(gp_GetCellIndex(gridBudAccounts, "Difference")).Text = FormatCurrency(Diffrence.ToString, CType(gs_DecimalPlacesForRates, Integer))
                    e.Row.Cells(gp_GetCellIndex(gridBudAccounts, "PercentageChange")).Text = Decimal.Round(PercChange, CType(Session("DecimalPlacesForAmounts"), Integer), System.MidpointRounding.AwayFromZero).ToString
                End If
                ' Rows that already have an account are locked. The Else branch below unlocks the
                ' blank entry row.
                txtAccountID.ReadOnly = True
                txtAccountID.Enabled = False

                Dim imgParentAccount As ImageButton = CType(e.Row.FindControl("ImageParent"), ImageButton)
                If txtID <> "" Then
                    ' The expand image shows only when some row in the full session table names
                    ' this account as its parent.
                    Dim row() As DataRow = CType(Session("dtTempPnL"), DataTable).[Select]("ParentAccountID= '" + fp_EscapeQuotes(txtID) + "'")
                    If row.Length > 0 Then
                        imgParentAccount.Visible = True
                    Else
                        imgParentAccount.Visible = False
                    End If
                Else
                    imgParentAccount.Visible = False
                    Dim hdnIsNewEntry As HiddenField = CType(e.Row.FindControl("hdnIsNewEntry"), HiddenField)
                    ' Marks the blank row as new. AcceptGridChanges reads this flag to decide
                    ' whether to copy the row into the session table.
                    hdnIsNewEntry.Value = "True"
                    txtAccountID.ReadOnly = False
                    txtAccountID.Enabled = True
                End If

            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub gridBudAccounts_Sorting(sender As Object, e As GridViewSortEventArgs) Handles gridBudAccounts.Sorting
        ' The toggle flips before binding, so each click reverses the direction.
        fp_toggle = Not fp_toggle
        If Session("dtTempPnL") IsNot Nothing Then
            'Store sort exp to restore when AddNewAccountDetail btn for add New row
            ViewState("SortExpression") = e.SortExpression.ToString()
            ' Re-sorts only the top-level rows, using the clicked column.
            fp_BindGrid(GetParentRowTable(CType(Session("dtTempPnL"), DataTable)), gridBudAccounts, e.SortExpression.ToString())
        End If

    End Sub


#End Region

#Region "Create Budget Account Bill Grid/Panel "

    ''' <summary>
    ''' Builds the account list for the autocomplete and stores it under
    ''' Session("BudgetAccountsAjax"). Each entry is "AccountID . AccountName |. AccountTypeName"
    ''' for an active account. Type 10 and the undeposited-funds account are always excluded, and
    ''' the optional arguments narrow the list further.
    ''' </summary>
    Public Sub fp_fillBudgetAccountsAjax(Optional ByVal pAccountID As String = "",
                                         Optional ByVal pAccountTypeID As Int32 = -1,
                                         Optional ByVal pGetBalance As Boolean = False,
                                         Optional ByVal filteroption As Integer = 0)

        Dim l_sSearchCriteria As String
        l_sSearchCriteria = "SELECT AccountID + ' . ' + AccountName + ' |. ' + AccountTypeName AS ID "
        l_sSearchCriteria += "FROM AccountList "
        l_sSearchCriteria += "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        l_sSearchCriteria += " WHERE IsInActive=0"

        ' Option 0 excludes only type 10 and the undeposited-funds account. Any other value also
        ' excludes types 1 and 0.
        If filteroption = 0 Then
            l_sSearchCriteria += " AND  AccountList.AccountTypeID<>10  AND AccountList.AccountID <> '" & fp_EscapeQuotes(System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")) & "'"
        Else
            l_sSearchCriteria += " AND  AccountList.AccountTypeID<>10  AND AccountList.AccountTypeID<>1 AND AccountList.AccountTypeID<>0 AND AccountList.AccountID <> '" & fp_EscapeQuotes(System.Web.HttpContext.Current.Session("cUnDepositedFundAccount")) & "'"
        End If

        If pAccountID <> "" Then
            l_sSearchCriteria += " AND AccountID <> '" + fp_EscapeQuotes(pAccountID) + "'"
        End If

        ' With pGetBalance False, only accounts with ExcludeFromBalanceSheet = -1 are listed, the
        ' same test the history queries use.
        If pGetBalance = False Then
            l_sSearchCriteria = l_sSearchCriteria + " And AccountList.ExcludeFromBalanceSheet = -1 "
        End If

        If pAccountTypeID <> -1 Then
            l_sSearchCriteria += " AND AccountList.AccountTypeID = " + CStr(pAccountTypeID)
            ' Type 12 additionally leaves out account '12010'.
            If pAccountTypeID = 12 Then
                l_sSearchCriteria += " AND AccountList.AccountID <> '12010'"
            End If
        End If
        l_sSearchCriteria += " ORDER BY "
        ' The ORDER BY clause comes from gf_SetAccountOrderBy.
        l_sSearchCriteria += gf_SetAccountOrderBy(False)
        l_sSearchCriteria += ";"

        Context.Session("BudgetAccountsAjax") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), l_sSearchCriteria, True)
    End Sub

    ''' <summary>
    ''' Adds a blank entry row only when the grid currently shows nothing.
    ''' </summary>
    Private Sub fp_AddDummyRowInAcctBudgetGrid()
        If gridBudAccounts.Rows.Count = 0 Then
            AcceptGridChanges(True)
        End If
    End Sub

#End Region

#Region "BudgetAccount ImageButtons Click-EventHandler"


    Private Sub lnkOKIP_Click(sender As Object, e As System.EventArgs) Handles lnkOKIP.Click

        Try
            If txtPercIncrease.Text = "" Then
                Exit Sub
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


#End Region

#Region "Create New Account Entry"

    ''' <summary>
    ''' Resets the form to a new budget: Mode "New", empty name, creator and description, and the
    ''' default next-year period. It then loads the history rows for that period.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        ViewState("Mode") = "New"
        txtName.Text = ""
        txtCreatedBy.Text = ""
        txtName.Focus()

        ' The default period is the whole of next year. Example: on 6/10/2024 the start is
        ' 1/1/2025 and the end is 12/31/2025, twelve months on minus one day. History then comes
        ' from 1/1/2024 to 12/31/2024. The first day is made from its numbers, in any culture.
        Dim defaultTodayDate As Date = DateAdd(DateInterval.Year, 1, Today)
        defaultTodayDate = gf_ConvertDateToString("1", "1", defaultTodayDate.Year.ToString())


        txtStartDate.Text = FormatDateTime(defaultTodayDate, DateFormat.ShortDate)
        ' The end date is the start plus 12 months minus one day. It round-trips through text, so
        ' it follows the current culture's date format.
        txtEndDate.Text = CStr(DateAdd(DateInterval.Month, 12, defaultTodayDate))
        txtEndDate.Text = CStr(DateAdd(DateInterval.Day, -1, CDate(txtEndDate.Text)))
        'When user login without supervisor rights 
        If Session("gs_UserID") <> "SUPERVISOR" Then

            ' A non-supervisor becomes the creator by default. For SUPERVISOR the box stays empty.
            txtCreatedBy.Text = Session("gs_UserID")

        End If

        txtDesc.Text = ""

        ' DateChanged is left False, so history is read one year before the budget period.
        fp_fillGridWithProfitLossData(txtStartDate.Text, txtEndDate.Text)
        showNewPanel(True)

    End Sub

#End Region

    ''' <summary>
    ''' Binds the previous-budgets grid from mdlAP.BudgetAccount, limited to one budget when an id
    ''' is given. A sort expression, when given, is applied through the table's DefaultView.
    ''' </summary>
    Private Sub fillPreviousAccountsGrid(Optional ByVal budgetAccountID As String = "",
                                         Optional ByVal sortExp As String = "")
        'get accountsTable
        Try
            Dim Budget As New mdlAP.BudgetAccount
            Dim budgetAccountsTable As DataTable

            If budgetAccountID <> "" Then Budget.BudgetAccountID = budgetAccountID

            budgetAccountsTable = Budget.GetBudgetAccountTable()

            If sortExp <> "" Then
                Dim dv As DataView = Nothing
                dv = budgetAccountsTable.DefaultView
                dv.Sort = sortExp
                gridPreviousBudget.DataSource = Nothing
                gridPreviousBudget.DataSource = dv
            Else
                gridPreviousBudget.DataSource = budgetAccountsTable
            End If
            gridPreviousBudget.DataBind()
            If budgetAccountID <> "" Then


            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#Region "Tab events show/hide budget and previous budgets"

    ''' <summary>
    ''' show budget tab
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lnkBudgetTab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkBudgetTab.Click
        ' Refresh is offered only on the budget tab. The grid is rebound from the session table so
        ' unsaved edits reappear.
        lnkRefresh.Visible = True
        showNewPanel(True)
        If Session("dtTempPnL") IsNot Nothing Then
            fp_BindGrid(GetParentRowTable(CType(Session("dtTempPnL"), DataTable)), gridBudAccounts)
        End If
    End Sub

    ''' <summary>
    ''' show previous budgets tab
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lnkPreviousAcctBudgetsTab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPreviousAcctBudgetsTab.Click
        lnkRefresh.Visible = False
        showNewPanel(False)
        fillPreviousAccountsGrid()
    End Sub
#End Region

#Region "save budget"

    ''' <summary>
    ''' Checks the dates and the name, then checks the add or update permission for the current
    ''' Mode. It then writes the budget header and all detail rows from Session("dtTempPnL"), and
    ''' reopens the budget in Edit mode. Each failed check shows an alert and stops before anything
    ''' is written.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        Try
            '----------------------------------------------------
            Dim startdate As Date
            Dim enddate As Date
            If txtStartDate.Text.Trim = "" Then
                Alert.Show("Please enter start date", "alert", False, "MID", "Information")
                Exit Sub
            End If
            If txtEndDate.Text.Trim = "" Then
                Alert.Show("Please enter end date", "alert", False, "MID", "Information")
                Exit Sub
            End If
            ' The date text is converted implicitly in the current culture. Text that is not a
            ' date throws, and the Catch below logs it.
            startdate = txtStartDate.Text
            enddate = txtEndDate.Text
            If DateTime.Compare(enddate, startdate) < 0 Then
                Alert.Show("End date can't be less then Start date", "alert", False, "MID", "Information")
                Exit Sub
            End If


            ' Removes "&nbsp;" both with and without the semicolon, so a name made only of those
            ' entities counts as empty.
            txtName.Text = txtName.Text.Replace("&nbsp;", "").Replace("&nbsp", "")
            If ((txtName.Text.Trim() Is Nothing) Or (String.IsNullOrEmpty(txtName.Text.Trim()))) Then
                Alert.Show("Budget name is a required field.", "alert", False, "MID", "Information")
                txtName.Focus()
                Exit Sub
            End If

            Dim BudgetAccountObj As New mdlAP.BudgetAccount
            Dim BudgetAccountDetailObj As New mdlAP.BudgetAccountDetail
            Dim yearTran As String = ""

            txtName.Text = txtName.Text.Replace("'", "")
            BudgetAccountObj.Name = gf_CleanString(txtName.Text.Trim())
            ' The name is checked again after its single quotes are removed, because a name made
            ' only of quotes becomes empty here.
            If txtName.Text.Trim() = "" Then
                Alert.Show("Budget Name is a required field.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            BudgetAccountObj.Description = txtDesc.Text.Trim()
            BudgetAccountObj.BudgetCreatedBy = txtCreatedBy.Text.Trim()
            BudgetAccountObj.StartDate = CDate(txtStartDate.Text.Trim())
            BudgetAccountObj.EndDate = CDate(txtEndDate.Text.Trim())

            If ViewState("Mode") = "New" Then
                If Session("AllowAdd_FB") = False Then
                    Alert.Show("You do not have permission to add new financial Budget.", "alert", False, "MID", "Information")
                    Exit Sub
                End If
                'Add Funtionality

                BudgetAccountObj.BudgetAccountID = Guid.NewGuid().ToString()
                ' New budgets get a fresh GUID here. IsNameExistsAlready is passed True for a new
                ' budget and False for an update.
                If BudgetAccountObj.IsNameExistsAlready(True) Then
                    Alert.Show("Budget Name is already in use.", "alert", False, "MID", "Information")
                    Exit Sub
                End If

                If BudgetAccountObj.InsertBudgetAccount() Then
                    BudgetAccountDetailObj.BudgetAccountID = BudgetAccountObj.BudgetAccountID
                    ' Details are written only after the header insert succeeds.
                    BudgetAccountDetailObj.SaveBudgetAccountDetail(CType(Session("dtTempPnL"), DataTable))

                Else
                    Alert.Show("Budget could not be saved.", "alert", False, "MID", "Information")
                    Exit Sub
                End If

                ' Reopening the budget sets Mode to "Edit" and stores its id, so the next save
                ' runs the update branch.
                fp_GetBudgetDetails(BudgetAccountObj.BudgetAccountID)

            Else
                'update functionality
                If Session("AllowUpdate_FB") = False Then
                    Alert.Show("You do not have permission to update the financial Budget.", "alert", False, "MID", "Information")
                    Exit Sub
                End If

                BudgetAccountObj.BudgetAccountID = CStr(ViewState("BudgetAccountID"))
                If BudgetAccountObj.IsNameExistsAlready(False) Then
                    Alert.Show("Budget Name is already in use.", "alert", False, "MID", "Information")
                    Exit Sub
                End If

                'update
                If BudgetAccountObj.UpdateBudgetAccount() = True Then

                    BudgetAccountDetailObj.BudgetAccountID = BudgetAccountObj.BudgetAccountID
                    ' An update replaces the details: every stored detail row is deleted, then the
                    ' current session table is written again.
                    BudgetAccountDetailObj.DeleteBudgetAccountDetails()
                    BudgetAccountDetailObj.SaveBudgetAccountDetail(CType(Session("dtTempPnL"), DataTable))
                Else
                    Alert.Show("Budget could not be saved.", "alert", False, "MID", "Information")
                    Exit Sub
                End If

                fp_GetBudgetDetails(BudgetAccountObj.BudgetAccountID)

            End If
            If gridBudAccounts.Rows.Count = 0 Then
                AcceptGridChanges(True)
            End If

            ' The success message is registered only when no validation or save step exited early.
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(AccountsBudget), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data Saved successfully!'); </script>")

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

#Region "page prerender"

    ''' <summary>
    ''' Runs after the click handlers, so the help topic and the Print button reflect any tab or
    ''' mode change made during this request. The creator lookup scripts are attached again on every
    ''' request.
    ''' </summary>
    Private Sub AccountsBudget_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender


        txtCreatedBy.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','CreatetByAjax',false);skipWarning=true;")
        txtCreatedBy.Attributes.Add("autocomplete", "off")
        txtCreatedBy.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtCreatedby')")
        imgListCreatedBy.Attributes.Add("onClick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtCreatedBy&flts=True&showConsultants=False','divFullList','txtCreatedBy',false);")
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Budget_Tab.htm',false);return false;")
        If hdnCurrentTab.Value = "lnkPreviousAcctBudgetsTab" Then
            lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Previous_Budget_Tab.htm',false);return false;")
        End If
        ' Print appears only for a saved budget (Mode other than "New") when print permission is
        ' granted.
        If ViewState("Mode") <> "New" AndAlso Session("AllowPrint_FB") = True Then

            lnkPrint.Visible = True
        Else

            lnkPrint.Visible = False
        End If

    End Sub

#End Region

    Private Sub fillCreatedByAjax()
        Dim objAjaxEngine As AJAXEngine.GetDataTables
        ' The database type for the lookup engine depends on the provider name: "JET" selects
        ' MSAccess, and any other value selects SQL.
        If Session("gs_DataProvider").ToUpper = "JET" Then

            objAjaxEngine = New AJAXEngine.GetDataTables(CType(Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else

            objAjaxEngine = New AJAXEngine.GetDataTables(CType(Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        ' Stored under "CreatetByAjax", the key the txtCreatedBy autocomplete script requests in
        ' PreRender.
        Session("CreatetByAjax") = objAjaxEngine.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
    End Sub

#Region "PreviousBudgetAccount Grid Select/Sort Event"

    Private Sub gridPreviousBudget_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles gridPreviousBudget.SelectedIndexChanged
        lnkRefresh.Visible = True
        ' The budget id is read from the selected row's cell, located by column name.
        Dim budgetAccountID As String = gridPreviousBudget.SelectedItem.Cells(gp_GetCellIndex(gridPreviousBudget, "BudgetAccountID")).Text
        fp_GetBudgetDetails(budgetAccountID)
    End Sub

    ''' <summary>
    ''' Opens a saved budget. Mode "Edit" and the id go into ViewState first, because
    ''' GetParentRowTable, save, delete and refresh read them. The header fields are filled before
    ''' the details load, since fp_GetSelectedBudgetDetails reads the date boxes.
    ''' </summary>
    Private Sub fp_GetBudgetDetails(ByVal budgetAccountID As String)
        ViewState("BudgetAccountID") = budgetAccountID
        ViewState("Mode") = "Edit"
        Dim budgetAccount As New mdlAP.BudgetAccount

        budgetAccount.GetBudgetAccount(budgetAccountID)

        txtName.Text = budgetAccount.Name
        txtCreatedBy.Text = budgetAccount.BudgetCreatedBy
        txtDesc.Text = budgetAccount.Description
        txtStartDate.Text = budgetAccount.StartDate
        txtEndDate.Text = budgetAccount.EndDate

        fp_GetSelectedBudgetDetails(False, budgetAccountID)
        fp_CalCulateTotalAmount()
        showNewPanel(True)
    End Sub

    ''' <summary>
    ''' Switches between the budget tab and the previous-budgets tab. hdnCurrentTab records the
    ''' choice, and PreRender (help topic) and lnkDelete_Click read it.
    ''' </summary>
    Private Sub showNewPanel(Optional ByVal showNewPanel As Boolean = True)
        If showNewPanel Then
            hdnCurrentTab.Value = "lnkBudgetTab"
            divAcctBudget.Visible = True
            divPreviousAcctBudget.Visible = False

            gridBudAccounts.Visible = True

            lnkSave.Visible = True
            lnkClearAll.Visible = True
            lnkIncreasePerc.Visible = True
        Else
            hdnCurrentTab.Value = "lnkPreviousAcctBudgetsTab"
            divAcctBudget.Visible = False
            divPreviousAcctBudget.Visible = True
            gridBudAccounts.Visible = False

            lnkSave.Visible = False
            lnkClearAll.Visible = False
            lnkIncreasePerc.Visible = False

        End If
    End Sub

#End Region

#Region "delete button"

    ''' <summary>
    ''' With delete permission, the open budget is deleted when in Edit mode on the budget tab; on
    ''' the previous-budgets tab, every checked budget is deleted.
    ''' </summary>
    Private Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        If Session("AllowDelete_FB") = False Then
            Alert.Show("You do not have permission to delete the financial Budget.", "alert", False, "MID", "Information")
            Exit Sub
        End If
        Dim BudgetAccount As New mdlAP.BudgetAccount
        Try

            If ViewState("Mode") = "Edit" AndAlso hdnCurrentTab.Value <> "lnkPreviousAcctBudgetsTab" Then
                BudgetAccount.BudgetAccountID = CStr(ViewState("BudgetAccountID"))
                BudgetAccount.DeleteBudgetAccount()
                ' After the open budget is deleted, the page starts a new budget with default
                ' dates.
                lnkNew_Click(Nothing, Nothing)
            ElseIf (hdnCurrentTab.Value = "lnkPreviousAcctBudgetsTab") Then
                Dim i As Int32
                For i = 0 To gridPreviousBudget.Items.Count - 1
                    If CType(gridPreviousBudget.Items(i).FindControl("chkPreviousSelect"), CheckBox).Checked Then
                        BudgetAccount.BudgetAccountID = gridPreviousBudget.Items(i).Cells(gp_GetCellIndex(gridPreviousBudget, "BudgetAccountID")).Text
                        BudgetAccount.DeleteBudgetAccount()
                    End If
                Next
                ' The list is reloaded from the database so deleted budgets disappear, and the
                ' entry fields are cleared.
                lnkPreviousAcctBudgetsTab_Click(Nothing, Nothing)
                ClearControls()
            End If

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(AccountsBudget), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Financial Budget Deleted Successfully!'); </script>")


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' ClearGrid only empties the inputs of the grid rows on the current page; the session table is
    ''' not changed.
    ''' </summary>
    Private Sub ClearControls()
        ClearGrid()

        txtName.Text = ""
        txtCreatedBy.Text = ""
        txtStartDate.Text = ""
        txtEndDate.Text = ""
        txtDesc.Text = ""
    End Sub

#End Region

#Region "previous budgets grid sort event"

    Private Sub gridPreviousBudget_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridPreviousBudget.SortCommand
        Dim sortDir As String = ""
        lnkRefresh.Visible = False
        ' The flag is flipped before it is read, so each click reverses the direction. Brackets
        ' let column names with spaces sort: the first click on Name gives "[Name] DESC".
        ViewState("TogglePreBudgets") = Not ViewState("TogglePreBudgets")

        If ViewState("TogglePreBudgets") = True Then
            sortDir = "[" + e.SortExpression + "] ASC"
        Else
            sortDir = "[" + e.SortExpression + "] DESC"
        End If

        fillPreviousAccountsGrid("", sortDir)
    End Sub

#End Region

#Region "Clear Grid Button Click Event"
    Private Sub lnkClearAll_Click(sender As Object, e As EventArgs) Handles lnkClearAll.Click
        Dim dtTempPnL As DataTable = CType(Session("dtTempPnL"), DataTable)
        ' Runs backwards, because Delete removes rows that were only added (never accepted) from
        ' the collection at once. Going forwards would skip rows.
        For i As Integer = dtTempPnL.Rows.Count - 1 To 0 Step -1
            Dim row As DataRow = dtTempPnL.Rows(i)
            If row IsNot Nothing Then

                row.Delete()
            End If

        Next

        ' AcceptChanges physically removes the rows marked Deleted, leaving the table empty before
        ' the blank row is added.
        dtTempPnL.AcceptChanges()


        ' The single blank row's id is stored in the session, so AcceptGridChanges reuses it when
        ' the row is filled in.
        Dim newRow As DataRow = dtTempPnL.NewRow()
        newRow("BudgetAccountDetailID") = Guid.NewGuid()
        newRow("BudgetAccountID") = Session("ls_BudgetAccountID")

        Session("NewBudgetAccountDetailID") = newRow("BudgetAccountDetailID")
        dtTempPnL.Rows.Add(newRow)

        Session("dtTempPnL") = dtTempPnL

        gridBudAccounts.DataSource = Nothing
        gridBudAccounts.DataSource = dtTempPnL
        gridBudAccounts.DataBind()

    End Sub
#End Region

    Private Sub txtStartDate_TextChanged(sender As Object, e As EventArgs) Handles txtStartDate.TextChanged
        ' Uses the dates exactly as entered (DateChanged True), with no one-year shift. It only
        ' reloads while Mode is "New".
        fp_fillGridWithProfitLossData(txtStartDate.Text, txtEndDate.Text, True)
    End Sub

    Private Sub txtEndDate_TextChanged(sender As Object, e As EventArgs) Handles txtEndDate.TextChanged
        fp_fillGridWithProfitLossData(txtStartDate.Text, txtEndDate.Text, True)
    End Sub

#Region "print"
    Private Sub lnkPrintFBAtual_Click(sender As Object, e As EventArgs) Handles lnkPrintFBAtual.Click
        fp_Print("\Accounting\Financial Budget Vs Actual.rpt")
    End Sub
    Private Sub lnkPrintFBDetails_Click(sender As Object, e As EventArgs) Handles lnkPrintFBDetails.Click
        fp_Print("\Accounting\Financial Budget Details.rpt")
    End Sub

    Private Sub fp_Print(reportFile As String)
        Dim lModuleString As String
        Dim lFilter As String

        ' The report file path is appended to the session's report folder.
        lModuleString = Session("ReportsPath") & reportFile

        ' Selects the budget by its name, with single quotes doubled. Saving rejects duplicate
        ' names, so the filter matches one budget.
        lFilter = "{BudgetAccount.Name} = '" & fp_EscapeQuotes(txtName.Text.Trim) & "'"

        gp_PrintReportWithFilters(lModuleString, lFilter, Nothing, Nothing)
    End Sub

    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        ' In New mode the working table is dropped and the history reloaded for the current dates,
        ' moved back one year. In Edit mode the saved budget is reloaded from the database,
        ' discarding unsaved grid edits.
        If ViewState("Mode") = "New" Then
            Session("dtTempPnL") = Nothing
            ClearGrid()
            txtDesc.Text = ""
            txtName.Text = ""
            txtName.Focus()

            fp_fillGridWithProfitLossData(txtStartDate.Text, txtEndDate.Text)

            showNewPanel(True)
        ElseIf ViewState("Mode") = "Edit" AndAlso ViewState("BudgetAccountID") <> "" Then
            fp_GetBudgetDetails(CStr(ViewState("BudgetAccountID")))
        End If
    End Sub

#End Region

    Private Sub gridBudAccounts_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles gridBudAccounts.PageIndexChanging
        gridBudAccounts.PageIndex = e.NewPageIndex
        ' The new page index must be set before binding, so the grid renders that page of the
        ' top-level rows.
        fp_BindGrid(GetParentRowTable(CType(Session("dtTempPnL"), DataTable)), gridBudAccounts)
    End Sub

    Private Sub gridPreviousBudget_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles gridPreviousBudget.PageIndexChanged
        gridPreviousBudget.CurrentPageIndex = e.NewPageIndex
        ' Each page change reloads the previous-budgets list from the database without a sort
        ' expression.
        fillPreviousAccountsGrid()
    End Sub

#Region "Calculate Total Amount of Expense account type"
    ''' <summary>
    ''' Totals Amount over every row of Session("dtTempPnL"), child rows included, skipping Deleted
    ''' rows and rows without an account. The income label shows income less cost of goods sold, and
    ''' profit is that figure less expenses. For example, income 10000, COGS 3000 and expenses 4000
    ''' show 7000 and 3000.
    ''' </summary>
    Private Sub CalculateLabelTotals()
        Dim totalIncome As Decimal
        Dim totalExpense As Decimal
        Dim totalCOGS As Decimal
        Dim totalProfit As Decimal
        Dim dtTemp As DataTable

        Try
            dtTemp = CType(Session("dtTempPnL"), DataTable)

            Dim Amount As Decimal
            lblbudIncVal.Text = ""
            lblbudExpVal.Text = ""
            lblProfitVal.Text = ""
            totalIncome = 0
            For i = 0 To dtTemp.Rows.Count - 1
                If dtTemp.Rows(i).RowState = DataRowState.Deleted Then Continue For
                If IsDBNull(dtTemp.Rows(i)("Amount")) Then
                    Amount = CDec(0)
                Else
                    Amount = dtTemp.Rows(i)("Amount")
                End If

                ' Concatenating with "" turns a DBNull AccountID into an empty string, so blank
                ' entry rows are skipped.
                If (dtTemp.Rows(i)("AccountID") & "") = "" Then
                    Continue For
                ElseIf Not IsDBNull(dtTemp.Rows(i)("AccountTypeName")) _
                    AndAlso (dtTemp.Rows(i)("AccountTypeName") = "Income" Or dtTemp.Rows(i)("AccountTypeName") = "Other Income") Then

                    totalIncome = totalIncome + Amount
                ElseIf Not IsDBNull(dtTemp.Rows(i)("AccountTypeName")) _
                        AndAlso (dtTemp.Rows(i)("AccountTypeName") = "Expense" Or dtTemp.Rows(i)("AccountTypeName") = "Other Expense") Then

                    totalExpense = totalExpense + Amount
                ElseIf Not IsDBNull(dtTemp.Rows(i)("AccountTypeName")) Then
                    If (dtTemp.Rows(i)("AccountTypeName") = "Cost of Goods Sold") Then
                        totalCOGS = totalCOGS + Amount
                    End If
                End If
            Next

            totalIncome = totalIncome - totalCOGS

            totalProfit = totalIncome - totalExpense

            lblbudIncVal.Text = FormatCurrency(totalIncome.ToString, CType(Session("DecimalPlacesForAmounts"), Integer))
            ' Labels longer than 17 characters are cut to 16 characters plus "...", and the full
            ' text goes into the tooltip.
            If lblbudIncVal.Text.Length > 17 Then
                lblbudIncVal.ToolTip = lblbudIncVal.Text
                lblbudIncVal.Text = lblbudIncVal.Text.Substring(0, 16) + "..."
            End If

            lblbudExpVal.Text = FormatCurrency(totalExpense.ToString, CType(Session("DecimalPlacesForAmounts"), Integer))
            If lblbudExpVal.Text.Length > 17 Then
                lblbudExpVal.ToolTip = lblbudExpVal.Text
                lblbudExpVal.Text = lblbudExpVal.Text.Substring(0, 16) + "..."
            End If
            lblProfitVal.Text = FormatCurrency(totalProfit.ToString, CType(Session("DecimalPlacesForAmounts"), Integer))

            If lblProfitVal.Text.Length > 17 Then
                'Assign complete amt to lbl.ToolTip
                lblProfitVal.ToolTip = lblProfitVal.Text

                lblProfitVal.Text = lblProfitVal.Text.Substring(0, 16) + "..."
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Empties the new-entry flag, account id and amount of each grid row on the current page.
    ''' </summary>
    Private Sub ClearGrid()
        Dim i As Int32
        For i = 0 To gridBudAccounts.Rows.Count - 1
            CType(gridBudAccounts.Rows(i).FindControl("hdnIsNewEntry"), HiddenField).Value = ""
            CType(gridBudAccounts.Rows(i).FindControl("hdnAccountID"), HiddenField).Value = ""
            CType(gridBudAccounts.Rows(i).FindControl("txtAccountAmount"), TextBox).Text = ""
        Next
    End Sub

    Private Sub lnkPrintFB_Click(sender As Object, e As EventArgs) Handles lnkPrintFB.Click
        fp_Print("\Accounting\Financial Budget.rpt")
    End Sub
#End Region
End Class
