' Builds the subject, attachment name and message body for an emailed invoice, statement, payment
' receipt, purchase order, allocation notice or generic report. gf_BuildEmailElements first reads
' the override flag, the SMTP setting and the logged user's name. It then runs one aggregate query
' over project, transaction, client and employee rows, filtered according to the report type, and
' runs a second query for purchase orders. Per-type templates come from gf_GetSettings, RTF
' templates are flattened with CRTF2Text, and {TOKEN} placeholders are replaced with the loaded
' values. lf_SqlNumber normalizes numeric keys before they are spliced into that SQL.
Option Strict Off
Option Explicit On

Imports Jayrock.Json.Conversion
Imports Jayrock.Json
Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization

Partial Public Module mdlReports

    ''' <summary>
    ''' Returns a four-slot array: index 0 is the subject, 1 the attachment name and 2 the message
    ''' body. The shown code never assigns index 3, and any slot whose template is empty stays
    ''' Nothing. pLsSelectionFormula is reassigned while it is parsed, but it is ByVal, so the
    ''' caller's copy is untouched; the two ByRef parameters are never written.
    ''' </summary>
    Public Function gf_BuildEmailElements(ByRef pReportType As String, ByRef pInvNumber As String, Optional ByVal pLsSelectionFormula As String = "") As String()
        '****************************************************************************************
        '*          Description:This function creates an EmailElements to be sent from the      *
        '*        database                                                             *
        '*                                                                             *
        '*	    Creation Date  : Februaury 5th.                                        *
        '*      Updates:10/23/2006 Adding user display name in allocate report.        *
        '*                                                                             *
        '*	        Parameters:pReportType = String containing the value that describes*
        '*                  the type of report being printed.                      *
        '*                      pInvNumber =  String containing the Transaction Number *  
        '*                      pLsSelectionFormula = String to tell if there is a    *
        '*                      projectID                                              *
        '*****************************************************************************
        Dim l_dtrResults As IDataReader
        Dim l_strSql As String
        ' Read from session once; it later fills {COMPANY_NAME} in every template-driven branch.
        Dim lsCompanyName As String = HttpContext.Current.Session("gs_CoName")
        '04/23/2009 : open variables for the records of the SQL 
        Dim lsProjectId As String
        Dim lsProjectName As String
        Dim lsClientNameSQL As String
        Dim lsClientName As String
        Dim lsProjectManager As String
        Dim lsInvoiceAmount As String
        Dim lsClientCompany As String

        Dim lsInvoiceDate As String
        Dim lsClientID As String
        Dim lsClientManagerID As String
        Dim lsClientManager As String
        Dim lsParentProjectID As String
        Dim lsParentProjectName As String
        Dim lsProjectManagerID As String
        Dim lsString As String
        Dim lsMessage As String
        Dim lsUserName As String
        Dim lsLogonName As String
        '04/23/2009: Code changed in order to add a Client manager
        Dim lsClientManagerSQL As String
        '02/07/2012: Code changed in order to add a Joint invoice
        Dim lsJointInv As String
        Dim lsPONumber As String
        Dim lsOverrideDB As Boolean
        ' Converted to Boolean under Option Strict Off; with the "0" default, a missing setting
        ' means False. When True, every template lookup below passes a user name and two True
        ' flags to gf_GetSettings instead of reading the plain setting.
        lsOverrideDB = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS", "0")
        Try
            lsString = ""
            lsUserName = ""
            lsLogonName = ""
            ' Declared with upper bound 3, so it has four elements; each branch fills at most
            ' indices 0 to 2.
            Dim larrEmailElements(3) As String

            ' The SMTP server setting is read only when the override is off, so with the override
            ' on lsString stays empty and the session user ID is always used below.
            If lsOverrideDB = False Then
                lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), "SMTPOUTGOINGMAILSERVER", "")
            End If

            ' lsUserName is later passed to gf_GetSettings as the user for template lookups; it is
            ' blank when a global SMTP server is configured and is the session user ID otherwise.
            If lsString <> "" Then
                lsUserName = ""
            Else
                lsUserName = HttpContext.Current.Session("gs_UserID")
            End If

            '12/16/08 : Employee Name of the Logged user
            If HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                lsLogonName = gf_ExecuteQueryScalar("SELECT EmpFName + ' ' + EmpLName FROM Employee WHERE EmployeeID='" & Replace(HttpContext.Current.Session("gs_UserID"), "'", "''") & "';", HttpContext.Current.Session("CnGlobal"))
            Else
                lsLogonName = "SUPERVISOR"
            End If

            l_dtrResults = Nothing

            '04/23/2009 : open variables for the records of the SQL 
            l_strSql = ""
            ' Every value defaults to an empty string, so a missing row or a NULL column turns its
            ' placeholder into "" rather than failing.
            lsClientNameSQL = ""
            lsProjectID = ""
            lsProjectName = ""
            lsProjectManager = ""
            lsClientID = ""
            lsClientName = ""
            lsClientCompany = ""
            lsInvoiceAmount = ""
            lsInvoiceDate = ""

            '04/23/2009: Code changed in order to add a Client manager
            lsClientManagerID = ""
            lsClientManager = ""
            lsProjectManagerID = ""
            '02/07/12 : Code changed in order to add a Joint invoice
            lsJointInv = ""
            '11/27/2008 : Code added for the Subproject Invoice
            lsParentProjectID = ""
            lsParentProjectName = ""
            lsMessage = ""
            lsPONumber = ""
            lsClientManagerSQL = ""

            ' Both forms build "first last" while tolerating NULLs. In the SQL form, NULL + ' ' is
            ' NULL, so ISNULL yields ''; a set first name with a NULL last name therefore gives
            ' "first " with a trailing space. The client manager name uses the Cli* aliases
            ' defined in the derived table below.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                lsClientNameSQL = "ISNULL(MAX(ClientFName) + ' ','') + ISNULL(MAX(ClientLName),'') AS ClientName, ISNULL(MAX(EmpFName) + ' ','')+ ISNULL(MAX(EmpLName),'') AS ProjectManager"
                '04/23/2009: Code changed in order to add a Client manager
                lsClientManagerSQL = lsClientManagerSQL & " ISNULL(MAX(CliEmpFName) + ' ','')+ ISNULL(MAX(CliEmpLName),'') AS ClientManager"

            Else
                ' Same name-joining logic written with IIF(ISNULL(x)) for the non-SQL provider,
                ' testing each MAX value before concatenating it.
                lsClientNameSQL = "IIF(ISNULL(MAX(ClientFName)),'',MAX(ClientFName) + ' ') + IIF(ISNULL(MAX(ClientLName)),'',MAX(ClientLName)) " & _
                    "AS ClientName,IIF(ISNULL(MAX(EmpFName)),'',MAX(EmpFName) + ' ') + IIF(ISNULL(MAX(EmpLName)),'',MAX(EmpLName)) AS ProjectManager"
                '04/23/2009: Code changed in order to add a Client manager
                lsClientManagerSQL = lsClientManagerSQL & " IIF(ISNULL(MAX(CliEmpFName)),'',MAX(CliEmpFName) + ' ') + IIF(ISNULL(MAX(CliEmpLName)),'',MAX(CliEmpLName)) AS ClientManager"

            End If
            ' Every column is an aggregate and there is no GROUP BY, so the query returns exactly
            ' one row, all NULLs when nothing matches, and the read loop below runs once.
            ' InvoiceAmount is the SUM of TransactionInvBillAmt across all matching transaction
            ' rows; the other fields take their MAX.
            l_strSql = "SELECT MAX(Project.ProjectID) AS ProjectID ,MAX(Project.ProjectName) AS ProjectName,"
            ' The client comes from a derived table that left-joins Employee on the client's
            ' EmployeeID, so a client without a manager still matches. The outer Employee join is
            ' the project manager and is an inner join, so a project whose EmployeeID has no
            ' employee row drops out.
            l_strSql = l_strSql & "MAX(Project.ParentProjectID) AS ParentProjectID," & _
                " MAX(Cli.ClientID) AS ClientID," & lsClientNameSQL & "," & lsClientManagerSQL & ",MAX(Cli.ClientCompany) AS ClientCompany," _
            & " SUM(TransactionInvBillAmt) AS InvoiceAmount,MAX(TransactionTable.InvoiceDate) AS InvoiceDate," _
            & " MAX(Cli.EmployeeID) AS ClientManagerID, MAX(Project.EmployeeID) AS ProjectManagerID " _
            & " ,MAX(TransactionJointInv) AS JointInv " _
            & " FROM ((Project " _
            & "INNER JOIN TransactionTable ON TransactionTable.ProjectID=Project.ProjectID) INNER JOIN " _
            & "(SELECT C.*,E.EmpFName  AS CliEmpFName , E.EmpLName  as CliEmpLName FROM Client C LEFT JOIN Employee E ON C.EmployeeID=E.EmployeeID) Cli" _
            & " ON Project.ClientID=Cli.ClientID) INNER JOIN Employee ON Project.EmployeeID=Employee.EmployeeID  "

            ' An invoice is matched by its normalized number, restricted to rows with no PayID. A
            ' blank or non-numeric number appends WHERE 1=2, which matches nothing, so every field
            ' stays empty.
            If pReportType = "INVOICE" Then
                If pInvNumber <> "" AndAlso lf_SqlNumber(pInvNumber) IsNot Nothing Then
                    l_strSql = l_strSql & " WHERE TransactionInvNum=" & lf_SqlNumber(pInvNumber) & _
                    " AND PayID IS NULL;"
                Else
                    l_strSql = l_strSql & " WHERE 1=2;"
                End If

            ElseIf pReportType = "STATEMENT" Then
                ' Cuts the ID out of a report selection formula. For "{TransactionTable.ProjectID}
                ' = 'P100'", the text from the field name, split on "=", gives " 'P100'", which is
                ' trimmed to "'P100'"; dropping the first quote and keeping the text up to the
                ' next quote gives P100. The first field found, in the order tested here, wins. A
                ' value containing "=" or lacking a closing quote breaks the parse, and the outer
                ' handler returns Nothing.
                If pLsSelectionFormula.Contains("{TransactionTable.ProjectID}") Then
                    pLsSelectionFormula = pLsSelectionFormula.Substring(pLsSelectionFormula.IndexOf("TransactionTable.ProjectID}")).Split("=")(1).Trim
                    pLsSelectionFormula = pLsSelectionFormula.Substring(1)
                    pLsSelectionFormula = pLsSelectionFormula.Substring(0, pLsSelectionFormula.IndexOf("'"))
                    l_strSql = l_strSql & " WHERE Project.ProjectID='" & pLsSelectionFormula.Replace("'", "''") & "';"
                ElseIf pLsSelectionFormula.Contains("{Project.ProjectID}") Then
                    pLsSelectionFormula = pLsSelectionFormula.Substring(pLsSelectionFormula.IndexOf("Project.ProjectID}")).Split("=")(1).Trim
                    pLsSelectionFormula = pLsSelectionFormula.Substring(1)
                    pLsSelectionFormula = pLsSelectionFormula.Substring(0, pLsSelectionFormula.IndexOf("'"))
                    l_strSql = l_strSql & " WHERE Project.ProjectID='" & pLsSelectionFormula.Replace("'", "''") & "';"
                ElseIf pLsSelectionFormula.Contains("{Client.ClientID}") Then
                    pLsSelectionFormula = pLsSelectionFormula.Substring(pLsSelectionFormula.IndexOf("Client.ClientID}")).Split("=")(1).Trim
                    pLsSelectionFormula = pLsSelectionFormula.Substring(1)
                    pLsSelectionFormula = pLsSelectionFormula.Substring(0, pLsSelectionFormula.IndexOf("'"))
                    ' Both client fields filter on Project.ClientID, so the aggregate spans every
                    ' project of that client and ProjectID and ProjectName hold only the MAX among
                    ' them.
                    l_strSql = l_strSql & " WHERE Project.ClientID='" & pLsSelectionFormula.Replace("'", "''") & "';"
                ElseIf pLsSelectionFormula.Contains("{TransactionTable.ClientID}") Then
                    pLsSelectionFormula = pLsSelectionFormula.Substring(pLsSelectionFormula.IndexOf("TransactionTable.ClientID}")).Split("=")(1).Trim
                    pLsSelectionFormula = pLsSelectionFormula.Substring(1)
                    pLsSelectionFormula = pLsSelectionFormula.Substring(0, pLsSelectionFormula.IndexOf("'"))
                    l_strSql = l_strSql & " WHERE Project.ClientID='" & pLsSelectionFormula.Replace("'", "''") & "';"
                Else
                    ' A statement formula that names none of the four recognized fields matches
                    ' nothing.
                    l_strSql = l_strSql & " WHERE 1=2;"
                End If
            ElseIf pReportType = "PAYMENT" Then
                ' The PayID is the text after the first "=" with the "'{" and "}'" wrappers
                ' removed, so "{T.PayID} = '{k}'" yields k. A formula with no "=" has no index 1,
                ' and the outer handler returns Nothing.
                pLsSelectionFormula = pLsSelectionFormula.Split("=")(1).Replace("'{", "").Replace("}'", "").Trim
                ' The SQL provider compares PayID with a quoted string. The other provider needs a
                ' {guid {...}} literal, so the value must parse as a Guid, which is written in "D"
                ' form (hyphenated, no braces); otherwise the query matches nothing.
                If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    l_strSql = l_strSql & " WHERE PayID='" & pLsSelectionFormula.Replace("'", "''") & "';"
                Else
                    Dim lgPayID As Guid
                    If Guid.TryParse(pLsSelectionFormula, lgPayID) Then
                        l_strSql = l_strSql & " WHERE PayID={guid {" & lgPayID.ToString("D") & "}};"
                    Else
                        l_strSql = l_strSql & " WHERE 1=2;"
                    End If
                End If

            End If

            ' For PO, ALLOCATE and other report types no WHERE clause was appended, so this query
            ' aggregates over all joined rows. Reader errors are only logged, which leaves the
            ' defaults in place, and the Finally closes the reader either way.
            Try
                l_dtrResults = gf_ExecuteReader(l_strSql, HttpContext.Current.Session("CnGlobal"))
                '04/15/2009: Code changed in order to add a Client manager
                While l_dtrResults.Read
                    ' Each column is copied only when it is non-NULL; the all-NULL row from an
                    ' unmatched aggregate leaves every value at "".
                    If Not IsDBNull(l_dtrResults("ProjectID")) Then lsProjectID = l_dtrResults("ProjectID").ToString
                    If Not IsDBNull(l_dtrResults("ParentProjectID")) Then lsParentProjectID = l_dtrResults("ParentProjectID").ToString
                    If Not IsDBNull(l_dtrResults("ProjectName")) Then lsProjectName = l_dtrResults("ProjectName").ToString
                    If Not IsDBNull(l_dtrResults("ClientID")) Then lsClientID = l_dtrResults("ClientID").ToString
                    If Not IsDBNull(l_dtrResults("InvoiceAmount")) Then lsInvoiceAmount = l_dtrResults("InvoiceAmount").ToString
                    If Not IsDBNull(l_dtrResults("ClientName")) Then lsClientName = l_dtrResults("ClientName").ToString
                    If Not IsDBNull(l_dtrResults("ProjectManager")) Then lsProjectManager = l_dtrResults("ProjectManager").ToString
                    If Not IsDBNull(l_dtrResults("InvoiceDate")) Then
                        ' The value goes through its string form and CDate, and .Date drops the
                        ' time. Assigning the result to a String under Option Strict Off converts
                        ' it with the current culture, and VB omits a midnight time, so only the
                        ' date text remains.
                        Dim lsDateTime As DateTime = CDate(l_dtrResults("InvoiceDate").ToString)
                        lsInvoiceDate = lsDateTime.Date
                    End If
                    If Not IsDBNull(l_dtrResults("ClientCompany")) Then lsClientCompany = l_dtrResults("ClientCompany").ToString
                    If Not IsDBNull(l_dtrResults("ClientManagerID")) Then lsClientManagerID = l_dtrResults("ClientManagerID").ToString
                    If Not IsDBNull(l_dtrResults("ClientManager")) Then lsClientManager = l_dtrResults("ClientManager").ToString
                    If Not IsDBNull(l_dtrResults("ProjectManagerID")) Then lsProjectManagerID = l_dtrResults("ProjectManagerID").ToString
                    If Not IsDBNull(l_dtrResults("JointInv")) Then lsJointInv = l_dtrResults("JointInv").ToString
                End While
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
            Finally
                gp_CloseReader(l_dtrResults)
            End Try

            ' The parent project's name needs a separate lookup because the main query joins only
            ' the child project.
            If lsParentProjectID <> "" Then lsParentProjectName = gf_ExecuteQueryScalar("Select ProjectName FROM Project WHERE ProjectID='" & lsParentProjectID.Replace("'", "''") & "'", HttpContext.Current.Session("cnGlobal"))

            Dim lsEmailElementsFields() As String
            ' For invoices, slots 0 to 2 come from the subject, attachment and message settings;
            ' with a blank invoice number every slot stays Nothing.
            If pReportType = "INVOICE" Then
                If pInvNumber <> "" Then
                    lsEmailElementsFields = {"EMAIL_SUBJECT_INV", "EMAIL_ATTACHMENT_INV", "EMAIL_MESSAGE"}

                    For i As Integer = 0 To lsEmailElementsFields.Length - 1
                        ' The message slot is first filled with the raw EMAIL_MESSAGE template as
                        ' a fallback. The general lookup below reads the same key and, if the
                        ' result is non-empty, overwrites the slot with the token-substituted
                        ' text. In override mode this first read passes the upper-cased session
                        ' user ID, while the later read passes lsUserName.
                        If i = 2 Then
                            If lsOverrideDB Then
                                lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGE", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
                            Else
                                lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGE", "")
                            End If

                            If lsMessage.Contains("\rtf1\ansi\") Then lsMessage = CRTF2Text(lsMessage)
                            If lsMessage <> "" Then larrEmailElements(i) = lsMessage
                        End If

                        'Sends the INV attachment unless it is a joint invoice, otherwise the JINV attachment
                        If i = 1 AndAlso (lsJointInv = "" OrElse lsJointInv = "0") Then
                            lsEmailElementsFields(i) = "EMAIL_ATTACHMENT_INV"
                        ElseIf i = 1 Then
                            lsEmailElementsFields(i) = "EMAIL_ATTACHMENT_JINV"
                        End If

                        If lsOverrideDB Then
                            lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), lsEmailElementsFields(i), "", True, lsUserName, True)
                        Else
                            lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), lsEmailElementsFields(i), "", False, lsUserName, False)
                        End If

                        ' Templates stored as RTF, recognized by the \rtf1\ansi\ header, are
                        ' flattened to text before tokens are replaced.
                        If lsString.Contains("\rtf1\ansi\") Then lsString = CRTF2Text(lsString)
                        If lsString <> "" Then
                            '04/23/2009 : Parameters change for the Subject and the Attachment
                            If lsString.Contains("{PROJECTID") Then
                                If lsJointInv = "" OrElse lsJointInv = "0" Then
                                    lsString = lsString.Replace("{PROJECTID}", lsProjectId.Replace(":", " "))
                                End If
                            End If

                            ' Joint invoices ("-1" or "1") blank the project ID and name. A
                            ' JointInv outside "", "0", "-1" and "1" leaves both tokens as literal
                            ' text.
                            If lsJointInv = "-1" OrElse lsJointInv = "1" Then
                                lsString = lsString.Replace("{PROJECTID}", "")
                            End If
                            If lsString.Contains("{CLIENTNAME") Then
                                lsString = lsString.Replace("{CLIENTNAME}", lsClientName)
                            End If
                            If lsString.Contains("{PROJECTNAME") Then
                                If lsJointInv = "" OrElse lsJointInv = "0" Then
                                    lsString = lsString.Replace("{PROJECTNAME}", lsProjectName)
                                End If
                                If lsJointInv = "-1" OrElse lsJointInv = "1" Then
                                    lsString = lsString.Replace("{PROJECTNAME}", "")
                                End If
                            End If
                            If lsString.Contains("{INVOICE_AMOUNT") Then
                                lsString = lsString.Replace("{INVOICE_AMOUNT}", lsInvoiceAmount)
                            End If
                            If lsString.Contains("{INVOICE_NUMBER") Then
                                lsString = lsString.Replace("{INVOICE_NUMBER}", pInvNumber)
                            End If
                            If lsString.Contains("{INVOICE_DATE") Then
                                lsString = lsString.Replace("{INVOICE_DATE}", lsInvoiceDate)
                            End If
                            If lsString.Contains("{PROJECTMANAGER") Then
                                lsString = lsString.Replace("{PROJECTMANAGER}", lsProjectManager)
                            End If
                            If lsString.Contains("{CLIENTID") Then
                                lsString = lsString.Replace("{CLIENTID}", lsClientID)
                            End If
                            If lsString.Contains("{CLIENTCOMPANY") Then
                                lsString = lsString.Replace("{CLIENTCOMPANY}", lsClientCompany)
                            End If

                            '04/23/2009 : Parameters added for Client Manager
                            If lsString.Contains("{CLIENTMANAGERID") Then
                                lsString = lsString.Replace("{CLIENTMANAGERID}", lsClientManagerID)
                            End If
                            If lsString.Contains("{CLIENTMANAGER") Then
                                lsString = lsString.Replace("{CLIENTMANAGER}", lsClientManager)
                            End If
                            If lsString.Contains("{PROJECTMANAGERID") Then
                                lsString = lsString.Replace("{PROJECTMANAGERID}", lsProjectManagerID)
                            End If
                            '11/27/2008 : Code added for the Subproject Invoice
                            If lsString.Contains("{PARENTPROJECTID") Then
                                lsString = lsString.Replace("{PARENTPROJECTID}", lsParentProjectID)
                            End If
                            '11/27/2008 : Code added for the Subproject Invoice
                            If lsString.Contains("{PARENTPROJECTNAME") Then
                                lsString = lsString.Replace("{PARENTPROJECTNAME}", lsParentProjectName)
                            End If
                            ' Today is converted with the current culture. In the time, colons
                            ' become spaces, so "3:45 PM" becomes "3 45 PM".
                            If lsString.Contains("{TODAY_DATE") Then lsString = lsString.Replace("{TODAY_DATE}", Today)
                            If lsString.Contains("{CURRENT_TIME") Then lsString = lsString.Replace("{CURRENT_TIME}", Now.ToShortTimeString.Replace(":", " "))
                            '12/16/08 : Employee Name of the Logged user
                            If lsString.Contains("{LOGGED_USER_NAME") Then lsString = lsString.Replace("{LOGGED_USER_NAME}", lsLogonName)
                            If lsString.Contains("{COMPANY_NAME") Then lsString = lsString.Replace("{COMPANY_NAME}", lsCompanyName)
                            ' Subject and attachment text go through gf_CleanFileName; the message
                            ' passes through CRTF2Text once more.
                            If i <> 2 Then
                                lsString = gf_CleanFileName(lsString)
                                larrEmailElements(i) = lsString
                            Else
                                larrEmailElements(i) = CRTF2Text(lsString)
                            End If
                        End If
                    Next
                End If
            ElseIf pReportType = "STATEMENT" OrElse pReportType = "PAYMENT" Then
                ' Payment receipts have no attachment key, so slot 1 is looked up with an empty
                ' setting name; statements use their own three keys.
                Dim larrFields(2) As String
                If pReportType <> "STATEMENT" Then
                    larrFields(0) = "EMAIL_SUBJECT_PAYMENTRECEIPT"
                    larrFields(1) = ""
                    larrFields(2) = "EMAIL_MESSAGE_PAYMENTRECEIPT"
                Else
                    larrFields(0) = "EMAIL_SUBJECT_STMTS"
                    larrFields(1) = "EMAIL_ATTACHMENT_STMTS"
                    larrFields(2) = "EMAIL_MESSAGESTATEMENTS"
                End If

                For i As Integer = 0 To larrFields.Length - 1
                    ' Only statements get the raw-message fallback; a payment receipt's message
                    ' comes solely from the lookup below.
                    If i = 2 AndAlso pReportType = "STATEMENT" Then
                        If lsOverrideDB Then
                            lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGESTATEMENTS", "", True, lsUserName, True)
                        Else
                            lsMessage = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), "EMAIL_MESSAGESTATEMENTS", "", False)
                        End If

                        If lsMessage.Contains("\rtf1\ansi\") Then lsMessage = CRTF2Text(lsMessage)
                        If lsMessage <> "" Then larrEmailElements(i) = lsMessage

                    End If
                    If lsOverrideDB Then
                        lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), larrFields(i), "", True, lsUserName, True)
                    Else
                        lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), larrFields(i), "")
                    End If

                    If lsString.Contains("\rtf1\ansi\") Then lsString = CRTF2Text(lsString)
                    If lsString <> "" Then
                        ' These templates get only client, date, time, user and company tokens
                        ' replaced; project and invoice tokens remain as literal text.
                        If lsString.Contains("{CLIENTID") Then lsString = lsString.Replace("{CLIENTID}", lsClientID)
                        If lsString.Contains("{CLIENTCOMPANY") Then lsString = lsString.Replace("{CLIENTCOMPANY}", lsClientCompany)
                        If lsString.Contains("{CLIENTNAME") Then lsString = lsString.Replace("{CLIENTNAME}", lsClientName)
                        If lsString.Contains("{CLIENTMANAGERID") Then
                            lsString = lsString.Replace("{CLIENTMANAGERID}", lsClientManagerID)
                        End If
                        If lsString.Contains("{CLIENTMANAGER") Then
                            lsString = lsString.Replace("{CLIENTMANAGER}", lsClientManager)
                        End If
                        If lsString.Contains("{TODAY_DATE") Then lsString = lsString.Replace("{TODAY_DATE}", Today)
                        If lsString.Contains("{CURRENT_TIME") Then lsString = lsString.Replace("{CURRENT_TIME}", Now.ToShortTimeString.Replace(":", " "))
                        '12/16/08 : Employee Name of the Logged user
                        If lsString.Contains("{LOGGED_USER_NAME") Then lsString = lsString.Replace("{LOGGED_USER_NAME}", lsLogonName)
                        If lsString.Contains("{COMPANY_NAME") Then lsString = lsString.Replace("{COMPANY_NAME}", lsCompanyName)

                        If i <> 2 Then
                            lsString = gf_CleanFileName(lsString)
                            larrEmailElements(i) = lsString
                        Else
                            larrEmailElements(i) = CRTF2Text(lsString)
                        End If
                    End If
                Next
            ElseIf pReportType = "PO" Then
                ' A blank PO number leaves every slot Nothing. Otherwise the project fields are
                ' reset and reloaded from a second query keyed by PONumber, while client fields
                ' are overwritten only where this query returns non-NULL values.
                If pInvNumber <> "" Then
                    lsProjectID = ""
                    lsProjectName = ""
                    lsProjectManager = ""
                    Dim lsPOClientNameSQL As String = "ISNULL(MAX(ClientFName) + ' ','') + ISNULL(MAX(ClientLName),'') AS ClientName, ISNULL(MAX(EmpFName) + ' ','')+ ISNULL(MAX(EmpLName),'') AS ProjectManager"
                    ' The LEFT JOINs keep a purchase order that lacks a project, client or
                    ' employee and leave those columns NULL; the name expression is always the
                    ' ISNULL form.
                    l_strSql = "SELECT MAX(Project.ProjectID) AS ProjectID ,MAX(Project.ProjectName) AS ProjectName,MAX(Client.ClientID) AS ClientID," & lsPOClientNameSQL & ",MAX(ClientCompany) AS ClientCompany,MAX(PONumber) AS PONumber " & _
                        " FROM ((PurchaseOrder "
                    l_strSql = l_strSql & "LEFT JOIN Project ON PurchaseOrder.ProjectID=Project.ProjectID) LEFT JOIN Client ON PurchaseOrder.ClientID=Client.ClientID) LEFT JOIN Employee ON Project.EmployeeID=Employee.EmployeeID WHERE "
                    ' The PO number goes through lf_SqlNumber, as invoice numbers do; a
                    ' non-numeric value matches nothing.
                    If lf_SqlNumber(pInvNumber) IsNot Nothing Then
                        l_strSql = l_strSql & "PurchaseOrder.PONumber=" & lf_SqlNumber(pInvNumber) & ";"
                    Else
                        l_strSql = l_strSql & "1=2;"
                    End If

                    Try
                        l_dtrResults = gf_ExecuteReader(l_strSql, HttpContext.Current.Session("CnGlobal"))

                        ' The same single aggregate row is read, copying only non-NULL columns.
                        While l_dtrResults.Read
                            If Not IsDBNull(l_dtrResults("ProjectID")) Then lsProjectID = l_dtrResults("ProjectID").ToString
                            If Not IsDBNull(l_dtrResults("ProjectName")) Then lsProjectName = l_dtrResults("ProjectName").ToString
                            If Not IsDBNull(l_dtrResults("ClientID")) Then lsClientID = l_dtrResults("ClientID").ToString
                            If Not IsDBNull(l_dtrResults("ClientName")) Then lsClientName = l_dtrResults("ClientName").ToString
                            If Not IsDBNull(l_dtrResults("ProjectManager")) Then lsProjectManager = l_dtrResults("ProjectManager").ToString
                            If Not IsDBNull(l_dtrResults("ClientCompany")) Then lsClientCompany = l_dtrResults("ClientCompany").ToString
                            If Not IsDBNull(l_dtrResults("PONumber")) Then lsPONumber = l_dtrResults("PONumber").ToString

                        End While
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False)
                    Finally
                        gp_CloseReader(l_dtrResults)
                    End Try


                    lsEmailElementsFields = {"EMAIL_SUBJECT_REPORTS_PO", "EMAIL_ATTACHMENT_REPORTS_PO", "EMAIL_MESSAGEREPORTS_PO"}
                    For i As Integer = 0 To lsEmailElementsFields.Length - 1
                        ' The PO message fallback reads EMAIL_MESSAGE, the invoice message key,
                        ' before the PO message key is tried below.
                        If i = 2 Then
                            If lsOverrideDB Then
                                lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGE", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
                            Else
                                lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGE", "")
                            End If

                            If lsMessage.Contains("\rtf1\ansi\") Then lsMessage = CRTF2Text(lsMessage)
                            If lsMessage <> "" Then larrEmailElements(i) = lsMessage
                        End If
                        If lsOverrideDB Then
                            lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), lsEmailElementsFields(i), "", True, lsUserName, True)
                        Else
                            lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), lsEmailElementsFields(i), "", False, lsUserName, False)
                        End If

                        If lsString.Contains("\rtf1\ansi\") Then lsString = CRTF2Text(lsString)
                        If lsString <> "" Then
                            ' Unlike the invoice branch, colons in the project ID are removed
                            ' rather than turned into spaces, and the current time keeps its
                            ' colons until gf_CleanFileName runs for slots 0 and 1.
                            If lsString.Contains("{PROJECTID") Then
                                lsString = lsString.Replace("{PROJECTID}", lsProjectId.Replace(":", ""))
                            End If
                            If lsString.Contains("{CLIENTNAME") Then
                                lsString = lsString.Replace("{CLIENTNAME}", lsClientName)
                            End If
                            If lsString.Contains("{PROJECTNAME") Then
                                lsString = lsString.Replace("{PROJECTNAME}", lsProjectName)
                            End If
                            If lsString.Contains("{PO_NUMBER") Then
                                lsString = lsString.Replace("{PO_NUMBER}", lsPONumber)
                            End If
                            If lsString.Contains("{PROJECTMANAGER") Then
                                lsString = lsString.Replace("{PROJECTMANAGER}", lsProjectManager)
                            End If
                            If lsString.Contains("{CLIENTID") Then
                                lsString = lsString.Replace("{CLIENTID}", lsClientID)
                            End If
                            If lsString.Contains("{CLIENTCOMPANY") Then
                                lsString = lsString.Replace("{CLIENTCOMPANY}", lsClientCompany)
                            End If

                            ' These four tokens are replaced without a Contains guard; Replace
                            ' returns the string unchanged when the token is absent.
                            lsString = lsString.Replace("{TODAY_DATE}", Today)
                            lsString = lsString.Replace("{CURRENT_TIME}", Now.ToShortTimeString())
                            '12/16/08 : Employee Name of the Logged user
                            lsString = lsString.Replace("{LOGGED_USER_NAME}", lsLogonName)
                            lsString = lsString.Replace("{COMPANY_NAME}", lsCompanyName)

                            If i <> 2 Then
                                lsString = gf_CleanFileName(lsString)
                                larrEmailElements(i) = lsString
                            Else
                                larrEmailElements(i) = CRTF2Text(lsString)
                            End If
                        End If
                    Next
                End If
            ElseIf pReportType = "ALLOCATE" Then
                ' Allocation notices use no settings templates: subject and message are fixed text
                ' built around the sender's display name, and the attachment slot is an empty
                ' string.
                Dim larrFields(2) As String
                Dim lsUserDisplayName As String = ""

                ' In override mode the per-user EMAIL_DISPLAYNAME is read, otherwise the global
                ' SMTP_YOUR_NAME; an empty result falls back to the session user ID.
                If lsOverrideDB Then
                    lsUserDisplayName = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_DISPLAYNAME", "", True, lsUserName, True)
                Else
                    lsUserDisplayName = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "SMTP_YOUR_NAME", "")
                End If

                If lsUserDisplayName = "" Then
                    lsUserDisplayName = HttpContext.Current.Session("gs_UserID")
                End If
                larrEmailElements(0) = lsUserDisplayName & " has allocated units to you"
                larrEmailElements(1) = ""

                larrEmailElements(2) = lsUserDisplayName & " has allocated units to you - WebSuite Notification"
            Else
                ' Any other report type uses the generic report templates. The message fallback
                ' runs only for "REPORT", so other types get slot 2 solely from the lookup.
                lsEmailElementsFields = {"EMAIL_SUBJECT_REPORTS", "EMAIL_ATTACHMENT_REPORTS", "EMAIL_MESSAGEREPORTS"}

                For i As Integer = 0 To lsEmailElementsFields.Length - 1
                    If i = 2 AndAlso pReportType = "REPORT" Then
                        If lsOverrideDB Then
                            lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGEREPORTS", "", True, lsUserName, True)
                        Else
                            lsMessage = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "EMAIL_MESSAGEREPORTS", "", False)
                        End If

                        If lsMessage.Contains("\rtf1\ansi\") Then lsMessage = CRTF2Text(lsMessage)
                        If lsMessage <> "" Then larrEmailElements(i) = lsMessage
                    End If
                    If lsOverrideDB Then
                        lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), lsEmailElementsFields(i), "", True, lsUserName, True)
                    Else
                        lsString = gf_GetSettings(HttpContext.Current.Session("CnGlobal"), lsEmailElementsFields(i), "", False, lsUserName, False)
                    End If

                    If lsString.Contains("\rtf1\ansi\") Then lsString = CRTF2Text(lsString)
                    If lsString <> "" Then
                        lsString = lsString.Replace("{TODAY_DATE}", Today)
                        lsString = lsString.Replace("{CURRENT_TIME}", Now.ToShortTimeString())
                        ' Slashes and colons are stripped from the attachment name after the date
                        ' and time are inserted, so a time of "3:45 PM" becomes "345 PM". The user
                        ' and company names are inserted afterwards and keep any such characters,
                        ' and this branch does not apply gf_CleanFileName.
                        If lsEmailElementsFields(i) = "EMAIL_ATTACHMENT_REPORTS" Then
                            lsString = lsString.Replace("/", "")
                            lsString = lsString.Replace(":", "")
                        End If
                        '12/16/08 : Employee Name of the Logged user
                        lsString = lsString.Replace("{LOGGED_USER_NAME}", lsLogonName)
                        lsString = lsString.Replace("{COMPANY_NAME}", lsCompanyName)
                        If i <> 2 Then
                            larrEmailElements(i) = lsString
                        Else
                            larrEmailElements(i) = CRTF2Text(lsString)
                        End If
                    End If
                Next
            End If
            ' Slots are returned as filled; callers see Nothing in index 3 and in any slot whose
            ' template was empty.
            Return larrEmailElements
        Catch ex As Exception
            ' A selection-formula parse failure, or any other error that escapes the inner
            ' handlers, ends here, and the caller gets Nothing rather than a partly filled array.
            gp_LogExceptionHandler(ex, False)
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Normalizes a number for inlining into SQL. The text is trimmed, parsed as a Decimal with
    ''' NumberStyles.Float and the invariant culture, then written back invariantly, so " 00123 "
    ''' becomes "123". Input such as "12A", "1,000" or Nothing returns Nothing, which callers turn
    ''' into a match-nothing clause. Only this formatted number, never the raw text, is spliced into
    ''' the SQL above.
    ''' </summary>
    Private Function lf_SqlNumber(ByVal pValue As String) As String
        Dim ldValue As Decimal
        If pValue IsNot Nothing AndAlso Decimal.TryParse(pValue.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, ldValue) Then
            Return ldValue.ToString(CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function

End Module
