Imports System.Data.OleDb
Imports WebSuite.BQENUMS
Imports System.Text
Imports System.Web

Namespace BQWS_Payments
    Partial Public Class DL_Payments
        Inherits DL_Payment_Variables


#Region " Global Variables "
        ''' <summary>
        ''' Holds the scalar read by GetRetainerPaymentApplied; it keeps that value after the call,
        ''' and no other method here reads or writes it.
        ''' </summary>
        Private m_TransactionPayAmtApplied As Double = 0.0
        ''' <summary>
        ''' Shared SQL text buffer that most methods overwrite before running a query.
        ''' GetRetainerPaymentApplied sets it to Nothing and UpdateProjectTableForRetainer resets it
        ''' to empty, so nothing may rely on its contents between calls.
        ''' </summary>
        Private m_Query As String = String.Empty
        ''' <summary>
        ''' Chooses whether GetRetainerPaymentApplied and GetRetainerPaymentPaid filter by project
        ''' or by client. It starts as Client and can only be changed through the write-only ViewBy
        ''' property.
        ''' </summary>
        Private m_ViewBy As BQWS_ViewBY = BQWS_ViewBY.Client
        ''' <summary>
        ''' Starts as an unconfigured connection, but the constructor always replaces it with the
        ''' connection passed in or one built from the session connection string.
        ''' </summary>
        Private m_OledbConnection As OleDbConnection = New OleDbConnection
        ''' <summary>
        ''' Created in the constructor and bound to the instance connection.
        ''' UpdateProjectTableForRetainer borrows it as a select command and then clears its
        ''' CommandText.
        ''' </summary>
        Private m_OledbCommand As OleDbCommand
        Private m_DeletePayment As Boolean = False

        ''' <summary>
        ''' Stored as "symbol|separator|decimal" on every transaction row written here.
        ''' GetInvDetails fills it from the invoice row, and GetCurrencyMultiplier_Format fills it
        ''' from the currency settings, defaulting to "$|,|.".
        ''' </summary>
        Private m_CurrencyDataFormat As String = String.Empty
        ''' <summary>
        ''' Copied into the CurrentMultiplier column of each saved transaction row; filled by the
        ''' same two methods as the format string, with a default of 1 in
        ''' GetCurrencyMultiplier_Format.
        ''' </summary>
        Private m_CurrentMultiplier As Short = 0
        ''' <summary>
        ''' Empty table carrying the TransactionTable schema; both save methods add one new row to
        ''' it and push that row through da_Transaction.
        ''' </summary>
        Private m_dt_Transaction As New DataTable
        ''' <summary>
        ''' Adapter whose Update inserts rows added to m_dt_Transaction. Update accepts changes by
        ''' default, so rows it has already inserted are not sent again on later saves from the same
        ''' instance.
        ''' </summary>
        Private da_Transaction As OleDb.OleDbDataAdapter
        ''' <summary>
        ''' Command builder that gives da_Transaction its INSERT command.
        ''' UpdateProjectTableForRetainer reuses this same field to hold the builder for its Project
        ''' adapter.
        ''' </summary>
        Private cb_Transaction As OleDb.OleDbCommandBuilder

        Private m_ConnStr As String = String.Empty
        ''' <summary>
        ''' Set only by DeleteP, after its delete branch succeeds; a failed or skipped delete leaves
        ''' whatever message an earlier call stored.
        ''' </summary>
        Private _rtnMessage As String = String.Empty
        ''' <summary>
        ''' A fresh business-layer object is created in CheckRetainer and in
        ''' UpdateProjectTableForRetainer to read retainer totals; CheckRetainer drops it in its
        ''' Finally block.
        ''' </summary>
        Private obj_BL_Payment As BL_Payments

        ''' <summary>
        ''' ClientID read from the unpaid invoice row by either GetInvDetails overload; the save
        ''' methods copy it into m_ClientID when the caller left ClientID empty.
        ''' </summary>
        Private _InvClientID As String = String.Empty

#End Region

#Region " Properties & Constructors "
        ''' <summary>
        ''' Must be set before calling GetRetainerPaymentApplied or GetRetainerPaymentPaid, because
        ''' both branch on it.
        ''' </summary>
        Public WriteOnly Property ViewBy() As BQWS_ViewBY
            Set(ByVal Value As BQWS_ViewBY)
                m_ViewBy = Value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the text from the last successful DeleteP on this instance.
        ''' </summary>
        Public ReadOnly Property ReturnMessage() As String
            Get
                Return (_rtnMessage)
            End Get
        End Property

        ''' <summary>
        ''' Holds a value only after one of the save methods has run an invoice lookup; before that
        ''' it is empty.
        ''' </summary>
        Public ReadOnly Property GetInvoiceClientID() As String
            Get
                Return (_InvClientID)
            End Get
        End Property

        ''' <summary>
        ''' Binds the instance to one OleDb connection and immediately loads the TransactionTable
        ''' schema through it. Any exception from that schema load is not caught here, so the
        ''' constructor fails with it.
        ''' </summary>
        Public Sub New(ByVal Connection As OleDbConnection, Optional ByVal pGetSchema As Boolean = False)
            ' When no connection is supplied, a new one is built from the session connection
            ' string. It is not opened here, because DataAdapter.Fill opens and closes a closed
            ' connection itself.
            If Connection Is Nothing Then
                Connection = New OleDbConnection
                Connection.ConnectionString = HttpContext.Current.Session("gs_ConnectString")
            End If
            m_OledbConnection = Connection

            ' On a new instance the field is always Nothing at this point, so a command is always
            ' created here.
            If m_OledbCommand Is Nothing Then
                m_OledbCommand = New OleDbCommand
            End If
            m_OledbCommand.CommandType = CommandType.Text
            m_OledbCommand.Connection = Connection

            ' Must run after m_OledbConnection is assigned, because the schema adapter is built on
            ' that field.
            GetTransactionTableSchema()

            If pGetSchema Then
                m_OledbCommand.Connection = m_OledbConnection
            End If
        End Sub

#End Region

#Region " Payment Functions "

        ''' <summary>
        ''' Reads the TransactionPayAmtApplied of the retainer row for m_PrevPayID. Retainer rows
        ''' are the ones SaveRetainerTransactionTable writes with TransactionInvNum "0". Project
        ''' view matches on ProjectID only; client view matches on either ClientID or ProjectID.
        ''' </summary>
        Public Function GetRetainerPaymentApplied() As Double
            If m_ViewBy = BQWS_ViewBY.Project Then
                m_Query = "SELECT  (TransactionTable.TransactionPayAmtApplied) " & _
                            "FROM TransactionTable, Payment " & _
                            "WHERE ((TransactionTable.ProjectID='" & m_ProjectID & "') " & _
                            "And(TransactionTable.PayID= " & m_PrevPayID.ToString & ") " & _
                            "And (TransactionTable.TransactionInvNum='0'))"
            ElseIf m_ViewBy = BQWS_ViewBY.Client Then

                'Retainer
                'NOTE Reference Field is not supported in MS Jet OLEDB Provider.
                m_Query = "SELECT  (TransactionTable.TransactionPayAmtApplied) " & _
                            "FROM TransactionTable, Payment " & _
                            "WHERE (((TransactionTable.ClientID='" & m_ClientID & "') " & _
                            "OR (TransactionTable.ProjectID='" & m_ProjectID & "')) " & _
                            "And (TransactionTable.PayID=" & m_PrevPayID.ToString & ") " & _
                            "And (TransactionTable.TransactionInvNum='0'))"

            End If

            ' If the scalar call throws, the exception is logged and the function falls through to
            ' its default return value of 0.
            Try
                ' Runs on the session-wide "cnGlobal" connection rather than on m_OledbConnection;
                ' the "Double" argument is passed through to the helper as its result type.
                m_TransactionPayAmtApplied = gf_ExecuteQueryScalar(m_Query, HttpContext.Current.Session("cnGlobal"), "Double")
                Return m_TransactionPayAmtApplied

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                m_Query = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the sum of the PRA column for the project in project view, or the sum of CRA for
        ''' the client in client view. SavePaymentTransactionRecord writes those columns on
        ''' method-10 rows. Any other view value leaves the Decimal at 0, so 0 is returned; there is
        ''' no Try, so query errors reach the caller.
        ''' </summary>
        Public Function GetRetainerPaymentPaid() As Double
            Dim lcyProjectPaid As Decimal
            '--------------------------------------------------------------------------------------
            If m_ViewBy = BQWS_ViewBY.Project Then
                'Retainer
                'NOTE Reference Field is not supported in MS Jet OLEDB Provider.
                m_Query = "SELECT SUM(TransactionTable.PRA) AS ProjectRetainerApplied "
                ' The project total covers every row of the project, whether or not it has a
                ' PayID.
                m_Query += "FROM TransactionTable "
                m_Query += "WHERE (TransactionTable.ProjectID = '" & m_ProjectID & "') "
                m_Query += ";"
                lcyProjectPaid = gf_ExecuteQueryScalar(m_Query, HttpContext.Current.Session("cnGlobal"), "Double")

            ElseIf m_ViewBy = BQWS_ViewBY.Client Then

                'Retainer
                'NOTE Reference Field is not supported in MS Jet OLEDB Provider.
                m_Query = "SELECT SUM(TransactionTable.CRA) AS ClientRetainerApplied "
                m_Query += "FROM TransactionTable "
                m_Query += "WHERE (TransactionTable.ClientID = '" & m_ClientID & "') "

                ' Unlike the project branch, the client total counts only rows that carry a PayID.
                m_Query += "AND (TransactionTable.PayID IS NOT NULL);"
                lcyProjectPaid = gf_ExecuteQueryScalar(m_Query, HttpContext.Current.Session("cnGlobal"), "Double")

            End If

            ' The sum is held as a Decimal and converted back to Double for callers.
            Return CDbl(lcyProjectPaid)
        End Function

        'Changed ID function
        Public Sub DeleteP(Optional ByVal OperationDone As String = "Deleted", _
                           Optional ByVal IsVoid As String = "0", Optional ByVal isEditmode As Boolean = False)
            ' IsVoid "0" removes the live Payment and TransactionTable rows of m_PrevPayID, and
            ' "1" removes the PaymentArchive and TransactionArchive rows. Any other value deletes
            ' neither and only reaches the LinkedFiles step. An exception stops the remaining
            ' steps and is only logged.
            Try
                If IsVoid = "0" Then
                    m_Query = "DELETE FROM Payment WHERE Payment.PayID =" & m_PrevPayID
                    ' The Payment row is removed first; the transaction rows that carry the same
                    ' PayID are still present for the lookup below.
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), m_Query)

                    ' Transaction IDs are collected before the TransactionTable delete because
                    ' they come from those rows. SQL providers get a bare PayID comparison; any
                    ' other provider gets the {guid {...}} literal form.
                    Dim dt_PayID As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select TransactionID FROM TransactionTable WHERE " & If(HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL", " PayID=" & m_PrevPayID.ToString & "", " PayID={guid {" & m_PrevPayID.ToString & "}}"), True)
                    For Each dr As DataRow In dt_PayID.Rows
                        ' Each transaction's AR detail is removed by ID before its transaction row
                        ' goes away.
                        gp_DeleteARTransactionDetail(dr(0).ToString)
                    Next

                    m_Query = "DELETE FROM TransactionTable WHERE TransactionTable.PayID =" & m_PrevPayID
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), m_Query)
                    ' The message is set only after all three deletes have run without an
                    ' exception.
                    _rtnMessage = "Payment " & OperationDone & " successfully."
                    '===============================================
                    'For ID change history
                    gp_ChangeIDHistoryAddRecord(1, "Payment", m_PrevPayID, m_PrevPayID, HttpContext.Current.Session("gs_Userid"))
                    '===============================================
                ElseIf IsVoid = "1" Then
                    ' Same order as the live branch: payment row, then AR details by transaction
                    ' ID, then the archived transaction rows.
                    m_Query = "DELETE FROM PaymentArchive WHERE PaymentArchive.PayID =" & m_PrevPayID
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), m_Query)

                    Dim dt_PayID As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select TransactionID FROM TransactionArchive WHERE " & If(HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL", " PayID=" & m_PrevPayID.ToString & "", " PayID={guid {" & m_PrevPayID.ToString & "}}"), True)
                    For Each dr As DataRow In dt_PayID.Rows
                        gp_DeleteARTransactionDetail(dr(0).ToString)
                    Next

                    m_Query = "DELETE FROM TransactionArchive WHERE TransactionArchive.PayID =" & m_PrevPayID
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), m_Query)
                    _rtnMessage = "Payment " & OperationDone & " successfully."
                    '===============================================
                    'For ID change history
                    gp_ChangeIDHistoryAddRecord(1, "PaymentArchive", m_PrevPayID, m_PrevPayID, HttpContext.Current.Session("gs_Userid"))
                    '===============================================
                End If

                ' In edit mode the linked files are kept, so a payment that is deleted and saved
                ' again keeps its attachments keyed by the same record ID.
                If isEditmode = False Then
                    m_Query = "DELETE FROM LinkedFiles WHERE LinkedFiles.LinkedRecordID =" & m_PrevPayID
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), m_Query)
                End If


            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copies every TransactionTable row and the Payment row for m_PrevPayID into
        ''' TransactionArchive and PaymentArchive. It returns True when both inserts succeed and
        ''' False after logging any exception.
        ''' </summary>
        Public Function CopyPayment() As Boolean
            Dim Adapter As OleDbDataAdapter = Nothing
            Dim Builder As OleDbCommandBuilder
            Dim Query As String
            Dim Data_Set As DataSet
            Dim DataAdaptr As OleDbDataAdapter = Nothing
            Dim lngCount As Integer
            Data_Set = New DataSet
            Builder = Nothing
            Try
                ' Loads the live transaction rows that will be copied.
                Query = "SELECT * FROM TransactionTable WHERE TransactionTable.PayID =" & m_PrevPayID.ToString & ";"
                DataAdaptr = New OleDbDataAdapter(Query, m_OledbConnection)
                DataAdaptr.Fill(Data_Set, "TransactionTable")

                ' The always-false filter loads only the archive schema, so the command builder
                ' can derive an INSERT command from it.
                Query = "SELECT * FROM TransactionArchive WHERE 1=2"
                'Create the command object
                Adapter = New OleDbDataAdapter(Query, m_OledbConnection)
                'Create the command Builder to update back to database
                Builder = New OleDbCommandBuilder(Adapter)
                Adapter.Fill(Data_Set, "TransactionArchive")

                Dim temprow As DataRow
                For lngCount = 0 To Data_Set.Tables("TransactionTable").Rows.Count - 1
                    temprow = Data_Set.Tables("TransactionTable").Rows(lngCount)
                    ' Adding ItemArray copies values by position. The archive table must have the
                    ' same columns in the same order as the live table, and each copied row enters
                    ' in the Added state so Update inserts it.
                    Data_Set.Tables("TransactionArchive").Rows.Add(temprow.ItemArray)
                Next lngCount

                ' The transaction rows are written here, before the Payment row is read. An
                ' exception in the second half therefore leaves these archive rows in place while
                ' the method returns False.
                Adapter.Update(Data_Set, "TransactionArchive")
                ' Clear empties the rows but keeps both tables, so the Payment and PaymentArchive
                ' tables are added beside them.
                Data_Set.Clear()

                'NOw inserting the data into to PaymentArchive table
                Query = "SELECT * FROM Payment WHERE Payment.PayID =" & m_PrevPayID.ToString & ";"
                DataAdaptr = New OleDbDataAdapter(Query, m_OledbConnection)
                DataAdaptr.Fill(Data_Set, "Payment")

                Query = "SELECT * FROM PaymentArchive WHERE 1=2"
                'Create the command object
                Adapter = New OleDbDataAdapter(Query, m_OledbConnection)
                'Create the command Builder to update back to database
                Builder = New OleDbCommandBuilder(Adapter)
                ' Schema-only fill again, giving the new builder an INSERT for PaymentArchive.
                Adapter.Fill(Data_Set, "PaymentArchive")

                Dim temprow1 As DataRow
                For lngCount = 0 To Data_Set.Tables("Payment").Rows.Count - 1
                    temprow1 = Data_Set.Tables("Payment").Rows(lngCount)
                    Data_Set.Tables("PaymentArchive").Rows.Add(temprow1.ItemArray)
                Next lngCount

                ' Inserts the copied Payment row, normally one, since the query matches on PayID.
                Adapter.Update(Data_Set, "PaymentArchive")
                Return True
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
                Return False
            Finally
                If DataAdaptr IsNot Nothing Then DataAdaptr = Nothing
                If Adapter IsNot Nothing Then Adapter = Nothing
                If Builder IsNot Nothing Then Builder = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Inserts one TransactionTable row that applies m_PayAmtApplied of payment m_PayID to
        ''' invoice m_InvoiceNo of project m_ProjectID, then flags the invoice rows. It returns the
        ''' new TransactionID as a string, or an empty string if the insert fails.
        ''' </summary>
        Public Function SavePaymentTransactionRecord() As String
            Dim dr_TransactionTable As DataRow
            Dim _guid As String = String.Empty
            Try
                ' Loads currency, client and AR account from the unpaid invoice row. If there is
                ' no such row, the lookup logs the error and these fields keep their earlier
                ' values.
                GetInvDetails()

                'ClientID could be improperly set
                If ClientID.Equals(String.Empty) Then
                    m_ClientID = _InvClientID
                End If
                'Adding new Row
                dr_TransactionTable = m_dt_Transaction.NewRow()

                ' Same PayID that UpdatePaymentTable writes to the Payment row, which links the
                ' two records.
                dr_TransactionTable("PayID") = m_PayID
                dr_TransactionTable("ProjectID") = m_ProjectID
                dr_TransactionTable("TransactionDate") = FormatDateTime(Now(), DateFormat.ShortDate)
                dr_TransactionTable("TransactionID") = Guid.NewGuid
                dr_TransactionTable("TransactionInvNum") = m_InvoiceNo
                dr_TransactionTable("TransactionInvSendBillFlag") = "B"
                ' Method 10 rows carry the split that CheckRetainer computed into m_CurrentCRA,
                ' m_CurrentPRA and m_CurrentPPRA. These are the columns GetRetainerPaymentPaid
                ' sums later.
                If m_payMethod = 10 Then
                    dr_TransactionTable("InvRetainerAmtApplied") = m_PayAmtApplied
                    dr_TransactionTable("CRA") = m_CurrentCRA
                    dr_TransactionTable("PRA") = m_CurrentPRA
                    dr_TransactionTable("PPRA") = m_CurrentPPRA
                    dr_TransactionTable("RootProjectID") = ParentProjectID
                    ' Zeroing after use keeps a later save on this instance from reusing a stale
                    ' split.
                    m_CurrentCRA = 0
                    m_CurrentPRA = 0
                    m_CurrentPPRA = 0
                End If
                dr_TransactionTable("TransactionJointInv") = 0
                dr_TransactionTable("TransactionManInv") = 0
                ' Methods 6 and 11 store the applied amount negated, for example 250 becomes -250;
                ' every other method stores it as given.
                If m_payMethod = 6 Or m_payMethod = 11 Then 'Debit entry for refund and NSFs
                    dr_TransactionTable("TransactionPayAmtApplied") = CDbl(m_PayAmtApplied * -1)
                Else
                    dr_TransactionTable("TransactionPayAmtApplied") = m_PayAmtApplied
                End If

                dr_TransactionTable("PaymentDate") = m_PayDate
                dr_TransactionTable("PaymentMethod") = m_payMethod
                dr_TransactionTable("InvoiceDate") = m_payInvDate
                dr_TransactionTable("ClientID") = m_ClientID
                ' LastUpdated is stored as UTC, converted from local server time.
                dr_TransactionTable("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                dr_TransactionTable("EmployeeID") = m_PayModifiedBy
                dr_TransactionTable("CurrentMultiplier") = m_CurrentMultiplier
                dr_TransactionTable("CurrencyDataFormat") = m_CurrencyDataFormat
                dr_TransactionTable("RetainagePayAmt") = m_RetainagePayAmt
                dr_TransactionTable("IsLateFeeInvoice") = m_IsLateFeeInvoice
                dr_TransactionTable("ARAccountID") = m_ARAccountID
                dr_TransactionTable("IncomeAccountID") = m_IncomeAccount

                ' This inner Try lets the row save even if either MAX lookup fails; the two
                ' columns then stay unset.
                Try
                    ' Both numbers are copied from the highest existing value for the same invoice
                    ' number, so every row of that invoice shares them; MAX is taken across all
                    ' projects.
                    dr_TransactionTable("ReferenceNum") = gf_ExecuteQueryScalar("SELECT MAX(ReferenceNum) FROM TransactionTable WHERE TransactionInvNum = '" & EscapeQuotes(m_InvoiceNo) & "';", HttpContext.Current.Session("cnGlobal"))
                    dr_TransactionTable("RFNumber") = gf_ExecuteQueryScalar("SELECT MAX(RFNumber) FROM TransactionTable WHERE TransactionInvNum = '" & EscapeQuotes(m_InvoiceNo) & "';", HttpContext.Current.Session("cnGlobal"))
                Catch ex As Exception
                    gp_LogExceptionHandler(ex)
                End Try
                m_dt_Transaction.Rows.Add(dr_TransactionTable)
                ' Only the newly added row is in the Added state, so Update sends just this row.
                da_Transaction.Update(m_dt_Transaction)
                ' The GUID is captured before UpdatePrevInvoice, so an exception there still
                ' returns the ID of the row that was already saved.
                _guid = dr_TransactionTable("TransactionID").ToString
                'Call Update PreviousInvoice
                UpdatePrevInvoice()

                Return _guid

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

            Return _guid
        End Function

        ''' <summary>
        ''' return multiple records for retainer
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks>return multiple records for retainer</remarks>
        Public Function SaveRetainerTransactionTable(ByVal isPureRet As Boolean) As Boolean
            ' Inserts a retainer TransactionTable row, marked by TransactionInvNum "0", under a
            ' new PayID. It then refreshes the project's retainer totals, inserts the matching
            ' Payment row and adds the AR record, in that order. It returns True on success, and
            ' the default False after logging any exception.
            Dim dr_TransactionTable As DataRow
            Try
                dr_TransactionTable = m_dt_Transaction.NewRow()
                dr_TransactionTable("PayID") = Guid.NewGuid
                ' The new PayID is also pushed into the inherited PayID property so callers can
                ' see which payment was created.
                PayID = dr_TransactionTable("PayID")
                If m_ProjectID = String.Empty Then
                    'If Job Cost is not installed then assign Client Ret as a Project Ret in general with Project ID as {CLIENT RETAINER} string.
                    dr_TransactionTable("ProjectID") = "{CLIENT RETAINER}"
                Else
                    dr_TransactionTable("ProjectID") = m_ProjectID.Trim
                End If
                ' TransactionDate is written as today's short date string, with no time part.
                dr_TransactionTable("TransactionDate") = Now.Date.ToShortDateString
                dr_TransactionTable("TransactionID") = Guid.NewGuid
                ' "0" is the invoice number that GetRetainerPaymentApplied looks for when it reads
                ' retainer rows.
                dr_TransactionTable("TransactionInvNum") = "0"
                dr_TransactionTable("TransactionInvSendBillFlag") = "B"
                dr_TransactionTable("TransactionJointInv") = 0
                dr_TransactionTable("TransactionManInv") = 0
                ' A pure retainer records m_PayAmtApplied; otherwise the row records the
                ' m_PayRemainder amount.
                If isPureRet Then
                    dr_TransactionTable("TransactionPayAmtApplied") = CDbl(m_PayAmtApplied)
                    If Not m_InvoiceNo.Trim.Equals(String.Empty) Then
                        ' This lookup overwrites m_ProjectID from the invoice after the ProjectID
                        ' column has already been set above. The row keeps the earlier project,
                        ' while the currency, liability-account and project-total steps below use
                        ' the invoice's project.
                        GetInvDetails(True)
                    End If
                    If ClientID.Equals(String.Empty) Then
                        m_ClientID = _InvClientID
                    End If
                Else
                    dr_TransactionTable("TransactionPayAmtApplied") = CDbl(m_PayRemainder)
                End If

                ' PaymentDate takes m_payInvDate, not m_PayDate.
                dr_TransactionTable("PaymentDate") = m_payInvDate 'ReferenceAdd:05-19-2014 for displaying payment date in nonretainer
                dr_TransactionTable("PaymentMethod") = m_payMethod
                dr_TransactionTable("ClientID") = m_ClientID ' Re adding clientID.Because If Payment is applied till the  existing retainer  the Current Client and 
                'Ret TransactionTable ClientID will be different and its value by default will be CUrrentclientID
                dr_TransactionTable("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                dr_TransactionTable("EmployeeID") = m_PayModifiedBy
                ' Replaces any currency values loaded from the invoice with the settings of the
                ' project, or of the client when there is no project.
                GetCurrencyMultiplier_Format(GetCurrencyID())

                dr_TransactionTable("CurrentMultiplier") = m_CurrentMultiplier
                dr_TransactionTable("CurrencyDataFormat") = m_CurrencyDataFormat
                'Get the Current default Retainer liability Account from project Table
                Dim rdr As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), String.Concat("SELECT LiabilityAccountID,ClassID FROM PROJECT WHERE ProjectID='" & EscapeQuotes(m_ProjectID) & "';"), True)
                ' With no Project row, for example an empty project ID, neither IncomeAccountID
                ' nor ClassID is set on the retainer row.
                If rdr IsNot Nothing AndAlso rdr.Rows.Count > 0 Then
                    If Not IsDBNull(rdr.Rows(0)("LiabilityAccountID")) Then
                        dr_TransactionTable("IncomeAccountID") = rdr.Rows(0)("LiabilityAccountID")
                    Else
                        dr_TransactionTable("IncomeAccountID") = HttpContext.Current.Session("cDefaultRetainerLiabilityAccount")
                    End If

                    If Not IsDBNull(rdr.Rows(0)("ClassID")) Then
                        dr_TransactionTable("ClassID") = rdr.Rows(0)("ClassID")
                    End If
                    rdr = Nothing
                End If

                m_dt_Transaction.Rows.Add(dr_TransactionTable)
                ' Inserts the retainer row before the project totals are recalculated, so
                ' ProjectRetainerPaid can include it.
                da_Transaction.Update(m_dt_Transaction)

                'Update ProjectConRetainer and ConRetainerTrustID to 0
                UpdateProjectTableForRetainer()

                ' The flag is True on both paths, so the Payment row's PayAmt is always
                ' m_PayAmtApplied, even when the transaction row holds m_PayRemainder.
                UpdatePaymentTableforRet(dr_TransactionTable("PayID"), True)

                'Inserting the record in AR table
                gp_InsertPaymentsIntoAR(dr_TransactionTable("TransactionID").ToString, False, False, Nothing, False)

                Return True

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
        End Function

        ''' <summary>
        ''' Inserts the Payment header for m_PayID with PayRetainer 0. It returns True on success
        ''' and False after logging an error.
        ''' </summary>
        Public Function UpdatePaymentTable() As Boolean
            Dim CommandBuilder As OleDbCommandBuilder
            Dim adapter As OleDbDataAdapter

            Dim data_Table As New DataTable 'Main table to hold data from Database.

            ' The schema-only select gives the command builder what it needs to derive an INSERT
            ' for Payment.
            adapter = New OleDbDataAdapter("SELECT * FROM Payment WHERE 1=2;", m_OledbConnection)
            CommandBuilder = New OleDbCommandBuilder(adapter)
            Try
                adapter.Fill(data_Table)
                Dim dr_Payment As DataRow
                dr_Payment = data_Table.NewRow()

                dr_Payment("PayID") = m_PayID
                dr_Payment("PayDate") = PayDate
                ' Method 10 is stored as "A" in PayMethod; any other method is stored as its
                ' number.
                If m_payMethod = 10 Then
                    dr_Payment("PayMethod") = "A"
                Else
                    dr_Payment("PayMethod") = m_payMethod
                End If

                ' Methods 6 and 11 negate the total, matching the sign
                ' SavePaymentTransactionRecord uses for their transaction rows.
                If m_payMethod = 6 Or m_payMethod = 11 Then
                    dr_Payment("PayAmt") = CDbl(m_TotalPaid * -1)
                Else
                    dr_Payment("PayAmt") = m_TotalPaid
                End If

                dr_Payment("PayRef") = m_PayRef
                dr_Payment("PayMemo") = m_PayMemo
                dr_Payment("PayRetainer") = 0
                dr_Payment("ClientID") = m_ClientID
                ' PayLastModifiedOn is stored as a local short date, while LastUpdated below is
                ' stored in UTC.
                dr_Payment("PayLastModifiedOn") = FormatDateTime(Now(), DateFormat.ShortDate)
                dr_Payment("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

                data_Table.Rows.Add(dr_Payment)
                adapter.Update(data_Table)
                Return True
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
                Return False
            Finally
                If data_Table IsNot Nothing Then
                    data_Table = Nothing
                End If
                If adapter IsNot Nothing Then
                    adapter = Nothing
                End If
                If CommandBuilder IsNot Nothing Then
                    CommandBuilder = Nothing
                End If
            End Try
        End Function
#End Region

#Region " Retainer Calculation Functions "

        'For multiple retainers and min $ amount calculation for the same
        Public Function CheckRetainer() As Boolean

            ' Splits m_PayAmtApplied across three retainer pools: the project, the root project
            ' and the client. Each pool's available amount is its Paid total minus its Applied
            ' total from BL_Payments. The split is left in m_CurrentPRA, m_CurrentPPRA and
            ' m_CurrentCRA for SavePaymentTransactionRecord. The method returns False when it
            ' clamps an over-large amount, True otherwise, and False after logging an error.
            Dim projPayRetainerApplied As Double, clientPayRetainerApplied As Double
            Dim ProjPayRetainerPaid As Double, clientpayRetainerPaid As Double, projUnappliedRetainer As Double
            Dim pparetapplied, pparetpaid As Double
            obj_BL_Payment = New BL_Payments(HttpContext.Current.Session("cnGlobal"), False)
            Try
                ' CStr of a Double is never an empty string, so this case always matches and the
                ' block runs for any amount, including zero and negative values.
                Select Case CStr(m_PayAmtApplied)
                    Case Is <> "", Is > 0
                        obj_BL_Payment.ProjectID = m_ProjectID
                        ' Despite its name, this variable holds ProjectRetainerPaid; the next
                        ' assignments likewise store Paid and Applied totals under swapped-looking
                        ' names.
                        projPayRetainerApplied = obj_BL_Payment.ProjectRetainerPaid  'Project Sum of PRA

                        obj_BL_Payment.ClientID = m_ClientID
                        clientpayRetainerPaid = obj_BL_Payment.ClientRetainerPaid 'Client Sum of CRA

                        obj_BL_Payment.ParentProjectID = m_ParentProjectID 'Rootproject ID

                        pparetpaid = obj_BL_Payment.ParentProjectRetainerPaid 'Sum of Root Project PRA

                        ProjPayRetainerPaid = obj_BL_Payment.ProjectRetainerApplied 'Sum of Project PRA

                        clientPayRetainerApplied = obj_BL_Payment.ClientRetainerApplied 'sum of CRA

                        pparetapplied = obj_BL_Payment.ParentProjectRetainerApplied 'Sum of Root project Retainer PRA
                        ' Total available = (ClientRetainerPaid - ClientRetainerApplied) +
                        ' (ProjectRetainerPaid - ProjectRetainerApplied) +
                        ' (ParentProjectRetainerPaid - ParentProjectRetainerApplied).
                        projUnappliedRetainer = CDec(clientpayRetainerPaid + projPayRetainerApplied + pparetpaid - ProjPayRetainerPaid - clientPayRetainerApplied - pparetapplied)
                        ' Rounded to the session's decimal places, with midpoint values rounded
                        ' away from zero, so the comparison below uses the same precision as
                        ' displayed amounts.
                        projUnappliedRetainer = Math.Round(CDec(projUnappliedRetainer), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero)

                        ' An amount above the total is cut down to the total, and False tells the
                        ' caller the amount changed. The m_Current* split is not computed in this
                        ' case.
                        If m_PayAmtApplied > projUnappliedRetainer Then
                            m_PayAmtApplied = projUnappliedRetainer
                            Return False

                        ElseIf m_PayAmtApplied > projPayRetainerApplied - ProjPayRetainerPaid Then
                            'first deduction item in Budget journal for project

                            Me.m_CurrentPRA = projPayRetainerApplied - ProjPayRetainerPaid
                            ' Whatever the project pool cannot cover is tested against the
                            ' root-project pool. Example: project 100, root 50, client 200 and an
                            ' amount of 180 give PRA 100, then 80 > 50 gives PPRA 50 and CRA 30.
                            If m_PayAmtApplied - m_CurrentPRA > pparetpaid - pparetapplied Then
                                'Second deduction item in Budget journal for Root project
                                m_CurrentPPRA = pparetpaid - pparetapplied
                                ' The client takes the rest only if it still has a positive
                                ' balance; otherwise CRA is 0.
                                If clientpayRetainerPaid - clientPayRetainerApplied > 0 Then
                                    'Third deduction item in Budget journal for Client
                                    Me.m_CurrentCRA = m_PayAmtApplied - (m_CurrentPRA + m_CurrentPPRA)
                                Else
                                    Me.m_CurrentCRA = 0
                                End If

                            Else
                                m_CurrentPPRA = m_PayAmtApplied - m_CurrentPRA
                                Me.m_CurrentCRA = 0
                            End If
                        Else
                            ' The project pool alone covers the amount. m_CurrentPPRA is left as
                            ' it was, which is normally 0 after SavePaymentTransactionRecord
                            ' clears it.
                            Me.m_CurrentPRA = m_PayAmtApplied
                            Me.m_CurrentCRA = 0
                        End If

                        Return True

                End Select

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                obj_BL_Payment = Nothing
            End Try
        End Function
#End Region

#Region " TE And EL Functions "

        ''' <summary>
        ''' Adds to fdt_PayDetails the billable time entries (TEBill=-1) and expense entries
        ''' (ELBillable=-1) whose TransactionID belongs to this invoice number and project. It
        ''' returns the same table, or Nothing when the invoice number is empty.
        ''' </summary>
        Public Function GetTEandELDetails(ByRef fdt_PayDetails As DataTable, ByVal pInvNo As String, pProjectId As String) As DataTable
            'Return Nothing if the Invoice # is blank
            If pInvNo = "" Then Return Nothing

            'Check to see if the Invoice # and project not already in the datatable
            If fdt_PayDetails.Select("[Inv #] = '" & EscapeQuotes(pInvNo.Trim) & "' AND [ProjectID] = '" & EscapeQuotes(pProjectId) & "'").Length = 0 Then

                'we should now build the Select statement
                Dim lstr_Select As String = ""
                ' Time amount = rate × hours × WUD × (1 + (tax1 + tax2 + tax3) / 100). For
                ' example, rate 100, hours 2, WUD 1 and taxes 5, 3, 2 give 200 + 20 = 220. The SQL
                ' branch casts to DECIMAL(14,4) and rounds to the session's decimal places; the
                ' Jet branch below leaves the value unrounded.
                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                    lstr_Select = "SELECT TimeEntry.TEID AS ID, TimeEntry.TEDate AS [Date], TimeEntry.EmployeeID, " & _
                        " TimeEntry.ProjectID, TimeEntry.ActivityID AS ActExpID, TimeEntry.TEDescription AS Description,"

                    'Issue 295 - In WebSuite If one TE entry is associated with multiple invoice then payment in none of the invoice is not possible. 
                    lstr_Select &= "ROUND(CAST(((TEBillRate*TEHours*WUD )+"
                    lstr_Select &= "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                    lstr_Select += "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Amount "

                    ' Type '1' marks time rows and '0' marks expense rows. UpdatePaidColumn uses
                    ' it to pick the PaymentDisbursement EntryType, and SaveTEAndELDisbursements
                    ' stores it as EntryType.
                    lstr_Select += ",'1' AS Type,CAST( 0.0 AS DECIMAL(14,2)) AS Paid,CAST( 0.0 AS DECIMAL(14,2)) AS Balance,CAST( 0.0 AS DECIMAL(14,2)) AS" & _
                        " AmountApplied,CAST( 0 AS int) AS  Apply,'" & EscapeQuotes(pInvNo) & "' AS [Inv #] "
                    lstr_Select += " FROM TimeEntry "
                    lstr_Select &= " WHERE TimeEntry.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) AND TEBill=-1"
                Else
                    lstr_Select = "SELECT TimeEntry.TEID AS ID, TimeEntry.TEDate AS [Date], TimeEntry.EmployeeID, " & _
                        " TimeEntry.ProjectID, TimeEntry.ActivityID AS ActExpID, TimeEntry.TEDescription AS Description,"
                    'Issue 295 - In WebSuite If one TE entry is associated with multiple invoice then payment in none of the invoice is not possible. 
                    lstr_Select += "(((TEBillRate*TEHours*WUD) + "
                    lstr_Select += "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                    lstr_Select += "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100))))) AS Amount "
                    lstr_Select += ",'1' AS Type,cdbl(0.00) AS Paid,cdbl(0.00) AS Balance,cdbl(0.00) AS" & _
                        " AmountApplied,cdbl(0) AS Apply,'" & EscapeQuotes(pInvNo) & "' AS [Inv #] "
                    lstr_Select += " FROM TimeEntry "
                    lstr_Select &= " WHERE TimeEntry.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) AND TEBill=-1"

                End If

                ' UNION ALL takes its column names from the first SELECT, so expense columns
                ' appear under the time-entry aliases such as ID, Date and Amount.
                lstr_Select &= " UNION ALL "

                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                    lstr_Select &= " SELECT ExpenseLog.ELID, ExpenseLog.ELDate, ExpenseLog.EmployeeID, " & _
                      " ExpenseLog.ProjectID, ExpenseLog.ExpID, ExpenseLog.ELDescription, " & _
                      "  ExpenseLog.ELChgAmt,'0' AS Type,CAST( 0.0 AS DECIMAL(14,2)) AS Paid,CAST( 0.0 AS DECIMAL(14,2)) AS Balance,CAST( 0.0 AS DECIMAL(14,2)) AS " & _
                        " AmountApplied,CAST( 0 AS int) AS  Apply,'" & EscapeQuotes(pInvNo) & "' AS [Inv #]   " & _
                        "FROM ExpenseLog"
                    lstr_Select &= " WHERE ExpenseLog.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) AND ELBillable=-1 ;"
                Else
                    lstr_Select &= " SELECT ExpenseLog.ELID, ExpenseLog.ELDate, ExpenseLog.EmployeeID, " & _
                       " ExpenseLog.ProjectID, ExpenseLog.ExpID, ExpenseLog.ELDescription, " & _
                       "  ExpenseLog.ELChgAmt,'0' AS Type,cdbl(0.00) AS Paid,cdbl(0.00) AS Balance,cdbl(0.00) AS" & _
                        " AmountApplied,cdbl(0) AS Apply,'" & EscapeQuotes(pInvNo) & "' AS [Inv #]   " & _
                        "FROM ExpenseLog"
                    lstr_Select &= " WHERE ExpenseLog.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) AND ELBillable=-1 ;"

                End If

                Dim lDTTEEL As DataTable
                Try
                    ' The four ? markers are bound by position, so the values must follow the
                    ' order invoice, project, invoice, project.
                    lDTTEEL = GetParameterizedTable(lstr_Select, pInvNo, pProjectId, pInvNo, pProjectId)
                    If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        ' On SQL the merge ignores columns the target lacks; on other providers
                        ' the default merge adds any missing columns to fdt_PayDetails.
                        fdt_PayDetails.Merge(lDTTEEL, False, MissingSchemaAction.Ignore)
                    Else
                        fdt_PayDetails.Merge(lDTTEEL)
                    End If

                Catch ex As Exception
                    gp_LogExceptionHandler(ex)
                End Try

            End If
            Return fdt_PayDetails
        End Function

        ''' <summary>
        ''' Builds the same time and expense list for an invoice as GetTEandELDetails, plus a
        ''' PreviousApplied column, and fills Paid and Balance from the earlier disbursements.
        ''' Unlike GetTEandELDetails, it does not check for rows already loaded.
        ''' </summary>
        Public Function GetTEandELDetailsOFPaidInvoice(ByVal pInvoiceNo As String, ByVal pProjectID As String, _
                                                       ByVal pPaid As Double, ByVal pNetBill As Double) As DataTable

            '---------------------------------------------------------------------------
            Dim myString As String = ""
            Dim dt_Detail As DataTable = Nothing

            '---------------------------------------------------------------------------
            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                myString = "SELECT TimeEntry.TEID AS ID, TimeEntry.TEDate AS [Date], TimeEntry.EmployeeID, " & _
                    " TimeEntry.ProjectID, TimeEntry.ActivityID AS ActExpID, TimeEntry.TEDescription AS Description,"
                myString &= "ROUND(CAST(((TEBillRate*TEHours*WUD )+"
                myString &= "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                myString += "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100)))) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Amount "
                ' PreviousApplied starts at zero here and is filled by UpdatePaidColumn from
                ' earlier disbursements.
                myString += ",'1' AS Type,ROUND(CAST( 0.0 AS DECIMAL(14,2))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Paid,CAST( 0.0 AS DECIMAL(14,2)) AS Balance,CAST( 0.0 AS DECIMAL(14,2)) AS" & _
                   " AmountApplied,CAST( 0 AS int) AS  Apply,'" & EscapeQuotes(pInvoiceNo) & "' AS [Inv #],CAST( 0.0 AS DECIMAL(14,2)) AS PreviousApplied "
                myString &= " FROM TimeEntry "
                myString &= " WHERE TimeEntry.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) "
                myString &= " AND TEBill=-1 "

            Else
                myString = "SELECT TimeEntry.TEID AS ID, TimeEntry.TEDate AS [Date], TimeEntry.EmployeeID, " & _
                   " TimeEntry.ProjectID, TimeEntry.ActivityID AS ActExpID, TimeEntry.TEDescription AS Description,"
                myString &= "(((TEBillRate*TEHours*WUD) + "
                myString &= "(TimeEntry.WUD*TimeEntry.TEHours*TimeEntry.TEBillRate*((((TimeEntry.tetax1)+ "
                myString &= "(TimeEntry.tetax2)+(TimeEntry.tetax3))/100))))) AS Amount, '1' AS Type, "
                myString &= "cdbl(0.00) AS Paid,cdbl(0.00) AS Balance,cdbl(0.00) AS" & _
                   " AmountApplied,cdbl(0) AS Apply,'" & EscapeQuotes(pInvoiceNo) & "' AS [Inv #],cdbl(0.00) AS PreviousApplied "
                myString &= " FROM TimeEntry "
                myString &= " WHERE TimeEntry.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) "
                myString &= " AND TEBill=-1 "

            End If

            myString &= " UNION ALL "

            If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                myString &= " SELECT ExpenseLog.ELID, ExpenseLog.ELDate, ExpenseLog.EmployeeID, " & _
              " ExpenseLog.ProjectID, ExpenseLog.ExpID, ExpenseLog.ELDescription, " & _
              "  ExpenseLog.ELChgAmt,'0' AS Type,CAST( 0.0 AS DECIMAL(14,2)) AS Paid,CAST( 0.0 AS DECIMAL(14,2)) AS Balance,CAST( 0.0 AS DECIMAL(14,2)) AS " & _
                   " AmountApplied,CAST( 0 AS int) AS  Apply,'" & EscapeQuotes(pInvoiceNo) & "' AS [Inv #],CAST( 0.0 AS DECIMAL(14,2)) AS PreviousApplied   " & _
                   "FROM ExpenseLog"
                myString &= " WHERE ExpenseLog.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) "
                myString &= " AND ELBillable=-1 "
            Else
                myString &= " SELECT ExpenseLog.ELID, ExpenseLog.ELDate, ExpenseLog.EmployeeID, " & _
                 " ExpenseLog.ProjectID, ExpenseLog.ExpID, ExpenseLog.ELDescription, " & _
                 "  ExpenseLog.ELChgAmt,'0' AS Type,cdbl(0.00) AS Paid,cdbl(0.00) AS Balance,cdbl(0.00) AS" & _
                   " AmountApplied,cdbl(0) AS Apply,'" & EscapeQuotes(pInvoiceNo) & "' AS [Inv #],cdbl(0.00) AS PreviousApplied   " & _
                   "FROM ExpenseLog"
                myString &= " WHERE ExpenseLog.TransactionID IN(SELECT TransactionID From TransactionTable" & " Where TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=?) "
                myString &= " AND ELBillable=-1 "
            End If

            ' Bound by position in the order invoice, project, invoice, project.
            dt_Detail = GetParameterizedTable(myString, pInvoiceNo, pProjectID, pInvoiceNo, pProjectID)

            ' The same table is passed as both arguments; in already-paid mode only dtTemp is read
            ' and returned.
            dt_Detail = UpdatePaidColumn(dt_Detail, pPaid, pNetBill, dt_Detail, True)


            'Alert if No Entries added
            If dt_Detail.Rows.Count <= 0 Then
                ' With no matching entries the user sees an alert and the caller gets Nothing
                ' instead of an empty table.
                Alert.Show("No Time/Expense entries are associated with the current selected payment.", "", False, "", "Alert Panel")
                Return Nothing
            End If

            Return dt_Detail
        End Function

        ''' <summary>
        ''' Spreads a payment over the time and expense rows of one invoice. Each row first gets its
        ''' earlier disbursements as Paid, then a share of its remaining Balance in proportion to
        ''' how much of the outstanding bill is being paid. Both modes reset the session
        ''' ServiceBalance and ExpenseBalance to 0, and only the second mode adds to them.
        ''' </summary>
        Public Function UpdatePaidColumn(ByRef fdt_Paydetails As DataTable, ByVal pPaid As Double, ByVal pNetBill As Double, _
                                         ByVal dtTemp As DataTable, Optional ByVal isAlreadyPAid As Boolean = False, Optional ByVal pInvRetainerAmtApplied As Double = 0, Optional ByVal pDiscount As Double = 0, Optional ByVal pInvNo As String = "", Optional ByVal pProjectID As String = "") As DataTable
            Dim i As Integer
            Dim aPercentage As Double
            Dim AppliedtotPAidinrow As Decimal
            Dim sValue As String
            Dim TotTEandELTaxPaid As Decimal, TotELTaxPaid As Decimal

            ' Already-paid mode works on dtTemp and ignores the invoice, project, retainer and
            ' discount arguments.
            If isAlreadyPAid Then
                HttpContext.Current.Session("ServiceBalance") = 0
                HttpContext.Current.Session("ExpenseBalance") = 0
                If dtTemp IsNot Nothing AndAlso dtTemp.Rows.Count > 0 Then
                    For i = 0 To dtTemp.Rows.Count - 1
                        Try
                            If dtTemp.Rows(i)("Type") = "1" Then 'for Services
                                ' Jet receives the {guid {...}} literal; other providers receive
                                ' the ID as a braced string.
                                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=1 AND TEELID = {guid {" & dtTemp.Rows(i)("ID").ToString & "}};", HttpContext.Current.Session("cnGlobal"))
                                Else
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=1 AND TEELID = '{" & dtTemp.Rows(i)("ID").ToString & "}';", HttpContext.Current.Session("cnGlobal"))
                                End If
                            Else 'for Expenses
                                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=0 AND TEELID = {guid {" & dtTemp.Rows(i)("ID").ToString & "}};", HttpContext.Current.Session("cnGlobal"))
                                Else
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=0 AND TEELID = '{" & dtTemp.Rows(i)("ID").ToString & "}';", HttpContext.Current.Session("cnGlobal"))
                                End If
                            End If

                            ' An empty result, meaning no disbursements yet, sets Paid and
                            ' PreviousApplied to 0.
                            If sValue <> "" Then
                                dtTemp.Rows(i).BeginEdit()
                                dtTemp.Rows(i)("Paid") = sValue
                                dtTemp.Rows(i)("PreviousApplied") = sValue
                                ' Running total of earlier disbursements across all rows, used to
                                ' exclude them from the share below.
                                AppliedtotPAidinrow += CDec(sValue)
                            Else
                                dtTemp.Rows(i)("Paid") = 0
                                dtTemp.Rows(i)("PreviousApplied") = 0
                            End If



                            dtTemp.Rows(i)("Balance") = dtTemp.Rows(i)("Amount") - dtTemp.Rows(i)("Paid")


                            dtTemp.Rows(i).EndEdit()
                        Catch ex As Exception
                            gp_LogExceptionHandler(ex)
                        End Try
                    Next
                    dtTemp.AcceptChanges()

                    ' Share = (pPaid - prior) / (pNetBill - prior), or 1 when both differences are
                    ' zero. Example: two rows of 100, no prior disbursements, pPaid 150 and
                    ' pNetBill 200 give 0.75, so each row ends with Paid 75 and Balance 25.
                    If ((pNetBill - AppliedtotPAidinrow = 0) AndAlso (pPaid - AppliedtotPAidinrow = 0)) Then
                        aPercentage = 1.0

                    Else
                        aPercentage = CDbl(pPaid - AppliedtotPAidinrow) / CDbl(pNetBill - AppliedtotPAidinrow)
                    End If

                    For i = 0 To dtTemp.Rows.Count - 1

                        ' Rows already fully paid keep their values.
                        If dtTemp.Rows(i)("Balance") <> 0 Then

                            dtTemp.BeginInit()
                            dtTemp.Rows(i)("Paid") = dtTemp.Rows(i)("Paid") + dtTemp.Rows(i)("Balance") * aPercentage
                            dtTemp.Rows(i)("Balance") = dtTemp.Rows(i)("Amount") - dtTemp.Rows(i)("Paid")
                            dtTemp.EndInit()

                        End If
                    Next
                    dtTemp.AcceptChanges()
                End If

                Return dtTemp
            Else

                ' New-payment mode works only on rows of fdt_Paydetails that match both pInvNo and
                ' pProjectID; rows of other invoices in the table are left as they are.
                HttpContext.Current.Session("ServiceBalance") = 0
                HttpContext.Current.Session("ExpenseBalance") = 0
                Dim ServicePercentage As Decimal = Decimal.One
                Dim ExpensePercentage As Decimal = Decimal.One
                Dim strQry As String = ""
                Dim TotappliedELTAX As Decimal
                Dim TotELapplied As Decimal
                Dim TotTEBillApplied As Decimal
                Dim TotTEHourApplied As Decimal
                Dim dt_Invoice As DataTable
                strQry = "SELECT ServiceAmt, ServiceTaxAmt, MainServiceTaxAmt, ExpAmt, ExpTaxAmt, MainExpenseTaxAmt FROM TransactionTable "
                strQry &= "WHERE (TransactionInvNum = ?) "
                strQry &= "AND (ProjectID = ?)  AND (PayID IS NULL);"
                ' Tax totals come from the unpaid invoice row (PayID IS NULL) of this invoice and
                ' project; with no such row both factors stay at 1.
                dt_Invoice = GetParameterizedTable(strQry, pInvNo, pProjectID)

                If dt_Invoice IsNot Nothing AndAlso dt_Invoice.Rows.Count > 0 Then

                    If Not IsDBNull(dt_Invoice.Rows(0)("MainServiceTaxAmt")) Then
                        TotTEBillApplied = CDec(dt_Invoice.Rows(0)("MainServiceTaxAmt"))
                    End If

                    If Not IsDBNull(dt_Invoice.Rows(0)("MainExpenseTaxAmt")) Then
                        TotELTaxPaid = CDec(dt_Invoice.Rows(0)("MainExpenseTaxAmt"))
                    End If

                    If Not IsDBNull(dt_Invoice.Rows(0)("ServiceAmt")) Then
                        TotTEHourApplied = CDec(dt_Invoice.Rows(0)("ServiceAmt"))
                    End If

                    If Not IsDBNull(dt_Invoice.Rows(0)("ServiceTaxAmt")) Then
                        TotTEandELTaxPaid = CDec(dt_Invoice.Rows(0)("ServiceTaxAmt"))
                    End If

                    If Not IsDBNull(dt_Invoice.Rows(0)("ExpAmt")) Then
                        TotELapplied = CDec(dt_Invoice.Rows(0)("ExpAmt"))
                    End If

                    If Not IsDBNull(dt_Invoice.Rows(0)("ExpTaxAmt")) Then
                        TotappliedELTAX = CDec(dt_Invoice.Rows(0)("ExpTaxAmt"))
                    End If

                    ' Service factor = 1 + MainServiceTaxAmt / (ServiceAmt + ServiceTaxAmt). For
                    ' example, 1000, 0 and 50 give 1.05. A zero denominator with a nonzero
                    ' MainServiceTaxAmt makes Decimal division throw, and nothing in this method
                    ' catches it.
                    If TotTEBillApplied <> decimal.Zero Then
                        ServicePercentage = Decimal.One + (TotTEBillApplied) / (TotTEHourApplied + TotTEandELTaxPaid)
                        If ServicePercentage = decimal.Zero Then
                            ServicePercentage = Decimal.One
                        End If
                    End If

                    ' Expense factor = 1 + MainExpenseTaxAmt / (ExpAmt + ExpTaxAmt), applied the
                    ' same way to expense rows.
                    If TotELTaxPaid <> decimal.Zero Then

                        ExpensePercentage = Decimal.One + (TotELTaxPaid) / (TotELapplied + TotappliedELTAX)
                        If ExpensePercentage = decimal.Zero Then
                            ExpensePercentage = Decimal.One
                        End If

                    End If

                End If

                If fdt_Paydetails IsNot Nothing AndAlso fdt_Paydetails.Rows.Count > 0 Then
                    For i = 0 To fdt_Paydetails.Rows.Count - 1

                        If fdt_Paydetails.Rows(i)("Inv #") <> pInvNo Then
                            Continue For
                        End If
                        If fdt_Paydetails.Rows(i)("ProjectID") <> pProjectID Then
                            Continue For
                        End If

                        Try
                            If fdt_Paydetails.Rows(i)("Type") = "1" Then 'for Services
                                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=1 AND TEELID = {guid {" & fdt_Paydetails.Rows(i)("ID").ToString & "}};", HttpContext.Current.Session("cnGlobal"))
                                Else
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=1 AND TEELID = '{" & fdt_Paydetails.Rows(i)("ID").ToString & "}';", HttpContext.Current.Session("cnGlobal"))
                                End If
                                ' Amount is scaled in place, so each call on the same loaded rows
                                ' multiplies it again; run this mode once per loaded invoice.
                                fdt_Paydetails.Rows(i)("Amount") *= ServicePercentage

                            Else 'for Expenses
                                If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=0 AND TEELID = {guid {" & fdt_Paydetails.Rows(i)("ID").ToString & "}};", HttpContext.Current.Session("cnGlobal"))
                                Else
                                    sValue = gf_ExecuteQueryScalar("SELECT SUM(Amount) FROM PaymentDisbursement WHERE EntryType=0 AND TEELID = '{" & fdt_Paydetails.Rows(i)("ID").ToString & "}';", HttpContext.Current.Session("cnGlobal"))
                                End If
                                fdt_Paydetails.Rows(i)("Amount") *= ExpensePercentage


                            End If

                            If sValue <> "" Then
                                fdt_Paydetails.Rows(i).BeginEdit()
                                fdt_Paydetails.Rows(i)("Paid") = sValue
                                fdt_Paydetails.Rows(i)("PreviousApplied") = sValue
                                AppliedtotPAidinrow += CDec(sValue)
                            Else
                                fdt_Paydetails.Rows(i)("Paid") = 0
                                fdt_Paydetails.Rows(i)("PreviousApplied") = 0
                            End If

                            fdt_Paydetails.Rows(i)("Balance") = fdt_Paydetails.Rows(i)("Amount") - fdt_Paydetails.Rows(i)("Paid")

                            fdt_Paydetails.Rows(i).EndEdit()
                        Catch ex As Exception
                            gp_LogExceptionHandler(ex)
                        End Try

                    Next
                    fdt_Paydetails.AcceptChanges()

                    ' Discount and retainer applied count as paid on both sides of the share.
                    Dim ptot As Decimal = CDec(pPaid)
                    ptot += pDiscount

                    ptot += pInvRetainerAmtApplied

                    Dim ntot As Decimal = CDec(pNetBill)
                    ntot += pDiscount

                    ntot += pInvRetainerAmtApplied

                    ' Share = (paid + discount + retainer - prior) / (net + discount + retainer -
                    ' prior). For example, net 200, paid 100, discount 20, retainer 30 and prior 0
                    ' give 150 / 250 = 0.6.
                    If ntot - AppliedtotPAidinrow = 0 Then
                        aPercentage = 1.0
                    Else
                        aPercentage = CDbl((ptot - AppliedtotPAidinrow) / (ntot - AppliedtotPAidinrow))
                    End If

                    For i = 0 To fdt_Paydetails.Rows.Count - 1
                        If fdt_Paydetails.Rows(i)("Inv #") <> pInvNo Then
                            Continue For
                        End If
                        If fdt_Paydetails.Rows(i)("ProjectID") <> pProjectID Then
                            Continue For
                        End If
                        If fdt_Paydetails.Rows(i)("Balance") <> 0 Then

                            fdt_Paydetails.BeginInit()
                            fdt_Paydetails.Rows(i)("Paid") = fdt_Paydetails.Rows(i)("Paid") + (fdt_Paydetails.Rows(i)("Balance") * aPercentage)
                            fdt_Paydetails.Rows(i)("Balance") = fdt_Paydetails.Rows(i)("Amount") - fdt_Paydetails.Rows(i)("Paid")

                            fdt_Paydetails.EndInit()

                            ' For NSF and Debit methods the session totals collect the Paid
                            ' amounts; for every other method they collect the remaining Balance,
                            ' split by service and expense type.
                            If (PayMethod = BQWS_PayMethod.NSF OrElse PayMethod = BQWS_PayMethod.Debit) Then
                                If fdt_Paydetails.Rows(i)("Type") = "1" Then
                                    HttpContext.Current.Session("ServiceBalance") += fdt_Paydetails.Rows(i)("Paid")
                                Else
                                    HttpContext.Current.Session("ExpenseBalance") += fdt_Paydetails.Rows(i)("Paid")
                                End If
                            Else
                                If fdt_Paydetails.Rows(i)("Type") = "1" Then
                                    HttpContext.Current.Session("ServiceBalance") += fdt_Paydetails.Rows(i)("Balance")
                                Else
                                    HttpContext.Current.Session("ExpenseBalance") += fdt_Paydetails.Rows(i)("Balance")
                                End If
                            End If
                        End If
                    Next
                    fdt_Paydetails.AcceptChanges()

                End If

                Return fdt_Paydetails
            End If


        End Function

        ''' <summary>
        ''' Writes one PaymentDisbursement row for each applied entry (Apply &lt;&gt; 0) of every
        ''' invoice and project pair that TransactionTable links to PayID, then empties
        ''' fdt_PayDetails. It must run after the payment's transaction rows are saved, since it
        ''' finds the invoices through them.
        ''' </summary>
        Public Sub SaveTEAndELDisbursements(ByRef fdt_PayDetails As DataTable, ByVal PayID As String)
            Try
                ' An empty table skips the inserts but still reaches the Clear below.
                If fdt_PayDetails.Rows.Count > 0 Then

                    'We will load the PaymentDiusbursement table and setup the command 
                    Dim lstrPaymentDisbursement As String = "SELECT * FROM PaymentDisbursement WHERE 1=2"
                    Dim lAdapter As OleDbDataAdapter = Nothing
                    Dim lBuilder As OleDbCommandBuilder = Nothing
                    lAdapter = New OleDbDataAdapter(lstrPaymentDisbursement, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    Dim lDTBDisb As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lstrPaymentDisbursement, True)
                    ' The always-false filter loads only the schema; the builder below derives the
                    ' INSERT command from this adapter.
                    lAdapter.Fill(lDTBDisb)
                    lBuilder = New OleDbCommandBuilder(lAdapter)

                    'Now we need the Invoice Numbers and Project IDs for the PayID
                    If HttpContext.Current.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        lstrPaymentDisbursement = "SELECT TransactionInvNum, ProjectID FROM TransactionTable " & _
                            "WHERE PayID = '" & PayID & "';"
                    Else
                        lstrPaymentDisbursement = "SELECT TransactionInvNum, ProjectID FROM TransactionTable " & _
                            "WHERE PayID = {guid {" & PayID & "}};"
                    End If
                    ' One row per invoice and project pair paid by this PayID.
                    Dim lDTBAPDT As DataTable = gf_GetDataTable(HttpContext.Current.Session("CnGlobal"), lstrPaymentDisbursement, 1, 100, 1000, True)
                    'Now we need to loop through every invoice ID in the table and appropriately update every time and expense entry
                    If Not lDTBAPDT Is Nothing AndAlso lDTBAPDT.Rows.Count > 0 Then

                        Dim lstrInvNo As String
                        Dim lstrProj As String
                        Dim lDRowArray As DataRow()
                        Dim lDRowDisb As DataRow

                        'we need to loop through the Manual Invoice table to find each invoice and corresponding project
                        For lCntRows As Integer = 0 To lDTBAPDT.Rows.Count - 1
                            lstrProj = lDTBAPDT.Rows(lCntRows)("ProjectID") & ""
                            lstrInvNo = lDTBAPDT.Rows(lCntRows)("TransactionInvNum") & ""

                            ' Only rows the user marked to apply are turned into disbursements.
                            lDRowArray = fdt_PayDetails.Select("ProjectID = '" & gf_CleanString(lstrProj) & "' AND [Inv #] = '" & EscapeQuotes(lstrInvNo) & "' AND Apply <> 0")
                            'see if there are any records to update
                            If lDRowArray Is Nothing OrElse lDRowArray.Length <= 0 Then
                            Else
                                'we need to loop through the records
                                For lCntDisb As Integer = 0 To lDRowArray.Length - 1
                                    lDRowDisb = lDTBDisb.NewRow
                                    lDRowDisb("PaymentDisbursementID") = Guid.NewGuid.ToString
                                    lDRowDisb("PayID") = PayID
                                    ' TEELID is the time or expense entry ID, and EntryType is its
                                    ' Type flag: '1' for time, '0' for expense. UpdatePaidColumn
                                    ' later sums disbursements by these two columns.
                                    lDRowDisb("TEELID") = lDRowArray(lCntDisb)("ID")
                                    lDRowDisb("Amount") = lDRowArray(lCntDisb)("AmountApplied")
                                    lDRowDisb("EntryType") = lDRowArray(lCntDisb)("Type")
                                    lDRowDisb("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                                    lDTBDisb.Rows.Add(lDRowDisb)
                                    ' Update runs once per added row; earlier rows are already
                                    ' accepted, so each call inserts only the new row.
                                    lAdapter.Update(lDTBDisb)
                                Next
                            End If


                        Next

                    End If
                End If

                'Now we need to clear the rows from the payment datatable
                fdt_PayDetails.Rows.Clear()

            Catch ex As Exception
                ' On an exception the table is not cleared, so the caller still holds the entries.
                gp_LogExceptionHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Removes every disbursement of a payment, typically before SaveTEAndELDisbursements
        ''' writes them again. Non-SQL providers get the {guid {...}} literal and SQL gets a braced
        ''' string.
        ''' </summary>
        Public Sub DeletePaymentDisbursement(ByVal ls_PayID)
            Try
                Dim lstrSQL As String = ""
                lstrSQL = "DELETE FROM PaymentDisbursement WHERE "
                If HttpContext.Current.Session("gs_DataProvider").ToUpper.ToUpper <> "SQL" Then
                    lstrSQL += "PayID={guid {" & ls_PayID & "}};"
                Else
                    lstrSQL += "PayID='{" & ls_PayID & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lstrSQL)

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Zeroes AmountApplied and Apply on the rows of one invoice, then removes every row of
        ''' every invoice, so the table is always empty on return.
        ''' </summary>
        Public Sub RevertPaymentDisbursements(ByRef fdt_PayDetails As DataTable, pInvNo As String)
            Dim i As Integer
            For i = 0 To fdt_PayDetails.Rows.Count - 1
                'Check for invoice number
                If fdt_PayDetails.Rows(i)("Inv #") = pInvNo Then


                    'Set the amount applied to 0
                    fdt_PayDetails.Rows(i)("AmountApplied") = 0

                    'turn off apply
                    fdt_PayDetails.Rows(i)("Apply") = 0

                End If
            Next
            'Clear the rows
            fdt_PayDetails.Rows.Clear()
        End Sub
#End Region

#Region " Retainer Functions "
        ''' <summary>
        ''' Recalculates a project's ProjectConRetainer from ProjectRetainerPaid and gives each
        ''' phase child its PhasePercent share. SaveRetainerTransactionTable calls it after
        ''' inserting the retainer row; exceptions are logged and not passed on.
        ''' </summary>
        Private Sub UpdateProjectTableForRetainer()
            Dim Data_Set As DataSet = New DataSet
            Dim myAdapter As OleDbDataAdapter = Nothing
            Dim ProjectStatus As String = "Active"
            Dim retainerPaid As Double = 0

            Try

                obj_BL_Payment = New BL_Payments(HttpContext.Current.Session("cnGlobal"), False)
                'Project ID Code
                obj_BL_Payment.ProjectID = m_ProjectID
                ' Read before any update, so the total already includes the retainer row just
                ' inserted.
                retainerPaid = obj_BL_Payment.ProjectRetainerPaid
                m_Query = "SELECT * FROM Project WHERE ProjectID = '" & EscapeQuotes(m_ProjectID) & "';"
                myAdapter = New OleDbDataAdapter(m_Query, m_OledbConnection)
                ' This builder attaches to myAdapter, and it generates the UPDATE used for the
                ' phase rows below.
                cb_Transaction = New OleDbCommandBuilder(myAdapter)

                myAdapter.Fill(Data_Set, "Project")
                With Data_Set.Tables("Project")
                    If .Rows.Count > 0 Then
                        .Rows(0)("ProjectConRetainer") = retainerPaid
                        ProjectStatus = .Rows(0)("ProjectStatus")
                        ' The project row is saved by this direct UPDATE statement; the in-memory
                        ' change to the row is never sent through the adapter.
                        m_Query = "UPDATE Project SET ProjectConRetainer=" & retainerPaid & _
                                  " WHERE ProjectID = '" & EscapeQuotes(CStr(.Rows(0).Item("ProjectID"))) & "'"

                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), m_Query)
                    End If
                End With

                'Update Phase
                m_Query = "SELECT * FROM Project WHERE ProjectIsPhase = -1 AND  ParentProjectID = '" & EscapeQuotes(m_ProjectID) & "'"
                m_OledbCommand.CommandText = m_Query
                ' The shared command replaces the select command, so the builder derives its
                ' UPDATE from the phase query's Project columns.
                myAdapter.SelectCommand = m_OledbCommand
                myAdapter.Fill(Data_Set, "PhaseProjectTable")

                Dim i As Integer
                Dim percent As String
                With Data_Set.Tables("PhaseProjectTable")
                    If .Rows.Count > 0 Then
                        For i = 0 To .Rows.Count - 1                            'Fixed BUG 2050
                            If IsDBNull(.Rows(i)("PhasePercent")) Then
                                percent = 0
                            Else
                                percent = .Rows(i)("PhasePercent")
                            End If
                            ' Each phase gets retainer × PhasePercent / 100; for example, 1000 at
                            ' 25 percent gives 250. A null PhasePercent gives 0.
                            .Rows(i)("ProjectConRetainer") = retainerPaid * (percent / 100)
                        Next
                        ' Only the phase rows changed above are written back.
                        myAdapter.Update(Data_Set, "PhaseProjectTable")

                    End If
                End With

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                If Data_Set IsNot Nothing Then
                    Data_Set = Nothing
                End If
                If myAdapter IsNot Nothing Then
                    myAdapter = Nothing
                End If
                m_Query = String.Empty
                ' Clearing the text keeps the shared command from carrying the phase query into
                ' later use.
                m_OledbCommand.CommandText = Nothing
            End Try
        End Sub
#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Doubles single quotes for use inside SQL string literals, for example A'B becomes A''B;
        ''' Nothing becomes an empty string.
        ''' </summary>
        Private Function EscapeQuotes(ByVal pValue As String) As String
            Return If(pValue, String.Empty).Replace("'", "''")
        End Function

        ''' <summary>
        ''' Binds the values in order to the ? markers, because OleDb parameters are positional and
        ''' the names are ignored. A Nothing value is bound as an empty string, and the adapter is
        ''' disposed when the method ends.
        ''' </summary>
        Private Function GetParameterizedTable(ByVal pQuery As String, ByVal ParamArray pValues() As Object) As DataTable
            Dim dt As New DataTable
            Using adapter As New OleDbDataAdapter(pQuery, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                For Each value As Object In pValues
                    adapter.SelectCommand.Parameters.AddWithValue("?", If(value, String.Empty))
                Next
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Reads the currency of the project, or of the client when m_ProjectID is blank. It
        ''' returns Guid.Empty unless the value parses in "D" form, and with Guid.Empty the format
        ''' lookup finds no settings and keeps its defaults.
        ''' </summary>
        Private Function GetCurrencyID() As Guid
            If m_ProjectID.Trim = String.Empty Then
                m_Query = "SELECT CurrencyID FROM Client WHERE ClientID='" & m_ClientID.Trim & "';"
            Else
                m_Query = "SELECT CurrencyID FROM Project WHERE ProjectID='" & EscapeQuotes(m_ProjectID.Trim) & "';"
            End If
            Dim CurID As Object = gf_ExecuteQueryScalar(m_Query, HttpContext.Current.Session("cnGlobal"))
            Dim Currguid As Guid
            If Guid.TryParseExact(CurID, "D", Currguid) = True Then
                Return Currguid
            End If
            Return Guid.Empty
        End Function

        ''' <summary>
        ''' Loads currency, client and AR account from the first unpaid row (PayID IS NULL) for
        ''' m_InvoiceNo and m_ProjectID. With no row, Rows(0) throws, the error is logged, and the
        ''' fields keep their earlier values.
        ''' </summary>
        Private Sub GetInvDetails()
            Dim Adapter As OleDbDataAdapter = Nothing
            Dim SelQueryToLoadDataTable As StringBuilder
            Dim dt_Invoice As DataTable
            SelQueryToLoadDataTable = New StringBuilder
            dt_Invoice = New DataTable()
            Try
                SelQueryToLoadDataTable.Append("Select ProjectID,ClientID,CurrentMultiplier,CurrencyDataFormat, ARAccountID from TransactionTable Where ")
                SelQueryToLoadDataTable.Append("TransactionTable.TransactionInvNum=? AND TransactionTable.ProjectID=? ")
                SelQueryToLoadDataTable.Append("AND  TransactionTable.PayID IS NULL;")

                'Creating the adapter to read the Database
                Adapter = New OleDbDataAdapter(SelQueryToLoadDataTable.ToString, m_OledbConnection)
                ' The names are ignored by OleDb; the values fill the two ? markers in this order.
                Adapter.SelectCommand.Parameters.AddWithValue("@InvNum", If(m_InvoiceNo, String.Empty))
                Adapter.SelectCommand.Parameters.AddWithValue("@ProjectID", If(m_ProjectID, String.Empty))

                Adapter.Fill(dt_Invoice)

                m_CurrencyDataFormat = dt_Invoice.Rows(0)("CurrencyDataFormat")
                m_CurrentMultiplier = dt_Invoice.Rows(0)("CurrentMultiplier")
                _InvClientID = dt_Invoice.Rows(0)("ClientID")
                ' The AR account is replaced only when the invoice row has a non-empty value;
                ' otherwise the caller's m_ARAccountID stays.
                If (Not IsDBNull(dt_Invoice.Rows(0)("ARAccountID"))) AndAlso dt_Invoice.Rows(0)("ARAccountID").ToString <> "" Then
                    m_ARAccountID = dt_Invoice.Rows(0)("ARAccountID")
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                If dt_Invoice IsNot Nothing Then
                    dt_Invoice = Nothing
                End If
                If Adapter IsNot Nothing Then
                    Adapter = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Unlike the other overload, matches on invoice number alone and overwrites m_ProjectID
        ''' with the project of the first unpaid row found.
        ''' </summary>
        Private Sub GetInvDetails(ByVal retrieveProject As Boolean)
            Dim Adapter As OleDbDataAdapter = Nothing
            Dim SelQueryToLoadDataTable As StringBuilder
            Dim dt_Invoice As DataTable
            SelQueryToLoadDataTable = New StringBuilder
            dt_Invoice = New DataTable()
            Try
                SelQueryToLoadDataTable.Append("Select ProjectID,ClientID,CurrentMultiplier,CurrencyDataFormat from TransactionTable Where ")
                SelQueryToLoadDataTable.Append("TransactionTable.TransactionInvNum=? ")
                SelQueryToLoadDataTable.Append("AND TransactionTable.PayID IS NULL;")

                'Creating the adapter to read the Database
                Adapter = New OleDbDataAdapter(SelQueryToLoadDataTable.ToString, m_OledbConnection)
                Adapter.SelectCommand.Parameters.AddWithValue("@InvNum", If(m_InvoiceNo, String.Empty))

                Adapter.Fill(dt_Invoice)

                m_CurrencyDataFormat = dt_Invoice.Rows(0)("CurrencyDataFormat")
                m_CurrentMultiplier = dt_Invoice.Rows(0)("CurrentMultiplier")
                m_ProjectID = dt_Invoice.Rows(0)("ProjectID")
                _InvClientID = dt_Invoice.Rows(0)("ClientID")
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                If dt_Invoice IsNot Nothing Then
                    dt_Invoice = Nothing
                End If
                If Adapter IsNot Nothing Then
                    Adapter = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Sets defaults first, then overwrites them with each row read, so the last row wins. A
        ''' blank symbol, separator or decimal character falls back to "$", "," or "." respectively.
        ''' </summary>
        Private Sub GetCurrencyMultiplier_Format(ByVal strCurID As Guid)
            m_Query = "SELECT CurrentMultiplier, CurrencySymbol, SeparatorChar, DecimalChar " & _
                      "FROM CurrencyMultiplier WHERE CurrencyID = '" & strCurID.ToString & "'"

            m_CurrentMultiplier = 1
            m_CurrencyDataFormat = "$|,|."

            ' The reader is opened outside the Try, so an error here reaches the caller, while
            ' errors while reading are only logged.
            Dim reader As IDataReader = gf_ExecuteReader(m_Query, HttpContext.Current.Session("cnGlobal"))
            Try
                Dim FormatStr As String = ""

                Do While reader.Read
                    m_CurrentMultiplier = IIf(IsDBNull(reader.Item("CurrentMultiplier")), 1, reader.Item("CurrentMultiplier"))
                    FormatStr = IIf((reader.Item("CurrencySymbol") & "") = "", "$", reader.Item("CurrencySymbol")) & "|"

                    FormatStr &= IIf((reader.Item("SeparatorChar") & "") = "", ",", reader.Item("SeparatorChar")) & "|"
                    FormatStr &= IIf((reader.Item("DecimalChar") & "") = "", ".", reader.Item("DecimalChar"))
                    m_CurrencyDataFormat = FormatStr
                Loop

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                ' The reader is closed on both the success and the error path.
                gp_CloseReader(reader)
            End Try
        End Sub

        ''' <summary>
        ''' Sets flag 'B' on the unpaid invoice rows of this invoice and project, matching the flag
        ''' written on the new payment row.
        ''' </summary>
        Private Sub UpdatePrevInvoice()
            Dim stb As New StringBuilder
            'Update All Previous payment records with PayID
            '---------------------------------------------------------------------------
            stb.Append("UPDATE TransactionTable SET TransactionInvSendBillFlag='B' WHERE TransactionInvNum='" & EscapeQuotes(m_InvoiceNo) & "' ")
            stb.Append("AND TransactionTable.ProjectID='" & EscapeQuotes(m_ProjectID) & "' AND PayID IS NULL;")
            '---------------------------------------------------------------------------
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), stb.ToString)
            stb = Nothing
        End Sub

        ''' <summary>
        ''' Must run before any NewRow on m_dt_Transaction. The always-false filter gives the
        ''' columns without data, and the builder supplies the INSERT that da_Transaction.Update
        ''' uses.
        ''' </summary>
        Private Sub GetTransactionTableSchema()
            da_Transaction = New OleDbDataAdapter("SELECT * FROM TransactionTable WHERE 1=2", m_OledbConnection)
            da_Transaction.Fill(m_dt_Transaction)
            cb_Transaction = New OleDbCommandBuilder(da_Transaction)
        End Sub

        ''' <summary>
        ''' Inserts the Payment header for a retainer with PayRetainer -1, where UpdatePaymentTable
        ''' uses 0. isWholeRet picks m_PayAmtApplied over m_PayRemainder, and errors are only
        ''' logged, so the caller cannot see a failure.
        ''' </summary>
        Private Sub UpdatePaymentTableforRet(ByVal id As Guid, ByVal isWholeRet As Boolean)
            Dim CommandBuilder As OleDbCommandBuilder
            Dim adapter As OleDbDataAdapter
            Dim data_Table As New DataTable 'Main table to hold data from Database.
            adapter = New OleDbDataAdapter("SELECT * FROM Payment WHERE 1=2;", m_OledbConnection)
            CommandBuilder = New OleDbCommandBuilder(adapter)
            Try
                adapter.Fill(data_Table)
                Dim dr_Payment As DataRow
                dr_Payment = data_Table.NewRow()

                dr_Payment("PayID") = id
                dr_Payment("PayDate") = m_PayDate.ToShortDateString
                If isWholeRet Then
                    dr_Payment("PayAmt") = CDbl(m_PayAmtApplied)
                Else
                    dr_Payment("PayAmt") = CDbl(m_PayRemainder)
                End If

                ' Method 10 is stored as "A", the same rule UpdatePaymentTable uses.
                If m_payMethod = 10 Then
                    dr_Payment("PayMethod") = "A"
                Else
                    dr_Payment("PayMethod") = m_payMethod
                End If

                dr_Payment("PayRef") = m_PayRef
                dr_Payment("PayMemo") = m_PayMemo
                dr_Payment("PayRetainer") = -1
                dr_Payment("ClientID") = m_ClientID
                dr_Payment("PayLastModifiedOn") = Now.Date.ToShortDateString
                dr_Payment("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                data_Table.Rows.Add(dr_Payment)
                adapter.Update(data_Table)

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                If data_Table IsNot Nothing Then
                    data_Table = Nothing
                End If
                If adapter IsNot Nothing Then
                    adapter = Nothing
                End If
            End Try
        End Sub

#End Region

    End Class

End Namespace
