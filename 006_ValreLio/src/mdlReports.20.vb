Imports System.Web.Hosting
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.SqlClient

Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Module mdlReports
#Region "Procedures"

#End Region
    Private Sub gp_EnsureReportExportFolder()
        Dim sFolder As String = "ReportExports"
        sFolder = HttpContext.Current.Request.PhysicalApplicationPath & "ReportExports"
        If Directory.Exists(sFolder) = False Then
            Try
                Dim oDir As DirectoryInfo = Directory.CreateDirectory(sFolder)
                gp_ApplyFolderPermission(oDir)
            Catch ex As Exception

            End Try
        Else
            Try
                Dim oDi As New DirectoryInfo(sFolder)
                Dim Fi As FileInfo
                For Each Fi In oDi.GetFiles("*.*")
                    If (Now() - Fi.CreationTime).Days > 2 Then
                        Fi.Delete()
                    End If
                Next

            Catch ex As Exception

            End Try
        End If
    End Sub

    '' ''Exports the report to disk in the requested format
    Public Function gf_ConvertToExportFormat(ByVal pRpt As ReportDocument, ByVal pFormat As String) As Boolean
        Dim lsRptExpFolderPath As String
        Dim loDiskOption As DiskFileDestinationOptions = ExportOptions.CreateDiskFileDestinationOptions
        Dim loExportOpt As New ExportOptions
        Dim lsFileName As String
        Dim lsReportExp As String
        Dim lsEasyName As String
        lsFileName = ""

        gp_EnsureReportExportFolder()
        If pFormat = "" Then pFormat = "PDF"
        Try
            lsRptExpFolderPath = gf_GetReportExportsPhysicalFolderPath(False)
            lsReportExp = System.IO.Path.GetFileName(pRpt.FileName)
            lsEasyName = IO.Path.GetFileNameWithoutExtension(lsReportExp)
            lsEasyName = lsEasyName & "_" & Guid.NewGuid.ToString()
            Dim sInvoiceNum As String = ""
            Dim seperator() As String = New String() {"AND"}
            If pRpt.RecordSelectionFormula.ToUpper().Split(seperator, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then
                If pRpt.RecordSelectionFormula.ToUpper().Split(seperator, StringSplitOptions.RemoveEmptyEntries)(0).Split("=").Length > 1 Then
                    sInvoiceNum = pRpt.RecordSelectionFormula.ToUpper().Split(seperator, StringSplitOptions.RemoveEmptyEntries)(0).Split("=")(1)
                End If
            End If
            Dim sCustomPdfName As String
            sCustomPdfName = fp_GetPDFInvoiceAttachmentSetting(sInvoiceNum)
            If sCustomPdfName <> "" Then
                lsEasyName = fp_RemoveSpecialCharactersFileName(sCustomPdfName)
            End If
            Select Case pFormat
                Case "PDF", "PDFEXPORT"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".pdf"

                    Dim loPDFOption As PdfRtfWordFormatOptions = ExportOptions.CreatePdfFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.PortableDocFormat
                Case "EXCEL"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".xls"
                    Dim loXLSOption As ExcelFormatOptions = ExportOptions.CreateExcelFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.Excel
                Case "DOC"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".doc"
                    Dim loDOCOption As PdfRtfWordFormatOptions = ExportOptions.CreatePdfRtfWordFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.WordForWindows
                Case "RTF"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".rtf"
                    Dim loRTFOption As EditableRTFExportFormatOptions = ExportOptions.CreateEditableRTFExportFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.RichText
                Case "CSV"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".csv"
                    Dim loCSVOption As CharacterSeparatedValuesFormatOptions = ExportOptions.CreateCharacterSeparatedValuesFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.CharacterSeparatedValues
                Case "XML"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".xml"
                    Dim loXMLOption As XmlExportFormatOptions = ExportOptions.CreateXmlExportFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.Xml
            End Select
            If Not HttpContext.Current.Session("BatchOnInvoiceTemplates") Is Nothing AndAlso HttpContext.Current.Session("BatchOnInvoiceTemplates") = True Then
                HttpContext.Current.Session("BatchPDF_Files") += lsFileName & Chr(254)
            End If
            HttpContext.Current.Session("FilenameWithoutExtension") = lsEasyName
            pRpt.Export(loExportOpt)
        Catch loEx As Exception
        End Try
    End Function

    Private Function fp_RemoveSpecialCharactersFileName(ByVal fileName As String)
        Dim invalidCharacters As Char() = New Char(7) {"\"c, "/"c, ":"c, "*"c, "?"c, "<"c, ">"c, "|"c}

        For Each character As Char In invalidCharacters
            If fileName.Contains(character) Then
                fileName = fileName.Replace(character, "")
            End If
        Next

        If gf_GetBrowserName() = "Firefox" Then
            fileName = fileName.Replace(" ", "")
        End If

        Return fileName
    End Function

    Private Function gp_IsInvoiceNumExists(ByVal pInvNum As String) As Boolean

        Dim ls_sql As String

        ls_sql = "SELECT COUNT(*) FROM " _
        & "TransactionTable " _
        & "WHERE TransactionInvNum='" & pInvNum.Replace("'", "") & "';"

        If gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("CnGlobal")) = "0" Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Function fp_GetPDFInvoiceAttachmentSetting(ByVal pInvNumber As String) As String
        Dim sCompanyName As String = HttpContext.Current.Session("gs_CoName")
        Dim lsProjectID As String
        Dim lsInvAmt As String
        Dim lsInvDate As String
        Dim lsClntCompany As String
        Dim lsUserName As String
        Dim lsEmailFromSMTPSettings As String
        Dim lsCusID As String
        Dim lsClientName As String
        Dim lsProjManager As String
        Dim lsProjManagerID As String
        Dim lsClientManager As String
        Dim lsClientManagerID As String
        Dim lsClntMngr As String
        Dim lsSetting As String
        lsSetting = ""
        lsEmailFromSMTPSettings = ""
        lsUserName = ""
        lsClntMngr = ""
        If pInvNumber = String.Empty OrElse gp_IsInvoiceNumExists(pInvNumber) = False Then
            Return ""
        End If

        Try
            lsEmailFromSMTPSettings = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
            If lsEmailFromSMTPSettings <> "" Then
                lsUserName = ""
            Else
                lsUserName = HttpContext.Current.Session("gs_UserID")
            End If
            lsSetting = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), "EMAIL_ATTACHMENT_INV", "", False, lsUserName, False)
            If lsSetting = "" Then
                Return ""
            End If

            If HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then

                lsClntMngr = gf_ExecuteQueryScalar("SELECT EmpFName + ' ' + EmpLName FROM " & _
            "Employee WHERE EmployeeID='" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", HttpContext.Current.Session("CnGlobal"))

            Else
                lsClntMngr = "SUPERVISOR"

            End If

            Dim rsInv As IDataReader = Nothing

            Dim lsSQL As String = ""
            Dim lsClntName As String = ""
            lsProjectID = ""
            Dim lsProjectName As String = ""
            lsProjManager = ""
            lsCusID = ""
            lsClientName = ""
            lsClntCompany = ""
            lsInvAmt = ""
            lsInvDate = ""
            lsClientManagerID = ""
            lsClientManager = ""
            lsProjManagerID = ""

            Dim lsJoinedInvoice As String = ""

            Dim lsClntManager As String = ""


            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then

                lsClntName = "ISNULL(MAX(ClientFName) + ' ','') + ISNULL(MAX(ClientLName),'') AS ClientName, " _
                & "ISNULL(MAX(EmpFName) + ' ','')+ ISNULL(MAX(EmpLName),'') AS ProjectManager"
                lsClntManager += " ISNULL(MAX(CliEmpFName) + ' ','')+ ISNULL(MAX(CliEmpLName),'') AS ClientManager"
            Else

                lsClntName = "IIF(ISNULL(MAX(ClientFName)),'',MAX(ClientFName) + ' ') + IIF(ISNULL(MAX(ClientLName)),'',MAX(ClientLName)) AS ClientName," _
               & "IIF(ISNULL(MAX(EmpFName)),'',MAX(EmpFName) + ' ') + IIF(ISNULL(MAX(EmpLName)),'',MAX(EmpLName)) AS ProjectManager"
                lsClntManager += " IIF(ISNULL(MAX(CliEmpFName)),'',MAX(CliEmpFName) + ' ') + IIF(ISNULL(MAX(CliEmpLName)),'',MAX(CliEmpLName)) AS ClientManager"

            End If
            lsSQL = "SELECT MAX(Project.ProjectID) AS ProjectID ,MAX(Project.ProjectName) AS ProjectName,"
            lsSQL += " MAX(Cli.ClientID) AS ClientID," & lsClntName & "," & lsClntManager & ",MAX(Cli.ClientCompany) AS ClientCompany,"
            lsSQL += " SUM(TransactionInvBillAmt) AS InvoiceAmount,MAX(TransactionTable.InvoiceDate) AS InvoiceDate,"
            lsSQL += " MAX(Cli.EmployeeID) AS ClientManagerID, MAX(Project.EmployeeID) AS ProjectManagerID "
            lsSQL += " ,MAX(TransactionJointInv) AS JointInv "
            lsSQL += " FROM ((Project "
            lsSQL += "INNER JOIN TransactionTable ON TransactionTable.ProjectID=Project.ProjectID) INNER JOIN "
            lsSQL += "(SELECT C.*,E.EmpFName  AS CliEmpFName , E.EmpLName  as CliEmpLName FROM Client C LEFT JOIN Employee E ON C.EmployeeID=E.EmployeeID) Cli"
            lsSQL += " ON Project.ClientID=Cli.ClientID) INNER JOIN Employee ON Project.EmployeeID=Employee.EmployeeID  "

            lsSQL += " WHERE TransactionInvNum='" & pInvNumber.Replace("'", "") & "' AND PayID IS NULL;"
            Try
                rsInv = gf_ExecuteReader(lsSQL, HttpContext.Current.Session("CnGlobal"))

                While rsInv.Read
                    If Not IsDBNull(rsInv("ProjectID")) Then
                        lsProjectID = rsInv("ProjectID").ToString()
                    End If
                    If Not IsDBNull(rsInv("ProjectName")) Then
                        lsProjectName = rsInv("ProjectName").ToString()
                    End If
                    If Not IsDBNull(rsInv("ProjectManager")) Then
                        lsProjManager = rsInv("ProjectManager").ToString()
                    End If
                    If Not IsDBNull(rsInv("ProjectManagerID")) Then
                        lsProjManagerID = rsInv("ProjectManagerID").ToString()
                    End If
                    If Not IsDBNull(rsInv("ClientID")) Then
                        lsCusID = rsInv("ClientID").ToString()
                    End If
                    If Not IsDBNull(rsInv("ClientName")) Then
                        lsClientName = rsInv("ClientName").ToString()
                    End If
                    If Not IsDBNull(rsInv("ClientCompany")) Then
                        lsClntCompany = rsInv("ClientCompany").ToString()
                    End If
                    If Not IsDBNull(rsInv("ClientManager")) Then
                        lsClientManager = rsInv("ClientManager").ToString()
                    End If
                    If Not IsDBNull(rsInv("ClientManagerID")) Then
                        lsClientManagerID = rsInv("ClientManagerID").ToString()
                    End If
                    If Not IsDBNull(rsInv("InvoiceAmount")) Then
                        lsInvAmt = rsInv("InvoiceAmount").ToString()
                    End If
                    If Not IsDBNull(rsInv("InvoiceDate")) Then
                        lsInvDate = CDate(rsInv("InvoiceDate").ToString()).Date
                    End If
                    If Not IsDBNull(rsInv("JointInv")) Then
                        lsJoinedInvoice = rsInv("JointInv").ToString()
                    End If
                End While
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
            Finally
                gp_CloseReader(rsInv)
            End Try

            If lsJoinedInvoice <> "" Then
                If lsJoinedInvoice <> "0" Then
                    lsSetting = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), "EMAIL_ATTACHMENT_JINV", "", False, lsUserName, False)
                End If
            End If
            If lsSetting.Contains("{PROJECTID") AndAlso (lsJoinedInvoice = "" OrElse lsJoinedInvoice = "0") Then
                lsSetting = lsSetting.Replace("{PROJECTID}", lsProjectID.Replace(":", " "))
            ElseIf lsJoinedInvoice = "-1" OrElse lsJoinedInvoice = "1" Then
                lsSetting = lsSetting.Replace("{PROJECTID}", "")
            End If
            If lsSetting.Contains("{PROJECTNAME") AndAlso (lsJoinedInvoice = "" OrElse lsJoinedInvoice = "0") Then
                lsSetting = lsSetting.Replace("{PROJECTNAME}", lsProjectName)
            ElseIf lsJoinedInvoice = "-1" OrElse lsJoinedInvoice = "1" Then
                lsSetting = lsSetting.Replace("{PROJECTNAME}", "")
            End If
            If lsSetting.Contains("{PROJECTMANAGER") Then
                lsSetting = lsSetting.Replace("{PROJECTMANAGER}", lsProjManager)
            End If
            If lsSetting.Contains("{PROJECTMANAGERID") Then
                lsSetting = lsSetting.Replace("{PROJECTMANAGERID}", lsProjManagerID)
            End If
            If lsSetting.Contains("{CLIENTID") Then
                lsSetting = lsSetting.Replace("{CLIENTID}", lsCusID)
            End If
            If lsSetting.Contains("{CLIENTNAME") Then
                lsSetting = lsSetting.Replace("{CLIENTNAME}", lsClientName)
            End If
            If lsSetting.Contains("{CLIENTCOMPANY") Then
                lsSetting = lsSetting.Replace("{CLIENTCOMPANY}", lsClntCompany)
            End If
            If lsSetting.Contains("{CLIENTMANAGER") Then
                lsSetting = lsSetting.Replace("{CLIENTMANAGER}", lsClientManager)
            End If
            If lsSetting.Contains("{CLIENTMANAGERID") Then
                lsSetting = lsSetting.Replace("{CLIENTMANAGERID}", lsClientManagerID)
            End If
            If lsSetting.Contains("{INVOICE_NUMBER") Then
                lsSetting = lsSetting.Replace("{INVOICE_NUMBER}", pInvNumber.Trim().Replace("'", ""))
            End If
            If lsSetting.Contains("{INVOICE_AMOUNT") Then
                lsSetting = lsSetting.Replace("{INVOICE_AMOUNT}", lsInvAmt)
            End If
            If lsSetting.Contains("{INVOICE_DATE") Then
                lsSetting = lsSetting.Replace("{INVOICE_DATE}", lsInvDate)
            End If
            If lsSetting.Contains("{TODAY_DATE") Then
                lsSetting = lsSetting.Replace("{TODAY_DATE}", Today())
            End If
            If lsSetting.Contains("{CURRENT_TIME") Then
                lsSetting = lsSetting.Replace("{CURRENT_TIME}", Now().ToShortTimeString().Replace(":", " "))
            End If
            If lsSetting.Contains("{LOGGED_USER_NAME") Then
                lsSetting = lsSetting.Replace("{LOGGED_USER_NAME}", lsClntMngr)
            End If
            If lsSetting.Contains("{COMPANY_NAME") Then
                lsSetting = lsSetting.Replace("{COMPANY_NAME}", sCompanyName)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try
        If lsSetting <> "" Then
            lsSetting = lsSetting.Replace("/", "-")
        End If
        Return lsSetting
    End Function

    Private Sub gp_SendReportMail(ByVal pReportDoc As ReportDocument, ByVal pFormat As String, ByVal pTo As String, ByVal pSubject As String, Optional ByVal InvoiceNum As String = "", Optional ByVal ReportType As String = "REPORT", Optional ByVal OpenGlobalEmailForm As Boolean = False, Optional ByVal pFromStatements As Boolean = False)
        Dim lsReportExp As String
        Dim lsRptEasyName As String
        Dim lsEasyName As String
        Dim lsSQL As String
        Dim sDefaultFileName As String
        Try
            lsEasyName = ""
            lsReportExp = ""
            lsSQL = ""
            sDefaultFileName = ".pdf"

            Select Case pFormat
                Case "PDF"
                    pFormat = "0"
                Case "EXCEL"
                    pFormat = "1"
                    sDefaultFileName = ".xls"
                Case "WORD"
                    pFormat = "2"
                    sDefaultFileName = ".doc"
            End Select
            If gbAttachInvtoSingleEmail = True Then
                g_ReportObject.Add(pReportDoc)
                HttpContext.Current.Session("EmailTo") = pTo
            Else
                lsReportExp = pReportDoc.FileName.Substring(pReportDoc.FileName.LastIndexOf("\") + 1)
                lsEasyName = pReportDoc.FileName.Substring(pReportDoc.FileName.LastIndexOf("\") + 1, pReportDoc.FileName.LastIndexOf(".") - 1 - pReportDoc.FileName.LastIndexOf("\")) & sDefaultFileName
                lsRptEasyName = ""
                lsSQL = "SELECT ReportName FROM ReportList " & _
                "WHERE ReportFileName = '" & lsReportExp.Replace("'", "''") & "';"

                lsRptEasyName = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("CnGlobal"))
                Dim lsExportType As String = ""

                'Use unique key for each invoice report added to an attachment
                HttpContext.Current.Session("UniqueKeyInvoice") += 1 'for each report increment
                Dim lsUniqueKey As String = "TempSession" & HttpContext.Current.Session("UniqueKeyInvoice")
                Dim lsReportFullFileName As String = ""

                If pReportDoc.FileName <> "" Then
                    lsReportFullFileName = pReportDoc.FileName.Substring(pReportDoc.FileName.LastIndexOf("\") + 1)
                    HttpContext.Current.Session("RptInEmail") = pReportDoc
                    HttpContext.Current.Session(lsUniqueKey) = pReportDoc
                Else
                    lsReportFullFileName = CType(HttpContext.Current.Session("currentReport"), ReportDocument).FileName.Substring(CType(HttpContext.Current.Session("currentReport"), ReportDocument).FileName.LastIndexOf("\") + 1)
                    HttpContext.Current.Session("RptInEmail") = CType(HttpContext.Current.Session("currentReport"), ReportDocument)
                End If
                If OpenGlobalEmailForm = True Then
                    If pFromStatements Then
                        HttpContext.Current.Response.Write("<script language=Javascript>var nwnd=window.open('frmGlobalEmail.aspx?EmailType=" & pFormat & "&EasyName=" & lsRptEasyName & "&FileName=" _
                        & lsEasyName.Replace(".pdf", "").Replace(".xls", "") & "&ReportDoc=" & lsUniqueKey & "&EmailTo=" & pTo & "&pSubject=" & pSubject & "&pInvNumber=" _
                          & InvoiceNum & "&pReportType=INVOICE&FullFileName=" _
                         & lsReportFullFileName & "&isFromStatements=true" _
                          & "','', 'status=0,top=300,left=250,toolbar=0,height=500,scrollbars=0,resizable=0, width=600,scrollbars=0,resizable=0');</script>")
                    Else
                        HttpContext.Current.Response.Write("<script language=Javascript>var nwnd=window.open('frmGlobalEmail.aspx?EmailType=" & pFormat & "&EasyName=" & lsRptEasyName & "&FileName=" _
            & lsEasyName.Replace(".pdf", "").Replace(".xls", "") & "&ReportDoc=" & lsUniqueKey & "&EmailTo=" & pTo & "&pSubject=" & pSubject & "&pInvNumber=" _
              & InvoiceNum & "&pReportType=INVOICE&FullFileName=" _
             & lsReportFullFileName _
                              & "','', 'status=0,top=300,left=250,toolbar=0,height=500,scrollbars=0,resizable=0, width=600,scrollbars=0,resizable=0');</script>")
                    End If
                Else
                    HttpContext.Current.Server.Transfer("ReportCenter/frmGlobalEmail.aspx?EmailType=" & pFormat & "&EasyName=" & lsRptEasyName & "&FileName=" _
                          & lsEasyName.Replace(".pdf", "").Replace(".xls", "") & "&ReportDoc=" & lsUniqueKey & "&EmailTo=" & pTo & "&pSubject=" & pSubject & "&pInvNumber=" _
                                            & InvoiceNum & "&pReportType=INVOICE&FullFileName=" _
                                           & lsReportFullFileName)
                End If

            End If
        Catch Ex As Exception
            Dim lsMsg As String = Ex.Message
        End Try
    End Sub

#Region " Dataset Related "

#End Region 'Dataset Related

End Module
