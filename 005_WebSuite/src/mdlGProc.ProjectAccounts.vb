' Picks the report template for an invoice and, when a project's income, expense, class, AR or
' liability assignment changes, moves that project's rows from the old value to the new one.
' Queries are built as strings, with text escaped by lf_EscapeSqlText, and run through
' gf_ExecuteQuery or gf_ExecuteQueryScalar on the session connection "cnGlobal". The update
' routines share one pattern: a blank old id falls back to a default, rows holding the old id or
' NULL are rewritten, and LastUpdated is stamped with UTC now. That stamp is a quoted literal for
' the "SQL" provider and is wrapped in # for any other provider. The orphan routines open the
' session connection if it is closed and then hand the work to the accounting object from
' mdlAP.fp_IntializeAccountingDll, disposing it afterwards.
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Web
Imports WebSuite.BQENUMS

Partial Public Module mdlGProc
    ''' <summary>
    ''' Module-level defaults. The income, expense and AR update routines read session keys with
    ''' these names instead of these fields; only ccDefaultRetainerLiabilityAccount is read
    ''' directly, by gp_UpdateProjectLiabilityAccount.
    ''' </summary>
    Public cARAccount As String
    Public cDefaultIncomeAccount As String
    Public cDefaultExpenseAccount As String
    Public ccDefaultRetainerLiabilityAccount As String

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal; for example,
    ''' Bob's becomes Bob''s. Nothing is returned unchanged.
    ''' </summary>
    Private Function lf_EscapeSqlText(ByVal pValue As String) As String
        If pValue Is Nothing Then Return pValue
        Return pValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Resolves a template path in priority order: joint invoice, manual invoice, the project's
    ''' custom template, then a per-contract-type setting. Errors never escape, because the catch
    ''' returns the plain hourly template.
    ''' </summary>
    Public Function gf_GetInvoiceTemplate(ByVal pProjectID As String, ByVal pInvNum As String) As String
        Dim lsSQL As String
        Dim lsProjectInvoiceFile As String = ""
        Dim lsProjectConType As String = ""
        Dim lsJointInv As String = ""
        Dim lsManInv As String = ""
        Dim lsCustomTemplate As String = ""

        Try
            lsProjectInvoiceFile = "Hourly Invoices\Hourly Invoice.rpc" '1.4.1 modifications.
            ' Reads the joint flag of the invoice row whose PayID is NULL; a result of "-1" sends
            ' the invoice down the joint path.
            lsSQL = "SELECT TransactionJointInv FROM TransactionTable WHERE (PayID IS NULL) AND (ProjectID = '" & lf_EscapeSqlText(pProjectID) & "') "
            lsSQL = lsSQL & "AND (TransactionInvNum = '" & lf_EscapeSqlText(pInvNum) & "');"
            lsJointInv = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
            ' For a joint invoice, the project's file is used only when ProjectJointInvType is
            ' 'Custom' and the file is non-empty. Otherwise the stock joint template is returned,
            ' and the manual and contract-type checks are never reached.
            If lsJointInv = "-1" Then
                lsSQL = "SELECT ProjectJointInvFile FROM Project WHERE (ProjectJointInvType = 'Custom') AND "
                lsSQL = lsSQL & "(ProjectID = '" & lf_EscapeSqlText(pProjectID) & "');"
                lsProjectInvoiceFile = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
                If lsProjectInvoiceFile <> "" Then Return lsProjectInvoiceFile Else Return "Joint Invoices\Joint Invoice.rpc"
            End If

            lsSQL = "SELECT TransactionManInv FROM TransactionTable WHERE (PayID IS NULL) AND (ProjectID = '" & lf_EscapeSqlText(pProjectID) & "') "
            lsSQL = lsSQL & "AND (TransactionInvNum = '" & lf_EscapeSqlText(pInvNum) & "');"
            lsManInv = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
            ' This is the same rule for manual invoices, which are checked only when the invoice
            ' is not joint.
            If lsManInv = "-1" Then
                lsSQL = "SELECT ProjectMIFile FROM Project WHERE (ProjectMIType = 'Custom') AND "
                lsSQL = lsSQL & "(ProjectID = '" & lf_EscapeSqlText(pProjectID) & "');"
                lsProjectInvoiceFile = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
                If lsProjectInvoiceFile <> "" Then Return lsProjectInvoiceFile Else Return "Manual Invoices\Manual Invoice.rpc"
            End If

            ' A non-empty custom template on the project overrides the contract type, and no
            ' setting is read.
            lsSQL = "SELECT ProjectInvoiceFile FROM Project WHERE (ProjectInvoiceType = 'Custom') AND "
            lsSQL = lsSQL & "(ProjectID = '" & lf_EscapeSqlText(pProjectID) & "');"
            lsCustomTemplate = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
            If lsCustomTemplate <> "" Then Return lsCustomTemplate

            lsSQL = "SELECT ProjectConType FROM Project WHERE ProjectID = '" & lf_EscapeSqlText(pProjectID) & "';"
            lsProjectConType = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
            ' An empty contract type, such as for a project ID with no row, returns the plain
            ' hourly template before the Select runs.
            If lsProjectConType = "" Then Return "Hourly Invoices\Hourly Invoice.rpc"

            ' The match ignores case because of ToUpper. Each type reads a settings key, with a
            ' fallback path if the setting is absent. For example, "Percentage" reads
            ' REPORTS_PERCENTAGEINV and falls back to Fixed Invoice.rpc. All three recurring
            ' variants share REPORTS_FIXEDINV.
            Select Case lsProjectConType.ToUpper
                Case "FIXED"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_FIXEDINV", "Fixed Invoices\Fixed Invoice.rpc")
                Case "HOURLY"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_HOURLYINV", "Hourly Invoices\Hourly Invoice.rpc")
                Case "HOURLY NOT TO EXCEED"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_HNTEINV", "Hourly Invoices\Hourly Invoice.rpc")
                Case "MARKETING"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_MARKETINGINV", "Hourly Invoices\Hourly Invoice.rpc")
                Case "OVERHEAD"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_OVERHEADINV", "Hourly Invoices\Hourly Invoice.rpc")
                Case "PERCENTAGE"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_PERCENTAGEINV", "Fixed Invoices\Fixed Invoice.rpc")
                Case "RECURRING", "RECURRING WITH CAP", "RECURRING + EXPENSE"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_FIXEDINV", "Fixed Invoices\Fixed Invoice.rpc")
                Case "RETAINER"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_RNTEINV", "Fixed Invoices\Fixed Invoice.rpc")
                Case "COST + FIXED FEE", "COST + PERCENTAGE"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_COSTPLUSINV", "Cost Plus Invoices\Cost Plus(by emp title).rpc")
                Case "RECURRING + HOURLY"
                    lsProjectInvoiceFile = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "REPORTS_RECURRINGPLUSHOURLYINV", "Cost Plus Invoices\Cost Plus(by emp title).rpc")
                ' Any contract type not listed gets the account-summary hourly template without a
                ' settings lookup.
                Case Else
                    lsProjectInvoiceFile = "Hourly Invoices\Hourly Invoice(acc sum).rpc" '1.4.1 modifications.
            End Select
        Catch ex As Exception
            lsProjectInvoiceFile = "Hourly Invoices\Hourly Invoice.rpc" '1.4.1 modifications.
        End Try

        Return lsProjectInvoiceFile
    End Function

    ''' <summary>
    ''' update projects income account id 
    ''' 19423 update the expense account id on transaction, expense and time entries.
    ''' updates transaction table income account id when the income account is updated
    ''' </summary>
    ''' <param name="projectID"></param>
    ''' <param name="AccountID"></param>
    ''' <param name="pBQMsgResult"></param>
    ''' <param name="oldAccountId"></param>
    ''' <param name="ExpenseAccount"></param>
    Sub gp_UpdateProjectIncomeExpenseAccount(ByRef projectID As String,
                                             AccountID As String, pBQMsgResult As String, oldAccountId As String, Optional ByVal ExpenseAccount As Boolean = False)
        Dim lsSQL As String
        Dim lsAccountID As String
        Dim lsUpdateExpression As String
        Dim lsLastUpdated As String
        ' Rewrites the income column, or the expense column when ExpenseAccount is True, on
        ' TimeEntry, ExpenseLog and ManInvDetail, and on TransactionTable for income only. A
        ' pBQMsgResult of "Billed" or "Un-Billed" limits the TimeEntry and ExpenseLog changes to
        ' billed or unbilled rows; any other value applies no status filter. There is no
        ' transaction: a failure is logged and swallowed, and the statements that already ran stay
        ' applied.
        Try
            lsSQL = "UPDATE TimeEntry SET "
            ' The provider decides the date literal form. This same fragment is appended to the
            ' TimeEntry, ExpenseLog and TransactionTable statements.
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                lsLastUpdated = " , LastUpdated ='" & MakeUSDATE(Now.ToUniversalTime, True) & "' "
            Else
                lsLastUpdated = " , LastUpdated = #" & MakeUSDATE(Now.ToUniversalTime, True) & "# "
            End If
            If ExpenseAccount Then

                ' A blank old id becomes the session default, so rows still on the default are
                ' moved. For example, an old id of "" with a default of "5000" gives
                ' (ExpenseAccountID='5000' OR ExpenseAccountID IS NULL).
                If String.IsNullOrWhiteSpace(oldAccountId) Then
                    oldAccountId = HttpContext.Current.Session("cDefaultExpenseAccount")

                End If
                'PBI:19423
                If AccountID = String.Empty Then
                    lsUpdateExpression = " ExpenseAccountID = NULL "
                Else
                    lsUpdateExpression = " ExpenseAccountID = '" & lf_EscapeSqlText(AccountID) & "'"
                End If
            Else
                If String.IsNullOrWhiteSpace(oldAccountId) Then
                    oldAccountId = HttpContext.Current.Session("cDefaultIncomeAccount")

                End If

                If AccountID = String.Empty Then
                    lsUpdateExpression = " IncomeAccountID = NULL "
                Else
                    lsUpdateExpression = " IncomeAccountID = '" & lf_EscapeSqlText(AccountID) & "'"
                End If
            End If

            ' Scopes the update to the project. The clause added next also claims rows whose
            ' column is NULL, so those rows take the new account along with the old-account rows.
            lsSQL = lsSQL & lsUpdateExpression & lsLastUpdated & " WHERE ProjectID = '" & lf_EscapeSqlText(projectID) & "'"

            lsSQL = lsSQL & " AND  " &
                            If(ExpenseAccount,
                            " (ExpenseAccountID='" & lf_EscapeSqlText(oldAccountId) & "'  OR ExpenseAccountID IS NULL) ",
                            " (IncomeAccountID='" & lf_EscapeSqlText(oldAccountId) & "'  OR IncomeAccountID IS NULL)")

            '20587 - Open the time entries when UNBILL a transaction
            If pBQMsgResult = "Billed" Then
                ' 'P' selects billed time entries. 'N' or NULL selects unbilled ones.
                lsSQL = lsSQL & " AND   TEBillStatus='P' "
            ElseIf pBQMsgResult = "Un-Billed" Then
                lsSQL = lsSQL & " AND   (TEBillStatus='N' OR  TEBillStatus IS NULL)"
            End If

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
            'PBI:19423
            lsSQL = "UPDATE ExpenseLog SET " & lsUpdateExpression & lsLastUpdated & " WHERE ProjectID = '" & lf_EscapeSqlText(projectID) & "' AND  " &
                           If(ExpenseAccount,
                           " (ExpenseAccountID='" & lf_EscapeSqlText(oldAccountId) & "'  OR ExpenseAccountID IS NULL) ",
                           " (IncomeAccountID='" & lf_EscapeSqlText(oldAccountId) & "'  OR IncomeAccountID IS NULL)")

            ' ExpenseLog uses ELBilled with the same 'P' and 'N'/NULL status values as
            ' TEBillStatus, and it gets the same filter.
            If pBQMsgResult = "Billed" Then
                lsSQL = lsSQL & " AND   ELBilled='P' "
            ElseIf pBQMsgResult = "Un-Billed" Then
                lsSQL = lsSQL & " AND   (ELBilled='N' OR  ELBilled IS NULL)"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)



            ' TransactionTable changes only for the income account, with no billing-status filter,
            ' so all the project's matching transactions move.
            If Not ExpenseAccount Then
                If String.IsNullOrWhiteSpace(oldAccountId) Then
                    oldAccountId = HttpContext.Current.Session("cDefaultIncomeAccount")

                End If
                lsSQL = " UPDATE TransactionTable SET " &
                        lsUpdateExpression &
                        lsLastUpdated &
                        " WHERE ProjectID='" & lf_EscapeSqlText(projectID) & "' AND (IncomeAccountID ='" & lf_EscapeSqlText(oldAccountId) & "' OR IncomeAccountID IS NULL) "

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
            End If
            ' ManInvDetail has no ProjectID, so it is joined to TransactionTable to scope by
            ' project. The SQL provider uses UPDATE alias ... FROM with a join; the other provider
            ' puts the join before SET. Trim drops the leading space, so the prefix attaches
            ' directly, as in m.IncomeAccountID = '4000'. No billing filter applies here.
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                lsSQL = " UPDATE m SET m." &
                     lsUpdateExpression.Trim &
                     " , m.LastUpdated ='" & MakeUSDATE(Now.ToUniversalTime, True) & "' "
                lsSQL = lsSQL & " FROM ManInvDetail m INNER JOIN TransactionTable t on m.TransactionID = t.TransactionID "
                lsSQL = lsSQL & " WHERE t.ProjectID='" & lf_EscapeSqlText(projectID) & "' AND  " &
                       If(ExpenseAccount, "(m.ExpenseAccountID ='" & lf_EscapeSqlText(oldAccountId) & "' OR m.ExpenseAccountID IS NULL)", " (m.IncomeAccountID ='" & lf_EscapeSqlText(oldAccountId) & "' OR m.IncomeAccountID IS NULL) ")
            Else
                lsSQL = " UPDATE ManInvDetail INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID SET ManInvDetail." &
                    lsUpdateExpression.Trim &
                     ", ManInvDetail.LastUpdated = #" & MakeUSDATE(Now.ToUniversalTime, True) & "#"

                lsSQL = lsSQL & " WHERE TransactionTable.ProjectID ='" & lf_EscapeSqlText(projectID) & "' AND " &
                     If(ExpenseAccount, "(ManInvDetail.ExpenseAccountID ='" & lf_EscapeSqlText(oldAccountId) & "' OR ManInvDetail.ExpenseAccountID IS NULL)", " (ManInvDetail.IncomeAccountID ='" & lf_EscapeSqlText(oldAccountId) & "' OR ManInvDetail.IncomeAccountID IS NULL) ")

            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell whether any statement
            ' failed.
            gp_LogExceptionHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Updates time entries and transaction table classID base on given projectID.
    ''' </summary>
    ''' <param name="projectID"></param>
    ''' <param name="ClassID"></param>
    ''' <param name="pBQMsgResult"></param>
    Sub gp_UpdateProjectClassID(ByVal projectID As String, ClassID As String, pBQMsgResult As String, oldClassID As String)
        Dim lsSQL As String = ""
        Dim lsUpdateClassID As String = ""
        Dim lsLastUpdated As String = ""
        Dim lsExpLogSql As String = ""
        ' Moves the project's rows from oldClassID, or NULL, to ClassID. A non-empty id is
        ' formatted by gf_AppendSQLUpdateString as type "guid" for the current provider, and that
        ' helper also builds the old-id comparisons. An empty ClassID clears the column to NULL.
        Try
            lsSQL = "UPDATE TimeEntry SET "
            If ClassID = String.Empty Then
                lsUpdateClassID = " ClassID = NULL "
            Else
                lsUpdateClassID = gf_AppendSQLUpdateString("ClassID", ClassID, "guid", HttpContext.Current.Session("gs_DataProvider"))
            End If
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                lsLastUpdated = " , LastUpdated ='" & MakeUSDATE(Now.ToUniversalTime, True) & "' "
            Else
                lsLastUpdated = " , LastUpdated = #" & MakeUSDATE(Now.ToUniversalTime, True) & "# "
            End If
            lsSQL = lsSQL & lsUpdateClassID & lsLastUpdated & " WHERE ProjectID = '" & lf_EscapeSqlText(projectID) & "' AND (" &
                    gf_AppendSQLUpdateString("ClassID", oldClassID, "guid", HttpContext.Current.Session("gs_DataProvider")) & " OR ClassID IS NULL)  "
            ' The billing filter is applied to TimeEntry here. The matching ELBilled filter is
            ' kept in lsExpLogSql and appended to the later ExpenseLog statement.
            If pBQMsgResult = "Billed" Then
                lsSQL = lsSQL & " AND   TEBillStatus='P' "
                'Fix timeout problem during bills and receipts
                lsExpLogSql = "AND ELBilled = 'P' "
            ElseIf pBQMsgResult = "Un-Billed" Then
                lsSQL = lsSQL & " AND   (TEBillStatus='N' OR  TEBillStatus IS NULL) "
                'Fix timeout problem during bills and receipts
                lsExpLogSql = " AND   (ELBilled='N' OR  ELBilled IS NULL) "
            End If

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

            lsSQL = "UPDATE ExpenseLog SET " & lsUpdateClassID & lsLastUpdated & " WHERE ProjectID = '" & lf_EscapeSqlText(projectID) & "'" & lsExpLogSql &
                    " AND (" & gf_AppendSQLUpdateString("ClassID", oldClassID, "guid", HttpContext.Current.Session("gs_DataProvider")) & " OR ClassID IS NULL)  "

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)


            'Need to handle combo classes rolling up.
            If oldClassID = String.Empty Then
                oldClassID = Guid.Empty.ToString
            End If

            'We are not unbilling transactionheader and transactiontable if we are working with Hourly projects linked to Accelerate.
            'Need to update Changes in the backout class
            If pBQMsgResult <> "Un-Billed" Then
                lsSQL = "UPDATE TransactionTable SET " & lsUpdateClassID & lsLastUpdated & " WHERE ProjectID = '" & lf_EscapeSqlText(projectID) & "' AND (" &
                        gf_AppendSQLUpdateString("ClassID", oldClassID, "guid", HttpContext.Current.Session("gs_DataProvider")) & " OR ClassID IS NULL)  "

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)


                If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    lsSQL = " UPDATE m SET m." &
                         lsUpdateClassID.Trim &
                         " , m.LastUpdated ='" & MakeUSDATE(Now.ToUniversalTime, True) & "' "
                    lsSQL = lsSQL & " FROM ManInvDetail m INNER JOIN TransactionTable t on m.TransactionID = t.TransactionID "
                    ' On the SQL provider, the old class is compared as quoted text. The other
                    ' branch builds a {guid {...}} literal through Guid.Parse, which throws on a
                    ' malformed id; the catch then logs it after the earlier updates have already
                    ' run.
                    lsSQL = lsSQL & " WHERE t.ProjectID='" & lf_EscapeSqlText(projectID) & "' AND  " &
                            " (m.ClassID ='" & lf_EscapeSqlText(oldClassID) & "' OR m.ClassID IS NULL)"

                Else
                    lsSQL = " UPDATE ManInvDetail INNER JOIN TransactionTable ON ManInvDetail.TransactionID = TransactionTable.TransactionID SET ManInvDetail." &
                       lsUpdateClassID.Trim &
                        ", ManInvDetail.LastUpdated = #" & MakeUSDATE(Now.ToUniversalTime, True) & "#"
                    lsSQL = lsSQL & " WHERE TransactionTable.ProjectID ='" & lf_EscapeSqlText(projectID) & "' AND " &
                             "( ManInvDetail.ClassID = {guid {" & Guid.Parse(oldClassID).ToString & "}} OR ManInvDetail.ClassID IS NULL)"

                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
            End If

        Catch ex As Exception
            ' Failures are logged and swallowed, matching the other update routines.
            gp_LogExceptionHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Update the AR account id base on transaction table that has the same projectID.
    ''' </summary>
    ''' <param name="projectID"></param>
    ''' <param name="ARAccountID">new AR account id</param>
    ''' <param name="pBQMsgResult"></param>
    ''' <param name="OldARAccountID">old AR account id</param>
    Sub gp_UpdateARAccountID(ByVal projectID As String, ARAccountID As String, pBQMsgResult As String, OldARAccountID As String)
        Dim lsSQL As String = ""
        Dim lsUpdateAccount As String = ""
        Dim lsLastUpdated As String = ""
        Dim lsExpExpression As String = ""
        Try
            lsSQL = "UPDATE TransactionTable SET "
            ' An empty new AR id falls back to the session's cARAccount, so unlike the income and
            ' expense routines this one never writes NULL.
            If ARAccountID = String.Empty Then
                lsUpdateAccount = " ARAccountID ='" & lf_EscapeSqlText(HttpContext.Current.Session("cARAccount")) & "'"
            Else
                lsUpdateAccount = " ARAccountID = '" & lf_EscapeSqlText(ARAccountID) & "'"
            End If
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                lsLastUpdated = " , LastUpdated ='" & MakeUSDATE(Now.ToUniversalTime, True) & "' "
            Else
                lsLastUpdated = " , LastUpdated = #" & MakeUSDATE(Now.ToUniversalTime, True) & "# "
            End If



            ' A blank old AR id also becomes the session default. For example, with a default of
            ' "1200", the rows matched are ARAccountID = '1200' or NULL.
            If String.IsNullOrWhiteSpace(OldARAccountID) Then
                OldARAccountID = HttpContext.Current.Session("cARAccount")
            End If

            ' Only TransactionTable changes, with no billing-status filter applied.
            lsSQL = lsSQL & lsUpdateAccount & lsLastUpdated & " WHERE ProjectID = '" & lf_EscapeSqlText(projectID) & "' AND (ARAccountID = '" & lf_EscapeSqlText(OldARAccountID) & "' OR ARAccountID IS NULL)  "
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update Liability of transaction tables base on projectID.
    ''' </summary>
    ''' <param name="projectID">project where transaction table will be updated.</param>
    ''' <param name="AccountID">new Liability account on transaction table </param>
    ''' <param name="pBQMsgResult"></param>
    ''' <param name="oldAccountId">old Liability account on transaction table</param>
    Sub gp_UpdateProjectLiabilityAccount(ByRef projectID As String,
                                             AccountID As String, pBQMsgResult As String, oldAccountId As String)
        Dim lsSQL As String
        Dim lsAccountID As String
        Dim lsUpdateExpression As String
        Dim lsLastUpdated As String
        Try
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                lsLastUpdated = " , LastUpdated ='" & MakeUSDATE(Now.ToUniversalTime, True) & "' "
            Else
                lsLastUpdated = " , LastUpdated = #" & MakeUSDATE(Now.ToUniversalTime, True) & "# "
            End If
            ' The liability account is stored in TransactionTable.IncomeAccountID. An empty new id
            ' falls back to the module field ccDefaultRetainerLiabilityAccount, not to a session
            ' value.
            If AccountID = String.Empty Then
                lsUpdateExpression = " IncomeAccountID = '" & lf_EscapeSqlText(ccDefaultRetainerLiabilityAccount) & "'"

            Else
                lsUpdateExpression = " IncomeAccountID = '" & lf_EscapeSqlText(AccountID) & "'"
            End If

            ' A blank old id uses the same module default, so rows on that default or on NULL are
            ' the ones moved.
            If String.IsNullOrWhiteSpace(oldAccountId) Then
                oldAccountId = ccDefaultRetainerLiabilityAccount
            End If
            lsSQL = " UPDATE TransactionTable SET " &
                          lsUpdateExpression &
                          lsLastUpdated &
                          " WHERE ProjectID='" & lf_EscapeSqlText(projectID) & "' AND (IncomeAccountID ='" & lf_EscapeSqlText(oldAccountId) & "' OR IncomeAccountID IS NULL) "

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Create accounting information for projectID
    ''' if the projectId is empty then create  invoices as manually, a ARAccountID under transactiontable is created
    ''' else
    ''' update all invoices under projectID given a projectID is not empty then update all invoices under that project
    ''' if pSetDefaults is true then update invoices with the default accounts (mdlAP, mdlGProcedures).
    ''' </summary>
    ''' <param name="pProjectID"></param>
    ''' <param name="pSetDefaults">If it is true set the default accounts.</param>
    Public Sub gp_CreateAccountInforForOrphanInvoicesPayments(Optional ByVal pProjectID As String = "", Optional pSetDefaults As Boolean = False)

        ' Opens the session connection if it is closed, then passes pProjectID (empty by default)
        ' and pSetDefaults unchanged to the accounting object.
        If HttpContext.Current.Session("cnGlobal").State = ConnectionState.Closed Then HttpContext.Current.Session("cnGlobal").Open()

        Dim objAcct As BQAccounting2017.BQAccounting.BQAccounting = mdlAP.fp_IntializeAccountingDll()
        objAcct.CreateAccountInforForOrphanInvoicesPayments(pProjectID, pSetDefaults)
        objAcct.Dispose()
    End Sub
    ''' <summary>
    ''' Follows the same open-then-delegate pattern, calling CreateAccountInforForOrphanVBs with
    ''' only the project id.
    ''' </summary>
    Public Sub gp_CreateAccountInforForOrphanVBs(Optional ByVal pProjectID As String = "")

        If HttpContext.Current.Session("cnGlobal").State = ConnectionState.Closed Then HttpContext.Current.Session("cnGlobal").Open()

        Dim objAcct As BQAccounting2017.BQAccounting.BQAccounting = mdlAP.fp_IntializeAccountingDll()
        objAcct.CreateAccountInforForOrphanVBs(pProjectID)
        objAcct.Dispose()
    End Sub

    ''' <summary>
    ''' get control with given project ControlType and projectID
    ''' </summary>
    ''' <param name="controlID">give control id</param>
    ''' <param name="projectID">give project id</param>
    ''' <param name="controlType">control type</param>
    ''' <returns>ProjectControlID</returns>
    Function gf_IsControlExistsInPC(ByVal controlID As String, ByVal projectID As String, ByRef controlType As BQWS_ProjectControlType) As String


        ' Looks for a ProjectControl row matching the project, control and type, sending the enum
        ' as its integer value. The first ProjectControlID is returned. A missing row or an error,
        ' which is logged, yields "".
        Try
            Dim lsSQL As String = "Select ProjectControlID FROM  ProjectControl WHERE ("
            lsSQL = lsSQL & "ProjectID='" & lf_EscapeSqlText(projectID) & "' "
            lsSQL = lsSQL & "AND ControlType=" & CInt(controlType) & " "
            lsSQL = lsSQL & "AND ControlID='" & lf_EscapeSqlText(controlID) & "');"
            Dim lsPCID As String = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
            ' A Nothing result from the scalar also fails the <> "" test in VB, so callers always
            ' get either an id or "".
            If lsPCID <> "" Then
                Return lsPCID
            Else
                Return ""
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
        Return ""
    End Function


End Module
