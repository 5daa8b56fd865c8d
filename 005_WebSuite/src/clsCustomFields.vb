Imports System.Data.OleDb

''' <summary>
''' The user-defined fields Other1 to Other6 of a screen: their captions and types come from the
''' CustomLabel table (cTablename = CustomModuleID, cFieldName = "Other1" ..., cFieldCaption,
''' cFieldType "Text", "Numeric"/"Number", "Currency" or "Date"); the boxes show the caption and
''' their entries are checked against the type.
''' </summary>
Public Class clsCustomFields
    Public Property CustomTextBoxes As TextBox()
    Public Property CustomModuleID As String = ""
    Public Property IsPagePostBack As Boolean

    Private _Captions() As String
    Private _Types() As String

    ''' <summary>Reads the captions and types of the module's fields (again when pReload).</summary>
    Public Sub CreateCustomList(ByVal pReload As Boolean)
        If _Types IsNot Nothing AndAlso Not pReload Then Exit Sub
        Dim n As Integer = If(CustomTextBoxes Is Nothing, 0, CustomTextBoxes.Length)
        ReDim _Captions(n - 1) : ReDim _Types(n - 1)
        Try
            For i As Integer = 0 To n - 1
                Using cmd As OleDbCommand = lf_Command(HttpContext.Current.Session("cnGlobal"), "SELECT cFieldCaption, cFieldType FROM CustomLabel WHERE cTablename = ? AND cFieldName = ?;", CustomModuleID, "Other" & (i + 1))
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        If dr.Read() Then _Captions(i) = dr(0) & "" : _Types(i) = dr(1) & ""
                    End Using
                End Using
            Next
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>Shows each field's caption as its box's tooltip; pModule, when given, replaces CustomModuleID.</summary>
    Public Sub RenderCustomFields(ByVal pModule As String)
        If pModule <> "" Then CustomModuleID = pModule
        CreateCustomList(pModule <> "")
        For i As Integer = 0 To _Types.Length - 1
            If CustomTextBoxes(i) IsNot Nothing AndAlso _Captions(i) <> "" Then CustomTextBoxes(i).ToolTip = _Captions(i)
        Next
    End Sub

    ''' <summary>False, with a message, when an entry does not fit its field's type (numbers for Numeric, Number and Currency, dates for Date).</summary>
    Public Function ValidateOtherFieldsForTypes(ByVal pPage As Page) As Boolean
        CreateCustomList(False)
        For i As Integer = 0 To _Types.Length - 1
            If CustomTextBoxes(i) Is Nothing Then Continue For
            Dim sValue As String = CustomTextBoxes(i).Text.Trim, sError As String = ""
            Select Case UCase(_Types(i) & "")
                Case "NUMERIC", "NUMBER", "CURRENCY"
                    If sValue <> "" AndAlso Not IsNumeric(sValue) Then sError = "must be a number"
                Case "DATE"
                    If sValue <> "" AndAlso Not IsDate(sValue) Then sError = "must be a date"
            End Select
            If sError <> "" Then
                Alert.Show(If(_Captions(i) <> "", _Captions(i), "Other" & (i + 1)) & " " & sError & ".", "alert", False, "MID", "Information")
                Return False
            End If
        Next
        Return True
    End Function
End Class
