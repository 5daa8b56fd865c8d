Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class Reviewer
    Inherits BasePage

    ''' <summary>
    ''' Raw text of txtDateFrom and txtDateTo, copied here by ff_getTEQuery each time it builds a
    ''' query; it stays on the page instance after the query is built, and CDate parses it when the
    ''' WHERE clause is formed.
    ''' </summary>
    Dim fs_tempdatefrom, fs_tempdateto As String

    ''' <summary>
    ''' Adds the vendor-bill link icon to each grid row. Row N of f_DT must line up with item N of
    ''' grdReviewer, because both are read by the same index. A row gets a double-click link only
    ''' when it has a VendorBillID and its IsSystem value is not "-1". Every other row has its icon
    ''' hidden.
    ''' </summary>
    Public Sub fp_Bind_VendorBillImage()
        Dim dgItem As DataGridItem = Nothing
        Dim ctr1 As Integer
        Dim imgVendorBill As Image
        Dim fromText As String = ""
        Dim i As Integer = 0
        ' Walks the table rows by index from 0. The grid may hold fewer items than the table has
        ' rows, so the check below ends the walk early.
        For ctr1 = i To f_DT.Rows.Count - 1
            ' Stops before indexing past the grid. With 12 table rows and 10 grid items, the loop
            ' exits when ctr1 reaches 10, so Items(10) is never read.
            If grdReviewer.Items.Count = ctr1 Then
                Exit For
            End If
            imgVendorBill = grdReviewer.Items(ctr1).FindControl("imgVendorBill")

            ' Uses And, not AndAlso, so both tests always run. A DBNull IsSystem becomes ""
            ' through ToString and passes the "-1" test. That happens when the left join to
            ' VendorBill matches nothing.
            If Not (IsDBNull(f_DT.Rows(ctr1).Item("VendorBillID"))) And (f_DT.Rows(ctr1).Item("IsSystem").ToString <> "-1") Then
                If imgVendorBill IsNot Nothing Then
                    imgVendorBill.ImageUrl = "~/Theme/CustomImages/vendorlink_14x14.png"
                    imgVendorBill.ToolTip = "Double click to open the " & Session("gs_VendorCusLabels_0") & " Bill"
                    ' The popup URL carries the bill ID from the table row and the trimmed text of
                    ' grid cell 3 as teVendorID. The script ends with "return false" so the
                    ' double-click has no further default effect.
                    imgVendorBill.Attributes.Add("ondblclick", "javascript:var Nwnd= window.open('../VendorBills/frmVendorBills.aspx?VendorBillIDFrmOtherScreen=" & f_DT.Rows(ctr1).Item("VendorBillID").ToString & "&teVendorID=" & grdReviewer.Items(ctr1).Cells(3).Text.Trim & "&VBcaldFrm=TEEL','','status=0,top=200,left=300,toolbar=0,height=630,scrollbars=1,resizable=1, width=930');Nwnd.focus(); return false;")
                    imgVendorBill.Attributes.Add("onmouseover", "this.style.cursor='hand'")
                End If
            Else
                If imgVendorBill IsNot Nothing Then
                    ' Hides the icon through a second FindControl lookup, which returns the same
                    ' control already held in imgVendorBill.
                    CType(grdReviewer.Items(ctr1).FindControl("imgVendorBill"), Image).Visible = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the type icon and the ItemID column tooltip for each grid row, using the same table-row
    ''' to grid-item index pairing as fp_Bind_VendorBillImage. It also decides whether the cost-rate
    ''' and bill-rate boxes are blanked, disabled or left editable. txtCRate and txtBRate are used
    ''' without a null check, so every grid item must contain both controls.
    ''' </summary>
    Public Sub fp_BindTypeImages()
        Dim dgItem As DataGridItem = Nothing
        Dim ctr1 As Integer
        Dim imgType As Image
        Dim fromText As String = ""
        Dim i As Integer = 0

        Dim txtCRate, txtBRate As TextBox

        For ctr1 = i To f_DT.Rows.Count - 1
            If grdReviewer.Items.Count = ctr1 Then
                Exit For
            End If
            imgType = grdReviewer.Items(ctr1).FindControl("imgType")
            txtCRate = grdReviewer.Items(ctr1).FindControl("txtCRate")
            txtBRate = grdReviewer.Items(ctr1).FindControl("txtBRate")

            ' Only the exact value "Time" takes the time branch. Any other Type value is treated
            ' as an expense.
            Select Case (f_DT.Rows(ctr1).Item("Type") & "")
                Case "Time"
                    If imgType IsNot Nothing Then
                        imgType.ImageUrl = "~/Theme/CustomImages/time16x16.png"
                        imgType.ToolTip = "Time"
                        ' Appending "" turns a missing session label into an empty string, so the
                        ' tooltip then falls back to "Activity".
                        If (Session("Activity_CustomLabel") & "") <> "" Then
                            ' Finds the ItemID column by its bound field name rather than a fixed
                            ' index, so reordering the grid columns does not move the tooltip.
                            grdReviewer.Items(ctr1).Cells(mdlWebUI.GetDataGridBoundColumnIndexByName(grdReviewer, "ItemID")).ToolTip = (Session("Activity_CustomLabel") & "")
                        Else
                            grdReviewer.Items(ctr1).Cells(mdlWebUI.GetDataGridBoundColumnIndexByName(grdReviewer, "ItemID")).ToolTip = "Activity"
                        End If
                    End If
                    ' The first matching condition in this chain wins, so order matters. Example:
                    ' updates are allowed, rates are shown, cost is not hidden and cell 10 is
                    ' empty. The chain then reaches the DCAA/self-editing test, and the boxes are
                    ' enabled only if that test fails. When updates are not allowed, both boxes
                    ' are always disabled and are blanked only if rates are not shown.
                    If Me.ViewState("giAllowUpdateRates") = False Then
                        If Session("gi_TEShowBill_CostRates") = False Then
                            txtCRate.Text = ""
                            txtBRate.Text = ""
                        End If
                        txtCRate.Enabled = False
                        txtBRate.Enabled = False
                        'Support Item No.## 19_1_9 Improve the coding efficiency
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                        txtBRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    ElseIf Session("gi_TEShowBill_CostRates") = False Then
                        txtCRate.Text = ""
                        txtBRate.Text = ""
                        txtCRate.Enabled = False
                        txtBRate.Enabled = False
                        'Support Item No.## 19_1_9 Improve the coding efficiency
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                        txtBRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    ElseIf Me.ViewState("gi_TEHideCostRates") = True Then
                        txtCRate.Text = ""
                        txtCRate.Enabled = False
                        'Support Item No.## 19_1_10 The cost rate should be hidden automatically when creating the time entry from not approved timesheet
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")

                    ElseIf ((Session("gi_TEAllowBilledEdit") = True) And ((grdReviewer.Items(ctr1).Cells(10).Text.Replace("&nbsp;", "").Trim) <> "")) Then
                        txtBRate.Enabled = False
                        'Support Item No.## 19_1_10 The cost rate should be hidden automatically when creating the time entry from not approved timesheet
                        txtBRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    ElseIf ((Session("gi_TEAllowBilledEdit") = False) And ((grdReviewer.Items(ctr1).Cells(10).Text.Replace("&nbsp;", "").Trim) <> "")) Then
                        txtCRate.Enabled = False
                        txtBRate.Enabled = False
                        'Support Item No.## 19_1_10 The cost rate should be hidden automatically when creating the time entry from not approved timesheet
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                        txtBRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    ElseIf ((Me.ViewState("DCAA_Compliant") = True) AndAlso (Session("gs_userID").ToString.Trim <> (grdReviewer.Items(ctr1).Cells(2).Text & ""))) Or ((Session("giTE_SelfEditingOnly") = True) AndAlso ((Session("gs_userID").ToString.Trim <> (grdReviewer.Items(ctr1).Cells(2).Text & "")))) Then
                        txtCRate.Enabled = False
                        txtBRate.Enabled = False
                        'Support Item No.## 19_1_10 The cost rate should be hidden automatically when creating the time entry from not approved timesheet
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                        txtBRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    Else
                        ' Reached only when no restriction above matched, so both rates become
                        ' editable.
                        txtCRate.Enabled = True
                        txtBRate.Enabled = True
                    End If
                ' Expense rows never allow rate editing. The two view-state flags only decide
                ' whether the cost box and the bill box are also blanked.
                Case Else
                    If imgType IsNot Nothing Then
                        imgType.ImageUrl = "~/Theme/CustomImages/expenselog16x16.png"
                        imgType.ToolTip = "Expense"
                    End If
                    If (Session("EC_CustomLabel") & "") <> "" Then
                        grdReviewer.Items(ctr1).Cells(mdlWebUI.GetDataGridBoundColumnIndexByName(grdReviewer, "ItemID")).ToolTip = (Session("EC_CustomLabel") & "")
                    Else
                        grdReviewer.Items(ctr1).Cells(mdlWebUI.GetDataGridBoundColumnIndexByName(grdReviewer, "ItemID")).ToolTip = "Expense"
                    End If
                    txtBRate.Enabled = False
                    txtCRate.Enabled = False
                    If Me.ViewState("gi_ELShowCost") = False Then
                        txtCRate.Text = ""
                        'Support Item No.## 19_1_10 The cost rate should be hidden automatically when creating the time entry from not approved timesheet
                        txtCRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    End If
                    If Me.ViewState("gi_ELShowChargeAmount") = False Then
                        txtBRate.Text = ""
                        'Support Item No.## 19_1_10 The cost rate should be hidden automatically when creating the time entry from not approved timesheet
                        txtBRate.Style.Add(HtmlTextWriterStyle.Display, "inline !important")
                    End If
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Builds the SQL for time entries in the reviewer grid. It joins TimeEntry to
    ''' TransactionTable, Project, VendorBill and ClassList, then builds the WHERE clause from the
    ''' date range, the filter checkboxes, the user-visibility settings and the View By choice. It
    ''' saves that WHERE clause to the session and then adds any posted search condition. When
    ''' pGetSearchQuery is True, the text opens with "SELECT * FROM (" and the closing parenthesis
    ''' and alias are not added here, so the caller must append them.
    ''' </summary>
    Private Function ff_getTEQuery(Optional ByVal pGetSearchQuery As Boolean = False) As String
        Dim fs_SQL As String = ""
        Dim fs_SQLWhere As String = String.Empty
        Try
            If pGetSearchQuery = True Then
                fs_SQL = " SELECT * FROM ( "
            End If
            fs_SQL &= "  SELECT 'Time' as TYPE," & _
            "TimeEntry.TEID as ID, TimeEntry.EmployeeID as EmployeeID, " & _
            " TimeEntry.ProjectID as ProjectID,TimeEntry.ProjectName as ProjectName,TimeEntry.ActivityID as ItemID, ClassList.ClassName as ClassName, TimeEntry.TEHours as Units, TimeEntry.TEDescription as Description, " & _
            " TimeEntry.TEDate as dDate, TimeEntry.TEBill as Billed, " & _
            " TimeEntry.TECostRate as CRate, TimeEntry.TEBillRate as BRate, TimeEntry.ApprovalStatus  as ApprovalStatus, TimeEntry.ApprovedBy as ApprovedBy," & _
            " TimeEntry.TEPosted as Approved, " & _
            " TransactionTable.TransactionInvNum as InvNum, TimeEntry.TEBillStatus as BillStatus, TEMemoExists as MemoExists, ShowMemoOnInvoice, ShowMemoOnJournal,TimeEntry.VendorBillID as VendorBillID,TimeEntry.CreatedOn,TEMemo AS Memo22,  " & _
            " TimeEntry.Other1, TimeEntry.Other2, TimeEntry.Other3,TimeEntry.Other4, TimeEntry.Other5," & _
            " TimeEntry.Other6, WUD*100-100 as MU, "
            ' Commas in the session number format become dots before the format is used as the
            ' FORMAT pattern in the non-SQL-Server expressions below.
            Dim numberFrmtProvider As String = CStr(Session("NumberFormat")).Replace(",", ".")
            ' Only a provider of "SQL" (any case) gets the SQL Server ROUND/CAST syntax. Every
            ' other provider gets the CDbl(FORMAT()) syntax with # date delimiters.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' ChgAmount is rate*hours*WUD plus the sum of the three tax percentages applied to
                ' that amount. Example: rate 100, hours 2, WUD 1.1 and taxes 5/0/0 give 220 + 11 =
                ' 231. TEELAmount uses the same formula without WUD, giving 200 + 10 = 210. Both
                ' are cast to DECIMAL(14,4) and then rounded to the session's decimal places.
                fs_SQL &= " ROUND(CAST(((TEBillRate*TEHours*WUD )+"
                fs_SQL &= "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                fs_SQL += "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS ChgAmount "
                fs_SQL &= " ,ROUND(CAST(((TEBillRate*TEHours )+"
                fs_SQL &= "(TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                fs_SQL += "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS TEELAmount "
            Else
                fs_SQL &= " CDbl(FORMAT(((TEBillRate*TEHours*WUD )+"
                fs_SQL &= "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                fs_SQL &= "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))),'" & numberFrmtProvider & "')) AS ChgAmount "
                fs_SQL &= ", CDbl(FORMAT(((TEBillRate*TEHours )+"
                fs_SQL &= "(TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                fs_SQL &= "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))),'" & numberFrmtProvider & "')) AS TEELAmount "
            End If
            fs_SQL &= " , TimeEntry.TEXtraWork as Xtra, TimeEntry.TEOT as OT, TimeEntry.TECompTime as CT, "
            fs_SQL &= "TimeEntry.TEFlag1 as Flag1, TimeEntry.TEFlag2 as Flag2, TimeEntry.TEFlag3 as Flag3, "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Cost amount multiplies the cost rate by aHours, not by TEHours as the charge
                ' amounts do.
                fs_SQL += "ROUND(CAST(TimeEntry.TECostRate*TimeEntry.aHours AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as CAmount,"
            Else
                fs_SQL &= "CDbl(FORMAT(TimeEntry.TECostRate*TimeEntry.aHours,'" & numberFrmtProvider & "')) as CAmount,"
            End If

            fs_SQL &= " TimeEntry.HasLinkedFiles "
            fs_SQL &= " ,TimeEntry.Classification "
            fs_SQL &= ", TimeEntry.aHours AS AHours,VendorBill.IsSystem as IsSystem "
            ' The inner join to Project drops any entry whose project row is missing. The left
            ' joins keep entries with no transaction, vendor bill or class, and those entries get
            ' null InvNum, IsSystem or ClassName.
            fs_SQL &= " FROM ((TimeEntry  LEFT JOIN TransactionTable ON TimeEntry.TransactionID =  TransactionTable.TransactionID) INNER JOIN Project ON Project.ProjectID=TimeEntry.ProjectID) LEFT JOIN VendorBill ON VendorBill.VendorBillID=TimeEntry.VendorBillID "
            fs_SQL &= " LEFT JOIN ClassList On TimeEntry.ClassID = ClassList.ClassID "
            ' BETWEEN includes both end dates. CDate throws on text it cannot parse, and the Catch
            ' below rethrows that error to the caller.
            fs_SQLWhere = " WHERE (TimeEntry.TEDate between "
            fs_tempdatefrom = txtDateFrom.Text
            fs_tempdateto = txtDateTo.Text
            If UCase(Session("gs_DataProvider")) <> "SQL" Then
                fs_SQLWhere &= "#" & MakeUSDATE(CDate(fs_tempdatefrom), False) & "# AND #" & MakeUSDATE(CDate(fs_tempdateto), False) & "#)"
            Else
                fs_SQLWhere &= "'" & MakeUSDATE(CDate(fs_tempdatefrom), False) & "' AND '" & MakeUSDATE(CDate(fs_tempdateto), False) & "')"
            End If
            ' Each checked filter adds its own AND, with no check against its opposite. Checking
            ' both Billed Only and UnBilled Only requires TEBillStatus to be 'P' and also null or
            ' not 'P', so no rows are returned.
            If chkBilledOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.TEBillStatus = 'P') "
            End If
            If chkUnBilledOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.TEBillStatus IS NULL OR TimeEntry.TEBillStatus <> 'P') "
            End If
            If chkApprovedOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.TEPosted = -1) "
            End If
            If chkUnApprovedOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.TEPosted <> -1) "
            End If
            If chkSubmittedOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.ApprovalStatus = 1 ) "
            End If
            If chkUnSubmittedOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND ((TimeEntry.ApprovalStatus IS NULL) OR (TimeEntry.ApprovalStatus = 0)) "
            End If
            If chkRejectedOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.ApprovalStatus = 4) "
            End If
            If Chck_ShowVendorBills.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.VendorBillID is not null) "
            End If
            If Chck_ShowBillableOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.TEBill=-1) "
            End If
            If Chck_ShowNonBillableOnly.Checked = True Then
                fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.TEBill=0) "
            End If
            ' With this setting off, users see only their own entries. If employee-manager access
            ' is on, they also see entries of employees whose EmpManager is the current user.
            If Session("giTERUDNUrTEs") = False Then
                If Session("gi_TEAllow_RUD_EmpMNGR") = True Then
                    fs_SQLWhere = fs_SQLWhere & " AND ((TimeEntry.EmployeeID = '" & Session("gs_UserID").ToString.Replace("'", "''") & "') OR (TimeEntry.EmployeeID IN (SELECT EmployeeID FROM Employee WHERE EmpManager='" & Session("gs_UserID").ToString.Replace("'", "''") & "'))) "
                Else
                    fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.EmployeeID = '" & Session("gs_UserID").ToString.Replace("'", "''") & "') "
                End If
            End If
            ' The project and client choices compare against labels built from session custom
            ' labels plus "s" or " Groups", and each restricts ProjectID to the ff_GetEmpQuery
            ' subquery. If Class is chosen but either range combo is empty, none of the Class
            ' conditions hold, and the chain falls to the EmployeeID branch.
            If (cmbViewBy.Text = (Session("gs_Project_CusLabels_0") & "s")) Or (cmbViewBy.Text = Session("gs_Project_CusLabels_0") & " Groups") Then
                fs_SQLWhere = fs_SQLWhere & " AND TimeEntry.ProjectID IN (" & ff_GetEmpQuery() & ") "
            ElseIf cmbViewBy.Text = (Session("Client_CustomLabel") & "s") Then
                fs_SQLWhere = fs_SQLWhere & " AND TimeEntry.ProjectID IN (" & ff_GetEmpQuery() & ") "
            ElseIf cmbViewBy.Text = (Session("Client_CustomLabel") & " Groups") Then
                fs_SQLWhere = fs_SQLWhere & " AND TimeEntry.ProjectID IN (" & ff_GetEmpQuery() & ") "
            ElseIf (cmbViewBy.SelectedItem.Text & "") = "Class" AndAlso Not String.IsNullOrEmpty(cmbFrom.SelectedItem.Text) AndAlso Not String.IsNullOrEmpty(cmbTo.SelectedItem.Text) Then
                If cmbFrom.SelectedItem.Text = "All Classes" OrElse cmbTo.SelectedItem.Text = "All Classes" Then
                    ' "All Classes" at either end of the range means any active class with a name.
                    ' A null ClassName from the left join also fails the <> '' test, so unclassed
                    ' entries are excluded.
                    fs_SQLWhere = fs_SQLWhere & " AND (ClassList.ClassName <> '' AND ClassList.Inactive = 0 ) "
                Else
                    fs_SQLWhere = fs_SQLWhere & " AND (ClassList.ClassName BETWEEN '" & cmbFrom.SelectedItem.Text.Replace("'", "''") & "' AND '" & cmbTo.SelectedItem.Text.Replace("'", "''") & "') "
                End If
            ElseIf cmbViewBy.Text <> "Approved By" Then
                fs_SQLWhere = fs_SQLWhere & " AND TimeEntry.EmployeeID IN (" & ff_GetEmpQuery() & ") "
            Else ' Approver
                fs_SQLWhere = fs_SQLWhere & " AND TimeEntry.ApprovalStatus=2 "
                ' The approver range is applied only when both boxes are filled. Otherwise every
                ' entry with ApprovalStatus 2 is kept.
                If (txtFrom.Text <> "") And (txtTo.Text <> "") Then
                    fs_SQLWhere = fs_SQLWhere & " AND (TimeEntry.ApprovedBy Between '" & txtFrom.Text.Replace("'", "''") & "' and  '" & txtTo.Text.Replace("'", "''") & "')"
                End If
            End If
            ' Adds a further limit to the user's own entries or entries on projects whose
            ' Project.EmployeeID is the user. This is ANDed with all the filters above.
            If Me.ViewState("giViewTEndExpForProjsImanage") = True Then
                fs_SQLWhere = fs_SQLWhere & " AND ( TimeEntry.EmployeeID='" & Session("gs_UserID").ToString.Replace("'", "''") & "'  OR (TimeEntry.ProjectID IN (SELECT ProjectID FROM Project WHERE EmployeeID='" & Session("gs_UserID").ToString.Replace("'", "''") & "'))) "
            End If
            ' Stored before the posted search condition is added, so any reader of TERevSqlWhere
            ' gets only the screen filters.
            Session("TERevSqlWhere") = fs_SQLWhere

            ' The search condition arrives as the posted event argument. A missing form field
            ' becomes an empty string, which means no search.
            Dim SearchWhereClause As String = IIf(Request.Form(postEventArgumentID) Is Nothing, String.Empty, Request.Form(postEventArgumentID))
            If SearchWhereClause <> String.Empty Then
                ' An argument such as "UID:123" selects the single entry whose TEID is '123'. Only
                ' the text between the first and any second "UID:" is used.
                If SearchWhereClause.Contains("UID:") Then
                    fs_SQLWhere &= " AND TEID = '" & SearchWhereClause.Split(New String() {"UID:"}, StringSplitOptions.None)(1).Replace("'", "''") & "'"
                Else
                    ' Any other argument is passed to WSSearch for the TimeEntry module, which
                    ' returns the WHERE clause with the search condition added.
                    Dim objbase As New clsSearch.WSSearch(clsSearch.enModule.TimeEntry)
                    fs_SQLWhere = objbase.AddWhereClause(fs_SQLWhere, SearchWhereClause, True)
                End If
            End If
            fs_SQL &= fs_SQLWhere
            Return fs_SQL
        Catch ex As Exception
            ' Rethrows unchanged, so bad dates and other failures reach the caller with their
            ' original stack.
            Throw
        End Try
    End Function


End Class
