' Handles a pop-up page that creates a budget, either empty or copied from an existing
' non-estimate budget chosen in a drop-down. On first load, the page fills that list and wires
' client-side key filters. Clicking OK runs fp_SaveBudget. It rejects a duplicate ID, inserts the
' Budget row or rows, and copies the source's BudgetActivity and BudgetExpense rows through a data
' adapter. It also looks for a project whose code and phase match the new ID. SQL text is built
' per provider: SQL Server uses + and quoted dates, while Access uses & and #-delimited dates.
Imports System.Data.OleDb
Imports System.Data
Partial Class NewBudget
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

#Region "Page Variables "
    ''' <summary>
    ''' Page-level scratch fields shared by the methods below; f_SQL is overwritten by each query
    ''' builder in turn.
    ''' </summary>
    Dim f_SQL As String
    Dim f_Cmd As OleDbCommand
    Dim f_dt As DataTable
    Dim f_drow As DataRow
    Dim fs_LastUpdated As String = ""

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A session whose stored ID differs from the current session is treated as expired: the
        ' timeout message is written and Response.End stops the rest of the request.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()


        End If

        If Not IsPostBack Then
            ' Fill Combo 
            fp_fillbudgetCombo()

            ' Appending "" turns a missing session value into an empty string, so the labels keep
            ' their defaults unless a custom label is set.
            If Session("Budget_CustomLabel") & "" <> "" Then
                chkBasedOn.Text = "Base " & Session("Budget_CustomLabel") & " on"
                lblTitle.Text = "Create New " & Session("Budget_CustomLabel")
            End If

            lnkNewHelp.Attributes.Add("href", "javascript:DisplayHelp('/new_budget.htm',false)")

            txtNewID.Attributes.Add("onkeypress", "javascript:return AlphaNumericMemoOnly(event)")
            txtNewID.Attributes.Add("onblur", "javascript:CleanString(this)")

            lnkNewCancel.Attributes.Add("onclick", "javascript:window.close()")

            txtNewID.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
            txtNewDesc.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        End If
    End Sub


    Private Sub fp_MacSettings()
        txtNewID.Style.Add("width", "266")
        txtNewDesc.Style.Add("width", "266")
        ddBudgetBased.Style.Add("width", "266")

    End Sub
    Private Sub fp_fillbudgetCombo()
        ' Both branches yield a two-column list, BudgetID plus "ID |. description" as myText; only
        ' the concatenation operator differs between SQL Server and Access.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            f_SQL = "Select BudgetID,  BudgetID + ' |. ' + BudgetGroupDesc as myText  "
        Else
            f_SQL = "SELECT BudgetID, BudgetID & "" |. "" & BudgetGroupDesc  as myText  "
        End If
        f_SQL += " from Budget WHERE IsEstimate = 0"

        ddBudgetBased.DataValueField = "BudgetID"
        ddBudgetBased.DataTextField = "myText"

        f_dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), f_SQL, 1, 10, CInt(Session("MaximumRecords")), True)

        'Add empty item
        f_drow = f_dt.NewRow()
        ' The blank first row gives the drop-down an item whose value is "", which fp_SaveBudget
        ' reads as "no source budget chosen".
        f_drow(0) = ""
        f_dt.Rows.InsertAt(f_drow, 0)

        ddBudgetBased.DataSource = f_dt
        ddBudgetBased.DataBind()
    End Sub
    Private Sub lnkNewOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNewOk.Click
        fp_SaveBudget()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal. For example,
    ''' O'Brien becomes O''Brien.
    ''' </summary>
    Private Function ff_SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Order matters here: the duplicate check, then the Budget insert, then the project lookup,
    ''' then the child-row copy. A failure in the insert exits before any child rows are copied.
    ''' </summary>
    Private Sub fp_SaveBudget()
        Dim dtr As IDataReader = Nothing
        Dim lv_NewId As String
        Dim lv_GetFSDetails As String = String.Empty

        'insert new budget
        If ff_DuplicatebudgetID(txtNewID.Text.Trim) = True Then Exit Sub

        If UCase(Session("gs_DataProvider")) = "SQL" Then 'SQL
            ' fs_LastUpdated holds a ready-made literal used for both LastUpdated and CreatedOn:
            ' '...' for SQL Server, #...# for Access.
            fs_LastUpdated = "'" & MakeUSDATE(Date.UtcNow, True) & "'"
        Else 'Access
            fs_LastUpdated = " #" & MakeUSDATE(Date.UtcNow, True) & "# "
        End If

        ' The copy path runs only when the box is ticked and a real (non-blank) source budget is
        ' selected; otherwise an empty budget is inserted.
        If chkBasedOn.Checked = True And ddBudgetBased.SelectedValue <> "" Then
            'select from Budget
            lv_GetFSDetails = "SELECT EmployeeID,FSID,FSExpID FROM Budget WHERE BudgetID='" & ff_SqlText(ddBudgetBased.SelectedValue) & "' "
            Try
                dtr = gf_ExecuteReader(lv_GetFSDetails, CType(Session("cnGlobal"), OleDbConnection))
                ' One INSERT per source row. If the source budget has no row, no new budget is
                ' inserted, and any error here stops the save.
                While dtr.Read

                    f_SQL = "INSERT INTO Budget(BudgetID,BudgetGroupDesc,Status,EmployeeID,FSID,FSExpID,LastUpdated,CreatedOn, HasLinkedFiles, ApprovalStatus)"
                    f_SQL += " VALUES('" & ff_SqlText(txtNewID.Text.Trim) & "','" & ff_SqlText(txtNewDesc.Text) & "','" & "Active" & "','" & ff_SqlText(dtr.Item("EmployeeID")) & "','" & ff_SqlText(dtr.Item("FSID")) & "','" & ff_SqlText(dtr.Item("FSExpID")) & "'," & fs_LastUpdated & "," & fs_LastUpdated & ","
                    f_SQL += " NULL, NULL );"

                    ' A -1 result from the insert is treated as failure, and the throw sends
                    ' control to the Catch, which shows the error and abandons the save.
                    If gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), f_SQL) = -1 Then Throw New ApplicationException("The budget row was not inserted.")
                End While
            Catch ex As Exception
                Page.ClientScript.RegisterClientScriptBlock(GetType(NewBudget), "Save Error", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','The new " & Session("Budget_CustomLabel") & " could not be created.'); </script>")
                Exit Sub
            Finally
                ' Runs on success, on the Exit Sub in the Catch, and on exceptions alike, so the
                ' reader is closed on every path.
                gp_CloseReader(dtr)
            End Try
        Else
            f_SQL = "INSERT INTO Budget(BudgetID,BudgetGroupDesc,Status,LastUpdated,CreatedOn, HasLinkedFiles, ApprovalStatus)"
            f_SQL += " VALUES('" & ff_SqlText(txtNewID.Text.Trim) & "','" & ff_SqlText(txtNewDesc.Text) & "','" & "Active" & "'," & fs_LastUpdated & "," & fs_LastUpdated & ","
            f_SQL += " NULL, NULL );"

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), f_SQL)
        End If

        ' Returns a ProjectID when the new budget ID equals some project's code-plus-phase. It
        ' returns "" when there is no match.
        lv_NewId = ff_CheckBudgetProjectMatch(txtNewID.Text)

        If lv_NewId <> "" Then
            hdnAssignToProjectID.Value = lv_NewId
        End If

        Try
            Try
                ' Logging failures are swallowed so they cannot block the rest of the save.
                WriteToEventLogFile(Session("gs_UserID").ToString, "Budget", "New", txtNewID.Text.Trim & " ")
            Catch ex As Exception
            End Try

            '------ Insert data from Budget Activity table 
            If chkBasedOn.Checked = True And ddBudgetBased.SelectedValue <> "" Then


                ' Each child table of the source budget is copied by the same routine, which
                ' re-keys the rows to the new ID.
                f_SQL = "SELECT * FROM BudgetActivity" & " WHERE BudgetID ='" & ff_SqlText(ddBudgetBased.SelectedValue) & "'"
                fp_Add_Budget_Services_Expenses(f_SQL)


                f_SQL = "SELECT * FROM BudgetExpense" & " WHERE BudgetID ='" & ff_SqlText(ddBudgetBased.SelectedValue) & "'"
                fp_Add_Budget_Services_Expenses(f_SQL)
            End If

            Session("BudgetMode") = "New Activity"


            ' Re-reads the drop-down after the inserts.
            fp_fillbudgetCombo()

            ' The window closes and refreshes its opener unless a matching project was found and
            ' security setting 1 of the Project module is on. In that case the page stays open
            ' with hdnAssignToProjectID set.
            If lv_NewId = "" OrElse gf_GetSingleSecuritySetting(SecurityModuleID.Project, 1) = False Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(NewBudget), "MyWin", "<script language=Javascript>window.close(); try{window.opener.RefreshOpener()}catch(e){window.close();};</script>")
            End If

            Session("NewBudgetID") = txtNewID.Text.Trim
        Catch ex As Exception
            Page.ClientScript.RegisterClientScriptBlock(GetType(NewBudget), "Save Error", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','The new " & Session("Budget_CustomLabel") & " could not be fully copied.'); </script>")
        Finally
            ' The Finally clears the form whether the copy succeeded or failed, so a retry starts
            ' blank.
            txtNewID.Text = ""
            txtNewDesc.Text = ""
            chkBasedOn.Checked = False
            ddBudgetBased.SelectedValue = ""
        End Try
    End Sub

    ''' <summary>
    ''' Copies every row returned by sSql back into the same table under the new budget ID. The
    ''' command builder supplies the INSERT command for da.Update.
    ''' </summary>
    Sub fp_Add_Budget_Services_Expenses(ByVal sSql As String)
        Dim da As New OleDbDataAdapter(sSql, CType(Session("cnGlobal"), OleDbConnection))
        Dim cmBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(da)
        Dim dt As New DataTable()
        da.Fill(dt)
        Dim i As Integer
        ' c is captured before the loop, so rows appended inside it are not themselves copied
        ' again.
        Dim c As Integer = dt.Rows.Count
        Dim r As DataRow

        If c > 0 Then
            For i = 0 To c - 1 'copy and amend row by row
                r = dt.NewRow
                r.ItemArray = dt.Rows(i).ItemArray
                ' Column 0 is overwritten with a fresh Guid so each copy gets its own key;
                ' BudgetID and LastUpdated are then replaced.
                r(0) = Guid.NewGuid()
                r("BudgetID") = txtNewID.Text
                r("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())

                dt.Rows.Add(r)
            Next i
            ' Only the appended rows are in Added state, so Update inserts them and leaves the
            ' fetched originals untouched.
            da.Update(dt)  'save changes
        End If
        dt = Nothing
    End Sub



    Function ff_DuplicatebudgetID(ByVal lv_NewId As String) As Boolean

        f_SQL = "SELECT COUNT(*) FROM Budget" & " WHERE BudgetID ='" & ff_SqlText(lv_NewId) & "'"
        ' A count above zero means the ID already exists. The alert is registered and True is
        ' returned, which makes fp_SaveBudget exit before inserting.
        Dim i As Integer = CInt(gf_ExecuteQueryScalar(f_SQL, CType(Session("cnGlobal"), OleDbConnection), "Double"))

        If i > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(NewBudget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & "','You have entered a duplicate  " & Session("Budget_CustomLabel") & " ID.  " & Session("Budget_CustomLabel") & " ID must be a unique value.'); </script>")
            Return True
        Else
            Return False
        End If

    End Function
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Copies the session's BudgetMode into ViewState on every request, so a save's "New
        ' Activity" value reaches the rendered page.
        ViewState("BudgetMode") = Session("BudgetMode")

    End Sub

    Protected Function ff_CheckBudgetProjectMatch(ByVal budgetID As String) As String
        Dim lv_project As String = String.Empty
        Dim lv_dt As DataTable
        Dim lv_sql As String
        Try
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Colons at either end of the budget ID are trimmed first, so ":P100:A:" is
                ' compared as "P100:A". ISNULL lets a project with no phase match on its code
                ' alone.
                lv_sql = "select * FROM (select ProjectCode +  ISNULL(':' + ProjectPhase,'') as aProjectID,ProjectID from Project ) AS Q Where Q.aProjectID = '" & ff_SqlText(Convert.ToString(budgetID).Trim(":"c)) & "'"
            Else
                ' In Access, ':' + Null gives Null and & treats Null as empty. A project with no
                ' phase therefore matches on its bare code, as in the SQL Server branch.
                lv_sql = "select * FROM (select ProjectCode & (':' + ProjectPhase) as aProjectID,ProjectID from Project ) AS Q Where Q.aProjectID = '" & ff_SqlText(Convert.ToString(budgetID).Trim(":"c)) & "'"
            End If
            lv_dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lv_sql, True)

            If lv_dt.Rows.Count > 0 Then
                lv_project = lv_dt.Rows(0).Item("ProjectID")
            End If
        Catch ex As Exception
        End Try
        ' Any error in the lookup is swallowed, and the empty result then means "no matching
        ' project".
        Return lv_project
    End Function

End Class
