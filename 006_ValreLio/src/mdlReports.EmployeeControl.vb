Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportAppServer
Imports CrystalDecisions.ReportAppServer.DataDefModel
Imports CrystalDecisions.ReportAppServer.ReportDefModel
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Web

Partial Public Module mdlReports
#Region "Global Functions"

#Region "Employee Control"

	''' <summary>
	''' Records one table alias seen in the report's links, the join type of the link it came from,
	''' and whether it was that link's target, so that an EmployeeControl table can later be joined
	''' to it with a matching join.
	''' </summary>
	Private Class crTableLinkingInfo
		Public crTable As String
		''' <summary>
		''' Copied unchanged from the report's link; gp_CreateEmployeeControlObjectsInReportTemplate
		''' converts it to LinkJoinType before passing it to gp_AddTableToReport.
		''' </summary>
		Public crJoinType As CrystalDecisions.ReportAppServer.DataDefModel.CrTableJoinTypeEnum
		''' <summary>
		''' True when the alias was the TargetTableAlias of a link, False for a source alias or for
		''' tables found without any links.
		''' </summary>
		Public IsDestionationTable As Boolean
		Public Sub New(pTableName As String,
					   pJoinType As CrystalDecisions.ReportAppServer.DataDefModel.CrTableJoinTypeEnum,
					   pIsDestinationTable As Boolean)
			crTable = pTableName
			crJoinType = pJoinType
			IsDestionationTable = pIsDestinationTable
		End Sub
	End Class

	''' <summary>
	''' Returns True once every qualifying table has been scanned and EmployeeControl joins and
	''' filters have been added for its ProjectID, ActivityID and ExpID fields; returns False when
	''' the report has no tables, or (by the default function value) when an exception is caught and
	''' logged.
	''' </summary>
	Public Function gf_EmployeeControl_Reports(ByRef prpt As ReportDocument, Optional ByVal pArchiveString As String = "") As Boolean
		Try

			Dim cTableLinkInfoList As New List(Of crTableLinkingInfo)

			' Each link adds two entries, its source as non-destination and its target as
			' destination, so an alias shared by several links appears more than once; the lc_
			' variables below stop duplicate joins.
			For Each cTableLink As CrystalDecisions.ReportAppServer.DataDefModel.TableLink In prpt.ReportClientDocument.DatabaseController.Database.TableLinks
				cTableLinkInfoList.Add(New crTableLinkingInfo(cTableLink.SourceTableAlias, cTableLink.JoinType, False))
				cTableLinkInfoList.Add(New crTableLinkingInfo(cTableLink.TargetTableAlias, cTableLink.JoinType, True))
			Next

			' A report with tables but no links gets one entry per table with an equal join; when
			' links exist, tables that appear in no link are never visited.
			If (cTableLinkInfoList.Count = 0) AndAlso (prpt.ReportClientDocument.DataDefController.Database.Tables.Count > 0) Then
				For Each fTable As CrystalDecisions.ReportAppServer.DataDefModel.Table In prpt.ReportClientDocument.DataDefController.Database.Tables
					cTableLinkInfoList.Add(New crTableLinkingInfo(fTable.Alias, CrystalDecisions.ReportAppServer.DataDefModel.CrTableJoinTypeEnum.crTableJoinTypeEqualJoin, False))
				Next
			ElseIf (prpt.ReportClientDocument.DataDefController.Database.Tables.Count = 0) Then
				Return False
			End If

			' At this point we have all the Tables added to the Report Document
			Dim lc_ProjectID As String = String.Empty
			Dim lc_ActivityID As String = String.Empty
			Dim lc_ExpID As String = String.Empty
			Dim lc_TimeExpenseActivityID As String = String.Empty
			Dim cTableInfo As crTableLinkingInfo

			Dim cFoundTable As CrystalDecisions.ReportAppServer.DataDefModel.Table

			For Each cTableInfo In cTableLinkInfoList
				' An alias that is not found leaves cFoundTable as Nothing; the TypeOf test is
				' then False, so the field loop runs and throws, which the Catch logs and turns
				' into False.
				cFoundTable = CType(prpt.ReportClientDocument.DatabaseController.Database.Tables.FindTableByAlias(cTableInfo.crTable), CrystalDecisions.ReportAppServer.DataDefModel.Table)

				' Let's keep this is simple if there are just 2 tables.
				' If there are others, it's just to complicated to determine what we should do with it.
				' (as we would have a problem on how to join additional tables
				' if the conditions are met,
				' the reason it starts with PmtID is because the Payment Header is
				' the only table that has the PmtID at this time if another table is added, this logic
				' must be changed.
				' You cannot count Commands, all the actual tables will error out as pointing to the
				' wrong instance.
				'
				' These tables need to be added in a specific order.

				If (Not (TypeOf cFoundTable Is CrystalDecisions.ReportAppServer.DataDefModel.CommandTable) OrElse (prpt.Database.Tables.Count <= 1)) Then

					' it will add the employee control tables to the report
					' Employee Control
					Dim pField As CrystalDecisions.ReportAppServer.DataDefModel.Field
					' Each matched field adds one aliased EmployeeControl table numbered by
					' control type, so at most one join is made per type: 1 for project, 2 for
					' activity, 3 for expense, 5 for a TimeExpense activity.
					For Each pField In cFoundTable.DataFields
						If (pField.Name.ToUpper = "PROJECTID") AndAlso (lc_ProjectID = "") Then
							lc_ProjectID = "{" & cFoundTable.Name & ".ProjectID}"
							gp_CreateEmployeeControlObjectsInReportTemplate(prpt, lc_ProjectID, cTableInfo, 1, pArchiveString)
						ElseIf (pField.Name.ToUpper = "ACTIVITYID") Then
							' Activity control is added once in total: the first ActivityID found
							' decides whether it is type 5 (table named TimeExpense) or type 2,
							' and later ActivityID fields are ignored.
							If (lc_ActivityID & lc_TimeExpenseActivityID = "") Then
								If (cFoundTable.Name.ToUpper = "TIMEEXPENSE") Then
									lc_TimeExpenseActivityID = "{" & cFoundTable.Name & ".ActivityID}"
									gp_CreateEmployeeControlObjectsInReportTemplate(prpt, lc_TimeExpenseActivityID, cTableInfo, 5, pArchiveString)
								Else
									lc_ActivityID = "{" & cFoundTable.Name & ".ActivityID}"
									gp_CreateEmployeeControlObjectsInReportTemplate(prpt, lc_ActivityID, cTableInfo, 2, pArchiveString)
								End If
							End If
						ElseIf (pField.Name.ToUpper = "EXPID") AndAlso (lc_ExpID = "") AndAlso (lc_ExpID & lc_TimeExpenseActivityID = "") Then
							lc_ExpID = "{" & cFoundTable.Name & ".ExpID}"
							gp_CreateEmployeeControlObjectsInReportTemplate(prpt, lc_ExpID, cTableInfo, 3, pArchiveString)
						End If
					Next
				End If
			Next

			Return True

		Catch ex As Exception
			gp_LogExceptionHandler(ex, False)
		End Try
	End Function

	''' <summary>
	''' Builds a new table and a one-field link with RAS COM objects created from their CLSIDs, then
	''' registers both on the report's database controller; errors are logged and leave the report
	''' unchanged from the failing step on.
	''' </summary>
	Private Sub gp_AddTableToReport(ByRef pReportDocument As ReportDocument,
									pNewTableName As String,
									pJoinTableName As String,
									pJoinTableFieldName As String,
									pNewTableJoinFieldName As String,
									ByRef pJoinType As LinkJoinType,
									ByRef pIsDestinationTable As Boolean,
									Optional ByVal pNewTableAlias As String = "",
									Optional ByVal pArchiveConnectionString As String = "")
		' *****Add a Table to the Report (Globally)
		' pJoinTableName is the Table we are joining from.
		'
		Try
			Dim fguid As New Guid("0014F2C0-631B-4934-BE2C-93BDD100D898")
			Dim fReportTable As CrystalDecisions.ReportAppServer.DataDefModel.Table = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(fguid)), CrystalDecisions.ReportAppServer.DataDefModel.Table)
			fReportTable.Name = pNewTableName
			' An empty alias falls back to the table name, and the link target below uses the same
			' rule so the link points at this table.
			fReportTable.Alias = If(pNewTableAlias = "", pNewTableName, pNewTableAlias)
			fReportTable.ConnectionInfo = gf_CreateConnectionInfoForTable(pReportDocument, pArchiveConnectionString)

			Dim ftableLink As New Guid("CEF533B0-8B2E-45F1-BD2C-E7E9F488FA66")
			Dim freportTableLink As CrystalDecisions.ReportAppServer.DataDefModel.TableLink = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(ftableLink)), CrystalDecisions.ReportAppServer.DataDefModel.TableLink)
			freportTableLink.SourceTableAlias = pJoinTableName
			freportTableLink.TargetTableAlias = If(pNewTableAlias = "", pNewTableName, pNewTableAlias)

			fguid = New Guid("DC2D551D-0B9C-4684-BCDA-5BA9ACE6995D")
			Dim SourceNames As CrystalDecisions.ReportAppServer.DataDefModel.Strings = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(fguid)), CrystalDecisions.ReportAppServer.DataDefModel.Strings)
			fguid = New Guid("DC2D551D-0B9C-4684-BCDA-5BA9ACE6995D")
			Dim TargetNames As CrystalDecisions.ReportAppServer.DataDefModel.Strings = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(fguid)), CrystalDecisions.ReportAppServer.DataDefModel.Strings)
			SourceNames.Add(pJoinTableFieldName)
			TargetNames.Add(pNewTableJoinFieldName)
			freportTableLink.SourceFieldNames = SourceNames
			freportTableLink.TargetFieldNames = TargetNames

			' Join choice: a value of 2 always becomes a left outer join; otherwise a source-side
			' table gets an equal join and a destination-side table keeps its own join value, cast
			' across the two enum types.
			If Not (pIsDestinationTable) AndAlso Not (pJoinType = CType(2, LinkJoinType)) Then
				freportTableLink.JoinType = CrystalDecisions.ReportAppServer.DataDefModel.CrTableJoinTypeEnum.crTableJoinTypeEqualJoin
			ElseIf (pJoinType = CType(2, LinkJoinType)) Then
				freportTableLink.JoinType = CrystalDecisions.ReportAppServer.DataDefModel.CrTableJoinTypeEnum.crTableJoinTypeLeftOuterJoin
			Else
				freportTableLink.JoinType = CType(pJoinType, CrystalDecisions.ReportAppServer.DataDefModel.CrTableJoinTypeEnum)
			End If
			fReportTable.Description = "BRINOMEX TABLE ADDED AT REPORT RUNTIME"


			' The table is added before the link, because the link refers to it by alias.
			CType(pReportDocument.ReportClientDocument.DatabaseController, CrystalDecisions.ReportAppServer.Controllers.ISCRDatabaseController).AddTable(fReportTable, Nothing)
			pReportDocument.ReportClientDocument.DatabaseController.AddTableLink(freportTableLink)

		Catch ex As Exception
			gp_LogExceptionHandler(ex, False)
		End Try
	End Sub

	''' <summary>
	''' Returns a copy of the report's first connection rewritten from session values, or Nothing if
	''' anything fails; the report must already hold at least one connection, since index 0 is read.
	''' </summary>
	Private Function gf_CreateConnectionInfoForTable(ByRef prpt As ReportDocument, ByVal fs_ArchiveConnectString As String) As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo
		Try

			Dim fGuid As New Guid("0F0EEB0E-21BE-4BE8-98EB-79B21E5B4DA5")
			Dim cConnectionInfo As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(fGuid)), CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo)

			fGuid = New Guid("EC75982C-37CF-4F20-8736-92901B9FCAD7")
			Dim cPropertyBag As CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(fGuid)), CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag)

			Dim cReportClientdic As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument = prpt.ReportClientDocument

			'Need to use the Report's list of Connections as our template for the query connection.
			' Get the ConnectionInfos from the DataDefModel.DatabaseController.
			CType(CType(cReportClientdic.DatabaseController, CrystalDecisions.ReportAppServer.Controllers.ISCRDatabaseController).GetConnectionInfos(Nothing)(0), CrystalDecisions.ReportAppServer.DataDefModel.ISCRConnectionInfo).CopyTo(cConnectionInfo, True)

			With cConnectionInfo
				cPropertyBag = CType(cConnectionInfo.Attributes("QE_LogonProperties"), CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag)

				' Any provider not containing JET is rewritten as a SQL Server OLE DB connection;
				' Jet connections only get their file path and password replaced.
				If (cPropertyBag("Provider").ToString().ToUpper().Contains("JET") = False) Then

					With cPropertyBag
						.Item("Data Source") = HttpContext.Current.Session("gs_ServerName")
						.Item("Locale Identifier") = "1033"

						.Item("OLE DB Services") = "-5"
						.Item("Provider") = "SQLOLEDB"
						.Item("Connect Timeout") = "15"
						.Item("General Timeout") = "0"

						If fs_ArchiveConnectString = "" Then
							.Item("Initial Catalog") = HttpContext.Current.Session("gs_InitialCatalog")
						Else
							' The archive database is the live catalog name with ARK appended,
							' e.g. catalog Payroll becomes PayrollARK when an archive string is
							' passed.
							.Item("Initial Catalog") = HttpContext.Current.Session("gs_InitialCatalog") & "ARK"
						End If

						If (HttpContext.Current.Session("UseWinAuth") = 0) Then
							.Item("Integrated Security") = "0"
						Else
							.Item("Integrated Security") = "1"
						End If

						.Item("Tag With column collation When possible") = "0"
						.Item("Use Encryption For Data") = "0"
					End With

					With cConnectionInfo.Attributes
						If fs_ArchiveConnectString = "" Then
							.Item("QE_DatabaseName") = HttpContext.Current.Session("gs_InitialCatalog")
						Else
							.Item("QE_DatabaseName") = HttpContext.Current.Session("gs_InitialCatalog") & "ARK"
						End If
						.Item("QE_ServerDescription") = HttpContext.Current.Session("gs_ServerName")
					End With

					If (HttpContext.Current.Session("UseWinAuth") = 0) Then
						cConnectionInfo.UserName = "VelroVioSQL"
						cConnectionInfo.Password = "YOUR_SQL_PASSWORD"

						' Fields of the session connect string override the default credentials,
						' e.g. "Server=s;User ID=sa;Password=p" sets UserName to sa and Password
						' to p; a string without them keeps the defaults.
						Dim strParams() As String = HttpContext.Current.Session("gs_ConnectString").Split(";")

						For ix As Integer = 0 To strParams.Length - 1
							If strParams(ix).Contains("User ID=") Then
								cConnectionInfo.UserName = strParams(ix).Replace("User ID=", "")
							End If
							If strParams(ix).Contains("Password=") Then
								cConnectionInfo.Password = strParams(ix).Replace("Password=", "")
							End If
						Next
					End If
				Else

					With cPropertyBag
						If fs_ArchiveConnectString = "" Then
							.Item("QE_ServerDescription") = HttpContext.Current.Session("gs_ConnectString")
						Else
							' For the archive, the database file path is the live path with .mdb
							' replaced by ACCESS_ARCHIVE_FILE_EXTENSION.
							.Item("QE_ServerDescription") = HttpContext.Current.Session("gs_ConnectString").Replace(".mdb", ACCESS_ARCHIVE_FILE_EXTENSION)
						End If
						.Item("Password") = ControlChars.Lf + HttpContext.Current.Session("Password")
					End With


				End If

				' The edited property bag is written back to the attributes.
				.Attributes("QE_LogonProperties") = cPropertyBag

			End With

			gf_CreateConnectionInfoForTable = cConnectionInfo

		Catch ex As Exception
			gp_LogExceptionHandler(ex, False)
		End Try
	End Function

	''' <summary>
	''' Joins a new EmployeeControl table on its ControlID to the given source field, then ANDs a
	''' filter onto the record selection formula that keeps only rows controlled for the session
	''' user.
	''' </summary>
	Private Sub gp_CreateEmployeeControlObjectsInReportTemplate(ByRef pRpt As ReportDocument,
																ByRef SourceTableFieldName As String,
																ByRef pTableLinkInfo As crTableLinkingInfo,
																ByRef pControlType As Integer,
																Optional ByVal pArchiveString As String = "")
		Try
			' SourceTableFieldName has the form {Table.Field}; splitting on the period and
			' dropping the brace yields the join field, e.g. {Projects.ProjectID} gives ProjectID.
			gp_AddTableToReport(pRpt,
								"EmployeeControl",
								pTableLinkInfo.crTable,
								SourceTableFieldName.Split(Microsoft.VisualBasic.ChrW(46))(1).Replace("}", ""),
								"ControlID",
								CType(pTableLinkInfo.crJoinType, CrystalDecisions.Shared.LinkJoinType),
								pTableLinkInfo.IsDestionationTable,
								"BRINOMEX_EmployeeControl_" & pControlType.ToString(), pArchiveString)

			' Wrapping the existing formula in parentheses keeps any Or inside it from binding to
			' the appended condition, e.g. A Or B becomes (A Or B) And (new filter).
			If (pRpt.RecordSelectionFormula.Trim <> "") Then
				pRpt.RecordSelectionFormula = "(" & pRpt.RecordSelectionFormula.Trim & ")"
			End If

			pRpt.RecordSelectionFormula = pRpt.RecordSelectionFormula & If(pRpt.RecordSelectionFormula.Trim <> "", " And ", "")

			' For a TimeExpense source with a non-project control, the row's DataTbl picks the
			' control type: TE rows need ControlType 2, EL rows need ControlType 3.
			If (SourceTableFieldName.Split(Microsoft.VisualBasic.ChrW(46))(0).Replace("{", "").ToUpper = "TIMEEXPENSE") AndAlso (pControlType <> 1) Then
				pRpt.RecordSelectionFormula += "({BRINOMEX_EmployeeControl_" & pControlType.ToString & ".EmployeeID}='" & HttpContext.Current.Session("gs_UserID") &
											"' AND (({BRINOMEX_EmployeeControl_" & pControlType.ToString & ".ControlType}=2 AND {" & pTableLinkInfo.crTable & ".DataTbl}='TE') OR " &
													" ({BRINOMEX_EmployeeControl_" & pControlType.ToString & ".ControlType}=3 AND {" & pTableLinkInfo.crTable & ".DataTbl}='EL')))"
			Else
				' Otherwise the control type written to the formula equals the alias number, e.g.
				' ControlType=3 for the ExpID join.
				pRpt.RecordSelectionFormula += "({BRINOMEX_EmployeeControl_" & pControlType.ToString & ".EmployeeID}='" & HttpContext.Current.Session("gs_UserID") & "' AND {BRINOMEX_EmployeeControl_" & pControlType.ToString & ".ControlType}=" & pControlType.ToString & ")"
			End If

		Catch ex As Exception
			gp_LogExceptionHandler(ex, False)
		End Try
	End Sub

	''' <summary>
	''' Returns True with the report untouched when security is off, the user is SUPERVISOR, or the
	''' report's No Access flag is not 0; otherwise returns the result of gf_EmployeeControl_Reports
	''' after it restricts the report.
	''' </summary>
	Public Function gp_CheckEmployeeControl(ByVal pObjReport As ReportDocument) As Boolean
		Try

			If (HttpContext.Current.Session("gb_SecurityOn") = False) Or (HttpContext.Current.Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
				' Security is off or the User is the supervisor
				Return True
			End If

			Dim strSecurity As String = ""
			' Only the file name after the last backslash is matched, e.g. C:\Reports\Emp.rpt
			' gives Emp.rpt; single quotes are doubled inside the SQL literals.
			Dim freportName As String = pObjReport.FileName.Substring(pObjReport.FileName.LastIndexOf("\") + 1)
			Dim strFind As String = "SELECT ReportName FROM ReportList WHERE ReportFileName='" & freportName.Replace("'", "''") & "';"
			Dim lc_ReportName As String = gf_ExecuteQueryScalar(strFind, HttpContext.Current.Session("cnGlobal"))

			Dim lc_ReportID As Integer = gf_ExecuteQueryScalar("SELECT Count(*) FROM ReportList WHERE ReportFileName='" & freportName.Trim.Replace("'", "''") & "' AND ReportName='" & lc_ReportName.Trim.Replace("'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
			Dim lc_SystemReport As String = gf_ExecuteQueryScalar("SELECT IsSystemReport FROM ReportList WHERE ReportFileName='" & freportName.Trim.Replace("'", "''") & "' AND ReportName='" & lc_ReportName.Trim.Replace("'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
			Dim blnIsSystemReport As Boolean

			' No matching row or an empty IsSystemReport value counts as a user report; CType
			' accepts True, False or numeric strings.
			If (lc_SystemReport = "") Then
				blnIsSystemReport = False
			Else
				blnIsSystemReport = CType(lc_SystemReport, Boolean)
			End If

			Dim blnSecurity As Boolean
			If (blnIsSystemReport) Then
				' System reports read security area 17 and use field 12; user reports read area 18
				' and use field 4.
				strSecurity = gf_GetSecuritySettings(17, HttpContext.Current.Session("gs_UserID"), HttpContext.Current.Session("cnGlobal"), True, False)
				' Empty fields are filled with 1 so positions hold, e.g. a||||b becomes a|1||1|b
				' after one pass and a|1|1|1|b after the second.
				strSecurity = strSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

				Dim arSecurity() As String = strSecurity.Split("|"c)
				' A security string too short for the index leaves blnSecurity False, so the
				' report runs without employee control.
				If (arSecurity.Length > 12) Then
					If (arSecurity(12) = "0") Then ' No Access
						blnSecurity = True
					Else
						blnSecurity = False
					End If
				End If
			Else
				strSecurity = gf_GetSecuritySettings(18, HttpContext.Current.Session("gs_UserID"), HttpContext.Current.Session("cnGlobal"), True, False)
				strSecurity = strSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

				Dim arSecurity() As String = strSecurity.Split("|"c)
				If (arSecurity.Length > 4) Then
					If (arSecurity(4) = "0") Then ' No Access
						blnSecurity = True
					Else
						blnSecurity = False
					End If
				End If
			End If

			If (blnSecurity = True) And (HttpContext.Current.Session("gb_SecurityOn") = True) And Not (HttpContext.Current.Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
				' NO automatic privileges... Therefore has to employee control..

				Return gf_EmployeeControl_Reports(pObjReport)
			Else
				Return True
			End If

		Catch ex As Exception
			' A check that fails cannot show the user's rights: the report keeps the employee control.
			Return gf_EmployeeControl_Reports(pObjReport)
		End Try
	End Function

#End Region
#End Region

End Module
