Option Strict Off
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Data

Partial Public Class AccountReconciliation
    Inherits BasePage

    ''' <summary>
    ''' Writes a CheckDetails row for the AP transaction pAPTranID, then sets that transaction's
    ''' CheckID to the new row's ID. Both statements run on the session connection in this order.
    ''' The check date comes from txtServiceChargeDate, which must parse as a date or CDate throws.
    ''' Any exception is rethrown unchanged.
    ''' </summary>
    Private Sub fp_InsertCheckEntry(ByRef pAPTranID As String, ByRef pAmount As Double)
        'Insert the check entry
        Dim lsSQL As String
        Dim lsCheckID As String

        Try
            'Insert general ledger entries.
            lsSQL = ""
            lsSQL = "INSERT INTO CheckDetails (CheckID,APTransactionID,CheckDate,TransactionDate,LastUpdated,Amount,PrintStatus,LastUpdatedBy) "
            lsSQL = lsSQL & "VALUES ( "

            'Check ID
            lsCheckID = System.Guid.NewGuid.ToString
            ' GUID literals depend on the provider. JET gets {guid {id}}, and any other provider
            ' gets a quoted '{id}' string. The same split is used for every ID column in this
            ' file.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " {guid {" & lsCheckID & "}},"
            Else
                lsSQL = lsSQL & " '{" & lsCheckID & "}',"
            End If

            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " {guid {" & pAPTranID & "}},"
            Else
                lsSQL = lsSQL & " '{" & pAPTranID & "}',"
            End If

            'Date.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Only the SQL provider gets quoted ISO date strings. Every other provider, JET
                ' included, gets the unquoted value from gf_GetDecimalDate. The first date is the
                ' service-charge date, and the next two are both the current time converted to
                ' UTC.
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtServiceChargeDate.Text)) & "',"
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
            Else
                lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtServiceChargeDate.Text)) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
            End If

            'Amount.
            lsSQL = lsSQL & pAmount & ","
            'Print Status - Default to 0
            lsSQL = lsSQL & 0 & ","

            'Last Updated By
            lsSQL = lsSQL & "'" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
            ' The VALUES list closes in column order: CheckID, APTransactionID, three dates,
            ' Amount, PrintStatus and LastUpdatedBy.
            lsSQL = lsSQL & ");"

            gf_ExecuteQuery(Context.Session("cnGlobal"), lsSQL)

            'Update check id
            lsSQL = "UPDATE APTransactionTable SET CheckID='" & lsCheckID & "' WHERE "
            ' This test is against SQL, not JET. A provider that is neither gets the Jet-style
            ' guid literal here, although it got quoted strings in the insert above.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                lsSQL = lsSQL & "APTransactionID='" & pAPTranID & "'"
            Else
                lsSQL = lsSQL & "APTransactionID={guid {" & pAPTranID & "}};"
            End If
            gf_ExecuteQuery(Context.Session("cnGlobal"), lsSQL)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates a Deposit header into the account being reconciled (fsCurrentReconAccountID) and one
    ''' DepositDetails row drawn from pcmbAccountID, both for pAmount and dated by
    ''' txtInterestEarnedDate. The detail refers to the header through lsDepositID and to the AP
    ''' detail through pAPDetailID, so the header insert runs first.
    ''' </summary>
    Private Sub fp_InsertDepositEntry(ByRef pAPTranID As String, ByRef pcmbAccountID As String, ByRef pAmount As Double, ByVal pAPDetailID As String)
        Dim lsDepositID As String
        Dim lsSQL As String

        Try
            'Insert the deposit
            lsDepositID = System.Guid.NewGuid.ToString
            ' lsSQL has not been assigned yet. VB concatenation treats Nothing as an empty string,
            ' so the statement starts with INSERT.
            lsSQL = lsSQL & "INSERT INTO Deposit (DepositTransactionID,ApTransactionID,DepositToAccountID,DepositTotal,TransactionDate,CreatedOn,Lastupdated,LastUpdatedBy) "
            lsSQL = lsSQL & "VALUES ("
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " {guid {" & lsDepositID & "}},"
            Else
                lsSQL = lsSQL & " '{" & lsDepositID & "}',"
            End If

            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " {guid {" & pAPTranID & "}},"
            Else
                lsSQL = lsSQL & " '{" & pAPTranID & "}',"
            End If

            lsSQL = lsSQL & "'" & Replace(fsCurrentReconAccountID, "'", "''") & "',"
            lsSQL = lsSQL & pAmount & ","
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtInterestEarnedDate.Text)) & "',"
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
            Else
                lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtInterestEarnedDate.Text)) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
            End If
            lsSQL = lsSQL & "'" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
            lsSQL = lsSQL & ");"
            gf_ExecuteQuery(Context.Session("cnGlobal"), lsSQL)
            'Insert detail
            lsSQL = "INSERT INTO DepositDetails (DepositDetailTransactionID,DepositTransactionID,APTransDetailID,DepositFromAccountID,Amount,TransactionDate,CreatedOn,Lastupdated,LastUpdatedBy) "
            lsSQL = lsSQL & "VALUES ("
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Each detail row gets its own fresh GUID, which is built inline and not kept.
                lsSQL = lsSQL & " {guid {" & System.Guid.NewGuid.ToString & "}},"
            Else
                lsSQL = lsSQL & " '{" & System.Guid.NewGuid.ToString & "}',"
            End If

            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " {guid {" & lsDepositID & "}},"
            Else
                lsSQL = lsSQL & " '{" & lsDepositID & "}',"
            End If


            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & " {guid {" & pAPDetailID & "}},"
            Else
                lsSQL = lsSQL & " '{" & pAPDetailID & "}',"
            End If


            ' DepositFromAccountID is the caller's account, while DepositToAccountID above is the
            ' reconciled one. Quotes are doubled so the literal stays closed.
            lsSQL = lsSQL & "'" & Replace(pcmbAccountID, "'", "''") & "',"
            lsSQL = lsSQL & pAmount & ","
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtInterestEarnedDate.Text)) & "',"
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',"
            Else
                lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtInterestEarnedDate.Text)) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ","
            End If
            lsSQL = lsSQL & "'" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
            lsSQL = lsSQL & ");"
            gf_ExecuteQuery(Context.Session("cnGlobal"), lsSQL)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Prints a report from the Accounts Payable folder under Session("ReportsPath"), limited by a
    ''' selection formula to the reconciliation account. With no account chosen, it shows an alert
    ''' and prints nothing.
    ''' </summary>
    Private Sub fp_Print(ByVal pReportName As String)
        Dim lsSelection As String = ""
        Dim sFormatID(0) As String
        Dim sFieldValue(0) As String
        Dim lsReportName As String

        If hdnReconciliationAccountID.Value = "" Then
            Alert.Show("Please select an account first.", "alert", False, "MID", "Information")
            Exit Sub
        End If
        ' The trimmed account ID has its quotes doubled. For example, A'B becomes
        ' {AccountList.AccountID} = 'A''B'.
        lsSelection = "{AccountList.AccountID} = '" & Replace(hdnReconciliationAccountID.Value.Trim, "'", "''") & "'"

        lsReportName = Session("ReportsPath") & "Accounts Payable\" & pReportName
        Call gp_PrintReportNET("PV", lsReportName, lsSelection, 0, sFormatID, sFieldValue, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
    End Sub

    Private Sub lnkReconcileNow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkReconcileNow.Click
        fp_Reconcile()
    End Sub

    Private Sub lnkReconcileLater_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkReconcileLater.Click
        ' Makes the same fp_InitReconiliation(True, False) call that Save Draft makes in
        ' btnNo_Click, then leaves for the home page.
        fp_InitReconiliation(True, False)
        Response.Redirect("..\Home.aspx")
    End Sub


    ''' <summary>
    ''' fsReconciliationStatus decides what the button means. Under INIT, set by fp_Reconcile while
    ''' this button reads Return, it only closes the confirmation panel so marking can continue.
    ''' Under COMPLETE it finishes the reconciliation: it prepares the account's next statement,
    ''' clears the current account in both the field and Session, brings back the statement panel
    ''' and prints the detail report for this ReconID.
    ''' </summary>
    Private Sub btnYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnYes.Click
        If fsReconciliationStatus = "INIT" Then
            'nothing to do
        ElseIf fsReconciliationStatus = "COMPLETE" Then
            Dim larrParameter(1) As String
            Dim larrfield_value(1) As String
            Dim lsSelection As String

            ' The ReconID is wrapped in braces inside the quoted literal, for example '{id}', the
            ' same form the inserts use.
            lsSelection = "({Reconciliation.ReconID}='{" & fReconID.ToString & "}')"

            ' The flag is copied to Session because the page instance lasts only one request.
            fReconSaved = True
            Session("fReconSaved") = fReconSaved

            fp_NewStatement(hdnReconciliationAccountID.Value)
            fsCurrentReconAccountID = ""
            Session("fsCurrentReconAccountID") = ""
            fp_SetToolBar(True)
            Call gp_PrintReport("PV", Session("ReportsPath") & "\Accounts Payable\AP Reconciliation Detail.rpt", lsSelection, larrParameter.Length, larrParameter, larrfield_value, "", True, "", False, Nothing, False, False, "", "", "")


        End If
        Me.HideConfirmationPanel(True)
    End Sub

    ''' <summary>
    ''' Under INIT this is Save Draft, which stores the draft and redirects home. Under COMPLETE it
    ''' resets for a new statement and sets ShowConfirmationDialog to False, so the check below
    ''' closes the panel.
    ''' </summary>
    Private Sub btnNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNo.Click

        If fsReconciliationStatus = "INIT" Then
            fp_InitReconiliation(True, False)
            Response.Redirect("..\Home.aspx")

        ElseIf fsReconciliationStatus = "COMPLETE" Then
            fp_NewStatement(hdnReconciliationAccountID.Value)
            fsCurrentReconAccountID = ""
            Session("fsCurrentReconAccountID") = ""
            fp_SetToolBar(True)
            Session("ShowConfirmationDialog") = False
        End If
        ' The panel is hidden only when the Session flag exists and is False. A missing flag or
        ' True leaves it shown.
        If Session("ShowConfirmationDialog") IsNot Nothing Then
            If Not CType(Session("ShowConfirmationDialog"), Boolean) Then
                Me.HideConfirmationPanel(True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Under INIT this is Auto Adjust, which posts the difference shown in lblDifference as a
    ''' reconciliation adjustment. Under COMPLETE it marks the reconciliation saved and goes home.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If fsReconciliationStatus = "INIT" Then
            Try
                fp_MakeAPTablesEntry(True, "Reconciliation adjustment", lblDifference.Text, "66900", lblDifference.Text, 0)
            Catch ex As Exception
                ' If the adjustment throws, the error is logged, an alert is shown and the method
                ' exits before fp_InitReconiliation runs, so the panel stays as it was.
                gp_LogExceptionHandler(ex, False, "")
                Alert.Show("The reconciliation adjustment could not be saved.", "alert", False, "MID", "Information")
                Exit Sub
            End Try
            fp_InitReconiliation(False, False)
            ' True here makes the check below leave the confirmation panel visible.
            Session("ShowConfirmationDialog") = True

        ElseIf fsReconciliationStatus = "COMPLETE" Then
            fReconSaved = True
            Session("fReconSaved") = fReconSaved
            Response.Redirect("..\Home.aspx")
            Session("ShowConfirmationDialog") = False

        End If
        If Session("ShowConfirmationDialog") IsNot Nothing Then
            If Not CType(Session("ShowConfirmationDialog"), Boolean) Then
                Me.HideConfirmationPanel(True)
            End If
        End If

    End Sub

    Private Sub lnkUndoLast_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUndoLast.Click
        fp_UndoPreviousReconciliation()

    End Sub

    Private Sub lnkPrintReconcile1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintReconcile1.Click
        fp_Print("Reconciliation Discrepencies.rpt")
    End Sub

    Private Sub lnkPrintReconcile2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintReconcile2.Click
        fp_Print("AP Reconciliation Detail.rpt")
    End Sub

    ''' <summary>
    ''' Refilling reloads the rows from the database, which would drop ticks held only in the
    ''' dataset. Cleared rows are therefore captured before the fill and reapplied after it.
    ''' fp_toggle flips first, so ff_GetSortField and fp_BindGrid use the new direction and repeated
    ''' clicks alternate between ASC and DESC.
    ''' </summary>
    Private Sub gridCredits_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridCredits.Sorting
        lblCreditsTotal.Text = 0
        fp_toggle = Not fp_toggle
        fp_BeforeSortingSelectedEntries("Credits")
        fp_FillCreditGrid(e.SortExpression.ToString)
        fp_UpdateAfterSort("Credits")

        ' The grid is bound a second time, now through the DefaultView with the sort applied, so
        ' the restored ticks show.
        fp_BindGrid(dsAP.Tables("Credits"), gridCredits, e.SortExpression.ToString)
        fp_RecalcSummary()

    End Sub

    ''' <summary>
    ''' Records the APTransDetailID and ReconID of every row with IsCleared=1 in two ViewState lists
    ''' that match by index. The ID list is reset first, so a sort with nothing cleared restores
    ''' nothing.
    ''' </summary>
    Private Sub fp_BeforeSortingSelectedEntries(ByVal lsGrid As String)
        Dim larrSelectedRow() As DataRow
        larrSelectedRow = dsAP.Tables(lsGrid).Select("IsCleared=1")

        ViewState("ls_ApDetailsID_" & lsGrid) = Nothing
        If larrSelectedRow.Length > 0 Then

            Dim larrApDetailsID As New ArrayList()
            Dim larrReconID As New ArrayList()
            Dim i As Integer
            For i = 0 To larrSelectedRow.Length - 1
                larrApDetailsID.Add(larrSelectedRow(i)("APTransDetailID"))
                larrReconID.Add(larrSelectedRow(i)("ReconID"))
            Next
            ViewState("ls_ApDetailsID_" & lsGrid) = larrApDetailsID
            ViewState("larr_ReconID_" & lsGrid) = larrReconID

        End If
    End Sub
    ''' <summary>
    ''' For each saved ID, finds the matching row in the refreshed table and marks it cleared again
    ''' with its saved ReconID. IDs no longer present are skipped. Any exception is swallowed, and
    ''' rows not yet processed stay as loaded.
    ''' </summary>
    Private Sub fp_UpdateAfterSort(ByVal lsGrid As String)
        Try
            If ViewState("ls_ApDetailsID_" & lsGrid) IsNot Nothing Then
                Dim larrApDetailsID As New ArrayList()


                larrApDetailsID = ViewState("ls_ApDetailsID_" & lsGrid)
                Dim larrReconID As New ArrayList()
                larrReconID = ViewState("larr_ReconID_" & lsGrid)
                Dim i As Integer
                Dim larrSelectedRow() As DataRow

                For i = 0 To larrApDetailsID.Count - 1

                    ' The ID is compared as a quoted string in DataTable filter syntax. Only the
                    ' first match is updated.
                    larrSelectedRow = dsAP.Tables(lsGrid).Select("APTransDetailID= '" & larrApDetailsID(i).ToString & "'")
                    If larrSelectedRow.Length > 0 Then
                        larrSelectedRow(0).BeginEdit()
                        ' Clear becomes 1 here, while the fill query uses -1. The total's filter
                        ' "Clear <> 0" counts both values.
                        larrSelectedRow(0)("Clear") = 1
                        larrSelectedRow(0)("IsCleared") = 1
                        larrSelectedRow(0)("ReconID") = larrReconID(i)
                        larrSelectedRow(0).EndEdit()
                    End If

                Next

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the credit sort on the Debits table and grid. Passing "Debits" gives it separate
    ''' ViewState keys, so the two grids' saved selections never mix.
    ''' </summary>
    Private Sub gridDebits_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridDebits.Sorting
        lblDebitsTotal.Text = 0
        fp_toggle = Not fp_toggle
        fp_BeforeSortingSelectedEntries("Debits")
        fp_FillDebitGrid(e.SortExpression.ToString)
        fp_UpdateAfterSort("Debits")

        fp_BindGrid(dsAP.Tables("Debits"), gridDebits, e.SortExpression.ToString)
        fp_RecalcSummary()

    End Sub

End Class
