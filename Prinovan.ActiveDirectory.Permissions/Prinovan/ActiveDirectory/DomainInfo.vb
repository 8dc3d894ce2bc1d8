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
        ''' The domain's DNS name.
        ''' </summary>
        Public Property Name As String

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

        ''' <summary>
        ''' The DNS domain this computer is a member of, or else the logged-on user's domain.
        ''' Throws when neither is known.
        ''' </summary>
        Public Shared Function GetLocalDomainName() As String
            Dim DomainName As String = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
            If String.IsNullOrEmpty(DomainName) Then DomainName = Environment.GetEnvironmentVariable("USERDNSDOMAIN")
            If String.IsNullOrEmpty(DomainName) Then Throw New ApplicationException("This computer is not a member of a domain")
            Return DomainName
        End Function

        ''' <summary>
        ''' The local domain followed by the other domains of its forest, which the forest's
        ''' partitions container lists. If the directory cannot be read, only the local domain
        ''' is returned.
        ''' </summary>
        Public Shared Function GetAllAvailableDomains() As List(Of DomainInfo)
            Dim LocalDomain As String = GetLocalDomainName()
            Dim Domains As New List(Of DomainInfo) From {New DomainInfo With {.Name = LocalDomain}}
            Try
                Dim Server As String = GetSingleDomainController(LocalDomain, Nothing, Nothing)
                Dim ConfigDn As String
                Using RootDse As New DirectoryEntry("LDAP://" & Server & "/rootDSE")
                    RootDse.AuthenticationType = AuthenticationTypes.Secure
                    ConfigDn = CStr(RootDse.Properties("configurationNamingContext").Value)
                End Using
                Using Partitions As New DirectoryEntry("LDAP://" & Server & "/CN=Partitions," & ConfigDn)
                    Partitions.AuthenticationType = AuthenticationTypes.Secure
                    Using Searcher As New DirectorySearcher(Partitions)
                        ' Only the cross-references of domains carry a NetBIOS name.
                        Searcher.Filter = "(&(objectClass=crossRef)(nETBIOSName=*))"
                        Searcher.PropertiesToLoad.Add("dnsRoot")
                        Using Results As SearchResultCollection = Searcher.FindAll
                            For Each Result As SearchResult In Results
                                Dim DnsRoot As String = CStr(Result.Properties("dnsRoot")(0))
                                If Not Domains.Exists(Function(d) String.Equals(d.Name, DnsRoot, StringComparison.OrdinalIgnoreCase)) Then Domains.Add(New DomainInfo With {.Name = DnsRoot})
                            Next
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Permissions.Log.WriteDebugEntry("Error listing the domains of the forest of " & LocalDomain & ": " & ex.Message)
            End Try
            Return Domains
        End Function
    End Class
End Namespace
