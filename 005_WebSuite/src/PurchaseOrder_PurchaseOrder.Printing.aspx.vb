' Restricts a purchase order report to one PO number by building a selection formula and passing
' it to shared report routines. One path prints a named report; the other emails the invoice
' report to an address looked up in the Employee table. Both paths run the PO number through
' fp_FormulaText before placing it inside single quotes.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    Private Sub fp_PrintReport(Optional ByVal ls_report As String = "")
        Dim ls_SelFormula As String = ""
        Dim ls_DBFullName As String = ""
        Dim ls_SvrFullName As String = ""
        Dim li_NoOfCopies As Int16 = 0
        Dim larr_SelFormula() As String = Nothing
        Dim larr_FormulaValue() As String = Nothing
        Dim ls_RptPath As String = ""
        Dim ls_ParamLabel As String = "{?PARAM"
        Dim ls_FilterCriteria As String = ""
        ' An empty report name skips all work, so calling with no argument does nothing.
        If ls_report <> "" Then

            ' The link's caption decides which text box holds the PO number. Any other caption
            ' leaves the formula empty, so nothing is stored in session, but the report is still
            ' requested without a filter.
            If LnkBtnViewPO.Text = "View Previous POs" Then
                ls_SelFormula = "{PurchaseOrder.PONumber} = '" & fp_FormulaText(TxtPONOAjx.Text.Trim) & "'"
            ElseIf LnkBtnViewPO.Text = "Create New PO" Then
                ls_SelFormula = "{PurchaseOrder.PONumber} = '" & fp_FormulaText(TxtBxAjxListPON.Text.Trim) & "'"
            End If
            If ls_SelFormula <> "" Then
                Session("ls_SelFormula") = ls_SelFormula
            End If
            Try
                ' Joins the reports folder and the file name with a backslash, for example
                ' "C:\Reports" plus "PO.rpt" gives "C:\Reports\PO.rpt".
                ls_RptPath = Session("ReportsPath") & "\" & ls_report
                gp_PrintReportNET("PV", ls_RptPath, ls_SelFormula, li_NoOfCopies, larr_SelFormula, larr_FormulaValue, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

            Catch ex As Exception
                ' Errors in building the path or printing are logged instead of rethrown, so the
                ' page keeps running.
                gp_LogExceptionHandler(ex, False, "")
            Finally
            End Try

        End If
    End Sub

    Private Sub lnkEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkEmail.Click
        fp_SendEmail()
    End Sub
   
    Private Function fp_SendEmail() As Boolean

        Dim Flag As Boolean
        Dim mailTo As String
        ' The vendor text box value is used as the EmployeeID, with single quotes doubled.
        mailTo = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID='" & Replace(TxtAjxVendor.Text, "'", "''") & "'", Session("cnGlobal")).ToString
        ' Two tab characters separate the address from the "Purchase Order List" text in the one
        ' string passed as the mail target.
        mailTo = mailTo & Chr(9) & Chr(9) & "Purchase Order List"
        Dim selectFormula As String = "{PurchaseOrder.PONumber} = '" & fp_FormulaText(TxtBxAjxListPON.Text) & "'"
        Dim additional_Formula As String = ""
        ' Session("POID") must be set; if it is Nothing, ToString throws.
        additional_Formula = "{" & Session("POID").ToString & "}"
        Dim larr_FormulaValue As String = ""
        Dim ls_SelFormula As String = ""
        Dim larr_SelFormula() As String = New String(0) {}
        Dim larr_FormulaField() As String = New String(0) {}

        ViewState("ReportFilePathEst") = mdlGProc.GetCorrectPath(Session("ReportsPath") & "\", "\Purchase Order Invoice.rpl")
        gp_PrintReport("EMAIL", _
                       ViewState("ReportFilePathEst"), _
                       selectFormula, _
                       0, _
                       larr_SelFormula, _
                       larr_FormulaField, _
                       mailTo, _
                       False, _
                       "", _
                       False, _
                       Nothing, _
                       False, _
                       False, _
                       "", _
                       additional_Formula, _
                       "")
                                   
        Return Flag
    End Function

    Private Function fp_FormulaText(ByVal value As String) As String
        ' Nothing becomes an empty string; otherwise each single quote is doubled, so A'B becomes
        ' A''B.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
    
End Class
