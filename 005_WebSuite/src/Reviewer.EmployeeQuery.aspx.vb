' Builds the SQL text that picks which employee or project IDs a reviewer query covers, from the
' view-by choice and the from/to range controls on the page. ff_GetEmpQuery first turns the user's
' employee access settings into a 16-slot flag array, which decides whether project lists are
' limited to projects linked to the user in EmployeeControl. It then chooses a query shape by
' matching the selected view-by text against labels built from Session values, and reads the user
' ID, security switch and connection from Session as well. Any exception yields an empty string
' instead of SQL. The approve and unapprove routines only pass a flag on to
' fp_ApproveUnApproveTEEL.
Imports System.Data.OleDb
Imports BQ.ExchangeService
Imports Microsoft.Exchange.WebServices.Data
Imports BQ.TimeLock
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports System.Drawing.Color
Imports System.Web.Services
Partial Public Class Reviewer
    Inherits BasePage

#Region " How it Works "

    'This code is also copied over to two sibling projects.  If you are makeing changes
    'that may make sense there you are URGED to do the same fixes in those projects
    'The corrosponding projects were made with a "Save As".


#End Region
#Region " Local Variables "
#End Region
    ''' <summary>
    ''' Returns a SELECT of EmployeeID or ProjectID only, with no ORDER BY; callers that need order
    ''' must add it. If the selected text matches no Case, the initial unfiltered Employee query is
    ''' returned.
    ''' </summary>
    Private Function ff_GetEmpQuery() As String
        Try
            Dim wsViewBy As String = cmbViewBy.Text 'view by candidate or project
            Dim ws_SQL As String = "SELECT EmployeeID FROM Employee"
            ' Sixteen slots (indexes 0 to 15). Assigning the string "1" to a Byte converts it to
            ' the number 1, not the character code, so every slot starts as 1 (allowed).
            Dim wstrEmployeeAccess(15) As Byte
            For i As Int16 = 0 To CType(wstrEmployeeAccess.Length - 1, Int16)
                wstrEmployeeAccess(i) = "1"
            'No Set (byte) = 49 ' 1
            Next i
            ' The result is a pipe-delimited list of single-character settings. Empty fields show
            ' up as adjacent pipes.
            Dim wsEmployeeAccess As String = gf_GetSecuritySettings(16, Session("gs_UserID"), Session("cnGlobal"), True, False)
            'Replace all db NULLS with "|1|"
            wsEmployeeAccess = wsEmployeeAccess.Replace("||", "|1|")
            ' One String.Replace pass fills only every other gap in a run of empty fields, because
            ' matches cannot overlap. "|||" becomes "|1||" after one pass and "|1|1|" after the
            ' second. Three passes fill runs of up to seven empty fields in a row.
            wsEmployeeAccess = wsEmployeeAccess.Replace("||", "|1|")
            wsEmployeeAccess = wsEmployeeAccess.Replace("||", "|1|")
            ' Mid removes both the leading and the trailing character, so it assumes the list is
            ' wrapped in pipes. "|1|0|1|" (length 7) becomes Mid(s, 2, 5) = "1|0|1".
            If Left(wsEmployeeAccess, 1) = "|" Then
                wsEmployeeAccess = Mid(wsEmployeeAccess, 2, wsEmployeeAccess.Length - 2) 'Remove the 1st |
            End If
            Dim wiCounter As Int16 = 0
            Dim blSecureView1 As Boolean
            ' Stepping by 2 reads only the characters at even positions, so each setting must be
            ' exactly one character. "1|0|1" gives slots 0=1, 1=0, 2=1. Slots beyond the list keep
            ' their starting 1.
            For i As Int16 = 0 To CType(Len(Trim(wsEmployeeAccess)) - 1, Int16) Step 2
                Try
                    ' Sets the default first so a slot still holds 1 if the next conversion fails.
                    ' When there are more than 16 fields, wiCounter passes 15 and the index error
                    ' is swallowed, so extra fields are ignored.
                    wstrEmployeeAccess(wiCounter) = "1"
                Catch
                End Try
                Try
                    ' A non-digit character cannot convert to Byte; that exception is swallowed
                    ' and the slot keeps the 1 set just above.
                    wstrEmployeeAccess(wiCounter) = wsEmployeeAccess.Substring(i, 1)
                Catch
                End Try
                wiCounter = wiCounter + 1
            Next i
            blSecureView1 = True
            ' Slot 14 is the fifteenth setting. BAS and LITE product flavors always get the
            ' unrestricted view, whatever that setting holds.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                blSecureView1 = True
            ElseIf wstrEmployeeAccess(14) = 1 Then
                blSecureView1 = True
            Else
                blSecureView1 = False
            End If
            '------------------------------------------------------------------'
            Select Case cmbViewBy.SelectedItem.Text

                ' Case labels are built at run time from Session custom labels and tested in
                ' order, so the first label equal to the selected text wins. Two labels that
                ' render the same text would make the later Case unreachable.
                Case "All " & Session("gs_Employee_CusLabels_0") & "s and " & Session("VNDRCustonLabel") & "s" 'Applicants
                    'If no from to fields are filled check to see what it is viewing

                    'If from to are empty do all projects alpha 
                    If txtFrom.Text = "" Or txtTo.Text = "" Then
                        ' Both range boxes must be filled to filter. If either is blank, the whole
                        ' range is ignored rather than treated as open-ended.
                        ws_SQL = "SELECT EmployeeID " &
                        " FROM Employee "
                    Else 'From to types

                        ' Single quotes are doubled so the typed IDs stay inside the SQL string
                        ' literals. BETWEEN compares them as text, so "A10" sorts before "A2".
                        ws_SQL = "SELECT EmployeeID" &
                               " FROM Employee" &
                               " where EmployeeID" &
                               " Between '" & txtFrom.Text.Replace("'", "''") & "'" &
                               " AND " & "'" & txtTo.Text.Replace("'", "''") & "'"
                    End If

                Case Session("gs_Employee_CusLabels_0") & "s Only" 'Applicants

                    'If from to are empty do all projects alpha 
                    If txtFrom.Text = "" Or txtTo.Text = "" Then
                        ' isSub=0 marks regular employees here and isSub=-1 marks vendors in the
                        ' next Case.
                        ws_SQL = "SELECT EmployeeID" &
                        " FROM Employee" &
                        " where isSub=0"
                    Else 'From to types

                        ws_SQL = "SELECT EmployeeID " &
                               " FROM Employee" &
                               " where EmployeeID" &
                               " Between '" & txtFrom.Text.Replace("'", "''") & "'" &
                               " AND " & "'" & txtTo.Text.Replace("'", "''") & "'" &
                                " AND isSub=0"
                    End If


                Case Session("VNDRCustonLabel") & "s Only" 'Applicants

                    'If from to are empty do all projects alpha 
                    If txtFrom.Text = "" Or txtTo.Text = "" Then
                        ws_SQL = "SELECT EmployeeID" &
                        " FROM Employee" &
                        " where isSub=-1"
                    Else 'From to types

                        ws_SQL = "SELECT EmployeeID  " &
                               " FROM Employee" &
                               " where EmployeeID" &
                               " Between '" & txtFrom.Text.Replace("'", "''") & "'" &
                               " AND " & "'" & txtTo.Text.Replace("'", "''") & "'" &
                               " AND isSub=-1"
                    End If

                Case Session("gs_Employee_CusLabels_0") & " Groups"

                    ' With no group range this returns all employees without vendors (isSub=0),
                    ' while the vendor group case keeps only isSub=-1.
                    If cmbFrom.Text = "" Or cmbTo.Text = "" Then
                        ws_SQL = "SELECT EmployeeID " &
                        " FROM Employee" &
                        " where isSub=0"
                    Else 'From to types

                        ' The combo text is split on " |. " and only the part before it is kept,
                        ' so "G01 |. Sales" gives "G01". Because EGID is filtered in WHERE,
                        ' employees with no group row drop out despite the LEFT JOIN. DISTINCT
                        ' collapses employees listed under several groups in the range.
                        ws_SQL = "SELECT Distinct Employee.EmployeeID" &
                            " FROM Employee" &
                            " LEFT JOIN employeeGroupDetail ON " &
                            " employeeGroupDetail.EmployeeID=Employee.EmployeeID " &
                            " WHERE EGID between '" & Split(cmbFrom.Text, " |. ")(0).Replace("'", "''") & "'" &
                            " AND '" & Split(cmbTo.Text, " |. ")(0).Replace("'", "''") & "'" &
                            " AND Employee.IsSub=0"
                    End If


                Case Session("VNDRCustonLabel") & " Groups"
                    If cmbFrom.Text = "" Or cmbTo.Text = "" Then
                        ws_SQL = "SELECT EmployeeID " &
                        " FROM Employee" &
                        " where isSub=-1"
                    Else 'From to types

                        ' Same shape as the employee group query, but this range keeps any nonzero
                        ' IsSub value.
                        ws_SQL = "SELECT Distinct Employee.EmployeeID" &
                             " FROM Employee" &
                             " LEFT JOIN EmployeeGroupDetail ON " &
                            " EmployeeGroupDetail.EmployeeID=Employee.EmployeeID " &
                            " WHERE EGID between '" & Split(cmbFrom.Text, " |. ")(0).Replace("'", "''") & "'" &
                            " AND '" & Split(cmbTo.Text, " |. ")(0).Replace("'", "''") & "'" &
                            " AND Employee.IsSub<>0"
                    End If

                Case Session("gs_Project_CusLabels_0") & "s"
                    Dim blIsView As Boolean = True
                    'If from to are empty do all projects alpha 
                    If txtFrom.Text = "" Or txtTo.Text = "" Then
                        ' Project lists ignore blSecureView1 only when it is True. A False value
                        ' restricts the list unless security is off or the user is SUPERVISOR
                        ' (compared case-insensitively).
                        ws_SQL = "SELECT ProjectID "
                        ws_SQL = ws_SQL & "FROM Project "
                        ' The inner join keeps only projects whose ID appears as a ControlType 1
                        ' ControlID for the current user in EmployeeControl. The user ID is
                        ' quote-doubled before it is embedded.
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                    Else 'From to types

                        ws_SQL = "SELECT ProjectID  "
                        ws_SQL = ws_SQL & "FROM Project "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                        'If the option "Include sub-projects under parent project in search" is checked then
                        'include all sub-projects for Parent project in the where clause'
                        'If from to both are same then all the sub-prjects for this parent project will be included'
                        If Me.ViewState("Include-SubProjects-On-ParentProject") AndAlso txtFrom.Text.Trim = txtTo.Text.Trim Then
                            'check is there is any sub-project for this project'
                            If Val(gf_ExecuteQueryScalar("SELECT Count(*) " _
                                                                    & " FROM Project" _
                                                                    & " WHERE ParentProjectID='" & txtFrom.Text.Trim.Replace("'", "''") & "'", Session("cnGlobal"))) & "" <> 0 Then
                                ' Only when the sub-project option is on, From equals To, and that
                                ' project has at least one child is the WHERE clause taken from
                                ' gf_GetSubLevelsOfProject instead of a plain ID range.
                                ws_SQL = ws_SQL & "WHERE " & gf_GetSubLevelsOfProject(txtFrom.Text.Trim, "", Nothing)
                            Else
                                ws_SQL = ws_SQL & "WHERE ProjectID BETWEEN '" & txtFrom.Text.Trim().Replace("'", "''") & "' AND '" & txtTo.Text.Trim().Replace("'", "''") & "' "
                            End If
                        Else
                            ' Both bounds are trimmed here, unlike the employee ranges, so
                            ' surrounding spaces do not change the match.
                            ws_SQL = ws_SQL & "WHERE ProjectID BETWEEN '" & txtFrom.Text.Trim().Replace("'", "''") & "' AND '" & txtTo.Text.Trim().Replace("'", "''") & "' "
                        End If
                    End If


                Case Session("gs_Project_CusLabels_0") & " Groups"
                    Dim blIsView As Boolean = True
                    If cmbFrom.Text = "" Or cmbTo.Text = "" Then
                        ws_SQL = "SELECT ProjectID " &
                        " FROM Project "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                    Else 'From to types
                        ' The security inner join is appended after the LEFT JOIN so every JOIN
                        ' still comes before the WHERE clause added below.
                        ws_SQL = "SELECT DISTINCT Project.ProjectID" &
                        " FROM Project "
                        ws_SQL = ws_SQL & "LEFT JOIN ProjectGroupDetail ON " _
                            & " ProjectGroupDetail.ProjectID=Project.ProjectID "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                        ' Group IDs use the same " |. " split as the employee groups. DISTINCT
                        ' removes duplicates for projects in more than one group.
                        ws_SQL = ws_SQL & " WHERE PGID between " &
                            "'" & Split(cmbFrom.Text, " |. ")(0).Replace("'", "''") & "'" &
                            " AND '" & Split(cmbTo.Text, " |. ")(0).Replace("'", "''") & "' "
                    End If

                Case Session("Client_CustomLabel") & "s" 'Clients--Select Client Levels list
                    If txtFrom.Text = "" Or txtTo.Text = "" Then
                        ws_SQL = "SELECT ProjectID " &
                                 " FROM Project "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                    Else
                        ws_SQL = "SELECT DISTINCT Project.ProjectID" &
                                 " FROM Project "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                        ' The range filters Project.ClientID directly from the text boxes, so
                        ' projects without a ClientID never match a range.
                        ws_SQL = ws_SQL & "LEFT JOIN Client ON " _
                            & " Client.ClientID=Project.ClientID  "
                        ws_SQL = ws_SQL & " WHERE Project.ClientID between " _
                            & "'" & txtFrom.Text.Replace("'", "''") & "'" _
                            & " AND " & "'" & txtTo.Text.Replace("'", "''") & "' "
                    End If

                Case Session("Client_CustomLabel") & " Groups" 'Clients--Select client Levels list

                    If txtFrom.Text = "" Or txtTo.Text = "" Then
                        ws_SQL = "SELECT ProjectID " &
                                " FROM Project "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                    Else
                        ws_SQL = "SELECT DISTINCT Project.ProjectID " &
                                "FROM Project "
                        If blSecureView1 = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ws_SQL += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeControl.EmployeeID = '" & CStr(Session("gs_UserID")).Replace("'", "''") & "') EC "
                            ws_SQL += "ON Project.ProjectID = EC.ControlID "
                        End If
                        ' Client groups read their range from the text boxes, not the group
                        ' combos, and compare the text to CGID as typed, without splitting.
                        ws_SQL = ws_SQL & "LEFT JOIN ClientGroupDetail ON " _
                                & " ClientGroupDetail.ClientID=Project.ClientID  "
                        ws_SQL = ws_SQL & " WHERE CGID between " _
                                           & "'" & txtFrom.Text.Replace("'", "''") & "'" _
                                           & " AND " & "'" & txtTo.Text.Replace("'", "''") & "' "
                    End If

            End Select
            '-------------------------------------------------------------
            Return ws_SQL

        Catch ex As Exception
            ' Callers receive an empty string rather than an exception, for example when no
            ' view-by item is selected, so they must check for it before running the query.
            Return String.Empty
        End Try
    End Function


#Region "Approve/UnApprove TEEL"
    ''' <summary>
    ''' Passing True approves; fp_UnApproveTEEL below passes False to the same shared routine.
    ''' </summary>
    Private Sub fp_ApproveTEEL()
        Call fp_ApproveUnApproveTEEL(True)
    End Sub
    Private Sub fp_UnApproveTEEL()
        Call fp_ApproveUnApproveTEEL(False)
    End Sub

#End Region


End Class
