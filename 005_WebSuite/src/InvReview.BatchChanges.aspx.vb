' Handles the invoice review grid's recipient links, batch change action, filter reset, void link
' and per-row custom fields. Each recipient link checks SMTP settings and counts the checked grid
' rows. It then sends one invoice through fp_EmailInvoices_OrCreatePDF or a batch through
' fp_BatchEmailInvoices, and saves the chosen recipient under the IREmailTo user setting. The
' batch change path starts in fp_change, which reads the chosen actions from
' Session("InvChangeParameters") and calls the date, template, memo and post helpers for each
' checked row; each helper builds its own UPDATE against TransactionTable or Project on the
' Session("cnGlobal") connection. Rows are matched to the cached Session("dtIR") table through the
' grid's Row key, and session Allow flags gate each edit.
#Region "Imports"
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Math
Imports System.Web.HttpContext
Imports System.Collections.Specialized
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.WebControl
#End Region

Partial Public Class InvReview
    Inherits BasePage

#Region "Global Variable "

#End Region
    ''' <summary>
    ''' With zero rows selected this handler only shows an alert, and it saves the recipient setting
    ''' before sending. The other recipient handlers have no zero check, so with nothing selected
    ''' they fall into the single-email branch.
    ''' </summary>
    Protected Sub lnkClient_Click(sender As Object, e As System.EventArgs) Handles lnkClient.Click
        If clsSMTPEmail.ValidateSMTPSettings() = False Then
            Exit Sub
        End If
        ' Emptied on every click so that eligibility entries gathered by an earlier send are not
        ' reused by this one.
        IsBatchInvoiceEligible_Client.Clear()
        Dim li_NoOfInvoices As Integer = fp_getGridSelectedItemsCount() 'To get number of selected invoices -which are present in the grid

        If li_NoOfInvoices = 0 Then
            Alert.Show("Please select atleast one invoice record.", "", False, "", Page.Title)

        ElseIf li_NoOfInvoices = 1 Then

            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "IREmailTo", "Client", True, Session("gs_UserID").ToString, False)

            fp_EmailInvoices_OrCreatePDF(True, "Client", "EMAIL") 'Single Email
        Else

            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "IREmailTo", "Client", True, Session("gs_UserID").ToString, False)

            fp_BatchEmailInvoices("Client") 'Batch Email
        End If
        ' Reset after either path. An SMTP validation failure exits above and leaves the flag as
        ' it was.
        Session("BatchInvoiceProcessing") = False
    End Sub

    ''' <summary>
    ''' Same flow as the client link, except that the setting value ClientManager (no space) is
    ''' saved after the send, while the routing label passed on keeps its space.
    ''' </summary>
    Protected Sub lnkClientManager_Click(sender As Object, e As System.EventArgs) Handles lnkClientManager.Click
        If clsSMTPEmail.ValidateSMTPSettings() = False Then
            Exit Sub
        End If
        IsBatchInvoiceEligible_Client.Clear()
        Dim li_NoOfInvoices As Integer = fp_getGridSelectedItemsCount() 'To get number of selected invoices -which are present in the grid

        ' More than one row goes to the batch path; one row or none goes to the single-invoice
        ' path.
        If li_NoOfInvoices > 1 Then
            fp_BatchEmailInvoices("Client Manager") 'Batch Email
        Else
            fp_EmailInvoices_OrCreatePDF(True, "Client Manager", "EMAIL") 'Single Email
        End If
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "IREmailTo", "ClientManager", True, Session("gs_UserID").ToString, False)
        Session("BatchInvoiceProcessing") = False
    End Sub

    Private Sub lnkProjectManager_Click(sender As Object, e As System.EventArgs) Handles lnkProjectManager.Click
        If clsSMTPEmail.ValidateSMTPSettings() = False Then
            Exit Sub
        End If
        IsBatchInvoiceEligible_Client.Clear()
        Dim li_NoOfInvoices As Integer = fp_getGridSelectedItemsCount() 'To get number of selected invoices -which are present in the grid
        If li_NoOfInvoices > 1 Then
            fp_BatchEmailInvoices("Project Manager") 'Batch Email
        Else
            fp_EmailInvoices_OrCreatePDF(True, "Project Manager", "EMAIL") 'Single Email
        End If
        ' Saved after the branch runs, whatever the send path did, including when it only showed
        ' an alert.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "IREmailTo", "ProjectManager", True, Session("gs_UserID").ToString, False)
        Session("BatchInvoiceProcessing") = False
    End Sub

    ''' <summary>
    ''' The Other label is handled by fp_BatchEmailInvoices without the hdnAttachMultiple check and
    ''' without setting BatchToSel.
    ''' </summary>
    Private Sub lnkOther_Click(sender As Object, e As System.EventArgs) Handles lnkOther.Click
        If clsSMTPEmail.ValidateSMTPSettings() = False Then
            Exit Sub
        End If
        IsBatchInvoiceEligible_Client.Clear()
        Dim li_NoOfInvoices As Integer = fp_getGridSelectedItemsCount() 'To get number of selected invoices -which are present in the grid
        If li_NoOfInvoices > 1 Then
            fp_BatchEmailInvoices("Other") 'Batch Email
        Else
            fp_EmailInvoices_OrCreatePDF(True, "Other", "EMAIL") 'Single Email
        End If

        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "IREmailTo", "Other", True, Session("gs_UserID").ToString, False)
        Session("BatchInvoiceProcessing") = False
    End Sub

    ''' <summary>
    ''' sender is a recipient label, not a control, and it is matched case-insensitively. Products
    ''' flagged BAS or PRO stop here with a notice before any session or view state is changed.
    ''' </summary>
    Private Sub fp_BatchEmailInvoices(ByVal sender As String)
        'Raising error here - because sending batch email opens an attachment window for every selected invoice
        If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "PRO" Then
            Dim ErrStrForNonEnterprise As String = "Invoice Batch Email feature is only available in <b>Enterprise</b> version.For more information, please contact sales@vendor.example."
            Alert.Show(ErrStrForNonEnterprise, "alert", False, "MID", "Information")
            Exit Sub
        End If
        'Raising error end here
        Session("BatchInvoiceProcessing") = True
        ' Cleared first so that a label kept from an earlier manager run cannot reach a Client or
        ' Other batch.
        ViewState("OtherFrom") = Nothing

        ' Each branch prepares the files with fp_PreProcessingBatchInvoicing and then sends with
        ' fp_SendBatchEmailInvoices, in that order, using the same recipient key for both calls.
        Select Case sender.ToString().ToUpper()
            Case "CLIENT"
                Session("BatchToSel") = "Client"
                fp_PreProcessingBatchInvoicing("Client") 'Batch process of Client and saving them to a temp folder
                fp_SendBatchEmailInvoices(True, "Client", "EMAIL") 'notIntegration --Batch attachment process & batch attachment viewing window invoke
            Case "CLIENT MANAGER"
                ' hdnAttachMultiple holds "true" or "false" text, which VB coerces to Boolean for
                ' this test. True keeps the manager as its own recipient type; false reroutes the
                ' batch as Other and keeps the original label in ViewState("OtherFrom").
                If (hdnAttachMultiple.Value) = True Then
                    Session("BatchToSel") = "ClientManager"
                    fp_PreProcessingBatchInvoicing("ClientManager") 'Batch process of ClientManager and saving them to a temp folder
                    fp_SendBatchEmailInvoices(True, "ClientManager", "EMAIL") 'notIntegration --Batch attachment process & batch attachment viewing window invoke
                ElseIf hdnAttachMultiple.Value = False Then
                    ViewState("OtherFrom") = "Client Manager"
                    Session("BatchToSel") = "Other"
                    fp_PreProcessingBatchInvoicing("Other")
                    fp_SendBatchEmailInvoices(True, "Other", "EMAIL")
                End If
            Case "PROJECT MANAGER"
                If (hdnAttachMultiple.Value) = True Then
                    Session("BatchToSel") = "ProjectManager"
                    fp_PreProcessingBatchInvoicing("ProjectManager") 'Batch process of ProjectManager and saving them to a temp folder
                    fp_SendBatchEmailInvoices(True, "ProjectManager", "EMAIL") 'notIntegration --Batch attachment process & batch attachment viewing window invoke
                ElseIf (hdnAttachMultiple.Value) = False Then
                    ViewState("OtherFrom") = "Project Manager"
                    Session("BatchToSel") = "Other"
                    fp_PreProcessingBatchInvoicing("Other")
                    fp_SendBatchEmailInvoices(True, "Other", "EMAIL")
                End If
            ' BatchToSel is not updated here, so it keeps whatever value an earlier batch left in
            ' the session.
            Case "OTHER"
                fp_PreProcessingBatchInvoicing("Other") 'Batch process of Other and saving them to a temp folder
                fp_SendBatchEmailInvoices(True, "Other", "EMAIL") 'notIntegration --Batch attachment process & batch attachment viewing window invoke
        End Select
        Session("BatchInvoiceProcessing") = False
    End Sub
    ''' <summary>
    ''' Always takes the single-invoice path with the No Preview label, whatever the number of
    ''' checked rows.
    ''' </summary>
    Private Sub lnkSWPreview_Click(sender As Object, e As EventArgs) Handles lnkSWPreview.Click
        fp_EmailInvoices_OrCreatePDF(True, "No Preview", "EMAIL")
    End Sub
#Region "reset multiple invoice email "
    ''' <summary>
    ''' Restores the multiple-invoice state: no selection count, attach-multiple off, and
    ''' g_ReportObject emptied when it holds entries.
    ''' </summary>
    Private Sub fp_resetMultipleInvEmail()
        hdnMultipleSelected.Value = 0
        hdnAttachMultiple.Value = "false"
        If g_ReportObject IsNot Nothing AndAlso g_ReportObject.Count > 0 Then
            g_ReportObject.Clear()
        End If
    End Sub
#End Region

#Region " Action Menu "
    'procedures - fp_changeTemplate,fp_DateBatchChange,fp_ChangeMemo,fp_PostUnpost
#Region " Batch Changing"

    ''' <summary>
    ''' After splitting on Chr(254), indices 0 to 4 are the flags for date, template, transaction
    ''' memo, client memo and post, and indices 5 to 9 hold the matching values; index 9 is Post to
    ''' post, anything else unposts. For example, flags True, False, False, False, True with index 9
    ''' Post give each checked row the date in index 5 and then post it.
    ''' </summary>
    Private Sub fp_change()

        Dim dtrCurrRow As DataRow()
        Dim dtIR As DataTable
        Dim strSplit() As String
        Dim i As Int32
        Dim li_CurrRow As Int32

        ' One Try block covers the whole loop. An exception stops the run at that row: rows
        ' already handled keep their updates and later rows are skipped.
        Try
            dtIR = Session("dtIR")

            If fp_getGridSelectedItemsCount() = 0 Then
                Alert.Show("Unable To apply changes,Please Select row(s) To change first.", "", False, "", Page.Title)
                Exit Sub
            End If
            strSplit = Nothing
            strSplit = Session("InvChangeParameters").ToString.Split(Chr(254))
            ' An empty parameter string means no action was chosen, so nothing is changed.
            If Session("InvChangeParameters") = "" Then
                Exit Sub
            End If


            Dim strTransactionID As String = ""
            'loop through each item in grid checks or not
            'batch process each invoice in the invoice to send list
            For i = 0 To gridIR.Items.Count - 1
                With gridIR
                    ' Cells(27) carries the row key that matches the Row column of the cached dtIR
                    ' table. The helpers read element 0 of the Select result, so the key must
                    ' match at least one row.
                    If CType(gridIR.Items(i).Cells(1).FindControl("chkSelected"), CheckBox).Checked Then


                        li_CurrRow = CType(gridIR.Items(i).Cells(27).Text, Integer)
                        dtrCurrRow = dtIR.Select("Row= " & li_CurrRow) 'get the current position for the invoice no from the grid

                        ' The flags are text compared with True and are converted by VB. The steps
                        ' run in a fixed order (date, template, memos, post). Every helper reads
                        ' the cached dtIR row, not the database, so the checks see the values as
                        ' they were loaded.
                        If strSplit(0) = True Then 'Change Date
                            fp_DateBatchChange(CType(strSplit(5), DateTime), li_CurrRow, gridIR.Items(i), dtrCurrRow)
                        End If

                        If strSplit(1) = True Then 'Change Template
                            ' With no Mode set, template changes apply only for the Enterprise
                            ' product; with any Mode set they always apply.
                            If Session("Mode") = "" AndAlso UCase(System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName")) = UCase("Enterprise") Then
                                fp_changeTemplate(strSplit(6), li_CurrRow, gridIR.Items(i), dtrCurrRow)
                            ElseIf Session("Mode") <> "" Then
                                fp_changeTemplate(strSplit(6), li_CurrRow, gridIR.Items(i), dtrCurrRow)
                            End If
                        End If

                        If strSplit(2) = True Then 'Insert Transaction Memo
                            fp_ChangeMemo("TransactionMemo", strSplit(7), CType(gridIR.Items(i).FindControl("txtInvoiceNo"), TextBox).Text, li_CurrRow, dtrCurrRow)
                        End If

                        If strSplit(3) = True Then 'Insert Cleint Memo
                            fp_ChangeMemo("TransactionMemo2", strSplit(8), CType(gridIR.Items(i).FindControl("txtInvoiceNo"), TextBox).Text, li_CurrRow, dtrCurrRow)
                        End If

                        If strSplit(4) = True Then 'Send to Bill
                            If strSplit(9) = "Post" Then
                                fp_PostUnpost(True, li_CurrRow, gridIR.Items(i), dtrCurrRow) 'pass the true when posting the invoice
                            Else
                                fp_PostUnpost(False, li_CurrRow, gridIR.Items(i), dtrCurrRow) 'pass the false when unposting the invoice
                            End If
                        End If
                        ' Runs after all the chosen updates for the row. The TransactionID is
                        ' looked up again by the invoice number shown in the grid and passed to
                        ' gp_InsertInvoicesIntoAR.
                        strTransactionID = gf_ExecuteQueryScalar("SELECT TransactionID FROM TransactionTable WHERE TransactionInvNum='" & CType(gridIR.Items(i).FindControl("txtInvoiceNo"), TextBox).Text.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDbConnection))
                        gp_InsertInvoicesIntoAR(strTransactionID, False, Nothing)
                    End If

                End With 'over grid
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try
    End Sub
#Region " Other Actions"


    ''' <summary>
    ''' Only rows whose send-bill value is not B are redated. The closing-date test uses the date
    ''' currently in the grid's text box, not the new date. An invoice already on or before the
    ''' closing date is never moved, while a later one may be moved to any date.
    ''' </summary>
    Private Sub fp_DateBatchChange(ByVal dt_Changedate As DateTime, ByVal li_CurrRow As Int32, ByRef row As DataGridItem, ByVal pldr As DataRow())

        Dim strCurrInvNo As String = ""
        Dim txtBox As TextBox = CType(row.FindControl("txtInvoiceDate"), TextBox)

        If (pldr(0)("TransactionInvSendBill") & "") <> "B" Then
            ' An empty closing date turns this test off. Approved invoices (status 2) are left as
            ' they are unless editing approved invoices is allowed.
            If Session("gs_ClosingDate").ToString() <> "" AndAlso CType(txtBox.Text, Date) <= CType(Session("gs_ClosingDate"), Date) Then
                Exit Sub
            End If

            If Session("AllowEditingofApprovedInvoice_IR") = False And pldr(0)("ApprovalStatus") = "2" Then
                Exit Sub
            End If


            strCurrInvNo = CType(row.FindControl("txtInvoiceNo"), TextBox).Text
            Dim strSql As String = ""
            ' The SQL Server path passes the date as a quoted string; the other path uses
            ' Access-style #date# literals.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSql = "UPDATE TransactionTable "
                strSql = strSql & "Set TransactionTable.InvoiceDate = '" & MakeUSDATE(dt_Changedate, False) & "' "
                strSql = strSql & "WHERE TransactionTable.TransactionInvNum='" & strCurrInvNo.Replace("'", "''") & "';"
            Else
                strSql = "UPDATE TransactionTable "
                strSql = strSql & "SET TransactionTable.InvoiceDate = #" & MakeUSDATE(dt_Changedate, False) & "# "
                strSql = strSql & "WHERE TransactionTable.TransactionInvNum ='" & strCurrInvNo.Replace("'", "''") & "';"
            End If
            ' The statement is built for each eligible row but runs only when the user may change
            ' invoice dates.
            If Session("AllowChangeInvoiceDate_IR") = True Then
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' lb_Post True posts (flag B) and False unposts (flag Y). Unposting needs the row to be
    ''' posted, editing of posted invoices allowed and nothing paid. Posting only needs
    ''' AllowToPostInvoices_IR and does not check the current flag, so an already posted row is
    ''' written B again.
    ''' </summary>
    Private Sub fp_PostUnpost(ByVal lb_Post As Boolean, ByVal li_CurrRow As Int32, ByRef row As DataGridItem, ByVal pldr As DataRow())
        Dim lb_Void As Boolean
        Dim lb_JointInv As Boolean
        Dim lb_VoidCurInv As Boolean = True

        If lb_Post = True AndAlso Session("AllowToPostInvoices_IR") = False Then
            Exit Sub
        End If

        Dim strSql As String
        Dim strCurrInvNo As String = CType(row.FindControl("txtInvoiceNo"), TextBox).Text
        ' Invoice numbers starting with < are left untouched in both directions.
        If strCurrInvNo.Substring(0, 1) = "<" Then
            Exit Sub
        End If

        Dim strWhere As String
        If lb_Post = False Then
            If ((pldr(0)("TransactionInvSendBill") & "") = "B") Then 'unpost
                If Session("AllowEditingOfPostedInvoice") = False Then
                    Exit Sub
                End If
                ' Paid is parsed as a Double, and any amount above zero blocks unposting.
                If Double.Parse(pldr(0)("Paid")) > 0 Then
                    Exit Sub
                End If
                lb_JointInv = False
                ' Cells(32) holds the joint flag as text and is converted to Boolean, so "-1"
                ' gives True. A single invoice is matched by its braced TransactionID; a joint
                ' invoice is matched by its number across all of its rows that have no PayID.
                lb_JointInv = row.Cells(32).Text
                If lb_JointInv = False Then
                    strWhere = " WHERE (TransactionTable.TransactionID = '{" & pldr(0)("TransactionID").ToString().Replace("'", "''") & "}') "
                ElseIf lb_JointInv = lb_VoidCurInv Then

                    strWhere = " WHERE (TransactionTable.TransactionInvNum = '" + strCurrInvNo.Trim.Replace("'", "''") + "' "
                    strWhere = strWhere & " AND (TransactionTable.PayID is Null ))"
                End If
                strSql = "UPDATE TransactionTable "
                strSql = strSql & "SET TransactionTable.TransactionInvSendBillFlag = 'Y' "
                strSql = strSql & strWhere & ";"
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSql)
                Exit Sub
            Else
                If ((pldr(0)("TransactionInvSendBill") & "") <> "B") Then 'unpost,already unposted
                    Exit Sub
                End If
            End If
        End If

        If strCurrInvNo.Substring(0, 1) = "<" Then
            lb_Void = True
        Else
            lb_Void = False
        End If

        If lb_Void = False Then
            lb_JointInv = False
            lb_JointInv = row.Cells(32).Text
            If lb_JointInv = False Then
                strWhere = " WHERE (TransactionTable.TransactionID = '{" & pldr(0)("TransactionID").ToString().Replace("'", "''") & "}') "
            ElseIf lb_JointInv = lb_VoidCurInv Then

                strWhere = " WHERE (TransactionTable.TransactionInvNum = '" + strCurrInvNo.Trim.Replace("'", "''") + "' "
                strWhere = strWhere & " AND (TransactionTable.PayID is Null ))"
            End If
            'post
            strSql = "UPDATE TransactionTable "
            ' Posting uses the same WHERE rule as unposting, so the unpaid rows of a joint invoice
            ' are all flagged B together.
            strSql = strSql & "SET TransactionTable.TransactionInvSendBillFlag = 'B' "
            strSql = strSql & strWhere & ";"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSql)
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Returns the next free custom invoice number. strMid must be numeric text; it is incremented,
    ''' zero-padded back to its original width, and both the padded and unpadded forms are checked
    ''' against TransactionTable. Example: INV, 0099 and an empty end give the candidates INV100 and
    ''' INV0100; if neither exists, the result is INV{0100}, with the padded number wrapped in
    ''' braces.
    ''' </summary>
    Private Function fp_CustomInvoice(ByVal strStart As String, ByVal strMid As String, ByVal strEnd As String) As String

        'finds a new unique custom invoice no
        Dim li_numlength As Int32
        Dim li_strlength As Int32
        Dim li_counter As Int16
        Dim strNewInvoice As String
        Dim strNewInvoice2 As String
        Dim lb_NewInvoice As Boolean
        Dim ls_found As String
        Dim strReturn As String
        Dim strTemp As String

        li_numlength = strMid.Length

        Do
            'increment the number by 1
            strMid = (Convert.ToInt64(strMid) + 1).ToString()

            'adjust the differance between the string lengths of the updates and original numeric parts
            strTemp = ""
            ' Negative when the number has grown past its original width (9 becoming 10), in which
            ' case no zeros are added.
            li_strlength = li_numlength - strMid.Length
            For li_counter = 0 To li_strlength - 1
                strTemp = strTemp & "0"
            Next

            'string representation with and without padded zeros
            strNewInvoice = strStart & strMid & strEnd
            strNewInvoice2 = strStart & strTemp & strMid & strEnd

            'make sure it doesn't exist
            lb_NewInvoice = False

            ' lb_NewInvoice is reset just above, so the lookup always runs. A match sets it True
            ' and the loop tries the next number.
            If lb_NewInvoice = False Then

                ls_found = gf_ExecuteQueryScalar("SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum ='" & strNewInvoice.Replace("'", "''") & "' OR TransactionInvNum ='" & strNewInvoice2.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                If ls_found = "" Then
                    strReturn = strStart & "{" & strTemp & strMid & "}" & strEnd
                Else
                    lb_NewInvoice = True
                End If
            End If
        Loop Until lb_NewInvoice = False

        Return strReturn
    End Function

    ''' <summary>
    ''' Writes the template file name onto Project rows, so it changes the template for every
    ''' invoice of those projects, not just this one. Posted invoices are skipped unless editing of
    ''' posted invoices is allowed.
    ''' </summary>
    Private Sub fp_changeTemplate(ByVal ls_Template As String, ByVal li_CurrRow As Int32, ByRef row As DataGridItem, ByVal pldr As DataRow())

        Dim ls_SelProjIDs As String
        Dim ls_SQL As String

        If ((pldr(0)("TransactionInvSendBill") & "") = "B") Then
            If Session("AllowEditingOfPostedInvoice") = False Then
                Exit Sub
            End If
        End If

        Try
            'the update sql is different for invoice or mem inv
            If row.Cells(33).Text = "-1" Then
                ls_SQL = "UPDATE Project SET ProjectMIFile='" & ls_Template.Replace("'", "''") & "'"
            ElseIf row.Cells(32).Text = "-1" Then
                ls_SQL = "UPDATE Project SET ProjectJointInvFile='" & ls_Template.Replace("'", "''") & "'"
            Else
                ls_SQL = "UPDATE Project SET ProjectInvoiceFile='" & ls_Template.Replace("'", "''") & "'"
            End If

            'where statement
            If row.Cells(32).Text = "-1" Then
                'get the selected prjs for this jnv
                'convert to a string that can be used in the sql below
                ls_SelProjIDs = pldr(0)("ProjIDJoint")
                ' ProjIDJoint is a pipe-separated project list: P1|P2 becomes 'P1','P2' for the IN
                ' clause.
                ls_SelProjIDs = "'" & ls_SelProjIDs.Replace("'", "''").Replace("|", "','") & "'"
                'updates using the joint prjs
                ls_SQL = ls_SQL & " WHERE ProjectID IN(" & ls_SelProjIDs & ");"
            Else
                'updates using the projid - same value for inv & memo
                ls_SQL = ls_SQL & " WHERE ProjectID='" & row.Cells(4).Text.Replace("'", "''") & "';"
            End If

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQL)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    '--Batch Process of BatchChange Action
    Private Sub fp_ChangeMemo(ByVal ls_FieldValue As String, ByVal ls_memo As String, ByVal strInvNos As String, ByVal li_CurrRow As Int32, ByVal pldr As DataRow())

        If ((pldr(0)("TransactionInvSendBill") & "") = "B") Then
            If Session("AllowEditingOfPostedInvoice") = False Then
                Exit Sub
            End If
        End If

        If Double.Parse(pldr(0)("Paid")) > 0 Then
            Exit Sub
        End If

        Try
            Dim strSql As String
            strSql = "UPDATE TransactionTable "
            strSql = strSql & "SET TransactionTable." & ls_FieldValue & "='" & ls_memo.Replace("'", "''") & "' "
            strSql = strSql & "WHERE TransactionTable.TransactionInvNum='" & strInvNos.Replace("'", "''") & "';"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSql)
        Catch ex As Exception
            ' Errors are caught here, so a failed memo update shows an alert for that invoice and
            ' fp_change carries on with the next step and row.
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("Unable to update the memo for invoice " & strInvNos & ".", "", False, "", Page.Title)
        End Try

    End Sub

#End Region

#End Region


    ''' <summary>
    ''' Runs before each render. For every grid row a new clsCustomFields is bound to the five
    ''' txtOther text boxes for the Invoice module and told whether this is a postback; it then
    ''' builds its list and renders the fields.
    ''' </summary>
    Private Sub gridIR_PreRender(sender As Object, e As EventArgs) Handles gridIR.PreRender

        Dim iCount As Integer = 0
        For iCount = 0 To gridIR.Items.Count - 1
            gi_CustomCount = 5
            objCustomUIIR = New clsCustomFields()
            Dim txtCustomOne As TextBox = TryCast(gridIR.Items(iCount).FindControl("txtOther1"), TextBox)
            Dim txtCustomTwo As TextBox = TryCast(gridIR.Items(iCount).FindControl("txtOther2"), TextBox)
            Dim txtCustomThree As TextBox = TryCast(gridIR.Items(iCount).FindControl("txtOther3"), TextBox)
            Dim txtCustomFour As TextBox = TryCast(gridIR.Items(iCount).FindControl("txtOther4"), TextBox)
            Dim txtCustomFive As TextBox = TryCast(gridIR.Items(iCount).FindControl("txtOther5"), TextBox)

            objCustomUIIR.CustomTextBoxes = {txtCustomOne, txtCustomTwo, txtCustomThree, txtCustomFour, txtCustomFive}
            objCustomUIIR.CustomModuleID = "Invoice"


            objCustomUIIR.IsPagePostBack = Page.IsPostBack

            If Not objCustomUIIR Is Nothing Then
                objCustomUIIR.CreateCustomList(True)
                objCustomUIIR.RenderCustomFields("")
            End If
        Next
    End Sub
#Region " Reset /Clear All"

    ''' <summary>
    ''' Clears every filter check box and text box, saves an empty IR_DisplaySettings value for the
    ''' user, then refills the drop-down filters.
    ''' </summary>
    Private Sub fp_ClearAll()

        chkInv.Checked = False
        chkProj.Checked = False
        chkClient.Checked = False
        chkISO.Checked = False
        chkISC.Checked = False
        chkPrinted.Checked = False
        chkUnprinted.Checked = False
        chkDraftInv.Checked = False
        chkShowLateFeeInv.Checked = False
        chkShowVoidInvoices.Checked = False
        chkVoidInvoicesOnly.Checked = False
        chkPM.Checked = False
        chkPG.Checked = False
        chkCG.Checked = False
        chkDated.Checked = False

        txtInvNo.Text = ""
        txtProj.Text = ""
        txtClient.Text = ""
        txtPM.Text = ""
        txtPG.Text = ""
        txtCG.Text = ""
        txtDateFrom.Text = ""
        txtDateTo.Text = ""


        chkFilters.Checked = False
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "IR_DisplaySettings", "", True, Session("gs_UserID").ToString, False)
        fp_FloodDropDownCombos()


    End Sub

    Private Sub lnkClear_Click(sender As Object, e As System.EventArgs) Handles lnkClear.Click
        fp_ClearAll()
    End Sub

#End Region

#Region " Void"
    ''' <summary>
    ''' Passes True to fp_ReverseInvoice for the void action.
    ''' </summary>
    Private Sub lnkVoid_Click(sender As Object, e As System.EventArgs) Handles lnkVoid.Click
        fp_ReverseInvoice(True)
    End Sub

#End Region

    ''' <summary>
    ''' Counts the rows whose chkSelected box is checked; an empty grid gives 0.
    ''' </summary>
    Private Function fpTotalSelectedRows() As Integer
        Dim liSelectedRows As Integer = 0
        For i As Integer = 0 To gridIR.Items.Count - 1
            If CType(gridIR.Items(i).FindControl("chkSelected"), CheckBox).Checked = True Then
                liSelectedRows += 1
            End If
        Next
        Return liSelectedRows
    End Function



End Class
