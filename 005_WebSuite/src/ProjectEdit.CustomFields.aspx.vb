' Handles the custom-field part of the project edit page, where seven custom fields can be changed
' and the change carried down to the project's phases. The OK handler compares each text box with
' the stored old value, sets a "True"/"False" flag string per changed field, and for each flagged
' field runs a phase check followed by an update. A match flag and a matched-project list carry
' the check result between those two calls. The reset routine clears all this state after each OK
' or Cancel, so every dialog round starts from clean flags.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Math
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Color
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net.Mail

Partial Public Class Project_ProjectEdit
    Inherits BasePage

#Region " Private Functions "

    ''' <summary>
    ''' Builds a Chr(254)-separated list that starts with the given project and walks down through
    ''' every child whose customFieldName column equals Customfieldvalue. A child that does not
    ''' match is not descended into. Example: root P1 has matching children P2 and P3, and P2 has a
    ''' matching child P4; this returns "P1", Chr(254), "P2", Chr(254), "P4", Chr(254), "P3". No
    ''' return type is declared, so the result is typed Object.
    ''' </summary>
    Private Function fp_GetMatchedSubProjects(ByVal strRootProject As String, ByVal customFieldName As String, ByVal Customfieldvalue As String)
        Dim lRow As Int32
        Dim lRs As DataTable
        Dim lPosition As Int32
        Dim csubProj As String = strRootProject 'Initialising because if no sub proj exists, the root proj itself needs to be returned
        ' Only the two values have their quotes doubled; customFieldName goes into the SQL text as
        ' written, so it must be a column name of Project.
        Dim strSql As String = "Select ProjectID from Project where ParentProjectID = '" & Replace(strRootProject, "'", "''") & "' and " & customFieldName & "= '" & Replace(Customfieldvalue, "'", "''") & "' "
        lPosition = 0
        lRs = New DataTable
        ' Session("cnGlobal") must hold an OleDbConnection, or CType throws before the query runs.
        lRs = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSql, True)
        lRow = lRs.Rows.Count

        If lRow > 0 Then
            ' Get data form rows.
            For lPosition = 0 To lRow - 1
                ' Each child is passed back in as the new root, so its own matching descendants
                ' follow it directly before the next sibling.
                csubProj = csubProj & Chr(254) & fp_GetMatchedSubProjects(lRs.Rows(lPosition).Item("ProjectID"), customFieldName, Customfieldvalue)
            Next
        End If
        Return csubProj
    End Function

    ''' <summary>
    ''' Returns to the start state. All seven changed flags, the phase match flag and the update
    ''' flag become "False", and the stored old values and the matched-project list become empty.
    ''' </summary>
    Private Function fp_ResetCustomFieldVariables()
        blnProjectOther1.Value = "False"
        blnProjectOther2.Value = "False"
        blnProjectOther3.Value = "False"
        blnProjectOther4.Value = "False"
        blnProjectOther5.Value = "False"
        blnProjectOther6.Value = "False"
        blnProjectOther7.Value = "False"
        blnPhaseCustomFieldMatch.Value = "False"
        blnUpdatePhases.Value = "False"
        ls_ProjectOther1.Value = String.Empty
        ls_ProjectOther2.Value = String.Empty
        ls_ProjectOther3.Value = String.Empty
        ls_ProjectOther4.Value = String.Empty
        ls_ProjectOther5.Value = String.Empty
        ls_ProjectOther6.Value = String.Empty
        ls_ProjectOther7.Value = String.Empty
        strCustomFieldMatchedProjects.Value = String.Empty
    End Function

#End Region

#Region " Event Handlers "

#Region " Save Changes to Custom Fields "

    Private Sub BtnOkPnlUpdateCustomFields_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnOkPnlUpdateCustomFields.Click
        ' Closes the popup and gives control back to the bottom panel before any update work runs.
        pnlUpdateCustomFields.Visible = False
        pnlBottom.Enabled = True
        popDiv.Visible = False
        ' The untrimmed text is compared here, but the trimmed text is what gets written. A value
        ' of "A" edited to "A " is flagged as changed and then written as "A".
        If txtOther1.Text <> ls_ProjectOther1.Value Then
            blnProjectOther1.Value = "True"
        End If
        If txtOther2.Text <> ls_ProjectOther2.Value Then
            blnProjectOther2.Value = "True"
        End If
        If txtOther3.Text <> ls_ProjectOther3.Value Then
            blnProjectOther3.Value = "True"
        End If
        If txtOther4.Text <> ls_ProjectOther4.Value Then
            blnProjectOther4.Value = "True"
        End If
        If txtOther5.Text <> ls_ProjectOther5.Value Then
            blnProjectOther5.Value = "True"
        End If
        If txtOther6.Text <> ls_ProjectOther6.Value Then
            blnProjectOther6.Value = "True"
        End If
        If txtOther7.Text <> ls_ProjectOther7.Value Then
            blnProjectOther7.Value = "True"
        End If
        ' Phase work runs only when at least one field changed. Fields are handled one at a time,
        ' from 1 through 7.
        If blnProjectOther1.Value = "True" Or blnProjectOther2.Value = "True" Or blnProjectOther3.Value = "True" Or blnProjectOther4.Value = "True" _
    Or blnProjectOther5.Value = "True" Or blnProjectOther6.Value = "True" Or blnProjectOther7.Value = "True" Then
            If blnProjectOther1.Value = "True" Then
                ' The old value is passed so phases still holding the project's previous value can
                ' be found. After this call the handler reads blnPhaseCustomFieldMatch and
                ' strCustomFieldMatchedProjects.
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther1", ls_ProjectOther1.Value)
                If blnPhaseCustomFieldMatch.Value = "True" Then
                    fp_UpdatePhasesCustomField("ProjectOther1", txtOther1.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                ' Both are cleared after each field. A "True" or a list left over from one field
                ' would otherwise make the next field update phases without its own check.
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
            If blnProjectOther2.Value = "True" Then
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther2", ls_ProjectOther2.Value)
                If blnPhaseCustomFieldMatch.Value = "True" Then
                    fp_UpdatePhasesCustomField("ProjectOther2", txtOther2.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
            If blnProjectOther3.Value = "True" Then
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther3", ls_ProjectOther3.Value)
                If blnPhaseCustomFieldMatch.Value = "True" Then
                    fp_UpdatePhasesCustomField("ProjectOther3", txtOther3.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
            If blnProjectOther4.Value = "True" Then
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther4", ls_ProjectOther4.Value)
                If blnPhaseCustomFieldMatch.Value = "True" Then
                    fp_UpdatePhasesCustomField("ProjectOther4", txtOther4.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
            If blnProjectOther5.Value = "True" Then
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther5", ls_ProjectOther5.Value)
                ' Same sequence as the other fields: check with the old value, update with the new
                ' trimmed value, then clear the match state.
                If blnPhaseCustomFieldMatch.Value = True Then
                    fp_UpdatePhasesCustomField("ProjectOther5", txtOther5.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
            If blnProjectOther6.Value = "True" Then
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther6", ls_ProjectOther6.Value)
                If blnPhaseCustomFieldMatch.Value = "True" Then
                    fp_UpdatePhasesCustomField("ProjectOther6", txtOther6.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
            If blnProjectOther7.Value = "True" Then
                fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther7", ls_ProjectOther7.Value)
                If blnPhaseCustomFieldMatch.Value = "True" Then
                    fp_UpdatePhasesCustomField("ProjectOther7", txtOther7.Text.Trim, strCustomFieldMatchedProjects.Value)
                End If
                blnPhaseCustomFieldMatch.Value = "False"
                strCustomFieldMatchedProjects.Value = String.Empty
            End If
        End If

        ' The reset also empties the stored old values. Because of that, the current texts are
        ' saved afterwards as the new baseline, so a later OK flags only the edits made after this
        ' one.
        fp_ResetCustomFieldVariables()
        ls_ProjectOther1.Value = txtOther1.Text
        ls_ProjectOther2.Value = txtOther2.Text
        ls_ProjectOther3.Value = txtOther3.Text
        ls_ProjectOther4.Value = txtOther4.Text
        ls_ProjectOther5.Value = txtOther5.Text
        ls_ProjectOther6.Value = txtOther6.Text
        ls_ProjectOther7.Value = txtOther7.Text
    End Sub

    ''' <summary>
    ''' Cancel discards the changed flags without updating any phase and keeps the stored old values.
    ''' </summary>
    Private Sub BtnCancelUpdateCustomFields_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancelUpdateCustomFields.Click
        pnlUpdateCustomFields.Visible = False
        pnlBottom.Enabled = True
        popDiv.Visible = False
        ' fp_ResetCustomFieldVariables also clears the stored old values, so they are copied here
        ' and written back after the reset.
        Dim lsOld1 As String = ls_ProjectOther1.Value
        Dim lsOld2 As String = ls_ProjectOther2.Value
        Dim lsOld3 As String = ls_ProjectOther3.Value
        Dim lsOld4 As String = ls_ProjectOther4.Value
        Dim lsOld5 As String = ls_ProjectOther5.Value
        Dim lsOld6 As String = ls_ProjectOther6.Value
        Dim lsOld7 As String = ls_ProjectOther7.Value
        fp_ResetCustomFieldVariables()
        ls_ProjectOther1.Value = lsOld1
        ls_ProjectOther2.Value = lsOld2
        ls_ProjectOther3.Value = lsOld3
        ls_ProjectOther4.Value = lsOld4
        ls_ProjectOther5.Value = lsOld5
        ls_ProjectOther6.Value = lsOld6
        ls_ProjectOther7.Value = lsOld7
    End Sub

#End Region

#End Region

#Region " Internal Functions "

    ''' <summary>
    ''' Locks the phase fields and hides the project list, so a main project's phase settings cannot
    ''' be edited on this page.
    ''' </summary>
    Private Sub fp_RestrictPhaseInfoForMainProjs()
        chkProjectIsPhase.Enabled = False
        txtProjPhase.Enabled = False
        txtPhaseDescription.Enabled = False
        txtPhasePercent.Enabled = False
        lstProject.Enabled = False
        lstProject.Visible = False
    End Sub

#End Region
End Class
