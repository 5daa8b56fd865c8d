' Builds SQL filter text naming a project and every descendant in a four-level tree (levels 0 to
' 3) stored in ProjectNodelevel, using the session's "cnGlobal" connection, and decodes HTML cell
' text. The project's level is read first, then all IDs at that level and below are queried and
' joined into an OR criteria string.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data

Partial Public Module mdlGProc

    Public Function gf_GetSubLevelsOfProject(ByVal pProjectID As String,
                                             Optional pAlias As String = "",
                                             Optional ByRef dt As System.Data.DataTable = Nothing) As String

        Try
            ' Quotes are doubled because the ID is concatenated into SQL text; Nothing becomes
            ' empty.
            pProjectID = If(pProjectID, "").Replace("'", "''")

            Dim NodeLevel As Integer = gf_ExecuteQueryScalar("SELECT  NodeLevel FROM ProjectNodelevel WHERE ProjectID='" & pProjectID & "';",
                                                             CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

            If pAlias <> "" Then pAlias = pAlias & "."

            Dim lvSQL As String = ""
            ' One SELECT per level from the project's own level down to 3, joined by UNION, which
            ' also drops duplicates; a level-1 project yields SELECTs for N1, N2 and N3.
            For i = NodeLevel To 3
                lvSQL = lvSQL & "Select " & pAlias & "N" & i & ".ProjectID "
                lvSQL = lvSQL & "FROM ((((Select * from ProjectNodelevel WHERE NodeLevel=0) N0 LEFT JOIN "
                lvSQL = lvSQL & "(Select * from ProjectNodelevel WHERE NodeLevel=1) N1 ON N0.ProjectID=N1.ParentProjectID) LEFT JOIN "
                lvSQL = lvSQL & "(Select * from ProjectNodelevel WHERE NodeLevel=2) N2 ON N1.ProjectID=N2.ParentProjectID) LEFT JOIN "
                lvSQL = lvSQL & "(Select * from ProjectNodelevel WHERE NodeLevel=3) N3 ON N2.ProjectID=N3.ParentProjectID) "

                lvSQL = lvSQL & " Where (N0.ProjectID='" & pProjectID & "' OR N1.ProjectID='" & pProjectID & "' OR " &
                                                        "N2.ProjectID='" & pProjectID & "' OR N3.ProjectID='" & pProjectID & "') "
                ' Keeps only rows where the branch reaches level i, so each part returns IDs of
                ' that level only.
                lvSQL = lvSQL & "AND (N" & i & ".ProjectID IS NOT NULL) "

                If i < 3 Then
                    lvSQL = lvSQL & "UNION "
                End If
            Next

            Dim resultDt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), lvSQL, True)

            dt = resultDt

            ' Each row appends " OR ProjectID='x'", and the leading " ( OR" is trimmed later, so
            ' rows A and B give " ( ProjectID='A' OR ProjectID='B') ".
            Dim lwSQLCriteria = " ("
            For wa = 0 To resultDt.Rows.Count - 1
                lwSQLCriteria += " OR ProjectID='" & resultDt.Rows(wa)(0).ToString().Replace("'", "''") & "'"
            Next
            If lwSQLCriteria <> " (" Then
                lwSQLCriteria += ") "
                lwSQLCriteria = lwSQLCriteria.Replace(" ( OR", " (")
            Else
                ' No rows means no filter text at all.
                lwSQLCriteria = ""
            End If


            Return lwSQLCriteria

        Catch ex As Exception
            ' Any failure returns empty text, and dt keeps whatever value it had if the error came
            ' before it was set.
            Return ""
        End Try

    End Function


    Public Function gf_CleanedHTMLDecode(pCellText As String) As String

        ' Decoding "&nbsp;" would give a non-breaking space, not empty text.
        If pCellText = "&nbsp;" OrElse pCellText = "" Then
            Return ""
        End If

        Return HttpUtility.HtmlDecode(pCellText)

    End Function

End Module
