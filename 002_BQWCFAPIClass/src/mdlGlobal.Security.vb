Imports System.Data.SqlClient

' Security, log-in and IDs of the library: the per-module security strings of SecurityTable
' ("1|0|1|..." one digit a right; in module 0 the first field is the password), security
' templates, web users, project control, unique IDs and the "includes all" groups.
Partial Public Module mdlGlobal

    ''' <summary>First value of a SELECT, or rows affected by any other statement; pCN is closed again when this opened it.</summary>
    Private Function lf_SecRun(ByVal pCN As SqlConnection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Object
        Dim bOpened As Boolean = lf_Open(pCN)
        Try
            Using cmd As SqlCommand = lf_Command(pCN, pSQL, pValues)
                If pSQL.StartsWith("SELECT") Then Return cmd.ExecuteScalar()
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            If bOpened Then pCN.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the user's security string of one module into pSecurity ("" when none is stored).
    ''' 0 on success; 1 when it cannot be read, with the reason in pErrMsg. pCN is left open
    ''' when pCloseConnection is False.
    ''' </summary>
    Public Function gf_getSecuritySettings(ByVal pModuleID As Integer, ByVal pUserID As String, ByRef pSecurity As String, ByRef pErrMsg As String,
                                           ByVal pCN As SqlConnection, Optional ByVal pCloseConnection As Boolean = True) As Integer
        Dim bOpened As Boolean = False
        pSecurity = ""
        Try
            bOpened = lf_Open(pCN)
            Using cmd As SqlCommand = lf_Command(pCN, "SELECT Settings FROM SecurityTable WHERE ModuleID = @p0 AND EmployeeID = @p1;", pModuleID, pUserID & "")
                pSecurity = cmd.ExecuteScalar() & ""
            End Using
            Return 0
        Catch ex As Exception
            pErrMsg = ex.Message
            gp_LogExceptionHandler(ex, False, "gf_getSecuritySettings " & pModuleID)
            Return 1
        Finally
            If bOpened AndAlso pCloseConnection Then pCN.Close()
        End Try
    End Function

    ''' <summary>Writes the user's security string of one module (ending in "|"), adding the row when there is none.</summary>
    Private Sub lp_SetSecuritySettings(ByVal pCN As SqlConnection, ByVal pModuleID As Integer, ByVal pEmpID As String, ByVal pSettings As String)
        If Not pSettings.EndsWith("|") Then pSettings &= "|"
        If lf_SecRun(pCN, "UPDATE SecurityTable SET Settings = @p0, LastUpdated = @p1 WHERE EmployeeID = @p2 AND ModuleID = @p3;", pSettings, Date.UtcNow, pEmpID, pModuleID) = 0 Then
            lf_SecRun(pCN, "INSERT INTO SecurityTable(ModuleID,EmployeeID,Settings,LastUpdated) VALUES(@p0, @p1, @p2, @p3);", pModuleID, pEmpID, pSettings, Date.UtcNow)
        End If
    End Sub

    ''' <summary>
    ''' Right number pBitIndex of a security string ("1|0|1|" or "|1|0|1|"): False only for a stored 0.
    ''' Empty fields, and rights past the string's end or past pSecurityMaxLength, are allowed.
    ''' </summary>
    Public Function GetSecurityElement(ByVal pSecurity As String, ByVal pBitIndex As Integer, Optional ByVal pSecurityMaxLength As Integer = 100) As Boolean
        Dim s As String = (pSecurity & "").Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If s.StartsWith("|") Then s = s.Substring(1, Math.Max(0, s.Length - 2))
        Return Not (pBitIndex <= pSecurityMaxLength AndAlso pBitIndex * 2 < s.Length AndAlso s(pBitIndex * 2) = "0"c)
    End Function

    ''' <summary>True when the time entry (8) or expense log (10) security string lets the user skip employee control (right 22).</summary>
    Public Function gf_SkipEmployeeControl(ByVal pSecurity As String, ByVal pModuleID As String) As Boolean
        Return GetSecurityElement(pSecurity, 22)
    End Function

    ''' <summary>True when the time entry (8) or expense log (10) security string applies project control on top of employee control (right 34).</summary>
    Public Function gf_ProjectControlOnTopOfEmployeeControl(ByVal pSecurity As String, ByVal pModuleID As String) As Boolean
        Return GetSecurityElement(pSecurity, 34)
    End Function

    ''' <summary>
    ''' The project's control items of one type (1 employee, 2 activity, 3 expense), their IDs
    ''' joined with ","; "" when it has none or they cannot be read.
    ''' </summary>
    Public Function gf_GetProjectCtrlItems(ByVal pControlType As Integer, ByVal pProjectID As String, ByVal pCN As SqlConnection) As String
        Try
            Using da As New SqlDataAdapter(lf_Command(pCN, "SELECT ControlID FROM ProjectControl WHERE ProjectID = @p0 AND ControlType = @p1;", pProjectID & "", pControlType))
                Dim dt As New DataTable
                da.Fill(dt)
                Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ""))
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_GetProjectCtrlItems " & pProjectID)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when the project uses project control (ProjectControlOff not set) and has control items
    ''' of type pControlType, whichever employee pEmployeeID asks.
    ''' </summary>
    Public Function gf_IsProjectControlOn(ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pControlType As Integer, ByVal pCN As SqlConnection) As Boolean
        Try
            Dim v As Object = lf_SecRun(pCN, "SELECT ProjectControlOff FROM Project WHERE ProjectID = @p0;", pProjectID & "")
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CInt(v) = 0 AndAlso gf_GetProjectCtrlItems(pControlType, pProjectID, pCN) <> ""
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_IsProjectControlOn " & pProjectID)
            Return False
        End Try
    End Function

    ''' <summary>True when security is on: the first character of the supervisor's main (module 0) security string is 1.</summary>
    Public Function isSecurityOn(ByVal pCN As SqlConnection) As Boolean
        Dim sSecurity As String = ""
        gf_getSecuritySettings(0, "SUPERVISOR", sSecurity, "", pCN)
        Return sSecurity.StartsWith("1")
    End Function

    ''' <summary>
    ''' Gives the employee the security of template pTemplate (EmpSecurityTemplate.SettingName),
    ''' module by module. The password that opens module 0 is kept; without one it is the
    ''' employee ID, as gf_IsValidBQPassword reads it.
    ''' </summary>
    Public Sub fp_LoadSecurityTemplate(ByVal pCN As SqlConnection, ByVal pEmpID As String, ByVal pTemplate As String)
        Try
            Dim sPassword As String = lf_SecRun(pCN, "SELECT Settings FROM SecurityTable WHERE ModuleID = 0 AND EmployeeID = @p0;", pEmpID.Trim) & ""
            sPassword = If(sPassword.Trim = "", pEmpID, Split(sPassword, "|")(0)) & "|"
            Using da As New SqlDataAdapter(lf_Command(pCN, "SELECT ModuleID, Settings FROM EmpSecurityTemplate WHERE SettingName = @p0;", pTemplate.Trim))
                Dim dt As New DataTable
                da.Fill(dt)
                For Each dr As DataRow In dt.Rows
                    Dim sSettings As String = dr("Settings") & ""
                    If CInt(dr("ModuleID")) = 0 Then sSettings = sPassword & sSettings.Substring(sSettings.IndexOf("|") + 1)
                    lp_SetSecuritySettings(pCN, CInt(dr("ModuleID")), pEmpID, sSettings)
                Next
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "fp_LoadSecurityTemplate " & pEmpID)
        End Try
    End Sub

    ''' <summary>Security of level pLevel for the employee: "S" gives every right, the "Full Access" template.</summary>
    Public Sub gp_InsertSecurity(ByVal pEmpID As String, ByVal pCN As SqlConnection, Optional ByVal pLevel As String = "S")
        If pLevel = "S" Then fp_LoadSecurityTemplate(pCN, pEmpID, "Full Access")
    End Sub

    ''' <summary>
    ''' True when UID may use the program: the supervisor, or an employee whose log-in ID is a web
    ''' user of product ProdCode; UID then becomes that employee's ID. Otherwise False with the
    ''' reason in RtnStatusMsg.
    ''' </summary>
    Public Function gf_IsWebUser(ByRef UID As String, ByVal ProdCode As String, ByRef RtnStatusMsg As String, ByVal pCN As SqlConnection) As Boolean
        If UID.ToUpper = "SUPERVISOR" Then Return True
        Dim sEmpID As String = ""
        Try
            sEmpID = lf_SecRun(pCN, "SELECT WebUsers.EmployeeID FROM WebUsers INNER JOIN Employee ON WebUsers.EmployeeID = Employee.EmployeeID " &
                                    "WHERE WebUsers.ProductID = @p0 AND Employee.LoginID = @p1;", ProdCode & "", UID) & ""
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_IsWebUser")
        End Try
        If sEmpID = "" Then
            RtnStatusMsg = "You are not authorized to use this program." & ControlChars.CrLf & "Please contact your system administrator."
            Return False
        End If
        UID = sEmpID
        Return True
    End Function

    ''' <summary>
    ''' True when PWD is the password of employee UID (as gf_IsWebUser hands it on), the first field
    ''' of the main security string; case counts unless setting GENERAL_MPCS is 0. With no
    ''' password stored it is the user ID. Otherwise False with the reason in RtnStatusMsg.
    ''' </summary>
    Public Function gf_IsValidBQPassword(ByVal UID As String, ByVal PWD As String, ByRef RtnStatusMsg As String, ByVal pCN As SqlConnection) As Boolean
        Dim bValid As Boolean = False
        Try
            If UID.ToUpper.Trim = "SUPERVISOR" OrElse lf_SecRun(pCN, "SELECT EmployeeID FROM Employee WHERE EmployeeID = @p0;", UID.Trim) & "" <> "" Then
                Dim sSecurity As String = ""
                gf_getSecuritySettings(0, UID, sSecurity, "", pCN)
                Dim iPos As Integer = sSecurity.IndexOf("|")
                If sSecurity.Trim <> "" AndAlso iPos <> -1 Then
                    Dim sPass As String = sSecurity.Substring(0, iPos)
                    If gf_GetSettings("GENERAL_MPCS", "", pCN) = "0" Then bValid = (PWD.ToUpper = sPass.ToUpper) Else bValid = (PWD = sPass)
                Else
                    bValid = (PWD.Trim.ToUpper = UID.Trim.ToUpper)
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_IsValidBQPassword")
            bValid = False
        End Try
        If Not bValid Then RtnStatusMsg = "Access Denied: Not a Valid User ID or Password."
        Return bValid
    End Function

    ''' <summary>
    ''' Makes the employee a web user of product pProdCode. Refused, with the reason in pMsg, when
    ''' the product already has pNumOfPaidWebUsers web users (the purchased licences).
    ''' </summary>
    Public Function gf_AddWebUser(ByVal pCN As SqlConnection, ByRef pMsg As String, ByVal pEmpID As String, ByVal pProdCode As String, ByVal pNumOfPaidWebUsers As Integer) As Boolean
        Try
            If CInt(lf_SecRun(pCN, "SELECT COUNT(*) FROM WebUsers WHERE ProductID = @p0 AND EmployeeID = @p1;", pProdCode & "", pEmpID)) > 0 Then Return True
            Dim iWebUsers As Integer = CInt(lf_SecRun(pCN, "SELECT COUNT(*) FROM WebUsers WHERE ProductID = @p0;", pProdCode & ""))
            If iWebUsers >= pNumOfPaidWebUsers Then
                pMsg = "Number of purchased licenses = " & pNumOfPaidWebUsers & ". Number of Employees marked as Web Users = " & iWebUsers & "."
                Return False
            End If
            lf_SecRun(pCN, "INSERT INTO WebUsers(EmployeeID, ProductID) VALUES(@p0, @p1);", pEmpID, pProdCode & "")
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gf_AddWebUser " & pEmpID)
            pMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pValue, or when TableName.FieldName already holds it (for a log-in ID: of an employee other
    ''' than pEmpId), the first free form with a number at the end (cut to FieldLength; a trailing
    ''' ":" stays last).
    ''' </summary>
    Public Function gf_ValidateID(ByVal TableName As String, ByVal FieldName As String, ByVal FieldLength As Short, ByVal pValue As String,
                                  ByVal pConn As SqlConnection, Optional ByVal pIsLoginID As Boolean = False, Optional ByVal pEmpId As String = "") As String
        Dim sTempStr As String = pValue, sCount As String, bColon As Boolean
        Dim iCtr As Short = 0
        Do
            Try
                sCount = lf_SecRun(pConn, "SELECT COUNT(" & FieldName & ") FROM " & TableName & " WHERE " & FieldName & " = @p0" &
                                          If(pIsLoginID, " AND EmployeeID <> @p1", "") & ";", sTempStr & "", pEmpId & "") & ""
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "gf_ValidateID " & TableName)
                sCount = ""
            End Try
            If sCount = "" OrElse sCount = "0" Then Return sTempStr
            iCtr += 1
            bColon = pValue.EndsWith(":")
            sTempStr = If(bColon, pValue.Substring(0, pValue.Length - 1), pValue)
            If pValue.Length >= FieldLength Then
                sTempStr = sTempStr.Substring(0, FieldLength - If(iCtr > 9, 3, 2))
            ElseIf FieldLength - If(iCtr > 9, 2, 1) <= sTempStr.Length Then
                sTempStr = sTempStr.Substring(0, FieldLength - If(iCtr > 9, 2, 1))
            End If
            sTempStr &= iCtr & If(bColon, ":", "")
        Loop
    End Function

    ''' <summary>
    ''' Adds record pID to every group of kind pGroupTable (Activity, Expense, Employee, Vendor,
    ''' Client, Project) that includes all, one detail row a group. pType "DELETE" adds nothing.
    ''' </summary>
    Public Sub gp_UpdateGroupTables(ByVal pcnGlobal As SqlConnection, ByVal pID As String, ByVal pGroupTable As String, Optional ByVal pType As String = "")
        If pID.Trim = "" OrElse pGroupTable.Trim = "" OrElse pType = "DELETE" Then Exit Sub
        Dim sSelect, sInsert As String
        Select Case pGroupTable
            Case "Activity"
                sSelect = "SELECT AGID FROM ActivityGroup WHERE IncludesAll =-1;"
                sInsert = "INSERT INTO ActivityGroupDetail(AGDetailID, ActivityID,AGID,LastUpdated)"
            Case "Expense"
                sSelect = "SELECT XGID FROM ExpenseGroup WHERE IncludesAll =-1;"
                sInsert = "INSERT INTO ExpenseGroupDetail(XGDetailID, ExpID, XGID, LastUpdated)"
            Case "Employee", "Vendor"
                ' Vendors share EmployeeGroupDetail with employees; IsVendorGroup tells their groups apart.
                sSelect = "SELECT EGID FROM EmployeeGroup WHERE IncludesAll =-1 AND IsVendorGroup " & If(pGroupTable = "Employee", "<>", "=") & " -1;"
                sInsert = "INSERT INTO EmployeeGroupDetail(EGDetailID, EmployeeID, EGID, LastUpdated)"
            Case "Client"
                sSelect = "SELECT CGID FROM ClientGroup WHERE IncludesAll =-1;"
                sInsert = "INSERT INTO ClientGroupDetail(CGDetailID, ClientID, CGID, LastUpdated)"
            Case "Project"
                sSelect = "SELECT PGID FROM ProjectGroup WHERE IncludesAll =-1;"
                sInsert = "INSERT INTO ProjectGroupDetail(PGDetailID, ProjectID, PGID, LastUpdated)"
            Case Else
                Exit Sub
        End Select
        Try
            Dim dt As DataTable = gf_GetDataTable(sSelect, pcnGlobal)
            If dt Is Nothing Then Exit Sub
            For Each dr As DataRow In dt.Rows
                lf_SecRun(pcnGlobal, sInsert & " VALUES (@p0, @p1, @p2, @p3);", "{" & Guid.NewGuid.ToString & "}", pID, dr(0), Date.UtcNow)
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "gp_UpdateGroupTables " & pGroupTable)
        End Try
    End Sub

End Module
