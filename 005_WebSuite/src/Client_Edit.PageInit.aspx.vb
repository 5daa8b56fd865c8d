' Page initialization sets the custom field count and builds a clsCustomFields object tied to five
' text boxes under the "Client" module.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Math

Imports BQ.TimeLock

Partial Public Class Client_Edit
    Inherits BasePage

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        gi_CustomCount = 5

        objCustomUIClient = New clsCustomFields
        With objCustomUIClient
            ' Five boxes, the same number assigned to gi_CustomCount above.
            .CustomTextBoxes = {Me.txtOther1, Me.txtOther2, Me.txtOther3, Me.txtOther4, Me.txtOther5}
        End With
        objCustomUIClient.CustomModuleID = "Client"
        ' Postback state is captured during Init, before the page's later events run.
        objCustomUIClient.IsPagePostBack = Page.IsPostBack

        InitializeComponent()
    End Sub

End Class
