' Loads the invoices awaiting payment and the previous payments for a client, project, invoice
' number or payment reference, and computes retainer balances at client, project and
' parent-project level. ViewBy selects which query the inherited BL_Payments_Queries builds.
' RetrievePaymentDetails and RetrievePreviousPayment clear and refill two in-memory tables the
' class owns, and they return those same instances. The constructor must run first, because it
' builds both table layouts and the command object. Each read of a retainer property runs its
' query again: a private Get routine fills a field, and the property returns that field.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports WELLEZA.LIB.BQAccounting.Accounts
Imports Webbudget.GLOBALFUNCTION

Namespace BQENUMS
''' <summary>
''' Payment module
''' </summary>
''' <remarks>This BLayer contains logic concerning project that has a state of rejected(closed)
''' 5/10/2011 - This class can now select paid projects.</remarks>
Public Class BL_Payments
    Inherits BL_Payments_Queries

#Region "DECLARATIONS"
    ''' <summary>
    ''' Cached retainer figures, where available is paid minus applied at each level. Each Get
    ''' routine overwrites its field on every read of the matching property, so a field reflects
    ''' only the last query that ran.
    ''' </summary>
    Dim m_ClientRetainerAvailable As Double
    Dim m_ProjectRetainerAvailable As Double
    Dim m_ParentProjectRetainerAvailable As Double
    Dim m_ProjectRetainerPaid As Double
    Dim m_ClientRetainerPaid As Double
    Dim m_ParentProjectRetainerPaid As Double
    Dim m_ProjectRetainerApplied As Double
    Dim m_ClientRetainerApplied As Double
    Dim m_ParentProjectRetainerApplied As Double

    ''' <summary>
    ''' Both tables are built once by the constructor and then cleared and refilled in place. The
    ''' Retrieve functions return these instances, so a later call empties a table that an earlier
    ''' caller may still hold.
    ''' </summary>
    Dim Dt_PrevPaymentTable As DataTable
    Dim DT_PaymentTable As DataTable
    Dim m_HidePaidInvoices As Boolean = True
    'variable that to have a net balance of over all invoices retrieve. 
    Dim fdbl_NetBal As Double
    ''' <summary>
    ''' Parallel per-invoice arrays, all indexed by fi_TotRows. Values are kept as strings and
    ''' converted implicitly when they are subtracted or multiplied.
    ''' </summary>
    Dim fs_ProjectID() As String
    Dim fs_InvNum() As String
    Dim fs_Date() As String
    Dim fs_BillAmt() As String
    Dim fs_ProjectName() As String
    Dim fs_NetBillAmt() As String
    Dim fs_Paid() As String
    Dim fs_Bal() As String
    Dim fs_AmtApplied() As String
    Dim fs_RetainageAmount() As String
    Dim fs_IsLateFeeInvoice() As String
    Dim fs_InvRetainerAmountApplied() As String
    Dim fs_Discount() As String
    Dim fs_Foreign() As String
    Dim fs_CurMult() As String
    Dim fs_Row() As String
    ''' <summary>
    ''' Counts the invoices actually added to DT_PaymentTable, so it is also the next free index
    ''' into the fs_ arrays.
    ''' </summary>
    Dim fi_TotRows As Int16
    Dim fi_AddNew As Int16
    Dim m_OledbConnection As OleDbConnection = Nothing
    Dim m_OledbCommand As OleDbCommand
    ''' <summary>
    ''' Sum of Bal over the rows that RetrievePaymentDetails kept. It is set to exactly 0 when the
    ''' sum is within 0.01 of zero.
    ''' </summary>
    Dim m_NetBalance As Double = 0
    Dim m_CurrentPage As Int16 = 0
    Dim m_MaxRecord As Integer = 100
    Dim m_PageSize As Integer = 100
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Getter function that will return the client ID of project 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Client ID</remarks>
    Public ReadOnly Property GetProjectClient() As String
        Get
            ' Runs the query on every read. If the lookup throws, the error is logged and the
            ' previous m_ProjectClientID is returned unchanged.
            RetrieveProjectClient()
            Return m_ProjectClientID
        End Get
    End Property
    ''' <summary>
    ''' Calling this overload stores ProjID in m_ProjectID. That ID stays set for every later query
    ''' on this instance.
    ''' </summary>
    Public ReadOnly Property GetProjectClient(ByVal ProjID As String) As DataTable
        Get
            Return RetrieveProjectClient(ProjID)
        End Get
    End Property
    ''' <summary>
    ''' This property will get the Client retainer available
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ClientRetainerAvailable() As Double
        Get
            ' Re-runs both the paid and applied client queries on each read.
            GetClientRetainerAvailable()
            Return m_ClientRetainerAvailable
        End Get
    End Property
    Public ReadOnly Property ProjectRetainerAvailable() As Double
        Get
            ' The result already has the gf_GetPPRetainerApplied amount subtracted.
            GetProjectRetainerAvailable()
            Return m_ProjectRetainerAvailable
        End Get
    End Property
    Public ReadOnly Property ParentProjectRetainerAvailable() As Double
        Get
            GetParentProjectRetainerAvailable()
            Return m_ParentProjectRetainerAvailable
        End Get
    End Property
    Public ReadOnly Property ProjectRetainerPaid() As Double
        Get
            GetProjectRetainerPaid()
            Return m_ProjectRetainerPaid
        End Get
    End Property
    Public ReadOnly Property ParentProjectRetainerPaid() As Double
        Get
            GetParentProjectRetainerPaid()
            ' When ParentProjectID equals ProjectID, the property reports 0 instead of the
            ' project's own paid retainer.
            If ParentProjectID = ProjectID Then
                m_ParentProjectRetainerPaid = 0
            End If
            Return m_ParentProjectRetainerPaid
        End Get
    End Property
    Public ReadOnly Property ClientRetainerPaid() As Double
        Get
            GetClientRetainerPaid()
            Return m_ClientRetainerPaid
        End Get
    End Property
    Public ReadOnly Property ProjectRetainerApplied() As Double
        Get
            GetProjectRetainerApplied()
            ' Adds the gf_GetPPRetainerApplied amount to the query result, so this property
            ' reports more than the private field holds after GetProjectRetainerApplied alone.
            m_ProjectRetainerApplied += gf_GetPPRetainerApplied(m_ProjectID)
            Return m_ProjectRetainerApplied
        End Get
    End Property
    Public ReadOnly Property ParentProjectRetainerApplied() As Double
        Get
            GetParentProjectRetainerApplied()
            ' Same rule as ParentProjectRetainerPaid: a project that is its own parent reports 0
            ' applied at parent level.
            If ParentProjectID = ProjectID Then
                m_ParentProjectRetainerApplied = 0
            End If
            Return m_ParentProjectRetainerApplied
        End Get
    End Property
    Public ReadOnly Property ClientRetainerApplied() As Double
        Get
            GetClientRetainerApplied()
            Return m_ClientRetainerApplied
        End Get
    End Property
    Public Property NetBalance() As Double
        Get
            Return m_NetBalance
        End Get
        Set(ByVal Value As Double)
            m_NetBalance = Value
        End Set
    End Property
    Public Property ViewBy() As BQWS_ViewBY
        Get
            Return m_ViewBy
        End Get
        Set(ByVal value As BQWS_ViewBY)
            m_ViewBy = value
        End Set
    End Property
    Public Property MaximumRecords() As Integer
        Get
            Return m_MaxRecord
        End Get
        Set(ByVal value As Integer)
            ' A value of 0 is replaced by 1000, so 0 is never stored.
            If value = 0 Then value = 1000
            m_MaxRecord = value
        End Set
    End Property
    Public Property CurrentPage() As Integer
        Get
            Return m_CurrentPage
        End Get
        Set(ByVal value As Integer)
            m_CurrentPage = value
        End Set
    End Property
    Public Property PageSize() As Integer
        Get
            Return m_PageSize
        End Get
        Set(ByVal value As Integer)
            m_PageSize = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, which makes RetrievePaymentDetails leave out invoices whose balance is
    ''' within 0.01 of zero.
    ''' </summary>
    Public Property HidePaidInvoices() As Boolean
        Get
            Return m_HidePaidInvoices
        End Get
        Set(ByVal value As Boolean)
            m_HidePaidInvoices = value
        End Set
    End Property

    Public Property SkipEmployeeControl() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)
            m_SkipEmployeeControl = value
        End Set
    End Property
#End Region

#Region "OBJECTS"
    Dim _obj_DL_ProjCtrl As BQWebSuite_ProjectControl.DL_ProjectControl
#End Region

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' Prepares the command and both table layouts; no query runs here.
    ''' </summary>
    Sub New(ByVal Connection As OleDbConnection, Optional ByVal pGetSchema As Boolean = False)
        ' With no connection passed in, one is created from the session's gs_ConnectString. It is
        ' not opened here.
        If Connection Is Nothing Then
            Connection = New OleDbConnection
            Connection.ConnectionString = HttpContext.Current.Session("gs_ConnectString")
        End If
        m_OledbConnection = Connection
        If m_OledbCommand Is Nothing Then m_OledbCommand = New OleDbCommand
        m_OledbCommand.CommandType = CommandType.Text
        m_OledbCommand.Connection = Connection

        ' Both layouts must exist before RetrievePaymentDetails and RetrievePreviousPayment run,
        ' because those methods add rows without building columns.
        If DT_PaymentTable Is Nothing Then GeneratePaymentTableStructure()
        If Dt_PrevPaymentTable Is Nothing Then GeneratePreviousPaymentTableStructure()
        ' _obj_DL_ProjCtrl is created only when pGetSchema is True and stays Nothing otherwise.
        If pGetSchema Then
            _obj_DL_ProjCtrl = New BQWebSuite_ProjectControl.DL_ProjectControl
        End If

    End Sub
#End Region

#Region "METHOD -GETTERS"
    ''' <summary>
    ''' This method will get the client ID of project
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RetrieveProjectClient()
        Try
            Dim sSQL As String = GenerateQuery_GetProjectClient()
            ' Reads through the session's cnGlobal, not the connection this instance holds.
            Dim sData As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
            m_ProjectClientID = sData
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Function RetrieveProjectClient(ByVal ProjId As String) As DataTable
        Dim _Dt_ProjClient As New DataTable
        Dim _DA_ProjClient As OleDbDataAdapter = Nothing
        Try
            m_ProjectID = ProjId
            ' Unlike the other lookups, this one uses the connection held by this instance.
            ' DataAdapter.Fill opens that connection if it is closed and closes it again
            ' afterwards. Any failure is logged and Nothing is returned.
            _DA_ProjClient = New OleDbDataAdapter(GenerateQuery_GetProjectClient, m_OledbConnection)
            _DA_ProjClient.Fill(_Dt_ProjClient)
            Return _Dt_ProjClient
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return Nothing
        End Try
    End Function
    Private Sub GetClientRetainerAvailable()
        GetClientRetainerPaid()
        GetClientRetainerApplied()
        ' For example, 5000 paid and 3200 applied give 1800. If either query fails, the error is
        ' logged and that field keeps its previous value in the subtraction.
        m_ClientRetainerAvailable = m_ClientRetainerPaid - m_ClientRetainerApplied

    End Sub
    Private Sub GetProjectRetainerAvailable()
        GetProjectRetainerPaid()
        GetProjectRetainerApplied()
        ' Calls the private routine rather than the ProjectRetainerApplied property, so the
        ' gf_GetPPRetainerApplied amount is subtracted only once here. For example, 2000 paid, 500
        ' applied and 300 from gf_GetPPRetainerApplied give 1200.
        m_ProjectRetainerAvailable = m_ProjectRetainerPaid - m_ProjectRetainerApplied - gf_GetPPRetainerApplied(m_ProjectID)
    End Sub
    Private Sub GetParentProjectRetainerAvailable()
        Dim sAvailable As String
        Dim sGParent As String = gf_GetGrandParentOfProject(m_ProjectID)
        ' A figure is computed only when the project differs from the ancestor returned by
        ' gf_GetGrandParentOfProject. Otherwise sAvailable stays Nothing, which VB compares equal
        ' to "", so the result becomes 0. The Double result passes through a String and is
        ' converted back on assignment.
        If m_ProjectID <> sGParent Then
            sAvailable = gf_GetProjectRetainerPaid(sGParent) - gf_GetPPRetainerApplied(sGParent) - gf_GetProjectRetainerApplied(sGParent)
        End If
        If sAvailable = "" Then
            sAvailable = "0"
        End If
        m_ParentProjectRetainerAvailable = sAvailable
    End Sub

    Private Sub GetClientRetainerPaid()
        Dim sSQL As String = ""
        Dim slength As Double
        Try
            sSQL = GenerateQuery_GetClientRetainerPaid()
            ' The "Double" argument tells gf_ExecuteQueryScalar which type to return.
            slength = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "Double")
            m_ClientRetainerPaid = slength
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub GetClientRetainerApplied()
        Try
            Dim sSQL As String = GenerateQuery_GetClientRetainerApplied()
            Dim sData As Double
            sData = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "Double")
            m_ClientRetainerApplied = sData
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub GetProjectRetainerPaid()
        Try
            Dim sSQL As String = GenerateQuery_GetProjectRetainerPaid()
            Dim sData As Double
            sData = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "Double")
            m_ProjectRetainerPaid = sData
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub GetParentProjectRetainerPaid()
        ' There is no Try here, so an exception from these lookups reaches the caller of
        ' ParentProjectRetainerPaid.
        Dim sParent As String = gf_GetGrandParentOfProject(m_ProjectID)
        m_ParentProjectRetainerPaid = gf_GetProjectRetainerPaid(sParent)
    End Sub
    Private Sub GetProjectRetainerApplied()
        Try
            Dim sSQL As String = GenerateQuery_GetProjectRetainerApplied()
            Dim sData As Double
            sData = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "Double")
            m_ProjectRetainerApplied = sData
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub GetParentProjectRetainerApplied()
        Dim sParent As String = gf_GetGrandParentOfProject(m_ProjectID)
        ' Combines both applied amounts for the ancestor, the same two that
        ' GetParentProjectRetainerAvailable subtracts.
        m_ParentProjectRetainerApplied = gf_GetProjectRetainerApplied(sParent) + gf_GetPPRetainerApplied(sParent)
    End Sub
    ''' <summary>
    ''' This method will create the table structure to hold the data of previous payment.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneratePreviousPaymentTableStructure()
        Try
            Dt_PrevPaymentTable = New DataTable
            With Dt_PrevPaymentTable.Columns
                ' An unnamed leading column that RetrievePreviousPayment never writes.
                .Add("")
                .Add("TransactionInvNum", Type.GetType("System.String"))
                ' PayID is typed as a Guid here, while DT_PaymentTable stores PayID as a string.
                .Add("PayID", Type.GetType("System.Guid"))
                .Add("ClientID", Type.GetType("System.String"))
                .Add("PayDate", Type.GetType("System.DateTime"))
                .Add("PayAmt", Type.GetType("System.Double"))
                .Add("TransactionPayAmtApplied", Type.GetType("System.Double"))
                ' Holds the 1-based row position assigned in RetrievePreviousPayment, not a key
                ' read from the database.
                .Add("PaymentID", Type.GetType("System.Double"))
                .Add("PayRef", Type.GetType("System.String"))
                .Add("PayMethod", Type.GetType("System.String"))
                .Add("PayMemo", Type.GetType("System.String"))
                .Add("PayRetainer", Type.GetType("System.Double"))
                .Add("IsVoid", Type.GetType("System.String"))
                .Add("ProjectID", Type.GetType("System.String"))
            End With
            ' Rows added without an IsVoid value get 0.
            Dt_PrevPaymentTable.Columns("IsVoid").DefaultValue = 0

        Catch

        End Try

    End Sub
    ''' <summary>
    ''' This method will create the table structure that will hold the data of Invoice Details.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneratePaymentTableStructure()
        DT_PaymentTable = New DataTable
        Try
            With DT_PaymentTable.Columns
                ' Three unnamed leading columns that RetrievePaymentDetails never writes, so they
                ' stay empty in every row.
                .Add("")
                .Add("")
                .Add("")
                .Add("ProjectID", Type.GetType("System.String"))
                .Add("ProjectName", Type.GetType("System.String"))
                .Add("InvNum", Type.GetType("System.String"))
                .Add("InvDate", Type.GetType("System.String"))
                .Add("NetBill", Type.GetType("System.Double"))
                .Add("Paid", Type.GetType("System.Double"))
                .Add("Bal", Type.GetType("System.Double"))
                .Add("Foreign", Type.GetType("System.Double"))
                .Add("RetainageAmount", Type.GetType("System.Double"))
                .Add("IsLateFeeInvoice", Type.GetType("System.Int32"))
                .Add("cInvRetainerAmtApplied", Type.GetType("System.Double"))
                .Add("cTransactionInvDiscount", Type.GetType("System.Double"))
                .Add("Multiplier", Type.GetType("System.Double"))
                .Add("ARAccountID", Type.GetType("System.String"))
                .Add("cCurrencyDataFormat", Type.GetType("System.String"))
                'now, just add the paymentID 08172010
                .Add("PayID", Type.GetType("System.String"))
            End With
            'Assign default values
            With DT_PaymentTable
                ' Defaults for the text and amount columns. Multiplier, ARAccountID,
                ' cCurrencyDataFormat, PayID and InvDate have none and are DBNull unless assigned.
                .Columns("ProjectID").DefaultValue = ""
                .Columns("ProjectName").DefaultValue = ""
                .Columns("InvNum").DefaultValue = ""
                .Columns("NetBill").DefaultValue = 0
                .Columns("Paid").DefaultValue = 0
                .Columns("Bal").DefaultValue = 0
                .Columns("Foreign").DefaultValue = 0
                .Columns("RetainageAmount").DefaultValue = 0
                .Columns("IsLateFeeInvoice").DefaultValue = 0
                .Columns("cInvRetainerAmtApplied").DefaultValue = 0
                .Columns("cTransactionInvDiscount").DefaultValue = 0
            End With
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try


    End Sub
    ''' <summary>
    ''' This function will get the payment details.
    ''' </summary>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function RetrievePaymentDetails() As DataTable

        Dim sSQL As String = String.Empty
        Dim ls_ProjNum As String = String.Empty
        Dim Ds_Invoices As New DataSet
        Dim Dt_InvoiceTable As New DataTable
        Dim Da_Invoices As OleDbDataAdapter = Nothing
        Dim Dr_Invoice As DataRow

        Dim dr As DataRow

        Dim li_AddNew As Int16
        Try
            ' Resets the running total and counters so a second call on the same instance starts
            ' from zero.
            fdbl_NetBal = 0
            li_AddNew = 0
            ls_ProjNum = ""

            ' A ViewBy outside these four values leaves sSQL empty.
            If ViewBy = BQWS_ViewBY.Client Then
                sSQL = GenerateQuery_InvoicesByClient()

            ElseIf ViewBy = BQWS_ViewBY.Project Then
                sSQL = GenerateQuery_InvoicesByProject()

            ElseIf ViewBy = BQWS_ViewBY.Invoice Then
                sSQL = GenerateQuery_InvoicesByInvoiceNo()

            ElseIf ViewBy = BQWS_ViewBY.ReferenceNum Then
                sSQL = GenerateQuery_InvoicesByRefereneceNum()
            End If
            ' m_CurrentPage and m_MaxRecord are not used here. The call passes a literal 0
            ' together with m_PageSize and the session's MaximumRecords value.
            Dt_InvoiceTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), sSQL, 0, m_PageSize, System.Web.HttpContext.Current.Session("MaximumRecords"), True)

            With Dt_InvoiceTable
                If .Rows.Count > 0 Then
                    li_AddNew += Dt_InvoiceTable.Rows.Count
                End If
            End With
            ' ReDim(n) allocates n+1 slots (0 to n), one more than the rows fetched, so fi_TotRows
            ' never runs past the end.
            ReDim fs_ProjectID(li_AddNew)
            ReDim fs_ProjectName(li_AddNew)
            ReDim fs_InvNum(li_AddNew)
            ReDim fs_Date(li_AddNew)
            ReDim fs_BillAmt(li_AddNew)
            ReDim fs_NetBillAmt(li_AddNew)
            ReDim fs_Paid(li_AddNew)
            ReDim fs_Bal(li_AddNew)
            ReDim fs_AmtApplied(li_AddNew)
            ReDim fs_Row(li_AddNew)
            ReDim fs_Foreign(li_AddNew)
            ReDim fs_CurMult(li_AddNew)
            ReDim fs_RetainageAmount(li_AddNew)
            ReDim fs_IsLateFeeInvoice(li_AddNew)
            ReDim fs_InvRetainerAmountApplied(li_AddNew)
            ReDim fs_Discount(li_AddNew)


            fi_TotRows = 0

            ' Removes rows left from a previous call and keeps the column layout.
            If Not DT_PaymentTable Is Nothing Then
                If DT_PaymentTable.Rows.Count > 0 Then
                    DT_PaymentTable.Rows.Clear()
                End If

            End If
            ' Rows skipped by Continue For do not advance fi_TotRows, so the next invoice
            ' overwrites the same array slot.
            For i As Integer = 0 To Dt_InvoiceTable.Rows.Count - 1
                Dr_Invoice = Dt_InvoiceTable.Rows(i)

                ' Appending "" turns DBNull into an empty string. The empty string is then
                ' replaced by "0" so the balance arithmetic has a number.
                fs_BillAmt(fi_TotRows) = Dr_Invoice("NetBill") & ""

                If fs_BillAmt(fi_TotRows) = "" Then
                    fs_BillAmt(fi_TotRows) = "0"
                End If

                fs_Paid(fi_TotRows) = Dr_Invoice("Paid") & ""

                If fs_Paid(fi_TotRows) = "" Then
                    fs_Paid(fi_TotRows) = "0"
                End If

                ' Both strings are converted to Double implicitly. For example, NetBill "1500" and
                ' Paid "1250.75" give 249.25, which is stored back as a string.
                fs_Bal(fi_TotRows) = fs_BillAmt(fi_TotRows) - fs_Paid(fi_TotRows)

                fs_InvNum(fi_TotRows) = "" & Dr_Invoice("InvNum")

                'Foreign
                fs_CurMult(fi_TotRows) = CStr(Dr_Invoice("Multiplier") & "")
                ' A null multiplier is taken as 1 (no conversion), as the payment's currency look-up takes it.
                If fs_CurMult(fi_TotRows) = "" Then fs_CurMult(fi_TotRows) = "1"
                ' For example, a balance of 100 with a multiplier of 1.35 stores "135".
                fs_Foreign(fi_TotRows) = CStr(fs_Bal(fi_TotRows) * fs_CurMult(fi_TotRows))

                If IsDBNull(Dr_Invoice("IsLateFeeInvoice")) Then
                    fs_IsLateFeeInvoice(fi_TotRows) = 0
                Else
                    fs_IsLateFeeInvoice(fi_TotRows) = CStr(Dr_Invoice("IsLateFeeInvoice") & "")
                End If
                If IsDBNull(Dr_Invoice("cInvRetainerAmtApplied")) Then
                    fs_InvRetainerAmountApplied(fi_TotRows) = 0
                Else
                    fs_InvRetainerAmountApplied(fi_TotRows) = CStr(Dr_Invoice("cInvRetainerAmtApplied") & "")
                End If
                If IsDBNull(Dr_Invoice("cTransactionInvDiscount")) Then
                    fs_Discount(fi_TotRows) = 0
                Else
                    fs_Discount(fi_TotRows) = CStr(Dr_Invoice("cTransactionInvDiscount") & "")
                End If
                'The balance due will be displayed  only for the purpose of all unpaid invoices, however if the hidepaidInvoices is set false  it willl display all
                If fs_InvNum(fi_TotRows) = CStr("0") Then Continue For
                If m_HidePaidInvoices Then
                    ' With HidePaidInvoices on, an invoice whose balance is within 0.01 of zero in
                    ' either direction is left out. A balance of 0.008 is skipped; a balance of
                    ' 0.02 is kept.
                    If Math.Abs(CDbl(fs_Bal(fi_TotRows))) >= 0 And Math.Abs(CDbl(fs_Bal(fi_TotRows))) <= 0.01 Then
                        Continue For
                    End If
                    If fs_InvNum(fi_TotRows) = CStr("0") Then Continue For
                End If


                ' The remaining fields are filled only for invoices that passed the filters above.
                fs_ProjectID(fi_TotRows) = "" & Dr_Invoice("ProjectID")
                fs_ProjectName(fi_TotRows) = "" & Dr_Invoice("ProjectName")
                fs_Date(fi_TotRows) = "" & Dr_Invoice("InvDate")
                fs_NetBillAmt(fi_TotRows) = "" & Dr_Invoice("NetBill")
                If fs_NetBillAmt(fi_TotRows) = "" Then fs_NetBillAmt(fi_TotRows) = "0"
                fs_RetainageAmount(fi_TotRows) = "" & Dr_Invoice("RetainageAmount")
                If fs_RetainageAmount(fi_TotRows) = "" Then fs_RetainageAmount(fi_TotRows) = "0"


                If fs_Paid(fi_TotRows) = "" Then fs_Paid(fi_TotRows) = "0"

                fs_AmtApplied(fi_TotRows) = "0"
                ' Records the row's index in DT_PaymentTable.
                fs_Row(fi_TotRows) = CStr(CInt(fi_TotRows))

                'Balance calculations
                fdbl_NetBal += CDbl(fs_Bal(fi_TotRows))

                'Add New row to the table
                dr = DT_PaymentTable.NewRow()
                ' Strings assigned to Double and Int32 columns are converted by DataRow. A
                ' non-numeric string throws, and the outer Catch then makes the whole call return
                ' Nothing.
                dr("ProjectID") = fs_ProjectID(fi_TotRows)
                dr("ProjectName") = fs_ProjectName(fi_TotRows)
                dr("InvNum") = fs_InvNum(fi_TotRows)
                dr("InvDate") = fs_Date(fi_TotRows)
                dr("NetBill") = fs_NetBillAmt(fi_TotRows)
                dr("Paid") = fs_Paid(fi_TotRows)
                dr("Bal") = fs_Bal(fi_TotRows)
                dr("Foreign") = fs_Foreign(fi_TotRows)
                dr("RetainageAmount") = fs_RetainageAmount(fi_TotRows)
                dr("IsLateFeeInvoice") = fs_IsLateFeeInvoice(fi_TotRows)
                dr("cInvRetainerAmtApplied") = fs_InvRetainerAmountApplied(fi_TotRows)
                dr("cTransactionInvDiscount") = fs_Discount(fi_TotRows)
                dr("Multiplier") = fs_CurMult(fi_TotRows)
                dr("ARAccountID") = Dr_Invoice("ARAccountID") & ""
                dr("cCurrencyDataFormat") = Dr_Invoice("cCurrencyDataFormat") & ""
                ' Copied without appending "", so a DBNull PayID stays DBNull in the row.
                dr("PayID") = Dr_Invoice("PayID")
                DT_PaymentTable.Rows.Add(dr)
                fi_TotRows += 1
            Next i

            ' Sets a near-zero total, such as -0.004 left over from summing doubles, to exactly 0.
            If Math.Abs(fdbl_NetBal) >= 0 And Math.Abs(fdbl_NetBal) <= 0.01 Then fdbl_NetBal = 0
            m_NetBalance = fdbl_NetBal
            Try


                ' Reading the properties runs their queries again. Project view fills both fields,
                ' Client view zeroes the project figure, and Invoice or ReferenceNum views leave
                ' both as they were. Failures here are logged and the table is still returned.
                If m_ViewBy = BQWS_ViewBY.Project Then
                    m_ClientRetainerAvailable = ClientRetainerAvailable
                    m_ProjectRetainerAvailable = ProjectRetainerAvailable
                ElseIf m_ViewBy = BQWS_ViewBY.Client Then
                    m_ClientRetainerAvailable = ClientRetainerAvailable
                    m_ProjectRetainerAvailable = 0
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
            Return DT_PaymentTable
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' On failure the caller gets Nothing, although DT_PaymentTable may still hold the rows
            ' added before the error.
            Return Nothing
        Finally
            If Ds_Invoices IsNot Nothing Then Ds_Invoices.Dispose()

            If Da_Invoices IsNot Nothing Then Da_Invoices.Dispose()
            Dr_Invoice = Nothing
            dr = Nothing
        End Try

    End Function
    ''' <summary>
    ''' This method will retrieve the previous payment information.
    ''' </summary>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function RetrievePreviousPayment() As DataTable
        Dim Ds_PrevPay As New DataSet
        Dim Dt_PrevPayTable As New DataTable
        Dim Dr_NewRow As DataRow

        ' Any ViewBy other than Client, Project or ReferenceNum falls through to the
        ' invoice-number query. These fetches run outside the Try, so their errors reach the
        ' caller.
        If m_ViewBy = BQWS_ViewBY.Client Then
            Dt_PrevPayTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_PreviousPaymentByClientID(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)
        ElseIf m_ViewBy = BQWS_ViewBY.Project Then
            Dt_PrevPayTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_PreviousPaymentByProjectID(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)
        ElseIf m_ViewBy = BQWS_ViewBY.ReferenceNum Then
            Dt_PrevPayTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_PreviousPaymentByReferenceNum(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)
        Else
            Dt_PrevPayTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_PreviousPaymentByInvoiceNo(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)
        End If
        ' Empties the shared table before refilling it, which also empties the table returned by
        ' an earlier call.
        Dt_PrevPaymentTable.Clear()

        Try
            With Dt_PrevPayTable
                For j As Integer = 0 To .Rows.Count - 1
                    Dr_NewRow = Dt_PrevPaymentTable.NewRow
                    ' Numbers rows from 1 in query order.
                    Dr_NewRow("PaymentID") = j + 1
                    Dr_NewRow("ClientID") = .Rows(j)("ClientID") & ""
                    Dr_NewRow("PayID") = .Rows(j)("PayID")
                    Dr_NewRow("PayDate") = .Rows(j)("PayDate") & ""

                    ' Project view shows only the amount applied to the transaction as PayAmt. The
                    ' other views show the full payment amount.
                    If m_ViewBy = BQWS_ViewBY.Client Or m_ViewBy = BQWS_ViewBY.Invoice Or m_ViewBy = BQWS_ViewBY.ReferenceNum Then
                        Dr_NewRow("PayAmt") = .Rows(j)("PayAmt") & ""
                    Else
                        Dr_NewRow("PayAmt") = .Rows(j)("TransactionPayAmtApplied") & ""
                    End If
                    Dr_NewRow("PayRef") = .Rows(j)("PayRef") & ""
                    Dr_NewRow("PayMethod") = .Rows(j)("PayMethod") & ""
                    Dr_NewRow("PayMemo") = .Rows(j)("PayMemo") & ""
                    Dr_NewRow("TransactionInvNum") = .Rows(j)("TransactionInvNum") & ""
                    Dr_NewRow("TransactionPayAmtApplied") = .Rows(j)("TransactionPayAmtApplied") & ""

                    ' A null retainer is left as DBNull, because converting "" into the Double
                    ' column would fail.
                    If Not IsDBNull(.Rows(j)("PayRetainer")) Then
                        Dr_NewRow("PayRetainer") = .Rows(j)("PayRetainer") & ""
                    End If
                    Dr_NewRow("IsVoid") = .Rows(j)("IsVoid") & ""
                    Dr_NewRow("ProjectID") = .Rows(j)("ProjectID") & ""

                    Dt_PrevPaymentTable.Rows.Add(Dr_NewRow)
                    ' AcceptChanges after each add marks every row Unchanged, so the returned
                    ' table reports no pending edits.
                    Dt_PrevPaymentTable.AcceptChanges()
                Next j
            End With
        Catch ex As Exception
            ' If copying fails partway, the rows added so far are kept and returned.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return Dt_PrevPaymentTable

    End Function
    ''' <summary>
    ''' This method will get the references.
    ''' </summary>
    ''' <returns>List of reference no</returns>
    ''' <remarks></remarks>
    Public Function GetReferences() As String()
        Dim sSQL As String = GenerateQuery_References()
        Dim iCount As Object
        Dim rdr As IDataReader = Nothing
        ' Builds the count query by replacing the first 23 characters of the reference query. This
        ' depends on the leading text of GenerateQuery_References keeping that exact length.
        sSQL = "SELECT DISTINCT COUNT(PayRef) " & sSQL.Substring(23)
        Dim aryReferences As String() = Nothing

        Try
            iCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
            ' An empty scalar result leaves aryReferences unallocated.
            If iCount = "" Then
                iCount = 0
            Else
                ' The array is sized to the count and trimmed later. Empty PayRef values are
                ' skipped, so fewer slots may be filled.
                ReDim aryReferences((iCount - 1))
            End If
            iCount = 0
            rdr = gf_ExecuteReader(GenerateQuery_References(), HttpContext.Current.Session("cnGlobal"))
            While rdr.Read
                If rdr("PayRef") <> String.Empty Then
                    aryReferences(iCount) = rdr("PayRef")
                    iCount += 1
                End If
            End While
            ' Trims unused slots. With no non-empty reference the upper bound is -1, which gives a
            ' zero-length array.
            ReDim Preserve aryReferences(iCount - 1)
            Return aryReferences
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return Nothing
        Finally
            ' The reader is closed on every exit path, including after an error.
            gp_CloseReader(rdr)

        End Try
    End Function
    ''' <summary>
    ''' This method will get the memo
    ''' </summary>
    ''' <returns>List of memolist</returns>
    ''' <remarks></remarks>
    Public Function GetMemo() As String()
        Dim sSQL As String = GenerateQuery_Memos()
        Dim iCount As Object
        Dim rdr As IDataReader = Nothing
        ' Same pattern as GetReferences, replacing the first 24 characters of the memo query.
        sSQL = "SELECT DISTINCT COUNT(PayMemo) " & sSQL.Substring(24)
        Dim aryMemos As String() = Nothing
        Try
            iCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
            If iCount = "" Then
                iCount = 0
            Else
                ReDim aryMemos((iCount - 1))
            End If
            iCount = 0
            rdr = gf_ExecuteReader(GenerateQuery_Memos(), HttpContext.Current.Session("cnGlobal"))
            While rdr.Read
                If rdr("PayMemo") <> String.Empty Then
                    aryMemos(iCount) = rdr("PayMemo")
                    iCount += 1
                End If
            End While
            ReDim Preserve aryMemos(iCount - 1)
            Return aryMemos
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return Nothing
        Finally
            gp_CloseReader(rdr)

        End Try
    End Function
    ''' <summary>
    ''' The result is set in Finally. If the fetch throws, the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetClients() As DataTable
        Dim dt As DataTable = Nothing
        Try
            dt = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_ClientIDs(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            If dt IsNot Nothing Then
                GetClients = dt
            Else
                GetClients = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' This method will get the project ID
    ''' </summary>
    ''' <returns>projectID</returns>
    ''' <remarks></remarks>
    Public Function GetProjects() As DataTable

        ' The fetch runs before the Try, so its errors reach the caller; the Catch guards only the
        ' Return. GetInvoiceNumbers and GetReferenceNumbers follow the same pattern.
        Dim Dt_projectids As DataTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_ProjectIds(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)

        Try
            Return Dt_projectids
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return Nothing
        Finally

        End Try

    End Function
    ''' <summary>
    ''' This function will get the Invoice Numbers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInvoiceNumbers() As DataTable

        ' Uses the same 1000-row call as the other lookup lists.
        Dim Dt_InvoiceIDs As DataTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_GetInvoiceNumbers(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)

        Try
            Return Dt_InvoiceIDs
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return Nothing
        Finally

        End Try

    End Function
    ''' <summary>
    ''' This function will get the Reference Number
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReferenceNumbers() As DataTable

        Dim Dt_RefFIDs As DataTable = gf_GetDataTable(Global.System.Web.HttpContext.Current.Session("cnGlobal"), GenerateQuery_GetReferenceNumbers(), 0, 1000, System.Web.HttpContext.Current.Session("MaximumRecords"), True)

        Try
            Return Dt_RefFIDs
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return Nothing
        Finally

        End Try

    End Function
#End Region

End Class
End Namespace
