Imports System.Web.UI
Imports System.Diagnostics.FileVersionInfo
Imports System
Imports System.Collections
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlCommand
Imports BQTimeLock2017Netx64.TimeLockRegLic
Imports System.Data.OleDb
Imports System.Web
Imports Microsoft.Exchange.WebServices.Data
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI.WebControls
Imports BQAccounting2017.Global

Partial Module mdlGProc

    ''' <summary>
    ''' Module fields are shared by every request and session in the application, so each call to
    ''' gp_DisplaySessionTimeOutMessage overwrites this value for all users. It holds the expiry
    ''' notice for pages one folder below the root; its image and link paths start with "../".
    ''' </summary>
    Public gs_SessionExpireMessage As String
    ''' <summary>
    ''' Holds the same expiry notice for pages at the application root: its image path has no "../"
    ''' and its link uses the bare default page name.
    ''' </summary>
    Public gs_SessionExpireMessageRoot As String

    ''' <summary>
    ''' Returns the employee ID a submission is sent to, chosen by which of three radio buttons is
    ''' checked on frmSub. All three controls must exist on the page, because DirectCast of a
    ''' missing control gives Nothing and reading .Checked then throws. Returns "" when no button is
    ''' checked.
    ''' </summary>
    Function gp_GetSubmitToID_VB(ByRef frmSub As System.Web.UI.Page, ByVal psProjectID As String, ByVal psVendorID As String) As String
        Dim sClientEmpID As String = ""
        Dim rbClientmanager As RadioButton = DirectCast(frmSub.FindControl("rbClientmanager"), RadioButton)
        Dim rbProjManager As RadioButton = DirectCast(frmSub.FindControl("rbProjManager"), RadioButton)
        Dim rbEmpManager As RadioButton = DirectCast(frmSub.FindControl("rbEmpManager"), RadioButton)

        If rbClientmanager.Checked Then
            If psProjectID <> "" Then
                ' Client manager choice: the EmployeeID of the project's client. The LEFT JOIN
                ' keeps projects that have no client, which give a blank result. Single quotes in
                ' the ID are doubled so the literal stays intact.
                sClientEmpID = gf_ExecuteQueryScalar("SELECT Client.EmployeeID FROM Project LEFT JOIN Client ON Project.ClientID = Client.ClientID WHERE Project.ProjectID ='" & Trim(psProjectID).Replace("'", "''") & "'", System.Web.HttpContext.Current.Session("cnGlobal"))
            End If

            ' Falls back to the vendor's EmpManager when there is no project ID or the project's
            ' client has no employee.
            If sClientEmpID.Trim = "" Then
                sClientEmpID = gf_ExecuteQueryScalar("SELECT EmpManager FROM Employee WHERE EmployeeID = '" & Trim(psVendorID).Replace("'", "''") & "';", System.Web.HttpContext.Current.Session("cnGlobal"))
            End If

        ElseIf rbProjManager.Checked Then
            ' Project manager choice runs the same lookup as the fallback above: the EmpManager of
            ' the employee passed as psVendorID.
            sClientEmpID = gf_ExecuteQueryScalar("SELECT EmpManager FROM Employee WHERE EmployeeID = '" & Trim(psVendorID).Replace("'", "''") & "';", System.Web.HttpContext.Current.Session("cnGlobal"))
        ElseIf rbEmpManager.Checked Then
            ' Employee manager choice uses the logged-in user's own manager. The SUPERVISOR
            ' account skips this first lookup; appending "" turns a missing session value into an
            ' empty string.
            If UCase(System.Web.HttpContext.Current.Session("gs_UserID") & "") <> "SUPERVISOR" Then
                sClientEmpID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & CStr(System.Web.HttpContext.Current.Session("gs_UserID") & "").Replace("'", "''") & "';", System.Web.HttpContext.Current.Session("cnGlobal"))
            End If
            ' Runs when the first lookup came back blank or was skipped for SUPERVISOR. It issues
            ' the same query for the logged-in user ID.
            If sClientEmpID.Trim = "" Or UCase(System.Web.HttpContext.Current.Session("gs_UserID") & "") = "SUPERVISOR" Then
                sClientEmpID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & CStr(System.Web.HttpContext.Current.Session("gs_UserID") & "").Replace("'", "''") & "';", System.Web.HttpContext.Current.Session("cnGlobal"))
            End If
        End If
        Return sClientEmpID
    End Function

    ''' <summary>
    ''' Sets the status icon and tooltip for each grid item from the ApprovalStatus column of dt.
    ''' Row i of dt is matched to item i of the grid, so dt must hold the rows in the order they
    ''' were bound.
    ''' </summary>
    Sub gp_BindSubmitImages(dt As DataTable, ByRef Grid As DataGrid, Optional ByVal BindBillStatusTooltip As Boolean = False)
        Dim rw As DataGridItem = Nothing
        Dim sSubmitKey As String = ""
        Dim i As Integer
        Dim tt_SubmitStatus As Hashtable
        ' Maps each approval status code to the tooltip shown on its icon.
        tt_SubmitStatus = New Hashtable
        tt_SubmitStatus.Add("0", "Un Submitted")
        tt_SubmitStatus.Add("1", "Submitted")
        tt_SubmitStatus.Add("2", "Approved")
        tt_SubmitStatus.Add("3", "Forwarded")
        tt_SubmitStatus.Add("4", "Rejected")
        Dim imgSubmit As System.Web.UI.WebControls.Image
        Dim sSubmitKeyValue As String

        For i = 0 To dt.Rows.Count - 1
            ' Stops when the grid has fewer items than dt has rows. Example: 50 data rows and 20
            ' grid items end the loop at i = 20.
            If Grid.Items.Count = i Then
                Exit For
            End If

            imgSubmit = Grid.Items(i).FindControl("imgSubmit")
            ' A null status is shown as code 0, "Un Submitted".
            If IsDBNull(dt.Rows(i).Item("ApprovalStatus")) Then
                sSubmitKeyValue = "0"
            Else
                sSubmitKeyValue = dt.Rows(i).Item("ApprovalStatus")
            End If
            sSubmitKey = sSubmitKeyValue & ""

            Select Case sSubmitKey
                Case "1", "2", "3", "4", "0"
                    If imgSubmit IsNot Nothing Then
                        ' The icon file is named after the code. Example: status 2 gives
                        ' "~/Theme/CustomImages/2.png" with the tooltip "Approved".
                        imgSubmit.ImageUrl = "~/Theme/CustomImages/" & sSubmitKeyValue & ".png"
                        imgSubmit.ToolTip = tt_SubmitStatus(sSubmitKeyValue)
                    End If
                ' Any status outside 0–4 hides the icon instead of pointing at a file that has no
                ' matching tooltip.
                Case Else
                    If imgSubmit IsNot Nothing Then
                        DirectCast(Grid.Items(i).FindControl("imgSubmit"), System.Web.UI.WebControls.Image).Visible = False
                    End If
            End Select

            ' When requested, the BillStatus cell, found by column name, gets a readable tooltip:
            ' "Y" shows "Yes", and any other text, blank included, shows "No".
            If BindBillStatusTooltip = True Then
                If Grid.Items(i).Cells(GetDataGridBoundColumnIndexByName(Grid, "BillStatus")).Text = "Y" Then
                    Grid.Items(i).Cells(GetDataGridBoundColumnIndexByName(Grid, "BillStatus")).ToolTip = "Yes"
                Else
                    Grid.Items(i).Cells(GetDataGridBoundColumnIndexByName(Grid, "BillStatus")).ToolTip = "No"
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Builds the session for a hosted login. It resolves the user, loads security, formats and
    ''' settings, writes a login event, and on a fresh login runs database upkeep and redirects to
    ''' wbFrmMain.aspx. gp_HandleSessionTimeout also calls it to rebuild an expired session; in that
    ''' case it returns without redirecting.
    ''' </summary>
    Public Sub gp_LaunchMainPageForHost()
        Dim sEmpID As String
        Dim sValue As String

        gp_InitializeGlobilization()
        ' The version shown to users comes from the file version of the running assembly and is
        ' stored as "Version: " followed by that value.
        Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim sVersion As String = versionInfo.FileVersion
        sVersion = "Version: " & sVersion
        System.Web.HttpContext.Current.Session("ls_Version") = sVersion

        System.Web.HttpContext.Current.Session("BQAppMode") = "Exists"
        ' The AJAX record count is read from the settings file and defaults to 29 when blank. When
        ' a database connection is present, the value is then written to the database settings.
        System.Web.HttpContext.Current.Session("NOOFAJAXRECORDS") = ff_GetSettings("APPSETTINGS", "NOOFAJAXRECORDS", System.Web.HttpContext.Current.Session("gs_SettingPath"))
        If System.Web.HttpContext.Current.Session("NOOFAJAXRECORDS") = "" Then System.Web.HttpContext.Current.Session("NOOFAJAXRECORDS") = 29
        If System.Web.HttpContext.Current.Session("cnGlobal") IsNot Nothing Then
            gf_WriteSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), "NOOFAJAXRECORDS", System.Web.HttpContext.Current.Session("NOOFAJAXRECORDS"), False, "", False)
        End If

        System.Web.HttpContext.Current.Session("gs_ClientIPAddress") = gf_GetClientIPAddress()

        sEmpID = "" : sValue = ""

        ' Maps the online account ID (adID) to an EmployeeID, which becomes the user ID in upper
        ' case.
        sEmpID = "SELECT EmployeeID FROM Employee "
        sEmpID += (" WHERE OnlineActID='" & CStr(System.Web.HttpContext.Current.Session("adID") & "").Replace("'", "''") & "';")
        sValue = gf_ExecuteQueryScalar(sEmpID, System.Web.HttpContext.Current.Session("cnGlobal"))
        If sValue <> "" Then
            System.Web.HttpContext.Current.Session("gs_UserID") = sValue.ToUpper
        Else
            ' When no employee matches, the account owner (IsOwner "-1") or a sample-database
            ' evaluation runs as SUPERVISOR. Anyone else gets a message, and Response.End stops
            ' the request.
            If System.Web.HttpContext.Current.Session("IsOwner") = "-1" Then
                System.Web.HttpContext.Current.Session("gs_UserID") = "SUPERVISOR"
            Else
                If System.Web.HttpContext.Current.Session("EvaluateBQOSampleDBView") = "True" Then
                    System.Web.HttpContext.Current.Session("gs_UserID") = "SUPERVISOR"
                Else
                    System.Web.HttpContext.Current.Response.Write("It seems your login account has not been created on this data file. Please inform your admin.")
                    System.Web.HttpContext.Current.Response.End()
                End If
            End If
        End If

        ' Records the session this login belongs to. gp_HandleSessionTimeout compares this value
        ' with the live SessionID on each page.
        System.Web.HttpContext.Current.Session("ID") = System.Web.HttpContext.Current.Session.SessionID
        System.Web.HttpContext.Current.Session("gs_DataProvider") = "SQL"
        System.Web.HttpContext.Current.Session("gb_SecurityOn") = False
        System.Web.HttpContext.Current.Session("ProdCode") = "ONLINE"

        gvi_NumOfPaidUsers = 2000
        ' Security is switched on before gp_SetSecuritySessionVariables runs and forced back on
        ' after it.
        System.Web.HttpContext.Current.Session("gb_SecurityOn") = True

        gp_SetSecuritySessionVariables()


        If System.Web.HttpContext.Current.Session("gb_SecurityOn") = False Then
            System.Web.HttpContext.Current.Session("gb_SecurityOn") = True
        End If
        ' Owners load every security area as SUPERVISOR, even when gs_UserID holds a matched
        ' employee ID.
        If System.Web.HttpContext.Current.Session("IsOwner") = "-1" Then
            gp_GetMainSecurity("SUPERVISOR")
            gp_GetStandardReportsSecurity("SUPERVISOR")
            gp_getOtherUserSecurity("SUPERVISOR")
            gf_GetSystemSettingUserSecurity("SUPERVISOR")
        Else
            gp_GetMainSecurity(System.Web.HttpContext.Current.Session("gs_UserID").ToString)
            gp_GetStandardReportsSecurity(System.Web.HttpContext.Current.Session("gs_UserID").ToString)
            gp_getOtherUserSecurity(System.Web.HttpContext.Current.Session("gs_UserID").ToString)
            gf_GetSystemSettingUserSecurity(System.Web.HttpContext.Current.Session("gs_UserID").ToString)
        End If
        ' These loaders run after security is in place. Globalization is initialized a second
        ' time, after gp_SetCultureSessions has set the culture session values.
        gp_SetDecFormat()
        gp_GetWebiSettings()
        gp_GetCustomLabels()
        gp_GetCustomActivities()
        gp_SetCultureSessions()
        gp_InitializeGlobilization()
        gp_LoadAccountDefaults()
        '** * Write to Event log File about users successful login
        Try
            ' Writes the login event with the company name, the application path and the user ID.
            ' Any failure is swallowed, so logging cannot block the login.
            Dim ls_UserID As String = System.Web.HttpContext.Current.Session("gs_UserID").ToString : Dim ls_EventCatg As String = "Login" : Dim ls_UserLogDesc As String = "Logged In"
            WriteToEventLogFile(ls_UserID, ls_EventCatg, ls_UserLogDesc, Trim(System.Web.HttpContext.Current.Session("gs_CoName") & "") & " -- " & My.Request.PhysicalApplicationPath & " (" & System.Web.HttpContext.Current.Session("gs_UserID").ToString & ")")
        Catch ex As Exception
        End Try

        ' Only a fresh login runs view optimization, database upkeep and the redirect. A session
        ' rebuilt after a timeout has SessionExpired "True", skips all of this, and the current
        ' page goes on.
        If System.Web.HttpContext.Current.Session("SessionExpired") Is Nothing OrElse System.Web.HttpContext.Current.Session("SessionExpired") = "False" Then
            gp_OptimizeViews(False, False)
            gp_OptimizeViews(False, True)

            gp_DBUpdateAccountTypeDisplayOrder()
            gp_DBInsertAccountMappingTable()
            gp_DBSetLegacyPaymentFlag()

            'Subscribe or Unsubscribe to QBO with query string (MagicString param)
            If System.Web.HttpContext.Current.Request.QueryString IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.QueryString.Count > 0 AndAlso System.Web.HttpContext.Current.Request.QueryString("MagicString") IsNot Nothing Then
                ' MagicString is decrypted into a query string of its own. SubscribeToQBO or
                ' UnSubscribeFromQBO equal to "true", in any case, is passed on to the main page.
                ' Subscribe wins when both are set.
                Dim encryptedQueryString As String = System.Web.HttpContext.Current.Request.QueryString("MagicString")
                encryptedQueryString = DoDecryptSafeMode(encryptedQueryString)
                Dim reqParams = System.Web.HttpUtility.ParseQueryString(encryptedQueryString)
                Dim subscribeToQBo = If(reqParams.GetValues("SubscribeToQBO") IsNot Nothing, reqParams.GetValues("SubscribeToQBO")(0), "")
                Dim unSubscribeToQbo = If(reqParams.GetValues("UnSubscribeFromQBO") IsNot Nothing, reqParams.GetValues("UnSubscribeFromQBO")(0), "")
                If subscribeToQBo.ToLower = "true" Then
                    ' Redirect with endResponse True ends the request, so in normal flow the Exit
                    ' Sub after it is not reached.
                    System.Web.HttpContext.Current.Response.Redirect("wbFrmMain.aspx?SubscribeToQBO=true", True)
                    Exit Sub
                ElseIf unSubscribeToQbo.ToLower = "true" Then
                    System.Web.HttpContext.Current.Response.Redirect("wbFrmMain.aspx?UnSubscribeFromQBO=true", True)
                    Exit Sub
                End If
            End If

            System.Web.HttpContext.Current.Response.Redirect("wbFrmMain.aspx", True)
        End If
        Try
            ' In normal flow this is reached only when the redirect branch was skipped. A close
            ' failure, including a missing connection, is ignored.
            System.Web.HttpContext.Current.Session("cnGlobal").Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs for a page with that page's ViewState. While the session is alive, it copies the login
    ''' values into ViewState. After the session is lost, it uses those copies to rebuild the
    ''' session (HOST mode) or to check the credentials (other modes). It then confirms that the
    ''' session matches the one recorded at login.
    ''' </summary>
    Sub gp_HandleSessionTimeout(ByVal ViewState As System.Web.UI.StateBag)
        ' Reset on every call. gp_LaunchMainPageForHost reads this flag, so it must be set before
        ' the relaunch below.
        System.Web.HttpContext.Current.Session("SessionExpired") = "False"
        ' VB string comparison treats Nothing as equal to "", so a new, empty session enters this
        ' branch.
        If System.Web.HttpContext.Current.Session("gs_UserID") = "" Then

            System.Web.HttpContext.Current.Session("SessionExpired") = "True"
            ' HOST mode restores every saved login value from ViewState, reloads application
            ' settings and reruns the hosted launch. Because SessionExpired is "True", that launch
            ' does not redirect.
            If ViewState("Mode") = "HOST" Then
                System.Web.HttpContext.Current.Session("gs_UserID") = ViewState("UserID")
                System.Web.HttpContext.Current.Session("gs_UserPassword") = ViewState("UserPwd")
                System.Web.HttpContext.Current.Session("Mode") = ViewState("Mode")
                System.Web.HttpContext.Current.Session("actID") = ViewState("actID")
                System.Web.HttpContext.Current.Session("adID") = ViewState("adID")
                System.Web.HttpContext.Current.Session("LicKey") = ViewState("LicKey")
                System.Web.HttpContext.Current.Session("DBID") = ViewState("DBID")
                System.Web.HttpContext.Current.Session("SID") = ViewState("SID")
                System.Web.HttpContext.Current.Session("NumOfLicUser") = ViewState("NumOfLicUser")
                System.Web.HttpContext.Current.Session("QBSyncEnabled") = ViewState("QBSyncEnabled")
                System.Web.HttpContext.Current.Session("IsOwner") = ViewState("IsOwner")
                System.Web.HttpContext.Current.Session("EmailID") = ViewState("EmailID")
                gp_LoadApplicationSettings()

                gp_LaunchMainPageForHost()
            Else

                ' Other modes check the user ID and password saved in ViewState. On failure, a
                ' request carrying an ID goes to the login page with the current URL as returnurl;
                ' otherwise it goes to RedirectPage.aspx.
                If Not gf_ValidateViewState(ViewState("UserID"), ViewState("UserPwd")) Then
                    If Not HttpContext.Current.Request.Item("ID") = "" Then
                        Dim currentURL = HttpContext.Current.Request.RawUrl
                        HttpContext.Current.Response.Redirect("../Default.aspx?returnurl=" + HttpUtility.UrlEncode(currentURL))
                    Else
                        'Code to redirect to Unauthorized page

                        HttpContext.Current.Response.Redirect("../RedirectPage.aspx", True)
                    End If
                End If

            End If
        Else

            ' While the session is alive, each value is copied into ViewState only when ViewState
            ' lacks it, so the values first seen on the page carry through its postbacks.
            If ViewState("UserID") = "" Then ViewState.Add("UserID", System.Web.HttpContext.Current.Session("gs_UserID"))
            If ViewState("UserPwd") = "" Then ViewState.Add("UserPwd", System.Web.HttpContext.Current.Session("gs_UserPassword"))
            If ViewState("Mode") = "" Then ViewState.Add("Mode", System.Web.HttpContext.Current.Session("Mode"))

            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
                If ViewState("actID") = "" Then ViewState.Add("actID", System.Web.HttpContext.Current.Session("actID"))
                If ViewState("adID") = "" Then ViewState.Add("adID", System.Web.HttpContext.Current.Session("adID"))
                If ViewState("LicKey") = "" Then ViewState.Add("LicKey", System.Web.HttpContext.Current.Session("LicKey"))
                If ViewState("DBID") = "" Then ViewState.Add("DBID", System.Web.HttpContext.Current.Session("DBID"))
                If ViewState("SID") = "" Then ViewState.Add("SID", System.Web.HttpContext.Current.Session("SID"))
                ' Concatenating with "" turns a missing ViewState entry into an empty string
                ' before the comparison.
                If ViewState("NumOfLicUser") & "" = "" Then ViewState.Add("NumOfLicUser", System.Web.HttpContext.Current.Session("NumOfLicUser"))
                If ViewState("QBSyncEnabled") & "" = "" Then ViewState.Add("QBSyncEnabled", System.Web.HttpContext.Current.Session("QBSyncEnabled"))
                If ViewState("IsOwner") & "" = "" Then ViewState.Add("IsOwner", System.Web.HttpContext.Current.Session("IsOwner"))
                If ViewState("EmailID") & "" = "" Then ViewState.Add("EmailID", System.Web.HttpContext.Current.Session("EmailID"))

            End If

        End If

        ' A missing or older login session ID gets the expiry notice and ends the request. In HOST
        ' mode the relaunch above records the new SessionID first, so the check passes there.
        If System.Web.HttpContext.Current.Session("ID") <> System.Web.HttpContext.Current.Session.SessionID Then
            gp_DisplaySessionTimeOutMessage("")
            System.Web.HttpContext.Current.Response.Write(gs_SessionExpireMessage)
            System.Web.HttpContext.Current.Response.End()
        End If
        ' The autocomplete preference is loaded once per session for the uppercased user ID and
        ' cached. The lookup is passed "0", and CBool turns a "0" result into False.
        If System.Web.HttpContext.Current.Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
            System.Web.HttpContext.Current.Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), "TURN_OFF_AUTOCOMPLETE", "0", True, System.Web.HttpContext.Current.Session("gs_UserID").ToUpper, False))
        End If
    End Sub

    ''' <summary>
    ''' Builds both expiry notices from the HostMode app setting. When the key is missing, the
    ''' WebSuite wording is used; a value CBool cannot read throws.
    ''' </summary>
    Public Sub gp_DisplaySessionTimeOutMessage(Optional pCustomRedirectURL As String = "")
        If ConfigurationManager.AppSettings("HostMode") IsNot Nothing AndAlso CBool(ConfigurationManager.AppSettings("HostMode")) = True Then
            gp_Build_HostMode_SessionExpireMessage(pCustomRedirectURL)
        Else
            gp_Build_WebSuite_SessionExpireMessage(pCustomRedirectURL)
        End If
    End Sub

    ''' <summary>
    ''' In host mode the link goes to HostAppURL, or to "../../defaulthost.aspx" when reading that
    ''' setting fails, and the root notice uses "defaulthost.aspx". A custom URL is lowercased and
    ''' its default page swapped. Example: "../Default.aspx" becomes "../defaulthost.aspx".
    ''' </summary>
    Private Sub gp_Build_HostMode_SessionExpireMessage(Optional pCustomRedirectURL As String = "")
        Dim sHostURL As String = ""
        Dim sHostURL_Treeview As String = ""
        If pCustomRedirectURL = "" Then
            Try
                sHostURL = System.Web.Configuration.WebConfigurationManager.AppSettings.Item("HostAppURL").ToString
            Catch ex As Exception
                sHostURL = "../../defaulthost.aspx"
            End Try
            sHostURL_Treeview = "defaulthost.aspx"
        Else
            sHostURL = pCustomRedirectURL.ToLower.Replace("default.aspx", "defaulthost.aspx")
            sHostURL_Treeview = pCustomRedirectURL.ToLower.Replace("default.aspx", "defaulthost.aspx")
        End If


        ' The link navigates the window two frame levels up (parent.parent), so the login replaces
        ' the whole host layout.
        gs_SessionExpireMessage = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #6e9b2b;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:250px;color:  #6e9b2b;background-color:  #f0fee9;background-image: url(""../imagescss/AlertIcons/info.png"");'>" _
                                  + "<center>Your login session has expired.<br>Please log in again <a href='javascript:parent.parent.window.location.href=""" + sHostURL + """'>here.</a></center></div>"
        gs_SessionExpireMessageRoot = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #6e9b2b;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:250px;color:  #6e9b2b;background-color:  #f0fee9;background-image: url(""imagescss/AlertIcons/info.png"");'>" _
                                  + "<center>Your login session has expired.<br>Please log in again <a href='javascript:parent.parent.window.location.href=""" + sHostURL_Treeview + """'>here.</a></center></div>"
    End Sub

    ''' <summary>
    ''' In WebSuite mode the link goes to "../default.aspx", or "default.aspx" for root pages. A
    ''' custom location is used unchanged for both notices.
    ''' </summary>
    Private Sub gp_Build_WebSuite_SessionExpireMessage(Optional pCustomRedirectLocation As String = "")
        Dim sHostURL As String = ""
        Dim sHostURL_Treeview As String = ""
        If pCustomRedirectLocation = "" Then
            sHostURL = "../default.aspx"
            sHostURL_Treeview = "default.aspx"
        Else
            sHostURL = pCustomRedirectLocation
            sHostURL_Treeview = pCustomRedirectLocation
        End If

        ' The link navigates the parent window, one frame level up from the page that shows the
        ' notice.
        gs_SessionExpireMessage = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #6e9b2b;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:250px;color:  #6e9b2b;background-color:  #f0fee9;background-image: url(""../imagescss/AlertIcons/info.png"");'>" _
                            + "<center>Your login session has expired.<br>Please log in again <a href='javascript:parent.location.href=""" + sHostURL + """'>here.</a></center></div>"
        gs_SessionExpireMessageRoot = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid #6e9b2b;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:400px;left:250px;color: #6e9b2b;background-color: #f0fee9;background-image: url(""imagescss/AlertIcons/info.png"");'>" _
                            + "<center>Your login session has expired.<br>Please log in again <a href='javascript:parent.location.href=""" + sHostURL_Treeview + """'>here.</a></center></div>"

    End Sub

    ''' <summary>
    ''' Reports whether an active account exists of type 2, type 4, or either type (pbankTypeID 24),
    ''' by counting the matching rows.
    ''' </summary>
    Public Function gp_CheckBankAccountExists(Optional ByVal pbankTypeID As Integer = 2, Optional moduleName As String = "") As Boolean
        Dim ls_sql As String = "SELECT COUNT(*) FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeId=AccountTypeList.AccountTypeID WHERE "
        Dim sAccountID As String
        Select Case pbankTypeID
            Case 2
                ls_sql += "AccountList.AccountTypeID=2 "
            Case 4
                ls_sql += "AccountList.AccountTypeID=4 "
            Case 24
                ls_sql += "(AccountList.AccountTypeID=4  OR AccountList.AccountTypeID=2) "
        End Select
        ls_sql += " AND IsInActive=0"
        ls_sql += ";"
        sAccountID = gf_ExecuteQueryScalar(ls_sql, System.Web.HttpContext.Current.Session("cnGlobal"))
        ' gp_BankAccountNotCreated runs with moduleName on every call, before the result is
        ' checked, whether or not an account was found.
        gp_BankAccountNotCreated(moduleName)
        ' The count comes back as text. Example: "3" gives True, while "0" or a blank result gives
        ' False.
        If sAccountID <> "" AndAlso sAccountID <> "0" Then
            Return True
        Else
            Return False
        End If
    End Function


End Module
