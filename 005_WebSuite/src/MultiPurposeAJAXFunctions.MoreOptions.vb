' Answers AJAX requests by reading query-string parameters and session state, querying the
' database or session-cached DataTables, and writing a short plain-text or HTML reply with
' Response.Write. The expense and time-entry option handlers find a row in a cached table, either
' by an exact ID column or by a LIKE match on the first segment of a combo ID. They split that
' row's " |. "-joined ID into slices and build a pipe-delimited reply whose field order the
' calling script must follow. The other handlers return project-group checkbox HTML, a count of
' due recurring schedules, the logged-in user list, a report description, a project's expense
' part-of-contract flag and an hours-allocation summary. Most handlers catch every exception and
' write an empty or default value, so the client gets a blank reply rather than an error page.
Option Explicit On
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports BQ.BQTimeLockNetX64
Imports System.Math
Imports System.Web.HttpServerUtility

Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage


    ''' <summary>
    ''' fp_getELMoreOptionsIstTime()
    ''' Purpose: Get most recent option settings of the selected expense ID. use in checking if user is allowed to open this selected exp
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub getELMoreOptionsIstTime()
        Dim oDT As DataTable = New DataTable
        Dim oDR() As DataRow
        Dim sIDSliced() As String = Nothing
        ' Starts empty, so a request without ExpID, or one that fails during the lookups, gets an
        ' empty reply.
        Dim sReturnValue As String = ""
        Dim sPartOfContract As String
        Dim sFirstRecord As String
        Dim sELDesc As String
        Dim sExpDesc As String
        Dim sCheckExpDesc As String
        Dim sExpID As String
        Dim oReader As IDataReader
        Dim sApprovalStatus As String
        Dim sELID As String

        Try
            If Not Request.QueryString("ExpID") Is Nothing AndAlso Request.QueryString("ExpID").Trim <> "" Then
                ' The cached table may be Nothing; in that case the Else branch below calls Select
                ' on Nothing, and the Catch writes an empty reply.
                oDT = Session("ExpenseTableAJAX")
                sExpID = Request.QueryString("ExpID").Trim

                'Get the record to get the slices from
                If Not oDT Is Nothing AndAlso oDT.Columns.Contains("ExpID") Then
                    'Check normal table first
                    oDR = oDT.Select("ExpID = '" & fp_EscapeFilterValue(sExpID) & "'")
                Else 'try comboed table
                    ' The combo ID holds several parts joined by "|."; only the first part is
                    ' used, matched up to the " |. " separator. For "E1 |. Meals" the filter is
                    ' "ID Like 'E1 |. %'", so "E10" does not match.
                    oDR = oDT.Select("ID Like '" & fp_EscapeFilterLikeValue(Split(sExpID, "|.")(0).Trim) & " |. %'")
                End If

                'Get the slices
                If Not oDR Is Nothing AndAlso oDR.Length > 0 Then
                    ' Slices are read by position: slice 2 holds the "B"/"NB" marker and slice 5
                    ' the "NR" marker, e.g. "E1 |. Meals |. B |. x |. y |. NR". An ID with fewer
                    ' slices makes the later indexing throw, which ends in the empty reply.
                    sIDSliced = Split(oDR(0)("ID").ToString, " |. ")
                Else
                    sIDSliced = Nothing
                End If

                'Get the exp ID part-of-contract 
                sPartOfContract = "0"
                'Check ProjectID parameter
                If Not Request.QueryString("ProjectID") Is Nothing AndAlso Request.QueryString("ProjectID").Trim <> "" Then
                    ' Single quotes in the project ID are doubled so the value stays inside the
                    ' SQL string literal.
                    Dim sSql As String = "SELECT ExpPartofContract FROM Project WHERE ProjectID='" & Replace(Request.QueryString("ProjectID").Trim, "'", "''") & "'"
                    Dim sPOC As String = gf_ExecuteQueryScalar(sSql, Session("CnGlobal"))

                    ' A project-level "-1" overrides the expense slice. Otherwise the field
                    ' becomes "-1" only when slice 2 is "B"; with no matching row it stays "0".
                    If sPOC = "-1" Then
                        sPartOfContract = "0" 'Ignore the exp sel if project POC option is selected
                    Else

                        If Not sIDSliced Is Nothing Then
                            If sIDSliced(2) = "B" Then 'Both
                                sPartOfContract = "-1"
                            Else
                                sPartOfContract = "0"
                            End If
                        End If
                    End If
                End If

                sFirstRecord = "0"
                'Check chkAmountIncludesPurchaseTax parameter
                sCheckExpDesc = ""
                sELDesc = ""
                sExpDesc = ""
                sApprovalStatus = ""
                ' The comparison ignores case and surrounding spaces. The same value later fills
                ' both the apply-tax field and the recurs field of the reply.
                If Not Request.QueryString("chkAmountIncludesPurchaseTax") Is Nothing AndAlso Request.QueryString("chkAmountIncludesPurchaseTax").Trim.ToLower = "true" Then
                    sFirstRecord = "-1" 'Not nec. the first record but it is not the latest record anyway
                Else
                    sFirstRecord = "0"
                End If

                'Check ELID parameter
                If Not Request.QueryString("ELID") Is Nothing AndAlso Request.QueryString("ELID").Trim <> "" Then
                    Dim sSql As String = ""
                    Dim oELGuid As Guid
                    'Get the EL descr and the matching ExpenseID descr
                    sELID = Request.QueryString("ELID").Trim
                    ' Only a value that parses as a GUID is put into the SQL text. Anything else
                    ' becomes empty, so the query finds no row and the three descriptions stay
                    ' empty.
                    If Guid.TryParse(sELID, oELGuid) Then
                        sELID = oELGuid.ToString()
                    Else
                        sELID = ""
                    End If
                    ' Joins the log entry to its expense type so the entry's own description can
                    ' be compared with the type's description; the approval status comes from the
                    ' same row.
                    sSql = "SELECT el.ELDescription, ec.ExpDescription,el.ApprovalStatus  FROM ExpenseLog el " & _
                        "INNER JOIN Expense ec " & _
                        " ON el.ExpID = ec.ExpID "
                    ' SQL Server takes the GUID as a quoted '{...}' string, while the Access
                    ' branch uses the {guid {...}} literal syntax.
                    If System.Web.HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                        sSql &= " WHERE ELID = '{" & sELID & "}';"
                    Else 'MS Access
                        sSql &= " WHERE ELID = {guid {" & sELID & "}};"
                    End If

                    oReader = gf_ExecuteReader(sSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                    ' Only the first row is read; if nothing matches, the description and status
                    ' fields stay empty.
                    If oReader.Read Then
                        sELDesc = IIf(IsDBNull(oReader("ELDescription")), "", oReader("ELDescription"))
                        sExpDesc = IIf(IsDBNull(oReader("ExpDescription")), "", oReader("ExpDescription"))

                        sApprovalStatus = IIf(IsDBNull(oReader("ApprovalStatus")), "", oReader("ApprovalStatus"))
                    End If
                    ' The reader is closed before the comparison so the connection is free for
                    ' later calls.
                    gp_CloseReader(oReader)

                    sCheckExpDesc = sELDesc
                    ' Example: entry "Meals " and type "meals" compare equal, so the reply carries
                    ' "-999" instead of the text. When no ELID is given, the field stays empty.
                    If sCheckExpDesc.Trim.ToLower = sExpDesc.Trim.ToLower Then
                        'if combo is same as Exp descr, then take it back to -999, otherwise label is
                        sCheckExpDesc = "-999"
                    End If

                End If

                'Get the exp ID Editable yes/no state 
                If Not sIDSliced Is Nothing AndAlso sIDSliced(5) = "NR" Then
                    ' Field 0 is "0" only for an "NR" slice. It is "-1" when no row was found.
                    sReturnValue = "0" 'Non Reimbursable
                Else
                    sReturnValue = "-1"
                End If

                'Get the isVariable yes/no state
                sReturnValue = sReturnValue & "|0|"

                'Get the exp ID part-of-contract value
                sReturnValue = sReturnValue & sPartOfContract
                'add Expense Log Option Approal Status(3)
                sReturnValue = sReturnValue & "|" & sApprovalStatus & "|"


                'Get the exp ID additional state
                If Not sIDSliced Is Nothing AndAlso sIDSliced(2) = "NB" Then
                    ' Slice 2 drives both the part-of-contract field and this field: "NB" gives
                    ' "0", and any other value, or no row, gives "-1".
                    sReturnValue = sReturnValue & "0"
                Else
                    sReturnValue = sReturnValue & "-1"
                End If

                'Add the bUseOverheadCharge! variable state as false
                sReturnValue = sReturnValue & "|0|"

                'Get the apply tax yes/no state
                sReturnValue = sReturnValue & sFirstRecord

                'returns "ChkRecursYesNo" 
                sReturnValue = sReturnValue & "|" & sFirstRecord

                'Get the exp ID Description
                sReturnValue = sReturnValue & "|" & sCheckExpDesc

                ' The reply has nine fields: editable, isVariable, part-of-contract, approval
                ' status, additional, overhead, apply tax, recurs, description. Example: slice 2
                ' "B", slice 5 "R", project flag not "-1", tax "true", status "A", matching
                ' descriptions give "-1|0|-1|A|-1|0|-1|-1|-999".
                Response.Write(sReturnValue)
            Else
                Response.Write(sReturnValue)
            End If
        Catch ex As Exception
            ' Failures in the lookups and slice indexing happen before the reply is assembled, so
            ' this normally writes the empty string.
            Response.Write(sReturnValue)
        Finally
            If Not oDT Is Nothing Then
                oDT.Dispose()
            End If
            oDT = Nothing
            oDR = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' fp_getTEMoreOptionsIstTime()
    ''' Purpose: Get most recent option settings of the selected TE activity ID.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub getTEMoreOptionsIstTime()
        Dim oDT As DataTable = New DataTable
        Dim oDR() As DataRow
        Dim sIDSliced() As String = Nothing
        ' Six empty fields, written when ACID is missing or when an exception occurs before the
        ' slice check replaces this value.
        Dim sReturnValue As String = "|||||"
        Dim sTEID As String
        Dim sCheckTEDescr As String
        Dim oReader As IDataReader
        Dim sActivityID As String
        Dim sTEDescr As String
        Dim sTEHours As String
        Dim sActDescr As String

        Try
            If Not Request.QueryString("ACID") Is Nothing AndAlso Request.QueryString("ACID").Trim <> "" Then
                ' The activity table is rebuilt only when a ProjectID is sent, a previous project
                ' ID is in the session, and the two differ. Otherwise the cached session table is
                ' used.
                If Not Request.QueryString("ProjectID") Is Nothing AndAlso Not Session("LastAjaxProjectID") Is Nothing Then ' only if the projectID has changed
                    If Request.QueryString("ProjectID") <> Session("LastAjaxProjectID") Then
                        Dim oGDT As AJAXEngine.GetDataTables
                        ' A "JET" provider selects the Access database type; any other value
                        ' selects SQL Server.
                        If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                            oGDT = New AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
                        Else
                            oGDT = New AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
                        End If
                        ' The session can cap the row count; without that setting the limit is
                        ' 100000.
                        If Not Context.Session("MaximumRecords") Is Nothing Then
                            oGDT.MaximumRecords = Context.Session("MaximumRecords")
                        Else
                            oGDT.MaximumRecords = 100000
                        End If
                        oGDT.CurrentEmployeeID = Request.QueryString("EmployeeID")
                        oGDT.CurrentProjectID = Request.QueryString("ProjectID")
                        oGDT.CurrentUserLoggedIn = Context.Session("gs_UserID")
                        oGDT.EmpFilter = Context.Session("gs_EmpFilter")
                        oGDT.FiltersONOFF = False
                        ' Builds the project column as ID and name joined by " |. ", the same
                        ' separator the slicing below splits on.
                        oGDT.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                        ' The project-control flag is stored in the session before being handed to
                        ' the table builder, so later requests can read it.
                        Context.Session("UseProjectCtrl") = gf_IsProjectControlON(Request.QueryString("ProjectID"), CType(Context.Session("cnGlobal"), OleDbConnection))
                        oGDT.ProjectControl = Context.Session("UseProjectCtrl")
                        ' The rebuilt table is only held in oDT; it is not written back to
                        ' "TcSTActivityTableAJAX".
                        oDT = oGDT.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    Else
                        oDT = Session("TcSTActivityTableAJAX")
                    End If
                Else
                    oDT = Session("TcSTActivityTableAJAX")
                End If
                sActivityID = Request.QueryString("ACID").Trim

                'Get the record to get the slices from
                If Not oDT Is Nothing AndAlso oDT.Columns.Contains("ActivityID") Then
                    'Check normal table first
                    oDR = oDT.Select("ActivityID = '" & fp_EscapeFilterValue(sActivityID) & "'")
                Else 'try comboed table
                    ' Example: ACID "AC1 |. Design" gives the filter "ID Like 'AC1 |. %'", which
                    ' matches that activity and not "AC10".
                    oDR = oDT.Select("ID Like '" & fp_EscapeFilterLikeValue(Split(sActivityID, "|.")(0).Trim) & " |. %'")
                End If

                sTEDescr = ""
                sTEHours = ""
                sActDescr = ""
                'Get the slices
                If Not oDR Is Nothing AndAlso oDR.Length > 0 Then
                    ' Field 0 is "0" when slice 2 is "NB" and "-1" otherwise. Unlike the expense
                    ' handler, a missing row gives "0" here.
                    sIDSliced = Split(oDR(0)("ID").ToString, " |. ")
                    If sIDSliced(2) = "NB" Then
                        sReturnValue = "0"
                    Else
                        sReturnValue = "-1"
                    End If
                Else
                    sReturnValue = "0"
                End If
                'Check TEID parameter
                If Not Request.QueryString("TEID") Is Nothing AndAlso Request.QueryString("TEID").Trim <> "" Then
                    Dim sSql As String = ""
                    Dim oTEGuid As Guid
                    'Get the TE descr and the matching ActTE descr
                    sTEID = Request.QueryString("TEID").Trim
                    ' Only a parsed GUID reaches the SQL text; any other input becomes empty and
                    ' matches no entry.
                    If Guid.TryParse(sTEID, oTEGuid) Then
                        sTEID = oTEGuid.ToString()
                    Else
                        sTEID = ""
                    End If

                    ' Joins the time entry to its activity so the entry description can be
                    ' compared with the activity description.
                    sSql = "SELECT te.TEHours, te.TEDescription, ac.ActivityDescription  FROM TimeEntry te " & _
                        "INNER JOIN Activity ac  " & _
                        "ON te.ActivityID = ac.ActivityID "

                    ' The GUID literal syntax depends on the provider, as in the expense lookup.
                    If System.Web.HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                        sSql &= " WHERE TEID = '{" & sTEID & "}';"
                    Else 'MS Access
                        sSql &= " WHERE TEID = {guid {" & sTEID & "}};"
                    End If

                    oReader = gf_ExecuteReader(sSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                    If oReader.Read Then
                        ' Missing values become empty strings; a present TEHours value is
                        ' converted to text when assigned.
                        sTEHours = IIf(IsDBNull(oReader("TEHours")), "", oReader("TEHours"))
                        sTEDescr = IIf(IsDBNull(oReader("TEDescription")), "", oReader("TEDescription"))
                        sActDescr = IIf(IsDBNull(oReader("ActivityDescription")), "", oReader("ActivityDescription"))

                    End If
                    gp_CloseReader(oReader)

                    sCheckTEDescr = sTEDescr
                    ' Equal descriptions, ignoring case and surrounding spaces, are sent as
                    ' "-999". Without a TEID this variable is never set, and concatenating Nothing
                    ' adds an empty field.
                    If sCheckTEDescr.Trim.ToLower = sActDescr.Trim.ToLower Then
                        'if combo is same as Exp descr, then take it back to -999, otherwise label is
                        sCheckTEDescr = "-999"
                    End If

                End If

                ' The reply has six fields: billable flag, two fixed "0" fields, an empty field,
                ' hours and description. Example: "-1|0|0||7.5|-999".
                sReturnValue = sReturnValue & "|0"

                sReturnValue = sReturnValue & "|0"

                sReturnValue = sReturnValue & "|"

                'returns "TEHours" 
                sReturnValue = sReturnValue & "|" & sTEHours
                'returns "TEDescr" 
                sReturnValue = sReturnValue & "|" & sCheckTEDescr

                Response.Write(sReturnValue)
            Else
                Response.Write(sReturnValue)
            End If
        Catch ex As Exception
            ' If the slice check already ran, this writes the partial value built so far;
            ' otherwise it writes the six-field default.
            Response.Write(sReturnValue)
        Finally
            If Not oDT Is Nothing Then
                oDT.Dispose()
            End If
            oDT = Nothing
            oDR = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds a CheckBoxList of active project groups, other than "ALL", whose IDs contain the
    ''' ProjectGroupID text. It then passes the list to gp_GetLstGroup for the project, renders it
    ''' to HTML and writes the markup.
    ''' </summary>
    Protected Sub gp_getProjectGroupsDetails()
        Dim sSql As String
        Dim oReader As IDataReader = Nothing
        Dim lst_ProjGroup As CheckBoxList = New CheckBoxList

        Try
            sSql = ""
            ' Both JET arms build the same LIKE query; with empty input, "%%" matches every group.
            ' The SQL Server arm drops the LIKE test when the input is empty. A missing
            ' ProjectGroupID parameter throws on Trim and ends in an empty reply.
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    If Request.QueryString("ProjectGroupID").Trim <> "" Then
                        sSql = "SELECT PGID as PG FROM ProjectGroup where PGID <> 'ALL' AND isInactive<>-1 AND (PGID  Like '%" & Replace(Request.QueryString("ProjectGroupID").Trim, "'", "''") & "%') " & "ORDER BY PGID;"
                    Else
                        sSql = "SELECT PGID as PG FROM ProjectGroup where PGID <> 'ALL' AND isInactive<>-1 AND (PGID  Like '%" & Replace(Request.QueryString("ProjectGroupID").Trim, "'", "''") & "%') ORDER BY PGID;"
                    End If
                Case Else
                    If Request.QueryString("ProjectGroupID").Trim = "" Then
                        sSql = "SELECT PGID as PG FROM ProjectGroup where PGID <> 'ALL' AND isInactive<>-1 " & "ORDER BY PGID;"
                    Else
                        sSql = "SELECT PGID as PG FROM ProjectGroup where PGID <> 'ALL' AND isInactive<>-1 AND (PGID  Like '%" & Replace(Request.QueryString("ProjectGroupID").Trim, "'", "''") & "%') ORDER BY PGID;"
                    End If
            End Select
            oReader = gf_ExecuteReader(sSql, Session("cnGlobal"))
            lst_ProjGroup.Items.Clear()
            While oReader.Read
                lst_ProjGroup.Items.Add(oReader("PG"))
            End While
            gp_CloseReader(oReader)
            'Get project group details
            gp_GetLstGroup(Request.Params("ProjectID").ToString.Trim, "Project", lst_ProjGroup)
            Dim oSW As New System.IO.StringWriter
            Dim oHW As New HtmlTextWriter(oSW)
            ' Rendering into a StringWriter produces the list's markup outside the normal page
            ' lifecycle, so it can be sent as the AJAX reply.
            lst_ProjGroup.RenderControl(oHW)
            Response.Write(oSW.ToString())
        Catch ex As Exception
            Response.Write("")
        Finally
            gp_CloseReader(oReader)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the current user's active recurring schedules that are due today or earlier and still
    ''' within their recurrence limit, and writes that count; any failure writes "0".
    ''' </summary>
    Protected Sub fp_getMemorizedInvoices()
        Try

            ' The flag is reset to "false" before the query and is not set to "true" anywhere in
            ' this method.
            Session("ShowMemoInv") = "false"
            Dim sSql As String
            Dim lMemorizeInvFreq As Integer
            sSql = "SELECT COUNT(*) AS CountOfTransactionID FROM ("
            ' Adding the integer ProcessCounter to Startdate gives the next scheduled date,
            ' counted in days on both SQL Server and Access.
            sSql &= " SELECT RecurringSchedules.*, (RecurringSchedules.Startdate + RecurringSchedules.ProcessCounter) AS ScheduledDate, "
            ' SQL Server needs CASE expressions, while Access uses IIF and SWITCH. Both pick
            ' client, invoice number and project from the source table that BQTableID names.
            If Session("gs_DataProvider").Trim.ToUpper() = "SQL" Then
                sSql &= "(SELECT CASE WHEN(TransactionTable.ClientID IS NULL) THEN RetainerHistory.ClientID ELSE TransactionTable.ClientID END) AS ClientID, "
                sSql &= "CASE WHEN BQTableID=" & BQTableName.TimeLineApTransaction & " THEN APTransactionTable.Ref ELSE CASE WHEN BQTableID=" & BQTableName.VendorBill & " THEN VendorBill.BillNumber ELSE (SELECT CASE WHEN(TransactionTable.TransactionInvNum IS NULL) THEN RetainerHistory.TransactionInvNum ELSE TransactionTable.TransactionInvNum END) END END AS InvoiceNumber, "
                sSql &= "CASE WHEN BQTableID=" & BQTableName.TimeLineApTransaction & " THEN APTransactionTable.PayeeID ELSE CASE WHEN BQTableID=" & BQTableName.VendorBill & " THEN VendorBill.VendorId ELSE (SELECT CASE WHEN(RecurringSchedules.ProjectID IS NULL) THEN (SELECT CASE WHEN(TransactionTable.ProjectID IS NULL) THEN RetainerHistory.ProjectID ELSE TransactionTable.ProjectID END) ELSE RecurringSchedules.ProjectID END) END END AS ProjID "
            Else
                sSql &= "IIF(TransactionTable.ClientID IS NULL, RetainerHistory.ClientID, TransactionTable.ClientID) AS ClientID, "
                sSql &= "SWITCH(BQTableID=" & BQTableName.TimeLineApTransaction & ", APTransactionTable.Ref,BQTableID=" & BQTableName.VendorBill & " ,VendorBill.BillNumber,BQTableID=" & BQTableName.Prepayment & " OR BQTableID=" & BQTableName.Invoice & " OR BQTableID=" & BQTableName.TimeExpense & ",  IIF(TransactionTable.TransactionInvNum IS NULL, RetainerHistory.TransactionInvNum, TransactionTable.TransactionInvNum)) AS InvoiceNumber, "
                sSql &= "SWITCH(BQTableID=" & BQTableName.TimeLineApTransaction & ", APTransactionTable.PayeeID,BQTableID=" & BQTableName.VendorBill & " ,VendorBill.VendorId,BQTableID=" & BQTableName.Prepayment & " OR BQTableID=" & BQTableName.Invoice & " OR BQTableID=" & BQTableName.TimeExpense & ",  IIF(RecurringSchedules.ProjectID IS NULL,IIF(TransactionTable.ProjectID IS NULL, RetainerHistory.ProjectID, TransactionTable.ProjectID),RecurringSchedules.ProjectID)) AS ProjID "
            End If

            sSql &= ", 0 AS ForProcess, (RecurringSchedules.ProcessCounter + 1) AS FrequencyCounter FROM "
            ' A schedule's TransactionID can point at a transaction, a retainer, an AP check or a
            ' vendor bill. LEFT JOINs keep the schedule row whichever table holds the match.
            sSql &= "((((RecurringSchedules LEFT JOIN TransactionTable ON RecurringSchedules.TransactionID = TransactionTable.TransactionID) "
            sSql &= "LEFT JOIN RetainerHistory ON RecurringSchedules.TransactionID = RetainerHistory.TransactionID) "
            sSql &= "LEFT JOIN APTransactionTable ON APTransactiontable.CheckId=RecurringSchedules.TransactionID) "
            sSql &= "LEFT JOIN VendorBill ON VendorBill.VendorBillId=RecurringSchedules.TransactionID) "

            'fix generic recurring writing
            sSql &= ") AS PARTIALTABLE "
            ' Restricts the count to schedules owned by the session user, with quotes doubled in
            ' the user ID.
            sSql &= "WHERE ProcessCounter >= 0 AND isInActive=0 AND PARTIALTABLE.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' AND "
            ' SQL Server compares against today's date as yyyy-mm-dd text, while Access uses
            ' Now().
            sSql &= "(Startdate + ProcessCounter) <= " & If(Session("gs_DataProvider").ToString.ToUpper() = "SQL", "CONVERT(VARCHAR(10),GETDATE(),126)", "Now()") & " AND "
            If Session("gs_DataProvider").ToString.ToUpper() = "SQL" Then
                ' RecurOption 1 never ends, 2 stops at a date held in RecurValue, and 3 stops
                ' after RecurValue runs. Example: option 3 with RecurValue 3 counts ProcessCounter
                ' 0, 1 and 2, but not 3.
                sSql += "(1=CASE WHEN(RecurOption = 1) THEN 1 ELSE CASE WHEN(RecurOption = 2 AND (StartDate+ProcessCounter)<= RecurValue-2) THEN 1 ELSE CASE WHEN(RecurOption = 3 AND ProcessCounter < RecurValue) THEN 1 ELSE 0 END END END);"
            Else
                sSql += "(1=IIF(RecurOption=1, 1,IIF(RecurOption=2 AND (StartDate+ProcessCounter)<= RecurValue, 1, IIF(RecurOption=3 AND ProcessCounter < RecurValue, 1,0))));"
            End If
            ' The scalar is requested as a Double and stored in an Integer, so the count is
            ' written as a whole number.
            lMemorizeInvFreq = gf_ExecuteQueryScalar(sSql, System.Web.HttpContext.Current.Session("cnGlobal"), "Double")
            Response.Write(CStr(lMemorizeInvFreq))
        Catch ex As Exception
            Response.Write("0")
        End Try
    End Sub

    Protected Sub fp_getLoggedInUsers()
        Dim sUsrID As String
        Dim oReader As IDataReader = Nothing
        Dim sLoginTime As String
        Dim sMessage As String
        Dim sEndl As String
        Dim iRec As Integer
        sUsrID = ""
        sLoginTime = ""
        iRec = 0

        Try
            ' Only users whose Misc1 matches the registered product code are listed.
            oReader = gf_ExecuteReader("SELECT * FROM BQUsers WHERE Misc1='" & TimeLockRegLic.gs_ProdCode & "';", Session("cnGlobal"))
            ' Each user adds a line of EmployeeID and LoginTime, each preceded by two spaces,
            ' ending in LF and CR; sLoginTime is always empty here, so it only adds spacing.
            While oReader.Read()
                'get current userid, logintime date
                sUsrID = sUsrID & "  " & oReader("EmployeeID") & "  " & sLoginTime & "  " & oReader("LoginTime") & Chr(10) & Chr(13)
                iRec = iRec + 1
            End While
            gp_CloseReader(oReader)
            sMessage = sUsrID
            If sMessage <> "" Then
                ' The heading is singular for one row and plural for more.
                If iRec > 1 Then
                    sEndl = "Currently logged-in users:  " & ControlChars.Lf & ControlChars.Cr
                Else
                    sEndl = "Currently logged-in user:  " & ControlChars.Lf & ControlChars.Cr
                End If
                sMessage = sEndl & sMessage
            Else
                ' No matching rows produces this notice instead of a list.
                sEndl = "User log is empty.User list is only available when the security is turned ON. " & ControlChars.Lf & ControlChars.Cr
                sMessage = sEndl
            End If
            Response.Write(sMessage)
        Catch ex As Exception
            ' Errors are logged and nothing is written, so the client receives an empty reply.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(oReader)
        End Try
    End Sub

    Protected Sub fp_SetLoggedInUsersData()
        ' Records a LOGOFF entry for the session's user through gf_UserLog.
        gf_UserLog(Session("gs_UserID"), "LOGOFF")
    End Sub

    'This method is to get Report description depending upon the Report File name stored in Report list.
    Protected Sub fp_getReportDescription()
        Dim oReportFileName As Object
        Dim sReportFileName As String
        Dim sSQLReportFileName As String


        Try
            ' Single quotes in the report name are doubled so the value stays inside the SQL
            ' string literal.
            sSQLReportFileName = "SELECT Description FROM ReportList WHERE ReportFileName='" & Replace(Request.QueryString("reportName"), "'", "''") & "';"

            'Execute SQL Statement
            oReportFileName = gf_ExecuteQueryScalar(sSQLReportFileName, Session("cnGlobal"))

            sReportFileName = CStr(oReportFileName)

            ' HtmlEncode keeps the stored description from being read as markup where the reply is
            ' inserted.
            Response.Write(Server.HtmlEncode(sReportFileName) & "")

        Catch ex As Exception
            Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' Gets Expense Part of Contract Amount of the selected project
    ''' </summary>
    ''' <remarks>An AJAX function that gets the Expense Part of Contract
    ''' Amount for the selected project clubbed with Expense Name</remarks>    
    Protected Sub fp_GetExpensePartOfContractAmount()
        Dim oExpensepartOFContract As Object
        Dim sExpensepartOFContract As String
        Dim sSQLExpensepartOFContract As String

        Try

            ' An empty projectID writes nothing, and a missing parameter throws on ToString, which
            ' ends in an empty reply.
            If Request.QueryString("projectID").ToString() <> "" Then
                sSQLExpensepartOFContract = "SELECT ExpPartofContract FROM Project WHERE ProjectID ='" & Replace(Request.QueryString("projectID").ToString(), "'", "''") & "';"
                oExpensepartOFContract = gf_ExecuteQueryScalar(sSQLExpensepartOFContract, Session("cnGlobal"))
                ' Assigning the Boolean to a String gives "True" or "False": a stored -1 gives
                ' "True", and 0 gives "False". A DBNull value fails the conversion and ends in an
                ' empty reply.
                sExpensepartOFContract = CBool(oExpensepartOFContract)
                Response.Write(sExpensepartOFContract)
            End If
        Catch ex As Exception
            Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' Gets ControlHours summary
    ''' </summary>
    ''' <remarks>An AJAX function that gets the Summary
    ''' Amount for the selected project clubbed with Activity and Employee ID</remarks>    
    Protected Sub fp_GetControlHoursSummary()
        Dim oReturnValue() As String

        Dim bIsHourAllocation As Boolean
        Dim dNoOfUnits As Double

        Dim sReturnValue As String = ""

        Dim sCurrWeekDate As String
        Dim sNewHours As String
        Dim dUnitsUsed As Double

        Try

            sCurrWeekDate = ""
            oReturnValue = Nothing

            ' For the simple timecard, the week date is parsed and rebuilt through
            ' gf_ConvertDateToString from its day, month and year. Other pages pass the raw text,
            ' and without pFromPage the date stays empty.
            If Not Request.QueryString("pFromPage") Is Nothing AndAlso Request.QueryString("pFromPage").ToString <> "" Then
                If Request.QueryString("pFromPage").ToString.ToLower = "simpletimecard" Then
                    sCurrWeekDate = Request.QueryString("pCurrentWeekDate") & ""
                    sCurrWeekDate = gf_ConvertDateToString(CDate(sCurrWeekDate).Day, CDate(sCurrWeekDate).Month, CDate(sCurrWeekDate).Year)
                    oReturnValue = Nothing
                Else
                    sCurrWeekDate = Request.QueryString("pCurrentWeekDate") & ""
                End If
            End If
            dUnitsUsed = 0
            ' An empty paHours becomes "0" before the decimal conversion, so the CDbl calls below
            ' always receive a number string.
            sNewHours = IIf(Request.QueryString("paHours").ToString & "" = "", 0, Request.QueryString("paHours").ToString)
            sNewHours = gf_ConvertUSNumToGlobalDecimal(sNewHours)

            dNoOfUnits = 0
            ' The check below reads dUnitsUsed, dNoOfUnits and bIsHourAllocation after this call;
            ' they start at 0, 0 and False.
            gp_ControlHoursUnits(Request.QueryString("pProjectID").ToString & "", _
                                      Request.QueryString("pEmployeeID").ToString & "", Request.QueryString("pActivityID").ToString & "", _
                                      0, dUnitsUsed, dNoOfUnits, bIsHourAllocation, _
                                      Request.QueryString("pTEID").ToString & "", sCurrWeekDate & "")


            ' Used includes the hours now being entered. Example: 40 assigned, 30 already used and
            ' 5 new gives "Used = 35, Left = 5".
            If bIsHourAllocation = True AndAlso dNoOfUnits > 0 Then
                sReturnValue = "For " & Server.HtmlEncode(Request.QueryString("pProjectID").ToString) & " and " & Server.HtmlEncode(Request.QueryString("pActivityID").ToString) & " combination:  Assigned Hours = " & CStr(dNoOfUnits) & _
                ",   Used = " & CStr(dUnitsUsed + CDbl(sNewHours)) & ",   Left = " & CStr(dNoOfUnits - (dUnitsUsed + CDbl(sNewHours)))
            End If

            If sReturnValue <> "" Then
                Response.Write(sReturnValue)
            Else
                ' This message also covers an allocation whose assigned units are zero.
                Response.Write("No hours have been allocated")
            End If
        Catch ex As Exception
            Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value stays inside a quoted DataTable.Select literal, e.g.
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function fp_EscapeFilterValue(ByVal sValue As String) As String
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Wraps the LIKE wildcards * and %, and the brackets themselves, in brackets so they match
    ''' literally, and doubles quotes. Example: "A%1" becomes "A[%]1", which the caller then follows
    ''' with " |. %".
    ''' </summary>
    Private Shared Function fp_EscapeFilterLikeValue(ByVal sValue As String) As String
        Dim oSB As New System.Text.StringBuilder
        For Each c As Char In sValue
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    oSB.Append("[").Append(c).Append("]")
                Case "'"c
                    oSB.Append("''")
                Case Else
                    oSB.Append(c)
            End Select
        Next
        Return oSB.ToString()
    End Function

End Class
