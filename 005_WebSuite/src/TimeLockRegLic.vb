' Checks product licensing for a web application by calling native time-lock and license DLL
' routines, and reads and writes INI-style settings through the Win32 profile functions. The
' licensing functions read stored keys and user counts from the BQLicense table. They test
' candidate product codes and user counts against the native validator until one is accepted. The
' accepted product code, flavor, name and user count go into the module's public fields and are
' also copied into the current ASP.NET session. gf_ValidateLicenseKey reads gs_ProdAppendChars
' rather than taking its own value, so gf_CheckLicensing or gf_CheckBQAPLicensing must run first
' in the process.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Math

Public Module TimeLockRegLic
    
    ''' <summary>
    ''' Native time-lock check, wrapped by gf_CheckTimeLock; the native argument order puts the
    ''' append characters before the application name.
    ''' </summary>
    Private Declare Function CheckTimeLockInternal Lib "BQTimeLock2017x64.dll" (ByVal strCoName As String, ByVal strProdCode As String, ByVal strAppendChars As String, ByVal strAppName As String, ByVal lpszHelpFilePathName As String, ByVal lnHelpMapID As Integer, ByVal nFromUserManag As Integer) As Integer
    ''' <summary>
    ''' Native validators return 0 for an accepted key; every caller in this module treats any other
    ''' value as a rejection.
    ''' </summary>
    Public Declare Function IsRegKeyOK Lib "BQTimeLock2017x64.dll" (ByVal strRegKey As String, ByVal strCoName As String, ByVal strProdCode As String, ByVal strAppendChars As String) As Integer
    Public Declare Function IsLicKeyOk Lib "BQTimeLock2017x64.dll" (ByVal strLicKey As String, ByVal strNUsers As String, ByVal strCoName As String, ByVal strProdCode As String, ByVal strAppendChars As String) As Integer
    Public Declare Function gf_WriteRegKey Lib "BQTimeLock2017x64.dll" (ByVal strRegKey As String, ByVal strAppCode As String, ByVal strAppendChars As String) As Integer
    Public Declare Function RegisterEval Lib "BQTimeLock2017x64.dll" (ByVal strEvalKey As String, ByVal strAppCode As String, ByVal strAppChars As String) As Integer
    ''' <summary>
    ''' Native connection-string lookup; it is not called by the code shown here.
    ''' </summary>
    Public Declare Function GetDBConnectString Lib "BQConnection2017x64.dll" (ByVal strAppTitle As String, ByVal strAppPath As String, ByVal strConnectionString As String, ByVal strDBFilePath As String, ByVal strErrMsg As String, ByVal strRegKeySearched As String) As Integer

    ''' <summary>
    ''' Native database creation helpers; the optional arguments default to 1 and 0 when callers
    ''' leave them out.
    ''' </summary>
    Public Declare Function gf_CreateSQLDatabase Lib "BQNewDB2017x64.dll" (ByVal Version As String, ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByVal DataFile As String, ByVal ErrMessage As String, ByVal strDefPath As String, strUseWinAuth As String, Optional ByVal nCreativeArchive As Integer = 1, Optional ByVal nUseSQLDMO As Integer = 0) As Integer
    Public Declare Function gf_CreateAccessDatabase Lib "BQNewDB2017x64.dll" (ByVal sVersion As String, ByVal sdataFile As String, ByVal strErrMessage As String, ByVal strPath As String) As Integer

    ''' <summary>
    ''' ANSI profile reader used by ff_GetSettings; the caller supplies a preallocated buffer and
    ''' its length.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Integer key-name overload so a caller can pass 0 as a null key, which Win32 treats as a
    ''' request for all key names in the section.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As Integer, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    
    ''' <summary>
    ''' ANSI profile writer used by ff_WriteSettings; the Integer overload lets callers pass 0 for a
    ''' null key or value.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As Integer, ByVal lpString As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Paid user count from the last accepted license; Short holds the 1 to 5000 scan range and
    ''' CShort narrows the stored count.
    ''' </summary>
    Public gvi_NumOfPaidUsers As Short
    ''' <summary>
    ''' Module fields are shared by every request in the process, so each licensing function also
    ''' copies them into the current session for per-user reads.
    ''' </summary>
    Public gs_ProdCode As String = ""
    Public gs_ProdFlavor As String = ""
    Public gs_ProdFlavorFullName As String = ""
    Public gs_ProdName As String = ""
    Public gs_ProdAppendChars As String = ""
    ''' <summary>
    ''' The matching key is stored here so later calls and the session can reuse it.
    ''' </summary>
    Public gs_Lickey As String = "" 'It won't be returned by IsLicKeyOk
    ''' <summary>
    ''' Set by gf_CheckBQAPLicensing when the accepted code came from the first three entries of its
    ''' list.
    ''' </summary>
    Public gb_HasAPLicense As Boolean = False

    ''' <summary>
    ''' Returns the native time-lock result unchanged; on an exception it logs and returns the
    ''' Integer default of 0.
    ''' </summary>
    Public Function gf_CheckTimeLock(pls_CoName As String, pls_ProdCode As String, pls_ProdName As String, pls_ProdAppendChar As String) As Integer
        '***************************************************
        'This is the generic function used by all products
        'to check the TimeLock.
        '   pls_ProdCode - Product Code (ie.: "SM1")
        '       Note: This must match the Product Code on
        '               the web site and is NON CASE-SENSITIVE
        '   pls_ProdName - Product Full Name. For example:
        '       "Professional Server" (without the quotes)
        '***************************************************

        Dim li_Ret As Integer
        Dim ls_HelpFilePath As String

        Try

            'We will find the normal registration links in 'help\reg.htm'
            'in the Shared Libraries.
            li_Ret = -1
            ' An empty help path together with the 0 flag below keeps the native check from
            ' showing anything to the user.
            ls_HelpFilePath = ""
            ' Arguments are reordered to the native signature: the append characters go before the
            ' product name.
            li_Ret = CheckTimeLockInternal(pls_CoName, pls_ProdCode, pls_ProdAppendChar, pls_ProdName, ls_HelpFilePath, 45, _
                                         0) 'No messages
            Return li_Ret

        Catch ex As System.Exception
            ' Logging does not rethrow, so control falls out of the function with its default
            ' return value.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when a key validates for some flavor, and 1 when none does, after storing
    ''' Enterprise defaults with zero users. Flavors are tried in three stages: stored user counts
    ''' for E, P and B; then E, P and B again with every user count from 1 to 5000; then the
    ''' fallback. A non-empty pLicKey replaces the stored key in every stage.
    ''' </summary>
    Public Function gf_CheckLicensing(pls_Connection As OleDb.OleDbConnection, pls_CoName As String, pls_PrimaryProdCode As String, _
                                      pls_PrimaryProdName As String, pls_ProdAppendChar As String, Optional pLicKey As String = "") _
                                      As Integer
        Dim li_Ret As Integer
        Dim li_Users As Short
        Dim ls_ProdCode_Ent As String
        Dim ls_ProdCode_Pro As String
        Dim ls_ProdCode_Basic As String
        Dim ls_ProdCode_Lite As String
        Dim ls_Msg As String
        Dim ls_Users As String
        Dim ls_ProdCode As String
        Dim ls_ProdFlavor() As String
        Dim ls_ProdFlavorFullName() As String
        Dim ls_Prod() As String

        Dim li_NumOfUsers As Integer
        Dim i As Integer

        Try

            ' Cleared so a key from an earlier call cannot be mistaken for one found now.
            gs_Lickey = "" 'It won't be returned by IsLicKeyOk
            ' Stored globally because gf_ValidateLicenseKey relies on this value later.
            gs_ProdAppendChars = pls_ProdAppendChar
            ' Flavor codes are the primary code plus one letter, so a primary code of "ABC" gives
            ' "ABCE", "ABCP", "ABCB" and "ABCL".
            ls_ProdCode_Ent = pls_PrimaryProdCode & "E"
            ls_ProdCode_Pro = pls_PrimaryProdCode & "P"
            ls_ProdCode_Basic = pls_PrimaryProdCode & "B"
            ls_ProdCode_Lite = pls_PrimaryProdCode & "L"
            ' A non-zero start means that if no stage ever calls the validator, the final check
            ' still takes the invalid branch and returns 1.
            li_Ret = 999
            li_Users = 0
            ls_Msg = ""
            ls_Users = ""
            ls_ProdCode = ""
            ' Index i in ls_Prod, ls_ProdFlavor and ls_ProdFlavorFullName refers to the same
            ' flavor, in the order Enterprise, Pro, Basic.
            ReDim ls_Prod(2)
            ls_Prod(0) = ls_ProdCode_Ent
            ls_Prod(1) = ls_ProdCode_Pro
            ls_Prod(2) = ls_ProdCode_Basic


            'we don't need to know how many users each flavor has.
            ReDim ls_ProdFlavor(2)
            ' Full names carry a leading space so they can be appended directly to the primary
            ' product name, and they are trimmed when stored alone.
            ReDim ls_ProdFlavorFullName(2)
            ls_ProdFlavor(0) = "ENT"
            ls_ProdFlavor(1) = "PRO"
            ls_ProdFlavor(2) = "BAS"
            ls_ProdFlavorFullName(0) = " Enterprise"
            ls_ProdFlavorFullName(1) = " Pro"
            ls_ProdFlavorFullName(2) = " Basic"

            ' A supplied key is checked against each flavor's stored user count without reading
            ' the key column.
            If pLicKey <> "" Then
                'it might be an enquiry license key, so we don't need to add a product code on it
                gs_Lickey = pLicKey
                For i = 0 To 2 'Max number of flavors

                    ' Doubling single quotes keeps a quote inside the product code from ending the
                    ' SQL literal.
                    ls_Msg = "SELECT NumofUsers FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i), "'", "''") & "';"
                    li_NumOfUsers = gf_ExecuteQueryScalar(ls_Msg, pls_Connection, "Int")

                    ' Zero or a missing row skips the flavor, because the validator needs the
                    ' exact user count the key was issued for.
                    If li_NumOfUsers > 0 Then
                        'A license key could be applied to all flavors, so just see if there is any number of users.
                        'We don't need to scan the whole range.
                        ls_Users = CStr(li_NumOfUsers)
                        ls_ProdCode = ls_Prod(i)

                        ' The stored count goes to the validator as text; for example, a row with
                        ' 25 users sends "25".
                        li_Ret = IsLicKeyOk(gs_Lickey, ls_Users, pls_CoName, ls_ProdCode, gs_ProdAppendChars)
                        If li_Ret = 0 Then
                            gvi_NumOfPaidUsers = CShort(li_NumOfUsers)

                            gs_ProdCode = ls_Prod(i)

                            ' Trim turns " Pro" into "Pro" for the flavor field, while the
                            ' untrimmed value is appended to the product name to give, for
                            ' example, "Name Pro".
                            gs_ProdFlavorFullName = ls_ProdFlavorFullName(i).Trim()
                            gs_ProdFlavor = ls_ProdFlavor(i)
                            gs_ProdName = pls_PrimaryProdName & ls_ProdFlavorFullName(i)

                            ' The session keys mirror the module fields; the user count is stored
                            ' under "gvi_NumOfPaidWebUsers".
                            Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                            Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                            Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                            Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                            Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                            Web.HttpContext.Current.Session("gs_Lickey") = gs_Lickey

                            'Exit the function
                            gf_CheckLicensing = 0
                            Exit Function
                        End If
                    End If
                Next
            Else
                ' Without a supplied key, each flavor's own stored key is checked against that
                ' flavor's stored user count.
                For i = 0 To 2 'Max number of flavors

                    ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i), "'", "''") & "';"
                    ' An empty result means no key is stored for this flavor, and the user-count
                    ' query is skipped.
                    gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)

                    If gs_Lickey <> "" Then
                        ls_Msg = "SELECT NumofUsers FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i), "'", "''") & "';"

                        'A license key could be applied to all flavors, so just see if there is any number of users.
                        'We don't need to scan the whole range.
                        li_NumOfUsers = gf_ExecuteQueryScalar(ls_Msg, pls_Connection, "Int")
                        If li_NumOfUsers > 0 Then
                            ls_Users = CStr(li_NumOfUsers)
                            ls_ProdCode = ls_Prod(i)

                            li_Ret = IsLicKeyOk(gs_Lickey, ls_Users, pls_CoName, ls_ProdCode, gs_ProdAppendChars)
                            If li_Ret = 0 Then
                                gvi_NumOfPaidUsers = CShort(li_NumOfUsers)

                                gs_ProdCode = ls_Prod(i)

                                gs_ProdFlavorFullName = ls_ProdFlavorFullName(i).Trim()
                                gs_ProdFlavor = ls_ProdFlavor(i)
                                gs_ProdName = pls_PrimaryProdName & ls_ProdFlavorFullName(i)

                                Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                                Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                                Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                                Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                                Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                                Web.HttpContext.Current.Session("gs_Lickey") = gs_Lickey

                                'Exit the function
                                gf_CheckLicensing = 0
                                Exit Function

                            End If
                        End If

                    End If
                Next
            End If

            'Now see if there is any ENTERPRISE LICENSE KEY
            '*****************************************************

            If pLicKey <> "" Then 'check the LicKey first
                ' The brute-force stages start here: they ignore the stored user count and search
                ' for the count the key was issued for.
                gs_Lickey = pLicKey
            Else
                ' Without a supplied key, only the Enterprise row's key is tried against the
                ' Enterprise code.
                ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(ls_ProdCode_Ent, "'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)
            End If

            If gs_Lickey <> "" Then
                ' Counts are tried upward, so a key issued for 40 users is found on the 40th
                ' native call; a key that fits no count costs 5000 calls per stage.
                For li_Users = 1 To 5000
                    ls_Users = CStr(li_Users)
                    li_Ret = IsLicKeyOk(gs_Lickey, ls_Users, pls_CoName, ls_ProdCode_Ent, gs_ProdAppendChars)
                    If li_Ret = 0 Then
                        gvi_NumOfPaidUsers = li_Users
                        gs_ProdFlavor = "ENT"
                        gs_ProdFlavorFullName = "Enterprise"
                        gs_ProdCode = ls_ProdCode_Ent

                        gs_ProdName = pls_PrimaryProdName & " Enterprise"
                        Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                        Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                        Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                        Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                        Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                        Web.HttpContext.Current.Session("gs_Lickey") = gs_Lickey
                        gf_CheckLicensing = 0
                        Exit Function
                    End If
                Next
            End If

            If pLicKey <> "" Then 'check the LicKey first
                gs_Lickey = pLicKey
            Else
                ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(ls_ProdCode_Pro, "'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)
            End If

            If gs_Lickey <> "" Then
                For li_Users = 1 To 5000
                    ls_Users = CStr(li_Users)
                    li_Ret = IsLicKeyOk(gs_Lickey, ls_Users, pls_CoName, ls_ProdCode_Pro, gs_ProdAppendChars)
                    If li_Ret = 0 Then
                        gvi_NumOfPaidUsers = li_Users
                        gs_ProdFlavor = "PRO"
                        ' This stage stores "Professional" as the full name, while the
                        ' stored-count stage stores "Pro" for the same flavor.
                        gs_ProdFlavorFullName = "Professional"

                        gs_ProdCode = ls_ProdCode_Pro
                        gs_ProdName = pls_PrimaryProdName & " Pro"
                        Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                        Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                        Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                        Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                        Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                        Web.HttpContext.Current.Session("gs_Lickey") = gs_Lickey
                        gf_CheckLicensing = 0
                        Exit Function
                    End If
                Next
            End If
            'Now see if there is any BASIC LICENSE KEY
            '*****************************************************

            If pLicKey <> "" Then 'check the LicKey first
                gs_Lickey = pLicKey
            Else
                ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(ls_ProdCode_Basic, "'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)
            End If


            If gs_Lickey <> "" Then
                For li_Users = 1 To 5000
                    ls_Users = CStr(li_Users)
                    li_Ret = IsLicKeyOk(gs_Lickey, ls_Users, pls_CoName, ls_ProdCode_Basic, gs_ProdAppendChars)
                    If li_Ret = 0 Then
                        gvi_NumOfPaidUsers = li_Users
                        gs_ProdFlavor = "BAS"
                        gs_ProdFlavorFullName = "Basic"
                        gs_ProdCode = ls_ProdCode_Basic
                        gs_ProdName = pls_PrimaryProdName & " Basic"
                        Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                        Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                        Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                        Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                        Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                        Web.HttpContext.Current.Session("gs_Lickey") = gs_Lickey
                        gf_CheckLicensing = 0 'This is a valid Registration
                        Exit Function
                    End If
                Next
            End If

            ' Every successful path has already exited, so reaching here with a non-zero li_Ret
            ' means no flavor validated.
            If li_Ret <> 0 Then
                gvi_NumOfPaidUsers = 0
                gs_ProdFlavor = "ENT"
                gs_ProdFlavorFullName = "Enterprise"
                gs_ProdCode = pls_PrimaryProdCode & "E"
                gs_ProdName = pls_PrimaryProdName & " Enterprise"
                Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                ' The key is stored as empty in the session, while gs_Lickey keeps whatever was
                ' last tried.
                Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                Web.HttpContext.Current.Session("gs_Lickey") = ""
                gf_CheckLicensing = 1 'This is an invalid Registration: expired and without LicKey
            Else
                gf_CheckLicensing = 0 'This is a valid Registration
            End If
        Catch ex As System.Exception
            ' After logging, the function returns the Integer default of 0, the same value as a
            ' valid registration.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the registration key validates and is written, 1 when it validates but the
    ''' write returns non-zero, and -1 when it does not validate.
    ''' </summary>
    Public Function gf_ValidateAndSaveRegKey(pls_RegistrationKeys As String, pls_CoName As String, pls_ProdCode As String, pls_ProdAppendChar As String) As Integer
        Dim li_Ret As Integer
        Dim ls_SavingCode As Integer

        ' Validation comes before the write, so a rejected key is never persisted.
        li_Ret = IsRegKeyOK(pls_RegistrationKeys, pls_CoName, pls_ProdCode, pls_ProdAppendChar)
        If li_Ret = 0 Then
            ls_SavingCode = gf_WriteRegKey(pls_RegistrationKeys, pls_ProdCode, pls_ProdAppendChar)
            If ls_SavingCode = 0 Then
                gf_ValidateAndSaveRegKey = 0
            Else
                gf_ValidateAndSaveRegKey = 1
            End If
        Else
            gf_ValidateAndSaveRegKey = -1
        End If
    End Function

    ''' <summary>
    ''' Declared As Integer but returns Boolean values: True converts to -1 and False to 0. The
    ''' flavor comes from the last letter of pls_ProdCode instead of a table scan.
    ''' </summary>
    Public Function gf_ValidateLicenseKey(pls_Connection As OleDb.OleDbConnection, pls_CoName As String, pls_ProdCode As String, pls_ProdName As String, pls_ProdAppendChar As String, pls_LicenseKey As String) As Integer
        Dim i As Int16
        Dim li_Ret As Integer
        Dim ls_Flavor As String
        Dim ls_Msg As String

        Try

            'Home PC Copy keys works on one flavor only
            If pls_LicenseKey = "" Then
                ' An empty supplied key means the stored key for exactly this product code is
                ' used.
                ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(pls_ProdCode, "'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)
            Else
                gs_Lickey = pls_LicenseKey
            End If

            ' With no key available, the loop is skipped and False is returned.
            If gs_Lickey <> "" Then
                ' Unlike the scans in gf_CheckLicensing, this one starts at 0 users and uses an
                ' Int16 counter.
                For i = 0 To 5000
                    ' Uses the global gs_ProdAppendChars set by an earlier licensing call, not a
                    ' parameter of this function.
                    li_Ret = IsLicKeyOk(gs_Lickey, i.ToString, pls_CoName, pls_ProdCode, gs_ProdAppendChars)
                    If li_Ret = 0 Then
                        gvi_NumOfPaidUsers = i
                        gs_ProdCode = pls_ProdCode
                        gs_ProdName = pls_ProdName

                        'we don't need to know how many users each flavor has.
                        'Currently this system supports ENT, PRO, BAS and LITE flavors.
                        ls_Flavor = gs_ProdCode.Substring(gs_ProdCode.Length - 1, 1)
                        ' For example, "XYZP" ends in "P" and gives PRO / Professional; an empty
                        ' product code makes Substring throw, and the Catch logs it.
                        Select Case ls_Flavor.ToUpper
                            Case = "E"
                                gs_ProdFlavor = "ENT"
                                gs_ProdFlavorFullName = "Enterprise"
                            Case = "P"
                                gs_ProdFlavor = "PRO"
                                gs_ProdFlavorFullName = "Professional"
                            Case = "B"
                                gs_ProdFlavor = "BAS"
                                gs_ProdFlavorFullName = "Basic"
                            Case = "L"          'Mobile
                                gs_ProdFlavor = "LITE"
                                gs_ProdFlavorFullName = "Lite"

                            ' An unrecognized final letter leaves the flavor fields as an earlier
                            ' call left them.
                            Case Else

                        End Select

                        ' Unlike the other licensing paths, this one does not copy the key into
                        ' the session.
                        Web.HttpContext.Current.Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
                        Web.HttpContext.Current.Session("gs_ProdFlavor") = gs_ProdFlavor
                        Web.HttpContext.Current.Session("ProdCode") = gs_ProdCode
                        Web.HttpContext.Current.Session("gs_ProdName") = gs_ProdName
                        Web.HttpContext.Current.Session("gs_ProdFlavorFullName") = gs_ProdFlavorFullName
                        Return True 'This is a valid Registration
                    End If
                Next
            End If

            ' Reached when no user count from 0 to 5000 validates the key.
            Return False
        Catch ex As System.Exception
            ' After logging, the function returns the Integer default of 0, the same value a False
            ' return produces.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Function

    ''' <summary>
    ''' Boolean wrapper over the native check; only a native result of 0 counts as OK.
    ''' </summary>
    Public Function gf_IsRegKeyOK(pls_RegKey As String, pls_CoName As String, pls_ProdCode As String, pls_ProdAppendChar As String) As Boolean
        Dim li_Ret As Integer
        li_Ret = IsRegKeyOK(pls_RegKey, pls_CoName, pls_ProdCode, pls_ProdAppendChar)
        If li_Ret = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the Win32 result boxed as Object; Win32 reports success with a non-zero value.
    ''' </summary>
    Public Function ff_WriteSettings(ByRef Form_Renamed As String, ByRef item As String, ByRef value As String, ByRef path As String) As Object
        Dim ret As Object
        ret = WritePrivateProfileString(Form_Renamed, item, value, path)
        Return ret
    End Function

    ''' <summary>
    ''' Returns the value stored under KeyName in section AppName of the file, or an empty string
    ''' when it is absent.
    ''' </summary>
    Public Function ff_GetSettings(AppName As String, KeyName As String, filename As String) As String
        Dim strBuffer As String

        Dim strError As String

        ' A 255-character buffer limits the returned value to that length minus the terminating
        ' null.
        strBuffer = New String(Chr(0), 255)
        strError = ""
        ' The empty default means a missing key leaves nothing in front of the buffer's null
        ' padding.
        GetPrivateProfileString(AppName, KeyName, strError, strBuffer, Len(strBuffer), filename)
        ' Trimming the null padding and then whitespace returns only the stored text.
        ff_GetSettings = strBuffer.Trim(Chr(0)).Trim()

    End Function

    ''' <summary>
    ''' Builds seven candidate codes: three "A"-suffixed codes (AE, AP, AB) at indexes 0 to 2, then
    ''' the plain E, P, B and L codes at 3 to 6. It loops i from 0 to 3, so the plain P, B and L
    ''' entries at indexes 4 to 6 are never read. Unlike gf_CheckLicensing, it writes nothing to the
    ''' product fields or the session.
    ''' </summary>
    Public Function gf_CheckBQAPLicensing(pls_Connection As OleDb.OleDbConnection, pls_CoName As String, pls_PrimaryProdCode As String,
                                       pls_PrimaryProdName As String, pls_ProdAppendChar As String) As Integer
        'Returns 0 if there is a valid AP license, any other number will be 
        'taken as non-valid license and there is no need
        'to look further.
        'gb_HasAPLicense is returned as true if there is an AP license,
        'false for an A license and no AP or A.

        Dim li_Ret As Integer
        Dim li_Users As Int16
        Dim ls_Msg As String
        Dim ls_Users As String
        Dim ls_ProdCode_EntAP As String
        Dim ls_ProdCode_ProAP As String
        Dim ls_ProdCode_BasicAP As String
        Dim ls_ProdCode_EntA As String
        Dim ls_ProdCode_ProA As String
        Dim ls_ProdCode_BasicA As String
        Dim ls_ProdCode_LiteA As String
        Dim ls_ProdCode As String = ""

        Dim i As Integer
        Dim ls_ProdFlavor() As String
        Dim ls_ProdFlavorFullName() As String
        Dim ls_Prod() As String

        Dim li_NumOfUsers As Integer

        ' Cleared so a key from an earlier call cannot be mistaken for one found now.
        gs_Lickey = "" 'It won't be returned by IsLicKeyOk
        gs_ProdAppendChars = pls_ProdAppendChar
        ' For a primary code of "ABC", this gives "ABCAE", "ABCAP" and "ABCAB".
        ls_ProdCode_EntAP = pls_PrimaryProdCode & "AE"
        ls_ProdCode_ProAP = pls_PrimaryProdCode & "AP"
        ls_ProdCode_BasicAP = pls_PrimaryProdCode & "AB"
        'There is no Lite AP version

        ls_ProdCode_EntA = pls_PrimaryProdCode & "E"
        ' For a primary code of "ABC", these give "ABCE", "ABCP", "ABCB" and "ABCL".
        ls_ProdCode_ProA = pls_PrimaryProdCode & "P"
        ls_ProdCode_BasicA = pls_PrimaryProdCode & "B"
        ls_ProdCode_LiteA = pls_PrimaryProdCode & "L"

        ' Starts as a non-zero value so the result counts as failed until the validator returns 0.
        li_Ret = 999
        li_Users = 0
        ' Reset first so a true value from an earlier call is never left in place.
        gb_HasAPLicense = False
        ls_Msg = ""
        ls_Users = ""
        ls_ProdCode = ""
        ' Indexes 0 to 2 and 3 to 5 pair up by flavor, so i + 3 maps Enterprise Plus to
        ' Enterprise, and so on.
        ReDim ls_Prod(6)
        ls_Prod(0) = ls_ProdCode_EntAP
        ls_Prod(1) = ls_ProdCode_ProAP
        ls_Prod(2) = ls_ProdCode_BasicAP

        ls_Prod(3) = ls_ProdCode_EntA
        ls_Prod(4) = ls_ProdCode_ProA
        ls_Prod(5) = ls_ProdCode_BasicA
        ls_Prod(6) = ls_ProdCode_LiteA



        'we don't need to know how many users each flavor has.
        'Currency this system only support ENT, PRO, BAS ,and LITE four flavors.
        '(there is no Lite AP version)
        ReDim ls_ProdFlavor(6)
        ReDim ls_ProdFlavorFullName(6)
        ls_ProdFlavor(0) = "ENT"
        ls_ProdFlavor(1) = "PRO"
        ls_ProdFlavor(2) = "BAS"

        ls_ProdFlavor(3) = "ENT"
        ls_ProdFlavor(4) = "PRO"
        ls_ProdFlavor(5) = "BAS"
        ls_ProdFlavor(6) = "LITE"

        ls_ProdFlavorFullName(0) = " Enterprise Plus"
        ls_ProdFlavorFullName(1) = " Pro Plus"
        ls_ProdFlavorFullName(2) = " Basic Plus"

        ls_ProdFlavorFullName(3) = " Enterprise"
        ls_ProdFlavorFullName(4) = " Pro"
        ls_ProdFlavorFullName(5) = " Basic"
        ls_ProdFlavorFullName(6) = " Lite"

        ' Iterations 0 to 2 handle the three pairs; iteration 3 reads and validates the plain
        ' Enterprise code alone.
        For i = 0 To 3  'Max number of AP flavors


            ' For i < 3, the key and user count are read from the plain code's row at i + 3, while
            ' validation below uses the "A"-suffixed code at i.
            If i < 3 Then
                ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i + 3), "'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)
                ls_Msg = "SELECT NumofUsers FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i + 3), "'", "''") & "';"
            Else
                ' At i = 3, the same index serves for both the read and the validation, so the
                ' plain Enterprise key is checked against its own code.
                ls_Msg = "SELECT LicKey FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i), "'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_Msg, pls_Connection)
                ls_Msg = "SELECT NumofUsers FROM BQLicense WHERE ProductCode = '" & Replace(ls_Prod(i), "'", "''") & "';"
            End If

            If gs_Lickey <> "" Then
                'There is an AP license, therefore there will be NO USER LIMIT for this product!
                'If there is an AP license, there will be an AP product code on the license table
                'Therefore no need to look for the Normal product code.
                li_NumOfUsers = gf_ExecuteQueryScalar(ls_Msg, pls_Connection, True)
                ' Zero or a missing row skips the candidate, since the validator needs the stored
                ' user count.
                If li_NumOfUsers > 0 Then
                    ls_Users = CStr(li_NumOfUsers)

                    ls_ProdCode = ls_Prod(i)

                    ' ls_Prod(i) is the "A"-suffixed code for i < 3 and the plain Enterprise code
                    ' for i = 3.
                    li_Ret = IsLicKeyOk(gs_Lickey, ls_Users, pls_CoName, ls_ProdCode, gs_ProdAppendChars)
                    If li_Ret = 0 Then
                        'This is a valid Registration
                        If i < 3 Then
                            ' The first three indexes hold the "A"-suffixed codes, so an accepted
                            ' key there sets the flag; an accepted plain Enterprise key clears it.
                            gb_HasAPLicense = True
                        Else
                            gb_HasAPLicense = False
                        End If
                        Return 0
                    End If
                End If
            End If
        Next

    End Function


End Module
