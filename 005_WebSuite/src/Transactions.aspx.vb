' Handles a grid of paid bills and a discount dialog opened from it, and spells amounts out in
' words. A row's discount button makes the grid's RowCommand handler load that bill's discount
' line from APTransactionDetails into the dialog's labels, text box and hidden fields.
' lnkDOK_Click then calls fp_UpateDiscountTransaction and clears those hidden fields. Every query
' takes its connection from Session("cnGlobal"). Session("gs_DataProvider") decides whether GUIDs
' are written as Jet {guid {...}} literals or as quoted '{...}' strings. SpellNumber works with
' GetHundreds, GetTens and GetDigit to turn a numeric string into words, with the cents written as
' a fraction.
Imports System.Data.OleDb

Partial Public Class APWriteChecks
    Inherits BasePage


#Region "User-Thru Functions"

    ''' <summary>
    ''' Paging rebuilds the rows, so the pay-amount boxes of checked rows must be enabled again.
    ''' </summary>
    Private Sub gridPaidBills_PageIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPaidBills.PageIndexChanged
        EnableTextBoxInGridPaid()
    End Sub

    Private Sub gridPaidBills_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridPaidBills.RowCommand
        Dim dRow As GridViewRow
        ' Only the "SelectDiscountRow" argument is handled; the NamingContainer of the button that
        ' raised the command is its GridViewRow.
        If e.CommandArgument = "SelectDiscountRow" Then
            dRow = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            fp_FillDiscountDetailsPerRow(dRow)
        End If
    End Sub

    ''' <summary>
    ''' Reads the bill and transaction IDs from the row's cells and fills the discount dialog. If a
    ''' debit line of type 11 with a null CreditAccountID exists, it also loads the detail ID, date,
    ''' amount and credit account. Any exception is logged and not rethrown, so the fields set
    ''' before the failure keep their values.
    ''' </summary>
    Private Sub fp_FillDiscountDetailsPerRow(ByRef discRow As GridViewRow)
        Dim dtDiscTransDet As DataTable = Nothing
        Dim strSQL As String = ""
        Dim strAPTransactionID As String
        Dim strVendorBillID As String
        Dim dblAmountPaid As Double = 0
        Dim strCreditSQL As String
        Dim strCreditAccountID As String

        Try
            strVendorBillID = discRow.Cells(gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
            strAPTransactionID = discRow.Cells(gp_GetCellIndex(gridPaidBills, "ApTransactionID")).Text
            hdnDiscountVendorBillID.Value = ""
            hdnDiscountVendorBillID.Value = strVendorBillID
            hdnDiscountAPTransactionID.Value = strAPTransactionID
            ' These calls come before any field is filled, so whatever they reset is then
            ' overwritten with this row's values.
            fp_FillPayVBCombo()
            fp_ClearDiscountDetails()
            ' Guid.Parse accepts braced or unbraced input, and ToString("D") gives the bare
            ' lowercase hyphenated form, ready to be wrapped in the provider-specific braces. Cell
            ' text that is not a GUID throws and lands in the Catch.
            strVendorBillID = fp_GuidText(strVendorBillID)
            strAPTransactionID = fp_GuidText(strAPTransactionID)

            strSQL = "SELECT * FROM [APTransactionDetails]  WHERE  [TransactionType]= " & 11 & " AND CreditAccountID Is NULL AND [VendorBillID] ="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL = strSQL & "{guid {" & strVendorBillID & "}}"
            Else
                strSQL = strSQL & "'{" & strVendorBillID & "}'"
            End If
            strSQL = strSQL & " AND ApTransactionID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL = strSQL & "{guid {" & strAPTransactionID & "}};"
            Else
                strSQL = strSQL & "'{" & strAPTransactionID & "}';"
            End If
            dtDiscTransDet = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQL, True)

            ' When the row's hdnIsAmountDueUpdated is "True", its hidden amount replaces the cell
            ' text. Otherwise the hidden field is given the cell text, so both end up holding the
            ' amount shown.
            If CType(discRow.FindControl("hdnIsAmountDueUpdated"), HiddenField).Value = "True" Then
                discRow.Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text = CType(discRow.FindControl("hdnAmountDueUpdated"), HiddenField).Value
            Else
                CType(discRow.FindControl("hdnAmountDueUpdated"), HiddenField).Value = discRow.Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text
            End If
            lblVendor.Text = discRow.Cells(gp_GetCellIndex(gridPaidBills, "Vendor")).Text & ""
            lblBillNo.Text = discRow.Cells(gp_GetCellIndex(gridPaidBills, "Bill Number")).Text & ""
            lblAmtDue.Text = discRow.Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text & ""
            lblDDate.Text = discRow.Cells(gp_GetCellIndex(gridPaidBills, "BillDate")).Text & ""
            lblOriginalAmt.Text = discRow.Cells(gp_GetCellIndex(gridPaidBills, "Bill Amount")).Text & ""
            lblAmtToPay.Visible = False
            lblAmtToPay.Style.Add("display", "none")

            ' Only an existing discount line supplies the detail ID, date, stored amount and
            ' credit account; without one, those dialog fields keep what was set before.
            If dtDiscTransDet.Rows.Count > 0 Then
                ' Only the first matching row's DebitAccountID is used, with single quotes doubled
                ' inside the literal.
                strSQL = "Select [APTransDetailID] From [APTransactionDetails] Where CreditAccountID Is NUll AND DebitAccountID= '" & Convert.ToString(dtDiscTransDet.Rows(0)("DebitAccountID")).Replace("'", "''") & "' AND VendorBillID = "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strSQL = strSQL & "{guid {" & strVendorBillID & "}}"
                Else
                    strSQL = strSQL & "'{" & strVendorBillID & "}'"
                End If
                strSQL = strSQL & " AND ApTransactionID = "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strSQL = strSQL & "{guid {" & strAPTransactionID & "}}"
                Else
                    strSQL = strSQL & "'{" & strAPTransactionID & "}'"
                End If
                strSQL = strSQL & "  AND TransactionType=" & 11 & ";"
                hdnDiscountTransactionDetailID.Value = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))
                ' Overwrites the bill date set above with the discount line's transaction date.
                lblDDate.Text = dtDiscTransDet.Rows(0)("TransactionDate") & ""
                ' An empty row-level hdnPrevDiscountAmt is seeded from the stored DebitAmount; a
                ' value it already holds is kept.
                If CType(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value = "" Then
                    CType(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value = dtDiscTransDet.Rows(0)("DebitAmount") & ""
                    txtDiscountAmt.Text = dtDiscTransDet.Rows(0)("DebitAmount") & ""
                Else
                    txtDiscountAmt.Text = CType(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value
                End If

                ' Looks up the credit-side line of the same transaction, bill and type; its
                ' account selects the dialog's discount account.
                strCreditSQL = "SELECT CreditAccountID FROM APTransactionDetails WHERE APTransactionID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    strCreditSQL = strCreditSQL & "{guid {" & strAPTransactionID & "}}"
                Else
                    strCreditSQL = strCreditSQL & "'{" & strAPTransactionID & "}'"
                End If
                ' Here the bill GUID is formatted by gf_GetBackendCompatibleGuidString instead of
                ' the inline provider branch.
                strCreditSQL = strCreditSQL & " AND VendorBillID=" & gf_GetBackendCompatibleGuidString(strVendorBillID)
                strCreditSQL = strCreditSQL & " AND TransactionType=" & 11
                strCreditSQL = strCreditSQL & "  AND CreditAccountID IS NOT NULL;"

                strCreditAccountID = gf_ExecuteQueryScalar(strCreditSQL, CType(Session("cnGlobal"), OleDbConnection))

                'Populate Bank/Credit Account associated with the selected 
                gf_HandleMissingComboItem(ddDiscountAcct, strCreditAccountID, False, True)
            End If
            ' Runs whether or not a line was found, so txtDiscountAmt always ends up equal to the
            ' row's hidden value. Example: stored DebitAmount "25.00" with an empty row field
            ' makes the row field, label, text box and page-level hidden field all "25.00".
            lblDiscount.Text = CType(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value
            hdnPrevDiscountAmt.Value = CType(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value
            txtDiscountAmt.Text = lblDiscount.Text
            hdnOpenDiscountDialog.Value = "True"
            ' Reset here and again in lnkDOK_Click, so each opening starts as unchanged.
            hdnIsDiscountAmountUpdated.Value = "False"
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Style is reached by late binding, so a control without a Style property fails at run time;
    ''' Nothing is ignored. Both display and visibility are set so either CSS rule hides or shows
    ''' the control.
    ''' </summary>
    Public Sub fp_SetVisibilityCssStyle(ByVal pObjControl As Object, ByVal pDisplay As Boolean)
        If pObjControl IsNot Nothing Then
            If pDisplay = True Then
                pObjControl.Style.Add("display", "block")
                pObjControl.Style.Add("visibility", "visible")
            Else
                pObjControl.Style.Add("display", "none")
                pObjControl.Style.Add("visibility", "hidden")
            End If
        End If
    End Sub

    Private Sub gridPaidBills_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridPaidBills.RowDataBound

        Select Case e.Row.RowType

            Case DataControlRowType.Header
            Case DataControlRowType.DataRow
                ' OrElse skips the security lookup when the session flag is already False. A
                ' missing session value compares equal to False, which also disables the button.
                If Session("AllowDiscount_Checks") = False OrElse gf_GetSingleSecuritySetting(58, 2) = False Then
                    CType(e.Row.FindControl("imgDiscount"), ImageButton).Enabled = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The sort expression is not used; data is fetched again and rebound, and the text boxes are
    ''' re-enabled only after binding, because binding recreates the rows.
    ''' </summary>
    Private Sub gridPaidBills_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridPaidBills.Sorting
        fp_ShowHidePayVB_NonRem()
        fp_GetPaidBillDetails(hdnAPTransID.Value, hdnCheckId.Value)
        fp_FillgridPaidBills(False, hdnAPTransID.Value)
        EnableTextBoxInGridPaid()
    End Sub

#End Region

#Region "Private Procedures"

    ''' <summary>
    ''' Removes the culture's group separator, splits at gs_DecimalSeperator, then converts three
    ''' digits at a time from the right. Example "1,234.5": cents "50", group "234" gives "Two
    ''' Hundred Thirty Four", group "1" gives "One Thousand ", so the result is "One Thousand Two
    ''' Hundred Thirty Four and 50 /100" with the cents part padded by asterisks.
    ''' </summary>
    Private Function SpellNumber(ByVal MyNumber As String)

        'remove the Group Seperators
        MyNumber = MyNumber.Replace(Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator, "")

        Dim Dollars, Cents, Temp
        Dim DecimalPlace, Count
        ' Place is indexed by Count; Place(1) stays Nothing, so the lowest group gets no scale
        ' word.
        Dim Place(9) As String
        Place(2) = " Thousand "
        Place(3) = " Million "
        Place(4) = " Billion "
        Place(5) = " Trillion "
        ' String representation of amount.
        MyNumber = Convert.ToString(MyNumber)

        ' Position of decimal place 0 if none.
        DecimalPlace = InStr(MyNumber, gs_DecimalSeperator)
        ' Convert cents and set MyNumber to dollar amount.
        If DecimalPlace > 0 Then
            ' Cents are truncated, not rounded: ".567" gives "56", and ".5" is padded to "50".
            Cents = Left(Mid(MyNumber, DecimalPlace + 1), 2)
            If Len(Cents) = 1 Then Cents = Cents & "0"
            MyNumber = Trim(Left(MyNumber, DecimalPlace - 1))
        End If

        Count = 1

        While MyNumber <> ""
            ' Convert last 3 digits of MyNumber to word equivalent.
            Temp = GetHundreds(Right(MyNumber, 3))

            ' A "000" group yields Nothing from GetHundreds, so its scale word is skipped:
            ' "1000000" gives "One Million ".
            If Temp <> "" Then Dollars = Temp & Place(Count) & Dollars
            If Len(MyNumber) > 3 Then
                ' Remove last 3 converted digits from MyNumber.
                MyNumber = Left(MyNumber, Len(MyNumber) - 3)
            Else
                MyNumber = ""
            End If
            Count = Count + 1
        End While

        ' Dollars starts as Nothing, which matches "" when every group is zero, e.g. "0.75" gives
        ' "zero  and 75 /100".
        Select Case Dollars
            Case ""
                Dollars = "zero "
            Case "One"
                Dollars = "One "
        End Select

        ' Without a decimal separator Cents stays Nothing and becomes " and 00/100".
        Select Case Cents
            Case ""
                Cents = " and 00/100"
            Case Else
                Cents = " and " & Cents & " /100"
        End Select

        ' PadRight applies only to the cents text, which is filled with asterisks to 50
        ' characters.
        Return Dollars & Cents.ToString.PadRight(50, "*")

    End Function

    ''' <summary>
    ''' Zero input exits with Nothing, which callers treat as empty. Input is left-padded to three
    ''' digits, e.g. "105" becomes "One Hundred Five" and "100" becomes "One Hundred ".
    ''' </summary>
    Private Function GetHundreds(ByVal MyNumber As String)

        Dim Result As String

        If Val(MyNumber) = 0 Then
            Exit Function
        End If

        MyNumber = Right("000" & MyNumber, 3)

        If Mid(MyNumber, 1, 1) <> "0" Then
            Result = GetDigit(Mid(MyNumber, 1, 1)) & " Hundred "
        End If

        If Mid(MyNumber, 2, 1) <> "0" Then
            Result = Result & GetTens(Mid(MyNumber, 2))
        Else
            Result = Result & GetDigit(Mid(MyNumber, 3))
        End If
        GetHundreds = Result

    End Function

    ''' <summary>
    ''' A leading 1 maps the whole pair to a teen word; otherwise the tens word is followed by the
    ''' unit word, e.g. "40" becomes "Forty ".
    ''' </summary>
    Private Function GetTens(ByVal TensText As String)

        Dim Result As String

        Result = ""           ' Null out the temporary function value.

        If Val(Left(TensText, 1)) = 1 Then ' If value between 10-19...
            Select Case Val(TensText)
                Case 10 : Result = "Ten"
                Case 11 : Result = "Eleven"
                Case 12 : Result = "Twelve"
                Case 13 : Result = "Thirteen"
                Case 14 : Result = "Fourteen"
                Case 15 : Result = "Fifteen"
                Case 16 : Result = "Sixteen"
                Case 17 : Result = "Seventeen"
                Case 18 : Result = "Eighteen"
                Case 19 : Result = "Nineteen"
            End Select
        Else ' If value between 20-99...
            Select Case Val(Left(TensText, 1))
                Case 2 : Result = "Twenty "
                Case 3 : Result = "Thirty "
                Case 4 : Result = "Forty "
                Case 5 : Result = "Fifty "
                Case 6 : Result = "Sixty "
                Case 7 : Result = "Seventy "
                Case 8 : Result = "Eighty "
                Case 9 : Result = "Ninety "
            End Select
            Result = Result & GetDigit _
            (Right(TensText, 1))  ' Retrieve ones place.
        End If
        GetTens = Result

    End Function

    ''' <summary>
    ''' Any value other than 1 to 9, zero included, returns an empty string.
    ''' </summary>
    Private Function GetDigit(ByVal Digit As String)
        Dim strRet As String

        Select Case Val(Digit)
            Case 1 : strRet = "One"
            Case 2 : strRet = "Two"
            Case 3 : strRet = "Three"
            Case 4 : strRet = "Four"
            Case 5 : strRet = "Five"
            Case 6 : strRet = "Six"
            Case 7 : strRet = "Seven"
            Case 8 : strRet = "Eight"
            Case 9 : strRet = "Nine"
            Case Else : strRet = ""
        End Select
        Return strRet

    End Function

    Private Shared Function fp_GuidText(ByVal value As String) As String
        Return Guid.Parse(value).ToString("D")
    End Function

    ''' <summary>
    ''' Uses MAX so several matching type-4 lines still give one scalar; the result is returned
    ''' through the function name.
    ''' </summary>
    Private Function GetDebitAccountID(ByVal apTransactionID As String, ByVal vendorBillID As String)
        Dim strSQL As String = ""

        apTransactionID = fp_GuidText(apTransactionID)
        vendorBillID = fp_GuidText(vendorBillID)

        strSQL = "Select MAX(DebitAccountID) From  [APTransactionDetails] WHERE APTransactionID="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            strSQL = strSQL & "{guid {" & apTransactionID & "}}"
        Else
            strSQL = strSQL & "'{" & apTransactionID & "}'"
        End If
        strSQL = strSQL & " AND VendorBillID="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            strSQL = strSQL & "{guid {" & vendorBillID & "}}"
        Else
            strSQL = strSQL & "'{" & vendorBillID & "}'"
        End If
        strSQL = strSQL & " AND TransactionType=" & 4 & ""
        GetDebitAccountID = gf_ExecuteQueryScalar(strSQL, CType(Context.Session("cnGlobal"), OleDbConnection))
    End Function

    ''' <summary>
    ''' Only enables boxes in checked rows; boxes in unchecked rows keep their current state.
    ''' </summary>
    Private Sub EnableTextBoxInGridPaid()
        Dim i As Integer = 0
        For i = 0 To gridPaidBills.Rows.Count - 1
            If (CType(gridPaidBills.Rows(i).FindControl("chkSelPaidBill"), CheckBox).Checked) Then
                Dim txtBox As TextBox = CType(gridPaidBills.Rows(i).FindControl("txtPayAmtGrid"), TextBox)
                txtBox.Enabled = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' After the update call, clears the dialog's hidden IDs and flag so the next opening starts
    ''' fresh, then re-enables the checked rows' boxes for this postback.
    ''' </summary>
    Private Sub lnkDOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDOK.Click
        fp_UpateDiscountTransaction("", "")
        hdnDiscountVendorBillID.Value = ""
        hdnIsDiscountAmountUpdated.Value = "False"
        hdnDiscountAPTransactionID.Value = ""
        EnableTextBoxInGridPaid()
    End Sub

#End Region

End Class
