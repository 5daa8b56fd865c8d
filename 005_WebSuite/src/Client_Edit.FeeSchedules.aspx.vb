' Applies the fee schedule choices picked on the client page to every project of the client stored
' in session. Each column has two links: the "all" links overwrite the column on all of the
' client's projects, and the "skip" links fill only projects where the column is NULL or empty.
' Each update builds one UPDATE statement and stamps LastUpdated with the current UTC time in a
' format chosen by the session's data provider. It then runs the statement on the session
' connection and clears the matching hidden change flag.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI

Partial Public Class Client_Edit
    Inherits BasePage
#Region "Partial Class Controls Defination"
#End Region
#Region "SFS Project"
    Private Sub lnkAll_Click(sender As Object, e As EventArgs) Handles lnkAll.Click
        fp_UpdateSFSProjects()
    End Sub
    Private Sub lnkSkip_Click(sender As Object, e As EventArgs) Handles lnkSkip.Click
        fp_UpdateSFSProjects("Skip")
    End Sub
    ''' <summary>
    ''' An empty selection writes NULL rather than an empty string, so a later Skip run treats those
    ''' projects as unassigned.
    ''' </summary>
    Private Sub fp_UpdateSFSProjects(Optional ByVal sfsOption As String = "All")
        Dim strQuery As String = ""

        If cmbsFS.SelectedValue <> "" Then
            strQuery = "UPDATE Project SET FSID='" & Replace(cmbsFS.SelectedValue, "'", "''") & "', "
        Else
            strQuery = "UPDATE Project SET FSID=NULL,"
        End If

        ' Jet wraps date literals in # signs, while other providers take the value as a quoted
        ' string. UCase lets "jet" match too.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            strQuery = strQuery & " LastUpdated = #" & _
            MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "# "
        Else
            strQuery = strQuery & " LastUpdated = '" & _
            MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
        End If
        ' Doubling single quotes keeps the client ID inside its string literal.
        strQuery += " WHERE  ClientID = '" & Replace(CStr(Session("cClientID")), "'", "''") & "'"

        ' Any option other than "Skip", including the default "All", leaves the filter off.
        If sfsOption = "Skip" Then
            strQuery += " AND (FSID IS NULL OR FSID = '')" ' To set only those project in which SFS is not there.
        End If
        strQuery += ";" 'For Making the Query End
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)

        ' True clears only hdnChangeInSFS; the EFS path passes False to clear hdnChangeInEFS
        ' instead.
        fp_ResetSFSandEFS(True)
    End Sub
#Region "SFS & EFS Reset"
    Private Sub fp_ResetSFSandEFS(Optional ByVal isSFSReset As Boolean = True)
        If isSFSReset Then
            'Reset SFS Hidden Field...
            hdnChangeInSFS.Value = "False"
        Else
            'Reset EFS Hidden Field...
            hdnChangeInEFS.Value = "False"
        End If
    End Sub
#End Region
#End Region
#Region "EFS Project"
    ''' <summary>
    ''' Mirrors the SFS update, but reads cmbFSExp and writes the FSExpID column.
    ''' </summary>
    Private Sub fp_UpdateEFSProject(Optional ByVal efsOption As String = "All")
        Dim strQuery As String = ""

        If cmbFSExp.SelectedValue <> "" Then
            strQuery = "UPDATE Project SET FSExpID='" & Replace(cmbFSExp.SelectedValue, "'", "''") & "', "
        Else
            strQuery = "UPDATE Project SET FSExpID=NULL,"
        End If

        If UCase(Session("gs_DataProvider")) = "JET" Then
            strQuery = strQuery & " LastUpdated = #" & _
            MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "# "
        Else
            strQuery = strQuery & " LastUpdated = '" & _
            MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
        End If
        strQuery += " WHERE  ClientID = '" & Replace(CStr(Session("cClientID")), "'", "''") & "'"

        If efsOption = "Skip" Then
            strQuery += " AND (FSExpID IS NULL OR FSExpID = '')" ' To set only those project in which EFS is not there.
        End If
        strQuery += ";" 'For Making the Query End
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)

        fp_ResetSFSandEFS(False)
    End Sub
    Private Sub lnkAllEFS_Click(sender As Object, e As EventArgs) Handles lnkAllEFS.Click
        fp_UpdateEFSProject()
    End Sub
    Private Sub lnkSkipEFS_Click(sender As Object, e As EventArgs) Handles lnkSkipEFS.Click
        fp_UpdateEFSProject("Skip")
    End Sub
#End Region
End Class
