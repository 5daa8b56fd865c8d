Imports System
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail.SmtpMail
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Math
Partial Public Module mdlAP


    ''' <summary>
    ''' Copies check numbers from CheckDetails into the Ref column of matching AP rows in three
    ''' updates. The first updates the header, joined on CheckID. The second updates detail lines of
    ''' type 20, and the third updates detail lines of type 0 or 4, both joined on APTransactionID.
    ''' An empty pAPTransactionID applies the updates to every joined row, not just one transaction.
    ''' Any exception ends the method silently, so the updates after the failing one do not run.
    ''' </summary>
    Public Sub gp_UpdateRefNumber(Optional ByVal pAPTransactionID As String = "")
        Dim ls_SQLString As String

        Try
            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ' Jet accepts UPDATE ... INNER JOIN ... SET. The other branch uses the UPDATE ...
                ' SET ... FROM ... JOIN form instead.
                ls_SQLString = "UPDATE APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID=CheckDetails.CheckID "
                ls_SQLString = ls_SQLString & "SET APTransactionTable.Ref=CheckDetails.CheckNumber "
                ' Under Jet the ID is placed inside a GUID literal; under other providers it is
                ' quoted with single quotes doubled.
                If pAPTransactionID <> "" Then ls_SQLString = ls_SQLString & " WHERE APTransactionTable.APTransactionID={guid {" & pAPTransactionID & "}}"
            Else
                ls_SQLString = "UPDATE APTransactionTable SET APTransactionTable.Ref = CheckDetails.CheckNumber "
                ls_SQLString = ls_SQLString & "FROM APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID=CheckDetails.CheckID"
                If pAPTransactionID <> "" Then ls_SQLString = ls_SQLString & " WHERE APTransactionTable.APTransactionID='" & Replace(pAPTransactionID, "'", "''") & "'"
            End If
            ' The connection is passed straight from the session without DirectCast, unlike the
            ' methods in APWriteChecks.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQLString)


            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ls_SQLString = "UPDATE APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID "
                ' Only detail lines with TransactionType 20 get the check number in this pass; the
                ' numeric value is concatenated into the SQL text.
                ls_SQLString = ls_SQLString & "SET APTransactionDetails.Ref=CheckDetails.CheckNumber WHERE  APTransactionDetails.TransactionType=" & 20
                If pAPTransactionID <> "" Then ls_SQLString = ls_SQLString & " AND APTransactionDetails.APTransactionID={guid {" & pAPTransactionID & "}}"
            Else
                ls_SQLString = "UPDATE APTransactionDetails SET APTransactionDetails.Ref = CheckDetails.CheckNumber "
                ls_SQLString = ls_SQLString & "FROM APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID  WHERE  APTransactionDetails.TransactionType=" & 20
                If pAPTransactionID <> "" Then ls_SQLString = ls_SQLString & " AND APTransactionDetails.APTransactionID='" & Replace(pAPTransactionID, "'", "''") & "'"

            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQLString)


            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ls_SQLString = "UPDATE APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID "
                ' The third pass covers detail lines of type 0 or type 4. Types other than 0, 4
                ' and 20 keep their existing Ref.
                ls_SQLString = ls_SQLString & "SET APTransactionDetails.Ref=CheckDetails.CheckNumber WHERE  ( APTransactionDetails.TransactionType=" & 0 & " OR APTransactionDetails.TransactionType = " & 4 & " ) "

                If pAPTransactionID <> "" Then ls_SQLString = ls_SQLString & " AND APTransactionDetails.APTransactionID={guid {" & pAPTransactionID & "}}"
            Else
                ls_SQLString = "UPDATE APTransactionDetails SET APTransactionDetails.Ref = CheckDetails.CheckNumber "
                ls_SQLString = ls_SQLString & "FROM APTransactionDetails INNER JOIN CheckDetails ON APTransactionDetails.APTransactionID=CheckDetails.APTransactionID  WHERE ( APTransactionDetails.TransactionType=" & 0 & " OR APTransactionDetails.TransactionType = " & 4 & " ) "
                If pAPTransactionID <> "" Then ls_SQLString = ls_SQLString & " AND APTransactionDetails.APTransactionID='" & Replace(pAPTransactionID, "'", "''") & "'"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQLString)


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Get mode returns a candidate check number for an account. If LastJournalEntryNumber holds a
    ''' value, gf_GetNewRefNum derives the next number from it. Otherwise the per-account print
    ''' setting is used as is, with "0" becoming "1". Save mode writes ls_CheckNo back to
    ''' LastJournalEntryNumber. Both modes work on the same ByRef variable, so a single call can get
    ''' and then save.
    ''' </summary>
    Public Sub gp_GetSaveCheckNumber(ByRef ls_CheckNo As String, Optional ByVal lb_Get As Boolean = True, Optional ByVal lb_Save As Boolean = False, Optional ByVal ls_AccountID As String = "")
        Dim ls_Check As String
        Dim ls_SQLstring As String
        Dim lb_IsNumber As Boolean
        If lb_Get = True Then

            ' Appending "" makes a Nothing result an empty string, so Trim below can be called on
            ' it.
            ls_Check = gf_ExecuteQueryScalar("SELECT LastJournalEntryNumber FROM AccountList WHERE AccountID='" & Replace(ls_AccountID, "'", "''") & "'", HttpContext.Current.Session("cnGlobal")) & ""

            If ls_Check.Trim = "" Then
                Dim ls_NextCheckNo As String
                ' The fallback setting key is built from the account ID, and the value read there
                ' is returned without being incremented.
                ls_NextCheckNo = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "PRINT_CHECKS_" & ls_AccountID & "_PRINTCHECK_LASTNUMBER_USED", 0)
                If (ls_NextCheckNo = "0") Then
                    ls_CheckNo = "1"
                Else
                    ls_CheckNo = ls_NextCheckNo
                End If
            Else
                ls_CheckNo = gf_GetNewRefNum(ls_Check)
            End If
        End If
        If lb_Save = True Then
            lb_IsNumber = True
            ' The scan stops at the first numeric character. The number is saved only if such a
            ' character exists: "A12" is written, while "ABC" or an empty string is not.
            For inti As Integer = 0 To ls_CheckNo.Length - 1
                If IsNumeric(ls_CheckNo.Chars(inti)) Then
                    lb_IsNumber = False
                    Exit For
                End If
            Next
            If lb_IsNumber = False Then

                ls_SQLstring = "UPDATE AccountList SET  LastJournalEntryNumber ='" & Replace(ls_CheckNo, "'", "''") & "' WHERE AccountID='" & Replace(ls_AccountID, "'", "''") & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQLstring)
            End If
        End If
    End Sub

    Public Function gf_IsDuplicateCheckNo(pCheckNo As String, pAccountD As String, Optional ByVal pNumber As Integer = 0) As Boolean
        Try


            ' The literal "To Print" is never reported as a duplicate.
            If pCheckNo = "To Print" Then
                Return False
            Else

                ' Counts existing checks with this number, limited to one parent account when
                ' pAccountD is not empty. The result is True only when the count exceeds pNumber.
                ' With pNumber 1, a count of 1 returns False and a count of 2 returns True. Val
                ' turns an empty result into 0, and any exception also returns False.
                If Val(gf_ExecuteQueryScalar("SELECT COUNT(C.CheckID)  FROM CheckDetails C INNER JOIN APTransactionTable AP ON AP.APTransactionID=C.APTransactionID" _
                                                        & " WHERE C.CheckNumber='" & Replace(pCheckNo, "'", "''") & "'" & If(pAccountD <> "", " AND AP.ParentAccountID='" & Replace(pAccountD, "'", "''") & "'", ""), HttpContext.Current.Session("cnGlobal")) & "") > pNumber Then
                    Return True
                Else
                    Return False
                End If

            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one UNION query that returns a single column, ID, from the active Employee and Client
    ''' tables and from ClientContact. Each row is a " |. "-separated string of display text,
    ''' company, label kind, source ID and party type. IsSub separates vendors from employees. UNION
    ''' removes identical strings. The table is stored in Session("WriteCheckPayee"), and any
    ''' exception is swallowed, leaving the previous session value in place.
    ''' </summary>
    Public Sub gp_FillPayee()
        Dim lds_Payee As DataTable
        Dim ls_SQLstring As String
        Try
            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                ' Jet concatenates with & and uses IIf(IsNull(...)) for null names. The non-Jet
                ' branch uses + with ISNULL to do the same.
                ls_SQLstring = "SELECT   [EmpCompany] & ' |. ' & [EmpCompany] & ' |. ' & 'Vendor Company' & ' |. ' & [EmployeeID] & ' |. Vendor ' AS ID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND EmpCompany IS NOT NULL AND EmpCompany <>'' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ' Concatenating first name, a space and last name yields exactly ' ' only when
                ' both are empty or null. The <> ' ' test therefore keeps any record with at least
                ' one name part, for example "<first> <last> |. <company> |. Vendor Name |. <id>
                ' |. Vendor ".
                ls_SQLstring = ls_SQLstring & "SELECT IIf(IsNull(EMPFName),'',EMPFName) + ' ' + IIf(IsNull(EMPLName),'',EMPLName) & ' |. ' & [EmpCompany] & ' |. ' & 'Vendor Name' & ' |. ' & [EmployeeID] & ' |. Vendor ' AS ID FROM Employee WHERE IsSub <> 0 AND Status='Active'  AND  IIf(IsNull(EMPFName),'',EMPFName) & ' ' & IIf(IsNull(EMPLName),'',EMPLName)<>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ' In the Jet branch an ID-labelled row appears only when the record has neither a
                ' company nor a name, so it is shown by its ID alone.
                ls_SQLstring = ls_SQLstring & "SELECT  EmployeeID & ' |. ' & [EmpCompany] & ' |. ' & 'Vendor ID' & ' |. ' & [EmployeeID] & ' |. Vendor ' AS ID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND (EmpCompany IS NULL OR EmpCompany ='') AND  IIf(IsNull(EMPFName),'',EMPFName) & ' ' & IIf(IsNull(EMPLName),'',EMPLName)=' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT  IIf(IsNull(EMPFName),'',EMPFName) + ' ' + IIf(IsNull(EMPLName),'',EMPLName) & ' |. ' & [EmpCompany] & ' |. ' & 'Employee Name' & ' |. ' & [EmployeeID] & ' |. Employee ' as ID FROM Employee WHERE IsSub = 0 AND Status='Active'  AND IIf(IsNull(EMPFName),'',EMPFName) & ' ' & IIf(IsNull(EMPLName),'',EMPLName)<>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT  EmployeeID & ' |. ' & [EmpCompany] & ' |. ' & 'Employee ID' & ' |. ' & [EmployeeID] & ' |. Employee ' AS ID FROM Employee WHERE IsSub = 0 AND Status='Active' AND (EmpCompany IS NULL OR EmpCompany ='') AND IIf(IsNull(EMPFName),'',EMPFName) & ' ' & IIf(IsNull(EMPLName),'',EMPLName)=' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ClientCompany   & ' |. ' & ClientCompany & ' |. ' & 'Client Company' & ' |. ' & [ClientID] & ' |. Client ' AS ID FROM Client WHERE Status='Active' AND ClientCompany IS NOT NULL AND ClientCompany <>'' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT IIf(IsNull(ClientFName),'',ClientFName) &' ' + IIf(IsNull(ClientLName),'',ClientLName)   & ' |. ' & ClientCompany & ' |. ' & 'Client Name' & ' |. ' & [ClientID] & ' |. Client ' AS ID FROM Client WHERE Status='Active' AND  IIf(IsNull(ClientFName),'',ClientFName) & ' ' & IIf(IsNull(ClientLName),'',ClientLName)<>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ClientID  & ' |. ' & ClientCompany & ' |. ' & 'Client ID' & ' |. ' & [ClientID] & ' |. Client ' AS ID FROM Client WHERE Status='Active' AND (ClientCompany IS NULL  OR ClientCompany='') AND IIf(IsNull(ClientFName),'',ClientFName) & ' ' & IIf(IsNull(ClientLName),'',ClientLName) =' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT CliConCompany   & ' |. ' & CliConCompany & ' |. ' & 'Contact Company' & ' |. ' & [CliConID] & ' |. Client Contact' AS ID FROM ClientContact WHERE CliConCompany IS NOT NULL AND CliConCompany <>'' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT IIf(IsNull(CliConFName),'',CliConFName) + ' ' + IIf(IsNull(CliConLName),'',CliConLName)   & ' |. ' & CliConCompany & ' |. ' & 'Contact Name' & ' |. ' & [CliConID] & ' |. Client Contact' AS ID FROM ClientContact WHERE    IIf(IsNull(CliConFName),'',CliConFName) & ' ' & IIf(IsNull(CliConLName),'',CliConLName) <>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT CliConID  & ' |. ' & CliConCompany & ' |. ' & 'Contact ID' & ' |. ' & [CliConID] & ' |. Client Contact' AS ID FROM ClientContact WHERE   (CliConCompany IS NULL  OR CliConCompany='') AND IIf(IsNull(CliConFName),'',CliConFName) & ' ' & IIf(IsNull(CliConLName),'',CliConLName) =' ' "
            Else

                ls_SQLstring = "SELECT   ISNull(EmpCompany,'') + ' |. ' + ISNull(EmpCompany,'') + ' |. ' + 'Vendor Company' + ' |. ' + EmployeeID  + ' |. Vendor  ' AS ID FROM Employee WHERE IsSub <> 0 AND Status='Active' AND EmpCompany IS NOT NULL AND EmpCompany <>'' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'') + ' |. ' + ISNull(EmpCompany,'') + ' |. ' + 'Vendor Name' + ' |. ' + EmployeeID + ' |. Vendor  ' AS ID FROM Employee WHERE IsSub <> 0 AND Status='Active'  AND  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')<>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ' In this branch the Vendor ID, Employee ID and Client ID rows carry no company or
                ' name condition, so every active record also gets an ID-labelled entry. Contact
                ' ID rows stay conditional in both branches.
                ls_SQLstring = ls_SQLstring & "SELECT  EmployeeID + ' |. ' + ISNull(EmpCompany,'') + ' |. ' + 'Vendor ID' + ' |. ' + EmployeeID + ' |. Vendor  ' AS ID FROM Employee WHERE IsSub <> 0 AND Status='Active' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT  ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'') + ' |. ' + ISNull(EmpCompany,'') + ' |. ' + 'Employee Name' + ' |. ' + EmployeeID + ' |. Employee ' as ID FROM Employee WHERE IsSub = 0 AND Status='Active'  AND ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')<>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT EmployeeID + ' |. ' + ISNull(EmpCompany,'') + ' |. ' + 'Employee ID' + ' |. ' + EmployeeID + ' |. Employee ' AS ID FROM Employee WHERE IsSub = 0 AND Status='Active' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ISNull(ClientCompany,'')   + ' |. ' + ISNull(ClientCompany,'') + ' |. ' + 'Client Company' + ' |. ' + ClientID + ' |. Client ' AS ID FROM Client WHERE Status='Active' AND ClientCompany IS NOT NULL AND ClientCompany <>'' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')   + ' |. ' + ISNull(ClientCompany,'') + ' |. ' + 'Client Name' + ' |. ' + ClientID + ' |. Client ' AS ID FROM Client WHERE Status='Active' AND  ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')<>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ClientID  + ' |. ' + ISNull(ClientCompany,'') + ' |. ' + 'Client ID' + ' |. ' + ClientID + ' |. Client ' AS ID FROM Client WHERE Status='Active' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT  ISNull(CliConCompany,'')   + ' |. ' +  ISNull(CliConCompany,'') + ' |. ' + 'Contact Company' + ' |. ' + CliConID + ' |. Client Contact'  AS ID FROM ClientContact WHERE CliConCompany IS NOT NULL AND CliConCompany <>'' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'')   + ' |. ' +  ISNull(CliConCompany,'') + ' |. ' + 'Contact Name' + ' |. ' + CliConID + ' |. Client Contact' AS ID FROM ClientContact WHERE    ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'') <>' ' "
                ls_SQLstring = ls_SQLstring & "UNION "
                ls_SQLstring = ls_SQLstring & "SELECT CliConID  + ' |. ' +  ISNull(CliConCompany,'') + ' |. ' + 'Contact ID' + ' |. ' + CliConID + ' |. Client Contact' AS ID FROM ClientContact WHERE   (CliConCompany IS NULL  OR CliConCompany='') AND ISNull(CliConFName,'') + ' ' + ISNull(CliConLName,'') =' ' "
            End If


            lds_Payee = New DataTable
            HttpContext.Current.Session("WriteCheckPayee") = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQLstring)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same get/save pattern as gp_GetSaveCheckNumber, but with the global ENTRY_NUMBER
    ''' setting. Get returns "1" when the setting is blank; otherwise it returns gf_GetNewRefNum of
    ''' the stored value. Save writes ls_EntryNo back only if it contains a numeric character.
    ''' CreateGeneralJournalEntries calls get before writing its entries and save afterwards.
    ''' Exceptions are swallowed, leaving ls_EntryNo as it was.
    ''' </summary>
    Public Sub gp_GetSaveEntryNumber(ByRef ls_EntryNo As String, Optional ByVal lb_Get As Boolean = True, Optional ByVal lb_Save As Boolean = False)
        Dim ls_Entry As String
        Dim lb_IsNumber As Boolean

        Try

            If lb_Get = True Then


                ls_Entry = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "ENTRY_NUMBER", "")


                If ls_Entry.Trim = "" Then
                    ls_EntryNo = "1"
                Else

                    ls_EntryNo = gf_GetNewRefNum(ls_Entry)
                End If
            End If
            If lb_Save = True Then
                lb_IsNumber = True
                For inti As Integer = 0 To ls_EntryNo.Length - 1
                    If IsNumeric(ls_EntryNo.Chars(inti)) Then
                        lb_IsNumber = False
                        Exit For
                    End If
                Next
                If lb_IsNumber = False Then
                    gf_WriteSettings(HttpContext.Current.Session("cnGlobal"), "ENTRY_NUMBER", ls_EntryNo)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    Public Function GetPaymentAccounts(ByVal paymentMethod As String, ByVal acctDisplayType As String) As DataTable
        Dim strSQL As String
        Dim accountType As String
        Try

            accountType = ""
            ' Only "1" maps to credit card accounts; any other payment method value, including
            ' empty, maps to bank accounts.
            If paymentMethod = "1" Then accountType = "Credit Card" Else accountType = "Bank"

            strSQL = PaymentAccountsSQL(paymentMethod, acctDisplayType, accountType)

            ' The query text comes from PaymentAccountsSQL. After logging an exception, the
            ' function falls through to return Nothing, so callers must handle a null table.
            Return gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), strSQL)

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' With no declared return type, this returns Object. The per-user DISPLAY_ACCOUNTBYNAME
    ''' setting, defaulting to "-1", chooses between the name alone and "ID . name". For example, ID
    ''' "1000" and name "Checking" give "1000 . Checking". OverRideDisplay forces the combined form
    ''' regardless of the setting.
    ''' </summary>
    Public Function GetAccountDisplayName(ByVal pAccountID As String, Optional OverRideDisplay As Boolean = False)
        Dim accountName, OverrideBoolValue, strSQL As String
        Try
            ' The ID is trimmed before it is used in the query and in the returned text.
            pAccountID = pAccountID.Trim
            strSQL = "SELECT AccountName FROM AccountList WHERE AccountID='" & Replace(pAccountID, "'", "''") & "';"
            accountName = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))
            OverrideBoolValue = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, HttpContext.Current.Session("gs_UserID").ToUpper)
            If OverRideDisplay Then
                Return pAccountID & " . " & accountName
            End If

            If OverrideBoolValue = "-1" Then 'get just the account name
                Return accountName
            Else 'get the number and name
                Return pAccountID & " . " & accountName
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try

        ' This is reached only after a logged exception, and returns the ID, trimmed if the
        ' failure happened after the trim.
        Return pAccountID
    End Function

    Public Function gf_GetAccountTypeofAccount(ByVal pAccountID As String)
        Dim ls_strSQL As String
        Try
            ls_strSQL = "SELECT AccountTypeID FROM AccountList WHERE AccountID='" & Replace(pAccountID, "'", "''") & "';"
            ' Returns the raw scalar result; "" is returned only after a logged exception.
            Return gf_ExecuteQueryScalar(ls_strSQL, HttpContext.Current.Session("cnGlobal"))

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
        Return ""
    End Function

    Public Function gf_GetAccountTypeNameofAccount(ByVal pAccountID As String)
        Dim ls_strSQL As String
        Try
            ' Joins to AccountTypeList to return the type's name, rather than the type ID returned
            ' by gf_GetAccountTypeofAccount.
            ls_strSQL = "SELECT AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID WHERE AccountID='" & Replace(pAccountID, "'", "''") & "';"
            Return gf_ExecuteQueryScalar(ls_strSQL, HttpContext.Current.Session("cnGlobal"))

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Fills Session("BankAccountsAP") with "ID . name | type name" strings for active accounts.
    ''' Account types 10 and 0 and the session's undeposited-funds account are always excluded.
    ''' pAccountID, when given, is also excluded. A type filter other than -1 limits the list to
    ''' that type, and for type 12 account 12010 is also left out. The sort order comes from
    ''' gf_SetAccountOrderBy(False).
    ''' </summary>
    Public Sub gp_fillBankAccount(Optional ByVal pAccountID As String = "", Optional ByVal pAccountTypeID As Integer = -1, Optional ByVal pGetBalance As Boolean = False, Optional ByVal filteroption As Integer = 0)
        Dim ls_SQLstring As String

        ls_SQLstring = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID "
        ls_SQLstring = ls_SQLstring & "FROM AccountList "
        ls_SQLstring = ls_SQLstring & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        ls_SQLstring = ls_SQLstring & " WHERE IsInActive=0"
        ' The undeposited-funds account ID is taken from the session and inserted as is into the
        ' literal.
        ls_SQLstring = ls_SQLstring + (" AND  AccountList.AccountTypeID<>10  AND AccountList.AccountTypeID<>0 AND AccountList.AccountID <> '" & HttpContext.Current.Session("cUnDepositedFundAccount") & "'")
        If pAccountID <> "" Then
            ls_SQLstring = ls_SQLstring & " AND AccountID <> '" & Replace(pAccountID, "'", "''") & "'"
        End If
        If pAccountTypeID <> -1 Then
            ls_SQLstring = ls_SQLstring & " AND AccountList.AccountTypeID = " & pAccountTypeID
            If pAccountTypeID = 12 Then
                ls_SQLstring = ls_SQLstring & " AND AccountList.AccountID <> '12010'"
            End If
        End If
        ls_SQLstring = ls_SQLstring & " ORDER BY "
        ls_SQLstring = ls_SQLstring & gf_SetAccountOrderBy(False)
        ls_SQLstring = ls_SQLstring & ";"

        HttpContext.Current.Session("BankAccountsAP") = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQLstring)

    End Sub

End Module
