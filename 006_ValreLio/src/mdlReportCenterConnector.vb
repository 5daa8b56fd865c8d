Option Explicit On

Imports Microsoft.VisualBasic
Imports System.IO.Compression
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.SessionState
Imports System.Collections.Specialized
Imports System.Web.HttpServerUtility
Imports System.Web.HttpUtility
Imports System.Web.Configuration

''' <summary>
''' Sets up an ASP.NET session for the report center from an encrypted parameter string sent by a
''' calling application, then redirects to the page that shows the reports. It first resets a fixed
''' set of session keys to defaults and chooses hosted or standard branding from the HostMode app
''' setting. It then decrypts and parses ReportCenterConfigInfo into provider, connection string,
''' user and path values, checks them and copies them into the session. From the connection string
''' it builds an OLE DB connection, kept in session as cnGlobal, which gf_GetSettings uses to find
''' the reports folder and the Ajax page size. A missing required value writes a message and ends
''' the response, so every later step can assume the session is filled.
''' </summary>
Module mdlReportCenterConnector
    Sub gp_ConnectToReportCenter()
        Dim ls_DataProvider As String
        Dim ls_ConnectString As String
        Dim cnAdo As OleDbConnection
        Dim ls_currentCulture As String
        Dim ls_SettingPath As String
        Dim ls_IsSecurityOn As String
        Dim ls_UserPassword As String
        Dim ls_UserID As String
        Dim ls_DBID As String
        Dim ls_FileAttachmentPath As String
        Dim ls_ProductFlavor As String
        Dim ls_IsEvalMode As String
        Dim ls_ReportExportsPath As String
        Dim ReportCenterInfo As String
        'Assign session for connection
        'For Eval Msg
        'InEvalMode is no need to change on runtime it will stsand as configure so 
        'We can only configure it once on the ini setting
        HttpContext.Current.Session("ID") = HttpContext.Current.Session.SessionID
        ' Session values are reset first so that values left by an earlier call in the same
        ' session are overwritten before the query string is read. Keys that the parsed parameters
        ' fill later start here as empty strings.
        HttpContext.Current.Session("DisplayExceptions") = "-1"
        HttpContext.Current.Session("HelpFileLink") = "WebiHelp/billquickonline.htm"
        HttpContext.Current.Session("gs_MyProductName") = "Web Suite"

        HttpContext.Current.Session("BQCommandTimeOut") = 30
        HttpContext.Current.Session("IsSQL2000") = False

        HttpContext.Current.Session("Mode") = ""
        HttpContext.Current.Session("gs_DataProvider") = ""
        HttpContext.Current.Session("gs_ConnectString") = ""
        HttpContext.Current.Session("gs_ConnectStringSQLNative") = ""

        HttpContext.Current.Session("gs_UserID") = ""
        HttpContext.Current.Session("gs_UserPassword") = ""
        HttpContext.Current.Session("currentCulture") = ""
        HttpContext.Current.Session("isSecurityOn") = ""
        HttpContext.Current.Session("gs_ProdFlavor") = ""
        HttpContext.Current.Session("InEvalMode") = ""

        Dim request As HttpRequest = HttpContext.Current.Request
        Dim response As HttpResponse = HttpContext.Current.Response

        ' HostMode is read only when the key is present. CBool of a value such as "true" turns on
        ' hosted mode, which also makes DBID a required parameter further down. A missing key
        ' gives the same branding as a false value.
        If System.Configuration.ConfigurationManager.AppSettings("HostMode") IsNot Nothing Then
            If CBool(System.Configuration.ConfigurationManager.AppSettings("HostMode")) Then
                HttpContext.Current.Session("Mode") = "HOST"
                HttpContext.Current.Session("HelpFileLink") = "WebiHelp/billquickonline.htm"
                ' When HostMode is true, MyProductName must exist in appSettings because ToString
                ' is called on it directly.
                HttpContext.Current.Session("gs_MyProductName") = System.Web.Configuration.WebConfigurationManager.AppSettings("MyProductName").ToString
            Else
                HttpContext.Current.Session("Mode") = ""
                HttpContext.Current.Session("HelpFileLink") = "WebSuiteHelp/websuite.htm"
                HttpContext.Current.Session("gs_MyProductName") = "Web Suite"
            End If
        Else
            HttpContext.Current.Session("Mode") = ""
            HttpContext.Current.Session("HelpFileLink") = "WebSuiteHelp/websuite.htm"
            HttpContext.Current.Session("gs_MyProductName") = "Web Suite"
        End If

        ' The whole connection setup runs only when ReportCenterConfigInfo is in the query string.
        ' Without it, the final Else branch stops the request.
        If request.QueryString.Count > 0 AndAlso request.QueryString("ReportCenterConfigInfo") IsNot Nothing Then
            'WS Comp App Flow
            'if from WS, page redirect to Client Landing page with paramter InvToSingleMail=False
            'Java script open a mini browser with parameter InvToSingleMail=True, so it will send individual mail to client don't display in the browser
            ReportCenterInfo = request.QueryString("ReportCenterConfigInfo")

            If ReportCenterInfo Is Nothing Then
                response.Write("Report Center Application needs calling application - ReportCenterParams value is missing")
                response.End()
            End If

            'decrypt report params
            ReportCenterInfo = DoDecryptSafeMode(ReportCenterInfo)
            ' An empty result from DoDecryptSafeMode is treated as a failed decrypt. Response.End
            ' stops the page here, so the parse below only ever sees non-empty text.
            If ReportCenterInfo = "" Then
                response.Write("Report Center Application needs calling application - ReportCenterParams decrypt value return empty string")
                response.End()
            End If

            Dim QueryStringCollection As Specialized.NameValueCollection = Nothing
            Try
                ' The decrypted text is itself a query string, for example
                ' "DataProvider=SQL&DBConString=...&UserID=...". It becomes a name/value
                ' collection that each block below reads by key.
                QueryStringCollection = HttpUtility.ParseQueryString(ReportCenterInfo)
            Catch ex As Exception
                response.Write("Report Center Application  - ReportCenterParams Parse Query Collection returned an exception")
                gp_LogExceptionHandler(ex, False)
                response.End()
            End Try

            'Send Report Parameter data


            'DataProvider
            ls_DataProvider = Nothing
            ' GetValues returns Nothing for an absent key and an array for a present one. Only the
            ' first entry is used, so "DataProvider=SQL&DataProvider=JET" yields "SQL". The same
            ' pattern repeats for every key below.
            If QueryStringCollection.GetValues("DataProvider") IsNot Nothing Then
                ls_DataProvider = QueryStringCollection.GetValues("DataProvider")(0)
            Else
                ls_DataProvider = ""
            End If
            If ls_DataProvider = "" Then
                response.Write("Report Center Application  - ReportCenterParams QueryString DataProvider value is empty")
                response.End()
            End If

            'DBCString

            ls_ConnectString = ""
            If QueryStringCollection.GetValues("DBConString") IsNot Nothing Then
                ls_ConnectString = QueryStringCollection.GetValues("DBConString")(0)
            Else
                ls_ConnectString = ""
            End If
            If ls_ConnectString = "" Then
                response.Write("Report Center Application  - ReportCenterParams QueryString DBConString value is empty")
                response.End()
            Else
                ' The connection string is encrypted a second time inside the already decrypted
                ' parameters. It is decrypted again only when it is non-empty.
                ls_ConnectString = DoDecryptSafeMode(ls_ConnectString)
            End If

            'IsSecurityOn
            ls_IsSecurityOn = ""
            If QueryStringCollection.GetValues("IsSecurityOn") IsNot Nothing Then
                ls_IsSecurityOn = QueryStringCollection.GetValues("IsSecurityOn")(0)
            Else
                ls_IsSecurityOn = ""
            End If
            If ls_IsSecurityOn = "" Then
                response.Write("Report Center Application  - ReportCenterParams QueryString IsSecurityOn value is empty")
                response.End()
            End If

            'UserID
            ls_UserID = ""
            If QueryStringCollection.GetValues("UserID") IsNot Nothing Then
                ls_UserID = QueryStringCollection.GetValues("UserID")(0)
            Else
                ls_UserID = ""
            End If
            ' UserID is decrypted before the empty check, so a value that decrypts to nothing is
            ' rejected just like a missing key.
            ls_UserID = DoDecryptSafeMode(ls_UserID)
            If ls_UserID = "" Then
                response.Write("Report Center Application  - ReportCenterParams QueryString ls_UserID value is empty")
                response.End()
            End If

            'Culture
            ls_currentCulture = ""
            If QueryStringCollection.GetValues("currentCulture") IsNot Nothing Then
                ls_currentCulture = QueryStringCollection.GetValues("currentCulture")(0)
            Else
                ls_currentCulture = ""
            End If
            If ls_currentCulture = "" Then
                response.Write("Report Center Application  - ReportCenterParams QueryString ls_currentCulture value is empty")
                response.End()
            End If

            'LinkedFilePath
            ls_FileAttachmentPath = ""
            If QueryStringCollection.GetValues("FileAttachmentPath") IsNot Nothing Then
                ls_FileAttachmentPath = QueryStringCollection.GetValues("FileAttachmentPath")(0)
            Else
                ls_FileAttachmentPath = ""
            End If
            If ls_FileAttachmentPath = "" Then
                response.Write("Report Center Application  - ReportCenterParams QueryString ls_FileAttachmentPath value is empty")
                response.End()
            End If

            'DBID
            ls_DBID = ""
            ' DBID is required only in hosted mode. Outside hosted mode ls_DBID stays empty and is
            ' still written to the session.
            If HttpContext.Current.Session("Mode") = "HOST" Then
                If QueryStringCollection.GetValues("DBID") IsNot Nothing Then
                    ls_DBID = QueryStringCollection.GetValues("DBID")(0)
                Else
                    ls_DBID = ""
                End If
                If ls_DBID = "" Then
                    response.Write("Report Center Application  - ReportCenterParams QueryString ls_DBID value is empty")
                    response.End()
                End If
            End If

            'ReportExportsForderPath
            ls_ReportExportsPath = ""
            ' ReportExportsPath is optional. A missing key stores an empty string in the session
            ' instead of ending the request.
            If QueryStringCollection.GetValues("ReportExportsPath") IsNot Nothing Then
                ls_ReportExportsPath = QueryStringCollection.GetValues("ReportExportsPath")(0)
            Else
                ls_ReportExportsPath = ""
            End If

            'USER PASSWORD
            ls_UserPassword = ""
            If QueryStringCollection.GetValues("UserPassword") IsNot Nothing Then
                ls_UserPassword = QueryStringCollection.GetValues("UserPassword")(0)
            Else
                ls_UserPassword = ""
            End If
            ' The password is decrypted but never checked, so an absent password is accepted and
            ' stored.
            ls_UserPassword = DoDecryptSafeMode(ls_UserPassword)

            'ProductFlavor
            ls_ProductFlavor = ""
            ' The key is read as ProductFalvor, so a caller must send it with exactly that
            ' spelling or the flavor stays empty.
            If QueryStringCollection.GetValues("ProductFalvor") IsNot Nothing Then
                ls_ProductFlavor = QueryStringCollection.GetValues("ProductFalvor")(0)
            Else
                ls_ProductFlavor = ""
            End If

            'IsEvalMode
            ls_IsEvalMode = ""
            If QueryStringCollection.GetValues("IsEvalMode") IsNot Nothing Then
                ls_IsEvalMode = QueryStringCollection.GetValues("IsEvalMode")(0)
            Else
                ls_IsEvalMode = ""
            End If

            ' Both connection keys start with the decrypted string. gs_ConnectStringSQLNative
            ' keeps it unchanged, while gs_ConnectString may be rewritten for OLE DB below.
            HttpContext.Current.Session("gs_ConnectString") = ls_ConnectString
            HttpContext.Current.Session("gs_ConnectStringSQLNative") = ls_ConnectString
            HttpContext.Current.Session("gb_SecurityOn") = ls_IsSecurityOn
            HttpContext.Current.Session("gs_UserID") = ls_UserID
            HttpContext.Current.Session("gs_DataProvider") = ls_DataProvider
            HttpContext.Current.Session("LinkedFilePath") = ls_FileAttachmentPath

            HttpContext.Current.Session("gs_currentCulture") = ls_currentCulture
            HttpContext.Current.Session("DBID") = ls_DBID

            HttpContext.Current.Session("gs_ReportExportsPath") = ls_ReportExportsPath

            HttpContext.Current.Session("gs_UserPassword") = ls_UserPassword
            HttpContext.Current.Session("gs_ProdFlavor") = ls_ProductFlavor
            HttpContext.Current.Session("InEvalMode") = ls_IsEvalMode

            ' The provider is compared after ToUpper, so "sql" and "Sql" also take the SQL branch.
            ' Any other provider value goes to the file database branch.
            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then

                Dim SqlConnectionString As String = HttpContext.Current.Session("gs_ConnectStringSQLNative")
                ' A string that SqlConnectionStringBuilder cannot parse raises an exception from
                ' this constructor.
                Dim SqlBuilder As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(SqlConnectionString)
                ' Parse the server from the datasource.
                HttpContext.Current.Session("gs_ServerName") = SqlBuilder.DataSource
                HttpContext.Current.Session("gs_InitialCatalog") = SqlBuilder.InitialCatalog
                HttpContext.Current.Session("gs_saUID") = SqlBuilder.UserID
                HttpContext.Current.Session("gs_saPWD") = SqlBuilder.Password
                HttpContext.Current.Session("UseWinAuth") = SqlBuilder.IntegratedSecurity

                ' The string is rebuilt in OLE DB form for the shared OleDbConnection. For
                ' example, "Data Source=srv;Initial Catalog=db;User ID=u;Password=p" becomes
                ' "Provider=SQLOLEDB;Data Source=srv;Initial Catalog=db;User ID=u;Password=p". Any
                ' other keywords in the original string are not carried over.
                HttpContext.Current.Session("gs_ConnectString") = "Provider=SQLOLEDB;Data Source=" & HttpContext.Current.Session("gs_ServerName") &
                                               ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") &
                                               ";User ID=" & HttpContext.Current.Session("gs_saUID") &
                                               ";Password=" & HttpContext.Current.Session("gs_saPWD")
                ' With integrated security, the User ID and Password parts remain in the string,
                ' empty when the source had none, and SSPI is appended after them.
                If SqlBuilder.IntegratedSecurity Then
                    HttpContext.Current.Session("gs_ConnectString") = HttpContext.Current.Session("gs_ConnectString") & ";Integrated Security=SSPI"
                End If
            Else
                ' Any non-SQL provider is read as an OLE DB string for a file database. Its Data
                ' Source, the file path, is stored both as the initial catalog and as DBName. The
                ' Jet database password keyword fills both password keys.
                Dim OleConnectionString As String = HttpContext.Current.Session("gs_ConnectString")
                Dim OleBuilder As OleDb.OleDbConnectionStringBuilder = New OleDb.OleDbConnectionStringBuilder(OleConnectionString)
                ' Parse the server from the datasource.
                HttpContext.Current.Session("gs_ServerName") = ""
                HttpContext.Current.Session("gs_InitialCatalog") = OleBuilder.DataSource
                HttpContext.Current.Session("gs_saUID") = ""
                HttpContext.Current.Session("gs_saPWD") = OleBuilder("Jet OLEDB:Database Password")
                HttpContext.Current.Session("UseWinAuth") = "0"
                HttpContext.Current.Session("DBName") = OleBuilder.DataSource
                HttpContext.Current.Session("Password") = OleBuilder("Jet OLEDB:Database Password")

            End If

            'set ini file path
            ls_SettingPath = System.Web.HttpContext.Current.Server.MapPath(".") & "\Setting\BQWEBIS2017.ini"
            ' MapPath(".") resolves against the folder of the current request, so the ini file is
            ' looked up in a Setting folder beside the requested page.
            HttpContext.Current.Session("gs_SettingPath") = ls_SettingPath

            ' The connection is created here but not opened. It is shared through the session as
            ' cnGlobal and passed to gf_GetSettings to read stored settings.
            cnAdo = New OleDbConnection
            cnAdo.ConnectionString = HttpContext.Current.Session("gs_ConnectString")
            HttpContext.Current.Session("cnGlobal") = cnAdo

            'get setting for reports path
            HttpContext.Current.Session("ReportsPath") = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_REPORTS_LOCATION", "", False, "", False)
            ' The reports folder is looked up in order. The GENERAL_REPORTS_LOCATION setting is
            ' used when it names an existing directory; otherwise the value comes from ReportsPath
            ' in the APPSETTINGS section of the ini file.
            If HttpContext.Current.Session("ReportsPath") Is Nothing OrElse HttpContext.Current.Session("ReportsPath") = "" OrElse IO.Directory.Exists(HttpContext.Current.Session("ReportsPath")) = False Then
                HttpContext.Current.Session("ReportsPath") = ff_GetSettings("APPSETTINGS", "ReportsPath", HttpContext.Current.Session("gs_SettingPath"))
            End If

            ' The ini value is not checked for existence. Only an empty result falls back to a
            ' Reports folder under the application root, for example "C:\Sites\App\" plus
            ' "Reports".
            If HttpContext.Current.Session("ReportsPath") = "" Then
                Dim ls_ApplicationPath As String = System.Web.HttpRuntime.AppDomainAppPath
                HttpContext.Current.Session("ReportsPath") = ls_ApplicationPath & "Reports"
            End If
        Else
            ' Without ReportCenterConfigInfo the request ends here. Everything after this block
            ' therefore runs only once the session has been filled from the parameters.
            response.Write("Report Center Application needs calling parameter")
            response.End()
        End If

        ' This runs after the connection, culture and path values have been placed in the session,
        ' so it works with the values just parsed.
        gp_LoadInitialApplicationSetting()

        Dim lwin As String = ""
        Dim lfeatures As String = ""
        Dim lname As String = ""
        ' Only the value "True" turns on single-mail mode. The flag is set both in the
        ' module-level variable and in the session, and both are reset when the mode is off.
        If Not String.IsNullOrWhiteSpace(request.QueryString("InvToSingleMail")) AndAlso request.QueryString("InvToSingleMail") = "True" Then
            gbAttachInvtoSingleEmail = True
            lwin = "No Preview"
            HttpContext.Current.Session("gbAttachInvtoSingleEmail") = True
            If Not request.QueryString("batchClients") Is Nothing Then
                HttpContext.Current.Session("BatchClients") = request.QueryString("batchClients")
            End If
            ' The batch client index restarts at 0 on each connect. FromBatch defaults to "Client"
            ' when the caller gives none.
            HttpContext.Current.Session("Batch_Client_Index") = 0
            If Not request.QueryString("FromBatch") Is Nothing Then
                HttpContext.Current.Session("FromBatch") = request.QueryString("FromBatch")
            Else
                HttpContext.Current.Session("FromBatch") = "Client"
            End If
        Else
            gbAttachInvtoSingleEmail = False
            HttpContext.Current.Session("gbAttachInvtoSingleEmail") = False
            lwin = "No Preview"
        End If

        ' BatchOnInvoiceTemplates is written on every call and is true only for
        ' BatchPrinting=True, so it never keeps a value from an earlier request.
        If Not String.IsNullOrWhiteSpace(request.QueryString("BatchPrinting")) AndAlso request.QueryString("BatchPrinting") = "True" Then
            HttpContext.Current.Session("BatchOnInvoiceTemplates") = True
        Else
            HttpContext.Current.Session("BatchOnInvoiceTemplates") = False
        End If
        ' Any non-blank MemorizedDashboard value turns the mode on. A GroupName of "false", or no
        ' GroupName, is stored as "False"; any other name is stored as given. MemQueryID is copied
        ' only when present.
        If Not String.IsNullOrWhiteSpace(request.QueryString("MemorizedDashboard")) Then
            HttpContext.Current.Session("MemorizedDashboard") = True
            If request.QueryString("GroupName") IsNot Nothing AndAlso request.QueryString("GroupName") <> "false" Then
                HttpContext.Current.Session("MemRptInGroup") = request.QueryString("GroupName")
            Else
                HttpContext.Current.Session("MemRptInGroup") = "False"
            End If
            If request.QueryString("MemQueryID") IsNot Nothing Then
                HttpContext.Current.Session("MemQueryID") = request.QueryString("MemQueryID")
            End If
        Else
            HttpContext.Current.Session("MemorizedDashboard") = False
        End If

        'get setting for ajax record
        HttpContext.Current.Session("NOOFAJAXRECORDS") = CInt(gf_GetSettings(cnAdo, "NOOFAJAXRECORDS", CInt(29), False, "", False))
        ' The page size above is read with 29 as the default and converted with CInt. LoadApp is
        ' compared after ToUpper, so "reportcenter" also opens MoreReports.aspx. Redirect with
        ' True ends the response.
        If Not String.IsNullOrWhiteSpace(request.QueryString("LoadApp")) AndAlso request.QueryString("LoadApp").ToUpper() = "REPORTCENTER" Then
            response.Redirect("ReportCenter/MoreReports.aspx", True)
        ElseIf Not String.IsNullOrWhiteSpace(request.QueryString("LoadApp")) AndAlso request.QueryString("LoadApp").ToUpper() = "STATEMENTS" Then
            response.Redirect("ReportCenter/Statements.aspx", True)
        ElseIf Not String.IsNullOrWhiteSpace(request.QueryString("LoadApp")) AndAlso request.QueryString("LoadApp").ToUpper() = "CHECKALIGNMENT" Then
            response.Redirect("ReportCenter/Report_View.aspx?CheckStyle=" + Uri.EscapeDataString(request.QueryString("CheckStyle") & ""), True)
        Else
            ' When LoadApp matches none of these, ReportCenterReportInfo is passed to the landing
            ' page still encrypted and unchanged. It is escaped so characters such as + and =
            ' survive in the URL.
            Dim ReportCenterEncryptedInfo As String = request.QueryString("ReportCenterReportInfo") & ""
            response.Redirect("ContextReportLanding.aspx?ReportCenterReportInfo=" + Uri.EscapeDataString(ReportCenterEncryptedInfo), True)
        End If

    End Sub

End Module
