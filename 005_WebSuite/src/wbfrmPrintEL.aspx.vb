Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Renders a printable expense-log report for the employee, project or vendor currently selected in
''' session. On the first request, Page_Load turns the ViewBy code into a custom label and copies
''' the caller's saved filter into Session("ELPrint_Where"). It then fills the company header and
''' calls fp_BindGrid, fp_AddCheckNumber and fp_ShowHideGridColumns, in that order. fp_BindGrid
''' resets the ViewState column flags, sets them from the ColumnsToShow query string, and builds the
''' SELECT, putting blank placeholders in place of hidden columns. It then appends a totals row and
''' keeps the table in Session("dt_EL"), which the check-number code matches to grid items by index.
''' Sorting repeats the same three calls with a new ORDER BY, and Close clears the print filter.
''' </summary>
Public Class wbfrmPrintEL
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' sViewBy starts as the code "0", "1" or "2" and is replaced by the matching custom label;
        ' any other value stays as it is and falls to the project branch unless it equals the
        ' employee or vendor label.
        Dim sViewBy, sEMP, sPROJ, sVEN, sNumberFormat As String

        sViewBy = Session("ViewBy")
        sEMP = Session("gs_Employee_CusLabels_0")
        sPROJ = Session("gs_Project_CusLabels_0")
        sVEN = Session("VNDRCustonLabel")
        ' For example, ViewBy "2" becomes the vendor label, so the later test sViewBy = sVEN is
        ' true and the vendor titles are used.
        If sViewBy = "0" Then
            sViewBy = Session("gs_Employee_CusLabels_0")
        ElseIf sViewBy = "1" Then
            sViewBy = Session("gs_Project_CusLabels_0")
        ElseIf sViewBy = "2" Then
            sViewBy = Session("VNDRCustonLabel")
        End If
        ' Commas become dots, and the result is handed to fp_BindGrid, which uses it only in the
        ' FORMAT-based totals for non-SQL providers.
        sNumberFormat = gs_NumberFormat.Replace(",", ".")

        'Move add global client functions to Page_Load.
        'Because they are Postback proof, they will run once only unless the script is cleared.
        Call gp_AddGlobalClientVar(Page)

        ' Sorting and closing are postbacks handled by their own events, so the header and first
        ' binding are built only once.
        If Not Page.IsPostBack Then
            Try
                Dim sSource, sSQL, sWhere, strID As String

                ' Source chooses which list page's saved filter becomes the print filter; any
                ' other value leaves Session("ELPrint_Where") as already stored.
                sSource = Request.QueryString("Source")
                Select Case sSource
                    Case "SimpleEL"
                        Session("ELPrint_Where") = Session("ELST_Where")
                    Case "EL1"
                        Session("ELPrint_Where") = Session("EL_Where")
                End Select

                ' Source is JavaScript-string encoded and then URI-escaped, because it is placed
                ' inside a single-quoted argument within a javascript: href.
                lnkShowMemos.Attributes.Add("href", "javascript:PrintELReport('" & Uri.EscapeDataString(HttpUtility.JavaScriptStringEncode(sSource)) & "')")

                lblCoName.Text = CStr(Session("gs_CoName"))
                lblAddress.Text = CStr(Session("gs_CoAddress"))
                lblCity.Text = Session("gs_CoCity") & ", " & Session("gs_CoState") & " " & Session("gs_CoZip")
                ' Appending "" turns a missing session value into an empty string, so a blank
                ' phone leaves the label empty; CDbl needs a plain number, e.g. 5551234567 formats
                ' as (555)-123-4567, and an unparsable value throws into the outer Catch.
                If Trim(CStr(Session("gs_CoPhone") & "")) <> "" Then
                    lblPhone.Text = "Tel: " & Format(CDbl(Session("gs_CoPhone")), "(###)-###-####")
                End If
                If Trim(CStr(Session("gs_CoFax") & "")) <> "" Then
                    lblFax.Text = "Fax " & Format(CDbl(Session("gs_CoFax")), "(###)-###-####")
                End If
                lblPrintedOn.Text = "Printed on: " & Today
                lblID.Text = Session("ItemID")


                ' Both employee and vendor views look up the name in the Employee table by ItemID
                ' (quotes doubled), so the label shows "ID First Last".
                If sViewBy = sEMP Or sViewBy = sVEN Then
                    sSQL = "SELECT EmpFName + ' ' + EmpLName as ID FROM Employee WHERE EmployeeID='" & lblID.Text.Replace("'", "''") & "'"
                    strID = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
                    lblID.Text = Session("ItemID") & " " & strID
                    ' Inside the shared branch, the vendor label decides only the captions; the
                    ' lookup is the same.
                    If sViewBy = sVEN Then
                        lblEmpProj.Text = sVEN
                        lblReportTitle.Text = sVEN & " Expense Records"
                    Else
                        lblEmpProj.Text = sEMP
                        lblReportTitle.Text = sEMP & " Expense Records"
                    End If
                Else 'proj
                    lblProjName.Visible = True
                lblProjName.Text = sPROJ & " Name"


                    lblProjNameText.Visible = True
                    lblEmpProj.Text = sPROJ
                    lblReportTitle.Text = sPROJ & " Expense Records"
                    ' Lookup failures are swallowed here so the report still prints, just without
                    ' the project name.
                    Try
                        sSQL = "SELECT ProjectName FROM Project WHERE ProjectID='" & lblID.Text.Replace("'", "''") & "'"
                        lblProjNameText.Text = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
                    Catch
                    End Try
                End If

                Dim sAddWhere As String = ""
                ' In the invoice-details case the filter is prefixed with an inner join of
                ' TransactionTable under the alias TTable, because the main query already
                ' left-joins TransactionTable; the Replace points the filter's conditions at the
                ' alias, and the result is written back to the session.
                If sSource <> "SimpleEL" Then
                    If Session("CalledFromInvoiceDetails") IsNot Nothing AndAlso Session("CalledFromInvoiceDetails") = True Then
                        sAddWhere = "INNER JOIN TransactionTable TTable ON ExpenseLog.TransactionID=TTable.TransactionID " & Session("ELPrint_Where")
                        sAddWhere = sAddWhere.Replace("TransactionTable.", "TTable.")
                        Session("ELPrint_Where") = sAddWhere
                    End If
                End If

                ' fp_BindGrid builds every query from Session("ELPrint_Where") itself, so that
                ' session value must be final before this call.
                sWhere = Session("ELPrint_Where")
                ' This order matters: fp_AddCheckNumber walks the grid items created by this
                ' binding, and fp_ShowHideGridColumns reads the ViewState flags set during it.
                fp_BindGrid(sViewBy, sEMP, sPROJ, sVEN, sNumberFormat, sWhere)
                'bind Check Number Column
                fp_AddCheckNumber()
                fp_ShowHideGridColumns()
            Catch ex As Exception
                ' Errors are written into the page output instead of being rethrown, so the rest
                ' of the form still renders.
                Response.Write("An Error Occurred while intializing report. Error: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' pOrderBy is either empty, which keeps the list page's order, or a complete "ORDER BY ..."
    ''' clause from the sort handler.
    ''' </summary>
    Private Sub fp_BindGrid(ByRef pViewBy As String, ByRef pEMP As String, ByRef pPROJ As String, ByRef pVEN As String, ByRef pNumberFormat As String, ByRef pSQLFilter As String, Optional pOrderBy As String = "")
        'Move to its own function to allow dynamic reporting.
        Dim dt As DataTable
        Dim dr As DataRow
        Dim sSQL As String
        Dim sValue As String = ""
        Dim sSum As String = ""
        Dim sEmpFilter As String = ""

        ' The flags are reset on every binding so columns chosen on an earlier request don't
        ' persist; only names found in ColumnsToShow set them back to True.
        Me.ViewState("Show_Description") = False
        Me.ViewState("Show_Amount") = False
        Me.ViewState("Show_Cost") = False
        Me.ViewState("Show_CreatedOn") = False
        Me.ViewState("Show_InvoiceNo") = False
        Me.ViewState("Show_VB") = False
        Me.ViewState("Show_ForeignAmount") = False
        Me.ViewState("Show_CheckNumber") = False
        ' In employee and vendor views the ID column holds the project; in project view it holds
        ' the employee, and the sort handler maps "ID" the same way.
        If pViewBy = pEMP Or pViewBy = pVEN Then
            If Request.QueryString("ColumnsToShow") IsNot Nothing AndAlso Request.QueryString("ColumnsToShow") <> "" Then
                ' ColumnsToShow is pipe-separated, e.g. "DescriptiongridEL|CostgridEL" turns on
                ' Show_Description and Show_Cost; hidden fields are still selected as '' under the
                ' same alias so bound columns and the totals row find them.
                Dim ColumnsToShow() As String = Request.QueryString("ColumnsToShow").Split("|")
                Call fp_GetColumnsToShow(ColumnsToShow)
            End If
            sValue = "SELECT ELID, ELDate, ExpenseLog.ProjectID AS ID, ExpID, ELUnits, " &
                  IIf(Me.ViewState("Show_Cost") = True, "ELCostForeign", "'' As ELCostForeign") & ",  " &
                  IIf(Me.ViewState("Show_Description") = True, "ELDescription", "'' As ELDescription") & "," &
                  IIf(Me.ViewState("Show_Amount") = True, "ELChgAmt", "'' As ELChgAmt") & " , ELBillable, ELPosted, ELBilled,ExpenseLog.TransactionID, "
        Else
            If Request.QueryString("ColumnsToShow") IsNot Nothing AndAlso Request.QueryString("ColumnsToShow") <> "" Then
                Dim ColumnsToShow() As String = Request.QueryString("ColumnsToShow").Split("|")
                Call fp_GetColumnsToShow(ColumnsToShow)
            End If

            sValue = "SELECT ELID, ELDate, ExpenseLog.EmployeeID AS ID, ExpID, ELUnits,  " &
              IIf(Me.ViewState("Show_Cost") = True, "ELCostForeign", "'' As ELCostForeign") & ",  " &
                  IIf(Me.ViewState("Show_Description") = True, "ELDescription", "'' As ELDescription") & "," &
                  IIf(Me.ViewState("Show_Amount") = True, "ELChgAmt", "'' As ELChgAmt") & " , ELBillable, ELPosted, ELBilled,ExpenseLog.TransactionID, "
        End If

        ' Reimbursable amount, worked example: Reimbursable -1, units 2, cost 10 and ELPaid 0 give
        ' -1*-1*2*10*ABS(1-0) = 20; with ELPaid 1 or -1, ABS(1-1) = 0 makes it 0. It is rounded to
        ' DecimalPlacesForAmounts places.
        sValue += "ROUND(CAST((-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid))) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") as ELReimbAmt, ELMarkUp,ELMemoFlag, VendorBillID, " &
                  IIf(Me.ViewState("Show_CreatedOn") = True, "CreatedOn", "'' As CreatedOn") & "," &
                  IIf(Me.ViewState("Show_InvoiceNo") = True, "TransactionTable.TransactionInvNum AS TransactionInvNum", "'' As TransactionInvNum") & ", Classification, ExpenseLog.CurrencyID AS CurrencyID, "

        ' Foreign amount removes purchase tax, then adds markup and taxes, e.g. 2*50 = 100,
        ' PurchaseTaxRate 0 keeps 100, markup 10 gives 110, and taxes totalling 5 give 115.5.
        sValue += "" & IIf(Me.ViewState("Show_ForeignAmount") = True, "((ELunits*ELCostForeign)/(1+PurchaseTaxRate/100)) * (1 + (ELMarkup/100)) * (1 + ((ELTax1 + ELTax2 + " &
                  "ELTax3)/100)) AS ForeignAmount", "'' As ForeignAmount") & ",(ELunits*ELCostForeign) AS CostAmt, "

        ' The inner join on Project drops log rows without a matching project, while the left
        ' joins keep rows lacking a transaction or currency; the stored filter follows directly,
        ' so it must supply its own WHERE (or JOIN plus WHERE).
        sValue = sValue & " CurrencyMultiplier.CurrencySymbol,ExpenseLog.HasLinkedFiles FROM (((ExpenseLog "
        sValue = sValue & " INNER JOIN Project ON ExpenseLog.ProjectID=Project.ProjectID) LEFT JOIN TransactionTable ON TransactionTable.TransactionID = ExpenseLog.TransactionID) LEFT JOIN CurrencyMultiplier ON ExpenseLog.CurrencyID = CurrencyMultiplier.CurrencyID) "
        'Sort ById/PrID did not put the sort by expense id
        '(still ok when check # asc/desc is clicked)
        If pOrderBy <> "" Then
            ' Both branches set the print order; only orders on fields outside this print query's
            ' computed or joined columns are also copied to fs_OrderByEL.
            If pOrderBy.Contains("CostAmt") Or pOrderBy.Contains("ForeignAmount") Or pOrderBy.Contains("TransactionInvNum") Then
                Session("fs_OrderByEL_Print") = pOrderBy
            Else
                Session("fs_OrderByEL_Print") = pOrderBy
                Session("fs_OrderByEL") = pOrderBy 'data will be collected on Exit based on ELID
            End If
        Else
            ' With no explicit order, for example on first load, the list page's order is reused
            ' for both keys.
            Session("fs_OrderByEL") = Session("EL_OrderByEL")
            Session("fs_OrderByEL_Print") = Session("EL_OrderByEL")
        End If

        ' Users without read-all rights see only their own EmployeeID; the filter begins with AND,
        ' so it relies on the stored filter already opening a WHERE clause.
        If Session("giELReadAllEmpData") = False Then
            Session("gs_EmpFilter") = "AND (ExpenseLog.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
        Else
            Session("gs_EmpFilter") = ""
        End If

        sEmpFilter = Session("gs_EmpFilter")
        ' Final query is select + filter + employee filter + order clause + ";".
        sSQL = sValue + (Session("ELPrint_Where") & Session("gs_EmpFilter") & Session("fs_OrderByEL_Print") & ";")

        dt = New DataTable
        dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), sSQL, 0, 10, Session("MaximumRecords"), True)

        ' Each total is computed over ExpenseLog alone with the same filters and no ORDER BY; the
        ' SQL provider rounds with CAST and ROUND, other providers use FORMAT with pNumberFormat.
        If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
            sSum = "SELECT SUM(ROUND(CAST(ExpenseLog.ELchgAmt AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) FROM ExpenseLog " & _
                    Session("ELPrint_Where") & sEmpFilter & ";"

        Else
            sSum = "SELECT SUM(FORMAT(ExpenseLog.ELchgAmt,'" & pNumberFormat & "')) FROM ExpenseLog " & _
                    Session("ELPrint_Where") & sEmpFilter & ";"
        End If
        sValue = gf_ExecuteQueryScalar(sSum, Session("cnGlobal"))
        ' The totals go into one extra row appended at the end of the table; a sum that comes back
        ' empty leaves its cell blank, and FormatNumber applies the amount decimal places, e.g.
        ' 1234.5 with 2 places becomes 1,234.50 in a US-style culture.
        dr = dt.NewRow
        If sValue <> "" Then
            sValue = FormatNumber(sValue, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            dr("ELchgAmt") = sValue
        End If
        'Total Reimbursable amount changes
        If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
            sSum = "SELECT SUM(ROUND(CAST(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as ELSumReimbAmt FROM ExpenseLog " & _
                    Session("ELPrint_Where") & sEmpFilter & ";"
        Else
            sSum = "SELECT SUM(FORMAT(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)),'" & pNumberFormat & "')) as " & _
                   "ELSumReimbAmt FROM ExpenseLog " & _
                    Session("ELPrint_Where") & sEmpFilter & ";"
        End If
        sValue = gf_ExecuteQueryScalar(sSum, Session("cnGlobal"))
        If sValue <> "" Then
            sValue = FormatNumber(sValue, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            dr("ELReimbAmt") = sValue
        End If
        ' The "Total(s) :" caption is HTML placed in the description column, so it appears only
        ' when that column is shown.
        dr("ELDescription") = "<B><p align=""right"">Total(s) :</B>"


        If CStr(Session("gs_DataProvider")).ToUpper = "SQL" Then
            sSum = "SELECT SUM(ROUND(CAST((ELunits*ELCostForeign) AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as CostAmt FROM ExpenseLog " & _
                    Session("ELPrint_Where") & sEmpFilter & ";"
        Else
            sSum = "SELECT SUM(FORMAT((ELunits*ELCostForeign),'" & pNumberFormat & "')) as CostAmt FROM ExpenseLog " & _
                   Session("ELPrint_Where") & sEmpFilter & ";"
        End If
        sValue = gf_ExecuteQueryScalar(sSum, Session("cnGlobal"))
        If sValue <> "" Then
            sValue = FormatNumber(sValue, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            dr("CostAmt") = sValue
        End If
        dt.Rows.Add(dr)

        gridELPrint.DataSource = dt
        ' The bound table is kept in session so fp_AddCheckNumber can pair its rows with grid
        ' items by position.
        Session("dt_EL") = dt
        gridELPrint.DataBind()
    End Sub
    ''' <summary>
    ''' Names are matched exactly; unknown or repeated entries change nothing, and flags are only
    ''' ever set to True, relying on the reset in fp_BindGrid.
    ''' </summary>
    Private Sub fp_GetColumnsToShow(ByVal pArray() As String)
        Dim sColumns As String
        For Each sColumns In pArray
            Select Case sColumns
                Case "DescriptiongridEL"
                    Me.ViewState("Show_Description") = True
                Case "AmountgridEL"
                    Me.ViewState("Show_Amount") = True
                Case "CostgridEL"
                    Me.ViewState("Show_Cost") = True
                Case "CreatedOngridEL"
                    Me.ViewState("Show_CreatedOn") = True
                Case "InvoiceNogridEL"
                    Me.ViewState("Show_InvoiceNo") = True
                Case "VBgridEL"
                    Me.ViewState("Show_VB") = True
                Case "ForeignAmountgridEL"
                    Me.ViewState("Show_ForeignAmount") = True
                Case "CheckNumbergridEL"
                    Me.ViewState("Show_CheckNumber") = True
            End Select
        Next
    End Sub
    ''' <summary>
    ''' The column indexes are fixed positions in the grid's markup, so adding or reordering grid
    ''' columns means updating every index here.
    ''' </summary>
    Private Sub fp_ShowHideGridColumns()
        'Move to its own function to allow dynamic reporting.

        'Now Show based on Checkbox list selection
        If Me.ViewState("Show_Description") = True Then
            gridELPrint.Columns(3).Visible = True
        Else
            gridELPrint.Columns(3).Visible = False
        End If

        If Me.ViewState("Show_Cost") = True Then
            gridELPrint.Columns(5).Visible = True
        Else
            gridELPrint.Columns(5).Visible = False
        End If

        If Me.ViewState("Show_Amount") = True Then
            gridELPrint.Columns(6).Visible = True
        Else
            gridELPrint.Columns(6).Visible = False
        End If

        If Me.ViewState("Show_VB") = True Then
            gridELPrint.Columns(10).Visible = True
        Else
            gridELPrint.Columns(10).Visible = False
        End If

        If Me.ViewState("Show_CreatedOn") = True Then
            gridELPrint.Columns(11).Visible = True
        Else
            gridELPrint.Columns(11).Visible = False
        End If

        If Me.ViewState("Show_InvoiceNo") = True Then
            gridELPrint.Columns(12).Visible = True
        Else
            gridELPrint.Columns(12).Visible = False
        End If

        If Me.ViewState("Show_ForeignAmount") = True Then
            gridELPrint.Columns(13).Visible = True
        Else
            gridELPrint.Columns(13).Visible = False
        End If

        ' The cost-amount column is toggled with the hiddenColumn CSS class instead of Visible, so
        ' its cells are still rendered; the class is cleared only when it is exactly hiddenColumn.
        If Session("gi_ELShowCostAmount") = False Then
            gridELPrint.Columns(14).HeaderStyle.CssClass = "hiddenColumn"
            gridELPrint.Columns(14).ItemStyle.CssClass = "hiddenColumn"
        Else
            If gridELPrint.Columns(14).HeaderStyle.CssClass = "hiddenColumn" Then gridELPrint.Columns(14).HeaderStyle.CssClass = ""
            If gridELPrint.Columns(14).ItemStyle.CssClass = "hiddenColumn" Then gridELPrint.Columns(14).ItemStyle.CssClass = ""
        End If

        If Me.ViewState("Show_CheckNumber") = True Then
            gridELPrint.Columns(15).Visible = True
        Else
            gridELPrint.Columns(15).Visible = False
        End If

    End Sub


    ''' <summary>
    ''' For each table row with a VendorBillID, takes the first check number matching that bill from
    ''' Session("dtCheckNumbers") and sets the vendor-link image; rows without one, including the
    ''' totals row, hide the image.
    ''' </summary>
    Private Sub fp_AddCheckNumber()
        Dim sVendorBillID As String
        Dim dt As DataTable
        Dim drCheck() As DataRow
        Dim drEL() As DataRow
        Dim sCheckNumber As String = ""
        Dim sVB As String = ""
        Dim intCount As Integer

        Dim imgVB As Image
        Try
            If Session("dt_EL") IsNot Nothing Then
                dt = Session("dt_EL")
                If dt.Rows.Count > 0 Then
                    For intCount = 0 To dt.Rows.Count - 1
                        ' Table rows and grid items are paired by index, so the loop stops as soon
                        ' as the grid has fewer items than the table.
                        If gridELPrint.Items.Count = intCount Then Exit For
                        imgVB = gridELPrint.Items(intCount).FindControl("imgVendorBill")
                        If Not IsDBNull(dt.Rows(intCount).Item("VendorBillID")) Then
                            sVendorBillID = dt.Rows(intCount).Item("VendorBillID").ToString
                            If Session("dtCheckNumbers") IsNot Nothing Then
                                If CType(Session("dtCheckNumbers"), DataTable).Rows.Count > 0 Then
                                    drCheck = CType(Session("dtCheckNumbers"), DataTable).Select("VendorBillID='" & sVendorBillID & "'")
                                    If drCheck IsNot Nothing AndAlso drCheck.Length > 0 Then
                                        CType(gridELPrint.Items(intCount).FindControl("lblCheckNumber"), Label).Text = drCheck(0).Item("CheckNumber")
                                    End If
                                End If
                            End If
                            If sVendorBillID <> "" Then
                                If Session("dt_EL") IsNot Nothing Then
                                    If CType(Session("dt_EL"), DataTable).Rows.Count > 0 Then
                                        drEL = CType(Session("dt_EL"), DataTable).Select("VendorBillID='" & sVendorBillID & "'")
                                        If drEL IsNot Nothing AndAlso drEL.Length > 0 Then
                                            If imgVB IsNot Nothing Then
                                                imgVB.ImageUrl = "~/Theme/CustomImages/vendorlink_14x14.png"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Runs after ItemDataBound, so a check number found here by
                            ' VendorBillID overwrites one set there by ELID.
                            CType(gridELPrint.Items(intCount).FindControl("imgVendorBill"), Image).Visible = False
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Failures are logged without being shown, leaving any check numbers already set in
            ' place.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    'Add Image check for EL Grid data
    'Add check number column in grid
    Private Sub gridELPrint_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridELPrint.ItemDataBound
        Dim drCheck() As DataRow
        ' A HasLinkedFiles value of "-1" marks the row with the paper-clip icon; appending "" lets
        ' a null value compare as text.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") IsNot Nothing Then
                If DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") & "".ToString = "-1" Then
                    Dim vendorImg As LinkButton = e.Item.FindControl("imgAttachments")
                    vendorImg.CssClass = "icon-paper-clip"

                End If
            End If
        End If
        'Add Check Number
        If Session("dtCheckNumbers") IsNot Nothing Then
            If CType(Session("dtCheckNumbers"), DataTable).Rows.Count > 0 Then
                ' Cell 17 must hold the ELID for this lookup, and only rows with a non-null
                ' APTransactionID count; the first match supplies the check number.
                drCheck = CType(Session("dtCheckNumbers"), DataTable).Select("ELID='" & e.Item.Cells(17).Text & "' AND APTransactionID IS NOT NULL")
                If drCheck IsNot Nothing AndAlso drCheck.Length > 0 Then
                    CType(e.Item.FindControl("lblCheckNumber"), Label).Text = drCheck(0).Item("CheckNumber")
                End If
            End If
        End If
    End Sub
    Protected Sub gridELPrint_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridELPrint.SortCommand
        Dim strSQL As String
        Dim sSortExpression As String
        Dim sViewBy, sEMP, sPROJ, sVEN, sNumberFormat As String

        sViewBy = Session("ViewBy")
        sEMP = Session("gs_Employee_CusLabels_0")
        sPROJ = Session("gs_Project_CusLabels_0")
        sVEN = Session("VNDRCustonLabel")
        sNumberFormat = gs_NumberFormat.Replace(",", ".")

        sSortExpression = e.SortExpression.ToString
        ' ELReimbAmt is an alias, so the full expression is substituted; "ID" is mapped to the
        ' real column for the current view.
        If sSortExpression = "ELReimbAmt" Then
            sSortExpression = "(-1*Reimbursable*Elunits*ELcost*ABS(1-ABS(ELPaid)))"
        End If

        If sSortExpression = "ID" Then
            If sViewBy = sEMP Or sViewBy = sVEN Then
                sSortExpression = "ExpenseLog.ProjectID"
            Else
                sSortExpression = "ExpenseLog.EmployeeID"
            End If
        End If

        ' Clicking the same field again flips the direction, while a new field starts ascending,
        ' e.g. ELDate twice gives "ELDate ASC" and then "ELDate DESC".
        If (Session("fs_LastSortField") = sSortExpression) Then
            If (Session("fs_LastSortOrder") = "ASC") Then
                strSQL = sSortExpression + " DESC"
                Session("fs_LastSortOrder") = "DESC"
            Else
                strSQL = sSortExpression + " ASC"
                Session("fs_LastSortOrder") = "ASC"
            End If
        Else
            strSQL = sSortExpression + " ASC"
            Session("fs_LastSortOrder") = "ASC"
        End If

        Session("fs_LastSortField") = sSortExpression

        'If user cannot read all Emp data then add the EmpID filter
        If Session("giELReadAllEmpData") = False Then
            Session("gs_EmpFilter") = "AND (EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
        Else
            Session("gs_EmpFilter") = ""
        End If

        ' The sort clause travels as pOrderBy, which fp_BindGrid stores in the order session keys
        ' before querying.
        fp_BindGrid(sViewBy, sEMP, sPROJ, sVEN, sNumberFormat, Session("gs_EmpFilter"), "ORDER BY " & strSQL)

        'Rebind Check Number Column
        fp_AddCheckNumber()
        fp_ShowHideGridColumns()
    End Sub
    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        ' The print filter is cleared so a later print doesn't reuse it, and the registered script
        ' closes the browser window when the response loads.
        Session("ELPrint_Where") = ""
        Page.ClientScript.RegisterClientScriptBlock(GetType(wbfrmPrintEL), "MyWin", "<script language=Javascript>window.close();</script>")
    End Sub
    ''' <summary>
    ''' Builds the lookup table in Session("dtCheckNumbers") that fp_AddCheckNumber and
    ''' ItemDataBound read, as the union of two sources: Ref from AP transactions linked directly to
    ''' a log row (type 0), and CheckDetails numbers reached through vendor-bill detail rows (type
    ''' -4).
    ''' </summary>
    Private Function fillCheckNumbers()
        Dim strSQL As String
        Try
            'Get Check Numbers
            'Add'l condition to joined this query for paid apps only
            strSQL = " SELECT Ref as CheckNumber,ExpenseLog.ApTransactionID,ExpenseLog.VendorBillID,ExpenseLog.ELID FROM APTransactionTable INNER Join ExpenseLog on APTransactionTable.APTransactionID = ExpenseLog.ApTransactionID "
            strSQL &= " WHERE TransactionType = " & 0 & " UNION "
            strSQL &= " SELECT  CheckNumber,ExpenseLog.ApTransactionID,ExpenseLog.VendorBillID,ExpenseLog.ELID FROM ((( ExpenseLog "
            strSQL &= " INNER JOIN APTransactionDetails on ExpenseLog.VendorBillID = APTransactionDetails.VendorBillID )"
            strSQL &= " INNER JOIN APTransactionTable on APTransactionDetails.ApTransactionID = APTransactionTable.APTransactionID ) "
            strSQL &= " INNER JOIN CheckDetails on APTransactionTable.CheckID = CheckDetails.CheckID ) "
            strSQL &= " where APTransactionDetails.TransactionType = " & -4
            ' The GROUP BY applies only to the second query, and UNION removes duplicate rows
            ' across both; the tab characters are just whitespace.
            strSQL &= " GROUP By CheckNumber,ExpenseLog.EmployeeID," & vbTab & "ExpenseLog.ApTransactionID," & vbTab & "ExpenseLog.VendorBillID,ExpenseLog.ELID  "

            Session("dtCheckNumbers") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQL, True)
        Catch e As Exception
            ' On failure the error is logged and the session table keeps its previous value.
            gp_LogExceptionHandler(e, False, "")
        End Try
    End Function
End Class
