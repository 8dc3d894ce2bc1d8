Imports System.DirectoryServices
Imports System.Text.RegularExpressions

Namespace Global.Prinovan.ActiveDirectory
    ''' <summary>
    ''' Describes an Active Directory domain and names the kinds of object and account that
    ''' reports show.
    ''' </summary>
    Public Class DomainInfo
        ''' <summary>
        ''' Result and filter files store these by name, so the names must not change. Unknown is
        ''' 0, the value of a type that is not known yet.
        ''' </summary>
        Public Enum AdObjectType
            Unknown
            Leaf
            User
            WindowsGroup
            Computer
            Contact
            Container
            OrganizationalUnit
            Domain
            GroupPolicyContainer
            ManagedServiceAccount
            GroupManagedServiceAccount
            ForeignSecurityPrincipal
            WellKnownSecurityPrincipal
            UsersGroup
            DomainUsersGroup
            Service
            ComputerGroup
            DomainComputers
            Unspecified
            Other
        End Enum

        ''' <summary>
        ''' The text shown for a type, e.g. OrganizationalUnit gives "Organizational unit".
        ''' </summary>
        Public Shared Function GetFriendlyObjectTypeText(ByVal ObjectType As AdObjectType) As String
            Select Case ObjectType
                Case AdObjectType.WindowsGroup
                    Return "Group"
                Case AdObjectType.GroupPolicyContainer
                    Return "Group Policy object"
                Case AdObjectType.WellKnownSecurityPrincipal
                    Return "Well-known security principal"
            End Select
            Dim Words As String = Regex.Replace(ObjectType.ToString(), "(?<=[a-z])([A-Z])", " $1")
            Return Words.Substring(0, 1) & Words.Substring(1).ToLowerInvariant()
        End Function

        ''' <summary>
        ''' Finds a domain controller of the DNS domain and returns its host name. The domain's
        ''' name resolves to its controllers, and the one that answers names itself in its
        ''' rootDSE. Throws when none answers.
        ''' </summary>
        Public Shared Function GetSingleDomainController(ByVal Domain As String, ByVal Username As String, ByVal Password As String) As String
            Using RootDse As New DirectoryEntry("LDAP://" & Domain.TrimEnd("."c) & "/rootDSE")
                RootDse.AuthenticationType = AuthenticationTypes.Secure
                If Not String.IsNullOrEmpty(Username) Then
                    RootDse.Username = Username
                    RootDse.Password = Password
                End If
                Dim HostName As String = CStr(RootDse.Properties("dnsHostName").Value)
                If String.IsNullOrEmpty(HostName) Then
                    Throw New ApplicationException("No domain controller of " & Domain & " gave its host name")
                End If
                Return HostName
            End Using
        End Function
    End Class
End Namespace
