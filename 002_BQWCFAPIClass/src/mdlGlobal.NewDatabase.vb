Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions

' A new company database: the new-database DLL creates it; clsGlobalProc.NewCoreDataFileCleanUp then
' clears its core data and fills it from the template database (gs_TemplateDB) and the views script (gs_BQViews).
Partial Public Module mdlGlobal

    ''' <summary>Creates the SQL Server database DataFile through the product's new-database DLL; 0 on success.</summary>
    Public Declare Function gf_CreateSQLDatabase Lib "BQNewDB2017x64.dll" (ByVal Version As String, ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByVal DataFile As String, ByVal ErrMessage As String, ByVal strDefPath As String, strUseWinAuth As String, Optional ByVal nCreativeArchive As Integer = 1, Optional ByVal nUseSQLDMO As Integer = 0) As Integer

    ''' <summary>Frees the billing transactions of the new database from any billing review (BRID); False when it fails.</summary>
    Public Function gf_ResetTransactionTableBRIDToNULL(ByVal pCN As SqlConnection) As Boolean
        Return gf_ExecuteQuery("UPDATE TransactionTable SET BRID = NULL WHERE BRID IS NOT NULL;", pCN) >= 0
    End Function

    ''' <summary>Writes the GUID record IDs of linked files in the braced form the SQL database keeps them in ("{id}").</summary>
    Public Sub gp_Update_LinkedFilesLinkedRecordID(ByVal pCN As SqlConnection)
        gf_ExecuteQuery("UPDATE LinkedFiles SET LinkedRecordID = '{' + LinkedRecordID + '}' WHERE LinkedRecordID NOT LIKE '{%' AND TRY_CONVERT(uniqueidentifier, LinkedRecordID) IS NOT NULL;", pCN)
    End Sub

    ''' <summary>Gives the connection's SQL Server login a user in the new database, as its owner, unless it has one; False when it fails.</summary>
    Public Function gf_CreateSQLAccounts(ByVal pCN As SqlConnection) As Boolean
        Return gf_ExecuteQuery("IF NOT EXISTS (SELECT 1 FROM sys.database_principals WHERE sid = SUSER_SID()) BEGIN DECLARE @u nvarchar(300) = QUOTENAME(SUSER_SNAME()); " &
            "EXEC (N'CREATE USER ' + @u + N' FOR LOGIN ' + @u + N'; ALTER ROLE db_owner ADD MEMBER ' + @u); END", pCN) >= 0
    End Function

    ''' <summary>The template's general activities (GEN: SICK, VAC, HOL, COMP) as activities of the new database, each in the group ALL.</summary>
    Public Sub fp_importActivityCodes(ByVal pCN As SqlConnection)
        Dim dt As DataTable = lf_TemplateRows("SELECT * FROM ActivityBank WHERE  Code = 'GEN' AND Sub IN ('SICK','VAC','HOL','COMP')  ORDER BY Code , Sub")
        If dt Is Nothing Then Exit Sub
        For Each dr As DataRow In dt.Rows
            Try
                Dim ls_Code As String = "" & dr("Code"), ls_Sub As String = "" & dr("Sub")
                Dim ls_ActivityID As String = ls_Code & ":" & ls_Sub
                lf_Query("INSERT INTO ACTIVITY (ActivityID, ActivityCode,ActivitySub,ActivityDescription, ActivityBillable,IsInActive) VALUES(@p0, @p1, @p2, @p3, @p4, 0);", pCN, False,
                    ls_ActivityID, ls_Code, ls_Sub, dr("ActivityDescription") & "", If(dr("Billable") = True, -1, 0))
                lf_Query("INSERT INTO ActivityGroupDetail(AGDetailID,ActivityID,AGID, LastUpdated) VALUES (@p0, @p1, 'ALL', @p2);", pCN, False,
                    "{" & Guid.NewGuid().ToString & "}", ls_ActivityID.Trim, TimeZone.CurrentTimeZone.ToUniversalTime(Now))
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "fp_importActivityCodes " & dr("Code") & ":" & dr("Sub"))
            End Try
        Next
    End Sub

    ''' <summary>The template's currencies (CurrencyBank) as currency multipliers of the new database.</summary>
    Public Sub fp_ImportCurrencyMultipliers(ByVal pCN As SqlConnection)
        lp_ImportFromTemplate(pCN, "SELECT CurrencyBank.* FROM CurrencyBank;", "SELECT CurrencyMultiplier.* FROM CurrencyMultiplier;",
            Sub(r, d)
                r("CurrencyID") = d("CurrencyID")
                For Each c As String In {"Country", "CurrentMultiplier", "CurrencySymbol", "DecimalChar", "SeparatorChar", "CountryCode"}
                    r(c) = d(c) & ""
                Next
            End Sub)
    End Sub

    ''' <summary>The template's account types (ChartOfAccounts) as the new database's AccountTypeList.</summary>
    Public Sub fp_ImportChartOfAccounts(ByVal pCN As SqlConnection)
        lp_ImportFromTemplate(pCN, "SELECT ChartOfAccounts.* FROM ChartOfAccounts;", "SELECT AccountTypeList.* FROM AccountTypeList;",
            Sub(r, d)
                For Each c As String In {"AccountTypeID", "AccountTypeName", "ExcludeFromBalanceSheet"}
                    r(c) = d(c) & ""
                Next
                r("DisplayOrder") = d("DisplayOrder")
            End Sub)
    End Sub

    ''' <summary>The template's accounts as the new database's AccountList, each active with an opening balance of 0.</summary>
    Public Sub fp_ImportAccountListing(ByVal pCN As SqlConnection)
        lp_ImportFromTemplate(pCN, "SELECT AccountList.* FROM AccountList;", "SELECT AccountList.* FROM AccountList;",
            Sub(r, d)
                For Each c As String In {"AccountID", "AccountTypeID", "AccountName", "ParentAccountID", "AccountDesc", "isSystemType", "AccountLevel", "ExcludeFromBalanceSheet"}
                    r(c) = d(c) & ""
                Next
                r("OpenBalance") = "0"
                r("IsInActive") = "0"
                r("DisplayOrder") = d("DisplayOrder")
            End Sub)
    End Sub

    ''' <summary>The template's default account mapping as the new database's AccountMapping.</summary>
    Public Sub fp_ImportAccountMapping(ByVal pCN As SqlConnection)
        lp_ImportFromTemplate(pCN, "SELECT AccountMapping.* FROM AccountMapping;", "SELECT AccountMapping.* FROM AccountMapping;",
            Sub(r, d)
                For Each c As String In {"MapTypeID", "AccountID", "AccountName", "SplitAccount"}
                    r(c) = d(c) & ""
                Next
            End Sub)
    End Sub

    ''' <summary>Replaces the new database's system reports with the template's report list.</summary>
    Public Sub gp_ImportReportList(ByVal pCN As SqlConnection)
        gf_ExecuteQuery("DELETE FROM ReportList WHERE isSystemReport = -1;", pCN)
        lp_ImportFromTemplate(pCN, "SELECT ReportList.* FROM ReportList;", "SELECT ReportList.* FROM ReportList;",
            Sub(r, d)
                r("ReportID") = d("ReportID")
                For Each c As String In {"ReportName", "ReportFileName", "isSystemReport", "ReportGroup", "Industry", "Description"}
                    r(c) = d(c) & ""
                Next
            End Sub)
    End Sub

    ''' <summary>The template's employee security template (module, setting name, settings) into the new database.</summary>
    Public Sub fp_ImportEmpSecurityTemplate(ByVal pCN As SqlConnection)
        lp_ImportFromTemplate(pCN, "SELECT * FROM EmpSecurityTemplate;", "SELECT * FROM EmpSecurityTemplate;",
            Sub(r, d)
                For Each c As String In {"ModuleID", "SettingName", "Settings"}
                    r(c) = d(c) & ""
                Next
            End Sub)
    End Sub

    ''' <summary>The template's transaction types, with their own LastUpdated, into the new database.</summary>
    Public Sub fp_ImportTransactionType(ByVal pCN As SqlConnection)
        lp_ImportFromTemplate(pCN, "SELECT TransactionTypeList.* FROM TransactionTypeList;", "SELECT TransactionTypeList.* FROM TransactionTypeList;",
            Sub(r, d)
                For Each c As String In {"TransactionType", "TransactionTypeName", "LastUpdated"}
                    r(c) = d(c)
                Next
            End Sub)
    End Sub

    ''' <summary>Sets each currency's symbol to that of its country (CountryCode, e.g. "GB" gives "£"); a code no region has keeps its symbol.</summary>
    Public Sub fp_UpdatedCurrencySymbols(ByVal pCN As SqlConnection)
        Dim dt As DataTable = gf_GetDataTable("SELECT CurrencyID, CountryCode FROM CurrencyMultiplier WHERE CountryCode IS NOT NULL;", pCN)
        If dt Is Nothing Then Exit Sub
        For Each dr As DataRow In dt.Rows
            Try
                Dim sSymbol As String = New RegionInfo(CStr(dr("CountryCode")).Trim).CurrencySymbol
                Using cmd As SqlCommand = lf_Command(pCN, "UPDATE CurrencyMultiplier SET CurrencySymbol = @p0 WHERE CurrencyID = @p1;", sSymbol, dr("CurrencyID"))
                    Dim bOpened As Boolean = lf_Open(pCN)
                    cmd.ExecuteNonQuery()
                    If bOpened Then pCN.Close()
                End Using
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "fp_UpdatedCurrencySymbols " & dr("CountryCode"))
            End Try
        Next
    End Sub

    ''' <summary>Creates the views of the new database from the views script (gs_BQViews), batch by batch (batches end at a line "GO"); a failing batch is logged and the next runs.</summary>
    Public Sub gp_OptimizeViews(ByVal pCN As SqlConnection)
        Try
            For Each sBatch As String In Regex.Split(IO.File.ReadAllText(gs_BQViews), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If sBatch.Trim <> "" Then gf_ExecuteQuery(sBatch, pCN)
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gp_OptimizeViews " & gs_BQViews)
        End Try
    End Sub

    ''' <summary>The rows of pSQL in the template database (gs_TemplateDB), or Nothing when it can't be read.</summary>
    Private Function lf_TemplateRows(ByVal pSQL As String) As DataTable
        Try
            Dim dt As New DataTable
            Using da As New OleDbDataAdapter(pSQL, "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & gs_TemplateDB)
                da.Fill(dt)
            End Using
            Return dt
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, pSQL)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a row to the new database's table (pTargetSQL) for each template row of pTemplateSQL: pFill
    ''' copies the fields, LastUpdated is now (UTC) unless pFill sets it. Errors are logged.
    ''' </summary>
    Private Sub lp_ImportFromTemplate(ByVal pCN As SqlConnection, ByVal pTemplateSQL As String, ByVal pTargetSQL As String, ByVal pFill As Action(Of DataRow, DataRow))
        Dim dtTemplate As DataTable = lf_TemplateRows(pTemplateSQL)
        If dtTemplate Is Nothing Then Exit Sub
        Try
            Using da As New SqlDataAdapter(pTargetSQL, pCN), cb As New SqlCommandBuilder(da)
                Dim dt As New DataTable
                da.Fill(dt)
                For Each d As DataRow In dtTemplate.Rows
                    Dim r As DataRow = dt.NewRow
                    r("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    pFill(r, d)
                    dt.Rows.Add(r)
                Next
                da.Update(dt)
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, pTargetSQL)
        End Try
    End Sub

End Module
