Namespace BQWS_Payments

    ''' <summary>
    ''' The values of one payment that DL_Payments writes to the Payment and TransactionTable rows: set by the
    ''' payment page through the properties, read by DL_Payments through the m_ fields.
    ''' </summary>
    Public Class DL_Payment_Variables
        ''' <summary>
        ''' The Protected fields hold all the state; each property below reads or writes one of them
        ''' directly. Nothing is validated or converted, so whatever the page assigns is kept
        ''' exactly as given. Until they are set, strings are Nothing, numbers are 0, the Boolean is
        ''' False and the dates are Date.MinValue.
        ''' </summary>
        Protected m_ProjectID As String
        Protected m_ParentProjectID As String
        Protected m_ClientID As String
        Protected m_InvoiceNo As String
        ''' <summary>
        ''' PayID is a Guid and starts as Guid.Empty. The previous payment's ID below is kept as a
        ''' String, so moving a value between the two needs a conversion such as ToString or
        ''' Guid.Parse.
        ''' </summary>
        Protected m_PayID As Guid
        ''' <summary>
        ''' PreviousPayId is the only property whose name differs from its field. Code inside the
        ''' class or a derived class reads this value as m_PrevPayID.
        ''' </summary>
        Protected m_PrevPayID As String
        ''' <summary>
        ''' PayDate and PayInvDate are separate values. Setting one leaves the other at whatever it
        ''' held, which is Date.MinValue if it was never assigned.
        ''' </summary>
        Protected m_PayDate As Date
        Protected m_payInvDate As Date
        ''' <summary>
        ''' The Integer is stored without any range check, so any value, including a negative one,
        ''' is kept.
        ''' </summary>
        Protected m_payMethod As Integer
        Protected m_PayRef As String
        Protected m_PayMemo As String
        Protected m_PayModifiedBy As String
        ''' <summary>
        ''' The amounts are Double, so they are not exact decimal values. For example, 0.1 + 0.2
        ''' gives 0.30000000000000004. A test for equality between a remainder and zero, or between
        ''' two totals, can fail by such a margin.
        ''' </summary>
        Protected m_PayAmtApplied As Double
        Protected m_PayRemainder As Double
        Protected m_TotalPaid As Double
        Protected m_RetainagePayAmt As Double
        Protected m_IncomeAccount As String
        Protected m_ARAccountID As String
        Protected m_IsLateFeeInvoice As Boolean
        ''' <summary>
        ''' These three fields have no property. Only code in this class or a derived class can set
        ''' or read them, and the page, which works through the properties, never reaches them.
        ''' </summary>
        Protected m_CurrentPRA As Double
        Protected m_CurrentPPRA As Double
        Protected m_CurrentCRA As Double
        Protected m_ReferenceNum As String

        ''' <summary>The reference number a payment is entered against when the payment screen views by reference.</summary>
        Public Property ReferenceNum() As String
            Get
                Return m_ReferenceNum
            End Get
            Set(ByVal value As String)
                m_ReferenceNum = value
            End Set
        End Property
        ''' <summary>
        ''' Every property from here on follows the same pattern: Get returns the field and Set
        ''' overwrites it. Reading a property that was never set returns the field's default value
        ''' rather than raising an error.
        ''' </summary>
        Public Property ProjectID() As String
            Get
                Return m_ProjectID
            End Get
            Set(ByVal value As String)
                m_ProjectID = value
            End Set
        End Property
        Public Property ParentProjectID() As String
            Get
                Return m_ParentProjectID
            End Get
            Set(ByVal value As String)
                m_ParentProjectID = value
            End Set
        End Property
        Public Property ClientID() As String
            Get
                Return m_ClientID
            End Get
            Set(ByVal value As String)
                m_ClientID = value
            End Set
        End Property
        Public Property InvoiceNo() As String
            Get
                Return m_InvoiceNo
            End Get
            Set(ByVal value As String)
                m_InvoiceNo = value
            End Set
        End Property
        Public Property PayID() As Guid
            Get
                Return m_PayID
            End Get
            Set(ByVal value As Guid)
                m_PayID = value
            End Set
        End Property
        Public Property PreviousPayId() As String
            Get
                Return m_PrevPayID
            End Get
            Set(ByVal value As String)
                m_PrevPayID = value
            End Set
        End Property
        Public Property PayDate() As Date
            Get
                Return m_PayDate
            End Get
            Set(ByVal value As Date)
                m_PayDate = value
            End Set
        End Property
        Public Property PayInvDate() As Date
            Get
                Return m_payInvDate
            End Get
            Set(ByVal value As Date)
                m_payInvDate = value
            End Set
        End Property
        Public Property PayMethod() As Integer
            Get
                Return m_payMethod
            End Get
            Set(ByVal value As Integer)
                m_payMethod = value
            End Set
        End Property
        Public Property PayRef() As String
            Get
                Return m_PayRef
            End Get
            Set(ByVal value As String)
                m_PayRef = value
            End Set
        End Property
        Public Property PayMemo() As String
            Get
                Return m_PayMemo
            End Get
            Set(ByVal value As String)
                m_PayMemo = value
            End Set
        End Property
        Public Property PayModifiedBy() As String
            Get
                Return m_PayModifiedBy
            End Get
            Set(ByVal value As String)
                m_PayModifiedBy = value
            End Set
        End Property
        Public Property PayAmtApplied() As Double
            Get
                Return m_PayAmtApplied
            End Get
            Set(ByVal value As Double)
                m_PayAmtApplied = value
            End Set
        End Property
        Public Property PayRemainder() As Double
            Get
                Return m_PayRemainder
            End Get
            Set(ByVal value As Double)
                m_PayRemainder = value
            End Set
        End Property
        Public Property TotalPaid() As Double
            Get
                Return m_TotalPaid
            End Get
            Set(ByVal value As Double)
                m_TotalPaid = value
            End Set
        End Property
        Public Property RetainagePayAmt() As Double
            Get
                Return m_RetainagePayAmt
            End Get
            Set(ByVal value As Double)
                m_RetainagePayAmt = value
            End Set
        End Property
        Public Property IncomeAccount() As String
            Get
                Return m_IncomeAccount
            End Get
            Set(ByVal value As String)
                m_IncomeAccount = value
            End Set
        End Property
        Public Property ARAccountID() As String
            Get
                Return m_ARAccountID
            End Get
            Set(ByVal value As String)
                m_ARAccountID = value
            End Set
        End Property
        Public Property IsLateFeeInvoice() As Boolean
            Get
                Return m_IsLateFeeInvoice
            End Get
            Set(ByVal value As Boolean)
                m_IsLateFeeInvoice = value
            End Set
        End Property
    End Class
End Namespace
