' Holds one resolved security principal (its SID text, names, domains, object type, disabled state
' and group members) in a form both XmlSerializer and binary serialization can store. The
' read-only properties are computed on each read from the stored fields. The SecurityIdentifier is
' built from SidString on first use and cached. Copy returns a clone with its own member list.
Imports System.Xml.Serialization

<Serializable()> _
Public Class PrincipalDetails
    Public Property SidString As String = String.Empty
    Public Property PrincipalName As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property NetBiosDomain As String = String.Empty
    Public Property DnsDomain As String = String.Empty
    Public Property Type As DomainInfo.AdObjectType
    Public Property NameCannotBeResolved As Boolean
    Public Property DistinguishedName As String = String.Empty
    Public Property IsDisabled As Boolean
    Public Property GroupMembers As New List(Of GroupMember)
    ''' <summary>
    ''' Both attributes keep the cached SID out of saved data, so only SidString persists and the
    ''' object is rebuilt on first access after loading.
    ''' </summary>
    <XmlIgnore, NonSerialized> _
    Private _SidObject As System.Security.Principal.SecurityIdentifier = Nothing

    Public ReadOnly Property TypeDisplayName As String
        Get
            Return DomainInfo.GetFriendlyObjectTypeText(Type)
        End Get
    End Property
    Public ReadOnly Property DomainAndUsername As String
        Get
            ' A name that already holds a backslash is returned as is, so the domain is never
            ' prefixed twice; "jdoe" with NetBiosDomain "CORP" gives "CORP\jdoe".
            If String.IsNullOrEmpty(NetBiosDomain) OrElse PrincipalName.Contains("\") Then
                Return PrincipalName
            Else
                Return NetBiosDomain & "\" & PrincipalName
            End If
        End Get
    End Property
    Public ReadOnly Property DomainAndDisplayName As String
        Get
            If String.IsNullOrEmpty(NetBiosDomain) Then
                Return DisplayName
            Else
                Return NetBiosDomain & "\" & DisplayName
            End If
        End Get
    End Property
    Public ReadOnly Property SidObject As System.Security.Principal.SecurityIdentifier
        Get
            ' Built once and cached, so later changes to SidString are not seen here; a malformed
            ' SidString makes the constructor throw.
            If _SidObject Is Nothing Then
                _SidObject = New System.Security.Principal.SecurityIdentifier(SidString)
            End If

            Return _SidObject
        End Get
    End Property
    Public Function Copy() As PrincipalDetails
        ' MemberwiseClone copies every field shallowly, including the cached SID reference.
        ' Swapping in a new list means adding or removing members on the copy leaves the
        ' original's list alone, though both lists hold the same GroupMember objects.
        Dim t As PrincipalDetails = DirectCast(MemberwiseClone(), PrincipalDetails)
        Dim NewList As New List(Of GroupMember)
        NewList.AddRange(GroupMembers)
        t.GroupMembers = NewList

        Return t
    End Function
End Class
