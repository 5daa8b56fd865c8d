' These routines check whether a time entry or expense log record is tied to an AP transaction,
' fill missing account and class IDs on records of a vendor bill, copy account display order from
' account types, and provide OleDb helpers that the other methods call. Every statement is built
' as text and branches on _gs_DataProvider: a provider of "SQL" quotes GUIDs as strings, while
' other providers use the {guid {...}} literal and Jet-style UPDATE joins. Statements run on
' _cnGlobalBQAccounting unless a connection is passed. The link checks run in a fixed order: the
' vendor bill number, then the AP detail counts, then the check reference. Failures are logged
' through gp_LogExceptionHandler rather than rethrown, except in ExecuteCountScalar, whose errors
' reach the caller's Catch block.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting
    Implements IDisposable
#Region "Variables"
#End Region
    ''' <summary>
    ''' Returns True when the id reaches a vendor bill or AP transaction details whose type is not
    ''' 6, 35 or 20, and fills pBillNO or pCheckNo on the way. It returns False only for a blank id
    ''' or when both AP detail counts are zero. Any exception is logged and True is returned, so
    ''' callers treat a failed check as linked.
    ''' </summary>
    Public Function IsLinkedToPaidAP(ByVal pTEELID As String, ByRef pBillNO As String, ByRef pCheckNo As String) As Boolean
        Dim lsSql As String
        Try

            ' A blank id returns False before parsing. Guid.Parse raises for any non-GUID text,
            ' which sends it to Catch and yields True, so the id is never concatenated into SQL
            ' unless it parses; lgCheckID itself is not read later.
            If pTEELID.Trim = "" Then Return False
            Dim lgCheckID As Guid = Guid.Parse(pTEELID)
            ' Takes the highest BillNumber of vendor bills that are reachable through both
            ' TimeExpense rows with this TEID and AP details, skipping detail rows of the three
            ' excluded types.
            lsSql = "Select MAX(VB.BillNumber) AS BillNumber  FROM ((VendorBill VB INNER JOIN  TimeExpense TE " + _
                             "ON TE.VendorBillID=VB.VendorBillID) INNER JOIN APTransactionDetails AD ON "

            lsSql += " AD.VendorBillID=VB.VendorBillID) " + _
              "WHERE AD.TransactionType<>" & 6 & "  AND AD.TransactionType<>" & 35 & _
                "  AND AD.TransactionType<>" & 20 & _
              " AND TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}};")
            ' gf_ExecuteQueryScalar gives "" for no row, NULL or a failed query, and & "" also
            ' turns Nothing into "", so the test below needs only the empty string.
            lsSql = gf_ExecuteQueryScalar(lsSql, _cnGlobalBQAccounting) & ""
            If lsSql <> "" Then
                ' A bill number ends the check at once and leaves pCheckNo untouched.
                pBillNO = lsSql : Return True
            End If
            ' The If True block only scopes the locals; lConn stays Nothing, so ExecuteCountScalar
            ' falls back to the global connection.
            If True Then
                Dim lnCount As Double, lConn As OleDbConnection = Nothing
                ' Val turns an empty result into 0; a failed count raises an error and reaches the
                ' Catch block.
                lnCount = Val(ExecuteCountScalar("SELECT Count(*) " & _
                       " FROM APTransactionDetails AD INNER JOIN TimeEntry TE ON AD.APTransactionID=TE.APTransactionID" & _
                       " WHERE   TransactionType<>" & 6 & _
                       "  AND   TransactionType<>" & 35 & _
                       "  AND  TransactionType<>" & 20 & _
                       " AND   TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}"), lConn) & "")
                ' ExpenseLog is checked by ELID only when no TimeEntry-linked detail matched. For
                ' example, counts of 0 then 3 continue to the check number lookup, while 0 then 0
                ' return False.
                If lnCount = 0 Then
                    'look for exp log from time entry
                    lnCount = Val(ExecuteCountScalar("SELECT Count(*) " & _
                          " FROM APTransactionDetails AD INNER JOIN ExpenseLog TE ON AD.APTransactionID=TE.APTransactionID" & _
                          " WHERE  TransactionType<>" & 6 & _
                          "  AND  TransactionType<>" & 35 & _
                          "  AND  TransactionType<>" & 20 & _
                          " AND ELID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}"), lConn) & "")
                    If lnCount = 0 Then Return False
                End If

            End If
            ' Reads the highest Ref of AP transactions reached from a TimeEntry with this TEID or
            ' from an ExpenseLog with this ELID; the UNION ALL lets either source supply the
            ' transaction.
            lsSql = "Select MAX(Ref) FROM APTransactionTable AT INNER JOIN " + _
          "(SELECT APTransactionID FROM TimeEntry   WHERE TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}") & _
       "   UNION ALL SELECT APTransactionID FROM ExpenseLog   WHERE ELID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}") & _
            ") TE ON TE.APTransactionID=AT.APTransactionID"

            lsSql = gf_ExecuteQueryScalar(lsSql, _cnGlobalBQAccounting) & ""
            ' An empty Ref leaves pCheckNo unchanged, but the function still returns True because
            ' the counts above already found a link.
            If lsSql = "" Then
            Else
                pCheckNo = lsSql
            End If

            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return True 'to avoid not setting class id record is cached and prevent saving it
        End Try
    End Function
    
    
    ''' <summary>
    ''' Follows the same steps and results as IsLinkedToPaidAP. When no Ref is found, it also reads
    ''' the highest TransactionType of the linked AP transactions and sets fbIslinkedtoCreditCard
    ''' for types 9 or 10. The flag is only ever set to True, so the caller must initialise it.
    ''' </summary>
    Public Function IsTimeEntryExpenseLogLinkedToPaidAP(ByVal pTEELID As String, ByRef pBillNO As String, ByRef pCheckNo As String, ByRef fbIslinkedtoCreditCard As Boolean) As Boolean
        Dim lsSql As String
        Try

            If pTEELID.Trim = "" Then Return False
            Dim lgCheckID As Guid = Guid.Parse(pTEELID)
            lsSql = "Select MAX(VB.BillNumber) AS BillNumber  FROM ((VendorBill VB INNER JOIN  TimeExpense TE " + _
                             "ON TE.VendorBillID=VB.VendorBillID) INNER JOIN APTransactionDetails AD ON "

            lsSql += " AD.VendorBillID=VB.VendorBillID) " + _
              "WHERE AD.TransactionType<>" & 6 & "  AND AD.TransactionType<>" & 35 & _
                "  AND AD.TransactionType<>" & 20 & _
              " AND TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}};")
            lsSql = gf_ExecuteQueryScalar(lsSql, _cnGlobalBQAccounting) & ""
            If lsSql <> "" Then
                pBillNO = lsSql : Return True
            End If
            If True Then
                Dim lnCount As Double, lConn As OleDbConnection = Nothing
                lnCount = Val(ExecuteCountScalar("SELECT Count(*) " & _
                       " FROM APTransactionDetails AD INNER JOIN TimeEntry TE ON AD.APTransactionID=TE.APTransactionID" & _
                       " WHERE   TransactionType<>" & 6 & _
                       "  AND   TransactionType<>" & 35 & _
                       "  AND  TransactionType<>" & 20 & _
                       " AND   TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}"), lConn) & "")
                If lnCount = 0 Then
                    'look for exp log from time entry
                    lnCount = Val(ExecuteCountScalar("SELECT Count(*) " & _
                          " FROM APTransactionDetails AD INNER JOIN ExpenseLog TE ON AD.APTransactionID=TE.APTransactionID" & _
                          " WHERE  TransactionType<>" & 6 & _
                          "  AND  TransactionType<>" & 35 & _
                          "  AND  TransactionType<>" & 20 & _
                          " AND ELID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}"), lConn) & "")
                    If lnCount = 0 Then Return False
                End If

            End If
          
            lsSql = "Select MAX(Ref) FROM APTransactionTable ATT INNER JOIN " + _
          "(SELECT APTransactionID FROM TimeEntry   WHERE TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}") & _
       "   UNION ALL SELECT APTransactionID FROM ExpenseLog   WHERE ELID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}") & _
            ") TE ON TE.APTransactionID=ATT.APTransactionID"

            lsSql = gf_ExecuteQueryScalar(lsSql, _cnGlobalBQAccounting) & ""
            ' This branch runs only when no check reference exists. For example, if the highest
            ' type is "10", the flag becomes True and pCheckNo keeps the caller's value.
            If lsSql = "" Then

                lsSql = "Select MAX(TransactionType) FROM APTransactionTable ATT INNER JOIN " + _
                 "(SELECT APTransactionID FROM TimeEntry   WHERE TEID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}") & _
              "   UNION ALL SELECT APTransactionID FROM ExpenseLog   WHERE ELID=" & IIf(_gs_DataProvider.ToUpper = "SQL", "'" & pTEELID & "'", "{guid {" + pTEELID + "}}") & _
                   ") TE ON TE.APTransactionID=ATT.APTransactionID"
                lsSql = gf_ExecuteQueryScalar(lsSql, _cnGlobalBQAccounting) & ""
                ' CInt raises on non-numeric text, which reaches Catch and returns True; the
                ' AndAlso keeps an empty result away from CInt.
                If lsSql <> "" AndAlso (CInt(lsSql) = 9 OrElse CInt(lsSql) = 10) Then
                    fbIslinkedtoCreditCard = True
                End If

            Else
                pCheckNo = lsSql
            End If

            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return True 'to avoid not setting class id record is cached and prevent saving it
        End Try
    End Function

    ''' <summary>
    ''' Fills missing ExpenseAccountID, IncomeAccountID and ClassID on TimeEntry and ExpenseLog rows
    ''' of one vendor bill with twelve UPDATEs. Account IDs count as missing when NULL or '',
    ''' ClassID only when NULL. Project values are applied first, then Activity values for TimeEntry
    ''' and Expense values for ExpenseLog. Each later pass touches only what is still missing, so a
    ''' Project value wins whenever it is present.
    ''' </summary>
    Public Sub UpdateAccountClassForOrphanVB(ByVal vendorBillID As String)
        Try

            ' Populate all blank expense account and income account in Time Entry from Projects where vendor bil id = Vendor bill Id
            ' Local variable Declarations
            Dim vendorBillIDCondition As String = String.Empty
            Dim strSQL As String = String.Empty
            ' A non-GUID vendor bill id raises here, so the error is logged in Catch and no UPDATE
            ' runs.
            Dim lgCheckID As Guid = Guid.Parse(vendorBillID)

            ' Preparing Where Condition
            If _gs_DataProvider.ToUpper = "SQL" Then
                ' The condition has no table alias; each statement prefixes it with T. or EL. when
                ' appending it.
                vendorBillIDCondition = "VendorBillID = '" & vendorBillID & "'"
            Else
                vendorBillIDCondition = "VendorBillID = {guid {" & vendorBillID & "}}"
            End If

            ' Updating Time Entry table

            'Updating Expense Account ID

            If _gs_DataProvider.ToUpper = "SQL" Then
                ' SQL Server takes UPDATE alias SET ... FROM with the join, while the Jet branch
                ' puts the join in the UPDATE clause before SET; both must stay equivalent when
                ' either is edited.
                strSQL = "UPDATE T SET  T.ExpenseAccountID = P.ExpenseAccountID  "
                strSQL += " FROM   TimeEntry T  INNER JOIN Project P on P.ProjectID = T.ProjectID"
                strSQL += " WHERE "
                strSQL += " (T.ExpenseAccountID IS NULL OR T.ExpenseAccountID = '')"
                strSQL += " AND T." & vendorBillIDCondition
            Else
                strSQL = "UPDATE TimeEntry T  INNER JOIN Project P on P.ProjectID = T.ProjectID "
                strSQL += " SET  T.ExpenseAccountID = P.ExpenseAccountID "
                strSQL += " WHERE "
                strSQL += " (T.ExpenseAccountID IS NULL OR T.ExpenseAccountID = '') "
                strSQL += " AND T." & vendorBillIDCondition
            End If

            ' gf_ExecuteQuery traps its own errors and returns -1. Its result is ignored, so a
            ' failing statement does not stop the later ones.
            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty


            'Updating Income Account ID
            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE T SET  T.IncomeAccountID = P.IncomeAccountID  "
                strSQL += " FROM   TimeEntry T  INNER JOIN Project P on P.ProjectID = T.ProjectID"
                strSQL += " WHERE "
                strSQL += " (T.IncomeAccountID IS NULL OR T.IncomeAccountID = '')"
                strSQL += " AND T." & vendorBillIDCondition
            Else
                strSQL = "UPDATE TimeEntry T  INNER JOIN Project P on P.ProjectID = T.ProjectID "
                strSQL += " SET  T.IncomeAccountID = P.IncomeAccountID "
                strSQL += " WHERE "
                strSQL += " (T.IncomeAccountID IS NULL OR T.IncomeAccountID = '') "
                strSQL += " AND T." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            'Updating Class Id
            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE T SET  T.ClassID = P.ClassID  "
                strSQL += " FROM   TimeEntry T  INNER JOIN Project P on P.ProjectID = T.ProjectID"
                strSQL += " WHERE "
                strSQL += " T.ClassID IS NULL "
                strSQL += " AND T." & vendorBillIDCondition
            Else
                strSQL = "UPDATE TimeEntry T  INNER JOIN Project P on P.ProjectID = T.ProjectID "
                strSQL += " SET  T.ClassID = P.ClassID  "
                strSQL += " WHERE "
                strSQL += " T.ClassID IS NULL "
                strSQL += " AND T." & vendorBillIDCondition
            End If


            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty
            ' Populate all blank expense account and income account in Time Entry from Activity where vendor bil id = Vendor bill Id

            ' Updating Expense Account
            If _gs_DataProvider.ToUpper = "SQL" Then
                ' The Activity pass fills only the rows the Project pass left blank. For example,
                ' if a project has a NULL ExpenseAccountID, its time entries stay blank after the
                ' first pass and take the activity's value here.
                strSQL = "UPDATE T SET T.ExpenseAccountID = A.ExpenseAccountID "
                strSQL += " FROM TimeEntry T   INNER JOIN Activity A  on T.ActivityID = A.ActivityID "
                strSQL += " WHERE "
                strSQL += " (T.ExpenseAccountID IS NULL OR T.ExpenseAccountID = '') "
                strSQL += " AND T." & vendorBillIDCondition
            Else
                strSQL = "UPDATE TimeEntry T  INNER JOIN Activity A  on T.ActivityID = A.ActivityID "
                strSQL += " SET T.ExpenseAccountID = A.ExpenseAccountID "
                strSQL += " WHERE "
                strSQL += " (T.ExpenseAccountID IS NULL OR T.ExpenseAccountID = '') "
                strSQL += " AND T." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            'Updating Income Account
            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE T SET T.IncomeAccountID = A.IncomeAccountID "
                strSQL += " FROM TimeEntry T   INNER JOIN Activity A  on T.ActivityID = A.ActivityID "
                strSQL += " WHERE "
                strSQL += " (T.IncomeAccountID IS NULL OR T.IncomeAccountID = '') "
                strSQL += " AND T." & vendorBillIDCondition
            Else
                strSQL = "UPDATE TimeEntry T  INNER JOIN Activity A  on T.ActivityID = A.ActivityID "
                strSQL += " SET T.IncomeAccountID = A.IncomeAccountID "
                strSQL += " WHERE "
                strSQL += " (T.IncomeAccountID IS NULL OR T.IncomeAccountID = '') "
                strSQL += " AND T." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty


            'Updating ClassID
            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE T SET T.ClassID = A.ClassID "
                strSQL += " FROM TimeEntry T   INNER JOIN Activity A  on T.ActivityID = A.ActivityID "
                strSQL += " WHERE "
                strSQL += " T.ClassID IS NULL "
                strSQL += " AND T." & vendorBillIDCondition
            Else
                strSQL = "UPDATE TimeEntry T  INNER JOIN Activity A  on T.ActivityID = A.ActivityID "
                strSQL += " SET T.ClassID = A.ClassID "
                strSQL += " WHERE "
                strSQL += " T.ClassID IS NULL "
                strSQL += " AND T." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            ' Updating Expense Log

            ' Populate all blank expense account and income account in Expense Log from Projects

            ' Updating ExpenseAccountID
            If _gs_DataProvider.ToUpper = "SQL" Then
                ' ExpenseLog rows reach Project through EL.ProjectID and get the same blank-only
                ' rules as TimeEntry.
                strSQL = "UPDATE EL set EL.ExpenseAccountID = P.ExpenseAccountID "
                strSQL += " FROM ExpenseLog EL INNER JOIN Project P on EL.ProjectID = P.ProjectID "
                strSQL += " WHERE "
                strSQL += " (EL.ExpenseAccountID IS NULL OR EL.ExpenseAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            Else
                strSQL = "UPDATE ExpenseLog EL  INNER JOIN Project P on EL.ProjectID = P.ProjectID "
                strSQL += " SET EL.ExpenseAccountID =  P.ExpenseAccountID "
                strSQL += " WHERE "
                strSQL += " (EL.ExpenseAccountID IS NULL OR EL.ExpenseAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition

            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            ' Updating IncomeAccountID
            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE EL set EL.IncomeAccountID = P.IncomeAccountID "
                strSQL += " FROM ExpenseLog EL INNER JOIN Project P on EL.ProjectID = P.ProjectID "
                strSQL += " WHERE "
                strSQL += " (EL.IncomeAccountID IS NULL OR EL.IncomeAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            Else
                strSQL = "UPDATE ExpenseLog EL  INNER JOIN Project P on EL.ProjectID = P.ProjectID "
                strSQL += " SET EL.IncomeAccountID =  P.IncomeAccountID "
                strSQL += " WHERE "
                strSQL += " (EL.IncomeAccountID IS NULL OR EL.IncomeAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            ' Updating ClassID

            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE EL set EL.ClassID = P.ClassID "
                strSQL += " FROM ExpenseLog EL INNER JOIN Project P on EL.ProjectID = P.ProjectID "
                strSQL += " WHERE "
                strSQL += " EL.ClassID IS NULL  "
                strSQL += " AND EL." & vendorBillIDCondition
            Else
                strSQL = "UPDATE ExpenseLog EL  INNER JOIN Project P on EL.ProjectID = P.ProjectID "
                strSQL += " SET EL.ClassID =  P.ClassID "
                strSQL += " WHERE "
                strSQL += " EL.ClassID IS NULL "
                strSQL += " AND EL." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            ' Populate all blank expense account and income account in Expense Log from Expense
            ' Updating Expense Account
            If _gs_DataProvider.ToUpper = "SQL" Then
                ' As a last source, Expense rows joined by ExpID fill whatever neither pass above
                ' set.
                strSQL = "UPDATE EL SET EL.ExpenseAccountID = E.ExpenseAccountID "
                strSQL += " FROM ExpenseLog EL   INNER JOIN Expense E  on EL.ExpID = E.ExpID "
                strSQL += " WHERE "
                strSQL += " (EL.ExpenseAccountID IS NULL OR EL.ExpenseAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            Else
                strSQL = "UPDATE  ExpenseLog EL   INNER JOIN Expense E  on EL.ExpID = E.ExpID"
                strSQL += " SET EL.ExpenseAccountID = E.ExpenseAccountID "
                strSQL += " WHERE "
                strSQL += " (EL.ExpenseAccountID IS NULL OR EL.ExpenseAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            ' Updating IncomeAccountID
            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE EL SET EL.IncomeAccountID = E.IncomeAccountID "
                strSQL += " FROM ExpenseLog EL   INNER JOIN Expense E  on EL.ExpID = E.ExpID "
                strSQL += " WHERE "
                strSQL += " (EL.IncomeAccountID IS NULL OR EL.IncomeAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            Else
                strSQL = "UPDATE  ExpenseLog EL   INNER JOIN Expense E  on EL.ExpID = E.ExpID"
                strSQL += " SET EL.IncomeAccountID = E.IncomeAccountID "
                strSQL += " WHERE "
                strSQL += " (EL.IncomeAccountID IS NULL OR EL.IncomeAccountID = '') "
                strSQL += " AND EL." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty

            ' Updating ClassID

            If _gs_DataProvider.ToUpper = "SQL" Then
                strSQL = "UPDATE EL SET EL.ClassID = E.ClassID "
                strSQL += " FROM ExpenseLog EL   INNER JOIN Expense E  on EL.ExpID = E.ExpID "
                strSQL += " WHERE "
                strSQL += " (EL.ClassID IS NULL ) "
                strSQL += " AND EL." & vendorBillIDCondition
            Else
                strSQL = "UPDATE  ExpenseLog EL   INNER JOIN Expense E  on EL.ExpID = E.ExpID"
                strSQL += " SET EL.ClassID = E.ClassID "
                strSQL += " WHERE "
                strSQL += " (EL.ClassID IS NULL ) "
                strSQL += " AND EL." & vendorBillIDCondition
            End If

            gf_ExecuteQuery(strSQL)
            strSQL = String.Empty


        Catch ex As Exception
            ' Errors are logged, not rethrown, so the caller cannot tell whether any of the twelve
            ' updates ran.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies DisplayOrder from AccountTypeList onto every AccountList row with a matching
    ''' AccountTypeID. Unlike the methods above, this one tests for "JET", so any provider other
    ''' than "JET" gets the SQL Server FROM syntax.
    ''' </summary>
    Public Sub SetDisplayOrder()
        Try
            Dim strSQL As Object
            If _gs_DataProvider.ToUpper = "JET" Then
                strSQL = "UPDATE AccountList AL INNER JOIN AccountTypeList ATL ON AL.AccountTypeID=ATL.AccountTypeID SET AL.DisplayOrder=ATL.DisplayOrder;"
            Else
                strSQL = "UPDATE AL SET AL.DisplayOrder=ATL.DisplayOrder FROM  AccountList AL INNER JOIN AccountTypeList ATL ON AL.AccountTypeID=ATL.AccountTypeID;"
            End If
            gf_ExecuteQuery(strSQL)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
#Region "Transactions"
    ''' <summary>
    ''' Returns the first column of the first row as text. It returns "" for blank input, no row,
    ''' NULL or any error, and "0" in those cases when returnNumber is set. It uses pCN when one is
    ''' given, or the global connection otherwise.
    ''' </summary>
    Public Function gf_ExecuteQueryScalar(ByVal pString As String, _
       Optional ByRef pCN As OleDbConnection = Nothing, Optional returnNumber As Boolean = False) As String

        Dim retVal As String = ""
        If pString.Trim = "" Then Return retVal
        ' With On Error Resume Next, a failing ExecuteScalar leaves objTmp as Nothing, so an error
        ' looks exactly like an empty result to callers.
        On Error Resume Next
        Dim Cmd As New OleDbCommand, objTmp As Object
        With Cmd
            If pCN Is Nothing Then
                .Connection = _cnGlobalBQAccounting
            Else
                .Connection = pCN
            End If
            .CommandType = CommandType.Text
            ' The 90-second timeout is fixed here, while gf_ExecuteQuery takes it as a parameter.
            .CommandTimeout = 90
            .CommandText = pString
        End With
        objTmp = Cmd.ExecuteScalar
        If objTmp Is DBNull.Value Or objTmp Is Nothing Then
            retVal = ""
        Else
            retVal = objTmp.ToString
        End If
        ' For example, a MAX over no rows returns NULL, which becomes "" and then "0" when
        ' returnNumber is True.
        If returnNumber And retVal = "" Then retVal = "0"
        Cmd = Nothing

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text, or "" for no row or NULL. Errors are
    ''' raised to the caller.
    ''' </summary>
    Private Function ExecuteCountScalar(ByVal pString As String, ByVal pCN As OleDbConnection) As String
        ' The Using block disposes the command when it finishes or raises. If() falls back to the
        ' global connection when no connection is given.
        Using Cmd As New OleDbCommand(pString, If(pCN Is Nothing, _cnGlobalBQAccounting, pCN))
            Cmd.CommandType = CommandType.Text
            Cmd.CommandTimeout = 90
            Dim objTmp As Object = Cmd.ExecuteScalar()
            If objTmp Is Nothing OrElse objTmp Is DBNull.Value Then Return ""
            Return objTmp.ToString()
        End Using
    End Function


    ''' <summary>
    ''' This is used to run and execute sql statement.  
    ''' If a connection object is not passed the global connection will be used by default.
    ''' </summary>
    ''' <param name="pString">Valid SQL Select, Insert, Delete, UPDATE command</param>
    ''' <param name="pCn">pass a connection to be used for this execution or this parmeter will use the global connection by default.</param>
    ''' <returns>The number of rows affected.</returns>
    ''' <remarks>there is no transaction associated with command</remarks>
    Public Function gf_ExecuteQuery(ByVal pString As String, Optional ByRef pCN As OleDbConnection = Nothing, Optional cmdTimeOut As Integer = 90) As Integer

        ' -1 is the result for Nothing or blank text, and also when ExecuteNonQuery fails, because
        ' On Error Resume Next skips the assignment below.
        gf_ExecuteQuery = -1
        If pString Is Nothing OrElse pString.Trim = "" Then Exit Function
        On Error Resume Next
        Dim Cmd As New OleDbCommand
        With Cmd
            If pCN Is Nothing Then
                .Connection = _cnGlobalBQAccounting
            Else
                .Connection = pCN
            End If
            .CommandType = CommandType.Text
            .CommandTimeout = cmdTimeOut
            .CommandText = pString
        End With
        gf_ExecuteQuery = Cmd.ExecuteNonQuery
        Cmd = Nothing
    End Function

    ''' <summary>
    ''' Fills a new DataTable from pSQL on the given connection. BeginLoadData and EndLoadData
    ''' suspend notifications, index upkeep and constraints while Fill runs. On error it logs and
    ''' returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function gf_GetDataTable(ByVal pSQL As String, ByRef pConn As OleDb.OleDbConnection) As DataTable
        Dim Adapt As OleDbDataAdapter
        Try
            Dim dt As New DataTable
            Adapt = New OleDbDataAdapter(pSQL, pConn)
            dt.BeginLoadData()
            Adapt.Fill(dt)
            dt.EndLoadData()
            Return dt
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The Finally block disposes the adapter after both a successful fill and a logged
            ' error.
            Adapt.Dispose()
        End Try
        Return Nothing
    End Function
#End Region
End Class
End Namespace
