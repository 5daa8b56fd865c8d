' Helpers for ASP.NET pages: an unread-message alert, a count of recurring schedules, a per-module
' security bit lookup, the client machine's identity, saving and loading group check lists,
' payment method codes, and two invoice reference number builders. Nearly every procedure reads
' the current request's Session (the cnGlobal connection, gs_UserID and flags), so it must run
' inside a request with a populated session. gp_GetLstGroup loads the check list that
' gp_SetLstGroup later writes back. gf_GetSingleSecuritySetting sizes its bit array through
' gf_GetEnumDescription, and gf_GetRFNumber converts letters through gf_RFAlpha_Value.
Imports System
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection
Imports System.ComponentModel
Partial Public Module mdlGProc

    '****************************************************
    ' Purpose: Procedure shows an alert on the web form
    ' when the user has unread messages.
    '
    ' Inputs: pMessageAction - message action to count
    '         Page1 - page that shows the alert
    '         pOutSideFolder - passed on to the alert script
    ' Assumptions: none
    ' Returns: nothing
    '****************************************************
    Public Sub gp_MessageAlert(ByVal pMessageAction As Integer, ByVal Page1 As Page, Optional ByVal pOutSideFolder As Boolean = False)
        Dim lcnt As Integer
        Dim lsql As String

        Dim lMessageCount As String
        Dim pMessageID As String

        ' Exits unless the session's message flag is True, so users without it get neither the
        ' queries nor the script.
        If Not HttpContext.Current.Session.Item("MainSecurity_Message") = True Then
            Exit Sub
        End If
        lcnt = 0
        lMessageCount = ""
        pMessageID = ""

        ' Counts unread messages to the current user for the given action; rows with DeleteStatus
        ' 2 are left out, while a NULL status still counts. A blank scalar result is treated as
        ' zero below.
        lMessageCount = gf_ExecuteQueryScalar("SELECT COUNT(MessageID) FROM MessageTable WHERE MessageTo='" & CStr(HttpContext.Current.Session.Item("gs_UserID") & "").Replace("'", "''") & "' AND MessageAction=" & pMessageAction & " AND MessageReaded=0 AND (DeleteStatus <> 2  OR DeleteStatus IS NULL);", HttpContext.Current.Session.Item("cnGlobal"))
        If Not lMessageCount = "" Then
            lcnt = CInt(lMessageCount)
        Else
            lcnt = 0
        End If

        If lcnt > 0 Then
            Dim lOpacity As String
            Dim lDuration As String

            ' Per-user settings default to 100 and 5; they go into the script unquoted, so they
            ' must be numeric text.
            lOpacity = gf_GetSettings(HttpContext.Current.Session.Item("cnGlobal"), "OPACITY", "100", True, HttpContext.Current.Session.Item("gs_UserID").ToString)
            lDuration = gf_GetSettings(HttpContext.Current.Session.Item("cnGlobal"), "DURATION", "5", True, HttpContext.Current.Session.Item("gs_UserID").ToString)

            ' The count label is optional; a page without lblmsgCount still gets the alert script.
            If Not Page1.FindControl("lblmsgCount") Is Nothing Then
                DirectCast(Page1.FindControl("lblmsgCount"), Label).Text = " [ " & lcnt & " ]"
            End If

            ' Takes the newest unread, undeleted message of the user by MessageDate and passes its
            ' ID to the client alert.
            pMessageID = gf_ExecuteQueryScalar("SELECT TOP 1 MessageID FROM MessageTable WHERE MessageTo='" & CStr(HttpContext.Current.Session.Item("gs_UserID") & "").Replace("'", "''") & "' AND MessageReaded=0 AND (DeleteStatus <> 2  OR DeleteStatus IS NULL) ORDER BY MessageDate DESC", HttpContext.Current.Session.Item("cnGlobal"))

            ' The Boolean is concatenated as the text "True" or "False" inside quotes, so the
            ' client function receives a string, not a Boolean.
            lsql = "<script language='Javascript'>gf_displayMessageAlert(" & lcnt & ",'" & pMessageID & "','" & pOutSideFolder & "' );setPreferencesForMessageDiv(" & lOpacity & "," & lDuration & ");</script>"


            ' ASP.NET ignores a second registration with the same type and key on one page, so at
            ' most one alert block is emitted per request.
            Page1.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "Message Alert", lsql)

        End If

    End Sub

    ''' <summary>
    ''' Returns, as text, how many recurring schedules reference the transaction ID; an empty ID
    ''' returns "0" without running a query.
    ''' </summary>
    Function fp_CheckScheduledMemorizedInvoices(ByVal pTransactionID As String) As String
        Dim lsql As String
        Dim lCount As String

        If pTransactionID = "" Then Return "0"
        lsql = ""

        ' GUID literal syntax depends on the provider: SQL gets a quoted braced string, others get
        ' the {guid {...}} escape form. Both add the braces, so the ID is expected without them.
        If HttpContext.Current.Session.Item("gs_DataProvider").ToString.ToUpper = "SQL" Then
            lsql = "SELECT COUNT(*) FROM RecurringSchedules WHERE TransactionID='{" & pTransactionID.Replace("'", "''") & "}';"
        Else
            lsql = "SELECT COUNT(*) FROM RecurringSchedules WHERE TransactionID={guid {" & pTransactionID.Replace("'", "''") & "}};"
        End If


        lCount = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session.Item("cnGlobal"))
        ' A blank scalar result becomes "0", so callers always receive numeric text.
        If lCount.Trim = "" Then
            lCount = "0"
        End If

        Return lCount
    End Function

    ''' <summary>
    ''' Returns whether bit pSecurityBitNo is allowed for the module and current user. Every bit
    ''' defaults to allowed (1), and when gb_SecurityOn is not True the stored settings are never
    ''' read and True is returned.
    ''' </summary>
    Function gf_GetSingleSecuritySetting(ByVal pModuleID As Object, ByVal pSecurityBitNo As Short) As Boolean
        Dim llngCount As Integer
        Dim llngSec As Short
        Dim llngIndex As Short
        Dim larrSetting() As Byte
        Dim lstrSec As String = ""

        Try
            ' The module's DescriptionAttribute text becomes the array's upper bound; a value
            ' outside SecurityModuleID, or a description that is not a number, falls back to 100
            ' through the Else or the Catch.
            If [Enum].IsDefined(GetType(SecurityModuleID), pModuleID) Then
                Dim l_SecurityModuleID As SecurityModuleID
                [Enum].TryParse(pModuleID, l_SecurityModuleID)
                llngCount = gf_GetEnumDescription(l_SecurityModuleID)
            Else
                llngCount = 100
            End If
        Catch ex As Exception
            llngCount = 100
        End Try
        ReDim larrSetting(llngCount)

        For llngIndex = 0 To llngCount
            larrSetting(llngIndex) = "1"
        Next
        If HttpContext.Current.Session.Item("gb_SecurityOn") = True Then
            'Find the appropriate user and module for security settings
            lstrSec = gf_GetSecuritySettings(pModuleID, HttpContext.Current.Session.Item("gs_UserID") & "".ToUpper, HttpContext.Current.Session.Item("cnGlobal"), True)

            'fix lstrSec that has been corrupted,
            lstrSec = lstrSec.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
            ' The Replace is repeated because one pass misses adjacent pairs: "|||" becomes "|1||"
            ' after the first pass and "|1|1|" after the second, so every empty slot ends up
            ' allowed. A leading pipe is assumed to have a trailing partner, since Mid drops both:
            ' "|1|0|1|" becomes "1|0|1".
            If Microsoft.VisualBasic.Left(lstrSec, 1) = "|" Then
                lstrSec = Mid(lstrSec, 2, lstrSec.Length - 2)
            End If

            'Ignore the 1st pipe character and loop through the remaining string, grab each security setting
            'and convert them into a byte value and store in an array.

            For llngIndex = 0 To Len(Trim(lstrSec)) - 1 Step 2
                ' Settings sit at even indexes, one character each, so "1|0|1" gives bits 0, 1, 2
                ' the values 1, 0, 1. The slot is set to 1 first, so a character that can't
                ' convert to Byte leaves it allowed. The empty Catch blocks also skip characters
                ' past the array's end.
                Try
                    larrSetting(llngSec) = "1"
                Catch
                End Try
                Try
                    larrSetting(llngSec) = lstrSec.Substring(llngIndex, 1)
                Catch
                End Try
                llngSec = llngSec + 1
            Next
            ' pSecurityBitNo must lie between 0 and the array bound; only a stored 0 denies
            ' access.
            If larrSetting(pSecurityBitNo) = 0 Then
                larrSetting = Nothing
                Return False
            Else
                larrSetting = Nothing
                Return True
            End If
        End If

        larrSetting = Nothing
        Return True

    End Function
    ''' <summary>
    ''' Returns the enum value's first DescriptionAttribute text, or its name when it has none. Any
    ''' failure, such as a value with no named field, yields "100", matching the fallback bound in
    ''' gf_GetSingleSecuritySetting.
    ''' </summary>
    Function gf_GetEnumDescription(ByVal EnumConstant As [Enum]) As String
        Try
            Dim fi As FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
            Dim attributes() As DescriptionAttribute = DirectCast(
                            fi.GetCustomAttributes(GetType(DescriptionAttribute), False),
                            DescriptionAttribute())

            If attributes.Length > 0 Then
                Return attributes(0).Description
            Else
                Return EnumConstant.ToString()
            End If
        Catch EX As Exception
            Return "100"
        End Try
    End Function

    Function gf_GetClientComputerName() As String
        Dim l_retvalue As String
        Dim myAddress As System.Net.IPAddress
        Dim myEntry As System.Net.IPHostEntry

        Try
            l_retvalue = ""
            Try
                ' Reverse lookup of REMOTE_HOST; a failure is swallowed and leaves the name empty.
                Dim ipAddress1 As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(HttpContext.Current.Request.ServerVariables("REMOTE_HOST"))
                l_retvalue = ipAddress1.HostName.ToUpper
            Catch ex As Exception
            End Try


            Dim addressIP As String = ""
            addressIP = CStr(HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR"))

            If Not String.IsNullOrEmpty(addressIP) Then

                Dim addresses() As String = addressIP.Split(","c)
                Dim address As String = addresses(addresses.Length - 1).Trim()

                addressIP = address

            Else
                addressIP = CStr(HttpContext.Current.Request.ServerVariables("REMOTE_ADDR"))

            End If

            ' Loopback, missing or IPv6 addresses (any text containing ':') are replaced by the
            ' server's own first address, as happens when client and server share one machine.
            If addressIP = "127.0.0.1" OrElse String.IsNullOrEmpty(addressIP) OrElse addressIP.Contains(":") Then
                Try
                    Dim strHostName As String
                    Dim strIPAddress As String

                    strHostName = System.Net.Dns.GetHostName()
                    strIPAddress =
                        System.Net.Dns.GetHostAddresses(strHostName).GetValue(0).ToString()

                    addressIP = strIPAddress


                    myEntry = System.Net.Dns.GetHostEntry(strHostName)

                    myAddress = System.Net.IPAddress.Parse(strIPAddress)

                    ' If that first address is IPv6, the first entry of the host's own lookup list
                    ' is used instead.
                    If myAddress.AddressFamily.ToString() =
                        System.Net.Sockets.ProtocolFamily.InterNetworkV6.ToString() Then
                        addressIP = myEntry.AddressList(0).ToString()
                    End If
                Catch ex As Exception
                End Try
            End If

            If String.IsNullOrEmpty(l_retvalue) Then l_retvalue = addressIP

            Dim lResult As String = l_retvalue + "_" + addressIP

            If String.IsNullOrEmpty(l_retvalue) OrElse String.IsNullOrEmpty(addressIP) Then
                Return String.Empty
            Else
                Return lResult
            End If

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Unchecks every item, then checks those whose text matches a group ID linked to pID in the
    ''' detail table chosen by TableName; gp_SetLstGroup writes the same choices back.
    ''' </summary>
    Public Sub gp_GetLstGroup(pID As String, TableName As String, ByRef lstGroups As System.Web.UI.WebControls.CheckBoxList)
        Dim lsql As String = ""
        Dim lReader As IDataReader = Nothing
        Dim ldblCount As Integer = 0
        Dim lMax As Integer
        Dim lFieldName As String

        lMax = lstGroups.Items.Count - 1
        lFieldName = ""

        Try
            Select Case TableName.ToUpper
                Case "PROJECT"
                    lsql = "SELECT PGID FROM ProjectGroupDetail where ProjectID = '"

                    lsql = lsql & (pID & "").Replace("'", "''") & "' ORDER BY PGID;"
                    lFieldName = "PGID"

                Case "CLIENT"
                    lsql = "SELECT CGID FROM ClientGroupDetail where ClientID = '"

                    lsql = lsql & (pID & "").Replace("'", "''") & "' ORDER BY CGID;"
                    lFieldName = "CGID"

                Case "EMPLOYEE"
                    lsql = "SELECT EGID FROM EmployeeGroupDetail where EmployeeID = '"

                    lsql = lsql & (pID & "").Replace("'", "''") & "' ORDER BY EGID;"
                    lFieldName = "EGID"

                ' VENDOR reads EmployeeGroupDetail, the same table gp_SetLstGroup writes for
                ' vendors.
                Case "VENDOR"
                    lsql = "SELECT EGID FROM EmployeeGroupDetail where EmployeeID = '"

                    lsql = lsql & (pID & "").Replace("'", "''") & "' ORDER BY EGID;"
                    lFieldName = "EGID"

            End Select


            lReader = gf_ExecuteReader(lsql, HttpContext.Current.Session.Item("cnGlobal"))
            ' Clearing all items first means only groups present in the table end up checked.
            For ldblCount = 0 To lMax
                lstGroups.Items(ldblCount).Selected = "False"
            Next

            ldblCount = 0
            While lReader.Read()
                For ldblCount = 0 To lMax
                    ' The comparison uses trimmed text and is case-sensitive; every matching item
                    ' is checked, not just the first.
                    If lReader(0).ToString().Trim() = lstGroups.Items(ldblCount).Text.Trim() Then
                        lstGroups.Items(ldblCount).Selected = "True"
                    End If
                Next
            End While
        Catch ex As Exception
            ' Errors are logged rather than raised, and the Finally block closes the reader in
            ' every case.
            gp_LogExceptionHandler(ex)
        Finally
            gp_CloseReader(lReader)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the stored group links for pID with the checked items. Rows for 'ALL' (and 'All
    ''' Vendors' for employees and vendors) survive the DELETE and are skipped on insert, so they
    ''' are never duplicated.
    ''' </summary>
    Public Sub gp_SetLstGroup(pID As String, TableName As String, ByRef lstGroups As System.Web.UI.WebControls.CheckBoxList)

        Dim cmdb As OleDbCommandBuilder = Nothing
        Dim DataAdapter As OleDbDataAdapter = Nothing
        Dim dsXD As DataSet = New DataSet()
        Dim dr As DataRow = Nothing

        Dim lsql As String
        Dim lFieldName As String
        Dim lName As String = ""
        Dim l As Short
        Dim lMax As Short

        lsql = ""
        lFieldName = ""
        l = 0
        ' The item count must fit in a Short because the loop counter is one.
        lMax = CShort(lstGroups.Items.Count - 1)
        Try
            Select Case TableName.ToUpper
                Case "PROJECT"
                    lFieldName = "PGID"

                    lsql = "DELETE FROM ProjectGroupDetail where ProjectID ='" & (pID & "").Replace("'", "''") & "' AND PGID <> 'ALL';"
                    gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsql)

                    ' WHERE 1=2 returns no rows, only the table's columns, which gives an empty
                    ' DataTable; the command builder derives the INSERT statement from it. The
                    ' name tblPGD is reused in every case.
                    lsql = "SELECT ProjectGroupDetail.* FROM  ProjectGroupDetail where 1=2;"
                    DataAdapter = New OleDbDataAdapter(lsql, CType(HttpContext.Current.Session.Item("cnGlobal"), OleDbConnection))
                    cmdb = New OleDbCommandBuilder(DataAdapter)
                    DataAdapter.Fill(dsXD, "tblPGD")

                    For l = 0 To lMax
                        If lstGroups.Items(l).Selected = "True" Then
                            lName = lstGroups.Items(l).Text.Trim()
                            If lName <> "ALL" Then
                                dr = dsXD.Tables("tblPGD").NewRow
                                ' Each new link row gets a fresh GUID key.
                                dr("PGDetailID") = System.Guid.NewGuid
                                dr("ProjectID") = pID
                                dr("PGID") = lName
                                dsXD.Tables("tblPGD").Rows.Add(dr)
                            End If
                        End If
                    Next
                Case "CLIENT"
                    lFieldName = "CGID"

                    lsql = "DELETE FROM ClientGroupDetail where ClientID ='" & (pID & "").Replace("'", "''") & "' AND CGID <> 'ALL';"
                    gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsql)

                    lsql = "SELECT ClientGroupDetail.* FROM  ClientGroupDetail where 1=2;"
                    DataAdapter = New OleDbDataAdapter(lsql, CType(HttpContext.Current.Session.Item("cnGlobal"), OleDbConnection))
                    cmdb = New OleDbCommandBuilder(DataAdapter)
                    DataAdapter.Fill(dsXD, "tblPGD")

                    For l = 0 To lMax
                        If lstGroups.Items(l).Selected = "True" Then
                            lName = lstGroups.Items(l).Text.Trim()
                            If lName <> "ALL" Then
                                dr = dsXD.Tables("tblPGD").NewRow
                                dr("CGDetailID") = System.Guid.NewGuid
                                dr("ClientID") = pID
                                dr("CGID") = lName
                                dsXD.Tables("tblPGD").Rows.Add(dr)
                            End If
                        End If
                    Next
                Case "EMPLOYEE", "VENDOR"
                    lFieldName = "EGID"

                    lsql = "DELETE FROM EmployeeGroupDetail where EmployeeID ='" & (pID & "").Replace("'", "''") & "' AND EGID <> 'ALL' AND EGID <> 'All Vendors';"
                    gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsql)

                    lsql = "SELECT EmployeeGroupDetail.* FROM  EmployeeGroupDetail where 1=2;"
                    DataAdapter = New OleDbDataAdapter(lsql, CType(HttpContext.Current.Session.Item("cnGlobal"), OleDbConnection))
                    cmdb = New OleDbCommandBuilder(DataAdapter)
                    DataAdapter.Fill(dsXD, "tblPGD")

                    For l = 0 To lMax
                        If lstGroups.Items(l).Selected = "True" Then
                            lName = lstGroups.Items(l).Text.Trim()
                            If lName <> "ALL" And lName <> "All Vendors" Then
                                dr = dsXD.Tables("tblPGD").NewRow
                                dr("EGDetailID") = System.Guid.NewGuid
                                dr("EmployeeID") = pID
                                dr("EGID") = lName
                                dsXD.Tables("tblPGD").Rows.Add(dr)
                            End If
                        End If
                    Next
            End Select
            ' Update runs only when rows were added. An unrecognised TableName leaves the adapter
            ' Nothing and adds no rows, so this branch is skipped.
            If dsXD.HasChanges(DataRowState.Added) Then
                DataAdapter.Update(dsXD, "tblPGD")
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        Finally
            If DataAdapter IsNot Nothing Then DataAdapter.Dispose()
            DataAdapter = Nothing
            If cmdb IsNot Nothing Then cmdb.Dispose()
            cmdb = Nothing
            dsXD.Dispose()
            dsXD = Nothing
        End Try
    End Sub

    ' Map payment method code as per Intuit Payment Method list
    Function gf_PaymentMethod(pddPayMethod As String) As Integer
        ' Input is trimmed and upper-cased, so " credit card " maps to 7; any unlisted text
        ' returns 1, the same code as CHECK.
        Dim lMethod As Integer
        Select Case pddPayMethod.Trim.ToUpper
            Case "CASH"
                lMethod = 2
            Case "CHECK"
                lMethod = 1
            Case "CREDIT"
                lMethod = 3
            Case "CREDIT CARD"
                lMethod = 7
            Case "DEBIT"
                lMethod = 6
            Case "EFT"
                lMethod = 8
            Case "MONEY ORDER"
                lMethod = 9
            Case "WRITEOFF"
                lMethod = 4
            Case "OTHER"
                lMethod = 5
            Case "USE RETAINER"
                lMethod = 10
            Case "NSF"
                lMethod = 11
            Case Else
                lMethod = 1
        End Select
        Return lMethod
    End Function

    'TFS: 2250 **************************
    'Function will generate check digit and will append with actual invoice no to form reference no 
    Function gf_GETReferenceNum(pInvoiceNo As String) As Object
        ' Appends a check digit to a numeric invoice number. Digits are weighted 7, 3, 1 repeating
        ' from the rightmost digit, summed, and the gap to the next multiple of 10 is appended.
        ' For "123": 3×7 + 2×3 + 1×1 = 28, rounded up to 30, check digit 2, result "1232". A
        ' non-digit or any error returns DBNull.
        Dim lCheckDigit As Integer, lTotal As Integer, lnth As Integer, l As Integer, lvalue As String, ReferenceNo As String, lResult As String, lMulti As Integer

        Try
            lMulti = 7 'loop counter which will multiply 7,3,1 respectively as per Scheme
            l = 0 'For total sum of lvalue
            lvalue = "" ' For actual digit
            ReferenceNo = ""
            lnth = Len(pInvoiceNo) 'Loop counter
            ReferenceNo = pInvoiceNo
            For i As Integer = 1 To lnth
                ' Mid reads position lnth of the untouched copy before lnth shrinks, the same
                ' character then taken into lvalue, so each digit is validated before it is
                ' parsed.
                If Not IsNumeric(Mid(ReferenceNo, lnth, 1)) Then 'Check Invalid Invoice No
                    Return DBNull.Value 'Exit from Function
                End If
                lnth = lnth - 1
                lvalue = pInvoiceNo.Substring(Len(pInvoiceNo) - 1, 1)

                'Take the invoice no and remove the last digit, after each single processing till there is no digit left.
                pInvoiceNo = pInvoiceNo.ToString().Substring(0, lnth)

                Select Case lMulti
                    Case 7
                        l = l + (Integer.Parse(lvalue) * 7)
                        lMulti = 3
                    Case 3
                        l = l + (Integer.Parse(lvalue) * 3)
                        lMulti = 1
                    Case 1
                        l = l + Integer.Parse(lvalue)
                        lMulti = 7
                End Select

            Next

            lTotal = 0
            lCheckDigit = 0
            ' The sum's last digit decides whether rounding up is needed.
            lCheckDigit = CInt(l.ToString().Substring(Len(l.ToString()) - 1, 1))
            If lCheckDigit <> 0 Then 'If Check Digit is not 0
                ' For a one-digit sum such as 7, the prefix is empty and becomes "0", so the total
                ' is 10 and the check digit is 3; input "1" therefore returns "13".
                lTotal = Integer.Parse(l.ToString().Substring(0, Len(l.ToString()) - 1) + "0") + 10 'Removes last digit and rounds up
            Else
                lTotal = l
            End If

            ' An empty invoice number skips the loop, sums to 0 and returns "0".
            lResult = ReferenceNo.ToString() & (lTotal - l)


            Return lResult

        Catch ex As System.Exception
            Return DBNull.Value

        End Try
    End Function
    'TFS: 2250 *******************************
    'TFS: 2682 *******************************

    'TFS 2680
    'Function will return Numeric Value against each Alphabetic Value
    Private Function gf_RFAlpha_Value(pRFValue As String) As Integer

        ' Letters A to Z map to 10 to 35 regardless of case; 36 marks anything else, which
        ' gf_GetRFNumber treats as invalid.
        Select Case pRFValue.ToString.ToUpper
            Case "A"
                Return 10
            Case "B"
                Return 11
            Case "C"
                Return 12
            Case "D"
                Return 13
            Case "E"
                Return 14
            Case "F"
                Return 15
            Case "G"
                Return 16
            Case "H"
                Return 17
            Case "I"
                Return 18
            Case "J"
                Return 19
            Case "K"
                Return 20
            Case "L"
                Return 21
            Case "M"
                Return 22
            Case "N"
                Return 23
            Case "O"
                Return 24
            Case "P"
                Return 25
            Case "Q"
                Return 26
            Case "R"
                Return 27
            Case "S"
                Return 28
            Case "T"
                Return 29
            Case "U"
                Return 30
            Case "V"
                Return 31
            Case "W"
                Return 32
            Case "X"
                Return 33
            Case "Y"
                Return 34
            Case "Z"
                Return 35
            Case Else
                Return 36
        End Select

    End Function

    ''' <summary>
    ''' Builds "RF" plus a check value plus the original invoice number. It returns DBNull for a
    ''' character that is neither a digit nor a letter, or on any failure, such as a digit string
    ''' Double.Parse rejects.
    ''' </summary>
    Public Function gf_GetRFNumber(pInvoiceNo As String) As Object
        Dim lnth As Integer, RFinvoice As String, lInvoiceno As String, lvalue_rf As String,
            lRemainder As Double

        Try
            RFinvoice = ""
            lInvoiceno = ""
            lvalue_rf = ""
            lnth = Len(pInvoiceNo)
            lInvoiceno = pInvoiceNo
            ' Scans from the right over the untouched copy lInvoiceno, so replacing letters in
            ' pInvoiceNo with two-digit values doesn't shift the positions read. Replace swaps
            ' every occurrence of that letter at once.
            For i As Integer = 1 To lnth
                lvalue_rf = Mid(lInvoiceno, lnth, 1)
                lnth = lnth - 1
                If Not IsNumeric(lvalue_rf) Then
                    If gf_RFAlpha_Value(lvalue_rf) = 36 Then
                        Return DBNull.Value
                    End If
                    pInvoiceNo = pInvoiceNo.ToString().Replace(lvalue_rf, gf_RFAlpha_Value(lvalue_rf))

                End If
            Next

            RFinvoice = pInvoiceNo & "271500"
            ' For "1", "1271500" mod 97 is 24, so the check value is 98 − 24 = 74 and the result
            ' is "RF741".
            lRemainder = Double.Parse(RFinvoice) Mod 97

            ' The original text, letters included, follows the check value.
            RFinvoice = "RF" & (98 - lRemainder) & lInvoiceno

            Return RFinvoice
        Catch ex As System.Exception
            Return DBNull.Value
        End Try


    End Function
    'TFS 2680 
    'TFS: 2682 *******************************

End Module
