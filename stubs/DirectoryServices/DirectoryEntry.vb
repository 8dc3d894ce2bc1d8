' Stands in for Windows' System.DirectoryServices.DirectoryEntry (ADSI's IADs object) with its
' Children (DirectoryEntries) and property cache (PropertyCollection, PropertyValueCollection):
' only the members the projects call, working over LDAP.
Imports Novell.Directory.Ldap

Public Class DirectoryEntry
    Implements IDisposable

    Private ReadOnly _Path As String
    Private _Entry As LdapEntry
    Private _Session As LdapSession
    Private _Properties As PropertyCollection

    Public Sub New(ByVal path As String)
        _Path = path
    End Sub

    ''' <summary>An entry reached from another one: same credentials, attributes already read.</summary>
    Friend Sub New(ByVal Path As String, ByVal From As DirectoryEntry, ByVal Entry As LdapEntry)
        _Path = Path
        Username = From.Username
        Password = From.Password
        AuthenticationType = From.AuthenticationType
        _Entry = Entry
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property

    ''' <summary>Empty means the current logon, which here is an anonymous bind.</summary>
    Public Property Username As String
    Public Property Password As String
    Public Property AuthenticationType As AuthenticationTypes = AuthenticationTypes.Secure

    Friend ReadOnly Property Dn As String
        Get
            Return LdapPath.Parse(_Path).Dn
        End Get
    End Property

    Friend ReadOnly Property Host As String
        Get
            Return LdapPath.Parse(_Path).Host
        End Get
    End Property

    Friend Function Bind() As LdapSession
        If _Session Is Nothing Then _Session = LdapSession.Open(Host, Username, Password)
        Return _Session
    End Function

    ''' <summary>Binds and reads the entry on first access; throws when that fails.</summary>
    Public ReadOnly Property Properties As PropertyCollection
        Get
            If _Properties Is Nothing Then
                Dim Session As LdapSession = Bind()
                If _Entry Is Nothing Then _Entry = Session.ReadEntry(Dn, {"*"})
                _Properties = New PropertyCollection(Session.ToProperties(_Entry))
            End If
            Return _Properties
        End Get
    End Property

    ''' <summary>The most specific class (last objectClass value); Nothing when unreadable.</summary>
    Public ReadOnly Property SchemaClassName As String
        Get
            Try
                Dim Classes As PropertyValueCollection = Properties("objectClass")
                If Classes.Count = 0 Then Return Nothing
                Return CStr(Classes(Classes.Count - 1))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>Owner, group and DACL of the entry; Nothing when the server gives none.</summary>
    Public ReadOnly Property ObjectSecurity As ActiveDirectorySecurity
        Get
            Dim Descriptor As Byte() = Bind().ReadSecurityDescriptor(Dn)
            If Descriptor Is Nothing Then Return Nothing
            Return New ActiveDirectorySecurity(Descriptor)
        End Get
    End Property

    Public ReadOnly Property Children As DirectoryEntries
        Get
            Return New DirectoryEntries(Me)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is shared with other entries of the same server and credentials.
        _Session = Nothing
        _Entry = Nothing
        _Properties = Nothing
    End Sub
End Class

''' <summary>The one-level children of an entry, each with the parent's credentials.</summary>
Public Class DirectoryEntries
    Implements IEnumerable

    Private ReadOnly _Parent As DirectoryEntry

    Friend Sub New(ByVal Parent As DirectoryEntry)
        _Parent = Parent
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim Host As String = _Parent.Host
        Return _Parent.Bind().Search(_Parent.Dn, LdapConnection.SCOPE_ONE, "(objectClass=*)", {"*"}, 1000) _
            .Select(Function(e) New DirectoryEntry(LdapPath.Make(Host, e.DN), _Parent, e)).GetEnumerator
    End Function
End Class

''' <summary>The property cache of an entry; names are case-insensitive.</summary>
Public Class PropertyCollection
    Private ReadOnly _Values As Dictionary(Of String, Object())

    Friend Sub New(ByVal Values As Dictionary(Of String, Object()))
        _Values = Values
    End Sub

    Public Function Contains(ByVal propertyName As String) As Boolean
        Return _Values.ContainsKey(propertyName)
    End Function

    ''' <summary>An absent property gives an empty collection, as in ADSI.</summary>
    Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
        Get
            Dim Values As Object() = Nothing
            If Not _Values.TryGetValue(propertyName, Values) Then Values = New Object() {}
            Return New PropertyValueCollection(Values)
        End Get
    End Property
End Class

Public Class PropertyValueCollection
    Inherits ReadOnlyCollectionBase

    Friend Sub New(ByVal Values As Object())
        InnerList.AddRange(Values)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return InnerList(index)
        End Get
    End Property

    ''' <summary>Nothing, the single value, or an Object() of all values.</summary>
    Public ReadOnly Property Value As Object
        Get
            If Count = 0 Then Return Nothing
            If Count = 1 Then Return InnerList(0)
            Return InnerList.ToArray
        End Get
    End Property
End Class
