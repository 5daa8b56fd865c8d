' Translates the text a user sees for a report filter field into the code the database stores for
' that field. gf_GetFieldValue picks a branch by the trimmed, upper-cased field name. It then maps
' the display text to a code string: yes/no and billable flags become "-1" or "0", status and type
' lists become small numbers or letters, and two fields are resolved by a lookup query. Several
' branches compare against labels held in the web session, so a current HttpContext with those
' session entries is needed. Unknown field names, and any exception, leave the text unchanged.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


Partial Public Module mdlReports
    ''' <summary>
    ''' Both parameters are ByRef, but neither is assigned, so the caller's variables are not
    ''' changed. The result is declared Object, but each path sets it to a String. Example:
    ''' FieldName " tebill " with Value "Billable" trims and upper-cases to TEBILL and returns "-1".
    ''' </summary>
    Public Function gf_GetFieldValue(ByRef FieldName As String, ByRef Value As String) As Object
        Dim lValue As String = ""
        Try
            ' Field names are matched after Trim and ToUpper, which is why later labels are
            ' written as "Name".ToUpper: the comparison is against upper-case text. A Nothing
            ' FieldName throws here, and the Catch then returns Value.
            Select Case FieldName.Trim.ToUpper
                Case "PAYMETHOD"
                    Select Case Value
                        ' The check label is read from the session at call time and tested before
                        ' the fixed names. If that label ever equals one of them, such as "Cash",
                        ' this first branch wins and "1" is returned.
                        Case System.Web.HttpContext.Current.Session("CMainCheck")
                            lValue = "1"
                        Case "Cash"
                            lValue = "2"
                        Case "Credit"
                            lValue = "3"
                        Case "Writeoff"
                            lValue = "4"
                        Case "Other"
                            lValue = "5"
                        Case "Debit"
                            lValue = "6"
                        Case "Credit Card"
                            lValue = "7"
                        Case "EFT"
                            lValue = "8"
                        Case "Money Order"
                            lValue = "9"
                        Case "Use Retainer"
                            ' Codes are strings, not a numeric sequence: "Use Retainer" gives the
                            ' letter A and NSF gives "11", so callers must not treat them as
                            ' consecutive integers.
                            lValue = "A"
                        Case "NSF"
                            lValue = "11"
                        Case Else
                            ' Any payment method not listed above returns "0".
                            lValue = "0"
                    End Select
                Case "TEBILL"
                    ' Billable flags accept either "Billable" or "Yes" as true and return "-1",
                    ' the integer value of True in Visual Basic. Any other text, such as "No",
                    ' gives "0". The same rule is repeated for the activity, expense and
                    ' ELBillable fields below.
                    If Value = "Billable" Or Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "ActivityBillable".ToUpper
                    If Value = "Billable" Or Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "ExpBillable".ToUpper
                    If Value = "Billable" Or Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "ELBillable".ToUpper
                    If Value = "Billable" Or Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "ELBilled".ToUpper
                    ' This billed status maps to the letter codes P and N rather than -1/0, and
                    ' only the exact text "Billed" yields P.
                    If Value = "Billed" Then
                        lValue = "P"
                    Else
                        lValue = "N"
                    End If
                Case "ELPosted".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "PayRetainer".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "TEBillStatus".ToUpper
                    If Value = "Billed" Then
                        lValue = "P"
                    Else
                        lValue = "N"
                    End If
                Case "TEXtraWork".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "TEPosted".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "TEOT".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "TEOT".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "IsInActive".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "ApprovalStatus".ToUpper
                    ' Unknown approval texts fall back to "0", the same code as "No Status".
                    Select Case Value
                        Case "No Status"
                            lValue = "0"
                        Case "Submitted"
                            lValue = "1"
                        Case "Approved"
                            lValue = "2"
                        Case "Forwarded"
                            lValue = "3"
                        Case "Rejected"
                            lValue = "4"
                        Case Else
                            lValue = "0"
                    End Select
                Case "TEMemoExists".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "IsSub".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "AccountTypeID".ToUpper
                    ' The display name is turned into its ID by a scalar query on the connection
                    ' stored in the session under CnGlobal. Single quotes are doubled before
                    ' concatenation, so a name like O'Neil is sent as 'O''Neil'. If the query, or
                    ' the conversion of its result to String, throws, the Catch returns the
                    ' original name instead of an ID.
                    lValue = gf_ExecuteQueryScalar("SELECT AccountTypeID FROM AccountTypeList WHERE AccountTypeName='" & Replace(Value, "'", "''") & "';", HttpContext.Current.Session("CnGlobal"))
                Case "JType".ToUpper
                    ' Uses the same lookup pattern as AccountTypeID, keyed on the journal type
                    ' description.
                    lValue = gf_ExecuteQueryScalar("SELECT JType FROM ProjectJournaltype WHERE Description='" & Replace(Value, "'", "''") & "';", HttpContext.Current.Session("CnGlobal"))
                Case "isLateFeeInvoice".ToUpper
                    If Value = "Yes" Then
                        lValue = "-1"
                    Else
                        lValue = "0"
                    End If
                Case "ENTRYTYPE"
                    ' Entry types map to "0" through "17". Case Else also gives "0", so an unknown
                    ' type cannot be told apart from "Employees" in the result.
                    Select Case Value
                        Case "Employees"
                            lValue = "0"
                        Case "Vendors"
                            lValue = "1"
                        Case "Clients"
                            lValue = "2"
                        Case "Projects"
                            lValue = "3"
                        Case "Activities"
                            lValue = "4"
                        Case "ExpenseCodes"
                            lValue = "5"
                        Case "Accounts"
                            lValue = "6"
                        Case "ExpenseLog"
                            lValue = "7"
                        Case "TimeEntries"
                            lValue = "8"
                        Case "Invoices"
                            lValue = "9"
                        Case "Payments"
                            lValue = "10"
                        Case "VendorBill"
                            lValue = "11"
                        Case "Estimates"
                            lValue = "12"
                        Case "All"
                            lValue = "13"
                        Case "CreditMemo"
                            lValue = "14"
                        Case "Purchase Order"
                            lValue = "15"
                        Case "PTO"
                            lValue = "16"
                        Case "General"
                            lValue = "17"
                        Case Else
                            lValue = "0"
                    End Select
                Case "PRIORITY"
                    ' This list has no Case Else, so any text other than High, Medium or Low
                    ' leaves lValue at its initial value instead of a fallback code.
                    Select Case Value
                        Case "High"
                            lValue = "0"
                        Case "Medium"
                            lValue = "1"
                        Case "Low"
                            lValue = "2"
                    End Select
                Case "WORKFLOWACTION"
                    ' Unknown actions return "0", the same code as "UnSubmit".
                    Select Case Value
                        Case "UnSubmit"
                            lValue = "0"
                        Case "Submit"
                            lValue = "1"
                        Case "Approve"
                            lValue = "2"
                        Case "Forward"
                            lValue = "3"
                        Case "Reject"
                            lValue = "4"
                        Case "UnApprove"
                            lValue = "5"
                        Case Else
                            lValue = "0"
                    End Select
                Case "TRANSACTIONTYPE"
                    Select Case Value
                        ' As with PAYMETHOD, the session's check label is tried first and maps to
                        ' "0". An unmatched transaction type also returns "0", so the two cannot
                        ' be told apart from the result.
                        Case HttpContext.Current.Session("CMainCheck")
                            lValue = "0"
                        Case "EFT"
                            lValue = "1"
                        Case "Transfer"
                            lValue = "2"
                        Case "Deposit "
                            lValue = "3"
                        Case "BillPay"
                            lValue = "4"
                        Case "GENJRNL"
                            lValue = "5"
                        Case "Bill"
                            lValue = "6"
                        Case "BillCredit "
                            lValue = "7"
                        Case "CREDMEMO "
                            lValue = "8"
                        Case "CCCHARGE"
                            lValue = "9"
                        Case "CCCREDIT"
                            lValue = "10"
                        Case "Discount"
                            lValue = "11"
                        Case "Invoice"
                            lValue = "12"
                        Case "ITEMRCPT"
                            lValue = "13"
                        Case "LIABCHK"
                            lValue = "14"
                        Case "PAYCHK"
                            lValue = "15"
                        Case "Payment"
                            lValue = "16"
                        Case "STMTCHG"
                            lValue = "17"
                        Case "RCPT"
                            lValue = "18"
                        Case "TAXPMT"
                            lValue = "19"
                        Case "MNLINV"
                            lValue = "20"
                        Case "OTHER"
                            lValue = "21"
                        Case Else
                            lValue = "0"
                    End Select
                Case "PRINTSTATUS"
                    Select Case Value
                        ' The expected text here is "YES", while the other yes/no fields test
                        ' "Yes".
                        Case "YES"
                            lValue = "-1"
                        Case Else
                            lValue = "0"
                    End Select
                ' Payee and depositor share one mapping, driven by the custom labels stored in the
                ' session for vendors, employees and clients. Because the vendor label and Case
                ' Else both return "0", a value that matches none of the labels is treated the
                ' same as the vendor label.
                Case "PAYEETYPE", "DEPOSITORTYPE"
                    Select Case Value
                        Case HttpContext.Current.Session("VNDRCustonLabel")
                            lValue = "0"
                        Case HttpContext.Current.Session("gs_Employee_CusLabels_0")
                            lValue = "1"
                        Case HttpContext.Current.Session("Client_CustomLabel")
                            lValue = "2"
                        Case Else
                            lValue = "0"
                    End Select
                ' The three TE flag fields and the three EL flag fields share one yes/no rule.
                Case "TEFLAG1", "TEFLAG2", "TEFLAG3", "ELFLAG1", "ELFLAG2", "ELFLAG3"
                    Select Case Value
                        Case "Yes"
                            lValue = "-1"
                        Case Else
                            lValue = "0"
                    End Select
                Case "DataTbl".ToUpper
                    ' Anything other than the exact text "Time Entry" selects "EL".
                    Select Case Value
                        Case "Time Entry"
                            lValue = "TE"
                        Case Else
                            lValue = "EL"
                    End Select
                Case "ExpType".ToUpper
                    ' Unmatched expense types get "2" rather than "0", so "0" here means only
                    ' "Other Charge Item".
                    Select Case Value
                        Case "Other Charge Item"
                            lValue = "0"
                        Case "Inventory"
                            lValue = "1"
                        Case Else
                            lValue = "2"
                    End Select
                Case Else
                    ' Fields with no mapping pass the text through unchanged, so callers can send
                    ' every filter field through this function.
                    lValue = Value
            End Select
            ' Assigning to the function name sets the return value, and execution then leaves the
            ' Try normally.
            gf_GetFieldValue = lValue
        Catch ex As Exception
            ' Any exception while mapping returns the caller's original text. A failed lookup
            ' therefore quietly falls back to the display value instead of raising an error.
            gf_GetFieldValue = Value
        End Try
    End Function

End Module
