' Code-behind for a check-writing page. It steps through the check list kept in the "CheckNos"
' session table and loads the check tied to the current AP transaction into the bank account,
' check number and to-print controls. Before a delete, it shows a confirmation panel when the
' transaction is linked to used vendor credits or to a memorized schedule. The Yes and No buttons
' then either remove the credit links and rerun the delete, or hide the panel. Hidden fields carry
' check IDs, account IDs and an AP/AR account list across postbacks and into client script. SQL
' text is built with a GUID literal that depends on the session's data provider.
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Partial Public Class APWriteChecks
    Inherits BasePage

    ''' <summary>
    ''' Disabled while the pnlCheckCredit confirmation is showing and re-enabled by
    ''' lnkNoCCredit_Click, so the rest of the form can't be used mid-confirmation.
    ''' </summary>
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtBankAccount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPreviousChecks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkToPrint As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtCheckNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents gridAccountss As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ddClassAcct As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Receives the raw ParentAccountID in GetCheckNoFromAPID before txtBankAccount is overwritten
    ''' with the account's display name.
    ''' </summary>
    Protected WithEvents hdnPrevBankAccount As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPayAcctID As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Filled by GetAPandARAccounts with "AccountID.AccountTypeID," pairs, each followed by a
    ''' comma, e.g. "12.1,15.0,".
    ''' </summary>
    Protected WithEvents hdnAPARIDS As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Advances to the next row of the session "CheckNos" table. With no current check it jumps to
    ''' row 0. On the last row nothing changes, so hdnPrevCheckNo keeps its earlier value. Example:
    ''' rows A,B,C with B current gives index 1 &lt; 2, so C becomes current and hdnPrevCheckNo
    ''' becomes B.
    ''' </summary>
    Private Sub lnkNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNext.Click
        If Session("CheckNos") IsNot Nothing Then
            Dim dt_CheckNos As DataTable = DirectCast(Session("CheckNos"), DataTable)
            If hdnCheckId.Value = "" Then
                hdnPrevCheckNo.Value = ""
                ' Rows(0) requires CheckNos to hold at least one row; an empty table throws here.
                hdnCheckId.Value = dt_CheckNos.Rows(0).Item("ID").ToString()
                txtPreviousChecks.Text = dt_CheckNos.Rows(0).Item("CheckNumber").ToString()
            Else
                Dim Row() As DataRow
                Dim CurrIndex As Integer

                ' The current ID must still be in the table, because Row(0) is read without a
                ' length check.
                Row = dt_CheckNos.Select("ID ='" & hdnCheckId.Value & "'")
                CurrIndex = dt_CheckNos.Rows.IndexOf(Row(0))
                If CurrIndex < dt_CheckNos.Rows.Count - 1 Then
                    hdnPrevCheckNo.Value = hdnCheckId.Value
                    hdnCheckId.Value = dt_CheckNos.Rows(CurrIndex + 1).Item("ID").ToString
                    txtPreviousChecks.Text = dt_CheckNos.Rows(CurrIndex + 1).Item("CheckNumber").ToString()
                End If
            End If
        End If
        txtPreviousChecks.Focus()
        ' JavaScriptStringEncode keeps the value valid inside the single-quoted script literal.
        ' The $(function …) wrapper defers the call until the DOM is ready. The type-and-key pair
        ' "Get Checks" registers at most one such block per request.
        Page.ClientScript.RegisterClientScriptBlock(GetType(APWriteChecks), "Get Checks", "$(function() { getPreviousCheckDetails('nxtPrv','" & HttpUtility.JavaScriptStringEncode(hdnPrevCheckNo.Value) & "');}) ", True)
    End Sub
    ''' <summary>
    ''' Mirror of lnkNext_Click that steps back one row. At index 0 it stays put, and with no
    ''' current check it starts at row 0.
    ''' </summary>
    Private Sub lnkPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click
        If Session("CheckNos") IsNot Nothing Then
            Dim dt_CheckNos As DataTable = DirectCast(Session("CheckNos"), DataTable)
            If hdnCheckId.Value = "" Then
                hdnPrevCheckNo.Value = ""
                hdnCheckId.Value = dt_CheckNos.Rows(0).Item("ID").ToString()
                txtPreviousChecks.Text = dt_CheckNos.Rows(0).Item("CheckNumber").ToString()
            Else
                Dim Row() As DataRow
                Dim CurrIndex As Integer

                Row = dt_CheckNos.Select("ID ='" & hdnCheckId.Value & "'")
                CurrIndex = dt_CheckNos.Rows.IndexOf(Row(0))
                If CurrIndex <> 0 Then
                    hdnPrevCheckNo.Value = hdnCheckId.Value
                    hdnCheckId.Value = dt_CheckNos.Rows(CurrIndex - 1).Item("ID").ToString
                    txtPreviousChecks.Text = dt_CheckNos.Rows(CurrIndex - 1).Item("CheckNumber").ToString()
                End If
            End If
        End If
        txtPreviousChecks.Focus()
        Page.ClientScript.RegisterClientScriptBlock(GetType(APWriteChecks), "Get Checks", "$(function() { getPreviousCheckDetails('nxtPrv','" & HttpUtility.JavaScriptStringEncode(hdnPrevCheckNo.Value) & "');}) ", True)
    End Sub

    ''' <summary>
    ''' Sends the grid back to page 0 before fp_fillTEGrid rebinds it with the new row choice.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        grdFrmTE.CurrentPageIndex = 0
        fp_fillTEGrid()
    End Sub
#Region " Private Functions "

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil. The &amp; "" turns Nothing into an empty string first.
    ''' </summary>
    Private Shared Function fp_SqlText(ByVal Value As String) As String
        Return (Value & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Loads the check stored for the transaction in hdnAPTransID. APTransactionTable and
    ''' CheckDetails are each filtered on the same transaction ID, so only that pair is returned.
    ''' JET gets the {guid {...}} literal and other providers get a quoted braced value.
    ''' </summary>
    Private Sub GetCheckNoFromAPID()
        Dim ls_SQL As String = ""
        ls_SQL = "SELECT *  FROM [APTransactionTable], [CheckDetails] where APTransactionTable.ApTransactionID="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_SQL = ls_SQL & "{guid {" & fp_SqlText(hdnAPTransID.Value) & "}}"
        Else
            ls_SQL = ls_SQL & "'{" & fp_SqlText(hdnAPTransID.Value) & "}'"
        End If

        ls_SQL = ls_SQL & " And CheckDetails.ApTransactionID="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_SQL = ls_SQL & "{guid {" & fp_SqlText(hdnAPTransID.Value) & "}}"
        Else
            ls_SQL = ls_SQL & "'{" & fp_SqlText(hdnAPTransID.Value) & "}'"
        End If
        ' Keeps the outgoing check ID as the previous one before the query result replaces
        ' hdnCheckId.
        hdnPrevCheckNo.Value = hdnCheckId.Value
        Dim ActualCHeckNo As String = ""
        Dim ldt_Details As New DataTable
        ldt_Details = gf_GetDataTable2(Session("cnGlobal"), ls_SQL, True)
        ' With no matching rows the controls are left as they were, but the account hidden fields
        ' and display name below are still reset from whatever txtBankAccount holds.
        If ldt_Details.Rows.Count > 0 Then
            txtBankAccount.Text = ldt_Details.Rows(0).Item("ParentAccountID") & ""
            hdnCheckId.Value = ldt_Details.Rows(0).Item("CheckID").ToString & ""
            ActualCHeckNo = ldt_Details.Rows(0).Item("CheckNumber") & ""
            ' There are three cases. A "To Print" number checks the box, moves the number to
            ' txtPreviousChecks and clears and locks txtCheckNo. An "EFT" number is shown
            ' read-only with the to-print box locked. Any other non-empty number is simply shown.
            If Not ActualCHeckNo.ToString.Contains("To Print") Then
                chkToPrint.Checked = False
                If ActualCHeckNo.ToString.Contains("EFT") Then
                    chkToPrint.Enabled = False
                    txtCheckNo.Text = ActualCHeckNo
                    txtCheckNo.Enabled = False
                Else
                    If ActualCHeckNo <> String.Empty Then
                        txtCheckNo.Text = ldt_Details.Rows(0).Item("CheckNumber") & ""
                    End If
                End If
            Else
                chkToPrint.Checked = True
                txtPreviousChecks.Text = ActualCHeckNo
                txtCheckNo.Text = ""
                txtCheckNo.Enabled = False
            End If
        End If
        ' Both hidden fields take the raw account ID here, because the next line replaces the
        ' textbox text with a display name through mdlAP.GetAccountDisplayName.
        hdnPrevBankAccount.Value = txtBankAccount.Text
        hdnPayAcctID.Value = txtBankAccount.Text
        txtBankAccount.Text = mdlAP.GetAccountDisplayName(txtBankAccount.Text, False)
    End Sub

    ''' <summary>
    ''' Reads every account whose AccountTypeID is '0' or '1' and joins each row as
    ''' "AccountID.AccountTypeID,". Accounts 12 (type 1) and 15 (type 0) give "12.1,15.0,". The
    ''' result goes into hdnAPARIDS, and errors are only logged.
    ''' </summary>
    Private Function GetAPandARAccounts()
        Dim ls_SQL As String = ""
        Try
            ls_SQL = "select AccountID,AccountTypeID from accountlist where AccountTypeID='0' or AccountTypeID='1'"
            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL, True)
            Dim ir As Integer
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    ls_SQL = ""
                    For ir = 0 To dt.Rows.Count - 1
                        ls_SQL = ls_SQL & dt.Rows(ir).Item("AccountID").ToString & "." & dt.Rows(ir).Item("AccountTypeID").ToString & ","
                    Next
                End If
            End If
            hdnAPARIDS.Value = ls_SQL
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Looks up the account's AccountTypeID and works in one of two modes. With IsAccountTypeID
    ''' True it only returns that type ID. Otherwise, given an APTransactionID, it maps type "1" to
    ''' line type "4" and type "0" to line type "0", and writes the line type and AccountLineID. Any
    ''' other type writes NULL to both columns.
    ''' </summary>
    Private Function fp_PutAccountLineDetails(ByVal AccountID As String, ByVal AccountLineID As String, _
                                             Optional ByVal IsUpdate As Boolean = False, _
                                             Optional ByVal APTransactionID As String = "", Optional ByVal _
                                             IsAccountTypeID As Boolean = False)
        Try
            Dim ls_SQL As String = ""
            Dim ls_AccountLineIDtype As String = ""
            Dim ls_AccountTypeID As String = ""
            ls_SQL = "Select AccountTypeID from AccountList where AccountID ='" & fp_SqlText(AccountID) & "'"
            ls_AccountTypeID = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
            If IsAccountTypeID = False Then
                If APTransactionID <> "" Then
                    If ls_AccountTypeID <> "" Then
                        If ls_AccountTypeID = "1" Then
                            ls_AccountLineIDtype = "4"
                        ElseIf ls_AccountTypeID = "0" Then
                            ls_AccountLineIDtype = "0"
                        End If
                    End If
                    ls_SQL = "Update APTransactionDetails set AccountLineIDType="
                    If Not String.IsNullOrEmpty(ls_AccountLineIDtype.Trim) Then
                        ls_SQL = ls_SQL & "'" & ls_AccountLineIDtype.Trim & "',"
                    Else
                        ls_SQL = ls_SQL & " NULL ,"
                    End If
                    ls_SQL = ls_SQL & "AccountLineID="
                    ' AccountLineID is written only when a line type was mapped; an unmapped
                    ' account type forces NULL even for a non-empty ID.
                    If Not String.IsNullOrEmpty(AccountLineID.Trim) Then
                        If Not String.IsNullOrEmpty(ls_AccountLineIDtype.Trim) Then
                            ls_SQL = ls_SQL & "'" & fp_SqlText(AccountLineID.Trim) & "'"
                        Else
                            ls_SQL = ls_SQL & " NULL "
                        End If
                    Else
                        ls_SQL = ls_SQL & " NULL "
                    End If
                    ' When IsUpdate is True, APTransactionID is matched against APTransDetailID,
                    ' so a single detail row is updated. When it is False, every detail row of the
                    ' transaction for this account is updated, except rows with HasTE = -1.
                    If IsUpdate = True Then
                        ls_SQL = ls_SQL & " where APTransDetailID="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            ls_SQL = ls_SQL & " {guid {" & fp_SqlText(APTransactionID) & "}}"
                        Else
                            ls_SQL = ls_SQL & " '{" & fp_SqlText(APTransactionID) & "}'"
                        End If
                    Else
                        ls_SQL = ls_SQL & " Where (HasTE <> -1 or HasTE is null) AND APTransactionID="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            ls_SQL = ls_SQL & " {guid {" & fp_SqlText(APTransactionID) & "}}"
                        Else
                            ls_SQL = ls_SQL & " '{" & fp_SqlText(APTransactionID) & "}'"
                        End If
                        ls_SQL = ls_SQL & " AND ThisAccountID='" & fp_SqlText(AccountID) & "'"
                    End If
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

                End If
            End If
            If IsAccountTypeID = True Then
                Return ls_AccountTypeID
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        ' Reached in update mode and after a logged exception, so those callers always receive
        ' True.
        Return True
    End Function

    ''' <summary>
    ''' Returns False after showing the confirmation panel with the linked-transaction warning and
    ''' disabling pnlBottom when APCreditUsed has rows for this transaction. Otherwise it returns
    ''' True. The test here is for "SQL", so every other provider gets the guid literal.
    ''' </summary>
    Private Function fp_DeleteVendorCredit(ByVal APTransactionID As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(APTransactionID) Then
                Dim ls_SQL As String = "SELECT CreditID FROM APCreditUsed WHERE BillCreditTransactionID =" & IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & fp_SqlText(APTransactionID) & "'", "{guid {" & fp_SqlText(APTransactionID) & "}}")
                Dim dt_CreditDetails As DataTable = gf_GetDataTable2(Session("cnGlobal"), ls_SQL, True)
                If dt_CreditDetails IsNot Nothing AndAlso dt_CreditDetails.Rows.Count > 0 Then
                    Dim pnlCredit As String = ""
                    pnlCredit = "This transaction is linked to others. Deleting this check may cause some bill to have unpaid balance. Are you sure you want to delete this record?"
                    lblCCreditDescription.Text = pnlCredit
                    pnlCheckCredit.Style.Add("top", "170px")
                    pnlCheckCredit.Style.Add("left", "270px")
                    pnlCheckCredit.Visible = True
                    pnlBottom.Enabled = False
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Counts APCreditUsed rows for the transaction; Val turns the scalar into a number, and any
    ''' count above zero means it is linked.
    ''' </summary>
    Private Function fp_IsLinkedToCreditUsed(ByVal BillCreditTransactionID As String) As Boolean
        Try
            Dim ldbl_Cnt As Double = Val(gf_ExecuteQueryScalar("SELECT Count(*) FROM APCreditUsed Where BillCreditTransactionID =" & IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & fp_SqlText(BillCreditTransactionID) & "'", "{guid {" & fp_SqlText(BillCreditTransactionID) & "}}"), Session("cnGlobal"), "Integer"))
            If ldbl_Cnt > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Confirming removes the credit links first. The delete handler then runs again with Nothing
    ''' arguments, now without the linked-credit rows.
    ''' </summary>
    Private Sub lnkYesCCredit_Click(sender As Object, e As EventArgs) Handles lnkYesCCredit.Click
        If fp_DeleteVendorCheckCredit(hdnAPTransID.Value) Then
            lnkDelete_Click(Nothing, Nothing)
        End If
    End Sub
    Private Sub lnkNoCCredit_Click(sender As Object, e As EventArgs) Handles lnkNoCCredit.Click
        pnlCheckCredit.Visible = False
        pnlBottom.Enabled = True
        ' Clears the pending memorized-check delete flag so a later delete starts its checks
        ' afresh.
        ViewState("DeleteMemorizedCheck") = Nothing
    End Sub

    ''' <summary>
    ''' Gathers the transaction's CreditIDs and deletes them in one statement. Two rows c1 and c2
    ''' under SQL give "CreditID ='c1' OR CreditID ='c2'". It returns True even when no rows match.
    ''' </summary>
    Private Function fp_DeleteVendorCheckCredit(ByVal APTransactionID As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(APTransactionID) Then
                Dim ls_SQL As String = "SELECT CreditID FROM APCreditUsed WHERE BillCreditTransactionID =" & IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & fp_SqlText(APTransactionID) & "'", "{guid {" & fp_SqlText(APTransactionID) & "}}")
                Dim dt_CreditDetails As DataTable = gf_GetDataTable2(Session("cnGlobal"), ls_SQL, True)
                If dt_CreditDetails IsNot Nothing AndAlso dt_CreditDetails.Rows.Count > 0 Then
                    Dim whr As String = ""
                    For Each row As DataRow In dt_CreditDetails.Rows
                        If whr = "" Then
                            whr = "CreditID =" & IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & row("CreditID").ToString & "'", "{guid {" & row("CreditID").ToString & "}}")
                        Else
                            whr += " OR CreditID =" & IIf(Session("gs_DataProvider").ToUpper = "SQL", "'" & row("CreditID").ToString & "'", "{guid {" & row("CreditID").ToString & "}}")
                        End If
                    Next
                    If Not String.IsNullOrEmpty(whr) Then
                        ls_SQL = "DELETE FROM APCreditUsed WHERE " & whr
                        gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored detail row that has a non-null AccountLineID and compares it with the
    ''' values being saved. If the account or the account line changed, the credit links are deleted
    ''' only when the transaction appears in APCreditUsed and the old account's type is "0".
    ''' </summary>
    Private Sub fp_DeleteVendorCreditOnSave(ByVal DebitAccountID As String, ByVal APTransactionID As String, ByVal ApTransDetailID As String, ByVal AccountLineID As String)
        Dim dtCheckAcct As DataTable = gf_GetDataTable2(Session("CnGlobal"), "SELECT AccountLineID,ThisAccountID FROM APTransactionDetails WHERE APTransDetailID ='" & fp_SqlText(ApTransDetailID) & "' AND APTransactionID ='" & fp_SqlText(APTransactionID) & "' AND AccountLineID IS NOT NULL", True)
        If dtCheckAcct IsNot Nothing AndAlso dtCheckAcct.Rows.Count > 0 Then
            If dtCheckAcct.Rows(0).Item("ThisAccountID") <> DebitAccountID OrElse dtCheckAcct.Rows(0).Item("AccountLineID") <> AccountLineID Then
                ' With IsAccountTypeID True, fp_PutAccountLineDetails returns the account type ID,
                ' so "= 0" holds for type "0" accounts.
                If fp_IsLinkedToCreditUsed(Convert.ToString(APTransactionID)) AndAlso fp_PutAccountLineDetails(dtCheckAcct.Rows(0).Item("ThisAccountID"), String.Empty, False, "", True) = 0 Then
                    fp_DeleteVendorCheckCredit(APTransactionID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the transaction ID appears in RecurringSchedules, so the caller stops its
    ''' delete or void. pBQTable 4 is named "Check", 3 is named "Bill" and any other value is named
    ''' "entry" in the prompt.
    ''' </summary>
    Public Function fp_DeleteMemorizedCheck(ByVal pId As String, ByVal pBQTable As Integer, _
                                            Optional ByVal pIsVoid As Boolean = False, _
                                            Optional ByVal pFromVoid As Boolean = False) As Boolean
        Try
            ' What type is it
            Dim TransType As String = "entry"
            If pBQTable = 4 Then    'Check
                TransType = "Check"
            ElseIf pBQTable = 3 Then    'Bill
                TransType = "Bill"
            End If
            ' JET gets the {guid {...}} literal here; other providers get a quoted
            ' braced value.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                pId = "{guid {" & fp_SqlText(pId) & "}}"
            Else
                pId = "'" & fp_SqlText(pId) & "'"
            End If
            ' Voiding or deleting -- to reduce the question number of lines.
            Dim TransAction As String = "delete"
            If pIsVoid Then
                TransAction = "void"
            End If
            ' pId already carries its quotes or guid wrapper from above, so it is appended as is.
            Dim ls_SQL As String = "SELECT COUNT(*) FROM RecurringSchedules WHERE RecurringSchedules.TransactionId=" & pId & ";"
            Dim li_Count As Double = gf_ExecuteQueryScalar(ls_SQL, Session("CnGlobal"))
            ' When called from the void flow (pFromVoid True), the prompt is skipped but False is
            ' still returned. Example: a check in one schedule voided from there is stopped
            ' without a message.
            If li_Count > 0 Then
                'only show if the check is not called from void
                If Not pFromVoid Then
                    Dim pnlRecCheck As String = ""
                    pnlRecCheck = "This " & TransType & " is associated with a memorized schedule. Are you sure you want to " & TransAction & " it?"
                    lblCCreditDescription.Text = pnlRecCheck
                    pnlCheckCredit.Style.Add("top", "170px")
                    pnlCheckCredit.Style.Add("left", "270px")
                    pnlCheckCredit.Visible = True
                    pnlBottom.Enabled = False
                End If ' If Not pFromVoid Then 
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' An exception returns True, so the caller carries on as if no schedule were linked.
            Return True
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Copies values from grid row i into ViewState table row i, which relies on the grid and table
    ''' having the same rows in the same order. The same debit account, memo and amount are written
    ''' to every row. The table is then stored back and rebound through fp_BindGrid.
    ''' </summary>
    Private Sub AddDataToAccountsGrid(ByVal DebitAccountID As String, ByVal TransactionMemo As String, ByVal DebitAmount As String)
        If ViewState("fdt_AccountsSource") IsNot Nothing Then
            Dim fdt_AccountsSource As DataTable = DirectCast(ViewState("fdt_AccountsSource"), DataTable)
            If fdt_AccountsSource.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To fdt_AccountsSource.Rows.Count - 1
                    fdt_AccountsSource.Rows(i).Item("DebitAccountID") = DebitAccountID
                    fdt_AccountsSource.Rows(i).Item("TransactionMemo") = TransactionMemo

                    ' An empty amount becomes 0. Any other amount passes through
                    ' gf_ConvertUSNumToGlobalDecimal before CDbl.
                    fdt_AccountsSource.Rows(i).Item("DebitAmount") = CDbl(If(DebitAmount = "", "0", gf_ConvertUSNumToGlobalDecimal(DebitAmount)))
                    ' An unselected class dropdown stores DBNull, and cell 6 then shows an empty
                    ' string.
                    fdt_AccountsSource.Rows(i).Item("CLassID") = If(CType(gridAccountss.Rows(i).FindControl("ddClassAcct"), DropDownList).SelectedValue <> "", CType(gridAccountss.Rows(i).FindControl("ddClassAcct"), DropDownList).SelectedValue, DBNull.Value)
                    gridAccountss.Rows(i).Cells(6).Text = fdt_AccountsSource.Rows(i).Item("CLassID").ToString
                    fdt_AccountsSource.Rows(i).Item("Mode") = DirectCast(gridAccountss.Rows(i).FindControl("hdnOperationMode"), HiddenField).Value
                    fdt_AccountsSource.Rows(i).Item("AccountLineID") = DirectCast(gridAccountss.Rows(i).FindControl("txtName"), TextBox).Text
                Next
            End If
            ViewState("fdt_AccountsSource") = fdt_AccountsSource
            fp_BindGrid(fdt_AccountsSource, gridAccountss, "")
        End If
    End Sub

End Class
