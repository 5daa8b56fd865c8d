' Runs the payment page's request setup and its view-by switching. Each request checks that the
' session still matches and that the user has the payment permission, then builds the page's
' business and data objects against the session connection. The first request loads lookups,
' settings and the client and project lists into session keys, and then takes any query-string
' entry point. Later post-backs are dispatched by their posted event source. The business object's
' ShowActiveOnly, EmployeeID and SkipEmployeeControl are set again before each list fetch, because
' one object serves every lookup and the last value set is the one a fetch uses.
Imports System.Web.UI
Imports WebSuite.BQENUMS

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region "INITIALIZE :"
    'Controls / VARIABLES
    ''' <summary>
    ''' Kept in the page's view state, so each user's page holds its own table from one post-back
    ''' to the next; fp_CreateDataTableForDetails builds it when the page has none.
    ''' </summary>
    Friend Property fdt_PayDetails As DataTable
        Get
            ' Returns Nothing until a table has been stored, and the untyped view-state value is
            ' converted to DataTable implicitly.
            Return ViewState("fdt_PayDetails")
        End Get
        Set(ByVal value As DataTable)
            ViewState("fdt_PayDetails") = value
        End Set
    End Property
#End Region

#Region "START :"

    ''' <summary>
    ''' Order matters here: the guards first, then the objects and the detail table that the
    ''' post-back branch needs, then the first-load or post-back work, and last the date format and
    ''' default date, which run on every request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'check for session expired
        If Session("ID") <> Session.SessionID Then
            ' Response.End stops the request, so none of the code below runs for an expired
            ' session; the same holds for the permission check that follows.
            Me.MaintainScrollPositionOnPostBack = False
            mdlGProc.gp_DisplaySessionTimeOutMessage("")
            Response.Write(mdlGProc.gs_SessionExpireMessage)
            Response.End()
        End If
        'display form according to security permission
        If Session("MainSecurity_PAYMENT") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(mdlGProc.gs_SecurityPermissionMessage)
            Response.End()
        End If
        'create instance Business logic layer 
        Obj_BL_Payment = New WebSuite.BQENUMS.BL_Payments(Session("cnGlobal"), False)
        ' Both objects are rebuilt on every request with False as the second argument; the
        ' first-load branch below replaces them with True and sets the database type again.
        Obj_DL_Payment = New DL_Payments(Session("cnGlobal"), False)

        ' The provider name is compared case-insensitively: "JET" or "jet" selects MSAccess, and
        ' any other value selects SQL.
        If Session("gs_DataProvider").ToUpper = "JET" Then
            Obj_BL_Payment.DatabaseType = BQWS_DataBaseType.MSAccess
        Else
            Obj_BL_Payment.DatabaseType = BQWS_DataBaseType.SQL
        End If

        If Not Request.Form("lblprojname") Is Nothing Then
            ' A label's text is written into the page as markup, so the posted value is
            ' HTML-encoded before it is shown again; txtrem takes the posted value as it is.
            lblprojname.Text = Server.HtmlEncode(Request.Form("lblprojname"))
        End If
        If Not Request.Form("txtrem") Is Nothing Then
            txtrem.Text = Request.Form("txtrem")
        End If
        'Add the global values in the javascript object of client
        mdlWebUI.gp_AddGlobalClientVar(Me.Page)
        ' JavaScriptStringEncode escapes quotes, so a label such as O'Brien is written as O\'Brien
        ' and stays inside the single-quoted script literal.
        Response.Write("<script language=javascript>var Client_CustomLabel = '" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Session("Client_CustomLabel"))) & "'; var gs_Project_CusLabels='" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Session("gs_Project_CusLabels_0"))) & "'; var gs_Check_CusLabels='" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Session("CMainCheck"))) & "';</script>")
        ' This runs on every request, before the post-back branch hands fdt_PayDetails to
        ' RevertPaymentDisbursements.
        fp_CreateDataTableForDetails()

        ' First request only: fill the lists, read the settings and take any entry point given in
        ' the query string.
        If Not Page.IsPostBack Then
            Obj_BL_Payment = New WebSuite.BQENUMS.BL_Payments(Session("cnGlobal"), True)
            Obj_DL_Payment = New DL_Payments(Session("cnGlobal"), True)
            If Session("gs_DataProvider").ToUpper = "JET" Then
                Obj_BL_Payment.DatabaseType = BQWS_DataBaseType.MSAccess
            Else
                Obj_BL_Payment.DatabaseType = BQWS_DataBaseType.SQL
            End If
            mdlWebUI.gp_FillNumofGridRowsDropdown(ddRows)
            ' Edit mode starts off, and the session's linked-files flag is reset for the new page.
            ViewState("fb_IsInEditMode") = False
            Session("HasLinkedFiles") = False
            'get user presmission from Employee_Securities table for project and clients
            GetPaymentSecurity(Session("gs_UserID").ToUpper())

            fp_GetPaymentSettings()
            'save a hidden value with the prod name so can select relevant check settings
            hdnProdName.Value = System.Web.HttpContext.Current.Session("gs_MyProductName")
            hdnCWriteCheck.Value = Session("CMainCheck")
            ' SetCustomLabels uses fixed item positions in ddPayMethod, so the dropdown must
            ' already hold its items at this point.
            SetCustomLabels()
            lstbxReference.DataSource = Obj_BL_Payment.GetReferences
            lstbxReference.DataBind()

            lstbxmemo.DataSource = Obj_BL_Payment.GetMemo
            lstbxmemo.DataBind()

            ' ShowActiveOnly follows the client checkbox for GetClients and is then set again from
            ' the project checkbox before GetProjects, so these steps must stay in this order.
            If chkShowActiveClientOnly.Checked = True Then
                Obj_BL_Payment.ShowActiveOnly = True
            Else
                Obj_BL_Payment.ShowActiveOnly = False
            End If
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            ' The client list is kept in the session and is refreshed only by the view-by and
            ' active-client handlers.
            Session("PayClients") = Obj_BL_Payment.GetClients

            If chkShowActiveProjectIDonly.Checked = True Then
                Obj_BL_Payment.ShowActiveOnly = True
            Else
                Obj_BL_Payment.ShowActiveOnly = False
            End If
            ' Both grids load only when a client ID is already present on the first request.
            If txtInv_ClientID.Text.Trim <> "" Then
                GridPLoad(BQENUMS.BQWS_ViewBY.Client, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
            End If
            UIChange(False)
            'Start Display the project dropdown only if Show only projects for selcted employee settings is on in General settings
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            ' The fifth character (index 4) of the payment security string decides the project
            ' scope: "0" limits the list to the employee's own projects. For example, "11110" has
            ' '0' at index 4 and is limited, while "11101" is not. The else branch leaves
            ' RetrieveEmployeeProjectsOnly as it is.
            If DirectCast(Session("PaymentSecurity"), String).Substring(4, 1) = "0" Then
                Obj_BL_Payment.RetrieveEmployeeProjectsOnly = True
                Session("PayProjects") = Obj_BL_Payment.GetProjects
            Else
                Session("PayProjects") = Obj_BL_Payment.GetProjects
            End If
            'End Display the project dropdown only if Show only projects for selcted employee settings is on in General settings
            If Not IsNothing(Request.QueryString("PaymentcalledFrom")) Then
                If Request.QueryString("PaymentcalledFrom").ToUpper = "POHISTORY" Then
                    ddViewBy.SelectedIndex = 2
                    txtInv_ClientID.Text = Request.QueryString("pItemID")
                    txtInv_ClientID_TextChanged(Nothing, Nothing)
                End If
                If Request.QueryString("PaymentcalledFrom").ToUpper = "RETAINERHISTORY" Then
                    ' String.Concat with "" turns a missing query value into "", so this one test
                    ' covers both a missing and an empty ID.
                    If String.Concat(Request.QueryString("pClientID"), "") <> "" Then
                        ddViewBy.SelectedIndex = 0
                        txtInv_ClientID.Text = Request.QueryString("pClientID")
                        txtInv_ClientID_TextChanged(Nothing, Nothing)
                    ElseIf String.Concat(Request.QueryString("pProjectID"), "") <> "" Then
                        ddViewBy.SelectedIndex = 1
                        txtProjectID.Text = Request.QueryString("pProjectID")
                        txtProjectID_TextChanged(Nothing, Nothing)
                    End If
                End If
                ' For a retainer invoice the project ID is tried before the client ID. The amount
                ' is filled in before the handler runs, and chkApplyRet is checked even when
                ' neither ID was given.
                If Request.QueryString("PaymentcalledFrom").ToUpper = "RETAINERINVOICE" Then
                    If String.Concat(Request.QueryString("pProjectID"), "") <> "" Then
                        ddViewBy.SelectedIndex = 1
                        txtProjectID.Text = Request.QueryString("pProjectID")
                        If Not Request.QueryString("pPayAmount") Is Nothing Then
                            txtAmount.Text = Request.QueryString("pPayAmount")
                        End If
                        txtProjectID_TextChanged(Nothing, Nothing)
                    ElseIf String.Concat(Request.QueryString("pClientID"), "") <> "" Then
                        ddViewBy.SelectedIndex = 0
                        txtInv_ClientID.Text = Request.QueryString("pClientID")
                        If Not Request.QueryString("pPayAmount") Is Nothing Then
                            txtAmount.Text = Request.QueryString("pPayAmount")
                        End If
                        txtInv_ClientID_TextChanged(Nothing, Nothing)
                    End If
                    chkApplyRet.Checked = True
                End If
                If Request.QueryString("PaymentcalledFrom").ToUpper = "CREDITMEMO" Then
                    If String.Concat(Request.QueryString("pProjectID"), "") <> "" Then
                        ddViewBy.SelectedIndex = 1
                        txtProjectID.Text = Request.QueryString("pProjectID")
                        txtProjectID_TextChanged(Nothing, Nothing)
                    End If
                End If
            End If
            ' FromRegister is True only when pRegister is exactly "true", since the comparison is
            ' case-sensitive. A viewBy of "Client" loads by client, any other value loads by
            ' project, and then the payment given in payId is selected.
            ViewState.Item("FromRegister") = False
            If Not IsNothing(Request.QueryString("pRegister")) Then
                If Request.QueryString("pRegister") = "true" Then
                    ViewState.Item("FromRegister") = True
                    ddViewBy.SelectedValue = Request.QueryString("viewBy")
                    If ddViewBy.SelectedValue = "Client" Then
                        txtInv_ClientID.Text = Request.QueryString("id")
                        txtInv_ClientID_TextChanged(Nothing, Nothing)
                    Else
                        txtProjectID.Text = Request.QueryString("id")
                        txtProjectID_TextChanged(Nothing, Nothing)
                    End If

                    fp_SelPreviousPayment(Request.QueryString("payId").Trim)
                End If
            End If

            'Set the DefaulDate
            txtBankChargeDate.Text = Session("UserLocaleTodayDate")
            'Fill Expense Account  combo
            fp_FillAccountCombo()

            '---- fill class
            Call mdlGProc.gp_FillClassList(ddClass, False)

            ' The combo is already bound by fp_FillAccountCombo, so setting Text here picks an
            ' existing entry. When the query finds no active row with the fixed account ID, or
            ' finds a null ID while a session default exists, the session default is used;
            ' otherwise the found ID is used. When the query returns Nothing, the default is used
            ' as well.
            Dim ldt_Data As DataRowCollection = mdlGProc.gf_GetDataRows("SELECT AccountID FROM AccountList al WHERE al.AccountID = '6115' AND al.IsInActive = 0;")
            If Not ldt_Data Is Nothing Then
                If ldt_Data.Count = 0 OrElse (ldt_Data(0)(0) Is DBNull.Value AndAlso Not String.IsNullOrEmpty(CStr(Session("cDefaultExpenseAccount")))) Then
                    ddExpenseAccount.Text = Session("cDefaultExpenseAccount")
                Else
                    ddExpenseAccount.Text = ldt_Data(0)(0)
                End If
            Else
                ddExpenseAccount.Text = Session("cDefaultExpenseAccount")
            End If
            '----
            'Display the message 
            mdlGProc.gp_MessageAlert(1, Me.Page, False)
            'For displying Cancel Option in Preview and Print List and Label
            lstReporttypes.Attributes.Add("onClick", "if (document.getElementById('lstReporttypes').value=='Cancel'){__doPostBack('lstReporttypes',this.value);}")
            'double click previews the selected report
            lstReporttypes.Attributes.Add("ondblclick", "__doPostBack('lstReporttypes',this.value);")
        Else

            ' Post-back: the posted event source and argument decide which action runs.
            If Request.Form(postEventSourceID).Equals("lstReporttypes") Then
                fp_PrintDetails(Request.Form(postEventArgumentID))
            End If

            ' A post-back from a grid row's applied-amount box or invoice checkbox reverts the
            ' disbursements in the stored detail table for the posted argument, and then clears
            ' the hidden JSON value.
            If CStr(Request.Form(postEventSourceID)).Contains("txtAmntApp") Or CStr(Request.Form(postEventSourceID)).Contains("chkSelInv") Then
                Obj_DL_Payment.RevertPaymentDisbursements(fdt_PayDetails, Request.Form(postEventArgumentID))
                If hdnjson.Value <> "" Then
                    hdnjson.Value = ""
                End If
            End If
            ' The "UnsavedPayment" source is raised by client script when it wants the edited
            ' payment saved.
            If Request.Form(postEventSourceID) = "UnsavedPayment" Then
                fp_SaveEditedPayment()
            End If

            'Start for VendorBill Link to Paid Invoices
            If Not Request("hdnVBLinkedToPaidInvoices") Is Nothing Then
                If Request("hdnVBLinkedToPaidInvoices") <> "" Then
                    If Request("hdnVBLinkedToPaidInvoices") = "1" Then
                        'For Crystal Report Code 
                        Dim ls_ReportFile As String = "Accounting\" & "Vendor Bill Status(Detail).rpt"
                        ' The session list goes between IN(' and '), so it must already hold the
                        ' quote-comma joins. For example, B1','B2 gives IN('B1','B2').
                        Dim ls_RecFil As Object = "ucase({VendorBill.VendorBillID}) IN('" & Session("VendorBillIDList") & "')"
                        fp_PrintReport(ls_ReportFile, ls_RecFil)
                    End If
                End If
            End If
            'End for VendorBill Link to Paid Invoices
        End If
        'updated for date looks same in preview and datepicker Language from Locale Settings
        currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        ' The date picker gets the culture's short date pattern in lower case with a two-digit
        ' year. For example, "M/d/yyyy" becomes "m/d/yyyy" and then "m/d/yy".
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

        'timezone changes
        If txtPaymentDate.Text.Trim = "" Then
            ' This runs on post-backs too, so a cleared payment date is filled again with today's
            ' date, written as a string in the current culture.
            txtPaymentDate.Text = Today
        End If
    End Sub

    ''' <summary>
    ''' Builds the expense account combo from active accounts of type 8, 6, 14 or 15, with type 8
    ''' listed first. On Jet, the expression AccountTypeID=8 sorts first because True is -1 there,
    ''' and on SQL the CASE maps type 8 to 1 and the others to 2.
    ''' </summary>
    Private Sub fp_FillAccountCombo()
        Dim ldt_Data As DataTable
        Dim ls_sql As String
        Dim ldr_Data As DataRow
        ls_sql = "SELECT AccountID,AccountName,AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID"
        ls_sql += " WHERE (AccountList.AccountTypeID = 8 OR AccountList.AccountTypeID = 6 OR AccountList.AccountTypeID = 14 OR AccountList.AccountTypeID = 15) AND IsInActive = 0  ORDER BY "
        If Session("gs_DataProvider").ToUpper = "JET" Then
            ls_sql += "AccountList.AccountTypeID=8"
        Else
            ls_sql += "CASE AccountList.AccountTypeID WHEN 8 THEN 1 Else 2 END"
        End If

        ldt_Data = mdlGDataAccess.gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), ls_sql, True)
        For Each ldr_Data In ldt_Data.Rows
            ' The display text combines three columns. For example, ID 12, name Fees and type
            ' Expense become "12 | Fees | Expense". AccountID stays the value field.
            ldr_Data("AccountName") = ldr_Data("AccountID").ToString & " | " & ldr_Data("AccountName").ToString & " | " & ldr_Data("AccountTypeName").ToString
        Next
        'set a new row as first row so that the first account is not shown in the combo
        ldt_Data.Rows.InsertAt(ldt_Data.NewRow, 0)

        ' Clearing the source first lets the combo rebind from a fresh table on each call.
        ddExpenseAccount.DataSource = Nothing
        ddExpenseAccount.DataSource = ldt_Data
        ddExpenseAccount.DataValueField = "AccountID"
        ddExpenseAccount.DataTextField = "AccountName"
        ddExpenseAccount.DataBind()
    End Sub
    ''' <summary>
    ''' Sets the attach-files link tooltip to the file count text for the payment held in
    ''' ViewState("PayID"). Nothing happens when no payment ID is stored, and any exception is
    ''' swallowed, so the tooltip keeps its previous text.
    ''' </summary>
    Private Sub fp_GetLinkedFilesCount()
        Dim ls_FileCount As String
        Dim lint_FileCount As Integer = 0
        Try
            If Me.ViewState("PayID") IsNot Nothing Then
                ls_FileCount = gf_GetLinkFilesCount(FileAttachmentEntryType.Payment, Me.ViewState("PayID").ToString(), lint_FileCount)
                lnkAttachFiles.ToolTip = ls_FileCount
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renames the check payment methods at fixed positions 0 and 12 from the session's check
    ''' label, so ddPayMethod needs at least 13 items. For example, the label "Check" gives "Check"
    ''' and "E-Check".
    ''' </summary>
    Private Sub SetCustomLabels()
        ddPayMethod.Items(0).Text = Session("CMainCheck")
        ddPayMethod.Items(12).Text = "E-" & Session("CMainCheck")

        lblClientCharge.InnerText = Session("Client_CustomLabel") & " Charges:"
    End Sub

    ''' <summary>
    ''' Saves the user's view as one string separated by Chr(254): pay-method index, view-by value,
    ''' client ID, project ID. For example, index 2, view Project, an empty client and project P1
    ''' give "2", sep, "Project", sep, "", sep, "P1". It is stored under the user's
    ''' Payment_DisplaySettings, and any error is ignored.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim ls_UserId As String
        Dim ls_StrToSave As String
        Try
            ls_UserId = Session("gs_UserID").ToUpper()
            ls_StrToSave = ""
            ls_StrToSave += ddPayMethod.SelectedIndex.ToString
            ls_StrToSave += Chr(254) + ddViewBy.SelectedValue
            ls_StrToSave += Chr(254) + txtInv_ClientID.Text
            ls_StrToSave += Chr(254) + txtProjectID.Text
            gf_WriteSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Payment_DisplaySettings", ls_StrToSave, True, ls_UserId, False)
        Catch ex As Exception
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Runs on every load of the dropdown, after the page's Load and before post-back change
    ''' events, so SelectedIndexChanged can still override these enabled states. Items 0 and 1 take
    ''' the session's client and project labels. Index 0 enables the project and both lists, and
    ''' index 1 disables the client inputs.
    ''' </summary>
    Protected Sub ddViewBy_Load(sender As Object, e As EventArgs) Handles ddViewBy.Load
        ddViewBy.Items(0).Text = Session("Client_CustomLabel")
        ddViewBy.Items(1).Text = Session("gs_Project_CusLabels_0")

        'check for ddViewBy dropdown Clint,Project,Invoice or Reference No. is selected.
        If ddViewBy.SelectedIndex = 0 Then
            'Client label text assignment Start
            lblClient_Inv_ID.Text = Session("Client_CustomLabel") & " ID:"

            'Client label text assignment end 
            txtProjectID.Enabled = True
            lstproject.Enabled = True
            lstclient.Enabled = True

        ElseIf ddViewBy.SelectedIndex = 1 Then
            txtProjectID.Enabled = True
            lstproject.Enabled = True
            lstclient.Enabled = False
            txtInv_ClientID.Enabled = False
        ElseIf ddViewBy.SelectedIndex = 2 Then
            ' Invoice and reference views disable only the project inputs and leave the client box
            ' and list as they were.
            lblClient_Inv_ID.Text = "Invoice No.:"

            txtProjectID.Enabled = False
            lstproject.Enabled = False
        ElseIf ddViewBy.SelectedIndex = 3 Then
            lblClient_Inv_ID.Text = "Reference No.:"
            txtProjectID.Enabled = False
            lstproject.Enabled = False

        End If
    End Sub

    ''' <summary>
    ''' Clears both ID boxes, then sets which inputs are enabled and refreshes the list for the
    ''' chosen view into the session: clients, projects, invoice numbers or reference numbers.
    ''' </summary>
    Private Sub ddViewBy_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddViewBy.SelectedIndexChanged
        Dim ls_ReferenceMethod As String
        txtProjectID.Text = String.Empty
        txtInv_ClientID.Text = String.Empty
        If ddViewBy.SelectedIndex = 0 Then
            chkShowActiveClientOnly.Enabled = True
            txtInv_ClientID.Enabled = True
            txtProjectID.Enabled = True
            If chkShowActiveClientOnly.Checked = True Then
                Obj_BL_Payment.ShowActiveOnly = True
            Else
                Obj_BL_Payment.ShowActiveOnly = False
            End If
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            Session("PayClients") = Obj_BL_Payment.GetClients

            'Client label text assignment Start
            lblClient_Inv_ID.Text = Session("Client_CustomLabel") & " ID:"

            'Client label text assignment end

            If txtInv_ClientID.Text.Trim <> "" Then
                GridPLoad(BQENUMS.BQWS_ViewBY.Client, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Client)
            End If
            txtInv_ClientID.Focus()

        ElseIf ddViewBy.SelectedIndex = 1 Then
            ' The project view removes the client list's click handler as well as disabling it,
            ' and the project list uses the same security rule as the first load.
            chkShowActiveClientOnly.Enabled = False
            chkShowActiveProjectIDonly.Enabled = True
            txtInv_ClientID.Enabled = False
            lstclient.Enabled = False
            lstclient.Attributes.Remove("onclick")

            If chkShowActiveProjectIDonly.Checked = True Then
                Obj_BL_Payment.ShowActiveOnly = True
            Else
                Obj_BL_Payment.ShowActiveOnly = False
            End If
            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")

            'Start Display the project dropdown only if Show only projects for selcted employee settings is on in General settings
            If DirectCast(Session("PaymentSecurity"), String).Substring(4, 1) = "0" Then
                Obj_BL_Payment.RetrieveEmployeeProjectsOnly = True
                Session("PayProjects") = Obj_BL_Payment.GetProjects
            Else
                Session("PayProjects") = Obj_BL_Payment.GetProjects
            End If
            'End Display the project dropdown only if Show only projects for selcted employee settings is on in General settings
            If txtProjectID.Text.Trim <> "" Then
                'fill Grid 
                GridPLoad(BQENUMS.BQWS_ViewBY.Project, False)
                GridPreviousPaymentsLoad(BQENUMS.BQWS_ViewBY.Project)
            End If
            txtProjectID.Enabled = True
            lstproject.Enabled = True
            txtProjectID.Focus()
        ElseIf ddViewBy.SelectedIndex = 2 Then
            chkShowActiveClientOnly.Enabled = False
            chkShowActiveProjectIDonly.Enabled = False
            txtInv_ClientID.Enabled = True
            lstclient.Enabled = True

            txtProjectID.Enabled = False
            lstproject.Enabled = False
            lstproject.Attributes.Remove("onclick")

            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
            ' Invoice numbers are kept in Session("PayInvoices") for the invoice view.
            Session("PayInvoices") = Obj_BL_Payment.GetInvoiceNumbers

            lblClient_Inv_ID.Text = "Invoice No.:"

            If txtInv_ClientID.Text.Trim <> "" Then
                'fill Grid 
                GridPLoad(BQENUMS.BQWS_ViewBY.Invoice, False)
            End If
            txtInv_ClientID.Focus()

        ElseIf ddViewBy.SelectedIndex = 3 Then
            chkShowActiveClientOnly.Enabled = False
            chkShowActiveProjectIDonly.Enabled = False
            txtInv_ClientID.Enabled = True
            lstclient.Enabled = True
            txtProjectID.Enabled = False
            lstproject.Enabled = False
            lstproject.Attributes.Remove("onclick")

            Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
            Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")

            Dim ldt_PayReferenceNumbers As DataTable

            ' The reference field comes from the general setting, with "137 Method" as the
            ' default. A blank value or "137 METHOD" (any case) maps to ReferenceNum. Only the
            ' exact text "RF Creditor Reference" maps to RFNumber, and any other value is passed
            ' on unchanged as the field name.
            ls_ReferenceMethod = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), _
                                                               "GENERAL_ELECTRONIC_INVOICE_CALC_METHOD", "137 Method", False, "", False)

            If ls_ReferenceMethod.Trim = "" Or ls_ReferenceMethod.Trim.ToUpper = "137 METHOD" Then
                ls_ReferenceMethod = "ReferenceNum"
            ElseIf ls_ReferenceMethod.Trim = "RF Creditor Reference" Then
                ls_ReferenceMethod = "RFNumber"
            End If

            ' The field name is kept in ViewState for later requests and given to the business
            ' object before GetReferenceNumbers.
            ViewState.Item("lsReferenceField") = ls_ReferenceMethod
            Obj_BL_Payment.ReferenceMethod = ls_ReferenceMethod
            ldt_PayReferenceNumbers = Obj_BL_Payment.GetReferenceNumbers()
            Session("PayReferenceNumbers") = ldt_PayReferenceNumbers

            lblClient_Inv_ID.Text = "Reference No.:"

            If ViewState.Item("lsReferenceField") & "" <> "" Then
                ' Appending "" keeps a missing ViewState value from failing the test. The RFNUMBER
                ' field shows "Referral No:" and every other field shows "Reference No.:". For
                ' example, "RF Creditor Reference" maps to RFNumber, which gives "Referral No:".
                lblClient_Inv_ID.Text = IIf(ViewState.Item("lsReferenceField").ToString().ToUpper() = "RFNUMBER", "Referral No:", "Reference No.:")
            End If

            If txtInv_ClientID.Text.Trim <> "" Then
                GridPLoad(BQENUMS.BQWS_ViewBY.ReferenceNum, False)
            End If
            txtInv_ClientID.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Refreshes only the session client list with the new active-only choice; the grids are not
    ''' reloaded here.
    ''' </summary>
    Private Sub chkShowActiveClientOnly_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowActiveClientOnly.CheckedChanged

        If chkShowActiveClientOnly.Checked = True Then
            Obj_BL_Payment.ShowActiveOnly = True
        Else
            Obj_BL_Payment.ShowActiveOnly = False
        End If
        Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper()
        Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
        Session("PayClients") = Obj_BL_Payment.GetClients

        'Client label text assignment Start
        lblClient_Inv_ID.Text = Session("Client_CustomLabel") & " ID:"
    End Sub
End Class
End Namespace
