' Builds the line items of a vendor bill page, and the services-and-expenses pick list those items
' are chosen from. ActExpItemsSQL composes a two-part UNION query whose rows depend on the data
' provider, on security settings, on project controls and on the user's saved filters.
' fp_FillActExpItems runs that query and caches the result in Session("VBActivityExpense").
' fp_fillGridVendorBillItems loads the bill's expense and time rows into gridVendorBillsItems,
' adds a computed Amount column and keeps the running total in Session("VBTotAmt"), which
' CalcTotalAmount later reads. After binding, fp_BindSubmitImages and fp_ColorCoding decorate each
' rendered grid row.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class frmVendorBills
    Inherits BasePage

    Private Sub fp_FillActExpItems()
        Dim dt As New DataTable
        ' Reads the project from txtProj and the filter switch from chkFilters, so both must be
        ' set before this runs. The resulting table replaces whatever list was cached in the
        ' session.
        dt = gf_GetDataTable(Session("CnGlobal"), ActExpItemsSQL(chkFilters.Checked, Session("giVB_SkipEmployeeControl"), txtProj.Text.Trim, Session("giVB_AllowPConEC")), 1, 50, 1000, True)
        Session("VBActivityExpense") = dt
    End Sub

    ''' <summary>
    ''' The services and expenses the user may bill on project pProjectID, each as "ID |.
    ''' description |. Service/Expense |. cost rate"; with pFilters the user's saved activity and
    ''' expense filters. ListHandler's list POActExp takes it too, with what the asking page sends.
    ''' </summary>
    Friend Shared Function ActExpItemsSQL(ByVal pFilters As Boolean, ByVal pSkipEmployeeControl As Boolean, ByVal pProjectID As String, ByVal pAllowPConEC As Boolean) As String
        ' The function is Shared and has no page instance, so it takes the session from
        ' HttpContext.Current. The local name Session keeps the body's Session(...) lookups
        ' working when another handler calls it.
        Dim Session As System.Web.SessionState.HttpSessionState = HttpContext.Current.Session
        Dim sSql, sSQLActFilters, sSQLExpFilters As String
        Dim sFilterCriteria, sFilterCriteriaExpense As String
        Dim sProjectCriteria As String

        ' Jet joins strings with & and replaces nulls with iif/isnull, while the other provider
        ' uses +, ISNULL and CONVERT. Either way a null cost rate becomes 0, so each row stays a
        ' four-part string such as "A1 |. Design |. Service |. 0".
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & 'Service'  & ' |. ' & iif(isnull(Activity.AC_CostRate),'0',Activity.AC_CostRate) as ID FROM Activity "
        Else
            sSql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity  "
        End If
        ' The employee-control restrictions apply only when all three hold: the caller does not
        ' skip them, security is on and the user is not SUPERVISOR. Otherwise the list is limited
        ' by project controls alone.
        If pSkipEmployeeControl = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            ' Control type 2 is the same value used below for EmployeeControl.ControlType and
            ' ProjectControl.ControlType on activities; type 3 plays that role for expenses.
            sProjectCriteria = mdlTimeExpense.gf_GetProjectCtrlItems(2, pProjectID, CType(Session("cnGlobal"), OleDbConnection))
            ' With pAllowPConEC off, or when the project has no activity controls, only the user's
            ' employee controls limit the list. Otherwise an item must appear in both the employee
            ' and the project controls.
            If pAllowPConEC = False Or sProjectCriteria = "" Then
                sSql &= " INNER JOIN EmployeeControl ON Activity.ActivityID= EmployeeControl.ControlID "
                ' Doubling single quotes keeps an ID containing a quote inside the SQL literal.
                sSql += " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID") & "", "'", "''") & "') AND (EmployeeControl.ControlType=2) "
                sSql &= "AND (Activity.IsInActive<>-1)"
            Else
                sSql &= " INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID "
                sSql &= " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                sSql += " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID") & "", "'", "''") & "') AND (EmployeeControl.ControlType=2) "
                sSql &= " AND (Activity.IsInActive<>-1) "
                sSql = sSql & " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" & pProjectID.Replace("'", "''") & "') "
            End If
        Else
            sProjectCriteria = mdlTimeExpense.gf_GetProjectCtrlItems(2, pProjectID, CType(Session("cnGlobal"), OleDbConnection))
            ' Both an empty result and "0" leave the list unrestricted by project; any other
            ' result limits it to the project's type-2 controls.
            If sProjectCriteria <> "" And sProjectCriteria <> "0" Then
                sSql = sSql & " WHERE (Activity.IsInActive <> -1) AND ActivityID IN(SELECT ControlID FROM ProjectControl WHERE ProjectControl.ProjectID='" & pProjectID.Replace("'", "''") & "' AND ProjectControl.ControlType=2) "
            Else
                sSql &= " WHERE (Activity.IsInActive <> -1) "
            End If
        End If

        ' The saved setting is pasted verbatim inside IN ( ), so it must already be a
        ' comma-separated list of quoted IDs.
        sSQLActFilters = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "ACTIVITY_FILTERS", "", True, UCase(Session("gs_UserID")), False)
        ' Appending with AND works because every branch above ends in a WHERE clause.
        If pFilters AndAlso sSQLActFilters <> "" Then
            sSql = sSql & " AND Activity.ActivityID IN (" & sSQLActFilters & ") "
        End If
        ' UNION needs both halves to yield a single column named ID. Rows from the two halves
        ' never merge as duplicates, because each string carries 'Service' or 'Expense'.
        sSql = sSql & " UNION "
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSql = sSql & "SELECT Expense.ExpID & ' |. ' & Expense.ExpDescription & ' |. ' & 'Expense' & ' |. ' & iif(isnull(Expense.ExpCost),'0',Expense.ExpCost) AS ID FROM Expense "
        Else
            sSql = sSql & "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + 'Expense' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Expense.ExpCost,0)) AS ID FROM Expense "
        End If

        ' Same security test as for activities, now using expense control type 3.
        If pSkipEmployeeControl = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then

            sProjectCriteria = mdlTimeExpense.gf_GetProjectCtrlItems(3, pProjectID, CType(Session("cnGlobal"), OleDbConnection))
            If pAllowPConEC = False Or sProjectCriteria = "" Then
                sSql &= " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
                sSql += " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID") & "", "'", "''") & "') AND (EmployeeControl.ControlType=3) "
                sSql &= "AND  (Expense.IsInActive<>-1) "
            Else
                sSql &= " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
                sSql &= " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                sSql += " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID") & "", "'", "''") & "') AND (EmployeeControl.ControlType=3) "
                sSql &= " AND (Expense.IsInActive<>-1) "
                sSql = sSql & " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" & pProjectID.Replace("'", "''") & "') "
            End If
        Else
            sProjectCriteria = mdlTimeExpense.gf_GetProjectCtrlItems(3, pProjectID, CType(Session("cnGlobal"), OleDbConnection))
            If sProjectCriteria <> "" And sProjectCriteria <> "0" Then
                sSql = sSql & " WHERE ((Expense.IsInActive <> -1) AND ExpID IN(SELECT ControlID FROM ProjectControl WHERE ProjectControl.ProjectID='" & pProjectID.Replace("'", "''") & "' AND ProjectControl.ControlType=3)) "
            Else
                sSql &= " WHERE (Expense.IsInActive <> -1) "
            End If
        End If

        ' Expense filters are stored separately from activity filters, but the same pFilters
        ' switch turns both on.
        sSQLExpFilters = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EXPENSE_FILTERS", "", True, UCase(Session("gs_UserID")), False)
        If pFilters AndAlso sSQLExpFilters <> "" Then
            sSql = sSql & " AND Expense.ExpID IN (" & sSQLExpFilters & ") "
        End If
        Return sSql
    End Function
    Private Sub fp_fillGridVendorBillItems(ByVal sVendorBillID As String, Optional PageNumber As Integer = 0)
        Dim sSql As String
        Dim oColExpression As DataColumn
        Dim sExpExpression As String
        Dim i, j As Integer
        Dim CTR As Integer = 0
        Dim strSql As String = String.Empty
        Dim dtTemp As DataTable
        Dim totalCount As Integer
        ' Cleared first, so an empty or failed load leaves Nothing, which CalcTotalAmount then
        ' treats as 0.
        Session("VBTotAmt") = Nothing

        ' The expense half defines the column order and names; the time-entry half below must list
        ' the same number of columns in the same order for UNION ALL.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            strSql = "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID & ' |. '& 'Expense' as ItemID,'0' as IsService, ExpenseLog.ProjectID as ProjectID, Project.ProjectName as ProjectName, "
            strSql = strSql & "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
            strSql = strSql & "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
            strSql = strSql & "ExpenseLog.VendorBillID as VendorBillID, ExpenseLog.ELMemo as bMemo,'0' AS Type, ExpenseLog.ELBillable as Billable,ExpenseLog.ELXtra AS Xtra,ApprovedBy,ApprovalStatus, ELPosted as Approved, ExpenseLog.EmployeeID , Classification,ELMarkUp as MarkUp "
            strSql = strSql & ",ExpenseLog.IncomeAccountID,ExpenseLog.ExpenseAccountID,ExpenseLog.ClassID "
            strSql = strSql & ",PurchaseTaxRate "
            strSql = strSql & ",ExpenseLog.HasLinkedFiles,TransactionID  "
            strSql = strSql & "FROM ExpenseLog "
            strSql = strSql & "INNER JOIN PROJECT on Project.ProjectID=ExpenseLog.ProjectID "
        Else
            strSql = "SELECT ExpenseLog.ELID as gID, ExpenseLog.ExpID + ' |. '+ 'Expense' as ItemID,'0' as IsService, ExpenseLog.ProjectID as ProjectID, Project.ProjectName as ProjectName,"
            strSql = strSql & "ExpenseLog.ELDescription as Description, ExpenseLog.ELCost as Cost, "
            strSql = strSql & "ExpenseLog.ELDate as dDate, ExpenseLog.ELUnits as Units, ExpenseLog.ELBilled AS BillStatus,  "
            strSql = strSql & "ExpenseLog.VendorBillID as VendorBillID, ExpenseLog.ELMemo as bMemo,'0' AS Type,ExpenseLog.ELBillable as Billable, ExpenseLog.ELXtra AS Xtra, ApprovedBy,ApprovalStatus, ELPosted as Approved, ExpenseLog.EmployeeID , Classification, ELMarkUp as MarkUp "
            strSql = strSql & ",ExpenseLog.IncomeAccountID,ExpenseLog.ExpenseAccountID,ExpenseLog.ClassID "
            strSql = strSql & ",PurchaseTaxRate "
            strSql = strSql & ",ExpenseLog.HasLinkedFiles, TransactionID  "
            strSql = strSql & "FROM ExpenseLog "
            strSql = strSql & "INNER JOIN PROJECT on Project.ProjectID=ExpenseLog.ProjectID "
        End If

        ' "WHERE 1=2" returns no rows but keeps the column layout, so a new, unsaved bill binds an
        ' empty grid.
        If sVendorBillID = "" Then
            strSql = strSql & "WHERE 1=2 "
        Else
            strSql = strSql & "WHERE ExpenseLog.VendorBillID ="
            ' SQL receives the ID as a quoted '{...}' string, while any other provider receives a
            ' {guid {...}} literal.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSql = strSql & " '{" & sVendorBillID.Replace("'", "''") & "}' "
            Else
                strSql = strSql & " {guid {" & sVendorBillID.Replace("'", "''") & "}} "
            End If

        End If
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ' UNION ALL keeps every row. Time rows give IsService and Type as '1' and MarkUp and
            ' PurchaseTaxRate as 0, against '0' and the stored values for expenses.
            strSql = strSql & "UNION ALL "
            strSql = strSql & "SELECT TimeEntry.TEID as gID, TimeEntry.ActivityID & ' |. '& 'Service' as ItemID,'1' as IsService,TimeEntry.ProjectID as "
            strSql = strSql & "ProjectID,  Project.ProjectName as ProjectName, TimeEntry.TEDescription as Description,  "
            strSql = strSql & "TimeEntry.TECostRate as Cost, TimeEntry.TEDate as dDate, "
            strSql = strSql & "TimeEntry.aHours as Units, TimeEntry.TEBillStatus AS BillStatus, "
            strSql = strSql & "TimeEntry.VendorBillID as  VendorBillID, TimeEntry.TEMemo as bMemo, '1' AS Type, TimeEntry.TEBill as Billable,TimeEntry.TEXtraWork AS Xtra,ApprovedBy, ApprovalStatus, TEPosted as Approved,TimeEntry.EmployeeID,Classification,0 as MarkUp"
            strSql = strSql & ",TimeEntry.IncomeAccountID,TimeEntry.ExpenseAccountID,TimeEntry.ClassID  "
            ' CDBL makes Jet type the constant as a number, matching the PurchaseTaxRate column of
            ' the expense half.
            strSql = strSql & ",CDBL(0) As PurchaseTaxRate "
            strSql = strSql & ",TimeEntry.HasLinkedFiles, TransactionID  "
            strSql = strSql & " FROM TimeEntry "
            strSql = strSql & "INNER JOIN PROJECT on Project.ProjectID=TimeEntry.ProjectID "
        Else
            strSql = strSql & "UNION ALL "
            strSql = strSql & "SELECT TimeEntry.TEID as gID, TimeEntry.ActivityID + ' |. '+ 'Service' as ItemID,'1' as IsService,TimeEntry.ProjectID as "
            strSql = strSql & "ProjectID,  Project.ProjectName as ProjectName, TimeEntry.TEDescription as Description,  "
            strSql = strSql & "TimeEntry.TECostRate as Cost, TimeEntry.TEDate as dDate, "
            strSql = strSql & "TimeEntry.aHours as Units, TimeEntry.TEBillStatus AS BillStatus, "
            strSql = strSql & "TimeEntry.VendorBillID as  VendorBillID, TimeEntry.TEMemo as bMemo, '1' AS Type, TimeEntry.TEBill as Billable,TimeEntry.TEXtraWork AS Xtra,ApprovedBy, ApprovalStatus, TEPosted as Approved,TimeEntry.EmployeeID,Classification,0 as MarkUp"
            strSql = strSql & ",TimeEntry.IncomeAccountID,TimeEntry.ExpenseAccountID,TimeEntry.ClassID  "
            strSql = strSql & ",0.00 As PurchaseTaxRate "
            strSql = strSql & ",TimeEntry.HasLinkedFiles, TransactionID  "
            strSql = strSql & " FROM TimeEntry "
            strSql = strSql & "INNER JOIN PROJECT on Project.ProjectID=TimeEntry.ProjectID "

        End If

        If sVendorBillID = "" Then
            strSql = strSql & "WHERE 1=2;"
        Else
            strSql = strSql & "WHERE TimeEntry.VendorBillID ="

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSql = strSql & "'{" & sVendorBillID.Replace("'", "''") & "}' "
            Else
                strSql = strSql & "{guid {" & sVendorBillID.Replace("'", "''") & "}};"
            End If

        End If

        dtTemp = Nothing

        totalCount = 0

        Dim cnCBLocal = CType(Session("cnGlobal"), OleDbConnection)
        ' The page number and Session("MaximumRecords") are passed through; the grid's page size
        ' of 10 below matches the 10 passed here.
        dtTemp = gf_GetDataTable(cnCBLocal, strSql, PageNumber, 10, CInt(Session("MaximumRecords")), True)
        If Not dtTemp Is Nothing Then
            sExpExpression = ""
            ' The Amount expression is derived from the Units and Cost columns, so both aliases
            ' must remain in the query.
            sExpExpression = mdlGDataAccess.gf_GetDataExpression("Units", "Cost")

            ' An expression column recomputes itself from each row, so Amount needs no values
            ' filled in.
            oColExpression = New DataColumn("Amount", System.Type.GetType("System.Double"), sExpExpression)
            dtTemp.Columns.Add(oColExpression)

            ' The loop sums Amount over every row of the returned table. Late-bound Nothing +
            ' Double yields the Double, so the first row seeds the total.
            For i = 0 To dtTemp.Rows.Count - 1
                Session("VBTotAmt") = Session("VBTotAmt") + dtTemp.Rows(i)("Amount")
            Next i

            ' Both branches set the index to PageNumber.
            If PageNumber = 0 Then
                gridVendorBillsItems.CurrentPageIndex = 0
            Else
                gridVendorBillsItems.CurrentPageIndex = PageNumber
            End If

            gridVendorBillsItems.PageSize = 10
            gridVendorBillsItems.DataSource = dtTemp
            gridVendorBillsItems.DataBind()
            ' The images and colours are applied after DataBind, because they work on the rendered
            ' grid items.
            fp_BindSubmitImages(dtTemp)
            fp_ColorCoding()

            fp_GetVendorBillIDJetSql(sVendorBillID)
        End If


    End Sub

    Private Sub CalcTotalAmount()
        lblTotalVBAmount.Visible = True
        ' A total that is missing or empty becomes "0", so the CDec below succeeds when the bill
        ' has no items.
        If String.IsNullOrEmpty(Session("VBTotAmt")) Then
            Session("VBTotAmt") = "0"
        End If
        ' Example: accounts totalling 100 and items totalling 250.5 give 350.5. ViewState keeps
        ' the figure across postbacks, and the label formats it using the session's decimal
        ' places.
        Dim amount As Decimal = AccountsTotalAmount() + CDec(Session("VBTotAmt"))
        ViewState("TotalAmount") = amount
        lblTotalVBAmount.Text = "Total Amount: " + FormatCurrency(amount, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))
    End Sub

    Private Sub fp_ColorCoding()
        Dim iRow As Short
        Dim iCol As Short
        Dim sText As String
        Dim bVal As Boolean
        Dim sToolTip As String = ""

        With gridVendorBillsItems
            For iRow = 0 To .Items.Count - 1
                ' Every grid row must contain a chkBillable checkbox, or this cast fails.
                bVal = CType(.Items(iRow).FindControl("chkBillable"), CheckBox).Checked

                If bVal = False Then
                    .Items(iRow).Cells(1).CssClass = "Non-Billable"
                Else
                    ' The column is found by its BillStatus header rather than a fixed position,
                    ' so reordering the grid columns keeps working.
                    iCol = mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "BillStatus")
                    sText = .Items(iRow).Cells(iCol).Text

                    ' N, L or an empty cell count as not yet billed. The DataGrid renders an empty
                    ' cell as "&nbsp;". Any other status is marked Billed.
                    If sText = "N" Or sText = "L" Or sText = "&nbsp;" Then
                        .Items(iRow).ForeColor = mdlGProc.gColor_DefaultGridRowTextColor
                    Else
                        .Items(iRow).Cells(1).CssClass = "Billed"
                        .Items(iRow).ToolTip = "Billed Entry"
                    End If
                End If
            Next
        End With
    End Sub
    Private Sub fp_BindShowSubmitImageForVB(ByVal pApprovalStatus As String)
        ' Appending "" turns Nothing into an empty string, which falls to Case Else and hides the
        ' image. Example: "2" shows ~/Theme/CustomImages/2.png.
        Select Case pApprovalStatus & ""
            Case "1", "2", "3", "4" 'Submitted, Approved, Forwarded, Rejected
                imgSubmitVB.ImageUrl = "~/Theme/CustomImages/" & pApprovalStatus & ".png"
                imgSubmitVB.Visible = True
            Case Else
                imgSubmitVB.Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' Pairs table row i with grid item i.
    ''' </summary>
    Private Sub fp_BindSubmitImages(ByRef dt As DataTable)
        Dim i As Integer
        Dim a_imgSubmit As Image
        Dim sToolTip As String = ""

        For i = 0 To dt.Rows.Count - 1

            ' Stops once the grid has no item i, since it can render fewer items than the table
            ' holds.
            If gridVendorBillsItems.Items.Count = i Then Exit For
            a_imgSubmit = CType(gridVendorBillsItems.Items(i).FindControl("imgSubmit"), Image)

            '---- To display appropriate approval status image.
            If dt.Rows(i)("ApprovalStatus") & "" = "1" _
            OrElse dt.Rows(i)("ApprovalStatus") & "" = "2" _
            OrElse dt.Rows(i)("ApprovalStatus") & "" = "3" _
            OrElse dt.Rows(i)("ApprovalStatus") & "" = "4" Then
                If Not a_imgSubmit Is Nothing Then
                    a_imgSubmit.ImageUrl = "../Theme/CustomImages/" & dt.Rows(i)("ApprovalStatus") & "" & ".png"
                    ' Example: status 3 gives the image ../Theme/CustomImages/3.png and the
                    ' tooltip "Forwarded Line Item".
                    Select Case dt.Rows(i)("ApprovalStatus")
                        Case 1
                            a_imgSubmit.ToolTip = "Submitted Line Item"
                        Case 2
                            a_imgSubmit.ToolTip = "Approved Line Item"
                        Case 3
                            a_imgSubmit.ToolTip = "Forwarded Line Item"
                        Case 4
                            a_imgSubmit.ToolTip = "Rejected Line Item"
                    End Select
                End If
            Else
                If Not a_imgSubmit Is Nothing Then
                    ' Statuses outside 1–4, including empty ones, hide the row's image.
                    CType(gridVendorBillsItems.Items(i).FindControl("imgSubmit"), Image).Visible = False
                End If
            End If
        Next i
    End Sub
End Class
