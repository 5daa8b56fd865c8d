' Records a client payment against the invoices ticked in the apply-payments grid, then handles
' related actions: journal link IDs, printing, void, delete-and-re-enter and the bounced-check
' dialog. Grid rows are found by rebuilding each row's checkbox name from its index, and the
' shared payment data object collects per-row values before the header update. State passes
' through Session (connection, data provider, product flavor, PrevPayID, vendor bill list) and
' ViewState (edit mode, bank account ID). For bounced checks, the click handler checks flavor, an
' existing NSF entry and the deposit, fp_PreBouncedChecks sets the dialog flag, and lnkSaveBC
' saves and clears it.
Imports BQEDLL
Imports System.Math
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Web
Imports System.Web.UI.WebControls
Imports BQAccounting2017
Imports WebSuite.BQENUMS

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region " Procedures "

    ''' <summary>
    ''' Saves one transaction record per ticked row, then updates the payment header and posts the
    ''' collected IDs; the outcome is returned through _rtnstatus, which stays False if any row save
    ''' returns an empty ID, because the header update is then skipped.
    ''' </summary>
    Private Sub SavePaymentTransactionTable(ByRef _rtnstatus As Boolean)
        Dim _rowCount As Int32
        Dim lo_CheckBox As CheckBox
        Dim ls_ControlName As String
        Dim i As Int32
        Dim ls_GridNum As String = String.Empty
        ' Both vendor-bill holders are cleared up front so the check after the header update sees
        ' only what this call adds.
        fs_VendorBillIDList = ""
        Session("VendorBillIDList") = Nothing
        Dim fs_PayID As String = String.Empty
        Dim al_IDs As New ArrayList
        ' One GUID is set before the loop, so every row saved in this call uses the same PayID on
        ' the data object.
        Obj_DL_Payment.PayID = Guid.NewGuid
        Obj_DL_Payment.PayMethod = PaymentMethod()

        _rowCount = grdApplyPayments.Items.Count

        For i = 0 To _rowCount - 1
            fs_PayID = String.Empty
            'Get the Grid item number
            If i + 3 < 10 Then
                ls_GridNum = "0" & i + 3
            Else
                ls_GridNum = i + 3
            End If

            'Forimg the Check Box ID
            ls_ControlName = "grdApplyPayments$ctl" & ls_GridNum & "$chkSelInv"
            'Find the check Box control
            lo_CheckBox = Page.FindControl(ls_ControlName)

            'If the check box is there and is checked
            If Not lo_CheckBox Is Nothing AndAlso lo_CheckBox.Checked Then

                'Get the amount entered
                Obj_DL_Payment.PayAmtApplied = gf_ConvertUSNumToGlobalDecimal(CType(grdApplyPayments.Items(i).Cells(1).Controls(1), TextBox).Text)
                ' The part of the applied amount that goes past Cells(7) minus Cells(13), counting
                ' Cells(8), becomes retainage. Example: Cells(7)=1000, Cells(13)=100,
                ' Cells(8)=850, applied 100: 950 > 900 and 850-900 < 0, so retainage is 950-900 =
                ' 50. The cell texts are converted to numbers implicitly, so non-numeric text
                ' would throw.
                If grdApplyPayments.Items(i).Cells(8).Text + Obj_DL_Payment.PayAmtApplied > grdApplyPayments.Items(i).Cells(7).Text - grdApplyPayments.Items(i).Cells(13).Text Then
                    If grdApplyPayments.Items(i).Cells(8).Text - (grdApplyPayments.Items(i).Cells(7).Text - grdApplyPayments.Items(i).Cells(13).Text) < 0 Then
                        Obj_DL_Payment.RetainagePayAmt = grdApplyPayments.Items(i).Cells(8).Text + Obj_DL_Payment.PayAmtApplied - (grdApplyPayments.Items(i).Cells(7).Text - grdApplyPayments.Items(i).Cells(13).Text)
                    Else
                        ' Cells(8) alone already reaches the limit, so the whole applied amount is
                        ' retainage, except for Debit or NSF payments on a negative Cells(7),
                        ' which get none.
                        If (Obj_DL_Payment.PayMethod = BQWS_PayMethod.Debit Or Obj_DL_Payment.PayMethod = BQWS_PayMethod.NSF) AndAlso grdApplyPayments.Items(i).Cells(7).Text < 0 Then
                            Obj_DL_Payment.RetainagePayAmt = "0"
                        Else
                            Obj_DL_Payment.RetainagePayAmt = Obj_DL_Payment.PayAmtApplied
                        End If
                    End If
                Else
                    Obj_DL_Payment.RetainagePayAmt = "0"
                End If
                ' TotalPaid is added to across rows and is not reset in this method.
                Obj_DL_Payment.TotalPaid = Obj_DL_Payment.TotalPaid + Obj_DL_Payment.PayAmtApplied
                Obj_DL_Payment.ProjectID = grdApplyPayments.Items(i).Cells(3).Text
                Obj_DL_Payment.InvoiceNo = grdApplyPayments.Items(i).Cells(5).Text
                Obj_DL_Payment.PayDate = txtPaymentDate.Text
                Obj_DL_Payment.PayInvDate = grdApplyPayments.Items(i).Cells(6).Text
                'bug #1771 : Not picking up if LateFee or not.
                Obj_DL_Payment.IsLateFeeInvoice = grdApplyPayments.Items(i).Cells(14).Text
                ' The ID is added to al_IDs before the empty check; on an empty ID the method
                ' leaves at once, so rows saved earlier in the loop stay saved and the header
                ' update does not run.
                fs_PayID = Obj_DL_Payment.SavePaymentTransactionRecord()
                al_IDs.Add(fs_PayID)
                If fs_PayID = String.Empty Then
                    _rtnstatus = False
                    Exit Sub
                Else
                    fp_GetVBLinkedToPaidInvoices(Obj_DL_Payment.ProjectID, Obj_DL_Payment.InvoiceNo)
                    _rtnstatus = True
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Payment", "New", txtInv_ClientID.Text.Trim & ":" & txtProjectID.Text.Trim)
                End If
            End If
        Next


        ' Header fields are set after the loop; where the Select below does not assign InvoiceNo
        ' or ReferenceNum, they keep whatever the last processed row or earlier code left.
        Obj_DL_Payment.PayDate = txtPaymentDate.Text
        Obj_DL_Payment.PayMethod = PaymentMethod()
        Obj_DL_Payment.PayRef = txtReference.Text
        Obj_DL_Payment.PayMemo = txtMemo.Text
        ' ViewBy indices follow the mapping used in ReenterPayment: 0 client, 1 project, 2
        ' invoice, 3 reference number.
        Select Case ddViewBy.SelectedIndex
            Case 0, 1
                Obj_DL_Payment.ClientID = txtInv_ClientID.Text.Trim
                Obj_DL_Payment.ProjectID = txtProjectID.Text.Trim
            Case 2
                If txtInv_ClientID.Text = String.Empty Then
                Else
                    Obj_DL_Payment.InvoiceNo = txtInv_ClientID.Text.Trim
                End If
                Obj_DL_Payment.ProjectID = String.Empty
            Case 3
                If txtInv_ClientID.Text = String.Empty Then

                Else
                    Obj_DL_Payment.ReferenceNum = txtInv_ClientID.Text.Trim
                End If
                Obj_DL_Payment.ProjectID = String.Empty
        End Select

        ' When no row was ticked, _rtnstatus is set only by this branch.
        If Obj_DL_Payment.UpdatePaymentTable = True Then
            gp_InsertPaymentsIntoAR("", False, False, al_IDs, False)

            If fs_VendorBillIDList <> "" Then
                Dim ls_VendorBillMessage As String = HttpContext.Current.Session("gs_MyProductName") & " has detected that the invoice(s) you received payment for did "
                ls_VendorBillMessage += "include one or more " & Session("VNDRCustonLabel") & " bills." & "\n"
                ls_VendorBillMessage += "Would you like to review which " & Session("VNDRCustonLabel") & " bills are linked to this payment?"
                ' The confirm answer is written to hdnVBLinkedToPaidInvoices;
                ' fp_PayAssociatedUnpaidVBs is still called in this request with the Session list.
                BQJavaScriptGlobalLib.Confirm(ls_VendorBillMessage, "hdnVBLinkedToPaidInvoices", "Payment", "Ok", "Cancel", "false")
                fp_PayAssociatedUnpaidVBs(Session("VendorBillIDList"))
            End If
            Page.ClientScript.RegisterClientScriptBlock(GetType(Payment), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Payment recorded successfully.','MID'); </script>")

            _rtnstatus = True
        Else
            _rtnstatus = False
        End If


    End Sub


    ''' <summary>
    ''' For each ticked row, renames ProjectJournal rows whose LinkID is the invoice number followed
    ''' by "{}" to the plain invoice number, e.g. "1001{}" becomes "1001". Single quotes are doubled
    ''' to keep the SQL literal intact, and checkboxes are found by the same ctlNN naming as the
    ''' save.
    ''' </summary>
    Private Sub fp_SaveJournal()
        Dim _rowCount As Int32
        Dim lo_CheckBox As CheckBox
        Dim ls_ControlName As String
        Dim ls_SQLstring As String = ""
        Dim lo_command As OleDbCommand = Nothing
        Dim i As Int32
        Dim ls_LinkID As String
        Dim ls_GridNum As String = String.Empty

        _rowCount = grdApplyPayments.Items.Count

        For i = 0 To _rowCount - 1

            'Get the Grid item number
            If i + 3 < 10 Then
                ls_GridNum = "0" & i + 3
            Else
                ls_GridNum = i + 3
            End If

            'Forimg the Check Box ID
            ls_ControlName = "grdApplyPayments$ctl" & ls_GridNum & "$chkSelInv"
            'Find the check Box control
            lo_CheckBox = Page.FindControl(ls_ControlName)

            'If the check box is there and is checked
            If Not lo_CheckBox Is Nothing AndAlso lo_CheckBox.Checked Then
                ls_LinkID = grdApplyPayments.Items(i).Cells(5).Text + "{}"

                ls_SQLstring = "UPDATE ProjectJournal Set LinkID='" & grdApplyPayments.Items(i).Cells(5).Text.Replace("'", "''") & "' WHERE LinkID='" & ls_LinkID.Replace("'", "''") & "'"
                gf_ExecuteQuery(Session("cnGlobal"), ls_SQLstring)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Re-runs the matching lookup handler so the grids reload under the new void filter; indices
    ''' 0, 2 and 3 use the client/invoice box handler and 1 uses the project handler.
    ''' </summary>
    Protected Sub ChkShowVoidPayments_CheckedChanged(sender As Object, e As System.EventArgs) Handles ChkShowVoidPayments.CheckedChanged

        If ddViewBy.SelectedIndex = "0" Or ddViewBy.SelectedIndex = "2" Or ddViewBy.SelectedIndex = "3" Then
            txtInv_ClientID_TextChanged(Nothing, Nothing)
        ElseIf ddViewBy.SelectedIndex = "1" Then
            txtProjectID_TextChanged(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Builds the report path from Session ReportsPath and passes it with the selection formula to
    ''' gp_PrintReportNET in "PV" mode with zero copies and no parameter arrays assigned. An empty
    ''' report name does nothing, and errors are logged, not rethrown.
    ''' </summary>
    Private Sub fp_PrintReport(ByVal ls_report As String, Optional ByVal ls_reportSelectioFormula As String = "")


        Dim rptPath As String = ""  'Report File Path
        Dim stext As String = "" 'Report Name
        Dim etext As String = ""    'Extended Report Name
        Dim copies As Short = 0     'number of copies to printcrArray
        Dim pvList As String()    'Parameter Value
        Dim pfList As String() 'parameter Name

        Dim ls_reportTitle As String

        'print the crystal report
        'Parameter Name
        Dim paramName As String = "{?PARAM"
        Dim paramValue As String = ""
        If ls_report <> "" Then
            Try
                rptPath = Session("ReportsPath") & "\" & ls_report
                mdlReports.gp_PrintReportNET("PV", rptPath, ls_reportSelectioFormula, copies, pfList, pvList, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

            Catch rptEx As Exception
                gp_LogExceptionHandler(rptEx, False, "")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Captures the form values, deletes the shown payment, and in edit mode puts the values back
    ''' with the lookup fields locked, so the same payment can be saved again; the grids are then
    ''' reloaded for the current ViewBy.
    ''' </summary>
    Private Sub ReenterPayment()

        Dim ls_InvNum, ls_projectID As String
        Dim lo_pymtDate As Date
        Dim ln_PayAmount As Double
        Dim ls_PayMethod, ls_refNum, ls_memo As String

        Try
            ' Does nothing while the amount box is enabled.
            If txtAmount.Enabled = True Then
                Exit Sub
            End If

            ls_InvNum = txtInv_ClientID.Text.Trim()
            ls_projectID = txtProjectID.Text.Trim()
            ls_PayMethod = ddPayMethod.SelectedItem.Text
            ln_PayAmount = 0
            If txtAmount.Text <> "" Then
                ' The amount is normalised to US format and then converted to the global decimal
                ' form.
                ln_PayAmount = gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(txtAmount.Text.Trim))
            End If

            ls_refNum = txtReference.Text
            ls_memo = txtMemo.Text
            lo_pymtDate = CType(txtPaymentDate.Text, Date)

            ' Values are read before this call so they can be restored afterwards; the True second
            ' argument separates this path from a void.
            DeletePayment(False, True)
            'unselect the row
            gridPreviousPayments.SelectedIndex = -1
            ' lnkDeleteAndReenter_Click sets this flag before calling, so the restore block runs
            ' on that path.
            If CType(Me.ViewState("fb_IsInEditMode"), Boolean) = True Then
                txtInv_ClientID.Text = ls_InvNum
                txtProjectID.Text = ls_projectID
                ddPayMethod.SelectedItem.Text = ls_PayMethod
                txtAmount.Text = ln_PayAmount
                txtReference.Text = ls_refNum
                txtMemo.Text = ls_memo
                txtPaymentDate.Text = lo_pymtDate
                ddViewBy.Enabled = False
                txtInv_ClientID.Enabled = False
                txtProjectID.Enabled = False
                chkShowActiveClientOnly.Enabled = False
            End If

            RefreshGridP()
            If ddViewBy.SelectedIndex = 0 Then
                GridPreviousPaymentsLoad(BQWS_ViewBY.Client)
            ElseIf ddViewBy.SelectedIndex = 1 Then
                GridPreviousPaymentsLoad(BQWS_ViewBY.Project)
            ElseIf ddViewBy.SelectedIndex = 2 Then
                GridPreviousPaymentsLoad(BQWS_ViewBY.Invoice)
            ElseIf ddViewBy.SelectedIndex = 3 Then
                GridPreviousPaymentsLoad(BQWS_ViewBY.ReferenceNum)
            End If

            fp_SetClearSelection(False, True)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#End Region

    Private Sub lnkDeleteAndReenter_Click(sender As Object, e As EventArgs) Handles lnkDeleteAndReenter.Click
        Me.ViewState("fb_IsInEditMode") = True
        ReenterPayment()
    End Sub

    ''' <summary>
    ''' Returns the disbursement page with invoice and project in the query string when an invoice
    ''' number is given, otherwise the plain payment page.
    ''' </summary>
    Protected Function GetPostBackUrl(ByVal pInvNum As String, ByVal pProject As String)

        If pInvNum <> "" Then
            Return (String.Format("~/Payments/PaymentDisbursement.aspx?pInvNum={0}&pProjectId={1}", pInvNum, pProject))
        End If

        Return ("~/Payments/Payment.aspx")
    End Function

    ''' <summary>
    ''' Voiding uses DeletePayment(True, False), the mirror of the re-enter call's (False, True).
    ''' </summary>
    Private Sub lnkVoid_Click(sender As Object, e As EventArgs) Handles lnkVoid.Click
        'look at the row that may be selected
        DeletePayment(True, False)
    End Sub

    ''' <summary>
    ''' Selects the first previous-payment row whose upper-cased PayID equals payId, so callers must
    ''' pass upper-case text; it raises the selection handler and stores that row's
    ''' TransactionInvNum. No match leaves the selection unchanged.
    ''' </summary>
    Private Sub fp_SelPreviousPayment(ByVal payId As String)
        Dim i As Integer
        For i = 0 To gridPreviousPayments.Items.Count - 1
            If payId = gridPreviousPayments.Items(i).Cells(gp_GetCellIndex(gridPreviousPayments, "PayID")).Text.ToUpper Then
                gridPreviousPayments.SelectedIndex = i
                gridPreviousPayments_SelectedIndexChanged(Nothing, Nothing)
                txtProjectID.Focus()
                Me.ViewState("RegInvNum") = gridPreviousPayments.Items(i).Cells(gp_GetCellIndex(gridPreviousPayments, "TransactionInvNum")).Text
                Return
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets hdnIsAssoCheck to "True" when the payment has a non-empty APTransactionID. SQL
    ''' providers get a quoted '{id}' string with quotes doubled; any other provider gets a guid
    ''' literal, and Guid.Parse throws on a malformed ID.
    ''' </summary>
    Private Sub PaymentAssocaitedWithCheck(PayID As String)
        Dim ls_sql As String
        Dim ls_apaymentid As String
        ls_sql = "SELECT APTransactionID FROM Payment WHERE PayID ="
        If Session("gs_DataProvider") = "SQL" Then
            ls_sql = ls_sql + " '{" + Replace(PayID, "'", "''") + "}'"
        Else
            ls_sql = ls_sql + " {guid {" + Guid.Parse(PayID).ToString() + "}}"
        End If
        ls_sql = ls_sql + ";"
        ls_apaymentid = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))
        If ls_apaymentid <> "" Then
            hdnIsAssoCheck.Value = "True"
        Else
            hdnIsAssoCheck.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Checks run in order: the BAS flavor only gets a message, nothing happens without Session
    ''' PrevPayID, an existing linked NSF payment stops the flow, and with an AP license or eval
    ''' mode the payment must already be deposited.
    ''' </summary>
    Private Sub lnkBouncedChecks_Click(sender As Object, e As EventArgs) Handles lnkBouncedChecks.Click
        Dim _sMessage As String = ""
        If Session("gs_ProdFlavor") = "BAS" Then
            _sMessage = "Bounced Checks feature is available in <b>Professional</b> and <b>Enterprise</b> version.For more information, please contact sales@vendor.example."
            Call Alert.Show(_sMessage, "alert", False, "MID", "Information")
        Else
            If Not Session("PrevPayID") Is Nothing Then
                Dim ls_NSFExists As String
                Dim ls_UndepositedfundAccID As String
                Dim ls_PrevPayID As String = Guid.Parse(Convert.ToString(Session("PrevPayID"))).ToString()
                ' The count comes back as text and is compared with "0"; here the provider test is
                ' for "JET", not "SQL".
                ls_NSFExists = gf_ExecuteQueryScalar("SELECT COUNT(PayID)" & " FROM Payment WHERE LinkPaymentID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_PrevPayID & "}}", " '{" & ls_PrevPayID & "}'"), Session("cnGlobal"))
                If ls_NSFExists <> "0" Then
                    _sMessage = "There is already an NSF entry to the payment."
                    Call Alert.Show(_sMessage, "alert", False, "MID", "Information")
                    Exit Sub
                Else
                    If Session("gb_HasAPLicense") Or HttpContext.Current.Session("InEvalMode") = True Then
                        ls_UndepositedfundAccID = gf_ExecuteQueryScalar("SELECT d.DepositToAccountID FROM Deposit d" & " INNER JOIN (SELECT dd.DepositTransactionID " & " FROM DepositDetails dd" & " WHERE dd.PayID =  " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_PrevPayID & "}}", " '{" & ls_PrevPayID & "}'") & ") depositdetail" & " ON d.DepositTransactionID=depositdetail.DepositTransactionID", Session("cnGlobal"))
                        If ls_UndepositedfundAccID = "" Then
                            _sMessage = "Please deposit the payment prior to recording the bounce check details."
                            Call Alert.Show(_sMessage, "alert", False, "MID", "Information")
                            Exit Sub
                        End If
                    End If
                    fp_PreBouncedChecks()
                End If
            End If
        End If
    End Sub

    Private Sub fp_PreBouncedChecks()
        Try

            Dim ls_UndepositedfundAccID As String
            Dim _sSql As String
            ls_UndepositedfundAccID = ""
            ' AndAlso binds tighter than Or, so this reads: AP license, or eval mode, or empty
            ' Mode with Enterprise, or HOST mode with Enterprise.
            If (HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Then
                Dim ls_PrevPayID As String = Guid.Parse(Convert.ToString(Session("PrevPayID"))).ToString()
                _sSql = "SELECT d.DepositToAccountID FROM Deposit d" & " INNER JOIN (SELECT dd.DepositTransactionID " & " FROM DepositDetails dd" & " WHERE dd.PayID =  " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ls_PrevPayID & "}}", " '{" & ls_PrevPayID & "}'") & ") depositdetail" & " ON d.DepositTransactionID=depositdetail.DepositTransactionID;"
                ls_UndepositedfundAccID = gf_ExecuteQueryScalar(_sSql, Session("cnGlobal"))
                If ls_UndepositedfundAccID = "" Then
                    hdnShowBouncedCheckDialog.Value = "false"
                    Alert.Show("Please deposit the payment prior to recording the bounce check details.", "alert", False, "MID", "Information")
                Else
                    hdnShowBouncedCheckDialog.Value = "true"
                End If
            Else
                ' Outside those cases no deposit is needed; the Session undeposited-funds account
                ' is used and the dialog is always shown.
                ls_UndepositedfundAccID = Session("cUnDepositedFundAccount")
                hdnShowBouncedCheckDialog.Value = "true"
            End If
            ' Kept in ViewState for the bounced-check save; it is empty when the deposit lookup
            ' found nothing.
            Me.ViewState("ls_BankAccountID") = ls_UndepositedfundAccID
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The flag is cleared after saving so the dialog is not reopened on the next postback.
    ''' </summary>
    Private Sub lnkSaveBC_Click(sender As Object, e As EventArgs) Handles lnkSaveBC.Click

        fp_SaveBouncedChecks()
        hdnShowBouncedCheckDialog.Value = "false"
    End Sub


End Class
End Namespace
