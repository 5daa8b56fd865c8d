Imports System.Data.OleDb
Imports BQCore.AppGlobals
Imports System.Web.UI

Partial Public Class BankRegister
    Inherits BasePage

    ''' <summary>
    ''' Looks up the account's last journal entry number and stores the next one. If there is none,
    ''' the next number is 1.
    ''' </summary>
    Private Sub fp_SetNewJrnlEntryNumber()
        Dim strSQL As String
        Try
            strSQL = "SELECT LastJournalEntryNumber FROM AccountList WHERE AccountID='" & Replace(CStr(ViewState("BankAccountID")), "'", "''") & "';"
            fNewJrnlEntryNumber = fp_GetNewRefNum(gf_ExecuteQueryScalar(strSQL, Session("cnGlobal")))
            If fNewJrnlEntryNumber = "" Then
                fNewJrnlEntryNumber = 1
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Increments the last run of digits and keeps the text around it, e.g. "JE-0099" gives
    ''' "JE-100" because CDbl drops the leading zeros. If any step throws, the exception is logged
    ''' and Nothing is returned, which the caller's "" test also treats as empty.
    ''' </summary>
    Private Function fp_GetNewRefNum(ByRef pOldRef As String) As String
        'if Ref Num was previously empty, return String.Empty
        'if Ref Num had leading non-numeric characters, assumed
        'to be prefix, return prefix and increment the rest of
        'the reference number
        Dim i As Integer
        Dim strCleanRef As String   'CleanRef has no leading prefix
        Dim strPrefix As String
        Try
            If pOldRef = "" Or pOldRef = "To Print" Then
                Return String.Empty
            Else
                ' strPrefix restarts at each non-digit, so strCleanRef ends up holding the last
                ' run of digits in the reference.
                For i = 0 To pOldRef.Length - 1
                    If IsNumeric(pOldRef(i)) Then
                        'concatenate the run of numerics
                        strPrefix = strPrefix & pOldRef(i)
                        strCleanRef = strPrefix
                    Else
                        strPrefix = ""
                    End If
                Next

                'Return prefix & increment CleanRef by 1
                Return pOldRef.Substring(0, pOldRef.LastIndexOf(strCleanRef, StringComparison.Ordinal)) & CStr(CInt(CDbl(strCleanRef) + 1)) & pOldRef.Substring(pOldRef.LastIndexOf(strCleanRef, StringComparison.Ordinal) + strCleanRef.Length)

            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    Private Sub ddRows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddRows.SelectedIndexChanged
        ' Changing the row count reloads the page the same way the refresh link does.
        lnkRefresh_Click(Nothing, Nothing)
    End Sub

End Class
