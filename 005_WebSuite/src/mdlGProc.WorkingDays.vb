' Reads the company's working-week settings and prints invoice or payment reports for a selected
' grid row. Public flags give the default working week of Monday to Friday and a count of five
' days. gf_GetCompanyHolidayList reads one stored setting per weekday and names the weekdays that
' are not working days. gp_ShowInvoicePayment looks at the row's type text, checks the current
' user's session permissions, and builds a record-selection formula. It then passes that formula
' and a report path to gp_PrintReportNET.
Imports System.Reflection
Imports System.Web
Imports System.Web.HttpContext
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.VisualBasic
Imports BRINOMEX.XMLAccessCodeConverter

Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Module mdlGProc
    ''' <summary>
    ''' The company's working days (GENERAL_CHK_SUN to _SAT, Monday to Friday by default) and their
    ''' count, as the global settings screen last saved them.
    ''' </summary>
    Public SunAsWorkingDay As Boolean = False
    Public MonAsWorkingDay As Boolean = True
    Public TueAsWorkingDay As Boolean = True
    Public WedAsWorkingDay As Boolean = True
    Public ThuAsWorkingDay As Boolean = True
    Public FriAsWorkingDay As Boolean = True
    Public SatAsWorkingDay As Boolean = False
    ''' <summary>
    ''' Defaults to 5, matching the five flags set to True above; nothing in this module recomputes
    ''' it when a flag changes.
    ''' </summary>
    Public NumberOfWorkingDays As Integer = 5

    ''' <summary>
    ''' Queries each weekday setting in order from Sunday to Saturday and appends the name of every
    ''' day whose setting does not count as checked. Sunday and Saturday default to "0" and the
    ''' other days default to "1".
    ''' </summary>
    Function gf_GetCompanyHolidayList() As String
        'This function returns the company's non-working weekdays as a comma-separated list.
        Dim sList As String = String.Empty
        ' Sunday is assigned rather than appended because it is the first possible entry, so the
        ' list always starts from an empty string.
        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_SUN", "0", False, "", False) = False Then
            sList = "Sunday,"
        End If

        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_MON", "1", False, "", False) = False Then
            sList += "Monday,"
        End If

        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_TUE", "1", False, "", False) = False Then
            sList += "Tuesday,"
        End If

        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_WED", "1", False, "", False) = False Then
            sList += "Wednesday,"
        End If

        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_THU", "1", False, "", False) = False Then
            sList += "Thursday,"
        End If

        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_FRI", "1", False, "", False) = False Then
            sList += "Friday,"
        End If

        If gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_CHK_SAT", "0", False, "", False) = False Then
            sList += "Saturday,"
        End If

        ' Drops the trailing comma. For example, with only Sunday and Saturday unchecked,
        ' "Sunday,Saturday," becomes "Sunday,Saturday". When every day is a working day, the empty
        ' string is returned unchanged.
        If sList <> "" Then sList = sList.Substring(0, sList.Length - 1)

        Return sList
    End Function
    ''' <summary>
    ''' Rows whose first cell mentions "Invoice" or "Retainer Applied" print the invoice report by
    ''' invoice number from cell 1. Every other row prints the payment report by the ID in cell 5. A
    ''' Nothing row does nothing.
    ''' </summary>
    Sub gp_ShowInvoicePayment(pRow As DataGridItem)
        '****************************************************************************************************
        'Description:   This function prints an invoice and payment both using the 
        '               gp_PrintReportNET procedure.
        'Dependencies:  gp_PrintReportNET() 
        '****************************************************************************************************
        Dim BoxIndex As Short = 0
        Dim ReportBox(0) As String
        Dim ReportBoxValue(0) As String

        Dim sRptPath As String
        Dim sSelectCriteria As String
        Dim sExportPath As String = ""
        Dim rpt As String = ""

        Try
            If pRow IsNot Nothing Then
                ' Or evaluates both Contains calls, so either text anywhere in cell 0 selects the
                ' invoice path.
                If pRow.Cells(0).Text.ToString.Contains("Invoice") Or pRow.Cells(0).Text.ToString.Contains("Retainer Applied") Then
                    'Check security for invoice review
                    If HttpContext.Current.Session("gb_SecurityOn") <> False Then
                        'Only check if it's not supervisor
                        If HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ' When security is on and the user is not SUPERVISOR (compared in
                            ' upper case), three conditions must all hold: module access, the
                            ' WIP-amount feature, and the session's invoice-review flag. If any
                            ' one fails, the user sees the same alert and the sub exits before any
                            ' report is printed.
                            If gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, SecurityFeatureID.Access) = True Then
                                If gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, SecurityFeatureID.ViewWIPAmount) = True Then
                                    If HttpContext.Current.Session("MainSecurity_IR") = False Then
                                        Alert.Show("You do not have proper permission to view invoices.", "alert", False, "MID", "Information")
                                        Exit Sub
                                    End If
                                Else
                                    Alert.Show("You do not have proper permission to view invoices.", "alert", False, "MID", "Information")
                                    Exit Sub
                                End If
                            Else
                                Alert.Show("You do not have proper permission to view invoices.", "alert", False, "MID", "Information")
                                Exit Sub
                            End If
                        End If
                    End If
                    ' The template is looked up from the texts of cells 3 and 1, and the result is
                    ' a path relative to the invoices folder.
                    sRptPath = gf_GetInvoiceTemplate(pRow.Cells(3).Text, pRow.Cells(1).Text)

                    ' In HOST mode the [[CIOP]] marker is replaced with the custom invoices folder
                    ' for the session's DBID. Outside HOST mode rpt stays empty.
                    If HttpContext.Current.Session("Mode") = "HOST" Then
                        rpt = sRptPath.Replace("[[CIOP]]", HttpContext.Current.Session("gs_CustomInvoicesPath") & "\" & "Custom Invoices\" & HttpContext.Current.Session("DBID"))
                    End If

                    ' Single quotes in the invoice number are doubled so the value stays inside
                    ' the quoted string. IsNull on PayID limits the selection to transaction rows
                    ' that have no payment attached.
                    sSelectCriteria = "({TransactionTable.TransactionInvNum} = '" & pRow.Cells(1).Text.Replace("'", "''") & "') AND IsNull({TransactionTable.PayID})"
                    sExportPath = HttpContext.Current.Session("InvoicesPath") & "\" & sRptPath
                    ' Passes the BRINOMEX_SHOW_DRAFT report parameter as "True" to the print
                    ' routine.
                    ReportBoxValue(0) = "True"
                    ReportBox(0) = "BRINOMEX_SHOW_DRAFT"
                    BoxIndex = 1
                    ' The HOST-mode path is used only when the replacement produced a value;
                    ' otherwise the template is resolved under the session's InvoicesPath.
                    If rpt <> "" Then
                        gp_PrintReportNET("PV", rpt, sSelectCriteria, 0, ReportBox, ReportBoxValue, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
                    Else
                        gp_PrintReportNET("PV", sExportPath, sSelectCriteria, 0, ReportBox, ReportBoxValue, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
                    End If
                Else
                    If HttpContext.Current.Session("gb_SecurityOn") <> False Then
                        'Only check if it's not supervisor
                        If HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            If gf_GetSingleSecuritySetting(SecurityModuleID.Payment, SecurityFeatureID.Access) = True Then
                                If gf_GetSingleSecuritySetting(SecurityModuleID.Payment, SecurityFeatureID.Print) = True Then
                                    If HttpContext.Current.Session("MainSecurity_PAYMENT") = False Then
                                        Alert.Show("You do not have proper permission to view/print payments.", "alert", False, "MID", "Information")
                                        Exit Sub
                                    End If
                                Else
                                    Alert.Show("You do not have proper permission to view/print payments.", "alert", False, "MID", "Information")
                                    Exit Sub
                                End If
                            Else
                                Alert.Show("You do not have proper permission to view/print payments.", "alert", False, "MID", "Information")
                                Exit Sub
                            End If
                        End If
                    End If
                    ' This fixed relative path is passed to the print routine unchanged, without
                    ' an InvoicesPath prefix.
                    sRptPath = "Payment\Payment Details By Date.rpt"

                    ' Wraps the ID as '{...}' so it matches the braced form of PayID in the
                    ' formula.
                    sSelectCriteria = "({Payment.PayID} = '{" & pRow.Cells(5).Text.ToString.Replace("'", "''") & "}')"

                    gp_PrintReportNET("PV", sRptPath, sSelectCriteria, 0, ReportBox, ReportBoxValue, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
                End If
            End If
        Catch ex As Exception
            ' Any failure while checking permissions or printing is logged and not rethrown, so
            ' the caller continues normally.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
End Module
