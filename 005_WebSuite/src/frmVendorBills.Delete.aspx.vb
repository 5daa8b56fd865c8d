' Deletes a vendor bill from the page after a series of guard checks, and builds the next free
' bill number. lnkDelete_Click checks the closing date, a memorized schedule, payments and
' already-billed time and expense items. If those checks pass, it shows an in-page alert and sets
' the ViewState flag blnDeleteWholeVB. cmdAlertOk_Click reads that flag and either deletes the
' schedule and the whole bill or passes the confirmation to btnDel_Click, while
' cmdAlertCancel_Click clears the flag. The schedule and payment confirmations take a full round
' trip each through the hidden form fields hdnDeleteVBMemorized and hdnDeleteVB. ff_getVBNum turns
' the stored last number into a prefix{digits}suffix template with ff_AddCurlyBrackets, steps it
' and repeats until no VendorBill row uses the result.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
#End Region

Partial Public Class frmVendorBills
    Inherits BasePage

#Region "************************************************ Form events "

#Region "Private variables"

#End Region

#Region "Controls"

#End Region

    Protected Sub lnkDelete_Click(sender As Object, e As EventArgs) Handles lnkDelete.Click
        Dim ls_SQL As String
        Dim ls_Result As String
        Dim blnDelTSEE As Boolean
        Dim strMem As String
        Dim strVN As String

        ' Sets the hidden inner-tab value to Items on every click, including the clicks that stop
        ' early below.
        hdnInnerTabSel.Value = "Items"

        ' The flag starts True and is cleared only when the TimeExpense count comes back empty or
        ' "0", so any other count blocks the delete for non-SUPERVISOR users.
        blnDelTSEE = True
        ' Without a bill number and a vendor ID there is no loaded bill, so the click does
        ' nothing.
        If txtBillNo.Text = "" Or txtVendorID.Text = "" Then
            Exit Sub
        End If

        'Check if the closing date has been set before
        If CDate(VBill_Date().Replace("'", "").Replace(",", "")) <= Session("gs_ClosingDate") Then
            ' Registered as a startup script, so the alert runs once the page has loaded on the
            ' client.
            Dim ls_YesNO As String
            ls_YesNO = "<script language=Javascript> " & "BRINOMEXShowModalAlert('Vendor Bill','Vendor Bill with date prior to the closing date cannot be deleted.');" & " </script>"
            Page.ClientScript.RegisterStartupScript(GetType(WebSuite.frmVendorBills), "Alert Message", ls_YesNO)
            Exit Sub
        End If

        Dim sJavaScriptBlock As String
        ' Two-pass confirm. The first click asks the user and exits. The confirm posts back with
        ' the hidden field set to something other than "0", and the check is then skipped, as it
        ' is on the payments confirm's post-back, which comes only after it.
        If (Request.Form("hdnDeleteVBMemorized") Is Nothing OrElse Request.Form("hdnDeleteVBMemorized") = "0") AndAlso Request.Form("hdnDeleteVB") <> "1" Then
            ' The GUID literal depends on the provider. "SQL" gets '{guid}', and any other
            ' provider gets the {guid {...}} form; the same switch is repeated for the payment and
            ' TimeExpense queries.
            ls_SQL = "SELECT COUNT(*) FROM RecurringSchedules WHERE RecurringSchedules.TransactionId="
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ls_SQL = ls_SQL & "'{" & Me.ViewState("VendorBillGuidID") & "}' "
                Case Else
                    ls_SQL = ls_SQL & "{guid {" & Me.ViewState("VendorBillGuidID") & "}} "
            End Select
            ls_SQL = ls_SQL & ";"
            ' The scalar comes back as a string, so any value other than "0", including an empty
            ' one, triggers the confirm.
            strMem = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))

            If strMem <> "0" Then
                sJavaScriptBlock = "This bill is associated with a memorized schedule. Are you sure you want to delete it?"
                ' The answer is written to hdnDeleteVBMemorized, and the handler exits so the
                ' delete goes on only in the post-back that follows.
                BQJavaScriptGlobalLib.Confirm(HttpUtility.JavaScriptStringEncode(sJavaScriptBlock), "hdnDeleteVBMemorized", CStr(Session("VNDRCustonLabel")) & "Bill", "Ok", "Cancel", "false")
                Exit Sub
            End If
        End If

        ' Rows of the three excluded transaction types do not count toward the payment check.
        If Request.Form("hdnDeleteVB") Is Nothing OrElse Request.Form("hdnDeleteVB") = "0" Then
            'Check if particular bill has associated payments
            ls_SQL = "SELECT COUNT(*) FROM APTransactionDetails WHERE  TransactionType<>" & enumTransactionType.VBPaymentAmount & _
                     "  AND  TransactionType<>" & enumTransactionType.ERDebitOrCreditVB & _
                     "  AND   TransactionType<>" & enumTransactionType.APCreditsClaimed & _
                     "  AND VendorBillID = "
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ls_SQL = ls_SQL & "'{" & Me.ViewState("VendorBillGuidID") & "}' "
                Case Else
                    ls_SQL = ls_SQL & "{guid {" & Me.ViewState("VendorBillGuidID") & "}} "
            End Select
            ls_SQL = ls_SQL & ";"
            strVN = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))

            If strVN <> "0" Then
                sJavaScriptBlock = "This bill has associated payments. Deleting this bill will offset your account balances. Are you sure you want to continue?"
                ' The answer goes to hdnDeleteVB, which also skips the schedule check on the next
                ' post-back.
                BQJavaScriptGlobalLib.Confirm(HttpUtility.JavaScriptStringEncode(sJavaScriptBlock), "hdnDeleteVB", CStr(Session("VNDRCustonLabel")) & "Bill", "Ok", "Cancel", "false")
                Exit Sub
            End If
        End If

        ' No hidden field gates this check, so it runs on every pass. It counts items tied to the
        ' bill whose TEBillStatus is P or L or that carry a TransactionID.
        ls_SQL = "SELECT COUNT(*) FROM TimeExpense WHERE VendorBillID = "
        Select Case UCase(Session("gs_DataProvider"))
            Case "SQL"
                ls_SQL = ls_SQL & "'{" & Me.ViewState("VendorBillGuidID") & "}' "
            Case Else
                ls_SQL = ls_SQL & "{guid {" & Me.ViewState("VendorBillGuidID") & "}} "
        End Select
        ls_SQL = ls_SQL & " AND ((TEBillStatus = 'P' Or TEBillStatus = 'L') OR (TransactionID IS NOT NULL)); "

        ls_Result = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
        ' An empty result is treated like a zero count.
        If ls_Result.Trim = "" Then
            blnDelTSEE = False
        End If

        If ls_Result = "0" Then blnDelTSEE = False

        If blnDelTSEE = True Then
            ' Only the user ID SUPERVISOR, compared in upper case, may delete when such items
            ' exist.
            If Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                Dim ls_YesNO As String
                ls_YesNO = "<script language=Javascript> " & "BRINOMEXShowModalAlert('Vendor Bill','You cannot delete this Vendor Bill because some of the items on this bill have already been billed.');" & " </script>"
                ' This alert is registered as a client script block, not a startup script like the
                ' closing-date alert.
                Page.ClientScript.RegisterClientScriptBlock(GetType(WebSuite.frmVendorBills), "Alert Message", ls_YesNO)
                Exit Sub
            End If
        End If

        ' Nothing is deleted here. The alert panel is shown with the time/expense checkbox, and
        ' the surrounding panels and grid are disabled so only the alert buttons respond.
        lblAlertTextDesc.Text = "Are you sure you want to delete "

        lblAlertTextDesc.Text += "the existing " & Session("VNDRCustonLabel") & " Bill?"

        PanelAlert.Visible = True
        chk_DeleteTEndEXP_OnVendorBillDelelete.Visible = True
        Panel1.Enabled = False
        pnlBottom.Enabled = False
        gridVendorBillsItems.Enabled = False

        ' This flag tells cmdAlertOk_Click that the pending confirmation is for the whole bill.
        Me.ViewState("blnDeleteWholeVB") = True
    End Sub

    ''' <summary>
    ''' Returns the next unused bill number, and the ByRef argument gets its bracketed template. For
    ''' example, a stored "INV{0099}" gives "INV0100", with "INV{0100}" in ls_VBInvNumFull. If
    ''' "INV0100" already exists, the loop goes on to "INV0101". ReducebyOne steps down instead of
    ''' up.
    ''' </summary>
    Public Function ff_getVBNum(Optional ByRef ls_VBInvNumFull As String = "",
                            Optional ReducebyOne As Boolean = False) As String


        Dim objConnection As OleDbConnection
        Dim liStart As Integer
        Dim liEnd As Integer
        Dim liLen As Integer
        Dim lsStart As String
        Dim lsEnd As String
        Dim lsNum As String
        Dim lsFormat As String
        Dim lsCheck As String
        Dim liInv As Integer
        Dim lsInvNum As String
        Dim lsVBNumFull As String = Nothing


        objConnection = CType(Session("cnGlobal"), OleDbConnection)
        ' "{1000}" is passed as the default. A value with no "}" after its first character goes
        ' through ff_AddCurlyBrackets, so "INV0077" becomes "INV{0077}".
        lsInvNum = gf_GetSettings(objConnection, "VB_LASTVBNUM", "{1000}", False, "", False)
        If lsInvNum.IndexOf("}") <= 0 Then
            lsInvNum = ff_AddCurlyBrackets(lsInvNum, False)
        End If

' GoTo target. Each pass re-parses lsInvNum, which the previous pass rewrote with the stepped
' number.
Start:
        liStart = -1
        liEnd = -1
        liLen = 0
        liStart = lsInvNum.IndexOf("{")
        If liStart >= 0 Then
            liEnd = lsInvNum.IndexOf("}", liStart)

            ' Without a "{...}" pair nothing is set, and the function returns Nothing.
            If liEnd > 0 And liEnd > liStart Then
                lsStart = lsInvNum.Substring(0, liStart)
                lsNum = lsInvNum.Substring(liStart + 1, liEnd - liStart - 1)
                lsEnd = lsInvNum.Substring(liEnd + 1)
                liLen = lsNum.Length
                If ReducebyOne = True Then
                    liInv = CInt(lsNum) - 1
                Else
                    liInv = CInt(lsNum) + 1
                End If
                lsFormat = CStr(liInv)
                ' Left-pads with zeros to the original digit width: "{0099}" plus one gives "100",
                ' padded to "0100". A longer result keeps its length, so "{999}" gives "1000".
                If lsFormat.Length < liLen Then
                    lsFormat = Space(liLen - lsFormat.Length) & lsFormat
                    lsFormat = lsFormat.Replace(" ", "0")
                End If
                lsInvNum = lsStart & "{" & lsFormat & "}" & lsEnd

                lsVBNumFull = lsStart & lsFormat & lsEnd

                lsCheck = String.Empty
                ' Apostrophes are doubled so the number stays inside the SQL string literal.
                lsCheck = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM VendorBill WHERE BillNumber='" &
                                                lsVBNumFull.ToString.Replace("'", "''") & "';",
                                                CType(Session("CnGlobal"), OleDbConnection))
                ' A count that is neither empty nor "0" means the number is taken, so the loop
                ' steps again from the new template.
                If Not lsCheck = "" AndAlso Not lsCheck = "0" Then
                    GoTo Start
                End If

            End If
        End If


        ' Both the ByRef output and ViewState get the bracketed template, while the caller gets
        ' the plain number.
        ls_VBInvNumFull = lsInvNum
        Me.ViewState("VBInvNumFull") = lsInvNum
        Return lsVBNumFull
    End Function

    ''' <summary>
    ''' Rewrites a plain bill number as prefix{digits}suffix so ff_getVBNum can step the digits, and
    ''' returns "{1000}" for blank input.
    ''' </summary>
    Friend Function ff_AddCurlyBrackets(pLastInvNum As String, Optional lbUpdate As Boolean = True)


        Dim ldrRow As DataRow
        Dim llPos As Short
        Dim li As Short
        Dim llClosePos As Short
        Dim lsCheck As Short
        Dim lsNewNo As String
        Dim lsTemp As String
        Dim lsTempNum As String
        Dim lsError As String

        Try
            If Trim(pLastInvNum) = "" Then
                ff_AddCurlyBrackets = "{1000}"
                Exit Function
            End If
            lsTemp = Trim(pLastInvNum)
            ' 9999 means "not found". InStr is 1-based and returns 0 when the text is absent, so
            ' zero results are ignored.
            llPos = 9999 : li = 0
            'Find the position of the first digit in lsTemp
            Do While li < 10
                lsCheck = CType(InStr(1, lsTemp, CStr(li)), Short)
                If lsCheck < llPos And lsCheck <> 0 Then llPos = lsCheck
                li = CType(li + 1, Short)
            Loop
            ' Scans character codes 33–47, 65–90 and 97–126. llClosePos is used only in the check
            ' below to tell whether any such character exists.
            llClosePos = 9999 : li = 33
            'Find the position of the first non-digit character in lsTemp
            Do While li < 48
                lsCheck = CType(InStr(1, lsTemp, Chr(li)), Short)
                If lsCheck < llClosePos And lsCheck <> 0 Then llClosePos = lsCheck
                li = CType(li + 1, Short)
            Loop
            li = 65
            Do While li < 91
                lsCheck = CType(InStr(1, lsTemp, Chr(li)), Short)
                If lsCheck < llClosePos And lsCheck <> 0 Then llClosePos = lsCheck
                li = CType(li + 1, Short)
            Loop
            li = 97
            Do While li < 127
                lsCheck = CType(InStr(1, lsTemp, Chr(li)), Short)
                If lsCheck < llClosePos And lsCheck <> 0 Then llClosePos = lsCheck
                li = CType(li + 1, Short)
            Loop
            If llClosePos = 9999 And llPos = 9999 Then
                ' No digit and no letter or symbol: Val gives "{0}". Digits only go to the digit
                ' run below, so "0042" keeps its padding as "{0042}".
                pLastInvNum = "{" & Val(pLastInvNum) & "}"
            Else
                Select Case llPos
                    ' A letter or symbol with no digit: a "0" is appended and bracketed, so "INV"
                    ' becomes "INV0", splits into "INV" and "0", and ends as "INV{0}".
                    Case 9999
                        lsTemp = lsTemp & "0"
                        pLastInvNum = lsTemp
                        llPos = Len(lsTemp)
                        lsTempNum = Microsoft.VisualBasic.Left(lsTemp, llPos - 1)
                        lsNewNo = Microsoft.VisualBasic.Right(lsTemp, Len(Trim(pLastInvNum)) - llPos + 1)
                        lsNewNo = Val(lsNewNo)
                        pLastInvNum = lsTempNum & "{" & lsNewNo & "}"
                    Case Else
                        ' Text before the first digit is the prefix. The digit run keeps its
                        ' padding and any text after it is kept: "INV0077" becomes "INV{0077}" and
                        ' "1050-A" becomes "{1050}-A".
                        lsTempNum = Microsoft.VisualBasic.Left(lsTemp, llPos - 1)
                        lsCheck = llPos
                        ' lsCheck stops at the first non-digit or one past the end. For "1050-A",
                        ' it stops at 5, giving "1050" and the tail "-A".
                        Do While lsCheck <= Len(lsTemp) AndAlso Mid(lsTemp, lsCheck, 1) Like "[0-9]"
                            lsCheck = CType(lsCheck + 1, Short)
                        Loop
                        lsNewNo = Mid(lsTemp, llPos, lsCheck - llPos)
                        pLastInvNum = lsTempNum & "{" & lsNewNo & "}" & Mid(lsTemp, lsCheck)
                End Select
            End If
            pLastInvNum = Trim(pLastInvNum)
            ff_AddCurlyBrackets = pLastInvNum
            lsError = ""
        Catch ex As Exception
            ' After an exception is logged, nothing has been assigned to the function, so it
            ' returns Nothing.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ldrRow = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The mode is trimmed and compared in upper case. "Hide Edit Panel" shows the grid and gates
    ''' delete on giVB_AllowDelete; "Hide Grid" shows the detail panel with delete disabled. Any
    ''' other value changes nothing.
    ''' </summary>
    Public Sub HideControls(Optional pMode As String = "Hide Grid")
        Select Case pMode.Trim.ToUpper
            Case "Hide Edit Panel".Trim.ToUpper
                pnlVBItemDetails.Style.Add("display", "none")
                gridVendorBillsItems.Style.Add("display", "block")
                lnkSave.Enabled = False
                txtBillNo.Enabled = False
                lnkClose.Text = "Close"
                lnkClose.ToolTip = "Close"
                LblDetails.Visible = False
                hrDetails.Style.Add("visibility", "hidden")
                lnkDelete.Enabled = Session("giVB_AllowDelete")
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Vendor_Bills_Overview.htm',false)")
                lnkJournalReport.Enabled = True
            Case "Hide Grid".Trim.ToUpper
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/vendor_bills_-_general_tab.htm',false)")

                mdlWebUI.SetVisibilityCssStyle(pnlVBItemDetails, True)
                pnlVBItemDetails.Visible = True

                gridVendorBillsItems.Style.Add("display", "none")

                lnkClose.Text = "Return"
                lnkClose.ToolTip = "Back"
                LblDetails.Visible = True
                hrDetails.Style.Add("visibility", "visible")
                ' The empty Then branch leaves lnkSave as it was when approved bills may not be
                ' edited and the status is "2".
                If Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2" Then
                Else
                    lnkSave.Enabled = True
                End If

                lnkDelete.Enabled = False
                txtBillNo.Enabled = True
                lnkJournalReport.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Re-enables the controls disabled for the alert, then acts on the whole-bill flag set in
    ''' lnkDelete_Click.
    ''' </summary>
    Protected Sub cmdAlertOk_Click(sender As Object, e As EventArgs) Handles cmdAlertOk.Click
        PanelAlert.Visible = False
        pnlBottom.Enabled = True
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        gridVendorBillsItems.Enabled = True
        lnkUpdateVB.Visible = True
        lnkUpdateVB.Enabled = True

        'Check if we want to delete the whole Bill
        If IsNothing(Me.ViewState("blnDeleteWholeVB")) = False Then
            If Me.ViewState("blnDeleteWholeVB") = True Then
                'We proceed now with deleting all Bill data, its memorized schedule with it
                DeleteMemorizedBill(Me.ViewState("VendorBillGuidID").ToString)
                fp_DeleteWholeBill()
                ' Cleared so a later OK on this panel is not taken as another whole-bill delete.
                Me.ViewState("blnDeleteWholeVB") = False

                'We need to fill the grid with the previous AP
                fp_fillGridPreviousVendorBill(0, "", 10)
                lnkNew_Click(Nothing, Nothing)
                Exit Sub
            End If
        End If

        ' Any confirmation other than a whole-bill delete goes to btnDel_Click, and the grid
        ' selection is cleared after it.
        btnDel_Click(Nothing, Nothing)
        gridVendorBillsItems.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Restores the same panels as OK except lnkUpdateVB, and clears the whole-bill flag.
    ''' </summary>
    Protected Sub cmdAlertCancel_Click(sender As Object, e As EventArgs) Handles cmdAlertCancel.Click
        PanelAlert.Visible = False
        pnlBottom.Enabled = True
        Panel1.Enabled = True
        pnlVBItemDetails.Enabled = True
        gridVendorBillsItems.Enabled = True
        Me.ViewState("blnDeleteWholeVB") = False
    End Sub

    Protected Sub chkChangeBillNo_CheckedChanged(sender As Object, e As EventArgs) Handles chkChangeBillNo.CheckedChanged

    End Sub

    ''' <summary>
    ''' Opens the project journal in a new window. The project ID comes from cell 3 of the selected
    ''' grid row, jLinkID is the bill GUID string and JType is 9. An empty GUID registers nothing,
    ''' and any exception, such as no selected row, ends the handler quietly.
    ''' </summary>
    Protected Sub lnklistProjJournal_Click(sender As Object, e As EventArgs) Handles lnklistProjJournal.Click
        Try
            Dim ls_ScriptString As String
            Dim guidVBkey As String = Me.ViewState("VendorBillGuidID_AsString") 'Guid value as string ie. {E29EFC70-BCB2-4AB2-8400-DD5C91A05DEC}

            ls_ScriptString = "<script language=Javascript> var Nwnd=window.open('../Project/ProjectJournal.aspx?jProjectID=" &
                    gridVendorBillsItems.SelectedItem.Cells(3).Text
            ls_ScriptString = ls_ScriptString & "&jLinkID=" & guidVBkey
            ls_ScriptString = ls_ScriptString & "&JType=9'"

            If guidVBkey = "" Then
            Else
                ClientScript.RegisterClientScriptBlock(GetType(WebSuite.frmVendorBills), "MyWin", ls_ScriptString & ",'ProjectJournal','status=0,top=200,left=50,toolbar=0,width=980,height=650,scrollbars=0,resizable=0');Nwnd.focus()</script>")
            End If
        Catch colErrors As Exception

        Finally

        End Try
    End Sub

#End Region


#Region "******************************************************** Show or Hide panels "

    ''' <summary>
    ''' Resets the item entry fields to their starting values, with units defaulting to "1".
    ''' </summary>
    Private Sub fp_ClearPreviousItemDetails()
        chkBillable.Checked = False
        chkXtra.Checked = False
        txtUnits.Text = "1"
        txtNewMemo.Text = ""
    End Sub

#End Region

End Class
