' Builds the SQL text used for payment and invoice lookups: per-invoice billing summaries, payment
' history with optional voided payments, list-box sources and retainer totals. Callers set the
' filter properties (client, project, invoice, reference, employee and flag values), then a
' derived class calls a protected GenerateQuery_ method, which rebuilds m_Query from those fields
' and returns the finished string for the caller to run. Values go into the text as quoted
' literals through SqlText, and caller-chosen column names through SqlName. The four
' invoice-summary generators read the session's cnGlobal connection and gs_UserID to pick a sort
' order, and the reference-number one also runs a lookup query first, so they need a live HTTP
' session.
Imports System.Web
Imports System.Data.OleDb
Imports WebSuite.BQENUMS
Namespace BQENUMS
''' <summary>
''' MustInherit, so the protected generators are reached only through a derived class. Apart from
''' the shared ReferenceNumbersSQL, every generator reads its inputs from the protected fields below
''' rather than from parameters, so the properties must be set before the generator is called.
''' </summary>
Public MustInherit Class BL_Payments_Queries
	#Region "Protected Class Members"
	'Declare help class variables
	Protected m_Query As System.Text.StringBuilder
	Protected m_ClientID As String = String.Empty
	Protected m_EmployeeID As String = String.Empty
	Protected m_ProjectID As String = String.Empty
	Protected m_ParentProjectID As String = String.Empty
	Protected m_InvoiceNo As String = String.Empty
	Protected m_ReferenceNum As String = String.Empty
	''' <summary>
	''' Name of the TransactionTable column to match reference numbers against in place of
	''' ReferenceNum; it is exposed as ReferenceMethod and always bracket-quoted through SqlName
	''' before it reaches the SQL.
	''' </summary>
	Protected m_ReferenceField As String = String.Empty
	''' <summary>
	''' Scratch WHERE fragment that the invoice-summary generators overwrite on every call, so its
	''' value between calls is whatever the last one built.
	''' </summary>
	Protected m_filter As String = String.Empty
	Protected m_DataProvider As BQWS_DataBaseType
	''' <summary>
	''' When True, GenerateQuery_ProjectIds filters projects by m_ClientID, and this check comes
	''' before m_RetrieveEmployeeProjectsOnly.
	''' </summary>
	Protected m_RetrieveClientProjects As Boolean = False
	''' <summary>
	''' True by default, so the client and project lists keep only rows whose status is 'Active' or
	''' NULL unless a caller sets it False.
	''' </summary>
	Protected m_ShowActiveOnly As Boolean = True
	''' <summary>
	''' When True, each previous-payment generator adds a UNION over PaymentArchive and
	''' TransactionArchive, and those rows are tagged IsVoid '1'.
	''' </summary>
	Protected m_ShowVoidPayments As Boolean = False
	Protected m_ViewBy As BQWS_ViewBY
	Protected m_ProjectClientID As String = String.Empty
    ''' <summary>
    ''' Used by GenerateQuery_ProjectIds only when m_RetrieveClientProjects is False, to keep
    ''' projects whose own EmployeeID column equals m_EmployeeID.
    ''' </summary>
    Protected m_RetrieveEmployeeProjectsOnly As Boolean = False
	''' <summary>
	''' True by default and set by no property, so the EmployeeControl restrictions (ControlType = 1
	''' rows for m_EmployeeID) appear in generated SQL only after a derived class sets it to False.
	''' </summary>
	Protected m_SkipEmployeeControl As Boolean = True
	#End Region
	#Region "Public Properties"
	'##########################################################
	'ClientID (String) WRITE/READ
	'##########################################################
	Public Property ClientID() As String
		Set(ByVal value As String)
			m_ClientID = value
		End Set
		Get
			Return m_ClientID
		End Get
	End Property

	'##########################################################
	'ProjectID (String) WRITE/READ
	'##########################################################
	Public Property ProjectID() As String
		Set(ByVal value As String)
			m_ProjectID = value
		End Set
		Get
			Return m_ProjectID
		End Get
	End Property
	'##########################################################
    'ParentProjectID (String) WRITE/READ
	'##########################################################
	Public Property ParentProjectID() As String
		Set(ByVal value As String)
			m_ParentProjectID = value
		End Set
		Get
			' Every read recomputes the value from m_ProjectID through gf_GetGrandParentOfProject
			' and stores it, so a value assigned through the setter is replaced the next time the
			' property is read.
			m_ParentProjectID = gf_GetGrandParentOfProject(m_ProjectID)
			Return m_ParentProjectID
		End Get
	End Property
	'##########################################################
    'EmployeeID (String) WRITE/READ
	'##########################################################
	Public Property EmployeeID() As String
		Set(ByVal value As String)
			m_EmployeeID = value
		End Set
		Get
			Return m_EmployeeID
		End Get
	End Property
	'##########################################################
    'InvoiceNo (String) WRITE/READ
	'##########################################################
	Public Property InvoiceNo() As String
		Set(ByVal value As String)
			m_InvoiceNo = value
		End Set
		Get
			Return m_InvoiceNo
		End Get
	End Property
	'##########################################################
    'ReferenceNum (String) WRITE/READ
	'##########################################################
	Public Property ReferenceNum() As String
		Set(ByVal value As String)
			m_ReferenceNum = value
		End Set
		Get
			Return m_ReferenceNum
		End Get
	End Property
	'##########################################################
    'ReferenceMethod (String) WRITE/READ
	'##########################################################
	Public Property ReferenceMethod() As String
		Set(ByVal value As String)
			' Stores a column name, not a method; the reference generators use it as the column to
			' compare against and fall back to ReferenceNum when it is empty or Nothing.
			m_ReferenceField = value
		End Set
		Get
			Return m_ReferenceField
		End Get
	End Property
	'##########################################################
    'DatabaseType (BQWS_DataBaseType) WRITE/READ
	'##########################################################
	Public Property DatabaseType() As BQWS_DataBaseType
		Set(ByVal value As BQWS_DataBaseType)
			m_DataProvider = value
		End Set
		Get
			Return m_DataProvider
		End Get
	End Property
	'##########################################################
    'RetrieveClientProjects (Boolean) WRITE/READ
	'##########################################################
	Public Property RetrieveClientProjects() As Boolean
		Set(ByVal value As Boolean)
			m_RetrieveClientProjects = value
		End Set
		Get
			Return m_RetrieveClientProjects
		End Get
	End Property
	'##########################################################
    'RetrieveEmployeeProjects only (Boolean) WRITE/READ
	'##########################################################
	Public Property RetrieveEmployeeProjectsOnly() As Boolean
		Set(value As Boolean)
			m_RetrieveEmployeeProjectsOnly = value
		End Set
		Get
			Return m_RetrieveEmployeeProjectsOnly
		End Get
	End Property
	'##########################################################
    'ShowActiveOnly (Boolean) WRITE/READ
	'##########################################################
	Public Property ShowActiveOnly() As Boolean
		Set(ByVal value As Boolean)
			m_ShowActiveOnly = value
		End Set
		Get
			Return m_ShowActiveOnly
		End Get
	End Property
	'##########################################################
	'ShowVoidPayments (Boolean) WRITE/READ
	'##########################################################
	Public Property ShowVoidPayments() As Boolean
		Set(ByVal value As Boolean)
			m_ShowVoidPayments = value
		End Set
		Get
			Return m_ShowVoidPayments
		End Get
	End Property
	#End Region
	#Region "Helpers"
	'################################
	'Escape a value for use inside a SQL string literal
	'################################
	Private Shared Function SqlText(ByVal value As String) As String
		' Nothing becomes an empty string, so a missing value produces '' in the SQL rather than
		' an exception.
		If value Is Nothing Then
			Return String.Empty
		End If
		' Doubling each single quote keeps the value inside its literal; for example O'Brien
		' becomes O''Brien, which the database reads back as O'Brien.
		Return value.Replace("'", "''")
	End Function

	'################################
	'Quote a value for use as a column name
	'################################
	Private Shared Function SqlName(ByVal value As String) As String
		If value Is Nothing Then
			value = String.Empty
		End If
		' Wraps the name in brackets and doubles any closing bracket, so Ref]X becomes [Ref]]X];
		' Nothing gives the empty identifier [].
		Return "[" & value.Replace("]", "]]") & "]"
	End Function
	#End Region
	#Region "Project"
	'################################
	'Generate SQL Statement
	' -> Get Project Client ID 
	'################################
	Protected Function GenerateQuery_GetProjectClient() As String
		m_Query = New System.Text.StringBuilder
		' Returns the ClientId of the project held in m_ProjectID, which is quoted as a literal
		' and not trimmed, unlike in the invoice generators.
		m_Query.Append("SELECT Project.ClientId FROM Project WHERE Project.ProjectID='")
		m_Query.Append(SqlText(m_ProjectID))
		m_Query.Append("'")
		Return m_Query.ToString
	End Function
	#End Region
	#Region "Invoices"
	'################################
	'Generate SQL Statement
	' -> Get Invoice information by ClientID
	'################################
	Protected Function GenerateQuery_InvoicesByClient() As String

		'generate filter
		If m_ProjectID.Trim() <> vbNullString Then
			' ProjectID wins over ClientID when both are set; values are trimmed first, so " P1 "
			' becomes Project.ProjectID = 'P1'. Calling Trim requires both fields to be
			' non-Nothing, which their String.Empty defaults satisfy.
			m_filter = " (Project.ProjectID = '" & SqlText(m_ProjectID.Trim) & "')"
		ElseIf (m_ClientID.Trim + vbNullString) <> vbNullString Then
			m_filter = " (Project.ClientID = '" & SqlText(m_ClientID.Trim) & "')"
		Else
			' With neither project nor client given, 1=2 makes the WHERE false, so the query
			' returns no invoices instead of every invoice.
			m_filter = "1=2"
		End If

		'check invoice status
		If m_filter <> vbNullString Then
			' Draft transactions, those with isDraft set to a non-zero value, are kept out of
			' every invoice summary; a NULL isDraft counts as not draft.
			m_filter += " And (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		Else
			m_filter = " (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		End If



		m_Query = New System.Text.StringBuilder
		' One row per invoice number and project: amounts are summed and the invoice date is the
		' earliest one. For example, two rows for invoice 1001 on P1 billing 100 and 50 and paying
		' 30 and NULL give NetBill 150 and Paid 30. PayID is cast to text before MAX, so the
		' values are compared as text.
		m_Query.Append("SELECT MAX(CAST(TransactionTable.PayID as varchar(MAX))) as PayID,MAX(TransactionTable.ProjectID) AS ProjectID ," _
									 & "MAX(Project.ProjectName) AS ProjectName, TransactionTable.TransactionInvNum AS ")
		m_Query.Append("InvNum, MAX(TransactionTable.CurrentMultiplier) AS Multiplier,  MIN(TransactionTable.InvoiceDate) AS InvDate, ")
		m_Query.Append("SUM(TransactionTable.TransactionInvBillAmt) AS NetBill, ")
		m_Query.Append("SUM(TransactionTable.TransactionPayAmtApplied) AS Paid, ")
		m_Query.Append("SUM(TransactionTable.RetainageAmount) AS RetainageAmount, ")
		m_Query.Append("MIN(TransactionTable.IsLateFeeInvoice) AS IsLateFeeInvoice, ")
        m_Query.Append("SUM(TransactionTable.InvRetainerAmtApplied) AS cInvRetainerAmtApplied,")
        m_Query.Append("SUM(TransactionTable.TransactionInvDiscount) AS cTransactionInvDiscount ")
        m_Query.Append(",MAX(TransactionTable.ARAccountID) AS ARAccountID")
		m_Query.Append(",MAX(TransactionTable.CurrencyDataFormat) As cCurrencyDataFormat ")
        m_Query.Append("FROM (TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID) ")
		m_Query.Append("INNER JOIN Project ON TransactionTable.ProjectID = Project.ProjectID ")
		' Invoice number '0' marks the retainer rows that the retainer-paid queries below sum, so
		' they are left out of the invoice list here.
		m_Query.Append("WHERE ((TransactionTable.TransactionInvNum<>'0' AND " & m_filter & ")) ")
        If m_SkipEmployeeControl = False Then
            ' When employee control is on, only invoices on projects listed in EmployeeControl for
            ' m_EmployeeID remain, and the clause is ANDed after the closing parentheses of the
            ' main filter.
            m_Query.Append("AND Project.ProjectID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 and EmployeeID = '" & SqlText(m_EmployeeID) & "') ")
        End If
        m_Query.Append("GROUP BY TransactionTable.TransactionInvNum,TransactionTable.ProjectID ")
		' Reads the SORT_BY_INVDATE setting for the session user, with a default of "0", over the
		' session's cnGlobal connection; this requires HttpContext.Current with session values
		' cnGlobal and gs_UserID. When the setting is true, invoices are sorted by earliest
		' invoice date, otherwise by invoice number as text.
		If gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SORT_BY_INVDATE", "0", True, HttpContext.Current.Session("gs_UserID").ToUpper(), False) Then
			m_Query.Append("ORDER BY Min(TransactionTable.InvoiceDate)")
		Else
			m_Query.Append("ORDER BY TransactionTable.TransactionInvNum")
		End If
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get Invoice information by Reference Num
	'################################
	Protected Function GenerateQuery_InvoicesByRefereneceNum() As String

		Dim sQuery As String

		If Not IsNothing(m_ReferenceField) AndAlso m_ReferenceField <> vbNullString Then
			' Finds the highest invoice number whose chosen reference column equals
			' m_ReferenceNum; the column name comes from ReferenceMethod and ReferenceNum is the
			' fallback.
			sQuery = "SELECT  MAX(TransactionTable.TransactionInvNum) FROM TransactionTable WHERE (TransactionTable." & SqlName(m_ReferenceField) & " = '" _
					& SqlText(m_ReferenceNum) & "')"
		Else
			sQuery = "SELECT  MAX(TransactionTable.TransactionInvNum) FROM TransactionTable WHERE (TransactionTable.ReferenceNum = '" & _
					 SqlText(m_ReferenceNum) & "')"
		End If

		' The lookup runs against the database while the text is being built, before m_Query is
		' touched, and its result becomes the invoice number the summary filters on. Only one
		' invoice number is selected even if several invoices share the reference.
		m_filter = " (TransactionTable.TransactionInvNum = '" & SqlText(gf_ExecuteQueryScalar(sQuery, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))) & "')"

		'check invoice status
		If m_filter <> vbNullString Then
			m_filter += " And (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		Else
			m_filter = " (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		End If
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT MAX(CAST(TransactionTable.PayID as varchar(MAX))) as PayID,MAX(TransactionTable.ProjectID) AS ProjectID,MAX(Project.ProjectName) AS ProjectName, TransactionTable.TransactionInvNum AS ")
		m_Query.Append("InvNum, MAX(TransactionTable.CurrentMultiplier) AS Multiplier,  MIN(TransactionTable.InvoiceDate) AS InvDate, ")
		m_Query.Append("SUM(TransactionTable.TransactionInvBillAmt) AS NetBill, ")
		m_Query.Append("SUM(TransactionTable.TransactionPayAmtApplied) AS Paid, ")
		m_Query.Append("SUM(TransactionTable.RetainageAmount) AS RetainageAmount, ")
		m_Query.Append("MIN(TransactionTable.IsLateFeeInvoice) AS IsLateFeeInvoice, ")
        m_Query.Append("SUM(TransactionTable.InvRetainerAmtApplied) AS cInvRetainerAmtApplied,")
        m_Query.Append("SUM(TransactionTable.TransactionInvDiscount) AS cTransactionInvDiscount ")
        m_Query.Append(",MAX(TransactionTable.ARAccountID) AS ARAccountID")
		m_Query.Append(",MAX(TransactionTable.CurrencyDataFormat) As cCurrencyDataFormat ")
        m_Query.Append("FROM (TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID) ")
		m_Query.Append("INNER JOIN Project ON TransactionTable.ProjectID = Project.ProjectID ")
		' There is no TransactionInvNum<>'0' guard here; the filter already matches one specific
		' invoice number.
		m_Query.Append("WHERE ((" & m_filter & ")) ")
        If m_SkipEmployeeControl = False Then
            m_Query.Append("AND Project.ProjectID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 and EmployeeID = '" & SqlText(m_EmployeeID) & "') ")
        End If
        m_Query.Append("GROUP BY TransactionTable.TransactionInvNum,TransactionTable.ProjectID ")


		If gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SORT_BY_INVDATE", "0", True, HttpContext.Current.Session("gs_UserID").ToUpper(), False) Then
			m_Query.Append("ORDER BY Min(TransactionTable.InvoiceDate)")
		Else
			m_Query.Append("ORDER BY TransactionTable.TransactionInvNum")
		End If
		Return m_Query.ToString
	End Function
	'################################
	'Generate SQL Statement
	' -> Get Invoice information by Project ID
	'################################
	Protected Function GenerateQuery_InvoicesByProject() As String
		' Filters by project only, with no client fallback; an empty ProjectID becomes ProjectID =
		' '' and matches only projects stored with an empty ID.
		m_filter = " (Project.ProjectID = '" & SqlText(m_ProjectID.Trim) & "')"

		'check invoice status
		If m_filter <> vbNullString Then
			m_filter += " And (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		Else
			m_filter = " (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		End If

		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT MAX(CAST(TransactionTable.PayID as varchar(MAX))) as PayID,MAX(TransactionTable.ProjectID) AS ProjectID,MAX(Project.ProjectName) AS ProjectName,TransactionTable.TransactionInvNum AS ")
		m_Query.Append("InvNum, MAX(TransactionTable.CurrentMultiplier) AS Multiplier,  MIN(TransactionTable.InvoiceDate) AS InvDate, ")
		m_Query.Append("SUM(TransactionTable.TransactionInvBillAmt) AS NetBill, ")
		m_Query.Append("SUM(TransactionTable.TransactionPayAmtApplied) AS Paid, ")
		m_Query.Append("SUM(TransactionTable.RetainageAmount) AS RetainageAmount, ")
		m_Query.Append("MIN(TransactionTable.IsLateFeeInvoice) AS IsLateFeeInvoice, ")
        m_Query.Append("SUM(TransactionTable.InvRetainerAmtApplied) AS cInvRetainerAmtApplied,")
        m_Query.Append("SUM(TransactionTable.TransactionInvDiscount) AS cTransactionInvDiscount ")
        m_Query.Append(",MAX(TransactionTable.ARAccountID) AS ARAccountID")
		m_Query.Append(",MAX(TransactionTable.CurrencyDataFormat) As cCurrencyDataFormat ")
        m_Query.Append("FROM (TransactionTable LEFT JOIN Payment On TransactionTable.PayID = Payment.PayID) ")
		m_Query.Append("INNER JOIN Project On TransactionTable.ProjectID = Project.ProjectID ")
		m_Query.Append("WHERE ((TransactionTable.TransactionInvNum<>'0' AND " & m_filter & ")) ")
        If m_SkipEmployeeControl = False Then
            m_Query.Append("AND Project.ProjectID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 and EmployeeID = '" & SqlText(m_EmployeeID) & "') ")
        End If
        m_Query.Append("GROUP BY TransactionTable.TransactionInvNum,TransactionTable.ProjectID ")

		If gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SORT_BY_INVDATE", "0", True, HttpContext.Current.Session("gs_UserID").ToUpper(), False) Then
			m_Query.Append("ORDER BY Min(TransactionTable.InvoiceDate)")
		Else
			m_Query.Append("ORDER BY TransactionTable.TransactionInvNum")
		End If
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get Invoice information by invoice number
	'################################
	Protected Function GenerateQuery_InvoicesByInvoiceNo() As String
		' Matches the invoice number exactly as stored, without trimming; the rest of the query
		' has the same shape as the other invoice summaries.
		m_filter = " (TransactionTable.TransactionInvNum = '" & SqlText(m_InvoiceNo) & "')"

		'check invoice status
		If m_filter <> vbNullString Then
			m_filter += " And (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		Else
			m_filter = " (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft=0)"
		End If
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT MAX(CAST(TransactionTable.PayID as varchar(MAX))) as PayID, MAX(TransactionTable.ProjectID) AS ProjectID,MAX(Project.ProjectName) AS ProjectName, TransactionTable.TransactionInvNum AS ")
		m_Query.Append("InvNum, MAX(TransactionTable.CurrentMultiplier) AS Multiplier,  MIN(TransactionTable.InvoiceDate) AS InvDate, ")
		m_Query.Append("SUM(TransactionTable.TransactionInvBillAmt) AS NetBill, ")
		m_Query.Append("SUM(TransactionTable.TransactionPayAmtApplied) AS Paid, ")
		m_Query.Append("SUM(TransactionTable.RetainageAmount) AS RetainageAmount, ")
		m_Query.Append("MIN(TransactionTable.IsLateFeeInvoice) AS IsLateFeeInvoice, ")
        m_Query.Append("SUM(TransactionTable.InvRetainerAmtApplied) AS cInvRetainerAmtApplied,")
        m_Query.Append("SUM(TransactionTable.TransactionInvDiscount) AS cTransactionInvDiscount")
        m_Query.Append(",MAX(TransactionTable.ARAccountID) AS ARAccountID")
		m_Query.Append(",MAX(TransactionTable.CurrencyDataFormat) As cCurrencyDataFormat ")
        m_Query.Append("FROM (TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID) ")
		m_Query.Append("INNER JOIN Project ON TransactionTable.ProjectID = Project.ProjectID ")
		m_Query.Append("WHERE ((" & m_filter & ")) ")
        If m_SkipEmployeeControl = False Then
            m_Query.Append("AND Project.ProjectID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 and EmployeeID = '" & SqlText(m_EmployeeID) & "') ")
        End If
        m_Query.Append("GROUP BY TransactionTable.TransactionInvNum,TransactionTable.ProjectID ")
		If gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SORT_BY_INVDATE", "0", True, HttpContext.Current.Session("gs_UserID").ToUpper(), False) Then
			m_Query.Append("ORDER BY Min(TransactionTable.InvoiceDate)")
		Else
			m_Query.Append("ORDER BY TransactionTable.TransactionInvNum")
		End If
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get Previous Payments by Client
    '################################
	Protected Function GenerateQuery_PreviousPaymentByClientID() As String
		m_Query = New System.Text.StringBuilder
		' Each returned row pairs a payment with one transaction it was applied to, so a payment
		' split across several invoices appears once per invoice. IsVoid is the literal '0' for
		' live rows.
		m_Query.Append("SELECT TransactionTable.TransactionInvNum, TransactionTable.ProjectID as ProjectID, Payment.ClientID, Payment.PayDate,")
		m_Query.Append(" Payment.PayAmt, Payment.PayMethod, Payment.PayRef, Payment.PayMemo, Payment.PayRetainer,")
		m_Query.Append(" TransactionTable.ProjectID, Payment.PayID, TransactionTable.TransactionPayAmtApplied,'0' AS IsVoid")
		m_Query.Append(" FROM Payment INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID")
		' In Visual Basic a Nothing string equals "", so a Nothing ClientID skips the filter just
		' as an empty one does, and with no client or project every payment is returned.
		If m_ClientID <> "" Then
			m_Query.Append(" WHERE Payment.ClientID = '" & SqlText(m_ClientID) & "'")
		End If
		If m_ProjectID <> "" Then
			Dim oQuery As String = m_Query.ToString
			' The text built so far is searched to decide whether a WHERE already exists, so the
			' project condition is joined with AND after a client filter and starts its own WHERE
			' otherwise.
			If oQuery.Contains("WHERE Payment.ClientID") Then
				m_Query.Append(" AND TransactionTable.ProjectID = '" & SqlText(m_ProjectID) & "'")
			Else
				m_Query.Append(" WHERE TransactionTable.ProjectID = '" & SqlText(m_ProjectID) & "'")
			End If

		End If
		'########## add union query if show void payments is true
		If m_ShowVoidPayments Then
			' The archive half mirrors the live half column for column, as UNION requires; UNION
			' also drops rows that are identical in both halves.
			m_Query.Append(" UNION SELECT TransactionArchive.TransactionInvNum, TransactionArchive.ProjectID as ProjectID, PaymentArchive.ClientID, PaymentArchive.PayDate,")
			m_Query.Append(" PaymentArchive.PayAmt, PaymentArchive.PayMethod, PaymentArchive.PayRef, PaymentArchive.PayMemo, PaymentArchive.PayRetainer,")
			m_Query.Append(" TransactionArchive.ProjectID, PaymentArchive.PayID, TransactionArchive.TransactionPayAmtApplied,'1' AS IsVoid")
			m_Query.Append(" FROM PaymentArchive INNER JOIN TransactionArchive ON PaymentArchive.PayID = TransactionArchive.PayID")
			If m_ClientID <> "" Then
				m_Query.Append(" WHERE PaymentArchive.ClientID = '" & SqlText(m_ClientID) & "'")
			End If
			If m_ProjectID <> "" Then
				Dim oQuery As String = m_Query.ToString
				' This search covers the whole builder, including the live half above, and looks
				' for the archive client filter appended just before.
				If oQuery.Contains("WHERE PaymentArchive.ClientID") Then
					m_Query.Append(" AND TransactionArchive.ProjectID = '" & SqlText(m_ProjectID) & "'")
				Else
					m_Query.Append(" WHERE TransactionArchive.ProjectID = '" & SqlText(m_ProjectID) & "'")
				End If
			End If
		End If
		' The ORDER BY comes after the union, so it sorts live and voided rows together, newest
		' payment date first; PayDate resolves through the first half's column names.
		m_Query.Append(" ORDER BY PayDate DESC")
		Return m_Query.ToString

	End Function


	'################################
	'Generate SQL Statement
	' -> Get Previous Payments by Invoice No.
	'################################
	Protected Function GenerateQuery_PreviousPaymentByInvoiceNo() As String
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT TransactionTable.TransactionInvNum, TransactionTable.ProjectID as ProjectID,Payment.ClientID, Payment.PayDate,")
		m_Query.Append(" Payment.PayAmt, Payment.PayMethod, Payment.PayRef, Payment.PayMemo,")
		m_Query.Append(" Payment.PayRetainer, TransactionTable.ProjectID, Payment.PayID,")
		m_Query.Append(" TransactionTable.TransactionPayAmtApplied,'0' AS IsVoid FROM Payment ")
		m_Query.Append(" INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID")

		If m_InvoiceNo <> "" Then
			' With no invoice number, the live half returns payments for every invoice.
			m_Query.Append(" WHERE (((TransactionTable.TransactionInvNum)='" & SqlText(m_InvoiceNo) & "'))")
		End If

		'########## add union query if show void payments is true
		If m_ShowVoidPayments Then
			m_Query.Append(" UNION SELECT TransactionArchive.TransactionInvNum, TransactionArchive.ProjectID as ProjectID, PaymentArchive.ClientID, PaymentArchive.PayDate,")
			m_Query.Append(" PaymentArchive.PayAmt, PaymentArchive.PayMethod, PaymentArchive.PayRef, PaymentArchive.PayMemo, PaymentArchive.PayRetainer,")
			m_Query.Append(" TransactionArchive.ProjectID, PaymentArchive.PayID, TransactionArchive.TransactionPayAmtApplied,'1' AS IsVoid")
			m_Query.Append(" FROM PaymentArchive INNER JOIN TransactionArchive ON PaymentArchive.PayID = TransactionArchive.PayID")
			If m_InvoiceNo <> "" Then
				' The archive half uses the same invoice number, so live and voided payments for
				' one invoice come back together.
				m_Query.Append(" WHERE TransactionArchive.TransactionInvNum = '" & SqlText(m_InvoiceNo) & "'")
			End If
		End If
		m_Query.Append(" ORDER BY PayDate DESC")
		Return m_Query.ToString

	End Function
	'################################
	'Generate SQL Statement
	' -> Get Previous Payments by Reference No.
	'################################
	Protected Function GenerateQuery_PreviousPaymentByReferenceNum() As String
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT TransactionTable.TransactionInvNum, TransactionTable.ProjectID as ProjectID,Payment.ClientID, Payment.PayDate,")
		m_Query.Append(" Payment.PayAmt, Payment.PayMethod, Payment.PayRef, Payment.PayMemo,")
		m_Query.Append(" Payment.PayRetainer, TransactionTable.ProjectID, Payment.PayID,")
		m_Query.Append(" TransactionTable.TransactionPayAmtApplied,'0' AS IsVoid FROM Payment ")
		m_Query.Append(" INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID")
		If m_ReferenceNum <> "" Then

			If m_ReferenceField <> "" Then
				' The reference value is compared against the bracketed custom column when one is
				' set, and against ReferenceNum otherwise.
				m_Query.Append(" WHERE (((TransactionTable." & SqlName(m_ReferenceField) & ")='" & SqlText(m_ReferenceNum) & "'))")
			Else
				m_Query.Append(" WHERE (((TransactionTable.ReferenceNum)='" & SqlText(m_ReferenceNum) & "'))")
			End If

		End If

		'########## add union query if show void payments is true
		If m_ShowVoidPayments Then
			m_Query.Append(" UNION SELECT TransactionArchive.TransactionInvNum, TransactionArchive.ProjectID as ProjectID,PaymentArchive.ClientID, PaymentArchive.PayDate,")
			m_Query.Append(" PaymentArchive.PayAmt, PaymentArchive.PayMethod, PaymentArchive.PayRef, PaymentArchive.PayMemo, PaymentArchive.PayRetainer,")
			m_Query.Append(" TransactionArchive.ProjectID, PaymentArchive.PayID, TransactionArchive.TransactionPayAmtApplied,'1' AS IsVoid")
			m_Query.Append(" FROM PaymentArchive INNER JOIN TransactionArchive ON PaymentArchive.PayID = TransactionArchive.PayID")
			If m_ReferenceNum <> "" Then
				If m_ReferenceField <> "" Then
					' The archive half chooses its column by the same rule, so ReferenceMethod
					' must name a column that exists in TransactionArchive as well.
					m_Query.Append(" WHERE TransactionArchive." & SqlName(m_ReferenceField) & " = '" & SqlText(m_ReferenceNum) & "'")
				Else
					m_Query.Append(" WHERE TransactionArchive.ReferenceNum = '" & SqlText(m_ReferenceNum) & "'")
				End If
			End If
		End If
		m_Query.Append(" ORDER BY PayDate DESC")
		Return m_Query.ToString
    End Function
	'################################
	'Generate SQL Statement
	' -> Get Previous Payments by Project ID
	'################################
	Protected Function GenerateQuery_PreviousPaymentByProjectID() As String
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT TransactionTable.TransactionInvNum, TransactionTable.ProjectID as ProjectID,Payment.ClientID, Payment.PayDate,")
		m_Query.Append(" Payment.PayAmt, Payment.PayMethod, Payment.PayRef, Payment.PayMemo,")
		m_Query.Append(" Payment.PayRetainer, TransactionTable.ProjectID, Payment.PayID,")
		m_Query.Append(" TransactionTable.TransactionPayAmtApplied,'0' AS IsVoid FROM Payment ")
		m_Query.Append(" INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID")
		' Filters on the transaction's project, not on a project column of the payment; an empty
		' ProjectID returns every payment.
		If m_ProjectID <> "" Then
			m_Query.Append(" WHERE (((TransactionTable.ProjectID)='" & SqlText(m_ProjectID) & "'))")
		End If

		'########## add union query if show void payments is true
		If m_ShowVoidPayments Then
			m_Query.Append(" UNION SELECT TransactionArchive.TransactionInvNum, TransactionArchive.ProjectID as ProjectID,PaymentArchive.ClientID, PaymentArchive.PayDate,")
			m_Query.Append(" PaymentArchive.PayAmt, PaymentArchive.PayMethod, PaymentArchive.PayRef, PaymentArchive.PayMemo, PaymentArchive.PayRetainer,")
			m_Query.Append(" TransactionArchive.ProjectID, PaymentArchive.PayID, TransactionArchive.TransactionPayAmtApplied,'1' AS IsVoid")
			m_Query.Append(" FROM PaymentArchive INNER JOIN TransactionArchive ON PaymentArchive.PayID = TransactionArchive.PayID")
			If m_ProjectID <> "" Then
				m_Query.Append(" WHERE TransactionArchive.ProjectID = '" & SqlText(m_ProjectID) & "'")
			End If
		End If
		m_Query.Append(" ORDER BY PayDate DESC")
		Return m_Query.ToString

	End Function

	#End Region
	#Region "List Box"
	'################################
	'Generate SQL Statement
	' -> Get a list of client ids
	'################################
	Protected Function GenerateQuery_ClientIDs() As String
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT Client.ClientID  as ID FROM Client ")

		If m_SkipEmployeeControl = False Then
			' Under employee control, clients are limited to those owning at least one project
			' granted to m_EmployeeID; DISTINCT keeps each such client joined only once, so none
			' is listed twice.
			m_Query.Append(" INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN ")
			m_Query.Append("(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND ")
			m_Query.Append("EmployeeControl.EmployeeID = '" & SqlText(m_EmployeeID) & "') EC2 ")
			m_Query.Append("ON Project.ProjectID = EC2.ControlID) EC ")
			m_Query.Append("ON Client.ClientID = EC.ClientID ")
		End If


		If m_ShowActiveOnly = False Then
			m_Query.Append(" ORDER BY Client.ClientID")
		Else
			' The status filter is appended after any join, so it applies to the joined result; a
			' client with a NULL status counts as active.
			m_Query.Append(" WHERE Status='Active' or Status IS NULL ORDER BY Client.ClientID ")
		End If
		Return m_Query.ToString
	End Function
	'################################
	'Generate SQL Statement
	' -> Get a list of project ids
	'################################
	Protected Function GenerateQuery_ProjectIds() As String
		m_Query = New System.Text.StringBuilder
		' The ID column joins project ID and name with the separator ' |. ' for display, while
		' ProjectID is also returned on its own as the key.
		m_Query.Append("SELECT ProjectID, ProjectID + ' |. '+ ProjectName as ID FROM PROJECT ")

		If m_SkipEmployeeControl = False Then
			m_Query.Append(" INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & SqlText(m_EmployeeID) & "') EC ")
			m_Query.Append(" ON Project.ProjectID = EC.ControlID ")
		End If

		' When client projects are requested, m_ClientID is used as given, so an empty ClientID
		' matches only projects whose ClientID is ''. The active-status test is parenthesised
		' because it follows an AND.
		If m_RetrieveClientProjects Then
			m_Query.Append(" WHERE ClientID = '" & SqlText(m_ClientID) & "'")
			If m_ShowActiveOnly Then
				m_Query.Append(" AND (ProjectStatus='Active' or ProjectStatus IS NULL) ")
			End If
        ElseIf m_RetrieveEmployeeProjectsOnly Then
            ' This compares the Project table's own EmployeeID column, which is separate from the
            ' EmployeeControl join above; both can apply at once.
            m_Query.Append(" WHERE EmployeeID = '" & SqlText(m_EmployeeID) & "'")
            If m_ShowActiveOnly Then
                m_Query.Append(" AND (ProjectStatus='Active' or ProjectStatus IS NULL) ")
            End If

		Else
			If m_ShowActiveOnly Then
				' With no client or employee filter, this is the only condition, so no parentheses
				' are needed around the OR.
				m_Query.Append(" WHERE ProjectStatus='Active' or ProjectStatus IS NULL ")

			End If

        End If

        m_Query.Append(" ORDER BY ProjectID ")
		Return m_Query.ToString
	End Function
	'################################
	'Generate SQL Statement
	' -> Get a list of references
	'################################
	Protected Function GenerateQuery_References() As String
		' Feeds a list of the distinct payment references already used, with NULL and blank values
		' excluded.
		Return "SELECT DISTINCT PayRef FROM Payment WHERE (PayRef Is Not Null And  PayRef <> '')"
	End Function

	'################################
	'Generate SQL Statement
	' -> Get a list of memos
	'################################
	Protected Function GenerateQuery_Memos() As String
		' Same shape as the reference list, applied to the payment memo column.
		Return "SELECT DISTINCT PayMemo FROM Payment WHERE (PayMemo Is Not Null And  PayMemo <> '')"
	End Function
	#End Region
	#Region "Calculations"
	'################################
	'Generate SQL Statement
	' -> Get Client Retainer Paid
	'################################
	Protected Function GenerateQuery_GetClientRetainerPaid() As String
		m_Query = New System.Text.StringBuilder
		' Client retainer payments are stored as invoice number '0' under the project ID '{CLIENT
		' RETAINER}'; with no matching rows, SUM returns one row holding NULL.
		m_Query.Append("SELECT  Sum(TransactionPayAmtApplied) AS RetPaid ")
		m_Query.Append("FROM TransactionTable ")
		m_Query.Append("WHERE (TransactionTable.TransactionInvNum = '0') ")
		m_Query.Append("AND (TransactionTable.ClientID = '" & SqlText(m_ClientID) & "') ")
		m_Query.Append("AND (ProjectID = '{CLIENT RETAINER}')")
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get Client Retainer Applied to Invoices for client
	'
	'################################
	Protected Function GenerateQuery_GetClientRetainerApplied() As String
		m_Query = New System.Text.StringBuilder
		' Sums the CRA column over every transaction of the client, with no invoice-number or
		' draft filter.
		m_Query.Append("SELECT Sum(TransactionTable.CRA) ")
		m_Query.Append("AS RetAmtApplied From TransactionTable ")
		m_Query.Append("WHERE ")
		m_Query.Append("(((TransactionTable.ClientID)= '" & SqlText(m_ClientID) & "'))")
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get project Retainer Paid
	'################################
	Protected Function GenerateQuery_GetProjectRetainerPaid() As String
		m_Query = New System.Text.StringBuilder
		m_Query.Append("SELECT  Sum(TransactionPayAmtApplied) AS RetPaid ")
		m_Query.Append(" From TransactionTable ")
		' Grouping by project and filtering in HAVING returns at most one row, and none at all
		' when the project has no retainer rows, unlike the plain SUM of the client version, which
		' always returns one row.
		m_Query.Append(" WHERE TransactionTable.TransactionInvNum = '0' GROUP BY TransactionTable.ProjectID")
		m_Query.Append(" HAVING (((TransactionTable.ProjectID)= '" & SqlText(m_ProjectID) & "'))")
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get Project Retainer Applied to Invoices for project and it's child projects
	'################################
	Protected Function GenerateQuery_GetProjectRetainerApplied() As String

		m_Query = New System.Text.StringBuilder
		' Sums the PRA column over rows whose ProjectID equals m_ProjectID exactly.
		m_Query.Append("SELECT Sum(TransactionTable.PRA) ")
		m_Query.Append("AS RetAmtApplied From TransactionTable ")
		m_Query.Append("WHERE ")
		m_Query.Append(" (((TransactionTable.ProjectID)= '" & SqlText(m_ProjectID) & "'))")
		Return m_Query.ToString

	End Function
	#End Region
	#Region "BL Query"
	'################################
	'Generate SQL Statement
	' -> Get invoice numbers
	'################################
	Protected Function GenerateQuery_GetInvoiceNumbers() As String
		m_Query = New System.Text.StringBuilder
		' DISTINCT together with the GROUP BY gives one row per invoice number; under employee
		' control, only invoices on projects granted to m_EmployeeID appear.
		m_Query.Append("SELECT Distinct TransactionInvNum as ID FROM TransactionTable ")
		If m_SkipEmployeeControl = False Then
			m_Query.Append(" INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & SqlText(m_EmployeeID) & "') EC ")
			m_Query.Append(" ON TransactionTable.ProjectID = EC.ControlID ")
		End If


		' Only the draft filter applies, so the retainer number '0' can appear in this list.
		m_Query.Append(" WHERE (isDraft IS NULL OR isDraft = 0) GROUP BY TransactionInvNum")
		Return m_Query.ToString
	End Function

	'################################
	'Generate SQL Statement
	' -> Get reference numbers
	'################################
	Protected Function GenerateQuery_GetReferenceNumbers() As String
		' Passes the instance fields to the shared builder so that this generator and other
		' callers of ReferenceNumbersSQL produce identical text.
		Return ReferenceNumbersSQL(m_ReferenceField, m_SkipEmployeeControl, m_EmployeeID)
	End Function

	''' <summary>
	''' The reference numbers (column pReferenceField, else ReferenceNum) of the invoices not paid in
	''' full; unless pSkipEmployeeControl, only those on pEmployeeID's projects. ListHandler's list
	''' REFNUM takes it too.
	''' </summary>
	Friend Shared Function ReferenceNumbersSQL(ByVal pReferenceField As String, ByVal pSkipEmployeeControl As Boolean, ByVal pEmployeeID As String) As String
		Dim sbQuery As New System.Text.StringBuilder
		If pReferenceField <> "" Then
			' MAX picks one reference value per invoice group, since a grouped query can only
			' return aggregated columns.
			sbQuery.Append("SELECT MAX(" & SqlName(pReferenceField) & ") as ID FROM TransactionTable")
		Else
			sbQuery.Append("SELECT MAX(ReferenceNum) as ID FROM TransactionTable")
		End If

		If pSkipEmployeeControl = False Then
			sbQuery.Append(" INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & SqlText(pEmployeeID) & "') EC ")
			sbQuery.Append(" ON TransactionTable.ProjectID = EC.ControlID ")
		End If


		' Rows without a reference value are dropped before grouping, so an invoice appears only
		' when at least one of its non-draft rows carries a reference.
		sbQuery.Append(" WHERE (isDraft IS NULL OR isDraft = 0) and (" & If(pReferenceField <> "", SqlName(pReferenceField), "ReferenceNum") & " IS NOT NULL)")
		' SUM of paid amounts is NULL when an invoice has no payment rows, and then the
		' subtraction is NULL too, so the IS NULL test is what keeps unpaid invoices. For example,
		' billed 100 and paid 60 leaves 40 and is kept, while billed 100 and paid 100 leaves 0 and
		' is dropped.
		sbQuery.Append(" GROUP BY TransactionInvNum HAVING (SUM(TransactionPayAmtApplied) IS NULL")
		sbQuery.Append(" OR (SUM(TransactionInvBillAmt) - SUM(TransactionPayAmtApplied)) > 0)")
		Return sbQuery.ToString
	End Function
	#End Region
End Class
End Namespace
