Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports BQWCFAPIClass.mdlGlobal

' The library's workflow and billing members, up to the SQL they hand to the database (a closed port
' on this machine, so the library logs each statement it could not run).
Public Class ApiClassWorkFlowTests

    ''' <summary>
    ''' Each call gets a new connection object aimed at port 1 with a 1-second timeout, so opening
    ''' fails quickly and no test shares connection state.
    ''' </summary>
    Friend Shared Function Unreachable() As SqlConnection
        Return New SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=1;User ID=u;Password=p")
    End Function

    ' The SQL that pAction hands to the database: what the library's log gains meanwhile.
    Friend Shared Function SqlSent(ByVal pAction As Action) As String
        ' This is the same per-day log name the library writes: day, month and year, unpadded.
        Dim sLog As String = Path.Combine(Path.GetTempPath(), "BQWCFAPIClassLog_" & Now.Day & "_" & Now.Month & "_" & Now.Year & ".txt")
        ' The log's length is taken before the action, so only what pAction appends is returned.
        ' With no log yet, everything counts from 0.
        Dim iStart As Integer = If(File.Exists(sLog), CInt(New FileInfo(sLog).Length), 0)
        pAction()
        ' If the log still does not exist, the byte array is empty and the decode below yields "".
        Dim b() As Byte = If(File.Exists(sLog), File.ReadAllBytes(sLog), New Byte() {})
        ' The new bytes are decoded as UTF-8 from the saved offset to the end.
        Return Text.Encoding.UTF8.GetString(b, iStart, b.Length - iStart)
    End Function

    <Fact>
    Public Sub WorkFlowStepWithoutRecipientGoesToTheRecordsApprover()
        ' An empty record id gives False with no SQL at all. With an id but no recipient, the
        ' ActionBy of the record's workflow row with action 1 is asked for.
        Assert.Equal("", SqlSent(Sub() Assert.False(gf_WriteToWorkFlow("", enTables.TimeEntries, 2, "E1", "", "", "Billing and Payroll", pCN:=Unreachable()))))
        Assert.Contains("SELECT ActionBy FROM WorkFlow WHERE EntryType = @p0 AND LinkedRecordID = @p1 AND WorkFlowAction = 1;",
                        SqlSent(Sub() gf_WriteToWorkFlow(Guid.NewGuid.ToString, enTables.TimeEntries, 2, "E1", "", "", "Billing and Payroll", pCN:=Unreachable())))
    End Sub

    <Fact>
    Public Sub ProjectClassificationIsLookedUpOnlyWhenTheEntryHasNone()
        Dim sClass As String = ""
        ' A classification already given comes back unchanged and sends nothing. An empty one asks
        ' ProjectControl for the project's row of that employee.
        Assert.Equal("", SqlSent(Sub() sClass = gf_Classification_priority_Chk("Senior", "P1", "E1", Unreachable())))
        Assert.Equal("Senior", sClass)
        Assert.Contains("SELECT Classification FROM ProjectControl WHERE ProjectID = @p0 AND ControlType = 1 AND ControlID = @p1;",
                        SqlSent(Sub() gf_Classification_priority_Chk("", "P1", "E1", Unreachable())))
    End Sub

    <Fact>
    Public Sub BillingChecksAskForTheProjectsFiguresByItsRules()
        ' All three calls run in one capture. Each assertion looks for its own statement, so their
        ' order is not checked.
        Dim sSql As String = SqlSent(Sub()
                                         gp_ContractAmountSpent("P1", True, True, 0, 0, Unreachable())
                                         gp_CheckRetainer("P1", Unreachable())
                                         gf_IsProjectTaxExempted("P1", Unreachable())
                                     End Sub)
        ' The ELSE branch of the billable expense total marks up, then taxes. For example, cost 10
        ' × 2 units, 10 markup and taxes summing 5 give 20 × 1.1 × 1.05 = 23.1.
        Assert.Contains("ELSE (ELCost*ELUnits)*(1+ELMarkup/100.0)*(1+(ELTax1+ELTax2+ELTax3)/100.0) END) FROM ExpenseLog WHERE ProjectID=@p0 AND ELBillable=-1 AND ELXtra=0", sSql)
        Assert.Contains("FROM TimeEntry WHERE ProjectID=@p0 AND TEXtraWork=0 AND TEBill=-1", sSql)
        Assert.Contains("WHERE TransactionTable.ProjectID = @p0 AND Payment.PayRetainer=-1;", sSql)
        Assert.Contains("SELECT NoTax FROM Project WHERE ProjectID = @p0;", sSql)
    End Sub

    <Fact>
    Public Sub ApproverIsTheEmployeesManagerUnlessTheEmployeeIsTheSupervisor()
        ' "[[My Manager]]" for an ordinary employee reads that employee's EmpManager. For
        ' SUPERVISOR that lookup is never sent.
        Assert.Contains("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID = @p0;",
                        SqlSent(Sub() gp_GetSubmitToID("[[My Manager]]", "E1", Guid.NewGuid.ToString, enTables.TimeEntries, Unreachable())))
        Assert.DoesNotContain("EmpManager", SqlSent(Sub() gp_GetSubmitToID("[[My Manager]]", "SUPERVISOR", Guid.NewGuid.ToString, enTables.TimeEntries, Unreachable())))
    End Sub

    <Fact>
    Public Sub EachExpenseEntryLoadedIntoOneObjectIsItsOwn()
        ' As the service's save of a list: one expense object loads entry after entry by its ELID.
        Using host As New DataHost
            ' One expense object serves both entries, as in a list save. Its ProjectID must follow
            ' each load, not keep the first entry's value.
            Dim lo_Entry As New BQWCFAPIClass.BQExpenseLog.ExpenseEntry(New SqlConnection(host.ConnectString), BQWCFAPIClass.BQExpenseLog.DataBaseType.SqlClient)
            For Each ls_Project In {"P1", "P2"}
                Dim ls_ELID As String = Guid.NewGuid.ToString
                Dim lo_Rows As New DataTable
                ' Every column is added untyped, so each holds a string. The row sets only the id,
                ' project and two dates; the rest stay DBNull.
                For Each ls_Column In "ELID EmployeeID ProjectID ExpID ELCost ELUnits ELDescription ELDate ELBilled ELBillable ELChgAmt ELMemo ELMarkup ELMemoFlag ELTax1 ELTax2 ELTax3 ELTaxFlag ELFlag1 ELFlag2 ELFlag3 ELPosted Other1 Other2 Other3 Other4 Other5 Other6 DatePaid CreatedOn LastUpdated ELXtra ApprovalStatus ApprovedBy ShowMemoOnInvoice ShowMemoOnJournal WUD IsProduct IsSub Reimbursable ExpType LineNumber".Split(" "c)
                    lo_Rows.Columns.Add(ls_Column)
                Next
                Dim lo_Row = lo_Rows.Rows.Add()
                lo_Row("ELID") = ls_ELID : lo_Row("ProjectID") = ls_Project : lo_Row("ELDate") = "2024-05-02" : lo_Row("LastUpdated") = "2024-05-02"
                ' The host answers any query containing this brace-wrapped ELID with the row just
                ' built.
                host.Answer("ELID='{" & ls_ELID & "}'", lo_Rows)
                lo_Entry.ELID = ls_ELID
                Assert.True(lo_Entry.GetExpenseEntryDetails(""))
                Assert.Equal(ls_Project, lo_Entry.ProjectID)
            Next
        End Using
    End Sub

End Class
