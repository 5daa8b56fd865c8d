' Keeps the running invoice number and a separate draft invoice number, and supplies helpers for
' messages, filter pop-ups and update checks. The last invoice number is stored in the
' Miscellaneous table as a pattern whose counter sits in curly brackets. gp_GetLastInvNum loads it
' into the session and the shared field, and gp_AddCurlyBrackets converts a plain value into that
' pattern. gf_AutoIncrement steps the bracketed counter and, for invoices, saves it through
' gp_UpdateInvoiceNum. Database work goes through the OleDb connection held in session under
' cnGlobal, and gp_GetUpdates fetches a remote text file through gf_GetWebDoc and compares its
' version with the running assembly.
Imports System.Data.OleDb
Imports System.Data
Imports System.IO
Imports System.Web.HttpContext

Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Drawing.Color
Imports System.Web.UI.DataVisualization.Charting
Imports System.Math

Imports BQVersionInfo
Imports System.Net
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net.Mail
Imports System.Reflection
Imports BQTimeLock
Imports TimeLockRegLic

Partial Public Module mdlGProc

    ''' <summary>
    ''' Module fields are shared by every session and request in the application, so this holds the
    ''' invoice number last loaded or saved by any user; the per-session copy is session LastInvNum.
    ''' </summary>
    Public gs_LastInvNum As String
    ''' <summary>
    ''' Remote text files read by gp_GetUpdates: the first for ordinary patch checks, the second
    ''' when pOptimizeRptViewUpdate is set.
    ''' </summary>
    Public Const gc_PatchUpdateURL As String = "http://updates.example/UserService/WS2017Updates.txt"
    Public Const gc_OptimizedRptViewUpdateURL As String = "http://updates.example/UserService/WS2017OptRptViewUpdates_1.txt"
    ''' <summary>
    ''' Filled by gp_GetUpdates from element 24 of the split update file, whichever URL was read;
    ''' being module-level, it is shared across sessions.
    ''' </summary>
    Public gs_LatestViewFile As String

    ''' <summary>
    ''' Inserts one unread row of type 6 into MessageTable from pFromID to pSubmitToList. Single
    ''' quotes in the three text arguments are doubled so they stay inside the SQL literals.
    ''' </summary>
    Public Sub gf_SendMessage(ByVal ls_Message As String, _
                            ByVal pSubmitToList As String, _
                            ByVal pFromID As String)
        Dim ls_Sql As String = ""
        Dim gs_User As String
        Dim MessageType As Integer = 6
        Dim li_Readed As Integer = 0
        Dim lGuID As System.Guid
        'Get a new GUID for the message ID.

        lGuID = System.Guid.NewGuid()
        ' The GUID string becomes the MessageID and is wrapped in braces below.
        gs_User = lGuID.ToString()

        ls_Sql = "INSERT INTO MessageTable (MessageID,MessageDate,LastUpdated,MessageFrom,MessageTo,MessageAction,MessageReaded,Message)"
        ls_Sql = ls_Sql & " VALUES("


        ' Literal syntax depends on the provider named in session: JET gets {guid {...}} and
        ' #date# delimiters, and any other provider gets quoted strings. Both timestamps are the
        ' current time converted to UTC and formatted by MakeUSDATE.
        Select Case UCase(Current.Session("gs_DataProvider"))
            Case "JET"
                ls_Sql = ls_Sql & " {guid {" & gs_User & "}}, "
                ls_Sql = ls_Sql & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#, "
                ls_Sql = ls_Sql & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#, "
            Case Else
                ls_Sql = ls_Sql & " '{" & gs_User & "}', "
                ls_Sql = ls_Sql & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "', "
                ls_Sql = ls_Sql & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "', "
        End Select

        ls_Sql = ls_Sql & "'" & Replace(pFromID, "'", "''") & "', "                     'Message From.
        ls_Sql = ls_Sql & "'" & Replace(pSubmitToList, "'", "''") & "', "               'Message TO.
        ' MessageType and li_Readed are fixed, so every message is type 6 and starts as not read
        ' (0).
        ls_Sql = ls_Sql & MessageType & ", "                        'Message Type.
        ls_Sql = ls_Sql & li_Readed & ", "                          'SET TO NOT READ YET BY DEFAULT.
        ls_Sql = ls_Sql & "'" & Replace(ls_Message, "'", "''") & "')"                   'Message Text.


        ' The statement runs on the connection stored in session as cnGlobal, so the session must
        ' already hold it.
        gf_ExecuteQuery(CType(Current.Session.Item("cnGlobal"), OleDb.OleDbConnection), ls_Sql)

    End Sub

    ''' <summary>
    ''' Registers a script that opens the filter page for the given name in a 980 by 600 window,
    ''' passing Control_ID in the query string. Matching ignores case, and an unknown name registers
    ''' nothing. Every case uses the same type and key "MyWin", so ASP.NET keeps only the first
    ''' block registered under them on a page. Errors are swallowed.
    ''' </summary>
    Public Sub gp_OpenFilterWindow(ByVal FilterName As String, ByVal Page1 As Page, Optional ByVal Control_ID As String = "")
        Try
            Select Case FilterName.ToUpper
                Case "ACTIVITY"
                    Page1.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript> var Wnd=window.open('../Filters/FilterPageActivity.aspx?Control_ID=" & Control_ID & "','FilterActivity','status=0,top=100,left=100,toolbar=0,height=600,scrollbars=1,resizable=1, width=980');Wnd.focus()</script>")
                Case "EXPENSE"
                    Page1.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript> var Wnd=window.open('../Filters/FilterPageExpense.aspx?Control_ID=" & Control_ID & "','FilterExpense','status=0,top=100,left=100,toolbar=0,height=600,scrollbars=1,resizable=1, width=980');Wnd.focus()</script>")
                Case "CLIENT"
                    Page1.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript> var Wnd=window.open('../Filters/FilterPageClient.aspx?Control_ID=" & Control_ID & "','FilterClient','status=0,top=100,left=100,toolbar=0,height=600,scrollbars=1,resizable=1, width=980');Wnd.focus()</script>")
                Case "EMPLOYEE"
                    Page1.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript> var Wnd=window.open('../Filters/FilterPageEmployee.aspx?Control_ID=" & Control_ID & "','FilterEmployee','status=0,top=100,left=100,toolbar=0,height=600,scrollbars=1,resizable=1, width=980');Wnd.focus()</script>")
                Case "PROJECT"
                    Page1.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript> var Wnd=window.open('../Filters/FilterPageProjectBI.aspx?Control_ID=" & Control_ID & "','FilterProject','status=0,top=100,left=100,toolbar=0,height=600,scrollbars=1,resizable=1, width=980');Wnd.focus()</script>")
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next value of a pattern whose counter is written in curly brackets, e.g.
    ''' "INV-{0042}" gives "INV-{0043}", or "INV-{0041}" when ReducebyOne is set. The DRAFT module
    ''' ignores passedValue and uses a stored counter instead. On Error Resume Next keeps a failing
    ''' call from stopping the function; the parse failure is checked explicitly below.
    ''' </summary>
    Public Function gf_AutoIncrement(ByVal Session As System.Web.SessionState.HttpSessionState, ByVal passedValue As String, ByVal ParamName As String, ByVal ReducebyOne As Boolean, ByVal moduleName As String) As String
        On Error Resume Next

        Dim passLen As Integer
        Dim pX As Integer
        Dim ix As Integer
        Dim y, newNum, ls_Sql As String
        Dim iSInsert As Integer
        Dim sTX As String
        Dim sBX As String
        Dim tempInvNum As String
        Dim sLastInvNum As String

        ' Drafts read LASTDRAFTINVNUM (1000 when empty) and add one. They keep adding one while
        ' TransactionTable already holds that number in angle brackets, e.g. a stored 1000 first
        ' tries "<1001>". The first free number is saved back and returned without brackets.
        If moduleName = "DRAFT" Then
            sLastInvNum = "1000"
            sLastInvNum = gf_GetSettings(CType(Current.Session("cnGlobal"), OleDbConnection), "LASTDRAFTINVNUM")
            If sLastInvNum = "" Then
                sLastInvNum = "1000"
            End If
            ' String plus integer is numeric addition here, so "1000" becomes 1001, not "10001".
            sLastInvNum = sLastInvNum + 1
            While True
                ls_Sql = "SELECT Count(TransactionInvNum) FROM TransactionTable WHERE TransactionInvNum = '<" & sLastInvNum & ">';"
                y = gf_ExecuteQueryScalar(ls_Sql, CType(Current.Session.Item("cnGlobal"), OleDb.OleDbConnection))
                ' The scalar is the row count as text; any value other than empty or "0" means the
                ' number is taken.
                If y <> "" And y <> "0" Then
                    sLastInvNum = sLastInvNum + 1
                Else
                    Exit While
                End If
            End While

            gf_WriteSettings(CType(Current.Session.Item("cnGlobal"), OleDb.OleDbConnection), "LASTDRAFTINVNUM", sLastInvNum)

            gf_AutoIncrement = sLastInvNum

            Return gf_AutoIncrement
        End If


        ' Fallback result: a blank value, a missing "{", or no "}" after it all return the input
        ' unchanged.
        gf_AutoIncrement = passedValue

        If Trim(passedValue) = "" Then
            Return gf_AutoIncrement
        End If
        While True
            'check it the value has the correct forat and has an incremental field
            iSInsert = -1
            ix = -1
            pX = 0

            iSInsert = passedValue.IndexOf("{")
            If iSInsert >= 0 Then
                ' The closing bracket is searched from the opening one, so a "}" before the "{"
                ' does not confuse the parse; only the first bracketed group is stepped.
                ix = passedValue.IndexOf("}", iSInsert)
                If ix > 0 And ix > iSInsert Then

                    tempInvNum = passedValue.Substring(0, iSInsert)
                    newNum = passedValue.Substring(iSInsert + 1, ix - iSInsert - 1)
                    sBX = passedValue.Substring(ix + 1)

                    pX = newNum.Length

                    ' Err is cleared so the check below reflects only CInt; a non-numeric counter
                    ' such as "{AB}" returns the current result unchanged.
                    Err.Clear()
                    If ReducebyOne Then
                        passLen = CInt(newNum) - 1
                    Else
                        passLen = CInt(newNum) + 1
                    End If
                    If Err.Number <> 0 Then Return gf_AutoIncrement

                    newNum = passLen

                    ' Pads with zeros to the old width: "{0099}" plus one gives 100, padded to
                    ' "0100", and decrementing "{0100}" gives "{0099}". A value that outgrows the
                    ' width is not cut, so "{999}" becomes "{1000}".
                    If newNum.Length < pX Then
                        newNum = Strings.Space(pX - newNum.Length) & newNum
                        newNum = newNum.Replace(" ", "0")
                    End If

                    gf_AutoIncrement = tempInvNum & "{" & newNum & "}" & sBX
                    ' sTX is the number as it would print, without brackets, and is the form
                    ' looked up in TransactionTable.
                    sTX = tempInvNum & newNum & sBX

                    'INV is used for invoice number, so need to check before new inv num assign to any invoices
                    'If it is records with using default module 
                    If (moduleName = "INV" Or moduleName = "INV_NEXT") And ReducebyOne = False Then
                        Dim transInvNumber As String = String.Empty
                        transInvNumber = gf_ExecuteQueryScalar("SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum ='" & Replace(sTX, "'", "''") & "';", CType(Current.Session.Item("cnGlobal"), OleDb.OleDbConnection))
                        If transInvNumber <> "" Then
                            passedValue = gf_AutoIncrement
                        Else
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                Else
                    Return gf_AutoIncrement
                End If
            Else
                Return gf_AutoIncrement
            End If
        End While

        ' Only INV saves the result; INV_NEXT returns the same free number and leaves
        ' Miscellaneous and the session unchanged.
        If moduleName = "INV" Then
            gp_UpdateInvoiceNum(Session, moduleName, gf_AutoIncrement)
        End If
    End Function


    ''' <summary>
    ''' Converts a last invoice number without brackets into the bracketed pattern used by
    ''' gf_AutoIncrement and stores it as Miscellaneous.LastInvNum. Blank input gives "{1000}", and
    ''' anything that throws returns Nothing.
    ''' </summary>
    Friend Function gp_AddCurlyBrackets(ByVal Session As System.Web.SessionState.HttpSessionState, ByVal pLastInvNum As String) As String
        'ALLOW MULTIPLE INCREMENTING VALUE WITH CURLY BRACKETS
        Dim oRow As DataRow
        Try
            Dim y As String, z As String
            Dim sText As String, sNum As String
            Dim xLen As Int16, xCharLen As Int16, x As Int16, xPos As Int16
            If Trim(pLastInvNum) = "" Then
                gp_AddCurlyBrackets = "{1000}"
            Else

                y = Trim(pLastInvNum)
                'use distance from the beginning to the first character or number that's not in "space" in the passed last inv no. to determine
                'the invoice no number field
                xLen = 9999
                ' InStr is 1-based and returns 0 when absent, so xLen ends as the position of the
                ' first digit and xCharLen as the position of the first listed sign or letter,
                ' with 9999 meaning none. The ranges cover "!" to "/", capitals, and lower-case
                ' letters with a few following signs; ":" to "@" and "[" to "`" are not included.
                ' Int16 positions overflow on strings longer than 32767 characters, which the
                ' Catch turns into Nothing.
                For x = 0 To 9
                    xPos = InStr(1, y, CStr(x))
                    If xPos < xLen And xPos <> 0 Then xLen = xPos
                Next
                xCharLen = 9999
                For x = 33 To 47
                    xPos = InStr(1, y, Chr(x))
                    If xPos < xCharLen And xPos <> 0 Then xCharLen = xPos
                Next
                For x = 65 To 90
                    xPos = InStr(1, y, Chr(x))
                    If xPos < xCharLen And xPos <> 0 Then xCharLen = xPos
                Next

                For x = 97 To 126
                    xPos = InStr(1, y, Chr(x))
                    If xPos < xCharLen And xPos <> 0 Then xCharLen = xPos
                Next

                ' No digit and no letter or sign: Val gives "{0}". Digits only go to the digit run
                ' below, so "00123" keeps its padding as "{00123}".
                If xCharLen = 9999 And xLen = 9999 Then
                    pLastInvNum = "{" & Val(pLastInvNum) & "}"
                Else
                    Select Case xLen
                        Case 9999
                            ' With no digit at all, a "0" is appended and becomes the counter,
                            ' e.g. "INV" gives "INV{0}". Because xLen is set to the new length,
                            ' sText drops that last character and sNum takes exactly that one
                            ' character.
                            y = y & "0"
                            pLastInvNum = y
                            xLen = Len(y)
                            sText = Left(y, xLen - 1)
                            sNum = Right(y, Len(Trim(pLastInvNum)) - xLen + 1)
                            sNum = Val(sNum)
                            pLastInvNum = sText & "{" & sNum & "}"
                        Case Else
                            ' Text before the first digit is the prefix. The digit run keeps its
                            ' padding and any text after it is kept, e.g. "INV-0042" -> "INV-{0042}"
                            ' and "0042AB" -> "{0042}AB".
                            sText = Left(y, xLen - 1)
                            xPos = xLen
                            Do While xPos <= Len(y) AndAlso Mid(y, xPos, 1) Like "[0-9]"
                                xPos = xPos + 1
                            Loop
                            sNum = Mid(y, xLen, xPos - xLen)
                            pLastInvNum = sText & "{" & sNum & "}" & Mid(y, xPos)
                    End Select
                End If

                pLastInvNum = Trim(pLastInvNum)
                gp_AddCurlyBrackets = pLastInvNum

            End If

            'update last inv num 

            z = String.Empty

            ' The UPDATE has no WHERE clause, so it sets LastInvNum on every row of Miscellaneous.
            ' It also runs for blank input, storing "{1000}".
            Dim sExecuteSql As String = "UPDATE Miscellaneous SET LastInvNum = '" & Replace(gp_AddCurlyBrackets, "'", "''") & "';"

            gf_ExecuteQuery(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), sExecuteSql)

        Catch ex As Exception
            gp_AddCurlyBrackets = Nothing
        Finally
            oRow = Nothing
        End Try

    End Function

    ''' <summary>
    ''' UpdateType PROJ stores InvNum as the last project ID in session and settings. Any other type
    ''' saves it as the last invoice number and then copies it into the shared field and the
    ''' session.
    ''' </summary>
    Public Sub gp_UpdateInvoiceNum(ByVal session As System.Web.SessionState.HttpSessionState,
                                    Optional ByVal UpdateType As String = "INV",
                                    Optional ByVal InvNum As String = "")
        Dim ls_Sql As String = ""


        If UpdateType = "PROJ" Then
            session("LastProjectID") = InvNum
            gf_WriteSettings(CType(session.Item("cnGlobal"), OleDb.OleDbConnection), "LAST_PROJECTID", CStr(session("LastProjectID")))
        Else

            ' Count(VersionNum) counts only rows whose VersionNum is not null; when that count is
            ' nonzero every row is updated, otherwise a new row is inserted.
            ls_Sql = "SELECT Count(VersionNum) FROM Miscellaneous;"
            If CDbl(gf_ExecuteQueryScalar(ls_Sql, CType(session.Item("cnGlobal"), OleDb.OleDbConnection))) <> 0 Then
                ls_Sql = "UPDATE Miscellaneous SET LastInvNum ='" & Replace(InvNum, "'", "''") & "'"
            Else
                ls_Sql = "INSERT INTO Miscellaneous (LastInvNum) VALUES ('" & Replace(InvNum, "'", "''") & "')"
            End If

            gf_ExecuteQuery(CType(session.Item("cnGlobal"), OleDb.OleDbConnection), ls_Sql)

            gs_LastInvNum = InvNum

            session("LastInvNum") = InvNum
        End If

    End Sub  'End Sub gp_UpdateInvoiceNum

    ''' <summary>
    ''' Loads the last invoice number into the shared field and session LastInvNum, and the draft
    ''' counter into session LastDraftInvNum. Only the first Miscellaneous row is read, and only
    ''' when ReadMiscTable is -1, the integer value of True; any other value leaves it blank, so it
    ''' falls back to "1000".
    ''' </summary>
    Public Sub gp_GetLastInvNum(ByVal session As System.Web.SessionState.HttpSessionState,
                                ByVal ReadMiscTable As Integer)
        Dim ls_LastInvNum As String = ""
        Dim ldr_SettingsData As IDataReader = Nothing
        Dim ls_LastDraftInvNum As String
        Dim ls_Sql As String = "SELECT Miscellaneous.LastInvNum FROM Miscellaneous;"

        Try

            ldr_SettingsData = gf_ExecuteReader(ls_Sql, CType(session.Item("cnGlobal"), OleDb.OleDbConnection))

            If ldr_SettingsData.Read Then
                If ReadMiscTable = -1 Then
                    ls_LastInvNum = ldr_SettingsData("LastInvNum") & ""
                End If
            Else
                ' This assignment is replaced below by the final value; an empty table ends with
                ' "{1000}" through the blank check.
                gs_LastInvNum = "1000"
            End If

        Catch ex As Exception
            ' A read failure is logged and the method goes on with the default.
            gp_LogExceptionHandler(ex)
        Finally

            gp_CloseReader(ldr_SettingsData)

        End Try

        If Trim(ls_LastInvNum) = "" Then
            ls_LastInvNum = "1000"
        End If

        ' A value with no "}", or one only at the first character, is converted, e.g. a stored
        ' "1000" becomes "{1000}". gp_AddCurlyBrackets also writes the converted form back to
        ' Miscellaneous.
        If ls_LastInvNum.IndexOf("}") <= 0 Then
            ls_LastInvNum = gp_AddCurlyBrackets(session, ls_LastInvNum)
        End If

        gs_LastInvNum = ls_LastInvNum

        session("LastInvNum") = ls_LastInvNum

        ls_LastDraftInvNum = "1000"

        ' The draft number read with "1000" as the third argument is written straight back under
        ' the same key, then cached in session.
        ls_LastDraftInvNum = gf_GetSettings(CType(session.Item("cnGlobal"), OleDb.OleDbConnection), "GENERAL_LASTDRAFTINVNUM", "1000")

        gf_WriteSettings(CType(session.Item("cnGlobal"), OleDb.OleDbConnection), "GENERAL_LASTDRAFTINVNUM", ls_LastDraftInvNum)
        session("LastDraftInvNum") = ls_LastDraftInvNum

    End Sub

    ''' <summary>
    ''' Probes a public site with a 500 ms timeout and returns true only for an HTTP 200 reply; a
    ''' timeout, an HTTP error or any other exception gives false.
    ''' </summary>
    Public Function fp_IsInternetConnectionAvailable() As Boolean

        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse
        Try
            request = DirectCast(System.Net.WebRequest.Create("http://www.google.com"), System.Net.HttpWebRequest)
            request.Timeout = 500
            response = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)

            request.Abort()

            If response.StatusCode = System.Net.HttpStatusCode.OK Then
                Return True
            Else
                Return False
            End If
        Catch webEx As System.Net.WebException
            Return False
        Catch ex As Exception
            Return False
        Finally
            request = Nothing
            response = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Downloads the update descriptor and, when its version is newer than the running assembly,
    ''' can build an HTML notice with download and log links. With pOptimizeRptViewUpdate it only
    ''' refreshes gs_LatestViewFile and returns Nothing. Any failure, including a short file or a
    ''' non-numeric version, yields an empty string.
    ''' </summary>
    Public Function gp_GetUpdates(Optional ByVal MessageOnly As Boolean = False, Optional ByVal pOptimizeRptViewUpdate As Boolean = False) As String
        Try
            Dim RetString As String
            Dim xl() As String
            Dim sVmajor, sVminor, sVbuild As String
            Dim sMajor, sMinor, sBuild As String
            Dim sPatchURL, sPatchlog As String
            Dim sUpdateMessage As String
            Dim sPatcher, sUpdateRdyFlg As String
            Dim sFileSize, sInfoLink, sUpdateDetails As String
            Dim sNewVersion, sCurrentVersion As String

            sUpdateMessage = ""
            RetString = ""
            Dim sURL As String = ""

            Dim sSelFileTooltip As String

            Dim gb_ReloadString As Boolean = False

            If Not pOptimizeRptViewUpdate Then
                RetString = gf_GetWebDoc(mdlGProc.gc_PatchUpdateURL)
            Else
                RetString = gf_GetWebDoc(mdlGProc.gc_OptimizedRptViewUpdateURL)
            End If

            If RetString = "" Then
                Return String.Empty
            End If
LL1:
            ' Line feeds are removed and the text is split on carriage returns, so CRLF and CR
            ' endings give the same elements.
            RetString = RetString.Replace(Chr(10), "")
            sVmajor = String.Empty : sVminor = String.Empty : sVbuild = String.Empty : sPatchURL = String.Empty : sUpdateRdyFlg = String.Empty
            sPatcher = String.Empty : sSelFileTooltip = String.Empty : sURL = String.Empty : sPatchlog = String.Empty : sFileSize = String.Empty
            sInfoLink = String.Empty : sUpdateDetails = String.Empty : sMajor = String.Empty : sMinor = String.Empty : sBuild = String.Empty

            xl = RetString.Split(Chr(13))
            ' Values sit on odd elements 1 to 23, and element 24 holds the view file. This check
            ' only rules out a single line, so a file with fewer than 25 lines throws and the
            ' outer Catch returns empty.
            If UBound(xl) > 0 Then
                sVmajor = xl(1)
                sVminor = xl(3)
                sVbuild = xl(5)

                sPatchURL = xl(7)
                sUpdateRdyFlg = xl(9)
                sPatcher = xl(11)

                sSelFileTooltip = xl(13)

                sURL = xl(15)
                sPatchlog = xl(17)

                sFileSize = xl(19)
                sInfoLink = xl(21)
                sUpdateDetails = xl(23)

                gs_LatestViewFile = xl(24)

            End If

            If pOptimizeRptViewUpdate Then Exit Function

            Dim sAsseblyVer As String
            Try

                sAsseblyVer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion

                If sAsseblyVer Is Nothing = True Or sAsseblyVer = "" Or sAsseblyVer = "0.0.0.0" Then
                    Dim sVer() As String
                    sAsseblyVer = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "AppVer", CType(HttpContext.Current.Session("gs_SettingPath"), String))
                    sVer = sAsseblyVer.Split(".")
                    If sVer.Length > 0 Then
                        sMajor = sVer(0)
                        sMinor = sVer(1)
                        sBuild = sVer(2)
                    Else
                        Return ""
                    End If

                Else
                    sMajor = CType(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart, String)
                    sMinor = CType(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart, String)
                    sBuild = CType(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart, String)
                End If


            Catch ex As Exception
                Return String.Empty
            End Try


            ' Major, then minor, then build are compared in order. So 5.2.301 over 5.2.300
            ' qualifies, and so does 6.0.100 over 5.2.300.
            If CInt(sVmajor) > CInt(sMajor) OrElse (CInt(sVmajor) = CInt(sMajor) AndAlso (CInt(sVminor) > CInt(sMinor) OrElse (CInt(sVminor) = CInt(sMinor) AndAlso CInt(sVbuild) > CInt(sBuild)))) Then

                ' A flag of "1" suppresses the notice; otherwise the HTML notice is returned only
                ' when MessageOnly is set.
                If sUpdateRdyFlg <> "1" Then
                    RetString = ""
                    If MessageOnly Then
                        sNewVersion = sVmajor & "." & sVminor & "." & sVbuild
                        sCurrentVersion = sMajor & "." & sMinor & "." & sBuild
                        sUpdateMessage = "Free update is available for " + HttpContext.Current.Session("gs_MyProductName") + ". You can <b>"
                        ' Links pass through lf_HrefAttr, so a value that is not an absolute http
                        ' or https URL gives an empty href.
                        sUpdateMessage = sUpdateMessage + "<a href=""" & lf_HrefAttr(sPatchURL) & """ target=""new"">click here to download</a> </b>this update"

                        sUpdateMessage = sUpdateMessage & "<b>(<a href=""" & lf_HrefAttr(sPatchlog) & """  target=""new"">View log file</a>)</b>.<BR>"

                        sUpdateMessage = sUpdateMessage & "<b>Important:</b> Downloaded patch must only be installed on the <b>web server</b>.<BR>"

                        Return sUpdateMessage
                    Else
                        Return String.Empty

                    End If

                Else
                    Return ""


                End If

            Else

                If gb_ReloadString = True Then
                    RetString = gf_GetWebDoc(gc_PatchUpdateURL)
                    gb_ReloadString = False
                    GoTo LL1
                End If


            End If

            ' When no newer version exists, MessageOnly callers get an empty string and other
            ' callers get a latest-version sentence.
            If Not MessageOnly Then
                sUpdateMessage = "You are using the latest version of " + HttpContext.Current.Session("gs_MyProductName") + "."
            End If


            Return sUpdateMessage

        Catch ex As Exception

            Return String.Empty

        End Try

    End Function

    ''' <summary>
    ''' Accepts only an absolute http or https URL and returns it HTML-attribute-encoded for use
    ''' inside a quoted href. Anything else, including Nothing, gives an empty string.
    ''' </summary>
    Private Function lf_HrefAttr(ByVal pUrl As String) As String
        Dim lUri As System.Uri = Nothing
        Dim ls_Url As String = Trim(pUrl & "")
        If System.Uri.TryCreate(ls_Url, System.UriKind.Absolute, lUri) AndAlso _
           (lUri.Scheme = System.Uri.UriSchemeHttp OrElse lUri.Scheme = System.Uri.UriSchemeHttps) Then
            Return HttpUtility.HtmlAttributeEncode(ls_Url)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fetches the URL with GET and a 3 second timeout and returns the body decoded as UTF-8. An
    ''' empty URL or any failure returns an empty string. A proxy with credentials is used when
    ''' UseProxy is set, with Domain included only when it is not empty.
    ''' </summary>
    Public Function gf_GetWebDoc(ByVal URL As String, Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "", Optional ByVal ProxyPort As Integer = 0, Optional ByVal UserName As String = "", Optional ByVal PassWord As String = "", Optional ByVal Domain As String = "", Optional ByVal ShowProgress As Boolean = False) As String

        If URL = "" Then Return ""

        Dim myHttpWebRequest As WebRequest
        Dim resp As WebResponse = Nothing
        Try
            Dim totalText As String = String.Empty
            Dim buffer(999) As Byte

            myHttpWebRequest = WebRequest.Create(URL)

            If UseProxy Then
                Dim myProxy As New WebProxy(ProxyAddress, ProxyPort)
                If Not Domain = "" Then
                    myProxy.Credentials = New NetworkCredential(UserName, PassWord, Domain)
                Else
                    myProxy.Credentials = New NetworkCredential(UserName, PassWord)
                End If
                myHttpWebRequest.Proxy = myProxy
            End If

            myHttpWebRequest.Method = "GET"
            myHttpWebRequest.Timeout = 3000

            resp = myHttpWebRequest.GetResponse()

            If ShowProgress Then

            Else

                Dim reader As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                totalText = reader.ReadToEnd()
                reader.Close()

            End If

            Return totalText
        Catch ex As Exception
            Return ""
        Finally
            ' The response is closed in Finally, so it is released on both success and failure.
            If resp IsNot Nothing Then resp.Close()
            myHttpWebRequest = Nothing
        End Try

    End Function

End Module
