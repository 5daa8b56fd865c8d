Imports System.Web
Imports Xunit

' ListHandler's pick lists as ff_Build_ddTables (mdlGProc.Lists.vb) builds them. There is no data
' host here, so each list is followed to the SQL it keeps in Session("lstsSQL") for the handler's
' later pages and sorts.
Public Class ListBuilderTests

    ' Requests ListHandler with the session the log-in leaves; returns the list's SQL.
    Private Shared Function ListSQL(ByVal pQuery As String, Optional ByVal pProvider As String = "SQL") As String
        Dim context = NewContext("http://127.0.0.1/ListHandler.ashx?" & pQuery)
        Try
            context.Session("ID") = context.Session.SessionID
            context.Session("gs_UserID") = "e01"
            context.Session("gs_DataProvider") = pProvider
            context.Session("MaximumRecords") = 100
            context.Session("cUnDepositedFundAccount") = "12000"
            Call New WebSuite.ListHandler().ProcessRequest(context)
            Return CStr(context.Session("lstsSQL"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Function

    <Fact>
    Public Sub ItemListsAreTheEnginesItemListTheAllocationsOneWithGroups()
        ' The allocations page's list, with the saved filters asked for (none can be read here).
        Dim ls_Items = ListSQL("txtBx=Items&ReqObj=&flts=True")
        Assert.StartsWith("SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' +  '1' + ' |. ' + CAST(AC_BillRate AS nvarchar)", ls_Items)
        Assert.Contains("'Activity' AS ID  FROM Activity WHERE (IsInActive = 0 OR IsInActive IS NULL)  UNION SELECT AGID,AGID", ls_Items)
        Assert.Contains("'ActivityGroup' as ID   FROM ActivityGroup WHERE (IsInActive = 0 OR IsInActive IS NULL)  UNION SELECT ExpID,ExpID + ' |. ' + ExpDescription", ls_Items)
        Assert.Contains("'Expense' AS ID  FROM Expense WHERE (IsInActive = 0 OR IsInActive IS NULL)  UNION SELECT XGID,XGID", ls_Items)
        Assert.EndsWith("'ExpenseGroup' as ID   FROM ExpenseGroup WHERE (IsInActive = 0 OR IsInActive IS NULL)  ORDER BY ID ASC ;", ls_Items)
        ' The check and credit card item boxes: the same items, no groups.
        For Each ls_Query In {"txtBx=APTEItems&ReqObj=0&flts=true"}
            Dim ls_SQL = ListSQL(ls_Query)
            Assert.DoesNotContain("Group", ls_SQL)
            Assert.Equal(ls_Items.Substring(0, ls_Items.IndexOf(" UNION SELECT AGID")), ls_SQL.Substring(0, ls_SQL.IndexOf(" UNION ")))
            Assert.EndsWith("'Expense' AS ID  FROM Expense WHERE (IsInActive = 0 OR IsInActive IS NULL)  ORDER BY ID ASC ;", ls_SQL)
        Next
        Assert.Contains("'1' & ' |. ' & AC_BillRate", ListSQL("txtBx=Items&flts=True", "JET"))
    End Sub

    <Fact>
    Public Sub PurchaseOrderItemsAndReferenceNumbersAreTheirPagesLists()
        ' The purchase order and vendor bill pages read "ID |. description |. Service/Expense |. cost rate".
        Dim ls_Items = ListSQL("txtBx=19&ReqObj=0&flts=True")
        Assert.StartsWith("SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity", ls_Items)
        Assert.Contains(" UNION SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + 'Expense' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Expense.ExpCost,0)) AS ID", ls_Items)
        ' The payment page's reference numbers: the field it sends, its employee control, no invoice paid in full.
        Dim ls_Refs = ListSQL("txtBx=30&pReferenceField=RFNumber")
        Assert.StartsWith("SELECT MAX([RFNumber]) as ID FROM TransactionTable INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = 'E01') EC ", ls_Refs)
        Assert.EndsWith("HAVING (SUM(TransactionPayAmtApplied) IS NULL OR (SUM(TransactionInvBillAmt) - SUM(TransactionPayAmtApplied)) > 0) ORDER BY ID;", ls_Refs)
    End Sub

    <Fact>
    Public Sub EveryListListHandlerAsksForIsBuilt()
        Dim lo_Requests = New List(Of String) From {"1&ReqObj=0", "1&ReqObj=1", "1&ReqObj=2", "2&ReqObj=0", "2&ReqObj=1", "2&ReqObj=3", "Reports&ReqObj=Client"}
        For i = 3 To 28 : lo_Requests.Add(CStr(i)) : Next
        For i = 0 To 5 : lo_Requests.Add("29&ReqObj=" & i) : Next
        lo_Requests.AddRange({"30", "31", "32", "33", "34", "35", "40", "TEELIncomeExpenseAccountID", "DepositAccountAP", "BankAccountAP", "PayeeOrderAP",
            "PreviousChecksAP", "WriteCheckBankAccountAP", "DepositorsAP", "ReconciliationAccountsAP", "TEELClass", "Items", "PONumbersWithID", "BillNoAP",
            "APTEItems", "GETPROJECTSWITHALLOCATION", "BankAccountTransferFunds", "BankAccountEnterCredits", "ProjectsEnterCredits", "PreviousCCAP"})
        For Each ls_Request In lo_Requests
            Dim ls_SQL = ListSQL("txtBx=" & ls_Request)
            Assert.True(ls_SQL IsNot Nothing AndAlso ls_SQL.ToUpper.Contains("SELECT ") AndAlso ls_SQL.ToUpper.Contains(" FROM "), "txtBx=" & ls_Request & " built no list")
        Next
    End Sub

End Class
