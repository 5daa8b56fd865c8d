Imports System.Data.SqlClient
Imports Xunit
Imports BQWCFAPIClass.mdlGlobal

' The library's workflow and billing members: their rules that need no database, and what they
' hand back when the database can't be reached (a closed port on this machine).
Public Class ApiClassWorkFlowTests

    Private Shared Function Unreachable() As SqlConnection
        Return New SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=1;User ID=u;Password=p")
    End Function

    <Fact>
    Public Sub WorkFlowStepIsRefusedWithoutRecordOrDatabase()
        Assert.False(gf_WriteToWorkFlow("", enTables.TimeEntries, 2, "E1", "E1", "", "Billing and Payroll", Nothing, Nothing, "", -1, Nothing, Unreachable()))
        Assert.False(gf_WriteToWorkFlow(Guid.NewGuid.ToString, enTables.ExpenseLog, 2, "E1", "E1", "", "Billing and Payroll", Nothing, Nothing, "", -1,
                                        {"1/2/2017", "E1", "P1", "X1", "1"}, Unreachable()))
    End Sub

    <Fact>
    Public Sub ClassificationGivenByTheFeeScheduleWins()
        Assert.Equal("Senior", gf_Classification_priority_Chk("Senior", "P1", "E1", Unreachable()))
        Assert.Equal("", gf_Classification_priority_Chk("", "P1", "E1", Unreachable()))
    End Sub

    <Fact>
    Public Sub BillingChecksGiveNothingSpentWhenTheDatabaseFails()
        Dim spent As Double = 5, expenses As Double = 5
        gp_ContractAmountSpent("P1", False, True, spent, expenses, Unreachable())
        Assert.Equal(0.0, spent)
        Assert.Equal(0.0, expenses)
        Assert.Equal(0.0, gp_CheckRetainer("P1", Unreachable()))
        Assert.False(gf_IsProjectTaxExempted("P1", Unreachable()))
        Assert.Equal("", gp_GetSubmitToID("[[My Manager]]", "E1", Guid.NewGuid.ToString, enTables.TimeEntries, Unreachable()))
    End Sub

End Class
