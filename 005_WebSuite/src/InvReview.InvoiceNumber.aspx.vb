' Saves edits from the selected row of the invoice review grid and saves or restores the page's
' filter settings. fp_UpdateInvNo finds the row's cached DataRow in the session table "dtIR" and
' checks the edit. It then writes print and email dates, the project PO, the late-fee amount and
' the custom fields. If the invoice number changed, it checks for payments and duplicates, renames
' the invoice in TransactionTable and LinkedFiles, updates the cached row and reloads the grid. On
' the settings side, ff_GetSettingsPattern encodes each checkbox and list box pair into one
' comma-separated string per user, and gp_SetFilterSettings with fp_GridSelectSavedRows decodes
' the pipe-separated index lists back into list selections.
Imports System.Drawing
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Partial Public Class InvReview : Inherits BasePage

#Region " Update Invoice Number "

    ''' <summary>
    ''' Secondary fields are saved before the invoice-number comparison, so they are kept even when
    ''' the number is unchanged. Each rejection shows an alert, puts the stored Inv# back into the
    ''' text box and exits.
    ''' </summary>
    Private Sub fp_UpdateInvNo()
        Dim ldr() As DataRow = Nothing
        Dim ldt As DataTable
        Dim lstrInvNo As String = ""
        Dim lstrTemp As String = ""
        ldt = Session("dtIR")
        Dim lstrSQL As String = ""
        Dim lstrCheckPayID As String
        Dim lstrCheckDup As String
        Dim lstrSelectedTemplate As String = ""
        Dim lstrError As String = ""
        Try
            ' SelectedIndex is -1 when no row is selected, so this exits before any use of
            ' gridIR.Items.
            If (gridIR.SelectedIndex < 0) Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','Nothing selected.'); </script>")
                Exit Sub
            End If
            ' Cell 27 holds the row's "Row" key. Select filters the cached table by that key, and
            ' every later ldr(0) access needs at least one match.
            ldr = ldt.Select("Row=" & gridIR.Items(gridIR.SelectedIndex).Cells(27).Text)
            ' The edited number is read through the template text box found by its generated
            ' control ID.
            lstrInvNo = ff_GetTemplateCellValue(gridIR.SelectedIndex, "txtInvoiceNo").Trim

            ' lstrSelectedTemplate starts empty, so any non-empty session template path applies
            ' fp_changeTemplate to the row before validation.
            If (Session("InvTemplatePath") IsNot Nothing) AndAlso (Session("InvTemplatePath") <> "") Then
                If lstrSelectedTemplate <> Session("InvTemplatePath").ToString Then
                    lstrSelectedTemplate = Session("InvTemplatePath")
                    fp_changeTemplate(lstrSelectedTemplate, CInt(gridIR.Items(gridIR.SelectedIndex).Cells(27).Text), gridIR.Items(gridIR.SelectedIndex), ldr)
                End If
            End If
            ''Check if needs to allow editing of posted invoice
            If (Session("AllowEditingOfPostedInvoice") = False) And Not (ldr(0).Item("TransactionInvSendBill").ToString = "Y") Then

                ' This branch runs when editing of posted invoices is off and the row's
                ' TransactionInvSendBill is anything other than "Y".
                Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','You can not change a posted invoice.'); </script>")
                fp_SetTemplateCellValue(gridIR.SelectedIndex, "txtInvoiceNo", ldr(0).Item("Inv#"))
                Exit Sub
            End If
            If lstrInvNo = "" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','Invoice number cannot be blank.'); </script>")
                fp_SetTemplateCellValue(gridIR.SelectedIndex, "txtInvoiceNo", ldr(0).Item("Inv#"))
                Exit Sub
            End If

            ''Check whether invoice printed or showing latest print date
            If ldr(0).Item("LastPrintedOn") <> DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtPrintedOn"), TextBox).Text.Trim Then

                ' The date is written only when the text box differs from the cached LastPrintedOn
                ' and is not empty once "&nbsp;" is removed. Text that cannot be converted to Date
                ' throws and ends in the Catch.
                lstrSQL = "UPDATE TransactionTable "
                If DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtPrintedOn"), TextBox).Text.Replace("&nbsp;", "") <> "" Then
                    ' MakeUSDATE and gf_AppendSQLInsertString build the date literal for the
                    ' provider stored in session "gs_DataProvider".
                    lstrSQL = lstrSQL & " SET TransactionTable.LastPrintedOn = " & gf_AppendSQLInsertString(MakeUSDATE(CType(DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtPrintedOn"), TextBox).Text, Date), False), "DATE", Session("gs_DataProvider"))
                    lstrSQL = lstrSQL & " WHERE TransactionTable.TransactionID = " & gf_AppendSQLInsertString(ldr(0).Item("TransactionID").ToString, "GUID", Session("gs_DataProvider")) & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), lstrSQL)
                End If
            End If
            ' LastEmailedOn follows the same pattern. Both date updates target one TransactionID,
            ' not every row sharing the invoice number.
            If ldr(0).Item("LastEmailedOn") <> DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtEmailedOn"), TextBox).Text.Trim Then
                If DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtEmailedOn"), TextBox).Text.Replace("&nbsp;", "") <> "" Then
                    lstrSQL = "UPDATE TransactionTable "
                    lstrSQL = lstrSQL & " SET TransactionTable.LastEmailedOn = " & gf_AppendSQLInsertString(MakeUSDATE(CType(DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtEmailedOn"), TextBox).Text, Date), False), "DATE", Session("gs_DataProvider"))
                    lstrSQL = lstrSQL & " WHERE TransactionTable.TransactionID = " & gf_AppendSQLInsertString(ldr(0).Item("TransactionID").ToString, "GUID", Session("gs_DataProvider")) & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), lstrSQL)
                End If
            End If

            ' Process any Project PO number change
            fp_UpdateLateFeeAmountAndProjectPoNum(ldr)

            If ldr(0).Item("Inv#") = lstrInvNo Then
                fp_DateBatchChange(CType(DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceDate"), TextBox).Text, Date), CInt(gridIR.Items(gridIR.SelectedIndex).Cells(27).Text), gridIR.Items(gridIR.SelectedIndex), ldr)
            End If
            ' Update custom fields
            fp_UpdateCustomFields(ldr(0).Item("Inv#").ToString, gridIR)
            ' An unchanged number ends the method here, after dates, PO, late fee and custom
            ' fields have been saved.
            If ldr(0).Item("Inv#") = lstrInvNo Then
                ldr = Nothing
                ldt.Dispose()
                Exit Sub
            End If
            lstrTemp = ldr(0).Item("TransactionID")

            'Make sure the current invoice has no pay item which is created to balance out an invoice already entered
            lstrSQL = "SELECT TransactionTable.TransactionID FROM TransactionTable "
            ' Any transaction under the old invoice number with a non-null PayID blocks the
            ' rename. An empty scalar result means no such row was found.
            lstrSQL = lstrSQL & " WHERE ((TransactionTable.PayID Is Not Null) "
            lstrSQL = lstrSQL & " AND (TransactionTable.TransactionInvNum = '" & ldr(0).Item("Inv#").ToString.Replace("'", "''") & "'));"
            lstrCheckPayID = gf_ExecuteQueryScalar(lstrSQL, Session("cnGlobal"))
            If lstrCheckPayID <> "" Then
                lstrError = "Invoice #:" & ldr(0).Item("Inv#") & " can not be changed because there are payment(s) "
                lstrError = lstrError & "associated with this invoice."
                Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','" & HttpUtility.JavaScriptStringEncode(lstrError) & "'); </script>")
                fp_SetTemplateCellValue(gridIR.SelectedIndex, "txtInvoiceNo", ldr(0).Item("Inv#"))
                Exit Sub
            End If

            ' In draft mode the number is wrapped in angle brackets: "1042" and "<1042" both
            ' become "<1042>". This happens before the duplicate check so the check uses the
            ' stored form.
            If chkDraftInv.Checked() Then
                If Left(lstrInvNo, 1) <> "<" Then lstrInvNo = "<" & lstrInvNo
                If Right(lstrInvNo, 1) <> ">" Then lstrInvNo = lstrInvNo & ">"
            End If

            ' Any count other than "0" rejects the rename. Because "<1042>" and "1042" are
            ' different strings, a draft number does not collide with the same posted number.
            lstrSQL = "SELECT COUNT(*) FROM TransactionTable "
            lstrSQL = lstrSQL & " WHERE (TransactionTable.TransactionInvNum = '" & lstrInvNo.Replace("'", "''") & "');"
            lstrCheckDup = gf_ExecuteQueryScalar(lstrSQL, Session("cnGlobal"))
            If lstrCheckDup <> "0" Then
                lstrError = "Invoice #:" & ldr(0).Item("Inv#") & " can not be changed because the new invoice number "
                lstrError = lstrError & Trim(lstrInvNo) & " you are trying to assign is already in use."
                Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','" & HttpUtility.JavaScriptStringEncode(lstrError) & "'); </script>")
                fp_SetTemplateCellValue(gridIR.SelectedIndex, "txtInvoiceNo", ldr(0).Item("Inv#"))
                Exit Sub
            End If
            ' The WHERE matches the old invoice number, so every transaction row of the invoice is
            ' renumbered together. ReferenceNum and RFNumber are derived from the new number.
            lstrSQL = "UPDATE TransactionTable "
            lstrSQL = lstrSQL & " SET TransactionTable.TransactionInvNum = '" & lstrInvNo.Trim.Replace("'", "''") & "' "
            lstrSQL = lstrSQL & ", TransactionTable.ReferenceNum = '" & gf_GETReferenceNum(lstrInvNo.Trim) & "' "
            lstrSQL = lstrSQL & ", TransactionTable.RFNumber = '" & gf_GetRFNumber(lstrInvNo.Trim) & "' "
            lstrSQL = lstrSQL & " WHERE TransactionTable.TransactionInvNum = '" & ldr(0).Item("Inv#").ToString.Replace("'", "''") & "';"

            gf_ExecuteQuery(Session("cnGlobal"), lstrSQL)

            ''Update Attachments
            fp_UpdateAttachmentToNewInv(CStr(ldr(0).Item("Inv#")), lstrInvNo)

            ' The cached row is changed only after the attachment move, which still reads the old
            ' Inv# from it.
            ldr(0).BeginEdit()
            ldr(0).Item("Inv#") = Trim(lstrInvNo)
            ldr(0).EndEdit()

            ' Writing the table back keeps the session cache in step with the database rename.
            Session("dtIR") = ldt
            ''Update date on grid too
            fp_DateBatchChange(CType(DirectCast(gridIR.Items(gridIR.SelectedIndex).FindControl("txtInvoiceDate"), TextBox).Text, Date), CInt(gridIR.Items(gridIR.SelectedIndex).Cells(27).Text), gridIR.Items(gridIR.SelectedIndex), ldr)

            ' Reloading the invoices and the invoice combos makes the new number appear in both
            ' the grid and the filter lists.
            fp_RetrieveInvoices(False)
            fp_FillInvoiceCombos(chkDraftInv.Checked)
            Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','Invoice number was changed successfully!'); </script>")

        Catch ex As Exception
            ' Database writes that already ran before an exception stay in place. Only the message
            ' reports the failure.
            Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','" & HttpUtility.JavaScriptStringEncode("The invoice could not be updated: " & ex.Message) & "'); </script>")
        Finally
            ldt.Dispose()
            ldr = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Re-points attachments whose LinkedRecordID matches the old invoice number to the new one.
    ''' gf_GetFileLinkedRecordIDFormat returns the whole SQL literal, so no quotes are added here.
    ''' </summary>
    Private Sub fp_UpdateAttachmentToNewInv(ByVal oldInvNo As String, ByVal newInvNo As String)
        ''Update Attachments
        Dim lstrQuery As String

        lstrQuery = "UPDATE LinkedFiles "
        lstrQuery += " SET LinkedRecordID=" & gf_GetFileLinkedRecordIDFormat(FileAttachmentEntryType.Invoice, newInvNo) & " "
        lstrQuery += " WHERE LinkedRecordID=" & gf_GetFileLinkedRecordIDFormat(FileAttachmentEntryType.Invoice, oldInvNo) & ";"
        gf_ExecuteQuery(Session("cnGlobal"), lstrQuery)

    End Sub

    ''' <summary>
    ''' Writes Other1 to Other5 from the selected row to every transaction with the given invoice
    ''' number. objCustomUIIR is created on first use, and nothing is written if
    ''' ValidateOtherFieldsForTypes rejects the page. It is called with the old number, before any
    ''' rename.
    ''' </summary>
    Private Sub fp_UpdateCustomFields(ByVal pInvNo As String, ByVal pgrid As DataGrid)
        Dim strSQL As String = ""
        If objCustomUIIR Is Nothing Then
            objCustomUIIR = New clsCustomFields
        End If
        If Not objCustomUIIR.ValidateOtherFieldsForTypes(Page) Then Exit Sub
        strSQL = "UPDATE TransactionTable "
        strSQL += " SET TransactionTable.Other1 = '" & CType(pgrid.Items(pgrid.SelectedIndex).FindControl("txtOther1"), TextBox).Text.Trim.Replace("'", "''") & "' "
        strSQL += ", TransactionTable.Other2 = '" & CType(pgrid.Items(pgrid.SelectedIndex).FindControl("txtOther2"), TextBox).Text.Trim.Replace("'", "''") & "' "
        strSQL += ", TransactionTable.Other3 = '" & CType(pgrid.Items(pgrid.SelectedIndex).FindControl("txtOther3"), TextBox).Text.Trim.Replace("'", "''") & "' "
        strSQL += ", TransactionTable.Other4 = '" & CType(pgrid.Items(pgrid.SelectedIndex).FindControl("txtOther4"), TextBox).Text.Trim.Replace("'", "''") & "' "
        strSQL += ", TransactionTable.Other5 = '" & CType(pgrid.Items(pgrid.SelectedIndex).FindControl("txtOther5"), TextBox).Text.Trim.Replace("'", "''") & "' "
        strSQL += " WHERE TransactionTable.TransactionInvNum = '" & pInvNo.Replace("'", "''") & "';"
        gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
    End Sub

    ''' <summary>
    ''' Any exception here is caught and ignored, so fp_UpdateInvNo goes on with its later steps
    ''' even if these updates fail.
    ''' </summary>
    Private Sub fp_UpdateLateFeeAmountAndProjectPoNum(ByVal ldr() As DataRow)
        Dim strSQL, lstrProjPo, lstrUpdateAmt As String
        Try

            lstrProjPo = ""
            ' Appending "" turns a DBNull ProjectPO into an empty string, so a null PO compares
            ' equal to an empty text box.
            If CStr(ldr(0).Item("ProjectPO") & "") <> CType(gridIR.Items(gridIR.SelectedIndex).FindControl("txtProjectPONumber"), TextBox).Text.Trim Then
                lstrProjPo = "UPDATE TransactionTable SET "
                If CType(gridIR.Items(gridIR.SelectedIndex).Cells(1).FindControl("txtProjectPONumber"), TextBox).Text.Replace("&nbsp;", "") <> "" Then
                    lstrProjPo = lstrProjPo & "ProjectPO='" & CType(gridIR.Items(gridIR.SelectedIndex).Cells(1).FindControl("txtProjectPONumber"), TextBox).Text.Replace("&nbsp;", "").Replace("'", "''") & "' "
                Else
                    lstrProjPo = lstrProjPo & "ProjectPO=''"
                End If

                lstrProjPo = lstrProjPo & " WHERE TransactionTable.TransactionID = " & gf_AppendSQLInsertString(ldr(0).Item("TransactionID").ToString, "GUID", Session("gs_DataProvider")) & ";"
                gf_ExecuteQueryScalar(lstrProjPo, Session("cnGlobal"))
            End If

            ' The net amount text is converted by gf_ConvertNumToUSDecimal after "&nbsp;" is
            ' removed.
            lstrUpdateAmt = gf_ConvertNumToUSDecimal(CType(gridIR.Items(gridIR.SelectedIndex).Cells(1).FindControl("txtEditNetAmnt"), TextBox).Text.Replace("&nbsp;", ""))


            ' Nothing or an empty string becomes 0. For example, a blank box writes 0, "abc" and
            ' "-5" become 0 through the next check, and "12.50" is kept.
            If IsNothing(lstrUpdateAmt) Or lstrUpdateAmt = "" Then lstrUpdateAmt = 0

            ' always set to zero when it's not a number or less than zero (< 0) 
            If Not IsNumeric(lstrUpdateAmt) OrElse Val(lstrUpdateAmt) < 0 Then
                ' Non-numeric or negative input becomes 0, which the guard below writes.
                lstrUpdateAmt = 0
            End If

            ''set Amount : Net bill to 0 in case the user blanked out the amount on a Late Fee Invoice in Draft, don't set otherwise
            strSQL = "UPDATE TransactionTable SET TransactionTable.TransactionInvBillAmt=" & lstrUpdateAmt & " "
            strSQL = strSQL & " WHERE TransactionTable.isLateFeeInvoice <> 0 and TransactionTable.TransactionID = " & gf_AppendSQLInsertString(ldr(0).Item("TransactionID").ToString, "GUID", Session("gs_DataProvider")) & ";"

            ' The amount is written only when the ViewState option is on, the row is a late-fee
            ' invoice, and TransactionInvSendBill is not "B". The WHERE
            ' clause repeats the late-fee condition on the database side.
            If ViewState("AllowEditNetBillAmountOnLateFee_IR") = True AndAlso _
                    ldr(0).Item("isLateFeeInvoice") & "" <> "0" AndAlso _
                    ldr(0).Item("TransactionInvSendBill") & "" <> "B" Then
                ' The update runs only when all three guards hold; otherwise the built statement
                ' is discarded.
                gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the DataGrid's naming ID by adding 3 to the row index and padding below 10 to two
    ''' digits. Row 0 gives "gridIR$ctl03$...", row 6 gives "ctl09" and row 7 gives "ctl10". It
    ''' returns an empty string when no control is found.
    ''' </summary>
    Private Function ff_GetTemplateCellValue(ByVal rowID As Integer, ByVal controlName As String) As String
        Dim txtBox As TextBox


        If rowID < 7 Then
            txtBox = FindControl("gridIR$ctl0" & (rowID + 3) & "$" & controlName)
        Else
            txtBox = FindControl("gridIR$ctl" & (rowID + 3) & "$" & controlName)
        End If

        If Not (txtBox Is Nothing) Then Return txtBox.Text.Trim
        Return String.Empty
    End Function

#End Region

#Region " Load/Save Settings "

    ''' <summary>
    ''' Restores one filter: the checkbox state, the saved list selections and a summary in the text
    ''' box.
    ''' </summary>
    Public Sub gp_SetFilterSettings(ByRef chk As CheckBox, ByRef lstBox As ListBox, ByRef txtBox As TextBox, _
                               ByVal chkVal As Boolean, ByVal lBoxSel As String, Optional ByVal SingleCol As Boolean = False)
        Dim item As Short
        Dim cntr As Integer = 0
        Dim myIndex As Integer
        chk.Checked = chkVal

        'Select any previously selected items into the appropriate list boxes
        fp_GridSelectSavedRows(lstBox, lBoxSel)

        'Fill the appropriate text box with determined values
        For item = 0 To lstBox.Items.Count - 1
            If lstBox.Items(item).Selected Then
                cntr = cntr + 1
                myIndex = item
            End If
        Next item
        ' Two or more selections show a count, such as "3 Items Selected". One selection shows its
        ' text; for multi-column lists only the part before "|. " is shown, so "ACME|. Acme Corp"
        ' gives "ACME".
        If cntr > 1 Then
            txtBox.Text = cntr & " Items Selected"
        ElseIf (cntr = 1 And Not SingleCol) Then
            txtBox.Text = lstBox.Items(myIndex).Text.Substring(0, lstBox.Items(myIndex).Text.IndexOf("|. "))
        ElseIf (cntr = 1 And SingleCol) Then
            txtBox.Text = lstBox.Items(myIndex).Text
        Else
            txtBox.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' MyList holds list indexes separated by "|", such as "0|4". An empty string selects nothing.
    ''' </summary>
    Friend Sub fp_GridSelectSavedRows(ByRef lstBox As ListBox, ByVal MyList As String)
        If MyList = "" Then Exit Sub
        ' Non-numeric or out-of-range entries are skipped by On Error Resume Next, so the
        ' remaining indexes are still selected.
        On Error Resume Next
        Dim item As Short
        Dim tmpstr() As String
        tmpstr = Split(MyList, "|")
        For item = 0 To tmpstr.Length - 1
            lstBox.Items(CInt(tmpstr(item))).Selected() = True
        Next item
    End Sub

    ''' <summary>
    ''' Loads the saved rows-per-page index for the user, keyed by the upper-cased user ID.
    ''' </summary>
    private Sub fp_GetIRSettings()
        ddRows.SelectedIndex = gf_GetSettings(Session("cnGlobal"), "NUMBER_OF_ROWS_IR", _
            ddRows.SelectedIndex, True, Session("gs_UserID").ToUpper, False)
    End Sub

    ''' <summary>
    ''' Field order is positional, so whatever reads "IR_DisplaySettings" depends on this sequence.
    ''' Each list filter adds two comma-separated fields.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim lstrSettings As String
        Dim pstrP_ID As String
        pstrP_ID = Session("gs_UserID").ToUpper
        Try
            lstrSettings = ff_GetSettingsPattern(chkInv, lbInvNo)
            lstrSettings = lstrSettings & "," & ff_GetSettingsPattern(chkProj, lbProject)
            lstrSettings = lstrSettings & "," & ff_GetSettingsPattern(chkClient, lbClient)
            lstrSettings = lstrSettings & "," & ff_GetSettingsPattern(chkCG, lbCG)
            lstrSettings = lstrSettings & "," & ff_GetSettingsPattern(chkPG, lbPG)
            lstrSettings = lstrSettings & "," & ff_GetSettingsPattern(chkPM, lbPM)

            lstrSettings = lstrSettings & "," & txtDateFrom.Text
            lstrSettings = lstrSettings & "," & txtDateTo.Text
            ' CInt(True) is -1 in Visual Basic, so checked boxes are stored as -1 and unchecked
            ' boxes as 0.
            lstrSettings = lstrSettings & "," & CStr(CInt(chkISC.Checked))
            lstrSettings = lstrSettings & "," & CStr(CInt(chkISO.Checked))
            lstrSettings = lstrSettings & "," & CStr(CInt(chkUnprinted.Checked))
            lstrSettings = lstrSettings & "," & CStr(CInt(chkPrinted.Checked))
            lstrSettings = lstrSettings & "," & CStr(CInt(chkDraftInv.Checked))
            lstrSettings = lstrSettings & "," & txtLateFeeDate.Text
            lstrSettings = lstrSettings & "," & CStr(CInt(chkLateFee.Checked))
            lstrSettings = lstrSettings & "," & ff_GetSettingsPattern(chkPM, lbPM)

            lstrSettings = lstrSettings & "," & CStr(CInt(chkFilters.Checked))
            lstrSettings = lstrSettings & "," & CStr(CInt(chkDated.Checked))
            lstrSettings = lstrSettings & "," & txtInvNo.Text
            lstrSettings = lstrSettings & "," & txtProj.Text
            lstrSettings = lstrSettings & "," & txtClient.Text
            lstrSettings = lstrSettings & "," & txtPM.Text
            lstrSettings = lstrSettings & "," & txtPG.Text
            lstrSettings = lstrSettings & "," & txtCG.Text

            ' The string is stored per user. Any failure while building or writing it is caught
            ' and ignored.
            gf_WriteSettings(Session("cnGlobal"), "IR_DisplaySettings", lstrSettings, True, pstrP_ID, False)
        Catch
            'Problem in stored settings
        End Try
    End Sub

    ''' <summary>
    ''' Returns the checkbox flag, then the selected indexes joined by "|". A checked box with items
    ''' 0 and 2 selected gives "-1,0|2". With no selection it returns "0,N" whatever the checkbox
    ''' state.
    ''' </summary>
    Private Function ff_GetSettingsPattern(ByRef chk As CheckBox, ByRef lstBox As ListBox) As String
        Dim lblnFound As Boolean = False
        Dim lstrPattern As String = CStr(CInt(chk.Checked))
        Dim item As Short
        For item = 0 To lstBox.Items.Count - 1
            If lstBox.Items(item).Selected Then
                If Not lblnFound Then lstrPattern += ","
                lstrPattern = lstrPattern & item.ToString & "|"
                lblnFound = True
            End If
        Next item
        ' The trailing "|" left by the loop is removed here.
        If lblnFound Then Return lstrPattern.Substring(0, lstrPattern.Length - 1)
        Return "0,N"
    End Function


#End Region

End Class
