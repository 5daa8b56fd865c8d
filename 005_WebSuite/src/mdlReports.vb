Imports System.Configuration
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Fields declared with Dim in a Module are shared by every request and every session in the
''' application, so the label and formula arrays below hold whatever the most recent caller wrote,
''' not per-user data.
''' </summary>
Public Module mdlReports
    Dim gs_ReportDir As String = ""
    ''' <summary>
    ''' A VB array bound is the highest index, so these declare 22 and 6 string slots (indexes 0 to
    ''' 21 and 0 to 5).
    ''' </summary>
    Dim gs_Company_CusLabels(21), gs_Company_CusLabelsType(5) As String
    ''' <summary>
    ''' Paired arrays of 101 slots each (indexes 0 to 100): the name at index i belongs to the value
    ''' at the same index, and fp_LoadCustomLabelArrays fills 31 pairs at indexes 0 to 30, leaving
    ''' the rest untouched.
    ''' </summary>
    Dim gs_FormulaName(100), gs_FormulaValue(100) As String
    ''' <summary>
    ''' Becomes True after fp_LoadCustomLabelArrays has run, whether or not every slot was filled.
    ''' </summary>
    Dim gi_PrintFormulasLoaded As Boolean = False
    Dim _commandSQL As Dictionary(Of String, String)
    Dim _FirstDayWeek As String
    Public g_ReportObject As New ArrayList 'contains all reports name
    Public Enum LandingModule
        ContextReport
        ReportCenter
        Statements
        CheckAlignment
    End Enum

    ''' <summary>
    ''' Builds report label formulas by joining the user's custom singular labels from session with
    ''' a fixed suffix, so reports show the renamed entities. For example, if
    ''' Session("gs_Client_CusLabels_0") is "Customer", LABEL_CLIENT_BALANCE gets "Customer Balance"
    ''' and LABEL_CLIENT_ID gets "Customer ID". Values go into the shared module arrays in a fixed
    ''' order, so the index of each name must stay in step with its value.
    ''' </summary>
    Friend Sub fp_LoadCustomLabelArrays()
        Try
            Dim li_Index As Short = 0

            ' Both arrays are written at the same index before it advances, which keeps each name
            ' paired with its value.
            gs_FormulaName(li_Index) = "LABEL_ACTIVITY_ID"
            ' A missing session entry is concatenated as an empty string, so the value becomes
            ' just " ID" rather than raising an error.
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_ActivityCode_CusLabels_0") & " ID"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_0")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT_ID"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_0") & " ID"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT_BALANCE"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_0") & " Balance"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT_INFORMATION"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_0") & " Information"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENTID"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_0") & " ID"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_EXPID"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_ExpenseCode_CusLabels_0") & " ID"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_BALANCE"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Balance"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_INFORMATION"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Information"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECTID"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_ID_H"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_MANAGER"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Manager"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_NAME"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Name"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_NAME_AND_ADDRESS"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Name and Address"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_NAME_H"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Name"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_PHASE"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Phase"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_CITY"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_0") & " City"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_EMPLOYEE"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Employee_CusLabels_0")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_EMPLOYEE_NAME"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Name"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_EMPLOYEE_NAME_ADDRESS"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Name and Address"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_EMPLOYEE_TITLE"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Title"
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_EMPLOYEEID"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            li_Index += 1
            ' The company labels are read by numbered session keys 13 and 14 with no suffix,
            ' unlike the entity labels above, which all use key 0 plus a suffix.
            gs_FormulaName(li_Index) = "LABEL_COMPANY_MST"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Company_CusLabels_13")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_COMPANY_MET"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Company_CusLabels_14")
            li_Index += 1
            ' The OTHER1 to OTHER3 entries take labels 1 to 3 of the project and client sets as
            ' they are, with no suffix added.
            gs_FormulaName(li_Index) = "LABEL_PROJECT_OTHER1"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_1")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_OTHER2"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_2")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_PROJECT_OTHER3"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Project_CusLabels_3")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT_OTHER1"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_1")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT_OTHER2"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_2")
            li_Index += 1
            gs_FormulaName(li_Index) = "LABEL_CLIENT_OTHER3"
            gs_FormulaValue(li_Index) = HttpContext.Current.Session("gs_Client_CusLabels_3")
            li_Index += 1
        Catch ex As Exception
        End Try
        ' Set outside the Try, so the flag is True even when a session read threw partway and the
        ' later slots kept their earlier contents.
        gi_PrintFormulasLoaded = True
    End Sub

    ''' <summary>
    ''' Forwards to gp_PrintReportNET with an empty group selection, no memorized row and an empty
    ''' dataset key; ds becomes DsFilters. The ByVal parameters give gp_PrintReportNET local copies,
    ''' so its reassignment of the selection formula and email string does not reach this method's
    ''' caller. pSyncSoftware is ByRef in both methods and is the only argument whose changes flow
    ''' back.
    ''' </summary>
    Public Sub gp_PrintReport(ByVal PRorPV As String, ByVal ls_ReportFile As String, ByVal ls_SelectionFormula As String, ByVal li_FormulaCount As Short, ByVal ls_formulaName() As String, ByVal ls_formulaValue() As String, ByVal emailString As String, ByVal lb_AppendFormula As Boolean, Optional ByVal fs_ArchiveConnectString As String = "", Optional ByVal pShowGroupTree As Boolean = False, Optional ByVal ds As DataSet = Nothing, Optional ByVal pEmailNoPreview As Boolean = False, Optional ByVal pPassParameter As Boolean = False, Optional ByVal pQueryID As String = "", Optional ByVal InvNum As String = "", Optional ByRef pSyncSoftware As String = "")
        gp_PrintReportNET(PRorPV, ls_ReportFile, ls_SelectionFormula, li_FormulaCount, ls_formulaName, ls_formulaValue, emailString, lb_AppendFormula, fs_ArchiveConnectString, pShowGroupTree, ds, "", pEmailNoPreview, pPassParameter, pQueryID, Nothing, InvNum, pSyncSoftware, "")
    End Sub
    'set the common and xml_exports report location
    Public Sub gp_EnsureReportExportFolder()
        ' The folder sits under the application's physical root and is the place this method
        ' creates or purges.
        Dim ls_ReportExportFolder As String = "ReportExports"
        ls_ReportExportFolder = System.Web.HttpContext.Current.Request.PhysicalApplicationPath & "ReportExports"
        ' A folder that is missing is created, and only a folder that already exists is purged, so
        ' the first call creates and later calls clean up.
        If Not Directory.Exists(ls_ReportExportFolder) Then
            'Create folder if doesn't exist on root dir
            Try
                ' Creation and the permission step share one Try, so a failure in either is
                ' silently dropped and the method returns without an error.
                Dim di As DirectoryInfo = Directory.CreateDirectory(ls_ReportExportFolder)
                gp_ApplyFolderPermission(di)
            Catch ex As Exception
            End Try
        Else
            Try
                ' cleanup xml_exports stale files. > 2 days old
                Dim di As New IO.DirectoryInfo(ls_ReportExportFolder)
                ' GetFiles lists only the files directly in the folder; subfolders and their
                ' contents are never examined or deleted.
                Dim aryFi As IO.FileInfo() = di.GetFiles("*.*")
                Dim fi As IO.FileInfo
                For Each fi In aryFi
                    ' TimeSpan.Days counts whole days and drops the remainder, so a file created 2
                    ' days 23 hours ago gives 2 and is kept, while one created 3 days 1 hour ago
                    ' gives 3 and is deleted.
                    If (Now - fi.CreationTime).Days > 2 Then
                        ' The Try surrounds the whole loop, so the first file that cannot be
                        ' deleted stops the sweep and the remaining files wait for a later call.
                        fi.Delete()
                    End If

                Next

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the name with eight path and wildcard characters removed outright, not replaced; the
    ''' function has no declared return type, so callers receive an Object. For example, "Q1:
    ''' Sales/West" becomes "Q1 SalesWest", or "Q1SalesWest" when the browser check below also
    ''' strips spaces.
    ''' </summary>
    Public Function fp_RemoveSpecialCharactersFileName(ByVal fileName As String)
        Dim invalidCharacters() As Char = {"\", "/", ":", "*", "?", "<", ">", "|"}
        For Each invalidChar As Char In invalidCharacters
            ' Replace would also handle an absent character; the Contains test only skips that
            ' call.
            If fileName.Contains(invalidChar) Then
                fileName = fileName.Replace(invalidChar, "")
            End If
        Next
        ' The comparison with the value from gf_GetBrowserName is exact, so only the string
        ' "Firefox" triggers space removal.
        If gf_GetBrowserName() = "Firefox" Then
            fileName = fileName.Replace(" ", "")
        End If
        Return fileName
    End Function

    'this function is used to get the Email attachment name for PDF Invoice and Report
    Public Function fp_GetPDFInvoiceAttachmentSetting(ByVal pInvNumber As String) As String
        ' Produces the email attachment file name for an invoice by filling {TOKEN} placeholders
        ' in a template setting with data read for that invoice number. It returns an empty string
        ' when no template is configured, and otherwise the filled template with slashes turned
        ' into dashes.
        Dim ls_PDFInvoiceAttchmentSetting As String
        Dim ls_PDFInvoiceNameSetting As String
        ' Read before the Try so the company name is available to the {COMPANY_NAME} token later
        ' on.
        Dim ls_CurName As String = HttpContext.Current.Session("gs_CoName")
        ls_PDFInvoiceAttchmentSetting = ""
        Dim ls_SMTP As String
        ls_SMTP = ""
        Dim ls_User As String
        ls_User = ""
        Dim ls_UserResult As String = ""
        Try
            ' The outgoing mail server setting decides the scope of the template lookup: when a
            ' server is configured, an empty user is passed to the EMAIL_ATTACHMENT_INV read, and
            ' otherwise the session user ID is passed.
            ls_SMTP = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
            If ls_SMTP <> "" Then
                ls_User = ""
            Else
                ls_User = HttpContext.Current.Session("gs_UserID")
            End If
            ls_PDFInvoiceNameSetting = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_INV", "", False, ls_User, False)
            ' This returns before the final slash replacement, which does not matter because an
            ' empty template has nothing to replace.
            If ls_PDFInvoiceNameSetting = "" Then
                Return ""
            End If
            ' Only a user ID other than SUPERVISOR in any letter case is looked up in Employee,
            ' with single quotes doubled so a quote inside the ID stays part of the string
            ' literal.
            If HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_UserResult = gf_ExecuteQueryScalar("SELECT EmpFName + ' ' + EmpLName FROM Employee WHERE EmployeeID='" & Replace(HttpContext.Current.Session("gs_UserID"), "'", "''") & "';", CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection))
            Else
                ls_UserResult = "SUPERVISOR"
            End If
            Dim rsTemp As IDataReader = Nothing

            Dim ls_SQLstring As String = ""
            Dim ls_NameColumns As String = ""
            Dim ls_ProjectID As String = ""
            Dim ls_ProjectName As String = ""
            Dim ls_ProjectManager As String = ""
            Dim ls_ProjectManagerID As String = ""
            Dim ls_ClientID As String = ""
            Dim ls_ClientCompany As String = ""
            Dim ls_ClientName As String = ""
            Dim ls_ClientManager As String = ""
            Dim ls_ClientManagerID As String = ""
            Dim ls_InvoiceAmount As String = ""
            Dim ls_InvoiceDate As String = ""
            Dim ls_JointInv As String = ""
            Dim ls_InvoiceDateValue As Date
            Dim ls_CurrentLoggedUserName As String = ""
            ' Names are built so that a null part disappears instead of making the whole name
            ' null. With first name "Ann" and a null last name, both forms yield "Ann " with the
            ' trailing space, because the space is appended only when the first name is present.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                ls_NameColumns = "ISNULL(MAX(ClientFName) + ' ','') + ISNULL(MAX(ClientLName),'') AS ClientName, ISNULL(MAX(EmpFName) + ' ','')+ ISNULL(MAX(EmpLName),'') AS ProjectManager"
                ls_CurrentLoggedUserName = " ISNULL(MAX(CliEmpFName) + ' ','')+ ISNULL(MAX(CliEmpLName),'') AS ClientManager"
            Else
                ' The other provider gets the IIF(ISNULL(x), '', ...) form, which gives the same
                ' result as the ISNULL(x, '') form above.
                ls_NameColumns = "IIF(ISNULL(MAX(ClientFName)),'',MAX(ClientFName) + ' ') + IIF(ISNULL(MAX(ClientLName)),'',MAX(ClientLName)) AS ClientName,IIF(ISNULL(MAX(EmpFName)),'',MAX(EmpFName) + ' ') + IIF(ISNULL(MAX(EmpLName)),'',MAX(EmpLName)) AS ProjectManager"
                ls_CurrentLoggedUserName = " IIF(ISNULL(MAX(CliEmpFName)),'',MAX(CliEmpFName) + ' ') + IIF(ISNULL(MAX(CliEmpLName)),'',MAX(CliEmpLName)) AS ClientManager"
            End If

            ' Every column is wrapped in MAX or SUM and there is no GROUP BY, so the query returns
            ' exactly one row even when no transaction matches, with all columns null in that
            ' case, and the DBNull checks below then keep the empty defaults.
            ls_SQLstring = "SELECT MAX(Project.ProjectID) AS ProjectID ,MAX(Project.ProjectName) AS ProjectName,"
            ls_SQLstring = ls_SQLstring & " MAX(Cli.ClientID) AS ClientID," & ls_NameColumns & "," & ls_CurrentLoggedUserName & ",MAX(Cli.ClientCompany) AS ClientCompany,"
            ls_SQLstring = ls_SQLstring & " SUM(TransactionInvBillAmt) AS InvoiceAmount,MAX(TransactionTable.InvoiceDate) AS InvoiceDate,"
            ls_SQLstring = ls_SQLstring & " MAX(Cli.EmployeeID) AS ClientManagerID, MAX(Project.EmployeeID) AS ProjectManagerID "
            ls_SQLstring = ls_SQLstring & " ,MAX(TransactionJointInv) AS JointInv "
            ls_SQLstring = ls_SQLstring & " FROM ((Project "
            ls_SQLstring = ls_SQLstring & "INNER JOIN TransactionTable ON TransactionTable.ProjectID=Project.ProjectID) INNER JOIN "
            ' The derived table joins each client to its manager through a LEFT JOIN, so a client
            ' without a manager still matches; CliEmpFName and CliEmpLName are aliased to avoid
            ' clashing with the outer Employee join, which supplies the project manager.
            ls_SQLstring = ls_SQLstring & "(SELECT C.*,E.EmpFName  AS CliEmpFName , E.EmpLName  as CliEmpLName FROM Client C LEFT JOIN Employee E ON C.EmployeeID=E.EmployeeID) Cli"
            ' The outer INNER JOIN on Employee requires the project's EmployeeID to exist, so
            ' transactions on projects without a matching employee are left out of the totals.
            ls_SQLstring = ls_SQLstring & " ON Project.ClientID=Cli.ClientID) INNER JOIN Employee ON Project.EmployeeID=Employee.EmployeeID  "
            Dim ld_InvNumber As Decimal
            ' The number is trimmed and stripped of quotes, then parsed with the invariant
            ' culture. "1042" parses to 1042, while a value such as "INV-7" fails, so the query is
            ' never run and every data token is filled with an empty string.
            Dim lb_InvNumberValid As Boolean = Decimal.TryParse(pInvNumber.Trim().Replace("'", ""), NumberStyles.Float, CultureInfo.InvariantCulture, ld_InvNumber)
            ' Invariant formatting keeps a dot as the decimal separator in the SQL whatever the
            ' server culture is; only rows whose PayID is null are included.
            ls_SQLstring = ls_SQLstring & " WHERE TransactionInvNum=" & ld_InvNumber.ToString(CultureInfo.InvariantCulture) & " AND PayID IS NULL;"

            Try
                If lb_InvNumberValid Then
                    rsTemp = gf_ExecuteReader(ls_SQLstring, CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection))
                End If
                ' rsTemp stays Nothing when the number did not parse, and the IsNot Nothing guard
                ' then skips the loop.
                While rsTemp IsNot Nothing AndAlso rsTemp.Read
                    If Not IsDBNull(rsTemp("ProjectID")) Then
                        ls_ProjectID = rsTemp("ProjectID").ToString
                    End If
                    If Not IsDBNull(rsTemp("ProjectName")) Then
                        ls_ProjectName = rsTemp("ProjectName").ToString
                    End If
                    If Not IsDBNull(rsTemp("ProjectManager")) Then
                        ls_ProjectManager = rsTemp("ProjectManager").ToString
                    End If
                    If Not IsDBNull(rsTemp("ProjectManagerID")) Then
                        ls_ProjectManagerID = rsTemp("ProjectManagerID").ToString
                    End If

                    If Not IsDBNull(rsTemp("ClientID")) Then
                        ls_ClientID = rsTemp("ClientID").ToString
                    End If

                    If Not IsDBNull(rsTemp("ClientName")) Then
                        ls_ClientName = rsTemp("ClientName").ToString
                    End If

                    If Not IsDBNull(rsTemp("ClientCompany")) Then
                        ls_ClientCompany = rsTemp("ClientCompany").ToString
                    End If
                    If Not IsDBNull(rsTemp("ClientManager")) Then
                        ls_ClientManager = rsTemp("ClientManager").ToString
                    End If
                    If Not IsDBNull(rsTemp("ClientManagerID")) Then
                        ls_ClientManagerID = rsTemp("ClientManagerID").ToString
                    End If
                    If Not IsDBNull(rsTemp("InvoiceAmount")) Then
                        ls_InvoiceAmount = rsTemp("InvoiceAmount").ToString
                    End If
                    If Not IsDBNull(rsTemp("InvoiceDate")) Then
                        ' The value is turned into text and back with CDate, then truncated to
                        ' midnight by .Date. Assigning a midnight Date to a String in VB gives
                        ' only the date part in the current culture's short format, so no time
                        ' appears in the name.
                        ls_InvoiceDateValue = CDate(rsTemp("InvoiceDate").ToString)
                        ls_InvoiceDate = ls_InvoiceDateValue.Date
                    End If
                    If Not IsDBNull(rsTemp("JointInv")) Then
                        ls_JointInv = rsTemp("JointInv").ToString
                    End If
                End While
            Catch ex As Exception
                ' A read failure is logged, not rethrown, and the placeholders are filled with
                ' whatever fields were read before the failure.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                ' Runs in Finally so the reader is handed to gp_CloseReader on both the success
                ' and the failure paths.
                gp_CloseReader(rsTemp)
            End Try

            'if jointinv is actually a joint invoice the run name & number per client
            If ls_JointInv <> "" Then
                If ls_JointInv = "0" Then
                Else
                    ls_PDFInvoiceNameSetting = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_JINV", "", False, ls_User, False)
                End If
            End If
            ' Each token is replaced only as its exact braced form. Because of that, replacing
            ' {PROJECTMANAGER} leaves {PROJECTMANAGERID} intact, and the same holds for
            ' {CLIENTMANAGER} and {CLIENTMANAGERID}, so the order of these blocks does not matter.
            If ls_PDFInvoiceNameSetting.Contains("{PROJECTID") Then
                If ls_JointInv = "" OrElse ls_JointInv = "0" Then
                    ' Colons in the project ID become spaces, so "1001:02" is written as "1001
                    ' 02".
                    ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{PROJECTID}", ls_ProjectID.Replace(":", " "))
                Else
                End If
            End If
            ' For joint values -1 and 1 the project ID token is blanked, because one joint invoice
            ' can span several projects.
            If ls_JointInv = "-1" OrElse ls_JointInv = "1" Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{PROJECTID}", "")
            End If
            If ls_PDFInvoiceNameSetting.Contains("{PROJECTNAME") Then
                If ls_JointInv = "" OrElse ls_JointInv = "0" Then
                    ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{PROJECTNAME}", ls_ProjectName)
                Else
                End If
            End If
            If ls_JointInv = "-1" OrElse ls_JointInv = "1" Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{PROJECTNAME}", "")
            End If
            If ls_PDFInvoiceNameSetting.Contains("{PROJECTMANAGER") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{PROJECTMANAGER}", ls_ProjectManager)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{PROJECTMANAGERID") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{PROJECTMANAGERID}", ls_ProjectManagerID)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{CLIENTID") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{CLIENTID}", ls_ClientID)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{CLIENTNAME") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{CLIENTNAME}", ls_ClientName)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{CLIENTCOMPANY") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{CLIENTCOMPANY}", ls_ClientCompany)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{CLIENTMANAGER") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{CLIENTMANAGER}", ls_ClientManager)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{CLIENTMANAGERID") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{CLIENTMANAGERID}", ls_ClientManagerID)
            End If

            If ls_PDFInvoiceNameSetting.Contains("{INVOICE_NUMBER") Then

                ' The raw trimmed parameter is used here without its quotes, so the invoice number
                ' appears in the name even when it did not parse as a number.
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{INVOICE_NUMBER}", pInvNumber.Trim().Replace("'", ""))
            End If
            If ls_PDFInvoiceNameSetting.Contains("{INVOICE_AMOUNT") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{INVOICE_AMOUNT}", ls_InvoiceAmount)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{INVOICE_DATE") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{INVOICE_DATE}", ls_InvoiceDate)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{TODAY_DATE") Then
                ' Today is turned into text by the current culture; where the short date uses
                ' slashes, the final step turns them into dashes.
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{TODAY_DATE}", Today)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{CURRENT_TIME") Then
                ' Colons become spaces, so a time such as "9:05 AM" is written as "9 05 AM".
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{CURRENT_TIME}", Now.ToShortTimeString.Replace(":", " "))
            End If
            If ls_PDFInvoiceNameSetting.Contains("{LOGGED_USER_NAME") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{LOGGED_USER_NAME}", ls_UserResult)
            End If
            If ls_PDFInvoiceNameSetting.Contains("{COMPANY_NAME") Then
                ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("{COMPANY_NAME}", ls_CurName)
            End If
        Catch ex As Exception
            ' An error at any step is logged, and the template is returned with whatever tokens
            ' had been replaced up to that point.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        If ls_PDFInvoiceNameSetting <> "" Then
            ' This applies only to forward slashes; any other characters in the filled values are
            ' left as they are.
            ls_PDFInvoiceNameSetting = ls_PDFInvoiceNameSetting.Replace("/", "-")
        End If
        Return ls_PDFInvoiceNameSetting
    End Function

    ''' <summary>
    ''' Makes a name usable as a file or folder name by swapping characters rather than deleting
    ''' them: backslash and slash become "-", double quotes are dropped, and the other listed
    ''' characters become spaces. The caller's variable is overwritten because the parameter is
    ''' ByRef, and the same text is also returned. For example, " Q1: A/B? " trims to "Q1: A/B?" and
    ''' ends as "Q1  A-B " with the trailing space kept, since no trim follows the replacements.
    ''' </summary>
    Public Function gf_CleanFileName(ByRef pFolderOrFileName As String)
        ' With On Error Resume Next, any failing statement is skipped rather than thrown, so the
        ' method never raises an error to its caller.
        On Error Resume Next
        Dim ls_Folder As String
        ls_Folder = pFolderOrFileName.Trim
        ls_Folder = ls_Folder.Replace("\", "-")
        ls_Folder = ls_Folder.Replace("/", "-")
        ls_Folder = ls_Folder.Replace(":", " ")
        ls_Folder = ls_Folder.Replace("*", " ")
        ls_Folder = ls_Folder.Replace("?", " ")
        ls_Folder = ls_Folder.Replace("""", "")
        ls_Folder = ls_Folder.Replace("<", " ")
        ls_Folder = ls_Folder.Replace(">", " ")
        ls_Folder = ls_Folder.Replace("|", " ")
        ls_Folder = ls_Folder.Replace("'", " ")
        pFolderOrFileName = ls_Folder
        Return pFolderOrFileName
    End Function

    ''' <summary>
    ''' Always previews ("PV") with AppendFormula set to True. pFilterString is passed on to a ByRef
    ''' parameter that gp_PrintReportNET reassigns with its DoEncryptSafeMode output, so outside
    ''' batch mode the caller's filter variable is replaced after the call. The report path goes
    ''' through a local copy, so the caller's path is not changed.
    ''' </summary>
    Sub gp_PrintReportWithFilters(ByRef pReportFullPath As String, ByRef pFilterString As String, Optional ByVal strformulaName As String() = Nothing, Optional ByVal strformulaValue As String() = Nothing)
        Dim ls_formulaName As String()
        Dim ls_formulaValue As String()
        Dim li_FormulaCount As Short
        ls_formulaName = Nothing
        ls_formulaValue = Nothing
        li_FormulaCount = 0
        Try
            ls_formulaName = strformulaName
            ls_formulaValue = strformulaValue
            If ls_formulaName IsNot Nothing Then
                ' The formula count comes only from the length of the names array; the values
                ' array is passed as given and is expected to match it index for index.
                li_FormulaCount = ls_formulaName.Length
            End If
            Dim pReportPath As String = pReportFullPath

            Dim ls_Temp As String = ""
            ls_Temp = Path.GetFileNameWithoutExtension(pReportPath)
            Dim ls_ReportNameCleanly As String = ""
            ls_ReportNameCleanly = gf_CleanReportFilePathName(ls_Temp)
            ' Errors raised while the URL or popup script is being built are logged and not
            ' rethrown.
            gp_PrintReportNET("PV", pReportPath, pFilterString, li_FormulaCount, ls_formulaName, ls_formulaValue, "", True)
        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' This will be used to print reports in Batch Mode
    ''' </summary>
    Public Sub gp_PrintInBatchReportNET()
        ' Opens the context report landing page in a popup with BatchPrinting=True added. Nothing
        ' is sent when the current handler is not a Page.
        Dim strURL As String = gf_BuildReportCenterLandingPageURL(LandingModule.ContextReport)
        strURL = strURL & "&BatchPrinting=True"
        Dim page As Page = TryCast(HttpContext.Current.Handler, Page)
        If page IsNot Nothing Then
            ' ClientScriptManager registers a block only once per type and key, and every method
            ' in this module uses GetType(mdlReports) with "MyWin", so only the first popup
            ' registered during a request reaches the browser.
            page.ClientScript.RegisterClientScriptBlock(GetType(mdlReports), "MyWin", "<script language=Javascript> var RptWnd=window.open('" + strURL + "','Batch Invoice Templates','status=0,top=300,left=250,toolbar=0,height=800,scrollbars=0,resizable=0, width=1024');if(RptWnd!=null){RptWnd.focus()} </script>")
        End If
    End Sub
    ''' <summary>
    ''' This new method has been added to open the Report in the new ReportCenter application
    ''' </summary>
    ''' <param name="PRorPV"></param>
    ''' <param name="ls_ReportFile"></param>
    ''' <param name="ls_SelectionFormula"></param>
    ''' <param name="li_FormulaCount"></param>
    ''' <param name="arr_formulaName"></param>
    ''' <param name="arr_formulaValue"></param>
    ''' <param name="emailString"></param>
    ''' <param name="lb_AppendFormula"></param>
    ''' <param name="fs_ArchiveConnectString"></param>
    ''' <param name="pShowGroupTree"></param>
    ''' <param name="DsFilters"></param>
    ''' <param name="pGroupSelection"></param>
    ''' <param name="pEmailNoPreview"></param>
    ''' <param name="pPassParameter"></param>
    ''' <param name="pQueryID"></param>
    ''' <param name="pMemorizedRow"></param>
    ''' <param name="InvNum"></param>
    ''' <param name="pSyncSoftware"></param>
    ''' <param name="pBQSDataSetParamKey"></param>
    Sub gp_PrintReportNET(ByRef PRorPV As String, ByRef ls_ReportFile As String, ByRef ls_SelectionFormula As String, ByRef li_FormulaCount As Short, ByRef arr_formulaName() As String, ByRef arr_formulaValue() As String, ByRef emailString As String, ByRef lb_AppendFormula As Boolean, Optional ByVal fs_ArchiveConnectString As String = "", Optional ByVal pShowGroupTree As Boolean = False, Optional ByVal DsFilters As DataSet = Nothing, Optional ByRef pGroupSelection As String = "", Optional ByVal pEmailNoPreview As Boolean = False, Optional ByVal pPassParameter As Boolean = False, Optional ByVal pQueryID As String = "", Optional ByVal pMemorizedRow As DataRow = Nothing, Optional ByVal InvNum As String = "", Optional ByRef pSyncSoftware As String = "", Optional ByVal pBQSDataSetParamKey As String = "")
        ' Sends a report request to the report center: each piece is packed into one query string
        ' that is run through DoEncryptSafeMode, escaped, and appended to the context report
        ' landing URL, which then opens in a popup. In batch email mode the pieces are stored in
        ' session for gp_PrintReportNET_MultiInv instead, and in dashboard mode the URL is stored
        ' as a redirect target. The ByRef selection formula and email string are overwritten with
        ' their DoEncryptSafeMode output.
        Dim ls_ReportName As String = ""
        ls_ReportName = Path.GetFileNameWithoutExtension(ls_ReportFile)
        Dim ls_ReportNameCleanly As String = ""
        ' The cleaned report name becomes the popup window name, and a browser reuses an open
        ' window that has the same name.
        ls_ReportNameCleanly = gf_CleanReportFilePathName(ls_ReportName)
        Dim ls_formulaName, ls_formulaValue As String
        ls_formulaName = ""
        If arr_formulaName IsNot Nothing Then
            ' Arrays are flattened with "|", so {"A","B"} becomes "A|B". A name or value that
            ' itself contains "|" would shift every later pair on the side that splits them.
            ls_formulaName = Join(arr_formulaName, "|")
        End If
        ls_formulaValue = ""
        If arr_formulaValue IsNot Nothing Then
            ls_formulaValue = Join(arr_formulaValue, "|")
        End If
        ' In VB a string equals Nothing when it is Nothing or empty, so both cases fall back to a
        ' preview.
        Dim prEXport As String = If(PRorPV = Nothing, "PV", PRorPV)

        ' Accumulating mode: report, selection formula, email string and invoice number are
        ' appended with a trailing "|", so two calls for reports A and B leave ReportName as
        ' "A|B|". The formula count, names and values are overwritten, so only the last call's
        ' formulas remain for the batch.
        If gbAttachInvtoSingleEmail = True Or HttpContext.Current.Session("BatchInvoiceProcessing") = True Then
            'Avoid an error about null strings copied as array elements
            If HttpContext.Current.Session("ReportName") Is Nothing Then HttpContext.Current.Session("ReportName") = ""
            If HttpContext.Current.Session("SelectionFormula") Is Nothing Then HttpContext.Current.Session("SelectionFormula") = ""
            If HttpContext.Current.Session("FormulaCount") Is Nothing Then HttpContext.Current.Session("FormulaCount") = ""
            If HttpContext.Current.Session("FormulaName") Is Nothing Then HttpContext.Current.Session("FormulaName") = ""
            If HttpContext.Current.Session("FormulaValue") Is Nothing Then HttpContext.Current.Session("FormulaValue") = ""
            If HttpContext.Current.Session("pInvNumber") Is Nothing Then HttpContext.Current.Session("pInvNumber") = ""

            HttpContext.Current.Session("ReportName") += ls_ReportFile & "|"
            HttpContext.Current.Session("SelectionFormula") += ls_SelectionFormula & "|"
            HttpContext.Current.Session("FormulaCount") = li_FormulaCount
            HttpContext.Current.Session("FormulaName") = ls_formulaName
            HttpContext.Current.Session("FormulaValue") = ls_formulaValue
            HttpContext.Current.Session("EmailString") += emailString & "|"
            HttpContext.Current.Session("pInvNumber") += InvNum & "|"

            ' Returns before any encoding, popup or redirect; gp_PrintReportNET_MultiInv later
            ' encodes the accumulated values as a single query string.
            Exit Sub
        End If

        ' Each field is passed through DoEncryptSafeMode on its own before the whole query string
        ' is passed through again, and escaping comes last so that the output of both passes can
        ' travel as one query value.
        ls_SelectionFormula = DoEncryptSafeMode(ls_SelectionFormula)
        ls_formulaValue = DoEncryptSafeMode(ls_formulaValue)
        If emailString <> "" Then emailString = DoEncryptSafeMode(emailString)
        If InvNum <> "" Then InvNum = DoEncryptSafeMode(InvNum)

        Dim ls_url As String = ""
        ' The string begins with "&" so that it can be decoded and appended after existing
        ' parameters; Boolean values are written as "True" or "False".
        ls_url += "&PRorPV=" + prEXport & "&ReportName=" & DoEncryptSafeMode(ls_ReportFile) & "&SelectionFormula=" & ls_SelectionFormula
        ls_url += "&FormulaCount=" & li_FormulaCount & "&FormulaName=" & DoEncryptSafeMode(ls_formulaName) & "&FormulaValue=" & ls_formulaValue
        ls_url += "&EmailString=" & emailString & "&AppendFormula=" & lb_AppendFormula & "&pInvNumber=" & InvNum & "&pEmailNoPreview=" & pEmailNoPreview
        ls_url += "&pBQSDataSetParamKey=" & pBQSDataSetParamKey

        ls_url = DoEncryptSafeMode(ls_url)
        ' Escaping must follow the DoEncryptSafeMode call; done the other way round, the value
        ' would enter the URL unescaped.
        ls_url = Uri.EscapeDataString(ls_url)

        Dim finalURL As String = ""

        'to open context report directly from dashboard in report center
        If Not (HttpContext.Current.Session("FromHome") Is Nothing) AndAlso HttpContext.Current.Session("FromHome") = True Then

            finalURL = gf_BuildReportCenterLandingPageURL(LandingModule.ContextReport)
            finalURL += "&ReportCenterReportInfo=" & ls_url
            HttpContext.Current.Session("redirectURL") = finalURL & "&MemorizedDashboard=true"
            HttpContext.Current.Session("FromHome") = False
            Exit Sub
        End If

        finalURL = gf_BuildReportCenterLandingPageURL(LandingModule.ContextReport)

        finalURL &= "&ReportCenterReportInfo=" & ls_url

        ' When the handler is not a Page, such as a generic handler, no script is registered and
        ' the call has no visible effect.
        Dim page As Page = TryCast(HttpContext.Current.Handler, Page)

        'This Script Shall send email without preview by calling directly email report screen after processing report
        Dim ls_Height As String = "800"
        Dim ls_Width As String = "1024"

        ' Export modes are compared in upper case and get a small 500 by 150 window, while
        ' previews keep 1024 by 800.
        If (prEXport.ToUpper = "PDFEXPORT" OrElse prEXport.ToUpper = "EXCEL" OrElse prEXport.ToUpper = "DOC") Then
            ls_Height = "150"
            ls_Width = "500"
        End If

        ' EMAIL is compared with the original PRorPV exactly as written, including case, and gets
        ' a fixed 563 by 450 window without scrollbars.
        If Not page Is Nothing AndAlso PRorPV = "EMAIL" Then
            page.ClientScript.RegisterClientScriptBlock(GetType(mdlReports), "MyWin", "<script language=Javascript> var RptWnd=window.open('" & finalURL & "','" & ls_ReportNameCleanly & "','status=0,top=300,left=250,toolbar=0,height=450,scrollbars=0,resizable=0, width=563');if(RptWnd!=null){RptWnd.focus()} </script>")
        ElseIf Not page Is Nothing Then
            page.ClientScript.RegisterClientScriptBlock(GetType(mdlReports), "MyWin", "<script language=Javascript> var RptWnd=window.open('" & finalURL & "','" & ls_ReportNameCleanly & "','status=0,top=70,left=70,toolbar=0,height=" & ls_Height & ",scrollbars=1,resizable=1,width=" & ls_Width & "');if(RptWnd!=null){RptWnd.focus()} </script>")
        End If
    End Sub
    ''' <summary>
    ''' Ends a batch started by the accumulating branch of gp_PrintReportNET: it builds one EMAIL
    ''' request from the collected session values, clears them, and saves that request per client.
    ''' Calling with launchEmail False records a client and waits; a later call with True opens one
    ''' window for all of them. For example, clients "C1" (False) then "C2" (True) send batchClients
    ''' as "C1", Chr(254), "C2".
    ''' </summary>
    Public Sub gp_PrintReportNET_MultiInv(Optional ByVal clientID As String = "", Optional ByVal launchEmail As Boolean = True, Optional ByVal sendWithOutPreview As Boolean = False)
        Dim ls_url As String = ""
        ' Unlike the single-report path, the fields are not passed through DoEncryptSafeMode one
        ' by one; only the whole query string is, further down.
        ls_url &= "&PRorPV=EMAIL&ReportName=" & HttpContext.Current.Session("ReportName") & "&SelectionFormula=" & HttpContext.Current.Session("SelectionFormula")
        ls_url &= "&FormulaCount=" & HttpContext.Current.Session("FormulaCount") & "&FormulaName=" & HttpContext.Current.Session("FormulaName") & "&FormulaValue=" & HttpContext.Current.Session("FormulaValue")
        ls_url &= "&EmailString=" & HttpContext.Current.Session("EmailString") & "&AppendFormula=True&pInvNumber=" & HttpContext.Current.Session("pInvNumber")
        ls_url &= "&pEmailNoPreview=" & sendWithOutPreview
        ' The accumulators are cleared before the rest runs, so the next batch starts empty even
        ' when no window is opened below.
        HttpContext.Current.Session("ReportName") = Nothing
        HttpContext.Current.Session("SelectionFormula") = Nothing
        HttpContext.Current.Session("FormulaCount") = Nothing
        HttpContext.Current.Session("FormulaName") = Nothing
        HttpContext.Current.Session("FormulaValue") = Nothing
        HttpContext.Current.Session("EmailString") = Nothing
        HttpContext.Current.Session("pInvNumber") = Nothing
        ls_url = Uri.EscapeDataString(DoEncryptSafeMode(ls_url))
        Dim page As Page = TryCast(HttpContext.Current.Handler, Page)

        Dim strNewReportCenterURL As String = gf_BuildReportCenterLandingPageURL(LandingModule.ContextReport)

        'Storing Client ids to session which needed to iterate over them to create print outs
        If clientID <> "" Then
            If HttpContext.Current.Session("BatchClients") Is Nothing Or HttpContext.Current.Session("BatchClients") = "" Then
                HttpContext.Current.Session("BatchClients") = clientID
                ' Each client's request is saved as a setting keyed by its ID, so the report
                ' center can fetch every client's parameters from the list in batchClients.
                gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "BATCH_CLIENT_INVOICE_PARAMS_" & clientID, ls_url, True, HttpContext.Current.Session("gs_UserID").ToString, False)
            Else
                ' Chr(254) separates client IDs in the session list and in the query string built
                ' below.
                HttpContext.Current.Session("BatchClients") += Chr(254) & clientID
                gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "BATCH_CLIENT_INVOICE_PARAMS_" & clientID, ls_url, True, HttpContext.Current.Session("gs_UserID").ToString, False)
            End If
        End If

        strNewReportCenterURL += "&InvToSingleMail=True&batchClients=" & HttpContext.Current.Session("BatchClients")
        If Not HttpContext.Current.Session("BatchToSel") Is Nothing AndAlso HttpContext.Current.Session("BatchToSel") <> "" Then
            strNewReportCenterURL += "&FromBatch=" & HttpContext.Current.Session("BatchToSel")
        End If
        If Not page Is Nothing Then
            If launchEmail Then
                ' Resetting these flags returns gp_PrintReportNET to immediate mode; the reset
                ' happens only when a page exists and launchEmail is True, so otherwise batch mode
                ' stays on.
                HttpContext.Current.Session("BatchClients") = Nothing
                HttpContext.Current.Session("BatchInvoiceProcessing") = False
                gbAttachInvtoSingleEmail = False
                page.ClientScript.RegisterClientScriptBlock(GetType(mdlReports), "MyWin", "<script language=Javascript> var RptWnd=window.open('" + strNewReportCenterURL + "','Email Multiple Invoice','status=0,top=300,left=250,toolbar=0,height=450,scrollbars=0,resizable=0, width=563,scrollbars=0,resizable=0');if(RptWnd!=null){RptWnd.focus()} </script>")
            End If
        End If
    End Sub
    ''' <summary>
    ''' This function builds the Context Report Screen URL to be called into BQReportCenter Screen
    ''' </summary>
    ''' <returns>Context Report Screen Final URL</returns>
    ''' <remarks></remarks>
    Public Function gf_BuildReportCenterLandingPageURL(ByVal pLandingModule As LandingModule) As String
        ' Composes the report center entry URL: the base address, a LoadApp value taken from the
        ' module, and one ReportCenterConfigInfo value that carries the connection string, user,
        ' culture and paths, passed through DoEncryptSafeMode and escaped. The result always
        ' contains a query string, so callers add more parameters with "&". Example shape:
        ' base?LoadApp=ContextReport&ReportCenterConfigInfo=escaped-value.
        Dim strNewReportCenterURL As String = ""
        strNewReportCenterURL = gf_GetReportCenterAppURL()

        Dim sqlconnectstring As String = ""
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' The SQL provider sends the native connection string and any other provider sends the
            ' general one; the choice follows the same session provider flag that the SQL dialect
            ' checks use.
            sqlconnectstring = HttpContext.Current.Session("gs_ConnectStringSQLNative")
        Else
            sqlconnectstring = HttpContext.Current.Session("gs_ConnectString")
        End If

        ' The connection string is passed through DoEncryptSafeMode and escaped here, then again
        ' as part of the config block below, so the receiving page must undo both layers.
        sqlconnectstring = Uri.EscapeDataString(DoEncryptSafeMode(sqlconnectstring))

        'pass the selected language
        Dim currentCulture As String = CultureInfo.CurrentCulture.Name

        'Encrypting the LogInName (the report centre uses no password, so none goes into the URL)
        Dim pLoginName As String = Uri.EscapeDataString(DoEncryptSafeMode(HttpContext.Current.Session("gs_UserID")))

        ' Key names form the contract with the receiving page, so renaming one, including
        ' ProductFalvor, changes what the report center is sent.
        Dim ls_CStr As String = "&DataProvider=" & HttpContext.Current.Session("gs_DataProvider") & "&DBConString=" & sqlconnectstring & "&IsSecurityOn=" & HttpContext.Current.Session("gb_SecurityOn") & "&UserID=" & pLoginName
        ls_CStr &= "&currentCulture=" & currentCulture & "&FileAttachmentPath=" & HttpContext.Current.Session("LinkedFilePath") & "&DBID=" & HttpContext.Current.Session("DBID") & "&ReportExportsPath=" & HttpContext.Current.Session("gs_ReportExportsPath")
        ls_CStr += "&ProductFalvor=" & HttpContext.Current.Session("gs_ProdFlavor") & "&IsEvalMode=" & HttpContext.Current.Session("InEvalMode")
        ls_CStr = Uri.EscapeDataString(DoEncryptSafeMode(ls_CStr))

        Dim urlAppend As String = String.Empty
        If pLandingModule = LandingModule.ReportCenter Then
            If HttpContext.Current.Session("Mode") = "HOST" Then
                ' In HOST mode the session's HostQueryString is appended raw after LoadApp, with
                ' no escaping.
                urlAppend = strNewReportCenterURL & "?LoadApp=ReportCenter&" & HttpContext.Current.Session("HostQueryString")
            Else
                urlAppend = strNewReportCenterURL + "?LoadApp=ReportCenter"
            End If
        ElseIf pLandingModule = LandingModule.ContextReport Then
            If HttpContext.Current.Session("Mode") = "HOST" Then
                urlAppend = strNewReportCenterURL & "?LoadApp=ContextReport&" & HttpContext.Current.Session("HostQueryString")
            Else
                urlAppend = strNewReportCenterURL + "?LoadApp=ContextReport"
            End If
        ElseIf pLandingModule = LandingModule.Statements Then
            If HttpContext.Current.Session("Mode") = "HOST" Then
                urlAppend = strNewReportCenterURL & "?LoadApp=Statements&" & HttpContext.Current.Session("HostQueryString")
            Else
                urlAppend = strNewReportCenterURL + "?LoadApp=Statements"
            End If
        ElseIf pLandingModule = LandingModule.CheckAlignment Then
            If HttpContext.Current.Session("Mode") = "HOST" Then
                urlAppend = strNewReportCenterURL & "?LoadApp=CheckAlignment&" & HttpContext.Current.Session("HostQueryString") & "&CheckStyle=" & System.Uri.EscapeDataString(HttpContext.Current.Session("CheckStyle"))
            Else
                urlAppend = strNewReportCenterURL + "?LoadApp=CheckAlignment&CheckStyle=" & System.Uri.EscapeDataString(HttpContext.Current.Session("CheckStyle"))
            End If
        End If

        urlAppend &= "&ReportCenterConfigInfo=" & ls_CStr
        strNewReportCenterURL = urlAppend
        Return strNewReportCenterURL
    End Function
    'this method could be used to return the application URL dynamically.
    'reads from 1-settings table 2-application settings 3-request url
    Public Function gf_GetReportCenterAppURL() As String
        Dim pReportCenterURL As String = String.Empty
        If HttpContext.Current.Session("Mode") = "HOST" Then
            Dim req = HttpContext.Current.Request
            Dim appPath = HttpRuntime.AppDomainAppVirtualPath
            If String.IsNullOrWhiteSpace(appPath) Then appPath &= "/"
            Dim appUrl = String.Format("{0}://{1}{2}", req.Url.Scheme, req.Url.Authority, appPath)

            pReportCenterURL = appUrl + "/ReportCenter/Default.aspx"
        Else
            ' A failure while deriving the address is ignored, and the empty default then goes to
            ' the setting lookup.
            Try
                Dim req = HttpContext.Current.Request
                Dim appPath = HttpRuntime.AppDomainAppVirtualPath
                If String.IsNullOrWhiteSpace(appPath) Then appPath &= "/"
                Dim appUrl = String.Format("{0}://{1}{2}", req.Url.Scheme, req.Url.Authority, appPath)

                pReportCenterURL = appUrl + "/ReportCenter/Default.aspx"

            Catch ex As Exception

            End Try

            'Read from the dbSetting table
            HttpContext.Current.Session("ReportCenterURL") = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "REPORTCENTER_URL", pReportCenterURL, False, "", False)
            If HttpContext.Current.Session("ReportCenterURL") = "" Then
                Dim cnWebSetting As String = Nothing

                cnWebSetting = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ReportCenterAppURL", HttpContext.Current.Session("gs_SettingPath"))
                ' The application setting is used only when it is non-blank after trimming;
                ' otherwise the address is derived from the request once more.
                If cnWebSetting.Trim <> "" Then
                    pReportCenterURL = cnWebSetting
                Else
                    Dim req = HttpContext.Current.Request
                    Dim appPath = HttpRuntime.AppDomainAppVirtualPath
                    If String.IsNullOrWhiteSpace(appPath) Then appPath &= "/"
                    Dim appUrl = String.Format("{0}://{1}{2}", req.Url.Scheme, req.Url.Authority, appPath)

                    pReportCenterURL = appUrl + "/ReportCenter/Default.aspx"
                End If
            Else
                pReportCenterURL = HttpContext.Current.Session("ReportCenterURL")
            End If
        End If

        Return pReportCenterURL
    End Function
    ''' <summary>
    ''' This function is launching the ReportCenter Application 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub gp_LaunchReportCenterApplication(Optional ByVal isContextReport As Boolean = False)
        ' Routes a request by its LoadApp query value, compared without regard to case, to the
        ' matching landing URL. Response.Redirect with True ends the response, so no code after a
        ' redirect runs. With no LoadApp, a redirect happens only when isContextReport is True.
        Dim strNewReportCenterURL As String = ""
        If Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.QueryString("LoadApp")) Then
            If HttpContext.Current.Request.QueryString("LoadApp").ToUpper = "REPORTCENTER" Then
                ' Only the REPORTCENTER branch checks that the session's stored ID matches the
                ' live session ID before redirecting.
                If HttpContext.Current.Session("ID") <> HttpContext.Current.Session.SessionID Then
                    Dim pLoginURL As String = ConfigurationManager.AppSettings("WSURL2").ToString
                    ' When the HostMode app setting is present and True, the timeout message is
                    ' built without a login address; otherwise it points to WSURL2.
                    If Not ConfigurationManager.AppSettings("HostMode") Is Nothing _
AndAlso CType(ConfigurationManager.AppSettings("HostMode"), Boolean) = True Then
                        gp_DisplaySessionTimeOutMessage("")
                    Else
                        gp_DisplaySessionTimeOutMessage(pLoginURL)
                    End If
                    HttpContext.Current.Response.Write(gs_SessionExpireMessage)
                    ' Response.End stops the request here, so the redirect below does not run for
                    ' an expired session.
                    HttpContext.Current.Response.End()
                End If
                strNewReportCenterURL = gf_BuildReportCenterLandingPageURL(LandingModule.ReportCenter)
                HttpContext.Current.Response.Redirect(strNewReportCenterURL, True)
            ElseIf HttpContext.Current.Request.QueryString("LoadApp").ToUpper = "STATEMENTS" Then
                strNewReportCenterURL = gf_BuildReportCenterLandingPageURL(LandingModule.Statements)
                HttpContext.Current.Response.Redirect(strNewReportCenterURL, True)
            ElseIf HttpContext.Current.Request.QueryString("LoadApp").ToUpper = "CONTEXTREPORT" Then
                strNewReportCenterURL = gf_BuildReportCenterLandingPageURL(LandingModule.ContextReport)
                HttpContext.Current.Response.Redirect(strNewReportCenterURL, True)
            End If
        Else
            If isContextReport Then
                strNewReportCenterURL = gf_BuildReportCenterLandingPageURL(LandingModule.ContextReport)
                HttpContext.Current.Response.Redirect(strNewReportCenterURL, True)
            End If

        End If
    End Sub

    Sub gp_OpenReport(ByVal ReportName As String, ByVal Session As System.Web.SessionState.HttpSessionState, ByVal Page1 As System.Web.UI.Page, Optional ByVal ChangePath As Boolean = False, Optional ByVal FiltersEnabled As Boolean = False)
        ' Any report other than IR or BR, in any letter case, clears the CalledFrom markers set by
        ' earlier screens.
        If ReportName.ToUpper <> "IR" And ReportName.ToUpper <> "BR" Then
            Session("CalledFrom") = Nothing
            Session("TempCalledFrom") = Nothing
        End If

        HttpContext.Current.Session("currentReport") = Nothing
        Session("Report_Name") = ReportName
        Dim lg_ReportGuid As Guid
        lg_ReportGuid = Guid.NewGuid()
        ' A GUID's default text contains hyphens, so the loop condition below is always True and
        ' its body runs exactly once. One pass removes every listed character, including & and +,
        ' so "A&B" followed by the GUID becomes "AB" plus 32 hex digits.
        ReportName = ReportName & lg_ReportGuid.ToString()
        'if page is launched from the SaveReportFilters then pass a value to the report screen
        If FiltersEnabled = True Then
            ' Opening from saved filters marks the report as not coming from the navigator, and
            ' any other call marks it as coming from the navigator.
            Session("ReportFromNavigator") = False
        Else
            Session("ReportFromNavigator") = True
        End If
        Do While InStr(ReportName, " ") Or InStr(ReportName, "(") Or InStr(ReportName, ")") Or InStr(ReportName, "-") Or InStr(ReportName, ",")
            ReportName = Replace(ReportName, " ", "")
            ReportName = Replace(ReportName, "(", "")
            ReportName = Replace(ReportName, ")", "")
            ReportName = Replace(ReportName, "-", "")
            ReportName = Replace(ReportName, ",", "")
            ReportName = Replace(ReportName, "-", "")
            ReportName = Replace(ReportName, "&", "")
            ReportName = Replace(ReportName, "+", "")
        Loop
        Dim ls_SelectionFormula As String = ""
        Dim ls_FormulaValue As String = ""
        Dim li_IsRTF As Boolean = True
        Dim ls_FormulaName(0), ls_FormulaValueArray(0) As String
        ' Previews the name stored in Report_Name with no formulas: the count is 0 and both arrays
        ' have a single element that holds Nothing.
        gp_PrintReport("PV", Session("Report_Name"), "", 0, ls_FormulaName, ls_FormulaValueArray, "", False)
    End Sub
    ''' <summary>
    ''' This method will be used to return the desired report path on the fly
    ''' </summary>
    ''' <param name="reportFileName"></param>
    ''' <returns></returns>
    Public Function gp_GetPathofReportFile(ByVal reportFileName As String) As String

        ' Searches the subfolders of the session's ReportsPath recursively and returns the folder
        ' that holds the first file whose name equals reportFileName, or an empty string if there
        ' is none. Files placed directly in ReportsPath are never matched, because only subfolders
        ' are enumerated. When the same name appears twice, the first one the file system
        ' enumerates wins.
        Dim myAppDir As New DirectoryInfo(HttpContext.Current.Session("ReportsPath"))
        ' retrieve the sub-folders one by one
        For Each fld As DirectoryInfo In myAppDir.EnumerateDirectories("*") 'Enumerates the sub-folders in directory. 
            Try
                ' An error while walking one subfolder is logged and ends the search in that
                ' subfolder only; the outer loop goes on to the next one.
                For Each fi As FileInfo In fld.EnumerateFiles("*", SearchOption.AllDirectories)
                    Try
                        If fi.Name = reportFileName Then
                            ' DirectoryName is the containing folder without the file name and
                            ' without a trailing separator, so callers add the separator and file
                            ' name themselves.
                            Return fi.DirectoryName
                        End If

                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    End Try
                Next


            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        Next

        ' An empty result means no subfolder held the file; an error while listing ReportsPath
        ' itself is not caught here and goes to the caller.
        Return ""
    End Function

End Module
