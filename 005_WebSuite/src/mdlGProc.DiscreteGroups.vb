Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web.UI
Imports Accounting

Partial Public Module mdlGProc

#Region " Date and Time Functions"

    ''' <summary>
    ''' Adds one table of member IDs for the group type named by pFieldName to pDataSet, and fills
    ''' pDetailField with a default when it is blank. pFieldName must equal a session label followed
    ''' by " Groups". When no branch matches, nothing is added and pDetailField is left unchanged.
    ''' Every branch returns the same five columns, so the caller can read the table without knowing
    ''' which group type produced it.
    ''' </summary>
    Public Sub gp_MakeGroupDiscreteDataTable(ByRef pFieldName As String, ByRef pFilterType As String, ByRef pComboOrder As String, ByRef pDataSet As DataSet, ByRef pFrom As String, ByRef pTo As String, ByRef pDetailField As String)
        Dim ls_SQL As String = ""
        Dim lt_Result As DataTable = Nothing

        ' The Case expressions are built from session values at call time and tested in order. If
        ' two labels are equal, only the first matching branch runs.
        Select Case pFieldName
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Groups"
                ' pComboOrder is pasted in unchanged as a column expression, so it must be valid
                ' SQL for the current provider. SEL is always -1, and CustomValue and
                ' IsNumericValue are always 0 in these rows.
                ls_SQL = "SELECT ProjectID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ProjectGroupDetail WHERE "
                If pFilterType = "Range" Then
                    ' Range mode keeps group IDs from pFrom to pTo inclusive, compared as text.
                    ' Single quotes are doubled, so O'Neil becomes 'O''Neil' inside the literal.
                    ls_SQL &= "PGID >='" & Replace(pFrom, "'", "''") & "' And PGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    ' Any other filter type reads pFrom as a list split on Chr(254) and ignores
                    ' pTo. Two IDs A and B give PGID ='A' followed by an OR test for 'B'. An empty
                    ' pFrom still yields one empty item, so the filter becomes PGID =''.
                    Dim lactID() As String = pFrom.Split(Chr(254))
                    Dim lItem As String
                    Dim ls_SQL_WHERE As String = ""
                    For Each lItem In lactID
                        If ls_SQL_WHERE = "" Then
                            ls_SQL_WHERE = "PGID ='" & Replace(lItem, "'", "''") & "'"
                        Else
                            ls_SQL_WHERE = ls_SQL_WHERE & "OR PGID ='" & Replace(lItem, "'", "''") & "'"
                        End If
                    Next lItem
                    ls_SQL &= ls_SQL_WHERE
                End If
                ' The helper returns an empty DataTable rather than Nothing when the query fails,
                ' so the Add below always receives a table, though it may have no columns.
                lt_Result = gf_GetDataTable_NoDataSet(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lt_Result)

                ' pDetailField is ByRef, so the caller sees the default written here. A value the
                ' caller already set is kept.
                If pDetailField = "" Then
                    pDetailField = "{Project.ProjectID}"   'Set the detail field to a default when not specified
                End If


            ' Client groups follow the same pattern over ClientGroupDetail, keyed by CGID and
            ' returning ClientID.
            Case HttpContext.Current.Session("Client_CustomLabel") & " Groups"
                ls_SQL = "SELECT ClientID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ClientGroupDetail WHERE "
                If pFilterType = "Range" Then
                    ls_SQL &= "CGID >='" & Replace(pFrom, "'", "''") & "' And CGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    Dim lactID() As String = pFrom.Split(Chr(254))
                    Dim lItem As String
                    Dim ls_SQL_WHERE As String = ""
                    For Each lItem In lactID
                        If ls_SQL_WHERE = "" Then
                            ls_SQL_WHERE = "CGID ='" & Replace(lItem, "'", "''") & "'"
                        Else
                            ls_SQL_WHERE = ls_SQL_WHERE & "OR CGID ='" & Replace(lItem, "'", "''") & "'"
                        End If
                    Next lItem
                    ls_SQL &= ls_SQL_WHERE
                End If
                lt_Result = gf_GetDataTable_NoDataSet(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lt_Result)
                If pDetailField = "" Then
                    pDetailField = "{Client.ClientID}"   'Set the detail field to a default when not specified
                End If

            ' Activity groups follow the same pattern over ActivityGroupDetail, keyed by AGID and
            ' returning ActivityID.
            Case HttpContext.Current.Session("Activity_CustomLabel") & " Groups"
                ls_SQL = "SELECT ActivityID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ActivityGroupDetail WHERE "
                If pFilterType = "Range" Then
                    ls_SQL &= "AGID >='" & Replace(pFrom, "'", "''") & "' And AGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    Dim lactID() As String = pFrom.Split(Chr(254))
                    Dim lItem As String
                    Dim ls_SQL_WHERE As String = ""
                    For Each lItem In lactID
                        If ls_SQL_WHERE = "" Then
                            ls_SQL_WHERE = "AGID ='" & Replace(lItem, "'", "''") & "'"
                        Else
                            ls_SQL_WHERE = ls_SQL_WHERE & "OR AGID ='" & Replace(lItem, "'", "''") & "'"
                        End If
                    Next lItem
                    ls_SQL &= ls_SQL_WHERE
                End If
                lt_Result = gf_GetDataTable_NoDataSet(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lt_Result)
                If pDetailField = "" Then
                    pDetailField = "{Activity.ActivityID}"   'Set the detail field to a default when not specified
                End If

            ' Expense groups follow the same pattern over ExpenseGroupDetail, keyed by XGID and
            ' returning ExpID.
            Case HttpContext.Current.Session("EC_CustomLabel") & " Groups"
                ls_SQL = "SELECT ExpID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM ExpenseGroupDetail WHERE "
                If pFilterType = "Range" Then
                    ls_SQL &= "XGID >='" & Replace(pFrom, "'", "''") & "' And XGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    Dim lactID() As String = pFrom.Split(Chr(254))
                    Dim lItem As String
                    Dim ls_SQL_WHERE As String = ""
                    For Each lItem In lactID
                        If ls_SQL_WHERE = "" Then
                            ls_SQL_WHERE = "XGID ='" & Replace(lItem, "'", "''") & "'"
                        Else
                            ls_SQL_WHERE = ls_SQL_WHERE & "OR XGID ='" & Replace(lItem, "'", "''") & "'"
                        End If
                    Next lItem
                    ls_SQL &= ls_SQL_WHERE
                End If
                lt_Result = gf_GetDataTable_NoDataSet(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lt_Result)
                If pDetailField = "" Then
                    pDetailField = "{Expense.ExpID}"   'Set the detail field to a default when not specified
                End If

            ' Employee groups follow the same pattern over EmployeeGroupDetail, keyed by EGID and
            ' returning EmployeeID.
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Groups"
                ls_SQL = "SELECT EmployeeID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM EmployeeGroupDetail WHERE "
                If pFilterType = "Range" Then
                    ls_SQL &= "EGID >='" & Replace(pFrom, "'", "''") & "' And EGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    Dim lactID() As String = pFrom.Split(Chr(254))
                    Dim lItem As String
                    Dim ls_SQL_WHERE As String = ""
                    For Each lItem In lactID
                        If ls_SQL_WHERE = "" Then
                            ls_SQL_WHERE = "EGID ='" & Replace(lItem, "'", "''") & "'"
                        Else
                            ls_SQL_WHERE = ls_SQL_WHERE & "OR EGID ='" & Replace(lItem, "'", "''") & "'"
                        End If
                    Next lItem
                    ls_SQL &= ls_SQL_WHERE
                End If
                lt_Result = gf_GetDataTable_NoDataSet(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lt_Result)
                If pDetailField = "" Then
                    pDetailField = "{Employee.EmployeeID}"   'Set the detail field to a default when not specified
                End If

            ' This branch reads EmployeeGroupDetail by EGID exactly as the employee branch does,
            ' and defaults the detail field to Employee.EmployeeID.
            Case HttpContext.Current.Session("VNDRCustonLabel") & " Groups"
                ls_SQL = "SELECT EmployeeID,-1 AS SEL," & pComboOrder & " AS ComboOrder,0 AS CustomValue,0 As IsNumericValue FROM EmployeeGroupDetail WHERE "
                If pFilterType = "Range" Then
                    ls_SQL &= "EGID >='" & Replace(pFrom, "'", "''") & "' And EGID <='" & Replace(pTo, "'", "''") & "';"
                Else
                    Dim lactID() As String = pFrom.Split(Chr(254))
                    Dim lItem As String
                    Dim ls_SQL_WHERE As String = ""
                    For Each lItem In lactID
                        If ls_SQL_WHERE = "" Then
                            ls_SQL_WHERE = "EGID ='" & Replace(lItem, "'", "''") & "'"
                        Else
                            ls_SQL_WHERE = ls_SQL_WHERE & "OR EGID ='" & Replace(lItem, "'", "''") & "'"
                        End If
                    Next lItem
                    ls_SQL &= ls_SQL_WHERE
                End If
                lt_Result = gf_GetDataTable_NoDataSet(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                pDataSet.Tables.Add(lt_Result)
                If pDetailField = "" Then
                    pDetailField = "{Employee.EmployeeID}"   'Set the detail field to a default when not specified
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs pSQL through an OleDbDataAdapter into a new table. The adapter opens a closed
    ''' connection for the fill and closes it again, but leaves an already open connection open. Any
    ''' failure is logged and returns a new empty DataTable. Callers therefore never get Nothing,
    ''' and an error shows up as a table with no columns.
    ''' </summary>
    Public Function gf_GetDataTable_NoDataSet(ByVal pSQL As String, ByRef pConn As OleDbConnection) As DataTable
        Dim lt_Result As DataTable = Nothing
        Dim larDA As OleDbDataAdapter = Nothing

        Try
            lt_Result = New DataTable
            larDA = New OleDbDataAdapter(pSQL, pConn)
            ' BeginLoadData suspends notifications, index upkeep and constraint checks during
            ' Fill. EndLoadData turns them back on and can throw if the loaded rows break a
            ' constraint, which sends control to the Catch.
            lt_Result.BeginLoadData()
            larDA.Fill(lt_Result)
            lt_Result.EndLoadData()
            Return lt_Result
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return New DataTable
        Finally
            ' Only the adapter is disposed here. The connection belongs to the session and stays
            ' usable.
            If larDA IsNot Nothing Then larDA.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns an ORDER BY expression that ranks AccountList.AccountTypeID into a fixed order. With
    ''' the priority flag, type 6 ranks first at 0. Without it, ranks start at 1 and type 6 drops to
    ''' 13, after type 3. Type 5 ranks 10 either way. Types not listed yield NULL. Any failure, such
    ''' as a missing provider setting, is logged and returns "".
    ''' </summary>
    Function gf_SetAccountOrderBy(Optional ByVal lb_ExpAccountIsPriorty As Boolean = False) As String
        Try

            If lb_ExpAccountIsPriorty Then

                ' Jet has no CASE expression, so the same mapping is written with IIF and SWITCH.
                ' IIF sends types ranked 0 to 9 to the first SWITCH and all others to the second.
                ' Both SWITCH lists must stay in step with the CASE text below, or the two
                ' providers sort accounts differently.
                If HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET" Then
                    gf_SetAccountOrderBy = "IIF(AccountList.AccountTypeID=6 OR AccountList.AccountTypeID=2 OR AccountList.AccountTypeID=1 OR AccountList.AccountTypeID=11 OR AccountList.AccountTypeID=12 OR AccountList.AccountTypeID=7 OR AccountList.AccountTypeID=0 OR AccountList.AccountTypeID=4 OR AccountList.AccountTypeID=13 OR AccountList.AccountTypeID=9,"
                    gf_SetAccountOrderBy = gf_SetAccountOrderBy & "SWITCH (AccountList.AccountTypeID=6,0,AccountList.AccountTypeID=2,1,AccountList.AccountTypeID=1,2,AccountList.AccountTypeID=11,3,AccountList.AccountTypeID=12,4,AccountList.AccountTypeID=7,5,AccountList.AccountTypeID=0,6,AccountList.AccountTypeID=4,7,AccountList.AccountTypeID=13,8,AccountList.AccountTypeID=9,9),"
                    gf_SetAccountOrderBy = gf_SetAccountOrderBy & "SWITCH(AccountList.AccountTypeID=5,10,AccountList.AccountTypeID=8,11,AccountList.AccountTypeID=3,12,AccountList.AccountTypeID=15,13,AccountList.AccountTypeID=14,14,AccountList.AccountTypeID=10,15))"
                Else
                    gf_SetAccountOrderBy = "CASE AccountList.AccountTypeID WHEN 6 THEN 0 WHEN 2 THEN 1 WHEN 1 THEN 2 WHEN 11 THEN 3 WHEN 12 THEN 4 WHEN 7 THEN 5 WHEN 0 THEN 6 WHEN 4 THEN 7 WHEN 13 THEN 8 WHEN 9 THEN 9 WHEN 5 THEN 10 WHEN 8 THEN 11 WHEN 3 THEN 12  WHEN 15 THEN 13 WHEN 14 THEN 14 WHEN 10 THEN 15 END"
                End If
            Else
                If HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET" Then
                    ' Here the IIF split falls after type 5 (rank 10), and the second SWITCH
                    ' covers ranks 11 to 16.
                    gf_SetAccountOrderBy = "IIF(AccountList.AccountTypeID=2 OR AccountList.AccountTypeID=1 OR AccountList.AccountTypeID=11 OR AccountList.AccountTypeID=12 OR AccountList.AccountTypeID=7 OR AccountList.AccountTypeID=0 OR AccountList.AccountTypeID=4 OR AccountList.AccountTypeID=13 OR AccountList.AccountTypeID=9 OR AccountList.AccountTypeID=5,"
                    gf_SetAccountOrderBy = gf_SetAccountOrderBy & "SWITCH (AccountList.AccountTypeID=2,1,AccountList.AccountTypeID=1,2,AccountList.AccountTypeID=11,3,AccountList.AccountTypeID=12,4,AccountList.AccountTypeID=7,5,AccountList.AccountTypeID=0,6,AccountList.AccountTypeID=4,7,AccountList.AccountTypeID=13,8,AccountList.AccountTypeID=9,9,AccountList.AccountTypeID=5,10),"
                    gf_SetAccountOrderBy = gf_SetAccountOrderBy & "SWITCH(AccountList.AccountTypeID=8,11,AccountList.AccountTypeID=3,12,AccountList.AccountTypeID=6,13,AccountList.AccountTypeID=15,14,AccountList.AccountTypeID=14,15,AccountList.AccountTypeID=10,16))"
                Else
                    gf_SetAccountOrderBy = "CASE AccountList.AccountTypeID WHEN 2 THEN 1 WHEN 1 THEN 2 WHEN 11 THEN 3 WHEN 12 THEN 4 WHEN 7 THEN 5 WHEN 0 THEN 6 WHEN 4 THEN 7 WHEN 13 THEN 8 WHEN 9 THEN 9 WHEN 5 THEN 10 WHEN 8 THEN 11 WHEN 3 THEN 12 WHEN 6 THEN 13 WHEN 15 THEN 14 WHEN 14 THEN 15 WHEN 10 THEN 16 END"
                End If
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Updates one account's company name and country on the hosting database, using its own
    ''' SqlConnection built from the session's host connection string. It returns 0 and changes
    ''' nothing unless an AccountDetail row for pActId has adEmail equal to its companyName.
    ''' Otherwise it updates AccountDetail, the linked ProfileTable row and Company, then returns 1.
    ''' Exceptions are not caught here and reach the caller.
    ''' </summary>
    Public Function gf_UpdateHostAccountInfo(ByVal pActId As String, ByVal pCompanyName As String, ByVal pCountryCode As String) As Integer
        Dim ls_sql, ls_Count As String
        Dim lcn_connect As New SqlConnection

        gf_UpdateHostAccountInfo = 0

        lcn_connect.ConnectionString = HttpContext.Current.Session("gs_HostConnectString")

        ' A new SqlConnection starts closed, so this always opens it. Both return paths below
        ' close it again.
        If lcn_connect.State <> ConnectionState.Open Then
            lcn_connect.Open()
        End If

        'Ensure that Update Request is valid first
        ls_Count = gf_ExecuteQueryScalarNativeCore("SELECT Count(*) FROM AccountDetail WHERE actID='" & Replace(pActId, "'", "''") & "' AND adEmail=companyName", lcn_connect, True)
        ' An empty scalar result is treated like a zero count.
        If ls_Count = "0" Or ls_Count = "" Then
            lcn_connect.Close()
            Return 0
        End If

        'Update the tables
        ls_sql = "UPDATE AccountDetail"
        ' The cleaned name is used in all three updates; the later two also trim it.
        pCompanyName = gf_CleanString(pCompanyName)
        ls_sql = ls_sql & " SET companyName='" & pCompanyName & "'"
        ls_sql = ls_sql & " WHERE actId='" & Replace(pActId, "'", "''") & "';"
        gf_ExecuteQueryNativeCore(lcn_connect, ls_sql, True)

        ' When the country code has no match, the empty result is replaced with the fixed default
        ' countryId below.
        Dim countryId As String = gf_ExecuteQueryScalarNativeCore("SELECT countryId FROM CountryTable WHERE CountryCode='" & Replace(pCountryCode, "'", "''") & "';", lcn_connect, True)
        ' industryID is always set to this one fixed value.
        Dim industryId As String = "51C244D9-B55A-43EE-BE86-15CA52A939BA"
        If countryId = "" Then
            countryId = "FCE3C331-DCDB-495C-92BB-204DC6007249"  ''USA
        End If
        ls_sql = "UPDATE ProfileTable  "
        ls_sql &= "SET company='" & pCompanyName.Trim() & "', "
        ls_sql &= "countryId='" & countryId.Trim() & "', "
        ls_sql &= " industryID='" & industryId.Trim() & "' "
        ' UPDATE with FROM and a join is SQL Server syntax. It changes the ProfileTable row whose
        ' ProfileId is referenced by this actId's AccountTable row.
        ls_sql &= " FROM AccountTable INNER JOIN ProfileTable ON AccountTable.ProfileId=ProfileTable.ProfileId "
        ls_sql &= " WHERE actId='" & Replace(pActId, "'", "''") & "';"
        gf_ExecuteQueryNativeCore(lcn_connect, ls_sql, False)

        ls_sql = "UPDATE Company SET CoName = '" & pCompanyName.Trim() & "'"
        gf_ExecuteQueryNativeCore(lcn_connect, ls_sql, False)

        If Not lcn_connect Is Nothing Then
            If lcn_connect.State = ConnectionState.Open Then
                lcn_connect.Close()
            End If
        End If


        Return 1
    End Function


    ''' <summary>
    ''' Maps a two-letter ISO region code to its three-letter form. It scans the specific cultures
    ''' and builds a RegionInfo for each, so "gb" is upper-cased to "GB" and returns "GBR". A code
    ''' of any other length, a code with no match, or any exception gives "USA".
    ''' </summary>
    Public Function gf_ConvertISOCountryCodeToUNCode(ByVal name As String) As String
        Try
            ' A Nothing argument passes this test and then fails at ToUpper. The Catch turns that
            ' failure into "USA" as well.
            If (name IsNot Nothing) AndAlso (name.Length <> 2) Then
                Return "USA"
            End If
            name = name.ToUpper()
            ' Several cultures share one region, so the loop returns at the first match. Every
            ' culture for that region gives the same three-letter name.
            For Each ri As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                Dim ri1 As New RegionInfo(ri.Name)
                If ri1.TwoLetterISORegionName.ToUpper() = name Then
                    Return ri1.ThreeLetterISORegionName
                End If
            Next
            'no match found - perhaps use the US
            Return "USA"

        Catch ex As Exception
            Return "USA"
        End Try
    End Function

    'Input Parameters: RootDir will be the root directory you want to check for the file
    'Filename is the name with the extension.  If your path is like parentfile\fiscalyear\Ledger.gif, the RootDir = Parentfile
    'the FileName = fiscalyear\Ledger.gif
    Public Function GetCorrectPath(ByVal RootDir As String, ByVal FileName As String) As String
        Dim strPath, strFullName As String
        strFullName = ""
        ' Looks only one level down. Each immediate subdirectory of RootDir is tried in the order
        ' GetDirectories returns them. For example, RootDir C:\Docs with FileName FY\Ledger.gif
        ' tests C:\Docs\<sub>\FY\Ledger.gif for each subdirectory. RootDir itself and deeper
        ' levels are not searched.
        If Directory.Exists(RootDir) Then
            Dim bIsexists As Boolean = False
            For Each strPath In Directory.GetDirectories(RootDir)
                strFullName = Path.Combine(strPath, FileName)
                bIsexists = File.Exists(strFullName)
                If bIsexists Then
                    Exit For
                End If
            Next
            ' bIsexists holds the result for the last path tested, which is the match when the
            ' loop exits early. With no subdirectories it stays False and the result is empty.
            If bIsexists Then
                Return strFullName
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Binds cmb to ClassList rows, using ClassID as the value and ClassName as the text, and shows
    ''' active classes only unless ShowInactive is set. On failure the error is logged and the list
    ''' is left as it was.
    ''' </summary>
    Sub gp_FillClassList(ByRef cmb As DropDownList, Optional ByVal ShowInactive As Boolean = False)
        Dim ls_SQL As String

        Dim lt_ClassList As DataTable
        Try
            ls_SQL = "SELECT *  FROM ClassList ;"

            If ShowInactive Then
                ls_SQL = "SELECT *  FROM ClassList;"
            Else
                ' Active means InActive is NULL or 0; rows with any other value are left out.
                ls_SQL = "SELECT *  FROM ClassList WHERE InActive IS NULL OR InActive = 0;"
            End If
            lt_ClassList = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_SQL, True)
            ' NewRow gives a row of nulls. Inserting it at position 0 makes a blank choice the
            ' first entry after DataBind.
            lt_ClassList.Rows.InsertAt(lt_ClassList.NewRow, 0)
            cmb.DataSource = lt_ClassList
            cmb.DataValueField = "ClassID"
            cmb.DataTextField = "ClassName"
            cmb.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the same class list with the blank first row, for callers that bind it themselves.
    ''' If the query throws, the error is logged and Nothing is returned, so callers must check for
    ''' it.
    ''' </summary>
    Function gf_GetClassTable(Optional ByVal IsInactive As Boolean = False) As DataTable
        Dim lt_ClassList As DataTable = Nothing
        Try
            Dim ls_SQL As String = ""
            If IsInactive Then
                ls_SQL = "SELECT *  FROM ClassList;"
            Else
                ls_SQL = "SELECT *  FROM ClassList WHERE (InActive IS NULL OR InActive = 0)"
            End If
            lt_ClassList = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_SQL, True)
            lt_ClassList.Rows.InsertAt(lt_ClassList.NewRow, 0)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return lt_ClassList
    End Function

    ''' <summary>
    ''' Reads InActive for one class. On SQL Server, ClassID is compared with the braced text form;
    ''' other providers use the Jet literal helper. Any result other than the text "0" returns True.
    ''' </summary>
    Function gf_IsClassInActive(ByVal classID As String) As Boolean
        Dim ls_sql As String
        Dim ls_Count As String

        ls_sql = "SELECT InActive FROM ClassList "
        If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
            ls_sql = ls_sql & " WHERE ClassID = '{" & Replace(classID, "'", "''") & "}'"
        Else
            ls_sql = ls_sql & " WHERE ClassID = " & gf_JetGuidLiteral(classID)
        End If
        ls_Count = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))

        If ls_Count <> "0" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Formats an ID for a Jet query. A parsable GUID becomes the Jet literal {guid {...}} in
    ''' Guid's default hyphenated form, so braces or letter case in the input do not matter.
    ''' Anything else becomes a quoted string with single quotes doubled, so ABC gives 'ABC'.
    ''' </summary>
    Private Function gf_JetGuidLiteral(ByVal pID As String) As String
        Dim lg_ID As Guid
        If Guid.TryParse(pID, lg_ID) Then
            Return "{guid {" & lg_ID.ToString() & "}}"
        End If
        Return "'" & Replace(pID, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Counts ClassList rows with this ID; any count other than "0" means the class exists.
    ''' Providers are handled as in gf_IsClassInActive.
    ''' </summary>
    Function gf_IsClassFound(ByVal classID As String) As Boolean
        Dim ls_sql As String
        Dim ls_Count As String

        ls_sql = "SELECT Count(*) FROM ClassList "
        If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
            ls_sql = ls_sql & " WHERE ClassID = '{" & Replace(classID, "'", "''") & "}'"
        Else
            ls_sql = ls_sql & " WHERE ClassID = " & gf_JetGuidLiteral(classID)
        End If
        ls_Count = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))

        If ls_Count <> "0" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Treats a class as in use when any of nine tables references it, or when it is the default
    ''' project class in settings.
    ''' </summary>
    Function gf_ClassIDInUse(ByVal classID As String) As Boolean
        Dim ls_sql As String
        Dim ls_Count As String
        Dim ls_ClassId As String
        Dim lb_Default As Boolean = False

        If HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET" Then
            ls_ClassId = gf_JetGuidLiteral(classID)
        Else
            ls_ClassId = "'" & Replace(classID, "'", "''") & "'"
        End If

        'Check if the ClassID is used anywhere in the lookup tables

        ls_sql = " SELECT SUM(recCount) as Total from ( "
        ' UNION drops duplicate rows, so equal counts from two tables collapse into one row. For
        ' example, two tables with 2 each sum to 2. The sum is still zero only when every count is
        ' zero, and that is all the check below needs.
        ls_sql &= " SELECT COUNT(*) AS recCount FROM Project WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM Activity WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM Expense WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM TimeEntry WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM ExpenseLog WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM TransactionTable WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM ARTransactionDetails WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM ManInvDetail WHERE ClassID = " & ls_ClassId
        ls_sql &= " UNION SELECT COUNT(*) AS recCount FROM APTransactionDetails WHERE ClassID = " & ls_ClassId
        ls_sql = ls_sql & " ) as S "

        ' The setting is compared as exact text. The same GUID written with different case or
        ' braces does not count as the default.
        If gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_PROJECT_CLASS", "", False, "", False).ToString() = classID Then
            lb_Default = True
        End If

        ls_Count = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
        If ls_Count <> "0" OrElse lb_Default Then
            'Fail Safe CODE 
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Returns the budget's SubmittedBy value as text. After a logged failure, such as a Nothing
    ''' BudgetID making Trim throw, it returns "".
    ''' </summary>
    Public Function gf_GetBudgetSubmittedID(ByVal BudgetID As String) As String
        Dim ls_sql As String = String.Empty
        Dim ls_submitteduser As String
        Try
            ls_sql = "SELECT SubmittedBy FROM Budget WHERE BudgetID='" & Replace(BudgetID.Trim(), "'", "''") & "';"
            ls_submitteduser = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
            Return ls_submitteduser
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns the AccountID mapped to mapTypeId in AccountMapping, or "" after a logged failure.
    ''' The ID is trimmed and its single quotes are doubled before use.
    ''' </summary>
    Public Function gf_GetDefaultAccountMapping(ByVal mapTypeId As String) As String
        Dim ls_sql As String = String.Empty
        Dim ls_AccountId As String
        Try
            ls_sql = "SELECT AccountID FROM AccountMapping WHERE MapTypeID='" & Replace(mapTypeId.Trim(), "'", "''") & "';"
            ls_AccountId = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
            Return ls_AccountId
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Returns True only when pTEDate falls before the project's start date. An entry one day
    ''' before the start gives True, and one on the start day gives False. A blank start date, a
    ''' blank pTEDate or an unparsable date gives False; an unparsable date is logged first.
    ''' </summary>
    Function gf_AllowTimeExpAfterProjectStartDate(ByVal pProjectID As String, ByVal pTEDate As String) As Boolean
        Dim ls_ProjectStartDate As String = ""

        Try
            ls_ProjectStartDate = gf_ExecuteQueryScalar("SELECT PROJECTSTARTDATE FROM PROJECT WHERE PROJECTID='" & Replace(pProjectID, "'", "''") & "'", HttpContext.Current.Session("cnGlobal"))

            If ls_ProjectStartDate <> "" AndAlso pTEDate <> "" Then
                ' Convert.ToDateTime parses both texts with the current culture, so the stored
                ' start date and the entry date must both be in a form that culture can read.
                If Convert.ToDateTime(pTEDate) < Convert.ToDateTime(ls_ProjectStartDate) Then
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function


#End Region


End Module
