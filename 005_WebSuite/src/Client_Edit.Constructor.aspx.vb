' Gives the page class a private DataTable field and an empty constructor.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Data.OleDb

Partial Public Class Client_Edit
    Inherits BasePage

    ''' <summary>
    ''' Each page instance starts with its own empty table.
    ''' </summary>
    Dim dt As New DataTable

    Public Sub New()
    End Sub

End Class
