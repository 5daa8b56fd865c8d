' Compares an ExpenseLog row before and after a save, and loads credit card accounts for the page.
' fp_SetChangedFieldFlags re-reads the row whose GUID is in txtELID and compares it, column by
' column, with the copy kept in ViewState under "dt_ELBeforeChanges". It writes a readable note of
' changes to six key columns into fs_AutomaticPJNote. fp_FillCreditCardNumbers binds ddCreditCard
' to active AccountList cards, showing only the last four characters of each card number.
' fillCreditCardsFromAP refills the "GetCreditCardNumbers" table of f_dsCommon through f_daCommon.
Option Explicit On
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Collections.Generic
Imports System.Drawing.Color
Imports System.Web.UI.DataVisualization.Charting
Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    ''' <summary>
    ''' Shared dataset; fillCreditCardsFromAP fills its "GetCreditCardNumbers" table and expects the
    ''' dataset to exist already.
    ''' </summary>
    Private f_dsCommon As DataSet
    ''' <summary>
    ''' Rebuilt with a new query on each fillCreditCardsFromAP call.
    ''' </summary>
    Private f_daCommon As OleDb.OleDbDataAdapter

    ''' <summary>
    ''' Cleared and rebuilt by each fp_SetChangedFieldFlags call, e.g. " EmployeeID from A to B.
    ''' Date from X to Y."
    ''' </summary>
    Private fs_AutomaticPJNote As String
    'for Audit Trail
    Private dt_ELBeforeChanges As DataTable
    Private Sub fp_SetChangedFieldFlags()
        'check if any fields have changed between the last save and this save
        Dim li_Cols As Integer, ldt_ELAfterChanges As DataTable
        ' Collects changed column names as a pipe-delimited list, e.g. "|ELUnits|ELCost|".
        Dim ls_ChangedFields As String, ls_SQL As String = ""
        Dim ls_Before As String, ls_After As String
        Dim lg_ELID As Guid

        ldt_ELAfterChanges = Nothing
        ls_SQL = "Select * from ExpenseLog Where ELID="
        ' If txtELID does not hold a GUID, no after-row is loaded, nothing is compared and the
        ' note stays empty.
        If Guid.TryParse(txtELID.Text, lg_ELID) Then
            'set up to handle Jet or SQLOLEDB
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                ' Jet takes a GUID literal in the {guid {...}} form; other providers get a quoted,
                ' braced string instead.
                ls_SQL = ls_SQL & " {guid {" & lg_ELID.ToString & "}}"
            Else
                ls_SQL = ls_SQL & " '{" & lg_ELID.ToString & "}'"
            End If
            ldt_ELAfterChanges = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_SQL, True)
        End If

        ' The before-row must have been stored in ViewState on an earlier request; if it is
        ' missing, the loop exits on its first pass.
        dt_ELBeforeChanges = CType(ViewState("dt_ELBeforeChanges"), DataTable)

        ls_ChangedFields = "|"
        fs_AutomaticPJNote = ""
        If ldt_ELAfterChanges IsNot Nothing Then
            ' Columns are matched by position, so both tables must list the columns in the same
            ' order.
            For li_Cols = 0 To ldt_ELAfterChanges.Columns.Count - 1
                If dt_ELBeforeChanges Is Nothing Then Exit For
                ' Only row 0 is compared, and values are compared as text, so a DBNull and an
                ' empty string count as equal.
                ls_Before = dt_ELBeforeChanges.Rows(0)(li_Cols).ToString
                ls_After = ldt_ELAfterChanges.Rows(0)(li_Cols).ToString
                If ls_Before.CompareTo(ls_After) <> 0 Then
                    ls_ChangedFields = ls_ChangedFields & ldt_ELAfterChanges.Columns(li_Cols).ColumnName & "|"
                    ' When ELID differs, the method returns at once, keeping only the note text
                    ' built from earlier columns.
                    If ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "ELID" AndAlso ls_After <> ls_Before Then
                        Exit Sub
                        'this change of ELID is done by gp_MovePaymentHistory 
                    End If

                    ' Only these six columns add to the note; other changes appear only in
                    ' ls_ChangedFields. For example, ELUnits going from 2 to 3 adds " Units
                    ' increased/decreased from 2 to 3."
                    If ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "EMPLOYEEID" Then
                        fs_AutomaticPJNote = fs_AutomaticPJNote & " EmployeeID from " & ls_Before & " to " & ls_After & "."
                    ElseIf ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "PROJECTID" Then
                        fs_AutomaticPJNote = fs_AutomaticPJNote & " ProjectID from " & ls_Before & " to " & ls_After & "."
                    ElseIf ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "EXPID" Then
                        fs_AutomaticPJNote = fs_AutomaticPJNote & " ActivityID from " & ls_Before & " to " & ls_After & "."
                    ElseIf ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "ELDATE" Then
                        fs_AutomaticPJNote = fs_AutomaticPJNote & " Date from " & ls_Before & " to " & ls_After & "."
                    ElseIf ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "ELUNITS" Then
                        fs_AutomaticPJNote = fs_AutomaticPJNote & " Units increased/decreased from " & ls_Before & " to " & ls_After & "."
                    ElseIf ldt_ELAfterChanges.Columns(li_Cols).ColumnName.ToUpper = "ELCOST" Then
                        fs_AutomaticPJNote = fs_AutomaticPJNote & " Cost Rate increased/decreased from " & ls_Before & " to " & ls_After & "."
                    End If
                End If
            Next
        End If

    End Sub
    'for Audit Trail

    'Feb 27, 2018
    'Fill Credit Cards List 
    Private Function fp_FillCreditCardNumbers() As Object
        Dim ldt_CreditCards As DataTable
        Dim lrow_CreditCards As DataRow
        Dim dtResult As DataTable
        Dim dr As DataRow
        Dim MyDecryptedString As String
        Dim s As String

        Try
            ' The vbTab after WHERE only serves as whitespace between the keyword and the
            ' condition.
            Dim str As String = _
                " SELECT AccountID,AccountName,CardNumber, isInActive " & _
                " FROM AccountList " & _
                "WHERE" & vbTab & _
                "AccountTypeID = 4 "

            ldt_CreditCards = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), str, True)

            ' AccountID is a string column so that the Guid.Empty placeholder and the real IDs
            ' share one type.
            dtResult = New DataTable()
            dtResult.Columns.Add("AccountName", Type.GetType("System.String"))
            dtResult.Columns.Add("AccountID", Type.GetType("System.String"))
            dtResult.Columns.Add("IsInActive", Type.GetType("System.Int32"))

            If ldt_CreditCards IsNot Nothing Then
                If ldt_CreditCards.Rows.Count > 0 Then
                    ' A blank first entry with an empty-GUID value lets the list open with no card
                    ' chosen; it is added only when the query returned rows.
                    lrow_CreditCards = dtResult.NewRow()
                    lrow_CreditCards("AccountID") = Guid.Empty.ToString
                    lrow_CreditCards("AccountName") = ""
                    lrow_CreditCards("IsInActive") = 0

                    dtResult.Rows.InsertAt(lrow_CreditCards, 0)

                    If ldt_CreditCards IsNot Nothing AndAlso ldt_CreditCards.Rows.Count > 0 Then
                        For i As Integer = 0 To ldt_CreditCards.Rows.Count - 1
                            dr = dtResult.NewRow

                            ' Appending "" turns DBNull into "", so accounts with no card number
                            ' take the Else branch and show the account name alone.
                            If ldt_CreditCards.Rows(i)("CardNumber") & "" <> "" Then
                                MyDecryptedString = DoDecrypt(ldt_CreditCards.Rows(i)("CardNumber"))

                                ' If decryption gives an empty string, the account is left out of
                                ' the list entirely.
                                If MyDecryptedString.Length > 0 Then
                                    If MyDecryptedString.Length > 4 Then
                                        ' A 16-character value "1234567890123456" keeps "3456" and
                                        ' is padded left with X to 16 characters:
                                        ' "XXXXXXXXXXXX3456". Values of four or fewer characters
                                        ' are shown unchanged.
                                        s = MyDecryptedString.Substring(MyDecryptedString.Length - 4).PadLeft(MyDecryptedString.Length, "X"c)
                                    Else
                                        s = MyDecryptedString
                                    End If

                                    If Not String.IsNullOrEmpty(s) Then
                                        ' The displayed text takes the form "AccountName .
                                        ' XXXXXXXXXXXX3456".
                                        dr("AccountName") = ldt_CreditCards.Rows(i)("AccountName") & " . " & s
                                        dr("AccountID") = ldt_CreditCards.Rows(i)("AccountID")
                                        dr("IsInActive") = ldt_CreditCards.Rows(i)("IsInActive")

                                        dtResult.Rows.Add(dr)
                                    End If
                                End If
                            Else
                                dr("AccountName") = ldt_CreditCards.Rows(i)("AccountName")
                                dr("AccountID") = ldt_CreditCards.Rows(i)("AccountID")
                                dr("IsInActive") = ldt_CreditCards.Rows(i)("IsInActive")

                                dtResult.Rows.Add(dr)
                            End If

                        Next

                        ' Keeps only active rows. The blank placeholder row has IsInActive 0, so
                        ' at least one row survives and CopyToDataTable always has rows to copy.
                        dtResult = dtResult.Select("IsInActive = 0 ").CopyToDataTable
                    End If

                    ddCreditCard.DataTextField = "AccountName"
                    ddCreditCard.DataValueField = "AccountID"

                    ddCreditCard.DataSource = dtResult
                    ddCreditCard.DataBind()
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the drop-down may be left unbound.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Function

    'Move Credit Cards from AP to EL2 Detail
    Private Function fillCreditCardsFromAP()
        Dim str As String

        Try
            ' Selects AP transactions that have no CheckID and whose type is a card charge, a card
            ' credit or a paid expense.
            str = "SELECT APTransactionTable.ParentAccountID,APTransactionTable.APTransactionID " & _
                  " FROM APTransactionTable "
            str = str & " WHERE CheckID IS NULL" & _
                  " AND (APTransactionTable.TransactionType = " & CInt(TransactionType.CCCHARGE) & _
                  " OR  APTransactionTable.TransactionType = " & CInt(TransactionType.CCCREDIT) & _
                  " OR  APTransactionTable.TransactionType = " & CInt(TransactionType.PayExpense) & ")"

            f_daCommon = New OleDb.OleDbDataAdapter(str, DirectCast(Session("cnGlobal"), OleDb.OleDbConnection))

            ' Clearing first stops Fill from adding these rows a second time on top of rows left
            ' from an earlier call.
            If f_dsCommon.Tables.Contains("GetCreditCardNumbers") Then
                f_dsCommon.Tables("GetCreditCardNumbers").Clear()
            End If
            f_daCommon.Fill(f_dsCommon, "GetCreditCardNumbers")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

End Class
