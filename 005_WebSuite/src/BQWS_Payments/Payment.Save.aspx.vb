' Saves a payment entered on this page and then runs the follow-up work. SavePayment reads the
' view-by mode and the client, project, invoice or reference text boxes into Obj_DL_Payment. It
' picks the AR and income accounts from the Project row, falling back to session defaults. It then
' records either a pure retainer or a payment whose unused remainder becomes a retainer, and
' stores the new PayID in ViewState. fp_PostSaveOperations must run after a successful save,
' because it reads that ViewState PayID to relink attachments and email a receipt before reloading
' the grids. The file also holds helpers that collect vendor bill IDs into the session and that
' write and hide a processing panel in the response.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.Script.Services
Imports System.Web
Imports System.Web.Services
Imports System.Linq
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports BQTimeLock2017Netx64
Imports System.Threading
Imports System.IO


Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region " Web Form Designer Generated Code "

#End Region

#Region "Function & Subroutine..."

    ''' <summary>
    ''' The result comes from lf_Result, which the retainer branch sets directly and which is passed
    ''' to SavePaymentTransactionTable in the payment branches; validation stops return False, and a
    ''' caught exception returns whatever lf_Result held when it was thrown.
    ''' </summary>
    Private Function SavePayment() As Boolean
        Dim lDbl_RemainderAmount As Double
        Dim lf_Result As Boolean = False

        'If Viewby dropdownlist index = "Project" or "Client" then insert the text for field "Invoice Number", 
        'in the Field "ProjectsID" or "ClientID" as its value will be null
        Select Case ddViewBy.SelectedIndex
            ' Both IDs are copied into Obj_DL_Payment before the empty check, so they stay on the
            ' object even when the save is refused.
            Case 0, 1 ' Client or Project
                Obj_DL_Payment.ProjectID = txtProjectID.Text.Trim()
                Obj_DL_Payment.ClientID = txtInv_ClientID.Text.Trim()

                ' The refusal only sets window.status in the browser, so the user sees no dialog.
                If txtInv_ClientID.Text.Trim.Length <= 0 Then
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Alert Message", "<script language=Javascript>window.status='Please specify " & Session("Client_CustomLabel") & " ID or Invoice ID'</script>")
                    Return False
                End If

            ' In invoice mode the client comes from a session value and is cleared after one use,
            ' so a later save cannot reuse it; when that value is absent, ProjectID and ClientID
            ' are not assigned here and keep whatever the object already held.
            Case 2 ' Invoices
                If Not IsNothing(Session("Projects_ClientForInvoiceMode")) Then
                    Obj_DL_Payment.ProjectID = txtProjectID.Text.Trim()
                    Obj_DL_Payment.ClientID = Session("Projects_ClientForInvoiceMode")
                    Session("Projects_ClientForInvoiceMode") = Nothing

                End If
                If txtInv_ClientID.Text <> String.Empty Then
                    Obj_DL_Payment.InvoiceNo = txtInv_ClientID.Text.Trim()
                End If

            ' Reference mode mirrors invoice mode, with its own session key, and the text box
            ' supplies the reference number instead.
            Case 3 ' Reference
                If Not IsNothing(Session("Projects_ClientForReferenceMode")) Then
                    Obj_DL_Payment.ProjectID = txtProjectID.Text.Trim()
                    Obj_DL_Payment.ClientID = Session("Projects_ClientForReferenceMode")
                    Session("Projects_ClientForReferenceMode") = Nothing

                End If
                If txtInv_ClientID.Text <> String.Empty Then
                    Obj_DL_Payment.ReferenceNum = txtInv_ClientID.Text.Trim()
                End If

        End Select

        Dim lIncAccountID As String
        Dim lBillingAddID As String
        Dim lBillingAddAcc As String

        ' Single quotes are doubled so the project ID stays inside the SQL literal; an empty
        ' result falls back to ccARAccount.
        lBillingAddAcc = gf_ExecuteQueryScalar("SELECT ARAccountID FROM PROJECT WHERE ProjectID='" + Replace(txtProjectID.Text.Trim, "'", "''") + "';", Session("cnGlobal"))
        If lBillingAddAcc <> "" Then
            Obj_DL_Payment.ARAccountID = lBillingAddAcc
        Else
            Obj_DL_Payment.ARAccountID = ccARAccount
        End If

        ' Retainer, Payment and Writeoff use the project's income account or the session default.
        ' RetainerLiability uses the project's liability account or the default retainer liability
        ' account. Any other method posts to the undeposited funds account.
        If PaymentMethod() = BQENUMS.BQWS_PayMethod.Retainer Or PaymentMethod() = BQENUMS.BQWS_PayMethod.Payment Or PaymentMethod() = BQENUMS.BQWS_PayMethod.Writeoff Then
            lIncAccountID = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM PROJECT WHERE ProjectID='" + Replace(txtProjectID.Text.Trim, "'", "''") + "';", HttpContext.Current.Session("cnGlobal"))
            If lIncAccountID <> "" Then
                Obj_DL_Payment.IncomeAccount = lIncAccountID
            Else
                Obj_DL_Payment.IncomeAccount = HttpContext.Current.Session("cDefaultIncomeAccount")
            End If

        ElseIf PaymentMethod() = BQENUMS.BQWS_PayMethod.RetainerLiability Then
            lBillingAddID = gf_ExecuteQueryScalar("SELECT LiabilityAccountID FROM PROJECT WHERE ProjectID='" + Replace(txtProjectID.Text.Trim, "'", "''") + "';", HttpContext.Current.Session("cnGlobal"))
            If lBillingAddID <> "" Then
                Obj_DL_Payment.IncomeAccount = lBillingAddID
            Else
                Obj_DL_Payment.IncomeAccount = HttpContext.Current.Session("cDefaultRetainerLiabilityAccount")
            End If
        Else
            Obj_DL_Payment.IncomeAccount = HttpContext.Current.Session("cUnDepositedFundAccount")
        End If

        Obj_DL_Payment.PayModifiedBy = Session("gs_UserID")
        ' An empty remainder box counts as 0; only a remainder above 0 later sends the unused
        ' amount to a retainer.
        lDbl_RemainderAmount = 0
        If Me.txtrem.Text = "" Then
            lDbl_RemainderAmount = 0
        Else
            lDbl_RemainderAmount = gf_ConvertUSNumToGlobalDecimal(Me.txtrem.Text)
        End If

        ' After CheckRetainer fails, the message and the reset amount box both use PayAmtApplied
        ' as the available retainer. For example, with 300 available and 500 entered, the box
        ' becomes 300 and the method returns False so the user can resubmit.
        If PaymentMethod() = BQENUMS.BQWS_PayMethod.RetainerLiability Then
            Obj_DL_Payment.PayAmtApplied = gf_ConvertUSNumToGlobalDecimal(Me.txtAmount.Text.Trim())
            If Not Obj_DL_Payment.CheckRetainer() Then
                obj_PM = True
                Dim PayMsg As String = "The retainer Amount available for this " & Session("gs_Project_CusLabels_0")
                PayMsg = PayMsg & " is " & Obj_DL_Payment.PayAmtApplied & " .You are trying to apply a retainer amount of " & HttpUtility.HtmlEncode(Me.txtAmount.Text) & "."
                PayMsg = PayMsg & " This Amount is greater than the available retainer Amount. System will "
                PayMsg = PayMsg & "adjust your entry to match the available retainer Amount."
                Me.txtAmount.Text = Obj_DL_Payment.PayAmtApplied
                Me.lnkCancel.Enabled = True
                Me.chkApplyRet.Checked = False
                ' The message is JavaScript-encoded before being embedded; the script then ticks
                ' chkAutoApply and calls the client-side AutoApply.
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Payment','" & HttpUtility.JavaScriptStringEncode(PayMsg) & "');document.getElementById('chkAutoApply').checked=true; AutoApply()</script>")
                Return False
            End If
        End If

        'Save code
        Try

            ' With the retainer box ticked, the whole entered amount is recorded as a retainer
            ' through SaveRetainerTransactionTable(True), and no invoice payment is saved.
            If Me.chkApplyRet.Checked Then
                Obj_DL_Payment.PayAmtApplied = gf_ConvertUSNumToGlobalDecimal(Me.txtAmount.Text.Trim())
                Obj_DL_Payment.PayMethod = PaymentMethod()
                Obj_DL_Payment.PayRef = Me.txtReference.Text
                Obj_DL_Payment.PayMemo = Me.txtMemo.Text
                Obj_DL_Payment.PayDate = CDate(Me.txtPaymentDate.Text)
                If Obj_DL_Payment.SaveRetainerTransactionTable(True) Then
                    ' When the hidden flag is "True", a WriteChecks pop-up opens to refund the
                    ' retainer from the project's liability account, or from the default retainer
                    ' liability account when the project has none.
                    If hdnShowWriteCheck.Value = "True" Then
                        Dim lSTR As String
                        Dim lStrScript As String
                        Dim PayAccount As String = ""
                        If txtProjectID.Text.Trim() <> "" Then
                            PayAccount = gf_ExecuteQueryScalar("Select LiabilityAccountID from Project Where ProjectID='" & Replace(txtProjectID.Text.Trim(), "'", "''") & "'", HttpContext.Current.Session("cnGlobal"))
                        End If
                        'If lMethod is "Write checks" then set the gs_Acount to the Default Global Retainer Liability Account in case the Project do not have a Retainer Liability Account
                        If PayAccount = "" Then PayAccount = HttpContext.Current.Session("cDefaultRetainerLiabilityAccount")
                        ' Math.Abs makes the debit amount positive, and the payee and account are
                        ' URL-escaped. PayID is passed so the check can refer back to this
                        ' payment. The whole URL is JavaScript-encoded at 140 before it goes into
                        ' window.open.
                        lSTR = "../AccountsPayable/WriteChecks.aspx?CalledFrom=Payment&PayeeID=" + Uri.EscapeDataString(txtInv_ClientID.Text.Trim) + "&DebitAmount=" & Math.Abs(CDbl(gf_ConvertUSNumToGlobalDecimal(txtAmount.Text.Trim))) & "&TransactionMemo=Retainer refund check&AccountID=" & Uri.EscapeDataString(PayAccount) & "&PayID=" & Obj_DL_Payment.PayID.ToString
                        lStrScript = "window.open('" & HttpUtility.JavaScriptStringEncode(lSTR) & "', 'Memorized Check', 'width=960,height=700,left=100,top=200,resizable=yes');"
                        ClientScript.RegisterStartupScript(Me.GetType(), "script", lStrScript, True)

                    End If
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Payment), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Retainer recorded successfully','MID');if(document.getElementById('chkApplyRet') != undefined) {document.getElementById('chkApplyRet').checked=false;}</script>")
                    lf_Result = True
                    ' The event log entry is written only after the retainer save succeeds.
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Payment", "New", txtInv_ClientID.Text.Trim + ":" + txtProjectID.Text.Trim)
                End If
            Else

                ' The payment is saved first, and the remainder becomes a retainer only if that
                ' save set lf_Result. For example, with 1000 received and 800 applied to invoices,
                ' txtrem holds 200, so PayAmtApplied and PayRemainder are both set to 200 for the
                ' retainer row.
                If lDbl_RemainderAmount > 0 Then
                    SavePaymentTransactionTable(lf_Result)
                    Obj_DL_Payment.PayAmtApplied = gf_ConvertUSNumToGlobalDecimal(Me.txtrem.Text.Trim())
                    Obj_DL_Payment.PayRemainder = gf_ConvertUSNumToGlobalDecimal(Me.txtrem.Text.Trim())
                    Obj_DL_Payment.PayMethod = PaymentMethod()
                    Obj_DL_Payment.PayRef = Me.txtReference.Text
                    Obj_DL_Payment.PayMemo = Me.txtMemo.Text
                    Obj_DL_Payment.PayDate = CDate(Me.txtPaymentDate.Text)

                    ' In invoice and reference modes the project ID is set only for the retainer
                    ' save and is blanked again at 170, so the object does not keep it afterwards.
                    If Me.ddViewBy.SelectedIndex = 2 Or Me.ddViewBy.SelectedIndex = 3 Then
                        Obj_DL_Payment.ProjectID = txtProjectID.Text.Trim()
                    End If

                    If lf_Result AndAlso Obj_DL_Payment.SaveRetainerTransactionTable(False) Then
                        Me.Page.ClientScript.RegisterStartupScript(GetType(Payment), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Payment','Payment recorded successfully with unused amount as retainer payment.'); </script>")
                        lf_Result = True
                        WriteToEventLogFile(Session("gs_UserID").ToString(), "Payment", "New", txtInv_ClientID.Text.Trim + ":" + txtProjectID.Text.Trim)
                    End If

                    If Me.ddViewBy.SelectedIndex = 2 Or Me.ddViewBy.SelectedIndex = 3 Then
                        Obj_DL_Payment.ProjectID = String.Empty
                    End If

                Else
                    SavePaymentTransactionTable(lf_Result)
                End If
            End If

            ' fp_PostSaveOperations reads this PayID to relink attachments; it is stored even when
            ' neither save succeeded.
            Me.ViewState("PayID") = Obj_DL_Payment.PayID
        Catch EX As Exception
            ' Exceptions are logged, not rethrown, so the caller sees them only as a False or
            ' partial result.
            gp_LogExceptionHandler(EX, False, "")
        End Try
        Return lf_Result
    End Function

    ''' <summary>
    ''' Collects the distinct, non-null VendorBillIDs of time and expense entries whose transactions
    ''' match the project and invoice and have no PayID yet. Each ID is appended as "{id} ", so
    ''' bills A and B give "{A} {B} ". The field is not reset here, so repeated calls accumulate
    ''' IDs.
    ''' </summary>
    Public Sub fp_GetVBLinkedToPaidInvoices(ByVal pProjectID As String, ByVal pInvNumber As String)
        Dim ldbl_Temp As DataTable
        Dim ls_strSql As String = ""
        Dim i As Integer

        ls_strSql = "SELECT TimeExpense.VendorBillID "
        ls_strSql = ls_strSql & "FROM TransactionTable INNER JOIN TimeExpense ON TransactionTable.TransactionID = TimeExpense.TransactionID "
        ls_strSql = ls_strSql & "WHERE (((TransactionTable.ProjectID)='" & Replace(pProjectID, "'", "''") & "') AND "
        ls_strSql = ls_strSql & "((TransactionTable.TransactionInvNum)='" & Replace(pInvNumber, "'", "''") & "') "
        ls_strSql = ls_strSql & "AND ((TransactionTable.PayID) Is Null)) "
        ls_strSql = ls_strSql & "GROUP BY TimeExpense.VendorBillID "
        ls_strSql = ls_strSql & "HAVING (((TimeExpense.VendorBillID) Is Not Null));"

        ' A missing table or no rows leaves the list unchanged, but it is still copied to the
        ' session.
        ldbl_Temp = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_strSql, True)

        If Not ldbl_Temp Is Nothing Then
            If ldbl_Temp.Rows.Count > 0 Then
                For i = 0 To ldbl_Temp.Rows.Count - 1
                    fs_VendorBillIDList = fs_VendorBillIDList & "{" & ldbl_Temp.Rows(i).Item("VendorBillID").ToString() & "} "
                Next
            End If
        End If
        Session("VendorBillIDList") = fs_VendorBillIDList
        ldbl_Temp = Nothing
    End Sub

    ''' <summary>
    ''' Writes an absolutely positioned div straight into the response with the given text, then
    ''' flushes so the browser can show it while the rest of the request runs.
    ''' </summary>
    Protected Sub ShowWaitPanel(ByVal pTextToDiaplay As String)
        Response.Write("<div id='divProcessing' style='z-index: 5; left: 30%; visibility: visible; position: absolute;top: 5%'>")
        Response.Write("<table bordercolor='#999999' height='100' cellspacing='0' cellpadding='0' width='300' bgcolor='#FFFFFF' border='0'>")
        Response.Write("<tr>")
        Response.Write("<td valign='middle' align='center' width='100%' bgcolor='#FFFFFF' height='100%'>")
        Response.Write("<br>")
        Response.Write("<br>")
        Response.Write("<img src='../Theme/CustomImages/loadingBar.gif' align='middle'>")
        Response.Write("<br>")
        Response.Write("<font face='Lucida Grande, Verdana, Arial, sans-serif' color='#999999' size='2'><b>" & pTextToDiaplay & "</b></font>")
        Response.Write("<br>")
        Response.Write("<br>")
        Response.Write("</td>")
        Response.Write("</tr>")
        Response.Write("</table>")
        Response.Write("</div>")
        Response.Write("<script> ")
        Response.Write(" var mydiv = document.getElementById('divProcessing'); ")
        Response.Write("</script>")
        Response.Write("<script language=javascript>")
        Response.Write("function ShowProcessingDiv() ")
        Response.Write("{ ")
        Response.Write(" mydiv.style.visibility = 'visible'; ")
        Response.Write("}")
        Response.Write("ShowProcessingDiv(); ")
        Response.Write("</script>")
        Response.Flush()
    End Sub

    ''' <summary>
    ''' This only works if ShowWaitPanel has already written divProcessing into the same page;
    ''' otherwise getElementById finds nothing.
    ''' </summary>
    Protected Sub HideWaitPanel()
        Response.Write("<script language='javascript'>")
        Response.Write(" document.getElementById('divProcessing').style.visibility = 'hidden';")
        Response.Write("</script>")
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: journal, time/expense and expense-log disbursements for the PayID,
    ''' clearing hdnjson, relinking files, clearing the save state, the receipt email and the grid
    ''' reload.
    ''' </summary>
    Public Function fp_PostSaveOperations()
        fp_SaveJournal()

        Obj_DL_Payment.SaveTEAndELDisbursements(fdt_PayDetails, Obj_DL_Payment.PayID.ToString)

        If hdnjson.Value <> "" Then
            hdnjson.Value = ""
        End If

        'Refresh linked files
        If Session("HasLinkedFiles") IsNot Nothing Then
            ' Attachments uploaded before the first save are moved from the placeholder ID to the
            ' new PayID. In edit mode, files linked to the previous PayID are moved as well. Both
            ' need ViewState PayID set by SavePayment.
            If Session("HasLinkedFiles") = True Then
                fp_UpdateLinkedFileRecords(Me.ViewState("PayID").ToString())
            End If
        End If
        If Me.ViewState("fb_IsInEditMode") = True Then
            fp_UpdateLinkedFileRecords(Me.ViewState("PayID").ToString(), Session("PrevPayID"))
        End If

        ' Cleared so the next save on this page starts without a pending PayID or linked-file
        ' flag.
        Me.ViewState("PayID") = Nothing
        Session("HasLinkedFiles") = False

        ' Blocks the request thread for four seconds before the receipt step.
        System.Threading.Thread.Sleep(4000)

        'Code to send Email receipt to client here
        If Not ((ddPayMethod.SelectedItem.Text.Trim() = "Credit") Or (ddPayMethod.SelectedItem.Text.Trim() = "Writeoff") Or (ddPayMethod.SelectedItem.Text.Trim() = "Debit") Or (ddPayMethod.SelectedItem.Text.Trim() = "Use Retainer") Or (ddPayMethod.SelectedItem.Text.Trim() = "NSF")) Then
            If Me.ViewState("fb_IsInEditMode") <> True Then
                fp_SendPaymentReceipt(Obj_DL_Payment.PayID.ToString)
            End If
        End If

        Me.ViewState("fb_IsInEditMode") = False

        RefreshGridP()
        'Reload the Previous Payments on the screen

        If ddViewBy.SelectedIndex = 0 Then
            GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
        ElseIf ddViewBy.SelectedIndex = 1 Then
            GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)
        End If

    End Function

    ''' <summary>
    ''' Without an old ID, payment attachments stored under the placeholder record ID take the new
    ''' ID; with one, attachments already linked to the old ID are moved. Both updates apply only to
    ''' Payment entries.
    ''' </summary>
    Private Sub fp_UpdateLinkedFileRecords(ByVal pNewLinkRecID As String, Optional ByVal OldlinkedRecID As String = "")
        Dim ls_SQL As String

        If OldlinkedRecID <> "" Then
            ls_SQL = "UPDATE LinkedFiles "
            ls_SQL = ls_SQL & "SET LinkedRecordID = '" & Replace(pNewLinkRecID, "'", "''") & "' "
            ls_SQL = ls_SQL & "WHERE (LinkedRecordID = '" & Replace(OldlinkedRecID, "'", "''") & "') "
            ls_SQL = ls_SQL & "AND (EntryType = " & FileAttachmentEntryType.Payment & ");"
        Else
            ls_SQL = "UPDATE LinkedFiles "
            ls_SQL = ls_SQL & "SET LinkedRecordID = '" & Replace(pNewLinkRecID, "'", "''") & "' "
            ls_SQL = ls_SQL & "WHERE (LinkedRecordID = '{}UnSavedPaymentAttachments{}') "
            ls_SQL = ls_SQL & "AND (EntryType = " & FileAttachmentEntryType.Payment & ");"
        End If

        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQL)
    End Sub

    ''' <summary>
    ''' The retainer checkbox picks which setting controls the email; an empty or 0 setting sends
    ''' nothing, and a non-numeric one makes CInt throw.
    ''' </summary>
    Private Function fp_SendPaymentReceipt(ByVal pPayIDGUID As String)
        Dim ls_Reportname As String
        Dim ls_MailIDinSettings As String = ""
        Dim ls_MailID As String = ""
        Dim ls_FileNames() As String
        Dim ls_ReportPaths() As String
        Dim ls_Subject As String = ""
        Dim lStr_SQL_Temp As String

        Select Case chkApplyRet.Checked = True
            Case True
                ls_MailIDinSettings = gf_GetSettings(Session("cnGlobal"), "GENERAL_EMAIL_RETAINER_RECEIPT", "0", False, "", False)
            Case False
                ls_MailIDinSettings = gf_GetSettings(Session("cnGlobal"), "GENERAL_EMAIL_INVOICE_ON_PAYMENT_RECEIVE", "0", False, "", False)
        End Select

        If ls_MailIDinSettings.ToString.Trim() = "" Then Exit Function
        If CInt(ls_MailIDinSettings) = 0 Then Exit Function

        If Me.txtInv_ClientID.Text.Trim <> "" Then
            ' The client's own email is tried first, then the main contact's email (CliConMain =
            ' -1); with neither, no receipt is sent.
            ls_MailID = gf_ExecuteQueryScalar("SELECT ClientEmail FROM Client WHERE ClientID = '" & Replace(Me.txtInv_ClientID.Text.Trim, "'", "''") & "';", Session("cnGlobal"))

        End If

        If ls_MailID.Trim() = "" Then
            lStr_SQL_Temp = "SELECT CliConEmail FROM ClientContact WHERE ClientID='" & Replace(Me.txtInv_ClientID.Text.Trim, "'", "''") & "' AND CliConMain=-1;"
            ls_MailID = gf_ExecuteQueryScalar(lStr_SQL_Temp, Session("cnGlobal"))
        End If

        If ls_MailID.Trim() = "" Then
            Exit Function
        End If

        ls_Reportname = String.Empty
        Select Case chkApplyRet.Checked = True
            Case True
                ls_Reportname = Session("ReportsPath") & "Payment\Retainer Payment Receipt.rpl"
                ' Joins the recipient address, the subject and the message text with tab
                ' characters into a single string for gp_PrintReport; the amount is formatted as
                ' currency using the session's decimal places.
                ls_Subject = ls_MailID & "" & vbTab & vbTab
                ls_Subject = ls_Subject & " Thank you for your retainer payment. " & vbTab & " Thank you for your retainer payment of " & FormatCurrency(gf_ConvertUSNumToGlobalDecimal(txtAmount.Text), CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))) & "."
            Case False
                ls_Reportname = Session("ReportsPath") & "Payment\Invoice Payment Details.rpl"
                ls_Subject = ls_MailID & "" & vbTab & vbTab
                ls_Subject = ls_Subject & " Thank you for your payment " & vbTab & " Thank you for your payment of " & FormatCurrency(gf_ConvertUSNumToGlobalDecimal(txtAmount.Text), CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))) & " against the Invoice no. " & Obj_DL_Payment.InvoiceNo
        End Select

        ' Both arrays start with one element before gp_PrintReport receives them.
        ReDim ls_FileNames(0)
        ReDim ls_ReportPaths(0)

        ' The selection formula limits the report to transaction rows whose PayID equals the
        ' braced GUID, for example {TransactionTable.PayID} = '{<guid>}'.
        gp_PrintReport("EMAIL", ls_Reportname, "{TransactionTable.PayID} = '{" & pPayIDGUID & "}'", 0,
                       ls_FileNames, ls_ReportPaths, ls_Subject, False,
                       "", False, Nothing, True, False, "", Obj_DL_Payment.InvoiceNo, "")

    End Function

#End Region


End Class
End Namespace
