' Code-behind for a user preferences page. Page_Init turns away requests whose session marker does
' not match and then loads security for the session user. The first GET fills the opacity and
' duration lists and binds the saved settings, while PreRender attaches client-side tab switching
' and filter pop-up handlers on every request. The migrate button finds the latest earlier year
' that has parameter rows in BQSTable, renames those rows to the current year with
' fp_MigrateFilterSettings, and rewrites a stored last-visited page script with fp_UpdatePaths.
' All database work goes through the connection held in Session("cnGlobal").
Imports System.Web
Imports System.Web.UI
Imports BusinessLogicLayer
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64
Imports System.Data.OleDb


Partial Public Class UserPreference
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the 16 message-opacity choices. The list shows the percentage label, and the bound
    ''' value is the paired number, so a user who picks "25%" posts back 0.1.
    ''' </summary>
    Private Sub fp_FillOpacityDropDown()
        Dim ls_arrOpacity As List(Of KeyValuePair(Of String, Double)) = New List(Of KeyValuePair(Of String, Double))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("25%", 0.1))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("30%", 0.2))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("35%", 0.3))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("40%", 0.4))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("45%", 0.5))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("50%", 0.6))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("55%", 0.7))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("60%", 0.8))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("65%", 0.9))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("70%", 1))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("75%", 1.1))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("80%", 1.2))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("85%", 1.3))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("90%", 1.4))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("95%", 1.5))
        ls_arrOpacity.Add(New KeyValuePair(Of String, Double)("100%", 2.0))
        ' Clearing the source first means DataBind starts from a fresh list and not one left over
        ' from an earlier bind.
        ddMessageOpacity.DataSource = Nothing
        ddMessageOpacity.DataSource = ls_arrOpacity
        ddMessageOpacity.DataTextField = "Key"
        ddMessageOpacity.DataValueField = "Value"
        ddMessageOpacity.DataBind()
    End Sub


    ''' <summary>
    ''' Builds the message-duration choices: a single "2" entry, then 10 to 90 in steps of 5, which
    ''' gives 1 + 17 = 18 items.
    ''' </summary>
    Private Sub fp_FillDurationDropDown()

        Dim ls_arrDuration As List(Of KeyValuePair(Of String, Integer)) = New List(Of KeyValuePair(Of String, Integer))
        ls_arrDuration.Add(New KeyValuePair(Of String, Integer)("2", 2))
        Dim i As Integer
        For i = 10 To 90 Step 5
            ' The loop counter serves as both the key and the value, and the key is converted to
            ' its string form.
            ls_arrDuration.Add(New KeyValuePair(Of String, Integer)(i, i))
        Next

        ddMessageDuration.DataSource = Nothing
        ddMessageDuration.DataSource = ls_arrDuration
        ddMessageDuration.DataTextField = "Key"
        ddMessageDuration.DataValueField = "Value"
        ddMessageDuration.DataBind()
    End Sub

    ''' <summary>
    ''' Runs before Load. If the session's stored "ID" differs from the current SessionID, the
    ''' expiry message is written and Response.End stops the request, so neither security nor page
    ''' setup runs.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        If Session("ID") <> Session.SessionID Then
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Appending "" turns a missing user id into an empty string before it is passed on.
        fp_GetSecurity(Session("gs_UserID") & "")
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Security is applied on every request, postbacks included. The lists and bindings load
        ' only on the first GET because ViewState restores them on postback.
        fp_ImplementSecurity()
        If Not IsPostBack Then
            ' The lists are built before fp_BindControlsToPage and fp_GetEMailSettings are called,
            ' so their items already exist when those calls run.
            fp_FillOpacityDropDown()
            fp_FillDurationDropDown()
            fp_BindControlsToPage()
            fp_GetEMailSettings()
        End If
    End Sub

    Protected Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        fp_SaveSettings()
    End Sub

    ''' <summary>
    ''' Client handlers are attached at PreRender, so they are present on every render, including
    ''' after a postback.
    ''' </summary>
    Protected Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        ' Each tab shows its own panel and stores the tab index (1–5) in the txtpnl field. The
        ' "return false" stops the click from causing a postback.
        pnlTabTimeExp.Attributes.Add("onclick", "javascript: showPanel('pnlTEMiddle','pnlTabTimeExp');document.getElementById('txtpnl').value=1;return false;")
        pnlTabMore.Attributes.Add("onclick", "javascript: showPanel('pnlMoreMiddle','pnlTabMore');document.getElementById('txtpnl').value=2;return false;")
        pnlTabFilters.Attributes.Add("onclick", "javascript: showPanel('pnlFilterMiddle','pnlTabFilters');document.getElementById('txtpnl').value=3;return false;")
        pnlTabCalendarServerDetails.Attributes.Add("onclick", "javascript: showPanel('pnlCalendarServerDetails','pnlTabCalendarServerDetails');document.getElementById('txtpnl').value=4;return false;")
        pnlTabEmailSettings.Attributes.Add("onclick", "javascript: showPanel('pnlMail','pnlTabEmailSettings');document.getElementById('txtpnl').value=5;return false;")

        ' ReturnURL is reset to empty each time the page renders.
        Session("ReturnURL") = ""
        ' Each filter link opens its page in a named pop-up window, so clicking again reuses that
        ' window rather than opening a new one.
        lnkClientFilter.Attributes.Add("onclick", "javascript:var Wnd=window.open('../Filters/FilterPageClient.aspx','FilterClient','status=0,toolbar=0,height=500,scrollbars=1,resizable=0, width=980');" & "Wnd.focus()")
        lnkProjectFilter.Attributes.Add("onclick", "javascript:var Wnd=window.open('../Filters/FilterPageProjectBI.aspx','FilterProject','status=0,toolbar=0,height=500,scrollbars=1,resizable=0, width=980');" & "Wnd.focus()")
        lnkEmployeeFilter.Attributes.Add("onclick", "javascript:var Wnd=window.open('../Filters/FilterPageEmployee.aspx','FilterPageEmployee','status=0,toolbar=0,height=500,scrollbars=1,resizable=0, width=980');" & "Wnd.focus()")
        lnkActivityFilter.Attributes.Add("onclick", "javascript:var Wnd=window.open('../Filters/FilterPageActivity.aspx','FilterActivity','status=0,toolbar=0,height=500,scrollbars=1,resizable=0, width=980');" & "Wnd.focus()")
        lnkExpenseFilter.Attributes.Add("onclick", "javascript:var Wnd=window.open('../Filters/FilterPageExpense.aspx','FilterExpense','status=0,toolbar=0,height=500,scrollbars=1,resizable=0, width=980');" & "Wnd.focus()")
        ' If the user cancels the confirm, the handler returns false and the postback to
        ' btnMigrate_Click does not happen.
        btnMigrate.Attributes.Add("onclick", "javascript:return confirm('Your current filter settings will be lost. Are you sure to migrate filter settings?');")

        ' These tabs switch the e-mail sub-panels through showPanelEmail and, unlike the main
        ' tabs, do not write to txtpnl.
        pnlTabInvoices.Attributes.Add("onclick", "javascript: showPanelEmail('pnlInvoices','pnlTabInvoices');return false;")
        pnlTabStatements.Attributes.Add("onclick", "javascript: showPanelEmail('pnlStatements','pnlTabStatements');return false;")
        pnlTabReports.Attributes.Add("onclick", "javascript: showPanelEmail('pnlReports','pnlTabReports');return false;")
        pnlTabPaymentR.Attributes.Add("onclick", "javascript: showPanelEmail('pnlPaymentR','pnlTabPaymentR');return false;")

    End Sub

    ''' <summary>
    ''' The session key is removed at the end of every request, so it never lasts from one request
    ''' to the next.
    ''' </summary>
    Protected Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload
        Session.Remove("AllowToUse_Emp")
    End Sub

    ''' <summary>
    ''' The three radio handlers act only for the button that became checked and leave exactly one
    ''' e-mail body text box visible. The event raised for the button being unchecked changes
    ''' nothing.
    ''' </summary>
    Protected Sub rInvoices_CheckedChanged(sender As Object, e As System.EventArgs) Handles rInvoices.CheckedChanged
        If rInvoices.Checked = True Then
            txtEmailBdyInvoices.Visible = True
            txtEmailBdyReports.Visible = False
            txtEmailBdyStatements.Visible = False
        End If
    End Sub

    Protected Sub rStatements_CheckedChanged(sender As Object, e As System.EventArgs) Handles rStatements.CheckedChanged
        If rStatements.Checked = True Then
            txtEmailBdyInvoices.Visible = False
            txtEmailBdyReports.Visible = False
            txtEmailBdyStatements.Visible = True
        End If
    End Sub

    Protected Sub rReports_CheckedChanged(sender As Object, e As System.EventArgs) Handles rReports.CheckedChanged
        If rReports.Checked = True Then
            txtEmailBdyInvoices.Visible = False
            txtEmailBdyReports.Visible = True
            txtEmailBdyStatements.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Works out the current year from VersionNum. For "18.2", the text before the dot is 18, so
    ''' the current year is 2000 + 18 − 1 = 2017 and the first year tried is 2016.
    ''' </summary>
    Protected Sub btnMigrate_Click(sender As Object, e As EventArgs) Handles btnMigrate.Click
        Dim ls_WS_Version As Integer
        Dim ls_WS_Version_Prev As Integer
        Dim ls_WS_Version_FULL As String
        ls_WS_Version_FULL = ""
        ls_WS_Version_FULL = gf_ExecuteQueryScalar("SELECT VersionNum FROM Miscellaneous;", Session("cnGlobal"))
        ' If VersionNum is empty, both years stay 0, and the loop still runs four times for the
        ' years 0, −1, −2 and −3.
        If ls_WS_Version_FULL <> "" Then
            ls_WS_Version_FULL = ls_WS_Version_FULL.Substring(0, ls_WS_Version_FULL.IndexOf("."))
            ls_WS_Version = 2000 + CInt(ls_WS_Version_FULL) - 1
            ls_WS_Version_Prev = ls_WS_Version - 1
        End If
        ' Four passes in all. Each pass tests one earlier year (2016, then 2015, 2014, 2013) and
        ' stops at the first year that has any BQWS rows. The loop counter itself is not read; the
        ' year comes from ls_WS_Version_Prev.
        For i As Integer = ls_WS_Version To ls_WS_Version - 3 Step -1
            Dim ls_LastYearPName = "BQWS" & CStr(ls_WS_Version_Prev)
            Dim sql As String = "SELECT COUNT(*) FROM BQSTable WHERE ParamName LIKE '" & ls_LastYearPName & "%';"
            Dim ErrCheck As String = gf_ExecuteQueryScalar(sql, Session("cnGlobal"))
            If (Not String.IsNullOrEmpty(ErrCheck)) AndAlso ErrCheck <> "" Then
                If CInt(ErrCheck) > 0 Then
                    'Execute Function
                    fp_MigrateFilterSettings(ls_LastYearPName & "_%_%_FILTERS", ls_WS_Version, ls_WS_Version_Prev)
                    fp_MigrateFilterSettings(ls_LastYearPName & "_%_%_TE", ls_WS_Version, ls_WS_Version_Prev)
                    fp_MigrateFilterSettings(ls_LastYearPName & "_%_%_EE", ls_WS_Version, ls_WS_Version_Prev)
                    fp_MigrateFilterSettings(ls_LastYearPName & "_%_%_DISPLAYSETTINGS", ls_WS_Version, ls_WS_Version_Prev)
                    fp_MigrateFilterSettings(ls_LastYearPName & "_%_AUTOFILL_SIMPLE_%", ls_WS_Version, ls_WS_Version_Prev)
                    fp_MigrateFilterSettings(ls_LastYearPName & "_%_START_STOP", ls_WS_Version, ls_WS_Version_Prev)
                    ' Called only when migration happens, with the current year, which
                    ' fp_UpdatePaths checks against 2011.
                    fp_UpdatePaths("SUPERVISOR_MY_LAST_VISITED_PAGE", ls_WS_Version)

                    Exit For
                End If
            End If
            ls_WS_Version_Prev = ls_WS_Version_Prev - 1
        Next
    End Sub

    ''' <summary>
    ''' For each ParamName that matches the pattern, every occurrence of the old year digits is
    ''' replaced with the new year, so "BQWS2016_…_FILTERS" becomes "BQWS2017_…_FILTERS". Any
    ''' exception ends the loop, and the reader is closed in Finally.
    ''' </summary>
    Private Sub fp_MigrateFilterSettings(ByVal pLastyearPName As String, ByVal pCurrentYear As Integer, ByVal pPreviousYear As Integer)
        Dim sSQL As String = ""
        Dim rowCount As Integer
        Dim drSource As IDataReader = Nothing
        Dim ls_oldParam As String = ""
        Try
            sSQL = "SELECT ParamName FROM BQSTable WHERE ParamName LIKE '" & pLastyearPName & "';"
            drSource = gf_ExecuteReader(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
            While drSource.Read
                ls_oldParam = Replace(drSource("ParamName"), pPreviousYear, pCurrentYear)
                rowCount = gf_ExecuteQueryScalar("SELECT COUNT(ParamName) FROM BQSTable WHERE ParamName='" & Replace(ls_oldParam, "'", "''") & "'", Session("cnGlobal"), "Integer")
                ' If no row has the new name yet, the old row is simply renamed.
                If rowCount = 0 Then
                    sSQL = "UPDATE BQSTable SET ParamName='" & Replace(ls_oldParam, "'", "''") & "' WHERE ParamName = '" & Replace(drSource("ParamName").ToString, "'", "''") & "'"
                    gf_ExecuteQuery(Session("cnGlobal"), sSQL)
                Else
                    ' If a new-name row already exists, it is deleted and the old row is renamed
                    ' over it, so last year's values replace the current ones. This happens only
                    ' while the old row is still present.
                    rowCount = gf_ExecuteQueryScalar("SELECT COUNT(ParamName) FROM BQSTable WHERE ParamName='" & Replace(drSource("ParamName").ToString, "'", "''") & "'", Session("cnGlobal"))
                    If rowCount > 0 Then
                        gf_ExecuteQuery(Session("cnGlobal"), "DELETE FROM BQSTable WHERE ParamName='" & Replace(ls_oldParam, "'", "''") & "'")
                        sSQL = "UPDATE BQSTable SET ParamName='" & Replace(ls_oldParam, "'", "''") & "' WHERE ParamName = '" & Replace(drSource("ParamName").ToString, "'", "''") & "'"
                        gf_ExecuteQuery(Session("cnGlobal"), sSQL)
                    End If
                End If
            End While
        Catch ex As Exception
        Finally
            gp_CloseReader(drSource)
        End Try
    End Sub

    ''' <summary>
    ''' TestConnection returns an empty string on success, or error text, which is
    ''' JavaScript-encoded before it goes into the alert. Both branches use the same script key, so
    ''' each request registers only one alert.
    ''' </summary>
    Protected Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        Dim fResult As String = BRINOMEXCalendarEvent.TestConnection(False)
        If fResult <> [String].Empty Then
            Page.ClientScript.RegisterStartupScript(GetType(UserPreference), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Connection failed : " & HttpUtility.JavaScriptStringEncode(fResult) & "'); </script>")
        Else
            Page.ClientScript.RegisterStartupScript(GetType(UserPreference), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "',' Connection was successfully established with the exchange server.'); </script>")
        End If
    End Sub
    ''' <summary>
    ''' Reads the stored value or values for the parameter. When the year is after 2011, a value
    ''' that mentions one of four known pages is replaced with a fixed pageLoad script for that
    ''' page. The doubled quotes in these scripts are already escaped for the SQL string literal.
    ''' </summary>
    Private Sub fp_UpdatePaths(ByVal paramName As String, ByVal ls_WS_Version As Integer)
        Dim sSQL As String = ""
        Dim drSource As OleDbDataReader = Nothing
        Dim CmSource As OleDbCommand = Nothing
        Dim ls_NewParam As String = ""
        Try
            CmSource = New OleDbCommand("SELECT ParamValue FROM BQSTable WHERE ParamName LIKE '" & paramName & "';", HttpContext.Current.Session.Item("cnGlobal"))
            drSource = CmSource.ExecuteReader
            If drSource.HasRows Then
                While drSource.Read
                    If ls_WS_Version > 2011 Then
                        If drSource("ParamValue").ToString.Contains("GlobalSettings.aspx") Then
                            ls_NewParam = "pageLoad(''ApplicationSettings/GlobalSettings.aspx'', ''ts_setting'', ''Global Settings'',null);pageLoadfromTabs(''ApplicationSettings/GlobalSettings.aspx'',''ts_setting'',''Global Settings'',''tab_globalsetting'')"
                        ElseIf drSource("ParamValue").ToString.Contains("UserPreference.aspx") Then
                            ls_NewParam = "pageLoad(''ApplicationSettings/UserPreference.aspx'', ''ts_setting'', ''Preferences'',''btnsetting'');pageLoadfromTabs(''ApplicationSettings/GlobalSettings.aspx'',''ts_setting'',''Preferences'',''tab_userpreference'')"
                        ElseIf drSource("ParamValue").ToString.Contains("changePwd.aspx") Then
                            ls_NewParam = "pageLoad(''ApplicationSettings/changePwd.aspx'', ''ts_setting'', ''Password'',''btnsetting'');pageLoadfromTabs(''ApplicationSettings/changePwd.aspx'',''ts_setting'',''Password'',''tab_password'')"
                        ElseIf drSource("ParamValue").ToString.Contains("MoreReports.aspx") Then
                            ls_NewParam = "pageLoad(''ReportCenter/MoreReports.aspx'', ''ts_report'', ''Report Center'',''btnreport'');"
                        End If
                        ' Nothing is written unless one of the known pages matched.
                        If ls_NewParam <> "" Then
                            sSQL = "UPDATE BQSTable SET ParamValue='" & ls_NewParam & "' WHERE ParamName = '" & paramName & "'"
                            gf_ExecuteQuery(Session("cnGlobal"), sSQL)
                        End If
                    End If
                End While
            End If
        Catch ex As Exception
        Finally
            ' The reader and command are created in this method, so they are closed and disposed
            ' here, even after an exception.
            If drSource IsNot Nothing Then drSource.Close()
            If CmSource IsNot Nothing Then CmSource.Dispose()
        End Try

    End Sub

End Class
