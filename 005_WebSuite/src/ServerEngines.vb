Imports BQTable.Globals
''' <summary>
''' Answers a lookup request with a JSON array of objects, each holding one "ID" string taken from
''' an Employee query. Only rows whose ID matches the text in the "ids" query value are returned.
''' The rows the caller may see are narrowed by the session user's rights, the project's control
''' list, its budget or the user's saved filters.
''' </summary>
Public Class ServerEngines_empVen
  Inherits System.Web.UI.Page
  Private m_dt As DataTable
  Private m_InputDataString As String = String.Empty
  Private m_Sql As String = String.Empty
  Private m_lsCount As String = String.Empty
  Private m_budgetID As String = String.Empty
  Private m_projectID As String = String.Empty
  Private m_CurrentUserLogedIn As String = String.Empty
  Private m_FilterList As String = String.Empty
  Private m_FiltersON As Boolean = False
  Private m_ProjectControl As Boolean = False
  Private m_allEmpData As Boolean = False
  Private m_EmpManager As Boolean = False
  Private m_MaxRecords As Integer
  Private m_currentUserLoggedIn As String = String.Empty
  Private m_TableName As String = String.Empty
  Private m_Cn As OleDb.OleDbConnection
  Private m_DV As DataView
  Private m_DV1 As DataView
  Private SnName As String = String.Empty
  Private m_FromAccount As Boolean = False
  Private m_DisplayType As Boolean = False
  ''' <summary>
  ''' Reads the query values, builds the Employee table or reuses one cached in the session, filters
  ''' it by the typed text and streams the matches as JSON. Every exit before the writer is created
  ''' leaves the response body empty, not even "[]".
  ''' </summary>
  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    m_Cn = Session("cnGlobal")
    m_InputDataString = Request.QueryString("ids")
    If m_InputDataString Is Nothing OrElse m_InputDataString.Trim = String.Empty Then
      Exit Sub
    End If
    ' The text is later placed inside a quoted RowFilter Like pattern, so quotes are doubled
    ' (O'Brien becomes O''Brien) and brackets, which DataView patterns treat specially, are
    ' dropped. Input made only of brackets, such as "[]", ends up empty and exits below.
    m_InputDataString = m_InputDataString.Replace("'", "''")
    m_InputDataString = m_InputDataString.Replace("[", "")
    m_InputDataString = m_InputDataString.Replace("]", "")
    If m_InputDataString.Length <= 0 Then
      Exit Sub
    End If
    If Request.QueryString("flts") IsNot Nothing Then
      ' CBool accepts "True", "False" or numeric text. Any other non-blank value raises an
      ' exception and fails the request.
      m_FiltersON = CBool(Request.QueryString("flts").Trim())
    End If
    If Request.QueryString("cpid") IsNot Nothing Then
      m_projectID = Request.QueryString("cpid").Trim()
    End If
    If (Request.QueryString("tn") IsNot Nothing) Then
      m_TableName = Request.QueryString("tn").Trim()
    End If
    ' The employee scope is the session user's, whatever user the client names (culi).
    m_currentUserLoggedIn = Session("gs_UserID") & ""
    ' Falls back to an empty string when the session has no user, so the Replace calls in
    ' GenerateDataTable never run on Nothing.
    SnName = Request.QueryString("SnName")
    If (Request.QueryString("AED") IsNot Nothing) Then
      ' The text converts implicitly to Boolean. When "AED" is absent, all-data access is assumed,
      ' subject to the security check below.
      m_allEmpData = Request.QueryString("AED")
    Else
      m_allEmpData = True
    End If
    ' The client's all-data flag only narrows: with security on, a list of all employees takes the
    ' session user's right to them (the simple expense log's, else the time card's).
    If m_TableName <> "" AndAlso Session("gb_SecurityOn") = True AndAlso Session(If(Request.UrlReferrer IsNot Nothing AndAlso Request.UrlReferrer.LocalPath.Contains("SimpleEL.aspx"), "giELReadAllEmpData", "giTERUDNUrTEs")) <> True Then m_allEmpData = False

    ' Project control is on unless the client sends a non-empty "pc" value that converts to False.
    If (Request.QueryString("pc") IsNot Nothing AndAlso Not Request.QueryString("pc") = "") Then
      m_ProjectControl = Request.QueryString("pc")
    Else
      m_ProjectControl = True
    End If

    If (Request.QueryString("emgr") IsNot Nothing) Then
      m_EmpManager = Request.QueryString("emgr")
    End If
    If (Request.QueryString("fromaccount") IsNot Nothing) Then
      m_FromAccount = Request.QueryString("fromaccount")
    End If

    m_CurrentUserLogedIn = Session("gs_UserID")
    ' Defaults to 1000 rows. A session value replaces it before the table is built, so it is in
    ' effect for both GenerateDataTable calls.
    m_MaxRecords = 1000
    If (Session("MaximumRecords") IsNot Nothing) Then
      m_MaxRecords = Session("MaximumRecords")
    End If

    GenerateDataTable()


    ' For requests coming from the simple time-entry or expense-log pages, the table just built is
    ' used as is and the session cache is not touched. Otherwise a table is cached under SnName on
    ' first use, and later requests read that cached copy instead of the one built above.
    If Request.UrlReferrer IsNot Nothing AndAlso ((Request.UrlReferrer.LocalPath.ToString.Contains("SimpleTE.aspx")) Or (Request.UrlReferrer.LocalPath.ToString.Contains("SimpleEL.aspx"))) Then
    ElseIf (Session(SnName) Is Nothing) Then
      GenerateDataTable()
      Session(SnName) = m_dt
    Else
      m_dt = Session(SnName)
    End If

    m_DV = New DataView(m_dt)
    If m_FromAccount Then
      ' When accounts are shown by name, the pattern skips to the text after a ". " separator. For
      ' example, ids "Lee" gives "%. Lee%", which matches "E01 |. Lee Ann".
      m_DisplayType = gf_GetSettings(m_Cn, "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False)
      If m_DisplayType Then
        m_DV.RowFilter = "ID Like '%. " + m_InputDataString + "%'"
      Else
        ' Plain prefix match: ids "E0" gives "ID Like 'E0%'", which matches "E001 |. Ann Lee".
        m_DV.RowFilter = "ID Like '" + m_InputDataString + "%'"
      End If
    Else
      m_DV.RowFilter = "ID Like '" + m_InputDataString + "%'"
    End If

    ' m_DV1 refers to the same view object, so the count read from it and the rows read through
    ' m_DV are the same rows.
    m_DV1 = m_DV

    ' Writes straight to the response, producing output such as [{"ID":"E001 |. Ann Lee"}].
    Dim jsonWriter As New Jayrock.Json.JsonTextWriter(Me.Response.Output), fieldName As String
    jsonWriter.WriteStartArray()
    Dim idx As Integer

    For idx = 0 To m_DV1.Count - 1
      jsonWriter.WriteStartObject()
      jsonWriter.WriteMember("ID")

      ' A null ID, which arises when a concatenated part such as a name is null, is written as an
      ' empty string.
      If Not (IsDBNull(m_DV(idx).Item("ID"))) Then
        fieldName = CStr(m_DV(idx).Item("ID"))
      Else
        fieldName = String.Empty
      End If
      jsonWriter.WriteValue(fieldName)
      jsonWriter.WriteEndObject()
      ' The check runs after each object is written. With no session limit, the loop stops once
      ' index 30 is written, giving 31 objects. With a limit N it gives N+2 objects. If the
      ' session value cannot be compared, the exception is swallowed and no cap applies.
      Try
        If Session("NOOFAJAXRECORDS") Is Nothing Then
          If (idx > 29) Then Exit For
        ElseIf idx > Session("NOOFAJAXRECORDS") Then
          Exit For
        End If
      Catch
      End Try
    Next

    jsonWriter.WriteEndArray()
  End Sub

  ''' <summary>
  ''' Builds the SQL for m_TableName and narrows it by the caller's scope, then loads the result
  ''' into m_dt. Only one of the project-control, budget or saved-filter restrictions is applied, in
  ''' that order of precedence.
  ''' </summary>
  Private Sub GenerateDataTable()
    ' This runs even with an empty project ID. The budget flag is read only when a budget ID comes
    ' back; otherwise it stays False.
    Dim l_budgetID As String = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID ='" + m_projectID.Replace("'", "''") + "';", m_Cn)
    Dim l_Use_EFromBudgetOnly As Boolean
    If l_budgetID.Length <> 0 Then
      l_Use_EFromBudgetOnly = gf_ExecuteQueryScalar("SELECT Use_EmpfromBudgetOnly FROM Project WHERE ProjectID ='" + m_projectID.Replace("'", "''") + "';", m_Cn)
    End If
    ' "E" selects staff (IsSub not -1), "V" selects rows with IsSub = -1, and "EV" selects both
    ' with an extra " |. VEN" or " |. EMP" suffix. Each ID has the form "EmployeeID |. First
    ' Last". Any other table name leaves m_Sql empty.
    If m_TableName = "E" Then
      m_Sql = "SELECT EmployeeID + ' |. ' + EmpFName + ' ' + EmpLName as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
    ElseIf m_TableName = "V" Then
      ' JET's isnull takes one argument and needs iif to substitute '', while other providers use
      ' the two-argument isnull(x,'').
      If Session("gs_DataProvider").ToString().Equals("JET") Then
        m_Sql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) as ID FROM Employee WHERE ((Status = 'Active' AND IsSub = -1)) "
      Else
        m_Sql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') as ID FROM Employee WHERE ((Status = 'Active' AND IsSub = -1)) "
      End If
    ElseIf m_TableName = "EV" Then
      If Session("gs_DataProvider").ToString().Equals("JET") Then
        m_Sql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active'))"
      Else
        m_Sql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active'))"
      End If
    End If

    ' The session filter is appended raw after the WHERE clause, so it must begin with its own
    ' connector such as AND.
    If Session("gs_EmpFilter") <> "" Then m_Sql += Session("gs_EmpFilter")
    If Not m_allEmpData Then
      ' AND binds tighter than OR, so the base conditions and session filter apply to the user's
      ' own row. The subquery repeats the status and type tests so that reports are limited to the
      ' same kind of rows.
      If (m_EmpManager) Then
        If m_TableName = "E" Then
          m_Sql += " AND Employee.EmployeeID='" & m_currentUserLoggedIn.Replace("'", "''") & "'" & " OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & m_currentUserLoggedIn.Replace("'", "''") & "' AND (Status = 'Active' AND IsSub <> -1)))) "
        ElseIf m_TableName = "V" Then
          m_Sql += " AND Employee.EmployeeID='" & m_currentUserLoggedIn.Replace("'", "''") & "'" & " OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & m_currentUserLoggedIn.Replace("'", "''") & "' AND (Status = 'Active' AND IsSub = -1)))) "
        ElseIf m_TableName = "EV" Then
          m_Sql += " AND Employee.EmployeeID='" & m_currentUserLoggedIn.Replace("'", "''") & "'" & " OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & m_currentUserLoggedIn.Replace("'", "''") & "' AND (Status = 'Active')))) "
        End If
      Else
        ' Without manager rights, the list is only the session user's own row.
        m_Sql += " AND Employee.EmployeeID='" + m_currentUserLoggedIn.Replace("'", "''") + "' "
      End If
    Else
      ' The project-control list is checked first. If it has entries, it alone limits the rows,
      ' even when a budget or saved filters also exist.
      If (m_projectID <> String.Empty) And m_ProjectControl Then
        m_lsCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 1 AND ProjectID ='" + m_projectID.Replace("'", "''") + "'", m_Cn)
      Else
        ' The Integer 0 is stored as the string "0", so the comparison below treats "no project"
        ' like an empty control list.
        m_lsCount = 0
      End If
      If m_lsCount <> "0" Then
        m_Sql += " AND EmployeeID IN("
        m_Sql += " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" + m_projectID.Replace("'", "''") + "'"
        m_Sql += ") "
      ElseIf (Not l_budgetID.Length = 0) And l_Use_EFromBudgetOnly Then
        Dim SqlBudgetID As String = " AND ((EmployeeID IN(SELECT DISTINCT EmployeeID FROM BudgetActivity WHERE BudgetID = '" + l_budgetID.Replace("'", "''") + "')) OR (EmployeeID IN(SELECT EmployeeGroupDetail.EmployeeID FROM BudgetActivity INNER JOIN EmployeeGroupDetail ON BudgetActivity.EGID = EmployeeGroupDetail.EGID WHERE BudgetActivity.BudgetID = '" + l_budgetID.Replace("'", "''") + "'))) "
        m_Sql += SqlBudgetID
      ElseIf m_FiltersON Then
        ' The saved EMP_FILTERS text is inserted inside IN(...) as is, so it has to be a valid SQL
        ' value list.
        m_FilterList = gf_GetSettings(m_Cn, "EMP_FILTERS", "", True, m_currentUserLoggedIn, False)
        If m_FilterList <> String.Empty Then m_Sql = m_Sql + " AND (EmployeeID IN(" + m_FilterList + ")) "
      End If
    End If
    If m_Sql <> "" Then
      ' When m_Sql is empty, m_dt keeps its earlier value, which is Nothing on a new page object.
      m_dt = gf_GetDataTable(m_Cn, m_Sql, 0, 10, m_MaxRecords, True)
    End If
  End Sub


End Class

''' <summary>
''' Returns the same JSON ID list as the other pages but never queries the database. It filters only
''' a table already cached in the session under SnName.
''' </summary>
Public Class ServerEngines_ExpEngine
  Inherits System.Web.UI.Page
  Private m_DataProvider As String = String.Empty
  Private m_dt As DataTable
  Private m_InputDataString As String = String.Empty
  Private m_Sql As String = String.Empty
  Private m_lsCount As String = String.Empty
  Private m_budgetID As String = String.Empty
  Private m_projectID As String = String.Empty
  Private m_CurrentUserLogedIn As String = String.Empty
  Private m_FilterList As String = String.Empty
  Private m_FiltersON As Boolean = False
  Private m_ProjectControl As Boolean = False
  Private m_MaxRecords As Integer
  Private m_currentUserLoggedIn As String = String.Empty
  Private m_TableName As String = String.Empty
  Private m_Cn As OleDb.OleDbConnection
  Private m_DV As DataView
  Private m_DV1 As DataView
  Private SnName As String = String.Empty

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    m_InputDataString = Request.QueryString("ids")
    If m_InputDataString Is Nothing OrElse m_InputDataString.Trim = String.Empty Then
      Exit Sub
    End If
    ' Quotes are doubled and brackets dropped for the same reason as in the employee page, because
    ' the text goes into a quoted Like pattern.
    m_InputDataString = m_InputDataString.Replace("'", "''")
    m_InputDataString = m_InputDataString.Replace("[", "")
    m_InputDataString = m_InputDataString.Replace("]", "")
    If m_InputDataString.Length <= 0 Then
      Exit Sub
    End If
    m_DataProvider = Session("gs_DataProvider").ToString.ToUpper()
    m_Cn = Session("cnGlobal")
    If Request.QueryString("flts") IsNot Nothing Then
      m_FiltersON = CBool(Request.QueryString("flts").Trim())
    End If
    If Request.QueryString("cpid") IsNot Nothing Then
      m_projectID = Request.QueryString("cpid").Trim()
    End If
    If (Request.QueryString("pc") IsNot Nothing AndAlso Not Request.QueryString("pc") = "") Then
      m_ProjectControl = Request.QueryString("pc")
    Else
      m_ProjectControl = True
    End If

    If Request.QueryString("culi") IsNot Nothing Then
      m_currentUserLoggedIn = Request.QueryString("culi")
    End If
    m_MaxRecords = 1000

    SnName = Request.QueryString("SnName")

    If (Session("MaximumRecords") IsNot Nothing) Then
      m_MaxRecords = Session("MaximumRecords")
    End If

    ' With nothing cached, m_dt is still Nothing here, and that is what gets stored under SnName.
    If (Session(SnName) Is Nothing) Then
      Session(SnName) = m_dt
    Else
      m_dt = Session(SnName)
    End If

    m_DV = New DataView(m_dt)
    ' This page supports only a prefix match on the start of the ID.
    m_DV.RowFilter = "ID Like '" + m_InputDataString + "%'"
    m_DV1 = m_DV

    Dim jsonWriter As New Jayrock.Json.JsonTextWriter(Me.Response.Output), fieldName As String
    jsonWriter.WriteStartArray()
    Dim idx As Integer
    For idx = 0 To m_DV1.Count - 1
      jsonWriter.WriteStartObject()
      jsonWriter.WriteMember("ID")

      If Not (IsDBNull(m_DV(idx).Item("ID"))) Then
        fieldName = CStr(m_DV(idx).Item("ID"))
      Else
        fieldName = String.Empty
      End If
      jsonWriter.WriteValue(fieldName)
      jsonWriter.WriteEndObject()
      ' Same cap as the employee page: 31 objects without a session limit, N+2 with a limit N.
      Try
        If Session("NOOFAJAXRECORDS") Is Nothing Then
          If (idx > 29) Then Exit For
        ElseIf idx > Session("NOOFAJAXRECORDS") Then
          Exit For
        End If
      Catch
      End Try
    Next

    jsonWriter.WriteEndArray()

  End Sub
End Class

''' <summary>
''' Serves project lookups from a table cached in the session under SnName. It offers three ways of
''' matching the typed text against the ID and streams the matches as JSON objects with one "ID"
''' member.
''' </summary>
Public Class ServerEngines_getProjects
  Inherits System.Web.UI.Page

  Private m_ProjectControl As Boolean = False
  Private m_FiltersON As Boolean = False
  Private m_ProjectStatus As Boolean = False
  Private m_MatchbyName As Boolean = False
  Private m_MatchInID As Boolean = False
  Private m_InputDataString As String = String.Empty
  Private m_sql As String = String.Empty
  Private m_CurrentEmployeeID As String = String.Empty
  Private m_ProjectFilterList As String = String.Empty
  Private m_currentUserLoggedIn As String = String.Empty
  Private m_cn As OleDb.OleDbConnection
  Private m_DV As DataView
  Private m_DV1 As DataView
  Private m_dt As DataTable
  Private SnName As String = String.Empty
  Private m_MaxRecords As Integer

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    m_InputDataString = Request.QueryString("ids")
    If m_InputDataString Is Nothing OrElse m_InputDataString.Trim = String.Empty Then
      Exit Sub
    End If
    m_InputDataString = m_InputDataString.Replace("'", "''")
    m_InputDataString = m_InputDataString.Replace("[", "")
    m_InputDataString = m_InputDataString.Replace("]", "")
    If m_InputDataString.Length <= 0 Then
      Exit Sub
    End If
    SnName = Request.QueryString("SnName")
    ' IsNullOrWhiteSpace lets blank values keep their defaults, but any other text that CBool
    ' cannot convert still raises an exception.
    If Not String.IsNullOrWhiteSpace(Request.QueryString("flts")) Then
      m_FiltersON = CBool(Request.QueryString("flts"))
    End If
    If Not String.IsNullOrWhiteSpace(Request.QueryString("psts")) Then
      m_ProjectStatus = CBool(Request.QueryString("psts"))
    End If
    If Not String.IsNullOrWhiteSpace(Request.QueryString("pc")) Then
      m_ProjectControl = CBool(Request.QueryString("pc"))
    Else
      m_ProjectControl = True
    End If
    If Request.QueryString("ceid") IsNot Nothing Then
      m_CurrentEmployeeID = Request.QueryString("ceid")
    End If
    If Request.QueryString("culi") IsNot Nothing Then
      m_currentUserLoggedIn = Request.QueryString("culi")
    End If
    If Not String.IsNullOrWhiteSpace(Request.QueryString("matchbyname")) Then
      m_MatchbyName = CBool(Request.QueryString("matchbyname"))
    Else
      m_MatchbyName = False
    End If
    If Not String.IsNullOrWhiteSpace(Request.QueryString("matchInID")) Then
      m_MatchInID = CBool(Request.QueryString("matchInID"))
    Else
      m_MatchInID = False
    End If

    m_cn = Session("cnGlobal")
    ' This page never loads data itself. It only reuses or stores the session entry named by
    ' SnName.
    If (Session(SnName) Is Nothing) Then
      Session(SnName) = m_dt
    Else
      m_dt = Session(SnName)
    End If

    m_DV = New DataView(m_dt)
    ' Name matching takes precedence over matching anywhere in the ID. For ids "Bri", the name
    ' mode gives "% |. Bri%", which matches "P1 |. Bridge". The anywhere mode gives "%Bri%", and
    ' the default gives "Bri%".
    If (m_MatchbyName) Then
      m_DV.RowFilter = "ID Like '% |. " + m_InputDataString + "%'"
    ElseIf (m_MatchInID) Then
      m_DV.RowFilter = "ID Like '%" + m_InputDataString + "%'"
    Else
      m_DV.RowFilter = "ID Like '" + m_InputDataString + "%'"
    End If

    m_DV1 = m_DV

    Dim jsonWriter As New Jayrock.Json.JsonTextWriter(Me.Response.Output), fieldName As String
    jsonWriter.WriteStartArray()
    Dim idx As Integer
    For idx = 0 To m_DV1.Count - 1
      jsonWriter.WriteStartObject()
      jsonWriter.WriteMember("ID")

      If Not (IsDBNull(m_DV(idx).Item("ID"))) Then
        fieldName = CStr(m_DV(idx).Item("ID"))
      Else
        fieldName = String.Empty
      End If
      jsonWriter.WriteValue(fieldName)
      jsonWriter.WriteEndObject()
      ' Limits output the same way as the other pages: 31 objects without a session limit, and the
      ' loop continues uncapped if the limit cannot be compared.
      Try
        If Session("NOOFAJAXRECORDS") Is Nothing Then
          If (idx > 29) Then Exit For
        ElseIf idx > Session("NOOFAJAXRECORDS") Then
          Exit For
        End If
      Catch
      End Try
    Next

    jsonWriter.WriteEndArray()
  End Sub


End Class
