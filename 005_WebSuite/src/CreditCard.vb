' Loads a saved accounts-payable payment into this page's form, looks up related vendor-bill,
' payee and account data, and converts or deletes its entries. Each query is built as a string,
' and the GUID literal form depends on the session "gs_DataProvider" value: the Jet form {guid
' {...}} or a quoted '{...}' string. Each ID passes through fp_FormatGuid first. Results are
' written into text boxes and hidden fields that later postbacks read back; for example,
' lnkDelete_Click uses hdnAPTransID, hdnIsSystem and hdnDeleteTEEntries. The database connection,
' decimal places and a cached account table are all taken from Session.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Partial Public Class CreditCard
    Inherits BasePage

    ''' <summary>
    ''' Holds the raw bank account ID until SetBankAccountForVendorBills replaces it with the
    ''' matching display entry.
    ''' </summary>
    Protected WithEvents txtBankAccount As TextBox
    ''' <summary>
    ''' Receives the transaction's Ref text when that text contains "To Print".
    ''' </summary>
    Protected WithEvents txtPreviousChecks As TextBox

    ''' <summary>
    ''' A value of "-1" makes SetBankAccountForVendorBills skip the display-text lookup.
    ''' </summary>
    Protected WithEvents hdnAcctDisplayType As HiddenField
    ''' <summary>
    ''' Keeps the raw account ID, because txtBankAccount may be rewritten to display text.
    ''' </summary>
    Protected WithEvents hdnPayAcctID As HiddenField

    ''' <summary>
    ''' Reads one APTransactionTable row by ID and fills the form from its first row; with no row
    ''' the form is left as it was. An exception is logged and swallowed, so fields set before the
    ''' failure keep their new values.
    ''' </summary>
    Private Sub fp_GetPaidBillDetails(ByVal APTransactionID As String, ByVal chkID As String)
        Dim dt As DataTable
        Dim sSQL As String
        Try
            Dim reflink As String = ""
            dt = Nothing
            sSQL = "SELECT *  FROM [APTransactionTable]"
            sSQL = sSQL & "WHERE [APTransactionTable].APTransactionID"
            ' UCase makes the provider test case-insensitive, so "jet" also gets the Jet literal.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQL = sSQL & " = {guid {" & fp_FormatGuid(APTransactionID) & "}}"
            Else
                sSQL = sSQL & " = '{" & fp_FormatGuid(APTransactionID) & "}'"
            End If
            dt = gf_GetDataTable2(Session("cnGlobal"), sSQL, True)
            If dt.Rows.Count > 0 Then
                txtBankAccount.Text = dt.Rows(0)("ParentAccountID") & ""
                reflink = dt.Rows(0)("Ref").ToString() & ""
                ' "To Print" is tested before "EFT". A printable Ref goes to txtPreviousChecks and
                ' the check number is cleared and locked. A Ref such as "EFT-1001" is shown in
                ' txtCheckNo but locked. Any other non-empty Ref stays editable.
                If Not reflink.ToString().Contains("To Print") Then

                    If reflink.ToString().Contains("EFT") Then
                        txtCheckNo.Text = reflink.ToString()
                        txtCheckNo.Enabled = False
                    ElseIf reflink <> String.Empty Then
                        txtCheckNo.Text = dt.Rows(0)("Ref") & ""
                    End If
                Else
                    txtPreviousChecks.Text = reflink
                    txtCheckNo.Text = ""
                    txtCheckNo.Enabled = False
                End If
                ' Captured before SetBankAccountForVendorBills runs, so it holds the raw ID and
                ' not the display text.
                hdnPrevBankAccount.Value = txtBankAccount.Text
                Call SetBankAccountForVendorBills()
                txtPaymentDate.Text = dt.Rows(0)("TransactionDate") & ""
                ' Uses the session's decimal places, so 1234.5 with 2 places is shown with two
                ' decimals, as 1234.50, plus any regional digit grouping.
                txtAmount.Text = FormatNumber(dt.Rows(0)("TransactionAmount"), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ""
                txtMainMemo.Text = dt.Rows(0)("TransactionMemo") & ""
                hdnAPTransID.Value = APTransactionID
                hdnCheckId.Value = chkID
                hdnPayeeId.Value = dt.Rows(0)("PayeeID") & ""
                ' The payee box shows the payee ID, not a name.
                txtPayee.Text = hdnPayeeId.Value
                ' Codes 0, 1 and 2 map to Vendor, Employee and Client; any other value, including
                ' an empty one from a null, is copied unchanged.
                If dt.Rows(0)("PayeeType") & "" = "0" Then
                    hdnPayeeType.Value = "Vendor"
                ElseIf dt.Rows(0)("PayeeType") & "" = "1" Then
                    hdnPayeeType.Value = "Employee"
                ElseIf dt.Rows(0)("PayeeType") & "" = "2" Then
                    hdnPayeeType.Value = "Client"
                Else
                    hdnPayeeType.Value = dt.Rows(0)("PayeeType") & ""
                End If
                rdPurchase.SelectedValue = 9
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Unparseable input becomes Guid.Empty, so the SQL literal always stays well-formed. The
    ''' result is the 36-character hyphenated form without braces, so callers add the braces
    ''' themselves.
    ''' </summary>
    Private Shared Function fp_FormatGuid(ByVal id As String) As String
        Dim parsed As Guid
        If Not Guid.TryParse(id, parsed) Then
            parsed = Guid.Empty
        End If
        Return parsed.ToString()
    End Function
    ''' <summary>
    ''' Replaces the raw account ID with the first matching entry from the cached Session table
    ''' "AccountsPayable_EC". Each entry's first column is split on "|", and the part before the
    ''' first "." is compared with the ID. Example: ID "1010" and a row "1010.Checking|..." give
    ''' "1010.Checking". A row "11010.X|..." also passes the LIKE filter but fails the equality
    ''' test.
    ''' </summary>
    Private Sub SetBankAccountForVendorBills()
        Dim dr() As DataRow
        Dim AcctDisplayType As String

        hdnPayAcctID.Value = txtBankAccount.Text
        If hdnAcctDisplayType.Value <> "-1" Then
            Dim dt_AP As DataTable = Session("AccountsPayable_EC")
            dr = dt_AP.Select("ID like '%" + CStr(txtBankAccount.Text) + "%'")

            ' An empty ID is skipped, since LIKE '%%' would match every row.
            If dr.Length > 0 AndAlso txtBankAccount.Text <> "" Then
                For j As Integer = 0 To dr.Length - 1
                    AcctDisplayType = dr(j)(0).ToString().Split("|")(0)
                    If AcctDisplayType <> "" Then
                        If txtBankAccount.Text.Trim() = AcctDisplayType.Split(".")(0).Trim() Then
                            txtBankAccount.Text = AcctDisplayType.Trim()
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Switches the page to item editing: write-check and account sections hidden, items shown, the
    ''' last item column hidden, mode set to Edit, then fp_APTransactionDetails(True, "") is called.
    ''' When IsWriteChecks is set, the hidden sections are rendered again. Their styling is set
    ''' separately through fp_SetVisibilityCssStyle.
    ''' </summary>
    Private Sub fp_APReImbursableItems(Optional ByVal IsWriteChecks As Boolean = False)
        WriteChecks.Visible = False
        divAccountsGridContainer.Visible = False
        divItems.Style("display") = "block"
        lnkItemNew.Visible = False
        gridItems.Columns(gridItems.Columns.Count - 1).Visible = False
        txtPreviousChecks.Enabled = True
        hdnMode.Value = "Edit"
        fp_APTransactionDetails(True, "")
        If IsWriteChecks Then
            ' Column 5 is shown only in the write-checks case.
            gridItems.Columns(5).Visible = True
            fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
            fp_SetVisibilityCssStyle(divGridPaidBills, False)
            fp_SetVisibilityCssStyle(divItems, True)
            divAccountsGridContainer.Visible = True
            divGridPaidBills.Visible = True
            WriteChecks.Visible = True
            hdnMode.Value = "Edit"
            fp_SetVisibilityCssStyle(WriteChecks, False)
            divItems.Style("display") = "block"
            fp_SetVisibilityCssStyle(divItems, True)
        End If


    End Sub
    ''' <summary>
    ''' Stores the bill's IsSystem value in hdnIsSystem, which lnkDelete_Click converts with CBool
    ''' when ViewState "FromPayVB" is true. Here only the exact value "SQL" gets the quoted literal;
    ''' every other provider value gets the Jet form.
    ''' </summary>
    Private Sub GetVendorBillDetails(ByVal vendorBillID As String)
        Dim sSql As String = String.Empty
        sSql = "Select IsSystem from VendorBill where VendorBillID="
        If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
            sSql &= "'{" & fp_FormatGuid(vendorBillID) & "}';"
        Else
            sSql &= "{guid {" & fp_FormatGuid(vendorBillID) & "}};"
        End If
        hdnIsSystem.Value = gf_ExecuteQueryScalar(sSql, Session("cnGlobal"))


    End Sub
    ''' <summary>
    ''' Despite its name, fetches the VendorBillID of a detail row of the transaction whose
    ''' DebitAccountID is set. Only the first value of the scalar result is kept.
    ''' </summary>
    Private Sub GetPayeeID(ByVal pTransacId As String)
        Dim sSql As String = "Select apd.VendorBillID from APTransactionTable as ap inner join APTransactionDetails as apd on ap.APTransactionID=apd.APTransactionID where ap.APTransactionID="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSql = sSql & "{guid {" & fp_FormatGuid(pTransacId) & "}}"
        Else
            sSql = sSql & "'{" & fp_FormatGuid(pTransacId) & "}'"
        End If
        sSql &= "AND DebitAccountID is not null"
        hdnVendorBillID.Value = gf_ExecuteQueryScalar(sSql, Session("cnGlobal"))
    End Sub
    ''' <summary>
    ''' Unions candidate names for one ID from Employee, Client and ClientContact. Employees with
    ''' nonzero IsSub are labelled as vendors and the rest as employees. Each source offers a
    ''' company name, a "First Last" name or the bare ID. Only the Name of the first returned row is
    ''' used, and the query sets no order among the forms.
    ''' </summary>
    Private Function GetPayeeFullName(pPayeeID As String)
        Dim sSql As String = ""
        Try
            sSql = "Select Name From ("
            sSql = sSql & "SELECT EmployeeID   AS ID,  EmpCompany AS  Name, 'Vendor Company' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND EmpCompany IS NOT NULL AND EmpCompany <>'' "
            sSql = sSql & "UNION "
            ' Concatenating two empty or null name parts gives exactly ' ', so that value marks
            ' "no person name" and selects the ID fallback branches.
            sSql = sSql & "SELECT EmployeeID  AS ID,  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'') AS  Name,'Vendor Name' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub <> 0 AND Status='Active'  AND  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')<>' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT  EmployeeID AS ID,EmployeeID AS  Name,'Vendor ID' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND (EmpCompany IS NULL OR EmpCompany ='') AND  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')=' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT EmployeeID AS ID, ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'') AS  Name, 'Employee Name' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub = 0 AND Status='Active'  AND ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')<>' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT EmployeeID   AS ID,EmployeeID AS  Name,'Employee ID' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub = 0 AND Status='Active' AND (EmpCompany IS NULL OR EmpCompany ='') AND ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')=' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT ClientID  AS ID,ClientCompany   AS  Name , 'Client Company' AS [ContactType], ClientID AS PayeeID FROM Client WHERE Status='Active' AND ClientCompany IS NOT NULL AND ClientCompany <>'' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT ClientID  AS ID, ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')   AS  Name ,'Client Name' AS [ContactType], ClientID AS PayeeID FROM Client WHERE Status='Active' AND  ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')<>' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT ClientID  AS ID, ClientID  AS  Name , 'Client ID' AS [ContactType], ClientID AS PayeeID FROM Client WHERE Status='Active' AND (ClientCompany IS NULL  OR ClientCompany='') AND ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'') =' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT CliConID  AS ID, CliConCompany   AS  Name , 'Contact Company' AS [ContactType], CliConID AS PayeeID FROM ClientContact WHERE CliConCompany IS NOT NULL AND CliConCompany <>'' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT CliConID  AS ID, ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'')   AS  Name ,'Contact Name' AS [ContactType],CliConID AS PayeeID FROM ClientContact WHERE    ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'') <>' ' "
            sSql = sSql & "UNION "
            sSql = sSql & "SELECT CliConID AS ID,CliConID  AS  Name ,'Contact ID' AS [ContactType], CliConID AS PayeeID FROM ClientContact WHERE   (CliConCompany IS NULL  OR CliConCompany='') AND ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'') =' ' "
            ' Doubling apostrophes keeps a payee ID containing a quote inside the SQL string
            ' literal.
            sSql = sSql & ") as Temp Where ID='" & pPayeeID.Trim().Replace("'", "''") & "'"
            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSql, True)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)("Name").ToString()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function
    ''' <summary>
    ''' Writes every account with type '0' or '1' into hdnAPARIDS as "AccountID.AccountTypeID,"
    ''' entries. Example: rows (2000, 0) and (1200, 1) give "2000.0,1200.1,", with a trailing comma.
    ''' With no rows the field becomes empty.
    ''' </summary>
    Private Function GetAPandARAccounts()
        Dim sSql As String = ""
        Try
            sSql = "select AccountID,AccountTypeID from accountlist where AccountTypeID='0' or AccountTypeID='1'"
            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSql, True)
            sSql = ""
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For intRow As Integer = 0 To dt.Rows.Count - 1
                    sSql = sSql & dt.Rows(intRow)("AccountID").ToString() & "." & dt.Rows(intRow)("AccountTypeID").ToString() & ","
                Next
            End If
            hdnAPARIDS.Value = sSql

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Nulls the account and amount columns named by AccountType and AmountType on the
    ''' transaction's detail rows of the given type. These names are placed directly into the SQL,
    ''' so callers must pass real column names. For a parent entry the header's TransactionType is
    ''' also changed to MainTransactionType.
    ''' </summary>
    Public Sub ConvertCreditEntries(ByVal AccountType As String, ByVal AmountType As String, ByVal TransactionType As mdlAP.TransactionType, ByVal ApTransactionID As String, Optional ByVal MainTransactionType As mdlAP.TransactionType = mdlAP.TransactionType.JRNL_PARENT_ENTRY)
        ' for convertion of vendor bill entry to I/D/BD/CR
        Dim sSQL As String = ""
        Try
            sSQL = "Update APTransactionDetails Set " & AccountType & "=NULL , " & AmountType & "=NULL Where APTransactionID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQL = sSQL & "{guid {" & fp_FormatGuid(ApTransactionID) & "}}"
            Else
                sSQL = sSQL & "'{" & fp_FormatGuid(ApTransactionID) & "}'"
            End If
            sSQL = sSQL & " AND TransactionType=" & CInt(TransactionType) & ";"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
            ' Only a parent-entry conversion retypes the header row; other types change detail
            ' rows alone.
            If TransactionType = mdlAP.TransactionType.JRNL_PARENT_ENTRY Then
                sSQL = "Update ApTransactionTable set TransactionType=" & CInt(MainTransactionType) & " Where ApTransactionID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    sSQL = sSQL & "{guid {" & fp_FormatGuid(ApTransactionID) & "}}"
                Else
                    sSQL = sSQL & "'{" & fp_FormatGuid(ApTransactionID) & "}'"

                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the loaded transaction through APWriteChecks, with flags that depend on ViewState
    ''' "FromPayVB". In that case hdnIsSystem must hold a value CBool accepts. After a successful
    ''' delete the action is logged and fp_New resets the form. On an exception both steps are
    ''' skipped and the error is logged.
    ''' </summary>
    Private Sub lnkDelete_Click(sender As Object, e As System.EventArgs) Handles lnkDelete.Click
        Try
            Dim objApWriteChecks As New mdlAP.APWriteChecks
            ' Only the exact string "TRUE" requests deletion of the related register entries.
            Dim bDeleteBnkReg As Boolean = If(hdnDeleteTEEntries.Value = "TRUE", 1, 0)

            If Me.ViewState("FromPayVB") = True Then
                objApWriteChecks.DeleteWriteCheckDetails(hdnAPTransID.Value, bDeleteBnkReg, True, CBool(hdnIsSystem.Value), False)
            Else
                objApWriteChecks.DeleteWriteCheckDetails(hdnAPTransID.Value, bDeleteBnkReg, False, False, True)
            End If
            ' Reset so a later delete does not inherit the request.
            hdnDeleteTEEntries.Value = "FALSE"
            Call mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Delete", "Modify", "Ref No. :" & txtCheckNo.Text)

            fp_New()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Class
