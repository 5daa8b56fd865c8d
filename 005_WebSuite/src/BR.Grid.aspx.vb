' Drives the gridBR billing page. As each row is bound, it wires client-side script handlers,
' fills the class and AR account dropdowns from tables cached in ViewState, and stores per-row
' values that the grid does not show. RowCreated disables inputs that the session permission flags
' forbid, and it runs on every request. RowDataBound adds each row's hours, billable, expense and
' net bill amounts into the page-level total fields, and the footer row, which binds after the
' data rows, writes those totals out. RowDataBound only adds to those fields, so whatever they
' hold when binding starts is carried into the footer. fp_UpdateGridTotals recomputes the same
' four sums later from the rendered rows.
Imports WELLEZA.TimeLock
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System
Imports System.Drawing.Color
Imports System.Math
Partial Public Class br
    Inherits BasePage

  ''' <summary>
  ''' Recomputes the footer totals from the grid as it now stands. Hours and billable come from cell
  ''' text, while expenses and net bill come from the row textboxes, so values the user has edited
  ''' are counted. Each sum is first reset to zero, so calling this repeatedly does not double
  ''' count.
  ''' </summary>
  Protected Sub fp_UpdateGridTotals()

    Try

      'Set Grid Total variables and format values
      f_HrsTotal = 0
      f_billableTotal = 0
      f_expenseTotal = 0
      f_netbillTotal = 0

      ' GridView.Rows holds only data rows, so the header and footer are not included in the sums.
      For i As Integer = 0 To gridBR.Rows.Count - 1
        f_Hrs = gridBR.Rows(i).Cells(gp_GetCellIndex(gridBR, "Hrs")).Text
        ' Each value has any &#160; entity text replaced with a space, and an empty value becomes
        ' "0" before conversion.
        f_Hrs = f_Hrs.Replace("&#160;", " ")
        If f_Hrs = "" Then f_Hrs = "0"
        f_Billable = gridBR.Rows(i).Cells(gp_GetCellIndex(gridBR, "AmtBillable")).Text
        f_Billable = f_Billable.Replace("&#160;", " ")
        If f_Billable = "" Then f_Billable = "0"
        f_ExpAmount = CType(gridBR.Rows(i).FindControl("txtExpenses"), TextBox).Text.Replace("&#160;", " ")
        f_ExpAmount = f_ExpAmount.Replace("&#160;", " ")
        If f_ExpAmount = "" Then f_ExpAmount = "0"
        f_NetBill = CType(gridBR.Rows(i).FindControl("txtAmtNextDue"), TextBox).Text.Replace("&#160;", " ")
        If f_NetBill = "" Then f_NetBill = "0"


        f_HrsTotal += gf_ConvertUSNumToGlobalDecimal(f_Hrs)
        ' Only the billable text is HTML-decoded before conversion; the hours, expense and net
        ' bill values are not.
        f_billableTotal += gf_ConvertUSNumToGlobalDecimal(HttpUtility.HtmlDecode(f_Billable))
        f_expenseTotal += gf_ConvertUSNumToGlobalDecimal(f_ExpAmount)
        f_netbillTotal += gf_ConvertUSNumToGlobalDecimal(f_NetBill)

      Next

      'update totals
      gridBR.FooterRow.Cells(gp_GetCellIndex(gridBR, "Hrs")).Text = FormatNumber(f_HrsTotal, gs_DecimalPlacesForUnits)
      ' Hours and expenses take their decimal count from gs_DecimalPlacesForUnits, while billable
      ' and net bill take it from the session's DecimalPlacesForAmounts.
      gridBR.FooterRow.Cells(gp_GetCellIndex(gridBR, "AmtBillable")).Text = FormatCurrency(f_billableTotal, Current.Session("DecimalPlacesForAmounts"))
      gridBR.FooterRow.Cells(gp_GetCellIndex(gridBR, "Expenses")).Text = FormatCurrency(f_expenseTotal, gs_DecimalPlacesForUnits)
      gridBR.FooterRow.Cells(gp_GetCellIndex(gridBR, "Net Bill")).Text = FormatCurrency(f_netbillTotal, Current.Session("DecimalPlacesForAmounts"))

    Catch ex As Exception
      ' A failure anywhere in the loop is logged and swallowed, and no footer cell is updated.
      gp_LogExceptionHandler(ex, False, "")
    End Try
  End Sub

  ''' <summary>
  ''' Returns, as a string, how much of a client's shared retainer the other rows of that client
  ''' already use. A row counts only when its retainer textbox exceeds its own RetAvail, and the
  ''' excess is added to the running total. Example: row A has 150 entered against RetAvail 100 and
  ''' ClientRetAvail 120, giving 50. Row B has 90 against RetAvail 20 and ClientRetAvail 100, giving
  ''' 50 + 70 = 120, which is capped to 100. All three values must be numeric text, because CDec
  ''' raises an exception on empty or non-numeric input and nothing here catches it.
  ''' </summary>
  Protected Function fp_GetClientRetainerUsed(ByVal pClientID As String, ByVal rowNumber As Integer) As String
    Dim f_ClientID, f_RetainerBalance, f_clientRetainerBalance, f_AmountBill As String

    fp_GetClientRetainerUsed = "0"

    For i As Integer = 0 To gridBR.Rows.Count - 1
      ' The caller's own row is skipped, so the result reflects only what the other rows draw.
      If i <> rowNumber Then
        f_ClientID = gp_GetCellText(gridBR.Rows(i), "ClientID")
        If f_ClientID = pClientID Then
          f_RetainerBalance = gp_GetCellText(gridBR.Rows(i), "RetAvail")
          f_clientRetainerBalance = gp_GetCellText(gridBR.Rows(i), "ClientRetAvail")
          f_AmountBill = CType(gridBR.Rows(i).FindControl("txtRetainer"), TextBox).Text
          If CDec(f_AmountBill) > CDec(f_RetainerBalance) Then
            'This is more than the original retainer.
            fp_GetClientRetainerUsed = CDec(fp_GetClientRetainerUsed) + (CDec(f_AmountBill) - CDec(f_RetainerBalance))
            ' The cap uses the ClientRetAvail of the row just read, so the running total never
            ' exceeds that row's client balance.
            If CDec(fp_GetClientRetainerUsed) > CDec(f_clientRetainerBalance) Then
              fp_GetClientRetainerUsed = CDec(f_clientRetainerBalance)
            End If
          End If
        End If
      End If
    Next

  End Function

  ''' <summary>
  ''' The From/To ID boxes are cleared after fp_FillFromToAjaxText runs, so a range typed for the
  ''' previous view-by choice is not kept.
  ''' </summary>
  Protected Sub cmbViewBy_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbViewBy.SelectedIndexChanged
    fp_FillFromToAjaxText()
    txtIDFrom.Text = ""
    txtIDTo.Text = ""
  End Sub

  ''' <summary>
  ''' The two arrays are paired by position, with 25 column indexes and 25 "Amount" entries, so they
  ''' must stay the same length. The indexes are fixed, so moving columns in the grid markup means
  ''' updating this list.
  ''' </summary>
  Private Sub gridBR_Init(sender As Object, e As EventArgs) Handles gridBR.Init

    gf_ApplyDecimalFormatterToGridColumn(New Object() {gridBR.Columns(4), gridBR.Columns(16), gridBR.Columns(18), gridBR.Columns(19),
                                                            gridBR.Columns(20), gridBR.Columns(21), gridBR.Columns(22), gridBR.Columns(23),
                                                            gridBR.Columns(24), gridBR.Columns(25), gridBR.Columns(26), gridBR.Columns(28),
                                                            gridBR.Columns(37), gridBR.Columns(38), gridBR.Columns(39), gridBR.Columns(40),
                                                            gridBR.Columns(43), gridBR.Columns(44), gridBR.Columns(47), gridBR.Columns(48),
                                                            gridBR.Columns(55), gridBR.Columns(56), gridBR.Columns(58), gridBR.Columns(59),
                                                            gridBR.Columns(60)},
                                               New Object() {"Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount", "Amount", "Amount",
                                                            "Amount"}, True)
  End Sub

  ''' <summary>
  ''' RowCreated runs for every row on every request, including postbacks where rows are rebuilt
  ''' from view state. Enabling and disabling inputs here therefore holds even when no data binding
  ''' occurs.
  ''' </summary>
  Protected Sub gridBR_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridBR.RowCreated

    If e.Row.RowType = DataControlRowType.DataRow Then

      CType(e.Row.FindControl("txtPercentComplete"), TextBox).Attributes.Add("onblur", "javascript:textPercentComplete(this)")
      'Check the Bill Checkbox for the convert into invoice option
      If Not Request.QueryString("pCalledFromMI") Is Nothing Then
        CType(e.Row.FindControl("chkBill"), CheckBox).Checked = True
      End If
      'from security you map what they are allowed to see
      'client part has to do with invoice part of the table
      ' if not, enable or disable fields based on these permissions
      If Session("AllowUpdate_BR") = False Then
        If e.Row.FindControl("txtDiscount") IsNot Nothing Then
          CType(e.Row.FindControl("txtDiscount"), TextBox).Enabled = False
        End If
        If e.Row.FindControl("txtRetainer") IsNot Nothing Then
          CType(e.Row.FindControl("txtRetainer"), TextBox).Enabled = False
        End If
        If e.Row.FindControl("txtAmtNextDue") IsNot Nothing Then
          CType(e.Row.FindControl("txtAmtNextDue"), TextBox).Enabled = False
        End If
        If e.Row.FindControl("txtPercentComplete") IsNot Nothing Then
          CType(e.Row.FindControl("txtPercentComplete"), TextBox).Enabled = False
        End If
        If e.Row.FindControl("txtInvDate") IsNot Nothing Then
          CType(e.Row.FindControl("txtInvDate"), TextBox).Enabled = False
        End If
        If e.Row.FindControl("txtExpenses") IsNot Nothing Then
          CType(e.Row.FindControl("txtExpenses"), TextBox).Enabled = False
        End If
      End If
      ' Retainer and discount each have their own flag. Either the general update flag or the
      ' specific flag is enough to disable the field.
      If Session("ApplyRetainer_BR") = False Then
        If e.Row.FindControl("txtRetainer") IsNot Nothing Then
          CType(e.Row.FindControl("txtRetainer"), TextBox).Enabled = False
        End If
      End If
      If Session("ApplyDiscount_BR") = False Then
        If e.Row.FindControl("txtDiscount") IsNot Nothing Then
          CType(e.Row.FindControl("txtDiscount"), TextBox).Enabled = False
        End If
      End If


    End If


    If e.Row.RowType = DataControlRowType.Header Then
      e.Row.Cells(8).Text = Session("NetBill_CustomLabel") ' replaces the Text in the column heading (snet bill') to chose from invoice options (unbilled amount due, net billable amount etc.)
      e.Row.Cells(8).ToolTip = "This is the amount due for this invoice"

    End If
  End Sub

  Private Sub lnkClose_ted_Click(sender As Object, e As System.EventArgs) Handles lnkClose_ted.Click
    fp_CloseTED()
  End Sub


  ''' <summary>
  ''' Works out the row from the link's ClientID, which has the form gridBR_ctlNN_lnkWUD, and treats
  ''' ctl02 as the first data row. Example: gridBR_ctl05_lnkWUD gives 5, then 5 - 2 = row 3. That
  ''' row is recorded in hdnSelectedRowNumber and highlighted.
  ''' </summary>
  Protected Sub lnkWUD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim pWUDRowNumber As Integer
    Dim pBRID, pProjectID, pTEID, SQLTimeEntry, pRowNumber, pClientID As String
    Dim dateFrom As String
    Dim dateTo As String

    pRowNumber = sender.clientid
    pRowNumber = pRowNumber.Replace("gridBR_ctl", "")
    pRowNumber = pRowNumber.Replace("_lnkWUD", "")
    pWUDRowNumber = CInt(pRowNumber)
    pWUDRowNumber = pWUDRowNumber - 2

    hdnSelectedRowNumber.Value = pWUDRowNumber
    gridBR.Rows(pWUDRowNumber).Style("background-color") = "#FFD9C6"

    pClientID = ""
    pProjectID = ""
    pTEID = ""
    pBRID = ""

    ' The project and the typed date range are stored in Session rather than passed in the popup
    ' URL.
    Session("BR_TEDProjectID") = gp_GetCellText(gridBR.Rows(pWUDRowNumber), "ProjectID")

    pBRID = Session("BR_SessionGUID")

    'get the dates entered
    Session("BR_WUDDateFrom") = txtDateFrom.Text
    Session("BR_WUDDateTo") = txtDateTo.Text

    ' Both dates go through FormatDateTime and then CDate, so an empty or invalid date box raises
    ' an exception here.
    dateFrom = FormatDateTime(Session("BR_WUDDateFrom"), DateFormat.GeneralDate)
    dateTo = FormatDateTime(Session("BR_WUDDateTo"), DateFormat.GeneralDate)

    'get the number of TimeEntry records to report on
    SQLTimeEntry = "SELECT COUNT(TEID) FROM TimeEntry "
    ' Counts TimeEntry rows with status 'L' that belong to the session GUID and the selected
    ' project, have TEPosted and TEBill equal to -1, and have a TEDate inside the range.
    SQLTimeEntry &= "WHERE (TEBillStatus='L' AND "
    SQLTimeEntry &= " BRID = " & gf_AppendSQLInsertString(Session("BR_SessionGUID").ToString(), "GUID", UCase(Session("gs_DataProvider"))) & ")AND "
    SQLTimeEntry &= "ProjectID='" & Replace(Server.HtmlDecode(Session("BR_TEDProjectID")).ToString, "'", "''") & "'"
    SQLTimeEntry &= " AND TEPosted=-1 AND TEBill=-1 AND "
    ' The SQL provider gets quoted date literals, and every other provider gets #-delimited ones.
    ' Both use MakeUSDATE.
    Select Case UCase(Session("gs_DataProvider"))

      Case "SQL"
        SQLTimeEntry &= "((TimeEntry.TEDate) BETWEEN '" & MakeUSDATE(CDate(dateFrom), False) & "' AND '" & _
           MakeUSDATE(CDate(dateTo), False) & "');"

      Case Else
        SQLTimeEntry &= "((TimeEntry.TEDate) BETWEEN #" & MakeUSDATE(CDate(dateFrom), False) & "# AND #" & _
           MakeUSDATE(CDate(dateTo), False) & "#);"

    End Select


    ' The EditWUD popup opens only when at least one matching entry exists; otherwise the user
    ' gets an alert.
    If gf_ExecuteQueryScalar(SQLTimeEntry, Session("cnGlobal")) > 0 Then
      ClientScript.RegisterClientScriptBlock(GetType(br), "MyWin", _
                      "<script language=Javascript>window.open('../Billing/EditWUD.aspx','EditWUD','status=0,top=20,left=70,toolbar=0,height=700,scrollbars=1,resizable=1, width=935');</script>")
    Else
      Alert.Show("Either there are no " + Session("TECustomLabel") + "(s) associated with the selected " + Session("gs_Project_CusLabels_0").ToString.ToLower() + " or your security or filter settings prevent you from viewing the Write-Up / Write-Down.", "", False, "", Me.Page.Title)
    End If

  End Sub

  ''' <summary>
  ''' Runs once per row during DataBind. The footer row is bound after all data rows, so it sees the
  ''' totals accumulated by the DataRow branch.
  ''' </summary>
  Private Sub gridBR_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridBR.RowDataBound
    Dim ddArAccountID_BR, ddClassID_BR As DropDownList

    Select Case e.Row.RowType
      Case DataControlRowType.DataRow
        LockScreenAfterClick(CType(e.Row.FindControl("txtExpenses"), TextBox), "Updating Bill...", True)
        LockScreenAfterClick(CType(e.Row.FindControl("txtRetainer"), TextBox), "Updating Bill...", True)
        LockScreenAfterClick(CType(e.Row.FindControl("txtAmtNextDue"), TextBox), "Updating Bill...", True)
        LockScreenAfterClick(CType(e.Row.FindControl("txtDiscount"), TextBox), "Updating Bill...", True)
        LockScreenAfterClick(CType(e.Row.FindControl("txtPercentComplete"), TextBox), "Updating Bill...", True)

        'Get the final totals
        f_Hrs = e.Row.Cells(gp_GetCellIndex(gridBR, "Hrs")).Text
        f_Hrs = gf_CleanedHTMLDecode(f_Hrs)
        If f_Hrs = "" Then f_Hrs = "0"

        If Session("AllowUpdate_BR") = True Then
          ' The journal popup takes the project from cell 2 and the link ID from cell 32, both
          ' fixed indexes. Without update rights, onclick returns false, so the link does nothing.
          CType(e.Row.FindControl("lnkProjJournal"), LinkButton).Attributes.Add("onclick", _
                                "javascript:var Nwnd= window.open('../Project/ProjectJournal.aspx?jProjectID=" & e.Row.Cells(2).Text & "&jLinkID=" & e.Row.Cells(32).Text & "&JType=1','ProjectJournal','status=0,top=200,left=50,toolbar=0,width=960,height=400,scrollbars=0,resizable=0');Nwnd.focus();return false;")

        Else
          CType(e.Row.FindControl("lnkProjJournal"), LinkButton).Attributes.Add("onclick", "javascript:return false;")
        End If

        f_ExpAmount = CType(e.Row.FindControl("txtExpenses"), TextBox).Text
        f_ExpAmount = gf_CleanedHTMLDecode(f_ExpAmount)
        If f_ExpAmount = "" Then f_ExpAmount = "0"

        ' Passes the decoded, JavaScript-escaped text of cell 30 and the row index to the client
        ' validator.
        CType(e.Row.FindControl("txtGrp"), TextBox).Attributes.Add( _
              "onblur", "javascript:ValidateJointInvoicing(this,'" & _
              HttpUtility.JavaScriptStringEncode(Server.HtmlDecode(e.Row.Cells(30).Text)) & "','" & e.Row.RowIndex & "');")

        'Back up the orginal/current value in expenses textbox before user modifies value!!!!!
        CType(e.Row.FindControl("txtExpenses"), TextBox).Attributes.Add("onfocus", "javascript:SaveOriginalAmount(this," & "'" & _
                                                                         CType(e.Row.FindControl("txtExpenses"), TextBox).Text & "');")

        f_Billable = e.Row.Cells(gp_GetCellIndex(gridBR, "AmtBillable")).Text
        f_Billable = gf_CleanedHTMLDecode(f_Billable)
        If f_Billable = "" Then f_Billable = "0"

        f_NetBill = CType(e.Row.FindControl("txtAmtNextDue"), TextBox).Text.Trim
        f_NetBill = gf_CleanedHTMLDecode(f_NetBill)
        If f_NetBill = "" Then f_NetBill = "0"

        f_HrsTotal += gf_ConvertUSNumToGlobalDecimal(f_Hrs)
        f_billableTotal += gf_ConvertUSNumToGlobalDecimal(f_Billable)
        f_expenseTotal += gf_ConvertUSNumToGlobalDecimal(f_ExpAmount)
        f_netbillTotal += gf_ConvertUSNumToGlobalDecimal(f_NetBill)

        ddClassID_BR = CType(e.Row.FindControl("ddClassID_BR"), DropDownList)
        ' The class table is fetched once and cached in ViewState, then reused for later rows and
        ' for postbacks. The AR account table below is handled the same way.
        If ViewState("ClassIDTable") Is Nothing Then
          ViewState("ClassIDTable") = gf_GetClassTable(False)
        End If
        ddClassID_BR.DataTextField = "ClassName"
        ddClassID_BR.DataValueField = "ClassID"
        ddClassID_BR.DataSource() = ViewState("ClassIDTable")
        ddClassID_BR.DataBind()
        ' The lowercased cell text must match a ClassID in the list, because setting SelectedValue
        ' after DataBind to an absent value throws.
        ddClassID_BR.SelectedValue() = e.Row.Cells(gp_GetCellIndex(gridBR, "ClassID")).Text.ToLower()

        'Set the value here which is the account id from this table
        'AR used in BR grid
        ddArAccountID_BR = CType(e.Row.FindControl("ddARAccountID_BR"), DropDownList)

        If ViewState("AccountsReceivable") Is Nothing Then
          ViewState("AccountsReceivable") = gf_GetAccountsTable(1, "", False, False)
        End If
        ddArAccountID_BR.DataTextField = "AccountName"
        ddArAccountID_BR.DataValueField = "AccountID"
        ddArAccountID_BR.DataSource() = ViewState("AccountsReceivable")
        ddArAccountID_BR.DataBind()
        ddArAccountID_BR.SelectedValue() = e.Row.Cells(gp_GetCellIndex(gridBR, "ARAccountID")).Text                 'For some reason the account ID is still stored here.

        If Session("AllowUpdate_BR") = False Then
          ddClassID_BR.Enabled = False
          ddArAccountID_BR.Enabled = False
        End If

        ' What the build gave the row and the grid does not show, kept for processing (fp_ReFillArrays).
        CType(e.Row.FindControl("hdnWUDGrid"), HiddenField).Value = fs_WUD(e.Row.RowIndex)
        ' UsedWUD is restored only when ViewState already holds a value for this row.
        If ViewState("fs_USEDWUD" & e.Row.RowIndex) IsNot Nothing Then CType(e.Row.FindControl("UsedWUD"), HiddenField).Value = ViewState("fs_USEDWUD" & e.Row.RowIndex)
        ' Each fs_ array is indexed by RowIndex and saved under its name plus that index, for
        ' example fs_ExpMarkup3 for row 3. Every array therefore needs an entry for each bound
        ' row.
        ViewState("fs_ExpMarkup" & e.Row.RowIndex) = fs_ExpMarkup(e.Row.RowIndex)
        ViewState("fs_VenServiceAmt" & e.Row.RowIndex) = fs_VenServiceAmt(e.Row.RowIndex)
        ViewState("fs_VenServiceTaxAmt" & e.Row.RowIndex) = fs_VenServiceTaxAmt(e.Row.RowIndex)
        ViewState("fs_VenExpAmt" & e.Row.RowIndex) = fs_VenExpAmt(e.Row.RowIndex)
        ViewState("fs_VenExpTaxAmt" & e.Row.RowIndex) = fs_VenExpTaxAmt(e.Row.RowIndex)
        ViewState("fs_ExpensesPartOfContract" & e.Row.RowIndex) = fs_ExpensesPartOfContract(e.Row.RowIndex)
        ViewState("fs_RetainagePayAmtToDate" & e.Row.RowIndex) = fs_RetainagePayAmtToDate(e.Row.RowIndex)


      ' Uses the same formats as fp_UpdateGridTotals, so both paths produce identical footer text.
      Case DataControlRowType.Footer
        e.Row.Cells(gp_GetCellIndex(gridBR, "Hrs")).Text = FormatNumber(f_HrsTotal, gs_DecimalPlacesForUnits)
        e.Row.Cells(gp_GetCellIndex(gridBR, "AmtBillable")).Text = FormatCurrency(f_billableTotal, Current.Session("DecimalPlacesForAmounts"))
        e.Row.Cells(gp_GetCellIndex(gridBR, "Expenses")).Text = FormatCurrency(f_expenseTotal, gs_DecimalPlacesForUnits)
        e.Row.Cells(gp_GetCellIndex(gridBR, "Net Bill")).Text = FormatCurrency(f_netbillTotal, Current.Session("DecimalPlacesForAmounts"))

      Case DataControlRowType.Header
        If e.Row.FindControl("chkSelectHeader") IsNot Nothing Then
          ' The select-all handler receives the header checkbox's ClientID along with the chkBill
          ' and gridBR names.
          CType(e.Row.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" + CType(e.Row.FindControl("chkSelectHeader"), CheckBox).ClientID + "','chkBill','gridBR',2);")
        End If

    End Select
  End Sub


  ''' <summary>
  ''' Index 0 opens the client filter, 1 the project filter, and 2 or 6 the employee filter. Any
  ''' other index opens nothing, but ReturnURL is still cleared.
  ''' </summary>
  Protected Sub lnkFilter_Click(sender As Object, e As EventArgs) Handles lnkFilter.Click
    Session("ReturnURL") = ""

    Select Case cmbViewBy.SelectedIndex
      Case 0
        gp_OpenFilterWindow("CLIENT", Page, "txtIDFrom")
      Case 1
        gp_OpenFilterWindow("PROJECT", Page, "txtIDFrom")
      Case 2, 6
        gp_OpenFilterWindow("EMPLOYEE", Page, "txtIDFrom")
    End Select
  End Sub

  ''' <summary>
  ''' Sums TransactionPayAmtApplied over transactions with TransactionInvNum '0' for one project.
  ''' The project is matched in the HAVING clause after grouping by ProjectID, with apostrophes in
  ''' the ID doubled. A project with no such rows returns empty text, which becomes 0.
  ''' </summary>
  Function gf_GetProjectRetainerPaid(pProjectID As String) As Decimal

    Dim f_RetainerBalance, f_RetainerQuery As String

    'Get Project Retainer balance
    f_RetainerQuery = "SELECT  Sum(TransactionPayAmtApplied) AS RetPaid "
    f_RetainerQuery += " From TransactionTable "
    f_RetainerQuery += " WHERE TransactionTable.TransactionInvNum = '0' GROUP BY TransactionTable.ProjectID"
    f_RetainerQuery += " HAVING (((TransactionTable.ProjectID)= '" & Replace(pProjectID, "'", "''") & "'));"
    f_RetainerBalance = gf_ExecuteQueryScalar(f_RetainerQuery, Session("CnGlobal"))
    If f_RetainerBalance = "" Then f_RetainerBalance = "0" 'in the case the Project has no Client Retainer Paid Amount yet.
    gf_GetProjectRetainerPaid = CDec(f_RetainerBalance)
  End Function


End Class
