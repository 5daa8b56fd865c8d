' Recalculates one row of the gridBR billing grid after the user edits one of the row's editable
' amounts: expense, discount, retainer, percent complete or amount next due. It reads the row's
' current figures from its cells and text boxes. When the row's hidden UsedWUD flag is set, it
' first replaces the service and service tax amounts with sums queried from TimeEntry. It then
' branches on the changed column and writes the recomputed amounts back into the same row's cells
' and text boxes. The class-level fs_ arrays hold per-row results, and Session keys suffixed with
' the row index carry the retainer split between postbacks. The retainer branch also updates
' client and parent-project availability on other rows that share the edited row's client or root
' project.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls
Imports BQClassLibrary2017Netx64
Imports BQClassLibrary2017Netx64.Util

Partial Public Class br
    Inherits BasePage
#Region "Functions of Final Bill"
    ''' <summary>
    ''' rowNumber indexes gridBR.Rows. colChanged picks the branch and is compared after ToUpper, so
    ''' case does not matter. A name that matches no branch only reads the row into the arrays.
    ''' pSkipCalculateNetbill affects only the AMTNEXTDUE branch. There it skips back-solving the
    ''' service and tax split and the WUD ratio, but retainage and the net bill are still rewritten.
    ''' </summary>
    Protected Sub fp_UpdateRowTotals(ByVal rowNumber As Integer, ByVal colChanged As String, Optional ByVal pSkipCalculateNetbill As Boolean = False)

        ' ReDim without Preserve discards whatever the arrays held before, leaving every element
        ' Nothing. After this block, only the entries this call writes (mostly index rowNumber)
        ' carry values. Sizing by the row count keeps index rowNumber in range for any valid grid
        ' row.
        ReDim fs_ProjID(gridBR.Rows.Count - 1)
        ReDim fs_AmtNextDue(gridBR.Rows.Count - 1)
        ReDim fs_ClientRetAvail(gridBR.Rows.Count - 1)
        ReDim fs_ClientRetApplied(gridBR.Rows.Count - 1)
        ReDim fs_ParentProjectRetAvail(gridBR.Rows.Count - 1)
        ReDim fs_PPRetApplied(gridBR.Rows.Count - 1)
        ReDim fs_RetainageAmt(gridBR.Rows.Count - 1)
        ReDim fs_MaxRetainageAmt(gridBR.Rows.Count - 1)
        ReDim fs_retainageTillDate(gridBR.Rows.Count - 1)
        ReDim fs_fixedFee(gridBR.Rows.Count - 1)
        ReDim fs_ActualServiceAmt(gridBR.Rows.Count - 1)
        ReDim fs_ExtraAmount(gridBR.Rows.Count - 1)
        ReDim fs_ServiceAmt(gridBR.Rows.Count - 1)
        ReDim fs_WUD(gridBR.Rows.Count - 1)
        ReDim fs_Retainer(gridBR.Rows.Count - 1)
        ReDim fs_Discount(gridBR.Rows.Count - 1)
        ReDim fs_RetAvail(gridBR.Rows.Count - 1)
        ReDim fs_ClientID(gridBR.Rows.Count - 1)
        ReDim fs_RootProject(gridBR.Rows.Count - 1)

        ' Most amounts are held as strings and converted with CDbl or CDec at each use. Numeric
        ' results are assigned back into these strings, so every parse and format follows the
        ' current culture's decimal separator.
        Dim fs_ActualAmt, fs_AmtBillable, fs_NextDue, fs_RowClientID As String
        Dim fs_OriginalNetBill As String = ""
        Dim fs_RowClientRetAvail, fs_TotalDue, fs_ContractAmt, fs_RowDiscount, fs_Expenses, fs_ExpAmt, fs_ExpAmtBilledtoDate As String
        Dim fs_ExpTaxAmt, fs_ExpTaxAmtBilledToDate, ExtraAmount, fs_ExtraAmountBilledToDate, ExtraExpAmount, fs_ExtraExpAmountBilledToDate As String
        Dim ExtraExpTaxAmount, fs_ExtraExpTaxAmtBilledToDate, ExtraTaxAmount, fs_ExtraTaxAmtBilledToDate, fs_FixedFeeAmt, fs_cumulativeWUDAmount As String
        Dim fs_MainExpenseTaxAmt, fs_MainServiceTaxAmt, fs_MaxRetainage, fs_MET, fs_MST, fs_PercentComplete, fs_RowParentProjectRetAvail As String
        Dim fs_MainBalWTax As String = ""
        Dim fs_ProjectID, fs_RowRetainageAmt, fs_RowRetainageTillDate, fs_RowRetainer, fs_RowRetAvail, fs_RowRootProject As String
        Dim fs_RowServiceAmt, fs_ServiceAmtBilledtoDate, fs_ServiceTaxAmt, fs_ServiceTaxAmtBilledToDate, sqlStatement, fs_totalAmountWUD, fs_TotalLabour As String
        Dim blnUsedWUD As Integer
        Dim fs_DateFrom, fs_DateTo, NumFormat As String
        Dim boolExpPartofContract As Boolean
        Dim tempExpenses As Double
        Dim fs_WUDTemp, decAmountToDivide As Decimal
        Dim strExpense, fs_RetainagePercent As String
        Dim rowClientRetAvail, rowParentProjectRetAvail As Double
        Dim i As Integer
        Dim fc_FixFeeAmountToDate, fs_DueTemp, fs_ExpenseModified, tempAmtNextDue, fs_MainExpenseTaxAmount, fs_MainServiceTaxAmount As String
        Dim fs_TotalExpenses, fs_MainServiceAmt, fs_MainBalWOTax, fs_NewExpense As String

        fs_ProjectID = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ProjectID")

        ' Values typed into the row's text boxes pass through gf_ConvertUSNumToGlobalDecimal
        ' before use. The display-only cell values read below with gp_GetCellText are taken as
        ' shown.
        fs_NextDue = mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text)

        fs_RowRetainer = mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(rowNumber).FindControl("txtRetainer"), TextBox).Text)
        fs_RowDiscount = mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(rowNumber).FindControl("txtDiscount"), TextBox).Text)
        fs_PercentComplete = mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(rowNumber).FindControl("txtPercentComplete"), TextBox).Text)

        fs_RowServiceAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ServiceAmt")
        fs_ExpAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExpAmt")
        fs_ServiceTaxAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ServiceTaxAmt")
        fs_ExpTaxAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExpTaxAmt")
        fs_RowRetainageAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetainageAmt")
        fs_MaxRetainage = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "MaxRetainageAmt")
        fs_RowRetainageTillDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetainageTillDate")
        fs_FixedFeeAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "FixedFeeAmt")
        fs_MainServiceTaxAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "MainServiceTaxAmt")
        fs_MainExpenseTaxAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "MainExpenseTaxAmt")
        fs_TotalLabour = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "TotalLabour")
        fs_totalAmountWUD = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "TotalExpense")
        fs_AmtBillable = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "AmtBillable")
        fs_Expenses = mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(rowNumber).FindControl("txtExpenses"), TextBox).Text)
        fs_MST = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "MST")
        fs_MET = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "MET")

        ' The hidden original expense amount is the floor the EXPENSE branch enforces. An entered
        ' expense below it is rejected.
        Dim originalExpenseAmnt As String = mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(rowNumber).FindControl("hdnoriginalExpenseAmnt"), HiddenField).Value)
        ' UsedWUD is compared against -1, the integer value of True in VB. That value switches the
        ' service figures from the grid cells to fresh sums over TimeEntry.
        blnUsedWUD = CInt(CType(gridBR.Rows(rowNumber).FindControl("UsedWUD"), HiddenField).Value & "")


        ' Only in this case are fs_RowServiceAmt and fs_ServiceTaxAmt replaced with database
        ' totals for the filter date range. Otherwise the values read from the ServiceAmt and
        ' ServiceTaxAmt cells stand.
        If blnUsedWUD = -1 Then
            fs_DateFrom = ""
            fs_DateTo = ""

            ' Both filter text boxes must hold valid dates, or CDate raises an error before any
            ' query runs.
            fs_DateFrom = FormatDateTime(CDate(Me.txtDateFrom.Text), DateFormat.GeneralDate)
            fs_DateTo = FormatDateTime(CDate(Me.txtDateTo.Text), DateFormat.GeneralDate)

            ' For the "SQL" provider, the GUID and dates are written as quoted strings and each
            ' product is rounded with ROUND and CAST. Any other provider gets Jet/Access-style
            ' syntax: {guid {...}} literals, # date delimiters and FORMAT with the session number
            ' format.
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' Each entry contributes WUD × hours × bill rate, rounded to gs_DecimalPlaces
                    ' before summing. For example, WUD 0.9 × 10 hours × rate 100 gives 900. The
                    ' filter keeps entries with status 'L', TEBill and TEPosted set to -1, a date
                    ' in range, this bill session's BRID and this project.
                    sqlStatement = "SELECT SUM(ROUND(CAST((TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate) AS DECIMAL(14,4))," & mdlGProc.gs_DecimalPlaces & ")) "
                    sqlStatement = sqlStatement & "AS ServiceAmt FROM TimeEntry "
                    ' The WHERE clause is deliberately left open with a trailing AND. The lines
                    ' after the Select close it with the project filter and the TEPosted test, so
                    ' the opening and closing parentheses must stay matched across both parts.
                    sqlStatement = sqlStatement & "WHERE (((TimeEntry.TEBillStatus)='L' AND BRID = '{" & Session("BR_SessionGUID").ToString & "}') AND ((TimeEntry.TEBill)=-1) AND "
                    sqlStatement = sqlStatement & "((TimeEntry.TEDate) Between '" & mdlGProc.MakeUSDATE(CDate(fs_DateFrom), False) & "' AND '" & mdlGProc.MakeUSDATE(CDate(fs_DateTo), False) & "') AND "
                Case Else
                    ' The session number format has its commas replaced by dots before being
                    ' embedded in the FORMAT call.
                    NumFormat = Session("NumberFormat").ToString.Replace(",", ".")
                    sqlStatement = "SELECT SUM(FORMAT((TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate),'" & NumFormat & "')) "
                    sqlStatement = sqlStatement & "AS ServiceAmt FROM TimeEntry "
                    sqlStatement = sqlStatement & "WHERE (((TimeEntry.TEBillStatus)='L' AND BRID = {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((TimeEntry.TEBill)=-1) AND "
                    sqlStatement = sqlStatement & "((TimeEntry.TEDate) Between #" & mdlGProc.MakeUSDATE(CDate(fs_DateFrom), False) & "# AND #" & mdlGProc.MakeUSDATE(CDate(fs_DateTo), False) & "#) AND "
            End Select


            ' The project ID is HTML-decoded because the cell text is HTML-encoded. Single quotes
            ' are then doubled so the ID fits inside the quoted SQL literal.
            sqlStatement = sqlStatement & " (TimeEntry.ProjectID = '" & Replace(Server.HtmlDecode(fs_ProjectID).ToString, "'", "''") & "') "
            sqlStatement = sqlStatement & "AND ((TimeEntry.TEPosted)=-1)); "

            fs_RowServiceAmt = mdlGDataAccess.gf_ExecuteQueryScalar(sqlStatement, CType(Session("cnGlobal"), OleDbConnection))
            ' An empty scalar result, such as no matching time entries, is treated as zero so the
            ' CDbl below does not fail.
            If fs_RowServiceAmt = "" Then
                fs_RowServiceAmt = "0"
            End If
            ' The row's fixed fee is added to the summed time-entry amount, so ServiceAmt includes
            ' the fixed fee. For example, 900 + 500 = 1400. The AMTNEXTDUE branch subtracts the
            ' fixed fee back out before splitting service from tax.
            fs_RowServiceAmt = CStr(CDbl(fs_RowServiceAmt) + CDec(fs_FixedFeeAmt))


            ' getting the service tax amount
            sqlStatement = "SELECT SUM(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
            ' Tax is WUD × hours × rate × (tax1 + tax2 + tax3) / 100, summed without rounding. For
            ' example, 900 with tax rates 5 + 2 + 0 gives 63. The WHERE clause mirrors the service
            ' query above.
            sqlStatement = sqlStatement & "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100))) AS AmtBillable FROM TimeEntry "

            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    sqlStatement = sqlStatement & "WHERE (((TimeEntry.TEBillStatus)='L' AND BRID = '{" & Session("BR_SessionGUID").ToString & "}') AND ((TimeEntry.TEBill)=-1) AND "
                    sqlStatement = sqlStatement & "((TimeEntry.TEDate) Between '" & mdlGProc.MakeUSDATE(CDate(fs_DateFrom), False) & "' AND '" & mdlGProc.MakeUSDATE(CDate(fs_DateTo), False) & "') AND "
                Case Else
                    sqlStatement = sqlStatement & "WHERE (((TimeEntry.TEBillStatus)='L' AND BRID = {guid {" & Session("BR_SessionGUID").ToString & "}}) AND ((TimeEntry.TEBill)=-1) AND "
                    sqlStatement = sqlStatement & "((TimeEntry.TEDate) Between #" & mdlGProc.MakeUSDATE(CDate(fs_DateFrom), False) & "# AND #" & mdlGProc.MakeUSDATE(CDate(fs_DateTo), False) & "#) AND "
            End Select

            sqlStatement = sqlStatement & " (TimeEntry.ProjectID = '" & Replace(Server.HtmlDecode(fs_ProjectID).ToString, "'", "''") & "') "
            sqlStatement = sqlStatement & "AND ((TimeEntry.TEPosted)=-1)); "

            ' As with the service sum, an empty tax result becomes "0".
            fs_ServiceTaxAmt = mdlGDataAccess.gf_ExecuteQueryScalar(sqlStatement, CType(Session("cnGlobal"), OleDbConnection))
            If fs_ServiceTaxAmt = "" Then
                fs_ServiceTaxAmt = "0"
            End If
        End If

        ' These billed-to-date and extra amounts are used only by the PERCENTCOMPLETE branch to
        ' work out what remains due.
        fs_ContractAmt = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ContractAmount")
        fs_ServiceAmtBilledtoDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ServiceAmtBilledtoDate")
        fs_ServiceTaxAmtBilledToDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ServiceTaxAmtBilledtoDate")
        fs_ExpAmtBilledtoDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExpAmtBilledtoDate")
        fs_ExpTaxAmtBilledToDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExpTaxAmtBilledToDate")
        fs_ExtraAmountBilledToDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraAmountBilledToDate")
        fs_ExtraTaxAmtBilledToDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraTaxAmtBilledToDate")
        fs_ExtraExpAmountBilledToDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraExpAmountBilledToDate")
        fs_ExtraExpTaxAmtBilledToDate = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraExpTaxAmtBilledToDate")
        ExtraAmount = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraAmount")
        ExtraTaxAmount = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraTaxAmount")
        ExtraExpAmount = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraExpAmount")
        ExtraExpTaxAmount = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ExtraExpTaxAmount")
        fs_RowRetAvail = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail")
        fs_RowClientRetAvail = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ClientRetAvail")
        fs_RowParentProjectRetAvail = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ParentProjectRetAvail")
        ' Only index rowNumber of each array is filled here. The retainer branch reads these
        ' entries and later writes other rows' entries in its loop.
        fs_ParentProjectRetAvail(rowNumber) = fs_RowParentProjectRetAvail
        fs_RowClientID = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ClientID")
        fs_RowRootProject = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RootProjectID")

        fs_ProjID(rowNumber) = fs_ProjectID
        fs_AmtNextDue(rowNumber) = fs_NextDue
        fs_ClientRetAvail(rowNumber) = fs_RowClientRetAvail

        fs_MaxRetainageAmt(rowNumber) = fs_MaxRetainage
        fs_retainageTillDate(rowNumber) = fs_RowRetainageTillDate

        fs_RetAvail(rowNumber) = fs_RowRetAvail
        fs_ClientID(rowNumber) = fs_RowClientID
        fs_RootProject(rowNumber) = fs_RowRootProject

        ' Non-numeric inputs, including blank text boxes, fall back to 0 so later CDec and CDbl
        ' calls succeed. The Integer 0 is stored back into the string variables as "0".
        If Not IsNumeric(fs_RowDiscount) Then
            fs_RowDiscount = 0
        End If
        ' A retainer ending in "%" is kept as typed when the Retainer column itself changed. The
        ' RETAINER branch then reads it as a percentage of RetAvail, for example "50%". Under any
        ' other column such text is reset to 0.
        If Not IsNumeric(fs_RowRetainer) AndAlso Not (colChanged.ToUpper = "RETAINER" AndAlso (fs_RowRetainer & "").Trim.EndsWith("%")) Then
            fs_RowRetainer = 0
        End If
        If Not IsNumeric(fs_NextDue) Then
            fs_NextDue = 0
        End If

        If Not IsNumeric(fs_ContractAmt) Then
            fs_ContractAmt = 0
        End If
        If Not IsNumeric(fs_ServiceAmtBilledtoDate) Then
            fs_ServiceAmtBilledtoDate = 0
        End If
        If Not IsNumeric(fs_ServiceTaxAmtBilledToDate) Then
            fs_ServiceTaxAmtBilledToDate = 0
        End If
        If Not IsNumeric(fs_ExpTaxAmtBilledToDate) Then
            fs_ExpTaxAmtBilledToDate = 0
        End If
        If Not IsNumeric(fs_ExpAmtBilledtoDate) Then
            fs_ExpAmtBilledtoDate = 0
        End If
        If Not IsNumeric(fs_Expenses) Then
            fs_Expenses = 0
        End If

        Select Case colChanged.ToUpper
            Case "EXPENSE"
                ' Expenses may only be raised. An amount below the original restores the original
                ' text and leaves the sub without recalculating anything.
                If CDbl(originalExpenseAmnt) > CDbl(fs_Expenses) Then
                    CType(gridBR.Rows(rowNumber).FindControl("txtExpenses"), TextBox).Text = originalExpenseAmnt
                    Exit Sub
                End If

                ' decAmountToDivide is the tax share of the existing expense total. For example,
                ' ExpAmt 100 and ExpTaxAmt 10 give 10 / 110 ≈ 0.0909. It stays 0 when either part
                ' is zero.
                decAmountToDivide = 0
                If Not CDbl(fs_ExpTaxAmt) = 0 And Not CDbl(fs_ExpAmt) = 0 Then
                    decAmountToDivide = CDec(CDbl(fs_ExpTaxAmt) / (CDbl(fs_ExpTaxAmt) + CDbl(fs_ExpAmt)))
                End If
                ' Only the increase over the existing expense plus its tax is added to the net
                ' bill, together with MET percent of that increase. Example: Expenses 150, ExpAmt
                ' 100 and ExpTaxAmt 10 give an increase of 40. MET 5 adds 2, so a NextDue of 1000
                ' becomes 1042.
                tempExpenses = CDbl(fs_Expenses) - CDbl(fs_ExpAmt) - CDbl(fs_ExpTaxAmt)
                fs_MainExpenseTaxAmt = CDbl(fs_MET) * tempExpenses / 100
                fs_NextDue = CDbl(fs_NextDue) + tempExpenses + CDbl(fs_MainExpenseTaxAmt)

                fs_cumulativeWUDAmount = CDec(fs_RowServiceAmt) + CDec(fs_ServiceTaxAmt) + CDec(fs_ExpAmt) + CDec(fs_ExpTaxAmt) + CDec(fs_MainServiceTaxAmt) + CDec(fs_MainExpenseTaxAmt) + tempExpenses

                If decAmountToDivide <> 0 Then
                    ' fs_WUDTemp is the tax portion of the new expense total, for example 150 ×
                    ' 0.0909 ≈ 13.64. When the share is zero it keeps the Decimal default of 0.
                    fs_WUDTemp = CDec(fs_Expenses * decAmountToDivide)
                End If

                ' Cells 38 and 48 receive the expense without its tax portion, for example 150 −
                ' 13.64 = 136.36. Cell 40 receives the tax portion. These cells are addressed by
                ' position, so reordering the grid's columns changes which cells are written.
                ' FormatCurrency then CDbl rounds the tax to DecimalPlacesForAmounts before
                ' subtracting.
                gridBR.Rows(rowNumber).Cells(38).Text = CDbl(fs_Expenses) - CDbl(FormatCurrency(fs_WUDTemp, Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))
                gridBR.Rows(rowNumber).Cells(48).Text = CDbl(fs_Expenses) - CDbl(FormatCurrency(fs_WUDTemp, Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))

                gridBR.Rows(rowNumber).Cells(40).Text = FormatCurrency(fs_WUDTemp, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

                strExpense = ""
                ' The project's ExpPartofContract flag decides whether cell 59 also shows the full
                ' new expense. It is written only when the flag is false.
                strExpense = "SELECT ExpPartofContract FROM Project WHERE  ProjectID='" & Replace(Server.HtmlDecode(fs_ProjectID).ToString, "'", "''") & "';"
                boolExpPartofContract = False
                boolExpPartofContract = CBool(mdlGDataAccess.gf_ExecuteQueryScalar(strExpense, CType(Session("cnGlobal"), OleDbConnection)))

                If Not boolExpPartofContract Then
                    gridBR.Rows(rowNumber).Cells(59).Text = fs_Expenses
                End If

                ' Cell 44 gets MET percent of the whole new expense, not just the increase. For
                ' example, 5 × 150 / 100 = 7.5.
                gridBR.Rows(rowNumber).Cells(44).Text = CDbl(fs_MET) * CDbl(fs_Expenses) / 100

                ' The net bill text box and the OriginalNetBill cell are both set to the raised
                ' amount, so later edits start from it.
                CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = FormatCurrency(fs_NextDue, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

                gridBR.Rows(rowNumber).Cells(mdlWebUI.GetIndexByHeaderText(gridBR, "OriginalNetBill")).Text = FormatCurrency(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(fs_NextDue)), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                CType(gridBR.Rows(rowNumber).FindControl("txtExpenses"), TextBox).Text = FormatCurrency(fs_Expenses, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                ' Each accepted expense edit appends a "|row|" marker to ViewState, so editing the
                ' same row twice appends its marker twice.
                ViewState("ExpenseModified") += "|" + mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "Row") + "|"
            Case "DISCOUNT"

                ' A discount larger than the current net bill raises a client-side alert. The
                ' discount is then reset to zero and the net bill reformatted unchanged before
                ' leaving the sub.
                If CDec(fs_RowDiscount) > CDec(CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text) Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(br), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Applied Amount cannot be greater than Net Bill'); </script>")
                    CType(gridBR.Rows(rowNumber).FindControl("txtDiscount"), TextBox).Text = FormatCurrency(0, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = FormatCurrency(CDec((CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text)), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    Exit Sub
                End If

                ' The net bill is rebuilt from its components rather than adjusted. Example: 1000
                ' + 70 + 100 + 10 + 35 + 5 = 1220. With retainer 200 and discount 20, the net bill
                ' comes to 1000.
                fs_cumulativeWUDAmount = CDec(CDec(fs_RowServiceAmt) + CDec(fs_ServiceTaxAmt) + CDec(fs_ExpAmt) + CDec(fs_ExpTaxAmt) + CDec(fs_MainServiceTaxAmt) + CDec(fs_MainExpenseTaxAmt))
                fs_NextDue = CDec(fs_cumulativeWUDAmount) - CDec(fs_RowRetainer) - CDec(fs_RowDiscount)
                CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = FormatCurrency(fs_NextDue, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

                CType(gridBR.Rows(rowNumber).FindControl("txtRetainer"), TextBox).Text = FormatCurrency(fs_RowRetainer, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                CType(gridBR.Rows(rowNumber).FindControl("txtDiscount"), TextBox).Text = FormatCurrency(fs_RowDiscount, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

                ' The project's retainage percent is looked up per call. An empty result counts as
                ' 0%.
                sqlStatement = "SELECT RetainagePercent FROM Project WHERE ProjectID = '" & Replace(Server.HtmlDecode(fs_ProjectID).ToString, "'", "''") & "'"
                fs_RetainagePercent = mdlGDataAccess.gf_ExecuteQueryScalar(sqlStatement, CType(Session("cnGlobal"), OleDbConnection))
                If fs_RetainagePercent = "" Then
                    fs_RetainagePercent = "0"
                End If

                ' Retainage is the percent of the net bill, for example 10% of 1000 = 100. When a
                ' nonzero maximum exists, it is capped at the maximum less what was retained to
                ' date: max 500 with 450 retained caps it at 50. A maximum of 0 means no cap.
                fs_RowRetainageAmt = (CDec(fs_NextDue) * CDec(fs_RetainagePercent)) / 100
                If CDec(fs_MaxRetainage) <> 0 AndAlso CDec(fs_RowRetainageAmt) > (CDec(fs_MaxRetainage) - CDec(fs_RowRetainageTillDate)) Then
                    fs_RowRetainageAmt = CDec(fs_MaxRetainage) - CDec(fs_RowRetainageTillDate)
                End If

                ' A negative result is shown as zero, built with gs_decChar so the text matches
                ' the local decimal separator.
                If CDec(fs_RowRetainageAmt) < 0 Then
                    fs_RowRetainageAmt = "0" & mdlGProc.gs_decChar & "00"
                End If

                gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetainageAmt")).Text = FormatCurrency(fs_RowRetainageAmt, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

            ' A retainer payment is drawn first from the project's own RetAvail, then from the
            ' parent project, then from the client. The previous application for this row is
            ' stored in Session and is returned to the availability cells before the new amount is
            ' applied. Re-editing the same row therefore does not double-count.
            Case "RETAINER" 'FBReport Retainer Column
                Dim paymentAmt As Double
                Dim stringTemp, rowRetainer As Decimal


                ' Missing Session entries become "0" so the CDbl calls below do not fail on first
                ' use for this row.
                If Session("fs_Retainer" & rowNumber) = "" Then
                    Session("fs_Retainer" & rowNumber) = "0"
                End If

                If Session("fs_ClientRetApplied" & rowNumber) = "" Then
                    Session("fs_ClientRetApplied" & rowNumber) = "0"
                End If

                If Session("fs_PPRetApplied" & rowNumber) = "" Then
                    Session("fs_PPRetApplied" & rowNumber) = "0"
                End If

                '1) Client + Project Ret Avail calculation
                If fs_RowRetainer.Trim.EndsWith("%") = False Then
                    ' A plain amount is parsed with currency styles. A percentage is applied to
                    ' RetAvail: "50%" against 400 available gives 200.
                    paymentAmt = Double.Parse(fs_RowRetainer, NumberStyles.Currency)
                Else
                    paymentAmt = Convert.ToDouble(fs_RetAvail(rowNumber)) / 100 * Convert.ToDouble(fs_RowRetainer.Substring(0, fs_RowRetainer.Trim.Length - 1))
                End If
                If Not IsDBNull(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ClientRetAvail")) Then
                    ' Total availability is the sum of the project, parent-project and client
                    ' availability cells.
                    rowClientRetAvail = CDbl(CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail"))) + CDbl(CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ParentProjectRetAvail"))) + CDbl(CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ClientRetAvail")))
                Else
                    rowClientRetAvail = CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail"))
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ClientRetAvail")).Text = CStr(0)
                End If

                ' Amounts this row applied earlier were already deducted from those cells, so they
                ' are added back to get the true pool.
                rowClientRetAvail += CDbl(Session("fs_Retainer" & rowNumber)) + CDbl(Session("fs_PPRetApplied" & rowNumber)) + CDbl(Session("fs_ClientRetApplied" & rowNumber))


                'comparing apply ret amount with client ret avail.
                If paymentAmt > rowClientRetAvail Then
                    paymentAmt = rowClientRetAvail
                End If

                '2) Calculation of balance amount 
                fs_AmtNextDue(rowNumber) = Convert.ToString(CDbl(fs_AmtNextDue(rowNumber)) + CDbl(Session("fs_Retainer" & rowNumber)) + CDbl(Session("fs_PPRetApplied" & rowNumber)) + CDbl(Session("fs_ClientRetApplied" & rowNumber)) - paymentAmt)
                CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = fs_AmtNextDue(rowNumber)

                CType(gridBR.Rows(rowNumber).FindControl("txtRetainer"), TextBox).Text = FormatNumber(paymentAmt, mdlGProc.gs_DecimalPlaces)
                ' Each earlier portion is returned to its availability cell, where the += adds
                ' numerically, and its Session entry is cleared. The amount returned to the parent
                ' project is kept in rowRetainer for the root-project adjustment in the loop
                ' below.
                If Session("fs_Retainer" & rowNumber) <> "0" Then
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetAvail")).Text += CDbl(Session("fs_Retainer" & rowNumber))
                    fs_Retainer(rowNumber) = "0"
                    Session("fs_Retainer" & rowNumber) = "0"
                End If
                rowRetainer = 0
                If CDbl(Session("fs_PPRetApplied" & rowNumber)) <> "0" Then
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ParentProjectRetAvail")).Text += CDbl(Session("fs_PPRetApplied" & rowNumber))
                    fs_ParentProjectRetAvail(rowNumber) = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ParentProjectRetAvail")
                    rowRetainer = CDbl(Session("fs_PPRetApplied" & rowNumber))
                    fs_PPRetApplied(rowNumber) = "0"
                    Session("fs_PPRetApplied" & rowNumber) = "0"
                End If
                If CDbl(Session("fs_ClientRetApplied" & rowNumber)) <> "0" Then
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ClientRetAvail")).Text += CDbl(Session("fs_ClientRetApplied" & rowNumber))
                    fs_ClientRetAvail(rowNumber) = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ClientRetAvail")
                    Session("fs_ClientRetAvail" & rowNumber) = fs_ClientRetAvail(rowNumber)
                    fs_ClientRetApplied(rowNumber) = "0"
                    Session("fs_ClientRetApplied" & rowNumber) = "0"
                End If

                ' When RetAvail covers the whole payment, nothing is drawn from the parent project
                ' or client, and RetAvail drops by the payment. Otherwise RetAvail is used up, set
                ' to 0, and the remainder goes to stringTemp.
                If paymentAmt <= CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail")) Then
                    fs_Retainer(rowNumber) = paymentAmt.ToString
                    Session("fs_Retainer" & rowNumber) = fs_Retainer(rowNumber)
                    fs_ClientRetApplied(rowNumber) = "0"
                    Session("fs_ClientRetApplied" & rowNumber) = "0"
                    fs_PPRetApplied(rowNumber) = "0"
                    Session("fs_PPRetApplied" & rowNumber) = "0"
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetAvail")).Text = CDbl(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail")) - paymentAmt
                Else
                    fs_Retainer(rowNumber) = Convert.ToString(CDbl(CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail"))))
                    Session("fs_Retainer" & rowNumber) = fs_Retainer(rowNumber)
                    stringTemp = Convert.ToString(paymentAmt - CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail")))
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetAvail")).Text = CStr(0)
                End If

                ' The remainder is taken from the parent project up to its availability and the
                ' rest from the client. Example: payment 600 with RetAvail 200 leaves 400. Parent
                ' availability 300 then gives 300 from the parent and 100 from the client.
                If CDbl(stringTemp) <= CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ParentProjectRetAvail")) Then
                    fs_ClientRetApplied(rowNumber) = "0"
                    Session("fs_ClientRetApplied" & rowNumber) = "0"
                    fs_PPRetApplied(rowNumber) = stringTemp.ToString
                    Session("fs_PPRetApplied" & rowNumber) = fs_PPRetApplied(rowNumber)
                Else
                    fs_ClientRetApplied(rowNumber) = Convert.ToString(CDbl(stringTemp) - CDec(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ParentProjectRetAvail")))
                    Session("fs_ClientRetApplied" & rowNumber) = fs_ClientRetApplied(rowNumber)

                    fs_PPRetApplied(rowNumber) = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ParentProjectRetAvail").ToString
                    Session("fs_PPRetApplied" & rowNumber) = fs_PPRetApplied(rowNumber)
                End If

                '3) calculation of client and project retainer avail
                rowClientRetAvail = CDbl(CDec(fs_ClientRetAvail(rowNumber))) - CDbl(CDec(fs_ClientRetApplied(rowNumber)))

                ' On a root-project row, parent-project availability is the row's own RetAvail. On
                ' other rows it is the stored parent figure minus the parent portion.
                If mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "ProjectID") = mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RootProjectID") Then
                    rowParentProjectRetAvail = CDbl(mdlWebUI.gp_GetCellText(gridBR.Rows(rowNumber), "RetAvail"))
                Else
                    rowParentProjectRetAvail = CDbl(CDec(fs_ParentProjectRetAvail(rowNumber))) - CDbl(CDec(fs_PPRetApplied(rowNumber)))
                End If

                ' The new figures are copied to every row with the same ClientID, and to every
                ' non-root row under the same root project. The root project's own row has its
                ' RetAvail reduced by the parent portion applied and increased by the amount
                ' returned earlier.
                For i = 0 To gridBR.Rows.Count - 1
                    If gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ClientID")).Text.Trim = fs_ClientID(rowNumber) Then
                        gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ClientRetAvail")).Text = CStr(rowClientRetAvail)
                        fs_ClientRetAvail(i) = rowClientRetAvail.ToString
                        Session("fs_ClientRetAvail" & i) = fs_ClientRetAvail(i)
                    End If
                    If gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RootProjectID")).Text.Trim <> gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ProjectID")).Text.Trim Then
                        If gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RootProjectID")).Text.Trim = fs_RootProject(rowNumber) Then
                            gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ParentProjectRetAvail")).Text = CStr(rowParentProjectRetAvail)
                            fs_ParentProjectRetAvail(i) = rowParentProjectRetAvail.ToString
                        End If
                    End If
                    If fs_PPRetApplied(rowNumber) <> "" Then
                        If fs_RootProject(rowNumber) = mdlWebUI.gp_GetCellText(gridBR.Rows(i), "ProjectID") Then
                            gridBR.Rows(i).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetAvail")).Text = CDbl(mdlWebUI.gp_GetCellText(gridBR.Rows(i), "RetAvail")) - CDbl(fs_PPRetApplied(rowNumber)) + CDbl(rowRetainer)
                        End If
                    End If
                Next

                ' After fp_calculateRetainage runs for this row, the RetainageAmt cell is filled
                ' from fs_RetainageAmt(rowNumber).
                fp_calculateRetainage(rowNumber)
                gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetainageAmt")).Text = fs_RetainageAmt(rowNumber)
            Case "PERCENTCOMPLETE"

                ' it shows the calculation for the percent complete
                If CDbl(fs_ContractAmt) > 0 Then

                    fs_Retainer(rowNumber) = fs_RowRetainer
                    fs_Discount(rowNumber) = fs_RowDiscount

                    ' An entry containing the currency symbol is read as an amount and turned into
                    ' a percent of the contract. For example, 2500 on a 10000 contract gives 25.
                    If fs_PercentComplete.Contains(mdlGProc.gs_decCurrSym) Then
                        fs_PercentComplete = Double.Parse(fs_PercentComplete.Remove(fs_PercentComplete.IndexOf(mdlGProc.gs_decCurrSym), 1)) / CDbl(fs_ContractAmt) * 100

                    End If

                    ' The total earned to date is the percent times the contract, for example 25%
                    ' of 10000 = 2500.
                    fs_TotalDue = (CDec(fs_PercentComplete) / 100) * CDbl(fs_ContractAmt)

                    ' The fixed fee already invoiced sums the fixedfee of this project's
                    ' transactions whose TransactionInvNum is not '0'. An empty result counts as
                    ' 0.
                    sqlStatement = "SELECT "
                    sqlStatement = sqlStatement & " SUM(TransactionTable.fixedfee) AS SumfixedfeeAmountToDate"
                    sqlStatement = sqlStatement & " FROM TransactionTable "
                    sqlStatement = sqlStatement & " WHERE (TransactionTable.TransactionInvNum <> '0') AND (TransactionTable.ProjectID= '" & Replace(Server.HtmlDecode(fs_ProjectID).ToString, "'", "''") & "');"
                    fc_FixFeeAmountToDate = mdlGDataAccess.gf_ExecuteQueryScalar(sqlStatement, CType(Session("cnGlobal"), OleDbConnection))
                    If fc_FixFeeAmountToDate = "" Then
                        fc_FixFeeAmountToDate = "0"
                    End If
                    ' The amount due starts from what is earned to date, minus service, service
                    ' tax, expense and expense tax already billed, plus the invoiced fixed fee.
                    ' Current and billed-to-date extras are then added.
                    fs_DueTemp = CDec(fs_TotalDue) - CDec(fs_ServiceAmtBilledtoDate) - CDec(fs_ServiceTaxAmtBilledToDate)
                    fs_DueTemp = CDec(fs_DueTemp) + CDec(fc_FixFeeAmountToDate)


                    fs_DueTemp = CDec(fs_DueTemp) - CDec(fs_ExpAmtBilledtoDate)
                    fs_DueTemp = CDec(fs_DueTemp) - CDec(fs_ExpTaxAmtBilledToDate)

                    ' adding the extras
                    fs_DueTemp = CDec(fs_DueTemp) + CDec(ExtraAmount) + CDec(fs_ExtraAmountBilledToDate) + CDec(ExtraTaxAmount) + CDec(fs_ExtraTaxAmtBilledToDate)

                    fs_DueTemp = CDec(fs_DueTemp) + CDec(ExtraExpAmount) + CDec(fs_ExtraExpAmountBilledToDate) + CDec(ExtraExpTaxAmount) + CDec(fs_ExtraExpTaxAmtBilledToDate)
                    ' modifying it to add only the non commision on expenses
                    fs_DueTemp = CDec(fs_DueTemp) + CDec(((CDec(fs_DueTemp) - CDec(fs_ExpAmt) - CDec(fs_ExpTaxAmt)) * (CDec(fs_MST) / 100)))

                    fs_DueTemp = CDec(fs_DueTemp) + CDec(fs_MainExpenseTaxAmt)

                    ' Discount and retainer are subtracted, and the row's fixed fee is added back
                    ' a few lines below.
                    fs_DueTemp = CDec(fs_DueTemp) - CDec(fs_RowDiscount) - CDec(fs_RowRetainer)

                    fs_ActualAmt = HttpUtility.HtmlDecode(gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "AmtBillable")).Text)

                    fs_fixedFee(rowNumber) = fs_FixedFeeAmt
                    fs_ServiceAmt(rowNumber) = fs_RowServiceAmt
                    fs_ActualServiceAmt(rowNumber) = CDbl(fs_ActualAmt)
                    fs_ExtraAmount(rowNumber) = CDbl(ExtraAmount)

                    fs_DueTemp = CDec(fs_DueTemp) + CDec(fs_fixedFee(rowNumber))

                    ' The WUD ratio is (service amount − fixed fee) / billable amount. For
                    ' example, (1400 − 500) / 1000 = 0.9. With skipWUDXtraTE set, the extra amount
                    ' is removed from both numerator and denominator. A denominator of zero or
                    ' less gives a ratio of 1.
                    If Not fs_ActualServiceAmt(rowNumber) Is Nothing Then
                        If ViewState("skipWUDXtraTE") = True Then
                            If CDbl(fs_ActualServiceAmt(rowNumber)) - CDbl(fs_ExtraAmount(rowNumber)) > 0 Then
                                fs_WUD(rowNumber) = (CDbl(fs_ServiceAmt(rowNumber)) - CDbl(fs_ExtraAmount(rowNumber)) - CDbl(fs_fixedFee(rowNumber))) / (CDbl(fs_ActualServiceAmt(rowNumber)) - CDbl(fs_ExtraAmount(rowNumber)))
                            Else
                                fs_WUD(rowNumber) = "1"
                            End If
                        Else
                            If CDbl(fs_ActualServiceAmt(rowNumber)) > 0 Then
                                fs_WUD(rowNumber) = (CDbl(fs_ServiceAmt(rowNumber)) - CDbl(fs_fixedFee(rowNumber))) / CDbl(fs_ActualServiceAmt(rowNumber))
                            Else
                                fs_WUD(rowNumber) = "1"
                            End If
                        End If
                    End If
                    ' The ratio is kept in the row's hdnWUDGrid hidden field.
                    CType(gridBR.Rows(rowNumber).FindControl("hdnWUDGrid"), HiddenField).Value = fs_WUD(rowNumber)

                    ' Only a due amount of zero or more is written back. A negative result leaves
                    ' the net bill and OriginalNetBill unchanged.
                    If fs_DueTemp <> "" Then
                        If CDec(fs_DueTemp) >= 0 Then
                            CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = FormatCurrency(fs_DueTemp, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                            gridBR.Rows(rowNumber).Cells(mdlWebUI.GetIndexByHeaderText(gridBR, "OriginalNetBill")).Text = FormatCurrency(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(fs_DueTemp)), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                        End If
                    End If
                End If
            Case "AMTNEXTDUE"

                ' Here the entered net bill is the input, and the service amount and its taxes are
                ' solved backwards from it.
                fs_ActualAmt = HttpUtility.HtmlDecode(gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "AmtBillable")).Text)

                If pSkipCalculateNetbill = False Then

                    ' The gross amount is net bill + retainer + discount. Expenses with their main
                    ' tax are (ExpAmt + ExpTaxAmt) × (1 + MET/100). Example: 1000 + 100 = 1100.
                    ' Expenses of 110 at MET 5 come to 115.5, with 5.5 of main expense tax. A 500
                    ' fixed fee then leaves 484.5 for service.
                    fs_NewExpense = (CDec(fs_NextDue) + CDec(fs_RowRetainer) + CDec(fs_RowDiscount))
                    fs_TotalExpenses = CDec(fs_ExpAmt) + CDec(fs_ExpTaxAmt)
                    fs_ExpenseModified = CDec(fs_TotalExpenses) + (CDec(fs_TotalExpenses) * (CDec(fs_MET) / 100))

                    fs_MainExpenseTaxAmount = CDbl(fs_ExpenseModified) - CDbl(fs_TotalExpenses)
                    tempAmtNextDue = CDec(fs_NewExpense) - CDec(fs_ExpenseModified) - CDec(fs_FixedFeeAmt)

                    ' The service part is the remainder divided by 1 + MST/100, rounded to
                    ' DecimalPlacesForAmounts. For example, 484.5 / 1.05 = 461.43, leaving 23.07
                    ' as main service tax.
                    fs_MainServiceAmt = FormatNumber(CDec(tempAmtNextDue) / (1 + (CDec(fs_MST) / 100)), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    fs_MainServiceTaxAmount = CDec(tempAmtNextDue) - CDec(fs_MainServiceAmt)
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "MainExpenseTaxAmt")).Text = FormatCurrency(fs_MainExpenseTaxAmount, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "MainServiceTaxAmt")).Text = FormatCurrency(fs_MainServiceTaxAmount, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

                    ' The ratio of service plus tax to service, both without the fixed fee,
                    ' carries the old tax proportion. For example, (1400 + 63 − 500) / (1400 −
                    ' 500) = 1.07. Below 0.01 of net service the ratio is 1, avoiding a division
                    ' by zero.
                    If (CDec(fs_RowServiceAmt) - CDec(fs_FixedFeeAmt)) < 0.01 Then
                        fs_MainBalWOTax = 1
                    Else
                        fs_MainBalWOTax = (CDbl(CDec(fs_RowServiceAmt)) + CDbl(CDec(fs_ServiceTaxAmt)) - CDbl(CDec(fs_FixedFeeAmt))) / (CDec(fs_RowServiceAmt) - CDec(fs_FixedFeeAmt))
                    End If

                    ' The ratio splits the main service amount into service and tax. For example,
                    ' 461.43 / 1.07 ≈ 431.24, with tax ≈ 30.19. The ServiceAmt cell shows the
                    ' service amount with the fixed fee added back: 931.24.
                    fs_RowServiceAmt = CDec(fs_MainServiceAmt) / CDec(fs_MainBalWOTax)
                    fs_ServiceTaxAmt = CDec(fs_MainServiceAmt) - CDec(fs_RowServiceAmt)
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ServiceAmt")).Text = FormatCurrency(CDec(fs_RowServiceAmt) + CDec(fs_FixedFeeAmt), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "ServiceTaxAmt")).Text = FormatCurrency(fs_ServiceTaxAmt, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If
                ' The per-row arrays are refreshed even when net-bill recalculation is skipped, so
                ' the WUD inputs stay current.
                fs_fixedFee(rowNumber) = fs_FixedFeeAmt
                fs_ServiceAmt(rowNumber) = CDbl(fs_RowServiceAmt) + CDbl(fs_FixedFeeAmt)
                fs_ActualServiceAmt(rowNumber) = CDbl(fs_ActualAmt)

                fs_ExtraAmount(rowNumber) = CDbl(ExtraAmount)

                ' The WUD ratio uses the same rule as in the percent-complete branch. It is
                ' skipped together with the back-solve.
                If pSkipCalculateNetbill = False Then
                    If Not fs_ActualServiceAmt(rowNumber) Is Nothing Then
                        If ViewState("skipWUDXtraTE") = True Then
                            If CDbl(fs_ActualServiceAmt(rowNumber)) - CDbl(fs_ExtraAmount(rowNumber)) > 0 Then
                                fs_WUD(rowNumber) = (CDbl(fs_ServiceAmt(rowNumber)) - CDbl(fs_ExtraAmount(rowNumber)) - CDbl(fs_fixedFee(rowNumber))) / (CDbl(fs_ActualServiceAmt(rowNumber)) - CDbl(fs_ExtraAmount(rowNumber)))
                            Else
                                fs_WUD(rowNumber) = "1"
                            End If
                        Else
                            If CDbl(fs_ActualServiceAmt(rowNumber)) > 0 Then
                                fs_WUD(rowNumber) = (CDbl(fs_ServiceAmt(rowNumber)) - CDbl(fs_fixedFee(rowNumber))) / CDbl(fs_ActualServiceAmt(rowNumber))
                            Else
                                fs_WUD(rowNumber) = "1"
                            End If
                        End If
                    End If
                    CType(gridBR.Rows(rowNumber).FindControl("hdnWUDGrid"), HiddenField).Value = fs_WUD(rowNumber)
                End If

                ' Retainage follows the same percent, cap and zero-floor rules as the discount
                ' branch, applied to the entered net bill.
                sqlStatement = "SELECT RetainagePercent FROM Project WHERE ProjectID = '" & Replace(Server.HtmlDecode(fs_ProjectID).ToString, "'", "''") & "'"
                fs_RetainagePercent = mdlGDataAccess.gf_ExecuteQueryScalar(sqlStatement, CType(Session("cnGlobal"), OleDbConnection))
                If fs_RetainagePercent = "" Then
                    fs_RetainagePercent = "0"
                End If

                fs_RowRetainageAmt = (CDec(fs_NextDue) * CDec(fs_RetainagePercent)) / 100
                If CDec(fs_MaxRetainage) <> 0 AndAlso CDec(fs_RowRetainageAmt) > (CDec(fs_MaxRetainage) - CDec(fs_RowRetainageTillDate)) Then
                    fs_RowRetainageAmt = CDec(fs_MaxRetainage) - CDec(fs_RowRetainageTillDate)
                End If

                If CDec(fs_RowRetainageAmt) < 0 Then
                    fs_RowRetainageAmt = "0" & mdlGProc.gs_decChar & "00"
                End If

                gridBR.Rows(rowNumber).Cells(mdlWebUI.gp_GetCellIndex(gridBR, "RetainageAmt")).Text = FormatCurrency(fs_RowRetainageAmt, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                ' The net bill is passed through gf_ConvertNumToUSDecimal and then
                ' gf_ConvertUSNumToGlobalDecimal before formatting. The result is written both to
                ' the text box and to the OriginalNetBill cell.
                CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = FormatCurrency(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(fs_NextDue)), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                gridBR.Rows(rowNumber).Cells(mdlWebUI.GetIndexByHeaderText(gridBR, "OriginalNetBill")).Text = FormatCurrency(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(fs_NextDue)), Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End Select

    End Sub

#End Region
End Class
