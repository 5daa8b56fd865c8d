Imports System.Data.OleDb

Namespace BQAccounting2017
Namespace BQAccounting
Partial Public Class BQAccounting : Implements IDisposable

    ''' <summary>
    ''' Removes the ARTransactionDetails rows linked to one transaction ID or to a list of IDs,
    ''' after first copying each affected TransactionDetailID into ChangeIDHistory as an OperationID
    ''' 1 entry stamped with the current user and UTC time. The provider string held here decides
    ''' how IDs and the timestamp are written into the SQL text. "SQL" in any case gives quoted
    ''' strings, and anything else gives {guid {...}} and #...# literals. Both statements share one
    ''' criteria string.
    ''' </summary>
    Private _gs_DataProvider As String

    Public Sub DeleteARTransactionDetail(pTransactionID As String, Optional pTransactionIds As ArrayList = Nothing)
        Try
            Dim lsCriteria As String
            ' When both inputs are absent, nothing is logged or deleted.
            If pTransactionID = "" AndAlso pTransactionIds Is Nothing Then
                Exit Sub
            Else
                ' A non-empty single ID wins, and the list is then ignored.
                If pTransactionID <> "" Then
                    If _gs_DataProvider.ToUpper = "SQL" Then
                        lsCriteria = " LinkedRecordID='" & Replace(pTransactionID, "'", "''") & "' "
                    Else
                        ' Closing braces are stripped so the ID cannot end the guid literal early.
                        lsCriteria = " LinkedRecordID={guid {" & Replace(pTransactionID, "}", "") & "}} "
                    End If
                ElseIf pTransactionIds IsNot Nothing Then
                    ' Joins the IDs with OR; for SQL, IDs a and b give LinkedRecordID='a' OR
                    ' LinkedRecordID='b'.
                    Dim lsbCriteria As New Text.StringBuilder()
                    Dim lsId As String
                    For Each lsId In pTransactionIds
                        If _gs_DataProvider.ToUpper = "SQL" Then
                            If lsbCriteria.ToString = "" Then
                                lsbCriteria.Append(" LinkedRecordID='" & Replace(lsId, "'", "''") & "'")
                            Else
                                lsbCriteria.Append(" OR LinkedRecordID=")
                                lsbCriteria.Append("'" & Replace(lsId, "'", "''") & "'")
                            End If
                        Else
                            If lsbCriteria.ToString = "" Then
                                lsbCriteria.Append(" LinkedRecordID={guid {" & Replace(lsId, "}", "") & "}}")
                            Else
                                lsbCriteria.Append(" OR LinkedRecordID=")
                                lsbCriteria.Append("{guid {" & Replace(lsId, "}", "") & "}}")
                            End If
                        End If
                    Next
                    lsCriteria = lsbCriteria.ToString
                End If
            End If

            Dim lsSQL As String
            lsSQL = "INSERT INTO ChangeIDHistory "
            lsSQL = lsSQL & " SELECT  'ARTransactionDetails' AS BQTableName,TransactionDetailID AS OriginalID,TransactionDetailID AS NewID, '" & Replace(_gs_UserID, "'", "''") & "' AS LastUpdatedBy, "
            If _gs_DataProvider.ToUpper = "SQL" Then
                lsSQL = lsSQL & " '" & MakeUSDATE(DateTime.UtcNow, True) & "' AS LastUpdated, 1 AS OperationID"
            Else
                ' Invariant culture keeps the month-first layout whatever the machine settings
                ' are.
                lsSQL = lsSQL & " #" & DateTime.UtcNow.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#  AS LastUpdated, 1 AS OperationID"
            End If
            lsSQL = lsSQL & " FROM ARTransactionDetails "
            lsSQL = lsSQL & " WHERE " & lsCriteria

            ' History must be written before the delete, since its SELECT reads the rows the
            ' delete removes.
            gf_ExecuteQuery(lsSQL, Nothing, 90)

            lsSQL = "DELETE FROM  ARTransactionDetails WHERE " & lsCriteria
            gf_ExecuteQuery(lsSQL, Nothing, 90)

        Catch ex As Exception
            ' Rethrows unchanged, so callers see the original exception and stack trace.
            Throw
        End Try
    End Sub

End Class
End Namespace
End Namespace
