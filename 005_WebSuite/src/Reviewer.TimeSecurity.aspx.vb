' Builds the reviewer page's client-side picker links and loads the current user's time-entry
' permissions. fp_setListAttributes reads the view-by dropdown and the filter checkbox. It then
' writes onclick handlers on the From and To list images that call GetFullList with a query string
' chosen for that selection. fp_GetTimeCardUserSecurity first grants every right. Unless the
' session user is SUPERVISOR, it then reads two pipe-delimited permission strings and clears each
' right whose flag is 0. Results go to Session for use elsewhere and to ViewState for values kept
' with this page across postbacks.
Imports System.Data.OleDb
Imports BasicFrame.WebControls
Imports System.Web.UI.HtmlControls
Partial Public Class Reviewer
    Inherits BasePage
    ''' <summary>
    ''' Filter checkbox state, refreshed each time fp_setListAttributes runs and written into the
    ''' list URLs as True or False.
    ''' </summary>
    Dim blnFilter As Boolean

    ''' <summary>
    ''' Rewires both list images on every call, so it has to run after any change to cmbViewBy or
    ''' chkFilters for the links to match. If the selected text matches none of the captions, the
    ''' images keep whatever onclick they had before.
    ''' </summary>
    Private Sub fp_setListAttributes()
        blnFilter = chkFilters.Checked
        ' The branches compare the visible caption, not the item value, so changing a caption or a
        ' session label moves the selection into another branch or into none.
        Dim cmbSelection As String = cmbViewBy.SelectedItem.Text
        ' The captions are rebuilt from session custom labels. With an employee label of Staff and
        ' a vendor label of Vendor, the first option must read exactly "All Staffs and Vendors".
        ' Both this option and Approved By use txtBx=2 and ReqObj=1, and the two ViewState flags
        ' render as empty text if they have not been set.
        If cmbSelection = "All " & Session("gs_Employee_CusLabels_0") & "s and " & Session("VNDRCustonLabel") & "s" OrElse cmbSelection = "Approved By" Then
            'when "All" is choosen from drop down then option to check list for employee resources and vendor resources
            If cmbViewBy.Text <> "Approved By" Then
                ' Only the target text box differs between the From and To links. The Approved By
                ' branch below adds ShowSupervisor=True.
                imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=2&ReqObj=1&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "','divFullList','txtFrom');return false;")
                imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=2&ReqObj=1&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "','divFullList','txtTo');return false;")
            Else
                imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=2&ReqObj=1&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&ShowSupervisor=True','divFullList','txtFrom');return false;")
                imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=2&ReqObj=1&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&ShowSupervisor=True','divFullList','txtTo');return false;")
            End If
        ElseIf cmbSelection = Session("gs_Employee_CusLabels_0") & "s Only" Then
            'when "Employee Resources Only" is choosen from drop down then option to check list for only employee resources 
            imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=0&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "','divFullList','txtFrom');return false;")
            ' Single-type resource lists use txtBx=1 and choose the type by ReqObj: 0 here and 2
            ' for vendors below.
            imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=0&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "','divFullList','txtTo');return false;")
        ElseIf cmbSelection = Session("VNDRCustonLabel") & "s Only" Then
            'when "Vendor Resources Only" is choosen from drop down then option to check list for only vendor resources 
            imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=2&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "','divFullList','txtFrom');return false;")
            imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=2&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "','divFullList','txtTo');return false;")
        ElseIf cmbSelection = Session("gs_Project_CusLabels_0") & "s" Then
            'when "Projects" is choosen from drop down then option to check list for projects 
            imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=1&MIProjStat=true&status=false&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&pAllowViewTEExpOfProjsIManage=" & Me.ViewState("giViewTEndExpForProjsImanage") & "','divFullList','txtFrom');return false;")
            ' Project lists also use txtBx=1 with ReqObj=1 but add MIProjStat, status and the
            ' managed-projects ViewState flag. The client options below switch txtBx to 5, and
            ' client groups switch it to 10.
            imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=1&ReqObj=1&MIProjStat=true&status=false&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&pAllowViewTEExpOfProjsIManage=" & Me.ViewState("giViewTEndExpForProjsImanage") & "','divFullList','txtTo');return false;")
        ElseIf cmbSelection = Session("Client_CustomLabel") & "s" Then
            'when "Clients" is choosen from drop down then option to check list for clients 
            imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=5&ReqObj=0&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&pAllowViewTEExpOfProjsIManage=" & Me.ViewState("giViewTEndExpForProjsImanage") & "','divFullList','txtFrom');return false;")
            imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=5&ReqObj=0&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&pAllowViewTEExpOfProjsIManage=" & Me.ViewState("giViewTEndExpForProjsImanage") & "','divFullList','txtTo');return false;")
        ElseIf cmbSelection = Session("Client_CustomLabel") & " Groups" Then
            'when "Client Groups" is choosen from drop down then option to check list for client groups 
            imgListFrom.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=10&ReqObj=0&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&pAllowViewTEExpOfProjsIManage=" & Me.ViewState("giViewTEndExpForProjsImanage") & "','divFullList','txtFrom');return false;")
            imgListTo.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=10&ReqObj=0&flts=" & blnFilter & "&giAllowViewManagedOnlyRevwr=" & Me.ViewState("giAllowViewManagedOnlyRevwr") & "&pAllowViewTEExpOfProjsIManage=" & Me.ViewState("giViewTEndExpForProjsImanage") & "','divFullList','txtTo');return false;")
        End If
    End Sub
    ''' <summary>
    ''' Fills Session and ViewState with time-entry permissions for UID. Every flag starts
    ''' permissive, so any slot the stored settings do not reach stays allowed.
    ''' </summary>
    Private Sub fp_GetTimeCardUserSecurity(ByVal UID As String)
        Dim i As Short
        Dim strSecurity As String

        '*****subroutine to get options permitted/denied to User******

        'by default user has every right
        Dim strInfo(41) As Byte
        ' Index into the flag array being filled. It starts at 0 and must be reset before the
        ' second group is parsed.
        Dim intCount As Short
        ' Five slots for the second settings group; only the first two are read.
        Dim strTCOptions(4) As Byte

        ' Rights are granted up front so that a supervisor, who exits before any settings are
        ' read, keeps all of them.
        Session("giAllowToUseTC") = True
        Session("giTEAllowUpdate") = True
        Session("giTEAllowDelete") = True
        Session("giTEAllowAddNew") = True
        Session("giTERUDNUrTEs") = True
        Session("giAllowToApproveTEs") = True
        Session("giAllowBN_NB") = True
        Session("giTEAllowPrint") = True
        Session("giTEAdjustDateBeyondSystemSettings") = True
        Session("gi_TEAllowBilledEdit") = True
        Session("giTEAllowMemo") = True
        Session("gi_TEShowBill_CostRates") = True
        ' Hide-cost-rates is the one inverted default: it starts False, which means rates are
        ' shown.
        Me.ViewState("gi_TEHideCostRates") = False
        Me.ViewState("gi_TEShowAmount") = True
        Session("gi_TEAllowPostedEdit") = True
        Session("gi_TEAllowDescriptionEdit") = True
        Session("gi_TEAllow_RUD_EmpMNGR") = True
        Session("gi_TEAllow_OT") = True
        Session("giTEAccesTopEval") = True
        Session("gi_TEAllowApproveOwnTime") = True
        Session("TEAllowRead") = True
        Me.ViewState("gi_TEShowWUD") = True
        Session("giTE_SelfEditingOnly") = False
        Me.ViewState("gi_TEShowClassification") = True
        ' Six per-field access flags kept as strings. The checks below overwrite single elements
        ' of this stored array.
        Me.ViewState("gi_TEAllowAccessToOtherFields") = {"True", "True", "True", "True", "True", "True"}
        'If user is Supervisor(By Default), he can see everything 
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then Exit Sub

        'these options starts with 0 as first entry in the dataset
        For i = 0 To strInfo.Length - 1
            ' Each of the 42 slots starts as 1 (allowed); the string converts to the Byte value 1.
            ' The supervisor test above checks the session user, not UID.
            strInfo(i) = "1"
        Next

        'call function to get each security option for selected user
        strSecurity = mdlGProc.gf_GetSecuritySettings(8, UID, Session("cnGlobal"), True, False)

        'in case of user not found or anything wrong
        strSecurity = strSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        ' Replace matches do not overlap, so "|||" becomes "|1||" after one pass and "|1|1|" after
        ' the second; this is why the pass is repeated. A leading pipe then means the string is
        ' wrapped in pipes, so the first and last characters are dropped: "|1|0|" (length 5)
        ' becomes Mid(s, 2, 3) = "1|0".
        If Left(strSecurity, 1) = "|" Then strSecurity = Mid(strSecurity, 2, strSecurity.Length - 2)

        'replace the default options with options get from database
        For i = 0 To Len(Trim(strSecurity)) - 1 Step 2
            ' The loop steps by 2 because each flag is one character followed by one separator:
            ' "1|0" gives slot 0 = 1 and slot 1 = 0. The first Try leaves a 1 in the slot if the
            ' second conversion fails, as it would for a non-digit character. Both Try blocks
            ' silently drop entries past the array's last index.
            Try
                strInfo(intCount) = "1"
            Catch
            End Try
            Try
                strInfo(intCount) = strSecurity.Substring(i, 1)
            Catch

            End Try
            intCount += 1
        Next
        'if main option is set on then and then check for dependent options
        If Session("gb_SecurityOn") = True Then
            ' Comparing a Byte with False tests it against 0, so only a stored 0 revokes a right
            ' and any other digit leaves it granted. Slots 5, 8, 11, 20, 22, 25, and 31 to 38
            ' except 35 are not read here.
            If strInfo(0) = False Then Session("giAllowToUseTC") = False
            If strInfo(1) = False Then Session("giTEAllowUpdate") = False
            If strInfo(2) = False Then Session("giTEAllowDelete") = False
            If strInfo(3) = False Then Session("giTEAllowAddNew") = False
            If strInfo(4) = False Then Session("giTERUDNUrTEs") = False
            If strInfo(6) = False Then Session("giAllowToApproveTEs") = False
            If strInfo(7) = False Then Session("giAllowBN_NB") = False
            If strInfo(9) = False Then Session("giTEAccesTopEval") = False
            If strInfo(10) = False Then Session("giTEAllowPrint") = False
            If strInfo(12) = False Then Session("giTEAdjustDateBeyondSystemSettings") = False
            If strInfo(13) = False Then Session("gi_TEAllowBilledEdit") = False
            If strInfo(14) = False Then Session("giTEAllowMemo") = False
            If strInfo(15) = False Then Session("gi_TEShowBill_CostRates") = False
            If strInfo(16) = False Then Session("gi_TEAllowPostedEdit") = False
            If strInfo(17) = False Then Session("gi_TEAllowDescriptionEdit") = False
            If strInfo(18) = False Then Session("gi_TEAllow_RUD_EmpMNGR") = False
            If strInfo(19) = False Then Session("gi_TEAllow_OT") = False
            If strInfo(21) = False Then Session("gi_TEAllowApproveOwnTime") = False
            If strInfo(23) = False Then Me.ViewState("gi_TEShowWUD") = False
            If strInfo(24) = False Then Me.ViewState("gi_TEShowAmount") = False
            ' Slots 26 and 35 work the other way: a 1 turns on cost-rate hiding or self-editing
            ' only. Because unfilled slots default to 1, a settings string too short to reach slot
            ' 26 hides cost rates.
            If strInfo(26) = 1 Then Me.ViewState("gi_TEHideCostRates") = True
            If strInfo(27) = False Then Me.ViewState("gi_TEShowClassification") = False
            ' These assignments index into the string array stored under this ViewState key, so
            ' the change persists without storing the array again. Fields 3 to 5 come from slots
            ' 39 to 41.
            If strInfo(28) = False Then Me.ViewState("gi_TEAllowAccessToOtherFields")(0) = "False"
            If strInfo(29) = False Then Me.ViewState("gi_TEAllowAccessToOtherFields")(1) = "False"
            If strInfo(30) = False Then Me.ViewState("gi_TEAllowAccessToOtherFields")(2) = "False"
            If strInfo(39) = False Then Me.ViewState("gi_TEAllowAccessToOtherFields")(3) = "False"
            If strInfo(40) = False Then Me.ViewState("gi_TEAllowAccessToOtherFields")(4) = "False"
            If strInfo(41) = False Then Me.ViewState("gi_TEAllowAccessToOtherFields")(5) = "False"

            If strInfo(35) = 1 Then Session("giTE_SelfEditingOnly") = True
            ' Read access needs both the time-card right just computed and the MainSecurity_TC
            ' session flag; either one being False clears it.
            If Session("giAllowToUseTC") = False Or Session("MainSecurity_TC") = False Then
                Session("TEAllowRead") = False
            End If
        End If

        'these options starts with 1 as first entry in the dataset
        For i = 0 To strTCOptions.Length - 1
            strTCOptions(i) = "1"
        Next

        'call function to get each security option for selected user
        strSecurity = mdlGProc.gf_GetSecuritySettings(31, UID, Session("cnGlobal"), True, False)

        'in case of user not found or anything wrong
        strSecurity = strSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(strSecurity, 1) = "|" Then strSecurity = Mid(strSecurity, 2, strSecurity.Length - 2)

        'replace the default options with options get from database
        intCount = 0
        ' intCount was reset above because the first pass left it at the number of flags it read.
        ' The second group is parsed exactly like the first.
        For i = 0 To Len(Trim(strSecurity)) - 1 Step 2
            Try
                strTCOptions(intCount) = "1"
            Catch
            End Try
            Try
                strTCOptions(intCount) = strSecurity.Substring(i, 1)
            Catch

            End Try
            intCount += 1
        Next
        ' Either of the first two flags being 0 denies project control. This method never sets
        ' gi_AllowProjectControl to True. Unlike the first group, these checks do not depend on
        ' gb_SecurityOn.
        If strTCOptions(0) = False Then Session("gi_AllowProjectControl") = False
        If strTCOptions(1) = False Then Session("gi_AllowProjectControl") = False
    End Sub

End Class
