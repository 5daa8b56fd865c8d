' Adjusts Crystal Reports documents through their Report Application Server client document, where
' each edit to a section or report object is committed back through a controller. One routine
' removes specific memo-length suppress conditions from page-header and first-area sections.
' Another puts the current culture's currency symbol on currency fields and text-embedded fields
' in the report and its subreports. A third points the decimal symbol of hours and units fields at
' a shared formula variable, recursing into subreports. Every routine swallows exceptions, so a
' failure part-way leaves the edits already made in place and the caller sees no error.
Imports Microsoft.VisualBasic
Imports System.Web

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportAppServer.ReportDefModel
Imports CrystalDecisions.ReportAppServer.DataDefModel
Imports CrystalDecisions.ReportAppServer.Controllers

Imports System.Data.SqlClient



Imports ZetaExport

Partial Public Module mdlReports

	''' <summary>
	''' Finds sections whose suppress formula tests a memo field for a length of at most 111 and
	''' clears that condition, so the sections are no longer suppressed by it. A section matches
	''' only when its upper-cased suppress formula contains the exact search text, including the
	''' single space before &lt;=; a formula written as &lt;= 111 is left alone.
	''' </summary>
	Public Sub gp_WSSpecific_MemoSectionFormating(ByRef pRPT As CrystalDecisions.CrystalReports.Engine.ReportDocument)

		Try
			Dim lrpt As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
			lrpt = pRPT.ReportClientDocument

			Dim PageHeaderSection As New CrystalDecisions.ReportAppServer.ReportDefModel.Sections
			Dim DetailsSection As New CrystalDecisions.ReportAppServer.ReportDefModel.Sections

			PageHeaderSection = lrpt.ReportDefController.ReportDefinition.PageHeaderArea.Sections

			DetailsSection = lrpt.ReportDefController.ReportDefinition(0).Sections ' 0 for Details

			Dim SectionPH As CrystalDecisions.ReportAppServer.ReportDefModel.Section
			For Each SectionPH In PageHeaderSection
				' Text is checked for Nothing first because a section without a suppress formula
				' has no text to upper-case. The closing brace in the search text keeps
				' TRANSACTIONMEMO from matching a formula on TRANSACTIONMEMO2.
				If SectionPH.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrSectionAreaFormatConditionFormulaTypeEnum.crSectionAreaConditionFormulaTypeEnableSuppress).Text IsNot Nothing AndAlso SectionPH.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrSectionAreaFormatConditionFormulaTypeEnum.crSectionAreaConditionFormulaTypeEnableSuppress).Text.ToUpper.IndexOf("LENGTH({TRANSACTIONTABLE.TRANSACTIONMEMO}) <=111") <> -1 Then
					' Both the formula and the fixed suppress flag are cleared, since either one
					' left set could still hide the section.
					SectionPH.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrSectionAreaFormatConditionFormulaTypeEnum.crSectionAreaConditionFormulaTypeEnableSuppress).Text = ""
					SectionPH.Format.EnableSuppress = False
					' Edits made to the section's Format object take effect in the client document
					' only once they are handed back through the section controller.
					lrpt.ReportDefController.ReportSectionController.SetProperty(SectionPH, CrystalDecisions.ReportAppServer.Controllers.CrReportSectionPropertyEnum.crReportSectionPropertyFormat, SectionPH.Format)
				End If
			Next

			Dim Section As CrystalDecisions.ReportAppServer.ReportDefModel.Section
			For Each Section In DetailsSection
				' Same test as the page-header loop, but for the second memo field and only for
				' the sections of the area at position 0.
				If Section.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrSectionAreaFormatConditionFormulaTypeEnum.crSectionAreaConditionFormulaTypeEnableSuppress).Text IsNot Nothing AndAlso Section.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrSectionAreaFormatConditionFormulaTypeEnum.crSectionAreaConditionFormulaTypeEnableSuppress).Text.ToUpper.IndexOf("LENGTH({TRANSACTIONTABLE.TRANSACTIONMEMO2}) <=111") <> -1 Then
					Section.Format.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrSectionAreaFormatConditionFormulaTypeEnum.crSectionAreaConditionFormulaTypeEnableSuppress).Text = ""
					Section.Format.EnableSuppress = False
					lrpt.ReportDefController.ReportSectionController.SetProperty(Section, CrystalDecisions.ReportAppServer.Controllers.CrReportSectionPropertyEnum.crReportSectionPropertyFormat, Section.Format)
				End If
			Next

		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' Replaces generic entity words in a report title with labels held in session, editing the
	''' caller's string in place. Matching is case-sensitive and on substrings, so Projects becomes
	''' the project label followed by s. A label that itself contains a later word, such as Client
	''' inside the project label, is rewritten again by the later step.
	''' </summary>
	Private Sub gp_ApplyCustomLabels_ReportName(ByRef pReportName As String)
		' If the context or session is unavailable, the exception ends the chain and the name
		' keeps the replacements already applied.
		Try
			pReportName = pReportName.Replace("Project", HttpContext.Current.Session("gs_Project_CusLabels_0"))
			pReportName = pReportName.Replace("Client", HttpContext.Current.Session("Client_CustomLabel"))
			pReportName = pReportName.Replace("Employee", HttpContext.Current.Session("gs_Employee_CusLabels_0"))
			pReportName = pReportName.Replace("Vendor", HttpContext.Current.Session("VNDRCustonLabel"))
			pReportName = pReportName.Replace("Activity", HttpContext.Current.Session("Activity_CustomLabel"))
			pReportName = pReportName.Replace("Expense", HttpContext.Current.Session("EC_CustomLabel"))
			' Plural is folded to singular first so both forms end up as the one purchase-order
			' label. Purchase Orders by Vendor gets the vendor label at the earlier step, then
			' becomes Purchase Order by that label, and finally takes the purchase-order label.
			pReportName = pReportName.Replace("Purchase Orders", "Purchase Order")
			pReportName = pReportName.Replace("Purchase Order", HttpContext.Current.Session("PurchaseOrder_CustomLabel"))
			pReportName = pReportName.Replace("Budget", HttpContext.Current.Session("Budget_CustomLabel"))
			pReportName = pReportName.Replace("Estimate", HttpContext.Current.Session("Estimate_CustomLabel"))
		Catch ex As Exception
			'DO NOTHING
		End Try
	End Sub

	''' <summary>
	''' For the fi-FI and en-GB cultures only, sets the currency symbol of matching fields in the
	''' report and its subreports to the current culture's symbol by means of a Crystal condition
	''' formula. Other cultures leave the report untouched.
	''' </summary>
	Public Sub gp_SetCurrencySymbols(ByRef prpt As CrystalDecisions.CrystalReports.Engine.ReportDocument)
		Dim ls_CurrencySymbol As String
		Try
			' Exact culture names are compared, so en-US or a neutral fi culture does not qualify.
			If System.Globalization.CultureInfo.CurrentCulture.Name = "fi-FI" OrElse System.Globalization.CultureInfo.CurrentCulture.Name = "en-GB" Then
				' The symbol is wrapped in double quotes so the formula text is a Crystal string
				' literal; under en-GB the formula text is £ enclosed in quotes.
				ls_CurrencySymbol = """" & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & """"

				If Not String.IsNullOrEmpty(ls_CurrencySymbol) Then
					Dim lrtpt As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
					lrtpt = prpt.ReportClientDocument

					Dim llo_Objects As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
					llo_Objects = lrtpt.ReportDefController.ReportObjectController.GetAllReportObjects()

					Dim llo_ReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObject
					For Each llo_ReportObject In llo_Objects
						If llo_ReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindField Then
							Dim lfi_FieldObject As CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject
							lfi_FieldObject = llo_ReportObject

							' A field qualifies if its value type is currency, or if it is a
							' number field carrying any symbol except empty or %, so percentage
							' fields keep their % sign.
							If lfi_FieldObject.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeCurrencyField OrElse (lfi_FieldObject.FieldFormat.NumericFormat.CurrencySymbol <> "" AndAlso lfi_FieldObject.FieldFormat.NumericFormat.CurrencySymbol <> "%") Then
								' Syntax is set to Crystal before the text so the quoted literal
								' is read as a Crystal formula.
								lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Syntax = CrFormulaSyntaxEnum.crFormulaSyntaxCrystal
								lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = ls_CurrencySymbol

								' The same object is passed as both old and new, committing the
								' in-place format change through the object controller.
								lrtpt.ReportDefController.ReportObjectController.Modify(lfi_FieldObject, lfi_FieldObject)
							End If
						ElseIf llo_ReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindText Then
							Dim lto_TextObject As CrystalDecisions.ReportAppServer.ReportDefModel.TextObject
							lto_TextObject = llo_ReportObject

							Dim lps_Paragraphs As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraphs
							lps_Paragraphs = lto_TextObject.Paragraphs

							Dim lp_Paragraph As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraph
							Dim lpes_Elements As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElements
							Dim lpe_Element As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElement
							For Each lp_Paragraph In lps_Paragraphs
								lpes_Elements = lp_Paragraph.ParagraphElements

								For Each lpe_Element In lpes_Elements
									If lpe_Element.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then
										Dim lfi_FieldObject As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement
										lfi_FieldObject = lpe_Element

										' Fields embedded in text are matched only by their
										' symbol; no value-type test is made for paragraph
										' elements.
										If lfi_FieldObject.FieldFormat.NumericFormat.CurrencySymbol <> "" AndAlso lpe_Element.FieldFormat.NumericFormat.CurrencySymbol <> "%" Then
											lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Syntax = CrFormulaSyntaxEnum.crFormulaSyntaxCrystal
											lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = ls_CurrencySymbol

											' The embedded element belongs to the text object, so
											' the whole text object is committed, once for each
											' matching field it contains.
											lrtpt.ReportDefController.ReportObjectController.Modify(lto_TextObject, lto_TextObject)
										End If
									End If
								Next
							Next

						ElseIf llo_ReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindSubreport Then
							Dim lso_SubReport As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject
							lso_SubReport = llo_ReportObject

							Dim lsubreport As SubreportClientDocument
							' A subreport is reached through its own client document, fetched by
							' name. Its changes are committed through that document's controller
							' rather than the main report's.
							lsubreport = lrtpt.SubreportController.GetSubreport(lso_SubReport.SubreportName)

							Dim llo_SubObjects As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
							llo_SubObjects = lsubreport.ReportDefController.ReportObjectController.GetAllReportObjects()

							Dim llo_SubReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObject
							For Each llo_SubReportObject In llo_SubObjects
								If llo_SubReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindField Then
									Dim lfi_FieldObject As CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject
									lfi_FieldObject = llo_SubReportObject

									If lfi_FieldObject.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeCurrencyField OrElse (lfi_FieldObject.FieldFormat.NumericFormat.CurrencySymbol <> "" AndAlso lfi_FieldObject.FieldFormat.NumericFormat.CurrencySymbol <> "%") Then
										lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Syntax = CrFormulaSyntaxEnum.crFormulaSyntaxCrystal
										lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = ls_CurrencySymbol

										lsubreport.ReportDefController.ReportObjectController.Modify(lfi_FieldObject, lfi_FieldObject)
									End If
								ElseIf llo_SubReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindText Then
									Dim lto_TextObject As CrystalDecisions.ReportAppServer.ReportDefModel.TextObject
									lto_TextObject = llo_SubReportObject

									Dim lps_Paragraphs As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraphs
									lps_Paragraphs = lto_TextObject.Paragraphs

									Dim lp_Paragraph As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraph
									Dim lpes_Elements As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElements
									Dim lpe_Element As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElement
									For Each lp_Paragraph In lps_Paragraphs
										lpes_Elements = lp_Paragraph.ParagraphElements

										For Each lpe_Element In lpes_Elements
											If lpe_Element.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then
												Dim lfi_FieldObject As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement
												lfi_FieldObject = lpe_Element

												If lfi_FieldObject.FieldFormat.NumericFormat.CurrencySymbol <> "" AndAlso lpe_Element.FieldFormat.NumericFormat.CurrencySymbol <> "%" Then
													lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Syntax = CrFormulaSyntaxEnum.crFormulaSyntaxCrystal
													lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = ls_CurrencySymbol

													lsubreport.ReportDefController.ReportObjectController.Modify(lto_TextObject, lto_TextObject)
												End If
											End If
										Next
									Next

								End If
							Next

						End If
					Next

				End If

			End If
		Catch ex As Exception
			'Do Nothing
		End Try
	End Sub
	''' <summary>
	''' Points the decimal separator of hours and expense-unit number fields at the shared Crystal
	''' string variable DecimalChar, for reports that define the GetDateFormat formula. Callers use
	''' the defaults for the main report. The method calls itself with pIsSubReport True and the
	''' subreport object to handle each subreport.
	''' </summary>
	Public Sub fp_UpdateHoursUnitsDecimalCharacter_InvoiceTemplates(ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, Optional ByRef pIsSubReport As Boolean = False, Optional ByRef pSubReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject = Nothing)
		Try
			' The test always reads the main report's formula fields, even on the recursive call,
			' so a subreport is processed only when its parent defines the formula. Find returns
			' -1 when the formula is absent.
			If pRpt.ReportClientDocument.DataDefController.DataDefinition.FormulaFields.Find("{@GetDateFormat}", CrystalDecisions.ReportAppServer.DataDefModel.CrFieldDisplayNameTypeEnum.crFieldDisplayNameFormula, CrystalDecisions.ReportAppServer.DataDefModel.CeLocale.ceLocaleUserDefault) <> -1 Then
				Dim llo_Objects As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
				Dim lrpt As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
				Dim lsubreport As CrystalDecisions.ReportAppServer.Controllers.SubreportClientDocument = Nothing

				If pIsSubReport = False Then
					lrpt = pRpt.ReportClientDocument
					llo_Objects = lrpt.ReportDefController.ReportObjectController.GetAllReportObjects()
				Else
					Dim lo_SubReport As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject
					lo_SubReport = pSubReportObject

					lrpt = pRpt.ReportClientDocument
					' lsubreport stays Nothing on the main-report path and is used only when
					' pIsSubReport is True.
					lsubreport = lrpt.SubreportController.GetSubreport(lo_SubReport.SubreportName)
					llo_Objects = lsubreport.ReportDefController.ReportObjectController.GetAllReportObjects
				End If

				Dim lfi_FieldObject As CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject
				Dim llo_ReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObject
				For Each llo_ReportObject In llo_Objects
					If llo_ReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindField Then
						lfi_FieldObject = llo_ReportObject
						If lfi_FieldObject.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeNumberField Then
							' Data source names are upper-cased, so {@Hours} or
							' {ExpenseLog.ELUnits} also match. {@TEHOURS} is listed separately
							' because the text {@HOURS} does not occur inside it.
							If lfi_FieldObject.DataSourceName.ToUpper.Contains("{@HOURS}") OrElse lfi_FieldObject.DataSourceName.ToUpper.Contains("{@TEHOURS}") OrElse lfi_FieldObject.DataSourceName.ToUpper.Contains("{EXPENSELOG.ELUNITS}") Then

								' The formula only yields DecimalChar, so at render time the
								' separator is whatever the report has stored in that shared
								' variable.
								lfi_FieldObject.FieldFormat.NumericFormat.ConditionFormulas(CrystalDecisions.ReportAppServer.ReportDefModel.CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeDecimalSymbol).Text = "Shared Stringvar DecimalChar;"
								If pIsSubReport = False Then
									lrpt.ReportDefController.ReportObjectController.Modify(lfi_FieldObject, lfi_FieldObject)
								Else
									lsubreport.ReportDefController.ReportObjectController.Modify(lfi_FieldObject, lfi_FieldObject)
								End If
							End If
						End If
					ElseIf llo_ReportObject.Kind = CrReportObjectKindEnum.crReportObjectKindSubreport Then
						' The main report document is passed down so GetSubreport can resolve the
						' subreport by name from it.
						fp_UpdateHoursUnitsDecimalCharacter_InvoiceTemplates(pRpt, True, llo_ReportObject)
					End If
				Next

			End If

		Catch ex As Exception

		End Try
	End Sub

End Module
