Imports System.Text.RegularExpressions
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

    ' The columns a list hands its page, in order (each item of its first SELECT, by alias or name), the ID
    ' column with the field it starts with, the key the page takes from the chosen row.
    Private Shared Function Columns(ByVal pSQL As String) As String
        Dim ls_List = Regex.Match(pSQL & "", "^\s*SELECT\s+(DISTINCT\s+)?(.*?)\s+FROM\s", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(2).Value
        Dim lo_Names As New List(Of String), li_Depth = 0, li_Start = 0
        For k = 0 To ls_List.Length
            If k = ls_List.Length OrElse (ls_List(k) = ","c AndAlso li_Depth = 0) Then
                Dim ls_Item = ls_List.Substring(li_Start, k - li_Start)
                Dim ls_Name = Regex.Match(ls_Item, "(\[[^\]]*\]|\w+)\s*$").Value.Trim("[] ".ToCharArray())
                If ls_Name = "ID" Then ls_Name &= "=" & Regex.Match(ls_Item, "\b\w+\b(?!\s*[(.])").Value
                lo_Names.Add(ls_Name)
                li_Start = k + 1
            Else
                li_Depth += If(ls_List(k) = "("c, 1, If(ls_List(k) = ")"c, -1, 0))
            End If
        Next
        Return String.Join(",", lo_Names)
    End Function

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

    ' The vendor bill page's and the AR register's item list (POActExp) takes the employee control the
    ' page sends: with security on, skipped for True, the user's for False.
    <Fact>
    Public Sub PurchaseOrderItemsTakeTheAskingPagesEmployeeControl()
        InSite("005_WebSuite", AddressOf AskingPagesEmployeeControl)
    End Sub
    Private Shared Sub AskingPagesEmployeeControl()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gs_UserID") = "E01"
            PageHost.Session("gb_SecurityOn") = True
            PageHost.Session("MaximumRecords") = 100
            For Each lb_Skip In {True, False}
                Call New WebSuite.ListHandler().ProcessRequest(PageHost.Serve("ListHandler.ashx?txtBx=19&ReqObj=0&reqtextbxName=txtActivity&flts=False&SkipEmployeeControl=" & lb_Skip &
                    "&pProjectID=&pVendorID=V1&pgiVB_AllowPConEC=True&pfrmVendorBills=true"))
                Dim ls_Sent = host.Received()
                Assert.Contains("FROM Activity", ls_Sent)
                Assert.Equal(Not lb_Skip, ls_Sent.Contains("INNER JOIN EmployeeControl ON Activity.ActivityID= EmployeeControl.ControlID  WHERE (EmployeeControl.EmployeeID='E01')"))
                Assert.Equal(Not lb_Skip, ls_Sent.Contains("INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID  WHERE (EmployeeControl.EmployeeID='E01')"))
            Next
        End Using
    End Sub

    ' A sort (SortBy) whose query fails leaves the list's query as it was, for its later pages and sorts.
    <Fact>
    Public Sub FailedSortKeepsTheListsQuery()
        InSite("005_WebSuite", AddressOf FailedSort)
    End Sub
    Private Shared Sub FailedSort()
        PageHost.LogIn() ' no data host: the query fails
        PageHost.Session("lstsSQL") = "SELECT EmployeeID AS ID FROM Employee ORDER BY ID ASC;"
        Call New WebSuite.ListHandler().ProcessRequest(PageHost.Serve("ListHandler.ashx?SortBy=ID"))
        Assert.Equal("SELECT EmployeeID AS ID FROM Employee ORDER BY ID ASC;", PageHost.Session("lstsSQL"))
    End Sub

    <Fact>
    Public Sub EveryListListHandlerAsksForIsBuilt()
        InSite("005_WebSuite", AddressOf EveryList)
    End Sub
    Private Shared Sub EveryList()
        ' Each list's columns, and the requests (txtBx, ReqObj) that ask for it.
        Dim lo_Lists As New Dictionary(Of String, String()) From {
            {"ID=EmployeeID,EmpLName,EmpFName,EmpMI", {"1&ReqObj=0", "1&ReqObj=2", "2&ReqObj=1", "28"}},
            {"ID=ProjectID,ProjectName,ClientID,EmployeeID", {"1&ReqObj=1", "2&ReqObj=0", "17", "22"}},
            {"ID=EmployeeID", {"2&ReqObj=3", "27", "29&ReqObj=0", "29&ReqObj=2", "32"}},
            {"IDNAME,ID=ClientID,Name", {"Reports&ReqObj=Client", "5"}},
            {"ActivityID,ID=ActivityID", {"3", "23", "29&ReqObj=4", "33", "Items", "APTEItems"}},
            {"ID=ActivityID", {"19"}},
            {"ExpID,ID=ExpID", {"4", "24", "29&ReqObj=5"}},
            {"ID=EGID", {"6", "26"}},
            {"ID=AGID", {"7"}},
            {"ID=XGID", {"8"}},
            {"ID=PGID", {"9"}},
            {"ID=CGID,NAME,IDNAME", {"10"}},
            {"ID=TransactionInvNum", {"11", "35"}},
            {"ID=CliConID", {"12"}},
            {"FSID,ID=FSID", {"13"}},
            {"FSExpID,ID=FSExpID", {"14"}},
            {"BudgetID,ID=BudgetID", {"15", "16"}},
            {"ID=EmployeeID,EmpLName,EmpFName", {"18"}},
            {"ID=PONumber", {"20"}},
            {"ID=BillNumber", {"21", "BillNoAP"}},
            {"ID=ProjectID,NAME", {"25"}},
            {"ID=ClientID", {"29&ReqObj=1"}},
            {"ID=ProjectID", {"29&ReqObj=3", "GETPROJECTSWITHALLOCATION"}},
            {"ID=ReferenceNum", {"30"}},
            {"ID=Classification", {"31"}},
            {"ID=SettingName", {"34"}},
            {"ID=AccountID,AccountID,Account Type", {"40", "TEELIncomeExpenseAccountID", "BankAccountAP", "WriteCheckBankAccountAP", "ReconciliationAccountsAP"}},
            {"ID=AccountID", {"DepositAccountAP", "BankAccountTransferFunds", "BankAccountEnterCredits"}},
            {"ID=EmployeeID,Name,ContactType,PayeeID", {"PayeeOrderAP"}},
            {"APTransactionID,CheckID,ID=CheckNumber,TransactionType,CheckDate,PayeeFullName,Amount,PrintStatus,PayeeID,Displaytext,IsVoid", {"PreviousChecksAP"}},
            {"ClientID,ID=ClientID", {"DepositorsAP"}},
            {"ID=ClassName", {"TEELClass"}},
            {"POID,ID=POID", {"PONumbersWithID"}},
            {"ID=ID", {"ProjectsEnterCredits"}},
            {"ID=APTransactionID,Ref,PayeeID,PayeeType,TransactionDate,Amount,TransactionType", {"PreviousCCAP"}}}
        PageHost.LogIn()
        PageHost.Session("MaximumRecords") = 100
        PageHost.Session("cUnDepositedFundAccount") = "12000"
        PageHost.Session("cnGlobalSQLNative") = Nothing ' no data host
        For Each kv In lo_Lists
            For Each ls_Request In kv.Value
                PageHost.Session.Remove("lstsSQL")
                Call New WebSuite.ListHandler().ProcessRequest(PageHost.Serve("ListHandler.ashx?txtBx=" & ls_Request))
                Assert.Equal(ls_Request & ": " & kv.Key, ls_Request & ": " & Columns(PageHost.Session("lstsSQL")))
            Next
        Next
    End Sub

End Class
