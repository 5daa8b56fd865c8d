' Licensing, security-settings and culture helpers for the web application, all working through
' the ASP.NET session. gf_IsLicencedCopy runs the licence check in a fixed order: company details
' are loaded into the session, registration or evaluation status is decided, licence limits are
' copied from the licensing library into the session, and, outside evaluation mode, a product
' subscription is validated. The SQL builders turn string values into literals for JET or another
' provider. They use the module's separator and symbol fields to move numbers between the current
' culture and '.'-decimal form. gf_setSecuritySettings writes one settings row per module and
' employee.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.DateTime
Imports System.TimeZone
Imports System.Globalization
Imports System.Web
Imports System.Math
Imports System.Security.Cryptography
Imports BQTimeLock2017Netx64
Imports System.Web.Mail
Imports Microsoft.Exchange.WebServices.Data

Partial Public Module mdlGProc
    ''' <summary>
    ''' Culture-specific decimal character, read by both number converters below; as a module field
    ''' it is shared by every request in the process, not kept per session.
    ''' </summary>
    Public gs_decChar As String
    Public gs_decGroupSep As String
    Public gs_decCurrSym As String

#Region " Security Settings and Functions -START- "
    ''' <summary>
    ''' Upserts the Settings text for one module/employee pair: a SELECT on both keys decides
    ''' between the UPDATE and INSERT built first. Returns 0 on success and 1 on failure, putting
    ''' the exception message and stack trace into pStrErrMsg.
    ''' </summary>
    Public Function gf_setSecuritySettings(ByVal pModuleID As Integer, ByVal pEmpID As String, _
                                                ByVal pStrSettings As String, ByRef pStrErrMsg As String) As Integer
        Dim rsTmp As IDataReader = Nothing
        Dim strSQL As String = ""
        Dim strInsertSQL As String = ""
        Dim strUpdateSQL As String = ""
        Dim iReturn As Integer

        ' Runs before any query; the reader and both commands below all use the connection held in
        ' Session("cnGlobal").
        mdlGDataAccess.gp_cnGlobal(True)

        ' Settings are stored '|'-terminated, so "a|b" becomes "a|b|" while "a|b|" is kept as is.
        If pStrSettings.EndsWith("|") = False Then pStrSettings = pStrSettings & "|"

        strSQL = "SELECT * FROM SecurityTable WHERE ModuleID=" & pModuleID
        strSQL &= " AND EmployeeId='" & Replace(pEmpID, "'", "''") & "'"

        strInsertSQL = "INSERT INTO SecurityTable(ModuleID,EmployeeID,Settings,LastUpdated) VALUES("
        strInsertSQL &= pModuleID & ",'"
        strInsertSQL &= Replace(pEmpID, "'", "''") & "','"
        strInsertSQL &= pStrSettings.Replace("'", "''") & "'"
        Try
            ' The LastUpdated value is the current UTC time, written as a quoted ISO string when
            ' the session provider is "SQL" (compared case-insensitively) and as a bare decimal
            ' date number otherwise.
            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                strInsertSQL &= ",'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "'"
            Else
                strInsertSQL &= "," & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now()))
            End If
            strInsertSQL &= ")"
        Catch ex As Exception
            'ignore
        End Try

        strUpdateSQL = "UPDATE SecurityTable SET Settings='"
        ' The same provider rule as the insert picks the LastUpdated format here; the WHERE clause
        ' then selects the row by employee and module.
        Try
            strUpdateSQL &= pStrSettings.Replace("'", "''") & "'"
            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                strUpdateSQL &= ",LastUpdated = '" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now())) & "'"
            Else
                strUpdateSQL &= ",LastUpdated = " & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now()))
            End If
            strUpdateSQL &= " WHERE EmployeeId='"
        Catch ex As Exception
            'ignore
        End Try
        strUpdateSQL &= Replace(pEmpID, "'", "''") & "' AND ModuleID="
        strUpdateSQL &= pModuleID & ""

        Try
            rsTmp = mdlGDataAccess.gf_ExecuteReader(strSQL, CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection))
            ' A row for this module and employee means update, no row means insert, so repeated
            ' calls keep one row per pair.
            If rsTmp.Read = True Then
                ' The reader is closed before the UPDATE runs on the same connection, since OleDb
                ' allows only one open reader per connection while another command executes.
                gp_CloseReader(rsTmp)
                Try
                    mdlGDataAccess.gf_ExecuteQuery(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), strUpdateSQL)
                    iReturn = 0
                Catch exI As Exception
                    iReturn = 1
                    pStrErrMsg = exI.Message & vbCrLf & "(" & exI.StackTrace & ")" & vbCrLf
                End Try
            Else
                gp_CloseReader(rsTmp)
                Try
                    mdlGDataAccess.gf_ExecuteQuery(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), strInsertSQL)
                    iReturn = 0
                Catch exY As Exception
                    iReturn = 1
                    pStrErrMsg = exY.Message & vbCrLf & "(" & exY.StackTrace & ")" & vbCrLf
                End Try
            End If
        Catch ex As Exception
            pStrErrMsg = ex.Message & vbCrLf & "(" & ex.StackTrace & ")" & vbCrLf
            iReturn = 1
            ' Only failures of the lookup itself are logged here; failures of the UPDATE or INSERT
            ' are returned through pStrErrMsg without logging.
            gp_LogExceptionHandler(ex, True, "")
        Finally
            gp_CloseReader(rsTmp)
        End Try
        Return iReturn
    End Function

#End Region

#Region " Global Procedures -START- "
    ''' <summary>
    ''' Stores the current culture's region name, currency symbol and separators in the session and
    ''' builds number and date format patterns from them.
    ''' </summary>
    Public Sub gp_SetCultureSessions()

        HttpContext.Current.Session("cultureSetting") = System.Globalization.RegionInfo.CurrentRegion.DisplayName.ToString.ToUpper

        HttpContext.Current.Session("currencyDecimalSeparator") = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator.ToString
        HttpContext.Current.Session("CurrencySymbol") = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol.ToString
        HttpContext.Current.Session("CurrencyGroupSeparator") = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator.ToString
        HttpContext.Current.Session("CurrencyFormat") = ""
        HttpContext.Current.Session("NumberFormat") = ""

        ' The pattern gets one "0" per currency decimal digit: with separator "," and 2 digits it
        ' becomes "0,00"; with 0 digits the loop runs from 0 to -1, adds nothing and leaves "0,".
        HttpContext.Current.Session("NumberFormat") = "0" & HttpContext.Current.Session("currencyDecimalSeparator")
        Dim fi As Short
        For fi = 0 To CShort(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits - 1)
            HttpContext.Current.Session("NumberFormat") = HttpContext.Current.Session("NumberFormat") & "0"
        Next

        ' CurrencyFormat is the currency symbol followed by the number pattern above, such as the
        ' symbol then "0,00".
        HttpContext.Current.Session("CurrencyFormat") = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & HttpContext.Current.Session("NumberFormat")
        ' ShortDateTimePattern joins the culture's short date and short time patterns with a
        ' single space.
        HttpContext.Current.Session("ShortDateTimePattern") = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
    End Sub

    ''' <summary>
    ''' Turns a culture-formatted number into '.'-decimal form by removing the currency symbol and
    ''' group separators and replacing the decimal character; an empty input returns "".
    ''' </summary>
    Public Function gf_ConvertNumToUSDecimal(ByVal objNumValue As String) As String
        If objNumValue = "" Then
            Return ""
        Else
            Return objNumValue.Replace(gs_decCurrSym, "").Replace(gs_decGroupSep, "").Replace(gs_decChar, ".")
        End If
    End Function

    ''' <summary>
    ''' Reverse of the converter above for plain numbers: only '.' is replaced by the culture
    ''' decimal character, and no group separators or symbol are added.
    ''' </summary>
    Public Function gf_ConvertUSNumToGlobalDecimal(ByVal objNumValue As String) As String
        If objNumValue = "" Then
            Return ""
        Else
            Return objNumValue.Replace(".", gs_decChar)
        End If
    End Function

    ''' <summary>
    ''' Builds "field = literal" for an UPDATE SET list. Empty values of any type become NULL, and
    ''' pDataType is matched case-insensitively, with unknown types quoted as text. pDataProvider is
    ''' compared case-sensitively, so only the exact value "JET" selects the JET forms.
    ''' </summary>
    Public Function gf_AppendSQLUpdateString(ByVal pFieldName As String, ByVal pValue As String, _
    Optional ByVal pDataType As String = "String", Optional ByVal pDataProvider As String = "JET") As String
        Dim pReturnStr As String = ""
        Dim tmp As String
        Dim tmpNum As Decimal


        pReturnStr = pValue
        Select Case pDataType.ToLower
            Case "guid"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                ElseIf pDataProvider = "JET" Then
                    ' JET receives the GUID in the {guid {...}} escape form; other providers
                    ' receive a quoted, braced string with apostrophes doubled.
                    pReturnStr = "{guid {" & pReturnStr & "}}"
                Else
                    pReturnStr = "'{" & pReturnStr.Replace("'", "''") & "}'"
                End If
            Case "number"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    tmp = ""
                    ' Round trip through the culture: with gs_decChar "," the value "1.5" becomes
                    ' "1,5", parses to 1.5, prints as "1,5" and returns as "1.5", giving "Qty =
                    ' 1.5". Text that CDec cannot parse throws here rather than reaching the
                    ' IsNumeric test.
                    tmpNum = CDec(gf_ConvertUSNumToGlobalDecimal(pReturnStr))
                    tmp = CStr(tmpNum)
                    If IsNumeric(tmp) = True Then
                        tmp = gf_ConvertNumToUSDecimal(tmp)
                        pReturnStr = "" & tmp & ""
                    Else
                        pReturnStr = ""
                        ' A value that fails IsNumeric skips the field-name prefix, so the
                        ' function returns "" instead of "field = ...".
                        GoTo gf_AppendSQLUpdateString_Exit
                    End If
                End If
            Case "currency"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    ' Currency values get two decimals, no group separators, a minus sign for
                    ' negatives and no forced leading zero, so 0.5 gives ".50". As for numbers, a
                    ' culture's decimal comma is turned back into "." for the literal.
                    pReturnStr = gf_ConvertNumToUSDecimal(FormatNumber(CDec(pReturnStr), 2, TriState.False, TriState.False, TriState.False))
                End If
            Case "date"
                ' A field named LastUpdated (any casing) always gets the current UTC time,
                ' whatever pValue holds, so such a column cannot be set from input.
                If pFieldName.ToLower = "lastupdated" Then
                    pReturnStr = MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True)
                End If
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    If pDataProvider = "JET" Then
                        ' JET date literals are wrapped in # signs; other providers receive a
                        ' quoted string with apostrophes doubled.
                        pReturnStr = "#" & pReturnStr & "#"
                    Else
                        pReturnStr = "'" & pReturnStr.Replace("'", "''") & "'"
                    End If
                End If
            Case Else
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    ' Text is passed through gf_CleanString and then quoted.
                    pReturnStr = gf_CleanString(pReturnStr)
                    pReturnStr = "'" & pReturnStr & "'"
                End If
        End Select

        pReturnStr = pFieldName & " = " & pReturnStr

gf_AppendSQLUpdateString_Exit:
        Return pReturnStr
    End Function

    ''' <summary>
    ''' Same literal rules as gf_AppendSQLUpdateString, but only the value is returned, for an
    ''' INSERT VALUES list. A failed numeric check yields "" with no jump, and the LastUpdated
    ''' override is absent. A "date2" type is also accepted.
    ''' </summary>
    Public Function gf_AppendSQLInsertString(ByVal pValue As String, _
    Optional ByVal pDataType As String = "String", Optional ByVal pDataProvider As String = "JET") As String
        Dim pReturnStr As String = ""
        Dim tmp As String
        Dim tmpNum As Decimal

        pReturnStr = pValue

        Select Case pDataType.ToLower
            Case "guid"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                ElseIf pDataProvider = "JET" Then
                    pReturnStr = "{guid {" & pReturnStr & "}}"
                Else
                    pReturnStr = "'{" & pReturnStr.Replace("'", "''") & "}'"
                End If
            Case "number"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    tmp = ""
                    tmpNum = CDec(gf_ConvertUSNumToGlobalDecimal(pReturnStr))
                    tmp = CStr(tmpNum)
                    If IsNumeric(tmp) = True Then
                        tmp = gf_ConvertNumToUSDecimal(tmp)
                        pReturnStr = "" & tmp & ""
                    Else
                        ' Unlike the update builder, this case falls through to the normal return
                        ' and yields an empty literal.
                        pReturnStr = ""
                    End If
                End If
            Case "currency"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    ' Currency is formatted exactly as in the update builder: two decimals, no
                    ' group separators, culture decimal comma turned back into '.'.
                    pReturnStr = gf_ConvertNumToUSDecimal(FormatNumber(CDec(pReturnStr), 2, TriState.False, TriState.False, TriState.False))
                End If
            Case "date", "date2"
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    If pDataType.ToLower = "date2" Then
                        ' "date2" treats the input as local time and converts it to UTC; assigning
                        ' the Date back to the String formats it with the current culture before
                        ' it is wrapped.
                        pReturnStr = TimeZone.CurrentTimeZone.ToUniversalTime(CDate(pReturnStr))
                    End If
                    If pDataProvider = "JET" Then
                        pReturnStr = "#" & pReturnStr & "#"
                    Else
                        pReturnStr = "'" & pReturnStr.Replace("'", "''") & "'"
                    End If
                End If
            Case Else
                If pReturnStr = "" Then
                    pReturnStr = "NULL"
                Else
                    pReturnStr = gf_CleanString(pReturnStr)
                    pReturnStr = "'" & pReturnStr & "'"
                End If
        End Select

        Return pReturnStr
    End Function

    ''' <summary>
    ''' Runs the licence checks in order, each only if the previous one returned True: company info,
    ''' then registration or evaluation, then licence limits, then, outside evaluation mode,
    ''' product-subscription validation. RtnEvalMsg carries the message that explains a failure.
    ''' </summary>
    Public Function gf_IsLicencedCopy(ByRef RtnEvalMsg As String, _
                                         ByRef RtnStatusMsg As String) As Boolean

        Dim returnValue As Boolean
        Dim strSQL As String
        Dim oTmpProd As BRINOMEXProductSubscription


        returnValue = False
        RtnStatusMsg = ""

        Try

            ' Must come first: it fills Session("gs_CoName"), which the registration check and the
            ' subscription object both read.
            returnValue = gf_GetCompanyInfo(RtnStatusMsg)
            If returnValue = True Then
                returnValue = gf_IsRegistered(RtnEvalMsg, RtnStatusMsg)
                If returnValue = True Then
                    ' gf_LicKeyCheck70 also sets the library's product code, which the
                    ' subscription object uses below, so it has to run before that object is
                    ' configured.
                    returnValue = gf_LicKeyCheck70(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                    ' Subscription validation is skipped in evaluation mode; gf_IsRegistered sets
                    ' InEvalMode just before this.
                    If HttpContext.Current.Session("InEvalMode") = False Then
                        oTmpProd = New BRINOMEXProductSubscription
                        oTmpProd.SetConnectionString = CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection).ConnectionString
                        oTmpProd.SetCompanyName = HttpContext.Current.Session("gs_CoName").ToString.Trim
                        oTmpProd.SetProductCode = TimeLockRegLic.gs_ProdCode
                        oTmpProd.DisplayMessagePrompts = False
                        strSQL = ""

                        If oTmpProd.ValidateProductSubscription = False Then
                            RtnEvalMsg = oTmpProd.GetSubscriptionValidationMessage
                            returnValue = False
                        Else
                            ' On success the validation message is still passed back, so callers
                            ' may receive a non-empty RtnEvalMsg even when the result is True.
                            RtnEvalMsg = oTmpProd.GetSubscriptionValidationMessage
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            returnValue = False
            RtnEvalMsg = "An Error Occurred While Validating License Key" & vbCrLf & "Error: " & ex.Message & vbCrLf & "Please Contact Technical Support for Assistance."
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Reads the first Company row into trimmed session values. It returns True only when that row
    ''' exists and has a non-blank CoName.
    ''' </summary>
    Public Function gf_GetCompanyInfo(ByRef RtnStatusMsg As String) As Boolean
        Dim returnValue As Boolean

        Dim rsTmp As IDataReader
        Dim strSQL As String

        returnValue = False
        ' The blank-company message is preset and cleared only on success, so a missing row or a
        ' blank name both return False with this text.
        RtnStatusMsg = "The company name is blank. Please enter your company name in the Company screen."

        strSQL = "SELECT CoName, COAddress, COAddress2, COCity, COState, COZip,CoPhone,CoFax FROM Company;"
        rsTmp = gf_ExecuteReader(strSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
        Try
            If rsTmp.Read = True Then
                If rsTmp("CoName").ToString.Trim = "" Then
                    GoTo gf_GetCompanyInfo_Exit
                Else
                    returnValue = True
                    RtnStatusMsg = ""
                    ' These session values, especially gs_CoName, are read later by the
                    ' registration and licensing calls.
                    HttpContext.Current.Session("gs_CoName") = rsTmp("CoName").ToString.Trim
                    HttpContext.Current.Session("gs_CoAddress") = rsTmp("CoAddress").ToString.Trim
                    HttpContext.Current.Session("gs_CoAddress2") = rsTmp("CoAddress2").ToString.Trim
                    HttpContext.Current.Session("gs_CoCity") = rsTmp("CoCity").ToString.Trim
                    HttpContext.Current.Session("gs_CoState") = rsTmp("CoState").ToString.Trim
                    HttpContext.Current.Session("gs_CoZip") = rsTmp("CoZip").ToString.Trim
                    HttpContext.Current.Session("gs_CoPhone") = rsTmp("CoPhone").ToString.Trim
                    HttpContext.Current.Session("gs_CoFax") = rsTmp("CoFax").ToString.Trim
                End If
            End If
        Catch ex As Exception
            returnValue = False
            RtnStatusMsg = "An error occurred while validating license key" & vbCrLf & "Error: " & ex.Message & vbCrLf & "Please Contact Technical Support for Assistance."
        Finally
            gp_CloseReader(rsTmp)
        End Try
gf_GetCompanyInfo_Exit:
        Return returnValue
    End Function

    ''' <summary>
    ''' Decides between registered, evaluation and expired. A stored registration key that passes
    ''' the library check means registered. Otherwise the encrypted DataMode setting is decrypted as
    ''' the evaluation expiry date. The outcome is recorded in Session("InEvalMode"), which is reset
    ''' to False first.
    ''' </summary>
    Public Function gf_IsRegistered(ByRef RtnEvalMsg As String, _
                                         ByRef RtnStatusMsg As String) As Boolean

        HttpContext.Current.Session("InEvalMode") = False

        Dim returnValue As Boolean
        Dim strEvalDate As String = String.Empty
        Dim strMode As String = String.Empty
        Dim strRegKey As String = String.Empty
        Dim iDaysRemaining
        Dim iEvalDaysRemaining

        ' DataMode comes from the settings file at Session("gs_SettingPath"); the registration key
        ' comes from the database settings.
        strMode = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataMode", HttpContext.Current.Session("gs_SettingPath"))

        strRegKey = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), _
            "WS2017_REGKEY", "", False, "", False)

        If strRegKey <> "" Then
            returnValue = TimeLockRegLic.gf_IsRegKeyOK(strRegKey, HttpContext.Current.Session("gs_CoName"), "WS2017E", "2017V180")
            If returnValue = False Then
                strEvalDate = mdlEncryption.DoDecrypt(strMode)
                If strEvalDate <> "" Then
                    ' An empty or unparsable decrypted date is replaced with yesterday, which
                    ' always fails the window test below and so reports expiry.
                    If Not IsDate(strEvalDate) Then strEvalDate = Today.AddDays(-1).ToShortDateString
                Else
                    strEvalDate = Today.AddDays(-1).ToShortDateString
                End If
                ' Evaluation is allowed only while the expiry date lies strictly after today and
                ' before today plus 16 days, that is 1 to 15 days ahead. An expiry 5 days ahead
                ' gives DateDiff 5 and "Days remaining = 5"; an expiry of today counts as expired.
                If CDate(strEvalDate) > Today And CDate(strEvalDate) < Today.AddDays(16) Then
                    iEvalDaysRemaining = Nothing
                    iEvalDaysRemaining = DateAndTime.DateDiff(DateInterval.Day, Today, CDate(strEvalDate), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    HttpContext.Current.Session("EvalMessage") = "You are currently using an evaluation copy of " + HttpContext.Current.Session("gs_MyProductName") + "."
                    HttpContext.Current.Session("EvalMessage") += "The program will expire on " & strEvalDate
                    HttpContext.Current.Session("EvalMessage") += ". Days remaining = " & iEvalDaysRemaining
                    returnValue = True
                    'these variables are used for eval
                    strRegKey = "EVAL"
                Else

                    RtnEvalMsg = "Your Evaluation period has expired." & vbLf
                    RtnEvalMsg = RtnEvalMsg & "Please call 800-555-0100 to purchase license keys." & vbLf

                    returnValue = False
                    RtnStatusMsg = ""
                End If
            End If
        Else
            ' With no stored key, the same evaluation-window rules apply as for an invalid key
            ' above.
            strEvalDate = mdlEncryption.DoDecrypt(strMode)
            If strEvalDate <> "" Then
                If Not IsDate(strEvalDate) Then strEvalDate = Today.AddDays(-1).ToShortDateString
            Else
                strEvalDate = Today.AddDays(-1).ToShortDateString
            End If
            If CDate(strEvalDate) > Today And CDate(strEvalDate) < Today.AddDays(16) Then
                iDaysRemaining = Nothing
                iDaysRemaining = DateAndTime.DateDiff(DateInterval.Day, Today, CDate(strEvalDate), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                HttpContext.Current.Session("EvalMessage") = "You are currently using an evaluation copy of " + HttpContext.Current.Session("gs_MyProductName") + "."
                HttpContext.Current.Session("EvalMessage") += "The program will expire on " & strEvalDate
                HttpContext.Current.Session("EvalMessage") += ". Days remaining = " & iDaysRemaining
                returnValue = True
                'these variables are used for eval
                strRegKey = "EVAL"
            Else

                RtnEvalMsg = "Your Evaluation period has expired." & vbLf
                RtnEvalMsg = RtnEvalMsg & "Please call 800-555-0100 to purchase license keys." & vbLf

                returnValue = False
                RtnStatusMsg = ""
            End If
        End If

        ' Failure paths also leave strRegKey not equal to "EVAL", so an expired evaluation ends
        ' with InEvalMode False.
        If strRegKey = "EVAL" Then
            HttpContext.Current.Session("InEvalMode") = True
        Else
            HttpContext.Current.Session("InEvalMode") = False
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Copies licence limits into the session. The integer results of the library calls are not
    ''' examined, and the function returns True on both paths. Callers therefore learn the paid-user
    ''' count, edition and AP licence only through the session values written here.
    ''' </summary>
    Public Function gf_LicKeyCheck70(ByRef pCN As OleDbConnection) As Boolean
        Dim tmpVal As Integer
        If HttpContext.Current.Session("InEvalMode") = True Then
            ' Evaluation mode uses fixed values: 2000 paid users and the enterprise edition,
            ' written both into the library's shared fields and into the session.
            TimeLockRegLic.gvi_NumOfPaidUsers = 2000
            TimeLockRegLic.gs_ProdFlavor = "ENT"
            TimeLockRegLic.gs_ProdCode = "WS2017E"
            TimeLockRegLic.gs_ProdName = "BillQuick Web Suite Enterprise"
            TimeLockRegLic.gs_ProdFlavorFullName = "Enterprise"
            HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = TimeLockRegLic.gvi_NumOfPaidUsers
            HttpContext.Current.Session("gs_ProdFlavor") = TimeLockRegLic.gs_ProdFlavor
            HttpContext.Current.Session("ProdCode") = TimeLockRegLic.gs_ProdCode
            HttpContext.Current.Session("gs_ProdName") = TimeLockRegLic.gs_ProdName
            ' In evaluation mode the AP flag is copied from whatever the library currently holds;
            ' no AP check runs on this path.
            HttpContext.Current.Session("gb_HasAPLicense") = TimeLockRegLic.gb_HasAPLicense
            HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise"
        Else
            ' Outside evaluation, the library checks licensing for the company named in the
            ' session with fixed product arguments and fills its shared fields, which are then
            ' copied into the session.
            tmpVal = TimeLockRegLic.gf_CheckLicensing(pCN, _
                         HttpContext.Current.Session("gs_CoName").ToString.Trim, _
                         "WS2017", _
                         "BillQuick Web Suite 2017", _
                         "2017V180", "")
            HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = TimeLockRegLic.gvi_NumOfPaidUsers
            HttpContext.Current.Session("gs_ProdFlavor") = TimeLockRegLic.gs_ProdFlavor
            HttpContext.Current.Session("ProdCode") = TimeLockRegLic.gs_ProdCode
            HttpContext.Current.Session("gs_ProdName") = TimeLockRegLic.gs_ProdName
            HttpContext.Current.Session("gs_ProdFlavorFullName") = TimeLockRegLic.gs_ProdFlavorFullName

            'check for AP module
            tmpVal = TimeLockRegLic.gf_CheckBQAPLicensing(pCN, _
                          HttpContext.Current.Session("gs_CoName").ToString.Trim, _
                          "BQ2017", "BillQuick 2017", "2017V180")
            ' A second library check, for the AP module, sets gb_HasAPLicense, which is stored
            ' separately from the main edition values.
            HttpContext.Current.Session("gb_HasAPLicense") = TimeLockRegLic.gb_HasAPLicense
        End If

        Return True
    End Function

#End Region

End Module
