' Serves small AJAX requests for the budget pages, and each handler writes a plain-text or JSON
' reply straight to the response instead of returning a value. Most handlers share the DataTable
' kept in Session("dtTempPnL"). They read it, change rows in place and store it back, so between
' requests the table holds the working set of budget lines. ff_GetAllChildAcccounts follows that
' table's ParentAccountID links, and its quoted, comma-separated result feeds the percentage
' increase, delete and hierarchy handlers. Failures are mostly caught and reported as the text
' "Failure", or as "false" for the lock check.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Data.odbc
Imports System.Data.OleDb
Imports System.Web.Services



Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage
    
#Region "ff:: Old Pagination code"

    ''' <summary>
    ''' Writes three fields joined by Chr(254): the current ID, then the ID and the CheckNumber of
    ''' the row before it in Session("CheckNos"). An empty CheckId gives an empty current ID and the
    ''' first row. On the first row the previous row is the row itself, so paging back stops there.
    ''' With rows A, B, C and CheckId B, the reply is B, A, then A's check number. When the session
    ''' table is missing or empty, an empty string is written.
    ''' </summary>
    Private Sub GetPrevCheckNo(ByVal CheckId As String)

        Dim Id As String = String.Empty
        If Session("CheckNos") IsNot Nothing Then
            Dim dt As DataTable = Session("CheckNos")
            If dt.Rows.Count > 0 Then
                If CheckId = "" Then
                    Id = "" + Chr(254)
                    Id = Id + dt.Rows(0).Item("ID").ToString + Chr(254)
                    Id += dt.Rows(0).Item("CheckNumber").ToString
                Else
                    Dim rowindex As Integer
                    ' Quotes are doubled so that an ID containing an apostrophe still forms a
                    ' valid filter literal.
                    Dim dr As DataRow() = dt.Select("ID ='" + CheckId.Replace("'", "''") + "'")
                    rowindex = dt.Rows.IndexOf(dr(0))
                    Dim currentId As String = dt.Rows(rowindex).Item("ID").ToString

                    If rowindex <> 0 Then
                        Id = currentId + Chr(254)
                        Id = Id + dt.Rows(rowindex - 1).Item("ID").ToString + Chr(254)
                        Id += dt.Rows(rowindex - 1).Item("CheckNumber").ToString
                    Else
                        Id = currentId + Chr(254)
                        Id = Id + dt.Rows(rowindex).Item("ID").ToString + Chr(254)
                        Id += dt.Rows(rowindex).Item("CheckNumber").ToString
                    End If

                End If

            End If
        End If
        Response.Write(Id)

    End Sub
#End Region

    ''' <summary>
    ''' Saves the given page link as the GENERAL_PAGE_LINK setting, using the connection kept in
    ''' Session("cnGlobal").
    ''' </summary>
    Private Sub fp_SavePagePathKey(ByVal pagelink As String)

        Dim cnGlobal As OleDbConnection = Session("cnGlobal")
        gf_WriteSettings(cnGlobal, "GENERAL_PAGE_LINK", pagelink, False, "", False)

    End Sub

    ''' <summary>
    ''' Replies "true" only when the expense or time entry teid loads and reports
    ''' LockAtContractAmount. Any other type, a failed load or an exception replies "false".
    ''' </summary>
    Private Sub fp_CheckLockAtContractAmount(ByVal teid As String, ByVal type As String)

        Dim result As String = ""
        Try
            Dim obj As Object = Nothing
            result = "false"

            If (type = "Expense") Then
                ' obj is declared As Object, so the member calls below are late bound and resolve
                ' against whichever entry class was created.
                obj = New BQExpenseLog.ExpenseEntry(Session("cnGlobal"), DataBaseType.SQL)
                If (obj.GetExpenseEntryDetails(teid) = True) Then
                    ' Loads the entry's project row when the entry did not supply it, so
                    ' ProjectTable is filled before LockAtContractAmount is read.
                    If obj.ProjectTable Is Nothing Then
                        obj.ProjectTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Project WHERE ProjectID='" & Replace(obj.ProjectID, "'", "''") & "'", True)
                    End If


                    If (obj.LockAtContractAmount = True) Then
                        result = "true"
                    End If

                End If
            ElseIf (type = "Time") Then
                obj = New BQWS_TimeEntry.TimeEntry(HttpContext.Current.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
                If (obj.GetTimeEntryDetails(teid) = True) Then
                    If obj.ProjectTable Is Nothing Then
                        obj.ProjectTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Project WHERE ProjectID='" & Replace(obj.ProjectID, "'", "''") & "'", True)
                    End If


                    If (obj.LockAtContractAmount = True) Then
                        result = "true"
                    End If

                End If
            End If

        Catch ex As Exception

            result = "false"
        End Try

        Response.Write(result)

    End Sub

    ''' <summary>
    ''' Returns the direct children of accountID from the session table as JSON. Each row gets a
    ''' display name, currency-formatted amounts and an IsParent flag.
    ''' </summary>
    Private Sub GetChildAccountsinFB(ByVal accountID As Object)
        Try


            Dim dtTemp As DataTable = Session("dtTempPnL")

            Dim drCol As DataRow() = dtTemp.Select("ParentAccountID= '" & Replace(Convert.ToString(accountID), "'", "''") & "'")

            ' CopyToDataTable raises an exception when no rows matched, so an account without
            ' children ends in the catch and replies "Failure".
            Dim dt As DataTable = drCol.CopyToDataTable()

            dt.Columns.Add("IsParent", GetType(Boolean))
            dt.Columns.Add("AccountDisplay", GetType(String))
            dt.Columns.Add("PreviousAmountString", GetType(String))
            dt.Columns.Add("AmountString", GetType(String))
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1

                dt.Rows(i).Item("AccountDisplay") = mdlAP.GetAccountDisplayName(dt.Rows(i).Item("AccountID"), False)

                ' {0:C} formats with the current culture's currency, for example 1234.5 becomes
                ' $1,234.50 under en-US.
                dt.Rows(i).Item("PreviousAmountString") = String.Format("{0:C}", dt.Rows(i).Item("PreviousAmount"))
                dt.Rows(i).Item("AmountString") = String.Format("{0:C}", dt.Rows(i).Item("Amount"))
                ' A child is marked as a parent when any session row names it as its
                ' ParentAccountID, which tells the client that the row has its own children.
                Dim dr As DataRow() = dtTemp.Select("ParentAccountID= '" & Replace(Convert.ToString(dt.Rows(i).Item("AccountID")), "'", "''") & "'")
                If dr.Length > 0 Then
                    dt.Rows(i).Item("IsParent") = True
                Else
                    dt.Rows(i).Item("IsParent") = False
                End If

            Next
            If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then

                Context.Response.ContentType = "application/json"

                Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()

                Dim rows As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(dt)
                ' Each key/value pair of the converted dictionary is serialized and written
                ' separately, one after another, rather than as a single JSON object.
                For Each row As KeyValuePair(Of String, Object) In rows
                    Context.Response.Write(serializer.Serialize(row))
                Next

            End If
        Catch ex As Exception
            Context.Response.Write("Failure")
        End Try
    End Sub

    ''' <summary>
    ''' Converts a US-formatted number to the locale's decimal form and writes it as currency with
    ''' gs_DecimalPlacesForRates digits.
    ''' </summary>
    Private Sub GetCultureCurrencyFormat(ByVal amount As String)
        amount = FormatCurrency(mdlGProc.gf_ConvertUSNumToGlobalDecimal(amount), mdlGProc.gs_DecimalPlacesForRates)
        Response.Write(amount)
    End Sub

    ''' <summary>
    ''' Applies one grid edit to the session table, with value split on "|". In edit mode the parts
    ''' are AccountID|value|field: field MEMO sets the memo, AMOUNT sets the amount and recomputes
    ''' Difference and PercentageChange, and any other field writes the first part back to
    ''' AccountID. In new mode the parts are AccountID|Amount|Memo for a new row. A mode other than
    ''' edit or new leaves bIsInsert False and takes the edit path.
    ''' </summary>
    Private Sub StoreFieldsInSession(ByVal value As String)
        Try
            Dim amount As Double = 0.0
            Dim previousamount As Double = 0.0
            Dim difference As Double = 0.0
            Dim percentagechange As Double = 0.0
            Dim bIsInsert As Boolean
            If Context.Request.QueryString("mode") = "edit" Then bIsInsert = False
            If Context.Request.QueryString("mode") = "new" Then bIsInsert = True
            Dim dr As DataRow() = Nothing
            Dim dt As DataTable = Session("dtTempPnL")
            Dim splitstr As String() = value.Split("|")
            If bIsInsert = False Then

                dr = dt.Select("AccountID='" & Replace(splitstr(0), "'", "''") & "'")

                If dr.Length > 0 Then
                    dr(0).BeginEdit()
                    If splitstr(2) = "MEMO" Then
                        dr(0).Item("BudgetAccountMemo") = splitstr(1)
                    ElseIf splitstr(2) = "AMOUNT" Then
                        dr(0).Item("Amount") = splitstr(1)
                        amount = Convert.ToDouble(CDec(dr(0).Item("Amount")))
                        If Not IsDBNull(dr(0).Item("PreviousAmount")) Then
                            previousamount = Convert.ToDouble(CDec(dr(0).Item("PreviousAmount")))
                        Else
                            dr(0).Item("PreviousAmount") = 0
                            previousamount = 0.0
                        End If
                        ' Difference and percentage are rounded to gs_DecimalPlacesForRates
                        ' digits, with halves rounded away from zero. With previous 100 and amount
                        ' 150, the difference is 50 and the change is 50. With previous 0 the
                        ' change is fixed at 100 for a positive amount and at -100 otherwise,
                        ' which avoids dividing by zero.
                        difference = Decimal.Round(amount - previousamount, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                        If previousamount = 0.0 AndAlso amount > 0.0 Then
                            percentagechange = Decimal.Round(100, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                        ElseIf previousamount = 0.0 Then
                            percentagechange = Decimal.Round(-100, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                        Else
                            percentagechange = Decimal.Round((CDec(difference) / CDec(previousamount)) * 100, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                        End If
                        dr(0).Item("Difference") = difference
                        dr(0).Item("PercentageChange") = percentagechange
                    Else
                        dr(0).Item("AccountID") = splitstr(0)
                    End If
                    dr(0).EndEdit()
                End If

            ElseIf bIsInsert = True Then

                Dim row As DataRow = dt.NewRow()
                ' The new row takes its detail ID from Session("NewBudgetAccountDetailID"). That
                ' value is cleared after the add, so the next insert does not reuse the same ID.
                row("BudgetAccountDetailID") = Session("NewBudgetAccountDetailID")
                row("BudgetAccountID") = Session("ls_BudgetAccountID")
                row("AccountID") = splitstr(0)
                row("AccountTypeName") = gf_GetAccountTypeNameofAccount(row("AccountID"))
                row("Amount") = splitstr(1)
                row("BudgetAccountMemo") = splitstr(2)
                ' A new line has no previous amount, so the percentage below is always 100 or
                ' -100.
                row("PreviousAmount") = 0
                amount = Convert.ToDouble(CDec(row("Amount")))
                previousamount = Convert.ToDouble(CDec(row("PreviousAmount")))
                difference = Decimal.Round((amount - previousamount), mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                row("Difference") = difference
                If previousamount = 0.0 AndAlso amount > 0.0 Then
                    percentagechange = Decimal.Round(100, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                ElseIf previousamount = 0.0 Then
                    percentagechange = Decimal.Round(-100, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                Else
                    percentagechange = Decimal.Round((CDec(difference) / CDec(previousamount)) * 100, mdlGProc.gs_DecimalPlacesForRates, MidpointRounding.AwayFromZero)
                End If
                row("PercentageChange") = percentagechange
                dt.Rows.Add(row)
                Session("NewBudgetAccountDetailID") = Nothing

            End If
            ' Placeholder rows without an AccountID are dropped once another row exists.
            ' AcceptChanges then removes the deleted rows from Rows instead of keeping them marked
            ' as deleted.
            If dt.Rows.Count > 1 Then
                dr = dt.Select("AccountID IS NULL")
                Dim i As Integer
                For i = 0 To dr.Length - 1
                    dr(i).Delete()
                Next
                dt.AcceptChanges()
            End If
            Session("dtTempPnL") = dt

        Catch ex As Exception
            Context.Response.Write("Failure")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Sets every selected account and all of its descendants to PreviousAmount plus increasePerc
    ''' percent, then recomputes Difference and PercentageChange. With previous 200 and 10 percent,
    ''' Amount becomes 220, Difference 20 and the change 10.
    ''' </summary>
    Private Sub IncreaseByPerentage(ByVal accountIDs As String, ByVal increasePerc As String)
        Try

            Dim ListAccountID As String() = accountIDs.Split("|")
            Dim strChildAccountIDS As String = String.Empty
            Dim str_Query As String = ""
            Dim AmountPrevious As Double = 0.0
            Dim Amount As Double = 0.0
            Dim difference As Double = 0.0
            Dim percentagechange As Double = 0.0
            ' The percentage is converted from US number format before it is used in arithmetic.
            increasePerc = mdlGProc.gf_ConvertUSNumToGlobalDecimal(increasePerc)
            Dim AddedchildAccounts As New Dictionary(Of String, Boolean)
            Dim dr As DataRow() = Nothing
            Dim dt As DataTable = Session("dtTempPnL")
            ' The final split element is not processed. For "10|20|" the split gives 10, 20 and an
            ' empty entry, and only 10 and 20 are handled.
            For i As Integer = 0 To ListAccountID.Length - 2

                ' Child IDs are stored with their quotes, as ff_GetAllChildAcccounts returns them,
                ' so the lookup wraps the ID in quotes. An account already covered by an earlier
                ' selection's subtree is skipped, so it is not increased twice.
                If (AddedchildAccounts.ContainsKey("'" + ListAccountID(i) + "'")) Then
                    Continue For
                End If
                strChildAccountIDS = ff_GetAllChildAcccounts(ListAccountID(i))

                Dim childAccountIds As String() = strChildAccountIDS.Split(",")
                str_Query = ""
                For j As Integer = 0 To childAccountIds.Length - 1
                    AddedchildAccounts(childAccountIds(j)) = True
                    If j = childAccountIds.Length - 1 Then
                        ' The quoted IDs are joined into a filter such as AccountID = '10' OR
                        ' AccountID = '11'.
                        str_Query = str_Query & "AccountID = " & childAccountIds(j) & " "
                    Else
                        str_Query = str_Query & "AccountID = " & childAccountIds(j) & " OR "
                    End If
                Next j
                dr = dt.Select(str_Query)

                For j As Integer = 0 To dr.Length - 1
                    dr(j).BeginEdit()

                    Try

                        If Not IsDBNull(dr(j).Item("PreviousAmount")) Then
                            AmountPrevious = CDbl(dr(j).Item("PreviousAmount"))
                        Else

                            AmountPrevious = 0.0
                        End If

                        ' Rows whose previous amount is null or zero are left unchanged.
                        If AmountPrevious = 0.0 Then
                            Continue For
                        End If

                        If Not IsDBNull(dr(j).Item("Amount")) Then
                            Amount = CDbl(dr(j).Item("Amount"))
                        Else
                            Amount = 0.0
                        End If
                        Amount = AmountPrevious + increasePerc / 100 * AmountPrevious
                        difference = Decimal.Subtract(Amount, AmountPrevious)


                        If AmountPrevious = 0.0 AndAlso Amount > 0.0 Then
                            percentagechange = 100.0
                        ElseIf AmountPrevious = 0.0 Then
                            percentagechange = -100.0
                        Else
                            percentagechange = (CDec(difference) / CDec(AmountPrevious)) * 100
                        End If


                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                        dr(j).CancelEdit()
                        Continue For
                    End Try


                    dr(j).Item("Amount") = Amount
                    dr(j).Item("Difference") = difference
                    dr(j).Item("PercentageChange") = percentagechange
                    dr(j).EndEdit()
                Next

            Next


            Session("dtTempPnL") = dt
        Catch ex As Exception
            Context.Response.Write("Failure")
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Collects an account and all of its descendants from the session table, breadth first, and
    ''' returns them quoted and comma-separated. The list also serves as a queue: counter points at
    ''' the next account whose children are looked up, and the loop ends when counter passes the
    ''' last appended ID. If 10 has children 11 and 12, and 11 has child 13, the result is
    ''' '10','11','12','13'. An exception returns an empty string.
    ''' </summary>
    Public Function ff_GetAllChildAcccounts(ByVal pSelectedAccID As String) As String
        Dim strAccID As String = String.Empty
        Dim dTReader As IDataReader = Nothing
        Dim strSelectedAccID As String = pSelectedAccID.Trim
        Dim objStringBuilder As New Text.StringBuilder
        Dim counter As Integer = 1
        Dim _ArrayListAccountID As New ArrayList
        _ArrayListAccountID.Add(strSelectedAccID)
        objStringBuilder.Append("'" & Replace(strSelectedAccID, "'", "''") & "',")
        Dim dt As DataTable = Session("dtTempPnL")
        Try
            While _ArrayListAccountID.Count >= counter
                Dim dr As DataRow() = dt.Select("ParentAccountID= '" & Replace(Convert.ToString(_ArrayListAccountID.Item(counter - 1)), "'", "''") & "'")
                For j As Integer = 0 To dr.Length - 1
                    _ArrayListAccountID.Add(dr(j).Item("AccountID"))
                    objStringBuilder.Append("'" & Replace(Convert.ToString(dr(j).Item("AccountID")), "'", "''") & "',")
                Next
                counter += 1
            End While
            ' Drops the trailing comma left by the last append.
            If objStringBuilder.Length <> 0 Then
                objStringBuilder = objStringBuilder.Remove(objStringBuilder.Length - 1, 1)
            End If
            Return objStringBuilder.ToString
        Catch ex As Exception

            Return String.Empty
        Finally
            gp_CloseReader(dTReader)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the account and every descendant from the session table, using an OR filter built
    ''' from the quoted ID list.
    ''' </summary>
    Private Sub DeleteLineItemFB(ByVal accountID As String)
        Try
            Dim childaccountids As String = String.Empty
            Dim dr As DataRow() = Nothing
            Dim dt As DataTable = Session("dtTempPnL")
            childaccountids = ff_GetAllChildAcccounts(accountID)
            Dim arrAccountsID As String() = childaccountids.Split(",")
            Dim str_Query As String = ""
            For i As Integer = 0 To arrAccountsID.Length - 1

                If i = arrAccountsID.Length - 1 Then
                    str_Query = str_Query + "AccountID = " & arrAccountsID(i) & " "
                Else
                    str_Query = str_Query + "AccountID = " & arrAccountsID(i) & " OR "
                End If
            Next
            dr = dt.Select(str_Query)
            For i As Integer = 0 To dr.Length - 1


                dr(i).Delete()
            Next
            ' AcceptChanges removes the deleted rows from the table instead of leaving them marked
            ' as deleted.
            dt.AcceptChanges()
            Session("dtTempPnL") = dt
        Catch ex As Exception
            Context.Response.Write("Failure")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' In edit mode, replies "true" or "false" for whether accountID is already a row. In new mode
    ''' with no oldAccountID, it does the same check. Otherwise it renames the row holding
    ''' oldAccountID to accountID, writes nothing on success and writes "false" when that row is
    ''' missing.
    ''' </summary>
    Private Sub IsAccountExistsInGrid(ByVal accountID As String)
        Try
            Dim dr As DataRow() = Nothing
            Dim bIsInsert As Boolean

            If Context.Request.QueryString("mode") = "edit" Then bIsInsert = False
            If Context.Request.QueryString("mode") = "new" Then bIsInsert = True
            Dim dt As DataTable = Session("dtTempPnL")
            If bIsInsert = False Then
                dr = dt.Select("AccountID='" & Replace(accountID, "'", "''") & "'")
                If dr.Length > 0 Then
                    Context.Response.Write("true")
                Else
                    Context.Response.Write("false")
                End If
                ' The edit branch only reads the table, so it returns before the table is stored
                ' back.
                Exit Sub
            ElseIf bIsInsert = True Then
                Dim oldAccountID As String = Context.Request.QueryString("oldAccountID")

                If (oldAccountID = "" And Not (accountID = "")) Then

                    dr = dt.Select("AccountID='" & Replace(accountID, "'", "''") & "'")
                    If dr.Length > 0 Then
                        Context.Response.Write("true")
                    Else
                        Context.Response.Write("false")
                    End If
                Else
                    dr = dt.Select("AccountID='" & Replace(oldAccountID, "'", "''") & "'")
                    If dr.Length > 0 Then
                        dr(0).BeginEdit()
                        dr(0).Item("AccountID") = accountID
                        dr(0).EndEdit()
                    Else
                        Context.Response.Write("false")
                    End If
                End If

            End If
            Session("dtTempPnL") = dt
        Catch ex As Exception
            Context.Response.Write("Failure")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Writes the account and its descendants as plain comma-separated IDs, such as 10,11,12, with
    ''' the quotes stripped.
    ''' </summary>
    Private Sub GetAccountHierarchyFB(ByVal accountID As String)
        Try
            Dim accountids As String = String.Empty
            accountids = ff_GetAllChildAcccounts(accountID)
            accountids = accountids.Replace("'", "")
            Context.Response.Write(accountids)

        Catch ex As Exception
            Context.Response.Write("Failure")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Stores the client's time offset in minutes and finds the client's current date by
    ''' subtracting that offset from UTC. With offset 300 and UTC 03:00, local time is 22:00 on the
    ''' previous day, so that day's date is stored in the server's short date format.
    ''' </summary>
    Private Sub GetSetOffsetInSession(ByVal Offset As String)
        Session("UserLocaleTimeOffset") = Offset
        Dim dt As DateTime = DateTime.Now.ToUniversalTime()
        Dim DatetimeOffset As Double = Convert.ToDouble(Session("UserLocaleTimeOffset").ToString())
        dt = dt.AddMinutes(-1 * DatetimeOffset)
        Session("UserLocaleTodayDate") = dt.Date.ToShortDateString()

    End Sub


    
End Class
