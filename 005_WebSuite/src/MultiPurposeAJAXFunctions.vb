' Lists service (activity) and expense items for AJAX callers, and saves time-entry to-do records.
' fp_FillServiceExpenseItems reads session settings (data provider, security flag, user ID,
' employee-control flags) to build a provider-specific SQL string. It runs that SQL through
' mdlGDataAccess.gf_GetDataTable and stores the table under two session keys, where later requests
' read it. Each row has one ID column of four fields joined by ' |. ': the code, the description,
' the word Service or Expense, and the cost. fp_SaveTODO passes its arguments to
' mdlGProc.saveTimeEntryTODO and writes the outcome to the response body.
Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage

    ''' <summary>
    ''' pOption is upper-cased, so SERVICEITEMS, EXPENSEITEMS and BOTH match in any case. pProject
    ''' narrows items by project control. pFilters is text converted to Boolean, so values such as
    ''' "True" or "False" are expected; text that does not convert raises an error, which the Catch
    ''' below logs. The method returns nothing, and callers read the result from the session.
    ''' </summary>
    Private Sub fp_FillServiceExpenseItems(ByVal pOption As String, ByVal pProject As String, ByVal pFilters As String)
        Dim lsSQL As String
        Dim lsResult As String
        Dim lsResultExpense As String
        Dim lrsServiceExpenseItems As New DataTable 'Holds Service/Expense
        Dim lsControlProjectItems As String
        Dim lbSkipEmployeeControl As Boolean
        ' Picks which skip flag applies. The PO setting is used only when FromPO is present and
        ' converts to True; a missing FromPO or a False value falls back to the voucher setting.
        If (Me.Request.QueryString("FromPO") IsNot Nothing) Then
            ' ** Indicating if we're doing that from PO; or from the Voucher.
            If (CBool(Me.Request.QueryString("FromPO"))) Then
                lbSkipEmployeeControl = CBool(Me.Session("giPO_SkipEmployeeControl"))
            Else
                lbSkipEmployeeControl = CBool(Me.Session("giVB_SkipEmployeeControl"))
            End If
        Else
            lbSkipEmployeeControl = CBool(Me.Session("giVB_SkipEmployeeControl"))
        End If

        Try
            Select Case pOption.ToUpper
                Case "SERVICEITEMS"
                    ' JET needs & for concatenation and IIF/ISNULL, while other providers use +
                    ' with CONVERT and ISNULL. Example: ActivityID A1, description Design and a
                    ' null AC_CostRate give the ID "A1 |. Design |. Service |. 0".
                    If (UCase(Session("gs_DataProvider")) = ("JET")) Then
                        lsSQL = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & 'Service'  & ' |. ' & iif(isnull(Activity.AC_CostRate),'0',Activity.AC_CostRate) as ID FROM Activity "
                    Else
                        lsSQL = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity  "
                    End If
                    ' Employee control applies only when it is not skipped, security is on and the
                    ' upper-cased user ID is not SUPERVISOR. In that case only items linked to the
                    ' user in EmployeeControl with ControlType 2 (activities) are listed.
                    If (Not lbSkipEmployeeControl) And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> ("SUPERVISOR") Then
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(2, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        ' Project control is added on top of employee control only when
                        ' giVB_AllowPConEC is on and the project returns control items. Otherwise
                        ' the employee list alone decides. The giVB flag is read here even when
                        ' FromPO chose the PO skip flag.
                        If (Session("giVB_AllowPConEC") = False) Or (lsControlProjectItems = "") Then
                            lsSQL += " INNER JOIN EmployeeControl ON Activity.ActivityID= EmployeeControl.ControlID "
                            ' Single quotes in the user ID are doubled so the value stays inside
                            ' the SQL string literal; the project ID is treated the same way
                            ' below.
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=2) "
                            lsSQL += "AND (Activity.IsInActive<>-1)"
                        Else
                            lsSQL += " INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID "
                            lsSQL += " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=2) "
                            lsSQL += " AND (Activity.IsInActive<>-1) "
                            lsSQL += " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "') "
                        End If
                    Else
                        ' Without employee control, a project whose control list is neither empty
                        ' nor "0" limits activities to those listed for it in ProjectControl. Any
                        ' other result shows every active activity.
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(2, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (lsControlProjectItems <> "") And (lsControlProjectItems <> "0") Then
                            lsSQL += " WHERE (Activity.IsInActive <> -1) AND ActivityID IN(SELECT ControlID FROM ProjectControl WHERE ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "' AND ProjectControl.ControlType=2) "
                        Else
                            lsSQL += " WHERE (Activity.IsInActive <> -1) "
                        End If
                    End If
                    ' The ACTIVITY_FILTERS setting for the upper-cased user is fetched whether or
                    ' not pFilters is set. It is spliced into an IN list as-is, so it must already
                    ' be valid SQL list text. The leading AND works because every branch above
                    ' ends in a WHERE clause.
                    lsResult = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "ACTIVITY_FILTERS", "",
                            True, UCase(Me.Session("gs_UserID")), False)
                    If (pFilters) Then
                        If (lsResult <> "") Then
                            lsSQL += " AND Activity.ActivityID IN (" & lsResult & ") "
                        End If
                    End If

                ' Same structure as the service branch, using Expense columns and ControlType 3.
                ' lsSQL is still unassigned here, and VB string += treats Nothing as an empty
                ' string, so the query starts cleanly.
                Case "EXPENSEITEMS"
                    If (UCase(Session("gs_DataProvider")) = ("JET")) Then
                        lsSQL += "SELECT Expense.ExpID & ' |. ' & Expense.ExpDescription & ' |. ' & 'Expense' & ' |. ' & iif(isnull(Expense.ExpCost),'0',Expense.ExpCost) AS ID FROM Expense "
                    Else
                        lsSQL += "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + 'Expense' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Expense.ExpCost,0)) AS ID FROM Expense "
                    End If
                    ' ControlType 3 marks expense items in both EmployeeControl and
                    ' ProjectControl, matching the 3 passed to gf_GetProjectCtrlItems.
                    If (Not lbSkipEmployeeControl) And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> ("SUPERVISOR") Then
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(3, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (Session("giVB_AllowPConEC") = False) Or (lsControlProjectItems = "") Then
                            lsSQL += " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=3) "
                            lsSQL += "AND  (Expense.IsInActive<>-1) "
                        Else
                            lsSQL += " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
                            lsSQL += " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=3) "
                            lsSQL += " AND (Expense.IsInActive<>-1) "
                            lsSQL += " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "') "
                        End If
                    Else
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(3, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (lsControlProjectItems <> "") And (lsControlProjectItems <> "0") Then
                            lsSQL += " WHERE ((Expense.IsInActive <> -1) AND ExpID IN(SELECT ControlID FROM ProjectControl WHERE ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "' AND ProjectControl.ControlType=3)) "
                        Else
                            lsSQL += " WHERE (Expense.IsInActive <> -1) "
                        End If
                    End If
                    ' EXPENSE_FILTERS is the expense counterpart of ACTIVITY_FILTERS and must also
                    ' be valid text for an IN list.
                    lsResultExpense = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EXPENSE_FILTERS", "",
                        True, UCase(Me.Session("gs_UserID")), False)
                    If CBool(pFilters) Then
                        If (lsResultExpense <> "") Then
                            lsSQL += " AND Expense.ExpID IN (" & lsResultExpense & ") "
                        End If
                    End If

                ' Builds the activity query exactly as SERVICEITEMS does, then appends the expense
                ' query after a UNION.
                Case "BOTH"
                    If (UCase(Session("gs_DataProvider")) = ("JET")) Then
                        lsSQL = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & 'Service'  & ' |. ' & iif(isnull(Activity.AC_CostRate),'0',Activity.AC_CostRate) as ID FROM Activity "
                    Else
                        lsSQL = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity  "
                    End If
                    If (Not lbSkipEmployeeControl) And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> ("SUPERVISOR") Then
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(2, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (Session("giVB_AllowPConEC") = False) Or (lsControlProjectItems = "") Then
                            lsSQL += " INNER JOIN EmployeeControl ON Activity.ActivityID= EmployeeControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=2) "
                            lsSQL += "AND (Activity.IsInActive<>-1)"
                        Else
                            lsSQL += " INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID "
                            lsSQL += " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=2) "
                            lsSQL += " AND (Activity.IsInActive<>-1) "
                            lsSQL += " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "') "
                        End If
                    Else
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(2, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (lsControlProjectItems <> "") And (lsControlProjectItems <> "0") Then
                            lsSQL += " WHERE (Activity.IsInActive <> -1) AND ActivityID IN(SELECT ControlID FROM ProjectControl WHERE ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "' AND ProjectControl.ControlType=2) "
                        Else
                            lsSQL += " WHERE (Activity.IsInActive <> -1) "
                        End If
                    End If
                    lsResult = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "ACTIVITY_FILTERS", "",
                        True, UCase(Me.Session("gs_UserID")), False)
                    ' The activity filter must be appended before the UNION text so that it joins
                    ' the activity WHERE clause rather than the expense one.
                    If (pFilters = True) Then
                        If (lsResult <> "") Then
                            lsSQL += " AND Activity.ActivityID IN (" & lsResult & ") "
                        End If
                    End If
                    ' Both sides return a single ID column, so UNION can combine them. UNION also
                    ' drops any duplicate rows.
                    lsSQL += " UNION "
                    If (UCase(Session("gs_DataProvider")) = ("JET")) Then
                        lsSQL += "SELECT Expense.ExpID & ' |. ' & Expense.ExpDescription & ' |. ' & 'Expense' & ' |. ' & iif(isnull(Expense.ExpCost),'0',Expense.ExpCost) AS ID FROM Expense "
                    Else
                        lsSQL += "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + 'Expense' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Expense.ExpCost,0)) AS ID FROM Expense "
                    End If
                    ' The expense half repeats the EXPENSEITEMS logic, including its own
                    ' project-control lookup with type 3.
                    If (Not lbSkipEmployeeControl) And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> ("SUPERVISOR") Then
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(3, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (Session("giVB_AllowPConEC") = False) Or (lsControlProjectItems = "") Then
                            lsSQL += " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=3) "
                            lsSQL += "AND  (Expense.IsInActive<>-1) "
                        Else
                            lsSQL += " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
                            lsSQL += " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                            lsSQL += " WHERE (EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND (EmployeeControl.ControlType=3) "
                            lsSQL += " AND (Expense.IsInActive<>-1) "
                            lsSQL += " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "') "
                        End If
                    Else
                        lsControlProjectItems = mdlTimeExpense.gf_GetProjectCtrlItems(3, pProject, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If (lsControlProjectItems <> "") And (lsControlProjectItems <> "0") Then
                            lsSQL += " WHERE ((Expense.IsInActive <> -1) AND ExpID IN(SELECT ControlID FROM ProjectControl WHERE ProjectControl.ProjectID='" & Replace(pProject, "'", "''") & "' AND ProjectControl.ControlType=3)) "
                        Else
                            lsSQL += " WHERE (Expense.IsInActive <> -1) "
                        End If
                    End If
                    lsResultExpense = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EXPENSE_FILTERS", "",
                        True, UCase(Me.Session("gs_UserID")), False)
                    If (pFilters = True) Then
                        If (lsResultExpense <> "") Then
                            lsSQL += " AND Expense.ExpID IN (" & lsResultExpense & ") "
                        End If
                    End If

            End Select
            ' If any step above throws, this line and the session writes are skipped, so both keys
            ' keep whatever table an earlier request stored.
            lrsServiceExpenseItems = mdlGDataAccess.gf_GetDataTable(CType(Session("CnGlobal"), OleDb.OleDbConnection), lsSQL, 1, 50, 1000, True)
            ' The same table object is stored under both keys, so readers of either key see the
            ' same rows.
            Me.Session("VBActivityExpense") = lrsServiceExpenseItems
            Me.Session("ActivityExpenseTableAjx") = lrsServiceExpenseItems

        Catch ex As Exception
            ' The exception is logged and not rethrown, so the AJAX caller receives no error text
            ' from this method.
            gp_LogExceptionHandler(ex, False, "")

        Finally
            ' Runs whether the query succeeded or failed; the Nothing check covers a table that
            ' was never assigned.
            If (lrsServiceExpenseItems IsNot Nothing) Then
                lrsServiceExpenseItems.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Saves one to-do time entry and reports the result only through the response body. A "True"
    ''' result from saveTimeEntryTODO is written as lowercase "true", and any other text, such as an
    ''' error message, is written unchanged. All arguments are strings and are passed through
    ''' untouched, with an empty string and True added as the last two arguments. The function's own
    ''' return value is never assigned, so clients should read the body.
    ''' </summary>
    Public Function fp_SaveTODO(ByVal pTEdate As String, ByVal pEmployeeID As String, ByVal pActivityID As String, ByVal paHours As String,
                                ByVal pProjectID As String, ByVal pDescription As String, ByVal pMemo As String) As String
        Dim lsResp As String
        lsResp = mdlGProc.saveTimeEntryTODO(pTEdate, pEmployeeID, pActivityID, paHours,
                                      pProjectID, pDescription, pMemo, "", True)
        If (lsResp = "True") Then
            Response.Write("true")
        Else
            Response.Write(lsResp)
        End If
    End Function

End Class
