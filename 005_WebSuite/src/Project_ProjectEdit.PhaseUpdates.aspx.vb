Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    ''' <summary>
    ''' Runs only while HiddenField1 is "1", which marks a changed client. It moves every purchase
    ''' order that has at least one detail line for the session's ProjectID to the client in
    ''' txtClientAjax. Because it resets the flag, a later HiddenField1 check in the same request,
    ''' such as the one in fp_UpdateProjectPhases, no longer sees the change.
    ''' </summary>
    Private Sub fpUpdateClientPO()

        Dim strSQLString As String = ""

        If Me.HiddenField1.Text = "1" Then
            ' The two providers need different join-update syntax. The SQL form puts FROM and the
            ' join after SET, while the other form (Access/JET style) joins inside the UPDATE
            ' clause. Both bind the new client ID to the single ? mark.
            If UCase(Session("gs_DataProvider")) = "SQL" Then

                strSQLString = "UPDATE PurchaseOrder SET PurchaseOrder.ClientID=? from PurchaseOrder INNER JOIN PurchaseOrderDetail ON PurchaseOrder.POID=PurchaseOrderDetail.POID WHERE PurchaseOrderDetail.ProjectID='" + Session("ProjectID") + "';"

            Else

                strSQLString = "UPDATE PurchaseOrder INNER JOIN PurchaseOrderDetail ON PurchaseOrder.POID=PurchaseOrderDetail.POID SET PurchaseOrder.ClientID=? WHERE PurchaseOrderDetail.ProjectID='" + Session("ProjectID") + "';"

            End If

            fp_ExecuteParameterized(strSQLString, txtClientAjax.Text)

            ' Clearing the flag makes a second call in the same postback do nothing.
            Me.HiddenField1.Text = "0"
        End If

    End Sub

    ''' <summary>
    ''' Executes a non-query on the shared session connection. OleDb placeholders are positional:
    ''' the "?" name is ignored, so pValues must be given in the same order as the ? marks in pSQL.
    ''' With no values the SQL runs as written. Exceptions from the command reach the caller, but
    ''' the connection is closed first if this method opened it.
    ''' </summary>
    Private Sub fp_ExecuteParameterized(ByVal pSQL As String, ByVal ParamArray pValues() As Object)
        Dim objConn As OleDb.OleDbConnection = CType(Session("cnGlobal"), OleDb.OleDbConnection)
        Dim blnOpened As Boolean = False
        Using objCmd As New OleDb.OleDbCommand(pSQL, objConn)
            For Each objValue As Object In pValues
                ' A Nothing value is sent as DBNull, so the column becomes NULL. An empty string
                ' is still sent as an empty string.
                objCmd.Parameters.AddWithValue("?", If(objValue, DBNull.Value))
            Next
            ' The connection is opened only if it is closed, and blnOpened makes sure only a
            ' connection opened here gets closed. A caller that already holds it open keeps it
            ' open.
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
                blnOpened = True
            End If
            Try
                objCmd.ExecuteNonQuery()
            Finally
                If blnOpened Then objConn.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Copies edited values from the form to the current project and the projects below it. Each
    ''' section runs only when its hidden flag was set on the client side. The client check can
    ''' leave the method early, which skips every section after it.
    ''' </summary>
    Private Sub fp_UpdateProjectPhases(ByVal pHierarchyData As String)

        Dim lstParams As New List(Of Object)
        Dim strSQL2Update As String = String.Empty
        Dim strSQL As String
        Dim objDataAdapter2 As OleDb.OleDbDataAdapter
        Dim strSQLSelect As String = String.Empty
        Dim objTable As DataTable
        Dim i As Integer

        ' The argument is replaced by the list built from the session's ProjectID, and every IN
        ' (...) below uses it. Since it is pasted straight into IN (...), it has to be a
        ' comma-separated list of quoted IDs. The main update further down also puts it after the
        ' project's own quoted ID and a comma, so it must not be empty there.
        pHierarchyData = ff_GetAllChildNodes(Session.Item("ProjectID").ToString)
        '****************************************' update phases status for 2.4
        If hdnPrjPhasesStatusChange.Value = "True" Then

            fp_UpdatetProjectPhasesStatus(pHierarchyData)

        End If
        '****************************************' update phases Custom invoice number for 2.4
        If hdnPrjPhasesCustomInvoicenoChange.Value = True Then

            ' Unlike the other flags, this hidden value is compared with the Boolean True rather
            ' than the text "True", so VB converts the hidden text before comparing.
            fp_UpdatetProjectPhasesCustInvNo(pHierarchyData)

        End If
        ' update Contract Amount For its Phases

        If hdnContAmtChangeForPhases.Value = "True" Then


            ' Both branches build the same query. It reaches only the direct children of the
            ' project in lblID that have a PhasePercent, not deeper levels.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQLSelect = "SELECT * FROM Project WHERE ParentProjectID = '" & Me.lblID.Text.Trim & "' AND PhasePercent IS NOT NULL"
            Else
                strSQLSelect = "SELECT * FROM Project WHERE ParentProjectID = '" & Me.lblID.Text.Trim & "' AND PhasePercent IS NOT NULL"

            End If

            objTable = New DataTable
            ' Fill opens and closes a closed connection by itself, so no explicit Open is needed
            ' here.
            objDataAdapter2 = New OleDb.OleDbDataAdapter(strSQLSelect, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            objDataAdapter2.Fill(objTable)

            If objTable.Rows.Count > 0 Then
                For i = 0 To objTable.Rows.Count - 1
                    ' Each phase gets the new contract amount from the form together with its own
                    ' stored percent. The phase amount is worked out inside
                    ' fp_ChangeContAmtForPhases.
                    fp_ChangeContAmtForPhases(objTable.Rows(i).Item("ProjectID"), txtContractAmt.Text, objTable.Rows(i).Item("PhasePercent"))
                Next
            End If
            objDataAdapter2.Dispose()
            objTable.Dispose()

        End If
        '=============================================================================================='
        'Check to see if the Client Manager has been changed and if so, update
        '=============================================================================================='
        If HiddenField1.Text = "1" Then

            ' A phase, meaning a project that has a parent, may not take a new client. The box is
            ' reset to the old client, and Exit Sub also skips the invoice, contact, manager,
            ' class and address sections.
            If fp_IsPhase() Then
                strSQL2Update = "You cannot associate a new " & Session("Client_CustomLabel") & " for " & Session("gs_Project_CusLabels_0") & "s that have a Parent " & Session("gs_Project_CusLabels_0") & "."
                strSQL2Update += " You can however change the " & Session("Client_CustomLabel") & " for the top level " & Session("gs_Project_CusLabels_0") & "."

                Alert.Show(strSQL2Update)
                txtClientAjax.Text = Me.hdnOldClient.Value

                Exit Sub
            End If

            ' The statement is built first but runs only after the four helpers.
            ' fp_UseClientTaxExp copies the new client's NoTax into chkTaxExempted before then.
            strSQLSelect = "UPDATE Project SET "
            strSQLSelect += "ClientID = ?"
            strSQLSelect += " WHERE ProjectID IN (" & pHierarchyData & ");"

            fp_UpdatedClientID()
            fp_UseClientTaxExp()
            fp_SetClientFeeSchedule()
            fp_UpdateClientIDPhases(pHierarchyData)

            Try
                ' A failure here is logged and shown, but the method goes on with the remaining
                ' sections.
                fp_ExecuteParameterized(strSQLSelect, txtClientAjax.Text.Trim)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
                Alert.Show("The " & Session("Client_CustomLabel") & " could not be updated.")
            Finally
            End Try
        End If
        '=============================================================================================='
        'Check to see if the Invoice info has been changed and if so, update
        '=============================================================================================='
        If Me.hdnInvoiceChange.Value = "True" Then

            fp_InvoiceChangeToPhases(pHierarchyData)

        End If

        ' When the main address block also runs, CliConID is written again there with the same
        ' selected value.
        If hdnIsContactChange.Value = "1" Then
            fp_ExecuteParameterized("UPDATE Project SET CliConID = ? WHERE ProjectID IN (" & pHierarchyData & ");", cmbContact2.SelectedValue)
        End If

        '=============================================================================================='
        'Check to see if the manager has been changed and if so, update
        '=============================================================================================='
        If Me.hdnChangePhasesManager.Value = "True" Then
            fp_ExecuteParameterized("UPDATE Project SET EmployeeID = ? WHERE ProjectID IN (" & pHierarchyData & ");", txtMangr.Text)
            ' The saved manager becomes the new baseline that later comparisons start from.
            Me.hdnOldMangerID.Value = txtMangr.Text

        End If
        '================================================================================================'
        'Check to see if the Class has been changed and if so, update for main project and children projects
        '================================================================================================='
        strSQL = ""

        ' The statement is built on every call but runs only when hdnChangeClass is "True". An
        ' empty selection writes NULL and has no ? mark, so no value is passed for it.
        strSQL = "UPDATE Project SET "
        If ddClassList.SelectedValue = "" Then
            strSQL += "ClassID=null WHERE ProjectID IN (" & pHierarchyData & ");"
        Else
            strSQL += "ClassID = ? WHERE ProjectID IN (" & pHierarchyData & ");"
        End If
        If Me.hdnChangeClass.Value = "True" Then
            If ddClassList.SelectedValue = "" Then
                fp_ExecuteParameterized(strSQL)
            Else
                fp_ExecuteParameterized(strSQL, Me.ddClassList.SelectedValue)
            End If
            Me.hdnOldClassID.Value = ddClassList.SelectedValue
            ' Resetting the flag keeps the next save from writing the class again.
            Me.hdnChangeClass.Value = "False"
        End If
        '=============================================================================================='
        'Update Projects (2); the main project and the phases
        '=============================================================================================='

        If hiddenProjPhase.Value = "True" Or hdnMainProjAddress.Value = "True" Then

            ' Session ProjectID is set before the WHERE clause below reads it, so the update
            ' targets the project shown in lblID.
            Session("ProjectID") = lblID.Text

            strSQLSelect = "UPDATE Project SET "
            '=============================================================================================='
            'Only update the client address if the Main project button has been selected...
            '=============================================================================================='
            If hdnMainProjAddress.Value = "True" Then

                ' Text fields go into quoted literals after gf_CleanString. Only the FS IDs,
                ' interest days and contact further down are passed as parameters.
                strSQLSelect += "ProjectStreet = '" & mdlGProc.gf_CleanString(txtStreet.Text) & "', "
                strSQLSelect += "ProjectStreet2 = '" & mdlGProc.gf_CleanString(txtStreet2.Text) & "', "
                strSQLSelect += "ProjectCity = '" & mdlGProc.gf_CleanString(txtCity.Text) & "', "
                strSQLSelect += "ProjectState = '" & mdlGProc.gf_CleanString(txtState.Text) & "', "
                ' Dashes are removed from the zip, so "12345-6789" is stored as "123456789".
                ' gf_AppendSQLUpdateString returns the column assignment, and the comma is added
                ' here.
                strSQLSelect += mdlGProc.gf_AppendSQLUpdateString("ProjectZip", mdlGProc.gf_CleanString(txtZip.Text.Replace("-", "")), "String", "JET") & ","
                strSQLSelect += "ProjectCountry = '" & mdlGProc.gf_CleanString(txtCountry.Text) & "', "
                ' CInt of a Boolean gives -1 for True and 0 for False, so a checked box is written
                ' as '-1' and an unchecked one as '0'.
                strSQLSelect += "MSTNoItemTax = '" & CInt(chkMSTExcServiceTax.Checked) & "', "
                strSQLSelect += "METNoItemTax = '" & CInt(chkMETExcExpenseTax.Checked) & "', "
                strSQLSelect += "SendInvToContact = '" & CInt(SendInvoiceToContacts.Checked) & "', "
                strSQLSelect += "Joint_Invoice = '" & CInt(chkJoint_Invoice.Checked) & "', "
                strSQLSelect += "Email_Invoice = '" & CInt(chkEmail_Invoice.Checked) & "', "
                ' Values are added to lstParams in the same order as their ? marks appear. A new
                ' parameterized column must be added at its matching position, and the optional
                ' contact value stays last.
                strSQLSelect += "FSID = ?, "
                lstParams.Add(cmbFS2.SelectedValue)
                strSQLSelect += "FSExpID = ?, "
                lstParams.Add(cmbFSExp2.SelectedValue)
                strSQLSelect += "FSID2 = ?, "
                lstParams.Add(cmbDFS2.SelectedValue)
                strSQLSelect += "ProjectIRateDays = ?, "
                lstParams.Add(txtInterestDays.Text)
                strSQLSelect += "ProjectIRate = " & gf_ConvertNumToUSDecimal(mdlGProc.gf_ConvertUSNumToGlobalDecimal(txtInterestMonthly.Text)) & ", "
                strSQLSelect += "MainServiceTax = " & gf_ConvertNumToUSDecimal(MainServiceTax.Text) & ", "
                strSQLSelect += "MainExpenseTax = " & gf_ConvertNumToUSDecimal(MainExpenseTax.Text) & ", "
                If hdnIsContactChange.Value = "1" Then
                    strSQLSelect += "CliConID = ?, "
                    lstParams.Add(cmbContact2.SelectedValue)
                End If
            End If

            '=============================================================================================='
            'Set ProjectConAmt = 0 if it is blank or equal to '0'
            '=============================================================================================='

            If txtContractAmt.Text <> "" AndAlso CDbl(txtContractAmt.Text) <> 0 And txtContractAmt.Text <> "Infinity" Then
                ' FormatNumber rounds to the session's DecimalPlacesForAmounts, so "1234.567" with
                ' 2 places becomes 1234.57 before gf_ConvertNumToUSDecimal makes the SQL literal.
                If IsNumeric(CDec(txtContractAmt.Text)) Then
                    strSQLSelect += "ProjectConAmt = " & gf_ConvertNumToUSDecimal(FormatNumber(txtContractAmt.Text, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))) & " "
                End If
            ElseIf txtContractAmt.Text = "" OrElse CDbl(txtContractAmt.Text) = 0 Then
                ' OrElse keeps CDbl from running on an empty string, and both blank and zero store
                ' 0.
                strSQLSelect += "ProjectConAmt = 0  "
            End If

            If hiddenProjPhase.Value = "True" Then
                ' Only "Inactive" is written from here, and only when the phase flag is set. The
                ' leading comma joins it after the ProjectConAmt assignment.
                If cmbStatus.SelectedValue = "Inactive" Then
                    strSQLSelect += ", ProjectStatus = '" & cmbStatus.SelectedValue & "' "
                End If
            End If

            ' The project's own quoted ID is listed ahead of the hierarchy list, so the same
            ' values go to the project and to every listed phase.
            strSQLSelect += " WHERE ProjectID IN ('" & Session.Item("ProjectID") & "'," & pHierarchyData & ");"
            '=============================================================================================='
            'Running Update Query
            '=============================================================================================='

            Try
                ' When the address block was skipped, the array is empty, which matches a
                ' statement with no ? marks.
                fp_ExecuteParameterized(strSQLSelect, lstParams.ToArray())
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
                Alert.Show("The " & Session("gs_Project_CusLabels_0") & " could not be saved.")
                ' Leaving here skips the event log and the resets below, so the hidden flags and
                ' hdnOldClient keep their values for another try.
                Exit Sub
            End Try

            '=============================================================================================='
            'Log User Actions...
            '=============================================================================================='
            Try
                ' Errors from the event log are ignored so that a successful save is not reported
                ' as failed.
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Project", "Modify", Me.lblID.Text.Trim & " ")
            Catch ex As Exception
            End Try
            '=============================================================================================='
            'Save the selected Client record for the Popup check to run...
            '=============================================================================================='
            hdnOldClient.Value = txtClientAjax.Text.Trim
            '=============================================================================================='
            '  Remove the OnChange attributes from the some selected buttons.
            '=============================================================================================='
            txtContractAmt.Attributes.Remove("onchange")
            cmbStatus.Attributes.Remove("onchange")
            hiddenProjPhase.Value = ""
            hdnMainProjAddress.Value = ""
            ' FSChildNodes is emptied only after the update and the resets have gone through.
            FSChildNodes.Clear()
        Else
            ' Both branches store the label text. Adding "" turns a Nothing value into an empty
            ' string.
            If hiddenProjPhase.Value = "False" Or hdnMainProjAddress.Value = "False" Then
                Session("ProjectID") = lblID.Text & ""
            Else

                Session("ProjectID") = lblID.Text & ""
            End If

        End If


    End Sub

    ''' <summary>
    ''' Writes the four invoice layouts (invoice, joint invoice, statement and MI) to every listed
    ''' project. A checked box stores 'Custom'. Otherwise the type comes from gf_ValidateConstraints
    ''' of an empty string. File names go through gf_CleanString and then gf_ValidateConstraints.
    ''' </summary>
    Private Sub fp_InvoiceChangeToPhases(ByVal pHierarchyData As String)

        Try
            Dim strSQLSelect As String = "UPDATE Project SET "
            If ddInvType.Checked Then
                strSQLSelect += "ProjectInvoiceType = 'Custom',"
            Else
                strSQLSelect += "ProjectInvoiceType = '" & gf_ValidateConstraints("", "String") & "',"
            End If
            strSQLSelect += "ProjectInvoiceFile = '" & gf_ValidateConstraints(gf_CleanString(txtInvFile.Text), "String") & "', "

            If ddJointType.Checked Then
                strSQLSelect += "ProjectJointInvType = 'Custom',"
            Else
                strSQLSelect += "ProjectJointInvType = '" & gf_ValidateConstraints("", "String") & "',"
            End If
            strSQLSelect += "ProjectJointInvFile = '" & gf_ValidateConstraints(gf_CleanString(txtJointFile.Text), "String") & "', "

            If ddStatType.Checked Then
                strSQLSelect += "ProjectStatementType = 'Custom',"
            Else
                strSQLSelect += "ProjectStatementType = '" & gf_ValidateConstraints("", "String") & "',"
            End If
            strSQLSelect += "ProjectStatementFile = '" & gf_ValidateConstraints(gf_CleanString(txtStatFile.Text), "String") & "', "

            If ddMIType.Checked Then
                strSQLSelect += "ProjectMIType = 'Custom',"
            Else
                strSQLSelect += "ProjectMIType = '" & gf_ValidateConstraints("", "String") & "',"
            End If
            strSQLSelect += "ProjectMIFile = '" & gf_ValidateConstraints(gf_CleanString(txtMIFile.Text), "String") & "'"


            strSQLSelect += " WHERE ProjectID IN (" & pHierarchyData & ");"
            ' Errors are only logged, so the caller and the user get no message when this update
            ' fails.
            mdlGDataAccess.gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQLSelect)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a changed phase contract amount. The difference from the old amount is added to the
    ''' parent's ProjectConAmt and ContractLaborAmount, and then PhasePercent is recomputed for
    ''' every project under that parent.
    ''' </summary>
    Private Sub fp_RecalcContractAmountsAndPercentages()
        Dim CurrentConAmt As Double
        Dim ParentConAmt As Double
        Dim PhaseConAmt As Double
        Dim strSQLSelect As String
        Dim objLangTable As DataTable
        Dim objDataAdapter As OleDb.OleDbDataAdapter
        Dim objParentRow As DataRow
        Dim SubPrjList() As String
        Dim objSubPrjTable As DataTable
        Dim j As Integer
        Dim vSubPrjList As String
        Dim NewPercent As Integer

        Try

            strSQLSelect = "SELECT * FROM Project WHERE ProjectID = '" & Session("ProjectID").ToString & "'"
            objLangTable = New DataTable
            objDataAdapter = New OleDb.OleDbDataAdapter(strSQLSelect, CType(Session.Item("cnGlobal"), OleDb.OleDbConnection))
            objDataAdapter.Fill(objLangTable)

            ' If the session's project has no row, Rows(0) throws and the Catch below shows the
            ' recalculation alert.
            objParentRow = objLangTable.Rows(0)

            'update contract amount for parent

            If Me.ContractAmountValue.Value <> "" Then
                ' ContractAmountValue holds the amount before editing, and a blank one counts as
                ' 0. For example, old 2000 and new 2500 give a difference of 500, so a parent at
                ' 10000 becomes 10500.
                CurrentConAmt = CDbl(Me.ContractAmountValue.Value)
            Else
                CurrentConAmt = 0
            End If


            PhaseConAmt = CDbl(txtContractAmt.Text) - CurrentConAmt

            strSQLSelect = "UPDATE Project SET ProjectConAmt=ProjectConAmt +" & mdlGProc.gf_CleanNumber(PhaseConAmt) & ",ContractLaborAmount=ContractLaborAmount + " &
                mdlGProc.gf_CleanNumber(PhaseConAmt) & " WHERE ProjectID ='" & objParentRow.Item("ParentProjectID") & "';"

            mdlGDataAccess.gf_ExecuteQuery(Session.Item("cnGlobal"), strSQLSelect)

            vSubPrjList = fp_GetAllSubProjects(objParentRow.Item("ParentProjectID")).ToString
            ' The first element is the parent itself, followed by every descendant, so the loop
            ' checks the parent's row too.
            SubPrjList = vSubPrjList.Split(Chr(254))
            strSQLSelect = "SELECT ProjectConAmt FROM Project WHERE ProjectID='" & objParentRow.Item("ParentProjectID") & "';"

            ParentConAmt = CDbl(mdlGDataAccess.gf_ExecuteQueryScalar(strSQLSelect, Session.Item("cnGlobal")))
            ' Skipping a zero parent amount keeps the percentage step from dividing by zero.
            If ParentConAmt <> 0 Then
                For j = 0 To SubPrjList.Length - 1

                    objSubPrjTable = New DataTable
                    strSQLSelect = "SELECT * FROM Project WHERE ProjectID='" & SubPrjList(j) & "';"

                    objSubPrjTable = mdlGDataAccess.gf_GetDataTable2(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), strSQLSelect)
                    ' Rows are skipped when ProjectIsPhase or PhasePercent reads "0" or the
                    ' contract type is hourly. Appending "" turns NULL into an empty string, so a
                    ' NULL PhasePercent still passes the check.
                    If (objSubPrjTable.Rows(0).Item("ProjectIsPhase") & "") <> "0" AndAlso (objSubPrjTable.Rows(0).Item("PhasePercent") & "") <> "0" AndAlso (objSubPrjTable.Rows(0).Item("ProjectConType") & "") <> "Hourly" AndAlso (objSubPrjTable.Rows(0).Item("ProjectConType") & "") <> "Hourly Not to Exceed" Then
                        ' Assigning the Double to an Integer rounds to the nearest whole number. A
                        ' phase at 2500 under a parent at 10500 gives 23.81, which is stored as
                        ' 24.
                        NewPercent = (objSubPrjTable.Rows(0).Item("ProjectConAmt") / ParentConAmt) * 100
                        strSQLSelect = "UPDATE Project SET PhasePercent=" & mdlGProc.gf_CleanNumber(NewPercent) & " WHERE ProjectID ='" & SubPrjList(j) & "';"
                        mdlGDataAccess.gf_ExecuteQuery(Session.Item("cnGlobal"), strSQLSelect)
                    End If
                Next
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
            Alert.Show("The contract amounts could not be recalculated.")
        End Try
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first and returns the root followed by each descendant, joined with
    ''' Chr(254). For example, root A with children B and C, where B has child D, gives A, B, D, C.
    ''' Because each level recurses with no check for visited IDs, ParentProjectID links must form a
    ''' tree. The function has no declared return type, so callers call ToString on the result.
    ''' </summary>
    Private Function fp_GetAllSubProjects(ByVal strRootProject As String)

        Dim strSQLString As String
        Dim objTable As DataTable
        Dim intRootCount As Integer
        Dim i As Integer
        Dim strProjList As String
        strProjList = strRootProject

        strSQLString = "SELECT ProjectID FROM Project WHERE ParentProjectID = '" & strRootProject & "'"

        objTable = New DataTable
        objTable = mdlGDataAccess.gf_GetDataTable2(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), strSQLString)

        intRootCount = objTable.Rows.Count

        If intRootCount > 0 Then
            For i = 0 To intRootCount - 1

                strProjList = strProjList & Chr(254) & fp_GetAllSubProjects(objTable.Rows(i).Item("ProjectID"))

            Next
        End If
        Return strProjList
    End Function

    ''' <summary>The project takes the tax exemption (NoTax) of the client it is assigned to.</summary>
    Private Sub fp_UseClientTaxExp()
        ' Opens and closes the connection in the same way as fp_ExecuteParameterized. The client
        ' ID is passed as a parameter.
        Dim objConn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Dim blnOpened As Boolean = False
        Using objCmd As New OleDbCommand("SELECT NoTax FROM Client WHERE ClientID = ?", objConn)
            objCmd.Parameters.AddWithValue("?", txtClientAjax.Text.Trim)
            If objConn.State = ConnectionState.Closed Then
                objConn.Open()
                blnOpened = True
            End If
            Try
                Dim objNoTax As Object = objCmd.ExecuteScalar()
                ' If there is no client row or NoTax is NULL, the checkbox keeps its value. Any
                ' nonzero NoTax checks it.
                If objNoTax IsNot Nothing AndAlso Not IsDBNull(objNoTax) Then chkTaxExempted.Checked = CBool(objNoTax)
            Finally
                If blnOpened Then objConn.Close()
            End Try
        End Using
    End Sub

End Class
