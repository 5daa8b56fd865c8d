' Code-behind for an expense log page. It loads the captions and field types for the expense
' custom fields, flags and taxes into labels and Session, and checks typed custom field entries.
' It also works out how much of a contract amount an expense entry uses and opens a file
' attachment popup for the current entry. State passes between requests and pages through Session:
' the per-field type keys, caption keys, and Session("gs_ELFocusID"), which both the validator and
' the attach action set to control where focus goes.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Math
Imports System.Text
Imports Microsoft.Exchange.WebServices.Data
Imports BQTimeLock2017Netx64

Partial Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    ''' <summary>
    ''' Its caption is replaced by the FLAG1 custom label when the CustomLabel table has one.
    ''' </summary>
    Protected WithEvents chkFlag1 As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' When checked, the attach popup URL gets Billed=P; otherwise it gets Billed=N.
    ''' </summary>
    Protected WithEvents chkBillStatus As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkFlag2 As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkFlag3 As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Its trimmed text is the ID passed to the attach popup; if it is blank, no popup script is
    ''' registered.
    ''' </summary>
    Protected WithEvents txtELID As Global.System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Runs one query for the 'Expense Log' custom label rows and applies each caption to its label
    ''' or checkbox. It also records the caption and field type in Session, falling back to "Custom
    ''' N" or "FlagN" when the caption column is NULL.
    ''' </summary>
    Private Sub fp_GetCustomLabelAndTypes_CustomFields()
        Dim dr As IDataReader = Nothing
        Dim l_strSQL As String = String.Empty

        'CR 10218
        Session("Other1TypeExpens") = ""
        ' These type keys, along with Other1 just above, are cleared first. A field with no
        ' CustomLabel row then ends with an empty type, not one left in the session from earlier.
        Session("Other2TypeExpens") = ""
        Session("Other3TypeExpens") = ""
        Session("Other4TypeExpens") = ""
        Session("Other5TypeExpens") = ""
        Session("Other6TypeExpens") = ""
        'CR 10218

        Session("ELCustomLabelFlag1") = "Flag1"
        ' These are defaults only; a row with a non-null caption overwrites them in the loop
        ' below.
        Session("ELCustomLabelFlag2") = "Flag2"
        Session("ELCustomLabelFlag3") = "Flag3"
        ' An empty project label gives "Project ID"; a label of "Job" would give "Job ID".
        gridEL.Columns(4).HeaderText = IIf(Session("gs_Project_CusLabels_0") = "", "Project ID", Session("gs_Project_CusLabels_0") & " ID")
        gridEL.Columns(5).HeaderText = IIf(Session("gs_Employee_CusLabels_0") = "", "Employee", Session("gs_Employee_CusLabels_0"))
        gridEL.Columns(6).HeaderText = Session("EC_CustomLabel")

        Dim l_Expense_Tax As String = ""
        l_Expense_Tax = gf_GetSingleCustomLabelSetting("Expense Code", "Tax1", "cFieldCaption", "")
        ' The tax labels change only when a caption is configured, so otherwise they keep the text
        ' they already had.
        If l_Expense_Tax <> "" Then lblELTax1.Text = l_Expense_Tax & " :"

        l_Expense_Tax = gf_GetSingleCustomLabelSetting("Expense Code", "Tax2", "cFieldCaption", "")
        If l_Expense_Tax <> "" Then lblELTax2.Text = l_Expense_Tax & " :"

        l_Expense_Tax = gf_GetSingleCustomLabelSetting("Expense Code", "Tax3", "cFieldCaption", "")
        If l_Expense_Tax <> "" Then lblELTax3.Text = l_Expense_Tax & " :"

        l_strSQL = "SELECT cFieldName,cFieldCaption,cFieldMask,cFieldType" &
                    " FROM CustomLabel WHERE cTableName = 'Expense Log'"
        Try
            dr = gf_ExecuteReader(l_strSQL, Session("cnGlobal"))

            While dr.Read
                ' Field names are upper-cased, so matching ignores case; rows with other names are
                ' skipped.
                Select Case CType(dr("cFieldName"), String).ToUpper
                    Case "OTHER1"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            ' This key is set only for a real caption, while OtherNCaption below
                            ' always gets a value, using the "Custom N" fallback.
                            Session("Expens_CustomLabel_Other1") = dr("cFieldCaption")
                        End If
                        LblExpnsOthr1.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 1") & ":"
                        Session("Other1Caption") = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 1") & ""
                        ' Appending "" turns a NULL type column into an empty string, which
                        ' matches none of the validator's type cases.
                        Session("Other1TypeExpens") = dr("cFieldType") & "" 'CR 10218
                    Case "OTHER2"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Expens_CustomLabel_Other2") = dr("cFieldCaption")
                        End If
                        LblExpnsOthr2.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 2") & ":"
                        Session("Other2Caption") = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 2") & ""
                        Session("Other2TypeExpens") = dr("cFieldType") & "" 'CR 10218
                    Case "OTHER3"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Expens_CustomLabel_Other3") = dr("cFieldCaption")
                        End If
                        LblExpnsOthr3.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 3") & ":"
                        Session("Other3Caption") = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 3") & ""
                        Session("Other3TypeExpens") = dr("cFieldType") & "" 'CR 10218
                    Case "OTHER4"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Expens_CustomLabel_Other4") = dr("cFieldCaption")
                        End If
                        LblExpnsOthr4.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 4") & ":"
                        Session("Other4Caption") = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 4") & ""
                        Session("Other4TypeExpens") = dr("cFieldType") & "" 'CR 10218
                    Case "OTHER5"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Expens_CustomLabel_Other5") = dr("cFieldCaption")
                        End If
                        LblExpnsOthr5.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 5") & ":"
                        Session("Other5Caption") = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 5") & ""
                        Session("Other5TypeExpens") = dr("cFieldType") & "" 'CR 10218
                    Case "OTHER6"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("Expens_CustomLabel_Other6") = dr("cFieldCaption")
                        End If
                        LblExpnsOthr6.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 6") & ":"
                        Session("Other6Caption") = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Custom 6") & ""
                        Session("Other6TypeExpens") = dr("cFieldType") & "" 'CR 10218
                    Case "FLAG1"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("ELCustomLabelFlag1") = dr("cFieldCaption")
                        End If
                        ' The checkbox shows the caption followed by a colon, for example
                        ' "Urgent:", or "Flag1:" when the caption is NULL.
                        chkFlag1.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Flag1") & ":"
                    Case "FLAG2"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("ELCustomLabelFlag2") = dr("cFieldCaption")
                        End If
                        chkFlag2.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Flag2") & ":"
                    Case "FLAG3"
                        If Not IsDBNull(dr("cFieldCaption")) Then
                            Session("ELCustomLabelFlag3") = dr("cFieldCaption")
                        End If
                        chkFlag3.Text = IIf(Not IsDBNull(dr("cFieldCaption")), dr("cFieldCaption"), "Flag3") & ":"
                End Select
            End While

            gp_CloseReader(dr)
        Catch ex As Exception
            ' Errors are logged and swallowed, so labels the loop did not reach keep their
            ' defaults.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(dr)
            l_strSQL = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Checks each custom textbox against the type string at the same index in othertype. Blank
    ''' boxes and types other than NUMERIC, DATE and CURRENCY are not checked. At the first bad
    ''' value it shows a modal alert, clears the box, saves the box's client ID as the focus target
    ''' and returns False. Any exception, such as othertype being shorter than txtOther, falls into
    ''' the empty catch, and the function then returns its default value, False.
    ''' </summary>
    Private Function fp_ValidateExpense_CustomFields(ByVal txtOther() As TextBox _
                 , ByVal othertype() As String) As Boolean

        Dim i As Int16

        Try

            ' Boxes are checked in order and the loop stops at the first failure, so only one
            ' alert is shown per call.
            For i = 0 To txtOther.Length - 1
                If Not txtOther(i).Text.Trim = "" Then
                    Select Case othertype(i).ToUpper
                        Case "NUMERIC"
                            If Not IsNumeric(txtOther(i).Text.Trim) Then
                                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter a valid Numeric Value for Custom Field.'); </script>")
                                txtOther(i).Text = ""
                                Session("gs_ELFocusID") = txtOther(i).ClientID
                                Return False
                            End If
                        Case "DATE"
                            If Not IsDate(txtOther(i).Text.Trim) Then
                                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter a valid Date for Custom Field.'); </script>")
                                txtOther(i).Text = ""
                                Session("gs_ELFocusID") = txtOther(i).ClientID
                                Return False
                            End If
                        Case "CURRENCY"
                            Try
                                ' Currency input is normalized in place. For example, "$1,234.5"
                                ' parses to 1234.5 and is then reformatted with the current
                                ' culture's currency format, such as "$1,234.50". Text that cannot
                                ' be parsed triggers the alert.
                                txtOther(i).Text = Convert.ToString(Double.Parse(txtOther(i).Text.Trim, System.Globalization.NumberStyles.Currency))
                                txtOther(i).Text = Format(txtOther(i).Text.Trim, "Currency")
                            Catch ex As Exception
                                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter a valid Currency Value for Custom Field.'); </script>")
                                txtOther(i).Text = ""
                                Session("gs_ELFocusID") = txtOther(i).ClientID
                                Return False
                            End Try
                    End Select
                End If
            Next i

            Return True

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the amount one expense entry takes from a contract. pArray holds: 0 rate, 1 amount,
    ''' 2 BQ tax rate, 3 to 5 the three taxes, 6 bill status, 7 billable. In list edit mode
    ''' everything is read from pArray. Otherwise the rate is divided by the currency multiplier and
    ''' the three taxes are read from the tax textboxes.
    ''' </summary>
    Private Function ff_ContractAmountSpentByCurrentEntry(ByVal pExpPartOfContractAmt As Boolean, _
                                                 ByVal pArray() As Object, _
                                                 ByVal pListEditMode As Boolean) As Double


        'a similar function is there in Time_Bill1.aspx.vb
        'if any changes is made in one - please make the change in the other also


        Dim l_Double_SubTotal = 0.0
        Dim l_BQ_Tax_Rate As Double
        Dim l_Double_Expense_Rate As Double
        Dim l_Double_Expense_Amt As Double
        Dim l_ELBillable As Boolean
        Dim l_ELBillStatus As Boolean
        Dim l_ELProject As String = ""

        Dim l_Double_Tax1, l_Double_Tax2, l_Double_Tax3 As Double
        Dim l_NoTax As String

        ' The project ID is taken from a different textbox depending on the view. If neither
        ' branch matches, the project stays empty.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            l_ELProject = txtEmpProj2.Text
        ElseIf cmbViewBy.SelectedIndex = 1 Then
            l_ELProject = txtEmpProj.Text
        End If

        If pListEditMode Then
            l_Double_Expense_Rate = CDbl(pArray(0))
            l_Double_Expense_Amt = CDbl(pArray(1))
            l_BQ_Tax_Rate = CDbl((pArray(2)))
            l_Double_Tax1 = CDbl((pArray(3)))
            l_Double_Tax2 = CDbl((pArray(4)))
            l_Double_Tax3 = CDbl((pArray(5)))
            l_ELBillStatus = Convert.ToBoolean(pArray(6))
            l_ELBillable = Convert.ToBoolean(pArray(7))
        Else
            l_Double_Expense_Rate = CDbl(pArray(0))    'Currency Multiplier Code
            Dim l_Double_Currency_Multiplier As Double
            If txtCurrencyMultiplier.Text.Trim <> "" Then
                l_Double_Currency_Multiplier = CDbl(CDec(gf_ConvertUSNumToGlobalDecimal(txtCurrencyMultiplier.Text.Trim)))
            Else
                l_Double_Currency_Multiplier = 1
            End If
            ' A blank, zero or negative multiplier is treated as 1, which avoids dividing by zero.
            ' For example, a rate of 100 with a multiplier of 1.25 becomes 80.
            If l_Double_Currency_Multiplier <= 0 Then l_Double_Currency_Multiplier = 1
            l_Double_Expense_Rate = l_Double_Expense_Rate / l_Double_Currency_Multiplier
            l_Double_Expense_Amt = CDbl(pArray(1))
            l_BQ_Tax_Rate = CDbl((pArray(2)))
            l_Double_Tax1 = IIf(txtELTax1.Text.Trim = "", 0, CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax1.Text)))
            l_Double_Tax2 = IIf(txtELTax2.Text.Trim = "", 0, CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax2.Text)))
            l_Double_Tax3 = IIf(txtELTax3.Text.Trim = "", 0, CDec(gf_ConvertUSNumToGlobalDecimal(txtELTax3.Text)))
            l_ELBillStatus = Convert.ToBoolean(pArray(6))
            l_ELBillable = Convert.ToBoolean(pArray(7))
        End If

        ' If the project's NoTax value is -1, the three taxes are zeroed. The BQ tax rate from
        ' pArray(2) still applies.
        l_NoTax = gf_ExecuteQueryScalar("SELECT NoTax FROM Project WHERE ProjectID='" & l_ELProject.Replace("'", "''") & "';", Session("cnGlobal"))
        If l_NoTax = "-1" Then
            l_Double_Tax1 = 0.0
            l_Double_Tax2 = 0.0
            l_Double_Tax3 = 0.0
        End If

        ' Taxes are applied only when the expense counts toward the contract amount and is
        ' billable and not yet billed. For example, a rate of 50, an amount of 2, a BQ tax of 10
        ' and taxes of 5, 3 and 2 give 100 × 1.1 × 1.1 = 121. Outside the contract amount, the
        ' same entry counts as the plain 100.
        If pExpPartOfContractAmt = False Then
            ' With this session setting on, only billable, unbilled entries count. With it off,
            ' any unbilled entry counts.
            If System.Web.HttpContext.Current.Session("EVALTEBILLABLEHRSONLY") = False Then
                If Not l_ELBillStatus Then l_Double_SubTotal = l_Double_Expense_Rate * l_Double_Expense_Amt
            Else
                If l_ELBillable And Not l_ELBillStatus Then l_Double_SubTotal = l_Double_Expense_Rate * l_Double_Expense_Amt
            End If
        Else
            If System.Web.HttpContext.Current.Session("EVALTEBILLABLEHRSONLY") = False Then
                ' Here a non-billable entry counts its plain product even when its bill status is
                ' set, while a billable entry that is already billed counts 0.
                If Not l_ELBillable Then
                    l_Double_SubTotal = l_Double_Expense_Rate * l_Double_Expense_Amt
                ElseIf l_ELBillable And Not l_ELBillStatus Then
                    l_Double_SubTotal = l_Double_Expense_Rate * l_Double_Expense_Amt * (1.0 + (l_BQ_Tax_Rate / 100.0)) * (1.0 + ((l_Double_Tax1 + l_Double_Tax2 + l_Double_Tax3) / 100.0))
                End If
            Else
                If l_ELBillable And Not l_ELBillStatus Then
                    l_Double_SubTotal = l_Double_Expense_Rate * l_Double_Expense_Amt * (1.0 + (l_BQ_Tax_Rate / 100.0)) * (1.0 + ((l_Double_Tax1 + l_Double_Tax2 + l_Double_Tax3) / 100.0))
                End If
            End If
        End If
        Return l_Double_SubTotal

    End Function

    ''' <summary>
    ''' Clicking the attach link only triggers the popup script.
    ''' </summary>
    Protected Sub lnkAttachFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAttachFiles.Click
        fp_AttachFiles()
    End Sub

    ''' <summary>
    ''' Builds a script that defines and immediately calls a function opening FileAttach.aspx in a
    ''' window named 'FileAttach'. It passes the entry ID, Type=1 and the billed flag. Focus is set
    ''' to "DoNotFocus" even when no script is registered.
    ''' </summary>
    Private Sub fp_AttachFiles()

        Dim l_strScript As New System.Text.StringBuilder
        Dim l_FromFile As String

        Session("gs_ELFocusID") = "DoNotFocus"

        l_FromFile = txtELID.Text.Trim

        l_strScript.Append("<script language=javascript> ")
        l_strScript.Append("function openWindow() {")
        ' The ID is URL-escaped first and then JavaScript-escaped, so it stays valid both in the
        ' query string and inside the quoted script literal.
        l_strScript.Append("var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(l_FromFile)))
        l_strScript.Append("&Type=" & 1 & "&Billed=" &
                        IIf(chkBillStatus.Checked, "P", "N") & "'")

        l_strScript.Append(",'FileAttach',")
        ' The session value is inserted unquoted as the third argument to window.open, so it must
        ' already be valid JavaScript, for example a quoted feature string.
        l_strScript.Append("" & Session("FileLinkingWindowsOpenParams") & ");")

        l_strScript.Append("Wnd.focus();")
        l_strScript.Append("return false;")
        l_strScript.Append("}")
        l_strScript.Append("openWindow();")
        l_strScript.Append("</script>")

        ' The fixed key "MyWin" means only one such script block is registered per page render.
        If l_FromFile <> "" Then ClientScript.RegisterClientScriptBlock(GetType(EL1), "MyWin", l_strScript.ToString)

    End Sub

End Class
