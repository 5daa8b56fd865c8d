Option Strict Off

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Globalization
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing

Partial Public Class br
    Inherits BasePage

#Region "WIP Form Load"

#Region "Event Handlers"

    Protected Sub txtPercentComplete_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'DESCRIPTION:   This procedure determines which row in the grid needs to be updated in the back end. 
        'ARGUMENTS:     (1) sender As System.Object, (2) e As System.EventArgs
        'RETURNS:       N/A
        Dim iRow As Integer
        Dim sID As String, sContractValue As String
        Dim dblContractValue As Double
        sID = sender.clientid
        ' The grid row index comes from the sender's ClientID, so an ID in any other pattern makes
        ' Convert.ToInt32 throw.
        sID = sID.Replace("gridBR_ctl", "")
        sID = sID.Replace("_txtPercentComplete", "")
        iRow = Convert.ToInt32(sID)
        ' The number in the ID is two above the Rows index, so gridBR_ctl05_txtPercentComplete
        ' gives 05 and row 3.
        iRow = iRow - 2

        If DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = "" Then
            Alert.Show("Percent complete value is required. Please enter the necessary data.", "", False, "", Page.Title)
            DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Focus()
            ' ViewState keyed by the textbox ClientID holds the last accepted entry, so a blank
            ' entry is put back to that value, or to 0 if there is none.
            If Not ViewState(DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).ClientID) = Nothing Then
                DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = ViewState(DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).ClientID)
            Else
                DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = "0"
                ViewState(DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).ClientID) = "0"
            End If
        Else
            ViewState(DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).ClientID) = DirectCast(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text
        End If

        'assign contract value to local variable
        sContractValue = mdlWebUI.gp_GetCellText(gridBR.Rows(iRow), "ContractAmount")


        If CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text.Contains(mdlGProc.gs_decCurrSym) Then
            'if user enters currency value in percent complete, find out percentage value form the contract value
            dblContractValue = FormatNumber(CDbl(gridBR.Rows(iRow).Cells(16).Text.Replace("&#160;", "")), gs_BQNumberFormatInfo.NumberDecimalDigits)
            ' A currency entry becomes a share of the contract, so $5,000 against a contract of
            ' 20,000 gives 25. A contract of zero or less gives 0 and avoids dividing by zero.
            If dblContractValue > 0 Then
                CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = FormatNumber((gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text.Replace(mdlGProc.gs_decCurrSym, ""))) / dblContractValue * 100, gs_BQNumberFormatInfo.NumberDecimalDigits)
            Else
                CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = 0
            End If
        Else
            ' This compares cell text with a number and depends on Option Strict Off to convert it
            ' at run time.
            If sContractValue > 0 Then
                CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = FormatNumber(CDbl(gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text)), gs_BQNumberFormatInfo.NumberDecimalDigits)
            Else
                CType(gridBR.Rows(iRow).FindControl("txtPercentComplete"), TextBox).Text = 0
            End If
        End If

        ' These recalculations run after the formatting and currency conversion above, so they
        ' read the converted percentage.
        hdnPercentageChanged.Value = True
        fp_ReFillPercentCompleteArray()
        fp_UpdateRowTotals(iRow, "PercentComplete", False)
        fp_UpdateRowTotals(iRow, "AmtNextDue", False)
        fp_UpdateGridTotals()
    End Sub

    Protected Sub txtDiscount_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'DESCRIPTION:   This procedure determines which row in the grid needs to be updated in the back end. 
        'ARGUMENTS:     (1) sender As System.Object, (2) e As System.EventArgs
        'RETURNS:       N/A
        Dim iRow As Integer
        Dim sID As String
        sID = sender.clientid
        sID = sID.Replace("gridBR_ctl", "")
        sID = sID.Replace("_txtDiscount", "")
        iRow = Convert.ToInt32(sID)
        ' Same ID-to-row mapping as for percent complete.
        iRow = iRow - 2
        fp_UpdateRowTotals(iRow, "Discount", False)
        fp_UpdateGridTotals()
    End Sub

    Protected Sub txtExpenses_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'DESCRIPTION:   This procedure determines which row in the grid needs to be updated in the back end. 
        'ARGUMENTS:     (1) sender As System.Object, (2) e As System.EventArgs
        'RETURNS:       N/A
        Dim iRow As Integer
        Dim sID As String
        sID = sender.clientid
        sID = sID.Replace("gridBR_ctl", "")
        sID = sID.Replace("_txtExpenses", "")
        iRow = Convert.ToInt32(sID)
        ' Same ID-to-row mapping as for percent complete.
        iRow = iRow - 2

        fp_UpdateRowTotals(iRow, "Expense", False)
        fp_UpdateGridTotals()
    End Sub

    Protected Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        'ARGUMENTS:     (1) sender As System.Object, (2) e As System.EventArgs
        'RETURNS:       N/A
        fp_Close()
    End Sub

#End Region

#Region "Unique Functions"

    Protected Sub fp_Close()
        'DESCRIPTION: This function sets a variable that determines if the query is reset before loading the Session Query
        'ARGUMENTS:   N/A
        'RETURNS:     N/A

        fp_SaveDisplaySettings()
        gp_ResetTEEL(False)
        Session("ResetTEEL") = False
        MaintainScrollPositionOnPostBack = False
        ' Only FromReminders=true passes true to LogoutNavigator; any other value, or none, calls
        ' it with no argument.
        If Not Request.QueryString.Item("FromReminders") Is Nothing Then
            If Request.QueryString("FromReminders") = "true" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(br), "Alert Message", "<script language=Javascript> LogoutNavigator(true); </script>")
            Else
                Page.ClientScript.RegisterClientScriptBlock(GetType(br), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")

            End If
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(br), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")
        End If
    End Sub

#End Region

#End Region

End Class
