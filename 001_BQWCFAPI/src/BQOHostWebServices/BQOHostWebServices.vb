' Wraps a remote SOAP service so callers can open connections, save sync settings, create
' accounts, list plans, send transaction details and query version and account IDs through
' ordinary method calls. Each operation comes three ways: a blocking call that returns the
' unpacked response, an async call that returns at once, and a private completion handler that
' turns the async outcome into a public event. The Url and UseDefaultCredentials properties shadow
' the base ones and share one flag, so that a local endpoint's default credentials are dropped
' once the client moves to a non-local URL, unless the caller set credentials itself. Attach a
' handler to an operation's Completed event before calling its Async method, because a result that
' arrives while no handler is attached is discarded.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BQOHostWebServices
    
    ''' <summary>
    ''' The binding name and namespace in these attributes must match the service description, since
    ''' the base protocol uses them to build each SOAP envelope; DebuggerStepThrough makes the
    ''' debugger step over this class's members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BQOHostWebServicesSoap", [Namespace]:="http://BillQuickOnlineHost/")>  _
    Public Class BQOHostWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each SendOrPostCallback field holds the completion delegate for one operation; its Async
        ''' method creates it on first use and reuses it on every later call, and nothing else
        ''' writes to it.
        ''' </summary>
        Private DBConnectOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Used only by the DBConnect1Async pair, which is kept apart from DBConnect so that the
        ''' two DBConnect overloads raise separate completion events.
        ''' </summary>
        Private DBConnect1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetConnectionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveSyncSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateNewAccountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getPlanListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendTransactionDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccountDetailIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only after the constructor has chosen default credentials itself for a local
        ''' endpoint; once the caller sets UseDefaultCredentials, or the endpoint started out
        ''' non-local, it stays True and the Url setter no longer changes credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter below rather than the base
            ' property, so the credential check there already applies to the endpoint read from
            ' the application settings.
            Me.Url = My.MySettings.Default.BQOHostWebServices
            ' A localhost endpoint on a port of 1024 or above takes the first branch; any other
            ' URL takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which also sets the explicit flag to
                ' True.
                Me.UseDefaultCredentials = true
                ' This line must follow the assignment above because it undoes the flag that the
                ' setter just raised; in the other order the flag would stay True and a later move
                ' to a non-local URL would keep default credentials switched on.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' The endpoint is not local, so the flag is marked as already chosen and later Url
                ' changes leave credentials as they are.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Because this is Shadows rather than Overrides, the credential logic runs only when the
        ''' object is reached through this class's type; code that holds it as
        ''' SoapHttpClientProtocol sets the base Url directly.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, the constructor rather
                ' than the caller chose the credentials, and the new URL is not local; for
                ' example, going from localhost on port 8080 to a remote host turns default
                ' credentials off, while a caller who set UseDefaultCredentials keeps the value it
                ' set.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly so the explicit flag stays False and
                    ' a later local URL can still follow the same rule.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The URL is stored only after the check, because the check has to compare the old
                ' URL with the new one.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Every assignment, even one that repeats the current value, counts as an explicit
                ' choice and stops the Url setter from changing credentials afterwards.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event DBConnectCompleted As DBConnectCompletedEventHandler
        
        '''<remarks/>
        Public Event DBConnect1Completed As DBConnect1CompletedEventHandler
        
        '''<remarks/>
        Public Event GetConnectionCompleted As GetConnectionCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveSyncSettingsCompleted As SaveSyncSettingsCompletedEventHandler
        
        '''<remarks/>
        Public Event CreateNewAccountCompleted As CreateNewAccountCompletedEventHandler
        
        '''<remarks/>
        Public Event getPlanListCompleted As getPlanListCompletedEventHandler
        
        '''<remarks/>
        Public Event sendTransactionDetailsCompleted As sendTransactionDetailsCompletedEventHandler
        
        '''<remarks/>
        Public Event GetVersionCompleted As GetVersionCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAccountDetailIDCompleted As GetAccountDetailIDCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/With userName and userPswd", RequestElementName:="With userName and userPswd", RequestNamespace:="http://BillQuickOnlineHost/", ResponseElementName:="With userName and userPswdResponse", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DBConnect(ByVal userName As String, ByVal userPswd As String) As <System.Xml.Serialization.XmlElementAttribute("With userName and userPswdResult")> BQConnection
            ' Invoke blocks until the response arrives; the parameters go in array order, which
            ' must match the method's parameter order, and a SOAP fault or transport failure comes
            ' back as an exception rather than a return value.
            Dim results() As Object = Me.Invoke("DBConnect", New Object() {userName, userPswd})
            ' Element 0 of the results array holds the return value; if the response has no
            ' result, the cast gives Nothing.
            Return CType(results(0),BQConnection)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DBConnectAsync(ByVal userName As String, ByVal userPswd As String)
            ' Passing Nothing as userState means the completion event reports Nothing in its
            ' UserState.
            Me.DBConnectAsync(userName, userPswd, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DBConnectAsync(ByVal userName As String, ByVal userPswd As String, ByVal userState As Object)
            ' The delegate is built lazily, so the first async call pays for it and later calls
            ' reuse the same instance.
            If (Me.DBConnectOperationCompleted Is Nothing) Then
                Me.DBConnectOperationCompleted = AddressOf Me.OnDBConnectOperationCompleted
            End If
            ' Returns without waiting; the outcome, including any error or cancellation, reaches
            ' OnDBConnectOperationCompleted through the cached callback, and userState travels
            ' with it so a caller can match or cancel the request.
            Me.InvokeAsync("DBConnect", New Object() {userName, userPswd}, Me.DBConnectOperationCompleted, userState)
        End Sub
        
        Private Sub OnDBConnectOperationCompleted(ByVal arg As Object)
            ' DBConnectCompletedEvent is the hidden field behind the DBConnectCompleted event; if
            ' it is Nothing, no handler is attached and the result or error is dropped without
            ' notice.
            If (Not (Me.DBConnectCompletedEvent) Is Nothing) Then
                ' The callback argument is typed Object by SendOrPostCallback, so it is cast back
                ' to the arguments that the base InvokeAsync reported.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array, error, cancellation flag and user state are passed on
                ' unchanged, so handlers must check Error and Cancelled before they read a result.
                RaiseEvent DBConnectCompleted(Me, New DBConnectCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.WebMethodAttribute(MessageName:="DBConnect1"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/With userName, userPswd and checkUserType", RequestElementName:="With userName, userPswd and checkUserType", RequestNamespace:="http://BillQuickOnlineHost/", ResponseElementName:="With userName, userPswd and checkUserTypeResponse", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DBConnect(ByVal userName As String, ByVal userPswd As String, ByVal checkUserType As Boolean) As <System.Xml.Serialization.XmlElementAttribute("With userName, userPswd and checkUserTypeResult")> BQConnection
            ' The three-argument overload is sent under the message name DBConnect1 from its
            ' WebMethod attribute, which keeps it a separate operation from the two-argument
            ' DBConnect.
            Dim results() As Object = Me.Invoke("DBConnect1", New Object() {userName, userPswd, checkUserType})
            Return CType(results(0),BQConnection)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DBConnect1Async(ByVal userName As String, ByVal userPswd As String, ByVal checkUserType As Boolean)
            Me.DBConnect1Async(userName, userPswd, checkUserType, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DBConnect1Async(ByVal userName As String, ByVal userPswd As String, ByVal checkUserType As Boolean, ByVal userState As Object)
            If (Me.DBConnect1OperationCompleted Is Nothing) Then
                Me.DBConnect1OperationCompleted = AddressOf Me.OnDBConnect1OperationCompleted
            End If
            ' Only the MessageName DBConnect1 is used here, so this result arrives on
            ' DBConnect1Completed, never on DBConnectCompleted.
            Me.InvokeAsync("DBConnect1", New Object() {userName, userPswd, checkUserType}, Me.DBConnect1OperationCompleted, userState)
        End Sub
        
        Private Sub OnDBConnect1OperationCompleted(ByVal arg As Object)
            ' Same rule as the other handlers: with no DBConnect1Completed subscriber the outcome
            ' is discarded.
            If (Not (Me.DBConnect1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DBConnect1Completed(Me, New DBConnect1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/GetConnection", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetConnection(ByVal dbFileName As String) As BQConnection
            ' Looks up a connection by database file name and returns the same BQConnection type
            ' that the DBConnect calls return.
            Dim results() As Object = Me.Invoke("GetConnection", New Object() {dbFileName})
            Return CType(results(0),BQConnection)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetConnectionAsync(ByVal dbFileName As String)
            Me.GetConnectionAsync(dbFileName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetConnectionAsync(ByVal dbFileName As String, ByVal userState As Object)
            If (Me.GetConnectionOperationCompleted Is Nothing) Then
                Me.GetConnectionOperationCompleted = AddressOf Me.OnGetConnectionOperationCompleted
            End If
            Me.InvokeAsync("GetConnection", New Object() {dbFileName}, Me.GetConnectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetConnectionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetConnectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetConnectionCompleted(Me, New GetConnectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/SaveSyncSettings", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveSyncSettings(ByVal con As BQConnection, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strIPAddress As String) As Boolean
            ' The connection object is serialized along with three plain strings; no time or IP
            ' format is checked on this side, so whatever the caller passes is sent as is.
            Dim results() As Object = Me.Invoke("SaveSyncSettings", New Object() {con, strStartTime, strEndTime, strIPAddress})
            ' The Boolean cast reads element 0; with Option Strict Off, a missing value converts
            ' to False, which cannot be told apart from a False reply.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveSyncSettingsAsync(ByVal con As BQConnection, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strIPAddress As String)
            Me.SaveSyncSettingsAsync(con, strStartTime, strEndTime, strIPAddress, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveSyncSettingsAsync(ByVal con As BQConnection, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strIPAddress As String, ByVal userState As Object)
            If (Me.SaveSyncSettingsOperationCompleted Is Nothing) Then
                Me.SaveSyncSettingsOperationCompleted = AddressOf Me.OnSaveSyncSettingsOperationCompleted
            End If
            Me.InvokeAsync("SaveSyncSettings", New Object() {con, strStartTime, strEndTime, strIPAddress}, Me.SaveSyncSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveSyncSettingsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveSyncSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveSyncSettingsCompleted(Me, New SaveSyncSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/CreateNewAccount", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateNewAccount(ByVal strCRMID As String, ByVal strEmail As String, ByVal strFirstName As String, ByVal strlastName As String, ByVal strCompanyName As String, ByVal strPhone As String, ByVal strCountryName As String, ByVal strIndustryName As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByRef strActID As String) As String
            ' strActID goes out with its current value, and its position as the eleventh argument
            ' must match the service's parameter order.
            Dim results() As Object = Me.Invoke("CreateNewAccount", New Object() {strCRMID, strEmail, strFirstName, strlastName, strCompanyName, strPhone, strCountryName, strIndustryName, strAdminUserName, strAdminPassword, strActID})
            ' Element 1 carries the value that the service sends back for the ByRef parameter, so
            ' the caller's variable is overwritten after the call.
            strActID = CType(results(1),String)
            ' Element 0 is the method's own String result, kept separate from the account ID
            ' returned through strActID.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateNewAccountAsync(ByVal strCRMID As String, ByVal strEmail As String, ByVal strFirstName As String, ByVal strlastName As String, ByVal strCompanyName As String, ByVal strPhone As String, ByVal strCountryName As String, ByVal strIndustryName As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal strActID As String)
            ' The async overloads take strActID ByVal, so the returned account ID can come back
            ' only through the completion event's results, never in the caller's variable.
            Me.CreateNewAccountAsync(strCRMID, strEmail, strFirstName, strlastName, strCompanyName, strPhone, strCountryName, strIndustryName, strAdminUserName, strAdminPassword, strActID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateNewAccountAsync(ByVal strCRMID As String, ByVal strEmail As String, ByVal strFirstName As String, ByVal strlastName As String, ByVal strCompanyName As String, ByVal strPhone As String, ByVal strCountryName As String, ByVal strIndustryName As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal strActID As String, ByVal userState As Object)
            If (Me.CreateNewAccountOperationCompleted Is Nothing) Then
                Me.CreateNewAccountOperationCompleted = AddressOf Me.OnCreateNewAccountOperationCompleted
            End If
            Me.InvokeAsync("CreateNewAccount", New Object() {strCRMID, strEmail, strFirstName, strlastName, strCompanyName, strPhone, strCountryName, strIndustryName, strAdminUserName, strAdminPassword, strActID}, Me.CreateNewAccountOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateNewAccountOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateNewAccountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateNewAccountCompleted(Me, New CreateNewAccountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/getPlanList", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getPlanList() As BQOHostListObject()
            ' New Object(-1) {} has an upper bound of -1, which gives a zero-element array, the
            ' argument list for an operation with no parameters.
            Dim results() As Object = Me.Invoke("getPlanList", New Object(-1) {})
            ' The reply is cast to an array of BQOHostListObject; an empty plan list and a missing
            ' one are different results, since the latter gives Nothing.
            Return CType(results(0),BQOHostListObject())
        End Function
        
        '''<remarks/>
        Public Overloads Sub getPlanListAsync()
            Me.getPlanListAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getPlanListAsync(ByVal userState As Object)
            If (Me.getPlanListOperationCompleted Is Nothing) Then
                Me.getPlanListOperationCompleted = AddressOf Me.OngetPlanListOperationCompleted
            End If
            ' Uses the same empty argument array as the blocking call, so the two paths send
            ' identical requests.
            Me.InvokeAsync("getPlanList", New Object(-1) {}, Me.getPlanListOperationCompleted, userState)
        End Sub
        
        Private Sub OngetPlanListOperationCompleted(ByVal arg As Object)
            If (Not (Me.getPlanListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getPlanListCompleted(Me, New getPlanListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/sendTransactionDetails", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendTransactionDetails(ByVal EmailID As String, ByVal CompanyName As String, ByVal ContactName As String, ByVal BillingAddress() As String, ByVal CreditCard() As String, ByVal TransactionDate As String, ByVal TransactionAmount As String, ByVal ProductCode As String, ByVal NumofLicUser As Integer, ByVal TransactionType As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal sendEmail As Boolean, ByVal ExpirationDate As String, ByVal TransactionSource As Integer) As String
            ' All fifteen values go into a single array whose order must match the signature;
            ' BillingAddress and CreditCard are serialized as string arrays, while NumofLicUser
            ' and TransactionSource go as integers.
            Dim results() As Object = Me.Invoke("sendTransactionDetails", New Object() {EmailID, CompanyName, ContactName, BillingAddress, CreditCard, TransactionDate, TransactionAmount, ProductCode, NumofLicUser, TransactionType, strAdminUserName, strAdminPassword, sendEmail, ExpirationDate, TransactionSource})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub sendTransactionDetailsAsync(ByVal EmailID As String, ByVal CompanyName As String, ByVal ContactName As String, ByVal BillingAddress() As String, ByVal CreditCard() As String, ByVal TransactionDate As String, ByVal TransactionAmount As String, ByVal ProductCode As String, ByVal NumofLicUser As Integer, ByVal TransactionType As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal sendEmail As Boolean, ByVal ExpirationDate As String, ByVal TransactionSource As Integer)
            Me.sendTransactionDetailsAsync(EmailID, CompanyName, ContactName, BillingAddress, CreditCard, TransactionDate, TransactionAmount, ProductCode, NumofLicUser, TransactionType, strAdminUserName, strAdminPassword, sendEmail, ExpirationDate, TransactionSource, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub sendTransactionDetailsAsync(ByVal EmailID As String, ByVal CompanyName As String, ByVal ContactName As String, ByVal BillingAddress() As String, ByVal CreditCard() As String, ByVal TransactionDate As String, ByVal TransactionAmount As String, ByVal ProductCode As String, ByVal NumofLicUser As Integer, ByVal TransactionType As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal sendEmail As Boolean, ByVal ExpirationDate As String, ByVal TransactionSource As Integer, ByVal userState As Object)
            If (Me.sendTransactionDetailsOperationCompleted Is Nothing) Then
                Me.sendTransactionDetailsOperationCompleted = AddressOf Me.OnsendTransactionDetailsOperationCompleted
            End If
            ' The credentials and card array are handed to the base InvokeAsync exactly as the
            ' blocking call sends them; the only extra piece is userState.
            Me.InvokeAsync("sendTransactionDetails", New Object() {EmailID, CompanyName, ContactName, BillingAddress, CreditCard, TransactionDate, TransactionAmount, ProductCode, NumofLicUser, TransactionType, strAdminUserName, strAdminPassword, sendEmail, ExpirationDate, TransactionSource}, Me.sendTransactionDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnsendTransactionDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendTransactionDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendTransactionDetailsCompleted(Me, New sendTransactionDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/GetVersion", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersion() As String
            ' Takes no parameters and returns the service's version string from element 0.
            Dim results() As Object = Me.Invoke("GetVersion", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetVersionAsync()
            Me.GetVersionAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetVersionAsync(ByVal userState As Object)
            If (Me.GetVersionOperationCompleted Is Nothing) Then
                Me.GetVersionOperationCompleted = AddressOf Me.OnGetVersionOperationCompleted
            End If
            ' With no arguments, userState is the only way to tell overlapping GetVersion requests
            ' apart in GetVersionCompleted.
            Me.InvokeAsync("GetVersion", New Object(-1) {}, Me.GetVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetVersionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetVersionCompleted(Me, New GetVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://BillQuickOnlineHost/GetAccountDetailID", RequestNamespace:="http://BillQuickOnlineHost/", ResponseNamespace:="http://BillQuickOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccountDetailID(ByVal EmailID As String, ByVal CompanyName As String, ByVal actID As String) As String
            ' Sends the email, company name and account ID in that order and returns the single
            ' string the service replies with.
            Dim results() As Object = Me.Invoke("GetAccountDetailID", New Object() {EmailID, CompanyName, actID})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAccountDetailIDAsync(ByVal EmailID As String, ByVal CompanyName As String, ByVal actID As String)
            Me.GetAccountDetailIDAsync(EmailID, CompanyName, actID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAccountDetailIDAsync(ByVal EmailID As String, ByVal CompanyName As String, ByVal actID As String, ByVal userState As Object)
            If (Me.GetAccountDetailIDOperationCompleted Is Nothing) Then
                Me.GetAccountDetailIDOperationCompleted = AddressOf Me.OnGetAccountDetailIDOperationCompleted
            End If
            ' Completion flows through OnGetAccountDetailIDOperationCompleted, which is the
            ' handler that raises GetAccountDetailIDCompleted.
            Me.InvokeAsync("GetAccountDetailID", New Object() {EmailID, CompanyName, actID}, Me.GetAccountDetailIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAccountDetailIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAccountDetailIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAccountDetailIDCompleted(Me, New GetAccountDetailIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base, which looks up the pending operation by userState; a cancelled
            ' operation's Completed event, if it is raised, reports Cancelled as True.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing or empty URL counts as not local, so the constructor and the Url setter
            ' can call this before any URL exists.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A non-empty string that is not a valid absolute URI makes the Uri constructor throw,
            ' and that exception goes through the constructor or the Url setter to their caller.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both parts must hold: localhost matched without regard to case, and a port of 1024
            ' or above. Localhost on port 8080 returns True, the same host on port 80 returns
            ' False, and any other host on port 8080 returns False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
