Imports System.Web

Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage

#Region " AJAX Functions "

    Protected Sub fp_TemplateDeleteConfirmation()
        Try
            ' The template is counted as in use when any employee's EmpNSS equals its name. On any
            ' error the generic prompt is shown, so the confirmation still appears.
            If gf_ExecuteQueryScalar("Select Count(EmployeeID) From Employee WHERE EmpNSS='" & Replace(Request.Form("txtTemplate"), "'", "''") & "';", Session("cnGlobal"), "") > 0 Then
                Response.Write("The Template is in use. Are you sure you want to delete it? Note: If you choose `Ok` Security profile of " & Session("gs_Employee_CusLabels_0") & "/" & Session("VNDRCustonLabel") & " (s) who are assigned this template will be set to Default.")
            Else
                Response.Write("Are you sure you want to delete the selected Security Profile?")
            End If
        Catch ex As Exception
            Response.Write("Are you sure you want to delete the selected Security Profile?")
        End Try
    End Sub

    ''' <summary>
    ''' Delete only if user don't save or cancel the payment with linked files
    ''' </summary>
    ''' <param name="pHasLinkedFiles"></param>
    ''' <remarks></remarks>
    Protected Sub fp_DeleteLinkedFilesForUnsavedPayments(pHasLinkedFiles As Boolean)
        If pHasLinkedFiles Then
            Dim vSql As String = ""
            Try
                Const vPaymentLinkedFiles As String = "UnSavedPaymentAttachments"
                ' The pattern holds no LIKE wildcards, so only rows whose LinkedRecordID is
                ' exactly this marker text are removed. Failures are ignored, which makes the
                ' clean-up best effort.
                vSql = "DELETE FROM LinkedFiles WHERE EntryType = " & 10 & " AND LinkedRecordID Like '{}" & vPaymentLinkedFiles & "{}'"
                gf_ExecuteQuery(Session("cnGlobal"), vSql)
            Catch ex As Exception
                'do nothing
            End Try
        End If
    End Sub

    Protected Sub fp_GetActivityHours()
        Dim strSQL As String = ""
        Dim strResults As String = ""

        strSQL = "SELECT Activity.AC_MinHours FROM Activity WHERE "

        If Request.QueryString("pActivityID") IsNot Nothing AndAlso Request.QueryString("pActivityID").ToString <> "" Then
            ' An ID that is missing, empty or contains "*" is not queried, and the reply is empty.
            If Request.QueryString("pActivityID").ToString.Contains("*") = False Then
                strSQL = strSQL & "Activity.ActivityID = '" & Replace(Request.QueryString("pActivityID").ToString.Trim, "'", "''") & "'"
                strResults = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
            End If
        End If

        Response.Write(strResults)
    End Sub

    ''' <summary>
    ''' Write AJAX response that will be used to update progress bar.
    ''' </summary>
    ''' <param name="strQBSyncSessionID">Session ID to distinguish between multiple sync instances.</param>
    ''' <remarks></remarks>
    Protected Sub fpQBUpdateProgressBar(ByVal strQBSyncSessionID As String)
        Dim vTotal As String
        Dim vComplete As String
        Dim vPercentDone As String = "Processing Record: "
        Dim vQBSyncNameTmp As String
        Dim vQBSyncName As String
        Dim vOutput As String
        Dim vSplitString() As String

        'Get current record being processed.
        vComplete = gf_GetSettings(Session("cnGlobal"), "CurrentRecord_" & strQBSyncSessionID, "", False, "", False)

        'Get total records to be processed.
        vTotal = gf_GetSettings(Session("cnGlobal"), "MaxRecord_" & strQBSyncSessionID, "", False, "", False)

        vPercentDone = vPercentDone & vComplete & " of " & vTotal

        'During sync all, write the current module being processed.
        If Request.QueryString("isSyncAll") IsNot Nothing AndAlso Request.QueryString("isSyncAll").ToString.ToUpper = "TRUE" Then

            vOutput = ""

            vQBSyncNameTmp = "CurrentModuleInAll_" & strQBSyncSessionID

            vQBSyncName = gf_GetSettings(Session("cnGlobal"), vQBSyncNameTmp.ToUpper, "", False, "", False)

            'Parse vQBSyncName to display current module being processed.
            If vQBSyncName <> "" Then

                ' The stored module value is expected as two parts joined by "_", with the
                ' direction word first. A value without "_" has no second element and throws here.
                vSplitString = vQBSyncName.Split("_")

                If vSplitString(0) = "Sending" Then
                    vOutput = vSplitString(0) & " " & vSplitString(1) & " to QuickBooks..."
                Else
                    vOutput = vSplitString(0) & " " & vSplitString(1) & " from QuickBooks..."
                End If

            End If

            If vOutput <> "" Then
                vPercentDone = vOutput & "<br/><br/>" & vPercentDone
            End If

        End If

        ' When either count is missing the reply is empty, and any module line built above is
        ' dropped with it.
        If vComplete = "" Or vTotal = "" Then
            Response.Write("")
        Else
            Response.Write(vPercentDone)
        End If
    End Sub

    ''' <summary>
    ''' Write AJAX response that will be used to stop the progress bar.
    ''' </summary>
    ''' <param name="strQBSyncSessionID">Session ID to distinguish between multiple sync instances.</param>
    ''' <remarks></remarks>
    Protected Sub fpQBUpdateStopProgressBar(ByVal strQBSyncSessionID As String)
        Dim vReturnSytsem As String
        Dim vReturnSytsemNameTmp As String
        'If set to "true" then set settings for syncall cancel.

        If Request.QueryString("cancelSyncAll") IsNot Nothing AndAlso Request.QueryString("cancelSyncAll").ToString.ToUpper = "TRUE" Then
            vReturnSytsemNameTmp = "CancelSyncAll_" & strQBSyncSessionID

            gf_WriteSettings(Session("cnGlobal"), vReturnSytsemNameTmp.ToUpper, True, False, "", False)
        End If

        vReturnSytsem = "StopButtonPressed_" & strQBSyncSessionID

        gf_WriteSettings(Session("cnGlobal"), vReturnSytsem.ToUpper, True, False, "", False)

    End Sub
    ''' <summary>
    ''' Write AJAX response that will be used to stop the progress bar.
    ''' </summary>
    ''' <param name="strQBSynSessionID">Session ID to distinguish between multiple sync instances.</param>
    ''' <remarks></remarks>
    Protected Sub fpQInitialSyncCancelled(ByVal strQBSynSessionID As String)
        Dim vCancelQBSyncName As String

        vCancelQBSyncName = "StopButtonPressed_" & strQBSynSessionID

        gf_WriteSettings(Session("cnGlobal"), vCancelQBSyncName, True, False, "", False)

    End Sub

    ''' <summary>
    ''' Sub to write BQ Setting to save the value whether to enable the 
    ''' TE warning dialog  box.
    ''' </summary>
    ''' <param name="strUserSetting">boolen value to enable or disable 
    ''' the warning dialog box.</param>
    ''' <remarks></remarks>
    Protected Sub saveTEDialogSetting(ByVal strUserSetting As Boolean)

        Dim vDSSettingValue As String = CType(strUserSetting, String)

        gf_WriteSettings(Session("cnGlobal"), "DONT_SHOW_TE_DIALOG", vDSSettingValue, True, UCase(Session("gs_UserID")), False)

    End Sub
    ''' <summary>
    ''' Sub to read the BQ Setting whether to enable the 
    ''' TE warning dialog  box.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub getTEDialogSetting()

        Dim vValue As Boolean
        ' The setting is stored per user under the upper-cased user ID. "False" is the default
        ' when nothing is stored. Stored values come from a Boolean converted to text, so they
        ' read back as Boolean.
        vValue = gf_GetSettings(Session("cnGlobal"), "DONT_SHOW_TE_DIALOG", "False", True, Session("gs_UserID").ToUpper, False)
        Response.Write(vValue)
    End Sub

    ''' <summary>
    ''' Sub to write BQ Setting to save the value whether to autofill the 
    ''' start time.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub fp_SetAutoStartTime(ByVal IsSetAutoTime As Boolean)
        If IsSetAutoTime = True Then
            'TFS-108217 StartTime value allways has been AM
            gf_WriteSettings(Session("cnGlobal"), "AUTOFILL_START_TIME_FLAG", "-1", True, UCase(Session("gs_UserID")), False)
            HttpContext.Current.Session("AUTOFILL_START_TIME_FLAG") = True
        Else
            gf_WriteSettings(Session("cnGlobal"), "AUTOFILL_START_TIME_FLAG", "0", True, UCase(Session("gs_UserID")), False)
            HttpContext.Current.Session("AUTOFILL_START_TIME_FLAG") = False
        End If
    End Sub

    ' In case of Parent project entry
    'to calculate Contract Amt for Phase on selecting  phase. Amt will be Phase% of Parent Project contract amt
    Protected Sub CalCulateContratAmtFromParent(ByVal parentProjectID As String, ByVal phasePercent As String)
        Dim parentProjContractAmt As Double
        Dim calculatedContractAmt As String
        Dim strSQL As String
        Try
            strSQL = ""
            calculatedContractAmt = ""
            strSQL = "SELECT Project.ProjectConAmt FROM Project WHERE ProjectID = '" & Replace(parentProjectID, "'", "''") & "'"
            parentProjContractAmt = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"), "Double")

            ' Example: a phasePercent of "25" on a parent amount of 10000 gives 2500, rounded to
            ' DecimalPlacesForAmounts. A non-numeric percent or a failed lookup writes an empty
            ' reply.
            calculatedContractAmt = Decimal.Round(CDec((CDbl(phasePercent) * parentProjContractAmt) / 100), HttpContext.Current.Session("DecimalPlacesForAmounts"))

            Response.Write(calculatedContractAmt)
        Catch ex As Exception
            'no need to write any thng, then leave it blank
            Response.Write("")
        End Try
    End Sub

    Protected Sub fp_IsChequeNumDuplicate(ByVal cheqNo As String)
        If gf_IsDuplicateCheckNo(cheqNo, "", 0) Then
            Response.Write("True")
        Else
            Response.Write("False")
        End If
    End Sub

    Protected Sub fp_GetVendorBillDetails(ByVal vendorBillID As String)
        Dim bqTable As DataTable
        Dim strSQL, strString As String
        Dim intCount As Integer
        Try
            strSQL = String.Empty
            strSQL = "Select IsSystem from VendorBill where VendorBillID="
            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                strSQL = strSQL & "'{" & Replace(vendorBillID, "'", "''") & "}';"
            Else
                strSQL = strSQL & "{guid {" & Replace(vendorBillID, "'", "''") & "}};"
            End If

            bqTable = gf_GetDataTable2(Session("cnGlobal"), strSQL, True)

            strString = String.Empty
            'create a loop 
            'to get all the fields requried for gride 
            For intCount = 0 To bqTable.Columns.Count - 1
                If strString IsNot String.Empty Then
                    ' Column values are joined with "#". An unknown bill ID throws on Rows(0), and
                    ' the reply is empty.
                    strString = strString & "#" & bqTable.Rows(0)(intCount).ToString
                Else
                    strString = strString + bqTable.Rows(0)(intCount).ToString
                End If
            Next
            Response.Write(strString)
        Catch ex As Exception
            Response.Write("")
        End Try
    End Sub

    Protected Sub ff_GetPayeeAddress(ByVal PayeeID As String)
        Dim bqTable As DataTable
        Dim strSQL, strString As String
        Dim intCount As Integer
        Try
            strSQL = String.Empty

            strSQL = "select e.EmpCompany as company,e.EmpStreet as street1,e.EmpStreet2 as street2,e.EmpCity as city,e.EmpState as state,e.EmpZip as zip,e.EmpCountry as country,e.EmpFName AS FName,e.EmpMI AS MI,e.EmpLName AS LName from Employee as e where e.EmployeeID='" & Replace(PayeeID, "'", "''") & "'"
            strSQL = strSQL & " union "
            strSQL = strSQL & "select c.ClientCompany as company,c.ClientStreet as street1,c.ClientStreet2 as street2,c.ClientCity as city,c.ClientState as state, c.ClientZip as zip,c.ClientCountry as country,c.ClientFName AS FName,c.ClientMI AS MI,c.ClientLName AS LName from Client as c where c.ClientID='" & Replace(PayeeID, "'", "''") & "'"
            strSQL = strSQL & " union "
            strSQL = strSQL & "select cc.CliConCompany as company,cc.CliConStreet as street1,cc.CliConStreet2 as street2,cc.CliConCity as city,cc.CliConState as state,cc.CliConZip as zip,cc.CliConCountry as country,cc.CliConFName AS FName,cc.CliConMI AS MI,cc.CliConLName as LName from ClientContact as cc where cc.CliConID='" & Replace(PayeeID, "'", "''") & "'"
            bqTable = gf_GetDataTable2(Session("cnGlobal"), strSQL, True)

            strString = String.Empty
            'create a loop 
            'to get all the fields requried for gride 
            For intCount = 0 To bqTable.Columns.Count - 1
                If strString IsNot String.Empty Then
                    strString = strString & bqTable.Rows(0)(intCount).ToString & Chr(254)
                Else
                    ' The three UNION branches look up the same ID as employee, client and client
                    ' contact, and only the first row returned is used. Every field, empty or not,
                    ' is followed by Chr(254), giving ten fields with ten separators. When no row
                    ' matches, Rows(0) throws and the reply is empty.
                    strString = strString + If(bqTable.Rows(0)(intCount).ToString Is String.Empty, Chr(254), bqTable.Rows(0)(intCount).ToString & Chr(254))
                End If
            Next

            Response.Write(strString)

        Catch ex As Exception
            Response.Write("")
        End Try
    End Sub

    Protected Sub fp_GetPaymentAccounts(ByVal paymentMethod As String)
        Context.Session("PaymentAccountsAP") = GetPaymentAccounts(paymentMethod, CStr(Session("AcctDisplayType")))
    End Sub

    Protected Sub fp_UpdateBankSession(ByVal pAccountId As String)
        Session("CurrentSelectedAccount") = pAccountId
        gp_fillBankAccount(pAccountId, -1, False, 0)
    End Sub
    ''' <summary>
    ''' Assign Budget to the Phase which don't have Budget
    ''' </summary>
    ''' <param name="projectID"></param>
    ''' <remarks></remarks>
    Private Sub fp_AssignProjectToBudget(ByVal projectID As String)
        Dim strSql As String
        Try
            ' Trim(":"c) removes colons only at the ends, so "P100:" stores BudgetID "P100". Only
            ' rows whose BudgetID is NULL are changed.
            strSql = "UPDATE Project SET BudgetID ='" & Replace(projectID.Trim(":"c), "'", "''") & "' WHERE ProjectID ='" & Replace(projectID, "'", "''") & "' AND BudgetID IS NULL "
            gf_ExecuteQuery(Session("cnGlobal"), strSql)
            Response.Write("Done")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>Launch Memorized reports with saved filters</summary>
    ''' <param name="strFilePath"></param>
    ''' <remarks></remarks>
    Private Sub fp_LaunchMemorizedReports(ByVal strFilePath As String)
        Dim MemQueryID As String
        Dim GrpName As String

        HttpContext.Current.Session("FromHome") = True

        MemQueryID = Request.QueryString("MemQueryID")
        GrpName = Request.QueryString("GrpName")

        Dim fileName As String = ""

        gp_PrintReportWithFilters(strFilePath, fileName, Nothing, Nothing)

        ' redirectURL is read after the report call, and the parameters are appended with "&". The
        ' stored URL must therefore already carry a query string.
        Response.Write(HttpContext.Current.Session("redirectURL") & "&MemQueryID=" & HttpUtility.UrlEncode(MemQueryID) & "&GroupName=" & HttpUtility.UrlEncode(GrpName))
    End Sub

    ''' <summary>
    ''' Flag TimeExpenseEntryAfterProjectStartDate which allow to enter times after project open date
    ''' default is false
    ''' </summary>
    ''' <param name="pProjectID"></param>
    ''' <param name="pTEDate"></param>
    ''' <remarks></remarks>
    Private Sub fp_AllowTimeExpenseEntryAfterProjectStartDate(ByVal pProjectID As String, ByVal pTEDate As String)
        Dim ProjectStartDate As String = ""
        Dim strsqlProjectStartDate As String
        Try
            ' The setting defaults to "0", which CBool reads as False, so the check is off unless
            ' stored.
            If CBool(gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", False, "", False)) Then
                strsqlProjectStartDate = ("SELECT PROJECTSTARTDATE FROM PROJECT WHERE PROJECTID='" & Replace(pProjectID, "'", "''") & "'")
                ProjectStartDate = gf_ExecuteQueryScalar(strsqlProjectStartDate, HttpContext.Current.Session("cnGlobal"))
                ' The reply is "True" only when the setting is on and the entry date falls before
                ' the project start date. An empty start date or entry date gives "False". An
                ' unparseable date is logged, and nothing is written.
                If ProjectStartDate <> "" AndAlso pTEDate <> "" AndAlso Convert.ToDateTime(pTEDate) < Convert.ToDateTime(ProjectStartDate) Then
                    Response.Write("True")
                    Exit Sub
                End If
            End If
            Response.Write("False")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' to Update CostRate and BillRate for TimeEntry item
    ''' </summary>
    ''' <param name="pItemID"></param>
    ''' <param name="pCostRate"></param>
    ''' <param name="pBillRate"></param>
    ''' <remarks></remarks>
    Private Sub fp_UpdateCostAndBillRateForTimeEntry(ByVal pItemID, ByVal pCostRate, ByVal pBillRate)
        Dim objTimeEntry As BQWS_TimeEntry.TimeEntry
        Dim ReturnMessage As String
        Dim TotalHours As Double
        Dim UpdateRetVal As Boolean
        If Session("gs_DataProvider").ToString().ToUpper = "JET" Then
            objTimeEntry = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            objTimeEntry = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        objTimeEntry.TEID = pItemID
        ReturnMessage = ""
        'START:Get TE Date from DB,get day difference 
        If Session("giTEAdjustDateBeyondSystemSettings") = False Then
            Dim SQLstring As String = "Select TEDate from TimeEntry where TEID="
            ' The GUID literal syntax depends on the provider. SQL takes '{id}', and the other
            ' provider takes {guid {id}}. The provider test here is case-sensitive, unlike the
            ' upper-cased "JET" test above.
            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                SQLstring = SQLstring + "'{" & Replace(CStr(pItemID), "'", "''") & "}';"
            Else
                SQLstring = SQLstring + "{guid {" & Replace(CStr(pItemID), "'", "''") & "}};"
            End If
            ' DateDiff counts whole days from the stored entry date to today. A positive count
            ' means the entry is in the past and a negative one means it is in the future.
            ' Example: an entry dated three days ago gives 3, which is refused when DATE_ENT_OLDER
            ' is 2. Today's date goes in as a short date string, so the time of day plays no part.
            Dim iDiff As Integer = DateDiff(DateInterval.Day, CType(gf_ExecuteQueryScalar(SQLstring, HttpContext.Current.Session("cnGlobal")), Date), CDate(Now.ToShortDateString))
            Dim DateEntOlder As Integer = CInt(Session("DATE_ENT_OLDER"))
            Dim DateEntGreater As Integer = CInt(Session("DATE_ENT_GREATER"))
            Select Case iDiff
                Case 0
                    '0 is acceptable    
                Case Is > 0
                    If iDiff > DateEntOlder Then
                        ReturnMessage = "Your security settings restrict you from recording a time entry "
                        ReturnMessage = ReturnMessage & "that is more than " & DateEntOlder & " days old."
                    End If
                Case Is < 0
                    ' Future entries are measured by the absolute day count. An entry five days
                    ' ahead gives -5, which is compared as 5 against DATE_ENT_GREATER.
                    If (0 - iDiff) > DateEntGreater Then
                        ReturnMessage = "Your security settings restrict you from recording a time entry "
                        ReturnMessage = ReturnMessage & "that is more than " & DateEntGreater & " days in advance."
                    End If
            End Select
        End If
        If ReturnMessage = "" Then
            objTimeEntry.GetTimeEntryDetails("")
            ' An empty cost rate keeps whatever CostRate holds after GetTimeEntryDetails. The bill
            ' rate is always converted, so pBillRate must be numeric.
            If pCostRate <> "" Then
                objTimeEntry.CostRate = CDbl(pCostRate)
            End If
            objTimeEntry.BillRate = CDbl(pBillRate)
            TotalHours = objTimeEntry.aHours
            UpdateRetVal = objTimeEntry.UpdateTimeEntry(TotalHours, False)
            ' The response is the upper-cased success text, a restriction message, or empty. Any
            ' other message from UpdateTimeEntry is not passed on, so a failed update also answers
            ' with an empty string.
            If objTimeEntry.ReturnMessage.Trim().ToUpper = "DATA UPDATED SUCCESSFULLY." Then
                ReturnMessage = objTimeEntry.ReturnMessage.Trim().ToUpper
            End If
        End If
        Response.Write(ReturnMessage)
    End Sub

    Friend Function fp_ViewAllLoggedUsers() As Object
        '===================================================================
        ' If there are other users logged onto the system, we do not want
        ' the current user to make any database changes until those users
        ' log out.  This is to prevent file corruption when logging all
        ' users out.
        '===================================================================
        Dim objCMD As System.Data.OleDb.OleDbCommand
        Dim objDR As System.Data.OleDb.OleDbDataReader
        Dim lReturnTrueOnPass As Object = True 'True means this feature is good to go.

        Try


            Dim strResults As String
            Dim strLoggedUsers As String
            Dim strMisc2 As String
            Dim strMisc1 As String
            Dim strMyUserName As String
            Dim strSQL As String

            strResults = ""
            strLoggedUsers = ""
            strMisc2 = ""
            strMisc1 = ""

            '===================================================
            ' Compile SQL String to search for logged in users.
            ' Note: It is possible that while a LogIn/LogOut
            ' process is running, a user may get stuck in the
            ' system without an entry in the BQUsers table.
            '===================================================

            gp_cnGlobal(True)
            strMyUserName = Session("gs_UserID")
            ' SQL comparisons with NULL are never true, so rows whose Misc2 is NULL are left out
            ' of the list along with the current user.
            strSQL = "SELECT BQUsers.EmployeeID, BQUsers.Misc1, BQUsers.Misc2, BQUsers.LoginTime FROM BQUsers "
            strSQL = strSQL & "WHERE BQUsers.Misc2 <> '" & Replace(strMyUserName, "'", "''") & "';"

            objCMD = New OleDb.OleDbCommand(strSQL)
            objCMD.Connection = Session("cnGlobal")

            'Ensure that the connection is open
            If objCMD.Connection.State = ConnectionState.Closed Then
                objCMD.Connection.Open()
            End If

            objDR = objCMD.ExecuteReader()
            'get the records

            While objDR.Read() = True
                ' Concatenating with "" turns DBNull into an empty string, so missing columns do
                ' not throw.
                strMisc1 = objDR("Misc1") & ""
                strMisc2 = objDR("Misc2") & ""

                If strMisc2 <> "" Then
                    strMisc2 = "(" & strMisc2 & ")"
                End If

                'next loop
                strLoggedUsers = strLoggedUsers & objDR("EmployeeID") & strMisc2 & Chr(9) & _
                                strMisc1 & Chr(9) & objDR("LoginTime") & Chr(10)
            End While

            If strLoggedUsers <> "" Then
                strResults = "It appears the following users are using your database. Please make" & Chr(10)
                strResults = strResults & "sure they are logged out prior to using this function." & Chr(10) & Chr(10)
                strResults = strResults & strLoggedUsers
            Else
                strResults = "True" 'True means this feature is good to go.
            End If

            ' Chr(254) separates the user check from the backup text, and the backup text has its
            ' single quotes removed. The reply therefore reads "True" or a warning, then Chr(254),
            ' then the backup text.
            strResults = strResults & Chr(254)

            strResults = strResults + gp_SQLFileBackup().Replace("'", "")

            Response.Write(strResults)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")

        Finally
            'Dispose the objects.
            If objDR IsNot Nothing Then
                ' The reader is closed even after an error. The shared connection opened above is
                ' left open.
                objDR.Close()
            End If
            objDR = Nothing
        End Try

        ' lReturnTrueOnPass is never changed, so this function always returns True. The real
        ' answer goes out through the response.
        Return lReturnTrueOnPass
    End Function

#Region " Private Function "

    Private Sub GetNextCheckNo(ByVal CheckId As String)
        Dim strNewCheckNumber As String = String.Empty
        ' With no CheckNos table in session, or an empty table, the reply is an empty string.
        If Session("CheckNos") IsNot Nothing Then
            Dim bqTable As DataTable = Session("CheckNos")
            If bqTable.Rows.Count > 0 Then
                ' An empty CheckId returns the first row. The reply is always previous ID,
                ' Chr(254), next ID, Chr(254), cheque number. Example: with rows A/101 and B/102,
                ' "A" gives "A", "B", "102" and "B" gives "B", "B", "102".
                If CheckId = "" Then
                    strNewCheckNumber = "" & Chr(254)
                    strNewCheckNumber = strNewCheckNumber & bqTable.Rows(0)("ID").ToString & Chr(254)
                    strNewCheckNumber = strNewCheckNumber & bqTable.Rows(0)("CheckNumber").ToString
                Else
                    Dim filter As DataRow() = bqTable.[Select]("ID ='" & Replace(CheckId, "'", "''") & "'")
                    ' CheckId must exist in the table, because filter(0) throws when nothing
                    ' matches. On the last row, that same row is returned again rather than a next
                    ' one.
                    Dim i As Integer = bqTable.Rows.IndexOf(filter(0))
                    If i < bqTable.Rows.Count - 1 Then
                        strNewCheckNumber = CheckId & Chr(254)
                        strNewCheckNumber = strNewCheckNumber & bqTable.Rows(i + 1)("ID").ToString & Chr(254)
                        strNewCheckNumber = strNewCheckNumber & bqTable.Rows(i + 1)("CheckNumber").ToString
                    Else
                        strNewCheckNumber = CheckId & Chr(254)
                        strNewCheckNumber = strNewCheckNumber & bqTable.Rows(i)("ID").ToString & Chr(254)
                        strNewCheckNumber = strNewCheckNumber & bqTable.Rows(i)("CheckNumber").ToString
                    End If
                End If
            End If
        End If
        Response.Write(strNewCheckNumber)
    End Sub
#End Region

End Class
