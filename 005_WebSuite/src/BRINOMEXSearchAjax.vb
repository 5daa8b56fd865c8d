Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Json

''' <summary>
''' Answers AJAX search requests with JSON taken from a database query. A request first passes a
''' session check, then its "Caller" value picks a clsSearch module. fpFormData builds that module's
''' search SQL from the "searchstring" query value, runs it on the session's connection and writes
''' the rows. Because IsReusable is False, each request gets a fresh instance, so the fields hold
''' state for one request only.
''' </summary>
Public Class BRINOMEXSearchAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Private oListHandler As New ListHandler
    ''' <summary>
    ''' Holds the table from the last query run by fpFormData; it is replaced on every search.
    ''' </summary>
    Dim _dt As New DataTable
    Dim gSearchString As String
    Dim sSQL As String


    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        ' A mismatch between the stored ID and the current session ID is treated as an expired
        ' session, so only the timeout message is written. Response.End stops processing here, so
        ' no search runs.
        If System.Web.HttpContext.Current.Session("ID") <> System.Web.HttpContext.Current.Session.SessionID Then
            gp_DisplaySessionTimeOutMessage("")
            context.Response.Write(gs_SessionExpireMessage)
            context.Response.End()


        End If
        ' This is read before the caller is known, and it is passed unchanged to whichever module
        ' is chosen.
        gSearchString = context.Request.QueryString("searchstring")


        Dim sCaller As String = context.Request("Caller")    '//for multiple caller , created switch statament
        ' A missing or empty caller produces no output at all.
        If sCaller Is Nothing Then
            Exit Sub
        ElseIf (sCaller = String.Empty) Then


        Else
            ' Upper-casing makes the match case-insensitive, so "activity" and "Activity" both
            ' reach the ACTIVITY branch. Any unlisted caller falls through and writes nothing.
            Dim sCallerUpper As String = sCaller.ToUpper()
            Select Case sCallerUpper
                Case "ACTIVITY"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Activity), gSearchString)

                Case "EXPENSE"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Expense), gSearchString)
                Case "EMPLOYEE"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Employee), gSearchString)
                Case "VENDOR"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Vendor), gSearchString)
                Case "CLIENT"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Client), gSearchString)
                Case "PROJECT"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Project), gSearchString)
                Case "PROJECTCENTER"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.ProjectCenter), gSearchString)
                Case "TIMEENTRY"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.TimeEntry), gSearchString)
                Case "EXPENSELOG"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.ExpenseLog), gSearchString)
                Case "INVOICEREVIEW"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.InvoiceReview), gSearchString)
                Case "PAYMENT"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Payment), gSearchString)
                ' COLLECTION reuses the Payment module, so it runs the same search as PAYMENT.
                Case "COLLECTION"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Payment), gSearchString)
                Case "REVIEWER"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.Reviewer), gSearchString)
                Case "PTOREVIEW"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.PTORequests), gSearchString)
                Case "VENDORBILL"
                    fpFormData(context, sCaller, New clsSearch.WSSearch(clsSearch.enModule.VendorBill), gSearchString)

            End Select


        End If

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Runs the module's SQL and streams the result as JSON. When the query returns Nothing, it
    ''' exits before the content type is set, so the response is empty.
    ''' </summary>
    Private Sub fpFormData(ByVal context As HttpContext, ByVal pCaller As String, ByVal pSearchClassObject As clsSearch.WSSearch, pSearchString As String)
        sSQL = pSearchClassObject.GetFullSearchSQL(pSearchString, True)

        _dt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL, True)
        If _dt Is Nothing Then
            Exit Sub
        End If

        context.Response.ContentType = "application/json"

        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

        Dim rowsDict As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(_dt)

        ' Each key/value pair is serialized separately and written straight after the previous
        ' one.
        For Each row In rowsDict
            context.Response.Write(serializer.Serialize(row))
        Next

    End Sub

End Class
