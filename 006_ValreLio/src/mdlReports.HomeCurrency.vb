' Adjusts Crystal Reports documents at run time inside a web session. It can swap the currency
' symbol on numeric fields for a formula holding the session's company currency, rewrite
' sync-status tests in record selection text as checks on link-ID fields, add runtime discrete
' parameters built from a DataSet, and find a template file one folder below a root.
' fp_ApplyHomeCurrency_ReportTemplates works through the RAS client document and calls itself for
' each subreport, always passing the same main document. fp_ApplySyncFilters_ReportTemplates gets
' its clauses from fp_CreateSyncSelectionFormula and trims them. Settings come from the session
' keys gs_CoCurrencySymbol, gs_DataProvider and InvoicesPath.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportAppServer.Controllers
Imports CrystalDecisions.ReportAppServer
Imports CrystalDecisions.ReportAppServer.DataDefModel
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportAppServer.ReportClientDocumentSerialization
Imports CrystalDecisions.ReportAppServer.ClientDoc
Imports CrystalDecisions.ReportAppServer.ReportDefModel
Imports System.Web
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.VisualBasic.Strings


Partial Public Module mdlReports
	
	''' <summary>
	''' Nothing changes when the file name ends in .RPC or .RPR, in any letter case, or when the
	''' session symbol is empty or equals the current UI culture's symbol. pCurrencyChanged is set
	''' only on the top-level call, because the recursive calls bind no variable to it. Errors at
	''' every level are swallowed, so objects modified before a failure keep their change.
	''' </summary>
	Private Sub fp_ApplyHomeCurrency_ReportTemplates(ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, Optional ByRef pIsSubReport As Boolean = False, Optional ByRef pSubReportObject As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject = Nothing, Optional ByRef pCurrencyChanged As Boolean = False)
		Dim ofld As CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject
		Dim oPar As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraph
		Dim oPara As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraphs
		Dim oParE As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElement
		Dim oParEs As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElements
		Dim orptObj As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObject
		Dim orptObjs As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
		Dim osubRptObj As CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject
		Dim otxt As CrystalDecisions.ReportAppServer.ReportDefModel.TextObject
		Dim ReportClientDoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
		Dim oSubRptClientDoc As CrystalDecisions.ReportAppServer.Controllers.SubreportClientDocument = Nothing
		
		Try

			' For example, 'Inv.rpc' upper-cases to 'INV.RPC' and exits, while 'Inv.rpt' goes on.
			If Not pRpt.FileName.ToUpper.EndsWith(".RPC") Then
				If pRpt.FileName.ToUpper.EndsWith(".RPR") Then
					Exit Sub
				End If
			Else
				Exit Sub
			End If
			
			If HttpContext.Current.Session("gs_CoCurrencySymbol") = "" Then GoTo EventExitSub
			
			' only apply if currency symbol from qb is not the same as home currency
			If HttpContext.Current.Session("gs_CoCurrencySymbol") = System.Globalization.CultureInfo.CurrentUICulture.NumberFormat.CurrencySymbol Then GoTo EventExitSub
			
			If pIsSubReport = False Then
				pCurrencyChanged = True
			End If
			
			Try
				oSubRptClientDoc = Nothing
				' For a subreport, the main document's client document is read first and then
				' asked for the subreport's client document by name. Every later Find, AddByName
				' and Modify call must go to whichever of the two owns the objects.
				If pIsSubReport = False Then
					ReportClientDoc = pRpt.ReportClientDocument
					orptObjs = ReportClientDoc.ReportDefController.ReportObjectController.GetAllReportObjects
				Else
					osubRptObj = pSubReportObject
					ReportClientDoc = pRpt.ReportClientDocument
					oSubRptClientDoc = ReportClientDoc.SubreportController.GetSubreport(osubRptObj.SubreportName)
					orptObjs = oSubRptClientDoc.ReportDefController.ReportObjectController.GetAllReportObjects
				End If
				
				Try
					If pIsSubReport = False Then
						' Find returns -1 when the formula is absent, so REPORT_CURRENCY is added
						' at most once per document. Its text is the symbol wrapped in double
						' quotes: session symbol € gives "€", a Crystal string literal. A failure
						' here is ignored and the object loop still runs.
						If CType(ReportClientDoc.DataDefController.DataDefinition.FormulaFields, CrystalDecisions.ReportAppServer.DataDefModel.ISCRFields).Find("{@REPORT_CURRENCY}", CrFieldDisplayNameTypeEnum.crFieldDisplayNameFormula, CeLocale.ceLocaleUserDefault) = -1 Then
							Call ReportClientDoc.DataDefController.FormulaFieldController.AddByName("REPORT_CURRENCY", "" & Chr(34) & HttpContext.Current.Session("gs_CoCurrencySymbol") & Chr(34), CrFormulaSyntaxEnum.crFormulaSyntaxCrystal)
						End If
					ElseIf CType(oSubRptClientDoc.DataDefController.DataDefinition.FormulaFields, CrystalDecisions.ReportAppServer.DataDefModel.ISCRFields).Find("{@REPORT_CURRENCY}", CrFieldDisplayNameTypeEnum.crFieldDisplayNameFormula, CeLocale.ceLocaleUserDefault) = -1 Then 
						Call oSubRptClientDoc.DataDefController.FormulaFieldController.AddByName("REPORT_CURRENCY", "" & Chr(34) & HttpContext.Current.Session("gs_CoCurrencySymbol") & Chr(34), CrFormulaSyntaxEnum.crFormulaSyntaxCrystal)
					End If
					
				Catch ex As Exception
					
				End Try
				
				For Each orptObj In orptObjs
					If orptObj.Kind = CrReportObjectKindEnum.crReportObjectKindField Then
						ofld = CType(orptObj, CrystalDecisions.ReportAppServer.ReportDefModel.FieldObject)
						If ofld.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeCurrencyField OrElse ofld.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeNumberField Then
							' Fields that show no currency symbol are skipped. Percent fields are
							' also skipped, whether they have a fixed '%' symbol or a symbol
							' condition formula whose text is exactly "%" with the quotes.
							' Appending "" makes a Nothing Text compare as an empty string.
							If ofld.FieldFormat.NumericFormat.CurrencySymbolFormat <> CrCurrencySymbolTypeEnum.crCurrencySymbolTypeNoSymbol Then
								If ofld.FieldFormat.NumericFormat.CurrencySymbol = "%" OrElse ofld.FieldFormat.NumericFormat.ConditionFormulas.Item(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text & "" = """%""" Then
									'' do nothing
								Else
									' The symbol condition formula now points at the shared
									' formula. Modify with the same object as old and new writes
									' the change back to the owning document.
									ofld.FieldFormat.NumericFormat.ConditionFormulas.Item(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = "{@REPORT_CURRENCY}"
									If pIsSubReport = False Then
										ReportClientDoc.ReportDefController.ReportObjectController.Modify(ofld, ofld)
									Else
										oSubRptClientDoc.ReportDefController.ReportObjectController.Modify(ofld, ofld)
									End If
								End If
							End If
						End If
						
					ElseIf orptObj.Kind = CrReportObjectKindEnum.crReportObjectKindText Then
						otxt = CType(orptObj, CrystalDecisions.ReportAppServer.ReportDefModel.TextObject)
						oPara = otxt.Paragraphs
						
						For Each oPar In oPara
							oParEs = oPar.ParagraphElements
							For Each oParE In oParEs
								' Unlike plain field objects, field elements inside text objects
								' get the formula with no check of value type or current symbol.
								' The whole text object is modified once for each matching
								' element.
								If oParE.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then
									Dim oParEf As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement
									oParEf = CType(oParE, CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement)
									oParEf.FieldFormat.NumericFormat.ConditionFormulas.Item(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = "{@REPORT_CURRENCY}"
									If pIsSubReport = False Then
										ReportClientDoc.ReportDefController.ReportObjectController.Modify(otxt, otxt)
									Else
										oSubRptClientDoc.ReportDefController.ReportObjectController.Modify(otxt, otxt)
									End If
								End If
							Next

						Next
					ElseIf orptObj.Kind = CrReportObjectKindEnum.crReportObjectKindSubreport Then
						' Passing the main pRpt lets the recursive call fetch this subreport from
						' the main client document by name. A subreport object found inside it
						' recurses the same way.
						fp_ApplyHomeCurrency_ReportTemplates(pRpt, pIsSubReport:=True, pSubReportObject:=CType(orptObj, CrystalDecisions.ReportAppServer.ReportDefModel.SubreportObject))
					End If
				Next
			Catch ex As Exception
				'' ignore error
			End Try
		Catch ex As Exception
			
		End Try
		
EventExitSub: 
		
	End Sub
	
	''' <summary>
	''' Rewrites range tests on {.XXX_SYNCED} in the selection text pRS, where XXX is the
	''' upper-cased software name, and changes pRS in place. Yes..Yes becomes clauses requiring a
	''' non-empty link ID in each table that has one. Yes..No and No..Yes become (1=1). No..No
	''' becomes clauses requiring an empty or null link ID. Each form is replaced wherever it
	''' occurs.
	''' </summary>
	Private Sub fp_ApplySyncFilters_ReportTemplates(ByRef pRS As String, ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef pstrSyncSofware As String)
		
		Try
			Dim strLinkID As String
			Dim strSynced As String
			Dim bIncludeNotSynced As Boolean
			Dim strTemp As String
			
			strLinkID = ""
			strSynced = ""
			strTemp = ""
			
			If pstrSyncSofware = "" Then GoTo EventExitSub
			' The method leaves unless pRS holds the start of a synced test. For example,
			' "QuickBooks" looks for "({.QUICKBOOKS_SYNCED}".
			If pRS.Contains("({." & pstrSyncSofware.ToUpper & "_SYNCED}") = False Then GoTo EventExitSub
			
			' The match is case-sensitive: only these exact spellings set a link field name, and
			' any other leaves strLinkID as "".
			Select Case pstrSyncSofware
				Case "QuickBooks"
					strLinkID = "QBLinkID"
				Case "Peachtree"
					strLinkID = "PTLinkID"
				Case "MYOB"
					strLinkID = "MYOBLinkID"
			End Select
			
			If pRS.Contains("({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'Yes' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'Yes')") = True Then
				bIncludeNotSynced = True
				strTemp = "({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'Yes' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'Yes')"
				Call fp_CreateSyncSelectionFormula(pRpt, strSynced, strLinkID, bIncludeNotSynced)
				' fp_CreateSyncSelectionFormula ends every clause with " AND ", and this cuts off
				' the last one. If no table has the link field, strSynced stays empty: no record
				' is synced, so the condition becomes always false.
				If strSynced = "" Then strSynced = "1=0" Else strSynced = strSynced.Remove(strSynced.LastIndexOf(" AND "))
				pRS = pRS.Replace(strTemp, "(" & strSynced & ")")
			End If
			
			If pRS.Contains("({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'Yes' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'No')") = True Then
				strTemp = "({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'Yes' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'No')"
				pRS = pRS.Replace(strTemp, "(1=1)")
			End If
			
			If pRS.Contains("({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'No' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'Yes')") = True Then
				strTemp = "({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'No' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'Yes')"
				pRS = pRS.Replace(strTemp, "(1=1)")
			End If
			
			If pRS.Contains("({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'No' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'No')") = True Then
				bIncludeNotSynced = False
				strTemp = "({." & pstrSyncSofware.ToUpper & "_SYNCED} >= 'No' AND {." & pstrSyncSofware.ToUpper & "_SYNCED} <= 'No')"
				' strSynced is cleared because the builder only appends, and the Yes..Yes pass may
				' already have filled it.
				strSynced = ""
				Call fp_CreateSyncSelectionFormula(pRpt, strSynced, strLinkID, bIncludeNotSynced)
				' If no table has the link field, the No..No test becomes 1=1 and keeps every
				' record, the reverse of the Yes..Yes case.
				If strSynced = "" Then strSynced = "1=1" Else strSynced = strSynced.Remove(strSynced.LastIndexOf(" AND "))
				pRS = pRS.Replace(strTemp, "(" & strSynced & ")")
			End If
			
EventExitSub: 
			
		Catch ex As Exception
			
		End Try
		
	End Sub
	
	''' <summary>
	''' Appends one clause to pStrSel for each table in pRpt.Database.Tables that has the field
	''' pstrFieldName, and every clause ends in " AND ". An error while checking a table skips only
	''' that table. For example, including on table Invoice with QBLinkID appends "NOT
	''' ISNULL({Invoice.QBLinkID}) AND CSTR({Invoice.QBLinkID}) &lt;&gt; '' AND ".
	''' </summary>
	Private Sub fp_CreateSyncSelectionFormula(ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef pStrSel As String, ByRef pstrFieldName As String, ByRef pbInclude As Boolean)
		
		Try
			Dim iTable As CrystalDecisions.CrystalReports.Engine.Table
			
			For Each iTable In pRpt.Database.Tables
				Try
					If iTable.Fields().Item(pstrFieldName).Equals(Nothing) = False Then
						If pbInclude = True Then
							pStrSel = pStrSel & "NOT ISNULL({" & iTable.Name & "." & pstrFieldName & "}) AND CSTR({" & iTable.Name & "." & pstrFieldName & "}) <> '' AND "
						Else
							' The extra "= 0" test is added for every link field except QBLinkID.
							' For PTLinkID on Invoice this appends " (ISNULL({Invoice.PTLinkID})
							' OR (CSTR({Invoice.PTLinkID}) = ''  OR ({Invoice.PTLinkID}) = 0)) AND
							' ". For QBLinkID it appends " (ISNULL(...) OR (CSTR(...) = '' )) AND
							' ".
							pStrSel += " (ISNULL({" & iTable.Name & "." & pstrFieldName & "}) OR (CSTR({" & iTable.Name & "." & pstrFieldName & "}) = '' " & IIf(pstrFieldName <> "QBLinkID", " OR ({" & iTable.Name & "." & pstrFieldName & "}) = 0)", ")") & ") AND "
						End If
					End If
				Catch ex As Exception
					'Ignore any errors
				End Try
			Next 
			
EventExitSub: 
			
		Catch ex As Exception
			
		End Try
		
	End Sub
	
	''' <summary>
	''' For each table in pDSFilters, adds a discrete multi-value report parameter and appends it to
	''' the result fields. It then hides that parameter's field in the first Detail area and sets
	''' the table's rows as the current values. Row 0 supplies the name suffix, the multi-value flag
	''' and the type flag from the last three columns, so every table needs at least one row.
	''' </summary>
	Public Function gp_SetParameters_RASAPI(ByVal rpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal pDSFilters As DataSet) As Boolean
		
		Dim clsReportClientFld As New CrystalDecisions.ReportAppServer.DataDefModel.ParameterField
		Dim clsDiscreteValues As New CrystalDecisions.ReportAppServer.DataDefModel.ParameterFieldDiscreteValue
		
		Dim objParamValue As New CrystalDecisions.ReportAppServer.DataDefModel.Values
		Dim i, iRow As Integer
		Dim strParamValue, strFullParamName, strParamName As String
		Dim bMultiSelect As Boolean
		Dim iStartingIndex As Integer
		
		Const PARAM_NAME As String = "PARAM"
		
		Dim RS As DataTable
		Dim ofld As CrystalDecisions.CrystalReports.Engine.FieldObject
		Dim orddl As String
		Dim reportClientDoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
		Dim icnt As Integer
		Dim iTable As Integer
		Dim bIsString As Boolean
		Dim iOffset As Integer
		Dim bMultiValue As Boolean
		
		strParamValue = ""
		strFullParamName = ""
		
		RS = New DataTable
		orddl = ""
		
		Try
			
			reportClientDoc = rpt.ReportClientDocument
			
			For iTable = 0 To pDSFilters.Tables.Count - 1
				
				clsReportClientFld = New CrystalDecisions.ReportAppServer.DataDefModel.ParameterField
				' A new Values collection is made for each table, so each parameter receives only
				' its own table's rows.
				objParamValue = New CrystalDecisions.ReportAppServer.DataDefModel.Values
				
				' If row 0's third-to-last column holds "Customer", the parameter is named
				' PARAMCustomer. The same name is used below to find its field object and set its
				' values.
				strFullParamName = "PARAM" & pDSFilters.Tables(iTable).Rows(0).Item(pDSFilters.Tables(iTable).Columns.Count - 3).ToString
				clsReportClientFld.AllowCustomCurrentValues = True
				clsReportClientFld.AllowNullValue = False
				clsReportClientFld.Description = "BRINOMEX_RUNTIME_PARAMETER"
				
				clsReportClientFld.ParameterType = CrystalDecisions.ReportAppServer.DataDefModel.CrParameterFieldTypeEnum.crParameterFieldTypeReportParameter
				clsReportClientFld.ValueRangeKind = CrystalDecisions.ReportAppServer.DataDefModel.CrParameterValueRangeKindEnum.crParameterValueRangeKindDiscrete
				clsReportClientFld.Name = strFullParamName
				
				' The last column is read through CBool of its text, so "True", "False" or numeric
				' text all parse. False makes a string parameter whose values are kept as text;
				' True makes a number parameter whose values go through CInt.
				bIsString = CBool(pDSFilters.Tables(iTable).Rows(0).Item(pDSFilters.Tables(iTable).Columns.Count - 1).ToString)
				If bIsString = False Then
					clsReportClientFld.Type = CrystalDecisions.ReportAppServer.DataDefModel.CrFieldValueTypeEnum.crFieldValueTypeStringField
					clsReportClientFld.AllowMultiValue = True
				Else
					clsReportClientFld.Type = CrystalDecisions.ReportAppServer.DataDefModel.CrFieldValueTypeEnum.crFieldValueTypeNumberField
					clsReportClientFld.AllowMultiValue = True
				End If
				
				' The height of the last Detail area's first section is saved before the parameter
				' is appended. It is written back after the parameter's field object is shrunk, to
				' the first Detail area only.
				Dim strSectionHeight As Integer
				For iStartingIndex = 0 To rpt.ReportDefinition.Areas.Count - 1
					If rpt.ReportDefinition.Areas(iStartingIndex).Kind = AreaSectionKind.Detail Then
						strSectionHeight = rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).Height
					End If
				Next
				' Appending at index Count places the parameter after the existing result fields.
				' The loop below then looks in the first Detail section for a field object whose
				' data source carries this parameter's name, and suppresses it with zero position
				' and size.
				reportClientDoc.DataDefController.ParameterFieldController.Add(clsReportClientFld)
				reportClientDoc.DataDefController.ResultFieldController.Add(reportClientDoc.DataDefController.DataDefinition.ResultFields.Count, clsReportClientFld)
				For iStartingIndex = 0 To rpt.ReportDefinition.Areas.Count - 1
					If rpt.ReportDefinition.Areas(iStartingIndex).Kind = AreaSectionKind.Detail Then
						For icnt = 0 To rpt.ReportDefinition.Areas.Item(iStartingIndex).Sections.Item(0).ReportObjects.Count - 1
							If rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).ReportObjects(icnt).Kind = ReportObjectKind.FieldObject Then
								ofld = CType(rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).ReportObjects(icnt), CrystalDecisions.CrystalReports.Engine.FieldObject)
								If ofld.DataSource.Name = strFullParamName Then
									rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).ReportObjects(icnt).ObjectFormat.EnableSuppress = True
									rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).ReportObjects(icnt).Top = 0
									rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).ReportObjects(icnt).Width = 0
									rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).ReportObjects(icnt).Height = 0
								End If
							End If
						Next icnt
						rpt.ReportDefinition.Areas(iStartingIndex).Sections(0).Height = strSectionHeight
						Exit For
					End If
				Next iStartingIndex
				
				RS = pDSFilters.Tables(iTable)
				' This flag picks the column that holds the values: column 1 when True, column 0
				' when False. For example, with the flag True, a row ("A7", "Acme", ...)
				' contributes "Acme".
				bMultiValue = CBool(pDSFilters.Tables(iTable).Rows(0).Item(pDSFilters.Tables(iTable).Columns.Count - 2).ToString)
				
				If bMultiValue = False Then
					iOffset = 0
				Else
					iOffset = 1
				End If
				
				If bIsString = False Then
					
					' The 250-row limit applies only to string parameters under the JET provider.
					' Going over it disposes the table and closes the client document before the
					' method returns.
					If System.Web.HttpContext.Current.Session.Item("gs_DataProvider").Trim().ToUpper() = "JET" Then
						If RS.Rows.Count > 250 Then
							RS.Dispose()
							reportClientDoc.Close()
							gp_SetParameters_RASAPI = False
							GoTo EventExitSub
						End If
					End If
					
					' For String Values
					For iRow = 0 To RS.Rows.Count() - 1
						clsDiscreteValues = New CrystalDecisions.ReportAppServer.DataDefModel.ParameterFieldDiscreteValue
						clsDiscreteValues.Value = RS.Rows(iRow).Item(iOffset).ToString
						objParamValue.Add(clsDiscreteValues)
					Next iRow
					reportClientDoc.DataDefController.ParameterFieldController.SetCurrentValues("", strFullParamName, objParamValue)
					
				Else
					
					'For Number Values
					For iRow = 0 To RS.Rows.Count() - 1
						clsDiscreteValues = New CrystalDecisions.ReportAppServer.DataDefModel.ParameterFieldDiscreteValue
						' CInt on the text turns "12" into 12 and rounds "12.6" to 13. Non-numeric
						' text raises, and that ends in the Catch below.
						clsDiscreteValues.Value = CInt(RS.Rows(iRow).Item(iOffset).ToString)
						objParamValue.Add(clsDiscreteValues)
					Next iRow
					reportClientDoc.DataDefController.ParameterFieldController.SetCurrentValues("", strFullParamName, objParamValue)
					
				End If
				
			Next iTable
			
			gp_SetParameters_RASAPI = True
			
		Catch ex As Exception
			' Any error goes to gp_LogExceptionHandler and the function still returns True. Only the
			' JET limit returns False.
			Call gp_LogExceptionHandler(ex, False)
			gp_SetParameters_RASAPI = True
		End Try
		
EventExitSub: 
		
	End Function
	
	''' <summary>
	''' Returns the first existing path made by appending FileName directly to an immediate
	''' subfolder of RootDir. If none exists, it tries the subfolders of the session InvoicesPath,
	''' or of the application's Invoices folder; failing both it returns String.Empty. No separator
	''' is inserted, so FileName must start with one: subfolder C:\Root\A and "\inv.rpt" give
	''' C:\Root\A\inv.rpt. Neither root folder itself is checked, only its first-level subfolders.
	''' </summary>
	Public Function gf_GetCorrectPath(ByVal RootDir As String, ByVal FileName As String) As String
		
		If RootDir = "" Then
			Return String.Empty
		End If
		
		Dim ReportTemplate As String = ""
		Dim bExists As Boolean = False
		
		'Check folders in root path
		For Each ReportTemplateSearchPath As String In System.IO.Directory.GetDirectories(RootDir)
			ReportTemplate = ReportTemplateSearchPath + FileName
			bExists = System.IO.File.Exists(ReportTemplate)
			If bExists Then Exit For
		Next
		If bExists Then Return ReportTemplate
		
		'Check root path
		RootDir = System.Web.HttpContext.Current.Session("InvoicesPath") & ""
		If RootDir = "" Then
			Dim sAPPPath As String = System.Web.HttpRuntime.AppDomainAppPath
			RootDir = sAPPPath & "Invoices"
		End If
		
		' Directory.GetDirectories throws when the folder does not exist, and nothing in this
		' function catches it.
		For Each ReportTemplateSearchPath As String In System.IO.Directory.GetDirectories(RootDir)
			ReportTemplate = ReportTemplateSearchPath + FileName
			bExists = System.IO.File.Exists(ReportTemplate)
			If bExists Then Exit For
		Next
		If bExists Then Return ReportTemplate
		
		Return String.Empty
	End Function
	
End Module
