''' <summary>
''' Holds one recorded problem (its severity, a message, the LDAP path it concerns and when it
''' happened) and orders such records by time.
''' </summary>
Public Class ErrorDetails
    Implements IComparable(Of ErrorDetails)

#Region "Enums"

    ''' <summary>
    ''' Values rise with severity, so the numbers can be compared directly: Warning 1 &lt; Error 2
    ''' &lt; FatalError 3.
    ''' </summary>
    Public Enum ErrorType
        Warning = 1
        [Error] = 2
        FatalError = 3
    End Enum

#End Region

#Region "Public properties"

    Private _Details As String
    Public Property Details() As String
        Get
            Return _Details
        End Get
        Set(ByVal value As String)
            _Details = value
        End Set
    End Property

    Private _Type As ErrorType
    Public Property Type() As ErrorType
        Get
            Return _Type
        End Get
        Set(ByVal value As ErrorType)
            _Type = value
        End Set
    End Property

    Private _LdapPath As String
    Public Property LdapPath() As String
        Get
            Return _LdapPath
        End Get
        Set(ByVal value As String)
            _LdapPath = value
        End Set
    End Property

    Private _Time As DateTime
    Public Property Time() As DateTime
        Get
            Return _Time
        End Get
        Set(ByVal value As DateTime)
            _Time = value
        End Set
    End Property

#End Region

#Region "Public functions"

    ''' <summary>
    ''' Leaves all four properties unset, for callers that fill them in one by one.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal ErrType As ErrorType, ByVal ErrDetails As String, ByVal ErrLdapPath As String, ByVal TimeOfError As DateTime)
        Me.Details = ErrDetails
        Me.Type = ErrType
        Me.LdapPath = ErrLdapPath
        Me.Time = TimeOfError
    End Sub

    ''' <summary>
    ''' Orders chronologically by Time, so sorting puts the earliest first. other must not be
    ''' Nothing, because its Time is read directly.
    ''' </summary>
    Public Function CompareTo(ByVal other As ErrorDetails) As Integer Implements IComparable(Of ErrorDetails).CompareTo
        Return Date.Compare(Me.Time, other.Time)
    End Function

#End Region

End Class
