Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Math
Imports System.Data.SqlClient
Imports BQTimeLock2017

Partial Public Class Reviewer
    Inherits BasePage


#Region " Web Form Designer Generated Code "

#End Region


#Region "Function to generate EL Query"

    ''' <summary>
    ''' Function to generate EL Query
    ''' </summary>
    Private Function ff_getELQuery(Optional pGetSearchQuery As Boolean = False) As String
        ' Builds one SELECT over ExpenseLog with its project, transaction, vendor bill and class
        ' joins, then a WHERE clause from the date range, the check boxes, the user's read rights
        ' and the chosen view. With pGetSearchQuery True the filters address the select's aliases
        ' through the derived table TEEL; otherwise they use the base columns. Any exception,
        ' including a CDate failure on an unreadable date box, goes back to the caller unchanged.
        Try
            Dim lstrSQL As String, lstrAddSQL As String
            Dim lstrStartDate As String, lstrEndDate As String
            Dim lstrWhere As String = String.Empty

            ' The aliases (ID, Units, dDate, Billed, Approved and so on) are the names the TEEL
            ' filters below depend on, and the grid looks up ID and Memo22 by name, so renaming
            ' one means changing its users too.
            lstrAddSQL = "SELECT 'Expense' as TYPE, ExpenseLog.ELID as ID, ExpenseLog.EmployeeID as EmployeeID, ExpenseLog.ProjectID " _
                    & " as ProjectID,Project.ProjectName as ProjectName, ExpenseLog.ExpID as ItemID,ClassList.ClassName as ClassName, ExpenseLog.ELUnits " _
                    & " as Units, ExpenseLog.ELDescription as Description, " _
                    & " ExpenseLog.ELDate as dDate, ExpenseLog.ELBillable as " _
                    & " Billed, ExpenseLog.ELCost as CRate,ExpenseLog.ELChgAmt " _
                    & " as BRate, ExpenseLog.ApprovalStatus " _
                    & " as ApprovalStatus, ExpenseLog.ApprovedBy " _
                    & " as ApprovedBy, ExpenseLog.ELPosted as Approved, " _
                    & " TransactionTable.TransactionInvNum as InvNum, ExpenseLog.ELBilled as BillStatus, ELMemoFlag as MemoExists, ShowMemoOnInvoice, ShowMemoOnJournal, ExpenseLog.VendorBillID as VendorBillID, ExpenseLog.CreatedOn,ELMemo AS Memo22, " _
                    & " ExpenseLog.Other1, ExpenseLog.Other2, ExpenseLog.Other3," _
                    & "ExpenseLog.Other4, ExpenseLog.Other5, ExpenseLog.Other6 "
            lstrAddSQL = lstrAddSQL + " ,ExpenseLog.ELMarkup as MU, ExpenseLog.ELChgAmt as ChgAmount, "
            ' Commas in the session number format become periods before it is used as the FORMAT
            ' pattern in the non-SQL branches.
            Dim lstrFontFrmtLE As String = Convert.ToString(Session("NumberFormat")).Replace(",", ".")
            ' On SQL the total is units times cost plus the three tax percentages applied to it,
            ' cast to DECIMAL(14,4) and rounded to the session's decimal places. For example, 2
            ' units at 10.00 with taxes 5, 3 and 0 give 20 + 20 x 0.08 = 21.60. Any other provider
            ' computes the same sum but shapes it with FORMAT and turns it back into a number with
            ' CDbl.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                lstrAddSQL = lstrAddSQL + " ROUND(CAST((( ExpenseLog.ELUnits*ExpenseLog.ELCost )+"
                lstrAddSQL = lstrAddSQL + "( ExpenseLog.ELUnits*ExpenseLog.ELCost" _
                        & "*((((ExpenseLog.ELtax1)+ "
                lstrAddSQL += "(ExpenseLog.ELtax2)+(ExpenseLog.ELtax3))/100)))) AS DECIMAL(14,4))," & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS TEELAmount, "
            Else
                lstrAddSQL &= "CDbl( FORMAT((( ExpenseLog.ELUnits*ExpenseLog.ELCost " _
                                & " )+"
                lstrAddSQL = lstrAddSQL + "( ExpenseLog.ELUnits*ExpenseLog.ELCost" _
                        & " *((((ExpenseLog.ELtax1)+ "
                lstrAddSQL = lstrAddSQL + "(ExpenseLog.ELtax2)+(ExpenseLog.ELtax3))/100)))),'" & lstrFontFrmtLE & "')) AS TEELAmount, "
            End If
            ' Expense rows carry fixed zeros for OT and CT so they still have those columns.
            lstrAddSQL = lstrAddSQL + "ExpenseLog.ELXtra as Xtra, 0 as OT," _
            & " 0 as CT, " _
            & " "
            lstrAddSQL = lstrAddSQL + " ExpenseLog.ELFlag1 as Flag1, ExpenseLog.ELFlag2 as Flag2, ExpenseLog.ELFlag3 as Flag3,"
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' CAmount is the pre-tax cost, units times cost, rounded or formatted the same way
                ' as TEELAmount.
                lstrAddSQL += " ROUND(CAST(ExpenseLog.ELCost*ExpenseLog.ELUnits AS DECIMAL(14,4)), " & Web.HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as CAmount, "
            Else
                lstrAddSQL = lstrAddSQL + " CDbl(FORMAT(ExpenseLog.ELCost*ExpenseLog.ELUnits,'" & lstrFontFrmtLE & "')) AS CAmount, "
            End If

            lstrAddSQL &= " ExpenseLog.HasLinkedFiles,ExpenseLog.Classification," _
                & " ExpenseLog.ELUnits as aHours,VendorBill.IsSystem as IsSystem "

            ' Project is an inner join, so an expense whose ProjectID has no Project row is left
            ' out. Transaction, vendor bill and class are left joins and give NULL columns when
            ' there is no match.
            lstrAddSQL = lstrAddSQL +
                         " FROM ((ExpenseLog  LEFT JOIN TransactionTable ON ExpenseLog.TransactionID = " _
                         & " TransactionTable.TransactionID) " _
                         & " INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID) LEFT JOIN VendorBill ON ExpenseLog.VendorBillID=VendorBill.VendorBillID "

            lstrAddSQL &= " LEFT JOIN ClassList On ExpenseLog.ClassID = ClassList.ClassID "

            'Add search to query
            If pGetSearchQuery = True Then
                ' This closes a parenthesis and names the select TEEL, so the result only parses
                ' after text that opens that derived table. The filters then use the aliases, for
                ' example TEEL.dDate in place of ExpenseLog.ELDate.
                lstrAddSQL += " ) TEEL "
                lstrWhere = " WHERE (TEEL.dDate BETWEEN "
                ' Each date box is parsed with CDate, split into day, month and year, rebuilt as a
                ' string and passed to MakeUSDATE. Any provider other than SQL gets #-delimited
                ' literals and SQL gets quoted ones; BETWEEN includes both end dates.
                lstrStartDate = mdlGProc.gf_ConvertDateToString(CDate(Me.txtDateFrom.Text).Day, CDate(Me.txtDateFrom.Text).Month, CDate(Me.txtDateFrom.Text).Year)
                lstrEndDate = mdlGProc.gf_ConvertDateToString(CDate(Me.txtDateTo.Text).Day, CDate(Me.txtDateTo.Text).Month, CDate(Me.txtDateTo.Text).Year)
                If UCase(Session("gs_DataProvider")) <> "SQL" Then
                    lstrWhere += "#" & mdlGProc.MakeUSDATE(lstrStartDate, False) & "# AND #" & mdlGProc.MakeUSDATE(lstrEndDate, False) & "#)"
                Else
                    lstrWhere += "'" & mdlGProc.MakeUSDATE(lstrStartDate, False) & "' AND '" & mdlGProc.MakeUSDATE(lstrEndDate, False) & "')"
                End If

                ' Each ticked box adds its own AND term, so ticking both boxes of a pair, such as
                ' billed-only and unbilled-only or approved-only and unapproved-only, leaves no
                ' rows.
                If Me.chkBilledOnly.Checked Then
                    lstrWhere += " AND (TEEL.Billed = 'P') "
                End If
                If Me.chkUnBilledOnly.Checked Then
                    lstrWhere += " AND (TEEL.Billed IS NULL OR TEEL.Billed <> 'P') "
                End If
                If Me.chkApprovedOnly.Checked Then
                    lstrWhere += " AND (TEEL.Approved = -1) "
                End If
                If Me.chkUnApprovedOnly.Checked Then
                    lstrWhere += " AND (TEEL.Approved <> -1) "
                End If
                If Me.chkSubmittedOnly.Checked Then
                    lstrWhere += " AND (TEEL.ApprovalStatus = 1) " 'Submited Only 
                End If
                If Me.chkUnSubmittedOnly.Checked Then
                    lstrWhere += " AND ((TEEL.ApprovalStatus IS NULL) OR (TEEL.ApprovalStatus = 0)) " ' Un-Submitted Only 
                End If
                If Me.chkRejectedOnly.Checked Then
                    lstrWhere += " AND (TEEL.ApprovalStatus = 4) " ' Rejected Only 
                End If
                If Me.Chck_ShowVendorBills.Checked = True Then
                    lstrWhere += " AND (TEEL.VendorBillID is not null) "
                End If
                If Me.Chck_ShowBillableOnly.Checked Then
                    lstrWhere += " AND (TEEL.Billed=-1) "
                End If
                If Me.Chck_ShowNonBillableOnly.Checked Then
                    lstrWhere += " AND (TEEL.Billed=0) "
                End If
                ' Without the read-all right a user sees only their own entries. When the manager
                ' right is set, this widens to employees whose EmpManager is the user. The user ID
                ' has its quotes doubled inside the literal.
                If Session("giELReadAllEmpData") = False Then
                    If Session("gi_ELAllow_RUD_EmpMNGR") = True Then
                        lstrWhere += " AND ((TEEL.EmployeeID = '" & Session("gs_UserID").ToString().Replace("'", "''") & "') OR (TEEL.EmployeeID IN (SELECT EmployeeID FROM Employee WHERE EmpManager='" & Session("gs_UserID").ToString().Replace("'", "''") & "'))) "
                    Else
                        lstrWhere += " AND (TEEL.EmployeeID = '" & Session("gs_UserID").ToString().Replace("'", "''") & "') "
                    End If
                End If
                ' The view is matched by its text, which fp_SetCustomLabelsViewBy builds from the
                ' same session labels. Project and client views, plural or Groups, limit ProjectID
                ' by ff_GetEmpQuery(), and the other views except Class and Approved By limit
                ' EmployeeID by it.
                If Me.cmbViewBy.Text = Session("gs_Project_CusLabels_0") & "s" Or Me.cmbViewBy.Text = Session("gs_Project_CusLabels_0") & " Groups" Then
                    lstrWhere += " AND TEEL.ProjectID IN (" & ff_GetEmpQuery() & ")"
                ElseIf Me.cmbViewBy.Text = Session("Client_CustomLabel") & "s" Then
                    lstrWhere += " AND TEEL.ProjectID IN (" & ff_GetEmpQuery() & ") "
                ElseIf Me.cmbViewBy.Text = Session("Client_CustomLabel") & " Groups" Then
                    lstrWhere += " AND TEEL.ProjectID IN (" & ff_GetEmpQuery() & ") "
                ElseIf Me.cmbViewBy.SelectedItem.Text & "" = "Class" AndAlso Not String.IsNullOrEmpty(Me.cmbFrom.SelectedItem.Text) AndAlso Not String.IsNullOrEmpty(Me.cmbTo.SelectedItem.Text) Then
                    If Me.cmbFrom.SelectedItem.Text = "All Classes" OrElse Me.cmbTo.SelectedItem.Text = "All Classes" Then
                        lstrWhere += " AND (TEEL.ClassName <> '') "
                    Else
                        lstrWhere += " AND (TEEL.ClassName BETWEEN '" & Me.cmbFrom.SelectedItem.Text.Replace("'", "''") & "' AND '" & Me.cmbTo.SelectedItem.Text.Replace("'", "''") & "' ) "
                    End If
                ElseIf Me.cmbViewBy.Text <> "Approved By" Then
                    lstrWhere += " AND TEEL.EmployeeID IN (" & ff_GetEmpQuery() & ")"
                Else
                    ' Approved By keeps status 2 only and, when both text boxes are filled, adds a
                    ' text range on ApprovedBy; with either box empty, every approver passes.
                    lstrWhere += " AND TEEL.ApprovalStatus=2 "
                    If txtFrom.Text <> "" And txtTo.Text <> "" Then
                        lstrWhere += " AND (TEEL.ApprovedBy Between '" & txtFrom.Text.Replace("'", "''") & "' and " _
                               & " '" & txtTo.Text.Replace("'", "''") & "')"
                    End If
                End If
                ' This flag limits rows further, to the user's own entries or those on projects
                ' whose Project.EmployeeID is the user. It is ANDed with the rights filter above,
                ' not offered as an alternative to it.
                If Me.ViewState("giViewTEndExpForProjsImanage") = True Then
                    lstrWhere += " AND ( TEEL.EmployeeID='" & Session("gs_UserID").ToString().Replace("'", "''") & "' " & " OR (TEEL.ProjectID IN (SELECT ProjectID FROM Project WHERE EmployeeID='" & Session("gs_UserID").ToString().Replace("'", "''") & "'))) "
                End If
            Else
                ' These are the same filters as the TEEL branch, written against the ExpenseLog
                ' and ClassList columns that the FROM clause exposes.
                lstrWhere = " WHERE (ExpenseLog.ELDate BETWEEN "
                lstrStartDate = mdlGProc.gf_ConvertDateToString(CDate(Me.txtDateFrom.Text).Day, CDate(Me.txtDateFrom.Text).Month, CDate(Me.txtDateFrom.Text).Year)
                lstrEndDate = mdlGProc.gf_ConvertDateToString(CDate(Me.txtDateTo.Text).Day, CDate(Me.txtDateTo.Text).Month, CDate(Me.txtDateTo.Text).Year)
                If UCase(Session("gs_DataProvider")) <> "SQL" Then
                    lstrWhere += "#" & mdlGProc.MakeUSDATE(lstrStartDate, False) & "# AND #" & mdlGProc.MakeUSDATE(lstrEndDate, False) & "#)"
                Else
                    lstrWhere += "'" & mdlGProc.MakeUSDATE(lstrStartDate, False) & "' AND '" & mdlGProc.MakeUSDATE(lstrEndDate, False) & "')"
                End If

                If Me.chkBilledOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ELBilled = 'P') "
                End If
                If Me.chkUnBilledOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ELBilled IS NULL OR ExpenseLog.ELBilled <> 'P') "
                End If
                If Me.chkApprovedOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ELPosted = -1) "
                End If
                If Me.chkUnApprovedOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ELPosted <> -1) "
                End If
                If Me.chkSubmittedOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ApprovalStatus = 1) " 'Submited Only 
                End If
                If Me.chkUnSubmittedOnly.Checked Then
                    lstrWhere += " AND ((ExpenseLog.ApprovalStatus IS NULL) OR (ExpenseLog.ApprovalStatus = 0)) " ' Un-Submitted Only 
                End If
                If Me.chkRejectedOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ApprovalStatus = 4) " ' Rejected Only 
                End If
                If Me.Chck_ShowVendorBills.Checked = True Then
                    lstrWhere += " AND (ExpenseLog.VendorBillID is not null) "
                End If
                If Me.Chck_ShowBillableOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ELBillable=-1) "
                End If
                If Me.Chck_ShowNonBillableOnly.Checked Then
                    lstrWhere += " AND (ExpenseLog.ELBillable=0) "
                End If
                If Session("giELReadAllEmpData") = False Then
                    If Session("gi_ELAllow_RUD_EmpMNGR") = True Then
                        lstrWhere += " AND ((ExpenseLog.EmployeeID = '" & Session("gs_UserID").ToString().Replace("'", "''") & "') OR (ExpenseLog.EmployeeID in (Select EmployeeID from Employee where EmpManager='" & Session("gs_UserID").ToString().Replace("'", "''") & "'))) "
                    Else
                        lstrWhere += " AND (ExpenseLog.EmployeeID = '" & Session("gs_UserID").ToString().Replace("'", "''") & "') "
                    End If
                End If
                If Me.cmbViewBy.Text = Session("gs_Project_CusLabels_0") & "s" Or Me.cmbViewBy.Text = Session("gs_Project_CusLabels_0") & " Groups" Then
                    lstrWhere += " AND ExpenseLog.ProjectID IN (" & ff_GetEmpQuery() & ")"
                ElseIf Me.cmbViewBy.Text = Session("Client_CustomLabel") & "s" Then
                    lstrWhere += " AND ExpenseLog.ProjectID IN (" & ff_GetEmpQuery() & ") "
                ElseIf Me.cmbViewBy.Text = Session("Client_CustomLabel") & " Groups" Then
                    lstrWhere += " AND ExpenseLog.ProjectID IN (" & ff_GetEmpQuery() & ") "
                ElseIf Me.cmbViewBy.SelectedItem.Text & "" = "Class" AndAlso Not String.IsNullOrEmpty(Me.cmbFrom.SelectedItem.Text) AndAlso Not String.IsNullOrEmpty(Me.cmbTo.SelectedItem.Text) Then
                    If Me.cmbFrom.SelectedItem.Text = "All Classes" OrElse Me.cmbTo.SelectedItem.Text = "All Classes" Then
                        lstrWhere += " AND (ClassList.ClassName <> '') "
                    Else
                        lstrWhere += " AND (ClassList.ClassName BETWEEN '" & Me.cmbFrom.SelectedItem.Text.Replace("'", "''") & "' AND '" & Me.cmbTo.SelectedItem.Text.Replace("'", "''") & "' ) "
                    End If
                ElseIf Me.cmbViewBy.Text <> "Approved By" Then
                    lstrWhere += " AND ExpenseLog.EmployeeID IN (" & ff_GetEmpQuery() & ")"
                Else
                    lstrWhere += " AND ExpenseLog.ApprovalStatus=2 "
                    If txtFrom.Text <> "" And txtTo.Text <> "" Then
                        lstrWhere += " AND (ExpenseLog.ApprovedBy Between '" & txtFrom.Text.Replace("'", "''") & "' and " _
                               & " '" & txtTo.Text.Replace("'", "''") & "')"
                    End If
                End If
                If Me.ViewState("giViewTEndExpForProjsImanage") = True Then
                    lstrWhere += " AND ( Expenselog.EmployeeID='" & Session("gs_UserID").ToString().Replace("'", "''") & "' " & " OR (Expenselog.ProjectID IN (SELECT ProjectID FROM Project WHERE EmployeeID='" & Session("gs_UserID").ToString().Replace("'", "''") & "'))) "
                End If
            End If
            ' The stored WHERE is taken before the post-back terms below, so it holds the page
            ' filters but no single-row or search restriction.
            Session("ELRevSqlWhere") = lstrWhere

            ' A post-back argument holding UID: limits the result to one ELID, the text after the
            ' first UID: marker; for example, UID:abc adds AND ELID = 'abc'. Any other non-empty
            ' argument goes to WSSearch for the expense module, whose returned clause replaces
            ' lstrWhere.
            Dim strPostBackData As String = IIf(Request.Form(postEventArgumentID) Is Nothing, String.Empty, Request.Form(postEventArgumentID))
            If strPostBackData <> String.Empty Then
                If strPostBackData.Contains("UID:") Then
                    lstrWhere &= " AND ELID = '" & strPostBackData.Split(New String() {"UID:"}, StringSplitOptions.None)(1).Replace("'", "''") & "'"
                Else
                    Dim searchUtility As New clsSearch.WSSearch(clsSearch.enModule.ExpenseLog)
                    lstrWhere = searchUtility.AddWhereClause(lstrWhere, strPostBackData, True)
                End If
            End If


            ' No ORDER BY is added here.
            lstrSQL = lstrAddSQL & lstrWhere
            Return lstrSQL
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
