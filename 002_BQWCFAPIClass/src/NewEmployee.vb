Imports System.Data.SqlClient
''' <summary>
''' Plain data holder for a new employee's fields, with no database code of its own; every string
''' starts as an empty string and both integers start at 0, so an unset property reads as empty or
''' zero rather than Nothing.
''' </summary>
Public Class NewEmployee
    Private _adid As String = String.Empty
    ''' <summary>
    ''' Kept as a plain string; no format is checked when it is set.
    ''' </summary>
    Public Property adID() As String
        Get
            Return _adid
        End Get
        Set(value As String)
            Me._adid = value
        End Set
    End Property
    Private _fName As String = String.Empty
    Public Property fName() As String
        Get
            Return _fName
        End Get
        Set(value As String)
            Me._fName = value
        End Set
    End Property
    Private _lName As String = String.Empty
    Public Property lName() As String
        Get
            Return _lName
        End Get
        Set(value As String)
            Me._lName = value
        End Set
    End Property
    Private _email As String = String.Empty
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(value As String)
            Me._email = value
        End Set
    End Property
    Private _companyName As String = String.Empty
    Public Property CompanyName() As String
        Get
            Return _companyName
        End Get
        Set(value As String)
            Me._companyName = value
        End Set
    End Property
    Private _userType As Integer = 0
    Public Property UserType() As Integer
        Get
            Return _userType
        End Get
        Set(value As Integer)
            Me._userType = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer, not a Boolean, so callers pass a number; it defaults to 0 like
    ''' UserType.
    ''' </summary>
    Private _isVendor As Integer = 0
    Public Property IsVendor() As Integer
        Get
            Return _isVendor
        End Get
        Set(value As Integer)
            Me._isVendor = value
        End Set
    End Property
End Class
