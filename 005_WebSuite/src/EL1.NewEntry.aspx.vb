' Runs the expense log entry page: it resets the entry form for a new record, works out a charge
' amount from units, cost, purchase tax, markup and up to three tax rates, sends the filter links
' to their filter pages, and deletes the grid rows the user has checked. State is shared through
' Session and ViewState keys. fp_NewEL clears the remembered lookup and previous-value keys so
' that later lookups start fresh. Deletion loads every ExpenseLog row joined to VendorBill into a
' DataTable, then matches each checked grid row to it by ELID and runs a chain of permission
' checks. A row that fails any check is skipped and the user gets one summary alert.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization.CultureInfo
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Partial Public Class EL1
    Inherits BasePage
    Implements ICallbackEventHandler
#Region " Private Functions "

    ''' <summary>
    ''' Looks up ExpCost for the given expense ID, writes it into txtCost and also returns it, so
    ''' calling it changes the form as well as giving a value.
    ''' </summary>
    Private Function ff_GetRatesFromExpenseTable(ByVal pExpenseID As String) As Double
        Dim dblELRate As Double
        Dim sSQL, strELRate As String
        ' Single quotes in the ID are doubled so the value stays inside the SQL string literal.
        sSQL = "SELECT ExpCost FROM Expense WHERE ExpID = '" & pExpenseID.Trim.Replace("'", "''") & "';"
        strELRate = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
        ' An empty scalar result, for example from a missing expense row, becomes "0" so the
        ' conversion below does not throw.
        If strELRate = "" Then
            strELRate = "0"
        End If
        ' The text is parsed as Decimal under the current culture and then widened to Double.
        dblELRate = CDbl(CDec(strELRate))
        txtCost.Text = dblELRate
        Return dblELRate
    End Function

    ''' <summary>
    ''' Builds the charge in three rounded stages, writing each stage back into txtchgAmt: remove
    ''' purchase tax, add markup, add taxes. Example: units 2, cost 55, purchase tax 10, MU 20,
    ''' taxes 5 and 3 gives 110/1.1 = 100, then 120, then 120 + 9.6 = 129.6. On any error it shows
    ''' an alert and returns 0, the default value of Double.
    ''' </summary>
    Private Function fp_CalcELChgAmt() As Double
        Try


            Dim sTmp As String
            Dim dblELUnits, dblELCost As Double
            Dim decPreChgAmt, decMUAmt, decChgAmt, decELPurchaseTax, decELTax1, decELTax2, decELTax3 As Decimal
            Dim dblMU As Double

            Dim blnBillable As Boolean
            Dim DELTax1, DELTax2, DELTax3 As Double
            Dim dblELPurchaseTaxRate As Double
            Dim AddUpDec As Short

            'get the unit value 
            sTmp = txtUnits.Text
            ' A blank units field is written back as 1, so the user sees the value that was used.
            If sTmp = "" Then
                txtUnits.Text = "1"
                dblELUnits = 1
            Else
                ' CDbl follows the current culture; text that is not a number throws and ends up
                ' in the Catch.
                dblELUnits = CDbl(sTmp)
            End If

            'get the cost value
            sTmp = txtCost.Text.Trim
            If sTmp = "" Then
                txtCost.Text = CDbl(0)
                dblELCost = CDbl(0)
            Else
                dblELCost = CDbl(sTmp)
            End If

            'get the MU %age value
            sTmp = txtMU.Text
            If sTmp = "" Then
                txtMU.Text = CDbl(0)
                dblMU = CDbl(0)
            Else
                ' Val only accepts a period as the decimal mark, so the culture separator is
                ' swapped first. Val stops at the first character it cannot read, and multiplying
                ' by 0.01 turns a percentage such as 20 into 0.2.
                sTmp = sTmp.Replace(gs_DecimalSeperator, ".")
                dblMU = Val(sTmp) * 0.01
            End If

            ' A blank charge field is shown as 0. The computed amount below replaces this value.
            sTmp = txtchgAmt.Text.Trim
            If sTmp = "" Then
                txtchgAmt.Text = CDec(0)
                decChgAmt = CDec(0)
            Else
                decChgAmt = CDec(sTmp)
            End If

            blnBillable = chkBillable.Checked

            'Added for the tax calculation

            sTmp = txtELTax1.Text
            ' Each tax percentage becomes a fraction (5 becomes 0.05), and a blank field is
            ' written back as "0".
            If sTmp = "" Then
                txtELTax1.Text = "0"
                DELTax1 = CDbl(0)
            Else
                DELTax1 = CDbl(sTmp) * 0.01
            End If
            sTmp = txtELTax2.Text
            If sTmp = "" Then
                txtELTax2.Text = "0"
                DELTax2 = CDbl(0)
            Else
                DELTax2 = CDbl(sTmp) * 0.01
            End If
            sTmp = txtELTax3.Text
            If sTmp = "" Then
                txtELTax3.Text = "0"
                DELTax3 = CDbl(0)
            Else
                DELTax3 = CDbl(sTmp) * 0.01
            End If

            ' AddUpDec is 0 when all three tax rates are zero and -1 otherwise; it picks the
            ' branch at the tax step below.
            If (DELTax1 = CDbl(0) And DELTax2 = CDbl(0) And DELTax3 = CDbl(0)) Then
                AddUpDec = CDbl(0)
            Else
                AddUpDec = CDbl(-1)
            End If

            'get the purchase tax rate value
            dblELPurchaseTaxRate = CDbl(0)
            ' A blank rate is first written into the textbox as 0, because the next line always
            ' parses the textbox.
            If txtELPurchaseTaxRate.Text.Trim = "" Then
                txtELPurchaseTaxRate.Text = CDbl(0)
                dblELPurchaseTaxRate = CDbl(0)
            End If
            dblELPurchaseTaxRate = CDbl(txtELPurchaseTaxRate.Text.Trim)
            ' Cost times units is divided by (1 + rate/100) to take out the purchase tax included
            ' in the cost, for example 110 / 1.1 = 100.
            decPreChgAmt = CDec(CDbl(CDec(dblELCost * dblELUnits)) / (1 + CDbl(dblELPurchaseTaxRate / 100)))
            'End of Code added for the tax calculation
            txtchgAmt.Text = CDec(decPreChgAmt).Round(decPreChgAmt, gs_DecimalPlaces, MidpointRounding.AwayFromZero)

            'get the MU Amount value
            decPreChgAmt = CDec(txtchgAmt.Text)
            ' Markup is applied to the rounded pre-charge amount read back from the textbox, not
            ' to the unrounded value.
            decMUAmt = CDec(decPreChgAmt) * (1 + dblMU)
            txtchgAmt.Text = CDec(decMUAmt).Round(decMUAmt, gs_DecimalPlaces, MidpointRounding.AwayFromZero)

            'Added the code for the tax calculation
            decMUAmt = CDec(txtchgAmt.Text)
            ' With no taxes, the marked-up amount is the final charge and no tax is added.
            If AddUpDec = 0 Then
                decELTax1 = CDec(0)
                decChgAmt = decMUAmt
            Else
                ' The three rates are added together and applied once to the marked-up amount, not
                ' compounded: 120 × (0.05 + 0.03 + 0) = 9.6.
                decELTax1 = decMUAmt * (DELTax1 + DELTax2 + DELTax3)
                decChgAmt = CDec(decMUAmt) + decELTax1
                decChgAmt = CDec(decChgAmt).Round(decChgAmt, gs_DecimalPlaces, MidpointRounding.AwayFromZero)
                txtchgAmt.Text = CDec(decChgAmt).Round(decChgAmt, gs_DecimalPlaces, MidpointRounding.AwayFromZero)
            End If
            'End of the code added for the tax calculation
            txtchgAmt.Text = decChgAmt

            ' The amount that was shown in txtchgAmt is returned as a Double.
            Return CDbl(decChgAmt)
        Catch ex As Exception
            Alert.Show(ex.Message, "", False, "", Me.Page.Title)
        End Try
    End Function

    ''' <summary>
    ''' Puts the form into a blank "New" state: it clears the entry fields, hidden actual-value
    ''' fields and check boxes, and the remembered lookup keys. It then shows or hides the tax and
    ''' credit card controls according to Session flags.
    ''' </summary>
    Private Sub fp_NewEL()

        Dim blnELLinkedToAP As Boolean = False
        Dim strSQL As String
        ' Marks the new entry as not linked to an AP bill for later postbacks.
        ViewState("ELLinkedToAP") = blnELLinkedToAP


        ' Starts the original-total baseline at zero for a record that does not exist yet.
        Session("ELOriginalTotalAmount") = "0"

        'Session variables used to store the previously searched sender, employeeid, etc are cleared
        Session("LastAjaxSenderID") = Nothing
        Session("LastAjaxEmployeeID") = Nothing
        Session("LastAjaxProjectID") = Nothing
        Session("LastAjaxFilterOn") = Nothing
        Session("LastAjaxExpenseID") = Nothing

        ' ViewMode "New" is the page-wide marker that no existing record is loaded.
        Session("ViewMode") = "New"
        txtMsg.Style.Add("display", "none")
        fp_LockForEdit(False)

        fp_HideEditPanel(False)
        txtEmpProj2.Text = String.Empty
        txtProjectName.Text = String.Empty
        txtExpense.Text = String.Empty
        txtELDescription.Text = ""
        txtELPurchaseTaxRate.Text = ""
        txtCostAmt.Text = ""
        ' Units start at 1, the same default that fp_CalcELChgAmt uses for a blank field.
        txtUnits.Text = "1"
        txtCost.Text = ""
        txtMU.Text = ""
        txtchgAmt.Text = ""
        txtELTax1.Text = "0"
        txtELTax2.Text = "0"
        txtELTax3.Text = "0"

        chkSubmit.Checked = False
        chkApproved.Checked = False
        chkELXtra.Checked = False
        chkPaid.Checked = False
        chkReimb.Checked = False

        txtELMemo.Text = ""
        txtELID.Text = ""

        hdnActualChargeAmt.Value = ""
        hdnActualForeignAmount.Value = ""
        hdnActualForeignCost.Value = ""
        hdnActualMU.Value = ""
        hdnActualUnits.Value = ""

        TxtCstm1.Text = ""
        TxtCstm2.Text = ""
        TxtCstm3.Text = ""
        TxtCstm4.Text = ""
        TxtCstm5.Text = ""
        TxtCstm6.Text = ""
        txtClass.Text = ""
        txtClassification.Text = ""
        lnkSave.Enabled = True
        chkBillable.Checked = True

        ' lnkNew is set below this call, so it stays enabled whatever this call assigns.
        fp_SetSecurity()

        lnkNew.Enabled = True
        ' View-by indices 0 and 2 leave the project name empty. Otherwise the name is looked up
        ' from the ProjectID in txtEmpProj. The blank-name test always passes here because
        ' txtProjectName was cleared above.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            txtProjectName.Text = ""
        ElseIf txtEmpProj.Text.Trim <> "" And txtProjectName.Text.Trim = "" Then
            strSQL = "SELECT ProjectName FROM Project WHERE ProjectID = '" & txtEmpProj.Text.Trim.Replace("'", "''") & "';"
            txtProjectName.Text = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
        End If

        'Set the EL Tax1 Show field for EE
        If Session("ShowTax1FieldforEE") = True Then
            ' A visible tax field is reset to "0" and shown with both display and visibility
            ' styles; a hidden field gets both styles turned off.
            txtELTax1.Text = "0"
            txtELTax1.Style.Add("display", "block")
            txtELTax1.Style.Add("visibility", "visible")
            lblELTax1.Visible = True
        Else
            txtELTax1.Style.Add("display", "none")
            txtELTax1.Style.Add("visibility", "hidden")
            lblELTax1.Visible = False
        End If

        'Set the EL Tax2 Show field for EE
        If Session("ShowTax2FieldforEE") = True Then
            txtELTax2.Text = "0"
            txtELTax2.Style.Add("display", "block")
            txtELTax2.Style.Add("visibility", "visible")
            lblELTax2.Visible = True
        Else
            txtELTax2.Style.Add("display", "none")
            txtELTax2.Style.Add("visibility", "hidden")
            lblELTax2.Visible = False
        End If

        'Set the EL Tax3 Show field for EE
        If Session("ShowTax3FieldforEE") = True Then
            txtELTax3.Text = "0"
            txtELTax3.Style.Add("display", "block")
            txtELTax3.Style.Add("visibility", "visible")
            lblELTax3.Visible = True
        Else
            txtELTax3.Style.Add("display", "none")
            txtELTax3.Style.Add("visibility", "hidden")
            lblELTax3.Visible = False
        End If

        ' Removes the previous employee, expense, units, cost and markup values so that nothing
        ' carries over from an earlier record.
        Session.Remove("PreviousEmpID")
        Session.Remove("PreviousExpID")
        Session.Remove("PreviousELUnits")
        Session.Remove("PreviousELCost")
        Session.Remove("PreviousMarkUP")

        ' The memo flags take their defaults from settings: "-1" converts to True and "0" converts
        ' to False.
        chkShowELMemoOnInvoice.Checked = CType(gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False), Boolean)
        chkShowELMemoOnJournal.Checked = CType(gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False), Boolean)

        ' A new entry has no vendor bill yet, so the vendor bill image, its link and its client
        ' click handler are removed.
        imgVB.Visible = False      'hide vendor bill img
        lblVB.Visible = False      ' hide vendor bill link
        'remove the vendor bill client side script
        imgVB.Attributes.Remove("onclick")
        chkFlag1.Checked = False
        chkFlag2.Checked = False
        chkFlag3.Checked = False
        lnkAttachFiles.Visible = False
        lnkWorkFlow.Visible = False

        fp_PopulateClassification()
        hdnIsLocked.Value = False
        txtForeignCost.Text = ""
        txtForeignAmount.Text = ""
        ' The currency list is reset to its first item only when it is bound and has items.
        If Not (ddELCurrency.DataSource Is Nothing) Then
            If ddELCurrency.Items.Count > 0 Then
                ddELCurrency.SelectedIndex = 0
            End If
        End If

        ' A multiplier of 1 leaves foreign amounts the same as local amounts until a currency is
        ' chosen.
        txtCurrencyMultiplier.Text = 1
        txtddMonthPaid.Text = ""
        ' Credit card controls are shown and filled when there is an AP license, evaluation mode,
        ' or the Enterprise flavor. Or does not short-circuit, so every Session test is evaluated.
        If HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" _
            Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Then
            lblCreditCard.Visible = True
            ddCreditCard.Visible = True
            ddCreditCard.Enabled = True
            SetVisibilityCssStyle(lblCreditCard, True)
            SetVisibilityCssStyle(ddCreditCard, True)
            fp_FillCreditCardNumbers()
        End If
    End Sub


#End Region

#Region " Control Events "

    ''' <summary>
    ''' Loads the per-user state of the "more" section into a hidden field and marks the entry as
    ''' not billed. After the form is reset, a startup script turns all client-side controls back
    ''' on.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        hdnELMoreSectionState.Value = gf_GetSettings(System.Web.HttpContext.Current.Session("cnGlobal"), "ELMoreSectionState", "", True, System.Web.HttpContext.Current.Session("gs_UserID"), False)
        hdnisBilledSelected.Value = "False"
        fp_NewEL()
        ClientScript.RegisterStartupScript(GetType(EL1), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('EnableAllControls'); </script>")
    End Sub

    ''' <summary>
    ''' An empty ELID means the entry has not been stored yet, so fp_updateEL gets 0; an existing ID
    ''' gets 1. Afterwards the custom-field tracker is reset to mark all six fields as not manually
    ''' changed.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        If txtELID.Text = "" Then
            fp_updateEL(0)
        Else
            fp_updateEL(1)
        End If
        hdnTrackManuallyCustomChange.Value = "C1-No|C2-No|C3-No|C4-No|C5-No|C6-No"
    End Sub
    ''' <summary>
    ''' The target filter page depends on the view: indices 0 and 2 send this link to the project
    ''' filter and the other link to the employee filter, and other views swap them. ReturnURL and
    ''' the display settings are saved first, because Response.Redirect ends the current response.
    ''' </summary>
    Private Sub lnkEmpProj2Filters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkEmpProj2Filters.Click
        Session("ReturnURL") = "TimeExpense/EL1.aspx"
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            fp_SaveDisplaySettings()
            Response.Redirect("../Filters/FilterPageProjectBI.aspx")
        Else
            fp_SaveDisplaySettings()
            Response.Redirect("../Filters/FilterPageEmployee.aspx")
        End If
    End Sub
    Private Sub LnkEmpProjFilters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LnkEmpProjFilters.Click
        Session("ReturnURL") = "TimeExpense/EL1.aspx"
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            fp_SaveDisplaySettings()
            Response.Redirect("../Filters/FilterPageEmployee.aspx")
        Else
            fp_SaveDisplaySettings()
            Response.Redirect("../Filters/FilterPageProjectBI.aspx")
        End If
    End Sub
    ''' <summary>
    ''' Saves the display settings and the return path, then opens the expense filter page.
    ''' </summary>
    Private Sub lnkExpenseFilters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkExpenseFilters.Click
        Session("ReturnURL") = "TimeExpense/EL1.aspx"
        fp_SaveDisplaySettings()
        Response.Redirect("../Filters/FilterPageExpense.aspx")
    End Sub

#End Region

    ''' <summary>
    ''' Errors are ignored here; the handler only copies the current IDs into the "last" IDs.
    ''' </summary>
    Private Sub chkFilters_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFilters.CheckedChanged
        On Error Resume Next
        Dim chkFiltersValue As Boolean = chkFilters.Checked
        fp_GetCurrentIDs()
    End Sub

    ''' <summary>
    ''' Stores the current project, employee and expense IDs as the last ones used.
    ''' </summary>
    Private Sub fp_GetCurrentIDs()
        Session("EL_LastProjectID") = Session("EL_CurrentProjectID")
        Session("EL_LastEmployeeID") = Session("EL_CurrentEmployeeID")
        Session("EL_LastExpenseID") = Session("EL_CurrentExpenseID")
    End Sub


    Private Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        fp_DeleteEL()
        fp_HideEditPanel(True)
    End Sub


    ''' <summary>
    ''' Deletes each checked grid row that passes every rule below. A row that fails a rule is
    ''' skipped and sets blnExceptionsExist, which later selects the warning alert instead of the
    ''' success message.
    ''' </summary>
    Private Sub fp_DeleteEL()
        Dim i, j As Int32
        Dim blnPosted As Byte
        Dim dpkDate As DateTime
        Dim sMsg As String
        Dim sEmplID As String
        Dim sDelID As String = ""
        Dim sCriteria As String
        Dim iSourceRowsCount As Integer
        Dim nGridRow As DataGridItem
        Dim chkControl As CheckBox
        Dim nRetVal As Short
        Dim aryRowsSelected() As String
        Dim aryDeletedItems() As String
        Dim objDatagridPageIndexes As Int16() = Nothing
        Dim blnExceptionsExist As Boolean = False
        Dim aryToBeDeleted As ArrayList
        Dim blnVB As Boolean

        Dim aryRows() As DataRow
        Dim sSQL As String
        Dim dtPS As New DataTable
        Dim iIndex As Integer = 0
        Dim i_DateDiff As Int32
        Dim iLowerLimit, iUpperLimit As Integer

        sMsg = String.Empty
        sSQL = ""
        ' No WHERE clause, because each selected ELID is found in memory with DataTable.Select.
        sSQL = "SELECT ELID, ELDate, ProjectID, EmployeeID, ExpID, ELUnits, ELCost, ELDescription, ELChgAmt, ELBillable, ELPosted, ELBilled, ELMemoFlag, ExpenseLog.VendorBillID, ExpenseLog.CreatedOn,ExpenseLog.ApprovalStatus,VendorBill.IsSystem FROM ExpenseLog LEFT JOIN VendorBill ON VendorBill.VendorBillID = ExpenseLog.VendorBillID ;"

        Try

            dtPS = gf_GetDataTable2(Session("cnGlobal"), sSQL, True)

            ' When the grid has rows but none is selected, the first row is selected.
            If gridEL.Items.Count > 0 AndAlso _
              gridEL.SelectedItem Is Nothing Then
                gridEL.SelectedIndex = 0
            End If

            iIndex = 0
            ' Both arrays are sized to the whole grid and then cut down to the number of checked
            ' rows; with none checked they become empty and the alert below fires.
            ReDim aryRowsSelected(gridEL.Items.Count - 1)
            ReDim objDatagridPageIndexes(gridEL.Items.Count - 1)
            For Each nGridRow In gridEL.Items
                chkControl = CType(nGridRow.Cells(1).Controls.Item(1), CheckBox)
                If chkControl.Checked = True Then
                    aryRowsSelected(iIndex) = nGridRow.Cells(2).Text
                    ' The grid item index is kept at the same position as its ELID so the hidden
                    ' transaction field can be found again later.
                    objDatagridPageIndexes(iIndex) = nGridRow.ItemIndex
                    iIndex = iIndex + 1
                End If
            Next

            ReDim Preserve aryRowsSelected(iIndex - 1)
            ReDim Preserve objDatagridPageIndexes(iIndex - 1)
            iSourceRowsCount = aryRowsSelected.Length
            If iSourceRowsCount < 1 Then
                ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> alert('None of the expense records have been selected for deletion.'); </script>")
                Exit Sub 'no RECORD SELECTED FOR DELETION
            End If

            aryDeletedItems = aryRowsSelected
            i = 0
            For Each sDelID In aryDeletedItems
                i = i + 1

                ' The ELID is the text of grid cell 2, placed inside a quoted Select filter.
                aryRows = dtPS.Select("ELID='" & sDelID.ToString & "'")
                If aryRows.Length > 0 Then
                    ' Rows billed as "P" or "B" are skipped unless billed editing is allowed.
                    If Not IsDBNull(aryRows(0)("ELBilled")) Then
                        If CBool(Session("gi_ELAllowBilledEdit") = False _
                        AndAlso (aryRows(0)("ELBilled") = "P" Or aryRows(0)("ELBilled") = "B")) Then
                            blnExceptionsExist = True
                            Continue For
                        End If
                    End If

                    ' A posted row is skipped unless posted editing is allowed, but only when
                    ' ELBilled is set to something other than "P" or "B"; a null ELBilled does not
                    ' trigger this check.
                    If CType(aryRows(0)("ELPosted"), Boolean) = True Then
                        If CBool(Not IsDBNull(aryRows(0)("ELBilled")) _
                        AndAlso (aryRows(0)("ELBilled") <> "P" And aryRows(0)("ELBilled") <> "B")) Then
                            If Session("gi_ELAllowPostedEdit") = False Then
                                blnExceptionsExist = True
                                Continue For
                            End If
                        End If
                    End If
                    ' A row linked to a vendor bill whose IsSystem is not -1 is skipped.
                    If Not IsDBNull(aryRows(0)("VendorBillID")) AndAlso Not IsDBNull(aryRows(0)("IsSystem")) Then
                        If aryRows(0)("VendorBillID") IsNot String.Empty AndAlso aryRows(0)("IsSystem") <> -1 Then
                            blnExceptionsExist = True
                            Continue For
                        End If
                    End If
                    If Not IsDBNull(aryRows(0)("ELDate")) Then
                        dpkDate = CType(aryRows(0)("ELDate"), Date)
                    End If
                    If Not Session("gs_ClosingDate") Is Nothing Then
                        If Not Session("gs_ClosingDate").ToString.Trim = "" Then
                            ' Entries dated on or before the closing date are skipped.
                            If dpkDate <= CType(Session("gs_ClosingDate"), Date) Then
                                blnExceptionsExist = True
                                Continue For
                            End If
                        End If
                    End If

                    'Check if the record can be edited/deleted as per the number of days specified in Security Settings Fields :DATE_ENT_OLDER_EXP and DATE_ENT_GREATER_EXP
                    i_DateDiff = DateDiff(DateInterval.Day, dpkDate, CType(Now.ToShortDateString, DateTime))

                    ' i_DateDiff counts days from the entry date to today. For example, an entry
                    ' 10 days old with a lower limit of 7 is skipped, and an entry 3 days ahead
                    ' (-3) is skipped when the upper limit is below 3. Same-day entries always
                    ' pass.
                    If Session("giELAllowAdjustDate") = False Then
                        iLowerLimit = Session("DATE_ENT_OLDER_EXP")
                        iUpperLimit = Session("DATE_ENT_GREATER_EXP")
                        Select Case i_DateDiff
                            Case 0 '8.0 restriction of not restricting a record if the user decides to edit a record present with the j_Date = GetDate()
                            Case Is > 0
                                If i_DateDiff > iLowerLimit Then
                                    blnExceptionsExist = True
                                    Continue For
                                End If
                            Case Is < 0
                                If -i_DateDiff > iUpperLimit Then
                                    blnExceptionsExist = True
                                    Continue For
                                End If
                        End Select
                    End If
                    'Check if the record can be edited/deleted as per the number of days specified.

                    If CBool((Me.ViewState("DCAA_Compliant") = True _
                            Or Session("giEL_SelfEditingOnly") = True) _
                            AndAlso Session("gs_UserID") <> aryRows(0)("EmployeeID") & "") Then
                        ' Under the DCAA or self-editing rule, only the user's own entries pass;
                        ' appending "" turns a null EmployeeID into an empty string.
                        blnExceptionsExist = True
                        Continue For
                    End If

                    ' ------------------------------------------------------------------------------
                    ' Check If it is linked to AP bill
                    Dim sELId As String = ""
                    sELId = sDelID.ToString.Trim

                    ' Entries linked to an AP bill are skipped.
                    If gf_TEELLinkedToAP(sELId, "") Then
                        blnExceptionsExist = True
                        Continue For
                    End If
                    ' -----------------------------------------------------------------------------

                    If Session("giELAllowDelete") = False Then
                        ' Without delete permission every row is skipped, after the other checks.
                        blnExceptionsExist = True
                        Continue For
                    End If
                    ' Approval status 1 or 3 requires the right to edit submitted entries.
                    If aryRows(0)("ApprovalStatus") & "" = "1" OrElse aryRows(0)("ApprovalStatus") & "" = "3" Then
                        If Session("gi_AllowEditSubmittedEL") = False Then
                            blnExceptionsExist = True
                            Continue For
                        End If
                    End If

                    ' i was already incremented at the top of the loop, so i - 1 is this ELID's
                    ' position in the array of stored grid indexes.
                    If CType(gridEL.Items(objDatagridPageIndexes(i - 1)).FindControl("hdnTransactionID"), HiddenField).Value <> "" Then
                        blnExceptionsExist = True
                        Continue For
                    End If

                    ' The reimbursable vendor bill step runs for this single ELID before the row
                    ' is deleted.
                    aryToBeDeleted = New ArrayList
                    aryToBeDeleted.Add(sDelID.ToString)
                    gp_InsertReimbursableVB(aryToBeDeleted, True, False)
                    nRetVal = gf_DeleteRecord(sDelID, "GUID", "ELID", "ExpenseLog", CType(Session("gs_DataProvider"), String), Session("cnGlobal"))
                    ' A history record is written only when the delete returns 0, but the workflow
                    ' entry is removed either way.
                    If nRetVal = 0 Then
                        gp_ChangeIDHistoryAddRecord(1, "ExpenseLog", sDelID, sDelID, Session("gs_UserID").ToString)
                    End If
                    gf_DeleteFromWorkFlow(sDelID, True, Nothing, 7)
                End If
                aryRows = Nothing
            Next

            ' The log entry records whichever filter textbox holds the main selection for the
            ' current view.
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                WriteToEventLogFile(Session("gs_UserID").ToString, "Expense Log", "Delete", txtEmpProj.Text.Trim)
            Else
                WriteToEventLogFile(Session("gs_UserID").ToString, "Expense Log", "Delete", txtEmpProj2.Text.Trim)
            End If
            'Show the confirmation message here
            sMsg = "Some of the expense entries were not deleted due to the following reason(s):\n\n"
            ' \n is passed on as a JavaScript newline inside the alert string. The message is
            ' always built but shown only when a row was skipped.
            sMsg += "1. They were linked to " & Session("VNDRCustonLabel") & " bill(s) or\n"
            sMsg += "2. They were Billed/Approved or\n"
            sMsg += "3. May have date prior to the closing date or\n"
            sMsg += "4. May have DCAA restriction or\n"
            sMsg += "5. Do not have proper delete permissions or\n"
            sMsg += "6. Your security settings restrict you from deleting an expense record(s) \n"
            sMsg += "whose entry date falls before and after the specified date range as set in Global Settings."
            If blnExceptionsExist = True Then
                ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript>alert('" & sMsg & "') </script>")
            Else
                ClientScript.RegisterClientScriptBlock(GetType(EL1), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Selected row(s) deleted succesfully','MID'); </script>")
            End If

        Catch ex As Exception
            ' The exception is logged and nRetVal is set to 1 so that the grid is not refreshed.
            gp_LogExceptionHandler(ex, False, "")
            nRetVal = 1
        Finally
            dtPS = Nothing
        End Try

        ' nRetVal holds the result of the last delete; if every row was skipped it is still 0, so
        ' the grid refreshes on the same page with no selection.
        If nRetVal = 0 Then
            fp_Refresh(gridEL.CurrentPageIndex)
            gridEL.SelectedIndex = -1
        End If
    End Sub

End Class
