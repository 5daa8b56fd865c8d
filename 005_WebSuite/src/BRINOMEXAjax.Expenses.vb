' Builds the lookup tables and the reply that an expense entry page asks for over AJAX. One method
' sets up a data engine from session settings and then branches on the sender. For the expense log
' sender it works out rates, taxes, accounts, currency and class, caches several tables in session
' and writes a long reply. For the simple log sender it caches employee, vendor, project and
' expense tables and writes a short reply. Replies are values joined by fs_Separator, and each
' value is known only by its position, so the client must read them in the same order they are
' written.
#Region "Imports"
Imports System.Web
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic
Imports Jayrock.Json
Imports SecurityHelper
#End Region

Partial Public Class BRINOMEXAjax : Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

#Region "Get Table Data"    
    ''' <summary>
    ''' pSenderID is upper-cased before the Select, so "ExpenseLog" and "EXPENSELOG" take the same
    ''' branch. Any other sender writes nothing to the response. pViewByIndex is used only for the
    ''' EmpVen and Projects tables in the expense log branch; every other table call passes 999.
    ''' </summary>
    Private Sub BuildExpenseTable(ByVal context As HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, ByVal pFilterOn As Boolean, ByVal pExpenseID As String, ByVal pViewByIndex As Integer)
        Dim objEng As WebSuite.AJAXEngine.GetDataTables
        ' The provider name is compared in upper case, so "jet" selects Access and any other value
        ' selects SQL. The session must hold gs_DataProvider, because ToString is called on it
        ' directly.
        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            objEng = New WebSuite.AJAXEngine.GetDataTables(context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            objEng = New WebSuite.AJAXEngine.GetDataTables(context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        objEng.CurrentEmployeeID = pEmployeeID
        objEng.CurrentProjectID = pProjectID

        objEng.CurrentUserLoggedIn = context.Session("gs_UserID")
        objEng.EmpFilter = context.Session("gs_EmpFilter")
        objEng.FiltersONOFF = pFilterOn

        ' If no record limit is stored in session, the engine falls back to 10000 rows.
        If context.Session("MaximumRecords") IsNot Nothing Then
            objEng.MaximumRecords = context.Session("MaximumRecords")
        Else
            objEng.MaximumRecords = 10000
        End If

        ' These employee and project security flags are copied from session onto the engine before
        ' any GetDataTable call, so every table built below is produced with them set.
        objEng.SkipEmployeeControl = context.Session("giEL_SkipEmployeeControl")
        objEng.ProjectControlOnEmployeeControl = context.Session("giEL_ApplyPConEC")
        objEng.GetAllEmployeeData = context.Session("giELReadAllEmpData")
        objEng.EmployeeManagerSecurity = context.Session("gi_ELAllow_RUD_EmpMNGR")
        objEng.ProjectManagerSecurity = context.Session("gi_ELAllow_RUD_ProjMgrOnly")

        Dim lo_Connection As OleDbConnection

        Select Case pSenderID.ToUpper

            Case "EXPENSELOG"

                ' This is the display expression for projects, with the ID first, then the ' |. '
                ' marker, then the name. The SIMPLEEL branch switches it for one table.
                objEng.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                lo_Connection = context.Session("cnGlobal")
                ' The project control flag is stored in session as well as on the engine. The PC
                ' parameter in each of the three query strings below reads it back from session.
                context.Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(pProjectID, lo_Connection)
                objEng.ProjectControl = context.Session("UseProjectCtrl")

                objEng.Classification = mdlTimeExpense.gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                ' The classification, EFS amount, cost rate, markup, taxes, reimbursable flag and
                ' purchase tax rate written to the response later are all read from these same
                ' engine properties.
                GetAjaxExpenseRatesAndClassification(context, pProjectID, pEmployeeID, pExpenseID, objEng.EFSAmount, objEng.CostRate, objEng.MarkUp, objEng.Tax1, objEng.Tax2, objEng.Tax3, objEng.Reimbursable, objEng.Classification, objEng.ExpPurchaseTaxRate)
                ' The income and expense account table is cached in session before the account ID
                ' lookup on the next line.
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.IncomeExpenseAccount, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)
                GetIncomeAndExpenseAccountIDs(context, "0", pExpenseID, pProjectID, objEng.IncomeAccountID, objEng.ExpenseAccountID)
                GetEmployeeVendorCurrency(context, pEmployeeID, objEng.CurrencyID, objEng.CurrentMultiplier, objEng.CurrencySymbol)
                GetClassFromProjectActivityExpense(context, pProjectID, pExpenseID, objEng.ClassID, objEng.ClassName, True)

                context.Session("ExpEmpVenTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.EmpVen, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex, True)
                context.Session("ExpEmployeeTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Employees, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)

                context.Session("ExpVendorTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Vendors, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
                context.Session("ExpProjectTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex, True)
                ' This expense table in session is the one IsExpenseIdValid checks further down.
                context.Session("ExpenseTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Expenses, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)

                ' The reply starts with the tag "ELSV". Next come three query strings that differ
                ' only in reqtextbxName (txtEmpProj, txtEmpProj2, txtExpense). Employee and
                ' project IDs are escaped with Uri.EscapeDataString, and Boolean values are
                ' concatenated as "True" or "False".
                context.Response.Write("ELSV")
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & _
                                       "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & _
                                       "&cEID=" & Uri.EscapeDataString(pEmployeeID) & _
                                       "&CRul=" & True & _
                                       "&cPID=" & Uri.EscapeDataString(pProjectID) & _
                                       "&PC=" & context.Session("UseProjectCtrl") & _
                                       "&reqtextbxName=" & "txtEmpProj" & _
                                       "&flts=" & pFilterOn & _
                                       "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & _
                                       "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & _
                                       "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & _
                                       "&cEID=" & Uri.EscapeDataString(pEmployeeID) & _
                                       "&CRul=" & True & _
                                       "&cPID=" & Uri.EscapeDataString(pProjectID) & _
                                       "&PC=" & context.Session("UseProjectCtrl") & _
                                       "&reqtextbxName=" & "txtEmpProj2" & _
                                       "&flts=" & pFilterOn & _
                                       "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & _
                                       "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & _
                                       "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & _
                                       "&cEID=" & Uri.EscapeDataString(pEmployeeID) & _
                                       "&CRul=" & True & _
                                       "&cPID=" & Uri.EscapeDataString(pProjectID) & _
                                       "&PC=" & context.Session("UseProjectCtrl") & _
                                       "&reqtextbxName=" & "txtExpense" & _
                                       "&flts=" & pFilterOn & _
                                       "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & _
                                       "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.Classification)
                context.Response.Write(fs_Separator)
                ' FormatNumber rounds to the number of decimals stored in session. For example,
                ' 12.5 with 2 decimals gives "12.50". The cost rate on the line after next uses
                ' gs_DecimalPlacesForRates instead.
                context.Response.Write(FormatNumber(objEng.EFSAmount, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), , , ))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(objEng.CostRate, gs_DecimalPlacesForRates, , , ))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(objEng.ExpPurchaseTaxRate, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), , , ))
                context.Response.Write(fs_Separator)
                ' Markup and the reimbursable flag are written as they are, with no number
                ' formatting.
                context.Response.Write(objEng.MarkUp)
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.Reimbursable)
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(objEng.Tax1, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), , , ))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(objEng.Tax2, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), , , ))
                context.Response.Write(fs_Separator)
                context.Response.Write(FormatNumber(objEng.Tax3, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), , , ))
                context.Response.Write(fs_Separator)
                ' The account IDs, currency ID, multiplier and symbol come from the engine
                ' properties passed to the lookups above.
                context.Response.Write(objEng.IncomeAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.ExpenseAccountID)
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.CurrencyID)
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.CurrentMultiplier)
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.CurrencySymbol)
                context.Response.Write(fs_Separator)
                ' This field is empty when the expense ID is valid and holds "invalid_expense"
                ' otherwise. The separator after it is always written, so the fields that follow
                ' keep their positions.
                If IsExpenseIdValid(context, pExpenseID, context.Session("ExpenseTableAJAX")) = False Then
                    context.Response.Write("invalid_expense")
                End If
                context.Response.Write(fs_Separator)

                Dim lb_INFLOWSAttached As Boolean
                lo_Connection = System.Web.HttpContext.Current.Session("cnGlobal")
                ' When the GENERAL_CMPT setting or the self-editing-only session flag is set, any
                ' other user's entries are marked read-only. For example, if user "E1" requests
                ' employee "E2", the reply gets "stop_edits". If the employee ID is empty, nothing
                ' is written.
                lb_INFLOWSAttached = gf_GetSettings(lo_Connection, "GENERAL_CMPT", "0", False, "", False)
                If lb_INFLOWSAttached = True OrElse System.Web.HttpContext.Current.Session("giEL_SelfEditingOnly") = True Then
                    If pEmployeeID <> "" AndAlso System.Web.HttpContext.Current.Session("gs_UserID") <> pEmployeeID Then
                        context.Response.Write("stop_edits")
                    End If
                End If

                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.ClassID)
                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.ClassName)

                ' An empty field is written here as a placeholder, which keeps the raw cost rate
                ' in the last position. The cost rate appears twice: formatted earlier and
                ' unformatted here.
                context.Response.Write(fs_Separator)
                context.Response.Write("")

                context.Response.Write(fs_Separator)
                context.Response.Write(objEng.CostRate)

            Case "SIMPLEEL"

                ' The project ID is stored in session and then read back for the engine. If it is
                ' Nothing, the project control check is skipped and any UseProjectCtrl value
                ' already in session is kept.
                context.Session("SEL_TempProjectID_PC") = pProjectID
                objEng.CurrentProjectID = context.Session("SEL_TempProjectID_PC")
                If context.Session("SEL_TempProjectID_PC") IsNot Nothing Then
                    lo_Connection = context.Session("cnGlobal")
                    context.Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(context.Session("SEL_TempProjectID_PC").ToString.Trim, lo_Connection)
                End If
                ' Project control is off when no flag has ever been stored in session.
                If context.Session("UseProjectCtrl") IsNot Nothing Then
                    objEng.ProjectControl = context.Session("UseProjectCtrl")
                Else
                    objEng.ProjectControl = False
                End If

                context.Session("ELSTEmployeeTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Employees, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)
                context.Session("ELSTVendorTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Vendors, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)

                ' Two project tables are built. The first sorts by name and shows the name first.
                ' The display expression is then set back to ID-first, so the second table, and
                ' any later use of the engine, shows the ID before the name.
                objEng.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("ELSTProjectNameTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "ByProjectName", 999, True)
                objEng.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("ELSTProjectTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "", 999, True)

                context.Session("ExpenseTableAJAX") = objEng.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Expenses, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)

                ' The short reply is "SIMPLEEL", a separator, and then "invalid_expense" only when
                ' the expense ID does not match. No trailing separator is written.
                context.Response.Write("SIMPLEEL")
                context.Response.Write(fs_Separator)
                If IsExpenseIdValid(context, pExpenseID, context.Session("ExpenseTableAJAX")) = False Then
                    context.Response.Write("invalid_expense")
                End If

        End Select


    End Sub

#End Region


End Class
