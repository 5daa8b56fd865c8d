' Turns the invoice-review filter controls and session flags into one SQL condition, counts the
' matching invoice numbers, then runs an aggregate query that returns one row per invoice number
' and copies each into the session table bound to gridIR. Along the way it works out balance, late
' fee, days overdue and the invoice template for each row, and drops rows that fail the
' open/closed balance filter. When void invoices are requested, the same query text is rewritten
' to read TransactionArchive and the row loop runs again, marking those rows void. Two helper
' functions escape values placed into quoted and #-delimited SQL literals.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Text
Imports System.Text.RegularExpressions
Imports WebSuite.BaseClass
Imports Jayrock.Json
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports BQTimeLock2017Netx64

Partial Public Class InvReview
    Inherits BasePage


#Region "Indocin Code supporting Invoice Retrieval & Filteration"

    ''' <summary>
    ''' Builds one SQL filter from the checked filter boxes and session flags, runs it against
    ''' TransactionTable, loads one grid row per invoice number into the session table, and binds
    ''' gridIR. When lb_RetriveVoid is passed True or the show-void box is checked, the query is
    ''' rerun against TransactionArchive and its rows are added as void rows. With the void-only box
    ''' checked, the live rows are cleared first so only archived invoices remain. Errors are
    ''' logged, not raised.
    ''' </summary>
    Private Sub fp_RetrieveInvoices(Optional ByVal lb_RetriveVoid As Boolean = False)
        Dim LS_fields As String, ls_table As String, ls_space As String
        ' LS_fields collects the WHERE conditions, each new one prefixed with AND when something
        ' is already there; ls_space holds whichever full SELECT is being built or run.
        LS_fields = String.Empty : ls_space = "" : Dim rdr As IDataReader = Nothing
        Dim li_project As Integer = 0, lb_Void As Boolean = False
        Try

            ' Session values from an earlier row selection are dropped because gridIR is rebound
            ' below with no selected row.
            lnkMemorize.Visible = False
            Session("IR_ContractType") = Nothing
            Session("IR_TransID") = Nothing
            Dim lda_Temp As OleDb.OleDbDataAdapter, lds_Temp As DataSet, ldr_row As DataRow, li_Rows As Integer
            ls_table = "TransactionTable"
            ' An explicit True argument wins; otherwise the show-void box sets lb_RetriveVoid and
            ' the void-only box sets lb_Void, and these two flags decide which archive pass runs
            ' at the end.
            If Not lb_RetriveVoid Then lb_RetriveVoid = chkShowVoidInvoices.Checked
            If Not lb_Void Then lb_Void = chkVoidInvoicesOnly.Checked
            ' Only one of the two print boxes being checked sets a filter: unprinted only matches
            ' send-bill flag 'Y', printed only matches 'B'. Both or neither leave the flag
            ' unfiltered.
            If chkUnprinted.Checked And Not chkPrinted.Checked Then LS_fields = "(" & ls_table & ".TransactionInvSendBillFlag = 'Y') "
            If Not chkUnprinted.Checked And chkPrinted.Checked Then LS_fields = "(" & ls_table & ".TransactionInvSendBillFlag = 'B') "

            If chkPM.Checked AndAlso Not getEmplyeeIds Is Nothing Then
                Dim sb As StringBuilder = New StringBuilder()
                Dim empId As String
                Dim item As Integer
                For item = 0 To getEmplyeeIds.Length - 1
                    empId = getEmplyeeIds(item).ToString
                    ' Only entries containing an '|.' marker count, and the text before the marker
                    ' is the id. Entries 'E1|.a' and 'E2|.b' produce 'E1','E2', with a trailing
                    ' comma.
                    If empId.Length > 0 AndAlso empId.IndexOf("|.") <> -1 Then
                        sb.Append("'" + fp_SqlText(empId.Substring(0, empId.IndexOf("|."))) + "',")
                    End If
                Next
                empId = sb.ToString()
                If empId.Length > 0 Then
                    If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                    LS_fields += "(Project.EmployeeID IN ( "
                    LS_fields += empId
                    ' Dropping the last character removes that trailing comma, so the clause ends
                    ' as (Project.EmployeeID IN ( 'E1','E2')). The same trim pattern closes every
                    ' IN list in this method.
                    LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + ")) "
                End If
            End If
            ' The project filter needs both a project id array and the project box checked; when
            ' no ids are collected, no project clause is written.
            If Not getProjectIds Is Nothing Then
                Dim bln_GetAllSubLevelProj As Boolean = False
                If chkProj.Checked AndAlso Not getProjectIds Is Nothing Then


                    Dim List_ProjectDT As DataTable
                    Dim ls_ProjectIDs As String
                    Dim li_ProjectCnt As Integer = 0
                    Dim i As Integer
                    Dim projectId As String
                    Dim prjId As String
                    Dim sb1 As StringBuilder = New StringBuilder()
                    For i = 0 To getProjectIds.Length - 1
                        projectId = getProjectIds(i).ToString
                        If projectId.Length = 0 OrElse projectId.IndexOf("|.") = -1 Then Continue For

                        li_ProjectCnt = 0
                        ' With the include-sub-projects option on, a project is expanded only if
                        ' at least one Project row names it as ParentProjectID; otherwise it is
                        ' matched by its own id alone.
                        If Me.ViewState("Include-SubProjects-On-ParentProject") Then
                            li_ProjectCnt = Val(gf_ExecuteQueryScalar("SELECT Count(*)  FROM Project WHERE ParentProjectID='" & fp_SqlText(Trim(projectId.Substring(0, projectId.IndexOf("|.")))) & "'", Session("cnGlobal")))
                        End If
                        If Me.ViewState("Include-SubProjects-On-ParentProject") AndAlso li_ProjectCnt > 0 Then

                            Dim ls_ParentProjectID As String = Trim(projectId.Substring(0, projectId.IndexOf("|.")))
                            Dim li_counter As Integer
                            Dim dtRetPerms As DataTable = Nothing
                            ' The text returned here is placed straight after WHERE in the
                            ' ProjectID lookup below, and the ids that lookup returns are
                            ' rewritten as a quoted, comma-separated list.
                            ls_ProjectIDs = gf_GetSubLevelsOfProject(ls_ParentProjectID, "", dtRetPerms)
                            If ls_ProjectIDs <> String.Empty Then
                                List_ProjectDT = gf_GetDataTable2(Session("cnGlobal"), "SELECT ProjectID From Project Where " & ls_ProjectIDs, True)
                                If Not List_ProjectDT Is Nothing AndAlso List_ProjectDT.Rows.Count > 0 Then
                                    ls_ProjectIDs = String.Empty

                                    ' Builds 'P1','P2',... with no trailing comma, so a single
                                    ' comma is added when the whole list is appended to sb1.
                                    For li_counter = 0 To List_ProjectDT.Rows.Count - 1
                                        If ls_ProjectIDs = "" Then
                                            ls_ProjectIDs = "'" & fp_SqlText(Convert.ToString(List_ProjectDT.Rows(li_counter)("ProjectID"))) & "'"
                                        Else
                                            ls_ProjectIDs = ls_ProjectIDs & ",'" & fp_SqlText(Convert.ToString(List_ProjectDT.Rows(li_counter)("ProjectID"))) & "'"
                                        End If
                                    Next
                                End If

                            End If
                            If ls_ProjectIDs <> String.Empty Then sb1.Append(ls_ProjectIDs + ",")

                        Else
                            ' A project without sub-projects, or any project when the option is
                            ' off, adds just its own quoted id.
                            sb1.Append("'" + fp_SqlText(projectId.Substring(0, projectId.IndexOf("|."))) + "',")
                        End If
                    Next
                    prjId = sb1.ToString()
                    ' The combined list ends in a comma from the last append, which the Substring
                    ' below removes before the IN clause is closed.
                    If prjId.Trim.Length > 0 Then
                        If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                        LS_fields += "(Project.ProjectID IN ("
                        LS_fields = LS_fields + prjId
                        LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + ")) "
                    End If


                End If
            End If




            ' Selected project-group items are cut at '|. ' (with the space) and matched through
            ' ProjectGroupDetail, so any project in one of those groups passes.
            If chkPG.Checked Then
                Dim empId As String
                Dim item As Integer
                Dim sb As StringBuilder = New StringBuilder()
                For item = 0 To lbPG.Items.Count - 1
                    If lbPG.Items(item).Selected Then
                        empId = lbPG.Items(item).Text
                        sb.Append("'" + fp_SqlText(empId.Substring(0, empId.IndexOf("|. "))) + "',")
                    End If
                Next

                empId = sb.ToString()
                If empId.Length > 0 Then
                    If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                    LS_fields += " (Project.ProjectID IN (SELECT ProjectGroupDetail.ProjectID FROM ProjectGroupDetail "
                    LS_fields += " WHERE ProjectGroupDetail.PGID "
                    LS_fields += " IN ("
                    LS_fields = LS_fields & empId
                    LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + "))) "
                End If

            End If
            ' Client ids follow the same id|. pattern as employees and filter on Project.ClientID.
            If Not getClientIds Is Nothing AndAlso chkClient.Checked AndAlso Not getClientIds Is Nothing Then
                Dim empId As String
                Dim item As Integer
                Dim sb As StringBuilder = New StringBuilder()
                For item = 0 To getClientIds.Length - 1
                    empId = getClientIds(item).ToString
                    If empId.Length > 0 AndAlso empId.IndexOf("|.") <> -1 Then
                        sb.Append("'" + fp_SqlText(empId.Substring(0, empId.IndexOf("|."))) + "',")
                    End If
                Next
                empId = sb.ToString()
                If empId.Length > 0 Then
                    If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                    LS_fields += "(Project.ClientID IN ("
                    LS_fields = LS_fields & empId
                    LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + ")) "
                End If

            End If
            ' Client groups go through ClientGroupDetail like project groups. An item counts only
            ' if its text has '|.', and its id is the part before '|. '.
            If chkCG.Checked Then
                Dim empId As String
                Dim item As Integer
                Dim sb As StringBuilder = New StringBuilder()
                For item = 0 To lbCG.Items.Count - 1
                    If lbCG.Items(item).Selected Then
                        empId = lbCG.Items(item).Text
                        If empId.Length > 0 AndAlso empId.IndexOf("|.") <> -1 Then
                            sb.Append("'" + fp_SqlText(empId.Substring(0, empId.IndexOf("|. "))) + "',")
                        End If
                    End If
                Next

                empId = sb.ToString()
                If empId.Length > 0 Then
                    If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                    LS_fields += " (Project.ClientID IN (SELECT ClientGroupDetail.ClientID FROM ClientGroupDetail "
                    LS_fields += " WHERE ClientGroupDetail.CGID "
                    LS_fields += " IN ("
                    LS_fields = LS_fields & empId
                    LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + "))) "
                End If

            End If
            ' Both ends are widened to whole days: a range of day D to day D runs from D 00:00:00
            ' to D 23:59:59, so invoices stamped at any time on the last day are included.
            If chkDated.Checked Then
                Dim DatFrom As String, DatTo As String
                DatFrom = txtDateFrom.Text
                DatTo = txtDateTo.Text
                If LS_fields <> "" Then LS_fields = LS_fields + " AND "
                LS_fields = LS_fields + "(" + ls_table + ".InvoiceDate "
                ' The SQL provider gets quoted date strings. Any other provider gets #-delimited
                ' literals, and fp_SqlDateText strips '#' from the value so it stays inside them.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    LS_fields = LS_fields + "BETWEEN '" + fp_SqlText(MakeUSDATE(DatFrom, False))
                    LS_fields = LS_fields + " 00:00:00' AND '" + fp_SqlText(MakeUSDATE(DatTo, False)) + " 23:59:59') "
                Else
                    LS_fields = LS_fields + "BETWEEN #" + fp_SqlDateText(MakeUSDATE(DatFrom, False))
                    LS_fields = LS_fields + " 00:00:00# AND #" + fp_SqlDateText(MakeUSDATE(DatTo, False)) + " 23:59:59#) "
                End If

            End If
            ' The invoice filter has two sources: a pending-approval request carried in session,
            ' or the page's own invoice box and list.
            If chkInv.Checked Then

                'Check if any Approval was pending for Approval so that when User click on the Submitted label in Invoice Review screen it show the specific invoice(s)
                If Session("ShowSubmitted") = True Then
                    ' The submitted invoice number is used once and then cleared in both branches,
                    ' so a later retrieval falls back to the normal filters.
                    If Session("ShowSubmittedInvNum") <> "" Then
                        Dim sb As StringBuilder = New StringBuilder()
                        ' When fp_ParseMultipleSubmittedInvoices returns True, sb is used as an IN
                        ' list whose last character is trimmed, like the other lists. Otherwise
                        ' the session value is matched as a single invoice number.
                        If fp_ParseMultipleSubmittedInvoices(sb, 0) Then
                            Dim invNo As String = sb.ToString()
                            If invNo.Length > 0 Then
                                If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                                LS_fields = LS_fields + "(" + ls_table + ".TransactionInvNum IN ("
                                LS_fields = LS_fields & invNo
                                LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + "))"
                            End If
                            Session("ShowSubmittedInvNum") = ""
                        Else

                            If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                            LS_fields += "(" + ls_table + ".TransactionInvNum = '" & fp_SqlText(Convert.ToString(Session("ShowSubmittedInvNum"))) & "') "
                            Session("ShowSubmittedInvNum") = ""
                        End If
                    End If
                Else
                    Dim invNo As String

                    ' Typed text wins unless it contains 'Selected'. In that case, or when the box
                    ' is empty, the selected items of lbInvNo form an IN list instead.
                    If txtInvNo.Text <> "" AndAlso Not txtInvNo.Text.Contains("Selected") Then
                        If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                        LS_fields += "(" + ls_table + _
                                            ".TransactionInvNum = '" & txtInvNo.Text.Replace("'", "''") & "') "
                    Else
                        Dim sb As StringBuilder = New StringBuilder()
                        Dim item As Integer
                        For item = 0 To lbInvNo.Items.Count - 1
                            If lbInvNo.Items(item).Selected Then
                                invNo = lbInvNo.Items(item).Text
                                If invNo.Length > 0 Then
                                    sb.Append("'" & fp_SqlText(invNo) & "',")
                                End If
                            End If
                        Next
                        ' The list selection is cleared after it is read, so the next retrieval
                        ' does not reuse it unless items are picked again.
                        lbInvNo.ClearSelection()
                        invNo = sb.ToString()
                        If invNo.Length > 0 Then
                            If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                            LS_fields = LS_fields + "(" + ls_table + ".TransactionInvNum IN ("
                            LS_fields = LS_fields & invNo
                            LS_fields = LS_fields.Substring(0, LS_fields.Length - 1) + "))"
                        End If
                    End If
                End If
            End If


            ' Draft invoices are shown either exclusively or not at all, and -1 is the stored true
            ' value. Showing drafts also disables late-fee creation and records the mode in
            ' session.
            If chkDraftInv.Checked Then
                lnkCalLateFee.Enabled = False
                Session("IsDraftInvs") = True
                If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                LS_fields = LS_fields + "(" + ls_table + ".IsDraft = -1 ) "
            Else
                ' Outside draft mode the late-fee link follows the session permission, and
                ' non-drafts include rows whose IsDraft is Null.
                LnkCalLateFee.Enabled = Session("AllowCreateLateFeeInvoices_IR")

                Session("IsDraftInvs") = False

                If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                LS_fields = LS_fields + "(" + ls_table + ".IsDraft = 0 OR " + ls_table + ".IsDraft Is Null) "
            End If

            ' Late-fee invoices are likewise shown either exclusively or excluded. Because this
            ' block and the draft block each always add a clause, LS_fields is never empty after
            ' this point.
            If chkShowLateFeeInv.Checked = True Then
                If LS_fields <> "" Then
                    LS_fields = LS_fields & " AND "
                End If

                LS_fields = LS_fields + "(TransactionTable.IsLateFeeInvoice = -1 ) "
            Else
                If LS_fields <> "" Then
                    LS_fields = LS_fields & " AND "
                End If

                LS_fields = LS_fields + "(TransactionTable.IsLateFeeInvoice = 0 OR TransactionTable.IsLateFeeInvoice Is Null) "
            End If

            'If Super Visor is logged in skipping EmployeeControl Table Join shows all the Submitted for approval Invoices in Process Approvals
            If Not Session("ShowSubmitted") Is Nothing AndAlso Session("ShowSubmitted") = True Then
                ' For any user but SUPERVISOR, the session ApprovedBy value is appended unchanged
                ' as a condition, so it has to be SQL condition text already.
                If Session("gs_UserID").ToString().ToUpper() <> "SUPERVISOR" Then
                    If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                    LS_fields = LS_fields + Session("ApprovedBy")
                End If


                ' A submitter id, when present, limits the list to invoices that employee
                ' submitted.
                If Not (Session("ShowSubmittedEmpID") Is Nothing) AndAlso Session("ShowSubmittedEmpID").ToString.Length > 0 Then
                    If LS_fields <> "" Then LS_fields = LS_fields & " AND "
                    LS_fields &= " (TransactionTable.SubmittedBy = '" & fp_SqlText(Convert.ToString(Session("ShowSubmittedEmpID"))) & "') "
                End If

                ' Both session values are reset here, which makes the submitted-invoice view a
                ' one-shot request.
                Session("ShowSubmittedEmpID") = ""
                Session("ShowSubmitted") = False
            End If

            ' First query: the distinct matching invoice numbers, used only to count them.
            ls_space = "SELECT " + ls_table + ".TransactionInvNum "
            ls_space = ls_space + "FROM Project INNER JOIN (Payment RIGHT JOIN " + ls_table + " ON Payment.PayID = " + ls_table + ".PayID) "
            ls_space = ls_space + "ON Project.ProjectID = " + ls_table + ".ProjectID "
            ' The parenthesis opened after WHERE is closed after the <>'0' test below. With only
            ' the draft and late-fee clauses, the text reads WHERE ((...IsDraft...) AND
            ' (...IsLateFeeInvoice...) AND (TransactionTable.TransactionInvNum)<>'0').
            ls_space = ls_space + "WHERE (" + LS_fields + " "
            If LS_fields <> "" Then ls_space += " AND "
            ' Without the all-employee permission, only invoices on projects whose EmployeeID is
            ' the logged-in user are listed.
            If Session("AllowRUDAllEmpData_IR") = False Then
                ls_space = ls_space + "(" + ls_table + ".TransactionInvNum)<>'0') AND (Project.EmployeeID ='" & fp_SqlText(Convert.ToString(Session("gs_Userid"))) & "') "
            Else
                ls_space = ls_space + "(" + ls_table + ".TransactionInvNum)<>'0') "
            End If
            ls_space = ls_space + "GROUP BY " + ls_table + ".TransactionInvNum "
            ls_space = ls_space + "ORDER BY " + ls_table + ".TransactionInvNum DESC; "

            lda_Temp = New OleDb.OleDbDataAdapter(ls_space, Session("gs_Connectstring").ToString)
            lds_Temp = New DataSet
            ' Fill starts at record 0 and loads at most 5001 rows into table Temp, so fi_Rows
            ' never exceeds 5001, however many invoices match.
            lda_Temp.Fill(lds_Temp, 0, 5001, "Temp")
            lda_Temp.Dispose()
            lda_Temp = Nothing
            fi_Rows = lds_Temp.Tables("Temp").Rows.Count
            ' Above 2000 matches the count is capped at 2000 and a modal alert script is
            ' registered for the page. The row loop below also stops after 2000 rows.
            If fi_Rows > 2000 Then
                Dim lS_Message As String = "There are over ten thousand invoices. " + Session("gs_MyProductName") + " will display the "
                lS_Message = lS_Message + "first 2000. Please use filters to narrow down your query results."
                fi_Rows = 2000
                page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('Invoice Review','" & lS_Message & "'); </script>")
            End If

            ' Second query: one row per invoice number, aggregating its transaction lines. Sums
            ' give totals such as net, paid, service, expense, tax and retainage, while Max or Min
            ' pick one value for fields such as project settings and approval data.
            ls_space = "SELECT " + ls_table + ".TransactionInvNum, Min(" + ls_table + ".InvoiceDate) AS cTransactionDate, "
            ls_space = ls_space + "Max(" + ls_table + ".ApprovalStatus) AS cApprovalStatus,Max(" + ls_table + ".SubmittedBy) AS cSubmittedBy,Max(" + ls_table + ".ApprovedBy) AS cApprovedBy,  "
            ls_space = ls_space + "Max(" + ls_table + ".LastPrintedOn) AS cLastPrintedOn, Max(" + ls_table + ".LastEmailedOn) AS cLastEmailedOn, "
            ls_space = ls_space + "Max(" + ls_table + ".ReferenceNum) AS cReferenceNum, Max(" + ls_table + ".RFNumber) AS cRFNumber, "
            ls_space = ls_space + "Max(" + ls_table + ".ProjectID) AS cProjectID, Max(Project.ProjectName) AS "
            ' On the SQL provider TransactionID, and ClassID further down, are converted to
            ' VARCHAR(40) before MAX; other providers aggregate them unchanged.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                ls_space = ls_space + "cProjectName, Sum(" + ls_table + ".TransactionInvBillAmt) AS cNetAmount, Max(CONVERT(VARCHAR(40)," + ls_table + ".TransactionID)) AS cTransactionID, "
            Else
                ls_space = ls_space + "cProjectName, Sum(" + ls_table + ".TransactionInvBillAmt) AS cNetAmount, Max(" + ls_table + ".TransactionID) AS cTransactionID, "
            End If

            ls_space = ls_space + " Min(" + ls_table + ".TransactionInvSendBillFlag) AS cTransactionInvSendBillFlag, Min(" + ls_table + ".QBLinkID) AS cQBLinkID, "
            ls_space = ls_space + " Max(" + ls_table + ".TransactionInvBillAmt) as cMaxAmt, Max(" + ls_table + ".EmployeeID) as cMaxEmpID,"
            ls_space = ls_space + "Min(" + ls_table + ".TransactionJointInv) AS cTransactionJointInv,MAX(" + ls_table + ".LateFeeAmt) AS cTransactionLateFeeAmt, Sum(" + ls_table + ".TransactionPayLateFeeRecd) as cTransactionLateFeeRecd, Sum(" + ls_table + ".TransactionPayAmtApplied) "
            ls_space = ls_space + "AS TotPaid,  Max(Project.ProjectInvoiceType) AS cProjectInvoiceType, Max(Project.ProjectMIType) "
            ls_space = ls_space + "AS cProjectMIType, Max(Project.ProjectInvoiceFile) AS cProjectInvoiceFile, Max(Project.ProjectMIFile) "
            ls_space = ls_space + "AS cProjectMIFile, Max(Project.ProjectStatementType) AS cProjectStatementType, "
            ls_space = ls_space + "Max(Project.ProjectStatementFile) AS cProjectStatementFile, Max(Project.ProjectIRateDays) as cProjectIRateDays, "
            ls_space = ls_space + "Max(Project.ProjectIRate) as cProjectIRate, Max(Project.ProjectConType) as cProjectConType, "
            ls_space = ls_space + "Min(" + ls_table + ".TransactionManInv) as cTransactionManInv,  Max(Project.ProjectJointInvType) AS cProjectJointInvType, "
            ls_space = ls_space + "Max(Project.ProjectJointInvFile) AS cProjectJointInvFile, Min(Project.Email_Invoice) as cEmail_Invoice, Max(Project.ClientID) as cClientID, "
            ' cAmount is service plus expense before tax, and cTotalTax is the two tax sums added.
            ' Service 100 and expense 20 with taxes 8 and 1.6 give cAmount 120 and cTotalTax 9.6.
            ls_space = ls_space + "(Sum(" + ls_table + ".ServiceAmt) + Sum(" + ls_table + ".ExpAmt)) AS cAmount, "
            ls_space = ls_space + "Sum(" + ls_table + ".ServiceAmt) AS cServiceAmt , Sum(" + ls_table + ".ExpAmt) AS cExpAmt, "
            ls_space = ls_space + "Max(TransactionTable.TransactionInvDiscount) AS cTransactionInvDiscount, "
            ls_space = ls_space + "SUM(TransactionTable.InvRetainerAmtApplied) AS cInvRetainerAmtApplied, "
            ls_space = ls_space + "Sum(" + ls_table + ".MainServiceTaxAmt) AS cMST, Sum(" + ls_table + ".MainExpenseTaxAmt) AS cMET, (Sum(" + ls_table + ".MainServiceTaxAmt)+Sum(" + ls_table + ".MainExpenseTaxAmt)) AS cTotalTax, MAX(Project.EmployeeID) AS ProjectManager,  "
            ls_space = ls_space + "SUM(TransactionTable.RetainageAmount) AS cRetainageAmount, SUM(TransactionTable.RetainagePayAmt) AS cRetainagePayAmt, SUM(TransactionTable.FixedFee) AS cFixedFee, MAX(IsDraft) AS cIsDraft,  "
            ls_space = ls_space + "MIN(TransactionTable.IsLateFeeInvoice) AS IsLateFeeInvoice, "
            ls_space = ls_space + "MAX(TransactionTable.ProjectPO) AS cProjectPO, "
            ls_space = ls_space + " MAX(Other1) AS cOther1,MAX(Other2) AS cOther2,MAX(Other3) AS cOther3,MAX(Other4) AS cOther4,MAX(Other5) AS cOther5, "
            If UCase(Session("gs_DataProvider")).ToUpper = "SQL" Then
                ls_space = ls_space + "MAX(CONVERT(VARCHAR(40),TransactionTable.ClassID)) as ClassID,"
            Else
                ls_space = ls_space + "MAX(TransactionTable.ClassID) As ClassID,"
            End If
            ls_space = ls_space + "MAX(TransactionTable.ARAccountID) As ARAccountID,"
            ls_space = ls_space + "MAX(TransactionTable.CustomInvoiceNumber) AS CustomInvoiceNumber "
            ' With security on, the skip flag off and a user other than SUPERVISOR, projects are
            ' joined to EmployeeControl and kept only where that user has a ControlType 1 row for
            ' the project.
            If Session("giIR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                ls_space = ls_space + " FROM EmployeeControl  "
                ls_space = ls_space + " INNER JOIN (Project INNER JOIN (Payment RIGHT JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID) "
                ls_space = ls_space + " ON Project.ProjectID = TransactionTable.ProjectID ) ON EmployeeControl.ControlID = Project.ProjectID "
                ls_space = ls_space + " WHERE EmployeeControl.ControlType=1 AND EmployeeControl.EmployeeID='" & fp_SqlText(Convert.ToString(Session("gs_UserID"))) & "'" & " AND (" & LS_fields & " "
                If LS_fields <> "" Then ls_space = ls_space + " AND "
            Else
                ls_space = ls_space + "FROM Project INNER JOIN (Payment RIGHT JOIN " + ls_table + " ON Payment.PayID = " + ls_table + ".PayID) "
                ls_space = ls_space + "ON Project.ProjectID = " + ls_table + ".ProjectID "
                ls_space = ls_space + "WHERE (" + LS_fields + " "
                If LS_fields <> "" Then ls_space = ls_space + " AND "
            End If
            ' Same ownership rule and closing parenthesis as the counting query, so both queries
            ' apply the same filters; only this query can add the EmployeeControl join.
            If Session("AllowRUDAllEmpData_IR") = False Then
                ls_space = ls_space + "(" + ls_table + ".TransactionInvNum)<>'0') AND (Project.EmployeeID ='" & fp_SqlText(Convert.ToString(Session("gs_UserID"))) & "') "
            Else
                ls_space = ls_space + "(" + ls_table + ".TransactionInvNum)<>'0') "
            End If
            ls_space = ls_space + " GROUP BY " + ls_table + ".TransactionInvNum "
            ls_space = ls_space + " ORDER BY " + ls_table + ".TransactionInvNum DESC; "



            ' The session table is reused and emptied, so the columns read by position below are
            ' the ones defined where that table is created.
            dtIR = Session("dtIR")
            dtIR.Rows.Clear()
            Dim li As Integer
            Dim lb_IsVoid As Boolean
' Label m0 restarts the read for the archive passes. li resets on each pass but li_Rows does not,
' so archive rows continue the Row numbering.
m0:         li = 0
            Try
                rdr = gf_ExecuteReader(ls_space, Session("cnGlobal"))
                While rdr.Read
                    li += 1
                    ' Reading stops after 2000 rows. Leaving through GoTo still runs the Finally
                    ' below, which closes the reader.
                    If li > 2000 Then GoTo m1
                    ldr_row = dtIR.NewRow
                    ldr_row("Row") = li_Rows
                    li_Rows += 1
                    ldr_row(0) = "-1"
                    ldr_row(1) = "0"
                    ldr_row(6) = rdr("cNetAmount")
                    If IsDBNull(ldr_row(6)) Then ldr_row(6) = 0
                    ldr_row(12) = rdr("TotPaid")
                    If IsDBNull(ldr_row(12)) Then ldr_row(12) = 0
                    ' Column 13 is the open balance, net minus paid, with Nulls taken as 0.
                    ' Anything within a cent of zero is stored as 0: net 100.004 and paid 100
                    ' gives 0.
                    ldr_row(13) = CDbl(ldr_row(6)) - CDbl(ldr_row(12))
                    If IsDBNull(ldr_row(13)) Then ldr_row(13) = 0
                    If System.Math.Abs(CDbl(ldr_row(13))) < 0.01 Then ldr_row(13) = 0
                    ' Open-only (ISO without ISC) drops invoices with a balance of 0 or less, and
                    ' closed-only (ISC without ISO) drops any balance of 0.01 or more. With both
                    ' or neither checked nothing is dropped here. A dropped row is never added to
                    ' dtIR.
                    If chkISO.Checked And Not chkISC.Checked AndAlso ldr_row(13) <= 0 Then
                        ldr_row.RejectChanges()
                    ElseIf Not chkISO.Checked And chkISC.Checked AndAlso ldr_row(13) >= 0.01 Then
                        ldr_row.RejectChanges()
                    ElseIf IsDBNull(rdr("cMaxAmt")) Then
                        ldr_row.RejectChanges()
                    Else
                        ldr_row("Late Fee") = 0
                        ldr_row(7) = rdr("cTransactionID").ToString
                        ldr_row(8) = rdr("cTransactionInvSendBillFlag") & ""
                        ldr_row(9) = rdr("cTransactionJointInv") & ""
                        ldr_row(11) = ""
                        ldr_row(2) = rdr("TransactionInvNum") & ""
                        If Not IsDBNull(rdr("cTransactionDate")) Then ldr_row(3) = rdr("cTransactionDate")
                        ldr_row(4) = rdr("cProjectID") & ""
                        ldr_row("ProjectIRateDays") = rdr("cProjectIRateDays") & ""
                        ldr_row("ProjectIRate") = rdr("cProjectIRate") & ""
                        If rdr("cTransactionJointInv") Then
                            ldr_row(5) = "JOINT INV"
                        Else
                            ldr_row(5) = rdr("cProjectName") & ""
                        End If
                        ldr_row("ProjectConType") = rdr("cProjectConType") & ""
                        ldr_row(15) = rdr("cProjectInvoiceType") & ""
                        If ldr_row(15) = "" Then ldr_row(15) = "Standard"
                        ldr_row(16) = rdr("cProjectInvoiceFile") & ""
                        ' The fs_ template fields are overwritten for each row, so after the loop
                        ' they hold the values of the last invoice read.
                        fs_ProjectInvoiceFile = ldr_row(16)
                        ldr_row(19) = rdr("cProjectJointInvType") & ""
                        If ldr_row(19) = "" Then ldr_row(19) = "Standard"
                        ldr_row(20) = rdr("cProjectJointInvFile") & ""
                        ldr_row(17) = rdr("cProjectStatementType") & ""
                        If ldr_row(17) = "" Then ldr_row(17) = "Standard"
                        ldr_row(18) = rdr("cProjectStatementFile") & ""
                        fs_ProjectMIFile = rdr("cProjectMIFile") & ""
                        fs_JointInvFile = rdr("cProjectJointInvFile") & ""
                        fs_ProjectStatementFile = rdr("cProjectStatementFile") & ""
                        ldr_row(22) = rdr("cClientID") & ""
                        ldr_row(23) = rdr("cMaxEmpID") & ""
                        ldr_row("IsManualInv") = 0
                        ' Manual invoices switch to the manual type (Custom if none is set) and to
                        ' the manual template, falling back to the ViewState default when the
                        ' project has no manual file.
                        If rdr("cTransactionManInv") = True Then
                            If (rdr("cProjectMIType") & "") = "" Then
                                ldr_row(15) = "Custom"
                            Else
                                ldr_row(15) = rdr("cProjectMIType")
                            End If
                            ldr_row(16) = fs_ProjectMIFile
                            If Trim(ldr_row(16)) = "" Then ldr_row(16) = Me.ViewState("gs_ManualInvDef")
                            ldr_row("IsManualInv") = -1
                        End If
                        ' Late Fee ends as the charged late fee minus the late fee received: 25
                        ' charged and 10 received leaves 15.
                        If Not IsDBNull(rdr("cTransactionLateFeeAmt")) Then
                            ldr_row("Late Fee") = rdr("cTransactionLateFeeAmt")
                        Else
                            ldr_row("Late Fee") = "0"
                        End If
                        If Not IsDBNull(rdr("cTransactionLateFeeRecd")) Then
                            ldr_row("LateFeeRecd") = rdr("cTransactionLateFeeRecd")
                            ldr_row("Late Fee") = CDec(ldr_row("Late Fee")) - rdr("cTransactionLateFeeRecd")
                        Else
                            ldr_row("LateFeeRecd") = "0"
                        End If
                        ' For a joint invoice, the projects of its unpaid lines (PayID Null) are
                        ' listed as 'P1 | P2'. If the read fails, the list keeps what was built so
                        ' far.
                        If rdr("cTransactionJointInv") Then
                            Dim strbProjIDs As StringBuilder = New StringBuilder()
                            Dim query As String = "SELECT ProjectID FROM TransactionTable WHERE PayID IS NULL AND TransactionInvNum = '" & fp_SqlText(Convert.ToString(rdr("TransactionInvNum"))) & "';"
                            Dim rd1 As IDataReader
                            Try
                                rd1 = gf_ExecuteReader(query, Session("cnGlobal"))
                                While rd1.Read()
                                    If strbProjIDs.Length = 0 Then
                                        strbProjIDs.Append(rd1(0).ToString())
                                    Else
                                        strbProjIDs.Append(" | " + rd1(0).ToString())
                                    End If
                                End While
                            Catch ex As Exception
                            Finally
                                gp_CloseReader(rd1)
                            End Try
                            If ldr_row("ProjIDJoint") = "" Then
                                ldr_row("ProjIDJoint") = strbProjIDs
                            End If

                            ' Joint invoices show JOINT INV in place of a project id and use the
                            ' joint template, or the ViewState default when that is blank.
                            ldr_row(4) = "JOINT INV"
                            ldr_row(16) = fs_JointInvFile
                            If Trim(ldr_row(16)) = "" Then ldr_row(16) = Me.ViewState("gs_JointInvDef")
                            ldr_row(24) = ""
                        End If
                        ldr_row(21) = rdr("cEmail_Invoice") & ""
                        ' The invoice date is kept as short-date text for display.
                        If Not IsDBNull(ldr_row(3)) Then ldr_row(3) = Format(ldr_row(3), "short date")
                        ' lb_IsVoid is False on the first pass and True on the archive passes,
                        ' which marks archived rows as void.
                        If lb_IsVoid Then
                            ldr_row("IsVoid") = -1
                        Else
                            ldr_row("IsVoid") = 0
                        End If
                        ldr_row("IsDraft") = rdr("cIsDraft")

                        ldr_row(29) = rdr("cAmount")
                        If IsDBNull(ldr_row(29)) Then ldr_row(29) = 0
                        ldr_row(30) = rdr("cMST")
                        If IsDBNull(ldr_row(30)) Then ldr_row(30) = 0
                        ldr_row(31) = rdr("cMET")
                        If IsDBNull(ldr_row(31)) Then ldr_row(31) = 0
                        ldr_row(32) = rdr("cTotalTax")
                        If IsDBNull(ldr_row(32)) Then ldr_row(32) = 0
                        Dim ld_date As Date
                        ' ld_date keeps its default value when the invoice has no date;
                        ' ff_getDueDate receives the joint flag, project, client and that date.
                        If Not IsDBNull(rdr("cTransactionDate")) Then ld_date = rdr("cTransactionDate")
                        If rdr("cTransactionJointInv") Then

                            ldr_row(33) = ff_getDueDate(True, rdr("cProjectID") & "", rdr("cClientID") & "", ld_date)
                        Else
                            ldr_row(33) = ff_getDueDate(False, rdr("cProjectID") & "", rdr("cClientID") & "", ld_date)
                        End If

                        ' Column 34 is days past due and is never negative: a due date of 1 March
                        ' read on 11 March gives 10, while a due date of today or later gives 0.
                        If DateDiff(DateInterval.Day, ldr_row(33), Today()) > 0 Then
                            ldr_row(34) = DateDiff(DateInterval.Day, ldr_row(33), Today())
                        Else
                            ldr_row(34) = 0
                        End If

                        ldr_row("ProjectManager") = rdr("ProjectManager")

                        ' Blank or Null aggregates become 0, since a Null value converts to empty
                        ' text here.
                        ldr_row("Retainage") = IIf(rdr("cRetainageAmount").ToString.Trim = "", "0", rdr("cRetainageAmount"))
                        ldr_row("RetainagePaid") = IIf(rdr("cRetainagePayAmt").ToString.Trim = "", "0", rdr("cRetainagePayAmt"))
                        ldr_row("FixedFee") = IIf(rdr("cFixedFee").ToString.Trim = "", "0", rdr("cFixedFee"))

                        ldr_row("ApprovalStatus") = rdr("cApprovalStatus") & ""
                        ldr_row("SubmittedBy") = rdr("cSubmittedBy") & ""
                        ldr_row("ApprovedBy") = rdr("cApprovedBy") & ""
                        ldr_row("LastPrintedOn") = rdr("cLastPrintedOn") & ""
                        ldr_row("LastEmailedOn") = rdr("cLastEmailedOn") & ""
                        ldr_row("ReferenceNum") = rdr("cReferenceNum") & ""
                        ldr_row("RFNumber") = rdr("cRFNumber") & ""

                        ldr_row("ProjectPO") = rdr("cProjectPO") & ""


                        ldr_row("ServiceAmt") = rdr("cServiceAmt")
                        If IsDBNull(ldr_row("ServiceAmt")) Then ldr_row("ServiceAmt") = 0
                        ldr_row("ExpAmt") = rdr("cExpAmt")
                        If IsDBNull(ldr_row("ExpAmt")) Then ldr_row("ExpAmt") = 0
                        ldr_row("TransactionInvDiscount") = rdr("cTransactionInvDiscount")
                        If IsDBNull(ldr_row("TransactionInvDiscount")) Then ldr_row("TransactionInvDiscount") = 0

                        ldr_row("InvRetainerAmtApplied") = rdr("cInvRetainerAmtApplied")
                        If IsDBNull(ldr_row("InvRetainerAmtApplied")) Then ldr_row("InvRetainerAmtApplied") = 0

                        ' For late-fee invoices the type is Standard and, when no template is set
                        ' yet, the finance-charge template path is used.
                        ldr_row("IsLateFeeInvoice") = IIf(IsDBNull(rdr("IsLateFeeInvoice")), 0, rdr("IsLateFeeInvoice"))
                        If ldr_row("IsLateFeeInvoice") = -1 Then
                            ldr_row(15) = "Standard"
                            If ldr_row("InvFile") & "" = "" Then
                                fs_ProjectInvoiceFile = "Manual Invoices\Finance Charge Invoice.rpc"
                                ldr_row(16) = fs_ProjectInvoiceFile
                            End If
                        End If
                        ldr_row("ProjectIRateDays") = rdr("cProjectIRateDays") & ""

                        ' Any row still without a template gets one from gf_GetInvoiceTemplate for
                        ' its project and invoice number.
                        If ldr_row("InvFile") & "" = "" Then
                            ldr_row("InvFile") = gf_GetInvoiceTemplate(rdr("cProjectID") & "", rdr("TransactionInvNum"))
                        End If

                        ldr_row("Other1") = rdr("cOther1") & ""
                        ldr_row("Other2") = rdr("cOther2") & ""
                        ldr_row("Other3") = rdr("cOther3") & ""
                        ldr_row("Other4") = rdr("cOther4") & ""
                        ldr_row("Other5") = rdr("cOther5") & ""
                        ldr_row("CustomInvoiceNumber") = rdr("CustomInvoiceNumber") & ""
                        If Not IsDBNull(rdr("ClassID")) Then
                            ldr_row("ClassID") = rdr("ClassID")
                        Else
                            ldr_row("ClassID") = DBNull.Value
                        End If

                        If Not IsDBNull(rdr("ARAccountID")) Then
                            ldr_row("ARAccountID") = rdr("ARAccountID")
                        Else
                            ldr_row("ARAccountID") = DBNull.Value
                        End If
                        dtIR.Rows.Add(ldr_row)

                    End If
                End While
            Catch ex As Exception
                ' Read errors go on to the outer handler, which logs them, and the Finally closes
                ' the reader either way.
                Throw
            Finally
                gp_CloseReader(rdr)
            End Try
' The table goes back to session only when it has rows. The grid is then bound from session and
' reset to page 0 with nothing selected.
m1:         If dtIR IsNot Nothing AndAlso dtIR.Rows.Count > 0 Then
                Session("dtIR") = dtIR
            End If
            gridIR.CurrentPageIndex = 0
            gridIR.SelectedIndex = -1
            BindGrid(gridIR, Session("dtIR"))
            gridIR.SelectedIndex = -1

            ' The invoice number column and colour coding are applied after each bind, so they
            ' match the rows of the latest pass.
            fp_FillInvNoGridColumn()
            fp_ApplyColorCode()

            ' Void-only: live rows are cleared and the same aggregate query is rerun with
            ' TransactionTable renamed to TransactionArchive, so the list holds only archived
            ' invoices.
            If lb_Void Then
                If Not dtIR Is Nothing Then
                    dtIR.Rows.Clear()
                End If

                ls_table = "TransactionArchive"
                ls_space = ls_space.Replace("TransactionTable", "TransactionArchive")
                LS_fields = LS_fields.Replace("TransactionTable", "TransactionArchive")
                ' Each flag is cleared before jumping back, so each branch runs at most once and
                ' the method ends once both flags are False. The counting query before m0 is not
                ' rerun for the archive.
                lb_Void = False


                lb_IsVoid = True
                GoTo m0
            ElseIf lb_RetriveVoid Then
                If Not dtIR Is Nothing AndAlso chkVoidInvoicesOnly.Checked Then
                    dtIR.Rows.Clear()
                End If


                ls_table = "TransactionArchive"
                ls_space = ls_space.Replace("TransactionTable", "TransactionArchive")
                LS_fields = LS_fields.Replace("TransactionTable", "TransactionArchive")
                lb_RetriveVoid = False


                lb_IsVoid = True
                GoTo m0

            End If

        Catch ex As Exception
            ' Any error from filtering, querying or binding is logged and not raised to the
            ' caller.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(rdr)
        End Try

    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value fits inside a quoted SQL literal: O'Neil becomes
    ''' O''Neil. Nothing gives an empty string.
    ''' </summary>
    Private Function fp_SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Removes every '#' so the value can sit between the # delimiters of the non-SQL date literal.
    ''' Nothing gives an empty string.
    ''' </summary>
    Private Function fp_SqlDateText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("#", "")
    End Function


#End Region
End Class
