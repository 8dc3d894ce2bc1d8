' Stands in for Windows' System.DirectoryServices.DirectorySearcher (ADSI's IDirectorySearch)
' and its results (SearchResultCollection, SearchResult, ResultPropertyCollection,
' ResultPropertyValueCollection): only the members the projects call, working over LDAP.
Imports System.Collections.Specialized
Imports Novell.Directory.Ldap

''' <summary>A subtree search below the search root.</summary>
Public Class DirectorySearcher
    Implements IDisposable

    Private ReadOnly _SearchRoot As DirectoryEntry

    Public Sub New(ByVal searchRoot As DirectoryEntry)
        _SearchRoot = searchRoot
    End Sub

    Public Property Filter As String = "(objectClass=*)"
    ''' <summary>Above 0, results are fetched page by page past the server's size limit.</summary>
    Public Property PageSize As Integer
    ''' <summary>Accepted; results are always read in full.</summary>
    Public Property CacheResults As Boolean = True
    ''' <summary>Empty means all attributes.</summary>
    Public ReadOnly Property PropertiesToLoad As New StringCollection

    Public Function FindAll() As SearchResultCollection
        ' A searcher built with no search root fails here with a NullReferenceException, whereas
        ' .NET's DirectorySearcher then searches the domain of the current logon.
        Dim Session As LdapSession = _SearchRoot.Bind()
        Dim Attrs As String() = If(PropertiesToLoad.Count = 0, {"*"}, PropertiesToLoad.Cast(Of String).ToArray)
        Dim Host As String = _SearchRoot.Host
        Dim LdapFilter As String = If(String.IsNullOrEmpty(Filter), "(objectClass=*)", Filter)
        Return New SearchResultCollection(Session.Search(_SearchRoot.Dn, LdapConnection.SCOPE_SUB, LdapFilter, Attrs, PageSize) _
            .Select(Function(e) New SearchResult(LdapPath.Make(Host, e.DN), _SearchRoot, Session.ToProperties(e))))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SearchResultCollection
    Inherits ReadOnlyCollectionBase
    Implements IDisposable

    Friend Sub New(ByVal Results As IEnumerable(Of SearchResult))
        InnerList.AddRange(Results.ToArray)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As SearchResult
        Get
            Return CType(InnerList(index), SearchResult)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        InnerList.Clear()
    End Sub
End Class

Public Class SearchResult
    Private ReadOnly _Path As String
    Private ReadOnly _SearchRoot As DirectoryEntry
    Private ReadOnly _Properties As ResultPropertyCollection

    Friend Sub New(ByVal Path As String, ByVal SearchRoot As DirectoryEntry, ByVal Values As Dictionary(Of String, Object()))
        _Path = Path
        _SearchRoot = SearchRoot
        _Properties = New ResultPropertyCollection(Values)
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property

    ''' <summary>The attributes that were asked for, names case-insensitive.</summary>
    Public ReadOnly Property Properties As ResultPropertyCollection
        Get
            Return _Properties
        End Get
    End Property

    ''' <summary>The found object as an entry bound with the search root's credentials.</summary>
    Public Function GetDirectoryEntry() As DirectoryEntry
        Return New DirectoryEntry(_Path, _SearchRoot, Nothing)
    End Function
End Class

Public Class ResultPropertyCollection
    Private ReadOnly _Values As Dictionary(Of String, Object())

    Friend Sub New(ByVal Values As Dictionary(Of String, Object()))
        _Values = Values
    End Sub

    Public Function Contains(ByVal propertyName As String) As Boolean
        Return _Values.ContainsKey(propertyName)
    End Function

    Public ReadOnly Property PropertyNames As ICollection
        Get
            ' Names keep the server's spelling here (objectClass, for instance) and no adspath
            ' entry is added; .NET's ResultPropertyCollection lowercases every name and always
            ' includes adspath.
            Return _Values.Keys
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As ResultPropertyValueCollection
        Get
            Dim Values As Object() = Nothing
            If Not _Values.TryGetValue(name, Values) Then Values = New Object() {}
            Return New ResultPropertyValueCollection(Values)
        End Get
    End Property
End Class

Public Class ResultPropertyValueCollection
    Inherits ReadOnlyCollectionBase

    Friend Sub New(ByVal Values As Object())
        InnerList.AddRange(Values)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return InnerList(index)
        End Get
    End Property
End Class
