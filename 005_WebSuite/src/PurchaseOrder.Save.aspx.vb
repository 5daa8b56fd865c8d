' Loads, lists and saves purchase order headers for a page, with line details handed to
' SavePODeatils. fp_FillPurchaseOrder reads one PurchaseOrder row by the POID in Session, fills
' the controls, and keeps status, ship-to and ID values in ViewState. It sets Session POMODE to
' "EDIT" and PODETAILMODE to "NEW", and FP_SavePOWithDetails later branches on those. A save first
' checks the PO date against the closing date and the PO number. It then inserts a new header
' through an OleDb adapter when Session OprsnMode is "new", or saves details only when
' PODETAILMODE is "NEW". ff_PODate works out the header date and keeps its parts in Session.
Imports System.Web.UI
Imports System
Imports System.Data
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Net.Mail
Imports System.Math
Imports System.Drawing
Imports System.Exception
Imports System.Text.RegularExpressions
Imports System.Net.Configuration
Imports System.Web
Imports Microsoft.Exchange.WebServices.Data
Partial Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    Protected WithEvents txtShipAddress As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' fp_FillPONoDD binds this list, with PONumber as the shown text and POID as the value.
    ''' </summary>
    Protected WithEvents DDPONo As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtPODate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDueDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents imgSubmit As System.Web.UI.WebControls.Image
    Protected WithEvents TxtMemmo As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblCreatedBy As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' FP_SavePOWithDetails reads this value only in new mode: "True" takes a generated number,
    ''' "False" aborts the save, and any other value keeps the typed number.
    ''' </summary>
    Protected WithEvents hdnGetNewPONumber As System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' The form is cleared first, so a POID that resolves to no row leaves an empty form. The mode
    ''' flags, grid and file count are still refreshed at the end.
    ''' </summary>
    Public Sub fp_FillPurchaseOrder(Optional ByVal oPOID As String = "", Optional ByVal showSubmittedPO As Boolean = False)

        fp_ClearPurchaseOrder()

        Dim drdPOHdr As IDataReader = Nothing
        Dim lsSQL As String = String.Empty
        Dim lsCustomer As String = String.Empty
        Dim lsVendorArray As String = String.Empty
        Dim lsQuotationContact As String = String.Empty
        Dim lsMemmo As String = String.Empty
        Dim ldTmpPODate As Date

        Try

            If showSubmittedPO = True Then
                ' Finds the POID for a PO number and puts it in Session. The apostrophes in the
                ' number are doubled so it can sit inside the quoted SQL literal.
                Dim PONumGuid As String = gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber = '" & oPOID.Replace("'", "''") & "';", Session("cnGlobal"))
                Session("POID") = PONumGuid
            End If
            ' An empty result from gf_IsGuidMalformed skips all loading. The mode flags are then
            ' left untouched as well.
            Dim POID As String = gf_IsGuidMalformed(Session("POID"))
            If POID <> "" Then
                If Not String.IsNullOrEmpty(Session("POID")) Then
                    ViewState("guidPOID") = Session("POID")
                Else
                    Session("POID") = ""
                    ViewState("guidPOID") = Session("POID")
                End If
                Select Case UCase(Session("gs_DataProvider"))
                    ' SQL Server takes the GUID as a quoted braced string. Other providers get the
                    ' {guid {...}} escape form.
                    Case "SQL" : lsSQL = "SELECT * FROM PurchaseOrder WHERE POID = '{" & POID & "}';"
                    Case Else : lsSQL = "SELECT * FROM PurchaseOrder WHERE POID = {guid {" & POID & "}};"
                End Select
                drdPOHdr = gf_ExecuteReader(lsSQL, Session("cnGlobal"))

                ' Only the first matching row is read. With no row, the controls stay cleared and
                ' the buttons keep their current state.
                If drdPOHdr.Read Then
                    ' Display the PO HEADER Information
                    Me.TxtAjxVendor.Text = CStr(drdPOHdr("VendorID") & "")
                    TxtAjxVendor.ReadOnly = True
                    ' ShipToType is used directly as the combo position. The branches below read
                    ' it as 0 Client, 1 Client contact and 2 Project.
                    Me.cmbShipTo.SelectedIndex = CInt(drdPOHdr("ShipToType") & "")
                    Me.txtShipAddress.Text = CStr(drdPOHdr("ShipToAddress") & "")

                    lsMemmo = CStr(drdPOHdr("POMemo") & "")
                    ' A non-empty memo is passed through CRTF2Text before display. An empty memo
                    ' skips that conversion.
                    If lsMemmo <> "" Then lsMemmo = CRTF2Text(lsMemmo)
                    Me.TxtMemmo.Text = lsMemmo

                    If Not IsDBNull(drdPOHdr("PODate")) Then
                        ldTmpPODate = drdPOHdr("PODate")
                        ' The Date kept here is what the closing-date check in
                        ' FP_SavePOWithDetails compares once the grid has rows. A null PODate
                        ' leaves any earlier Session value in place.
                        Session("ls_PODate") = ldTmpPODate
                        Me.txtPODate.Text = ldTmpPODate
                    Else
                        Me.txtPODate.Text = ""
                    End If

                    Me.txtDueDate.Text = CStr(drdPOHdr("DueDate") & "")

                    'Fill Project ID,Cliconid and Client ID of PO Header
                    ViewState("POClientManager") = ""
                    If cmbShipTo.SelectedIndex = 0 Then 'Client
                        Me.txtShipToAjx.Text = CStr(drdPOHdr("ClientID") & "")
                        ' POClientManager gets the client's EmployeeID, or "" if no client row
                        ' matches, because of the & "".
                        ViewState("POClientManager") = gf_ExecuteQueryScalar("SELECT EmployeeID from Client where ClientID='" & txtShipToAjx.Text.Trim().Replace("'", "''") & "'", Session("cnGlobal")) & ""
                    ElseIf cmbShipTo.SelectedIndex = 1 Then 'Client_Contact
                        Me.txtShipToAjx.Text = CStr(drdPOHdr("CliConID") & "")
                    ElseIf cmbShipTo.SelectedIndex = 2 Then 'Project
                        Me.txtShipToAjx.Text = CStr(drdPOHdr("ProjectID") & "")
                    ElseIf cmbShipTo.SelectedIndex = 4 Then 'Client_Manager

                    End If
                    If Not IsDBNull(drdPOHdr("IsInActive")) Then
                        ' The box is checked when IsInActive is anything other than -1. The insert
                        ' below writes 0 for checked and -1 for unchecked, so a loaded value
                        ' survives a round trip.
                        ChkIsActive.Checked = (drdPOHdr("IsInActive") = -1) <> True
                    Else
                        ChkIsActive.Checked = False
                    End If


                    Try
                        ' A stored TermID that is not among the list items makes the assignment
                        ' throw. The empty Catch then leaves the current selection.
                        cmbPaymentTerm.SelectedValue = If(IsDBNull(drdPOHdr("TermID")), "", drdPOHdr("TermID").ToString())
                    Catch ex As Exception

                    End Try

                    ' Status codes follow fp_BindSubmitImages: 0 New, 1 Pending, 2 Approved, 3
                    ' Rejected, 4 Draft.
                    ViewState("ApprovalStatus") = drdPOHdr("ApprovalStatus") & ""
                    ViewState("ApprovedBy") = drdPOHdr("ApprovedBy") & ""
                    ViewState("SubmittedBy") = drdPOHdr("SubmittedBy") & ""
                    ViewState("pProjectID") = drdPOHdr("ProjectID") & ""
                    ViewState("pClientID") = drdPOHdr("ClientID") & ""
                    ViewState("ShipToAdres_ProjCliOrCliCon") = txtShipToAjx.Text
                    ViewState("POID") = Session("POID")
                    LblCreatedBy.Text = "Created By:- " & drdPOHdr("CreatedBy") & ""
                    lnkSubmit.Enabled = Session("giPurchaseOrder_AllowSubmit")
                    LinkBtnRI.Enabled = Session("giPurchaseOrder_AllowRI")
                    LnkSave.Enabled = Session("giPurchaseOrder_AllowAddNew")
                    lnkDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
                    fp_BindSubmitImages(ViewState("ApprovalStatus"))
                    ' An approved PO ("2") is locked only when the user lacks the permission to
                    ' edit approved POs. Every other status stays editable.
                    If Session("giPurchaseOrder_AllowEditApprovedPO") = False And ViewState("ApprovalStatus") = "2" Then
                        fp_AllowApprovedEdit(False)
                    Else
                        fp_AllowApprovedEdit(True)
                    End If
                End If

                gp_CloseReader(drdPOHdr)
                ' PODETAILMODE "NEW" sends the next save down the detail-only branch of
                ' FP_SavePOWithDetails.
                Session("POMODE") = "EDIT"
                Session("PODETAILMODE") = "NEW"
                fp_GetShipToAdressTOField()
                fp_BindGrid(0)


                fp_GetLinkFilesCount()
            End If

        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        Finally
            ' Ensure that all the resources allocated are closed.
            gp_CloseReader(drdPOHdr)
            lsSQL = Nothing
            lsVendorArray = Nothing
            lsQuotationContact = Nothing
            lsCustomer = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Maps status text to an image named after it, so "2" shows ~/Theme/CustomImages/2.png. The
    ''' &amp; "" turns Nothing into "", which, like "0", hides the image.
    ''' </summary>
    Private Sub fp_BindSubmitImages(ByVal pApprovalStatus As String)
        ' Setting the image on the selected status of the purchase order
        'New
        'Status:0

        'Pending
        'Status:1

        'Approved
        'Status:2

        'Rejected
        'Status:3
        'Draft
        'Status:4
        Select Case pApprovalStatus & ""
            Case "1", "2", "3", "4"
                imgSubmit.ImageUrl = "~/Theme/CustomImages/" & pApprovalStatus & ".png"
                imgSubmit.Visible = True
            Case Else
                imgSubmit.Visible = False
        End Select
    End Sub
    ''' <summary>
    ''' Loads every PO, sorted by number, into DDPONo. Any failure is logged and leaves the list as
    ''' it was.
    ''' </summary>
    Public Sub fp_FillPONoDD()
        Dim myAdapter As OleDb.OleDbDataAdapter = Nothing
        Dim myRow As DataRow = Nothing
        Dim myTable As DataTable = New DataTable

        Try
            Dim lsSQL As String

            lsSQL = "SELECT POID,PONumber FROM PurchaseOrder ORDER BY PONumber;"
            myAdapter = New OleDb.OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            If myTable IsNot Nothing Then
                myTable.Rows.Clear()
            End If

            ' Fill opens and closes the connection itself if it is closed, and leaves an open
            ' connection open.
            myAdapter.Fill(myTable)
            'Attach memory data table to your drop down list control
            With DDPONo
                .DataTextField = "PONumber" 'Must match field name from table
                .DataValueField = "POID"
                .DataSource = Nothing
                .DataSource = myTable
                .DataBind()
                .Enabled = True
            End With

        Catch objException As Exception
            gp_LogExceptionHandler(objException, False, "")
        Finally
            myAdapter.Dispose()

        End Try
    End Sub
    ''' <summary>
    ''' lnkAddLineItem is enabled only when the save reports True. That includes the detail-mode
    ''' cases where the save stops early.
    ''' </summary>
    Protected Sub LnkSave_Click(sender As Object, e As EventArgs) Handles LnkSave.Click

        Dim FP_SavePODetails As Boolean
        FP_SavePODetails = Me.FP_SavePOWithDetails

        If FP_SavePODetails = True Then
            Me.lnkAddLineItem.Enabled = True

        End If
    End Sub

    Private Function FP_SavePOWithDetails() As Boolean

        Dim FP_Saved As Boolean
        Dim lsSQL As String = String.Empty
        Dim dtPONum As New DataTable
        Dim dtPODetail As New DataTable
        Dim lguidPOID As Guid
        Dim lcbExpenseBuilder As OleDb.OleDbCommandBuilder
        Dim ladpPODet As OleDb.OleDbDataAdapter


        Try

            ' The closing-date rule depends on whether lines exist. With grid rows it uses the
            ' Session date from the last load or insert. With no rows it uses ff_PODate from the
            ' textbox. Because the test is <=, a PO dated on the closing date itself is rejected
            ' too.
            If GridPODetail.Items.Count > 0 Then
                If Session("ls_PODate") <= Session("gs_ClosingDate") Then
                    Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message",
                                                               "<script language=Javascript> BRINOMEXShowModalAlert('" _
                                                                       & Page.Title _
                                                                       & "','" & Session("PurchaseOrder_CustomLabel") & " date cannot be older than the closing date.'); </script>")
                    Return False
                End If
            ElseIf GridPODetail.Items.Count = 0 And ff_PODate() <= Session("gs_ClosingDate") Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message",
                                                           "<script language=Javascript> BRINOMEXShowModalAlert('" _
                                                                   & Page.Title _
                                                                   & "','" & Session("PurchaseOrder_CustomLabel") & " date cannot be older than the closing date.'); </script>")
                Return False
            End If

            '**********************************************************
            'VALIDATING PODATE AND CLOSING DATA ENDS HERE
            '**********************************************************
            Dim lsPONumber As String = If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)

            ' The number comes from TxtBxAjxListPON when LnkBtnViewPO reads "Create New PO", and
            ' from TxtPONOAjx otherwise. It is trimmed, so a number of only spaces counts as
            ' blank.
            lsPONumber = Trim(lsPONumber)

            If lsPONumber = "" Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" _
                                                           & Page.Title _
                                                           & "','PONumber cannot be left blank.'); </script>")
                If Me.TxtBxAjxListPON.Visible = True Then
                    Me.TxtBxAjxListPON.Focus()
                Else
                    Me.TxtPONOAjx.Focus()
                End If

                Return False
            End If

            ' Required fields are checked outside detail mode. Ship-to type 3 passes "Skip It" in
            ' place of the ship-to text, so that field is not required there.
            If Session("PODETAILMODE") <> "NEW" Then     ''When Project Information was Entered

                If cmbShipTo.SelectedIndex = 3 Then
                    If ff_RequiredFieldsExists(Me.TxtAjxVendor.Text, "Skip It", Me.txtProjectIDajxForPoDet.Text, Me.txtItemIDajxForPoDet.Text) <> True Then
                        Return False
                    End If
                Else
                    If ff_RequiredFieldsExists(Me.TxtAjxVendor.Text, Me.txtShipToAjx.Text, Me.txtProjectIDajxForPoDet.Text, Me.txtItemIDajxForPoDet.Text) <> True Then
                        Return False
                    End If
                End If

            End If

            If Session("OprsnMode") = "new" Then    ''FROM NEW MODE
                If Me.hdnGetNewPONumber.Value = "True" Then
                    ' The typed number is replaced with ff_getLastPONum(False). The PO_LASTPONUM
                    ' update further down compares against ViewState PONumFull.
                    Me.TxtPONOAjx.Text = Me.ff_getLastPONum(False)
                ElseIf Me.hdnGetNewPONumber.Value = "False" Then
                    Me.TxtPONOAjx.Text = ""
                    Me.TxtPONOAjx.Focus()
                    Me.hdnGetNewPONumber.Value = ""
                    ' "False" clears the number, resets the flag and stops the save, so the user
                    ' must type a number.
                    Return False
                End If

                ' PO HEADER
                lsSQL = ""
                ' The 1 = 2 filter returns no rows but gives the table schema. NewRow then has
                ' every column, and the command builder can generate the INSERT.
                lsSQL = "SELECT * FROM PurchaseOrder WHERE 1 = 2 ;"
                ladpPODet = New OleDb.OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                lcbExpenseBuilder = New OleDb.OleDbCommandBuilder(ladpPODet)
                ' The new GUID becomes the POID for the row, Session and ViewState, so the later
                ' detail save attaches its lines to this header.
                lguidPOID = System.Guid.NewGuid
                ladpPODet.Fill(dtPONum)

                Dim rowNewPO As DataRow = dtPONum.NewRow
                rowNewPO("POID") = lguidPOID
                Session("POID") = lguidPOID
                ' Apostrophes are removed rather than doubled, so a typed "A'1" is stored as "A1".
                rowNewPO("PONumber") = TxtPONOAjx.Text.Replace("'", "")
                rowNewPO("PODate") = ff_PODate()
                Session("ls_PODate") = rowNewPO("PODate")
                rowNewPO("VendorID") = Me.TxtAjxVendor.Text

                ViewState("POClientManager") = ""
                ' Only the column that matches the ship-to type gets the textbox value, and the
                ' other two are set to "". For type 3 or any other index, none of the three is
                ' assigned.
                If cmbShipTo.SelectedIndex = 0 Then 'Client
                    rowNewPO("ClientID") = Me.txtShipToAjx.Text
                    ViewState("POClientManager") = gf_ExecuteQueryScalar("select EmployeeID from Client where ClientID='" & txtShipToAjx.Text.Replace("'", "''") & "'", Session("cnGlobal")) & ""
                    rowNewPO("ProjectID") = ""
                    rowNewPO("CliConID") = ""
                    ViewState("pClientID") = Me.txtShipToAjx.Text
                End If
                If cmbShipTo.SelectedIndex = 1 Then 'Client_Contact
                    rowNewPO("ClientID") = ""
                    rowNewPO("ProjectID") = ""
                    rowNewPO("CliConID") = Me.txtShipToAjx.Text
                End If
                If cmbShipTo.SelectedIndex = 2 Then 'Project
                    rowNewPO("ClientID") = ""
                    rowNewPO("ProjectID") = Me.txtShipToAjx.Text
                    rowNewPO("CliConID") = ""
                    ViewState("pProjectID") = Me.txtShipToAjx.Text
                End If


                rowNewPO("ShipToType") = cmbShipTo.SelectedIndex
                rowNewPO("ShipToAddress") = gf_CleanString(Me.txtShipAddress.Text)
                rowNewPO("POMemo") = gf_CleanString(Me.TxtMemmo.Text.Trim())
                If cmbPaymentTerm.SelectedValue IsNot Nothing Then
                    Dim selectedValue = cmbPaymentTerm.SelectedValue.ToString()
                    Dim PayemtTrm As Guid = Guid.Empty
                    ' TermID is written only when the selection differs from the text of
                    ' Guid.Empty. Otherwise the column is left unassigned.
                    If selectedValue <> PayemtTrm.ToString() Then
                        rowNewPO("TermID") = cmbPaymentTerm.SelectedValue.ToString()
                    End If

                End If
                rowNewPO("IsInActive") = If(Me.ChkIsActive.Checked, 0, -1)
                rowNewPO("CreatedBy") = Session("gs_UserID")
                rowNewPO("CreatedOn") = Now()
                ' CreatedOn holds local time while LastUpdated is converted to UTC.
                rowNewPO("LastUpdated") = System.TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                rowNewPO("DueDate") = Me.txtDueDate.Text.Trim()

                dtPONum.Rows.Add(rowNewPO)
                ' Update sends the one Added row as an INSERT, using the command that the builder
                ' derives from the SELECT.
                ladpPODet.Update(dtPONum)

                '' Updating the last PONumber
                If Me.TxtPONOAjx.Text.Trim() = Me.ViewState("PONumFull").ToString().Replace("{", "").Replace("}", "") Then
                    ' Reached only when the saved number equals the braces-stripped PONumFull,
                    ' meaning the generated number was used unchanged. A custom number therefore
                    ' does not advance the stored counter.
                    gf_WriteSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "PO_LASTPONUM", ViewState("PONumFull"), False, "", False)
                End If

                fp_GetShipToAdressTOField()

                ' A fresh header starts at status "0" (New). No submit image is bound here.
                Me.ViewState("ApprovalStatus") = "0"
                Me.ViewState("ApprovedBy") = ""
                Me.ViewState("SubmittedBy") = ""
                Me.ViewState("ShipToAdres_ProjCliOrCliCon") = txtShipToAjx.Text
                Me.ViewState("POID") = lguidPOID.ToString()
                lnkSubmit.Enabled = Session("giPurchaseOrder_AllowSubmit")
                LinkBtnRI.Enabled = Session("giPurchaseOrder_AllowRI")
                lnkDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
                ' Clearing OprsnMode makes the next save skip this insert branch, so a second
                ' header is not created.
                Session("OprsnMode") = ""

                Call SavePODeatils(Session("POID"))

                Call fp_BindGrid(0)

                fp_PODetailsNewMode()
                Session("POIDFromAjxList") = ""

                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Confirmation Message",
                                                           "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                ' The event log records the same number source as the validation above, not the
                ' text after quote stripping.
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Purchase Order", "New", If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text))
                HideControls("Hide Edit Panel")
                FP_Saved = True
                Return FP_Saved
            End If
            ' Detail mode adds lines to an existing header. A missing update permission or failed
            ' required fields returns True rather than False. LnkSave_Click therefore still
            ' enables lnkAddLineItem.
            If Session("PODETAILMODE") = "NEW" Then
                If Session("giPurchaseOrder_AllowUpdate") = False Then
                    Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message",
                                                               "<script language=Javascript> BRINOMEXShowModalAlert('" _
                                                                       & Page.Title _
                                                                       & "','You do not have the permission to Update Current " & Session("PurchaseOrder_CustomLabel") & "'); </script>")
                    LnkSave.Enabled = False
                    Session("PODETAILMODE") = ""
                    fp_PODetailsNewMode()
                    HideControls("Hide Edit Panel")
                    Return True
                End If

                If cmbShipTo.SelectedIndex = 3 Then
                    If ff_RequiredFieldsExists(Me.TxtAjxVendor.Text, "Skip It", Me.txtProjectIDajxForPoDet.Text, Me.txtItemIDajxForPoDet.Text) <> True Then
                        Return True
                    End If
                Else
                    If ff_RequiredFieldsExists(Me.TxtAjxVendor.Text, Me.txtShipToAjx.Text, Me.txtProjectIDajxForPoDet.Text, Me.txtItemIDajxForPoDet.Text) <> True Then
                        Return True
                    End If
                End If


                ''PODETAILS 
                If IsNothing(Session("POID")) = True Then
                    Session("POID") = ""
                End If
                ' With no POID in Session, the header is found by its PO number, with apostrophes
                ' doubled for the query.
                If Session("POID").ToString() = "" Then
                    SavePODeatils(gf_ExecuteQueryScalar("select POID from PurchaseOrder where PONumber='" & If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text).Replace("'", "''") & "'", Session("cnGlobal")))
                Else
                    SavePODeatils(Session("POID"))
                End If
                ' Resetting PODETAILMODE means the next save runs the required-field check at the
                ' top and skips this branch.
                Session("PODETAILMODE") = ""

                fp_BindGrid(0)

                fp_PODetailsNewMode()
                HideControls("Hide Edit Panel")
                FP_Saved = True
                Return FP_Saved
            End If

        Catch objException As Exception
            ' An exception falls through here and is logged. So does a call where OprsnMode is not
            ' "new" and PODETAILMODE is not "NEW". Either way the function returns Boolean's
            ' default, False.
            gp_LogExceptionHandler(objException, False, "")
        End Try

    End Function
    ''' <summary>
    ''' Counts the rows already using the trimmed number and returns True when there is at least
    ''' one, after showing an alert. The label drops its last character, so "Orders" reads "Order",
    ''' and the number is JavaScript-encoded for the message.
    ''' </summary>
    Private Function ff_CheckDuplicatePONumber(ByVal NewPONumber As String) As Boolean

        Dim lsAllocatedTimeBudget As Integer = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrder WHERE PONumber='" & Trim(NewPONumber).Replace("'", "''") & "'", Session("cnGlobal"), "Double")

        If lsAllocatedTimeBudget > 0 Then
            Dim lsCustomLabel As String = CStr(HttpContext.Current.Session("PurchaseOrder_CustomLabel") & "")
            lsCustomLabel = lsCustomLabel.Substring(0, lsCustomLabel.Length - 1)
            Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" _
                                                                        & Page.Title _
                                                                        & "','A " & lsCustomLabel & " Number:" & HttpUtility.JavaScriptStringEncode(NewPONumber.Trim) & " already exists in your company database,kindly specify a different " & lsCustomLabel & " Number.');</script>")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' A blank textbox gives today. Otherwise the text is parsed with CDate in the current culture.
    ''' The day, month and year are kept in Session, then rebuilt into a Date through
    ''' gf_ConvertDateToString and CDate, so any time part is dropped.
    ''' </summary>
    Public Function ff_PODate() As Date
        If txtPODate.Text.Trim = "" Then
            Session("PODateDay") = Today.Day
            Session("PODateMonth") = Today.Month
            Session("PODateYear") = Today.Year
        Else
            Session("PODateDay") = CDate(txtPODate.Text).Day
            Session("PODateMonth") = CDate(txtPODate.Text).Month
            Session("PODateYear") = CDate(txtPODate.Text).Year
        End If

        Dim PODate As Date
        PODate = CDate(gf_ConvertDateToString(CStr(Session("PODateDay")), CStr(Session("PODateMonth")), CStr(Session("PODateYear"))))

        Return PODate
    End Function
End Class
