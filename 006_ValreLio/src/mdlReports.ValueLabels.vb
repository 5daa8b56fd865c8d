' Turns stored coded field values into display text for reports. The trimmed, upper-cased field
' name picks a mapping, and the raw value is looked up in it. Most mappings are fixed literals.
' Some take their labels from the current web session, and two fetch a name with a scalar query
' over the session's "CnGlobal" connection. Field names with no case return the value unchanged,
' while several mapped fields give an empty string for codes they don't list. Any exception
' returns the original value.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.Mail

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Partial Public Module mdlReports

    ''' <summary>
    ''' Value is always compared as a string, so "-1", "1" and "P" must match exactly, case
    ''' included. The ByRef arguments are only read, never assigned. pTableName is consulted only
    ''' for PRIORITY, and its default of "" sends PRIORITY to the general 0–2 scale.
    ''' </summary>
    Public Function gp_MakeEasyFieldValue(ByRef FieldName As String, ByRef Value As String, Optional ByVal pTableName As String = "") As Object
        ' The result starts empty, and EXPTYPE, PRIORITY, TRANSACTIONTYPE and DATATBL have no Else
        ' branch. An unlisted code under those fields therefore returns "" rather than the raw
        ' value, for example TRANSACTIONTYPE "22".
        Dim lsValue As String = ""
        Try
            ' Case labels are written as "Name".ToUpper so they compare against the upper-cased
            ' field name. For example, " elBillable" trims and upper-cases to "ELBILLABLE" and
            ' hits the billable case.
            Select Case FieldName.Trim.ToUpper
                Case "EXPTYPE"
                    ' Here a string is compared with Integer case labels, so VB converts the
                    ' string to a number first and "1" matches 1. A non-numeric value such as "x"
                    ' raises a conversion error. The Catch below handles it, and the raw value is
                    ' returned.
                    Select Case Value
                        Case 0
                            lsValue = "Other Charge-Item"
                        Case 1
                            lsValue = "Inventory"
                        Case 2
                            lsValue = "Non-Inventory"
                    End Select
                Case "PAYMETHOD"
                    Select Case Value
                        Case "1"
                            ' Code 1 uses the check-method label kept in the session under
                            ' "CMainCheck", so the text follows whatever the session holds.
                            lsValue = HttpContext.Current.Session.Item("CMainCheck")
                        Case "2"
                            lsValue = "Cash"
                        Case "3"
                            lsValue = "Credit"
                        Case "4"
                            lsValue = "Writeoff"
                        Case "5"
                            lsValue = "Other"
                        Case "6"
                            lsValue = "Debit"
                        Case "7"
                            lsValue = "Credit Card"
                        Case "8"
                            lsValue = "EFT"
                        Case "9"
                            lsValue = "Money Order"
                        ' "A" is the only letter code here. Code "10" has no case, so it reaches
                        ' Case Else and comes back as "10".
                        Case "A"
                            lsValue = "Use Retainer"
                        Case "11"
                            lsValue = "NSF"
                        Case "12"
                            lsValue = "PayPal"
                        Case "13"
                            ' Code 13 prefixes the same session check label. If the session holds
                            ' "Check", the result is "E-Check".
                            lsValue = "E-" & HttpContext.Current.Session.Item("CMainCheck")
                        Case "14"
                            lsValue = "Wire Transfer"

                        Case Else
                            lsValue = Value
                    End Select
                Case "TEBILL"
                    ' True is stored as -1, so only exactly "-1" counts as billable. "1", "0" or
                    ' "" all give "Non-Billable". The next two billable cases use the same rule.
                    If Value = "-1" Then
                        lsValue = "Billable"
                    Else
                        lsValue = "Non-Billable"
                    End If
                Case "ActivityBillable".ToUpper
                    If Value = "-1" Then
                        lsValue = "Billable"
                    Else
                        lsValue = "Non-Billable"
                    End If
                Case "ELBillable".ToUpper, "ExpBillable".ToUpper
                    If Value = "-1" Then
                        lsValue = "Billable"
                    Else
                        lsValue = "Non-Billable"
                    End If
                Case "ELBilled".ToUpper
                    ' Only an upper-case "P" means billed. "p", "" or any other value reads as
                    ' "Un-Billed".
                    If Value = "P" Then
                        lsValue = "Billed"
                    Else
                        lsValue = "Un-Billed"
                    End If
                ' These Yes/No flags, like the ones further down, treat only "-1" as Yes.
                Case "ELPosted".ToUpper, "PayRetainer".ToUpper
                    If Value = "-1" Then
                        lsValue = "Yes"
                    Else
                        lsValue = "No"
                    End If
                Case "TEBillStatus".ToUpper
                    If Value = "P" Then
                        lsValue = "Billed"
                    Else
                        lsValue = "Un-Billed"
                    End If
                Case "TEXtraWork".ToUpper, "TEPosted".ToUpper
                    If Value = "-1" Then
                        lsValue = "Yes"
                    Else
                        lsValue = "No"
                    End If
                Case "TEOT".ToUpper, "TEOT".ToUpper, "IsInActive".ToUpper, "IsInActive".ToUpper
                    If Value = "-1" Then
                        lsValue = "Yes"
                    Else
                        lsValue = "No"
                    End If
                Case "ApprovalStatus".ToUpper
                    ' Codes 0–4 name the approval steps. Any other value is shown as is.
                    Select Case Value
                        Case "0"
                            lsValue = "No Status"
                        Case "1"
                            lsValue = "Submitted"
                        Case "2"
                            lsValue = "Approved"
                        Case "3"
                            lsValue = "Forwarded"
                        Case "4"
                            lsValue = "Rejected"
                        Case Else
                            lsValue = Value
                    End Select
                Case "TEMemoExists".ToUpper, "IsSub".ToUpper
                    If Value = "-1" Then
                        lsValue = "Yes"
                    Else
                        lsValue = "No"
                    End If
                Case "AccountTypeID".ToUpper
                    Dim llAccountTypeID As Long
                    ' Only the parsed Long is concatenated into the SQL text, so a non-numeric
                    ' value never reaches the query and is displayed unchanged. An error from the
                    ' query goes to the Catch and returns the raw value.
                    If Long.TryParse(Value, llAccountTypeID) Then
                        lsValue = gf_ExecuteQueryScalar("SELECT AccountTypeName FROM AccountTypeList WHERE AccountTypeID=" & llAccountTypeID, HttpContext.Current.Session.Item("CnGlobal"))
                    Else
                        lsValue = Value
                    End If
                Case "JType".ToUpper
                    Dim llJType As Long
                    If Long.TryParse(Value, llJType) Then
                        ' Same pattern as AccountTypeID: the numeric JType is looked up in
                        ' ProjectJournaltype, and anything non-numeric is passed through.
                        lsValue = gf_ExecuteQueryScalar("SELECT Description FROM ProjectJournaltype WHERE JType=" & llJType, HttpContext.Current.Session.Item("CnGlobal"))
                    Else
                        lsValue = Value
                    End If
                Case "isLateFeeInvoice".ToUpper
                    If Value = "-1" Then
                        lsValue = "Yes"
                    Else
                        lsValue = "No"
                    End If

                Case "ENTRYTYPE"
                    ' Codes 0–17 name the kind of record an entry refers to. Other values come
                    ' back raw.
                    Select Case Value
                        Case "0"
                            lsValue = "Employees"
                        Case "1"
                            lsValue = "Vendors"
                        Case "2"
                            lsValue = "Clients"
                        Case "3"
                            lsValue = "Projects"
                        Case "4"
                            lsValue = "Activities"
                        Case "5"
                            lsValue = "ExpenseCodes"
                        Case "6"
                            lsValue = "Accounts"
                        Case "7"
                            lsValue = "ExpenseLog"
                        Case "8"
                            lsValue = "TimeEntries"
                        Case "9"
                            lsValue = "Invoices"
                        Case "10"
                            lsValue = "Payments"
                        Case "11"
                            lsValue = "VendorBill"
                        Case "12"
                            lsValue = "Estimates"
                        Case "13"
                            lsValue = "All"
                        Case "14"
                            lsValue = "CreditMemo"
                        Case "15"
                            lsValue = "Purchase Order"
                        Case "16"
                            lsValue = "PTO"
                        Case "17"
                            lsValue = "General"
                        Case Else
                            lsValue = Value
                    End Select
                Case "PRIORITY"
                    ' The meaning of a priority code depends on the table. EmployeeProjectData
                    ' uses a 0–100 scale where higher is more urgent, and every other table uses
                    ' 0–2 where 0 is highest. So "0" gives "No Priority" for EmployeeProjectData
                    ' but "High" elsewhere. Unlisted values, such as "20", leave an empty string.
                    Select Case pTableName.ToUpper
                        Case "EMPLOYEEPROJECTDATA"
                            Select Case Value
                                Case "80"
                                    lsValue = "High"
                                Case "60"
                                    lsValue = "Medium"
                                Case "40"
                                    lsValue = "Low"
                                Case "100"
                                    lsValue = "Urgent"
                                Case "0"
                                    lsValue = "No Priority"
                            End Select
                        Case Else
                            Select Case Value
                                Case "0"
                                    lsValue = "High"
                                Case "1"
                                    lsValue = "Medium"
                                Case "2"
                                    lsValue = "Low"
                            End Select
                    End Select


                Case "WORKFLOWACTION"
                    ' Every unlisted value, including "" and "9", yields "UnApprove", the same as
                    ' code 5.
                    Select Case Value
                        Case "0"
                            lsValue = "UnSubmit"
                        Case "1"
                            lsValue = "Submit"
                        Case "2"
                            lsValue = "Approve"
                        Case "3"
                            lsValue = "Forward"
                        Case "4"
                            lsValue = "Reject"
                        Case "5"
                            lsValue = "UnApprove"
                        Case Else
                            lsValue = "UnApprove"
                    End Select
                Case "TRANSACTIONTYPE"
                    ' Code 0 again uses the session check label. Codes 1–21 map to transaction
                    ' names, and anything outside that range returns an empty string.
                    Select Case Value
                        Case "0"
                            lsValue = HttpContext.Current.Session.Item("CMainCheck")
                        Case "1"
                            lsValue = "EFT"
                        Case "2"
                            lsValue = "Transfer"
                        Case "3"
                            lsValue = "Deposit "
                        Case "4"
                            lsValue = "BillPay"
                        Case "5"
                            lsValue = "GENJRNL"
                        Case "6"
                            lsValue = "Bill"
                        Case "7"
                            lsValue = "BillCredit "
                        Case "8"
                            lsValue = "CREDMEMO "
                        Case "9"
                            lsValue = "CCCHARGE"
                        Case "10"
                            lsValue = "CCCREDIT"
                        Case "11"
                            lsValue = "Discount"
                        Case "12"
                            lsValue = "Invoice"
                        Case "13"
                            lsValue = "ITEMRCPT"
                        Case "14"
                            lsValue = "LIABCHK"
                        Case "15"
                            lsValue = "PAYCHK"
                        Case "16"
                            lsValue = "Payment"
                        Case "17"
                            lsValue = "STMTCHG"
                        Case "18"
                            lsValue = "RCPT"
                        Case "19"
                            lsValue = "TAXPMT"
                        Case "20"
                            lsValue = "MNLINV"
                        Case "21"
                            lsValue = "OTHER"
                    End Select
                Case "PRINTSTATUS"
                    Select Case Value
                        ' Unlike the other flags, this one returns upper-case "YES"/"NO", and only
                        ' "-1" is YES.
                        Case "-1"
                            lsValue = "YES"
                        Case Else
                            lsValue = "NO"
                    End Select
                Case "PAYEETYPE", "DEPOSITORTYPE"
                    ' Payee and depositor types share labels taken from session custom labels: 0
                    ' for vendor, 1 for employee, 2 for client. Other values are shown unchanged.
                    Select Case Value
                        Case "0"
                            lsValue = HttpContext.Current.Session.Item("VNDRCustonLabel")
                        Case "1"
                            lsValue = HttpContext.Current.Session.Item("gs_Employee_CusLabels_0")
                        Case "2"
                            lsValue = HttpContext.Current.Session.Item("Client_CustomLabel")
                        Case Else
                            lsValue = Value
                    End Select
                ' The three time-entry and three expense-log flag fields share the "-1" means Yes
                ' rule.
                Case "TEFLAG1", "TEFLAG2", "TEFLAG3", "ELFLAG1", "ELFLAG2", "ELFLAG3"
                    Select Case Value
                        Case "-1"
                            lsValue = "Yes"
                        Case Else
                            lsValue = "No"
                    End Select
                Case "DATATBL"
                    ' The data-table code "EL" or "TE" maps to the session's custom module label.
                    ' Any other code yields "".
                    Select Case Value
                        Case "EL"
                            lsValue = HttpContext.Current.Session.Item("ELCustomLabel")
                        Case "TE"
                            lsValue = HttpContext.Current.Session.Item("TECustomLabel")
                    End Select
                Case Else
                    ' Field names without a mapping pass their value straight through, so the
                    ' function can be called on every report column.
                    lsValue = Value
            End Select

        Catch ex As Exception
            ' Any failure returns the untouched input rather than the partial lsValue. Failures
            ' include a conversion error in EXPTYPE, a Nothing FieldName, a call made outside a
            ' web request where HttpContext.Current is Nothing, or a query error.
            Return Value
        End Try
        ' The string result is returned as an Object. A session label that is Nothing is returned
        ' as Nothing.
        Return CType(lsValue, Object)
    End Function

End Module
