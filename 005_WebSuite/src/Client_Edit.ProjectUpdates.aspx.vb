Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VB = Microsoft.VisualBasic
Imports System.Web
Imports System.Data.OleDb
Imports BQTimeLock2017Netx64

Partial Public Class Client_Edit
    Inherits BasePage

    Private Sub fp_UpdateClientProjectData()
        'Purpose: Update Project Data of that ClientID if it is already exists in table
        'Inputs: currencyID, TermId
        'Outputs: none
        Dim lsSql As String = "", lclient As String
        ' Appending "" turns a missing session entry into an empty string, so the project-count
        ' check that follows can compare it with "".
        lclient = Session.Item("cClientID") & ""

        ' Currency and term are written by two separate UPDATE statements, each stamping
        ' LastUpdated, and both run only when the session client owns at least one project. The
        ' values come from Session Clie_CurrencyID and Clie_TermID, which fp_SaveRecord and
        ' fp_ProcessSessionVariables fill.
        Try
            'check for the Project with client id exists.
            If lclient <> "" AndAlso gf_ExecuteQueryScalar("SELECT COUNT(ProjectID) FROM Project WHERE ClientID='" & lclient & "'", Session.Item("cnGlobal"), "Integer") > 0 Then

                lsSql = "UPDATE Project SET "

                ' An empty currency is still passed to gf_AppendSQLUpdateString with an empty
                ' value, so CurrencyID is always part of the SET list.
                If Session.Item("Clie_CurrencyID") & "" = "" Then 'updating currencyid
                    lsSql = lsSql & gf_AppendSQLUpdateString("CurrencyID", "", "guid", Session.Item("gs_DataProvider")) & ", "
                Else
                    lsSql = lsSql & gf_AppendSQLUpdateString("CurrencyID", Session.Item("Clie_CurrencyID").ToString(), "guid", Session.Item("gs_DataProvider")) & ", "
                End If

                ' The date literal depends on the provider: JET takes #...# delimiters and the
                ' others take a quoted string. Both are built from the current time converted to
                ' UTC.
                If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                    lsSql = lsSql & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                Else
                    lsSql = lsSql & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                End If
                ' The WHERE clause uses the same session client ID as the count check.
                lsSql += " WHERE  ClientID = '" & Session.Item("cClientID") & "" & "';"
                gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsSql)
                ' The string is reset so the term update starts a fresh SET list instead of
                ' appending to the currency statement.
                lsSql = "UPDATE Project SET "


                If Session.Item("Clie_TermID") & "" = "" Then 'updating termid
                    lsSql = lsSql & gf_AppendSQLUpdateString("TermID", "", "guid", Session.Item("gs_DataProvider")) & ", "
                Else
                    lsSql = lsSql & gf_AppendSQLUpdateString("TermID", Session.Item("Clie_TermID").ToString(), "guid", Session.Item("gs_DataProvider")) & ", "
                End If

                If UCase(Session.Item("gs_DataProvider")) = "JET" Then
                    lsSql = lsSql & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                Else
                    lsSql = lsSql & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                End If

                lsSql += " WHERE  ClientID = '" & Session.Item("cClientID") & "" & "';"

                gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsSql)

            End If

        Catch ex As Exception
            ' The exception is rethrown unchanged, so the caller sees the original error and
            ' stack.
            Throw

        End Try
    End Sub
    ''' <summary>
    ''' Projects are marked Inactive only when the status dropdown is InActive, the client has at
    ''' least one project, and hdnField is exactly "true"; fp_SaveRecord passes the posted Hidden2
    ''' value. In every other case nothing is written.
    ''' </summary>
    Private Sub fp_UpdateInactiveClientProjects(ByVal hdnField As String)
        'Purpose: Update Project Data of that ClientID if it is already exists in table when client status inactive
        'Inputs: clientstatus, hdnfield
        'Outputs: none
        Dim lsSql As String = String.Empty
        Dim lEmpCount As Int32
        If cmbClientStatus.SelectedValue = "InActive" Then

            lsSql = "SELECT Count(ProjectID) FROM Project WHERE  ( ClientID = '" & Session.Item("cClientID") & "');"
            ' The count is read as Double and converted into the Int32 lEmpCount.
            lEmpCount = gf_ExecuteQueryScalar(lsSql, Session.Item("cnGlobal"), "Double")
            If lEmpCount > 0 Then
                If hdnField = "true" Then
                    lsSql = "UPDATE Project SET ProjectStatus ='Inactive' WHERE ( ClientID = '" & Session.Item("cClientID") & "');"
                    gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsSql)
                End If
            End If

        End If
    End Sub

    Sub fp_UpdateProjectAddress()
        'Purpose: Update project location on change of client billing address
        'Inputs: client details
        'Outputs: none
        Dim lsSql As String
        ' Every project of the session client gets the client's address, so a project's own
        ' location is overwritten. Single quotes are doubled so a value such as O'Hare is sent as
        ' O''Hare inside its literal.
        lsSql = "UPDATE Project SET ProjectStreet ='" & txtCliSt.Text.Trim.Replace("'", "''") & "',"
        lsSql = lsSql & " ProjectStreet2='" & txtStreet2.Text.Trim.Replace("'", "''") & "',"
        lsSql = lsSql & " ProjectCountry='" & txtCliCountry.Text.Trim.Replace("'", "''") & "',"
        lsSql = lsSql & "ProjectCity='" & txtCliCity.Text.Trim.Replace("'", "''") & "',"
        lsSql = lsSql & "ProjectState='" & txtCliState.Text.Trim.Replace("'", "''") & "',"
        ' Only the zip first goes through gf_CleanPhoneNumber with True before the quote doubling.
        lsSql += "ProjectZip='" & gf_CleanPhoneNumber(txtCliZip.Text.Trim, True).Replace("'", "''") & "' WHERE ClientID = '" & Session.Item("cClientID") & "';"
        gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), lsSql)

    End Sub
End Class
