Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.UI.WebControls
Imports Xunit

' The projects page group (issue 10): rules of its pages that run without the data host.
Public Class ProjectPagesTests

    Private Class RemindersPage
        Inherits WebSuite.Reminders
        Public Sub New()
            gridReminder = New DataGrid
        End Sub
        ' A details row's Remove link, as the markup joins it (OnDeleteCommand of gridReminderDetails).
        Public Sub Remove(ByVal pGrid As DataGrid, ByVal pItem As DataGridItem)
            gridReminderDetails_DeleteCommand(pGrid, New DataGridCommandEventArgs(pItem, pGrid, New CommandEventArgs("Delete", Nothing)))
        End Sub
    End Class

    Private Class ClientHistoryPage
        Inherits WebSuite.ClientHistory
        Public Function Grid() As DataGrid
            grdClientHistory = New DataGrid With {.AutoGenerateColumns = False}
            For Each ls_Field In {"TranType", "Invoice", "TranDate", "ProjectID", "Amount"}
                grdClientHistory.Columns.Add(New BoundColumn With {.DataField = ls_Field, .HeaderText = ls_Field})
            Next
            Return grdClientHistory
        End Function
    End Class

    ' Details grid of one reminder group, with the columns of Reminders/Reminders.aspx.
    Private Shared Function DetailsGrid(ByVal pDetails As DataTable, ByVal pGroup As String) As DataGrid
        Dim grid As New DataGrid With {.AutoGenerateColumns = False}
        For Each ls_Field In {"Description", "Index", "FromName", "Date", "ReminderGroup"}
            grid.Columns.Add(New BoundColumn With {.DataField = ls_Field, .HeaderText = ls_Field, .Visible = ls_Field.StartsWith("D")})
        Next
        grid.DataSource = pDetails.Select("ReminderGroup = '" & pGroup & "'").CopyToDataTable
        grid.DataBind()
        Return grid
    End Function

    Private Shared Function NewReminders(ByVal pAllowRemove As Boolean) As HttpContext
        Dim context = NewContext("http://127.0.0.1/Reminders/Reminders.aspx")
        context.Session("AllowRemove_Reminder") = pAllowRemove
        context.Session("f_dtReminderDetails") = Table("Description,Date,FromName,Index,ReminderGroup",
            {"Invoice 1", "", "Invoice", "1", "Invoice"}, {"Invoice 2", "", "Invoice", "2", "Invoice"}, {"Schedule", "", "Billing", "3", "Billing"})
        context.Session("f_dtReminderSummary") = Table("ReminderGroup,ReminderGroupDesc", {"Invoice", "Invoice (2)"}, {"Billing", "Billing (1)"})
        Return context
    End Function

    <Fact>
    Public Sub RemovedReminderLeavesTheListAndItsGroupCount()
        Dim context = NewReminders(True)
        Dim page As New RemindersPage
        Dim details = CType(context.Session("f_dtReminderDetails"), DataTable)
        Dim grid = DetailsGrid(details, "Invoice")
        page.Remove(grid, grid.Items(0))
        Dim left = CType(context.Session("RemovedRemainderDetails"), DataTable)
        Assert.Equal({"2", "3"}, left.AsEnumerable.Select(Function(r) r("Index").ToString).OrderBy(Function(s) s).ToArray)
        Dim summary = CType(context.Session("RemovedRemainderSummary"), DataTable)
        Assert.Equal("Invoice (1)", summary.Rows(0)("ReminderGroupDesc"))

        ' The last reminder of a group takes the group off the list.
        grid = DetailsGrid(left, "Billing")
        page.Remove(grid, grid.Items(0))
        summary = CType(context.Session("RemovedRemainderSummary"), DataTable)
        Assert.Equal({"Invoice"}, summary.AsEnumerable.Select(Function(r) r("ReminderGroup").ToString).ToArray)
    End Sub

    <Fact>
    Public Sub ReminderStaysWithoutTheRightToRemove()
        Dim context = NewReminders(False)
        Dim grid = DetailsGrid(CType(context.Session("f_dtReminderDetails"), DataTable), "Invoice")
        Dim page As New RemindersPage
        context.Handler = page
        page.Remove(grid, grid.Items(0))
        ' The user is told why (Alert.Show under the key "alert"), and nothing is removed.
        Assert.True(page.ClientScript.IsStartupScriptRegistered(GetType(WebSuite.BQJavaScriptGlobalLib), "Alertalert"))
        Assert.Null(context.Session("RemovedRemainderDetails"))
        Assert.Null(context.Session("RemovedReminder"))
    End Sub

    <Fact>
    Public Sub ClientHistoryShowsRetainerRowsWithoutInvoiceNumber()
        NewContext("http://127.0.0.1/Client/ClientHistory.aspx")
        Dim grid = New ClientHistoryPage().Grid()
        grid.DataSource = Table("TranType,TranDate,Invoice,Amount,ProjectID",
            {".   Retainer Applied", "1/2/2026", "0", "50", "{CLIENT RETAINER}"}, {" Invoice", "1/1/2026", "1001", "100", "P1"})
        grid.DataBind()
        Dim cells = Function(i As Integer) grid.Items(i).Cells.Cast(Of TableCell).Select(Function(c) c.Text).ToArray
        Assert.Equal({"Retainer", "", "1/2/2026", "Retainer (C)", "50"}, cells(0))
        Assert.Equal({" Invoice", "1001", "1/1/2026", "P1", "100"}, cells(1))
    End Sub

    ' The session as the log-in leaves it, with these pages' rights and the row limit as the settings give it.
    Private Shared Sub LogIn(Optional ByVal pHost As DataHost = Nothing)
        PageHost.LogIn(pHost)
        PageHost.Session("MainSecurity_PROJECT") = True
        PageHost.Session("MainSecurity_SYS_SETTINGS") = True
        PageHost.Session("MainSecurity_USER_SETTINGS") = True
        PageHost.Session("MaximumRecords") = "10000"
    End Sub

    ' The focus field keeps its markup value until the browser posts one. The first load reads the data
    ' host (account lists) before drawing, so the page is drawn from a post-back that posts no field.
    <Fact>
    Public Sub ProjectEditDrawsWithTheFocusFieldsStartingValue()
        InSite("005_WebSuite", AddressOf ProjectEditFirstRender)
    End Sub
    Private Shared Sub ProjectEditFirstRender()
        LogIn()
        Dim r = Open("Project/ProjectEdit.aspx", New NameValueCollection From {{"__EVENTTARGET", ""}})
        Assert.Contains("id=""hdnSetFocus""", r.Output)
    End Sub

    ' A save before any tab is chosen stores the rows per page chosen and says so (a body choice is
    ' posted because Mono refuses a post-back whose radio group has none chosen).
    <Fact>
    Public Sub UserPreferencesSaveTheChosenRowsAndSaySo()
        InSite("005_WebSuite", AddressOf UserPreferencesSave)
    End Sub
    Private Shared Sub UserPreferencesSave()
        LogIn()
        Dim r = Open("ApplicationSettings/UserPreference.aspx")
        r = PostBack(r, "lnkSave", New NameValueCollection From {{"ddAutoFillSimpleTECount", "25"}, {"EmailBody", "rInvoices"}})
        Assert.Equal("25", PageHost.Session("AUTOFILL_SIMPLE_ROWCOUNT"))
        Assert.Contains("Data Saved Successfully.", r.Output)
    End Sub

    ' E-mail settings that could not be written (no data host here) are not passed off as saved:
    ' the save says so.
    <Fact>
    Public Sub UserPreferencesSaveSaysWhenItsEmailSettingsWereNotWritten()
        InSite("005_WebSuite", AddressOf UserPreferencesEmailNotWritten)
    End Sub
    Private Shared Sub UserPreferencesEmailNotWritten()
        LogIn()
        Dim r = Open("ApplicationSettings/UserPreference.aspx")
        r = PostBack(r, "lnkSave", New NameValueCollection From {{"EmailBody", "rInvoices"}})
        Assert.Contains("E-mail settings were not all saved.", r.Output)
    End Sub

    ' A save writes the culture chosen into web.config (restored after) and binds the settings again
    ' from the data host. The first load ends at Mono's OleDb (mdlAP), so the page is drawn from a
    ' post-back; the year's dates stand for what the load fills in, and a rates choice is posted
    ' because Mono refuses a post-back whose radio group has none chosen.
    <Fact>
    Public Sub GlobalSettingsSaveWritesTheChosenCultureAndBindsAgain()
        InSite("005_WebSuite", AddressOf GlobalSettingsCulture)
    End Sub
    Private Shared Sub GlobalSettingsCulture()
        Dim ls_Config = HttpRuntime.AppDomainAppPath & "web.config", ls_Was = IO.File.ReadAllText(ls_Config)
        Try
            Using host As New DataHost
                LogIn(host)
                PageHost.Session("AllowUpdate_Setting") = True
                Dim r = Open("ApplicationSettings/GlobalSettings.aspx", New NameValueCollection From {{"__EVENTTARGET", ""}})
                PageHost.PostBack(r, "lnkSave", New NameValueCollection From {{"ApplyRates", "rdbApplyBlank"}, {"txtYearFirstDay", "1/1/2026"}, {"txtYearLastDay", "12/31/2026"}, {"ddCulture", "en-GB"}})
            End Using
            Assert.Contains("culture=""en-GB""", IO.File.ReadAllText(ls_Config))
        Finally
            If IO.File.ReadAllText(ls_Config) <> ls_Was Then IO.File.WriteAllText(ls_Config, ls_Was)
        End Try
    End Sub

    ' Later pages are read from the data host in the order the first page is sorted in (Invoice, TranDate),
    ' so they continue it; here a change of rows per page reads the page again.
    <Fact>
    Public Sub ClientHistoryReadsLaterPagesInTheFirstPagesOrder()
        InSite("005_WebSuite", AddressOf ClientHistoryOrder)
    End Sub
    Private Shared Sub ClientHistoryOrder()
        Using host As New DataHost
            LogIn(host)
            host.Answer("FROM TransactionTable", "Invoice", "1000", "1001")
            Dim r = Open("Client/ClientHistory.aspx")
            host.Received()
            PostBack(r, "ddRows", New NameValueCollection From {{"ddRows", "20"}})
            Assert.EndsWith(" ORDER BY Invoice, TranDate", host.Received().Split(CChar(vbLf)).Last())
        End Using
    End Sub

    <Fact>
    Public Sub ClientHistoryShowsEachPagesRows()
        InSite("005_WebSuite", AddressOf ClientHistoryPages)
    End Sub
    Private Shared Sub ClientHistoryPages()
        LogIn()
        Dim r = Open("Client/ClientHistory.aspx")
        Dim grid = r.Control(Of DataGrid)("grdClientHistory")
        Dim rows = Function(pFrom As Integer, pCount As Integer) Table("TranType,TranDate,Invoice,Amount,ProjectID,TranID",
            Enumerable.Range(pFrom, pCount).Select(Function(i) {" Invoice", "1/1/2026", CStr(1000 + i), "10", "P1", CStr(i)}).ToArray)
        ' As fp_FillHistoryGrid binds: 25 rows in all; the first render has all of them, a later page only its own.
        grid.PageSize = 10
        grid.VirtualItemCount = 25
        grid.DataSource = rows(0, 25)
        grid.DataBind()
        Assert.Equal({"1000", "1009"}, {grid.Items(0).Cells(1).Text, grid.Items(grid.Items.Count - 1).Cells(1).Text})
        grid.CurrentPageIndex = 2
        grid.DataSource = rows(20, 5)
        grid.DataBind()
        Assert.Equal({"1020", "1024"}, {grid.Items(0).Cells(1).Text, grid.Items(grid.Items.Count - 1).Cells(1).Text})
    End Sub

    ' The project page's range, where the user's saved one can't be read (the row limit not given: the project
    ' settings stop), runs from 1970 to 2099. The first load ends at Mono's OleDb (mdlAP) after it sets the range.
    <Fact>
    Public Sub ProjectEditDefaultRangeEndsIn2099()
        InSite("005_WebSuite", AddressOf ProjectEditRange)
    End Sub
    Private Shared Sub ProjectEditRange()
        PageHost.LogIn()
        PageHost.Session("MainSecurity_PROJECT") = True
        Try
            Open("Project/ProjectEdit.aspx")
        Catch ex As HttpUnhandledException
        End Try
        Dim r As New PageHost.Response With {.Page = CType(HttpContext.Current.Handler, System.Web.UI.Page)}
        Assert.Equal(New Date(1970, 1, 1).ToShortDateString & "-" & New Date(2099, 1, 1).ToShortDateString, r.Control(Of TextBox)("txtFromDate").Text & "-" & r.Control(Of TextBox)("txtToDate").Text)
    End Sub

    ' A project whose flag columns and maximum retainage are NULL is read on past them: the invoice number
    ' after the flags and the minimum retainer after the maximum show. The row holds the columns read up
    ' to the minimum retainer (the read stops, logged, at the next one).
    <Fact>
    Public Sub ProjectEditLoadsAProjectWithNullFlags()
        InSite("005_WebSuite", AddressOf ProjectEditNullFlags)
    End Sub
    Private Shared Sub ProjectEditNullFlags()
        Using host As New DataHost
            LogIn(host)
            Dim ls_Columns = "ProjectName,ProjectID,ProjectCode,ProjectPhase,ProjectStreet,ProjectStreet2,ProjectCity,ProjectState,ProjectZip,DefaultGroupID,ProjectCountry,ProjectOther1,ProjectOther2,ProjectOther3,ProjectOther4,ClientID,ProjectConType,ProjectConAmt,ProjectConSettlementPercent,ContractLaborAmount,ContractExpAmount,EmployeeID,ProjectStatus,PercentComplete,ProjectPONum,MSTNoItemTax,METNoItemTax,ExpPartofContract,UseCustomInvNum,ProjectControlOff,InvNum,InvPrefix,InvPostFix,RetainagePercent,MaxRetainageAmt,MinimumRetainer"
            Dim lo_Row = ls_Columns.Split(","c).Select(Function(c) CObj(DBNull.Value)).ToArray()
            lo_Row(0) = "Project 1" : lo_Row(1) = "P1" : lo_Row(16) = "Hourly" : lo_Row(22) = "Active" : lo_Row(30) = "1001" : lo_Row(35) = "50"
            host.Answer("FROM Project WHERE ProjectID", Table(ls_Columns, lo_Row))
            Dim page = PageHost.Built("Project/ProjectEdit.aspx")
            Run(page, "fp_ProcessControlData", False, True, "P1", False)
            Assert.Equal("1001", CType(page.FindControl("txtLastInvNo"), TextBox).Text)
            Assert.Equal("", CType(page.FindControl("txtRetainageMaxAmt"), TextBox).Text)
            Assert.Equal(FormatCurrency(50, CInt(PageHost.Session("DecimalPlacesForAmounts"))), CType(page.FindControl("txtMinRetainer"), TextBox).Text)
        End Using
    End Sub

    ' A project changed from Hourly to Overhead has its time entries marked non-billable, as a change to Marketing does.
    <Fact>
    Public Sub ProjectEditChangeToOverheadMarksItsTimeNonBillable()
        InSite("005_WebSuite", AddressOf ProjectEditToOverhead)
    End Sub
    Private Shared Sub ProjectEditToOverhead()
        Using host As New DataHost
            LogIn(host)
            Dim page = PageHost.Built("Project/ProjectEdit.aspx") ' the form as project P1's load fills it
            For Each ls_Field In {"lblID", "txtCode", "txtName", "txtClientAjax", "txtMangr"}
                CType(page.FindControl(ls_Field), TextBox).Text = "P1"
            Next
            CType(page.FindControl("hdnOldClient"), HiddenField).Value = "P1"
            CType(page.FindControl("hdnPrjPhasesCustomInvoicenoChange"), HiddenField).Value = "False"
            CType(page.FindControl("mskRetainerAmt"), TextBox).Text = "0"
            CType(page.FindControl("cmbStatus"), DropDownList).Items.Add("Active")
            Dim lo_Type = CType(page.FindControl("cmbContractType"), DropDownList)
            lo_Type.Items.Add("Hourly") : lo_Type.Items.Add("Overhead") : lo_Type.SelectedValue = "Overhead"
            PageHost.Session("ls_ConType") = "Hourly"
            host.Answer("SELECT COUNT(", "Count", "1") ' the client and manager exist
            Run(page, "fp_Update")
            Assert.Contains("UPDATE TimeEntry SET TEBill = 0 WHERE ((ProjectID = 'P1')", host.Received())
        End Using
    End Sub

    ' A client that fails to load (here at a NULL invoice flag; the row holds the columns read up to it) is not
    ' shown as loaded: the page says it could not load it and withholds Update, so the half-filled form can't be
    ' saved over the client.
    <Fact>
    Public Sub ClientEditSaysWhenAClientFailsToLoad()
        InSite("005_WebSuite", AddressOf ClientEditLoadFails)
    End Sub
    Private Shared Sub ClientEditLoadFails()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("AllowUpdate_Client") = True
            host.Answer("FROM Client WHERE ClientID", WebUITests.ClientRow(DBNull.Value))
            Dim page = PageHost.Built("Client/Client_Edit.aspx")
            Run(page, "gridClient_EitIndexChanged", "C1")
            Assert.True(page.ClientScript.IsClientScriptBlockRegistered(GetType(WebSuite.Client_Edit), "Alert Message"))
            Assert.False(CType(page.FindControl("lnkUpdate"), LinkButton).Enabled)
        End Using
    End Sub

    ' The password dialogs' OK, posted before either is asked, is refused and sends nothing. Ticking DCAA
    ' Compliant opens its password dialog (here the first password's: Mono's OleDb reads no stored one) and
    ' locks the tool bar, the options and the tabs: Save is drawn without its post-back, and posted anyway
    ' it is refused and sends nothing. After the dialog's Close, Save runs (its views' rebuild reaches the
    ' data host).
    <Fact>
    Public Sub GlobalSettingsSaveWaitsWhileThePasswordDialogIsOpen()
        InSite("005_WebSuite", AddressOf GlobalSettingsPasswordDialog)
    End Sub
    Private Shared Sub GlobalSettingsPasswordDialog()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("AllowUpdate_Setting") = True
            Dim f As New NameValueCollection From {{"ApplyRates", "rdbApplyBlank"}, {"txtYearFirstDay", "1/1/2026"}, {"txtYearLastDay", "12/31/2026"}}
            Dim r = Open("ApplicationSettings/GlobalSettings.aspx", New NameValueCollection From {{"__EVENTTARGET", ""}})
            host.Received()
            For Each ls_Ok In {"lnkDACCOk", "lnkChangePassOk"}
                Assert.IsType(Of ArgumentException)(Assert.ThrowsAny(Of Exception)(Sub() PostBack(r, ls_Ok, f)).GetBaseException())
            Next
            Assert.Equal("", host.Received())
            r = PostBack(r, "chkDCAACompliant", New NameValueCollection(f) From {{"chkDCAACompliant", "on"}})
            Assert.Contains("<a id=""lnkSave"" class=""aspNetDisabled"">", r.Output)
            Assert.Matches("name=""txtYearFirstDay"" disabled=", r.Output)
            Assert.Contains("<div id=""pnlTabActivity"" class=""aspNetDisabled"">", r.Output)
            host.Received()
            Assert.IsType(Of ArgumentException)(Assert.ThrowsAny(Of Exception)(Sub() PostBack(r, "lnkSave", f)).GetBaseException()) ' event validation
            Assert.Equal("", host.Received())
            PostBack(PostBack(r, "lnkChangePassClose", f), "lnkSave", f)
            Assert.Contains("FROM sys.views", host.Received())
        End Using
    End Sub

End Class
