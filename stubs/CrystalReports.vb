' Stand-in for the Crystal Reports runtime (CrystalDecisions.*) that the report centre (006) calls: only
' the members it calls. Nothing is rendered: Load keeps the template's path, formulas and parameters
' are kept as they are set, and an export writes a text file naming the report, its selection, the
' formulas and the parameters asked for; a mail export writes that file, headed by the mail's
' recipients, subject and message, as <report name>.mail.txt in the temp folder. The report client
' document (ReportAppServer) holds no objects, so the code that edits a template's objects finds none.
Imports System.IO

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        RichText = 2
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        CharacterSeparatedValues = 11
        Xml = 15
    End Enum

    Public Enum ExportDestinationType
        DiskFile = 1
        MicrosoftMail = 3
    End Enum

    Public Enum ReportObjectKind
        FieldObject = 1
        SubreportObject = 5
    End Enum

    Public Enum LineStyle
        NoLine = 0
    End Enum

    Public Class ExportOptions
        Public Property ExportFormatType As ExportFormatType
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportDestinationOptions As Object

        Public Property DestinationOptions As Object
            Get
                Return ExportDestinationOptions
            End Get
            Set(value As Object)
                ExportDestinationOptions = value
            End Set
        End Property

        Public Shared Function CreateDiskFileDestinationOptions() As DiskFileDestinationOptions
            Return New DiskFileDestinationOptions
        End Function

        Public Shared Function CreatePdfRtfWordFormatOptions() As PdfRtfWordFormatOptions
            Return New PdfRtfWordFormatOptions
        End Function

        Public Shared Function CreatePdfFormatOptions() As PdfFormatOptions
            Return New PdfFormatOptions
        End Function

        Public Shared Function CreateExcelFormatOptions() As ExcelFormatOptions
            Return New ExcelFormatOptions
        End Function

        Public Shared Function CreateEditableRTFExportFormatOptions() As EditableRTFExportFormatOptions
            Return New EditableRTFExportFormatOptions
        End Function

        Public Shared Function CreateCharacterSeparatedValuesFormatOptions() As CharacterSeparatedValuesFormatOptions
            Return New CharacterSeparatedValuesFormatOptions
        End Function

        Public Shared Function CreateXmlExportFormatOptions() As XmlExportFormatOptions
            Return New XmlExportFormatOptions
        End Function
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class MicrosoftMailDestinationOptions
        Public Property MailToList As String
        Public Property MailCCList As String
        Public Property MailSubject As String
        Public Property MailMessage As String
    End Class

    Public Class PdfRtfWordFormatOptions
    End Class

    Public Class PdfFormatOptions
        Inherits PdfRtfWordFormatOptions
    End Class

    Public Class ExcelFormatOptions
    End Class

    Public Class EditableRTFExportFormatOptions
    End Class

    Public Class CharacterSeparatedValuesFormatOptions
    End Class

    Public Class XmlExportFormatOptions
    End Class

    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property UserID As String
        Public Property Password As String
        Public Property IntegratedSecurity As Boolean
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
        Public Property TableName As String
    End Class

    Public Class TableLogOnInfos
        Inherits List(Of TableLogOnInfo)
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    ''' <summary>A list that can also be read by name; a name it lacks is added.</summary>
    Public Class NamedList(Of T As {New, Named})
        Inherits List(Of T)

        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Dim found As T = Me.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                ' In this stub a name missing from the list is created and added, so a misspelled
                ' subreport, table or formula name never fails; Crystal Reports throws for a name
                ' its collection does not hold.
                If found Is Nothing Then
                    found = New T With {.Name = name}
                    Add(found)
                End If
                Return found
            End Get
        End Property
    End Class

    Public Class Named
        Public Property Name As String
    End Class

    Public Class ReportDocument
        Inherits Named
        Implements IDisposable

        Public Property FileName As String
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property Subreports As New NamedList(Of ReportDocument)
        Public Property ExportOptions As New CrystalDecisions.Shared.ExportOptions
        Public ReadOnly Property ReportClientDocument As New CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument

        Public Property RecordSelectionFormula As String
            Get
                Return DataDefinition.RecordSelectionFormula
            End Get
            Set(value As String)
                DataDefinition.RecordSelectionFormula = value
            End Set
        End Property

        ''' <summary>The template's own tables can't be read here: it gets one table, named after the file.</summary>
        Public Sub Load(path As String)
            FileName = path
            Name = IO.Path.GetFileNameWithoutExtension(path.Replace("\", "/"))
            Database.Tables.Clear()
            Database.Tables.Add(New Table With {.Name = Name})
        End Sub

        Public Function OpenSubreport(subreportName As String) As ReportDocument
            Return Subreports(subreportName)
        End Function

        ''' <summary>
        ''' Empty in this stub, so a template that no longer matches its data source is never caught
        ''' here; Crystal Reports checks the template's tables against the database and can throw.
        ''' </summary>
        Public Sub VerifyDatabase()
        End Sub

        ''' <summary>
        ''' Empty in this stub; Crystal Reports drops saved data and queries the data source again.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Sub Export()
            Export(ExportOptions)
        End Sub

        ''' <summary>Writes the request (report, selection, formulas, parameters) to the destination file, or with the mail's header to the temp folder.</summary>
        Public Sub Export(options As CrystalDecisions.Shared.ExportOptions)
            Dim disk = TryCast(options.ExportDestinationOptions, CrystalDecisions.Shared.DiskFileDestinationOptions)
            Dim mail = TryCast(options.ExportDestinationOptions, CrystalDecisions.Shared.MicrosoftMailDestinationOptions)
            If disk Is Nothing AndAlso mail Is Nothing Then Return
            Dim text As New Text.StringBuilder
            If mail IsNot Nothing Then text.AppendLine("To: " & mail.MailToList).AppendLine("Cc: " & mail.MailCCList).AppendLine("Subject: " & mail.MailSubject).AppendLine(mail.MailMessage)
            text.AppendLine("Report: " & FileName).AppendLine("Format: " & options.ExportFormatType.ToString())
            text.AppendLine("Record selection: " & DataDefinition.RecordSelectionFormula).AppendLine("Group selection: " & DataDefinition.GroupSelectionFormula)
            For Each f In DataDefinition.FormulaFields
                text.AppendLine("Formula " & f.Name & " = " & f.Text)
            Next
            For Each p In ReportClientDocument.DataDefController.ParameterFieldController.CurrentValues
                text.AppendLine("Parameter " & p.Key & " = " & String.Join(", ", p.Value))
            Next
            File.WriteAllText(If(disk IsNot Nothing, disk.DiskFileName, Path.Combine(Path.GetTempPath(), Name & ".mail.txt")), text.ToString())
        End Sub

        ''' <summary>
        ''' Empty in this stub, as is Dispose below; Crystal Reports releases the loaded report and
        ''' its resources.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    Public Class Tables
        Inherits NamedList(Of Table)
    End Class

    Public Class Table
        Inherits Named
        Public Property LogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo
        Public Property Location As String
        ''' <summary>The template's fields are unknown here: none is found.</summary>
        Public ReadOnly Property Fields As New Dictionary(Of String, Named)

        Public Sub ApplyLogOnInfo(info As CrystalDecisions.Shared.TableLogOnInfo)
            LogOnInfo = info
        End Sub
    End Class

    Public Class DataDefinition
        Public Property RecordSelectionFormula As String = ""
        Public Property GroupSelectionFormula As String = ""
        Public ReadOnly Property FormulaFields As New NamedList(Of FormulaFieldDefinition)
        Public ReadOnly Property RunningTotalFields As New NamedList(Of RunningTotalFieldDefinition)
    End Class

    Public Class RunningTotalFieldDefinition
        Inherits FormulaFieldDefinition
        Public ReadOnly Property SummarizedField As New FormulaFieldDefinition
    End Class

    Public Class FormulaFieldDefinition
        Inherits Named
        Public Property Text As String = ""

        Public ReadOnly Property FormulaName As String
            Get
                Return "{@" & Name & "}"
            End Get
        End Property
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Areas As New NamedList(Of Area)
        Public ReadOnly Property Sections As New NamedList(Of Section)
        Public ReadOnly Property ReportObjects As New NamedList(Of ReportObject)
    End Class

    Public Class Area
        Inherits Named
        Public Property Kind As CrystalDecisions.Shared.AreaSectionKind
        Public ReadOnly Property Sections As New NamedList(Of Section)
    End Class

    Public Class Section
        Inherits Named
        Public Property Height As Integer
        Public ReadOnly Property ReportObjects As New NamedList(Of ReportObject)
    End Class

    Public Class ReportObject
        Inherits Named
        Public Overridable ReadOnly Property Kind As CrystalDecisions.Shared.ReportObjectKind
        Public ReadOnly Property ObjectFormat As New ObjectFormat
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class ObjectFormat
        Public Property EnableSuppress As Boolean
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Public Property SubreportName As String

        Public Function OpenSubreport(name As String) As ReportDocument
            ' Returns a new, empty document that is not the one held in Subreports, and Export
            ' never reads subreports, so what is set on it shows in no output; Crystal Reports
            ' opens that subreport of the loaded report.
            Return New ReportDocument With {.Name = name}
        End Function
    End Class

    Public Class FieldObject
        Inherits ReportObject
        Public Property Color As Drawing.Color
        Public ReadOnly Property Border As New Border
        Public ReadOnly Property DataSource As New FormulaFieldDefinition
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String
    End Class

    Public Class Border
        Public Property TopLineStyle As CrystalDecisions.Shared.LineStyle
        Public Property BottomLineStyle As CrystalDecisions.Shared.LineStyle
        Public Property LeftLineStyle As CrystalDecisions.Shared.LineStyle
        Public Property RightLineStyle As CrystalDecisions.Shared.LineStyle
        Public Property HasDropShadow As Boolean
    End Class
End Namespace

Namespace CrystalDecisions.Shared
    Public Enum AreaSectionKind
        Detail = 4
    End Enum

    ''' <summary>The callers name no join type (they convert numbers to it); an enum needs one member.</summary>
    Public Enum LinkJoinType
        Equal
    End Enum

End Namespace

Namespace CrystalDecisions.ReportAppServer.ClientDoc
    ' The report client document: it holds no objects, tables or fields.
    Public Class ISCDReportClientDocument
        Inherits CrystalDecisions.ReportAppServer.Controllers.SubreportClientDocument
        Public ReadOnly Property DatabaseController As New CrystalDecisions.ReportAppServer.Controllers.ISCRDatabaseController
        Public ReadOnly Property SubreportController As New CrystalDecisions.ReportAppServer.Controllers.SubreportController

        Public Sub Close()
        End Sub
    End Class
End Namespace

Namespace CrystalDecisions.ReportAppServer.Controllers
    Public Enum CrReportSectionPropertyEnum
        crReportSectionPropertyFormat
    End Enum

    Public Class SubreportClientDocument
        Public ReadOnly Property ReportDefController As New ReportDefController
        Public ReadOnly Property DataDefController As New DataDefController
    End Class

    Public Class SubreportController
        Public Function GetSubreport(name As String) As SubreportClientDocument
            ' The name is ignored and each call gives a new, empty document, so changes made
            ' through it are lost; Crystal Reports returns the named subreport.
            Return New SubreportClientDocument
        End Function
    End Class

    Public Class ReportDefController
        Public ReadOnly Property ReportObjectController As New ReportObjectController
        Public ReadOnly Property ReportSectionController As New ReportSectionController
        Public ReadOnly Property ReportDefinition As New CrystalDecisions.ReportAppServer.ReportDefModel.ReportDefinition
    End Class

    Public Class ReportObjectController
        ''' <summary>
        ''' Always an empty list in this stub, so loops over the template's objects do nothing;
        ''' Crystal Reports lists the report's objects.
        ''' </summary>
        Public Function GetAllReportObjects() As CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
            Return New CrystalDecisions.ReportAppServer.ReportDefModel.ReportObjects
        End Function

        ''' <summary>
        ''' Empty in this stub; Crystal Reports puts the new object in the old one's place in the
        ''' report.
        ''' </summary>
        Public Sub Modify(oldObject As Object, newObject As Object)
        End Sub
    End Class

    Public Class ReportSectionController
        Public Sub SetProperty(section As Object, kind As CrReportSectionPropertyEnum, value As Object)
        End Sub
    End Class

    Public Class DataDefController
        Public ReadOnly Property DataDefinition As New CrystalDecisions.ReportAppServer.DataDefModel.DataDefinition
        Public ReadOnly Property Database As New CrystalDecisions.ReportAppServer.DataDefModel.Database
        Public ReadOnly Property FormulaFieldController As New FieldController
        Public ReadOnly Property ParameterFieldController As New FieldController
        Public ReadOnly Property ResultFieldController As New FieldController
    End Class

    Public Class FieldController
        ''' <summary>The current values set on each parameter, by its name; the report's export lists them.</summary>
        Public ReadOnly Property CurrentValues As New Dictionary(Of String, IEnumerable(Of Object))

        Public Sub Add(field As Object)
        End Sub

        Public Sub Add(index As Integer, field As Object)
        End Sub

        ''' <summary>
        ''' Empty in this stub: the formula is not kept, so Export does not list it; Crystal Reports
        ''' adds it to the report.
        ''' </summary>
        Public Sub AddByName(name As String, text As String, syntax As CrystalDecisions.ReportAppServer.DataDefModel.CrFormulaSyntaxEnum)
        End Sub

        Public Sub SetCurrentValues(subreportName As String, name As String, values As Object)
            CurrentValues(name) = CType(values, IEnumerable(Of Object)).Select(Function(v) v.Value).ToList()
        End Sub

        Public Sub SetCurrentValue(subreportName As String, name As String, value As Object)
            CurrentValues(name) = {value}
        End Sub
    End Class

    Public Class ISCRDatabaseController
        Public ReadOnly Property Database As New CrystalDecisions.ReportAppServer.DataDefModel.Database

        ''' <summary>
        ''' Empty in this stub, as are the three methods after it; Crystal Reports changes the
        ''' report's tables, links and connections through them.
        ''' </summary>
        Public Sub AddTable(table As Object, links As Object)
        End Sub

        Public Sub AddTableLink(link As Object)
        End Sub

        Public Sub SetTableLocation(table As Object, newTable As Object)
        End Sub

        Public Sub ReplaceConnection(oldConnection As Object, newConnection As Object, parameterFields As Object, options As Integer)
        End Sub

        Public Function GetConnectionInfos(kind As Object) As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfos
            ' Always an empty list in this stub; Crystal Reports returns the report's connections.
            Return New CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfos
        End Function
    End Class
End Namespace

Namespace CrystalDecisions.ReportAppServer.DataDefModel
    Public Enum CrTableJoinTypeEnum
        crTableJoinTypeEqualJoin
        crTableJoinTypeLeftOuterJoin
    End Enum

    Public Enum CrFieldDisplayNameTypeEnum
        crFieldDisplayNameName
        crFieldDisplayNameFormula
    End Enum

    Public Enum CeLocale
        ceLocaleUserDefault = 1024
    End Enum

    Public Enum CrFormulaSyntaxEnum
        crFormulaSyntaxCrystal
    End Enum

    Public Enum CrFieldValueTypeEnum
        crFieldValueTypeNumberField = 7
        crFieldValueTypeCurrencyField = 8
        crFieldValueTypeDateField = 10
        crFieldValueTypeDateTimeField = 16
        crFieldValueTypeStringField = 11
    End Enum

    Public Enum CrParameterFieldTypeEnum
        crParameterFieldTypeReportParameter
    End Enum

    Public Enum CrParameterValueRangeKindEnum
        crParameterValueRangeKindDiscrete
    End Enum

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New Fields
        Public ReadOnly Property ParameterFields As New Fields
        Public ReadOnly Property ResultFields As New Fields
    End Class

    Public Class ISCRFields
        Inherits List(Of Object)

        Public Function Find(name As String, kind As CrFieldDisplayNameTypeEnum, locale As CeLocale) As Integer
            ' Always -1 in this stub, so every field looks absent; Crystal Reports returns the
            ' index of the matching field.
            Return -1
        End Function

        Public Function FindIndexOf(field As Object) As Integer
            Return IndexOf(field)
        End Function
    End Class

    Public Class Fields
        Inherits ISCRFields
    End Class

    Public Class Field
        Public Property Name As String
        Public Property Description As String
        Public Property Type As CrFieldValueTypeEnum
    End Class

    Public Class ParameterField
        Inherits Field
        Public Property ParameterType As CrParameterFieldTypeEnum
        Public Property AllowMultiValue As Boolean
        Public Property AllowCustomCurrentValues As Boolean
        Public Property AllowNullValue As Boolean
        Public Property ValueRangeKind As CrParameterValueRangeKindEnum
        Public Property ReportName As String = ""
        Public Property Usage As Integer
    End Class

    Public Class Values
        Inherits List(Of Object)
    End Class

    Public Class ParameterFieldDiscreteValue
        Public Property Value As Object
    End Class

    Public Class ParameterFieldRangeValue
        Public Property BeginValue As Object
        Public Property EndValue As Object
        Public Property LowerBoundType As Integer
        Public Property UpperBoundType As Integer
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
        Public ReadOnly Property TableLinks As New List(Of TableLink)
    End Class

    Public Class Tables
        Inherits List(Of Table)

        Public Function FindTableByAlias(name As String) As Table
            Return Find(Function(t) t.Alias = name)
        End Function
    End Class

    Public Class Table
        Public Property Name As String
        Public Property [Alias] As String
        Public Property QualifiedName As String
        Public Property Description As String
        Public Property ConnectionInfo As ConnectionInfo
        Public ReadOnly Property DataFields As New List(Of Field)
    End Class

    Public Class CommandTable
        Inherits Table
        Public Property CommandText As String
    End Class

    Public Class TableLink
        Public Property SourceTableAlias As String
        Public Property TargetTableAlias As String
        Public Property SourceFieldNames As Strings
        Public Property TargetFieldNames As Strings
        Public Property JoinType As CrTableJoinTypeEnum
    End Class

    Public Class Strings
        Inherits List(Of String)
    End Class

    Public Class ISCRConnectionInfo
        Public Property Attributes As New PropertyBag
        Public Property UserName As String
        Public Property Password As String
        Public Property Kind As Integer

        ''' <summary>
        ''' Empty in this stub, so the target is left unchanged; Crystal Reports copies this
        ''' connection's settings into it.
        ''' </summary>
        Public Sub CopyTo(target As Object, deep As Boolean)
        End Sub
    End Class

    Public Class ConnectionInfo
        Inherits ISCRConnectionInfo
    End Class

    Public Class ConnectionInfos
        Inherits List(Of ConnectionInfo)
    End Class

    Public Class ISCRPropertyBag
        Inherits Dictionary(Of String, Object)

        Public ReadOnly Property PropertyIDs As List(Of String)
            Get
                Return Keys.ToList()
            End Get
        End Property
    End Class

    Public Class PropertyBag
        Inherits ISCRPropertyBag
    End Class
End Namespace

Namespace CrystalDecisions.ReportAppServer.ReportDefModel
    Public Enum CrReportObjectKindEnum
        crReportObjectKindField = 1
        crReportObjectKindText = 2
        crReportObjectKindSubreport = 5
    End Enum

    Public Enum CrParagraphElementKindEnum
        crParagraphElementKindField
    End Enum

    Public Enum CrObjectFormatConditionFormulaTypeEnum
        crObjectFormatConditionFormulaTypeEnableSuppress
    End Enum

    Public Enum CrNumericFieldFormatConditionFormulaTypeEnum
        crNumericFieldFormatConditionFormulaTypeCurrencySymbol
        crNumericFieldFormatConditionFormulaTypeDecimalSymbol
        crNumericFieldFormatConditionFormulaTypeNDecimalPlaces
        crNumericFieldFormatConditionFormulaTypeRoundingFormat
        crNumericFieldFormatConditionFormulaTypeThousandSymbol
    End Enum

    Public Enum CrSectionAreaFormatConditionFormulaTypeEnum
        crSectionAreaConditionFormulaTypeEnableSuppress
    End Enum

    Public Enum CrCurrencyPositionFormatEnum
        crCurrencyPositionFormatTrailingCurrencyInsideNegative
    End Enum

    Public Enum CrCurrencySymbolTypeEnum
        crCurrencySymbolTypeNoSymbol
        crCurrencySymbolTypeFloatingSymbol
    End Enum

    Public Enum CrDateOrderEnum
        crDateOrderDayMonthYear
    End Enum

    Public Enum CrDateSystemDefaultTypeEnum
        crDateSystemDefaultTypeNotUsingDefaults
    End Enum

    Public Enum CrDateTimeOrderEnum
        crDateTimeOrderDateOnly
    End Enum

    Public Enum CrDayFormatEnum
        crDayFormatLeadingZeroNumericDay
    End Enum

    Public Enum CrMonthFormatEnum
        crMonthFormatLeadingZeroNumericMonth
    End Enum

    Public Enum CrYearFormatEnum
        crYearFormatLongYear
    End Enum

    Public Class ReportDefinition
        Inherits List(Of Area)
        Public ReadOnly Property ReportObjects As New ReportObjects
        Public ReadOnly Property PageHeaderArea As New Area
    End Class

    Public Class Area
        Public ReadOnly Property Sections As New Sections
    End Class

    Public Class ReportObjects
        Inherits List(Of ReportObject)
    End Class

    Public Class ReportObject
        Public Property Name As String
        Public Property Kind As CrReportObjectKindEnum
        Public Property Format As Object
    End Class

    Public Class FieldObject
        Inherits ReportObject
        Public Property DataSource As Object
        Public Property DataSourceName As String
        Public Property FieldValueType As CrystalDecisions.ReportAppServer.DataDefModel.CrFieldValueTypeEnum
        Public Property FieldFormat As Object
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Paragraphs As New Paragraphs
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Public Property SubreportName As String
    End Class

    Public Class Paragraphs
        Inherits List(Of Paragraph)
    End Class

    Public Class Paragraph
        Public Property ParagraphElements As New ParagraphElements
    End Class

    Public Class ParagraphElements
        Inherits List(Of ParagraphElement)
    End Class

    Public Class ParagraphElement
        Public Property Kind As CrParagraphElementKindEnum
        Public Property FieldFormat As Object
    End Class

    Public Class ParagraphFieldElement
        Inherits ParagraphElement
        Public Property DataSource As String
        Public Property FieldValueType As CrystalDecisions.ReportAppServer.DataDefModel.CrFieldValueTypeEnum
    End Class

    Public Class Sections
        Inherits List(Of Section)
    End Class

    Public Class Section
        Public Property Name As String
        Public Property Format As Object
    End Class
End Namespace
