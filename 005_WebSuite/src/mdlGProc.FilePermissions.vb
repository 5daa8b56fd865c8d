' A set of shared page helpers. They build an HTML prompt when a required bank or credit card
' account is missing, grant Windows file and folder access rules to web-server accounts, and work
' out the caller's IP address from request data. They also compose LIKE filter text for DataView
' and SQL searches and format GUIDs for the active data provider. Several helpers read the current
' HTTP session: "cnGlobal" supplies the OleDb connection and "gs_DataProvider" chooses between the
' JET GUID literal and a quoted braced form. gf_GetBackendCompatibleGuidString validates through
' gf_IsGuidMalformed before wrapping, and gf_GetAccountLevel walks the AccountList parent chain
' through gf_ExecuteQueryScalar. Many helpers catch exceptions and return an empty string or False
' instead of throwing.
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.HttpContext
Imports System.Net
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Data.SqlClient

Partial Public Module mdlGProc
    ''' <summary>
    ''' Receives the HTML built by gp_BankAccountNotCreated; as a module field it is shared by every
    ''' request in the application and keeps its last value until the next call overwrites it.
    ''' </summary>
    Public gs_NotExistBankAccountMessage As String

    ''' <summary>
    ''' Maps a module name to a prompt and stores a styled info box whose link leads to the chart of
    ''' accounts page with NoAccount=true and the module name in the query string. An unrecognized
    ''' or empty name leaves msg empty, so the box shows only the "Would you like to create one
    ''' now?" question and link.
    ''' </summary>
    Public Sub gp_BankAccountNotCreated(Optional ByVal moduleName As String = "")
        Dim msg As String = ""
        If moduleName = "MakeDeposits" Then
            msg = "Please create an Account of type 'Bank' before making a deposit."
        ElseIf moduleName = "WriteChecks" Then
            msg = "Please create an Account of type 'Bank' before writing a check."
        ElseIf moduleName = "PayVendorBills" Then
            msg = "Please create an Account of type 'Bank' before making payment."
        ElseIf moduleName = "CreditCard" Then
            msg = "Please create an Account of type 'Credit Card' before making any credit card entries."
        ElseIf moduleName = "PrintChecks" Then
            msg = "Please create an Account of type 'Bank' before printing a check."
        End If
        Dim url As String = ""
        ' Example: "WriteChecks" gives
        ' "../ChartofAccounts/ChartofAccounts.aspx?NoAccount=true&modName=WriteChecks".
        url = "../ChartofAccounts/ChartofAccounts.aspx?NoAccount=true&modName=" + moduleName
        ' Doubled quotes become literal double quotes, so the onclick attribute, itself in single
        ' quotes, reads window.location.href="<url>".
        gs_NotExistBankAccountMessage = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #6e9b2b;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:250px;color:  #6e9b2b;background-color:  #f0fee9;background-image: url(""../imagescss/AlertIcons/info.png"");'><center>" + msg + "<br> Would you like to create one now? Click <a href='#' onclick='window.location.href=""" + url + """'>here.</a></center></div>"
    End Sub

    ''' <summary>
    ''' Adds allow rules for four web-server identities to one file's ACL. Each identity is in its
    ''' own Try, so a failure for one account, such as one that does not exist on this machine,
    ''' still lets the others be tried. Each block rereads the ACL, so rules saved by earlier blocks
    ''' are kept.
    ''' </summary>
    Public Sub gp_ApplyFolderFilePermission(ByVal pstrFilePathAndName As String)
        Try
            Dim objSecurity As FileSecurity = File.GetAccessControl(pstrFilePathAndName)
            Dim objAccessRule As New FileSystemAccessRule("NETWORK SERVICE", FileSystemRights.FullControl, AccessControlType.Allow)

            objSecurity.AddAccessRule(objAccessRule)
            File.SetAccessControl(pstrFilePathAndName, objSecurity)
        Catch ex As Exception
        End Try

        Try
            Dim objSecurity As FileSecurity = File.GetAccessControl(pstrFilePathAndName)
            Environment.MachineName.ToString()
            ' Machine-qualified name: on a machine named WEB01 this becomes "WEB01\ASPNET".
            Dim objAccessRule As New FileSystemAccessRule(Environment.MachineName.ToString() + "\" + "ASPNET", FileSystemRights.FullControl, AccessControlType.Allow)
            objSecurity.AddAccessRule(objAccessRule)
            File.SetAccessControl(pstrFilePathAndName, objSecurity)
        Catch ex As Exception
        End Try

        Try
            Dim objSecurity As FileSecurity = File.GetAccessControl(pstrFilePathAndName)
            Environment.MachineName.ToString()
            ' Unlike the other three identities, IUSR gets only read-and-execute rights.
            Dim objAccessRule As New FileSystemAccessRule(Environment.MachineName.ToString() + "\" + "IUSR", FileSystemRights.ReadAndExecute, AccessControlType.Allow)
            objSecurity.AddAccessRule(objAccessRule)
            File.SetAccessControl(pstrFilePathAndName, objSecurity)
        Catch ex As Exception
        End Try

        Try
            Dim objSecurity As FileSecurity = File.GetAccessControl(pstrFilePathAndName)
            Environment.MachineName.ToString()
            Dim objAccessRule As New FileSystemAccessRule(Environment.MachineName.ToString() + "\" + "IIS_IUSRS", FileSystemRights.FullControl, AccessControlType.Allow)
            objSecurity.AddAccessRule(objAccessRule)
            File.SetAccessControl(pstrFilePathAndName, objSecurity)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Folder version. Each identity gets two rules: one on the folder itself, and one InheritOnly
    ''' rule with container and object inheritance, so subfolders and files receive the same rights
    ''' through inheritance. The single DirectorySecurity object is reused, so rules added in
    ''' earlier blocks stay in ds and are written again by each later SetAccessControl.
    ''' </summary>
    Public Sub gp_ApplyFolderPermission(ByVal pdInfo As System.IO.DirectoryInfo)
        Dim ds As DirectorySecurity
        ' This read is outside any Try, so a missing folder or a denied read throws to the caller.
        ds = pdInfo.GetAccessControl()

        Try
            ds.AddAccessRule(New FileSystemAccessRule(Environment.MachineName.ToString() + "\" + "ASPNET", FileSystemRights.FullControl, AccessControlType.Allow))
            ds.AddAccessRule(New FileSystemAccessRule(Environment.MachineName.ToString() + "\" + "ASPNET", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
            pdInfo.SetAccessControl(ds)
        Catch ex As Exception
        End Try

        Try
            ds.AddAccessRule(New FileSystemAccessRule("NETWORK SERVICE", FileSystemRights.FullControl, AccessControlType.Allow))
            ds.AddAccessRule(New FileSystemAccessRule("NETWORK SERVICE", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
            pdInfo.SetAccessControl(ds)
        Catch ex As Exception
        End Try

        Try
            ' IUSR and IIS_IUSRS are passed without a machine prefix here, unlike ASPNET in the
            ' first block.
            ds.AddAccessRule(New FileSystemAccessRule("IUSR", FileSystemRights.ReadAndExecute, AccessControlType.Allow))
            ds.AddAccessRule(New FileSystemAccessRule("IUSR", FileSystemRights.ReadAndExecute, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
            pdInfo.SetAccessControl(ds)
        Catch ex As Exception
        End Try

        Try
            ds.AddAccessRule(New FileSystemAccessRule("IIS_IUSRS", FileSystemRights.FullControl, AccessControlType.Allow))
            ds.AddAccessRule(New FileSystemAccessRule("IIS_IUSRS", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
            pdInfo.SetAccessControl(ds)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the caller's IP address, or an empty string when none is found. The order is: the
    ''' last entry of X-Forwarded-For, then REMOTE_ADDR, then, for loopback, empty or
    ''' colon-containing values, the first address of this server's own host name.
    ''' </summary>
    Public Function gf_GetClientIPAddress() As String
        Try
            Dim strPCName As String = ""
            Dim strIPAddress As String = ""
            Try
                ' The reverse lookup of REMOTE_HOST only fills strPCName; if it fails, the name
                ' later falls back to the IP address.
                Dim objIPHost As IPHostEntry = Dns.GetHostEntry(Web.HttpContext.Current.Request.ServerVariables("REMOTE_HOST"))
                strPCName = objIPHost.HostName.ToUpper
            Catch ex As Exception
            End Try
            strIPAddress = Web.HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")

            If Not String.IsNullOrEmpty(strIPAddress) Then
                Dim addresses() As String = strIPAddress.Split(","c)
                Dim ipAddress As String = addresses(addresses.Length - 1).Trim()
                strIPAddress = ipAddress
            Else
                strIPAddress = Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            End If

            ' A colon marks an IPv6 address or one with a port; such values, loopback and blanks
            ' are replaced by this server's own address.
            If strIPAddress = "127.0.0.1" OrElse String.IsNullOrEmpty(strIPAddress) OrElse strIPAddress.Contains(":") Then
                Try
                    Dim strHostname As String = Dns.GetHostName()
                    Dim ipaddress As String = Dns.GetHostAddresses(strHostname).GetValue(0).ToString
                    strIPAddress = ipaddress
                    Dim objIPHost As IPHostEntry = Dns.GetHostEntry(strHostname)
                    Dim objIPAddress As IPAddress = System.Net.IPAddress.Parse(ipaddress)
                    ' Compares enum names as text: AddressFamily and ProtocolFamily both have a
                    ' member named InterNetworkV6. When it matches, the first entry of
                    ' GetHostEntry's AddressList is used instead.
                    If objIPAddress.AddressFamily.ToString() = ProtocolFamily.InterNetworkV6.ToString() Then
                        strIPAddress = objIPHost.AddressList(0).ToString()
                    End If
                Catch ex As Exception
                End Try
            End If

            If String.IsNullOrEmpty(strPCName) Then
                strPCName = strIPAddress
            End If

            ' strPCName holds the IP when the reverse lookup gave nothing, so this check returns
            ' empty whenever no address was found.
            If String.IsNullOrEmpty(strPCName) OrElse String.IsNullOrEmpty(strIPAddress) Then
                gf_GetClientIPAddress = String.Empty
                Exit Function
            End If

            gf_GetClientIPAddress = strIPAddress
        Catch ex As Exception
            gf_GetClientIPAddress = String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Builds a DataView RowFilter expression that ORs a substring LIKE test per column, taken
    ''' either from every column of pDT or from the comma-separated names in pSearchFieldString.
    ''' Non-string columns are wrapped in CONVERT(col, System.String) because RowFilter applies LIKE
    ''' to strings. Returns "" for a null table, empty search text, or any exception.
    ''' </summary>
    Public Function gf_GetDataViewRowFilterString(ByVal pDT As DataTable, ByVal pSearchString As String, ByVal pSearchAllFields As Boolean, ByVal pSearchFieldString As String) As String
        If pDT Is Nothing OrElse pSearchString = "" Then Return ""
        Dim sbFilterString As New StringBuilder

        Try
            ' Doubling single quotes keeps a value such as O'Brien inside the quoted literal as
            ' 'O''Brien'.
            Dim strSearchValue As String = pSearchString.Replace("'", "''")
            If pSearchAllFields Then
                For Each dc As DataColumn In pDT.Columns
                    If sbFilterString.Length > 0 Then sbFilterString.Append(" OR ")
                    If pDT.Columns(dc.ColumnName).DataType IsNot GetType(String) Then
                        ' Example: Integer column Amount with search "12" gives " CONVERT(Amount,
                        ' System.String) LIKE '%12%'".
                        sbFilterString.Append(" CONVERT(" & dc.ColumnName & ", System.String)")
                        sbFilterString.Append(" LIKE '%" & strSearchValue & "%'")
                    Else
                        sbFilterString.Append(dc.ColumnName & " LIKE '%" & strSearchValue & "%'")
                    End If
                Next
            Else
                Dim arrCols() As String = Nothing
                arrCols = pSearchFieldString.Split(","c)
                If arrCols IsNot Nothing AndAlso arrCols.Length > 0 Then
                    For Each strFieldName As String In arrCols
                        If sbFilterString.Length > 0 Then sbFilterString.Append(" OR ")
                        ' Names are trimmed, so "Name, Amount" works; a name not in pDT makes
                        ' Columns return Nothing, the DataType read throws, and the result is "".
                        If pDT.Columns(strFieldName.Trim).DataType IsNot GetType(String) Then
                            sbFilterString.Append(" CONVERT(" & strFieldName.Trim & ",System.String)")
                            sbFilterString.Append(" LIKE '%" & strSearchValue & "%'")
                        Else
                            sbFilterString.Append(strFieldName.Trim & " LIKE '%" & strSearchValue & "%'")
                        End If
                    Next
                End If
            End If
            gf_GetDataViewRowFilterString = sbFilterString.ToString
        Catch ex As Exception
            gf_GetDataViewRowFilterString = ""
        End Try
    End Function

    ''' <param name="pSearchFieldString">string separated by commas (,)</param>
    Public Function gf_GetSqlLIKESearchString(ByVal pDT As DataTable, ByVal pSearchString As String, ByVal pSearchAllFields As Boolean, ByVal pSearchFieldString As String) As String
        ' Same construction as the DataView version but for a SQL WHERE clause: no CONVERT is
        ' added, and in the field-list branch pDT's columns are not consulted. Example: fields
        ' "Name,City" and search "ab" give "Name LIKE '%ab%' OR City LIKE '%ab%'".
        If pDT Is Nothing OrElse pSearchString = "" Then Return ""
        Dim sbFilterString As New StringBuilder

        Try
            Dim strSearchValue As String = pSearchString.Replace("'", "''")
            If pSearchAllFields Then
                For Each dc As DataColumn In pDT.Columns
                    If sbFilterString.Length > 0 Then sbFilterString.Append(" OR ")
                    sbFilterString.Append(dc.ColumnName & " LIKE '%" & strSearchValue & "%'")
                Next
            Else
                Dim arrCols() As String = Nothing
                arrCols = pSearchFieldString.Split(","c)
                If arrCols IsNot Nothing AndAlso arrCols.Length > 0 Then
                    For Each strFieldName As String In arrCols
                        If sbFilterString.Length > 0 Then sbFilterString.Append(" OR ")
                        sbFilterString.Append(strFieldName.Trim & " LIKE '%" & strSearchValue & "%'")
                    Next
                End If
            End If
            gf_GetSqlLIKESearchString = sbFilterString.ToString
        Catch ex As Exception
            gf_GetSqlLIKESearchString = ""
        End Try
    End Function

    ''' <summary>
    ''' Adds pSubmittedBy_SubmittedTo to UserList unless it is already present, returning False only
    ''' when an exception occurs. UserList is ByRef because ReDim makes a new array the caller must
    ''' receive. The caller's array is sorted in place, and an added name sits after the sorted
    ''' entries.
    ''' </summary>
    Public Function gf_BuildListOfUsersForEmailAndNotification(ByRef UserList() As String, ByVal pSubmittedBy_SubmittedTo As String) As Boolean
        Try
            If UserList IsNot Nothing Then
                Array.Sort(UserList)
                ' BinarySearch depends on the sort just done; a non-negative index means a match,
                ' so Exit Try skips the append and still returns True.
                Dim intIndex As Integer = Array.BinarySearch(UserList, pSubmittedBy_SubmittedTo)
                If intIndex >= 0 Then Exit Try
                ' VB ReDim takes an upper bound, so using Length grows the array by one: a
                ' 3-element array becomes 4 and the new name goes in index 3.
                ReDim Preserve UserList(UserList.Length)
                UserList(UserList.Length - 1) = pSubmittedBy_SubmittedTo
            Else
                ReDim UserList(0)
                UserList(0) = pSubmittedBy_SubmittedTo
            End If

        Catch ex As Exception
            gf_BuildListOfUsersForEmailAndNotification = False
            Exit Function
        End Try
        gf_BuildListOfUsersForEmailAndNotification = True
    End Function

    ''' <summary>
    ''' Counts the parent links above an account by recursion. Each call adds one and looks up the
    ''' parent's own ParentAccountID through the session's "cnGlobal" connection, stopping at an
    ''' empty parent. Example: A under B under C: (A,"B") gives level 1, B's parent "C" gives 2, C's
    ''' parent "" returns 2.
    ''' </summary>
    Public Function gf_GetAccountLevel(ByVal pAccountID As String, ByVal pParentAccountID As String, Optional ByVal pCurrentLevel As Integer = 0) As Integer
        If pParentAccountID = "" Then Return pCurrentLevel

        pCurrentLevel += 1
        Dim strID As String = pParentAccountID, strSQL As String = ""
        strSQL = "SELECT ParentAccountID FROM AccountList WHERE AccountID = '" & pParentAccountID.Replace("'", "''") & "';"

        pParentAccountID = gf_ExecuteQueryScalar(strSQL, CType(Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
        pCurrentLevel = gf_GetAccountLevel(strID, pParentAccountID, pCurrentLevel)
        Return pCurrentLevel
    End Function

    ''' <summary>
    ''' Returns True when neither TimeEntry nor ExpenseLog holds a BRID equal to the GUID in the
    ''' named session key, meaning that GUID is not yet in use. Any error, including a missing
    ''' session value, returns False.
    ''' </summary>
    Public Function gf_IsBRIDSessionReset(Optional ByVal pBRIDSessionName As String = "BR_SessionGUID") As Boolean
        Try
            Dim sSelectQuery As String = "", sSelectQuery2 As String = ""
            sSelectQuery = "SELECT COUNT(*) FROM TimeEntry WHERE BRID IS NOT NULL"
            sSelectQuery2 = "SELECT COUNT(*) FROM ExpenseLog WHERE BRID IS NOT NULL"

            ' JET takes the {guid {...}} literal and other providers a quoted braced string, the
            ' same two forms gf_GetBackendCompatibleGuidString produces.
            Select Case UCase(Web.HttpContext.Current.Session("gs_DataProvider"))
                Case "JET"
                    sSelectQuery += " AND BRID = {guid {" & Web.HttpContext.Current.Session(pBRIDSessionName).ToString & "}};"
                    sSelectQuery2 += " AND BRID = {guid {" & Web.HttpContext.Current.Session(pBRIDSessionName).ToString & "}};"
                Case Else
                    sSelectQuery += " AND BRID = '{" & Web.HttpContext.Current.Session(pBRIDSessionName).ToString & "}';"
                    sSelectQuery2 += " AND BRID = '{" & Web.HttpContext.Current.Session(pBRIDSessionName).ToString & "}';"
            End Select

            ' A count above zero in either table means the GUID is already stored, so the session
            ' is reported as not reset.
            If gf_ExecuteQueryScalar(sSelectQuery, CType(Web.HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "") > 0 OrElse gf_ExecuteQueryScalar(sSelectQuery2, CType(Web.HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "") > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Registers a script that opens Report_ViewPDF.aspx in a new sized window, but only when the
    ''' session holds a non-empty "FilenameWithoutExtension". From InvoiceReview the path is made
    ''' relative to the ReportCenter folder.
    ''' </summary>
    Public Sub gf_OpenReportInvoiceAsPDF(ByVal pRptWinName As String, ByVal pPage As Page, Optional ByVal pPageName As String = "")
        Dim strScript As String = "", strFilePath As String = ""
        Dim fName As String = ""
        strFilePath = "Report_ViewPDF.aspx"
        If pPageName = "InvoiceReview" Then strFilePath = "../ReportCenter/Report_ViewPDF.aspx"
        ' Concatenating "" turns a missing session value into an empty string before the
        ' comparison.
        If Web.HttpContext.Current.Session("FilenameWithoutExtension") & "" <> "" Then
            strScript = "var Nwnd= window.open('" & strFilePath & "',"
            strScript += "'_blank',"
            strScript += "'status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=1024');if(Nwnd!=null){Nwnd.focus()}"
            ' ClientScript ignores a second block with the same type and key, so the fixed key
            ' "PDFWindow" emits at most one window script per page request.
            pPage.ClientScript.RegisterClientScriptBlock(GetType(Page), "PDFWindow", "<script language=Javascript> " & strScript & "</script>")
        End If
    End Sub
    ''' <summary>
    ''' Closes and disposes a reader that is still open, then sets the caller's variable to Nothing
    ''' through ByRef; an already closed reader is only cleared.
    ''' </summary>
    Public Sub gp_CloseReader(ByRef objDataReader As System.Data.IDataReader)
        If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then
            objDataReader.Close()
            objDataReader.Dispose()
        End If
        objDataReader = Nothing
    End Sub


    ''' <summary>
    ''' Method validates GUID and returns valid GUID string.  Returns string.empty if invalid
    ''' </summary>
    Public Function gf_IsGuidMalformed(ByVal pGuidString As Object) As String
        ' Accepts a Guid, a string or DBNull. Braces, parentheses and single quotes are stripped,
        ' then the hyphenated 32-digit "D" layout is required, and the GUID is returned in
        ' lowercase "D" form. Nothing and whitespace also give "".
        Dim strGuidString As String = "", objMyGuid As Guid

        If TypeOf pGuidString Is Guid Then pGuidString = pGuidString.ToString()

        If pGuidString IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(pGuidString) Then
            strGuidString = pGuidString.Trim()
            strGuidString = strGuidString.Replace("{", "").Replace("}", "")
            strGuidString = strGuidString.Replace("(", "").Replace(")", "")
            strGuidString = strGuidString.Replace("'", "")

            If (Guid.TryParseExact(strGuidString, "D", objMyGuid) = False) Then
                Return ""
            End If
        Else
            Return ""
        End If

        Return objMyGuid.ToString
    End Function

    ''' <summary>
    ''' Method to apply any modifications/formatting to a guid for the backend system.  Returns string.Empty on Error/non-parseable guid.
    ''' </summary>
    Function gf_GetBackendCompatibleGuidString(pGuidString As String) As String
        ' Blank input returns "" at once; a malformed GUID also yields "" and is returned
        ' unwrapped, so callers check for "" before building SQL.
        If String.IsNullOrWhiteSpace(pGuidString) Then
            Return ""
        End If

        gf_GetBackendCompatibleGuidString = gf_IsGuidMalformed(pGuidString)
        If Not gf_GetBackendCompatibleGuidString = "" Then
            gf_GetBackendCompatibleGuidString = gf_GetBackendCompatibleGuidString.Replace("{", "").Replace("}", "")
            gf_GetBackendCompatibleGuidString = gf_GetBackendCompatibleGuidString.Replace("(", "").Replace(")", "")
            gf_GetBackendCompatibleGuidString = gf_GetBackendCompatibleGuidString.Replace("'", "")
            ' For a valid GUID g: JET gives {guid {g}}, and any other provider gives '{g}' with
            ' its quotes, ready to place in a WHERE clause.
            Select Case UCase(Web.HttpContext.Current.Session("gs_DataProvider"))
                Case "JET"
                    gf_GetBackendCompatibleGuidString = "{guid {" & gf_GetBackendCompatibleGuidString & "}}"
                Case Else
                    gf_GetBackendCompatibleGuidString = "'{" & gf_GetBackendCompatibleGuidString & "}'"
            End Select
        End If

        Return gf_GetBackendCompatibleGuidString
    End Function

    ''' <summary>
    ''' Method to prevent any unwanted spacing by removing excessive whitespace and replacing with single spaces (RegexOptions included in case of desired future modifications).
    ''' </summary>
    Function gf_ReplaceMultipleSpacesWithSingleSpace(pInputString As String) As String
        ' Only runs of two or more plain spaces collapse, so tabs and newlines stay: "a   b"
        ' becomes "a b". Empty input is returned unchanged.
        If Not pInputString = "" Then
            Dim regexOptions As RegexOptions = RegexOptions.None
            Dim regexName As New Regex("[ ]{2,}", regexOptions)
            pInputString = regexName.Replace(pInputString, " ")
        End If
        Return pInputString
    End Function

End Module
