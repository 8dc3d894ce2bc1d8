' Stands in for the maker's Windows API wrapper around DsGetDcName (Prinovan.WindowsApi.NativeNetwork).
' The domain named by its NetBIOS name is looked up, as the given server sees it, in the server's
' partitions container (crossRef nETBIOSName -> dnsRoot), and a controller is picked for it: the
' server itself when it holds that domain, else a controller listed under CN=Sites.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets

Public Class NativeNetwork
    Public Class DomainControllerInfo
        Public Property DomainName As String
        Public Property DomainControllerName As String
        Public Property DomainControllerAddress As String
        Public Property Flags As Integer
    End Class

    Private Const ERROR_NO_SUCH_DOMAIN As Integer = 1355

    Public Shared Function GetDomainControllerFromNetbiosDomainName(ByVal NetbiosDomainName As String, ByVal ServerName As String) As DomainControllerInfo
        Dim ConfigNc As String = NativeFileSystem.GetRootDseValue(ServerName, "configurationNamingContext")
        Dim CrossRef = NativeFileSystem.FindFirst(ServerName, "CN=Partitions," & ConfigNc, "(&(objectClass=crossRef)(nETBIOSName=" & NetbiosDomainName & "))", "dnsRoot", "nCName")
        If CrossRef Is Nothing OrElse Not CrossRef.Contains("dnsRoot") Then Throw New Win32Exception(ERROR_NO_SUCH_DOMAIN, "The specified domain either does not exist or could not be contacted: " & NetbiosDomainName)

        Dim Info As New DomainControllerInfo
        Info.DomainName = CStr(CrossRef("dnsRoot")(0))
        Dim DomainNc As String = CStr(CrossRef("nCName")(0))

        Dim DcHostName As String
        Dim DcAddress As String
        If String.Equals(NativeFileSystem.GetRootDseValue(ServerName, "defaultNamingContext"), DomainNc, StringComparison.OrdinalIgnoreCase) Then
            'The server is a controller of that domain, and is reachable by the name the caller gave
            DcHostName = NativeFileSystem.GetRootDseValue(ServerName, "dnsHostName")
            DcAddress = GetAddress(ServerName)
        Else
            'Another domain of the forest: a directory service agent holding its naming context
            Dim Dsa = NativeFileSystem.FindFirst(ServerName, "CN=Sites," & ConfigNc, "(&(objectClass=nTDSDSA)(hasMasterNCs=" & DomainNc & "))", "distinguishedName")
            If Dsa Is Nothing Then Throw New Win32Exception(ERROR_NO_SUCH_DOMAIN, "No domain controller was found for domain " & NetbiosDomainName)
            Dim ServerDn As String = CStr(Dsa("distinguishedName")(0))
            ServerDn = ServerDn.Substring(ServerDn.IndexOf(","c) + 1)
            Dim ServerObject = NativeFileSystem.FindFirst(ServerName, ServerDn, "(objectClass=server)", "dNSHostName")
            If ServerObject Is Nothing OrElse Not ServerObject.Contains("dNSHostName") Then Throw New Win32Exception(ERROR_NO_SUCH_DOMAIN, "No domain controller was found for domain " & NetbiosDomainName)
            DcHostName = CStr(ServerObject("dNSHostName")(0))
            DcAddress = GetAddress(DcHostName)
        End If

        Info.DomainControllerName = "\\" & DcHostName
        Info.DomainControllerAddress = "\\" & DcAddress
        Return Info
    End Function

    ''' <summary>
    ''' The IPv4 address of a host, as DsGetDcName reports it, or the name itself when it does not resolve.
    ''' </summary>
    Private Shared Function GetAddress(ByVal HostName As String) As String
        Try
            For Each Address As IPAddress In Dns.GetHostAddresses(HostName)
                If Address.AddressFamily = AddressFamily.InterNetwork Then Return Address.ToString
            Next
        Catch ex As SocketException
        End Try
        Return HostName
    End Function
End Class
