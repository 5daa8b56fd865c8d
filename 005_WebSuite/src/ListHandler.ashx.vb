' Serves a paged list as JSON to the browser, reading the list's SQL, connection and settings from
' session state. A request with PageNumber reruns the stored query for that page, one with SortBy
' rewrites its ORDER BY and reruns it, and any other request builds a fresh table through
' ff_ParseRequest and applies the saved sort. Both the paging and sorting paths read
' Session("lstsSQL"), so a query must already be stored there. Whatever table results is sliced by
' PageSize and written as a metadata object followed by one object per row.
Imports JayRock.Json
Imports JayRock.Json.Conversion
Imports System.Data.OleDb
Imports System
Imports System.Web
Imports System.Web.Script.Serialization
Imports BQTimeLock2017Netx64
Imports Microsoft.VisualBasic.FileIO.FileSystem
Partial Public Class ListHandler
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Compared with "Project" in ProcessRequest to decide whether the client-label sort check
    ''' runs.
    ''' </summary>
    Dim strVal As String = String.Empty
    ''' <summary>
    ''' Rows per page for the page count and the row slice written to the response.
    ''' </summary>
    Dim PageSize As Integer = 30
    Dim RUD_EmpMNGR As Boolean = True
    Dim TERUDNUrTEs As Boolean = True
    Dim curr_EmpID As String = String.Empty
    Dim status As Boolean = True
    Dim curr_ProjID As String = String.Empty
    Dim curr_SortOrder As String = String.Empty
    Dim curr_Filterlist As String = String.Empty
    Dim projectcontrol As Boolean = False
    Dim clientRule As Boolean = True

    Dim filtersON As Boolean = False
    Dim reqtextbxName As String = String.Empty
    Dim showInactive As Boolean = False
    Dim ClientProjects As Boolean = False
    Dim ClntID As String = String.Empty
    Dim Reqfrm As String = String.Empty
    Dim SkipEmployeeControl As Boolean = True
    Dim MIProjstatus As Boolean = False
    Dim ShowSupervisor As Boolean = False
    Dim PConEcSecurity As Boolean = False
    Dim AccountDisplayType As String = String.Empty
    Dim ShowConsultants As Boolean = False
    Dim ShowEmployeeOnly As Boolean = False
    Dim GetBalance As Boolean = False
    Dim PaymentMethod As String = String.Empty
    Dim FromPayVB As Boolean = False
    Dim BankAccountId As String = String.Empty
    Dim isAccountsPayable As Boolean = False
    Dim isOtherAccounts As Boolean = True
    Dim pVendorID As String = ""
    Dim BankAccount As String = String.Empty
    Dim ExcludeUndepositedFundAccount As Boolean = True
    Dim ExcludeZeroAccountType As Boolean = True
    Dim ShowActiveAccounts As Boolean = False
    Dim FromSettings As Boolean = False
    Dim AccountTypeID As String = ""
    Dim isCreditCard As Boolean = False

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler for each request, so the instance fields
            ' start from their initial values every time.
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim dt As DataTable
        Dim dv As New DataView
        Dim strSortOrder As String
        Dim intCurrentPage As Integer = 1

        ' PageNumber wins over SortBy when both are sent; CInt throws if the value is not numeric.
        If context.Request("PageNumber") <> "" Then
            dt = ff_GetNextPage(context.Request("PageNumber"))
            intCurrentPage = CInt(context.Request("PageNumber"))
        ElseIf context.Request("SortBy") <> "" Then
            dt = ff_SortTable(context.Request("SortBy"))
            intCurrentPage = CInt("1")
        Else
            ' Only this path applies the saved sort and stores the table in Session("ListTble").
            dt = ff_ParseRequest(context)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                strSortOrder = ""

                ' Reads the saved sort setting, falling back to "ID ASC".
                strSortOrder = gf_GetSettings(CType(context.Session("cnGlobal"), OleDbConnection), "FrmList_GRID_SORTFLD", "ID ASC", True, context.Session("gs_UserID").ToUpper(), False)

                If strVal <> "Project" Then
                    If strSortOrder = context.Session("Client_CustomLabel") & "ID ASC" Or _
                       strSortOrder = context.Session("Client_CustomLabel") & "ID DESC" Then
                        strSortOrder = "ID"
                    End If
                End If

                context.Session("TLIST_LastSortOrder") = IIf((strSortOrder.Contains("ASC")), "ASC", "DESC")
                dv = dt.DefaultView
                ' Strips the direction words to get the column name; a saved column the table
                ' lacks falls back to "ID ASC" instead of letting the DataView throw.
                If Not dt.Columns.Contains(strSortOrder.Replace("ASC", "").Replace("DESC", "").Trim) Then
                    dv.Sort = "ID ASC"
                Else
                    dv.Sort = strSortOrder
                End If
                ' ToTable copies the rows in sorted order, so the index-based slicing below
                ' follows the sort.
                dt = dv.ToTable()
                context.Session("ListTble") = dt
            End If
        End If

        ' A Nothing or empty table writes no body at all, which is also what a failed page or sort
        ' query produces.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim writer As JsonTextWriter
            Dim NewID As String
            Dim ID As String

            ' The TxtBox and ViewBy session values are wrapped in HTML-encoded quotes with a
            ' trailing comma and sent as one string member.
            NewID = "&quot;" & context.Session("TxtBox") + "&quot;,&quot;" + context.Session("ViewBy") & "&quot;,"
            writer = New JsonTextWriter(context.Response.Output)
            writer.WriteStartArray()
            writer.WriteStartObject()
            writer.WriteMember("CustomString")
            writer.WriteValue(NewID)

            ' Ceiling division: 65 rows with PageSize 30 gives 65 \ 30 = 2, remainder 5, so 3
            ' pages.
            Dim intTotalPages As Integer = dt.Rows.Count \ PageSize
            If (dt.Rows.Count Mod PageSize) > 0 Then
                intTotalPages += 1
            End If

            writer.WriteMember("PageData")
            writer.WriteValue(intTotalPages & "," & intCurrentPage)

            writer.WriteEndObject()

            ' Page 3 of 65 rows gives start 60 and end 89, clamped to 64. A page past the end
            ' restarts at row 0, while PageData still reports the requested page.
            Dim intStartCount As Integer = PageSize * (intCurrentPage - 1)
            If intStartCount >= dt.Rows.Count Then intStartCount = 0
            Dim intEndCount As Integer = intStartCount + PageSize - 1
            If intEndCount >= dt.Rows.Count Then intEndCount = dt.Rows.Count - 1

            For i As Int16 = intStartCount To intEndCount
                writer.WriteStartObject()
                For c As Int16 = 0 To dt.Columns.Count - 1
                    ID = dt.Columns(c).ColumnName()
                    writer.WriteMember(ID)
                    ' Every value is written as a string, and DBNull becomes an empty string.
                    If Not IsDBNull(dt.Rows(i)(ID)) Then
                        ID = dt.Rows(i)(ID).ToString()
                    Else
                        ID = String.Empty
                    End If
                    writer.WriteValue(ID)
                Next
                writer.WriteEndObject()
            Next i

            ' The array's first element is the metadata object; each later element is a row keyed
            ' by column name.
            writer.WriteEndArray()
        End If

    End Sub

    ''' <summary>
    ''' Reruns the stored session query for the requested page with 30 rows per page. Any exception
    ''' is swallowed and Nothing is returned.
    ''' </summary>
    Private Function ff_GetNextPage(ByVal pPageNumber) As DataTable
        Dim dt As DataTable = Nothing
        Dim cnGlobal As OleDbConnection

        Try
            cnGlobal = DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection)
            dt = gf_GetDataTable(cnGlobal, HttpContext.Current.Session("lstsSQL"), pPageNumber, 30, HttpContext.Current.Session("MaximumRecords"), True)

        Catch ex As Exception
            'Error Executing the SQL..
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Toggles the sort direction. If the stored query ends in DESC the new ORDER BY is ASC,
    ''' otherwise it is DESC. For example, "... ORDER BY Name DESC;" sorted by ID becomes "... ORDER
    ''' BY ID ASC;". The query always runs from page 1.
    ''' </summary>
    Private Function ff_SortTable(ByVal pSortByField As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim cnGlobal As OleDbConnection

        Dim PageNo As String = "1"
        Dim strUpdatedSql As String
        Dim GetNewFields As Boolean

        strUpdatedSql = HttpContext.Current.Session("lstsSQL")
        '************ MICROSOFT JET SQL ***********
        If HttpContext.Current.Session("gs_DataProvider") = "JET" Then
            GetNewFields = ff_GetCorrectFieldNameforSorting(pSortByField)
        End If

        ' Accepts only bracketed names or runs of word characters and dots. Any other value leaves
        ' the query untouched, and the stored query reruns unchanged.
        Dim blnValidSortField As Boolean = pSortByField IsNot Nothing AndAlso _
            System.Text.RegularExpressions.Regex.IsMatch(pSortByField, "^(\[[^\[\]]+\]|[\w.])+$")

        ' Other providers, or a Jet field that could not be mapped, also skip the rewrite.
        If (HttpContext.Current.Session("gs_DataProvider") = "SQL" Or GetNewFields = True) AndAlso blnValidSortField Then
            If strUpdatedSql.EndsWith("DESC") Or strUpdatedSql.EndsWith("DESC;") Then
                If strUpdatedSql.IndexOf("ORDER BY") <> -1 Then
                    ' Everything from the first "ORDER BY" onward is dropped before the new clause
                    ' is appended.
                    strUpdatedSql = strUpdatedSql.Substring(0, strUpdatedSql.IndexOf("ORDER BY"))
                    strUpdatedSql += " ORDER BY " & pSortByField & " ASC;"
                Else
                    ' Removes every semicolon in the query, not only a trailing one, before the
                    ' clause and a new terminator are appended.
                    strUpdatedSql = strUpdatedSql.Replace(";", "")
                    strUpdatedSql += " ORDER BY " & pSortByField & " ASC;"
                End If
            Else
                If strUpdatedSql.IndexOf("ORDER BY") <> -1 Then
                    strUpdatedSql = strUpdatedSql.Substring(0, strUpdatedSql.IndexOf("ORDER BY"))
                    strUpdatedSql += " ORDER BY " & pSortByField & " DESC;"
                Else
                    strUpdatedSql = strUpdatedSql.Replace(";", "")
                    strUpdatedSql += " ORDER BY " & pSortByField & " DESC;"
                End If
            End If
        End If
        '***********************

        Try
            cnGlobal = DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection)
            dt = gf_GetDataTable(cnGlobal, strUpdatedSql, PageNo, 30, HttpContext.Current.Session("MaximumRecords"), True)
            ' Storing the query back makes the next sort flip from this direction. A query that
            ' failed (gf_GetDataTable logs it and gives Nothing) is not kept.
            If dt IsNot Nothing Then HttpContext.Current.Session("lstsSQL") = strUpdatedSql
        Catch ex As Exception
            'Error Executing the SQL..
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Rewrites the field ByRef into a qualified column for the table named after " FROM " in the
    ''' stored query. It returns True only for a recognised table and field. If no table matches,
    ''' the function falls through to its default False and the field is unchanged.
    ''' </summary>
    Private Function ff_GetCorrectFieldNameforSorting(ByRef pSortByField As String) As Boolean
        Dim strUpdatedSql As String
        strUpdatedSql = HttpContext.Current.Session("lstsSQL")

        ' Tables are checked in this order, so the first matching " FROM x " text decides the
        ' mapping.
        If strUpdatedSql.Contains(" FROM Project ") Then
            ff_GetCorrectFieldNameforSorting = True
            ' Only Project also maps ClientID; every other table maps just ID and Name.
            If pSortByField = "ID" Then
                pSortByField = "Project.ProjectID"
            ElseIf pSortByField = "Name" Then
                pSortByField = "Project.ProjectName"
            ElseIf pSortByField = "ClientID" Then
                pSortByField = "Project.ClientID"
            Else
                ff_GetCorrectFieldNameforSorting = False
            End If
        ElseIf strUpdatedSql.Contains(" FROM Employee ") Then
            ff_GetCorrectFieldNameforSorting = True
            If pSortByField = "ID" Then
                pSortByField = "Employee.EmployeeID"
            ElseIf pSortByField = "Name" Then
                pSortByField = "Employee.EmpFName"
            Else
                ff_GetCorrectFieldNameforSorting = False
            End If
        ElseIf strUpdatedSql.Contains(" FROM Activity ") Then
            ff_GetCorrectFieldNameforSorting = True
            If pSortByField = "ID" Then
                pSortByField = "Activity.ActivityID"
            ElseIf pSortByField = "Name" Then
                pSortByField = "Activity.ActivityDescription"
            Else
                ff_GetCorrectFieldNameforSorting = False
            End If
        ElseIf strUpdatedSql.Contains(" FROM Expense ") Then
            ff_GetCorrectFieldNameforSorting = True
            If pSortByField = "ID" Then
                pSortByField = "Expense.ExpID"
            ElseIf pSortByField = "Name" Then
                pSortByField = "Expense.ExpDescription"
            Else
                ff_GetCorrectFieldNameforSorting = False
            End If
        ElseIf strUpdatedSql.Contains(" FROM Client ") Then
            ff_GetCorrectFieldNameforSorting = True
            If pSortByField = "ID" Then
                pSortByField = "Client.ClientID"
            ElseIf pSortByField = "Name" Then
                pSortByField = "Client.ClientCompany"
            Else
                ff_GetCorrectFieldNameforSorting = False
            End If
        End If

    End Function

End Class
