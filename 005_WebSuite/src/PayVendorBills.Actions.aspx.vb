' Drives the actions on the vendor-bill payment page: refreshing the bill and previous-payment
' grids, printing reports, enabling inputs on checked grid rows, saving and restoring the user's
' filter fields, and deleting payments or applied credits. Refresh is the central routine: it
' saves the filters, removes this user's unattached credits, resets page state, refills both grids
' and recomputes the ending balance. The page-size change and both delete paths end by calling it.
' Data access uses the session connection "cnGlobal", and the session value "gs_DataProvider"
' picks the SQL Server or Jet syntax for concatenation, GUID literals and parameter markers.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls
Imports BQCore

Partial Public Class PayVendorBills
    Inherits BasePage

#Region " Methods "

    '/// <summary>
    '/// Handles enbling pay amount text box when bill is checked
    '/// </summary>
    Private Sub fp_EnablePayAmtTextBox(Optional ByVal PayAmtChanged As Boolean = False)
        Try
            Dim dtblBills As DataTable
            Dim idx As Integer
            Dim dr As DataRow
            Dim txtPayAmt As TextBox
            ' Loads the bills DataTable kept in ViewState. For each checked grid row, the pay box
            ' is enabled and the matching row gets Pay = 1 and the amount typed in. Unchecked rows
            ' are not disabled here.
            dtblBills = ViewState("PayGridBillsTable")
            For idx = 0 To gridPayBills.Items.Count - 1
                If CType(gridPayBills.Items(idx).FindControl("chkSelectPayBill"), CheckBox).Checked = True Then
                    txtPayAmt = CType(gridPayBills.Items(idx).FindControl("txtPayAmtGrid"), TextBox)
                    txtPayAmt.Enabled = True
                    ' Select(...)(0) throws when no row matches the row's VendorBillID. The Catch then
                    ' logs it, later checked rows are skipped and the table is not written back to
                    ' ViewState.
                    dr = dtblBills.Select("VendorBillID='" & gridPayBills.Items(idx).Cells(gp_GetCellIndex(gridPayBills, "VendorBillID")).Text.Trim & "'")(0)
                    dr.BeginEdit()
                    dr.Item("Pay") = 1
                    ' CDbl throws on empty or non-numeric text, which ends in the same Catch as a
                    ' missing row.
                    dr.Item("Pay Amount") = CDbl(txtPayAmt.Text)
                    dr.EndEdit()
                End If
            Next
            ' Storing the table again keeps the row edits for the next postback.
            ViewState("PayGridBillsTable") = dtblBills

            ' This runs after the loop, so the link text is set even when no row is checked. Any
            ' value other than "0" gives "View Details".
            If Not hdnIsSystem.Value = "0" Then
                lnkViewBill.Text = "View Details"
            Else
                lnkViewBill.Text = "View Bill"
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    '/// <summary>
    '/// Handles enbling memo text box when bill is checked
    '/// </summary>
    Private Sub fp_EnableMemoForCheckedBills()
        Dim idx As Integer, txtMemo As TextBox
        ' Like the pay-amount routine, this only enables memo boxes on checked rows and leaves
        ' unchecked rows as they are.
        For idx = 0 To gridPayBills.Items.Count - 1
            If CType(gridPayBills.Items(idx).FindControl("chkSelectPayBill"), CheckBox).Checked = True Then
                txtMemo = gridPayBills.Items(idx).FindControl("txtMemo")
                txtMemo.Enabled = True
            End If

        Next

    End Sub

    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        ' Comparing a missing session value with True gives False, so ExcludedELs is also cleared
        ' when the flag was never set.
        If Not Session("FromExcludeExpenseDetails") = True Then
            Session("ExcludedELs") = Nothing
        End If
        ' A bill number that matches no VendorBill is blanked before SaveDisplaySettings, so an
        ' empty bill number is stored.
        If txtBillNo.Text <> "" Then
            If Not fp_IsBillExists(txtBillNo.Text) Then
                txtBillNo.Text = ""
            End If
        End If
        ' The steps run in this order: save the filter fields, drop this user's unattached
        ' credits, clear the discount and credit variables, ViewState and hidden fields, then
        ' refill both grids and the bank balance.
        SaveDisplaySettings()
        fp_DeleteOrphanCredits()
        fp_ResetDiscountCreditVariables()
        fp_ResetViewState()
        fp_ResetHiddenFields()
        fp_FillGridPayBills(False, "", "")
        fp_FillGridPreviousPayments("")
        fp_GetBankBalance()
    End Sub

    Private Sub fp_DeleteOrphanCredits()
        Try
            ' Removes this user's APCreditUsed rows not yet tied to a payment (PayBillTransactionID
            ' is NULL; LastUpdatedBy is the user who applied them), leaving other users' pending
            ' credits in place. The user ID goes as a parameter, on the connection gf_ExecuteQuery
            ' would take.
            Dim ls_SQL As String = "DELETE FROM APCreditUsed WHERE PayBillTransactionID is NULL AND LastUpdatedBy = @p0;"
            ' Provider "SQL" opens a separate native connection from the session string, and Using
            ' closes it. Other providers reuse the shared OLE DB session connection, and the named
            ' marker is swapped for the positional "?" that OLE DB expects.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                Using lo_Cn As New SqlClient.SqlConnection(Session("gs_ConnectStringSQLNative")), lo_Cmd As New SqlClient.SqlCommand(ls_SQL, lo_Cn)
                    lo_Cmd.Parameters.AddWithValue("@p0", CStr(Session("gs_UserID")))
                    lo_Cn.Open()
                    lo_Cmd.ExecuteNonQuery()
                End Using
            Else
                ' Using disposes only the command here. The shared session connection stays open
                ' for the rest of the request.
                Using lo_Cmd As OleDbCommand = lf_Command(CType(Session("cnGlobal"), OleDbConnection), Replace(ls_SQL, "@p0", "?"), CStr(Session("gs_UserID")))
                    lo_Cmd.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            ' Failures are only logged, so a refresh carries on with any stale credits still in
            ' place.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Function fp_IsBillExists(ByVal billNo As String) As Boolean
        ' Counts VendorBill rows with the number from txtBillNo, doubling single quotes for the
        ' SQL literal. Any result other than "0" counts as existing.
        Dim strSQL As String = gf_ExecuteQueryScalar("SELECT Count(BillNumber) FROM VendorBill WHERE BillNumber='" & Replace(txtBillNo.Text, "'", "''") & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection))
        If Not strSQL = "0" Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub fp_GetBankBalance()
        Dim dEndingBalance As Double
        Dim dAmount As Double = 0
        ' With no payment method selected, the label keeps its previous text.
        If ddPaymentMethod.SelectedValue = String.Empty Then Exit Sub
        ' Indexes 0 and 2 subtract dAmount and the others add it. Since dAmount is 0, both give
        ' the plain bank balance; for example, a balance of 1500 shows as "Ending Balance :
        ' $1,500.00" in a US-English culture.
        If ddPaymentMethod.SelectedIndex = 0 OrElse ddPaymentMethod.SelectedIndex = 2 Then
            dEndingBalance = gf_GetBankBalance(hdnPayAcctID.Value) - dAmount
        Else
            dEndingBalance = gf_GetBankBalance(hdnPayAcctID.Value) + dAmount
        End If
        lblEndingBal.Text = "Ending Balance : " & dEndingBalance.ToString("c")
    End Sub

    Private Sub fp_GetPreSelectedAccount()
        Dim sAccount, strJetSql, strAcctTypeID As String
        Dim objGlobalConn As OleDbConnection = Session("cnGlobal")

        ' A per-user default account setting wins. Account type "4" selects payment method index 1
        ' and any other type selects index 0.
        sAccount = gf_GetSettings(objGlobalConn, "AP_DEFAULT_ACC_PAY_BILLS", "", False, UCase(Session("gs_UserID")), False)
        If sAccount <> "" Then
            hdnPayAcctID.Value = sAccount
            txtPaymentAcct.Text = GetAccountDisplayName(sAccount, False)
            If gf_GetAccountTypeofAccount(sAccount) = "4" Then
                ddPaymentMethod.SelectedIndex = 1  ''Credit Card
            Else
                ddPaymentMethod.SelectedIndex = 0 '' Check
            End If
        Else
            ' With no saved default, the first active account of a matching type is queried. Type
            ' 2 is used when a non-empty method value other than "1" is selected, and type 4
            ' otherwise, including when nothing is selected.
            strAcctTypeID = ddPaymentMethod.SelectedValue
            strJetSql = ""
            ' SQL Server joins strings with + and Jet with &. Both produce the single "ID . Name"
            ' column read as a scalar.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                strJetSql = " SELECT TOP 1 AccountID + ' . ' + AccountName  AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            Else
                strJetSql = " SELECT TOP 1 AccountID & ' . ' & AccountName  AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            End If
            ''Select Account for Payment depend upon Account Type
            If strAcctTypeID <> String.Empty AndAlso strAcctTypeID <> "1" Then
                strJetSql = strJetSql & "WHERE AccountList.AccountTypeID IN (2)"
            Else
                strJetSql = strJetSql & "WHERE AccountList.AccountTypeID IN (4)"
            End If
            strJetSql = strJetSql & " AND IsInActive=0 ;"
            txtPaymentAcct.Text = gf_ExecuteQueryScalar(strJetSql, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
            ' Any display type other than "-1" keeps the full "ID . Name" text in the box. "-1"
            ' trims it to the name below. Both cases store the leading token as the account ID.
            If hdnAcctDisplayType.Value <> "-1" Then
                If txtPaymentAcct.Text <> "" Then
                    hdnPayAcctID.Value = txtPaymentAcct.Text.Split(" ")(0)
                End If
            Else
                If txtPaymentAcct.Text <> "" Then
                    hdnPayAcctID.Value = txtPaymentAcct.Text.Split(" ")(0)
                    ' The scalar has the form "ID . Name", for example "1010 . Checking". Part 0
                    ' is the ID and the name is all text after " . ", so the box shows "Checking".
                    txtPaymentAcct.Text = txtPaymentAcct.Text.Substring(txtPaymentAcct.Text.IndexOf(" . ") + 3)
                End If

            End If
        End If
    End Sub

    Private Sub lnkPrintVendorBills_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkPrintVendorBills.Click
        Dim strFilter As String = ""
        ' Builds a report selection formula over the inclusive VendorID range, doubling single
        ' quotes. With both boxes empty the range is '' to '', which matches only an empty
        ' VendorID.
        strFilter = "({VendorBill.VendorID} >= '" & Replace(txtFromPayeeID.Text.Trim(), "'", "''") & "' AND {VendorBill.VendorID} <= '" & Replace(txtToPayeeID.Text.Trim(), "'", "''") & "')"
        fp_PrintReport("\Accounting\VendorBills.rpt", strFilter)
    End Sub

    Private Sub lnkPrintEmpReimburseExp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkPrintEmpReimburseExp.Click
        ' Selects expense lines with ApprovalStatus 2 and ELPaid 0.
        fp_PrintReport("\TimeExpense\Expense Detail with Paid Date.rpt", "{ExpenseLog.ApprovalStatus} =2  AND  {ExpenseLog.ELPaid} =0")
    End Sub

    Private Sub fp_PrintReport(ByVal reportName As String, Optional ByVal strFilter As String = "")
        Dim strReportFile As String
        ' The relative report name is appended directly to the session ReportsPath. Its leading
        ' backslash supplies the separator, so "D:\Rpt" becomes
        ' "D:\Rpt\Accounting\VendorBills.rpt".
        strReportFile = Session("ReportsPath") & reportName
        gp_PrintReportWithFilters(strReportFile, strFilter, Nothing, Nothing)
    End Sub
    '*************************************************************************************************
    '   Description : To change page indexes to 0 since values of ddRows changes.
    '*************************************************************************************************
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        ' Both grids go back to page 0 before the refresh, because an index kept from the old page
        ' size may fall outside the new page count.
        gridPayBills.CurrentPageIndex = 0
        gridPreviousPayments.CurrentPageIndex = 0
        lnkRefresh_Click(Nothing, Nothing)
    End Sub

    Private Sub lnkPrintPaidVendorBils_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrintPaidVendorBils.Click
        Dim strFilter As String = ""
        ' Each checked row replaces strFilter rather than adding to it, so only the last checked
        ' payment is printed. The transaction ID is read from fixed column 12 and wrapped in
        ' braces as a GUID string.
        For idx As Integer = 0 To gridPreviousPayments.Items.Count - 1
            If CType(gridPreviousPayments.Items(idx).FindControl("chkSelectPreviousPayment"), CheckBox).Checked = True Then
                strFilter = "{APTransactionTable.APTransactionID}='{" + Convert.ToString(gridPreviousPayments.Items(idx).Cells(12).Text) + "}'"
            End If
        Next
        If strFilter <> "" Then
            fp_PrintReport("\Accounts Payable\Paid Vendor Bills.rpt", strFilter)
        Else
            Alert.Show("No Vendor Bill Selected", "alert", False, "MID", "Information")
        End If

    End Sub


    Private Sub lnkPrintEmployeePaidExpenses_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkPrintEmployeePaidExpenses.Click
        ' Selects paid expense lines whatever their approval status.
        fp_PrintReport("\TimeExpense\Expense Detail with Paid Date.rpt", "{ExpenseLog.ELPaid} <>0")
    End Sub

    Private Sub lnkOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkOK.Click
        ApplyCreditDiscount()
    End Sub

    '/// <remarks>
    '/// Saving FromPayeeID,ToPayeeID,DueOnBefore,BillNo into appUserSettingsTable
    '/// </remarks>
    Private Sub SaveDisplaySettings()
        Dim UserID As String, FromPayeeID As String
        Dim strFromPayeeID As String, strToPayeeID As String, strDueOnBefore As String, strBillNo As String
        Dim objGlobalConn As OleDbConnection

        Try
            UserID = UCase(Session("gs_UserID"))

            objGlobalConn = Session("cnGlobal")
            ' The key is first written with an empty value, then written again below with the
            ' assembled value.
            gf_WriteSettings(objGlobalConn, "PayVendorBills_DisplaySettings", "", True, UserID, False)
            strFromPayeeID = txtFromPayeeID.Text.Trim
            strToPayeeID = txtToPayeeID.Text.Trim
            strDueOnBefore = txtDueOnBefore.Text.Trim
            strBillNo = txtBillNo.Text.Trim
            ' Builds a pipe-delimited value in the order From|To|DueOnBefore|BillNo|RowsIndex, for
            ' example "V100|V200||B-7|2". GetDisplaySettings reads the fields back by position.
            FromPayeeID = ""
            FromPayeeID = strFromPayeeID
            FromPayeeID = FromPayeeID & "|" & strToPayeeID
            FromPayeeID = FromPayeeID & "|" & strDueOnBefore
            FromPayeeID = FromPayeeID & "|" & strBillNo
            FromPayeeID = FromPayeeID & "|" & ddRows.SelectedIndex
            objGlobalConn = CType(Session("cnGlobal"), OleDbConnection)
            gf_WriteSettings(objGlobalConn, "PayVendorBills_DisplaySettings", FromPayeeID, True, UserID, False)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    '/// <remarks>
    '/// Getting 'FromPayeeID,ToPayeeID,DueOnBefore,BillNo ' details from appUserSettingsTable 
    '/// </remarks>
    Private Sub GetDisplaySettings()
        Dim strSettings() As String
        Dim strData As String
        Dim UserID As String
        Dim objGlobalConn As OleDbConnection

        Try
            UserID = UCase(Session("gs_UserID"))

            objGlobalConn = CType(Session("cnGlobal"), OleDbConnection)
            strData = gf_GetSettings(objGlobalConn, "PayVendorBills_DisplaySettings", "", True, UserID, False)
            If strData <> "" Then
                ' Split always returns at least one element, so the Length test always passes. A
                ' value with fewer than four fields throws at a missing index, and fields already
                ' assigned stay set.
                strSettings = Split(strData, "|")
                If strSettings.Length > 0 Then

                    txtFromPayeeID.Text = strSettings(0)
                    txtToPayeeID.Text = strSettings(1)
                    If strSettings(2) <> "" Then
                        txtDueOnBefore.Text = strSettings(2)
                        rdDueOnBefore.Checked = True
                    Else
                        ' An empty saved due date shows today's date but leaves the due-date radio
                        ' unchanged.
                        txtDueOnBefore.Text = Now.Date.ToShortDateString()
                    End If
                    If strSettings(3) <> "" Then
                        txtBillNo.Text = strSettings(3)
                        rdBillNo.Checked = True
                    End If
                    ' Index 4 is read only when present, so a value with four fields leaves ddRows
                    ' unchanged.
                    If UBound(strSettings) > 3 Then
                        If strSettings(4) <> "" Then
                            ' The string converts implicitly to an Integer index, and a
                            ' non-numeric value throws into the Catch.
                            ddRows.SelectedIndex = strSettings(4)
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    '/// <summary>
    '/// Function to Get the discount amount value from AR Invoiceid
    '/// and This function is calling while edit mode
    '/// </summary>
    '/// <remarks> 
    '/// Calling While Edit mode
    '/// </remarks>
    Private Sub GetDiscountAmountDetails()
        Dim objDR As IDataReader = Nothing

        Try
            Dim strjsqlBydrBalance As String

            ' Aggregates one bill's number, vendor, largest matching CreditAmount (column 2,
            ' "Amount Due") and BillDate (column 3), joined to transaction details filtered by
            ' header type 6 and detail type 20.
            strjsqlBydrBalance = "SELECT MAX(BillNumber) AS [Bill Number],MAX(VendorID) AS [Vendor ID],"
            strjsqlBydrBalance = strjsqlBydrBalance & " MAX(APD.Amount) AS  [Amount Due],"
            strjsqlBydrBalance = strjsqlBydrBalance & " MAX(BillDate) FROM VendorBill INNER JOIN  ("
            strjsqlBydrBalance = strjsqlBydrBalance & "SELECT  APTD.CreditAmount  As Amount, APTD.VendorBillID  FROM APTransactionTable AP INNER JOIN APTransactionDetails APTD ON AP.APTransactionID=APTD.ApTransactionID"
            strjsqlBydrBalance = strjsqlBydrBalance & " WHERE AP.TransactionType = " & 6 & " And APTD.TransactionType =" & 20
            strjsqlBydrBalance = strjsqlBydrBalance & " ) APD  ON VendorBill.VendorBillID=APD.VendorBillID "
            strjsqlBydrBalance = strjsqlBydrBalance & " WHERE VendorBill.VendorBillID = "

            ' Jet needs a {guid {...}} literal. Other providers compare against a quoted, braced
            ' GUID string.
            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                strjsqlBydrBalance = strjsqlBydrBalance + "{guid {" & Replace(hdnVendorBillID.Value, "'", "''") & "}}"
            Else
                strjsqlBydrBalance = strjsqlBydrBalance + "'{" & Replace(hdnVendorBillID.Value, "'", "''") & "}'"
            End If
            objDR = gf_ExecuteReader(strjsqlBydrBalance, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            ' An aggregate without GROUP BY returns one row. When nothing matches, the values are
            ' NULL, the Double conversion throws, and the labels stay unset.
            While objDR.Read
                lblOriginalAmt.Text = FormatCurrency(CType(objDR(2), Double), HttpContext.Current.Session("DecimalPlacesForAmounts"))
                lblDate.Text = CStr(objDR(3))
            End While
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The reader is closed even when the query or the conversion throws.
            gp_CloseReader(objDR)
        End Try
    End Sub

#End Region

#Region " Credit Button "

    Private Sub gridCredit_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridCredit.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim chkSelected As CheckBox = CType(e.Row.FindControl("chkSelected"), CheckBox)

            ' Only rows bound as checked get an editable credit box. Unchecked rows keep the box's
            ' markup default.
            If chkSelected.Checked = True Then
                Dim txtCredit As TextBox = CType(e.Row.FindControl("txtApplyCredit"), TextBox)
                txtCredit.Enabled = True
            End If
        End If
    End Sub


#End Region

    Private Sub lnkDeleteYes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkDeleteYes.Click
        Dim index As Integer
        Try
            ' If the credit has not been used, the payment's write-check details are deleted, with
            ' flags parsed from hidden fields (CBool throws on text that is not a Boolean).
            ' Otherwise the checked previous-payment row whose APTransactionID matches has its
            ' credit removed by CheckID.
            If Not hdnIsCreditUsed.Value = "True" Then
                Dim apWriteCheck As New mdlAP.APWriteChecks
                apWriteCheck.DeleteWriteCheckDetails(hdnAPTransactionID.Value, True, True, CBool(hdnIsSystemPrevPay.Value), CBool(hdnIsCreditCardPayment.Value))
            Else
                For index = 0 To gridPreviousPayments.Items.Count - 1
                    If CType(gridPreviousPayments.Items(index).FindControl("chkSelectPreviousPayment"), CheckBox).Checked = True Then
                        If hdnAPTransactionID.Value.Trim = gridPreviousPayments.Items(index).Cells(gp_GetCellIndex(gridPreviousPayments, "APTransactionID")).Text.Trim Then
                            fp_DeleteCredit(gridPreviousPayments.Items(index).Cells(gp_GetCellIndex(gridPreviousPayments, "CheckID")).Text.Trim)
                        End If
                    End If
                Next index
            End If
            ' The refresh runs after either branch so that the grids and balance reflect the
            ' delete.
            lnkRefresh_Click(Nothing, Nothing)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    Private Function fp_GetEmployeeType(ByVal PayeeID As String) As Integer
        Dim strSQL As String, intEmployeeType As Integer = 0
        Try
            strSQL = "Select IsSub From Employee Where EmployeeID='" & Replace(PayeeID, "'", "''") & "';"
            ' Returns the employee's IsSub value as an Integer, or 0 when the query fails.
            intEmployeeType = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Integer")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return intEmployeeType
    End Function

    Private Sub fp_DeleteCredit(ByVal pcheckID As String)
        Try
            If pcheckID <> "" Then
                Dim strSql As String = ""
                Dim billNum As String = ""
                ' Finds the number of a bill this credit is applied to. If one exists, the user
                ' must confirm before anything is deleted. A credit that is not applied is deleted
                ' at once.
                strSql = "select BillNumber from APCreditUsed"
                strSql += " Inner join VendorBill on APCreditUsed.VendorBillID=VendorBill.VendorBillID"

                strSql += (" Where APCreditUsed.CreditID =" & IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & Replace(pcheckID, "'", "''") & "'", "{guid {" & Replace(pcheckID, "'", "''") & "}}"))
                billNum = gf_ExecuteQueryScalar(strSql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If Not billNum = "" And Not IsDBNull(billNum) Then
                    ' On the confirm path no delete runs here. The check ID is kept in ViewState
                    ' under DeleteCredit_CheckID, and the dialog is tied to the hidden field
                    ' hdnCreditDelete.
                    ViewState("DeleteCredit_CheckID") = pcheckID

                    BQJavaScriptGlobalLib.Confirm("This payment has associated bills. Deleting this payment will offset your account balances. Are you sure you want to Continue?", _
                           "hdnCreditDelete",
                            "Delete Credit",
                            "Ok",
                            "Cancel",
                            "false")
                Else
                    DeleteCredit(pcheckID)
                End If
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub DeleteCredit(pcheckID As String)
        ' Deletes every APCreditUsed row for the credit, using a quoted string on SQL Server and a
        ' GUID literal otherwise, then refreshes the page.
        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Delete from apcreditused where creditid=" & IIf(Session("gs_dataprovider").toupper = "SQL", "'" & Replace(pcheckID, "'", "''") & "'", "{guid {" & Replace(pcheckID, "'", "''") & "}}"))
        lnkRefresh_Click(Nothing, Nothing)
    End Sub

End Class
