Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

    Private Sub fp_SubmitIR(ByVal conn As OleDb.OleDbConnection)

        Dim Row() As DataRow
        Dim cbCommandBuilder As OleDb.OleDbCommandBuilder
        Dim dsInvoices As DataSet
        Dim strInvoicesList() As String
        Dim strProcessedInvoicesList() As String
        Dim strSQL As String
        Dim da As OleDb.OleDbDataAdapter
        Dim notTransfered As Boolean
        Dim bUnSubmit As Boolean
        Dim AppRej As Boolean
        Dim AppRejID As String
        Try

            notTransfered = True
            strSQL = ""
            ' The selection must be in session as a String array; when it is missing the user gets
            ' a client-side alert and nothing is read or written.
            If Session("IRInvoiceNos") Is Nothing Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please select at least one row '); </script>")
                Exit Sub
            End If

            Dim EmpManagerID As String = Nothing
            ' IndexOf must be greater than 0, so the "|. " separator has to follow at least one
            ' character: "E100 |. Name" gives "E100", while the appended SUPERVISOR item has no
            ' separator and leaves EmpManagerID as Nothing.
            If cmbEmp.SelectedItem.Text.IndexOf("|. ") > 0 Then
                EmpManagerID = cmbEmp.SelectedItem.Text.Substring(0, cmbEmp.SelectedItem.Text.IndexOf("|. ")).Trim()
            End If
            Dim sNotificationType As String = ""
            Dim strUserID() As String
            AppRejID = Nothing


            ' The array is copied to a local before the session entry is replaced by its
            ' comma-joined form, e.g. {"101","102"} becomes "101,102", which both IN clauses below
            ' splice in as-is.
            strInvoicesList = DirectCast(Session("IRInvoiceNos"), String())
            Session("IRInvoiceNos") = String.Join(",", strInvoicesList)
            dsInvoices = New DataSet
            Dim strMsg As String = "Selected entries are successfully Submitted for Approval"

            ' Rows that already have a PayID are excluded, so a paid invoice is never loaded and
            ' the loop below skips it.
            strSQL = "SELECT TransactionTable.TransactionInvNum,TransactionTable.ApprovalStatus," & _
            "TransactionTable.SubmittedBy,TransactionTable.ApprovedBy,TransactionTable.ProjectID" & _
            " FROM TransactionTable WHERE TransactionInvNum IN (" & Session("IRInvoiceNos") & ") AND (PayID IS NULL);"

            Dim dtWorkFlow As DataTable
            ' Workflow rows are read through the session-wide connection, not conn; only ActionBy
            ' and LinkedRecordID are used, to choose who is notified after an approve or reject.
            dtWorkFlow = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session.Item("cnGlobal"), OleDb.OleDbConnection), "SELECT ActionBy,LinkedRecordID FROM WorkFlow WHERE WorkFlowAction=1 AND EntryType=9 AND LinkedRecordID IN (" & Session("IRInvoiceNos").ToString() & ")", True)

            da = New OleDb.OleDbDataAdapter(strSQL, conn)
            cbCommandBuilder = New OleDb.OleDbCommandBuilder(da)
            ' Constraint checking is turned off so Fill cannot fail on keys or constraints
            ' inferred from the table.
            dsInvoices.EnforceConstraints = False
            da.Fill(dsInvoices, "dataIR")

            Dim invoiceNum As String = ""
            For Each invoiceNum In strInvoicesList
                ' Blank entries in the array are skipped without any workflow call or database
                ' write.
                If (invoiceNum Is Nothing Or invoiceNum = "") = True Then
                    Row = Nothing
                    Continue For
                Else
                    ' The filter compares the number unquoted, e.g. "TransactionInvNum=101".
                    Row = dsInvoices.Tables("dataIR").Select("TransactionInvNum=" + invoiceNum.ToString + "")
                End If
                ' An invoice number with no loaded row, paid or unknown, is skipped before any
                ' workflow call or update.
                If Not Row Is Nothing AndAlso Row.Length > 0 Then
                    ' Runs before any column is changed, so the workflow call sees the row as it
                    ' was loaded; strUserID is handed in here and later to
                    ' gf_BuildListOfUsersForEmailAndNotification.
                    gp_ProcessWorkFlow(Page, Row(0), "InvReview", Nothing, strUserID)
                Else
                    Continue For
                End If
                ' From here on the status is never DBNull within this iteration, so an invoice
                ' that was never submitted is treated as status 0.
                If Not Row Is Nothing AndAlso Row.Length > 0 AndAlso Row(0).Item("ApprovalStatus") Is DBNull.Value Then
                    Row(0).Item("ApprovalStatus") = 0
                End If

                ' If the expense is already approved do nothing
                If Row(0).Item("ApprovalStatus") <> 2 Then

                    'If unsubmit was choosen
                    If rbUnSubmit.Checked Then
                        ' Only status 1 is unsubmitted: it returns to 0 and both user columns are
                        ' cleared; rows in 3 or 4 keep their values but are still written back
                        ' below.
                        If IsDBNull(Row(0).Item("ApprovalStatus")) Or Row(0).Item("ApprovalStatus") = 1 Then
                            Row(0).Item("SubmittedBy") = ""
                            Row(0).Item("ApprovalStatus") = 0
                            Row(0).Item("ApprovedBy") = ""
                            AppRejID = ""
                            bUnSubmit = True
                        End If

                        'if approve was choosen
                    ElseIf rbApprove.Checked Then

                        ' notTransfered is set True at the start and not changed, so approval
                        ' always sets status 2 and records the current user as ApprovedBy.
                        If notTransfered = True Then
                            Row(0).Item("ApprovalStatus") = 2
                            Row(0).Item("ApprovedBy") = Session("gs_UserID")
                            AppRejID = Session("gs_UserID")

                            If dtWorkFlow IsNot Nothing AndAlso dtWorkFlow.Rows.Count > 0 Then
                                Dim dv As New DataView(dtWorkFlow)
                                ' The view is narrowed to this invoice's workflow entries by
                                ' string compare; only the first match's ActionBy is used, and a
                                ' notification type is kept only when that user's list can be
                                ' built.
                                dv.RowFilter = "LinkedRecordID='" & Row(0).Item("TransactionInvNum").ToString.Trim & "'"

                                If dv IsNot Nothing AndAlso dv.Count > 0 AndAlso gf_BuildListOfUsersForEmailAndNotification(strUserID, dv(0).Item("ActionBy").ToString.Trim) Then
                                    sNotificationType = "APPROVE INVOICE"
                                Else
                                    sNotificationType = ""
                                End If
                            End If
                        End If

                        'if reject was choosen 
                    ElseIf rbReject.Checked Then

                        If Not IsDBNull(Row(0).Item("ApprovalStatus")) Then
                            ' Only submitted (1) or forwarded (3) invoices can be rejected; any
                            ' other status is left as it is.
                            If Row(0).Item("ApprovalStatus") = 1 Or Row(0).Item("ApprovalStatus") = 3 Then
                                Row(0).Item("ApprovalStatus") = 4
                                Row(0).Item("ApprovedBy") = Session("gs_UserID")
                                Session("gs_UserID") = Session("gs_UserID")
                                AppRejID = Session("gs_UserID")
                                AppRej = True
                                If dtWorkFlow IsNot Nothing AndAlso dtWorkFlow.Rows.Count > 0 Then
                                    Dim dv As New DataView(dtWorkFlow)
                                    dv.RowFilter = "LinkedRecordID='" & Row(0).Item("TransactionInvNum").ToString.Trim & "'"

                                    If dv IsNot Nothing AndAlso dv.Count > 0 AndAlso gf_BuildListOfUsersForEmailAndNotification(strUserID, dv(0).Item("ActionBy").ToString.Trim) Then
                                        sNotificationType = "REJECT INVOICE"
                                    Else
                                        sNotificationType = ""
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Without Submit To the approver comes from gp_GetSubmitToID for the
                        ' invoice's project. Trace: status 1 with ApprovedBy "mgr1" and computed
                        ' ID "MGR1" compares equal after ToUpper, so nothing changes; with
                        ' computed ID "MGR2" the row moves to 3 under MGR2.
                        If rbSubmitTo.Checked = False Then
                            'when smbi was selected
                            Dim newAppRejID As String = ""
                            newAppRejID = gp_GetSubmitToID(Page, Row(0).Item("ProjectID").ToString, "")
                            If IsDBNull(Row(0).Item("ApprovalStatus")) Then
                                Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                Row(0).Item("ApprovalStatus") = 1
                                Row(0).Item("ApprovedBy") = newAppRejID
                                AppRejID = newAppRejID
                            ElseIf (Row(0).Item("ApprovalStatus") = 0) Then
                                Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                Row(0).Item("ApprovalStatus") = 1
                                Row(0).Item("ApprovedBy") = newAppRejID
                                AppRejID = newAppRejID
                            ElseIf (Row(0).Item("ApprovalStatus") = 1) Then
                                'set pending status
                                If newAppRejID.ToUpper() <> (Row(0).Item("ApprovedBy") & "").ToUpper() Then
                                    Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                    Row(0).Item("ApprovalStatus") = 3
                                    Row(0).Item("ApprovedBy") = newAppRejID
                                    AppRejID = newAppRejID
                                End If
                            ElseIf (Row(0).Item("ApprovalStatus") = 4) Then
                                Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                Row(0).Item("ApprovalStatus") = 1
                                Row(0).Item("ApprovedBy") = newAppRejID
                                AppRejID = newAppRejID
                            End If

                            ' The type is reset for each submitted invoice, so after the loop it
                            ' reflects the last invoice that reached this step.
                            If gf_BuildListOfUsersForEmailAndNotification(strUserID, newAppRejID) Then
                                sNotificationType = "Submit Invoice"
                            Else
                                sNotificationType = ""
                            End If
                        Else
                            'if smbt was selected
                            If IsDBNull(Row(0).Item("ApprovalStatus")) Then
                                Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                Row(0).Item("ApprovalStatus") = 1
                                Row(0).Item("ApprovedBy") = EmpManagerID
                                AppRejID = EmpManagerID
                            ElseIf (Row(0).Item("ApprovalStatus") = 0) Then
                                Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                Row(0).Item("ApprovalStatus") = 1
                                Row(0).Item("ApprovedBy") = EmpManagerID
                                AppRejID = EmpManagerID
                            ElseIf (Row(0).Item("ApprovalStatus") = 1) Then
                                'set pending status
                                If (EmpManagerID & "").Trim <> Row(0).Item("ApprovedBy") Then
                                    Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                    Row(0).Item("ApprovalStatus") = 3
                                End If
                                Row(0).Item("ApprovedBy") = EmpManagerID
                                AppRejID = EmpManagerID
                            ElseIf (Row(0).Item("ApprovalStatus") = 4) Then
                                Row(0).Item("SubmittedBy") = Session("gs_UserID")
                                Row(0).Item("ApprovalStatus") = 1
                                Row(0).Item("ApprovedBy") = EmpManagerID
                                AppRejID = EmpManagerID
                            End If

                            If gf_BuildListOfUsersForEmailAndNotification(strUserID, EmpManagerID) Then
                                sNotificationType = "Submit Invoice"
                            Else
                                sNotificationType = ""
                            End If
                        End If

                    End If

                End If
                ' Every loaded invoice is written back, including approved ones whose values are
                ' unchanged; string values have single quotes doubled, and the PayID test is
                ' repeated so an invoice paid since the SELECT is not altered.
                strSQL = "Update TransactionTable set " & _
                    "ApprovalStatus=" & Row(0).Item("ApprovalStatus").ToString & ", " & _
                    "SubmittedBy='" & Replace(Row(0).Item("SubmittedBy").ToString, "'", "''") & "', " & _
                    " ApprovedBy='" & Replace(Row(0).Item("ApprovedBy").ToString, "'", "''") & "' " & _
                    "WHERE TransactionInvNum= '" & Replace(Row(0).Item("TransactionInvNum").ToString, "'", "''") & "' AND (PayID IS NULL);"
                ' The affected-row count is not acted on; each UPDATE runs on its own, so earlier
                ' invoices stay updated if a later one fails.
                If gf_ExecuteQuery(conn, strSQL) > 0 Then
                End If
            Next
            'END LOOP FOR EACH INVOICE

            If (sNotificationType <> "") And (Not IsNothing(strProcessedInvoicesList) AndAlso strProcessedInvoicesList.Length > 0) Then
                gf_SendNotification(Page, strProcessedInvoicesList, Session("gs_UserID"), "INVOICERVW", conn, sNotificationType, Nothing)
                Exit Sub
            End If

            ' One notification covers the whole batch, sent to the users gathered in strUserID
            ' with the type left by the last invoice that set one.
            If (sNotificationType <> "") And (Not IsNothing(strUserID) AndAlso strUserID.Length > 0) Then
                gf_SendNotification(Page, strUserID, Session("gs_UserID"), sNotificationType, conn, "Submit", Nothing)
            End If

        Catch ex As Exception
            ' Failures go to gp_LogExceptionHandler; updates already executed for earlier invoices
            ' remain in place.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    Private Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        fp_Cancel()
    End Sub
    ''' <summary>
    ''' Returns the user to the screen that opened this form, chosen from session flags.
    ''' Response.Redirect with one argument ends the response, so the first flag that matches
    ''' decides the target and later checks do not run; each matched flag is cleared first so a
    ''' later visit is not routed by stale state.
    ''' </summary>
    Private Sub fp_Cancel()
        Session.Remove("SubmitTEIDs")

        ' The AJAX flag is checked first, so it wins over every other origin flag.
        If Session("AJAX") = True Then
            Session("AJAX") = False
            Session("FROM_TCSV") = False
            Response.Redirect("..\TimeExpense\TC1_AJAX.aspx")
            Exit Sub
        End If
        ' Each of these three origins is recognised by a combination of three flags for its view;
        ' only the flag that identified the origin is cleared.
        If Session("FROM_TCSV2") = False And Session("FROM_EL2") = False And Session("FROM_TCWV2") = True Then
            Session("FROM_TCWV2") = False
            Response.Redirect("..\TimeExpense\TC2.aspx")
        ElseIf Session("FROM_TCSV1") = True And Session("FROM_EL1") = False And Session("FROM_TCWV1") = False Then
            Session("FROM_TCSV1") = False
            Response.Redirect("..\TimeExpense\TC1.aspx")
        ElseIf Session("FROM_TCSV3") = False And Session("FROM_EL3") = True And Session("FROM_TCWV3") = False Then
            Session("FROM_EL3") = False
            Response.Redirect("..\TimeExpense\EL1.aspx")
        End If

        If Session("SIMPLETE") = True Then
            Session("SIMPLETE") = False
            Response.Redirect("..\TimeExpense\SimpleTE.aspx")
            Exit Sub
        End If
        If Session("TEReviewer") = True Then
            Session("TEReviewer") = False
            Response.Redirect("..\TimeExpense\Reviewer.aspx")

        End If
        If Session("TEVB") = True Then
            Session("TEVB") = False
            Response.Redirect("..\VendorBills\frmVendorBills.aspx")
        End If
        If Session("SimpleEL") = True Then
            Session("SimpleEL") = False
            Response.Redirect("..\TimeExpense\SimpleEL.aspx")
        End If
        If Session("FROM_PO") = True Then
            Session("FROM_PO") = False
            Response.Redirect("..\PurchaseOrder\PurchaseOrder.aspx")
        End If
        If Session("FROM_VB") = True Then
            Session("FROM_VB") = False
            Response.Redirect("..\VendorBills\frmVendorBills.aspx")
        End If
        ' Returning to invoice review also drops the invoice selection, so fp_SubmitIR cannot
        ' reuse it on the next visit.
        If Session("SubmitFromIR") = True Then
            Session("IRInvoiceNos") = Nothing
            Session("SubmitFromIR") = False
            Response.Redirect("..\Billing\InvReview.aspx")
        End If
        If Session("TEReviewerPC") = True Then
            Session("TEReviewerPC") = False
            Response.Redirect("..\ProjectCenter\frmProjCenterTimeExpense.aspx?pnltoshow=2")
            Exit Sub
        End If
        If Session("FROM_Workflow") = True Then
            Session("FROM_Workflow") = Nothing
            Session("FROM_Workflow") = False
            Response.Redirect("..\Workflow\frmWorkflow.aspx?pReturnFromSubmitScreen=True&pFromScreen=fromTEScreen ")
        End If
        If Session("FROM_BUDGET") = True Then
            Session("FROM_BUDGET") = False
            Response.Redirect("..\Budget\Budget.aspx")
        End If
        If Session("FROM_ESTIMATE") = True Then
            Session("FROM_ESTIMATE") = False
            Response.Redirect("..\Estimate\Estimate.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the approver list: when checked it includes vendors ("EmpVen"), otherwise only
    ''' employees; both use the current project and employee held in session.
    ''' </summary>
    Protected Sub chk_ShowVendors_CheckedChanged(sender As Object, e As System.EventArgs) Handles chk_ShowVendors.CheckedChanged

        If chk_ShowVendors.Checked Then
            cmbEmp.DataSource = ff_Build_ddTables("EmpVen", Session("SubmitFilterOn"), UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), CType(Session("cnGlobal"), OleDb.OleDbConnection), Session("TCSV_CurrentProjectID"), Session("TCSV_CurrentEmployeeID"), True)
        Else
            cmbEmp.DataSource = ff_Build_ddTables("Employee", Session("SubmitFilterOn"), UCase(Session("gs_UserID")), Session("MaximumRecords"), UCase(Session("gs_DataProvider")), CType(Session("cnGlobal"), OleDb.OleDbConnection), Session("TCSV_CurrentProjectID"), Session("TCSV_CurrentEmployeeID"), False)
        End If

        ' Value and text are both bound to ID; the submit methods split the displayed text at "|.
        ' " to get the ID.
        cmbEmp.DataValueField = "ID"
        cmbEmp.DataTextField = "ID"
        cmbEmp.DataBind()
        ' SUPERVISOR is added last as a literal item; the purchase order and vendor bill code
        ' recognise it by that exact text.
        cmbEmp.Items.Insert(cmbEmp.Items.Count, "SUPERVISOR")
        ' The list can be changed only when Submit To is chosen.
        If rbSubmitTo.Checked Then
            cmbEmp.Enabled = True
        Else
            cmbEmp.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Sets the client click handler of the OK link from the checked radio button; false from
    ''' confirm, or from the alert branch, stops the postback. Nothing is set while the approver
    ''' list has no selection.
    ''' </summary>
    Protected Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Dim DisplayMsg As String = String.Empty
        If (cmbEmp.SelectedIndex <> -1) Then

            If rbReject.Checked Then
                lnkOK.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to reject the '+ $('#hdnDisplayName').val() +' ?');")
            ElseIf rbUnSubmit.Checked Then
                lnkOK.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to Unsubmit the '+ $('#hdnDisplayName').val() +' ?');")
            ElseIf rbApprove.Checked Then
                lnkOK.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to approve the '+ $('#hdnDisplayName').val() +' ?');")
            ElseIf rbClientmanager.Checked Then
                DisplayMsg = fp_getMsgForSubmitingToManager("Client", Session("Client_CustomLabel"))
                lnkOK.Attributes.Add("onclick", "javascript:return confirm('" & DisplayMsg & "');")
            ElseIf rbEmpManager.Checked Then
                DisplayMsg = fp_getMsgForSubmitingToManager("Employee", Session("gs_Employee_CusLabels_0"))
                lnkOK.Attributes.Add("onclick", "javascript:return confirm('" & DisplayMsg & "');")
            ElseIf rbProjManager.Checked Then
                ' With custom submittal validation on, the project-manager choice is checked by
                ' CustomSubmitalValidate against the named drop-down instead of a confirmation.
                If (Session("UseCustomSubmitalValidation") = True) Then
                    lnkOK.Attributes.Add("onclick", "javascript:return CustomSubmitalValidate('cmbCustomValidationDropDown');")
                Else
                    DisplayMsg = fp_getMsgForSubmitingToManager("Project", Session("gs_Project_CusLabels_0"))
                    lnkOK.Attributes.Add("onclick", "javascript:return confirm('" & DisplayMsg & "');")
                End If
            ElseIf rbSubmitTo.Checked Then
                lnkOK.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to submit the '+ $('#hdnDisplayName').val() +' ?');")
                ' Adding the same attribute again replaces its value, so when opened from workflow
                ' the prompt says forward instead of submit.
                If (Session("FROM_Workflow") = True) Then
                    lnkOK.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to forward the '+ $('#hdnDisplayName').val() +' ?');")
                End If
            Else
                ' With no action chosen the alert is shown and false is returned, so the form is
                ' not posted.
                lnkOK.Attributes.Add("onclick", "javascript:BRINOMEXShowModalAlert('" & Page.Title & "','Please specify whom to submit the entries to');return false;")
            End If
        End If
    End Sub
End Class
