' Accounts-payable helpers that read session values (data provider, connection, report path) and
' run queries through gf_ExecuteQueryScalar. gf_AccountBalance nets debits against credits across
' AR and AP detail rows. gf_GET_RFNumber builds an RF payment reference, using ff_RFAlpha_Value to
' turn letters into digits. gp_Journal prints one transaction's journal, and gf_IsReimbursableVB
' reads a vendor bill flag. SQL is built per provider: "SQL" gets ISNULL and quoted values, while
' any other provider gets IIF, # date delimiters and {guid {...}} literals.
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Module mdlAP

    ''' <summary>
    ''' Returns debits minus credits for pAccountID, with the sign flipped for credit accounts. When
    ''' pDateFrom is given, only earlier rows count. On error it logs and returns 0.
    ''' </summary>
    Public Function gf_AccountBalance(ByRef pAccountID As String, Optional ByVal pDateFrom As Date = Nothing) As Double
        'This function calculates THE ACCOUNT'S BALANCE
        Try
            Dim lsAmount As String
            Dim lsSQLString As String
            Dim ldBalance As Double

            lsSQLString = "SELECT   "
            If UCase(Current.Session("gs_DataProvider")) = "SQL" Then
                lsSQLString &= " ISNULL(SUM(DebitAmount),0)-ISNULL(SUM(CreditAmount),0) AS [Balance] "
            Else
                lsSQLString &= " IIF(ISNULL(SUM(DebitAmount)),0,SUM(DebitAmount))-IIF(ISNULL(SUM(CreditAmount)),0,SUM(CreditAmount)) AS [Balance] "
            End If
            ' UNION ALL keeps identical rows from both tables, so each one is summed.
            lsSQLString &= " FROM (SELECT ThisAccountID AS AccountID,DebitAmount,CreditAmount FROM ARTransactionDetails WHERE 1=1 "
            If pAccountID <> "" Then
                lsSQLString &= " AND ThisAccountID='" & Replace(pAccountID, "'", "''") & "' "
            End If
            ' The date filter is strictly before pDateFrom, so the result is the opening balance
            ' on that date.
            If pDateFrom <> Nothing Then

                If UCase(Current.Session("gs_DataProvider")) = "SQL" Then
                    lsSQLString &= " AND TransactionDate<'" & MakeUSDATE(pDateFrom, False) & "'"
                Else
                    lsSQLString &= " AND TransactionDate<#" & MakeUSDATE(pDateFrom, False) & "#"
                End If


            End If
            lsSQLString &= " UNION ALL SELECT ThisAccountID AS AccountID,DebitAmount,CreditAmount FROM APTransactionDetails WHERE 1=1 "
            If pAccountID <> "" Then
                lsSQLString &= " AND ThisAccountID='" & Replace(pAccountID, "'", "''") & "' "
            End If
            If pDateFrom <> Nothing Then

                If UCase(Current.Session("gs_DataProvider")) = "SQL" Then
                    lsSQLString &= " AND TransactionDate<'" & MakeUSDATE(pDateFrom, False) & "'"
                Else
                    lsSQLString &= " AND TransactionDate<#" & MakeUSDATE(pDateFrom, False) & "#"
                End If


            End If
            lsSQLString &= " ) TT"
            ' Without an account filter no GROUP BY is added, giving one total over all accounts.
            If pAccountID <> "" Then
                lsSQLString &= " GROUP BY AccountID;"
            End If
            lsAmount = gf_ExecuteQueryScalar(lsSQLString, Current.Session("cnGlobal"))
            ' An empty result leaves ldBalance at 0.
            If lsAmount <> "" Then
                ldBalance = CDbl(lsAmount)
            End If
            'check if account is a credit account
            If gf_IsCreditOrDebitAccount("", False, pAccountID) = "CREDIT" Then ldBalance *= -1
            gf_AccountBalance = ldBalance
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function
    ''' <summary>
    ''' Letters become two-digit numbers and the fixed suffix is appended. The check digits are 98
    ''' minus the remainder mod 97, padded to two. For "12": 12271500 mod 97 = 30, giving "RF6812".
    ''' A character that is neither digit nor letter, or a parse failure, returns DBNull.Value.
    ''' </summary>
    Public Function gf_GET_RFNumber(ByVal InvoiceNo)

        Try


            Dim iX As Integer, mTempS As String, iL As Integer
            Dim fResult As String
            Dim mNumbers As String
            Dim fRemainder As Double

            iL = Len(InvoiceNo)
            mNumbers = InvoiceNo

            ' The For bound is fixed at the start, so the loop visits every character from last to
            ' first even though iL shrinks.
            For iX = 1 To iL

                mTempS = Mid(mNumbers, iL, 1)

                iL = iL - 1
                If Not IsNumeric(mTempS) Then

                    If ff_RFAlpha_Value(mTempS) = 36 Then

                        Return DBNull.Value
                    Else
                        ' Replace swaps every occurrence of that letter at once.
                        InvoiceNo = InvoiceNo.ToString.Replace(mTempS, ff_RFAlpha_Value(mTempS))
                    End If


                End If

            Next iX
            '13.01.2020 all the number + GB (2715) and 00

            fResult = InvoiceNo & "271500" 'GB (2715)  ===> G =16  B =11 ,2715

            fRemainder = Decimal.Parse(fResult) Mod 97 '19227923890827378x00 mod 97

            ' mNumbers holds the unconverted input, so the reference keeps the original letters.
            fResult = "RF" & CStr(98 - fRemainder).PadLeft(2, "0"c) & mNumbers

            Return fResult

        Catch ex As Exception
            Return DBNull.Value

        End Try


    End Function
    ''' <summary>
    ''' Maps A–Z, case-insensitively, to 10–35. Anything else gives 36, which gf_GET_RFNumber treats
    ''' as invalid.
    ''' </summary>
    Private Function ff_RFAlpha_Value(ByVal RfValue) As Object

        Dim mCASE_Field As String = RfValue.ToString.ToUpper

        Select Case mCASE_Field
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
    ''' Prints the journal report filtered to one transaction ID. An empty ID does nothing, and
    ''' errors are logged.
    ''' </summary>
    Public Sub gp_Journal(ByVal pID As String)

        Try
            If pID = "" Then Exit Sub
            Dim lsReportPath As String
            Dim lsCriteria As String
            Dim lasParamName(0), lasParamValue(0) As String

            lasParamName = New String(0) {}
            lasParamValue = New String(0) {}

            '8 Nov 2013
            lsCriteria = "{TransactionDetail.AcTransactionID} = '{" & pID & "}'"


            lsReportPath = Current.Session("ReportsPath") & "Accounts Payable\Journal.rpl"

            ' Each parameter array holds one unset element.
            gp_PrintReportNET("PV", lsReportPath, lsCriteria, 0, lasParamName, lasParamValue, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when IsSystem reads "-1". Any other value, including an empty result,
    ''' gives False.
    ''' </summary>
    Public Function gf_IsReimbursableVB(ByVal vbID As String) As Boolean
        Dim IsSystem As String
        ' The ID is quoted as a string for the SQL provider and as a {guid {...}} literal
        ' otherwise.
        Dim sSQL As String = "Select IsSystem From VendorBill Where VendorBillID=" & If(Current.Session("gs_DataProvider").ToUpper = "SQL", "'" & Replace(vbID, "'", "''") & "'", "{guid {" & Replace(vbID, "'", "''") & "}}")
        IsSystem = gf_ExecuteQueryScalar(sSQL, Current.Session("cnGlobal"))
        If IsSystem = "-1" Then
            Return True
        Else
            Return False

        End If

    End Function

End Module
