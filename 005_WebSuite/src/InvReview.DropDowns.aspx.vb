' Builds the invoice review page's session-held data structures and lookup lists. One routine
' defines the empty schema of the review grid table and stores it in Session("dtIR"). Another
' fixes list box and text box sizes and wires the change-invoice link. A third binds the two group
' list boxes and stores client, project, employee and group lookup tables in Session, all built by
' one query-building function. Those queries depend on session settings (data provider, security,
' user filters, sort fields) that must already be set; invoice-number lists come from a shared SQL
' builder that separates draft from final invoices.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing.Color
Imports System.Data.OleDb
Imports System.Math


Partial Public Class InvReview
    Inherits BasePage

#Region " Page Variables "

#End Region

#Region " Page Procedures "
    ''' <summary>
    ''' Defines the review grid's schema only, with no rows; columns added without a type default to
    ''' String, so only the listed Decimal, DateTime, Boolean and Int32 columns hold typed values.
    ''' </summary>
    Private Sub fp_CreateGridTable()
        'Create the Table
        Dim dt As New DataTable("IR")

        'Create the Columns
        With dt.Columns
            .Add("Inv")
            .Add("Sta")
            .Add("Inv#")
            .Add("Date", Type.GetType("System.DateTime"))
            .Add("Project ID")
            .Add("Project Name")
            .Add("Net Amount", Type.GetType("System.Decimal"))
            .Add("TransactionID")
            .Add("TransactionInvSendBill")
            .Add("TransactionJointInv")
            .Add("Row", Type.GetType("System.Decimal"))
            .Add("Memo")
            .Add("Paid", Type.GetType("System.Decimal"))
            .Add("Balance", Type.GetType("System.Decimal"))
            .Add("Late Fee", Type.GetType("System.Decimal"))
            .Add("InvType")
            .Add("InvFile")
            .Add("StatementType")
            .Add("StatementFile")
            .Add("JointInvType")
            .Add("JointInvFile")
            .Add("EmailFlag")
            .Add("Client ID")
            .Add("Emp ID")
            .Add("ProjectIRateDays")
            .Add("ProjectIRate")
            .Add("ProjectConType")
            .Add("LateFeeRecd")
            .Add("ProjIDJoint")
            ' New rows get an empty string here instead of DBNull, so code reading ProjIDJoint can
            ' compare it to "" without a null check.
            dt.Columns("ProjIDJoint").DefaultValue = ""
            .Add("Amount", Type.GetType("System.Decimal"))
            .Add("MST", Type.GetType("System.Decimal"))
            .Add("MET", Type.GetType("System.Decimal"))
            .Add("Total Tax", Type.GetType("System.Decimal"))
            .Add("Due Date", Type.GetType("System.DateTime"))
            .Add("OverDue")
            .Add("IsVoid", Type.GetType("System.Boolean"))
            .Add("IsManualInv", Type.GetType("System.Int32"))
            .Add("ProjectManager")
            .Add("Retainage", Type.GetType("System.Decimal"))
            .Add("RetainagePaid", Type.GetType("System.Decimal"))
            .Add("FixedFee", Type.GetType("System.Decimal"))
            .Add("IsDraft", Type.GetType("System.Int32"))
            .Add("ApprovalStatus")
            .Add("SubmittedBy")
            .Add("ApprovedBy")
            .Add("LastPrintedOn")
            .Add("LastEmailedOn")
            .Add("ReferenceNum")
            .Add("RFNumber")
            .Add("ServiceAmt")
            .Add("ExpAmt")
            .Add("TransactionInvDiscount")
            .Add("InvRetainerAmtApplied")
            .Add("IsLateFeeInvoice", Type.GetType("System.Int32"))
            .Add("ProjectPO")
            .Add("Other1")
            .Add("Other2")
            .Add("Other3")
            .Add("Other4")
            .Add("Other5")
            .Add("CustomInvoiceNumber")
            .Add("ClassID")
            .Add("ARAccountID")

        End With
        ' The empty table is kept in Session("dtIR"), where it persists across postbacks for the
        ' user's session.
        Session("dtIR") = dt
    End Sub
    Private Sub fp_SetControlSizes()
        lbInvNo.Style.Add("width", "194px")
        lbInvNo.Style.Add("height", "128px")
        lbProject.Style.Add("width", "310px")
        lbProject.Style.Add("height", "128px")
        lbClient.Style.Add("width", "310px")
        lbClient.Style.Add("height", "128px")
        lbCG.Style.Add("width", "310px")
        lbCG.Style.Add("height", "128px")
        lbPG.Style.Add("width", "310px")
        lbPG.Style.Add("height", "128px")
        lbPM.Style.Add("width", "310px")
        lbPM.Style.Add("height", "128px")

        txtInvNo.Style.Add("width", "138px")
        txtProj.Style.Add("width", "138px")
        txtClient.Style.Add("width", "138px")
        txtPG.Style.Add("width", "138px")
        txtCG.Style.Add("width", "138px")
        txtPM.Style.Add("width", "138px")

        ' The script opens InvoiceChange.aspx in a fixed-size popup and returns false, which
        ' cancels the link's own postback.
        LnkBtnChangeInvoice.Attributes.Add("onclick", "javascript:var Nwnd= window.open('InvoiceChange.aspx','InvoiceChange','status=0,top=200,left=50,toolbar=0,width=710,height=400,scrollbars=0,resizable=0');Nwnd.focus();return false;")

    End Sub
    ''' <summary>
    ''' Only the two group lists are bound directly here; the client, project, employee and group
    ''' tables are parked in Session so later lookups can read them without querying again.
    ''' </summary>
    Private Sub fp_FloodDropDownCombos()
        'ProjectGroup Control
        lbPG.DataSource = ff_GetDropDownDataTable("PG")
        lbPG.DataBind()

        'ClientGroup Control
        lbCG.DataSource = ff_GetDropDownDataTable("CG")
        lbCG.DataBind()

        Session("InvReviewClientTableAJAX") = ff_GetDropDownDataTable("Client")
        Session("InvReviewProjectTableAJAX") = Nothing
        Session("InvReviewProjectTableAJAX") = ff_GetDropDownDataTable("Project")
        Session("InvReviewEmployeeTableAJAX") = ff_GetDropDownDataTable("PM")
        Session("InvReviewClientGrpTableAJAX") = ff_GetDropDownDataTable("CG")
        Session("InvReviewProjGrpTableAJAX") = ff_GetDropDownDataTable("PG")
    End Sub
    ''' <summary>
    ''' Each case returns a single column named ID holding "code |. name", e.g. ProjectID "P100" and
    ''' name "Main St" give "P100 |. Main St". An unrecognised tableName matches no case and returns
    ''' Nothing.
    ''' </summary>
    Private Function ff_GetDropDownDataTable(ByVal tableName As String) As DataTable
        '*******************************************************************************
        '  Purpose: Create Datatable For Controls that are being utilized by FindRec 
        '           routine

        Dim strFilter As String = String.Empty
        Dim strEmp As String
        Dim dt As DataTable
        ' When the Filters box is unchecked, the saved per-user employee, project and client
        ' filter lists are neither read nor applied.
        Dim bFilters As Boolean = chkFilters.Checked
        Dim cnDropDown As OleDbConnection = Session("cnGlobal")

        Dim strUser As String = UCase(Session("gs_UserID"))
        Dim i As Integer = 0
        dt = Nothing

        Select Case tableName
            Case "PM"
                'Create Datatable used with Employee Combo box
                strFilter = "SELECT EmployeeID + ' |. ' + EmpFName + ' ' + EmpLName as ID FROM Employee "
                strFilter = strFilter & "WHERE IsSub=0 "

                If Session("gs_EmpFilter") <> "" Then
                    strEmp = CStr(Session("gs_EmpFilter") & "")
                    ' The stored employee filter names columns through ExpenseLog. or TimeEntry.,
                    ' but this query reads only Employee, so those qualifiers are stripped; the
                    ' fragment must carry its own AND because it follows "IsSub=0 " directly.
                    strEmp = strEmp.Replace("ExpenseLog.", "")
                    strEmp = strEmp.Replace("TimeEntry.", "")
                    strFilter = strFilter & strEmp
                End If

                If bFilters Then
                    Session("fs_EmployeeFilterList") = gf_GetSettings(cnDropDown, "EMP_FILTERS", , , strUser)
                    If Session("fs_EmployeeFilterList") <> "" Then
                        strFilter = strFilter & "AND (EmployeeID IN (" & Session("fs_EmployeeFilterList") & ")) "
                    End If
                End If

                ' A blank sort field falls back to the ID column and is saved back to Session, so
                ' later calls reuse the default.
                If Session("IR_EmployeeListSortField") = "" Then
                    Session("IR_EmployeeListSortField") = "EmployeeID"
                End If
                strFilter = strFilter & "ORDER BY " & Session("IR_EmployeeListSortField") & ";"

                dt = gf_GetDataTable(cnDropDown, strFilter, , , i)


            Case "PG"

                ' Jet and the other provider spell the null test differently; both turn a null
                ' group name into '', so the concatenated ID is not null for groups without a
                ' name.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strFilter = "SELECT PGID + ' |. ' + IIF(ISNULL(PGName),'',PGName) AS ID FROM ProjectGroup  "
                Else
                    strFilter = "SELECT PGID + ' |. ' + ISNULL(PGName,'') AS ID FROM ProjectGroup  "
                End If

                dt = gf_GetDataTable(cnDropDown, strFilter, , , i)


            Case "Project"

                strFilter = "SELECT ProjectID + ' |. ' + ProjectName as ID FROM Project  "


                'Add inner join to employee control table
                If Session("giIR_SkipEmployeeControl") = False And
                                    Session("gb_SecurityOn") = True And
                                    Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ' Single quotes in the user ID are doubled so the value stays inside its SQL
                    ' string literal.
                    strFilter = strFilter & " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                    strFilter = strFilter & " ON Project.ProjectID = EC.ControlID "
                End If

                If bFilters Then
                    Session("fs_ProjectFilterList") = gf_GetSettings(cnDropDown, "PROJ_FILTERS", , , strUser)
                    Dim sTemp As String = CStr(Session("fs_ProjectFilterList"))
                    ' A trailing comma is stripped before use, e.g. "'P1','P2'," becomes
                    ' "'P1','P2'", giving " WHERE (ProjectID IN('P1','P2')) ".
                    If sTemp.EndsWith(",") Then sTemp = sTemp.Substring(0, sTemp.Length - 1)
                    Session("fs_ProjectFilterList") = sTemp
                    If Session("fs_ProjectFilterList") <> "" Then
                        ' This WHERE comes after the optional join, and the project query has no
                        ' earlier WHERE, so one clause is enough.
                        strFilter = strFilter & " WHERE (ProjectID IN(" & Session("fs_ProjectFilterList") & ")) "
                    End If
                End If

                If Session("IR_ProjectListSortField") = "" Then
                    Session("IR_ProjectListSortField") = "ProjectID"
                End If
                strFilter = strFilter & " ORDER BY " & Session("IR_ProjectListSortField") & ";"

                dt = gf_GetDataTable(cnDropDown, strFilter, , , i)


            Case "Client"

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strFilter = "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS ID FROM Client  "
                Else
                    strFilter = "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS ID FROM Client  "
                End If

                'Add inner join to employee control table
                If Session("giIR_SkipEmployeeControl") = False And
                                    Session("gb_SecurityOn") = True And
                                    Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ' Restricts clients to those owning at least one project the user controls;
                    ' DISTINCT keeps a client with several such projects from appearing more than
                    ' once.
                    strFilter = strFilter & "INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN "
                    strFilter = strFilter & "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                    strFilter = strFilter & "EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                    strFilter = strFilter & "ON Project.ProjectID = EC2.ControlID) EC "
                    strFilter = strFilter & "ON Client.ClientID = EC.ClientID "
                End If

                If bFilters Then
                    Session("fs_ClientFilterList") = gf_GetSettings(cnDropDown, "CLIENT_FILTERS", , , strUser)
                    If Session("fs_ClientFilterList") <> "" Then
                        strFilter = strFilter & " WHERE (Client.ClientID IN(" & Session("fs_ClientFilterList") & ")) "
                    End If
                End If

                If Session("IR_ClientListSortField") = "" Then
                    Session("IR_ClientListSortField") = "ClientID"
                End If

                ' The sort field is qualified with Client. because the joined subquery also
                ' exposes a ClientID column.
                strFilter = strFilter & " ORDER BY Client." & Session("IR_ClientListSortField") & ";"

                dt = gf_GetDataTable(cnDropDown, strFilter, , , i)


            Case "CG"

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strFilter = "SELECT CGID + ' |. ' + IIF(ISNULL(CGName),'',CGName) AS ID FROM ClientGroup  "
                Else
                    strFilter = "SELECT CGID + ' |. ' + ISNULL(CGName,'') AS ID FROM ClientGroup  "
                End If

                dt = gf_GetDataTable(cnDropDown, strFilter, , , i)
        End Select
        Return dt
    End Function
    Private Sub fp_FillInvoiceCombos(ByVal isDraft As Boolean)
        Dim strFilter As String = InvoiceNumbersSQL(isDraft)
        ' Session("MaximumRecords") fills the argument that the dropdown queries pass as 0, and
        ' the result is kept in Session for the invoice-number lookup.
        Session("InvReviewInvoiceTableAJAX") = gf_GetDataTable(Session("cnGlobal"), strFilter, , , Session("MaximumRecords"))
    End Sub

    ''' <summary>The invoice numbers, of the draft invoices with isDraft, else of the final ones.</summary>
    Friend Shared Function InvoiceNumbersSQL(ByVal isDraft As Boolean) As String
        Dim strFilter As String
        If isDraft Then
            ' Drafts are matched on -1 only, while the final list also takes rows whose IsDraft is
            ' null, so invoices without a draft flag count as final.
            strFilter = " SELECT Distinct(TransactionInvNum) AS ID From TransactionTable WHERE TransactionInvNum <> '0' AND isDraft = -1 ORDER BY TransactionInvNum;"
        Else
            strFilter = " SELECT Distinct(TransactionInvNum) AS ID From TransactionTable WHERE TransactionInvNum <> '0'  AND ((IsDraft = 0) Or (IsDraft Is Null)) ORDER BY TransactionInvNum;"
        End If
        Return strFilter
    End Function

#End Region

End Class
