' Builds the label text that reports show by filling two parallel arrays, gs_FormulaName and
' gs_FormulaValue, so that each index pairs a report formula name with its text. Each value comes
' from a session entry, either as it is or with a fixed suffix added. After filling,
' gi_PrintFormulasLoaded is set so other report code can tell the pairs are in place.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Transactions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports ValreLio.clsDBIO
Imports System.Drawing.Printing
Imports System.Web.HttpContext
Imports System.Math
Partial Public Module mdlReports

    ''' <summary>
    ''' Writes 31 pairs at indices 0 through 30 of the shared arrays and overwrites those slots.
    ''' Slots from 31 up are not touched. An exception stops the filling at that point and leaves
    ''' the later slots as they were.
    ''' </summary>
    Friend Sub fp_LoadCustomLabelArrays()

        'Process the array of custom labels in prep for loading the report formulas array
        Try
            ' Each statement writes a name and a value at s and then advances it, so both parts of
            ' a pair share one index. The order of the statements alone decides each formula's
            ' slot.
            Dim s As Int16 = 0
            ' With &, a missing session entry acts as an empty string. If the Activity label is
            ' "Task", the value is "Task ID". With no entry it is " ID".
            gs_FormulaName(s) = "LABEL_ACTIVITY_ID" : gs_FormulaValue(s) = Current.Session("Activity_CustomLabel") & " ID" : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT" : gs_FormulaValue(s) = Current.Session("Client_CustomLabel") : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT_ID" : gs_FormulaValue(s) = Current.Session("Client_CustomLabel") & " ID" : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT_BALANCE" : gs_FormulaValue(s) = Current.Session("Client_CustomLabel") & " Balance" : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT_INFORMATION" : gs_FormulaValue(s) = Current.Session("Client_CustomLabel") & " Information" : s += 1
            ' LABEL_CLIENTID repeats the text of LABEL_CLIENT_ID. Each formula name gets its own
            ' slot, so a report can use either name.
            gs_FormulaName(s) = "LABEL_CLIENTID" : gs_FormulaValue(s) = Current.Session("Client_CustomLabel") & " ID" : s += 1
            gs_FormulaName(s) = "LABEL_EXPID" : gs_FormulaValue(s) = Current.Session("gs_ExpenseCode_CusLabels_0") & " ID" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_BALANCE" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Balance" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_INFORMATION" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Information" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECTID" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " ID" : s += 1
            ' LABEL_PROJECT_ID_H repeats LABEL_PROJECTID, and LABEL_PROJECT_NAME_H below repeats
            ' LABEL_PROJECT_NAME.
            gs_FormulaName(s) = "LABEL_PROJECT_ID_H" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " ID" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_MANAGER" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Manager" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_NAME" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Name" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_NAME_AND_ADDRESS" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Name and Address" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_NAME_H" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Name" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_PHASE" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " Phase" : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_CITY" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_0") & " City" : s += 1
            gs_FormulaName(s) = "LABEL_EMPLOYEE" : gs_FormulaValue(s) = Current.Session("gs_Employee_CusLabels_0") : s += 1
            gs_FormulaName(s) = "LABEL_EMPLOYEE_NAME" : gs_FormulaValue(s) = Current.Session("gs_Employee_CusLabels_0") & " Name" : s += 1
            gs_FormulaName(s) = "LABEL_EMPLOYEE_NAME_ADDRESS" : gs_FormulaValue(s) = Current.Session("gs_Employee_CusLabels_0") & " Name and Address" : s += 1
            gs_FormulaName(s) = "LABEL_EMPLOYEE_TITLE" : gs_FormulaValue(s) = Current.Session("gs_Employee_CusLabels_0") & " Title" : s += 1
            gs_FormulaName(s) = "LABEL_EMPLOYEEID" : gs_FormulaValue(s) = Current.Session("gs_Employee_CusLabels_0") & " ID" : s += 1
            ' Both company labels come from session keys numbered 13 and 14 and take no suffix.
            gs_FormulaName(s) = "LABEL_COMPANY_MST" : gs_FormulaValue(s) = Current.Session("gs_Company_CusLabels_13") : s += 1
            gs_FormulaName(s) = "LABEL_COMPANY_MET" : gs_FormulaValue(s) = Current.Session("gs_Company_CusLabels_14") : s += 1
            '#9937 03/20/2008 Added Custom Labels for out of the box fields
            gs_FormulaName(s) = "LABEL_PROJECT_OTHER1" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_1") : s += 1
            ' The OTHER entries for project and client take session labels 1 to 3 with no suffix,
            ' matching their formula numbers.
            gs_FormulaName(s) = "LABEL_PROJECT_OTHER2" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_2") : s += 1
            gs_FormulaName(s) = "LABEL_PROJECT_OTHER3" : gs_FormulaValue(s) = Current.Session("gs_Project_CusLabels_3") : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT_OTHER1" : gs_FormulaValue(s) = Current.Session("gs_Client_CusLabels_1") : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT_OTHER2" : gs_FormulaValue(s) = Current.Session("gs_Client_CusLabels_2") : s += 1
            gs_FormulaName(s) = "LABEL_CLIENT_OTHER3" : gs_FormulaValue(s) = Current.Session("gs_Client_CusLabels_3") : s += 1

        Catch ex As Exception

        End Try

        ' This line runs after the Try block whether or not the filling finished. The flag shows
        ' that the filler ran, not that all 31 pairs were written.
        gi_PrintFormulasLoaded = True

    End Sub

End Module
