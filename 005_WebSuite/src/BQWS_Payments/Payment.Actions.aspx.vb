Imports System.Data.OleDb
Imports System.Web
Imports BQWS_Globals
Imports BQWS_Payments_BO
Imports WebSuite.BQENUMS
Imports WebSuite.WSBL

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region "DataProcessing Subs and Functions"

    ''' <summary>
    ''' Sets the hidden fields hdnUnPaidVB and hdnUnPaidVBIDS when at least one listed vendor bill
    ''' still has an amount outstanding. The method exits at once unless one of three session
    ''' conditions holds: an AP licence, evaluation mode, or a HOST session running the Enterprise
    ''' edition. That early exit also skips the reset of fs_VendorBillIDList at the end.
    ''' </summary>
    Protected Sub fp_PayAssociatedUnpaidVBs(ByVal ls_VendorBillIDList As String)

        ' The session values are late-bound Objects. Because "Or" does not short-circuit, both the
        ' licence test and the evaluation-mode test are always evaluated.
        If Not (HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise")) Then
            Exit Sub
        End If

        Dim ldt_UnpaidVBs As DataTable = New DataTable

        Dim ls_SqlString As String = "SELECT  VB.BillAmt AS PAYAMT,VBP.AmtPaid ,VB.VendorBillID AS VBID FROM "

        ' Derived table VB takes each bill's amount from AP transaction headers of type 6 that
        ' have details of type 20.
        ls_SqlString += " (SELECT APTD.VendorBillID,APT.TransactionAmount AS BillAmt  FROM APTransactionTable APT INNER JOIN APTransactionDetails APTD ON APT.APTransactionID=APTD.APTransactionID "
        ls_SqlString += " WHERE APT.TransactionType=" & 6 & " AND APTD.TransactionType=" & 20 & ") VB"

        ls_SqlString += " Left Join"
        ' Derived table VBP sums DebitAmount per bill. It is restricted to the IDs in the list,
        ' and the WHERE clause below excludes detail types 6 and 35. Bills with no matching
        ' details get a NULL AmtPaid through the outer LEFT JOIN.
        ls_SqlString += "(SELECT  SUM(APTransactionDetails.DebitAmount) AS AmtPaid, VB.VendorBillID FROM "
        ls_SqlString += "VendorBILL VB  LEFT JOIN APTransactionDetails ON APTransactionDetails.VendorBillID=VB.VendorBillID "
        ls_SqlString += "WHERE ("

        ' The IDs are separated by spaces. Empty entries, for example from doubled spaces, are
        ' skipped. Braces are stripped, and any text that does not parse as a GUID is replaced by
        ' Guid.Empty's text, so only GUID-shaped text reaches the SQL.
        Dim ls_ids() As String = ls_VendorBillIDList.Split(" "c)

        For i As Integer = 0 To ls_ids.Length - 1
            If ls_ids(i) = "" Then Continue For
            ls_ids(i) = ls_ids(i).Replace("{", "").Replace("}", "")
            Dim lg_BillID As Guid
            If Not Guid.TryParse(ls_ids(i), lg_BillID) Then ls_ids(i) = Guid.Empty.ToString
            ls_SqlString += "VB.VendorBillID ="

            ' For an SQL provider the GUID goes in as a quoted '{...}' string. Every other
            ' provider gets the {guid {...}} escape form.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ls_SqlString += " " & "'" & "{" & ls_ids(i) & "}" & "'"
            Else
                ls_SqlString += " " & "{guid" & " " & "{" & ls_ids(i) & "}}"
            End If

            ls_SqlString += " OR "
        Next
        ' This drops the trailing " OR " left by the loop. For example, two IDs give
        ' "VB.VendorBillID = '{a}' OR VB.VendorBillID = '{b}' OR ", which ends after '{b}'. With
        ' no non-empty ID, nothing was appended, LastIndexOf returns -1 and Remove throws. The
        ' list must therefore contain at least one ID.
        ls_SqlString = ls_SqlString.Remove(ls_SqlString.LastIndexOf(" OR "))

        ls_SqlString += ") AND TransactionType<>" & 6 & " AND TransactionType<>" & 35 & " GROUP BY VB.VendorBillID ) VBP " & " ON VB.vendorbillID=VBP.VendorBillID"
        ls_SqlString += " WHERE VB.BillAmt - "
        ' Jet's ISNULL takes one argument and returns a Boolean, so the NULL-to-zero step is
        ' written with IIF there. Other providers use ISNULL(x, 0). For example, a bill of 500
        ' with no payments gives 500 - 0 > 0 and is kept, while a bill paid 500 gives 0 and is
        ' dropped.
        If Session("gs_DataProvider").ToUpper = "JET" Then
            ls_SqlString += "IIF(ISNULL(AmtPaid),0,(AmtPaid)) > 0  "
        Else
            ls_SqlString += "ISNULL((AmtPaid),0) > 0  "
        End If

        ldt_UnpaidVBs = gf_GetDataTable2(Session("cnGlobal"), ls_SqlString, True)

        ' A Nothing result and an empty table are treated the same way: neither hidden field is
        ' set.
        If Not ldt_UnpaidVBs Is Nothing AndAlso ldt_UnpaidVBs.Rows.Count > 0 Then

            ' True.ToString stores the text "True" in the hidden field.
            hdnUnPaidVB.Value = True.ToString
            hdnUnPaidVBIDS.Value = ls_VendorBillIDList
        End If

        'to clear field for new payment - till new payment is saved so that it wont sum up previous payments VB info 
        '        - Mantis 4678: Vendor Bill Tax Updates are incorrectly affecting amount applied
        fs_VendorBillIDList = ""

    End Sub

#End Region

    Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        DeletePayment(False, False)
    End Sub

    Private Sub chkHidePaidInvoices_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkHidePaidInvoices.CheckedChanged
        RefreshGridP()
    End Sub

    ''' <summary>
    ''' When a payment is being edited, fp_Cancel(True) runs while fb_IsInEditMode is still True.
    ''' That is what makes it save the edit before the flag is cleared. Swapping the two lines would
    ''' drop the edit.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click

        If Me.ViewState("fb_IsInEditMode") = True Then
            fp_Cancel(True)
            Me.ViewState("fb_IsInEditMode") = False
        End If

        ' NSF mode needs the grid reloaded before the form is reset for a new payment.
        If ddPayMethod.SelectedValue = "NSF" Then
            RefreshGridP()
        End If
        UIChange(True)
        ' auto Apply is change with IsEditMode  in UIChange(True) As it is set it to true while Creating New Payment with Disable State.
        ' After creating New Payment aas Auto Apply is Disabled Make sure that it sets to default. 

        lnkSave.Enabled = True
        lnkCancel.Enabled = True
        chkApplyRet.Checked = False
        chkApplyRet.Enabled = True
        ddViewBy.Enabled = True
        txtInv_ClientID.Enabled = True
        txtProjectID.Enabled = True
        chkShowActiveClientOnly.Enabled = True
        lnkCancel.Enabled = True
        ' Assigning False to the hidden field stores the text "False".
        hdnPaymentSavedMode.Value = False
        Me.ViewState("fb_IsInEditMode") = False
        Session("PrevPayID") = Nothing

    End Sub

    Private Sub lnkcancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        fp_SaveEditedPayment()
    End Sub

    ''' <summary>
    ''' The order matters: fp_Cancel must see the edit flag still set so that it saves the edit.
    ''' Only after that are the flag, the grid selection and the selection state cleared.
    ''' </summary>
    Private Sub fp_SaveEditedPayment()
        fp_Cancel(True)
        Me.ViewState("fb_IsInEditMode") = False
        gridPreviousPayments.SelectedIndex = -1
        fp_SetClearSelection(True, False)
    End Sub

    ''' <summary>
    ''' Resets the entry controls and the running totals. When pSaveEditPayment is True and an edit
    ''' is open, it also saves the edit and reloads the grids. PaymentSecurity is read by character
    ''' position: index 1 enables Save and index 3 enables New, so the string must have at least
    ''' four characters.
    ''' </summary>
    Private Sub fp_Cancel(Optional ByVal pSaveEditPayment As Boolean = False)

        If CStr(Session("PaymentSecurity")).Substring(1, 1) = "1" Then
            lnkSave.Enabled = True
        Else
            lnkSave.Enabled = False
        End If

        ' In edit mode the date is kept so the saved payment keeps its own date. Otherwise the
        ' date is reset to today.
        If Me.ViewState("fb_IsInEditMode") = False Then
            txtPaymentDate.Text = Now.ToShortDateString
        End If

        txtMemo.Enabled = True
        lstbxmemo.Enabled = True
        txtAmount.Enabled = True
        ddPayMethod.Enabled = True
        txtReference.Enabled = True
        lstbxReference.Enabled = True
        chkApplyRet.Checked = False
        chkApplyRet.Enabled = True

        chkAutoApply.Checked = False
        chkAutoApply.Enabled = True
        txtReference.Text = ""
        txtMemo.Text = ""
        txtPreviousPayment.Text = ""
        If CStr(Session("PaymentSecurity")).Substring(3, 1) = "1" Then lnkNew.Enabled = True Else lnkNew.Enabled = False
        ' Numeric zeros assigned to Text properties become the string "0".
        txtBalance.Text = 0
        txtClientRetainerAvailable.Text = 0
        txtProjectRetainerAvailable.Text = 0
        txtPPRA.Text = 0
        txtrem.Text = 0
        If pSaveEditPayment Then
            lnkCancel.Enabled = False
        Else
            lnkCancel.Enabled = True
        End If

        UIChange(False)

        ' The save runs only when the caller asks for it and an edit is open. Afterwards, previous
        ' payments are reloaded only for view index 0 (client) or 1 (project). Invoice and
        ' reference views keep their current list.
        If pSaveEditPayment = True Then
            If Me.ViewState("fb_IsInEditMode") = True Then
                fp_SaveEditPayment()
                RefreshGridP()
                If ddViewBy.SelectedIndex = 0 Then
                    GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
                ElseIf ddViewBy.SelectedIndex = 1 Then
                    GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)
                End If
            End If
        End If
        ' fdt_PayDetails must not be Nothing here, because its Rows are read unconditionally.
        hdnShowWriteCheck.Value = ""
        If fdt_PayDetails.Rows.Count > 0 Then
            fdt_PayDetails.Rows.Clear()
        End If
        If hdnjson.Value <> "" Then
            hdnjson.Value = ""
        End If
        Me.ViewState("PayID") = Nothing
        Session("HasLinkedFiles") = False
        Session("PrevPayID") = Nothing
    End Sub

    Private Sub lnkPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        fp_PrintDetails()
    End Sub

    ''' <summary>
    ''' Works as a two-step toggle on lstReporttypes. A click while the list is hidden only fills
    ''' and shows it. A later click while it is visible prints the selected report and hides the
    ''' list again. The list is filled only when it is empty, so its item set stays the one built on
    ''' the first click, even if a payment of the other kind is selected later.
    ''' </summary>
    Private Sub fp_PrintDetails(Optional ByVal ls_report As String = "")
        Try
            Dim lb_void As Boolean
            Dim lstr_payid As String = ""

            Dim ls_Formula As String
            If lstReporttypes.SelectedValue.Trim = "Cancel" Then
                lstReporttypes.Visible = False
                lstReporttypes.SelectedIndex = 0
                Exit Sub
            End If
            ' Cell 12 with text "1" marks the selected previous payment as void. Cell 7 holds its
            ' PayID, which filters the archive report.
            If gridPreviousPayments.SelectedIndex <> -1 And gridPreviousPayments.Items.Count <> 0 Then

                If gridPreviousPayments.SelectedItem.Cells(12).Text = "1" Then
                    lb_void = True
                    lstr_payid = gridPreviousPayments.SelectedItem.Cells(7).Text.Trim
                    If lstReporttypes.Items.Count = 0 Then
                        lstReporttypes.Items.Add(Session("Client_CustomLabel") & " Payment Detail (Void)")
                        lstReporttypes.Items.Add("Payment Detail")
                        lstReporttypes.Items.Add("Cancel")
                    End If
                Else
                    If lstReporttypes.Items.Count = 0 Then
                        lstReporttypes.Items.Add("Account Transaction Details")
                        lstReporttypes.Items.Add(Session("Client_CustomLabel") & " Payment Detail")
                        lstReporttypes.Items.Add("Cash Receipt")
                        lstReporttypes.Items.Add("Cancel")
                    End If
                End If
            Else
                If lstReporttypes.Items.Count = 0 Then
                    lstReporttypes.Items.Add("Account Transaction Details")
                    lstReporttypes.Items.Add(Session("Client_CustomLabel") & " Payment Detail")
                    lstReporttypes.Items.Add("Cash Receipt")
                    lstReporttypes.Items.Add("Cancel")
                End If
            End If
            If ls_report = "" Then
                ls_report = lstReporttypes.SelectedValue.Trim
            End If

            If ls_report <> "" And lstReporttypes.Visible = True Then

                ls_Formula = ""

                If lb_void = True Then
                    ls_Formula = " {TransactionArchive.PayID} = '{" + lstr_payid + "}' "
                Else

                    ' View index 0 or 1 filters by client, adding the project when one is entered.
                    ' Index 2 filters by invoice number. Index 3 filters by the reference column
                    ' stored in ViewState, or falls back to the client saved for reference mode.
                    ' Any other index leaves the formula empty.
                    Select Case ddViewBy.SelectedIndex
                        Case 0 To 1
                            ls_Formula = "{TransactionTable.ClientID} = " & "'" & fs_FormulaString(Trim(txtInv_ClientID.Text)) & "'"
                            If Trim(txtProjectID.Text) <> "" Then
                                ls_Formula = ls_Formula & " and {TransactionTable.ProjectID} = " & "'" & fs_FormulaString(Trim(txtProjectID.Text)) & "'"
                            End If
                        Case 2
                            ls_Formula = "{TransactionTable.TransactionInvNum} = '" + fs_FormulaString(Trim(txtInv_ClientID.Text)) + "'"
                        Case 3
                            If Me.ViewState("lsReferenceField") & "" <> "" Then
                                ls_Formula = "{TransactionTable." & Me.ViewState("lsReferenceField") & "} = " & "'" & fs_FormulaString(Trim(txtInv_ClientID.Text)) & "'"
                            Else
                                ls_Formula = "{TransactionTable.ClientID} = " & "'" & fs_FormulaString(CStr(Session("Projects_ClientForReferenceMode"))) & "'"
                            End If
                    End Select
                End If

                Session("ls_SelFormula") = ls_Formula
                ' The cases compare upper-case text, and the custom client label is compared in
                ' upper case too. For example, with the label "Client", "Client Payment Detail"
                ' matches the second case. A name that matches no case is passed on unchanged.
                Select Case ls_report.ToUpper
                    Case "ACCOUNT TRANSACTION DETAILS"
                        ls_report = "Billing\Account Transaction.rpt"
                    Case Session("Client_CustomLabel").ToString.ToUpper & " PAYMENT DETAIL" 'For the client payment details report
                        ls_report = "Payment\Client Payment Details.rpt"
                    Case "CASH RECEIPT" 'added for bug 692
                        ls_report = "Payment\Cash Receipt Journal.rpt"
                    Case Session("Client_CustomLabel").ToString.ToUpper & " PAYMENT DETAIL (VOID)" 'For the client payment details report
                        ls_report = "Payment\Void Client Payment Details.rpt"
                    Case "PAYMENT DETAIL"
                        ls_report = "Payment\Void Payment Details.rpt"
                End Select
                fp_PrintReport(ls_report, Session("ls_SelFormula"))
            End If
            lstReporttypes.Visible = Not lstReporttypes.Visible
            lstReporttypes.SelectedIndex = 0
        Catch ex As Exception
            Dim ls_Message As String = "To display report, please re-select the payment or refresh the screen."
            Alert.Show(ls_Message, "", False, "", Page.Title)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value cannot end the quoted literal in a report formula. For
    ''' example, A'B becomes A''B, and Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function fs_FormulaString(ByVal ls_Value As String) As String
        If ls_Value Is Nothing Then Return ""
        Return ls_Value.Replace("'", "''")
    End Function

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        SetPaymentSecurity()

        lblProjectID.Text = Session("gs_Project_CusLabels_0") & " ID:"
        lblClient_Inv_ID.Text = Session("Client_CustomLabel") & " ID:"

        lblClientRetainerAvailable.Text = Session("Client_CustomLabel") & " Retainer Available:"
        lblProjectRetainerAvailable.Text = Session("gs_Project_CusLabels_0") & " Retainer Available:"

        ' The amount is cleared on each render unless an edit is open or one of the two page flags
        ' is set.
        If Me.ViewState("fb_IsInEditMode") = False AndAlso obj_PM = False And obj_PreviousPayment = False Then
            txtAmount.Text = String.Empty
        End If


        chkAutoApply.Checked = False
        chkAutoApply.Enabled = True

        ' Auto-apply is reset on every render and stays disabled for the Debit and NSF methods.
        If ddPayMethod.SelectedValue = "Debit" Or ddPayMethod.SelectedValue = "NSF" Then
            chkAutoApply.Enabled = False
        End If


        ' For a new payment, the remainder starts equal to the amount. Otherwise both totals are
        ' zeroed and obj_PreviousPayment is cleared, so that flag affects only one render. The
        ' query-string amount applied further down comes after this copy, so the remainder does
        ' not include it on this render.
        If obj_PreviousPayment = False AndAlso Me.ViewState("fb_IsInEditMode") = False Then
            txtrem.Text = txtAmount.Text
        Else
            txtrem.Text = "0"
            txtBalance.Text = "0"
            If Me.ViewState("fb_IsInEditMode") = False Then
                chkAutoApply.Checked = False
                chkAutoApply.Enabled = False

            End If

            obj_PreviousPayment = False
        End If

        chkShowActiveClientOnly.ToolTip = "Choose the " & Session("Client_CustomLabel") & "Status."
        chkShowActiveProjectIDonly.ToolTip = "Choose the " & Session("gs_Project_CusLabels_0") & "Status."
        ' Items 0 and 1 are relabelled with the custom client and project labels, so the list must
        ' have at least two items.
        ddViewBy.Items(0).Text = Session("Client_CustomLabel")
        ddViewBy.Items(1).Text = Session("gs_Project_CusLabels_0")

        If chkShowActiveProjectIDonly.Checked = True Then liStatusProj = 1 Else liStatusProj = 0
        If chkShowActiveClientOnly.Checked = True Then lstrShowActiveCli = "yes" Else lstrShowActiveCli = "no"

        If Not IsNothing(Request.QueryString("PaymentcalledFrom")) Then
            If Not Request.QueryString("pPayAmount") Is Nothing AndAlso gridPreviousPayments.SelectedIndex = -1 Then
                If Request.QueryString("pPayAmount") <> "" Then
                    txtAmount.Text = Request.QueryString("pPayAmount")
                End If
            End If
        End If

        AddAttributesToControls()
    End Sub

    ''' <summary>
    ''' The row count is stored per user, keyed by the upper-cased user ID. The page index is reset
    ''' to 0 so that the current page cannot lie beyond the last page of the new size.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        gf_WriteSettings(Session("cnGlobal"), "NUMBER_OF_ROWS_PAYMENT", CStr(Me.ddRows.SelectedIndex), True, UCase(Session("gs_UserID")), False)
        gridPreviousPayments.CurrentPageIndex = 0
        RefreshGridP()
        InitializeLayoutGridInvoices()
    End Sub

    ''' <summary>
    ''' Branches on the view mode: index 2 is invoice, 0 is client and 3 is reference. For index 1
    ''' the grid is only made visible and the previous-payment text cleared. In invoice and
    ''' reference modes, a joint result other than "-1" with at least one row makes the first row's
    ''' project (cell 3) the project ID and triggers the project-changed handler.
    ''' </summary>
    Protected Sub txtInv_ClientID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtInv_ClientID.TextChanged
        grdApplyPayments.Visible = True
        If ddViewBy.SelectedIndex = 2 Then
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper
            '    'Entity Permissions_Start
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            '    'Entitiy Permissions_End
            GridPLoad(BQENUMS.BQWS_ViewBY.Invoice, False)

            GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Invoice)
            txtProjectID.Text = ""
            Session("Projects_ClientForInvoiceMode") = Nothing
            If txtInv_ClientID.Text.Trim <> "" Then
                ' The invoice number's single quotes are doubled before it is placed in the SQL
                ' literal.
                Dim InvJointSQL As String = "SELECT TransactionJointInv FROM TransactionTable WHERE (TransactionInvNum='" + txtInv_ClientID.Text.Trim.Replace("'", "''") + "');"
                Dim InvJoint As String = gf_ExecuteQueryScalar(InvJointSQL, Session("cnGlobal"))
                If InvJoint <> "-1" And grdApplyPayments.Items.Count > 0 Then
                    txtProjectID.Text = grdApplyPayments.Items(0).Cells(3).Text
                    txtProjectID_TextChanged(Nothing, Nothing)
                End If
            End If
            txtPaymentDate.Focus()
        ElseIf ddViewBy.SelectedIndex = 0 Then
            txtProjectID.Text = ""
            ' ShowActiveOnly is set from the client checkbox for GetClients. It is then reset from
            ' the project checkbox before GetProjects, so each list is filtered by its own
            ' checkbox.
            Obj_BL_Payment.ShowActiveOnly = chkShowActiveClientOnly.Checked
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper

            '    'Entity Permissions_Start
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            '    'Entity Permissions_End
            Session("PayClients") = Obj_BL_Payment.GetClients()


            Obj_BL_Payment.ClientID = txtInv_ClientID.Text
            Obj_BL_Payment.RetrieveClientProjects = True
            Obj_BL_Payment.ShowActiveOnly = chkShowActiveProjectIDonly.Checked


            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper
            '<Entity Permissions_Start>
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            '<Entity Permissions_End>
            ' In case of PM =0 AND Admin =1
            If CStr(Session("PaymentSecurity")).Substring(4, 1) = "0" Then
                Obj_BL_Payment.RetrieveEmployeeProjectsOnly = True
                Session("PayProjects") = Obj_BL_Payment.GetProjects()
            Else
                Session("PayProjects") = Obj_BL_Payment.GetProjects()
            End If

            GridPLoad(BQENUMS.BQWS_ViewBY.Client, False)
            GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
            txtProjectID.Focus()
        ElseIf ddViewBy.SelectedIndex = 3 Then
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper

            '    'Entity Permissions_Start
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            '    'Entitiy Permissions_End

            GridPLoad(BQENUMS.BQWS_ViewBY.ReferenceNum, False)
            GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.ReferenceNum)

            txtProjectID.Text = ""
            Session("Projects_ClientForReferenceMode") = Nothing
            If txtInv_ClientID.Text.Trim <> "" Then
                Dim RefJointSQL As String

                ' The column name stored in ViewState is used as given. ReferenceNum is used when
                ' none is stored.
                If Not IsNothing(Me.ViewState("lsReferenceField")) AndAlso Me.ViewState("lsReferenceField") <> "" Then
                    RefJointSQL = "SELECT TransactionJointInv FROM TransactionTable WHERE (" & Me.ViewState("lsReferenceField") & "='" & txtInv_ClientID.Text.Trim.Replace("'", "''") & "');"
                Else
                    RefJointSQL = "SELECT TransactionJointInv FROM TransactionTable WHERE (ReferenceNum='" + txtInv_ClientID.Text.Trim.Replace("'", "''") + "');"
                End If
                Dim RefJoint As String = gf_ExecuteQueryScalar(RefJointSQL, Session("cnGlobal"))
                If RefJoint <> "-1" And grdApplyPayments.Items.Count > 0 Then
                    txtProjectID.Text = grdApplyPayments.Items(0).Cells(3).Text
                    txtProjectID_TextChanged(Nothing, Nothing)
                End If
            End If
            txtPaymentDate.Focus()
        End If

        'IMPROV-9911 Multi-client Invoices / Multi-client Payments.
        txtPreviousPayment.Text = String.Empty
    End Sub

    ''' <summary>
    ''' In invoice view, this finds the project's client through GetProjectClient and stores it for
    ''' invoice mode. In every view it then reloads both grids in invoice mode.
    ''' </summary>
    Public Sub fp_CallInvoiceMode()
        grdApplyPayments.Visible = True
        If ddViewBy.SelectedIndex = 2 Then
            Obj_BL_Payment.ProjectID = txtProjectID.Text
            Obj_BL_Payment.ClientID = Obj_BL_Payment.GetProjectClient
            Session("Projects_ClientForInvoiceMode") = Obj_BL_Payment.ClientID
        End If
        GridPLoad(BQENUMS.BQWS_ViewBY.Invoice, False)
        GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Invoice)
        'IMPROV-9911 Multi-client Invoices / Multi-client Payments.
        txtPreviousPayment.Text = String.Empty
    End Sub

End Class
End Namespace
