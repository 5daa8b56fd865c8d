' Invoice review printing and grid handling, shared across the page through Session and ViewState.
' fp_Print checks that a grid row is selected, takes the template path from that row's textbox,
' and builds a Crystal-style selection formula. It then confirms the template sits inside an
' allowed folder before handing off to gp_PrintReportNET. fp_PrintBillsActual adds clauses to the
' ViewState key "IR_SelectionFormulaMultipeInv", each followed by " or ". fp_Print strips the last
' " or " and clears the key after printing. The grid handlers rebind from Session("dtIR") and then
' reapply the invoice-number column and colour coding.
Imports System.Web.UI.WebControls
Imports BRINOMEX.Core.Utility
Imports BRINOMEX.Core.Utility.VariableType.A

Partial Public Class InvReview
    Inherits BasePage

    Private Sub fp_PrintBillsActual(ByVal contype As String, ByVal filterstring As String, ByVal PreviewOrPrint As String, ByVal Reportfilename As String)

        ' Prefixes a backslash so that joining with InvoicesPath always has a separator, e.g.
        ' "Fixed Invoice.rpc" becomes "\Fixed Invoice.rpc".
        If Not Reportfilename.Contains("\") Then
            Reportfilename = "\" & Reportfilename
        End If

        ' For void invoices the resolved file is stored where fp_Print reads it, in
        ' Session("IR_ProjectInvoiceFile").
        If contype = "VOID" Then
            Session("IR_ProjectInvoiceFile") = Reportfilename
        End If

        Dim reportpath As String = Session("InvoicesPath") & Reportfilename
        ' Collapses the doubled separator that appears when InvoicesPath already ends in a
        ' backslash, e.g. "C:\Inv\" & "\X.rpc" gives "C:\Inv\\X.rpc", which becomes
        ' "C:\Inv\X.rpc".
        reportpath = reportpath.Replace("\\", "\")
        Dim paramCount As Short = 0
        Dim paramFields(1) As String
        Dim paramValues(1) As String

        If chkDraftInv.Checked = True Then
            paramValues(0) = "True"
            paramFields(0) = "BRINOMEX_SHOW_DRAFT"
            paramCount = 1
        Else
            paramValues(0) = "False"
            paramFields(0) = "BRINOMEX_SHOW_DRAFT"
            paramCount = 1
        End If

        ' The ViewState key must already hold a string, or ToString fails. The Contains check
        ' stops the same clause being added twice. Adding clauses A then B gives "A or B or ", and
        ' fp_Print later trims the trailing " or ".
        If Not ViewState("IR_SelectionFormulaMultipeInv").ToString().Contains(filterstring) Then
            ViewState("IR_SelectionFormulaMultipeInv") += filterstring
            ViewState("IR_SelectionFormulaMultipeInv") += " or "
        End If

    End Sub
    ''' <summary>
    ''' Fills the table only when it is empty, so a table that already has entries returns True
    ''' untouched and Add never meets a duplicate key. Each key maps to the stored setting, or to
    ''' the given default path when no setting exists. On any exception the caller's ByRef reference
    ''' is set to Nothing and False is returned.
    ''' </summary>
    Private Function ff_getInvoiceTemplatesIntoHasTable(ByRef hTable_Invoices As Collections.Hashtable) As Boolean
        Try

            Dim cn As OleDb.OleDbConnection

            If hTable_Invoices.Count <> 0 Then
                Return True
            End If

            ' Uses the connection kept in Session for all setting lookups below.
            cn = Session("cnGlobal")

            ' Fixed invoices default to their own template; every other invoice type below falls
            ' back to the hourly template.
            hTable_Invoices.Add("ls_REPORTS_FIXEDINV", gf_GetSettings(cn, "REPORTS_FIXEDINV", "Fixed Invoices\Fixed Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_HOURLYINV", gf_GetSettings(cn, "REPORTS_HOURLYINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_HNTEINV", gf_GetSettings(cn, "REPORTS_HNTEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_MARKETINGINV", gf_GetSettings(cn, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

            hTable_Invoices.Add("ls_REPORTS_OVERHEADINV", gf_GetSettings(cn, "REPORTS_OVERHEADINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_PERCENTAGEINV", gf_GetSettings(cn, "REPORTS_PERCENTAGEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_RECURRINGINV", gf_GetSettings(cn, "REPORTS_RECURRINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_RNTEINV", gf_GetSettings(cn, "REPORTS_RNTEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_MANUALINV", gf_GetSettings(cn, "REPORTS_MANUALINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_JOINTINV", gf_GetSettings(cn, "REPORTS_JOINTINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_COSTPLUSINV", gf_GetSettings(cn, "REPORTS_COSTPLUSINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

            hTable_Invoices.Add("ls_REPORTS_FIXEDST", gf_GetSettings(cn, "REPORTS_FIXEDST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_HOURLYST", gf_GetSettings(cn, "REPORTS_HOURLYST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_HNTEST", gf_GetSettings(cn, "REPORTS_HNTEST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_MARKETINGST", gf_GetSettings(cn, "REPORTS_MARKETINGST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

            hTable_Invoices.Add("ls_REPORTS_OVERHEADST", gf_GetSettings(cn, "REPORTS_OVERHEADST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_PERCENTAGEST", gf_GetSettings(cn, "REPORTS_PERCENTAGEST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_RECURRINGST", gf_GetSettings(cn, "REPORTS_RECURRINGST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_RNTEST", gf_GetSettings(cn, "REPORTS_RNTEST", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

            ' Manual statements default to an .rpt statement report rather than the hourly
            ' template.
            hTable_Invoices.Add("ls_REPORTS_MANUALST", gf_GetSettings(cn, "REPORTS_MANUALST", "Billing\Statement(by project).rpt", False, "", False))
            hTable_Invoices.Add("ls_REPORTS_RETAINERINVOICE", gf_GetSettings(cn, "REPORTS_RETAINERINVOICE", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

        Catch ex As Exception
            hTable_Invoices = Nothing
            Return False
        Finally

        End Try

        Return True
    End Function
    Private Sub fp_Print(ByVal PRorPV As String)

        ' SelectedIndex of -1 means no row is selected, so the user is warned and nothing prints.
        If (gridIR IsNot Nothing) Then
            If (gridIR.SelectedIndex = -1) Then
                Alert.Show("None of the invoice has been selected. Please check at least one invoice in the below grid.", "", False, "", Page.Title)
                Exit Sub
            End If
        End If

        Dim tmpName As String = "" 'Return value for Filename
        Session("CalledFrom") = "Billing/InvReview.aspx"
        'Get Existing Invoice path from gridview textbox and set it to Global Variable

        If (gridIR.SelectedIndex) <> -1 Then
            ' In HOST mode the [[CIOP]] placeholder is expanded to the custom invoices folder for
            ' this DBID, and the expanded path is kept in tmpName. In other modes tmpName stays
            ' empty, which later selects the InvoicesPath branch.
            If (CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate"), TextBox) IsNot Nothing) Then
                If CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate"), TextBox).Text.Trim <> "" Then
                    If Session("Mode") = "HOST" Then
                        tmpName = CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate"), TextBox).Text.Replace("[[CIOP]]", Session("gs_CustomInvoicesPath") & "\" & "Custom Invoices\" & Session("DBID"))
                        Session("IR_ProjectInvoiceFile") = tmpName
                    Else
                        Session("IR_ProjectInvoiceFile") = CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceTemplate"), TextBox).Text
                    End If
                End If
            End If
        End If

        ' Void invoices can only be printed on their own, never as part of a multi-row selection.
        If fpTotalSelectedRows() > 1 AndAlso ff_IsVoidInvoice() = True Then
            Alert.Show("One or more invoices are Void Invoice(s). Please uncheck Void Invoice(s) from the selected list.", "", False, "", Page.Title)
            Exit Sub
        End If

        ' The ViewState formula is read straight after this call, so the call must come first.
        fp_SetPrintedFlagsandRetreiveFormula()

        Session("IR_Selection_FormlaPrintMoreThanOne") = Me.ViewState("IR_SelectionFormulaMultipeInv")
        ' Drops the trailing " or " left by the clause accumulation. The formula must contain at
        ' least one " or " here, because LastIndexOf returns -1 otherwise.
        Session("IR_Selection_FormlaPrintMoreThanOne") = Session("IR_Selection_FormlaPrintMoreThanOne").Remove(Session("IR_Selection_FormlaPrintMoreThanOne").LastIndexOf(" or "))
        Dim filterstring As String
        filterstring = ""

        Dim paramCount As Short = 0

        Dim paramFields(1) As String
        Dim paramValues(1) As String
        Dim printFileName As String

        printFileName = ""

        ' A single non-void invoice is filtered by its number and by payID being null. A void
        ' invoice uses the accumulated multi-invoice formula. In any other case the filter stays
        ' empty.
        If Session("IR_InvNum") <> "" AndAlso ff_IsVoidInvoice() = False Then
            filterstring = "{TransactionTable.TransactionInvNum} = '" & Session("IR_InvNum") & "' AND  ISNULL({TransactionTable.payID})"
        ElseIf ff_IsVoidInvoice() = True Then
            filterstring = Session("IR_Selection_FormlaPrintMoreThanOne")
        End If

        ' Passes the draft flag to the report as BRINOMEX_SHOW_DRAFT, with paramCount 1 and a
        ' single parameter in each array.
        If Session("IsDraftInvs") = True Then
            paramValues(0) = "True"
            paramFields(0) = "BRINOMEX_SHOW_DRAFT"
            paramCount = 1
        Else
            paramValues(0) = "False"
            paramFields(0) = "BRINOMEX_SHOW_DRAFT"
            paramCount = 1
        End If

        Try
            Dim reportpath, strLogoPath As String
            reportpath = Session("InvoicesPath") & "\" & Session("IR_ProjectInvoiceFile").ToString
            If tmpName <> "" Then
                printFileName = System.IO.Path.GetFileNameWithoutExtension(tmpName)
            Else
                printFileName = System.IO.Path.GetFileNameWithoutExtension(reportpath)
            End If

            ' A custom template must lie under either the custom invoices folder or InvoicesPath,
            ' and a standard template must lie under InvoicesPath. A failed check throws an
            ' IOException, which the Catch logs, so no report is produced.
            If tmpName <> "" Then
                If Not (ff_IsPathWithinFolder(Session("gs_CustomInvoicesPath") & "\" & "Custom Invoices\" & Session("DBID"), tmpName) OrElse ff_IsPathWithinFolder(Session("InvoicesPath"), tmpName)) Then
                    Throw New System.IO.IOException("The invoice template is not located in the invoices folder.")
                End If
                gp_PrintReportNET(PRorPV, tmpName, filterstring, paramCount, paramFields, paramValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
            Else
                If Not ff_IsPathWithinFolder(Session("InvoicesPath"), reportpath) Then
                    Throw New System.IO.IOException("The invoice template is not located in the invoices folder.")
                End If
                gp_PrintReportNET(PRorPV, reportpath, filterstring, paramCount, paramFields, paramValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

        ' Clears the accumulated formula so the next print starts empty. The early Exit Sub paths
        ' above skip this reset.
        Me.ViewState("IR_SelectionFormulaMultipeInv") = ""
    End Sub
    ''' <summary>
    ''' GetFullPath resolves ".." segments before the prefix test, so "C:\Inv\..\Other\x.rpc" is
    ''' compared as "C:\Other\x.rpc". The base always gets one trailing backslash, so "C:\Inv" does
    ''' not match "C:\Invoices2\x.rpc". An empty base becomes the root of the current drive, and an
    ''' empty candidate returns False. The comparison ignores case.
    ''' </summary>
    Private Shared Function ff_IsPathWithinFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
        If String.IsNullOrEmpty(candidatePath) Then
            Return False
        End If
        Dim fullBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), "\", baseFolder)).TrimEnd("\"c, "/"c) & "\"
        Dim fullCandidate As String = System.IO.Path.GetFullPath(candidatePath)
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function fp_ParseMultipleSubmittedInvoices(ByRef lsbitems As System.Text.StringBuilder, Optional ByRef pInvCount As Short = 0) As Boolean
        ' This Functions parse the submitted invoices in to the string format which are the comma seperated.

        Dim lsitems As String = Session("ShowSubmittedInvNum").ToString

        ' Items are separated by Chr(254). A limit of -1 returns every piece, including empty
        ' ones.
        Dim splitItems() As String = Split(lsitems, Chr(254), -1)


        ' Only more than one item counts as multiple. In that case the builder receives "'a','b',"
        ' with a trailing comma, and pInvCount receives the item count. A single item returns
        ' False and leaves both ByRef arguments untouched.
        If splitItems.Count > 1 Then
            lsbitems = New Text.StringBuilder
            For Each item As String In splitItems
                lsbitems.Append("'" & item & "',")

            Next item
            pInvCount = splitItems.Count()
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        ' Display settings are saved before refreshing, so the refresh sees the current choices.
        fp_SaveDisplaySettings()
        fp_Refresh()
    End Sub

    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        ' Resets to the first page because the old page index may not exist under the new page
        ' size.
        gridIR.CurrentPageIndex = 0
        gridIR.PageSize = CInt(ddRows.SelectedValue)

        Dim cnT As OleDb.OleDbConnection
        cnT = Session("cnGlobal")
        ' Stores the dropdown's index, not its value, as a per-user setting keyed on the
        ' upper-cased user ID.
        gf_WriteSettings(cnT, "NUMBER_OF_ROWS_IR", ddRows.SelectedIndex, True, UCase(Session("gs_UserID")), False)

        ' Clears the selection, then rebinds from the cached Session table. The invoice-number
        ' fill and colour coding run only after binding.
        gridIR.SelectedIndex = -1
        BindGrid(gridIR, Session("dtIR"))
        fp_FillInvNoGridColumn()
        fp_ApplyColorCode()

    End Sub
    Private Sub gridIR_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridIR.Init
        ' Applies amount formatting to grid columns 7, 8, 9, 20, 21 and 22.
        gf_ApplyDecimalFormatterToGridColumn(
    {gridIR.Columns.Item(7), gridIR.Columns.Item(8), gridIR.Columns.Item(9), gridIR.Columns.Item(20), gridIR.Columns.Item(21), gridIR.Columns.Item(22)},
    {"Amount", "Amount", "Amount", "Amount", "Amount", "Amount"}, False)
    End Sub

    Protected Sub gridIR_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridIR.ItemCreated
        ' Header tooltips are set by fixed cell position, so reordering the grid columns requires
        ' updating these indexes.
        If e.Item.ItemType = ListItemType.Header Then

            e.Item.Cells(1).ToolTip = "click to select all"
            e.Item.Cells(2).ToolTip = "Invoice Number"
            e.Item.Cells(3).ToolTip = "Invoice Date"
            e.Item.Cells(4).ToolTip = "Project ID"
            e.Item.Cells(5).ToolTip = "Project Name"
            e.Item.Cells(6).ToolTip = "Net Amount"
            e.Item.Cells(7).ToolTip = "Paid"
            e.Item.Cells(8).ToolTip = "Balance"
            e.Item.Cells(9).ToolTip = "Late Fee"
            e.Item.Cells(10).ToolTip = "Client ID"
            e.Item.Cells(11).ToolTip = "Amount"
            e.Item.Cells(12).ToolTip = "Main Service tax"
            e.Item.Cells(13).ToolTip = "Main Expense tax"
            e.Item.Cells(14).ToolTip = "Total Tax"
            e.Item.Cells(15).ToolTip = "Due Date"
            e.Item.Cells(16).ToolTip = "Over Due Date"
            e.Item.Cells(17).ToolTip = "Is Void Invoice"
            e.Item.Cells(18).ToolTip = "Project Notes"
            e.Item.Cells(19).ToolTip = "Project Manager"
            e.Item.Cells(20).ToolTip = "Retainage Paid"
            e.Item.Cells(21).ToolTip = "Retainage"
            e.Item.Cells(22).ToolTip = "Fixed Fee"
            e.Item.Cells(23).ToolTip = "Submitted By"
            e.Item.Cells(24).ToolTip = "Approved By"
            e.Item.Cells(25).ToolTip = "Approval Status"
            e.Item.Cells(26).ToolTip = "Invoice Template Attached"
            e.Item.Cells(27).ToolTip = "Row"
            e.Item.Cells(28).ToolTip = "Invoice Printed On"
            e.Item.Cells(29).ToolTip = "Invoice Emailed On"
            e.Item.Cells(30).ToolTip = "Reference Number"
            e.Item.Cells(31).ToolTip = "Referal Number"
        End If

        ' Each data row gets a new custom-fields object holding its five "txtOther" textboxes.
        ' objCustomUIIR is reassigned for every row, so after creation it refers to the last row
        ' created.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            gi_CustomCount = 5
            objCustomUIIR = New clsCustomFields
            Dim txtFC1 As TextBox = TryCast(e.Item.FindControl("txtOther1"), TextBox)
            Dim txtFC2 As TextBox = TryCast(e.Item.FindControl("txtOther2"), TextBox)
            Dim txtFC3 As TextBox = TryCast(e.Item.FindControl("txtOther3"), TextBox)

            Dim txtFC4 As TextBox = TryCast(e.Item.FindControl("txtOther4"), TextBox)
            Dim txtFC5 As TextBox = TryCast(e.Item.FindControl("txtOther5"), TextBox)

            objCustomUIIR.CustomTextBoxes = New TextBox(4) {txtFC1, txtFC2, txtFC3, txtFC4, txtFC5}
            objCustomUIIR.CustomModuleID = "Invoice"
            objCustomUIIR.IsPagePostBack = Page.IsPostBack
        End If


    End Sub
    Private Sub gridIR_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridIR.PageIndexChanged
        ' With On Error Resume Next, any failing step below is skipped silently and the remaining
        ' steps still run.
        On Error Resume Next
        gridIR.CurrentPageIndex = e.NewPageIndex
        gridIR.SelectedIndex = -1
        BindGrid(gridIR, Session("dtIR"))
        fp_FillInvNoGridColumn()
        gridIR.SelectedIndex = -1
        fp_ApplyColorCode()

    End Sub

End Class
