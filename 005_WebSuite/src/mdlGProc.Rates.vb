' Works out the bill and cost rates for one time entry of an employee on a project activity, plus
' the fee schedule classification found by the same lookup. gp_GetCorrectRates builds the result
' in layers. It starts with the employee's rates, replaces them with the activity's rates when the
' project's ACRateSwitch turns those on, and then applies the first matching fee schedule rule,
' which may set, multiply or mark up the rates. Every query runs on the session's cnGlobal
' connection. Two settings read from it decide whether zero schedule rates count and whether the
' session's default GENHOL, GENVAC, GENSICK and GENCOMP activities skip activity overtime rates.
' gf_CheckSFSClassification calls gp_GetCorrectRates and keeps only the classification.
Imports BQAccounting2017
Imports BQTimeLock2017Netx64
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security
Imports System.Math
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Reflection
Imports Jayrock.Json.Conversion
Imports System.Web.UI
Imports System.Drawing

Partial Public Module mdlGProc

#Region "Time Management"

    ''' <summary>
    ''' Results come back through the ByRef parameters. pBillRate and pCostRate are overwritten step
    ''' by step, so a later step wins whenever it assigns. The classification, minimum hours and
    ''' three tax rates are written only when a fee schedule row matches. pMemo keeps any non-empty
    ''' value the caller passed. A non-empty pFSID forces that fee schedule instead of the
    ''' project's.
    ''' </summary>
    Public Function gp_GetCorrectRates(ByVal pEmployeeID As String, ByVal pActivityID As String, ByVal pProjectID As String, ByVal pIsOT As Boolean, ByRef pBillRate As Decimal, ByRef pCostRate As Decimal, ByRef pRuleName As String, Optional ByRef pSFSClassification As String = "", Optional ByVal pFSID As String = "", Optional ByRef pMemo As String = "", Optional ByRef pMinHrs As Double = 0, Optional ByRef pSFSTax1 As Double = -9999, Optional ByRef pSFSTax2 As Double = -9999, Optional ByRef pSFSTax3 As Double = -9999)
      ' The incoming rates are kept so the Catch block can restore them. Any exception, including
      ' a CDec on a non-numeric value, leaves the caller's figures in place.
      Dim ldecBillRateIn As Decimal = pBillRate, ldecCostRateIn As Decimal = pCostRate

      Try
        Dim lFSID As String
        Dim lBillRateBase As String
        Dim lFSBillRate As String
        Dim lFSCostRate As String
        Dim lFSDirectMulti As String
        Dim lFSOTMulti As String
        Dim lFSBRMarkup As String
        Dim lStrEmp As String
        Dim lStrProj As String
        Dim lStrAct As String
        Dim lEmployeeBR As String : lEmployeeBR = vbNullString
        Dim lEmployeeOTBR As String : lEmployeeOTBR = vbNullString
        Dim lEmployeeCR As String
        Dim lSQLString As String
        Dim lADOCommand As OleDbCommand
        Dim lADODataSet As DataSet
        Dim lADODataAdapter As OleDbDataAdapter
        Dim lIsActivityRatesUsed As Boolean
        Dim lActivityUsage As String

#Region "Initialise"

        Dim lIgnoreZeroRates As Boolean = False
        ' When this setting is on, a zero rate in the fee schedule is a real value to apply. When
        ' it is off, a zero is treated as unset and the earlier employee or activity figure stays.
        lIgnoreZeroRates = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "GENERAL_ALLOW_ZERO_RATES_IN_SFS", "0", False, "", False)

#End Region

        lSQLString = "SELECT ACRateSwitch FROM Project WHERE ProjectID = '" & Replace(pProjectID, "'", "''") & "';"
        ' String.Concat with "" turns a null scalar result into an empty string, so the Trim calls
        ' below cannot fail on Nothing.
        lActivityUsage = String.Concat(gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal")), "")
        ' A blank or "0" switch means the project uses employee rates only; any other value, such
        ' as "1", turns activity rates on.
        If lActivityUsage.Trim = "" Or lActivityUsage.Trim = "0" Then
          lIsActivityRatesUsed = False
        Else
          lIsActivityRatesUsed = True
        End If

        ' The bill rate comes first. For overtime, the switch picks the source: the employee's OT
        ' bill rate, or the activity's OTBR column.
        If pIsOT = True Then

          If lIsActivityRatesUsed = False Then
            lSQLString = "SELECT EmpOTBillRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
            lEmployeeBR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))

            ' A blank employee OT bill rate falls back to the ordinary EmpBillRate, and then to 0.
            If lEmployeeBR <> "" Then
              pBillRate = CDec(lEmployeeBR)
            Else
              lSQLString = "SELECT EmpBillRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
              lEmployeeBR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
              If lEmployeeBR <> "" Then
                pBillRate = CDec(lEmployeeBR)

              Else
                pBillRate = 0
              End If
            End If

          Else
            lSQLString = "SELECT OTBR FROM Activity WHERE ActivityID = '" & Replace(pActivityID, "'", "''") & "' "
            Dim lstrIgnoreOtAct As String = String.Concat(gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_IGNORE_OT", "0", False, "", False), "")
            ' A blank setting becomes "0" because the comparison below converts the string to
            ' Boolean. "" has no Boolean value, while "0" converts to False.
            If lstrIgnoreOtAct.Trim = "" Then lstrIgnoreOtAct = "0"
            If lstrIgnoreOtAct = True Then
              ' With the setting on, the default GENHOL, GENVAC, GENSICK and GENCOMP activities
              ' are excluded, so for them the query matches no row and the lookup drops to the
              ' employee OT bill rate below.
              lSQLString += "AND (ActivityID <> '" & Replace(CStr(HttpContext.Current.Session("gs_DefaultGENHOL")), "'", "''") & "' "
              lSQLString += "AND ActivityID <> '" & Replace(CStr(HttpContext.Current.Session("gs_DefaultGENVAC")), "'", "''") & "' "
              lSQLString += "AND ActivityID <> '" & Replace(CStr(HttpContext.Current.Session("gs_DefaultGENSICK")), "'", "''") & "' "
              lSQLString += "AND ActivityID <> '" & Replace(CStr(HttpContext.Current.Session("gs_DefaultGENCOMP")), "'", "''") & "')"
            End If
            lSQLString = lSQLString + ";"
            lEmployeeOTBR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))

            ' An activity OT rate of zero counts as unset. Unlike the path without activity rates,
            ' a blank employee OT rate here goes straight to 0 without trying EmpBillRate.
            If lEmployeeOTBR <> "" And Val(lEmployeeOTBR) <> 0 Then
              pBillRate = CDec(lEmployeeOTBR)
            Else
              lSQLString = "SELECT EmpOTBillRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
              lEmployeeOTBR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
              If lEmployeeOTBR <> "" Then
                pBillRate = CDec(lEmployeeOTBR)

              Else
                pBillRate = 0
              End If

            End If
          End If
        Else
          ' For ordinary time, EmpBillRate is the base. The activity's AC_BillRate replaces it
          ' only when activity rates are on and that rate is non-zero.
          lSQLString = "SELECT EmpBillRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
          lEmployeeBR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
          If lEmployeeBR <> "" Then
            pBillRate = CDec(lEmployeeBR)

          Else
            pBillRate = 0
          End If

          If lIsActivityRatesUsed = False Then GoTo gp_NoActivityRateUsed

          lSQLString = "SELECT AC_BillRate FROM Activity WHERE ActivityID = '" & Replace(pActivityID, "'", "''") & "';"
          lEmployeeBR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
          If lEmployeeBR <> "" AndAlso CDbl(lEmployeeBR) <> 0 Then
            pBillRate = CDec(lEmployeeBR)
          End If
        End If
gp_NoActivityRateUsed:

        ' Employee cost rates are multiplied by OverheadFactor in the SQL. For overtime, an OT
        ' cost rate that is blank or not above zero falls back to the ordinary cost rate, and
        ' activity cost rates are not read at all.
        If pIsOT = True Then
          lSQLString = "SELECT EmpOTCostRate*OverheadFactor AS EmpOTCostRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
          lEmployeeCR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
          If lEmployeeCR <> "" Then
            If CDec(lEmployeeCR) > 0 Then
              pCostRate = CDec(lEmployeeCR)
              GoTo gp_AfterEmpCR
            End If
          End If

          lSQLString = "SELECT EmpCostRate*OverheadFactor AS EmpCostRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
          lEmployeeCR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
          If lEmployeeCR <> "" Then
            pCostRate = CDec(lEmployeeCR)
            GoTo gp_AfterEmpCR
          Else
            pCostRate = 0
          End If
        Else
          lSQLString = "SELECT EmpCostRate*OverheadFactor AS EmpCostRate FROM Employee WHERE EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
          lEmployeeCR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
          If lEmployeeCR <> "" Then
            pCostRate = CDec(lEmployeeCR)
          Else
            pCostRate = 0
          End If

          lSQLString = "SELECT ACRateSwitch FROM Project WHERE ProjectID = '" & Replace(pProjectID, "'", "''") & "';"
          lEmployeeCR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))

          ' As with the bill rate, AC_CostRate replaces the employee figure only when activity
          ' rates are on and the value is non-zero; it is not scaled by OverheadFactor.
          If Not lIsActivityRatesUsed Then GoTo gp_AfterEmpCR
          lSQLString = "SELECT AC_CostRate FROM Activity WHERE ActivityID = '" & Replace(pActivityID, "'", "''") & "';"
          lEmployeeCR = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
          If lEmployeeCR <> "" AndAlso CDec(lEmployeeCR) <> 0 Then
            pCostRate = CDec(lEmployeeCR)
          End If

        End If
gp_AfterEmpCR:

        ' A fee schedule passed by the caller takes precedence over the one linked to the project.
        ' With neither, the employee or activity rates found above are final.
        If pFSID = "" Then
          lSQLString = "SELECT FSID FROM Project WHERE ProjectID = '" & Replace(pProjectID, "'", "''") & "';"
          lFSID = gf_ExecuteQueryScalar(lSQLString, HttpContext.Current.Session("cnGlobal"))
        Else
          lFSID = pFSID
        End If

        If lFSID <> "" Then
          lStrEmp = pEmployeeID
          lStrProj = pProjectID
          lStrAct = pActivityID

          ' The query finds rules that match the activity directly or through an activity group,
          ' and the employee directly or through an employee group. Employee columns come from the
          ' group member, and Employee_1 columns from the employee named on the rule.
          ' EmpOTCostRate is taken from Employee_1 and EmpOTCostRate_1 from Employee, the reverse
          ' of the other pairs. EmpPayRate columns hold the cost rate without OverheadFactor.
          lSQLString = "SELECT fsd.FSID, fsd.ActivityID, fsd.FSBillRate, fsd.FSCostRate, fsd.FSOTMulti,fsd.FSMemo,fsd.FSMinHours, "
          lSQLString = lSQLString + "fsd.EmployeeID, fsd.FSDirectMulti, fsd.EGID, fsd.AGID, fsd.FSBRMarkup, " & " fsd.Classification,"
          lSQLString = lSQLString + "fsd.Tax1_Rate,fsd.Tax2_Rate,fsd.Tax3_Rate,"
          lSQLString = lSQLString + "ActivityGroupDetail.ActivityID as ActivityID_1 , EmployeeGroupDetail.EmployeeID, "
          lSQLString = lSQLString + "Employee.EmpBillRate, Employee.EmpCostRate*Employee.OverheadFactor AS EmpCostRate, "
          lSQLString = lSQLString + "Employee.EmpOTBillRate, Employee_1.EmpBillRate as EmpBillRate_1, Employee_1.EmpOTCostRate*Employee_1.OverheadFactor AS EmpOTCostRate "
          lSQLString = lSQLString + ",Employee_1.EmpCostRate*Employee_1.OverheadFactor AS EmpCostRate_1 "
          lSQLString = lSQLString + ",Employee_1.EmpOTBillRate AS EmpOTBillRate_1 "
          lSQLString = lSQLString + ",Employee_1.EmpCostRate AS EmpPayRate_1 "
          lSQLString = lSQLString + ",Employee.EmpCostRate AS EmpPayRate "
          lSQLString = lSQLString + ", Employee.EmpOTCostRate*Employee.OverheadFactor AS EmpOTCostRate_1 "
          lSQLString = lSQLString + " FROM Employee RIGHT JOIN (((FeeScheduleDetail AS fsd LEFT JOIN ActivityGroupDetail "
          lSQLString = lSQLString + "ON fsd.AGID = ActivityGroupDetail.AGID) LEFT JOIN EmployeeGroupDetail ON "
          lSQLString = lSQLString + "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
          lSQLString = lSQLString + "fsd.EmployeeID = Employee_1.EmployeeID) ON "
          lSQLString = lSQLString + "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
          lSQLString = lSQLString + " WHERE ((FSID = '" & Replace(lFSID, "'", "''") & "') "
          lSQLString = lSQLString + " AND ((fsd.ActivityID = '" & Replace(Trim(lStrAct), "'", "''") & "' OR "
          lSQLString = lSQLString + "ActivityGroupDetail.ActivityID = '" & Replace(Trim(lStrAct), "'", "''") & "') AND "
          lSQLString = lSQLString + "(fsd.EmployeeID = '" & Replace(Trim(lStrEmp), "'", "''") & "' OR "
          lSQLString = lSQLString + "EmployeeGroupDetail.EmployeeID = '" & Replace(Trim(lStrEmp), "'", "''") & "'))) Order By PriorityNumber;"
          lADODataSet = New DataSet
          lADODataAdapter = New OleDbDataAdapter
          lADOCommand = New OleDbCommand(lSQLString, HttpContext.Current.Session("cnGlobal"))
          lADODataAdapter.SelectCommand = lADOCommand
          lADODataAdapter.Fill(lADODataSet, "FSDetail")

          ' Rows are ordered by PriorityNumber and only the first is used, so the lowest priority
          ' number wins when several rules match. With no rows, the earlier rates stay.
          If lADODataSet.Tables("FSDetail").Rows.Count <> 0 Then
            With lADODataSet.Tables("FSDetail")
              ' Appending "" turns DBNull into an empty string, so "" below means the rule leaves
              ' that field blank.
              lFSBillRate = .Rows(0).Item("FSBillRate") & ""
              lFSCostRate = .Rows(0).Item("FSCostRate") & ""
              lFSOTMulti = .Rows(0).Item("FSOTMulti") & ""
              lFSDirectMulti = .Rows(0).Item("FSDirectMulti") & ""
              lFSBRMarkup = .Rows(0).Item("FSBRMarkup") & ""
              pSFSClassification = .Rows(0).Item("Classification") & ""

              If pMemo = "" Then pMemo = .Rows(0).Item("FSMemo") & ""
              pMinHrs = If(.Rows(0).Item("FSMinHours") & "" = "", 0, .Rows(0).Item("FSMinHours"))

              ' -9999, the value the tax parameters default to, is set when the rule gives no tax
              ' rate. Unless zero rates are allowed, a zero tax rate also becomes -9999.
              If lIgnoreZeroRates Then
                pSFSTax1 = If(.Rows(0).Item("Tax1_Rate") & "" = "", -9999, .Rows(0).Item("Tax1_Rate"))
                pSFSTax2 = If(.Rows(0).Item("Tax2_Rate") & "" = "", -9999, .Rows(0).Item("Tax2_Rate"))
                pSFSTax3 = If(.Rows(0).Item("Tax3_Rate") & "" = "", -9999, .Rows(0).Item("Tax3_Rate"))
              Else
                pSFSTax1 = If(.Rows(0).Item("Tax1_Rate") & "" = "" OrElse .Rows(0).Item("Tax1_Rate") = 0, -9999, .Rows(0).Item("Tax1_Rate"))
                pSFSTax2 = If(.Rows(0).Item("Tax2_Rate") & "" = "" OrElse .Rows(0).Item("Tax2_Rate") = 0, -9999, .Rows(0).Item("Tax2_Rate"))
                pSFSTax3 = If(.Rows(0).Item("Tax3_Rate") & "" = "" OrElse .Rows(0).Item("Tax3_Rate") = 0, -9999, .Rows(0).Item("Tax3_Rate"))
              End If

              ' Any zero spelling, such as "0.00", is normalised to "0" so the fixed-rate test
              ' below can compare strings.
              If lFSBillRate <> "" AndAlso Val(lFSBillRate) = 0 Then lFSBillRate = "0"

              ' Each pair holds the same figure from the two employee joins, and whichever side
              ' matched fills the other's nulls in the in-memory row. Later reads can then use
              ' either column. Nothing is written back to the database.
              If .Rows(0).Item("EmpBillRate_1") Is DBNull.Value Then .Rows(0).Item("EmpBillRate_1") = .Rows(0).Item("EmpBillRate")
              If .Rows(0).Item("EmpBillRate") Is DBNull.Value Then .Rows(0).Item("EmpBillRate") = .Rows(0).Item("EmpBillRate_1")

              If .Rows(0).Item("EmpCostRate_1") Is DBNull.Value Then .Rows(0).Item("EmpCostRate_1") = .Rows(0).Item("EmpCostRate")
              If .Rows(0).Item("EmpCostRate") Is DBNull.Value Then .Rows(0).Item("EmpCostRate") = .Rows(0).Item("EmpCostRate_1")

              If .Rows(0).Item("EmpPayRate_1") Is DBNull.Value Then .Rows(0).Item("EmpPayRate_1") = .Rows(0).Item("EmpPayRate")
              If .Rows(0).Item("EmpPayRate") Is DBNull.Value Then .Rows(0).Item("EmpPayRate") = .Rows(0).Item("EmpPayRate_1")

              If .Rows(0).Item("EmpOTCostRate_1") Is DBNull.Value Then .Rows(0).Item("EmpOTCostRate_1") = .Rows(0).Item("EmpOTCostRate")
              If .Rows(0).Item("EmpOTCostRate") Is DBNull.Value Then .Rows(0).Item("EmpOTCostRate") = .Rows(0).Item("EmpOTCostRate_1")

              ' And binds tighter than Or, so the rule's fixed bill rate is used when it is
              ' non-zero, or when it is zero and zero rates are allowed. Otherwise the rule works
              ' from multipliers and markups of the employee's rates.
              If lFSBillRate <> "" And (lFSBillRate <> "0" Or lFSBillRate = "0" And lIgnoreZeroRates) Then

                If pIsOT = True Then
                  ' With an OT multiplier both rates are scaled: a fixed rate of 100 with
                  ' multiplier 1.5 bills at 150, and a cost rate of 40 costs 60.
                  If lFSOTMulti <> "" And lFSOTMulti <> "0" Then
                    lBillRateBase = .Rows(0).Item("FSBillRate") & ""
                    If lBillRateBase = "" Then lBillRateBase = .Rows(0).Item("EmpBillRate_1")

                    pBillRate = CDbl(lBillRateBase) * CDbl(.Rows(0).Item("FSOTMulti"))

                    ' Rates come from the OT rate of the stated OT rate multiple from the fee earner

                    lFSCostRate = .Rows(0).Item("FSCostRate") & ""
                    ' A blank schedule cost becomes 0 so the multiplication cannot fail. Unless
                    ' zero rates are allowed, that zero then lets the employee OT cost fallback
                    ' below apply.
                    If lFSCostRate = "" Then lFSCostRate = 0

                    lFSCostRate = CDec(CDbl(lFSCostRate) * CDbl(.Rows(0).Item("FSOTMulti")))

                    'Check if OT cost rate defined in fee earners record if Fee Schedule rate is '0'
                    If lFSCostRate = "" OrElse (CDbl(lFSCostRate) = 0 AndAlso Not lIgnoreZeroRates) Then
                      lFSCostRate = .Rows(0).Item("EmpOTCostRate") & ""
                      ' The fallback is the employee's OT cost rate with overhead, taken as is and
                      ' not multiplied.
                      If lFSCostRate = "" Then lFSCostRate = .Rows(0).Item("EmpOTCostRate_1") & ""
                    End If

                    lFSCostRate = Trim(lFSCostRate) & ""
                    ' With no cost figure at all, the function returns with the scaled bill rate
                    ' set and the cost rate left from the employee step.
                    If lFSCostRate = "" Then Exit Function

                    pCostRate = CDbl(lFSCostRate)

                  Else
                    ' A blank or zero OT multiplier means the fixed schedule bill rate applies to
                    ' overtime unchanged.
                    pBillRate = .Rows(0).Item("FSBillRate")

                    ' The schedule cost rate replaces the employee figure only when it is present
                    ' and non-zero, or when it is zero and zero rates are allowed.
                    If Not IsDBNull(.Rows(0).Item("FSCostRate")) AndAlso (CDec(.Rows(0).Item("FSCostRate")) <> 0 _
                      Or CDec(.Rows(0).Item("FSCostRate")) = CDbl("0") And lIgnoreZeroRates = True) Then
                      pCostRate = CDec(.Rows(0).Item("FSCostRate"))
                    End If
                  End If
                Else
                  ' Ordinary time takes the fixed bill rate as is, with the same cost rule as
                  ' overtime without a multiplier.
                  pBillRate = .Rows(0).Item("FSBillRate")


                  If Not IsDBNull(.Rows(0).Item("FSCostRate")) AndAlso (CDec(.Rows(0).Item("FSCostRate")) <> 0 _
                    Or CDec(.Rows(0).Item("FSCostRate")) = CDbl("0") And lIgnoreZeroRates = True) Then
                    pCostRate = CDec(.Rows(0).Item("FSCostRate"))
                  End If
                End If 'intIsOT
              Else

                ' On this branch the schedule bill rate is blank or zero, so the base always ends
                ' up as EmpBillRate_1. Overtime with any OT multiplier, even "0", is derived from
                ' the employee. A direct multiplier instead bills pay rate times both multipliers,
                ' for example 40 x 1.5 x 2 = 120.
                If pIsOT = True And lFSOTMulti <> "" Then
                  lBillRateBase = .Rows(0).Item("FSBillRate") & ""
                  If lBillRateBase <> "" AndAlso Val(lBillRateBase) = 0 Then lBillRateBase = "0"
                  If lBillRateBase = "" Or lBillRateBase = "0" Then
                    lBillRateBase = .Rows(0).Item("EmpBillRate_1")
                  End If

                  If lFSDirectMulti <> "" Then
                    pBillRate = CDbl(.Rows(0).Item("EmpPayRate_1")) * CDbl(.Rows(0).Item("FSOTMulti")) * CDbl(.Rows(0).Item("FSDirectMulti"))
                  Else
                    pBillRate = CDbl(lBillRateBase) * CDbl(.Rows(0).Item("FSOTMulti"))
                  End If

                  ' Rates come from the OT rate of the stated OT rate multiple from the fee earner
                  lFSCostRate = .Rows(0).Item("FSCostRate") & ""

                  ' A blank or zero schedule cost falls back to EmpCostRate_1, which already
                  ' includes overhead. Either way the OT multiplier is applied next, so 50 with
                  ' 1.5 gives 75.
                  If lFSCostRate <> "" AndAlso Val(lFSCostRate) = 0 Then lFSCostRate = "0"
                  If lFSCostRate = "" Or lFSCostRate = "0" Then
                    lFSCostRate = .Rows(0).Item("EmpCostRate_1") & ""
                  End If

                  lFSCostRate = Trim(lFSCostRate) & ""

                  ' If no cost is found, the function returns with the bill rate set and the cost
                  ' rate left from the employee step.
                  If lFSCostRate = "" Then Exit Function

                  pCostRate = CDec(CDbl(lFSCostRate) * CDbl(.Rows(0).Item("FSOTMulti")))

                Else


                  ' This branch also covers overtime when the rule has no OT multiplier. Markup
                  ' takes precedence: a bill rate of 100 with markup 1.1 gives 110. Without
                  ' markup, a pay rate of 40 with direct multiplier 2.5 gives 100. With neither,
                  ' the bill rate stays as found before the schedule.
                  If lFSBRMarkup <> "" Then
                    pBillRate = CDbl(.Rows(0).Item("EmpBillRate")) * CDbl(.Rows(0).Item("FSBRMarkup"))
                  ElseIf lFSDirectMulti <> "" Then
                    pBillRate = CDbl(.Rows(0).Item("EmpPayRate")) * CDbl(.Rows(0).Item("FSDirectMulti"))
                  End If


                  ' The nested single-line Ifs set the schedule cost rate only for ordinary time
                  ' and only when zero rates are allowed. Otherwise the cost rate found before the
                  ' schedule stays.
                  If Not IsDBNull(.Rows(0).Item("FSCostRate")) Then If pIsOT = False Then If lIgnoreZeroRates Then pCostRate = CDec(.Rows(0).Item("FSCostRate"))


                  ' A cost rate still at zero takes the row's employee cost rate, or its OT cost
                  ' rate for overtime; both include overhead.
                  If pCostRate = 0 Then
                    If pIsOT = False Then
                      pCostRate = CDec(.Rows(0).Item("EmpCostRate"))
                    Else
                      pCostRate = CDec(.Rows(0).Item("EmpOTCostRate"))
                    End If
                  End If

                End If 'IsOT with multiplier
              End If


            End With
          End If

          lADODataSet = Nothing
          lADODataAdapter = Nothing
        End If

      Catch ex As Exception
        ' Errors are logged, and the bill and cost rates go back to the values passed in, so the
        ' caller does not use a partly set pair.
        gp_LogExceptionHandler(ex, False, "")
        pBillRate = ldecBillRateIn
        pCostRate = ldecCostRateIn
      End Try

    End Function

    ''' <summary>The classification of the fee schedule rule gp_GetCorrectRates applies to the entry; "" when no rule applies.</summary>
    Public Function gf_CheckSFSClassification(ByVal pProjectID As String, ByVal pActivityID As String, ByVal pEmployeeID As String) As String
      Dim ldBill, ldCost As Decimal
      Dim lsClassification As String = ""
      ' The rates are computed only to reach the fee schedule lookup and are then discarded. The
      ' call runs as ordinary time against the project's own fee schedule, so a classification
      ' comes back only when a rule matches that way.
      gp_GetCorrectRates(pEmployeeID, pActivityID, pProjectID, False, ldBill, ldCost, "", lsClassification)
      Return lsClassification
    End Function
#End Region

End Module
