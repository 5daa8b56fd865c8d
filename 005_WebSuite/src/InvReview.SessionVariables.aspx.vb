' Supports an invoice review page with three routines. One checks whether a custom draft invoice
' number is still unused. Another takes the grid row selected in gridIR, finds its record in the
' table cached in Session("dtIR"), sets which links and row cells are enabled, and stores the
' invoice's identifiers, type and report file in Session and ViewState for later requests. The
' third finds the next unused invoice number for a project. The row routine needs
' gridIR.SelectedIndex to point at a row and Session("dtIR") to be filled first. Database work
' uses the OleDb connection held in Session("cnGlobal").
Imports System.Data.OleDb

Partial Public Class InvReview
    Inherits BasePage

#Region "w-Global Declarations"

#End Region

#Region "Functions & Subs"

    ''' <summary>
    ''' Returns True only when no TransactionTable row already carries the given number; single
    ''' quotes are doubled so the value fits inside the SQL string literal. A null scalar result is
    ''' concatenated with an empty string, so Val sees "" and yields 0. If an exception is caught,
    ''' it is logged and the function ends without a Return, which gives the Boolean default False.
    ''' </summary>
    Private Function ff_CanUseCustomDraftInvoiceNum(ByVal pCustomDraftInvNum As String) As Boolean
        Try
            Dim lsSQL As String = "SELECT COUNT(TransactionID) " &
                " FROM TransactionTable" &
                " WHERE TransactionInvNum='" & Replace(pCustomDraftInvNum, "'", "''") & "';"
            If Val(gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal")) & "") = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Sets up the page for the selected grid row. It finds the matching cached record, sets the
    ''' lock state of links and cells from approval, void, draft, billing and closing-date state,
    ''' and records the invoice's identifiers, contract type and report file in Session. Under On
    ''' Error Resume Next a failing statement is skipped and execution carries on, so a missing
    ''' control or column does not stop the later steps.
    ''' </summary>
    Private Sub fp_FloodSessionVariables()
        On Error Resume Next
        Dim lnAmount As TextBox = gridIR.Items(gridIR.SelectedIndex).FindControl("txtEditNetAmnt")

        Dim lnIsDraft As Integer
        Dim lnIsVoid As Boolean


        Dim dtr() As DataRow
        dtIR = Session("dtIR")
        ' The Row value to filter on comes from a fixed cell of the selected grid item, and every
        ' later read uses dtr(0) as the one matching record.
        dtr = dtIR.Select("Row=" & gridIR.Items(gridIR.SelectedIndex).Cells.Item(27).Text)
        '***********************
        If dtr(0)("IsLateFeeInvoice") = "-1" And Not dtr(0)("TransactionInvSendBill") = "B" Then
            ' The net amount is editable, with a client blur handler, only for a late-fee invoice
            ' (IsLateFeeInvoice "-1") that is not billed ("B"). Every other case makes it
            ' read-only and removes the handler.
            CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtEditNetAmnt"), TextBox).ReadOnly = False
            lnAmount.Attributes.Add("onblur", "javascript:OnAmount_Change(this)")
        Else
            lnAmount.Attributes.Remove("onblur")
            CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtEditNetAmnt"), TextBox).ReadOnly = True
        End If
        'Initialize all ViewState variables
        ViewState("fs_InvoiceNo") = CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceNo"), TextBox).Text
        ' ViewState keeps the invoice number as shown in the grid and the transaction ID across
        ' postbacks, while the whole matching row array goes to Session.
        ViewState("lsTransID") = dtr(0)("TransactionID") & ""
        Session("IR_SelectedRow") = dtr

        ' An approved invoice (ApprovalStatus "2") is locked unless approved invoices may be
        ' edited. Later checks can re-enable Mark Printed and Process and Preview.
        If (Session("AllowEditingofApprovedInvoice_IR") = False) And (dtr(0)("ApprovalStatus").ToString = "2") Then
            CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceNo"), TextBox).Enabled = False
            lnkUpdateInvNo.Enabled = False
            lnkMarkPrinted.Enabled = False
            lnkMemo.Enabled = False
            lnkProcessAndPreview.Enabled = False

        End If

        ' IsDraft is tested against -1 for true, while IsVoid is converted to Boolean, so any
        ' nonzero value counts as void.
        lnIsVoid = dtr(0)("IsVoid")
        lnIsDraft = dtr(0)("IsDraft")

        Session("IsVoidInv") = lnIsVoid
        Session("IsLateFeeInvoice") = CBool(dtr(0)("IsLateFeeInvoice"))

        ' For a non-draft invoice and a user allowed to post, Mark Printed and Process and Preview
        ' follow only the void flag, which overrides the approval lock above. For example, a
        ' non-draft, approved, non-void invoice gets both links enabled again.
        If Not (lnIsDraft = -1) Then
            If Session("AllowToPostInvoices_IR") = True Then
                lnkMarkPrinted.Enabled = Not lnIsVoid
                lnkProcessAndPreview.Enabled = Not lnIsVoid
            End If
        End If

        ' If either the update right or the billing right is missing, Mark Printed is always off.
        ' Process and Preview then stays on only when the invoice is neither void nor locked by
        ' approval.
        If Session("AllowUpdate_IR") = False Or Session("AllowToBill_BR") = False Then
            lnkMarkPrinted.Enabled = False
            lnkProcessAndPreview.Enabled = Not lnIsVoid AndAlso Not ((Session("AllowEditingofApprovedInvoice_IR") = False) And (dtr(0)("ApprovalStatus").ToString = "2"))
        End If

        '*** Local PDF convert file.
        If Not dtr(0)("TransactionInvSendBill") = "B" Then
            ' This applies to an unbilled invoice whose Mark Printed link is enabled, in the
            ' default (empty) Mode and a flavor other than Basic. A non-draft invoice gets a
            ' client click prompt about PDF conversion; for a draft, the Process and Preview click
            ' handler is removed instead. HOST mode adds nothing.
            If lnkMarkPrinted.Enabled = True Then
                If Session("Mode") = "" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Basic" Then
                    If lnIsDraft <> -1 Then '*** If Is Draft And is converted to Pdf, or if This is Not A Draft Invoice, then, 
                        lnkMarkPrinted.Attributes.Add("onclick", "javascript:JS_showMsgToConvertToPdf(this);")
                    Else
                        '*** This is a DRAFT invoice and only a CHECK should be done.
                        lnkProcessAndPreview.Attributes.Remove("onclick")
                    End If

                ElseIf Session("Mode") = "HOST" Then
                    '*** This is a Host function 
                    '*** Assume conversion is to be done after process And preview.

                End If
            End If
        End If

        ' These Session values identify the selected invoice for later requests, and CBool turns
        ' the stored flags into Booleans.
        Session("IR_ContractType") = dtr(0)("ProjectConType")
        Session("IR_InvNum") = dtr(0)("Inv#")
        Session("IR_TransID") = dtr(0)("TransactionID")
        Session("IR_IsJointInv") = CBool(dtr(0)("TransactionJointInv"))
        Session("IR_IsManualInv") = CBool(dtr(0)("IsManualInv"))

        Session("IR_ProjectInvoiceType") = dtr(0)("InvType") & ""
        Session("IR_ProjectInvoiceFile") = dtr(0)("InvFile") & ""

        'To check whether this invoice's "Bill Date" locates in Old Period
        Dim lnExists As Integer
        ' lnExists becomes 1 when a closing date is set and the grid's bill date is on or before
        ' it. A bill date equal to the closing date compares as 0, so it counts as closed. An
        ' empty closing date never counts as closed.
        If (Session("gs_ClosingDate").ToString.Trim = "") Then
            lnExists = 0
        Else
            If Date.Compare(CDate(CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceDate"), TextBox).Text), CDate(Session("gs_ClosingDate"))) > 0 Then
                lnExists = 0
            Else
                lnExists = 1
            End If
        End If
        ' Closed-period invoices, and billed invoices when posted invoices may not be edited, lose
        ' invoice-number update, memo and late-fee calculation. Reverse and Void are turned off
        ' only in the closed-period case. Otherwise, when none of the three reverse rights is set,
        ' Reverse takes the session right, which is False in that branch.
        If lnExists <> 0 Or (dtr(0)("TransactionInvSendBill").ToString.Trim.ToUpper = "B" And Session("AllowEditingOfPostedInvoice") = False) Then
            lnkUpdateInvNo.Enabled = False
            If Not (Session("gs_ClosingDate").ToString.Trim = "") AndAlso Date.Compare(CDate(CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceDate"), TextBox).Text), CDate(Session("gs_ClosingDate"))) <= 0 Then
                lnkReverse.Enabled = False
                lnkReverse.Attributes.Remove("onclick")
                lnkVoid.Enabled = False
                lnkVoid.Attributes.Remove("onclick")
            ElseIf ViewState("AllowToReverseDraftedInv_IR") = False AndAlso ViewState("AllowToReversePostedInv_IR") = False AndAlso Session("AllowtoReverseInvs_IR") = False Then
                lnkReverse.Enabled = Session("AllowtoReverseInvs_IR")
            End If
            lnkMemo.Enabled = False
            lnkCalLateFee.Enabled = False
        End If

        ' A late-fee invoice is forced to the Standard type, so the template choice below runs for
        ' it.
        If Session("IsLateFeeInvoice") = True Then
            Session("IR_ProjectInvoiceType") = "Standard"
        End If

        ' A report file is chosen only when none is stored or the type is Standard, and only for
        ' project invoices (non-empty contract type), which then become Custom. Manual and joint
        ' invoices take a fixed or configured report, set the workflow link and exit early. That
        ' exit skips the row-cell state and the dtIR disposal below.
        If Session("IR_ProjectInvoiceFile") = "" Or Session("IR_ProjectInvoiceType") = "Standard" Then
            'Just use the current selected records IR_ContractType.
            If Not Session("IR_ContractType") = "" Then 'This invoice is a Project invoice. 
                Session("IR_ProjectInvoiceType") = "Custom"

                If (Session("IR_IsManualInv") = True) Then
                    'Cheking if this Invoice is Fince Charge Invoice.
                    If (Session("IsLateFeeInvoice") = True) Then
                        Session("IR_ProjectInvoiceFile") = "Manual Invoices\Finance Charge Invoice.rpc" 'Added for Finance Charge Reports
                    Else
                        Session("IR_ProjectInvoiceFile") = gf_GetSettings(Session("cnGlobal"), "REPORTS_MANUALINV", "", False, "", False) & ""
                    End If
                    lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" + Session("IR_InvNum").ToString() + "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
                    Exit Sub
                End If

                If (Session("IR_IsJointInv") = True) Then
                    Session("IR_ProjectInvoiceFile") = gf_GetSettings(Session("cnGlobal"), "REPORTS_JOINTINV", "", False, "", False) & ""
                    lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" + Session("IR_InvNum").ToString() + "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
                    Exit Sub
                End If

                ' Assign project invoice file based on template selection from client setup or get it from DB.

                If Not gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate") Is Nothing Then
                    ' A template typed in the grid row wins. A blank or missing template box falls
                    ' back to the per-project lookup.
                    If CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate"), TextBox).Text.Trim = "" Then
                        Session("IR_ProjectInvoiceFile") = gf_GetInvoiceTemplate(dtr(0)("Project ID"), dtr(0)("Inv#"))
                    Else
                        Session("IR_ProjectInvoiceFile") = CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate"), TextBox).Text
                    End If
                Else
                    Session("IR_ProjectInvoiceFile") = gf_GetInvoiceTemplate(dtr(0)("Project ID"), dtr(0)("Inv#"))
                End If
            End If
        End If
        ' These five cells of the selected row are enabled only when posted invoices may be
        ' edited.
        If Session("AllowEditingOfPostedInvoice") = False Then
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(35).Enabled = False
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(36).Enabled = False
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(37).Enabled = False
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(38).Enabled = False
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(39).Enabled = False
        Else
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(35).Enabled = True
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(36).Enabled = True
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(37).Enabled = True
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(38).Enabled = True
            gridIR.Items(gridIR.SelectedIndex).Cells.Item(39).Enabled = True

        End If
        dtIR.Dispose()
        dtr = Nothing

        ' The workflow popup link passes the invoice number as pTEID and is set only when that
        ' number is non-empty.
        If Not Session("IR_InvNum") = "" Then
            lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" + Session("IR_InvNum").ToString() + "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
        End If

    End Sub

    ''' <summary>
    ''' Produces the next free invoice number for a project in the form prefix{number}postfix. A
    ''' project with UseCustomInvNum = -1 supplies the prefix, counter and postfix. Otherwise they
    ''' are parsed from Session("LastInvNum"), which must contain both braces. The counter is
    ''' incremented until neither the plain form nor the zero-padded form exists in
    ''' TransactionTable.
    ''' </summary>
    Private Function ff_funGetNextInvNo(ByVal ProjectID As String) As String
        Dim isProjectInvNumUsed As Boolean
        Dim LastInvNum As String = String.Empty
        Dim InvNumLen As Integer, AddOnlength As Integer
        Dim InvNum As String, InvNumWithAddOn As String, InvNumPrefix As String, InvNumPostFix As String
        Dim InvNumWithZeros As String
        Dim InvoiceNumWithNoPrefixandNoPostFix As String
        Dim NewInvoiceNumber As String = String.Empty
        Dim LastInvoiceNumberWithNoPrefixandNoPostFix As Long
        Dim lcCheckInvoiceNums As String
        Dim lc_result As String
        Dim ldbAdapt As OleDbDataAdapter
        Dim ldt As DataTable
        Dim i As Int16
        Try
            ldbAdapt = New OleDbDataAdapter("SELECT InvPrefix, InvNum, InvPostFix FROM Project WHERE ProjectID='" & ProjectID.Trim().Replace("'", "''") & "' AND UseCustomInvNum=-1", CType(Session("cnGlobal"), OleDbConnection))
            ldt = New DataTable("Project")
            ldbAdapt.Fill(ldt)
            If ldt.Rows.Count > 0 Then
                InvNumPrefix = ldt.Rows(0).Item("InvPrefix").ToString()
                InvoiceNumWithNoPrefixandNoPostFix = ldt.Rows(0).Item("InvNum").ToString()
                InvNumPostFix = ldt.Rows(0).Item("InvPostFix").ToString()
            Else
                LastInvNum = Session("LastInvNum")
                InvNumPrefix = LastInvNum.Substring(0, LastInvNum.IndexOf("{"))
                InvoiceNumWithNoPrefixandNoPostFix = LastInvNum.Substring(LastInvNum.IndexOf("{") + 1, LastInvNum.IndexOf("}") - LastInvNum.IndexOf("{") - 1)
                InvNumPostFix = LastInvNum.Substring(LastInvNum.IndexOf("}") + 1)
            End If

            ' The original digit count sets the padding width, so a counter of "0099" keeps width
            ' 4.
            InvNumLen = InvoiceNumWithNoPrefixandNoPostFix.Length

            Do
                ' Each pass increments the counter and checks it again. For example, "0099"
                ' becomes 100 and is padded with one zero to "0100". With prefix P and postfix S,
                ' both "P100S" and "P0100S" are checked. When the number outgrows the width,
                ' AddOnlength is negative and no zeros are added.
                LastInvoiceNumberWithNoPrefixandNoPostFix = Convert.ToInt64(InvoiceNumWithNoPrefixandNoPostFix) + 1
                InvoiceNumWithNoPrefixandNoPostFix = LastInvoiceNumberWithNoPrefixandNoPostFix.ToString

                InvNumWithAddOn = ""  ' assign to empty; otherwise it will keep on adding 0
                AddOnlength = InvNumLen - InvoiceNumWithNoPrefixandNoPostFix.Length
                For i = 0 To AddOnlength - 1
                    InvNumWithAddOn = InvNumWithAddOn & "0"
                Next

                InvNum = InvNumPrefix & InvoiceNumWithNoPrefixandNoPostFix & InvNumPostFix 'Prefix+invoice Number+Postfix
                InvNumWithZeros = InvNumPrefix & InvNumWithAddOn & InvoiceNumWithNoPrefixandNoPostFix & InvNumPostFix 'Prefix + No 0's + Invoice Number + Postfix

                lcCheckInvoiceNums = "SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum ='" & InvNum.Replace("'", "''") & "' OR TransactionInvNum ='" & InvNumWithZeros.Replace("'", "''") & "';"
                lc_result = gf_ExecuteQueryScalar(lcCheckInvoiceNums, Session("cnGlobal"))
                ' An empty scalar result means neither form exists, so the loop ends with the
                ' braced, padded number. Otherwise it tries the next value.
                If lc_result = "" Then
                    isProjectInvNumUsed = False
                    NewInvoiceNumber = InvNumPrefix & "{" & InvNumWithAddOn & InvoiceNumWithNoPrefixandNoPostFix & "}" & InvNumPostFix
                Else
                    isProjectInvNumUsed = True
                End If
            Loop While isProjectInvNumUsed = True

            ' Only the project's own counter is written back, stored padded so the next call
            ' starts from it. The path that parses Session("LastInvNum") updates nothing.
            If ldt.Rows.Count > 0 Then
                gf_ExecuteQuery(Session("cnGlobal"), "UPDATE Project SET InvNum = '" & (InvNumWithAddOn & InvoiceNumWithNoPrefixandNoPostFix).Replace("'", "''") & "' WHERE ProjectID = '" & ProjectID.Trim().Replace("'", "''") & "';")
            End If

            ldt.Dispose()
            ldbAdapt.Dispose()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

        ' Exceptions are logged, and an empty string means no free number was produced.
        Return NewInvoiceNumber.Trim()
    End Function
#End Region
End Class
