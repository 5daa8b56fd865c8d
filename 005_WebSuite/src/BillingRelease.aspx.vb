' Supports the billing release page by loading two tax ceiling settings into decimal fields of the
' class and by refreshing one grid row's shown amounts from that row's hidden fields. Both
' settings are read over the OleDb connection held in session under "cnGlobal". During the row
' refresh, a target is written only when its hidden field differs from that field's skip value;
' otherwise the existing text stays in place.
Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb


Partial Public Class br
    Inherits BasePage

    Private Sub fp_GetCeilingTaxSettings()

        Dim mstCeil As String = String.Empty
        Dim metCeil As String = String.Empty

        ' "0" is passed as the default, and an empty result is still mapped to zero below.
        mstCeil = gf_GetSettings( _
                        CType(Session("cnGlobal"), OleDb.OleDbConnection), _
                        "TAXES_MSTCEILING", "0", False, "", False)

        If mstCeil = "" Then
            decMSTCeil = 0D
        Else
            ' The text is parsed as a Double before it becomes a Decimal, so a non-numeric setting
            ' throws rather than falling back to zero.
            decMSTCeil = CDec(Convert.ToDouble(mstCeil))
        End If

        metCeil = gf_GetSettings( _
                        CType(Session("cnGlobal"), OleDb.OleDbConnection), _
                        "TAXES_METCEILING", "0", False, "", False)

        If metCeil = "" Then
            decMETCeil = 0D
        Else
            decMETCeil = CDec(Convert.ToDouble(metCeil))
        End If


    End Sub

    ''' <summary>
    ''' rowNumber indexes gridBR.Rows directly, so it must lie within the current rows. Each hidden
    ''' value is HTML-encoded before it becomes cell text.
    ''' </summary>
    Private Sub fp_UpdateBRGridAfterWUD(rowNumber As Integer)


        ' The billable and service amounts use "-1" as their skip value, while every field below
        ' uses "0".
        If CType(gridBR.Rows(rowNumber).FindControl("hdnBillableGrid"), HiddenField).Value <> "-1" Then
            gridBR.Rows(rowNumber).Cells(gp_GetCellIndex(gridBR, "AmtBillable")).Text = HttpUtility.HtmlEncode(CType(gridBR.Rows(rowNumber).FindControl("hdnBillableGrid"), HiddenField).Value)
        End If

        If CType(gridBR.Rows(rowNumber).FindControl("hdnServiceAmt"), HiddenField).Value <> "-1" Then
            gridBR.Rows(rowNumber).Cells(gp_GetCellIndex(gridBR, "ServiceAmt")).Text = HttpUtility.HtmlEncode(CType(gridBR.Rows(rowNumber).FindControl("hdnServiceAmt"), HiddenField).Value)
        End If

        ' These are string comparisons, so a value such as "0.00" is not skipped and is written
        ' into the cell.
        If CType(gridBR.Rows(rowNumber).FindControl("hdnServiceTaxAmt"), HiddenField).Value <> "0" Then
            gridBR.Rows(rowNumber).Cells(gp_GetCellIndex(gridBR, "ServiceTaxAmt")).Text = HttpUtility.HtmlEncode(CType(gridBR.Rows(rowNumber).FindControl("hdnServiceTaxAmt"), HiddenField).Value)
        End If

        If CType(gridBR.Rows(rowNumber).FindControl("hdnNetBill"), HiddenField).Value <> "0" Then
            Dim netBillTextValue As String = CType(gridBR.Rows(rowNumber).FindControl("hdnNetBill"), HiddenField).Value
            ' An empty value passes the "0" check, so it is caught here and the box is left
            ' unchanged.
            If netBillTextValue <> "" Then
                ' The net bill goes into the editable next-due box, not a cell. It is converted to
                ' a US decimal, then to the global decimal form, and then formatted as currency
                ' using the session's decimal places for amounts.
                CType(gridBR.Rows(rowNumber).FindControl("txtAmtNextDue"), TextBox).Text = FormatCurrency(gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(netBillTextValue)), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            End If
        End If

        If CType(gridBR.Rows(rowNumber).FindControl("hdnMainServiceTaxAmt"), HiddenField).Value <> "0" Then
            gridBR.Rows(rowNumber).Cells(gp_GetCellIndex(gridBR, "MainServiceTaxAmt")).Text = HttpUtility.HtmlEncode(CType(gridBR.Rows(rowNumber).FindControl("hdnMainServiceTaxAmt"), HiddenField).Value)
        End If

        If CType(gridBR.Rows(rowNumber).FindControl("hdnFixedFeeAmt"), HiddenField).Value <> "0" Then
            gridBR.Rows(rowNumber).Cells(gp_GetCellIndex(gridBR, "FixedFeeAmt")).Text = HttpUtility.HtmlEncode(CType(gridBR.Rows(rowNumber).FindControl("hdnFixedFeeAmt"), HiddenField).Value)
        End If

        If CType(gridBR.Rows(rowNumber).FindControl("hdnTotalLabour"), HiddenField).Value <> "0" Then
            gridBR.Rows(rowNumber).Cells(gp_GetCellIndex(gridBR, "TotalLabour")).Text = HttpUtility.HtmlEncode(CType(gridBR.Rows(rowNumber).FindControl("hdnTotalLabour"), HiddenField).Value)
        End If
    End Sub

End Class
