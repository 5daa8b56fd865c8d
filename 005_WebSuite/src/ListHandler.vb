' Answers a lookup-list request by turning query-string values and session state into a DataTable
' of list rows. ff_ParseRequest first checks that the session is still the one it was stamped
' with. It then copies the request parameters into class-level fields and records the chosen text
' box and view in the session. Next it maps the txtBx value (and for some values the ReqObj value)
' to a list key passed to ff_Build_ddTables, and sets strVal to a name for that list. Every build
' gets the same user, MaximumRecords, provider, connection, project and employee arguments, so
' only the list key changes from case to case.
Imports System.Web
Imports System.Web.SessionState

Imports System.Data
Imports System.Data.OleDb

Imports Microsoft.VisualBasic

Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Web.Util


Partial Public Class ListHandler
  Implements System.Web.IHttpHandler, IRequiresSessionState

  ''' <summary>
  ''' Returns the list rows for the current request. The parsed parameters go to class fields and to
  ''' the session, not to the return value, so code that runs after this call can read them. strVal
  ''' is set to the list's name only when a case matches and its build succeeds.
  ''' </summary>
  Private Function ff_ParseRequest(ByVal context As HttpContext) As DataTable

    ' The whole request depends on this check: the session must still hold, under "ID", the
    ' SessionID it was stamped with. The comparison is late-bound, so a session with no "ID" value
    ' compares as an empty string against the non-empty SessionID and takes the time-out path. So
    ' does a session whose stored ID belongs to another session.
    If context.Session("ID") <> context.Session.SessionID Then

      gp_DisplaySessionTimeOutMessage("")
      context.Response.Write(gs_SessionExpireMessage)
      ' Response.End stops the request here by raising a thread abort. None of the parsing or list
      ' building below runs for an expired session, and the client gets only the expiry message.
      ' This happens before the Try, so the Catch below never logs it.
      context.Response.End()
    End If

    ' Two reading styles are used below. A parameter tested with IsNot Nothing overwrites its
    ' field whenever it is present, even with an empty value. A parameter tested with
    ' IsNullOrWhiteSpace keeps the field's earlier value when it is blank. For example, ?frm= sets
    ' Reqfrm to an empty string, while ?status= leaves status as it was. An absent parameter never
    ' changes its field in either style.
    If context.Request.QueryString("frm") IsNot Nothing Then Reqfrm = context.Request.QueryString("frm")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("EmpMNGR")) Then RUD_EmpMNGR = context.Request.QueryString("EmpMNGR")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("TERUDNUrTEs")) Then TERUDNUrTEs = context.Request.QueryString("TERUDNUrTEs")


    ' cEID and cPID are passed to every list build further down. An empty value here therefore
    ' reaches ff_Build_ddTables as an empty employee or project ID rather than leaving an older
    ' one in place.
    If context.Request.QueryString("cEID") IsNot Nothing Then curr_EmpID = context.Request.QueryString("cEID")
    If context.Request.QueryString("cPID") IsNot Nothing Then curr_ProjID = context.Request.QueryString("cPID")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("status")) Then status = context.Request.QueryString("status")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("PC")) Then projectcontrol = context.Request.QueryString("PC")
    If context.Request.QueryString("cSO") IsNot Nothing Then curr_SortOrder = context.Request.QueryString("cSO")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("CRul")) Then clientRule = context.Request.QueryString("CRul")
    ' filtersON is the second argument of every build below. A blank or missing flts keeps
    ' whatever filter setting the field already held.
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("flts")) Then filtersON = context.Request.QueryString("flts")
    If context.Request.QueryString("reqtextbxName") IsNot Nothing Then reqtextbxName = context.Request.QueryString("reqtextbxName")
    If context.Request.QueryString("showInactive") IsNot Nothing Then showInactive = context.Request.QueryString("showInactive")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("CLPS")) Then ClientProjects = context.Request.QueryString("CLPS")
    If context.Request.QueryString("ClntID") IsNot Nothing Then ClntID = context.Request.QueryString("ClntID")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("SkipEmployeeControl")) Then SkipEmployeeControl = context.Request.QueryString("SkipEmployeeControl")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("MIProjStat")) Then MIProjstatus = context.Request.QueryString("MIProjStat")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("ShowSupervisor")) Then ShowSupervisor = context.Request.QueryString("ShowSupervisor")
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("PConEcSecurity")) Then PConEcSecurity = context.Request.QueryString("PConEcSecurity")
    ' Only the presence of a non-blank checkAccountDisplayType matters; its value is ignored.
    ' AccountDisplayType then comes from the DISPLAY_ACCOUNTBYNAME setting for the upper-cased
    ' session user, with "-1" handed over as the default. The call uses the session's cnGlobal
    ' connection, which must already be stored in the session.
    If Not String.IsNullOrWhiteSpace(context.Request.QueryString("checkAccountDisplayType")) Then AccountDisplayType = gf_GetSettings(DirectCast(context.Session("cnGlobal"), OleDbConnection), "DISPLAY_ACCOUNTBYNAME", "-1", True, context.Session("gs_UserID").ToUpper, False)
    ' This must follow the cPID read above, because it tests the curr_ProjID just parsed. When a
    ' project ID is given, the session's UseProjectCtrl flag is recomputed for that project on
    ' each such request.
    If Not String.IsNullOrWhiteSpace(curr_ProjID) Then context.Session("UseProjectCtrl") = gf_IsProjectControlON(curr_ProjID, DirectCast(context.Session("cnGlobal"), OleDbConnection))
    ' Defaults the flag only when nothing usable is stored. The late-bound session value is first
    ' turned into a string. Nothing gives a blank string, so the flag becomes True. A stored False
    ' gives "False", which is not blank, so False survives. Running this after the line above
    ' keeps a value just computed from being replaced by the default.
    If String.IsNullOrWhiteSpace(context.Session("UseProjectCtrl")) Then context.Session("UseProjectCtrl") = True
    If context.Request.QueryString("showConsultants") IsNot Nothing Then ShowConsultants = context.Request.QueryString("showConsultants")
    If context.Request.QueryString("showemponly") IsNot Nothing Then ShowEmployeeOnly = context.Request.QueryString("showemponly")

    ' The payment and account parameters below are only stored in fields. None of them is passed
    ' as an argument to the list builds, which of all the parsed values receive only filtersON,
    ' curr_ProjID and curr_EmpID.
    If context.Request.QueryString("FromPayVB") IsNot Nothing Then FromPayVB = context.Request.QueryString("FromPayVB")
    If context.Request.QueryString("PaymentMethod") IsNot Nothing Then PaymentMethod = context.Request.QueryString("PaymentMethod")
    If context.Request.QueryString("getBalance") IsNot Nothing Then GetBalance = context.Request.QueryString("getBalance")
    If context.Request.QueryString("bankaccount") IsNot Nothing Then BankAccount = context.Request.QueryString("bankaccount")
    If context.Request.QueryString("ExcludeUndepositedFundAccount") IsNot Nothing Then ExcludeUndepositedFundAccount = context.Request.QueryString("ExcludeUndepositedFundAccount")
    If context.Request.QueryString("ExcludeZeroAccountType") IsNot Nothing Then ExcludeZeroAccountType = context.Request.QueryString("ExcludeZeroAccountType")
    If context.Request.QueryString("ShowActiveAccounts") IsNot Nothing Then ShowActiveAccounts = context.Request.QueryString("ShowActiveAccounts")
    If context.Request.QueryString("FromSettings") IsNot Nothing Then FromSettings = context.Request.QueryString("FromSettings")
    If context.Request.QueryString("AccountTypeID") IsNot Nothing Then AccountTypeID = context.Request.QueryString("AccountTypeID")
    If context.Request.QueryString("isCreditCard") IsNot Nothing Then isCreditCard = context.Request.QueryString("isCreditCard")

    ' Created before the Try so the method has a table to return even when no case matches or a
    ' build throws.
    Dim dt_objectlist As New DataTable
    Dim ReqObj As String = String.Empty
    Dim Tbx As String = String.Empty
    ' ReqObj and Tbx default to empty strings. A request without txtBx therefore matches no case
    ' in the Select below and gets the empty table.
    If context.Request.QueryString("ReqObj") IsNot Nothing Then ReqObj = context.Request.QueryString("ReqObj")
    If context.Request.QueryString("txtBx") IsNot Nothing Then Tbx = context.Request.QueryString("txtBx")
    ' The WC parameter is stored as BankAccountId; no field is named after the parameter.
    If context.Request.QueryString("WC") IsNot Nothing Then BankAccountId = context.Request.QueryString("WC")
    If context.Request.QueryString("IsAccountsPayable") IsNot Nothing Then isAccountsPayable = context.Request.QueryString("IsAccountsPayable")
    If context.Request.QueryString("VendorID") IsNot Nothing Then pVendorID = context.Request.QueryString("VendorID")
    If context.Request.QueryString("isOtherAccounts") IsNot Nothing Then isOtherAccounts = context.Request.QueryString("isOtherAccounts")

    ' Written on every request, even when empty, so the last requested text box and view replace
    ' whatever an earlier request left in the session.
    context.Session("TxtBox") = Tbx
    context.Session("ViewBy") = ReqObj
    ' Any exception thrown while a list is built is caught and logged below. The caller then
    ' receives the empty DataTable created above.
    Try
      ' txtBx picks the list. Numeric codes and named keys share one Select Case of strings, so
      ' only the exact text listed matches: "1" selects a list, "01" selects nothing. There is no
      ' Case Else. An unknown value builds nothing, returns the empty table and leaves strVal with
      ' whatever it held before this call.
      Select Case Tbx

        Case "1"

          ' For list 1, ReqObj picks the kind of record: "0" employees, "1" projects, "2" vendors.
          ' Any other ReqObj, including an empty one, builds nothing.
          Select Case ReqObj
            Case "0"
              ' Each build passes the user ID and data provider upper-cased, the session's
              ' MaximumRecords value, the session's cnGlobal connection, the parsed project and
              ' employee IDs and False as the last argument. Only the first argument, the list
              ' key, changes from case to case.
              dt_objectlist = ff_Build_ddTables("Employee", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              ' strVal is assigned after the build. If ff_Build_ddTables throws, control jumps to
              ' the Catch and strVal keeps its previous value.
              strVal = "Employee"

            Case "1"

              dt_objectlist = ff_Build_ddTables("Project", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "Project"

            Case "2"

              dt_objectlist = ff_Build_ddTables("Vendor", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "Vendor"

          End Select

        Case "2"

          Select Case ReqObj
            ' Here ReqObj is compared as a string, unlike list 29 below. "0" and "2" both give the
            ' project list, "1" builds "EmpVen" and "3" builds "EmpVenClient". Other values,
            ' including "02", build nothing.
            Case "0", "2"

              dt_objectlist = ff_Build_ddTables("Project", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "Project"

            Case "1"

              dt_objectlist = ff_Build_ddTables("EmpVen", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "EmpVen"

            Case "3"

              dt_objectlist = ff_Build_ddTables("EmpVenClient", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "EmpVenClient"

          End Select

        ' Apart from lists 1, 2, 29 and "Reports", every case ignores ReqObj, and txtBx alone
        ' decides the list.
        Case "3"

          dt_objectlist = ff_Build_ddTables("Activity", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Activity"

        Case "4"

          dt_objectlist = ff_Build_ddTables("Expense", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Expense"

        Case "5"

          dt_objectlist = ff_Build_ddTables("Client", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Client"

        Case "6"

          ' From here the key passed to ff_Build_ddTables and the name put in strVal often differ:
          ' "EG" builds the list while strVal reads "EmployeeGroup". Code that reads strVal sees
          ' the name, not the key.
          dt_objectlist = ff_Build_ddTables("EG", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "EmployeeGroup"

        Case "7"

          dt_objectlist = ff_Build_ddTables("AG", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ActivityGroups"

        Case "8"

          dt_objectlist = ff_Build_ddTables("ExG", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ExpenseGroups"

        Case "9"

          dt_objectlist = ff_Build_ddTables("PG", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ProjectGroups"

        Case "10"

          dt_objectlist = ff_Build_ddTables("CG", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ClientGroups"

        Case "11"

          dt_objectlist = ff_Build_ddTables("INVNUM", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "InvoiceNumbers"

        Case "12"

          dt_objectlist = ff_Build_ddTables("Client Contact", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Client Contact"

        Case "13"

          dt_objectlist = ff_Build_ddTables("SFS", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "SFS"

        Case "14"

          dt_objectlist = ff_Build_ddTables("EFS", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "EFS"

        Case "15"

          dt_objectlist = ff_Build_ddTables("Budget", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Budget"

        Case "16"

          dt_objectlist = ff_Build_ddTables("Estimate", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Estimate"

        Case "17"

          dt_objectlist = ff_Build_ddTables("PARENTPROJECT", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          ' The parent-project list reports the same strVal as project lists elsewhere in this
          ' Select, so strVal alone does not tell them apart.
          strVal = "Project"

        Case "18"

          dt_objectlist = ff_Build_ddTables("WebUsers", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "WebUsers"

        Case "19"

          dt_objectlist = ff_Build_ddTables("POActExp", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "POActExp"

        Case "20"

          dt_objectlist = ff_Build_ddTables("PONumbers", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          ' strVal is set to "PuchaseOrder" exactly as spelled here, so any code comparing against
          ' strVal must use this same text.
          strVal = "PuchaseOrder"

        Case "21"

          dt_objectlist = ff_Build_ddTables("VBNumbers", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "VendorBills"

        Case "22"

          dt_objectlist = ff_Build_ddTables("Billing Schedule Project", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Billing Schedule Project"

        Case "23"

          dt_objectlist = ff_Build_ddTables("ControlActivity", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          ' ControlActivity reports "Activity", the same name as list 3, so the two are
          ' indistinguishable by strVal.
          strVal = "Activity"

        Case "24"

          dt_objectlist = ff_Build_ddTables("ControlExpenses", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          ' The control lists report plural names, "Expenses" here and "Projects" under 25. Lists
          ' 4 and 1 use the singular forms.
          strVal = "Expenses"

        Case "25"

          dt_objectlist = ff_Build_ddTables("ControlProjects", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Projects"

        Case "26"
          dt_objectlist = ff_Build_ddTables("VG", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "VendorGroup"

        Case "27"
          dt_objectlist = ff_Build_ddTables("Employee Vendor Group", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "EmployeeVendorGroup"

        Case "28"
          dt_objectlist = ff_Build_ddTables("Assigned Employee", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "AssignedEmployee"

        Case "29"
          ' The cases here are numbers while ReqObj is a string, so each test converts ReqObj to a
          ' number. "03" selects the same list as "3". A value that is not numeric, including an
          ' empty one, raises a cast error, which the Catch below logs.
          Select Case ReqObj
            ' Numbers 0 to 5 each choose one combined list. Any other number builds nothing, and
            ' the empty table is returned.
            Case 0
              dt_objectlist = ff_Build_ddTables("Employee and Groups", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "EmployeeAndGroups"
            Case 1
              dt_objectlist = ff_Build_ddTables("Client and Groups", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "ClientAndGroups"
            Case 2
              dt_objectlist = ff_Build_ddTables("Vendor and Groups", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "VendorAndGroups"
            Case 3
              dt_objectlist = ff_Build_ddTables("Project and Groups", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "ProjectAndGroups"
            Case 4
              dt_objectlist = ff_Build_ddTables("Activity and Groups", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "ActivityAndGroups"
            Case 5
              dt_objectlist = ff_Build_ddTables("Expense and Groups", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
              strVal = "ExpenseAndGroups"
          End Select

        Case "30"
          If String.Concat(context.Request.Params("pReferenceField"), "") <> "" Then
          End If

          dt_objectlist = ff_Build_ddTables("REFNUM", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ReferenceNumbers"
        Case "31"

          dt_objectlist = ff_Build_ddTables("Classifications", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Classifications"

        Case "32"

          dt_objectlist = ff_Build_ddTables("TimeEntryEmployeeVendor", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "TimeEntryEmployeeVendor"

        Case "33"

          dt_objectlist = ff_Build_ddTables("TimeEntryActivity", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "TimeEntryActivity"

        Case "34"

          dt_objectlist = ff_Build_ddTables("SecurityProfiles", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "SecurityProfiles"

        '-----------------------------------------
        'Start lists for Reports Admin pages
        '-----------------------------------------
        Case "Reports"

          ' Under "Reports", the list key is ReqObj itself, so the caller names the list directly
          ' and strVal echoes that name. An empty ReqObj is passed through as an empty key, and
          ' the result depends on what ff_Build_ddTables does with it.
          dt_objectlist = ff_Build_ddTables(ReqObj, filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = ReqObj

        ' Most named keys from here on are passed unchanged as the list key and reused as strVal,
        ' so the txtBx value, the key and strVal are the same text.
        Case "TEELIncomeExpenseAccountID"

          dt_objectlist = ff_Build_ddTables("TEELIncomeExpenseAccountID", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "TEELIncomeExpenseAccountID"

        Case "DepositAccountAP"

          dt_objectlist = ff_Build_ddTables("DepositAccountAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "DepositAccountAP"

        Case "BankAccountAP"

          dt_objectlist = ff_Build_ddTables("BankAccountAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "BankAccountAP"

        Case "PayeeOrderAP"

          dt_objectlist = ff_Build_ddTables("PayeeOrderAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "PayeeOrderAP"

        Case "PreviousChecksAP"

          dt_objectlist = ff_Build_ddTables("PreviousChecksAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "PreviousChecksAP"

        Case "WriteCheckBankAccountAP"

          dt_objectlist = ff_Build_ddTables("WriteCheckBankAccountAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "WriteCheckBankAccountAP"

        Case "DepositorsAP"

          dt_objectlist = ff_Build_ddTables("DepositorsAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "DepositorsAP"

        Case "ReconciliationAccountsAP"

          dt_objectlist = ff_Build_ddTables("ReconciliationAccountsAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ReconciliationAccountsAP"
        '-----------------------------------------
        'End lists for Reports Admin pages
        '-----------------------------------------


        'Start list for project expenses
        Case "35"

          dt_objectlist = ff_Build_ddTables("PROJECTINVOICES", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "PROJECTINVOICES"

        'End list for project expenses
        '-----------------------------------------
        Case "40"

          ' There is no case for codes 36 to 39. Those values fall through to the empty table like
          ' any other unmatched code.
          dt_objectlist = ff_Build_ddTables("AccountList", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "AccountList"

        Case "TEELClass"
          dt_objectlist = ff_Build_ddTables("TEELClass", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "TEELClass"

        Case "Items"
          dt_objectlist = ff_Build_ddTables("Items", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "Items"

        Case "PONumbersWithID"
          dt_objectlist = ff_Build_ddTables("PONumbersWithID", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "PONumbersWithID"

        Case "BillNoAP"
          dt_objectlist = ff_Build_ddTables("BillNoAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "BillNoAP"

        Case "APTEItems"
          dt_objectlist = ff_Build_ddTables("APTEItems", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "APTEItems"

        Case "GETPROJECTSWITHALLOCATION"

          ' The txtBx value must arrive all upper case, as "GETPROJECTSWITHALLOCATION", while the
          ' key handed on and the strVal set are the mixed-case "GetProjectsWithAllocation".
          dt_objectlist = ff_Build_ddTables("GetProjectsWithAllocation", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "GetProjectsWithAllocation"

        Case "BankAccountTransferFunds"

          dt_objectlist = ff_Build_ddTables("BankAccountTransferFunds", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "BankAccountTransferFunds"

        Case "BankAccountEnterCredits"

          dt_objectlist = ff_Build_ddTables("BankAccountEnterCredits", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "BankAccountEnterCredits"

        Case "ProjectsEnterCredits"

          dt_objectlist = ff_Build_ddTables("ProjectsEnterCredits", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "ProjectsEnterCredits"

        Case "PreviousCCAP"

          dt_objectlist = ff_Build_ddTables("PreviousCCAP", filtersON, UCase(context.Session("gs_UserID")), context.Session("MaximumRecords"), UCase(context.Session("gs_DataProvider")), DirectCast(context.Session("cnGlobal"), OleDbConnection), curr_ProjID, curr_EmpID, False)
          strVal = "PreviousCCAP"

      End Select

    Catch ex As Exception
      ' The exception is logged and not rethrown. A failed build never completes its assignment,
      ' so dt_objectlist still holds the empty table created before the Try.
      gp_LogExceptionHandler(ex, False)
    End Try


    ' The result is never Nothing. The same kind of empty table comes back whether the list has no
    ' rows, nothing matched, or the build failed (logged), so callers cannot tell these apart from
    ' the table alone.
    Return dt_objectlist

  End Function


End Class
