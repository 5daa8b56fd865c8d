' Loads the user's permission flags for function 15 into session variables. It stops the response
' when read access is denied and disables saving when update access is denied. fp_GetSecurity must
' run before fp_ImplementSecurity, which only reads the session flag that it sets.
Option Strict Off
Imports System.Data.OleDb

Partial Public Class UserPreference
	Inherits System.Web.UI.Page

	Private Sub fp_GetSecurity(ByVal UID As String)

		' objective:  check each function to determine permission setting.  save result in session variables
		'			  the same value also reference somewhere else.

		Dim endLoop As Short
		Dim mySecurity As Byte()

		ReDim mySecurity(3)

		'by default
		Session.Item("AllowRead_UPref") = True
		Session.Item("AllowUpdate_UPref") = True

		Dim intI As Short
		Dim intJ As Short
		Dim strSecurity As String

		For intI = 0 To mySecurity.Length - 1
			mySecurity(intI) = "1"
		Next

		If Session.Item("gb_SecurityOn") = True Then
			strSecurity = mdlGProc.gf_GetSecuritySettings(15, UID, Session.Item("cnGlobal"), True, False)

			' Each pass turns an empty slot into 1. The pass is repeated because adjacent empty
			' slots overlap, so a single pass misses every second one.
			strSecurity = strSecurity.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
			If Left(strSecurity, 1) = "|" Then
				' Drops the first and last characters, for example "|1|0|" becomes "1|0".
				strSecurity = Mid$(strSecurity, 2, strSecurity.Length - 2)
			End If

			endLoop = Len(Trim(strSecurity)) - 1
			intJ = 0
			' Flags sit at every other character, so "1|0" gives read 1 and update 0. Slots past
			' index 3 throw, the Catch ignores the error, and those slots are dropped.
			For intI = 0 To endLoop Step 2

				Try
					mySecurity(intJ) = "1"
				Catch
				End Try

				Try
					mySecurity(intJ) = strSecurity.Substring(intI, 1)
				Catch
				End Try

				intJ = intJ + 1
			Next

			If mySecurity(0) = 0 Then
				Session.Item("AllowRead_UPref") = False
			End If

			If Session.Item("AllowRead_UPref") = False Then
				Me.MaintainScrollPositionOnPostBack = False
				Response.Write(mdlGProc.gs_SecurityPermissionMessageRoot)
				Response.End()
			End If

			If mySecurity(1) = 0 Then
				Session.Item("AllowUpdate_UPref") = False
			End If

		End If

	End Sub
	Private Sub fp_ImplementSecurity()


		lnkSave.Enabled = Session.Item("AllowUpdate_UPref")


	End Sub


End Class
