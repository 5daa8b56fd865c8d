' Supports the payment screen's edit and security handling. Before a payment is edited, its
' payment and transaction rows are copied into ViewState. While the page is still in edit mode,
' those copies can later be inserted back into the database through the session connection. A
' per-user flag string is built into Session("PaymentSecurity"). SetPaymentSecurity and
' AddAttributesToControls read that string to enable controls and attach client script, so
' GetPaymentSecurity has to run before either of them.
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
#End Region

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region "Local Declarations..."
#End Region

#Region "Payment Procedures"

    'To save the current payment and trnsaction tables in viewstate befor it is being opened for editing.  

    Private Function fp_CopyEditPayment() As Boolean
        ' Reads every transaction and payment row for the session's PrevPayID and keeps them as
        ' ViewState snapshots for fp_SaveEditPayment. If PrevPayID is missing, ToString throws,
        ' the alert shows and the result is False.
        Try
            Dim lsPayID As String = ""
            Dim lsSQL As String

            lsPayID = ""
            lsPayID = Session("PrevPayID").ToString

            ' Single quotes are doubled so the ID stays inside the SQL string literal.
            lsSQL = "SELECT * FROM TransactionTable WHERE TransactionTable.PayID ='" & lsPayID.ToString.Replace("'", "''") & "';"
            fdt_TransactionTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSQL, True)
            Me.ViewState("dt_TransactionTable") = Me.fdt_TransactionTable

            lsSQL = "SELECT * FROM Payment WHERE Payment.PayID ='" & lsPayID.ToString.Replace("'", "''") & "';"
            fdt_PaymentTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSQL, True)
            Me.ViewState("dt_PaymentTable") = Me.fdt_PaymentTable

            Return True

        Catch ex As Exception
            Alert.Show(ex.Message, "", False, "", Me.Page.Title)
            Return False
        End Try

    End Function

    'To undo all the changes if EDIT button is clicked

    Private Function fp_SaveEditPayment() As Boolean

        ' Inserts the ViewState snapshots taken by fp_CopyEditPayment as new rows. It returns True
        ' at once when not in edit mode, and False when either snapshot is missing.
        Dim Adapter As OleDbDataAdapter
        Dim Builder As OleDbCommandBuilder
        Dim LDS_Temp As DataSet
        Dim lsSQL As String
        Dim i As Integer
        Dim ldr() As Object

        Try

            If Me.ViewState("fb_IsInEditMode") = False Then
                Return True
            End If

            'Return if viewstate is not assigned
            If Me.ViewState("dt_PaymentTable") Is Nothing OrElse Me.ViewState("dt_TransactionTable") Is Nothing Then
                Return False
            End If

            lsSQL = ""
            LDS_Temp = New DataSet
            Adapter = Nothing
            ' 1=2 returns no rows but gives the column schema. The command builder needs it to
            ' generate the INSERT used by Update, and the rows added below must match it.
            lsSQL = "SELECT * FROM TransactionTable WHERE 1=2"
            Adapter = New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
            Builder = New OleDbCommandBuilder(Adapter)
            Adapter.Fill(LDS_Temp, "TransactionTable")
            ' Each row is added from its ItemArray, so it is in the Added state and Update inserts
            ' it rather than updating an existing record.
            For i = 0 To CType(Me.ViewState("dt_TransactionTable"), DataTable).Rows.Count - 1
                ldr = CType(Me.ViewState("dt_TransactionTable"), DataTable).Rows(i).ItemArray
                LDS_Temp.Tables("TransactionTable").Rows.Add(ldr)
            Next
            Adapter.Update(LDS_Temp, "TransactionTable")
            ' The transaction snapshot is swapped for an empty clone right after it is written. If
            ' the Payment insert below then fails, a retry does not insert the transactions a
            ' second time.
            Me.ViewState("dt_TransactionTable") = CType(Me.ViewState("dt_TransactionTable"), DataTable).Clone()
            ' Clear empties every table in the DataSet, so the reused set holds no leftover
            ' transaction rows when Payment is filled into it.
            LDS_Temp.Clear()

            lsSQL = "SELECT * FROM Payment WHERE 1=2"
            Adapter = New OleDbDataAdapter(lsSQL, CType(Session("cnGlobal"), OleDbConnection))
            Builder = New OleDbCommandBuilder(Adapter)
            Adapter.Fill(LDS_Temp, "Payment")
            For i = 0 To Me.ViewState("dt_PaymentTable").Rows.Count - 1
                ldr = Me.ViewState("dt_PaymentTable").Rows(i).ItemArray
                LDS_Temp.Tables("Payment").Rows.Add(ldr)
            Next
            Adapter.Update(LDS_Temp, "Payment")

            ' Clearing the flag and the saved tables makes the restore run once. On an exception
            ' they stay set, so a later call repeats what was not yet written.
            Me.ViewState("fb_IsInEditMode") = False
            Me.ViewState("dt_PaymentTable") = Nothing
            Me.ViewState("dt_TransactionTable") = Nothing
            Me.ViewState("fb_IsInEditMode") = False
            Return True

        Catch ex As Exception
            Alert.Show(ex.Message, "", False, "", Me.Page.Title)
            Return False
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Builds Session("PaymentSecurity"), one digit per flag, from the user's stored settings. It
    ''' also sets the skip-employee-control session flag and ends the response when flag 0 is "0".
    ''' </summary>
    Private Sub GetPaymentSecurity(ByVal UID As String)
        Dim lsSecString As String
        Dim lbytSecArray(11) As Byte
        Dim Cntr As Int16
        Dim Cntr1 As Int16
        Dim lstrSecurityString As String

        'initialize security array 
        For Cntr = 0 To 11
            ' Every flag starts as 1, so a position the stored string leaves unset or unreadable
            ' stays granted.
            lbytSecArray(Cntr) = CByte("1")
        Next
        Session("PaymentSecurity") = String.Empty

        Session("giPayment_SkipEmployeeControl") = True
        lstrSecurityString = String.Empty
        'exit if user is supervisor or security is not enabled
        If Session("gs_UserID").ToUpper = "SUPERVISOR" OrElse Session("gb_SecurityOn") = False Then
            ' This fixed string has eleven flags and returns before the skip-employee flag is
            ' changed, so that flag stays True.
            Session("PaymentSecurity") = "11111111111"
            Exit Sub
        End If

        'Get the user security for this screen.
        lsSecString = gf_GetSecuritySettings(14, UID, CType(Session("cnGlobal"), OleDbConnection), True, False)


        ' Replace does not handle overlapping matches, so it runs repeatedly to fill empty fields.
        ' For example, "0|||1" becomes "0|1||1" and then "0|1|1|1".
        lsSecString = lsSecString.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|") 'Replace || with |1|
        ' Pads to at least 22 characters, which is eleven "x|" pairs, one per flag. For example, "0|1|"
        ' gets nine more "1|" pairs, so the flags it leaves out read as granted.
        If lsSecString.Length <= 22 Then
            While lsSecString.Length < 22
                lsSecString += "1|"
            End While

        End If

        ' A leading pipe is dropped along with the final character. For example, "|0|1|" becomes
        ' "0|1".
        If Left$(lsSecString, 1) = "|" Then lsSecString = Mid$(lsSecString, 2, lsSecString.Length - 2)
        Cntr1 = 0
        ' Flags sit at even indexes, with pipes between them. Past the twelfth flag the array
        ' index fails, and both that error and the append error are swallowed, so extra flags are
        ' left out of the result.
        For Cntr = 0 To Len(Trim(lsSecString)) - 1 Step 2
            Try
                lbytSecArray(Cntr1) = CByte("1")
            Catch
            End Try
            Try
                ' CByte of a non-digit throws, and the 1 set just above then stands. Any digit is
                ' copied as is, so the result can hold digits other than 0 and 1.
                lbytSecArray(Cntr1) = CByte(lsSecString.Substring(Cntr, 1))
            Catch
            End Try
            Try
                lstrSecurityString &= lbytSecArray(Cntr1)
            Catch
            End Try

            Cntr1 = Cntr1 + 1
        Next
        Session("PaymentSecurity") = lstrSecurityString
        'If Period Skip Employee Screen is Set then
        If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
            Session("giPayment_SkipEmployeeControl") = True
        Else
            ' Flag 10 decides the skip-employee-control setting; CBool turns "1" into True and "0"
            ' into False. The BAS and LITE flavors always skip it.
            Session("giPayment_SkipEmployeeControl") = CBool(lstrSecurityString.Substring(10, 1))
        End If

        'exit if user is denied
        If lstrSecurityString.Substring(0, 1) = "0" Then
            Response.Write(gs_SecurityPermissionMessage)
            ' Response.End stops the rest of the page from running after the permission message is
            ' written.
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Applies the stored flag string to the page's controls on each call. Security off or the
    ''' supervisor account leaves the controls as they are.
    ''' </summary>
    Private Sub SetPaymentSecurity()
        Dim lstrSecurityString As String

        'exit if the security is OFF.
        If Session("gb_SecurityOn") = False Then Exit Sub

        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then Exit Sub

        lstrSecurityString = DirectCast(Session("PaymentSecurity"), String)
        'validate that the string is not Nothing
        If lstrSecurityString Is Nothing Then Exit Sub

        'exit if user is denied
        If lstrSecurityString.Substring(0, 1) = "0" Then

            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Flag 1 controls Save and Delete-and-Reenter when an existing payment is selected in the
        ' grid.
        If gridPreviousPayments.SelectedIndex >= 0 Then
            If lstrSecurityString.Substring(1, 1) = "1" Then
                lnkSave.Enabled = True
                lnkDeleteAndReenter.Enabled = True
            Else
                lnkDeleteAndReenter.Enabled = False
                lnkSave.Enabled = False
            End If
        End If

        'Delete/Void link button security implementation
        If lstrSecurityString.Substring(2, 1) = "1" Then
            lnkDelete.Enabled = True
            lnkVoid.Enabled = True
        Else
            lnkDelete.Enabled = False
            lnkVoid.Enabled = False
            lnkVoid.Attributes.Remove("onclick")
        End If

        ' Flag 3 covers saving a new payment, when no grid row is selected. When it is denied
        ' outside edit mode, the amount field and bounced-check link are locked as well.
        If gridPreviousPayments.SelectedIndex = -1 Then
            If lstrSecurityString.Substring(3, 1) = "1" Then
                lnkSave.Enabled = True
            ElseIf Me.ViewState("fb_IsInEditMode") = False Then
                Me.txtAmount.Enabled = False
                Me.lnkSave.Enabled = False
                Me.lnkBouncedChecks.Enabled = False
            End If
        End If

        ' When flag 4 is "0", the view is forced to index 1 and client selection is locked, while
        ' the project ID inputs stay enabled.
        If lstrSecurityString.Substring(4, 1) = "0" Then
            ddViewBy.SelectedIndex = 1
            ddViewBy.Enabled = False
            txtInv_ClientID.Enabled = False
            chkShowActiveClientOnly.Enabled = False
            chkShowActiveProjectIDonly.Enabled = True
            txtProjectID.Enabled = True
            lstclient.Enabled = False
        Else
            ddViewBy.Enabled = True
            txtInv_ClientID.Enabled = True
            chkShowActiveClientOnly.Enabled = True
            chkShowActiveProjectIDonly.Enabled = True
            txtProjectID.Enabled = True
            lstclient.Enabled = True
        End If

        If lstrSecurityString.Substring(5, 1) = "1" Then
            gridPreviousPayments.Enabled = True
        Else
            gridPreviousPayments.Enabled = False

            ' With the grid disabled, the image button's script shows the refusal and returns
            ' false, so no postback happens.
            imgbtnPaymentgrid.Attributes.Add("onclick", "JavaScript:alert('You do not have permission to access this Feature.Please contact your System Administrator.');return false;")
        End If

        If lstrSecurityString.Substring(6, 1) = "1" Then
            lnkPrint.Enabled = True
        Else
            lnkPrint.Enabled = False
        End If

        ' Coming from a credit memo, flag 3 is checked again whatever grid row is selected, so it
        ' can re-enable Save after flag 1 turned it off.
        If (Not Me.Request.QueryString("PaymentcalledFrom") Is Nothing) AndAlso (Me.Request.QueryString("PaymentcalledFrom").ToUpper = "CREDITMEMO") Then
            If lstrSecurityString.Substring(3, 1) = "1" Then
                lnkSave.Enabled = True
            ElseIf Me.ViewState("fb_IsInEditMode") = False Then
                Me.txtAmount.Enabled = False
                Me.lnkSave.Enabled = False
            End If
        End If


        'If Period Skip Employee Screen is Set then
        If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
            Session("giPayment_SkipEmployeeControl") = True
        Else
            ' This is recomputed from flag 10 the same way GetPaymentSecurity does.
            Session("giPayment_SkipEmployeeControl") = CBool(lstrSecurityString.Substring(10, 1))
        End If
    End Sub

    ''' <summary>
    ''' Attaches client-side handlers and builds the list-lookup scripts for the current view mode.
    ''' It reads flags 2, 3 and 4 from Session("PaymentSecurity"), which must already be set.
    ''' </summary>
    Private Sub AddAttributesToControls()

        lstbxmemo.Style("visibility") = "hidden"
        lstbxmemo.Style("display") = "none"
        lstbxmemo.Style("overflow") = "hidden"
        lstbxReference.Style("visibility") = "hidden"
        lstbxReference.Style("display") = "none"
        lstbxReference.Style("overflow") = "hidden"

        lstbxmemo.Attributes.Add("onclick", "javascript:ListBoxSelect('lstbxmemo','txtMemo')")
        lstbxReference.Attributes.Add("onclick", "javascript:ListBoxSelect('lstbxReference','txtReference')")

        ' The delete and void confirmation scripts are attached only when flag 2 is granted and
        ' hdnCompanyClosingDateExpired holds "False". Otherwise any click script already on the
        ' control is left or removed.
        If DirectCast(Session("PaymentSecurity"), String).Substring(2, 1) = "0" Then
            lnkVoid.Attributes.Remove("onclick")
        ElseIf hdnCompanyClosingDateExpired.Value = "False" Then
            lnkVoid.Attributes.Add("onclick", "javascript:return DeletePaymentRecord(false);")
        End If

        If DirectCast(Session("PaymentSecurity"), String).Substring(2, 1) = "1" Then
            If hdnCompanyClosingDateExpired.Value = "False" Then
                lnkDelete.Attributes.Add("onclick", "javascript:return DeletePaymentRecord(true);")
            End If
        Else
            lnkDelete.Attributes.Remove("onclick")
        End If


        txtAmount.Attributes.Add("onchange", "javascript:EnforceNumberOfGlobalDecimals(this,'Amount');fillRemainder();")
        txtAmount.Attributes.Add("onkeyup", "javascript:return ValidateForNumerical('txtAmount')")
        ' Without flag 3, Save gets no client confirmation script.
        If DirectCast(Session("PaymentSecurity"), String).Substring(3, 1) = "1" Then
            lnkSave.Attributes.Add("onclick", "javascript:return SavePaymentRecord();")
        End If

        chkAutoApply.Attributes.Add("onclick", "javascript:AutoApply();ShowDetailsIcon();")

        chkApplyRet.Attributes.Add("onclick", "javascript:UseRetainer()")
        ddPayMethod.Attributes.Add("onchange", "javascript:UseRetainer();if(document.getElementById('ddPayMethod').value=='Debit' || document.getElementById('ddPayMethod').value=='NSF')document.getElementById('chkAutoApply').disabled=true; else document.getElementById('chkAutoApply').disabled=false;")

        lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/payment.htm','false')")
        lnkHelpBC.Attributes.Add("href", "javascript:DisplayHelp('/Charge_Bounced_Check.htm','false')")

        txtProjectID.Attributes.Add("onkeyup", "javascript:GetItemsPayment(this,'ddViewBy',event)")
        txtProjectID.Attributes.Add("autocomplete", "off")
        txtProjectID.Attributes.Add("onblur", "javascript:onclicklist2()")
        txtInv_ClientID.Attributes.Add("onkeyup", "javascript:GetItemsPayment(this,'ddViewBy',event);")
        txtInv_ClientID.Attributes.Add("autocomplete", "off")
        txtInv_ClientID.Attributes.Add("onblur", "javascript:onclicklist2()")

        ' ddViewBy index 0 looks up by client, 2 by invoice and 3 by reference. Any other index,
        ' including the index 1 forced by flag 4, uses the project lookup below.
        If ddViewBy.SelectedIndex = 0 Then
            lblClient_Inv_ID.Text = Session("Client_CustomLabel") & " ID:"

            If txtInv_ClientID.Text <> "" Then
                ' The client ID is JavaScript-encoded and then escaped, so quotes in it cannot
                ' break the inline script or the query string.
                lstproject.Attributes.Add("onclick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectID&CRul=True&flts=False&CLPS=True&status=" & liStatusProj & "&SkipEmployeeControl=" & Session("giPayment_SkipEmployeeControl") & "&ClntID='+escape('" & HttpUtility.JavaScriptStringEncode(txtInv_ClientID.Text) & "'),'divFullList','txtProjectID');document.getElementById('HiddenDoPostBackProj').value=1;")
            Else
                lstproject.Attributes.Add("onclick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectID&CRul=True&flts=False&SkipEmployeeControl=" & Session("giPayment_SkipEmployeeControl") & "&status=" & liStatusProj & "','divFullList','txtProjectID');document.getElementById('HiddenDoPostBackProj').value=1;")
            End If
            lstclient.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=5&ReqObj=0&CRul=True&flts=False&SkipEmployeeControl=" & Session("giPayment_SkipEmployeeControl") & "&ShowActiveClientsOnly=" & lstrShowActiveCli & "&Submit=true','divFullList','txtInv_ClientID',true)")

        ElseIf ddViewBy.SelectedIndex = 2 Then
            lblClient_Inv_ID.Text = "Invoice No:"
            lstclient.Attributes.Add("onclick", "javascript:GetFullList('txtBx=11&ReqObj=&reqtextbxName=txtInv_ClientID&CRul=True&flts=False&SkipEmployeeControl=" & Session("giPayment_SkipEmployeeControl") & "','divFullList','txtInv_ClientID')")
        ElseIf ddViewBy.SelectedIndex = 3 Then
            lblClient_Inv_ID.Text = "Reference No:"
            If Me.ViewState("lsReferenceField") & "" <> "" Then
                lblClient_Inv_ID.Text = IIf(Me.ViewState("lsReferenceField").ToString.ToUpper = "RFNUMBER", "Referral No:", "Reference No.:")
            End If
            lstclient.Attributes.Add("onclick", "javascript:GetFullList('txtBx=30&ReqObj=&reqtextbxName=txtInv_ClientID&CRul=True&flts=False&SkipEmployeeControl=" & Session("giPayment_SkipEmployeeControl") & "&pReferenceField=" & Me.ViewState("lsReferenceField") & "','divFullList','txtInv_ClientID')")
        Else
            ' PCEmpMNGR is True only when flag 4 is "0". CBool("0") is False, so a "0" flag
            ' compares equal and gives True.
            lstproject.Attributes.Add("onclick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProjectID&CRul=True&flts=False&status=" & liStatusProj & "" & "&SkipEmployeeControl=" & Session("giPayment_SkipEmployeeControl") & "&PCEmpMNGR=" & IIf(CBool(DirectCast(Session("PaymentSecurity"), String).Substring(4, 1)) = CBool("0"), True, False) & "','divFullList','txtProjectID');document.getElementById('HiddenDoPostBackProj').value=1;")
        End If
        ' A list click sets HiddenDoPostBackProj to 1, so the next focus on the project box posts
        ' back to load the chosen project.
        txtProjectID.Attributes.Add("onfocus", "if(document.getElementById('HiddenDoPostBackProj').value==1) __doPostBack('txtProjectID','');")

        If gridPreviousPayments.SelectedIndex <> -1 Then
            Try
                ' Cell 12 equal to "1" marks the selected payment as already void. These handlers
                ' are set after the ones above, so for such a row they are the last onclick
                ' written. A missing cell throws, and the error is ignored.
                If gridPreviousPayments.SelectedItem.Cells(12).Text = "1" Then
                    lnkDelete.Attributes.Add("onclick", "javascript:return confirm('Are you sure to delete a void payment');")
                    lnkVoid.Attributes.Add("onclick", "javascript:alert('Payment Already Void.');return false;")
                End If
            Catch ex As Exception
            End Try
        End If

        '... To have a unique id & not to use the Load Payment at Payment Screen
        If Me.ViewState("PayID") Is Nothing OrElse Me.ViewState("PayID").ToString = "" Then
            Me.ViewState("PayID") = "{}UnSavedPaymentAttachments{}"
        End If
        Dim lbyScreenID As Integer = 10
        lnkAttachFiles.Attributes.Add("onclick", "javascript:openFileAttachment('" & lbyScreenID.ToString & "','" & Me.ViewState("PayID").ToString & "');return false;")

    End Sub

End Class
End Namespace
