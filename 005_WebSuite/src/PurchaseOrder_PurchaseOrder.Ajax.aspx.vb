Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Web.UI.WebControls.WebControl
Imports System.Data.OleDb
Imports System.Math
Imports BQTimeLock2017Netx64
Imports Microsoft.CSharp
Imports System.CodeDom.Compiler
Imports System.CodeDom
Imports System.Data.SqlClient
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Server

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage



    ''' <summary>
    ''' Builds the lookup list for the ship-to textbox according to the ship-to type and stores it
    ''' in Session. It also wires the textbox's onkeyup to GetItems with the same session key, so
    ''' the key strings must match. The employee-control join is added only when skipping is off,
    ''' security is on and the user is not SUPERVISOR. lsTemp and dt are not declared in this
    ''' method.
    ''' </summary>
    Public Sub fp_SetAjaxAttributes()
        Dim lsClientStatus As String
        Dim lsProjectStatus As String
        Select Case cmbShipTo.SelectedIndex
            Case 0
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' Each entry has the form "ClientID |. Company". A NULL company gives, for
                    ' example, "C01 |. ". JET uses IIF(ISNULL(x)) and other providers use the
                    ' two-argument ISNULL.
                    lsTemp = "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS ID FROM Client "
                Else
                    lsTemp = "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS ID FROM Client "
                End If

                ' This limits the list to clients that have at least one project the user controls
                ' (ControlType 1). Single quotes in the user ID are doubled before it is embedded.
                If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsTemp = lsTemp & "INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN "
                    lsTemp = lsTemp & "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                    lsTemp += "EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                    lsTemp = lsTemp & "ON Project.ProjectID = EC2.ControlID) EC "
                    lsTemp = lsTemp & "ON Client.ClientID = EC.ClientID "

                End If
                ' Inactive clients are always excluded. The optional filter below is appended with
                ' AND because this clause already opens the WHERE.
                lsTemp = lsTemp & " WHERE Status <> 'InActive' "

                ' The per-user CLIENT_FILTERS setting is placed unaltered inside IN( ), so its
                ' text forms the whole list. It applies only when chkFilters is checked and the
                ' setting is not empty.
                lsClientStatus = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")), False)

                If chkFilters.Checked = True Then
                    If lsClientStatus <> ""
                        lsTemp = lsTemp & "AND Client.ClientID IN(" & lsClientStatus & ") "
                    End If
                End If
                lsTemp = lsTemp & " ORDER BY Client.ClientID;"

                dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsTemp, 1, 10, Session("MaximumRecords"), True)
                Session("cClientTableAjax") = dt
                txtShipToAjx.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'cClientTableAjax',true)")

            ' Contacts get no status filter and no ORDER BY. Their filter opens with WHERE because
            ' the base query from ClientContactsSQL has none, and it ends the statement with ";".
            Case 1
                lsTemp = ClientContactsSQL()
                If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsTemp = lsTemp & "INNER JOIN (SELECT DISTINCT CLIENTID FROM Project INNER JOIN "
                    lsTemp = lsTemp & "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 and EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                    lsTemp = lsTemp & "ON Project.ProjectID = EC2.ControlID) EC "
                    lsTemp = lsTemp & "ON ClientContact.ClientID = EC.ClientID "
                End If
                lsClientStatus = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                If chkFilters.Checked = True Then
                    If lsClientStatus <> ""
                        lsTemp = lsTemp & "WHERE ClientContact.ClientID IN(" & lsClientStatus & ");"
                    End If
                End If
                dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsTemp, 1, 10, Session("MaximumRecords"), True)
                Session("POcClientContactTableAjax") = dt
                txtShipToAjx.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'POcClientContactTableAjax',true)")
            Case 2
                ' This test is for "SQL", not "JET", so every other provider gets the & form with
                ' a double-quoted separator.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsTemp = "SELECT   ProjectID + ' |. ' + coalesce(ProjectName,'')  as ID "
                Else
                    lsTemp = "SELECT  ProjectID & "" |. "" & ProjectName  as ID "
                End If

                lsTemp = lsTemp & " FROM Project "
                If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsTemp = lsTemp + " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                    lsTemp = lsTemp + " ON Project.ProjectID = EC.ControlID "
                End If
                ' Projects with a NULL status count as active.
                lsTemp = lsTemp + " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "

                lsProjectStatus = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                ' A trailing comma is trimmed from the project filter, for example "'P1','P2',"
                ' becomes "'P1','P2'". The client filter gets no such trim.
                If lsProjectStatus.EndsWith(",") Then
                    lsProjectStatus = lsProjectStatus.Substring(0, lsProjectStatus.Length - 1)
                End If

                If chkFilters.Checked = True Then
                    If lsProjectStatus <> ""
                        lsTemp = lsTemp & "AND ProjectID IN(" & lsProjectStatus & ") "
                    End If
                End If
                lsTemp = lsTemp & " ORDER BY ProjectID;"

                ' ASP.NET session keys are case-insensitive, so "CnGlobal" reads the same
                ' connection as "cnGlobal".
                dt = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), lsTemp, 1, 10, Session("MaximumRecords"), True)
                Session("cProjectTableAjax") = dt
                txtShipToAjx.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'cProjectTableAjax',true)")
            ' The custom type loads no list and gets no onkeyup, but the onblur and autocomplete
            ' attributes below are still added.
            Case 3
        End Select
        txtShipToAjx.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtShipToAjx')")
        txtShipToAjx.Attributes.Add("autocomplete", "off")

    End Sub

    ''' <summary>The client contacts, each as "CliConID |. company" (the ship-to list's query before its joins and filter).</summary>
    Friend Shared Function ClientContactsSQL() As String
        Dim lsTemp As String
        ' The provider is read through HttpContext.Current because this Shared method has no page
        ' instance. The returned query has no WHERE, so callers append joins and then a WHERE.
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
            lsTemp = "SELECT  CliConID + ' |. ' + IIF(ISNULL(CliConCompany),'',CliConCompany) AS ID"
        Else
            lsTemp = "SELECT  CliConID + ' |. ' + ISNULL(CliConCompany,'') as ID "
        End If
        ' The leading space is needed because the JET select text ends in "AS ID" with no trailing
        ' space.
        lsTemp = lsTemp & " FROM ClientContact "
        Return lsTemp
    End Function

    
    ''' <summary>
    ''' For ship-to types 0 to 2 with a non-blank ID, fills txtShipAddress from the matching table's
    ''' address columns. It then reloads the projects offered for detail lines: the client ID for
    ''' type 0, or the contact's ClientID for type 1. Otherwise it passes " ". fp_SetDetailsPanel
    ''' and the focus change run after the Try, so they happen even when the lookups fail.
    ''' </summary>
    Protected Sub txtShipToAjx_TextChanged(sender As Object, e As EventArgs) Handles txtShipToAjx.TextChanged

        Dim lsSql As String = ""
        ' Single quotes are doubled once here, and the result is reused in every query below.
        Dim lsShipToID As String = txtShipToAjx.Text.Trim().Replace("'", "''")

        Try
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim() <> "" Then
                'If the combobox is set to client and the textbox is filled in then repopulate the
                'ship_to address.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' The providers format the address differently. In the JET form, ClientStreet
                    ' is followed directly by the next part with no space, and Zip gets none. The
                    ' other form adds a space after every non-null part.
                    lsSql = "Select Client.ClientStreet & IIF(ISNULL(Client.ClientStreet2),'',Client.ClientStreet2 & ' ') & IIF(ISNULL(Client.ClientCity),'',Client.ClientCity & ' ')  &  IIF(ISNULL(Client.ClientState),'',Client.ClientState & ' ') &  IIF(ISNULL(Client.ClientZip),'',Client.ClientZip)"
                    lsSql = lsSql & " FROM Client WHERE Client.ClientID='" & lsShipToID & "';"
                Else
                    lsSql = "SELECT CASE WHEN Client.ClientStreet IS NULL THEN '' ELSE Client.ClientStreet + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Client.ClientStreet2 IS NULL THEN '' ELSE Client.ClientStreet2 + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Client.ClientCity IS NULL THEN '' ELSE Client.ClientCity + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Client.ClientState IS NULL THEN '' ELSE Client.ClientState + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Client.ClientZip IS NULL THEN '' ELSE Client.ClientZip + ' ' END  "
                    lsSql = lsSql & " FROM Client WHERE Client.ClientID='" & lsShipToID & "';"
                End If
                'Populate the ShipTo Address textbox
                txtShipAddress.Text = gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"))
            End If

           
            If cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim() <> "" Then
                'If the combobox is set to client contact and the textbox is filled in then repopulate the
                'ship_to address.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' The contact address starts with the company name, which in the JET form is
                    ' also followed directly by the street.
                    lsSql = "Select ClientContact.CliConCompany & IIF(ISNULL(ClientContact.CliConStreet),'',ClientContact.CliConStreet & ' ') & IIF(ISNULL(ClientContact.CliConStreet2),'',ClientContact.CliConStreet2 & ' ') & IIF(ISNULL(ClientContact.CliConCity),'',ClientContact.CliConCity & ' ')  &  IIF(ISNULL(ClientContact.CliConState),'',ClientContact.CliConState & ' ') &  IIF(ISNULL(ClientContact.CliConZip),'',ClientContact.CliConZip)"
                    lsSql = lsSql & " FROM ClientContact WHERE ClientContact.CliConID='" & lsShipToID & "';"
                Else
                    lsSql = "SELECT CASE WHEN ClientContact.CliConCompany IS NULL THEN '' ELSE ClientContact.CliConCompany + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN ClientContact.CliConStreet IS NULL THEN '' ELSE ClientContact.CliConStreet + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN ClientContact.CliConStreet2 IS NULL THEN '' ELSE ClientContact.CliConStreet2 + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN ClientContact.CliConCity IS NULL THEN '' ELSE ClientContact.CliConCity + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN ClientContact.CliConState IS NULL THEN '' ELSE ClientContact.CliConState + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN ClientContact.CliConZip IS NULL THEN '' ELSE ClientContact.CliConZip + ' ' END  "
                    lsSql = lsSql & " FROM ClientContact WHERE ClientContact.CliConID='" & lsShipToID & "';"
                End If
                'Populate the ShipTo Address textbox
                txtShipAddress.Text = gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"))
            End If
            If cmbShipTo.SelectedIndex = 2 And txtShipToAjx.Text.Trim() <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSql = "Select Project.ProjectStreet & IIF(ISNULL(Project.ProjectStreet2),'',Project.ProjectStreet2 & ' ') & IIF(ISNULL(Project.ProjectCity),'',Project.ProjectCity & ' ')  &  IIF(ISNULL(Project.ProjectState),'',Project.ProjectState & ' ') &  IIF(ISNULL(Project.ProjectZip),'',Project.ProjectZip)"
                    lsSql = lsSql & " FROM Project WHERE Project.ProjectID='" & lsShipToID & "';"
                Else
                    lsSql = "SELECT CASE WHEN Project.ProjectStreet IS NULL THEN '' ELSE Project.ProjectStreet + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Project.ProjectStreet2 IS NULL THEN '' ELSE Project.ProjectStreet2 + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Project.ProjectCity IS NULL THEN '' ELSE Project.ProjectCity + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Project.ProjectState IS NULL THEN '' ELSE Project.ProjectState + ' ' END  "
                    lsSql = lsSql & "+ CASE WHEN Project.ProjectZip IS NULL THEN '' ELSE Project.ProjectZip + ' ' END  "
                    lsSql = lsSql & " FROM Project WHERE Project.ProjectID='" & lsShipToID & "';"
                End If

                'Populate the ShipTo Address textbox
                txtShipAddress.Text = gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"))
            End If

            ' The project ID box is cleared only for types 0 and 1, so a project chosen for the
            ' previous client is not kept. Blank text or types 2 and 3 pass " " and leave the box
            ' as it is.
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim() <> "" Then
                txtProjectIDajxForPoDet.Text = ""
                fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim())
            ElseIf cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim() <> "" Then
                txtProjectIDajxForPoDet.Text = ""
                ' The contact's ClientID is looked up by CliConID so that the project list follows
                ' the contact's client.
                fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & lsShipToID & "'", Session("cnGlobal")))
            Else
                fp_FillProjectsForPoDetails(" ")
            End If

        Catch ex As Exception
            ' The error is logged and the user is alerted, after which execution continues below.
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("The ship-to address and project list could not be loaded.", "alert", False, "MID", "Information")
        End Try
        fp_SetDetailsPanel()
        cmbPaymentTerm.Focus()

    End Sub


End Class
