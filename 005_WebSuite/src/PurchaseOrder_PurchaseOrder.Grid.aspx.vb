' Shows a purchase order's line items in a paged grid with a computed amount and an order total.
' It also builds the list of services and expenses a line can use, resets the form for a new
' order, finds the next free order number, fills the ship-to choices and attaches client-side
' scripts to the entry boxes. fp_BindGrid reads the order id from Session("POID"), numbers any
' unnumbered lines, then loads and binds one page of lines. Session holds the shared state:
' "gs_DataProvider" picks the SQL Server or Jet syntax for each query, and results such as
' "TotAmtPO" and "ActivityExpenseTableAjx" are stored there. fp_NewMode calls fp_isAddNewMode("E")
' to clear the form before it sets a new number and due date.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports clsLibGlobal_net40
Imports System.Drawing.Color
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.Exchange.WebServices.Data

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' PageNumber 0 shows the first page. Any other value is used as the grid's page index and is
    ''' also passed to gf_GetDataTable with a page size of 20, so both must use the same zero-based
    ''' numbering.
    ''' </summary>
    Sub fp_BindGrid(Optional ByVal PageNumber As Integer = 0)
        Dim ls_sql As String
        Dim li_rowscount As Integer
        Dim li_TotalRows As Integer
        Dim ldv_ViewDet As DataView
        Dim dc As DataColumn
        Dim newValue As String
        Dim ll_Amount As Double
        Dim i As Integer
        Dim i1 As Integer
        f_totalAmount = 0.0

        ' Keeps the order id with the page's ViewState across postbacks, apart from Session.
        Me.ViewState.Item("guidPOID") = Session("POID")

        ' Each query below puts this value inside braces, as a quoted string for SQL and as a
        ' {guid {...}} literal for the other provider.
        Dim lGuID As String = mdlGProc.gf_IsGuidMalformed(Session("POID"))


        ls_sql = ""
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ls_sql = "SELECT COUNT(*) FROM PurchaseOrderDetail WHERE POID='{" & lGuID & "}' and LineNumber is NULL;"
        Else
            ls_sql = "SELECT COUNT(*) FROM PurchaseOrderDetail WHERE POID={guid {" & lGuID & "}} and LineNumber is NULL;"
        End If
        li_rowscount = 0
        li_rowscount = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))

        ' Only when at least one line has no LineNumber does ls_sql become a renumbering batch.
        ' Otherwise it still holds the count query, and the call below just runs that count again.
        If li_rowscount > 0 Then

            ' The T-SQL variable is assigned to each row and then incremented, so an order with
            ' three lines gets LineNumber 0, 1 and 2 in the order the rows are scanned.
            ls_sql = "declare @i int  =0 "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_sql = ls_sql & "Update PurchaseOrderDetail set LineNumber  = @i , @i = @i + 1 WHERE POID='{" & lGuID & "}';"
            Else
                ls_sql = ls_sql & "Update PurchaseOrderDetail set LineNumber  = @i , @i = @i + 1  WHERE POID={guid {" & lGuID & "}};"
            End If

        End If
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = ""
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ' Only the SQL branch sorts by LineNumber; the Jet query has no ORDER BY.
            ls_sql = "SELECT PurchaseOrderDetail.* FROM PurchaseOrderDetail WHERE POID='{" & lGuID & "}' order by LineNumber;"
        Else
            ls_sql = "SELECT PurchaseOrderDetail.* FROM (PurchaseOrderDetail) WHERE POID={guid {" & lGuID & "}};"
        End If

        Try
            If PageNumber = 0 Then
                GridPODetail.CurrentPageIndex = 0
            Else
                GridPODetail.CurrentPageIndex = PageNumber
            End If
            GridPODetail.PageSize = 20

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                li_TotalRows = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrderDetail WHERE POID='{" & lGuID & "}';", Session("cnGlobal"))
            Else
                li_TotalRows = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrderDetail WHERE POID={guid {" & lGuID & "}};", Session("cnGlobal"))
            End If

            If Not IsNothing(li_TotalRows) Or li_TotalRows < 1 Then
                i = li_TotalRows
            Else
                i = 1
            End If
            ' VirtualItemCount gives the grid the total over all pages, so it can draw pager links
            ' while the table holds only the current page.
            GridPODetail.VirtualItemCount = i

            dtPoDet = gf_GetDataTable(Session("cnGlobal"), ls_sql, PageNumber, 20, Session("MaximumRecords"))

            newValue = "Units*Rate"

            ' The DataTable works out this expression column for each row, e.g. Units 3 and Rate
            ' 12.5 give Amount 37.5.
            dc = New DataColumn("Amount", System.Type.GetType("System.Double"), newValue)


            ' Add throws a duplicate-name exception if the table already has an Amount column, and
            ' the empty Catch lets binding go on.
            Try
                'Adding the column to table 
                dtPoDet.Columns.Add(dc)
            Catch exp As Exception

            End Try
            ' This sum covers only the rows loaded for this page, while the label below shows the
            ' SUM over every line of the order.
            Session("TotAmtPO") = 0
            For i1 = 0 To dtPoDet.Rows.Count - 1

                Session("TotAmtPO") += dtPoDet.Rows(i1)("Amount")

            Next

            ldv_ViewDet = dtPoDet.DefaultView
            ' The sort field comes from Session, and fp_toggle picks ascending or descending.
            If Session("sortfield_PODetail") <> "" Then
                If fp_toggle = True Then
                    ldv_ViewDet.Sort = Session("sortfield_PODetail") & " ASC"
                Else
                    ldv_ViewDet.Sort = Session("sortfield_PODetail") & " DESC"
                End If
            End If
            ' Clears any selection so no row stays highlighted after the rebind.
            GridPODetail.SelectedIndex = -1

            GridPODetail.DataSource = ldv_ViewDet
            GridPODetail.DataBind()
            ' DataBind has already built the grid items, so clearing the rows here does not empty
            ' what is shown.
            dtPoDet.Clear()
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_sql = "SELECT SUM(Units*Rate) FROM PurchaseOrderDetail WHERE POID='{" & lGuID & "}';"
            Else
                ls_sql = "SELECT SUM(Units*Rate) FROM PurchaseOrderDetail WHERE POID={guid {" & lGuID & "}};"
            End If
            ll_Amount = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"), "Double")
            ' "C" formats the value as the current culture's currency, e.g. 1234.5 shows as
            ' $1,234.50 under en-US.
            lblTotAmt.Text = "Total Amount: " & ll_Amount.ToString("C")
        Catch ex As Exception
            ' Failures in paging, loading or totals go to the logger instead of propagating; the
            ' renumbering above sits outside this Try.
            gp_LogExceptionHandler(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the service and expense list in Session, and the chkFilters box decides whether the
    ''' user's saved filters apply.
    ''' </summary>
    Private Sub fp_FillActExpItems()
        Dim ldt_table As New DataTable
        ldt_table = gf_GetDataTable(Session("CnGlobal"), ActExpItemsSQL(chkFilters.Checked), 1, 50, 1000, True)
        Session("ActivityExpenseTableAjx") = ldt_table
    End Sub

    ''' <summary>
    ''' The services and expenses a purchase order line can take, each as "ID |. description |.
    ''' Service/Expense |. cost rate"; with pFilters the user's saved activity and expense filters.
    ''' </summary>
    Friend Shared Function ActExpItemsSQL(ByVal pFilters As Boolean) As String
        ' A local named Session lets this Shared function use the same Session(...) syntax as the
        ' instance methods.
        Dim Session As System.Web.SessionState.HttpSessionState = HttpContext.Current.Session
        Dim ls_ActFiltStr As String
        Dim ls_Act As String
        Dim ls_ExpFiltStr As String
        Dim ls_Exp As String
        ls_Act = ""
        ' Jet joins text with & and iif/isnull, while the other branch uses + with ISNULL and
        ' CONVERT, so a missing rate becomes 0 either way. For example, activity A1 "Design" at
        ' rate 50 gives "A1 |. Design |. Service |. 50".
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_Act = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & 'Service'  & ' |. ' & iif(isnull(Activity.AC_CostRate),'0',Activity.AC_CostRate) as ID FROM Activity "
        Else
            ls_Act = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity  "
        End If
        ' Unless employee control is skipped, security is off or the user is SUPERVISOR (in any
        ' case), only activities linked to the user in EmployeeControl with ControlType 2 are
        ' listed. Both branches end in a WHERE clause, so the filter can be appended with AND.
        If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            ls_Act = ls_Act & " INNER JOIN EmployeeControl ON Activity.ActivityID= EmployeeControl.ControlID "
            ls_Act = ls_Act & " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID"), "'", "''") & "') AND (EmployeeControl.ControlType=2) "
            ls_Act = ls_Act & "AND (Activity.IsInActive<>-1)"
        Else
            ls_Act = ls_Act & "WHERE (Activity.IsInActive<>-1) "
        End If

        ' The saved filter text is placed inside IN (...) as it is, so it must already be a list
        ' of quoted IDs; an empty setting adds no filter.
        ls_ActFiltStr = gf_GetSettings(Session("cnGlobal"), "ACTIVITY_FILTERS", "", True, UCase(Session("gs_UserID")))
        If pFilters = True Then
            If ls_ActFiltStr <> "" Then
                ls_Act = ls_Act & " AND Activity.ActivityID IN (" & ls_ActFiltStr & ") "
            End If
        End If

        ' UNION joins the two single-column halves and drops any duplicate strings.
        ls_Act = ls_Act & " UNION "

        ls_Exp = ""
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_Exp = ls_Exp & "SELECT Expense.ExpID & ' |. ' & Expense.ExpDescription & ' |. ' & 'Expense' & ' |. ' & iif(isnull(Expense.ExpCost),'0',Expense.ExpCost) AS ID  FROM Expense "
        Else
            ls_Exp = ls_Exp & "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + 'Expense' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Expense.ExpCost,0)) AS ID  FROM Expense "
        End If

        ' Expenses use the same rule as activities, but with ControlType 3.
        If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            ls_Exp = ls_Exp & " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
            ls_Exp = ls_Exp & " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID"), "'", "''") & "') AND (EmployeeControl.ControlType=3) "
            ls_Exp = ls_Exp & "AND  (Expense.IsInActive<>-1) "
        Else
            ls_Exp = ls_Exp & "WHERE (Expense.IsInActive<>-1)"
        End If

        ls_ExpFiltStr = gf_GetSettings(Session("cnGlobal"), "EXPENSE_FILTERS", "", True, UCase(Session("gs_UserID")))
        If pFilters = True Then
            If ls_ExpFiltStr <> "" Then
                ls_Exp = ls_Exp & " AND Expense.ExpID IN (" & ls_ExpFiltStr & ") "
            End If
        End If

        Return ls_Act & ls_Exp
    End Function
    ''' <summary>
    ''' The order of calls matters: fp_isAddNewMode clears the fields first, then the PO number and
    ''' a due date 30 days after today are filled in, e.g. a form opened on the 1st gets the 31st.
    ''' </summary>
    Public Sub fp_NewMode()

        ChkIsActive.Attributes.Remove("onclick")
        Session("PODETAILMODE") = ""
        fp_isAddNewMode("E")                '*! E stands for Editing
        fp_ToggleShipToLabelText()
        TxtPONOAjx.Text = ff_getLastPONum(False)
        txtDueDate.Text = DateAdd(DateInterval.Day, 30, System.DateTime.Today)
        fp_SetDetailsPanel()

        fp_AllowApprovedEdit(True)
        ViewState("action") = ""
        HideControls("Hide Grid")
        LnlClose.Text = "Close"
        fp_SetAjaxAttributes()
    End Sub

    Private Sub fp_isAddNewMode(ByVal sAction As String)

        ' "E" clears the header and line-entry fields and disables the actions that need a saved
        ' order. "D" only switches labels and clears the line-entry boxes, and any other value
        ' changes nothing. The 0 and 1 values are converted to False and True.
        Select Case sAction
            Case "E"  '*! While editing, you assign the values to the controls from table
                chkValidation = 0
                TxtAjxVendor.Focus()
                LnkBtnViewPO.Text = "View Previous POs"
                lnkAttachFiles.Visible = 0
                LnkBttnPOhistory.Visible = 0
                TxtAjxVendor.ReadOnly = 0 ''False
                TxtAjxVendor.Text = ""
                txtShipToAjx.Text = ""
                txtShipAddress.Text = ""
                cmbPaymentTerm.SelectedIndex = 0
                cmbShipTo.SelectedIndex = 0
                txtPODate.Text = Today
                TxtMemmo.Text = ""
                ChkIsActive.Checked = 1  ''True
                imgSubmit.Visible = 0  '' False
                LnkClone.Enabled = 0  ''False
                lnkSubmit.Enabled = 0  ''False
                LinkBtnRI.Enabled = 0   ''False
                GridPODetail.DataSource = ""
                GridPODetail.DataBind()
                TxtPONOAjx.Visible = 1 ''True
                txtProjectIDajxForPoDet.Text = ""
                txtItemIDajxForPoDet.Text = ""
                chkdServiceOrExp.Checked = 0 ''False
                TxtDescription.Text = ""
                TxtLineItemMemo.Text = ""
                txtItemIDajxForPoDet.Text = ""
                txtUnits.Text = "1"
                txtrate.Text = "0"
                txtAmount.Text = ""
                ChkIsActive.Enabled = 1  ''True
                ' Save and the print links follow the permission flags stored in Session.
                LnkSave.Enabled = Session("giPurchaseOrder_AllowAddNew")
                lnkUpdate.Enabled = 0 ''False
                lnkAddLineItem.Enabled = 0   '' False
                lnkDelete.Enabled = 0 ''False
                lnkPrint.Enabled = Session("giPurchaseOrder_AllowPrint")
                lnkPrintSV1.Enabled = Session("giPurchaseOrder_AllowPrint")
                lnkPrintSV2.Enabled = Session("giPurchaseOrder_AllowPrint")
                lnkPrintSV3.Enabled = Session("giPurchaseOrder_AllowPrint")
                lnkPrintSV4.Enabled = Session("giPurchaseOrder_AllowPrint")
                lblRows.Style.Add("display", "none")
                ddRows.Style.Add("display", "none")
            Case "D"  '* While View'ing, you assign the values to the controls provided from a Item
                LnkBtnViewPO.Text = "Create New PO"
                lnkAttachFiles.Visible = 1 ''True
                LnkBttnPOhistory.Visible = 1 ''True
                TxtPONOAjx.Visible = 0 ''False
                txtProjectIDajxForPoDet.Text = ""
                txtItemIDajxForPoDet.Text = ""
                chkdServiceOrExp.Checked = 0 ''False
                TxtDescription.Text = ""
                TxtLineItemMemo.Text = ""
                txtItemIDajxForPoDet.Text = ""
                txtUnits.Text = "1"
                txtrate.Text = "0"

        End Select
    End Sub

    ''' <summary>
    ''' An empty LASTPONUM setting is seeded with 1000 and the search starts at 1001; otherwise it
    ''' starts at the stored value plus one. The number then rises until no PurchaseOrder uses it,
    ''' e.g. stored 1005 with 1006 taken returns 1007. Only the 1000 seed is written back here.
    ''' </summary>
    Private Function ff_getPONum() As String
        Dim a
        Dim strTemp As String
        OldPNum = gf_GetSettings(Session("cnGlobal"), "LASTPONUM", " ")
        If OldPNum Is String.Empty Then
            OldPNum = 1000
            gf_WriteSettings(Session("cnGlobal"), "LASTPONUM", OldPNum)
            OldPNum = OldPNum + 1
        Else
            OldPNum = CInt(OldPNum) + 1
        End If

        ''Right here check whether it is already there
        Do

            strTemp = "Select Count(*) from PurchaseOrder where PONumber='" & OldPNum.ToString & "'"

            a = gf_ExecuteQueryScalar(strTemp, Session("cnGlobal"))
            ' A blank or "0" count means the number is free and ends the loop.
            If a.ToString <> "" And a.ToString <> "0" Then
                OldPNum = CInt(OldPNum) + 1

            Else
                Exit Do
            End If

        Loop

        ff_getPONum = OldPNum
    End Function

    ''' <summary>
    ''' Builds the four ship-to choices, with values 0 to 3, from the custom labels in Session plus
    ''' a fixed "Custom Address".
    ''' </summary>
    Private Sub fp_fillCombos()
        Dim strTaxList(3) As String
        Dim DRow As DataRow
        Dim DTable As New DataTable

        DTable.Columns.Add("ShipTo", Type.GetType("System.String"))
        DTable.Columns.Add("Val", Type.GetType("System.Int16"))

        DRow = DTable.NewRow
        DRow.Item("Val") = 0
        DRow.Item("ShipTo") = Session("Client_CustomLabel") & " Address"
        DTable.Rows.Add(DRow)

        DRow = DTable.NewRow
        DRow.Item("Val") = 1
        DRow.Item("ShipTo") = Session("ClientCon_CustomLabel") & " Address"
        DTable.Rows.Add(DRow)

        DRow = DTable.NewRow
        DRow.Item("Val") = 2
        DRow.Item("ShipTo") = Session("gs_Project_CusLabels_0") & " Address"
        DTable.Rows.Add(DRow)

        DRow = DTable.NewRow
        DRow.Item("Val") = 3
        DRow.Item("ShipTo") = "Custom Address"
        DTable.Rows.Add(DRow)

        cmbShipTo.DataValueField = "Val"
        cmbShipTo.DataSource = DTable
        cmbShipTo.DataBind()

    End Sub
    ''' <summary>
    ''' The keypress handlers allow digits only. The blur handlers run CheckOverFlow and then
    ''' calcAmount with the name of the box that changed.
    ''' </summary>
    Sub fp_attribs()
        TxtPONOAjx.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtUnits.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        txtrate.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")

        txtUnits.Attributes.Add("onblur", "javascript:CheckOverFlow(this);calcAmount();")
        txtrate.Attributes.Add("onblur", "javascript:CheckOverFlow(this);calcAmount('txtrate');")
        txtrate.Attributes.Add("onkeydown", "javascript:catchTab(event)")
        txtAmount.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        ' Adding the same attribute key again replaces the earlier value, so txtAmount ends up
        ' with the second handler for each event.
        txtAmount.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtAmount.Attributes.Add("onblur", "javascript:calcAmount();")
        txtAmount.Attributes.Add("onblur", "javascript:calcAmount('txtAmount');")

        ' The icon opens the full list of PO numbers in divFullList, and the chosen id goes to
        ' HiddenFieldPOID.
        ImgListPONOS.Attributes.Add("onclick", "javascript:GetFullList('txtBx=PONumbersWithID&ReqObj=0&reqtextbxName=TxtBxAjxListPON&flts=false','divFullList','TxtBxAjxListPON',true,'HiddenFieldPOID',1);")

    End Sub
End Class
