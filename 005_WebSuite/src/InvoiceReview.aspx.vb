' Reverses or voids posted invoices and posts checked invoices from an invoice review grid.
' ff_Reverse blocks any invoice that has a payment. It then builds SQL filters for a single or
' joint invoice and, when voiding, archives the rows. Next it deletes the transaction rows, frees
' linked billing, expense and time records, and renames journal links before rolling back the
' invoice counter. fp_MarkPrinted marks final invoices as billed, or gives drafts a final number
' and relinks their files and workflow. It then sends the transaction IDs to AR in batches and
' reloads the grid. Both methods share the session connection, the session's data provider name
' and the Session("dtIR") table behind the grid, and they quote every literal through ff_SqlText.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlTextWriter
Imports System.Drawing
Imports System.Web.UI.DataVisualization
Imports System.Web.UI.DataVisualization.Charting
Imports System.Exception

Partial Public Class InvReview
    Inherits BasePage


#Region "Variable Declaration"
#End Region


#Region "function defination"

#Region "Reverse or Void - Invoice Update Routine"

    ''' <summary>
    ''' Returns True only when the whole sequence finishes. A found payment, a failed joint lookup,
    ''' a failed archive copy, an already-void selected row or any exception all leave the result
    ''' False. index picks the grid row whose void checkbox decides which table is cleared.
    ''' </summary>
    Private Function ff_Reverse(ByVal CheckPayment As Integer, ByVal InvNum As String, ByVal TransactionID As String, ByVal Joint As Boolean, ByVal IsManualInv As Boolean, ByVal ProjectID As String, ByVal IsVoid As Boolean, Optional ByVal isLateFeeInvoice As Boolean = False, Optional ByVal index As Integer = 0) As Boolean
        Dim dr As IDataReader = Nothing
        Dim ls_Sql As String = String.Empty
        Dim dtLoc As DataTable
        Dim ls_filter As String = String.Empty
        Dim ls_invfilter As String = String.Empty

        Try
            ' Starting from False means every early Exit Function reports failure.
            ff_Reverse = False

            ls_Sql = "SELECT TransactionTable.PayID FROM TRansactionTable "

            ' With the SQL provider, PayID is converted to text before the empty-string test, so
            ' the comparison runs on text whatever the column type is.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                ls_Sql += " WHERE ((CONVERT(VARCHAR(40),TransactionTable.PayID) <> '') AND (TransactionTable.PayID Is Not Null) "
            Else
                ls_Sql += " WHERE ((TransactionTable.PayID <> '') AND (TransactionTable.PayID Is Not Null) "
            End If

            ' A match means at least one row of this invoice number carries a payment ID.
            ls_Sql += " AND (TransactionTable.TransactionInvNum = '" & ff_SqlText(InvNum.Trim) & "'));"


            'Do Not allow to make reverse/void Invoice if Payment Exist
            Dim lb_Payment As Boolean = False
            Try
                dr = gf_ExecuteReader(ls_Sql, Session("cnGlobal"))
                If dr.Read Then
                    ' Each blocked invoice number is appended with a literal \n separator, the
                    ' same two-character separator the alert text in fp_MarkPrinted uses.
                    ViewState("IR_paymentMsg") += InvNum.Trim + "\n"
                    lb_Payment = True
                End If
            Catch ex As Exception
                ' A failed lookup is logged and treated as a payment, so the reversal stops.
                gp_LogExceptionHandler(ex, False, "")
                lb_Payment = True
            Finally
                gp_CloseReader(dr)
            End Try

            If lb_Payment Then
                ff_Reverse = False
                Exit Function
            End If

            Dim lsTransID As String = ""

            Dim lbUsedWUD As Boolean = False
            ' A single invoice is filtered by its one TransactionID. ls_invfilter has no table
            ' prefix because it is reused against ManInvDetail, BillingScheduleDetail, ExpenseLog
            ' and TimeEntry. ls_filter carries the TransactionTable prefix for the delete.
            If Joint = False Then
                ls_invfilter = " (TransactionID = '{" & ff_SqlText(TransactionID.Trim) & "}')"
                ls_filter = " WHERE (TransactionTable.TransactionID = '{" & ff_SqlText(TransactionID.Trim) & "}') "

                lsTransID = TransactionID.Trim
                lsTransID = lsTransID.Replace("{", "").Replace("}", "")

                Dim lsUsedWUD As String
                ' The GUID literal differs by provider: the SQL provider takes a braced string,
                ' and the other provider takes the {guid {...}} form. New Guid throws when
                ' TransactionID is not a GUID, and the outer Catch then returns False.
                If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                    lsUsedWUD = "SELECT UsedWUD FROM TransactionTable WHERE TransactionID = '{" + ff_SqlText(TransactionID.Trim) + "}';"
                Else
                    lsUsedWUD = "SELECT UsedWUD FROM TransactionTable WHERE TransactionID = {guid {" + New Guid(TransactionID.Trim).ToString("D") + "}};"
                End If

                lsUsedWUD = gf_ExecuteQueryScalar(lsUsedWUD, Session("cnGlobal"))

                ' An empty scalar leaves lbUsedWUD False. Otherwise CBool reads the returned text,
                ' such as "True" or "1".
                If Not lsUsedWUD = "" Then
                    lbUsedWUD = CBool(lsUsedWUD)
                End If
            ElseIf Joint = True Then
                ' A joint invoice spans several transaction rows that share one invoice number, so
                ' the filter becomes an OR chain. For rows A and B it reads (TransactionID =
                ' '{A}') OR (TransactionID = '{B}'). lbUsedWUD becomes True if any row has UsedWUD
                ' set.
                ls_Sql = "SELECT TransactionTable.TransactionID, UsedWUD FROM TransactionTable WHERE TransactionInvNum = '" + ff_SqlText(InvNum.Trim) + "';"

                Try
                    dr = gf_ExecuteReader(ls_Sql, Session("cnGlobal"))
                    While dr.Read
                        If ls_invfilter <> "" Then ls_invfilter = ls_invfilter & " OR "
                        ls_invfilter = ls_invfilter & "(TransactionID = '{" & ff_SqlText(dr("TransactionID").ToString) & "}')"
                        If Not lbUsedWUD Then
                            If Not IsDBNull(dr("UsedWUD")) Then
                                lbUsedWUD = CBool(dr("UsedWUD"))
                            End If
                        End If
                    End While
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                    ' Leaving here returns False, and nothing has been changed yet.
                    Exit Function
                Finally
                    gp_CloseReader(dr)
                End Try
                ' The joint delete filter touches only rows whose PayID is Null.
                ls_filter = " WHERE (TransactionTable.TransactionInvNum = '" + ff_SqlText(Trim(InvNum)) + "' "
                ls_filter += " AND (TransactionTable.PayID is Null))"
            End If

            ' Voiding reads the void checkbox of the selected grid row. An invoice already marked
            ' void stops here with False. Otherwise its rows are copied to TransactionArchive and
            ' stamped with LastUpdated before anything is deleted. The date is an ISO string for
            ' SQL and a decimal date for the other provider.
            If IsVoid Then

                Dim lbIsVoid As Boolean = CType(gridIR.SelectedItem.FindControl("chkIsVoid"), CheckBox).Checked
                If Not lbIsVoid Then
                    ' If the copy fails, the function stops before the delete, so the rows remain
                    ' in TransactionTable.
                    If Not ff_CopyInvoice(ls_filter) Then Exit Function
                    If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        gf_ExecuteQuery(Session("cnGlobal"), "UPDATE TransactionArchive SET LastUpdated='" & mdlGProc.gf_ConvertDateToISOFormat(Date.UtcNow) & "' WHERE TransactionInvNum = '" & ff_SqlText(InvNum.Trim) & "';")
                    Else
                        gf_ExecuteQuery(Session("cnGlobal"), "UPDATE TransactionArchive SET LastUpdated=" & gf_GetDecimalDate(Date.UtcNow) & " WHERE TransactionInvNum = '" & ff_SqlText(InvNum.Trim) & "';")
                    End If
                Else
                    Exit Function
                End If
            End If
            ' One filter serves both tables, because a plain text replace can retarget the whole
            ' statement.
            ls_Sql = "DELETE FROM TransactionTable "
            ls_Sql = ls_Sql & ls_filter & ";"

            ' A row marked void lives in TransactionArchive. Replace swaps every occurrence of the
            ' table name, including the prefix inside the filter, so "DELETE FROM TransactionTable
            ' WHERE (TransactionTable.TransactionID = ...)" becomes a delete on
            ' TransactionArchive. This branch frees no time, expense or schedule records.
            If CType(gridIR.Items(index).FindControl("chkIsVoid"), CheckBox).Checked Then
                ls_Sql = ls_Sql.Replace("TransactionTable", "TransactionArchive")
                gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                If IsManualInv = True Then
                    ls_Sql = "DELETE FROM ManInvDetail " & " WHERE " & ls_invfilter & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                End If


                ' Change history records "Joint" plus the invoice number for joint invoices, or
                ' the transaction ID twice otherwise.
                If Joint Then 'btn_ChangeID is disabled for archived invoice and added as part of TKT-4995.
                    gp_ChangeIDHistoryAddRecord(1, "TransactionArchive", "Joint", InvNum, Session("gs_Userid"))
                Else
                    gp_ChangeIDHistoryAddRecord(1, "TransactionArchive", TransactionID.Trim, TransactionID.Trim, Session("gs_Userid"))
                End If
            Else
                ' The joint transaction IDs are read before the delete, because the AR detail
                ' cleanup below needs rows that the delete removes. dtLoc is filled and read only
                ' when Joint is True.
                If Joint Then
                    Dim ls_ARSql As String = "SELECT TransactionID FROM TransactionTable WHERE TransactionInvNum ='" & ff_SqlText(InvNum) & "' AND PayID IS NULL;"
                    dtLoc = gf_GetDataTable2(Session("cnGlobal"), ls_ARSql, True)
                End If
                gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                If Joint Then
                    If dtLoc.Rows.Count > 0 Then
                        Dim dr_AR As DataRow
                        For Each dr_AR In dtLoc.Rows
                            mdlAP.gp_DeleteARTransactionDetail(Convert.ToString(dr_AR("TransactionID")))
                        Next
                    End If
                    gp_ChangeIDHistoryAddRecord(1, "TransactionTable", "Joint", InvNum, Session("gs_Userid"))
                Else
                    mdlAP.gp_DeleteARTransactionDetail(TransactionID)
                    gp_ChangeIDHistoryAddRecord(1, "TransactionTable", TransactionID.Trim, TransactionID.Trim, Session("gs_Userid"))
                End If
                If IsManualInv = True Then
                    ls_Sql = "DELETE FROM ManInvDetail " & " WHERE " & ls_invfilter & ";"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                End If
                ' Recurring schedules for the transaction are removed unless the session flag
                ' IsVoidInv is True.
                If Session("IsVoidInv") = False Then
                    ls_Sql = "DELETE FROM RecurringSchedules WHERE TransactionID="
                    If Session("gs_DataProvider").ToString.Trim.ToUpper = "SQL" Then
                        ls_Sql = ls_Sql & "'{" & ff_SqlText(TransactionID.Trim) & "}';"
                    Else
                        ls_Sql = ls_Sql & "{guid {" & New Guid(TransactionID.Trim).ToString("D") & "}};"
                    End If
                    gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                End If
                ' Regular invoices release their billing schedule lines by clearing TransactionID
                ' and BSDStatus, so those lines can be invoiced again. Late-fee invoices leave
                ' them as they are.
                If Not isLateFeeInvoice Then
                    ls_Sql = "UPDATE BillingScheduleDetail "
                    ls_Sql = ls_Sql + " SET TransactionID = Null, BSDStatus = Null "
                    ls_Sql = ls_Sql + " WHERE (" & ls_invfilter & ");"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                End If
                If Not isLateFeeInvoice Then 'Ticket: 32364 we need to reverse the expense only for Regular invoices not for Late fee invoices.
                    ls_Sql = "UPDATE ExpenseLog "
                    ls_Sql = ls_Sql + " SET ELBilled = 'N', TransactionID = Null "
                    ls_Sql = ls_Sql + " WHERE (" & ls_invfilter & ");"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                End If
                If Not isLateFeeInvoice Then
                    ls_Sql = "UPDATE TimeEntry "
                    ls_Sql = ls_Sql + " SET TEBillStatus = 'N', TransactionID = NULL "
                    ' With the FRMINVREV_REVERSE_WUD setting on (default "0") and no transaction
                    ' row having UsedWUD set, the freed time entries also get WUD=1.
                    If gf_GetSettings(Session("cnGlobal"), "FRMINVREV_REVERSE_WUD", "0", False, "", False) And Not lbUsedWUD Then
                        ls_Sql = ls_Sql + ",WUD=1 "
                    End If
                    ls_Sql = ls_Sql + " WHERE (" & ls_invfilter & ");"
                    gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
                End If
            End If
            ' Journal entries linked to the invoice are relinked under a REV- prefix, so LinkID
            ' 'INV100' becomes 'REV-INV100'. This runs for void, reverse and archived rows alike.
            ls_Sql = "UPDATE ProjectJournal Set LinkID='REV-" & ff_SqlText(InvNum.Trim) & "' WHERE LinkID='" & ff_SqlText(InvNum) & "'"
            gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
            ' For a joint invoice, the ProjectID passed in is replaced by the project whose
            ' prefix, number and postfix, joined with nulls read as empty, equal the invoice
            ' number. For example, prefix "A-", number "105" and no postfix match "A-105". The SQL
            ' provider uses COALESCE, and the other provider uses IIF with the & operator.
            If Joint = True Then
                ls_Sql = "SELECT ProjectID FROM Project WHERE ("
                If Session("gs_DataProvider").ToString.Trim.ToUpper = "SQL" Then
                    ls_Sql &= "COALESCE(" & "InvPrefix" & ", '') + COALESCE(" & "InvNum" & ",'') + COALESCE(" & "InvPostFix" & ",'')"
                Else
                    ls_Sql &= "IIF(" & "InvPrefix" & " = NULL ,'',InvPrefix)" & " & IIF(" & "InvNum" & " = NULL ,'',InvNum)" & " & IIF(" & "InvPostFix" & " = NULL ,'',InvPostFix)"
                End If
                ls_Sql = ls_Sql + ")='" + ff_SqlText(InvNum) + "'"
                ProjectID = gf_ExecuteQueryScalar(ls_Sql, Session("cnGlobal"))
            End If
            'Update Invoice # (Ticket: 31273)

            Dim dtProject = gf_GetDataTable(Session("cnGlobal"), "SELECT UseCustomInvNum, InvPrefix, InvNum, InvPostFix FROM Project WHERE ProjectID='" & ff_SqlText(ProjectID) & "'", 0, 10, Session("MaximumRecords"), True)
            ' Only a reversal rolls a counter back. If the project uses custom numbering
            ' (UseCustomInvNum = -1) and this invoice is the project's latest number, that number
            ' drops by one. With prefix "P", InvNum "0042" and no postfix, invoice "P0042" writes
            ' InvNum back as "41". Otherwise, when the session's last global invoice number
            ' (braces removed) equals this invoice, it goes to gf_AutoIncrement with its True
            ' flag.
            If Not IsVoid Then
                If dtProject.Rows.Count > 0 AndAlso dtProject.Rows(0).Item("UseCustomInvNum") = -1 AndAlso InvNum.Trim = dtProject.Rows(0).Item("InvPrefix").ToString().Trim + dtProject.Rows(0).Item("InvNum").ToString().Trim + dtProject.Rows(0).Item("InvPostFix").ToString().Trim Then
                    gf_ExecuteQuery(Session("cnGlobal"), "UPDATE Project SET InvNum = '" & CLng(dtProject.Rows(0).Item("InvNum")) - 1 & "' WHERE ProjectID = '" & ff_SqlText(ProjectID.Trim) & "';")
                Else
                    'Update [PM]Global Invoice#   
                    Dim ls_globalInvNum As String = Replace(Replace(Session("LastInvNum").ToString, "{", ""), "}", "")
                    If ls_globalInvNum.ToUpper = InvNum.ToUpper Then
                        gf_AutoIncrement(Session, Session("LastInvNum"), "LastInvNum", True, "INV")
                    End If
                End If
            End If

            ff_Reverse = True

            ' The event log entry is written only after a successful reverse or void.
            WriteToEventLogFile(Session("gs_UserID").ToString, "Invoice Review", IIf(IsVoid, "Voided", "Reverse"), InvNum.Trim)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(dr)
        End Try
    End Function

    ''' <summary>
    ''' INSERT ... SELECT * depends on TransactionArchive having the same columns, in the same
    ''' order, as TransactionTable. Any exception returns False without logging, and that False
    ''' stops the caller's delete.
    ''' </summary>
    Private Function ff_CopyInvoice(ByVal ls_filter As String) As Boolean
        Try
            Dim ls_NewSQL As String = "Insert into TransactionArchive  SELECT * FROM TransactionTable " & ls_filter & ";"
            gf_ExecuteQuery(Session("cnGlobal"), ls_NewSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside SQL literals, so it's becomes it''s. Concatenating with
    ''' "" turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function ff_SqlText(ByVal value As String) As String
        Return (value & "").Replace("'", "''")
    End Function

#End Region

#End Region


#Region "other functions & procedure listing "

    ''' <summary>
    ''' Processes every checked grid row. pPreview also prints a preview of each draft as it
    ''' receives its final number.
    ''' </summary>
    Private Sub fp_MarkPrinted(Optional ByVal pPreview As Boolean = False)
        Dim lblnIsDraftInv As Boolean = False
        Dim lblnIsDraftJointInv As Boolean
        Dim lstrRow() As DataRow
        Dim ldtInv As DataTable

        ' A selected grid row is required even though processing follows the checkboxes.
        If gridIR.SelectedIndex < 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','Nothing selected.'); </script>")
            Return
        End If
        Dim lintIndex1 As Integer = 0

        ' The custom-field validator is created on first use. A failed validation ends the method
        ' before any update.
        If objCustomUIIR Is Nothing Then
            objCustomUIIR = New clsCustomFields()
        End If
        If Not objCustomUIIR.ValidateOtherFieldsForTypes(Me.Page) Then
            Exit Sub
        End If

        Dim lstr_ProjectJournal_sql As String = ""
        Dim lstrTransactionTable_sql As String = ""

        Dim lstrTransactionInvSendBillFlag As String = ""
        Dim lstrInvNum As String = ""
        Dim lclsTransactionID As String = ""
        Dim llngTransactionTableRecord As Short
        Dim lblnMarkAsNotPosted As Boolean = False

        ldtInv = Session("dtIR")
        Dim larrLstTransactionList As ArrayList
        larrLstTransactionList = New ArrayList()

        For lintIndex1 = 0 To gridIR.Items.Count - 1
            If CType(gridIR.Items(lintIndex1).FindControl("chkSelected"), CheckBox).Checked = True Then

                ' Cell 27 holds the Row key into Session("dtIR"), and the first matching row
                ' supplies the flag, number, transaction ID and joint marker.
                lstrRow = ldtInv.Select("Row=" & gridIR.Items(lintIndex1).Cells(27).Text)
                lstrTransactionInvSendBillFlag = lstrRow(0)("TransactionInvSendBill") & ""
                lstrInvNum = lstrRow(0)("Inv#") & ""
                lclsTransactionID = lstrRow(0)("TransactionID") & ""
                lblnIsDraftJointInv = lstrRow(0)("TransactionJointInv") & ""


                ' A draft invoice's number begins with "<".
                If lstrInvNum.Substring(0, 1) = "<" Then
                    lblnIsDraftInv = True
                Else
                    lblnIsDraftInv = False
                End If

                llngTransactionTableRecord = 0
                ' A final invoice gets send-bill flag 'B' and the five Other fields. The filter is
                ' its TransactionID, or for a joint invoice its number with unpaid rows only. Rows
                ' already flagged 'B' are not updated, and lblnMarkAsNotPosted records whether an
                ' update ran so the success message can be shown.
                If lblnIsDraftInv = False Then
                    If lblnIsDraftJointInv = False Then
                        lstr_ProjectJournal_sql = " WHERE (TransactionTable.TransactionID = '{" & ff_SqlText(lclsTransactionID) & "}') "

                    ElseIf lblnIsDraftJointInv = True Then

                        lstr_ProjectJournal_sql = " WHERE (TransactionTable.TransactionInvNum = '" + ff_SqlText(lstrInvNum.Trim) & "' "
                        lstr_ProjectJournal_sql += " AND (TransactionTable.PayID is Null)) "
                    End If

                    lstrTransactionTable_sql = "UPDATE TransactionTable "
                    lstrTransactionTable_sql += "SET TransactionTable.TransactionInvSendBillFlag = 'B' "
                    ' Text box values are quoted by doubling single quotes, the same way
                    ' ff_SqlText does it.
                    lstrTransactionTable_sql += ",TransactionTable.Other1='" + CType(gridIR.Items(lintIndex1).FindControl("txtOther1"), TextBox).Text.Trim.Replace("'", "''") + "'"
                    lstrTransactionTable_sql += ",TransactionTable.Other2='" + CType(gridIR.Items(lintIndex1).FindControl("txtOther2"), TextBox).Text.Trim.Replace("'", "''") + "'"
                    lstrTransactionTable_sql += ",TransactionTable.Other3='" + CType(gridIR.Items(lintIndex1).FindControl("txtOther3"), TextBox).Text.Trim.Replace("'", "''") + "'"
                    lstrTransactionTable_sql += ",TransactionTable.Other4='" + CType(gridIR.Items(lintIndex1).FindControl("txtOther4"), TextBox).Text.Trim.Replace("'", "''") + "'"
                    lstrTransactionTable_sql += ",TransactionTable.Other5='" + CType(gridIR.Items(lintIndex1).FindControl("txtOther5"), TextBox).Text.Trim.Replace("'", "''") + "'"

                    lstrTransactionTable_sql = lstrTransactionTable_sql + lstr_ProjectJournal_sql & ";"


                    If lstrTransactionInvSendBillFlag <> "B" Then
                        lblnMarkAsNotPosted = True
                        llngTransactionTableRecord = gf_ExecuteQuery(Session("cnGlobal"), lstrTransactionTable_sql)
                    Else
                        lblnMarkAsNotPosted = False
                    End If

                Else
                    ' The final number comes from cell 40 when ff_CanUseCustomDraftInvoiceNum
                    ' accepts it. Otherwise it is the project's next number from
                    ' ff_funGetNextInvNo with braces removed. Cell text is HTML-decoded before
                    ' use.
                    Dim lblnCustomDraftInvNum As Boolean = False
                    Dim lstrNewInvNum As String

                    'TKT-1924 Custom Draft Invoice# should be auto assigned.
                    If CType(gridIR.Items(lintIndex1).FindControl("chkSelected"), CheckBox).Checked = True AndAlso CType(gridIR.Items(lintIndex1).Cells(40), TableCell).Text <> "" Then
                        lstrNewInvNum = mdlGProc.gf_CleanedHTMLDecode(CType(gridIR.Items(lintIndex1).Cells(40), TableCell).Text)
                        If lstrNewInvNum <> "" Then
                            lblnCustomDraftInvNum = ff_CanUseCustomDraftInvoiceNum(lstrNewInvNum)
                        End If
                    End If

                    If lblnCustomDraftInvNum = False Then
                        lstrNewInvNum = ff_funGetNextInvNo(lstrRow(0)("Project ID"))
                        lstrNewInvNum = Replace(Replace(lstrNewInvNum, "{", ""), "}", "")
                    End If

                    ' The reference and RF numbers are derived from the new final number.
                    Dim lstrReferenceNum As String = mdlGProc.gf_GETReferenceNum(lstrNewInvNum) & ""
                    Dim lstrRFNumber As String = mdlGProc.gf_GetRFNumber(lstrNewInvNum) & ""

                    ' Every row sharing the draft number is renamed and has IsDraft cleared.
                    ' Unlike the final path, an Other field is written only when its text box is
                    ' not empty.
                    lstrTransactionTable_sql = "UPDATE TransactionTable SET TransactionInvNum = '" & ff_SqlText(lstrNewInvNum) & "', IsDraft = 0 " 'Ticket:29013
                    If CType(gridIR.Items(lintIndex1).FindControl("txtOther1"), TextBox).Text.Trim <> String.Empty Then
                        lstrTransactionTable_sql = lstrTransactionTable_sql & ",TransactionTable.Other1='" & CType(gridIR.Items(lintIndex1).FindControl("txtOther1"), TextBox).Text.Trim.Replace("'", "''") & "'"
                    End If
                    If CType(gridIR.Items(lintIndex1).FindControl("txtOther2"), TextBox).Text.Trim <> String.Empty Then
                        lstrTransactionTable_sql = lstrTransactionTable_sql & ",TransactionTable.Other2='" & CType(gridIR.Items(lintIndex1).FindControl("txtOther2"), TextBox).Text.Trim.Replace("'", "''") & "'"
                    End If
                    If CType(gridIR.Items(lintIndex1).FindControl("txtOther3"), TextBox).Text.Trim <> String.Empty Then
                        lstrTransactionTable_sql = lstrTransactionTable_sql & ",TransactionTable.Other3='" & CType(gridIR.Items(lintIndex1).FindControl("txtOther3"), TextBox).Text.Trim.Replace("'", "''") & "'"
                    End If
                    If CType(gridIR.Items(lintIndex1).FindControl("txtOther4"), TextBox).Text.Trim <> String.Empty Then
                        lstrTransactionTable_sql = lstrTransactionTable_sql & ",TransactionTable.Other4='" & CType(gridIR.Items(lintIndex1).FindControl("txtOther4"), TextBox).Text.Trim.Replace("'", "''") & "'"
                    End If
                    If CType(gridIR.Items(lintIndex1).FindControl("txtOther5"), TextBox).Text.Trim <> String.Empty Then
                        lstrTransactionTable_sql = lstrTransactionTable_sql & ",TransactionTable.Other5='" & CType(gridIR.Items(lintIndex1).FindControl("txtOther5"), TextBox).Text.Trim.Replace("'", "''") & "'"
                    End If
                    lstrTransactionTable_sql = lstrTransactionTable_sql & ",ReferenceNum='" & ff_SqlText(lstrReferenceNum) & "', RFNumber='" & ff_SqlText(lstrRFNumber) & "' WHERE "
                    lstrTransactionTable_sql = lstrTransactionTable_sql & "TransactionInvNum = '" & ff_SqlText(lstrInvNum) & "';"

                    llngTransactionTableRecord = gf_ExecuteQuery(Session("cnGlobal"), lstrTransactionTable_sql)

                    'update the linked files table to link to the Final Invoice Number
                    lstrTransactionTable_sql = "UPDATE LinkedFiles SET LinkedRecordID=" & gf_GetFileLinkedRecordIDFormat(mdlGProc.FileAttachmentEntryType.Invoice, lstrNewInvNum) & " "
                    lstrTransactionTable_sql += "WHERE LinkedRecordID=" & gf_GetFileLinkedRecordIDFormat(mdlGProc.FileAttachmentEntryType.Invoice, lstrInvNum) & "  AND EntryType = 9;"
                    gf_ExecuteQuery(Session("cnGlobal"), lstrTransactionTable_sql)

                    'update the Workflow table to link to the Final Invoice Number
                    lstrTransactionTable_sql = "UPDATE WorkFlow SET LinkedRecordID = '" & ff_SqlText(lstrNewInvNum) & "' "
                    lstrTransactionTable_sql = lstrTransactionTable_sql & "WHERE LinkedRecordID = '" & ff_SqlText(lstrInvNum) & "' AND EntryType = 9;"
                    gf_ExecuteQuery(Session("cnGlobal"), lstrTransactionTable_sql)

                    ' For a joint invoice, every unpaid transaction now under the new number is
                    ' queued for AR. That query finds rows only because the rename ran first. A
                    ' single invoice queues just its own TransactionID.
                    If String.Compare(lstrRow(0)("Project ID") & "", "JOINT INV", System.StringComparison.OrdinalIgnoreCase) = 0 Then
                        Dim ls_ARSql As String = "SELECT TransactionID FROM TransactionTable WHERE TransactionInvNum ='" & ff_SqlText(lstrNewInvNum) & "' AND PayID IS NULL;"
                        Dim dt As DataTable = gf_GetDataTable2(Session("cnGlobal"), ls_ARSql, True)
                        If dt.Rows.Count > 0 Then
                            Dim dr_AR As DataRow
                            For Each dr_AR In dt.Rows
                                larrLstTransactionList.Add(Convert.ToString(dr_AR("TransactionID")))
                            Next
                        End If
                    Else
                        larrLstTransactionList.Add(Convert.ToString(lstrRow(0)("TransactionID") & ""))
                    End If

                    ' The preview prints through fp_Print("PV") after the session is pointed at
                    ' the new number as a non-draft invoice.
                    If pPreview = True Then
                        fb_ProcessAndPrint = True
                        Session("IR_InvNum") = lstrNewInvNum
                        Session("IsDraftInvs") = False
                        ViewState("ViewAs") = "VIEWER"
                        fp_Print("PV")
                    End If

                End If

                ' Queued IDs go to AR in batches of 100. For 250 IDs, i takes 0, 100 and 200,
                ' sending ranges of 100, 100 and 50, and the batch list is cleared after each
                ' call. Final-invoice rows queue nothing, so the loop does not run for them.
                Dim arrLstTransactionList As ArrayList
                Dim arrCountInserted As Integer = 0


                arrLstTransactionList = New ArrayList()
                arrCountInserted = 100

                For i As Integer = 0 To larrLstTransactionList.Count - 1 Step arrCountInserted
                    If i + arrCountInserted < larrLstTransactionList.Count Then
                        arrLstTransactionList.InsertRange(0, larrLstTransactionList.GetRange(i, arrCountInserted))
                    Else
                        arrLstTransactionList.InsertRange(0, larrLstTransactionList.GetRange(i, larrLstTransactionList.Count - i))
                    End If
                    mdlAP.gp_InsertInvoicesIntoAR(String.Empty, False, arrLstTransactionList)
                    arrLstTransactionList.Clear()
                Next


                arrLstTransactionList.Clear()
                arrLstTransactionList = Nothing
                ' Clearing the queue limits each row's AR insert to that row's own IDs.
                larrLstTransactionList.Clear()

                ' The PDF is created only when rows were updated, the session is not in HOST mode
                ' and the hidden flag reads "true".
                If llngTransactionTableRecord > 0 AndAlso System.Web.HttpContext.Current.Session("Mode") & String.Empty <> "HOST" AndAlso Hdn_ConvertToPdfFlag.Value = "true" Then
                    fp_EmailInvoices_OrCreatePDF(True, "No Preview", "PDF")
                End If

                Dim StrMessage As String = String.Empty
                ' Backslashes in the export path are doubled, and \n is written literally, for the
                ' alert's script text. The alert appears only when lblnMarkAsNotPosted is True.
                If llngTransactionTableRecord > 0 Then
                    If lblnMarkAsNotPosted = True Then
                        StrMessage = "Selected Invoice(s) was successfully posted."
                    End If
                End If
                If System.Web.HttpContext.Current.Session("Mode") & String.Empty <> "HOST" Then
                    If Hdn_ConvertToPdfFlag.Value = "true" Then
                        Dim lsPath As String = mdlGProc.gf_GetReportExportsPhysicalFolderPath(False)
                        StrMessage = StrMessage & "\nPDF copy of your posted invoice(s) has been copied to the server location shown below."
                        StrMessage = StrMessage & "\n\n" + lsPath.ToString.Replace("\", "\\")
                    End If
                    If lblnMarkAsNotPosted = True Then
                        Alert.Show(StrMessage, "AlertInvoicePosted", False, "", Page.Title)
                    End If
                End If

            End If
        Next

        ' After all rows are handled, the grid is reloaded and recoloured so it shows the new
        ' numbers and flags.
        fp_RetrieveInvoices(False)
        fp_ApplyColorCode()

    End Sub
#End Region


End Class
