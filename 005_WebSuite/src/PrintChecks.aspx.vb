Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.IO
Imports System.Data
Imports System.Collections
Imports BQTimeLock2017
Imports System.Web
Imports Jayrock.Json
Imports System.Linq

''' <summary>
''' Lists the unprinted checks drawn on one bank account in a paged grid, numbers the ticked ones in
''' sequence from a starting number, prints them through a report and writes the numbers back to
''' CheckDetails. The working check table and the selected-ID list live in ViewState between
''' postbacks, while the connection, data adapter and bank account list live in Session. Every grid
''' event runs fp_AssignCheckNumber (numbers the visible ticked rows) and fp_AccepGridData (copies
''' ticks and numbers into the SEL and CheckNum columns), so the table always matches the screen.
''' After printing, a client confirm posts hdnPrintChecks: "0" puts the printed checks back to "To
''' Print" and offers their numbers again, any other value commits and reloads. lnkSaveYes then
''' commits up to a chosen last number, and lnkSaveNo reverts every printed check.
''' </summary>
Public Class PrintChecks
    Inherits BasePage
    ''' <summary>
    ''' Built with a command builder in fp_FillDataTable and also kept in Session, so a later
    ''' postback that did not refill can still write edited rows back with it.
    ''' </summary>
    Private daAPCheckDetails As OleDbDataAdapter
    Private dsAP As DataSet
    ''' <summary>
    ''' Working copy of the check rows plus the computed columns SEL (ticked flag), CheckNum (number
    ''' given on screen) and Bank (current account ID); its row order must match the grid's order,
    ''' because grid row i is mapped to table row PageSize*PageIndex+i.
    ''' </summary>
    Private f_dtCheckDetails As DataTable
    ''' <summary>
    ''' Set when the page is opened with a checkId query string; that check is preselected and kept
    ''' in the list even after it is printed, and the Close link is shown.
    ''' </summary>
    Public fb_IsFromCheckScreen As Boolean
    Public fs_CheckScreenCheckID As String
    ''' <summary>
    ''' Comma-separated list of quoted, brace-wrapped CheckIDs of the ticked rows; copied to
    ''' ViewState so the confirm postback and updatePrintStatus can reuse it as an SQL IN list.
    ''' </summary>
    Private fs_SelFormula As String
    ''' <summary>
    ''' Running number used while numbering and updating; once an update finishes it holds the last
    ''' number used, which is saved as the per-account setting.
    ''' </summary>
    Private fi_CheckNumber As Double

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A Session("ID") that differs from the current session ID means the session was not set
        ' up for this user, so the timeout message is written and Response.End stops all further
        ' processing.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False

            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If


        ' The page permission is checked before any data access; a False flag ends the response
        ' with the permission message.
        If Session("MainSecurity_PrintChecks") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If


        ' The page cannot work without a bank account, so the response ends when the shared check
        ' reports none.
        If Not gp_CheckBankAccountExists(24, "PrintChecks") Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_NotExistBankAccountMessage)
            Response.End()
        End If

        ' The helper is built for Access when the provider is JET and for SQL otherwise; the bank
        ' account list it returns is stored in Session under BankAccountsPrintChecks, the key the
        ' client autocomplete in PreRender asks for.
        Dim lo_AJAX As WebSuite.AJAXEngine.GetDataTables
        If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            lo_AJAX = New WebSuite.AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            lo_AJAX = New WebSuite.AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' On first load GetDisplaySettings runs after fp_CheckTypeCombo, because the saved style
        ' index is checked against the number of items the combo already holds.
        If Not Page.IsPostBack Then
            ' Fill Number Of Rows Drop Down
            gp_FillNumofGridRowsDropdown(ddRows)
            fp_GetSetSecurity()
            fp_CheckTypeCombo()
            fp_SaveWSReportPath()
            GetDisplaySettings()

            If Context.Session("MaximumRecords") IsNot Nothing Then
                lo_AJAX.MaximumRecords = CType(Context.Session("MaximumRecords"), Integer)
            Else
                ' Applies when Session has no MaximumRecords value.
                lo_AJAX.MaximumRecords = 10000
            End If
            ' The account display setting decides how the first bank account is shown in the text
            ' box below; it is also kept in Session for other code that reads the account list.
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Session("gs_UserID"), False)
            Session("AcctDisplayType") = hdnAcctDisplayType.Value
            Context.Session("BankAccountsPrintChecks") = lo_AJAX.GetDataTable(BQENUMS.BQWS_TableName.BankAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
            'Set the default value of the text box to the first bank account
            'when the page loads for the first time
            If CType(Session("BankAccountsPrintChecks"), DataTable).Rows.Count > 0 Then
                If hdnAcctDisplayType.Value = "-1" Then
                    ' Shows only the text after the first "." of the ID's first "|" segment; for
                    ' an ID such as "1000.Checking|x" the box gets "Checking". That segment must
                    ' contain a "." because index 1 is read.
                    txtBankAccount.Text = Split(CType(Session("BankAccountsPrintChecks"), DataTable).Rows(0)("ID"), "|")(0).Split(".")(1)
                    hdnAccountIDPC.Value = CType(Session("BankAccountsPrintChecks"), DataTable).Rows(0)("AccountID")
                Else
                    ' The other display mode shows AccountID, " . " and that same name part.
                    txtBankAccount.Text = CType(Session("BankAccountsPrintChecks"), DataTable).Rows(0)("AccountID") & " . " & Split(CType(Session("BankAccountsPrintChecks"), DataTable).Rows(0)("ID"), "|")(0).Split(".")(1)
                    hdnAccountIDPC.Value = CType(Session("BankAccountsPrintChecks"), DataTable).Rows(0)("AccountID")
                End If
            End If

            ' When opened from a single check, the account comes from the query string and
            ' overrides the first account set above; ID and flag go into ViewState because page
            ' fields are reset on every request.
            If Request.QueryString("checkId") IsNot Nothing AndAlso Request.QueryString("checkId") <> "" Then
                fs_CheckScreenCheckID = Request.QueryString("checkId")
                hdnAccountIDPC.Value = Request.QueryString("accountID")
                Me.ViewState("CheckScreenCheckID") = fs_CheckScreenCheckID
                fb_IsFromCheckScreen = True
                Me.ViewState("IsFromCheckScreen") = fb_IsFromCheckScreen
            End If
            fp_FillCheckGrid()
        Else
            ' POST BACK
            f_dtCheckDetails = Me.ViewState("CheckDetails")
            fs_CheckScreenCheckID = Me.ViewState("CheckScreenCheckID")
            fb_IsFromCheckScreen = Me.ViewState("IsFromCheckScreen")

            ' Page is PostBack after the print button has been clicked and the print report has been viewed
            If Request("hdnPrintChecks") IsNot Nothing AndAlso Request("hdnPrintChecks") <> "" Then
                ' if the user selected no to the question print all the selected checks correctly ask the user to renter the check
                ' numbers that weren't correct
                If Request("hdnPrintChecks") = "0" Then
                    ' Printed checks now have PrintStatus 0 and would be missed by the normal
                    ' filter, so the table is reloaded from the stored ID list. The grid's ticks
                    ' and numbers are applied, then the checks are reverted and their numbers
                    ' offered again.
                    fp_FillDataTable(True)
                    fp_AccepGridData()
                    fp_LookForInvalidCheckNumbers()
                Else
                    ' Deselect all checks ( TO PRINT ) and Update CheckNumber from PrintStatus column
                    ' in the CheckStatus table to avoid duplicate calls to this code on postbacks
                    hdnCheckNumberProblem.Value = False
                    ' Writes PrintStatus 0 and the numbers for the ticked rows of the table
                    ' restored from ViewState, then reloads, so printed checks drop out of the
                    ' list.
                    fp_UpdateCheckDetails()
                    fp_FillCheckGrid()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds a SELECT on CheckDetails limited to checks whose AP transaction credits the current
    ''' bank account and is not void. Besides the stored columns it returns SEL, CheckNum and a
    ''' constant Bank column holding the account ID, which later Select filters ("BANK='...'") rely
    ''' on.
    ''' </summary>
    Private Sub fp_FillDataTable(Optional ByVal ignorePrintStatus As Boolean = False)
        Dim qry As String
        ' SEL starts at 0 for every row, except that from the check screen only the requested
        ' check gets 1; Jet needs IIF where SQL uses CASE.
        If fb_IsFromCheckScreen = False Then
            qry = "SELECT 0 AS SEL,"
        Else
            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ' Single quotes are doubled so the ID can sit inside a quoted literal, and it is
                ' wrapped in braces, the same form fs_SelFormula uses.
                qry = "SELECT IIF(CheckID='{" & fs_CheckScreenCheckID.Replace("'", "''") & "}',1,0) AS SEL,"
            Else
                qry = "SELECT CASE WHEN CheckID='{" & fs_CheckScreenCheckID.Replace("'", "''") & "}' THEN 1 ELSE 0 END AS SEL,"
            End If
        End If

        ' CheckNum starts at 0 and gets the on-screen numbers through fp_AccepGridData.
        qry &= "0 AS CheckNum,"
        qry &= "CheckDetails.CheckID,CheckNumber,CheckDate,PayeeFullName,Amount,PrintStatus,LastUpdated,LastUpdatedBy,'" & hdnAccountIDPC.Value.Trim.Replace("'", "''") & "' AS [Bank] "
        qry &= " FROM CheckDetails WHERE APTransactionID IN "
        qry &= " (SELECT APTransactionTable.APTransactionID FROM APTransactionDetails  "
        qry &= " INNER JOIN APTransactionTable ON APTransactionTable.APTransactionID=APTransactionDetails.APTransactionID"
        qry &= " WHERE CreditAccountID='" & hdnAccountIDPC.Value.Trim.Replace("'", "''") & "'"
        qry &= " AND (IsVoid=0 OR IsVoid is Null)"

        qry &= " ) AND "
        ' Three cases: after printing, only the IDs of the last printed batch whatever their
        ' status; normally, every check whose PrintStatus is not 0; from the check screen, those
        ' plus the requested check.
        If ignorePrintStatus Then
            qry += "CheckDetails.CheckID IN (" & Me.ViewState("fs_SelFormula") & ")"
        ElseIf fb_IsFromCheckScreen = False Then
            qry &= "CheckDetails.PrintStatus <> 0 "
        Else
            qry &= "(CheckDetails.PrintStatus <> 0 OR CheckDetails.CheckID='{" & fs_CheckScreenCheckID.Replace("'", "''") & "}')"
        End If
        ' This order is the numbering order: fp_AssignCheckNumber and fp_UpdateCheckDetails hand
        ' out consecutive numbers by row position.
        qry &= " ORDER BY CheckDetails.TransactionDate,CheckDetails.CheckDate,CheckDetails.PayeeFullName;"

        daAPCheckDetails = New OleDbDataAdapter(qry, CType(Session("cnGlobal"), OleDbConnection))
        ' The command builder derives the UPDATE command that daAPCheckDetails.Update uses.
        ' OverwriteChanges keeps only key columns in its WHERE clause, so a row changed by someone
        ' else since the fill is still overwritten.
        Dim cmdBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(daAPCheckDetails)
        cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
        dsAP = New DataSet
        daAPCheckDetails.Fill(dsAP, "CheckDetails")
        f_dtCheckDetails = dsAP.Tables("CheckDetails")
        ' The table goes to ViewState and the adapter to Session, so later postbacks can edit and
        ' save rows without running this query again.
        Me.ViewState("CheckDetails") = dsAP.Tables("CheckDetails")
        Session("daAPCheckDetails") = daAPCheckDetails
    End Sub
    ''' <summary>
    ''' Reloads the data, binds it, clears the selection list, resets the start number from the
    ''' saved setting and numbers the visible ticked rows; exceptions are logged and not rethrown,
    ''' so the grid may stay as it was.
    ''' </summary>
    Private Sub fp_FillCheckGrid()
        ' Fill DataTable containing all AP CheckDetails records
        Try
            fp_FillDataTable()
            fp_BindGrid(f_dtCheckDetails, gridChecks)
            fs_SelFormula = ""
            intializCheckSeries()
            fp_AssignCheckNumber()
        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try

    End Sub
    Private Sub intializCheckSeries()
        ' The last number used is stored per bank account; the default 0 makes a new account start
        ' at 1, and a stored 1050 shows 1051 in the box.
        fi_CheckNumber = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PRINT_CHECKS_" & hdnAccountIDPC.Value.Trim & "_PRINTCHECK_LASTNUMBER_USED", 0, False, "", False)
        txtCheckNumber.Text = fi_CheckNumber + 1
    End Sub
    ''' <summary>
    ''' Page size comes from ddRows. Sort direction follows fp_toggle, which gridChecks_Sorting
    ''' flips before calling here. The sorted copy goes to ViewState so stored row order matches
    ''' what the grid shows.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        pGrid.AllowPaging = True
        pGrid.PageSize = CInt(ddRows.SelectedValue)
        Dim dv As DataView = Nothing
        dv = pDt.DefaultView
        If pSortExpression <> "" Then
            If fp_toggle Then
                dv.Sort = pSortExpression & " ASC"
            Else
                dv.Sort = pSortExpression & " DESC"
            End If
        End If

        Me.ViewState("CheckDetails") = dv.ToTable
        pGrid.DataSource = Nothing
        pGrid.DataSource = dv
        pGrid.DataBind()
    End Sub
    ''' <summary>
    ''' Numbers follow row order across pages. The count starts at the text box value and advances
    ''' once per ticked row on earlier pages; each ticked row on this page then gets the next number
    ''' and unticked rows are cleared. With start 100, page size 10 on page index 1 and three ticked
    ''' rows among rows 0-9, the first ticked row here gets 103. A non-numeric box throws and is
    ''' logged.
    ''' </summary>
    Private Sub fp_AssignCheckNumber()
        ' Assigns the Entered No to the Checks which are Selected for printing
        Try
            If txtCheckNumber.Text.Trim = "" Then Exit Sub
            fi_CheckNumber = txtCheckNumber.Text
            If f_dtCheckDetails IsNot Nothing Then
                ' Math.Min keeps the loop inside the table when it holds fewer rows than the pages
                ' before this one.
                For j As Integer = 0 To Math.Min(gridChecks.PageSize * gridChecks.PageIndex, f_dtCheckDetails.Rows.Count) - 1
                    If CInt(f_dtCheckDetails.Rows(j)("SEL")) <> 0 Then fi_CheckNumber += 1
                Next
            End If
            ' Live checkbox states are read rather than SEL, so this page gets numbers for ticks
            ' that fp_AccepGridData has not yet copied.
            For i As Integer = 0 To gridChecks.Rows.Count - 1
                If CType(gridChecks.Rows(i).FindControl("chkSelected"), CheckBox).Checked Then
                    CType(gridChecks.Rows(i).FindControl("txtCheckNum"), TextBox).Text = fi_CheckNumber
                    fi_CheckNumber += 1
                Else
                    CType(gridChecks.Rows(i).FindControl("txtCheckNum"), TextBox).Text = ""
                End If
            Next
        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The reports folder is read from the app settings file once per session and written to the
    ''' WS_ReportPath setting on every first load.
    ''' </summary>
    Private Sub fp_SaveWSReportPath()
        If Session("ReportsPath") Is Nothing Then
            Session("ReportsPath") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ReportsPath", HttpContext.Current.Session("gs_SettingPath"))
        End If

        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "WS_ReportPath", Session("ReportsPath"), False, "", False)
    End Sub
    ''' <summary>
    ''' Builds the check style list: three built-in styles, then custom styles from BQSTable, each
    ''' with a report path as its value. That value is passed to gp_PrintReport and stored for the
    ''' alignment viewer. SaveDisplaySetting remembers the selection by index, so the order in which
    ''' rows are added matters.
    ''' </summary>
    Private Sub fp_CheckTypeCombo()
        Try

            Dim sqlDt As String
            Dim lo_Dt As DataTable
            Dim dt As New DataTable
            Dim TypeName As New DataColumn("TypeName")
            Dim TypeValue As New DataColumn("TypeValue")
            Dim dr As DataRow
            dt.Columns.Add(TypeName)
            dt.Columns.Add(TypeValue)
            dr = dt.NewRow()
            dr.Item("TypeName") = "Standard"
            dr.Item("TypeValue") = "Accounts Payable\Print Check Standard.rpl"
            dt.Rows.Add(dr)
            dr = dt.NewRow()
            Dim defaultCheckStyleType As String
            ' The voucher entry points to the plain voucher report when the setting is "VOUCHER"
            ' and to the details version for any other value.
            defaultCheckStyleType = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_VOUCHER_CHECK_STYLE", "VOUCHER", False, "", False)
            If defaultCheckStyleType = "VOUCHER" Then
                dr.Item("TypeName") = "Voucher"
                dr.Item("TypeValue") = "Accounts Payable\Print Check Voucher.rpl"
            Else
                dr.Item("TypeName") = "Voucher"
                dr.Item("TypeValue") = "Accounts Payable\Print Check Voucher - Details.rpl"
            End If

            dt.Rows.Add(dr)
            dr = dt.NewRow()
            dr.Item("TypeName") = "Wallet"
            dr.Item("TypeValue") = "Accounts Payable\Print Check Wallet.rpl"
            dt.Rows.Add(dr)
            sqlDt = "SELECT ParamName,ParamValue FROM BQSTable WHERE "
            sqlDt += "ParamName='STANDARD_CUSTOM_CHECK' OR "
            sqlDt += "ParamName='WALLET_CUSTOM_CHECK' OR "
            sqlDt += "ParamName='VOUCHER_CUSTOM_CHECK'"
            lo_Dt = New DataTable
            lo_Dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), sqlDt, True)
            If lo_Dt.Rows.Count > 0 Then
                For i As Integer = 0 To lo_Dt.Rows.Count - 1
                    dr = dt.NewRow()
                    ' The display name is the parameter name with underscores turned into spaces,
                    ' so STANDARD_CUSTOM_CHECK shows as "STANDARD CUSTOM CHECK".
                    dr.Item("TypeName") = lo_Dt.Rows(i).Item(0).ToString.Replace("_", " ")
                    ' In HOST mode each database's saved reports sit in a subfolder named by DBID.
                    If Session("Mode") = "HOST" Then
                        dr.Item("TypeValue") = "\Saved Reports\" & Session("DBID") & "\" & lo_Dt.Rows(i).Item(1)
                    Else
                        dr.Item("TypeValue") = "\Saved Reports\" & lo_Dt.Rows(i).Item(1)
                    End If
                    Dim lo_PrintPath As String = Session("ReportsPath")
                    ' A custom style is listed only when its report file exists under the reports
                    ' folder, so a missing file simply drops that entry.
                    If File.Exists(lo_PrintPath & dr.Item("TypeValue") & "") = True Then
                        dt.Rows.Add(dr)
                    End If
                Next
            End If
            ddCheckStyle.DataTextField = "TypeName"
            ddCheckStyle.DataValueField = "TypeValue"
            ddCheckStyle.DataSource = dt
            ddCheckStyle.DataBind()

        Catch objExp As Exception
            gp_LogExceptionHandler(objExp, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' All three rights default to allowed. For a secured non-SUPERVISOR user the rights string is
    ''' read as one flag per "|" slot: flag 0 is read, 1 is print, 2 is align.
    ''' </summary>
    Private Sub fp_GetSetSecurity()
        Dim li_Index As Int16
        Dim secbin(3) As Byte
        For i As Int16 = 0 To secbin.Length - 1
            secbin(i) = "1"
        Next
        Session("AllowRead_PrintChecks") = True
        Session("AllowPrint_PrintChecks") = True
        Session("AllowAlign_PrintChecks") = True

        Try
            Dim i As Int16
            Dim ls_Sec As String
            If Session("gb_SecurityOn") = True And Not Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                ' get security for form
                ls_Sec = gf_GetSecuritySettings(69, Session("gs_UserID"), Session("cnGlobal"), True, False)
                ' Replace resumes after each match, so one pass on "|||" gives "|1||"; three
                ' passes fill runs of empty slots with "1", so a missing flag counts as allowed.
                ls_Sec = ls_Sec.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                ' first character will always be "|" (HACK), so remove it
                If Left$(ls_Sec, 1) = "|" Then
                    ' Drops the first and the last character, so "|1|0|1|" becomes "1|0|1"; the
                    ' loop then reads every second character, giving flags 1, 0, 1.
                    ls_Sec = Mid$(ls_Sec, 2, ls_Sec.Length - 2)
                End If
                For i = 0 To Len(Trim(ls_Sec)) - 1 Step 2
                    Try
                        ' secbin holds four slots; extra characters raise an index error that the
                        ' empty Catch blocks swallow, so they are ignored.
                        secbin(li_Index) = "1"
                    Catch
                    End Try
                    Try
                        secbin(li_Index) = ls_Sec.Substring(i, 1)
                    Catch
                    End Try
                    li_Index += 1
                Next i
                If secbin(0) = 0 Then Session("AllowRead_PrintChecks") = False
                ' No read right ends the response; no print right only disables the print link;
                ' the align right is checked later in lnkAlignment_Click.
                If Session("AllowRead_PrintChecks") = False Then
                    Me.MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If
                If secbin(1) = 0 Then Session("AllowPrint_PrintChecks") = False
                If Session("AllowPrint_PrintChecks") = False Then lnkPrint.Enabled = False
                If secbin(2) = 0 Then Session("AllowAlign_PrintChecks") = False
            End If
        Catch objExp As Exception
            gp_LogExceptionHandler(objExp, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the current page's checkboxes and number boxes into SEL and CheckNum for the matching
    ''' table rows. Rows on other pages are left alone, so ticks made there survive paging.
    ''' AcceptChanges keeps these screen-only edits from marking rows as modified, so a row changes
    ''' only through the later PrintStatus and CheckNumber edits.
    ''' </summary>
    Private Sub fp_AccepGridData()
        Try
            Dim CurrentPageFirstRowIndex As Integer
            CurrentPageFirstRowIndex = (gridChecks.PageSize * gridChecks.PageIndex)
            For intCount As Integer = 0 To f_dtCheckDetails.Rows.Count - 1
                ' True only for table rows inside the visible page, from PageSize*PageIndex to
                ' that plus the grid's row count minus one.
                If intCount > CurrentPageFirstRowIndex - 1 AndAlso intCount - CurrentPageFirstRowIndex < gridChecks.Rows.Count Then
                    If CType(gridChecks.Rows(intCount - CurrentPageFirstRowIndex).FindControl("chkSelected"), CheckBox).Checked Then
                        f_dtCheckDetails.Rows(intCount).BeginEdit()
                        f_dtCheckDetails.Rows(intCount)("SEL") = IIf(CType(gridChecks.Rows(intCount - CurrentPageFirstRowIndex).FindControl("chkSelected"), CheckBox).Checked, 1, 0)
                        ' A blank number box leaves the row's previous CheckNum in place.
                        If CType(gridChecks.Rows(intCount - CurrentPageFirstRowIndex).FindControl("txtCheckNum"), TextBox).Text.Trim <> "" Then
                            f_dtCheckDetails.Rows(intCount)("CheckNum") = CType(gridChecks.Rows(intCount - CurrentPageFirstRowIndex).FindControl("txtCheckNum"), TextBox).Text.Trim
                        End If
                        f_dtCheckDetails.Rows(intCount).EndEdit()
                        f_dtCheckDetails.Rows(intCount).AcceptChanges()
                    Else
                        f_dtCheckDetails.Rows(intCount).BeginEdit()
                        f_dtCheckDetails.Rows(intCount)("SEL") = 0
                        f_dtCheckDetails.Rows(intCount).EndEdit()
                        f_dtCheckDetails.Rows(intCount).AcceptChanges()
                    End If
                End If
            Next
            Me.ViewState("CheckDetails") = f_dtCheckDetails
        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Prints the ticked checks. It first checks the start number, rebuilds the table if ViewState
    ''' lost it and returns quietly when nothing is ticked. It then builds the ID list, writes the
    ''' numbers with PrintStatus 0 before the report runs, and asks the user to confirm; the answer
    ''' comes back through hdnPrintChecks on the next postback.
    ''' </summary>
    Private Sub fp_SendToPrinter()
        Try
            If txtCheckNumber.Text = "" OrElse Not IsNumeric(txtCheckNumber.Text) Then
                Alert.Show("Please enter a valid " & Session("CMainCheck").ToString.ToLower & " number series", "alert", False, "MID", "Information")
                Exit Sub
            End If
            If Me.ViewState("CheckDetails") Is Nothing Then
                fp_FillDataTable()
                fp_AccepGridData()
            End If
            Dim pv As DataView
            pv = f_dtCheckDetails.DefaultView
            ' DefaultView is the same view the grid binds to, so the filter is cleared on both
            ' branches.
            pv.RowFilter = "SEL <> 0"
            If pv.Count = 0 Then
                pv.RowFilter = Nothing
                Exit Sub
            Else
                pv.RowFilter = Nothing
            End If
            fp_MakeReportSelectionString_DB_UpdateString()
            ' Set print SELECTION ITEMS And PARAMETER ITEMS And other extras
            Dim vs As String
            Dim ls_CheckStyle As String
            If ddCheckStyle.SelectedItem IsNot Nothing Then
                ls_CheckStyle = ddCheckStyle.SelectedItem.Value
            End If
            ' The report's selection formula uses {Table.Field} IN [...] with the same quoted ID
            ' list the SQL queries use.
            vs = "{CheckDetails.CheckID} IN [" & fs_SelFormula & "]"
            ' Kept so the confirm postback and updatePrintStatus act on exactly this batch.
            Me.ViewState("fs_SelFormula") = fs_SelFormula
            Dim IParams(2), vals(2) As String
            Dim ip As Integer
            fp_UpdateCheckDetails()
            gp_PrintReport("PV", ls_CheckStyle, vs, ip, IParams, vals, "", True, "", False, Nothing, False, False, "", "", "")
            ' Chr(92) followed by "n" puts a backslash-n escape into the script text, giving a
            ' line break in the confirm box.
            BQJavaScriptGlobalLib.Confirm("Did all the selected " & Session("CMainCheck").ToString.ToLower & " print correctly?" & Chr(92) & "nIf there was a problem, please choose No and Print again.", "hdnPrintChecks", "Print Checks", "Yes", "No", "true")
        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Runs when the user says the print went wrong. It reverts the batch to "To Print" and
    ''' rebuilds the numbers it had: one per ticked row on this account, counting up from the text
    ''' box. With start 200 and three rows, hdnCheckNumbers gets ["200","201","202"] as JSON and
    ''' hdnCheckNumberProblem is set for the client.
    ''' </summary>
    Private Sub fp_LookForInvalidCheckNumbers()
        ' if the user enters a check number number that is not correct reselect the checks that were printed so the user can 
        ' reenter the correct number
        fp_UpdateCheckDetailsToNull()
        Dim sPrintCheckNumbers As String
        Dim aCheckNumbers As New ArrayList
        Dim drCheckDetailsToPrint As DataRow() = f_dtCheckDetails.Select("BANK='" & hdnAccountIDPC.Value.Trim & "' AND SEL <> 0 ")
        fi_CheckNumber = txtCheckNumber.Text
        For i As Integer = 0 To drCheckDetailsToPrint.Length - 1
            aCheckNumbers.Add(CStr(fi_CheckNumber + i))
        Next

        hdnCheckNumberProblem.Value = True
        Dim mySerializer As New System.Web.Script.Serialization.JavaScriptSerializer
        sPrintCheckNumbers = mySerializer.Serialize(aCheckNumbers)
        hdnCheckNumbers.Value = sPrintCheckNumbers
    End Sub

    ''' <summary>
    ''' "NONE" drops the ViewState table and reverts the stored batch with direct SQL. Otherwise
    ''' each ticked row on this account, in table order, gets PrintStatus 0, its CheckNum and a
    ''' timestamp, while a counter runs from the text box. When the counter equals pLastCheckNumber,
    ''' that row is the last one updated. With start 100, last "101" and rows A, B, C, only A and B
    ''' are written and C stays unprinted.
    ''' </summary>
    Private Sub fp_UpdateCheckDetails(Optional ByRef pLastCheckNumber As String = "")
        ' Updating PrintStatus and CheckNumber of the selected checks
        Try
            If pLastCheckNumber = "NONE" Then
                Me.ViewState("CheckDetails") = Nothing
                updatePrintStatus()
                Exit Sub
            End If
            Dim drCheckDetailsToPrint As DataRow() = f_dtCheckDetails.Select("BANK='" & hdnAccountIDPC.Value.Trim & "' AND SEL <> 0 ")
            Dim dr As DataRow
            Dim lb_Eof As Boolean
            fi_CheckNumber = txtCheckNumber.Text
            For Each dr In drCheckDetailsToPrint
                lb_Eof = False
                ' if the user typed in a check number that was already typed in the last print update all the checks up to but not including the last number
                ' If the last check number entered is found, set lb_Eof to true to stop updating checks
                If pLastCheckNumber <> "" AndAlso fi_CheckNumber = CDbl(pLastCheckNumber) Then lb_Eof = True
                dr.BeginEdit()
                dr("PrintStatus") = 0
                dr("CheckNumber") = dr("CheckNum")
                dr("LastUpdated") = Now()
                dr("LastUpdatedBy") = Session("gs_UserID")
                dr.EndEdit()
                fi_CheckNumber += 1
                If lb_Eof Then Exit For
            Next
            ' The adapter comes from Session when this request did not call fp_FillDataTable.
            If daAPCheckDetails Is Nothing Then
                daAPCheckDetails = CType(Session("daAPCheckDetails"), OleDbDataAdapter)
            End If
            ' Rows that were not edited remain unchanged, so Update sends no command for them.
            daAPCheckDetails.Update(drCheckDetailsToPrint)
            ' The counter has already moved past the last row written; one less is that row's
            ' number. With start 100 and three rows written, 102 is saved, and the next load shows
            ' 103.
            fi_CheckNumber -= 1
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "PRINT_CHECKS_" & hdnAccountIDPC.Value.Trim & "_PRINTCHECK_LASTNUMBER_USED", fi_CheckNumber, False, "", False)

            gp_UpdateRefNumber("")
        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Puts every ticked row on this account back to PrintStatus -1 and "To Print". The counter is
    ''' never advanced, so start minus one is saved and the next load offers the same start number
    ''' again: start 200 saves 199.
    ''' </summary>
    Private Sub fp_UpdateCheckDetailsToNull()
        ' deletes the check number from the table
        Try
            Dim drCheckDetailsToPrint As DataRow() = f_dtCheckDetails.Select("BANK='" & hdnAccountIDPC.Value.Trim & "' AND SEL <> 0 ")

            Dim dr As DataRow
            Dim lb_Eof As Boolean
            fi_CheckNumber = txtCheckNumber.Text
            For Each dr In drCheckDetailsToPrint
                lb_Eof = False

                dr.BeginEdit()
                dr("PrintStatus") = -1
                dr("CheckNumber") = "To Print"
                dr("LastUpdated") = Now()
                dr("LastUpdatedBy") = Session("gs_UserID")
                dr.EndEdit()


                If lb_Eof Then Exit For
            Next
            daAPCheckDetails.Update(drCheckDetailsToPrint)
            fi_CheckNumber -= 1
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "PRINT_CHECKS_" & hdnAccountIDPC.Value.Trim & "_PRINTCHECK_LASTNUMBER_USED", fi_CheckNumber, False, "", False)

            ' The follow-up updates copy CheckDetails.CheckNumber into the Ref columns of the AP
            ' transaction header and detail rows for every joined row. Jet puts the join in the
            ' UPDATE clause, while SQL Server needs UPDATE ... FROM.
            Dim ls_Sql As String
            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ls_Sql = "UPDATE APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID=CheckDetails.CheckID "
                ls_Sql &= "SET APTransactionTable.Ref=CheckDetails.CheckNumber "
            Else
                ls_Sql = "UPDATE APTransactionTable SET APTransactionTable.Ref = CheckDetails.CheckNumber "
                ls_Sql &= "FROM APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID=CheckDetails.CheckID"
            End If
            gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)

            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ls_Sql = "UPDATE APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID "
                ls_Sql &= "SET APTransactionDetails.Ref=CheckDetails.CheckNumber WHERE  APTransactionDetails.TransactionType=" & 20
            Else
                ls_Sql = "UPDATE APTransactionDetails SET APTransactionDetails.Ref = CheckDetails.CheckNumber "
                ls_Sql &= "FROM APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID  WHERE  APTransactionDetails.TransactionType=" & 20
            End If
            gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)

            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ls_Sql = "UPDATE APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID "
                ls_Sql &= "SET APTransactionDetails.Ref='' WHERE  APTransactionDetails.TransactionType=" & 0 & " AND  CheckDetails.CheckNumber <>'To Print'"
            Else
                ls_Sql = "UPDATE APTransactionDetails SET APTransactionDetails.Ref = CheckDetails.CheckNumber "
                ls_Sql &= "FROM APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID  WHERE  APTransactionDetails.TransactionType=" & 0 & " AND  CheckDetails.CheckNumber <>'To Print'"
            End If
            gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)

        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the quoted ID list from the ticked rows: IDs X and Y give "'{X}','{Y}'" after the
    ''' trailing comma is removed, and no ticked row gives an empty string. The filter on the shared
    ''' DefaultView is cleared on both the normal and the error path.
    ''' </summary>
    Private Sub fp_MakeReportSelectionString_DB_UpdateString()
        fs_SelFormula = ""
        Dim dv As DataView
        Try
            Dim drv As DataRowView
            dv = f_dtCheckDetails.DefaultView
            dv.RowFilter = "SEL <> 0"
            For Each drv In dv
                fs_SelFormula &= "'{" & drv("CheckID").ToString & "}',"
            Next
            If fs_SelFormula.EndsWith(",") Then fs_SelFormula = fs_SelFormula.Substring(0, fs_SelFormula.LastIndexOf(","))
            dv.RowFilter = Nothing
        Catch
            dv.RowFilter = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every render: shows the Close link only for check-screen sessions and attaches the
    ''' client handlers. The autocomplete reads the Session list BankAccountsPrintChecks and puts
    ''' the chosen ID into hdnAccountIDPC; typing "[" clears the box.
    ''' </summary>
    Private Sub PrintChecks_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If fb_IsFromCheckScreen Then
            lnkClose.Visible = True
        Else
            lnkClose.Visible = False
        End If

        txtCheckNumber.Attributes.Add("onkeypress", "javascript:return NumericPhoneOnly(event);")
        txtBankAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccountsPrintChecks','false','','txtBankAccount','" + hdnAccountIDPC.ClientID + "','0',true,'',true);")
        txtBankAccount.Attributes.Add("autocomplete", "off")
        txtBankAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtBankAccount');")
        imgListBankAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&FromPayVB=true&PaymentMethod=2&getBalance=true','divFullList','txtBankAccount','false','" + hdnAccountIDPC.ClientID + "','0',false,true);")
    End Sub

    ''' <summary>
    ''' Numbering runs first so the number boxes already hold fresh values when fp_AccepGridData
    ''' copies them into the table restored from ViewState.
    ''' </summary>
    Sub chkSelected_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        fp_AssignCheckNumber()
        f_dtCheckDetails = Me.ViewState("CheckDetails")
        fp_AccepGridData()
    End Sub

    ''' <summary>
    ''' Ticks or unticks every row on the current page only; numbering and the copy run after each
    ''' row, so the state after the last pass covers the whole page.
    ''' </summary>
    Sub chkSelectHeader_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If gridChecks.Rows.Count > 0 Then
            For Each row As Object In gridChecks.Rows
                If CType(sender, CheckBox).Checked Then
                    CType(row.Findcontrol("chkSelected"), CheckBox).Checked = True
                Else
                    CType(row.Findcontrol("chkSelected"), CheckBox).Checked = False
                End If
                fp_AssignCheckNumber()
                fp_AccepGridData()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Binds the new page and numbers it, counting the ticked rows stored for earlier pages.
    ''' </summary>
    Private Sub gridChecks_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridChecks.PageIndexChanging
        gridChecks.PageIndex = e.NewPageIndex
        fp_BindGrid(f_dtCheckDetails, gridChecks)
        fp_AssignCheckNumber()
    End Sub
    ''' <summary>
    ''' fp_toggle flips on each click, even when a different column is clicked. The sorted copy
    ''' becomes the working table, so row positions keep matching the grid for numbering and
    ''' copying.
    ''' </summary>
    Private Sub gridChecks_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridChecks.Sorting
        fp_toggle = Not fp_toggle
        fp_BindGrid(f_dtCheckDetails, gridChecks, e.SortExpression.ToString())
        Me.ViewState("CheckDetails") = CType(gridChecks.DataSource, DataView).ToTable
        f_dtCheckDetails = Me.ViewState("CheckDetails")
        fp_AssignCheckNumber()
    End Sub
    ''' <summary>
    ''' Renumbers the visible ticked rows only; the table's CheckNum changes later, when
    ''' fp_AccepGridData runs.
    ''' </summary>
    Private Sub txtCheckNumber_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCheckNumber.TextChanged
        fp_AssignCheckNumber()
    End Sub
    ''' <summary>
    ''' The style is saved and the previous batch list is cleared before a new batch is built.
    ''' </summary>
    Private Sub lnkPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        SaveDisplaySetting()
        Me.ViewState("fs_SelFormula") = ""
        fp_SendToPrinter()
    End Sub

    ''' <summary>
    ''' Rebuilds the style list, because custom report files may have been added or removed, and
    ''' requeries the checks, which also resets the start number from the saved setting.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        SaveDisplaySetting()
        fp_CheckTypeCombo()
        fp_FillCheckGrid()
    End Sub
    ''' <summary>
    ''' Clears the check-screen state and closes the browser window with a client script.
    ''' </summary>
    Private Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        Me.ViewState("CheckDetails") = Nothing
        Me.ViewState("CheckScreenCheckID") = Nothing
        Me.ViewState("IsFromCheckScreen") = Nothing
        Page.ClientScript.RegisterClientScriptBlock(GetType(PrintChecks), "MyWin", "<script language=Javascript>window.close();</script>")
    End Sub
    Private Sub lnkAlignment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAlignment.Click

        ' This flag is set by fp_GetSetSecurity on first load.
        If Session("AllowAlign_PrintChecks") = False Then
            Alert.Show("You do not have permission to access this feature.", "alert", False, "MID", "Information")
            Exit Sub
        End If
        fp_OpenCheckInViewer()

    End Sub
    Private Sub fp_OpenCheckInViewer()
        Dim ls_Server, ls_WinName, ls_Url As String
        ls_Server = ddCheckStyle.SelectedItem.Value
        ls_WinName = ls_Server
        ls_WinName = Replace(ls_WinName, " ", "")
        ls_WinName = Replace(ls_WinName, "(", "")
        ls_WinName = Replace(ls_WinName, ")", "")
        ls_WinName = Replace(ls_WinName, "-", "")
        ls_WinName = Replace(ls_WinName, ",", "")
        ls_WinName = Replace(ls_WinName, "-", "")
        ls_WinName = Replace(ls_WinName, "&", "")
        ls_WinName = Replace(ls_WinName, "+", "")
        ls_WinName = Replace(ls_WinName, "%", "")
        Session("CheckStyle") = ls_Server
        ls_Url = mdlReports.gf_BuildReportCenterLandingPageURL(mdlReports.LandingModule.CheckAlignment)
        Page.ClientScript.RegisterClientScriptBlock(GetType(PrintChecks), "MyWin", "<script language=Javascript> " &
                                                     "var RptWnd=window.open('" & ls_Url & "','" & ls_WinName &
                                                     "','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=1024');if(RptWnd!=null){RptWnd.focus()}</script>")
    End Sub
    ''' <summary>
    ''' Reverts the last printed batch to "To Print" and PrintStatus -1 with direct SQL, because the
    ''' ViewState table has just been cleared, then copies the check numbers into the AP Ref columns
    ''' as fp_UpdateCheckDetailsToNull does.
    ''' </summary>
    Public Sub updatePrintStatus()
        Try
            Dim query As String
            query = "Update CheckDetails SET CheckNumber='To Print', PrintStatus=-1 WHERE CHECKID IN (" & Me.ViewState("fs_SelFormula") & ");"
            Dim sql As String
            gf_ExecuteQuery(Context.Session("cnGlobal"), query)
            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                sql = "UPDATE APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID=CheckDetails.CheckID "
                sql &= "SET APTransactionTable.Ref=CheckDetails.CheckNumber "
            Else
                sql = "UPDATE APTransactionTable SET APTransactionTable.Ref = CheckDetails.CheckNumber "
                sql &= "FROM APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID=CheckDetails.CheckID"
            End If
            gf_ExecuteQuery(Session("cnGlobal"), sql)

            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                sql = "UPDATE APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID "
                sql &= "SET APTransactionDetails.Ref=CheckDetails.CheckNumber WHERE  APTransactionDetails.TransactionType=" & 20
            Else
                sql = "UPDATE APTransactionDetails SET APTransactionDetails.Ref = CheckDetails.CheckNumber "
                sql &= "FROM APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID  WHERE  APTransactionDetails.TransactionType=" & 20
            End If
            gf_ExecuteQuery(Session("cnGlobal"), sql)

            If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                sql = "UPDATE APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID "
                sql &= "SET APTransactionDetails.Ref='' WHERE  APTransactionDetails.TransactionType=" & 0 & " AND  CheckDetails.CheckNumber <>'To Print'"
            Else
                sql = "UPDATE APTransactionDetails SET APTransactionDetails.Ref = CheckDetails.CheckNumber "
                sql &= "FROM APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID  WHERE  APTransactionDetails.TransactionType=" & 0 & " AND  CheckDetails.CheckNumber <>'To Print'"
            End If
            gf_ExecuteQuery(Session("cnGlobal"), sql)

        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        End Try
    End Sub


    ''' <summary>
    ''' Saves the selected style index per user; the empty write runs first, then the index.
    ''' GetDisplaySettings reads the value back.
    ''' </summary>
    Public Sub SaveDisplaySetting()
        Try
            Dim ls_DispValue As String
            Dim ls_UserID As String
            ls_UserID = UCase(Session("gs_UserID"))
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "PrintChecks_DisplaySettings", "", True, ls_UserID, False)

            ' check style DropDownList Item INDEX
            ls_DispValue = ""
            ls_DispValue = ddCheckStyle.SelectedIndex
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "PrintChecks_DisplaySettings", ls_DispValue, True, ls_UserID, False)

        Catch objExp As Exception
            gp_LogExceptionHandler(objExp, False, "")
        End Try
    End Sub

    Private Sub GetDisplaySettings()
        Dim ls_Display() As String
        Dim ls_DispValue As String
        Dim ls_UserID As String
        Try
            ls_UserID = UCase(Session("gs_UserID"))
            ' Only the first "|" field is used, and only when it is below the current item count.
            ' A non-numeric value throws and is logged, so the default selection stays.
            ls_DispValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PrintChecks_DisplaySettings", "", True, ls_UserID, False)
            If ls_DispValue <> "" Then
                ls_Display = Split(ls_DispValue, "|")
                If Not ls_Display.Length <= 0 Then
                    If CInt(ls_Display(0)) < ddCheckStyle.Items.Count Then
                        ddCheckStyle.SelectedIndex = CInt(ls_Display(0))
                    End If
                End If
            End If
        Catch objExp As Exception
            gp_LogExceptionHandler(objExp, False, "")
        End Try
    End Sub

    Private Sub ddRows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddRows.SelectedIndexChanged
        ' Returns to the first page, since the old page index may not exist with the new page
        ' size, then reloads.
        gridChecks.PageIndex = 0
        lnkRefresh_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Reloads the unprinted checks, applies the grid, commits numbers up to the last-good number
    ''' posted in hdnCheckNumberPrompt, reloads again and clears the problem flag.
    ''' </summary>
    Private Sub lnkSaveYes_Click(sender As Object, e As EventArgs) Handles lnkSaveYes.Click
        fp_FillDataTable()
        fp_AccepGridData()
        fp_UpdateCheckDetails(hdnCheckNumberPrompt.Value)
        fp_FillCheckGrid()
        hdnCheckNumberProblem.Value = False
    End Sub

    ''' <summary>
    ''' Same sequence, except "NONE" commits nothing and reverts the whole stored batch to "To
    ''' Print".
    ''' </summary>
    Private Sub lnkSaveNo_Click(sender As Object, e As EventArgs) Handles lnkSaveNo.Click
        fp_FillDataTable()
        fp_AccepGridData()
        fp_UpdateCheckDetails("NONE")
        fp_FillCheckGrid()
        hdnCheckNumberProblem.Value = False
    End Sub
End Class
