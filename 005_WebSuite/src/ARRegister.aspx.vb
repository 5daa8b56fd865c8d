Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.HttpContext

''' <summary>
''' Drives an accounts receivable register page for one account. Page_Load checks access and
''' restores the user's last period. fp_PopulateGrid loads AR and AP rows for the date range into a
''' session table and binds them, and gridAR_ItemDataBound adds a running balance to each row.
''' Selecting a row runs fp_SaveChanges, which loads the matching TransactionTable and ManInvDetail
''' rows into dsAR, writes them back and reloads the grid.
''' </summary>
Public Class ARRegister
    Inherits BasePage

#Region "form control declaration, dataset definition, constants"
    ''' <summary>
    ''' Filled during a request by fp_GetTransactionDetails and fp_GetManInvDetails under the table
    ''' names "Trans" and "MI". fp_UpdateTransaction edits those tables, so both loaders must run
    ''' first in the same request.
    ''' </summary>
    Dim dsAR As DataSet = New DataSet
    ''' <summary>
    ''' Set by fp_GetTransactionDetails with a command builder attached, and used by
    ''' fp_UpdateTransaction to write the "Trans" table back.
    ''' </summary>
    Dim daTrans As OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Same role as daTrans, for the "MI" table of manual invoice detail rows.
    ''' </summary>
    Dim daMIDetails As OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Running total while rows are bound. Its value between postbacks lives in
    ''' ViewState("fdRunningBalance"), because page fields start fresh on every request.
    ''' </summary>
    Dim fdRunningBalance As Decimal
    ''' <summary>
    ''' Balance of the account before the From date, read from mdlAP.gf_AccountBalance. Each caller
    ''' sets it before fp_CalculateBalance runs in the same request, since it is not kept between
    ''' requests.
    ''' </summary>
    Dim fdOpenningBalance As Decimal

#End Region

#Region "Page Load/control life cycle events"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session ID that differs from the one stored in Session("ID") means the session no
        ' longer matches. The timeout message is written and Response.End stops the request before
        ' any later check runs.
        If (Session("ID") <> Session.SessionID) Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("../../default.aspx")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        If (Session("MainSecurity_AccountReceivable") = False) Then
            MaintainScrollPositionOnPostBack = False

            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        ' Access is refused when the mode is empty or "HOST" and the product flavor isn't
        ' "Enterprise". Any other mode passes this check whatever the flavor.
        If (Session("Mode") = "" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Or (Session("Mode") = "HOST" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise") Then
            MaintainScrollPositionOnPostBack = False

            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()

        End If

        Call mdlWebUI.gp_AddGlobalClientVar(Page)
        txtDecPlaces.Value = Session("DecimalPlacesForAmounts")
        ' A short date pattern such as "M/d/yyyy" becomes "m/d/yyyy" here and "m/d/yy" after the
        ' next line. The result reaches the page through the currentDateString hidden field.
        currentDateString.Value = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy") ''# needs to be in client date format
        If Page.IsPostBack = False Then

            ' When splitOperation is present, pAccountID replaces acctID as the account. The ID is
            ' kept in ViewState for every later query, setting key and report filter.
            If Not String.IsNullOrEmpty(Request.QueryString("acctID")) Then
                ViewState("AccountID") = Request.QueryString("acctID")
            End If
            If Not String.IsNullOrEmpty(Request.QueryString("splitOperation")) Then
                ViewState("AccountID") = Request.QueryString("pAccountID")
            End If
            ' Fills the four AllowX_AR session flags. The read check below and the add and update
            ' handlers read them.
            Call fp_GetARRegisterSecurity()

            If Session("AllowRead_AR") = False Then
                MaintainScrollPositionOnPostBack = False

                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            ' The page size defaults to 50 rows here. fp_PopulateGrid copies ddRows into
            ' gridAR.PageSize on each load.
            Call mdlWebUI.gp_FillNumofGridRowsDropdown(ddRows)
            ddRows.SelectedValue = 50 ''# set default row / page load 50

            Call mdlWebUI.gp_FillDateRangeOptionsReviewer(ddPeriod)

            ' Restores the saved period. For any period other than Custom this already runs
            ' ddPeriod_SelectedIndexChanged, which refreshes the grid. The Custom branch only
            ' fills the date boxes, so in that case the fp_PopulateGrid call below is what binds
            ' the grid.
            Call fp_GetLastUserInfo()
            lblSelectedAccount.Text = mdlAP.gf_SetTitleAccount(ViewState("AccountID"))

            Call fp_PopulateGrid()


            ' Puts the project and item lookup tables into session, where the keystroke lookups
            ' wired in gridAR_ItemDataBound read them by key.
            Call fp_BuildAJAXSessions()

        End If
    End Sub


    ''' <summary>
    ''' Reads the AR security string for the user and turns its digits into the read, add, update
    ''' and delete session flags. All four start as True and are only ever switched off here. With
    ''' security off, or for SUPERVISOR, everything stays allowed. An exception leaves the flags as
    ''' they were when it occurred.
    ''' </summary>
    Private Sub fp_GetARRegisterSecurity()

        Try
            Dim numRecords As Short
            Dim charIndex As Short
            Dim SecurityData(4) As Byte

            Session("AllowRead_AR") = True
            Session("AllowAddNew_AR") = True
            Session("AllowUpdate_AR") = True
            Session("AllowDelete_AR") = True


            If Session("gb_SecurityOn") = True And _
                                Not (Session("gs_UserID").ToString.ToUpper() = "SUPERVISOR") Then

                Dim securitySettings As String = mdlGProc.gf_GetSecuritySettings(63, Session("gs_UserID").ToString(), Session("cnGlobal"), True, False)
                ' String.Replace doesn't revisit its own output, so one pass fills only every
                ' other empty field. For example, "|||" becomes "|1||" after the first pass and
                ' "|1|1|" after the second. Repeating the call fills runs of consecutive empty
                ' fields with 1.
                securitySettings = securitySettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' With a leading separator, the first and last characters are dropped. For
                ' example, "|1|0|1|1|" (9 characters) gives Mid(s, 2, 7) = "1|0|1|1", which puts a
                ' digit at every even index.
                If Left(securitySettings, 1) = "|" Then
                    securitySettings = Mid(securitySettings, 2, securitySettings.Length - 2)

                End If


                ' Step 2 lands on indexes 0, 2, 4 and 6, so "1|0|1|1" yields 1, 0, 1, 1 in
                ' SecurityData(0) to (3). Slots the loop doesn't reach keep Byte's default 0,
                ' which switches that permission off below. A sixth digit would exceed the array
                ' bound, and the inner Catch blocks swallow that error.
                For charIndex = 0 To Len(Trim(securitySettings)) - 1 Step 2

                    Try
                        ' The slot is set to 1 first, so it still holds 1 if reading the character
                        ' fails. The next Try then replaces it with the digit at charIndex,
                        ' converted from text to Byte.
                        SecurityData(numRecords) = "1"
                    Catch
                        'default read security to 1
                    End Try
                    Try
                        SecurityData(numRecords) = securitySettings.Substring(charIndex, 1)
                    Catch
                        'default other security options to 0
                    End Try
                    numRecords += 1
                Next

                ' Slots map to permissions by position: 0 read, 1 add, 2 update, 3 delete.
                If SecurityData(0) = 0 Then Session("AllowRead_AR") = False
                If SecurityData(1) = 0 Then Session("AllowAddNew_AR") = False
                If SecurityData(2) = 0 Then Session("AllowUpdate_AR") = False
                If SecurityData(3) = 0 Then Session("AllowDelete_AR") = False
            End If
        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)

        End Try
    End Sub

    ''' <summary>
    ''' The data provider decides the database type given to GetDataTables: "JET" uses MSAccess and
    ''' anything else uses SQL. Projects and items are loaded as active only, under the session keys
    ''' that the onkeyup handlers in gridAR_ItemDataBound name.
    ''' </summary>
    Private Sub fp_BuildAJAXSessions()
        Dim DataTables As AJAXEngine.GetDataTables
        If Session("gs_DataProvider").ToString.ToUpper() = "JET" Then
            DataTables = New AJAXEngine.GetDataTables(System.Web.HttpContext.Current.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            DataTables = New AJAXEngine.GetDataTables(System.Web.HttpContext.Current.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        DataTables.FiltersONOFF = True


        ' Lookup lists show each project as its ID and name joined by " |. ".
        DataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        Session("ARProjectTableAJAX") = DataTables.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
        Session("ARActivityExpense") = DataTables.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, False)

    End Sub

    ''' <summary>
    ''' Rebuilds the whole register from the database. One query unions AR transactions with AP
    ''' detail rows for the account and date range. The result is cached in
    ''' Session("fdt_ARDataSource") for sorting, row adding and totals, and the opening balance
    ''' seeds the running balance before binding.
    ''' </summary>
    Private Sub fp_PopulateGrid(Optional ByVal sortExp As String = "")
        Dim dt As DataTable
        Dim sqlWhere As String
        Dim sqlFrom As String

        Try
            ''# reset blank entry flag
            hdnBlankEntryPresent.Value = "false"

            sqlFrom = ""

            ' Empty date boxes default to today, so a load without saved dates shows the current
            ' day.
            If txtFromDate.Text = "" Then txtFromDate.Text = Now.Date
            If txtToDate.Text = "" Then txtToDate.Text = Now.Date
            Dim date1 As String
            Dim date2 As String
            ' The bounds are widened by one day and compared with > and <, so date-only values
            ' from the From day through the To day match. For example, From on day 10 and To on
            ' day 12 give exclusive bounds of day 9 and day 13. Both bounds go through MakeUSDATE
            ' before being put in the SQL text.
            date1 = DateAdd(DateInterval.Day, -1, CDate(txtFromDate.Text))
            date2 = DateAdd(DateInterval.Day, 1, CDate(txtToDate.Text))
            date1 = mdlGProc.MakeUSDATE(date1)
            date2 = mdlGProc.MakeUSDATE(date2)

            ' Single quotes are doubled so the account ID can sit inside a quoted SQL literal.
            Dim accountIdSql As String = Replace(CStr(ViewState("AccountID")), "'", "''")

            ''# build where
            sqlWhere = ""
            ' SQL Server takes quoted date literals; the other provider takes #-delimited ones.
            ' "APT." is a placeholder prefix: it becomes "ARTransactionDetails." in the AR SELECT
            ' and is removed for the AP SELECT, because the two halves read different tables.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                sqlWhere &= " APT.TransactionDate > '" & date1 & "' " & " AND APT.TransactionDate < '" & date2 & "'  "
            Else
                sqlWhere &= " APT.TransactionDate > #" & date1 & "# " & " AND APT.TransactionDate < #" & date2 & "#  "
            End If
            '' sqlWhere had to be reformatted based on the 2 where clauses in TransactionTable and APTransactionDetails

            ''# build SQL statement
            sqlFrom = "SELECT TransactionTable.TransactionID, MAX(ARTransactionDetails.TransactionDate) AS TransactionDate,"
            ' InvoiceDate is the same latest detail date as TransactionDate in this result.
            ' fp_GetDueDate later reads it from the grid cell as the base for the due date.
            sqlFrom &= "MAX(ARTransactionDetails.TransactionDate) AS InvoiceDate,"
            sqlFrom &= "TransactionTable.TransactionInvNum AS TransactionInvNum, "
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Null PayID and TermID are replaced by a fixed GUID text, so MAX has a text value
                ' to work on in each group.
                sqlFrom &= "  MAX(Convert(nvarchar(MAX),ISNULL(TransactionTable.PayID,'00000000-0000-0000-0000-000000000000'))) AS PayID, "
                sqlFrom &= "  MAX(Convert(nvarchar(MAX),ISNULL(TransactionTable.TermID,'00000000-0000-0000-0000-000000000000'))) AS TermID, "
            Else
                sqlFrom &= "  MAX(CSTR(IIF(ISNULL(TransactionTable.PayID),'00000000-0000-0000-0000-000000000000',TransactionTable.PayID))) AS PayID, "
                sqlFrom &= "  MAX(CSTR(IIF(ISNULL(TransactionTable.TermID),'00000000-0000-0000-0000-000000000000',TransactionTable.TermID))) AS TermID, "
            End If
            sqlFrom &= "ARTransactionDetails.TransactionType AS EnumEntryType,"

            sqlFrom &= "MAX(TransactionTable.ProjectID) AS ProjectID, "
            sqlFrom &= "MAX(CreditAmount) AS TransactionPayAmtApplied, MAX(TransactionTable.ClientID) AS ClientID, "
            sqlFrom &= "MAx(TransactionTable.TransactionManInv) AS TransactionManInv,"
            sqlFrom &= "MAX(DebitAmount) AS TransactionInvBillAmt,"
            ' Item units, rate, item ID and description are filled only when exactly one
            ' ManInvDetail row joins the transaction. With none or several, they come back blank.
            If Session("gs_DataProvider") = "SQL" Then
                sqlFrom &= "CASE  WHEN Count(ManInvDetailID)=1 THEN MAX(ItemUnits) ELSE '' END AS ItemUnits,"   'Item Units
                sqlFrom &= "CASE  WHEN Count(ManInvDetailID)=1 THEN MAX(ItemRate) ELSE '' END AS ItemRate,"   'Item Rate
                sqlFrom &= "MAX(Convert(varchar(40), ManInvDetail.ManInvDetailID)) AS ManInvDetailID, "
                sqlFrom &= " CASE  WHEN Count(ManInvDetailID)=1 THEN MAX(ManInvItemID) ELSE '' END AS ManInvItemID, MAX(ManInvDetail.ManInvItemType) AS ManInvItemType, MAX(ManInvDetail.ExpFlag) AS ExpFlag, "
                sqlFrom &= "  CASE  WHEN Count(ManInvDetailID)=1 THEN MAX(Convert(Varchar(100),ManInvDetail.ManInvDetailDesc)) ELSE ''  END AS ManInvDetailDesc, "
            Else
                sqlFrom &= "IIF(Count(ManInvDetail.ManInvDetailID)=1 , MAX(ManInvDetail.ItemUnits) , '' ) AS ItemUnits,"   'Item Units
                sqlFrom &= "IIF(Count(ManInvDetail.ManInvDetailID)=1 , MAX(ManInvDetail.ItemRate) , '' ) AS ItemRate,"   'Item Rate
                sqlFrom &= "MAX(CSTR(IIF(  ISNULL(ManInvDetail.ManInvDetailID),'',ManInvDetail.ManInvDetailID))) AS ManInvDetailID, "
                sqlFrom &= " IIF(Count(ManInvDetail.ManInvDetailID)=1 , MAX(ManInvDetail.ManInvItemID) , '' ) AS ManInvItemID, MAX(ManInvDetail.ManInvItemType) AS ManInvItemType, MAX(ManInvDetail.ExpFlag) AS ExpFlag, "
                sqlFrom &= "  IIF(   Count(ManInvDetail.ManInvDetailID)=1 , MAX(CSTR( IIF(ISNull(ManInvDetail.ManInvDetailDesc),'',ManInvDetail.ManInvDetailDesc))) , ''  ) AS ManInvDetailDesc, "
            End If

            sqlFrom &= " 0 AS ManInvDetailAmt,"
            ' AllowEdit carries the number of joined ManInvDetail rows. IsAPEntry 0 and a null
            ' APTransactionID mark rows from the AR side.
            sqlFrom &= "0 AS IsAPEntry,NULL AS APTransactionID,Count(ManInvDetail.ManInvDetailID) AS AllowEdit "
            ' The LEFT JOIN keeps transactions that have no manual detail rows. Grouping by
            ' invoice number, transaction and type collapses several detail rows into one grid row
            ' per transaction and entry type.
            sqlFrom &= "FROM ((TransactionTable INNER JOIN ARTransactionDetails ON ARTransactionDetails.LinkedRecordID=TransactionTable.TransactionID) LEFT JOIN ManInvDetail ON ManInvDetail.TransactionID=TransactionTable.TransactionID) "
            sqlFrom &= " WHERE   " & sqlWhere.Replace("APT.", "ARTransactionDetails.") & " AND  ARTransactionDetails.ThisAccountID='" & accountIdSql & "'"

            sqlFrom &= "Group BY TransactionTable.TransactionInvNum,TransactionTable.TransactionID,ARTransactionDetails.TransactionType "
            ' The AP SELECT must list 23 columns in the same order as the AR SELECT. It maps Ref
            ' to the invoice number, CreditAmount to amount paid and DebitAmount to amount billed.
            ' It sets IsAPEntry to -1 and AllowEdit to 0, and uses its own ID as both
            ' TransactionID and APTransactionID.
            sqlFrom &= " UNION ALL"
            sqlFrom &= " SELECT APtransactionID,TransactionDate,TransactionDate,Ref,NULL,NULL,TransactionType,NULL,CreditAmount,Null,0,DebitAmount,"
            sqlFrom &= " 0,0,NULL,NULL,NULL,NULL,NULL,0,-1,APTransactionID,0 "
            sqlFrom &= " FROM APTransactionDetails WHERE  " & sqlWhere.Replace("APT.", "") & " AND ThisAccountID='" & accountIdSql & "'"
            ' The ORDER BY applies to the whole union, so AR and AP rows are interleaved by date.
            ' This is also the order in which the running balance accumulates.
            sqlFrom &= " ORDER BY TransactionDate;"


            ' ELMarkUp is added empty after the query. fp_UpdateTransaction reads its cell as a
            ' percent markup and treats an empty cell as 0.
            Dim tCol As DataColumn
            tCol = New DataColumn
            tCol.ColumnName = "ELMarkUp"
            Dim typ As Type = Type.GetType("System.Decimal")
            dt = mdlGDataAccess.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sqlFrom, True)
            dt.Columns.Add(tCol)

            ' The balance before the From date goes into ViewState because gridAR_ItemDataBound
            ' adds each bound row onto ViewState("fdRunningBalance").
            fdRunningBalance = mdlAP.gf_AccountBalance(ViewState("AccountID"), CDate(txtFromDate.Text))
            ViewState("fdRunningBalance") = fdRunningBalance
            ''#this is to make sure that for each paging the balance is shown properly 
            fdOpenningBalance = fdRunningBalance

            ' pageCount is the last valid page index: 120 rows at 50 per page give Floor(119 / 50)
            ' = 2, so pages 0 to 2 exist. An index past that, left over from a larger result, goes
            ' back to 0.
            gridAR.VirtualItemCount = dt.Rows.Count
            gridAR.PageSize = ddRows.SelectedValue
            Dim pageCount As Short = 0

            If dt.Rows.Count > 0 Then
                pageCount = Math.Floor((dt.Rows.Count - 1) / gridAR.PageSize)
                If gridAR.CurrentPageIndex > pageCount Then
                    gridAR.CurrentPageIndex = 0
                End If
            End If

            ' The table is cached in session before binding. AddNewRow, gridAR_SortCommand and
            ' fp_CalculateBalance read it from there instead of querying again.
            Session("fdt_ARDataSource") = dt
            Call fp_BindGrid(dt, gridAR)

            ' An empty result still gets one blank entry row, and the balance is recalculated
            ' after that row is added.
            Call fp_AddDummyRowInARGrid()
            Call fp_CalculateBalance()

        Catch ex As Exception
            Call gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the last period for this user and account from a setting keyed
    ''' "ARRegister_Setting_" plus the account ID. The stored form is "periodIndex,from,to", as
    ''' written by fp_SaveDisplaySettings.
    ''' </summary>
    Private Sub fp_GetLastUserInfo()

        Dim lastSetting As String
        Dim settings() As String
        Dim currentUser As String
        currentUser = UCase(Session("gs_UserID"))
        lastSetting = mdlGProc.gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "ARRegister_Setting_" & ViewState("AccountID") & "", "0", True, currentUser)

        settings = Split(lastSetting, ",")

        ' UBound above 1 means at least three parts. The default "0" splits into one part, so a
        ' first visit falls back to "All".
        If UBound(settings) > 1 Then
            ddPeriod.SelectedIndex = settings(0)
            If ddPeriod.SelectedValue <> "Custom" Then
                ' For a named period, gp_selStaticDate recomputes the dates, so the stored ones
                ' are not used. Only Custom reuses the saved From and To text.
                Call ddPeriod_SelectedIndexChanged(Nothing, Nothing)
            Else
                ''# set the drop down to the last periods dates
                ''# set the dates to the custom dates when the last period was used
                txtFromDate.Text = settings(1)
                txtToDate.Text = settings(2)
            End If
        Else
            ddPeriod.SelectedValue = "All"
            Call ddPeriod_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Saves "periodIndex,from,to" for the user and account. Any exception is swallowed, so a
    ''' failed save does not stop the refresh that follows.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim currentUser As String
        Dim userSettings As String

        Try
            currentUser = Session("gs_UserID").ToUpper
            userSettings = ddPeriod.SelectedIndex
            userSettings = userSettings & "," & txtFromDate.Text
            userSettings = userSettings & "," & txtToDate.Text

            Call mdlGProc.gf_WriteSettings(HttpContext.Current.Session("cnGlobal"), "ARRegister_Setting_" & ViewState("AccountID") & "", userSettings, True, currentUser)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Binds through the table's DefaultView, which is the same view object on every call. A sort
    ''' set here therefore stays on the session table. Later binds of that table, such as in
    ''' AddNewRow, keep the sort until fp_PopulateGrid replaces the table.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As DataGrid, Optional ByVal pSortExpression As String = "")
        Dim dv As DataView = Nothing


        dv = pDt.DefaultView

        ''#sort definition
        If pSortExpression <> "" Then
            ' fp_toggle is flipped by gridAR_SortCommand and kept in ViewState, so successive
            ' header clicks alternate between ASC and DESC.
            If fp_toggle Then
                dv.Sort = pSortExpression & " ASC"
            Else
                dv.Sort = pSortExpression & " DESC"
            End If
        End If

        pGrid.DataSource = Nothing
        pGrid.DataSource = dv
        pGrid.DataBind()

        ' The balance is recalculated on every bind. It relies on fdOpenningBalance having been
        ' set earlier in the same request.
        Call fp_CalculateBalance()
    End Sub

#End Region

#Region "Business Logic Functions"
    ''' <summary>
    ''' AddNewRow(True) sets hdnBlankEntryPresent, reloads the opening balance and rebinds, so this
    ''' must run after the grid has been bound once.
    ''' </summary>
    Private Sub fp_AddDummyRowInARGrid()
        If gridAR.Items.Count = 0 Then
            Call AddNewRow(True)
        End If
    End Sub

    Private Sub fp_CalculateBalance()
        Try


            ' Both calls write footer totals for the rows on the current page only.
            Dim fdblInvAmt As Decimal = fp_TotalAmountGrid("lblInvAmount", True)
            Dim fdblAmtPaid As Decimal = fp_TotalAmountGrid("lblAmountPaid", True)
            Dim fdblBalance As Double = fdblInvAmt - fdblAmtPaid + fdOpenningBalance


            ''#totalBilled and totalPayment always calculated from AR datasource when calculates closing Balance
            Dim totalBilled As Object = CType(Session("fdt_ARDataSource"), DataTable).Compute("Sum(TransactionInvBillAmt)", "TransactionInvBillAmt IS NOT NULL OR TransactionInvBillAmt=''")
            Dim totalPayment As Object = CType(Session("fdt_ARDataSource"), DataTable).Compute("Sum(TransactionPayAmtApplied)", "TransactionPayAmtApplied IS NOT NULL OR TransactionPayAmtApplied=''")
            ' Compute returns DBNull when no row matches, which is taken as 0. For example, 500
            ' billed and 200 paid in the range give 300 here, and 400 after an opening balance of
            ' 100 is added on the next line.
            Dim fdblClosingBalance As Decimal = (If(totalBilled Is DBNull.Value, 0D, CDec(totalBilled))) - (If(totalPayment Is DBNull.Value, 0D, CDec(totalPayment)))

            ''#AR should starts with Openning Balance
            fdblClosingBalance += fdOpenningBalance
            ' "c" formats with the current culture's currency symbol and decimals. Row balances
            ' and footers use the session's DecimalPlacesForAmounts instead.
            lblNumBalance.Text = fdblClosingBalance.ToString("c")
            If fdblClosingBalance < 0 Then
                'negative: red
                lblNumBalance.ForeColor = Drawing.Color.FromArgb(235, 75, 48)
            Else
                'positive/zero: black
                lblNumBalance.ForeColor = Drawing.Color.Black
            End If

        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sums the text of the named label in each item on the current page, counting an empty label
    ''' as 0. When assignFooter is True, the sum is also written to the matching footer label,
    ''' formatted with the session's decimal places. lblInvAmount maps to lblTotalInvAmount and
    ''' lblAmountPaid to lblTotalAmountPaid.
    ''' </summary>
    Private Function fp_TotalAmountGrid(ByVal cntrlID As String, Optional ByVal assignFooter As Boolean = False) As Decimal
        Dim pRowCount As Integer
        Dim amount As Decimal = 0

        For pRowCount = 0 To gridAR.Items.Count - 1

            amount = amount + CDec(IIf(String.IsNullOrEmpty(CType(gridAR.Items(pRowCount).FindControl(cntrlID), Label).Text), 0, CType(gridAR.Items(pRowCount).FindControl(cntrlID), Label).Text))

        Next
        If assignFooter Then
            Dim footerID As String = ""
            If cntrlID = "lblInvAmount" Then footerID = "lblTotalInvAmount" Else If cntrlID = "lblAmountPaid" Then footerID = "lblTotalAmountPaid"
            ' The grid's first child is its inner table, and the footer is taken as that table's
            ' second-to-last row. This holds while exactly one row, the bottom pager, follows the
            ' footer.
            Dim ControlCount As Integer = gridAR.Controls(0).Controls.Count
            Dim AllRows As System.Web.UI.WebControls.DataGridItem = CType(gridAR.Controls(0).Controls(ControlCount - 2), DataGridItem)
            '' write the total into the footer
            CType(AllRows.FindControl(footerID), Label).Text = (FormatCurrency(amount, CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer)))
        End If

        Return amount
    End Function

    ''' <summary>
    ''' AddNew adds a blank row when the user may add. Select only sets a ViewState flag for
    ''' gridAR_SelectedIndexChanged, which the DataGrid raises after ItemCommand for a Select
    ''' command.
    ''' </summary>
    Private Sub gridAR_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAR.ItemCommand
        If e.CommandName = "AddNew" Then

            If Session("AllowAddNew_AR") = False Then
                Call Alert.Show("You do not have permission to add record.")
            Else

                Call AddNewRow(True)
            End If
        ElseIf e.CommandName = "Select" Then

            ViewState("Operation") = "Select"

        End If

    End Sub



    ''' <summary>
    ''' Copies what the user typed in each grid row back into the session table, matched by
    ''' TransactionID, so a rebind does not lose unsaved edits. It then optionally appends a blank
    ''' row and rebinds with a fresh opening balance. Rows whose TransactionID cell matches no table
    ''' row are left untouched.
    ''' </summary>
    Private Sub AddNewRow(Optional ByVal AddNewRecord As Boolean = False, Optional ByVal isUpdate As Boolean = False)
        ''#this function add a blank row in the grid. dt datatable returned from database globaldatabase. 
        Dim prow As DataRow
        Dim dt As DataTable
        Try
            If Not IsNothing(Session("fdt_ARDataSource")) Then
                dt = Session("fdt_ARDataSource")
                Dim sortedRow() As DataRow
                Dim tID As String

                Dim z As Short = 0
                If dt.Rows.Count > 0 Then
                    Dim rCnt As Integer
                    For rCnt = 0 To gridAR.Items.Count - 1

                        tID = gridAR.Items(rCnt).Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text
                        sortedRow = dt.Select("TransactionID = '" & tID & "'")
                        '' gather records from grid only for those row which in editing mode
                        If sortedRow.Length > 0 Then
                            sortedRow(0).BeginEdit()
                            ''#gather records
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtDate"), TextBox).Text) Then _
                                sortedRow(0)("TransactionDate") = CType(gridAR.Items(rCnt).FindControl("txtDate"), TextBox).Text
                            ' Only non-empty inputs overwrite the table. Clearing a box leaves the
                            ' old value in the table until the row is saved.
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtInvNumber"), TextBox).Text) Then _
                                sortedRow(0)("TransactionInvNum") = CType(gridAR.Items(rCnt).FindControl("txtInvNumber"), TextBox).Text
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtProjectID"), TextBox).Text) Then _
                                sortedRow(0)("ProjectID") = CType(gridAR.Items(rCnt).FindControl("txtProjectID"), TextBox).Text
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtItemID"), TextBox).Text) Then _
                                sortedRow(0)("ManInvItemID") = CType(gridAR.Items(rCnt).FindControl("txtItemID"), TextBox).Text
                            'Keep the description edited on this page, so that Invoice Review shows the updated
                            'description of the manual invoice record and not the old one.
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtItemDescription"), TextBox).Text) Then _
                            sortedRow(0)("ManInvDetailDesc") = CType(gridAR.Items(rCnt).FindControl("txtItemDescription"), TextBox).Text
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtItemUnits"), TextBox).Text) Then _
                                sortedRow(0)("ItemUnits") = CType(gridAR.Items(rCnt).FindControl("txtItemUnits"), TextBox).Text
                            If Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtItemRate"), TextBox).Text) Then _
                                sortedRow(0)("ItemRate") = CDbl(CType(gridAR.Items(rCnt).FindControl("txtItemRate"), TextBox).Text)

                            ''#update the total billed amount
                            If Not String.IsNullOrEmpty(sortedRow(0)("ManInvItemID") & "") AndAlso _
                        Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtItemRate"), TextBox).Text) AndAlso _
                        Not String.IsNullOrEmpty(CType(gridAR.Items(rCnt).FindControl("txtItemUnits"), TextBox).Text) Then _
                        sortedRow(0)("TransactionInvBillAmt") = CDbl(CDbl(sortedRow(0)("ItemUnits")) * CDbl(sortedRow(0)("ItemRate")))
                            sortedRow(0).EndEdit()
                        End If
                    Next
                Else
                End If
                ' A blank row is also added when the table is empty, even if AddNewRecord is
                ' False. The grid then moves to the last page known from its previous bind.
                If AddNewRecord Or dt.Rows.Count = 0 Then
                    ''# set blank entry flag
                    hdnBlankEntryPresent.Value = "true"
                    prow = dt.NewRow
                    dt.Rows.Add(prow)
                    gridAR.CurrentPageIndex = gridAR.PageCount - 1
                End If

                ' AcceptChanges marks every row unchanged. This table is only displayed and
                ' summed; saving goes through dsAR instead.
                dt.AcceptChanges()
                Session("fdt_ARDataSource") = dt
                ' The opening balance is reloaded before binding, because gridAR_ItemDataBound
                ' adds rows onto ViewState("fdRunningBalance"), which must start from it again.
                fdRunningBalance = mdlAP.gf_AccountBalance(ViewState("AccountID"), CDate(txtFromDate.Text))
                fdOpenningBalance = fdRunningBalance
                ViewState("fdRunningBalance") = fdRunningBalance
                fp_BindGrid(dt, gridAR)
                fp_CalculateBalance()
            End If
        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs for each bound data item. It defaults an empty date to today and wires the project and
    ''' item lookups to the tables from fp_BuildAJAXSessions. It also adds the row to the running
    ''' balance and turns the numeric entry type into its enum name.
    ''' </summary>
    Private Sub gridAR_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridAR.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Or e.Item.ItemType = ListItemType.Footer Then Exit Sub

        If String.IsNullOrEmpty(CType(e.Item.FindControl("txtDate"), TextBox).Text) Then
            CType(e.Item.FindControl("txtDate"), TextBox).Text = Now.ToShortDateString
        End If
        Dim pBtn As Image = CType(e.Item.FindControl("imgListProjectID"), Image)
        Dim txtProjID As TextBox = CType(e.Item.FindControl("txtProjectID"), TextBox)
        Dim txtItemID As TextBox = CType(e.Item.FindControl("txtItemID"), TextBox)
        Dim imgItemID As Web.UI.WebControls.Image = CType(e.Item.FindControl("imgListItemID"), System.Web.UI.WebControls.Image)
        txtProjID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','ARProjectTableAJAX',false,'','" & txtProjID.ClientID & "')")
        txtProjID.Attributes.Add("autocomplete", "off")
        txtProjID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtProjID.ClientID & "')")
        ' The full-list popup targets this row's project box by its client ID, so the picked value
        ' lands in the right row.
        pBtn.Attributes.Add("onclick",
    "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=" & txtProjID.ClientID & "&EmpMNGR=True" _
    & "&status=1&CRul=False&flts=false&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") _
    & "&pfrmARRegister=true','divFullList','" & txtProjID.ClientID & "', false , 'noDisplayValue',0 , true);")

        txtItemID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','ARActivityExpense',false,'','" & txtItemID.ClientID & "')")
        txtItemID.Attributes.Add("autocomplete", "off")
        txtItemID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtItemID.ClientID & "')")

        imgItemID.Attributes.Add("onclick",
    "javascript:GetFullList('txtBx=19&ReqObj=0&reqtextbxName=" & txtItemID.ClientID _
    & "&flts=false&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") _
    & "&pfrmARRegister=true','divFullList','" & txtItemID.ClientID & "', false , 'noDisplayValue',0 , true);")


        Dim fdblInvAmt As Decimal = IIf(String.IsNullOrEmpty(CType(e.Item.FindControl("lblInvAmount"), Label).Text), 0, CType(e.Item.FindControl("lblInvAmount"), Label).Text)
        Dim fdblAmtPaid As Decimal = IIf(String.IsNullOrEmpty(CType(e.Item.FindControl("lblAmountPaid"), Label).Text), 0, CType(e.Item.FindControl("lblAmountPaid"), Label).Text)

        ' Each row adds billed minus paid onto the balance left by the previous row. For example,
        ' from an opening balance of 100, a row billing 50 shows 150, and a following row with 30
        ' paid shows 120.
        fdRunningBalance = fdblInvAmt - fdblAmtPaid + ViewState("fdRunningBalance")
        ViewState("fdRunningBalance") = fdRunningBalance
        CType(e.Item.FindControl("lblBalance"), Label).Text = (FormatCurrency(fdRunningBalance, CType(Session("DecimalPlacesForAmounts"), Integer)))
        If fdRunningBalance < 0 Then
            'negative: red
            CType(e.Item.FindControl("lblBalance"), Label).ForeColor = Drawing.Color.FromArgb(235, 75, 48)
        Else
            'positive/zero: black
            CType(e.Item.FindControl("lblBalance"), Label).ForeColor = Drawing.Color.Black
        End If

        ' An empty bound cell renders as "&nbsp;" and is skipped. Otherwise the number is replaced
        ' by the mdlAP.TransactionType name with underscores shown as spaces. This is the text
        ' form that fp_ViewInvoice compares against.
        If Not String.IsNullOrEmpty(e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "EnumEntryType")).Text) Then
            If e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "EnumEntryType")).Text <> "&nbsp;" Then
                Dim TransType As String = System.Enum.GetName(GetType(mdlAP.TransactionType), CInt(e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "EnumEntryType")).Text))
                TransType = TransType.Replace("_", " ")
                e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "EnumEntryType")).Text = TransType
            End If
        End If


    End Sub

    ''' <summary>
    ''' A page change reruns the full query instead of rebinding the session table, so values typed
    ''' but not saved on the page are dropped.
    ''' </summary>
    Private Sub gridAR_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridAR.PageIndexChanged
        gridAR.CurrentPageIndex = e.NewPageIndex
        Call fp_PopulateGrid()
    End Sub

    ''' <summary>
    ''' Saves the selected row. A row that already has a TransactionID needs update permission; a
    ''' row without one goes through to the save.
    ''' </summary>
    Private Sub gridAR_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridAR.SelectedIndexChanged
        If ViewState("Operation") = "Select" Then
            Dim gridRow As DataGridItem = CType(gridAR.SelectedItem, DataGridItem)
            If Session("AllowUpdate_AR") = False Then


                If Not String.IsNullOrEmpty(gridAR.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text) Then
                    Call Alert.Show("You do not have permission to update record")
                    Return
                Else

                End If

            End If

            Call fp_SaveChanges(gridRow)
        End If

    End Sub



    ''' <summary>
    ''' AddNewRow also rebinds, and it adds a blank row only if the session table is empty.
    ''' </summary>
    Private Sub gridAR_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridAR.SortCommand
        '' keep the edited values before sorting
        Call AddNewRow()
        ' The direction is stored in ViewState because page fields start fresh each request. Each
        ' sort click flips it, whichever column is clicked.
        fp_toggle = Not CBool(ViewState("fp_toggle"))
        ViewState("fp_toggle") = fp_toggle
        If Not IsNothing(Session("fdt_ARDataSource")) Then
            fdRunningBalance = mdlAP.gf_AccountBalance(ViewState("AccountID"), CDate(txtFromDate.Text))
            fdOpenningBalance = fdRunningBalance
            ViewState("fdRunningBalance") = fdRunningBalance
            fp_BindGrid(Session("fdt_ARDataSource"), gridAR, e.SortExpression.ToString())
            Call fp_CalculateBalance()
        End If
    End Sub

    ''' <summary>
    ''' The order matters. fp_GetTransactionDetails and fp_GetManInvDetails load the "Trans" and
    ''' "MI" tables and their adapters, and fp_UpdateTransaction edits and writes those. Each step
    ''' catches its own exceptions, so a failed load surfaces as an error in the update step.
    ''' </summary>
    Private Sub fp_SaveChanges(ByRef pGridRow As DataGridItem)

        Try

            ''# reset blank entry flag
            hdnBlankEntryPresent.Value = "false"
            fp_GetTransactionDetails(pGridRow)
            fp_GetManInvDetails(pGridRow)
            fp_UpdateTransaction(pGridRow)


        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the row's ManInvDetail record into dsAR table "MI". It also sets up daMIDetails with a
    ''' command builder, so fp_UpdateTransaction can insert or update that row.
    ''' </summary>
    Private Sub fp_GetManInvDetails(ByRef pGridRow As DataGridItem)
        Dim NewRow As Boolean
        Dim daMIDetailsCB As OleDb.OleDbCommandBuilder
        Dim sqlSelect As String
        Dim MIDetailID As String

        Try
            sqlSelect = ""
            MIDetailID = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ManInvDetailID")).Text & "")

            sqlSelect &= "SELECT ManInvDetailID,TransactionID, ManInvItemID, ManInvItemType, "
            sqlSelect &= " ExpFlag, ManInvDetailDesc, ItemUnits, ItemRate,"
            sqlSelect &= " ManInvDetailAmt,ManInvDetailTot,LastUpdated,IncomeAccountID,ClassID,ExpenseAccountID FROM ManInvDetail "
            If pGridRow IsNot Nothing Then
                If String.IsNullOrEmpty(MIDetailID) Or MIDetailID = "NULL" Then
                    NewRow = True
                Else
                    NewRow = False
                End If
            End If

            ''#get record
            If MIDetailID = "" Then
                ' "WHERE 1=2" returns no rows but still gives the table its columns, so a new
                ' detail row can be created from that schema.
                sqlSelect &= "WHERE 1=2;"
            Else
                ' SQL Server takes the GUID as a quoted braced string; the other provider takes
                ' the {guid {...}} literal form.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sqlSelect &= " WHERE ManInvDetailID = '{" & MIDetailID & "}';"
                Else
                    sqlSelect &= " WHERE ManInvDetailID = {guid {" & MIDetailID & "}};"
                End If
            End If
            daMIDetails = New OleDb.OleDbDataAdapter(sqlSelect, CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection))
            daMIDetails.Fill(dsAR, "MI")
            daMIDetailsCB = New OleDb.OleDbCommandBuilder(daMIDetails)
            ' OverwriteChanges makes the generated UPDATE and DELETE match on the primary key
            ' only. A row changed elsewhere since loading is therefore overwritten instead of
            ' raising a concurrency error.
            daMIDetailsCB.ConflictOption = ConflictOption.OverwriteChanges

        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Same pattern as fp_GetManInvDetails, for the TransactionTable record in table "Trans".
    ''' Balance and DueDate are computed columns in the query, and fp_UpdateTransaction fills them.
    ''' </summary>
    Private Sub fp_GetTransactionDetails(ByRef pGridRow As DataGridItem)
        Dim NewRow As Boolean
        Dim daTransCB As OleDb.OleDbCommandBuilder
        Dim sqlGetTrans As String
        Dim TransID As String
        Try
            sqlGetTrans = ""
            TransID = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text & "")

            ''#Datetime would only be accpted if format is English
            sqlGetTrans = "SELECT TransactionID,TransactionDate, InvoiceDate,TransactionInvNum, PayID,"
            sqlGetTrans &= " ProjectID, TransactionManInv,TransactionInvBillAmt, TransactionPayAmtApplied,ClientID,"
            sqlGetTrans &= " CurrentMultiplier, CurrencyDataFormat,TermID, TransactionInvSendBillFlag, ReferenceNum,RFNumber,IsDraft,"
            sqlGetTrans &= " TransactionJointInv, EmployeeID,isLateFeeInvoice, "
            sqlGetTrans &= " 0 AS Balance, '' AS DueDate, LastUpdated,ServiceAmt,ExpAmt,IncomeAccountID,ARAccountID,ClassID,TransactionInvDateFrom,TransactionInvDateTo FROM TransactionTable "

            If pGridRow IsNot Nothing Then
                If String.IsNullOrEmpty(TransID) Or TransID = "NULL" Then
                    NewRow = True
                Else
                    NewRow = False
                End If
            End If


            ''#Open Trans recordset
            If TransID = "" Then
                sqlGetTrans &= "WHERE 1=2;"
            Else
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sqlGetTrans &= " WHERE TransactionID = '{" & TransID & "}';"
                Else
                    sqlGetTrans &= " WHERE TransactionID = " & "{guid {" & TransID & "}};"
                End If
            End If

            ''#get trans record
            daTrans = New OleDb.OleDbDataAdapter(sqlGetTrans, CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection))
            daTrans.Fill(dsAR, "Trans")
            daTransCB = New OleDb.OleDbCommandBuilder(daTrans)
            daTransCB.ConflictOption = ConflictOption.OverwriteChanges
        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Returns True when any TransactionTable row has the trimmed number, and False when the scalar
    ''' comes back empty. Quotes are doubled for the SQL literal.
    ''' </summary>
    Private Function ff_IsDuplicateInvNum(ByVal invNum As String)
        Dim sqlStr As String
        Dim vrtn As String

        sqlStr = "SELECT TransactionTable.TransactionInvNum FROM TransactionTable "
        sqlStr &= "WHERE TransactionTable.TransactionInvNum = '" & Replace(Trim(invNum), "'", "''") & "';"
        vrtn = mdlGDataAccess.gf_ExecuteQueryScalar(sqlStr, HttpContext.Current.Session("cnGlobal"))

        If vrtn <> "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes one grid row back. It fills or creates the TransactionTable row in "Trans" from the
    ''' row's inputs and the project's defaults, and saves it. It then does the same for the
    ''' ManInvDetail row in "MI", posts the invoice into AR and reloads the grid. Any exception is
    ''' logged and stops the remaining steps.
    ''' </summary>
    Private Sub fp_UpdateTransaction(ByRef pGridRow As DataGridItem)
        Dim NewRow As Boolean
        Dim drTrans As DataRow
        Dim drMI As DataRow
        Dim drSelected() As DataRow

        Try

            Dim txtProjectId As String = CType(pGridRow.FindControl("txtProjectID"), TextBox).Text
            Dim txtAmountpaid As String = CType(pGridRow.FindControl("lblAmountPaid"), Label).Text

            Dim readOnlyItemText As String
            Dim txtDate As String
            Dim ManInvDetailID As String
            Dim ManInvItemID As String
            Dim InvItemUnits As String
            Dim InvItemRate As String
            Dim txtItemDesc As String
            Dim ManInvItemType As String
            Dim InvNum As String
            Dim OldInvNum As String
            Dim TransID As String
            Dim TransGuid As Guid
            Dim ManualInvDtlAmt As String


            TransID = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text & "")
            txtDate = CType(pGridRow.FindControl("txtDate"), TextBox).Text
            ManInvDetailID = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ManInvDetailID")).Text & "")
            ManInvItemID = CType(pGridRow.FindControl("txtItemID"), TextBox).Text
            InvItemUnits = CType(pGridRow.FindControl("txtItemUnits"), TextBox).Text
            InvItemRate = CType(pGridRow.FindControl("txtItemRate"), TextBox).Text
            txtItemDesc = CType(pGridRow.FindControl("txtItemDescription"), TextBox).Text
            ManInvItemType = CType(pGridRow.FindControl("hdnManInvItemType"), HiddenField).Value
            ' Units and rate are converted to the current culture's decimal form before CDbl. The
            ' detail amount is their product; for example, 2.5 units at 80 give 200.
            InvItemUnits = gf_ConvertUSNumToGlobalDecimal(InvItemUnits)
            InvItemRate = gf_ConvertUSNumToGlobalDecimal(InvItemRate)
            ManualInvDtlAmt = CDbl(InvItemUnits) * CDbl(InvItemRate)

            Dim projectIdSql As String = txtProjectId.Replace("'", "''")
            Dim itemIdSql As String = ManInvItemID.Replace("'", "''")

            NewRow = False

            ''#Create new Trans record if this is a record from QB conversion and has no transID
            If String.IsNullOrEmpty(TransID) Or TransID = "NULL" Then
                drTrans = dsAR.Tables("Trans").NewRow
                TransGuid = Guid.NewGuid
                drTrans("TransactionID") = TransGuid
                NewRow = True
            Else
                drSelected = dsAR.Tables("Trans").Select("TransactionID='" & TransID & "'")
                drTrans = drSelected(0)
                TransGuid = System.Guid.Parse(TransID)
                NewRow = False
            End If
            InvNum = CType(pGridRow.FindControl("txtInvNumber"), TextBox).Text
            OldInvNum = CType(pGridRow.FindControl("hdnOldInvNumber"), HiddenField).Value
            ' The duplicate check runs only when the number differs from the one the row was
            ' loaded with, so an unchanged invoice doesn't match itself. On a duplicate, the box
            ' is cleared and the save stops before anything is written.
            If InvNum <> OldInvNum Then
                If ff_IsDuplicateInvNum(InvNum) = True Then
                    Call Alert.Show("Web Suite has detected that an invoice with same number already exists. Please use different invoice number.")
                    CType(pGridRow.FindControl("txtInvNumber"), TextBox).Text = ""
                    CType(pGridRow.FindControl("txtInvNumber"), TextBox).Focus()
                    Exit Sub
                End If

            End If

            ''#Set FIELD values

            ''# tracks the date the record was created
            If NewRow Then drTrans("TransactionDate") = Date.UtcNow
            ''# InvoiceDate only get updates from the dt.Trans document number date field.
            ''# BillingForm will control Invoice Date state and display.
            If String.IsNullOrEmpty(txtDate) Then
                drTrans("InvoiceDate") = Date.Now
            Else
                drTrans("InvoiceDate") = txtDate
            End If

            drTrans("TransactionInvNum") = InvNum
            ' RF and reference numbers are both derived from the invoice number, so changing the
            ' number changes both.
            drTrans("RFNumber") = mdlAP.gf_GET_RFNumber(InvNum)
            drTrans("ReferenceNum") = mdlGProc.gf_GETReferenceNum(InvNum)

            ''# ProjectID is the whole ID
            drTrans("ProjectID") = txtProjectId

            ' Fixed values: a manual invoice that is not a draft, not joint and not a late fee,
            ' entered by the current user, and flagged so billing does not pick it up.
            drTrans("TransactionManInv") = -1
            drTrans("TransactionInvSendBillFlag") = "Y"   'Don't allow Billing to use Invoice Register transactions
            drTrans("IsDraft") = 0
            drTrans("TransactionJointInv") = 0
            drTrans("EmployeeID") = Session("gs_UserID")
            drTrans("isLateFeeInvoice") = 0

            ''#get the primary project level term
            Dim pProjDR As DataRowCollection

            ' pProjDR(0) assumes the project exists. With no matching project, the index throws
            ' and the outer Catch stops the save before anything is written.
            pProjDR = mdlGProc.gf_GetDataRows("SELECT TermID,CurrencyID FROM Project WHERE ProjectID='" & projectIdSql & "';")
            Dim projTermID As Guid = If(pProjDR(0)(0) IsNot DBNull.Value, pProjDR(0)(0), Guid.Empty)
            Dim projCurrencyID As Guid = If(pProjDR(0)(1) IsNot DBNull.Value, pProjDR(0)(1), Guid.Empty)
            If projTermID.ToString <> "00000000-0000-0000-0000-000000000000" Then drTrans("TermID") = projTermID

            '' for all transaction rate will be from Project Table
            Dim dblClientMult As Single
            Dim strClientDataFormat As String
            ' The multiplier and data format are looked up by the project's currency ID.
            mdlGProc.gp_subGetCurMF(projCurrencyID.ToString, dblClientMult, strClientDataFormat)
            drTrans("CurrentMultiplier") = dblClientMult
            drTrans("CurrencyDataFormat") = strClientDataFormat

            pProjDR = Nothing

            ' An empty paid label is stored as null, not 0.
            If String.IsNullOrEmpty(txtAmountpaid) Then
                drTrans("TransactionPayAmtApplied") = DBNull.Value
            Else
                drTrans("TransactionPayAmtApplied") = CDec(txtAmountpaid)
            End If

            If String.IsNullOrEmpty(ManualInvDtlAmt) Then
                drTrans("TransactionInvBillAmt") = DBNull.Value
            Else
                drTrans("TransactionInvBillAmt") = ManualInvDtlAmt

                'to maintain the backward compability we are filling the ServiceAmt and ExpAmt from same information
                If ManInvItemType <> "1" Then
                    drTrans("ExpAmt") = ManualInvDtlAmt
                Else
                    drTrans("ServiceAmt") = ManualInvDtlAmt
                End If
            End If

            '' Write Default Information like Level and Controls Account for that specific project.
            '' Rest is not the concern of Invoice Register.

            readOnlyItemText = String.Empty
            Dim TransFindLevelIncomeAccountID As String = String.Empty
            Dim TransFindLevelClassID As String = String.Empty
            ' This is a work around for now.We manually populate client information for default values
            Dim dt As DataTable = mdlGDataAccess.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT ClientID,IncomeAccountID,ClassID FROM Project WHERE ProjectID='" & projectIdSql & "'", True)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                drTrans("ClientID") = dt.Rows(0)("ClientID")
                TransFindLevelIncomeAccountID = Convert.ToString(dt.Rows(0)("IncomeAccountID"))
                TransFindLevelClassID = Convert.ToString(dt.Rows(0)("ClassID"))

                drTrans("ARAccountID") = ViewState("AccountID")
                If Not String.IsNullOrEmpty(TransFindLevelIncomeAccountID) Then
                    drTrans("IncomeAccountID") = TransFindLevelIncomeAccountID
                Else
                    drTrans("IncomeAccountID") = System.Web.HttpContext.Current.Session("cDefaultIncomeAccount")
                End If

                If Not String.IsNullOrEmpty(TransFindLevelClassID) Then
                    drTrans("ClassID") = TransFindLevelClassID
                End If

                dt.Dispose()

            End If


            ' The due date is based on the grid's InvoiceDate cell, not the edited txtDate; see
            ' fp_GetDueDate.
            drTrans("DueDate") = fp_GetDueDate(pGridRow)
            drTrans("Balance") = 0

            ' The invoice period is the single day of the invoice date.
            drTrans("TransactionInvDateFrom") = drTrans("InvoiceDate")
            drTrans("TransactionInvDateTo") = drTrans("InvoiceDate")

            ''#update database
            If NewRow Or pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "PayID")).Text Is DBNull.Value Then
                drTrans("PayID") = DBNull.Value
            Else
                drTrans("PayID") = If(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "PayID")).Text <> Guid.Empty.ToString, pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "PayID")).Text, DBNull.Value)
            End If

            drTrans("LastUpdated") = Date.UtcNow

            ' A new row is added to "Trans" only now, after all fields are set. Its ID is written
            ' into the grid cell so the row carries it until the reload.
            If String.IsNullOrEmpty(TransID) Or TransID = "NULL" Then
                dsAR.Tables("Trans").Rows.Add(drTrans)
                pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text = drTrans("TransactionID").ToString
            End If

            ' The command builder turns the added or modified row into one INSERT or UPDATE.
            daTrans.Update(dsAR.Tables("Trans"))

            ''#MI
            Dim tAmt As String

            ' The detail row follows the same new-or-existing rule by ManInvDetailID. Braces are
            ' stripped from the ID before it goes into the Select filter.
            If String.IsNullOrEmpty(ManInvDetailID) Or ManInvDetailID = "NULL" Then
                drMI = dsAR.Tables("MI").NewRow
                drMI("ManInvDetailID") = Guid.NewGuid
                drMI("TransactionID") = TransGuid
                NewRow = True
            Else
                drSelected = dsAR.Tables("MI").Select("ManInvDetailID='" & ManInvDetailID.Replace("{", "").Replace("}", "") & "'")
                drMI = drSelected(0)
                NewRow = False
            End If

            ''# This information is required for both RE (Billing) and Edit Windows (Invoice Register) to generate the amount field
            drMI("ManInvItemID") = ManInvItemID   ''# This will be the item ID
            drMI("ItemUnits") = InvItemUnits   ''# Units
            drMI("ItemRate") = CDec(InvItemRate)   ''#Rate

            drMI("ManInvDetailDesc") = txtItemDesc   ''#Desc
            drMI("ManInvItemType") = ManInvItemType

            tAmt = ""
            Dim ERate As Double
            ' Types other than "1" add the ELMarkUp percent: rate 100, units 2 and markup 10 give
            ' 100 × 2 × 1.1 = 220. The column starts empty, so the markup counts as 0 unless the
            ' cell holds a value.
            If ManInvItemType <> "1" Then
                If mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ELMarkUp")).Text & "") = "" Then
                    ERate = 0
                Else
                    ERate = CDbl(mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ELMarkUp")).Text))
                End If
                tAmt = CDbl(InvItemRate) * CDbl(InvItemUnits) * (1 + ERate / 100)
            Else
                tAmt = CDbl(InvItemRate) * CDbl(InvItemUnits)
            End If
            drMI("ManInvDetailAmt") = tAmt
            drMI("ManInvDetailTot") = tAmt

            ' ExpFlag is updated with its own value. A newly added record has a blank ExpFlag in the grid,
            ' so the record is saved with a valid ExpFlag value.
            If mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ExpFlag")).Text) = "" Then pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ExpFlag")).Text = "0"
            drMI("ExpFlag") = pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ExpFlag")).Text

            ' Stored as UTC, like LastUpdated on the transaction row.
            drMI("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)


            Dim tIncomeAccountID As String = String.Empty
            Dim tExpenseAccountID As String = String.Empty
            Dim tClassID As String = String.Empty


            ' Account and class IDs come first from the project. Only the blank ones are looked up
            ' on the item: in Expense for type "0" and in Activity for any other type. Only
            ' non-empty results are written to the row.
            tIncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Project WHERE ProjectID ='" & projectIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
            tExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Project WHERE ProjectID ='" & projectIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
            tClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID ='" & projectIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""


            If ManInvItemType = "0" Then ' Meaning Expense
                If String.IsNullOrEmpty(tIncomeAccountID) Then _
                tIncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Expense WHERE ExpID ='" & itemIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
                If String.IsNullOrEmpty(tExpenseAccountID) Then _
                tExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Expense WHERE ExpID ='" & itemIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
                If String.IsNullOrEmpty(tClassID) Then _
                tClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Expense WHERE ExpID ='" & itemIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
            Else ' Meaning Activity
                If String.IsNullOrEmpty(tIncomeAccountID) Then _
                tIncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Activity WHERE ActivityID ='" & itemIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
                If String.IsNullOrEmpty(tExpenseAccountID) Then _
                tExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Activity WHERE ActivityID ='" & itemIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
                If String.IsNullOrEmpty(tClassID) Then _
                tClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Activity WHERE ActivityID ='" & itemIdSql & "'", HttpContext.Current.Session("cnGlobal")) & ""
            End If

            If Not String.IsNullOrEmpty(tIncomeAccountID) Then drMI("IncomeAccountID") = tIncomeAccountID
            If Not String.IsNullOrEmpty(tExpenseAccountID) Then drMI("ExpenseAccountID") = tExpenseAccountID
            If Not String.IsNullOrEmpty(tClassID) Then drMI("ClassID") = tClassID


            If String.IsNullOrEmpty(ManInvDetailID) Or ManInvDetailID = "NULL" Then
                dsAR.Tables("MI").Rows.Add(drMI)
                pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ManInvDetailID")).Text = drMI("ManInvDetailID").ToString
            End If
            daMIDetails.Update(dsAR.Tables("MI"))

            ''#this sub insert all invoices that don't exist in AR Transaction from transactionTable
            ''# even if that invoice is not in APTransactionTable
            mdlAP.gp_InsertInvoicesIntoAR(drMI("TransactionID").ToString, False)

            ' The script block shows the saved message when the page renders.
            Page.ClientScript.RegisterClientScriptBlock(GetType(ARRegister), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data Saved successfully!'); </script>")


            ' NewRow was last set by the detail branch. The log therefore says "New" when the
            ' ManInvDetail row was new, even for an existing transaction.
            If NewRow Then
                Call mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "AR Journal", "New", "Journal Account.  : " & ViewState("AccountID"))
            Else
                Call mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "AR Journal", "Modify", "Journal Account.  : " & ViewState("AccountID"))
            End If

            ' Reloading from the database replaces the session table, so the grid shows the saved
            ' values and recomputed balances.
            fp_PopulateGrid()
            fp_CalculateBalance()


        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Computes a due date as the row's invoice date plus grace days. A transaction flagged as
    ''' joint takes the client's current term; otherwise the row's TermID is used. If no term or
    ''' grace days are found, 30 days applies. On any exception, the default DateTime is returned.
    ''' </summary>
    Private Function fp_GetDueDate(ByRef pRow As DataGridItem) As DateTime

        '' Scheduled due date is irrelavant for invoices and payments, only for memos.  
        '' In this version, Memos are not allowed in a/r.  Therefore, cell write off
        '' is removed.

        Dim rDueDate As New DateTime
        Dim grcNum As String = ""
        Dim flgNum As String = "0"
        Dim clientID As String
        Dim invDateStr As String
        Dim termID As String
        Dim transId As String

        Try
            transId = mdlGProc.gf_CleanedHTMLDecode(pRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text & "")
            termID = mdlGProc.gf_CleanedHTMLDecode(pRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TermID")).Text & "")
            clientID = mdlGProc.gf_CleanedHTMLDecode(pRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ClientID")).Text & "")
            invDateStr = mdlGProc.gf_CleanedHTMLDecode(pRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "InvoiceDate")).Text & "")

            ' A row without a TransactionID keeps flgNum "0" and is treated as not joint.
            If transId <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    flgNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT TransactionJointInv FROM TransactionTable WHERE TransactionID = {guid {" & transId & "}};", HttpContext.Current.Session("cnGlobal"))
                Else
                    flgNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT TransactionJointInv FROM TransactionTable WHERE TransactionID = '{" & transId & "}';", HttpContext.Current.Session("cnGlobal"))
                End If
            End If

            ''#Get the term id
            Dim invTermID As Guid
            If Not String.IsNullOrEmpty(termID) Then
                invTermID = Guid.Parse(pRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TermID")).Text)

            Else
                invTermID = System.Guid.Empty
            End If

            ''#get the grace days
            If flgNum = "0" Or flgNum = "" Then
                ''#If we are not rejoining separate invoices from a blended invoice, then read primary
                ''#project level term
                If invTermID.ToString <> "" And invTermID <> System.Guid.Empty Then
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        grcNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT GraceDays FROM TermsTable WHERE TermID = {guid {" & invTermID.ToString & "}};", HttpContext.Current.Session("cnGlobal"))
                    Else
                        grcNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT GraceDays FROM TermsTable WHERE TermID = '{" & invTermID.ToString & "}';", HttpContext.Current.Session("cnGlobal"))
                    End If
                Else
                    ' No term on the row means 30 grace days.
                    grcNum = "30"
                End If
            Else
                ''#for joint invoices reread client term in case the terms have changed
                If clientID <> "" Then
                    ' For joint invoices, grcNum first holds the client's TermID and is then
                    ' replaced by that term's grace days.
                    grcNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT TermID FROM Client WHERE ClientID = '" & clientID & "';", HttpContext.Current.Session("cnGlobal"))
                End If
                If grcNum <> "" Then
                    invTermID = Guid.Parse(grcNum)
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        grcNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT GraceDays FROM TermsTable WHERE TermID = {guid {" & invTermID.ToString & "}};", HttpContext.Current.Session("cnGlobal"))
                    Else
                        grcNum = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT GraceDays FROM TermsTable WHERE TermID = '{" & invTermID.ToString & "}';", HttpContext.Current.Session("cnGlobal"))
                    End If
                Else
                    grcNum = "30"
                End If
            End If

            ' An empty grace-day result, from a term with no GraceDays value, also means 30.
            If grcNum = "" Then grcNum = "30"

            Dim invDate As DateTime
            ''# get lasted due date for those trans record selected as joined invoice

            If Not String.IsNullOrEmpty(invDateStr) Then
                ' The invoice date text is parsed with the current culture. An empty cell uses
                ' today.
                invDate = DateTime.Parse(invDateStr)
            Else
                invDate = DateTime.Now.ToShortDateString
            End If

            ' For example, 15 grace days give a due date 15 days after the invoice date.
            ' ToShortDateString drops the time before the value is converted back to DateTime.
            rDueDate = DateAdd(DateInterval.Day, Double.Parse(grcNum), invDate).ToShortDateString

        Catch ex As Exception
            Call mdlGProc.gp_LogExceptionHandler(ex)
        End Try

        Return rDueDate
    End Function


#End Region

#Region "Button Handlers"


    ''' <summary>
    ''' Saves the period settings, returns to the first page and reloads. ddPeriod and ddRows
    ''' changes also come through here.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        Call fp_SaveDisplaySettings()
        gridAR.CurrentPageIndex = 0
        Call fp_PopulateGrid()
    End Sub

    Private Sub lnkARView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkARView.Click
        Call fp_ViewInvoice()
    End Sub

    ''' <summary>
    ''' Returns the last item whose chkSelect box is ticked, so with several ticked the lowest one
    ''' on the page wins. Returns Nothing when none is ticked.
    ''' </summary>
    Private Function ff_GetSelectedRow() As DataGridItem
        Dim pGridRow As DataGridItem = Nothing

        For pindx = 0 To gridAR.Items.Count - 1
            If CType(gridAR.Items(pindx).FindControl("chkSelect"), CheckBox).Checked Then
                pGridRow = gridAR.Items(pindx)
            End If
        Next
        Return pGridRow

    End Function


    ''' <summary>
    ''' Opens the invoice report or the payment window for the selected row, which needs an invoice
    ''' number and a project. Invoice and "Retainer Applied" entries print the invoice; any other
    ''' non-empty entry type opens the payment.
    ''' </summary>
    Private Sub fp_ViewInvoice()


        Dim selectedRow As DataGridItem = ff_GetSelectedRow()
        If selectedRow Is Nothing Then Exit Sub


        Dim invoiceNo As String = CType(selectedRow.FindControl("txtInvNumber"), TextBox).Text
        Dim activeProjectID As String = CType(selectedRow.FindControl("txtProjectID"), TextBox).Text

        If Not String.IsNullOrEmpty(invoiceNo) Then
            'if no active project is selected quit
            If String.IsNullOrEmpty(activeProjectID) Then Exit Sub
            Dim enumEntryType As String = CType(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "EnumEntryType")).Text & "", String)
            'handle invoices / retainer application
            If Not String.IsNullOrEmpty(enumEntryType) Then
                ' The EnumEntryType cell holds the name set in gridAR_ItemDataBound, so it is
                ' compared with enum names, not numbers.
                If enumEntryType = System.Enum.GetName(GetType(mdlAP.TransactionType), mdlAP.TransactionType.Invoice) OrElse enumEntryType = "Retainer Applied" Then

                    'ViewInvoices Access control- InvoiceReview:InvoiceView
                    If Session("gb_SecurityOn") = True AndAlso Not (Session("gs_UserID").ToString.ToUpper() = "SUPERVISOR") Then
                        If (Session("MainSecurity_IR") = False OrElse _
                            mdlGProc.gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.InvoiceReview, mdlGProc.SecurityModuleSetting.Read) = False OrElse _
                                       (mdlGProc.gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.InvoiceReview, mdlGProc.SecurityModuleSetting.InvoiceView) = False)) Then

                            Alert.Show("You do not have permission to access this feature.")
                            Return

                        End If

                    End If

                    Dim rptName(0) As String
                    Dim rptParams(0) As String

                    Dim rptTemplate As String = mdlGProc.gf_GetInvoiceTemplate(activeProjectID, invoiceNo)
                    ' The filter limits the report to TransactionTable rows with this invoice
                    ' number and no PayID. Quotes in the number are doubled.
                    Dim rptFilter As String = "({TransactionTable.TransactionInvNum} = '" & Replace(invoiceNo, "'", "''") & "') AND IsNull({TransactionTable.PayID})"

                    Call mdlReports.gp_PrintReportWithFilters(rptTemplate, rptFilter)
                    Return

                End If
            End If

            'handle payments
            If Not String.IsNullOrEmpty(enumEntryType) Then

                'security
                If Session("gb_SecurityOn") = True And Not (Session("gs_UserID").ToString.ToUpper() = "SUPERVISOR") Then
                    If CType(Session("MainSecurity_PAYMENT") = False OrElse mdlGProc.gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.Payment, mdlGProc.SecurityModuleSetting.Read) = False, Int32) Then

                        Alert.Show("You do not have permission to access this feature.")
                        Return
                    End If
                End If

                Dim payId As String = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "PayID")).Text & "")

                Dim Nwnd As String
                Dim payFor As String = ""
                Dim payForID As String = ""
                'if the activeProjectID = "{CLIENT RETAINER}" set a filter on client id
                'otherwise set a filter on the active project id
                If activeProjectID = "{CLIENT RETAINER}" Then
                    payForID = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "ClientID")).Text & "")
                    payFor = "Client"
                Else
                    payForID = activeProjectID
                    payFor = "Project"
                End If


                ' The payment page gets the payId, whether to view by client or project, and the
                ' escaped ID. The window opens when the page loads.
                Nwnd = "<script language=Javascript> var Nwnd= window.open('../../Payments/Payment.aspx?pRegister=true"
                Nwnd += "&payId=" & payId _
                                & "&viewBy=" & payFor _
                                & "&id=" & Uri.EscapeDataString(payForID)
                Nwnd += "','View Payment','status=0,top=300,left=250,toolbar=0,height=850,scrollbars=1,resizable=0, width=1050'); Nwnd.focus();</script>"

                Page.ClientScript.RegisterClientScriptBlock(GetType(ARRegister), "Payment", Nwnd)

            End If

        End If


    End Sub

    ''' <summary>
    ''' Prints the register report for the account and date range shown on the page. The balance
    ''' before the From date is passed in the first parameter slot, labelled OpeningBalance.
    ''' </summary>
    Private Sub lnkAcctRecRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAcctRecRegister.Click
        Dim fromDate As DateTime
        Dim toDate As DateTime
        Dim rptFilter As String
        Dim rptSort(1) As String
        Dim rptParams(1) As String

        fromDate = txtFromDate.Text
        toDate = txtToDate.Text

        rptFilter = ""
        rptFilter = "{TransactionDetail.AccountID} = '" & Replace(CStr(ViewState("AccountID")), "'", "''") & "'"
        ' The IN ... TO range in the selection formula includes both ends, so the report covers
        ' From through To.
        rptFilter = rptFilter & " AND ({TransactionDetail.Date} IN Date(" & CStr(fromDate.Year) & "," & CStr(fromDate.Month) & "," & CStr(fromDate.Day) & _
            ") TO Date(" & CStr(toDate.Year) & "," & CStr(toDate.Month) & "," & CStr(toDate.Day) & ") )"

        rptSort(0) = "OpeningBalance"
        ' Uses the same call as fp_PopulateGrid, so the report starts from the grid's opening
        ' balance.
        fdOpenningBalance = mdlAP.gf_AccountBalance(ViewState("AccountID"), CDate(txtFromDate.Text))

        rptParams(0) = fdOpenningBalance


        mdlReports.gp_PrintReportNET("PV", Session("ReportsPath") & "\Accounts Payable\Accounts Receivable Register.rpl", rptFilter, rptSort.Length, rptSort, rptParams, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")


    End Sub

    Private Sub lnkInvRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkInvRegister.Click
        Dim rptName As String
        Dim rptFilter As String
        ' An empty filter prints the whole report.
        rptName = Session("ReportsPath") & "\Billing\Invoice Register.rpt"
        rptFilter = ""
        Call mdlReports.gp_PrintReportWithFilters(rptName, rptFilter)
    End Sub

    Private Sub lnkPaymentDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPaymentDetails.Click
        Dim rptName As String
        Dim rptFilter As String
        rptName = Session("ReportsPath") & "\Payment\Payment Details By Date.rpt"
        rptFilter = ""
        Call mdlReports.gp_PrintReportWithFilters(rptName, rptFilter)
    End Sub

    ''' <summary>
    ''' Shows the journal for the selected row's transaction. Nothing happens without a selected row
    ''' or a TransactionID.
    ''' </summary>
    Private Sub fp_ViewJournal()
        Dim TransActionID As String
        Dim selectedRow As DataGridItem = ff_GetSelectedRow()
        If selectedRow Is Nothing Then Exit Sub

        TransActionID = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAR, "TransactionID")).Text & "")

        If String.IsNullOrEmpty(TransActionID) Then Exit Sub
        Call mdlAP.gp_Journal(TransActionID)

    End Sub

    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJournal.Click
        Call fp_ViewJournal()
    End Sub

    Private Sub lnkSendToExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSendToExcel.Click

        ' Column indexes of gridAR to export. They follow the grid's column order and must change
        ' with it.
        Dim Cols() As Integer = {0, 1, 3, 5, 6, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26}

        Call mdlGProc.gp_ExportToExcel(gridAR, Cols, "Account Receivable - Register")
    End Sub
#End Region

#Region "Dropdown/Combobox Handlers"
    ''' <summary>
    ''' Also called from fp_GetLastUserInfo with Nothing arguments. Empty boxes get today first,
    ''' gp_selStaticDate gets the chosen period and both dates, and lnkRefresh_Click saves the
    ''' settings and reloads.
    ''' </summary>
    Private Sub ddPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged

        If txtFromDate.Text = "" Then txtFromDate.Text = Now.ToShortDateString
        If txtToDate.Text = "" Then txtToDate.Text = Now.ToShortDateString

        gp_selStaticDate(ddPeriod.SelectedItem.Text, txtFromDate.Text, txtToDate.Text)
        lnkRefresh_Click(Nothing, Nothing)

    End Sub

    Private Sub ARRegister_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Accounts_Receivable_Register.htm','false');return false;")
    End Sub

    ''' <summary>
    ''' An empty override turns off ASP.NET's check that server controls render inside a server
    ''' form. That check would otherwise throw when a control such as the grid is rendered on its
    ''' own.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    ''' <summary>
    ''' Reloads so the page size chosen in ddRows takes effect, starting again from the first page.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddRows.SelectedIndexChanged
        Call lnkRefresh_Click(Nothing, Nothing)
    End Sub
#End Region

End Class
