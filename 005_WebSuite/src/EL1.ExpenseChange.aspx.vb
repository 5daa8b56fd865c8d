Partial Class EL1
	Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    Protected WithEvents hdnTrackManuallyCustomChange As System.Web.UI.WebControls.HiddenField

	'=======[ CONTROL EVENTS ]================================================

    'PURPOSE: <text changed[txtExpense]>
	'-------------------------------------------------------------------------
    Protected Sub txtExpense_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtExpense.TextChanged
        Dim lsSQL As String = String.Empty
        Dim lrReader As IDataReader = Nothing
        Dim lsClassification As String
        ' The hidden field holds one pipe-separated flag per custom field, in order C1 to C6. A
        ' text-type field takes the expense value only when its flag reads like "C1-No"; any other
        ' flag leaves the user's text in place.
        Dim ExpenseValue As String = hdnTrackManuallyCustomChange.Value

        Dim ExpenseChk As String()
        ' Text-type fields read ExpenseChk(0) to ExpenseChk(5), so six parts are expected. With
        ' fewer, the index throws and the handler ends by logging that error, so the later
        ' fields and the classification stay as they were.
        ExpenseChk = ExpenseValue.Split("|")

        Try

            lsSQL = "SELECT Expense.Other1,Expense.Other2,Expense.Other3, Expense.Other4,Expense.Other5,Expense.Other6 FROM Expense WHERE ExpID = '" & Replace(txtExpense.Text, "'", "''") & "';"
            lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
            ' With no matching expense row, all six custom fields are left untouched and only the
            ' classification step runs.
            If lrReader.Read Then
                '----------------05/25/2012----------------
                'ADD CODE TO LOAD EXPENSE LOOKUP CUSTOM LABELS IF AVAILABLE
                '----------------05/25/2012----------------

                Select Case Session("Other1TypeExpens") 'getting data type from custom label.
                    ' Session types other than the four handled leave this field unchanged. The
                    ' same holds for the five blocks below.
                    Case "String", "Text", "" 'if custom label data type is character type.
                        If ExpenseChk(0) = "C1-No" Then
                            ' Appending "" turns a DBNull column into an empty string, so a null
                            ' custom value clears the box instead of failing.
                            TxtCstm1.Text = lrReader("Other1") & ""
                        End If
                    Case "Numeric" 'if custom label data type is Numeric type.
                        ' A non-empty numeric value already in the box is kept. An empty or
                        ' non-numeric value is replaced on the next line.
                        If TxtCstm1.Text <> "" Then
                            'If numeric then no concern, move on. Expense Custom value on EL is numeric type.
                            If IsNumeric(TxtCstm1.Text) Then Exit Select
                        End If
                        'not numeric in expense item, expense lookup have a wrong value in it, so needs to update. Expense Custom value on EL is character type but data is numeric.
                        TxtCstm1.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other1'", Session("cnGlobal")).ToString = "Numeric", lrReader("Other1") & "", "")
                    ' This follows the Numeric rule. A date already in the box is kept, otherwise
                    ' the value is refilled or cleared.
                    Case "Date" 'if custom label data type is Date type.
                        If TxtCstm1.Text <> "" Then
                            'If date then no concern, move on. Expense Custom value on EL is date type.
                            If IsDate(TxtCstm1.Text) Then Exit Select
                        End If
                        'not date in expense item, expense lookup have a wrong value in it, so needs to update. Expense Custom value on EL is character type but data is date.
                        TxtCstm1.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other1'", Session("cnGlobal")).ToString = "Date", lrReader("Other1") & "", "")
                    ' Currency has no keep-existing check. The box is always overwritten, with the
                    ' expense value if the CustomLabel type is "Currency" and with "" otherwise.
                    Case "Currency" 'if custom label data type is Currency type.
                        TxtCstm1.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other1'", Session("cnGlobal")).ToString = "Currency", lrReader("Other1") & "", "")
                End Select

                ' This block follows the Other1 rules, using flag part 1 and "C2-No".
                Select Case Session("Other2TypeExpens") 'getting data type from custom label.
                    Case "String", "Text", "" 'if custom label data type is character type
                        If ExpenseChk(1) = "C2-No" Then
                            TxtCstm2.Text = lrReader("Other2") & ""
                        End If
                    ' The CustomLabel row for Other2 decides the result. If its type is not
                    ' "Numeric", the box is cleared rather than left with the bad value.
                    Case "Numeric" 'if custom label data type is Numeric type.
                        If TxtCstm2.Text <> "" Then
                            'If numeric then no concern, move on.
                            If IsNumeric(TxtCstm2.Text) Then Exit Select
                        End If
                        'not numeric in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm2.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other2'", Session("cnGlobal")).ToString = "Numeric", lrReader("Other2") & "", "")
                    Case "Date" 'if custom label data type is Date type.
                        If TxtCstm2.Text <> "" Then
                            'If date then no concern, move on.
                            If IsDate(TxtCstm2.Text) Then Exit Select
                        End If
                        'not date in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm2.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other2'", Session("cnGlobal")).ToString = "Date", lrReader("Other2") & "", "")
                    Case "Currency" 'if custom label data type is Currency type.
                        TxtCstm2.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other2'", Session("cnGlobal")).ToString = "Currency", lrReader("Other2") & "", "")
                End Select

                ' This block follows the Other1 rules, using flag part 2 and "C3-No".
                Select Case Session("Other3TypeExpens") 'getting data type from custom label.
                    Case "String", "Text", "" 'if custom label data type is character type
                        If ExpenseChk(2) = "C3-No" Then
                            TxtCstm3.Text = lrReader("Other3") & ""
                        End If
                    Case "Numeric" 'if custom label data type is Numeric type.
                        If TxtCstm3.Text <> "" Then
                            'If numeric then no concern, move on.
                            If IsNumeric(TxtCstm3.Text) Then Exit Select
                        End If
                        'not numeric in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm3.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other3'", Session("cnGlobal")).ToString = "Numeric", lrReader("Other3") & "", "")
                    Case "Date" 'if custom label data type is Date type.
                        If TxtCstm3.Text <> "" Then
                            'If date then no concern, move on.
                            If IsDate(TxtCstm3.Text) Then Exit Select
                        End If
                        'not date in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm3.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other3'", Session("cnGlobal")).ToString = "Date", lrReader("Other3") & "", "")
                    Case "Currency" 'if custom label data type is Currency type.
                        TxtCstm3.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other3'", Session("cnGlobal")).ToString = "Currency", lrReader("Other3") & "", "")
                End Select

                ' This block follows the Other1 rules, using flag part 3 and "C4-No".
                Select Case Session("Other4TypeExpens") 'getting data type from custom label.
                    Case "String", "Text", "" 'if custom label data type is character type
                        If ExpenseChk(3) = "C4-No" Then
                            TxtCstm4.Text = lrReader("Other4") & ""
                        End If
                    Case "Numeric" 'if custom label data type is Numeric type.
                        If TxtCstm4.Text <> "" Then
                            'If numeric then no concern, move on.
                            If IsNumeric(TxtCstm4.Text) Then Exit Select
                        End If
                        'not numeric in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm4.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other4'", Session("cnGlobal")).ToString = "Numeric", lrReader("Other4") & "", "")
                    Case "Date" 'if custom label data type is Date type.
                        If TxtCstm4.Text <> "" Then
                            'If date then no concern, move on.
                            If IsDate(TxtCstm4.Text) Then Exit Select
                        End If
                        'not date in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm4.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other4'", Session("cnGlobal")).ToString = "Date", lrReader("Other4") & "", "")
                    Case "Currency" 'if custom label data type is Currency type.
                        TxtCstm4.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other4'", Session("cnGlobal")).ToString = "Currency", lrReader("Other4") & "", "")
                End Select

                ' This block follows the Other1 rules, using flag part 4 and "C5-No".
                Select Case Session("Other5TypeExpens") 'getting data type from custom label.
                    Case "String", "Text", "" 'if custom label data type is character type
                        If ExpenseChk(4) = "C5-No" Then
                            TxtCstm5.Text = lrReader("Other5") & ""
                        End If
                    Case "Numeric" 'if custom label data type is Numeric type.
                        If TxtCstm5.Text <> "" Then
                            'If numeric then no concern, move on.
                            If IsNumeric(TxtCstm5.Text) Then Exit Select
                        End If
                        'not numeric in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm5.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other5'", Session("cnGlobal")).ToString = "Numeric", lrReader("Other5") & "", "")
                    Case "Date" 'if custom label data type is Date type.
                        If TxtCstm5.Text <> "" Then
                            'If date then no concern, move on.
                            If IsDate(TxtCstm5.Text) Then Exit Select
                        End If
                        'not date in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm5.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other5'", Session("cnGlobal")).ToString = "Date", lrReader("Other5") & "", "")
                    Case "Currency" 'if custom label data type is Currency type.
                        TxtCstm5.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other5'", Session("cnGlobal")).ToString = "Currency", lrReader("Other5") & "", "")
                End Select

                ' This block follows the Other1 rules, except for the extra fill for a text type
                ' below.
                Select Case Session("Other6TypeExpens") 'getting data type from custom label.
                    Case "String", "Text", "" 'if custom label data type is character type
                        If ExpenseChk(5) = "C6-No" Then
                            TxtCstm6.Text = lrReader("Other6") & ""
                        End If
                        ' For field 6 only, an empty box is filled from the expense even when its
                        ' flag is not "C6-No". A non-empty box set by the user is still kept.
                        TxtCstm6.Text = IIf(TxtCstm6.Text <> "", TxtCstm6.Text, lrReader("Other6") & "")
                    Case "Numeric" 'if custom label data type is Numeric type.
                        If TxtCstm6.Text <> "" Then
                            'If numeric then no concern, move on.
                            If IsNumeric(TxtCstm6.Text) Then Exit Select
                        End If
                        'not numeric in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm6.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other6'", Session("cnGlobal")).ToString = "Numeric", lrReader("Other6") & "", "")
                    Case "Date" 'if custom label data type is Date type.
                        If TxtCstm6.Text <> "" Then
                            'If date then no concern, move on.
                            If IsDate(TxtCstm6.Text) Then Exit Select
                        End If
                        'not date in expense item, expense lookup have a wrong value in it, so needs to update.
                        TxtCstm6.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other6'", Session("cnGlobal")).ToString = "Date", lrReader("Other6") & "", "")
                    Case "Currency" 'if custom label data type is Currency type.
                        TxtCstm6.Text = IIf(gf_ExecuteQueryScalar("Select cFieldType from CustomLabel where cTablename='Expense Code' and cFieldName='Other6'", Session("cnGlobal")).ToString = "Currency", lrReader("Other6") & "", "")
                End Select
                '----------------05/25/2012----------------
                'ADD CODE TO LOAD EXPENSE LOOKUP CUSTOM LABELS IF AVAILABLE
                '----------------05/25/2012----------------
            End If

            ' The reader is closed here so it is finished before the classification lookups run.
            ' Finally closes it again for the paths that jump past this line.
            gp_CloseReader(lrReader)

            'NOTE: CR2983  -  Only if the Classifications field is blank, pull all classifications from the inputs in the Employee/Project record and populate the Classifications field

            'This is the flag (along with the user info) that flags the system to flow thru the steps of populating (or not) the EL.Classification field.
            Session("gs_ELFocusID") = "txtELUnits"

            ' An existing classification is never overwritten. Lookups run only when the box is
            ' blank or whitespace.
            If txtClassification.Text.Trim = "" Then

                ' STEP 1: FIRST VALIDATE WHETHER OR NOT THE EXPENSE REQUIRES A CLASSIFICATION [EXPENSE ID must be populated]...
                lsClassification = ff_CheckEFSClassification()

                ' When the expense gives no classification, it is built from the two entity boxes.
                ' Here lsClassification is always "", so the first argument is empty.
                If lsClassification = "" Then

                    ' The view-by choice swaps which box is shown first. Swapping the arguments
                    ' keeps each value in the same parameter position. For example, at index 1
                    ' txtEmpProj goes second, and at any other index it goes third.
                    If cmbViewBy.SelectedIndex = 1 Then
                        txtClassification.Text = gf_GetClassification(lsClassification.Trim, txtEmpProj.Text.Trim, txtEmpProj2.Text.Trim)
                    Else
                        txtClassification.Text = gf_GetClassification(lsClassification.Trim, txtEmpProj2.Text.Trim, txtEmpProj.Text.Trim)
                    End If

                Else
                    'STEP 1a: If a Classification exists in the Expense record, AUTO-INSERT IT INTO EL Classification field BEFORE CHECKING FOR VALID Cls_Ids...
                    txtClassification.Text = lsClassification
                End If

            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' This runs on every path, including when an error is logged. Custom fields set before a
            ' failure keep their new values.
            gp_CloseReader(lrReader)
            lsSQL = Nothing
        End Try
    End Sub

End Class
