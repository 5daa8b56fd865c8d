' Drives the purchase order page's previous-orders tab along with several shared actions:
' submitting a PO to the time-and-expense submit form, confirming deletes, counting attachments,
' switching between grid and edit layouts, working out the next free PO number and printing
' reports. The previous-orders grid is filled by fpBindPreviousPOGrid from a SQL query whose sort
' column and direction live in Session("SortPO") and Session("SortPOorder"). Every handler that
' rebinds the grid calls fp_BindSubmitImages afterwards, so the status icons are set on the fresh
' rows. The grid page size comes from ddRows, whose selected index is stored per user under the
' NUMBER_OF_ROWS_PO setting. PO numbering keeps a template such as "PO-{0050}", where the braces
' mark the counter: ff_AddCurlyBrackets builds such a template from plain text, and
' ff_getLastPONum advances it until no stored PO has that number.
Imports BQAccountingData
Imports BQProjectData
Imports BQVendorData
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PurchaseOrder_PurchaseOrder : Inherits BasePage
#Region "PLEASE NOTE"
    'Search with the key words to find individual events, controls or functions
    ':PageEvent
    ':Function
    ':Event
#End Region

#Region "System generated"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below can attach to them; ddRows item values are
    ''' page sizes, while its selected index is what gets stored as the user's setting.
    ''' </summary>
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LnkNewRecord As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblRows As System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotAmt As System.Web.UI.WebControls.Label
    Protected WithEvents LblDetails As System.Web.UI.WebControls.Label
    Protected WithEvents hrDetails As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents gridPreviousPO As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Holds the id of the tab link last clicked, written by the two tab click handlers so it
    ''' travels with the posted form.
    ''' </summary>
    Protected WithEvents hdnCurrentTab As System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Builds the submit request for the current PO. The PO number comes from the list text box
    ''' when the view link reads "Create New PO" and from the edit text box otherwise, and an empty
    ''' number does nothing. The approval, address, client and project values passed on are read
    ''' from view state filled elsewhere on the page.
    ''' </summary>
    Protected Sub lnkSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSubmit.Click
        Dim pPONum As String
        Dim VendorCompanyName As String = ""
        If LnkBtnViewPO.Text = "Create New PO" Then
            pPONum = TxtBxAjxListPON.Text
        Else
            pPONum = TxtPONOAjx.Text
        End If

        If TxtAjxVendor.Text.Trim <> "" Then
            ' Only when a vendor is entered is the signed-in employee's SubmitTo value looked up
            ' and kept in session; single quotes are doubled so the user id stays inside the SQL
            ' literal.
            Session("SubmitTowhome") = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" & CStr(Session("gs_UserID") & "").Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
        End If

        If pPONum <> "" Then
            'Don't allow an inactive purchase order
            If Not CLng(gf_ExecuteQueryScalar("Select IsInActive from PurchaseOrder where PONumber='" & pPONum.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDbConnection))) Then
                ' These session values are set before the redirect, since Response.Redirect ends
                ' processing of this request and nothing after it runs.
                Session("FrmSubmitShowtheSubmitedOne") = pPONum
                Session("FROM_PO") = True

                ' Text values that can hold spaces or symbols are escaped with
                ' Uri.EscapeDataString; the IDs and status values are appended as they are.
                Response.Redirect("../TimeExpense/SubmitForm.aspx?pPOID=" & Me.ViewState("POID") & "&pPO_ApprovalStatus=" & Me.ViewState("ApprovalStatus") & "&pPO_SubmittedBy=" & Uri.EscapeDataString(Me.ViewState("SubmittedBy") & "") & "&pPO_ApprovedBy=" & Uri.EscapeDataString(Me.ViewState("ApprovedBy").ToString) & "&pShipToAdres_ProjCliOrCliCon=" & Me.ViewState("ShipToAdres_ProjCliOrCliCon") & "&pShipToAdressTO=" & Me.ViewState("ShipToAdressTO") & "&pPO_ClientMngr=" & Uri.EscapeDataString(Me.ViewState("POClientManager").ToString) & " &pCalledFrmPO=PO&pVendorIDPO=" & Uri.EscapeDataString(TxtAjxVendor.Text.Trim) & "&pClientID=" & Me.ViewState("pClientID") & "&pProjectID=" & Me.ViewState("pProjectID") & "")
            Else
                ' Registered as a client script block so the modal alert runs when the page comes
                ' back, using the page title and the configurable PO label.
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','Cannot submit Inactive " & Session("PurchaseOrder_CustomLabel") & "!.'); </script>")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the attachment count and file names on lnkAttachFiles. Nothing happens unless
    ''' gf_IsGuidMalformed returns a non-empty value for the stored guidPOID; a failure is logged
    ''' and leaves the link text unchanged.
    ''' </summary>
    Private Sub fp_GetLinkFilesCount()
        'Get attached files count
        Dim lsGuid As String = gf_IsGuidMalformed(Me.ViewState("guidPOID"))

        If lsGuid <> "" Then
            Try
                Dim liFileCount As Integer = 0
                Dim lsFileNames As String = gf_GetLinkFilesCount(8, lsGuid.Trim, liFileCount)
                lnkAttachFiles.ToolTip = lsFileNames
                ' For example, three files give the text "Attachments [3]", with the returned
                ' names as the tooltip.
                lnkAttachFiles.Text = "Attachments [" & liFileCount & "]"
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Confirming the alert re-enables the panels that were disabled while it was shown, and only
    ''' then runs fp_Delete.
    ''' </summary>
    Protected Sub cmdPnlAlertOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPnlAlertOk.Click
        PanelAlert.Visible = False
        CommandPanel.Enabled = True
        PanelEditPOdetail.Enabled = True
        pnlSchedule.Enabled = True
        GridPODetail.Enabled = True

        fp_Delete()
    End Sub

    ''' <summary>
    ''' Switches the layout between the detail grid and the edit panel. pMode is trimmed and
    ''' compared in upper case, so "hide grid" also matches; any other value changes nothing.
    ''' </summary>
    Sub HideControls(Optional ByVal pMode As String = "Hide Grid")
        'Hide controls ON confirm delete Yes
        ' Hide the Panel controls
        Select Case pMode.Trim.ToUpper
            Case "Hide Edit Panel".Trim.ToUpper
                PanelEditPOdetail.Style.Add("display", "none")
                GridPODetail.Style.Add("display", "block")
                GridPODetail.Style.Add("top", "-15px")
                GridPODetail.Style.Add("margin-left", "0px")
                GridPODetail.Style.Add("margin-right", "0px")
                GridPODetail.Style.Add("width", "950px")
                lblTotAmt.Style.Add("display", "block")

                ' Grid mode allows Update only when the session permission flag is set, and Save
                ' is off because no line is being edited.
                lnkUpdate.Enabled = CBool(Session("giPurchaseOrder_AllowUpdate"))
                LnkSave.Enabled = False
                LnlClose.Text = "Close"
                LnlClose.ToolTip = "Close"
                LblDetails.Visible = False
                hrDetails.Style.Add("visibility", "hidden")
                ' The old onclick is removed first so an active PO does not keep a blocking
                ' handler left from an earlier inactive state.
                LinkBtnRI.Attributes.Remove("onclick")
                ChkIsActive.Enabled = False

                If ChkIsActive.Checked = False Then
                    ' For an inactive PO the handler shows the alert and returns false, which
                    ' stops the link's postback.
                    LinkBtnRI.Attributes.Add("onclick", "javscript: BRINOMEXShowModalAlert('" & Me.Page.Title & "','Cannot Receive items against inactive " & Session("PurchaseOrder_CustomLabel") & "!.');return false;")

                End If
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/purchase_orders_-_view_previous_orders.htm',false)")

            ' Edit mode shows the edit panel, hides the grid and its total, and lets the active
            ' flag be changed.
            Case "Hide Grid".Trim.ToUpper
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Purchase_Order_Details.htm',false)")

                ChkIsActive.Enabled = True
                PanelEditPOdetail.Style.Add("display", "block")
                lblTotAmt.Style.Add("display", "none")
                GridPODetail.Style.Add("display", "none")
                LnlClose.Text = "Return"
                LnlClose.ToolTip = "Back"
                LblDetails.Visible = True
                hrDetails.Style.Add("visibility", "visible")

        End Select

    End Sub

    ''' <summary>
    ''' Re-enables the same panels as the OK handler, but nothing is deleted and DeleteWholePO is
    ''' reset so a later confirmation starts without it.
    ''' </summary>
    Protected Sub cmdPnlAlertCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPnlAlertCancel.Click
        PanelAlert.Visible = False
        CommandPanel.Enabled = True
        PanelEditPOdetail.Enabled = True
        pnlSchedule.Enabled = True
        GridPODetail.Enabled = True
        Me.ViewState("DeleteWholePO") = False
    End Sub

    ':Event:This funtion wil qill get Last PONumber user entered on POD screen for particular PO
    Function ff_getLastPONum(Optional ByVal ReducebyOne As Boolean = False) As String
        Dim liValue As Integer = -1
        Dim liValue2 As Integer = -1
        Dim liLength As Integer = 0
        Dim lsNumbers As String
        Dim lsLeft As String
        Dim lsRight As String

        Dim lsMiddle As String
        Dim lnNewValue As Integer
        Dim lsNewValue As String
        Dim pLastPONum As String


        pLastPONum = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PO_LASTPONUM", "{1000}", False, "", False)
        If pLastPONum.IndexOf("}") <= 0 Then
            pLastPONum = CStr(ff_AddCurlyBrackets(pLastPONum, False))
        End If


        Do
            liValue = -1
            liValue2 = -1
            liLength = 0

            liValue = pLastPONum.IndexOf("{")

            ' If no valid brace pair is found, the loop exits before the result is assigned and
            ' the function returns Nothing.
            If liValue >= 0 Then
                liValue2 = pLastPONum.IndexOf("}", liValue)
                If liValue2 > 0 And liValue2 > liValue Then
                    lsLeft = pLastPONum.Substring(0, liValue)
                    lsNumbers = pLastPONum.Substring(liValue + 1, liValue2 - (liValue + 1))
                    lsRight = pLastPONum.Substring(liValue2 + 1)
                    liLength = lsNumbers.Length
                    If ReducebyOne = True Then
                        lnNewValue = CInt(lsNumbers) - 1
                    Else
                        lnNewValue = CInt(lsNumbers) + 1
                    End If

                    ' The new value is left-padded with zeros to the counter's old width, so
                    ' "PO-{0099}" gives "PO-0100"; a value that needs more digits, such as 9999 +
                    ' 1, simply grows to "10000".
                    lsNewValue = lnNewValue

                    If lsNewValue.Length < liLength Then
                        lsNewValue = Space(liLength - lsNewValue.Length) & lsNewValue
                        lsNewValue = lsNewValue.Replace(" ", "0")

                    End If
                    ' The braced template is updated as well, so when a number is taken the next
                    ' pass continues from it. For example, a taken "PO-0100" leads to "PO-0101".
                    pLastPONum = lsLeft & "{" & lsNewValue & "}" & lsRight
                    ff_getLastPONum = lsLeft & lsNewValue & lsRight
                    lsMiddle = String.Empty
                    ' The candidate is counted against existing PONumber values, with quotes
                    ' doubled for the SQL literal.
                    lsMiddle = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrder WHERE PONumber='" & ff_getLastPONum.ToString.Replace("'", "''") & "';", CType(Session("CnGlobal"), OleDbConnection))
                    If lsMiddle <> "" Then
                        If lsMiddle = "0" Then
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        Me.ViewState("PONumFull") = pLastPONum
    End Function
    ''' <summary>
    ''' Turns a plain PO number into a braced template. The first digit position, 1-based from
    ''' InStr, decides where the counter begins. The later scans only record whether any punctuation
    ''' or letter is present. Blank input gives "{1000}", and an exception is swallowed, in which
    ''' case the function returns Nothing.
    ''' </summary>
    Friend Function ff_AddCurlyBrackets(ByVal pLastPONum As String, Optional ByVal lbUpdate As Boolean = True)
        ':Date:01/12/2009
        ':Event:Called from Sub pp_ValidatePONumber AND TextLastPONum.TextChanged
        Dim lsLeft As String
        Dim lsRight As String

        Dim lsTemp As String
        Dim liIndex As Short
        Dim liInString As Short
        Dim liMin As Short
        Dim liMinCurlyBr As Short

        Dim Dr As DataRow

        Try
            If Trim(pLastPONum) = "" Then Return "{1000}"
            lsTemp = Trim(pLastPONum)
            liMin = 9999

            For liIndex = 0 To 9
                liInString = InStr(1, lsTemp, CStr(liIndex))
                If liInString < liMin And liInString <> 0 Then
                    liMin = liInString
                End If
            Next

            liMinCurlyBr = 9999

            ' Codes 33-47 are ASCII punctuation, 65-90 upper-case letters and 97-126 lower-case
            ' letters plus a few symbols; digits and codes 58-64 are not counted.
            For liIndex = 33 To 47
                liInString = InStr(1, lsTemp, Chr(liIndex))
                If liInString < liMinCurlyBr And liInString <> 0 Then
                    liMinCurlyBr = liInString
                End If
            Next

            For liIndex = 65 To 90
                liInString = InStr(1, lsTemp, Chr(liIndex))
                If liInString < liMinCurlyBr And liInString <> 0 Then
                    liMinCurlyBr = liInString
                End If
            Next

            For liIndex = 97 To 126
                liInString = InStr(1, lsTemp, Chr(liIndex))
                If liInString < liMinCurlyBr And liInString <> 0 Then
                    liMinCurlyBr = liInString
                End If
            Next

            ' With no digit and no counted non-digit character, Val gives "{0}". Digits only go to
            ' the digit run below, so "0050" keeps its padding as "{0050}".
            If liMinCurlyBr = 9999 And liMin = 9999 Then
                pLastPONum = "{" & Val(pLastPONum) & "}"
            Else
                Select Case liMin
                    Case 9999
                        ' With text but no digit, a "0" is appended and becomes the counter, so
                        ' "PO-" gives "PO-{0}".
                        lsTemp = lsTemp & "0"
                        pLastPONum = lsTemp
                        liMin = Len(lsTemp)
                        lsLeft = Microsoft.VisualBasic.Left(lsTemp, liMin - 1)
                        lsRight = Microsoft.VisualBasic.Right(lsTemp, Len(Trim(pLastPONum)) - liMin + 1)
                        lsRight = Val(lsRight)

                        pLastPONum = lsLeft & "{" & lsRight & "}"
                    ' Otherwise the text before the first digit is kept, the digit run keeps its
                    ' padding and any text after it is kept. For example, "PO-0050" gives
                    ' "PO-{0050}", "PO-12A" gives "PO-{12}A" and "123AB" gives "{123}AB".
                    Case Else
                        lsLeft = Microsoft.VisualBasic.Left(lsTemp, liMin - 1)
                        liInString = liMin
                        ' Mid is 1-based; the loop stops on the first non-digit or past the end,
                        ' leaving liInString one beyond the digit run.
                        Do While liInString <= Len(lsTemp) AndAlso Mid(lsTemp, liInString, 1) Like "[0-9]"
                            liInString = CType(liInString + 1, Short)
                        Loop
                        lsRight = Mid(lsTemp, liMin, liInString - liMin)
                        pLastPONum = lsLeft & "{" & lsRight & "}" & Mid(lsTemp, liInString)
                End Select
            End If
            pLastPONum = Trim(pLastPONum)
            ff_AddCurlyBrackets = pLastPONum

        Catch ex As Exception
        Finally
            Dr = Nothing
        End Try


    End Function
    ''' <summary>
    ''' Restores the user's saved row-count choice into ddRows. The setting holds the list index
    ''' rather than the page size, matching what ddRows_SelectedIndexChanged writes, and the current
    ''' index serves as the default.
    ''' </summary>
    Private Sub fp_GetPOSettings()

        ddRows.SelectedIndex = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), _
                                     "NUMBER_OF_ROWS_PO", ddRows.SelectedIndex, _
                                     True, Session("gs_UserID").ToUpper, False))
    End Sub
    ''' <summary>
    ''' Fills the previous-orders grid. Each PO row is joined to the sum of Units * Rate over its
    ''' detail lines, so a PO with no detail lines still appears, with an empty POAmount. Query
    ''' errors are logged and leave the grid as it was.
    ''' </summary>
    Private Sub fpBindPreviousPOGrid(Optional ByVal PageNumber As Integer = 0, Optional ByVal pPagSize As Integer = 20)
        ':Event:Used to bind data to the PO grid
        ':Date:26/08/2009
        Dim dt As DataTable
        Dim lsSQL As String


        lsSQL = "  SELECT * FROM (SELECT PurchaseOrder.* FROM PurchaseOrder) AS PurchaseOrder LEFT JOIN "
        lsSQL = lsSQL & "(SELECT POID AS POIDD, SUM(Units * Rate) AS POAmount FROM PurchaseOrderDetail GROUP BY POID) AS POD ON PurchaseOrder.POID = POD.POIDD "

        ' The sort column is concatenated into the SQL, so it is accepted only when
        ' ff_IsPreviousPOSortExpression knows it, otherwise PONumber is used; the direction is
        ' forced to ASC or DESC.
        Dim lsSortColumn As String = CStr(Session("SortPO") & "")
        Dim lsSortOrder As String = If(CStr(Session("SortPOorder") & "").Trim.ToUpper = "DESC", "DESC", "ASC")
        If Not ff_IsPreviousPOSortExpression(lsSortColumn) Then
            lsSortColumn = "PONumber"
        End If

        lsSQL += "ORDER BY " & lsSortColumn & " " & lsSortOrder
        lsSQL = lsSQL & ";"

        Try
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsSQL, PageNumber, 20, CInt(Session("MaximumRecords")), True)
            gridPreviousPO.PageSize = pPagSize
            gridPreviousPO.DataSource = dt
            gridPreviousPO.DataBind()

            gridPreviousPO.CurrentPageIndex = PageNumber

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts "PONumber" or a sort expression declared on one of the grid's columns. The match is
    ''' ordinal, so it is case-sensitive, and columns without a sort expression never match. For
    ''' example, "ponumber" is rejected and the caller falls back to PONumber.
    ''' </summary>
    Private Function ff_IsPreviousPOSortExpression(ByVal pSortExpression As String) As Boolean
        If pSortExpression = "PONumber" Then Return True
        For Each col As DataGridColumn In gridPreviousPO.Columns
            If col.SortExpression <> "" AndAlso String.Equals(col.SortExpression, pSortExpression, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Shows the previous-orders grid and disables the PO editing commands. Sorting is reset to
    ''' PONumber ascending each time the tab is opened. The grid is then bound at its current page
    ''' with the chosen row count, and fp_BindSubmitImages runs after binding because it works on
    ''' the bound rows.
    ''' </summary>
    Private Sub lnkViewPreviousPOTab_Click(sender As Object, e As EventArgs) Handles lnkViewPreviousPOTab.Click
        LnkNewRecord.Visible = False
        hdnCurrentTab.Value = "lnkViewPreviousPOTab"

        lblRows.Style.Add("display", "inline-block")
        ddRows.Style.Add("display", "inline-block")
        lnkWorkFlow.Enabled = False
        LnkSave.Enabled = False
        LnkNewRecord.Enabled = False

        lblTotAmt.Style.Add("display", "none")
        pnlSchedule.Style.Add("display", "none")
        GridPODetail.Visible = False
        pnlGridPreviousPOs.Style.Add("display", "block")

        lnkPrint.Enabled = False
        lnkDelete.Enabled = False
        lnkAddLineItem.Enabled = False
        LnkClone.Enabled = False
        lnkOptions.Visible = False
        lnkUpdate.Enabled = False


        Session("SortPO") = "PONumber"
        Session("SortPOorder") = "ASC"
        fpBindPreviousPOGrid(gridPreviousPO.CurrentPageIndex, CInt(ddRows.SelectedItem.Value))
        fp_BindSubmitImages()
        fp_SetDetailsPanel()
    End Sub

    ''' <summary>
    ''' Returns to the general PO view by reversing the display and enabling the Save, workflow and
    ''' New commands.
    ''' </summary>
    Private Sub lnkViewGeneralPOTab_Click(sender As Object, e As EventArgs) Handles lnkViewGeneralPOTab.Click
        hdnCurrentTab.Value = "lnkViewGeneralPOTab"
        lblRows.Style.Add("display", "none")
        ddRows.Style.Add("display", "none")
        lnkWorkFlow.Enabled = True
        LnkSave.Enabled = True
        LnkNewRecord.Enabled = True
        LnkNewRecord.Visible = True
        lblTotAmt.Style.Add("display", "block")
        pnlSchedule.Style.Add("display", "block")
        GridPODetail.Visible = True
        pnlGridPreviousPOs.Style.Add("display", "none")
    End Sub
    ''' <summary>
    ''' Applies the Amount decimal format to the third column at Init, before any data is bound into
    ''' it.
    ''' </summary>
    Private Sub gridPreviousPO_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPreviousPO.Init
        gf_ApplyDecimalFormatterToGridColumn(New Object() {gridPreviousPO.Columns(2)}, New Object() {"Amount"}, False)
    End Sub

    ''' <summary>
    ''' Sets each grid row's status icon from its hidden approval value. Codes 0 to 4 get the image
    ''' "~/Theme/CustomImages/&lt;code&gt;.png" and a tooltip from the table below; for example, "2"
    ''' shows 2.png titled "Approved". A row without the hidden field counts as "0", and any other
    ''' code hides the icon. Rebinding recreates the rows, so this must run after every bind; errors
    ''' are ignored.
    ''' </summary>
    Private Sub fp_BindSubmitImages()
        Dim datgItem As DataGridItem = Nothing
        Dim lsPOAppStatus As String = ""
        Dim transWorkFlowStatus As Hashtable
        Dim lsApproveStatus As String
        Dim indexCounter As Integer
        Dim imgSubmit As Image
        Dim lsApprovalstate As String
        transWorkFlowStatus = New Hashtable
        transWorkFlowStatus.Add("0", "Un Submitted")
        transWorkFlowStatus.Add("1", "Submitted")
        transWorkFlowStatus.Add("2", "Approved")
        transWorkFlowStatus.Add("3", "Forwarded")
        transWorkFlowStatus.Add("4", "Rejected")

        Try
            For indexCounter = 0 To gridPreviousPO.Items.Count - 1
                If (gridPreviousPO.Items.Count = indexCounter) Then Exit Sub
                imgSubmit = CType(gridPreviousPO.Items(indexCounter).FindControl("imgSubmit"), Image)
                If IsNothing(CType(gridPreviousPO.Items(indexCounter).FindControl("HdnApprovalSatusValue"), HiddenField)) Then
                    lsApprovalstate = "0"
                Else
                    lsApprovalstate = CType(gridPreviousPO.Items(indexCounter).FindControl("HdnApprovalSatusValue"), HiddenField).Value
                End If

                lsApproveStatus = lsApprovalstate & ""
                Select Case lsApproveStatus
                    Case "1" 'submitted
                    Case "2" 'approved
                    Case "3" 'forwarded
                    Case "4" 'rejected
                    Case "0" 'unsubmitted
                    Case Else
                        If Not imgSubmit Is Nothing Then
                            CType(gridPreviousPO.Items(indexCounter).FindControl("imgSubmit"), Image).Visible = False
                        End If
                        Continue For

                End Select
                If Not imgSubmit Is Nothing Then
                    imgSubmit.ImageUrl = "~/Theme/CustomImages/" & lsApprovalstate & ".png"
                    imgSubmit.ToolTip = transWorkFlowStatus.Item(lsApprovalstate)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ':Event:Used to load the PO numbers links which once clicked on goes to the PO
    ':Date:21/08/2009
    Private Sub gridPreviousPO_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridPreviousPO.ItemDataBound
        ' Only data rows (normal, alternating and edit) are decorated; header, footer and pager
        ' rows are skipped.
        If (e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.EditItem Or _
            e.Item.ItemType = ListItemType.AlternatingItem) Then

            ' DataGrid renders empty cells as "&nbsp;", so it is stripped before the emptiness
            ' test. Cell 0 holds the POID and cell 1 the PONumber. The link is added only when a
            ' number is present, and blank cells lose any earlier handler.
            If e.Item.Cells(1).Text.Replace("&nbsp;", "").Trim <> "" Then
                e.Item.Cells(1).Attributes.Add("onclick", "javascript:parent.pageLoadfromTabs('PurchaseOrder/PurchaseOrder.aspx?RedirectedFrom=PurchaseOrder&POID=" & e.Item.Cells(0).Text & "&PONumber=" & e.Item.Cells(1).Text & "','ts_accounting','Purchase Orders','tab_purchaseorder')")
                e.Item.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
                e.Item.Cells(1).ToolTip = "Open Purchase Order"
            Else
                e.Item.Cells(1).Attributes.Remove("onclick")
                e.Item.Cells(1).Attributes.Remove("onMouseOver")
                e.Item.Cells(1).ToolTip = ""
            End If
            ' Rows with a CreatedOn value get a tooltip on that column showing the stored UTC time
            ' converted to local time.
            If DataBinder.Eval(e.Item.DataItem, "CreatedOn").ToString <> "" Then
                Dim pCreatedOn As String = mdlGProc.gf_ConvertUTCDateTimeToLocalTime(DataBinder.Eval(e.Item.DataItem, "CreatedOn").ToString)
                e.Item.Cells(GetDataGridBoundColumnIndexByName(gridPreviousPO, "CreatedOn")).Attributes.Add("title", pCreatedOn)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebinds at the new page with the current row count, then restores the status icons on the
    ''' new rows.
    ''' </summary>
    Private Sub gridPreviousPO_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridPreviousPO.PageIndexChanged
        gridPreviousPO.CurrentPageIndex = e.NewPageIndex
        fpBindPreviousPOGrid(e.NewPageIndex, CInt(ddRows.SelectedItem.Value))
        fp_BindSubmitImages()
    End Sub

    ''' <summary>
    ''' Clicking the current sort column flips its direction, so PONumber ASC becomes DESC, while a
    ''' different column starts ascending. The page index is kept, and any error is ignored, leaving
    ''' the grid as it was.
    ''' </summary>
    Private Sub gridPreviousPO_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridPreviousPO.SortCommand
        Try
            If Session("SortPO") = e.SortExpression.ToString() Then
                If Session("SortPOorder") = "ASC" Then
                    Session("SortPOorder") = "DESC"
                Else
                    Session("SortPOorder") = "ASC"
                End If
            Else
                Session("SortPO") = e.SortExpression
                Session("SortPOorder") = "ASC"
            End If
            fpBindPreviousPOGrid(gridPreviousPO.CurrentPageIndex, CInt(ddRows.SelectedItem.Value))
            fp_BindSubmitImages()
        Catch Ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Saves the chosen index under NUMBER_OF_ROWS_PO for this user, then goes back to page 0,
    ''' since a larger page size can leave fewer pages than the old index.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), _
                        "NUMBER_OF_ROWS_PO", CStr(ddRows.SelectedIndex), _
                        True, UCase(Session("gs_UserID")), False)
        gridPreviousPO.CurrentPageIndex = 0
        fpBindPreviousPOGrid(gridPreviousPO.CurrentPageIndex, CInt(ddRows.SelectedItem.Value))
        fp_BindSubmitImages()
    End Sub

    ''' <summary>
    ''' Each print link passes fp_PrintReport a different report file from the Accounting folder;
    ''' only the file differs between them.
    ''' </summary>
    Protected Sub lnkPrintSV1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV1.Click
        fp_PrintReport("Accounting\Purchase Orders Received Details.rpt")
    End Sub

    Protected Sub lnkPrintSV2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV2.Click
        fp_PrintReport("Accounting\Purchase Order List.rpt")
    End Sub

    Protected Sub lnkPrintSV3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV3.Click
        fp_PrintReport("Accounting\Purchase Order Time and Expense Details.rpt")
    End Sub

    Private Sub lnkPrintSV4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSV4.Click
        fp_PrintReport("Accounting\Purchase Order Invoice.rpt")
    End Sub

#End Region

End Class
