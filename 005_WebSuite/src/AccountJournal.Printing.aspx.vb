' Builds the print and export actions of an account register page and handles its grid events. For
' the undeposited funds account (the Session value or the fixed ID "12010") and the retainer
' liability account, printing skips the options dialog. fp_VisiblePrintButton swaps the print
' links, and fp_PrintWithoutOptions picks a report file, builds a record filter for the From/To
' range with an opening balance parameter, and passes them to gp_PrintReportNET. The account ID
' comes back from ViewState "AccountID_AJ" and the cached journal table from Session
' "fdt_AccountJournal", so earlier requests must have set both. Paging and sorting rebuild the
' grid rows and running balances.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports BQTimeLock2017Netx64
#End Region

Partial Public Class AccountJournal
    Inherits BasePage

#Region "Class Member Declarations"

#End Region

#Region "Print Report Subs and Function"
    Private Sub fp_PrintWithoutOptions()

        ' Page fields do not survive a postback, so the account ID is read back from ViewState
        ' before any branch compares it.
        fAccountID = ViewState("AccountID_AJ")

        Dim ls_SQLWhere As String = ""
        Dim lsa_ParamName(1) As String
        Dim lsa_ParamValue(1) As String
        Dim ld_From_Date As Date
        Dim ld_To_Date As Date

        ld_From_Date = CDate(txtFromDate.Text)
        ld_To_Date = CDate(txtToDate.Text)

        Dim ls_ReportPath As String
        Dim ldbl_OpenningBalance As Double
        ' The opening balance is the account balance as of the From date, so a report that starts
        ' at that date begins from the correct running total.
        ldbl_OpenningBalance = gf_AccountBalance(fAccountID, CDate(txtFromDate.Text))

        fdOpenningBalance = CDec(ldbl_OpenningBalance)

        If fAccountID = HttpContext.Current.Session("cUnDepositedFundAccount") _
         Or fAccountID = "12010" Then

            ls_ReportPath = "\Accounts Payable\Undeposited Funds Register.rpl"
            lsa_ParamName(0) = "IsLegacy"
            ' The double-quote characters wrap the value, so the report receives "FALSE" as a
            ' quoted string literal rather than a bare word.
            lsa_ParamValue(0) = Chr(34) & "FALSE" & Chr(34)


            ls_SQLWhere = "({TransactionDetail.AccountID}=" & "'" & fAccountID & "')"
            ' Each date becomes Date(year,month,day) with unpadded parts, so month 3 and day 5
            ' produce ...,3,5). The IN ... TO range includes both end dates.
            ls_SQLWhere = ls_SQLWhere & " AND ({TransactionDetail.Date} IN Date(" & ld_From_Date.Year & "," & ld_From_Date.Month & "," & ld_From_Date.Day & ") TO Date(" & ld_To_Date.Year & "," & ld_To_Date.Month & "," & ld_To_Date.Day & ") )"

            lsa_ParamName(1) = "OpeningBalance"
            lsa_ParamValue(1) = fdOpenningBalance

        ElseIf fAccountID = cDefaultRetainerLiabilityAccount Then
            ls_ReportPath = "\Accounts Payable\Retainer Register.rpl"
            lsa_ParamName(0) = "OpeningBalance"
            ' This branch fills only index 0, so index 1 of both arrays stays Nothing.
            lsa_ParamValue(0) = fdOpenningBalance

            ' This branch filters on AccountList.AccountID, while the undeposited branch filters
            ' on TransactionDetail.AccountID.
            ls_SQLWhere = "{AccountList.AccountID}=" & "'" & fAccountID & "'"

            ls_SQLWhere = ls_SQLWhere & " AND ({TransactionDetail.Date} IN Date(" & ld_From_Date.Year & "," & ld_From_Date.Month & "," & ld_From_Date.Day & ") TO Date(" & ld_To_Date.Year & "," & ld_To_Date.Month & "," & ld_To_Date.Day & ") )"

        End If

        Dim ls_DBServerName As String = "PV"
        Dim ls_ReportFullPath As String = Session("ReportsPath") & ls_ReportPath

        ' Both arrays are declared with upper bound 1, so the count is always 2 whichever branch
        ' ran.
        Dim intNumberOfParams As Int16 = lsa_ParamName.Length

        Dim lblnIncludeDetails As Boolean = False
        Dim lblnIsOperator As Boolean = False
        Dim lblnGroupSelectionFormula As Boolean = False


        Dim ls_Formula As String = ""

        Call gp_PrintReportNET(ls_DBServerName,
                               ls_ReportFullPath,
                               ls_SQLWhere,
                               intNumberOfParams,
                               lsa_ParamName,
                               lsa_ParamValue,
                               "",
                               True,
                               "",
                               lblnIncludeDetails,
                               Nothing,
                               "", lblnIsOperator, lblnGroupSelectionFormula,
                               "", Nothing, "", ls_Formula, "")
    End Sub
    Private Sub fp_VisiblePrintButton()

        If fAccountID = HttpContext.Current.Session("cUnDepositedFundAccount") _
                    Or fAccountID = "12010" _
                    Or fAccountID = HttpContext.Current.Session("cDefaultRetainerLiabilityAccount") Then
            ' The no-options link replaces the regular print link only for the accounts that
            ' fp_PrintWithoutOptions handles.
            lnkPrintWithoutOptions.Visible = True
            lnkPrint.Visible = False
        End If
    End Sub
#End Region

    Private Sub lnkSendToExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSendToExcel.Click
        ' The indexes keep columns 0 and 1, then 11 through 29, which is 21 columns. Columns 2 to
        ' 10 are left out of the export.
        Dim lia_ColumnIndexes() As Integer = {0, 1, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29}
        '_Excel Column Indexes On Export To Excel
        gp_ExportToExcel(Me.gridAcctJournal, lia_ColumnIndexes, "Bank Account - Register")
    End Sub

    Private Sub AccountJournal_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Each listed account type points the help link at its own page. Any other type leaves the
        ' onclick attribute as it was.
        If fAccountType = "Other Asset" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Other_Asset_Register.htm','false');return false;")
        ElseIf fAccountType = "Other Current Asset" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Other_Current_Asset_Register.htm','false');return false;")
        ElseIf fAccountType = "Fixed Asset" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Fixed_Asset_Register.htm','false');return false;")
        ElseIf fAccountType = "Credit Card" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Credit_Card_Register.htm','false');return false;")
        ElseIf fAccountType = "Other Current Liability" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Other_Current_Liability_Register.htm','false');return false;")
        ElseIf fAccountType = "Long Term Liability" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Long_Term_Liability_Register.htm','false');return false;")
        ElseIf fAccountType = "Equity" Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Equity_Register.htm','false');return false;")
        End If
    End Sub

    ''' <summary>
    ''' An empty override skips the base check that a control sits inside a server form, so controls
    ''' can be rendered outside the page form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        ' Verifies that the control is rendered 
    End Sub



    Private Sub gridAcctJournal_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridAcctJournal.PageIndexChanged
        With gridAcctJournal
            ' The new page index must be set before refilling, or the refill would bind the old
            ' page.
            .CurrentPageIndex = e.NewPageIndex
            Call fp_FillTransactions()
        End With
    End Sub

    Private Sub gridAcctJournal_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridAcctJournal.SortCommand
        ' fp_toggle flips on every sort click, so repeated clicks on a column alternate its value.
        fp_toggle = Not fp_toggle

        ' Without the cached table in Session, a sort click changes only the toggle and leaves the
        ' grid as it is.
        If Session("fdt_AccountJournal") IsNot Nothing Then
            ' The running balance restarts from the From-date balance because sorting reorders the
            ' rows. The value is also stored in ViewState for later postbacks. The order matters:
            ' bind, add the dummy row, compute balances, then set captions.
            fdRunningBalance = gf_AccountBalance(ViewState("AccountID_AJ"), CDate(txtFromDate.Text))
            fdOpenningBalance = fdRunningBalance
            ViewState("fdRunningBalance") = fdRunningBalance
            Call fp_BindGrid(CType(Session("fdt_AccountJournal"), DataTable), gridAcctJournal, e.SortExpression.ToString)
            fp_AddDummyRowInAJGrid()
            fp_CalculateBalance()
            fp_SetJournalCaptions()
        End If

    End Sub

    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkJournal.Click
        Dim ls_ID As String = ""
        Dim lo_GridItem As DataGridItem
        lo_GridItem = ff_GetSelectedRow()

        If lo_GridItem Is Nothing Then Exit Sub

        With lo_GridItem.Cells

            ' Appending "" turns a Nothing cell text into an empty string, so the check below
            ' exits instead of opening a journal.
            ls_ID = gf_CleanedHTMLDecode(.Item(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text & "")
        End With

        If String.IsNullOrEmpty(ls_ID) Then Exit Sub

        Call gp_Journal(ls_ID)
    End Sub

    Protected Sub gridSplitAccount_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' Resetting AccountMissing to False before the rebuild keeps a flag from an earlier
        ' request out of this sort.
        ViewState("AccountMissing") = False
        fp_toggle = Not fp_toggle
        AddNewSplitRow(False, e.SortExpression.ToString)
    End Sub
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddRows.SelectedIndexChanged
        ' Changing the rows-per-page choice runs the same path as the Refresh link. It passes
        ' Nothing for both event arguments.
        lnkRefresh_Click(Nothing, Nothing)

    End Sub

End Class
