' Builds each part of the reviewer grid as the DataGrid binds it. The header gets select-all
' scripts. Each Time or Expense item row gets memo and approval scripts, and its approval checkbox
' is disabled by session security flags, date limits and self-editing rules. Each item row's money
' columns are formatted, shown or hidden, and added into page-level running totals that the
' footer, bound after the rows, writes into its labels. Settings come from Session, shared
' decimal-place values and two ViewState flags, and row fields are read through named template
' controls and through fixed or name-looked-up cell indexes.
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration.ConfigurationManager

Imports System.Math


Partial Class Reviewer
    Inherits BasePage
    ''' <summary>
    ''' Running totals shared across ItemDataBound calls: each item row adds to them and the footer
    ''' reads them. They start at zero for every page instance. TotHrsTE counts only Time rows and
    ''' TotUnitsEL only Expense rows, while the others take every item row that gets through the Try
    ''' block below.
    ''' </summary>
    Dim TotHrsTE, TotUnitsEL, totHrs, totCostRate, totBillRate, totCHargeAmnt, totCostAmnt, totwud, totTEElAmount As Double
#Region "   Grid Starting Events (Item Bound,DataBinding...) "


    ''' <summary>
    ''' Runs once per grid item in render order (header, then each row, then footer), which is why
    ''' the footer can read totals the rows have already built.
    ''' </summary>
    Protected Sub grdReviewer_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grdReviewer.ItemDataBound

        Dim ChkApprove As CheckBox
        Select Case e.Item.ItemType
            Case ListItemType.Header
                If e.Item.FindControl("chkSelectHeader") IsNot Nothing Then
                    ' The header checkbox passes its own client ID, the row checkbox ID suffix
                    ' chkSelected, the grid ID and the number 3 to the client-side selectAllChk.
                    CType(e.Item.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" & CType(e.Item.FindControl("chkSelectHeader"), CheckBox).ClientID & "','chkSelected','grdReviewer',3)")
                End If
                'Approval section
                If e.Item.FindControl("chkSelectHeaderApprove") IsNot Nothing Then
                    ' The approval header adds a fifth argument true to selectAllChk, then calls
                    ' fp_setRowHdnApprovalStatus_OnSelectAll with the hidden-field suffix
                    ' HdnApprovalSatus, spelled exactly as passed.
                    CType(e.Item.FindControl("chkSelectHeaderApprove"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" & CType(e.Item.FindControl("chkSelectHeaderApprove"), CheckBox).ClientID & "','chkApproved','grdReviewer',3,true);fp_setRowHdnApprovalStatus_OnSelectAll('" & CType(e.Item.FindControl("chkSelectHeaderApprove"), CheckBox).ClientID & "','chkApproved','grdReviewer',3,'HdnApprovalSatus');")
                End If
            ' Time and Expense rows follow the same steps with separate session keys; rows of any
            ' other LBLType skip both branches but still reach the formatting and totals below.
            Case ListItemType.Item, ListItemType.AlternatingItem

                ' chkApproved must exist in the item template: it is used outside the Try, so a
                ' missing control raises NullReferenceException and stops the bind.
                ChkApprove = e.Item.FindControl("chkApproved")

                ' The checked state at bind time is written into the script as the text True or
                ' False, so the client handler receives the state the row was rendered with.
                ChkApprove.Attributes.Add("onclick", "javascript:return fp_setRowHdnApprovalStatus_OnCheckChange(this,'" & CType(ChkApprove, CheckBox).Checked & "')")
                If (CType(e.Item.FindControl("LBLType"), Label).Text = "Time") Then
                    ' Label text is converted to Double by late binding; non-numeric text throws
                    ' here, outside the Try, and aborts binding.
                    TotHrsTE += CType(e.Item.FindControl("lblHrs"), Label).Text
                    If (Session("giTEAllowMemo") = True) Then

                        ' DataGrid renders an empty cell as &nbsp;, so stripping it shows whether
                        ' an invoice number exists. A billed entry's memo is editable only with
                        ' gi_TEAllowBilledEdit. Unbilled entries are editable whenever memos are
                        ' allowed.
                        If Not (e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "InvNum")).Text.Replace("&nbsp;", "") = "") Then
                            If (Session("gi_TEAllowBilledEdit") = False) Then

                                CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,false,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")
                            Else
                                CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,true,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")
                            End If

                        Else


                            CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,true,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")
                        End If
                    Else
                        ' With memos turned off the link is always opened read-only, whatever the
                        ' billing state.
                        CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,false,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")
                    End If

                    ' Cell 18 is addressed by fixed index, unlike the name lookups above, so the
                    ' column order decides where this blocking click handler lands. Its return
                    ' false stops the click, and the checkbox is also disabled server-side.
                    If (Session("giAllowToApproveTEs") = False) Then
                        e.Item.Cells(18).Attributes.Add("onclick", "javascript:checkApproveUnapproveSecurity('Time'); return false;")
                        ChkApprove.Enabled = False
                    End If
                    Dim WorkDateError As String = ""
                    ' Day count from the work date in cell 1 to today, with the time stripped from
                    ' Now; positive means the entry lies in the past. A work date ten days ago
                    ' gives 10, one three days ahead gives -3. The week arguments have no effect
                    ' on a Day interval.
                    Dim DayDiff As Integer = DateDiff(DateInterval.Day, CDate(e.Item.Cells(1).Text), CDate(Now.ToShortDateString), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    If (Session("giTEAdjustDateBeyondSystemSettings") = False) Then
                        Dim DateTEPast As Integer = Session("DATE_ENT_OLDER")
                        Dim DateTEFuture As Integer = Session("DATE_ENT_GREATER")


                        ' Limits are inclusive: with DATE_ENT_OLDER = 30, an entry 30 days old
                        ' stays approvable and one 31 days old is disabled; with DATE_ENT_GREATER
                        ' = 3, DayDiff -5 gives Abs 5 > 3 and disables it. Case 0, today, is not
                        ' limited.
                        Select Case DayDiff
                            Case 0

                            Case Is > 0
                                If (DayDiff > DateTEPast) Then
                                    WorkDateError = "Your security settings restrict you from recording a time entry "
                                    WorkDateError = WorkDateError & "that is more than " & DateTEPast & " days old."
                                    ChkApprove.Enabled = False
                                End If
                            Case Is < 0
                                If (Math.Abs(DayDiff) > DateTEFuture) Then
                                    WorkDateError = "Your security settings restrict you from recording a time entry "
                                    WorkDateError = WorkDateError & "that is more than " & DateTEFuture & " days in advance."
                                    ChkApprove.Enabled = False
                                End If
                        End Select
                    End If
                    ' Under self-editing only, approval needs the trimmed session user ID to equal
                    ' the text of cell 2.
                    If Session("giTE_SelfEditingOnly") AndAlso Not (Session("gs_userID").ToString.Trim() = (e.Item.Cells(2).Text & "")) Then
                        ChkApprove.Enabled = False
                    End If

                ElseIf (CType(e.Item.FindControl("LBLType"), Label).Text = "Expense") Then
                    ' Expense rows read their quantity from the same lblHrs label but add it to
                    ' the units total, which the footer formats with its own decimal setting.
                    TotUnitsEL += CType(e.Item.FindControl("lblHrs"), Label).Text
                    If (Session("giELAllowMemo") = True) Then
                        If Not (e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "InvNum")).Text.Replace("&nbsp;", "") = "") Then
                            If (Session("gi_ELAllowBilledEdit") = False) Then
                                CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,false,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")
                            Else
                                CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,true,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")
                            End If

                        Else
                            CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,true,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")

                        End If
                    Else
                        CType(e.Item.FindControl("LnkMemo"), LinkButton).Attributes.Add("onclick", "javascript:return SimpleTEOnFocus22(this,false,'" & e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "ProjectID")).Text & "')")

                    End If
                    ' When this flag is false, approval is disabled on every Expense row, not only
                    ' the user's own, using the same fixed cell 18.
                    If (Session("gi_ELAllowApproveOwnTime") = False) Then
                        e.Item.Cells(18).Attributes.Add("onclick", "javascript:checkApproveUnapproveSecurity('Expense'); return false;")
                        ChkApprove.Enabled = False
                    End If

                    Dim WorkDateError As String = ""
                    Dim DayDiff As Integer = DateDiff(DateInterval.Day, CDate(e.Item.Cells(1).Text), CDate(Now.ToShortDateString), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    ' Expense rows have their own bypass flag but share the DATE_ENT_OLDER and
                    ' DATE_ENT_GREATER limits with Time rows, so the worked limits above apply
                    ' unchanged.
                    If (Session("giELAllowAdjustDate") = False) Then
                        Dim DateELPast As Integer = Session("DATE_ENT_OLDER")
                        Dim DateELFuture As Integer = Session("DATE_ENT_GREATER")


                        Select Case DayDiff
                            Case 0

                            Case Is > 0
                                If (DayDiff > DateELPast) Then
                                    WorkDateError = "Your security settings restrict you from recording a time entry "
                                    WorkDateError = WorkDateError & "that is more than " & DateELPast & " days old."
                                    ChkApprove.Enabled = False
                                End If
                            Case Is < 0
                                If (Math.Abs(DayDiff) > DateELFuture) Then
                                    WorkDateError = "Your security settings restrict you from recording a time entry "
                                    WorkDateError = WorkDateError & "that is more than " & DateELFuture & " days in advance."
                                    ChkApprove.Enabled = False
                                End If
                        End Select
                    End If
                    ' Unlike the Time branch, the session user ID is not trimmed here, so it must
                    ' match cell 2 exactly, trailing spaces included.
                    If Session("giEL_SelfEditingOnly") AndAlso Session("gs_UserID") <> (e.Item.Cells(2).Text & "") Then
                        ChkApprove.Enabled = False
                    End If

                End If

                ' Any error inside is swallowed and stops only the rest of this row. For example,
                ' if LblCostAmount fails to convert, hours, rates and charge amount are already
                ' totaled while wud and TEEL amount are not, and the billing styling is skipped.
                Try

                    ' Rates are formatted in place, so the conversions that feed the totals below
                    ' parse this currency text rather than the raw value.
                    CType(e.Item.FindControl("LblCostRate"), Label).Text = FormatCurrency(CType(e.Item.FindControl("LblCostRate"), Label).Text, gs_DecimalPlacesForRates)
                    CType(e.Item.FindControl("LblBillRate"), Label).Text = FormatCurrency(CType(e.Item.FindControl("LblBillRate"), Label).Text, gs_DecimalPlacesForRates)

                    ' Two mirrored blocks give each type both treatments. An Expense row gets its
                    ' display style here and its text formatting in the Else of the Time check
                    ' below. A Time row is formatted in the Else here and styled below. A missing
                    ' ViewState flag makes ToString throw, which the Catch absorbs.
                    If (CType(e.Item.FindControl("LBLType"), Label).Text = "Expense") Then
                        If (Not CBool(ViewState("gi_ELShowChargeAmount").ToString())) Then


                            CType(e.Item.FindControl("LblChrgAmount"), Label).Style.Add("display", "none")
                            CType(e.Item.FindControl("LblTEELAmount"), Label).Style.Add("display", "none")
                        Else
                            CType(e.Item.FindControl("LblChrgAmount"), Label).Style.Add("display", "block")
                            CType(e.Item.FindControl("LblTEELAmount"), Label).Style.Add("display", "block")
                        End If

                    Else
                        CType(e.Item.FindControl("LblChrgAmount"), Label).Text = FormatCurrency(CType(e.Item.FindControl("LblChrgAmount"), Label).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                        CType(e.Item.FindControl("LblTEELAmount"), Label).Text = FormatCurrency(CType(e.Item.FindControl("LblTEELAmount"), Label).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    End If

                    If (CType(e.Item.FindControl("LBLType"), Label).Text = "Time") Then
                        If (Not CBool(ViewState("gi_TEShowAmount").ToString())) Then
                            CType(e.Item.FindControl("LblChrgAmount"), Label).Style.Add("display", "none")
                            CType(e.Item.FindControl("LblTEELAmount"), Label).Style.Add("display", "none")
                        Else
                            CType(e.Item.FindControl("LblChrgAmount"), Label).Style.Add("display", "block")
                            CType(e.Item.FindControl("LblTEELAmount"), Label).Style.Add("display", "block")
                        End If

                    Else
                        CType(e.Item.FindControl("LblChrgAmount"), Label).Text = FormatCurrency(CType(e.Item.FindControl("LblChrgAmount"), Label).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                        CType(e.Item.FindControl("LblTEELAmount"), Label).Text = FormatCurrency(CType(e.Item.FindControl("LblTEELAmount"), Label).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    End If
                    CType(e.Item.FindControl("lblCostAmount"), Label).Text = FormatCurrency(CType(e.Item.FindControl("lblCostAmount"), Label).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))


                    ' gf_ConvertNumToUSDecimal receives each label's value parsed to Double and
                    ' turned back into text under the current culture.
                    totHrs += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("lblHrs"), Label).Text)))
                    totCostRate += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("LblCostRate"), Label).Text)))
                    totBillRate += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("LblBillRate"), Label).Text)))
                    totCHargeAmnt += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("LblChrgAmount"), Label).Text)))
                    totCostAmnt += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("LblCostAmount"), Label).Text)))

                    totwud += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("Lblwud"), Label).Text)))
                    ' The TEEL total takes only amounts left visible, read back from the style
                    ' just set. An Expense row with gi_ELShowChargeAmount False is excluded, while
                    ' totCHargeAmnt above still adds hidden charge amounts.
                    If (CType(e.Item.FindControl("LblTEELAmount"), Label).Attributes.CssStyle("display") <> "none") Then
                        totTEElAmount += gf_ConvertNumToUSDecimal(CStr(CDbl(CType(e.Item.FindControl("LblTEELAmount"), Label).Text)))
                    End If

                    Dim ChkBilled As Boolean = CType(e.Item.FindControl("chkBilled"), System.Web.UI.WebControls.CheckBox).Checked
                    ' A null BillStatus joined with an empty string becomes empty and is treated
                    ' as N; a rendered &nbsp; also falls to Case Else.
                    Dim BillStatus As String = e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "BillStatus")).Text & ""
                    If BillStatus = "" Then
                        BillStatus = "N"
                    End If

                    ' Status B or P marks cell 0 as Billed and shows Y whichever way the billed
                    ' box is set. Otherwise the cell shows N, and the row is styled Non-Billable
                    ' when the box is clear or given the default text color when it is checked.
                    ' The raw code in the cell is replaced by Y or N.
                    If ChkBilled = False Then
                        Select Case BillStatus
                            Case "B", "P"
                                e.Item.Cells(0).CssClass = "Billed"
                                e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "BillStatus")).Text = "Y"

                            Case Else
                                e.Item.Cells(0).CssClass = "Non-Billable"
                                e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "BillStatus")).Text = "N"
                        End Select
                    ElseIf ChkBilled = True Then

                        Select Case BillStatus
                            Case "B", "P"
                                e.Item.Cells(0).CssClass = "Billed"
                                e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "BillStatus")).Text = "Y"
                            Case Else
                                e.Item.Cells(GetDataGridBoundColumnIndexByName(grdReviewer, "BillStatus")).Text = "N"
                                e.Item.ForeColor = gColor_DefaultGridRowTextColor
                        End Select
                    End If

                Catch ex As Exception

                End Try

                'Linked Files events
                If Not (DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles")) Is Nothing Then
                    ' The & binds before =, so this compares the field's text with -1. Only a
                    ' value that renders exactly as -1 counts, and DBNull becomes empty and fails.
                    If DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") & "".ToString = "-1" Then
                        If Not (DataBinder.Eval(e.Item.DataItem, "ID")) Is Nothing Then

                            ' Column 25 is a grid-wide setting turned on by the first qualifying
                            ' row and never turned off here, so one row with files shows the
                            ' column for every row.
                            grdReviewer.Columns(25).Visible = True
                            ' Time rows use type code 2 and everything else 1, both for the
                            ' file-count tooltip and for the Type parameter of the attachment page
                            ' URL.
                            Select Case (CType(e.Item.FindControl("LBLType"), Label).Text)

                                Case "Time"
                                    CType(e.Item.FindControl("imgAttachments"), LinkButton).ToolTip = gf_GetLinkFilesCount(2, DataBinder.Eval(e.Item.DataItem, "ID").ToString)
                                    ' FileLinkingWindowsOpenParams is inserted unquoted as
                                    ' window.open's third argument, so the session value must
                                    ' itself be a valid script expression. return false keeps the
                                    ' LinkButton from posting back.
                                    CType(e.Item.FindControl("imgAttachments"), LinkButton).Attributes.Add("onclick", "javascript:var Nwnd= window.open('../FileAttach/FileAttach.aspx?ID=" & DataBinder.Eval(e.Item.DataItem, "ID").ToString & "&Type=" & CType(2, String) & "',''," & Session("FileLinkingWindowsOpenParams") & ");Nwnd.focus(); return false;")
                                Case Else
                                    CType(e.Item.FindControl("imgAttachments"), LinkButton).ToolTip = gf_GetLinkFilesCount(1, DataBinder.Eval(e.Item.DataItem, "ID").ToString)
                                    CType(e.Item.FindControl("imgAttachments"), LinkButton).Attributes.Add("onclick", "javascript:var Nwnd= window.open('../FileAttach/FileAttach.aspx?ID=" & DataBinder.Eval(e.Item.DataItem, "ID").ToString & "&Type=" & CType(1, String) & "',''," & Session("FileLinkingWindowsOpenParams") & ");Nwnd.focus(); return false;")

                            End Select
                            CType(e.Item.FindControl("imgAttachments"), LinkButton).CssClass = "icon-paper-clip"
                        End If
                    End If
                End If


            Case ListItemType.Footer

                ' The footer code runs outside any Try, so a missing footer control or ViewState
                ' flag throws here. One Label variable is reused for every footer cell.
                Dim lblTotHrs As Label
                lblTotHrs = e.Item.FindControl("lblTotHrs")
                ' Only Time hours are shown, as plain Double text: rows of 7.5 and 8 give
                ' Hrs=15.5.
                lblTotHrs.Text = "Hrs=" & TotHrsTE


                lblTotHrs = e.Item.FindControl("LblTotCostRate")
                lblTotHrs.Text = FormatCurrency(totCostRate, gs_DecimalPlacesForRates)

                lblTotHrs = e.Item.FindControl("LblTotBillRate")
                lblTotHrs.Text = FormatCurrency(totBillRate, gs_DecimalPlacesForRates)

                lblTotHrs = e.Item.FindControl("LblTotChrgAmount")
                ' When the flag is false the label keeps whatever text the template gave it.
                If (CBool(Me.ViewState("gi_ELShowChargeAmount").ToString())) Then
                    lblTotHrs.Text = FormatCurrency(totCHargeAmnt, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If


                lblTotHrs = e.Item.FindControl("LblTotTEELAmount")
                ' The TEEL total is written if either show flag is true, with the same value both
                ' times. Hidden amounts were skipped, so with Expense amounts hidden and Time
                ' shown it equals the sum over Time rows only.
                If (CBool(Me.ViewState("gi_ELShowChargeAmount").ToString())) Then
                    lblTotHrs.Text = FormatCurrency(totTEElAmount, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If
                If (CBool(Me.ViewState("gi_TEShowAmount").ToString())) Then
                    lblTotHrs.Text = FormatCurrency(totTEElAmount, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If

                lblTotHrs = e.Item.FindControl("LblTotCostAmount")
                ' The cost amount total is gated by the Time amount flag, while each row's cost
                ' amount was formatted and totaled regardless of visibility.
                If (CBool(Me.ViewState("gi_TEShowAmount").ToString())) Then
                    lblTotHrs.Text = FormatCurrency(totCostAmnt, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If

                lblTotHrs = e.Item.FindControl("LblTotUnits")
                ' Expense units use the units decimal setting through FormatNumber, so no currency
                ' symbol appears.
                lblTotHrs.Text = FormatNumber(TotUnitsEL, gs_DecimalPlacesForUnits)


        End Select
    End Sub
#End Region

End Class
