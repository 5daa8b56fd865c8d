' Shared data-access helpers for the web suite. They copy file links from a transaction's time and
' expense entries onto an invoice, place a project in its parent/child hierarchy, look up payment
' terms and class names, fill drop-down lists, and run a multi-column LIKE search. Every query is
' built as text through gf_SqlLiteral and gf_GuidLiteral at the bottom of the module. Connection,
' user ID and provider all come from Session ("cnGlobal", "gs_UserID", "gs_DataProvider"), and
' several methods build different SQL per provider. Several lookups catch their own errors and
' return an empty string, 0 or Nothing rather than throwing.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Math
Partial Public Module mdlGProc

    ''' <summary>
    ''' Copies every LinkedFiles row hanging off the transaction's ExpenseLog and/or TimeEntry
    ''' records so that it also points at pInvoiceNum, with link type 9, the session user and a UTC
    ''' timestamp. A flag of "0" skips that source; any other value, including an empty string,
    ''' copies it.
    ''' </summary>
    Public Sub gp_AttachTEELToInvoices(ByVal pTransactionID As String, ByVal pInvoiceNum As String, _
ByVal pAttachEL As String, ByVal pAttachTE As String)
        Dim pSql As String
        Dim pTbl As DataTable
        Dim pIterator As Integer
        If pAttachEL <> "0" Then
            ' With the SQL provider, one INSERT ... SELECT does the copy on the server and NewID()
            ' gives each copy a fresh key. Other providers read the rows first, then insert them
            ' one at a time.
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                pSql = "INSERT INTO LinkedFiles SELECT NewID(),'" & gf_SqlLiteral(pInvoiceNum) & "'," & _
                9 & " ,FileUrl,Description,'" & gf_SqlLiteral(HttpContext.Current.Session("gs_UserID")) & "','" & _
                MakeUSDATE(Date.UtcNow, False) & "'"
                pSql = pSql & " FROM LinkedFiles LF INNER JOIN ExpenseLog EL ON EL.ELID= LF.LinkedRecordID WHERE EL.TransactionID='{" & _
                gf_SqlLiteral(pTransactionID) & "}' AND ( EntryType=1);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), pSql)
            Else
                pSql = "SELECT LF.* FROM "
                pSql = pSql & " LinkedFiles LF INNER JOIN ExpenseLog EL ON EL.ELID= LF.LinkedRecordID WHERE EL.TransactionID={guid {" & _
                gf_GuidLiteral(pTransactionID) & "}};"
                pTbl = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), pSql, True)
                ' Each copy gets a Guid.NewGuid key. The VALUES list has no column names, so it
                ' depends on LinkedFiles columns being ordered as key, linked record, type, URL,
                ' description, user, date.
                For pIterator = 0 To pTbl.Rows.Count - 1
                    pSql = "INSERT INTO LinkedFiles Values('" & Guid.NewGuid.ToString & "','" & gf_SqlLiteral(pInvoiceNum) & "'," & _
                    9 & ",'" & pTbl.Rows(pIterator)("FileURL").ToString.Replace("'", "''") & "','" & pTbl.Rows(pIterator)("Description").ToString.Replace("'", "''") & "','" & _
                    gf_SqlLiteral(HttpContext.Current.Session("gs_UserID")) & "',#" & MakeUSDATE(Date.UtcNow, False) & "# );"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), pSql)
                Next
            End If
        End If
        ' Same two provider paths as the expense block, joined through TimeEntry.TEID and, on SQL,
        ' limited to EntryType=2.
        If pAttachTE <> "0" Then
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                pSql = "INSERT INTO LinkedFiles SELECT NewID(),'" & gf_SqlLiteral(pInvoiceNum) & "'," & _
                9 & " ,FileUrl,Description,'" & gf_SqlLiteral(HttpContext.Current.Session("gs_UserID")) & "','" & _
                MakeUSDATE(Date.UtcNow, False) & "'"
                pSql = pSql & " FROM LinkedFiles LF INNER JOIN TimeEntry TE ON TE.TEID= LF.LinkedRecordID WHERE TE.TransactionID='{" & _
                gf_SqlLiteral(pTransactionID) & "}' AND ( EntryType=2);"

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), pSql)
            Else
                pSql = "SELECT LF.* FROM "
                pSql = pSql & " LinkedFiles LF INNER JOIN TimeEntry TE ON TE.TEID= LF.LinkedRecordID WHERE TE.TransactionID={guid {" & _
                gf_GuidLiteral(pTransactionID) & "}};"
                pTbl = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), pSql, True)
                For pIterator = 0 To pTbl.Rows.Count - 1
                    pSql = "INSERT INTO LinkedFiles Values('" & Guid.NewGuid.ToString & "','" & gf_SqlLiteral(pInvoiceNum) & "'," & _
                    9 & ",'" & pTbl.Rows(pIterator)("FileURL").ToString.Replace("'", "''") & "','" & pTbl.Rows(pIterator)("Description").ToString.Replace("'", "''") & "','" & _
                     gf_SqlLiteral(HttpContext.Current.Session("gs_UserID")) & "',#" & MakeUSDATE(Date.UtcNow, False) & "# );"

                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), pSql)
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds a WHERE fragment listing the project and all of its descendants, using
    ''' ProjectNodelevel, whose NodeLevel runs from 0 for roots to 3. It returns "" if nothing is
    ''' found or anything throws.
    ''' </summary>
    Function gf_GetSubLevelsOfProject(ByVal pProjectID) As String
        Try
            Dim pSql As String
            Dim pTbl As DataTable
            Dim pProjectKey As String = gf_SqlLiteral(pProjectID)
            ' The project's own level decides which join columns can hold it or its descendants. A
            ' project at level 1 gives iterations 1, 2 and 3.
            Dim pProjLevel As Integer = gf_ExecuteQueryScalar("SELECT NodeLevel FROM ProjectNodelevel WHERE ProjectID='" & _
                                    pProjectKey & "';", HttpContext.Current.Session("cnGlobal"))
            pSql = ""
            ' Each iteration selects one level column from the same four-way left-join chain, root
            ' to level 3. UNION joins the pieces and drops duplicate IDs. A NodeLevel above 3
            ' means the loop never runs and pSql stays empty.
            For pIterator As Integer = pProjLevel To 3
                pSql = pSql & "SELECT N" & pIterator.ToString & ".ProjectID "
                pSql = pSql & "FROM ((((SELECT * from ProjectNodelevel WHERE NodeLevel=0) N0 LEFT JOIN "
                pSql = pSql & "(SELECT * FROM ProjectNodelevel WHERE NodeLevel=1) N1 ON N0.ProjectID=N1.ParentProjectID) LEFT JOIN "
                pSql = pSql & "(SELECT * FROM ProjectNodelevel WHERE NodeLevel=2) N2 ON N1.ProjectID=N2.ParentProjectID) LEFT JOIN "
                pSql = pSql & "(SELECT * FROM ProjectNodelevel WHERE NodeLevel=3) N3 ON N2.ProjectID=N3.ParentProjectID) "
                ' The project may sit in any of the four columns, so all are tested. Columns above
                ' it in the tree hold its ancestors and are never selected, because the loop
                ' starts at its own level.
                pSql += " WHERE (N0.ProjectID='" & pProjectKey & "' OR N1.ProjectID='" & _
                pProjectKey & "' OR N2.ProjectID='" & _
                pProjectKey & "' OR N3.ProjectID='" & _
                pProjectKey & "') "
                ' Rows with no node at this depth come back NULL from the left join and are
                ' excluded here.
                pSql += "AND (N" & pIterator.ToString & ".ProjectID IS NOT NULL) "
                If pIterator < 3 Then
                    pSql += " UNION "
                End If
            Next
            pTbl = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), pSql, True)
            ' Every ID is prefixed with " OR ". For IDs A and B this gives " ( OR ProjectID='A' OR
            ' ProjectID='B'", which the next block closes and cleans up.
            Dim pLevelFilter As String = " ("
            For pIterator As Integer = 0 To pTbl.Rows.Count - 1
                pLevelFilter += " OR ProjectID='" & gf_SqlLiteral(pTbl.Rows(pIterator)(0)) & "'"
            Next
            ' The Replace removes the leading OR, giving " ( ProjectID='A' OR ProjectID='B') ". If
            ' no rows came back the string is still " (" and becomes "".
            If pLevelFilter <> " (" Then
                pLevelFilter += ") "
                pLevelFilter = pLevelFilter.Replace(" ( OR", " (")
            Else
                pLevelFilter = ""
            End If
            Return pLevelFilter
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Counts levels by following Project.ParentProjectID upward, up to three times. Unlike
    ''' NodeLevel, this numbering starts at 1. A project with no parent is 1 and one whose parent
    ''' has no parent is 2.
    ''' </summary>
    Function gf_GetLevelOfProject(ByVal strProjectID As String) As Integer
        Dim strSql As String = ""
        Dim strResult As String = ""

        ' Check if is the parent project
        strSql = "SELECT ParentProjectID FROM Project WHERE ProjectID = '" & gf_SqlLiteral(strProjectID) & "';"
        strResult = gf_ExecuteQueryScalar(strSql, HttpContext.Current.Session("cnGlobal"))

        If strResult = "" Then
            Return 1
        Else
            strProjectID = strResult

            ' Check if is the second project
            strSql = "SELECT ParentProjectID FROM Project WHERE ProjectID = '" & gf_SqlLiteral(strProjectID) & "';"
            strResult = gf_ExecuteQueryScalar(strSql, HttpContext.Current.Session("cnGlobal"))
            If strResult = "" Then
                Return 2
            Else
                strProjectID = strResult

                ' Check if is the third project
                strSql = "SELECT ParentProjectID FROM Project WHERE ProjectID = '" & gf_SqlLiteral(strProjectID) & "';"
                strResult = gf_ExecuteQueryScalar(strSql, HttpContext.Current.Session("cnGlobal"))
                If strResult = "" Then
                    Return 3
                Else
                    ' Three ancestors or more all give 4; deeper levels are not told apart.
                    Return 4
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' True when at least one project names this one as its parent. Only the first matching row is
    ''' read.
    ''' </summary>
    Function gf_IsParentProject(ByVal strProjectID As String) As Boolean
        Dim strSql As String = ""
        Dim strResult As String = ""

        strSql = "SELECT ProjectID FROM Project WHERE ParentProjectID = '" & gf_SqlLiteral(strProjectID) & "';"
        strResult = gf_ExecuteQueryScalar(strSql, HttpContext.Current.Session("cnGlobal"))

        If strResult <> "" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The comparison with "Main" is exact and case-sensitive, so "MAIN" or a missing project gives
    ''' False.
    ''' </summary>
    Function gf_IsProjectOfMainStatus(ByVal strProjectID As String) As Boolean
        Dim strSql As String = ""
        Dim strResult As String = ""

        strSql = "SELECT ProjectStatus FROM PROJECT WHERE ProjectID='" & gf_SqlLiteral(strProjectID) & "';"
        strResult = gf_ExecuteQueryScalar(strSql, HttpContext.Current.Session("cnGlobal"))

        If strResult = "Main" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Counts the direct children only, not grandchildren. The Integer from CInt is narrowed into
    ''' Int16, which cannot hold more than 32767.
    ''' </summary>
    Function gf_NumberOfPhasesInProject(ByVal projectID As String) As Int16
        Dim strSql As String = ""
        Dim numberPhase As Int16

        strSql = "SELECT Count(ProjectID) FROM Project WHERE ParentProjectID = '" & gf_SqlLiteral(projectID) & "';"
        numberPhase = CInt(gf_ExecuteQueryScalar(strSql, HttpContext.Current.Session("cnGlobal")))
        Return numberPhase
    End Function

    ''' <summary>
    ''' Binds the terms list, always shown by Name. Its value is TermID when bindTermID is set and
    ''' Name otherwise. Any error is swallowed and leaves the control unbound.
    ''' </summary>
    Public Sub gp_FillTermsCombo(ByRef Control As System.Web.UI.WebControls.DropDownList, Optional ByVal bindTermID As Boolean = False, Optional ByVal InsertEmptyRow As Boolean = True)
        Dim strSQL As String = String.Empty
        Dim adoDataTable As DataTable = Nothing
        Dim adoDataRow As DataRow = Nothing

        Try

            If bindTermID Then
                strSQL = "SELECT TermID,Name FROM TermsTable ORDER BY Name;"
                Control.DataValueField = "TermID"
            Else
                strSQL = "SELECT Name FROM TermsTable ORDER BY Name;"
                Control.DataValueField = "Name"
            End If
            Control.DataTextField = "Name"

            adoDataTable = gf_GetDataTable(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), strSQL, 1, 10, HttpContext.Current.Session("MaximumRecords"), True)
            adoDataRow = adoDataTable.NewRow

            ' A Guid column cannot hold "", so the placeholder row gets Guid.Empty when TermID is
            ' the first column.
            If adoDataRow.Table.Columns.Item(0).DataType.ToString = "System.Guid" Then
                adoDataRow.Item(0) = Guid.Empty
            Else
                adoDataRow.Item(0) = ""
            End If

            ' The blank row is inserted at index 0 so it becomes the first, default entry.
            If InsertEmptyRow Then
                adoDataTable.Rows.InsertAt(adoDataRow, 0)
            End If
            Control.DataSource = adoDataTable
            Control.DataBind()

        Catch ex As Exception
            If adoDataTable IsNot Nothing Then adoDataTable.Dispose()
            adoDataTable = Nothing
            adoDataRow = Nothing
        Finally
            strSQL = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Fills the list with CurrencyMultiplier countries, using the country as both text and value,
    ''' and always puts a blank entry first.
    ''' </summary>
    Public Sub gp_FillCurrencyCombo(ByRef Control As System.Web.UI.WebControls.DropDownList)
        Dim strSQL As String = String.Empty
        Dim adoDataTable As DataTable = Nothing
        Dim adoDataRow As DataRow = Nothing

        Try
            strSQL = "SELECT Country FROM CurrencyMultiplier;"
            Control.DataValueField = "Country"
            Control.DataTextField = "Country"

            adoDataTable = gf_GetDataTable(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), strSQL, 1, 10, HttpContext.Current.Session("MaximumRecords"), True)
            adoDataRow = adoDataTable.NewRow

            adoDataRow.Item(0) = ""

            adoDataTable.Rows.InsertAt(adoDataRow, 0)
            Control.DataSource = adoDataTable
            Control.DataBind()
            ' DataBind has already copied the rows into the list items, so the table is no longer
            ' needed here.
            adoDataTable.Dispose()
            adoDataTable = Nothing
            adoDataRow = Nothing

        Catch ex As Exception
            If adoDataTable IsNot Nothing Then adoDataTable.Dispose()
            adoDataTable = Nothing
            adoDataRow = Nothing
        Finally
            strSQL = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the grace days for a term. No row, an empty value or any error leads to the
    ''' function's default return value of 0, because only the non-empty branch has a Return.
    ''' </summary>
    Function gf_GetGraceDays(ByVal pTermID As String) As Integer
        Dim pGrceDays As String
        Dim pSql As String = String.Empty
        Try
            ' Jet needs a {guid {...}} literal, so the ID must parse as a GUID or the lookup fails
            ' into the Catch. Other providers compare TermID to the braced ID as quoted text.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                pSql = "SELECT GraceDays FROM TermsTable WHERE TermID={guid {" & gf_GuidLiteral(pTermID) & "}};"
            Else
                pSql = "SELECT GraceDays FROM TermsTable WHERE TermID='{" & gf_SqlLiteral(pTermID) & "}';"
            End If
            pGrceDays = gf_ExecuteQueryScalar(pSql, HttpContext.Current.Session("cnGlobal"))
            If pGrceDays = String.Empty Then
                pGrceDays = CStr(0)
            Else
                Return CInt(pGrceDays)
            End If
        Catch ex As Exception
            pGrceDays = CStr(0)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same provider split as gf_GetGraceDays. It returns "" on error and otherwise passes
    ''' through whatever the scalar query returns.
    ''' </summary>
    Function gf_GetTermName(ByVal pTermID As String) As String
        Dim pTermName As String = String.Empty
        Dim pSql As String = ""
        Try
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                pSql = "SELECT Name FROM TermsTable WHERE TermID={guid {" & gf_GuidLiteral(pTermID) & "}};"
            Else
                pSql = "SELECT Name FROM TermsTable WHERE TermID='{" & gf_SqlLiteral(pTermID) & "}';"
            End If
            pTermName = gf_ExecuteQueryScalar(pSql, HttpContext.Current.Session("cnGlobal"))
            Return pTermName
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up a class name by ID. Errors are logged rather than rethrown, and an empty ID returns
    ''' "" without querying.
    ''' </summary>
    Public Function gf_GetClassName(ByVal pClassID As String) As String
        Dim strClassName As String = String.Empty
        Dim strTerms As String = String.Empty
        Dim strSQL As String

        Try

            If pClassID = String.Empty Then Return ""

            If pClassID <> String.Empty Then
                strSQL = ""
                strTerms = String.Empty
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strSQL = "SELECT ClassName FROM ClassList WHERE ClassID={guid {" & gf_GuidLiteral(pClassID) & "}};"
                Else
                    ' Unlike the term lookups, the non-Jet path compares ClassID without braces
                    ' around the value.
                    strSQL = "SELECT ClassName FROM ClassList WHERE ClassID='" & gf_SqlLiteral(pClassID) & "';"
                End If
                strTerms = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))
                If strTerms <> String.Empty Then
                    strClassName = strTerms
                Else
                    strClassName = ""
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return strClassName

    End Function

    ''' <summary>
    ''' Runs the base query once per column, each time with a LIKE filter on the escaped search
    ''' text. It merges the matches and returns them without duplicates, or returns Nothing if
    ''' anything throws.
    ''' </summary>
    Function gf_QuickSearch(ByVal sSQl As String, ByVal pSearchString As String, _
    ByVal columnlist() As String, Optional pLikeOperation As String = "MATCH_WHOLE") As DataTable

        Try

            Dim strCriteria As String = String.Empty
            Dim ResultDataRowList As New List(Of DataRow)()
            Dim i As Integer
            Dim adoDataTable As New DataTable
            pSearchString = gf_SqlLiteral(pSearchString)

            ' A row that matches in two columns is collected twice here; the DISTINCT step below
            ' removes the copy.
            For i = 0 To Enumerable.Count(columnlist) - 1
                ' MATCH_START adds a trailing %, MATCH_END a leading %, and MATCH_WHOLE both. An
                ' unrecognized value leaves strCriteria as it was before this iteration.
                Select Case pLikeOperation.ToUpper
                    Case "MATCH_START"

                        ' The test for "WHERE" is case-sensitive. A base query written with
                        ' lowercase "where" gets a second WHERE clause added.
                        If sSQl.Contains("WHERE") Then
                            strCriteria = sSQl & "  AND " & columnlist(i) & " LIKE '" & pSearchString & "%';"
                        Else
                            strCriteria = sSQl & "  WHERE " & columnlist(i) & " LIKE '" & pSearchString & "%';"
                        End If
                    Case "MATCH_END"
                        If sSQl.Contains("WHERE") Then
                            strCriteria = sSQl & "  AND " & columnlist(i) & " LIKE '%" & pSearchString & "';"
                        Else
                            strCriteria = sSQl & "  WHERE " & columnlist(i) & " LIKE '%" & pSearchString & "';"
                        End If
                    Case "MATCH_WHOLE"
                        If sSQl.Contains("WHERE") Then
                            strCriteria = sSQl & "  AND " & columnlist(i) & " LIKE '%" & pSearchString & "%';"
                        Else
                            strCriteria = sSQl & "  WHERE " & columnlist(i) & " LIKE '%" & pSearchString & "%';"
                        End If
                End Select

                adoDataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strCriteria, True)

                If adoDataTable IsNot Nothing Then
                    If adoDataTable.Rows.Count > 0 Then
                        ResultDataRowList.AddRange(adoDataTable.Rows.OfType(Of DataRow)())
                    End If
                End If
            Next


            If ResultDataRowList.ToList.Count > 0 Then
                adoDataTable = ResultDataRowList.CopyToDataTable
                ' ToTable(True) keeps only distinct rows across all columns, removing rows found
                ' through more than one column.
                adoDataTable = adoDataTable.DefaultView.ToTable(True)
                Return adoDataTable
            Else
                ' With no matches, everything from the last WHERE onward is replaced by WHERE 1=2.
                ' The query then returns no rows but still has the base query's columns, so
                ' callers get an empty table of the expected shape.
                If sSQl.LastIndexOf("WHERE") >= 0 Then
                    sSQl = sSQl.Remove(sSQl.LastIndexOf("WHERE"), sSQl.Length - sSQl.LastIndexOf("WHERE")) & "  WHERE 1=2;"
                Else
                    sSQl = sSQl & "  WHERE 1=2;"
                End If
                adoDataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), sSQl, True)
                Return adoDataTable
            End If

        Catch ex As Exception

            Return Nothing

        End Try

    End Function


    Function gf_IsWebLink(ByVal pLink As String) As Boolean
        If pLink.StartsWith("http://") Or pLink.StartsWith("https://") Or pLink.StartsWith("ftp://") Or pLink.StartsWith("sftp://") Or pLink.StartsWith("smb://") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal. Convert.ToString
    ''' turns Nothing into an empty string.
    ''' </summary>
    Private Function gf_SqlLiteral(ByVal pValue As Object) As String
        Return Convert.ToString(pValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Guid.Parse accepts the ID with or without braces and throws FormatException for anything
    ''' else. The "D" format writes hyphens and no braces, which is why callers add the braces
    ''' themselves.
    ''' </summary>
    Private Function gf_GuidLiteral(ByVal pValue As Object) As String
        Return Guid.Parse(Convert.ToString(pValue)).ToString("D")
    End Function


End Module
