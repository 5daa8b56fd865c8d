Imports System.Data.OleDb

''' <summary>mdlAP's members that the check pages call (the same as the Transactions page's own).</summary>
Partial Public Module mdlAP

    ''' <summary>A bill credit's frequency; None (0) is what APTransaction takes as not void.</summary>
    Public Enum BillingFrequency As Short
        None
    End Enum

    ''' <summary>The debit account of a bill's payment line (type 4) in a transaction, or "".</summary>
    Public Function GetDebitAccountID(ByVal apTransactionID As String, ByVal vendorBillID As String) As String
        Dim lb_Jet As Boolean = UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET"
        Dim strSQL As String = "Select MAX(DebitAccountID) From  [APTransactionDetails] WHERE APTransactionID="
        strSQL &= If(lb_Jet, "{guid {" & Guid.Parse(apTransactionID).ToString("D") & "}}", "'{" & Guid.Parse(apTransactionID).ToString("D") & "}'")
        strSQL &= " AND VendorBillID="
        strSQL &= If(lb_Jet, "{guid {" & Guid.Parse(vendorBillID).ToString("D") & "}}", "'{" & Guid.Parse(vendorBillID).ToString("D") & "}'")
        strSQL &= " AND TransactionType=" & 4 & ""
        Return gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
    End Function

    ''' <summary>
    ''' A check amount in words: "1,234.56" gives "One Thousand Two Hundred Thirty Four and 56 /100",
    ''' the cents part right-padded with "*" to 50 characters; digits past two cents are dropped.
    ''' </summary>
    Public Function SpellNumber(ByVal MyNumber As String) As String
        Dim Place() As String = {"", "", " Thousand ", " Million ", " Billion ", " Trillion "}
        Dim Dollars As String = "", Cents As String = "", Temp As String
        Dim DecimalPlace, Count As Integer
        MyNumber = MyNumber.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator, "")
        DecimalPlace = InStr(MyNumber, gs_DecimalSeperator)
        If DecimalPlace > 0 Then
            Cents = Left(Mid(MyNumber, DecimalPlace + 1), 2)
            MyNumber = Trim(Left(MyNumber, DecimalPlace - 1))
        End If
        Count = 1
        While MyNumber <> ""
            Temp = fp_SpellHundreds(Right(MyNumber, 3))
            If Temp <> "" Then Dollars = Temp & Place(Count) & Dollars
            MyNumber = If(Len(MyNumber) > 3, Left(MyNumber, Len(MyNumber) - 3), "")
            Count += 1
        End While
        If Dollars = "" Then Dollars = "zero " Else If Dollars = "One" Then Dollars = "One "
        Cents = If(Cents = "", " and 00/100", " and " & Cents & " /100")
        Return Dollars & Cents.PadRight(50, "*"c)
    End Function

    ''' <summary>Words of a group of up to three digits: "" for zero, "Twenty " for 20, "One Hundred Five" for 105.</summary>
    Private Function fp_SpellHundreds(ByVal MyNumber As String) As String
        Dim Digits() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine"}
        Dim Teens() As String = {"Ten", "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
        Dim Tens() As String = {"", "", "Twenty ", "Thirty ", "Forty ", "Fifty ", "Sixty ", "Seventy ", "Eighty ", "Ninety "}
        Dim Result As String = ""
        If Val(MyNumber) = 0 Then Return ""
        MyNumber = Right("000" & MyNumber, 3)
        If Mid(MyNumber, 1, 1) <> "0" Then Result = Digits(Val(Mid(MyNumber, 1, 1))) & " Hundred "
        If Mid(MyNumber, 2, 1) = "1" Then
            Result &= Teens(Val(Mid(MyNumber, 3, 1)))
        Else
            Result &= Tens(Val(Mid(MyNumber, 2, 1))) & Digits(Val(Mid(MyNumber, 3, 1)))
        End If
        Return Result
    End Function

End Module
