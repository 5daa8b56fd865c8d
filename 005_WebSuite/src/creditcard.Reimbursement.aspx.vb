' Code-behind for a credit card reimbursement page, as the partial class CreditCard deriving from
' BasePage. Edits in the accounts grid are copied into a DataTable kept in ViewState under
' "fdt_AccountsSource", and the grid is rebound from that table. Account and item lines are
' deleted through APWriteChecks against the payment account held in hdnPayAcctID. fp_APReimbTable
' finds imported credit card transactions (type 20) and loads the matching expense log lines into
' gridItems, giving each line its proportional share of a payment amount. Database access uses the
' session connection "cnGlobal", and the SQL dialect is chosen from "gs_DataProvider".
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.OleDb
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Public Class CreditCard
    Inherits BasePage

#Region " Web Form Designer Generated Code "
    ''' <summary>
    ''' Save does no validation or grid syncing here; it hands off entirely to fp_ReConcile.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_ReConcile()
    End Sub
    ''' <summary>
    ''' Copies every edited grid row back into the ViewState table, optionally appends one blank
    ''' "Add" row, then saves and rebinds. If the ViewState table is missing, nothing happens and
    ''' the grid is not rebound.
    ''' </summary>
    Private Sub AddNewAccountRow(Optional ByVal AddNewRecord As Boolean = False)
        If (ViewState("fdt_AccountsSource") IsNot Nothing) Then
            Dim fdt_Accounts As DataTable = CType(ViewState("fdt_AccountsSource"), DataTable)
            If (fdt_Accounts.Rows.Count > 0) Then
                ' Grid rows are matched to table rows by index, so the grid must hold at least as
                ' many rows, in the same order, as the table.
                For iRow As Integer = 0 To fdt_Accounts.Rows.Count - 1
                    fdt_Accounts.Rows(iRow)("DebitAccountID") = CType(Me.gridAccountss.Rows(iRow).FindControl("hdnAccountID"), HiddenField).Value
                    fdt_Accounts.Rows(iRow)("TransactionMemo") = CType(Me.gridAccountss.Rows(iRow).FindControl("txtMemo"), TextBox).Text
                    ' A blank amount is stored as 0 so that CDbl never sees an empty string.
                    fdt_Accounts.Rows(iRow)("DebitAmount") = CDbl(If(CType(Me.gridAccountss.Rows(iRow).FindControl("txtAccountAmount"), TextBox).Text = "", "0", mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(Me.gridAccountss.Rows(iRow).FindControl("txtAccountAmount"), TextBox).Text)))
                    ' A blank class selection is stored as DBNull rather than an empty string.
                    fdt_Accounts.Rows(iRow)("CLassID") = If(CType(Me.gridAccountss.Rows(iRow).FindControl("ddClassAcct"), DropDownList).SelectedValue <> "", CType(Me.gridAccountss.Rows(iRow).FindControl("ddClassAcct"), DropDownList).SelectedValue, System.DBNull.Value)
                    Me.gridAccountss.Rows(iRow).Cells(6).Text = fdt_Accounts.Rows(iRow)("CLassID").ToString
                    fdt_Accounts.Rows(iRow)("Mode") = CType(Me.gridAccountss.Rows(iRow).FindControl("hdnOperationMode"), HiddenField).Value
                    fdt_Accounts.Rows(iRow)("AccountLineID") = CType(Me.gridAccountss.Rows(iRow).FindControl("txtName"), TextBox).Text
                Next
            End If
            If (AddNewRecord) Then
                ' This loop always runs exactly once, so one blank row is added per call.
                For iRow As Integer = 0 To 0
                    Dim NewRow As DataRow
                    NewRow = fdt_Accounts.NewRow
                    ' A fresh GUID gives the new line its APTransDetailID, which is the same
                    ' column DeleteAccounts later passes as the line ID.
                    NewRow("APTransDetailID") = System.Guid.NewGuid
                    NewRow("Mode") = "Add"
                    fdt_Accounts.Rows.Add(NewRow)
                Next
            End If
            ' The table is written back before rebinding so the copied edits and any new row
            ' survive the next postback.
            ViewState("fdt_AccountsSource") = fdt_Accounts
            Call fp_BindGrid(fdt_Accounts, Me.gridAccountss, "")
        End If
    End Sub
    ''' <summary>
    ''' Each row in the table is deleted as its own line, with its DebitAmount, against the current
    ''' payment account.
    ''' </summary>
    Private Sub DeleteAccounts(ByVal acntsDT As DataTable, ByVal apTransId As String)

        Dim apCls As New WebSuite.mdlAP.APWriteChecks
        Dim PayAcctID As String = Me.hdnPayAcctID.Value
        For Each acntRw As DataRow In acntsDT.Rows
            ' The final True marks these as account lines; DeleteItems passes False for item
            ' lines.
            apCls.DeleteLineItem(apTransId, acntRw.Item("APTransDetailID").ToString(), acntRw.Item("DebitAmount"), PayAcctID, True)
        Next
    End Sub
    Private Sub DeleteItems(ByVal itemsDT As DataTable, ByVal apTransId As String)
        Dim apCls As New WebSuite.mdlAP.APWriteChecks
        Dim PayAcctID As String = Me.hdnPayAcctID.Value
        For Each itemRw As DataRow In itemsDT.Rows
            apCls.DeleteLineItem(apTransId, itemRw.Item("ItemRecordID").ToString(), itemRw.Item("ItemAmount"), PayAcctID, False)
        Next
    End Sub
    ''' <summary>
    ''' This matches DeleteItems except that each row goes to the credit variant,
    ''' DeleteLineItemCredit.
    ''' </summary>
    Private Sub DeleteItemsCredit(ByVal itemsDT As DataTable, ByVal apTransId As String)
        Dim apCls As New WebSuite.mdlAP.APWriteChecks
        Dim PayAcctID As String = Me.hdnPayAcctID.Value

        'Credit AP function
        For Each itemRw As DataRow In itemsDT.Rows
            apCls.DeleteLineItemCredit(apTransId, itemRw.Item("ItemRecordID").ToString(), itemRw.Item("ItemAmount"), PayAcctID, False)
        Next
    End Sub
    ''' <summary>
    ''' Loads expense log lines linked to type-20 transactions for the same vendor bills as the
    ''' given transaction, or for all transactions when no ID is given. It fills the "TimeExpense"
    ''' table of ds_APItemTable and binds it to gridItems. pCheckAmt is spread over the lines in
    ''' proportion to their amounts.
    ''' </summary>
    Private Sub fp_APReimbTable(Optional ByVal APTransDetailID As String = "", Optional ByVal pCheckAmt As Decimal = 0)
        Dim oCmdBuilder As OleDbCommandBuilder
        Dim whereEmp, sSql, sSql2, sEmployee As String
        Dim sBilled, sBilledAD As String
        Dim dtFunds, dtFunds2 As DataTable
        Dim vendTotalCredit As Decimal
        Try

            ' Starting with 1=1 lets every later filter begin with AND.
            whereEmp = " WHERE 1=1 "


            If APTransDetailID <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    whereEmp = whereEmp & " AND APTransactionID = {guid {" & fp_GuidText(APTransDetailID) & "}}"
                Else
                    whereEmp = whereEmp & " AND APTransactionID = '{" & fp_GuidText(APTransDetailID) & "}'"
                End If
            End If

            ' Collects the vendor bills of ordinary (non type-20) detail rows, which are then used
            ' to find the type-20 rows that share them.
            dtFunds = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT Distinct VendorBillID " & _
                               " FROM APTransactionDetails" & _
                               whereEmp & "  AND TransactionType<>" & 20, True)
            'TransactionType 20 is an an imported Credit card reconcile, VendorBillID contains the payment account
            For i As Integer = 0 To dtFunds.Rows.Count - 1
                ' sEmployee starts as Nothing, which VB treats as equal to "", so the first bill
                ' opens the parenthesis. Two bills a and b give "(VendorBillID='a' OR
                ' VendorBillID='b')".
                If sEmployee = "" Then
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sEmployee = " (VendorBillID='" & fp_GuidText(dtFunds.Rows(i)("VendorBillID")) & "'"
                    Else
                        sEmployee = "(VendorBillID={guid {" & fp_GuidText(dtFunds.Rows(i)("VendorBillID")) & "}}"
                    End If
                Else
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sEmployee = sEmployee & " OR VendorBillID='" & fp_GuidText(dtFunds.Rows(i)("VendorBillID")) & "'"
                    Else
                        sEmployee = sEmployee & " OR VendorBillID={guid {" & fp_GuidText(dtFunds.Rows(i)("VendorBillID")) & "}}"
                    End If
                End If
            Next
            ' With no bills, the predicate becomes "(1=0)", which keeps the SQL valid but matches
            ' no rows.
            If sEmployee = "" Then
                sEmployee = "(1=0"
            End If
            sEmployee = sEmployee & ")"


            ' The total credit over all matching type-20 rows is the denominator for each line's
            ' applied amount.
            vendTotalCredit = gf_ExecuteQueryScalar("SELECT SUM(CreditAmount)" & _
                                    " FROM APTransactionDetails" & _
                                    " WHERE TransactionType=" & 20 & " AND " & sEmployee, CType(Session("cnGlobal"), OleDbConnection), "Double")


            dtFunds2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT APTransactionID" & _
                                " FROM APTransactionDetails" & _
                                " WHERE TransactionType=" & 20 & " AND " & sEmployee, True)
            'TransactionType 20 is an an imported Credit card reconcile, VendorBillID contains the payment account
            For i As Integer = 0 To dtFunds2.Rows.Count - 1
                ' Two parallel lists are built: an unqualified one for the ExpenseLog subquery,
                ' and one prefixed with AD. for the joined APTransactionDetails table.
                If sBilled = "" Then
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sBilled = "(APTransactionID ='" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "'"
                        sBilledAD = "(AD.APTransactionID ='" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "'"
                    Else
                        sBilled = "(APTransactionID ={guid {" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "}}"
                        sBilledAD = "(AD.APTransactionID ={guid {" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "}}"
                    End If
                Else
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sBilled = sBilled & " OR APTransactionID ='" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "'"
                        sBilledAD = sBilledAD & " OR AD.APTransactionID ='" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "'"
                    Else
                        sBilled = sBilled & " OR APTransactionID ={guid {" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "}}"
                        sBilledAD = sBilledAD & " OR AD.APTransactionID ={guid {" & fp_GuidText(dtFunds2.Rows(i)("APTransactionID")) & "}}"
                    End If
                End If
            Next
            If sBilled = "" Then
                sBilled = "(1=0"
                sBilledAD = "(1=0"
            End If
            sBilled = sBilled & " )"
            sBilledAD = sBilledAD & " )"

            ' Commas are changed to dots before the session number format is embedded in the
            ' Access FORMAT calls.
            Dim numberFormat As String = CStr(Session("NumberFormat")).Replace(",", ".")
            sSql = "  SELECT EL.*  FROM ( " & _
                    "SELECT ApTransactionID,ExpID AS ItemID,ProjectID,ELDescription AS ItemDescription,ELBillable AS ItemBillable,"
            sSql = sSql & " ELUnits  AS ItemQuantity,"
            sSql = sSql & " ELCost AS ItemCost,"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ")  AS ItemAmount,"
                ' When the total credit is zero, AmtApplied is fixed at 0 so the query never
                ' divides by zero.
                If vendTotalCredit = 0 Then
                    sSql = sSql & "0 AS AmtApplied,"
                Else
                    ' AmtApplied is the line amount divided by the total credit, times pCheckAmt,
                    ' rounded to the session's decimal places. For example, a line of 50 with a
                    ' total credit of 200 and a check of 100 gives 50/200*100 = 25.
                    sSql = sSql & "ROUND(CAST((((ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & "))/" & gf_CleanNumber(vendTotalCredit) & ")" & _
                    "*" & gf_CleanNumber(pCheckAmt) & ") AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ") AS AmtApplied,"
                End If
            Else
                sSql = sSql & "FORMAT(ELCost*ELUnits," & "'" & numberFormat & "')  AS ItemAmount,"
                If vendTotalCredit = 0 Then
                    sSql = sSql & "0 AS AmtApplied,"
                Else
                    sSql = sSql & "FORMAT((((FORMAT(ELCost*ELUnits,'" & numberFormat & "'))/" & gf_CleanNumber(vendTotalCredit) & ")" & _
                    "*" & gf_CleanNumber(pCheckAmt) & "),'" & numberFormat & "')  AS AmtApplied,"
                End If
            End If
            ' These constant columns tag every row as a saved EL entry in Edit mode, so that later
            ' grid code can tell them apart from other item types.
            sSql = sSql & " ELID AS ItemRecordID,LastUpdated,'EL' AS DATATbl,1 AS SavedEntry,'' AS ProjectName,"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' A null expense account falls back to the session default, so such lines can
                ' still join on Account below.
                sSql = sSql & " ISNULL(ExpenseAccountID,'" & System.Web.HttpContext.Current.Session.Item("cDefaultExpenseAccount") & "') AS Account"
            Else
                sSql = sSql & " IIF(ISNULL(ExpenseAccountID),'" & System.Web.HttpContext.Current.Session.Item("cDefaultExpenseAccount") & "',ExpenseAccountID) AS Account"
            End If
            sSql = sSql & " ,ClassID,-1 AS HasTE,VendorBillID,'Expense' As ItemType,'Edit' As Mode FROM ExpenseLog "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "   WHERE  " & sBilled & ""
            Else
                sSql = sSql & "   WHERE  " & sBilled & ""
            End If
            ' Each expense line is kept only where a detail row has the same transaction, the same
            ' account and the same class.
            sSql = sSql & " )  EL INNER JOIN APTransactionDetails AD ON "
            sSql2 = "AND EL.ApTransactionID = AD.ApTransactionID "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' The class test also counts both-null as a match, because NULL = NULL is not true
                ' in SQL.
                sSql = sSql & " EL.Account=AD.ThisAccountID " & sSql2 & " WHERE  (AD.CLASSid=EL.ClassID  OR (AD.ClassID IS NULL AND EL.ClassID IS NULL) )  AND  " & sBilledAD & ""
            Else
                sSql = sSql & " EL.Account=AD.ThisAccountID " & sSql2 & "  WHERE (AD.CLASSid=EL.ClassID  OR (AD.ClassID IS NULL AND EL.ClassID IS NULL) )   AND   " & sBilledAD & ""
            End If
            da_APItemTable = New OleDbDataAdapter(sSql, CType(Session.Item("cnGlobal"), OleDbConnection))
            oCmdBuilder = New OleDbCommandBuilder(da_APItemTable)
            ' Existing rows are cleared before the fill so that calling this again does not append
            ' duplicates.
            If (ds_APItemTable.Tables("TimeExpense") IsNot Nothing) Then
                ds_APItemTable.Tables("TimeExpense").Rows.Clear()
            End If
            da_APItemTable.Fill(ds_APItemTable, "TimeExpense")
            ' Column 5 and the hdnRemGrid flag are shown or set only when there are lines to
            ' display.
            If ds_APItemTable.Tables("TimeExpense").Rows.Count > 0 Then
                Me.gridItems.Columns(5).Visible = True
                hdnRemGrid.Value = "True"
            Else
                hdnRemGrid.Value = "False"
                Me.gridItems.Columns(5).Visible = False
            End If
            ' Clearing DataSource first makes the grid rebind to the freshly filled table.
            gridItems.DataSource = Nothing
            gridItems.DataSource = ds_APItemTable.Tables("TimeExpense")
            gridItems.DataBind()
        Catch ex As Exception
            ' Failures are logged and swallowed, so callers get no sign that the grid was not
            ' refreshed.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Normalizes a GUID value to its plain hyphenated lowercase form without braces; callers add
    ''' whatever braces their provider needs. Null or DBNull gives "", while non-GUID text throws a
    ''' FormatException.
    ''' </summary>
    Private Shared Function fp_GuidText(ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        If text = "" Then
            Return text
        End If
        Return New System.Guid(text).ToString()
    End Function
    ''' <summary>
    ''' Clears hdnMode and switches the view to the items panel, hiding the accounts and paid-bills
    ''' containers and showing item column 5.
    ''' </summary>
    Private Sub fp_ShowHidePayVB_Rem()
        hdnMode.Value = ""
        Me.gridItems.Columns(5).Visible = True
        fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
        fp_SetVisibilityCssStyle(divGridPaidBills, False)
        fp_SetVisibilityCssStyle(divItems, True)
    End Sub
#End Region
End Class
