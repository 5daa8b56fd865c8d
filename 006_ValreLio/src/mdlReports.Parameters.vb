Imports System.Web
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportAppServer.ClientDoc
Imports CrystalDecisions.ReportAppServer.DataDefModel

Partial Public Module mdlReports


    ''' <summary>
    ''' Applies a "name^value~name^value" string to the report's parameters, one entry at a time. A
    ''' failing entry shows the legacy-viewer alert, and the loop goes on with the next entry.
    ''' </summary>
    Private Sub fp_PassParameters(ByRef pReportdoc As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef pParamString As String)
        Try


            Dim ldoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument = pReportdoc.ReportClientDocument
            Dim lParam As String
            Dim lValue As String

            lParam = ""
            lValue = ""

            ' Only an entry that contains "^" sets a new name and value.
            For Each x As String In pParamString.Split("~"c)
                If x.Split("^"c).Length > 1 Then
                    lParam = x.Split("^"c)(0) & ""
                    lValue = x.Split("^"c)(1) & ""
                End If
                Try
                    If lValue.StartsWith("BRINOMEX_PARAM_RANGE") = False Then
                        ldoc.DataDefController.ParameterFieldController.SetCurrentValue("", lParam, lValue)
                    Else
                        Dim dataClass As Guid = New Guid("B01BA553-151F-438D-A825-DECAA5584DBB")

                        Dim paramField As ParameterFieldRangeValue

                        ' The range object is created from its COM class ID and assigned to a
                        ' ParameterFieldRangeValue.
                        paramField = Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(dataClass))
                        ' A range value has the form BRINOMEX_PARAM_RANGE<begin>||<end>||<lower
                        ' bound type>||<upper bound type>. Fewer than four parts throws, which the
                        ' inner Catch turns into the alert.
                        Dim lValues As String() = lValue.Split(New String() {"||"}, StringSplitOptions.None)


                        ' The marker is stripped only from the first part, so the begin date can
                        ' be parsed.
                        paramField.BeginValue = CDate(lValues(0).Replace("BRINOMEX_PARAM_RANGE", ""))
                        paramField.EndValue = CDate(lValues(1))
                        paramField.LowerBoundType = CInt(lValues(2))
                        paramField.UpperBoundType = CInt(lValues(3))


                        ldoc.DataDefController.ParameterFieldController.SetCurrentValue("", lParam, paramField)

                    End If
                Catch ex As Exception
                    Alert.Show("This report requires user input and thus can only be opened by the report viewer. Please use the Legacy Viewer option under 'Export' menu.", "alert", False, "MID", "Alert Panel")
                End Try

            Next
        Catch ex As Exception
            Alert.Show("This report requires user input and thus can only be opened by the report viewer. Please use the Legacy Viewer option under 'Export' menu.", "alert", False, "MID", "Alert Panel")
        End Try
    End Sub

    ''' <summary>
    ''' Applies database logon details to every table of the report and of each subreport it
    ''' contains.
    ''' </summary>
    Public Sub gp_SetReportLoginInfo(ByRef pRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument)


        Dim logonInfo As CrystalDecisions.Shared.TableLogOnInfo
        Dim connInfo As CrystalDecisions.Shared.ConnectionInfo


        Dim table As CrystalDecisions.CrystalReports.Engine.Table
        Dim tables As CrystalDecisions.CrystalReports.Engine.Tables


        Dim mySubreportObject As CrystalDecisions.CrystalReports.Engine.SubreportObject
        Dim mySubreport As CrystalDecisions.CrystalReports.Engine.ReportDocument

        Dim sectionCtr As Integer
        Dim objectCtr As Integer
        Dim i As Integer

        Try
            logonInfo = New CrystalDecisions.Shared.TableLogOnInfo()
            connInfo = New CrystalDecisions.Shared.ConnectionInfo()

            ' Any provider other than JET is handled by Use_in_proc_RAS, and the table logon below
            ' is skipped.
            If HttpContext.Current.Session("gs_DataProvider") <> "JET" Then
                Use_in_proc_RAS(pRpt, "")
                Exit Sub

            End If

            With connInfo
                .ServerName = HttpContext.Current.Session("DBName")
                .Password = ControlChars.Lf + HttpContext.Current.Session("Password")
            End With


            ' Assign the necessary login info to makes sure
            ' the report has perpetual credentials. Once you call
            ' this, all the tables used now will be logged onto the DB
            tables = pRpt.Database.Tables
            For Each table In tables
                ' Each table's own LogOnInfo is kept, and only its ConnectionInfo is replaced.
                logonInfo = table.LogOnInfo
                logonInfo.ConnectionInfo = connInfo
                table.ApplyLogOnInfo(logonInfo)
            Next table

            ' Log onto any subreports
            mySubreport = Nothing
            ' Loop through the sections to find the ones with report objects
            For sectionCtr = 0 To pRpt.ReportDefinition.Sections.Count - 1

                ' Loop through all of the objects in the section,
                ' finding subreport objects
                For objectCtr = 0 To pRpt.ReportDefinition.Sections(sectionCtr).ReportObjects.Count - 1

                    With pRpt.ReportDefinition.Sections(sectionCtr)
                        ' Verify the object is a subreport object
                        If .ReportObjects(objectCtr).Kind = ReportObjectKind.SubreportObject Then

                            mySubreportObject = CType(.ReportObjects(objectCtr), CrystalDecisions.CrystalReports.Engine.SubreportObject)

                            ' Grab a reference to the subreport
                            mySubreport = mySubreportObject.OpenSubreport(mySubreportObject.SubreportName)

                            ' Loop through all of the necessary tables setting the LogOnInfo for each
                            For i = 0 To mySubreport.Database.Tables.Count - 1
                                ' Each subreport table's own LogOnInfo is kept, and only its
                                ' ConnectionInfo is replaced.
                                logonInfo = mySubreport.Database.Tables(i).LogOnInfo
                                logonInfo.ConnectionInfo = connInfo
                                mySubreport.Database.Tables(i).ApplyLogOnInfo(logonInfo)
                            Next i

                        End If
                    End With

                Next objectCtr

            Next sectionCtr

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try

    End Sub

End Module
