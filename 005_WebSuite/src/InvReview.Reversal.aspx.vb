' Handles the reversal side of the invoice review grid: it rebinds and decorates the grid rows,
' fills in invoice numbers, and reverses or voids the checked invoices. Grid rows and the
' DataTable kept in Session("dtIR") are tied together through the key in cell 27, which each
' routine looks up with Select on the "Row" column. fp_ReverseInvoice checks permissions, skips
' invoices that have linked transactions, calls ff_Reverse for each remaining checked row, shows
' one summary alert, and then reloads through fp_RetrieveInvoices. Paging and session cleanup keep
' the page usable after rows vanish or when the user leaves.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ReportTemplateBase
Imports System.Web.UI.HtmlControls

Partial Public Class InvReview
    Inherits BasePage

    Private Sub BindGrid(ByRef grid As DataGrid, ByRef pTable As DataTable)

        ' Clearing the source first drops the old binding before the new table is attached.
        grid.DataSource = Nothing
        grid.DataSource = pTable

        ' Items.Count still reflects the previous bind, so at most one item on a later page means
        ' that page may now be empty; the index steps back one, for example from 2 to 1.
        If grid IsNot Nothing AndAlso grid.Items.Count <= 1 _
            AndAlso grid.CurrentPageIndex <= grid.PageCount And grid.CurrentPageIndex > 0 Then
            grid.CurrentPageIndex -= 1
        End If

        ' With no table, the grid keeps its earlier rendered items instead of binding to nothing.
        If pTable IsNot Nothing Then
            grid.DataBind()
        End If

    End Sub

    Private Sub fp_ApplyColorCode()
        '---------------------------------
        ' Purpose: Apply Color to Grid
        '---------------------------------
        On Error Resume Next

        ' On Error Resume Next lets a missing control or an empty Select result skip only that
        ' statement, so the remaining rows are still styled.
        dtIR = CType(Session("dtIR"), DataTable)

        Dim lRowCount As Integer = 0
        Dim lSelectedRow As DataRow()
        Dim lInvNo As String


        Dim i As Integer = 0
        i = lRowCount


        For i = lRowCount To (gridIR.Items.Count - 1)
            ' Cell 27 holds the row key that matches the "Row" column of dtIR, so lSelectedRow(0)
            ' is this grid item's data row.
            lSelectedRow = dtIR.Select("Row=" & gridIR.Items(i).Cells(27).Text)

            ' Void rows are set to the default grid text colour.
            If CType(gridIR.Items(i).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                gridIR.Items(i).ForeColor = gColor_DefaultGridRowTextColor
            End If

            If Session("AllowUpdate_IR") = True Then

                ' The journal popup gets the project ID from cell 4 and the row's invoice number,
                ' both URL-escaped, with JType=2.
                lInvNo = CType(gridIR.Items(i).FindControl("txtInvoiceNo"), TextBox).Text
                CType(gridIR.Items(i).FindControl("lstProjJournal"), LinkButton).Attributes.Add _
                               ("onclick", "javascript:var Nwnd= window.open('../Project/ProjectJournal.aspx?jProjectID=" & System.Uri.EscapeDataString(gridIR.Items(i).Cells(4).Text) & _
                                "&jLinkID=" & System.Uri.EscapeDataString(lInvNo) & "&JType=2" & _
                                "','ProjectJournal','status=0,top=200,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');Nwnd.focus();")
            End If
            'for released tran
            If lSelectedRow(0).Item("TransactionInvSendBill") & "" = "B" Then
                ' Rows with TransactionInvSendBill "B" are marked with the Billed style.
                gridIR.Items(i).Cells(0).CssClass = "Billed"
                ' Without permission to edit posted invoices, the journal link loses its href and
                ' the template button loses its click script, so neither can act on a billed row.
                If Session("AllowEditingOfPostedInvoice") = False Then
                    CType(gridIR.Items(i).FindControl("lstProjJournal"), LinkButton).Enabled = False
                    CType(gridIR.Items(i).FindControl("lstProjJournal"), LinkButton).Attributes.Remove("href")
                    CType(gridIR.Items(i).FindControl("cmdBrowseInvTemplate"), ImageButton).Attributes.Add( _
                                           "onclick", "javascript:document.getElementById('Hdn_CheckTemplateChange').value='false';")
                    CType(gridIR.Items(i).FindControl("cmdBrowseInvTemplate"), ImageButton).Attributes.Remove("onclick")
                    CType(gridIR.Items(i).FindControl("cmdBrowseInvTemplate"), ImageButton).ToolTip = "feature disabled due to your security settings"
                End If
                ' The invoice date of a billed row becomes read-only whatever the edit permission.
                If Not IsNothing(CType(gridIR.Items(i).FindControl("txtInvoiceDate"), TextBox)) Then
                    CType(gridIR.Items(i).FindControl("txtInvoiceDate"), TextBox).ReadOnly = True
                    CType(gridIR.Items(i).FindControl("txtInvoiceDate"), TextBox).ToolTip = "Invoice Date"
                End If
            End If
        Next
    End Sub 'fp_ApplyColorCode

    Private Function ff_getDueDate(ByVal isJoint As Boolean, ByVal Proj As String, ByVal client As String, ByVal invDate As Date) As Date
        Dim l_GetTerm As Boolean = True
        ' Default due date is the invoice date plus 30 days, used when no term is found.
        Dim lDueDate As Date = DateAdd(DateInterval.Day, 30, Date.Parse(invDate))
        Dim lstrSelect As String = ""

        ' Non-joint invoices take the term from the project; joint invoices (isJoint equal to
        ' l_GetTerm, which is True) take it from the client.
        If isJoint = False Then
            lstrSelect = "SELECT TermID FROM Project WHERE ProjectID='" & Replace(Proj, "'", "''") & "';"
        ElseIf isJoint = l_GetTerm Then
            lstrSelect = "SELECT TermID FROM Client WHERE ClientID='" & Replace(client, "'", "''") & "';"
        End If

        Dim lstrTerm = gf_ExecuteQueryScalar(lstrSelect, Session("cnGlobal"))
        ' An empty term result keeps the 30-day default; otherwise the term's grace days replace
        ' it, so a grace of 45 gives invoice date plus 45.
        If lstrTerm <> "" Then
            Dim lGrace As Double = gf_GetGraceDays(lstrTerm)
            lDueDate = DateAdd(DateInterval.Day, lGrace, Date.Parse(invDate))
        End If

        Return lDueDate
    End Function

    Private Sub fp_NavigateToHome()
        '**********************************************************
        '*  Purpose     : This function will navigate to Home page.
        '**********************************************************
        On Error Resume Next

        ' Every IR_ key and the cached table are cleared so the next visit to the page starts
        ' without stale selections, sort state or invoice context.
        Session("dtIR") = Nothing
        Session("IR_ProjectID") = Nothing
        Session("IR_ContractType") = Nothing
        Session("IR_InvNum") = Nothing
        Session("IR_TransID") = Nothing
        Session("IR_IsJointInv") = Nothing
        Session("IR_IsManualInv") = Nothing
        Session("IR_EmployeeListSortField") = Nothing
        Session("IR_ProjectListSortField") = Nothing
        Session("IR_ClientListSortField") = Nothing
        Session("IR_LastSortField") = Nothing
        Session("IR_LastSortOrder") = Nothing
        Session("IR_ProjectInvoiceType") = Nothing
        Session("IR_ProjectInvoiceFile") = Nothing

        'save the column settings (arrangement, sorting, grouping, filtering)  for all grids on this page
        fp_SaveDisplaySettings()

        MaintainScrollPositionOnPostBack = False
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")

    End Sub

    Private Sub fp_FillInvNoGridColumn()
        Dim lDtTab As DataTable
        Dim lDrRow As DataRow()

        lDtTab = CType(Session("dtIR"), DataTable)

        ' The grid item index i is passed as rowID, which fp_SetTemplateCellValue turns into the
        ' control's naming-container ID.
        For i As Integer = 0 To (gridIR.Items.Count - 1)
            lDrRow = lDtTab.Select("Row=" & gridIR.Items(i).Cells(27).Text)
            fp_SetTemplateCellValue(i, "txtInvoiceNo", lDrRow(0).Item("Inv#"))
        Next
    End Sub

    Private Sub fp_ReverseInvoice(ByVal IsVoid As Boolean)
        ' The permission checked depends on which filter is active: drafted, printed (posted), or
        ' neither, which uses the session-level reverse permission.
        If chkDraftInv.Checked = True Then
            'Security check : Allow to Reverse Drafted Invoices.
            If Me.ViewState("AllowToReverseDraftedInv_IR") = False Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','You don\'t have " & Session("gs_MyProductName") & " Permission to Reverse Invoice(s).'); </script>")
                Exit Sub
            End If
        ElseIf chkPrinted.Checked = True Then
            'Security check : Allow to Reverse Posted Invoices.
            If Me.ViewState("AllowToReversePostedInv_IR") = False Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','You don\'t have " & Session("gs_MyProductName") & " Permission to Reverse Invoice(s).'); </script>")
                Exit Sub
            End If
        Else    'not chkDraftInv.Checked and not chkPrinted.Checked

            'Security check : Allow To ReverseInvs.
            If Session("AllowtoReverseInvs_IR") = False Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','You don\'t have " & Session("gs_MyProductName") & " Permission to Reverse Invoice(s).'); </script>")
                Exit Sub
            End If
        End If

        ' Nothing is reversed unless at least one row is checked.
        If fp_getGridSelectedItemsCount() = 0 Then
            'No Invoice Selected. Alert
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','Nothing selected.'); </script>")
        Else
            Dim lBoolChecked As Boolean
            Dim lWIPBal As Boolean = False
            Dim lRetVal As Boolean = False
            Dim lrowSelected As DataRow()
            Dim lBOOLIsManual As Boolean
            Dim lBoolIsJoint As String = ""
            Dim lstrInvoiceNo As String = ""
            Dim dtTemp As DataTable
            Dim lstrTransType As String
            Dim lstrTransId As String = ""

            Dim lstrInvNo As String = ""
            Dim lintVoidInvSelectCount As Integer = 0
            Dim Msg2 As String = ""
            Dim ProjectID As String = ""
            Dim blnIncludeWOTrans As Integer = 0


            dtTemp = CType(Session("dtIR"), DataTable)

            Dim SelectedCount As Integer = 0
            Dim lstrSQL As String
            Dim lstrResult As String
            ' blnIncludeWOTrans is 0, so the loop starts at the first grid item.
            For i = blnIncludeWOTrans To (gridIR.Items.Count - 1)

                lBoolChecked = CType(gridIR.Items(i).Cells(1).FindControl("chkSelected"), CheckBox).Checked

                If lBoolChecked = True Then
                    ProjectID = ""
                    lrowSelected = dtTemp.Select("Row=" & gridIR.Items(i).Cells(27).Text)
                    If Not lrowSelected Is Nothing AndAlso lrowSelected.Count > 0 Then
                        ' Void invoices are only counted for the closing message and are never
                        ' passed to ff_Reverse.
                        If CType(lrowSelected(0).Item("IsVoid"), Boolean) = True Then
                            lintVoidInvSelectCount += 1
                            Continue For
                        End If

                        lstrTransType = CType(lrowSelected(0).Item("TransactionInvSendBill") & "", String)
                        lstrInvoiceNo = CType(lrowSelected(0).Item("Inv#") & "", String)
                        lstrTransId = CType(lrowSelected(0).Item("TransactionID") & "", String)
                        lBoolIsJoint = CType(lrowSelected(0).Item("TransactionJointInv") & "", String)
                        lBOOLIsManual = CType(lrowSelected(0).Item("IsManualInv") & "", Boolean)
                        ProjectID = CType(lrowSelected(0).Item("Project ID") & "", String)

                        ' A blank joint flag becomes "0" before it is passed to ff_Reverse.
                        If lBoolIsJoint.Trim = "" Then lBoolIsJoint = "0"

                        lRetVal = False

                        ' Posted rows (type "B") are skipped silently when posted reversal is not
                        ' allowed; draft rows (IsDraft "-1") are skipped with Msg2 set.
                        If Me.ViewState("AllowToReversePostedInv_IR") = False _
                            AndAlso lstrTransType = "B" Then 'Posted.
                            Continue For
                        End If

                        If Me.ViewState("AllowToReverseDraftedInv_IR") = False _
                            AndAlso CType(lrowSelected(0).Item("IsDraft") & "", String) = "-1" Then
                            Msg2 = "You do not have permission to reverse the draft invoice(s)."
                            Continue For
                        End If
                    End If

                    'Check if any payment is applied to invoice
                    lstrSQL = "SELECT COUNT(TransactionID) FROM TransactionTable "

                    ' The GUID literal differs by provider: SQL uses a quoted braced string, and
                    ' the other provider uses the {guid {...}} literal form.
                    If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        lstrSQL &= "WHERE LinkedTransactionID = '{" + lstrTransId + "}';"
                    Else
                        lstrSQL &= "WHERE LinkedTransactionID = {guid {" + lstrTransId + "}};"
                    End If
                    Try
                        lstrResult = gf_ExecuteQueryScalar(lstrSQL, Session("cnGlobal"))
                        If lstrResult = "" Then
                            lstrResult = "0"
                        End If
                        ' Any transaction linked to this one blocks the reversal, and its invoice
                        ' number is added to lstrInvNo for the closing alert.
                        If CType(lstrResult, Decimal) > 0 Then
                            lstrInvNo &= lstrInvoiceNo.Trim + "\n"
                            lWIPBal = True
                            GoTo SkipThis
                        Else
                            lWIPBal = False
                        End If
                    Catch ex As Exception
                        ' A failed count query is treated as blocking, so the invoice is skipped
                        ' without being listed.
                        lWIPBal = True
                    End Try

SkipThis:
                    ' Only rows with no linked transactions and a non-empty invoice number reach
                    ' ff_Reverse; the grid index i is passed along with the row's flags.
                    If lWIPBal = False AndAlso lstrInvoiceNo <> "" Then

                        lRetVal = ff_Reverse(0, lstrInvoiceNo, lstrTransId, lBoolIsJoint, lBOOLIsManual, ProjectID, IsVoid, _
                                             lrowSelected(0).Item("IsLateFeeInvoice"), i)

                        If lRetVal = True Then
                            ' After a successful reversal, the invoice's workflow entries and
                            ' attached files are removed by invoice number.
                            gf_DeleteFromWorkFlow(lstrInvoiceNo, True, Nothing, 9)
                            gp_DeleteAttachedFiles(lstrInvoiceNo, "Invoice Review", FileAttachmentEntryType.Invoice)

                        End If
                        If lRetVal = True Then
                            SelectedCount = SelectedCount + 1
                        End If
                    End If

                End If
            Next
            Dim Msg As String = ""
            Dim strPaymentMsg As String = ""
            ' The payment heading is used only when ViewState("IR_paymentMsg") holds text; Msg is
            ' then reused for the linked-invoice heading.
            Msg = "The following invoice(s) was not " & IIf(Not IsVoid, "reversed", "voided") & " because payment(s) were associated with these invoice(s).\n\n"
            If Not Me.ViewState("IR_paymentMsg") Is Nothing Then
                strPaymentMsg = Msg & Me.ViewState("IR_paymentMsg") & "\n\n"
            End If
            Msg = "The following invoice(s) was not " & IIf(Not IsVoid, "reversed", "voided") & " because there is an associated " & Session("LateFee_CustomLabel") & "\n"
            Msg += "invoice. Please " & lnkReverse.Text.ToLower & " the " & Session("LateFee_CustomLabel") & " invoice first for the following invoice(s):\n\n"
            ' Invoices collected by the linked-transaction check are listed under the late-fee
            ' heading, which names the reverse link's own text.
            If lstrInvNo <> "" Then
                strPaymentMsg = strPaymentMsg & Msg & lstrInvNo
            End If
            Dim Msg3 As String = ""
            If lintVoidInvSelectCount > 0 Then
                ' Msg3 is shown only in the successful reverse alert, not in the void alert.
                Msg3 = lintVoidInvSelectCount & " of Selected Invoice(s) are void.\nThey cannot be reversed."
            End If
            ' lRetVal holds the result of the last ff_Reverse call made, so the count alert
            ' appears only when that call succeeded and no blocking message exists.
            If lRetVal = True Then
                'Display message here not in ff_Reverse
                If strPaymentMsg = "" Then
                    If IsVoid Then
                        Alert.Show(SelectedCount & " Selected Invoice(s) were Voided  Successfully!", "", False, "", Me.Page.Title)
                    Else
                        Alert.Show(SelectedCount & " Selected Invoice(s) were Reversed Successfully!" & "\n" & Msg3, "", False, "", Me.Page.Title)
                    End If
                Else
                    Alert.Show(strPaymentMsg, "", False, "", Me.Page.Title)
                End If
            Else
                If strPaymentMsg <> "" Then
                    Alert.Show(strPaymentMsg, "", False, "", Me.Page.Title)
                End If
                If Msg2 <> "" Then
                    Alert.Show(Msg2, "", False, "", Me.Page.Title)
                End If
            End If
            ' The grid is reloaded after every run, and the payment text is cleared so it is not
            ' shown again on a later postback.
            fp_RetrieveInvoices(False)
            Me.ViewState("IR_paymentMsg") = Nothing
        End If
    End Sub

    Private Sub fp_SetTemplateCellValue(ByVal rowID As Integer, ByVal controlName As String, ByVal value As Object)

        Dim lBox As TextBox
        ' Rows map to naming-container IDs offset by 3 with two digits: row 0 becomes
        ' gridIR$ctl03, row 6 gridIR$ctl09, and row 7 gridIR$ctl10 with no zero padding.
        If rowID < 7 Then
            lBox = DirectCast(FindControl("gridIR$ctl0" & (rowID + 3) & "$" & controlName), TextBox)
        Else
            lBox = DirectCast(FindControl("gridIR$ctl" & (rowID + 3) & "$" & controlName), TextBox)
        End If

        ' A control name that does not resolve to a TextBox is ignored rather than raising an
        ' error.
        If lBox IsNot Nothing Then
            lBox.Text = value
        End If

    End Sub

End Class
