' Gives the GlobalSettings page a constructor that sets bCancel's starting value.
Imports System.Data.SqlClient
Imports BQTimeLock2017Netx64.Utils
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64.Modules
Imports BQTimeLock2017Netx64.Socket
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports BQTimeLock2017Netx64.ClsUtil
Imports System.Globalization.CultureInfo

Partial Public Class GlobalSettings
    Inherits BasePage

    Public Sub New()
        ' Runs after BasePage's constructor, so this replaces any value set there; UseDefault is
        ' neither True nor False.
        bCancel = TriState.UseDefault
    End Sub

End Class
