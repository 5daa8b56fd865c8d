' Drives the accounts payable register page: removing split detail lines from a session-held
' table, pointing each register row's edit link at the entry page for its transaction type,
' printing reports filtered to the session's AP account, and re-sorting the register.
' Session("APAccountID") scopes every report and balance lookup. Session("dt_VenvorBillDetails")
' holds the detail lines, and Session("fdt_APDataSource") holds the register rows. The sort
' handler must recompute the opening balance before rebinding, then add the dummy row, and only
' then calculate running balances.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.UI
Imports System.Drawing
Partial Public Class APRegister : Inherits BasePage

#Region " Web Form Designer Generated Code "

    Public Enum BillType As Integer
        NEWBILL = 0
        OLD = 1
        DIRTY = 2
        NIL = 3
    End Enum

    Public Enum BillState As Integer
        EDIT = 0
        EDITINSINGLELINEMODE = 1
        EDITINMULTILINEMODE = 2
        EDITINDETAILAREA = 3
        UPDATE = 4
        UPDATEDSUCCESSFULLY = 5
        TEMP = 6
        UNCHANGEED = 7
    End Enum

    Public Enum ApTrasactionEntryType As Integer
        NIL = 0
        CREDIT = 1
        DEBIT = 2
    End Enum

    ''' <summary>
    ''' Pairs a bill's kind with its editing state, so both travel together as one value.
    ''' </summary>
    Public Structure CreditBill
        Public BillType As BillType, BillState As BillState
    End Structure

#End Region

#Region "Methods, sub & function"

    ''' <summary>
    ''' Deletes the detail rows whose IDs the client put in hdnDeleteLintItemIDs, separated by
    ''' Chr(254), then writes the table back to session.
    ''' </summary>
    Private Sub fp_DeleteAccountLine()
        Dim lt_Items() As String
        Dim ldv_VendorBillDetails As DataView
        Dim i As Integer

        Try
            lt_Items = hdnDeleteLintItemIDs.Value.Split((Chr(254)))
            dt_VenvorBillDetails = CType(Session("dt_VenvorBillDetails"), DataTable)
            ldv_VendorBillDetails = New DataView(dt_VenvorBillDetails)


            ' Each ID must match a row. The first one that does not makes Select(...)(0) throw,
            ' the loop stops, the error is logged, and AcceptChanges and the session write are
            ' skipped.
            For i = 0 To lt_Items.Length - 1
                dt_VenvorBillDetails.Select("ID='" & lt_Items(i) & "'")(0).Delete()
            Next

            ' AcceptChanges removes the deleted rows outright, so they are not left in the table
            ' with a Deleted row state.
            dt_VenvorBillDetails.AcceptChanges()
            Session("dt_VenvorBillDetails") = dt_VenvorBillDetails

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the client onclick of the row's edit link so it opens the matching entry page in a
    ''' popup, or does nothing when the row has no editable transaction.
    ''' </summary>
    Private Sub fp_EditTransaction(ByVal selectedRow As DataGridItem)
        Dim lv_APTransactionID As String
        Dim lnkBtn As LinkButton
        Dim lv_JS, lv_TxnType, lv_VBID As String
        Try
            lv_APTransactionID = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "ID")).Text)
            lv_TxnType = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "Type")).Text)
            ' Enum.Parse needs the exact member name, so grid labels with spaces are mapped to
            ' underscored names first; for example, "GENJRNL Cash" becomes "GENJRNL_Cash". An
            ' unknown label throws, the error is logged, and no onclick is set.
            If Not String.IsNullOrEmpty(lv_TxnType) Then
                If lv_TxnType = "GENJRNL Accrual" Then
                    lv_TxnType = "GENJRNL_Accrual"
                End If
                If lv_TxnType = "GENJRNL Cash" Then
                    lv_TxnType = "GENJRNL_Cash"
                End If
                If lv_TxnType = "JRNL PARENT ENTRY" Then
                    lv_TxnType = "JRNL_PARENT_ENTRY"
                End If
                lo_TransactionType = CType([Enum].Parse(GetType(mdlAP.TransactionType), lv_TxnType), mdlAP.TransactionType)

                ' A parent journal entry is shown as GENJRNL. Assigning the enum to Text stores
                ' its numeric value, and GetName turns that back into "GENJRNL", which becomes
                ' both the cell text and the transType passed on. lo_TransactionType stays
                ' JRNL_PARENT_ENTRY and still selects the General Journal page.
                If lo_TransactionType = mdlAP.TransactionType.JRNL_PARENT_ENTRY Then
                    selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "Type")).Text = mdlAP.TransactionType.GENJRNL
                    lv_TxnType = System.Enum.GetName(GetType(mdlAP.TransactionType), CInt(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "Type")).Text))
                    lv_TxnType = lv_TxnType.Replace("_", " ")
                    selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "Type")).Text = lv_TxnType
                End If
            End If
            lnkBtn = DirectCast(selectedRow.FindControl("imgEditTransButton"), LinkButton)
            ' Script prefix: the client helper IsNewEmptyRow cancels the click for a blank row;
            ' otherwise window.open receives a path two folders up, which each case below
            ' completes.
            lv_JS = "javascript: var selectedRow = $(this).closest('tr');    if (IsNewEmptyRow(selectedRow) == true) { return false; } var Nwnd= window.open('../../"
            ' Rows without an ID, such as the dummy row, get a click that only returns false.
            If lv_APTransactionID = "" Then
                lnkBtn.Attributes.Add("onclick", "javascript: return false;")
                lv_JS = ""
                Exit Sub
            End If
            Select Case lo_TransactionType
                Case mdlAP.TransactionType.PayExpense
                    lv_JS = ""
                Case mdlAP.TransactionType.Bill
                    lv_VBID = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "VendorBillID")).Text)
                    ' Reimbursable vendor bills are flagged in the row's hidden field and are not
                    ' opened from here.
                    If lv_VBID <> "" AndAlso mdlAP.gf_IsReimbursableVB(lv_VBID) Then
                        CType(selectedRow.FindControl("hdnIsReimbursable"), HiddenField).Value = "true"
                        lnkBtn.Attributes.Add("onclick", "javascript: return false;")
                        lv_JS = ""
                    Else
                        ' The bill page takes pVendorBillID first, and the trailing "&" lets the
                        ' common parameters follow.
                        lv_JS = lv_JS & "VendorBills/frmVendorBills.aspx?pVendorBillID=" & lv_VBID & "&"
                    End If
                Case mdlAP.TransactionType.Check, _
                     mdlAP.TransactionType.BillPay, _
                     mdlAP.TransactionType.Discount
                    lv_JS = lv_JS & "AccountsPayable/WriteChecks.aspx?"
                Case mdlAP.TransactionType.BillCredit
                    lv_JS = lv_JS & "AccountsPayable/EnterCredits.aspx?"
                Case mdlAP.TransactionType.Transfer
                    lv_JS = lv_JS & "AccountsPayable/TransferFunds.aspx?"
                Case mdlAP.TransactionType.GENJRNL, _
                    mdlAP.TransactionType.GENJRNL_Accrual, _
                    mdlAP.TransactionType.GENJRNL_Cash, _
                    mdlAP.TransactionType.JRNL_PARENT_ENTRY
                    lv_JS = lv_JS & "AccountsPayable/GeneralJournal.aspx?"
                Case mdlAP.TransactionType.Deposit
                    lv_JS = lv_JS & "AccountsPayable/MakeDeposits.aspx?"
                Case mdlAP.TransactionType.CCCHARGE, mdlAP.TransactionType.CCCREDIT
                    lv_JS = lv_JS & "AccountsPayable/CreditCard.aspx?"
            End Select
            If lv_JS <> "" Then
                ' For example, ID 42 of type Check yields
                ' WriteChecks.aspx?pRegister=true&apTransID=42&transType=Check.
                lv_JS = lv_JS & "pRegister=true&apTransID=" & lv_APTransactionID & "&transType=" & lv_TxnType
                ' Closes the window.open call with a window name and fixed size, focuses the
                ' popup, and returns false so the link does not post back.
                lv_JS = lv_JS & "','Edit Transaction','status=0,top=100,left=250,toolbar=0,height=750,scrollbars=1,resizable=0, width=980'); Nwnd.focus();return false;"
                lnkBtn.Attributes.Add("onclick", lv_JS)
            Else
                lnkBtn.Attributes.Add("onclick", "javascript: return false;")
            End If

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "") 'pass the exception to Exception Handler
        End Try
    End Sub
#End Region

#Region "Buttons Events"

    Private Sub lnkAcctPayableRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAcctPayableRegister.Click
        fp_Print("\Accounts Payable\Accounts Payable.rpl")
    End Sub

    Private Sub lnkAcctPayableSplits_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAcctPayableSplits.Click
        fp_Print("\Accounts Payable\Accounts Payable(Splits).rpl")
    End Sub

    Private Sub lnkAPAgingDetail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAPAgingDetail.Click
        fp_Print("\Accounts Payable\AP Aging Detail.rpl")
    End Sub

    Private Sub lnkAPAgingSummary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAPAgingSummary.Click
        fp_Print("\Accounts Payable\AP Aging(Summary)(dd).rpl")
    End Sub

    Private Sub lnkPaidVB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPaidVB.Click
        fp_Print("\Accounts Payable\Paid Vendor Bills.rpl")
    End Sub

    ''' <summary>
    ''' The two register reports filter on the AP account and the From/To date range, and receive an
    ''' opening balance parameter. Every other report filters vendor bills by AP account, treating a
    ''' null or empty APAccountID as ccAPAccount.
    ''' </summary>
    Private Sub fp_Print(ByVal reportName As String)
        Dim lv_Criteria As String = ""
        Dim lt_Names As String() = New String(1) {}
        Dim lt_Values As String() = New String(1) {}
        Dim ldt_StartDate, ldt_EndDate As Date

        If reportName.Contains("Accounts Payable(Splits).rpl") OrElse reportName.Contains("Accounts Payable.rpl") Then
            ' The dates are read in the current culture; empty or unparseable input prints nothing.
            If Not Date.TryParse(txtFromDate.Text, ldt_StartDate) OrElse Not Date.TryParse(txtToDate.Text, ldt_EndDate) Then
                Exit Sub
            End If
            lv_Criteria = "{TransactionDetail.AccountID} = '" & Session("APAccountID") & "'"
            ' The range is built from year, month and day parts, so the report formula does not
            ' depend on date culture; day 5 of month 3 gives Date(year,3,5).
            lv_Criteria = lv_Criteria & " AND ({TransactionDetail.Date} IN Date(" & ldt_StartDate.Year & "," & ldt_StartDate.Month & "," & ldt_StartDate.Day & ") TO Date(" & ldt_EndDate.Year & "," & ldt_EndDate.Month & "," & ldt_EndDate.Day & ") )"

            lt_Names(0) = "OpeningBalance"
            ' The opening balance is the account balance at the start date and is passed as the
            ' report parameter named in lt_Names(0).
            fdOpenningBalance = New Decimal(mdlAP.gf_AccountBalance(Session("APAccountID"), ldt_StartDate))
            lt_Values(0) = CStr(fdOpenningBalance)

            mdlReports.gp_PrintReportNET("PV", Session("ReportsPath") & reportName, lv_Criteria, CShort(lt_Names.Length), lt_Names, lt_Values, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        Else
            lv_Criteria = "(IF ISNULL({VendorBill.APAccountID}) OR {VendorBill.APAccountID} ='' THEN '" & mdlGProc.ccAPAccount & "' ELSE {VendorBill.APAccountID})='" & Session("APAccountID") & "'"
            mdlReports.gp_PrintReportWithFilters(Session("ReportsPath") & reportName, lv_Criteria, Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Opens the journal for the selected register row, and does nothing when no row is selected or
    ''' its ID is empty.
    ''' </summary>
    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJournal.Click
        Dim lv_APID As String = ""
        Dim lv_SelectedRow As DataGridItem = ff_GetSelectedRow()

        If lv_SelectedRow Is Nothing Then
            Exit Sub
        Else
            ' Appending "" turns a Nothing cell text into an empty string before decoding.
            lv_APID = mdlGProc.gf_CleanedHTMLDecode(lv_SelectedRow.Cells(mdlWebUI.gp_GetCellIndex(gridAP, "ID")).Text & "")
            If String.IsNullOrEmpty(lv_APID) Then
                Exit Sub
            End If
        End If

        mdlAP.gp_Journal(lv_APID)
    End Sub

    Private Sub lnkSendToExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSendToExcel.Click
        ' These are grid column positions, so reordering gridAP's columns changes what gets
        ' exported.
        Dim lt_Columns As Integer() = New Integer() {0, 1, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20}
        mdlGProc.gp_ExportToExcel(gridAP, lt_Columns, "Account Payable - Register")
    End Sub

    Private Sub APRegister_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Accounts_Payable_Register.htm','false');return false;")
    End Sub

    ''' <summary>
    ''' Left empty so ASP.NET's check that controls render inside a server form never throws, which
    ''' lets the grid be rendered on its own.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    ''' <summary>
    ''' Each sort flips fp_toggle, which switches direction. Nothing happens until the register data
    ''' is in session.
    ''' </summary>
    Private Sub gridAP_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridAP.SortCommand

        fp_toggle = Not fp_toggle 'Toggle view
        If Session("fdt_APDataSource") IsNot Nothing Then
            ' The opening balance is taken at the From date, which must convert with CDate. The
            ' value is kept in ViewState so later requests start from the same figure.
            fdRunningBalance = New Decimal(mdlAP.gf_AccountBalance(Session("APAccountID"), CDate(txtFromDate.Text)))
            fdOpenningBalance = fdRunningBalance
            MyBase.ViewState("fdRunningBalance") = fdRunningBalance

            fp_BindGrid(CType(Session("fdt_APDataSource"), DataTable), gridAP, e.SortExpression.ToString())

            ' The dummy row is added after binding, and balances are calculated last so they
            ' follow the new row order.
            fp_AddDummyRowInAPGrid()
            fp_CalculateBalance()
        End If

    End Sub

    ''' <summary>
    ''' Records in ViewState that the split grid was the one sorted, then rebuilds the split rows
    ''' using the chosen sort expression.
    ''' </summary>
    Protected Sub gridSplitAccount_SortCommand(ByVal source As System.Object, ByVal e As DataGridSortCommandEventArgs)
        fp_toggle = Not fp_toggle 'Toggle view
        MyBase.ViewState("SortGrid") = "Account"
        AddNewSplitRow(e.SortExpression.ToString())
    End Sub

    Protected Sub gridSplitItems_SortCommand(ByVal source As System.Object, ByVal e As DataGridSortCommandEventArgs)

    End Sub
    ''' <summary>
    ''' Changing the rows-per-page choice reruns the refresh handler with no sender or event
    ''' arguments.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddRows.SelectedIndexChanged
        lnkRefresh_Click(Nothing, Nothing)
    End Sub

#End Region
End Class
