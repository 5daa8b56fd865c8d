Imports BusinessObjects
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports System.Globalization
Imports Microsoft.Exchange.WebServices.Data

Partial Public Module mdlGProc

#Region "Place All GProc Codes Here.... "

    ''' <summary>
    ''' Loads each screen and field caption from CustomLabel into its own session key. Each key
    ''' first gets a built-in default and is overwritten only by a non-blank caption. So after this
    ''' runs every key listed here holds a string, even when the database cannot be reached. Each
    ''' lookup has its own Try, so a failing query does not stop the ones after it.
    ''' </summary>
    Public Sub gp_GetCustomLabels()
        ' Current is HttpContext.Current through the Imports, so every Session read and write here
        ' belongs to the request running on this thread. The default assignments sit outside any
        ' Try, so with no current request or no session the first of them throws and the method
        ' stops before any query runs. lcParam is reused by every block: it first holds the SQL
        ' text, then the caption that came back, and each block assigns fresh SQL before reading
        ' it, so no earlier caption carries into a later block.
        Dim lcParam As String = ""

        '---------------------------------------------------------------------------
        Current.Session("CompanyCustomLabel") = "Company"
        ' If gf_ExecuteQueryScalar throws, or returns Nothing so that Trim throws, the empty Catch
        ' keeps the default set just above.
        Try
            ' Each query is a fixed literal with no value from the caller, so every call looks up
            ' the same cTableName and cFieldName pair. Rows named CAPTION are read for the
            ' table-level keys. Field rows such as Flag1, Net Bill or Check are looked up by their
            ' own cFieldName instead.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName='CAPTION';"
            ' The connection is whatever the session holds under cnGlobal. It is passed on as it
            ' is and not checked here.
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            ' A caption of only spaces counts as blank and keeps the default. A non-blank caption
            ' is stored untrimmed, so " Firm " keeps its spaces.
            If lcParam.Trim <> "" Then
                ' The default is replaced only after both the query and the blank check have
                ' finished without an exception, so a failure part way through leaves the default
                ' in place rather than an empty key.
                Current.Session("CompanyCustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("CMainExpenseTax") = "Main Expense Tax"
        ' CMainExpenseTax is written again near the end of this method, from the same CustomLabel
        ' row, together with gs_Company_CusLabels_13.
        Try
            ' The field name must match the stored cFieldName text, including the abbreviation in
            ' parentheses. A row named only Main Expense Tax would not be found, and the default
            ' would stay.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName='Main Expense Tax (MET)';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                ' Example: if the row holds VAT on Expenses, this line stores it. If the later
                ' read of the same row then throws, CMainExpenseTax still holds VAT on Expenses,
                ' while gs_Company_CusLabels_13 falls back to Main Expense Tax, so the two keys
                ' can disagree after the method ends.
                Current.Session("CMainExpenseTax") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("CMainServiceTax") = "Main Service Tax"
        ' CMainServiceTax is written again near the end of this method, from the same CustomLabel
        ' row, together with gs_Company_CusLabels_12.
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName='Main Service Tax (MST)';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                ' If this read fails but the later gs_Company_CusLabels_12 read succeeds,
                ' CMainServiceTax still ends with the database caption, because that later block
                ' writes it as well.
                Current.Session("CMainServiceTax") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        If (RegionInfo.CurrentRegion.DisplayName.ToString.ToUpper = "UNITED STATES") Then
            ' RegionInfo.CurrentRegion follows the culture of the current thread, so this choice
            ' depends on the culture the request runs under and not on any company data.
            ' DisplayName is upper-cased before the comparison, so United States in any letter
            ' case gives Check. Every other display name, including any other wording of the same
            ' country, gives Cheque.
            Current.Session("CMainCheck") = "Check"
        Else
            ' Example: under en-CA the display name is Canada, so the default is Cheque. Under
            ' en-US it is United States, so the default is Check.
            Current.Session("CMainCheck") = "Cheque"
        End If
        ' The region only picks the default. A non-blank Check caption from the database replaces
        ' it whatever the region, so a company whose caption is Chq sees Chq in every locale.
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName='Check';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("CMainCheck") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("TECustomLabel") = "Time Entry"
        Try
            ' The Time Entry table supplies the screen caption here and the three flag captions
            ' below, all under the same cTableName with different cFieldName values.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Time Entry' AND cFieldName='CAPTION';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("TECustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("TECustomLabelFlag1") = "Flag 1"
        Try
            ' Flag1, Flag2 and Flag3 are separate rows, each with its own default and its own Try.
            ' A company can rename one flag while the others keep Flag 2 or Flag 3, and a failed
            ' read of one flag does not affect the others.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Time Entry' AND cFieldName='Flag1';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("TECustomLabelFlag1") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("TECustomLabelFlag2") = "Flag 2"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Time Entry' AND cFieldName='Flag2';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("TECustomLabelFlag2") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("TECustomLabelFlag3") = "Flag 3"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Time Entry' AND cFieldName='Flag3';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("TECustomLabelFlag3") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("B-Hrs") = "B-Hrs"
        Try
            ' B-Hrs is used as the session key, the default text and the cFieldName. The key stays
            ' B-Hrs when the caption is renamed, so readers must still ask for B-Hrs even though
            ' the screen may show other text.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Time Entry' AND cFieldName='B-Hrs';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("B-Hrs") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("VNDRCustonLabel") = "Vendor"
        ' The key is spelled VNDRCustonLabel. A reader using any other spelling gets Nothing from
        ' the session instead of "Vendor".
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Vendor' AND cFieldName='CAPTION';"
            ' Only the CAPTION row of the Vendor table is read here. The Vendor Bill caption near
            ' the end of the method is a separate table name with its own key, so renaming one
            ' leaves the other unchanged.
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("VNDRCustonLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("ELCustomLabel") = "Expense Log"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Expense Log' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("ELCustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("gs_Project_CusLabels_0") = "Project"
        Try
            ' The _0 suffix matches the naming of gs_Company_CusLabels_12 and _13 further down. In
            ' this method only index 0 is filled for Project and for Employee.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Project' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_Project_CusLabels_0") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("gs_Employee_CusLabels_0") = "Employee"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Employee' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_Employee_CusLabels_0") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("EC_CustomLabel") = "Expense"
        Try
            ' The table name is Expense Code but the default is Expense. With no row, or a blank
            ' one, EC_CustomLabel shows Expense rather than the table name.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Expense Code' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("EC_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Client_CustomLabel") = "Client"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Client' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Client_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("ClientCon_CustomLabel") = "Client Contact"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Client Contact' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("ClientCon_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Activity_CustomLabel") = "Activity"
        Try
            ' As with Expense Code, the Activity Code table falls back to the shorter default
            ' Activity when no caption is stored.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Activity Code' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Activity_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Budget_CustomLabel") = "Budget"
        Try
            ' Budget and Estimate each read only their CAPTION row. Each key is independent, so a
            ' failure on Budget still lets Estimate load.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Budget' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Budget_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Estimate_CustomLabel") = "Estimate"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Estimate' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Estimate_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("CompanyCustomLabel") = "Company"
        ' This block writes CompanyCustomLabel a second time, from the same row as the first
        ' block, and it first resets the key to Company. The value left after the method therefore
        ' comes from this read alone. If the first read found a caption and this one fails, the
        ' key ends as Company.
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("CompanyCustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("NetBill_CustomLabel") = "Net Bill"
        Try
            ' Net Bill, Late Fee, Hours and Invoice are stored as field rows under cTableName
            ' Company, not as tables of their own. Each fills its own key and falls back to its
            ' own default.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName = 'Net Bill';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("NetBill_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("LateFee_CustomLabel") = "Late Fee"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName = 'Late Fee';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("LateFee_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Hours_CustomLabel") = "Hours"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName = 'Hours';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Hours_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Invoice_CustomLabel") = "Invoice"
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName = 'Invoice';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Invoice_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("gs_Company_CusLabels_12") = "Main Service Tax"
        ' A caption found here also replaces CMainServiceTax. CMainServiceTax is not reset here,
        ' so if this query fails it keeps whatever the earlier Main Service Tax block left.
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName = 'Main Service Tax (MST)';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_Company_CusLabels_12") = lcParam
                ' CMainServiceTax is written only inside the If. A blank row therefore leaves it
                ' as the earlier block set it, which for a blank row was also the default, so both
                ' keys end as Main Service Tax.
                Current.Session("CMainServiceTax") = lcParam
            End If
        Catch
        End Try

        '---------------------------------------------------------------------------
        Current.Session("gs_Company_CusLabels_13") = "Main Expense Tax"
        ' A caption found here also replaces CMainExpenseTax. CMainExpenseTax is not reset here,
        ' so if this query fails it keeps whatever the earlier Main Expense Tax block left.
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Company' AND cFieldName = 'Main Expense Tax (MET)';"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_Company_CusLabels_13") = lcParam
                ' This block runs after the first Main Expense Tax block, so when it reads the row
                ' successfully its result is the one left in CMainExpenseTax.
                Current.Session("CMainExpenseTax") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("PurchaseOrder_CustomLabel") = "Purchase Orders"
        Try
            ' The default is plural, Purchase Orders, while the cTableName is singular, Purchase
            ' Order. The query must use the singular name to find the row.
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Purchase Order' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("PurchaseOrder_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("Vendor Bill_CustomLabel") = "Vendor Bill"
        ' The session key contains a space, "Vendor Bill_CustomLabel", and must be read with that
        ' exact text.
        Try
            lcParam = "SELECT cFieldCaption FROM CustomLabel WHERE cTableName = 'Vendor Bill' AND cFieldName='CAPTION'"
            lcParam = gf_ExecuteQueryScalar(lcParam, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("Vendor Bill_CustomLabel") = lcParam
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Loads the default leave activity codes and the number of decimal places for amounts from
    ''' BQSTable parameters. The pattern is the same as for the labels: set a default, replace it
    ''' only with a non-blank ParamValue, and keep the default on any exception. Every key listed
    ''' here is set on every call.
    ''' </summary>
    Public Sub gp_GetCustomActivities()
        ' The variable roles are the reverse of gp_GetCustomLabels: RetVal carries the SQL text
        ' and lcParam the result. lcParam starts with no value, but each block assigns it before
        ' Trim reads it, and no Catch reads it.
        Dim lcParam As String
        Dim RetVal As String = ""

        '---------------------------------------------------------------------------
        Current.Session("gs_DefaultGENCOMP") = "GEN:COMP"
        ' The codes are stored as they come back. Nothing here checks that they follow the GEN:xxx
        ' form of the defaults.
        Try
            ' ParamName picks one BQSTable row, and its ParamValue is taken as the activity code
            ' text. Example: a stored value of LEAVE:COMP replaces GEN:COMP, while a value of only
            ' spaces keeps GEN:COMP.
            RetVal = "SELECT ParamValue FROM BQSTable WHERE ParamName = 'ACTIVITY_COMP' ;"
            lcParam = gf_ExecuteQueryScalar(RetVal, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_DefaultGENCOMP") = lcParam
            End If
        Catch ex As Exception

        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("gs_DefaultGENHOL") = "GEN:HOL"
        Try
            ' ACTIVITY_HOL, ACTIVITY_SICK and ACTIVITY_VAC follow the same steps as ACTIVITY_COMP.
            ' Each has its own default and its own Try, so a missing or failing parameter only
            ' reverts its own code.
            RetVal = "SELECT ParamValue FROM BQSTable WHERE ParamName ='ACTIVITY_HOL';"
            lcParam = gf_ExecuteQueryScalar(RetVal, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_DefaultGENHOL") = lcParam
            End If
        Catch

        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("gs_DefaultGENSICK") = "GEN:SICK"
        Try
            RetVal = "SELECT ParamValue FROM BQSTable WHERE ParamName ='ACTIVITY_SICK';"
            lcParam = gf_ExecuteQueryScalar(RetVal, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_DefaultGENSICK") = lcParam
            End If
        Catch

        End Try
        '---------------------------------------------------------------------------
        '---------------------------------------------------------------------------
        Current.Session("gs_DefaultGENVAC") = "GEN:VAC"
        Try
            ' Every lookup reads cnGlobal from the session at the moment of the call, so all five
            ' parameters use the connection stored there when the method starts, unless it is
            ' changed while the method runs.
            RetVal = "SELECT ParamValue FROM BQSTable WHERE ParamName ='ACTIVITY_VAC';"
            lcParam = gf_ExecuteQueryScalar(RetVal, Current.Session("cnGlobal"))
            If lcParam.Trim <> "" Then
                Current.Session("gs_DefaultGENVAC") = lcParam
            End If
        Catch

        End Try
        '---------------------------------------------------------------------------

        '---------------------------------------------------------------------------
        Current.Session("DecimalPlacesForAmounts") = 2
        ' The default is the Integer 2 and the override is converted to Integer, so this key holds
        ' an Integer after this method runs.
        Try
            ' MISC_DECIMAL_PLACES is read as text like the other parameters and is only converted
            ' to a number when it is stored.
            RetVal = "SELECT ParamValue FROM BQSTable WHERE ParamName ='MISC_DECIMAL_PLACES';"
            lcParam = gf_ExecuteQueryScalar(RetVal, Current.Session("cnGlobal"))
            ' A blank value leaves 2 without attempting the conversion, so an empty setting never
            ' reaches CType. Example: a ParamValue of 4 stores the Integer 4, and a ParamValue of
            ' only spaces keeps 2.
            If lcParam.Trim <> "" Then
                ' CType on a String uses VB numeric conversion. "3" gives 3. "2.5" rounds to even
                ' and gives 2, while "3.5" gives 4. Text that is not a number, or a value too
                ' large for Integer, throws, and the Catch keeps 2. A negative value such as "-1"
                ' is stored as it is.
                Current.Session("DecimalPlacesForAmounts") = CType(lcParam, Integer)
            End If
        Catch
        End Try
        '---------------------------------------------------------------------------


    End Sub

#End Region

End Module
