' Drives the billing review details grid for time and expense entries, switching between the two
' by the hidden currentMode value, which every rebind path (paging, sorting, page-size change,
' update) reads to choose ShowTimeDetails or ShowExpenseDetails. While rows bind, each data row
' gets client scripts and enabled, visible or read-only states from security settings, the
' AllowUpdate_BR session flag and links to AP, and adds its hours or units and its amount into the
' shared f_UnitsOrHoursTotal and f_AmountTotal fields, which the footer row then shows. Project
' tax and fixed-fee settings are read from the Project table through ByRef outputs. A lock check
' compares billing review IDs on time and expense rows with the session's BR_SessionGUID and
' offers to unlock them. Report links hand fixed report paths to fp_PrintReport.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.Web.HttpServerUtility
Imports BQTimeLock2017Netx64.AdminSaaS
Imports BQTimeLock2017Netx64

Partial Public Class br
    Inherits BasePage

#Region "global variables/declarations"

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Reads one Project row and returns its service tax settings through the ByRef arguments. The
    ''' outputs are assigned only when a row is found, so with no matching project the caller's
    ''' values stay as they were. FixedFeeRatio changes only for the two contract types tested; for
    ''' any other ProjectConType it keeps its incoming value.
    ''' </summary>
    Private Sub fp_GetProjectServiceTax(ByVal pProjectID As String, ByRef MSTNoItemTax As String, _
                                        ByRef MainServiceTax As String, ByRef FixedFee As String, ByRef FixedFeeRatio As Decimal)
        Dim ls_MSTNoItemTax As String = "0"
        Dim ls_MainServiceTax As String = "0"
        Dim ls_FixedFee As String = "0"

        Dim ldr_Result As DataRowCollection = Nothing
        ' The project ID is put into the SQL text with each single quote doubled, so an ID such as
        ' O'Hara becomes O''Hara inside the literal.
        Dim ls_strSQL As String = "SELECT MSTNoItemTax, MainServiceTax,FixedFee,FixedFeePercentage,ProjectConAmt,ProjectConType FROM Project WHERE ProjectID = '" + Replace(pProjectID, "'", "''") + "';"
        ldr_Result = gf_GetDataRows(ls_strSQL)

        If (Not ldr_Result Is Nothing) AndAlso (ldr_Result.Count > 0) Then

            ' A NULL column becomes the string "0", never Nothing, so callers can convert the
            ' outputs to numbers without a null check.
            If IsDBNull(ldr_Result(0)("MainServiceTax")) = False Then
                ls_MainServiceTax = ldr_Result(0)("MainServiceTax") & ""
            Else
                ls_MainServiceTax = "0"
            End If

            If IsDBNull(ldr_Result(0)("MSTNoItemTax")) = False Then
                ls_MSTNoItemTax = ldr_Result(0)("MSTNoItemTax") & ""
            Else
                ls_MSTNoItemTax = "0"
            End If

            If IsDBNull(ldr_Result(0)("FixedFee")) = False Then
                ls_FixedFee = ldr_Result(0)("FixedFee") & ""
            Else
                ls_FixedFee = "0"
            End If

            ' Example: Cost + Fixed Fee with FixedFee 5000 and ProjectConAmt 50000 gives a ratio
            ' of 0.1.
            If ldr_Result(0)("ProjectConType") = "Cost + Fixed Fee" Then
                FixedFeeRatio = CDec(ldr_Result(0)("FixedFee") / ldr_Result(0)("ProjectConAmt"))
            ElseIf ldr_Result(0)("ProjectConType") = "Cost + Percentage" Then
                ' Example: Cost + Percentage with FixedFeePercentage 12 gives 0.12, and FixedFee
                ' is forced to "0" because the fee comes from the percentage instead.
                FixedFeeRatio = CDec(ldr_Result(0)("FixedFeePercentage") / 100)
                ls_FixedFee = "0"
            End If

            MainServiceTax = ls_MainServiceTax
            MSTNoItemTax = ls_MSTNoItemTax
            FixedFee = ls_FixedFee
        End If
    End Sub

    ''' <summary>
    ''' Works like fp_GetProjectServiceTax, but reads the expense tax columns and returns the fixed
    ''' fee as a Decimal. Any exception is logged and not rethrown, so after a failure the caller
    ''' sees only the outputs assigned before the error.
    ''' </summary>
    Private Sub fp_GetProjectExpenseTax(ByVal pProjectID As String, ByRef METNoItemTax As String, ByRef MainExpenseTax As String, ByRef ld_FixedFee As Decimal, ByRef FixedFeeRatio As Decimal)
        Try
            Dim ldr_Result As DataRowCollection = Nothing
            Dim ls_strSQL As String
            Dim ls_METNoItemTax As String = "0"
            Dim ls_MainExpenseTax As String = "0"

            ldr_Result = Nothing

            ls_strSQL = "SELECT METNoItemTax, MainExpenseTax,FixedFee,ProjectConType,FixedFeePercentage,ProjectConAmt FROM Project WHERE ProjectID = '" + Replace(pProjectID, "'", "''") + "';"
            ldr_Result = gf_GetDataRows(ls_strSQL)

            If (Not ldr_Result Is Nothing) AndAlso (ldr_Result.Count > 0) Then
                If IsDBNull(ldr_Result(0)("MainExpenseTax")) = False Then
                    ls_MainExpenseTax = ldr_Result(0)("MainExpenseTax") & ""
                Else
                    ls_MainExpenseTax = "0"
                End If

                If IsDBNull(ldr_Result(0)("METNoItemTax")) = False Then
                    ls_METNoItemTax = ldr_Result(0)("METNoItemTax") & ""
                Else
                    ls_METNoItemTax = "0"
                End If

                ' Unlike the two tax outputs, ld_FixedFee is assigned directly here and is not
                ' staged in a local first.
                If IsDBNull(ldr_Result(0)("FixedFee")) = False Then
                    ld_FixedFee = CDec(ldr_Result(0)("FixedFee"))
                Else
                    ld_FixedFee = CDec("0")
                End If

                ' Same ratio rule as for service tax: for Cost + Percentage, 12 becomes 0.12 and
                ' the fixed fee is zeroed.
                If ldr_Result(0)("ProjectConType") = "Cost + Fixed Fee" Then
                    FixedFeeRatio = CDec(ldr_Result(0)("FixedFee") / ldr_Result(0)("ProjectConAmt"))
                ElseIf ldr_Result(0)("ProjectConType") = "Cost + Percentage" Then
                    FixedFeeRatio = CDec(ldr_Result(0)("FixedFeePercentage") / 100)
                    ld_FixedFee = 0
                End If

                MainExpenseTax = ls_MainExpenseTax
                METNoItemTax = ls_METNoItemTax
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Counts time entries and expense log rows that carry a billing review ID other than this
    ''' session's BR_SessionGUID. If either count is above zero, it asks the user to confirm, and OK
    ''' runs the client function UnlockTEELWithWait().
    ''' </summary>
    Private Sub fp_IsBRLocked()
        Try
            Dim ls_CheckSQL As String
            Dim ls_CheckExpSQL As String
            ls_CheckSQL = "SELECT COUNT(*) FROM TimeEntry WHERE BRID IS NOT NULL "
            ls_CheckExpSQL = "SELECT COUNT(*) FROM ExpenseLog WHERE BRID IS NOT NULL "
            ' The GUID literal syntax depends on the provider. JET uses the {guid {...}} form, and
            ' every other provider gets the braced GUID as a quoted string.
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ls_CheckSQL = ls_CheckSQL & " AND BRID <> {guid {" & Session("BR_SessionGUID").ToString & "}};"
                    ls_CheckExpSQL = ls_CheckExpSQL & " AND BRID <> {guid {" & Session("BR_SessionGUID").ToString & "}};"
                Case Else
                    ls_CheckSQL = ls_CheckSQL & " AND BRID <> '{" & Session("BR_SessionGUID").ToString & "}';"
                    ls_CheckExpSQL = ls_CheckExpSQL & " AND BRID <> '{" & Session("BR_SessionGUID").ToString & "}';"
            End Select

            ' The message text reuses ls_CheckSQL once the counts have been taken.
            If gf_ExecuteQueryScalar(ls_CheckSQL, Session("cnGlobal"), "Double") > 0 Or gf_ExecuteQueryScalar(ls_CheckExpSQL, Session("cnGlobal"), "Double") > 0 Then
                ls_CheckSQL = "It appears someone else is using Billing Review and some of the time and expense entries you are about to review for billing may be locked."
                ls_CheckSQL = ls_CheckSQL + vbCrLf + vbCrLf
                ls_CheckSQL = ls_CheckSQL + "Please click on OK to unlock them and proceed to billing?"
                ' The message is JavaScript-string-encoded so its line breaks and any quotes
                ' cannot break the generated confirm script.
                ConfirmWithactionScript(HttpUtility.JavaScriptStringEncode(ls_CheckSQL), "UnlockTEELWithWait()")
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Any mode other than "Time" is treated as expense mode.
    ''' </summary>
    Private Sub fp_UpdateTEEL()
        If currentMode.Value = "Time" Then
            fp_UpdateTimeEntries()
        Else
            fp_UpdateExpenseEntries()
        End If
    End Sub
    ''' <summary>
    ''' Unchecks the filter box and then refills the from/to text through fp_FillFromToAjaxText.
    ''' </summary>
    Private Sub fp_ClearAll()
        chkFilters.Checked = False
        fp_FillFromToAjaxText()
    End Sub

#End Region

#Region "Grid Events"

    Private Sub gridTEDetails_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridTEDetails.Init
        ' Columns are taken by position, so 9 and 10 must stay the Amount and Rate columns, in the
        ' same order as the data field names below.
        Dim ao_Columns() As Object = {gridTEDetails.Columns(9), gridTEDetails.Columns(10)}
        Dim as_ColsDataFields() As Object = {"Amount", "Rate"}
        gf_ApplyDecimalFormatterToGridColumn(ao_Columns, as_ColsDataFields, True)
    End Sub
    Private Sub gridTEDetails_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridTEDetails.PageIndexChanging
        Try
            ' The new page index is set before rebinding so that the rebind shows the requested
            ' page.
            gridTEDetails.PageIndex = e.NewPageIndex
            If currentMode.Value = "Time" Then
                ShowTimeDetails(sender, e)
            Else
                ShowExpenseDetails(sender, e)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    Private Sub gridTEDetails_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridTEDetails.Sorting
        Try
            ' The sort expression is kept in ViewState so later rebinds can use it. fp_toggle
            ' flips on every sort click, including a repeat click on the same column.
            ViewState("SortField") = e.SortExpression
            fp_toggle = Not fp_toggle
            If currentMode.Value = "Time" Then
                ShowTimeDetails(sender, e)
            Else
                ShowExpenseDetails(sender, e)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Configures each data row's editors and adds the row into the running totals, then writes
    ''' those totals when the footer row binds after all data rows.
    ''' </summary>
    Private Sub gridTEDetails_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridTEDetails.RowDataBound
        Dim ls_Proj_ID As String
        Select Case e.Row.RowType
            Case DataControlRowType.Header
            Case DataControlRowType.DataRow
                CType(e.Row.FindControl("txtTEHours"), TextBox).Attributes.Add("autocomplete", "off")
                CType(e.Row.FindControl("txtCostRate"), TextBox).Attributes.Add("autocomplete", "off")
                CType(e.Row.FindControl("txtBillRate"), TextBox).Attributes.Add("autocomplete", "off")

                ' A later Attributes.Add with the same key replaces the earlier value. In both
                ' modes, the onfocus handlers for hours and bill rate set here are overwritten
                ' below by saveTimeExpenseCellValues.
                CType(e.Row.FindControl("txtTEHours"), TextBox).Attributes.Add("onfocus", "javascript:Focused(this)")
                CType(e.Row.FindControl("txtTEHours"), TextBox).Attributes.Add("onblur", "javascript:RatesEdited('" & CType(e.Row.FindControl("txtTEHours"), TextBox).ClientID & "','" & gs_DecimalPlacesForRates & "');")
                CType(e.Row.FindControl("txtCostRate"), TextBox).Attributes.Add("onfocus", "javascript:Focused(this)")
                CType(e.Row.FindControl("txtCostRate"), TextBox).Attributes.Add("onblur", "javascript:RatesEdited('" & CType(e.Row.FindControl("txtCostRate"), TextBox).ClientID & "','" & gs_DecimalPlacesForRates & "');")
                CType(e.Row.FindControl("txtBillRate"), TextBox).Attributes.Add("onfocus", "javascript:Focused(this)")
                CType(e.Row.FindControl("txtBillRate"), TextBox).Attributes.Add("onblur", "javascript:RatesEdited('" & CType(e.Row.FindControl("txtBillRate"), TextBox).ClientID & "','" & gs_DecimalPlacesForRates & "');")

                CType(e.Row.FindControl("txtTEHours"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
                CType(e.Row.FindControl("txtCostRate"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
                CType(e.Row.FindControl("txtBillRate"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")


                ' Entries linked to an AP record keep their hours and cost rate locked, whatever
                ' the mode or permissions.
                Dim ls_TEID As String = e.Row.Cells(gp_GetCellIndex(gridTEDetails, "TEID")).Text
                Dim ls_APID As String = ""

                'Checking TE is linked to AP or not
                If gf_TEELLinkedToAP(ls_TEID, ls_APID) = True Then
                    CType(e.Row.FindControl("txtCostRate"), TextBox).Enabled = False
                    CType(e.Row.FindControl("txtTEHours"), TextBox).Enabled = False
                End If

                ' Without update rights the billable checkbox is disabled in both modes. Further
                ' down, the edit boxes are also disabled and the memo link is reset to its
                ' read-only form, replacing the editable onclick chosen just before.
                If Session("AllowUpdate_BR") = False Then
                    CType(e.Row.FindControl("chkBillable"), CheckBox).Enabled = False
                End If
                If currentMode.Value = "Time" Then
                    If gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, SecurityOption.EnterMemos) = True Then
                        CType(e.Row.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return ShowMemoOnClickBR(this,true);")
                    Else
                        CType(e.Row.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return ShowMemoOnClickBR(this,false);")
                    End If

                    ' In time mode, the cost rate box is hidden when the user cannot enter cost
                    ' rates, or when the SeeExpAddlCosts setting is on.
                    If (gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, SecurityOption.EnterCostRates) = False) Or (gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, SecurityOption.SeeExpAddlCosts) = True) Then
                        CType(e.Row.FindControl("txtCostRate"), TextBox).Visible = False
                    End If

                    ' DataBinder.Eval returns DBNull for a NULL column, and DBNull is not Nothing,
                    ' so NULL cost rates also pass this test.
                    If DataBinder.Eval(e.Row.DataItem, "TECostRate") IsNot Nothing Then
                        CType(e.Row.FindControl("txtCostRate"), TextBox).ReadOnly = True
                    End If

                    CType(e.Row.FindControl("txtTEHours"), TextBox).Attributes.Add("onfocus", "javascript:return saveTimeExpenseCellValues(this,'HiddenTEHours','Time');")
                    CType(e.Row.FindControl("txtBillRate"), TextBox).Attributes.Add("onfocus", "javascript:return saveTimeExpenseCellValues(this,'HiddenTEBillRate','Time');")

                    If Session("AllowUpdate_BR") = False Then
                        CType(e.Row.FindControl("txtTEHours"), TextBox).Enabled = False
                        CType(e.Row.FindControl("txtBillRate"), TextBox).Enabled = False
                        CType(e.Row.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return ShowMemoOnClickBR(this,false);")
                    End If
                ElseIf currentMode.Value = "Expense" Then
                    If gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SecurityOption.EnterExpenseMemos) = True Then
                        CType(e.Row.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return ShowMemoOnClickBR(this,true);")
                    Else
                        CType(e.Row.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return ShowMemoOnClickBR(this,false);")
                    End If


                    ' In expense mode the same test makes the cost box editable, and the cost
                    ' box's onfocus is replaced with the saveTimeExpenseCellValues handler.
                    If DataBinder.Eval(e.Row.DataItem, "TECostRate") IsNot Nothing Then
                        CType(e.Row.FindControl("txtCostRate"), TextBox).ReadOnly = False
                    End If
                    If (gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SecurityOption.SeeExpAddlCosts) = False) Then
                        CType(e.Row.FindControl("txtCostRate"), TextBox).Visible = False
                    End If


                    CType(e.Row.FindControl("txtTEHours"), TextBox).Attributes.Add("onfocus", "javascript:return saveTimeExpenseCellValues(this,'HiddenELUnits','Expense');")
                    CType(e.Row.FindControl("txtCostRate"), TextBox).Attributes.Add("onfocus", "javascript:return saveTimeExpenseCellValues(this,'HiddenELCost','Expense');")
                    CType(e.Row.FindControl("txtBillRate"), TextBox).Attributes.Add("onfocus", "javascript:return saveTimeExpenseCellValues(this,'HiddenELMarkup','Expense');")
                    If Session("AllowUpdate_BR") = False Then
                        CType(e.Row.FindControl("txtTEHours"), TextBox).Enabled = False
                        CType(e.Row.FindControl("txtBillRate"), TextBox).Enabled = False
                        CType(e.Row.FindControl("txtCostRate"), TextBox).Enabled = False
                        CType(e.Row.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return ShowMemoOnClickBR(this,false);")
                    End If
                End If

                ' This runs one Project query per data row.
                ls_Proj_ID = e.Row.Cells(gp_GetCellIndex(gridTEDetails, "ProjectID")).Text
                If fp_CheckExpPartofContract(ls_Proj_ID) = True Then
                    CType(e.Row.FindControl("chkExtra"), CheckBox).Enabled = False
                End If

                ' Hours or units are converted from US number format before they are summed. An
                ' empty box adds nothing to the total.
                If CType(e.Row.FindControl("txtTEHours"), TextBox).Text <> "" Then
                    f_UnitsOrHoursTotal = f_UnitsOrHoursTotal + CDbl(gf_ConvertUSNumToGlobalDecimal(CType(e.Row.FindControl("txtTEHours"), TextBox).Text))
                End If
                f_amount = e.Row.Cells(gp_GetCellIndex(gridTEDetails, "Amount")).Text
                ' The amount cell text is HTML-decoded first, and an empty result counts as zero,
                ' so blank cells do not break the conversion.
                f_amount = gf_CleanedHTMLDecode(f_amount)
                If f_amount = "" Then
                    f_amount = "0"
                End If
                f_AmountTotal = f_AmountTotal + CDbl(gf_ConvertUSNumToGlobalDecimal(f_amount))

            Case DataControlRowType.Footer
                ' Cell 8 is addressed by position and must line up with the hours/units column.
                ' Example: rows of 2.5 and 1.5 show 4.00 when gs_DecimalPlacesForUnits is 2.
                e.Row.Cells(8).Text = FormatNumber(f_UnitsOrHoursTotal, gs_DecimalPlacesForUnits)
                e.Row.Cells(8).Style.Add("font-size", "9pt")
                e.Row.Cells(8).Style.Add("font-weight", "bold")

                ' The amount total is shown as currency, with the decimal places taken from the
                ' DecimalPlacesForAmounts session value.
                e.Row.Cells(gp_GetCellIndex(gridTEDetails, "Amount")).Text = FormatCurrency(f_AmountTotal, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
                e.Row.Cells(gp_GetCellIndex(gridTEDetails, "Amount")).Style.Add("font-size", "9pt")
                e.Row.Cells(gp_GetCellIndex(gridTEDetails, "Amount")).Style.Add("font-weight", "bold")

        End Select

    End Sub
    ''' <summary>
    ''' For a header row, makes the whole cell of every sortable column clickable. It looks for the
    ''' cell's Sort link button, sets skipWarning on click and shows a pointer cursor. Cell i is
    ''' assumed to match column i.
    ''' </summary>
    Private Sub MakeGridViewHeaderClickable(ByVal gridView As GridView, ByVal gridViewRow As GridViewRow)
        If gridViewRow.RowType = DataControlRowType.Header Then
            For i As Integer = 0 To gridView.Columns.Count - 1
                Dim columnName As String = gridView.Columns(i).SortExpression
                Dim cell As TableCell = gridViewRow.Cells(i)
                If Not String.IsNullOrEmpty(columnName) Then
                    For Each childControl As Control In gridViewRow.Cells(i).Controls
                        Dim linkButton As LinkButton = CType(childControl, LinkButton)
                        If linkButton IsNot Nothing AndAlso linkButton.CommandName = "Sort" Then
                            cell.Attributes.Add("onclick", "JavaScript:skipWarning=true;")
                            ' The second Style.Add replaces the first for the same key, so the
                            ' cursor ends up as "pointer".
                            cell.Style.Add(HtmlTextWriterStyle.Cursor, "hand")
                            cell.Style.Add(HtmlTextWriterStyle.Cursor, "pointer")
                            Exit For
                        End If
                    Next
                End If
            Next
        End If
    End Sub

#End Region

#Region "Link Events"
    Private Sub lnkClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClear.Click
        fp_ClearAll()
    End Sub
#End Region

#Region "DropDown Events"
    ''' <summary>
    ''' Changing the rows-per-page choice rebinds in the current mode, passing the grid itself as
    ''' the sender.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        If currentMode.Value = "Time" Then
            ShowTimeDetails(gridTEDetails, e)
        Else
            ShowExpenseDetails(gridTEDetails, e)
        End If
    End Sub
#End Region

#Region "Reports"
    Private Sub lnkBRReportDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkBRReportDetails.Click
        ' Each report link passes a report path relative to the Billing folder, along with a False
        ' flag.
        fp_PrintReport("Billing\bill review details.rpl", False)
    End Sub

    Private Sub lnkBRReportMemos_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkBRReportMemos.Click
        fp_PrintReport("Billing\Bill Review Details with Memos.rpl", False)
    End Sub

    Private Sub lnkBRReportSummary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkBRReportSummary.Click
        fp_PrintReport("Billing\bill review.rpl", False)
    End Sub

    Private Sub lnkBRPhasedProjectsSummary_Click(sender As Object, e As EventArgs) Handles lnkBRPhasedProjectsSummary.Click
        fp_PrintReport("Billing\Billing Review for Phased Projects - Summary.rpt", False)
    End Sub

    Private Sub lnkBRPhasedProjectsDetail_Click(sender As Object, e As EventArgs) Handles lnkBRPhasedProjectsDetail.Click
        fp_PrintReport("Billing\Billing Review for Phased Projects - Detail.rpt", False)
    End Sub
#End Region

    ''' <summary>
    ''' Returns False only when the ExpPartofContract scalar is exactly "0"; any other value counts
    ''' as part of the contract. When it returns True, the row's chkExtra checkbox is disabled.
    ''' </summary>
    Private Function fp_CheckExpPartofContract(ByVal ls_ProjectID As String) As Boolean
        Dim ls_ExpPartofContract As String
        Dim ls_SQL As String
        ls_SQL = "SELECT ExpPartofContract FROM Project WHERE ProjectID='" & Replace(ls_ProjectID, "'", "''") & "';"
        ls_ExpPartofContract = gf_ExecuteQueryScalar(ls_SQL, Session("CnGlobal"))

        If ls_ExpPartofContract = "0" Then
            fp_CheckExpPartofContract = False
        Else
            fp_CheckExpPartofContract = True
        End If

    End Function
End Class
