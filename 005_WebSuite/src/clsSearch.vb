
''' <summary>
''' The quick search of the list screens: the text the user types is looked for in the key and name
''' columns of the screen's table.
''' </summary>
Public Class clsSearch

    ''' <summary>
    ''' Picks the table, columns and filter a WSSearch uses; Employee and Vendor, TimeEntry and
    ''' Reviewer, and Project and ProjectCenter each share one table.
    ''' </summary>
    Public Enum enModule
        Activity
        Client
        Employee
        Expense
        ExpenseLog
        InvoiceReview
        Payment
        Project
        ProjectCenter
        PTORequests
        Reviewer
        TimeEntry
        Vendor
        VendorBill
    End Enum

    Public Class WSSearch
        Private ReadOnly _Table As String
        Private ReadOnly _Columns() As String
        ''' <summary>
        ''' Stays empty for every module except Employee and Vendor, which get a row filter on
        ''' IsSub.
        ''' </summary>
        Private ReadOnly _Filter As String = ""

        Public Sub New(ByVal pModule As enModule)
            Select Case pModule
                Case enModule.Activity
                    _Table = "Activity" : _Columns = {"ActivityID", "ActivityDescription"}
                Case enModule.Client
                    _Table = "Client" : _Columns = {"ClientID", "ClientCompany", "ClientFName", "ClientLName"}
                Case enModule.Employee, enModule.Vendor
                    _Table = "Employee" : _Columns = {"EmployeeID", "EmpLName", "EmpFName"}
                    ' Both read the Employee table: Vendor keeps the rows with IsSub = -1, and
                    ' Employee keeps all the others.
                    _Filter = If(pModule = enModule.Vendor, "Employee.IsSub = -1", "Employee.IsSub <> -1")
                Case enModule.Expense
                    _Table = "Expense" : _Columns = {"ExpID", "ExpDescription"}
                Case enModule.ExpenseLog
                    _Table = "ExpenseLog" : _Columns = {"EmployeeID", "ProjectID", "ExpID", "ELDescription"}
                Case enModule.TimeEntry, enModule.Reviewer
                    _Table = "TimeEntry" : _Columns = {"EmployeeID", "ProjectID", "ActivityID", "TEDescription"}
                Case enModule.InvoiceReview
                    _Table = "TransactionTable" : _Columns = {"TransactionInvNum", "ClientID", "ProjectID"}
                Case enModule.Payment
                    _Table = "Payment" : _Columns = {"ClientID", "PayRef", "PayMemo"}
                Case enModule.Project, enModule.ProjectCenter
                    _Table = "Project" : _Columns = {"ProjectID", "ProjectName", "ClientID"}
                Case enModule.PTORequests
                    _Table = "PTORequests" : _Columns = {"EmployeeID"}
                Case enModule.VendorBill
                    _Table = "VendorBill" : _Columns = {"BillNumber", "VendorID", "BillRef"}
            End Select
        End Sub

        ''' <summary>"(Table.Col1 LIKE '%text%' OR ...)", quotes in the text doubled.</summary>
        Public Function GetWhereClause(ByVal pSearchString As String, Optional ByVal pAnywhere As Boolean = True) As String
            ' Quotes are doubled so the text stays inside the SQL literal, and [ becomes [[] so
            ' LIKE matches a bracket literally instead of starting a character set.
            Dim sText As String = (pSearchString & "").Trim.Replace("'", "''").Replace("[", "[[]")
            Dim sb As New StringBuilder("(")
            For Each c As String In _Columns
                ' The builder starts out holding "(", which has length 1, so OR goes only before
                ' the second and later columns; for Activity and "ab" this gives
                ' "(Activity.ActivityID LIKE '%ab%' OR Activity.ActivityDescription LIKE '%ab%')",
                ' and pAnywhere False drops the leading % for a prefix match.
                If sb.Length > 1 Then sb.Append(" OR ")
                sb.Append(_Table & "." & c & " LIKE '" & If(pAnywhere, "%", "") & sText & "%'")
            Next
            Return sb.Append(")").ToString()
        End Function

        ''' <summary>
        ''' pSQL with the search added: after AND when the statement has its own WHERE (outside
        ''' brackets), else as a new WHERE.
        ''' </summary>
        Public Function AddWhereClause(ByVal pSQL As String, ByVal pSearchString As String, Optional ByVal pAnywhere As Boolean = True) As String
            ' Bracket depth is tracked so a WHERE inside a subquery is ignored, and the check on
            ' the character before it stops a longer word that contains WHERE from counting.
            Dim iDepth As Integer = 0, bWhere As Boolean = False
            Dim sUpper As String = pSQL.ToUpper
            For i As Integer = 0 To sUpper.Length - 1
                If sUpper(i) = "("c Then iDepth += 1
                If sUpper(i) = ")"c Then iDepth -= 1
                If iDepth = 0 AndAlso String.CompareOrdinal(sUpper, i, "WHERE", 0, 5) = 0 AndAlso (i = 0 OrElse Char.IsWhiteSpace(sUpper(i - 1)) OrElse sUpper(i - 1) = ")"c) Then bWhere = True
            Next
            ' The trailing space lets a caller append ORDER BY straight on, as GetFullSearchSQL
            ' does.
            Return pSQL.TrimEnd() & If(bWhere, " AND ", " WHERE ") & GetWhereClause(pSearchString, pAnywhere) & " "
        End Function

        ''' <summary>The rows of the module's table that match the text, for the search box's suggestions.</summary>
        Public Function GetFullSearchSQL(ByVal pSearchString As String, Optional ByVal pAnywhere As Boolean = True) As String
            ' For Vendor and "sm", the filter already supplies a WHERE, so the search joins with
            ' AND: "... FROM Employee WHERE Employee.IsSub = -1 AND (...) ORDER BY
            ' Employee.EmployeeID;". Rows sort by the first column.
            Return AddWhereClause("SELECT " & String.Join(", ", Array.ConvertAll(_Columns, Function(c) _Table & "." & c)) & " FROM " & _Table &
                                  If(_Filter = "", "", " WHERE " & _Filter), pSearchString, pAnywhere) & "ORDER BY " & _Table & "." & _Columns(0) & ";"
        End Function
    End Class

End Class
