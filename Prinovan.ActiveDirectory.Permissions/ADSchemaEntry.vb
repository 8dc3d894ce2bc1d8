' Models one Active Directory schema or configuration item (an attribute, class, property set,
' extended right or validated write) as a GUID, a display name and a kind, and loads lists of them
' from a domain over LDAP. Each GetAll function first binds to rootDSE to read a naming context.
' It then searches either the schema or the CN=Extended-Rights container of the configuration
' partition, builds one entry per result, and skips any result without a GUID. Returned lists are
' sorted by display name through CompareTo, while Equals matches entries by GUID alone. The shared
' functions keep no state between calls, and each opens and disposes its own directory objects.
Imports System.DirectoryServices

Public Class ADSchemaEntry
    Implements IEquatable(Of ADSchemaEntry)
    Implements IComparable(Of ADSchemaEntry)

#Region "Enums"

    ''' <summary>
    ''' Attribute and Class come from schema objects; the other three kinds come from
    ''' controlAccessRight objects, told apart by their validAccesses value.
    ''' </summary>
    Public Enum SchemaEntryType
        Attribute
        [Class]
        ExtendedRight
        PropertySet
        ValidatedWrite
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Stays empty until a name is read; an empty value makes the getter fall back to GUID.
    ''' </summary>
    Private _DisplayName As String = String.Empty
    Public Property DisplayName() As String
        Get
            ' Falling back to GUID means an entry without lDAPDisplayName or displayName still has
            ' text to show, sort and print; for example, an unnamed extended right displays and
            ' sorts as its GUID string.
            If String.IsNullOrEmpty(_DisplayName) Then Return Me.GUID
            Return _DisplayName
        End Get
        Set(value As String)
            _DisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Text form of the GUID, and the only value Equals compares.
    ''' </summary>
    Private _GUID As String = String.Empty
    Public Property GUID() As String
        Get
            Return _GUID
        End Get
        Set(value As String)
            _GUID = value
        End Set
    End Property

    ''' <summary>
    ''' Set by whichever loader created the entry; it plays no part in equality or ordering.
    ''' </summary>
    Private _Type As SchemaEntryType
    Public Property Type() As SchemaEntryType
        Get
            Return _Type
        End Get
        Set(ByVal value As SchemaEntryType)
            _Type = value
        End Set
    End Property

#End Region

#Region "Public functions"

    ''' <summary>
    ''' Maps a controlAccessRight validAccesses mask to a kind: 8 gives ValidatedWrite and 48 gives
    ''' PropertySet. Every other value, including 256 but also 0 or 16, gives ExtendedRight.
    ''' Attribute and Class are never returned.
    ''' </summary>
    Public Shared Function GetSchemaEntryTypeFromValidAccesses(ByVal ValidAccesses As Integer) As SchemaEntryType
        Select Case ValidAccesses
            Case 8
                Return SchemaEntryType.ValidatedWrite
            Case 48
                Return SchemaEntryType.PropertySet
            Case Else
                Return SchemaEntryType.ExtendedRight
        End Select
    End Function

    ''' <summary>
    ''' Returns the attributes that belong to one property set. SchemaRoot must already point at the
    ''' schema container with its credentials set, because this function only searches under it and
    ''' neither binds nor disposes it.
    ''' </summary>
    Public Shared Function GetPropertySetMembers(SchemaRoot As DirectoryEntry, PropertySetGuid As String) As List(Of ADSchemaEntry)
        Log.WriteDebugEntry("Getting members of property set with GUID " & PropertySetGuid)
        Dim MemberAttributes As New List(Of ADSchemaEntry)
        Using Searcher As New DirectorySearcher(SchemaRoot)
            ' A non-zero page size makes the search paged, so more results than the server's
            ' per-query limit are still returned.
            Searcher.PageSize = 1000
            ' Matches attributes whose attributeSecurityGUID equals the given set's GUID, which is
            ' how the schema records that an attribute belongs to a property set.
            Searcher.Filter = "(&(objectClass=attributeSchema)(attributeSecurityGUID=" & DomainSearcher.GetGuidLdapQuery(PropertySetGuid) & "))"
            Searcher.PropertiesToLoad.AddRange({"lDAPDisplayName", "schemaIDGUID"})
            ' With client caching off, the results are read once, in the single forward pass
            ' below.
            Searcher.CacheResults = False
            ' SearchResultCollection holds unmanaged resources, so it is disposed as soon as the
            ' loop ends.
            Using Results As SearchResultCollection = Searcher.FindAll
                If Results IsNot Nothing Then
                    For Each result As SearchResult In Results
                        Dim SchemaEntry As New ADSchemaEntry
                        SchemaEntry.Type = SchemaEntryType.Attribute
                        If result.Properties.Contains("schemaIDGUID") Then
                            ' schemaIDGUID comes back as raw bytes; New Guid(Byte()) reads them in
                            ' stored order, and ToString gives the hyphenated 32-hex-digit form.
                            SchemaEntry.GUID = New Guid(DirectCast(result.Properties("schemaIDGUID")(0), Byte())).ToString
                        Else
                            Log.WriteDebugEntry("No schemaIDGUID attribute on attribute " & result.Path)
                            ' Skipped rather than added, since every entry with an empty GUID
                            ' would count as equal to every other.
                            Continue For
                        End If
                        If result.Properties.Contains("lDAPDisplayName") Then
                            ' Without lDAPDisplayName the name stays empty, and DisplayName then
                            ' returns the GUID.
                            SchemaEntry.DisplayName = CStr(result.Properties("lDAPDisplayName")(0))
                        End If
                        MemberAttributes.Add(SchemaEntry)
                    Next
                End If
            End Using
        End Using
        Return MemberAttributes
    End Function

    ''' <summary>
    ''' Lists every classSchema object in the domain's schema, sorted by display name. Username may
    ''' be empty, in which case both binds use the running process's credentials; Password is only
    ''' applied when Username is set.
    ''' </summary>
    Public Shared Function GetAllClasses(ByVal Domain As String, ByVal Username As String, ByVal Password As String) As List(Of ADSchemaEntry)
        Log.WriteDebugEntry("Getting all classes from schema")
        Dim AllClasses As New List(Of ADSchemaEntry)
        Dim SchemaNC As String = String.Empty

        'Get the schema naming context
        Try
            ' rootDSE is read first because the schema's distinguished name differs per forest and
            ' is published there as schemaNamingContext.
            Using RootDSE As New DirectoryEntry("LDAP://" & Domain & "/rootDSE")
                If Not String.IsNullOrEmpty(Username) Then
                    RootDSE.Username = Username
                    RootDSE.Password = Password
                End If
                ' Secure requests Windows negotiated authentication instead of a simple bind,
                ' whether the credentials are explicit or the process's own.
                RootDSE.AuthenticationType = AuthenticationTypes.Secure
                If RootDSE.Properties.Contains("schemaNamingContext") Then SchemaNC = CStr(RootDSE.Properties("schemaNamingContext").Value)
            End Using
        Catch ex As Exception
            ' Any bind or read failure is rethrown as an ApplicationException carrying the
            ' original message text.
            Throw New ApplicationException("Error getting schema naming context from rootDSE: " & ex.Message)
        End Try

        ' Reached when rootDSE was read but had no schemaNamingContext; the function stops here
        ' rather than build an LDAP path with nothing after the domain.
        If String.IsNullOrEmpty(SchemaNC) Then Throw New ApplicationException("Unable to get schema path from rootDSE")

        'Get all the classes 
        Using SchemaRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & Domain & "/" & SchemaNC)
            ' In a single-line If, every statement after the colon is conditional, so Password is
            ' set only together with Username.
            If Not String.IsNullOrEmpty(Username) Then SchemaRoot.Username = Username : SchemaRoot.Password = Password
            SchemaRoot.AuthenticationType = AuthenticationTypes.Secure
            Using Searcher As New DirectorySearcher(SchemaRoot)
                Searcher.PageSize = 1000
                Searcher.Filter = "(objectClass=classSchema)"
                Searcher.PropertiesToLoad.Add("lDAPDisplayName")
                Searcher.PropertiesToLoad.Add("schemaIDGUID")
                Using Results As SearchResultCollection = Searcher.FindAll
                    If Results IsNot Nothing Then
                        For Each result As SearchResult In Results
                            Dim SchemaEntry As New ADSchemaEntry
                            SchemaEntry.Type = SchemaEntryType.Class
                            If result.Properties.Contains("schemaIDGUID") Then
                                SchemaEntry.GUID = New Guid(DirectCast(result.Properties("schemaIDGUID")(0), Byte())).ToString
                            Else
                                Log.WriteDebugEntry("No schemaIDGUID attribute on class " & result.Path)
                                Continue For
                            End If
                            If result.Properties.Contains("lDAPDisplayName") Then
                                SchemaEntry.DisplayName = CStr(result.Properties("lDAPDisplayName")(0))
                            End If
                            AllClasses.Add(SchemaEntry)
                        Next
                    End If
                End Using
            End Using
            ' Sort calls CompareTo, a culture-sensitive comparison of DisplayName, so unnamed
            ' classes sort by their GUID text among the names.
            AllClasses.Sort()
        End Using
        Log.WriteDebugEntry(AllClasses.Count & " classes found")
        Return AllClasses
    End Function

    ''' <summary>
    ''' Returns all attributeSchema objects plus the property sets from CN=Extended-Rights, in one
    ''' list sorted by display name. Both naming contexts must be present in rootDSE, or an
    ''' ApplicationException is thrown before any search runs.
    ''' </summary>
    Public Shared Function GetAllProperties(ByVal Domain As String, ByVal Username As String, ByVal Password As String) As List(Of ADSchemaEntry)
        Log.WriteDebugEntry("Getting all attributes and property sets from schema")
        Dim AllProperties As New List(Of ADSchemaEntry)
        Dim SchemaNC, PropertySetRoot As String
        SchemaNC = String.Empty : PropertySetRoot = String.Empty
        Try
            Using rootDSE As New DirectoryEntry("LDAP://" & Domain & "/rootDSE")
                If Not String.IsNullOrEmpty(Username) Then
                    rootDSE.Username = Username
                    rootDSE.Password = Password
                End If
                rootDSE.AuthenticationType = AuthenticationTypes.Secure
                If rootDSE.Properties.Contains("schemaNamingContext") Then SchemaNC = CStr(rootDSE.Properties("schemaNamingContext").Value)
                ' Property sets, extended rights and validated writes are controlAccessRight
                ' objects kept in this container of the configuration partition, not in the
                ' schema.
                If rootDSE.Properties.Contains("configurationNamingContext") Then PropertySetRoot = "CN=Extended-Rights," & CStr(rootDSE.Properties("configurationNamingContext").Value)
            End Using
        Catch ex As Exception
            Throw New ApplicationException("Error getting schema naming context or configuration naming context from rootDSE: " & ex.Message)
        End Try

        If String.IsNullOrEmpty(SchemaNC) Then Throw New ApplicationException("Unable to get schema path from rootDSE")
        If String.IsNullOrEmpty(PropertySetRoot) Then Throw New ApplicationException("Unable to get configuration naming context from rootDSE")

        'Get the attributes
        Using SchemaRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & Domain & "/" & SchemaNC)
            If Not String.IsNullOrEmpty(Username) Then SchemaRoot.Username = Username : SchemaRoot.Password = Password
            SchemaRoot.AuthenticationType = AuthenticationTypes.Secure
            Using Searcher As New DirectorySearcher(SchemaRoot)
                Searcher.PageSize = 1000
                Searcher.Filter = "(objectClass=attributeSchema)"
                Searcher.PropertiesToLoad.Add("lDAPDisplayName")
                Searcher.PropertiesToLoad.Add("schemaIDGUID")
                Using Results As SearchResultCollection = Searcher.FindAll
                    If Results IsNot Nothing Then
                        For Each result As SearchResult In Results
                            Dim SchemaEntry As New ADSchemaEntry
                            SchemaEntry.Type = SchemaEntryType.Attribute
                            If result.Properties.Contains("schemaIDGUID") Then
                                SchemaEntry.GUID = New Guid(DirectCast(result.Properties("schemaIDGUID")(0), Byte())).ToString
                            Else
                                Log.WriteDebugEntry("No schemaIDGUID attribute on attribute " & result.Path)
                                Continue For
                            End If
                            If result.Properties.Contains("lDAPDisplayName") Then
                                SchemaEntry.DisplayName = CStr(result.Properties("lDAPDisplayName")(0))
                            End If
                            AllProperties.Add(SchemaEntry)
                        Next
                    End If
                End Using
            End Using
        End Using

        'Get the property sets
        Using PropertySetsRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & Domain & "/" & PropertySetRoot)
            If Not String.IsNullOrEmpty(Username) Then PropertySetsRoot.Username = Username : PropertySetsRoot.Password = Password
            PropertySetsRoot.AuthenticationType = AuthenticationTypes.Secure
            Using Searcher As New DirectorySearcher(PropertySetsRoot)
                '48 = ReadProperty | WriteProperty
                Searcher.PageSize = 1000
                Searcher.Filter = "(&(objectClass=controlAccessRight)(validAccesses=48))"
                Searcher.PropertiesToLoad.Add("displayName")
                Searcher.PropertiesToLoad.Add("rightsGuid")
                Using Results As SearchResultCollection = Searcher.FindAll
                    If Results IsNot Nothing Then
                        For Each result As SearchResult In Results
                            Dim SchemaEntry As New ADSchemaEntry
                            SchemaEntry.Type = SchemaEntryType.PropertySet
                            If result.Properties.Contains("rightsGuid") Then
                                ' rightsGuid is stored in the directory as a string, so it is kept
                                ' as returned rather than built from bytes.
                                SchemaEntry.GUID = CStr(result.Properties("rightsGuid")(0))
                            Else
                                Log.WriteDebugEntry("No rightsGuid attribute on property set " & result.Path)
                                Continue For
                            End If
                            If result.Properties.Contains("displayName") Then
                                ' The suffix sets property sets apart from attributes in the
                                ' shared list and also takes part in sorting, so a set named X
                                ' sorts just after an attribute named X.
                                SchemaEntry.DisplayName = CStr(result.Properties("displayName")(0)) & "  (property set)"
                            End If
                            AllProperties.Add(SchemaEntry)
                        Next
                    End If
                End Using
            End Using
        End Using
        ' A single sort after both searches interleaves attributes and property sets by name.
        AllProperties.Sort()
        Log.WriteDebugEntry(AllProperties.Count & " attributes and property sets found")
        Return AllProperties
    End Function

    ''' <summary>
    ''' Lists controlAccessRight objects whose validAccesses equals 256, sorted by display name.
    ''' Because the filter tests equality, a right whose mask combines 256 with other bits is not
    ''' matched.
    ''' </summary>
    Public Shared Function GetAllExtendedRights(ByVal Domain As String, ByVal Username As String, ByVal Password As String) As List(Of ADSchemaEntry)
        Log.WriteDebugEntry("Getting all extended rights from configuration partition")
        Dim ExtendedRightsRoot As String
        Dim AllExtendedRights As New List(Of ADSchemaEntry)
        ExtendedRightsRoot = String.Empty
        Try
            Using rootDSE As New DirectoryEntry("LDAP://" & Domain & "/rootDSE")
                If Not String.IsNullOrEmpty(Username) Then
                    rootDSE.Username = Username
                    rootDSE.Password = Password
                End If
                rootDSE.AuthenticationType = AuthenticationTypes.Secure
                ' Only the configuration partition is needed here; the schema is not searched.
                If rootDSE.Properties.Contains("configurationNamingContext") Then ExtendedRightsRoot = "CN=Extended-Rights," & CStr(rootDSE.Properties("configurationNamingContext").Value)
            End Using
        Catch ex As Exception
            Throw New ApplicationException("Error getting schema naming context or configuration naming context from rootDSE: " & ex.Message)
        End Try

        If String.IsNullOrEmpty(ExtendedRightsRoot) Then Throw New ApplicationException("Unable to get configuration naming context from rootDSE")

        'Get the extended rights 
        Using ExtendedRights As DirectoryEntry = New DirectoryEntry("LDAP://" & Domain & "/" & ExtendedRightsRoot)
            If Not String.IsNullOrEmpty(Username) Then ExtendedRights.Username = Username : ExtendedRights.Password = Password
            ExtendedRights.AuthenticationType = AuthenticationTypes.Secure
            Using Searcher As New DirectorySearcher(ExtendedRights)
                '256 - ControlAccess
                Searcher.PageSize = 1000
                Searcher.Filter = "(&(objectClass=controlAccessRight)(validAccesses=256))"
                Searcher.PropertiesToLoad.Add("displayName")
                Searcher.PropertiesToLoad.Add("rightsGuid")
                Using Results As SearchResultCollection = Searcher.FindAll
                    If Results IsNot Nothing Then
                        For Each result As SearchResult In Results
                            Dim SchemaEntry As New ADSchemaEntry
                            SchemaEntry.Type = SchemaEntryType.ExtendedRight
                            If result.Properties.Contains("rightsGuid") Then
                                SchemaEntry.GUID = CStr(result.Properties("rightsGuid")(0))
                            Else
                                Log.WriteDebugEntry("No rightsGuid attribute on extended right " & result.Path)
                                Continue For
                            End If
                            If result.Properties.Contains("displayName") Then
                                SchemaEntry.DisplayName = CStr(result.Properties("displayName")(0))
                            End If
                            AllExtendedRights.Add(SchemaEntry)
                        Next
                    End If
                End Using
            End Using
        End Using
        AllExtendedRights.Sort()
        Log.WriteDebugEntry(AllExtendedRights.Count & " extended rights found")
        Return AllExtendedRights
    End Function

    ''' <summary>
    ''' Follows the same steps as GetAllExtendedRights but keeps only rights whose validAccesses
    ''' equals 8, each typed as ValidatedWrite.
    ''' </summary>
    Public Shared Function GetAllValidatedWrites(ByVal Domain As String, ByVal Username As String, ByVal Password As String) As List(Of ADSchemaEntry)
        Log.WriteDebugEntry("Getting all valided writes from configuration partition")
        Dim ValidatedWriteRoot As String
        Dim AllValidatedWrites As New List(Of ADSchemaEntry)
        ValidatedWriteRoot = String.Empty
        Try
            Using rootDSE As New DirectoryEntry("LDAP://" & Domain & "/rootDSE")
                If Not String.IsNullOrEmpty(Username) Then
                    rootDSE.Username = Username
                    rootDSE.Password = Password
                End If
                rootDSE.AuthenticationType = AuthenticationTypes.Secure
                If rootDSE.Properties.Contains("configurationNamingContext") Then ValidatedWriteRoot = "CN=Extended-Rights," & CStr(rootDSE.Properties("configurationNamingContext").Value)
            End Using
        Catch ex As Exception
            Throw New ApplicationException("Error getting schema naming context or configuration naming context from rootDSE: " & ex.Message)
        End Try

        If String.IsNullOrEmpty(ValidatedWriteRoot) Then Throw New ApplicationException("Unable to get configuration naming context from rootDSE")

        'Get the validated writes 
        Using ValidatedWrites As DirectoryEntry = New DirectoryEntry("LDAP://" & Domain & "/" & ValidatedWriteRoot)
            If Not String.IsNullOrEmpty(Username) Then ValidatedWrites.Username = Username : ValidatedWrites.Password = Password
            ValidatedWrites.AuthenticationType = AuthenticationTypes.Secure
            Using Searcher As New DirectorySearcher(ValidatedWrites)
                '8 - ValidatedWrite
                Searcher.PageSize = 1000
                Searcher.Filter = "(&(objectClass=controlAccessRight)(validAccesses=8))"
                Searcher.PropertiesToLoad.Add("displayName")
                Searcher.PropertiesToLoad.Add("rightsGuid")
                Using Results As SearchResultCollection = Searcher.FindAll
                    If Results IsNot Nothing Then
                        For Each result As SearchResult In Results
                            Dim SchemaEntry As New ADSchemaEntry
                            SchemaEntry.Type = SchemaEntryType.ValidatedWrite
                            If result.Properties.Contains("rightsGuid") Then
                                SchemaEntry.GUID = CStr(result.Properties("rightsGuid")(0))
                            Else
                                Log.WriteDebugEntry("No rightsGuid attribute on validated write " & result.Path)
                                Continue For
                            End If
                            If result.Properties.Contains("displayName") Then
                                SchemaEntry.DisplayName = CStr(result.Properties("displayName")(0))
                            End If
                            AllValidatedWrites.Add(SchemaEntry)
                        Next
                    End If
                End Using
            End Using
        End Using
        AllValidatedWrites.Sort()
        Log.WriteDebugEntry(AllValidatedWrites.Count & " validated writes found")
        Return AllValidatedWrites
    End Function

    ''' <summary>
    ''' Returns DisplayName, so string conversion gives the name or, for an unnamed entry, the GUID.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.DisplayName
    End Function

    ''' <summary>
    ''' MemberwiseClone copies the three fields; as they are strings and an enum, setting a property
    ''' on the copy leaves the original unchanged.
    ''' </summary>
    Public Function Copy() As ADSchemaEntry
        Return DirectCast(MemberwiseClone, ADSchemaEntry)
    End Function

#End Region

#Region "IEquatable"

    ''' <summary>
    ''' Two entries are equal when their GUID strings match, whatever their Type or DisplayName, and
    ''' Nothing never equals an entry. List.Contains and IndexOf rely on this when searching these
    ''' lists.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ADSchemaEntry) As Boolean Implements IEquatable(Of ADSchemaEntry).Equals
        If other Is Nothing Then Return False
        Return (Me.GUID = other.GUID)
    End Function

#End Region

#Region "IComparable"

    ''' <summary>
    ''' Orders by DisplayName, not GUID, so two entries can compare as 0 while Equals returns False.
    ''' A Nothing argument returns 1, which places Nothing first.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal other As ADSchemaEntry) As Integer Implements IComparable(Of ADSchemaEntry).CompareTo
        If other Is Nothing Then Return 1
        Return String.Compare(Me.DisplayName, other.DisplayName)
    End Function

#End Region

End Class
