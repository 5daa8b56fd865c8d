' Builds the lookup data behind the purchase order page: the project list for detail lines, the PO
' number list and the ship-to label. Each query is assembled as a string in the dialect named by
' Session("gs_DataProvider"). With "SQL" it uses + concatenation and quoted GUIDs; otherwise it
' uses & and {guid} literals. The query runs through gf_GetDataTable, and the table is stored
' under a session key for the page's ajax lists. Loading a previous PO goes through
' ff_GetPreviousPONOs, which clears the form, fills the order and refreshes the PO list. It then
' rebuilds the project list for the ship-to client. The class-level lsTemp and dt fields carry the
' query and result between steps.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage


    ''' <summary>
    ''' An empty or blank client ID lists every active project; any other value limits the list to
    ''' that client. The result replaces Session("cProjectTableAjaxForPoDetails"). The same branch
    ''' also wires the full-list button so its popup gets the same filter and client arguments.
    ''' </summary>
    Private Sub fp_FillProjectsForPoDetails(ByVal sClientID As String)
        Dim sFilters As String = String.Empty
        If sClientID.Trim = String.Empty Then
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' coalesce keeps a null ProjectName from nulling the whole ID, so project P100
                ' with no name still yields "P100 |. ".
                lsTemp = "SELECT   ProjectID + ' |. ' + coalesce(ProjectName,'')  as ID "
            Else
                lsTemp = "SELECT  ProjectID & "" |. "" & ProjectName  as ID "
            End If

            lsTemp += " FROM Project "
            ' The join keeps only projects linked to the user in EmployeeControl with ControlType
            ' 1. It is skipped when employee control is bypassed, security is off, or the user is
            ' SUPERVISOR in any letter case.
            If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                lsTemp = lsTemp + " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC "
                lsTemp += " ON Project.ProjectID = EC.ControlID "
            End If
            lsTemp += " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "

            ' PROJ_FILTERS is read per user and dropped into IN(...) as it stands, so a trailing
            ' comma is cut first: "'P1','P2'," becomes "'P1','P2'". It only applies when
            ' chkFilters is checked and the setting is non-empty.
            Dim strSQLWhereFilterOnly As String = gf_GetSettings(Session("cnGlobal"), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
            If strSQLWhereFilterOnly.EndsWith(",") Then strSQLWhereFilterOnly = strSQLWhereFilterOnly.Substring(0, strSQLWhereFilterOnly.Length - 1)

            If chkFilters.Checked AndAlso strSQLWhereFilterOnly <> "" Then
                lsTemp = lsTemp & "AND ProjectID IN(" & strSQLWhereFilterOnly & ") "
            End If
            lsTemp += " ORDER BY ProjectID;"

            ' flts mirrors chkFilters so the full-list popup applies the same project filter as
            ' this list.
            If chkFilters.Checked = True Then
                ImgListprojectForPoDet.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtProjectIDajxForPoDet');")
            Else
                ImgListprojectForPoDet.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtProjectIDajxForPoDet');")
            End If


        Else
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsTemp = "SELECT ProjectID + ' |. ' + coalesce(ProjectName,'') as ID "
            Else
                lsTemp = "SELECT ProjectID & "" |. "" & ProjectName as ID "
            End If
            lsTemp += " FROM Project "
            If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                lsTemp = lsTemp + " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC "
                lsTemp += " ON Project.ProjectID = EC.ControlID "
            End If

            ' Quotes in the client ID are doubled so a value like O'Neil stays inside its string
            ' literal.
            lsTemp = lsTemp + " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') and ClientID='" & sClientID.Replace("'", "''") & "' "
            Dim strSQLWhereFilterOnly As String = gf_GetSettings(Session("cnGlobal"), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
            If strSQLWhereFilterOnly.EndsWith(",") Then strSQLWhereFilterOnly = strSQLWhereFilterOnly.Substring(0, strSQLWhereFilterOnly.Length - 1)

            If chkFilters.Checked AndAlso strSQLWhereFilterOnly <> "" Then
                ' In the client branch the statement ends after the IN list and gets no ORDER BY.
                lsTemp = lsTemp & "AND ProjectID IN(" & strSQLWhereFilterOnly & "); "
            End If
            If chkFilters.Checked = True Then
                ' CLPS=True with a JavaScript-encoded ClntID tells the popup to restrict its list
                ' to this client.
                ImgListprojectForPoDet.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=True&CLPS=True&ClntID=" & HttpUtility.JavaScriptStringEncode(sClientID) & " &SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtProjectIDajxForPoDet');")
            Else
                ImgListprojectForPoDet.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=False&CLPS=True&ClntID=" & HttpUtility.JavaScriptStringEncode(sClientID) & " &SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','divFullList','txtProjectIDajxForPoDet');")
            End If
        End If

        Try
            ' Errors are swallowed, so on failure the session key keeps its previous table.
            ' Finally clears the shared dt field so it does not keep holding the table.
            dt = gf_GetDataTable(Session("CnGlobal"), lsTemp, 1, 10, Session("MaximumRecords"), True)
            Session("cProjectTableAjaxForPoDetails") = dt
        Catch ex As Exception
        Finally
            dt = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Switching the ship-to type invalidates the chosen address, so the address, memo and lookup
    ''' text are cleared. The lookup is re-enabled before the label is set, because the
    ''' custom-address case disables it again.
    ''' </summary>
    Protected Sub cmbShipTo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbShipTo.SelectedIndexChanged
        txtShipAddress.Text = ""
        TxtMemmo.Text = ""
        txtShipToAjx.Text = ""
        txtShipToAjx.Enabled = True
        fp_ToggleShipToLabelText()
        Session("SetShipToAddrs_AjxAttribs") = True
        fp_SetDetailsPanel()
    End Sub
    ''' <summary>
    ''' Index 0 is client, 1 client contact, 2 project and 3 custom address. The list button is
    ''' shown first so that leaving index 3 restores it.
    ''' </summary>
    Sub fp_ToggleShipToLabelText()
        ImgListShipToAddress.Visible = True
        If cmbShipTo.SelectedIndex = 0 Then
            lblShipTo.Text = Session("Client_CustomLabel") & ":"
        ElseIf cmbShipTo.SelectedIndex = 1 Then
            lblShipTo.Text = Session("ClientCon_CustomLabel") & ":"
        ElseIf cmbShipTo.SelectedIndex = 2 Then
            lblShipTo.Text = Session("gs_Project_CusLabels_0") & ":"
        ElseIf cmbShipTo.SelectedIndex = 3 Then
            lblShipTo.Text = "Custom Address"
            txtShipToAjx.Enabled = False
            ImgListShipToAddress.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The link text selects the action. If loading a previous PO returns False, the page drops
    ''' back to new mode. On success, update and clone follow the session permissions.
    ''' </summary>
    Protected Sub lnkBtnView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkBtnViewPO.Click
        If Me.LnkBtnViewPO.Text = "View Previous POs" Then
            If ff_GetPreviousPONOs() = False Then
                TxtPONOAjx.Enabled = True
                TxtPONOAjx.Visible = True
                TxtBxAjxListPON.Visible = False
                Session("OprsnMode") = "new"
                fp_NewMode()
            Else
                fp_ToggleShipToLabelText()
                Session("OprsnMode") = ""
                lnkUpdate.Enabled = Session("giPurchaseOrder_AllowUpdate")
                LnkClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
                ChkIsActive.Enabled = False
                fp_SetDetailsPanel()
            End If
        Else
            HideControls("Hide Grid")
            TxtPONOAjx.Enabled = True
            TxtPONOAjx.Visible = True
            TxtBxAjxListPON.Visible = False
            Session("OprsnMode") = "new"
            fp_NewMode()
            lnkAddLineItem.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Returns False when no PO number is given and none is selected in DDPONo, or when any step
    ''' throws. The form is cleared before anything is loaded. A request carrying RedirectedFrom
    ''' skips choosing a number and goes straight to filling.
    ''' </summary>
    Function ff_GetPreviousPONOs(Optional ByVal oPONumber As String = "", Optional ByVal showSubmittedPO As Boolean = False) As Boolean
        Try
            ViewState("action") = ""
            Dim PoNo As String = ""
            TxtAjxVendor.Text = ""
            txtShipToAjx.Text = ""
            txtShipAddress.Text = ""
            TxtMemmo.Text = ""
            TxtPONOAjx.Text = ""
            GridPODetail.DataSource = ""
            GridPODetail.DataBind()
            fp_isAddNewMode("D")
            TxtPONOAjx.Visible = False
            TxtBxAjxListPON.Visible = True
            fp_FillPONoDD()

            If Request.QueryString("RedirectedFrom") Is Nothing Then
                If oPONumber <> "" Then
                    TxtBxAjxListPON.Text = oPONumber
                ElseIf DDPONo.SelectedValue <> "" Then
                    ' The POID comes from a TOP 1 query with no ORDER BY, not from the dropdown
                    ' value. It is stored in Session("POID") and then used to read back its
                    ' PONumber.
                    PoNo = gf_ExecuteQueryScalar("SELECT TOP 1 POID FROM PurchaseOrder ", Session("cnGlobal")).ToString()
                    Session("POID") = PoNo
                    Dim strSQL As String
                    ' The default form is the {guid {...}} literal; with SQL Server the braced
                    ' GUID is compared as a quoted string instead.
                    strSQL = "SELECT PONumber FROM PurchaseOrder WHERE POID = {guid {" & Session("POID") & "}};"
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        strSQL = "SELECT PONumber FROM PurchaseOrder WHERE POID = '{" & Session("POID") & "}';"
                    End If
                    TxtBxAjxListPON.Text = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal")).ToString()
                Else
                    Return False
                End If
            End If
            ' Only a submitted-PO request passes oPONumber to the fill; every other path passes an
            ' empty number.
            If showSubmittedPO Then
                fp_FillPurchaseOrder(oPONumber, True)
            Else
                fp_FillPurchaseOrder("", False)
            End If

            fp_FillPOAjaxDD()
            ' The detail project list follows the ship-to. At index 0 the lookup text is a client
            ' ID. At index 1 it is a contact ID, resolved to its client through ClientContact.
            ' Other indexes leave the project table unchanged.
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim() <> "" Then
                fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim())
            ElseIf cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim() <> "" Then
                fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & txtShipToAjx.Text.Trim().Replace("'", "''") & "'", Session("cnGlobal")))
            End If
            PanelEditPOdetail.Enabled = True
            HideControls("Hide Edit Panel")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Refreshes Session("POIDTableAjax") from PONumbersWithIDSQL; any failure is ignored and
    ''' leaves the old table in place.
    ''' </summary>
    Sub fp_FillPOAjaxDD()
        Try
            Dim sSQLstring As String = PONumbersWithIDSQL()
            Dim dt As DataTable = gf_GetDataTable(Session("CnGlobal"), sSQLstring, 1, 50, Session("MaximumRecords"), True)
            Session("POIDTableAjax") = dt
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>The purchase orders, each as "POID |. PO number | vendor".</summary>
    Friend Shared Function PONumbersWithIDSQL() As String
        Dim sSQLstring As String
        ' SQL Server needs POID cast to NVARCHAR(36) before it can be concatenated. Either dialect
        ' yields text such as "<guid> |. PO-7 | V01", sorted by PO number.
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            sSQLstring = "SELECT POID, CAST(POID AS NVARCHAR(36)) + ' |. ' + PONumber + ' | ' + VendorID  as ID FROM PurchaseOrder order by PONumber "
        Else
            sSQLstring = "SELECT POID, POID & "" |. "" & PONumber & "" | "" & VendorID  as ID FROM PurchaseOrder order by PONumber "
        End If
        Return sSQLstring
    End Function
    ''' <summary>
    ''' Ship-to goes back to index 0 without updating its label or clearing the memo.
    ''' </summary>
    Sub fp_ClearPurchaseOrder()
        TxtAjxVendor.Text = ""
        cmbShipTo.SelectedIndex = 0
        txtShipToAjx.Text = ""
        txtShipAddress.Text = ""
    End Sub

End Class
