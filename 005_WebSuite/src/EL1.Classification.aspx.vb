' Finds the fee-schedule classification that applies to one employee and expense on a project. The
' project's FSExpID is looked up first, and only when it is non-empty is FeeScheduleDetailExp
' searched for matching rows. A row matches when both its expense and its employee match, each
' either directly or through a group.
Imports System.Data.OleDb

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    Private Function ff_CheckEFSClassification() As String

        Dim vAccProj As String = ""
        Dim vExp As String = ""
        Dim vFSExpID As String
        Dim vQuery As String
        Dim vClassification As String

        ' Indexes 0 and 2 take the employee from txtEmpProj and the project from txtEmpProj2, and
        ' index 1 swaps them. Any other index leaves both blank.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then '0=By Classification 2=By Employee/Class
            vAccProj = txtEmpProj.Text
            vExp = txtEmpProj2.Text
        ElseIf cmbViewBy.SelectedIndex = 1 Then             'By Project
            vAccProj = txtEmpProj2.Text
            vExp = txtEmpProj.Text
        End If

        ' Doubling single quotes keeps each value inside its SQL string literal.
        vFSExpID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT FSExpID FROM Project WHERE ProjectID='" & Replace(vExp, "'", "''") & "';", Session("cnGlobal"))

        'see if there is a fee schedule
        vClassification = ""
        If vFSExpID <> "" Then

            '1) look for the employee first in FeeScheduleDetailExp with the corresponding ExpenseID
            vQuery = "SELECT fsd.Classification "
            ' Joining through the group detail tables lets a fee-schedule row reach the employee
            ' either by its own EmployeeID or through an employee group.
            vQuery = vQuery & " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail " _
                & "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON " _
                & "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON " _
                & "fsd.EmployeeID = Employee_1.EmployeeID) ON " _
                & "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
            vQuery = vQuery & " WHERE ((FSExpID = '" & Replace(vFSExpID, "'", "''") & "') "
            ' Sorting by PriorityNumber ascending puts the lowest-numbered matching row first for
            ' the scalar read.
            vQuery = vQuery & " AND ((fsd.ExpID = '" & Replace(Trim(txtExpense.Text), "'", "''") & "' OR " _
                & "ExpenseGroupDetail.ExpID = '" & Replace(Trim(txtExpense.Text), "'", "''") & "') AND " _
                & "(fsd.EmployeeID = '" & Replace(Trim(vAccProj), "'", "''") & "' OR " _
                & "EmployeeGroupDetail.EmployeeID = '" & Replace(Trim(vAccProj), "'", "''") & "'))) ORDER BY PriorityNumber ASC;"

            vClassification = mdlGDataAccess.gf_ExecuteQueryScalar(vQuery, Session("cnGlobal"))

            Return vClassification
        Else
            Return "" 'if no FS is attached to the account, classification percentage by task will not be considered.
        End If
    End Function


End Class
