Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports BQTimeLock2017Netx64

Partial Public Class frmVendorBills
    Inherits BasePage

#Region "Page Functions"

#Region "Private Functions"

#Region "Private Functions"

    ''' <summary>
    ''' Looks up one column of a single row, matching the key column against value. Only value is
    ''' quoted, with its single quotes doubled.
    ''' </summary>
    Private Function fp_getBillableStatus(ByVal returnField As String, ByVal tbl As String, ByVal pID As String, ByVal value As String) As String
        Dim lp_getBillableStatus As String
        Try
            Dim lp_gsSQL As String : lp_gsSQL = ""
            lp_gsSQL = "Select " & returnField & " from " & tbl & " where " & pID & "='" & Replace(value, "'", "''") & "'"
            lp_getBillableStatus = gf_ExecuteQueryScalar(lp_gsSQL, Session("cnGlobal"))
            ' Any result other than "0" is turned into "-1", so callers get only "0" or "-1".
            ' Example: "1" or "" both come back as "-1".
            If lp_getBillableStatus <> "0" Then
                lp_getBillableStatus = CStr(-1)
            End If
            Return lp_getBillableStatus
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' The error is logged first, then rethrown, so the caller still sees the failure.
            Throw
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
