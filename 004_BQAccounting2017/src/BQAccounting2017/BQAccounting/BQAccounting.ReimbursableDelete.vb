' Deletes a vendor bill by first recording its id in ChangeIDHistory, then removing its
' accounts-payable entries, then deleting the VendorBill row. The SQL literals are built
' differently for the SQL provider and for Access, and any exception is logged rather than
' rethrown.
Imports System.Data.OleDb
Imports System.Globalization

Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting

    Public Sub DeleteReimbursableVB(ByVal pVBID As String)

        Try
            ' An empty or Nothing id returns before any database work.
            If pVBID = "" Then Exit Sub

            Dim lmySQL As String
            ' Quotes are doubled so the id fits inside a SQL string literal, e.g. O'1 becomes
            ' O''1.
            Dim lsVBID As String = Replace(pVBID, "'", "''")
            Dim lsUserID As String = Replace(_gs_UserID, "'", "''")

            ' On Access, Guid.Parse throws for a non-GUID id, which reaches the Catch before the
            ' history row and AP entries are touched.
            Dim lsDeleteSQL As String = "DELETE FROM VendorBill WHERE  VendorBillID=" & If(_gs_DataProvider.ToUpper = "SQL", "'" & lsVBID & "';", "{guid {" & Guid.Parse(pVBID).ToString("D") & "}};")

            ' SQL gets a quoted ISO-style UTC timestamp; Access gets a #-delimited month/day/year
            ' literal.
            If _gs_DataProvider.ToUpper = "SQL" Then
                lmySQL = "INSERT INTO ChangeIDHistory VALUES ('VendorBill','" & lsVBID & "','" & lsVBID & "','" & lsUserID & "','" & DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "',1) "
            Else
                lmySQL = "INSERT INTO ChangeIDHistory VALUES ('VendorBill','" & lsVBID & "','" & lsVBID & "','" & lsUserID & "',#" & DateTime.UtcNow.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#,1) "
            End If

            gf_ExecuteQuery(lmySQL, Nothing, 90)

            DeleteVBFromAPTables(pVBID)

            ' The bill row is deleted last.
            gf_ExecuteQuery(lsDeleteSQL, Nothing, 90)

            Exit Sub

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub

End Class

End Namespace
