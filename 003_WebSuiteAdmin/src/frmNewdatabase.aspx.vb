Imports System.Data.OleDb
Imports System.Web.UI

''' <summary>
''' Page that creates a new company database or opens an existing one, either as a data file through
''' the JET provider setting or as a SQL Server catalog. It records the choices in a settings file
''' through TimeLockRegLic and in the database itself, signs the session in as SUPERVISOR and
''' redirects back. Page_Load shapes the form from the Mode and DataProviderType query values it
''' keeps in Session("DBMode") and Session("DBProviderType"), and cmdOK_Click reads those same
''' session values to choose its path.
''' </summary>
Public Class frmNewdatabase
    Inherits Page

    ''' <summary>
    ''' Server controls bound by ID from the page markup; WithEvents is what lets the Handles
    ''' clauses on cmdOK_Click and chkSQLDB_CheckedChanged attach to cmdOK and chkSQLDB.
    ''' </summary>
    Protected WithEvents lblVersion As System.Web.UI.WebControls.Label
    Protected WithEvents Hyperlink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents lblCaption As System.Web.UI.WebControls.Label
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlLogin As System.Web.UI.WebControls.Panel
    Protected WithEvents lblDBName As System.Web.UI.WebControls.Label
    Protected WithEvents txtDatabaseName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPassword As System.Web.UI.WebControls.Label
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCompanyName As System.Web.UI.WebControls.Label
    Protected WithEvents txtCompanyName As System.Web.UI.WebControls.TextBox
    Protected WithEvents fsSQLServer As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlSQLServer As System.Web.UI.WebControls.Panel
    Protected WithEvents lblServerName As System.Web.UI.WebControls.Label
    Protected WithEvents txtSQLServerName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSQLUserID As System.Web.UI.WebControls.Label
    Protected WithEvents txtSQLUserID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSQLPassword As System.Web.UI.WebControls.Label
    Protected WithEvents txtSQLPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkUseWinAuth As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSQLDB As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblTips As System.Web.UI.WebControls.Label
    Protected WithEvents txtMessage As System.Web.UI.WebControls.Label
    Protected WithEvents cmdBrowse As System.Web.UI.WebControls.Image
    Protected WithEvents fsFileAttachment As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlFileAttachment As System.Web.UI.WebControls.Panel
    Protected WithEvents lblFileAttachment As System.Web.UI.WebControls.Label
    Protected WithEvents txtFileAttachment As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseFileLink As System.Web.UI.WebControls.Image
    Protected WithEvents fsLogFile As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlLogFile As System.Web.UI.WebControls.Panel
    Protected WithEvents chkLogPath As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblLogPath As System.Web.UI.WebControls.Label
    Protected WithEvents txtLogPath As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseLogPath As System.Web.UI.WebControls.Image
    Protected WithEvents chkMigratePreviousFilterSettings As System.Web.UI.WebControls.CheckBox
    Protected WithEvents fsReportsLocation As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlReportsLocation As System.Web.UI.WebControls.Panel
    Protected WithEvents lblReportsLocation As System.Web.UI.WebControls.Label
    Protected WithEvents txtReportsLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseReports As System.Web.UI.WebControls.Image
    Protected WithEvents txtInvoicesLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseInvoices As System.Web.UI.WebControls.Image
    Protected WithEvents lblInvoicesLocation As System.Web.UI.WebControls.Label
    Protected WithEvents toolbar2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdCancel As System.Web.UI.WebControls.Button
    Protected WithEvents cmdOK As System.Web.UI.WebControls.Button

    Dim gb_InEvalMode As Boolean = True

    ''' <summary>
    ''' Saves the connection choice and folder settings, then in NEW mode seeds the fresh database
    ''' from the bundled Activity.cdb. Validation and connection failures show a message in
    ''' txtMessage and leave before any setting is written. Later steps mostly swallow their own
    ''' errors, so one failed import does not block login. The session ends as SUPERVISOR with
    ''' security off, and the browser is sent to default.aspx beside the stored return URL.
    ''' </summary>
    Protected Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click

        Dim ls_DatabaseName As String = ""
        Dim lnErrNo As Integer
        Dim ls_ConnectString As String
        Dim ls_SQLServerName As String = ""
        Dim ls_DBUserID As String = ""
        Dim ls_DBPassword As String = ""
        Dim ls_message As String

        Dim ls_UserID As String
        Dim ls_newpassword As String

        ' This fixed value is what gets encrypted into the JET Password setting further down;
        ' nothing typed into the form is used for it.
        ls_UserID = "admin"
        ls_newpassword = Space(255)

        ls_DatabaseName = txtDatabaseName.Text

        lblVersion.Text = Session("ls_Version")
        '********************  Check for valid data file name **********************
        If chkSQLDB.Checked Then

            ' Zero lets the steps after the SQL block run. Each failure below leaves through Exit
            ' Sub or Response.End rather than changing it.
            lnErrNo = 0
            'Test connection string
            ls_SQLServerName = txtSQLServerName.Text
            ls_DatabaseName = txtDatabaseName.Text
            ls_DBUserID = txtSQLUserID.Text
            ls_DBPassword = txtSQLPassword.Text

            ' Only existing databases are test-opened here. In NEW mode the catalog is not
            ' contacted, and its settings are written later in the SQL branch.
            If Not (Session("DBMode") = "NEW") Then
                If chkUseWinAuth.Checked = False Then
                    ' With SQL authentication, all four fields are required. An empty one stops
                    ' the request here with a message and writes nothing.
                    If ls_SQLServerName = "" Or ls_DatabaseName = "" Or ls_DBUserID = "" Or ls_DBPassword = "" Then
                        txtMessage.Text = "You need to provide SQL Server name, database name, User ID and Password."
                        Exit Sub
                    Else
                        ' Example: server DBHOST, catalog Sales, user u1 and password p1 give
                        ' "Provider=SQLOLEDB;Data Source=DBHOST;Initial Catalog=Sales;User
                        ' ID=u1;Password=p1".
                        ls_ConnectString = "Provider=SQLOLEDB;" & _
                      "Data Source=" & ls_SQLServerName & _
                      ";Initial Catalog=" & ls_DatabaseName & _
                      ";User ID=" & ls_DBUserID & _
                      ";Password=" & ls_DBPassword
                    End If
                Else
                    ' Windows authentication needs only the server and the catalog; the SQL user
                    ' ID and password are still saved below even when blank.
                    If ls_SQLServerName = "" Or ls_DatabaseName = "" Then
                        txtMessage.Text = "You need to provide SQL Server name, database name."
                        Exit Sub
                    Else
                        ' Integrated Security=SSPI makes the provider log on as the identity the
                        ' web process runs under, not with a SQL login.
                        ls_ConnectString = "Provider=SQLOLEDB;" & _
                      "Data Source=" & ls_SQLServerName & _
                      ";Initial Catalog=" & ls_DatabaseName & _
                      ";Integrated Security = SSPI;"

                    End If
                End If

                Dim cn As OleDb.OleDbConnection
                cn = New OleDb.OleDbConnection(ls_ConnectString)

                Try
                    cn.Open()

                    ' fp_checkValidDB catches its own exceptions and returns their text, so the
                    ' Catch clauses below deal with failures from Open itself. A non-empty result
                    ' closes the connection and stops here.
                    ls_message = fp_checkValidDB(cn)
                    If ls_message <> "" Then
                        txtMessage.Text = ls_message
                        cn.Close()
                        Exit Sub
                    End If

                Catch Exp As System.Data.OleDb.OleDbException
                    ' Provider errors are shown inline with their code, leaving the form filled in
                    ' for another try.
                    txtMessage.Text = Exp.Message & "<BR>" & _
                    "Error Code: " & Exp.ErrorCode
                    Exit Sub
                Catch ex As Exception
                    ' Any other failure replaces the page with an HTML error report built by
                    ' mdlWebUI.gf_BuildHTMLErrMsg. The connection string it prints is the one held
                    ' in Session("gs_ConnectString"), not the one just built.
                    Dim ls_Err, ls_Resolution, ls_FullErrMsg As String
                    ls_Err = "Web Suite encountered problem when trying to open your database.<BR><BR>"
                    ls_Err += "Database Connection String : " & Web.HttpContext.Current.Session("gs_ConnectString") & "<BR>"
                    ls_Err = ls_Err + "Error Message:-  " + ex.Message + "<BR>"
                    ls_Err = ls_Err + "Error Stack Trace :-  " + ex.StackTrace + "<BR>"
                    ls_Err = ls_Err + "Error Source :-  " + ex.Source + "<BR><BR><BR>"
                    ls_Resolution = "Please contact Web Suite administrator and refer to installation guide section - Security Permission.<BR>"
                    ls_FullErrMsg = mdlWebUI.gf_BuildHTMLErrMsg(ls_Err, ls_Resolution, "")
                    Web.HttpContext.Current.Response.Write(ls_FullErrMsg)
                    ' Response.End ends the request, so none of the settings below are written for
                    ' it.
                    Web.HttpContext.Current.Response.End()
                    Exit Sub
                End Try

                ' Reached only when the connection opened and the version check passed. The
                ' connection is closed before the settings are written. The password is stored
                ' through DoEncrypt, and UseWinAuth as CInt of the check box, which is -1 when
                ' checked and 0 when not.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn = Nothing
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataProvider", "SQL", Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", "", Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ServerName", ls_SQLServerName, Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "InitialCatalog", ls_DatabaseName, Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UID", ls_DBUserID, Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "PWD", DoEncrypt(ls_DBPassword), Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UseWinAuth", CInt(chkUseWinAuth.Checked), Session("gs_SettingPath"))

                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ShowErrors", "-1", Session("gs_SettingPath"))
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "BQAPPMODE", "Exists", Session("gs_SettingPath"))

                    Dim ls_StartTime As String
                    ' DataMode holds an encrypted short date. When it is empty, a date fifteen
                    ' days after today is written. If building or writing that value throws, the
                    ' Catch writes yesterday's date instead. An existing value is never replaced
                    ' here.
                    ls_StartTime = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataMode", Session("gs_SettingPath"))

                    Try
                        If ls_StartTime = "" Then
                            Dim ld_StartTime As Date
                            ld_StartTime = Now()
                            ld_StartTime = ld_StartTime.AddDays(15)
                            ' ToShortDateString follows the server's current culture, so the
                            ' decrypted text is in that culture's short date format.
                            ls_StartTime = DoEncrypt(ld_StartTime.ToShortDateString)
                            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataMode", ls_StartTime, Session("gs_SettingPath"))
                        End If
                    Catch Exp As Exception
                        Dim ld_StartTime As Date
                        ld_StartTime = Now()
                        ld_StartTime = ld_StartTime.AddDays(-1)
                        ls_StartTime = DoEncrypt(ld_StartTime.ToShortDateString)
                        TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataMode", ls_StartTime, Session("gs_SettingPath"))
                    End Try
                    lnErrNo = 0
                End If
            End If
        End If

        ' Fills in the settings-file path when the session has none, using the Setting folder
        ' under this page's folder. Every write that follows uses the session value.
        If Session("gs_SettingPath") Is Nothing Then
            Dim ls_tmp As String
            ls_tmp = Server.MapPath(".") + "\Setting\BQWEBIS2017.ini"
            Session("gs_SettingPath") = ls_tmp
        End If

        ' Every path that did not exit above still has lnErrNo at zero, so the save steps run for
        ' both providers.
        If lnErrNo = 0 Then

            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "BQAPPMODE", "Exists", Session("gs_SettingPath"))

            ' JET path: the database name box holds the data file path, which is stored as DBName.
            ' The SQL keys are left as they are.
            If chkSQLDB.Checked = False Then
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataProvider", "JET", Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", ls_DatabaseName, Session("gs_SettingPath"))

                Dim ls_pass As String
                ' The stored Password is the encryption of the fixed user ID set at the top of the
                ' handler.
                ls_pass = DoEncrypt(ls_UserID)
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "Password", ls_pass, Session("gs_SettingPath"))
                ' ProdCode gets the same encrypted product code in both provider branches.
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ProdCode", DoEncrypt("WS2017E"), Session("gs_SettingPath"))

                txtDatabaseName.Text = ls_DatabaseName

                ' gp_ApplyFolderFilePermission receives the data file path exactly as typed.
                gp_ApplyFolderFilePermission(ls_DatabaseName)
            Else

                ' Writes the same SQL keys as the connection-test block. In NEW mode this is the
                ' only place they are written; in the other modes it repeats the same values.
                ' DBName is cleared whenever the provider is SQL.
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataProvider", "SQL", Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", "", Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ServerName", ls_SQLServerName, Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "InitialCatalog", ls_DatabaseName, Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UID", ls_DBUserID, Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "PWD", DoEncrypt(ls_DBPassword), Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UseWinAuth", CInt(chkUseWinAuth.Checked), Session("gs_SettingPath"))

                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ProdCode", DoEncrypt("WS2017E"), Session("gs_SettingPath"))

            End If

            '*****************  Write Custom Default Values ****************

            If Not txtReportsLocation.Text.Trim = "" Then
                ' These two locations are also written into the database settings through whatever
                ' connection Session("cnGlobal") holds at this point, which is before
                ' gp_cnGlobal(True) runs further down.
                mdlGProc.gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_REPORTS_LOCATION", txtReportsLocation.Text.Trim, False, "")
            End If

            If Not txtInvoicesLocation.Text.Trim = "" Then
                mdlGProc.gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_INVOICE_LOCATION", txtInvoicesLocation.Text.Trim, False, "")
            End If

            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ShowErrors", "-1", Session("gs_SettingPath"))

            ' The settings-file ReportsPath uses the typed folder only if it already exists.
            ' Otherwise it falls back to Session("strRequestReturnPath") when that is non-empty,
            ' else to this page's folder, and appends \Reports. Example: a missing typed folder,
            ' no return path and a page folder of D:\web\admin give D:\web\admin\Reports.
            ' Appending "" to the session value turns Nothing into an empty string for the test.
            If Not txtReportsLocation.Text.Trim = "" Then
                If System.IO.Directory.Exists(txtReportsLocation.Text.Trim) Then
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ReportsPath", txtReportsLocation.Text.Trim, Session("gs_SettingPath"))
                Else
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ReportsPath", If(Session("strRequestReturnPath") & "" <> "", Session("strRequestReturnPath"), Server.MapPath(".")) & "\Reports", Session("gs_SettingPath"))
                End If
            End If

            ' Same rule as ReportsPath, with \Invoices appended to the fallback.
            If Not txtInvoicesLocation.Text.Trim = "" Then
                If IO.Directory.Exists(txtInvoicesLocation.Text.Trim) Then
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "InvoicesPath", txtInvoicesLocation.Text.Trim, Session("gs_SettingPath"))
                Else
                    TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "InvoicesPath", If(Session("strRequestReturnPath") & "" <> "", Session("strRequestReturnPath"), Server.MapPath(".")) & "\Invoices", Session("gs_SettingPath"))
                End If
            End If

            '******************************* Actions For Atachment File Path ********************************
            Dim ls_FileAttachmentPath As String = ""
            If Not txtFileAttachment.Text.Trim = "" Then
                ls_FileAttachmentPath = txtFileAttachment.Text.Trim
            Else
                ' The default keeps only the drive part of the mapped page folder, then appends a
                ' fixed folder tree. For D:\web\admin, IndexOf(":") is 1, so Substring(0, 2) gives
                ' "D:". With no colon, IndexOf gives -1, the prefix is empty, and the path is
                ' rooted at the current drive.
                ls_FileAttachmentPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) + "\BillQuickData\2017\FileAttachment\"
            End If

            If Not ls_FileAttachmentPath = "" Then
                ' Creates the folder when it is missing and applies folder permissions in either
                ' case. Any failure is ignored, and the path is still saved as FileAttachmentPath.
                If Not IO.Directory.Exists(ls_FileAttachmentPath) Then
                    Try
                        Dim objLogDirectory As IO.DirectoryInfo
                        objLogDirectory = IO.Directory.CreateDirectory(ls_FileAttachmentPath)
                        gp_ApplyFolderPermission(objLogDirectory)

                    Catch ex As Exception

                    End Try
                Else
                    Try
                        Dim objATDirectory As IO.DirectoryInfo
                        objATDirectory = New IO.DirectoryInfo(ls_FileAttachmentPath)
                        gp_ApplyFolderPermission(objATDirectory)
                    Catch ex As Exception

                    End Try
                End If
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "FileAttachmentPath", ls_FileAttachmentPath, Session("gs_SettingPath"))
            End If

            Dim ls_CheckPath As String = ""
            ' Same drive-root default as the attachment folder, one level higher. The same
            ' create-or-apply-permissions steps follow, with failures ignored.
            If Not txtLogPath.Text.Trim = "" Then
                ls_CheckPath = txtLogPath.Text.Trim
            Else
                ls_CheckPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) + "\BillQuickData\2017\"
            End If

            If Not ls_CheckPath = "" Then
                If Not IO.Directory.Exists(ls_CheckPath) Then
                    Try
                        Dim objLogDirectory As IO.DirectoryInfo
                        objLogDirectory = IO.Directory.CreateDirectory(ls_CheckPath)
                        gp_ApplyFolderPermission(objLogDirectory)

                    Catch ex As Exception

                    End Try
                Else
                    Try
                        Dim objLogDirectory As IO.DirectoryInfo
                        objLogDirectory = New IO.DirectoryInfo(ls_CheckPath)
                        gp_ApplyFolderPermission(objLogDirectory)

                    Catch ex As Exception

                    End Try
                End If
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "LogPath", ls_CheckPath, Session("gs_SettingPath"))
                ' LogEvents stores the check box state. Page_Load reads it back into
                ' chkLogPath.Checked and treats a missing value as "0", which is unchecked.
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "LogEvents", chkLogPath.Checked, Session("gs_SettingPath"))

            End If

            ' Called with True here and again after the user is set, and with False at the end of
            ' setup. Every NEW-mode import and the settings loaders below use Session("cnGlobal").
            gp_cnGlobal(True)

            If (Session("DBMode") = "NEW") Then

                ' SQL account creation gets a native connection derived from Session("cnGlobal")
                ' through gf_SqlNative. Any exception is dropped, so seeding continues.
                If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                    Try
                        Call BQWCFAPIClass.mdlGlobal.gf_CreateSQLAccounts(gf_SqlNative(Session("cnGlobal")))
                    Catch ex As Exception

                    End Try

                End If

                ' A blank company name leaves Session("gs_CoName") unchanged here, but
                ' fp_updateCompanyTable still inserts a Company row with an empty name.
                If Not txtCompanyName.Text.Trim = "" Then
                    Session("gs_CoName") = txtCompanyName.Text.Trim
                End If
                ' Seeding order: the Company row first, then reference tables copied from
                ' Activity.cdb, then default settings. Most of these calls catch their own errors,
                ' so a failed import leaves its table unfilled while the rest still run;
                ' fp_updateCompanyTable and fp_updateBQSTable have no handler of their own.
                fp_updateCompanyTable()
                fp_importActivityCodes()
                fp_ImportCurrencyMultipliers()
                fp_ImportChartOfAccounts()
                fp_ImportAccountListing()
                gp_ImportReportList()
                fp_ImportEmpSecurityTemplate()
                fp_SetDefaultInvoiceTemplates()
                fp_ImportAccountMapping()
                fp_updateBQSTable()
                fp_ImportTransactionType()
            End If

            ' Signs the session in as SUPERVISOR with security off. gp_GetCompanyInfo then reloads
            ' the company name from the database, replacing the value set above.
            Session("gs_UserID") = "SUPERVISOR"
            gp_cnGlobal(True)
            gp_GetCompanyInfo()

            Session("ID") = Session.SessionID
            Session("gb_SecurityOn") = False

            ' Loads settings, custom activities, custom labels and security session variables from
            ' the newly configured database, before the filter migration and before
            ' gp_cnGlobal(False).
            mdlGProc.gp_GetWebiSettings()
            mdlGProc.gp_GetCustomActivities()
            mdlGProc.gp_GetCustomLabels()
            mdlGProc.gp_SetSecuritySessionVariables()
            ' Does nothing in NEW mode or when the migration box is unticked.
            fp_MigratePreviousFilterSettingsForAllUsers()
            gp_cnGlobal(False)

            '*****************************************************************************
            '*************** Code to reload or redirect page to default.aspx *************

            Dim ls_String As String
            ' Redirects only when the stored return URL resolves against the current request to
            ' the same host, compared case-insensitively; otherwise the page renders again. The
            ' last path segment of the stored text is cut off and default.aspx is put in its
            ' place. For example, /app/admin/page.aspx becomes /app/admin/default.aspx, with
            ' ?DBMode=NEW added after a new database.
            ls_String = Session("strRequestReturnURL") & ""

            Dim loReturnUri As Uri = Nothing
            If ls_String.Length > 0 AndAlso Uri.TryCreate(Request.Url, ls_String, loReturnUri) AndAlso String.Equals(loReturnUri.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
                ls_String = ls_String.Substring(0, ls_String.LastIndexOf("/"))
                If Session("DBMode") = "NEW" Then
                    ' Passing True to Response.Redirect ends the request here.
                    Response.Redirect(ls_String & "/default.aspx?DBMode=NEW", True)
                Else
                    Response.Redirect(ls_String & "/default.aspx", True)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs only for opened databases with the migration box ticked. It takes the major part of
    ''' VersionNum: "5.10" gives 5, so the current year is 2000 + 5 - 1 = 2004 and the first year
    ''' tried is 2003. It looks for BQSTable names starting with BQWS plus that year, stepping one
    ''' year back each time none are found, for at most four tries. It migrates the first year that
    ''' has rows. All errors are swallowed.
    ''' </summary>
    Private Sub fp_MigratePreviousFilterSettingsForAllUsers()
        Dim ls_currentYear As Integer
        Dim ls_PreviousYear As Integer
        Try
            If Not Session("DBMode").ToString.ToUpper = "NEW" Then
                If chkMigratePreviousFilterSettings.Checked Then
                    Dim ls_ProductID As String = ""
                    ls_ProductID = gf_ExecuteQueryScalar("SELECT VersionNum FROM Miscellaneous;", CType(Session("cnGlobal"), OleDbConnection))
                    If Not ls_ProductID = "" Then
                        ' A VersionNum without a dot makes Substring throw, which the outer Catch
                        ' absorbs. An empty VersionNum leaves both years at zero.
                        ls_ProductID = ls_ProductID.Substring(0, ls_ProductID.IndexOf("."))
                        ls_currentYear = 2000 + CInt(ls_ProductID) - 1
                        ls_PreviousYear = ls_currentYear - 1
                    End If
                    Dim ls_GroupID As String
                    ' The loop counter only limits the number of tries to four; the year searched
                    ' is ls_PreviousYear, decremented in the Else branch.
                    For i As Integer = ls_currentYear To ls_currentYear - 3 Step -1
                        ls_GroupID = "BQWS" & ls_PreviousYear
                        Dim strSQL As String
                        strSQL = "SELECT COUNT(*) FROM BQSTable WHERE ParamName LIKE '" & ls_GroupID & "%';"
                        Dim ls_count As String = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))
                        If Not (String.IsNullOrEmpty(ls_count) OrElse ls_count = "" OrElse CInt(ls_count) <= 0) Then
                            ' Each pattern moves one family of per-user settings from the found
                            ' year to the current year: filters, TE, EE, display settings, simple
                            ' autofill and start/stop. In these LIKE patterns, "_" also matches
                            ' any single character and "%" matches any run.
                            fp_MigrateFilterSettings(ls_GroupID & "_%_%_FILTERS", ls_currentYear, ls_PreviousYear)
                            fp_MigrateFilterSettings(ls_GroupID & "_%_%_TE", ls_currentYear, ls_PreviousYear)
                            fp_MigrateFilterSettings(ls_GroupID & "_%_%_EE", ls_currentYear, ls_PreviousYear)
                            fp_MigrateFilterSettings(ls_GroupID & "_%_%_DISPLAYSETTINGS", ls_currentYear, ls_PreviousYear)
                            fp_MigrateFilterSettings(ls_GroupID & "_%_AUTOFILL_SIMPLE_%", ls_currentYear, ls_PreviousYear)
                            fp_MigrateFilterSettings(ls_GroupID & "_%_START_STOP", ls_currentYear, ls_PreviousYear)
                            ' The last-visited-page setting is rewritten for the current year only
                            ' after a year with settings was found.
                            fp_UpdatePaths("SUPERVISOR_MY_LAST_VISITED_PAGE", ls_currentYear)
                            Exit For
                        Else
                            ls_PreviousYear -= 1
                        End If
                    Next

                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For codes WS2012 down to WS2010, counts WebUser rows for that code. At the first code with
    ''' any rows, it rewrites WebUsers product IDs ending in E, P and B to fixed newer IDs, then
    ''' stops. Errors are ignored.
    ''' </summary>
    Private Sub fp_MigratePreviousVersionWebUsers()
        Try
            Dim strSQL As String = ""
            Dim ls_PreviousVersionCode As String = ""
            Dim ls_count As String = ""
            For i As Integer = 12 To 10 Step -1
                ls_PreviousVersionCode = "WS20" & i
                strSQL = "SELECT COUNT(*) FROM WebUser WHERE ProductID='" & ls_PreviousVersionCode & "%'"
                ls_count = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))
                ' An empty result, or a count of zero or less, moves on to the next older code.
                If Not (ls_count = "" OrElse CDbl(ls_count) <= 0) Then
                    strSQL = "UPDATE WebUsers SET WebUsers.ProductID='WS2015E' WHERE WebUsers.ProductID ='" & ls_PreviousVersionCode & "E';"
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
                    strSQL = "UPDATE WebUsers SET WebUsers.ProductID='WS2014P' WHERE WebUsers.ProductID ='" & ls_PreviousVersionCode & "P';"
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
                    strSQL = "UPDATE WebUsers SET WebUsers.ProductID='WS2014B' WHERE WebUsers.ProductID = '" & ls_PreviousVersionCode & "B';"
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Assigns a default invoice template file to each invoice type. Hourly-based types share the
    ''' hourly template, and fixed, percentage and recurring types share the fixed one. Paths are
    ''' stored as relative file names.
    ''' </summary>
    Private Sub fp_SetDefaultInvoiceTemplates()
        Dim ls_File As String = ""
        Try
            ls_File = "Fixed Invoices\Fixed Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_FIXEDINV", ls_File, False, "")

            ls_File = "Hourly Invoices\Hourly Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_HOURLYINV", ls_File, False, "")

            ls_File = "Hourly Invoices\Hourly Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_HNTEINV", ls_File, False, "")

            ls_File = "Hourly Invoices\Hourly Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MARKETINGINV", ls_File, False, "")

            ls_File = "Hourly Invoices\Hourly Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_OVERHEADINV", ls_File, False, "")

            ls_File = "Fixed Invoices\Fixed Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_PERCENTAGEINV", ls_File, False, "")

            ls_File = "Fixed Invoices\Fixed Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RECURRINGINV", ls_File, False, "")

            ls_File = "Fixed Invoices\Fixed Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RECURRINGPLUSHOURLYINV", ls_File, False, "")

            ls_File = "Fixed Invoices\Fixed Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_RNTEINV", ls_File, False, "")

            ls_File = "Manual Invoices\Manual Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MANUALINV", ls_File, False, "")

            ls_File = "Joint Invoices\Joint Invoice.rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_JOINTINV", ls_File, False, "")

            ls_File = "Cost Plus Invoices\Cost Plus(by emp title).rpc"
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_COSTPLUSINV", ls_File, False, "")

        Catch ex As Exception
        End Try

        ' This check sits outside the Try, so an error here propagates to cmdOK_Click. Any region
        ' whose display name is not exactly "United States" turns on FRMPROJECT_SHOW_GST.
        ' DisplayName is localized, so the result depends on the display language as well as the
        ' region.
        If Not Globalization.RegionInfo.CurrentRegion.DisplayName.ToString.ToUpper = "UNITED STATES" Then
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_SHOW_GST", "-1", False, "")
        End If

    End Sub

    ''' <summary>
    ''' Replaces the system report list. It deletes target rows with isSystemReport = -1, then
    ''' copies every ReportList row from the bundled Activity.cdb. New rows are added to a DataTable
    ''' filled from the target, so OleDbCommandBuilder can derive the INSERT from its SELECT. Errors
    ''' are swallowed, and the Finally closes the reader and the connection.
    ''' </summary>
    Public Sub gp_ImportReportList()
        Dim cn As OleDbConnection = Nothing
        Dim dr As OleDbDataReader = Nothing

        Try
            Dim strSQL As String = "DELETE FROM ReportList WHERE isSystemReport = -1;"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

            Dim objDataSet As DataSet = New DataSet()
            Dim ls_ActivityCodeFilePath As String = Server.MapPath(".") & "\Setting\Activity.cdb"
            Dim sCon As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""

            cn = New OleDbConnection(sCon)
            cn.Open()
            Dim cmd As OleDbCommand = New OleDbCommand("SELECT ReportList.* FROM ReportList;", cn)
            dr = cmd.ExecuteReader()

            ' The source reader reads the bundled file while this adapter reads and writes the
            ' database behind Session("cnGlobal"); only the adapter's side is changed.
            Dim daReportList As OleDbDataAdapter = New OleDbDataAdapter("SELECT ReportList.* FROM ReportList;", CType(Session("cnGlobal"), OleDbConnection))
            daReportList.Fill(objDataSet, "ReportList")
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daReportList)
            Dim drReportList As DataRow

            While (dr.Read())
                drReportList = objDataSet.Tables("ReportList").NewRow
                drReportList("ReportID") = dr("ReportID")
                ' Appending "" turns DBNull into an empty string, while ReportID is copied as is.
                ' LastUpdated is the current time converted to UTC.
                drReportList("ReportName") = (dr("ReportName") & "")
                drReportList("ReportFileName") = (dr("ReportFileName") & "")
                drReportList("isSystemReport") = (dr("isSystemReport") & "")
                drReportList("ReportGroup") = (dr("ReportGroup") & "")
                drReportList("Industry") = (dr("Industry") & "")
                drReportList("Description") = (dr("Description") & "")
                drReportList("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                objDataSet.Tables("ReportList").Rows.Add(drReportList)
            End While
            dr.Close()
            ' Update sends only rows in the Added state, so the rows loaded by Fill are left
            ' untouched.
            daReportList.Update(objDataSet.Tables("ReportList"))
            cmd.Dispose()
            cn.Close()
            daReportList.Dispose()
            cb4.Dispose()

        Catch ex As Exception

        Finally
            If dr IsNot Nothing Then dr.Close()
            If cn IsNot Nothing Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Copies four general activities (code GEN with SICK, VAC, HOL and COMP) from ActivityBank in
    ''' Activity.cdb into ACTIVITY, and links each one to the ALL activity group. On Error Resume
    ''' Next skips any failing statement and runs the next, so a failed insert does not stop the
    ''' loop.
    ''' </summary>
    Public Sub fp_importActivityCodes()
        Dim ls_ActivityCodeFilePath As String = ""
        Dim ls_CN As String = ""
        Dim adoCN As OleDbConnection
        Dim adoRS As OleDbDataReader
        Dim li_Billable As Short
        Dim ls_ActivityID As String = ""
        Dim ls_Code As String = ""
        Dim ls_Sub As String = ""
        Dim ls_ActivityDesc As String = ""
        On Error Resume Next

        ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
        ls_CN = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""

        Dim cmd As New OleDbCommand
        Dim strSQL As String = ""
        adoCN = New OleDbConnection

        With adoCN
            .ConnectionString = ls_CN
            .Open()
        End With

        strSQL = "SELECT * FROM ActivityBank" & _
        " WHERE  Code = 'GEN' AND Sub IN ('SICK','VAC','HOL','COMP') " & _
        " ORDER BY Code , Sub"
        With cmd
            .Connection = adoCN
            .CommandType = CommandType.Text
            .CommandTimeout = 90
            .CommandText = strSQL
        End With
        adoRS = cmd.ExecuteReader

        Do While adoRS.Read
            ls_Code = "" & adoRS.Item("Code")
            ls_Sub = "" & adoRS.Item("Sub")
            ' Example: code GEN and sub VAC give ActivityID GEN:VAC, and the same ID goes into the
            ' group link.
            ls_ActivityID = ls_Code & ":" & ls_Sub
            ls_ActivityDesc = "" & adoRS.Item("ActivityDescription")

            ' Billable is stored as -1 for true and 0 for false, the same integers CInt gives for
            ' VB Boolean values.
            If adoRS.Item("Billable") = True Then
                li_Billable = -1
            Else
                li_Billable = 0
            End If

            strSQL = "INSERT INTO ACTIVITY (ActivityID, ActivityCode,ActivitySub,ActivityDescription, ActivityBillable,IsInActive) "
            strSQL = strSQL & "VALUES("
            strSQL = strSQL & "'" & ls_ActivityID & "', "
            strSQL = strSQL & "'" & ls_Code & "', "
            strSQL = strSQL & "'" & ls_Sub & "', "
            strSQL = strSQL & "'" & ls_ActivityDesc & "', "
            strSQL = strSQL & "" & CStr(li_Billable) & ",0);"
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)

            ' Both providers get a fresh GUID in braces and the group ALL; only the date literal
            ' differs. SQL Server gets it as quoted text and Access between # marks. The date text
            ' follows the server's current culture formatting.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSQL = "INSERT INTO ActivityGroupDetail(AGDetailID,ActivityID,AGID, LastUpdated) " & _
                     "VALUES ( '{" & Guid.NewGuid().ToString & "}','" & ls_ActivityID.Trim & "'," & _
                     "'" & "ALL" & "', " & "'" & TimeZone.CurrentTimeZone.ToUniversalTime(Now) & "');"
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
            Else
                'This part is tested only for MS Access
                strSQL = "INSERT INTO ActivityGroupDetail (AGDetailID,ActivityID,AGID, LastUpdated) " & _
                       " VALUES ('{" & Guid.NewGuid().ToString & "}','" & ls_ActivityID.Trim & "'," & _
                       "'" & "ALL" & "', " & "#" & TimeZone.CurrentTimeZone.ToUniversalTime(Now) & "#);"
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
            End If
        Loop

        cmd.Connection = Nothing
        cmd = Nothing
        adoCN.Close()
        adoCN = Nothing
    End Sub

    ''' <summary>
    ''' Enables the server, user and password boxes only while the SQL box is ticked. This handler
    ''' runs after Page_Load, which has already set chkSQLDB from the provider type, so the state
    ''' tested here is that value.
    ''' </summary>
    Protected Sub chkSQLDB_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSQLDB.CheckedChanged

        If chkSQLDB.Checked Then
            txtSQLUserID.Enabled = True
            txtSQLPassword.Enabled = True
            txtSQLServerName.Enabled = True
        Else
            txtSQLUserID.Enabled = False
            txtSQLPassword.Enabled = False
            txtSQLServerName.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Copies every CurrencyBank row from Activity.cdb into the target CurrencyMultiplier table,
    ''' using the same fill, add rows and Update pattern as the report list. Text columns turn
    ''' DBNull into "", CurrencyID is copied as is, and LastUpdated is set to the current UTC time.
    ''' </summary>
    Public Sub fp_ImportCurrencyMultipliers()

        Dim objDataSet As DataSet = Nothing
        Dim daCurrencyMultiplier As OleDbDataAdapter = Nothing
        Dim cnWS2017 As OleDbConnection = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            Dim ls_ActivityCodeFilePath As String = ""
            Dim sCon As String = ""

            objDataSet = New DataSet()
            ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()

            cmd = New OleDbCommand("SELECT CurrencyBank.* FROM CurrencyBank;", cnWS2017)
            dr = cmd.ExecuteReader
            daCurrencyMultiplier = New OleDbDataAdapter("SELECT CurrencyMultiplier.* FROM CurrencyMultiplier;", CType(Session("cnGlobal"), OleDbConnection))
            daCurrencyMultiplier.Fill(objDataSet, "CurrencyMultiplier")
            Dim drCurrencyMultiplier As DataRow
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daCurrencyMultiplier)
            While (dr.Read())
                drCurrencyMultiplier = objDataSet.Tables("CurrencyMultiplier").NewRow
                drCurrencyMultiplier("CurrencyID") = dr("CurrencyID")
                drCurrencyMultiplier("Country") = dr("Country") & ""
                drCurrencyMultiplier("CurrentMultiplier") = dr("CurrentMultiplier") & ""
                drCurrencyMultiplier("CurrencySymbol") = dr("CurrencySymbol") & ""
                drCurrencyMultiplier("DecimalChar") = dr("DecimalChar") & ""
                drCurrencyMultiplier("SeparatorChar") = dr("SeparatorChar") & ""
                drCurrencyMultiplier("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                drCurrencyMultiplier("CountryCode") = dr("CountryCode") & ""
                objDataSet.Tables("CurrencyMultiplier").Rows.Add(drCurrencyMultiplier)

            End While
            dr.Close()
            daCurrencyMultiplier.Update(objDataSet.Tables("CurrencyMultiplier"))
            cmd.Dispose()
            cnWS2017.Close()
            daCurrencyMultiplier.Dispose()
            cb4.Dispose()

        Catch ex As Exception
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cnWS2017 IsNot Nothing Then cnWS2017.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The source table is ChartOfAccounts, but rows go into AccountTypeList: type ID, name,
    ''' balance-sheet exclusion and display order, with LastUpdated set to the current UTC time.
    ''' </summary>
    Public Sub fp_ImportChartOfAccounts()

        Dim objDataSet As DataSet = Nothing
        Dim daAccountTypeList As OleDbDataAdapter = Nothing
        Dim cnWS2017 As OleDbConnection = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            Dim ls_ActivityCodeFilePath As String = ""
            Dim sCon As String = ""

            objDataSet = New DataSet()
            ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()

            cmd = New OleDbCommand("SELECT ChartOfAccounts.* FROM ChartOfAccounts;", cnWS2017)
            dr = cmd.ExecuteReader
            daAccountTypeList = New OleDbDataAdapter("SELECT AccountTypeList.* FROM AccountTypeList;", CType(Session("cnGlobal"), OleDbConnection))
            daAccountTypeList.Fill(objDataSet, "AccountTypeList")
            Dim drAccountTypeList As DataRow
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daAccountTypeList)
            While (dr.Read())
                drAccountTypeList = objDataSet.Tables("AccountTypeList").NewRow
                drAccountTypeList("AccountTypeID") = dr("AccountTypeID") & ""
                drAccountTypeList("AccountTypeName") = dr("AccountTypeName") & ""
                drAccountTypeList("ExcludeFromBalanceSheet") = dr("ExcludeFromBalanceSheet") & ""
                drAccountTypeList("DisplayOrder") = dr("DisplayOrder")
                drAccountTypeList("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                objDataSet.Tables("AccountTypeList").Rows.Add(drAccountTypeList)

            End While
            dr.Close()
            daAccountTypeList.Update(objDataSet.Tables("AccountTypeList"))
            cmd.Dispose()
            cnWS2017.Close()
            daAccountTypeList.Dispose()
            cb4.Dispose()

        Catch ex As Exception
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cnWS2017 IsNot Nothing Then cnWS2017.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Copies AccountList from Activity.cdb into the target AccountList. Every account starts with
    ''' OpenBalance 0 and as active (IsInActive 0), whatever the source holds. The Update has its
    ''' own Try, so a rejected insert still lets the command, connection, adapter and builder be
    ''' disposed.
    ''' </summary>
    Public Sub fp_ImportAccountListing()
        Dim objDataSet As DataSet = Nothing
        Dim daAccountList As OleDbDataAdapter = Nothing
        Dim cnWS2017 As OleDbConnection = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            Dim ls_ActivityCodeFilePath As String = ""
            Dim sCon As String = ""

            objDataSet = New DataSet()
            ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()

            cmd = New OleDbCommand("SELECT AccountList.* FROM AccountList;", cnWS2017)
            dr = cmd.ExecuteReader
            daAccountList = New OleDbDataAdapter("SELECT AccountList.* FROM AccountList;", CType(Session("cnGlobal"), OleDbConnection))
            ' The DataSet table is named BQAccountList, but the adapter's SELECT names
            ' AccountList, and that is the table the builder's INSERT targets.
            daAccountList.Fill(objDataSet, "BQAccountList")
            Dim drBQAccountList As DataRow
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daAccountList)

            While (dr.Read())
                drBQAccountList = objDataSet.Tables("BQAccountList").NewRow
                drBQAccountList("AccountID") = dr("AccountID") & ""
                drBQAccountList("AccountTypeID") = dr("AccountTypeID") & ""
                drBQAccountList("AccountName") = dr("AccountName") & ""
                drBQAccountList("ParentAccountID") = dr("ParentAccountID") & ""
                drBQAccountList("AccountDesc") = dr("AccountDesc") & ""
                drBQAccountList("OpenBalance") = "0"
                drBQAccountList("IsInActive") = "0"
                drBQAccountList("isSystemType") = dr("isSystemType") & ""
                drBQAccountList("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                drBQAccountList("AccountLevel") = dr("AccountLevel") & ""
                drBQAccountList("ExcludeFromBalanceSheet") = dr("ExcludeFromBalanceSheet") & ""
                drBQAccountList("DisplayOrder") = dr("DisplayOrder")
                objDataSet.Tables("BQAccountList").Rows.Add(drBQAccountList)

            End While
            dr.Close()
            Try
                daAccountList.Update(objDataSet.Tables("BQAccountList"))
            Catch ex As Exception
            End Try
            cmd.Dispose()
            cnWS2017.Close()
            daAccountList.Dispose()
            cb4.Dispose()

        Catch ex As Exception
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cnWS2017 IsNot Nothing Then cnWS2017.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for AccountMapping: map type, account, name and split flag, with LastUpdated
    ''' set to the current UTC time and the Update in its own Try.
    ''' </summary>
    Public Sub fp_ImportAccountMapping()
        Dim objDataSet As DataSet = Nothing
        Dim daAccountMapping As OleDbDataAdapter = Nothing
        Dim cnWS2017 As OleDbConnection = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            Dim ls_ActivityCodeFilePath As String = ""
            Dim sCon As String = ""

            objDataSet = New DataSet()
            ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()

            cmd = New OleDbCommand("SELECT AccountMapping.* FROM AccountMapping;", cnWS2017)
            dr = cmd.ExecuteReader
            daAccountMapping = New OleDbDataAdapter("SELECT AccountMapping.* FROM AccountMapping;", CType(Session("cnGlobal"), OleDbConnection))
            daAccountMapping.Fill(objDataSet, "BQAccountMapping")
            Dim drBQAccountMapping As DataRow
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daAccountMapping)

            While (dr.Read())
                drBQAccountMapping = objDataSet.Tables("BQAccountMapping").NewRow
                drBQAccountMapping("MapTypeID") = dr("MapTypeID") & ""
                drBQAccountMapping("AccountID") = dr("AccountID") & ""
                drBQAccountMapping("AccountName") = dr("AccountName") & ""
                drBQAccountMapping("SplitAccount") = dr("SplitAccount") & ""
                drBQAccountMapping("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                objDataSet.Tables("BQAccountMapping").Rows.Add(drBQAccountMapping)

            End While
            dr.Close()
            Try
                daAccountMapping.Update(objDataSet.Tables("BQAccountMapping"))
            Catch ex As Exception
            End Try
            cmd.Dispose()
            cnWS2017.Close()
            daAccountMapping.Dispose()
            cb4.Dispose()

        Catch ex As Exception
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cnWS2017 IsNot Nothing Then cnWS2017.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Copies TransactionTypeList. Unlike the other imports, it keeps the source LastUpdated
    ''' instead of stamping the current time.
    ''' </summary>
    Public Sub fp_ImportTransactionType()
        Dim objDataSet As DataSet = Nothing
        Dim daTransactionTypeList As OleDbDataAdapter = Nothing
        Dim cnWS2017 As OleDbConnection = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            Dim ls_ActivityCodeFilePath As String = ""
            Dim sCon As String = ""

            objDataSet = New DataSet()
            ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()
            ' The first connection is opened and closed at once; the read below uses the second
            ' one, built from the same string.
            cnWS2017.Close()

            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()

            cmd = New OleDbCommand("SELECT TransactionTypeList.* FROM TransactionTypeList;", cnWS2017)
            dr = cmd.ExecuteReader
            daTransactionTypeList = New OleDbDataAdapter("SELECT TransactionTypeList.* FROM TransactionTypeList;", CType(Session("cnGlobal"), OleDbConnection))
            daTransactionTypeList.Fill(objDataSet, "TransactionTypeList")
            Dim drTransactionTypeList As DataRow
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daTransactionTypeList)

            While (dr.Read())
                drTransactionTypeList = objDataSet.Tables("TransactionTypeList").NewRow
                drTransactionTypeList("TransactionType") = dr("TransactionType")
                drTransactionTypeList("TransactionTypeName") = dr("TransactionTypeName")
                drTransactionTypeList("LastUpdated") = dr("LastUpdated")
                objDataSet.Tables("TransactionTypeList").Rows.Add(drTransactionTypeList)

            End While
            dr.Close()
            Try
                daTransactionTypeList.Update(objDataSet.Tables("TransactionTypeList"))
            Catch ex As Exception
            End Try
            cmd.Dispose()
            cnWS2017.Close()
            daTransactionTypeList.Dispose()
            cb4.Dispose()

        Catch ex As Exception
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cnWS2017 IsNot Nothing Then cnWS2017.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one Company row whose name passes through gf_CleanString; a blank box still inserts
    ''' a row. There is no handler here, so a failure propagates out of cmdOK_Click and stops the
    ''' rest of the NEW-mode seeding.
    ''' </summary>
    Public Sub fp_updateCompanyTable()
        Dim ls_strSQL As String
        ls_strSQL = "INSERT INTO Company(CoName) VALUES ( '" & gf_CleanString(txtCompanyName.Text.Trim) & "');"
        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_strSQL)
    End Sub

    ''' <summary>
    ''' Writes CHANGE_TRANSACTIONTABLE as TRUE. Like the company insert, it has no Try of its own.
    ''' </summary>
    Public Sub fp_updateBQSTable()
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CHANGE_TRANSACTIONTABLE", "TRUE", False, "")
    End Sub

    ''' <summary>
    ''' Copies EmpSecurityTemplate rows (module, setting name and settings text) into the target,
    ''' with LastUpdated set to the current UTC time.
    ''' </summary>
    Public Sub fp_ImportEmpSecurityTemplate()

        Dim objDataSet As DataSet = Nothing
        Dim daEmpSecurityTemplate As OleDbDataAdapter = Nothing
        Dim cnWS2017 As OleDbConnection = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            Dim ls_ActivityCodeFilePath As String = ""
            Dim sCon As String = ""

            objDataSet = New DataSet()
            ls_ActivityCodeFilePath = Server.MapPath(".") & "\Setting\Activity.cdb"
            sCon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ls_ActivityCodeFilePath & ""
            cnWS2017 = New OleDbConnection(sCon)
            cnWS2017.Open()

            cmd = New OleDbCommand("SELECT * FROM EmpSecurityTemplate;", cnWS2017)
            dr = cmd.ExecuteReader
            daEmpSecurityTemplate = New OleDbDataAdapter("SELECT * FROM EmpSecurityTemplate;", CType(Session("cnGlobal"), OleDbConnection))
            daEmpSecurityTemplate.Fill(objDataSet, "EmpSecurityTemplate")
            Dim drEmpSecurityTemplate As DataRow
            Dim cb4 As OleDbCommandBuilder = New OleDbCommandBuilder(daEmpSecurityTemplate)

            While (dr.Read())
                drEmpSecurityTemplate = objDataSet.Tables("EmpSecurityTemplate").NewRow
                drEmpSecurityTemplate("ModuleID") = dr("ModuleID") & ""
                drEmpSecurityTemplate("SettingName") = dr("SettingName") & ""
                drEmpSecurityTemplate("Settings") = dr("Settings") & ""
                drEmpSecurityTemplate("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                objDataSet.Tables("EmpSecurityTemplate").Rows.Add(drEmpSecurityTemplate)
            End While
            dr.Close()
            daEmpSecurityTemplate.Update(objDataSet.Tables("EmpSecurityTemplate"))
            cmd.Dispose()
            cnWS2017.Close()
            daEmpSecurityTemplate.Dispose()
            cb4.Dispose()

        Catch ex As Exception
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cnWS2017 IsNot Nothing Then cnWS2017.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when VersionNum equals the single accepted value or is DBNull; otherwise it
    ''' returns message text that the caller shows in txtMessage. With no Miscellaneous row,
    ''' ExecuteScalar gives Nothing, which VB compares equal to "", so it gets the update message.
    ''' Any exception returns its Message, which the caller also treats as a failure.
    ''' </summary>
    Public Function fp_checkValidDB(ByRef pCon As OleDbConnection) As String
        Dim lsResult As String
        Dim lnErrNo As Integer
        Dim adoCmd As OleDbCommand
        Dim ls_Count As String = ""
        Dim strVersion As String = String.Empty
        lnErrNo = 0
        Try
            adoCmd = New OleDbCommand("SELECT Miscellaneous.VersionNum FROM Miscellaneous;", pCon)

            ' ExecuteScalar runs twice, once for the null test and once for the value; both read
            ' the first column of the first row.
            If Not IsDBNull(adoCmd.ExecuteScalar) Then
                strVersion = adoCmd.ExecuteScalar
                Select Case strVersion
                    Case "18.00"
                    Case Else
                        adoCmd = Nothing
                        ls_Count = "Web Suite has detected that your data file needs "
                        ls_Count = ls_Count & "to be updated to the current version. Web Suite "
                        ls_Count = ls_Count & "cannot open this file."
                        ls_Count = ls_Count & "You need to update your data file using BillQuick 2017. <BR>"
                        lsResult = ls_Count
                        Return (lsResult)
                End Select
            End If
            lsResult = ""
        Catch ex As Exception
            lsResult = ex.Message
        End Try
        Return (lsResult)

    End Function

    ''' <summary>
    ''' Runs on every request. On the first GET it reads Mode and DataProviderType from the query
    ''' string, falling back to NEW and JET when there is none. It stores them upper-cased in the
    ''' session and prefills the fields from the settings file. On every request it then sets
    ''' captions, tips and control visibility from those session values.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        cmdCancel.OnClientClick = "javascript:window.history.go(-1);return false;"
        lblVersion.Text = Session("ls_Version")
        Dim ls_Msg As String = ""
        If Not Page.IsPostBack Then
            Dim ls_Mode As String
            Dim ls_DataProviderType As String
            ls_Mode = "NEW"
            ls_DataProviderType = "JET"
            If Request.QueryString.Count > 0 Then
                ls_Mode = Request.QueryString("Mode")
                ls_DataProviderType = Request.QueryString("DataProviderType")
            End If

            ' Upper-casing here lets every later comparison match query values written in any
            ' case.
            Session("DBMode") = ls_Mode.ToUpper
            Session("DBProviderType") = ls_DataProviderType.ToUpper
            chkMigratePreviousFilterSettings.Visible = True
            If Session("DBMode").ToString.ToUpper = "NEW" Then
                chkMigratePreviousFilterSettings.Visible = False
            End If
            Try
                If Session("DBProviderType").ToString.ToUpper = "JET" Then
                    ' For JET only the data file path is prefilled; otherwise it prefills server,
                    ' catalog, user, decrypted password and the Windows-auth flag. A failure
                    ' part-way leaves the remaining fields blank.
                    txtDatabaseName.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName", Session("gs_SettingPath"))
                Else
                    txtSQLServerName.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ServerName", Session("gs_SettingPath"))
                    txtDatabaseName.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InitialCatalog", Session("gs_SettingPath"))
                    txtSQLUserID.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UID", Session("gs_SettingPath"))
                    txtSQLPassword.Text = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "PWD", Session("gs_SettingPath")))
                    ' The stored flag is the CInt written by cmdOK_Click, -1 or 0, and the string
                    ' converts to True or False on assignment.
                    chkUseWinAuth.Checked = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UseWinAuth", Session("gs_SettingPath"))
                End If
            Catch ex As Exception

            End Try

            Try
                Dim ls_FileAttachmentPath As String = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "FileAttachmentPath", Session("gs_SettingPath"))

                If ls_FileAttachmentPath = "" Then
                    ' Same drive-root default as in cmdOK_Click, so the box shows the folder that
                    ' would be used if left unchanged.
                    ls_FileAttachmentPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) + "\BillQuickData\2017\FileAttachment\"
                End If

                txtFileAttachment.Text = ls_FileAttachmentPath

            Catch ex As Exception

            End Try


            Try
                Dim ls_ReportsPath As String = ""
                ls_ReportsPath = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ReportsPath", Session("gs_SettingPath"))
                If ls_ReportsPath = "" Then
                    ' MapPath("..\Reports") resolves to a Reports folder in the parent of this
                    ' page's folder; invoices use the same rule below.
                    ls_ReportsPath = Server.MapPath("..\Reports")
                End If

                txtReportsLocation.Text = ls_ReportsPath

            Catch ex As Exception

            End Try

            Try
                Dim ls_invoicePath As String = ""
                ls_invoicePath = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InvoicesPath", Session("gs_SettingPath"))
                If ls_invoicePath = "" Then
                    ls_invoicePath = Server.MapPath("..\Invoices")
                End If

                txtInvoicesLocation.Text = ls_invoicePath

            Catch ex As Exception

            End Try

            Try
                Dim ls_LogPath As String = ""

                ls_LogPath = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogPath", Session("gs_SettingPath"))
                If String.IsNullOrEmpty(ls_LogPath) Then
                    ls_LogPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) + "\BillQuickData\2017\"
                End If

                txtLogPath.Text = ls_LogPath

                Dim ls_LogOption As String = ""
                ls_LogOption = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogEvents", Session("gs_SettingPath"))
                If String.IsNullOrEmpty(ls_LogOption) Then
                    ls_LogOption = "0"
                End If
                ' "0" converts to False, so logging starts unticked when the setting is missing.
                chkLogPath.Checked = ls_LogOption

            Catch ex As Exception

            End Try
        End If

        Dim strMode As String
        strMode = Session("DBMode").ToString.ToUpper


        Select Case strMode
            ' OPENSAMPLE and OPEN differ only in the caption: both hide the company name and point
            ' help at the open-existing page. Any other mode leaves the caption and button text as
            ' set in the markup.
            Case "OPENSAMPLE"

                lblCaption.Text = "Open Sample database"
                cmdOK.Text = "Open"
                txtCompanyName.Visible = False
                lblCompanyName.Visible = False
                If Session("DBProviderType").ToUpper = "JET" Then
                    ls_Msg = "Please enter full path of your company data file.<BR>"
                    ls_Msg = ls_Msg & "Example: C:\BillQuickData\2017\MyCompany.mdb"
                Else
                    ls_Msg = "Please enter your BillQuick data file name, SQL Server name and login credentials. By default "
                    ls_Msg = ls_Msg & "SQL Server User ID is <b>BillQuickSQL</b> and Password is <b>admin</b>. <br>"
                End If
                lnkHelp.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../WebSuitehelp/open_existing_company_file.htm');Nwnd.focus();")
            Case "OPEN"
                lblCaption.Text = "Open an existing company file"
                cmdOK.Text = "Open"
                txtCompanyName.Visible = False
                lblCompanyName.Visible = False
                If Session("DBProviderType").ToUpper = "JET" Then
                    ls_Msg = "Please enter full path of your company data file.<BR>"
                    ls_Msg = ls_Msg & "Example: C:\BillQuickData\2017\MyCompany.mdb"
                Else
                    ls_Msg = "Please enter your BillQuick data file name, SQL Server name and login credentials. By default "
                    ls_Msg = ls_Msg & "SQL Server User ID is <b>BillQuickSQL</b> and Password is <b>admin</b>. <br>"
                End If
                lnkHelp.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../WebSuitehelp/open_existing_company_file.htm');Nwnd.focus();")

            Case "NEW"
                lblCaption.Text = "Create a new database"
                cmdOK.Text = "Create"

                If Session("DBProviderType").ToUpper = "JET" Then
                    ls_Msg = "Please enter your company name and data file name. By default "
                    ls_Msg = ls_Msg & "your data file will be created in <b>BillQuickData</b> folder on the same drive as your web site.<BR>"
                    ls_Msg = ls_Msg & "Example: C:\BillQuickData\2017\MyCompany.mdb"
                Else
                    ls_Msg = "Please enter SQL Server Name, database name and SQL Server system administrator's User ID and Password."
                End If
                txtCompanyName.Enabled = True
                lblCompanyName.Enabled = True
                ' In NEW mode, leaving the company box copies its text into the database name box
                ' on the client when that box is still empty.
                txtCompanyName.Attributes.Add("onblur", "javascript:if(document.getElementById('txtDatabaseName').value=='') document.getElementById('txtDatabaseName').value=this.value;")
                lnkHelp.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../WebSuitehelp/new_company.htm');Nwnd.focus();")
        End Select

        ' The data-file password box is hidden on every request; only the JET branch below can
        ' show it again.
        txtPassword.Visible = False
        lblPassword.Visible = False
        lblTips.Text = ls_Msg
        ' JET hides all SQL controls and forces chkSQLDB off. SQL and MSDE show them and force it
        ' on, and cmdOK_Click tests that box to choose the provider. The password box shows only
        ' for JET with PWDMODE=ON. JET also moves the remaining fieldsets up with fixed pixel
        ' offsets.
        Select Case CStr(Session("DBProviderType").ToString.ToUpper)
            Case "JET"
                chkUseWinAuth.Enabled = False
                txtSQLUserID.Enabled = False
                txtSQLPassword.Enabled = False
                txtSQLServerName.Enabled = False
                chkUseWinAuth.Visible = False
                txtSQLUserID.Visible = False
                txtSQLPassword.Visible = False
                txtSQLServerName.Visible = False
                txtDatabaseName.Enabled = True
                chkSQLDB.Checked = False
                chkSQLDB.Visible = False
                pnlSQLServer.Visible = False
                ' The panel's Visible flag keeps it out of the output, while the display style
                ' hides the surrounding HTML fieldset element.
                fsSQLServer.Style("display") = "none"
                cmdBrowse.Visible = True
                If Request.QueryString("PWDMODE") = "ON" Then
                    txtPassword.Visible = True
                    lblPassword.Visible = True
                End If

                fsFileAttachment.Style("top") = "180px"
                fsReportsLocation.Style("top") = "255px"
                fsLogFile.Style("top") = "360px"
                pnlLogin.Style("height") = "570px"

            Case "SQL", "MSDE"
                cmdBrowse.Visible = False
                chkUseWinAuth.Enabled = True
                txtSQLUserID.Enabled = True
                txtSQLPassword.Enabled = True
                txtSQLServerName.Enabled = True
                txtDatabaseName.Enabled = True
                chkSQLDB.Checked = True
                chkUseWinAuth.Visible = True
                txtSQLUserID.Visible = True
                txtSQLPassword.Visible = True
                txtSQLServerName.Visible = True
                pnlSQLServer.Visible = True
                fsSQLServer.Style("display") = "block"
        End Select
    End Sub

    ''' <summary>
    ''' Reversible character cipher. Encryption picks a random seed from 1 to 255 and writes it as
    ''' hex. For each character it adds the previous output value modulo 255, XORs the result with
    ''' the next key character (cycling through Key) and appends it in hex; each output becomes the
    ''' next chain value. Decryption reads the seed from the first two hex digits and reverses each
    ''' step, two digits at a time.
    ''' </summary>
    Private Function gf_crypt(ByVal Action As String, ByVal Key As String, ByVal Src As String, Optional ByVal doReverseCheck As Boolean = True)
        'Purpose:        Encrypt or Decrypt a text string using a simple caesar cipher
        'Usage            gf_crypt(aAction, aKey, aSrc[, aDoReverseCheck])
        'Pass arguments:  Action. . . . . . . . . .One character code, "E" =  Encryption, "D" = Decryption
        '                 Key. . . . . . . . . . .Key code to use in the Caesar cipher transposition
        '                 Src. . . . . . . . . . .Source text
        Dim Code As String = String.Empty
        Dim KPos As Short
        Dim KLen, i As Short
        Dim cripChar, Uncrypt As Short
        Dim DecodedChar As Short
        Dim Source As String = String.Empty

        Source = Src
        KLen = Key.Length

        If Action = "E" Then 'Encrypt the Source string into Code string
            Dim RandomByte(0) As Byte
            Using Generator As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                Generator.GetBytes(RandomByte)
            End Using
            ' Byte 254 gives 255, and byte 255 wraps to 0 and then 1, so the seed is never 0.
            cripChar = CShort(RandomByte(0) Mod 255 + 1)
            Code = Hex(cripChar)
            For i = 1 To Len(Src)
                ' Worked example with seed 0x20 (32) and first key character B (66): 'A' (65) + 32
                ' = 97, and 97 Xor 66 = 35, appended as "23", so "A" encrypts to "2023".
                ' Decryption: 35 Xor 66 = 97, which is above 32, so 97 - 32 = 65, 'A'.
                Uncrypt = (Asc(Mid(Src, i, 1)) + cripChar) Mod 255
                If KPos < KLen Then KPos = KPos + 1 Else KPos = 1
                Uncrypt = Uncrypt Xor Asc(Mid(Key, KPos, 1))
                Code = Code + Hex(Uncrypt)
                cripChar = Uncrypt
            Next i
        Else 'Decrypt the Source string into Code string
            cripChar = CShort(Val("&H" & Left(Src, 2)))
            For i = 3 To Len(Src) Step 2
                Uncrypt = CShort(Val("&H" & Trim(Mid(Src, i, 2))))
                If KPos < KLen Then KPos = KPos + 1 Else KPos = 1
                DecodedChar = Uncrypt Xor Asc(Mid(Key, KPos, 1))
                ' The sum was taken modulo 255, so a decoded value at or below the chain value has
                ' wrapped; adding 255 back restores it.
                If DecodedChar <= cripChar Then
                    DecodedChar = 255 + DecodedChar - cripChar
                Else
                    DecodedChar = DecodedChar - cripChar
                End If
                Code = Code + Chr(DecodedChar)
                cripChar = Uncrypt
            Next i
        End If
        Return (Code)
    End Function

    ' Encrypting Function
    Private Function DoEncrypt(ByVal StringPassed As String) As String
        ' Nothing becomes "", which encrypts to the seed alone. Each attempt draws a new random
        ' seed, so the output differs per attempt. The loop keeps the first text whose decryption,
        ' with NUL characters removed, equals the input, trying at most 101 times; without a match
        ' it returns the last attempt.
        If StringPassed Is Nothing Then StringPassed = ""
        Dim sKey As String = ""
        Dim tKey As String = ""
        Dim i As Integer
        For i = 0 To 100
            sKey = gf_crypt("E", "BRINOMEX", StringPassed)
            sKey = sKey.Replace(Chr(0), "")
            tKey = gf_crypt("D", "BRINOMEX", sKey)
            tKey = tKey.Replace(Chr(0), "")
            If tKey = StringPassed Then
                DoEncrypt = sKey
                Exit For
            End If

        Next
        Return sKey
    End Function

    ' Decrypting String
    Private Function DoDecrypt(ByVal StringPassed As String) As String
        ' Decrypts, re-encrypts with a fresh seed and accepts the result once decrypting that
        ' again gives the same text. The decryption of the unchanged input is the same on every
        ' pass, so only the check varies. After 101 passes without a match it still returns that
        ' decryption.
        If StringPassed Is Nothing Then StringPassed = ""
        Dim sKey As String = ""
        Dim tKey As String = ""
        Dim i As Integer
        For i = 0 To 100
            tKey = gf_crypt("D", "BRINOMEX", StringPassed)
            tKey = tKey.Replace(Chr(0), "")
            sKey = gf_crypt("E", "BRINOMEX", tKey)
            sKey = sKey.Replace(Chr(0), "")
            If tKey = gf_crypt("D", "BRINOMEX", sKey) Then
                DoDecrypt = tKey
                Exit For
            End If
        Next
        Return tKey
    End Function

    ''' <summary>
    ''' Reads CoName from Company into Session("gs_CoName"), storing "" when the scalar is empty. On
    ''' any error the session value is left as it was.
    ''' </summary>
    Private Sub gp_GetCompanyInfo()
        Try
            Dim strSQL As String = "SELECT CoName FROM Company;"
            Dim CoName As String = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))

            If CoName = "" Then
                Session("gs_CoName") = ""
            Else
                Session("gs_CoName") = CoName
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Wires the client-side browse buttons. For JET in NEW mode the picker selects a folder for
    ''' the new data file; when opening, it selects an existing .mdb file. The other four pickers
    ''' always select folders, each naming the text box that folderlist.aspx fills.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If Session("DBProviderType").ToString.ToUpper = "JET" Then
            If Session("DBMode").ToString.ToUpper = "NEW" Then
                cmdBrowse.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtDatabaseName&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
            Else
                cmdBrowse.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtDatabaseName&RootFolder=&FileType=mdb&SelMode=File&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
            End If
        End If

        cmdBrowseFileLink.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtFileAttachment&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseLogPath.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtLogPath&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseReports.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtReportsLocation&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseInvoices.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtInvoicesLocation&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")

    End Sub

    ''' <summary>
    ''' Renames each BQSTable parameter matching the LIKE pattern from the previous year to the
    ''' current one. Replace changes every occurrence of the year digits in the name: with 2003 and
    ''' 2004, BQWS2003_U1_P_FILTERS becomes BQWS2004_U1_P_FILTERS. If the new name is free, the row
    ''' is renamed. If it is taken, the existing current-year row is deleted first, so the older
    ''' settings replace it.
    ''' </summary>
    Private Sub fp_MigrateFilterSettings(ByVal pLastyearPName As String, ByVal pCurrentYear As Integer, ByVal pPreviousYear As Integer)
        Dim strSQL As String = ""
        Dim dr As IDataReader = Nothing
        Dim ls_newParamName As String = ""

        Try
            Dim ll_count As Integer
            strSQL = "SELECT ParamName FROM BQSTable WHERE ParamName LIKE '" & pLastyearPName & "';"
            dr = gf_ExecuteReader(strSQL, Web.HttpContext.Current.Session("cnGlobal"))
            While dr.Read
                ls_newParamName = Replace(dr!ParamName, pPreviousYear, pCurrentYear)
                ' The "Integer" argument asks gf_ExecuteQueryScalar for an integer result, so it
                ' compares directly with 0.
                ll_count = gf_ExecuteQueryScalar("SELECT COUNT(ParamName) FROM BQSTable WHERE ParamName='" & ls_newParamName & "'", CType(Session("cnGlobal"), OleDbConnection), "Integer")
                If ll_count = 0 Then
                    strSQL = "UPDATE BQSTable SET ParamName='" & ls_newParamName & "' WHERE ParamName = '" & dr!ParamName & "'"
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
                Else
                    ' Rechecks that the old row still exists before deleting the current-year row,
                    ' so that row is removed only when there is a row to take its name.
                    ll_count = CInt(gf_ExecuteQueryScalar("SELECT COUNT(ParamName) FROM BQSTable WHERE ParamName='" & dr!ParamName & "'", CType(Session("cnGlobal"), OleDbConnection)))
                    If ll_count > 0 Then
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), "DELETE FROM BQSTable WHERE ParamName='" & ls_newParamName & "'")
                        strSQL = "UPDATE BQSTable SET ParamName='" & ls_newParamName & "' WHERE ParamName = '" & dr!ParamName & "'"
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
                    End If
                End If

            End While
        Catch ex As Exception

        Finally
            ' gp_CloseReader runs on both success and failure; the reader is still Nothing if the
            ' query itself failed.
            gp_CloseReader(dr)
        End Try

    End Sub

    ''' <summary>
    ''' For the given parameter, rewrites ParamValue to a new page-loading script when the saved
    ''' value mentions one of four settings or report pages, and only when the version year is above
    ''' 2011. The doubled single quotes are escapes inside the SQL string literal, so the stored
    ''' value holds single quotes. The update matches ParamName exactly, while the select uses LIKE.
    ''' </summary>
    Private Sub fp_UpdatePaths(ByVal paramName As String, ByVal ls_WS_Version As Integer)

        Dim strSQL As String = ""
        Dim dr As IDataReader = Nothing
        Dim dropCmd As OleDbCommand = Nothing
        Dim ls_NewValue As String = ""

        Try
            strSQL = "SELECT ParamValue FROM BQSTable WHERE ParamName LIKE '" & paramName & "';"
            dr = gf_ExecuteReader(strSQL, Web.HttpContext.Current.Session("cnGlobal"))

            ' Nothing from gf_ExecuteReader means no rows are processed and nothing is updated.
            If Not dr Is Nothing Then
                While dr.Read
                    If ls_WS_Version > 2011 Then

                        If (dr!ParamValue.ToString.Contains("GlobalSettings.aspx")) Then
                            ls_NewValue = "pageLoad(''ApplicationSettings/GlobalSettings.aspx'', ''ts_setting'', ''Global Settings'',null);pageLoadfromTabs(''ApplicationSettings/GlobalSettings.aspx'',''ts_setting'',''Global Settings'',''tab_globalsetting'')"

                        ElseIf (dr!ParamValue.ToString.Contains("UserPreference.aspx")) Then
                            ls_NewValue = "pageLoad(''ApplicationSettings/UserPreference.aspx'', ''ts_setting'', ''Preferences'',''btnsetting'');pageLoadfromTabs(''ApplicationSettings/GlobalSettings.aspx'',''ts_setting'',''Preferences'',''tab_userpreference'')"
                        ElseIf (dr!ParamValue.ToString.Contains("changePwd.aspx")) Then
                            ls_NewValue = "pageLoad(''ApplicationSettings/changePwd.aspx'', ''ts_setting'', ''Password'',''btnsetting'');pageLoadfromTabs(''ApplicationSettings/changePwd.aspx'',''ts_setting'',''Password'',''tab_password'')"

                        ElseIf (dr!ParamValue.ToString.Contains("MoreReports.aspx")) Then
                            ls_NewValue = "pageLoad(''ReportCenter/MoreReports.aspx'', ''ts_report'', ''Report Center'',''btnreport'');"
                        End If

                        If Not ls_NewValue = "" Then
                            strSQL = "UPDATE BQSTable SET ParamValue='" & ls_NewValue & "'" & " WHERE ParamName = '" & paramName & "'"
                            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQL)
                        End If
                    End If

                End While

            End If

        Catch ex As Exception

        End Try


    End Sub

End Class
