#Region "Imports"

Imports System
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb

#End Region

''' <summary>
''' Popup page that either takes an uploaded file or records a web link, depending on the AddLink
''' request value. The Type, ID and Source values, re-read from the request on every load, decide
''' which folder a file goes to, which extension it must have and which table row describes it. When
''' it finishes, the page closes itself and asks its opener window to refresh or take the saved
''' path.
''' </summary>
Public Class FileAttach_UploadFile
    Inherits System.Web.UI.Page

#Region "Page.Load, page_prerender, page_unload"

    ''' <summary>
    ''' Runs on every request, postbacks included, so the panel choice and the ViewState values
    ''' below are rebuilt from the current request each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without the attachment permission flag the page writes only the permission message, and
        ' Response.End stops the request so no panel or handler runs.
        If Session("MainSecurity_FileAttach") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        'check for addLink functionality
        Session("AddLinkMode") = False
        pnlAddLink.Style.Add("display", "none")
        pnlAttachFile.Style.Add("display", "block")
        If Not Request("AddLink") Is Nothing Then
            If Not Request("AddLink") = "" Then
                ' The match ignores case, so "true" or "True" both turn on link mode; any other
                ' value, or no value at all, keeps file mode.
                If Request("AddLink").ToUpper = "TRUE" Then
                    Session("AddLinkMode") = True
                End If
            End If
        End If

        If Session("AddLinkMode") = True Then
            pnlAddLink.Style.Add("display", "block")
            pnlAttachFile.Style.Add("display", "none")
        Else
            pnlAddLink.Style.Add("display", "none")
            pnlAttachFile.Style.Add("display", "block")
        End If

        ' Request looks up QueryString, Form, Cookies and ServerVariables in turn; a missing key
        ' stores Nothing, which the link save later rejects as an empty entry type.
        Me.ViewState("EntryType") = Request("Type")
        Me.ViewState("LinkedRecordID") = Request("ID")
        Me.ViewState("Source") = Request("Source")
        ' The wait label stays hidden on first display and is shown on a file-mode postback; each
        ' exit of the upload routines hides it again.
        If Me.Page.IsPostBack = False Then
            lblWaitStatus.Style.Item("display") = "none"
        Else
            If Session("AddLinkMode") = False Then
                lblWaitStatus.Style.Item("display") = "block"
            End If
        End If
    End Sub

#End Region
#Region "Controls Events"
    Protected Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Closes the popup and asks the opener to post back as cmdRefresh_Click; if there is no
        ' opener or the call fails, the catch just closes the window.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(FileAttach_UploadFile), "MyWin", "<script language=Javascript>window.close(); try{window.opener.__doPostBack('cmdRefresh_Click','');}catch(e){window.close();};</script>")

    End Sub


#End Region

#Region "UploadFile"

    ''' <summary>
    ''' Routes the upload: HOST mode or the Statements source goes to the template routine, which
    ''' itself falls back to the general attachment save when the source is none of its three.
    ''' </summary>
    Protected Sub fp_UploadFile()
        If Session("Mode") = "HOST" Or (Me.ViewState("Source") = "Statements") Then
            fp_UploadCustomReportsAndInvoices()
        Else
            If myFile.PostedFile Is Nothing Then
                Exit Sub
            End If
            fp_SaveUploadedFile()
        End If
    End Sub

    ''' <summary>
    ''' Saves a report, invoice or statement template under a per-database folder, checks its
    ''' extension, picks a name that does not collide and, for reports only, adds a ReportList row.
    ''' </summary>
    Private Sub fp_UploadCustomReportsAndInvoices()
        Dim lsFileName, lsPath, lsFileExtension As String
        Dim lsFilePath As String
        Dim lsDestFileExtension As String
        Dim ln_HttpPostedFileObject As System.Web.HttpPostedFile
        Dim lorg_DirInfo As DirectoryInfo
        Dim ls_FullPath, lsSourceFileName, lsFileToBeSaved As String
        Dim lo_Exception As Exception
        Dim ls_CreateMessage As String
        Dim lsSourceFileExt As String
        Dim lsSourceFileFullPath As String
        Dim lsFileNameWithoutExt As String
        Dim lsFileNameWithExt As String
        Dim li_Index As Integer
        Dim ls_SQLString As String
        Dim ls_NewRepId As String
        Dim ls_Description As String
        Dim ls_Msg As String

        lblUploadStatus.Text = ""
        If Not myFile.PostedFile Is Nothing Then
            lsFilePath = ""
            lsFileExtension = ""
            ' Only these three sources are template uploads; anything else, such as a HOST-mode
            ' attachment, is sent to fp_SaveUploadedFile below.
            If Me.ViewState("Source") = "ReportCenter" OrElse Me.ViewState("Source") = "GlobalSettings" OrElse _
                Me.ViewState("Source") = "Statements" Then
                ' Type 21 means custom reports (.RPT), 22 means custom invoices (.RPC) and 23
                ' means statements (.RPT). Any other type leaves the path empty, so
                ' CreateDirectory throws and the folder alert is shown.
                If Me.ViewState("EntryType") = "21" Then
                    lsFilePath = Session("gs_CustomReportsPath") & "\Custom Reports\" & Session("DBID")
                    lsFileExtension = ".RPT"
                ElseIf Me.ViewState("EntryType") = "22" Then
                    lsFilePath = Session("gs_CustomInvoicesPath") & "\Custom Invoices\" & Session("DBID")
                    lsFileExtension = ".RPC"
                ElseIf Me.ViewState("EntryType") = "23" Then
                    ' Statements go to a per-database folder under the custom reports path in HOST
                    ' mode, otherwise to one shared folder under ReportsPath.
                    If Session("Mode") = "HOST" Then
                        lsFilePath = Session("gs_CustomReportsPath") & "\Custom Statements\" & Session("DBID")
                    Else
                        lsFilePath = Session("ReportsPath") & "\Custom Statements"
                    End If
                    lsFileExtension = ".RPT"
                End If
                ln_HttpPostedFileObject = myFile.PostedFile
                ' An empty FileName means nothing was chosen; nothing is saved and only the wait
                ' label is hidden.
                If ln_HttpPostedFileObject.FileName <> "" Then
                    If Not System.IO.Directory.Exists(lsFilePath) Then
                        'Directory Not exist so create directory
                        Try
                            ' CreateDirectory builds every missing level of the path in one call;
                            ' any failure here or in the permission step ends the upload with the
                            ' folder alert.
                            lorg_DirInfo = System.IO.Directory.CreateDirectory(lsFilePath)
                            'Instance for Assign permission to end user
                            gp_ApplyFolderPermission(lorg_DirInfo)
                        Catch lo_Exception

                            ls_CreateMessage = ""
                            lblWaitStatus.Style.Item("display") = "none"
                            ls_CreateMessage = "Unable to locate the Custom Reports\Custom Invoices folder\n"
                            ls_CreateMessage = ls_CreateMessage & "\nEither the folder does not exist or you do not have proper permissions\n"
                            ls_CreateMessage = ls_CreateMessage & "to access this folder.\n"
                            Alert.Show(ls_CreateMessage, "alert", False, "MID", "Alert Panel")
                            Exit Sub
                        End Try
                    End If
                    ' The trailing backslash lets the file name be appended directly; the session
                    ' value is only written when a backslash had to be added.
                    If Not lsFilePath.EndsWith("\") Then
                        lsFilePath &= "\"
                        Session("CustomRepInv_filePath") = lsFilePath
                    End If

                    ' GetFileName drops any client-side directory part the browser sent, keeping
                    ' only the name that is used on the server.
                    lsFileName = System.IO.Path.GetFileName(ln_HttpPostedFileObject.FileName)
                    lsSourceFileFullPath = lsFilePath & lsFileName
                    lsSourceFileName = ""
                    lsFileNameWithoutExt = ""
                    lsSourceFileExt = ""
                    lsSourceFileExt = System.IO.Path.GetExtension(lsFileName)

                    ' A file with no extension is refused before any extension match is tried.
                    If lsSourceFileExt = "" Then
                        lblWaitStatus.Style.Item("display") = "none"
                        Alert.Show("This file does not have a program associated with it and therefore cannot be attached.", "alert", False, "MID", "Alert Panel")
                        Exit Sub
                    Else
                        ' The source extension is upper-cased, so "Sales.rpt" passes for type 21
                        ' or 23, while "Sales.rpc" there, or "Sales.rpt" for type 22, is refused.
                        If lsFileExtension.ToUpper = ".RPC" Then
                            If lsSourceFileExt.ToUpper <> ".RPC" Then
                                lblWaitStatus.Style.Item("display") = "none"
                                Alert.Show("Please choose a valid Invoice Template.", "alert", False, "MID", "Alert Panel")
                                Exit Sub
                            End If
                        ElseIf lsFileExtension = ".RPT" Then
                            If lsSourceFileExt.ToUpper <> ".RPT" Then
                                lblWaitStatus.Style.Item("display") = "none"
                                Alert.Show("Please choose a valid Report Template.", "alert", False, "MID", "Alert Panel")
                                Exit Sub
                            End If
                        End If
                    End If
                    lsFileNameWithoutExt = System.IO.Path.GetFileNameWithoutExtension(lsFileName)
                    ' For reports and invoices a counter is appended to the original base name
                    ' until the name is free, e.g. Sales.rpt taken gives Sales1.rpt, then
                    ' Sales2.rpt; li_Index starts at 0, so the first suffix is 1. A statement with
                    ' a name that already exists is refused instead.
                    While System.IO.File.Exists(lsSourceFileFullPath)
                        If Me.ViewState("EntryType") <> "23" Then
                            lsSourceFileName = lsFileNameWithoutExt
                            lsSourceFileExt = System.IO.Path.GetExtension(lsFileName)
                            li_Index = li_Index + 1

                            lsSourceFileName = lsSourceFileName & li_Index
                            lsFileName = lsSourceFileName + lsSourceFileExt
                            lsSourceFileFullPath = lsFilePath & lsFileName
                        Else
                            Alert.Show("The Statement you are trying to upload already exists!", "alert", False, "MID", "Alert Panel")
                            lblWaitStatus.Style.Item("display") = "none"
                            Exit Sub
                        End If
                    End While
                    'copy files
                    Try

                        'Instance for Assign file permission to end user
                        gp_ApplyFolderFilePermission(lsSourceFileFullPath)
                        ' The file is written before the statement check, because that check reads
                        ' the saved file; a failed check deletes it again, and an empty error
                        ' message means the file is removed without an alert.
                        ln_HttpPostedFileObject.SaveAs(lsSourceFileFullPath)
                        If Me.ViewState("EntryType") = "23" Then 'for statements verify that the placeholder objects are valid
                            Dim lsr_ErrMsg As String = ""
                            If Not mdlReports.fp_CheckStatementReportCompatibility(lsSourceFileFullPath, lsr_ErrMsg) Then
                                System.IO.File.Delete(lsSourceFileFullPath) 'remove the uploaded file
                                lblWaitStatus.Style.Item("display") = "none"
                                If lsr_ErrMsg <> "" Then
                                    Alert.Show(lsr_ErrMsg, "alert", False, "MID", "Alert Panel")
                                End If
                                Exit Sub
                            End If
                        End If
                        ' Only reports get a ReportList row; invoices and statements are stored as
                        ' files only. ReportName keeps the original base name while ReportFileName
                        ' holds the final name, e.g. "Sales" and "Sales1.rpt".
                        If Me.ViewState("EntryType") = "21" Then
                            ls_SQLString = "INSERT INTO ReportList (ReportID,ReportName,ReportFileName,isSystemReport," & _
                                                    "ReportGroup,LastUpdated,Industry,Description) VALUES("
                            ls_SQLString = ls_SQLString & gf_AppendSQLInsertString(Guid.NewGuid.ToString, "GUID", Session("gs_DataProvider"))
                            ' Single quotes are doubled so names containing an apostrophe stay
                            ' inside the SQL string literals.
                            ls_SQLString = ls_SQLString & ",'" & lsFileNameWithoutExt.Replace("'", "''") & "','" & lsFileName.Replace("'", "''") & "',0,'Custom Reports',"
                            ' LastUpdated is the current local time converted to UTC and formatted
                            ' through MakeUSDATE for the active data provider.
                            ls_SQLString = ls_SQLString & gf_AppendSQLInsertString(MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True), "date", Session("gs_DataProvider")) & ",'ALL','Custom Reports');"
                            gf_ExecuteQuery(Session("cnGlobal"), ls_SQLString)
                        End If
                    Catch lo_Exception
                        ' This handler covers both the file write and the ReportList insert, so a
                        ' failing insert shows the save alert even though the file is already on
                        ' disk.
                        ls_Msg = ""
                        ls_Msg = "Unable to save the selected file\n"
                        ls_Msg = ls_Msg & "\nEither the folder does not exist or you do not have proper permissions\n"
                        ls_Msg = ls_Msg & "to access this folder.\n"
                        lblWaitStatus.Style.Item("display") = "none"
                        Alert.Show(ls_Msg, "alert", False, "MID", "Alert Panel")
                        Exit Sub
                    End Try
                    lblWaitStatus.Style.Item("display") = "none"

                    ' Reports the final name, which may carry a counter suffix rather than the
                    ' name the user picked.
                    lsFileToBeSaved = System.IO.Path.GetFileName(lsSourceFileFullPath)
                    lblUploadStatus.Text = "File uploaded successfully = " & lsFileToBeSaved

                End If

                lblWaitStatus.Style.Item("display") = "none"
            Else
                fp_SaveUploadedFile()
            End If
            lblWaitStatus.Style.Item("display") = "none"
        End If
    End Sub

    ''' <summary>
    ''' Saves a general attachment into the configured attachment folder and then either inserts a
    ''' LinkedFiles row or, for the EMAIL type, passes the saved path back to the opener.
    ''' </summary>
    Private Sub fp_SaveUploadedFile()
        Dim ln_HttpPostedFileObject As System.Web.HttpPostedFile
        Dim lsFileName, lsFilePath, lsFileExtension As String
        Dim lsFileToBeSaved As String
        Dim lsSourceFileFullPath, lsFileNameWithoutExt, lsFileNameWithExt As String
        Dim li_Index As Integer
        Dim lsSQLString As String
        Dim lsNewGuid As String
        Dim lsDescription, lsEntryType, lsLinkedRecordID As String
        Dim lsLinkedFilePath As String
        Dim lo_Exception As Exception

        lblUploadStatus.Text = ""
        ln_HttpPostedFileObject = myFile.PostedFile
        If Not ln_HttpPostedFileObject Is Nothing Then
            If ln_HttpPostedFileObject.FileName <> "" Then
                ' The attachment folder is read from settings once per session and cached; the
                ' trailing-backslash fix is also written back so later uploads skip it.
                If Session("LinkedFilePath") Is Nothing Then
                    Session("LinkedFilePath") = ff_GetSettings("APPSETTINGS", "FileAttachmentPath", System.Web.HttpContext.Current.Session("gs_SettingPath"))
                End If
                lsLinkedFilePath = Session("LinkedFilePath")
                ' If the setting is missing the path stays Nothing, and because & treats Nothing
                ' as empty, the bare file name becomes the target path.
                If Not lsLinkedFilePath Is Nothing Then
                    If Not lsLinkedFilePath.EndsWith("\") Then
                        lsLinkedFilePath &= "\"
                        Session("LinkedFilePath") = lsLinkedFilePath
                    End If
                End If
                lsFileName = System.IO.Path.GetFileName(ln_HttpPostedFileObject.FileName)
                lsSourceFileFullPath = lsLinkedFilePath & lsFileName
                lsFileExtension = System.IO.Path.GetExtension(lsFileName)

                If lsFileExtension = "" Then  'folder does not contain a program associated with this file
                    lblWaitStatus.Style.Item("display") = "none"
                    Alert.Show("This file does not have a program associated with it and therefore cannot be attached.", "alert", False, "MID", "Alert Panel")
                    Exit Sub

                End If

                lsFileNameWithoutExt = System.IO.Path.GetFileNameWithoutExtension(lsFileName)
                ' Same collision scheme as for templates: Report.pdf taken gives Report1.pdf, then
                ' Report2.pdf, each time from the original base name.
                While System.IO.File.Exists(lsSourceFileFullPath)
                    lsFileNameWithExt = lsFileNameWithoutExt
                    lsFileExtension = System.IO.Path.GetExtension(lsFileName)

                    li_Index = li_Index + 1

                    lsFileNameWithExt = lsFileNameWithExt & li_Index
                    lsFileName = lsFileNameWithExt + lsFileExtension
                    lsSourceFileFullPath = lsLinkedFilePath & lsFileName
                End While
                'copy files
                Try
                    ' The success text is set right after the file write, before the database
                    ' insert, so a later insert failure is only logged and the message still
                    ' shows.
                    ln_HttpPostedFileObject.SaveAs(lsSourceFileFullPath)
                    lsFileToBeSaved = System.IO.Path.GetFileName(lsSourceFileFullPath)
                    lblWaitStatus.Style.Item("display") = "none"
                    lblUploadStatus.Text = "File uploaded successfully = " & lsFileToBeSaved

                    ' EMAIL uploads are not linked to a record; every other type is recorded in
                    ' LinkedFiles with the full saved path as FileURL.
                    If Me.ViewState("EntryType") <> "EMAIL" Then
                        Dim lsNow As String
                        Dim lsSql As String
                        Dim lsResult As String
                        Dim lsProvider As String
                        lsNewGuid = Guid.NewGuid.ToString
                        lsProvider = Session("gs_DataProvider")
                        lsLinkedRecordID = Me.ViewState("LinkedRecordID")
                        lsEntryType = Me.ViewState("EntryType")

                        lsFilePath = lsSourceFileFullPath
                        lsDescription = "File: " & lsFileName
                        ' SQL Server takes the date as a quoted string, while any other provider
                        ' gets a #...# date literal as used by the OleDb data sources.
                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            lsNow = "'" & MakeUSDATE(DateTime.UtcNow, True) & "'"
                        Else
                            lsNow = " #" & MakeUSDATE(DateTime.UtcNow, True) & "# "
                        End If

                        lsSql = "INSERT INTO LinkedFiles (LinkedFileID,LinkedRecordID,EntryType,FileURL,Description,LastUpdated,EmployeeID) "
                        lsSql = lsSql & "VALUES ("
                        lsSql = lsSql & gf_AppendSQLInsertString(lsNewGuid, "GUID", lsProvider) & ","

                        'For unsaved payment attachments we cannot assign any guid, that is why we insert {} as a string; if the transaction
                        'completes smoothly then we update that record and attach its guid instead of {}
                        If lsEntryType = "10" And lsLinkedRecordID = "{}UnSavedPaymentAttachments{}" Then
                            lsSql = lsSql & gf_AppendSQLInsertString(lsLinkedRecordID, "String", lsProvider) & ","
                        Else

                            ' These entry types store the linked record ID as a GUID value; every
                            ' other type stores it as a string.
                            Select Case Me.ViewState("EntryType")
                                Case 1, 2, 7, 8, 16, 17, 18
                                    lsSql = lsSql & gf_AppendSQLInsertString(lsLinkedRecordID, "GUID", lsProvider) & ","
                                Case Else
                                    lsSql = lsSql & gf_AppendSQLInsertString(lsLinkedRecordID, "String", lsProvider) & ","
                            End Select
                        End If
                        lsSql = lsSql & gf_AppendSQLInsertString(lsEntryType, "Number", lsProvider) & ","
                        lsSql = lsSql & gf_AppendSQLInsertString(lsFilePath, "String", lsProvider) & ","
                        lsSql = lsSql & gf_AppendSQLInsertString(lsDescription, "String", lsProvider) & ","
                        lsSql = lsSql & lsNow & ","
                        lsSql = lsSql & gf_AppendSQLInsertString(Session("gs_UserID"), "String", lsProvider)
                        lsSql = lsSql & ");"

                        Try
                            lsResult = gf_ExecuteQuery(Session("CnGlobal"), lsSql)
                            ' A result other than "0" is treated as a successful insert and
                            ' written to the event log under Attachments/New.
                            If lsResult <> "0" Then
                                Select Case Me.ViewState("EntryType")
                                    Case 1 ' Client
                                End Select
                                'Write the attachment event to the log table
                                WriteToEventLogFile(Session("gs_UserID").ToString, "Attachments", "New", lsFileName)
                            End If
                        Catch ex As Exception
                            ' Insert failures are only logged; the saved file stays in the folder
                            ' with no LinkedFiles row.
                            gp_LogExceptionHandler(ex, False)
                        End Try
                    Else
                        Dim lsSetFile As String

                        ' Backslashes become %2F, the URL-encoded form of "/", and
                        ' JavaScriptStringEncode keeps the path from breaking the quoted script
                        ' string before the opener field is set and RefreshOpener is called.
                        lsSetFile = lsSourceFileFullPath.Replace("\", "%2F")
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(FileAttach_UploadFile), "MyWin", "<script language=Javascript>window.close(); try{ window.opener.document.getElementById('AttachmentTempName').value='" & System.Web.HttpUtility.JavaScriptStringEncode(lsSetFile) & "';window.opener.RefreshOpener()}catch(e){window.close();};</script>")
                    End If
                Catch lo_Exception
                    ' Errors from the file write land here and are only logged, with no alert to
                    ' the user.
                    gp_LogExceptionHandler(lo_Exception, False)
                End Try
            End If
        End If

        lblWaitStatus.Style.Item("display") = "none"
    End Sub

    ''' <summary>
    ''' Inserts a LinkedFiles row for a web link: same column layout and date rule as file
    ''' attachments, but FileURL holds the link and Description the caller's text.
    ''' </summary>
    Private Sub fp_SaveURLLinkedFiles(ByVal pFileURL As String, ByVal pDescription As String)
        Dim lsFileURL, lsDescription, lsEntryType, lsLinkedRecordID, lsNow, lsSql, lsResult As String
        Dim lsNewGuid, lsProvider As String


        lsNewGuid = Guid.NewGuid.ToString
        lsProvider = Session("gs_DataProvider")
        lsLinkedRecordID = Me.ViewState("LinkedRecordID")
        lsEntryType = Me.ViewState("EntryType")

        lsFileURL = pFileURL
        lsDescription = pDescription
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            lsNow = "'" & MakeUSDATE(DateTime.UtcNow, True) & "'"
        Else
            lsNow = " #" & MakeUSDATE(DateTime.UtcNow, True) & "# "
        End If
        ' An empty or missing entry type stops the save with this alert, before any SQL is built
        ' or run.
        If String.IsNullOrEmpty(Me.ViewState("EntryType")) Then
            Alert.Show("Your attachment cannot be saved because the URL may have some invalid characters and should be properly encoded.", "alert", False, "MID", "Alert Panel")
            Exit Sub
        End If

        lsSql = "INSERT INTO LinkedFiles (LinkedFileID,LinkedRecordID,EntryType,FileURL,Description,LastUpdated,EmployeeID) "
        lsSql = lsSql & "VALUES ("
        lsSql = lsSql & gf_AppendSQLInsertString(lsNewGuid, "GUID", lsProvider) & ","

        'For unsaved payment attachments we cannot assign any guid, that is why we insert {} as a string; if the transaction
        'completes smoothly then we update that record and attach its guid instead of {}
        If lsEntryType = "10" And lsLinkedRecordID = "{}UnSavedPaymentAttachments{}" Then
            lsSql = lsSql & gf_AppendSQLInsertString(lsLinkedRecordID, "String", lsProvider) & ","
        Else

            Select Case Me.ViewState("EntryType")
                ' Same GUID-versus-string split as for file attachments, written here with string
                ' cases.
                Case "1", "2", "7", "8", "16", "17", "18"
                    lsSql = lsSql & gf_AppendSQLInsertString(lsLinkedRecordID, "GUID", lsProvider) & ","
                Case Else
                    lsSql = lsSql & gf_AppendSQLInsertString(lsLinkedRecordID, "String", lsProvider) & ","
            End Select
        End If
        lsSql = lsSql & gf_AppendSQLInsertString(lsEntryType, "Number", lsProvider) & ","
        lsSql = lsSql & gf_AppendSQLInsertString(lsFileURL, "String", lsProvider) & ","
        lsSql = lsSql & gf_AppendSQLInsertString(lsDescription, "String", lsProvider) & ","
        lsSql = lsSql & lsNow & ","
        lsSql = lsSql & gf_AppendSQLInsertString(Session("gs_UserID"), "String", lsProvider)
        lsSql = lsSql & ");"

        Try
            lsResult = gf_ExecuteQuery(Session("CnGlobal"), lsSql)
            ' As with files, "0" from gf_ExecuteQuery counts as no insert, and only other results
            ' are logged with the link as the event detail.
            If lsResult <> "0" Then
                Select Case Me.ViewState("EntryType")
                    Case 1 ' Client
                End Select
                'Write the attachment event to the log table
                WriteToEventLogFile(Session("gs_UserID").ToString, "Attachments", "New", lsFileURL)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try
    End Sub


#End Region

#Region "AddLink Functionality"
    ''' <summary>
    ''' Starts the file upload path; fp_UploadFile picks the template or the general attachment
    ''' routine.
    ''' </summary>
    Protected Sub cmdAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAttach.Click
        fp_UploadFile()
    End Sub


    Private Function fp_checkExtType(ByVal pfileExt As String) As Boolean
        Select Case pfileExt.ToLower
            Case "exe", "dll"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' The close condition repeats the checks in fp_SaveURLLink, so the popup closes whenever the
    ''' link is non-empty and at most 255 characters, whether or not the row was inserted.
    ''' </summary>
    Protected Sub btnSaveLink_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveLink.Click
        Dim lsLink As String = txtAddLink.Text.Trim
        fp_SaveURLLink()
        If lsLink <> "" AndAlso Len(lsLink) <= 255 Then
            btnCloseLink_Click(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Checks the trimmed link text, then stores the link with the description, or "Web File" when
    ''' the description is blank.
    ''' </summary>
    Protected Sub fp_SaveURLLink()
        Dim lsURL, lsExt As String
        Dim urlBuilder As System.UriBuilder
        lsURL = txtAddLink.Text.Trim

        If lsURL = "" Then
            Alert.Show("Please enter link data", "alert", False, "MID", "Alert Panel")
            Exit Sub
        ElseIf Len(lsURL) > 255 Then
            Alert.Show("The length of link cannot be greater than 255 characters. Please provide short links", "alert", False, "MID", "Alert Panel")
            Exit Sub
        End If

        If txtDescription.Text.Trim = "" Then
            ' lsURL is reused here to hold the description; the link itself is read again from the
            ' text box in the call below.
            lsURL = "Web File"
        Else
            lsURL = txtDescription.Text.Trim
        End If

        fp_SaveURLLinkedFiles(txtAddLink.Text.Trim, lsURL)
    End Sub
    ''' <summary>
    ''' Uses the same close-and-refresh script as Cancel; btnSaveLink_Click calls it directly once a
    ''' link passes validation.
    ''' </summary>
    Protected Sub btnCloseLink_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCloseLink.Click
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(FileAttach_UploadFile), "MyWin", "<script language=Javascript>window.close(); try{window.opener.__doPostBack('cmdRefresh_Click','');}catch(e){window.close();};</script>")

    End Sub

#End Region

End Class
