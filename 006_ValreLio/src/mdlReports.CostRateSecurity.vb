Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.ReportAppServer
Imports CrystalDecisions.ReportAppServer.ReportDefModel
Imports CrystalDecisions.ReportAppServer.Controllers
Imports CrystalDecisions.ReportAppServer.ClientDoc
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportAppServer.DataDefModel

Partial Public Module mdlReports

	''' <summary>
	''' Hides cost figures in pRpt and its subreports from users whose report centre security denies
	''' them. It gathers the field names each denied bit covers, widens that list to every formula
	''' and running total built on those names, and then suppresses each field object or text object
	''' whose data source contains any entry. All changes are made on the report passed in, through
	''' its client document.
	''' </summary>
	Private Sub fp_ApplyCostRateSecurity_ReportTemplates(ByRef pRpt As ReportDocument)
		Try
			' Only a secured session whose user is not SUPERVISOR is filtered; the name is
			' compared upper-cased, so any casing of SUPERVISOR sees every cost and the report is
			' left untouched.
			If HttpContext.Current.Session("gb_SecurityOn") = True AndAlso HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
				' larrSecurityControl grows while the main report is scanned.
				' larrSecurityControlName keeps only the starting entries, for the subreports.
				Dim larrSecurityControl As New ArrayList
				Dim larrSecurityControlName As New ArrayList
				If Not gf_GetSingleSecuritySetting(SecurityModuleID.ReportCenter, ReportCenterSecParam.TimeCostRate) Then
					larrSecurityControl.Add("{TimeEntry.TECostRate}")
					larrSecurityControl.Add("{FeeScheduleDetail.FSCostRate}")
					' An entry that is a formula comment line marks any formula whose text carries
					' that same comment as restricted, even when it names no cost field.
					larrSecurityControl.Add("//Time Cost Security")
					larrSecurityControlName.Add("{TimeEntry.TECostRate}")
					larrSecurityControlName.Add("{FeeScheduleDetail.FSCostRate}")
					larrSecurityControlName.Add("//Time Cost Security")
				End If
				If Not gf_GetSingleSecuritySetting(SecurityModuleID.ReportCenter, ReportCenterSecParam.ExpenseLogCost) Then
					larrSecurityControl.Add("{ExpenseLog.ELCost}")
					larrSecurityControl.Add("{FeeScheduleDetailExp.ExpCost}")
					larrSecurityControl.Add("//Expense Log Cost Security")
					larrSecurityControlName.Add("{ExpenseLog.ELCost}")
					larrSecurityControlName.Add("{FeeScheduleDetailExp.ExpCost}")
					larrSecurityControlName.Add("//Expense Log Cost Security")
				End If
				' The TimeExpense cost rate is hidden when either the time cost bit or the expense
				' cost bit is denied, not only when both are.
				If Not gf_GetSingleSecuritySetting(SecurityModuleID.ReportCenter, ReportCenterSecParam.TimeCostRate) OrElse Not gf_GetSingleSecuritySetting(SecurityModuleID.ReportCenter, ReportCenterSecParam.ExpenseLogCost) Then
					larrSecurityControl.Add("{TimeExpense.TECostRate}")
					larrSecurityControl.Add("//TimeExpense Cost Security")
					larrSecurityControlName.Add("{TimeExpense.TECostRate}")
					larrSecurityControlName.Add("//TimeExpense Cost Security")
				End If
				If Not gf_GetSingleSecuritySetting(SecurityModuleID.ReportCenter, ReportCenterSecParam.MasterFilesCost) Then
					larrSecurityControl.Add("{Activity.AC_CostRate}")
					larrSecurityControl.Add("{Expense.ExpCost}")
					larrSecurityControl.Add("{Employee.EmpCostRate}")
					larrSecurityControl.Add("{Employee.EmpCostRate}")
					larrSecurityControl.Add("{Employee.EmpOTCostRate}")
					larrSecurityControl.Add("//Master Cost Security")
					larrSecurityControlName.Add("{Activity.AC_CostRate}")
					larrSecurityControlName.Add("{Expense.ExpCost}")
					larrSecurityControlName.Add("{Employee.EmpCostRate}")
					larrSecurityControlName.Add("{Employee.EmpCostRate}")
					larrSecurityControlName.Add("{Employee.EmpOTCostRate}")
					larrSecurityControlName.Add("//Master Cost Security")
				End If
				If Not gf_GetSingleSecuritySetting(SecurityModuleID.ReportCenter, ReportCenterSecParam.BudgetCost) Then
					larrSecurityControl.Add("{BudgetActivity.BACostRate}")
					larrSecurityControl.Add("{BudgetExpense.BEAmt}")
					larrSecurityControl.Add("{BudgetComparisonByActivity.BudgetedCostAmount}")
					larrSecurityControl.Add("{BudgetComparisonByActivity.SpentCostAmount}")
					larrSecurityControl.Add("{BudgetComparisonByExpense.SpentCostAmount}")
					larrSecurityControl.Add("{BudgetComparisonByEmployee.SpentCostAmount}")
					larrSecurityControl.Add("{BudgetComparisonByEmployeeEXP.SpentCostAmount}")
					larrSecurityControl.Add("//Budget Cost Security")
					larrSecurityControlName.Add("{BudgetActivity.BACostRate}")
					larrSecurityControlName.Add("{BudgetExpense.BEAmt}")
					larrSecurityControlName.Add("{BudgetComparisonByActivity.BudgetedCostAmount}")
					larrSecurityControlName.Add("{BudgetComparisonByActivity.SpentCostAmount}")
					larrSecurityControlName.Add("{BudgetComparisonByExpense.SpentCostAmount}")
					larrSecurityControlName.Add("{BudgetComparisonByEmployee.SpentCostAmount}")
					larrSecurityControlName.Add("{BudgetComparisonByEmployeeEXP.SpentCostAmount}")
					larrSecurityControlName.Add("//Budget Cost Security")
				End If

				' With every bit granted there is nothing to hide, so the report keeps all of its
				' objects.
				If larrSecurityControl.Count = 0 Then Exit Sub
				' lintFilterCount is the 1-based position of the current formula in FormulaFields
				' and bounds the backward lookup below.
				Dim lintFilterCount As Integer = 0
				For Each crFormulaFieldDefinition As FormulaFieldDefinition In pRpt.DataDefinition.FormulaFields
					lintFilterCount = lintFilterCount + 1
					Dim sCount As Integer = larrSecurityControl.Count
					' The loop's upper bound is read once at its start, so names added during this
					' pass are not tested against the same formula.
					For i As Integer = 0 To sCount - 1
						If CStr(crFormulaFieldDefinition.Text & "").Contains(CStr(larrSecurityControl(i))) = True Then
							' Example: if @Margin's text is "{TimeEntry.TECostRate} * 2", then
							' "{@Margin}" is added, and any later formula that uses @Margin is
							' caught by this same test when the outer loop reaches it.
							larrSecurityControl.Add("{@" & crFormulaFieldDefinition.Name & "}")
							' An error while reading an earlier formula is swallowed, and the scan
							' of the remaining formulas goes on.
							Try
								' Formulas before this one were already passed over, so those
								' among them (up to and including this one) whose text uses the
								' new formula are added here. If @Total at index 0 holds
								' "{@Margin}", then "{@Total}" joins the list. This looks back
								' only one level.
								For j As Integer = 0 To lintFilterCount - 1
									If CStr(pRpt.DataDefinition.FormulaFields.Item(j).Text & "").Contains("{@" & crFormulaFieldDefinition.Name & "}") = True Then
										larrSecurityControl.Add("{@" & pRpt.DataDefinition.FormulaFields.Item(j).Name & "}")
									End If
								Next
							Catch ex As Exception
							End Try
							sCount = sCount - 1
						End If
					Next
				Next

				' A running total that summarizes a restricted field or formula is added by its
				' own FormulaName, so objects showing the total are hidden as well.
				For Each crRunningTotalFieldDefinition As RunningTotalFieldDefinition In pRpt.DataDefinition.RunningTotalFields
					Dim sCount As Integer = larrSecurityControl.Count
					For i As Integer = 0 To sCount - 1
						If CStr(crRunningTotalFieldDefinition.SummarizedField.FormulaName & "").Contains(CStr(larrSecurityControl(i))) = True Then
							larrSecurityControl.Add(crRunningTotalFieldDefinition.FormulaName)
							sCount = sCount - 1
						End If
					Next
				Next

				' Suppression goes through the report application server model of the same report,
				' whose object controller must receive each change before it takes effect.
				Dim crReportClientDoc As ISCDReportClientDocument = pRpt.ReportClientDocument
				Dim crReportObjects As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects = crReportClientDoc.ReportDefController.ReportObjectController.GetAllReportObjects()
				Try
					For Each crReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObject In crReportObjects
						If crReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindField Then
							Dim lfldField As CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject
							lfldField = crReportObject
							For Each lvarRestrictedFields As Object In larrSecurityControl
								' Contains does a substring test, and the entries keep their
								' braces, so "{Employee.EmpCostRate}" does not match
								' "{Employee.EmpOTCostRate}". A field can match several entries
								' and is then modified once for each of them.
								If lfldField.DataSourceName.Contains(lvarRestrictedFields.ToString) Then
									' The conditional suppress formula is cleared first, so that a
									' formula in the template cannot show the field again. Modify
									' then commits the object to the report.
									lfldField.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrObjectFormatConditionFormulaTypeEnum.crObjectFormatConditionFormulaTypeEnableSuppress).Text = ""
									lfldField.Format.EnableSuppress = True
									crReportClientDoc.ReportDefController.ReportObjectController.Modify(lfldField, lfldField)
								End If
							Next
						ElseIf crReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindText Then
							Dim lttxText As CrystalDecisions.ReportAppServer.ReportDefModel.TextObject
							lttxText = crReportObject
							Dim lparaphs As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraphs
							Dim lparaph As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraph
							Dim lparaphElements As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElements
							Dim lparaphElement As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElement
							lparaphs = lttxText.Paragraphs
							' One restricted field inside a text object hides the whole object.
							' lbolExit ends both the paragraph loop and the element loop once that
							' is done.
							Dim lbolExit As Boolean = False
							For Each lparaph In lparaphs
								If lbolExit = True Then
									Exit For
								End If
								lparaphElements = lparaph.ParagraphElements
								For Each lparaphElement In lparaphElements
									If lbolExit Then
										Exit For
									End If
									If lparaphElement.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then
										Dim lpfeParagraphField As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement
										lpfeParagraphField = lparaphElement
										For Each lvarRestrictedFields As Object In larrSecurityControl
											If lpfeParagraphField.DataSource.Contains(lvarRestrictedFields.ToString) Then
												lttxText.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrObjectFormatConditionFormulaTypeEnum.crObjectFormatConditionFormulaTypeEnableSuppress).Text = ""
												lttxText.Format.EnableSuppress = True
												crReportClientDoc.ReportDefController.ReportObjectController.Modify(lttxText, lttxText)
												lbolExit = True
												Exit For
											End If
										Next
									End If
								Next
							Next
						ElseIf crReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindSubreport Then
							' Each subreport starts again from the base list, not from the main
							' report's grown list, so formula names found in the main report do
							' not suppress subreport formulas that happen to share a name. The
							' subreport's own formulas are then traced the same way.
							Dim larrSecurityControlSubrpt As New ArrayList
							larrSecurityControlSubrpt.AddRange(larrSecurityControlName)
							Dim lsrSubrpt As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject
							lsrSubrpt = crReportObject
							' Objects are read and modified through the subreport's client
							' document. Its formulas and running totals come from the engine's
							' Subreports item with the same name.
							Dim CrSubReportDoc As CrystalDecisions.ReportAppServer.Controllers.SubreportClientDocument = crReportClientDoc.SubreportController.GetSubreport(lsrSubrpt.SubreportName)
							Dim lRptOBjs As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
							lRptOBjs = CrSubReportDoc.ReportDefController.ReportObjectController.GetAllReportObjects()

							Dim lintFilterSubrptCount As Integer = 0
							' This repeats the main report's formula tracing, with
							' lintFilterSubrptCount as the 1-based position within the subreport's
							' formulas.
							For Each crSubFormulaFieldDefinition As FormulaFieldDefinition In pRpt.Subreports.Item(lsrSubrpt.SubreportName).DataDefinition.FormulaFields
								lintFilterSubrptCount = lintFilterSubrptCount + 1
								Dim sCount As Integer = larrSecurityControlSubrpt.Count
								For i As Integer = 0 To sCount - 1
									If CStr(crSubFormulaFieldDefinition.Text & "").Contains(CStr(larrSecurityControlSubrpt(i))) = True Then
										larrSecurityControlSubrpt.Add("{@" & crSubFormulaFieldDefinition.Name & "}")
										Try
											For j As Integer = 0 To lintFilterSubrptCount - 1
												If CStr(pRpt.Subreports.Item(lsrSubrpt.SubreportName).DataDefinition.FormulaFields.Item(j).Text & "").Contains("{@" & crSubFormulaFieldDefinition.Name & "}") = True Then
													larrSecurityControlSubrpt.Add("{@" & pRpt.Subreports.Item(lsrSubrpt.SubreportName).DataDefinition.FormulaFields.Item(j).Name & "}")
												End If
											Next
										Catch ex As Exception
										End Try
										sCount = sCount - 1
									End If
								Next
							Next

							' Running totals of the subreport that summarize a restricted entry
							' are added to the subreport's own list.
							For Each crSubRunningTotalFieldDefinition As RunningTotalFieldDefinition In pRpt.Subreports.Item(lsrSubrpt.SubreportName).DataDefinition.RunningTotalFields
								Dim sCount As Integer = larrSecurityControlSubrpt.Count
								For i As Integer = 0 To sCount - 1
									If CStr(crSubRunningTotalFieldDefinition.SummarizedField.FormulaName & "").Contains(CStr(larrSecurityControlSubrpt(i))) = True Then
										larrSecurityControlSubrpt.Add(crSubRunningTotalFieldDefinition.FormulaName)
										sCount = sCount - 1
									End If
								Next
							Next

							' The same rules apply here as in the main report: matching fields
							' lose their suppress formula and are suppressed, and a text object is
							' hidden on its first restricted field. Changes are committed through
							' the subreport's controller.
							For Each crReportobjSubRept As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObject In lRptOBjs
								If crReportobjSubRept.Kind = CrReportObjectKindEnum.crReportObjectKindField Then
									Dim lfldSubField As CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject
									lfldSubField = crReportobjSubRept
									For Each lvarRestrictedFields As Object In larrSecurityControlSubrpt
										If lfldSubField.DataSourceName.Contains(lvarRestrictedFields.ToString) Then
											lfldSubField.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrObjectFormatConditionFormulaTypeEnum.crObjectFormatConditionFormulaTypeEnableSuppress).Text = ""
											lfldSubField.Format.EnableSuppress = True
											CrSubReportDoc.ReportDefController.ReportObjectController.Modify(lfldSubField, lfldSubField)
										End If
									Next
								ElseIf crReportobjSubRept.Kind = CrReportObjectKindEnum.crReportObjectKindText Then
									Dim lttxSubText As CrystalDecisions.ReportAppServer.ReportDefModel.TextObject
									lttxSubText = crReportobjSubRept
									Dim lSubparaphs As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraphs
									Dim lSubparaph As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraph
									Dim lSubparaphElements As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElements
									Dim lSubparaphElement As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElement
									lSubparaphs = lttxSubText.Paragraphs
									Dim lbolExit As Boolean = False
									For Each lSubparaph In lSubparaphs
										If lbolExit = True Then
											Exit For
										End If
										lSubparaphElements = lSubparaph.ParagraphElements
										For Each lSubparaphElement In lSubparaphElements
											If lbolExit Then
												Exit For
											End If
											If lSubparaphElement.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then
												Dim lpfeParagraphField As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement
												lpfeParagraphField = lSubparaphElement
												For Each lvarRestrictedFields As Object In larrSecurityControlSubrpt
													If lpfeParagraphField.DataSource.Contains(lvarRestrictedFields.ToString) Then
														lttxSubText.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrObjectFormatConditionFormulaTypeEnum.crObjectFormatConditionFormulaTypeEnableSuppress).Text = ""
														lttxSubText.Format.EnableSuppress = True
														CrSubReportDoc.ReportDefController.ReportObjectController.Modify(lttxSubText, lttxSubText)
														lbolExit = True
														Exit For
													End If
												Next
											End If
										Next
									Next
								End If
							Next

						End If
					Next
				Catch ex As Exception
					' Throw on its own rethrows with the original stack trace. Any failure in the
					' object scan therefore reaches the caller; only errors in the backward
					' formula lookups are swallowed.
					Throw
				End Try
			End If
		Catch ex As Exception
			' The outer handler also rethrows, so errors from the security lookups and the formula
			' scans reach the caller unchanged.
			Throw
		End Try
	End Sub

End Module
