' Inserts one new Project row for the client on this page. The row is either cloned from an
' existing project chosen in f_strcmbProj, or filled from client form fields, system settings and
' fixed defaults. fp_AutoAddNewProject reads interest settings into Session, loads the source
' project when present and builds an empty table with the Project schema. It then loops until it
' finds an unused ProjectID by suffixing the phase. After the row is saved through a command
' builder, it refreshes client project data and group tables and may register a client-side alert;
' fp_JsText encodes values placed inside those script strings.
Imports System.Data.OleDb

Partial Public Class Client_Edit
    Inherits BasePage

    ''' <summary>
    ''' Takes no parameters and returns nothing. It works from page fields (f_strProjCode,
    ''' f_strProjPhase, the f_strCli values, f_strcmbProj) and form controls, and rewrites
    ''' f_strProjPhase when the requested ID is taken. Any failure inside the Try is logged and
    ''' swallowed, so the caller cannot tell whether the project was inserted.
    ''' </summary>
    Private Sub fp_AutoAddNewProject()

        ' Suffix counter for the ID search. VB names are case-insensitive, so the l_intCnt column
        ' loop further down reuses this same variable after the search has finished.
        Dim l_intcnt As Short = 0
        Dim l_ds As New DataSet
        Dim l_intCheckIDCnt As Short
        Dim l_intExist As Boolean = False
        Dim l_oleDaAddProj As OleDbDataAdapter
        Dim l_oleCbAddProj As OleDbCommandBuilder
        Dim l_oleDaSrc As OleDbDataAdapter
        Dim l_strSQL As String
        Dim l_strNewProjID As String
        Dim l_strParentID As String
        Dim l_strIDError As String
        Dim l_shtIDChanged As Short = 0
        Dim l_dblProjectIRate As Double
        Dim l_intProjectIRateDays As Short
        Dim l_datRow As DataRow
        Dim l_intLinkTEToInvoicesVal As Short
        Dim l_intLinkELToInvoicesVal As Short
        Dim l_strProjectClass As String
        Dim l_shtSkipTEEvalVal As Short
        Dim l_strAutoAppTE As Short
        Dim l_strAutoAppEL As Short
        Dim l_strLinkToInvoicesVal As String


        ' The setting is read as a US-formatted number and converted to the local decimal form
        ' before being kept in Session for the default branch below.
        l_dblProjectIRate = mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_INTEREST_RATE", "0", False, "", False))
        If l_dblProjectIRate <> 0 Then
            ' Session holds a Double when the rate is nonzero and the string "0" otherwise; both
            ' forms pass through the CDbl applied when the row is filled.
            Session("ProjectIRate") = l_dblProjectIRate
        Else
            Session("ProjectIRate") = "0"
        End If

        ' The setting text is converted implicitly to Short. Text that is not numeric, or is
        ' outside Short range, throws here before the Try block, so that error is not logged by
        ' this method.
        l_intProjectIRateDays = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_INTEREST_DAYS", "0", False, "", False)
        If l_intProjectIRateDays <> 0 Then
            Session("ProjectIRateDays") = l_intProjectIRateDays
        Else
            Session("ProjectIRateDays") = "0"
        End If

        ' Only a non-blank source project selection triggers the lookup; otherwise l_intExist
        ' stays False and the row is built from defaults.
        If f_strcmbProj.Trim <> "" Then
            ' Single quotes are doubled so the selected ID stays inside the SQL string literal.
            l_strSQL = "SELECT * FROM Project WHERE ProjectID='" & Replace(Trim(f_strcmbProj), "'", "''") & "';"

            l_oleDaSrc = New OleDbDataAdapter(New OleDbCommand(l_strSQL, Session("cnGlobal")))
            l_oleDaSrc.Fill(l_ds, "SRCProject")

            ' Only Rows(0) of this table is read later, so all that matters here is whether any
            ' row matched.
            If l_ds.Tables("SRCProject").Rows.Count > 0 Then
                l_intExist = True
            End If
        End If


        ' The query is used only so FillSchema and the command builder learn the Project columns
        ' and key information; no rows from it are loaded.
        l_strSQL = "SELECT * FROM Project WHERE ProjectID = '';"

        l_oleDaAddProj = New OleDbDataAdapter(New OleDbCommand(l_strSQL, Session("cnGlobal")))

        ' The builder derives, from this SELECT, the INSERT command that Update uses for the added
        ' row. It must stay alive until Update has run and is disposed in Finally.
        l_oleCbAddProj = New OleDbCommandBuilder(l_oleDaAddProj)

        ' Creates DESTProject with column types and constraints but no rows, so NewRow produces a
        ' blank Project record.
        l_oleDaAddProj.FillSchema(l_ds, SchemaType.Source, "DESTProject")
        l_oleDaAddProj.MissingSchemaAction = MissingSchemaAction.Add

        ' The requested phase is saved as the fixed base for every suffixed attempt, since
        ' f_strProjPhase itself is rewritten on each pass.
        Session("ProjPhase") = f_strProjPhase
        ' Tries IDs until one is unused. Code "C100" with phase "A" gives "C100:A", then
        ' "C100:A1", "C100:A2" and so on; each candidate is built from the saved base plus the
        ' counter.
        Do
            l_strNewProjID = f_strProjCode & ":" & f_strProjPhase

            ' The count comes back as a Double and is narrowed into the Short variable; zero or
            ' less ends the search.
            l_intCheckIDCnt = gf_ExecuteQueryScalar("SELECT Count(ProjectID) FROM Project WHERE projectID='" & Replace(Trim(l_strNewProjID), "'", "''") & "'", Session("cnGlobal"), "Double")

            If l_intCheckIDCnt <= 0 Then Exit Do

            ' The user is warned on every clash; the ID actually chosen is only reported after the
            ' insert succeeds.
            l_strIDError = "" & Session("gs_Project_CusLabels_0") & " ID Already Exists. " + Session("gs_MyProductName") + " will Automatically create a new ID for You."
            Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & fp_JsText(Session("Client_CustomLabel")) & "','" & fp_JsText(l_strIDError) & "'); </script>")
            ' -1 records that the final ID differs from the requested one, which triggers the
            ' closing alert.
            l_shtIDChanged = -1
            l_intcnt += 1

            f_strProjPhase = Session("ProjPhase") & l_intcnt
            ' Phases are capped at 10 characters by keeping the rightmost ones, so the counter
            ' digits survive. For example, base "PHASE12345" with counter 1 becomes "PHASE123451",
            ' which is cut to "HASE123451".
            If Len(f_strProjPhase) > 10 Then
                f_strProjPhase = Microsoft.VisualBasic.Right$(f_strProjPhase, 10)
            End If
        Loop

        ' Rebuilt after the loop so the ID matches the final f_strProjPhase, including the case
        ' where the first candidate was already free.
        l_strNewProjID = f_strProjCode & ":" & f_strProjPhase

        Try
            ' Every column name assigned below must exist in the Project schema loaded into
            ' DESTProject; otherwise the assignment throws and the Catch logs it, so nothing is
            ' inserted.
            l_datRow = l_ds.Tables("DESTProject").NewRow
            l_datRow("ProjectCode") = f_strProjCode
            ' ProjectPhase is left unassigned when the phase is empty.
            If f_strProjPhase <> "" Then
                l_datRow("ProjectPhase") = f_strProjPhase
            End If
            l_datRow("ProjectID") = l_strNewProjID
            l_datRow("ProjectIsPhase") = 0
            ' Clone branch: the source row supplies most values. The identity columns, the listed
            ' phase, cost and memo columns, and every column whose name starts with "calc" are
            ' never copied from it.
            If l_intExist = True Then
                With l_ds.Tables("SRCProject")
                    For l_intCnt = 0 To .Columns.Count - 1
                        ' Names are upper-cased before comparison, so the match does not depend on
                        ' how the database cases its column names.
                        If UCase(.Columns(l_intCnt).ColumnName) <> "PROJECTCODE" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "PARENTPROJECTID" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "PROJECTPHASE" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "PROJECTID" And _
                              UCase(Microsoft.VisualBasic.Left(.Columns(l_intCnt).ColumnName, 4)) <> "CALC" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "CLICONID" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "PHASEDESCRIPTION" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "PHASEPERCENT" And _
                              UCase(.Columns(l_intCnt).ColumnName) <> "PROJECTCOST" And _
                                UCase(.Columns(l_intCnt).ColumnName) <> "PROJECTISPHASE" And _
                                UCase(.Columns(l_intCnt).ColumnName) <> "PROJECTMEMO" Then
                            Select Case UCase(.Columns(l_intCnt).ColumnName)
                                Case "CLIENTID"
                                    ' In this branch the client comes from the txtCliID text box,
                                    ' whereas the default branch uses f_strCliID.
                                    l_datRow.Item(l_intCnt) = txtCliID.Text
                                Case "PROJECTNAME"
                                    ' Address parts prefer the client form's value and fall back
                                    ' to the source project's when the form value is empty. The
                                    ' project name instead falls back to a fixed label.
                                    If f_strCliCo <> "" Then
                                        l_datRow.Item(l_intCnt) = f_strCliCo
                                    Else
                                        l_datRow.Item(l_intCnt) = Session("gs_Project_CusLabels_0") & " by Auto Add"
                                    End If
                                Case "PROJECTSTREET"
                                    If f_strCliSt <> "" Then
                                        l_datRow.Item(l_intCnt) = f_strCliSt
                                    Else
                                        l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                    End If
                                Case "PROJECTCITY"
                                    If f_strCliCity <> "" Then
                                        l_datRow.Item(l_intCnt) = f_strCliCity
                                    Else
                                        l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                    End If
                                Case "PROJECTSTATE"
                                    If f_strCliState <> "" Then
                                        l_datRow.Item(l_intCnt) = f_strCliState
                                    Else
                                        l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                    End If
                                Case "PROJECTZIP"
                                    If f_strCliZip <> "" Then
                                        l_datRow.Item(l_intCnt) = f_strCliZip
                                    Else
                                        l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                    End If
                                Case "PERCENTCOMPLETE"
                                    l_datRow.Item(l_intCnt) = 0
                                Case "PROJECTSTARTDATE"
                                    l_datRow.Item(l_intCnt) = FormatDateTime(Now(), DateFormat.ShortDate)
                                Case "MESSAGEONINVOICE"
                                    ' MessageOnInvoice and the two auto-approve flags are copied
                                    ' even when DBNull, unlike the Case Else path.
                                    l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                Case "PROJECTSERVAMT", "PROJECTEXPAMT"
                                    l_datRow.Item(l_intCnt) = 0
                                Case "AUTOAPPROVETE", "AUTOAPPROVEEL"
                                    l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                Case Else
                                    ' DBNull source values are skipped, so the new row keeps
                                    ' whatever it already holds for that column.
                                    If Not IsDBNull(.Rows(0).Item(l_intCnt)) Then
                                        l_datRow.Item(l_intCnt) = .Rows(0).Item(l_intCnt)
                                    End If
                            End Select
                        End If
                    Next
                End With
                ' The external link IDs copied from the source are cleared, and LastUpdated is
                ' stamped in UTC converted from local server time.
                l_datRow("QBLinkID") = DBNull.Value
                l_datRow("PTLinkID") = DBNull.Value
                l_datRow("MYOBLinkID") = DBNull.Value
                l_datRow("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
            Else
                ' Default branch: values come from client form fields, page controls and settings.
                ' Several columns (ProjectStatus, ProjectConType, ProjectStartDate,
                ' ExpPartofContract, METNoItemTax, MSTNoItemTax, ProjectCost) are assigned more
                ' than once, and the later assignment is what gets stored.
                l_datRow("ClientID") = f_strCliID
                l_datRow("EmployeeID") = f_strCliMgr
                If f_strCliCo <> "" Then
                    l_datRow("ProjectName") = f_strCliCo
                Else
                    l_datRow("ProjectName") = Session("gs_Project_CusLabels_0") & " by Auto Add"
                End If

                l_datRow("ProjectStatus") = "Active"
                l_datRow("ProjectConType") = "Hourly"
                l_datRow("ProjectStreet") = gf_ValidateConstraints(f_strCliSt, "String")
                l_datRow("ProjectStreet2") = gf_ValidateConstraints(txtStreet2.Text.Trim, "String")
                l_datRow("ProjectCity") = gf_ValidateConstraints(f_strCliCity, "String")
                l_datRow("ProjectState") = gf_ValidateConstraints(f_strCliState, "String")
                l_datRow("ProjectZip") = gf_ValidateConstraints(f_strCliZip, "String")
                l_datRow("ProjectCountry") = gf_ValidateConstraints(f_strCliCountry, "String")

                l_datRow("PercentComplete") = 0
                l_datRow("ProjectInvoiceType") = DBNull.Value
                l_datRow("ProjectInvoiceFile") = DBNull.Value
                l_datRow("ProjectStatementType") = DBNull.Value
                l_datRow("ProjectStatementFile") = DBNull.Value
                l_datRow("ProjectMIType") = DBNull.Value
                l_datRow("ProjectMIFile") = DBNull.Value
                l_datRow("ProjectCost") = 0
                l_datRow("ProjectMemo") = DBNull.Value
                l_datRow("BudgetID") = DBNull.Value
                l_datRow("ProjectConType") = "Hourly"
                l_datRow("ProjectConAmt") = 0
                l_datRow("ProjectConRetainer") = 0
                l_datRow("ProjectIRate") = 0
                l_datRow("ProjectIRateDays") = 0
                l_datRow("UseCustomInvNum") = 0
                l_datRow("ExpPartofContract") = 0
                l_datRow("METNoItemTax") = 0
                l_datRow("MSTNoItemTax") = 0
                l_datRow("RetainagePercent") = 0
                l_datRow("MaxRetainageAmt") = 0
                l_datRow("FixedFee") = 0
                l_datRow("BillSchedID") = DBNull.Value
                l_datRow("ProjectStartDate") = Date.Today
                l_datRow("ProjectStatus") = "Active"
                l_datRow("FSID") = DBNull.Value
                l_datRow("ProjectStartDate") = FormatDateTime(Now(), DateFormat.ShortDate)
                l_datRow("MainExpenseTax") = MainExpenseTax.Text
                l_datRow("MainServiceTax") = MainServiceTax.Text
                l_datRow("ProjectIRate") = CDbl(Session("ProjectIRate"))
                l_datRow("ProjectIRateDays") = Session("ProjectIRateDays")
                ' Checked boxes convert to -1 and unchecked to 0, the VB numeric form of True and
                ' False that other flag columns here also use, such as ShowACTSummary.
                l_datRow("Joint_Invoice") = CShort(chkJointInvoice.Checked)
                l_datRow("Email_Invoice") = CShort(chkEmailInvoice.Checked)
                l_datRow("ACRateSwitch") = 0
                l_datRow("Use_ACfromBudgetOnly") = 0
                l_datRow("Use_EmpfromBudgetOnly") = 0
                l_datRow("Use_ECfromBudgetOnly") = 0
                l_strLinkToInvoicesVal = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_LINK_TEATTACHMENTS", "", False, "", False)
                ' A blank setting becomes "0" so CShort does not fail on empty text; the same
                ' guard is repeated for the expense-log setting.
                If l_strLinkToInvoicesVal.Trim.Length = 0 Then l_strLinkToInvoicesVal = "0"
                l_intLinkTEToInvoicesVal = CShort(l_strLinkToInvoicesVal)
                l_strLinkToInvoicesVal = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMBILLREV_LINK_ELATTACHMENTS", "", False, "", False)
                If l_strLinkToInvoicesVal.Trim.Length = 0 Then l_strLinkToInvoicesVal = "0"
                l_intLinkELToInvoicesVal = CShort(l_strLinkToInvoicesVal)

                l_datRow("LinkTEToInvoices") = l_intLinkTEToInvoicesVal
                l_datRow("LinkELToInvoices") = l_intLinkELToInvoicesVal

                ' This setting replaces the 0 assigned to ExpPartofContract earlier in the branch.
                l_datRow("ExpPartofContract") = CInt(mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPROJECT_EXPENSE_PART_OF_CONTRACT", "0", False, "", False))

                l_strProjectClass = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_PROJECT_CLASS", "", False, "", False)
                If l_strProjectClass <> "" Then
                    ' Guid.Parse throws on text that is not a GUID; the Catch then logs it and no
                    ' project is inserted.
                    l_datRow("ClassID") = Guid.Parse(l_strProjectClass)
                Else
                    l_datRow("ClassID") = DBNull.Value
                End If

                ' The setting text goes through CBool and then CShort, so "0" gives 0 and "1" or
                ' "True" gives -1. The one value drives both the time and the expense evaluation
                ' flags.
                l_shtSkipTEEvalVal = CShort(CBool(mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False)))

                l_datRow("SkipTEEval") = l_shtSkipTEEvalVal
                l_datRow("SkipELEval") = l_shtSkipTEEvalVal
                l_datRow("UseProjectMemoOnInv") = 0
                l_datRow("AlwaysInBR") = 0
                l_datRow("NoTax") = CShort(chkTaxExempted.Checked)
                l_datRow("MSTNoItemTax") = CShort(ChckMstToExcludeSrvctax.Checked)
                l_datRow("METNoItemTax") = CShort(ChckMetToExcludeExpnstax.Checked)
                l_datRow("ProjectConSettlementPercent") = 0
                l_datRow("calc_TotLaborCostWOExtra") = 0
                l_datRow("calc_TotLaborCostExtra") = 0
                l_datRow("calc_TotalLaborCostAmt") = 0
                l_datRow("calc_TotalLaborBillAmtWOExtra") = 0
                l_datRow("calc_TotalExtraLaborBillAmt") = 0
                l_datRow("calc_TotalLaborBillAmt") = 0
                l_datRow("calc_TotNonReimbExpCost") = 0
                l_datRow("calc_TotReimbExpCost") = 0
                l_datRow("calc_TotalExpCostAmt") = 0
                l_datRow("ProjectCost") = 0
                l_datRow("calc_TotalExpBillAmt") = 0
                l_datRow("calc_TotalAmtBillable") = 0
                l_datRow("calc_TotalAmtBilled") = 0
                l_datRow("calc_TotalAmtPaid") = 0
                l_datRow("calc_TotalAmtOwed") = 0
                l_datRow("calc_RetainerPaid") = 0
                l_datRow("calc_Total_bHours") = 0
                l_datRow("calc_Total_aHours") = 0
                l_datRow("SendInvToContact") = 0
                l_datRow("ProjectServAmt") = 0
                l_datRow("ProjectExpAmt") = 0
                l_datRow("StopatCtrlHrs") = 0
                l_datRow("StopatCtrlExp") = 0
                l_datRow("IsPeachtreeProject") = 0

                ' Both auto-post settings are converted implicitly to Short, so non-numeric text
                ' throws and is logged by the Catch.
                l_strAutoAppTE = mdlGProc.gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_AUTOPOST", "0", False, "", False)
                l_strAutoAppEL = mdlGProc.gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False)

                l_datRow("AutoApproveTE") = l_strAutoAppTE
                l_datRow("AutoApproveEL") = l_strAutoAppEL

                l_datRow("StopatLimit") = 0
                l_datRow("SeparatePhaseInvoice") = 0
                l_datRow("ProjectBillSchedFreq") = 0
                l_datRow("TEMemoRequired") = 0
                l_datRow("ELMemoRequired") = 0
                l_datRow("ShowACTSummary") = -1
                l_datRow("ShowGST") = 0
                l_datRow("DefaultGroupID") = "ALL"
                ' FSID and FSExpID both take the selected value of cmbFSExp, and only when the
                ' selected item has text; otherwise FSID stays DBNull from above.
                If cmbFSExp.SelectedItem.Text <> "" Then
                    l_datRow("FSID") = cmbFSExp.SelectedValue
                End If
                If cmbFSExp.SelectedItem.Text <> "" Then
                    l_datRow("FSExpID") = cmbFSExp.SelectedValue
                End If
                l_datRow("ProjectBillSchedRecurrAmt") = 0
                l_datRow("PreventTEEL") = 0
                l_datRow("PreventEL") = 0
                l_datRow("ContractLaborAmount") = 0
                l_datRow("ContractExpAmount") = 0
                l_datRow("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                ' Appending "" turns a missing Session entry into an empty string, so both Nothing
                ' and "" store DBNull.
                If Session("Clie_TermID") & "" = "" Then
                    l_datRow("TermID") = DBNull.Value
                Else
                    l_datRow("TermID") = Session("Clie_TermID")
                End If

                l_datRow("CurrencyID") = Session("Clie_CurrencyID")
                ' MessageOnInvoice is left unset when the text box is blank.
                If txtMsgOnInvoice.Text.Trim <> "" Then
                    l_datRow("MessageOnInvoice") = txtMsgOnInvoice.Text.Trim
                End If
                l_datRow("ProjectControlOff") = 0

            End If
            ' The invoice, joint invoice, statement and manual invoice report files apply to both
            ' branches. A path typed on the page wins; otherwise the default from
            ' gf_GetDefaultInvoices for the matching kind is used, replacing anything copied from
            ' a source project.
            If txtInvFile.Text <> "" Then
                l_datRow("ProjectInvoiceFile") = txtInvFile.Text
            Else
                l_datRow("ProjectInvoiceFile") = mdlGProc.gf_GetDefaultInvoices("HOURLY", False)
            End If

            If txtJointFile.Text <> "" Then
                l_datRow("ProjectJointInvFile") = txtJointFile.Text
            Else
                l_datRow("ProjectJointInvFile") = mdlGProc.gf_GetDefaultInvoices("JOINT", False)
            End If
            If txtStatFile.Text <> "" Then
                l_datRow("ProjectStatementFile") = txtStatFile.Text
            Else
                l_datRow("ProjectStatementFile") = mdlGProc.gf_GetDefaultInvoices("HOURLY", True)
                ' The statement falls back to a fixed report path when no default is configured.
                If l_datRow("ProjectStatementFile") = "" Then
                    l_datRow("ProjectStatementFile") = "Billing\Statement(by project).rpt"
                End If
            End If
            If txtMIFile.Text <> "" Then
                l_datRow("ProjectMIFile") = txtMIFile.Text
            Else
                l_datRow("ProjectMIFile") = mdlGProc.gf_GetDefaultInvoices("MANUAL", False)
            End If
            ' Cleared again so both branches end with empty external link IDs.
            l_datRow("QBLinkID") = DBNull.Value
            l_datRow("PTLinkID") = DBNull.Value
            l_datRow("MYOBLinkID") = DBNull.Value
            ' Adding the row marks it Added, so Update sends one INSERT through the builder's
            ' command; an exception there skips the follow-up updates and the alert below.
            l_ds.Tables("DESTProject").Rows.Add(l_datRow)
            l_oleDaAddProj.Update(l_ds.Tables("DESTProject"))
            ' Runs only after the insert has completed, since an Update failure jumps straight to
            ' the Catch.
            Call fp_UpdateClientProjectData()


            ' Registers the new project ID in the group tables under the "Project" type, using the
            ' session's data provider.
            mdlGProc.gp_UpdateGroupTables(CType(Session("cnGlobal"), OleDbConnection), l_strNewProjID, "Project", Session("gs_DataProvider"), "")

            If l_shtIDChanged = -1 Then
                ' Each inserted value is encoded separately with fp_JsText, so the literal \n
                ' sequences stay line breaks inside the JavaScript string. Encoding the whole
                ' message again would escape them.
                l_strIDError = "While automatically adding a new  " & fp_JsText(Session("gs_Project_CusLabels_0")) & " for the " & fp_JsText(Session("Client_CustomLabel")) & ", System detected\n"
                l_strIDError += " that the Project ID you provided already exists. System has assigned a new\n"
                l_strIDError += " " & fp_JsText(Session("gs_Project_CusLabels_0")) & " ID " & fp_JsText(l_strNewProjID) & " to avoid duplicate IDs."
                Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & fp_JsText(Session("Client_CustomLabel")) & "','" & l_strIDError & "'); </script>")
            End If

        Catch ex As Exception
            ' Logs without rethrowing, so the user sees no error from this method.
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        Finally
            ' Disposes the dataset and the command builder whether or not the insert succeeded;
            ' l_oleCbAddProj is assigned before the Try, so it already refers to an object here.
            l_ds.Dispose()
            l_ds = Nothing
            l_strIDError = Nothing
            l_strSQL = Nothing
            l_intcnt = Nothing
            l_strNewProjID = Nothing
            l_strParentID = Nothing
            l_shtIDChanged = Nothing
            l_intCheckIDCnt = Nothing
            l_oleCbAddProj.Dispose()
            l_oleCbAddProj = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Converts any value to text, with Nothing becoming an empty string. It then escapes quotes,
    ''' backslashes and control characters so the text can sit inside a single-quoted JavaScript
    ''' string literal.
    ''' </summary>
    Private Shared Function fp_JsText(ByVal p_objValue As Object) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(p_objValue))
    End Function

End Class
