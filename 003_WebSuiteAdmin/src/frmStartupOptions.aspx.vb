#Region "Imports "
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
#End Region
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Startup page that sends the user to open or create a data file, or to open the bundled sample.
''' Page_Load saves the return URL and path in session and sets the radio options from the query
''' string, and it may call cmdOK_Click itself. cmdOK_Click either transfers to frmNewdatabase.aspx
''' or calls fp_OpenSampleDatafile, which writes the settings ini and then redirects back.
''' </summary>
Public Class frmStartupOptions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only the first GET sets up the form. Any postback writes the static header and the "cannot
    ''' access directly" message, then ends the response, so no later events run for that request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Explicitly to avoid double submission of the page
        Session("isFirstTime") = "false"

        Dim tmpVer As String

        ' Get DLL Version number. Used for not relying on app.config for this.
        If Not IsPostBack Then
            Session("isFirstTime") = "true"
            tmpVer = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
            tmpVer = "Version: " & tmpVer
            lblVersion.Text = tmpVer
            Session("ls_Version") = tmpVer
            'frmStartupOptions is the default page and also receives the ReturnURL from other sessions
            'which they require to redirect the users to the ReturnURL after setting the Database chosen by the user
            cmdCancel.OnClientClick = "window.location='../wbFrmMain.aspx'; return false;"
            ' Calls the client-side DisplayHelp with the help page path; the trailing "return
            ' false" stops the link from navigating.
            lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp(" & "'" & "/velrovio_web_suite_admin_options.htm" & "'" & ",false);return false;")

            ' Return handling runs only when at least one query parameter is present. Without any,
            ' gs_SettingPath stays unset until fp_OpenSampleDatafile falls back to the admin's own
            ' Setting folder.
            If Not Request.QueryString Is Nothing AndAlso Request.QueryString.Count > 0 Then
                Dim strBQAppMode As String
                Dim lsSetPath As String
                Dim strDataProvider As String
                Dim strReturnURL As String = ""
                Dim strReturnURLPath As String = ""

                If Not Request.QueryString("ReturnURL") Is Nothing Then
                    strReturnURL = Request.QueryString("ReturnURL").ToString
                End If
                If Not Request.QueryString("ReturnPath") Is Nothing Then
                    strReturnURLPath = Request.QueryString("ReturnPath").ToString
                End If
                ' Only the folder of a web suite, which holds its Setting\BQWEBIS2017.ini, is taken; otherwise the admin's own folder.
                If Not File.Exists(strReturnURLPath.Replace("/", "\") & "\Setting\" & "BQWEBIS2017.ini") Then
                    ' For example, ReturnPath "C:/sites/suite" is checked as
                    ' "C:\sites\suite\Setting\<ini>". If that file is absent, the admin page's own
                    ' physical folder is used instead.
                    strReturnURLPath = Server.MapPath(".")
                End If
                Session("strRequestReturnURL") = strReturnURL
                ' Slashes become backslashes so that appending "\Setting\" later forms a valid
                ' Windows path.
                Session("strRequestReturnPath") = strReturnURLPath.Replace("/", "\")

                ' The settings path is fixed once per session. A later request with a different
                ' ReturnPath does not replace a value that is already stored.
                If Session("gs_SettingPath") Is Nothing Then
                    lsSetPath = Session("strRequestReturnPath") & "\Setting\" & "BQWEBIS2017.ini"
                    Session("gs_SettingPath") = lsSetPath

                    ' Set the permission for BQSAMPLE.ini:AddMasterDefaultSettings
                    Try
                        ' The DirectoryInfo is built on the ini file path itself. Any failure in
                        ' gp_ApplyFolderPermission is swallowed so that page load continues.
                        Dim di As New IO.DirectoryInfo(Session("gs_SettingPath"))
                        gp_ApplyFolderPermission(di)
                    Catch ex As Exception

                    End Try
                End If

                ' Check the current MODE
                strBQAppMode = ff_GetSettings("APPSETTINGS", "BQAPPMODE", Session("gs_SettingPath"))
                strDataProvider = ff_GetSettings("APPSETTINGS", "DataMode", Session("gs_SettingPath"))
            End If

            ' A 64-bit process always goes straight to "Open" with the SQL provider. Both provider
            ' radios are hidden, and cmdOK_Click transfers to
            ' frmNewdatabase.aspx?Mode=Open&DataProviderType=SQL without showing the form.
            If Environment.Is64BitProcess Then
                radCompanyFileOptions.Items(0).Selected = True
                radSQL.Checked = True
                radSQL.Visible = False
                radStandard.Checked = False
                radStandard.Visible = False
                ' Passing Nothing is enough here because cmdOK_Click reads only control state,
                ' never sender or e.
                cmdOK_Click(Nothing, Nothing)
            Else
                ' OpenAs is stored upper-cased in session. NEW selects item 1, OPEN selects item
                ' 0, SAMPLE selects item 2, and any other value falls back to item 1.
                If Not Request.QueryString("OpenAs") Is Nothing Then
                    Dim strOpenAs As String
                    strOpenAs = Request.QueryString("OpenAs").ToString
                    Session("OpenAs") = strOpenAs.ToString().ToUpper
                    Select Case Session("OpenAs").ToString().ToUpper
                        Case "NEW"
                            radCompanyFileOptions.Items(1).Selected = True
                        Case "OPEN"
                            radCompanyFileOptions.Items(0).Selected = True
                        Case "SAMPLE"
                            ' Sample mode disables SQL, the same as
                            ' radCompanyFileOptions_SelectedIndexChanged does for index 2, and
                            ' registers a script that opens a new browser tab.
                            radCompanyFileOptions.Items(2).Selected = True
                            'Disabling SQL option
                            radSQL.Enabled = False
                            'Open the demo url in other tab
                            ClientScript.RegisterStartupScript(Me.GetType(), "OpenSampleDemo", "window.open('http://demo.vendor.example','_blank');", True)
                        Case Else
                            radCompanyFileOptions.Items(1).Selected = True
                    End Select
                End If
                'Set the variable to TRUE when user 
                ' Open /New / Sample button is clicked from Global setting page 
                If Not Request.QueryString("CalledFromGlobalSetting") Is Nothing Then
                    Dim strCalledFromGlobalSetting As String
                    strCalledFromGlobalSetting = Request.QueryString("CalledFromGlobalSetting").ToString
                    ' CalledFromGlobalSetting is compared case-insensitively, but DataProviderType
                    ' below must be exactly "JET" or "SQL". Any other value leaves the radios as
                    ' they are.
                    If strCalledFromGlobalSetting.ToUpper = "TRUE" Then
                        'If user is comming from Global Setting app to change the data then
                        'We set the ProviderType of data file as same as current data file but
                        'let user decide to Open or create new file.
                        If Request.QueryString("DataProviderType") = "JET" Then
                            radStandard.Checked = True
                            radSQL.Checked = False
                        ElseIf Request.QueryString("DataProviderType") = "SQL" Then
                            radSQL.Checked = True
                            radStandard.Checked = False
                        End If
                        ' The file option chosen from OpenAs, or the markup default if OpenAs is
                        ' missing, decides where cmdOK_Click sends the user. Server.Transfer ends
                        ' this request for Open and New.
                        cmdOK_Click(Nothing, Nothing)
                    End If
                End If

            End If
        Else
            ' Avoid Direct Access of this page
            Dim strhtm As String
            ' The header is written by hand because Response.End below stops the page before the
            ' normal markup renders.
            strhtm = "<div id = ""top-line"" > </div> "
            strhtm &= "  <div style = ""border-bottom: solid 1px #CCC; background:url('Theme/CustomImages/WebSuiteLogo.png') no-repeat center left; height: 68px"" >"
            strhtm &= "  <span id=""lblVersion"" style=""position: absolute; left:224px;top: 55px;font-size: 8pt; "">Version: 17.0.4.1</span>"
            strhtm &= "  <a id = ""Hyperlink1"" href=""http://www.vendor.example"" target=""_blank"" style=""right: 10px; position: absolute; top: 54px; font-size: 9pt""> Copyright © 2017 Example Software, Inc.</a></div>"
            Response.Write(strhtm)
            Response.Write("<br><h1><center>Sorry! You can not access this page directly.</center><h1>")
            Response.End()
        End If
    End Sub

    Protected Sub cmdOK_Click(sender As Object, e As System.EventArgs) Handles cmdOK.Click
        ' Defaults to JET when neither provider radio is checked.
        Dim strProviderType As String = "JET"

        If radStandard.Checked Then
            strProviderType = "JET"
        ElseIf radSQL.Checked Then
            strProviderType = "SQL"
        End If

        'If it is LOCAL Scenario
        If radCompanyFileOptions.SelectedValue = "0" Then
            ' Open file blank form 
            Server.Transfer("frmNewdatabase.aspx?Mode=Open&DataProviderType=" & strProviderType, True)
        ElseIf radCompanyFileOptions.SelectedValue = "1" Then
            ' create new file blank form
            Server.Transfer("frmNewdatabase.aspx?Mode=New&DataProviderType=" & strProviderType, True)
        ElseIf radCompanyFileOptions.SelectedValue = "2" Then
            ' Open sample file 
            fp_OpenSampleDatafile()
        End If
    End Sub

    ''' <summary>
    ''' Finds the sample .mdb in a fixed data folder at the root of the drive that hosts the app,
    ''' copying it from the app's Setting folder if needed. It sets folder permissions, opens and
    ''' version-checks the database, then writes the connection settings to the ini. Finally it
    ''' redirects to the return URL when that URL is on the same host.
    ''' </summary>
    Private Sub fp_OpenSampleDatafile()
        Dim ls_PWD As String
        Dim pConStr As String
        Dim pCon As OleDb.OleDbConnection

        Dim lsDBPath As String
        Dim lsFileAttchPath As String
        Dim fl As FileInfo

        lsDBPath = "Sample_Datafile2017.mdb"
        ' The drive is taken from the mapped path up to and including the colon, so "D:\web\admin"
        ' gives "D:" plus the fixed folder. If there is no colon, IndexOf returns -1 and the
        ' prefix is empty.
        lsDBPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "\VelroVioData\2017\" & lsDBPath
        lsFileAttchPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "\VelroVioData\2017\FileAttachment\"
        fl = New FileInfo(lsDBPath)
        If Not fl.Exists Then
            ' The folder is created and given permissions in nested Try blocks whose errors are
            ' swallowed; the later existence checks decide what happens next.
            If Not Directory.Exists(fl.DirectoryName) Then
                Try
                    Directory.CreateDirectory(fl.DirectoryName)
                    Dim dirPath As String = fl.DirectoryName

                    ' Only directory permission required
                    Try
                        Dim diFile As New DirectoryInfo(dirPath)
                        gp_ApplyFolderPermission(diFile)
                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try
            End If
            If Not fl.Exists Then
                Dim lsSample As String

                ' Check if Sample file is available in setting directory
                lsSample = Server.MapPath(".") & "\Setting\Sample_Datafile2017.mdb"

                ' The copy source is the Setting folder under the admin app's own physical path.
                If File.Exists(lsSample) Then

                    Dim dirPath As String = fl.DirectoryName
                    ' The folder may still be missing if the earlier creation attempt failed.
                    If Not Directory.Exists(dirPath) Then
                        Try
                            Directory.CreateDirectory(dirPath)
                        Catch
                        End Try
                    End If

                    ' Set the permission for BQSAMPLE.ini:AddMasterDefaultSettings
                    Try
                        Dim di As New IO.DirectoryInfo(dirPath)
                        gp_ApplyFolderPermission(di)
                    Catch ex As Exception

                    End Try

                    Try
                        ' File.Copy does not overwrite an existing file. Any copy failure shows a
                        ' message and leaves the method before any connection is attempted.
                        File.Copy(lsSample, dirPath & "\Sample_Datafile2017.mdb")
                        lsDBPath = dirPath & "\Sample_Datafile2017.mdb"

                        ' Execution pauses for six seconds after a successful copy before the
                        ' permissions and connection steps continue.
                        Threading.Thread.Sleep(6000)

                    Catch ex As Exception
                        txtMessage.Text = "Installed Sample Data file could not be copied."
                        Exit Sub
                    End Try

                Else

                    ' Execution does not stop here, so the permission and open steps below still
                    ' run against lsDBPath.
                    txtMessage.Text = "Installed Sample Data file could not be located."

                End If
            End If
        End If
        ' Runs on every path that reaches this point: existing file, fresh copy, or missing
        ' source.
        gp_ApplyFolderFilePermission(lsDBPath)

        ' The attachment folder is created only when it is absent, and errors are swallowed.
        ' Permissions are applied again below either way.
        If Not Directory.Exists(lsFileAttchPath) Then
            Try
                Directory.CreateDirectory(lsFileAttchPath)
                Try
                    gp_ApplyFolderFilePermission(lsFileAttchPath)
                Catch ex As Exception
                End Try
            Catch
            End Try
        End If

        ' Set the permission for BQSAMPLE.ini:AddMasterDefaultSettings
        Try
            Dim di As New IO.DirectoryInfo(lsFileAttchPath)
            gp_ApplyFolderPermission(di)
        Catch ex As Exception

        End Try


        ' Without a recorded settings path, the ini in the admin's own Setting folder receives all
        ' the writes below.
        If Session("gs_SettingPath") Is Nothing Then
            Session("gs_SettingPath") = Server.MapPath(".") & "\Setting\" & "BQWEBIS2017.ini"
        End If

        ' Open Sample Database
        ' Always Access DB using MDB key.

        ls_PWD = "admin"

        ' Uses the ACE OLEDB 12.0 provider with the Jet database password property.
        pConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsDBPath & ";Jet OLEDB:Database Password=" & ls_PWD

        pCon = New OleDbConnection(pConStr)

        Try
            pCon.Open()
            Dim strErrMsg As String
            ' fp_checkValidDB returns an empty string on success. Any other text, whether a
            ' version mismatch or a query error, is rendered as an HTML error page and ends the
            ' response.
            strErrMsg = fp_checkValidDB(pCon)
            If strErrMsg <> "" Then
                pCon.Close()
                HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(strErrMsg, "", ""))
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        Catch ex As OleDb.OleDbException
            ' Only a password error gets a retry. Any other OleDbException leaves the connection
            ' closed, which leads to the "Failed to Open" message further down.
            If ex.Message.ToLower.Contains("not a valid password") Then

                ' Password may be Empty, check for file with .PWD (read 
                Dim lsPWDPath As String
                ' Replaces the last three characters, so "...\Sample_Datafile2017.mdb" becomes
                ' "...\Sample_Datafile2017.PWD". The first line of that file is read as the
                ' encrypted password.
                lsPWDPath = lsDBPath.Substring(0, lsDBPath.Length - 3) & "PWD"

                If File.Exists(lsPWDPath) Then
                    Dim sr As New StreamReader(lsPWDPath)
                    ls_PWD = sr.ReadLine
                    sr.Close()
                End If

                ' ReadLine returns Nothing on an empty file, and VB treats Nothing as equal to "",
                ' so an empty or missing line falls back to the default password.
                If ls_PWD <> "" Then
                    ls_PWD = mdlEncryption.DoDecrypt(ls_PWD)
                Else
                    ls_PWD = "admin"
                End If


                pConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsDBPath & ";Jet OLEDB:Database Password=" & ls_PWD
                pCon.ConnectionString = pConStr

                Try
                    pCon.Open()
                Catch ex4 As OleDb.OleDbException

                    If ex4.Message.ToLower.Contains("not a valid password") Then
                        ' A second password failure redirects to frmNewdatabase.aspx in OPENSAMPLE
                        ' mode with PWDMODE=ON; any other error on the retry is ignored.
                        Response.Redirect("frmNewdatabase.aspx?Mode=OPENSAMPLE&DataProviderType=JET&PWDMODE=ON")
                    End If

                End Try


            End If

        Catch ex As Threading.ThreadAbortException
            ' Response.End inside the Try raises ThreadAbortException. Rethrowing it keeps that
            ' exception from being reported as a database error by the general handler below.
            Throw
        Catch ex As Exception

            Dim strMsg As String

            strMsg = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
            ' Passwords are masked with asterisks before the connection string is shown. The
            ' gs_ConnectString, gs_saPWD and Password session values must all be set, or ToString
            ' throws on Nothing.
            strMsg = strMsg & "Database Connection String : " & HttpContext.Current.Session("gs_ConnectString").ToString.Replace(HttpContext.Current.Session("gs_saPWD").ToString, "*****").Replace(HttpContext.Current.Session("Password").ToString, "*****") & "<BR>"
            strMsg = strMsg & "Error Message:-  " & ex.Message & "<BR>"
            strMsg = strMsg & "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
            strMsg = strMsg & "Error Source :-  " & ex.Source & "<BR><BR><BR>"

            Dim strRetMsg As String
            strRetMsg = "Please contact " + Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
            HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(strMsg, strRetMsg, ""))
            HttpContext.Current.Response.End()
            Exit Sub
        End Try

        ' Settings are written only after a successful open. The password that worked, whether the
        ' default or the decrypted one, is stored encrypted with DoEncrypt.
        If pCon.State = ConnectionState.Open Then
            pCon.Close()

            pCon = Nothing

            Dim lsEncrypted As String

            lsEncrypted = mdlEncryption.DoEncrypt(ls_PWD)

            ' Each ff_WriteSettings call stores one key in the APPSETTINGS section of the ini at
            ' Session("gs_SettingPath").
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "Password", lsEncrypted, Session("gs_SettingPath"))

            lsEncrypted = mdlEncryption.DoEncrypt("WS2017E")

            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ProdCode", lsEncrypted, Session("gs_SettingPath"))
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "BQAPPMODE", "Exists", Session("gs_SettingPath"))

            ' The sample is always recorded as JET, which matches SQL being disabled for the
            ' sample option.
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataProvider", "JET", Session("gs_SettingPath"))
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", lsDBPath, Session("gs_SettingPath"))
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", lsDBPath, Session("gs_SettingPath"))
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "FileAttachmentPath", lsFileAttchPath, Session("gs_SettingPath"))

            ' Set Display Error Settings to = True
            Call TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ShowErrors", "-1", Session("gs_SettingPath"))

            txtMessage.Text = "Sample Opened sucessfully."
        Else

            txtMessage.Text = "Failed to Open Sample data file. Please try again!"
            Exit Sub
        End If

        'frmStartupOptions is the default landing page for all the launches of this Web Application
        'if it receives ReturnURL and data Provider this means it has come from some other application
        'within this suite (e.g., From GLOBAL SETTINGS )

        Dim strcore2013RootPath As String
        ' Appending "" turns a missing session value into an empty string, so Length is safe to
        ' read.
        strcore2013RootPath = Session("strRequestReturnURL") & ""
        Dim loReturnUri As Uri = Nothing
        ' Redirects only when ReturnURL, resolved against the current request URL, has the same
        ' host ignoring case. For example, "/suite/core/page.aspx" is cut at its last "/" and
        ' becomes "/suite/core/default.aspx".
        If strcore2013RootPath.Length > 0 AndAlso Uri.TryCreate(Request.Url, strcore2013RootPath, loReturnUri) AndAlso String.Equals(loReturnUri.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
            strcore2013RootPath = strcore2013RootPath.Substring(0, strcore2013RootPath.LastIndexOf("/"))
            Response.Redirect(strcore2013RootPath & "/default.aspx", True)
        End If

    End Sub
    ''' <summary>
    ''' Index 2 (sample) disables SQL because fp_OpenSampleDatafile always records the sample as a
    ''' JET file; the other options re-enable both providers.
    ''' </summary>
    Protected Sub radCompanyFileOptions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles radCompanyFileOptions.SelectedIndexChanged
        If radCompanyFileOptions.SelectedIndex = 2 Then
            radStandard.Enabled = True
            radSQL.Enabled = False
        Else
            radStandard.Enabled = True
            radSQL.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string only when Miscellaneous.VersionNum is DBNull or exactly "18.00".
    ''' Every other case returns message text that the caller treats as a failure.
    ''' </summary>
    Private Function fp_checkValidDB(ByRef pCon As OleDb.OleDbConnection) As String
        Dim iRes As Integer
        Dim pComm As OleDb.OleDbCommand
        Dim lsSQL As String
        Dim strErrMsg As String = ""
        Dim ls_Version As String = String.Empty

        'Add the version for this table.
        iRes = 0
        lsSQL = "SELECT Miscellaneous.VersionNum FROM Miscellaneous;"

        Try

            pComm = New OleDbCommand(lsSQL, pCon)
            ' The scalar query runs twice. When the table has no rows ExecuteScalar returns
            ' Nothing, which is not DBNull, so ls_Version becomes Nothing and compares as "" and
            ' the mismatch message is returned.
            If Not IsDBNull(pComm.ExecuteScalar) Then
                ls_Version = pComm.ExecuteScalar()
                'Added the version for this table.
                'if version is not equal to this version then Alert the version conflict.
                If ls_Version <> "18.00" Then
                    pComm = Nothing
                    strErrMsg = Session("gs_MyProductName") + " has detected that your data file needs "
                    strErrMsg += "to be updated to the current version. " + Session("gs_MyProductName") + " "
                    strErrMsg += "cannot open this file.<BR>"
                    strErrMsg += "You need to update your data file using VelroVio 2017. <BR>"
                    Return strErrMsg
                End If
            End If
            fp_checkValidDB = ""


        Catch ex As Exception

            ' A failing query, such as a missing table, returns its exception message, and the
            ' caller shows it as an error page.
            fp_checkValidDB = ex.Message

        End Try
    End Function
End Class
