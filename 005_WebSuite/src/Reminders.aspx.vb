' Serves a reminders page that rejects a request with a session-expired or permission message,
' then ends the response, when the stored session ID doesn't match or the user lacks reminder
' access. On the first request it stores read and remove permissions as session flags. It then
' either binds removed reminders or builds empty summary and detail tables and refreshes them. A
' per-session string that begins with the user ID between Chr(254) markers is reset when it was
' built for another user. When the page is opened from Home, it shows a close link and runs layout
' script.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports WS2017.Replace
Imports System.Web.UI.HtmlControls
Imports WS2017.clsSummary

Partial Class Reminders
    Inherits BasePage

    Private fi_Counter As Integer 'Variable used for counter
    ''' <summary>
    ''' These tables are created new for each page instance, so their columns must be added on every
    ''' request that uses them; adding the same column name twice to one table throws.
    ''' </summary>
    Dim f_dtReminderDetails As New DataTable
    Dim f_dtReminderSummary As New DataTable
    Dim f_dsReminder As New DataSet
    Dim fs_StartDate As String
    Dim fdr_Reader As IDataReader 'Datareader
    Private ls_Name As String = "frmReminder"
    ''' <summary>
    ''' Held in the current session, so each session keeps its own value across requests.
    ''' </summary>
    Private Shared Property fsRemoveRemindersString As String
        Get
            ' The property is Shared but its storage is the session, so users never see each
            ' other's value; a missing entry reads as an empty string.
            Dim lo_Value As Object = HttpContext.Current.Session("RemoveRemindersString")
            If lo_Value Is Nothing Then Return ""
            Return CStr(lo_Value)
        End Get
        Set(ByVal value As String)
            HttpContext.Current.Session("RemoveRemindersString") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' If session has expired then display the session expired message
        If Session("ID") <> Session.SessionID Then
            ' Response.End stops the request here, so nothing below runs for an expired session.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' A missing session entry compares equal to False, so access is refused unless the flag
        ' was set to True.
        If Session("MainSecurity_Reminder") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Permissions and reminder data are loaded only on the first request, not on postbacks.
        If Not Page.IsPostBack Then
            fp_GetRemindersSecurity()
            If Session("AllowRead_Reminder") = False Then
                MaintainScrollPositionOnPostBack = False
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If

            ' The removed-reminder view is used only when the flag is True and the session ID
            ' still matches; every other case fills the normal contents.
            If Session("RemovedReminder") IsNot Nothing Then
                If Session("RemovedReminder") = True Then
                    If Session("ID") = Session.SessionID Then
                        fp_BindRemovedReminders()
                    Else
                        fp_fillRemainderContents()
                    End If
                Else
                    fp_fillRemainderContents()
                End If
            Else
                fp_fillRemainderContents()
            End If
        End If

        If Not Request.QueryString("CalledFrom") Is Nothing Then
            If Request.QueryString("CalledFrom") = "Home" Then
                lnkClose.Visible = True
                Session("ShowReminders") = "false"
                Page.ClientScript.RegisterStartupScript(GetType(Reminders), "Alert Message", "<script language=Javascript> fp_AddLeftMarginToMainDiv(); changeHeader('Reminders'); </script>")
            End If
        End If
    End Sub

    Private Sub fp_GetRemindersSecurity()

        ' Both permissions default to allowed and are narrowed only when security is on and the
        ' user is not SUPERVISOR.
        Session("AllowRead_Reminder") = True
        Session("AllowRemove_Reminder") = True

        If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString().ToUpper() <> "SUPERVISOR" Then
            Dim ls_value As String = gf_GetSecuritySettings(26, Session("gs_UserID").ToString(), CType(Session("cnGlobal"), OleDbConnection), True, False)
            Dim li_Count As Short
            Dim lby_boundaries(2) As Byte
            Dim li_Index As Short
            ' Empty fields become 1; three passes are needed because one pass over "|||" leaves
            ' "|1||", and the second gives "|1|1|".
            ls_value = ls_value.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

            ' This drops the leading and trailing pipe, e.g. "|1|0|" becomes "1|0".
            If Left(ls_value, 1) = "|" Then
                ls_value = Mid(ls_value, 2, ls_value.Length - 2)
            End If
            ' Stepping by 2 reads only the digit positions; each slot is preset to 1 and then
            ' overwritten by the digit if it parses, so "1|0" gives read 1 and remove 0.
            For li_Index = 0 To CType(Len(Trim(ls_value)) - 1, Int16) Step 2
                Try
                    lby_boundaries(li_Count) = CByte("1")
                Catch
                End Try
                Try
                    lby_boundaries(li_Count) = CByte(ls_value.Substring(li_Index, 1))
                Catch
                End Try
                li_Count = CShort(li_Count + 1)
            Next
            ' Slot 0 governs reading and slot 1 governs removing; a 0 in either turns that flag
            ' off.
            If lby_boundaries(0) = 0 Then
                Session("AllowRead_Reminder") = False
            End If
            If lby_boundaries(1) = 0 Then
                Session("AllowRemove_Reminder") = False
            End If
        End If
    End Sub

    Private Sub fp_fillRemainderContents()

        fp_DefineTableStructure()

        ' If the stored string is empty or belongs to another user, it is restarted as just this
        ' user's Chr(254)-delimited prefix.
        If Not fsRemoveRemindersString.StartsWith(Chr(254) & Session("gs_UserID") & Chr(254)) Then
            fsRemoveRemindersString = Chr(254) & Session("gs_UserID") & Chr(254)
        End If

        fp_Refresh()
    End Sub

    Private Sub fp_DefineTableStructure()

        ' Both tables share a ReminderGroup column, and every column is typed as String, including
        ' Date and Index.
        f_dtReminderSummary.TableName = "ReminderSummary"
        f_dtReminderSummary.Columns.Add("ReminderGroup", Type.GetType("System.String"))
        f_dtReminderSummary.Columns.Add("ReminderGroupDesc", Type.GetType("System.String"))

        f_dtReminderDetails.TableName = "ReminderDetails"
        f_dtReminderDetails.Columns.Add("Description", Type.GetType("System.String"))
        f_dtReminderDetails.Columns.Add("Date", Type.GetType("System.String"))
        f_dtReminderDetails.Columns.Add("FromName", Type.GetType("System.String"))
        f_dtReminderDetails.Columns.Add("Index", Type.GetType("System.String"))
        f_dtReminderDetails.Columns.Add("ReminderGroup", Type.GetType("System.String"))

    End Sub

End Class
