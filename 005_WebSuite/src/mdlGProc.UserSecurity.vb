Option Strict Off
Option Explicit On
#Region "Imports"
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.IO
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.Web
Imports WebSuite.mdlGDataAccess
#End Region

Partial Public Module mdlGProc

    Public Function gf_IsWebUser(ByVal UID As String, ByRef RtnStatusMsg As String) As Boolean
        '+++VERSION+++
        '----- DATE: 04/28/2010
        '      3.00.00.00
        '      Checks if the Web User is set up in the database
        '      PASSED: UID - web user ID to check
        '      RETURNS: Return value is True if it's a valid web user. If it isn't a valid user
        '               the return value is False and a message is assigned to the RtnStatusMsg.
        '----- REV HISTORY:
        '08/18/2008: Any Super user allowed to log in
        '02/05/2009: Revised messaging so the user gets the reason why it failed if it
        '            wasn't successful
        '04/28/2010: Simplified the return true/false

        'If trying to use Quick Create in Insight, don't check session for valid BQ user.
        'Instead, just use the web user from the INI file.
        If HttpContext.Current.Session("InEvalMode") = True Then Return True

        Dim iNumWebUsers As Integer
        Dim sSQL As String = String.Empty
        Dim siWebUsersFound As Short = YES

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'First check to see if the user is a group, and get its number of employees. '
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            'For SuperUser, we want to take the first one we come across.  So, they can log in and maintain the web users
            If UID.ToUpper <> "SUPERVISOR" Then

                sSQL = "SELECT COUNT(WebUsers.EmployeeID) FROM WebUsers INNER JOIN Employee ON WebUsers.EmployeeID =" & _
                    "Employee.EmployeeID WHERE WebUsers.ProductID='" & HttpContext.Current.Session("ProdCode") & "' AND Employee.LoginID='" & UID.Replace("'", "''") & "';"
                iNumWebUsers = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "Number")
                If iNumWebUsers > 0 Then        'It's a Group, or user(s) and we could have the user validated previously
                    HttpContext.Current.Session("giBQWebUsers") = iNumWebUsers
                    If iNumWebUsers < 1 Then siWebUsersFound = NO
                Else
                    siWebUsersFound = NO
                End If

            Else
                siWebUsersFound = YES
            End If

            sSQL = "SELECT COUNT(*) FROM WebUsers WHERE  WebUsers.ProductID = '" & HttpContext.Current.Session("ProdCode") & "';"
            iNumWebUsers = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
            If iNumWebUsers > 0 Then        'It's a Group, or user(s) and we could have the user validated previously
                HttpContext.Current.Session("giBQWebUsers") = iNumWebUsers
            Else
                HttpContext.Current.Session("giBQWebUsers") = 0
            End If

        Catch ex As Exception
            siWebUsersFound = NO
            RtnStatusMsg = "An Error Occurred While Validating Web Users" & ControlChars.CrLf &
                                   "Error: " & ex.Message & ControlChars.CrLf &
                                   "Please Contact Technical Support for Assistance."
            Return False

        End Try

        If siWebUsersFound = NO Then

            RtnStatusMsg = "You are not authorized to use " + HttpContext.Current.Session("gs_MyProductName") + "." & ControlChars.CrLf &
                           "Please contact your system administrator."

        End If

        Return Not (siWebUsersFound = NO)  'If the return value is 0, Then the user doesn't have permission to run WSC

    End Function


    Public Function gf_ValidateID(ByVal TableName As String, ByVal FieldName As String, ByVal FieldLength As Short,
                              ByVal pValue As String, ByVal pConn As OleDb.OleDbConnection,
                              Optional ByVal pIsLoginID As Boolean = False, Optional ByVal pEmpId As String = "") As String
        '----- DATE: 03/31/2005
        '      2.00.04.04
        '      Uses the table name, field name, and field length
        '      to find out if the passed ID already exist. If it does, it will
        '      add a number to it at the end until a unique ID is found.
        '      PASSED: TableName = table to check for duplicate ID
        '              FieldName = field name in the "TableName" table
        '              FieldLength = the length of the field "FieldName"
        '              pValue = ID value to check for duplicate
        '              pConn = the connection to use
        '              pIsLoginID = (optional) will validate if login ID
        '              pEmpId = (optional) employee ID to exclude when validating a login ID

        Dim bTempBoolean As Boolean
        Dim sTempSQL, sTempStr, sTempCount As String
        Dim iCtr As Short

        'Assign input string to work string
        sTempStr = pValue

        'Initialize counter
        iCtr = 0

        Do

            sTempSQL = "SELECT COUNT(" & FieldName & ") FROM " & TableName & " WHERE " & FieldName & "='" & If(sTempStr, "").Replace("'", "''") & "'"

            'Assign to sTempSQL statement because we may add special things to it.
            If pIsLoginID Then
                sTempSQL = sTempSQL & " AND EmployeeID <> '" & If(pEmpId, "").Replace("'", "''") & "'"
            End If

            sTempSQL = sTempSQL & ";"

            sTempCount = gf_ExecuteQueryScalar(sTempSQL, pConn)
            If Not (sTempCount = "" Or sTempCount = "0") Then
                iCtr = iCtr + 1

                If pValue.EndsWith(":") Then
                    bTempBoolean = True
                    sTempStr = pValue.Substring(0, pValue.Length - 1)
                Else
                    bTempBoolean = False
                    sTempStr = pValue
                End If

                If pValue.Length >= FieldLength Then

                    If iCtr > 9 Then
                        sTempStr = sTempStr.Substring(0, FieldLength - 3)
                    Else
                        sTempStr = sTempStr.Substring(0, FieldLength - 2)
                    End If
                    sTempStr = sTempStr & iCtr

                    If bTempBoolean Then sTempStr = sTempStr & ":"

                Else

                    If iCtr > 9 Then
                        If ((FieldLength - 2) <= sTempStr.Length) Then
                            sTempStr = sTempStr.Substring(0, FieldLength - 2)
                        End If
                    Else
                        If ((FieldLength - 1) <= sTempStr.Length) Then
                            sTempStr = sTempStr.Substring(0, FieldLength - 1)
                        End If
                    End If
                    sTempStr = sTempStr & iCtr

                    If bTempBoolean Then sTempStr = sTempStr & ":"

                End If

            Else
                gf_ValidateID = sTempStr
                Exit Do
            End If

        Loop

    End Function


    Public Function gf_IsValidBQPassword(ByVal UID As String, ByVal PWD As String, ByRef RtnStatusMsg As String) As Boolean
        '----- DATE: 09/11/2007
        '      2.50.00.00
        '      Checks a user password for validity
        '      PASSED: UID - user ID to check
        '              PWD - password to check
        '      RETURNS: True if valid
        '               False if invalid

        '----- REV HISTORY:

        Dim strSecurity As String, strPass As String
        Dim sTmp As Short, iPos As Integer


        Try

            sTmp = 0

            strSecurity = ""

            Try
                If UID.ToUpper.Trim <> "SUPERVISOR" Then
                    HttpContext.Current.Session("gs_UserID") = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Employee WHERE LoginID = '" & gf_CleanString(UID.Trim) & "';", HttpContext.Current.Session("cnGlobal"))
                    If HttpContext.Current.Session("gs_UserID") = "" Then
                        sTmp = 0
                        RtnStatusMsg = "Access Denied: Not a Valid User ID or Password."
                        Return sTmp
                    End If
                End If
            Catch exp As Exception
                gp_LogExceptionHandler(exp, False, "")
            End Try

            If UID.ToUpper.Trim <> "SUPERVISOR" Then
                strSecurity = gf_GetSecuritySettings(0, HttpContext.Current.Session("gs_UserID"), HttpContext.Current.Session("cnGlobal"))
            Else
                strSecurity = gf_GetSecuritySettings(0, UID, HttpContext.Current.Session("cnGlobal"))
            End If

            If strSecurity.Trim <> "" Then 'BT-176 2019.1.15
                iPos = strSecurity.IndexOf("|")
                If iPos <> -1 Then
                    strPass = strSecurity.Substring(0, iPos)
                    If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_MPCS") = "0" Then
                        If PWD.ToUpper = strPass.ToUpper Then
                            sTmp = YES
                        Else
                            sTmp = NO
                        End If
                    Else
                        If PWD = strPass Then
                            sTmp = YES
                        Else
                            sTmp = NO
                        End If
                    End If

                Else
                    If PWD.Trim.ToUpper = UID.Trim.ToUpper Then
                        sTmp = YES
                    Else
                        sTmp = NO
                    End If
                End If

            Else  'BT-176 2019.1.15
                If PWD.Trim.ToUpper = UID.Trim.ToUpper Then
                    sTmp = YES
                Else
                    sTmp = NO
                End If
            End If


            If HttpContext.Current.Session("USEADAUTHMODE") = True Then
                sTmp = YES
            End If

            If sTmp = NO Then
                RtnStatusMsg = "Access Denied: Not a Valid User ID or Password."
            Else
                HttpContext.Current.Session("gs_UserID") = UID.ToUpper.Trim
                'Below code is for the User can login with there Login name BT-1123
                Try
                    If UID.ToUpper.Trim <> "SUPERVISOR" Then
                        HttpContext.Current.Session("gs_UserID") = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Employee WHERE LoginID = '" & gf_CleanString(UID.Trim) & "';", HttpContext.Current.Session("cnGlobal"))
                        If HttpContext.Current.Session("gs_UserID") = "" Then
                            sTmp = NO
                        End If
                    End If
                Catch exp As Exception
                    gp_LogExceptionHandler(exp, False, "")
                End Try

                HttpContext.Current.Session("gs_UserPassword") = PWD.Trim

            End If

            Return sTmp


        Catch Excep As Exception
            Return False    'An error occurred Then invalidate the user and password
        End Try

    End Function

    Public Sub gp_GetMainSecurity(ByVal UID As String)
        '----- DATE: 08/22/2005
        '      2.00.04.15
        '      Set the security for the main options in the program
        '      PASSED: UID - user ID for the security check

        '----- REV HISTORY:
        '08/22/2005: Expense Log has security
        '08/25/2005: A/R or Receivables Past Due
        '            A/P or Payables Past Due
        '04/16/2007: Select Single Security setting
        '12/13/2009: Added Message
        '07/05/2012: Removed ProjectHistory as a menu item from view
        '05/30/2013: Added Retainer History
        On Error Resume Next
        Dim sTempstr() As String
        Dim tempmaincheck As String = ""


        'GET MAIN SECURITY
        tempmaincheck = gf_GetSecuritySettings(SecurityGroupID.MainSecurity, UID, HttpContext.Current.Session("cnGlobal"), True)
        tempmaincheck = (tempmaincheck.Replace("||", "|1|")).Replace("||", "|1|").Replace("||", "|1|")
        If tempmaincheck <> "" Then
            sTempstr = Strings.Split(tempmaincheck, "|", , VB.CompareMethod.Binary)
            HttpContext.Current.Session("MainSecurity_AC") = CBool(sTempstr(1))
            HttpContext.Current.Session("MainSecurity_BillingSchedule") = CBool(sTempstr(2))
            HttpContext.Current.Session("MainSecurity_BR") = CBool(sTempstr(4))
            'Fixing the MI security to work with BR.
            HttpContext.Current.Session("MainSecurity_MI") = CBool(sTempstr(4))
            HttpContext.Current.Session("MainSecurity_BUDGET") = CBool(sTempstr(5))
            HttpContext.Current.Session("MainSecurity_CLIENT") = CBool(sTempstr(6))
            HttpContext.Current.Session("MainSecurity_COMPANY") = CBool(sTempstr(7))
            HttpContext.Current.Session("MainSecurity_TC") = CBool(sTempstr(8))
            'Store Module Security here
            HttpContext.Current.Session("Module_AllowToUse_SV_Only") = gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, SingleSecuritySetting.SVOnly)
            HttpContext.Current.Session("Module_AllowToUse_STC_Only") = gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, SingleSecuritySetting.STCOnly)
            HttpContext.Current.Session("MainSecurity_EMPLOYEE") = CBool(sTempstr(9))
            HttpContext.Current.Session("MainSecurity_EL") = CBool(sTempstr(10))
            'Store Module Security here
            HttpContext.Current.Session("Module_AllowToUse_EL_Only") = gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SingleSecuritySetting.SEOnly)
            HttpContext.Current.Session("Module_AllowToUse_SEL_Only") = gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SingleSecuritySetting.SELOnly)
            HttpContext.Current.Session("MainSecurity_SFS") = CBool(sTempstr(11))
            HttpContext.Current.Session("MainSecurity_EFS") = CBool(sTempstr(12))
            HttpContext.Current.Session("MainSecurity_IR") = CBool(sTempstr(13))
            HttpContext.Current.Session("MainSecurity_PAYMENT") = CBool(sTempstr(14))
            HttpContext.Current.Session("MainSecurity_USER_SETTINGS") = CBool(sTempstr(15))
            HttpContext.Current.Session("MainSecurity_PROJECT") = CBool(sTempstr(16))
            HttpContext.Current.Session("MainSecurity_REPORTS") = CBool(sTempstr(17))
            HttpContext.Current.Session("MainSecurity_MOREREPORTS") = CBool(sTempstr(19))
            HttpContext.Current.Session("MainSecurity_SYS_SETTINGS") = CBool(sTempstr(20))
            HttpContext.Current.Session("MainSecurity_EC") = CBool(sTempstr(21))
            HttpContext.Current.Session("MainSecurity_UTILITIES") = CBool(sTempstr(22))
            HttpContext.Current.Session("MainSecurity_TIMER") = CBool(sTempstr(23))
            HttpContext.Current.Session("MainSecurity_Reminder") = CBool(sTempstr(26))
            HttpContext.Current.Session("MainSecurity_Find") = CBool(sTempstr(27))
            HttpContext.Current.Session("MainSecurity_SECURITY") = CBool(sTempstr(28))
            HttpContext.Current.Session("MainSecurity_Vendor") = CBool(sTempstr(29))
            HttpContext.Current.Session("MainSecurity_CL") = CBool(sTempstr(30))
            HttpContext.Current.Session("MainSecurity_PROJECTCONTROL") = CBool(sTempstr(31))
            HttpContext.Current.Session("MainSecurity_ESTIMATE") = CBool(sTempstr(33))
            HttpContext.Current.Session("MainSecurity_LOGVIEWER") = CBool(sTempstr(35))
            HttpContext.Current.Session("MainSecurity_CurrencyMultiplier") = CBool(sTempstr(36))
            HttpContext.Current.Session("MainSecurity_Message") = CBool(sTempstr(37))
            HttpContext.Current.Session("MainSecurity_Terms") = CBool(sTempstr(38))
            HttpContext.Current.Session("MainSecurity_RetainerHistory") = CBool(sTempstr(39))
            HttpContext.Current.Session("MainSecurity_AutoComplete") = CBool(sTempstr(40))
            HttpContext.Current.Session("MainSecurity_Credit_Memo") = CBool(sTempstr(41))
            HttpContext.Current.Session("MainSecurity_PROJECTJOURNAL") = CBool(sTempstr(42))
            Dim bRetBoolean As Boolean = CBool(sTempstr(44))
            HttpContext.Current.Session("MainSecurity_PurchaseOrder") = bRetBoolean
            HttpContext.Current.Session("MainSecurity_ReceiveItems") = CBool(sTempstr(44))
            HttpContext.Current.Session("MainSecurity_CHARTOFACCOUNTS") = CBool(sTempstr(45))
            HttpContext.Current.Session("MainSecurity_VendorBill") = CBool(sTempstr(46))
            HttpContext.Current.Session("MainSecurity_ProjectJournalCategory") = CBool(sTempstr(48))
            HttpContext.Current.Session("MainSecurity_PTO") = CBool(sTempstr(49))
            HttpContext.Current.Session("MainSecurity_Reviewer") = CBool(sTempstr(50))
            HttpContext.Current.Session("MainSecurity_FileAttach") = CBool(sTempstr(51))
            HttpContext.Current.Session("MainSecurity_Assign") = CBool(sTempstr(52))
            HttpContext.Current.Session("MainSecurity_MemorizedInvoice") = CBool(sTempstr(53))
            HttpContext.Current.Session("MainSecurity_AllocateHoursAndUnits") = CBool(sTempstr(54))
            HttpContext.Current.Session("MainSecurity_ToDoTask") = CBool(sTempstr(55))
            HttpContext.Current.Session("MainSecurity_WorkFlow") = CBool(sTempstr(56))
            HttpContext.Current.Session("MainSecurity_ProjectCenter") = CBool(sTempstr(71))
            HttpContext.Current.Session("MainSecurity_Collection") = CBool(sTempstr(72))
            Dim bRetBooleanDashboard As Boolean = CBool(sTempstr(47))
            HttpContext.Current.Session("MainSecurity_Dashboard") = bRetBooleanDashboard
            HttpContext.Current.Session("MainSecurity_Class") = CBool(sTempstr(74))

            HttpContext.Current.Session("MainSecurity_PayVendorBills") = CBool(sTempstr(58))
            HttpContext.Current.Session("MainSecurity_MakeDeposits") = CBool(sTempstr(57))
            HttpContext.Current.Session("MainSecurity_WriteChecks") = CBool(sTempstr(59))
            HttpContext.Current.Session("MainSecurity_PrintChecks") = CBool(sTempstr(69))
            HttpContext.Current.Session("MainSecurity_EnterCredits") = CBool(sTempstr(68))
            HttpContext.Current.Session("MainSecurity_TransferFunds") = CBool(sTempstr(60))
            HttpContext.Current.Session("MainSecurity_CreditCard") = CBool(sTempstr(66))
            HttpContext.Current.Session("MainSecurity_AccountReconciliation") = CBool(sTempstr(70))
            HttpContext.Current.Session("MainSecurity_GeneralJournal") = CBool(sTempstr(61))
            HttpContext.Current.Session("MainSecurity_AccountJournal") = CBool(sTempstr(64))
            HttpContext.Current.Session("MainSecurity_AccountPayable") = CBool(sTempstr(62))
            HttpContext.Current.Session("MainSecurity_AccountReceivable") = CBool(sTempstr(63))
            HttpContext.Current.Session("MainSecurity_BankAccountJournal") = CBool(sTempstr(65))
            HttpContext.Current.Session("MainSecurity_AccountsBudget") = CBool(sTempstr(76))

        End If

    End Sub


    Public Sub gp_GetStandardReportsSecurity(ByVal UID As String)
        '----- DATE: 08/22/2005
        '      2.00.04.15
        '      Gets the security for the standard accounting reports in
        '      the program.

        '----- REV HISTORY:
        '08/22/2005: Code is exactly like the old SecurityFunc
        '            but still using 12 characters in the String 12='1'

        Dim siStarPos As Short, x As Short
        Dim bytTempResult(12) As Byte
        Dim strTempStr As String


        '   DefaultSecurity
        For x = 0 To 12
            bytTempResult(x) = "1"
        Next

        'GET STANDARD REPORTS SECURITY
        strTempStr = gf_GetSecuritySettings(SecurityGroupID.Reports, UID, HttpContext.Current.Session("cnGlobal"), True)
        strTempStr = (strTempStr.Replace("||", "|1|")).Replace("||", "|1|").Replace("||", "|1|")
        If VB.Left(strTempStr, 1) = "|" Then
            strTempStr = VB.Mid(strTempStr, 2, strTempStr.Length - 2)
        End If
        siStarPos = 0
        For x = 0 To Len(Trim(strTempStr)) - 1 Step 2
            Try
                bytTempResult(siStarPos) = "1"
            Catch excep As Exception
            End Try
            Try
                bytTempResult(siStarPos) = strTempStr.Substring(x, 1)
            Catch excep As Exception
            End Try
            siStarPos = siStarPos + 1
        Next

        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRead) = 0 Then HttpContext.Current.Session("giAllowRead") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptAging) = 0 Then HttpContext.Current.Session("giAgingReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptActivity) = 0 Then HttpContext.Current.Session("giActivityReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptExpense) = 0 Then HttpContext.Current.Session("giExpenseReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptBilling) = 0 Then HttpContext.Current.Session("giBillingReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptClient) = 0 Then HttpContext.Current.Session("giClientReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptCompany) = 0 Then HttpContext.Current.Session("giCompanyReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptEmployee) = 0 Then HttpContext.Current.Session("giEmployeeReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptProject) = 0 Then HttpContext.Current.Session("giProjectReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptPayment) = 0 Then HttpContext.Current.Session("giPaymentReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptAnalysis) = 0 Then HttpContext.Current.Session("giAnalysisReports") = False
        If bytTempResult(SingleSecuritySetting.ReportSlideIndex.iRptRecent) = 0 Then HttpContext.Current.Session("giRecentReports") = False

    End Sub


End Module
