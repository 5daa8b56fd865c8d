Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class APWriteChecks
    Inherits BasePage

    ''' <summary>
    ''' Each of fp_APReimbTable and fp_APItemTable rebuilds this adapter with its own SELECT.
    ''' Whichever ran last holds the command that filled the "TimeExpense" table.
    ''' </summary>
    Private da_APItemTable As OleDbDataAdapter
    ''' <summary>
    ''' When True, both loaders select a literal 0 as ItemAmount. fp_Save skips every item row whose
    ''' ItemAmount is 0, so rows loaded this way post no item lines. fp_APReimbTable also emits no
    ''' AmtApplied column in that case.
    ''' </summary>
    Private fbIsVoid As Boolean


    ''' <summary>
    ''' Loads the ExpenseLog rows whose transactions are type-20 detail rows on the vendor bills
    ''' this transaction touches. For each row it computes an AmtApplied share of pCheckAmt in
    ''' proportion to that row's amount over the type-20 total, then binds the result to gridItems.
    ''' Three queries chain: bill IDs, then the type-20 total and transaction IDs, then the item
    ''' join.
    ''' </summary>
    Private Sub fp_APReimbTable(Optional ByVal APTransDetailID As String = "", Optional pCheckAmt As Decimal = 0)
        Try
            Dim ldt_APTrans As DataTable
            Dim lsWhere As String
            Dim lsWhereAP As String = Nothing
            Dim lsWhereApTransID As String = Nothing
            Dim lsWhereADTransID As String = Nothing
            Dim lsNumberFormat As String
            Dim ldCheckTotal As Decimal
            Dim lsSQLAP As String
            Dim ii As Integer
            Dim jj As Integer
            ' "1=1" lets the optional filter be appended with a leading AND. An empty
            ' APTransDetailID leaves the first query spanning every detail row.
            lsWhere = " WHERE 1=1 "
            If APTransDetailID <> "" Then
                Dim lgTransID As Guid
                ' Parsing and re-emitting the value normalises its text before it goes into the
                ' SQL. Input that does not parse is replaced by Guid.Empty rather than passed
                ' through.
                If Guid.TryParse(APTransDetailID, lgTransID) Then
                    APTransDetailID = lgTransID.ToString()
                Else
                    APTransDetailID = Guid.Empty.ToString()
                End If
                ' Only JET gets the {guid {...}} literal here; every other provider gets a quoted,
                ' braced string. The loops below test for "SQL" instead, so a provider that is
                ' neither takes the guid-literal form there.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsWhere &= " AND APTransactionID = {guid {" & APTransDetailID & "}}"
                Else
                    lsWhere &= " AND APTransactionID = '{" & APTransDetailID & "}'"
                End If
            End If
            ' Collects the distinct vendor bills on this transaction's detail rows, leaving out
            ' its own type-20 rows.
            ldt_APTrans = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT Distinct VendorBillID  FROM APTransactionDetails" & lsWhere & "  AND TransactionType<>" & 20, True)
            For ii = 0 To ldt_APTrans.Rows.Count - 1
                ' lsWhereAP starts as Nothing, which VB compares equal to "". The first row
                ' therefore opens the parenthesis and later rows append OR terms: bills A and B
                ' give "(VendorBillID='A' OR VendorBillID='B'".
                If lsWhereAP = "" Then
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        lsWhereAP = " (VendorBillID='" & Convert.ToString(ldt_APTrans.Rows(ii)("VendorBillID")) & "'"
                    Else
                        lsWhereAP = "(VendorBillID={guid {" & ldt_APTrans.Rows(ii)("VendorBillID").ToString & "}}"
                    End If
                Else
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        lsWhereAP = lsWhereAP & " OR " & "VendorBillID='" & ldt_APTrans.Rows(ii)("VendorBillID").ToString & "'"
                    Else
                        lsWhereAP = lsWhereAP & " OR " & "VendorBillID={guid {" & ldt_APTrans.Rows(ii)("VendorBillID").ToString & "}}"
                    End If
                End If
            Next
            ' With no bills the filter becomes "(1=0)", which matches nothing. Both queries that
            ' follow stay valid and return no rows.
            If lsWhereAP = "" Then lsWhereAP = "(1=0"
            lsWhereAP = lsWhereAP & ")"
            ' Sums CreditAmount over the type-20 rows of those bills; this sum is the divisor of
            ' AmtApplied below.
            ldCheckTotal = gf_ExecuteQueryScalar("SELECT SUM(CreditAmount)" & _
                                          " FROM APTransactionDetails" & _
                                          " WHERE TransactionType=" & 20 & " AND " & lsWhereAP, CType(Session("cnGlobal"), OleDbConnection), "Double")
            ' Selects the same type-20 rows again, this time for their APTransactionIDs, which are
            ' the keys the ExpenseLog subquery filters on.
            ldt_APTrans = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT APTransactionID FROM APTransactionDetails" & _
                                        " WHERE TransactionType=" & 20 & " AND " & lsWhereAP, True)
            'Add Credit Trans that are match for payment
            For jj = 0 To ldt_APTrans.Rows.Count - 1
                ' Two parallel filters are built here. The unqualified one serves the ExpenseLog
                ' subquery; the AD.-prefixed one serves the outer WHERE on the joined detail
                ' table.
                If lsWhereApTransID = "" Then
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        lsWhereApTransID = "(APTransactionID ='" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "'"
                        lsWhereADTransID = "(AD.APTransactionID ='" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "'"
                    Else
                        lsWhereApTransID = "(APTransactionID ={guid {" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "}}"
                        lsWhereADTransID = "(AD.APTransactionID ={guid {" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "}}"
                    End If
                Else
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        lsWhereApTransID = lsWhereApTransID & " OR APTransactionID ='" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "'"
                        lsWhereADTransID = lsWhereADTransID & " OR AD.APTransactionID ='" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "'"
                    Else
                        lsWhereApTransID = lsWhereApTransID & " OR APTransactionID ={guid {" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "}}"
                        lsWhereADTransID = lsWhereADTransID & " OR AD.APTransactionID ={guid {" & Convert.ToString(ldt_APTrans.Rows(jj)("APTransactionID")) & "}}"
                    End If
                End If
            Next
            ' Uses the same "(1=0" fallback as the bill filter; the ")" appended next closes it.
            If lsWhereApTransID = "" Then lsWhereApTransID = "(1=0"
            If lsWhereADTransID = "" Then lsWhereADTransID = "(1=0"
            lsWhereApTransID = lsWhereApTransID & " )"
            lsWhereADTransID = lsWhereADTransID & " )"
            ' FORMAT below receives a dot-style pattern, so commas are swapped: "#,##0.00" becomes
            ' "#.##0.00".
            lsNumberFormat = CStr(Session("NumberFormat")).Replace(",", ".")
            lsSQLAP = "  SELECT EL.*  FROM ( SELECT ApTransactionID,ExpID AS ItemID,ProjectID,ELDescription AS ItemDescription,ELBillable AS ItemBillable,"
            lsSQLAP &= " ELUnits  AS ItemQuantity,"
            lsSQLAP &= " ELCost AS ItemCost,"
            ' SQL Server rounds cost times units to the session's decimal places, and AmtApplied
            ' scales that rounded amount by pCheckAmt divided by the type-20 total. At 2 places,
            ' cost 10 and units 3 give ItemAmount 30; with a total of 120 and pCheckAmt 60,
            ' AmtApplied is 30/120*60 = 15.00.
            If fbIsVoid Then
                lsSQLAP &= " 0 AS ItemAmount,"
            Else
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsSQLAP &= "ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4)),"
                    lsSQLAP += System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                    lsSQLAP &= "ROUND(CAST((((ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4)),"
                    lsSQLAP += System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & "))"
                    lsSQLAP &= "/" & gf_CleanNumber(ldCheckTotal) & ")"
                    lsSQLAP &= "*" & gf_CleanNumber(pCheckAmt) & ") AS DECIMAL(32,4)),"
                    lsSQLAP += System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS AmtApplied,"
                Else
                    ' Other providers build both columns with FORMAT and the session pattern
                    ' instead of ROUND.
                    lsSQLAP &= "FORMAT(ELCost*ELUnits,'" & lsNumberFormat & "')  AS ItemAmount,"
                    lsSQLAP &= "FORMAT((((FORMAT(ELCost*ELUnits,'" & lsNumberFormat & "'))" & _
                    "/" & gf_CleanNumber(ldCheckTotal) & ")" & _
                    "*" & gf_CleanNumber(pCheckAmt) & ")," & _
                    "'" & lsNumberFormat & "')  AS AmtApplied,"
                End If
            End If

            lsSQLAP &= " ELID AS ItemRecordID,LastUpdated,'EL' AS DATATbl,1 AS SavedEntry,'' AS ProjectName,"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' A null ExpenseAccountID falls back to the session default expense account. This
                ' matters because the join below matches on Account.
                lsSQLAP += " ISNULL(ExpenseAccountID,'" & System.Web.HttpContext.Current.Session("cDefaultExpenseAccount") & "') AS Account"
            Else
                lsSQLAP += " IIF(ISNULL(ExpenseAccountID),'" & System.Web.HttpContext.Current.Session("cDefaultExpenseAccount") & "',ExpenseAccountID) AS Account"
            End If
            lsSQLAP &= " ,ClassID,-1 AS HasTE,VendorBillID,'Expense' As ItemType,'Edit' As Mode FROM ExpenseLog "
            If UCase(Session("gs_DataProvider")) = "SQL" Then lsSQLAP &= "   WHERE  " & lsWhereApTransID & "" Else lsSQLAP &= "   WHERE  " & lsWhereApTransID & ""
            ' Each ExpenseLog row must match a detail row with the same transaction, the same
            ' account and the same class. Two null classes count as a match.
            lsSQLAP &= " )  EL INNER JOIN APTransactionDetails AD ON "
            Dim lsJoinAPTransID As String = "AND EL.ApTransactionID = AD.ApTransactionID "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQLAP &= " EL.Account=AD.ThisAccountID " & lsJoinAPTransID & " WHERE  (AD.CLASSid=EL.ClassID  OR (AD.ClassID IS NULL AND EL.ClassID IS NULL) )  AND  " & lsWhereADTransID & ""
            Else
                lsSQLAP &= " EL.Account=AD.ThisAccountID " & lsJoinAPTransID & "  WHERE (AD.CLASSid=EL.ClassID  OR (AD.ClassID IS NULL AND EL.ClassID IS NULL) )   AND   " & lsWhereADTransID & ""
            End If

            ' The command builder attaches to the adapter so that insert, update and delete
            ' commands can be generated from this SELECT.
            da_APItemTable = New OleDbDataAdapter(lsSQLAP, CType(Session("cnGlobal"), OleDbConnection))
            Dim cb As OleDbCommandBuilder
            cb = New OleDbCommandBuilder(da_APItemTable)
            ' Fill adds rows to an existing table, so the old rows are cleared first. Otherwise
            ' rows from an earlier load would pile up.
            If ds_APItemTable.Tables("TimeExpense") IsNot Nothing Then
                ds_APItemTable.Tables("TimeExpense").Rows.Clear()
            End If
            da_APItemTable.Fill(ds_APItemTable, "TimeExpense")
            ' Column 5 of gridItems and the hdnRemGrid flag both follow whether any rows came
            ' back.
            If ds_APItemTable.Tables("TimeExpense").Rows.Count > 0 Then
                gridItems.Columns(5).Visible = True
                hdnRemGrid.Value = "True"
            Else
                hdnRemGrid.Value = "False"
                gridItems.Columns(5).Visible = False
            End If
            gridItems.DataSource = Nothing
            gridItems.DataSource = ds_APItemTable.Tables("TimeExpense")
            gridItems.DataBind()


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the item grid from a UNION ALL of TimeEntry (Activity) and ExpenseLog (Expense) rows
    ''' for one AP transaction, keeps the table in ViewState for fp_Save, and binds it. With
    ''' lb_SchemaOnly it returns only the columns plus one blank Add row.
    ''' </summary>
    Private Sub fp_APItemTable(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransDetailID As String = "")
        Try
            Dim lsSQL As String
            Dim lsWhere As String

            Dim lsNumberFormat As String
            Dim ldrAdd As DataRow
            Dim cb As OleDbCommandBuilder
            Dim liInd As Integer
            ' "1=2" returns no rows but still yields the column schema the grid and the blank row
            ' need.
            If lb_SchemaOnly Then
                lsWhere = " WHERE 1=2 "
            Else
                lsWhere = " WHERE 1=1 "
                If APTransDetailID <> "" Then
                    Dim lgTransID As Guid
                    If Guid.TryParse(APTransDetailID, lgTransID) Then
                        APTransDetailID = lgTransID.ToString()
                    Else
                        APTransDetailID = Guid.Empty.ToString()
                    End If
                    ' Applies the same GUID normalisation and provider split as fp_APReimbTable.
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        lsWhere &= " AND APTransactionID = {guid {" & APTransDetailID & "}}"
                    Else
                        lsWhere &= " AND APTransactionID = '{" & APTransDetailID & "}'"
                    End If
                End If
            End If

            lsSQL = "SELECT ActivityID AS ItemID,ProjectID,TEDescription AS ItemDescription,TEBill AS ItemBillable,"
            lsSQL &= " aHours  AS ItemQuantity,"
            lsSQL &= " TECostRate AS ItemCost,"
            lsNumberFormat = CStr(Session("NumberFormat")).Replace(",", ".")
            If fbIsVoid Then
                lsSQL &= " 0 AS ItemAmount,"
            Else
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsSQL &= "ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4)),"
                    lsSQL += System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                Else
                    lsSQL &= "FORMAT(TECostRate*aHours,'" & lsNumberFormat & "')  AS ItemAmount,"
                End If
            End If
            ' Both halves of the UNION ALL must list the same number of columns in the same order.
            ' ExpenseLog supplies '' for ProjectName to keep the columns aligned, and lsWhere
            ' filters each half.
            lsSQL &= " TEID AS ItemRecordID,LastUpdated,'TE' AS DATATbl,1 AS SavedEntry,ProjectName,ExpenseAccountID as Account,ClassID,-1 AS HasTE,VendorBillID,APTransactionID,'Activity' AS ItemType,'Edit' As Mode FROM TimeEntry " & lsWhere
            lsSQL &= " UNION ALL "
            'Select ExpenseLog information based on APTransactionID(Application) of ExpenseLog
            lsSQL &= "SELECT ExpID AS ItemID,ProjectID,ELDescription AS ItemDescription,ELBillable AS ItemBillable,"
            lsSQL &= " ELUnits  AS ItemQuantity,"
            lsSQL &= " ELCost AS ItemCost,"
            If fbIsVoid Then
                lsSQL &= " 0 AS ItemAmount,"
            Else
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsSQL &= "ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4)),"
                    lsSQL += System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                Else
                    lsSQL &= "FORMAT(ELCost*ELUnits,'" & lsNumberFormat & "')  AS ItemAmount,"
                End If
            End If
            lsSQL &= " ELID AS ItemRecordID,LastUpdated,'EL' AS DATATbl,1 AS SavedEntry,'' AS ProjectName,ExpenseAccountID AS Account,ClassID,-1 AS HasTE,VendorBillID,APTransactionID,'Expense' AS ItemType,'Edit' As Mode FROM ExpenseLog " & lsWhere
            da_APItemTable = New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
            cb = New OleDbCommandBuilder(da_APItemTable)
            If ds_APItemTable.Tables("TimeExpense") IsNot Nothing Then
                ds_APItemTable.Tables("TimeExpense").Rows.Clear()
            End If
            da_APItemTable.Fill(ds_APItemTable, "TimeExpense")

            ' Assigning False to the string Value stores "False". The flag ends as "False" when
            ' rows exist or when it was empty; otherwise any earlier value is kept.
            If ds_APItemTable.Tables("TimeExpense").Rows.Count > 0 Then
                hdnAccountsOnly.Value = False
            End If
            If hdnAccountsOnly.Value = "" Then
                'If No data present initially then Hide the Project,Employee and Quantity columns else show these columns
                hdnAccountsOnly.Value = False
            End If
            ' The loop runs once, from 0 to 0. It adds a single blank row in Add mode with a fresh
            ' ItemRecordID and ItemBillable False, so an empty or schema-only grid still shows one
            ' entry row.
            If lb_SchemaOnly Or ds_APItemTable.Tables("TimeExpense").Rows.Count = 0 Then
                For liInd = 0 To -0
                    ldrAdd = ds_APItemTable.Tables("TimeExpense").NewRow
                    ldrAdd("ItemBillable") = False
                    ldrAdd("ItemRecordID") = Guid.NewGuid

                    ldrAdd("Mode") = "Add"
                    ds_APItemTable.Tables("TimeExpense").Rows.Add(ldrAdd)
                Next
            End If
            ' fp_Save reads this ViewState copy back as fdt_ItemsSource. hdnNoOfRows counts the
            ' blank row as well.
            Me.ViewState("fdt_ItemsSource") = ds_APItemTable.Tables("TimeExpense")
            hdnNoOfRows.Value = ds_APItemTable.Tables("TimeExpense").Rows.Count

            gridItems.DataSource = Nothing
            gridItems.DataSource = ds_APItemTable.Tables("TimeExpense")
            gridItems.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Calls fp_New, then fp_APTransactionDetails and fp_APItemTable with the schema-only flag set
    ''' and no transaction ID, so neither loads saved rows.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        fp_New()
        fp_APTransactionDetails(True, "")
        fp_APItemTable(True, "")
    End Sub
    ''' <summary>
    ''' Deletes in a fixed order: vendor credit, then memorized check, then the write-check details.
    ''' It then logs the event and redirects to a fresh Write Checks page.
    ''' </summary>
    Private Sub lnkDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        Try
            Dim WriteChecksVB As mdlAP.APWriteChecks = New mdlAP.APWriteChecks
            Dim ii As Integer
            Dim lbDeleteTE As Boolean
            ' "TRUE" becomes 1 and then True through CBool; any other value gives False.
            If hdnDeleteTEEntries.Value = "TRUE" Then
                ii = 1
            Else
                ii = 0
            End If
            lbDeleteTE = CBool(ii)
            ' A failed vendor-credit delete returns here, before anything else is deleted.
            If Not fp_DeleteVendorCredit(hdnAPTransID.Value) Then
                Exit Sub
            End If
            ' The first failed memorized-check delete sets a ViewState flag and returns. On the
            ' next click the flag is present, so the delete goes on past the failure; the flag is
            ' cleared once this point is passed.
            If Not Me.fp_DeleteMemorizedCheck(hdnCheckId.Value, 4, False, False) Then
                If Me.ViewState("DeleteMemorizedCheck") Is Nothing Then
                    Me.ViewState("DeleteMemorizedCheck") = True
                    Exit Sub
                End If
            End If
            Me.ViewState("DeleteMemorizedCheck") = Nothing

            ' On the pay-bills path, hdnIsSystem is passed along with True. Otherwise both of
            ' those arguments are False.
            If Me.ViewState("FromPayVB") = True Then
                WriteChecksVB.DeleteWriteCheckDetails(hdnAPTransID.Value, lbDeleteTE, True, hdnIsSystem.Value, False)
            Else
                WriteChecksVB.DeleteWriteCheckDetails(hdnAPTransID.Value, lbDeleteTE, False, False, False)
            End If
            'For Generating Event log
            hdnDeleteTEEntries.Value = "FALSE"
            ' The event is logged with the check number still shown in txtCheckNo before the
            ' redirect.
            WriteToEventLogFile(Session("gs_UserID").ToString, "Write Checks", "Delete", "Check No :" & txtCheckNo.Text)
            Response.Redirect("..\AccountsPayable\WriteChecks.aspx", True)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
End Class
