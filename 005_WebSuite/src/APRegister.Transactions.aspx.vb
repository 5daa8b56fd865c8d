' Builds and maintains the accounts payable register grid for the account held in Session
' "APAccountID". fp_RefreshForm loads the period's transactions into the grid, then caches the
' project, item, vendor and account lookup tables in session for AJAX lookups. The loaded
' DataTable lives in Session "fdt_APDataSource" and is shared by fp_FillTransactions, AddNewRow
' and fp_CalculateBalance. The opening balance is kept in fdRunningBalance, fdOpenningBalance and
' ViewState. fp_GetAPRegisterSecurity sets the AllowXxx_AP session flags, which gridAP_ItemCommand
' checks before adding a row.
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb

Partial Public Class APRegister
    Inherits BasePage


#Region "   Global variables "



#End Region

#Region "  Page Functions "

    ''' <summary>
    ''' Turns the user's permission string into five session flags, each set to True first and then
    ''' cleared per digit. SUPERVISOR, or running with security off, keeps all five allowed.
    ''' </summary>
    Private Sub fp_GetAPRegisterSecurity()
        Dim l_i_Count As Short
        Dim l_by_arr_Data(5) As Byte
        Dim l_c_SecurityString As String
        Dim l_i_Position As Short

        Try
            'Enable all
            Session.Item("AllowRead_AP") = True
            Session.Item("AllowAddNew_AP") = True
            Session.Item("AllowUpdate_AP") = True
            Session.Item("AllowDelete_AP") = True
            Session.Item("AllowViewDetails_AP") = True

            'Exit sub if not security on
            If Session.Item("gb_SecurityOn") = True And Session.Item("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                'Get the user security settings
                l_c_SecurityString = mdlGProc.gf_GetSecuritySettings(62, Session.Item("gs_UserID").ToString, Session.Item("cnGlobal"), True, False)

                'I replace "||" with "|1|" because if System administration 
                ' security is unchecked then it especif not allows in that pages
                l_c_SecurityString = l_c_SecurityString.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                'Strip out the module id
                If Left(l_c_SecurityString, 1) = "|" Then
                    ' Mid drops both the first and the last character. For example, "|1|0|1|1|0|"
                    ' becomes "1|0|1|1|0", leaving the digits at even offsets.
                    l_c_SecurityString = Mid(l_c_SecurityString, 2, l_c_SecurityString.Length - 2)
                End If

                ' Stepping by 2 reads only the digit positions. For "1|0|1|1|0", offsets 0, 2, 4,
                ' 6 and 8 give 1, 0, 1, 1, 0, which disables AddNew and ViewDetails.
                For l_i_Count = 0 To Len(Trim(l_c_SecurityString)) - 1 Step 2
                    Try
                        ' Each position defaults to 1, so a non-numeric character leaves that
                        ' permission allowed. Past index 5 both assignments throw and are
                        ' swallowed, so extra entries are ignored.
                        l_by_arr_Data(l_i_Position) = CByte("1")
                    Catch
                    End Try
                    Try
                        l_by_arr_Data(l_i_Position) = CByte(l_c_SecurityString.Substring(l_i_Count, 1))
                    Catch
                    End Try

                    l_i_Position += 1
                Next

                'Disable depending on user perms. 
                If l_by_arr_Data(0) = 0 Then Session.Item("AllowRead_AP") = False
                If l_by_arr_Data(1) = 0 Then Session.Item("AllowAddNew_AP") = False
                If l_by_arr_Data(2) = 0 Then Session.Item("AllowUpdate_AP") = False
                If l_by_arr_Data(3) = 0 Then Session.Item("AllowDelete_AP") = False
                If l_by_arr_Data(4) = 0 Then Session.Item("AllowViewDetails_AP") = False

            End If
        Catch ex As Exception
            ' While security is on, a failure to read the settings leaves every flag disabled.
            If Session.Item("gb_SecurityOn") = True Then
                Session.Item("AllowRead_AP") = False
                Session.Item("AllowAddNew_AP") = False
                Session.Item("AllowUpdate_AP") = False
                Session.Item("AllowDelete_AP") = False
                Session.Item("AllowViewDetails_AP") = False
            End If
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Caches lookup DataTables in session for the page's AJAX lookups. Only active records are
    ''' included, with up to 999 rows requested.
    ''' </summary>
    Private Sub fp_BuildAJAXSessions()

        ' add storing in session virable and 
        Dim l_o_AJAXGetDataTables As WebSuite.AJAXEngine.GetDataTables
        ' Only the JET provider is treated as Access; every other provider value goes down the SQL
        ' path.
        If Session.Item("gs_DataProvider").ToString.ToUpper = "JET" Then
            l_o_AJAXGetDataTables = New WebSuite.AJAXEngine.GetDataTables(Context.Session.Item("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            l_o_AJAXGetDataTables = New WebSuite.AJAXEngine.GetDataTables(Context.Session.Item("cnGlobal"), WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
        End If

        l_o_AJAXGetDataTables.FiltersONOFF = True
        l_o_AJAXGetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        Session.Item("APProjectTableAJAX") = l_o_AJAXGetDataTables.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)

        'Items
        Session.Item("APActivityExpense") = l_o_AJAXGetDataTables.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Items, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, False)

        'Vendors
        Session.Item("APVendorID") = l_o_AJAXGetDataTables.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Vendors, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, False)

        Dim str_SQLAccountText As String
        str_SQLAccountText = ""
        Try
            ' Accounts with type 0, inactive accounts, the two fixed account IDs and the
            ' register's own account are excluded. Each row is returned as a single ID column of
            ' the form "id . name | type".
            str_SQLAccountText = "SELECT  AccountID + ' . ' + AccountName + ' | ' +  AccountTypeName AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID= AccountList.AccountTypeID "
            ' Single quotes in the account ID are doubled so the value stays inside its SQL string
            ' literal.
            str_SQLAccountText += "WHERE AccountList.AccountTypeID <> 0 And IsInActive=0 And AccountID <> '3900' AND AccountID <> '12000' AND AccountID <> '" & Convert.ToString(Session.Item("APAccountID")).Replace("'", "''") & "'"

            Dim l_dt_Account As DataTable = mdlGDataAccess.gf_GetDataTable2(Session.Item("cnGlobal"), str_SQLAccountText, True)

            ' If the query returns Nothing, the previous value of "APAcccountIDAJAX" stays in
            ' session.
            If Not l_dt_Account Is Nothing Then
                Session.Item("APAcccountIDAJAX") = l_dt_Account
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, True)
        End Try


    End Sub

    ''' <summary>
    ''' The grid is filled before the lookups are cached, and each step's errors are logged here
    ''' rather than propagated.
    ''' </summary>
    Public Sub fp_RefreshForm()

        Try

            Call fp_FillTransactions()

            ' add to store value in sessions variable in ajax format
            Call fp_BuildAJAXSessions()


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------------
    'Purpose:   Get Last User input From
    '
    '----------------------------------------------------------------------------------------------------
    Private Sub fp_GetLastUserInfo()

        Dim l_str_Result As String

        Dim l_str_UserID As String

        ' Settings are stored per upper-cased user and per AP account, under the key
        ' "APRegister_Setting_" plus the account ID.
        l_str_UserID = UCase(Session.Item("gs_UserID"))
        Dim arr_Values() As String
        l_str_Result = mdlGProc.gf_GetSettings(Session.Item("cnGlobal"), "APRegister_Setting_" & Session.Item("APAccountID") & "", "0", True, l_str_UserID, False)

        ' The stored value is "periodIndex,fromDate,toDate", as written by fp_SaveDisplaySettings.
        ' The default "0" splits into one element, so it takes the "All" branch.
        arr_Values = Split(l_str_Result, ",")
        If UBound(arr_Values) > 1 Then
            ddPeriod.SelectedIndex = arr_Values(0)
            ' For named periods, the saved dates are ignored and the period handler recomputes
            ' them. Only "Custom" restores the saved dates as typed.
            If ddPeriod.SelectedValue <> "Custom" Then
                ddPeriod_SelectedIndexChanged(Nothing, Nothing)
            Else
                txtFromDate.Text = arr_Values(1)
                txtToDate.Text = arr_Values(2)
            End If

        Else
            ddPeriod.SelectedValue = "All"
            ddPeriod_SelectedIndexChanged(Nothing, Nothing)
        End If


    End Sub

    ''' <summary>
    ''' Writes the current period index and date boxes in the comma format that fp_GetLastUserInfo
    ''' parses. Any failure is silently ignored.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim l_Str_Setting As String
        Dim l_strUserID As String

        Try
            l_strUserID = Session.Item("gs_UserID").ToUpper
            l_Str_Setting = ddPeriod.SelectedIndex
            l_Str_Setting = l_Str_Setting + "," + txtFromDate.Text
            l_Str_Setting = l_Str_Setting + "," + txtToDate.Text


            mdlGProc.gf_WriteSettings(Session.Item("cnGlobal"), "APRegister_Setting_" & Session.Item("APAccountID") & "", l_Str_Setting, True, l_strUserID, False)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Queries the AP account's transactions in the chosen date range and seeds the opening
    ''' balance. It then pages and binds the grid, adds a blank row if the page is empty, and shows
    ''' the balance.
    ''' </summary>
    Private Sub fp_FillTransactions()
        Dim ldtAP As DataTable
        Dim l_str_FromDate As String
        Dim l_str_ToDate As String
        Dim l_str_FilterField As String
        Dim l_int_Rows As Short
        Dim l_str_SQLText As String
        Try

            hdnBlankEntryPresent.Value = "false"
            ' Empty date boxes default to today, so CDate below always receives a value.
            If txtFromDate.Text = "" Then
                txtFromDate.Text = Now.Date
            End If
            If txtToDate.Text = "" Then
                txtToDate.Text = Now.Date
            End If

            ' The range is widened by one day each side and then compared with strict > and <. For
            ' 5 to 10 March, the filter becomes > 4 March and < 11 March.
            l_str_FromDate = DateAdd(DateInterval.Day, -1, CDate(txtFromDate.Text))
            l_str_ToDate = DateAdd(DateInterval.Day, 1, CDate(txtToDate.Text))

            l_str_FromDate = mdlGProc.MakeUSDATE(CDate(l_str_FromDate), False)
            l_str_ToDate = mdlGProc.MakeUSDATE(CDate(l_str_ToDate), False)

            ' SQL Server takes dates in quotes, while Jet needs # delimiters around them.
            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then

                l_str_FilterField = " APT.TransactionDate>'" & l_str_FromDate & "'  AND APT.TransactionDate<'" & l_str_ToDate & "'  "
            Else
                l_str_FilterField = " APT.TransactionDate>#" & l_str_FromDate & "#  AND APT.TransactionDate<#" & l_str_ToDate & "#  "
            End If



            l_str_SQLText = "SELECT "
            l_str_SQLText = l_str_SQLText + "M.AptransactionID  AS ID,"
            l_str_SQLText = l_str_SQLText + " MAX(AD.AccountLineID) AS Vendor,MAX(M.TransactionDate) as BillDate ,MAX(AD.DueDate) as DueDate,"
            l_str_SQLText = l_str_SQLText + "SUM(AD.DebitAmount) AS Paid,"
            If Session.Item("gs_DataProvider") = "JET" Then

                ' When the master type is 4 and the detail type differs, the detail type is shown
                ' as the row's Type. Balance is a zero placeholder.
                l_str_SQLText = l_str_SQLText + "CDBL(0.00) AS Balance,IIF( MAX(M.TransactionType)=" & 4 & " AND MAX(AD.TType)<>MAX(M.TransactionType), MAX(AD.TType)"
                l_str_SQLText = l_str_SQLText + ",MAX(M.TransactionType)) AS [Type]"
                l_str_SQLText = l_str_SQLText + ",MAX(CSTR(IIF( ISNULL( M.TransactionMemo),'',M.TransactionMemo))) AS BillMemo"
            Else
                l_str_SQLText = l_str_SQLText + "0.00 AS Balance,CASE WHEN MAX(M.TransactionType)=" & 4 & " AND  MAX(AD.TType)<>MAX(M.TransactionType) THEN  MAX(AD.TType) "
                l_str_SQLText = l_str_SQLText + "ELSE MAX(M.TransactionType) END   AS [Type]"
                l_str_SQLText = l_str_SQLText + ",MAX(CONVERT(  VARCHAR(200),M.Transactionmemo)) AS BillMemo"
            End If
            l_str_SQLText = l_str_SQLText + ",MAX(AD.Account) AS Account"
            l_str_SQLText = l_str_SQLText + ",MAX(M.Ref) AS BillNumber,SUM(AD.CreditAmount) AS Billed,AD.VendorBillID AS VendorBillID,AD.TransactionType AS TransactionType ,"
            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then
                l_str_SQLText = l_str_SQLText + "M.CheckID "
            Else
                l_str_SQLText = l_str_SQLText + "CSTR(IIF(IsNull(M.CheckID),'',M.CheckID))  AS CheckID "
            End If
            l_str_SQLText = l_str_SQLText + ",MIN(AD.HasTE) AS HasTE,MAX(M.CreatedOn) AS CreatedOn "
            l_str_SQLText = l_str_SQLText + "FROM APTransactionTable M INNER JOIN (    "
            'There should be no T.transactiondate filter inside this as we are getting Balance account for T.Transactiondate
            l_str_SQLText = l_str_SQLText + " SELECT D1.APtransactionID,MAX(D2.AccountLineID) AS AccountLineID,  MAX(D2.DebitAmount) AS DebitAmount, D2.TransactionType  AS TType, MAX(D1.DueDate) AS DueDate,"
            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then
                ' If the other side of a transaction touches more than one account, the Account
                ' column shows '-split-' instead of an account ID.
                l_str_SQLText = l_str_SQLText + " CASE WHEN COUNT(D1.ThisAccountID)>1 THEN '-split-' else MAX(D1.ThisAccountID) END AS Account,"
            Else
                l_str_SQLText = l_str_SQLText + " IIF ( COUNT(D1.ThisAccountID)>1 , '-split-' , MAX(D1.ThisAccountID) ) AS Account,"
            End If
            l_str_SQLText = l_str_SQLText + "MAX(D2.CreditAmount) AS CreditAmount,   "
            If Session.Item("gs_DataProvider").ToUpper = "SQL" Then
                l_str_SQLText = l_str_SQLText + "    MAX(Convert(Varchar(MAX), D1.VendorBillID)) AS VendorBillID "
            Else
                l_str_SQLText = l_str_SQLText + "  MAX(CSTR( IIF(ISNULL(D1.VendorBillID),'',D1.VendorBillID))) AS VendorBillID "
            End If
            l_str_SQLText = l_str_SQLText + " ,D2.TransactionType AS TransactionType,MIN(D1.HasTE) as HasTE "
            'Changed on 8th Nov 2018 in output of ap account in AP register report
            ' for splid transaction
            l_str_SQLText = l_str_SQLText + " FROM  AptransactionDetails D1 INNER JOIN"
            ' new filter group for selecting from transaction DAte
            l_str_SQLText = l_str_SQLText + " (SELECT  MAX(APD.AccountLineID) AS AccountLineID,TransactionType,SUM(APD.DebitAmount) AS DebitAmount,SUM(APD.CreditAmount) AS CreditAmount,APTransactionID  FROM ApTransactionDetails APD "
            ' The filter built for the APT alias is reused here with "APT." stripped, so it
            ' applies to the unaliased detail table.
            l_str_SQLText += "WHERE  " & l_str_FilterField.Replace("APT.", "") & "  AND ThisAccountID='" & Convert.ToString(Session.Item("APAccountID")).Replace("'", "''") & "'   GROUP BY APTransactionID,TransactionType  ) D2 ON D1.APtransactionID=D2.AptransactionID  " & _
                "WHERE D1.TransactionType<>D2.TransactionType   Group BY D1.APtransactionID,D2.TransactionType"
            l_str_SQLText = l_str_SQLText + "  ) AD ON AD.APtransactionID=M.AptransactionID  "
            l_str_SQLText = l_str_SQLText + "GROUP BY M.APTransactionID,AD.transactionType,M.CheckID,AD.VendorBillID "
            l_str_SQLText = l_str_SQLText + " UNION ALL "
            ' The AR rows must line up by position with the first SELECT's 16 columns. ID, Vendor,
            ' BillDate, DueDate, Paid, Balance, Type and so on are filled with literals or NULL
            ' where AR has no value.
            l_str_SQLText = l_str_SQLText + "SELECT LinkedRecordID,'',TransactionDate,NULL,DebitAmount,0,TransactionType,ThisAccountID,NULL,'',CreditAmount,NULL,TransactionType,Null,0,LastUpdated AS CreatedOn  "
            l_str_SQLText = l_str_SQLText + "from ArTransactionDetails"
            l_str_SQLText += "  WHERE " & l_str_FilterField.Replace("APT.", "") & " AND ThisAccountID='" & Convert.ToString(Session.Item("APAccountID")).Replace("'", "''") & "' "
            ' Ordering by BillDate and then CreatedOn gives a chronological register.
            l_str_SQLText = l_str_SQLText + " ORDER BY BillDate,CreatedOn"


            ldtAP = New DataTable
            ldtAP = mdlGDataAccess.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), l_str_SQLText, True)

            ' The opening balance is the account balance as of the From date. It is kept in
            ' ViewState so it survives postbacks.
            fdRunningBalance = gf_AccountBalance(Session.Item("APAccountID"), CDate(txtFromDate.Text))

            ViewState.Item("fdRunningBalance") = fdRunningBalance
            fdOpenningBalance = fdRunningBalance
            gridAP.VirtualItemCount = ldtAP.Rows.Count
            gridAP.PageSize = CInt(ddRows.SelectedValue)
            l_int_Rows = 0
            If ldtAP.Rows.Count > 0 Then
                ' This is the last valid page index. With 45 rows and a page size of 20, Floor(44
                ' / 20) = 2, so a current page of 3 is reset to 0.
                l_int_Rows = Math.Floor((ldtAP.Rows.Count - 1) / gridAP.PageSize)
                If gridAP.CurrentPageIndex > l_int_Rows Then
                    gridAP.CurrentPageIndex = 0
                End If
            End If

            ' The table is cached in session so AddNewRow and fp_CalculateBalance can work with it
            ' without querying again.
            Session.Item("fdt_APDataSource") = ldtAP
            fp_BindGrid(ldtAP, gridAP, "")

            'show one blank entry in ap reg grid
            fp_AddDummyRowInAPGrid()

            fp_CalculateBalance()

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try


    End Sub

    ''' <summary>
    ''' Binds a view of the table, sorted ascending or descending according to fp_toggle when a sort
    ''' expression is given. A Nothing table leaves the grid unchanged.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As DataGrid, Optional ByVal pSortExpression As String = "")

        Try

            If Not pDt Is Nothing Then

                Dim lDataView As System.Data.DataView = Nothing
                lDataView = pDt.DefaultView
                If pSortExpression <> "" Then

                    If fp_toggle Then
                        lDataView.Sort = pSortExpression & " ASC"

                    Else
                        lDataView.Sort = pSortExpression & " DESC"

                    End If

                End If

                ' Clearing the DataSource first makes sure the grid rebinds to the new view.
                pGrid.DataSource = Nothing
                pGrid.DataSource = lDataView
                pGrid.DataBind()
            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub

    ''' <summary>
    ''' When the current page shows no rows, a blank entry is appended so the user has a row to type
    ''' into.
    ''' </summary>
    Private Sub fp_AddDummyRowInAPGrid()
        If gridAP.Items.Count = 0 Then
            'add dummyrow
            Call AddNewRow(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Appends a blank row dated today to the session table and moves to the page that holds it. It
    ''' then re-reads the opening balance, rebinds and recalculates. Nothing happens if no table is
    ''' cached.
    ''' </summary>
    Private Sub AddNewRow(Optional AddNewRecord As Boolean = False, Optional isUpdate As Boolean = False)

        Try

            Dim ldtAP As DataTable
            Dim lrowData As System.Data.DataRow

            If Not Session.Item("fdt_APDataSource") Is Nothing Then
                ldtAP = Session.Item("fdt_APDataSource")

                Dim l_int_Rows As Integer
                Dim ll_int_Loop As Short

                ll_int_Loop = 0

                If ldtAP.Rows.Count > 0 Then '''for editrow
                    For l_int_Rows = 0 To gridAP.Items.Count - 1


                    Next
                End If
                '' for addnew row

                If AddNewRecord OrElse ldtAP.Rows.Count = 0 Then

                    ' These hidden fields tell the client that a blank entry exists and should be
                    ' selected.
                    hdnSelectNewAddRow.Value = "true"
                    hdnBlankEntryPresent.Value = "true"
                    lrowData = ldtAP.NewRow()
                    lrowData("BillDate") = Now.ToShortDateString
                    ldtAP.Rows.Add(lrowData)

                    ' This jumps to the last page. With 41 rows and a page size of 20, Ceiling(41
                    ' / 20) - 1 = 2.
                    gridAP.CurrentPageIndex = CInt(Math.Ceiling(ldtAP.Rows.Count / gridAP.PageSize)) - 1

                End If
                Session.Item("fdt_APDataSource") = ldtAP

                fdRunningBalance = gf_AccountBalance(Session.Item("APAccountID"), CDate(txtFromDate.Text))
                fdOpenningBalance = fdRunningBalance
                ViewState.Item("fdRunningBalance") = fdRunningBalance

                fp_BindGrid(ldtAP, gridAP, "")

                fp_CalculateBalance()

            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub

    ''' <summary>
    ''' Computes the register balance and colours negative values red.
    ''' </summary>
    Private Sub fp_CalculateBalance()
        Dim ldec_AccountBalance As Decimal

        Try

            Dim ldec_BilledTotal As Decimal
            Dim ldec_PaidTotal As Decimal
            Dim ldtAP As DataTable
            Dim ObjPaid As Object
            Dim ObjBilled As Object


            ' The grid totals cover only the rows on the current page, and these calls also fill
            ' the footer labels. The displayed balance is computed below from the whole session
            ' table.
            ldec_BilledTotal = fp_TotalAmountGrid("lblBilled", True)
            ldec_PaidTotal = fp_TotalAmountGrid("txtPaid", True)

            ldec_AccountBalance = (ldec_BilledTotal - ldec_PaidTotal) + fdOpenningBalance

            ldtAP = Session.Item("fdt_APDataSource")

            ' Compute returns DBNull when no row matches, which is mapped to 0 below. ObjPaid
            ' holds the Billed sum and ObjBilled holds the Paid sum.
            ObjPaid = ldtAP.Compute("Sum(Billed)", "Billed IS NOT NULL OR Billed=''")
            ObjBilled = ldtAP.Compute("Sum(Paid)", "Paid IS NOT NULL OR Paid=''")


            ' Billed minus Paid plus the opening balance. For example, Billed 500 and 200, Paid
            ' 300 and an opening balance of 100 give 700 - 300 + 100 = 500.
            ldec_AccountBalance = If(ObjPaid Is DBNull.Value, 0, CDec(ObjPaid)) - If(ObjBilled Is DBNull.Value, 0, CDec(ObjBilled))


            ldec_AccountBalance = ldec_AccountBalance + fdOpenningBalance

            lblNumBalance.Text = ldec_AccountBalance.ToString("c")
            If ldec_AccountBalance < 0 Then
                lblNumBalance.ForeColor = System.Drawing.Color.FromArgb(235, 75, 48)
            Else
                lblNumBalance.ForeColor = System.Drawing.Color.Black
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Sums the Billed labels or the Paid text boxes across the grid's current items, counting
    ''' empty text as 0. Any other control ID yields 0.
    ''' </summary>
    Private Function fp_TotalAmountGrid(ByVal cntrlID As String, Optional ByVal assignFooter As Boolean = False) As Decimal
        Dim ldecTotalAmount As Decimal = 0
        Dim loopGrids As Integer


        For loopGrids = 0 To gridAP.Items.Count - 1
            If cntrlID = "lblBilled" Then
                ldecTotalAmount = ldecTotalAmount + CDec(IIf(String.IsNullOrEmpty(CType(gridAP.Items(loopGrids).FindControl(cntrlID), Label).Text), 0, CType(gridAP.Items(loopGrids).FindControl(cntrlID), Label).Text))

            ElseIf cntrlID = "txtPaid" Then
                ldecTotalAmount = ldecTotalAmount + CDec(IIf(String.IsNullOrEmpty(CType(gridAP.Items(loopGrids).FindControl(cntrlID), TextBox).Text), 0, CType(gridAP.Items(loopGrids).FindControl(cntrlID), TextBox).Text))

            End If


        Next

        If assignFooter Then
            Dim footerControlName As String = ""
            Dim loopIndex As Integer
            If cntrlID = "lblBilled" Then
                footerControlName = "lblTotalBilledAmount"
            ElseIf cntrlID = "txtPaid" Then
                footerControlName = "lblTotalPaidAmount"
            End If
            ' The footer is taken as the second-to-last child of the grid's inner table. Its total
            ' label is filled using the session's decimal places for amounts.
            loopIndex = gridAP.Controls(0).Controls.Count
            Dim footerItem As DataGridItem = CType(gridAP.Controls(0).Controls(loopIndex - 2), DataGridItem)
            CType(footerItem.FindControl(footerControlName), Label).Text = FormatCurrency(ldecTotalAmount, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End If
        Return ldecTotalAmount
    End Function

    ''' <summary>
    ''' Only AddNew acts immediately, after checking AllowAddNew_AP. The other commands just record
    ''' the operation in ViewState.
    ''' </summary>
    Private Sub gridAP_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAP.ItemCommand

        If e.CommandArgument = "AddNew" Then

            If Session.Item("AllowAddNew_AP") = False Then

                Alert.Show("You do not have permission to add record.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            AddNewRow(True, False)

        ElseIf e.CommandArgument = "SelectRow" Then
            ViewState.Item("Operation") = "Select"

        ElseIf e.CommandName = "DeleteRow" Then
            ViewState.Item("Operation") = "DeleteRow"

        ElseIf e.CommandArgument = "EditRow" Then

            ViewState.Item("Operation") = "EditRow"

        End If

    End Sub

#End Region

End Class
