Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Xunit
Imports WebSuite

' Grid columns are found by the names the pages use; messages reach the browser as script.
Public Class WebUITests

    ''' <summary>
    ''' Builds a three-column grid whose bound headers differ from their data fields, with a
    ''' template column first, so the tests can tell a lookup by header from one by data field.
    ''' </summary>
    Private Shared Function Grid() As DataGrid
        Dim lo_Grid As New DataGrid
        lo_Grid.Columns.Add(New TemplateColumn With {.HeaderText = "Select"})
        lo_Grid.Columns.Add(New BoundColumn With {.HeaderText = "Project ID", .DataField = "ProjectID"})
        lo_Grid.Columns.Add(New BoundColumn With {.HeaderText = "Amount Due", .DataField = "AmountDue"})
        Return lo_Grid
    End Function

    <Fact>
    Public Sub CellIndexFindsColumnByHeaderText()
        ' "Amount Due" is found at index 2 by its header, while a name that is neither a header
        ' nor a data field gives -1.
        Assert.Equal(2, mdlWebUI.gp_GetCellIndex(Grid(), "Amount Due"))
        Assert.Equal(-1, mdlWebUI.gp_GetCellIndex(Grid(), "Vendor ID"))
        ' Header matching ignores case, since "project id" finds "Project ID". The data field is
        ' not tried here, so "ProjectID" gives Nothing.
        Assert.Equal("Project ID", mdlWebUI.GetColumnByHeaderText(Grid(), "project id").HeaderText)
        Assert.Null(mdlWebUI.GetColumnByHeaderText(Grid(), "ProjectID"))
    End Sub

    <Fact>
    Public Sub CellIndexFallsBackToDataFieldOnceHeaderIsRelabelled()
        Dim lo_Grid = Grid()
        ' Column 1 keeps its DataField "ProjectID" after the header is renamed, so the next
        ' lookups can succeed only through the data field.
        lo_Grid.Columns(1).HeaderText = "Job ID"
        Assert.Equal(1, mdlWebUI.gp_GetCellIndex(lo_Grid, "ProjectID"))
        Assert.Equal(2, mdlWebUI.GetDataGridBoundColumnIndexByName(lo_Grid, "AmountDue"))
        ' The "Select" template column has no data field, so the lookup of bound columns by name
        ' returns -1 even though that header exists.
        Assert.Equal(-1, mdlWebUI.GetDataGridBoundColumnIndexByName(lo_Grid, "Select"))
        ' The map holds each column under both its header and its data field, so "Job ID" and
        ' "ProjectID" both resolve to index 1.
        Dim lo_Map = mdlWebUI.gf_fillColumnIndexFromGrid(lo_Grid)
        Assert.Equal(1, lo_Map("Job ID"))
        Assert.Equal(1, lo_Map("ProjectID"))
    End Sub

    <Fact>
    Public Sub CellTextComesFromTheNamedColumnOfAGridViewRow()
        Dim lo_Table As New DataTable
        lo_Table.Columns.Add("ProjectID")
        lo_Table.Columns.Add("ContractAmount")
        lo_Table.Rows.Add("P-1", "1200")
        lo_Table.Rows.Add("P-2", "800")
        ' With AutoGenerateColumns off, only the two declared fields exist: ProjectID at 0 and
        ' Contract at 1.
        Dim lo_View As New GridView With {.AutoGenerateColumns = False}
        lo_View.Columns.Add(New BoundField With {.HeaderText = "ProjectID", .DataField = "ProjectID"})
        lo_View.Columns.Add(New BoundField With {.HeaderText = "Contract", .DataField = "ContractAmount"})
        lo_View.DataSource = lo_Table
        lo_View.DataBind()
        ' Cells are found by data field. Row 1 gives "P-2", and row 0's ContractAmount gives
        ' "1200" although that column's header reads "Contract".
        Assert.Equal("P-2", mdlWebUI.gp_GetCellText(lo_View.Rows(1), "ProjectID"))
        Assert.Equal("1200", mdlWebUI.gp_GetCellText(lo_View.Rows(0), "ContractAmount"))
        Assert.Equal(1, mdlWebUI.GetIndexByHeaderText(lo_View, "Contract"))
    End Sub

    <Fact>
    Public Sub MissingComboValueIsAddedAndSelectedUnlessTermsForbid()
        Dim lo_Combo As New DropDownList
        lo_Combo.Items.Add("Mr.")
        lo_Combo.Items.Add("Ms.")
        ' "Dr." is not among the two items. With these flags it is added and selected, and the
        ' call returns True.
        Assert.True(mdlWebUI.gf_HandleMissingComboItem(lo_Combo, "Dr.", False, True))
        Assert.Equal("Dr.", lo_Combo.SelectedValue)
        ' A value already present, with the flags left at their defaults, is only selected. The
        ' list keeps its three items and the call still returns True.
        Assert.True(mdlWebUI.gf_HandleMissingComboItem(lo_Combo, "Ms."))
        Assert.Equal(3, lo_Combo.Items.Count)
        Assert.Equal("Ms.", lo_Combo.SelectedValue)
        ' With the last flag False, an absent value is not added and the call returns False.
        Assert.False(mdlWebUI.gf_HandleMissingComboItem(lo_Combo, "{0D3C}", , False))
        Assert.Equal(3, lo_Combo.Items.Count)
    End Sub

    <Fact>
    Public Sub PhoneAndZipLoseTheirMaskLiterals()
        ' Only the ten digits of the masked phone survive.
        Assert.Equal("5551234567", mdlWebUI.gf_CleanPhoneNumber("(555) 123-4567"))
        ' With False, a postal code keeps its letters and inner space and loses only the outer
        ' blanks.
        Assert.Equal("K1A 0B1", mdlWebUI.gf_CleanPhoneNumber(" K1A 0B1 ", False))
        ' With True, the dash and the trailing unfilled underscore of a zip mask go, which leaves
        ' nine digits.
        Assert.Equal("123456789", mdlWebUI.gf_CleanPhoneNumber("12345-6789_", True))
    End Sub

    <Fact>
    Public Sub StoredPhoneAndZipAreShownInTheirMask()
        ' An empty phone mask yields the parenthesised layout, "(555) 123-4567".
        Assert.Equal("(555) 123-4567", mdlWebUI.gf_FormatPhoneNumber2("5551234567", "", "Phone"))
        ' Input that already carries literals is reduced to digits and then laid into the given
        ' mask, so the old parentheses don't carry over.
        Assert.Equal("555.123.4567", mdlWebUI.gf_FormatPhoneNumber2("(555) 123-4567", "999.999.9999", "Phone"))
        ' Five digits under a nine-digit zip mask stay as they are rather than getting a dangling
        ' dash.
        Assert.Equal("12345", mdlWebUI.gf_FormatPhoneNumber2("12345", "99999-9999", "Zip"))
        Assert.Equal("K1A 0B1", mdlWebUI.gf_FormatPhoneNumber2("K1A 0B1", "", "Zip"))
        ' Digits beyond the mask's placeholders are appended. "999-99" takes 123, then the dash,
        ' then 45, and the remaining 678 follow, giving "123-45678".
        Assert.Equal("123-45678", mdlWebUI.gf_FormatPhoneNumber2("12345678", "999-99", "Phone"))
    End Sub

    <Fact>
    Public Sub RegisterListsOfferAllAndCustomByValue()
        Dim lo_Period As New DropDownList
        ' Items are checked by value, not by label. "All" must come first and "Custom" must be
        ' present.
        mdlWebUI.gp_FillDateRangeOptionsReviewer(lo_Period)
        Assert.Equal("All", lo_Period.Items(0).Value)
        Assert.NotNull(lo_Period.Items.FindByValue("Custom"))
        Dim lo_Rows As New DropDownList
        mdlWebUI.gp_FillNumofGridRowsDropdown(lo_Rows)
        Assert.NotNull(lo_Rows.Items.FindByValue("50"))
    End Sub

    <Fact>
    Public Sub DataTableBecomesOneRowsEntryForTheSerializer()
        Dim lo_Table As New DataTable
        lo_Table.Columns.Add("CheckID")
        lo_Table.Columns.Add("Amount", GetType(Decimal))
        ' A DBNull in a Decimal column checks how missing values are written.
        lo_Table.Rows.Add("C1", DBNull.Value)
        Dim ls_Json = ""
        ' The table yields a single key/value entry keyed "rows" whose value is one dictionary per
        ' row. The serializer then writes DBNull as null.
        For Each lo_Entry In JSONHelper.DataTableToJson(lo_Table)
            ls_Json &= New Script.Serialization.JavaScriptSerializer().Serialize(lo_Entry)
        Next
        Assert.Equal("{""Key"":""rows"",""Value"":[{""CheckID"":""C1"",""Amount"":null}]}", ls_Json)
    End Sub

    <Fact>
    Public Sub GridColumnsTakeTheSessionsDecimalPlacesByKind()
        ' The session's decimal settings are read through HttpContext.Current. The Finally block
        ' clears it so later tests don't see this session.
        Dim lo_Context = NewContext("http://localhost/t.aspx")
        lo_Context.Session("DecimalPlacesForAmounts") = 3
        lo_Context.Session("DecimalPlacesForUnits") = 1
        Dim lo_Amount As New BoundColumn, lo_Rate As New BoundField, lo_Unit As New BoundColumn
        Try
            ' Kinds pair with columns by position. The template column, paired with "Amount", is
            ' passed to show that the call completes with a column lacking DataFormatString.
            mdlWebUI.gf_ApplyDecimalFormatterToGridColumn({lo_Amount, lo_Rate, lo_Unit, New TemplateColumn}, {"Amount", "Rate", "Unit", "Amount"}, True)
        Finally
            HttpContext.Current = Nothing
        End Try
        ' Amount takes currency with the session's 3 places. Rate on a BoundField gets plain
        ' "{0:C}", and Unit takes number format with the units setting of 1.
        Assert.Equal("{0:C3}", lo_Amount.DataFormatString)
        Assert.Equal("{0:C}", lo_Rate.DataFormatString)
        Assert.Equal("{0:N1}", lo_Unit.DataFormatString)
    End Sub

    <Fact>
    Public Sub DatabaseErrorPageLinksTheAdminPageOnlyWhenGiven()
        ' The message goes into a paragraph as given, markup included, and the third argument
        ' becomes the link target.
        Dim ls_Page = mdlWebUI.gf_BuildHTMLErrMsg("Cannot open <b>db</b>", "Check the settings.", "/Admin/frmStartupOptions.aspx")
        Assert.Contains("<p>Cannot open <b>db</b></p>", ls_Page)
        Assert.Contains("href='/Admin/frmStartupOptions.aspx'", ls_Page)
        ' An empty admin address leaves no link at all.
        Assert.DoesNotContain("href", mdlWebUI.gf_BuildHTMLErrMsg("Cannot open db", "", ""))
    End Sub

    ' The page being served, with a form; returns the HTML the form sends after pAction.
    Private Class ScriptPage
        Inherits BasePage
        ''' <summary>
        ''' Lets the tests call the page's LockScreenAfterClick with a fixed message.
        ''' </summary>
        Public Sub LockOn(ByVal pControl As WebControl)
            LockScreenAfterClick(pControl, "Loading records ...", True)
        End Sub
    End Class

    Private Shared Function Serve(ByVal pAction As Action(Of ScriptPage)) As String
        Dim lo_Out As New StringWriter
        ' AutoID fixes how client IDs are generated for the rendered controls.
        Dim lo_Page As New ScriptPage With {.ClientIDMode = ClientIDMode.AutoID}
        Dim lo_Form As New HtmlForm With {.ID = "form1"}
        lo_Page.Controls.Add(lo_Form)
        Dim lo_Context As New HttpContext(New HttpRequest("t.aspx", "http://localhost/t.aspx", ""), New HttpResponse(lo_Out))
        ' The page is set as the handler so that code reaching the page through
        ' HttpContext.Current finds this one.
        lo_Context.Handler = lo_Page
        HttpContext.Current = lo_Context
        Try
            pAction(lo_Page)
            ' Only the form is rendered, so the output shows the scripts that the action
            ' registered with the page.
            lo_Form.RenderControl(New HtmlTextWriter(lo_Out))
        Finally
            HttpContext.Current = Nothing
        End Try
        Return lo_Out.ToString
    End Function

    <Fact>
    Public Sub AlertShowsTheMessageWithQuotesAndLineBreaksEscaped()
        ' The apostrophe and the CRLF come out as \' and \n. The modal call gets the "Information"
        ' title, and the plain alert gets the same text.
        Dim ls_Html = Serve(Sub(p) Alert.Show("Vendor's bill" & vbCrLf & "is saved.", "alert", False, "MID", "Information"))
        Assert.Contains("BRINOMEXShowModalAlert('Information','Vendor\'s bill\nis saved.')", ls_Html)
        Assert.Contains("alert('Vendor\'s bill\nis saved.')", ls_Html)
    End Sub

    <Fact>
    Public Sub AlertsUnderOneKeyShowOnceAndPreEncodedTextStaysAsIs()
        Dim ls_Html = Serve(Sub(p)
                                Alert.Show("first", "alert")
                                ' A second alert under the key "alert" is dropped, so only 'first'
                                ' reaches the output.
                                Alert.Show("second", "alert")
                                ' Text that is already JavaScript-encoded isn't encoded again, so
                                ' its backslashes are not doubled.
                                Alert.Show(HttpUtility.JavaScriptStringEncode("a ""b"" \ c"), "other")
                            End Sub)
        Assert.Contains("'first'", ls_Html)
        Assert.DoesNotContain("'second'", ls_Html)
        Assert.Contains("'a \""b\"" \\ c'", ls_Html)
    End Sub

    <Fact>
    Public Sub ConfirmPostsTheAnswerBackInTheNamedField()
        ' The \n here is a literal backslash and n in VB, so it passes through unchanged, while
        ' the apostrophe in "can't" is escaped.
        Dim ls_Html = Serve(Sub(p) BQJavaScriptGlobalLib.Confirm("Merge it?\nIt can't be undone.", "hdnMergeAccounts", "Confirm", "Ok", "Cancel", "false"))
        Assert.Contains("getElementById('hdnMergeAccounts')", ls_Html)
        ' The hidden field receives '1' or '0' from the confirm answer, and then the form submits.
        Assert.Contains("h.value=confirm('Merge it?\nIt can\'t be undone.')?'1':'0';f.submit();", ls_Html)
    End Sub

    <Fact>
    Public Sub LockScreenRunsBeforeTheControlsOwnScript()
        Dim lo_List As New DropDownList With {.ID = "ddPeriod"}
        lo_List.Attributes("onchange") = "check();"
        Dim ls_Html = Serve(Sub(p) p.LockOn(lo_List))
        ' The existing onchange handler is kept, with the LockScreen call placed before it.
        Assert.Equal("LockScreen('Loading records ...');check();", lo_List.Attributes("onchange"))
        Assert.Contains("function LockScreen(m)", ls_Html)
    End Sub

    ' A client's totals count every time entry of the period, those with no actual hours too.
    <Fact>
    Public Sub ClientTotalsCountEntriesAfterOneWithoutActualHours()
        InSite("005_WebSuite", AddressOf ClientTotals)
    End Sub
    Private Shared Sub ClientTotals()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("MainSecurity_CLIENT") = True
            PageHost.Session("MaximumRecords") = "10000"
            ' Canned rows are supplied for the client's own query and for its time entries. The
            ' first entry has 2 hours, no actual hours and a bill rate of 100.
            host.Answer("FROM Client WHERE ClientID", ClientRow(0))
            host.Answer("FROM TimeEntry", Table("TEXtraWork,TEBillRate,TETax1,TETax2,TETax3,TEHours,aHours,TECostRate,TEBill,TEBillStatus",
                {"0", "100", "0", "0", "0", "2", DBNull.Value, "50", "-1", "N"}, {"0", "100", "0", "0", "0", "3", "3", "50", "-1", "N"}))
            Dim r = Open("Client/Client_Edit.aspx?ClientID=C1")
            ' Both entries count toward unbilled services: (2 + 3) hours × 100 = 500, formatted
            ' with the session's decimal places for amounts.
            Assert.Equal(FormatCurrency(500, CInt(PageHost.Session("DecimalPlacesForAmounts"))), r.Control(Of TextBox)("lblServicesUnbilled").Text)
        End Using
    End Sub

    ' A merge that an error stops says so (here its first statement fails: the data host has gone away).
    <Fact>
    Public Sub MergeAccountsSaysWhenAnErrorStopsTheMerge()
        InSite("005_WebSuite", AddressOf MergeStopped)
    End Sub
    Private Shared Sub MergeStopped()
        Dim r As PageHost.Response
        Using host As New DataHost
            LogIn(host)
            host.Answer("FROM AccountList", Table("AccountName,AccountID,Account", {"Sales 2", "4100", "4100 . Sales 2 | Income"}))
            ' The page is opened while the data host is live. The Using block ends before the
            ' postback, so the merge behind lnkOK runs with no host to answer it.
            r = Open("AccountsPayable/MergeAccounts.aspx?ls_accountdetals=4000,3")
        End Using
        r = PostBack(r, "lnkOK")
        Assert.Contains("The accounts could not be merged", r.Output)
    End Sub

    ' Client C1's row as SELECT * gives it: every column the client's load reads, with its joint invoice flag.
    Friend Shared Function ClientRow(ByVal pJointInvoice As Object) As DataTable
        Dim ls_Columns = "ClientID,ClientFName,ClientLName,ClientCompany,Joint_Invoice,Email_Invoice,ClientCity,ClientCountry,ClientEmail,ClientFax,ClientFedID,ClientInvoiceFile,ClientInvoiceType,ClientJointInvFile,ClientJointInvType,ClientMI,ClientMIFile,ClientMIType,ClientMainExt,ClientMainFax,ClientMainPhone,ClientMainSalt,ClientMemo,ClientOther1,ClientOther2,ClientOther3,ClientOther4,ClientOther5,ClientPhone,ClientSince,ClientState,ClientStatementFile,ClientStatementType,ClientStreet,ClientStreet2,ClientURL,ClientZip,CurrencyID,DefaultGroupID,EmployeeID,FSExpID,FSID,METNoItemTax,MSTNoItemTax,MainExpenseTax,MainServiceTax,MessageOnInvoice,MobileNumber,NoTax,Status,TermID"
        ' Every column starts as DBNull, and only the identity, the names, the company and the two
        ' invoice flags are then set.
        Dim lo_Row = ls_Columns.Split(","c).Select(Function(c) CObj(DBNull.Value)).ToArray()
        lo_Row(0) = "C1" : lo_Row(1) = "A" : lo_Row(2) = "B" : lo_Row(3) = "Co" : lo_Row(4) = pJointInvoice : lo_Row(5) = 0
        Return Table(ls_Columns, lo_Row)
    End Function

End Class
