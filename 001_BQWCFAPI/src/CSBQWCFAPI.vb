Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports Newtonsoft.Json


''' <summary>
''' Declares a JSON-over-HTTP WCF contract, plus the data and async-result types that a client of a
''' hosting service uses. Each operation's WebGet or WebInvoke UriTemplate binds query-string values
''' to parameters by name. Each POST operation takes its one remaining parameter from the request
''' body. ValidateUser takes a user id and password, CreateNewAccount and GetVersion take no token,
''' and every other operation carries a tokenid query value. In the namespace, BQConnection and
''' BQOHostListObject are plain property bags. Each CompletedEventArgs class keeps a results array,
''' and its getters call RaiseExceptionIfNecessary before casting an element of that array.
''' </summary>
<ServiceContract(Namespace:="BQOWSWebService")> _
Public Interface IBQOService
    ''' <summary>
    ''' Over HTTP, the values come from the uid, pwd, baseurl and datafileID query keys, not from
    ''' the VB Optional defaults. A request that leaves out baseurl therefore binds whatever the
    ''' dispatcher supplies for a missing query value, not the empty-string default. The Optional
    ''' defaults only take effect when code calls the method directly.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="ValidateUser?uid={pUserID}&pwd={pPassword}&baseurl={pBaseUrl}&datafileID={pDataFileID}", ResponseFormat:=WebMessageFormat.Json)> _
    Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional ByVal pDataFileID As String = "") As ValidateUser

    ''' <summary>
    ''' The ServiceKnownType entry lets the Boolean result go through the JSON serializer, so a
    ''' caller receives a bare true or false body rather than a wrapped object.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(Boolean))> _
    <WebGet(UriTemplate:="GetLinkedToAP?tokenid={pTokenID}&id={pID}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetLinkedToAP(ByVal pTokenID As String, ByVal pID As String) As Boolean

    ''' <summary>
    ''' Binding is by variable name, not by position. The template lists pwhereclause before
    ''' ProjectID while the signature lists pProjectID first, and the values still land in the right
    ''' parameters. The lastupdated value arrives as raw text; the contract does not parse or check
    ''' it.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(ActivityData))> _
    <WebGet(UriTemplate:="GetActivityList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}&ProjectID={pProjectID}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetActivityList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pProjectID As String = "", Optional ByVal pWhereClause As String = "") As List(Of ActivityData)

    ''' <summary>
    ''' This follows the same query shape as GetActivityList, with the same name-based binding of
    ''' ProjectID and pwhereclause, but the response is a JSON array of ExpenseData items.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetExpenseList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}&ProjectID={pProjectID}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetExpenseList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pProjectID As String = "", Optional ByVal pWhereClause As String = "") As List(Of ExpenseData)

    ''' <summary>
    ''' There is no ProjectID key here. Filtering is limited to employee id, the lastupdated text
    ''' and the optional where-clause string.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetProjectList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetProjectList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ProjectData)

    ''' <summary>
    ''' The query keys match GetProjectList exactly, so a client can build both URLs from the same
    ''' four values and change only the path segment.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetEmployeeList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetEmployeeList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of EmployeeData)

    ''' <summary>
    ''' The results are time entries, serialized as a JSON array of TimeEntryData. The query keys
    ''' are the same as the other list reads without a project key.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetTimeEntry?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetTimeEntry(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of TimeEntryData)

    ''' <summary>
    ''' GetExpenseLog returns ExpenseLogData items. GetExpenseList, by contrast, returns ExpenseData
    ''' and also accepts a ProjectID key.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetExpenseLog?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetExpenseLog(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ExpenseLogData)

    ''' <summary>
    ''' The token and employee id come from the query string. The entry list is the only parameter
    ''' outside the template, so with the default bare body style the JSON request body must be the
    ''' array of SaveTimeEntry objects itself.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="SaveTimeEntryData?tokenid={pTokenID}&empid={pEmployeeID}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> _
    Function SaveTimeEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' This mirrors SaveTimeEntryData, with a JSON array of SaveExpenseEntry objects as the whole
    ''' request body and a list of ReturnStatus items as the reply.
    ''' </summary>
    <OperationContract()> _
        <WebInvoke(Method:="POST", UriTemplate:="SaveExpenseEntryData?tokenid={pTokenID}&empid={pEmployeeID}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> _
    Function SaveExpenseEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' CreateNewAccount has no query variables and no token, so the entire JSON body is read as one
    ''' AccountData object and a single ReturnStatus comes back.
    ''' </summary>
    <OperationContract()> _
        <WebInvoke(Method:="POST", UriTemplate:="CreateNewAccount", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> _
    Function CreateNewAccount(ByVal pAccount As AccountData) As ReturnStatus

    ''' <summary>
    ''' The Stream parameter receives the raw request body, which is why no RequestFormat is set.
    ''' pEntryType is converted from query text to Integer, and a non-numeric value fails that
    ''' conversion before the operation body runs.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="UploadFile?tokenid={pTokenID}&empid={pEmployeeID}&fileName={pfileName}&linkedRecordID={plinkedRecordID}&entryType={pEntryType}&baseurl={pBaseUrl}", ResponseFormat:=WebMessageFormat.Json)> _
    Function UploadFile(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pfileName As String, plinkedRecordID As String, pEntryType As Integer, pBaseUrl As String, ByVal imageStream As Stream) As ReturnStatus

    ''' <summary>
    ''' DownloadFile declares no ResponseFormat and returns a Stream, so the bytes the
    ''' implementation writes go to the caller as they are, without a JSON wrapper.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="DownloadFile?tokenid={pTokenID}&empid={pEmployeeID}&linkedID={pLinkedFileID}&baseurl={pBaseUrl}")> _
    Function DownloadFile(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLinkedFileID As String, pBaseUrl As String) As Stream

    ''' <summary>
    ''' Given the token, the employee id and the id of the record the files hang off, this returns a
    ''' JSON array of LinkedFile entries for that record.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetLinkedFiles?tokenid={pTokenID}&empid={pEmployeeID}&linkedRecordID={plinkedRecordID}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetLinkedFiles(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal plinkedRecordID As String) As List(Of LinkedFile)
    ''' <summary>
    ''' Although this is a GET, it takes an integer operation code from the query string and returns
    ''' status items. pOperation must parse as an Integer, or the request is rejected during
    ''' binding.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="SaveLinkedFiles?tokenid={pTokenID}&empid={pEmployeeID}&linkedID={pLinkedFileID}&operation={pOperation}", ResponseFormat:=WebMessageFormat.Json)> _
    Function SaveLinkedFiles(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLinkedFileID As String, pOperation As Integer) As List(Of ReturnStatus)

    ''' <summary>
    ''' Submittal data arrives as a JSON array of WorkFlowData in the body, and the token and
    ''' employee id come from the query string, in the same way as the other save operations.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="SaveSubmitalInfo?tokenid={pTokenID}&empid={pEmployeeID}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> _
    Function SaveSubmitalInfo(ByVal pTokenID As String, ByVal pEmployeeID As String, pWorkFlowList As List(Of WorkFlowData)) As List(Of ReturnStatus)

    ''' <summary>
    ''' GetVersion takes no token and returns a Stream, so the response body is whatever raw content
    ''' the implementation writes, not a serialized JSON value.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetVersion")> _
    Function GetVersion() As Stream
    ''' <summary>
    ''' The caller supplies both the setting id and a fallback value in the query string. The result
    ''' comes back as a list of ReturnStatus rather than a single string.
    ''' </summary>
    <OperationContract()> _
     <WebGet(UriTemplate:="GetGlobalSettings?tokenid={pTokenID}&paramID={pParamID}&defaultValue={pDefaultValue}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetGlobalSettings(ByVal pTokenID As String, ByVal pParamID As String, ByVal pDefaultValue As String) As List(Of ReturnStatus)
    ''' <summary>
    ''' The template uses the keys empId, ExpId and EFSId, so clients must build the URL with these
    ''' key names rather than the lowercase empid used by the list operations.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetExpenseLogCost?tokenid={pTokenID}&empId={pEmployeeId}&ExpId={pExpId}&EFSId={pEFSId}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetExpenseLogCost(ByVal pTokenID As String, ByVal pEmployeeId As String, ByVal pExpId As String, ByVal pEFSId As String) As ExpenseLogCost
    ''' <summary>
    ''' GetEmpID looks up by the adID query value and wraps its answer in a BRINOMEXStringData
    ''' object rather than returning a bare string.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetEmpID?tokenid={pTokenID}&adID={padID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmpID(ByVal pTokenID As String, ByVal padID As String) As BRINOMEXStringData
    ''' <summary>
    ''' GetIsSecurityOn takes only the token and returns its answer inside a BRINOMEXStringData
    ''' object.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetIsSecurityOn?tokenid={pTokenID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetIsSecurityOn(ByVal pTokenID As String) As BRINOMEXStringData
    ''' <summary>
    ''' The EmpID and ModuleID keys are both passed as strings, so numeric ids are not checked at
    ''' the contract level.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetEmployeeSecurity?tokenid={pTokenID}&EmpID={pEmpID}&ModuleID={pModuleID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmployeeSecurity(ByVal pTokenID As String, ByVal pEmpID As String, ByVal pModuleID As String) As BRINOMEXStringData
    ''' <summary>
    ''' Only the token and an employee id are needed. The attributes come back inside a single
    ''' BRINOMEXStringData object.
    ''' </summary>
    <OperationContract()> _
    <WebGet(UriTemplate:="GetEmployeeAttributes?tokenid={pTokenID}&EmpID={pEmpID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmployeeAttributes(ByVal pTokenID As String, ByVal pEmpID As String) As BRINOMEXStringData
    ''' <summary>
    ''' Unlike GetVersion, this takes a token and returns a JSON-serialized BRINOMEXStringData
    ''' object rather than a raw stream.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetWebSuiteVersion?tokenid={pTokenID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetWebSuiteVersion(ByVal pTokenID As String) As BRINOMEXStringData
    ''' <summary>
    ''' The current version is passed as free text in the CurrentVersion key, and the reply is a
    ''' single ReturnStatus.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="CreateNewBQODatafile?tokenid={pTokenID}&CurrentVersion={pstrCurrentVersion}", ResponseFormat:=WebMessageFormat.Json)> _
    Function CreateNewBQODatafile(ByVal pTokenID As String, ByVal pstrCurrentVersion As String) As ReturnStatus

    ''' <summary>
    ''' The two Boolean flags and NumOfPaidWebUsers are converted from query text, so values such as
    ''' true or 5 are expected there. The NewEmployeeData object is the only body parameter and
    ''' comes from the JSON body.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="InsertCompanyEmployeeInf?tokenid={pTokenID}&AppVersion={pstrAppVersion}&AddUseronly={pAddUseronly}&NewUserFromWS={pNewUserFromWS}&ProdCode={pstrProdCode}&NumOfPaidWebUsers={pNumOfPaidWebUsers}", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function InsertCompanyEmployeeInf(ByVal pTokenID As String, pstrAppVersion As String,
                                     pAddUseronly As Boolean, pNewUserFromWS As Boolean,
                                     pstrProdCode As String, pNumOfPaidWebUsers As Integer, ByVal pNewEmployee As NewEmployeeData) As ReturnStatus
    ''' <summary>
    ''' getVendors must parse as a Boolean, while detailType is passed through as text. The reply is
    ''' a JSON array of EmployeeData, the same item type as GetEmployeeList.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetEmpListFromWS?tokenid={pTokenID}&detailType={pDetailType}&getVendors={pGetVendors}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmpListFromWS(ByVal pTokenID As String, ByVal pDetailType As String, pGetVendors As Boolean) As List(Of EmployeeData)
    ''' <summary>
    ''' The String result is JSON-serialized, so a caller receives a quoted JSON string, not plain
    ''' text as GetVersion returns.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetOnlineAcctLinkedToEmpInf?tokenid={pTokenID}&adID={pADID}&email={pEmail}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetOnlineAcctLinkedToEmpInf(ByVal pTokenID As String, ByVal pADID As String, ByVal pEmail As String) As String
    ''' <summary>
    ''' This is the reverse of GetOnlineAcctLinkedToEmpInf: it starts from an employee id and
    ''' answers with a ReturnStatus instead of a string.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetEmpLinkedToOnlineActInf?tokenid={pTokenID}&empID={pEmpID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmpLinkedToOnlineActInf(ByVal pTokenID As String, ByVal pEmpID As String) As ReturnStatus

    ''' <summary>
    ''' LinkEmails takes the AdID, email and empID keys together and returns a JSON-quoted string,
    ''' even though it is reached with GET.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="LinkEmails?tokenid={pTokenID}&AdID={padID}&email={pEmail}&empID={pEmpID}", ResponseFormat:=WebMessageFormat.Json)>
    Function LinkEmails(ByVal pTokenID As String, ByVal padID As String, ByVal pEmail As String, ByVal pEmpID As String) As String
    ''' <summary>
    ''' The caller's AppVersion is sent as text, and the answer comes back as a JSON string.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="checkWSVersionNum?tokenid={pTokenID}&AppVersion={pAppVersion}", ResponseFormat:=WebMessageFormat.Json)>
    Function checkWSVersionNum(ByVal pTokenID As String, ByVal pAppVersion As String) As String

    ''' <summary>
    ''' The Company object is the whole JSON body, and the token comes from the query string. The
    ''' result is a JSON string rather than a ReturnStatus.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST", UriTemplate:="UpdateCompanyInfo?tokenid={pTokenID}", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function UpdateCompanyInfo(ByVal pTokenID As String, ByVal pCompanyInfo As Company) As String
    ''' <summary>
    ''' Two tokens, two version strings and a log path all travel in the query string, so callers
    ''' must URL-encode a path that contains spaces or reserved characters.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="UpgradeBQOFile?tokenid={pTokenID}&NewTokenID={pNewTokenID}&NewVersion={pNewVersion}&CurrentVersion={pCurrentVersion}&ConversionLogPath={pConversionLogPath}", ResponseFormat:=WebMessageFormat.Json)>
    Function UpgradeBQOFile(ByVal pTokenID As String, ByVal pNewTokenID As String, ByVal pNewVersion As String, ByVal pCurrentVersion As String, ByVal pConversionLogPath As String) As ReturnStatus
    ''' <summary>
    ''' GetConversionStatus takes only the token. It can be called repeatedly to read the status as
    ''' a JSON string.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetConversionStatus?tokenid={pTokenID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetConversionStatus(ByVal pTokenID As String) As String


End Interface
Namespace BQOHostWebServices

    ''' <summary>
    ''' The XmlType attribute fixes the XML namespace that XmlSerializer uses for this type, so the
    ''' serialized element names must match what the remote service sends and expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://VelroVioOnlineHost/")>  _
    Public Class BQConnection

        Private dBUserIDField As String

        Private dBPasswordField As String

        Private connectionStringField As String

        Private dbFileField As String

        Private serverField As String

        Private messageField As String

        Private companyNameField As String

        Private accountIDField As String

        ''' <summary>
        ''' As a Boolean field, this reads False until a setter or deserialization assigns it. The
        ''' String fields start as Nothing.
        ''' </summary>
        Private hasMultipleDBField As Boolean

        Private epField As String

        Private versionField As String

        Private coreAppAPIURLField As String

        Private coreDBAPIURLField As String

        Private coreSyncAPIURLField As String

        ''' <summary>
        ''' Each property is a public read-write pass-through to its backing field with no
        ''' validation. That shape lets XmlSerializer fill and read every value.
        ''' </summary>
        Public Property DBUserID() As String
            Get
                Return Me.dBUserIDField
            End Get
            Set
                Me.dBUserIDField = value
            End Set
        End Property

        Public Property DBPassword() As String
            Get
                Return Me.dBPasswordField
            End Get
            Set
                Me.dBPasswordField = value
            End Set
        End Property

        Public Property ConnectionString() As String
            Get
                Return Me.connectionStringField
            End Get
            Set
                Me.connectionStringField = value
            End Set
        End Property

        Public Property DbFile() As String
            Get
                Return Me.dbFileField
            End Get
            Set
                Me.dbFileField = value
            End Set
        End Property

        Public Property Server() As String
            Get
                Return Me.serverField
            End Get
            Set
                Me.serverField = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property

        Public Property CompanyName() As String
            Get
                Return Me.companyNameField
            End Get
            Set
                Me.companyNameField = value
            End Set
        End Property

        Public Property AccountID() As String
            Get
                Return Me.accountIDField
            End Get
            Set
                Me.accountIDField = value
            End Set
        End Property

        Public Property HasMultipleDB() As Boolean
            Get
                Return Me.hasMultipleDBField
            End Get
            Set
                Me.hasMultipleDBField = value
            End Set
        End Property

        Public Property EP() As String
            Get
                Return Me.epField
            End Get
            Set
                Me.epField = value
            End Set
        End Property

        Public Property Version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property

        Public Property CoreAppAPIURL() As String
            Get
                Return Me.coreAppAPIURLField
            End Get
            Set
                Me.coreAppAPIURLField = value
            End Set
        End Property

        Public Property CoreDBAPIURL() As String
            Get
                Return Me.coreDBAPIURLField
            End Get
            Set
                Me.coreDBAPIURLField = value
            End Set
        End Property

        Public Property CoreSyncAPIURL() As String
            Get
                Return Me.coreSyncAPIURLField
            End Get
            Set
                Me.coreSyncAPIURLField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This is a key and name pair. getPlanListCompletedEventArgs.Result returns an array of these
    ''' objects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://VelroVioOnlineHost/")>  _
    Public Class BQOHostListObject

        Private keyField As String

        Private nameField As String

        Public Property Key() As String
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Each delegate here pairs with the CompletedEventArgs class of the same prefix, which is the
    ''' signature handlers need for completion events of asynchronous calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub CreateNewAccountCompletedEventHandler(ByVal sender As Object, ByVal e As CreateNewAccountCompletedEventArgs)

    ''' <summary>
    ''' DBConnect1 and DBConnect have separate handler and argument types, but both argument classes
    ''' deliver a BQConnection.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub DBConnect1CompletedEventHandler(ByVal sender As Object, ByVal e As DBConnect1CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub DBConnectCompletedEventHandler(ByVal sender As Object, ByVal e As DBConnectCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub GetAccountDetailIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccountDetailIDCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub GetConnectionCompletedEventHandler(ByVal sender As Object, ByVal e As GetConnectionCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub GetVersionCompletedEventHandler(ByVal sender As Object, ByVal e As GetVersionCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub SaveSyncSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As SaveSyncSettingsCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub getPlanListCompletedEventHandler(ByVal sender As Object, ByVal e As getPlanListCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>
    Public Delegate Sub sendTransactionDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As sendTransactionDetailsCompletedEventArgs)

    ''' <summary>
    ''' The results array comes from the caller of the Friend constructor, so only code in this
    ''' assembly can create these arguments and choose which element holds what.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DBConnectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Each element is stored as Object. The typed Result getter decides how the element is
        ''' cast.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Passing exception and cancelled to the base class lets the base class's Error and
            ' Cancelled state drive RaiseExceptionIfNecessary.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As BQConnection
            Get
                ' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when
                ' an error was recorded, or an InvalidOperationException when the call was
                ' cancelled, so a failed call never yields a Result.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element gives Nothing here. An element of another type throws
                ' InvalidCastException, and an empty array throws IndexOutOfRangeException.
                Return CType(Me.results(0),BQConnection)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DBConnect1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' This has the same shape as DBConnectCompletedEventArgs. The base class keeps the error,
        ''' cancel flag and user state, and this class keeps the raw results.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As BQConnection
            Get
                ' The error and cancel check must come before the array read, or a failed call
                ' with an empty results array would surface as an index error instead.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BQConnection)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetConnectionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The constructor stores the array reference as given, so later changes to that array by
        ''' the creator would show through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As BQConnection
            Get
                ' A failed or cancelled call throws here before any cast is attempted.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BQConnection)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveSyncSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' CType of a Nothing element to Boolean yields False, so a missing value reads as
                ' False rather than throwing. For example, results(0) = Nothing gives Result =
                ' False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class CreateNewAccountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The results array for this class is expected to hold two elements: the string result at
        ''' index 0 and the account id at index 1.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                ' The error check runs in each getter separately, so reading strActID alone still
                ' raises a stored error.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
        Public ReadOnly Property strActID() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' This reads index 1, so a results array with one element throws
                ' IndexOutOfRangeException here even when Result succeeds.
                Return CType(Me.results(1), String)
            End Get
        End Property


    End Class
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),
         System.Diagnostics.DebuggerStepThroughAttribute(),
         System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class getPlanListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' The result is an array of key and name pairs. A Nothing element casts to a Nothing
        ''' array, not an empty one.
        ''' </summary>
        Public ReadOnly Property Result() As BQOHostListObject()
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to BQOHostListObject() succeeds only when the stored object is that array
                ' type or Nothing. Any other type throws InvalidCastException.
                Return CType(Me.results(0),BQOHostListObject())
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class sendTransactionDetailsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                ' The error and cancel check comes first, then the single string is read from
                ' index 0.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property


    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class GetVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' These arguments carry one string. A cancelled or failed call throws from Result instead
        ''' of returning Nothing.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element converts to a Nothing String, so callers should allow for an
                ' absent version text.
                Return CType(Me.results(0), String)
            End Get
        End Property


    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class GetAccountDetailIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' This has the same structure as the other single-result classes: the base class tracks
        ''' the error and cancel state, and index 0 carries the id string.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' CType of a non-String element to String goes through the VB conversion rules, so
                ' a numeric element would come back as its text form rather than throwing.
                Return CType(Me.results(0), String)
            End Get
        End Property

    End Class
End Namespace
