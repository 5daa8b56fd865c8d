#Region "Option Statements"
Option Explicit On
#End Region

#Region "Imports Directives"
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Reflection
#End Region

Partial Public Class CreditCard
  Inherits BasePage


#Region "Local & Global Variables"

#End Region


#Region "Methods"

  'ReConcile Button Changes here
  Private Sub fp_ReConcile()
    ' Declared outside the Try and started as an empty table so the Finally block can always call
    ' Dispose on it, even when an exception is thrown before the split-entry check replaces it.
    Dim dt_CheckAndUpdateSplitEntryReconciliation As New DataTable
    Try
      Dim dr_CreditCard As DataRow
      Dim accRows() As DataRow
      Dim AccountPaymentTable As DataTable
      Dim ItemsPaymentTable As DataTable
      Dim i As Integer
      Dim sKey As String
      Dim payeeType As String
      ' Only Edit mode rebuilds the detail rows in dt_Discount; for any other mode the code falls
      ' straight through to fp_Save at the end of the Try.
      If (Me.hdnMode.Value = "Edit") Then
        Me.hdnReconcileMode.Value = "Save"
        AccountPaymentTable = New DataTable
        ItemsPaymentTable = New DataTable
        'creating Accounts & Items Table object 
        AddNewAccountRow(False)
        AddNewItemRow(False)

        ' If a ViewState key is missing, the empty table created above is kept, so the loops below
        ' see zero rows rather than Nothing.
        If (Not ViewState("fdt_AccountsSource") Is Nothing) Then
          AccountPaymentTable = CType(ViewState("fdt_AccountsSource"), DataTable)
        End If

        If (Not ViewState("fdt_ItemsSource") Is Nothing) Then
          ItemsPaymentTable = CType(ViewState("fdt_ItemsSource"), DataTable)
        End If

        ' dt_Discount is a field shared with other members; it is replaced only when the session
        ' holds a table, otherwise it keeps whatever it already had.
        If (Session("fdt_ReconcileDetails") IsNot Nothing) Then
          dt_Discount = CType(Session("fdt_ReconcileDetails"), DataTable)
        End If

        ' Maps the hidden payee text to the mdlAP.PayeeType value as a string, e.g. "Vendor"
        ' becomes CStr(mdlAP.PayeeType.Vendor); any other text, including empty, gives "-1".
        payeeType = ""
        If (Me.hdnPayeeType.Value = "Employee") Then
          payeeType = CStr(mdlAP.PayeeType.Employee)
        ElseIf (Me.hdnPayeeType.Value = "Vendor") Then
          payeeType = CStr(mdlAP.PayeeType.Vendor)
        ElseIf (Me.hdnPayeeType.Value = "Client") Then
          payeeType = CStr(mdlAP.PayeeType.Client)
        Else
          payeeType = "-1"
        End If

        '~~ First insert all the Account Details 
        Dim accInsertRows() As DataRow
        ' New account rows (Mode='New') are merged into dt_Discount only when it already has rows,
        ' so an empty session table means no account rows are merged or normalised here.
        If (dt_Discount.Rows.Count > 0) Then
          accInsertRows = AccountPaymentTable.Select("Mode='New'")
          ' For an empty Select result GetUpperBound(0) is -1, so the loop body never runs;
          ' ImportRow copies each row with its values and row state.
          For q As Integer = 0 To accInsertRows.GetUpperBound(0)
            dt_Discount.ImportRow(accInsertRows(q))
          Next
          ' Walks every row, including the account rows just imported, and stamps the header
          ' values from the form onto each one.
          For j As Integer = 0 To dt_Discount.Rows.Count - 1
            Dim dr_JET_Details As DataRow
            dr_JET_Details = dt_Discount.Rows(j)
            ' Deleted rows are skipped because reading their current values throws in ADO.NET.
            If dt_Discount.Rows(j).RowState <> DataRowState.Deleted Then
              'Checking if its a Parent Tax Record 
              If dt_Discount.Rows(j)("TransactionType") IsNot DBNull.Value Then
                ' Parent journal rows are left exactly as they are: type, accounts and amounts
                ' untouched.
                If dt_Discount.Rows(j)("TransactionType") = mdlAP.TransactionType.JRNL_PARENT_ENTRY Then
                  Continue For
                End If
              End If

              ' A detail ID is generated only when the row has none, so existing rows keep their
              ' identity.
              If (dr_JET_Details("APTransDetailID") Is DBNull.Value OrElse dr_JET_Details("APTransDetailID") Is Nothing) Then dr_JET_Details("APTransDetailID") = Guid.NewGuid()

              '~~ New AP Trans ID. 
              dr_JET_Details("APTransactionID") = (Me.hdnAPTransID.Value)

              ' A purchase value of 9 is the charge case; when hdnIsSystem is "-1" the row becomes
              ' PayExpense instead of CCCHARGE, and any other purchase value makes it CCCREDIT.
              ' CDbl throws on non-numeric text, which lands in the outer Catch.
              If (CDbl(Me.rdPurchase.SelectedValue) = 9) Then
                If (Me.hdnIsSystem.Value = "-1") Then
                  dr_JET_Details("TransactionType") = mdlAP.TransactionType.PayExpense
                Else
                  dr_JET_Details("TransactionType") = mdlAP.TransactionType.CCCHARGE
                End If
              Else
                dr_JET_Details("TransactionType") = mdlAP.TransactionType.CCCREDIT
              End If

              dr_JET_Details("Ref") = Me.txtCheckNo.Text.Trim
              dr_JET_Details("PayeeType") = payeeType
              dr_JET_Details("TransactionDate") = Me.txtPaymentDate.Text.Trim
              dr_JET_Details("PayeeID") = (Me.hdnPayeeID.Value)
              dr_JET_Details("isCleared") = 0
              dr_JET_Details("LastUpdated") = Date.UtcNow
              dr_JET_Details("LastUpdatedBy") = Session("gs_UserID")
              dr_JET_Details("CreatedOn") = Date.UtcNow

              ' Moves the amount onto the side that matches the transaction. For a charge, a row
              ' with CreditAccountID=A, CreditAmount=50 and no debit becomes DebitAccountID=A,
              ' DebitAmount=50 with the credit side nulled; ThisAccountID then points at whichever
              ' side is in use.
              If (CDbl(Me.rdPurchase.SelectedValue) = 9) Then
                If (dr_JET_Details("DebitAccountID") Is DBNull.Value) Then
                  dr_JET_Details("DebitAccountID") = dr_JET_Details("CreditAccountID")
                  dr_JET_Details("DebitAmount") = dr_JET_Details("CreditAmount")
                  dr_JET_Details("CreditAccountID") = DBNull.Value
                  dr_JET_Details("CreditAmount") = DBNull.Value
                End If
                dr_JET_Details("ThisAccountID") = dr_JET_Details("DebitAccountID")
              Else
                If (dr_JET_Details("CreditAccountID") Is DBNull.Value) Then
                  dr_JET_Details("CreditAccountID") = dr_JET_Details("DebitAccountID")
                  dr_JET_Details("CreditAmount") = dr_JET_Details("DebitAmount")
                  dr_JET_Details("DebitAccountID") = DBNull.Value
                  dr_JET_Details("DebitAmount") = DBNull.Value
                End If
                dr_JET_Details("ThisAccountID") = dr_JET_Details("CreditAccountID")
              End If
              dr_JET_Details = Nothing
            End If
          Next
        End If

        ' sKey collects the original ItemRecordIDs of deleted item rows as a list: SQL gives
        ' 'id1','id2', other providers give {guid {id1}},{guid {id2}}.
        sKey = ""
        'insert Items Table Value
        If (ItemsPaymentTable.Rows.Count > 0) Then
          For i = 0 To ItemsPaymentTable.Rows.Count - 1

            ' Deleted rows can only be read through DataRowVersion.Original, which is why every
            ' lookup in this branch passes it.
            If (ItemsPaymentTable.Rows(i).RowState = DataRowState.Deleted) Then
              accRows = dt_Discount.Select("ItemRecordID = '" + ItemsPaymentTable.Rows(i)("ItemRecordID", DataRowVersion.Original).ToString + "'")
              If (Session("gs_DataProvider").ToUpper = "SQL") Then
                If (sKey = "") Then
                  sKey = "'" & ItemsPaymentTable.Rows(i)("ItemRecordID", DataRowVersion.Original).ToString & "'"
                Else
                  sKey = sKey & ",'" & ItemsPaymentTable.Rows(i)("ItemRecordID", DataRowVersion.Original).ToString & "'"
                End If
              Else
                If (sKey = "") Then
                  sKey = "{guid {" & ItemsPaymentTable.Rows(i)("ItemRecordID", DataRowVersion.Original).ToString & "}}"
                Else
                  sKey = sKey & ",{guid {" & ItemsPaymentTable.Rows(i)("ItemRecordID", DataRowVersion.Original).ToString & "}}"
                End If
              End If
            Else
              ' Concatenating "" turns DBNull into an empty string, so a null or blank account
              ' falls back to the session's default expense account.
              If (ItemsPaymentTable.Rows(i)("Account") & "" = "") Then
                ItemsPaymentTable.Rows(i)("Account") = System.Web.HttpContext.Current.Session("cDefaultExpenseAccount")
              End If



              ' Finds a detail row to merge into: same account number (text before the first "."),
              ' HasTE=-1 and the same ClassID with null treated as '', or the same VendorBillID.
              ' For Account "6100.Supplies" the filter compares ThisAccountID with '6100'.
              accRows = dt_Discount.Select("(ThisAccountID = '" & ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim & "' AND HasTE=-1 AND (ISNULL(ClassID,'')= '" & ItemsPaymentTable.Rows(i)("ClassID").ToString & "'  )) OR VendorBillID='" & ItemsPaymentTable.Rows(i)("VendorBillID").ToString & "' ")

              ' No match creates a new detail row; otherwise the first match is updated and the
              ' item amount is added to it.
              If (accRows.Length = 0) Then

                dr_CreditCard = dt_Discount.NewRow

                dr_CreditCard("APTransDetailID") = Guid.NewGuid()
                dr_CreditCard("APTransactionID") = Me.hdnAPTransID.Value
                dr_CreditCard("TransactionDate") = Me.txtPaymentDate.Text

                ' For system entries the vendor bill is found through ExpenseLog using the item's
                ' ItemRecordID, then its APAccountID; the ID literal is formatted per provider,
                ' {guid {..}} for JET and '{..}' otherwise.
                If (Me.hdnIsSystem.Value = "-1") Then
                  'Expense created from Expense Log Module. 
                  Dim strquery, strBillID As String
                  strBillID = ""
                  strquery = "select VendorBillID from ExpenseLog where ELID="
                  If UCase(System.Web.HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strquery = strquery + " {guid {" + ItemsPaymentTable.Rows(i)("ItemRecordID").ToString + "}}"
                  Else
                    strquery = strquery + " '{" + ItemsPaymentTable.Rows(i)("ItemRecordID").ToString + "}'"
                  End If
                  ' Both lookups run through the OleDb connection held in Session("cnGlobal").
                  strBillID = CType(mdlGDataAccess.gf_ExecuteQueryScalar(strquery, CType(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection)), String)

                  dr_CreditCard("VendorBillID") = strBillID

                  'Get the Debit Amount Account ID from the Vendor Bill
                  Dim strExpenseAcctID As String = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT APAccountID " & _
                                                                                        " FROM VendorBill" & _
                                                                                        " WHERE VendorBillID=" & IIf(Session("gs_DataProvider").ToUpper = "JET", ("{guid {" + dr_CreditCard("VendorBillID").ToString + "}}"), ("'" + dr_CreditCard("VendorBillID").ToString + "'")), CType(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection))

                  dr_CreditCard("DebitAccountID") = strExpenseAcctID
                  dr_CreditCard("ThisAccountID") = strExpenseAcctID

                  dr_CreditCard("AccountLineID") = Me.hdnPayeeID.Value
                  dr_CreditCard("AccountLineIDType") = payeeType
                Else
                  dr_CreditCard("VendorBillID") = DBNull.Value
                End If

                ' This block runs after the system lookup, so the account IDs it writes replace
                ' the APAccountID set above.
                If (CDbl(Me.rdPurchase.SelectedValue) = 9) Then
                  dr_CreditCard("TransactionType") = mdlAP.TransactionType.CCCHARGE
                  If (ItemsPaymentTable.Rows(i)("Account").ToString = "") Then
                    dr_CreditCard("DebitAccountID") = System.Web.HttpContext.Current.Session("cDefaultExpenseAccount")
                    dr_CreditCard("ThisAccountID") = System.Web.HttpContext.Current.Session("cDefaultExpenseAccount")
                  Else
                    dr_CreditCard("DebitAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                    dr_CreditCard("ThisAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then
                    dr_CreditCard("DebitAmount") = ItemsPaymentTable.Rows(i)("ItemAmount").ToString
                  End If
                  dr_CreditCard("CreditAccountID") = DBNull.Value
                  dr_CreditCard("CreditAmount") = DBNull.Value
                Else
                  dr_CreditCard("TransactionType") = mdlAP.TransactionType.CCCREDIT
                  If (ItemsPaymentTable.Rows(i)("Account").ToString = "") Then
                    dr_CreditCard("CreditAccountID") = System.Web.HttpContext.Current.Session("cDefaultExpenseAccount")
                    dr_CreditCard("ThisAccountID") = System.Web.HttpContext.Current.Session("cDefaultExpenseAccount")
                  Else
                    dr_CreditCard("CreditAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                    dr_CreditCard("ThisAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then
                    dr_CreditCard("CreditAmount") = ItemsPaymentTable.Rows(i)("ItemAmount").ToString
                  End If
                  dr_CreditCard("DebitAccountID") = DBNull.Value
                  dr_CreditCard("DebitAmount") = DBNull.Value
                End If

                dr_CreditCard("Ref") = Me.txtCheckNo.Text


                If txtPayee.Text IsNot Nothing Then
                  dr_CreditCard("PayeeType") = payeeType
                  dr_CreditCard("PayeeID") = (Me.hdnPayeeID.Value)
                End If
                dr_CreditCard("isCleared") = 0
                dr_CreditCard("TransactionMemo") = DBNull.Value
                dr_CreditCard("DueDate") = DBNull.Value
                dr_CreditCard("LastUpdated") = Date.UtcNow
                dr_CreditCard("LastUpdatedBy") = Session("gs_UserID")
                dr_CreditCard("CreatedOn") = Date.UtcNow
                ' HasTE=-1 lets later items with the same account and class match this row in the
                ' Select above, so their amounts accumulate on it instead of creating new rows.
                dr_CreditCard("HasTE") = -1
                dr_CreditCard("ClassID") = ItemsPaymentTable.Rows(i)("ClassID")
                dt_Discount.Rows.Add(dr_CreditCard)

              Else
                ' BeginEdit/EndEdit bracket all changes to the matched row so they are applied as
                ' one edit.
                dr_CreditCard = accRows(0)
                dr_CreditCard.BeginEdit()
                If txtPayee.Text IsNot Nothing Then
                  dr_CreditCard("PayeeType") = payeeType
                  dr_CreditCard("PayeeID") = (Me.hdnPayeeID.Value)
                End If
                ' For a charge the existing row's own TransactionType decides: PayExpense rows
                ' keep their debit account and amount, others are set from the item.
                If (CDbl(Me.rdPurchase.SelectedValue) = 9) Then
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then
                    dr_CreditCard("DebitAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then dr_CreditCard("ThisAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                  If (Me.hdnIsSystem.Value = "-1") Then
                    dr_CreditCard("AccountLineID") = DBNull.Value
                    dr_CreditCard("AccountLineIDType") = DBNull.Value
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then
                    ' The amount accumulates through late-bound addition: an existing DebitAmount
                    ' of 40 plus item text "25" gives 65.
                    dr_CreditCard("DebitAmount") = dr_CreditCard("DebitAmount") + ItemsPaymentTable.Rows(i)("ItemAmount").ToString
                  End If
                  dr_CreditCard("CreditAccountID") = DBNull.Value
                  dr_CreditCard("CreditAmount") = DBNull.Value
                Else
                  ' The type set here is temporary and only gates the two writes below; it is
                  ' overwritten with CCCREDIT at the end. With purchase value 10 the credit
                  ' account and amount are updated; with other values they are left unchanged.
                  If (CDbl(Me.rdPurchase.SelectedValue) = 10) Then
                    dr_CreditCard("TransactionType") = mdlAP.TransactionType.CCCHARGE
                  Else
                    dr_CreditCard("TransactionType") = mdlAP.TransactionType.PayExpense
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then
                    dr_CreditCard("CreditAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then dr_CreditCard("ThisAccountID") = ItemsPaymentTable.Rows(i)("Account").ToString.Split(".")(0).Trim
                  If (Me.hdnIsSystem.Value = "-1") Then
                    dr_CreditCard("AccountLineID") = DBNull.Value
                    dr_CreditCard("AccountLineIDType") = DBNull.Value
                  End If
                  If (dr_CreditCard("TransactionType") <> mdlAP.TransactionType.PayExpense) Then
                    dr_CreditCard("CreditAmount") = dr_CreditCard("CreditAmount") + ItemsPaymentTable.Rows(i)("ItemAmount").ToString
                  End If
                  dr_CreditCard("DebitAccountID") = DBNull.Value
                  dr_CreditCard("DebitAmount") = DBNull.Value
                  dr_CreditCard("TransactionType") = mdlAP.TransactionType.CCCREDIT
                End If
                dr_CreditCard("LastUpdated") = Date.UtcNow
                dr_CreditCard("LastUpdatedBy") = Session("gs_UserID")

                dr_CreditCard("HasTE") = -1
                dr_CreditCard("ClassID") = ItemsPaymentTable.Rows(i)("ClassID")
                dr_CreditCard.EndEdit()
              End If

            End If

          Next
        End If
        ' bCancel is read immediately after this call, so the value it holds afterwards decides
        ' whether discrepancies are written, the save is skipped or the save goes ahead.
        dt_CheckAndUpdateSplitEntryReconciliation = mdlAP.gf_CheckAndUpdateSplitEntryRenconciliation(dt_Discount, bCancel, Me.hdnAPTransID.Value, "Confirmation")

        If (System.Web.HttpContext.Current.Session("bMsgShown") = True) Then System.Web.HttpContext.Current.Session("bMsgShown") = False

        ' Each returned row records one reconciliation discrepancy. A True bCancel leaves before
        ' fp_Save, so nothing is saved; any other bCancel value, including UseDefault, falls
        ' through to the save.
        If dt_CheckAndUpdateSplitEntryReconciliation.Rows.Count > 0 AndAlso bCancel = TriState.False Then
          For Each row As DataRow In dt_CheckAndUpdateSplitEntryReconciliation.Rows
            mdlAP.gp_UpdateReconDiscrepancy(row("ReconID").ToString, row.Item("ChangeType"), row("APDetailID").ToString, row.Item("NewAmount"), row.Item("OriginalAmount"))
          Next row
        ElseIf bCancel = TriState.True Then
          Exit Sub
        End If
      End If
      ' Runs both for non-Edit modes and after the Edit preparation above.
      fp_Save()
    Catch ex As Exception
      ' Exceptions are logged and not rethrown; an exception before this point means fp_Save does
      ' not run.
      mdlGProc.gp_LogExceptionHandler(ex, False, "")
    Finally
      dt_CheckAndUpdateSplitEntryReconciliation.Dispose()
    End Try
  End Sub

  'Called through Init - Security Settings are defined here
  Private Sub fp_GetCreditCardSecurity()
    ' PermissionCtr starts at 0 and indexes Permissions as each digit is read.
    Dim PermissionCtr As Short
    ' Permissions(4) has five slots, indexes 0 to 4, each preset to 1 (the string "1" converted to
    ' Byte).
    Dim Permissions(4) As Byte, UserPermissionString As String
    Dim StartCtr As Integer = 0
    Dim Ctr As Short
    For Ctr = StartCtr To Permissions.Length - 1
      Permissions(Ctr) = "1"
    Next

    ' Everything is allowed by default; flags are narrowed only when security is on and the user
    ' is not SUPERVISOR.
    Session("AllowRead_CreditCard") = True
    Session("AllowAddNew_CreditCard") = True
    Session("AllowUpdate_CreditCard") = True
    Session("AllowDelete_CreditCard") = True

    Try
      If CBool(Session("gb_SecurityOn") = True And Session("gs_UserID").ToString().ToUpper <> "SUPERVISOR") Then
        UserPermissionString = mdlGProc.gf_GetSecuritySettings(mdlGProc.PageNumber.CreditCard, Session("gs_UserID"), Session("cnGlobal"), True, False)

        ' An empty field between pipes counts as 1. Repeated because overlapping runs need several
        ' passes: "|||" becomes "|1||" after one pass and "|1|1|" after two.
        UserPermissionString = UserPermissionString.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        ' Drops the leading pipe and the last character: "|0|1|1|" (length 7) becomes Mid(s, 2, 5)
        ' = "0|1|1".
        If Left(UserPermissionString, 1) = "|" Then UserPermissionString = Mid(UserPermissionString, 2, UserPermissionString.Length - 2)

        ' Stepping by 2 reads one single-character digit per field: "0|1|1" gives 0, 1, 1. Digits
        ' beyond the fifth throw on the array index and are swallowed by the inner Catch blocks.
        For Ctr = StartCtr To Len(Trim(UserPermissionString)) - 1 Step 2
          Try
            Permissions(PermissionCtr) = "1"
          Catch
          End Try
          Try 'permission is greater than 0 if user has any kind of read/write privileges
            Permissions(PermissionCtr) = UserPermissionString.Substring(Ctr, 1)
          Catch
          End Try

          PermissionCtr = PermissionCtr + 1
        Next Ctr
        ' A Byte value of 0 denies the right; the read flag is copied to the Main key as well.
        If Permissions(0) = 0 Then Session("AllowRead_CreditCard") = False
        Session("AllowRead_CreditCardMain") = Session("AllowRead_CreditCard")

        If Session("AllowRead_CreditCard") = False Then
          Me.MaintainScrollPositionOnPostBack = False
          ' Response.End ends the request by raising ThreadAbortException, so the Catch below also
          ' runs and clears every flag before the request stops.
          Response.Write(mdlGProc.gs_SecurityPermissionMessage) : Response.End()
        End If

        If Permissions(1) = 0 Then Session("AllowAddNew_CreditCard") = False
        If Permissions(2) = 0 Then Session("AllowUpdate_CreditCard") = False
        If Permissions(3) = 0 Then Session("AllowDelete_CreditCard") = False
      End If
    Catch ex As Exception
      ' Any failure while reading permissions denies all rights for this page.
      Session("AllowRead_CreditCard") = False
      Session("AllowRead_CreditCardMain") = False
      Session("AllowAddNew_CreditCard") = False
      Session("AllowUpdate_CreditCard") = False
      Session("AllowDelete_CreditCard") = False
      mdlGProc.gp_LogExceptionHandler(ex, False, "")
    End Try
  End Sub
#End Region

End Class
