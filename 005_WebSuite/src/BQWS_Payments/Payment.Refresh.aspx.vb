' Reloads the payment page's two grids, restores saved user settings, and voids or deletes a
' previously entered payment. The View By choice (client, project, invoice or reference number)
' selects the BQENUMS.BQWS_ViewBY value passed to GridPLoad and GridPreviousPaymentsLoad. A
' project ID change and the refresh link both end in these loads, and Obj_BL_Payment is given its
' IDs first. fp_GetDetails uses a checked invoice row to fill the shared fdt_PayDetails table
' through the data layer, and fp_CreateDataTableForDetails gives that table its columns.
' DeletePayment works on the payment ID held in Session("PrevPayID") and ends by reloading the
' grids and calling fp_Cancel.
#Region " Imports "

Imports System.Data.OleDb                           ' Access the OleDb objects
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports BQTimeLock2017Netx64
#End Region

Namespace BQWS_Payments
    Partial Public Class Payment
        Inherits BasePage

#Region " Web Form Designer Generated Code "

#End Region
#Region " Private Code "
#Region " User Defined Functions "
        ''' <summary>
        ''' Loads both grids for View By indexes 0 to 3; any other index loads nothing.
        ''' pPreviousPayment is passed to GridPLoad, and in invoice and reference modes a False
        ''' value also clears txtPreviousPayment.
        ''' </summary>
        Private Sub fp_LoadGridBySelection(ByVal pPreviousPayment As Boolean)
            If ddViewBy.SelectedIndex = 0 Then
                ' In client mode a filled project ID replaces the client box with that project's
                ' client. When the project box is blank, the typed client ID is kept.
                If Not txtProjectID.Text.Trim = "" Then
                    Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim
                    txtInv_ClientID.Text = Obj_BL_Payment.GetProjectClient
                End If

                ' Both IDs are set on the business object before GridPLoad runs.
                Obj_BL_Payment.ClientID = txtInv_ClientID.Text.Trim
                Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim
                GridPLoad(BQENUMS.BQWS_ViewBY.Client, pPreviousPayment)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
                If txtInv_ClientID.Text = String.Empty Then Exit Sub
            ElseIf ddViewBy.SelectedIndex = 1 Then
                'Project ID 
                Obj_BL_Payment.ProjectID = txtProjectID.Text

                'Populate the client ID
                txtInv_ClientID.Text = Obj_BL_Payment.GetProjectClient
                ' Project mode sets ClientID only when the lookup returned a client. Otherwise
                ' Obj_BL_Payment keeps whatever ClientID it already held.
                If txtInv_ClientID.Text <> String.Empty Then
                    Obj_BL_Payment.ClientID = txtInv_ClientID.Text.Trim
                End If

                GridPLoad(BQENUMS.BQWS_ViewBY.Project, pPreviousPayment)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)

            ElseIf ddViewBy.SelectedIndex = 2 Then 'viewby=invoice
                Obj_BL_Payment.ProjectID = txtProjectID.Text
                ' Invoice mode takes the client from the project rather than from the client box
                ' and stores it in the session under an invoice-mode key.
                Obj_BL_Payment.ClientID = Obj_BL_Payment.GetProjectClient
                Session("Projects_ClientForInvoiceMode") = Obj_BL_Payment.ClientID
                GridPLoad(BQENUMS.BQWS_ViewBY.Invoice, pPreviousPayment)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Invoice)
                If pPreviousPayment = False Then
                    txtPreviousPayment.Text = String.Empty
                End If
            ElseIf ddViewBy.SelectedIndex = 3 Then 'viewby=Reference Num
                Obj_BL_Payment.ProjectID = txtProjectID.Text
                Obj_BL_Payment.ClientID = Obj_BL_Payment.GetProjectClient
                ' Reference-number mode does the same, under its own session key.
                Session("Projects_ClientForReferenceMode") = Obj_BL_Payment.ClientID
                GridPLoad(BQENUMS.BQWS_ViewBY.ReferenceNum, pPreviousPayment)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.ReferenceNum)
                If pPreviousPayment = False Then
                    txtPreviousPayment.Text = String.Empty
                End If
            End If

        End Sub

        ''' <summary>
        ''' A project ID change shows the apply grid and reloads with pPreviousPayment False. It
        ''' then registers a startup script that attaches the jQuery calendar to txtPaymentDate and
        ''' moves focus to that box.
        ''' </summary>
        Protected Sub txtProjectID_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtProjectID.TextChanged
            grdApplyPayments.Visible = True

            fp_LoadGridBySelection(False)
            txtPreviousPayment.Text = String.Empty
            Page.ClientScript.RegisterStartupScript(GetType(Payment), "BindDateControl", "<script language=Javascript>  gf_AttachJQueryCalendar('#txtPaymentDate', false); </script>")
            txtPaymentDate.Focus()
        End Sub

        ''' <summary>
        ''' Resets the bounced-check flag, the selected previous payment and the FromRegister flag,
        ''' then saves display settings. An open edit is cancelled through fp_Cancel(True) and its
        ''' flag cleared before fp_RefreshAll reloads.
        ''' </summary>
        Protected Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkRefresh.Click
            hdnShowBouncedCheckDialog.Value = "false"
            ' With PrevPayID cleared, DeletePayment exits at once until another previous payment
            ' is selected.
            Session("PrevPayID") = Nothing
            ViewState("FromRegister") = False
            fp_SaveDisplaySettings()
            If ViewState("fb_IsInEditMode") = True Then
                fp_Cancel(True)
                ViewState("fb_IsInEditMode") = False
            End If
            fp_RefreshAll()
        End Sub

        ''' <summary>
        ''' The previous-payments preload runs only in client or project mode and only when the
        ''' client or project box is filled. RefreshGridP then loads both grids for all four modes,
        ''' so in those two modes the previous payments are loaded twice.
        ''' </summary>
        Private Sub fp_RefreshAll()
            If Not txtInv_ClientID.Text.Trim = "" Or Not txtProjectID.Text.Trim = "" Then
                If ddViewBy.SelectedIndex = 0 Then
                    GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
                ElseIf ddViewBy.SelectedIndex = 1 Then
                    GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)
                End If
            End If

            RefreshGridP()
            fp_SaveDisplaySettings()
        End Sub

        ''' <summary>
        ''' Exits when the second character of the PaymentSecurity string is "0" or the flavor is
        ''' LITE. These checks run before the Try, so the security string needs at least two
        ''' characters.
        ''' </summary>
        Private Sub fp_GetDetails(ByVal e As DataGridCommandEventArgs)
            If DirectCast(Session("PaymentSecurity"), String).Substring(1, 1) = "0" Then Exit Sub
            If Session("gs_ProdFlavor") = "LITE" Then Exit Sub
            Dim ascId As String
            Dim AType As String
            Dim amount, paid, OldAmqtApp, amtApp As Double
            ' Exceptions from the cell conversions or the data-layer calls are caught and
            ' logged, leaving the details as they were at the point of failure.
            Try
                ' Only a checked row is used. Cells 3, 5, 7, 8, 16 and 17 supply the ID, type,
                ' amount, paid, old applied and applied values. A cell that does not convert to
                ' Double goes to the Catch.
                If (CType(e.Item.FindControl("chkSelInv"), CheckBox)).Checked Then

                    ascId = e.Item.Cells(3).Text.Trim
                    AType = e.Item.Cells(5).Text.Trim
                    amount = CType(e.Item.Cells(7).Text, Double)
                    paid = CType(e.Item.Cells(8).Text, Double)
                    OldAmqtApp = CType(e.Item.Cells(16).Text, Double)
                    amtApp = CType(e.Item.Cells(17).Text, Double)

                    'AMOUNT
                    If txtAmount.Enabled = True Then
                        ' A blank applied box is set to "0" so the conversion below succeeds and
                        ' the greater-than-zero test skips the row.
                        If (CType(e.Item.FindControl("txtAmntApp"), TextBox)).Text = "" Then
                            CType(e.Item.FindControl("txtAmntApp"), TextBox).Text = "0"
                        End If

                        If CType((CType(e.Item.FindControl("txtAmntApp"), TextBox)).Text, Double) > 0 Then
                            ' The hidden field gets the applied text formatted with the session's
                            ' decimal places. For example, "150" with 2 places becomes the server
                            ' culture's currency string for 150.00.
                            hdnAmountAvailable.Value = FormatCurrency((CType(e.Item.FindControl("txtAmntApp"), TextBox)).Text.Trim, HttpContext.Current.Session("DecimalPlacesForAmounts"))

                            'Get the TandE details                            
                            Obj_DL_Payment.PayMethod = PaymentMethod()
                            ' The page's table is passed in and replaced by the table the data
                            ' layer returns, so any other reference to the old table stops seeing
                            ' updates.
                            fdt_PayDetails = Obj_DL_Payment.GetTEandELDetails(fdt_PayDetails, AType, ascId)

                            'Update paid column
                            fdt_PayDetails = Obj_DL_Payment.UpdatePaidColumn(fdt_PayDetails _
                                                                       , paid _
                                                                       , amount _
                                                                       , Nothing _
                                                                       , False _
                                                                       , OldAmqtApp _
                                                                       , amtApp _
                                                                       , AType _
                                                                       , ascId _
                                                                       )
                        End If
                    End If


                    'IF PAY BOTH IN FULL DO THE FOLLOWING
                    If txtAmount.Enabled = False Then
                        ' txtAmount.Enabled is not changed between the two tests, so exactly one
                        ' of the two branches runs. In this branch the details table and hdnjson
                        ' are emptied, and the paid invoice's details go to
                        ' Session("PreviousPayment").
                        If fdt_PayDetails.Rows.Count > 0 Then
                            fdt_PayDetails.Rows.Clear()
                        End If
                        If hdnjson.Value <> "" Then
                            hdnjson.Value = ""
                        End If
                        Session("PreviousPayment") = Obj_DL_Payment.GetTEandELDetailsOFPaidInvoice(AType, ascId, paid, amount)
                    End If
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the columns only when the table is Nothing or has none, so a table that already
        ''' has columns, and its rows, is left as it is. An existing column-less table is reused
        ''' under its current name.
        ''' </summary>
        Private Sub fp_CreateDataTableForDetails()
            'voiding a paid invoice does cause the page's datatable to be nothing
            If fdt_PayDetails Is Nothing OrElse fdt_PayDetails.Columns.Count = 0 Then
                If fdt_PayDetails Is Nothing Then fdt_PayDetails = New DataTable("PayDetails")
                fdt_PayDetails.Columns.Add("Date", Type.GetType("System.DateTime"))
                fdt_PayDetails.Columns.Add("ProjectID", Type.GetType("System.String"))
                fdt_PayDetails.Columns.Add("EmployeeID", Type.GetType("System.String"))
                fdt_PayDetails.Columns.Add("ActExpID", Type.GetType("System.String"))
                fdt_PayDetails.Columns.Add("Description", Type.GetType("System.String"))
                fdt_PayDetails.Columns.Add("Amount", Type.GetType("System.Double"))
                fdt_PayDetails.Columns.Add("Paid", Type.GetType("System.Double"))
                fdt_PayDetails.Columns.Add("Balance", Type.GetType("System.Double"))
                fdt_PayDetails.Columns.Add("AmountApplied", Type.GetType("System.Double"))
                fdt_PayDetails.Columns.Add("Apply", Type.GetType("System.Double"))
                fdt_PayDetails.Columns.Add("Type", Type.GetType(" System.String"))
                fdt_PayDetails.Columns.Add("Inv #", Type.GetType("System.String"))
                ' ID is a Guid column, so values stored in it must be Guids or DBNull.
                fdt_PayDetails.Columns.Add("ID", Type.GetType("System.Guid")) 'Deposit
                fdt_PayDetails.Columns.Add("PreviousApplied", Type.GetType("System.Double"))
            End If
        End Sub
        ''' <summary>
        ''' The saved setting is split on Chr(254). Part 0 is the pay method index, part 1 the View
        ''' By value, part 2 the client ID and part 3 the project ID. For example, four parts 1, X,
        ''' C001 and P17 select pay method index 1, the View By item whose value is X, client C001
        ''' and project P17.
        ''' </summary>
        Private Sub fp_GetPaymentSettings()
            Dim ls_UserFontSize As String
            Dim ls_UserName As String = UCase(Session("gs_UserID"))

            ls_UserFontSize = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "Payment_DisplaySettings", 0, True, ls_UserName, False)

            Dim ls_Array() As String
            ls_Array = Split(ls_UserFontSize, Chr(254))
            ' Split returns at least one element, so part 0 is always applied to ddPayMethod.
            If UBound(ls_Array) >= 0 Then
                ddPayMethod.SelectedIndex = ls_Array(0)

                If ls_Array.Length > 1 Then 'Select the ViewBy index

                    ' An unknown value makes FindByValue return Nothing and IndexOf return -1,
                    ' which leaves no View By item selected.
                    ddViewBy.SelectedIndex = ddViewBy.Items.IndexOf(ddViewBy.Items.FindByValue(ls_Array(1)))

                    ' Runs the View By change handler directly, with Nothing for both sender and
                    ' arguments.
                    ddViewBy_SelectedIndexChanged(Nothing, Nothing)

                End If

            End If

            ' The row count is kept under its own setting key, with the current index passed as
            ' the default.
            ddRows.SelectedIndex = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "NUMBER_OF_ROWS_PAYMENT", ddRows.SelectedIndex, True, Session("gs_UserID").ToUpper, False)          'Msg7212

            If UBound(ls_Array) > 1 Then
                txtInv_ClientID.Text = ls_Array(2)
                ' With pay method index 0 and no saved client, the first row of a TOP 1 query
                ' without ORDER BY fills the client box, so which client appears depends on the
                ' database.
                If ddPayMethod.SelectedIndex = 0 Then
                    If txtInv_ClientID.Text.Trim = "" Then txtInv_ClientID.Text = gf_ExecuteQueryScalar("SELECT TOP 1 ClientID from Client", Session("cnGlobal"))
                End If
            End If

            ' The project ID is restored only when a fourth part exists.
            If UBound(ls_Array) > 2 Then
                txtProjectID.Text = ls_Array(3)
            End If
        End Sub
        ''' <summary>
        ''' Uses the same four-way dispatch as fp_LoadGridBySelection, but always with
        ''' pPreviousPayment False. It does not set any IDs, so the loads use whatever
        ''' Obj_BL_Payment currently holds. Afterwards the previous-payment panel is hidden.
        ''' </summary>
        Private Sub RefreshGridP()
            If ddViewBy.SelectedIndex = 0 Then
                GridPLoad(BQENUMS.BQWS_ViewBY.Client, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
            ElseIf ddViewBy.SelectedIndex = 1 Then
                GridPLoad(BQENUMS.BQWS_ViewBY.Project, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)
            ElseIf ddViewBy.SelectedIndex = 2 Then
                GridPLoad(BQENUMS.BQWS_ViewBY.Invoice, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Invoice)
            ElseIf ddViewBy.SelectedIndex = 3 Then
                GridPLoad(BQENUMS.BQWS_ViewBY.ReferenceNum, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.ReferenceNum)
            End If
            UIChange(True)
        End Sub
        ''' <summary>
        ''' Setting both visibility and display hides the panel and stops it from taking layout
        ''' space.
        ''' </summary>
        Private Sub UIChange(ByVal Visible As Boolean)
            divPreviousPayment.Style("visibility") = "hidden"
            divPreviousPayment.Style("display") = "none"
        End Sub
        ''' <summary>
        ''' Maps the trimmed, upper-cased text of the selected pay method to a numeric code; text
        ''' that matches nothing returns 1, the same as CHECK. For example, "Credit Card " becomes
        ''' "CREDIT CARD" and returns 7.
        ''' </summary>
        Private Function PaymentMethod() As Integer
            Dim PM As String = ddPayMethod.SelectedItem.Text.Trim.ToUpper
            If PM = "CASH" Then Return 2
            If PM = "CHECK" Then Return 1
            If PM = "CREDIT" Then Return 3
            If PM = "CREDIT CARD" Then Return 7
            If PM = "DEBIT" Then Return 6
            If PM = "EFT" Then Return 8
            If PM = "MONEY ORDER" Then Return 9
            If PM = "WRITEOFF" Then Return 4
            If PM = "OTHER" Then Return 5
            If PM = "USE RETAINER" Then Return 10
            If PM = "NSF" Then Return 11
            If PM = "PAYPAL" Then Return 12
            ' This test runs for WIRE TRANSFER and for unmatched text, so Session("CMainCheck")
            ' must be set for those cases.
            If PM = "E-" & Session("CMainCheck").ToString.ToUpper Then Return 13
            If PM = "WIRE TRANSFER" Then Return 14
            Return 1
        End Function

        ''' <summary>
        ''' IsVoid is a string that is converted to Boolean wherever it is tested, so callers pass
        ''' text such as "True" or "False".
        ''' </summary>
        Private Sub DeletePayment(ByVal IsVoid As String, Optional ByVal isInEditMode As Boolean = False)
            If Session("PrevPayID") = Nothing Then Exit Sub
            Obj_DL_Payment.PreviousPayId = Session("PrevPayID")

            ' In edit mode the payment is copied before anything is removed.
            If isInEditMode Then
                fp_CopyEditPayment()
            End If

            Dim obj As Object

            Dim ls_Sql As String

            Dim ls_Action As String
            'A payment that has been deposited cannot be deleted
            If Not Obj_DL_Payment.PreviousPayId Is Nothing AndAlso Obj_DL_Payment.PreviousPayId <> "" Then
                ' Counts the DepositDetails rows that reference the payment. The SQL provider gets
                ' a quoted literal and other providers get the {guid {...}} escape, with single
                ' quotes removed from the ID. An empty result counts as zero.
                ls_Sql = " SELECT COUNT(*) FROM DepositDetails WHERE PayID = "
                If Session("gs_DataProvider").ToUpper = "SQL" Then
                    ls_Sql &= "'" & Obj_DL_Payment.PreviousPayId.ToString.Replace("'", "") & "'"
                Else
                    ls_Sql &= " {guid {" & Obj_DL_Payment.PreviousPayId.ToString.Replace("'", "") & "}}"
                End If
                ls_Sql += ";"


                ls_Sql = gf_ExecuteQueryScalar(ls_Sql, Session("cnGlobal"))

                If ls_Sql = "" Then ls_Sql = "0"
                If Val(ls_Sql) > 0 Then
                    ' Any deposit row stops the method before anything is deleted. The action word
                    ' is used only in the alert text.
                    If IsVoid Then
                        ls_Action = "voided"
                    Else
                        ls_Action = "deleted"
                    End If
                    If isInEditMode Then
                        Alert.Show("Payment that has been deposited cannot be edited.", "alert", False, "MID", "Information")
                    Else
                        Alert.Show("Payment that has been deposited cannot be " & ls_Action & ".", "alert", False, "MID", "Information")
                    End If
                    Exit Sub
                End If
            End If

            ' Voiding copies the payment and passes "0", while deleting passes cell 12 of the
            ' selected previous payment. Both log cells 3, 1, 4 and 5 joined with colons, for
            ' example "A:B:C:D", so gridPreviousPayments must have a selected item here.
            If IsVoid Then
                Obj_DL_Payment.CopyPayment()
                Obj_DL_Payment.DeleteP("Void", "0", isInEditMode)
                'INTEGRATION WE - BQNET-314
                Dim ls_WEString As String = gridPreviousPayments.SelectedItem.Cells(3).Text.Trim & ":" & gridPreviousPayments.SelectedItem.Cells(1).Text.Trim & ":" & gridPreviousPayments.SelectedItem.Cells(4).Text.Trim & ":" & gridPreviousPayments.SelectedItem.Cells(5).Text.Trim & ""
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Payment", "Voided", ls_WEString)
            Else
                Obj_DL_Payment.DeleteP("Deleted", gridPreviousPayments.SelectedItem.Cells(12).Text, isInEditMode)
                'INTEGRATION WE - BQNET-314
                Dim ls_WEString As String = gridPreviousPayments.SelectedItem.Cells(3).Text.Trim & ":" & gridPreviousPayments.SelectedItem.Cells(1).Text.Trim & ":" & gridPreviousPayments.SelectedItem.Cells(4).Text.Trim & ":" & gridPreviousPayments.SelectedItem.Cells(5).Text.Trim & ""
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Payment", "Delete", ls_WEString)
            End If

            ' obj keeps the payment ID for the disbursement delete and the NSF queries that
            ' follow.
            obj = Session("PrevPayID")

            Obj_DL_Payment.DeletePaymentDisbursement(obj)
            fp_GetLinkedFilesCount()
            ' The confirmation appears only outside edit mode and only when ReturnMessage is
            ' non-empty. The message is placed inside a single-quoted JavaScript string, and the
            ' attachment state for the payment is cleared at the same time.
            If Not isInEditMode AndAlso Not Obj_DL_Payment.ReturnMessage.Equals(String.Empty) Then
                ViewState("PayID") = Nothing        '  Attachment FileUpload for Paymeny Screen
                Session("HasLinkedFiles") = False
                Page.ClientScript.RegisterClientScriptBlock(GetType(Payment), _
                                                       "Confirmation Message", _
                                                       "<script language=Javascript> gf_DisplayUpdateAddMessage('" & Obj_DL_Payment.ReturnMessage & "','MID'); </script>")
            End If

            'Stay in Edit Mode 
            If isInEditMode Then
                ' Edit mode is kept and the client buffer is marked dirty so the page treats the
                ' edit as unsaved.
                ViewState("fb_IsInEditMode") = True
                Page.ClientScript.RegisterStartupScript(GetType(Payment), "MakeBufferDirty", "<script language=Javascript> isBufferDirty = -1; gi_DirtyBufferCustomMessageNum = 1; </script>")
            End If

            Try
                ' NSF cleanup runs only when the method text is exactly "NSF" and only outside
                ' edit mode. An error here is logged and ends the cleanup, but the reload below
                ' still runs.
                If ddPayMethod.SelectedItem.Text.Trim = "NSF" And Not isInEditMode Then
                    Dim ls_TransID As String = ""
                    Dim dtTranID As DataTable = Nothing
                    dtTranID = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select TransactionID FROM TransactionTable WHERE " & _
                     If(Session("gs_DataProvider").ToUpper = "SQL", " LinkedPayID='" & obj & "'", " LinkedPayID={guid {" & obj & "}}"), True)

                    ' For each transaction linked to the payment, the AR detail and ManInvDetail
                    ' rows are removed before the transaction rows themselves.
                    For Each dr As DataRow In dtTranID.Rows
                        mdlAP.gp_DeleteARTransactionDetail(dr(0).ToString)

                        gf_ExecuteQuery(Session("cnGlobal"), "DELETE FROM ManInvDetail WHERE  " & _
                           If(Session("gs_DataProvider").ToUpper = "SQL", " TransactionID ='" & dr(0).ToString & "'", " TransactionID = {guid {" & dr(0).ToString & "}};"))

                    Next

                    ' The void and delete branches build the same DELETE statement and record the
                    ' same ID history entry.
                    If Not IsVoid Then

                        ls_TransID = "DELETE FROM TransactionTable "
                        ls_TransID = ls_TransID & " WHERE " & _
                         If(Session("gs_DataProvider").ToUpper = "SQL", _
                             " TransactionTable.LinkedPayID ='" & obj & "'", _
                             " TransactionTable.LinkedPayID = {guid {" & obj & "}};")

                        gp_ChangeIDHistoryAddRecord(1, "Payment", obj, obj, Session("gs_UserID"))
                    Else
                        'void case 
                        ls_TransID = "DELETE FROM TransactionTable "
                        ls_TransID = ls_TransID & " WHERE " & _
                         If(Session("gs_DataProvider").ToUpper = "SQL", _
                             " TransactionTable.LinkedPayID ='" & obj & "'", _
                             " TransactionTable.LinkedPayID = {guid {" & obj & "}};")

                        gp_ChangeIDHistoryAddRecord(1, "Payment", obj, obj, Session("gs_UserID"))
                    End If
                    gf_ExecuteQuery(Session("cnGlobal"), ls_TransID)


                    'Deleting the Linked AP Transaction when NSF Payment is voided/Deleted.
                    'Only AP transactions of the general journal type are deleted
                    ls_TransID = "SELECT  APTransactionID,TransactionDate FROM APTransactionTable at WHERE " & _
                            If(Session("gs_DataProvider").ToUpper = "SQL", _
                                " at.LinkedRecordID ='" & obj & "' And at.TransactionType= " & mdlAP.TransactionType.GENJRNL & " ", _
                                " at.LinkedRecordID = {guid {" & obj & "}} AND at.TransactionType= " & mdlAP.TransactionType.GENJRNL & " ")

                    ' Only general-journal AP transactions linked to the payment are selected.
                    Dim dtLinkedTranID As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_TransID, True)

                    If Not dtLinkedTranID Is Nothing AndAlso dtLinkedTranID.Rows.Count > 0 Then
                        ' Each AP transaction's detail rows are deleted before its header row.
                        For counter As Integer = 0 To dtLinkedTranID.Rows.Count - 1
                            'Delete  all recores in APTransaction of recievable type in Detail Table
                            gf_ExecuteQuery(Session("cnGlobal"), "DELETE FROM APTransactionDetails WHERE  " & _
                                 If(Session("gs_DataProvider").ToUpper = "SQL", _
                                     " ApTransactionID ='" & dtLinkedTranID.Rows(counter)("APTransactionID").ToString & "'", _
                                     " ApTransactionID = {guid {" & dtLinkedTranID.Rows(counter)("APTransactionID").ToString & "}};"))

                            'Delete  all recores in APTransaction of recievable type 
                            gf_ExecuteQuery(Session("cnGlobal"), "DELETE FROM APTransactionTable WHERE " & _
                            If(Session("gs_DataProvider").ToUpper = "SQL", _
                                " ApTransactionID ='" & dtLinkedTranID.Rows(counter)("APTransactionID").ToString & "'", _
                                " ApTransactionID = {guid {" & dtLinkedTranID.Rows(counter)("APTransactionID").ToString & "}};"))

                        Next

                    End If

                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

            ' The delete links stay disabled until another previous payment is selected.
            txtPreviousPayment.Text = String.Empty
            lnkDelete.Enabled = False
            lnkDeleteAndReenter.Enabled = False

            ' The request thread blocks for four seconds before the grids reload.
            System.Threading.Thread.Sleep(4000)
            RefreshGridP()
            ' In client and project modes the previous payments are loaded again after
            ' RefreshGridP has already loaded them. fp_Cancel(False) then runs.
            If ddViewBy.SelectedIndex = 0 Then
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
            ElseIf ddViewBy.SelectedIndex = 1 Then
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)
            End If
            fp_Cancel(False)

        End Sub

#End Region
#End Region
    End Class

End Namespace
