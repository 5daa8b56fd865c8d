' Sends or renders the invoices ticked in the gridIR review grid, one group at a time. The outer
' loop walks the keys of IsBatchInvoiceEligible_Client. For each key, the inner loop picks the
' ticked rows whose grouping value equals it; strOption decides whether that value is the client
' ID, client manager, project manager or typed invoice number. Each picked row's details come from
' the session DataTable dtIR; in EMAIL mode a recipient address and message body are built, then a
' report template and selection formula are chosen and passed to gp_PrintReport.
' gp_PrintReportNET_MultiInv closes each group, and may run once more at the end;
' fp_IsPathInFolder confines custom templates to one folder.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class InvReview
    Inherits BasePage
    ''' <summary>
    ''' skipEmailFlagCheck lets through rows whose EmailFlag is not -1. strOption chooses both how
    ''' grid rows are grouped and whose address receives the invoice. pToEmailOrToPDF is compared
    ''' with "EMAIL" and "PDF": with "PDF" only the grid's selected row is processed, and no
    ''' recipient or body is built.
    ''' </summary>
    Private Sub fp_SendBatchEmailInvoices(skipEmailFlagCheck As Boolean, Optional strOption As String = "Client", Optional pToEmailOrToPDF As String = "EMAIL")
        ' Void states for the STANDARD, CUSTOM and CUSTOM INVOICES branches. Each is set from the
        ' row's chkIsVoid box just before its branch reads it.
        Dim IsVoidSel As Boolean
        Dim IsVoidSelCustom As Boolean
        Dim IsVoidSelCustomInv As Boolean
        Dim lsToEmail As String
        ' lsReportLib holds the full template path given to gp_PrintReport in the STANDARD and
        ' CUSTOM branches; CUSTOM INVOICES passes lsRptTitle instead.
        Dim lsCrystalFileTemp As String = ""
        Dim lsReportLib As String = ""
        ' One selection-formula variable per contract type. Each branch fills the one it uses
        ' right before the report call, so no value is read from a previous row.
        Dim lsCrystalWhere1 As String
        Dim lsCrystalWhere2 As String
        Dim lsCrystalWhere3 As String
        Dim lsCrystalWhere4 As String
        Dim lsCrystalWhere5 As String
        Dim lsCrystalWhere6 As String
        Dim lsCrystalWhere7 As String
        Dim lsCrystalStatementWhere As String = ""
        ' Single-element prompt and value arrays that nothing here fills; they go unchanged,
        ' beside the literal 0 argument, into every gp_PrintReport call.
        Dim lsCrystalPrompts(0) As String
        Dim lsCrystalValues(0) As String
        ' One reader variable serves every lookup, so each use is closed before the next open.
        Dim lrReader As IDataReader = Nothing
        Dim lsSql As String = ""
        Dim lsBody As String = ""
        Dim lsClientID As String = ""
        Dim lsProjectID As String = ""
        Dim lsClientEmail As String = ""
        ' llInvNum holds the TransactionID from dtIR and is used only for the transaction lookup.
        ' lsInvoiceNo holds Inv#, the number every selection formula filters on.
        Dim llInvNum As String = ""
        Dim liIndex As Integer
        Dim llRow As Integer
        ' Rows of dtIR whose Row column matches the grid row's number; only the first one is read.
        Dim ldrRows() As DataRow
        Dim lsInvType As String = ""
        ' Recomputed for every processed row and passed to gp_PrintReport as the each-invoice
        ' attachment switch.
        Dim bEachInvoiceAttachment As Boolean
        Dim lbAttachInvtoSingle As Boolean
        ' Maps ls_REPORTS_* keys to report paths relative to Session InvoicesPath. It is filled on
        ' the first row that reaches the template step and is read from then on.
        Dim INV_REPT_SET As Hashtable

        Dim lsEmailFlag As String = ""
        Dim lsTransactionInvNum As String = ""
        Dim lsJointInvoiceFlag As String = ""
        Dim lsProjectConType As String = ""
        Dim lsCrystalFile As String = ""
        Dim isVoid As String = ""
        Dim IsCustom As String = ""

        ' lsRptTitle holds the resolved custom template path, and lsfilecontent the relative
        ' manual or finance charge void template.
        Dim lsCoName As String
        Dim lsRptTitle As String
        Dim lsInvoiceNo As String = ""
        Dim lsfilecontent As String

        ' These working strings are set once per call; later rows overwrite them field by field
        ' rather than clearing them.
        lsCrystalFileTemp = ""
        lsToEmail = ""
        lsInvoiceNo = ""

        lsCrystalWhere1 = ""
        lsCrystalWhere2 = ""
        lsClientID = ""
        lsProjectID = ""
        lsClientEmail = ""
        lsEmailFlag = ""
        lsJointInvoiceFlag = ""
        lsCrystalWhere3 = ""
        lsCrystalWhere4 = ""
        lsCrystalWhere5 = ""
        lsCrystalWhere6 = ""
        lsCrystalStatementWhere = ""
        lsCrystalWhere7 = ""
        isVoid = ""
        IsCustom = ""
        lbAttachInvtoSingle = False
        lsCrystalFile = ""


        ' The session connection feeds gf_GetSettings, while the SQL lookups below pass
        ' Session("cnGlobal") directly, which is the same object.
        Dim cnCurrent As OleDbConnection
        cnCurrent = Session("cnGlobal")
        ' A new table per call means report settings are read at most once per batch, and a
        ' changed setting takes effect on the next call.
        INV_REPT_SET = New Hashtable
        ' Reset to zero before any report is produced in this batch.
        Session("UniqueKeyInvoice") = 0

        ' Each key is one batch group. The value stored under the key becomes
        ' gbAttachInvtoSingleEmail when one of its rows matches, and gp_PrintReportNET_MultiInv
        ' gets the key once the group's rows are done.
        For Each key In IsBatchInvoiceEligible_Client.Keys
            ' The whole grid is scanned once per key, so a row is only processed under the key its
            ' grouping value equals.
            For llRow = 0 To gridIR.Items.Count - 1
                Dim strInvNumber As String = ""
                ' The grouping value built here must equal the current key exactly for the row to
                ' join the group; a row whose value matches no key is never processed.
                If (strOption = "Other") Then
                    ' Other groups by the text typed into the row's txtInvoiceNo box.
                    strInvNumber = CType(gridIR.Items(llRow).FindControl("txtInvoiceNo"), TextBox).Text
                ElseIf (strOption = "ClientManager") Then
                    ' GetClientManager is asked with the row's Client ID cell text. An empty
                    ' answer becomes the literal ClientManager, so all clients without a manager
                    ' share one group under that key.
                    strInvNumber = GetClientManager(gridIR.Items(llRow).Cells(mdlWebUI.gp_GetCellIndex(gridIR, "Client ID")).Text)
                    If (strInvNumber = "") Then
                        strInvNumber = "ClientManager"
                    End If
                ElseIf (strOption = "ProjectManager") Then
                    ' Project-manager grouping uses the ProjectManager cell text exactly as
                    ' displayed.
                    strInvNumber = gridIR.Items(llRow).Cells(mdlWebUI.gp_GetCellIndex(gridIR, "ProjectManager")).Text
                Else
                    ' Client, No Preview and any other option group by the Client ID cell.
                    strInvNumber = gridIR.Items(llRow).Cells(mdlWebUI.gp_GetCellIndex(gridIR, "Client ID")).Text
                End If

                ' Only ticked rows of the current group go on; unticked rows and rows of other
                ' groups are passed over in this pass of the scan.
                If (CType(gridIR.Items(llRow).Cells(1).FindControl("chkSelected"), CheckBox).Checked = True) AndAlso (strInvNumber = key) Then

                    If IsBatchInvoiceEligible_Client.Count > 0 Then
                        ' The group's stored value is copied into gbAttachInvtoSingleEmail on
                        ' every matching row. After the loops it therefore holds the value of the
                        ' last group that had a ticked row, and that value decides the final call
                        ' at the end.
                        gbAttachInvtoSingleEmail = IsBatchInvoiceEligible_Client.Item(CType(key, Object))
                    End If

                    ' In any mode other than PDF, every ticked row of the group is processed. In
                    ' PDF mode only the row equal to gridIR.SelectedIndex is processed: with
                    ' SelectedIndex 2, row 2 goes through, and rows 0, 1 and 3 are skipped even
                    ' when ticked.
                    If Not pToEmailOrToPDF = "PDF" OrElse gridIR.SelectedIndex = llRow Then
                        liIndex = gridIR.Items(llRow).ItemIndex
                        ' Cell 27 holds the row's number, which is matched against the Row column
                        ' of the session table dtIR. For cell text 12 the filter is Row=12; an
                        ' empty cell would give the incomplete filter Row=, which Select rejects.
                        ldrRows = CType(Session("dtIR"), DataTable).Select("Row=" & gridIR.Items(llRow).Cells(27).Text)
                        If ldrRows IsNot Nothing AndAlso ldrRows.Count > 0 Then
                            ' Appending an empty string turns DBNull columns into empty strings,
                            ' so the comparisons below always see text.
                            llInvNum = ldrRows(0)("TransactionID") & ""
                            lsJointInvoiceFlag = ldrRows(0)("TransactionJointInv") & ""
                            ' ProjectConType picks the template family below; a
                            ' TransactionJointInv of -1 later replaces it with JOINT.
                            lsProjectConType = ldrRows(0)("ProjectConType") & ""

                            ' In HOST mode a template text containing the [[CIOP]] marker forces
                            ' type CI, which becomes CUSTOM INVOICES. The row then prints the
                            ' template typed in the grid instead of following its stored InvType.
                            If Session("Mode") = "HOST" Then
                                If CType(gridIR.Items(llRow).FindControl("txtInvoiceTemplate"), TextBox).Text.Contains("[[CIOP]]") Then
                                    lsInvType = "CI"
                                Else
                                    lsInvType = ldrRows(0)("InvType") & ""
                                End If
                            Else
                                lsInvType = ldrRows(0)("InvType") & ""
                            End If

                            ' EmailFlag -1 marks a row as eligible for sending. IsManualInv and
                            ' IsLateFeeInvoice steer the void CUSTOM branch, and InvFile names the
                            ' template for non-void CUSTOM rows.
                            lsEmailFlag = ldrRows(0)("EmailFlag") & ""
                            lsInvoiceNo = ldrRows(0)("Inv#") & ""
                            isVoid = ldrRows(0)("IsManualInv") & ""
                            IsCustom = ldrRows(0)("IsLateFeeInvoice") & ""
                            lsCrystalFile = ldrRows(0)("InvFile") & ""
                            lsEmailFlag = ldrRows(0)("EmailFlag") & ""
                        End If
                        ' The recipient lookup runs only in EMAIL mode.
                        If pToEmailOrToPDF = "EMAIL" Then

                            ' Unless skipEmailFlagCheck is set, a row whose EmailFlag is not -1 is
                            ' dropped completely, with no address and no report. Continue For
                            ' moves on to the next grid row of the same group.
                            If Not skipEmailFlagCheck AndAlso (lsEmailFlag <> "-1") Then
                                Continue For
                            End If
                            ' Resolves the row's TransactionID to its client, project and
                            ' transaction invoice number. Single quotes are doubled so that the ID
                            ' stays inside the SQL literal.
                            lsSql = "SELECT TransactionTable.ClientID,TransactionTable.ProjectID, TransactionTable.TransactionInvNum FROM TransactionTable WHERE TransactionTable.TransactionID='" & llInvNum.Replace("'", "''") & "';"
                            lrReader = gf_ExecuteReader(lsSql, Session("cnGlobal"))
                            ' Cleared before the lookup, so a row with no transaction or no
                            ' address result sends with an empty address rather than the previous
                            ' row's.
                            lsToEmail = ""
                            ' Without a transaction row the recipient queries are skipped; the
                            ' body and report steps still run.
                            If (lrReader.Read) Then
                                ' The Finally closes the reader before lrReader is reopened for
                                ' the next query. A read error leaves the client, project and
                                ' number fields unchanged.
                                Try
                                    lsClientID = lrReader.Item("ClientID") & ""
                                    lsProjectID = lrReader.Item("ProjectID") & ""
                                    lsTransactionInvNum = lrReader.Item("TransactionInvNum") & ""
                                Catch ex As Exception
                                Finally
                                    mdlGProc.gp_CloseReader(lrReader)
                                End Try

                                ' Each option leaves in lsSql a query whose single column is named
                                ' ClientEmail, which the shared read after this Select expects.
                                Select Case strOption

                                    ' The project contact's address is used only when
                                    ' SendInvToContact is nonzero and CliConEmail is neither null
                                    ' nor empty. Every other path, including a project with no
                                    ' matching contact row, falls back to the client's
                                    ' ClientEmail. For example, SendInvToContact -1 with an empty
                                    ' CliConEmail gives the Client query.
                                    Case "Client", "No Preview"
                                        lsSql = "SELECT SendInvToContact,Project.CliConID,CliConEmail FROM Project INNER JOIN ClientContact "
                                        lsSql = lsSql & "ON Project.CliConID=ClientContact.CliConID WHERE Project.ProjectID='" & lsProjectID.Replace("'", "''") & "';"
                                        Try
                                            lrReader = gf_ExecuteReader(lsSql, Session("cnGlobal"))
                                            If (lrReader.Read) Then
                                                If lrReader.Item("SendInvToContact") <> 0 Then
                                                    If lrReader.Item("CliConEmail") IsNot DBNull.Value Then
                                                        If lrReader.Item("CliConEmail") <> "" Then
                                                            ' CliConEmail is aliased to ClientEmail so that the
                                                            ' common read below works unchanged.
                                                            lsSql = "SELECT CliConEmail AS ClientEmail FROM ClientContact WHERE CliConID='" & CStr(lrReader.Item("CliConID") & "").Replace("'", "''") & "'"
                                                        Else
                                                            lsSql = "SELECT ClientEmail FROM Client WHERE ClientID='" & lsClientID.Replace("'", "''") & "'"
                                                        End If
                                                    Else
                                                        lsSql = "SELECT ClientEmail FROM Client WHERE ClientID='" & lsClientID.Replace("'", "''") & "'"
                                                    End If
                                                Else
                                                    lsSql = "SELECT ClientEmail FROM Client WHERE ClientID='" & lsClientID.Replace("'", "''") & "'"
                                                End If
                                            Else
                                                lsSql = "SELECT ClientEmail FROM Client WHERE ClientID='" & lsClientID.Replace("'", "''") & "'"
                                            End If
                                        Catch ex As Exception
                                        Finally
                                            ' Closed here because the same variable is reopened
                                            ' for the address query straight after.
                                            mdlGProc.gp_CloseReader(lrReader)
                                        End Try

                                    ' The manager options take the email of the employee linked to
                                    ' the client or to the project. Both the spaced and the
                                    ' unspaced spelling of each option are accepted.
                                    Case "Client Manager", "ClientManager"
                                        lsSql = "SELECT Employee.EmpEmail as ClientEmail FROM Employee INNER JOIN Client ON Employee.EmployeeID = Client.EmployeeID"
                                        lsSql &= " WHERE ClientID='" & lsClientID.Replace("'", "''") & "'"
                                    Case "Project Manager", "ProjectManager"
                                        lsSql = "SELECT Employee.EmpEmail as ClientEmail FROM Employee INNER JOIN Project ON Employee.EmployeeID = Project.EmployeeID"
                                        lsSql &= " WHERE ProjectID='" & lsProjectID.Replace("'", "''") & "'"
                                    ' Other sends to nobody unless chkSWP is ticked and ViewState
                                    ' OtherFrom names Client Manager or Project Manager; in that
                                    ' case that employee's address is looked up. Otherwise
                                    ' lsToEmail ends up empty for this row.
                                    Case "Other"
                                        lsToEmail = ""
                                        lbAttachInvtoSingle = False
                                        If chkSWP.Checked Then
                                            If (Me.ViewState("OtherFrom") IsNot Nothing) Then
                                                Select Case (Me.ViewState("OtherFrom"))
                                                    Case "Client Manager"
                                                        lsSql = "SELECT Employee.EmpEmail as ClientEmail FROM Employee INNER JOIN Client ON Employee.EmployeeID = Client.EmployeeID"
                                                        lsSql &= " WHERE ClientID='" & lsClientID.Replace("'", "''") & "'"
                                                    Case "Project Manager"
                                                        lsSql = "SELECT Employee.EmpEmail as ClientEmail FROM Employee INNER JOIN Project ON Employee.EmployeeID = Project.EmployeeID"
                                                        lsSql &= " WHERE ProjectID='" & lsProjectID.Replace("'", "''") & "'"
                                                End Select
                                            End If
                                        End If
                                End Select

                                ' Runs the chosen query and takes ClientEmail from the first row
                                ' only. An exception while running or reading leaves lsToEmail
                                ' empty.
                                Try
                                    lrReader = gf_ExecuteReader(lsSql, Session("cnGlobal"))
                                    If (lrReader.Read) Then
                                        lsToEmail = lrReader.Item("ClientEmail") & ""
                                    End If
                                Catch ex As Exception
                                Finally
                                    mdlGProc.gp_CloseReader(lrReader)
                                End Try

                            End If
                        End If

                        ' The body is built even when no address was found. In PDF mode lsBody
                        ' keeps its initial empty value.
                        If pToEmailOrToPDF = "EMAIL" Then
                            ' Closes the shared reader again before the scalar project-name query
                            ' runs.
                            mdlGProc.gp_CloseReader(lrReader)

                            lsCoName = Session("gs_CoName")

                            ' The body is the address, two tabs, then the descriptive text. With
                            ' address ADDR, invoice 1001, company name Co and project P1, the
                            ' result is ADDR, tab, tab, " Invoice No. 1001 from Co for P1".
                            lsBody = lsToEmail & vbTab & vbTab
                            lsSql = "SELECT ProjectName FROM Project WHERE ProjectID='" & lsProjectID.Replace("'", "''") & "';"

                            ' The body quotes TransactionInvNum from the transaction table, while
                            ' the reports filter on Inv# from dtIR.
                            lsBody = lsBody & " Invoice No. " & lsTransactionInvNum & " from " & lsCoName & " for " & gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"))

                        End If

                        ' Each-invoice attachment mode is on for No Preview, or when chkSWP is
                        ' ticked, for every row processed in this call.
                        If strOption = "No Preview" OrElse chkSWP.Checked Then
                            bEachInvoiceAttachment = True
                        Else
                            bEachInvoiceAttachment = False
                        End If

                        ' A joint flag of -1 overrides the project's contract type. Joint rows
                        ' therefore use the joint templates in the STANDARD and void CUSTOM
                        ' branches, and the JOINT case in CUSTOM INVOICES.
                        If lsJointInvoiceFlag = "-1" Then

                            lsProjectConType = "JOINT"
                        End If
                        ' An empty type defaults to STANDARD, and CI, including the HOST-mode
                        ' marker case, becomes CUSTOM INVOICES. Any other value that is not
                        ' STANDARD, CUSTOM or CUSTOM INVOICES after upper-casing matches no case
                        ' below, so that row produces no report.
                        If Trim(UCase(lsInvType)) = "" Then
                            lsInvType = "STANDARD"
                        End If
                        If Trim(UCase(lsInvType)) = "CI" Then
                            lsInvType = "CUSTOM INVOICES"
                        End If
                        ' Each entry pairs a setting name with a fallback report path, relative to
                        ' Session InvoicesPath.
                        If (INV_REPT_SET.Count = 0) Then
                            'get the report files
                            INV_REPT_SET.Add("ls_REPORTS_FIXEDINV", gf_GetSettings(cnCurrent, "REPORTS_FIXEDINV", "Fixed Invoices\Fixed Invoice.rpc", False, "", False))
                            ' The hourly-style entries, as well as the joint and cost-plus ones,
                            ' all fall back to the same hourly invoice template.
                            INV_REPT_SET.Add("ls_REPORTS_HOURLYINV", gf_GetSettings(cnCurrent, "REPORTS_HOURLYINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_HNTEINV", gf_GetSettings(cnCurrent, "REPORTS_HNTEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_MARKETINGINV", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_OVERHEADINV", gf_GetSettings(cnCurrent, "REPORTS_OVERHEADINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_PERCENTAGEINV", gf_GetSettings(cnCurrent, "REPORTS_PERCENTAGEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_RECURRINGINV", gf_GetSettings(cnCurrent, "REPORTS_RECURRINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_RNTEINV", gf_GetSettings(cnCurrent, "REPORTS_RNTEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            'Manual Void
                            INV_REPT_SET.Add("ls_REPORTS_MANUALINV", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_JOINTINV", gf_GetSettings(cnCurrent, "REPORTS_JOINTINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_COSTPLUSINV", gf_GetSettings(cnCurrent, "REPORTS_COSTPLUSINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_FIXEDST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_HOURLYST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_HNTEST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_MARKETINGST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_OVERHEADST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_PERCENTAGEST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_RECURRINGST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_RNTEST", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

                            ' The manual statement entry falls back to a statement report under
                            ' Billing, unlike the invoice templates around it.
                            INV_REPT_SET.Add("ls_REPORTS_MANUALST", gf_GetSettings(cnCurrent, "REPORTS_MANUALST", "Billing\Statement(by project).rpt", False, "", False))
                            INV_REPT_SET.Add("ls_REPORTS_RETAINERINVOICE", gf_GetSettings(cnCurrent, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False)) 'v3.0.7
                        End If
                        'RO-775 - Changes for custom invoice
                        Select Case UCase(lsInvType)

                            'case standard
                            Case "STANDARD"
                                ' For STANDARD rows the grid's chkIsVoid box, not the data row,
                                ' decides between the live invoice and its archived void copy.
                                If CType(gridIR.Items(llRow).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                                    IsVoidSel = True
                                Else
                                    IsVoidSel = False
                                End If

                                ' The contract type picks the template. Non-void rows use the
                                ' configured template and select from TransactionTable. Void rows
                                ' use a fixed void template under InvoicesPath and select from
                                ' TransactionArchive. Both variants filter on the invoice number
                                ' and on unpaid rows, meaning a null PayID.
                                Select Case lsProjectConType.ToUpper
                                    Case "JOINT"
                                        If Not IsVoidSel Then
                                            ' For invoice 1001 the formula reads
                                            ' {TransactionTable.TransactionInvNum} = '1001' AND
                                            ' (isNull({TransactionTable.PayID})).
                                            lsCrystalWhere1 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_JOINTINV")
                                            ' Every call passes the mode, template path, formula,
                                            ' the shared prompt arrays, body, attachment mode and
                                            ' invoice number; only the template and formula change
                                            ' between branches.
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            ' Void formulas filter the archive table on the same
                                            ' invoice number and null PayID.
                                            lsCrystalWhere1 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            ' Joint voids have their own template under Joint
                                            ' Invoices.
                                            lsReportLib = Session("InvoicesPath") & "\Joint Invoices\" & "Joint Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "HOURLY"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere2 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_HOURLYINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere2 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            ' Hourly, hourly not to exceed, marketing, overhead,
                                            ' percentage and both recurring types all share the
                                            ' hourly void template.
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "HOURLY NOT TO EXCEED"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere7 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_HNTEINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere7, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere7 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere7, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "MARKETING"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere3 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_MARKETINGINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere3, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere3 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere3, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "OVERHEAD"
                                        If Not IsVoidSel Then
                                            lsCrystalStatementWhere = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_OVERHEADINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalStatementWhere, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalStatementWhere = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalStatementWhere, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "PERCENTAGE"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere4 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_PERCENTAGEINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere4, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere4 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere4, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "RECURRING"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere5 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_RECURRINGINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere5, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere5 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere5, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "RECURRING WITH CAP"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere6 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            ' Recurring with cap reads the RNTEINV setting.
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_RNTEINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere6, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere6 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere6, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    ' Both cost-plus contract types share the cost-plus invoice
                                    ' template and the cost-plus void template.
                                    Case "COST + PERCENTAGE", "COST + FIXED FEE"
                                        If Not IsVoidSel Then
                                            lsCrystalWhere2 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_COSTPLUSINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere2 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Cost Plus Invoices\" & "Cost Plus Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    ' Any other contract type, an empty one included, falls to the
                                    ' fixed invoice templates.
                                    Case Else
                                        If Not IsVoidSel Then
                                            lsCrystalWhere1 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            ' The stored setting is appended after InvoicesPath
                                            ' and a backslash. The fallback Fixed Invoices\Fixed
                                            ' Invoice.rpc thus becomes InvoicesPath\Fixed
                                            ' Invoices\Fixed Invoice.rpc.
                                            lsReportLib = Session("InvoicesPath") & "\" & INV_REPT_SET.Item("ls_REPORTS_FIXEDINV")
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")

                                        Else
                                            lsCrystalWhere1 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            lsReportLib = Session("InvoicesPath") & "\Fixed Invoices\" & "Fixed Void Invoice.rpc"
                                            gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If

                                End Select
                                'Below for only Custom Invoices
                            Case "CUSTOM"
                                ' For CUSTOM rows, a non-void row prints the template named in its
                                ' InvFile column. A void row prints a void template chosen by
                                ' IsManualInv, IsLateFeeInvoice and the contract type.
                                If CType(gridIR.Items(llRow).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                                    IsVoidSelCustom = True
                                Else
                                    IsVoidSelCustom = False
                                End If
                                If Not IsVoidSelCustom Then
                                    ' InvFile is trimmed and joined to InvoicesPath. An empty
                                    ' InvFile leaves just InvoicesPath and a backslash as the
                                    ' report path.
                                    lsCrystalFileTemp = Trim(lsCrystalFile)
                                    lsCrystalWhere6 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                    lsReportLib = Session("InvoicesPath") & "\" & Trim(lsCrystalFileTemp)

                                    gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere6, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                Else 'Else Void Invoices
                                    ' IsManualInv -1 selects the manual void templates.
                                    ' IsLateFeeInvoice 0 gives the manual void invoice; any other
                                    ' value, empty included, gives the finance charge void
                                    ' invoice.
                                    If isVoid = "-1" Then
                                        lsCrystalWhere5 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                        If IsCustom = "0" Then
                                            'Manual Void Invoice
                                            lsfilecontent = "Manual Invoices\Manual Void Invoice.rpc"
                                        Else
                                            'Finance Charge Void Invoice
                                            lsfilecontent = "Manual Invoices\Finance Charge Void Invoice.rpc"
                                        End If
                                        ' Both manual void templates are filtered on the archive
                                        ' table by invoice number and null PayID.
                                        lsReportLib = Session("InvoicesPath") & "\" & lsfilecontent
                                        gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere5, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                    Else
                                        ' Non-manual custom voids use the same void template as a
                                        ' STANDARD void of each contract type.
                                        Select Case lsProjectConType.ToUpper
                                            Case "JOINT"
                                                lsCrystalWhere1 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Joint Invoices\" & "Joint Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "HOURLY"
                                                lsCrystalWhere2 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "HOURLY NOT TO EXCEED"
                                                lsCrystalWhere7 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere7, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "MARKETING"
                                                lsCrystalWhere3 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere3, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "OVERHEAD"
                                                lsCrystalStatementWhere = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalStatementWhere, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "PERCENTAGE"
                                                lsCrystalWhere4 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere4, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "RECURRING"
                                                lsCrystalWhere5 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere5, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "RECURRING WITH CAP"
                                                lsCrystalWhere6 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Hourly Invoices\" & "Hourly Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere6, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case "COST + PERCENTAGE", "COST + FIXED FEE"
                                                lsCrystalWhere2 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Cost Plus Invoices\" & "Cost Plus Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                            Case Else
                                                lsCrystalWhere1 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                                lsReportLib = Session("InvoicesPath") & "\Fixed Invoices\" & "Fixed Void Invoice.rpc"
                                                gp_PrintReport(pToEmailOrToPDF, lsReportLib, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End Select
                                    End If ' End If for Void Invoices

                                End If ' End If for Void Invoices

                            Case "CUSTOM INVOICES"
                                ' CUSTOM INVOICES rows print the template typed in the grid row
                                ' for every contract type. The contract type and the void box
                                ' change only which table the formula reads.
                                If CType(gridIR.Items(llRow).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                                    IsVoidSelCustomInv = True
                                Else
                                    IsVoidSelCustomInv = False
                                End If
                                ' The base folder is the custom invoices root, then a Custom
                                ' Invoices folder, then the session DBID. For example, base
                                ' C:\R\Custom Invoices\7 and text [[CIOP]]\inv.rpt give
                                ' C:\R\Custom Invoices\7\inv.rpt.
                                Dim lsCustomInvBase As String = Session("gs_CustomInvoicesPath") & "\" & "Custom Invoices\" & Session("DBID")
                                lsRptTitle = CType(gridIR.Items(llRow).FindControl("txtInvoiceTemplate"), TextBox).Text.Replace("[[CIOP]]", lsCustomInvBase)
                                ' A template that resolves outside the base folder skips the row
                                ' with no report. For example, [[CIOP]]\..\8\inv.rpt resolves to
                                ' the Custom Invoices\8 folder and is rejected, as is a text
                                ' without the marker that points somewhere else.
                                If Not fp_IsPathInFolder(lsRptTitle, lsCustomInvBase) Then
                                    Continue For
                                End If
                                'case custom invoices
                                Select Case lsProjectConType.ToUpper
                                    ' The cases differ only in which formula variable they fill.
                                    ' The void branch reads TransactionArchive instead of
                                    ' TransactionTable, and the template stays lsRptTitle.
                                    Case "JOINT"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere1 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere1 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "HOURLY"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere2 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere2 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "HOURLY NOT TO EXCEED"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere7 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere7, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere7 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere7, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "MARKETING"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere3 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere3, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere3 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere3, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "OVERHEAD"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalStatementWhere = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"

                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalStatementWhere, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalStatementWhere = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalStatementWhere, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")

                                        End If
                                    Case "PERCENTAGE"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere4 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere4, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere4 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere4, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "RECURRING"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere5 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere5, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere5 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere5, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "RECURRING WITH CAP"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere6 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere6, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere6 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere6, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case "COST + PERCENTAGE", "COST + FIXED FEE"
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere2 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere2 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere2, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                    Case Else
                                        If Not IsVoidSelCustomInv Then
                                            lsCrystalWhere1 = "{TransactionTable.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionTable.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        Else
                                            lsCrystalWhere1 = "{TransactionArchive.TransactionInvNum} = '" + lsInvoiceNo + "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, lsRptTitle, lsCrystalWhere1, 0, lsCrystalPrompts, lsCrystalValues, lsBody, False, "", False, Nothing, bEachInvoiceAttachment, False, "", lsInvoiceNo, "")
                                        End If
                                End Select

                        End Select
                    End If
                End If
            Next
            ' Called once per key after the grid scan, with the key, False and the chkSWP state,
            ' even when no row of that group was processed.
            gp_PrintReportNET_MultiInv(key, False, chkSWP.Checked)
        Next key


        ' After all groups, a final call with an empty key and True runs when the last recorded
        ' gbAttachInvtoSingleEmail is set or the session marks batch processing, except under No
        ' Preview.
        If (gbAttachInvtoSingleEmail Or Session("BatchInvoiceProcessing") = True) AndAlso Not strOption = "No Preview" Then
            ' Both flags are cleared and fp_resetMultipleInvEmail runs before the final call, so
            ' that call finds them already reset.
            Session("BatchInvoiceProcessing") = False
            gbAttachInvtoSingleEmail = False
            fp_resetMultipleInvEmail()
            gp_PrintReportNET_MultiInv("", True, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when pPath, once fully resolved, lies inside pBase. It is used to keep
    ''' custom invoice templates under the database's own custom folder.
    ''' </summary>
    Private Shared Function fp_IsPathInFolder(ByVal pPath As String, ByVal pBase As String) As Boolean
        Try
            ' GetFullPath folds any . and .. segments. The base loses its trailing slashes and
            ' gains exactly one separator, so C:\R\7 accepts C:\R\7\a.rpt but not C:\R\70\a.rpt.
            Dim lsBase As String = System.IO.Path.GetFullPath(pBase).TrimEnd("\"c, "/"c) & System.IO.Path.DirectorySeparatorChar
            ' The candidate is resolved the same way, so a relative or dotted path is judged by
            ' where it really points.
            Dim lsFull As String = System.IO.Path.GetFullPath(pPath)
            ' Ordinal, case-insensitive prefix match, so a path that differs from the base only in
            ' letter case still counts as inside.
            Return lsFull.StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any exception during resolution, such as an empty or malformed path, counts as
            ' outside the folder.
            Return False
        End Try
    End Function


End Class
