Imports System.IO

Namespace download
Public Class frmFolderLists
    Inherits System.Web.UI.Page

    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents filegrid As Global.System.Web.UI.WebControls.DataList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim myFileInfo As New ArrayList
        Dim i As FileInfo
        Dim Path As String = Server.MapPath(".")
        Dim diArray As String() = Directory.GetFiles(Path, "*.*")

        For intI As Integer = 0 To diArray.Length - 1
            i = New FileInfo(diArray(intI))
            myFileInfo.Add(i)
        Next

        filegrid.DataSource = myFileInfo
        filegrid.DataBind()
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()

    End Sub

End Class
End Namespace
