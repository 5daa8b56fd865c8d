' Sets the captions and tooltips of the project edit page from configurable labels.
' fp_GetProjectCustomLabel first puts default captions into session slots 1 to 15 and clears the
' seven Other field types. It then reads the Project rows of the CustomLabel table over the global
' connection and replaces each default whose caption is not null. It also keeps each field's type
' in session and its UI type in view state. Finally it builds control texts from these slots and
' from other session labels that it reads but never sets. fp_HideShowControls enables the clone
' link from a session permission flag.
Imports System.Data.OleDb

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    '---------------------------------------------------------------------
    Private Sub fp_GetProjectCustomLabel()
        '---------------------------------------------------------------------
        'Purpose: Get Project Custom Labels for Other Fields
        '
        'Parameters: None
        'Returns   : None
        '---------------------------------------------------------------------
        Dim dr As IDataReader
        Dim lcQuery As String = String.Empty


        'Set Default Value of the custom labels
        Session("gs_Project_CusLabels_1") = "Custom 1"     'Other1
        Session("gs_Project_CusLabels_2") = "Custom 2"     'Other2
        Session("gs_Project_CusLabels_3") = "Custom 3"     'Other3
        Session("gs_Project_CusLabels_4") = "Custom 4"     'Other4
        Session("gs_Project_CusLabels_5") = "Custom 5"     'Other5
        Session("gs_Project_CusLabels_6") = "Custom 6"     'Other6
        Session("gs_Project_CusLabels_7") = "Custom 7"     'Other7

        ' Slots 8 to 15 hold captions for built-in fields, not Other fields. Slot 0 is the
        ' project's own caption and is used below, but this method never sets it, so it must
        ' already be in session.
        Session("gs_Project_CusLabels_8") = "State"     'cState
        Session("gs_Project_CusLabels_9") = "Zip"     'cZip
        Session("gs_Project_CusLabels_10") = "Main Service Tax"     'MainServiceTax
        Session("gs_Project_CusLabels_11") = "Main Expense Tax"     'MainExpenseTax
        Session("gs_Project_CusLabels_12") = "Code"     'ProjectCode
        Session("gs_Project_CusLabels_13") = "Phase"     'Phase
        Session("gs_Project_CusLabels_14") = "Due Date"     'DueDate
        Session("gs_Project_CusLabels_15") = "PO Number"     'cPONumber

        ' Clearing the type keys makes sure an Other field with no CustomLabel row does not keep a
        ' type left in session by an earlier request.
        Session("ProjOther1Type") = ""
        Session("ProjOther2Type") = ""
        Session("ProjOther3Type") = ""
        Session("ProjOther4Type") = ""
        Session("ProjOther5Type") = ""
        Session("ProjOther6Type") = ""
        Session("ProjOther7Type") = ""


        'Project Global Labels
        lcQuery = "SELECT cFieldName,cFieldCaption,cFieldMask,cFieldType,UIType" & _
            " FROM CustomLabel" & _
            " WHERE cTableName = 'Project'"

        ' Any failure is logged and swallowed. The defaults set above stay in session, and the
        ' label code after this block still runs.
        Try
            'Execute query.
            dr = gf_ExecuteReader(lcQuery, Session("cnGlobal"))

            'Read labels.
            While dr.Read()
                ' The name is upper-cased, so the case of cFieldName does not matter. Names not
                ' listed are ignored. If two rows share a name, the last row read wins. A null
                ' name makes CStr throw, which ends the loop in the Catch.
                Select Case CStr(dr("cFieldName")).ToUpper()
                    Case "OTHER1"
                        ' The caption replaces the default only when it is not null. An empty
                        ' caption still replaces it, and the Trim checks further down then leave
                        ' the label's design-time text. Appending "" turns a DBNull type into an
                        ' empty string.
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_1") = dr("cFieldCaption")
                        Session("ProjOther1Type") = dr("cFieldType") & ""
                        ' The UI type goes to ViewState, so it lasts for this page only, unlike
                        ' the session values.
                        ViewState("UITypeOther1") = dr("UIType") & ""
                    Case "OTHER2"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_2") = dr("cFieldCaption")
                        Session("ProjOther2Type") = dr("cFieldType") & ""
                        ViewState("UITypeOther2") = dr("UIType") & ""
                    Case "OTHER3"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_3") = dr("cFieldCaption")
                        Session("ProjOther3Type") = dr("cFieldType") & ""
                        ViewState("UITypeOther3") = dr("UIType") & ""
                    Case "OTHER4"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_4") = dr("cFieldCaption")
                        Session("ProjOther4Type") = dr("cFieldType") & ""
                        ViewState("UITypeOther4") = dr("UIType") & ""
                    Case "OTHER5"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_5") = dr("cFieldCaption")
                        Session("ProjOther5Type") = dr("cFieldType") & ""
                        ViewState("UITypeOther5") = dr("UIType") & ""
                    Case "OTHER6"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_6") = dr("cFieldCaption")
                        Session("ProjOther6Type") = dr("cFieldType") & ""
                        ViewState("UITypeOther6") = dr("UIType") & ""
                    Case "OTHER7"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_7") = dr("cFieldCaption")
                        Session("ProjOther7Type") = dr("cFieldType") & ""
                        ViewState("UITypeOther7") = dr("UIType") & ""
                    ' Rows for built-in fields carry only a caption, matched by fixed names such
                    ' as "STATE LABEL". Their type and UI type are not read.
                    Case "STATE LABEL"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_8") = dr("cFieldCaption")
                    Case "ZIP LABEL"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_9") = dr("cFieldCaption")
                    Case "MAIN SERVICE TAX (MST)"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_10") = dr("cFieldCaption")
                    Case "MAIN EXPENSE TAX (MET)"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_11") = dr("cFieldCaption")
                    Case "CODE"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_12") = dr("cFieldCaption")
                    Case "PHASE"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_13") = dr("cFieldCaption")
                    Case "DUE DATE"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_14") = dr("cFieldCaption")
                    Case "PO NUMBER"
                        If Not IsDBNull(dr("cFieldCaption")) Then Session("gs_Project_CusLabels_15") = dr("cFieldCaption")
                End Select
            End While

            Call mdlGProc.gp_CloseReader(dr)

            ' These texts sit inside the Try, so they are not set if the query or the read loop
            ' fails.
            Label71.Text = Session("gs_Project_CusLabels_0") & " Retainer Paid"
            Label64.Text = Session("gs_Project_CusLabels_0") & " Retainer Avail"

            ' The three checkbox texts set here are replaced further down by versions built from
            ' the budget label, so the later texts are what the page shows.
            chkUseEmpfromBudg.Text = "Budgeted " & Session("gs_Employee_CusLabels_0") & " Only"
            chkUse_ACfromBudgetOnly.Text = "Budgeted " & Session("Activity_CustomLabel") & " Only"
            chkUse_ECfromBudgetOnly.Text = "Budgeted " & Session("EC_CustomLabel") & " Only"

            cmdAddNewClient.ToolTip = "Add a New " & Session("Client_CustomLabel")
            cmdAddNewSFS.ToolTip = "Add a New Fee Schedule"
            cmdAddNewEFS.ToolTip = "Add a New Expense Fee Schedule"
            cmdAddNewBudget.ToolTip = "Add a New " & Session("Budget_CustomLabel")
            cmdAddNewEstimate.ToolTip = "Add a New " & Session("Estimate_CustomLabel")


            ' This link text is overwritten after the Try with the "<client> List..." form.
            lnklistClient.Text = "List " & Session("Client_CustomLabel")

            ' Example: a Budget_CustomLabel of "Budget" gives "Budgeted Activity Only" and
            ' "Budgeted Expenses Only".
            chkUse_ACfromBudgetOnly.Text = Session("Budget_CustomLabel") & "ed Activity Only"
            chkUse_ECfromBudgetOnly.Text = Session("Budget_CustomLabel") & "ed Expenses Only"
            chkUseEmpfromBudg.Text = Session("Budget_CustomLabel") & "ed " & Session("gs_Employee_CusLabels_0") & " Only"

        Catch ex As Exception
            ' Passing False and an empty string to the logger is left as is; its effect is not
            ' shown here.
            Call gp_LogExceptionHandler(ex, False, "")
        Finally
            Call mdlGProc.gp_CloseReader(dr)
            lcQuery = Nothing
        End Try


        ' The session values are Objects, so the comparison is late-bound. A missing key compares
        ' equal to "", which leaves the design-time text.
        If Session("gs_Project_CusLabels_0") <> "" Then
            lblProject.Text = Session("gs_Project_CusLabels_0") & " ID:"
        End If
        ' The code label needs both captions to be non-empty. Example: "Project" and "Code" give
        ' "Project Code:".
        If Session("gs_Project_CusLabels_12") <> "" And Session("gs_Project_CusLabels_0") <> "" Then
            lblProjCode.Text = Session("gs_Project_CusLabels_0") & " " & Session("gs_Project_CusLabels_12") & ":"
        End If
        ' The phase label is set again below under its own condition alone, so the phase caption
        ' shows whenever it is non-empty, even if the project caption is empty.
        If Session("gs_Project_CusLabels_13") <> "" And Session("gs_Project_CusLabels_0") <> "" Then
            lblProjPhase.Text = Session("gs_Project_CusLabels_13") & ":"
        End If
        ' Trim makes a caption of only spaces count as empty.
        If Trim(Session("gs_Project_CusLabels_9")) <> "" Then
            lblProjZip.Text = Session("gs_Project_CusLabels_9") & ":"
        End If
        If Session("gs_Project_CusLabels_8") <> "" Then
            lblProjState.Text = Session("gs_Project_CusLabels_8") & ":"
        End If

        ' These lines run even after a failed read and use whatever session holds. An empty
        ' project caption gives texts such as "Set this  as Phase of:".
        lnklistClient.Text = Session("Client_CustomLabel") & " List..."
        lblProjSettelement.Text = Session("gs_Project_CusLabels_0") & "  Settlement %: "
        chkProjectIsPhase.Text = "Set this " & Session("gs_Project_CusLabels_0") & " as Phase of:"
        Label77.Text = "% of Total " & Session("gs_Project_CusLabels_0") & ":"
        chkProjectMemo.Text = "Use " & Session("gs_Project_CusLabels_0") & " Memo on Invoices"


        ' Appending "" turns a missing value into "" before CStr and Trim. An empty or blank
        ' caption therefore keeps the label's design-time text.
        If Trim(CStr(Session("gs_Project_CusLabels_1") & "")) <> "" Then
            lblProjOther1.Text = Session("gs_Project_CusLabels_1") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_2") & "")) <> "" Then
            lblProjOther2.Text = Session("gs_Project_CusLabels_2") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_3") & "")) <> "" Then
            lblProjOther3.Text = Session("gs_Project_CusLabels_3") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_4") & "")) <> "" Then
            lblProjOther4.Text = Session("gs_Project_CusLabels_4") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_5") & "")) <> "" Then
            lblProjOther5.Text = Session("gs_Project_CusLabels_5") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_6") & "")) <> "" Then
            lblProjOther6.Text = Session("gs_Project_CusLabels_6") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_7") & "")) <> "" Then
            lblProjOther7.Text = Session("gs_Project_CusLabels_7") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_10") & "")) <> "" Then
            lblProjMST.Text = Session("gs_Project_CusLabels_10") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_11") & "")) <> "" Then
            lblProjMET.Text = Session("gs_Project_CusLabels_11") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_14") & "")) <> "" Then
            lblProjDueDate.Text = Session("gs_Project_CusLabels_14") & ":"
        End If
        ' Repeats the phase assignment without the project caption condition used above.
        If Trim(CStr(Session("gs_Project_CusLabels_13") & "")) <> "" Then
            lblProjPhase.Text = Session("gs_Project_CusLabels_13") & ":"
        End If
        If Trim(CStr(Session("gs_Project_CusLabels_15") & "")) <> "" Then
            ' Label12 carries the PO Number caption from slot 15.
            Label12.Text = Session("gs_Project_CusLabels_15") & ":"
        End If
    End Sub

    '---------------------------------------------------------------------
    Private Sub fp_HideShowControls()
        '---------------------------------------------------------------------
        'Purpose: Hide or Show Controls
        '
        'Parameters: None
        'Returns   : None
        '---------------------------------------------------------------------

        lnkClone.Enabled = Session("AllowAddNew_Proj")

    End Sub

End Class
