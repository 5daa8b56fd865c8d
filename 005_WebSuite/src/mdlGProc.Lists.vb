Imports System.Data.OleDb

' The module form of ff_Build_ddTables that ListHandler calls for its pick lists. Where the
' program already builds a list (AJAXEngine.GetDataTables, Reviewer's page copy, the AP, purchase
' order, billing and allocation pages), the case takes its query from there; the employee, project
' and group lists follow Reviewer's page copy, and the lists no page builds are written from the
' tables their pages read.
Partial Public Module mdlGProc

    ''' <summary>
    ''' Builds the pick list named by pTableName and keeps its SQL in Session("lstsSQL"), which
    ''' ListHandler reruns for later pages and sorts. With FiltersOn the user's saved filter list
    ''' for that table (EMP_FILTERS, PROJ_FILTERS ...) limits the rows. A name with no list here
    ''' returns Nothing without touching the connection or the session. pProjectID, pEmployeeID
    ''' and pOption complete the callers' form; no list here depends on them. A few lists take the
    ''' option ListHandler's request carries for them (isAccountsPayable, VendorID, WC,
    ''' pReferenceField, POActExp's SkipEmployeeControl, pProjectID and pgiVB_AllowPConEC).
    ''' </summary>
    Public Function ff_Build_ddTables(ByVal pTableName As String, ByVal FiltersOn As Boolean,
                                      ByVal pUserID As String, ByVal MaxRecords As Integer,
                                      ByVal pDataProvider As String, ByRef CN As OleDbConnection,
                                      ByVal pProjectID As String, ByVal pEmployeeID As String,
                                      ByVal pOption As Boolean) As DataTable
        Dim jet As Boolean = (UCase(pDataProvider) = "JET")
        Dim lsSQL As String
        Dim lsOrder As String = ""
        Dim lsFilterKey As String = ""
        Dim lsFilterField As String = ""
        Dim lsFilterWord As String = "AND "
        Dim s As HttpSessionState = HttpContext.Current.Session
        Dim rq As HttpRequest = HttpContext.Current.Request

        Select Case pTableName

            Case "Employee", "Vendor", "EmpVen"
                If pTableName = "EmpVen" Then
                    If jet Then
                        lsSQL = "SELECT EmployeeID + ' |. ' + IIF(ISNULL(EmpLName),'',EmpLName) + ' |. ' + IIF(ISNULL(EmpFName),'',EmpFName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID, EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                    Else
                        lsSQL = "SELECT EmployeeID + ' |. ' + ISNULL(EmpLName,'') + ' |. ' + ISNULL(EmpFName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID , EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                    End If
                Else
                    If jet Then
                        lsSQL = "SELECT EmployeeID + ' |. ' + IIF(ISNULL(EmpLName),'',EmpLName) + ' |. ' + IIF(ISNULL(EmpFName),'',EmpFName)  as ID, EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                    Else
                        lsSQL = "SELECT EmployeeID + ' |. ' + ISNULL(EmpLName,'') + ' |. ' + ISNULL(EmpFName,'')  as ID , EmpLName,EmpFName,EmpMI FROM Employee Where Status = 'Active' "
                    End If
                    lsSQL &= If(pTableName = "Employee", "AND((isSub = 0)) ", "AND((isSub <> 0)) ")
                End If
                lsFilterKey = "EMP_FILTERS" : lsFilterField = "EmployeeID"
                lsOrder = "ORDER BY EmployeeID;"

            Case "Employee and Groups", "Employee Vendor Group", "EmpVenClient", "Vendor and Groups", "TimeEntryEmployeeVendor"
                ' Employees (and vendors) with the employee groups or the clients after a UNION;
                ' vendors with the vendor groups. The time card's employee/vendor list is the
                ' engine's EV list (the employee/vendor part alone) with the saved employee filter.
                lsOrder = " ORDER BY ID ASC; "
                If pTableName = "EmpVenClient" OrElse pTableName = "TimeEntryEmployeeVendor" Then
                    lsSQL = AJAXEngine.GetDataTables.EmpVenSQL(jet)
                    If pTableName = "EmpVenClient" Then
                        If jet Then
                            lsSQL &= " UNION ALL SELECT  Client.ClientID & "" |. ""  & ClientLName & "" |. ""   & ClientFName & "" |. ""  & ClientCompany & "" |. ""  & EmployeeID  as ID  FROM Client"
                        Else
                            lsSQL &= " UNION ALL SELECT Client.ClientID + ' |. ' + coalesce(ClientLName,'') + ' |. ' + coalesce(ClientFName,'') + ' |. ' +  coalesce(ClientCompany,'') + ' |. ' + coalesce(EmployeeID,'') as ID FROM Client"
                        End If
                    End If
                    If pTableName = "TimeEntryEmployeeVendor" Then
                        lsFilterKey = "EMP_FILTERS" : lsFilterField = "EmployeeID" : lsFilterWord = " AND "
                        lsOrder = " ORDER BY Employee.EmployeeID ASC;"
                    End If
                Else
                    Dim lsKind As String = If(pTableName = "Vendor and Groups", "VEN", "EMP")
                    If jet Then
                        lsSQL = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + '" & lsKind & "' as ID FROM Employee "
                    Else
                        lsSQL = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + '" & lsKind & "'  as ID FROM Employee"
                    End If
                    If pTableName = "Employee and Groups" Then
                        lsSQL &= " WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) AND Employee.IsSub = 0 "
                    ElseIf pTableName = "Vendor and Groups" Then
                        lsSQL &= " WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) AND Employee.IsSub <> 0 "
                    Else
                        lsSQL &= " WHERE (((Employee.Status)='Active' OR (Employee.Status) Is Null)) "
                    End If
                    lsSQL &= " UNION ALL  SELECT EGID + ' |. ' + 'Group' as ID  FROM EmployeeGroup WHERE  IsInActive=0 "
                    If pTableName = "Employee and Groups" Then lsSQL &= "AND IsVendorGroup=0 "
                    If pTableName = "Vendor and Groups" Then lsSQL &= "AND IsVendorGroup<>0 "
                End If

            Case "Assigned Employee"
                ' Reviewer's AllAssignedEmpAndVen: users flagged BQUser and employees with a web user record.
                lsSQL = Reviewer.AllAssignedEmpAndVenSQL()

            Case "WebUsers"
                ' Written from the log-in's web user check: employees that have a WebUsers record.
                If jet Then
                    lsSQL = "SELECT EmployeeID + ' |. ' + IIF(ISNULL(EmpLName),'',EmpLName) + ' |. ' + IIF(ISNULL(EmpFName),'',EmpFName) AS ID, EmpLName, EmpFName FROM Employee "
                Else
                    lsSQL = "SELECT EmployeeID + ' |. ' + ISNULL(EmpLName,'') + ' |. ' + ISNULL(EmpFName,'') AS ID, EmpLName, EmpFName FROM Employee "
                End If
                lsSQL &= "WHERE EmployeeID IN (SELECT EmployeeID FROM WebUsers) ORDER BY EmployeeID;"

            Case "Project", "PARENTPROJECT", "Billing Schedule Project"
                If jet Then
                    lsSQL = "SELECT ProjectID + ' |. ' + IIF(ISNULL(ProjectName),'',ProjectName) + ' |. ' + IIF(ISNULL(ClientID),'',ClientID)  as ID, ProjectName,ClientID, EmployeeID FROM Project "
                Else
                    lsSQL = "SELECT ProjectID + ' |. ' + ISNULL(ProjectName,'') + ' |. ' + ISNULL(ClientID,'')  as ID , ProjectName,ClientID,EmployeeID FROM Project "
                End If
                lsSQL &= "WHERE ((ProjectStatus = 'Active' OR ProjectStatus='Main')) "
                lsFilterKey = "PROJ_FILTERS" : lsFilterField = "Project.ProjectID"
                lsOrder = "ORDER BY ProjectID;"

            Case "ControlProjects"
                ' The engine's GetControlProject query (GenerateQueryForProject) set up as the
                ' allocations page sets it, on its default path (no employee or project control):
                ' active projects.
                Dim lo_Engine As New AJAXEngine.GetDataTables(CN)
                lo_Engine.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                lo_Engine.CallingPage = BQENUMS.BQWS_CallingPage.ProjectControl
                lsSQL = lo_Engine.GenerateQueryForProject()
                lsFilterKey = "PROJ_FILTERS" : lsFilterField = "Project.ProjectID"
                lsOrder = " ORDER BY Project.ProjectID ASC "

            Case "GetProjectsWithAllocation"
                ' MultiPurposeAJAXFunctions' GetProjectsWithAllocation: projects with allocation rows.
                lsSQL = MultiPurposeAJAXFunctions.ProjectsWithAllocationSQL()

            Case "Client and Groups", "Project and Groups"
                ' Written in the form of the employee lists with groups: each client or project as
                ' in its own list, each group as "GroupID |. Group".
                If pTableName = "Client and Groups" Then
                    lsSQL = If(jet, "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS ID FROM Client ", "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS ID FROM Client ") &
                        " WHERE status <> 'Inactive'  UNION ALL SELECT CGID + ' |. ' + 'Group' AS ID FROM ClientGroup "
                Else
                    lsSQL = If(jet, "SELECT ProjectID + ' |. ' + IIF(ISNULL(ProjectName),'',ProjectName) + ' |. ' + IIF(ISNULL(ClientID),'',ClientID) AS ID FROM Project ", "SELECT ProjectID + ' |. ' + ISNULL(ProjectName,'') + ' |. ' + ISNULL(ClientID,'') AS ID FROM Project ") &
                        "WHERE ((ProjectStatus = 'Active' OR ProjectStatus='Main'))  UNION ALL SELECT PGID + ' |. ' + 'Group' AS ID FROM ProjectGroup WHERE isInactive<>-1 "
                End If
                lsOrder = " ORDER BY ID ASC; "

            Case "Client Contact"
                ' The purchase order's ship-to contacts (warehouse), with the saved client filter.
                lsSQL = PurchaseOrder_PurchaseOrder.ClientContactsSQL()
                lsFilterKey = "CLIENT_FILTERS" : lsFilterField = "ClientContact.ClientID" : lsFilterWord = "WHERE "

            Case "SFS", "EFS", "Budget", "Estimate"
                ' The project page's fee schedule, expense fee schedule, budget and estimate combos,
                ' written with the ID column ListHandler reads (the page's own are myText).
                Dim lsKey As String = If(pTableName = "SFS", "FSID", If(pTableName = "EFS", "FSExpID", "BudgetID"))
                Dim lsName As String = If(lsKey = "BudgetID", "BudgetGroupDesc", "FSName")
                lsSQL = "SELECT " & lsKey & ", " & lsKey & If(jet, " & "" |. ""  & " & lsName, " + ' |. ' + coalesce(" & lsName & ",'')") & " AS ID FROM " &
                    If(pTableName = "SFS", "FeeSchedule", If(pTableName = "EFS", "FeeScheduleExp", "Budget")) & " WHERE " &
                    If(pTableName = "Budget", "IsEstimate = 0 AND ", If(pTableName = "Estimate", "IsEstimate = -1 AND ", "")) &
                    "(status IS NULL OR status = 'Active') ORDER BY " & lsKey & ";"

            Case "Classifications"
                ' Written from the time and expense pages' classification: the classifications the
                ' service and expense fee schedules and the project controls give.
                lsSQL = "SELECT Classification AS ID FROM FeeScheduleDetail WHERE Classification IS NOT NULL AND Classification <> '' " &
                    "UNION SELECT Classification FROM FeeScheduleDetailExp WHERE Classification IS NOT NULL AND Classification <> '' " &
                    "UNION SELECT Classification FROM ProjectControl WHERE Classification IS NOT NULL AND Classification <> '' ORDER BY ID;"

            Case "SecurityProfiles"
                ' Written from the security pages: the profile templates (EmpSecurityTemplate.SettingName).
                lsSQL = "SELECT DISTINCT SettingName AS ID FROM EmpSecurityTemplate ORDER BY SettingName;"

            Case "INVNUM", "REFNUM", "PROJECTINVOICES"
                ' The invoice review's final invoice numbers; the payment page's reference numbers
                ' (the reference field it sends, with its employee control) and each project's
                ' invoices written in the same form.
                If pTableName = "INVNUM" Then
                    lsSQL = InvReview.InvoiceNumbersSQL(False)
                ElseIf pTableName = "REFNUM" Then
                    lsSQL = BQENUMS.BL_Payments_Queries.ReferenceNumbersSQL(rq.Params("pReferenceField") & "", s("giPayment_SkipEmployeeControl"), pUserID)
                    lsOrder = " ORDER BY ID;"
                Else
                    lsSQL = "SELECT TransactionInvNum" & If(jet, " & ' |. ' & ", " + ' |. ' + ") & "ProjectID AS ID FROM TransactionTable WHERE TransactionInvNum <> '0' AND ((IsDraft = 0) Or (IsDraft Is Null)) "
                    lsFilterKey = "PROJ_FILTERS" : lsFilterField = "ProjectID"
                    lsOrder = "GROUP BY TransactionInvNum, ProjectID ORDER BY TransactionInvNum;"
                End If

            Case "PONumbersWithID", "PONumbers", "VBNumbers", "BillNoAP"
                ' The purchase order page's PO list (POID |. number | vendor) and PO numbers written
                ' in the form of the vendor bill page's bill numbers; the pay bills page's bill
                ' number list (number |. vendor). ORDER BY is put in capitals, as ListHandler's
                ' re-sort looks for it.
                If pTableName = "PONumbersWithID" Then
                    lsSQL = PurchaseOrder_PurchaseOrder.PONumbersWithIDSQL().Replace(" order by ", " ORDER BY ")
                ElseIf pTableName = "PONumbers" Then
                    lsSQL = "SELECT PONumber as ID FROM PurchaseOrder  ORDER BY PONumber;"
                ElseIf pTableName = "VBNumbers" Then
                    lsSQL = frmVendorBills.VendorBillNumbersSQL()
                Else
                    lsSQL = PayVendorBills.BillNumbersSQL().Replace(" Order by ", " ORDER BY ")
                End If

            Case "POActExp"
                ' The vendor bill page's services and expenses ("ID |. description |.
                ' Service/Expense |. cost rate"), with no project the purchase order page's, with
                ' the asking page's employee control (ListHandler's default: skipped), project and
                ' project control on employee control.
                lsSQL = frmVendorBills.ActExpItemsSQL(FiltersOn, rq.QueryString("SkipEmployeeControl") <> "False", rq.QueryString("pProjectID") & "", rq.QueryString("pgiVB_AllowPConEC") = "True")
                lsOrder = " ORDER BY ID ASC ;"

            Case "Items", "APTEItems"
                ' The engine's GetItems on its default path: active activities and expenses
                ' ("ID |. description |. 1/0 |. rate |. taxes |. markup |. B/NB |. kind") with
                ' the saved activity and expense filters. Items (the allocations page) also lists
                ' the groups; the check and credit card item boxes take the list without them,
                ' as their pages' own lists do.
                Dim lsAF As String = If(FiltersOn, lf_SavedFilter(CN, "ACTIVITY_FILTERS", pUserID), "")
                Dim lsEF As String = If(FiltersOn, lf_SavedFilter(CN, "EXPENSE_FILTERS", pUserID), "")
                lsSQL = AJAXEngine.GetDataTables.ItemActivitiesSQL(jet)
                If lsAF <> "" Then lsSQL &= " AND (ActivityID IN(" & lsAF & ")) "
                If pTableName = "Items" Then lsSQL &= AJAXEngine.GetDataTables.ItemActivityGroupsSQL(jet)
                lsSQL &= " UNION " & AJAXEngine.GetDataTables.ItemExpensesSQL(jet)
                If lsEF <> "" Then lsSQL &= " AND (ExpID IN(" & lsEF & ")) "
                If pTableName = "Items" Then lsSQL &= AJAXEngine.GetDataTables.ItemExpenseGroupsSQL(jet)
                lsOrder = " ORDER BY ID ASC ;"

            Case "Client"
                If jet Then
                    lsSQL = "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS IDNAME,Client.ClientID as ID,ClientCompany as Name FROM Client "
                Else
                    lsSQL = "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS IDNAME,Client.ClientID as ID,ClientCompany as Name FROM Client "
                End If
                lsSQL &= " WHERE status <> 'Inactive' "
                lsFilterKey = "CLIENT_FILTERS" : lsFilterField = "Client.ClientID"

            Case "EG", "VG"
                If jet Then
                    lsSQL = "SELECT EGID + ' |. ' + IIF(ISNULL(EGName),'',EGName) AS ID FROM EmployeeGroup "
                Else
                    lsSQL = "SELECT EGID + ' |. ' + ISNULL(EGName,'') AS ID FROM EmployeeGroup "
                End If
                lsSQL &= If(pTableName = "EG", "WHERE IsVendorGroup=0", "WHERE IsVendorGroup<>0") & " and isInactive<>-1 ORDER BY EGID;"

            Case "PG"
                If jet Then
                    lsSQL = "SELECT PGID + ' |. ' + IIF(ISNULL(PGName),'',PGName) AS ID FROM ProjectGroup WHERE isInactive<>-1 ORDER BY PGID;"
                Else
                    lsSQL = "SELECT PGID + ' |. ' + ISNULL(PGName,'') AS ID FROM ProjectGroup WHERE isInactive<>-1 ORDER BY PGID;"
                End If

            Case "CG"
                If jet Then
                    lsSQL = "SELECT CGID AS ID,IIF(ISNULL(CGName),'',CGName) AS NAME,CGID + ' |. ' +  IIF(ISNULL(CGName),'',CGName) AS IDNAME FROM ClientGroup ORDER BY CGID;"
                Else
                    lsSQL = "SELECT CGID AS ID,ISNULL(CGName,'') AS NAME,CGID + ' |. ' +  ISNULL(CGName,'') AS IDNAME FROM ClientGroup ORDER BY CGID;"
                End If

            Case "AG"
                ' The group lists' form on ActivityGroup (AGID, AGDesc) and ExpenseGroup (XGID, XGName).
                If jet Then
                    lsSQL = "SELECT AGID + ' |. ' + IIF(ISNULL(AGDesc),'',AGDesc) AS ID FROM ActivityGroup WHERE IsInActive<>-1 ORDER BY AGID;"
                Else
                    lsSQL = "SELECT AGID + ' |. ' + ISNULL(AGDesc,'') AS ID FROM ActivityGroup WHERE IsInActive<>-1 ORDER BY AGID;"
                End If

            Case "ExG"
                If jet Then
                    lsSQL = "SELECT XGID + ' |. ' + IIF(ISNULL(XGName),'',XGName) AS ID FROM ExpenseGroup WHERE IsInActive<>-1 ORDER BY XGID;"
                Else
                    lsSQL = "SELECT XGID + ' |. ' + ISNULL(XGName,'') AS ID FROM ExpenseGroup WHERE IsInActive<>-1 ORDER BY XGID;"
                End If

            Case "Activity", "Activity and Groups", "TimeEntryActivity", "ControlActivity"
                ' The engine's activity list (GetActivities), with the groups as on its project
                ' control page; the time card's list and the control list (GetControlActivities,
                ' the same query on its default path) take the saved activity filter.
                lsSQL = AJAXEngine.GetDataTables.ActivitiesSQL(jet, pTableName = "Activity and Groups")
                If pTableName <> "Activity and Groups" Then
                    lsFilterKey = "ACTIVITY_FILTERS" : lsFilterField = "ActivityID" : lsFilterWord = " AND "
                    lsOrder = If(pTableName = "ControlActivity", " ORDER BY ID ASC ", " ORDER BY Activity.ActivityID ASC ")
                Else
                    lsOrder = " ORDER BY ID ASC "
                End If

            Case "Expense", "Expense and Groups", "ControlExpenses"
                ' The engine's expense list (GetExpenses), with the groups as on its project control
                ' page; the control list (GetControlExpenses, the same query on its default path)
                ' takes the saved expense filter as the plain list does.
                lsSQL = AJAXEngine.GetDataTables.ExpensesSQL(jet, pTableName = "Expense and Groups")
                If pTableName <> "Expense and Groups" Then
                    lsFilterKey = "EXPENSE_FILTERS" : lsFilterField = "ExpID" : lsFilterWord = " AND "
                    lsOrder = If(pTableName = "ControlExpenses", " ORDER BY ID ASC ;", " ORDER BY [Expense].[ExpID] ASC ;")
                Else
                    lsOrder = " ORDER BY ID ASC ;"
                End If

            Case "TEELClass"
                lsSQL = "SELECT  ClassName AS ID FROM ClassList Where InActive IS NULL OR InActive = 0 ORDER BY ClassName "

            Case "PayeeOrderAP"
                ' Active vendors, employees and clients and all client contacts, each under the
                ' forms it can be paid by (company, name, or bare ID when both are blank).
                lsSQL = "SELECT EmployeeID   AS ID,  EmpCompany AS  Name, 'Vendor Company' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND EmpCompany IS NOT NULL AND EmpCompany <>'' " &
                    "UNION SELECT EmployeeID  AS ID,  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'') AS  Name,'Vendor Name' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub <> 0 AND Status='Active'  AND  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')<>' ' " &
                    "UNION SELECT  EmployeeID AS ID,EmployeeID AS  Name,'Vendor ID' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND (EmpCompany IS NULL OR EmpCompany ='') AND  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')=' ' " &
                    "UNION SELECT EmployeeID AS ID, ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'') AS  Name, 'Employee Name' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub = 0 AND Status='Active'  AND ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')<>' ' " &
                    "UNION SELECT EmployeeID   AS ID,EmployeeID AS  Name,'Employee ID' AS [ContactType],EmployeeID AS PayeeID FROM Employee WHERE IsSub = 0 AND Status='Active' AND (EmpCompany IS NULL OR EmpCompany ='') AND ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')=' ' " &
                    "UNION SELECT ClientID  AS ID,ClientCompany   AS  Name , 'Client Company' AS [ContactType], ClientID AS PayeeID FROM Client WHERE Status='Active' AND ClientCompany IS NOT NULL AND ClientCompany <>'' " &
                    "UNION SELECT ClientID  AS ID, ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')   AS  Name ,'Client Name' AS [ContactType], ClientID AS PayeeID FROM Client WHERE Status='Active' AND  ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')<>' ' " &
                    "UNION SELECT ClientID  AS ID, ClientID  AS  Name , 'Client ID' AS [ContactType], ClientID AS PayeeID FROM Client WHERE Status='Active' AND (ClientCompany IS NULL  OR ClientCompany='') AND ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'') =' ' " &
                    "UNION SELECT CliConID  AS ID, CliConCompany   AS  Name , 'Contact Company' AS [ContactType], CliConID AS PayeeID FROM ClientContact WHERE CliConCompany IS NOT NULL AND CliConCompany <>'' " &
                    "UNION SELECT CliConID  AS ID, ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'')   AS  Name ,'Contact Name' AS [ContactType],CliConID AS PayeeID FROM ClientContact WHERE    ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'') <>' ' " &
                    "UNION SELECT CliConID AS ID,CliConID  AS  Name ,'Contact ID' AS [ContactType], CliConID AS PayeeID FROM ClientContact WHERE   (CliConCompany IS NULL  OR CliConCompany='') AND ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'') =' ' "

            Case "TEELIncomeExpenseAccountID", "BankAccountAP", "WriteCheckBankAccountAP", "ReconciliationAccountsAP", "AccountList"
                ' The engine's account lists: GetIncomeExpenseAccount, GetBankAccounts,
                ' GetReconciliationAccounts, and GetAccounts for the write checks page's list and
                ' AccountList.
                If pTableName = "TEELIncomeExpenseAccountID" Then
                    lsSQL = AJAXEngine.GetDataTables.IncomeExpenseAccountsSQL(jet, "")
                ElseIf pTableName = "BankAccountAP" Then
                    lsSQL = AJAXEngine.GetDataTables.BankAccountsSQL(jet, "")
                ElseIf pTableName = "ReconciliationAccountsAP" Then
                    lsSQL = AJAXEngine.GetDataTables.ReconciliationAccountsSQL()
                Else
                    lsSQL = AJAXEngine.GetDataTables.AccountsSQL(jet, "")
                End If

            Case "DepositorsAP"
                lsSQL = AJAXEngine.GetDataTables.DepositorsSQL(jet)

            Case "DepositAccountAP"
                ' The make deposits page's deposit-to accounts (mdlAP's GetPaymentAccounts for a bank).
                lsSQL = PaymentAccountsSQL("0", CStr(s("AcctDisplayType")), "Bank")

            Case "BankAccountTransferFunds"
                ' The transfer funds page's account list.
                lsSQL = TransferFunds.ThisAccountsSQL()

            Case "BankAccountEnterCredits"
                ' The enter credits page's accounts: its accounts payable accounts for the AP box
                ' (isAccountsPayable=true), else its other accounts (no undeposited funds or AR).
                If UCase(rq.QueryString("isAccountsPayable") & "") = "TRUE" Then
                    lsSQL = EnterCredits.AccountsComboSQL(True, "", "", -1, "", False)
                Else
                    lsSQL = EnterCredits.AccountsComboSQL(False, s("cUnDepositedFundAccount") & "", cARAccount & "", -1, "", False)
                End If

            Case "ProjectsEnterCredits"
                ' The enter credits page's projects for the vendor it sends (VendorID).
                lsSQL = EnterCredits.VendorProjectsSQL(rq.QueryString("VendorID") & "")

            Case "PreviousChecksAP"
                ' The write checks page's previous checks from the paying account it sends (WC).
                lsSQL = APWriteChecks.PreviousChecksSQL(rq.QueryString("WC") & "")

            Case "PreviousCCAP"
                ' The credit card page's previous entries (charges, credits and unpaid card bills).
                lsSQL = CreditCard.AllCreditCardTransactionsSQL()

            Case Else
                Return Nothing
        End Select

        If FiltersOn AndAlso lsFilterKey <> "" Then
            Dim lsFilter As String = lf_SavedFilter(CN, lsFilterKey, pUserID)
            If lsFilter <> "" Then lsSQL &= lsFilterWord & "(" & lsFilterField & " IN(" & lsFilter & ")) "
        End If
        lsSQL &= lsOrder
        HttpContext.Current.Session("lstsSQL") = lsSQL
        Return gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
    End Function

    ''' <summary>The payment accounts of mdlAP's GetPaymentAccounts: credit cards for method "1", else banks, each labelled with accountType.</summary>
    Friend Function PaymentAccountsSQL(ByVal paymentMethod As String, ByVal acctDisplayType As String, ByVal accountType As String) As String
        Dim strSQL As String
        strSQL = ""

        If acctDisplayType = "-1" Then
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                strSQL = " SELECT AccountID + ' . ' + AccountName + ' | ' + '" & accountType & " '  AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            Else
                strSQL = " SELECT AccountID & ' . ' & AccountName & ' | ' & '" & accountType & "'  AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            End If
        Else 'acct number is first
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                strSQL = " SELECT AccountID + ' . ' + AccountName + ' | ' + '" & accountType & "' AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            Else
                strSQL = " SELECT AccountID & ' . ' & AccountName & ' | ' & '" & accountType & "' AS ID FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
            End If
        End If
        If paymentMethod <> String.Empty AndAlso paymentMethod <> "1" Then
            strSQL = strSQL & "WHERE AccountList.AccountTypeID IN (2)"
        Else
            strSQL = strSQL & "WHERE AccountList.AccountTypeID IN (4)"
        End If
        strSQL = strSQL & " AND IsInActive=0 ;"
        Return strSQL
    End Function

    ''' <summary>The user's saved filter list pKey (SQL literals such as 'E01','E02'), one trailing comma cut.</summary>
    Private Function lf_SavedFilter(ByVal CN As OleDbConnection, ByVal pKey As String, ByVal pUserID As String) As String
        Dim lsFilter As String = gf_GetSettings(CN, pKey, "", True, pUserID, False)
        If lsFilter.EndsWith(",") Then lsFilter = lsFilter.Substring(0, lsFilter.Length - 1)
        Return lsFilter
    End Function

End Module
