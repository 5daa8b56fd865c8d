' Turns the invoices ticked in the review grid into report selection formulas and, in print mode,
' stamps each invoice's print time and sends each group of invoices to its invoice template.
' fp_PreviewPrint walks the grid rows and looks up each ticked row in the session table "dtIR". It
' files the row's invoice number into a formula for its contract type, a void group, or a custom
' template slot, and also adds it to one combined plain filter. After the loop, the print branch
' calls fp_PrintBillsActual once per non-empty group: typed groups first, then voids, then custom
' templates in the order they were first met. fp_SetPrintedFlagsandRetreiveFormula is the entry
' point for print mode, and the two helper functions read the same grid checkboxes.
Imports System.Data
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports BQAccounting2017.Utilities
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Web
Imports System.IO.Directory
Imports System.Windows.Forms
Imports BQTimeLock2017Netx64
Imports System.Net.Mail
Imports System.IO.File

Partial Public Class InvReview
    Inherits BasePage

    ''' <summary>
    ''' Counts the rows whose "chkSelected" box in the second cell is ticked, visiting every grid
    ''' item once; an empty grid gives 0.
    ''' </summary>
    Private Function fp_getGridSelectedItemsCount() As Integer
        ' Purpose : Returns the Count of Checked Items
        '
        ' Added By    Reason
        ' 39.30.64    Redmine# 318 : New feature request 
        ' -------------------------------------------------------
        Try
            Dim ln_SelectedItemCount As Integer = 0
            For i As Integer = 0 To gridIR.Items.Count - 1
                ' FindControl gives Nothing when a row lacks the checkbox, and reading Checked on
                ' Nothing throws, which the Catch turns into 0 for the whole count rather than a
                ' partial count.
                Dim chkBox As CheckBox = DirectCast(gridIR.Items(i).Cells(1).FindControl("chkSelected"), CheckBox)
                If chkBox.Checked Then
                    ln_SelectedItemCount += 1
                End If
            Next

            Return ln_SelectedItemCount
        Catch VbExcpt As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs the shared preview/print routine in print mode, so LastPrintedOn stamps are written and
    ''' the grouped bills are sent to their templates; the formulas stay local to that routine.
    ''' </summary>
    Private Sub fp_SetPrintedFlagsandRetreiveFormula()
        fp_PreviewPrint("PRINT")
    End Sub

    ''' <summary>
    ''' Answers whether any ticked row is marked void; the result is False both when no ticked row
    ''' is void and when no grid row is selected, and True when the check fails with an error.
    ''' </summary>
    Private Function ff_IsVoidInvoice() As Boolean
        ' Returns True if any selected Invoice is a Void.
        Dim lb_IsVoid As Boolean

        'Check To See if Void
        Try
            ' SelectedIndex is the grid's own selected row, separate from the checkboxes; with
            ' none, the user is warned and Exit Try returns the default False.
            If gridIR.SelectedIndex = -1 Then
                Alert.Show("Please select a row.", "", False, "", Me.Page.Title)
                Exit Try
            End If
            ' Only ticked rows count; the first ticked row with "chkIsVoid" set leaves the Try at
            ' once with True, skipping the reset to False below.
            For i As Integer = 0 To gridIR.Items.Count - 1
                If Not CType(gridIR.Items(i).FindControl("chkSelected"), CheckBox).Checked Then
                    Continue For
                End If
                If CType(gridIR.Items(i).FindControl("chkIsVoid"), CheckBox).Checked = True Then
                    lb_IsVoid = True
                    Exit Try
                End If
            Next
            ' Reached only when the loop finds no ticked void row.
            lb_IsVoid = False
        Catch VbExcpt As Exception
            ' Any exception, such as a row without one of the checkboxes, is reported as a void.
            lb_IsVoid = True
        End Try
        Return lb_IsVoid
    End Function

    ''' <summary>
    ''' Builds selection formulas for every ticked invoice and, when PreviewOrPrint is "PRINT",
    ''' stamps and prints them; any other value only builds them within this method. Each group
    ''' formula chains "{Table.TransactionInvNum} = 'n' AND IsNull({Table.PayID})" terms with " or
    ''' (...)", so only transaction lines without a PayID are picked. For example, Hourly invoices
    ''' 1001 then 1002 give "{TransactionTable.TransactionInvNum} = '1001' AND
    ''' IsNull({TransactionTable.PayID}) or ({TransactionTable.TransactionInvNum} = '1002' AND
    ''' IsNull({TransactionTable.PayID}))".
    ''' </summary>
    Private Sub fp_PreviewPrint(ByVal PreviewOrPrint As String)
        Dim lastIndex, i As Integer
        Dim lb_IsValidInvoice As Boolean
        Dim lb_SendBill As Integer
        Dim max As Integer
        Dim ls_EmailFlag As String = ""
        Dim ls_InvNum As String = ""
        ' Parallel slot arrays for custom templates: lq_cust2(k) holds a trimmed template file
        ' name and lq_cust(k) the formula for the invoices using that file. Slots are filled from
        ' 1 upward, slot 0 is never filled, and the print loop stops at the first empty formula.
        Dim lq_cust() As String = New String(200) {}
        Dim lq_cust2() As String = New String(200) {}

        ' One formula per standard contract type, each over TransactionTable; an empty string
        ' means no ticked invoice fell into that group, and the group is then not printed.
        Dim ls_SelectionFormulaFixed As String = ""
        Dim ls_SelectionFormulaHNTE As String = ""
        Dim ls_SelectionFormulaHourly As String = ""
        Dim ls_selectionFormulaJoint As String = ""
        Dim ls_SelectionFormulaMarketing As String = ""
        Dim ls_SelectionFormulaOverhead As String = ""
        Dim ls_SelectionFormulaPercentage As String = ""
        Dim ls_SelectionFormulaRecurring As String = ""
        Dim ls_SelectionFormulaRNTEST As String = ""
        Dim ls_SelectionFormulaCostPlus As String = ""
        ' Plain filter of the form "TransactionInvNum = 'n' or ..." that gets every invoice placed
        ' in any group, whatever its type; it is built alongside the group formulas.
        Dim ls_SelectionFormula As String = ""

        Dim ls_TransactionID As String = ""
        ' Void groups select from TransactionArchive instead of TransactionTable, and each is
        ' printed with its own void template after the loop.
        Dim ls_reports_void As String = ""
        Dim ls_reports_void_manual As String = ""
        Dim ls_reports_void_latefee As String = ""
        Dim ls_reports_void_fixed As String = ""
        Dim ls_reports_void_joint As String = ""
        Dim ls_reports_void_hourly As String = ""
        Dim ls_reports_void_costplus As String = ""
        Dim ls_REPORTS_CUSTOMVOIDINV As String = ""
        Dim ls_reports_void_expense As String = ""
        Dim ls_reports_void_percentage As String = ""

        ' Per-row values copied from the session row; each is reassigned on every ticked row.
        Dim ls_TransID As String = ""
        Dim ls_TransactionJointInv As String = ""
        Dim ls_ProjectConType As String = ""
        Dim ls_InvType As String = ""
        Dim ls_IsManualInv As String = ""
        Dim ls_IsLateFeeInvoice As String = ""
        Dim ls_InvFile As String = ""
        Dim ls_TransactionInvSendBill As String = ""

        Dim dr As DataRow()

        ' Visits every grid row in display order and skips unticked rows, so invoice numbers
        ' inside each formula follow the grid order.
        For i = 0 To gridIR.Items.Count - 1
            Dim chkBox As CheckBox = DirectCast(gridIR.Items(i).FindControl("chkSelected"), CheckBox)
            If chkBox.Checked = True Then
                ' After the loop, lastIndex holds the ItemIndex of the last ticked row.
                lastIndex = gridIR.Items(i).ItemIndex
                ' The 28th cell's text is the row key, matched against the "Row" column of the
                ' DataTable kept in Session("dtIR"); dr(0) is the first match, so the key must
                ' match at least one row.
                dr = CType(Session("dtIR"), DataTable).Select("Row=" & gridIR.Items(i).Cells(27).Text)

                ' START : Code added for Print By Invoice Number
                ls_TransID = dr(0)("TransactionID")
                ' These columns are assigned straight to strings, so for every ticked row they are
                ' expected to be present and not null.
                ls_TransactionJointInv = dr(0)("TransactionJointInv")
                ls_ProjectConType = dr(0)("ProjectConType")
                ls_InvType = dr(0)("InvType")
                ' END : Code added for Print By Invoice Number

                ls_EmailFlag = dr(0)("EmailFlag")

                ' When fb_ProcessAndPrint is True, every ticked row uses the single invoice number
                ' in Session("IR_InvNum") instead of its own "Inv#" value.
                If fb_ProcessAndPrint = True Then
                    ls_InvNum = Session("IR_InvNum")
                Else
                    ls_InvNum = dr(0)("Inv#")
                End If

                ls_IsManualInv = dr(0)("IsManualInv")
                ls_IsLateFeeInvoice = dr(0)("IsLateFeeInvoice")
                ls_InvFile = dr(0)("InvFile")
                ls_EmailFlag = dr(0)("EmailFlag")

                ls_TransactionInvSendBill = dr(0)("TransactionInvSendBill")
                '/* Purpose: V1-518 Analyzing & Fixing the errors found in WS 2017 testing 23_08 , S.No: 2 */
                If ls_TransactionInvSendBill = "Y" Then
                    lb_SendBill = -1
                End If

                ' The string is compared with -1 as a number, so "-1" matches; a late-fee invoice
                ' is marked for sending unless its send-bill code is "B". lb_SendBill is never
                ' reset in the loop, so once it is -1 it stays -1 for the later rows of this call.
                If Not ls_TransactionInvSendBill = "B" And ls_IsLateFeeInvoice = -1 Then
                    lb_SendBill = -1
                End If
                ' The email flag is also compared as a number, so the invoice counts as valid when
                ' it is marked for sending and its email flag is anything but 0; lb_IsValidInvoice
                ' is only ever set to True.
                If lb_SendBill = -1 And Not ls_EmailFlag = 0 Then
                    lb_IsValidInvoice = True
                End If

                ' A joint invoice ("-1") is filed under "JOINT" whatever contract type the row
                ' had. Through ls_TempVoidType, this holds for voids too.
                If ls_TransactionJointInv = "-1" Then
                    ls_ProjectConType = "JOINT"
                End If

                ' A blank contract type forces the standard path even if the row says custom. The
                ' row then matches no named case and lands in the fixed group, or in the general
                ' void group when voided and not manual.
                If VB.Trim(UCase(ls_ProjectConType)) = "" Then
                    ls_InvType = "STANDARD"
                End If


                ' Keeps the contract type from before the void override, so void rows can still be
                ' split by type; it starts empty for each row.
                Dim ls_TempVoidType As String = ""
                ' The invoice type is upper-cased before matching, so "standard" and "Standard"
                ' both match. Rows whose type is neither STANDARD nor CUSTOM join no formula,
                ' though in print mode their print stamp is still written.
                Select Case UCase(ls_InvType)
                    Case "STANDARD"
                        ' A ticked void box replaces the contract type with "Void" for this row
                        ' only, which sends the row to the archive-based void groups.
                        If CType(gridIR.Items(i).FindControl("ChkIsVoid"), CheckBox).Checked = True Then
                            ls_TempVoidType = ls_ProjectConType
                            ls_ProjectConType = "Void"
                        End If
                        ' Contract types are matched exactly, including case, so a type spelled
                        ' differently from every case label drops into the Case Else fixed group.
                        Select Case ls_ProjectConType

                            ' Each type case takes the same two steps: append to its own group
                            ' formula, then append to the combined plain filter. The first term
                            ' has no parentheses; later terms are wrapped and joined with " or ".
                            Case "JOINT"
                                If ls_selectionFormulaJoint = "" Then
                                    ls_selectionFormulaJoint = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_selectionFormulaJoint = ls_selectionFormulaJoint & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ' Plain filter form without table braces or the PayID check;
                                    ' after two invoices it reads "TransactionInvNum = '1001' or
                                    ' TransactionInvNum = '1002'".
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            Case "Hourly"
                                If ls_SelectionFormulaHourly = "" Then
                                    ls_SelectionFormulaHourly = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaHourly = ls_SelectionFormulaHourly & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            ' Both cost-plus types share one group and one template key.
                            Case "Cost + Percentage", "Cost + Fixed Fee"
                                If ls_SelectionFormulaCostPlus = "" Then
                                    ls_SelectionFormulaCostPlus = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaCostPlus = ls_SelectionFormulaCostPlus & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            Case "Hourly Not to Exceed"
                                If ls_SelectionFormulaHNTE = "" Then
                                    ls_SelectionFormulaHNTE = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaHNTE = ls_SelectionFormulaHNTE & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            Case "Marketing"
                                If ls_SelectionFormulaMarketing = "" Then
                                    ls_SelectionFormulaMarketing = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaMarketing = ls_SelectionFormulaMarketing & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            Case "Overhead"
                                If ls_SelectionFormulaOverhead = "" Then
                                    ls_SelectionFormulaOverhead = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaOverhead = ls_SelectionFormulaOverhead & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            Case "Percentage"
                                If ls_SelectionFormulaPercentage = "" Then
                                    ls_SelectionFormulaPercentage = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaPercentage = ls_SelectionFormulaPercentage & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            ' The three recurring types share one group; "Recurring With Cap" has
                            ' a separate group of its own.
                            Case "Recurring", "Recurring + Expense", "Recurring + Hourly"
                                If ls_SelectionFormulaRecurring = "" Then
                                    ls_SelectionFormulaRecurring = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaRecurring = ls_SelectionFormulaRecurring & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            ' This group is printed later under the name "RNTE" with the template
                            ' key "ls_REPORTS_RNTEINV".
                            Case "Recurring With Cap"
                                If ls_SelectionFormulaRNTEST = "" Then
                                    ls_SelectionFormulaRNTEST = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaRNTEST = ls_SelectionFormulaRNTEST & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            Case "Void"
                                ' Manual voids go to one late-fee group or one ordinary group whatever their contract type.
                                ' Other voids split by the contract type saved before the
                                ' override, and types not listed fall to the general void group.
                                If ls_IsManualInv = "-1" Then
                                    ' Compared as a number, so any late-fee value other than 0
                                    ' sends the manual void to the finance-charge group.
                                    If ls_IsLateFeeInvoice <> 0 Then
                                        If ls_reports_void_latefee = "" Then
                                            ls_reports_void_latefee = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                        Else
                                            ls_reports_void_latefee = ls_reports_void_latefee & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                        End If
                                    ElseIf ls_reports_void_manual = "" Then
                                        ls_reports_void_manual = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                    Else
                                        ls_reports_void_manual = ls_reports_void_manual & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                    End If
                                Else
                                    ' Uses the type saved before the override; "JOINT" here also
                                    ' covers joint invoices renamed at the top of the row.
                                    Select Case ls_TempVoidType
                                        Case "Fixed"
                                            If ls_reports_void_fixed = "" Then
                                                ls_reports_void_fixed = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                            Else
                                                ls_reports_void_fixed = ls_reports_void_fixed & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case "JOINT"
                                            If ls_reports_void_joint = "" Then
                                                ls_reports_void_joint = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"

                                            Else
                                                ls_reports_void_joint = ls_reports_void_joint & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case "Hourly"
                                            If ls_reports_void_hourly = "" Then
                                                ls_reports_void_hourly = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"

                                            Else
                                                ls_reports_void_hourly = ls_reports_void_hourly & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case "Cost + Percentage", "Cost + Fixed Fee"
                                            If ls_reports_void_costplus = "" Then
                                                ls_reports_void_costplus = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"

                                            Else
                                                ls_reports_void_costplus = ls_reports_void_costplus & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        ' Types without their own void template, such as
                                        ' "Marketing", "Overhead", "Percentage", "Hourly Not to
                                        ' Exceed" and the recurring types, join the general void
                                        ' group.
                                        Case Else
                                            If ls_reports_void = "" Then
                                                ls_reports_void = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"

                                            Else
                                                ls_reports_void = ls_reports_void & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                    End Select
                                End If

                                ' Voided invoices still join the combined plain filter, so it
                                ' lists live and archived invoice numbers together.
                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If


                            ' Everything not matched above, including "Fixed" and blank types,
                            ' goes to the fixed group.
                            Case Else
                                If ls_SelectionFormulaFixed = "" Then
                                    ls_SelectionFormulaFixed = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                Else
                                    ls_SelectionFormulaFixed = ls_SelectionFormulaFixed & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                        End Select

                    ' Custom invoices are grouped by their template file rather than by contract
                    ' type. Voids are the exception: they reuse the same void groups as standard
                    ' invoices.
                    Case "CUSTOM"
                        If CType(gridIR.Items(i).FindControl("ChkIsVoid"), CheckBox).Checked = True Then
                            ls_TempVoidType = ls_ProjectConType
                            ls_ProjectConType = "Void"
                        End If
                        Select Case ls_ProjectConType

                            ' Custom voids follow the same split as standard voids: manual ones by
                            ' their late-fee value, the others by the saved contract type.
                            Case "Void"

                                ' Manual custom voids land in the same late-fee and manual groups
                                ' as standard ones, and in addition record their void template
                                ' path in session.
                                If ls_IsManualInv = "-1" Then '(Manual Void Invoice)

                                    If ls_IsLateFeeInvoice <> 0 Then
                                        If ls_reports_void_latefee = "" Then
                                            ls_reports_void_latefee = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                        Else
                                            ls_reports_void_latefee = ls_reports_void_latefee & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                        End If
                                    ElseIf ls_reports_void_manual = "" Then
                                        ls_reports_void_manual = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                    Else
                                        ls_reports_void_manual = ls_reports_void_manual & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                    End If

                                    ' A zero late-fee value picks the manual void template, and
                                    ' any other value the finance charge void template, matching
                                    ' the group just filled.
                                    If ls_IsLateFeeInvoice = 0 Then
                                        ls_REPORTS_CUSTOMVOIDINV = "Manual Invoices\Manual Void Invoice.rpc"
                                    Else
                                        ls_REPORTS_CUSTOMVOIDINV = "Manual Invoices\Finance Charge Void Invoice.rpc"
                                    End If

                                    ' Each manual custom void overwrites this value, so after the
                                    ' loop it names the template of the last such row.
                                    Session("IR_ProjectInvoiceFile") = ls_REPORTS_CUSTOMVOIDINV
                                Else

                                    ' Non-manual custom voids use the saved contract type exactly
                                    ' as the standard branch does, so the same five void groups
                                    ' receive them.
                                    Select Case ls_TempVoidType
                                        Case "Fixed"
                                            If ls_reports_void_fixed = "" Then
                                                ls_reports_void_fixed = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                            Else
                                                ls_reports_void_fixed = ls_reports_void_fixed & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case "JOINT"
                                            If ls_reports_void_joint = "" Then
                                                ls_reports_void_joint = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                            Else
                                                ls_reports_void_joint = ls_reports_void_joint & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case "Hourly"
                                            If ls_reports_void_hourly = "" Then
                                                ls_reports_void_hourly = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                            Else
                                                ls_reports_void_hourly = ls_reports_void_hourly & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case "Cost + Percentage", "Cost + Fixed Fee"
                                            If ls_reports_void_costplus = "" Then
                                                ls_reports_void_costplus = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                            Else
                                                ls_reports_void_costplus = ls_reports_void_costplus & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                        Case Else
                                            If ls_reports_void = "" Then
                                                ls_reports_void = "{TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID})"
                                            Else
                                                ls_reports_void = ls_reports_void & " or ({TransactionArchive.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionArchive.PayID}))"
                                            End If
                                    End Select
                                End If

                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                            ' Non-void custom rows are placed by template file: the first such row
                            ' claims slot 1, and each later row searches the filled slots for its
                            ' file name. With files A, B, A in turn, lq_cust2 ends as A, B; the
                            ' first and third invoice numbers go into lq_cust(1) and the second
                            ' into lq_cust(2).
                            Case Else
                                ' max is 0 only before the first custom row of this call; after
                                ' that it always holds a slot number of at least 1.
                                If max = 0 Then
                                    max = 1
                                    lq_cust2(1) = VB.Trim(ls_InvFile)
                                Else
                                    ' Reset so the search always starts from slot 1.
                                    max = 1
                                    Dim s_untrimmed_current As String
                                    s_untrimmed_current = "DUMMY"
                                    ' Scans from slot 1 until it reads an empty slot or a slot
                                    ' equal to this row's file; either way the loop ends with max
                                    ' one past the slot wanted. For file B with only A in slot 1,
                                    ' it reads A (no match, max 2), then "" (max 3), and stepping
                                    ' back gives slot 2, the first free one.
                                    While Not s_untrimmed_current = ""
                                        s_untrimmed_current = VB.Trim(lq_cust2(max))

                                        ' Both sides are trimmed, so file names that differ only
                                        ' by surrounding spaces share a slot.
                                        If s_untrimmed_current = VB.Trim(ls_InvFile) Then
                                            s_untrimmed_current = ""
                                        End If
                                        max = max + 1
                                    End While
                                    ' Steps back to the matching slot or the first empty one;
                                    ' writing the name there again leaves a matching slot
                                    ' unchanged and claims an empty slot for a new file.
                                    max = max - 1
                                    lq_cust2(max) = VB.Trim(ls_InvFile)
                                End If

                                ' Same first-term and or-term rule as the typed groups, applied to
                                ' the slot chosen above, so each template's formula lists only the
                                ' invoices using that file.
                                If Not lq_cust(max) = "" Then
                                    lq_cust(max) = lq_cust(max) & " or ({TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID}))"
                                Else
                                    lq_cust(max) = "{TransactionTable.TransactionInvNum} = '" & ls_InvNum & "'" & " AND IsNull({TransactionTable.PayID})"
                                End If

                                ' Custom invoices join the same combined filter as the typed
                                ' groups.
                                If ls_SelectionFormula = "" Then
                                    ls_SelectionFormula = "TransactionInvNum = '" & ls_InvNum & "'"
                                Else
                                    ls_SelectionFormula = ls_SelectionFormula & " or TransactionInvNum = '" & ls_InvNum & "'"
                                End If

                        End Select

                End Select

                ' In print mode, each ticked invoice gets its LastPrintedOn stamp as soon as it is
                ' grouped, before any bill is printed; a failed update is swallowed so the
                ' remaining rows are still grouped and stamped.
                If PreviewOrPrint = "PRINT" Then
                    Try
                        ' Update the print status of the Invoice in TransactionTable.
                        ' NOTE: Void invoices are updated in TransactionArchive at Void Time itself

                        Dim ls_Update_SQL As String
                        '/* Purpose: Updating tables FROM Access date format to SQL date format */
                        If Session("gs_DataProvider").ToString().ToUpper = "SQL" Then
                            ' START: Changes added on 21-Feb-2014 for task # 2753
                            ls_Update_SQL = "UPDATE TransactionTable "
                            ' The stamp is the current time converted to UTC and formatted by
                            ' MakeUSDATE; for the SQL provider it goes inside single quotes.
                            ls_Update_SQL &= " SET TransactionTable.LastPrintedOn = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(VB.Now), True) & "' "
                            ' Doubling single quotes keeps an invoice number that contains an
                            ' apostrophe inside the SQL string literal.
                            ls_Update_SQL &= " WHERE TransactionTable.TransactionInvNum = '" & VB.Replace(ls_InvNum, "'", "''") & "';"
                            gf_ExecuteQuery(Session("cnGlobal"), ls_Update_SQL)
                        Else
                            ls_Update_SQL = "UPDATE TransactionTable "
                            ' Any other provider gets the same update with the date wrapped in #
                            ' delimiters, the Access date literal form.
                            ls_Update_SQL &= " SET TransactionTable.LastPrintedOn = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(VB.Now), True) & "# "
                            ls_Update_SQL &= " WHERE TransactionTable.TransactionInvNum = '" & VB.Replace(ls_InvNum, "'", "''") & "';"
                            gf_ExecuteQuery(Session("cnGlobal"), ls_Update_SQL)
                        End If

                        ' END: Changes added on 21-Feb-2014 for task #2753
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next

        ' Only print mode sends bills from here; groups are sent one at a time, and a group with
        ' an empty formula is skipped.
        Select Case PreviewOrPrint
            Case "PRINT"
                ' ff_getInvoiceTemplatesIntoHasTable fills the table with template names under
                ' keys such as "ls_REPORTS_JOINTINV", which give the template for each typed group
                ' below.
                Dim ha_TempInvNames As New Hashtable
                ff_getInvoiceTemplatesIntoHasTable(ha_TempInvNames)

                ' Typed groups are sent with mode "PR" and a template looked up in the table; a
                ' key that is absent yields Nothing as the template.
                If ls_selectionFormulaJoint <> "" Then
                    fp_PrintBillsActual("JOINT", ls_selectionFormulaJoint, "PR", ha_TempInvNames("ls_REPORTS_JOINTINV"))
                End If
                If ls_SelectionFormulaFixed <> "" Then
                    fp_PrintBillsActual("FIXED", ls_SelectionFormulaFixed, "PR", ha_TempInvNames("ls_REPORTS_FIXEDINV"))
                End If
                If ls_SelectionFormulaHourly <> "" Then
                    fp_PrintBillsActual("HOURLY", ls_SelectionFormulaHourly, "PR", ha_TempInvNames("ls_REPORTS_HOURLYINV"))
                End If
                If ls_SelectionFormulaCostPlus <> "" Then
                    fp_PrintBillsActual("COSTPLUS", ls_SelectionFormulaCostPlus, "PR", ha_TempInvNames("ls_REPORTS_COSTPLUSINV"))
                End If
                If ls_SelectionFormulaHNTE <> "" Then
                    fp_PrintBillsActual("HNTE", ls_SelectionFormulaHNTE, "PR", ha_TempInvNames("ls_REPORTS_HNTEINV"))
                End If
                If ls_SelectionFormulaPercentage <> "" Then
                    fp_PrintBillsActual("PERCENTAGE", ls_SelectionFormulaPercentage, "PR", ha_TempInvNames("ls_REPORTS_PERCENTAGEINV"))
                End If
                If ls_SelectionFormulaRecurring <> "" Then
                    fp_PrintBillsActual("RECURRING", ls_SelectionFormulaRecurring, "PR", ha_TempInvNames("ls_REPORTS_RECURRINGINV"))
                End If
                If ls_SelectionFormulaRNTEST <> "" Then
                    fp_PrintBillsActual("RNTE", ls_SelectionFormulaRNTEST, "PR", ha_TempInvNames("ls_REPORTS_RNTEINV"))
                End If
                If ls_SelectionFormulaMarketing <> "" Then
                    fp_PrintBillsActual("MARKETING", ls_SelectionFormulaMarketing, "PR", ha_TempInvNames("ls_REPORTS_MARKETINGINV"))
                End If
                If ls_SelectionFormulaOverhead <> "" Then
                    fp_PrintBillsActual("OVERHEAD", ls_SelectionFormulaOverhead, "PR", ha_TempInvNames("ls_REPORTS_OVERHEADINV"))
                End If
                ' Void groups are sent with mode "PV" and fixed template paths; the general void
                ' group shares the hourly void template.
                If ls_reports_void <> "" Then
                    fp_PrintBillsActual("VOID", ls_reports_void, "PV", "\Hourly Invoices\Hourly Void Invoice.rpc")
                End If
                If ls_reports_void_manual <> "" Then
                    ' Ordinary manual voids print with the manual void template, and late-fee
                    ' manual voids with the finance charge void template.
                    fp_PrintBillsActual("VOID", ls_reports_void_manual, "PV", "Manual Invoices\Manual Void Invoice.rpc")
                End If
                If ls_reports_void_latefee <> "" Then
                    fp_PrintBillsActual("VOID", ls_reports_void_latefee, "PV", "Manual Invoices\Finance Charge Void Invoice.rpc")
                End If
                ' Fixed, joint, hourly and cost-plus voids each get their own void template.
                If ls_reports_void_fixed <> "" Then
                    fp_PrintBillsActual("VOID", ls_reports_void_fixed, "PV", "\Fixed Invoices\Fixed Void Invoice.rpc")
                End If
                If ls_reports_void_joint <> "" Then
                    fp_PrintBillsActual("VOID", ls_reports_void_joint, "PV", "\Joint Invoices\Joint Void Invoice.rpc")
                End If
                If ls_reports_void_hourly <> "" Then
                    fp_PrintBillsActual("VOID", ls_reports_void_hourly, "PV", "\Hourly Invoices\Hourly Void Invoice.rpc")
                End If
                If ls_reports_void_costplus <> "" Then
                    fp_PrintBillsActual("VOID", ls_reports_void_costplus, "PV", "\Cost Plus Invoices\Cost Plus Void Invoice.rpc")
                End If

                ' Custom slots are printed in the order their files were first met, each with its
                ' own formula. The loop ends at the first empty formula, so an empty slot 1 means
                ' no custom bills are sent.
                For i = 1 To 200
                    If lq_cust(i) = "" Then
                        Exit For
                    Else
                        ' The slot's file name is trimmed again before it is passed as the
                        ' template.
                        fp_PrintBillsActual("CUSTOM", lq_cust(i), "PR", Trim(lq_cust2(i)))
                    End If
                Next i

        End Select


    End Sub

End Class
