Imports System.Data.OleDb
Imports SOLMEVIK.SOLMEVIKGeneric
Imports SOLMEVIK.Accounts.Forms
Imports SOLMEVIK.Accounts.Settings
Imports SOLMEVIK.TimeProjectUser
Imports SOLMEVIK.TimeProjectUser.Forms
Imports SOLMEVIK.TimeProjectUser.Settings
Imports SOLMEVIK.TimeProjectUser.Pages
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Interaction
Imports System.Drawing.Printing
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports SOLMEVIK.DlgMessage

Partial Public Class MultiPurposeAJAXFunctions ' 01032007
    Inherits BasePage



    ' UPDATE INVOICE TEMPLATE
    '-----------------------------
    Protected Sub fp_UpdateInvoiceTemplate()
        ' Reads pIsInvStandardJointOrManual to pick which Project column receives pNewInvTemplate
        ' for the row whose ProjectID is pProjectID. The reply is "Invoice Template Updated" on
        ' success, and "0" when the selector is missing or any exception occurs.
        Dim lsSQL As String = ""
        Dim lsUpdateFieldName As String = ""
        Try

            ' When the selector is absent the method replies "0" and builds no SQL, the same reply
            ' the catch block gives.
            If IsNothing(Request.Params("pIsInvStandardJointOrManual")) = True Then
                Response.Write("0")
                Exit Sub
            End If

            Dim pIsInvStandardJointOrManual As String = Request.Params("pIsInvStandardJointOrManual")

            ' The mapping is exact string equality: "Standard Invoice" goes to ProjectInvoiceFile,
            ' "Manual Invoice" to ProjectMIFile and "Joint Invoice" to ProjectJointInvFile.
            If pIsInvStandardJointOrManual = "Standard Invoice" Then
                lsUpdateFieldName = "ProjectInvoiceFile"
            ElseIf pIsInvStandardJointOrManual = "Manual Invoice" Then
                lsUpdateFieldName = "ProjectMIFile"
            ElseIf pIsInvStandardJointOrManual = "Joint Invoice" Then
                lsUpdateFieldName = "ProjectJointInvFile"

            End If

            ' Single quotes in the template name and project ID are doubled so they stay inside
            ' their string literals, e.g. O'Neil.doc is written as 'O''Neil.doc'.
            lsSQL = "UPDATE Project SET " & lsUpdateFieldName & "='" & Replace(Request.Params("pNewInvTemplate"), "'", "''") & "'"

            lsSQL &= " WHERE ProjectID='" & Replace(Request.Params("pProjectID"), "'", "''") & "';"

            ' The statement runs on the session connection Session("cnGlobal"). Its return value
            ' is ignored, so only a thrown exception turns the reply into "0".
            gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

            Response.Write("Invoice Template Updated")

        Catch ex As Exception
            Response.Write("0")

        End Try


    End Sub

    ''' <summary>
    ''' Replies "true" when at least one EmpSecurityTemplate row has a SettingName equal to the
    ''' posted txtTemplate, and "false" otherwise. Because an error also yields "false", the caller
    ''' cannot tell a failed lookup from an unused name.
    ''' </summary>
    Protected Sub fp_ValidateSecurityProfileTemplate()
        Try
            ' The posted name has its quotes doubled before it goes into the literal, and the
            ' Count(*) result is compared as a number.
            Dim lnCountTemplate As Double = gf_ExecuteQueryScalar("Select Count(*) From EmpSecurityTemplate WHERE SettingName='" & Replace(Context.Request.Form("txtTemplate"), "'", "''") & "';", Session("cnGlobal"), "")
            If (lnCountTemplate > 0) Then
                Response.Write("true")
            Else
                Response.Write("false")
            End If

        Catch ex As Exception
            Response.Write("false")
        End Try
    End Sub

    ''' <summary>
    ''' Applies a security-profile change staged in Session("Security_UpdateValues"), steered by the
    ''' posted pOperation and yesNo. Depending on the branch, it rewrites SecurityTable Settings
    ''' rows for employees tied to a profile name (EmpNSS), renames their profile, or sets it to
    ''' 'Custom'. The session value must be staged before this call; otherwise ToString on Nothing
    ''' throws and the catch logs the error and writes "false".
    ''' </summary>
    Protected Sub fp_UpdateEmployeeSecurity()
        Try

            Dim lsSQL As String = ""
            ' 2013-05-24
            Dim lsValues() As String = Session("Security_UpdateValues").ToString.Split(Chr(251))
            Dim lsFrom() As String = lsValues(0).Split(Chr(254))
            ' 2013-05-24
            Dim lsTo() As String = lsValues(1).Split(Chr(254))
            '2017-10-04 
            If Context.Request.Form("pOperation") = "UPDATE" Then
                ' On "YES", every employee whose EmpNss equals lsFrom(2) gets their module-0 row
                ' and their row for module lsFrom(0) rewritten from the staged values.
                If Context.Request.Form("yesNo") = "YES" Then
                    Dim secData As New DataSet
                    ' The WHERE clause tests an Employee column, so only SecurityTable rows with a
                    ' matching employee come back despite the LEFT JOIN.
                    lsSQL = "SELECT SecurityTable.* FROM SecurityTable LEFT JOIN Employee ON SecurityTable.EmployeeID = Employee.EmployeeID WHERE Employee.EmpNss='" & lsFrom(2) & "' AND (SecurityTable.ModuleID=0 OR SecurityTable.ModuleID=" & lsFrom(0) & ");"

                    'check if it has already a security set use that rather than the data in Session("Security_UpdateValues")
                    Dim secDaUpdate As New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
                    ' Filled rows start unchanged, so the later Update sends only the rows edited
                    ' in the loop.
                    secDaUpdate.Fill(secData, "SecurityUpdate")
                    If secData.Tables("SecurityUpdate").Rows.Count > 0 Then
                        ' This second adapter, over an always-empty query on SecurityTable alone,
                        ' only gives OleDbCommandBuilder a single-table schema. Its generated
                        ' commands are then attached to secDaUpdate, whose own select is a join.
                        Dim seccmd As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM SecurityTable WHERE 1=2;", CType(Session("cnGlobal"), OleDbConnection))
                        Dim seccmdb As OleDbCommandBuilder = New OleDbCommandBuilder(seccmd)
                        ' OverwriteChanges makes the generated UPDATE match rows by primary key
                        ' only, so concurrent edits made since the Fill are overwritten instead of
                        ' raising a concurrency error. If SecurityTable has no primary key,
                        ' GetUpdateCommand throws into the catch.
                        seccmdb.ConflictOption = ConflictOption.OverwriteChanges
                        secDaUpdate.InsertCommand = seccmdb.GetInsertCommand()
                        secDaUpdate.UpdateCommand = seccmdb.GetUpdateCommand()
                        secDaUpdate.DeleteCommand = seccmdb.GetDeleteCommand()
                        For Each dr As DataRow In secData.Tables("SecurityUpdate").Rows
                            ' The module-0 row keeps its own text up to the first "|" and takes
                            ' lsTo(1) from its first "|" onward. For example, "A1|x|y" with
                            ' lsTo(1) = "B2|p|q" becomes "A1|p|q". If either string lacks "|",
                            ' IndexOf returns -1, Substring throws, and nothing is saved because
                            ' Update has not run yet.
                            If dr("ModuleID") = 0 Then
                                dr("Settings") = dr("Settings").ToString.Substring(0, dr("Settings").ToString.IndexOf("|")) & lsTo(1).ToString.Substring(lsTo(1).ToString.IndexOf("|"), lsTo(1).ToString.Length - lsTo(1).ToString.IndexOf("|"))
                            Else
                                ' Non-zero module rows (here only ModuleID lsFrom(0)) take
                                ' lsFrom(1) whole.
                                dr("Settings") = lsFrom(1)
                            End If
                            ' LastUpdated is stored in UTC, converted from the server's local
                            ' zone.
                            dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        Next
                        secDaUpdate.Update(secData.Tables("SecurityUpdate"))
                    End If
                Else
                    ' On a negative answer, every employee on profile lsFrom(2) is detached by
                    ' setting EmpNSS to 'Custom', which fp_checkUserSecurityProfile reports as no
                    ' profile.
                    lsSQL = "UPDATE Employee SET EmpNSS = 'Custom'"
                    ' The LastUpdated literal depends on Session("gs_DataProvider"): "SQL" (any
                    ' case) gets a quoted ISO string from gf_ConvertDateToISOFormat, and any other
                    ' provider gets the unquoted value of gf_GetDecimalDate.
                    If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        lsSQL &= ",LastUpdated = '" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "'"
                    Else
                        lsSQL &= ",LastUpdated = " & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))

                    End If
                    lsSQL &= " WHERE EmpNSS ='" & lsFrom(2) & "';"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                End If
            ElseIf Context.Request.Form("pOperation") = "SAVE_UPDATE" Then
                'text search assign
                If Context.Request.Form("yesNo") = "YES" Then
                    Dim secData As New DataSet
                    ' Same settings rewrite as UPDATE, but it targets employees whose EmpNss is
                    ' lsTo(3). These rows must be fetched before the Employee update below renames
                    ' that profile, or the select would find nothing.
                    lsSQL = "SELECT SecurityTable.* FROM SecurityTable LEFT JOIN Employee ON SecurityTable.EmployeeID = Employee.EmployeeID WHERE Employee.EmpNss='" & lsTo(3) & "' AND (SecurityTable.ModuleID=0 OR SecurityTable.ModuleID=" & lsFrom(0) & ");"
                    'check if it has already a security set use that rather than the data in Session("Security_UpdateValues")
                    Dim secDaUpdate As New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
                    secDaUpdate.Fill(secData, "SecurityUpdate")
                    If secData.Tables("SecurityUpdate").Rows.Count > 0 Then
                        Dim seccmd As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM SecurityTable WHERE 1=2;", CType(Session("cnGlobal"), OleDbConnection))
                        Dim seccmdb As OleDbCommandBuilder = New OleDbCommandBuilder(seccmd)
                        seccmdb.ConflictOption = ConflictOption.OverwriteChanges
                        secDaUpdate.InsertCommand = seccmdb.GetInsertCommand()
                        secDaUpdate.UpdateCommand = seccmdb.GetUpdateCommand()
                        secDaUpdate.DeleteCommand = seccmdb.GetDeleteCommand()
                        For Each dr As DataRow In secData.Tables("SecurityUpdate").Rows
                            If dr("ModuleID") = 0 Then
                                dr("Settings") = dr("Settings").ToString.Substring(0, dr("Settings").ToString.IndexOf("|")) & lsTo(1).ToString.Substring(lsTo(1).ToString.IndexOf("|"), lsTo(1).ToString.Length - lsTo(1).ToString.IndexOf("|"))
                            Else
                                dr("Settings") = lsFrom(1)
                            End If
                            dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        Next
                        secDaUpdate.Update(secData.Tables("SecurityUpdate"))
                    End If
                    ' This runs even when no SecurityTable rows matched, moving every employee on
                    ' profile lsTo(3) to profile lsFrom(2).
                    lsSQL = "UPDATE Employee SET EmpNSS = '" & lsFrom(2) & "'"
                    If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        lsSQL &= ",LastUpdated = '" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "'"
                    Else
                        lsSQL &= ",LastUpdated = " & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))

                    End If
                    lsSQL &= " WHERE EmpNSS ='" & lsTo(3) & "';"

                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                End If

            ElseIf Context.Request.Form("pOperation") = "SAVE_TEMPLATE" Then
                'text search save template
                If Context.Request.Form("yesNo") = "YES" Then
                    ' In this branch lsFrom(0) is a profile name rather than a ModuleID, and every
                    ' module row of employees on that profile is fetched, with no ModuleID filter.
                    Dim lsSQLFetchSecurity As String = "SELECT SecurityTable.* FROM SecurityTable LEFT JOIN Employee ON SecurityTable.EmployeeID = Employee.EmployeeID WHERE Employee.EmpNSS = '" & lsFrom(0) & "'"
                    lsSQLFetchSecurity &= " ;"
                    Dim secDaUpdate As New OleDbDataAdapter(lsSQLFetchSecurity, CType(Session("cnGlobal"), OleDbConnection))
                    Dim secData As New DataSet

                    secDaUpdate.Fill(secData, "SecurityUpdate")

                    If secData.Tables("SecurityUpdate").Rows.Count > 0 Then
                        Dim seccmd As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM SecurityTable WHERE 1=2;", CType(Session("cnGlobal"), OleDbConnection))
                        Dim seccmdb As OleDbCommandBuilder = New OleDbCommandBuilder(seccmd)
                        seccmdb.ConflictOption = ConflictOption.OverwriteChanges
                        secDaUpdate.InsertCommand = seccmdb.GetInsertCommand()
                        secDaUpdate.UpdateCommand = seccmdb.GetUpdateCommand()
                        secDaUpdate.DeleteCommand = seccmdb.GetDeleteCommand()
                        ' Template rows whose SettingName equals lsFrom(0) drive the edit.
                        ' Employee modules without a template row stay as they are, and template
                        ' modules with no employee row are not inserted.
                        Dim tblSecurityTemplate As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM EmpSecurityTemplate WHERE SettingName = '" & lsFrom(0) & "';", True)
                        For Each drTemp As DataRow In tblSecurityTemplate.Rows
                            ' DataTable.Select picks the employee rows whose ModuleID matches the
                            ' template row's ModuleID. The filter text is built straight from the
                            ' template value, so it is read as a number.
                            For Each dr As DataRow In secData.Tables("SecurityUpdate").Select("ModuleID = " & drTemp("ModuleID"))
                                If drTemp("ModuleID") = 0 Then
                                    ' Same splice as above, but the part from the first "|" onward
                                    ' comes from the template row's Settings.
                                    dr("Settings") = dr("Settings").ToString.Substring(0, dr("Settings").ToString.IndexOf("|")) & drTemp("Settings").ToString.Substring(drTemp("Settings").ToString.IndexOf("|"), drTemp("Settings").ToString.Length - drTemp("Settings").ToString.IndexOf("|"))
                                Else
                                    dr("Settings") = drTemp("Settings")
                                End If
                                dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            Next
                        Next
                        secDaUpdate.Update(secData.Tables("SecurityUpdate"))
                    End If

                Else
                    ' On a negative answer, employees on this profile become 'Custom'. Unlike the
                    ' other 'Custom' updates, this statement does not touch LastUpdated.
                    Dim lsSQLUpdateEmployee As String = "Update Employee SET EmpNSS = 'Custom' WHERE EmpNSS='" & lsFrom(0) & "';"

                    gf_ExecuteQuery(Session("cnGlobal"), lsSQLUpdateEmployee)

                End If
                'text search end save template
            ElseIf Context.Request.Form("pOperation") = "SAVE_EMPLOYEE" Then
                'text search save employee
                Dim lsSQLFetchSecurity As String = ""
                ' Only "YES" does anything here; any other answer falls through to clearing the
                ' session value.
                If Context.Request.Form("yesNo") = "YES" Then

                    Dim secData As New DataSet
                    ' Targets employees on profile lsTo(3), for module 0 and module lsFrom(0).
                    lsSQL = "SELECT SecurityTable.* FROM SecurityTable LEFT JOIN Employee ON SecurityTable.EmployeeID = Employee.EmployeeID WHERE Employee.EmpNss='" & lsTo(3) & "' AND (SecurityTable.ModuleID=0 OR SecurityTable.ModuleID=" & lsFrom(0) & ");"
                    'check if it has already a security set use that rather than the data in Session("Security_UpdateValues")
                    Dim secDaUpdate As New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
                    secDaUpdate.Fill(secData, "SecurityUpdate")
                    If secData.Tables("SecurityUpdate").Rows.Count > 0 Then
                        Dim seccmd As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM SecurityTable WHERE 1=2;", CType(Session("cnGlobal"), OleDbConnection))
                        Dim seccmdb As OleDbCommandBuilder = New OleDbCommandBuilder(seccmd)
                        seccmdb.ConflictOption = ConflictOption.OverwriteChanges
                        secDaUpdate.InsertCommand = seccmdb.GetInsertCommand()
                        secDaUpdate.UpdateCommand = seccmdb.GetUpdateCommand()
                        secDaUpdate.DeleteCommand = seccmdb.GetDeleteCommand()
                        For Each dr As DataRow In secData.Tables("SecurityUpdate").Rows
                            If dr("ModuleID") = 0 Then
                                dr("Settings") = dr("Settings").ToString.Substring(0, dr("Settings").ToString.IndexOf("|")) & lsTo(1).ToString.Substring(lsTo(1).ToString.IndexOf("|"), lsTo(1).ToString.Length - lsTo(1).ToString.IndexOf("|"))
                            Else
                                dr("Settings") = lsFrom(1)
                            End If
                            dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        Next
                        secDaUpdate.Update(secData.Tables("SecurityUpdate"))

                        ' Unlike SAVE_UPDATE, this Employee update sits inside the row-count
                        ' check. Employees on lsTo(3) become 'Custom' only when at least one
                        ' SecurityTable row was fetched and rewritten.
                        lsSQL = "UPDATE Employee SET EmpNSS = 'Custom'"

                        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                            lsSQL &= ",LastUpdated = '" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "'"
                        Else
                            lsSQL &= ",LastUpdated = " & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))

                        End If
                        lsSQL &= " WHERE EmpNSS ='" & lsTo(3) & "';"
                        gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                    End If
                End If
            ElseIf Context.Request.Form("pOperation") = "UPDATE_EMPLOYEE_HAVING_SAME_TEMPLATE" Then
                If Context.Request.Form("yesNo") = "YES" Then
                    ' On "YES", employees on profile lsFrom(2) get modules 0 and lsFrom(0) reset
                    ' from the template of the same name, which is read only for those two
                    ' modules.
                    Dim lsSQLFetchSecurity As String = "SELECT SecurityTable.* FROM SecurityTable LEFT JOIN Employee ON SecurityTable.EmployeeID = Employee.EmployeeID WHERE Employee.EmpNSS = '" & lsFrom(2) & "' AND (SecurityTable.ModuleID=0 OR SecurityTable.ModuleID=" & lsFrom(0) & ")"
                    lsSQLFetchSecurity &= " ;"
                    Dim secDaUpdate As New OleDbDataAdapter(lsSQLFetchSecurity, CType(Session("cnGlobal"), OleDbConnection))
                    Dim secData As New DataSet

                    secDaUpdate.Fill(secData, "SecurityUpdate")

                    If secData.Tables("SecurityUpdate").Rows.Count > 0 Then
                        Dim seccmd As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM SecurityTable WHERE 1=2;", CType(Session("cnGlobal"), OleDbConnection))
                        Dim seccmdb As OleDbCommandBuilder = New OleDbCommandBuilder(seccmd)
                        seccmdb.ConflictOption = ConflictOption.OverwriteChanges
                        secDaUpdate.InsertCommand = seccmdb.GetInsertCommand()
                        secDaUpdate.UpdateCommand = seccmdb.GetUpdateCommand()
                        secDaUpdate.DeleteCommand = seccmdb.GetDeleteCommand()
                        Dim tblSecurityTemplate As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM EmpSecurityTemplate WHERE SettingName = '" & lsFrom(2) & "' AND (ModuleID=0 OR ModuleID=" & lsFrom(0) & ");", True)
                        For Each drTemp As DataRow In tblSecurityTemplate.Rows
                            For Each dr As DataRow In secData.Tables("SecurityUpdate").Select("ModuleID = " & drTemp("ModuleID"))
                                If drTemp("ModuleID") = 0 Then
                                    dr("Settings") = dr("Settings").ToString.Substring(0, dr("Settings").ToString.IndexOf("|")) & drTemp("Settings").ToString.Substring(drTemp("Settings").ToString.IndexOf("|"), drTemp("Settings").ToString.Length - drTemp("Settings").ToString.IndexOf("|"))
                                Else
                                    dr("Settings") = drTemp("Settings")
                                End If
                                dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            Next
                        Next
                        secDaUpdate.Update(secData.Tables("SecurityUpdate"))
                    End If

                Else
                    Dim secData As New DataSet
                    ' Here lsTo(3) is compared with Employee.EmployeeID rather than EmpNss, so
                    ' only that single employee's rows are rewritten from the staged values.
                    lsSQL = "SELECT SecurityTable.* FROM SecurityTable LEFT JOIN Employee ON SecurityTable.EmployeeID = Employee.EmployeeID WHERE Employee.EmployeeID='" & lsTo(3) & "' AND (SecurityTable.ModuleID=0 OR SecurityTable.ModuleID=" & lsFrom(0) & ");"
                    'check if it has already a security set use that rather than the data in Session("Security_UpdateValues")
                    Dim secDaUpdate As New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
                    secDaUpdate.Fill(secData, "SecurityUpdate")
                    If secData.Tables("SecurityUpdate").Rows.Count > 0 Then
                        Dim seccmd As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM SecurityTable WHERE 1=2;", CType(Session("cnGlobal"), OleDbConnection))
                        Dim seccmdb As OleDbCommandBuilder = New OleDbCommandBuilder(seccmd)
                        seccmdb.ConflictOption = ConflictOption.OverwriteChanges
                        secDaUpdate.InsertCommand = seccmdb.GetInsertCommand()
                        secDaUpdate.UpdateCommand = seccmdb.GetUpdateCommand()
                        secDaUpdate.DeleteCommand = seccmdb.GetDeleteCommand()
                        For Each dr As DataRow In secData.Tables("SecurityUpdate").Rows
                            If dr("ModuleID") = 0 Then
                                dr("Settings") = dr("Settings").ToString.Substring(0, dr("Settings").ToString.IndexOf("|")) & lsTo(1).ToString.Substring(lsTo(1).ToString.IndexOf("|"), lsTo(1).ToString.Length - lsTo(1).ToString.IndexOf("|"))
                            Else
                                dr("Settings") = lsFrom(1)
                            End If
                            dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        Next
                        secDaUpdate.Update(secData.Tables("SecurityUpdate"))
                    End If
                    ' All other employees on profile lsFrom(2) are then detached to 'Custom'.
                    ' Employee lsTo(3) is excluded and keeps the profile name.
                    gf_ExecuteQuery(Session("cnGlobal"), "Update Employee SET EmpNSS = 'Custom' WHERE EmpNSS='" & lsFrom(2) & "' AND EmployeeID<>'" & lsTo(3) & "';")

                End If
            End If

            ' The staged value is cleared only when no exception occurred, because the catch skips
            ' this line. After a success, a repeated request without restaging throws at the Split
            ' above.
            Session("Security_UpdateValues") = Nothing
            ' The reply is "false" on success as well as on error, so the client cannot tell them
            ' apart from the body.
            Response.Write("false")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Response.Write("false")
        End Try

    End Sub

    ''' <summary>
    ''' Replies with the profile name stored in EmpNSS for the posted txtEmployee. It replies "-1"
    ''' when the name is empty or 'Custom' in any letter case, when no employee is found, or on
    ''' error.
    ''' </summary>
    Protected Sub fp_checkUserSecurityProfile()
        Try
            ' Concatenating "" turns a Nothing result from the helper into an empty string, so the
            ' comparisons below do not fail on a missing employee.
            Dim lsSecProfile As String = gf_ExecuteQueryScalar("Select EmpNSS From Employee WHERE EmployeeID='" & Replace(Context.Request.Form("txtEmployee"), "'", "''") & "';", Session("cnGlobal")) & ""
            ' ToUpper makes the 'Custom' check case-insensitive, so "custom" and "CUSTOM" both
            ' reply "-1".
            If Not lsSecProfile = "" And Not lsSecProfile.ToUpper = "CUSTOM" Then
                Response.Write(lsSecProfile)
            Else
                Response.Write("-1")
            End If

        Catch ex As Exception
            Response.Write("-1")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the week date, requested units and IDs from the query string and passes them to
    ''' gp_ControlHoursUnits. The three variables passed after -1 are read back once it returns, so
    ''' the call is expected to set the used units, the assigned units and the per-date control
    ''' flag. It then writes a units summary, or a fallback message when there is nothing to report.
    ''' </summary>
    Protected Sub fp_GetControlUnitsSummary()
        Try
            ' QueryString returns Nothing for a missing key, so ToString throws there and the
            ' catch replies with an empty body; this holds for each parameter read below.
            Dim lsWeekDate As String = Request.QueryString("pCurrentWeekDate").ToString & ""
            Dim lsResult As String = ""
            Dim lsValues() As String = Nothing
            ' The date is parsed with CDate under the current culture and rebuilt from its day,
            ' month and year through gf_ConvertDateToString. An unparsable date ends in the catch.
            lsWeekDate = gf_ConvertDateToString(CDate(lsWeekDate).Day, CDate(lsWeekDate).Month, CDate(lsWeekDate).Year)
            Dim ldTimeUnitsAssigned As Double
            Dim lbControlDateHours As Boolean
            Dim ldTimePreviouslyUsed As Double = 0
            'lbControlDateHours is if the Project is controlled for Units per Date basis i.e Control by Dates
            Dim ldTimeUnits As String = IIf(Request.QueryString("pELUnits").ToString & "" = "", 0, Request.QueryString("pELUnits").ToString) 'this are the units requested corresponding to the week
            ' The requested units are converted to the global decimal format and later enter
            ' arithmetic through implicit conversion to Double.
            ldTimeUnits = gf_ConvertUSNumToGlobalDecimal(ldTimeUnits)

            Dim ldResult As Double = 0

            Call gp_ControlHoursUnits(Request.QueryString("pProjectID").ToString & "", Request.QueryString("pEmployeeID").ToString & "", Request.QueryString("pExpenseID").ToString & "", -1, ldTimePreviouslyUsed, ldTimeUnitsAssigned, lbControlDateHours, Request.QueryString("pELID").ToString & "", lsWeekDate & "")

            ' A summary is produced only when the project is controlled per date and some units
            ' are assigned. Otherwise the reply is "No Units have been Allocated".
            If lbControlDateHours = True AndAlso ldTimeUnitsAssigned > 0 Then
                ' Worked example: 40 assigned, 25 previously used and 10 requested give "Used =
                ' 35" and "Left = 5". Requesting 20 instead gives "Left = -5", because nothing
                ' clamps the result. The project and expense IDs are HTML-encoded before they are
                ' echoed.
                lsResult = "For " & HttpUtility.HtmlEncode(Request.QueryString("pProjectID").ToString) & " and " & HttpUtility.HtmlEncode(Request.QueryString("pExpenseID").ToString) & " combination:  Assigned Units = " & ldTimeUnitsAssigned & ",   Used = " & ldTimePreviouslyUsed + ldTimeUnits & ",   Left = " & ldTimeUnitsAssigned - (ldTimePreviouslyUsed + ldTimeUnits)

            End If

            If lsResult <> "" Then
                Response.Write(lsResult)
            Else
                Response.Write("No Units have been Allocated")
            End If


        Catch ex As Exception
            ' Any error, including a missing parameter or a bad date, produces an empty reply.
            Response.Write("")
        End Try
    End Sub




End Class
