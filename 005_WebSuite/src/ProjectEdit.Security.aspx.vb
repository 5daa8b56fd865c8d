' Applies the user's permission and visibility flags, held in Session, to the project edit page,
' enabling or disabling its actions and masking money and cost figures the user may not see.
Imports System.Data.SqlClient
Imports System.Web.UI

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    Private Sub fp_ImplementProjectSecurity()

        lnkNew.Enabled = Session("AllowAddNew_Proj")
        btnCreatePhase.Enabled = Session("AllowAddNew_Proj")
        ' When adding is not allowed, the button's onclick attribute is also removed, so no client
        ' script is rendered for the disabled button.
        If Session("AllowAddNew_Proj") = False Then
            btnCreatePhase.Attributes.Remove("onclick")
        End If

        ' A ProjectID in the request means an existing project is being edited, so saving needs
        ' update rights; without it, saving creates a project and needs add rights.
        If Request.Params("ProjectID") <> Nothing Then
            lnkSave.Enabled = Session("AllowUpdate_Proj")
        Else
            lnkSave.Enabled = Session("AllowAddNew_Proj")
        End If

        lnkClone.Enabled = Session("AllowAddNew_Proj")
        btnBilling.Enabled = Session("AllowSetBillingInfo_Proj")
        btnOptions.Enabled = Session("AccessToDetailTab_Proj")

        If Session("AllowAddNew_ClientProjScreen") = True Then
            cmdAddNewClient.Enabled = Session("AllowAddNew_ClientProjScreen")
        Else
            cmdAddNewClient.Enabled = False
        End If

        ' Each real amount box is paired with a masked box, and only one of each pair is shown;
        ' masked boxes are disabled and filled with asterisks.
        If Session("Show_ContractAmount") = True Then
            txtContractAmt.Visible = True
            txtLaborAmt.Visible = True
            txtExpAmt.Visible = True
            txtContAmtHide.Visible = False
            txtLaborAmtHidden.Visible = False
            txtExpAmtHidden.Visible = False
        ElseIf Session("Show_ContractAmount") = False Then
            txtContractAmt.Visible = False
            txtLaborAmt.Visible = False
            txtExpAmt.Visible = False
            txtContAmtHide.Visible = True
            txtContAmtHide.Enabled = False
            txtContAmtHide.Text = "**********"
            txtLaborAmtHidden.Visible = True
            txtLaborAmtHidden.Enabled = False
            txtLaborAmtHidden.Text = "**********"
            txtExpAmtHidden.Visible = True
            txtExpAmtHidden.Enabled = False
            txtExpAmtHidden.Text = "**********"
        End If

        ' Without cost rights, each cost label shows a dash; otherwise the labels are left
        ' unchanged.
        If Session("Show_CostRelatedInfo") = False Then
            lblNetLaborCost.Text = "-"
            lblExtraLaborCost.Text = "-"
            lblTotLbrCostAmt.Text = "-"
            lblNonReimbExpCost.Text = "-"
            lblReimbExpCost.Text = "-"
            lblTotExpCostAmt.Text = "-"
            lblTotalCost.Text = "-"
        End If
    End Sub
End Class
