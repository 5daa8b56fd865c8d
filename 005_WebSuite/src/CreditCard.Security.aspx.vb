Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class CreditCard
    Inherits BasePage

    ''' <summary>
    ''' Decides four credit card permissions for the session: read, update, delete and discount. All
    ''' start allowed. When security is on and the user is not SUPERVISOR, they are narrowed from
    ''' the user's security string. If anything in the process throws, all four are denied.
    ''' </summary>
    Private Sub fp_GetCreditCardPaymentSecurity()
        ' An upper bound of 4 gives five slots, 0 to 4, but only slots 0 to 3 are read below.
        Dim bytSecurity(4) As Byte
        Dim i As Int16
        ' intSecurityIndex starts at 0 and moves one slot for each flag character read.
        Dim intSecurityIndex As Int16

        ' Each slot starts at 1, the string "1" being converted to Byte, so a slot the security
        ' string does not reach stays allowed.
        For i = 0 To bytSecurity.Length - 1
            bytSecurity(i) = "1"
        Next i


        ' These defaults hold when security is off or the user is SUPERVISOR; the block below can
        ' only turn them off.
        Session("AllowRead_CreditCard") = True
        Session("AllowUpdate_CreditCard") = True
        Session("AllowDelete_CreditCard") = True
        Session("AllowDiscount_CreditCard") = True

        Try
            'Get Security Roles by User Group for Form
            If Session("gb_SecurityOn") = True And Not Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                Dim strSecurityPermission As String
                strSecurityPermission = mdlGProc.gf_GetSecuritySettings(67, Session("gs_UserID"), Session("cnGlobal"), True, False)

                ' An empty field between two pipes counts as allowed. One Replace pass skips
                ' overlapping matches, so it is repeated: "|||" becomes "|1||" after the first
                ' pass and "|1|1|" after the second, and "|0||1|" becomes "|0|1|1|".
                strSecurityPermission = strSecurityPermission.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' A leading pipe is taken as one of a wrapping pair, so both the first and the
                ' last characters are dropped: "|0|1|1|" (7 characters) becomes "0|1|1".
                If Left(strSecurityPermission, 1) = "|" Then strSecurityPermission = Mid(strSecurityPermission, 2, strSecurityPermission.Length - 2)
                ' Stepping by 2 reads only the flag characters between separators: for "0|1|1", i
                ' is 0, 2 and 4, filling slots 0, 1 and 2 with 0, 1 and 1.
                For i = 0 To Len(Trim(strSecurityPermission)) - 1 Step 2 'parse the security permissions
                    Try
                        ' The slot is reset to 1 first, so if the character below cannot be
                        ' converted to Byte the slot stays allowed. Past slot 4 the index is out
                        ' of range and both assignments are skipped without error.
                        bytSecurity(intSecurityIndex) = "1"
                    Catch
                    End Try
                    Try
                        bytSecurity(intSecurityIndex) = strSecurityPermission.Substring(i, 1)
                    Catch
                    End Try
                    ' The index advances whether or not the assignments succeeded, which keeps
                    ' slot n tied to the nth flag.
                    intSecurityIndex = intSecurityIndex + 1 'increment the data object index.
                Next i


                ' Only a flag of 0 denies; any other value, including an unread slot, leaves the
                ' permission as set above.
                If bytSecurity(0) = 0 Then
                    Session("AllowRead_CreditCard") = False
                End If
                ' This key follows the read flag only on this path; when security is off it is not
                ' written here.
                Session("AllowRead_CreditCardPayment") = Session("AllowRead_CreditCard")
                If Session("AllowRead_CreditCard") = False Then
                    MaintainScrollPositionOnPostBack = False
                    Response.Write(mdlGProc.gs_SecurityPermissionMessage)
                    ' Response.End stops the page after the denial message by raising
                    ' ThreadAbortException. That exception also passes through the Catch below, so
                    ' all four flags are set False there before the request ends.
                    Response.End()
                End If
                If bytSecurity(1) = 0 Then
                    Session("AllowUpdate_CreditCard") = False
                End If
                If bytSecurity(2) = 0 Then
                    Session("AllowDelete_CreditCard") = False
                End If
                If bytSecurity(3) = 0 Then
                    Session("AllowDiscount_CreditCard") = False
                End If
            End If
        Catch ex As Exception
            ' Any failure denies all four permissions, the opposite of the allow-all defaults.
            gp_LogExceptionHandler(ex, False, "")
            Session("AllowRead_CreditCard") = False
            Session("AllowUpdate_CreditCard") = False
            Session("AllowDelete_CreditCard") = False
            Session("AllowDiscount_CreditCard") = False
        End Try

    End Sub
    ''' <summary>
    ''' Applies the session permissions to the links and grid columns. hdnMode, either "New" or
    ''' "Edit", decides which permission governs lnkSave.
    ''' </summary>
    Private Sub fp_SetSecurity()
        ' AllowAddNew_CreditCard is not set by fp_GetCreditCardPaymentSecurity. A missing session
        ' value compares equal to False here, so an unset permission counts as denied.
        If Session("AllowAddNew_CreditCard") = False Then
            ' The onclick handler stops the link in the browser as well as disabling the server
            ' control.
            lnkNew.Attributes.Add("onclick", "javascript: return false;")
            lnkNew.Enabled = False
            If hdnMode.Value = "New" Then
                lnkSave.Attributes.Add("onclick", "javascript: return false;")
                lnkSave.Enabled = False
                lnkSave.Visible = False
            Else
                lnkSave.Enabled = True
                lnkSave.Visible = True
            End If

            lnkNew.Visible = False
        End If
        If Session("AllowDelete_CreditCard") = False Then
            lnkDelete.Visible = False
            ' Hides the last items column and the second- and third-last accounts columns. The
            ' Else branch shows the same three positions, so both branches must name the same
            ' columns.
            gridItems.Columns(gridItems.Columns.Count - 1).Visible = False
            gridAccountss.Columns(gridAccountss.Columns.Count - 2).Visible = False
            gridAccountss.Columns(gridAccountss.Columns.Count - 3).Visible = False

        Else
            lnkDelete.Visible = True
            gridItems.Columns(gridItems.Columns.Count - 1).Visible = True
            gridAccountss.Columns(gridAccountss.Columns.Count - 2).Visible = True
            gridAccountss.Columns(gridAccountss.Columns.Count - 3).Visible = True
        End If

        ' This block runs last, so its lnkSave settings win over those above. When update is
        ' denied it sets lnkSave in every mode; when update is allowed it sets lnkSave only in
        ' Edit mode.
        If Session("AllowUpdate_CreditCard") = False Then
            If hdnMode.Value = "Edit" Then
                lnkSave.Attributes.Add("onclick", "javascript: return false;")
                lnkSave.Enabled = False
                lnkSave.Visible = False
            Else
                lnkSave.Enabled = True
                lnkSave.Visible = True
            End If
        Else
            If hdnMode.Value = "Edit" Then
                lnkSave.Enabled = True
                lnkSave.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-sorts the accounts grid from its ViewState copy and rebinds the items grid unsorted. Both
    ''' happen only when the accounts source is in ViewState.
    ''' </summary>
    Private Sub gridAccountss_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridAccountss.Sorting
        AddNewAccountRow(False)
        AddNewItemRow(False)

        ' fp_toggle flips on every sort event, whichever grid raised it.
        fp_toggle = Not fp_toggle
        ' Marks that this postback sorted the accounts grid; gridItems_Sorting sets it to False on
        ' its plain re-sort path.
        hdnAccountsOnly.Value = "True"

        If Not (Me.ViewState("fdt_AccountsSource") Is Nothing) Then
            fp_BindGrid(Me.ViewState("fdt_AccountsSource"), gridAccountss, e.SortExpression.ToString())

            If Not (Me.ViewState("fdt_ItemsSource") Is Nothing) Then
                fp_BindGrid(Me.ViewState("fdt_ItemsSource"), gridItems, "")
            End If
        End If
    End Sub
    ''' <summary>
    ''' When hdnIsSystem holds a value, fp_APReimbTable is called with the transaction ID and
    ''' reimbursable amount, and the sort expression is not used. Otherwise the items grid is
    ''' re-sorted from ViewState.
    ''' </summary>
    Private Sub gridItems_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridItems.Sorting
        AddNewAccountRow(False)
        AddNewItemRow(False)

        fp_toggle = Not fp_toggle
        If hdnIsSystem.Value <> "" Then
            If (hdnIsSystem.Value = "-1") Then
                If Not (Me.ViewState("fdt_ItemsSource") Is Nothing) Then
                    Dim tblAPItems As DataTable
                    tblAPItems = Me.ViewState("fdt_ItemsSource")
                    ' With the "-1" flag and an empty items table, Save is disabled before
                    ' fp_APReimbTable runs.
                    If tblAPItems.Rows.Count = 0 Then
                        lnkSave.Enabled = False
                    End If
                    ' A blank amount becomes 0; a non-numeric one makes CDec throw, and nothing in
                    ' this handler catches it.
                    fp_APReimbTable(hdnAPTransID.Value, CDec(If(hdnReImbursableAmount.Value = "", "0", hdnReImbursableAmount.Value)))
                Else
                    fp_APReimbTable(hdnAPTransID.Value, CDec(If(hdnReImbursableAmount.Value = "", "0", hdnReImbursableAmount.Value)))
                End If
            Else
                fp_APReimbTable(hdnAPTransID.Value, CDec(If(hdnReImbursableAmount.Value = "", "0", hdnReImbursableAmount.Value)))
            End If
        Else
            hdnAccountsOnly.Value = "False"
            If Not (Me.ViewState("fdt_ItemsSource") Is Nothing) Then
                fp_BindGrid(Me.ViewState("fdt_ItemsSource"), gridItems, e.SortExpression.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the account's AccountTypeID. With IsAccountTypeID it returns that value; otherwise
    ''' it writes the matching AccountLineIDType and AccountLineID into APTransactionDetails. The
    ''' return value is the AccountTypeID text, False after any error, or True in every other case,
    ''' including a blank APTransactionID.
    ''' </summary>
    Private Function fp_PutAccountLineDetails(ByVal AccountID As String, ByVal AccountLineID As String, Optional ByVal IsUpdate As Boolean = False, Optional ByVal APTransactionID As String = "", Optional ByVal IsAccountTypeID As Boolean = False)
        Dim strSQL, strAccountLineIDType, strIsBalanceSheet As String
        Try

            strSQL = ""
            strAccountLineIDType = ""
            strIsBalanceSheet = ""
            ' Single quotes are doubled so the account ID stays inside the quoted literal.
            strSQL = "Select AccountTypeID from AccountList where AccountID ='" + Replace(AccountID, "'", "''") + "'"
            strIsBalanceSheet = mdlGDataAccess.gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))
            If Not IsAccountTypeID Then
                If APTransactionID <> "" Then
                    ''***Dont rearrange below code, we need to execute the sql to populate Account list 
                    If strIsBalanceSheet <> "" Then
                        ' Type "1" maps to line type "4" and "0" maps to "0". Any other type, or
                        ' none, leaves the line type empty, and both columns are then written as
                        ' NULL.
                        If strIsBalanceSheet = "1" Then
                            strAccountLineIDType = "4"
                        ElseIf strIsBalanceSheet = "0" Then
                            strAccountLineIDType = "0"
                        End If
                    End If

                    strSQL = "Update APTransactionDetails set AccountLineIDType="

                    If (Not String.IsNullOrEmpty(strAccountLineIDType.Trim)) Then
                        strSQL = strSQL & "'" & strAccountLineIDType.Trim & "',"
                    Else
                        strSQL = strSQL & " NULL ,"
                    End If

                    strSQL = strSQL & "AccountLineID="

                    ' AccountLineID is written only when both it and the line type are non-blank.
                    ' Example: type "1" and line "A1" give "set
                    ' AccountLineIDType='4',AccountLineID='A1'".
                    If (Not String.IsNullOrEmpty(AccountLineID.Trim)) Then
                        If (Not String.IsNullOrEmpty(strAccountLineIDType.Trim)) Then
                            strSQL = strSQL & "'" & Replace(AccountLineID.Trim, "'", "''") & "'"
                        Else
                            strSQL = strSQL & " NULL "
                        End If
                    Else
                        strSQL = strSQL & " NULL "
                    End If

                    ' With IsUpdate, APTransactionID is matched against APTransDetailID, so only
                    ' one detail row is set. Otherwise every row of the transaction for this
                    ' account is set, except rows whose HasTE is -1.
                    If IsUpdate Then
                        strSQL = strSQL & " where APTransDetailID="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            ' Guid.Parse throws on a value that is not a GUID. The Catch below
                            ' logs it, and the function returns False with nothing written.
                            strSQL = strSQL & " {guid {" & Guid.Parse(APTransactionID).ToString("D") & "}}"
                        Else
                            strSQL = strSQL & " '{" & Replace(APTransactionID, "'", "''") & "}'"
                        End If

                    Else
                        strSQL = strSQL & " Where (HasTE <> -1 or HasTE is null) AND APTransactionID="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            strSQL = strSQL & " {guid {" & Guid.Parse(APTransactionID).ToString("D") & "}}"
                        Else
                            strSQL = strSQL & " '{" & Replace(APTransactionID, "'", "''") & "}'"
                        End If

                        strSQL = strSQL & " AND ThisAccountID='" & Replace(AccountID, "'", "''") & "'"
                    End If

                    mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

                End If
            Else
                Return strIsBalanceSheet
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Loads the list that lnkNext_Click and lnkPrevious_Click move through and stores it in
    ''' Session("CreditCards"), replacing any earlier list.
    ''' </summary>
    Private Sub GetAllCreditCardTransactions()
        Dim Ssql As String

        Ssql = ""
        Dim AddDistinct As Boolean = False

        Ssql = AllCreditCardTransactionsSQL()

        Dim fdt_CreditCards As New DataTable
        fdt_CreditCards = mdlGDataAccess.gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), Ssql, True)
        Session("CreditCards") = fdt_CreditCards
    End Sub

    ''' <summary>The card charges and credits and the card bills not yet paid, their dates in the region's form.</summary>
    Friend Shared Function AllCreditCardTransactionsSQL() As String
        Dim Ssql As String

        Ssql = "SELECT Cast(APTransactionID AS nvarchar(50)) as ID,Ref,PayeeID,"

        ' PayeeType 0 shows as Vendor, 1 as Employee, and any other value, including NULL, as
        ' Client.
        Ssql = Ssql & "Case When PayeeType=" & 0 & " Then 'Vendor' else Case When PayeeType=" & 1 & " then 'Employee' else 'Client' End End AS PayeeType,"

        ' The date style follows the current region, matched by its upper-cased display name. SQL
        ' Server style 101 gives mm/dd/yyyy, 104 gives dd.mm.yyyy and 103 gives dd/mm/yyyy; any
        ' other region gets the column unconverted.
        If (RegionInfo.CurrentRegion.DisplayName.ToString().ToUpper() = "UNITED STATES") Then
            Ssql = Ssql & " CONVERT(nvarchar(15), TransactionDate , 101) AS [TransactionDate]"
        ElseIf (RegionInfo.CurrentRegion.DisplayName.ToString().ToUpper() = "FINLAND") Then
            Ssql = Ssql & " CONVERT(nvarchar(15), TransactionDate , 104) AS [TransactionDate]"
        ElseIf (RegionInfo.CurrentRegion.DisplayName.ToString().ToUpper() = "AUSTRALIA") Then
            Ssql = Ssql & " CONVERT(nvarchar(15), TransactionDate , 103) AS [TransactionDate]"
        Else
            Ssql = Ssql & " TransactionDate AS [TransactionDate]"
        End If

        ' The session's decimal places are inserted as text into both the scale and ROUND; with 2
        ' this reads ROUND(CAST(TransactionAmount AS DECIMAL(32,2)),2).
        Ssql = Ssql + (" ,ROUND(CAST(TransactionAmount AS DECIMAL(32," & HttpContext.Current.Session("DecimalPlacesForAmounts") & "))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Amount ")
        ' Type 9 shows as Charge, 10 as Credit, and anything else as an empty string, which is
        ' what the type -4 rows with no CheckID get.
        Ssql = Ssql + ",Case When TransactionType=" & 9 & " Then 'Charge' else Case When TransactionType=" & 10 & " then 'Credit' else '' End End As TransactionType "

        ' There is no ORDER BY, so the next and previous links follow whatever order the database
        ' returns.
        Ssql = Ssql & "FROM APTransactionTable   WHERE TransactionType=" & 9 & " OR TransactionType=" & 10 & " OR (TransactionType=" & -4 & " AND CheckID IS NULL) ;"
        Return Ssql
    End Function

    ''' <summary>
    ''' Moves to the next transaction in Session("CreditCards") and reloads it with fp_Edit. With no
    ''' current ID it starts at the first row; on the last row the ID stays the same and that entry
    ''' is reloaded.
    ''' </summary>
    Private Sub lnkNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNext.Click
        If Session("CreditCards") IsNot Nothing Then
            Dim fdt_CreditCards As DataTable
            fdt_CreditCards = DirectCast(Session("CreditCards"), DataTable)
            If fdt_CreditCards.Rows.Count > 0 Then
                Dim fdr_row() As DataRow
                Dim iindex As Integer
                If hdnAPTransID.Value = "" Then
                    hdnAPTransID.Value = fdt_CreditCards.Rows(0).Item("ID").ToString()
                    txtPreviousChecks.Text = "Previous Entries"
                Else
                    ' The current ID must be in the list, since fdr_row(0) needs a match. Quotes
                    ' are doubled for the Select filter.
                    fdr_row = fdt_CreditCards.Select("ID ='" & Replace(hdnAPTransID.Value, "'", "''") & "'")
                    iindex = fdt_CreditCards.Rows.IndexOf(fdr_row(0))
                    ' Example: with three rows and the current one at index 2, the ID does not
                    ' change.
                    If iindex < fdt_CreditCards.Rows.Count - 1 Then
                        hdnAPTransID.Value = fdt_CreditCards.Rows(iindex + 1).Item("ID").ToString()
                        txtPreviousChecks.Text = "Previous Entries"
                    End If
                End If
                txtPreviousChecks.Focus()
                fp_Edit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like lnkNext_Click but one row back. With no current ID it also starts at the first
    ''' row, and on the first row the same entry is reloaded.
    ''' </summary>
    Private Sub lnkPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click
        If Session("CreditCards") IsNot Nothing Then
            Dim fdt_CreditCards As DataTable
            fdt_CreditCards = DirectCast(Session("CreditCards"), DataTable)
            If fdt_CreditCards.Rows.Count > 0 Then
                Dim fdr_row() As DataRow
                Dim iindex As Integer
                If hdnAPTransID.Value = "" Then
                    hdnAPTransID.Value = fdt_CreditCards.Rows(0).Item("ID").ToString()
                    txtPreviousChecks.Text = "Previous Entries"
                Else
                    fdr_row = fdt_CreditCards.Select("ID ='" & Replace(hdnAPTransID.Value, "'", "''") & "'")
                    iindex = fdt_CreditCards.Rows.IndexOf(fdr_row(0))
                    If iindex <> 0 Then
                        hdnAPTransID.Value = fdt_CreditCards.Rows(iindex - 1).Item("ID").ToString()
                        txtPreviousChecks.Text = "Previous Entries"
                    End If
                End If
                txtPreviousChecks.Focus()
                fp_Edit()
            End If
        End If
    End Sub
End Class
