Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
''' <summary>
''' Every member reads HttpContext.Current.Session. A call must therefore run inside a request that
''' has session state; outside one, HttpContext.Current is Nothing and the first session access
''' throws.
''' </summary>
Public Module mdlGDataAccess
    ''' <summary>
    ''' Returns text for a DataColumn expression, not a number. The expression multiplies the pUnits
    ''' and pCost expressions and rounds half-up to the session's number of decimal places. Both
    ''' arguments are pasted into the text unchanged, so they must be valid column names or
    ''' expressions.
    ''' </summary>
    Public Function gf_GetDataExpression(pUnits As String, pCost As String) As String

        Dim lUnits As String = ""
        Dim lCost As String = ""


        ' A session value of 2 or 3 picks that many places. Any other value, including an unset
        ' one (compared as Nothing), falls through to four places.
        If HttpContext.Current.Session("DecimalPlacesForAmounts") = 2 Then

            ' The product is scaled by 100 and converted to Int32. If that conversion already
            ' rounded up, nothing is added; otherwise the next digit (from the product times 1000,
            ' mod 10) adds one when it is 5 or more. Example for 12.346: scaled it is 1234.6. If
            ' the conversion gives 1235, that is above 1234.6, so nothing is added. If it gives
            ' 1234, the digit 6 of 12346 adds one. Either way the result is 1235/100 = 12.35. The
            ' product times 1000 must fit in Int32, so products up to about 2147483 can be
            ' handled.
            Return "Convert(Convert(" & pUnits & "*" & pCost & " * 100,'System.Int32') + IIF(Convert(" & pUnits & "*" & pCost & "*100,'System.Int32')>" & pUnits & "*" & pCost & "*100,0, IIF(Convert(" & pUnits & "*" & pCost & " * 1000,'System.Int32') % 10 > 4,1,0)),'System.Int32') / 100"
        ElseIf HttpContext.Current.Session("DecimalPlacesForAmounts") = 3 Then
            ' Same scheme at three places: scale by 1000 and check the digit taken from the
            ' product times 10000. The product times 10000 must fit in Int32, which caps the
            ' product near 214748.
            Return "Convert(Convert(" & pUnits & "*" & pCost & " * 1000,'System.Int32') + IIF(Convert(" & pUnits & "*" & pCost & "*1000,'System.Int32')>" & pUnits & "*" & pCost & "*1000,0, IIF(Convert(" & pUnits & "*" & pCost & " * 10000,'System.Int32') % 10 > 4,1,0)),'System.Int32') / 1000"
        Else
            ' Four places: scale by 10000 and check the digit taken from the product times 100000.
            ' The product times 100000 must fit in Int32, so products above about 21474.83 fall
            ' outside its range.
            Return "Convert(Convert(" & pUnits & "*" & pCost & " * 10000,'System.Int32') + IIF(Convert(" & pUnits & "*" & pCost & "*10000,'System.Int32')>" & pUnits & "*" & pCost & "*10000,0, IIF(Convert(" & pUnits & "*" & pCost & " * 100000,'System.Int32') % 10 > 4,1,0)),'System.Int32') / 10000"
        End If

    End Function
    ''' <summary>
    ''' Returns a copy of a connection string with its password values replaced by asterisks, for
    ''' use in log entries.
    ''' </summary>
    Private Function gf_MaskConnectionString(ByVal pConnectionString As String) As String
        If String.IsNullOrEmpty(pConnectionString) Then Return ""
        Try
            ' DbConnectionStringBuilder parses the string into key/value pairs, and its key
            ' lookups ignore case. Because the output is rebuilt from those pairs, its quoting and
            ' spacing can differ from the input.
            Dim lcsbMasked As New Data.Common.DbConnectionStringBuilder()
            lcsbMasked.ConnectionString = pConnectionString
            ' Both password keys used by the SQL strings and the JET data-file password key are
            ' covered, whichever of them a string contains.
            For Each lsKey As String In New String() {"Password", "Pwd", "Jet OLEDB:Database Password"}
                If lcsbMasked.ContainsKey(lsKey) Then lcsbMasked(lsKey) = "*****"
            Next
            Return lcsbMasked.ConnectionString
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' With Flag True, makes sure Session("cnGlobal") holds an OleDb connection for the configured
    ''' database, opening it for JET and setting up the SqlClient twin for SQL. With Flag False,
    ''' closes both. Any configuration or open failure is shown to the user as an error page, and
    ''' the response ends.
    ''' </summary>
    Public Sub gp_cnGlobal(Optional Flag As Boolean = True)
        Dim lcnGlobal As OleDb.OleDbConnection
        Dim lsErrMsg As String = ""
        Dim lsSolutionMsg As String = ""
        Dim lsQuery As String = ""
        Dim lsDBConnectionString As String = ""
        Dim lsPassword As String = ""

        ' In HOST mode the provider is forced to SQL, and the connection string must already be in
        ' the session. This branch only checks that the string is not empty.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            HttpContext.Current.Session("gs_DataProvider") = "SQL"
            If HttpContext.Current.Session("gs_ConnectString") = "" Then
                lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                lsErrMsg += "<b>Database Connection String:-</b> " & HttpContext.Current.Session("gs_ConnectString") & "<BR><BR><BR>"
                lsSolutionMsg = "If the Problem still persists, please Contact Technical Support for more Assistance. "
                HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, ""))
                ' Response.End stops the request by throwing ThreadAbortException; Exit Sub is
                ' reached only where that does not happen.
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        Else
            ' Outside HOST mode, every setting is read again from the settings file on each call,
            ' so changes take effect on the next call. Password, ProdCode and PWD pass through
            ' DoDecrypt first.
            HttpContext.Current.Session("gs_DataProvider") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataProvider", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("DBName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("Password") = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "Password", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("ProdCode") = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ProdCode", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("gs_ServerName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ServerName", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_InitialCatalog") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InitialCatalog", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saUID") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UID", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saPWD") = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "PWD", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("UseWinAuth") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))
            ' UCase makes the provider setting case-insensitive, so "jet" and "Jet" both take this
            ' branch.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                lsPassword = HttpContext.Current.Session("Password")
                ' The JET string puts the data-file password in the Jet OLEDB:Database Password
                ' key.
                HttpContext.Current.Session("gs_ConnectString") = "Provider=Microsoft.ACE.OLEDB.12.0;" & "Data Source=" & HttpContext.Current.Session("DBName") & ";" & "Jet OLEDB:Database Password=" & lsPassword

                ' For JET the password-free form is set to the full string, so the reuse check
                ' further down compares against the full string.
                HttpContext.Current.Session("gs_ConnectStringWithoutPassword") = HttpContext.Current.Session("gs_ConnectString")
            ElseIf UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                ' lsPassword holds the UseWinAuth setting here, not a password. A blank setting is
                ' treated as "0".
                lsPassword = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))
                If lsPassword.Trim = "" Then
                    lsPassword = "0"
                End If
                'If there is no value in App setting config

                If lsPassword.Trim = "0" Then
                    HttpContext.Current.Session("gs_ConnectString") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD")
                    HttpContext.Current.Session("gs_ConnectStringWithoutPassword") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";"
                Else
                    HttpContext.Current.Session("gs_ConnectString") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";Integrated Security = SSPI;"
                    HttpContext.Current.Session("gs_ConnectStringWithoutPassword") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";Integrated Security = SSPI;"
                End If
            Else
                ' A provider other than JET or SQL leaves the sub at once. No error page is shown,
                ' cnGlobal is left unchanged, and the IsSQL2000 update at the end is skipped.
                Exit Sub
            End If
            ' Or evaluates both sides. An empty ProdCode therefore stops the page even when the
            ' connection string is fine.
            If HttpContext.Current.Session("gs_ConnectString") = "" Or HttpContext.Current.Session("ProdCode") = "" Then
                lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                    ' Masking uses a plain Replace, so every occurrence of the password text is
                    ' starred. Example: with PWD "abc", "...;Password=abc" becomes
                    ' "...;Password=*****". The data-file password is then replaced in the already
                    ' masked text, or in the original text if no SQL password was set.
                    If HttpContext.Current.Session("gs_saPWD") <> "" Then
                        lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                    End If
                    If HttpContext.Current.Session("Password") <> "" Then
                        lsDBConnectionString = If(lsDBConnectionString = "", HttpContext.Current.Session("gs_ConnectString").ToString(), lsDBConnectionString).Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                    End If
                Else
                    lsDBConnectionString = ""
                End If
                lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                lsErrMsg += "<b>Product Code:-</b>  " & HttpContext.Current.Session("ProdCode") & "<BR><BR>"
                ' Appending "" to strAdminPage turns an unset session value into an empty link
                ' target instead of Nothing.
                lsSolutionMsg = HttpContext.Current.Session("gs_MyProductName") + " is not properly configured, please click on go to Company File Options Link.<br>If the problem still persists, please Contact Technical Support for more Assistance. "
                HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage") & ""))
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        End If
        ' Flag True either reuses the stored connection or builds and stores a new one.
        If Flag = True Then
            If HttpContext.Current.Session("cnGlobal") IsNot Nothing Then
                ' The stored connection is reused only when its ConnectionString equals the
                ' session's password-free form. Any difference, such as changed settings, sends
                ' control to the branch that builds a new connection.
                If CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).ConnectionString = HttpContext.Current.Session("gs_ConnectStringWithoutPassword") Then
                    ' Only a closed connection is reopened, and only for JET. For SQL the OleDb
                    ' connection is never opened here.
                    If CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).State = ConnectionState.Closed Then
                        Try
                            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).Open()
                        Catch myException As Exception
                            lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            lsDBConnectionString = ""
                            If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                    If HttpContext.Current.Session("Password") <> "" Then
                                        lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                                    End If
                                Else
                                    If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                        lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                    End If
                                End If
                            Else
                                lsDBConnectionString = ""
                            End If
                            lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                            lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                            lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                            lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                            lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                            HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()
                        End Try
                    End If
                    ' For SQL the SqlClient twin is refreshed on every call, even when cnGlobal is
                    ' reused.
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                        gp_cnGlobalSQLNative(Flag)
                    End If
                Else
                    ' The new connection takes the full string, password included, so that the JET
                    ' open can authenticate.
                    lcnGlobal = New OleDb.OleDbConnection(HttpContext.Current.Session("gs_ConnectString"))
                    Try
                        'Changed Jet to Ace for Hardware Agnostic http://www.microsoft.com/en-us/download/details.aspx?id=13255
                        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then lcnGlobal.Open()
                        ' With IsSampleDBView True, Exit Try skips both storing this connection
                        ' and setting up the twin, so Session("cnGlobal") keeps its earlier value.
                        If HttpContext.Current.Session("IsSampleDBView") IsNot Nothing Then
                            If HttpContext.Current.Session("IsSampleDBView") = True Then
                                Exit Try
                            End If
                        End If
                        ' The connection is stored only after a JET open has succeeded; an open
                        ' failure goes to the Catch with the session unchanged.
                        HttpContext.Current.Session("cnGlobal") = lcnGlobal
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                            gp_cnGlobalSQLNative(Flag)
                        End If
                    Catch myException As OleDb.OleDbException
                        lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        lsDBConnectionString = ""
                        If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                If HttpContext.Current.Session("Password") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                                End If
                            Else
                                If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                End If
                            End If
                        Else
                            lsDBConnectionString = ""
                        End If
                        lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                        lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                        lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                        lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                        lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                        HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                        HttpContext.Current.Response.End()
                    End Try
                End If
            Else
                ' No connection is stored yet, so one is built, opened for JET and stored under
                ' the same rules as above.
                lcnGlobal = New OleDb.OleDbConnection(HttpContext.Current.Session("gs_ConnectString"))
                Try
                    'Changed Jet to Ace for Hardware Agnostic http://www.microsoft.com/en-us/download/details.aspx?id=13255
                    If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then lcnGlobal.Open()
                    If HttpContext.Current.Session("IsSampleDBView") IsNot Nothing Then
                        If HttpContext.Current.Session("IsSampleDBView") = True Then
                            Exit Try
                        End If
                    End If
                    HttpContext.Current.Session("cnGlobal") = lcnGlobal
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                        gp_cnGlobalSQLNative(Flag)
                    End If
                Catch myException As OleDb.OleDbException

                    'WUS-517
                    'Captured specific exception if Password is not as expectation in case of jet & WinAuth is in case of SQL
                    If HttpContext.Current.Session("gs_DataProvider") = "JET" Then
                        ' The provider's message is lowercased before matching, so a wrong
                        ' data-file password gets its own message in place of the raw error
                        ' details.
                        If myException.Message.ToLower.Contains("not a valid password") Then
                            lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            lsDBConnectionString = ""
                            If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                                If HttpContext.Current.Session("Password") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                                End If
                            Else
                                lsDBConnectionString = ""
                            End If
                            lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                            lsErrMsg += "Your data file password is incorrect. "

                            lsSolutionMsg = "If you are administrator, please click on below link and open your existing data file."""
                            lsSolutionMsg += "To open data file, you will be prompted with Windows Authentication Login.<BR>"
                            HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                            ' Response.End aborts the request, so the generic report below runs
                            ' only when neither of the two specific messages matched.
                            HttpContext.Current.Response.End()
                        End If
                        'WUS-8201 In case of SQL, concatenating the generic exception along with the below specific exception as Windows Authentication is turned off and hence asking for Password again
                    Else
                        ' A failed SQL login gets the same treatment as a wrong data-file
                        ' password, with wording about the database password.
                        If myException.Message.ToLower.Contains("login failed for user") Then
                            lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            lsDBConnectionString = ""
                            If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                                If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                End If
                            Else
                                lsDBConnectionString = ""
                            End If
                            lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                            lsErrMsg += "Your database password is incorrect. "


                            lsSolutionMsg = "If you are administrator, please click on below link and open your existing data file."""
                            lsSolutionMsg += "To open database screen, you will be prompted with Windows Authentication Logon Dialog.<BR>"
                            HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()
                        End If
                    End If

                    ' Any other OleDbException is reported with the full exception details and the
                    ' security-permission hint.
                    lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    lsDBConnectionString = ""
                    If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                            If HttpContext.Current.Session("Password") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                            End If
                        Else
                            If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                            End If
                        End If
                    Else
                        lsDBConnectionString = ""
                    End If
                    lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                    lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                    lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                    lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                    lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                    HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                    HttpContext.Current.Response.End()
                Catch myException As Exception
                    lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    lsDBConnectionString = ""
                    If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                            If HttpContext.Current.Session("Password") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                            End If
                        Else
                            If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                            End If
                        End If
                    Else
                        lsDBConnectionString = ""
                    End If
                    lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                    lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                    lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                    lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                    lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                    HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                    HttpContext.Current.Response.End()
                End Try
            End If
        Else
            ' Flag False closes the OleDb connection if it is open but keeps it in the session so
            ' it can be reopened later. For SQL it also closes the twin.
            If HttpContext.Current.Session("cnGlobal") IsNot Nothing Then
                If CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).State = ConnectionState.Open Then
                    CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).Close()
                End If
            End If
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                gp_cnGlobalSQLNative(Flag)
            End If
        End If
        ' IsSQL2000 is reset on every call that gets this far. For SQL it stays False unless
        ' cnGlobal is already open, because this sub never opens the OleDb connection for SQL.
        HttpContext.Current.Session("IsSQL2000") = False
        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
            If HttpContext.Current.Session("cnGlobal") IsNot Nothing Then
                If CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).State = ConnectionState.Open Then
                    ' ServerVersion is read only from an open connection, because connection
                    ' classes throw when it is read while closed.
                    Dim lsCnVersion As String = CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection).ServerVersion
                    If lsCnVersion.StartsWith("08.") Then
                        HttpContext.Current.Session("IsSQL2000") = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The SqlClient connection that 002's classes work on for a connection a page hands them: itself
    ''' when it is one, else (the session's OleDb cnGlobal) its SqlClient twin Session("cnGlobalSQLNative").
    ''' </summary>
    Public Function gf_SqlNative(ByVal pCN As Object) As SqlClient.SqlConnection
        If TypeOf pCN Is SqlClient.SqlConnection Then Return pCN
        ' Nothing is returned when the session has no twin yet, for example before
        ' gp_cnGlobalSQLNative has run with Flag True.
        Return HttpContext.Current.Session("cnGlobalSQLNative")
    End Function

    ''' <summary>
    ''' The SqlClient counterpart of gp_cnGlobal. It builds gs_ConnectStringSQLNative and its
    ''' password-free form, and keeps a SqlConnection object in Session("cnGlobalSQLNative") without
    ''' opening it. gp_cnGlobal calls it for SQL, so every setting is read a second time on that
    ''' path.
    ''' </summary>
    Public Sub gp_cnGlobalSQLNative(Optional Flag As Boolean = True)
        Dim lcnGlobalSQLNative As SqlClient.SqlConnection

        Dim lsErrMsg As String = ""
        Dim lsSolutionMsg As String = ""
        Dim lsQuery As String = ""
        Dim lsDBConnectionString As String = ""
        Dim lsPassword As String = ""

        ' In HOST mode the SqlClient string must already be in the session; this branch only
        ' checks that it is not empty.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            HttpContext.Current.Session("gs_DataProvider") = "SQL"
            If HttpContext.Current.Session("gs_ConnectStringSQLNative") = "" Then
                lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                lsErrMsg += "<b>Database Connection String:-</b> " & HttpContext.Current.Session("gs_ConnectStringSQLNative") & "<BR><BR><BR>"
                lsSolutionMsg = "If the Problem still persists, please Contact Technical Support for more Assistance. "
                HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, ""))
                HttpContext.Current.Response.End()
                Exit Sub
            End If

        Else
            ' The same settings are read and decrypted as in gp_cnGlobal, overwriting the session
            ' values that call just set.
            HttpContext.Current.Session("gs_DataProvider") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataProvider", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("DBName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName", HttpContext.Current.Session("gs_SettingPath"))

            HttpContext.Current.Session("Password") = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "Password", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("ProdCode") = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ProdCode", HttpContext.Current.Session("gs_SettingPath")))

            HttpContext.Current.Session("gs_ServerName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ServerName", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_InitialCatalog") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InitialCatalog", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saUID") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UID", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saPWD") = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "PWD", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("UseWinAuth") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))


            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                lsPassword = HttpContext.Current.Session("Password")

                HttpContext.Current.Session("gs_ConnectStringSQLNative") = "Provider=Microsoft.JET.OLB.4.0ED;" & "Data Source=" & HttpContext.Current.Session("DBName") & ";" & "Jet OLEDB:Database Password=" & lsPassword
                HttpContext.Current.Session("gs_ConnectStringSQLNativeWithoutPassword") = "Provider=Microsoft.JET.OLB.4.0ED;" & "Data Source=" & HttpContext.Current.Session("DBName") & ";"

            Else
                ' Unlike gp_cnGlobal, every provider other than JET is handled as SQL here; no
                ' unknown-provider exit exists. A blank UseWinAuth again counts as "0".
                lsPassword = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))
                If lsPassword.Trim = "" Then
                    lsPassword = "0"
                End If
                'If there is no value in App setting config
                If lsPassword.Trim = "0" Then
                    ' SqlClient strings have no Provider keyword. Apart from that, and the
                    ' Integrated Security form below, they match the OleDb strings built in
                    ' gp_cnGlobal.
                    HttpContext.Current.Session("gs_ConnectStringSQLNative") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD")
                    HttpContext.Current.Session("gs_ConnectStringSQLNativeWithoutPassword") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";"

                Else

                    HttpContext.Current.Session("gs_ConnectStringSQLNative") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";Integrated Security = SSPI;"
                    HttpContext.Current.Session("gs_ConnectStringSQLNativeWithoutPassword") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";Integrated Security = SSPI;"

                End If
            End If

            ' Same configuration check as in gp_cnGlobal: an empty native string or an empty
            ' ProdCode writes the error page and ends the response.
            If HttpContext.Current.Session("gs_ConnectStringSQLNative") = "" Or HttpContext.Current.Session("ProdCode") = "" Then
                lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                    If HttpContext.Current.Session("gs_saPWD") <> "" Then
                        lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                    End If
                    If HttpContext.Current.Session("Password") <> "" Then
                        lsDBConnectionString = If(lsDBConnectionString = "", HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString(), lsDBConnectionString).Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                    End If
                Else
                    lsDBConnectionString = ""
                End If

                lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                lsErrMsg += "<b>Product Code:-</b>  " & HttpContext.Current.Session("ProdCode") & "<BR><BR>"

                lsSolutionMsg = HttpContext.Current.Session("gs_MyProductName") + " is not properly configured, please click on go to Company File Options Link.<br>If the problem still persists, please Contact Technical Support for more Assistance. "

                HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage") & ""))
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        End If

        ' With Flag True this sub only makes sure a SqlConnection object is in the session; it
        ' never opens it. The SQLNative query helpers open their own connections from the session
        ' string.
        If Flag = True Then
            If HttpContext.Current.Session("cnGlobalSQLNative") IsNot Nothing Then
                ' The stored object is kept only when its ConnectionString equals the
                ' password-free native form; otherwise the branch below replaces it.
                If CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection).ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNativeWithoutPassword") Then
                    If CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection).State = ConnectionState.Closed Then

                        Try

                        Catch myException As Exception
                            lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            lsDBConnectionString = ""
                            If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                    If HttpContext.Current.Session("Password") <> "" Then
                                        lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                                    End If
                                Else
                                    If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                        lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                    End If
                                End If
                            Else
                                lsDBConnectionString = ""
                            End If

                            lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                            lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                            lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                            lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                            lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                            HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()

                        End Try

                    End If
                Else
                    ' A new, unopened SqlConnection replaces the session entry. The old object is
                    ' not closed here.
                    lcnGlobalSQLNative = New SqlClient.SqlConnection(HttpContext.Current.Session("gs_ConnectStringSQLNative"))
                    Try

                        HttpContext.Current.Session("cnGlobalSQLNative") = lcnGlobalSQLNative
                    Catch myException As OleDb.OleDbException

                        lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        lsDBConnectionString = ""
                        If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                If HttpContext.Current.Session("Password") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                                End If
                            Else
                                If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                End If
                            End If
                        Else
                            lsDBConnectionString = ""
                        End If


                        lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                        lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                        lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                        lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"


                        lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"


                        HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                        HttpContext.Current.Response.End()
                    End Try
                End If

            Else
                ' On the first call in a session no twin exists yet, so an unopened one is created
                ' and stored.
                lcnGlobalSQLNative = New SqlClient.SqlConnection(HttpContext.Current.Session("gs_ConnectStringSQLNative"))
                Try

                    HttpContext.Current.Session("cnGlobalSQLNative") = lcnGlobalSQLNative
                Catch myException As OleDb.OleDbException

                    'WUS-517
                    'Captured specific exception if Password is not as expectation in case of jet & WinAuth is in case of SQL
                    If HttpContext.Current.Session("gs_DataProvider") = "JET" Then
                        If myException.Message.ToLower.Contains("not a valid password") Then
                            lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            lsDBConnectionString = ""
                            If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                                If HttpContext.Current.Session("Password") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                                End If
                            Else
                                lsDBConnectionString = ""
                            End If
                            lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                            lsErrMsg += "Your data file password is incorrect. "

                            lsSolutionMsg = "If you are administrator, please click on below link and open your existing data file."""
                            lsSolutionMsg += "To open data file, you will be prompted with Windows Authentication Login.<BR>"
                            HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()
                        End If

                    Else
                        If myException.Message.ToLower.Contains("login failed for user") Then
                            lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            lsDBConnectionString = ""
                            If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                                If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                    lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                End If
                            Else
                                lsDBConnectionString = ""
                            End If
                            lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                            lsErrMsg += "Your database password is incorrect. "


                            lsSolutionMsg = "If you are administrator, please click on below link and open your existing data file."""
                            lsSolutionMsg += "To open database screen, you will be prompted with Windows Authentication Logon Dialog.<BR>"
                            HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()
                        End If

                    End If
                    lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    lsDBConnectionString = ""
                    If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                            If HttpContext.Current.Session("Password") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                            End If
                        Else
                            If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                            End If
                        End If
                    Else
                        lsDBConnectionString = ""
                    End If
                    lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                    lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                    lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                    lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                    lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                    HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                    HttpContext.Current.Response.End()
                Catch myException As Exception
                    lsErrMsg = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    lsDBConnectionString = ""
                    If HttpContext.Current.Session("gs_ConnectStringSQLNative") <> "" Then
                        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                            If HttpContext.Current.Session("Password") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                            End If
                        Else
                            If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                lsDBConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                            End If
                        End If
                    Else
                        lsDBConnectionString = ""
                    End If
                    lsErrMsg = lsErrMsg & "Database Connection String : " & lsDBConnectionString & "<BR>"
                    lsErrMsg += "Error Message:-  " & myException.Message & "<BR>"
                    lsErrMsg += "Error Stack Trace :-  " & myException.StackTrace & "<BR>"
                    lsErrMsg += "Error Source :-  " & myException.Source & "<BR><BR><BR>"

                    lsSolutionMsg = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                    HttpContext.Current.Response.Write(mdlWebUI.gf_BuildHTMLErrMsg(lsErrMsg, lsSolutionMsg, HttpContext.Current.Session("strAdminPage")))
                    HttpContext.Current.Response.End()
                End Try
            End If
        Else
            ' Flag False closes the twin if it is open and leaves it in the session.
            If HttpContext.Current.Session("cnGlobalSQLNative") IsNot Nothing Then

                If CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection).State = ConnectionState.Open Then
                    CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection).Close()
                End If
            End If
        End If
        ' This check runs on the twin, but when gp_cnGlobal made the call, it runs its own
        ' IsSQL2000 check afterwards and its value is the one left in the session.
        HttpContext.Current.Session("IsSQL2000") = False
        If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
            If HttpContext.Current.Session("cnGlobalSQLNative") IsNot Nothing Then
                If CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection).State = ConnectionState.Open Then
                    Dim lsCnVersion As String = CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection).ServerVersion
                    If lsCnVersion.StartsWith("08.") Then
                        HttpContext.Current.Session("IsSQL2000") = True
                    End If
                End If
            End If
        End If


    End Sub
    ''' <summary>
    ''' Runs a statement on the caller's connection inside the caller's transaction. The connection
    ''' is never opened here, so it must already be open; otherwise ExecuteNonQuery throws, the
    ''' error is logged and -1 is returned. This overload ignores the provider setting and
    ''' BQCommandTimeOut.
    ''' </summary>
    Public Function gf_ExecuteQuery(ByVal pString As String, ByRef pCN As OleDb.OleDbConnection, ByRef tTransaction As OleDbTransaction) As Integer
        Try
            ' The Trim is inside the Try, so a Nothing statement is logged and gives -1 instead of
            ' throwing to the caller.
            If String.IsNullOrEmpty(pString.Trim) Then Return -1
            Dim lcmQry As New OleDb.OleDbCommand
            With lcmQry
                .Connection = pCN
                .Transaction = tTransaction
                .CommandType = CommandType.Text
                ' The timeout is fixed at 90 seconds for this overload.
                .CommandTimeout = 90
                .CommandText = pString
            End With
            ' ExecuteNonQuery returns the number of affected rows, and -1 for statements that
            ' report no row count. So -1 does not by itself mean failure.
            Return lcmQry.ExecuteNonQuery()
        Catch ex As Exception
            ' Only the exception is logged here; the statement text and connection are not added
            ' as context.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Runs a statement without a transaction and returns ExecuteNonQuery's count, or -1 on a blank
    ''' statement or a failure. A Nothing statement throws at the Trim check before any handling.
    ''' </summary>
    Public Function gf_ExecuteQuery(pCN As OleDb.OleDbConnection, ByVal pString As String) As Integer
        Dim lnResult As Integer = -1 'lnResult indicate that execute query with exception.
        Dim lcmQry As OleDb.OleDbCommand

        If pString.Trim = "" Then
            Return lnResult
        End If

        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' For SQL, pCN is not used; the statement runs on a new SqlClient connection opened by
            ' gf_ExecuteQuerySQLNative.
            Return gf_ExecuteQuerySQLNative(HttpContext.Current.Session("cnGlobalSQLNative"), pString)
        Else
            If Not pCN Is Nothing Then
                ' A closed pCN is opened and then left open for the caller.
                If pCN.State = ConnectionState.Closed Then
                    pCN.Open()
                End If
            Else
                ' A Nothing pCN falls back to the session connection. Because pCN is passed ByVal,
                ' the caller's variable stays Nothing. gp_cnGlobal can end the response here if
                ' the configuration is bad.
                gp_cnGlobal(True)
                pCN = HttpContext.Current.Session("cnGlobal")
            End If
            lcmQry = New OleDb.OleDbCommand(pString, pCN)
            ' BQCommandTimeOut, in seconds, applies when set; otherwise OleDbCommand's default of
            ' 30 seconds stays in force.
            If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
                lcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
            End If
            Try
                lnResult = lcmQry.ExecuteNonQuery()
            Catch myException As Exception
                ' An exception whose message contains "DROP VIEW" in any case is not logged, so
                ' expected drop failures stay out of the log. The result is still -1.
                If Not myException.Message.ToUpper.Contains("DROP VIEW") Then 'WUS-2151- dont log error for dropview
                    gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(pCN.ConnectionString))
                End If
            Finally
                lcmQry = Nothing
            End Try
        End If
        Return lnResult
    End Function

    ''' <summary>
    ''' pCN is not used. Each call opens its own SqlConnection from gs_ConnectStringSQLNative and
    ''' closes it before returning, so consecutive calls share no transaction, and a local temporary
    ''' table made by one call is not visible to the next.
    ''' </summary>
    Public Function gf_ExecuteQuerySQLNative(pCN As SqlClient.SqlConnection, ByVal pString As String) As Integer
        Dim lnResult As Integer = -1 'lnResult indicate that execute query with exception.
        Dim lcmQry As SqlClient.SqlCommand
        Dim lcnGlobalSQLNative As SqlClient.SqlConnection

        If pString.Trim = "" Then
            Return lnResult
        End If
        lcnGlobalSQLNative = New SqlClient.SqlConnection

        ' The command is attached to the connection object before the string is set. This works
        ' because the string is read only when Open runs inside the Try.
        lcmQry = New SqlClient.SqlCommand(pString, lcnGlobalSQLNative)
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            lcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If

        Try
            ' An empty or missing session string makes Open throw. The error is logged and -1 is
            ' returned.
            lcnGlobalSQLNative.ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative")
            lcnGlobalSQLNative.Open()
            lnResult = lcmQry.ExecuteNonQuery()
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(lcnGlobalSQLNative.ConnectionString))
        Finally
            lcmQry = Nothing
            ' The Finally closes and disposes the connection on every path, so each call gives its
            ' connection back.
            lcnGlobalSQLNative.Close()
            lcnGlobalSQLNative.Dispose()
            lcnGlobalSQLNative = Nothing
        End Try
        Return lnResult
    End Function


    ''' <summary>
    ''' Returns the first column of the first row as text. Blank statements, NULL, an empty result
    ''' and any failure all give "", so callers cannot tell these cases apart.
    ''' </summary>
    Public Function gf_ExecuteQueryScalar(ByVal pString As String, ByVal pCN As OleDb.OleDbConnection) As String
        Dim lsResult As String
        Dim lobjResult As Object

        If pString.Trim = String.Empty Then
            Return String.Empty

        End If

        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' For SQL, pCN is not used; the query runs on a new SqlClient connection opened by
            ' gf_ExecuteQueryScalarSQLNative.
            Return gf_ExecuteQueryScalarSQLNative(pString, HttpContext.Current.Session("cnGlobalSQLNative"))
        Else

            If Not pCN Is Nothing Then
                If pCN.State = ConnectionState.Closed Then
                    ' pCN is opened when closed and left open. A Nothing pCN is replaced by the
                    ' session connection for this call only, as in gf_ExecuteQuery.
                    pCN.Open()
                End If
            Else
                gp_cnGlobal(True)
                pCN = HttpContext.Current.Session("cnGlobal")
            End If

            Dim lcmQry As New OleDb.OleDbCommand(pString, pCN)
            If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
                lcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
            End If
            Try
                lobjResult = lcmQry.ExecuteScalar

                ' ExecuteScalar gives Nothing when no row comes back and DBNull for a NULL value;
                ' both are turned into "" before ToString.
                If IsDBNull(lobjResult) Or lobjResult Is Nothing Then lobjResult = ""
                lsResult = lobjResult.ToString
                Return lsResult
            Catch myException As Exception
                gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(pCN.ConnectionString))
                Return String.Empty
            Finally
                lcmQry = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Scalar query on a connection of its own built from gs_ConnectStringSQLNative, with the same
    ''' "" results for NULL, no row, blank text and errors. pCN is not used.
    ''' </summary>
    Public Function gf_ExecuteQueryScalarSQLNative(ByVal pString As String, ByVal pCN As SqlClient.SqlConnection) As String
        Dim lsResult As String
        Dim lobjResult As Object
        Dim lcnGlobalSQLNative As SqlClient.SqlConnection

        If pString.Trim = String.Empty Then
            Return String.Empty

        End If
        lcnGlobalSQLNative = New SqlClient.SqlConnection
        Dim lcmQry As New SqlClient.SqlCommand(pString, lcnGlobalSQLNative)

        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            lcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Try
            ' The string is assigned inside the Try, so a missing session string is logged and
            ' gives "" instead of throwing.
            lcnGlobalSQLNative.ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative")
            lcnGlobalSQLNative.Open()

            lobjResult = lcmQry.ExecuteScalar
            If IsDBNull(lobjResult) Or lobjResult Is Nothing Then lobjResult = ""
            lsResult = lobjResult.ToString
            Return lsResult
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(lcnGlobalSQLNative.ConnectionString))
            Return String.Empty
        Finally
            lcmQry = Nothing
            ' The Finally closes and disposes the connection after either return, since a Return
            ' inside Try still runs the Finally.
            lcnGlobalSQLNative.Close()
            lcnGlobalSQLNative.Dispose()
            lcnGlobalSQLNative = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Numeric form of the scalar query. It returns 0 for a blank statement, NULL, no row, a value
    ''' that cannot be converted and any query error, so 0 is ambiguous.
    ''' </summary>
    Public Function gf_ExecuteQueryScalar(ByVal pString As String, ByVal pCN As OleDb.OleDbConnection, pdataType As String) As Double
        Dim ldblResult As Double
        Dim lobjResult As Object
        If pString.Trim = String.Empty Then
            Return 0

        End If
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' For SQL the work goes to the SqlClient overload; pCN plays no part on that path.
            Return gf_ExecuteQueryScalarSQLNative(pString, HttpContext.Current.Session("cnGlobalSQLNative"), pdataType)
        Else
            If Not pCN Is Nothing Then
                If pCN.State = ConnectionState.Closed Then
                    pCN.Open()
                End If
            Else
                gp_cnGlobal(True)
                pCN = HttpContext.Current.Session("cnGlobal")
            End If

            Dim lcmQry As New OleDb.OleDbCommand(pString, pCN)
            If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
                lcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
            End If
            Try
                lobjResult = lcmQry.ExecuteScalar
                If IsDBNull(lobjResult) Or lobjResult Is Nothing Then
                    ldblResult = 0
                Else
                    ldblResult = Convert.ToDouble(lobjResult)
                End If
                Return ldblResult

            Catch myException As Exception
                gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(pCN.ConnectionString))
                Return 0
            Finally
                lcmQry = Nothing
            End Try
        End If
    End Function
    ''' <summary>
    ''' SqlClient form of the numeric scalar query, with a connection of its own opened and closed
    ''' per call; pCN is not used.
    ''' </summary>
    Public Function gf_ExecuteQueryScalarSQLNative(ByVal pString As String, ByVal pCN As SqlClient.SqlConnection, pdataType As String) As Double
        Dim ldblResult As Double
        Dim lobjResult As Object
        Dim lcnGlobalSQLNative As SqlClient.SqlConnection

        ' A blank statement returns 0 before any connection is created.
        If pString.Trim = "" Then
            Return 0
        End If
        If pString.Trim = String.Empty Then
            Return String.Empty

        End If
        lcnGlobalSQLNative = New SqlClient.SqlConnection
        Dim lcmQry As New SqlClient.SqlCommand(pString, lcnGlobalSQLNative)
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            lcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Try
            ' The session string is read at call time, so it reflects the last connection setup in
            ' this session.
            lcnGlobalSQLNative.ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative")
            lcnGlobalSQLNative.Open()

            lobjResult = lcmQry.ExecuteScalar
            If IsDBNull(lobjResult) Or lobjResult Is Nothing Then
                ldblResult = 0
            Else
                ' The conversion follows the same rules as the OleDb overload: numbers directly,
                ' strings by the current culture, and 0 with a log entry when conversion throws.
                ldblResult = Convert.ToDouble(lobjResult)
            End If
            Return ldblResult

        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(lcnGlobalSQLNative.ConnectionString))
            Return 0
        Finally
            lcmQry = Nothing
            lcnGlobalSQLNative.Close()
            lcnGlobalSQLNative.Dispose()
            lcnGlobalSQLNative = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataTable named "WS" from a query, either one page of rows or all rows up to an
    ''' optional cap. A blank query or a failure that survives one retry returns Nothing.
    ''' </summary>
    Public Function gf_GetDataTable(ByRef pcnGlobal As OleDb.OleDbConnection, ByVal pSQL As String, Optional ByVal pCurrentPage As Short = 0, Optional ByVal pPageSize As Short = 0, Optional ByVal maxRecords As Integer = 0, Optional GetAllRows As Boolean = False) As DataTable
        Dim sSQL As String

        If pSQL.Trim = "" Then
            Return Nothing
        End If

        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' For SQL, pcnGlobal is not used; the session twin is passed on, and the SQLNative
            ' version rewrites its connection string before filling.
            Return gf_GetDataTableSQLNative(CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection), pSQL, pCurrentPage, pPageSize, maxRecords, GetAllRows)
        End If
        Dim LcmQry As OleDb.OleDbCommand
        LcmQry = New OleDb.OleDbCommand
        LcmQry.CommandText = pSQL
        LcmQry.Connection = pcnGlobal
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            LcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        ' The adapter opens a closed connection for Fill and closes it afterwards; a connection
        ' that is already open is left open.
        Dim ladpComm As New OleDbDataAdapter(LcmQry)
        Dim lcmDs As New DataSet
        Dim lcmDt As New DataTable
        Dim nStartRecord As Integer

        Try

            lcmDt = Nothing
            ' The page number is widened to Integer before multiplying, so offsets past 32767,
            ' such as page 400 of 100 rows (40000), are computed without overflow.
            nStartRecord = CInt(pCurrentPage) * pPageSize
            ' Constraint checking is turned off, so rows load even if they would break a key or
            ' uniqueness rule in the set.
            lcmDs.EnforceConstraints = False
            ' GetAllRows ignores pCurrentPage and pPageSize and starts from the first row.
            If GetAllRows Then
                If maxRecords > 0 Then
                    Try
                        ' maxRecords caps the rows taken. Example: maxRecords 500 on a 2000-row
                        ' result gives rows 0–499.
                        ladpComm.Fill(lcmDs, 0, maxRecords, "WS")
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, pSQL & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
                        ' A failed Fill is logged, and after a one-second pause it is tried once
                        ' more. A second failure goes to the outer Catch, is logged again, and the
                        ' function returns Nothing.
                        Threading.Thread.Sleep(1000)
                        ladpComm.Fill(lcmDs, 0, maxRecords, "WS")
                    End Try
                Else
                    Try
                        ladpComm.Fill(lcmDs, "WS")
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, pSQL & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
                        Threading.Thread.Sleep(1000)
                        ladpComm.Fill(lcmDs, "WS")
                    End Try
                End If
                lcmDt = lcmDs.Tables("WS")
            Else
                Try
                    ' Pages count from zero. Example: page 2 with size 25 starts at row 50 and
                    ' takes rows 50–74. With the defaults (page 0, size 0) the start is 0 and a
                    ' max of 0 makes Fill take every row.
                    ladpComm.Fill(lcmDs, nStartRecord, pPageSize, "WS")
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, pSQL & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
                    Threading.Thread.Sleep(1000)
                    ladpComm.Fill(lcmDs, nStartRecord, pPageSize, "WS")
                End Try
                lcmDt = lcmDs.Tables("WS")
            End If
            Return lcmDt
        Catch myException As Exception
            ' This Catch also logs the failure of a retry, so one bad query can leave two log
            ' entries.
            gp_LogExceptionHandler(myException, False, pSQL & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
            Return Nothing
        Finally
            lcmDs.Dispose()
            ladpComm.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Fills a whole result set without paging. A blank query or any failure returns Nothing; there
    ''' is no retry.
    ''' </summary>
    Public Function gf_GetDataTable2(ByRef pcnGlobal As OleDb.OleDbConnection, ByVal pSQL As String, Optional ByVal pAddToDataset As Boolean = True) As DataTable
        Dim sSQL As String

        If pSQL.Trim = "" Then
            Return Nothing
        End If

        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' For SQL, pcnGlobal is not used and the session twin is passed on instead.
            Return gf_GetDataTable2SQLNative(CType(HttpContext.Current.Session("cnGlobalSQLNative"), SqlClient.SqlConnection), pSQL, pAddToDataset)
        End If
        Dim LcmQry As OleDb.OleDbCommand
        LcmQry = New OleDb.OleDbCommand
        LcmQry.CommandText = pSQL
        LcmQry.Connection = pcnGlobal
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            LcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Dim ladpComm As New OleDbDataAdapter(LcmQry)
        Dim lcmDs As New DataSet
        Dim lcmDt As New DataTable

        Try
            lcmDs.EnforceConstraints = False
            ' With pAddToDataset True, the table is created inside the DataSet under the name
            ' "WS"; otherwise the adapter fills the standalone table made above.
            If pAddToDataset Then
                ladpComm.Fill(lcmDs, "WS")
                lcmDt = lcmDs.Tables("WS")
            Else
                ' The standalone table does not belong to the DataSet that the Finally disposes.
                ladpComm.Fill(lcmDt)
            End If
            Return lcmDt

        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pSQL & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
            Return Nothing
        Finally
            lcmDs.Dispose()
            ladpComm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same paging and row-cap rules as gf_GetDataTable, without the retry.
    ''' </summary>
    Public Function gf_GetDataTableSQLNative(ByRef pcnGlobalSQLNative As SqlClient.SqlConnection, ByVal pSQL As String, ByVal pCurrentPage As Short, ByVal pPageSize As Short, ByVal maxRecords As Integer, Optional GetAllRows As Boolean = False) As DataTable
        Dim sSQL As String

        If pSQL.Trim = "" Then
            Return Nothing
        End If

        Dim LcmQry As SqlClient.SqlCommand
        LcmQry = New SqlClient.SqlCommand
        LcmQry.CommandText = pSQL
        LcmQry.Connection = pcnGlobalSQLNative
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            LcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Dim ladpComm As New SqlClient.SqlDataAdapter(LcmQry)
        Dim lcmDs As New DataSet
        Dim lcmDt As New DataTable
        Dim nStartRecord As Integer
        ' The page start is computed before the Try, using the same zero-based, widened
        ' calculation as the OleDb version.
        nStartRecord = CInt(pCurrentPage) * pPageSize
        Try
            ' The passed connection's string is replaced by the session string on every call.
            ' SqlConnection refuses a new ConnectionString while open, so an open connection makes
            ' this throw, and the function logs the error and returns Nothing.
            pcnGlobalSQLNative.ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative")
            lcmDs.EnforceConstraints = False
            If GetAllRows Then
                If maxRecords > 0 Then
                    ' A positive maxRecords caps the rows from the first row; 0 or less takes
                    ' every row.
                    ladpComm.Fill(lcmDs, 0, maxRecords, "WS")
                Else
                    ladpComm.Fill(lcmDs, "WS")
                End If
                lcmDt = lcmDs.Tables("WS")
            Else

                ' Without GetAllRows, Fill skips nStartRecord rows and takes pPageSize rows, where
                ' a page size of 0 means every remaining row.
                ladpComm.Fill(lcmDs, nStartRecord, pPageSize, "WS") 'WU-2425, WU-2427
                lcmDt = lcmDs.Tables("WS")
            End If
            Return lcmDt
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pSQL & vbCrLf & gf_MaskConnectionString(pcnGlobalSQLNative.ConnectionString))
            Return Nothing
        Finally
            lcmDs.Dispose()
            ladpComm.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Like gf_GetDataTable2 but on SqlClient. There is no blank-query check, so blank text reaches
    ''' Fill, fails there, and the function returns Nothing.
    ''' </summary>
    Public Function gf_GetDataTable2SQLNative(ByRef pcnGlobalSQLNative As SqlClient.SqlConnection, ByVal SQL As String, Optional ByVal pAddToDataset As Boolean = True) As DataTable

        Dim LcmQry As New SqlClient.SqlCommand
        LcmQry.CommandText = SQL
        LcmQry.Connection = pcnGlobalSQLNative
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            LcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Dim ladpComm As New SqlClient.SqlDataAdapter(LcmQry)
        Dim lcmDs As New DataSet
        Dim lcmDt As New DataTable

        Try
            ' As in gf_GetDataTableSQLNative, the connection's string is reset from the session,
            ' so the connection must be closed on entry.
            pcnGlobalSQLNative.ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative")
            lcmDs.EnforceConstraints = False
            If pAddToDataset Then
                ladpComm.Fill(lcmDs, "WS")
                lcmDt = lcmDs.Tables("WS")
            Else
                ' This table is filled on its own, outside the DataSet that is disposed below.
                ladpComm.Fill(lcmDt)
            End If
            Return lcmDt
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, SQL & vbCrLf & gf_MaskConnectionString(pcnGlobalSQLNative.ConnectionString))
            Return Nothing
        Finally
            lcmDs.Dispose()
            ladpComm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns an open data reader on a new connection of its own; pCN is not used. Opening the
    ''' connection is outside the Try, so an open failure is thrown to the caller.
    ''' </summary>
    Public Function gf_ExecuteReader(sSQL As String, ByVal pCN As OleDb.OleDbConnection) As IDataReader

        Dim LcmQry As OleDb.OleDbCommand
        Dim LcnGlobal As OleDb.OleDbConnection
        Dim lrdrTemp As IDataReader

        If sSQL.Trim = "" Then
            Return Nothing
        End If

        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' For SQL the reader comes from gf_ExecuteReaderSQLNative, opened from the SqlClient
            ' session string.
            Return gf_ExecuteReaderSQLNative(sSQL, HttpContext.Current.Session("cnGlobalSQLNative"))
        End If

        LcnGlobal = New OleDb.OleDbConnection
        ' The full OleDb session string is used, so a connection made this way can authenticate
        ' with the data-file password.
        LcnGlobal.ConnectionString = HttpContext.Current.Session("gs_ConnectString")
        LcnGlobal.Open()

        LcmQry = New OleDb.OleDbCommand
        LcmQry.CommandText = sSQL
        LcmQry.Connection = LcnGlobal
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            LcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Try
            ' With CommandBehavior.CloseConnection, closing the reader also closes the private
            ' connection. Callers must close or dispose every reader they get, or the connection
            ' stays open.
            lrdrTemp = LcmQry.ExecuteReader(CommandBehavior.CloseConnection)
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, sSQL & vbCrLf & gf_MaskConnectionString(LcnGlobal.ConnectionString))
            ' When the command fails, the connection is closed and disposed here, and the
            ' unassigned reader variable makes the function return Nothing.
            LcnGlobal.Close()
            LcnGlobal.Dispose()
        End Try

        Return lrdrTemp

    End Function

    ''' <summary>
    ''' SqlClient version of gf_ExecuteReader, with the same ownership rules: pCN is not used, open
    ''' failures are thrown to the caller, and closing the reader closes the connection.
    ''' </summary>
    Public Function gf_ExecuteReaderSQLNative(pSQL As String, ByVal pCN As SqlClient.SqlConnection) As IDataReader

        Dim LcmQry As SqlClient.SqlCommand
        Dim lcnGlobalSQLNative As SqlClient.SqlConnection
        Dim lrdrTemp As IDataReader

        If pSQL.Trim = "" Then
            Return Nothing
        End If

        lcnGlobalSQLNative = New SqlClient.SqlConnection
        lcnGlobalSQLNative.ConnectionString = HttpContext.Current.Session("gs_ConnectStringSQLNative")
        lcnGlobalSQLNative.Open()

        LcmQry = New SqlClient.SqlCommand
        LcmQry.CommandText = pSQL
        LcmQry.Connection = lcnGlobalSQLNative
        If Not HttpContext.Current.Session("BQCommandTimeOut") Is Nothing Then
            LcmQry.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
        End If
        Try
            ' The reader owns the connection from here on; only a failed ExecuteReader closes it
            ' in this function.
            lrdrTemp = LcmQry.ExecuteReader(CommandBehavior.CloseConnection)
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pSQL & vbCrLf & gf_MaskConnectionString(lcnGlobalSQLNative.ConnectionString))
            lcnGlobalSQLNative.Close()
            lcnGlobalSQLNative.Dispose()
        End Try

        Return lrdrTemp

    End Function
    'Related to Payment Void Functionality
    Public Function gf_DeleteRecord(ByVal ls_FieldValue As String, ByVal ls_FieldType As String, ByVal ls_FieldName As String, ByVal ls_TableName As String, ByVal ls_DataProvider As String, ByRef pCN As OleDb.OleDbConnection) As Short

        ' Deletes the rows where ls_FieldName equals ls_FieldValue. Returns 1 when any argument is
        ' empty, the field type is not GUID or Integer, or the value does not parse as its
        ' declared type, otherwise 0. The 0 does not
        ' reflect how many rows were removed or whether the statement succeeded. Table and field
        ' names are inserted as given.
        Dim ls_SQL_Statement As String
        Dim lnAffectedRows As Integer

        ' ls_DataProvider must not be empty, even though it only chooses the GUID literal syntax.
        If ls_FieldValue = "" Or ls_FieldType = "" Or ls_FieldName = "" Or ls_TableName = "" Or ls_DataProvider = "" Then
            Return 1
        End If

        ' The table and field names are pasted into the statement as given, so they must be valid
        ' identifiers for the target database.
        ls_SQL_Statement = "DELETE FROM " & ls_TableName & " "
        Select Case ls_FieldType
            Case "GUID"
                Dim lgFieldValue As Guid
                ' Guid.TryParse only checks the format; the value inserted into the statement is
                ' the original text, not the parsed Guid.
                If Not Guid.TryParse(ls_FieldValue, lgFieldValue) Then Return 1
                If UCase(ls_DataProvider) = "JET" Then
                    ' For JET the value is written as a braced GUID literal inside the braced guid
                    ' form.
                    ls_SQL_Statement += "WHERE " & ls_FieldName & " = {guid {" & ls_FieldValue & "}};"
                Else
                    ' Other providers get the GUID as a quoted string wrapped in braces.
                    ls_SQL_Statement += "WHERE " & ls_FieldName & " = '{" & ls_FieldValue & "}';"
                End If
            Case "Integer"
                Dim lnFieldValue As Long
                ' Long.TryParse allows a sign and surrounding spaces; the original text is
                ' inserted, so " 42" appears with its space.
                If Not Long.TryParse(ls_FieldValue, lnFieldValue) Then Return 1
                ls_SQL_Statement += "WHERE " & ls_FieldName & " = " & ls_FieldValue & ";"
            Case Else
                Return 1
        End Select

        ' This goes through gf_ExecuteQuery, so under the SQL provider the delete runs on a new
        ' SqlClient connection and pCN is not used.
        lnAffectedRows = gf_ExecuteQuery(pCN, ls_SQL_Statement)

        Return 0
    End Function
    'Related to Payment Void Functionality
    Public Function gf_DeleteRecord(ByVal ls_FieldValue As String, ByVal ls_FieldName As String, ByVal ls_TableName As String, ByVal ls_DataProvider As String, ByRef pCN As OleDb.OleDbConnection) As Short

        Dim ls_SQL_Statement As String
        Dim lnAffectedRows As Integer

        ' Only the value, field and table must be non-empty in this overload; the value is always
        ' written as a quoted string.
        If ls_FieldValue = "" Or ls_FieldName = "" Or ls_TableName = "" Then
            Return 1
        End If

        ls_SQL_Statement = "DELETE FROM " & ls_TableName & " "


        ' Single quotes are doubled so they stay inside the literal. Example: O'Brien is written
        ' as 'O''Brien'.
        ls_SQL_Statement += "WHERE " & ls_FieldName & " = '" & ls_FieldValue.Replace("'", "''") & "';"

        ' As in the typed overload, the delete goes through gf_ExecuteQuery, and the fixed 0
        ' returned below does not reflect its result.
        lnAffectedRows = gf_ExecuteQuery(pCN, ls_SQL_Statement)

        Return 0
    End Function
    ''' <summary>
    ''' Runs a scalar query on the caller's SqlConnection, opening it if closed. With pCloseCon True
    ''' the connection is closed after the query runs, whether or not it succeeds. NULL, no row, a query error and a Nothing
    ''' pCN all give "". A failure while opening is logged and the function returns Nothing instead.
    ''' No CommandTimeout is set, so SqlCommand's 30-second default applies.
    ''' </summary>
    Public Function gf_ExecuteQueryScalarNativeCore(ByVal pString As String, ByVal pCN As SqlClient.SqlConnection, Optional ByVal pCloseCon As Boolean = True) As String
        Dim lsResult As String
        Dim lobjResult As Object

        If pString.Trim = String.Empty Then Return String.Empty

        Try

            If Not pCN Is Nothing Then
                ' Only a closed connection is opened. A connection in any other state is used as
                ' it is.
                If pCN.State = ConnectionState.Closed Then pCN.Open()
                Dim lcmQry As New SqlClient.SqlCommand(pString, pCN)
                Try
                    lobjResult = lcmQry.ExecuteScalar

                    If IsDBNull(lobjResult) Or lobjResult Is Nothing Then lobjResult = ""
                    lcmQry = Nothing
                    If pCloseCon Then
                        pCN.Close()
                        ' Setting pCN to Nothing clears only this ByVal copy; the caller's
                        ' variable still points to the now closed connection.
                        pCN = Nothing
                    End If
                    lsResult = lobjResult.ToString
                    Return lsResult
                Catch myException As Exception
                    gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(pCN.ConnectionString))
                    ' On a query error the connection is closed only when pCloseCon asks for it,
                    ' so with False the caller's connection stays open after a failure.
                    If pCloseCon AndAlso pCN IsNot Nothing Then pCN.Close()
                    Return String.Empty
                End Try
            End If
            Return String.Empty
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pString)
        End Try

    End Function
    ''' <summary>
    ''' Runs a statement on the caller's SqlConnection, opening it when closed. It returns the
    ''' affected-row count or -1. A blank statement and a Nothing connection are each logged as
    ''' errors.
    ''' </summary>
    Public Function gf_ExecuteQueryNativeCore(ByVal pcnGlobal As SqlClient.SqlConnection, ByVal pString As String, Optional ByVal pCloseConnection As Boolean = True) As Integer

        Dim lnResult As Integer = -1 'lnResult indicate that execute query with exception.

        If pString.Trim = "" Then
            ' A blank statement is logged as an error of its own, so it shows up in the log
            ' instead of failing silently.
            gp_LogExceptionHandler(New Exception("gf_ExecuteQueryNativeCore - No SQL Query Value in pString"), False, pString)
            Return lnResult
        End If

        Try
            If Not pcnGlobal Is Nothing Then
                ' Open is inside the outer Try, so a failed open is logged by the outer Catch and
                ' -1 is returned.
                If pcnGlobal.State = ConnectionState.Closed Then pcnGlobal.Open()
                Dim lcmQry As New SqlClient.SqlCommand(pString, pcnGlobal)
                Try
                    lnResult = lcmQry.ExecuteNonQuery()
                Catch myException As Exception
                    gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
                Finally
                    lcmQry = Nothing
                    ' The Finally closes the connection on success and on error alike when
                    ' pCloseConnection is True. With False, the caller keeps it open.
                    If pCloseConnection Then
                        If Not pcnGlobal Is Nothing Then
                            pcnGlobal.Close()
                            ' Only this ByVal copy is set to Nothing; the caller's variable still
                            ' refers to the closed connection.
                            pcnGlobal = Nothing
                        End If
                    End If
                End Try
            Else
                gp_LogExceptionHandler(New Exception("gf_ExecuteQueryNativeCore - No Connection Object"), False, pString)
            End If
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, pString & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
        End Try

        Return lnResult

    End Function
    ''' <summary>
    ''' pCN and ConnectionDBType are not used. The query always runs on a new host connection from
    ''' gp_cnGlobalHost, which the core call closes after the query. If no host connection
    ''' could be built, the result is "".
    ''' </summary>
    Public Function gf_ExecuteQueryScalarNative(ByVal pString As String, ByVal pCN As SqlClient.SqlConnection, Optional ConnectionDBType As String = "HOSTDB") As String
        Dim lsResult As Object = String.Empty

        If pString.Trim <> "" Then
            Try
                ' gp_cnGlobalHost returns a new host connection on each call, and passing True
                ' makes the core close it after the query.
                lsResult = gf_ExecuteQueryScalarNativeCore(pString, gp_cnGlobalHost(True), True)
            Catch myException As Exception
                ' If the core returns Nothing after a failed open, that value is passed back
                ' unchanged.
                gp_LogExceptionHandler(myException, False, pString)
            End Try
        End If

        Return lsResult
    End Function
    ''' <summary>
    ''' Fills a DataTable named "WS" on the caller's SqlConnection, using the same paging and
    ''' row-cap rules as gf_GetDataTable without a retry. It closes that connection on every path.
    ''' </summary>
    Public Function gf_GetDataTableNativeCore(ByVal pcnGlobal As SqlClient.SqlConnection, ByVal SQL As String, ByVal pCurrentPage As Short, ByVal pPageSize As Short, ByVal maxRecords As Integer, Optional GetAllRows As Boolean = False, Optional ConnectionDBType As String = "HOSTDB") As DataTable

        If SQL.Trim = "" Then
            Return Nothing
        End If

        Dim lcmDs As New DataSet
        Dim lcmDt As New DataTable
        Dim nStartRecord As Integer
        ' The page number is widened to Integer, so offsets past 32767 do not overflow.
        nStartRecord = CInt(pCurrentPage) * pPageSize
        Dim adpComm As SqlClient.SqlDataAdapter
        ' The adapter opens the connection for Fill if it is closed. The connection's current
        ' string is used as it is; it is not replaced from the session.
        adpComm = New SqlClient.SqlDataAdapter(SQL, pcnGlobal)
        Try
            lcmDs.EnforceConstraints = False

            ' GetAllRows reads from the first row, capped by a positive maxRecords; otherwise Fill
            ' takes one page from nStartRecord.
            If GetAllRows Then
                If maxRecords > 0 Then
                    adpComm.Fill(lcmDs, 0, maxRecords, "WS")
                Else
                    adpComm.Fill(lcmDs, "WS")
                End If
                lcmDt = lcmDs.Tables("WS")
                Return lcmDt
            Else
                adpComm.Fill(lcmDs, nStartRecord, pPageSize, "WS")
                lcmDt = lcmDs.Tables("WS")
                Return lcmDt
            End If


        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, SQL & vbCrLf & gf_MaskConnectionString(pcnGlobal.ConnectionString))
            Return Nothing
        Finally
            ' The table and its DataSet are disposed after the return value has been set, just
            ' before control goes back to the caller.
            If Not lcmDt Is Nothing Then lcmDt.Dispose()
            If Not lcmDs Is Nothing Then lcmDs.Dispose()
            If Not adpComm Is Nothing Then adpComm.Dispose()
            ' The caller's connection is closed on every path, so it cannot stay open between
            ' calls. Setting it to Nothing affects only the local ByVal copy.
            pcnGlobal.Close()
            pcnGlobal = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns a new, unopened SqlConnection to the host database on each call. The caller owns it
    ''' and must close it. Any setup failure is logged and the function returns Nothing.
    ''' </summary>
    Public Function gp_cnGlobalHost(Optional Flag As Boolean = True) As SqlClient.SqlConnection
        Dim lcnGlobalSQLNative As SqlClient.SqlConnection = Nothing
        Dim lsErrMsg As String = ""
        Dim lsSolutionMsg As String = ""
        Dim lsQuery As String = ""
        Dim lsDBConnectionString As String = ""
        Dim lsPassword As String = ""

        Try


            ' The four host settings are copied from web.config into the session only while no
            ' host string exists; after the first successful call the session copies are reused.
            If HttpContext.Current.Session("gs_HostConnectString") Is Nothing AndAlso HttpContext.Current.Session("gs_HostConnectString") & "" = "" Then
                ' A missing app setting makes ToString throw on Nothing. The Catch logs it and the
                ' function returns Nothing.
                HttpContext.Current.Session("gs_HostServerName") = System.Web.Configuration.WebConfigurationManager.AppSettings("HostServerName").ToString
                HttpContext.Current.Session("gs_HostInitialCatalog") = System.Web.Configuration.WebConfigurationManager.AppSettings("HostInitialCatalog").ToString
                HttpContext.Current.Session("gs_HostsaUID") = System.Web.Configuration.WebConfigurationManager.AppSettings("HostsaUID").ToString
                HttpContext.Current.Session("gs_HostsaPWD") = System.Web.Configuration.WebConfigurationManager.AppSettings("HostsaPWD").ToString
            End If
            ' The string is rebuilt from the session values on every call. Persist Security
            ' Info=True keeps the password in ConnectionString after the connection opens.
            HttpContext.Current.Session("gs_HostConnectString") = "Persist Security Info=True;Data Source=" & HttpContext.Current.Session("gs_HostServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_HostInitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_HostsaUID") & ";Password=" & HttpContext.Current.Session("gs_HostsaPWD")
            lcnGlobalSQLNative = New SqlClient.SqlConnection(HttpContext.Current.Session("gs_HostConnectString"))

        Catch myException As Exception
            ' The masked host string is logged, so a failure writes no plain password to the log.
            gp_LogExceptionHandler(myException, False, gf_MaskConnectionString(HttpContext.Current.Session("gs_HostConnectString")))
        End Try

        Return lcnGlobalSQLNative

    End Function
    ''' <summary>
    ''' Points the session at the sample SQL database: it rebuilds both connection strings and their
    ''' password-free forms, and stores new, unopened OleDb and SqlClient connection objects.
    ''' </summary>
    Public Sub gp_InitializeSampleDatabaseConnection()

        Dim lcnTemp As OleDbConnection
        Dim lcnTempNative As SqlConnection

        If HttpContext.Current.Session("gs_SettingPath") Is Nothing Then
            ' The settings path is set up first, because every sample setting below is read from
            ' that file.
            gp_InitializeSettingsFilePath()
        End If
        HttpContext.Current.Session("gs_ServerName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "SampleServer", HttpContext.Current.Session("gs_SettingPath"))
        HttpContext.Current.Session("gs_InitialCatalog") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "SampleInitialCatalog", HttpContext.Current.Session("gs_SettingPath"))
        HttpContext.Current.Session("gs_saUID") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "SampleUID", HttpContext.Current.Session("gs_SettingPath"))
        ' SamplePassword is used as stored, with no DoDecrypt step, unlike the PWD setting read by
        ' gp_cnGlobal.
        HttpContext.Current.Session("gs_saPWD") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "SamplePassword", HttpContext.Current.Session("gs_SettingPath"))
        HttpContext.Current.Session("gs_DataProvider") = "SQL"
        ' DBID is set to the sample catalog name.
        HttpContext.Current.Session("DBID") = HttpContext.Current.Session("gs_InitialCatalog")
        ' UseWinAuth "0" matches the SQL login strings built below, which always carry UID and
        ' password.
        HttpContext.Current.Session("UseWinAuth") = "0"

        ' Both OleDb forms are set, so that gp_cnGlobal's reuse check finds the password-free
        ' string it compares against.
        HttpContext.Current.Session("gs_ConnectString") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD")
        HttpContext.Current.Session("gs_ConnectStringWithoutPassword") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";"

        ' The SqlClient forms match the OleDb ones without the Provider keyword, so the native
        ' helpers reach the same sample database.
        HttpContext.Current.Session("gs_ConnectStringSQLNative") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD")
        HttpContext.Current.Session("gs_ConnectStringSQLNativeWithoutPassword") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";"

        ' Neither connection is opened here. Stored in the session, they replace any earlier
        ' objects, which are not closed by this sub.
        lcnTemp = New OleDb.OleDbConnection(HttpContext.Current.Session("gs_ConnectString"))
        lcnTempNative = New SqlConnection(HttpContext.Current.Session("gs_ConnectStringSQLNative"))
        Try
            HttpContext.Current.Session("cnGlobal") = lcnTemp
            HttpContext.Current.Session("cnGlobalSQLNative") = lcnTempNative
        Catch myException As Exception
            gp_LogExceptionHandler(myException, False, "")
        End Try

    End Sub

End Module
