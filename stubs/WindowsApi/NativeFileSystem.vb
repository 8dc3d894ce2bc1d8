' Stands in for the maker's Windows API wrapper around WNetAddConnection2 / WNetCancelConnection2
' (Prinovan.WindowsApi.NativeFileSystem). Windows would open an authenticated session to
' \\server\IPC$ that later LSA and NetAPI calls against that server ride on; here the credentials
' are kept per server and the LDAP lookups of NativeSecurity and NativeNetwork bind with them.
Imports System.DirectoryServices

Public Class NativeFileSystem
    ' Server name (the part between "\\" and the next "\") -> {username, password}
    Private Shared _Credentials As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub SetCredentialsForUncPath(ByVal UncPath As String, ByVal Username As String, ByVal Password As String)
        _Credentials(GetServerFromUncPath(UncPath)) = New String() {Username, Password}
    End Sub

    Public Shared Sub ForgetCredentialsForUncPath(ByVal UncPath As String)
        _Credentials.Remove(GetServerFromUncPath(UncPath))
    End Sub

    Private Shared Function GetServerFromUncPath(ByVal UncPath As String) As String
        Return UncPath.TrimStart("\"c).Split("\"c)(0)
    End Function

    ''' <summary>
    ''' Binds to a DN (or rootDSE) on the server with the credentials registered for it, or as the
    ''' current user when none are.
    ''' </summary>
    Friend Shared Function GetServerEntry(ByVal Server As String, ByVal Dn As String) As DirectoryEntry
        Dim Entry As New DirectoryEntry("LDAP://" & Server & "/" & Dn)
        Entry.AuthenticationType = AuthenticationTypes.Secure
        If _Credentials.ContainsKey(Server) Then
            Entry.Username = _Credentials(Server)(0)
            Entry.Password = _Credentials(Server)(1)
        End If
        Return Entry
    End Function

    ''' <summary>
    ''' Searches the subtree under Dn on the server and returns the first result's properties, or
    ''' Nothing when there is none.
    ''' </summary>
    Friend Shared Function FindFirst(ByVal Server As String, ByVal Dn As String, ByVal Filter As String, ByVal ParamArray Properties As String()) As ResultPropertyCollection
        Using Entry As DirectoryEntry = GetServerEntry(Server, Dn)
            Using Searcher As New DirectorySearcher(Entry)
                Searcher.Filter = Filter
                Searcher.PropertiesToLoad.AddRange(Properties)
                Using Results As SearchResultCollection = Searcher.FindAll
                    If Results.Count = 0 Then Return Nothing
                    Return Results(0).Properties
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads a single-valued attribute of the server's rootDSE.
    ''' </summary>
    Friend Shared Function GetRootDseValue(ByVal Server As String, ByVal Name As String) As String
        Using RootDse As DirectoryEntry = GetServerEntry(Server, "rootDSE")
            Return CStr(RootDse.Properties(Name).Value)
        End Using
    End Function
End Class
