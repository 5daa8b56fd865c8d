' Holds the chosen database type and an optional connection string, both set only by the
' constructors and kept in protected fields that derived classes can read.
Namespace BQTimeEntry

    Public Class BQConnection

        Protected _DatabaseType As DataBaseType = DataBaseType.MSAccess
        Protected _ConnectionString As String = String.Empty

#Region " Constructors / Destructors "

        ''' <summary>
        ''' The connection string stays empty with this constructor.
        ''' </summary>
        Public Sub New(ByVal DatabaseType As DataBaseType)

            _DatabaseType = DatabaseType

        End Sub

        Public Sub New(ByVal DatabaseType As DataBaseType, ByVal ConnectionString As String)

            _DatabaseType = DatabaseType
            _ConnectionString = ConnectionString

        End Sub
#End Region


    End Class

End Namespace
