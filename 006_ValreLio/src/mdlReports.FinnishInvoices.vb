' Reformats a Crystal Reports document through its Report Application Server client document so
' that currency values carry a trailing floating symbol and date values print as day, month and
' four-digit year separated by dots. The single routine walks the main report's objects and picks
' the formatting by kind: field objects by their value type, and field elements embedded in text
' objects. When it meets a subreport, it opens that subreport's own client document and repeats
' the same pass there. Each change is committed by handing the edited object back to the owning
' report object controller's Modify. Any exception ends the pass without reaching the caller.
Imports CrystalDecisions.ReportAppServer.ReportDefModel
Imports CrystalDecisions.ReportAppServer.DataDefModel
Imports CrystalDecisions.ReportAppServer.ClientDoc
Imports CrystalDecisions.ReportAppServer.Controllers

Partial Public Module mdlReports

    ''' <summary>
    ''' Edits the report in place through prpt.ReportClientDocument and returns nothing. The
    ''' formatting the caller sees afterwards comes only from the Modify calls made before the
    ''' routine finishes or fails.
    ''' </summary>
    Public Sub gp_AdaptFinnishInvoices(ByRef prpt As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        ' These locals are shared by the main-report and subreport passes. fldObj, TextObj and the
        ' paragraph variables are reassigned for each object, so no value carries over from one
        ' object to the next.
        Dim rObjs As ReportObjects
        Dim rObj As ReportObject
        Dim fldObj As FieldObject
        Dim CrDoc As ISCDReportClientDocument
        Dim Paragraphs As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraphs
        Dim Paragraph As CrystalDecisions.ReportAppServer.ReportDefModel.Paragraph
        Dim TextObj As CrystalDecisions.ReportAppServer.ReportDefModel.TextObject
        Dim ParagraphElement As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElement
        Dim ParagraphElements As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphElements
        Dim ParagraphFieldElement As CrystalDecisions.ReportAppServer.ReportDefModel.ParagraphFieldElement


        Dim sbrptObj As SubreportObject
        Dim oSubBoxClientDoc As SubreportClientDocument
        Dim SubrObjs As ReportObjects
        Dim SubrObj As ReportObject

        ' The empty Catch swallows every failure, such as a bad cast or a missing controller. The
        ' caller cannot tell a full pass from a partial one.
        Try
            ' Connect to Report Application Server via Report Client Document.
            CrDoc = prpt.ReportClientDocument
            ' Only the objects returned here are visited at this level. The contents of subreports
            ' are reached further down through each subreport's own client document.
            rObjs = CrDoc.ReportDefController.ReportObjectController.GetAllReportObjects

            For Each rObj In rObjs

                If rObj.Kind = CrReportObjectKindEnum.crReportObjectKindField Then

                    ' This implicit narrowing assignment compiles only with Option Strict Off. The
                    ' Kind check above guarantees that the object really is a field object at run
                    ' time.
                    fldObj = rObj

                    If fldObj.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeCurrencyField Then
                        ' Puts the currency symbol after the digits and inside the negative sign.
                        ' The floating symbol format keeps the symbol next to the number instead
                        ' of at a fixed edge of the field.
                        fldObj.FieldFormat.NumericFormat.CurrencyPosition = CrCurrencyPositionFormatEnum.crCurrencyPositionFormatTrailingCurrencyInsideNegative
                        fldObj.FieldFormat.NumericFormat.CurrencySymbolFormat = CrCurrencySymbolTypeEnum.crCurrencySymbolTypeFloatingSymbol
                        ' Edits to fldObj do not reach the report until they are passed to Modify.
                        ' The same instance is given as both the old and the new object.
                        CrDoc.ReportDefController.ReportObjectController.Modify(fldObj, fldObj)
                    ElseIf fldObj.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeDateField Or fldObj.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeDateTimeField Then
                        ' Date and DateTime fields get identical settings. With a leading-zero day
                        ' and month and dot separators, day 5 of month 3 prints as 05.03 followed
                        ' by the four-digit year.
                        fldObj.FieldFormat.DateFormat.DateFirstSeparator = "."
                        fldObj.FieldFormat.DateFormat.DateSecondSeparator = "."
                        fldObj.FieldFormat.DateFormat.DayFormat = CrDayFormatEnum.crDayFormatLeadingZeroNumericDay
                        fldObj.FieldFormat.DateFormat.YearFormat = CrYearFormatEnum.crYearFormatLongYear
                        fldObj.FieldFormat.DateFormat.MonthFormat = CrMonthFormatEnum.crMonthFormatLeadingZeroNumericMonth
                        fldObj.FieldFormat.DateFormat.DateOrder = CrDateOrderEnum.crDateOrderDayMonthYear
                        ' Without NotUsingDefaults the system date format would be used, and the
                        ' explicit separators and order set above would have no effect.
                        fldObj.FieldFormat.DateFormat.SystemDefaultType = CrDateSystemDefaultTypeEnum.crDateSystemDefaultTypeNotUsingDefaults
                        ' Restricts DateTime fields to their date part, so any time portion is not
                        ' printed.
                        fldObj.FieldFormat.DateTimeFormat.DateTimeOrder = CrDateTimeOrderEnum.crDateTimeOrderDateOnly
                        CrDoc.ReportDefController.ReportObjectController.Modify(fldObj, fldObj)
                    End If

                ElseIf rObj.Kind = CrReportObjectKindEnum.crReportObjectKindText Then

                    ' Text objects can embed fields inside their paragraphs. Those embedded fields
                    ' carry their own FieldFormat, separate from any field object, so they are
                    ' handled here.
                    TextObj = rObj
                    Paragraphs = TextObj.Paragraphs

                    For Each Paragraph In Paragraphs

                        ParagraphElements = Paragraph.ParagraphElements

                        For Each ParagraphElement In ParagraphElements

                            ' Only field elements are touched, and plain text runs stay as they
                            ' are. The element's value type is not checked, so every embedded
                            ' field gets both the date and the currency settings.
                            If ParagraphElement.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then

                                ParagraphFieldElement = ParagraphElement

                                ParagraphFieldElement.FieldFormat.DateFormat.DateFirstSeparator = "."
                                ParagraphFieldElement.FieldFormat.DateFormat.DateSecondSeparator = "."
                                ParagraphFieldElement.FieldFormat.DateFormat.DayFormat = CrDayFormatEnum.crDayFormatLeadingZeroNumericDay
                                ParagraphFieldElement.FieldFormat.DateFormat.YearFormat = CrYearFormatEnum.crYearFormatLongYear
                                ParagraphFieldElement.FieldFormat.DateFormat.MonthFormat = CrMonthFormatEnum.crMonthFormatLeadingZeroNumericMonth
                                ParagraphFieldElement.FieldFormat.DateFormat.SystemDefaultType = CrDateSystemDefaultTypeEnum.crDateSystemDefaultTypeNotUsingDefaults
                                ParagraphFieldElement.FieldFormat.DateTimeFormat.DateTimeOrder = CrDateTimeOrderEnum.crDateTimeOrderDateOnly
                                ParagraphFieldElement.FieldFormat.DateFormat.DateOrder = CrDateOrderEnum.crDateOrderDayMonthYear
                                ParagraphFieldElement.FieldFormat.NumericFormat.CurrencyPosition = CrCurrencyPositionFormatEnum.crCurrencyPositionFormatTrailingCurrencyInsideNegative
                                ParagraphFieldElement.FieldFormat.NumericFormat.CurrencySymbolFormat = CrCurrencySymbolTypeEnum.crCurrencySymbolTypeFloatingSymbol

                                ' Find returns -1 when the main report has no formula named
                                ' NumOfDecPlaces. In that case the five condition formulas are
                                ' left as they were and only the fixed settings above apply.
                                If CrDoc.DataDefController.DataDefinition.FormulaFields.Find("{@NumOfDecPlaces}", CrFieldDisplayNameTypeEnum.crFieldDisplayNameFormula, CeLocale.ceLocaleUserDefault) <> -1 Then
                                    ' The same formula supplies both the number of decimal places
                                    ' and the rounding. The currency, decimal and thousands
                                    ' symbols are read from shared string variables, so the
                                    ' report's own formulas decide which characters appear.
                                    ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeNDecimalPlaces).Text = "{@NumOfDecPlaces}"
                                    ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeRoundingFormat).Text = "{@NumOfDecPlaces}"
                                    ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = "shared stringvar SymbolChar;"
                                    ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeDecimalSymbol).Text = "shared stringvar DecimalChar;"
                                    ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeThousandSymbol).Text = "shared stringvar SeparatorChar;"
                                End If

                                ' The whole text object is committed after each field element it
                                ' contains. A text holding three fields is therefore modified
                                ' three times, and the last call carries all of the element
                                ' changes.
                                CrDoc.ReportDefController.ReportObjectController.Modify(TextObj, TextObj)

                            End If

                        Next

                    Next


                ElseIf rObj.Kind = CrReportObjectKindEnum.crReportObjectKindSubreport Then


                    'SUBREPORTS
                    sbrptObj = rObj
                    ' A subreport's objects belong to its own client document, obtained here by
                    ' name. Its controllers are used for both reading and modifying, because the
                    ' main document's ReportObjectController does not apply to them.
                    oSubBoxClientDoc = CrDoc.SubreportController.GetSubreport(sbrptObj.SubreportName)
                    ' The branches below repeat the main-report rules for field and text objects.
                    ' A subreport object found inside a subreport falls through every branch and
                    ' is left unchanged.
                    SubrObjs = oSubBoxClientDoc.ReportDefController.ReportObjectController.GetAllReportObjects
                    For Each SubrObj In SubrObjs

                        If SubrObj.Kind = CrReportObjectKindEnum.crReportObjectKindField Then

                            fldObj = SubrObj

                            If fldObj.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeCurrencyField Then
                                fldObj.FieldFormat.NumericFormat.CurrencyPosition = CrCurrencyPositionFormatEnum.crCurrencyPositionFormatTrailingCurrencyInsideNegative
                                fldObj.FieldFormat.NumericFormat.CurrencySymbolFormat = CrCurrencySymbolTypeEnum.crCurrencySymbolTypeFloatingSymbol
                                ' Committed through the subreport's controller, because that
                                ' document owns fldObj.
                                oSubBoxClientDoc.ReportDefController.ReportObjectController.Modify(fldObj, fldObj)
                            ElseIf fldObj.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeDateField Or fldObj.FieldValueType = CrFieldValueTypeEnum.crFieldValueTypeDateTimeField Then
                                fldObj.FieldFormat.DateFormat.DateFirstSeparator = "."
                                fldObj.FieldFormat.DateFormat.DateSecondSeparator = "."
                                fldObj.FieldFormat.DateFormat.DayFormat = CrDayFormatEnum.crDayFormatLeadingZeroNumericDay
                                fldObj.FieldFormat.DateFormat.YearFormat = CrYearFormatEnum.crYearFormatLongYear
                                fldObj.FieldFormat.DateFormat.MonthFormat = CrMonthFormatEnum.crMonthFormatLeadingZeroNumericMonth
                                fldObj.FieldFormat.DateFormat.DateOrder = CrDateOrderEnum.crDateOrderDayMonthYear
                                fldObj.FieldFormat.DateFormat.SystemDefaultType = CrDateSystemDefaultTypeEnum.crDateSystemDefaultTypeNotUsingDefaults
                                fldObj.FieldFormat.DateTimeFormat.DateTimeOrder = CrDateTimeOrderEnum.crDateTimeOrderDateOnly
                                ' Same date-only, dot-separated day-month-year settings as in the
                                ' main report, committed to the subreport.
                                oSubBoxClientDoc.ReportDefController.ReportObjectController.Modify(fldObj, fldObj)
                            End If

                        ElseIf SubrObj.Kind = CrReportObjectKindEnum.crReportObjectKindText Then

                            TextObj = SubrObj
                            Paragraphs = TextObj.Paragraphs

                            For Each Paragraph In Paragraphs

                                ParagraphElements = Paragraph.ParagraphElements

                                For Each ParagraphElement In ParagraphElements

                                    If ParagraphElement.Kind = CrParagraphElementKindEnum.crParagraphElementKindField Then

                                        ' Embedded fields in subreport text get the same fixed
                                        ' date and currency settings as in the main report. Only
                                        ' the source of the decimal-place count differs.
                                        ParagraphFieldElement = ParagraphElement

                                        ParagraphFieldElement.FieldFormat.DateFormat.DateFirstSeparator = "."
                                        ParagraphFieldElement.FieldFormat.DateFormat.DateSecondSeparator = "."
                                        ParagraphFieldElement.FieldFormat.DateFormat.DayFormat = CrDayFormatEnum.crDayFormatLeadingZeroNumericDay
                                        ParagraphFieldElement.FieldFormat.DateFormat.YearFormat = CrYearFormatEnum.crYearFormatLongYear
                                        ParagraphFieldElement.FieldFormat.DateFormat.MonthFormat = CrMonthFormatEnum.crMonthFormatLeadingZeroNumericMonth
                                        ParagraphFieldElement.FieldFormat.DateFormat.SystemDefaultType = CrDateSystemDefaultTypeEnum.crDateSystemDefaultTypeNotUsingDefaults
                                        ParagraphFieldElement.FieldFormat.DateTimeFormat.DateTimeOrder = CrDateTimeOrderEnum.crDateTimeOrderDateOnly
                                        ParagraphFieldElement.FieldFormat.DateFormat.DateOrder = CrDateOrderEnum.crDateOrderDayMonthYear
                                        ParagraphFieldElement.FieldFormat.NumericFormat.CurrencyPosition = CrCurrencyPositionFormatEnum.crCurrencyPositionFormatTrailingCurrencyInsideNegative
                                        ParagraphFieldElement.FieldFormat.NumericFormat.CurrencySymbolFormat = CrCurrencySymbolTypeEnum.crCurrencySymbolTypeFloatingSymbol

                                        ' Here the lookup is by name for a parameter field, not
                                        ' for a formula. The condition formulas then refer to that
                                        ' parameter as {?pm-@NumOfDecPlaces}. If Find returns -1,
                                        ' only the fixed settings apply.
                                        If oSubBoxClientDoc.DataDefController.DataDefinition.ParameterFields.Find("Pm-@NumOfDecPlaces", CrFieldDisplayNameTypeEnum.crFieldDisplayNameName, CeLocale.ceLocaleUserDefault) <> -1 Then
                                            ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeNDecimalPlaces).Text = "{?pm-@NumOfDecPlaces}"
                                            ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeRoundingFormat).Text = "{?pm-@NumOfDecPlaces}"
                                            ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeCurrencySymbol).Text = "shared stringvar SymbolChar;"
                                            ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeDecimalSymbol).Text = "shared stringvar DecimalChar;"
                                            ParagraphFieldElement.FieldFormat.NumericFormat.ConditionFormulas(CrNumericFieldFormatConditionFormulaTypeEnum.crNumericFieldFormatConditionFormulaTypeThousandSymbol).Text = "shared stringvar SeparatorChar;"
                                        End If

                                        ' As in the main report, the text object is committed once
                                        ' per field element, here through the subreport's own
                                        ' controller.
                                        oSubBoxClientDoc.ReportDefController.ReportObjectController.Modify(TextObj, TextObj)

                                    End If
                                Next
                            Next

                        End If


                    Next SubrObj


                End If

            Next rObj

        Catch
        End Try

    End Sub


End Module
