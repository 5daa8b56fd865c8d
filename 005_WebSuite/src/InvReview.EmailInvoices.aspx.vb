' Turns the invoices ticked in the review grid into rendered reports, which are either passed on
' for emailing or exported as a PDF. One large routine walks the grid rows and reads each
' invoice's hidden fields from the session table behind the grid. When emailing, it looks up a
' recipient address in the database and builds a subject line. It then picks a report template by
' invoice type, contract type and void state, and hands gp_PrintReport a record-selection formula
' for that invoice number. Templates typed into the grid must pass the path check against the
' database's custom invoices folder before they are used. When several invoices share one email, a
' module flag set before the loop leads to one closing call to gp_PrintReportNET_MultiInv.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.Mail
Imports System.Drawing
Imports BQTimeLock2017Netx64
Imports BQTimeLock2017Netx64.TimeLockWebRefLive
Imports System.Web.UI.WebControls
Imports OutlookAddIns3

#End Region

Partial Public Class InvReview
    Inherits BasePage

#Region "EmailInvoices and Create PDF"

    ''' <summary>
    ''' Handles each ticked grid row when emailing, but only the grid's selected row when making a
    ''' PDF. skipEmailFlagCheck lets rows through whose EmailFlag is not set. strOption chooses the
    ''' recipient: Client, No Preview, Client Manager, Project Manager or Other. pToEmailOrToPDF is
    ''' compared against the literal texts EMAIL and PDF. Nothing is returned. All output goes
    ''' through gp_PrintReport, which gets the same larrRptPath and larrRptName arrays on every
    ''' call, plus the subject, the multi-invoice switch and the invoice number.
    ''' </summary>
    Private Sub fp_EmailInvoices_OrCreatePDF(ByVal skipEmailFlagCheck As Boolean, Optional ByVal strOption As String = "Client", Optional ByVal pToEmailOrToPDF As String = "EMAIL")
        Dim lblnMultiInvoiceOption As Boolean
        Dim lblnIsVoid As Boolean
        Dim lblnIsCustomVoid As Boolean
        Dim lblnIsCIInvVoid As Boolean
        Dim lrsInvoice As IDataReader
        Dim lhtblSettings As Hashtable
        Dim larrSelectedItems() As DataRow
        Dim lintRowIndex As Integer
        Dim lintItemIndex As Integer
        Dim lintSelected As Integer
        Dim lstrClientID, lstrCICode, lstrToAddress, lstrEmailFlag, lstrSubject, lstrRptFileToPrint As String
        Dim lstrfilterFX As String = ""
        Dim lstrfilterHNTE As String
        Dim lstrfilter As String = ""
        Dim lstrJointFileToPrint As String = ""
        lstrfilterHNTE = ""
        Dim lstrfilterMKT, lstrfilterOH As String
        Dim lstrfilterPR As String = ""
        Dim lstrfilterRR As String = ""
        Dim lstrfilterRNTE As String = ""
        lstrfilterMKT = ""
        lstrfilterOH = ""
        lstrRptFileToPrint = ""
        lstrCICode = ""
        Dim larrRptPath() As String
        Dim larrRptName() As String
        Dim lstrInvNo As String
        Dim lstrTransInvNo As String
        Dim lstrISLateFeeInv As String
        Dim lstrIsManualInv As String
        Dim lstrIncomingProjectConType As String
        Dim lstrProjectID As String
        Dim lstrFileName As String
        Dim lstrIncomingInvType As String
        Dim lstrTransactionID As String
        Dim lstrJointTransID As String
        Dim lstrCompanyName As String
        Dim lstrManualFileToPrint As String
        Dim lstrCgPath As String
        Dim cnTStar As OleDbConnection
        Dim lstrSQL As String = ""
        lstrToAddress = ""
        lstrSubject = ""
        larrRptPath = New String(0) {}
        larrRptName = New String(0) {}
        lstrClientID = ""
        lstrProjectID = ""
        lstrTransInvNo = ""
        lstrTransactionID = ""
        lstrJointTransID = ""
        lstrIncomingProjectConType = ""
        lstrIncomingInvType = ""
        lstrEmailFlag = ""
        lstrInvNo = ""
        lstrIsManualInv = ""
        lstrISLateFeeInv = ""
        lstrFileName = ""
        lblnMultiInvoiceOption = False

        ' The count of ticked rows is checked against the limits below before any session value or
        ' module flag is changed.
        lintSelected = fp_getGridSelectedItemsCount()

        ' With nothing ticked, the routine alerts and stops. More than ten ticked rows, for
        ' example 11, are refused as a whole rather than trimmed to ten, so that click prints no
        ' invoice at all.
        If lintSelected = 0 Then
            Alert.Show("Please select atleast one invoice record.", "", False, "", Me.Page.Title)
            Exit Sub
        ElseIf lintSelected > 10 Then
            Alert.Show("You can email only 10 invoices at a time.", "", False, "", Me.Page.Title)
            Exit Sub
        End If

        lrsInvoice = Nothing
        ' The global connection kept in the session is used here only for reading settings. The
        ' queries further down cast the same session entry again.
        cnTStar = Session("cnGlobal")
        lhtblSettings = New Hashtable
        ' Every run starts with the session value UniqueKeyInvoice at 0.
        Session("UniqueKeyInvoice") = 0

        ' Single-email mode needs three things: a count above one in the hidden selection field,
        ' the attach-multiple hidden field reading as true, and any option other than No Preview.
        ' For example, 3 selected with attach on and option Client gives True. The same with No
        ' Preview gives False, so each invoice is handled on its own. gs_EmailstrOption is written
        ' only when the mode is on.
        If Integer.Parse(hdnMultipleSelected.Value) > 1 AndAlso CBool(hdnAttachMultiple.Value) AndAlso (strOption <> "No Preview") Then
            mdlGProc.gbAttachInvtoSingleEmail = True
            mdlGProc.gs_EmailstrOption = strOption
        Else
            ' Both branches set the shared module flag, so a value left over from an earlier run
            ' never carries into this one.
            mdlGProc.gbAttachInvtoSingleEmail = False
        End If

        ' Rows are walked in grid order. Work is done only for rows whose chkSelected box, found
        ' in the cell at index 1, is ticked.
        For lintItemIndex = 0 To gridIR.Items.Count - 1

            If DirectCast(gridIR.Items(lintItemIndex).Cells(1).FindControl("chkSelected"), CheckBox).Checked = True Then
                ' In PDF mode a ticked row is used only if it is also the grid's SelectedIndex,
                ' and the Export step then ends the loop. So each call makes at most one PDF. Any
                ' mode other than PDF processes every ticked row.
                If pToEmailOrToPDF <> "PDF" OrElse gridIR.SelectedIndex = lintItemIndex Then

                    lintRowIndex = gridIR.Items(lintItemIndex).ItemIndex

                    ' The text of the cell at index 27 is matched against the Row column of the
                    ' session DataTable dtIR, which holds the hidden invoice fields read below.
                    ' Select returns an empty array when no row matches, so the count test guards
                    ' the read of element 0.
                    larrSelectedItems = CType(Session("dtIR"), DataTable).Select("Row=" & gridIR.Items(lintItemIndex).Cells(27).Text)
                    If larrSelectedItems IsNot Nothing Then
                        If larrSelectedItems.Count > 0 Then
                            ' Appending an empty string turns DBNull fields into empty strings, so
                            ' the text comparisons further on never meet DBNull.
                            lstrTransactionID = larrSelectedItems(0)("TransactionID") & ""
                            lstrJointTransID = larrSelectedItems(0)("TransactionJointInv") & ""
                            lstrIncomingProjectConType = larrSelectedItems(0)("ProjectConType") & ""
                            ' In HOST mode, a template text containing the [[CIOP]] placeholder
                            ' overrides the stored InvType with CI. CI is later renamed to CUSTOM
                            ' INVOICES, which sends the row to the grid-template branch.
                            If Session("Mode") = "HOST" AndAlso CType(gridIR.Items(lintItemIndex).FindControl("txtInvoiceTemplate"), TextBox).Text.Contains("[[CIOP]]") Then
                                lstrIncomingInvType = "CI"
                            Else
                                lstrIncomingInvType = larrSelectedItems(0)("InvType") & ""
                            End If
                            lstrEmailFlag = larrSelectedItems(0)("EmailFlag") & ""
                            lstrInvNo = larrSelectedItems(0)("Inv#") & ""
                            lstrIsManualInv = larrSelectedItems(0)("IsManualInv") & ""
                            lstrISLateFeeInv = larrSelectedItems(0)("IsLateFeeInvoice") & ""
                            lstrFileName = larrSelectedItems(0)("InvFile") & ""
                            lstrEmailFlag = larrSelectedItems(0)("EmailFlag") & ""

                        End If
                    End If

                    ' Client ID comes from the visible grid cell whose index gp_GetCellIndex
                    ' returns for the column name Client ID, not from dtIR.
                    lstrClientID = gridIR.Items(lintItemIndex).Cells(mdlWebUI.gp_GetCellIndex(gridIR, "Client ID")).Text
                    ' Only EMAIL runs the recipient lookup. A PDF row skips it and keeps an empty
                    ' subject, since the subject starts out empty and this call handles just one
                    ' PDF row.
                    If pToEmailOrToPDF = "EMAIL" Then
                        If skipEmailFlagCheck = False Then
                            ' Unless the caller skips the check, only rows whose EmailFlag reads
                            ' exactly -1 are emailed. A flag of 0 or an empty flag jumps to
                            ' Export, so that row produces no report at all.
                            If lstrEmailFlag <> "-1" Then
                                GoTo Export
                            End If
                        End If
                        ' Single quotes in TransactionID are doubled so the value stays one SQL
                        ' literal. The query supplies the project, used for the recipient and
                        ' project name, and the transaction invoice number used in the subject.
                        lstrSQL = "SELECT TransactionTable.ClientID,TransactionTable.ProjectID, " & _
                             "TransactionTable.TransactionInvNum " & _
                             "FROM TransactionTable WHERE TransactionTable.TransactionID='" & lstrTransactionID.Replace("'", "''") & "';"

                        lrsInvoice = gf_ExecuteReader(lstrSQL, CType(Session("cnGlobal"), OleDbConnection))
                        lstrToAddress = ""
                        ' When no transaction row comes back, the recipient lookups are skipped
                        ' and the address stays empty. The reader left open on that path is closed
                        ' after LastThen.
                        If lrsInvoice.Read Then
                            Try
                                lstrProjectID = lrsInvoice("ProjectID") & ""
                                lstrTransInvNo = lrsInvoice("TransactionInvNum") & ""
                            Catch exSQL As Exception
                            Finally
                                ' Closing in Finally releases the reader before the next query on
                                ' the same connection, even when a field read throws. Read errors
                                ' are swallowed and leave the earlier values in place.
                                gp_CloseReader(lrsInvoice)
                            End Try

                            'Send the email to the related contact on invoice level
                            Select Case strOption
                                ' Client and No Preview mail the project's contact only when the
                                ' project opts in. That means SendInvToContact is non-zero and
                                ' CliConEmail is non-empty; otherwise the client's own ClientEmail
                                ' is used. For example, SendInvToContact 0 with a contact email
                                ' present still mails the client. This branch only builds the
                                ' query, which runs after the Select Case.
                                Case "Client", "No Preview"
                                    lstrSQL = "SELECT SendInvToContact,Project.CliConID,CliConEmail FROM Project INNER JOIN ClientContact "
                                    lstrSQL &= "ON Project.CliConID=ClientContact.CliConID WHERE Project.ProjectID='" & lstrProjectID.Replace("'", "''") & "';"

                                    Try
                                        lrsInvoice = gf_ExecuteReader(lstrSQL, CType(Session("cnGlobal"), OleDbConnection))
                                        If lrsInvoice.Read Then
                                            ' The DBNull test comes before the empty-string
                                            ' comparison, and AndAlso stops at the first false
                                            ' test, so a null email never reaches the comparison
                                            ' with empty text.
                                            If lrsInvoice("SendInvToContact") <> 0 AndAlso lrsInvoice("CliConEmail") IsNot DBNull.Value AndAlso lrsInvoice("CliConEmail") <> "" Then
                                                lstrSQL = "SELECT CliConEmail AS ClientEmail FROM ClientContact WHERE CliConID='" & CStr(lrsInvoice("CliConID") & "").Replace("'", "''") & "'"
                                            Else
                                                lstrSQL = "SELECT ClientEmail FROM Client WHERE ClientID='" & lstrClientID.Replace("'", "''") & "'"
                                            End If
                                        Else
                                            ' A project with no matching contact row also falls
                                            ' back to the client's email.
                                            lstrSQL = "SELECT ClientEmail FROM Client WHERE ClientID='" & lstrClientID.Replace("'", "''") & "'"
                                        End If
                                    Catch exSQL As Exception
                                    Finally
                                        gp_CloseReader(lrsInvoice)
                                    End Try
                                ' Both manager options select the employee email under the alias
                                ' ClientEmail, so the shared read after the Select Case works for
                                ' every option.
                                Case "Client Manager"
                                    lstrSQL = "SELECT Employee.EmpEmail as ClientEmail FROM Employee INNER JOIN Client ON Employee.EmployeeID = Client.EmployeeID"
                                    lstrSQL &= " WHERE ClientID='"
                                    lstrSQL &= lstrClientID.Replace("'", "''")
                                    lstrSQL &= "'"
                                Case "Project Manager"
                                    lstrSQL = "SELECT Employee.EmpEmail as ClientEmail FROM Employee INNER JOIN Project ON Employee.EmployeeID = Project.EmployeeID"
                                    lstrSQL &= " WHERE ProjectID='"
                                    lstrSQL &= lstrProjectID.Replace("'", "''")
                                    lstrSQL &= "'"
                                ' Other leaves the address blank and jumps past the lookup to
                                ' LastThen. The subject then begins with the two tabs and no
                                ' address.
                                Case "Other"
                                    lstrToAddress = ""
                                    lblnMultiInvoiceOption = False
                                    GoTo LastThen
                            End Select

                            Try
                                ' Runs whichever query the option built and takes ClientEmail from
                                ' the first row. If there is no row or the query fails, the
                                ' address stays empty.
                                lrsInvoice = gf_ExecuteReader(lstrSQL, CType(Session("cnGlobal"), OleDbConnection))
                                If lrsInvoice.Read Then
                                    lstrToAddress = lrsInvoice("ClientEmail") & ""

                                End If
                            Catch exSQL As Exception
                            Finally
                                gp_CloseReader(lrsInvoice)
                            End Try
                        End If

                    End If

' Both the email path and the Other jump arrive here, so subject building happens once, whether or
' not an address was found.
LastThen:
                    If pToEmailOrToPDF = "EMAIL" Then
                        ' Closing again covers the path where the transaction query returned no
                        ' row, so its reader was never closed inside the Try blocks above.
                        gp_CloseReader(lrsInvoice)
                        lstrCompanyName = Session("gs_CoName")

                        'a horizontal tab separates the To address from the subject
                        lstrSubject = lstrToAddress & vbTab & vbTab
                        lstrSQL = "SELECT ProjectName FROM Project WHERE ProjectID='" & lstrProjectID.Replace("'", "''") & "';"
                        ' The project name comes from a scalar query on Project. For example,
                        ' address T, transaction number 1001, company C and project P give T, two
                        ' tabs, then " Invoice No. 1001 from C for P". The address travels inside
                        ' the subject argument to gp_PrintReport. The subject uses
                        ' TransactionInvNum, while the report filters use the grid row's Inv#
                        ' value.
                        lstrSubject = lstrSubject & " Invoice No. " & lstrTransInvNo & " from " & lstrCompanyName & " for " & gf_ExecuteQueryScalar(lstrSQL, CType(Session("cnGlobal"), OleDbConnection))
                    End If



                    ' No Preview or a ticked chkSWP box sets the multi-invoice argument that every
                    ' gp_PrintReport call for this row receives. Otherwise that argument is False.
                    If strOption = "No Preview" OrElse chkSWP.Checked = True Then
                        lblnMultiInvoiceOption = True
                    Else
                        lblnMultiInvoiceOption = False
                    End If


                    ' A transaction whose TransactionJointInv reads -1 is printed with the joint
                    ' templates, whatever its project contract type.
                    If lstrJointTransID = "-1" Then
                        lstrIncomingProjectConType = "JOINT"
                    End If
                    ' Trim and UCase make both tests ignore case and outer spaces. An empty
                    ' InvType becomes STANDARD, and CI becomes CUSTOM INVOICES, so each matches a
                    ' Case label below.
                    If Trim(UCase(lstrIncomingInvType)) = "" Then
                        lstrIncomingInvType = "STANDARD"
                    End If
                    If Trim(UCase(lstrIncomingInvType)) = "CI" Then
                        lstrIncomingInvType = "CUSTOM INVOICES"
                    End If

                    ' Settings are fetched only for the first row that gets this far in a call,
                    ' then reused for the rest of the batch. Each entry is the stored value for
                    ' its key, or the given default, a path that is appended to the session
                    ' InvoicesPath.
                    If lhtblSettings.Count = 0 Then

                        lhtblSettings.Add("ls_REPORTS_FIXEDINV", gf_GetSettings(cnTStar, "REPORTS_FIXEDINV", "Fixed Invoices\Fixed Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_HOURLYINV", gf_GetSettings(cnTStar, "REPORTS_HOURLYINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_HNTEINV", gf_GetSettings(cnTStar, "REPORTS_HNTEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_MARKETINGINV", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_OVERHEADINV", gf_GetSettings(cnTStar, "REPORTS_OVERHEADINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_PERCENTAGEINV", gf_GetSettings(cnTStar, "REPORTS_PERCENTAGEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_RECURRINGINV", gf_GetSettings(cnTStar, "REPORTS_RECURRINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_RNTEINV", gf_GetSettings(cnTStar, "REPORTS_RNTEINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

                        lhtblSettings.Add("ls_REPORTS_MANUALINV", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_JOINTINV", gf_GetSettings(cnTStar, "REPORTS_JOINTINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_COSTPLUSINV", gf_GetSettings(cnTStar, "REPORTS_COSTPLUSINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_FIXEDST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_HOURLYST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_HNTEST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_MARKETINGST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_OVERHEADST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_PERCENTAGEST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_RECURRINGST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_RNTEST", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))

                        ' The manual statement default is a .rpt report under Billing, not a .rpc
                        ' invoice template like the others.
                        lhtblSettings.Add("ls_REPORTS_MANUALST", gf_GetSettings(cnTStar, "REPORTS_MANUALST", "Billing\Statement(by project).rpt", False, "", False))
                        lhtblSettings.Add("ls_REPORTS_RETAINERINVOICE", gf_GetSettings(cnTStar, "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc", False, "", False))


                    End If

                    ' The invoice type picks the branch. STANDARD uses configured or fixed
                    ' templates under InvoicesPath, CUSTOM uses the invoice's own file or the void
                    ' templates, and CUSTOM INVOICES uses the template path typed in the grid. A
                    ' type matching none of these prints nothing for the row.
                    Select Case UCase(lstrIncomingInvType)


                        Case "STANDARD"

                            ' The void tick in the grid decides which table the filter names. A
                            ' live invoice selects from TransactionTable; a voided one selects
                            ' from TransactionArchive and also uses a fixed void template instead
                            ' of the configured one.
                            If CType(gridIR.Items(lintItemIndex).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                                lblnIsVoid = True
                            Else
                                lblnIsVoid = False
                            End If


                            ' The upper-cased contract type chooses the template. A row forced to
                            ' JOINT above lands in the first case whatever its stored type.
                            Select Case lstrIncomingProjectConType.ToUpper
                                Case "JOINT"
                                    If lblnIsVoid = False Then
                                        ' The selection formula keeps rows with this invoice
                                        ' number and no PayID. For invoice 1001 it reads
                                        ' {TransactionTable.TransactionInvNum} = '1001' AND
                                        ' (isNull({TransactionTable.PayID})). Every branch below
                                        ' builds the same shape, changing only the table name.
                                        lstrJointFileToPrint = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"

                                        ' A joint invoice's own InvFile, when it is not empty,
                                        ' takes the place of the configured joint template.
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & If(lstrFileName = "", lhtblSettings("ls_REPORTS_JOINTINV"), lstrFileName), lstrJointFileToPrint, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrJointFileToPrint = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"

                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Joint Invoices\Joint Void Invoice.rpc", lstrJointFileToPrint, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                ' Hourly invoices use the configured hourly template. When voided
                                ' they use the shared Hourly Void Invoice template.
                                Case "HOURLY"
                                    If lblnIsVoid = False Then
                                        lstrfilter = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_HOURLYINV"), lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilter = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                ' The not-to-exceed, marketing, overhead, percentage, recurring
                                ' and capped recurring types follow the hourly pattern. Each reads
                                ' its own setting when live and falls back to the hourly void
                                ' template when voided.
                                Case "HOURLY NOT TO EXCEED"

                                    If lblnIsVoid = False Then
                                        lstrfilterHNTE = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_HNTEINV"), lstrfilterHNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterHNTE = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterHNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                Case "MARKETING"
                                    If lblnIsVoid = False Then
                                        lstrfilterMKT = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_MARKETINGINV"), lstrfilterMKT, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    Else
                                        lstrfilterMKT = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterMKT, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                Case "OVERHEAD"
                                    If lblnIsVoid = False Then
                                        lstrfilterOH = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_OVERHEADINV"), lstrfilterOH, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    Else
                                        lstrfilterOH = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterOH, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                Case "PERCENTAGE"
                                    If lblnIsVoid = False Then
                                        lstrfilterPR = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_PERCENTAGEINV"), lstrfilterPR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    Else
                                        lstrfilterPR = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterPR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                Case "RECURRING"
                                    If lblnIsVoid = False Then
                                        lstrfilterRR = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"

                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_RECURRINGINV"), lstrfilterRR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    Else
                                        lstrfilterRR = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterRR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                Case "RECURRING WITH CAP"

                                    If lblnIsVoid = False Then
                                        lstrfilterRNTE = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_RNTEINV"), lstrfilterRNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else

                                        lstrfilterRNTE = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterRNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                    End If

                                ' Both cost-plus contract types share one configured template and
                                ' one cost-plus void template.
                                Case "COST + PERCENTAGE", "COST + FIXED FEE"
                                    If lblnIsVoid = False Then
                                        lstrfilter = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_COSTPLUSINV"), lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilter = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Cost Plus Invoices\Cost Plus Void Invoice.rpc", lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                ' Any contract type not listed, including an empty one, prints as
                                ' a fixed invoice with the fixed or fixed void template.
                                Case Else

                                    If lblnIsVoid = False Then
                                        lstrfilterFX = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lhtblSettings("ls_REPORTS_FIXEDINV"), lstrfilterFX, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterFX = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Fixed Invoices\Fixed Void Invoice.rpc", lstrfilterFX, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If


                            End Select

                        ' CUSTOM rows carry their own template name in InvFile. Voided ones do not
                        ' use it and pick a fixed void template instead.
                        Case "CUSTOM"     'custom invoices

                            If CType(gridIR.Items(lintItemIndex).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                                lblnIsCustomVoid = True
                            Else
                                lblnIsCustomVoid = False
                            End If

                            If lblnIsCustomVoid = False Then
                                'custom invoice: the template comes from the invoice file
                                lstrCICode = Trim(lstrFileName)

                                lstrRptFileToPrint = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"

                                ' The template path is InvoicesPath, a backslash, then the trimmed
                                ' InvFile text. The filter reads the live TransactionTable.
                                gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & Trim(lstrCICode), lstrRptFileToPrint, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                            Else

                                ' A manual invoice (IsManualInv -1) prints a manual void template.
                                ' IsLateFeeInvoice of exactly 0 picks the plain one; any other
                                ' value, empty included, picks the finance-charge one.
                                If lstrIsManualInv = "-1" Then
                                    lstrfilterFX = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"

                                    If lstrISLateFeeInv = "0" Then

                                        lstrManualFileToPrint = "Manual Invoices\Manual Void Invoice.rpc"
                                    Else
                                        lstrManualFileToPrint = "Manual Invoices\Finance Charge Void Invoice.rpc"
                                    End If
                                    gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\" & lstrManualFileToPrint, lstrfilterFX, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                Else
                                    ' A voided custom invoice that is not manual gets the same
                                    ' void template the STANDARD branch would choose for its
                                    ' contract type, with the filter on TransactionArchive.
                                    Select Case lstrIncomingProjectConType.ToUpper
                                        Case "JOINT"
                                            lstrJointFileToPrint = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"

                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Joint Invoices\Joint Void Invoice.rpc", lstrJointFileToPrint, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "HOURLY"
                                            lstrfilter = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "HOURLY NOT TO EXCEED"
                                            lstrfilterHNTE = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterHNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "MARKETING"
                                            lstrfilterMKT = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterMKT, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "OVERHEAD"
                                            lstrfilterOH = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterOH, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "PERCENTAGE"
                                            lstrfilterPR = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterPR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "RECURRING"
                                            lstrfilterRR = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterRR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "RECURRING WITH CAP"

                                            lstrfilterRNTE = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Hourly Invoices\Hourly Void Invoice.rpc", lstrfilterRNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case "COST + PERCENTAGE", "COST + FIXED FEE"
                                            lstrfilter = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Cost Plus Invoices\Cost Plus Void Invoice.rpc", lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")

                                        Case Else
                                            lstrfilterFX = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                            gp_PrintReport(pToEmailOrToPDF, Session("InvoicesPath") & "\Fixed Invoices\Fixed Void Invoice.rpc", lstrfilterFX, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End Select
                                End If
                            End If

                        ' CUSTOM INVOICES rows print with the template typed in the grid row. The
                        ' void tick only switches the filter's table.
                        Case "CUSTOM INVOICES"
                            If CType(gridIR.Items(lintItemIndex).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                                lblnIsCIInvVoid = True
                            Else
                                lblnIsCIInvVoid = False
                            End If

                            ' The [[CIOP]] placeholder expands to the session custom invoices
                            ' root, then Custom Invoices, then the session DBID. For example, root
                            ' R and DBID 12 turn [[CIOP]]\Inv.rpc into R\Custom
                            ' Invoices\12\Inv.rpc. Text without the placeholder is used as it
                            ' stands.
                            lstrCgPath = CType(gridIR.Items(lintItemIndex).FindControl("txtInvoiceTemplate"), TextBox).Text.Replace("[[CIOP]]", Session("gs_CustomInvoicesPath") & "\" & "Custom Invoices\" & Session("DBID"))

                            ' A template that resolves outside that database's folder, such as one
                            ' climbing out with .. segments or an absolute path elsewhere, jumps
                            ' to Export and the row produces nothing.
                            If Not fp_IsPathInsideFolder(lstrCgPath, Session("gs_CustomInvoicesPath") & "\" & "Custom Invoices\" & Session("DBID")) Then
                                GoTo Export
                            End If

                            ' Every contract type uses the same template path in this branch. The
                            ' cases differ only in whether the filter names TransactionTable or
                            ' TransactionArchive.
                            Select Case lstrIncomingProjectConType.ToUpper
                                Case "JOINT"

                                    If Not lblnIsCIInvVoid Then
                                        lstrJointFileToPrint = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrJointFileToPrint, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrJointFileToPrint = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrJointFileToPrint, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "HOURLY"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilter = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilter = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "HOURLY NOT TO EXCEED"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterHNTE = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterHNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterHNTE = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterHNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "MARKETING"

                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterMKT = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterMKT, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterMKT = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterMKT, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "OVERHEAD"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterOH = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterOH, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterOH = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterOH, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If


                                Case "PERCENTAGE"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterPR = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterPR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterPR = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterPR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "RECURRING"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterRR = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterRR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterRR = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterRR, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "RECURRING WITH CAP"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterRNTE = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterRNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else

                                        lstrfilterRNTE = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterRNTE, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If

                                Case "COST + PERCENTAGE", "COST + FIXED FEE"
                                    If Not lblnIsCIInvVoid Then
                                        lstrfilter = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilter = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilter, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If
                                Case Else

                                    If Not lblnIsCIInvVoid Then
                                        lstrfilterFX = "{TransactionTable.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionTable.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterFX, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    Else
                                        lstrfilterFX = "{TransactionArchive.TransactionInvNum} = '" & lstrInvNo & "' AND (isNull({TransactionArchive.PayID}))"
                                        gp_PrintReport(pToEmailOrToPDF, lstrCgPath, lstrfilterFX, 0, larrRptPath, larrRptName, lstrSubject, False, "", False, Nothing, lblnMultiInvoiceOption, False, "", lstrInvNo, "")
                                    End If
                            End Select
                    End Select
' Export is reached after printing, after an unset EmailFlag, and after a template outside the
' allowed folder.
Export:
                    ' Leaving the loop here is what limits PDF mode to the single selected row.
                    If pToEmailOrToPDF = "PDF" Then Exit For
                End If
            End If
        Next
        ' When the single-email flag is on and the option is not No Preview,
        ' gp_PrintReportNET_MultiInv is called once for the whole batch, after every row has gone
        ' through gp_PrintReport.
        If gbAttachInvtoSingleEmail = True AndAlso strOption <> "No Preview" Then
            gp_PrintReportNET_MultiInv("", True, False)
        End If
    End Sub

    ''' <summary>
    ''' Reports whether pPath, once fully resolved, lies inside pFolder or one of its subfolders.
    ''' The custom-template branch uses the result to reject paths outside the database's own
    ''' folder.
    ''' </summary>
    Private Function fp_IsPathInsideFolder(ByVal pPath As String, ByVal pFolder As String) As Boolean
        Try
            ' The trailing separator is trimmed and then added back, so the prefix test matches
            ' whole folder names. For folder X\12 the prefix is X\12\, so X\123\a.rpc fails and
            ' X\12\a.rpc passes. GetFullPath resolves . and .. first, so X\12\..\13\a.rpc is
            ' judged as X\13\a.rpc and fails.
            Dim lstrFolder As String = System.IO.Path.GetFullPath(pFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            ' The comparison ignores case, so X\12\A.RPC and x\12\a.rpc give the same answer.
            Return System.IO.Path.GetFullPath(pPath).StartsWith(lstrFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any path GetFullPath throws on, such as an empty or malformed one, counts as
            ' outside, so the caller skips that row.
            Return False
        End Try
    End Function

#End Region

End Class
