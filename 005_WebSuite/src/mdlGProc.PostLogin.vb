' Sets up an ASP.NET session after a sign-in attempt, and holds helpers used once that session
' exists: the project retainer balance, week start day numbering, and conversion between
' hours:minutes text and decimal hours. gf_DoPostLoginWork drives the log-in. It reads the
' settings file into session keys, opens the session connection and loads company settings. It
' then runs the licence, web user and password checks in turn, each one gating the next. After a
' passed password check, gp_SetSecuritySessionVariables first sets every permission key to True,
' and the per-user security readers run only when gp_IsBQSecurityOn has turned gb_SecurityOn on.
' State is shared through HttpContext.Current.Session and the module-wide gs_DecimalSeperator used
' by both time converters.
Option Strict Off
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Web.UI
Imports System.Net.Mail
Imports System.Math
Imports System.Data.Common
Imports System.Exception
Imports System.Globalization

Partial Public Module mdlGProc

    ''' <summary>
    ''' Module field, so one value is shared by every request in the application; both time
    ''' converters split and join their text on it.
    ''' </summary>
    Public gs_DecimalSeperator As String

    ''' <summary>
    ''' Sets every permission key to True as a baseline. gf_DoPostLoginWork calls the per-user
    ''' security readers after this, and only when gb_SecurityOn is True, so with security off every
    ''' key here stays True for the session. Keys are plain strings, so code that reads one must use
    ''' exactly the spelling set here.
    ''' </summary>
    Public Sub gp_SetSecuritySessionVariables()

        ' Recomputed on each call, replacing the False that gf_DoPostLoginWork wrote at the start
        ' of the log-in.
        Current.Session("gb_SecurityOn") = gp_IsBQSecurityOn()
        Current.Session("MainSecurity_BR") = True
        Current.Session("MainSecurity_IR") = True
        Current.Session("MainSecurity_CLIENT") = True
        Current.Session("MainSecurity_PROJECT") = True
        Current.Session("MainSecurity_EMPLOYEE") = True
        Current.Session("MainSecurity_Vendor") = True
        Current.Session("MainSecurity_TC") = True
        Current.Session("MainSecurity_TIMER") = True
        Current.Session("MainSecurity_EL") = True
        Current.Session("MainSecurity_SEARCH") = True
        Current.Session("MainSecurity_AC") = True
        Current.Session("MainSecurity_EC") = True
        Current.Session("MainSecurity_REPORTS") = True
        Current.Session("MainSecurity_MOREREPORTS") = True
        Current.Session("MainSecurity_SYS_SETTINGS") = True
        Current.Session("MainSecurity_USER_SETTINGS") = True
        Current.Session("MainSecurity_CL") = True
        Current.Session("MainSecurity_UTILITIES") = True
        Current.Session("MainSecurity_BUDGET") = True
        Current.Session("MainSecurity_ESTIMATE") = True
        Current.Session("MainSecurity_PAYMENT") = True
        Current.Session("MainSecurity_PROJECTCONTROL") = True
        Current.Session("MainSecurity_SFS") = True
        Current.Session("MainSecurity_EFS") = True
        Current.Session("giAllowMutipleTimer") = True
        Current.Session("giTimerAllowRun") = True
        Current.Session("SYS_AllowRead") = True
        Current.Session("SYS_AllowUpdate") = True
        Current.Session("giAllowToUseTC") = True
        Current.Session("Module_AllowToUse_SV_Only") = True
        Current.Session("Module_AllowToUse_STC_Only") = True
        Current.Session("AllowRead_IR") = True
        Current.Session("giAllowToUseEL") = True
        Current.Session("Module_AllowToUse_EL_Only") = True
        Current.Session("Module_AllowToUse_SEL_Only") = True
        Current.Session("giAllowRead") = True
        Current.Session("giAgingReports") = True
        Current.Session("giActivityReports") = True
        Current.Session("giExpenseReports") = True
        Current.Session("giBillingReports") = True
        Current.Session("giClientReports") = True
        Current.Session("giCompanyReports") = True
        Current.Session("giEmployeeReports") = True
        Current.Session("giProjectReports") = True
        Current.Session("giPaymentReports") = True
        Current.Session("giAnalysisReports") = True
        Current.Session("giRecentReports") = True
        Current.Session("MainSecurity_PROJECTJOURNAL") = True
        Current.Session("MainSecurity_CHARTOFACCOUNTS") = True
        Current.Session("MainSecurity_SECURITY") = True
        Current.Session("MainSecurity_COMPANY") = True
        Current.Session("MainSecurity_LOGVIEWER") = True
        Current.Session("MainSecurity_VendorBill") = True
        Current.Session("MainSecurity_PurchaseOrder") = True
        Current.Session("MainSecurity_ReceiveItems") = True
        Current.Session("MainSecurity_Terms") = True
        Current.Session("MainSecurity_BillingSchedule") = True
        Current.Session("MainSecurity_Reminder") = True
        Current.Session("MainSecurity_Message") = True
        Current.Session("MainSecurity_ProjectJournalCategory") = True
        Current.Session("MainSecurity_Find") = True
        Current.Session("MainSecurity_Reviewer") = True
        Current.Session("MainSecurity_FileAttach") = True
        Current.Session("MainSecurity_PTO") = True
        Current.Session("MainSecurity_MemorizedInvoice") = True
        Current.Session("MainSecurity_AllocateHoursAndUnits") = True
        Current.Session("MainSecurity_CurrencyMultiplier") = True
        Current.Session("MainSecurity_ToDoTask") = True
        Current.Session("MainSecurity_WorkFlow") = True
        Current.Session("MainSecurity_RetainerHistory") = True
        Current.Session("MainSecurity_Credit_Memo") = True
        Current.Session("MainSecurity_Assign") = True
        Current.Session("MainSecurity_AutoComplete") = True
        Current.Session("MainSecurity_ProjectCenter") = True
        Current.Session("MainSecurity_Collection") = True
        Current.Session("MainSecurity_Dashboard") = True
        Current.Session("MainSecurity_Class") = True
        Current.Session("MainSecurity_PayVendorBills") = True
        Current.Session("MainSecurity_MakeDeposits") = True
        Current.Session("MainSecurity_WriteChecks") = True
        Current.Session("MainSecurity_PrintChecks") = True
        Current.Session("MainSecurity_EnterCredits") = True
        Current.Session("MainSecurity_TransferFunds") = True
        Current.Session("MainSecurity_CreditCard") = True
        Current.Session("MainSecurity_AccountReconciliation") = True
        Current.Session("MainSecurity_GeneralJournal") = True
        Current.Session("MainSecurity_AccountJournal") = True
        Current.Session("MainSecurity_AccountPayable") = True
        Current.Session("MainSecurity_AccountReceivable") = True
        Current.Session("MainSecurity_BankAccountJournal") = True
        Current.Session("MainSecurity_AccountsBudget") = True

    End Sub

    'Returns True if BQ Security is On otherwise False.
    Function gp_IsBQSecurityOn() As Boolean

        Dim strSecuritySettings As String
        Dim sLicLevel As Short

        ' Reads the SUPERVISOR entry's security settings through the session connection; only the
        ' first character is used, as a licence level.
        strSecuritySettings = gf_GetSecuritySettings(0, "SUPERVISOR", Current.Session("cnGlobal"), True, False)

        ' An empty result skips both Returns, so the function ends with Boolean's default, False.
        If (strSecuritySettings <> "") Then

            Try
                ' A non-numeric first character makes CShort throw; the catch maps it to level 0,
                ' which turns security off instead of failing the log-in.
                sLicLevel = CShort(Left(strSecuritySettings, 1))
            Catch Exception As Exception
                sLicLevel = 0
            End Try

            ' Level 1 alone turns security on: "1..." gives True, while "0..." or "2..." give
            ' False.
            If (sLicLevel = 1) Then
                'give access to Security Area
                Return True
            Else
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Runs the whole sign-in and returns an empty string on success or a message on refusal.
    ''' Session setup comes first because the settings reads take their path from
    ''' Session("gs_SettingPath") and the company queries use the session connection. Session("ID")
    ''' is set only when the user log step passes.
    ''' </summary>
    Function gf_DoPostLoginWork(ByVal pUserID As String, ByVal pPassword As String, ByVal pUserHostName As String) As String

        Dim strMessage As String = ""
        ' The settings file is the application's Setting\BQWEBIS2017.ini, wherever the log-in page is.
        gp_InitializeSettingsFilePath()
        ' Builds the admin start-up page link from the current page path (GetLeftPart drops the
        ' query string) and the application's physical root, each URL-encoded so slashes, colons
        ' and ampersands stay inside a single query value.
        Current.Session("strAdminPage") = "/Admin/frmStartupOptions.aspx?ReturnURL=" & Current.Server.UrlEncode(Current.Request.Url.GetLeftPart(UriPartial.Path)) & "&ReturnPath=" & Current.Server.UrlEncode(Current.Server.MapPath(Current.Request.ApplicationPath))

        ' The handlers' session check (Session("ID")) passes only once the log-in succeeds, below.
        Current.Session.Remove("ID")

        ' Security stays off unless the password check passes and gp_SetSecuritySessionVariables
        ' recomputes it, so a failed attempt leaves no security-on flag behind.
        Current.Session("gb_SecurityOn") = False

        gp_InitializeGlobilization()


        ' Every settings read below uses Session("gs_SettingPath"), so these reads must follow
        ' gp_InitializeSettingsFilePath.
        Current.Session("BQAppMode") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "BQAPPMODE", Current.Session("gs_SettingPath"))

        Current.Session("NOOFAJAXRECORDS") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "NOOFAJAXRECORDS", Current.Session("gs_SettingPath"))
        ' A missing setting falls back to 29; a value found in the file is kept as the string
        ' read.
        If Current.Session("NOOFAJAXRECORDS") = "" Then
            Current.Session("NOOFAJAXRECORDS") = 29
        End If

        Current.Session("gs_DataProvider") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataProvider", Current.Session("gs_SettingPath"))
        Current.Session("DBName") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName", Current.Session("gs_SettingPath"))
        Current.Session("gs_InitialCatalog") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InitialCatalog", Current.Session("gs_SettingPath"))

        Current.Session("gs_ClientIPAddress") = gf_GetClientIPAddress()
        ' Called before gp_GetCompanySessionSettings, which runs its queries on
        ' Current.Session("cnGlobal").
        gp_cnGlobal(True)

        ' Read too by a session restored from a page's view state (gf_LoginValidateCode).
        gp_GetCompanySessionSettings()

        Dim dateString As String
        'Determine to display the technical exceptions, or return a gereneric exception message
        Current.Session("DisplayExceptions") = 0
        ' Any failure while reading ShowErrors leaves DisplayExceptions at 0; a non-blank value is
        ' stored exactly as read, without trimming.
        Try
            dateString = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ShowErrors", Current.Session("gs_SettingPath"))

            If dateString.Trim <> "" Then
                Current.Session("DisplayExceptions") = dateString
            Else
                Current.Session("DisplayExceptions") = 0
            End If

        Catch ex As Exception
            'Do nothing
        End Try
        'End Display exception settings

        Current.Session("LinkedFilePath") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "FileAttachmentPath", Current.Session("gs_SettingPath"))
        Current.Session("LogFilePath") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogPath", Current.Session("gs_SettingPath"))

        'Today's date setting
        gp_SetCultureSessions()

        Dim strSerialNo As String = ""
        Dim strCaption As String = ""

        ' The three checks are nested: a refused licence skips the user check, and a refused user
        ' skips the password check. In each case Session("ID") stays removed, so the final message
        ' is built from strSerialNo and strCaption.
        If gf_IsLicencedCopy(strSerialNo, strCaption) Then

            'Valid web user, password, makeuser false and UsersView / UserView_report true 
            If gf_IsWebUser(pUserID, strCaption) Then
                If gf_IsValidBQPassword(pUserID, pPassword, strCaption) Then

                    ' The baseline must come first: the security readers below run after it, so
                    ' their work is not reset by it.
                    gp_SetSecuritySessionVariables()

                    If Current.Session("gb_SecurityOn") = True Then
                        gp_GetMainSecurity(Current.Session("gs_UserID").ToString)
                        gp_GetStandardReportsSecurity(Current.Session("gs_UserID").ToString)
                        gp_getOtherUserSecurity(Current.Session("gs_UserID").ToString)
                        gf_GetSystemSettingUserSecurity(Current.Session("gs_UserID").ToString)
                    End If

                    gp_GetWebiSettings()
                    gp_SetDecFormat()
                    gp_GetCustomLabels()
                    gp_GetCustomActivities()
                    ' The condition uses Or, not OrElse, so gf_UserLog records the LOGON even in
                    ' evaluation mode; either a successful log entry or evaluation mode completes
                    ' the sign-in.
                    If gf_UserLog(Current.Session("gs_UserID"), "LOGON") = True Or Current.Session("InEvalMode") = True Then
                        ' Setting Session("ID") is the step that marks the session as signed in
                        ' for the handlers' check.
                        Current.Session("ID") = Current.Session.SessionID
                        ' Event log failures are swallowed so that a logging problem cannot undo a
                        ' sign-in that has already succeeded.
                        Try
                            WriteToEventLogFile(Current.Session("gs_UserID").ToString, "Login", "Logged In", Trim(Current.Session("gs_CoName") & "") & " -- " & Current.Request.PhysicalApplicationPath & " (" & Current.Session("gs_UserID").ToString & ")")
                        Catch ex As Exception
                            ' Don't throw any exception
                        End Try
                    Else

                        ' Clearing the user ID and password undoes the sign-in.
                        strMessage = Current.Session("gsMessage")
                        ' If gsMessage was empty, strMessage stays "" and the final line falls
                        ' back to the serial number and caption text.
                        Current.Session("gs_UserID") = ""
                        Current.Session("gs_UserPassword") = ""
                    End If

                End If

            End If

        End If

        ' An empty string comes back on success; a refused licence, user or password returns the
        ' check's own message.
        If Current.Session("ID") Is Nothing And strMessage = "" Then strMessage = Trim(strSerialNo & " " & strCaption)
        ' A full success sets ID and leaves strMessage empty, so "" is returned; only an unset ID
        ' with no gsMessage text falls through to the serial/caption message.
        Return strMessage

    End Function

    ''' <summary>
    ''' The company file's closing date and save/update message setting, read into the session once
    ''' the connection is open: by the log-in and by a session restored from a page's view state.
    ''' </summary>
    Public Sub gp_GetCompanySessionSettings()
        'Correct closing date coming out from 1/1/1323
        Dim dateString As String
        ' Takes the latest closing date across Company rows. A non-blank result is stored as a
        ' Date, and a blank one becomes 1 January 1900 through gf_ConvertDateToString. Any query
        ' or conversion failure is swallowed and leaves gs_ClosingDate as it was.
        Try
            dateString = gf_ExecuteQueryScalar("SELECT MAX(ClosingDate) FROM Company", Current.Session("cnGlobal"))

            If dateString.Trim <> "" Then
                Current.Session("gs_ClosingDate") = CDate(dateString)
            Else
                Current.Session("gs_ClosingDate") = gf_ConvertDateToString("1", "1", "1900")
            End If

        Catch ex As Exception
            'Do nothing
        End Try

        ' Turn off the save/update message alerts
        Current.Session("TurnOffSaveUpdateMsgAlerts") = 0
        ' The value was reset to 0 just above, so a missing or blank parameter row, or a failed
        ' query, leaves alerts at 0; otherwise the ParamValue text is stored.
        Try
            dateString = gf_ExecuteQueryScalar("SELECT ParamValue FROM BQSTable WHERE ParamName ='BQWS2009_TURN_OFF_SAVEUPDATE_MESSAGE';", Current.Session("cnGlobal"))

            If dateString.Trim <> "" Then
                Current.Session("TurnOffSaveUpdateMsgAlerts") = dateString
            End If

        Catch ex As Exception
            ' do nothing.
        End Try
    End Sub

    ''' <summary>
    ''' Returns the retainer left for a project: retainer payments received, minus retainer already
    ''' applied on invoices, minus unbilled billable time. Example: payments of 1000, 300 applied,
    ''' and 5 unbilled hours at rate 80 give 1000 - 300 - 400 = 300. On any exception the error is
    ''' logged and the function ends with Double's default, 0.
    ''' </summary>
    Function gp_CheckRetainer(ByVal project As String) As Double

        Dim amount, payRet, payRetApplied, retainer As Double
        Dim strSQL As String

        Try

            strSQL = "SELECT Sum(Payment.PayAmt) AS SumOfPayAmt "
            strSQL = strSQL & "FROM [TransactionTable] INNER JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ' Single quotes in the project ID are doubled so the value stays one SQL string
            ' literal.
            strSQL = strSQL & "WHERE TransactionTable.ProjectID ='" & Replace(project, "'", "''") & "' "
            ' Only payments whose PayRetainer flag holds -1 (True) count toward the retainer.
            strSQL = strSQL & "AND Payment.PayRetainer=-1;"
            payRet = gf_ExecuteQueryScalar(strSQL, Current.Session("cnGlobal"), "Double")

            'Get the retainer application amount used from Transaction table
            strSQL = "SELECT Sum(TransactionTable.InvRetainerAmtApplied) AS RetAmtApplied "
            strSQL = strSQL & "From TransactionTable "
            strSQL = strSQL & "Where (TransactionTable.InvRetainerAmtApplied <> 0) "
            strSQL = strSQL & "AND (TransactionTable.ProjectID ='" & Replace(project, "'", "''") & "') "
            ' The ProjectID filter plus grouping yields at most one row, for this project only.
            strSQL = strSQL & "GROUP BY TransactionTable.ProjectID;"
            payRetApplied = gf_ExecuteQueryScalar(strSQL, Current.Session("cnGlobal"), "Double")

            'Subtract these two values to determine avb retainer amound
            retainer = CDbl(CDec(payRet) - CDec(payRetApplied))
            amount = retainer

            'total current time in billing amoutn
            strSQL = "SELECT SUM(TEHours*TEBillRate) as Amount FROM TimeEntry "
            strSQL = strSQL & "WHERE (TEBill = -1) AND (ProjectID = '" & Replace(project, "'", "''") & "') "
            ' Billable entries (TEBill -1) count as unbilled when their status is 'N', NULL or
            ' empty; payRetApplied is reused here to hold this time total.
            strSQL = strSQL & "AND ((TEBillStatus = 'N') OR (TEBillStatus IS NULL) OR (TEBillStatus = ''));"
            payRetApplied = gf_ExecuteQueryScalar(strSQL, Current.Session("cnGlobal"), "Double")

            'Substract the time in biiling from the retainer
            amount = CDbl(FormatCurrency(CDec(retainer) - CDec(payRetApplied), Current.Session("DecimalPlacesForAmounts")))
            Return amount

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try

    End Function

    ''' <summary>
    ''' Maps the stored week start day to 1 (Sunday) through 7 (Saturday) and also stores the number
    ''' in Session("FirstDayOfWeek"). The setting is matched case-insensitively against the current
    ''' culture's DayNames, which .NET orders Sunday first, so index i returns i+1. For example,
    ''' "wednesday" under en-US matches DayNames(3) and gives "4". A blank setting, Sunday, or a
    ''' name not in the current culture's list gives "1".
    ''' </summary>
    Public Function gf_ConvertWeekDayToNumber(ByVal WeekDay As String) As String

        Dim sManayDays() As String
        Dim sStartDay As String = ""
        Dim sName As String = ""

        ' Need to set default values to "1" = Sunday since this is so often forgotten
        sStartDay = gf_GetSettings(CType(Current.Session("cnGlobal"), OleDbConnection), "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0))
        sManayDays = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames

        ' A blank stored value is treated as Sunday.
        If Trim(sStartDay) = "" Then
            sName = sManayDays(0)
        Else
            sName = sStartDay
        End If

        ' "Sunday" values are accounted for as the default.
        Select Case sName.ToLower
            Case sManayDays(1).ToLower
                Current.Session("FirstDayOfWeek") = "2"
                Return "2"
            Case sManayDays(2).ToLower
                Current.Session("FirstDayOfWeek") = "3"
                Return "3"
            Case sManayDays(3).ToLower
                Current.Session("FirstDayOfWeek") = "4"
                Return "4"
            Case sManayDays(4).ToLower
                Current.Session("FirstDayOfWeek") = "5"
                Return "5"
            Case sManayDays(5).ToLower
                Current.Session("FirstDayOfWeek") = "6"
                Return "6"
            Case sManayDays(6).ToLower
                Current.Session("FirstDayOfWeek") = "7"
                Return "7"
            Case Else
                Current.Session("FirstDayOfWeek") = "1"
                Return "1"
        End Select

    End Function

    ''' <summary>
    ''' Same mapping as gf_ConvertWeekDayToNumber, but read from BIWEEKLY_BIWEEKLYSTARTDAY and
    ''' stored in Session("FirstDayOfBiWeek"); for example, "Monday" under en-US gives "2".
    ''' </summary>
    Public Function gf_ConvertBiWeekDayToNumber(ByVal WeekDay As String) As String

        Dim sManayDays() As String
        Dim sStartDay As String = ""
        Dim sName As String = ""

        ' Need to set default values to "1" = Sunday since this is so often forgotten
        sStartDay = gf_GetSettings(CType(Current.Session("cnGlobal"), OleDbConnection), "BIWEEKLY_BIWEEKLYSTARTDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0))
        sManayDays = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames

        If Trim(sStartDay) = "" Then
            sName = sManayDays(0)
        Else
            sName = sStartDay
        End If

        ' "Sunday" values are accounted for as the default.
        Select Case sName.ToLower
            Case sManayDays(1).ToLower
                Current.Session("FirstDayOfBiWeek") = "2"
                Return "2"
            Case sManayDays(2).ToLower
                Current.Session("FirstDayOfBiWeek") = "3"
                Return "3"
            Case sManayDays(3).ToLower
                Current.Session("FirstDayOfBiWeek") = "4"
                Return "4"
            Case sManayDays(4).ToLower
                Current.Session("FirstDayOfBiWeek") = "5"
                Return "5"
            Case sManayDays(5).ToLower
                Current.Session("FirstDayOfBiWeek") = "6"
                Return "6"
            Case sManayDays(6).ToLower
                Current.Session("FirstDayOfBiWeek") = "7"
                Return "7"
            Case Else
                Current.Session("FirstDayOfBiWeek") = "1"
                Return "1"
        End Select

    End Function

    ''' <summary>
    ''' Converts a string in the form "xx:xx" or "xx,xx"to decimal value of xx.xx.  Parses on format'.'amd ignored digits after pDecimal places of decimal precision
    ''' </summary>
    ''' <param name="strHours"></param>
    ''' <returns></returns>
    ''' <remarks>Need to force some type of decimal value to determine the platform side decimal separator value and use that instead of the '.' right now</remarks>
    Public Function gf_ConvertTimeInToDecimal(ByVal strHours As String, Optional ByVal pDecimalPlaces As Short = 2) As Decimal

        Const c_ErrorValue As Decimal = 0

        Dim strDecimalValue As String
        Dim iDivided As Long
        Dim strAdd As String

        ' Appending "00" guarantees two characters after the colon for the Substring below. "7:"
        ' becomes "7:00", and "7:3" becomes "7:300", so a single minute digit is read as tens and
        ' 7:3 gives 7.50.
        If strHours.Contains(":") Then
            strHours &= "00"
        End If
        Try

            'if hours have decimals
            If (strHours.Length - strHours.IndexOf(":")) > 1 Then

                'Take only numbers after :
                iDivided = strHours.Substring(strHours.IndexOf(":") + 1, 2) / 60 * 10 ^ pDecimalPlaces
                strDecimalValue = CStr(iDivided)

                'If the divided value is like 5 then add previous zero
                If (strDecimalValue.Trim.Length < pDecimalPlaces) Then
                    ' With 2 places, 8 becomes "08", so "7:05" yields 7.08 rather than 7.8.
                    strDecimalValue = strDecimalValue.PadLeft(pDecimalPlaces, "0")
                End If

                'If the divided value is like 999
                If CDbl(strDecimalValue) > (10 ^ pDecimalPlaces) - 1 Then

                    strAdd = strDecimalValue.Substring(0, 1)
                    strDecimalValue = strDecimalValue.Substring(1)
                    'Now take the no before : and add
                    strDecimalValue = strHours.Substring(0, strHours.IndexOf(":")) & gs_DecimalSeperator & strDecimalValue
                    ' With Option Strict Off, text + number is numeric addition, so "7.65" + 1
                    ' gives 8.65, stored back as text.
                    strDecimalValue = strDecimalValue + Int(strAdd)

                Else

                    strDecimalValue = strHours.Substring(0, strHours.IndexOf(":")) & gs_DecimalSeperator & strDecimalValue

                End If

                'Remove if there iare something after that
                If strDecimalValue.Contains(":") Then
                    strDecimalValue = strDecimalValue.Substring(0, strDecimalValue.IndexOf(":"))
                End If

                ' CDec reads the text with the current culture, so gs_DecimalSeperator has to
                ' match that culture's separator for "7.50" to come back as seven and a half.
                Return CDec(strDecimalValue)

            End If

        Catch ex As Exception
            Return c_ErrorValue
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Converts a string in the form "xx.xx" to a time string value of xx:xx.  Parses on format'.
    ''' </summary>
    ''' <param name="strDecimal"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' If a decimal value has more than 2 positiosn after the separotr (e.g., .005) the first wibe ignored
    ''' </remarks>
    Public Function gf_ConvertDecimalInToTime(ByVal strDecimal As String) As String

        Dim dMin As Double
        Dim strTime As String = Nothing
        Dim strAdd As String

        ' Padding with "00" makes "7.5" read as 50 hundredths, which gives 30 minutes, and keeps
        ' the two-character Substring in range.
        If strDecimal.Contains(gs_DecimalSeperator) Then
            strDecimal &= "00"
        End If

        Try
            'if hours have decimals
            If (strDecimal.Length - strDecimal.IndexOf(gs_DecimalSeperator)) > 1 Then
                ' Hundredths of an hour become minutes: "08" gives 8 / 100 * 60 = 4.8, which is
                ' rounded below to 5, so 7.08 comes back as "7:05", the reverse of
                ' gf_ConvertTimeInToDecimal.
                dMin = strDecimal.Substring(strDecimal.IndexOf(gs_DecimalSeperator) + 1, 2) / 100 * 60
                strTime = CStr(dMin)

                'If the minutes is like 5 then add previous zero
                If strTime.Trim.Length = 1 Then
                    strTime = "0" & strTime
                End If

                'If the minutes is like 99
                If CDbl(strTime) > 99 Then

                    strAdd = strTime.Substring(0, 1)
                    strTime = strTime.Substring(1)
                    strTime = Math.Round(CDbl(strTime), 0).ToString

                    If strTime.Length <= 1 Then
                        strTime = "0" & strTime
                    End If

                    'Now take the no before . and add
                    strTime = strDecimal.Substring(0, strDecimal.IndexOf(gs_DecimalSeperator)) & ":" & strTime
                    strTime = strTime + Int(strAdd)

                Else

                    ' Rounding to 0 places gives whole minutes; the largest input, 99 hundredths,
                    ' gives 59.4, so minutes stay within 0 to 59.
                    strTime = Math.Round(CDbl(strTime), 0).ToString

                    If strTime.Length <= 1 Then
                        ' Single digits are padded, so the 3 minutes from 7.05 show as "7:03".
                        strTime = "0" & strTime
                    End If

                    strTime = strDecimal.Substring(0, strDecimal.IndexOf(gs_DecimalSeperator)) & ":" & strTime

                End If

                'Remove if there iare something after that
                'change the ends to : rather than trying to round for ex  45.96  was not giving 45.99
                If strTime.Contains(gs_DecimalSeperator) Then
                    strTime = strTime.Substring(0, strTime.IndexOf(gs_DecimalSeperator))
                End If

                Return strTime

            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Module
