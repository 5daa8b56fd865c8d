' Handles the global-settings page's apply buttons and checkboxes, each of which turns one form
' value into a bulk change in the database reached through the OleDbConnection kept in
' Session("cnGlobal"). Most handlers build an UPDATE over the Project table (and the Client table
' for taxes), run it with gf_ExecuteQuery, then register a client script that calls
' gf_DisplayUpdateAddMessage to confirm. The two security checkboxes go through
' fp_SetSpecificSecurity instead. That function rewrites one position of the pipe-delimited
' Settings string, first in SecurityTable rows and then in EmpSecurityTemplate rows, using a
' DataSet and a command builder. The remaining links hand off to gp_ maintenance routines, one of
' them limited to the supervisor or host mode, and a connection test reports through Alert.Show.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Web

Partial Public Class GlobalSettings
    Inherits BasePage

#Region "Global Attributes Declaration Section"

#End Region

#Region "Apply Taxes Button Click Event"
    ''' <summary>
    ''' Applies an interest rate, grace days or both to Project rows in a single UPDATE. The radio
    ''' button chooses the target rows: rdbApplyBlank limits the update to projects whose rate is
    ''' null or zero, and otherwise it goes to projects whose rate is nonzero. Both branches build
    ''' the same SET clause and differ only in the WHERE. For example, rate "1.5" with blank days in
    ''' blank mode gives condition 2 and "UPDATE Project SET Project.ProjectIRate = &lt;converted
    ''' 1.5&gt; WHERE ... Is Null ... OR ...=0;".
    ''' </summary>
    Protected Sub cmdApplyRates_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdApplyRates.Click

        Dim strmysql As String = ""
        Dim condition As Integer
        '----------------------------------------------
        '1: Both Int Rate & Days are given.
        '2: Only Int rate is given
        '3: Only Interest days is given.
        '-----------------------------------------------
        If Trim(txtInterestRate.Text) = "" And Trim(txtIntrestDays.Text) = "" Then
            Alert.Show("Both Interest Rate and Grace days cannot be blank", "", False, "", Page.Title)
            Exit Sub
        End If

        ' Reaching this point means at least one box holds text, so condition starts at 1 (both
        ' given) and the two tests below narrow it to 2 or 3; both tests are false when both boxes
        ' are filled.
        condition = 1

        If (Trim(txtInterestRate.Text.Trim()) <> "") And (Trim(txtIntrestDays.Text.Trim()) = "") Then
            condition = 2
        End If

        If (Trim(txtInterestRate.Text.Trim()) = "") And (Trim(txtIntrestDays.Text.Trim()) <> "") Then
            condition = 3
        End If


        If rdbApplyBlank.Checked = True Then
            strmysql = "UPDATE Project SET "

            Select Case condition
                Case 1
                    ' The rate is passed through gf_ConvertNumToUSDecimal before being placed in
                    ' the SQL text, while days go through CInt; a non-numeric days entry makes
                    ' CInt throw, and since this handler has no Try the exception leaves it before
                    ' any query runs.
                    strmysql = strmysql + "Project.ProjectIRate = " & gf_ConvertNumToUSDecimal(txtInterestRate.Text) & ", "
                    strmysql = strmysql + "Project.ProjectIRateDays = " & CInt(txtIntrestDays.Text)

                Case 2
                    strmysql = strmysql + "Project.ProjectIRate = " & gf_ConvertNumToUSDecimal(txtInterestRate.Text)

                Case 3
                    ' Days alone in blank mode still filter on the rate column, so only projects
                    ' without a rate receive the new grace days.
                    strmysql = strmysql + "Project.ProjectIRateDays = " & CInt(txtIntrestDays.Text)

            End Select

            ' The WHERE is appended after the Select, so all three conditions share it; the
            ' leading space keeps it apart from the last SET value.
            strmysql = strmysql + " WHERE (((Project.ProjectIRate) Is Null)) OR (((Project.ProjectIRate)=0));"

        Else

            strmysql = "UPDATE Project SET "

            Select Case condition
                Case 1
                    strmysql = strmysql + "Project.ProjectIRate = " & gf_ConvertNumToUSDecimal(txtInterestRate.Text) & ", "
                    strmysql = strmysql + "Project.ProjectIRateDays = " & CInt(txtIntrestDays.Text)

                Case 2
                    strmysql = strmysql + "Project.ProjectIRate = " & gf_ConvertNumToUSDecimal(txtInterestRate.Text)

                Case 3
                    strmysql = strmysql + "Project.ProjectIRateDays = " & CInt(txtIntrestDays.Text)

            End Select

            ' Otherwise (non-blank rates) the projects with a rate are changed, whatever their
            ' grace days: the other projects of the blank mode above.
            strmysql += " WHERE (Project.ProjectIRate<>0);"
        End If

        ' The finished statement runs on the connection stored in Session("cnGlobal").
        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql)

    End Sub

    ''' <summary>
    ''' Copies the main service and expense tax rates into every Project row and every Client row,
    ''' since neither statement has a WHERE clause. strmysql and strmysql1 are built in step so both
    ''' tables get the same columns. Service "5" alone gives "Update Project Set
    ''' Project.MainServiceTax=&lt;5&gt;" plus the matching Client statement; both values give one
    ''' SET list with the two columns separated by a comma.
    ''' </summary>
    Protected Sub cmdApplyTaxes_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdApplyTaxes.Click

        Dim strmysql As String = ""
        Dim strmysql1 As String = ""

        Try

            If txtMainServiceTax.Text.Trim() = "" And txtMainExpenseTax.Text.Trim() = "" Then
                Alert.Show("Both Main Service Tax and Main Expense Tax cannot be blank", "", False, "", Page.Title)
                Exit Sub

            End If

            If txtMainServiceTax.Text.Trim() <> "" Then
                ' Values are trimmed before conversion, so surrounding spaces in the boxes never
                ' reach gf_ConvertNumToUSDecimal.
                strmysql = "Update Project Set Project.MainServiceTax=" & gf_ConvertNumToUSDecimal(txtMainServiceTax.Text.Trim())
                strmysql1 = "Update Client Set Client.MainServiceTax=" & gf_ConvertNumToUSDecimal(txtMainServiceTax.Text.Trim())
            End If

            If txtMainExpenseTax.Text.Trim() <> "" Then
                ' An empty strmysql means no service tax was given, so the expense column has to
                ' start the statement instead of being appended after a comma.
                If strmysql.Trim() = "" Then
                    strmysql = "Update Project Set Project.MainExpenseTax=" & gf_ConvertNumToUSDecimal(txtMainExpenseTax.Text.Trim())
                    strmysql1 = "Update Client Set Client.MainExpenseTax=" & gf_ConvertNumToUSDecimal(txtMainExpenseTax.Text.Trim())
                Else
                    strmysql = strmysql & ", Project.MainExpenseTax=" & gf_ConvertNumToUSDecimal(txtMainExpenseTax.Text.Trim())
                    strmysql1 = strmysql1 & ", Client.MainExpenseTax=" & gf_ConvertNumToUSDecimal(txtMainExpenseTax.Text.Trim())
                End If
            End If

            ' Project is updated before Client; if the Project call throws, the Client statement
            ' is skipped, the Catch logs the error and the success script is not registered.
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql)

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql1)

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Taxes applied successfully.','MID') </script>")

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    'This Procedure for set Default Rates in Activity Codes and Quote Rates

    Protected Sub cmdUseRatesInActivityCodes_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdUseRatesInActivityCodes.Click

        ' Writes -1 when checked and 0 when unchecked to ACRateSwitch on every PROJECT row; the
        ' memo, summary, GST and evaluation handlers below use the same -1/0 convention with no
        ' per-project filter.
        Dim strmysql As String = ""

        If chkUseRatesInActivityCodes.Checked = True Then
            strmysql = "UPDATE PROJECT SET ACRateSwitch = -1;"
        Else
            strmysql = "UPDATE PROJECT SET ACRateSwitch = 0;"
        End If

        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql)
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Setting applied successfully.','MID') </script>")

    End Sub

    Protected Sub cmdTEMemoRequired_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdTEMemoRequired.Click

        Dim strmysql As String = ""

        If chkTEMemoRequired.Checked = True Then
            strmysql = "UPDATE PROJECT SET TEMemoRequired = -1;"
        Else
            strmysql = "UPDATE PROJECT SET TEMemoRequired = 0;"
        End If

        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql)
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Setting applied successfully.','MID') </script>")

    End Sub

    Protected Sub cmdELMemoRequired_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdELMemoRequired.Click

        Dim strmysql As String = ""

        If chkELMemoRequired.Checked = True Then
            strmysql = "UPDATE PROJECT SET ELMemoRequired = -1;"
        Else
            strmysql = "UPDATE PROJECT SET ELMemoRequired = 0;"
        End If

        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql)
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Setting applied successfully.','MID') </script>")

    End Sub

    Protected Sub cmdApplyAccountSummary_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdApplyAccountSummary.Click
        ' The inline If selects a literal that already includes the statement terminator, so the
        ' whole SQL is built in one expression.
        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), "UPDATE PROJECT SET ShowACTSummary = " & If(chkShowAccountSummary.Checked, "-1;", "0;"))
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Setting applied successfully.','MID') </script>")
    End Sub

    Protected Sub cmdGST_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdGST.Click
        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), "UPDATE PROJECT SET ShowGST = " & If(chkShowGST.Checked, "-1;", "0;"))
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Setting applied successfully.','MID') </script>")
    End Sub

    Protected Sub cmdTnEentryEval_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdTnEentryEval.Click

        Dim strmysql As String = ""

        If chkTnEentryEval.Checked = True Then
            ' One checkbox drives both skipTEEval and SkipELEval, so this page always gives the
            ' two columns the same value.
            strmysql = "UPDATE PROJECT SET skipTEEval = -1, SkipELEval = -1;"
        Else
            strmysql = "UPDATE PROJECT SET skipTEEval = 0, SkipELEval = 0;"
        End If

        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strmysql)
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Setting applied successfully.','MID') </script>")

    End Sub

    ''' <summary>
    ''' Maps the checkbox to 1 or 0 and writes it to security item 16 of module 8 for all
    ''' non-supervisor users and the custom templates. The confirmation appears only when
    ''' fp_SetSpecificSecurity returns True; on False the error has already been logged inside that
    ''' function.
    ''' </summary>
    Protected Sub chkTEAuto_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkTEAuto.CheckedChanged
        Dim lnOnOff As Short
        If chkTEAuto.Checked = True Then
            lnOnOff = 1
        Else
            lnOnOff = 0
        End If

        If fp_SetSpecificSecurity(8, 16, lnOnOff) = True Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Security updated successfully.','MID') </script>")
        End If


    End Sub

    Protected Sub chkAppExpLog_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkAppExpLog.CheckedChanged

        Dim lnOnOff As Short

        If chkAppExpLog.Checked = True Then
            lnOnOff = 1
        Else
            lnOnOff = 0
        End If

        ' Same flow as chkTEAuto_CheckedChanged, but for item 15 of module 10.
        If fp_SetSpecificSecurity(10, 15, lnOnOff) = True Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Security updated successfully.','MID') </script>")
        End If

    End Sub

    Private Function fp_SetSpecificSecurity(pModuleID As Short, pSecurityItem As Short, pValue As Short) As Boolean
        '/*--------------------------------------------------------------------*/
        '/*.Purpose: Function to set specific Security Item to a value       .*/
        '/*         for all users and custom security templates.             .*/
        '/*         Pass in the Module ID for the module you want to set     .*/
        '/*         Pass in the Security Item Position to be set. Position   .*/
        '/*           is zero-based.                                         .*/
        '/*         Pass in the value that you want to set the item to.      .*/
        '/*.Returns: Boolean indicating whether Security Template was set    .*/
        '/*         Successfully                                             .*/
        '/*.Parameters: pModuleID - short                                    .*/
        '/*.           : pSecurityItem - short                               .*/
        '/*.           : pValue  - short                                     .*/
        '/*--------------------------------------------------------------------*/
        Dim lnCol As Integer
        Dim lnCounter As Integer
        Dim lbRetVal As Boolean
        Dim lsSecurity As String
        Dim asSettings() As String
        Dim lsSetting As String
        Dim lnSettingLen As Integer
        Dim lsSql As String
        Dim cmd1 As OleDbCommandBuilder
        Dim da1 As OleDbDataAdapter
        Dim dsSecurity As DataSet
        Dim drSecurity As DataRow

        ' Both passes use the same rewrite: split Settings on "|", pad, set the item, rebuild. An
        ' exception before a pass's da1.Update leaves that table unwritten. An exception in the
        ' template pass comes after SecurityTable has already been saved. In either case the
        ' function returns False.
        Try
            '/*  Do security table */
            lsSql = "SELECT * FROM SecurityTable Where EmployeeID <> 'SUPERVISOR' AND ModuleID = " & CStr(pModuleID) & ";"
            dsSecurity = New DataSet()
            da1 = New OleDbDataAdapter(New OleDbCommand(lsSql, CType(Session("cnGlobal"), OleDbConnection)))
            ' The command builder derives the UPDATE from the SELECT, which needs a primary key
            ' among the selected columns. OverwriteChanges makes that UPDATE match rows by key
            ' only, so changes made by others since Fill are overwritten rather than raising a
            ' concurrency error.
            cmd1 = New OleDbCommandBuilder(da1)
            cmd1.ConflictOption = ConflictOption.OverwriteChanges
            da1.Fill(dsSecurity, "Security")

            For Each drSecurity In dsSecurity.Tables("Security").Rows

                lsSecurity = ""
                ' A null Settings value makes CStr throw, which ends the whole function with
                ' False.
                asSettings = Split(CStr(drSecurity.Item("Settings")), "|")

                '/*  Expand String */
                lnSettingLen = asSettings.Length
                ' Settings "1|0|1|" splits into four elements with the last one empty. For item 5
                ' the array grows to six, and indexes 4 and 5 get "0" before index 5 receives
                ' pValue. The old empty index 3 becomes "0" below, giving "1|0|1|0|0|1|" for
                ' pValue 1.
                If pSecurityItem > lnSettingLen - 1 Then
                    ReDim Preserve asSettings(pSecurityItem)

                    For lnCounter = lnSettingLen To pSecurityItem
                        asSettings(lnCounter) = "0"
                    Next lnCounter
                End If

                asSettings(pSecurityItem) = CStr(pValue)

                '/*  Reconstruct string to get rid of trailing delimiter */
                For lnCol = 0 To asSettings.Length - 1
                    ' A stored string ends in "|", so Split leaves an empty last element. Skipping
                    ' only that element stops the rebuild from adding a second trailing delimiter;
                    ' for example "1|0|1|" with item 1 set to 1 becomes "1|1|1|".
                    If (lnCol = asSettings.Length - 1) And (asSettings(lnCol) = "") Then
                        Continue For
                    End If

                    ' Any other blank slot, including a former trailing empty that padding moved
                    ' inward, is written as "0", so the rebuilt string has no empty items.
                    If asSettings(lnCol) = "" Then
                        asSettings(lnCol) = "0"
                    End If

                    lsSecurity = lsSecurity & asSettings(lnCol) & "|"

                Next lnCol

                '/*  Update Table  */
                drSecurity.BeginEdit()
                ' Every fetched row is assigned new Settings and LastUpdated values, and all of
                ' them are sent together by the single Update call below.
                drSecurity.Item("Settings") = lsSecurity
                drSecurity.Item("LastUpdated") = Now
                drSecurity.EndEdit()
            Next drSecurity

            '/*  Write to dataset and release */
            If dsSecurity.HasChanges Then
                da1.Update(dsSecurity.Tables("Security"))
            End If

            '/*  Re-initialize all needed variables */
            lnCol = 0
            lnCounter = 0
            lnSettingLen = 0
            drSecurity = Nothing
            lsSetting = vbNullString
            asSettings = Nothing
            lsSecurity = vbNullString
            da1 = Nothing
            cmd1 = Nothing
            dsSecurity = Nothing

            '/*  Do same for Security Template  */
            dsSecurity = New DataSet()
            ' The template pass excludes the built-in templates named in the list, so only custom
            ' templates change, and applies the same rewrite as the user pass.
            lsSql = "SELECT * FROM EmpSecurityTemplate Where SettingName NOT IN ('Billing and AP', 'Billing Only', 'Default', 'Full Access', 'Manager Level Access', 'Principal', 'Time and Expense Only', 'Time Entry Only') AND ModuleID = " & CStr(pModuleID) & ";"
            da1 = New OleDbDataAdapter(New OleDbCommand(lsSql, CType(Session("cnGlobal"), OleDbConnection)))
            cmd1 = New OleDbCommandBuilder(da1)
            cmd1.ConflictOption = ConflictOption.OverwriteChanges
            da1.Fill(dsSecurity, "SecurityTemplate")

            For Each drSecurity In dsSecurity.Tables("SecurityTemplate").Rows

                lsSecurity = ""
                asSettings = Split(CStr(drSecurity.Item("Settings")), "|")

                '/*  Expand String */
                lnSettingLen = asSettings.Length
                If pSecurityItem > lnSettingLen - 1 Then
                    ReDim Preserve asSettings(pSecurityItem)

                    For lnCounter = lnSettingLen To pSecurityItem
                        asSettings(lnCounter) = "0"
                    Next lnCounter
                End If

                asSettings(pSecurityItem) = CStr(pValue)

                '/*  Reconstruct string to get rid of trailing delimiter */
                For lnCol = 0 To asSettings.Length - 1
                    If (lnCol = asSettings.Length - 1) And (asSettings(lnCol) = "") Then
                        Continue For
                    End If

                    If asSettings(lnCol) = "" Then
                        asSettings(lnCol) = "0"
                    End If

                    lsSecurity = lsSecurity & asSettings(lnCol) & "|"

                Next lnCol

                '/*  Update Table  */
                drSecurity.BeginEdit()
                drSecurity.Item("Settings") = lsSecurity
                drSecurity.Item("LastUpdated") = Now
                drSecurity.EndEdit()
            Next drSecurity

            '/*  Write to dataset and release */
            If dsSecurity.HasChanges Then
                da1.Update(dsSecurity.Tables("SecurityTemplate"))
            End If

            ' True is reached only after both tables were processed without an exception.
            lbRetVal = True

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            lbRetVal = False
        End Try
        Return lbRetVal
    End Function

#End Region

    ''' <summary>
    ''' Each optimize link only delegates to its gp_ routine, with no check or message in these
    ''' handlers.
    ''' </summary>
    Protected Sub LnkOptimizeTimeEntryTable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkOptimizeTimeEntryTable.Click

        gp_OptimizeTimeEntries()

    End Sub

    Protected Sub LnkOptimizeExpLogTable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkOptimizeExpLogTable.Click

        gp_OptimizeExpenseEntries()

    End Sub

    Protected Sub LnkOptimizeOtherTables_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkOptimizeOtherTables.Click

        gp_OptimizeOtherTables()

    End Sub

    Protected Sub LnkOptimizeViews_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkOptimizeViews.Click

        gp_OptimizeViews(True, False)

    End Sub

    Protected Sub LnkOptimizeARViews_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkOptimizeARViews.Click

        ' The rebuild is blocked only when the user is not SUPERVISOR (compared upper-cased) and
        ' the session mode is not HOST; either condition alone lets it run.
        If Session("gs_UserID").ToUpper <> "SUPERVISOR" AndAlso Session("Mode") <> "HOST" Then
            Alert.Show("You need to login as Supervisor to rebuild Accounts Receivable table.", "alert", False, "MID", "Information")
            Exit Sub
        End If

        gp_OptimizeARTD()

    End Sub
    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        ' TestConnection signals success with an empty string and failure with a message, and that
        ' message is shown after "Connection failed : ".
        Dim result As String = BRINOMEXCalendarEvent.TestConnection(True)
        If result <> String.Empty Then
            Alert.Show("Connection failed : " & result, "Test Connection", False, "", Page.Title)
        Else
            Alert.Show("Connection was successfully established with the exchange server.", "Test Connection", True, "", Page.Title)
        End If
    End Sub

End Class
