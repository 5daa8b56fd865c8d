Imports System.Data.OleDb
Imports WebSuite.BQENUMS

''' <summary>mdlGProc's members that hand on to 002's library (BQWCFAPIClass), in the forms the pages call.</summary>
Partial Public Module mdlGProc

    ''' <summary>Plain text of an RTF memo (002's clsGlobalProc.CRTF2Text); other text comes back as it is.</summary>
    Public Function CRTF2Text(ByVal sRTF As String) As String
        Return BQWCFAPIClass.clsGlobalProc.CRTF2Text(sRTF)
    End Function

    ''' <summary>A message setting as plain text for its text box: CRTF2Text.</summary>
    Public Function gf_RemoveRTFFormatting(ByVal pText As String) As String
        Return CRTF2Text(pText)
    End Function

    ''' <summary>002 mdlGlobal's gp_ContractAmountSpent on the session's database: pSpent the project's total, pExpenseSpent the expenses' share.</summary>
    Public Sub gp_ContractAmountSpent(ByVal pProjectID As String, ByVal pEvaluateBillableOnly As Boolean, ByVal pExpPartOfContract As Boolean,
                                      ByRef pSpent As Double, ByRef pExpenseSpent As Double)
        BQWCFAPIClass.mdlGlobal.gp_ContractAmountSpent(pProjectID, pEvaluateBillableOnly, pExpPartOfContract, pSpent, pExpenseSpent,
                                                       gf_SqlNative(HttpContext.Current.Session("cnGlobal")))
    End Sub

    ''' <summary>
    ''' The expense log's contract rule (ExpenseEntry.LockAtContractAmount) for an entry of pCurrentAmount that stood at
    ''' pOriginalAmount: True when it is held back, with pMsg and Session("PreventEL") (the project takes no entries) or
    ''' Session("ELStopAtLimit") and Session("IsContractAmtOver") (it passes the contract amount and the project stops there).
    ''' Past the contract without a stop, an expense outside the contract is billed (pBillFlag -1).
    ''' </summary>
    Public Function gf_CheckLockContractAmount(ByVal pSession As SessionState.HttpSessionState, ByVal pProjectID As String, ByVal pConn As OleDbConnection,
                                               ByVal pCurrentAmount As Double, ByVal pOriginalAmount As Object, ByRef pBillFlag As Integer,
                                               ByRef pMsg As String, ByVal pFSExpID As String) As Boolean
        Dim dt As DataTable = lf_Rows("SELECT * FROM Project WHERE ProjectID = ?;", pProjectID)
        If dt.Rows.Count = 0 Then Return False
        Dim r As DataRow = dt.Rows(0)
        If Val(r("PreventEL") & "") <> 0 Then
            pMsg = "You cannot record entries, because Prevent EL rule is set ON for the selected project."
            pSession("PreventEL") = True
            Return True
        End If
        If Val(r("ProjectConAmt") & "") = 0 Then Return False
        Dim dSpent, dExpenseSpent As Double
        gp_ContractAmountSpent(pProjectID, CBool(gf_GetSettings(pConn, "FRMTIMECARD_B_HOURS_ONLY", "0")), CBool(r("ExpPartofContract")), dSpent, dExpenseSpent)
        If Val(r("ProjectConAmt") & "") >= dSpent + pCurrentAmount - Val(pOriginalAmount & "") Then Return False
        If Val(r("StopatLimit") & "") <> 0 Then
            pMsg = "Settings for this project prevent entries when over-budget."
            pSession("ELStopAtLimit") = True
            pSession("IsContractAmtOver") = True
            Return True
        End If
        If Val(r("SkipELEVal") & "") = 0 AndAlso Val(r("ExpPartofContract") & "") = 0 Then pBillFlag = -1
        Return False
    End Function

    ''' <summary>
    ''' Makes pTimeEntry for an entry the program writes itself (a ToDo, an approved PTO request) with its employee,
    ''' project and activity rows, and pTEID when it updates one. "" when it may be saved, else the reason:
    ''' an unknown employee, project or activity, hours or a date that are none, or no memo where the project needs one.
    ''' </summary>
    Public Function gf_CheckTimeEntryRules(ByRef pTimeEntry As BQWS_TimeEntry.TimeEntry, ByVal pTEDate As String, ByVal pEmployeeID As String,
                                           ByVal pActivityID As String, ByVal paHours As String, ByVal pProjectID As String,
                                           ByVal pDescription As String, ByVal pMemo As String, ByVal pTEID As String) As String
        pTimeEntry = New BQWS_TimeEntry.TimeEntry(HttpContext.Current.Session("cnGlobal"),
                                                  If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", BQWS_DataBaseType.MSAccess, BQWS_DataBaseType.SQL))
        pTimeEntry.EmployeeTable = lf_Rows("SELECT * FROM Employee WHERE EmployeeID = ?;", pEmployeeID)
        pTimeEntry.ProjectTable = lf_Rows("SELECT * FROM Project WHERE ProjectID = ?;", pProjectID)
        pTimeEntry.ActivityTable = lf_Rows("SELECT * FROM Activity WHERE ActivityID = ?;", pActivityID)
        If pTEID <> "" Then pTimeEntry.TEID = pTEID
        If pTimeEntry.EmployeeTable.Rows.Count = 0 Then Return "Unknown " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID: " & pEmployeeID
        If pTimeEntry.ProjectTable.Rows.Count = 0 Then Return "Unknown " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID: " & pProjectID
        If pTimeEntry.ActivityTable.Rows.Count = 0 Then Return "Unknown activity ID: " & pActivityID
        If Not IsNumeric(paHours) Then Return "Hours must be a number."
        If pTEDate <> "" AndAlso Not IsDate(pTEDate) Then Return "Invalid date: " & pTEDate
        If Val(pTimeEntry.ProjectTable.Rows(0)("TEMemoRequired") & "") <> 0 AndAlso pMemo.Trim = "" Then Return "Memo is a required field."
        Return ""
    End Function

    Private Function lf_Rows(ByVal pSQL As String, ByVal pID As String) As DataTable
        Dim dt As New DataTable
        Using da As New OleDbDataAdapter(lf_Command(HttpContext.Current.Session("cnGlobal"), pSQL, pID.Trim))
            da.Fill(dt)
        End Using
        Return dt
    End Function

End Module
