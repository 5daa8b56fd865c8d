' Answers a lookup request by matching the "ids" query-string text against the ID column of a
' DataTable cached in session under the key given by "SnName", and writes the matches to the
' response as a JSON array of objects that each hold one "ID" member. Query-string flags and
' session settings are read first, then the row filter is built, then the rows are streamed out
' with a size cap.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Security
Imports System.Security.Permissions
Imports System.Web.UI

Imports BQCryptor
Imports Jayrock.Json
Imports Jayrock.Json.Conversion

Public Class ServerEngines_ActEngine

    Inherits System.Web.UI.Page

    Dim m_dt As DataTable
    Dim m_InputDataString As String = String.Empty
    Dim m_Sql As String = String.Empty
    Dim m_lsCount As String = String.Empty
    Dim m_budgetID As String = String.Empty
    Dim m_projectID As String = String.Empty
    Dim m_CurrentUserLogedIn As String = String.Empty
    Dim m_FilterList As String = String.Empty
    Dim m_FiltersON As Boolean = False
    Dim m_ProjectControl As Boolean = False
    Dim m_MaxRecords As Integer
    Dim m_currentUserLoggedIn As String = String.Empty
    Dim m_TableName As String = String.Empty
    Dim m_Cn As OleDbConnection
    Dim m_DV As DataView
    Dim m_DV1 As DataView
    Dim m_Account As Boolean = False
    Dim SnName As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_Cn = CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection)

        m_InputDataString = Request.QueryString("ids")
        ' A missing or blank "ids" ends the request before anything is written, so the response
        ' body stays empty.
        If m_InputDataString Is Nothing OrElse m_InputDataString.Trim = String.Empty = True Then
            Exit Sub
        Else
            ' Doubling single quotes keeps the text inside the quoted RowFilter literal, so "O'Br"
            ' becomes "O''Br". Brackets are stripped because DataView Like patterns treat them as
            ' special.
            m_InputDataString = m_InputDataString.Replace("'", "''")
            m_InputDataString = m_InputDataString.Replace("[", "")
            m_InputDataString = m_InputDataString.Replace("]", "")
        End If
        If m_InputDataString.Length > 0 Then
            m_MaxRecords = 1000
            SnName = Request.QueryString("SnName")

            If Not Request.QueryString("flts") Is Nothing Then
                m_FiltersON = CBool(Request.QueryString("flts").Trim())
            End If
            If Not Request.QueryString("cpid") Is Nothing Then
                m_projectID = Request.QueryString("cpid").Trim()
            End If
            ' A missing or empty "pc" leaves project control on.
            If Not Request.QueryString("pc") Is Nothing AndAlso Request.QueryString("pc") <> "" Then
                m_ProjectControl = CBool(Request.QueryString("pc"))
            Else
                m_ProjectControl = True

            End If
            If Not Request.QueryString("culi") Is Nothing Then
                m_currentUserLoggedIn = Request.QueryString("culi")
            End If


            ' A session value replaces the default of 1000.
            If Not Session("MaximumRecords") Is Nothing Then
                m_MaxRecords = Session("MaximumRecords")
            End If

            If Session(SnName) Is Nothing Then
                Session(SnName) = m_dt

            Else
                m_dt = Session(SnName)
            End If

            If Not Request.QueryString("pAccount") Is Nothing Then
                m_Account = CBool(Request.QueryString("pAccount"))

            End If

            m_DV = New DataView(m_dt)
            If m_Account = True Then
                ' When the "DISPLAY_ACCOUNTBYNAME" setting holds for the upper-cased session user
                ' ID, the filter matches the input anywhere after ". ", so "Cash" matches "100.
                ' Cash". Otherwise it matches IDs that start with the input.
                If gf_GetSettings(m_Cn, "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False) Then

                    m_DV.RowFilter = "ID Like '%. " & m_InputDataString & "%'"

                Else

                    m_DV.RowFilter = "ID Like '" & m_InputDataString & "%'"

                End If

            Else
                m_DV.RowFilter = "ID Like '" & m_InputDataString & "%'"

            End If
            ' Both fields refer to the same view, so the loop count and the indexed rows agree.
            m_DV1 = m_DV

            Dim nAccountID As String
            Dim jsonWrite As JsonTextWriter = New JsonTextWriter(Response.Output)
            jsonWrite.WriteStartArray()
            For i As Integer = 0 To m_DV1.Count - 1
                jsonWrite.WriteStartObject()
                jsonWrite.WriteMember("ID")


                ' Null IDs are written as an empty string, so every object still carries the
                ' member.
                If IsDBNull((m_DV(i).Item("ID"))) = False Then
                    nAccountID = m_DV(i).Item("ID")
                Else
                    nAccountID = String.Empty
                End If
                jsonWrite.WriteValue(nAccountID)
                jsonWrite.WriteEndObject()
                ' The cap is checked after each object is written. Without the session value,
                ' indexes 0 to 30 are written, which is 31 objects. With a value n, n+2 objects
                ' are written. Any error in this check is swallowed, and the loop goes on.
                Try
                    If Session("NOOFAJAXRECORDS") Is Nothing Then

                        If i > 29 Then
                            Exit For
                        End If
                    Else
                        If i > Session("NOOFAJAXRECORDS") Then
                            Exit For

                        End If
                    End If
                Catch

                End Try
            Next
            jsonWrite.WriteEndArray()

        End If
    End Sub

End Class
