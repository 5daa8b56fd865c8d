#Region " Imported Namespaces "

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions 'this permits to use the regular expression classes

#End Region 'Imported Namespaces

Partial Public Class PayVendorBills
    Inherits BasePage

    ''' <summary>
    ''' This function process all the page loading events.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Verify if session is for the same session Id
        'if it's different, it is expired
        If Session("ID") <> Session.SessionID Then
            ' Each guard ends the response before any later step runs. The order is session,
            ' edition, page right, then bank account.
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' Permit only if Enterprise.
        If Session("Mode") = "" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise" Or _
            Session("Mode") = "HOST" AndAlso System.Web.HttpContext.Current.Session("gs_ProdFlavorFullName") <> "Enterprise" _
            Then
            ' AndAlso binds tighter than Or. Only modes "" and "HOST" require Enterprise; any
            ' other mode passes this check.
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_ProdFlavorPermissionMessage)
            Response.End()
        End If

        '<CheckSecurity>
        If Session("MainSecurity_PayVendorBills") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        '</CheckSecurity>

        If gp_CheckBankAccountExists(24, "PayVendorBills") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_NotExistBankAccountMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Page)
        txtDecPlaces.Value = System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")

        If Not Page.IsPostBack Then
            hdnAcctDisplayType.Value = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False)
            Session("AcctDisplayType") = hdnAcctDisplayType.Value
            txtDueOnBefore.Text = Now.Date.ToShortDateString()
            txtPaymentDate.Text = Now.Date.ToShortDateString()
            ' This must run before the check below, because it is what sets AllowRead_PayVB.
            fp_GetPayVendorBillsSecurity()

            If Session("AllowRead_PayVB") = False Then
                Me.MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            'get the dropdown lists filled up.
            gp_FillNumofGridRowsDropdown(ddRows)

            GetDisplaySettings()

            ' Depends on hdnAcctDisplayType being set above, since it passes that value to
            ' GetPaymentAccounts.
            fillAjaxDropDown()
            fp_FillPayVBCombo()

            ' Check if the page is called from the payment screen and fill the bill grid accordingly
            'This was done for bug #003295
            If Request.QueryString("FromPayment") IsNot Nothing AndAlso Request.QueryString("FromPayment") = "true" Then
                ViewState("FromPayment") = True
                hdnFromPayment.Value = "true"
                fp_FillGridPayBills(False, "", Request.QueryString("unpaidpaybills"))
            Else
                hdnFromPayment.Value = "false"
                fp_FillGridPayBills(False, "", "")
            End If

            fp_FillGridPreviousPayments("")
            fp_GetPreSelectedAccount()
            ViewState("Toggle") = True
            ViewState("TogglePrePay") = True

            'Delete Orphan Credits
            'If Error during clicking on Cancel button
            fp_DeleteOrphanCredits()

            'FromReminders
            If Request.QueryString("FromReminders") IsNot Nothing AndAlso Request.QueryString("FromReminders") = "true" Then
                rdBillNo.Checked = True
                rdShowAllBills.Checked = False
                If Request.QueryString("billNo") IsNot Nothing Then
                    txtBillNo.Text = Request.QueryString("billNo")
                    ' The refresh handler is called with Nothing as sender and arguments, so it
                    ' must not use them.
                    lnkRefresh_Click(Nothing, Nothing)
                End If
            End If

        End If
        ' Runs on every request, including postbacks, when the check box raised the postback.
        If Request.Form(postEventSourceID) = "chkSelPayBill" Then fp_EnablePayAmtTextBox(False)
        ' This gives the client a lower-case pattern with a two-digit year. For example,
        ' "M/d/yyyy" becomes "m/d/yy".
        currentDateString.Value = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
        'This part of the code is because of Microsoft bug to remember cookies.
        'The error is Microsoft's, but can be resolved by this way.
        If Request("hdnCreditDelete") IsNot Nothing AndAlso Request("hdnCreditDelete") <> "" AndAlso Request("hdnCreditDelete") = "1" Then
            ' The ID is cleared after deleting, so a later postback does not delete the credit
            ' again.
            DeleteCredit(ViewState("DeleteCredit_CheckID"))
            ViewState("DeleteCredit_CheckID") = ""
        End If
    End Sub

    ''The aim of this function is to get a Unpaid VendorBillList
    ''and converted to a WHERE clause to be used in getting unpaidVendorBill list
    ''Single quotes are added around the '{' + @VendorBillID + '}' id for SQL.
    Private Function fp_UnPaidVBInClause(ByVal ls_VendorBillIDList As String) As String
        ' Expects space-separated bill IDs, with or without braces. Tokens that do not parse as a
        ' GUID are skipped, so only parsed GUIDs reach the SQL text. Returns "" for empty,
        ' all-invalid or failing input.
        Try
            Dim ls_VendorBillList As String = ""
            Dim ls_vblist As String() = ls_VendorBillIDList.Split(Chr(32))
            For I As Integer = 0 To ls_vblist.Length - 1
                If ls_vblist(I) <> "" Then
                    ls_vblist(I) = ls_vblist(I).Replace("{", "")
                    ls_vblist(I) = ls_vblist(I).Replace("}", "")
                    Dim lg_VendorBillID As Guid
                    If Not Guid.TryParse(ls_vblist(I), lg_VendorBillID) Then Continue For
                    ' Rewrites the token in the standard hyphenated GUID form, whatever spacing or
                    ' case it arrived in.
                    ls_vblist(I) = lg_VendorBillID.ToString()
                    ls_VendorBillList += " Q.VendorBillID = "
                    ' SQL Server takes a quoted GUID string. The Jet/Access path uses the {guid
                    ' {...}} literal instead.
                    If Session("gs_DataProvider").ToUpper() = "SQL" Then
                        ls_VendorBillList += " '{" + ls_vblist(I) + "}'"
                    Else
                        ls_VendorBillList += " {guid {" + ls_vblist(I) + "}}"
                    End If
                    ls_VendorBillList += " OR "
                End If
            Next
            If ls_VendorBillList <> "" Then
                ' Drops the trailing " OR ". The clause ends with ")" but never opens one, so the
                ' caller must supply the "(". For example, "{a...} x" on SQL gives "
                ' Q.VendorBillID =  '{a...}')".
                ls_VendorBillList = ls_VendorBillList.Remove(ls_VendorBillList.LastIndexOf(" OR "))
                ls_VendorBillList += ")"
            End If
            Return ls_VendorBillList
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' This function sets all the security for this particular page.
    ''' </summary>
    Private Sub fp_GetPayVendorBillsSecurity()

        ' Every right starts granted. Rights are narrowed only when security is on and the user is
        ' not SUPERVISOR.
        Session("AllowRead_PayVB") = True
        Session("AllowPayBills_PayVB") = True
        Session("AllowDiscountsCredits_PayVB") = True
        '<CheckSecurity>
        Dim li_Count As Short
        Dim li_GroupCount As Short
        Dim lby_SecurityArray(2) As Byte
        Dim ls_Temp As String

        If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString().ToUpper() <> "SUPERVISOR" Then
            ls_Temp = _
                gf_GetSecuritySettings(58, Session("gs_UserID").ToString(), CType(Session("cnGlobal"), OleDbConnection), True, False)
            ' A single Replace pass fills only every second gap in a run of pipes. "|||" becomes
            ' "|1||" after one pass and "|1|1|" after two. An empty flag therefore counts as
            ' allowed.
            ls_Temp = ls_Temp.Replace("||", "|1|")
            ls_Temp = ls_Temp.Replace("||", "|1|")
            ls_Temp = ls_Temp.Replace("||", "|1|")
            ' Removes both the first and the last character, so "|1|0|1|" becomes "1|0|1". This
            ' assumes the string also ends with a pipe.
            If Left(ls_Temp, 1) = "|" Then
                ls_Temp = Mid(ls_Temp, 2, ls_Temp.Length - 2)
            End If

            ' Stepping by 2 reads only the single-character flags between pipes. Flags past the
            ' third overflow the array; the Try swallows that, so they are ignored.
            For li_Count = 0 To Len(Trim(ls_Temp)) - 1 Step 2
                Try
                    ' Preset to allowed, so a failed read below leaves the flag at 1.
                    lby_SecurityArray(li_GroupCount) = "1"
                Catch
                    'no need to catch, just use the "defaults" above.
                End Try

                Try
                    lby_SecurityArray(li_GroupCount) = ls_Temp.Substring(li_Count, 1)
                Catch
                    'no need to catch, just use the "defaults" above.
                End Try
                li_GroupCount += 1
            Next

            ' A "0" flag converts to byte 0, which is False and revokes that right. Positions 0, 1
            ' and 2 map to read, pay and discounts/credits.
            If lby_SecurityArray(0) = False Then Session("AllowRead_PayVB") = False
            If lby_SecurityArray(1) = False Then Session("AllowPayBills_PayVB") = False
            If lby_SecurityArray(2) = False Then Session("AllowDiscountsCredits_PayVB") = False

        End If
        '</CheckSecurity>
    End Sub

    ''' <summary>
    ''' This function is used for filling the ajax dropdown
    ''' </summary>
    Private Sub fillAjaxDropDown()
        Dim ls_SQL As String
        Dim odtAjaxTable As AJAXEngine.GetDataTables
        ' Only JET selects the Access engine; any other provider is treated as SQL.
        If Context.Session("gs_DataProvider").ToString.ToUpper() = "JET" Then
            odtAjaxTable = _
            New AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            odtAjaxTable = _
             New AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        If Context.Session("MaximumRecords") IsNot Nothing Then
            odtAjaxTable.MaximumRecords = CInt(Context.Session("MaximumRecords"))
        Else
            ' Without a session limit, the lookup table is capped at 10000 rows.
            odtAjaxTable.MaximumRecords = 10000
        End If

        Context.Session("PayeeIDTable") = odtAjaxTable.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
        ls_SQL = ""

        ls_SQL = BillNumbersSQL()

        Session("BillNumberAjax") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQL, True)
        Context.Session("PaymentAccountsAP") = GetPaymentAccounts("0", hdnAcctDisplayType.Value)
    End Sub

    ''' <summary>The vendor bills, each as "bill number |. vendor".</summary>
    Friend Shared Function BillNumbersSQL() As String
        Dim ls_SQL As String
        If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper() = "SQL" Then
            ' SQL Server concatenates with + and Access with &. Both yield "BillNumber |.
            ' VendorID" as one ID column.
            ls_SQL = "SELECT  BillNumber + ' |. ' +  VendorID    AS ID"
        Else
            ls_SQL = "SELECT  BillNumber & ' |. ' &  VendorID    AS ID"
        End If

        ls_SQL += " FROM VendorBill Order by BillNumber;"
        Return ls_SQL
    End Function

End Class
