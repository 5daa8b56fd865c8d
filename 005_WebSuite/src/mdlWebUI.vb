''' <summary>
''' Helpers the pages share for grids, lists, masks and client script.
''' </summary>
Public Module mdlWebUI

#Region "Grid columns"

    ''' <summary>
    ''' Index of the column of pGrid (DataGrid or GridView) whose header text is pHeaderText, else
    ''' of the bound column whose data field it is (headers renamed to custom labels keep their
    ''' field); -1 when there is none. Case is ignored.
    ''' </summary>
    Public Function gp_GetCellIndex(ByVal pGrid As Object, ByVal pHeaderText As String) As Integer
        gp_GetCellIndex = ff_FindColumn(pGrid.Columns, pHeaderText, True)
        If gp_GetCellIndex < 0 Then gp_GetCellIndex = ff_FindColumn(pGrid.Columns, pHeaderText, False)
    End Function

    ''' <summary>Index of the GridView column whose header text is pHeaderText; -1 when there is none.</summary>
    Public Function GetIndexByHeaderText(ByVal pGrid As GridView, ByVal pHeaderText As String) As Integer
        Return ff_FindColumn(pGrid.Columns, pHeaderText, True)
    End Function

    ''' <summary>Index of the DataGrid bound column whose data field is pDataField; -1 when there is none.</summary>
    Public Function GetDataGridBoundColumnIndexByName(ByVal pGrid As DataGrid, ByVal pDataField As String) As Integer
        Return ff_FindColumn(pGrid.Columns, pDataField, False)
    End Function

    ''' <summary>The DataGrid column whose header text is pHeaderText; Nothing when there is none.</summary>
    Public Function GetColumnByHeaderText(ByVal pGrid As DataGrid, ByVal pHeaderText As String) As DataGridColumn
        Dim li_Index As Integer = ff_FindColumn(pGrid.Columns, pHeaderText, True)
        Return If(li_Index < 0, Nothing, pGrid.Columns(li_Index))
    End Function

    ''' <summary>
    ''' Text of the cell of pRow in the column gp_GetCellIndex finds in the row's GridView, as the
    ''' grid holds it (HTML-encoded, "&amp;nbsp;" when empty).
    ''' </summary>
    Public Function gp_GetCellText(ByVal pRow As GridViewRow, ByVal pHeaderText As String) As String
        Return pRow.Cells(gp_GetCellIndex(pRow.NamingContainer, pHeaderText)).Text
    End Function

    ''' <summary>
    ''' Column indexes of pGrid (DataGrid or GridView) by header text and, for bound columns, by data
    ''' field; the first column wins a name. Case is ignored.
    ''' </summary>
    Public Function gf_fillColumnIndexFromGrid(ByVal pGrid As Object) As Dictionary(Of String, Integer)
        Dim lo_Map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim li_Index As Integer = 0
        For Each lo_Col As Object In pGrid.Columns
            If Not lo_Map.ContainsKey(lo_Col.HeaderText) Then lo_Map.Add(lo_Col.HeaderText, li_Index)
            If TypeOf lo_Col Is BoundColumn OrElse TypeOf lo_Col Is BoundField Then
                If Not lo_Map.ContainsKey(lo_Col.DataField) Then lo_Map.Add(lo_Col.DataField, li_Index)
            End If
            li_Index += 1
        Next
        Return lo_Map
    End Function

    ''' <summary>
    ''' Formats the bound columns pColumns by the kinds paired with them in pKinds: "Amount", "Rate"
    ''' or "Unit", with the session's decimal places for that kind (DecimalPlacesForAmounts,
    ''' ...Rates, ...Units). Amounts and rates show the currency symbol where pCurrency is set.
    ''' </summary>
    Public Sub gf_ApplyDecimalFormatterToGridColumn(ByVal pColumns() As Object, ByVal pKinds() As Object, ByVal pCurrency As Boolean)
        For li_Index As Integer = 0 To UBound(pColumns)
            Dim lo_Col As Object = pColumns(li_Index)
            If TypeOf lo_Col Is BoundColumn OrElse TypeOf lo_Col Is BoundField Then
                lo_Col.DataFormatString = "{0:" & If(pCurrency AndAlso pKinds(li_Index) <> "Unit", "C", "N") & HttpContext.Current.Session("DecimalPlacesFor" & pKinds(li_Index) & "s") & "}"
            End If
        Next
    End Sub

    Private Function ff_FindColumn(ByVal pColumns As ICollection, ByVal pName As String, ByVal pByHeader As Boolean) As Integer
        Dim li_Index As Integer = 0
        For Each lo_Col As Object In pColumns
            If pByHeader Then
                If String.Equals(lo_Col.HeaderText, pName, StringComparison.OrdinalIgnoreCase) Then Return li_Index
            ElseIf TypeOf lo_Col Is BoundColumn OrElse TypeOf lo_Col Is BoundField Then
                If String.Equals(lo_Col.DataField, pName, StringComparison.OrdinalIgnoreCase) Then Return li_Index
            End If
            li_Index += 1
        Next
        Return -1
    End Function

#End Region

#Region "Lists"

    ''' <summary>
    ''' Selects pValue in pCombo (matched by text where pByText is set). A value the list lacks is
    ''' added as a new item and selected, unless pAddIfMissing is False (terms keyed by id), which
    ''' leaves the list as it is. True when pValue ends up selected.
    ''' </summary>
    Public Function gf_HandleMissingComboItem(ByVal pCombo As ListControl, ByVal pValue As String, Optional ByVal pByText As Boolean = False, Optional ByVal pAddIfMissing As Boolean = True) As Boolean
        pValue = pValue & ""
        Dim lo_Item As ListItem = If(pByText, pCombo.Items.FindByText(pValue), pCombo.Items.FindByValue(pValue))
        If lo_Item Is Nothing Then
            If Not pAddIfMissing Then Return False
            lo_Item = New ListItem(pValue, pValue)
            pCombo.Items.Add(lo_Item)
        End If
        pCombo.ClearSelection()
        lo_Item.Selected = True
        Return True
    End Function

    ''' <summary>Fills a rows-per-page list; the pages pick 50 where they want it.</summary>
    Public Sub gp_FillNumofGridRowsDropdown(ByVal pCombo As ListControl)
        gp_FillList(pCombo, "10", "20", "30", "40", "50", "100")
    End Sub

    ''' <summary>Date ranges that gp_selStaticDate works out, and Custom (dates typed by the user).</summary>
    Public Sub gp_FillDateRangeOptions(ByVal pCombo As ListControl)
        gp_FillList(pCombo, "Today", "This Week", "This Week To Date", "This Month", "This Month To Date", "This Quarter", "This Quarter To Date",
                    "This Year", "This Year To Date", "This Fiscal Quarter", "This Fiscal Year", "This Fiscal Year To Date", "Last Week",
                    "Last Month", "Last Quarter", "Last Year", "Last Fiscal Quarter", "Last Fiscal Year", "Custom")
    End Sub

    ''' <summary>The date ranges of gp_FillDateRangeOptions after All, for the review and register lists.</summary>
    Public Sub gp_FillDateRangeOptionsReviewer(ByVal pCombo As ListControl)
        gp_FillDateRangeOptions(pCombo)
        pCombo.Items.Insert(0, "All")
    End Sub

    ''' <summary>The periods of the time and expense lists, as their GetDateFilter reads them.</summary>
    Public Sub gp_FillDateRangeOptionsTimeExp(ByVal pCombo As ListControl)
        gp_FillList(pCombo, "Day", "Week", "Bi-Weekly", "Semi-Monthly", "Month", "Bi-Monthly", "Year", "This Fiscal Quarter", "This Fiscal Year",
                    "This Fiscal Year To Date", "Last Fiscal Quarter", "Last Fiscal Year", "All", "Custom")
    End Sub

    ''' <summary>
    ''' The approval filters of the time card (pLog "TE") and expense log lists, which
    ''' gf_ApplyApprovalFilters and gf_ApplyApprovalFiltersEL turn into conditions; the index is saved
    ''' with the user's last view.
    ''' </summary>
    Public Sub gp_FillTimeExpenseMoreFiltersOptions(ByVal pCombo As ListControl, ByVal pLog As String)
        gp_FillList(pCombo, "Show All", "Un-Submitted", "Submitted", "Rejected")
    End Sub

    Private Sub gp_FillList(ByVal pCombo As ListControl, ByVal ParamArray pItems() As String)
        pCombo.Items.Clear()
        For Each ls_Item As String In pItems
            pCombo.Items.Add(ls_Item)
        Next
    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Shows (display block, inline-block for buttons) or hides a control through its style;
    ''' Nothing is ignored.
    ''' </summary>
    Public Sub SetVisibilityCssStyle(ByVal pObjControl As Object, ByVal pDisplay As Boolean, Optional ByVal pButton As Boolean = False)
        If pObjControl Is Nothing Then Exit Sub
        pObjControl.Style.Add("display", If(pDisplay, If(pButton, "inline-block", "block"), "none"))
        pObjControl.Style.Add("visibility", If(pDisplay, "visible", "hidden"))
    End Sub

    ''' <summary>A check box state as the database stores it: -1 checked, 0 not.</summary>
    Public Function gf_GetCheckBoxBooleanValue(ByVal pChecked As Boolean) As Integer
        Return If(pChecked, -1, 0)
    End Function

    ''' <summary>
    ''' Gives pTextBox the field mask pMask (CustomLabel.cFieldMask: 9 digit, ? letter, &amp; any,
    ''' literals ( ) - . :) as its length limit and hint; False when there is no mask, so the page
    ''' falls back to its key filter.
    ''' </summary>
    Public Function gf_SetMaskAttributes(ByVal pTextBox As TextBox, ByVal pMask As String) As Boolean
        If (pMask & "").Trim = "" Then Return False
        pTextBox.MaxLength = pMask.Length
        pTextBox.Attributes("mask") = pMask
        pTextBox.Attributes("placeholder") = pMask
        Return True
    End Function

    ''' <summary>
    ''' A phone, fax, Fed ID or zip as stored: without the mask literals ( ) - . : and the typing
    ''' placeholder _, and without spaces unless pRemoveSpaces is False (zips that hold one).
    ''' </summary>
    Public Function gf_CleanPhoneNumber(ByVal pNumber As String, Optional ByVal pRemoveSpaces As Boolean = True) As String
        Dim lo_Clean As New StringBuilder
        For Each lc_Char As Char In (pNumber & "").Trim
            If "()-.:_".IndexOf(lc_Char) < 0 AndAlso Not (pRemoveSpaces AndAlso Char.IsWhiteSpace(lc_Char)) Then lo_Clean.Append(lc_Char)
        Next
        Return lo_Clean.ToString
    End Function

    ''' <summary>
    ''' A stored phone or zip shown in its field mask (see gf_SetMaskAttributes): each 9 ? &amp; takes the
    ''' next character of the cleaned value, literals come between, and what the mask can't hold
    ''' follows. Without a mask a phone gets gf_FormatPhoneNumber and a zip stays as stored.
    ''' </summary>
    Public Function gf_FormatPhoneNumber2(ByVal pValue As String, ByVal pMask As String, ByVal pKind As String) As String
        pValue = gf_CleanPhoneNumber(pValue, pKind <> "Zip")
        If (pMask & "") = "" Then Return If(pKind = "Phone", gf_FormatPhoneNumber(pValue), pValue)
        Dim lo_Out As New StringBuilder
        Dim li_Next As Integer = 0
        For Each lc_Mask As Char In pMask
            If li_Next >= pValue.Length Then Exit For
            If "9?&".IndexOf(lc_Mask) >= 0 Then
                lo_Out.Append(pValue(li_Next))
                li_Next += 1
            Else
                lo_Out.Append(lc_Mask)
            End If
        Next
        Return lo_Out.ToString & pValue.Substring(li_Next)
    End Function

    ''' <summary>Ten characters as (555) 123-4567, seven as 123-4567; other lengths as they are.</summary>
    Public Function gf_FormatPhoneNumber(ByVal pValue As String) As String
        pValue = pValue & ""
        Select Case pValue.Length
            Case 10 : Return "(" & pValue.Substring(0, 3) & ") " & pValue.Substring(3, 3) & "-" & pValue.Substring(6)
            Case 7 : Return pValue.Substring(0, 3) & "-" & pValue.Substring(3)
        End Select
        Return pValue
    End Function

    ''' <summary>
    ''' Shows or hides a collapsible panel and sets its link's text to what a click does next:
    ''' pShowText while the panel is hidden, pHideText while it shows.
    ''' </summary>
    Public Sub gp_HandleCollapsible_Panel(ByVal pLink As IButtonControl, ByVal pPanel As Control, ByVal pShowText As String, ByVal pHideText As String)
        pPanel.Visible = Not pPanel.Visible
        pLink.Text = If(pPanel.Visible, pHideText, pShowText)
    End Sub

    ''' <summary>
    ''' Joins each empty cell of a grid's footer (no text, no controls) to the visible cell before
    ''' it, so that the footer's labels and totals stand in cells spanning the empty columns.
    ''' </summary>
    Public Sub gp_SpanDataGridFooter(ByVal pGrid As DataGrid)
        If pGrid.Controls.Count = 0 Then Exit Sub
        For Each lo_Item As Control In pGrid.Controls(0).Controls
            Dim lo_Row As DataGridItem = TryCast(lo_Item, DataGridItem)
            If lo_Row Is Nothing OrElse lo_Row.ItemType <> ListItemType.Footer Then Continue For
            Dim lo_Span As TableCell = Nothing
            For Each lo_Cell As TableCell In lo_Row.Cells
                If Not lo_Cell.Visible Then Continue For
                If lo_Span IsNot Nothing AndAlso lo_Cell.Controls.Count = 0 AndAlso (lo_Cell.Text = "" OrElse lo_Cell.Text = "&nbsp;") Then
                    lo_Span.ColumnSpan = Math.Max(lo_Span.ColumnSpan, 1) + 1
                    lo_Cell.Visible = False
                Else
                    lo_Span = lo_Cell
                End If
            Next
        Next
    End Sub

#End Region

#Region "Pages"

    ''' <summary>
    ''' The page written when the database can't be opened: what went wrong, what to do, and a link
    ''' to the company file options (pAdminPage) when given. The texts carry their own HTML.
    ''' </summary>
    Public Function gf_BuildHTMLErrMsg(ByVal pErrMsg As String, ByVal pSolution As String, ByVal pAdminPage As String) As String
        gf_BuildHTMLErrMsg = "<html><head><title>Error</title></head><body style='font-family:Verdana,Arial,sans-serif;font-size:10pt'>" &
            "<h3>Error</h3><p>" & pErrMsg & "</p><p><b>Solution:</b> " & pSolution & "</p>"
        If (pAdminPage & "") <> "" Then gf_BuildHTMLErrMsg &= "<p><a href='" & HttpUtility.HtmlAttributeEncode(pAdminPage) & "'>Company File Options</a></p>"
        gf_BuildHTMLErrMsg &= "</body></html>"
    End Function

    ''' <summary>
    ''' Declares, once per page, the session's number format, date pattern and custom labels as
    ''' global variables of the page's scripts, named as in the session.
    ''' </summary>
    Public Sub gp_AddGlobalClientVar(ByVal pPage As Page)
        Dim lo_Script As New StringBuilder
        For Each ls_Name As String In {"DecimalPlacesForAmounts", "NumberFormat", "gs_Employee_CusLabels_0", "gs_Project_CusLabels_0", "Client_CustomLabel",
                                       "VNDRCustonLabel", "Activity_CustomLabel", "EC_CustomLabel", "CMainCheck"}
            lo_Script.Append("var " & ls_Name & "='" & BQJavaScriptGlobalLib.gf_JSText(HttpContext.Current.Session(ls_Name) & "") & "';")
        Next
        lo_Script.Append("var gs_ShortDatePattern='" & BQJavaScriptGlobalLib.gf_JSText(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & "';")
        pPage.ClientScript.RegisterClientScriptBlock(GetType(mdlWebUI), "GlobalClientVar", lo_Script.ToString, True)
    End Sub

#End Region

End Module
