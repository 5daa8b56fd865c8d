Imports System.Web
Imports System.Web.Hosting
Imports System.ServiceModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports BQWCFAPIClass
Imports System.Security
Imports Newtonsoft.Json
Imports System.ServiceModel.Web

''' <summary>
''' Each public method implements one IBQOService operation. It checks the required arguments, turns
''' the client's token into a SQL Server connection string with ValidateToken, and works on that
''' database through clsGlobalProc and the entity helpers. Most methods report the outcome in
''' Message fields instead of throwing. They log exceptions with clsGlobalProc.LogError and return a
''' preset failure value.
''' </summary>
Public Class BQOService
    Implements IBQOService
    ''' <summary>
    ''' Shared error text that most public methods put in their Message field, or return directly,
    ''' when a required token or ID argument fails the IsEmptyOrNullOrWhiteSpace check. Clients can
    ''' compare against this exact text, so a change to it changes what callers see.
    ''' </summary>
    Dim strParamAuthenticationFailureMessage As String = "Authentication Failed - One or more required parameters are empty"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Logs a user in and builds the token that every other method needs. An empty pBaseUrl
    ''' resolves the database through the host web service and reads the user's settings back over
    ''' HTTP. A non-empty pBaseUrl reads a local INI file and checks the password directly against
    ''' SQL Server. In both cases the result carries the token, the employee ID, the approval
    ''' attributes, the product version and three decimal-place settings. StatusMessage is
    ''' "Successful" only when every step succeeds.
    ''' </summary>
    Public Function ValidateUser(pUserID As String, pPassword As String, Optional pBaseUrl As String = "", Optional pDataFileID As String = "") As ValidateUser Implements IBQOService.ValidateUser

        Dim getValidateUser As New ValidateUser
        ' Both credentials must pass the IsEmptyOrNullOrWhiteSpace check. Otherwise the else
        ' branch at the end returns empty UserID and TokenString with the shared failure message,
        ' and no service or database call is made.
        If Not IsEmptyOrNullOrWhiteSpace(pUserID) AndAlso Not IsEmptyOrNullOrWhiteSpace(pPassword) Then
            If pUserID Is Nothing OrElse pPassword Is Nothing Then
                Throw New ArgumentNullException()
            End If
            ' pBaseUrl is used only to pick the branch. An empty value means the host web service
            ' path, and any other value means the local INI path. Its text is never read.
            If pBaseUrl = "" Then
                Dim oWebsuiteHostWS As New BQWCFAPI.BQOHostWebServices.BQOHostWebServices
                'create the rest services caller
                oWebsuiteHostWS.Credentials = System.Net.CredentialCache.DefaultCredentials
                Dim bqconnection As BQWCFAPI.BQOHostWebServices.BQConnection
                ' With a datafile ID, DBConnect runs first. GetConnection(pDataFileID) replaces
                ' the result only when DBConnect succeeded or reported multiple databases. A plain
                ' login failure keeps the DBConnect result, so its error message is what the
                ' client sees.
                If pDataFileID <> String.Empty Then
                    bqconnection = oWebsuiteHostWS.DBConnect(pUserID, pPassword, False)
                    If bqconnection.Message.Equals(String.Empty) OrElse bqconnection.HasMultipleDB Then bqconnection = oWebsuiteHostWS.GetConnection(pDataFileID)
                Else
                    bqconnection = oWebsuiteHostWS.DBConnect(pUserID, pPassword, False)
                End If
                ' An empty Message from the host service is the success signal for this branch.
                ' Any text means either a multiple-datafile list or an error, and those are
                ' handled in the else part below.
                If bqconnection.Message.Equals(String.Empty) = True Then
                    getValidateUser.UserID = pUserID
                    ' The first four token fields are server, database, database user and database
                    ' password. Each field is URL-encoded and followed by the URL-encoded
                    ' separator "|]". ValidateToken later splits on "|]" and reads fields 0 to 3,
                    ' so this order must not change. Here the values go in exactly as the host
                    ' service returned them.
                    getValidateUser.TokenString = HttpUtility.UrlEncode(bqconnection.Server, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(bqconnection.DbFile, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(bqconnection.DBUserID, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(bqconnection.DBPassword, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                    getValidateUser.CoreAppAPIURL = bqconnection.CoreAppAPIURL
                    Dim sEmpID As String = String.Empty
                    ' The account detail ID links the login to an employee row. GetEmpID matches
                    ' it against Employee.OnlineActID to find the EmployeeID used in the later
                    ' calls.
                    Dim adID As String = oWebsuiteHostWS.GetAccountDetailID(pUserID, bqconnection.CompanyName, bqconnection.AccountID)

                    Dim getEmpID As BRINOMEXStringData
                    Dim httpClientGetEmp As HttpClient = New HttpClient()
                    ' The CoreAppAPIURL requests below use the same names and parameters as the
                    ' public methods of this class, such as GetEmpID, GetIsSecurityOn and
                    ' GetEmployeeSecurity. Each call blocks on .Result and deserializes the body
                    ' into the type that method returns.
                    Dim resultEmpID As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetEmpID?TokenID=" & getValidateUser.TokenString & "&adID=" & adID).Result
                    getEmpID = JsonConvert.DeserializeObject(Of BRINOMEXStringData)(resultEmpID.Content.ReadAsStringAsync().Result)


                    ' An empty StringDataValue means no employee has this online account, and the
                    ' empty ID is still passed on to the security and attribute calls.
                    sEmpID = getEmpID.StringDataValue
                    getValidateUser.EmployeeID = sEmpID
                    Dim isSecurityOn As Boolean
                    Dim isSecurityOnData As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetIsSecurityOn?TokenID=" & getValidateUser.TokenString).Result
                    Dim getIsSecurityOn = JsonConvert.DeserializeObject(Of BRINOMEXStringData)(isSecurityOnData.Content.ReadAsStringAsync().Result)
                    ' GetIsSecurityOn sends "True" or "False" from Boolean.ToString, and
                    ' Convert.ToBoolean reads either one. Any other text throws here, and this
                    ' method has no handler around that.
                    isSecurityOn = Convert.ToBoolean(getIsSecurityOn.StringDataValue)

                    Dim TimeEntrySecurity As String = Nothing
                    ' ModuleID 8 asks for the time-entry security string and ModuleID 10 for the
                    ' expense-log one. These are the same numbers the local path passes to
                    ' getDefaultSecuritySettings.
                    Dim timeEntrySecurityData As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetEmployeeSecurity?TokenID=" & getValidateUser.TokenString & "&EmpID=" & getValidateUser.EmployeeID & "&ModuleID=8").Result
                    Dim getTimeEntrySecurity = JsonConvert.DeserializeObject(Of BRINOMEXStringData)(timeEntrySecurityData.Content.ReadAsStringAsync().Result)
                    TimeEntrySecurity = getTimeEntrySecurity.StringDataValue

                    Dim ExpenseLogSecurity As String = Nothing
                    Dim expenseLogSecurityData As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetEmployeeSecurity?TokenID=" & getValidateUser.TokenString & "&EmpID=" & getValidateUser.EmployeeID & "&ModuleID=10").Result
                    Dim getExpenseLogSecurity = JsonConvert.DeserializeObject(Of BRINOMEXStringData)(expenseLogSecurityData.Content.ReadAsStringAsync().Result)
                    ExpenseLogSecurity = getExpenseLogSecurity.StringDataValue

                    ' The token gains three more fields: the security flag, then the time-entry
                    ' and expense-log security strings. Convert.ToInt32 turns True into 1 and
                    ' False into 0, so a token with security on holds "1" at index 4.
                    getValidateUser.TokenString += Convert.ToInt32(isSecurityOn) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(TimeEntrySecurity, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(ExpenseLogSecurity, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                    Dim empAttributes() As String
                    ' From here on the requests carry the extended token. ValidateToken reads only
                    ' fields 0 to 3, and field 7 when present, so the short and long forms open
                    ' the same database.
                    Dim empAttributesData As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetEmployeeAttributes?TokenID=" & getValidateUser.TokenString & "&EmpID=" & getValidateUser.EmployeeID).Result
                    Dim empAttributesValues = JsonConvert.DeserializeObject(Of BRINOMEXStringData)(empAttributesData.Content.ReadAsStringAsync().Result)
                    ' The attribute string is pipe-separated: SubmitTo, then the expense
                    ' auto-approve flag, then the time auto-approve flag. For example "5|0|-1"
                    ' gives SubmitTo 5, AutoApproveExpense False and AutoApproveTime True, because
                    ' any non-zero value counts as set.
                    empAttributes = empAttributesValues.StringDataValue.Split("|"c)
                    If empAttributes.Length > 0 Then
                        getValidateUser.SubmitTo = CType(empAttributes(0), Integer)
                        getValidateUser.AutoApproveExpense = CType(empAttributes(1), Integer) <> 0
                        getValidateUser.AutoApproveTime = CType(empAttributes(2), Integer) <> 0
                    End If
                    Dim resultWebSuitverVersion As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetWebSuiteVersion?TokenID=" & getValidateUser.TokenString).Result
                    ' This is the only remote call whose HTTP status is checked. On a failing
                    ' status ProductVersion keeps the default of its type instead of throwing.
                    If resultWebSuitverVersion.IsSuccessStatusCode Then
                        Dim websuiteVersionData As BRINOMEXStringData = JsonConvert.DeserializeObject(Of BRINOMEXStringData)(resultWebSuitverVersion.Content.ReadAsStringAsync().Result)
                        getValidateUser.ProductVersion = CType(websuiteVersionData.StringDataValue, Integer)
                    End If

                    ' GetGlobalSettings returns a one-element list whose Message holds the
                    ' setting. DefaultValue 2 is what the server falls back to when
                    ' MISC_DECIMAL_PLACES is not stored. The other two settings below follow the
                    ' same pattern.
                    Dim resultGetAmountDecimalPlaces As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetGlobalSettings?TokenID=" & getValidateUser.TokenString & "&ParamID=MISC_DECIMAL_PLACES&DefaultValue=" & 2).Result
                    Dim listAmountDecimalPlaces As List(Of ReturnStatus) = JsonConvert.DeserializeObject(Of List(Of ReturnStatus))(resultGetAmountDecimalPlaces.Content.ReadAsStringAsync().Result)
                    getValidateUser.DecimalPlacesAmount = CType(listAmountDecimalPlaces.Item(0).Message, Integer)

                    Dim resultGetUnitDecimalPlaces As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetGlobalSettings?TokenID=" & getValidateUser.TokenString & "&ParamID=MISC_DECIMAL_PLACES_UNITS&DefaultValue=" & 2).Result
                    Dim listUnitDecimalPlaces As List(Of ReturnStatus) = JsonConvert.DeserializeObject(Of List(Of ReturnStatus))(resultGetUnitDecimalPlaces.Content.ReadAsStringAsync().Result)
                    getValidateUser.DecimalPlacesUnits = CType(listUnitDecimalPlaces.Item(0).Message, Integer)

                    Dim resultGetRateDecimalPlaces As HttpResponseMessage = httpClientGetEmp.GetAsync(bqconnection.CoreAppAPIURL & "/GetGlobalSettings?TokenID=" & getValidateUser.TokenString & "&ParamID=MISC_DECIMAL_PLACES_RATE&DefaultValue=" & 2).Result
                    Dim listRateDecimalPlaces As List(Of ReturnStatus) = JsonConvert.DeserializeObject(Of List(Of ReturnStatus))(resultGetRateDecimalPlaces.Content.ReadAsStringAsync().Result)
                    getValidateUser.DecimalPlacesRate = CType(listRateDecimalPlaces.Item(0).Message, Integer)

                    getValidateUser.StatusMessage = "Successful"

                Else
                    ' With several databases available, the host returns XML in Message instead of
                    ' an error. The "WS" table of that XML is turned into JSON and sent back in
                    ' TokenString, so in this case TokenString holds a list of datafiles, not a
                    ' usable token.
                    If bqconnection.Message.Equals(String.Empty) = False And bqconnection.HasMultipleDB Then
                        getValidateUser.StatusMessage = "Multiple Datafiles"
                        Dim sr As StringReader = New StringReader(bqconnection.Message)
                        Dim ds As DataSet = New DataSet()
                        ds.ReadXml(sr)
                        Dim Dt As DataTable = ds.Tables("WS")
                        Dim str As String = GetJSONString(Dt)
                        getValidateUser.TokenString = str
                    Else
                        ' Any other non-empty host message is passed through unchanged as the
                        ' status.
                        getValidateUser.StatusMessage = bqconnection.Message
                    End If
                End If
            Else
                Dim strINIfilePath As String
                ' The INI file is searched for first under ..\public\Setting, two levels above the
                ' application folder. If it is not there, the code tries \Setting one level above.
                ' Only when both are missing does the method return with empty UserID and
                ' TokenString.
                strINIfilePath = System.IO.Directory.GetParent(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath).Parent.FullName & "\public\Setting\BQWEBIS2017.ini"
                If System.IO.File.Exists(strINIfilePath) = False Then
                    'In case the Admin website is placed in a separate folder, the IniFile path will be different
                    strINIfilePath = System.IO.Directory.GetParent(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath).FullName & "\Setting\BQWEBIS2017.ini"
                    If System.IO.File.Exists(strINIfilePath) = False Then
                        getValidateUser.StatusMessage = "Error: Configuration file BQWEBIS2017.ini cannot be located: " & strINIfilePath
                        getValidateUser.UserID = ""
                        getValidateUser.TokenString = ""
                        Return getValidateUser
                    End If
                End If

                'get provider
                Dim strProvider As String = String.Empty
                ' A missing BQAPPMODE, or one that contains "NEW" in any case, stops the login
                ' through the exitCmdLogin label with an error status and no token.
                strProvider = clsGlobalProc.ff_GetSettings("APPSETTINGS", "BQAPPMODE", strINIfilePath)
                If strProvider = "" Or strProvider.ToUpper().Contains("NEW") Then
                    getValidateUser.StatusMessage = "Error: There is no information about the datafile in ini file. File Path: " & strINIfilePath
                    GoTo exitCmdLogin
                End If

                Dim strErrorMessage As String = String.Empty
                ' Only a DataProvider value of exactly "SQL" is accepted. Any other value,
                ' including lowercase "sql", takes Case False and returns an error.
                Select Case (clsGlobalProc.ff_GetSettings("APPSETTINGS", "DataProvider", strINIfilePath).Equals("SQL"))
                    Case True
                        Dim strDBServer As String = String.Empty, strDBName As String = String.Empty, strProdCode As String = String.Empty,
                            strDBUserID As String = String.Empty, strDBPwd As String = String.Empty,
                            strUseWinAuth As String = String.Empty
                        strDBServer = clsGlobalProc.ff_GetSettings("APPSETTINGS", "ServerName", strINIfilePath)
                        strDBName = clsGlobalProc.ff_GetSettings("APPSETTINGS", "InitialCatalog", strINIfilePath)
                        strDBUserID = clsGlobalProc.ff_GetSettings("APPSETTINGS", "UID", strINIfilePath)
                        ' The INI stores PWD and ProdCode through BQDecrypt's encoding, so both
                        ' are decoded before use. Server, catalog, UID and UseWinAuth are read as
                        ' plain text.
                        strDBPwd = clsGlobalProc.BQDecrypt(clsGlobalProc.ff_GetSettings("APPSETTINGS", "PWD", strINIfilePath))
                        strUseWinAuth = clsGlobalProc.ff_GetSettings("APPSETTINGS", "UseWinAuth", strINIfilePath)
                        strProdCode = clsGlobalProc.BQDecrypt(clsGlobalProc.ff_GetSettings("APPSETTINGS", "ProdCode", strINIfilePath))

                        'Select the appropriate connection
                        Dim sqlConnectionStringLOGIN As String = String.Empty
                        ' A blank UseWinAuth becomes "0", so the CBool calls below get a value
                        ' they can convert. CBool accepts "0", "1" and "True"/"False" but throws
                        ' on other text.
                        If String.IsNullOrEmpty(strUseWinAuth) Or String.IsNullOrWhiteSpace(strUseWinAuth) Then
                            strUseWinAuth = "0"
                        End If
                        If CBool(strUseWinAuth) Then
                            ' Unlike the host path, this path encrypts each of the four fields
                            ' with EncryptData before URL-encoding them. ValidateToken decrypts
                            ' them again, so every token it reads carries encrypted connection
                            ' fields. Both UseWinAuth branches build the same token, and only the
                            ' local login connection string differs.
                            getValidateUser.TokenString = HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBServer), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBName), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBUserID), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBPwd), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                            sqlConnectionStringLOGIN = "Data Source=" & strDBServer & ";Initial Catalog=" & strDBName & ";Integrated Security = SSPI;"
                        Else
                            getValidateUser.TokenString = HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBServer), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBName), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBUserID), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData(strDBPwd), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                            sqlConnectionStringLOGIN = "Data Source=" & strDBServer & ";Initial Catalog=" & strDBName & ";User ID=" & strDBUserID & ";Password=" & strDBPwd & ";"
                        End If
                        ' This connection serves only the login checks and settings reads below.
                        ' Later requests rebuild their own connection from the token.
                        Dim cnGlobal As SqlConnection = New SqlConnection(sqlConnectionStringLOGIN)
                        Try
                            ' A failure to open is logged and answered with a general message. The
                            ' token built above still sits in TokenString, but StatusMessage is
                            ' not "Successful".
                            cnGlobal.Open()
                        Catch ex As System.Exception
                            clsGlobalProc.LogError(ex, False, "")
                            getValidateUser.StatusMessage = "The application encountered problem when trying to open your database. "
                            Return getValidateUser
                        End Try

                        Dim strErrMsg As String = String.Empty

                        ' IsWebUser checks the user against the product code first, and only then
                        ' is the password checked. Its error text in strErrMsg becomes the status
                        ' when the user is not a web user.
                        If clsGlobalProc.IsWebUser(pUserID, strProdCode, strErrMsg, cnGlobal) Then

                            If clsGlobalProc.IsValidBQPassword(pUserID, pPassword, strErrMsg, cnGlobal) Then
                                ' In this path the login ID itself is used as the EmployeeID,
                                ' whereas the host path looks the employee up through the online
                                ' account.
                                getValidateUser.EmployeeID = pUserID
                                Dim isSecurityOn As Boolean = clsGlobalProc.CheckIsSecurityOn(cnGlobal)

                                Dim strTESecurity, strELSecurity As String
                                ' With security off, the default module strings (8 for time entry,
                                ' 10 for expense log) stand in for the per-employee ones. This
                                ' keeps the same token layout either way.
                                If isSecurityOn Then
                                    strTESecurity = clsGlobalProc.getTimeEntrySecurity(pUserID, cnGlobal)
                                    strELSecurity = clsGlobalProc.getExpenseLogSecurity(pUserID, cnGlobal)
                                Else
                                    strTESecurity = clsGlobalProc.getDefaultSecuritySettings(8)
                                    strELSecurity = clsGlobalProc.getDefaultSecuritySettings(10)
                                End If

                                getValidateUser.TokenString += Convert.ToInt32(isSecurityOn) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(strTESecurity, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(strELSecurity, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)

                                If CBool(strUseWinAuth) Then
                                    ' With Windows authentication a fifth trailing field holds the
                                    ' encrypted "Integrated Security = SSPI". Splitting such a
                                    ' token on "|]" gives 9 parts, with the last one empty, so
                                    ' ValidateToken's Length > 8 test is met. It then puts field 7
                                    ' into the connection string instead of a user and password.
                                    ' Without the field the split gives 8 parts and the test
                                    ' fails.
                                    getValidateUser.TokenString += HttpUtility.UrlEncode(clsBRINOMEXEncryption.EncryptData("Integrated Security = SSPI"), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                                End If
                                ' This uses the same pipe-separated layout as the remote path:
                                ' SubmitTo, expense auto-approve, time auto-approve. Here it is
                                ' read straight from the database.
                                Dim empAttributes() As String = clsGlobalProc.gf_getEmployeeAttributes(pUserID, cnGlobal).Split("|"c)
                                If empAttributes.Length > 0 Then
                                    getValidateUser.SubmitTo = CType(empAttributes(0), Integer)
                                    getValidateUser.AutoApproveExpense = CType(empAttributes(1), Integer) <> 0
                                    getValidateUser.AutoApproveTime = CType(empAttributes(2), Integer) <> 0
                                End If

                                getValidateUser.ProductVersion = ff_getWebSuiteVersion(cnGlobal)
                                ' Each decimal-place setting falls back to "2" when it is not
                                ' stored, matching the DefaultValue the remote path sends.
                                getValidateUser.DecimalPlacesAmount = CType(clsGlobalProc.GetSettings("MISC_DECIMAL_PLACES", CStr(2), cnGlobal), Integer)
                                getValidateUser.DecimalPlacesUnits = CType(clsGlobalProc.GetSettings("MISC_DECIMAL_PLACES_UNITS", CStr(2), cnGlobal), Integer)
                                getValidateUser.DecimalPlacesRate = CType(clsGlobalProc.GetSettings("MISC_DECIMAL_PLACES_RATE", CStr(2), cnGlobal), Integer)
                                getValidateUser.StatusMessage = "Successful"
                            Else
                                ' A wrong password clears TokenString, so the partly built token
                                ' never reaches the client.
                                getValidateUser.StatusMessage = "User ID does not exist or Password is incorrect. Please try again!"
                                getValidateUser.TokenString = Nothing
                            End If
                        Else
                            getValidateUser.StatusMessage = strErrMsg
                            Return getValidateUser
                        End If

                        ' The connection is closed here after both the success path and the
                        ' wrong-password path.
                        cnGlobal.Close()
                    Case False
                        getValidateUser.StatusMessage = "Error: This application can only work with SQL data file."
                        Return getValidateUser
                End Select

' This is the target of the GoTo for a bad BQAPPMODE. It skips all database work and falls through
' to the single Return below with the error status already set.
exitCmdLogin:

            End If
        Else
            getValidateUser.UserID = ""
            getValidateUser.TokenString = ""
            getValidateUser.StatusMessage = strParamAuthenticationFailureMessage
        End If
        Return getValidateUser
    End Function


    ''' <summary>
    ''' Serializes a DataTable to a JSON array of flat objects, one per row, with every value
    ''' written as a JSON string. A per-row template is built once with a unique placeholder for
    ''' each column, and each row copies the template and swaps its values in.
    ''' </summary>
    Private Function GetJSONString(Dt As DataTable) As String
        'Source for serializing DataTable to JSON string - http://www.codeproject.com/KB/linq/Serializing_DataTable.aspx
        Dim Columns As String() = New String(Dt.Columns.Count - 1) {}
        Dim JsonFormat As String = String.Empty

        For i As Integer = 0 To Dt.Columns.Count - 1
            Columns(i) = Dt.Columns(i).Caption
            ' For columns "Name" and "ID" the template becomes "Name" : "Name0¾","ID" : "ID1¾",.
            ' Joining caption, index and ¾ makes each placeholder unique even when captions
            ' repeat.
            JsonFormat += ControlChars.Quote & Columns(i) & ControlChars.Quote & " : " & ControlChars.Quote & Columns(i) & i.ToString() & "¾" & ControlChars.Quote & ","
        Next

        ' This removes the trailing comma left after the last column.
        JsonFormat = JsonFormat.Substring(0, JsonFormat.Length - 1)

        Dim sbJSONString As New StringBuilder()
        sbJSONString.Append("[")
        For i As Integer = 0 To Dt.Rows.Count - 1
            Dim sTemp As String = JsonFormat
            sbJSONString.Append("{")
            For j As Integer = 0 To Dt.Columns.Count - 1
                ' Each placeholder is replaced by the row's value from ToString. A DBNull value
                ' therefore becomes an empty string, and a row ("Ann", 7) yields {"Name" :
                ' "Ann","ID" : "7"}.
                sTemp = sTemp.Replace(Dt.Columns(j).Caption & j.ToString() & "¾", Dt.Rows(i)(j).ToString())
            Next
            sbJSONString.Append(sTemp + "},")

        Next

        Dim Json As String = sbJSONString.ToString()
        ' This drops the comma after the last row object before the closing bracket is added.
        sbJSONString = New StringBuilder(Json.Substring(0, Json.Length - 1))
        sbJSONString.Append("]")

        Return sbJSONString.ToString()

    End Function


    ''' <summary>
    ''' Maps an online account detail ID to its EmployeeID by matching Employee.OnlineActID. Message
    ''' stays "Failure", with an empty value, when the token or query throws. It becomes "Success"
    ''' with an empty value when no employee is linked.
    ''' </summary>
    Public Function GetEmpID(pTokenID As String, padID As String) As BRINOMEXStringData Implements IBQOService.GetEmpID
        Dim empID As New BRINOMEXStringData
        Dim sEmpID As String = String.Empty
        Dim strErrMsg As String = String.Empty
        Dim cmd As New SqlClient.SqlCommand

        Try
            empID.StringDataValue = ""
            empID.Message = "Failure"

            Dim adID As Object
            Dim pConnectionString As String = ValidateToken(pTokenID, False)
            Dim cnGlobal As New SqlClient.SqlConnection(pConnectionString)
            ' Single quotes in the ID are doubled before the ID goes into the SQL literal.
            adID = clsGlobalProc.ExecuteQueryScalar("SELECT EmployeeID FROM Employee WHERE OnlineActID='" & Replace(padID, "'", "''") & "';", cnGlobal)
            ' Both DBNull and Nothing are treated as "not linked" and give an empty employee ID
            ' instead of an error.
            If adID Is DBNull.Value Or adID Is Nothing Then
                sEmpID = ""
            Else
                sEmpID = adID.ToString()
            End If
            empID.StringDataValue = sEmpID
            empID.Message = "Success"
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return empID
    End Function

    ''' <summary>
    ''' Reports whether security is enabled in the token's database, as "True" or "False" text.
    ''' </summary>
    Public Function GetIsSecurityOn(pTokenID As String) As BRINOMEXStringData Implements IBQOService.GetIsSecurityOn
        Dim isSecurityOnResult As New BRINOMEXStringData

        Try
            ' The preset value is "True", so a failure reports security as on. ValidateUser then
            ' fetches per-employee security instead of the defaults.
            isSecurityOnResult.StringDataValue = "True"
            isSecurityOnResult.Message = "Failure"

            Dim pConnectionString As String = ValidateToken(pTokenID, False)
            Dim cnGlobal As New SqlClient.SqlConnection(pConnectionString)

            cnGlobal.Open()

            Dim isSecurityOn As Boolean = True
            isSecurityOn = clsGlobalProc.CheckIsSecurityOn(cnGlobal)
            cnGlobal.Close()

            isSecurityOnResult.StringDataValue = isSecurityOn.ToString
            isSecurityOnResult.Message = "Success"

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return isSecurityOnResult
    End Function

    ''' <summary>
    ''' Returns the security string for one employee and module. Module 8 is time entry and module
    ''' 10 is expense log in the calls from ValidateUser. When security is off in the database, the
    ''' module's default string is returned instead.
    ''' </summary>
    Public Function GetEmployeeSecurity(pTokenID As String, pEmpID As String, pModuleID As String) As BRINOMEXStringData Implements IBQOService.GetEmployeeSecurity
        Dim sEmployeeSecurityResult As New BRINOMEXStringData

        Try

            sEmployeeSecurityResult.StringDataValue = ""
            sEmployeeSecurityResult.Message = "Failure"

            Dim pConnectionString As String = ValidateToken(pTokenID, False)
            Dim cnGlobal As SqlConnection = New SqlConnection(pConnectionString)
            cnGlobal.Open()

            Dim isSecurityOn As Boolean = True
            ' isSecurityOn starts True, so when the connection is not open the per-employee lookup
            ' is used.
            If cnGlobal.State = ConnectionState.Open Then
                isSecurityOn = clsGlobalProc.CheckIsSecurityOn(cnGlobal)
            End If
            cnGlobal.Close()

            Dim strEmployeeSecurity As String = Nothing
            If isSecurityOn Then
                ' The same connection object is passed on after Close.
                strEmployeeSecurity = clsGlobalProc.getSecuritySettings(pEmpID, pModuleID, cnGlobal)
            Else
                ' CInt throws for a non-numeric pModuleID. The handler below then leaves the
                ' preset empty value with "Failure".
                strEmployeeSecurity = clsGlobalProc.getDefaultSecuritySettings(CInt(pModuleID))
            End If
            ' If the helper returns Nothing, ToString throws and the result keeps its "Failure"
            ' preset.
            sEmployeeSecurityResult.StringDataValue = strEmployeeSecurity.ToString
            sEmployeeSecurityResult.Message = "Success"

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return sEmployeeSecurityResult
    End Function

    ''' <summary>
    ''' Returns the employee's pipe-separated attribute string, which ValidateUser splits into
    ''' SubmitTo, AutoApproveExpense and AutoApproveTime.
    ''' </summary>
    Public Function GetEmployeeAttributes(pTokenID As String, pEmpID As String) As BRINOMEXStringData Implements IBQOService.GetEmployeeAttributes
        Dim employeeAttributesResult As New BRINOMEXStringData

        Try
            employeeAttributesResult.StringDataValue = ""
            employeeAttributesResult.Message = "Failure"

            Dim pConnectionString As String = ValidateToken(pTokenID, False)
            Dim cnGlobal As SqlConnection = New SqlConnection(pConnectionString)

            Dim strEmployeeAttributes As String = Nothing
            strEmployeeAttributes = clsGlobalProc.gf_getEmployeeAttributes(pEmpID, cnGlobal)
            ' Appending "" turns a Nothing result into an empty string, so the client always gets
            ' text.
            employeeAttributesResult.StringDataValue = strEmployeeAttributes & ""
            employeeAttributesResult.Message = "Success"
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return employeeAttributesResult
    End Function

    ''' <summary>
    ''' Returns the two-digit product version from ff_getWebSuiteVersion as text, for example "16".
    ''' ValidateUser converts it back to an Integer.
    ''' </summary>
    Public Function GetWebSuiteVersion(pTokenID As String) As BRINOMEXStringData Implements IBQOService.GetWebSuiteVersion
        Dim versionResult As New BRINOMEXStringData
        Try
            versionResult.StringDataValue = ""
            versionResult.Message = "Failure"

            Dim pConnectionString As String = ValidateToken(pTokenID, False)
            Dim cnGlobal As SqlConnection = New SqlConnection(pConnectionString)

            versionResult.StringDataValue = ff_getWebSuiteVersion(cnGlobal).ToString
            versionResult.Message = "Success"

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return versionResult
    End Function

    ''' <summary>
    ''' Returns clsGlobalProc.IsLinkedToAP for the given ID, or False when either argument is blank.
    ''' There is no handler here, so an exception from the token or the query reaches the caller as
    ''' a service fault.
    ''' </summary>
    Public Function GetLinkedToAP(pTokenID As String, pID As String) As Boolean Implements IBQOService.GetLinkedToAP
        If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pID) = False Then
            Dim strConnection As String = ValidateToken(pTokenID, False)
            Return clsGlobalProc.IsLinkedToAP(strConnection, pID)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Lists the activities an employee may use, filtered by time-entry security. It maps each row
    ''' to ActivityData. Only the first item's Message is set on success. A single placeholder item
    ''' carries "No Records found" or the parameter failure text. This method has no outer handler,
    ''' so exceptions reach the caller.
    ''' </summary>
    Public Function GetActivityList(pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pProjectID As String = "", Optional pWhereClause As String = "") As List(Of ActivityData) Implements IBQOService.GetActivityList
        Dim lstActivity As New List(Of ActivityData)
        Dim iActivity As ActivityData
        If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False Then
            Dim dtActivity As New DataTable
            Dim strConnection As String = ValidateToken(pTokenID, False)
            Dim cnGlobal As New SqlConnection(strConnection)
            Dim isSecurityOn As Boolean
            Dim enumerator As IEnumerator

            ' GetSecurityArray returns {time-entry string, expense-log string}. The security flag
            ' and the time-entry string are assigned on Activity just before GetActivity, which
            ' takes no security arguments.
            Dim sSecurityArray() As String = GetSecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
            Activity.isSecurityOn = isSecurityOn
            Activity.TESecurity = sSecurityArray(0)

            dtActivity = Activity.GetActivity(cnGlobal, pEmployeeID, pLastUpdated, pProjectID, pWhereClause)

            If dtActivity IsNot Nothing AndAlso dtActivity.Rows.Count > 0 Then
                Try
                    enumerator = dtActivity.Rows.GetEnumerator

                    ' This walks the rows and disposes the enumerator in Finally, as a For Each
                    ' loop would.
                    While enumerator.MoveNext
                        Dim activityRow As DataRow = CType(enumerator.Current, DataRow)
                        iActivity = New ActivityData()
                        iActivity.ActID = activityRow.Item("ActivityID").ToString
                        iActivity.ActDesc = activityRow.Item("ActivityDescription").ToString
                        ' A non-numeric ActivityBillable leaves ActBillable at 0, because TryParse
                        ' writes 0 when parsing fails.
                        Integer.TryParse(activityRow.Item("ActivityBillable").ToString, iActivity.ActBillable)
                        ' Memos pass through CRTF2Text. SaveTimeEntryData applies the same
                        ' conversion before comparing a stored memo with an incoming one.
                        iActivity.Memo = clsGlobalProc.CRTF2Text(activityRow.Item("AC_Memo").ToString)
                        iActivity.Message = String.Empty
                        lstActivity.Add(iActivity)
                    End While

                Finally
                    If TypeOf enumerator Is IDisposable Then
                        TryCast(enumerator, IDisposable).Dispose()
                    End If
                End Try
                ' Clients read the first item's Message to tell a real list from the one-item "No
                ' Records found" or parameter-failure replies.
                lstActivity(0).Message = "Collection Retrieved Successfully"

            Else
                iActivity = New ActivityData()
                iActivity.Message = "No Records found"
                lstActivity.Add(iActivity)
            End If
        Else
            iActivity = New ActivityData()
            iActivity.Message = strParamAuthenticationFailureMessage
            lstActivity.Add(iActivity)
        End If
        Return lstActivity
    End Function


    ''' <summary>
    ''' Lists the expense items an employee may log, filtered by expense-log security. Rows map to
    ''' ExpenseData. Any exception is logged and whatever list was built so far is returned, without
    ''' the success message on its first item.
    ''' </summary>
    Public Function GetExpenseList(pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pProjectID As String = "", Optional pWhereClause As String = "") As List(Of ExpenseData) Implements IBQOService.GetExpenseList
        Dim lstExpense As New List(Of ExpenseData)
        Dim iExpense As ExpenseData

        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False Then
                Dim dtExpense As New DataTable
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim isSecurityOn As Boolean
                Dim enumerator As IEnumerator

                Dim sSecurityArray() As String = GetSecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
                Expense.isSecurityOn = isSecurityOn
                ' Index 1 of the security array is the expense-log string. Like Activity, Expense
                ' takes its security through assignments made before GetExpense.
                Expense.ELSecurity = sSecurityArray(1)

                dtExpense = Expense.GetExpense(cnGlobal, pEmployeeID, pLastUpdated, pProjectID, pWhereClause)

                If dtExpense IsNot Nothing AndAlso dtExpense.Rows.Count > 0 Then
                    Try
                        enumerator = dtExpense.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim expenseRow As DataRow = CType(enumerator.Current, DataRow)
                            iExpense = New ExpenseData()
                            iExpense.ExpID = expenseRow.Item("ExpID").ToString
                            iExpense.ExpDesc = expenseRow.Item("ExpDescription").ToString
                            Int16.TryParse(expenseRow.Item("ExpBillable").ToString, iExpense.ExpBillable)
                            ' Any non-zero Reimbursable value counts as True. A DBNull there
                            ' throws and ends the list through the outer handler.
                            iExpense.ExpReimbursable = CType(expenseRow.Item("Reimbursable"), Integer) <> 0
                            ' ExpCost keeps 0 when the text does not parse as a Decimal.
                            Decimal.TryParse(CStr(expenseRow.Item("ExpCost")), iExpense.ExpCost)
                            iExpense.Memo = clsGlobalProc.CRTF2Text(expenseRow.Item("Exp_Memo").ToString)

                            lstExpense.Add(iExpense)
                        End While
                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstExpense(0).Message = "Collection Retrieved Successfully"
                Else
                    iExpense = New ExpenseData()
                    iExpense.Message = "No Records Found"
                    lstExpense.Add(iExpense)
                End If

            Else
                iExpense = New ExpenseData()
                iExpense.Message = strParamAuthenticationFailureMessage
                lstExpense.Add(iExpense)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstExpense

    End Function


    ''' <summary>
    ''' Lists the projects an employee may post to. Both the time-entry and the expense-log security
    ''' strings are passed on, because a project can be open to time entries, expense entries or
    ''' both.
    ''' </summary>
    Public Function GetProjectList(pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ProjectData) Implements IBQOService.GetProjectList
        Dim lstProject As New List(Of ProjectData)
        Dim iProject As ProjectData

        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False Then
                Dim dtProject As New DataTable
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim isSecurityOn As Boolean
                Dim enumerator As IEnumerator

                ' Project takes the flag and both security strings before GetProject runs, so all
                ' three assignments must stay above that call.
                Dim sSecurityArray() As String = GetSecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
                Project.isSecurityOn = isSecurityOn
                Project.TESecurity = sSecurityArray(0)
                Project.ELSecurity = sSecurityArray(1)

                dtProject = Project.GetProject(cnGlobal, pEmployeeID, pLastUpdated, pWhereClause)

                If dtProject IsNot Nothing AndAlso dtProject.Rows.Count > 0 Then
                    Try
                        enumerator = dtProject.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim projectRow As DataRow = CType(enumerator.Current, DataRow)
                            iProject = New ProjectData()
                            iProject.ProjID = projectRow.Item("ProjectID").ToString
                            iProject.ProjName = projectRow.Item("ProjectName").ToString
                            iProject.ClientID = projectRow.Item("ClientID").ToString
                            iProject.IsTEProj = projectRow.Item("IsTEProj").ToString
                            iProject.IsELProj = projectRow.Item("IsELProj").ToString
                            iProject.ProjStreet = projectRow.Item("ProjectStreet").ToString
                            iProject.ProjZip = projectRow.Item("ProjectZip").ToString
                            ' Memo-required flags are stored as integers, and any non-zero value
                            ' means a memo is required.
                            iProject.TEMemoRequired = CType(projectRow.Item("TEMemoRequired"), Integer) <> 0
                            iProject.ELMemoRequired = CType(projectRow.Item("ELMemoRequired"), Integer) <> 0
                            ' EFS carries the project's FSExpID. GetExpenseLogCost needs this
                            ' value as pEFSId to look up a cost rate.
                            iProject.EFS = projectRow.Item("FSExpID").ToString

                            lstProject.Add(iProject)
                        End While
                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstProject(0).Message = "Collection Retrieved Successfully"
                Else
                    iProject = New ProjectData()
                    iProject.Message = "No Records Found"
                    lstProject.Add(iProject)
                End If

            Else
                iProject = New ProjectData()
                iProject.Message = strParamAuthenticationFailureMessage
                lstProject.Add(iProject)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstProject

    End Function


    ''' <summary>
    ''' Lists employees for the given employee through Employee.GetEmployee without any security
    ''' filtering. Rates that do not parse stay 0.
    ''' </summary>
    Public Function GetEmployeeList(pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of EmployeeData) Implements IBQOService.GetEmployeeList
        Dim lstEmployee As New List(Of EmployeeData)
        Dim iEmployee As EmployeeData

        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False Then
                Dim dtEmployee As New DataTable
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim enumerator As IEnumerator

                dtEmployee = Employee.GetEmployee(cnGlobal, pEmployeeID, pLastUpdated, pWhereClause)

                If dtEmployee IsNot Nothing AndAlso dtEmployee.Rows.Count > 0 Then
                    Try
                        enumerator = dtEmployee.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim employeeRow As DataRow = CType(enumerator.Current, DataRow)
                            iEmployee = New EmployeeData()
                            iEmployee.EmpID = employeeRow.Item("EmployeeID").ToString
                            iEmployee.EmpLName = employeeRow.Item("EmpLName").ToString
                            iEmployee.EmpFName = employeeRow.Item("EmpFName").ToString
                            ' Decimal.TryParse leaves a rate at 0 when the column holds DBNull or
                            ' text that does not parse.
                            Decimal.TryParse(employeeRow.Item("EmpBillRate").ToString, iEmployee.EmpBillRate)
                            Decimal.TryParse(employeeRow.Item("EmpCostRate").ToString, iEmployee.EmpCostRate)
                            lstEmployee.Add(iEmployee)
                        End While
                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstEmployee(0).Message = "Collection Retrieved Successfully"

                Else
                    iEmployee = New EmployeeData()
                    iEmployee.Message = "No Records Found"
                    lstEmployee.Add(iEmployee)
                End If

            Else
                iEmployee = New EmployeeData()
                iEmployee.Message = strParamAuthenticationFailureMessage
                lstEmployee.Add(iEmployee)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstEmployee

    End Function
    ''' <summary>
    ''' Lists time entries for an employee since pLastUpdated. The database's product version
    ''' decides which columns GetTimeEntry returns and whether TransactionID is read.
    ''' </summary>
    Public Function GetTimeEntry(pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of TimeEntryData) Implements IBQOService.GetTimeEntry
        Dim lstTimeEntry As New List(Of TimeEntryData)
        Dim iTimeEntry As TimeEntryData
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False Then
                Dim dtTimeEntry As New DataTable
                Dim sErrMsg As String = String.Empty
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)

                ' The value 15 is always overwritten by ff_getWebSuiteVersion on the next line,
                ' which falls back to 17 for an empty VersionNum.
                Dim iWebsuiteVersion As Integer = 15
                iWebsuiteVersion = ff_getWebSuiteVersion(cnGlobal)
                dtTimeEntry = TimeEntry.GetTimeEntry(cnGlobal, pEmployeeID, pLastUpdated, pWhereClause, iWebsuiteVersion)

                Dim enumerator As IEnumerator

                If dtTimeEntry IsNot Nothing AndAlso dtTimeEntry.Rows.Count > 0 Then
                    Try
                        enumerator = dtTimeEntry.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim timeEntryRow As DataRow = CType(enumerator.Current, DataRow)
                            iTimeEntry = New TimeEntryData()
                            ' TEID must hold a Guid. Any other value throws and ends the list
                            ' through the outer handler.
                            iTimeEntry.TEID = CType(timeEntryRow.Item("TEID"), Guid)
                            iTimeEntry.EmployeeID = timeEntryRow.Item("EmployeeID").ToString
                            iTimeEntry.ProjectID = timeEntryRow.Item("ProjectID").ToString
                            iTimeEntry.ActivityID = timeEntryRow.Item("ActivityID").ToString
                            Decimal.TryParse(timeEntryRow.Item("TEHours").ToString, iTimeEntry.TEHours)
                            iTimeEntry.TEDescription = timeEntryRow.Item("TEDescription").ToString
                            Date.TryParse(timeEntryRow.Item("TEDate").ToString, iTimeEntry.TEDate)
                            ' SpecifyKind relabels the parsed date as UTC without moving its clock
                            ' value, so the date the client reads is the stored date.
                            iTimeEntry.TEDate = DateTime.SpecifyKind(iTimeEntry.TEDate, DateTimeKind.Utc)
                            iTimeEntry.TEBill = CType(timeEntryRow.Item("TEBill"), Boolean)
                            iTimeEntry.TEOT = CType(timeEntryRow.Item("TEOT"), Boolean)
                            ' TEPosted becomes IsApproved. SaveTimeEntryData treats a stored value
                            ' of -1 as approved.
                            Integer.TryParse(timeEntryRow.Item("TEPosted").ToString, iTimeEntry.IsApproved)
                            iTimeEntry.TEBillStatus = timeEntryRow.Item("TEBillStatus").ToString
                            Integer.TryParse(timeEntryRow.Item("ApprovalStatus").ToString, iTimeEntry.TEApprovalStatus)
                            iTimeEntry.TEMemo = clsGlobalProc.CRTF2Text(timeEntryRow.Item("TEMemo").ToString)
                            Integer.TryParse(timeEntryRow.Item("HasLinkedFiles").ToString, iTimeEntry.HasLinkedFiles)
                            iTimeEntry.TEApprovedBy = timeEntryRow.Item("ApprovedBy").ToString
                            Decimal.TryParse(timeEntryRow.Item("aHours").ToString, iTimeEntry.AHours)
                            ' TransactionID is read only for version 16 or later. For older
                            ' versions the column is not touched, so its absence there does no
                            ' harm.
                            If iWebsuiteVersion >= 16 AndAlso IsDBNull(timeEntryRow.Item("TransactionID")) = False Then
                                iTimeEntry.TransactionID = CType(timeEntryRow.Item("TransactionID"), Guid)
                            End If

                            ' Start and stop times are nullable. A DBNull column leaves the
                            ' property unset instead of 0, which lets clients tell a missing time
                            ' from midnight.
                            If IsDBNull(timeEntryRow.Item("StartTime")) = False Then
                                iTimeEntry.StartTime = New System.Nullable(Of Integer)(CType(timeEntryRow.Item("StartTime"), Integer))
                            End If
                            If IsDBNull(timeEntryRow.Item("StopTime")) = False Then
                                iTimeEntry.StopTime = New System.Nullable(Of Integer)(CType(timeEntryRow.Item("StopTime"), Integer))

                            End If
                            lstTimeEntry.Add(iTimeEntry)
                        End While
                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstTimeEntry(0).Message = "Collection Retrieved Successfully"
                Else
                    iTimeEntry = New TimeEntryData()
                    ' The placeholder item gets today's date marked as UTC, so it still carries a
                    ' valid date.
                    iTimeEntry.TEDate = DateTime.SpecifyKind(Now.Date(), DateTimeKind.Utc)
                    iTimeEntry.Message = "No Records Found"
                    lstTimeEntry.Add(iTimeEntry)
                End If
            Else
                iTimeEntry = New TimeEntryData()
                iTimeEntry.Message = strParamAuthenticationFailureMessage
                lstTimeEntry.Add(iTimeEntry)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstTimeEntry

    End Function

    ''' <summary>
    ''' Lists expense-log entries for an employee since pLastUpdated. It follows the same version,
    ''' paging and message rules as GetTimeEntry.
    ''' </summary>
    Public Function GetExpenseLog(pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ExpenseLogData) Implements IBQOService.GetExpenseLog
        Dim lstExpenseLog As New List(Of ExpenseLogData)
        Dim iExpenseLog As ExpenseLogData
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False Then
                Dim dtExpenseLog As New DataTable
                Dim sErrMsg As String = String.Empty
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)

                Dim iWebsuiteVersion As Integer = 15
                iWebsuiteVersion = ff_getWebSuiteVersion(cnGlobal)
                dtExpenseLog = ExpenseLog.GetExpenseLog(cnGlobal, pEmployeeID, pLastUpdated, pWhereClause, iWebsuiteVersion)

                Dim enumerator As IEnumerator

                If dtExpenseLog IsNot Nothing AndAlso dtExpenseLog.Rows.Count > 0 Then
                    Try
                        enumerator = dtExpenseLog.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim expenseLogRow As DataRow = CType(enumerator.Current, DataRow)
                            iExpenseLog = New ExpenseLogData()
                            iExpenseLog.ELID = CType(expenseLogRow.Item("ELID"), Guid)
                            Date.TryParse(expenseLogRow.Item("ELDate").ToString, iExpenseLog.ELDate)
                            ' As with TEDate, only the DateTimeKind changes, not the clock value.
                            iExpenseLog.ELDate = DateTime.SpecifyKind(iExpenseLog.ELDate, DateTimeKind.Utc)
                            iExpenseLog.EmployeeID = expenseLogRow.Item("EmployeeID").ToString
                            iExpenseLog.ProjectID = expenseLogRow.Item("ProjectID").ToString
                            iExpenseLog.ExpID = expenseLogRow.Item("ExpID").ToString
                            Decimal.TryParse(expenseLogRow.Item("ELUnits").ToString, iExpenseLog.ELUnits)
                            Decimal.TryParse(expenseLogRow.Item("ELCost").ToString, iExpenseLog.ELCost)
                            Decimal.TryParse(expenseLogRow.Item("ELCostAmt").ToString, iExpenseLog.ELCostAmt)
                            Decimal.TryParse(expenseLogRow.Item("ELMarkup").ToString, iExpenseLog.ELMarkup)
                            Decimal.TryParse(expenseLogRow.Item("ELChgAmt").ToString, iExpenseLog.ELChgAmt)
                            iExpenseLog.ELDescription = expenseLogRow.Item("ELDescription").ToString
                            ' Billable and reimbursable flags are integers in the table, and any
                            ' non-zero value maps to True.
                            iExpenseLog.ELBillable = CType(expenseLogRow.Item("ELbillable"), Integer) <> 0
                            Integer.TryParse(expenseLogRow.Item("ELPosted").ToString, iExpenseLog.IsApproved)
                            iExpenseLog.ELBillStatus = expenseLogRow.Item("ELBilled").ToString
                            Integer.TryParse(expenseLogRow.Item("ApprovalStatus").ToString, iExpenseLog.ELApprovalStatus)
                            iExpenseLog.ELMemo = clsGlobalProc.CRTF2Text(expenseLogRow.Item("ELMemo").ToString)
                            Integer.TryParse(expenseLogRow.Item("HasLinkedFiles").ToString, iExpenseLog.HasLinkedFiles)
                            iExpenseLog.ELApprovedBy = expenseLogRow.Item("ApprovedBy").ToString
                            iExpenseLog.ELReimbursable = CType(expenseLogRow.Item("Reimbursable"), Integer) <> 0
                            ' TransactionID exists from version 16 on and is read only when not
                            ' DBNull.
                            If iWebsuiteVersion >= 16 AndAlso IsDBNull(expenseLogRow.Item("TransactionID")) = False Then
                                iExpenseLog.TransactionID = CType(expenseLogRow.Item("TransactionID"), Guid)
                            End If
                            lstExpenseLog.Add(iExpenseLog)
                        End While
                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstExpenseLog(0).Message = "Collection Retrieved Successfully"
                Else
                    iExpenseLog = New ExpenseLogData()
                    iExpenseLog.Message = "No Records Found"
                    ' The no-records placeholder carries today's date as UTC.
                    iExpenseLog.ELDate = DateTime.SpecifyKind(Now.Date(), DateTimeKind.Utc)
                    lstExpenseLog.Add(iExpenseLog)
                End If
            Else
                iExpenseLog = New ExpenseLogData()
                iExpenseLog.Message = strParamAuthenticationFailureMessage
                lstExpenseLog.Add(iExpenseLog)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstExpenseLog

    End Function

    ''' <summary>
    ''' Applies a batch of time-entry deletes, inserts and updates in list order. Each processed
    ''' item adds one ReturnStatus whose ID is the entry's TEID. Main-level security for module 8
    ''' must allow time entry, otherwise the whole batch is refused with one empty-ID status. A
    ''' single TimeEntry object is reused for every item, so any property an item needs must be set
    ''' before its insert or update.
    ''' </summary>
    Public Function SaveTimeEntryData(pTokenID As String, pEmployeeID As String, pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus) Implements IBQOService.SaveTimeEntryData
        Dim lstStatus As New List(Of ReturnStatus)
        Try
            ' A Nothing list fails this check the same way as a blank token or employee ID.
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso pTimeEntryList IsNot Nothing Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim cmd As New SqlClient.SqlCommand
                ' The value 12 is replaced by the database's version before the TimeEntry object
                ' is built. Version thresholds 12 and 16 below decide which account fields are
                ' filled.
                Dim iCurrentVersion As Integer = 12
                Dim isSecurityOn As Boolean

                'Check user security
                Dim pTESecurity, pMainSecurity As String
                ' These defaults apply when security is off: saving is allowed, and so is posting
                ' into prior periods. They also apply when the time-entry security string comes
                ' back empty.
                Dim teSecurityOn As Boolean = True
                Dim mainSecurityOn As Boolean = True
                Dim pInsertOverPrior As Boolean = True
                ' GetMainSecurityArray also sets isSecurityOn. The main-level element is tested
                ' only when security is on, so with security off mainSecurityOn stays True.
                pMainSecurity = GetMainSecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
                If isSecurityOn Then
                    mainSecurityOn = clsGlobalProc.gf_GetSecurityElement(pMainSecurity, 8, 100)
                End If

                'If time entry module is turned on then check 
                If mainSecurityOn Then
                    ' The time-entry string is used only when it is non-empty. Otherwise the True
                    ' defaults above decide the approved-entry check and
                    ' AllowTimeEntryOverPriorPastDate.
                    pTESecurity = GetTESecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
                    If pTESecurity.Length > 0 Then
                        teSecurityOn = clsGlobalProc.gf_GetSecurityElement(pTESecurity, 16, 40)  ' Not allow to savw entries
                        pInsertOverPrior = clsGlobalProc.gf_GetSecurityElement(pTESecurity, 12, 40)  ' Allow entries into the past with in prior of security index record
                    End If

                    ' The version, the minimum time increment (default "0.25" hours, converted to
                    ' the local decimal format), the billable-hours-only flag and the prior-date
                    ' permission are set once. They then apply to every item in the batch.
                    iCurrentVersion = ff_getWebSuiteVersion(cnGlobal)
                    Dim timeEntry As New BQWCFAPIClass.BQTimeEntry.TimeEntry(cnGlobal, BQWCFAPIClass.BQTimeEntry.DataBaseType.SqlClient, iCurrentVersion)
                    timeEntry.MinimumTimeIncrement = CDbl(clsGlobalProc.gf_ConvertUSNumToGlobalDecimal(clsGlobalProc.GetSettings("FRMTIMECARD_TIMEINCR", "0.25", cnGlobal)))
                    timeEntry.ApplyTimeIncrToBHrsOnly = CBool(clsGlobalProc.GetSettings("FRMTIMECARD_B_HOURS_ONLY", "0", cnGlobal))
                    timeEntry.AllowTimeEntryOverPriorPastDate = pInsertOverPrior
                    Dim strmessage As String = String.Empty
                    For index As Integer = 0 To pTimeEntryList.Count - 1
                        ' Deletion takes precedence: an item flagged ToBeDeleted is deleted by
                        ' TEID whatever its other fields hold, and its status is TimeEntry's
                        ' ReturnMessage.
                        If pTimeEntryList.Item(index).ToBeDeleted Then
                            timeEntry.TEID = pTimeEntryList.Item(index).TEID.ToString
                            timeEntry.DeleteTimeEntry()
                            Dim newReturnStatus As New ReturnStatus
                            newReturnStatus.ID = pTimeEntryList.Item(index).TEID
                            newReturnStatus.Message = timeEntry.ReturnMessage
                            lstStatus.Add(newReturnStatus)
                        ElseIf pTimeEntryList.Item(index).TEID.ToString <> "" AndAlso pTimeEntryList.Item(index).TEID.ToString <> "00000000-0000-0000-0000-000000000000" Then
                            'Check whether it is existing TimeEntry
                            If clsGlobalProc.ExecuteQueryScalar("SELECT Count(*) FROM TimeEntry " & "WHERE (TEID = '" & pTimeEntryList.Item(index).TEID.ToString & "');", cnGlobal) = "0" Then
                                ' No row with this TEID exists yet, so the client-chosen TEID
                                ' becomes the new entry's key. An item whose TEID is the empty
                                ' GUID and is not flagged for deletion matches neither branch and
                                ' gets no status.
                                timeEntry.TEID = pTimeEntryList.Item(index).TEID.ToString
                                timeEntry.EmployeeID = pTimeEntryList.Item(index).EmployeeID
                                timeEntry.ProjectID = pTimeEntryList.Item(index).ProjectID
                                timeEntry.ActivityID = pTimeEntryList.Item(index).ActivityID
                                timeEntry.Description = pTimeEntryList.Item(index).TEDescription
                                timeEntry.TEHours = Convert.ToDouble(pTimeEntryList.Item(index).TEHours)
                                timeEntry.aHours = Convert.ToDouble(pTimeEntryList.Item(index).AHours)
                                ' fp_ConvertToSourceDate snaps the client time to a whole day.
                                ' Times after 12:59 move to midnight of the next day, and earlier
                                ' times move to midnight of the same day.
                                timeEntry.TEDate = fp_ConvertToSourceDate(pTimeEntryList.Item(index).TEDate)
                                ' CInt(True) is -1 and CInt(False) is 0 in Visual Basic, so
                                ' Billable receives -1 for a billable entry.
                                timeEntry.Billable = CInt(pTimeEntryList.Item(index).TEBill)
                                timeEntry.IsOverTime = pTimeEntryList.Item(index).TEOT

                                timeEntry.ShowMemoOnInvoice = True
                                timeEntry.ShowMemoOnJournal = False
                                ' The employee, project and activity rows are loaded into the
                                ' TimeEntry object so InsertTimeEntry can use their rates and
                                ' settings. Quotes in the IDs are doubled for the SQL literals.
                                timeEntry.EmployeeTable = timeEntry.GetDataTable(cnGlobal, "SELECT Employee.* FROM Employee WHERE Employee.EmployeeID='" & Replace(timeEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
                                timeEntry.ProjectTable = timeEntry.GetDataTable(cnGlobal, "SELECT Project.* FROM Project WHERE Project.ProjectID='" & Replace(timeEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
                                timeEntry.ActivityTable = timeEntry.GetDataTable(cnGlobal, "SELECT Activity.* FROM Activity WHERE Activity.ActivityID='" & Replace(timeEntry.ActivityID, "'", "''") & "'", 0, 0, 0, True)

                                ' From version 13 the activity supplies the income and expense
                                ' accounts. From version 16 a project account that is not null
                                ' overrides it. For example, at version 16 an activity account A
                                ' and a project account P give P, while at version 13 the result
                                ' is A.
                                If iCurrentVersion > 12 Then
                                    If Not timeEntry.ActivityTable Is Nothing AndAlso timeEntry.ActivityTable.Rows.Count > 0 Then
                                        timeEntry.IncomeAccountID = timeEntry.ActivityTable.Rows(0)("IncomeAccountID") & ""
                                        timeEntry.ExpenseAccountID = timeEntry.ActivityTable.Rows(0)("ExpenseAccountID") & ""
                                    End If
                                End If

                                If iCurrentVersion >= 16 Then
                                    If Not timeEntry.ProjectTable Is Nothing AndAlso timeEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(timeEntry.ProjectTable.Rows(0)("IncomeAccountID")) = False Then
                                        timeEntry.IncomeAccountID = timeEntry.ProjectTable.Rows(0)("IncomeAccountID") & ""
                                    End If
                                    If Not timeEntry.ProjectTable Is Nothing AndAlso timeEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(timeEntry.ProjectTable.Rows(0)("ExpenseAccountID")) = False Then
                                        timeEntry.ExpenseAccountID = timeEntry.ProjectTable.Rows(0)("ExpenseAccountID") & ""
                                    End If
                                End If

                                ' TEApprovalStatus is copied as text and parsed. Text that does
                                ' not parse leaves ApprovalStatus at 0.
                                Integer.TryParse(pTimeEntryList.Item(index).TEApprovalStatus.ToString, timeEntry.ApprovalStatus)
                                ' A Nothing memo is stored as an empty string.
                                timeEntry.Memo = If(pTimeEntryList.Item(index).TEMemo Is Nothing, "", pTimeEntryList.Item(index).TEMemo)
                                timeEntry.TEStartTime = pTimeEntryList.Item(index).StartTime
                                timeEntry.TEStopTime = pTimeEntryList.Item(index).StopTime
                                Dim isInserted As Boolean = timeEntry.InsertTimeEntry()
                                Dim newReturnStatus As New ReturnStatus
                                newReturnStatus.ID = pTimeEntryList.Item(index).TEID
                                If isInserted Then
                                    newReturnStatus.Message = "Inserted Successfully"
                                Else
                                    newReturnStatus.Message = timeEntry.ReturnMessage
                                End If
                                lstStatus.Add(newReturnStatus)
                            Else 'Update Time Entry
                                ' GetTimeEntryDetails loads the stored entry into the object. The
                                ' checks below use its BillStatus and IsApproved, and the stored
                                ' activity, project and actual hours are captured before the
                                ' client values overwrite them.
                                timeEntry.TEID = pTimeEntryList.Item(index).TEID.ToString
                                timeEntry.GetTimeEntryDetails("")
                                Dim isApproved As Boolean = True
                                ' A stored BillStatus of "P", in any case, blocks the update.
                                If String.IsNullOrEmpty(timeEntry.BillStatus) = False AndAlso timeEntry.BillStatus.ToUpper().Equals("P") Then
                                    strmessage = "A billed time entry cannot be updated."
                                    isApproved = False
                                End If

                                ' An approved entry (IsApproved = -1) blocks the update only when
                                ' teSecurityOn is False. When both checks fail, this message
                                ' replaces the billed one.
                                If teSecurityOn = False AndAlso String.IsNullOrEmpty(CStr(timeEntry.IsApproved)) = False AndAlso timeEntry.IsApproved.Equals(-1) Then
                                    strmessage = " Approved time entry cannot be updated."
                                    isApproved = False
                                End If
                                ' The stored actual hours are kept for UpdateTimeEntry. The stored
                                ' activity and project tell whether accounts and taxes must be
                                ' reloaded below.
                                Dim curAHours As Double = timeEntry.aHours
                                Dim curActivityID As String = timeEntry.ActivityID
                                Dim curProjectID As String = timeEntry.ProjectID
                                Dim isUpdated As Boolean = False
                                If isApproved Then
                                    timeEntry.EmployeeID = pTimeEntryList.Item(index).EmployeeID
                                    timeEntry.ProjectID = pTimeEntryList.Item(index).ProjectID
                                    timeEntry.ActivityID = pTimeEntryList.Item(index).ActivityID
                                    timeEntry.Description = pTimeEntryList.Item(index).TEDescription
                                    timeEntry.TEHours = Convert.ToDouble(pTimeEntryList.Item(index).TEHours)
                                    timeEntry.aHours = Convert.ToDouble(pTimeEntryList.Item(index).AHours)
                                    timeEntry.TEDate = fp_ConvertToSourceDate(pTimeEntryList.Item(index).TEDate)
                                    timeEntry.Billable = CInt(pTimeEntryList.Item(index).TEBill)
                                    timeEntry.IsOverTime = pTimeEntryList.Item(index).TEOT

                                    timeEntry.EmployeeTable = timeEntry.GetDataTable(cnGlobal, "SELECT Employee.* FROM Employee WHERE Employee.EmployeeID='" & Replace(timeEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
                                    timeEntry.ProjectTable = timeEntry.GetDataTable(cnGlobal, "SELECT Project.* FROM Project WHERE Project.ProjectID='" & Replace(timeEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
                                    timeEntry.ActivityTable = timeEntry.GetDataTable(cnGlobal, "SELECT Activity.* FROM Activity WHERE Activity.ActivityID='" & Replace(timeEntry.ActivityID, "'", "''") & "'", 0, 0, 0, True)

                                    If iCurrentVersion > 12 Then
                                        ' Accounts, tax rates and the Other fields are reloaded
                                        ' from the activity only when the activity changed.
                                        ' Otherwise the values loaded by GetTimeEntryDetails stay.
                                        ' A DBNull tax becomes 0 and a DBNull Other field becomes
                                        ' "".
                                        If pTimeEntryList.Item(index).ActivityID <> curActivityID AndAlso Not timeEntry.ActivityTable Is Nothing AndAlso timeEntry.ActivityTable.Rows.Count > 0 Then
                                            timeEntry.IncomeAccountID = timeEntry.ActivityTable.Rows(0)("IncomeAccountID") & ""
                                            timeEntry.ExpenseAccountID = timeEntry.ActivityTable.Rows(0)("ExpenseAccountID") & ""
                                            If IsDBNull(timeEntry.ActivityTable.Rows(0)("Tax1_Rate")) = False Then timeEntry.Tax1 = timeEntry.ActivityTable.Rows(0)("Tax1_Rate") Else timeEntry.Tax1 = 0
                                            If IsDBNull(timeEntry.ActivityTable.Rows(0)("Tax2_Rate")) = False Then timeEntry.Tax2 = timeEntry.ActivityTable.Rows(0)("Tax2_Rate") Else timeEntry.Tax2 = 0
                                            If IsDBNull(timeEntry.ActivityTable.Rows(0)("Tax3_Rate")) = False Then timeEntry.Tax3 = timeEntry.ActivityTable.Rows(0)("Tax3_Rate") Else timeEntry.Tax3 = 0
                                            If IsDBNull(timeEntry.ActivityTable.Rows(0)("Other1")) = False Then timeEntry.Other1 = timeEntry.ActivityTable.Rows(0)("Other1") Else timeEntry.Other1 = ""
                                            If IsDBNull(timeEntry.ActivityTable.Rows(0)("Other2")) = False Then timeEntry.Other2 = timeEntry.ActivityTable.Rows(0)("Other2") Else timeEntry.Other2 = ""
                                            If IsDBNull(timeEntry.ActivityTable.Rows(0)("Other3")) = False Then timeEntry.Other3 = timeEntry.ActivityTable.Rows(0)("Other3") Else timeEntry.Other3 = ""
                                        End If
                                    End If

                                    If iCurrentVersion >= 16 Then
                                        ' At version 16 and later, a change of either activity or
                                        ' project reloads the project's non-null accounts over the
                                        ' activity's.
                                        If pTimeEntryList.Item(index).ActivityID <> curActivityID Or pTimeEntryList.Item(index).ProjectID <> curProjectID Then
                                            If Not timeEntry.ProjectTable Is Nothing AndAlso timeEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(timeEntry.ProjectTable.Rows(0)("IncomeAccountID")) = False Then
                                                timeEntry.IncomeAccountID = timeEntry.ProjectTable.Rows(0)("IncomeAccountID") & ""
                                            End If
                                            If Not timeEntry.ProjectTable Is Nothing AndAlso timeEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(timeEntry.ProjectTable.Rows(0)("ExpenseAccountID")) = False Then
                                                timeEntry.ExpenseAccountID = timeEntry.ProjectTable.Rows(0)("ExpenseAccountID") & ""
                                            End If
                                        End If
                                    End If
                                    Integer.TryParse(pTimeEntryList.Item(index).TEApprovalStatus.ToString, timeEntry.ApprovalStatus)
                                    Dim newMemo As String = ""
                                    ' The stored memo is converted to plain text and compared with
                                    ' the incoming text, also after CR is turned into LF. The memo
                                    ' is replaced only when both comparisons differ, so an
                                    ' unchanged "a" CR "b" against "a" LF "b" keeps the stored
                                    ' memo.
                                    newMemo = clsGlobalProc.CRTF2Text(timeEntry.Memo)
                                    If Not newMemo = pTimeEntryList.Item(index).TEMemo AndAlso Not newMemo.Replace(vbCr, vbLf) = pTimeEntryList.Item(index).TEMemo Then
                                        timeEntry.Memo = pTimeEntryList.Item(index).TEMemo
                                    End If
                                    ' UpdateTimeEntry receives the actual hours stored before this
                                    ' update.
                                    isUpdated = timeEntry.UpdateTimeEntry(curAHours)
                                End If
                                Dim newReturnStatus As New ReturnStatus
                                newReturnStatus.ID = pTimeEntryList.Item(index).TEID
                                ' The status reports success only when the entry was allowed and
                                ' updated. Otherwise it shows the block message, or TimeEntry's
                                ' ReturnMessage when the update itself failed.
                                If isApproved And isUpdated Then
                                    newReturnStatus.Message = "Updated Successfully"
                                ElseIf strmessage.Equals(String.Empty) = False Then
                                    newReturnStatus.Message = strmessage
                                    ' The message is cleared after use, because strmessage is
                                    ' shared across the loop and a blocked item must not pass its
                                    ' text to the next one.
                                    strmessage = String.Empty
                                Else
                                    newReturnStatus.Message = timeEntry.ReturnMessage
                                End If
                                lstStatus.Add(newReturnStatus)
                            End If
                        End If
                    Next
                Else
                    ' When main-level security refuses module 8, the batch is not touched and this
                    ' single status is the whole reply.
                    Dim newReturnStatus As New ReturnStatus
                    newReturnStatus.ID = Guid.Empty
                    newReturnStatus.Message = "You do not have security at main level to save time entry"
                    lstStatus.Add(newReturnStatus)
                End If
            Else
                Dim newReturnStatus As New ReturnStatus
                newReturnStatus.ID = Guid.Empty
                newReturnStatus.Message = strParamAuthenticationFailureMessage
                lstStatus.Add(newReturnStatus)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstStatus

    End Function


    ''' <summary>
    ''' Applies a batch of expense-log deletes, inserts and updates in list order, with one
    ''' ReturnStatus per processed item. It follows the same pattern as SaveTimeEntryData but for
    ''' module 10, and it also carries unit cost, markup and reimbursable data. One ExpenseEntry
    ''' object is reused for every item.
    ''' </summary>
    Public Function SaveExpenseEntryData(pTokenID As String, pEmployeeID As String, pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus) Implements IBQOService.SaveExpenseEntryData
        Dim lstStatus As New List(Of ReturnStatus)
        Dim newReturnStatus As ReturnStatus = Nothing
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso pExpenseEntryList IsNot Nothing Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim isSecurityOn As Boolean
                Dim pELSecurity As String
                Dim mainSecurityOn As Boolean = True
                Dim elSecurityOn As Boolean = True
                Dim pInsertOverPrior As Boolean = True
                Dim iCurrentVersion As Integer = 12
                Dim pMainSecurity As String
                ' Main-level security is checked for module 10 only when security is on. With it
                ' off, mainSecurityOn stays True.
                pMainSecurity = GetMainSecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
                If isSecurityOn Then
                    mainSecurityOn = clsGlobalProc.gf_GetSecurityElement(pMainSecurity, 10, 100)
                End If

                If mainSecurityOn Then
                    ' An empty expense-log security string leaves both defaults True, so saving
                    ' and posting into prior periods are allowed.
                    pELSecurity = GetELSecurityArray(cnGlobal, pEmployeeID, isSecurityOn)
                    If pELSecurity.Length > 0 Then
                        elSecurityOn = clsGlobalProc.gf_GetSecurityElement(pELSecurity, 15, 40) 'Not allow to save entries
                        pInsertOverPrior = clsGlobalProc.gf_GetSecurityElement(pELSecurity, 14, 40)  ' Allow entries into the past with in prior of security index record
                    End If

                    iCurrentVersion = ff_getWebSuiteVersion(cnGlobal)
                    ' The prior-date permission is set once for the whole batch.
                    Dim expenseEntry As New BQWCFAPIClass.BQExpenseLog.ExpenseEntry(cnGlobal, BQWCFAPIClass.BQExpenseLog.DataBaseType.SqlClient, iCurrentVersion)
                    Dim strMessage As String = String.Empty

                    expenseEntry.AllowExpenseEntryOverPriorPastDate = pInsertOverPrior
                    For index As Integer = 0 To pExpenseEntryList.Count - 1
                        ' A flagged item is deleted by ELID, with gsUserID set so the delete runs
                        ' as the requesting employee.
                        If pExpenseEntryList(index).ToBeDeleted Then
                            expenseEntry.ELID = pExpenseEntryList(index).ELID.ToString
                            expenseEntry.gsUserID = pEmployeeID
                            expenseEntry.DeleteExpenseEntry()
                            newReturnStatus = New ReturnStatus
                            newReturnStatus.ID = pExpenseEntryList(index).ELID
                            newReturnStatus.Message = expenseEntry.ReturnMessage
                            lstStatus.Add(newReturnStatus)
                        ElseIf pExpenseEntryList(index).ELID.ToString <> "" AndAlso pExpenseEntryList(index).ELID.ToString <> "00000000-0000-0000-0000-000000000000" Then
                            'Check whether it is existing ExpenseEntry
                            If clsGlobalProc.ExecuteQueryScalar("SELECT Count(*) FROM ExpenseLog " & " WHERE (ELID=  '" & pExpenseEntryList(index).ELID.ToString & "');", cnGlobal) = "0" Then
                                ' No ExpenseLog row has this ELID yet, so the item is inserted
                                ' under the client's ELID. Items with the empty GUID that are not
                                ' flagged for deletion get no status.
                                expenseEntry.ELID = pExpenseEntryList(index).ELID.ToString
                                expenseEntry.EmployeeID = pExpenseEntryList(index).EmployeeID
                                expenseEntry.ProjectID = pExpenseEntryList(index).ProjectID
                                expenseEntry.ExpenseID = pExpenseEntryList(index).ExpID
                                expenseEntry.Description = pExpenseEntryList(index).ELDescription
                                expenseEntry.ELDate = pExpenseEntryList(index).ELDate
                                ' Only the snapped date from fp_ConvertToSourceDate is kept,
                                ' because it overwrites the raw date set on the line above.
                                expenseEntry.ELDate = fp_ConvertToSourceDate(pExpenseEntryList(index).ELDate)
                                Decimal.TryParse(pExpenseEntryList(index).ELUnits.ToString, expenseEntry.Units)
                                Dim dclELCostAmt As Decimal = Nothing
                                Dim dclELCost As Decimal = Nothing
                                Dim dclUnit As Decimal = Nothing
                                dclUnit = expenseEntry.Units
                                ' The unit cost is the total divided by the units, and zero units
                                ' count as 1. A total of 30 for 3 units gives 10. A total of 30
                                ' for 0 units gives 30. A total of 0 or less leaves the cost at 0.
                                If dclUnit = 0 Then dclUnit = 1
                                Decimal.TryParse(pExpenseEntryList(index).ELCostAmt.ToString, dclELCostAmt)
                                If dclELCostAmt > 0 AndAlso dclUnit > 0 Then dclELCost = dclELCostAmt / dclUnit
                                expenseEntry.ELCost = Convert.ToDouble(dclELCost)
                                Decimal.TryParse(pExpenseEntryList(index).ELMarkup.ToString, expenseEntry.Markup)
                                expenseEntry.Billable = CInt(pExpenseEntryList(index).ELBillable)

                                expenseEntry.ShowMemoOnInvoice = True
                                expenseEntry.ShowMemoOnJournal = False
                                expenseEntry.EmployeeTable = expenseEntry.GetDataTable(cnGlobal, "SELECT Employee.* FROM Employee WHERE Employee.EmployeeID='" & Replace(expenseEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
                                expenseEntry.ProjectTable = expenseEntry.GetDataTable(cnGlobal, "SELECT Project.* FROM Project WHERE Project.ProjectID='" & Replace(expenseEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
                                expenseEntry.ExpenseTable = expenseEntry.GetDataTable(cnGlobal, "SELECT Expense.* FROM Expense WHERE Expense.ExpID='" & Replace(expenseEntry.ExpenseID, "'", "''") & "'", 0, 0, 0, True)

                                ' Account IDs come from the expense item from version 13 on. From
                                ' version 16 the project's non-null accounts override them, as for
                                ' time entries.
                                If iCurrentVersion > 12 Then
                                    If Not expenseEntry.ExpenseTable Is Nothing AndAlso expenseEntry.ExpenseTable.Rows.Count > 0 Then
                                        expenseEntry.IncomeAccountID = expenseEntry.ExpenseTable.Rows(0)("IncomeAccountID") & ""
                                        expenseEntry.ExpenseAccountID = expenseEntry.ExpenseTable.Rows(0)("ExpenseAccountID") & ""
                                    End If
                                End If
                                If iCurrentVersion >= 16 Then
                                    If Not expenseEntry.ProjectTable Is Nothing AndAlso expenseEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(expenseEntry.ProjectTable.Rows(0)("IncomeAccountID")) = False Then
                                        expenseEntry.IncomeAccountID = expenseEntry.ProjectTable.Rows(0)("IncomeAccountID") & ""
                                    End If
                                    If Not expenseEntry.ProjectTable Is Nothing AndAlso expenseEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(expenseEntry.ProjectTable.Rows(0)("ExpenseAccountID")) = False Then
                                        expenseEntry.ExpenseAccountID = expenseEntry.ProjectTable.Rows(0)("ExpenseAccountID") & ""
                                    End If
                                End If

                                ' A markup of 0 from the client is replaced by the expense item's
                                ' ExpMarkup when that is present and greater than 0. A client
                                ' markup other than 0 is kept.
                                If expenseEntry.Markup = 0 AndAlso Not expenseEntry.ExpenseTable Is Nothing AndAlso expenseEntry.ExpenseTable.Rows.Count > 0 Then
                                    If IsDBNull(expenseEntry.ExpenseTable.Rows(0)("ExpMarkup")) = False AndAlso expenseEntry.ExpenseTable.Rows(0)("ExpMarkup") > 0 Then
                                        expenseEntry.Markup = expenseEntry.ExpenseTable.Rows(0)("ExpMarkup")
                                    End If
                                End If
                                Integer.TryParse(pExpenseEntryList(index).ELApprovalStatus.ToString, expenseEntry.ApprovalStatus)
                                expenseEntry.Memo = If(pExpenseEntryList(index).ELMemo Is Nothing, "", pExpenseEntryList(index).ELMemo)
                                expenseEntry.Reimbursable = CInt(pExpenseEntryList(index).ELReimbursable)
                                expenseEntry.gsUserID = pEmployeeID
                                ' Success reports "Inserted Successfully". Failure reports
                                ' ExpenseEntry's ReturnMessage.
                                Dim isInserted As Boolean = expenseEntry.InsertExpenseLog()
                                newReturnStatus = New ReturnStatus
                                newReturnStatus.ID = pExpenseEntryList(index).ELID
                                If isInserted Then newReturnStatus.Message = "Inserted Successfully" Else newReturnStatus.Message = expenseEntry.ReturnMessage
                                lstStatus.Add(newReturnStatus)
                            Else 'Update Expense Entry
                                ' The stored entry is loaded first. Its billed status decides
                                ' whether the update may run, and its expense and project IDs
                                ' decide whether accounts are reloaded.
                                expenseEntry.ELID = pExpenseEntryList(index).ELID.ToString
                                expenseEntry.GetExpenseEntryDetails("")
                                Dim isApproved As Boolean = True
                                ' Only a billed status of "P" blocks an expense update. Unlike
                                ' time entries, there is no approved-entry check here.
                                If String.IsNullOrEmpty(expenseEntry.ELBilled) = False AndAlso expenseEntry.ELBilled.ToUpper().Equals("P") Then
                                    strMessage = "A billed expense entry cannot be updated."
                                    isApproved = False
                                End If
                                Dim isUpdated As Boolean = False
                                Dim curExpenseID As String = expenseEntry.ExpenseID
                                Dim curProjectID As String = expenseEntry.ProjectID
                                If isApproved Then
                                    expenseEntry.EmployeeID = pExpenseEntryList(index).EmployeeID
                                    expenseEntry.ProjectID = pExpenseEntryList(index).ProjectID
                                    expenseEntry.ExpenseID = pExpenseEntryList(index).ExpID
                                    expenseEntry.Description = pExpenseEntryList(index).ELDescription
                                    expenseEntry.ELDate = fp_ConvertToSourceDate(pExpenseEntryList(index).ELDate)
                                    Decimal.TryParse(pExpenseEntryList(index).ELUnits.ToString, expenseEntry.Units)
                                    Dim dclELCostAmt As Decimal = Nothing
                                    Dim dclELCost As Decimal = Nothing
                                    Dim dclUnit As Decimal = Nothing
                                    dclUnit = expenseEntry.Units
                                    If dclUnit = 0 Then dclUnit = 1
                                    Decimal.TryParse(pExpenseEntryList(index).ELCostAmt.ToString, dclELCostAmt)
                                    If dclELCostAmt > 0 AndAlso dclUnit > 0 Then dclELCost = dclELCostAmt / dclUnit
                                    expenseEntry.ELCost = Convert.ToDouble(dclELCost)
                                    ' The update path does not set Markup, so the object keeps
                                    ' whatever markup it already holds.
                                    expenseEntry.Billable = CInt(pExpenseEntryList(index).ELBillable)

                                    expenseEntry.EmployeeTable = expenseEntry.GetDataTable(cnGlobal, "Select Employee.* from Employee WHERE Employee.EmployeeID='" & Replace(expenseEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
                                    expenseEntry.ProjectTable = expenseEntry.GetDataTable(cnGlobal, "Select Project.* from Project WHERE Project.ProjectID='" & Replace(expenseEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
                                    expenseEntry.ExpenseTable = expenseEntry.GetDataTable(cnGlobal, "Select Expense.* from Expense WHERE Expense.ExpID='" & Replace(expenseEntry.ExpenseID, "'", "''") & "'", 0, 0, 0, True)

                                    If iCurrentVersion > 12 Then
                                        ' Accounts are reloaded from the expense item only when
                                        ' the item changed. At version 16 and later, a change of
                                        ' item or project also loads the project's non-null
                                        ' accounts.
                                        If pExpenseEntryList(index).ExpID <> curExpenseID AndAlso Not expenseEntry.ExpenseTable Is Nothing AndAlso expenseEntry.ExpenseTable.Rows.Count > 0 Then
                                            expenseEntry.IncomeAccountID = expenseEntry.ExpenseTable.Rows(0)("IncomeAccountID") & ""
                                            expenseEntry.ExpenseAccountID = expenseEntry.ExpenseTable.Rows(0)("ExpenseAccountID") & ""
                                        End If
                                    End If

                                    If iCurrentVersion >= 16 Then
                                        If pExpenseEntryList(index).ExpID <> curExpenseID Or pExpenseEntryList(index).ProjectID <> curProjectID Then
                                            If Not expenseEntry.ProjectTable Is Nothing AndAlso expenseEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(expenseEntry.ProjectTable.Rows(0)("IncomeAccountID")) = False Then
                                                expenseEntry.IncomeAccountID = expenseEntry.ProjectTable.Rows(0)("IncomeAccountID") & ""
                                            End If
                                            If Not expenseEntry.ProjectTable Is Nothing AndAlso expenseEntry.ProjectTable.Rows.Count > 0 AndAlso IsDBNull(expenseEntry.ProjectTable.Rows(0)("ExpenseAccountID")) = False Then
                                                expenseEntry.ExpenseAccountID = expenseEntry.ProjectTable.Rows(0)("ExpenseAccountID") & ""
                                            End If
                                        End If
                                    End If

                                    Integer.TryParse(pExpenseEntryList(index).ELApprovalStatus.ToString, expenseEntry.ApprovalStatus)
                                    Dim newMemo As String = ""
                                    newMemo = clsGlobalProc.CRTF2Text(expenseEntry.Memo)
                                    ' The memo is replaced only when the incoming text differs
                                    ' from the stored memo's plain text, both as stored and with
                                    ' CR turned into LF.
                                    If Not newMemo = pExpenseEntryList(index).ELMemo AndAlso Not newMemo.Replace(vbCr, vbLf) = pExpenseEntryList(index).ELMemo Then
                                        expenseEntry.Memo = pExpenseEntryList(index).ELMemo
                                    End If
                                    expenseEntry.Reimbursable = CInt(pExpenseEntryList(index).ELReimbursable)
                                    expenseEntry.gsUserID = pEmployeeID
                                    isUpdated = expenseEntry.UpdateExpenseEntry()
                                End If
                                newReturnStatus = New ReturnStatus
                                newReturnStatus.ID = pExpenseEntryList(index).ELID
                                If isApproved And isUpdated Then
                                    newReturnStatus.Message = "Updated Successfully"
                                ElseIf strMessage.Equals(String.Empty) = False Then
                                    newReturnStatus.Message = strMessage
                                    strMessage = String.Empty
                                Else
                                    newReturnStatus.Message = expenseEntry.ReturnMessage
                                End If
                                lstStatus.Add(newReturnStatus)
                            End If
                        End If
                    Next
                Else
                    ' When main-level security refuses module 10, this single empty-ID status is
                    ' the whole reply.
                    newReturnStatus = New ReturnStatus
                    newReturnStatus.ID = Guid.Empty
                    newReturnStatus.Message = "You do not have security at main level to save expense entry"
                    lstStatus.Add(newReturnStatus)
                End If
            Else
                newReturnStatus = New ReturnStatus
                newReturnStatus.ID = Guid.Empty
                newReturnStatus.Message = strParamAuthenticationFailureMessage
                lstStatus.Add(newReturnStatus)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstStatus
    End Function

    ''' <summary>
    ''' Creates a hosted account through the host web service with fixed user name and password
    ''' values. It returns the service's response text in Message and the datafile ID as the status
    ''' ID.
    ''' </summary>
    Public Function CreateNewAccount(pAccount As AccountData) As ReturnStatus Implements IBQOService.CreateNewAccount
        Dim newReturnStatus = New ReturnStatus
        Dim webServiceClient As New BQOHostWebServices.BQOHostWebServices()
        webServiceClient.Credentials = System.Net.CredentialCache.DefaultCredentials
        Dim strDatafileID As String = String.Empty
        Dim strBQUserName As String = "BQUserName"
        Dim strBQPassword As String = "BQPassword"
        Dim strResponse As String = String.Empty
        strResponse = webServiceClient.CreateNewAccount(String.Empty, pAccount.ActEmail, pAccount.ActFirstName, pAccount.ActLastName,
                                                        pAccount.ActCompanyName, pAccount.ActPhone, pAccount.ActCountry, pAccount.ActIndustry,
                                                        strBQUserName, strBQPassword, strDatafileID)
        newReturnStatus.Message = strResponse
        ' An empty datafile ID gives Guid.Empty. Any other value must be in GUID format, or New
        ' Guid throws, and this method has no handler for that.
        If String.IsNullOrEmpty(strDatafileID) Then
            newReturnStatus.ID = Guid.Empty
        Else
            newReturnStatus.ID = New Guid(strDatafileID)
        End If
        Return newReturnStatus
    End Function

    ''' <summary>
    ''' Creates a new SQL Server database named by the token's database field. On success it runs
    ''' NewCoreDataFileCleanUp against the configured template database and views. Message is
    ''' "SUCCESS", "FAILURE", the parameter failure text, a status-code message, or an exception
    ''' message.
    ''' </summary>
    Public Function CreateNewBQODatafile(pConnectionTokenID As String, pstrCurrentVersion As String) As ReturnStatus Implements IBQOService.CreateNewBQODatafile
        Dim newDataFileStatus = New ReturnStatus
        newDataFileStatus.ID = Guid.Empty
        newDataFileStatus.Message = "FAILURE"
        Try

            If IsEmptyOrNullOrWhiteSpace(pConnectionTokenID) = False AndAlso pstrCurrentVersion IsNot Nothing Then

                Dim strSQLDataServer As String = String.Empty
                Dim strSQLUserID As String = String.Empty
                Dim strSQLPWD As String = String.Empty
                Dim strDBInstanceID As String = String.Empty

                Dim aryToken() As String
                ' The token is split without URL-decoding, so its "|]" separators must already be
                ' plain text when it arrives.
                aryToken = pConnectionTokenID.Split(New String() {"|]"}, StringSplitOptions.None)

                strSQLDataServer = clsBRINOMEXEncryption.DecryptData(aryToken(0))
                strDBInstanceID = clsBRINOMEXEncryption.DecryptData(aryToken(1)) ' Will be used as newDBname
                strSQLUserID = clsBRINOMEXEncryption.DecryptData(aryToken(2))
                strSQLPWD = clsBRINOMEXEncryption.DecryptData(aryToken(3))

                Dim lngstatusCode As Integer
                Dim strErrorMessage As String = String.Empty
                ' The first argument joins a fixed prefix to pstrCurrentVersion. A status code of
                ' 0 means the database was created, and any other code is reported together with
                ' strErrorMessage.
                lngstatusCode = clsGlobalProc.CreateSQLDatabase("WELLEZA" & pstrCurrentVersion, strSQLDataServer, strSQLUserID, strSQLPWD, strDBInstanceID, strErrorMessage)

                'If database is create successfully
                If lngstatusCode = 0 Then
                    newDataFileStatus.ID = Guid.Empty
                    newDataFileStatus.Message = "SUCCESS"

                    Dim pConnectionString As String
                    ' The cleanup opens the new database through the same token, whose field 1
                    ' names the database just created.
                    pConnectionString = ValidateToken(pConnectionTokenID, False)
                    Dim cnGlobal As SqlConnection = New SqlConnection(pConnectionString)
                    clsGlobalProc.NewCoreDataFileCleanUp(cnGlobal, My.MySettings.Default.TemplateDB, My.MySettings.Default.BQViews)
                Else
                    newDataFileStatus.ID = Guid.Empty
                    newDataFileStatus.Message = "Create new company file proceedure " + "CreateSQLDatabase failed - Status Code : " + CType(lngstatusCode, String) + "Error Message : " + strErrorMessage
                End If
            Else
                newDataFileStatus.ID = Guid.Empty
                newDataFileStatus.Message = strParamAuthenticationFailureMessage
            End If
        Catch ex As Exception
            newDataFileStatus.ID = Guid.Empty
            newDataFileStatus.Message = ex.Message
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return newDataFileStatus
    End Function

    ''' <summary>
    ''' Upgrades a datafile by converting the token's database into a newly created one, then
    ''' swapping names so the converted copy takes the original name. Progress is written to
    ''' BQSTable, and GetConversionStatus reads it from there. The steps must run in the order
    ''' shown, because each rename depends on the one before it.
    ''' </summary>
    Public Function UpgradeBQOFile(pTokenID As String, pNewTokenID As String, pstrNewVersionYear As String, pstrCurrentVersion As String, pStrConversionLogPath As String) As ReturnStatus Implements IBQOService.UpgradeBQOFile
        Dim objReturn As New ReturnStatus
        objReturn.ID = Guid.Empty
        objReturn.Message = "FAILURE"
        Try
            Dim strConnectionString As String
            Dim cnGlobal As SqlConnection
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False Then
                strConnectionString = ValidateToken(pTokenID, False)
                cnGlobal = New SqlConnection(strConnectionString)
            Else
                objReturn.Message = "TokenID cannot be empty"
                Return objReturn
            End If
            Dim strNewConnectionString = ValidateToken(pNewTokenID, False)
            Dim cnNewGlobal As SqlConnection = New SqlConnection(strNewConnectionString)

            ' The two database names are stored on clsConvertDB, and the later conversion and
            ' rename calls read them from there. The conversion key is reset in the original
            ' database before the new database exists.
            clsConvertDB.OriginalDBGuid = GetDatafileIDFromToken(pTokenID)
            clsConvertDB.NewDBName = GetDatafileIDFromToken(pNewTokenID)
            clsConvertDB.ResetConversionKeyValueinBQSTable(cnGlobal)
            ' This creates the target database through CreateNewBQODatafile. Everything after it
            ' runs only when that method returns exactly "SUCCESS".
            Dim strNewDBstatus = CreateNewBQODatafile(pNewTokenID, pstrNewVersionYear)
            If strNewDBstatus.Message.Equals("SUCCESS") Then

                Dim strConversionLogPath As String = pStrConversionLogPath
                Dim strOriginalConnectionString = GetOLEDBCS_FromToken(pTokenID)
                Dim strNewOLEDBConnectionString = GetOLEDBCS_FromToken(pNewTokenID)
                ' ConvertDB is given OLE DB connection strings built by GetOLEDBCS_FromToken, not
                ' the SqlClient strings used elsewhere.
                Dim bConvertDBStatus As Boolean = clsConvertDB.ConvertDB(strOriginalConnectionString, strNewOLEDBConnectionString, strConversionLogPath)
                If bConvertDBStatus = True Then
                    ' After the data is copied, the triggers and procedures are copied,
                    ' Miscellaneous is updated for the new version, and employee SSNs are
                    ' encrypted, all in the new database.
                    clsConvertDB.fp_CopyTriggerAndProcedure(cnGlobal, cnNewGlobal)
                    clsConvertDB.Update_Miscellaneous(cnNewGlobal, pstrNewVersionYear)
                    clsConvertDB.fp_EncryptEmployeeSSN(cnNewGlobal)
                    Dim strMasterDBconnectionString As String = GetConnectionToDBFromToken(pTokenID, "master")
                    Dim cnMasterDB As SqlConnection = New SqlConnection(strMasterDBconnectionString)

                    ' The original database is renamed first, to free its name. For example,
                    ' database X at version 2016 becomes X_2016, and the converted database is
                    ' then renamed to X. The connection to master is needed because a database is
                    ' being renamed.
                    Dim bRenameOldFile As Boolean = clsConvertDB.RenameDataFile(clsConvertDB.OriginalDBGuid, clsConvertDB.OriginalDBGuid & "_" & pstrCurrentVersion, cnMasterDB)
                    If bRenameOldFile Then
                        Dim bConvertedFile As Boolean = clsConvertDB.RenameDataFile(clsConvertDB.NewDBName, clsConvertDB.OriginalDBGuid, cnMasterDB)
                        If bConvertedFile Then
                            objReturn.Message = "SUCCESS"
                        Else
                            objReturn.Message = "Error in renaming the converted data file"
                        End If
                    Else
                        objReturn.Message = "Error in renaming the original data file"
                    End If
                Else
                    ' After a failed conversion the new database is renamed to the original name
                    ' plus "_FAILED". That rename uses the new database's own connection, and its
                    ' result is not checked.
                    Dim strFailedDBName As String = clsConvertDB.OriginalDBGuid & "_FAILED"
                    Dim bCLeanFail = clsConvertDB.RenameDataFile(clsConvertDB.NewDBName, strFailedDBName, cnNewGlobal)
                    objReturn.Message = "Failed to convert"
                End If
            Else
                objReturn.Message = "Failed to create new datafile"
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
            objReturn.Message = "FAILURE" + ex.Message
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Stores an uploaded stream as a file and records it in LinkedFiles against an existing
    ''' expense-log or time entry. The file lands either in the configured upload folder, under a
    ''' subfolder named after the database, or in the INI's attachment folder. The reply's ID is the
    ''' new LinkedFileID on success.
    ''' </summary>
    Public Function UploadFile(pTokenID As String, pEmployeeID As String, pFileName As String, pLinkedRecordID As String, pEntryType As Integer, pBaseUrl As String, pAttachStream As Stream) As ReturnStatus Implements IBQOService.UploadFile
        Dim objReturnStatus As New ReturnStatus
        Dim strFilePath As String
        objReturnStatus.ID = Guid.Empty
        objReturnStatus.Message = String.Empty
        Try

            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso pLinkedRecordID IsNot Nothing Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                ' ValidateUploadFile marks success by returning the record ID itself in Message.
                ' Any other message, such as a bad entry type or a missing record, is returned to
                ' the client unchanged.
                objReturnStatus = ValidateUploadFile(cnGlobal, pLinkedRecordID, pEntryType)
                If objReturnStatus.Message = pLinkedRecordID Then
                    Dim sEmpID As String = String.Empty
                    Dim strConnectionStringBuilder As New SqlClient.SqlConnectionStringBuilder(strConnection)
                    ' Despite its name, sEmpID holds the connection's database name. It becomes
                    ' the subfolder for locally stored uploads.
                    sEmpID = strConnectionStringBuilder.InitialCatalog

                    ' With no base URL, the request's host name is used, unless it is empty or
                    ' belongs to the excluded host. In that case the base URL stays empty and the
                    ' local upload path is used.
                    If pBaseUrl = "" Then
                        Dim senderUrl As String = WebOperationContext.Current.IncomingRequest.UriTemplateMatch.BaseUri.Host

                        If senderUrl <> "" AndAlso senderUrl.Contains("hostedservice.example") = False Then
                            pBaseUrl = senderUrl

                        Else
                            pBaseUrl = ""
                        End If
                    End If

                    Dim uploadFilePath As String
                    If pBaseUrl = "" Then

                        ' The local path is the application setting UploadPath plus the database
                        ' name. For example, with UploadPath C:\Uploads and database DB1, files go
                        ' to C:\Uploads\DB1.
                        uploadFilePath = My.MySettings.Default.UploadPath

                        uploadFilePath = System.IO.Path.Combine(uploadFilePath, sEmpID)

                    Else
                        'Get the ini file path for the provided server
                        Dim strINIfilePath As String
                        ' The same two-location INI search as in ValidateUser, with an error reply
                        ' if neither file exists.
                        strINIfilePath = System.IO.Directory.GetParent(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath).Parent.FullName & "\public\Setting\BQWEBIS2017.ini"
                        If System.IO.File.Exists(strINIfilePath) = False Then
                            'In case the Admin website is placed in a separate folder, the IniFile path will be different
                            strINIfilePath = System.IO.Directory.GetParent(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath).FullName & "\Setting\BQWEBIS2017.ini"
                            If System.IO.File.Exists(strINIfilePath) = False Then
                                objReturnStatus.ID = Guid.Empty
                                objReturnStatus.Message = "Error: Configuration file BQWEBIS2017.ini cannot be located: " & strINIfilePath
                                Return objReturnStatus
                            End If
                        End If
                        uploadFilePath = clsGlobalProc.ff_GetSettings("APPSETTINGS", "FileAttachmentPath ", strINIfilePath)
                    End If

                    ' A failure to create the folder is only logged. Opening the file below then
                    ' throws, and the outer handler reports it.
                    If Not Directory.Exists(uploadFilePath) Then
                        Try
                            Directory.CreateDirectory(uploadFilePath)
                        Catch ex As System.Exception
                            clsGlobalProc.LogError(ex, False, "")
                        End Try
                    End If

                    ' Only the last name component of the client's file name is kept, so any path
                    ' parts in pFileName are dropped.
                    pFileName = System.IO.Path.GetFileName(pFileName)
                    strFilePath = System.IO.Path.Combine(uploadFilePath, pFileName)

                    Dim isExist As Boolean

                    isExist = True

                    Dim fileCount As Integer = 1

                    Dim tempFileName As String = System.IO.Path.GetFileNameWithoutExtension(pFileName)

                    Dim ext As String = System.IO.Path.GetExtension(pFileName)

                    ' Existing names get a counter before the extension. If report.pdf exists, the
                    ' loop tries report1.pdf, then report2.pdf, and so on, until it finds a free
                    ' name.
                    While isExist

                        If System.IO.File.Exists(strFilePath) Then

                            pFileName = tempFileName & fileCount & ext
                            strFilePath = System.IO.Path.Combine(uploadFilePath, pFileName)
                            fileCount = fileCount + 1

                        Else

                            isExist = False

                        End If

                    End While

                    'get the maximum buffer size to read from the stream
                    Dim maxBuffer As Integer = 2048

                    Dim buffer(maxBuffer - 1) As Byte

                    'holds the total bytes of the stream
                    Dim totalBytes As Integer = 0

                    'create local file for saving the stream
                    Using localFile As FileStream = New FileStream(strFilePath, FileMode.CreateNew, FileAccess.Write)
                        'Start reading the contents of the stream
                        While True
                            ' The stream is copied in 2048-byte chunks until Read returns 0.
                            ' FileMode.CreateNew throws if the chosen name appeared after the
                            ' existence check.
                            Dim bytesRead As Integer = pAttachStream.Read(buffer, 0, maxBuffer)
                            'If all the data in the stream has been read, quit.
                            If bytesRead = 0 Then
                                Exit While
                            End If
                            'Otherwise, save the data already read in the file and update totalBytes
                            totalBytes = totalBytes + bytesRead
                            localFile.Write(buffer, 0, bytesRead)
                        End While

                        localFile.Close()

                    End Using

                    Dim strLinkedFileID As String = Guid.NewGuid().ToString()
                    Dim sqlInsertLinkedFiles As String = "INSERT INTO LinkedFiles(LinkedFileID,LinkedRecordID, EntryType, FileURL, Description,LastUpdated,EmployeeID) VALUES( "
                    ' The record ID is stored wrapped in braces, matching the "{...}" form
                    ' GetLinkedFiles searches for. FileURL holds the full server path, and
                    ' LastUpdated holds the current time converted to UTC.
                    sqlInsertLinkedFiles = sqlInsertLinkedFiles & "'" & strLinkedFileID & "','{" & Replace(pLinkedRecordID, "'", "''") & "}'," & pEntryType & ",'" & Replace(strFilePath, "'", "''") & "','File - " & Replace(pFileName, "'", "''") & "','" & TimeZone.CurrentTimeZone.ToUniversalTime(Now) & "','" & Replace(pEmployeeID, "'", "''") & "');"
                    Dim rowsEffected As Integer = clsGlobalProc.ExecuteQuery(sqlInsertLinkedFiles, cnGlobal)
                    ' The linked time or expense entry is refreshed after the insert, whether or
                    ' not the insert reported any rows.
                    clsGlobalProc.UpdateTEELFromLinkedFiles(pLinkedRecordID, CStr(pEntryType), cnGlobal)

                    If rowsEffected > 0 Then
                        'Send SaveStatus
                        objReturnStatus.ID = New Guid(strLinkedFileID)
                        objReturnStatus.Message = "File " & pFileName & " uploaded successfully."

                    Else
                        objReturnStatus.ID = Guid.Empty
                        objReturnStatus.Message = "Error in uploading file " & pFileName & "."
                    End If

                End If

            Else
                objReturnStatus.ID = Guid.Empty
                objReturnStatus.Message = strParamAuthenticationFailureMessage
            End If

        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
            objReturnStatus.ID = Guid.Empty
            objReturnStatus.Message = "Error " & ex.Message & Environment.NewLine & " ---IE ---" & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")

        End Try

        Return objReturnStatus

    End Function

    ''' <summary>
    ''' Checks that entry type is 1 (ExpenseLog) or 2 (TimeEntry) and that a row with that ID
    ''' exists. On success Message holds pLinkedRecordID, which is the marker UploadFile tests for.
    ''' ID is Guid.Empty in every outcome.
    ''' </summary>
    Private Function ValidateUploadFile(pcnGlobal As SqlConnection, pLinkedRecordID As String, pEntryType As Integer) As ReturnStatus

        Dim objReturnStatus As New ReturnStatus
        objReturnStatus.ID = Guid.Empty
        objReturnStatus.Message = String.Empty

        Try
            If Not (pEntryType = 1 Or pEntryType = 2) Then
                objReturnStatus.ID = Guid.Empty
                objReturnStatus.Message = "The accepted values for entryType parameter are 1 and 2 only."
                Return objReturnStatus
            End If
            Dim strSQL As String = String.Empty
            Dim result As Object
            Dim strEntryType As String = ""
            If pEntryType = 1 Then
                strEntryType = "ExpenseLog"
                strSQL = "SELECT ELID FROM ExpenseLog WHERE ELID='" & Replace(pLinkedRecordID, "'", "''") & "';"
            Else
                strEntryType = "TimeEntry"
                strSQL = "SELECT TEID FROM TimeEntry WHERE TEID='" & Replace(pLinkedRecordID, "'", "''") & "';"
            End If
            result = clsGlobalProc.ExecuteQueryScalar(strSQL, pcnGlobal)
            ' Both DBNull and Nothing from the scalar query mean the record is missing.
            If result Is DBNull.Value Or result Is Nothing Then
                objReturnStatus.ID = Guid.Empty
                objReturnStatus.Message = strEntryType & " entry with ID " & pLinkedRecordID & " not found in datafile."
            Else
                objReturnStatus.ID = Guid.Empty
                objReturnStatus.Message = pLinkedRecordID

            End If

        Catch ex As Exception
            ' On an exception Message stays empty. UploadFile then sees a message different from
            ' the ID and returns this status without uploading.
            clsGlobalProc.LogError(ex, False, "")
        End Try

        Return objReturnStatus

    End Function

    ''' <summary>
    ''' Returns an attachment's bytes as a stream, found by LinkedFileID through its stored file
    ''' path. Error cases also return a stream, holding ISO-8859-1 text such as "File not found". An
    ''' exception returns Nothing.
    ''' </summary>
    Public Function DownloadFile(pTokenID As String, pEmployeeID As String, pLinkedFileID As String, pBaseUrl As String) As Stream Implements IBQOService.DownloadFile

        Dim result As MemoryStream = Nothing
        Dim bytResult As Byte()
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pLinkedFileID) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                ' GetAttachementFilePath maps the linked file ID to the stored FileURL. An empty
                ' result means no path was recorded.
                Dim strFilePath As String = clsGlobalProc.GetAttachementFilePath(pLinkedFileID, cnGlobal)
                If Not String.IsNullOrEmpty(strFilePath) Then

                    'Construct the file name path
                    Dim fileinfo As New System.IO.FileInfo(strFilePath)
                    If fileinfo.Exists Then
                        'File exists

                        WebOperationContext.Current.OutgoingResponse.ContentType = "image/jpeg"  ' ---> this is used to return the correct mime type back to the client

                        Dim myStream As Stream = New FileStream(strFilePath, FileMode.Open)

                        Dim length As Integer = CInt(myStream.Length)
                        WebOperationContext.Current.OutgoingResponse.ContentLength = length
                        ' The buffer is sized to the whole file. The loop repeats Read until it
                        ' returns 0, which happens once totalBytesRead reaches length and the
                        ' count asked for is 0.
                        Dim buffer As Byte() = New Byte(length - 1) {}
                        Dim bytesRead As Integer = Nothing

                        Dim totalBytesRead As Integer = 0
                        bytesRead = myStream.Read(buffer, totalBytesRead, length - totalBytesRead)
                        While bytesRead > 0
                            totalBytesRead += bytesRead
                            bytesRead = myStream.Read(buffer, totalBytesRead, length - totalBytesRead)
                        End While
                        myStream.Close()
                        ' The file is read fully into memory and closed before returning, so the
                        ' client reads from a MemoryStream that holds no lock on the file.
                        result = New MemoryStream(buffer)
                    Else
                        bytResult = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("File not found")
                        result = New MemoryStream(bytResult)
                    End If
                Else
                    bytResult = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("No file path saved in datafile")
                    result = New MemoryStream(bytResult)
                End If
            Else
                bytResult = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("Authentication Failed - Incorrect Parameters")
                result = New MemoryStream(bytResult)
            End If

        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Lists the stored files linked to one time or expense-log record. Rows whose FileURL is a web
    ''' link, as judged by gf_IsWebLink, are left out.
    ''' </summary>
    Public Function GetLinkedFiles(pTokenID As String, pEmployeeID As String, plinkedRecordID As String) As List(Of LinkedFile) Implements IBQOService.GetLinkedFiles
        Dim lstLinkedFile As New List(Of LinkedFile)
        Dim iLinkedFile As LinkedFile
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso IsEmptyOrNullOrWhiteSpace(plinkedRecordID) = False Then
                Dim dtLinkedFile As New DataTable
                Dim sErrMsg As String = String.Empty
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)

                ' The record ID is matched in the "{...}" form that UploadFile stores.
                dtLinkedFile = clsGlobalProc.gf_GetDataTableSQL("SELECT LinkedFileID,LinkedRecordID,FileURL,Description,LastUpdated FROM LinkedFiles WHERE LinkedRecordID='{" & Replace(plinkedRecordID, "'", "''") & "}'", cnGlobal)

                Dim enumerator As IEnumerator
                If dtLinkedFile IsNot Nothing AndAlso dtLinkedFile.Rows.Count > 0 Then
                    Try
                        enumerator = dtLinkedFile.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim linkedFileRow As DataRow = CType(enumerator.Current, DataRow)
                            If clsGlobalProc.gf_IsWebLink(linkedFileRow("FileURL").ToString) = False Then
                                iLinkedFile = New LinkedFile()
                                iLinkedFile.LinkedFileID = linkedFileRow.Item("LinkedFileID").ToString
                                iLinkedFile.LinkedRecordID = linkedFileRow.Item("LinkedRecordID").ToString
                                iLinkedFile.FileURL = linkedFileRow.Item("FileURL").ToString
                                iLinkedFile.Description = linkedFileRow.Item("Description").ToString
                                Date.TryParse(linkedFileRow.Item("LastUpdated").ToString, iLinkedFile.LastUpdated)
                                lstLinkedFile.Add(iLinkedFile)
                            End If
                        End While

                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstLinkedFile(0).Message = "Collection Retrieved Successfully"
                Else
                    ' The no-files placeholder carries today's date marked as UTC.
                    iLinkedFile = New LinkedFile()
                    iLinkedFile.Message = "No Files Found"
                    iLinkedFile.LastUpdated = DateTime.SpecifyKind(Now.Date(), DateTimeKind.Utc)
                    lstLinkedFile.Add(iLinkedFile)
                End If
            Else
                iLinkedFile = New LinkedFile()
                iLinkedFile.Message = strParamAuthenticationFailureMessage
                lstLinkedFile.Add(iLinkedFile)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstLinkedFile

    End Function

    ''' <summary>
    ''' Deletes one LinkedFiles row (operation code 1 only) and then refreshes the time or
    ''' expense-log entry it belonged to. The reply is always a one-element list.
    ''' </summary>
    Public Function SaveLinkedFiles(pTokenID As String, pEmployeeID As String, pLinkedFileID As String, pOperation As Integer) As List(Of ReturnStatus) Implements IBQOService.SaveLinkedFiles
        Dim lstStatus As New List(Of ReturnStatus)
        Dim newReturnStatus As New ReturnStatus
        Dim rowsEffected As Integer
        Try

            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pLinkedFileID) = False Then
                Dim strErrMsg As String = String.Empty
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                ' Any operation other than 1 is refused with a status naming the expected code.
                If pOperation = 1 Then
                    Dim strFileURL As String = String.Empty
                    Dim strEntryType As String = String.Empty
                    Dim dtLinkedFile As DataTable
                    dtLinkedFile = clsGlobalProc.GetDataTable("SELECT LinkedRecordID,EntryType FROM LinkedFiles" & " WHERE  LinkedFileID='" & Replace(pLinkedFileID, "'", "''") & "';", cnGlobal)
                    If dtLinkedFile IsNot Nothing Then
                        strFileURL = (dtLinkedFile.Rows(0).Item("LinkedRecordID") & "")
                        ' LinkedRecordID is stored as "{id}". Mid from position 2 for Len - 2
                        ' characters strips the braces, so "{abc}" becomes "abc", which is the
                        ' form UpdateTEELFromLinkedFiles receives.
                        strFileURL = Mid(strFileURL, 2, Len(strFileURL) - 2)
                        strEntryType = dtLinkedFile.Rows(0).Item("EntryType") & ""
                    End If
                    ' The delete matches LinkedFileID in braces, so pLinkedFileID is expected
                    ' without braces.
                    rowsEffected = clsGlobalProc.ExecuteQuery("DELETE FROM  LinkedFiles WHERE LinkedFileID='{" & Replace(pLinkedFileID, "'", "''") & "}'", cnGlobal)
                    If rowsEffected > 0 Then
                        clsGlobalProc.UpdateTEELFromLinkedFiles(strFileURL, strEntryType, cnGlobal)
                        ' New Guid throws for an ID that is not a GUID. The handler then adds a
                        ' status with Guid.Empty and the exception text.
                        newReturnStatus.ID = New Guid(pLinkedFileID)
                        newReturnStatus.Message = "Successfully Deleted Linked File"
                    Else
                        newReturnStatus.ID = New Guid(pLinkedFileID)
                        newReturnStatus.Message = "Error in deleting Linked File"
                    End If
                Else
                    newReturnStatus.ID = New Guid(pLinkedFileID)
                    newReturnStatus.Message = "Cannot handle delete operation. Function expects Operation Code 1 for deletion."
                End If
                lstStatus.Add(newReturnStatus)
            Else
                newReturnStatus.ID = Guid.Empty
                newReturnStatus.Message = strParamAuthenticationFailureMessage
                lstStatus.Add(newReturnStatus)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
            newReturnStatus.ID = Guid.Empty
            newReturnStatus.Message = ex.Message
            lstStatus.Add(newReturnStatus)
        End Try
        Return lstStatus

    End Function

    ''' <summary>
    ''' Saves workflow actions such as submittals. Each WorkFlowData may name several records in a
    ''' comma-separated LinkedRecordIDList, and each ID gets its own WorkFlow save and ReturnStatus.
    ''' </summary>
    Public Function SaveSubmitalInfo(pTokenID As String, pEmployeeID As String, pWorkFlowList As List(Of WorkFlowData)) As List(Of ReturnStatus) Implements IBQOService.SaveSubmitalInfo
        Dim lstStatus As New List(Of ReturnStatus)
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeID) = False AndAlso pWorkFlowList IsNot Nothing Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)

                For index As Integer = 0 To pWorkFlowList.Count - 1
                    Dim linkedRecordIDs As String = pWorkFlowList(index).LinkedRecordIDList
                    If linkedRecordIDs IsNot Nothing Then
                        ' For example, "id1,id2" gives two saves and two statuses. A Nothing list
                        ' is skipped without any status.
                        Dim arrayOfIDs() As String = linkedRecordIDs.Split(CType(",", Char))
                        For counter As Integer = 0 To arrayOfIDs.Count - 1
                            Dim saveWorkflowStatus As String
                            Dim newWorkFlow As New BQWCFAPIClass.WorkFlow(cnGlobal)
                            newWorkFlow.LinkedRecordID = arrayOfIDs(counter)
                            newWorkFlow.EntryType = pWorkFlowList(index).EntryType
                            newWorkFlow.WorkFlowAction = CStr(pWorkFlowList(index).WorkFlowAction)
                            newWorkFlow.SentTo = pWorkFlowList(index).SentTo
                            newWorkFlow.Notes = pWorkFlowList(index).Notes
                            newWorkFlow.WorkFlowType = pWorkFlowList(index).WorkFlowType
                            newWorkFlow.EmployeeID = pWorkFlowList(index).ActionBy
                            saveWorkflowStatus = newWorkFlow.SaveWorkflow()
                            Dim newReturnStatus As New ReturnStatus
                            ' Each ID must parse as a GUID for its status. An ID that does not
                            ' parse throws, and the handler adds an error status after the results
                            ' already collected.
                            newReturnStatus.ID = New Guid(arrayOfIDs(counter))
                            If saveWorkflowStatus.Equals("Success") Then
                                newReturnStatus.Message = "Inserted Successfully"
                            Else
                                newReturnStatus.Message = saveWorkflowStatus
                            End If
                            lstStatus.Add(newReturnStatus)
                        Next
                    End If
                Next
            Else
                Dim newReturnStatus As New ReturnStatus
                newReturnStatus.ID = Guid.Empty
                newReturnStatus.Message = strParamAuthenticationFailureMessage
                lstStatus.Add(newReturnStatus)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
            ' Results added before the exception stay in the list, and this error status is
            ' appended after them.
            Dim newReturnStatus As New ReturnStatus
            newReturnStatus.ID = Guid.Empty
            newReturnStatus.Message = ex.Message
            lstStatus.Add(newReturnStatus)
        End Try
        Return lstStatus

    End Function

    ''' <summary>
    ''' Returns the executing assembly's file version as ISO-8859-1 text in a stream.
    ''' </summary>
    Public Function GetVersion() As Stream Implements IBQOService.GetVersion
        Return New MemoryStream(System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileVersion))
    End Function

    ''' <summary>
    ''' Reads one global setting, with a fallback default, from the token's database. The value is
    ''' returned as the Message of a one-element list, the shape ValidateUser reads through
    ''' Item(0).Message.
    ''' </summary>
    Public Function GetGlobalSettings(pTokenID As String, pParamID As String, pDefaultValue As String) As List(Of ReturnStatus) Implements IBQOService.GetGlobalSettings
        Dim lstStatus As New List(Of ReturnStatus)
        Dim newReturnStatus As New ReturnStatus
        Try

            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pParamID) = False Then

                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim strparamValue As String = clsGlobalProc.GetSettings(pParamID, pDefaultValue, cnGlobal)
                newReturnStatus.ID = Guid.Empty
                newReturnStatus.Message = strparamValue
                lstStatus.Add(newReturnStatus)
            Else
                newReturnStatus.ID = Guid.Empty
                newReturnStatus.Message = strParamAuthenticationFailureMessage
                lstStatus.Add(newReturnStatus)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
            newReturnStatus.ID = Guid.Empty
            newReturnStatus.Message = ex.Message
            lstStatus.Add(newReturnStatus)
        End Try

        Return lstStatus
    End Function

    ''' <summary>
    ''' Looks up the fee-schedule cost rate for an employee, expense item and fee schedule ID.
    ''' CostRate is set with "MATCH FOUND" only when a rate is found. Errors are logged, and the
    ''' preset "NO MATCH FOUND" is returned.
    ''' </summary>
    Public Function GetExpenseLogCost(pTokenID As String, pEmployeeId As String, pExpId As String, pEFSId As String) As ExpenseLogCost Implements IBQOService.GetExpenseLogCost
        Dim expLogCost As New ExpenseLogCost
        Dim costRate As String
        expLogCost.Message = "NO MATCH FOUND"
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEmployeeId) = False AndAlso IsEmptyOrNullOrWhiteSpace(pExpId) = False AndAlso IsEmptyOrNullOrWhiteSpace(pEFSId) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                costRate = ff_GetExpenseLogCost(cnGlobal, pEmployeeId, pExpId, pEFSId)
                ' The rate text is converted with CType to Decimal, so it must be numeric in the
                ' server's culture, or the handler logs it and keeps "NO MATCH FOUND".
                If costRate <> "" Then
                    expLogCost.CostRate = CType(costRate, Decimal)
                    expLogCost.Message = "MATCH FOUND"
                Else
                    expLogCost.Message = "NO MATCH FOUND"
                End If

            Else
                expLogCost.Message = strParamAuthenticationFailureMessage
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return expLogCost
    End Function

    ''' <summary>
    ''' Adds an employee and web user to the token's database, or updates an existing one linked
    ''' from the web, and can also insert a company name. The employee ID is built from initials.
    ''' Success is reported as "SUCCESS", and failures as the helper's or a fixed error message.
    ''' </summary>
    Public Function InsertCompanyEmployeeInf(pTokenID As String, pstrAppVersion As String, addUseronly As Boolean, newUserFromWS As Boolean, pstrProdCode As String, pNumOfPaidWebUsers As Integer, pobjNewEmp As NewEmployeeData) As ReturnStatus Implements IBQOService.InsertCompanyEmployeeInf
        Dim objReturnStatus As New ReturnStatus
        Try
            Dim strCompName As String = ""
            Dim strfName As String = ""
            Dim strlName As String = ""
            Dim stremail As String = ""
            Dim stretype As String = "0"
            Dim sempID As String
            Dim isvendor As Integer = 0
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False Then
                If pobjNewEmp IsNot Nothing Then
                    strCompName = pobjNewEmp.companyName
                    strfName = pobjNewEmp.fName
                    strlName = pobjNewEmp.lName
                    stremail = pobjNewEmp.email
                    stretype = CStr(pobjNewEmp.empUserType)
                    isvendor = pobjNewEmp.isVendor
                End If

                ' Company name, first name and last name are all required. A Nothing pobjNewEmp
                ' leaves them empty and gives the validation message.
                If strCompName <> "" And strfName <> "" And strlName <> "" Then
                    Dim strEmpCheck As String
                    Dim chars() As Char = strfName.ToString.ToCharArray()

                    ' The ID starts as the two initials. For example, "Ann" and "Lee" give "AL".
                    sempID = chars(0)
                    If strlName <> "" Then
                        chars = strlName.ToString.ToCharArray()
                        sempID += chars(0)
                    Else
                        sempID = stremail
                    End If

                    Dim strConnection As String = ValidateToken(pTokenID, False)
                    Dim cnGlobal As New SqlConnection(strConnection)

                    ' For a new employee, a clash on the initials switches the ID to the full
                    ' name, such as "Ann Lee". ValidateID then gets the last say on the final ID.
                    If newUserFromWS = False Then
                        strEmpCheck = "SELECT EmployeeID FROM Employee WHERE EmployeeID='" & Replace(sempID, "'", "''") & "';"
                        If clsGlobalProc.ExecuteQueryScalar(strEmpCheck, cnGlobal) <> "" Then
                            sempID = strfName & " " & strlName
                        End If

                        ' Initialize the security defaults
                        If stretype.Equals("1") Then
                            ' S = Security; Set all of the Permission to True.
                            stretype = "Full Access"
                            clsGlobalProc.InsertSecurity(sempID, cnGlobal, "S")

                        ElseIf stretype.Equals("0") Then
                            ' 0 = No Security Features; ALL set to FALSE.
                            stretype = "Time and Expense Only"
                            clsGlobalProc.LoadSecurityTemplate(cnGlobal, sempID, stretype)

                        End If

                        ' ValidateID checks the candidate against Employee.EmployeeID with a limit
                        ' of 65 and may return a different ID. That returned value is the one
                        ' inserted below.
                        sempID = clsGlobalProc.ValidateID("Employee", "EmployeeID", 65, sempID, cnGlobal, False, "")
                        strEmpCheck = "INSERT INTO Employee "
                        strEmpCheck += " (EmployeeID, EmpFName, EmpLName, EmpEmail, EmpBillRate, EmpCostRate , OverheadFactor, EmpOTCostRate, EmpOTBillRate, EmpNSS, Status, LastUpdated, IsSub "

                        ' Databases marked "2010" lack OnlineActID, LoginID and DefaultGroupID, so
                        ' those columns and their values are added only for other versions. Both
                        ' places must stay in step.
                        If pstrAppVersion <> "2010" Then
                            strEmpCheck += ",OnlineActID "
                            strEmpCheck += ",LoginID "
                            strEmpCheck += ",DefaultGroupID"
                        End If

                        strEmpCheck += ") VALUES ("

                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString(sempID, "String") & ","
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString(strfName, "String") & ","
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString(strlName, "String") & ","
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString(stremail, "String") & ","
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString("1", "Number") & ","    ' [EmpBillRate]'Billrate'
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString("1", "Number") & ","    '[EmpCostRate]'CostRate '
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString("1", "Number") & ","    '[OverheadFactor]'
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString("1", "Number") & ","    '[EmpOTCostRate]'
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString("1", "Number") & ","    '[EmpOTBillRate]'
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString(stretype, "String") & ","    ' [EmpNSS]'SecurityType
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString("Active", "String") & ","   '[STATUS]'Employee Status
                        ' LastUpdated is written in UTC.
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLInsertString(CStr(DateTime.UtcNow), "date2") & "," ' [LastUpdated]'DateLastUpdated
                        strEmpCheck += clsGlobalProc.AppendSQLInsertString(CStr(isvendor), "Number")

                        If pstrAppVersion <> "2010" Then
                            strEmpCheck = strEmpCheck & "," & clsGlobalProc.AppendSQLInsertString(pobjNewEmp.adID, "guid") ' [OnlineActID]
                            Dim pstrLoginID As String = sempID
                            ' validate the login id
                            pstrLoginID = clsGlobalProc.ValidateID("Employee", "LoginID", 50, pstrLoginID, cnGlobal, False, "")
                            strEmpCheck = strEmpCheck & "," & clsGlobalProc.AppendSQLInsertString(sempID, "String") ' LoginID
                            ' A vendor (isvendor = -1) joins the 'All Vendors' group, and anyone
                            ' else joins 'ALL'. UpdateGroupTables below uses the same split.
                            If isvendor = -1 Then
                                strEmpCheck = strEmpCheck + ",'All Vendors'"
                            Else
                                strEmpCheck = strEmpCheck + ",'ALL'"
                            End If

                        End If

                        strEmpCheck = strEmpCheck & ");"

                        ' A return value above -1 counts as success. Only then are group tables
                        ' updated and the web user added under the product code and paid-user
                        ' count.
                        If clsGlobalProc.ExecuteQuery(strEmpCheck, cnGlobal) > -1 Then
                            If isvendor = -1 Then
                                clsGlobalProc.UpdateGroupTables(cnGlobal, sempID, "Vendor", "")
                            Else
                                clsGlobalProc.UpdateGroupTables(cnGlobal, sempID, "Employee", "")
                            End If

                            Dim strErrMsg As String = String.Empty
                            If clsGlobalProc.AddWebUser(cnGlobal, strErrMsg, sempID, pstrProdCode, pNumOfPaidWebUsers) Then

                                objReturnStatus.ID = Guid.Empty
                                objReturnStatus.Message = "SUCCESS"

                            Else
                                objReturnStatus.ID = Guid.Empty
                                objReturnStatus.Message = strErrMsg
                            End If
                        Else
                            objReturnStatus.ID = Guid.Empty
                            objReturnStatus.Message = "There was an error inserting employee data in VelroVio Online (Web Suite)."
                        End If
                    ElseIf newUserFromWS Then
                        'Updating employee info from the Web
                        strEmpCheck = "UPDATE Employee SET "
                        ' The update path changes only the e-mail address, plus OnlineActID when
                        ' the version is not "2010". It targets the employee whose ID equals the
                        ' initials built above.
                        strEmpCheck = strEmpCheck & clsGlobalProc.AppendSQLUpdateString("EmpEmail", clsGlobalProc.CleanString(stremail), "String") & " "

                        If pstrAppVersion <> "2010" Then
                            strEmpCheck = strEmpCheck & "," & clsGlobalProc.AppendSQLUpdateString("OnlineActID", pobjNewEmp.adID, "guid")
                        End If

                        strEmpCheck = strEmpCheck & " WHERE EmployeeID='" + Replace(sempID, "'", "''") + "'"
                        strEmpCheck += ";"
                        If clsGlobalProc.ExecuteQuery(strEmpCheck, cnGlobal) > -1 Then
                            Dim strErrMsg As String = String.Empty
                            If clsGlobalProc.AddWebUser(cnGlobal, strErrMsg, sempID, pstrProdCode, pNumOfPaidWebUsers) Then

                                objReturnStatus.ID = Guid.Empty
                                objReturnStatus.Message = "SUCCESS"
                            Else
                                objReturnStatus.ID = Guid.Empty
                                objReturnStatus.Message = strErrMsg
                            End If

                        Else
                            objReturnStatus.ID = Guid.Empty
                            objReturnStatus.Message = "There was an error updating employee data in VelroVio Online."
                        End If
                    End If
                    ' The company row is added after the employee step and only when addUseronly
                    ' is False. A failed insert replaces the earlier status with its own error.
                    If addUseronly = False Then
                        strEmpCheck = "INSERT INTO Company "
                        strEmpCheck = strEmpCheck & " (CoName) VALUES ('" & clsGlobalProc.CleanString(strCompName) & "');"
                        If clsGlobalProc.ExecuteQuery(strEmpCheck, cnGlobal) = -1 Then
                            objReturnStatus.ID = Guid.Empty
                            objReturnStatus.Message = "Error inserting Company name"
                        End If
                    End If

                Else
                    objReturnStatus.ID = Guid.Empty
                    objReturnStatus.Message = "Company Name, First name and Last name can not be empty"
                End If
            Else
                objReturnStatus.ID = Guid.Empty
                objReturnStatus.Message = strParamAuthenticationFailureMessage
            End If

        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
            objReturnStatus.ID = Guid.Empty
            objReturnStatus.Message = ex.Message

        End Try
        Return objReturnStatus
    End Function

    ''' <summary>
    ''' Lists all employees, or vendors when GetVendors is set, for the web suite admin screens. It
    ''' returns only the ID and a detail string per row.
    ''' </summary>
    Public Function GetEmpListFromWS(pTokenID As String, detailType As String, GetVendors As Boolean) As List(Of EmployeeData) Implements IBQOService.GetEmpListFromWS
        Dim lstEmployee As New List(Of EmployeeData)
        Dim iEmployee As EmployeeData

        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False Then
                Dim dtEmployee As New DataTable
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim enumerator As IEnumerator

                dtEmployee = Employee.GetAllEmployee(cnGlobal, detailType, GetVendors)

                If dtEmployee IsNot Nothing AndAlso dtEmployee.Rows.Count > 0 Then
                    Try
                        enumerator = dtEmployee.Rows.GetEnumerator

                        While enumerator.MoveNext
                            Dim employeeRow As DataRow = CType(enumerator.Current, DataRow)
                            iEmployee = New EmployeeData()
                            iEmployee.EmpID = employeeRow.Item("EmployeeID").ToString
                            ' EmpLName carries the EmpDetail column produced by GetAllEmployee,
                            ' not a last name.
                            iEmployee.EmpLName = employeeRow.Item("EmpDetail").ToString

                            lstEmployee.Add(iEmployee)
                        End While
                    Finally
                        If TypeOf enumerator Is IDisposable Then
                            TryCast(enumerator, IDisposable).Dispose()
                        End If
                    End Try
                    lstEmployee(0).Message = "Collection Retrieved Successfully"

                Else
                    iEmployee = New EmployeeData()
                    iEmployee.Message = "No Records Found"
                    lstEmployee.Add(iEmployee)
                End If

            Else
                iEmployee = New EmployeeData()
                iEmployee.Message = strParamAuthenticationFailureMessage
                lstEmployee.Add(iEmployee)
            End If
        Catch ex As Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return lstEmployee
    End Function

    ''' <summary>
    ''' Returns an HTML sentence saying whether the online account is linked to an employee. All
    ''' three arguments are required, otherwise the result is an empty string.
    ''' </summary>
    Public Function GetOnlineAcctLinkedToEmpInf(pTokenID As String, strADID As String, strEmail As String) As String Implements IBQOService.GetOnlineAcctLinkedToEmpInf
        Dim result As String = String.Empty
        Dim strSQL As New StringBuilder
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(strADID) = False AndAlso IsEmptyOrNullOrWhiteSpace(strEmail) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                strSQL.Append("SELECT EMP.employeeID,  ISNULL(EMP.EmpFName,'NA') + ' ' + ISNULL(EMP.EmpLName,'NA') AS Name FROM Employee AS EMP  ")
                strSQL.Append("WHERE EMP.OnlineActID = '{" & Replace(strADID, "'", "''") & "}';")
                Dim dtOnlineDetail As DataTable = clsGlobalProc.GetDataTable(strSQL.ToString, cnGlobal)
                If dtOnlineDetail Is Nothing OrElse dtOnlineDetail.Rows.Count = 0 Then
                    ' The e-mail is wrapped in font markup, so the caller is expected to render
                    ' this text as HTML.
                    result = "Online account <font style='color:Brown;'>" & strEmail & "</font> is not linked to any employee."
                Else
                    Dim strEmpName As String = String.Empty
                    strEmpName = dtOnlineDetail.Rows(0)("Name").ToString()
                    If strEmpName.Equals(String.Empty) = False Then
                        strEmpName = " (" & strEmpName & ") "
                    End If
                    result = "Online account <font style='color:Brown;'>" & strEmail & "</font> is linked to employee <font style='color:Brown;'>" & dtOnlineDetail.Rows(0)("employeeID").ToString() & strEmpName & "</font>."
                End If
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the online account ID linked to an employee as the status ID and the employee's full
    ''' name as Message. Missing names show as "NA".
    ''' </summary>
    Public Function GetEmpLinkedToOnlineActInf(pTokenID As String, strEmpID As String) As ReturnStatus Implements IBQOService.GetEmpLinkedToOnlineActInf
        Dim strSQL As New StringBuilder
        Dim dtOnlineDetail As DataTable = Nothing
        Dim result As New ReturnStatus

        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(strEmpID) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                strSQL.Append("SELECT EmployeeID, OnlineActID, ISNULL(EmpFName,'NA') + ' ' + ISNULL(EmpLName,'NA') AS Name FROM Employee ")
                strSQL.Append("WHERE EmployeeID = '" & Replace(strEmpID, "'", "''") & "';")
                dtOnlineDetail = clsGlobalProc.GetDataTable(strSQL.ToString, cnGlobal)
                If dtOnlineDetail Is Nothing Or dtOnlineDetail.Rows.Count() = 0 Then
                    result.ID = Guid.Empty
                    result.Message = String.Empty
                Else
                    ' New Guid throws when OnlineActID is empty. The handler logs it and returns
                    ' the status as it stands.
                    result.ID = New Guid(dtOnlineDetail.Rows(0)("OnlineActID").ToString())
                    result.Message = dtOnlineDetail.Rows(0)("Name").ToString()
                End If
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        Finally
            If Not dtOnlineDetail Is Nothing Then
                dtOnlineDetail = Nothing
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Links an online account to one employee. The account is first removed from any employee
    ''' holding it, so it ends up linked to at most one employee.
    ''' </summary>
    Public Function LinkEmails(pTokenID As String, stradID As String, strEmail As String, strEmpID As String) As String Implements IBQOService.LinkEmails
        Dim result As String = String.Empty
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False AndAlso IsEmptyOrNullOrWhiteSpace(strEmpID) = False Then

                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim strSQL As String
                'make a call to remove any references to the OnlineActID from the Employee Table
                clsGlobalProc.ExecuteQuery("UPDATE Employee " & " SET OnlineActID= null" & " WHERE OnlineActID = '{" & Replace(stradID, "'", "''") & "}';", cnGlobal)
                strSQL = "UPDATE Employee " & "SET OnlineActID='{" & Replace(stradID, "'", "''") & "}' "
                strSQL = strSQL & " WHERE EmployeeID = '" & Replace(strEmpID, "'", "''") & "';"
                ' The reply text depends only on whether the second UPDATE reported any affected
                ' row.
                Dim effectedRows As Integer = clsGlobalProc.ExecuteQuery(strSQL, cnGlobal)
                If effectedRows > 0 Then
                    result = "The Online Account has been linked to the employee"
                Else
                    result = "There was an error linking the online account and the employee"
                End If
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the version stored in Miscellaneous.VersionNum. When the version is missing or
    ''' empty, strAppVersion is written there.
    ''' </summary>
    Public Function checkWSVersionNum(pTokenID As String, strAppVersion As String) As String Implements IBQOService.checkWSVersionNum
        Dim strWSVersion As String = String.Empty
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim result As Object
                ' ValidateToken, ff_getWebSuiteVersion and this method all read the same
                ' Miscellaneous.VersionNum value.
                result = clsGlobalProc.ExecuteQueryScalar("SELECT VersionNum FROM Miscellaneous;", cnGlobal)
                If result Is DBNull.Value Or result Is Nothing Then
                    If clsGlobalProc.ExecuteQuery("INSERT INTO Miscellaneous (VersionNum) VALUES ('" & Replace(strAppVersion, "'", "''") & "');", cnGlobal) = -1 Then
                        strWSVersion = strAppVersion
                    End If
                Else
                    strWSVersion = result.ToString()
                    If String.IsNullOrEmpty(strWSVersion) Then
                        Dim rowsEffected As Integer = clsGlobalProc.ExecuteQuery(" UPDATE Miscellaneous SET VersionNum = '" & Replace(strAppVersion, "'", "''") & "';", cnGlobal)
                        If rowsEffected = -1 Then
                            strWSVersion = strAppVersion
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return strWSVersion
    End Function
    Public Function UpdateCompanyInfo(pTokenID As String, pobjCompany As Company) As String Implements IBQOService.UpdateCompanyInfo
        Dim objStatus As String
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                ' The UPDATE has no WHERE clause, so every Company row gets these values. The
                ' method returns "SUCCESS" whatever the affected-row count is, unless an exception
                ' occurs.
                clsGlobalProc.ExecuteQuery("UPDATE Company SET " & clsGlobalProc.AppendSQLUpdateString("coName", pobjCompany.coName, "String") & "," & clsGlobalProc.AppendSQLUpdateString("coAddress", pobjCompany.coAddress, "String") & "," _
                                         & clsGlobalProc.AppendSQLUpdateString("coAddress2", pobjCompany.coAddress2, "String") & "," & clsGlobalProc.AppendSQLUpdateString("coCity", pobjCompany.coCity, "String") & "," _
                                         & clsGlobalProc.AppendSQLUpdateString("coState", pobjCompany.coState, "String") & "," & clsGlobalProc.AppendSQLUpdateString("coZip", pobjCompany.coZip, "String") & "," _
                                         & clsGlobalProc.AppendSQLUpdateString("coPhone", pobjCompany.coPhone, "String") & "," & clsGlobalProc.AppendSQLUpdateString("coFax", pobjCompany.coFax, "String") & "," _
                                         & clsGlobalProc.AppendSQLUpdateString("coEmail", pobjCompany.coEmail, "String") & "," & clsGlobalProc.AppendSQLUpdateString("coCountry", pobjCompany.coCountry, "String") & "," _
                                         & clsGlobalProc.AppendSQLUpdateString("lastUpdated", CStr(TimeZone.CurrentTimeZone.ToUniversalTime(Now)), "Date") & "; ", cnGlobal)
                objStatus = "SUCCESS"
            Else
                objStatus = strParamAuthenticationFailureMessage
            End If

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
            objStatus = ex.Message
        End Try

        Return objStatus

    End Function

    ''' <summary>
    ''' Reports upgrade progress from BQSTable in the form status##table##value. For example,
    ''' "Running##Employee##42". An empty value becomes "0".
    ''' </summary>
    Public Function GetConversionStatus(pTokenID As String) As String Implements IBQOService.GetConversionStatus
        Dim strResult As String = String.Empty
        Try
            If IsEmptyOrNullOrWhiteSpace(pTokenID) = False Then
                Dim strConnection As String = ValidateToken(pTokenID, False)
                Dim cnGlobal As New SqlConnection(strConnection)
                Dim strConversionStatus, strConversionTable, strConversionValue As String

                strConversionStatus = clsGlobalProc.ExecuteQueryScalar("SELECT ParamValue FROM BQSTable WHERE ParamName='ConversionStatus';", cnGlobal)
                strConversionTable = clsGlobalProc.ExecuteQueryScalar("SELECT ParamValue FROM BQSTable WHERE ParamName='ConversionTable';", cnGlobal)
                strConversionValue = clsGlobalProc.ExecuteQueryScalar("SELECT ParamValue FROM BQSTable WHERE ParamName='ConversionValue';", cnGlobal)
                If String.IsNullOrEmpty(strConversionValue) Then
                    strConversionValue = "0"
                End If
                strResult = strConversionStatus & "##" & strConversionTable & "##" & strConversionValue

            Else
                strResult = "Not a valid Token"
            End If

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
            strResult = ex.Message
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Turns a token into a SqlClient connection string by decrypting fields 0 to 3 (server,
    ''' database, user, password). Field 7 replaces user and password when present. If anything
    ''' throws, the exception text is returned in place of a connection string. Every caller in this
    ''' class passes False for pDecode.
    ''' </summary>
    Private Function ValidateToken(pTokenID As String, Optional pDecode As Boolean = True) As String
        Dim constr As String = Nothing
        Try
            Dim aryToken() As String
            Dim strDBServer As String = String.Empty, strDBName As String = String.Empty, strDBUserID As String = String.Empty, strDBPwd As String = String.Empty, strDBTrustedWinAuth As String = String.Empty

            ' With pDecode False the token is split as received, so its "|]" separators must
            ' already be decoded, as they are when the token arrives as a URL query value.
            If pDecode Then pTokenID = HttpUtility.UrlDecode(pTokenID, System.Text.Encoding.UTF8)

            aryToken = pTokenID.Split(New String() {"|]"}, StringSplitOptions.None)
            strDBServer = clsBRINOMEXEncryption.DecryptData(aryToken(0))
            strDBName = clsBRINOMEXEncryption.DecryptData(aryToken(1))
            strDBUserID = clsBRINOMEXEncryption.DecryptData(aryToken(2))
            strDBPwd = clsBRINOMEXEncryption.DecryptData(aryToken(3))
            ' Field 7 is read only when the split gives more than 8 parts, which happens with a
            ' Windows-authentication token. For example, 8 fields with trailing separators split
            ' into 9 parts.
            If aryToken.Length > 8 Then strDBTrustedWinAuth = clsBRINOMEXEncryption.DecryptData(aryToken(7))
            ' Each call also copies the NumberOfRecords setting into
            ' clsGlobalProc.maxNumberOfRecords, which it holds for later calls.
            clsGlobalProc.maxNumberOfRecords = My.MySettings.Default.NumberOfRecords
            ' Without field 7 the string uses SQL authentication. With it, the decrypted
            ' "Integrated Security = SSPI" text goes in place of the user and password.
            If strDBTrustedWinAuth = "" Then
                constr = "Persist Security Info=True;Data Source=" & strDBServer & ";Initial Catalog=" & strDBName & ";User ID=" & strDBUserID & ";Password=" & strDBPwd & ";"
            Else
                constr = "Persist Security Info=True;Data Source=" & strDBServer & ";Initial Catalog=" & strDBName & ";" & strDBTrustedWinAuth & ";"
            End If

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
            constr = ex.Message
        End Try

        Return constr

    End Function
    ''' <summary>
    ''' Returns the decrypted database name from token field 1. UpgradeBQOFile uses it as the
    ''' original and new database names. There is no handler here, so a malformed token throws to
    ''' the caller.
    ''' </summary>
    Private Function GetDatafileIDFromToken(pTokenID As String) As String

        Dim strResult As String = String.Empty
        Dim aryToken() As String
        Dim strDBName As String = String.Empty

        aryToken = pTokenID.Split(New String() {"|]"}, StringSplitOptions.None)
        strDBName = clsBRINOMEXEncryption.DecryptData(aryToken(1))

        Return strDBName
    End Function

    ''' <summary>
    ''' Builds an SQLOLEDB connection string from token fields 0 to 3 for clsConvertDB.ConvertDB. It
    ''' always uses SQL authentication and ignores field 7.
    ''' </summary>
    Private Function GetOLEDBCS_FromToken(pTokenID As String) As String

        Dim constr As String
        Try
            Dim aryToken() As String
            Dim strDBServer As String = String.Empty, strDBName As String = String.Empty, strDBUserID As String = String.Empty, strDBPwd As String = String.Empty, strDBTrustedWinAuth As String = String.Empty

            aryToken = pTokenID.Split(New String() {"|]"}, StringSplitOptions.None)
            strDBServer = clsBRINOMEXEncryption.DecryptData(aryToken(0))
            strDBName = clsBRINOMEXEncryption.DecryptData(aryToken(1))
            strDBUserID = clsBRINOMEXEncryption.DecryptData(aryToken(2))
            strDBPwd = clsBRINOMEXEncryption.DecryptData(aryToken(3))

            constr = "Provider=SQLOLEDB;Data Source=" & strDBServer & ";Initial Catalog=" & strDBName & ";User ID=" & strDBUserID & ";Password=" & strDBPwd & ";"

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
            constr = ex.Message

        End Try

        Return constr

    End Function

    ''' <summary>
    ''' Builds a connection string for the token's server and credentials but to the named database
    ''' instead of the token's own. UpgradeBQOFile opens "master" this way for its renames.
    ''' </summary>
    Private Function GetConnectionToDBFromToken(pTokenID As String, pDatafileID As String) As String

        Dim constr As String
        Try
            Dim aryToken() As String
            Dim strDBServer As String = String.Empty, strDBName As String = String.Empty, strDBUserID As String = String.Empty, strDBPwd As String = String.Empty, strDBTrustedWinAuth As String = String.Empty

            aryToken = pTokenID.Split(New String() {"|]"}, StringSplitOptions.None)
            strDBServer = clsBRINOMEXEncryption.DecryptData(aryToken(0))
            strDBName = pDatafileID
            strDBUserID = clsBRINOMEXEncryption.DecryptData(aryToken(2))
            strDBPwd = clsBRINOMEXEncryption.DecryptData(aryToken(3))
            constr = "Persist Security Info=True;Data Source=" & strDBServer & ";Initial Catalog=" & strDBName & ";User ID=" & strDBUserID & ";Password=" & strDBPwd & ";"

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
            constr = ex.Message
        End Try

        Return constr

    End Function

    ''' <summary>
    ''' Returns the time-entry and expense-log security strings at indices 0 and 1. The ByRef flag
    ''' reports whether security is on. With security off, the module defaults 8 and 10 are used.
    ''' </summary>
    Private Function GetSecurityArray(cnGlobal As SqlClient.SqlConnection, sEmpID As String, ByRef isSecurityOn As Boolean) As String()
        ' VB's upper bound 2 gives three slots, and index 2 is never filled. If an exception
        ' occurs, the slots stay Nothing and the flag keeps whatever value it has.
        Dim sSecurityArray(2) As String
        Try
            Dim strTESecurity As String
            Dim strELSecurity As String

            isSecurityOn = clsGlobalProc.CheckIsSecurityOn(cnGlobal)
            If isSecurityOn Then
                strTESecurity = clsGlobalProc.getTimeEntrySecurity(sEmpID, cnGlobal)
                strELSecurity = clsGlobalProc.getExpenseLogSecurity(sEmpID, cnGlobal)
            Else
                strTESecurity = clsGlobalProc.getDefaultSecuritySettings(8)
                strELSecurity = clsGlobalProc.getDefaultSecuritySettings(10)
            End If

            sSecurityArray(0) = strTESecurity
            sSecurityArray(1) = strELSecurity
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return sSecurityArray

    End Function


    ''' <summary>
    ''' Returns the time-entry security string: the employee's string when security is on, otherwise
    ''' the module 8 default. The ByRef flag is set from CheckIsSecurityOn.
    ''' </summary>
    Private Function GetTESecurityArray(cnGlobal As SqlClient.SqlConnection, sEmpID As String, ByRef isSecurityOn As Boolean) As String
        Dim strTESecurity As String = Nothing
        Try

            isSecurityOn = clsGlobalProc.CheckIsSecurityOn(cnGlobal)
            If isSecurityOn Then
                strTESecurity = clsGlobalProc.getTimeEntrySecurity(sEmpID, cnGlobal)
            Else
                strTESecurity = clsGlobalProc.getDefaultSecuritySettings(8)
            End If

        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return strTESecurity

    End Function


    ''' <summary>
    ''' Returns the expense-log security string: the employee's string when security is on,
    ''' otherwise the module 10 default.
    ''' </summary>
    Private Function GetELSecurityArray(cnGlobal As SqlClient.SqlConnection, sEmpID As String, ByRef isSecurityOn As Boolean) As String
        Dim strELSecurity As String = Nothing
        Try
            isSecurityOn = clsGlobalProc.CheckIsSecurityOn(cnGlobal)
            If isSecurityOn Then
                strELSecurity = clsGlobalProc.getExpenseLogSecurity(sEmpID, cnGlobal)
            Else
                strELSecurity = clsGlobalProc.getDefaultSecuritySettings(10)
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return strELSecurity

    End Function


    ''' <summary>
    ''' Returns the main-level security string. Security on uses getMainSecurity, and security off
    ''' uses the default for module 0. The save methods test elements of this string before any
    ''' module-level check.
    ''' </summary>
    Private Function GetMainSecurityArray(cnGlobal As SqlClient.SqlConnection, sEmpID As String, ByRef isSecurityOn As Boolean) As String
        Dim strMainSecurity As String = Nothing
        Try

            isSecurityOn = clsGlobalProc.CheckIsSecurityOn(cnGlobal)
            If isSecurityOn Then
                strMainSecurity = clsGlobalProc.getMainSecurity(sEmpID, cnGlobal)
            Else
                strMainSecurity = clsGlobalProc.getDefaultSecuritySettings(0)
            End If
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return strMainSecurity

    End Function

    ''' <summary>
    ''' Reads the product version from Miscellaneous.VersionNum and keeps only its first two
    ''' characters. "16.2" gives 16, and an empty or missing value gives 17. Callers compare the
    ''' result with 12 and 16 to choose columns and account rules.
    ''' </summary>
    Private Function ff_getWebSuiteVersion(ByVal cnGlobal As SqlConnection) As Integer
        Dim iVersion As Integer = 17
        Dim strVersion As String
        strVersion = clsGlobalProc.ExecuteQueryScalar("SELECT VersionNum FROM Miscellaneous;", cnGlobal)
        ' Left returns at most two characters, so a one-digit prefix such as "9." is passed to
        ' TryParse as "9.".
        strVersion = Left(strVersion, 2)
        If String.IsNullOrEmpty(strVersion) Then
            iVersion = 17 'Set the default version number here
        Else
            ' When TryParse fails, as with "9." above, it sets iVersion to 0, not 17.
            Integer.TryParse(strVersion, iVersion)
        End If
        Return iVersion

    End Function

    ''' <summary>
    ''' Snaps a client date-time to midnight. Any hour after 12 counts as the next day. For example,
    ''' 13:30 becomes 00:00 of the following day, and 12:45 becomes 00:00 of the same day. Save
    ''' methods use it for the entry dates they store.
    ''' </summary>
    Private Function fp_ConvertToSourceDate(ByVal pDateTime As DateTime) As DateTime
        Dim SourceDateAndTime As DateTime = pDateTime

        ' After AddDays the hour is unchanged, so subtracting Hour, Minute and Second in turn
        ' reaches midnight of the later day.
        If SourceDateAndTime.Hour > 12 Then
            SourceDateAndTime = SourceDateAndTime.AddDays(1) 'Add 1 day
            SourceDateAndTime = SourceDateAndTime.AddHours(-1 * SourceDateAndTime.Hour) 'reset the hour
            SourceDateAndTime = SourceDateAndTime.AddMinutes(-1 * SourceDateAndTime.Minute) 'reset the minute
            SourceDateAndTime = SourceDateAndTime.AddSeconds(-1 * SourceDateAndTime.Second) ' reset the seconds
        Else
            SourceDateAndTime = SourceDateAndTime.AddHours(-1 * SourceDateAndTime.Hour) 'reset the hour
            SourceDateAndTime = SourceDateAndTime.AddMinutes(-1 * SourceDateAndTime.Minute) 'reset the minute
            SourceDateAndTime = SourceDateAndTime.AddSeconds(-1 * SourceDateAndTime.Second) ' reset the seconds
        End If
        Return SourceDateAndTime
    End Function

    ''' <summary>
    ''' Finds the cost rate for an employee and expense item in one fee schedule, returned as text.
    ''' An empty string means no match or an error.
    ''' </summary>
    Private Function ff_GetExpenseLogCost(ByVal pConnection As SqlClient.SqlConnection, pEmployeeId As String, pExpId As String, pEfsId As String) As String
        Dim expCost As String = ""
        Try
            ' Rows may match the expense directly or through its expense group, and the employee
            ' directly or through its employee group. They are ordered by PriorityNumber
            ' ascending, so the first row has the lowest number. The IDs are trimmed and quotes
            ' are doubled.
            expCost = clsGlobalProc.ExecuteQueryScalar("SELECT  fsd.ExpCost " & "FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail " & "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON " & "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON " & "fsd.EmployeeID = Employee_1.EmployeeID) ON " & "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID " & " WHERE ((FSExpID = '" & Replace(pEfsId, "'", "''") & "') " & " AND ((fsd.ExpID = '" & Replace(Trim(pExpId), "'", "''") & "' OR " & "ExpenseGroupDetail.ExpID = '" & Replace(Trim(pExpId), "'", "''") & "') AND " & "(fsd.EmployeeID = '" & Replace(Trim(pEmployeeId), "'", "''") & "' OR " & "EmployeeGroupDetail.EmployeeID = '" & Replace(Trim(pEmployeeId), "'", "''") & "'))) Order By PriorityNumber ASC;", pConnection)
        Catch ex As System.Exception
            clsGlobalProc.LogError(ex, False, "")
        End Try
        Return expCost
    End Function

End Class
