' Writes, updates, voids and deletes check-style AP transactions, partly by building SQL text for
' the session connection and partly by handing work to APTransaction and APTransactionDetails
' objects. The class fields APTransactionID, CheckID, CheckNumber, CheckDate and Amount carry
' state between the methods, so callers must set them before calling the methods that read them.
' Each SQL string built here checks the session "gs_DataProvider" value. When it is "JET", the SQL
' uses Access literals such as {guid {...}} and #date#; any other value gets quoted GUIDs and
' dates. Voiding archives the detail rows and then zeroes the amounts. Deletion removes discounts,
' links, details, the transaction and the check row in a fixed order.
Imports System.Web
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Globalization
Imports Microsoft.Exchange.WebServices.Data

Partial Public Module mdlAP

    Partial Public Class APWriteChecks
#Region "Variables - APWriteChecks"

#End Region
#Region "Methods - APWriteChecks"
        ''' <summary>
        ''' Running the value through the Guid constructor means malformed input throws before it
        ''' can reach any SQL text. The result is the hyphenated lowercase form without braces, so
        ''' callers add the braces themselves.
        ''' </summary>
        Private Shared Function FormatGuid(value As String) As String
            Return New Guid(value).ToString()
        End Function

        ''' <summary>
        ''' Parses with invariant culture and Float style, so "250.50" gives "250.50" and "1.5e2"
        ''' gives "150". A thousands separator such as "1,250.00" throws. The decimal point in the
        ''' output is always "." whatever the server culture.
        ''' </summary>
        Private Shared Function FormatAmount(value As String) As String
            Return Decimal.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Fills a TimeEntry from the arguments and from Employee, Project and Activity lookups,
        ''' then hands it to clsAPTransactionDetail.InsertAPItemIntoTimeEntry. That field and
        ''' APTransactionID must already be set by the other methods here. Any failure is logged and
        ''' swallowed, so the caller is not told.
        ''' </summary>
        Public Sub InsertTimeEntryForItem(EmployeeID As String, ProjectID As String, ActivityID As String, TEHours As String, TEDescription As String, TEDate As String,
                                          TEBill As Int16, TEBillRate As String, isSub As Int16, ExpenseAccountID As String, ClassID As String)
            Try
                Dim DataProviderType As DataBaseType
                ' Any provider value other than "JET", including an empty one, is treated as SQL
                ' Server.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    DataProviderType = DataBaseType.MSAccess
                Else
                    DataProviderType = DataBaseType.SQL
                End If
                Dim clsTimeEntry As New BQWS_TimeEntry.TimeEntry(HttpContext.Current.Session("cnGlobal"), DataProviderType)
                'Updating all the TE necessary Fields
                With clsTimeEntry
                    .EmployeeID = EmployeeID
                    ' Doubling single quotes keeps the ID inside the SQL string literal.
                    .EmployeeTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select * FROM Employee WHERE EmployeeID='" & Replace(EmployeeID, "'", "''") & "'")
                    .ProjectID = ProjectID
                    .ActivityID = ActivityID
                    .TEHours = TEHours
                    .Description = TEDescription
                    .TEDate = TEDate
                    .Billable = TEBill
                    .BillRate = TEBillRate
                    .BillStatus = "N"
                    ' The cost rate is taken from the bill rate just assigned, so both carry
                    ' TEBillRate.
                    .CostRate = .BillRate
                    .ExtraWork = 0
                    .ProjectTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select * FROM Project WHERE ProjectID='" & Replace(ProjectID, "'", "''") & "'")
                    .IsOverTime = False
                    .Memo = ""
                    .ActivityTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select * FROM Activity WHERE ActivityID='" & Replace(ActivityID, "'", "''") & "'")
                    ' If ActivityID matches no row, Rows(0) throws, the catch below logs it, and
                    ' no time entry is inserted.
                    .Tax1 = .ActivityTable.Rows(0)("Tax1_Rate")
                    .Tax2 = .ActivityTable.Rows(0)("Tax2_Rate")
                    .Tax3 = .ActivityTable.Rows(0)("Tax3_Rate")
                    .aHours = .TEHours
                    .IsSub = isSub
                    ' If either setting is true, the entry goes in already approved (status 2,
                    ' IsApproved -1). Otherwise it goes in pending (status 0, IsApproved 0). Each
                    ' setting defaults to "0", which CBool reads as False.
                    If CBool(gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMEMP_AUTO_APPROVE_TE_EMP", "0")) Or CBool(gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_AUTOPOST", "0")) Then
                        .ApprovalStatus = 2
                        .IsApproved = -1
                    Else
                        .ApprovalStatus = 0
                        .IsApproved = 0
                    End If
                    .Other1 = .ActivityTable.Rows(0)("Other1").ToString
                    .Other2 = .ActivityTable.Rows(0)("Other2").ToString
                    .Other3 = .ActivityTable.Rows(0)("Other3").ToString
                    .Other4 = .ActivityTable.Rows(0)("Other4").ToString
                    .Other5 = .ActivityTable.Rows(0)("Other5").ToString
                    .Other6 = .ActivityTable.Rows(0)("Other6").ToString
                    .TEExpenseAccountID = ExpenseAccountID
                    .ClassID = ClassID
                    .ApprovedBy = ""
                    ' CreatedOn is stored in UTC, not server local time.
                    .CreatedOn = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    ' Comes from the class field, not an argument, so the transaction ID must be
                    ' set before this call.
                    .APTransactionID = APTransactionID
                    .RedoHours = False
                    .EvaluateApplyToBHoursOnly = True
                    'Insert TE and Update Account
                    clsAPTransactionDetail.InsertAPItemIntoTimeEntry(clsTimeEntry)
                End With
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Replaces clsAPTransactionDetail with a new object built from the current CheckDate and
        ''' CheckNumber fields plus the arguments. It then updates the one detail row named by
        ''' apTransactionDetailID. InsertTimeEntryForItem later uses this replaced object.
        ''' </summary>
        Public Sub UpdateAccountIntoAPTransactionDetails(apTransactionDetailID As String, payeeType As String, payeeId As String, isCleared As Int16, debitAccountID As String, creditAccountID As String, transMemo As String, creditdebitAmount As String, classID As String, HasTe As Int16, Optional IsCredit As Boolean = False, Optional pTransactionType As Integer = 0)
            'Reusing the subroutine in APTransactionDetails
            clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, pTransactionType, CheckNumber, payeeType, payeeId, isCleared, debitAccountID, creditAccountID, transMemo, creditdebitAmount, classID, HasTe)
            clsAPTransactionDetail.UpdateAPTransactionDetails(apTransactionDetailID)
        End Sub

        ''' <summary>
        ''' Only sets APTransactionID and builds clsAPTransaction from the CheckNumber, CheckID,
        ''' CheckDate and Amount fields; no update is called here. Those fields must already hold
        ''' the check's values.
        ''' </summary>
        Public Sub APTransactionFieldsForWriteCheck(apTransaction_ID As String, bankAccountID As String, isVoid As Boolean, payeeId As String, payeeType As String, mainMemo As String, Optional pTransactionType As TransactionType = TransactionType.Check)
            'Setting Transaction ID and Reusing the subroutine in APTransaction
            APTransactionID = apTransaction_ID
            clsAPTransaction = New APTransaction(APTransactionID, pTransactionType, CheckNumber, payeeId, payeeType, CheckID, CheckDate, mainMemo, Amount, bankAccountID, isVoid)
        End Sub

        Public Sub UpdateCheckDetailsIntoAPTransactionDetails(TransactionID As String, payeeType As String, payeeId As String, isCleared As Int16, debitAccountID As String, creditAccountID As String, transMemo As String, creditdebitAmount As String, classID As String, HasTe As Int16, Optional IsCredit As Boolean = False)
            'Reusing the subroutine in APTransactionDetails
            APTransactionID = TransactionID
            ' Unlike UpdateAccountIntoAPTransactionDetails, this passes Nothing as the transaction
            ' type.
            clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, Nothing, CheckNumber, payeeType, payeeId, isCleared, debitAccountID, creditAccountID, transMemo, creditdebitAmount, classID, HasTe)
            ' Passes IsCredit rather than a detail ID, so this reaches a different
            ' UpdateAPTransactionDetails overload from the one at the account update.
            clsAPTransactionDetail.UpdateAPTransactionDetails(IsCredit)
        End Sub

        ''' <summary>
        ''' Writes payment data onto the vendor-bill detail row. The APTransactionID parameter hides
        ''' the class field of the same name. For example, creditdebitAmount "250.50" and payeeType
        ''' "2" give "DebitAmount=250.50,...PayeeType=2". A non-numeric payeeType or a bad GUID
        ''' throws, is logged, and leaves the row unchanged.
        ''' </summary>
        Public Sub UpdatePaidVBIntoAPTransactionDetails(APTransactionID As String, ref As String, payeeId As String, payeeType As String, creditdebitAmount As String, vendorBillID As String)
            Try

                Dim strSQLQuery As String = String.Empty
                strSQLQuery = "Update APTransactionDetails set DebitAmount="
                strSQLQuery &= FormatAmount(creditdebitAmount) & ","
                strSQLQuery &= "Ref="
                strSQLQuery &= "'" & Replace(ref, "'", "''") & "',"
                strSQLQuery &= "PayeeID="
                strSQLQuery &= "'" & Replace(payeeId, "'", "''") & "',"
                strSQLQuery &= " PayeeType="
                strSQLQuery &= CInt(payeeType) & ","
                strSQLQuery &= " LastUpdated="
                ' Access needs dates wrapped in #; SQL Server takes them as a quoted string.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strSQLQuery &= "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#,"
                Else
                    strSQLQuery &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), False) & "',"
                End If
                strSQLQuery &= " LastUpdatedBy="
                strSQLQuery += "'" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "'"

                strSQLQuery &= " Where ApTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    ' Access matches GUID columns with the {guid {...}} literal; SQL Server
                    ' compares against a braced GUID string.
                    strSQLQuery &= " {guid {" & FormatGuid(APTransactionID) & "}}"
                Else
                    strSQLQuery &= " '{" & FormatGuid(APTransactionID) & "}'"
                End If
                strSQLQuery &= " AND VendorBillID ="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strSQLQuery &= " {guid {" & FormatGuid(vendorBillID) & "}}"
                Else
                    strSQLQuery &= " '{" & FormatGuid(vendorBillID) & "}'"
                End If
                ' Only detail rows with no credit account and HasTE = -1 are touched, so other
                ' lines of the same transaction keep their amounts.
                strSQLQuery &= " AND CreditAccountID  Is NULL AND HasTE =-1 "
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reads CheckID from CheckDetails first because DeleteMemorizedCheck takes no arguments
        ''' and relies on that field, and the CheckDetails row is deleted later in this method. The
        ''' local clsAPTransaction and clsAPTransactionDetail hide the class fields of the same
        ''' names. Discount rows go before the main detail and transaction rows, and the check row
        ''' goes last but one.
        ''' </summary>
        Public Sub DeleteWriteCheckDetails(APTransactionID As String, Optional DeleteTEEntries As Boolean = False, Optional FromVb As Boolean = False, Optional IsSystem As Boolean = False, Optional IsCreditCardPayment As Boolean = False)
            Dim clsAPTransaction As New APTransaction
            Dim clsAPTransactionDetail As New APTransactionDetails
            Dim strSQLQuery$

            'We get the Check ID as to later delete the MemorizedCheck link for this transaciton
            strSQLQuery = "SELECT [CheckID] " & " FROM [CheckDetails] " & " WHERE [APTransactionID]= "
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                strSQLQuery &= " {guid {" & FormatGuid(APTransactionID) & "}}"
            Else
                strSQLQuery &= " '{" & FormatGuid(APTransactionID) & "}'"
            End If
            'Get the Save Checkid

            CheckID = gf_ExecuteQueryScalar(strSQLQuery, HttpContext.Current.Session("cnGlobal"))


            ' Credit-card payments leave any memorized-check link in place.
            If IsCreditCardPayment = False Then
                DeleteMemorizedCheck()
            End If
            gp_UpdateReimbPayExpenses(APTransactionID)
            clsAPTransactionDetail.DeleteDiscountAPTransactionDetails(APTransactionID, TransactionType.Discount)
            clsAPTransaction.DeleteDiscountAPTransaction(APTransactionID, TransactionType.Discount)
            UpdateReImbursableItemsAfterDelete(APTransactionID)
            ' DeleteTEEntries is passed on so the detail deletion can also decide about linked
            ' time entries.
            clsAPTransactionDetail.DeleteAPTransactionDetails(APTransactionID, DeleteTEEntries)
            clsAPTransaction.DeleteAPTransaction(APTransactionID)
            ' Runs after the CheckID lookup above, which needs this row to still exist.
            DeleteCheck(APTransactionID)
            gp_UPDatePaymentAPID(APTransactionID)
        End Sub
        ''' <summary>
        ''' Deletes every CheckDetails row for the transaction. Errors are logged and swallowed, so
        ''' the caller cannot tell whether any rows were removed.
        ''' </summary>
        Public Sub DeleteCheck(APTransactionID As String)
            Try
                Dim strSQLQuery As String
                strSQLQuery = "DELETE FROM CheckDetails WHERE APTransactionID ="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strSQLQuery &= " {guid {" & FormatGuid(APTransactionID) & "}};"
                Else
                    strSQLQuery &= " '{" & FormatGuid(APTransactionID) & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLQuery)

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Sets the APTransactionID field and zeroes Amount before anything else, because
        ''' UpdateVoidCheck and the later updates read them. The archive insert comes first, so it
        ''' runs while the detail rows still hold their amounts. Then the check row, the transaction
        ''' and the details are all set to 0. Last, the linked EL and TE items are removed,
        ''' following DeleteTEEntries.
        ''' </summary>
        Public Sub VoidCheck(APTransaction_ID As String, Optional DeleteTEEntries As Boolean = False)
            Dim clsAPTransactionDetailArchive As New APTransactionDetailsArchive(APTransaction_ID)
            Dim clsAPTransaction As New APTransaction
            Dim clsAPTransactionDetails As New APTransactionDetails

            APTransactionID = APTransaction_ID
            Amount = 0
            clsAPTransactionDetailArchive.InsertApTransactionDetailsArchive(DeleteTEEntries)
            UpdateVoidCheck(Amount)
            clsAPTransaction.UpdateTransactionForVoid(APTransactionID, Amount, True)
            ' Both amount arguments get the zeroed Amount, so the debit and credit on each detail
            ' become 0.
            clsAPTransactionDetails.UpdateAPTransactionDetailsForVoid(APTransaction_ID, Amount, Amount, -1, 0, False)
            clsAPTransactionDetails.DeleteAPItemInEL(APTransaction_ID, DeleteTEEntries)
            clsAPTransactionDetails.DeleteAPItemInTE(APTransaction_ID, DeleteTEEntries)
        End Sub

        ''' <summary>
        ''' The Amount parameter hides the class field; a void passes 0, which gives "Amount=0". As
        ''' a side effect it also sets the LastUpdated and LastUpdatedBy fields. LastUpdated holds
        ''' its SQL delimiters ("#...#" or "'...'"), so it can be dropped straight into the query.
        ''' </summary>
        Public Sub UpdateVoidCheck(Amount As Double)
            Dim strSQLQuery As String = String.Empty
            ' This runs outside the Try, so an error here reaches the caller instead of being
            ' logged.
            LastUpdatedBy = HttpContext.Current.Session("gs_UserID")
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                LastUpdated = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            Else
                LastUpdated = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), False) & "'"
            End If

            Try
                strSQLQuery = "Update CheckDetails set "
                strSQLQuery += "Amount=" & Amount & ","
                strSQLQuery += "LastUpdated=" & LastUpdated & ","
                ' Quotes in the user ID are doubled; LastUpdated is added without further quoting
                ' because it already holds its delimiters.
                strSQLQuery += "LastUpdatedBy='" & Replace(LastUpdatedBy, "'", "''") & "'"
                strSQLQuery &= " where APTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strSQLQuery &= " {guid {" & FormatGuid(APTransactionID) & "}}"
                Else
                    strSQLQuery &= " '{" & FormatGuid(APTransactionID) & "}'"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

        End Sub
#End Region
    End Class

End Module
