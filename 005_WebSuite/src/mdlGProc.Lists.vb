Imports System.Data.OleDb

' The module form of ff_Build_ddTables that ListHandler calls for its pick lists. Each list's
' query is the one the pages (Reviewer's page copy, CreditCard) and AJAXEngine.GetDataTables
' already use for the same list.
Partial Public Module mdlGProc

    ''' <summary>
    ''' Builds the pick list named by pTableName and keeps its SQL in Session("lstsSQL"), which
    ''' ListHandler reruns for later pages and sorts. With FiltersOn the user's saved filter list
    ''' for that table (EMP_FILTERS, PROJ_FILTERS ...) limits the rows. A name with no list here
    ''' returns Nothing without touching the connection or the session. pProjectID, pEmployeeID
    ''' and pOption complete the callers' form; no list here depends on them.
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

            Case "Employee and Groups", "Employee Vendor Group", "EmpVenClient"
                ' Employees (and vendors) with the employee groups or the clients after a UNION.
                If pTableName = "EmpVenClient" Then
                    If jet Then
                        lsSQL = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active'))"
                        lsSQL &= " UNION ALL SELECT  Client.ClientID & "" |. ""  & ClientLName & "" |. ""   & ClientFName & "" |. ""  & ClientCompany & "" |. ""  & EmployeeID  as ID  FROM Client"
                    Else
                        lsSQL = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active'))"
                        lsSQL &= " UNION ALL SELECT Client.ClientID + ' |. ' + coalesce(ClientLName,'') + ' |. ' + coalesce(ClientFName,'') + ' |. ' +  coalesce(ClientCompany,'') + ' |. ' + coalesce(EmployeeID,'') as ID FROM Client"
                    End If
                Else
                    If jet Then
                        lsSQL = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID FROM Employee "
                    Else
                        lsSQL = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + 'EMP'  as ID FROM Employee"
                    End If
                    If pTableName = "Employee and Groups" Then
                        lsSQL &= " WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) AND Employee.IsSub = 0 "
                    Else
                        lsSQL &= " WHERE (((Employee.Status)='Active' OR (Employee.Status) Is Null)) "
                    End If
                    lsSQL &= " UNION ALL  SELECT EGID + ' |. ' + 'Group' as ID  FROM EmployeeGroup WHERE  IsInActive=0 "
                    If pTableName = "Employee and Groups" Then lsSQL &= "AND IsVendorGroup=0 "
                End If
                lsOrder = " ORDER BY ID ASC; "

            Case "Project", "PARENTPROJECT"
                If jet Then
                    lsSQL = "SELECT ProjectID + ' |. ' + IIF(ISNULL(ProjectName),'',ProjectName) + ' |. ' + IIF(ISNULL(ClientID),'',ClientID)  as ID, ProjectName,ClientID, EmployeeID FROM Project "
                Else
                    lsSQL = "SELECT ProjectID + ' |. ' + ISNULL(ProjectName,'') + ' |. ' + ISNULL(ClientID,'')  as ID , ProjectName,ClientID,EmployeeID FROM Project "
                End If
                lsSQL &= "WHERE ((ProjectStatus = 'Active' OR ProjectStatus='Main')) "
                lsFilterKey = "PROJ_FILTERS" : lsFilterField = "Project.ProjectID"
                lsOrder = "ORDER BY ProjectID;"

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

            Case "Activity", "Activity and Groups"
                If jet Then
                    lsSQL = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                              & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity WHERE IsInActive<>-1 "
                    If pTableName <> "Activity" Then lsSQL &= "UNION Select AGID ,  AGID & ' |. ' & AGDesc & ' |. ' & 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                Else
                    lsSQL = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                              & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity WHERE IsInActive<>-1 "
                    If pTableName <> "Activity" Then lsSQL &= "UNION Select AGID ,  AGID  + ' |. ' + AGDesc + ' |. ' + 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                End If
                If pTableName = "Activity" Then
                    lsFilterKey = "ACTIVITY_FILTERS" : lsFilterField = "ActivityID"
                    lsOrder = " ORDER BY Activity.ActivityID ASC "
                Else
                    lsOrder = " ORDER BY ID ASC "
                End If

            Case "Expense", "Expense and Groups"
                If jet Then
                    lsSQL = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] &' |. ' & " _
                            & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                            & "[ExpMarkUp] & ' |. ' & " _
                            & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) "
                    If pTableName <> "Expense" Then lsSQL &= "UNION SELECT XGID ,  XGID & ' |. ' & XGName  & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroup WHERE IsInActive<> -1  "
                Else
                    lsSQL = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                         & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                         & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) "
                    If pTableName <> "Expense" Then lsSQL &= "UNION SELECT DISTINCT ExpenseGroupDetail.XGID as ExpID,(ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail  "
                End If
                If pTableName = "Expense" Then
                    lsFilterKey = "EXPENSE_FILTERS" : lsFilterField = "ExpID"
                    lsOrder = " ORDER BY [Expense].[ExpID] ASC ;"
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

            Case "TEELIncomeExpenseAccountID", "BankAccountAP", "WriteCheckBankAccountAP", "ReconciliationAccountsAP"
                Dim s As HttpSessionState = HttpContext.Current.Session
                Dim c As String = If(jet AndAlso pTableName <> "ReconciliationAccountsAP", " & ", " + ")
                If pTableName = "TEELIncomeExpenseAccountID" Then
                    lsSQL = "SELECT AccountID" & c & "' . '" & c & "AccountName" & c & "' . '" & c & "AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] "
                    lsSQL &= "FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID  WHERE IsInActive <> -1"
                    lsSQL += " AND AccountID <> '" + s("cUnDepositedFundAccount") + "'"
                    lsSQL &= " ORDER BY AccountID;"
                Else
                    lsSQL = "SELECT AccountID" & c & "' . '" & c & "AccountName" & c & "' | '" & c & "AccountTypeName AS ID, AccountID, " &
                        If(pTableName = "BankAccountAP", "AccountTypeName", "AccountName") & " As [Account Type] FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID"
                    If pTableName = "BankAccountAP" Then
                        lsSQL += " WHERE (AccountList.AccountTypeID=2 OR AccountList.AccountTypeID=12 ) AND IsInActive=0 AND AccountID <> '" & s("cUnDepositedFundAccount") & "'" & " AND AccountID <> '" & "12010" & "' "
                    ElseIf pTableName = "WriteCheckBankAccountAP" Then
                        lsSQL &= " WHERE AccountList.AccountTypeID <> 10  "
                        lsSQL &= " AND  AccountList.AccountTypeID <> 0"
                        If s("CurrentSelectedAccount") IsNot Nothing AndAlso s("CurrentSelectedAccount") <> "" Then
                            lsSQL += "  AND AccountList.AccountID <> '" & s("CurrentSelectedAccount") & "' "
                        End If
                        lsSQL += "  AND AccountList.AccountID <> '" + s("cUnDepositedFundAccount") + "'"
                    Else
                        lsSQL &= " WHERE IsInActive=0 AND "
                        lsSQL += " AccountID <>'12010' AND  AccountID<>'" & s("cMainServiceTaxAccount") & "' AND  AccountID<>'" & s("cMainExpenseTaxAccount") & "' AND  AccountID<>'" & s("cServiceTaxAccount") & "' AND  AccountID<>'" & s("cExpenseTaxAccount") & "' AND  AccountID<>'" & s("cDefaultRetainerLiabilityAccount") & "' AND "
                        lsSQL &= "AccountList.AccountTypeID <> 6 AND AccountList.AccountTypeID <> 3 AND AccountList.AccountTypeID <> 8 AND AccountList.AccountTypeID <> 10 AND "
                        lsSQL &= "AccountList.AccountTypeID <> 14 AND AccountList.AccountTypeID <> 15 AND AccountList.AccountTypeID <> 0  AND AccountList.AccountTypeID <> 1  AND "
                        lsSQL += "AccountList.AccountID <> '" & s("cUnDepositedFundAccount") & "' AND AccountList.AccountID <> '3900' "
                    End If
                    lsSQL &= " ORDER BY " & gf_SetAccountOrderBy(False) & ";"
                End If

            Case "DepositorsAP"
                lsSQL = AJAXEngine.GetDataTables.DepositorsSQL(jet)

            Case Else
                Return Nothing
        End Select

        If FiltersOn AndAlso lsFilterKey <> "" Then
            ' The saved setting holds SQL literals such as 'E01','E02'; one trailing comma is cut.
            Dim lsFilter As String = gf_GetSettings(CN, lsFilterKey, "", True, pUserID, False)
            If lsFilter.EndsWith(",") Then lsFilter = lsFilter.Substring(0, lsFilter.Length - 1)
            If lsFilter <> "" Then lsSQL &= "AND (" & lsFilterField & " IN(" & lsFilter & ")) "
        End If
        lsSQL &= lsOrder
        HttpContext.Current.Session("lstsSQL") = lsSQL
        Return gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
    End Function

End Module
