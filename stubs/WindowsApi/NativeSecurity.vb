' Stands in for the maker's Windows API wrapper around LookupAccountSid (Prinovan.WindowsApi.NativeSecurity).
' The SID is looked up on the given domain controller over LDAP, with the credentials registered
' for its IPC$ share: domain accounts and built-in groups by objectSid in the domain partition,
' well-known principals in the configuration partition's CN=WellKnown Security Principals. The
' answers take LookupAccountSid's form (NetBIOS domain or authority name, account name, SID use).
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Text

Public Class NativeSecurity
    Public Class SecurityPrincipalInfo
        ''' <summary>
        ''' Mirrors SID_NAME_USE.
        ''' </summary>
        Public Enum SidType
            User = 1
            Group = 2
            Domain = 3
            [Alias] = 4
            WellKnownGroup = 5
            DeletedAccount = 6
            Invalid = 7
            Unknown = 8
            Computer = 9
            Label = 10
        End Enum

        Public Property Sid As SecurityIdentifier
        Public Property Domain As String
        Public Property Name As String
        Public Property Type As SidType
    End Class

    Private Const ERROR_NONE_MAPPED As Integer = 1332

    ''' <summary>
    ''' Translates a SID as LookupAccountSid does on SystemName. Without a server the lookup is
    ''' on this computer, which holds no accounts here, so nothing is mapped.
    ''' </summary>
    Public Shared Function TranslateSidToPrincipal(ByVal Sid As SecurityIdentifier, Optional ByVal SystemName As String = Nothing) As SecurityPrincipalInfo
        If String.IsNullOrEmpty(SystemName) Then Throw NoneMapped()

        Dim Info As New SecurityPrincipalInfo With {.Sid = Sid}
        Dim SidFilter As String = "(objectSid=" & GetLdapSid(Sid) & ")"

        If Sid.Value.StartsWith("S-1-5-32-") Then
            'Built-in groups are objects under CN=Builtin of the domain
            Dim Found = NativeFileSystem.FindFirst(SystemName, "CN=Builtin," & NativeFileSystem.GetRootDseValue(SystemName, "defaultNamingContext"), SidFilter, "sAMAccountName")
            If Found Is Nothing Then Throw NoneMapped()
            Info.Domain = "BUILTIN"
            Info.Name = CStr(Found("sAMAccountName")(0))
            Info.Type = SecurityPrincipalInfo.SidType.Alias
        ElseIf Sid.Value.StartsWith("S-1-5-21-") Then
            'Domain accounts; foreign security principals stand for accounts this domain does not hold
            Dim DomainNc As String = NativeFileSystem.GetRootDseValue(SystemName, "defaultNamingContext")
            Dim Found = NativeFileSystem.FindFirst(SystemName, DomainNc, "(&" & SidFilter & "(!(objectClass=foreignSecurityPrincipal)))", "sAMAccountName", "objectClass")
            If Found Is Nothing Then Throw NoneMapped()
            Dim ConfigNc As String = NativeFileSystem.GetRootDseValue(SystemName, "configurationNamingContext")
            Dim CrossRef = NativeFileSystem.FindFirst(SystemName, "CN=Partitions," & ConfigNc, "(&(objectClass=crossRef)(nCName=" & DomainNc & "))", "nETBIOSName")
            Info.Domain = CStr(CrossRef("nETBIOSName")(0))

            Dim Classes As New List(Of String)
            For Each ClassName As String In Found("objectClass")
                Classes.Add(ClassName.ToLowerInvariant)
            Next
            If Classes.Contains("domaindns") Then
                Info.Name = Info.Domain
                Info.Type = SecurityPrincipalInfo.SidType.Domain
            Else
                Info.Name = CStr(Found("sAMAccountName")(0))
                If Classes.Contains("computer") Then
                    Info.Type = SecurityPrincipalInfo.SidType.Computer
                ElseIf Classes.Contains("group") Then
                    Info.Type = SecurityPrincipalInfo.SidType.Group
                Else
                    Info.Type = SecurityPrincipalInfo.SidType.User
                End If
            End If
        Else
            'Well-known principals; Windows names those of the NT authority (S-1-5-x) under "NT AUTHORITY"
            Dim Found = NativeFileSystem.FindFirst(SystemName, "CN=WellKnown Security Principals," & NativeFileSystem.GetRootDseValue(SystemName, "configurationNamingContext"), SidFilter, "cn")
            If Found Is Nothing Then Throw NoneMapped()
            Info.Domain = If(Sid.Value.StartsWith("S-1-5-"), "NT AUTHORITY", String.Empty)
            Info.Name = CStr(Found("cn")(0))
            Info.Type = SecurityPrincipalInfo.SidType.WellKnownGroup
        End If

        Return Info
    End Function

    Private Shared Function NoneMapped() As Win32Exception
        Return New Win32Exception(ERROR_NONE_MAPPED, "No mapping between account names and security IDs was done")
    End Function

    ''' <summary>
    ''' The binary SID as an LDAP filter value, each byte escaped as \hh.
    ''' </summary>
    Private Shared Function GetLdapSid(ByVal Sid As SecurityIdentifier) As String
        Dim Bytes(Sid.BinaryLength - 1) As Byte
        Sid.GetBinaryForm(Bytes, 0)
        Dim Result As New StringBuilder
        For Each b As Byte In Bytes
            Result.Append("\" & b.ToString("x2"))
        Next
        Return Result.ToString
    End Function
End Class
