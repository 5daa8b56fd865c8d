' Shared helpers exposed to callers as static methods, with the class also registered as an
' ASP.NET HTTP module. Most public members forward to module-level gf_, gp_ and fp_ routines,
' passing through the caller's SqlConnection. Only a few do their own work: loading a query into a
' DataTable, normalizing pipe-delimited security strings, reducing RTF to plain text, reading INI
' values through kernel32, and testing link prefixes. Errors go through gp_LogExceptionHandler,
' which forwards to the mdlGlobal logger. NewCoreDataFileCleanUp is the one place where the order
' of calls matters, since it runs a fixed series of database setup steps.
Imports System.Data.SqlClient
Imports System.Web 
Imports System.Web.Configuration 
Imports System.Runtime.InteropServices
Imports System.IO


Public Class clsGlobalProc
    Implements IHttpModule


    Public Shared maxNumberOfRecords As String
    ''' <summary>
    ''' Declared WithEvents so that assigning the application in Init attaches OnLogRequest to its
    ''' LogRequest event.
    ''' </summary>
    Private WithEvents _context As HttpApplication

    ''' <summary>
    ''' Declares the ANSI entry point, so strings are marshalled as single-byte text. The routine
    ''' writes its result into the caller-supplied lpReturnedString buffer, up to nSize characters.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As _
        String, ByVal lpKeyName As String, ByVal lpDefault As String, _
            ByVal lpReturnedString As String, ByVal nSize As Integer, _
           ByVal lpFileName As String) As Integer

    Public Sub Dispose() Implements IHttpModule.Dispose

        ' Nothing to dispose; 

    End Sub

    Public Sub Init(ByVal context As HttpApplication) _
     Implements IHttpModule.Init

        ' This assignment is what hooks up the Handles clause on OnLogRequest. No events are wired
        ' up before Init runs.
        _context = context
    End Sub

    Public Sub OnLogRequest(ByVal source As [Object], ByVal e As EventArgs) _
                                                                Handles _context.LogRequest
    End Sub

    ''' <summary>
    ''' Returns Nothing both on a failed fill and when pSQL is empty, so callers must test for
    ''' Nothing rather than for zero rows. It does not close pConn. Fill opens a closed connection
    ''' itself and closes it again afterwards.
    ''' </summary>
    Public Shared Function gf_GetDataTableSQL(pSQL As String, pConn As SqlClient.SqlConnection) As DataTable


        Dim vData As DataTable = Nothing
        Dim msda As SqlClient.SqlDataAdapter = Nothing
        If pSQL <> "" Then


            Try
                msda = New SqlClient.SqlDataAdapter(pSQL, pConn)
                ' If Fill throws, the exception is logged and the function returns Nothing
                ' rather than an empty or partly filled table.
                vData = New DataTable

                ' BeginLoadData turns off notifications, index upkeep and constraint checks while
                ' rows are loaded. EndLoadData turns them back on and checks the constraints.
                vData.BeginLoadData()
                msda.Fill(vData)
                vData.EndLoadData()


            Catch ex As Exception

                gp_LogExceptionHandler(ex, , pSQL)
                vData = Nothing

            Finally
                If Not msda Is Nothing Then
                    ' The adapter is disposed whether or not the fill succeeded. The connection
                    ' stays owned by the caller.
                    msda.Dispose()
                End If
            End Try

        Else
            ' No Sql Passed to gf_GetDataTableSQL
            gp_LogExceptionHandler(Nothing, False, "GetDataTableSQL - pSQL Argument has no value")
        End If

        Return vData

    End Function

    Public Shared Function CheckIsSecurityOn(objConn As SqlConnection) As Boolean
        Return isSecurityOn(objConn)
    End Function

    ''' <summary>
    ''' Reads the settings for module 8 and returns them normalized. The same normalization is
    ''' repeated in the three getters below.
    ''' </summary>
    Public Shared Function getTimeEntrySecurity(UserID As String, objConn As SqlConnection) As String
        Dim sSecurity As String = String.Empty
        gf_getSecuritySettings(8, UserID, sSecurity, "", objConn, True)
        ' A trailing pipe is ensured so that an empty last field also appears as "||" and gets
        ' filled below.
        If Not sSecurity.EndsWith("|") Then sSecurity &= "|"
        ' Empty fields default to 1. One Replace pass fills only every other empty field in a run:
        ' "|||" becomes "|1||" after the first pass and "|1|1|" after the second.
        sSecurity = sSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        ' Only when the string starts with a pipe are both the first and last characters removed.
        ' For example, "|0||" becomes "|0|1|" and then "0|1". A string with no leading pipe keeps
        ' its trailing pipe.
        If Left(sSecurity, 1) = "|" Then
            sSecurity = Mid(sSecurity, 2, sSecurity.Length - 2)
        End If

        Return sSecurity
    End Function

    Public Shared Function getSecuritySettings(UserID As String, moduleID As String, objConn As SqlConnection) As String
        Dim sSecurity As String = String.Empty
        ' Same normalization as getTimeEntrySecurity, but for whichever module the caller names.
        gf_getSecuritySettings(moduleID, UserID, sSecurity, "", objConn, True)
        If Not sSecurity.EndsWith("|") Then sSecurity &= "|"
        sSecurity = sSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(sSecurity, 1) = "|" Then
            sSecurity = Mid(sSecurity, 2, sSecurity.Length - 2)
        End If

        Return sSecurity
    End Function

    Public Shared Function getExpenseLogSecurity(UserID As String, objConn As SqlConnection) As String
        Dim sSecurity As String = String.Empty
        gf_getSecuritySettings(10, UserID, sSecurity, "", objConn, True)
        If Not sSecurity.EndsWith("|") Then sSecurity &= "|"
        sSecurity = sSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(sSecurity, 1) = "|" Then
            sSecurity = Mid(sSecurity, 2, sSecurity.Length - 2)
        End If

        Return sSecurity
    End Function


    Public Shared Function getMainSecurity(UserID As String, objConn As SqlConnection) As String
        Dim sSecurity As String = String.Empty
        ' Module 0 is read with the last argument set to False, unlike the module-specific
        ' getters, which pass True.
        gf_getSecuritySettings(0, UserID, sSecurity, "", objConn, False)
        If Not sSecurity.EndsWith("|") Then sSecurity &= "|"
        sSecurity = sSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(sSecurity, 1) = "|" Then
            sSecurity = Mid(sSecurity, 2, sSecurity.Length - 2)
        End If

        Return sSecurity
    End Function

    ''' <summary>
    ''' Every field is set to 1 for modules 8 and 10, with a trailing pipe. Any other moduleID
    ''' leaves sSecurity unassigned, so the function returns Nothing.
    ''' </summary>
    Public Shared Function getDefaultSecuritySettings(moduleID As Integer) As String
        Dim sSecurity As String
        Select Case moduleID
            Case 8
                ' Time entry
                sSecurity = "1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|"
            Case 10
                ' Expense log
                sSecurity = "1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|"
        End Select
        Return sSecurity
    End Function


    ''' <summary>
    ''' The 255-character NUL-filled buffer is the space the API writes into. A missing section or
    ''' key gets the empty default, and the result is passed through MyTrim before it is returned.
    ''' </summary>
    Public Shared Function ff_GetSettings(ByVal AppName As String, ByVal KeyName As String, ByVal filename As String) As String

        ' Create a string to hold the return value of INI file.
        '     
        Dim AppSettings As New String(Chr(0), 255)
        Dim rtn As Integer

        ' Call the Windows API.
        '    
        rtn = GetPrivateProfileString(AppName, KeyName, "", AppSettings, _
                  Len(AppSettings), filename)
        ff_GetSettings = MyTrim(AppSettings)

    End Function

    Public Shared Function BQDecrypt(StringPassed As String) As String
        Return DoDecrypt(StringPassed)
    End Function

    Public Shared Function IsWebUser(ByRef UID As String, ProdCode As String, ByRef RtnStatusMsg As String, cnGlobal As SqlConnection) As Boolean


        Return gf_IsWebUser(UID, ProdCode, RtnStatusMsg, cnGlobal)

    End Function

    Public Shared Function IsValidBQPassword(UID As String, PWD As String, _
                            ByRef RtnStatusMsg As String, cnGlobal As SqlConnection) As Boolean

        Return gf_IsValidBQPassword(UID, PWD, RtnStatusMsg, cnGlobal)
    End Function

    Public Shared Function GetAttachementFilePath(pLinkedFileID As String, cnGlobal As SqlConnection) As String

        Return gf_GetAttachementFilePath(pLinkedFileID, cnGlobal)

    End Function

    Public Shared Function ExecuteQuery(pString As String, Optional ByVal pCN As SqlClient.SqlConnection = Nothing) As Integer

        Return gf_ExecuteQuery(pString, pCN, True, False)

    End Function

    Public Shared Function ExecuteQueryScalar(pString As String, Optional ByVal pCN As SqlConnection = Nothing) As String

        Return gf_ExecuteQueryScalar(pString, pCN, True)

    End Function

    ''' <summary>
    ''' pCN is passed ByRef, so any connection the helper assigns to it reaches the caller.
    ''' </summary>
    Public Shared Function GetDataTable(pString As String, Optional ByRef pCN As SqlClient.SqlConnection = Nothing) As DataTable

        Return gf_GetDataTable(pString, pCN)

    End Function

    Public Shared Function UpdateTEELFromLinkedFiles(psLinkedID As String, psEntryType As String, cnGlobal As SqlClient.SqlConnection) As Boolean

        Return gf_UpdateTEELFromLinkedFiles(psLinkedID, psEntryType, cnGlobal)

    End Function

    Public Shared Function GetSettings(ByVal sParamName As String, ByVal sDefaultValue As String, cnGlobal As SqlClient.SqlConnection) As String

        Return gf_GetSettings(sParamName, sDefaultValue, cnGlobal)


    End Function

    ''' <summary>
    ''' Keeps only the characters at brace depth 1, so text in nested groups is dropped. Control
    ''' words are removed, \par becomes a carriage return, and \'hh becomes the character with that
    ''' hex code.
    ''' </summary>
    Public Shared Function CRTF2Text(ByVal sRTF As String) As String

        Dim chrCurrent As String
        Dim i As Integer
        Dim strTmp As String
        Dim iLen As Integer
        Dim sngBraceBalance As Short

        'if sRTF length is zero then return the same string
        If sRTF = "" Then
            ' An empty input is returned as an empty string rather than being scanned.
            CRTF2Text = ""
            Exit Function
        End If

        'manipulate the rtf string to get the plain text
        strTmp = String.Empty
        Dim sText As String = String.Empty
        iLen = sRTF.Length
        For i = 1 To iLen
            ' Mid is 1-based, matching the loop from 1 to iLen.
            chrCurrent = Mid(sRTF, i, 1)
            Select Case chrCurrent
                Case "}"
                    sngBraceBalance = sngBraceBalance - 1
                Case "{"
                    sngBraceBalance = sngBraceBalance + 1
                Case Else
                    If sngBraceBalance = 1 Then
                        ' Raw CR and LF characters in the RTF are formatting, not text, so they
                        ' start out excluded.
                        Dim bIsChar As Boolean = (Not chrCurrent Like "[" & vbCrLf & "]")
                        If chrCurrent = "\" Then
                            ' \par followed by a backslash, space or CR is turned into a line
                            ' break. The index is moved past the word and its delimiter.
                            If Mid(sRTF, i, 5) Like "\par[\ " & vbCr & "]" Then
                                chrCurrent = vbCr
                                i = i + 3
                                If Mid(sRTF, i, 1) <> "\" Then  'taking care of this case \par \par3\tab
                                    i = i + 1
                                End If

                            ElseIf Mid(sRTF, i, 2) Like "\'" Then
                                chrCurrent = Mid(sRTF, i + 2, 2)
                                ' The two hex digits after \' are parsed as base 16. For example,
                                ' \'e9 gives 233, which is é. Adding 3 to i means the loop's Next
                                ' lands just after the digits.
                                chrCurrent = Convert.ToChar(Convert.ToInt32(chrCurrent, 16))
                                i = i + 3
                            Else
                                i = i + 1
                                chrCurrent = Mid(sRTF, i, 1)
                                ' An escaped backslash or brace is kept as a literal character.
                                bIsChar = chrCurrent Like "[\{}]"
                                If Not bIsChar Then
                                    ' Any other control word is skipped up to a backslash, brace,
                                    ' space or CR. A space or CR delimiter is consumed along with
                                    ' the word.
                                    Do Until i = iLen Or chrCurrent Like "[\{} " & vbCr & "]"
                                        i = i + 1
                                        chrCurrent = Mid(sRTF, i, 1)
                                    Loop
                                End If
                            End If
                        End If
                        If bIsChar Then
                            sText = sText & chrCurrent
                        ElseIf chrCurrent Like "[\{}]" Then
                            ' Stepping back one lets the next iteration handle the backslash or
                            ' brace that ended the control word, so a following group or control
                            ' word is not missed.
                            i = i - 1
                        End If
                    End If
            End Select
        Next
        If sText = "" Then
            ' If no text is found at depth 1, the input is returned unchanged. This allows plain
            ' text that is not RTF to pass through.
            CRTF2Text = sRTF
        Else
            CRTF2Text = sText.Trim
        End If

    End Function

    Public Shared Function gf_ConvertUSNumToGlobalDecimal(ByVal pUSNumberValue As String) As String

        Return ConvertUSNumToGlobalDecimal(pUSNumberValue)
    End Function

    Public Shared Function gf_GetSecurityElement(ByVal sSecurity As String, sBitIndex As Integer, Optional iSecurityMaxLength As Integer = 100) As Boolean

        Return GetSecurityElement(sSecurity, sBitIndex, iSecurityMaxLength)

    End Function

    Public Shared Function gf_IsWebLink(pLink As String) As Boolean

        If pLink.StartsWith("http://") Or pLink.StartsWith("https://") Or pLink.StartsWith("ftp://") Or pLink.StartsWith("sftp://") Or pLink.StartsWith("smb://") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' No return type is declared, so this returns Object, holding whatever IsLinkedToPaidAP
    ''' returns. The msg and t outputs are discarded.
    ''' </summary>
    Public Shared Function IsLinkedToAP(ConnStr As String, id As String)
        Dim msg As String = "", t As String = ""
        ' ConnStr must not contain its own Provider entry, because the SQLOLEDB provider is
        ' prepended here.
        Dim conn As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & ConnStr)
        Try
            conn.Open()

            ' The log folder is named after the database the connection opened, so it can only be
            ' built after Open.
            Dim bqa As BQAccounting2017.BQAccounting.BQAccounting = New BQAccounting2017.BQAccounting.BQAccounting("SQL", conn, "C:\BillQuickData\AppLog\" & conn.Database)
            bqa.Connection = conn
            bqa.DataProvider = "SQL"
            Return bqa.IsLinkedToPaidAP(id, msg, t)
        Finally
            ' The connection is disposed even when the return inside Try runs, or when the
            ' accounting call throws.
            conn.Dispose()
        End Try
    End Function


    Public Shared Function gf_getEmployeeAttributes(ByVal pEmpId As String, objConn As SqlConnection) As String

        ' Returns submit to and the expense/time auto approve flags
        Return gf_ExecuteQueryScalar("SELECT CONVERT(nvarchar(2),SubmitTo) + '|' + CONVERT(nvarchar(2),AutoApproveExpense) + '|' + CONVERT(nvarchar(2),AutoApproveTime) FROM Employee WHERE EmployeeID='" & Replace(pEmpId, "'", "''") & "';", objConn, True)

    End Function

    Public Shared Function CreateSQLDatabase(Version As String, ServerName As String, UserName As String, Password As String, DataFile As String, ErrMessage As String) As Integer

        ' OLAP Connectins
        Dim olapDsn As String = "", olapServername As String = "0"
        ' The OLAP DSN is empty and the server is fixed at "0". ErrMessage is passed ByVal, so the
        ' caller's variable is not changed by this call.
        Return gf_CreateSQLDatabase(Version, ServerName, UserName, Password, DataFile, ErrMessage, olapDsn, olapServername, 0, 0)


    End Function

    Public Shared Sub NewCoreDataFileCleanUp(cnGlobal As SqlConnection, TemplateDBPath As String, BQViewsPath As String)

        ' The steps run in this order. The first exception stops the rest, is logged and is
        ' passed to the caller, and earlier steps stay applied.
        Try
            ' These paths are stored in shared module state before any step runs, and they stay
            ' set after the call.
            gs_TemplateDB = TemplateDBPath
            gs_BQViews = BQViewsPath

            gf_ResetTransactionTableBRIDToNULL(cnGlobal)

            gp_Update_LinkedFilesLinkedRecordID(cnGlobal)

            gf_CreateSQLAccounts(cnGlobal)

            fp_importActivityCodes(cnGlobal)

            fp_ImportCurrencyMultipliers(cnGlobal)

            fp_ImportChartOfAccounts(cnGlobal)
            fp_ImportAccountListing(cnGlobal)
            fp_ImportAccountMapping(cnGlobal)

            gp_ImportReportList(cnGlobal)
            fp_ImportEmpSecurityTemplate(cnGlobal)

            fp_ImportTransactionType(cnGlobal)

            fp_UpdatedCurrencySymbols(cnGlobal)

            gp_InsertSecurity("SUPERVISOR", cnGlobal, "S")

            gp_OptimizeViews(cnGlobal)

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
            ' Throw without an argument rethrows the same exception with its original stack trace,
            ' after it has been logged.
            Throw
        End Try


    End Sub

    Public Shared Sub gp_LogExceptionHandler(ex As Exception, Optional pIgnoreExceptionLog As Boolean = False, Optional pLogInfo As String = "")

        mdlGlobal.gp_LogExceptionHandler(ex, pIgnoreExceptionLog, pLogInfo)

    End Sub

    ''' <summary>The error log under the name the service calls: hands on to gp_LogExceptionHandler.</summary>
    Public Shared Sub LogError(ex As Exception, Optional pIgnoreExceptionLog As Boolean = False, Optional pLogInfo As String = "")
        mdlGlobal.gp_LogExceptionHandler(ex, pIgnoreExceptionLog, pLogInfo)
    End Sub
    Public Shared Function CleanString(strTobeCleaned As String) As String

        Return gf_CleanString(strTobeCleaned)
    End Function

    ''' <summary>
    ''' Defaults to level "S" when no level is given, which is the same level NewCoreDataFileCleanUp
    ''' uses for SUPERVISOR.
    ''' </summary>
    Public Shared Sub InsertSecurity(EmpID As String, Optional cnWS As SqlConnection = Nothing, Optional pLevel As String = "S")
        gp_InsertSecurity(EmpID, cnWS, pLevel)

    End Sub

    Public Shared Sub LoadSecurityTemplate(cnWS As SqlConnection, EmpID As String, strEmpUserType As String)

        fp_LoadSecurityTemplate(cnWS, EmpID, strEmpUserType)

    End Sub

    ''' <summary>
    ''' Forwards every argument unchanged. pIsLoginID and pEmpId keep their defaults when the caller
    ''' leaves them out.
    ''' </summary>
    Public Shared Function ValidateID(TableName As String, FieldName As String, FieldLength As Short, pValue As String,
        pConn As SqlClient.SqlConnection, Optional pIsLoginID As Boolean = False, Optional pEmpId As String = "") As String

        Return gf_ValidateID(TableName, FieldName, FieldLength, pValue, pConn, pIsLoginID, pEmpId)

    End Function

    Public Shared Function AppendSQLInsertString(pValue As String, Optional pDataType As String = "String") As String

        Return gf_AppendSQLInsertString(pValue, pDataType)
    End Function

    Public Shared Function AppendSQLUpdateString(pFieldName As String, pValue As String, Optional pDataType As String = "String") As String

        Return gf_AppendSQLUpdateString(pFieldName, pValue, pDataType)

    End Function

    Public Shared Sub UpdateGroupTables(pcnGlobal As SqlClient.SqlConnection, pID As String, pGroupTable As String, Optional pType As String = "")
        gp_UpdateGroupTables(pcnGlobal, pID, pGroupTable, pType)
    End Sub

    Public Shared Function AddWebUser(pcnGlobal As SqlClient.SqlConnection, ByRef msg As String,
          EmpID As String, pstrProdCode As String, pNumOfPaidWebUsers As Integer) As Boolean

        Return gf_AddWebUser(pcnGlobal, msg, EmpID, pstrProdCode, pNumOfPaidWebUsers)

    End Function

    ''' <summary>
    ''' Each listed year maps to a version number one higher than the year before it. Any
    ''' unrecognized value gets the same result as the newest listed year.
    ''' </summary>
    Public Shared Function getWSVersionNum(strAppVersionYear As String) As String
        Dim versNum As String = ""

        If strAppVersionYear.Equals("2011") Then
            versNum = "12.00"
        ElseIf strAppVersionYear.Equals("2012") Then
            versNum = "13.00"
        ElseIf strAppVersionYear.Equals("2013") Then
            versNum = "14.00"
        ElseIf strAppVersionYear.Equals("2014") Then
            versNum = "15.00"
        ElseIf strAppVersionYear.Equals("2015") Then
            versNum = "16.00"
        ElseIf strAppVersionYear.Equals("2016") Then
            versNum = "17.00"
        ElseIf strAppVersionYear.Equals("2017") Then
            versNum = "18.00"
        Else
            versNum = "18.00"
        End If
        Return versNum
    End Function

End Class
