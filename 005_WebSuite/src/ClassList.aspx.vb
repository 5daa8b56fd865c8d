Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Text
Partial Public Class ClassList
    Inherits System.Web.UI.Page
    Private fs_MaxRecords As Integer
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A session whose stored ID differs from the current session ID counts as expired;
        ' Response.End stops the request here, so no later code on the page runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' `Or` evaluates both sides, so the module-level setting lookup runs even when the session
        ' flag is already False.
        If Session("MainSecurity_Class") = False Or gf_GetSingleSecuritySetting(SecurityModuleID.Classes, 0) = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Read on every request, postbacks included, because each grid handler ends in
        ' FillClassListGrid, which passes this limit to gf_GetDataTable.
        Me.fs_MaxRecords = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MAX_RECORDS", CStr(Session("MaximumRecords")), False, "", False))

        ' GetClassSecurity must run before FillClassListGrid, because binding raises
        ' ItemDataBound, which reads Session("AllowDelete_Class"); on postbacks those session
        ' flags are reused as they stand.
        If Not Page.IsPostBack Then
            Call GetClassSecurity()
            SetVisibilityCloseButton()
            FillClassListGrid()
        End If
    End Sub
    Private Sub SetVisibilityCloseButton()
        ' The close link is shown only when the query string has FromProject=true. hdnFromProject
        ' records that choice so that save, update and delete can later set
        ' Session("RefillClass").
        If Request.QueryString("FromProject") IsNot Nothing AndAlso Request.QueryString("FromProject").ToString = "true" Then
            hdnFromProject.Value = "True"
            Me.gridClassList.Width = 600
            Me.lnkCloseClassList.Style.Add("visibility", "visible")
            Me.lnkCloseClassList.Style.Add("display", "block")
        Else
            hdnFromProject.Value = "False"
            Me.lnkCloseClassList.Style.Add("visibility", "hidden")
            Me.lnkCloseClassList.Style.Add("display", "none")
        End If
    End Sub
    ''' <summary>
    ''' The default sort ends in a semicolon, while sorts from gridClassList_SortCommand do not.
    ''' Either way the text is appended directly after the SELECT.
    ''' </summary>
    Private Sub FillClassListGrid(Optional ByVal sortfield As String = "ORDER BY ClassName;", Optional ByVal pageIndex As Integer = 0)
        Try
            Dim strSQLString As String
            Dim dtClassList As DataTable
            strSQLString = "SELECT * FROM ClassList " & sortfield
            ' The current page index, the constant 15 and fs_MaxRecords are passed through to
            ' gf_GetDataTable unchanged.
            dtClassList = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), strSQLString, CShort(pageIndex), 15, Me.fs_MaxRecords, True)

            ' When no table comes back, the grid keeps whatever it was bound to before.
            If dtClassList IsNot Nothing Then
                Me.gridClassList.DataSource = dtClassList
                Me.gridClassList.DataBind()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("Unable to load the class list.", "", False, "", Me.Page.Title)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Leaving edit mode brings back the footer, which holds the new-row inputs that fp_saveClass
    ''' reads.
    ''' </summary>
    Private Sub gridClassList_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridClassList.CancelCommand
        SetVisibilityCloseButton()
        Me.gridClassList.EditItemIndex = -1
        Me.gridClassList.ShowFooter = True
        FillClassListGrid()
    End Sub
    Private Sub gridClassList_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridClassList.DeleteCommand
        Dim parsedClassID As Guid
        ' When the row's ID label is not a valid GUID, the handler ends without touching the
        ' session or the database.
        If Not Guid.TryParse(CType(CType(e.Item.FindControl("lblClassID"), Label).Text.Trim, String), parsedClassID) Then
            Exit Sub
        End If
        ' fp_deleteClass takes no arguments and reads the ID and name from these session keys, so
        ' they must be set before it is called.
        Session("ClassID") = parsedClassID.ToString
        If e.Item.FindControl("lblClassName") IsNot Nothing Then
            Session("ClassName") = CType(CType(e.Item.FindControl("lblClassName"), Label).Text.Trim, String)
        End If
        ' Rows still referenced elsewhere are not deleted; the user is told to mark them inactive
        ' instead.
        If gf_ClassIDInUse(CStr(Session("ClassID"))) Then
            Alert.Show("Class cannot be deleted because it is used by other transactions. You can however make it inactive.", "", False, "", Me.Page.Title)
        Else
            Call fp_deleteClass()
        End If
    End Sub
    Private Sub gridClassList_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridClassList.EditCommand
        SetVisibilityCloseButton()
        ' The footer is hidden while a row is in edit mode, so the insert row and the edit row are
        ' never shown together.
        Me.gridClassList.ShowFooter = False
        Me.gridClassList.EditItemIndex = e.Item.ItemIndex
        Dim iitem As Integer
        iitem = Me.gridClassList.EditItemIndex + 2
        FillClassListGrid()
    End Sub
    Private Sub gridClassList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridClassList.ItemCommand
        ' Only INSERT is handled here; Edit, Update, Delete and Cancel commands reach their own
        ' handlers above.
        Select Case e.CommandName.ToUpper
            Case "INSERT"
                Call fp_saveClass(source, e)
        End Select
    End Sub
    Private Sub gridClassList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridClassList.ItemDataBound
        Try
            ' Only data rows are processed; header, footer and pager rows have no delete button.
            If e.Item.ItemType = ListItemType.Item Or _
                 e.Item.ItemType = ListItemType.EditItem Or _
                 e.Item.ItemType = ListItemType.AlternatingItem Then
                If (Session("AllowDelete_Class") = False) Then
                Else
                    ' The browser confirmation runs first, and returning false from it stops the
                    ' postback that would raise DeleteCommand.
                    CType(e.Item.FindControl("imgClassDeleteButton"), LinkButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this Class?');")
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub gridClassList_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridClassList.SortCommand
        ' A single toggle is shared by all columns. Because it starts at ASC and is flipped before
        ' use, the first click on ClassName gives "ORDER BY ClassName DESC", and the next click on
        ' any column gives ASC.
        If Me.ViewState("LastSort") Is Nothing Then
            Me.ViewState("LastSort") = "ASC"
        End If

        If Me.ViewState("LastSort") = "ASC" Then
            Me.ViewState("LastSort") = "DESC"
        Else
            Me.ViewState("LastSort") = "ASC"
        End If

        ' e.SortExpression comes from the grid column definition and is placed into the ORDER BY
        ' clause as it is.
        Dim sortstring As String = "ORDER BY " & e.SortExpression & " " & Me.ViewState("LastSort")
        FillClassListGrid(sortstring)
    End Sub
    Private Sub gridClassList_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridClassList.UpdateCommand
        Call fp_updateClass(source, e)
    End Sub
    Private Sub lnkCloseClassList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCloseClassList.Click
        ' The script closes the popup and resubmits the opener's first form so the parent page
        ' reloads. If the opener cannot be reached, the catch branch just closes the window.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ClassList), "ClassListClose", "<script language=Javascript> try{  window.close(); parent.window.opener.document.forms[0].submit(); }catch(e){window.close();};</script>")
    End Sub
    Private Sub fp_saveClass(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Try
            Call SetVisibilityCloseButton()
            Dim strSQLString As New StringBuilder
            Dim strClassID As String = String.Empty
            Dim strClassName As String = CType(e.Item.FindControl("txtNewClassName"), TextBox).Text
            ' CShort of a Boolean gives -1 for checked and 0 for unchecked, and that number is
            ' what the InActive column receives.
            Dim nInActive As Int16 = CShort(CType(e.Item.FindControl("chkNewInActive"), CheckBox).Checked)

            If strClassName.Trim = "" Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ClassList), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','Please enter all the required fields.') ; </script>")
                Exit Sub
            End If

            ' A new GUID is generated here for each insert.
            strClassID = System.Guid.NewGuid.ToString

            strSQLString.Append("INSERT INTO ClassList(ClassID, ClassName, InActive, LastUpdated) VALUES(")
            ' The two provider branches differ only in literal syntax: the SQL provider gets a
            ' quoted braced string and a quoted date, while the others get the {guid {...}} form
            ' and a #-delimited date.
            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                strSQLString.Append(" '" + "{" + strClassID + "}" + "',")
            Else
                strSQLString.Append(" {guid {" + strClassID + "}},")
            End If
            ' Single quotes are doubled so that a name such as O'Neil stays inside the string
            ' literal.
            strSQLString.Append("'" & strClassName.Replace("'", "''") & "',")
            strSQLString.Append(nInActive & ",")

            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                ' The timestamp is the current local time converted to UTC, then formatted by
                ' MakeUSDATE.
                strSQLString.Append("'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "')")
            Else
                strSQLString.Append("#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#)")
            End If

            ' RefillClass is set only when the page was opened from a project, as recorded in
            ' hdnFromProject by SetVisibilityCloseButton.
            If Me.hdnFromProject.Value = "True" Then
                Session("RefillClass") = True
            End If
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQLString.ToString)
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ClassList), "Alert Message", "<script language=Javascript> window.status='Data Updated Successfully.' ; </script>")
            WriteToEventLogFile(Session("gs_UserID").ToString, "Class", "New", strClassName)
            ' After a save, the grid leaves edit mode, shows the footer again and rebinds with the
            ' default sort from page 0.
            Me.gridClassList.EditItemIndex = -1
            Me.gridClassList.ShowFooter = True
            FillClassListGrid()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("Unable to save the class.", "", False, "", Me.Page.Title)
        End Try
    End Sub
    Private Sub fp_updateClass(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Try
            Call SetVisibilityCloseButton()
            Dim strSQLString As New StringBuilder
            Dim strClassID As String = CType(e.Item.FindControl("lblClassID"), Label).Text.Trim
            Dim parsedClassID As Guid
            If Not Guid.TryParse(strClassID, parsedClassID) Then
                Exit Sub
            End If
            ' Round-tripping through Guid makes the ID used in the WHERE clause a canonical GUID
            ' string, whatever spacing or braces the label held.
            strClassID = parsedClassID.ToString
            Dim strClassName As String = CType(e.Item.FindControl("txtEditClassName"), TextBox).Text
            Dim nInActive As Int16 = CShort(CType(e.Item.FindControl("chkEditInActive"), CheckBox).Checked)

            If strClassName.Trim = "" Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ClassList), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Me.Page.Title & "','Please enter all the required fields.') ; </script>")
                Exit Sub
            End If

            strSQLString.Append("UPDATE ClassList SET ")

            strSQLString.Append("ClassName='" & strClassName.Replace("'", "''") & "',")
            strSQLString.Append("InActive=" & nInActive & ",")

            If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                strSQLString.Append("LastUpdated='" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'")
                ' The row is matched by ClassID using the same per-provider GUID literal forms as
                ' the insert.
                strSQLString.Append(" WHERE (ClassID = '" + "{" + strClassID.Trim + "}')")
            Else
                strSQLString.Append("LastUpdated=#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#")
                strSQLString.Append(" WHERE (ClassID = {guid {" + strClassID.Trim + "}})")
            End If

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQLString.ToString)
            If Me.hdnFromProject.Value = "True" Then
                Session("RefillClass") = True
            End If
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ClassList), "Alert Message", "<script language=Javascript> window.status='Data Updated Successfully.' ; </script>")
            WriteToEventLogFile(Session("gs_UserID").ToString, "Class", "Modify", strClassName)
            Me.gridClassList.EditItemIndex = -1
            Me.gridClassList.ShowFooter = True
            FillClassListGrid()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("Unable to update the class.", "", False, "", Me.Page.Title)
        End Try

    End Sub
    Private Sub fp_deleteClass()
        Dim strSQLDeleteString As String
        Try
            ' Unlike the other handlers, this one hides the close link outright instead of calling
            ' SetVisibilityCloseButton.
            Me.lnkCloseClassList.Style.Add("visibility", "hidden")
            Me.lnkCloseClassList.Style.Add("display", "none")
            Dim parsedClassID As Guid
            If Not Guid.TryParse(CStr(Session("ClassID")), parsedClassID) Then
                ' Exit Try skips the delete, the log entry and the grid refresh when the session
                ' holds no valid GUID.
                Exit Try
            End If
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    strSQLDeleteString = "DELETE FROM ClassList WHERE ClassID ='{" & parsedClassID.ToString & "}'"
                Case Else
                    strSQLDeleteString = "DELETE FROM ClassList WHERE ClassID ={guid {" & parsedClassID.ToString & "}}"
            End Select
            ' The status message, the log entry and the refresh happen only when at least one row
            ' was removed.
            If gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), strSQLDeleteString) > 0 Then
                If Me.hdnFromProject.Value = "True" Then
                    Session("RefillClass") = True
                End If
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ClassList), "Alert Message", "<script language=Javascript> window.status='Data Deleted Successfully.' ; </script>")
                WriteToEventLogFile(Session("gs_UserID").ToString, "Class", "Delete", CStr(Session("ClassName")))
                Me.gridClassList.EditItemIndex = -1
                Me.gridClassList.ShowFooter = True
                FillClassListGrid()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("Unable to delete the class.", "", False, "", Me.Page.Title)
        End Try
    End Sub
    Private Sub GetClassSecurity()
        ' Perm has five slots, indexes 0 to 4, and each starts at 1, meaning allowed; only slots 0
        ' to 3 are checked below.
        Dim Perm(4) As Byte
        Dim i As Int16
        Dim j As Int16
        Dim Securitysettings As String
        For i = 0 To Perm.Length - 1
            Perm(i) = "1"
        Next
        Session("AllowRead_Class") = True
        Session("AllowUpdate_Class") = True
        Session("AllowDelete_Class") = True
        Session("AllowAdd_Class") = True
        Try
            ' When security is off, or the user is SUPERVISOR, all four flags stay True.
            If (Session("gb_SecurityOn") = True) And Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
                Securitysettings = gf_GetSecuritySettings(74, Session("gs_UserID").ToString, CType(Session("cnGlobal"), OleDbConnection), True, False)
                ' Replace does not overlap matches, so "|||" becomes "|1||" after one pass and
                ' "|1|1|" after two; repeating the call fills runs of empty slots with 1.
                Securitysettings = Securitysettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                If Left(Securitysettings, 1) = "|" Then
                    ' This strips both the first and the last character, for example "|1|0|1|1|"
                    ' becomes "1|0|1|1".
                    Securitysettings = Mid(Securitysettings, 2, Securitysettings.Length - 2)
                End If
                ' Stepping by 2 reads only the characters between the separators, so "1|0|1|1"
                ' gives Perm = 1,0,1,1.
                For i = 0 To Len(Trim(Securitysettings)) - 1 Step 2
                    Try
                        ' Perm(j) is reset to 1 first so that a character CByte cannot convert
                        ' leaves that permission allowed. Once j passes 4, the index error is
                        ' caught and ignored.
                        Perm(j) = "1"
                    Catch
                    End Try
                    Try
                        Perm(j) = CByte(Securitysettings.Substring(i, 1))
                    Catch
                    End Try
                    j += 1

                Next
                ' Only an explicit 0 removes a permission; any other digit leaves it granted.
                If Perm(0) = 0 Then
                    Session("AllowRead_Class") = False
                End If
                If Perm(1) = 0 Then
                    Session("AllowUpdate_Class") = False
                End If
                If Perm(2) = 0 Then
                    Session("AllowDelete_Class") = False
                End If
                If Perm(3) = 0 Then
                    Session("AllowAdd_Class") = False
                End If
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
End Class
