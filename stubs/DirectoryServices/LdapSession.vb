' Stands in for the LDAP plumbing inside Windows' ADSI provider (path parsing, binding, the
' property cache's typing of values by the schema, paged searches). It speaks LDAP through
' Novell.Directory.Ldap (Debian's libmono-ldap4.0-cil).
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports Novell.Directory.Ldap

''' <summary>The parts of an ADSI path: LDAP://host/DN, LDAP://host/rootDSE or LDAP://host/.</summary>
Friend NotInheritable Class LdapPath
    Public Host As String
    Public Dn As String
    Public IsRootDse As Boolean

    Public Shared Function Parse(ByVal Path As String) As LdapPath
        If Path Is Nothing OrElse Not Path.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then Throw New COMException("Unknown error (0x80005000): unsupported path " & Path)
        Dim Rest As String = Path.Substring(7)
        Dim Result As New LdapPath
        Dim Slash As Integer = Rest.IndexOf("/"c)
        Dim HostPart As String = If(Slash < 0, Rest, Rest.Substring(0, Slash))
        If HostPart.Contains("=") Then
            ' Serverless path: the host is the domain named by the DN's DC= parts.
            Result.Dn = Rest
            Result.Host = String.Join(".", Rest.Split(","c).Where(Function(p) p.Trim.StartsWith("DC=", StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Trim.Substring(3)))
        Else
            Result.Host = HostPart
            Result.Dn = If(Slash < 0, String.Empty, Rest.Substring(Slash + 1))
        End If
        Result.Dn = Result.Dn.Replace("\/", "/")
        Result.IsRootDse = String.Equals(Result.Dn, "rootDSE", StringComparison.OrdinalIgnoreCase)
        If Result.IsRootDse Then Result.Dn = String.Empty
        Return Result
    End Function

    Public Shared Function Make(ByVal Host As String, ByVal Dn As String) As String
        Return "LDAP://" & Host & "/" & Dn.Replace("/", "\/")
    End Function
End Class

''' <summary>What is learnt once per server: naming contexts, attribute syntaxes, domain SIDs.</summary>
Friend NotInheritable Class LdapServerInfo
    Public DefaultNamingContext As String
    Public RootDomainNamingContext As String
    Public SchemaNamingContext As String
    ''' <summary>lDAPDisplayName -> attributeSyntax OID (2.5.5.x), empty until read with credentials.</summary>
    Public Syntaxes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public DomainSid As String
    Public RootDomainSid As String

    Public ReadOnly Property DnsName As String
        Get
            If String.IsNullOrEmpty(DefaultNamingContext) Then Return Nothing
            Return String.Join(".", DefaultNamingContext.Split(","c).Select(Function(p) p.Trim.Substring(p.Trim.IndexOf("="c) + 1)))
        End Get
    End Property
End Class

''' <summary>
''' A bound LDAP connection, shared by every entry with the same server and credentials (ADSI
''' likewise reuses one connection per server and credentials). Operations on one connection
''' are serialised.
''' </summary>
Friend NotInheritable Class LdapSession
    Private Const DefaultLdapPort As Integer = 389
    Private Const ConnectTimeoutMs As Integer = 5000
    Private Const OperationTimeoutMs As Integer = 60000
    Private Const PagedResultsOid As String = "1.2.840.113556.1.4.319"
    Private Const SdFlagsOid As String = "1.2.840.113556.1.4.801"

    Private Shared ReadOnly Sessions As New Dictionary(Of String, LdapSession)
    Private Shared ReadOnly ServerInfos As New Dictionary(Of String, LdapServerInfo)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _Conn As LdapConnection
    Public ReadOnly Host As String
    Public ReadOnly Info As LdapServerInfo

    Private Sub New(ByVal Host As String, ByVal Conn As LdapConnection, ByVal Info As LdapServerInfo)
        Me.Host = Host
        _Conn = Conn
        Me.Info = Info
    End Sub

    ''' <summary>Returns a bound session; throws on an unreachable server or refused credentials.</summary>
    Public Shared Function Open(ByVal Host As String, ByVal Username As String, ByVal Password As String) As LdapSession
        Dim Key As String = Host.ToLowerInvariant & vbNullChar & Username & vbNullChar & Password
        SyncLock Sessions
            Dim Existing As LdapSession = Nothing
            If Sessions.TryGetValue(Key, Existing) AndAlso Existing._Conn.Connected Then Return Existing

            Dim Conn As New LdapConnection
            ' host or host:port
            Dim HostName As String = Host
            Dim Port As Integer = DefaultLdapPort
            If Host.Contains(":") Then
                HostName = Host.Substring(0, Host.LastIndexOf(":"c))
                Port = Integer.Parse(Host.Substring(Host.LastIndexOf(":"c) + 1))
            End If
            Try
                Conn.Connect(ResolveReachableAddress(HostName, Port), Port)
            Catch ex As LdapException
                Throw New COMException("The server is not operational. (" & Host & ": " & ex.Message & ")", &H8007203A)
            End Try

            Dim Info As LdapServerInfo = Nothing
            If Not ServerInfos.TryGetValue(Host, Info) Then
                Info = New LdapServerInfo
                ' rootDSE can be read before binding.
                Dim RootDse As LdapEntry = ReadBase(Conn, String.Empty, {"defaultNamingContext", "rootDomainNamingContext", "schemaNamingContext"}, Nothing)
                Info.DefaultNamingContext = AttrString(RootDse, "defaultNamingContext")
                Info.RootDomainNamingContext = AttrString(RootDse, "rootDomainNamingContext")
                Info.SchemaNamingContext = AttrString(RootDse, "schemaNamingContext")
                ServerInfos(Host) = Info
            End If

            If Not String.IsNullOrEmpty(Username) Then
                Try
                    Try
                        Conn.Bind(LdapConnection.Ldap_V3, Username, Password)
                    Catch ex As LdapException When ex.ResultCode = LdapException.INVALID_CREDENTIALS AndAlso Username.Contains("\") AndAlso Info.DnsName IsNot Nothing
                        ' For a server that refuses DOMAIN\user in a simple bind: the same account as user@dnsdomain.
                        Conn.Bind(LdapConnection.Ldap_V3, Username.Substring(Username.IndexOf("\"c) + 1) & "@" & Info.DnsName, Password)
                    End Try
                Catch ex As LdapException
                    Conn.Disconnect()
                    If ex.ResultCode = LdapException.INVALID_CREDENTIALS Then Throw New COMException("The user name or password is incorrect. (" & ex.Message & ")", &H8007052E)
                    Throw New COMException("The server is not operational. (" & Host & ": " & ex.Message & ")", &H8007203A)
                End Try
            End If

            Dim Session As New LdapSession(Host, Conn, Info)
            If Not String.IsNullOrEmpty(Username) Then Session.LoadServerDetails()
            If Existing IsNot Nothing Then
                Try
                    Existing._Conn.Disconnect()
                Catch
                End Try
            End If
            Sessions(Key) = Session
            Return Session
        End SyncLock
    End Function

    ''' <summary>
    ''' Attribute syntaxes and domain SIDs need an authenticated reader; they are read once per
    ''' server. The domain SID is also handed to ActiveDirectorySecurity for SDDL aliases.
    ''' </summary>
    Private Sub LoadServerDetails()
        SyncLock Info
            If Info.Syntaxes.Count = 0 AndAlso Not String.IsNullOrEmpty(Info.SchemaNamingContext) Then
                Try
                    For Each Entry As LdapEntry In Search(Info.SchemaNamingContext, LdapConnection.SCOPE_ONE, "(objectClass=attributeSchema)", {"lDAPDisplayName", "attributeSyntax"}, 1000)
                        Dim Name As String = AttrString(Entry, "lDAPDisplayName")
                        Dim Syntax As String = AttrString(Entry, "attributeSyntax")
                        If Name IsNot Nothing AndAlso Syntax IsNot Nothing Then Info.Syntaxes(Name) = Syntax
                    Next
                Catch ex As LdapException
                End Try
            End If
            If Info.DomainSid Is Nothing AndAlso Not String.IsNullOrEmpty(Info.DefaultNamingContext) Then
                Info.DomainSid = ReadSid(Info.DefaultNamingContext)
                Info.RootDomainSid = If(String.Equals(Info.RootDomainNamingContext, Info.DefaultNamingContext, StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrEmpty(Info.RootDomainNamingContext), Info.DomainSid, ReadSid(Info.RootDomainNamingContext))
            End If
            If Info.DomainSid IsNot Nothing Then
                ActiveDirectorySecurity.LastDomainSid = Info.DomainSid
                ActiveDirectorySecurity.LastRootDomainSid = Info.RootDomainSid
            End If
        End SyncLock
    End Sub

    Private Function ReadSid(ByVal Dn As String) As String
        Try
            Dim Attr As LdapAttribute = ReadEntry(Dn, {"objectSid"}).getAttribute("objectSid")
            If Attr Is Nothing Then Return Nothing
            Return New Security.Principal.SecurityIdentifier(ToBytes(Attr.ByteValue), 0).Value
        Catch ex As LdapException
            Return Nothing
        End Try
    End Function

    ''' <summary>Connects with a timeout so that an unreachable server fails instead of hanging.</summary>
    Private Shared Function ResolveReachableAddress(ByVal Host As String, ByVal Port As Integer) As String
        Dim Addresses As IPAddress()
        Try
            Addresses = Dns.GetHostAddresses(Host)
        Catch ex As Exception
            Throw New COMException("The server is not operational. (" & Host & ": " & ex.Message & ")", &H8007203A)
        End Try
        For Each Address As IPAddress In Addresses.OrderBy(Function(a) If(a.AddressFamily = AddressFamily.InterNetwork, 0, 1))
            Using Client As New TcpClient(Address.AddressFamily)
                Try
                    Dim Pending As IAsyncResult = Client.BeginConnect(Address, Port, Nothing, Nothing)
                    If Pending.AsyncWaitHandle.WaitOne(ConnectTimeoutMs) AndAlso Client.Connected Then
                        Client.EndConnect(Pending)
                        Return Address.ToString
                    End If
                Catch ex As SocketException
                End Try
            End Using
        Next
        Throw New COMException("The server is not operational. (" & Host & ")", &H8007203A)
    End Function

    Private Shared Function NewConstraints(ByVal Controls As LdapControl()) As LdapSearchConstraints
        Dim Cons As New LdapSearchConstraints
        Cons.TimeLimit = OperationTimeoutMs
        Cons.MaxResults = 0
        Cons.BatchSize = 0
        ' Referrals are not followed, and the catch blocks that meet LdapReferralException skip
        ' them; .NET's DirectorySearcher chases external referrals by default, so objects that
        ' only another server holds are missing here.
        Cons.ReferralFollowing = False
        If Controls IsNot Nothing Then Cons.setControls(Controls)
        Return Cons
    End Function

    Private Shared Function ReadBase(ByVal Conn As LdapConnection, ByVal Dn As String, ByVal Attrs As String(), ByVal Controls As LdapControl()) As LdapEntry
        Dim Results As LdapSearchResults = Conn.Search(Dn, LdapConnection.SCOPE_BASE, "(objectClass=*)", Attrs, False, NewConstraints(Controls))
        Dim Found As LdapEntry = Nothing
        While Results.hasMore
            Try
                Dim Entry As LdapEntry = Results.next
                If Found Is Nothing Then Found = Entry
            Catch ex As LdapReferralException
            End Try
        End While
        If Found Is Nothing Then Throw New COMException("There is no such object on the server. (" & Dn & ")", &H80072030)
        Return Found
    End Function

    Public Function ReadEntry(ByVal Dn As String, ByVal Attrs As String(), Optional ByVal Controls As LdapControl() = Nothing) As LdapEntry
        SyncLock _Conn
            Try
                Return ReadBase(_Conn, Dn, Attrs, Controls)
            Catch ex As LdapException When ex.ResultCode = LdapException.NO_SUCH_OBJECT
                Throw New COMException("There is no such object on the server. (" & Dn & ")", &H80072030)
            End Try
        End SyncLock
    End Function

    ''' <summary>Reads the entry's security descriptor (owner, group and DACL only).</summary>
    Public Function ReadSecurityDescriptor(ByVal Dn As String) As Byte()
        ' LDAP_SERVER_SD_FLAGS control: SEQUENCE { INTEGER 7 } = OWNER | GROUP | DACL.
        Dim SdFlags As New LdapControl(SdFlagsOid, True, ToSBytes(Ber(&H30, Ber(&H2, BerInteger(7)))))
        Dim Attr As LdapAttribute = ReadEntry(Dn, {"nTSecurityDescriptor"}, {SdFlags}).getAttribute("nTSecurityDescriptor")
        If Attr Is Nothing Then Return Nothing
        Return ToBytes(Attr.ByteValue)
    End Function

    ''' <summary>Search; with PageSize above 0 the simple paged results control fetches every page.</summary>
    Public Function Search(ByVal BaseDn As String, ByVal Scope As Integer, ByVal Filter As String, ByVal Attrs As String(), ByVal PageSize As Integer) As List(Of LdapEntry)
        Dim Found As New List(Of LdapEntry)
        Dim Cookie As Byte() = New Byte() {}
        SyncLock _Conn
            Do
                Dim Controls As LdapControl() = Nothing
                If PageSize > 0 Then
                    ' pagedResultsControl value: SEQUENCE { INTEGER size, OCTET STRING cookie }
                    Dim Value As Byte() = Ber(&H30, Ber(&H2, BerInteger(PageSize)).Concat(Ber(&H4, Cookie)).ToArray)
                    Controls = {New LdapControl(PagedResultsOid, False, ToSBytes(Value))}
                End If
                Dim Results As LdapSearchResults
                Try
                    Results = _Conn.Search(BaseDn, Scope, Filter, Attrs, False, NewConstraints(Controls))
                Catch ex As LdapException When ex.ResultCode = LdapException.FILTER_ERROR
                    Throw New ArgumentException("The search filter is invalid: " & Filter, ex)
                End Try
                Try
                    While Results.hasMore
                        Try
                            Found.Add(Results.next)
                        Catch ex As LdapReferralException
                        End Try
                    End While
                Catch ex As LdapException When ex.ResultCode = LdapException.SIZE_LIMIT_EXCEEDED
                    ' Without paging, ADSI returns what the server sent before its limit.
                Catch ex As LdapException When ex.ResultCode = LdapException.NO_SUCH_OBJECT
                    Throw New COMException("There is no such object on the server. (" & BaseDn & ")", &H80072030)
                End Try
                Cookie = Nothing
                If PageSize > 0 AndAlso Results.ResponseControls IsNot Nothing Then
                    For Each Control As LdapControl In Results.ResponseControls
                        If Control.ID = PagedResultsOid Then Cookie = ReadPagedCookie(ToBytes(Control.getValue))
                    Next
                End If
            Loop While Cookie IsNot Nothing AndAlso Cookie.Length > 0
        End SyncLock
        Return Found
    End Function

    ''' <summary>Values of every attribute, typed as ADSI types them, keyed case-insensitively.</summary>
    Public Function ToProperties(ByVal Entry As LdapEntry) As Dictionary(Of String, Object())
        Dim Result As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
        For Each Attr As LdapAttribute In Entry.getAttributeSet
            Dim Syntax As String = Nothing
            ' Syntaxes stay empty until a bind with credentials has read the schema; without them
            ' every value falls through ConvertValue as a UTF-8 string, binary ones such as
            ' objectGUID and objectSid included, where ADSI gives Byte() for octet-string
            ' syntaxes.
            Info.Syntaxes.TryGetValue(Attr.Name.Split(";"c)(0), Syntax)
            Result(Attr.Name) = Attr.ByteValueArray.Select(Function(v) ConvertValue(ToBytes(v), Syntax)).ToArray
        Next
        Return Result
    End Function

    Private Shared Function ConvertValue(ByVal Raw As Byte(), ByVal Syntax As String) As Object
        Select Case Syntax
            Case "2.5.5.10", "2.5.5.15", "2.5.5.17"
                ' Octet string, security descriptor, SID
                Return Raw
        End Select
        Dim Str As String = Text.Encoding.UTF8.GetString(Raw)
        Select Case Syntax
            Case "2.5.5.9"
                Dim IntValue As Integer
                If Integer.TryParse(Str, NumberStyles.Integer, CultureInfo.InvariantCulture, IntValue) Then Return IntValue
                Return Long.Parse(Str, CultureInfo.InvariantCulture)
            Case "2.5.5.16"
                ' Large integers come back as Long both in DirectoryEntry.Properties and in search
                ' results; ADSI gives Long only in search results and an IADsLargeInteger COM
                ' object in DirectoryEntry.Properties.
                Return Long.Parse(Str, CultureInfo.InvariantCulture)
            Case "2.5.5.8"
                Return String.Equals(Str, "TRUE", StringComparison.OrdinalIgnoreCase)
            Case "2.5.5.11"
                Dim Time As Date
                If Date.TryParseExact(Str, {"yyyyMMddHHmmss.fZ", "yyyyMMddHHmmssZ", "yyyyMMddHHmmss.fffZ", "yyMMddHHmmssZ"}, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, Time) Then Return Time
        End Select
        Return Str
    End Function

    Private Shared Function AttrString(ByVal Entry As LdapEntry, ByVal Name As String) As String
        Dim Attr As LdapAttribute = Entry.getAttribute(Name)
        Return If(Attr Is Nothing, Nothing, Attr.StringValue)
    End Function

    ' --- BER helpers for the two controls ---

    Private Shared Function Ber(ByVal Tag As Byte, ByVal Content As Byte()) As Byte()
        Dim Result As New List(Of Byte) From {Tag}
        If Content.Length < &H80 Then
            Result.Add(CByte(Content.Length))
        Else
            Dim LengthBytes As New List(Of Byte)
            Dim N As Integer = Content.Length
            While N > 0
                LengthBytes.Insert(0, CByte(N And &HFF))
                N >>= 8
            End While
            Result.Add(CByte(&H80 Or LengthBytes.Count))
            Result.AddRange(LengthBytes)
        End If
        Result.AddRange(Content)
        Return Result.ToArray
    End Function

    Private Shared Function BerInteger(ByVal Value As Integer) As Byte()
        Dim Bytes As New List(Of Byte)
        Do
            Bytes.Insert(0, CByte(Value And &HFF))
            Value >>= 8
        Loop While Value > 0
        If (Bytes(0) And &H80) <> 0 Then Bytes.Insert(0, 0)
        Return Bytes.ToArray
    End Function

    ''' <summary>Reads the cookie from the paged results response: SEQUENCE { INTEGER, OCTET STRING }.</summary>
    Private Shared Function ReadPagedCookie(ByVal Value As Byte()) As Byte()
        If Value Is Nothing OrElse Value.Length = 0 Then Return Nothing
        Dim Pos As Integer = 0
        ReadTagLength(Value, Pos) ' SEQUENCE
        Dim SizeLength As Integer = ReadTagLength(Value, Pos) ' INTEGER, skipped
        Pos += SizeLength
        Dim CookieLength As Integer = ReadTagLength(Value, Pos)
        Dim Cookie(CookieLength - 1) As Byte
        Array.Copy(Value, Pos, Cookie, 0, CookieLength)
        Return Cookie
    End Function

    ''' <summary>Skips tag and length at Pos, returns the content length.</summary>
    Private Shared Function ReadTagLength(ByVal Data As Byte(), ByRef Pos As Integer) As Integer
        Pos += 1
        Dim Length As Integer = Data(Pos)
        Pos += 1
        If (Length And &H80) <> 0 Then
            Dim Count As Integer = Length And &H7F
            Length = 0
            For i As Integer = 1 To Count
                Length = (Length << 8) Or Data(Pos)
                Pos += 1
            Next
        End If
        Return Length
    End Function

    Friend Shared Function ToBytes(ByVal Value As SByte()) As Byte()
        If Value Is Nothing Then Return Nothing
        Dim Result(Value.Length - 1) As Byte
        Buffer.BlockCopy(Value, 0, Result, 0, Value.Length)
        Return Result
    End Function

    Private Shared Function ToSBytes(ByVal Value As Byte()) As SByte()
        Dim Result(Value.Length - 1) As SByte
        Buffer.BlockCopy(Value, 0, Result, 0, Value.Length)
        Return Result
    End Function
End Class
