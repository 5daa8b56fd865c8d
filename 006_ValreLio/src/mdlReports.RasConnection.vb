' Supports report generation in two ways. It points a Crystal report's RAS database connections at
' the server, catalog and credentials held in the web session, and it loads company caption, data
' type and mask overrides from the CustomLabel table into shared label arrays. For connections,
' session values are written into each connection's logon property bag and attributes, and then
' the connection is replaced one at a time. For labels, defaults are written first and matching
' database rows then overwrite them, with mask values passing through gf_isMaskValid. Phone
' numbers are formatted by length alone. Errors are logged or shown as alerts and are not
' rethrown.
Option Strict Off
Option Explicit On

Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportAppServer
Imports System.Data.OleDb
Imports System.Math
Imports System.Array
Imports System.MidpointRounding
Imports System.String
Imports System.IO.Compression
Imports System.Web

Partial Public Module mdlReports

#Region "Private Variables"

#End Region

#Region "Use Alternative Database Connection for RAS"
    ''' <summary>
    ''' Rebuilds every connection of the report's client document. It clears the logon properties,
    ''' writes SQLOLEDB settings from the session, sets the database name and server attributes,
    ''' sets credentials under SQL authentication, and then calls ReplaceConnection.
    ''' fs_ArchiveConnectString is only tested for being empty: any non-empty value selects the
    ''' archive catalog. Neither ByRef argument is reassigned.
    ''' </summary>
    Public Sub Use_in_proc_RAS(ByRef m_crNetDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef fs_ArchiveConnectString As String)
        Dim ReportDoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument
        Dim ConnectionInfos As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfos
        Dim NewConnectionInfos As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfos
        Dim ConnectionInfo As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo
        Dim NewConnectionInfo As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo
        Dim lo_TableConnectionInfos As CrystalDecisions.ReportAppServer.DataDefModel.Fields
        Dim integer_i As Short
        Dim PropertyBag As CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag
        Dim PropertyID As String
        Dim skey As String

        Try
            'Get Crystal Engine
            NewConnectionInfos = New CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfos
            ConnectionInfo = New CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo
            NewConnectionInfo = New CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo
            lo_TableConnectionInfos = New CrystalDecisions.ReportAppServer.DataDefModel.Fields
            PropertyBag = New CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag
            ReportDoc = m_crNetDoc.ReportClientDocument
            ' Holds the report's current connection collection, which the loop walks by index. The
            ' edits below go through entries taken from this collection.
            ConnectionInfos = CType(ReportDoc.DatabaseController, CrystalDecisions.ReportAppServer.Controllers.ISCRDatabaseController).GetConnectionInfos(Nothing)

            For integer_i = 0 To ConnectionInfos.Count - 1
                ' ConnectionInfo is the entry being edited. The CopyTo on the next line snapshots
                ' its unedited state into NewConnectionInfo, which is later passed to
                ' ReplaceConnection as the connection to be replaced.
                ConnectionInfo = ConnectionInfos(integer_i)

                'Copy contents of ConnectionInfos into NewConnectionInfos
                CType(ConnectionInfos(integer_i), CrystalDecisions.ReportAppServer.DataDefModel.ISCRConnectionInfo).CopyTo(NewConnectionInfo, True)

                ' The logon properties of the current connection. This same bag is cleared,
                ' refilled and written back to the connection's attributes further down.
                PropertyBag = CType(ConnectionInfo.Attributes("QE_LogonProperties"), CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag)

                ' Setting every existing property to Nothing means no old value survives. Entries
                ' that nothing below reassigns stay Nothing and are removed in the later clean-up
                ' loop.
                For Each PropertyID In PropertyBag.PropertyIDs
                    '  Clear the ConnectioForex
                    CType(PropertyBag, CrystalDecisions.ReportAppServer.DataDefModel.ISCRPropertyBag)(PropertyID) = Nothing
                Next

                ' For SQL Server 
                PropertyBag.Add("Connect Timeout", "0")
                ' Each key is added with the value "0" and then given its real value in the With
                ' block below.
                PropertyBag.Add("General Timeout", "0")
                PropertyBag.Add("Initial Catalog", "0")
                PropertyBag.Add("Integrated Security", "0")
                PropertyBag.Add("Tag with column collation when possible", "0")
                PropertyBag.Add("Use Encryption for Data", "0")

                PropertyBag.Remove("Database Type")

                With PropertyBag
                    ' Data Source comes from the session value gs_ServerName. The locale and OLE
                    ' DB services values are fixed literals.
                    .Item("Data Source") = HttpContext.Current.Session("gs_ServerName")
                    .Item("Locale Identifier") = "1033"
                    .Item("OLE DB Services") = "-5"
                    .Item("Provider") = "SQLOLEDB"
                    .Item("Connect Timeout") = "15"
                    .Item("General Timeout") = "0"
                    ' Example: with gs_InitialCatalog "X" and an empty archive string the catalog
                    ' is "X"; with any non-empty archive string it becomes "XARK".
                    If fs_ArchiveConnectString = "" Then
                        .Item("Initial Catalog") = HttpContext.Current.Session("gs_InitialCatalog")
                    Else
                        ' For Archived Reports
                        .Item("Initial Catalog") = HttpContext.Current.Session("gs_InitialCatalog") & "ARK"
                    End If


                    ' The session value is compared late-bound under Option Strict Off. Only a
                    ' value equal to 0 keeps SQL Server authentication; any other value switches
                    ' to integrated security "1".
                    If HttpContext.Current.Session("UseWinAuth") = 0 Then    ' Use SQL Server Authentication
                        .Item("Integrated Security") = "0"
                    Else
                        .Item("Integrated Security") = "1"
                    End If

                    .Item("Tag with column collation when possible") = "0"
                    .Item("Use Encryption for Data") = "0"

                End With

                ' These attributes repeat the catalog and server chosen in the property bag. Both
                ' places use the same session values and the same "ARK" rule, so they must be
                ' changed together.
                With ConnectionInfos.Item(integer_i).Attributes
                    If fs_ArchiveConnectString = "" Then
                        .Item("QE_DatabaseName") = HttpContext.Current.Session("gs_InitialCatalog")
                    Else
                        ' For Archived Reports
                        .Item("QE_DatabaseName") = HttpContext.Current.Session("gs_InitialCatalog") & "ARK"
                    End If
                    .Item("QE_ServerDescription") = HttpContext.Current.Session("gs_ServerName")
                End With

                ' Credentials are set only for SQL authentication. Under integrated security the
                ' connection keeps whatever user name and password it already had.
                If HttpContext.Current.Session("UseWinAuth") = 0 Then    ' Use SQL Server Authentication
                    ConnectionInfos.Item(integer_i).UserName = CStr(HttpContext.Current.Session("gs_saUID"))
                    ConnectionInfos.Item(integer_i).Password = CStr(HttpContext.Current.Session("gs_saPWD"))
                End If

                ' Writes the rebuilt bag back onto the connection, so the edits become part of the
                ' connection's attributes.
                ConnectionInfo.Attributes.Item("QE_LogonProperties") = PropertyBag

                '  Add the new ConnectionInfo to the ConnectionInfos collection
                NewConnectionInfos.Add(ConnectionInfo)

                ' After these three statements NewConnectionInfos refers to the report's own
                ' collection. ConnectionInfo is then re-read from it at the current index, so the
                ' object passed as the new connection is that edited entry.
                NewConnectionInfos(integer_i) = ConnectionInfo
                NewConnectionInfos = ConnectionInfos
                ConnectionInfo = NewConnectionInfos(integer_i)

                '  replace the old ConnectionInfo in the ConnectionInfos collection with the new ConnectionInfo
                lo_TableConnectionInfos = ReportDoc.DataDefController.DataDefinition.ParameterFields

                ' Drops properties that are still Nothing, meaning ones cleared above and not
                ' reassigned, so that only the rebuilt settings remain in the bag.
                For Each skey In PropertyBag.PropertyIDs
                    If PropertyBag.Item(skey) Is Nothing Then
                        PropertyBag.Remove(skey)
                    End If
                Next

                ' Replaces the connection using the report's parameter fields as the fields
                ' argument and the literal option 4. A failure here only shows an alert, and the
                ' loop goes on to the next connection.
                Try
                    'Replace Connection Info
                    CType(ReportDoc.DatabaseController, CrystalDecisions.ReportAppServer.Controllers.ISCRDatabaseController).ReplaceConnection(NewConnectionInfo, ConnectionInfo, lo_TableConnectionInfos, 4)
                Catch ex As Exception
                    Call Alert.Show(ex.Message.ToString, "alert", False, "MID", "Alert Panel")
                End Try
            Next

        Catch ex As Exception
            ' Any other error is logged and ends the sub. Connections already replaced earlier in
            ' the loop stay replaced.
            Call gp_LogExceptionHandler(ex, True)
            Exit Sub
        End Try
    End Sub
#End Region


#Region "Get Single Custom Label"


#End Region

#Region "--Function - Get Customer Custom Labels for REPORTS --"
    ''' <summary>
    ''' Fills gs_Company_CusLabels and gs_Company_CusLabelsType with defaults and then overrides
    ''' them from CustomLabel rows for the table 'Company'. Indexes 0-7, 13-16 and 18-21 hold
    ''' captions. Indexes 8-12 and 17 hold masks, which get no default here and are set only when a
    ''' valid mask is read.
    ''' </summary>
    Public Sub gp_GetCompanyCustomLabel()
        Dim ls_SQLQuery As String
        Dim RdrCusLabel As IDataReader


        Try

            ls_SQLQuery = ""
            RdrCusLabel = Nothing
            ' Called before the session value "cnGlobal" is read as the OleDbConnection for the
            ' query further down.
            gp_cnGlobal(True)


            'do not change/rename caption
            '//2010/11/18 Company Module Changes: Stores values in Array for CAPTION/LABEL and DATATYPE. 

            gs_Company_CusLabels(0) = "Company"
            ' Custom fields 1-5 keep their captions at indexes 1-5, but their data types sit one
            ' index lower, at 0-4 of gs_Company_CusLabelsType.
            gs_Company_CusLabels(1) = "Custom 1"
            gs_Company_CusLabels(2) = "Custom 2"
            gs_Company_CusLabels(3) = "Custom 3"
            gs_Company_CusLabels(4) = "Custom 4"
            gs_Company_CusLabels(5) = "Custom 5"
            gs_Company_CusLabels(6) = "State"
            gs_Company_CusLabels(7) = "Zip"

            gs_Company_CusLabels(13) = "Main Service Tax"
            gs_Company_CusLabels(14) = "Main Expense Tax"
            gs_Company_CusLabels(15) = "Invoice"
            gs_Company_CusLabels(16) = "Tax ID"
            gs_Company_CusLabels(20) = "Late Fee"
            ' The order of the assignments does not matter: Hours is index 18, Net Bill 19, Late
            ' Fee 20 and Check 21.
            gs_Company_CusLabels(18) = "Hours"
            gs_Company_CusLabels(19) = "Net Bill"
            gs_Company_CusLabels(21) = "Check"

            gs_Company_CusLabelsType(0) = "String"
            gs_Company_CusLabelsType(1) = "String"
            gs_Company_CusLabelsType(2) = "String"
            gs_Company_CusLabelsType(3) = "String"
            gs_Company_CusLabelsType(4) = "String"

            gs_Company_CusLabels(13) = "Main Service Tax"
            gs_Company_CusLabels(14) = "Main Expense Tax"

            ls_SQLQuery = "SELECT cFieldName,cFieldCaption,cFieldMask,cFieldType FROM CustomLabel WHERE cTableName = 'Company'"
            Try


                ' Reads rows through the session connection that gp_cnGlobal prepared above.
                RdrCusLabel = gf_ExecuteReader(ls_SQLQuery, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                While RdrCusLabel.Read
                    ' Field names are matched upper-cased, so matching ignores case. Names not
                    ' listed are ignored, and if a name appears more than once the last row read
                    ' wins.
                    Select Case UCase(RdrCusLabel("cFieldName"))
                        Case "CAPTION"
                            ' Only CAPTION also rejects an empty string. For example, an empty
                            ' caption keeps the default "Company", while the other caption cases
                            ' accept an empty value and store it.
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) _
                               And RdrCusLabel("cFieldCaption") & "" <> "" _
                                Then gs_Company_CusLabels(0) = RdrCusLabel("cFieldCaption")
                        ' Example: an OTHER3 row writes its caption to label index 3 and its type
                        ' to type index 2.
                        Case "OTHER1"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(1) = RdrCusLabel("cFieldCaption")
                            If Not IsDBNull(RdrCusLabel("cFieldType")) Then gs_Company_CusLabelsType(0) = RdrCusLabel("cFieldType")
                        Case "OTHER2"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(2) = RdrCusLabel("cFieldCaption")
                            If Not IsDBNull(RdrCusLabel("cFieldType")) Then gs_Company_CusLabelsType(1) = RdrCusLabel("cFieldType")
                        Case "OTHER3"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(3) = RdrCusLabel("cFieldCaption")
                            If Not IsDBNull(RdrCusLabel("cFieldType")) Then gs_Company_CusLabelsType(2) = RdrCusLabel("cFieldType")
                        Case "OTHER4"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(4) = RdrCusLabel("cFieldCaption")
                            If Not IsDBNull(RdrCusLabel("cFieldType")) Then gs_Company_CusLabelsType(3) = RdrCusLabel("cFieldType")
                        Case "OTHER5"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(5) = RdrCusLabel("cFieldCaption")
                            If Not IsDBNull(RdrCusLabel("cFieldType")) Then gs_Company_CusLabelsType(4) = RdrCusLabel("cFieldType")
                        Case "STATE LABEL"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(6) = RdrCusLabel("cFieldCaption")
                        Case "ZIP LABEL"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(7) = RdrCusLabel("cFieldCaption")
                        Case "EMPLOYER ID"
                            ' A mask is stored only when it is non-null and passes gf_isMaskValid.
                            ' Otherwise the index keeps its previous value.
                            If Not IsDBNull(RdrCusLabel("cFieldMask")) Then
                                If gf_isMaskValid(RdrCusLabel("cFieldMask")) = True Then gs_Company_CusLabels(8) = RdrCusLabel("cFieldMask")
                            End If
                        Case "ZIP"
                            '//2014/10/08 Handles SYS rule Zip mask.
                            If Not IsDBNull(RdrCusLabel("cFieldMask")) Then
                                If gf_isMaskValid(RdrCusLabel("cFieldMask")) = True Then gs_Company_CusLabels(9) = RdrCusLabel("cFieldMask")
                            End If
                        Case "STATE"
                            '//2014/10/08 Handles SYS rule State mask.
                            If Not IsDBNull(RdrCusLabel("cFieldMask")) Then
                                If gf_isMaskValid(RdrCusLabel("cFieldMask")) = True Then gs_Company_CusLabels(10) = RdrCusLabel("cFieldMask")
                            End If
                        Case "PHONE"
                            '//2014/10/08 Handles SYS rule Phone mask.
                            If Not IsDBNull(RdrCusLabel("cFieldMask")) Then
                                If gf_isMaskValid(RdrCusLabel("cFieldMask")) = True Then gs_Company_CusLabels(11) = RdrCusLabel("cFieldMask")
                            End If
                        Case "FAX"
                            '//2014/10/08 Handles SYS rule Fax mask.
                            If Not IsDBNull(RdrCusLabel("cFieldMask")) Then
                                If gf_isMaskValid(RdrCusLabel("cFieldMask")) = True Then gs_Company_CusLabels(12) = RdrCusLabel("cFieldMask")
                            End If
                        Case "MAIN SERVICE TAX (MST)"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(13) = RdrCusLabel("cFieldCaption")
                        Case "MAIN EXPENSE TAX (MET)"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(14) = RdrCusLabel("cFieldCaption")
                        Case "INVOICE"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(15) = RdrCusLabel("cFieldCaption")
                        ' The TAXID LABEL row supplies both the caption at index 16 and, if valid,
                        ' the mask at index 17.
                        Case "TAXID LABEL"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(16) = RdrCusLabel("cFieldCaption")
                            '//2014/10/08 Per SYS rule mask for Tax ID is only shown in REPORTS.
                            '    (DOES NOT follow Format Mask setting from Company Profile.)
                            If Not IsDBNull(RdrCusLabel("cFieldMask")) Then
                                If gf_isMaskValid(RdrCusLabel("cFieldMask")) = True Then gs_Company_CusLabels(17) = RdrCusLabel("cFieldMask")
                            End If
                        ' Late Fee maps to index 20, ahead of Hours at 18 and Net Bill at 19, in
                        ' the same layout as the defaults.
                        Case "LATE FEE"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(20) = RdrCusLabel("cFieldCaption")
                        Case "HOURS"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(18) = RdrCusLabel("cFieldCaption")
                        Case "NET BILL"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(19) = RdrCusLabel("cFieldCaption")
                        Case "CHECK"
                            If Not IsDBNull(RdrCusLabel("cFieldCaption")) Then gs_Company_CusLabels(21) = RdrCusLabel("cFieldCaption")
                    End Select
                End While


            Catch ex As Exception
                ' Errors from the query or the read loop are logged here. The Finally block then
                ' closes the reader, which is still Nothing if gf_ExecuteReader failed.
                Call gp_LogExceptionHandler(ex, 0)
            Finally
                Call gp_CloseReader(RdrCusLabel)
            End Try


        Catch ex As Exception
            ' Catches errors raised outside the query block, including any from setting the
            ' default labels.
            Call gp_LogExceptionHandler(ex, 0)
        End Try
    End Sub
#End Region

    '//2014/10/08 Private function copied from modcmain.
    Private Function gf_isMaskValid(ByVal mask As String) As Boolean

        ' //Date    Who     Purpose
        '  //008/09/08	This Function was created during Enhancements (#124).

        Dim l_int_ind As Integer


        ' In Visual Basic, a Nothing string equals String.Empty, so Nothing and "" both return
        ' False.
        If IsDBNull(mask) = True Or mask = String.Empty Then
            gf_isMaskValid = False
            Exit Function
        End If

        For l_int_ind = 0 To mask.Length - 1
            ' The allowed characters are ( ) - . : 9 & and ?. Any other character, including a
            ' space or a letter, returns False at once. For example, "(999)999-9999" passes but
            ' "(999) 999-9999" fails on the space.
            If mask(l_int_ind) <> "(" And mask(l_int_ind) <> ")" And mask(l_int_ind) <> "-" And mask(l_int_ind) <> "." And mask(l_int_ind) <> ":" And mask(l_int_ind) <> "9" And mask(l_int_ind) <> "&" And mask(l_int_ind) <> "?" Then
                gf_isMaskValid = False
                Exit Function
            End If
        Next

        ' Reached only when every character was in the allowed set.
        gf_isMaskValid = True

    End Function


    ''' <summary>
    ''' Formats by length alone and never checks that the characters are digits. "1234567890"
    ''' becomes PrefixText &amp; "(123) 456-7890", and "1234567" becomes PrefixText &amp;
    ''' "123-4567". Any other length is returned unchanged, without the prefix.
    ''' </summary>
    Friend Function FormatPhoneNumber(ByVal ls_PhoneNumber As String, ByVal PrefixText As String) As String
        ' Purpose : This procedure will format the phone number.

        FormatPhoneNumber = ""
        ' A runtime error moves on to the next statement instead of being raised, and the return
        ' value was already set to "" above.
        On Error Resume Next

        ' An empty or Nothing input returns "" before Length is read.
        If ls_PhoneNumber = "" Then Exit Function

        Select Case ls_PhoneNumber.Length
            Case 10
                ls_PhoneNumber = PrefixText & "(" & Left(ls_PhoneNumber, 3) & ") " & Mid(ls_PhoneNumber, 4, 3) & "-" & Right(ls_PhoneNumber, 4)
            Case 7
                ls_PhoneNumber = PrefixText & Left(ls_PhoneNumber, 3) & "-" & Right(ls_PhoneNumber, 4)
        End Select
        FormatPhoneNumber = ls_PhoneNumber

    End Function

End Module
