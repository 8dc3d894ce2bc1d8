' Walks an Active Directory subtree and builds a filtered permissions report as a tree of
' ADObjectResult objects. RunReport picks the server, the root path and the schema containers,
' scans the filter for features that decide how much data must be gathered, and then starts
' RecursiveGetADObjects at the root. For each object the recursion reads the security descriptor,
' turns each access rule into a PermissionEntry, resolves trustee SIDs (with group membership when
' needed), runs the object and permission filters through MatchFilter and MatchFilterItem, and
' prunes the result only after its children are done. Per-run dictionaries cache principals,
' groups, schema entries and default permissions, and results, progress and errors reach callers
' through events.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.IO
Imports Prinovan.ActiveDirectory
Imports System.Text.RegularExpressions
Imports Prinovan.ActiveDirectory.Permissions.PermissionEntry
Imports Prinovan.ActiveDirectory.Permissions.ReportSettings
Imports System.DirectoryServices.ActiveDirectory
Imports Prinovan.WindowsApi
Imports System.Threading

''' <summary>
''' An instance runs one report at a time. All per-run state lives in fields that RunReport resets.
''' The recursive methods read _CurrentSettings and the filter flags directly instead of receiving
''' them as parameters, so those fields must be set before any traversal or lookup begins.
''' </summary>
Public Class PermissionsReporter
    ''' <summary>
    ''' Raised for each top-level result as soon as its own permissions have been evaluated and
    ''' before its children are read. Later changes, such as pruning, reach listeners through the
    ''' result's own filter-status, permission-removed and processing-state events. For GPO reports
    ''' the Policies container is skipped, so each policy object arrives here as its own top-level
    ''' result.
    ''' </summary>
    Public Event RootResultFound(ByVal Result As ADObjectResult)
    ''' <summary>
    ''' Carries warnings, per-object errors and the single fatal error, all raised through
    ''' OnErrorEncountered. Most lookup failures are reported here and processing continues with
    ''' whatever data was gathered.
    ''' </summary>
    Public Event ErrorEncountered(ByVal ErrorInfo As ErrorDetails)
    Public Event ProgressReported(ByVal Message As String)

    ''' <summary>
    ''' Resolved principals, keyed by SID string. A cached instance is shared by every entry that
    ''' resolves the same SID, which is why RecursiveGetADObjects copies a principal before trimming
    ''' its member list.
    ''' </summary>
    Private _PrincipalDetailsCache As New Dictionary(Of String, PrincipalDetails)
    ''' <summary>
    ''' Member lists keyed by the group's SID string. Filled only when members were requested for
    ''' the lookup or the filter queries membership, so a cached list always reflects a lookup that
    ''' actually collected members.
    ''' </summary>
    Private _GroupMembersCache As New Dictionary(Of String, List(Of GroupMember))
    ''' <summary>
    ''' Domain controller details keyed by NetBIOS domain name. A Nothing value records a domain
    ''' whose details could not be found. RunReport does not clear this dictionary, so entries,
    ''' including the Flags that record how the domain could be reached, persist across runs on the
    ''' same instance.
    ''' </summary>
    Private _DomainDetailsCache As New Dictionary(Of String, NativeNetwork.DomainControllerInfo)
    ''' <summary>
    ''' Schema entries resolved from control-access-right GUIDs. GetExtendedRightFromGuid adds an
    ''' entry whether or not the search succeeded, so each GUID is searched, and any warning about
    ''' it raised, only once per run.
    ''' </summary>
    Private _ExtendedRightsCache As New Dictionary(Of String, ADSchemaEntry)
    ''' <summary>
    ''' Attribute lists of property sets, keyed by the set's GUID. A Nothing value records a failed
    ''' lookup, so that set is not searched again and is treated as containing nothing.
    ''' </summary>
    Private _PropertySetContentsCache As New Dictionary(Of String, List(Of ADSchemaEntry))
    ''' <summary>
    ''' Attribute schema entries keyed by GUID string. Only GUIDs actually found in attributeSchema
    ''' are added here, together with GUIDs that turned out to be neither an attribute nor a named
    ''' extended right.
    ''' </summary>
    Private _AttributeCache As New Dictionary(Of String, ADSchemaEntry)
    ''' <summary>
    ''' Class schema entries keyed by schemaIDGUID string. Every lookup result is cached, found or
    ''' not, so an unknown class GUID produces one warning per run.
    ''' </summary>
    Private _ClassCache As New Dictionary(Of String, ADSchemaEntry)

    ''' <summary>
    ''' Host name or address of the domain controller used in every LDAP path and as the server for
    ''' native SID translation. RunReport sets it before any other method runs.
    ''' </summary>
    Private _LdapServer As String = String.Empty
    ''' <summary>
    ''' Naming-context path of the report domain on _LdapServer. GetPrincipalDetails uses it to look
    ''' up built-in SIDs, which have no domain of their own.
    ''' </summary>
    Private _LdapBaseForSidSearch As String = String.Empty
    Private _CurrentSettings As ReportSettings

    ''' <summary>
    ''' True when an object condition, at any depth of grouping, tests the ACL. Permissions must
    ''' then be gathered before the object filter runs instead of after it.
    ''' </summary>
    Private _PermissionsUsedInObjectFilter As Boolean

    ''' <summary>
    ''' Entries parsed from each class's defaultSecurityDescriptor, keyed by the class
    ''' lDAPDisplayName. A list is cached even when the lookup failed, so that class is not searched
    ''' again.
    ''' </summary>
    Private _DefaultPermissionsCache As New Dictionary(Of String, List(Of PermissionEntry))

    ''' <summary>
    ''' Set when any condition uses CheckDirectGroupMembers. It widens which groups get their
    ''' members collected and restricts which principals LookupSidDetails may cache.
    ''' </summary>
    Private _FilterContainsGroupMembershipQuery As Boolean = False
    ''' <summary>
    ''' Set when any condition uses CheckAllGroupMembers. It makes group lookups collect members
    ''' recursively and flatten them into one list with nested entries.
    ''' </summary>
    Private _FilterContainsNestedGroupQuery As Boolean = False
    ''' <summary>
    ''' Set when a permission condition tests PermissionIsPresentInParentAcl. Parents then keep
    ''' their full ACL until their children have been processed, because each child compares its
    ''' entries against Parent.Acl.
    ''' </summary>
    Private _FilterContainsParentObjectPermissionQuery As Boolean

    ''' <summary>
    ''' Read before each object and each ACE. Setting it stops further work, but RunReport still
    ''' returns normally, raising a warning that results may be incomplete.
    ''' </summary>
    Public Property Cancelled As Boolean
    Public Property CacheGroupMembership As Boolean = True
    Public Property CachePrincipalDetails As Boolean = True
    ''' <summary>
    ''' When set, the traversal sleeps 60 ms after each child object and 50 ms after each ACE. For
    ''' example, a container with 200 children holding 10 entries each adds at least 200 × (60 + 10
    ''' × 50) ms, about 112 seconds.
    ''' </summary>
    Public Property ThrottleCpu As Boolean = False

    ''' <summary>
    ''' Only sets the flag. The running report notices it at the next object or ACE, and results
    ''' already raised through events stay with the caller.
    ''' </summary>
    Public Sub Cancel()
        Cancelled = True
    End Sub

    ''' <summary>
    ''' Runs synchronously on the calling thread. The order matters: caches and filter flags must be
    ''' reset and _LdapServer chosen before traversal, because every lookup reads them. Any failure
    ''' in setup or while processing the root object is reported as a fatal error and then rethrown
    ''' as an ApplicationException.
    ''' </summary>
    Public Sub RunReport(ByVal Settings As ReportSettings)
        Cancelled = False

        ' Every cache except _DomainDetailsCache is cleared, so schema, principal and
        ' default-permission data from an earlier run is not reused.
        _PrincipalDetailsCache.Clear()
        _GroupMembersCache.Clear()
        _ExtendedRightsCache.Clear()
        _AttributeCache.Clear()
        _PropertySetContentsCache.Clear()
        _DefaultPermissionsCache.Clear()
        _ClassCache.Clear()

        _CurrentSettings = Settings

        _PermissionsUsedInObjectFilter = False

        _FilterContainsGroupMembershipQuery = False
        _FilterContainsNestedGroupQuery = False

        Try
            Log.WriteDebugEntry("Starting report")

            'Determine LDAP server to use
            Try
                ' Without an explicit server, a domain controller for Settings.Domain is located
                ' using the report credentials. Any failure, including inside that lookup, becomes
                ' an ApplicationException that the outer handler reports as fatal.
                If String.IsNullOrEmpty(Settings.LdapServer) Then
                    Log.WriteDebugEntry("Locating domain controller for domain " & Settings.Domain)

                    RaiseEvent ProgressReported("Locating domain controller for domain " & Settings.Domain)

                    _LdapServer = DomainInfo.GetSingleDomainController(Settings.Domain, Settings.Username, Settings.Password)

                    Log.WriteDebugEntry("Using automatically detected LDAP server: " & _LdapServer)
                Else
                    _LdapServer = Settings.LdapServer

                    Log.WriteDebugEntry("Using user specified LDAP server: " & _LdapServer)
                End If
            Catch ex As Exception
                Throw New ApplicationException("Error locating domain controller: " & ex.Message)
            End Try

            _LdapBaseForSidSearch = "LDAP://" & _LdapServer & "/DC=" & Settings.Domain.TrimEnd("."c).Replace(".", ",DC=")

            'Work out root path
            Dim RootPath As String = String.Empty
            ' A Domain root with an explicit RootDn falls through to the last branch and uses that
            ' DN instead of the domain head.
            If Settings.RootType = ReportSettings.ReportRootType.Domain AndAlso String.IsNullOrEmpty(Settings.RootDn) Then
                RootPath = "LDAP://" & _LdapServer & "/DC=" & Settings.Domain.TrimEnd("."c).Replace(".", ",DC=")
            ElseIf Settings.RootType = ReportSettings.ReportRootType.GPO Then
                ' GPO reports start at the Policies container under CN=System. The container
                ' itself is skipped, and its direct children are the policy objects.
                RootPath = "LDAP://" & _LdapServer & "/CN=Policies,CN=System,DC=" & Settings.Domain.TrimEnd("."c).Replace(".", ",DC=")
            Else
                ' In an ADSI path a forward slash separates the server from the DN, so any slash
                ' inside the DN is escaped. For example, OU=A/B,DC=x becomes OU=A\/B,DC=x.
                RootPath = "LDAP://" & _LdapServer & "/" & Settings.RootDn.Replace("/", "\/")
            End If

            Log.WriteDebugEntry("Using root LDAP path: " & RootPath)

            RaiseEvent ProgressReported("Getting schema partition and configuration naming contexts")

            'Get schema and extended rights paths
            Dim ExtRightsPath As String = String.Empty
            Dim SchemaPath As String = String.Empty
            Try
                Log.WriteDebugEntry("Getting schema partition and configuration naming contexts")
                ' rootDSE supplies the configuration and schema naming contexts. If either
                ' attribute is missing, the corresponding path stays empty.
                Using rootDSE As New DirectoryEntry("LDAP://" & _LdapServer & "/rootDSE")
                    If Not String.IsNullOrEmpty(_CurrentSettings.Username) Then
                        rootDSE.Username = _CurrentSettings.Username
                        rootDSE.Password = _CurrentSettings.Password
                    End If
                    ' Secure authentication is used whether or not explicit credentials were
                    ' supplied. Without them the current user's identity is used for the bind.
                    rootDSE.AuthenticationType = AuthenticationTypes.Secure

                    If rootDSE.Properties.Contains("configurationNamingContext") Then
                        ' Control access rights live in CN=Extended-Rights under the configuration
                        ' naming context, which is the container GetExtendedRightFromGuid
                        ' searches.
                        ExtRightsPath = "CN=Extended-Rights," & CStr(rootDSE.Properties("configurationNamingContext").Value)
                    End If

                    If rootDSE.Properties.Contains("schemaNamingContext") Then
                        SchemaPath = CStr(rootDSE.Properties("schemaNamingContext").Value)
                    End If
                End Using

                Log.WriteDebugEntry("Extended rights path: " & ExtRightsPath & "  . Schema path: " & SchemaPath)
            Catch ex As Exception
                Throw New ApplicationException("Error getting schema and configuration naming contexts from rootDSE: " & ex.Message)
            End Try

            ' Forcing a level limit of 1 keeps a GPO report to the policy objects. The Policies
            ' container is level 0 and is ignored, the policies are level 1, and their
            ' sub-containers at level 2 and below are never read.
            If _CurrentSettings.RootType = ReportSettings.ReportRootType.GPO Then
                _CurrentSettings.ExcludeChildrenAfterLevel = True
                _CurrentSettings.ChildLevelLimit = 1
            End If

            ' The four filter scans run before traversal because their results decide how much
            ' data each object and principal lookup gathers. Each scan has its own wrapper, so a
            ' malformed filter produces a message naming the check that failed.
            Try
                _PermissionsUsedInObjectFilter = ArePermissionsRequiredForObjectFilter(_CurrentSettings.Filter)
            Catch ex As Exception
                Throw New ApplicationException("Error validating filter and checking for permission conditions in object filter: " & ex.Message)
            End Try

            Try
                _FilterContainsParentObjectPermissionQuery = IsParentPermissionQueryInFilter(_CurrentSettings.Filter)
            Catch ex As Exception
                Throw New ApplicationException("Error validating filter and checking for parent permission conditions in permission filter: " & ex.Message)
            End Try

            Try
                _FilterContainsGroupMembershipQuery = IsGroupMembershipQueryInFilter(_CurrentSettings.Filter)
            Catch ex As Exception
                Throw New ApplicationException("Error validating filter and checking for group membership query in permission filter: " & ex.Message)
            End Try

            Try
                _FilterContainsNestedGroupQuery = IsNestedGroupMembershipQueryInFilter(_CurrentSettings.Filter)
            Catch ex As Exception
                Throw New ApplicationException("Error validating filter and checking for nested group membership query in permission filter: " & ex.Message)
            End Try

            ' Both containers stay bound for the whole traversal and are passed down to every
            ' schema, property-set and control-access-right search.
            Using SchemaRoot As New DirectoryEntry("LDAP://" & _LdapServer & "/" & SchemaPath)
                If Not String.IsNullOrEmpty(_CurrentSettings.Username) Then
                    SchemaRoot.Username = _CurrentSettings.Username
                    SchemaRoot.Password = _CurrentSettings.Password
                End If
                SchemaRoot.AuthenticationType = AuthenticationTypes.Secure

                Using ExtRightsRoot As New DirectoryEntry("LDAP://" & _LdapServer & "/" & ExtRightsPath)
                    If Not String.IsNullOrEmpty(_CurrentSettings.Username) Then
                        ExtRightsRoot.Username = _CurrentSettings.Username
                        ExtRightsRoot.Password = _CurrentSettings.Password
                    End If
                    ExtRightsRoot.AuthenticationType = AuthenticationTypes.Secure

                    Dim IpcCredentialsSet As Boolean = False

                    Try
                        Try
                            ' Registering credentials for the domain controller's IPC$ share
                            ' supports native SID translation against _LdapServer under the
                            ' supplied account, as the warning text indicates. A failure here is
                            ' only a warning, and the report continues.
                            If Not String.IsNullOrEmpty(_CurrentSettings.Username) Then
                                RaiseEvent ProgressReported("Setting credentials for \\" & _LdapServer & "\IPC$")

                                NativeFileSystem.SetCredentialsForUncPath("\\" & _LdapServer & "\IPC$", _CurrentSettings.Username, _CurrentSettings.Password)

                                IpcCredentialsSet = True
                            End If
                        Catch ex As Exception
                            Log.WriteDebugEntry("Error setting credentials for \\" & _LdapServer & "\IPC$ : " & ex.Message)
                            OnErrorEncountered("Error setting credentials for SID lookups on " & _LdapServer & " : " & ex.Message, ErrorDetails.ErrorType.Warning, String.Empty)
                        End Try

                        ' The root entry is bound with the Settings credentials, which are the
                        ' same values as _CurrentSettings.
                        Using RootDE As New DirectoryEntry(RootPath)
                            If Not String.IsNullOrEmpty(Settings.Username) Then
                                RootDE.Username = Settings.Username
                                RootDE.Password = Settings.Password
                            End If
                            RootDE.AuthenticationType = AuthenticationTypes.Secure

                            ' The level starts at 0 and the parent is Nothing, so the root, or for
                            ' GPO reports each policy object, is raised through RootResultFound.
                            ' ThrowOnError is True only here: an unexpected error on the root
                            ' aborts the report, while errors deeper down are reported and
                            ' skipped.
                            RecursiveGetADObjects(RootDE, 0, Settings.RootType = ReportSettings.ReportRootType.GPO, Nothing, SchemaRoot, ExtRightsRoot, True)

                            ' Cancellation is not treated as an error. The traversal unwinds
                            ' normally and only a warning is raised.
                            If Cancelled Then
                                Log.WriteDebugEntry("User cancelled report")
                                OnErrorEncountered("Report cancelled. Results may be incomplete", ErrorDetails.ErrorType.Warning, String.Empty)
                            End If
                        End Using
                    Finally
                        ' IpcCredentialsSet is set only once registration succeeded, so this never
                        ' removes a connection that this method did not create.
                        If IpcCredentialsSet Then
                            NativeFileSystem.ForgetCredentialsForUncPath("\\" & _LdapServer & "\IPC$")
                        End If
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Every failure in setup or at the root ends here. The error event is raised before
            ' the rethrow, so listeners learn of it even if the caller's own handler fails.
            Log.WriteDebugEntry("Fatal error during report: " & ex.Message)

            OnErrorEncountered("Fatal error encountered during report: " & ex.Message, ErrorDetails.ErrorType.FatalError, String.Empty)

            ' Only the message is carried into the new exception; the fatal error has already been
            ' raised through ErrorEncountered.
            Throw New ApplicationException(ex.Message)
        Finally
            Log.WriteDebugEntry("Report finished")
        End Try
    End Sub

    ''' <summary>
    ''' Processes one directory entry depth-first. It builds the entry's result, evaluates the
    ''' object filter, gathers and filters permissions, attaches the result to Parent or raises it
    ''' as a root, recurses into the children, and then prunes. Pruning comes last because an object
    ''' that fails the filter is kept, with an empty ACL, when any descendant matches. When
    ''' IgnoreCurrent is True no result is built, and the children receive Parent as Nothing, so
    ''' each becomes a root result.
    ''' </summary>
    Private Sub RecursiveGetADObjects(ByVal CurrentDE As DirectoryEntry, ByVal CurrentLevel As Integer, ByVal IgnoreCurrent As Boolean, ByVal Parent As ADObjectResult, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry, ByVal ThrowOnError As Boolean)
        'If we are excluding results below a certain level then check if current level is above limit before continuing
        If _CurrentSettings.ExcludeChildrenAfterLevel AndAlso CurrentLevel > _CurrentSettings.ChildLevelLimit Then
            Log.WriteDebugEntry("Child item level limit reached, ignoring this child (" & CurrentDE.Path & ")")
            Exit Sub
        End If

        Dim ADObject As ADObjectResult = Nothing

        Try
            ' Checked once per object. After cancelling, the parent loop still enumerates the
            ' remaining children, but each call returns here at once.
            If Cancelled Then Exit Sub

            'Should we ignore the current object or process it?
            If Not IgnoreCurrent Then
                'Create a new ADObjectResult object to represent the current AD object
                Log.WriteDebugEntry("Inspecting object: " & CurrentDE.Path)
                RaiseEvent ProgressReported("Processing object: " & CurrentDE.Path)

                ' Objects whose class or DN cannot be read are reported and skipped along with
                ' their whole subtree, since Exit Sub also skips the child loop.
                If CurrentDE.SchemaClassName Is Nothing Then
                    Log.WriteDebugEntry("No schema class name found. Ignoring this object")
                    OnErrorEncountered("Cannot process object as no schema class name could be found on it. This object will not appear in the results", ErrorDetails.ErrorType.Error, CurrentDE.Path)
                    Exit Sub
                End If

                If Not CurrentDE.Properties.Contains("distinguishedName") Then
                    OnErrorEncountered("Cannot process object as distinguishedName attribute could not be read from it", ErrorDetails.ErrorType.Error, CurrentDE.Path)
                    Exit Sub
                End If

                ' The result is created only after the class and DN checks pass, so the Finally
                ' block never marks a result completed for an object skipped before this point.
                ADObject = New ADObjectResult
                ADObject.Parent = Parent
                ADObject.DistinguishedName = CStr(CurrentDE.Properties("distinguishedName").Value)
                ADObject.ObjectClass = CurrentDE.SchemaClassName

                Log.WriteDebugEntry("Object class: " & ADObject.ObjectClass)

                ' For GPO reports the policy's displayName replaces the DN-based name shown for
                ' the result.
                If _CurrentSettings.RootType = ReportSettings.ReportRootType.GPO AndAlso CurrentDE.Properties.Contains("displayName") Then
                    ADObject.OverrideName = CStr(CurrentDE.Properties("displayName").Value)
                End If

                ' The schema class name goes through the same mapping that GetPrincipalDetails
                ' uses for principals.
                ADObject.ObjectType = GetAdObjectTypeFromSchemaClassName(ADObject.ObjectClass)

                Log.WriteDebugEntry("Getting creation date")
                ' Creation and modification dates are left unset when the attribute is absent.
                ' Date conditions test for DateTime.MinValue to detect this case.
                If CurrentDE.Properties.Contains("whenCreated") Then ADObject.CreatedDate = CDate(CurrentDE.Properties("whenCreated").Value)

                Log.WriteDebugEntry("Getting modification date")
                If CurrentDE.Properties.Contains("whenChanged") Then ADObject.ModifiedDate = CDate(CurrentDE.Properties("whenChanged").Value)

                Log.WriteDebugEntry("Getting ShowInAdvancedViewOnly property")
                If CurrentDE.Properties.Contains("showInAdvancedViewOnly") Then ADObject.ShowInAdvancedViewOnly = CBool(CurrentDE.Properties("showInAdvancedViewOnly").Value)

                Log.WriteDebugEntry("Getting object security")
                ' ObjectSecurity reads the object's security descriptor. A Nothing result skips
                ' the object and, through Exit Sub, its subtree.
                Dim DESecurity As ActiveDirectorySecurity = CurrentDE.ObjectSecurity
                If DESecurity Is Nothing Then
                    Log.WriteDebugEntry("Could not get object security so ignoring this object")
                    OnErrorEncountered("Could not get permissions list from object. This object will not be included in the results", ErrorDetails.ErrorType.Error, ADObject.DistinguishedName)
                    Exit Sub
                End If

                Log.WriteDebugEntry("Checking to see if inheritance is enabled on this object")
                ' Protected access rules mean inheritance is blocked, so InheritsPermissions is
                ' the negation of that flag.
                ADObject.InheritsPermissions = Not DESecurity.AreAccessRulesProtected

                Dim PermissionsWereCollected As Boolean = False

                Log.WriteDebugEntry("Checking filter")
                ' With no object conditions every object matches; permission conditions are
                ' applied separately further down.
                If _CurrentSettings.Filter Is Nothing OrElse _CurrentSettings.Filter.ObjectConditions.Count = 0 Then
                    Log.WriteDebugEntry("No object filter set so this object matches the filter")

                    ADObject.FilterState = FilterDefinition.FilterStatus.MatchesFilter
                Else
                    Log.WriteDebugEntry("Checking AD object against object filter " & ADObject.DistinguishedName)

                    ' When object conditions test the ACL, GetPermissions must fill ADObject.ACL
                    ' before MatchFilter runs. PermissionsWereCollected then stops the later step
                    ' from filling the list a second time.
                    If _PermissionsUsedInObjectFilter Then
                        PermissionsWereCollected = True
                        'Gather permissions if filter contains permission based conditions
                        GetPermissions(ADObject, DESecurity, SchemaRoot, ExtRightsRoot)

                        ' IsObjectFilter True routes each leaf condition through
                        ' ADObjectMatchesFilter for this object.
                        If MatchFilter(True, _CurrentSettings.Filter.ObjectConditions, ADObject, Nothing, DESecurity, SchemaRoot, ExtRightsRoot) Then
                            Log.WriteDebugEntry("AD object does match object filter")

                            ADObject.FilterState = FilterDefinition.FilterStatus.MatchesFilter
                        Else
                            Log.WriteDebugEntry("AD object does not match object filter")

                            ADObject.FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter
                        End If
                    Else
                        'Match object against filter if permissions are not needed for it
                        If MatchFilter(True, _CurrentSettings.Filter.ObjectConditions, ADObject, Nothing, DESecurity, SchemaRoot, ExtRightsRoot) Then
                            Log.WriteDebugEntry("AD object does match object filter")

                            ADObject.FilterState = FilterDefinition.FilterStatus.MatchesFilter
                        Else
                            Log.WriteDebugEntry("AD object does not match object filter")

                            ADObject.FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter
                        End If
                    End If
                End If

                'Only collect permissions if object matches filter or filter is searching on permissions in the parent object
                If ADObject.FilterState = FilterDefinition.FilterStatus.MatchesFilter OrElse _FilterContainsParentObjectPermissionQuery Then
                    If Not PermissionsWereCollected Then
                        GetPermissions(ADObject, DESecurity, SchemaRoot, ExtRightsRoot)
                    End If

                    ' The owner is skipped when an owner condition in the object filter already
                    ' resolved it through PopulateOwner.
                    If _CurrentSettings.GetOwners AndAlso ADObject.Owner Is Nothing Then PopulateOwner(ADObject, DESecurity)
                End If

                If ADObject.FilterState = FilterDefinition.FilterStatus.MatchesFilter Then
                    'Match filter against permission entries
                    For Each Permission As PermissionEntry In ADObject.ACL
                        ' With no permission conditions every entry matches.
                        If _CurrentSettings.Filter Is Nothing OrElse _CurrentSettings.Filter.PermissionConditions.Count = 0 Then
                            Permission.FilterState = FilterDefinition.FilterStatus.MatchesFilter
                        Else
                            Log.WriteDebugEntry("Checking permission entry against filter. SID: " & Permission.Principal.SidString & " , Permissions: " & Permission.PermissionsDisplayText)

                            ' IsObjectFilter False routes each leaf condition to
                            ' PermissionItemMatchesFilter for this single entry. The member lists
                            ' are still complete at this point, so membership conditions see every
                            ' member collected.
                            If MatchFilter(False, _CurrentSettings.Filter.PermissionConditions, ADObject, Permission, Nothing, SchemaRoot, ExtRightsRoot) Then
                                Log.WriteDebugEntry("Permission entry matches filter")

                                Permission.FilterState = FilterDefinition.FilterStatus.MatchesFilter
                            Else
                                Log.WriteDebugEntry("Permission entry does not match filter")
                                Permission.FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter
                            End If
                        End If
                    Next

                    'Only include the group member types that have been requested
                    For Each Permission As PermissionEntry In ADObject.ACL
                        ' Cached principals are shared between entries and with
                        ' _PrincipalDetailsCache, so trimming is applied to a copy. Only matching
                        ' entries whose trustee actually has a member list are copied.
                        If Permission.FilterState = FilterDefinition.FilterStatus.MatchesFilter AndAlso Permission.Principal.GroupMembers IsNot Nothing Then
                            'Only want to create a copy of the principal if we are modifying it
                            Permission.Principal = Permission.Principal.Copy

                            ' With all three member types switched off the list is emptied
                            ' entirely, even when it was gathered only so that the filter could
                            ' use it.
                            If Not _CurrentSettings.GetDirectMembers AndAlso Not _CurrentSettings.GetNestedMembers AndAlso Not _CurrentSettings.GetPrimaryMembers Then
                                'Exclude all group members
                                Permission.Principal.GroupMembers.Clear()
                            Else
                                ' Iterating backwards keeps the indexes valid while RemoveAt
                                ' shifts later items. For example, with only direct members
                                ' requested, members [Direct, Nested, Primary] lose index 2 and
                                ' then index 1, leaving [Direct].
                                For I As Integer = Permission.Principal.GroupMembers.Count - 1 To 0 Step -1
                                    If (Not _CurrentSettings.GetPrimaryMembers AndAlso Permission.Principal.GroupMembers(I).MembershipType = GroupMember.GroupMembershipType.Primary) OrElse (Not _CurrentSettings.GetDirectMembers AndAlso Permission.Principal.GroupMembers(I).MembershipType = GroupMember.GroupMembershipType.Direct) OrElse (Not _CurrentSettings.GetNestedMembers AndAlso Permission.Principal.GroupMembers(I).MembershipType = GroupMember.GroupMembershipType.Nested) Then
                                        Permission.Principal.GroupMembers.RemoveAt(I)
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' With a parent-ACL query, non-matching entries are kept for now so that
                    ' children can still find them in this ACL. They are removed in the pruning
                    ' step after the children have been processed.
                    If Not _FilterContainsParentObjectPermissionQuery Then
                        'Remove permission entries that don't match the filter
                        For I As Integer = ADObject.ACL.Count - 1 To 0 Step -1
                            If ADObject.ACL(I).FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter Then
                                ADObject.ACL.RemoveAt(I)
                            End If
                        Next
                    End If
                Else
                    If _FilterContainsParentObjectPermissionQuery Then
                        'Keep the ACL for child objects checking the parent ACL but mark every entry as not matching
                        For Each ADObjectAce As PermissionEntry In ADObject.ACL
                            ADObjectAce.FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter
                        Next
                    Else
                        'Clear ACL from current object
                        ADObject.ACL.Clear()
                    End If
                End If

                'Raise root result found event if this object is the root object or add it to the parent object
                If Parent Is Nothing Then
                    ' The root result is raised before its children are processed, so listeners
                    ' may receive it while its subtree is still being built.
                    RaiseEvent RootResultFound(ADObject)
                Else
                    ' AddChildObject runs before this object's children are read, so the result
                    ' tree is built top-down and later pruned bottom-up.
                    Parent.AddChildObject(ADObject)
                End If
            End If

            'Process child objects unless only the direct object is wanted
            If Not _CurrentSettings.DoNotIncludeChildObjects Then
                'Get child objects
                For Each ChildDE As DirectoryEntry In CurrentDE.Children
                    'Recurse through children
                    Using ChildDE
                        'IgnoreCurrent is always False for child objects, only the top level object can be ignored
                        RecursiveGetADObjects(ChildDE, CurrentLevel + 1, False, ADObject, SchemaRoot, ExtRightsRoot, False)
                    End Using

                    'Throttle the CPU if appropriate
                    If ThrottleCpu Then Thread.Sleep(60)
                Next
            End If

            'If the object itself does not match the filter but one of its child objects does then it is kept in the
            'result set with its own permissions removed
            If Not IgnoreCurrent Then
                Try
                    If ADObject.FilterState = FilterDefinition.FilterStatus.MatchesFilter Then
                        'Make sure at least one matching permission entry is present
                        Dim MatchingPermissionEntryExists As Boolean = False

                        ' The backward loop allows safe removal, and each removed entry is
                        ' announced through the result's permission-removed event. Entries kept
                        ' earlier for a parent-ACL query are finally dropped here, once the
                        ' children no longer need them.
                        For I As Integer = ADObject.ACL.Count - 1 To 0 Step -1
                            If ADObject.ACL(I).FilterState = FilterDefinition.FilterStatus.MatchesFilter Then
                                MatchingPermissionEntryExists = True
                            Else
                                'Notify that the permission entry is being removed
                                ADObject.RaisePermissionRemovedEvent(ADObject.ACL.Item(I))

                                ADObject.ACL.RemoveAt(I)
                            End If
                        Next

                        'If current object has no matching permission entries then it does not match the filter
                        If Not MatchingPermissionEntryExists Then
                            ADObject.FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter
                        End If
                    End If

                    ' An object that never matched, or that lost all its entries above, is kept
                    ' only if one of its children matched.
                    If ADObject.FilterState <> FilterDefinition.FilterStatus.MatchesFilter Then
                        'Loop through child objects and see if they match the filter
                        If ADObject.Children IsNot Nothing Then
                            For Each ChildResult In ADObject.Children
                                ' ChildMatchesFilter propagates upward. A matching grandchild
                                ' makes its parent ChildMatchesFilter, which in turn marks this
                                ' object, so the path to any match survives.
                                If ChildResult.FilterState = FilterDefinition.FilterStatus.MatchesFilter OrElse ChildResult.FilterState = FilterDefinition.FilterStatus.ChildMatchesFilter Then
                                    ADObject.FilterState = FilterDefinition.FilterStatus.ChildMatchesFilter
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If ADObject.FilterState = FilterDefinition.FilterStatus.ChildMatchesFilter Then
                        'Object does not match itself but its children do, so remove its own permissions
                        ADObject.ACL.Clear()

                        ' Listeners are told the state changed only after the ACL has been
                        ' cleared, so they see the final contents.
                        ADObject.RaiseFilterStatusChangedEvent()
                    Else
                        'Remove object from parent if object and children don't match filter
                        If ADObject.FilterState <> FilterDefinition.FilterStatus.MatchesFilter Then
                            ' A root result cannot be detached from a parent, so it stays in the
                            ' output with an empty ACL. A non-root result removes itself from its
                            ' parent's children instead.
                            If Parent Is Nothing Then
                                ADObject.ACL.Clear()
                            Else
                                ' Removing from Parent.Children is possible here because the
                                ' parent's loop enumerates directory children, not this result
                                ' list.
                                Parent.Children.Remove(ADObject)
                            End If

                            ADObject.RaiseFilterStatusChangedEvent()
                        End If
                    End If
                Catch ex As Exception
                    Log.WriteDebugEntry("Error checking permissions filter: " & ex.Message)
                    OnErrorEncountered("Error checking permissions against filter: " & ex.Message, ErrorDetails.ErrorType.Error, ADObject.DistinguishedName)
                End Try
            End If
        Catch ex As Exception
            ' Only the root call rethrows, so that RunReport can treat the failure as fatal.
            ' Deeper failures are reported against the entry's path, and the traversal continues
            ' with the next sibling.
            If ThrowOnError Then Throw

            Log.WriteDebugEntry("Unexpected error processing object: " & ex.Message & ControlChars.NewLine & ex.StackTrace)

            OnErrorEncountered("Unexpected error processing object - " & ex.Message, ErrorDetails.ErrorType.Error, CurrentDE.Path)
        Finally
            ' Runs on every exit after a result was created, including the early exit when no
            ' security descriptor was found and any error, so no result is left in the processing
            ' state.
            If ADObject IsNot Nothing Then
                ADObject.ProcessingState = ADObjectResult.ResultState.Completed
                ADObject.RaiseProcessingStateChangedEvent()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the owner SID through LookupSidDetails without group members and with a fresh
    ''' nesting list. On failure a warning is raised and Owner keeps its previous value, which is
    ''' how the owner-based filter conditions detect an owner that could not be resolved.
    ''' </summary>
    Private Sub PopulateOwner(ByVal ADObject As ADObjectResult, ByVal ObjectSecurityInfo As ActiveDirectorySecurity)
        Try
            Dim TempAce As New PermissionEntry
            ' GetOwner with SecurityIdentifier returns the owner as a SID, and its string form
            ' becomes the lookup and cache key.
            TempAce.Principal.SidString = ObjectSecurityInfo.GetOwner(GetType(SecurityIdentifier)).Value

            LookupSidDetails(TempAce, ADObject.DistinguishedName, False, New List(Of String))

            ADObject.Owner = TempAce.Principal
        Catch ex As Exception
            Log.WriteDebugEntry("Error getting owner details for " & ADObject.DistinguishedName & " : " & ex.Message)

            OnErrorEncountered("Error getting details for owner: " & ex.Message, ErrorDetails.ErrorType.Warning, ADObject.DistinguishedName)
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates a flat list of conditions left to right, where each item's OperatorToPreviousIsOr
    ''' links it to the item before; groups recurse. A matching item followed by an OR link ends the
    ''' list as matched. A failing item not followed by an OR ends it as unmatched. For example,
    ''' with [A, OR B, C]: A true returns True immediately; A false, B true, C false gives False; A
    ''' false, B false returns False at B.
    ''' </summary>
    Public Function MatchFilter(ByVal IsObjectFilter As Boolean, ByVal FilterItems As List(Of FilterCondition), ByVal ADObject As ADObjectResult, ByVal PermissionResult As PermissionEntry, ByVal CurrentADObjectSecurityInfo As ActiveDirectorySecurity, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry) As Boolean
        ' A Nothing list matches everything, and an empty list also reaches the final Return True.
        If FilterItems Is Nothing Then Return True

        'Keeps track of match status for previous filter item
        Dim Match As Boolean = True

        For I As Integer = 0 To FilterItems.Count - 1
            Dim CurrentFilterItemMatches As Boolean = False

            If FilterItems(I).IsGroup Then
                Log.WriteDebugEntry("Entering filter group")

                ' A group is evaluated as a whole under the same rules, and its result then takes
                ' part in the outer chain like a single condition.
                CurrentFilterItemMatches = MatchFilter(IsObjectFilter, FilterItems(I).Children, ADObject, PermissionResult, CurrentADObjectSecurityInfo, SchemaRoot, ExtRightsRoot)
            Else
                Log.WriteDebugEntry("Checking against filter item " & FilterItems(I).FullDisplayText)

                If IsObjectFilter Then
                    CurrentFilterItemMatches = ADObjectMatchesFilter(ADObject, CurrentADObjectSecurityInfo, FilterItems(I), SchemaRoot, ExtRightsRoot)
                Else
                    CurrentFilterItemMatches = PermissionItemMatchesFilter(PermissionResult, FilterItems(I), ADObject, SchemaRoot, ExtRightsRoot)
                End If

                Log.WriteDebugEntry("Match = " & CurrentFilterItemMatches.ToString)
            End If

            If Not CurrentFilterItemMatches Then
                'If filter condition doesn't match current object then check if the next filter condition is the target of an OR operator
                'if so then continue to next condition
                If I <> FilterItems.Count - 1 AndAlso FilterItems(I + 1).OperatorToPreviousIsOr Then
                    Log.WriteDebugEntry("The next fitler item is linked with an OR operator so continuing filter check")

                    ' Recording the failure lets the next, OR-linked item decide whether the
                    ' alternative as a whole failed.
                    Match = False
                ElseIf I > 0 AndAlso FilterItems(I).OperatorToPreviousIsOr Then
                    If Not Match Then
                        Log.WriteDebugEntry("The operator used to link this filter item to the previous item is an OR operator but the entry did not match the last filter item so this entry does not match the current filter/group")

                        Return False
                    Else
                        Log.WriteDebugEntry("The operator used to link this filter item to the previous item is an OR operator and entry did match the previous item so continuing with filter check")
                    End If
                Else
                    'Conditions aren't linked by OR so this condition not matching means the current object doesn't match the filter
                    Return False
                End If
            Else
                'If condition is linked to the next condition with an OR operator then checking the next condition is pointless
                'as the current object is guaranteed to match
                If I <> FilterItems.Count - 1 AndAlso FilterItems(I + 1).OperatorToPreviousIsOr Then
                    Log.WriteDebugEntry("The next filter item is linked with an OR operator so this item matches the current filter/group")

                    ' The OR alternative starting at the next item cannot change a true result, so
                    ' the remaining items are not evaluated.
                    Return True
                Else
                    Match = True
                End If
            End If
        Next

        'If all conditions match then result is a match
        Return True
    End Function

    ''' <summary>
    ''' Selects the object property that a condition targets and passes it to MatchFilterItem.
    ''' ObjectAcl passes the whole ACL together with the object, so the nested permission condition
    ''' can be tested against each entry. Owner conditions resolve the owner lazily through
    ''' PopulateOwner. Unknown condition types are reported and treated as matching, so they never
    ''' exclude an object.
    ''' </summary>
    Public Function ADObjectMatchesFilter(ByVal ADObject As ADObjectResult, ByVal ADSecurityInfo As ActiveDirectorySecurity, ByVal FilterItem As FilterCondition, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry) As Boolean
        Dim ObjectToCompare As Object = Nothing
        Dim AdditionalSourceData As Object
        AdditionalSourceData = Nothing

        Select Case FilterItem.Type
            Case FilterCondition.FilterTargetType.ObjectAcl
                ' The ACL must already be filled by GetPermissions, which is why ObjectAcl
                ' conditions set _PermissionsUsedInObjectFilter.
                ObjectToCompare = ADObject.ACL
                AdditionalSourceData = ADObject

            Case FilterCondition.FilterTargetType.ObjectClass
                ObjectToCompare = ADObject.ObjectClass

            Case FilterCondition.FilterTargetType.ObjectInheritsPermissions
                ObjectToCompare = ADObject.InheritsPermissions

            Case FilterCondition.FilterTargetType.ObjectName
                ObjectToCompare = ADObject.Name

            Case FilterCondition.FilterTargetType.ObjectOwnerCannotBeResolved
                If ADObject.Owner Is Nothing Then
                    ' Owner resolution happens at most once per successful lookup. The result is
                    ' stored on ADObject.Owner for later owner conditions and for the owner step
                    ' in RecursiveGetADObjects.
                    PopulateOwner(ADObject, ADSecurityInfo)

                    'If no owner details can be retrieved then the filter must return matched
                    If ADObject.Owner Is Nothing Then Return True
                End If

                ObjectToCompare = ADObject.Owner.NameCannotBeResolved

            Case FilterCondition.FilterTargetType.ObjectOwnerDisplayName
                If ADObject.Owner Is Nothing Then
                    PopulateOwner(ADObject, ADSecurityInfo)

                    'If no owner details can be retrieved then the filter must return false
                    If ADObject.Owner Is Nothing Then Return False
                End If

                ObjectToCompare = ADObject.Owner.DisplayName

            Case FilterCondition.FilterTargetType.ObjectOwnerSid
                If ADObject.Owner Is Nothing Then
                    PopulateOwner(ADObject, ADSecurityInfo)

                    'If no owner details can be retrieved then the filter must return false
                    If ADObject.Owner Is Nothing Then Return False
                End If

                ObjectToCompare = ADObject.Owner.SidString

            Case FilterCondition.FilterTargetType.ObjectOwnerUsername
                If ADObject.Owner Is Nothing Then
                    PopulateOwner(ADObject, ADSecurityInfo)

                    'If no owner details can be retrieved then the filter must return false
                    If ADObject.Owner Is Nothing Then Return False
                End If

                ObjectToCompare = ADObject.Owner.DomainAndUsername

            Case FilterCondition.FilterTargetType.ObjectPath
                ObjectToCompare = ADObject.DisplayPath

            Case FilterCondition.FilterTargetType.ObjectShowInAdvancedViewOnly
                ObjectToCompare = ADObject.ShowInAdvancedViewOnly

            Case FilterCondition.FilterTargetType.ObjectCreatedDate
                ObjectToCompare = ADObject.CreatedDate

            Case FilterCondition.FilterTargetType.ObjectModifiedDate
                ObjectToCompare = ADObject.ModifiedDate

            Case Else
                OnErrorEncountered("Unrecognised object filter type: " & FilterItem.ToString & ". This filter condition will be ignored", ErrorDetails.ErrorType.Error, String.Empty)

                Return True
        End Select

        Return MatchFilterItem(ObjectToCompare, AdditionalSourceData, FilterItem, SchemaRoot, ExtRightsRoot)
    End Function

    ''' <summary>
    ''' Performs the same dispatch for permission conditions. AdditionalSourceData carries the
    ''' context MatchFilterItem needs: the inheriting class for ApplyTo, the target schema entry for
    ''' individual permissions, the object class for default-permission checks, the parent result
    ''' for parent-ACL checks, and the principal for SID and username checks so that group members
    ''' can be searched.
    ''' </summary>
    Public Function PermissionItemMatchesFilter(ByVal Permission As PermissionEntry, ByVal FilterItem As FilterCondition, ByVal AdObject As ADObjectResult, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry) As Boolean
        Dim ObjectToCompare As Object = Nothing
        Dim AdditionalSourceData As Object

        AdditionalSourceData = Nothing

        Select Case FilterItem.Type
            Case FilterCondition.FilterTargetType.PermissionAllowOrDeny
                ObjectToCompare = Permission.AllowOrDeny

            Case FilterCondition.FilterTargetType.PermissionApplyTo
                ObjectToCompare = Permission.ApplyTo

                ' The inheriting class lets SpecificClassOnly conditions compare class GUIDs.
                AdditionalSourceData = Permission.ChildClassInheriting

            Case FilterCondition.FilterTargetType.PermissionApplyToDirectChildrenOnly
                ObjectToCompare = Permission.ApplyToDirectChildrenOnly

            Case FilterCondition.FilterTargetType.PermissionIndividualPermissionItem
                ObjectToCompare = Permission

                ' Target is the schema entry that the entry's object GUID resolved to, or Nothing
                ' for an entry that is not limited to one attribute, class or right.
                AdditionalSourceData = Permission.Target

            Case FilterCondition.FilterTargetType.PermissionDomainNameDns
                ObjectToCompare = Permission.Principal.DnsDomain

            Case FilterCondition.FilterTargetType.PermissionDomainNameNetbios
                ObjectToCompare = Permission.Principal.NetBiosDomain

            Case FilterCondition.FilterTargetType.PermissionIsInherited
                ObjectToCompare = Permission.IsInherited

            Case FilterCondition.FilterTargetType.PermissionIsPartOfDefaultPermissions
                ObjectToCompare = Permission
                ' Default permissions are looked up by this class name through
                ' GetDefaultPermissions.
                AdditionalSourceData = AdObject.ObjectClass

            Case FilterCondition.FilterTargetType.PermissionIsPresentInParentAcl
                ObjectToCompare = Permission
                ' Parent is Nothing for root results, and the parent-ACL checks treat that as an
                ' absent parent.
                AdditionalSourceData = AdObject.Parent

            Case FilterCondition.FilterTargetType.PermissionPrincipalAccountType
                ObjectToCompare = Permission.Principal.Type

            Case FilterCondition.FilterTargetType.PermissionPrincipalDisplayName
                ObjectToCompare = Permission.Principal.DomainAndDisplayName

            Case FilterCondition.FilterTargetType.PermissionPrincipalSid
                ObjectToCompare = Permission.Principal.SidString
                ' The principal travels along so that its group members can be searched when the
                ' condition asks for it.
                AdditionalSourceData = Permission.Principal

            Case FilterCondition.FilterTargetType.PermissionPrincipalUsername
                AdditionalSourceData = Permission.Principal
                ObjectToCompare = Permission.Principal.DomainAndUsername

            Case FilterCondition.FilterTargetType.PermissionSidCannotBeResolved
                ObjectToCompare = Permission.Principal.NameCannotBeResolved

            Case Else
                OnErrorEncountered("Unrecognised object filter type: " & FilterItem.ToString & ". This filter condition will be ignored", ErrorDetails.ErrorType.Error, String.Empty)

                Return True
        End Select

        Return MatchFilterItem(ObjectToCompare, AdditionalSourceData, FilterItem, SchemaRoot, ExtRightsRoot)
    End Function

    ''' <summary>
    ''' Applies one condition's operator to the value chosen by the two dispatchers, branching first
    ''' on Operator and then on ExpectedValueType. Values arrive as Object and are converted by cast
    ''' to the type the condition implies. Any combination not handled falls through to the final
    ''' Return True, so it counts as met.
    ''' </summary>
    Public Function MatchFilterItem(ByVal SourceValue As Object, ByVal AdditionalSourceData As Object, ByVal FilterItem As FilterCondition, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry) As Boolean
        If FilterItem.Operator = FilterCondition.FilterOperator.Equals Then
            'Equals operator
            If FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.BooleanType Then
                'Boolean values can be either "True" or "False"

                If FilterItem.Type = FilterCondition.FilterTargetType.PermissionIsPartOfDefaultPermissions Then
                    ' Membership in the default permissions depends on the object's class, passed
                    ' as AdditionalSourceData. Value True keeps entries found in the class
                    ' default; False keeps the others.
                    If CBool(FilterItem.Value) = True Then
                        'Filter is checking if permission entry item is in default permissions
                        Return IsPermissionInDefaultPermissions(SourceValue, AdditionalSourceData, SchemaRoot, ExtRightsRoot, String.Empty)
                    Else
                        'Filter is checking if the permission entry item is not present in the default permissions of the current object's schema class
                        Return Not IsPermissionInDefaultPermissions(SourceValue, AdditionalSourceData, SchemaRoot, ExtRightsRoot, String.Empty)
                    End If
                ElseIf FilterItem.Type = FilterCondition.FilterTargetType.PermissionIsPresentInParentAcl Then
                    If CBool(FilterItem.Value) = True Then
                        'Filter is checking if permission is present in parent ACL so look through parent ACL for entry
                        If AdditionalSourceData Is Nothing Then Return False

                        Dim ParentResult As ADObjectResult = AdditionalSourceData
                        If ParentResult.Acl Is Nothing Then Return False

                        For Each ParentPermissionEntry As PermissionEntry In ParentResult.Acl
                            If ParentPermissionEntry.IsEqualTo(SourceValue, True) Then
                                'Ignore inheritance flag when checking for presence in parent ACL
                                Return True
                            End If
                        Next

                        Return False
                    Else
                        'Filter is checking if permission is not present in parent ACL
                        'If no parent found then object can be automatically classed as having no permissions in the parent
                        If AdditionalSourceData Is Nothing Then Return True

                        Dim ParentResult As ADObjectResult = AdditionalSourceData

                        'If parent did not have permissions then assume no permissions present
                        If ParentResult.Acl Is Nothing Then Return True

                        For Each ParentPermissionEntry As PermissionEntry In ParentResult.Acl
                            If ParentPermissionEntry.IsEqualTo(SourceValue, True) Then
                                'Ignore inheritance flag when checking for presence in parent ACL
                                Return False
                            End If
                        Next

                        Return True
                    End If
                Else
                    'Standard boolean test
                    Return CType(SourceValue, Boolean) = CType(FilterItem.Value, Boolean)
                End If
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.StringType Then
                'String value check whether values are identical

                'If checking a username then remove domain name if it isn't being checked
                If FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername OrElse FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalSid Then
                    If FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername AndAlso Not CType(FilterItem.Value, String).Contains("\") AndAlso CType(SourceValue, String).Contains("\") Then
                        SourceValue = CType(SourceValue, String).Substring(CType(SourceValue, String).IndexOf("\"c) + 1)
                    End If

                    ' SID strings go through the same comparison; only usernames receive the
                    ' domain-stripping step above.
                    If String.Equals(CType(SourceValue, String), CStr(FilterItem.Value), StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    Else
                        'Check group members if the filter option asks for it
                        If FilterItem.Options = FilterCondition.FilterOption.CheckDirectGroupMembers OrElse FilterItem.Options = FilterCondition.FilterOption.CheckAllGroupMembers Then
                            ' Members are trimmed by the report settings only after permission
                            ' filtering, so this loop sees every member the group lookup
                            ' collected, including nested members when nested collection was
                            ' active.
                            Dim Principal As PrincipalDetails = AdditionalSourceData

                            If Principal.SidObject.IsWellKnown(WellKnownSidType.WorldSid) OrElse Principal.SidObject.IsWellKnown(WellKnownSidType.AuthenticatedUserSid) Then
                                'Everyone and Authenticated Users include any account so treat the check as true regardless of username specified
                                Return True
                            Else
                                'Checking group members
                                For Each GroupMember As GroupMember In Principal.GroupMembers
                                    If FilterItem.Options = FilterCondition.FilterOption.CheckAllGroupMembers OrElse (FilterItem.Options = FilterCondition.FilterOption.CheckDirectGroupMembers AndAlso (GroupMember.MembershipType = GroupMember.GroupMembershipType.Direct OrElse GroupMember.MembershipType = GroupMember.GroupMembershipType.Primary)) Then
                                        'Either all group members are being checked, in which case any membership type is fine, or
                                        'only direct members are being checked, in which case membership type must be direct or primary

                                        If FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername Then
                                            ' SourceValue is reused for each member and receives
                                            ' the same domain-stripping rule as the trustee.
                                            SourceValue = GroupMember.Principal.DomainAndUsername

                                            If Not CType(FilterItem.Value, String).Contains("\") AndAlso CType(SourceValue, String).Contains("\") Then
                                                SourceValue = CType(SourceValue, String).Substring(CType(SourceValue, String).IndexOf("\"c) + 1)
                                            End If
                                        ElseIf FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalSid Then
                                            SourceValue = GroupMember.Principal.SidString
                                        End If

                                        If String.Equals(CType(SourceValue, String), CStr(FilterItem.Value), StringComparison.OrdinalIgnoreCase) Then
                                            Return True
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        ' Reached when neither the trustee nor any member considered matched, or
                        ' when member checking is not requested.
                        Return False
                    End If
                Else
                    ' Other string targets need a whole-value match that ignores case. For
                    ' example, an object class of User equals a condition value of user.
                    Return String.Equals(CType(SourceValue, String), CType(FilterItem.Value, String), StringComparison.OrdinalIgnoreCase)
                End If
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.ApplyToType Then
                ' The condition value is a FilterApplyToValue. A SpecificClassOnly condition
                ' matches only when the entry's inheriting class has the same schema GUID as the
                ' filter's class.
                Dim FilterApplyTo As FilterApplyToValue = FilterItem.Value

                'If both objects match then if apply to is a specific class then make sure filter class and ACE class
                'are identical, otherwise return true
                If FilterApplyTo.ApplyTo = CType(SourceValue, PermissionEntry.ApplyToType) Then
                    If FilterApplyTo.ApplyTo = PermissionEntry.ApplyToType.SpecificClassOnly Then
                        If AdditionalSourceData Is Nothing Then
                            Return False
                        Else
                            ' An entry without an inheriting class cannot match a specific-class
                            ' condition.
                            Return CType(AdditionalSourceData, ADSchemaEntry).GUID = FilterApplyTo.SchemaEntry.GUID
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return FilterApplyTo.ApplyTo = CType(SourceValue, PermissionEntry.ApplyToType)
                End If
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.IndividualPermissionType Then
                'Permission check
                Dim ACE As PermissionEntry = SourceValue
                Dim PermissionSchemaEntry As ADSchemaEntry = AdditionalSourceData

                Dim AttrSchemaEntry As ADSchemaEntry = CType(FilterItem.Value, FilterPermissionValue).SchemaEntry

                'GenericAll rights set includes all object and attribute permissions so will automatically return permissions
                If FilterItem.Options <> FilterCondition.FilterOption.ExplicitOnly Then
                    'If permissions flags contain generic all then the ACE always matches the filter - unless only explicit matches are allowed
                    If ACE.ContainsPermission(ActiveDirectoryRights.GenericAll) Then Return True

                    'If ACE has read permissions on all properties and the filter checks for read permissions then it matches
                    If ACE.ContainsPermission(ActiveDirectoryRights.ReadProperty) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.ReadProperty) Then Return True

                    'If entry contains write and filter contains write then it matches
                    If ACE.ContainsPermission(ActiveDirectoryRights.WriteProperty) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.WriteProperty) Then Return True

                    'Same on validated writes
                    If ACE.ContainsPermission(ActiveDirectoryRights.Self) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.Self) Then Return True

                    'Same on Extended rights
                    If ACE.ContainsPermission(ActiveDirectoryRights.ExtendedRight) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.ExtendedRight) Then Return True

                    'If entry contains create child then include the entry if the filter contains create child
                    If ACE.ContainsPermission(ActiveDirectoryRights.CreateChild) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.CreateChild) Then Return True

                    If ACE.ContainsPermission(ActiveDirectoryRights.DeleteChild) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.DeleteChild) Then Return True
                End If

                'Make sure that the specific AD permission flags are specified in the ACE rather than it just matching as a result
                'of the more general GenericAll flag being present
                If PermissionEntry.ContainsPermission(ACE.RawPermissions, DirectCast(FilterItem.Value, FilterPermissionValue).AdRights) Then
                    If AttrSchemaEntry Is Nothing Then
                        ' A condition for a right on the whole object only matches entries that
                        ' are not limited to one attribute, class or right.
                        If PermissionSchemaEntry Is Nothing Then Return True

                        Return False
                    End If

                    If PermissionSchemaEntry Is Nothing Then
                        If AttrSchemaEntry Is Nothing Then Return True

                        'ACE applies to all attributes, which only counts as a match if explicit entries are not required
                        If FilterItem.Options = FilterCondition.FilterOption.ExplicitOnly Then Return False
                    End If

                    'If checking for a specific value then object being checked must have that same GUID
                    If PermissionSchemaEntry.GUID = AttrSchemaEntry.GUID Then
                        Return True
                    Else
                        'If the ACE applies to a property set then check whether the property set contains the attribute
                        If FilterItem.Options <> FilterCondition.FilterOption.ExplicitOnly AndAlso PermissionSchemaEntry.Type = ADSchemaEntry.SchemaEntryType.PropertySet Then
                            ' Property-set contents are fetched once per set GUID. On failure
                            ' Nothing is cached, so the error is raised once and the set is
                            ' treated as empty from then on.
                            If Not _PropertySetContentsCache.ContainsKey(PermissionSchemaEntry.GUID) Then
                                Try
                                    _PropertySetContentsCache.Add(PermissionSchemaEntry.GUID, ADSchemaEntry.GetPropertySetMembers(SchemaRoot, PermissionSchemaEntry.GUID))
                                Catch ex As Exception
                                    OnErrorEncountered("Error getting contents of property set with GUID " & PermissionSchemaEntry.GUID & " : " & ex.Message, ErrorDetails.ErrorType.Error, String.Empty)

                                    _PropertySetContentsCache.Add(PermissionSchemaEntry.GUID, Nothing)
                                End Try
                            End If

                            If _PropertySetContentsCache.ContainsKey(PermissionSchemaEntry.GUID) Then
                                If _PropertySetContentsCache(PermissionSchemaEntry.GUID) IsNot Nothing Then
                                    For Each Prop As ADSchemaEntry In _PropertySetContentsCache(PermissionSchemaEntry.GUID)
                                        ' Member GUIDs are compared ignoring case and skipped when
                                        ' empty, unlike the direct equality test on the two GUIDs
                                        ' above.
                                        If Not String.IsNullOrEmpty(Prop.GUID) AndAlso String.Equals(Prop.GUID, AttrSchemaEntry.GUID, StringComparison.OrdinalIgnoreCase) Then
                                            Log.WriteDebugEntry("Found attribute in property set so classing this as a match for the current filter condition")

                                            Return True
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

                'If the flag is not found in any of the checks then there is no match
                Return False
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.PrincipalClassType Then
                ' Compares the principal's account type, for example WindowsGroup against
                ' WindowsGroup.
                Return CType(SourceValue, DomainInfo.AdObjectType) = CType(FilterItem.Value, DomainInfo.AdObjectType)
            End If
        ElseIf FilterItem.Operator = FilterCondition.FilterOperator.DoesNotEqual Then
            'Does not equal operator
            If FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.BooleanType Then
                'Boolean values can be either "True" or "False"

                If FilterItem.Type = FilterCondition.FilterTargetType.PermissionIsPartOfDefaultPermissions Then
                    ' Value True here keeps entries missing from the class default; False keeps
                    ' entries present in it.
                    If CBool(FilterItem.Value) = True Then
                        'Filter is checking for permissions that are not in the default permissions so return true if the entry is not present
                        Return Not IsPermissionInDefaultPermissions(SourceValue, AdditionalSourceData, SchemaRoot, ExtRightsRoot, String.Empty)
                    Else
                        'Filter is checking for permissions that are in the default permissions so return true if the permission is present
                        Return IsPermissionInDefaultPermissions(SourceValue, AdditionalSourceData, SchemaRoot, ExtRightsRoot, String.Empty)
                    End If
                ElseIf FilterItem.Type = FilterCondition.FilterTargetType.PermissionIsPresentInParentAcl Then
                    ' Value True keeps entries absent from the parent ACL, so every entry of a
                    ' root result passes.
                    If CBool(FilterItem.Value) = True Then
                        'Filter is checking if permission is not present in parent ACL so look through parent ACL for entry
                        If AdditionalSourceData Is Nothing Then Return True

                        Dim ParentResult As ADObjectResult = AdditionalSourceData
                        If ParentResult.Acl Is Nothing Then Return True

                        For Each ParentPermissionEntry As PermissionEntry In ParentResult.Acl
                            If ParentPermissionEntry.IsEqualTo(SourceValue, True) Then
                                'Ignore inheritance flag when checking for presence in parent ACL
                                Return False
                            End If
                        Next

                        Return True
                    Else
                        'Filter is checking if permission is present in parent ACL
                        If AdditionalSourceData Is Nothing Then Return False

                        Dim ParentResult As ADObjectResult = AdditionalSourceData

                        If ParentResult.Acl Is Nothing Then Return True

                        For Each ParentPermissionEntry As PermissionEntry In ParentResult.Acl
                            If ParentPermissionEntry.IsEqualTo(SourceValue, True) Then
                                'Ignore inheritance flag when checking for presence in parent ACL
                                Return True
                            End If
                        Next

                        Return False
                    End If
                Else
                    'Standard boolean test
                    Return Not CType(SourceValue, Boolean) = CType(FilterItem.Value, Boolean)
                End If
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.StringType Then
                'String value check whether values are not the same
                If FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername OrElse FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalSid Then
                    If FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername AndAlso Not CType(FilterItem.Value, String).Contains("\") AndAlso CType(SourceValue, String).Contains("\") Then
                        SourceValue = CType(SourceValue, String).Substring(CType(SourceValue, String).IndexOf("\"c) + 1)
                    End If

                    ' An exact trustee match means the entry does name the account, so the
                    ' condition fails.
                    If String.Equals(CType(SourceValue, String), CStr(FilterItem.Value), StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    Else
                        'Check group members if the filter option asks for it
                        If FilterItem.Options = FilterCondition.FilterOption.CheckDirectGroupMembers OrElse FilterItem.Options = FilterCondition.FilterOption.CheckAllGroupMembers Then
                            Dim Principal As PrincipalDetails = AdditionalSourceData

                            If Principal.SidObject.IsWellKnown(WellKnownSidType.WorldSid) OrElse Principal.SidObject.IsWellKnown(WellKnownSidType.AuthenticatedUserSid) Then
                                'Everyone and Authenticated Users include any account so the entry always contains the username
                                Return False
                            Else
                                'Checking group members
                                For Each GroupMember As GroupMember In Principal.GroupMembers
                                    If FilterItem.Options = FilterCondition.FilterOption.CheckAllGroupMembers OrElse (FilterItem.Options = FilterCondition.FilterOption.CheckDirectGroupMembers AndAlso (GroupMember.MembershipType = GroupMember.GroupMembershipType.Direct OrElse GroupMember.MembershipType = GroupMember.GroupMembershipType.Primary)) Then
                                        'Either all group members are being checked, in which case any membership type is fine, or
                                        'only direct members are being checked, in which case membership type must be direct or primary

                                        If FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername Then
                                            SourceValue = GroupMember.Principal.DomainAndUsername

                                            If Not CType(FilterItem.Value, String).Contains("\") AndAlso CType(SourceValue, String).Contains("\") Then
                                                SourceValue = CType(SourceValue, String).Substring(CType(SourceValue, String).IndexOf("\"c) + 1)
                                            End If
                                        ElseIf FilterItem.Type = FilterCondition.FilterTargetType.PermissionPrincipalSid Then
                                            SourceValue = GroupMember.Principal.SidString
                                        End If

                                        If String.Equals(CType(SourceValue, String), CStr(FilterItem.Value), StringComparison.OrdinalIgnoreCase) Then
                                            Return False
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        ' Reached when neither the trustee nor any member considered matched, so
                        ' the entry does not name the account.
                        Return True
                    End If
                Else
                    ' Inverse of the whole-value, case-insensitive comparison used by Equals.
                    Return Not String.Equals(CType(SourceValue, String), CType(FilterItem.Value, String), StringComparison.OrdinalIgnoreCase)
                End If
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.ApplyToType Then
                ' A SpecificClassOnly entry passes when its inheriting class GUID differs from the
                ' filter's class, or when it has no inheriting class.
                Dim FilterApplyTo As FilterApplyToValue = FilterItem.Value

                'If both objects match then if apply to is a specific class then make sure filter class and ACE class
                'are different, otherwise return false
                If FilterApplyTo.ApplyTo = CType(SourceValue, PermissionEntry.ApplyToType) Then
                    If FilterApplyTo.ApplyTo = PermissionEntry.ApplyToType.SpecificClassOnly Then
                        If AdditionalSourceData Is Nothing Then
                            Return True
                        Else
                            Return Not CType(AdditionalSourceData, ADSchemaEntry).GUID = FilterApplyTo.SchemaEntry.GUID
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return Not FilterApplyTo.ApplyTo = CType(SourceValue, PermissionEntry.ApplyToType)
                End If
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.IndividualPermissionType Then
                'Permission check on DOES NOT EQUAL case, which is the inverse of the EQUALS check
                Dim ACE As PermissionEntry = SourceValue
                Dim PermissionSchemaEntry As ADSchemaEntry = AdditionalSourceData

                Dim AttrSchemaEntry As ADSchemaEntry = CType(FilterItem.Value, FilterPermissionValue).SchemaEntry

                'GenericAll rights set includes all object and attribute permissions so will automatically return permissions
                If FilterItem.Options <> FilterCondition.FilterOption.ExplicitOnly Then
                    'If permissions flags contain generic all then the ACE always contains the permission, so return false - unless only explicit matches are allowed
                    If ACE.ContainsPermission(ActiveDirectoryRights.GenericAll) Then Return False

                    'If ACE has read permissions on all properties and the filter checks for read permissions then it contains the permission
                    If ACE.ContainsPermission(ActiveDirectoryRights.ReadProperty) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.ReadProperty) Then Return False

                    'If entry contains write and filter contains write then it contains the permission
                    If ACE.ContainsPermission(ActiveDirectoryRights.WriteProperty) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.WriteProperty) Then Return False

                    'Same on validated writes
                    If ACE.ContainsPermission(ActiveDirectoryRights.Self) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.Self) Then Return False

                    'Same on Extended rights
                    If ACE.ContainsPermission(ActiveDirectoryRights.ExtendedRight) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.ExtendedRight) Then Return False

                    'Same on create child
                    If ACE.ContainsPermission(ActiveDirectoryRights.CreateChild) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.CreateChild) Then Return False

                    If ACE.ContainsPermission(ActiveDirectoryRights.DeleteChild) AndAlso ACE.Target Is Nothing AndAlso PermissionEntry.ContainsPermission(CType(FilterItem.Value, FilterPermissionValue).AdRights, ActiveDirectoryRights.DeleteChild) Then Return False
                End If

                'Make sure that the specific AD permission flags are specified in the ACE rather than it just matching as a result
                'of the more general GenericAll flag being present
                If PermissionEntry.ContainsPermission(ACE.RawPermissions, DirectCast(FilterItem.Value, FilterPermissionValue).AdRights) Then
                    If AttrSchemaEntry Is Nothing Then
                        If PermissionSchemaEntry Is Nothing Then Return False

                        Return True
                    End If

                    If PermissionSchemaEntry Is Nothing Then
                        If AttrSchemaEntry Is Nothing Then Return False

                        'ACE applies to all attributes, which only counts as a match if explicit entries are not required
                        If FilterItem.Options = FilterCondition.FilterOption.ExplicitOnly Then Return True
                    End If

                    'If checking for a specific value then object being checked must have that same GUID
                    If PermissionSchemaEntry.GUID = AttrSchemaEntry.GUID Then
                        Return False
                    Else
                        'If the ACE applies to a property set then check whether the property set contains the attribute
                        If FilterItem.Options <> FilterCondition.FilterOption.ExplicitOnly AndAlso PermissionSchemaEntry.Type = ADSchemaEntry.SchemaEntryType.PropertySet Then
                            ' Shares the property-set cache with the Equals branch, so a set
                            ' fetched for either operator is reused by the other.
                            If Not _PropertySetContentsCache.ContainsKey(PermissionSchemaEntry.GUID) Then
                                Try
                                    _PropertySetContentsCache.Add(PermissionSchemaEntry.GUID, ADSchemaEntry.GetPropertySetMembers(SchemaRoot, PermissionSchemaEntry.GUID))
                                Catch ex As Exception
                                    OnErrorEncountered("Error getting contents of property set with GUID " & PermissionSchemaEntry.GUID & " : " & ex.Message, ErrorDetails.ErrorType.Error, String.Empty)

                                    _PropertySetContentsCache.Add(PermissionSchemaEntry.GUID, Nothing)
                                End Try
                            End If

                            If _PropertySetContentsCache.ContainsKey(PermissionSchemaEntry.GUID) AndAlso _PropertySetContentsCache(PermissionSchemaEntry.GUID) IsNot Nothing Then
                                For Each Prop As ADSchemaEntry In _PropertySetContentsCache(PermissionSchemaEntry.GUID)
                                    If Not String.IsNullOrEmpty(Prop.GUID) AndAlso String.Equals(Prop.GUID, AttrSchemaEntry.GUID, StringComparison.OrdinalIgnoreCase) Then
                                        'The property set contains the attribute so the entry does contain the permission
                                        Return False
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                'If the flag is not found in any of the checks then the entry does not contain the permission
                Return True
            ElseIf FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.PrincipalClassType Then
                Return Not CType(SourceValue, DomainInfo.AdObjectType) = CType(FilterItem.Value, DomainInfo.AdObjectType)
            End If
        Else
            'String and date operators
            If FilterItem.Operator = FilterCondition.FilterOperator.StartsWith Then
                'Starts with operator (case insensitive)
                If SourceValue Is Nothing Then
                    Return False
                Else
                    ' Prefix and suffix tests ignore case ordinally. For example, a path starting
                    ' with dc= matches one beginning DC=.
                    Return CType(SourceValue, String).StartsWith(CType(FilterItem.Value, String), StringComparison.OrdinalIgnoreCase)
                End If
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.EndsWith Then
                'Ends with operator (case insensitive)
                Return CType(SourceValue, String).EndsWith(CType(FilterItem.Value, String), StringComparison.OrdinalIgnoreCase)
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.DoesNotStartWith Then
                'Does not start with operator (case insensitive)
                Return Not CType(SourceValue, String).StartsWith(CType(FilterItem.Value, String), StringComparison.OrdinalIgnoreCase)
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.DoesNotEndWith Then
                'Does not end with operator (case insensitive)
                Return Not CType(SourceValue, String).EndsWith(CType(FilterItem.Value, String), StringComparison.OrdinalIgnoreCase)
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.Contains Then
                'Contains operator (case insensitive)

                'If checking full ACL then check if any ACE matches condition
                If FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.PermissionEntryFromFullAclType Then
                    'If no ACL is available then no entry can match
                    If SourceValue IsNot Nothing Then
                        For Each ACE As PermissionEntry In CType(SourceValue, List(Of PermissionEntry))
                            ' FilterItem.Value is passed where a FilterCondition is expected and
                            ' converted implicitly, which is how an ObjectAcl condition reuses the
                            ' permission dispatcher.
                            If PermissionItemMatchesFilter(ACE, FilterItem.Value, AdditionalSourceData, SchemaRoot, ExtRightsRoot) Then Return True
                        Next
                    End If

                    Return False
                Else
                    ' This substring search ignores case using the current culture, unlike the
                    ' ordinal comparisons used elsewhere in this method.
                    Return CType(SourceValue, String).IndexOf(CType(FilterItem.Value, String), 0, StringComparison.CurrentCultureIgnoreCase) > -1
                End If
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.DoesNotContain Then
                'Does not contain operator (case insensitive)

                'If checking full ACL then check that no ACE matches condition
                If FilterItem.ExpectedValueType = FilterCondition.FilterExpectedValueType.PermissionEntryFromFullAclType Then
                    'If no ACL is available then no entry can match
                    If SourceValue IsNot Nothing Then
                        For Each ACE As PermissionEntry In CType(SourceValue, List(Of PermissionEntry))
                            If PermissionItemMatchesFilter(ACE, FilterItem.Value, AdditionalSourceData, SchemaRoot, ExtRightsRoot) Then Return False
                        Next
                    End If

                    Return True
                Else
                    Return Not CType(SourceValue, String).IndexOf(CType(FilterItem.Value, String), 0, StringComparison.CurrentCultureIgnoreCase) > -1
                End If
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.IsWithinLast Then
                'Is within last X days
                If CType(SourceValue, DateTime) = DateTime.MinValue Then
                    'If no date set on source then treat as though it doesn't match the filter condition
                    Log.WriteDebugEntry("No source date found so classing this as not matching the current filter condition")

                    Return False
                Else
                    ' The condition value is a number of days. With 30, a date 10 days ago is
                    ' later than now minus 30 days and matches, while a date 40 days ago does not.
                    Return CType(SourceValue, DateTime) > Now.Subtract(TimeSpan.FromDays(CInt(FilterItem.Value)))
                End If
            ElseIf FilterItem.Operator = FilterCondition.FilterOperator.IsNotWithinLast Then
                'Is not within last X days
                If CType(SourceValue, DateTime) = DateTime.MinValue Then
                    'If no date set on source then treat as though it doesn't match the filter condition
                    Log.WriteDebugEntry("No source date found so classing this as not matching the current filter condition")

                    Return False
                Else
                    ' The complement for dates that are set. An unset date fails both this
                    ' operator and IsWithinLast.
                    Return CType(SourceValue, DateTime) <= Now.Subtract(TimeSpan.FromDays(CInt(FilterItem.Value)))
                End If
            End If
        End If

        'If no operator matched then the condition is treated as met
        Return True
    End Function

    ''' <summary>
    ''' Checks whether an entry equals one generated from the class's defaultSecurityDescriptor. The
    ''' two must have the same trustee SID, raw rights, ApplyTo value and direct-children flag, then
    ''' the same inheriting class for SpecificClassOnly, and the same Target GUID or no Target on
    ''' either side. The inheritance flag is not compared. Callers here pass an empty path, so
    ''' errors raised during the lookup carry no object path.
    ''' </summary>
    Private Function IsPermissionInDefaultPermissions(ByVal Permission As PermissionEntry, ByVal ADObjectClassName As String, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry, ByVal CurrentLdapPath As String) As Boolean
        Dim DefaultPermissions As List(Of PermissionEntry) = GetDefaultPermissions(ADObjectClassName, SchemaRoot, ExtRightsRoot, CurrentLdapPath)

        If DefaultPermissions IsNot Nothing Then
            For Each DefaultPermissionEntry As PermissionEntry In DefaultPermissions
                'Check each default permission entry to see if it matches the current permission
                '(if there is a match return true)
                If Permission.Principal.SidString = DefaultPermissionEntry.Principal.SidString AndAlso _
                    Permission.RawPermissions = DefaultPermissionEntry.RawPermissions AndAlso _
                    Permission.ApplyTo = DefaultPermissionEntry.ApplyTo AndAlso _
                    Permission.ApplyToDirectChildrenOnly = DefaultPermissionEntry.ApplyToDirectChildrenOnly Then

                    'If the entry applies to a specific class then the classes must be the same
                    If Permission.ApplyTo = PermissionEntry.ApplyToType.SpecificClassOnly Then
                        ' An entry with an inheriting class never equals one without it, in either
                        ' direction.
                        If Permission.ChildClassInheriting Is Nothing AndAlso DefaultPermissionEntry.ChildClassInheriting IsNot Nothing Then Continue For

                        If DefaultPermissionEntry.ChildClassInheriting Is Nothing AndAlso Permission.ChildClassInheriting IsNot Nothing Then Continue For

                        If Not Permission.ChildClassInheriting.GUID = DefaultPermissionEntry.ChildClassInheriting.GUID Then Continue For
                    End If

                    'Compare individual object targets (if present)
                    If Permission.Target Is Nothing AndAlso DefaultPermissionEntry.Target IsNot Nothing Then
                        Continue For
                    ElseIf DefaultPermissionEntry.Target Is Nothing AndAlso Permission.Target IsNot Nothing Then
                        Continue For
                    Else
                        ' When neither entry has a Target, both apply to the whole object, and
                        ' that counts as equal.
                        If Permission.Target Is Nothing AndAlso DefaultPermissionEntry.Target Is Nothing Then Return True

                        ' Target GUID equality is sufficient; display names and entry types are
                        ' not compared.
                        If Permission.Target.GUID = DefaultPermissionEntry.Target.GUID Then Return True
                    End If
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Finds the classSchema object whose lDAPDisplayName is the class name, parses its
    ''' defaultSecurityDescriptor SDDL and converts each access rule with PopulateBasicRuleDetails.
    ''' Trustee SIDs are recorded but not resolved to names, because comparisons are done by SID.
    ''' The list is cached per class name even when it is empty or partial because of an error.
    ''' </summary>
    Private Function GetDefaultPermissions(ByVal ClassName As String, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry, ByVal CurrentLdapPath As String) As List(Of PermissionEntry)
        Dim ReturnList As New List(Of PermissionEntry)

        Try
            ' The cached list itself is returned, so it is shared by every caller for that class.
            If _DefaultPermissionsCache.ContainsKey(ClassName) Then Return _DefaultPermissionsCache(ClassName)

            Using DirectorySearcher As New DirectorySearcher(SchemaRoot)
                ' Setting PageSize makes the searcher request paged results, so large result sets
                ' are not cut off at the server's size limit. The other schema searches in this
                ' class use the same setting.
                DirectorySearcher.PageSize = 1000
                DirectorySearcher.Filter = "(&(objectClass=classSchema)(lDAPDisplayName=" & ClassName & "))"
                DirectorySearcher.PropertiesToLoad.Add("defaultSecurityDescriptor")

                Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll
                    ' Zero or several matching classes leave the list empty, which is then cached.
                    If SearchResults IsNot Nothing AndAlso SearchResults.Count = 1 Then
                        If SearchResults(0).Properties.Contains("defaultSecurityDescriptor") Then
                            Dim DefaultRuleSet As New ActiveDirectorySecurity
                            Dim DefaultSddl As String = CStr(SearchResults(0).Properties("defaultSecurityDescriptor")(0))
                            ' Only the access section, the DACL, is applied from the SDDL; any
                            ' owner or group it contains is ignored.
                            DefaultRuleSet.SetSecurityDescriptorSddlForm(DefaultSddl, AccessControlSections.Access)

                            ' Explicit and inherited rules are both returned, with each trustee
                            ' given as a SID rather than a name.
                            For Each ACE As ActiveDirectoryAccessRule In DefaultRuleSet.GetAccessRules(True, True, GetType(SecurityIdentifier))
                                Dim NewAce As New PermissionEntry
                                NewAce.Principal.SidString = ACE.IdentityReference.Value

                                PopulateBasicRuleDetails(NewAce, ACE, SchemaRoot, ExtRightsRoot, CurrentLdapPath)

                                ReturnList.Add(NewAce)
                            Next
                        End If
                    Else
                        Log.WriteDebugEntry("Cannot get default permissions: No class found in schema with lDAPDisplayName of " & ClassName & " (or more than one found)")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log.WriteDebugEntry("Error getting default permissions for " & ClassName & " : " & ex.Message)

            OnErrorEncountered("Error getting default permissions from AD schema class " & ClassName & " : " & ex.Message, ErrorDetails.ErrorType.Error, CurrentLdapPath)
        End Try

        If Not _DefaultPermissionsCache.ContainsKey(ClassName) Then
            ' Caching after the Try means a failed search is stored as an empty or partial list,
            ' and later calls for the same class skip the search.
            _DefaultPermissionsCache.Add(ClassName, ReturnList)
        End If

        Return ReturnList
    End Function

    ''' <summary>
    ''' Converts one ActiveDirectoryAccessRule into PermissionEntry fields: the rights, allow or
    ''' deny, the inherited flag, ApplyTo from InheritanceType and InheritedObjectType, and Target
    ''' from ObjectType. The schema lookups it triggers go through the GUID caches, so each repeated
    ''' GUID costs one search per run.
    ''' </summary>
    Private Sub PopulateBasicRuleDetails(ByVal ACE As PermissionEntry, ByVal Rule As ActiveDirectoryAccessRule, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry, ByVal CurrentLdapPath As String)
        ' RawPermissionsInt stores the rule's rights after
        ' GenericPermissionsMapper.MapGenericRights, and later checks such as ContainsPermission
        ' work on this stored value.
        ACE.RawPermissionsInt = CInt(GenericPermissionsMapper.MapGenericRights(Rule.ActiveDirectoryRights))
        ACE.IsInherited = Rule.IsInherited
        ACE.AllowOrDeny = (Rule.AccessControlType = AccessControlType.Allow)

        ' Children and SelfAndChildren limit propagation to one level down, which
        ' ApplyToDirectChildrenOnly records.
        ACE.ApplyToDirectChildrenOnly = (Rule.InheritanceType = ActiveDirectorySecurityInheritance.Children OrElse Rule.InheritanceType = ActiveDirectorySecurityInheritance.SelfAndChildren)

        ' Mapping examples: All with an inherited object type becomes
        ' ThisObjectAndSpecificChildClass; Children with one becomes SpecificClassOnly;
        ' Descendents without one becomes ChildrenOnly; None becomes ThisObjectOnly.
        If Not Rule.InheritedObjectType = Guid.Empty Then
            'Permission applies to a specific child class
            'If inheritance type also includes the object itself then it applies to the current object too
            If Rule.InheritanceType = ActiveDirectorySecurityInheritance.All OrElse Rule.InheritanceType = ActiveDirectorySecurityInheritance.SelfAndChildren Then
                ACE.ApplyTo = PermissionEntry.ApplyToType.ThisObjectAndSpecificChildClass
            Else
                ACE.ApplyTo = PermissionEntry.ApplyToType.SpecificClassOnly
            End If

            ' Resolved through _ClassCache, so each inheriting class GUID is searched once per
            ' run.
            ACE.ChildClassInheriting = GetClassFromSchemaGuid(Rule.InheritedObjectType.ToString, SchemaRoot, CurrentLdapPath)
        Else
            'If inheritance type also includes the object itself then it applies to the current object too
            If Rule.InheritanceType = ActiveDirectorySecurityInheritance.All OrElse Rule.InheritanceType = ActiveDirectorySecurityInheritance.SelfAndChildren Then
                ACE.ApplyTo = PermissionEntry.ApplyToType.ThisObjectAndAllChildren
            Else
                If Rule.InheritanceType = ActiveDirectorySecurityInheritance.None Then
                    ACE.ApplyTo = PermissionEntry.ApplyToType.ThisObjectOnly
                ElseIf Rule.InheritanceType = ActiveDirectorySecurityInheritance.Children OrElse Rule.InheritanceType = ActiveDirectorySecurityInheritance.Descendents Then
                    ACE.ApplyTo = PermissionEntry.ApplyToType.ChildrenOnly
                End If
            End If
        End If

        ' ObjectType names what the rights apply to, and the rights decide which container is
        ' searched for that GUID. Property rights point at an attribute or property set, child
        ' rights at a class, and extended rights or validated writes at a control access right.
        If Not Rule.ObjectType = Guid.Empty Then
            'Work out what the object type GUID refers to
            If Not ACE.ContainsPermission(ActiveDirectoryRights.GenericAll) Then
                'If containing read or write then process the target as an individual attribute
                If ACE.ContainsPermission(ActiveDirectoryRights.ReadProperty) OrElse ACE.ContainsPermission(ActiveDirectoryRights.WriteProperty) Then
                    ACE.Target = GetAttributeFromGuid(Rule.ObjectType.ToString, SchemaRoot, ExtRightsRoot, CurrentLdapPath)
                ElseIf ACE.ContainsPermission(ActiveDirectoryRights.CreateChild) OrElse ACE.ContainsPermission(ActiveDirectoryRights.DeleteChild) Then
                    ' Create and delete child rights name the class of child that may be created
                    ' or deleted.
                    ACE.Target = GetClassFromSchemaGuid(Rule.ObjectType.ToString, SchemaRoot, CurrentLdapPath)
                ElseIf ACE.ContainsPermission(ActiveDirectoryRights.ExtendedRight) OrElse ACE.ContainsPermission(ActiveDirectoryRights.Self) Then
                    ' GetAttributeFromGuid searches attributeSchema first and then falls back to
                    ' the extended rights container, where control access rights are found.
                    ACE.Target = GetAttributeFromGuid(Rule.ObjectType.ToString, SchemaRoot, ExtRightsRoot, CurrentLdapPath)
                End If
            Else
                'Assume this is a "general" GenericAll rule on the target object
                ACE.ApplyTo = ApplyToType.SpecificClassOnly
                'Class target
                ACE.Target = GetClassFromSchemaGuid(Rule.ObjectType.ToString, SchemaRoot, CurrentLdapPath)
                'This target is actually the child object inheriting the rule as well
                ACE.ChildClassInheriting = ACE.Target
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one PermissionEntry per access rule to ADObject.ACL, resolving the trustee first,
    ''' with direct members when the report asks for them, and then the rule details. A failing SID
    ''' lookup still keeps the entry with the principal data set so far. A failing rule conversion
    ''' drops only that entry. Cancellation stops the loop and leaves a partial ACL.
    ''' </summary>
    Private Function GetPermissions(ByVal ADObject As ADObjectResult, ByVal DESecurity As ActiveDirectorySecurity, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry) As Boolean
        'Loop through access control entries and extract the permissions

        Try
            Log.WriteDebugEntry("Getting access control rules for " & ADObject.DistinguishedName)

            ' Explicit and inherited rules are both read, each trustee as a SID.
            For Each ADObjectRule As ActiveDirectoryAccessRule In DESecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))
                If Cancelled Then Return False

                Try
                    Dim ACE As New PermissionEntry

                    ACE.Principal = New PrincipalDetails With {.SidString = ADObjectRule.IdentityReference.Value}
                    Try
                        ' Each entry gets a fresh nesting list, so group-loop detection covers
                        ' only one trustee's membership expansion. The call may replace
                        ' ACE.Principal with a cached or newly built instance.
                        LookupSidDetails(ACE, ADObject.DistinguishedName, _CurrentSettings.GetDirectMembers, New List(Of String))
                    Catch ex As Exception
                        OnErrorEncountered("Error looking up details for SID " & ACE.Principal.SidString, ErrorDetails.ErrorType.Error, ADObject.DistinguishedName)
                    End Try

                    PopulateBasicRuleDetails(ACE, ADObjectRule, SchemaRoot, ExtRightsRoot, ADObject.DistinguishedName)

                    ' The entry is added even when its SID could not be resolved; it then shows
                    ' the SID string as its name.
                    ADObject.ACL.Add(ACE)
                Catch ex As Exception
                    Log.WriteDebugEntry("Error processing access control entry for " & ADObjectRule.IdentityReference.Value & " on object " & ADObject.DistinguishedName & " : " & ex.Message)

                    OnErrorEncountered("Error processing permission entry for " & ADObjectRule.IdentityReference.Value & " : " & ex.Message, ErrorDetails.ErrorType.Error, ADObject.DistinguishedName)
                End Try

                'Throttle the CPU if appropriate (throttling can take place for each ACE)
                If ThrottleCpu Then Thread.Sleep(50)
            Next
        Catch ex As Exception
            OnErrorEncountered("Error getting permissions ACL: " & ex.Message, ErrorDetails.ErrorType.Error, ADObject.DistinguishedName)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Resolves a GUID that may name an attribute, an extended right or a property set. The
    ''' attribute and extended-right caches are checked first, then attributeSchema by schemaIDGUID,
    ''' then the extended rights container. When the attribute search finds nothing, the
    ''' extended-right entry is returned unless its DisplayName equals the GUID string, in which
    ''' case the bare attribute entry is cached and returned.
    ''' </summary>
    Private Function GetAttributeFromGuid(ByVal GUID As String, ByVal SchemaRoot As DirectoryEntry, ByVal ExtRightsRoot As DirectoryEntry, ByVal CurrentLdapPath As String) As ADSchemaEntry
        'Look up AD schema entry from GUID specified
        If _AttributeCache.ContainsKey(GUID) Then Return _AttributeCache(GUID)

        ' A GUID already resolved as an extended right is answered from that cache without a new
        ' attribute search.
        If _ExtendedRightsCache.ContainsKey(GUID) Then
            'The GUID has already been found as an extended right
            Return _ExtendedRightsCache(GUID)
        End If

        'If not found in cache then try and look up and add
        Dim ADAttribute As New ADSchemaEntry
        ADAttribute.Type = ADSchemaEntry.SchemaEntryType.Attribute
        ADAttribute.GUID = GUID

        'Normal attribute search filter
        Dim LdapFilter As String = "(&(objectClass=attributeSchema)(schemaIDGUID=" & DomainSearcher.GetGuidLdapQuery(GUID) & "))"
        Dim FoundResult As Boolean = False

        Try
            Using DirectorySearcher As New DirectorySearcher(SchemaRoot)
                DirectorySearcher.PageSize = 1000
                DirectorySearcher.Filter = LdapFilter

                DirectorySearcher.PropertiesToLoad.Add("lDAPDisplayName")

                Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll
                    If SearchResults IsNot Nothing AndAlso SearchResults.Count = 1 Then
                        FoundResult = True

                        If SearchResults(0).Properties.Contains("lDAPDisplayName") Then ADAttribute.DisplayName = CStr(SearchResults(0).Properties("lDAPDisplayName")(0))
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log.WriteDebugEntry("Error looking up attribute name for GUID " & GUID & " : " & ex.Message)

            OnErrorEncountered("Error translating GUID " & GUID & " to property name: " & ex.Message.Trim & " - This error message will not be shown again for this GUID", ErrorDetails.ErrorType.Warning, CurrentLdapPath)
        End Try

        ' Only an attribute that was found is cached here. An extended-right result is cached by
        ' GetExtendedRightFromGuid and is read by the second check at the top of this method.
        If FoundResult Then
            _AttributeCache.Add(GUID, ADAttribute)
            Return ADAttribute
        Else
            'If we can't find an attribute then the GUID may belong to an extended right or property set
            Dim ExtendedRight As ADSchemaEntry = GetExtendedRightFromGuid(GUID, ExtRightsRoot, CurrentLdapPath)

            If ExtendedRight.DisplayName = ADAttribute.GUID Then
                _AttributeCache.Add(GUID, ADAttribute)

                Return ADAttribute
            Else
                Return ExtendedRight
            End If
        End If
    End Function

    ''' <summary>
    ''' Searches controlAccessRight objects for the GUID and takes the display name and, through
    ''' validAccesses, the entry type. Every outcome is cached, so each warning about a GUID appears
    ''' once per run.
    ''' </summary>
    Private Function GetExtendedRightFromGuid(ByVal GUID As String, ByVal ExtRightsRoot As DirectoryEntry, ByVal CurrentLdapPath As String) As ADSchemaEntry
        'Look up schema entry from GUID specified
        If _ExtendedRightsCache.ContainsKey(GUID) Then Return _ExtendedRightsCache(GUID)

        Dim ExtendedRight As New ADSchemaEntry
        ExtendedRight.Type = ADSchemaEntry.SchemaEntryType.ExtendedRight
        ExtendedRight.GUID = GUID

        'Search the extended rights container
        Dim ExtRightsLdapFilter As String = "(&(objectClass=controlAccessRight)(rightsGuid=" & GUID & "))"
        Dim FoundResult As Boolean = False

        Try
            Using DirectorySearcher As New DirectorySearcher(ExtRightsRoot)
                DirectorySearcher.PageSize = 1000
                DirectorySearcher.Filter = ExtRightsLdapFilter
                DirectorySearcher.PropertiesToLoad.Add("displayName")
                DirectorySearcher.PropertiesToLoad.Add("validAccesses")

                Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll
                    If SearchResults IsNot Nothing AndAlso SearchResults.Count = 1 Then
                        FoundResult = True

                        If SearchResults(0).Properties.Contains("displayName") Then ExtendedRight.DisplayName = CStr(SearchResults(0).Properties("displayName")(0))

                        If SearchResults(0).Properties.Contains("validAccesses") Then
                            ' validAccesses, when present, decides the stored type in place of
                            ' ExtendedRight.
                            ExtendedRight.Type = ADSchemaEntry.GetSchemaEntryTypeFromValidAccesses(CInt(SearchResults(0).Properties("validAccesses")(0)))
                        End If
                    Else
                        Log.WriteDebugEntry("Error looking up extended right name for GUID " & GUID & " : No extended right with rightsGuid " & GUID & " could be found (or more than one entry was found)")

                        OnErrorEncountered("Error translating GUID " & GUID & " to extended right type: No extended right with the " & GUID & " could be found. This error message will not be shown again for this GUID", ErrorDetails.ErrorType.Warning, CurrentLdapPath)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log.WriteDebugEntry("Error looking up extended right name for GUID " & GUID & " : " & ex.Message)

            OnErrorEncountered("Error translating GUID " & GUID & " to extended right name: " & ex.Message, ErrorDetails.ErrorType.Warning, CurrentLdapPath)
        End Try

        _ExtendedRightsCache.Add(GUID, ExtendedRight)

        Return ExtendedRight
    End Function

    ''' <summary>
    ''' Resolves a class schemaIDGUID to its lDAPDisplayName. The entry is cached whether or not the
    ''' search succeeds, so an unknown GUID yields a class entry without a display name and a single
    ''' warning per run.
    ''' </summary>
    Private Function GetClassFromSchemaGuid(ByVal GUID As String, ByVal SchemaRoot As DirectoryEntry, ByVal CurrentLdapPath As String) As ADSchemaEntry
        'Look up AD class schema entry from GUID specified
        If _ClassCache.ContainsKey(GUID) Then Return _ClassCache(GUID)

        Dim ADClass As New ADSchemaEntry
        ADClass.Type = ADSchemaEntry.SchemaEntryType.Class
        ADClass.GUID = GUID

        'Class search filter
        Dim LdapFilter As String = "(&(objectClass=classSchema)(schemaIDGUID=" & DomainSearcher.GetGuidLdapQuery(GUID) & "))"

        Try
            Using DirectorySearcher As New DirectorySearcher(SchemaRoot)
                DirectorySearcher.PageSize = 1000
                DirectorySearcher.Filter = LdapFilter

                DirectorySearcher.PropertiesToLoad.Add("lDAPDisplayName")

                Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll
                    If SearchResults IsNot Nothing AndAlso SearchResults.Count = 1 Then
                        If SearchResults(0).Properties.Contains("lDAPDisplayName") Then ADClass.DisplayName = CStr(SearchResults(0).Properties("lDAPDisplayName")(0))
                    Else
                        Log.WriteDebugEntry("Error looking up class name for GUID " & GUID & " : No class with schemaIDGUID " & GUID & " could be found (or more than one entry was found)")

                        OnErrorEncountered("Error translating GUID " & GUID & " to object type: No class with the " & GUID & " could be found in the schema. This error message will not be shown again for this GUID", ErrorDetails.ErrorType.Warning, CurrentLdapPath)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log.WriteDebugEntry("Error looking up class name for GUID " & GUID & " : " & ex.Message)

            OnErrorEncountered("Error translating GUID " & GUID & " to object type: " & ex.Message, ErrorDetails.ErrorType.Warning, CurrentLdapPath)
        End Try

        _ClassCache.Add(GUID, ADClass)

        ' Returns the cached instance, so every entry with this class GUID shares one object.
        Return _ClassCache(GUID)
    End Function

    ''' <summary>
    ''' Fills CurrentPermissionEntry.Principal for its SID. It tries the cache, then native
    ''' translation against _LdapServer, then translation on the local machine if the server
    ''' returned a Win32 error, then GetPrincipalDetails for domain data. The Principal object may
    ''' be replaced with a cached or newly built instance, so callers must read it back from the
    ''' entry. NestedGroupMemberSids is shared down the group-expansion recursion so that membership
    ''' loops end.
    ''' </summary>
    Private Sub LookupSidDetails(ByVal CurrentPermissionEntry As PermissionEntry, ByVal LdapPath As String, ByVal GetGroupMembers As Boolean, ByVal NestedGroupMemberSids As List(Of String))
        'If the principal details have been cached for this sid then use the entry in the cache
        If CachePrincipalDetails AndAlso _PrincipalDetailsCache.ContainsKey(CurrentPermissionEntry.Principal.SidString) Then
            ' The cached instance is assigned by reference, so every entry resolved from the cache
            ' holds the same PrincipalDetails object.
            CurrentPermissionEntry.Principal = _PrincipalDetailsCache(CurrentPermissionEntry.Principal.SidString)

            Log.WriteDebugEntry("SID " & CurrentPermissionEntry.Principal.SidString & " was translated to principal name " & CurrentPermissionEntry.Principal.PrincipalName & " (found in principal details cache)")

            Exit Sub
        End If

        Log.WriteDebugEntry("SID " & CurrentPermissionEntry.Principal.SidString & " was not found in cache, attempting lookup...")

        'If not found in cache then try and look up
        CurrentPermissionEntry.Principal.NameCannotBeResolved = True

        'First try lookup on the LDAP server
        Dim SidDetails As NativeSecurity.SecurityPrincipalInfo = Nothing
        Dim ReturnCode As Integer = 0

        Try
            ' A malformed SID string makes the SecurityIdentifier constructor throw, which lands
            ' in the general catch and skips the local retry.
            SidDetails = NativeSecurity.TranslateSidToPrincipal(New SecurityIdentifier(CurrentPermissionEntry.Principal.SidString), _LdapServer)
            CurrentPermissionEntry.Principal.NameCannotBeResolved = False
        Catch ex As ComponentModel.Win32Exception
            ' Only a Win32 error sets a return code and so triggers the local-machine retry; other
            ' exceptions leave the SID unresolved.
            ReturnCode = ex.NativeErrorCode
            Log.WriteDebugEntry("Error encountered whilst translating SID on LDAP server " & _LdapServer & " : " & ex.Message & " (error code " & CStr(ex.NativeErrorCode) & "). SID being translated: " & CurrentPermissionEntry.Principal.SidString & " . Encountered in ACL for object: " & LdapPath & " - this error will not be shown again for this SID")

            OnErrorEncountered("Failed to translate SID " & CurrentPermissionEntry.Principal.SidString & " to NT account name (via " & _LdapServer & ") : " & ex.Message.Trim & " - Will attempt SID lookup on local computer", ErrorDetails.ErrorType.Warning, LdapPath)
        Catch ex As Exception
            Log.WriteDebugEntry("Failed to translate " & CurrentPermissionEntry.Principal.SidString & " to principal name: " & ex.Message.Trim & " - Encountered in ACL for object: " & LdapPath & " - this error will not be shown again for this SID")

            OnErrorEncountered("Failed to translate " & CurrentPermissionEntry.Principal.SidString & " to NT account name: " & ex.Message.Trim & " - this error will not be shown again for this SID", ErrorDetails.ErrorType.Warning, LdapPath)
        End Try

        'If the lookup on the LDAP server returned an error code then try a lookup on the local machine
        If ReturnCode <> 0 Then
            Log.WriteDebugEntry("Attempting SID lookup on local machine...")

            Try
                ' Without a server argument the translation runs on the local computer.
                SidDetails = NativeSecurity.TranslateSidToPrincipal(New SecurityIdentifier(CurrentPermissionEntry.Principal.SidString))
                CurrentPermissionEntry.Principal.NameCannotBeResolved = False
            Catch ex As Exception
                Log.WriteDebugEntry("Failed to translate " & CurrentPermissionEntry.Principal.SidString & " to principal name on local machine: " & ex.Message.Trim & " - Encountered in ACL for object: " & LdapPath & " - this error will not be shown again for this SID")

                OnErrorEncountered("Failed to translate SID " & CurrentPermissionEntry.Principal.SidString & " to NT account name on local machine: " & ex.Message.Trim & " - this error will not be shown again for this SID", ErrorDetails.ErrorType.Warning, LdapPath)
            End Try
        End If

        If Not CurrentPermissionEntry.Principal.NameCannotBeResolved Then
            'SID lookup succeeded so now get principal details
            Log.WriteDebugEntry("SID lookup successful. SID = " & SidDetails.Sid.Value & ", Name = " & SidDetails.Domain & "\" & SidDetails.Name & ", Type = " & SidDetails.Type.ToString)

            'Now see if we can get domain, display name and type (class) of principal
            Dim NewPrincipal As PrincipalDetails = Nothing

            Try
                ' Members are collected only when GetGroupMembers is True or the filter flags
                ' require them.
                NewPrincipal = GetPrincipalDetails(SidDetails, LdapPath, GetGroupMembers, NestedGroupMemberSids)
            Catch ex As Exception
                Log.WriteDebugEntry("Failed to get additional details for " & CurrentPermissionEntry.Principal.SidString & " : " & ex.Message.Trim)

                OnErrorEncountered("Failed to get additional details for " & CurrentPermissionEntry.Principal.SidString & " : " & ex.Message.Trim, ErrorDetails.ErrorType.Warning, LdapPath)
            End Try

            If NewPrincipal IsNot Nothing Then
                CurrentPermissionEntry.Principal = NewPrincipal
            Else
                'Otherwise use account name lookup information
                If Not String.IsNullOrEmpty(SidDetails.Domain) Then
                    CurrentPermissionEntry.Principal.PrincipalName = SidDetails.Domain & "\" & SidDetails.Name
                Else
                    CurrentPermissionEntry.Principal.PrincipalName = SidDetails.Name
                End If
                CurrentPermissionEntry.Principal.DisplayName = CurrentPermissionEntry.Principal.PrincipalName
            End If
        Else
            ' Unresolved SIDs show the SID string as both the principal name and the display name,
            ' with type Unknown.
            CurrentPermissionEntry.Principal.PrincipalName = CurrentPermissionEntry.Principal.SidString
            CurrentPermissionEntry.Principal.DisplayName = CurrentPermissionEntry.Principal.SidString
            CurrentPermissionEntry.Principal.Type = DomainInfo.AdObjectType.Unknown

            Log.WriteDebugEntry("Can't get principal details for SID " & CurrentPermissionEntry.Principal.SidString & " as the SID could not be resolved to a security principal name")
        End If

        'Add principal to cache, unless group members are needed and were not collected for this principal
        If CachePrincipalDetails Then
            ' Caching is skipped when members may be needed but were not collected by this lookup,
            ' so a later lookup that does collect them is not served a principal without members.
            ' For example, with direct members requested, an owner lookup (GetGroupMembers False)
            ' is not cached, while the ACE lookup for the same SID is.
            If (Not _CurrentSettings.GetDirectMembers AndAlso Not _FilterContainsGroupMembershipQuery) OrElse GetGroupMembers Then
                If Not _PrincipalDetailsCache.ContainsKey(CurrentPermissionEntry.Principal.SidString) Then
                    _PrincipalDetailsCache.Add(CurrentPermissionEntry.Principal.SidString, CurrentPermissionEntry.Principal)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new PrincipalDetails from the native translation. For built-in (S-1-5-32-) and
    ''' domain (S-1-5-21-) SIDs, when display names or members are wanted, it then searches the
    ''' owning domain by objectSid or sidHistory for the display name, type refinements and group
    ''' members. Failures in the domain part are warnings, and the basic details are returned.
    ''' Member expansion recurses through LookupSidDetails and ends with FlattenGroupMembers.
    ''' </summary>
    Private Function GetPrincipalDetails(ByVal PrincipalBasicInfo As NativeSecurity.SecurityPrincipalInfo, ByVal CurrentLdapPath As String, ByVal GetGroupMembers As Boolean, ByVal NestedGroupSids As List(Of String)) As PrincipalDetails
        'Attempt to get further details on the principal from AD if possible
        Dim ReturnPrincipal As New PrincipalDetails

        ReturnPrincipal.SidString = PrincipalBasicInfo.Sid.Value
        ReturnPrincipal.NameCannotBeResolved = False

        If Not String.IsNullOrEmpty(PrincipalBasicInfo.Domain) Then
            ReturnPrincipal.NetBiosDomain = PrincipalBasicInfo.Domain
            ReturnPrincipal.PrincipalName = PrincipalBasicInfo.Domain & "\" & PrincipalBasicInfo.Name
        Else
            ReturnPrincipal.PrincipalName = PrincipalBasicInfo.Name
        End If
        If ReturnPrincipal.PrincipalName.Contains("\") Then
            If String.IsNullOrEmpty(ReturnPrincipal.NetBiosDomain) Then ReturnPrincipal.NetBiosDomain = ReturnPrincipal.PrincipalName.Split("\"c)(0)
            ReturnPrincipal.DisplayName = ReturnPrincipal.PrincipalName.Split("\"c)(1)
        Else
            ReturnPrincipal.DisplayName = ReturnPrincipal.PrincipalName
        End If

        ' The translated SID type sets a first value; Other covers every remaining translated
        ' type.
        If PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.Computer Then
            ReturnPrincipal.Type = DomainInfo.AdObjectType.Computer
        ElseIf PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.Group Then
            ReturnPrincipal.Type = DomainInfo.AdObjectType.WindowsGroup
        ElseIf PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.User Then
            ReturnPrincipal.Type = DomainInfo.AdObjectType.User
        Else
            ReturnPrincipal.Type = DomainInfo.AdObjectType.Other
        End If

        'Check for well known SIDs
        If PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.LocalSystemSid) Then
            'Local System
            ReturnPrincipal.Type = DomainInfo.AdObjectType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.WorldSid) Then
            'Everyone
            ReturnPrincipal.Type = DomainInfo.AdObjectType.WindowsGroup
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.CreatorOwnerSid) Then
            'Creator Owner
            ReturnPrincipal.Type = DomainInfo.AdObjectType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.NetworkServiceSid) Then
            'Network Service
            ReturnPrincipal.Type = DomainInfo.AdObjectType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.LocalServiceSid) Then
            'Local Service
            ReturnPrincipal.Type = DomainInfo.AdObjectType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.EnterpriseControllersSid) Then
            'Enterprise Domain Controllers
            ReturnPrincipal.Type = DomainInfo.AdObjectType.WindowsGroup
        End If

        'Only built-in and domain SIDs can be looked up in AD
        Dim SidIsBuiltIn As Boolean = ReturnPrincipal.SidString.StartsWith("S-1-5-32-")

        If SidIsBuiltIn OrElse ReturnPrincipal.SidString.StartsWith("S-1-5-21-") Then
            Try
                ' Without display names or members, the domain search would add nothing, so it is
                ' skipped.
                If _CurrentSettings.GetDisplayNames OrElse GetGroupMembers Then
                    'Work out which domain to search
                    Dim DnsDomainBasedLdapPath As String = String.Empty
                    Dim SearchDomain As String = String.Empty

                    If SidIsBuiltIn Then
                        ' Built-in aliases are looked up in the report's own domain on
                        ' _LdapServer.
                        DnsDomainBasedLdapPath = _LdapBaseForSidSearch

                        SearchDomain = _CurrentSettings.Domain
                    Else
                        If Not String.IsNullOrEmpty(PrincipalBasicInfo.Domain) Then
                            Log.WriteDebugEntry("Getting additional details for account " & ReturnPrincipal.PrincipalName & " from domain " & PrincipalBasicInfo.Domain)

                            'Look up the DNS domain and a domain controller from the NetBIOS domain name, using the cache where possible
                            Dim CurrentDomainDetails As NativeNetwork.DomainControllerInfo
                            If _DomainDetailsCache.ContainsKey(PrincipalBasicInfo.Domain) Then
                                CurrentDomainDetails = _DomainDetailsCache(PrincipalBasicInfo.Domain)
                                Log.WriteDebugEntry("Completed domain details lookup for domain " & ReturnPrincipal.NetBiosDomain & " - found in cache")
                            Else
                                ' _LdapServer is the server asked to resolve the NetBIOS name. A
                                ' Nothing result is cached too, so the throw below repeats for
                                ' later principals of that domain without another network lookup.
                                CurrentDomainDetails = NativeNetwork.GetDomainControllerFromNetbiosDomainName(PrincipalBasicInfo.Domain, _LdapServer)

                                'Connection method has not been tested yet
                                If CurrentDomainDetails IsNot Nothing Then CurrentDomainDetails.Flags = DomainContactType.NotTested

                                If Not _DomainDetailsCache.ContainsKey(PrincipalBasicInfo.Domain) Then _DomainDetailsCache.Add(PrincipalBasicInfo.Domain, CurrentDomainDetails)
                            End If

                            If CurrentDomainDetails Is Nothing Then
                                ' The throw goes to this method's outer catch, which reports a
                                ' warning and returns the basic details.
                                Throw New ApplicationException("Unable to get details from account " & PrincipalBasicInfo.Name & " as the DNS domain name for domain " & ReturnPrincipal.NetBiosDomain & " could not be found")
                            Else
                                Log.WriteDebugEntry("DNS domain details for domain " & ReturnPrincipal.NetBiosDomain & " : DNS Domain Name = " & CurrentDomainDetails.DomainName & " , DC Name = " & CurrentDomainDetails.DomainControllerName & " , DC IP = " & CurrentDomainDetails.DomainControllerAddress)

                                ReturnPrincipal.DnsDomain = CurrentDomainDetails.DomainName

                                SearchDomain = CurrentDomainDetails.DomainName

                                Dim ServerToUse As String = CurrentDomainDetails.DomainName
                                ' The first principal from each domain tests whether the domain
                                ' can be bound by its DNS name. The outcome is written to Flags on
                                ' the cached details object, so later principals from that domain
                                ' reuse it.
                                If CurrentDomainDetails.Flags = DomainContactType.NotTested Then
                                    'Test whether the domain can be contacted by its name
                                    Dim CurrentDomain As Domain = Nothing
                                    Try
                                        If String.IsNullOrEmpty(_CurrentSettings.Username) Then
                                            CurrentDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, CurrentDomainDetails.DomainName))
                                        Else
                                            CurrentDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, CurrentDomainDetails.DomainName, _CurrentSettings.Username, _CurrentSettings.Password))
                                        End If

                                        CurrentDomainDetails.Flags = DomainContactType.ByDomainName
                                    Catch ex As Exception
                                        Log.WriteDebugEntry("Error binding to domain " & CurrentDomainDetails.DomainName & " using domain name, attempting contact via DC IP address. Error details: " & ex.Message)

                                        CurrentDomainDetails.Flags = DomainContactType.ByDomainController
                                    Finally
                                        If CurrentDomain IsNot Nothing Then CurrentDomain.Dispose()
                                    End Try
                                End If

                                ' If the DNS name could not be bound, the domain controller's
                                ' address is used with its leading backslashes removed; for
                                ' example, \\dc1 becomes dc1.
                                If CurrentDomainDetails.Flags = DomainContactType.ByDomainController Then ServerToUse = CurrentDomainDetails.DomainControllerAddress.Replace("\\", String.Empty)

                                DnsDomainBasedLdapPath = "LDAP://" & ServerToUse & "/DC=" & CurrentDomainDetails.DomainName.TrimEnd("."c).Replace(".", ",DC=")
                            End If
                        End If
                    End If

                    Log.WriteDebugEntry("Attempting LDAP bind to " & DnsDomainBasedLdapPath)

                    ' The bind uses the report credentials even when the principal belongs to
                    ' another domain.
                    Using SidDomainBindingEntry As New DirectoryEntry(DnsDomainBasedLdapPath)
                        SidDomainBindingEntry.AuthenticationType = AuthenticationTypes.Secure
                        If Not String.IsNullOrEmpty(_CurrentSettings.Username) Then
                            SidDomainBindingEntry.Username = _CurrentSettings.Username
                            SidDomainBindingEntry.Password = _CurrentSettings.Password
                        End If

                        Using SidDomainSearcher As New DirectorySearcher(SidDomainBindingEntry)
                            SidDomainSearcher.PageSize = 1000
                            ' Only the attributes used below are requested; sAMAccountName is
                            ' added only when translation produced no name.
                            SidDomainSearcher.PropertiesToLoad.AddRange(New String() {"cn", "sAMAccountType", "objectSid", "objectClass"})
                            If _CurrentSettings.GetDisplayNames Then
                                SidDomainSearcher.PropertiesToLoad.Add("displayName")
                                SidDomainSearcher.PropertiesToLoad.Add("name")
                            End If
                            If String.IsNullOrEmpty(ReturnPrincipal.PrincipalName) Then SidDomainSearcher.PropertiesToLoad.Add("sAMAccountName")

                            'Search using objectSid field, so first convert SID into correct filter format
                            Dim ldapstringSID As New Text.StringBuilder

                            ' The SID's binary form is written as backslash-hex escapes, the LDAP
                            ' filter form for binary values. Hex and PadLeft turn byte 1 into \01
                            ' and byte 21 into \15.
                            Dim cSid(PrincipalBasicInfo.Sid.BinaryLength - 1) As Byte
                            PrincipalBasicInfo.Sid.GetBinaryForm(cSid, 0)

                            For i As Integer = 0 To cSid.Length - 1
                                ldapstringSID.Append("\" & Hex(cSid(i)).PadLeft(2, "0"c))
                            Next

                            ' Searching sidHistory as well finds accounts whose current SID
                            ' differs from the SID in the ACL, which is also why several results
                            ' can come back.
                            SidDomainSearcher.Filter = "(|(objectSid=" & ldapstringSID.ToString & ")(sidHistory=" & ldapstringSID.ToString & "))"

                            Log.WriteDebugEntry("Searching domain " & SearchDomain & " with LDAP filter: " & SidDomainSearcher.Filter)

                            Using SearchResults As SearchResultCollection = SidDomainSearcher.FindAll
                                Dim SearchResult As SearchResult = Nothing

                                If SearchResults Is Nothing OrElse SearchResults.Count = 0 Then
                                    ' This throw also ends in the outer catch, so the principal
                                    ' keeps its translated name and type.
                                    Throw New ApplicationException("No object with a SID of " & PrincipalBasicInfo.Sid.Value & " could be found in the domain " & SearchDomain)
                                ElseIf SearchResults.Count > 1 Then
                                    Log.WriteDebugEntry("Found more than one object with this SID, checking for foreign security principals...")

                                    'One of the objects may be a foreign security principal representing an account from a trusted domain.
                                    'Prefer a regular object and only use a foreign security principal if nothing else was found

                                    For Each posResult As SearchResult In SearchResults
                                        Dim foreignSecPrinc As Boolean = False

                                        If posResult.Properties.Contains("objectClass") Then
                                            For Each Item As String In posResult.Properties("objectClass")
                                                If String.Equals(Item, "foreignSecurityPrincipal", StringComparison.OrdinalIgnoreCase) Then
                                                    foreignSecPrinc = True

                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If Not foreignSecPrinc Then
                                            Log.WriteDebugEntry("This object is not a foreign security principal so using this object as security principal")

                                            SearchResult = posResult
                                            Exit For
                                        Else
                                            Log.WriteDebugEntry("This object is a foreign security principal so using this object as security principal unless a regular security principal is found later in the loop")

                                            SearchResult = posResult
                                        End If
                                    Next

                                    If SearchResult Is Nothing Then Throw New ApplicationException("Multiple objects were found in the domain with the SID " & PrincipalBasicInfo.Sid.Value & " and it was not possible to determine which should be used")
                                Else
                                    SearchResult = SearchResults(0)
                                End If

                                'If the type is not known yet then get it from the schema class of the object
                                If ReturnPrincipal.Type = DomainInfo.AdObjectType.Unknown Then
                                    Using DirEntry As DirectoryEntry = SearchResult.GetDirectoryEntry
                                        ReturnPrincipal.Type = GetAdObjectTypeFromSchemaClassName(DirEntry.SchemaClassName)
                                    End Using
                                End If

                                If String.IsNullOrEmpty(ReturnPrincipal.PrincipalName) AndAlso SearchResult.Properties.Contains("sAMAccountName") Then
                                    ReturnPrincipal.PrincipalName = CStr(SearchResult.Properties("sAMAccountName")(0))
                                End If

                                'A user account with the machine account type is a computer
                                If ReturnPrincipal.Type = DomainInfo.AdObjectType.User AndAlso SearchResult.Properties.Contains("sAMAccountType") AndAlso CInt(SearchResult.Properties("sAMAccountType")(0)) = &H30000001 Then
                                    ReturnPrincipal.Type = DomainInfo.AdObjectType.Computer
                                End If

                                'Get displayName if requested
                                If _CurrentSettings.GetDisplayNames Then
                                    'Try display name
                                    If SearchResult.Properties.Contains("displayName") AndAlso Not String.IsNullOrWhiteSpace(CStr(SearchResult.Properties("displayName")(0))) Then
                                        ReturnPrincipal.DisplayName = CStr(SearchResult.Properties("displayName")(0)).Trim
                                    ElseIf SearchResult.Properties.Contains("name") AndAlso Not String.IsNullOrWhiteSpace(CStr(SearchResult.Properties("name")(0))) Then
                                        'Fall back on name if displayName not available
                                        ReturnPrincipal.DisplayName = CStr(SearchResult.Properties("name")(0)).Trim
                                    End If
                                End If

                                'Get group members if required
                                If ReturnPrincipal.Type = DomainInfo.AdObjectType.WindowsGroup AndAlso (GetGroupMembers OrElse _FilterContainsGroupMembershipQuery OrElse _FilterContainsNestedGroupQuery) Then
                                    Try
                                        If CacheGroupMembership AndAlso _GroupMembersCache.ContainsKey(ReturnPrincipal.SidString) Then
                                            'If group members have been cached for this group then use the members in the cache
                                            ReturnPrincipal.GroupMembers = _GroupMembersCache(ReturnPrincipal.SidString)
                                        Else
                                            Log.WriteDebugEntry("Getting group members from group " & ReturnPrincipal.PrincipalName)

                                            'If group has already been processed as a nested member of another group then skip it
                                            If NestedGroupSids.Contains(ReturnPrincipal.SidString) Then
                                                Log.WriteDebugEntry("Skipping this group as its members have already been processed through other nested group membership")

                                                ' Exit Try leaves this inner Try, skipping
                                                ' collection and flattening, but the caching step
                                                ' after it still runs.
                                                Exit Try
                                            End If

                                            'Record the group as processed so nested membership loops are avoided
                                            NestedGroupSids.Add(ReturnPrincipal.SidString)

                                            Dim AlreadyCollectedSids As New List(Of String)
                                            Try
                                                Using GroupDE As DirectoryEntry = SearchResult.GetDirectoryEntry
                                                    'Get the SIDs of the direct members of the group
                                                    For Each MemberSid As String In DomainSearcher.GetGroupMembersSids(GroupDE)
                                                        Log.WriteDebugEntry("Member SID = " & MemberSid)

                                                        'Look up the member, collecting its own members if nested members are needed
                                                        Dim GroupMemberCheckForCache As New PermissionEntry
                                                        GroupMemberCheckForCache.Principal = New PrincipalDetails
                                                        GroupMemberCheckForCache.Principal.SidString = MemberSid
                                                        ' Each member is resolved through LookupSidDetails,
                                                        ' which reaches GetPrincipalDetails again. When
                                                        ' nested members or membership queries are active,
                                                        ' member groups collect their own members, building
                                                        ' the tree that FlattenGroupMembers later walks.
                                                        LookupSidDetails(GroupMemberCheckForCache, CurrentLdapPath, _CurrentSettings.GetNestedMembers OrElse _FilterContainsGroupMembershipQuery, NestedGroupSids)
                                                        Log.WriteDebugEntry("Finished SID lookup for member " & MemberSid)

                                                        Dim CurrentGroupMember As New GroupMember
                                                        CurrentGroupMember.MembershipType = GroupMember.GroupMembershipType.Direct
                                                        CurrentGroupMember.ParentGroupName = ReturnPrincipal.DomainAndUsername
                                                        CurrentGroupMember.Principal = GroupMemberCheckForCache.Principal

                                                        ReturnPrincipal.GroupMembers.Add(CurrentGroupMember)

                                                        'Mark this group as already collected so it is not added as its own nested member
                                                        AlreadyCollectedSids.Add(ReturnPrincipal.SidString)
                                                    Next

                                                    'Do primary group member search if specified or if filter contains a group membership query
                                                    If _CurrentSettings.GetPrimaryMembers OrElse _FilterContainsGroupMembershipQuery Then
                                                        Log.WriteDebugEntry("Getting primary group members...")

                                                        ' Primary members are accounts whose primary group
                                                        ' is this group; they are found by a search in the
                                                        ' group's domain rather than through the group's
                                                        ' member list.
                                                        For Each MemberSid As String In DomainSearcher.GetGroupPrimaryMembers(SidDomainBindingEntry, ReturnPrincipal.SidString, True)
                                                            'Only collect the member's own members if nested members are needed
                                                            Dim GroupMemberCheckForCache As New PermissionEntry
                                                            GroupMemberCheckForCache.Principal = New PrincipalDetails
                                                            GroupMemberCheckForCache.Principal.SidString = MemberSid
                                                            ' For primary members, collecting their own members
                                                            ' depends on the nested-group flag rather than the
                                                            ' membership-query flag.
                                                            LookupSidDetails(GroupMemberCheckForCache, CurrentLdapPath, _CurrentSettings.GetNestedMembers OrElse _FilterContainsNestedGroupQuery, NestedGroupSids)

                                                            Dim CurrentGroupMember As New GroupMember
                                                            CurrentGroupMember.MembershipType = GroupMember.GroupMembershipType.Primary
                                                            CurrentGroupMember.ParentGroupName = ReturnPrincipal.DomainAndUsername
                                                            CurrentGroupMember.Principal = GroupMemberCheckForCache.Principal

                                                            ReturnPrincipal.GroupMembers.Add(CurrentGroupMember)

                                                            AlreadyCollectedSids.Add(ReturnPrincipal.SidString)
                                                        Next
                                                    End If
                                                End Using
                                            Finally
                                                ' Flattening runs in Finally, so members gathered
                                                ' before an error are still flattened when nested
                                                ' members are needed.
                                                If _CurrentSettings.GetNestedMembers OrElse _FilterContainsNestedGroupQuery Then
                                                    If ReturnPrincipal.GroupMembers IsNot Nothing Then
                                                        'Build a flat list of the direct members and all nested members below them
                                                        Dim FlattenedList As New List(Of GroupMember)
                                                        ' For example, take group G with direct members U
                                                        ' and group H, where H contains V. The list starts
                                                        ' as [U Direct, H Direct]. Flattening appends U and
                                                        ' H again as Nested, plus V as Nested with parent H.
                                                        ' Removing duplicates leaves [U Direct, H Direct, V
                                                        ' Nested].
                                                        FlattenedList.AddRange(ReturnPrincipal.GroupMembers)

                                                        FlattenGroupMembers(ReturnPrincipal, ReturnPrincipal.DomainAndUsername, True, FlattenedList, AlreadyCollectedSids)

                                                        'Remove duplicate entries with the same SID, keeping the first one found
                                                        Try
                                                            ' Duplicates are removed by SID, keeping the first
                                                            ' occurrence, so a Direct or Primary entry wins over
                                                            ' a Nested copy of the same account. The nested loop
                                                            ' takes time proportional to the square of the
                                                            ' member count.
                                                            Dim CleanedMembershipList As New List(Of GroupMember)
                                                            For Each NewGroupMemberEntry As GroupMember In FlattenedList
                                                                Dim AlreadyInList As Boolean = False

                                                                For Each GroupMemberCheck As GroupMember In CleanedMembershipList
                                                                    If GroupMemberCheck.Principal.SidString = NewGroupMemberEntry.Principal.SidString Then
                                                                        AlreadyInList = True
                                                                        Exit For
                                                                    End If
                                                                Next

                                                                If Not AlreadyInList Then CleanedMembershipList.Add(NewGroupMemberEntry)
                                                            Next

                                                            ' Replacing the list means the group's principal,
                                                            ' and any cache entry made from it, holds members
                                                            ' from every level.
                                                            ReturnPrincipal.GroupMembers = CleanedMembershipList
                                                        Catch ex As Exception
                                                            Log.WriteDebugEntry("Failed to remove duplicate nested members from group " & ReturnPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)

                                                            OnErrorEncountered("Failed to remove duplicate nested members from group " & ReturnPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim, ErrorDetails.ErrorType.Warning, CurrentLdapPath)
                                                        End Try
                                                    End If
                                                End If
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        Log.WriteDebugEntry("Failed to get group members from group " & ReturnPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)

                                        ' A failure here keeps whatever members had already been
                                        ' added and is reported only as a warning.
                                        OnErrorEncountered("Failed to get group members from group " & ReturnPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim, ErrorDetails.ErrorType.Warning, CurrentLdapPath)
                                    End Try

                                    'Cache the group members if they were requested for this group or the filter uses group membership
                                    If CacheGroupMembership AndAlso (GetGroupMembers OrElse _FilterContainsGroupMembershipQuery) Then
                                        If Not _GroupMembersCache.ContainsKey(ReturnPrincipal.SidString) Then _GroupMembersCache.Add(ReturnPrincipal.SidString, ReturnPrincipal.GroupMembers)
                                    End If
                                End If
                            End Using
                        End Using
                    End Using
                End If
            Catch ex As Exception
                Log.WriteDebugEntry("Failed to get account details from domain account " & ReturnPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)

                OnErrorEncountered("Failed to get account details for domain account " & ReturnPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim, ErrorDetails.ErrorType.Warning, CurrentLdapPath)
            End Try
        End If

        Return ReturnPrincipal
    End Function

    ''' <summary>
    ''' Walks a principal's member tree depth-first, appending every member below Root as Nested,
    ''' with ParentName set to the group it was found in. IgnoreRoot is True only on the first call,
    ''' so the group itself is not added. AlreadyCollectedSids stops both repeats and cycles, since
    ''' each SID is recorded on its first visit.
    ''' </summary>
    Private Sub FlattenGroupMembers(ByVal Root As PrincipalDetails, ByVal ParentName As String, ByVal IgnoreRoot As Boolean, ByVal FullMemberList As List(Of GroupMember), ByVal AlreadyCollectedSids As List(Of String))
        If Not IgnoreRoot Then
            'Stop if sid has already been collected (avoids infinite loops and duplication)
            If AlreadyCollectedSids.Contains(Root.SidString) Then Exit Sub

            'Create a new member entry for the root and set the membership type to nested as it is not the first
            'root call
            Dim GroupMemberRootEntry As New GroupMember
            GroupMemberRootEntry.MembershipType = GroupMember.GroupMembershipType.Nested
            GroupMemberRootEntry.ParentGroupName = ParentName
            GroupMemberRootEntry.Principal = Root
            FullMemberList.Add(GroupMemberRootEntry)

            'Record that this principal has been processed
            AlreadyCollectedSids.Add(Root.SidString)
        End If

        ' A principal that is not a group, or whose members were not collected, ends the recursion
        ' here.
        If Root.GroupMembers IsNot Nothing Then
            For Each Child As GroupMember In Root.GroupMembers
                FlattenGroupMembers(Child.Principal, Root.DomainAndUsername, False, FullMemberList, AlreadyCollectedSids)
            Next
        End If
    End Sub

    ''' <summary>
    ''' All error reporting goes through this method: the message is trimmed and stamped with the
    ''' local time before the event is raised. The attribute affects only how the debugger steps
    ''' through this method.
    ''' </summary>
    <DebuggerStepperBoundary()>
    Private Sub OnErrorEncountered(ByVal Details As String, ByVal ErrType As ErrorDetails.ErrorType, ByVal LdapPath As String)
        RaiseEvent ErrorEncountered(New ErrorDetails(ErrType, Details.Trim, LdapPath, Now))
    End Sub

    ''' <summary>
    ''' Searches every permission condition, every object condition (an ObjectAcl one holds a
    ''' permission condition) and their groups for the CheckDirectGroupMembers option.
    ''' </summary>
    Private Function IsGroupMembershipQueryInFilter(ByVal Filter As FilterDefinition) As Boolean
        If Filter IsNot Nothing AndAlso Filter.PermissionConditions IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Filter.PermissionConditions
                If RecursiveIsFilterOptionInFilter(FilterCondition, FilterCondition.FilterOption.CheckDirectGroupMembers) Then Return True
            Next
        End If
        If Filter IsNot Nothing AndAlso Filter.ObjectConditions IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Filter.ObjectConditions
                If RecursiveIsFilterOptionInFilter(FilterCondition, FilterCondition.FilterOption.CheckDirectGroupMembers) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same scan as IsGroupMembershipQueryInFilter but for CheckAllGroupMembers. A True result
    ''' makes group lookups expand and flatten nested members.
    ''' </summary>
    Private Function IsNestedGroupMembershipQueryInFilter(ByVal Filter As FilterDefinition) As Boolean
        If Filter IsNot Nothing AndAlso Filter.PermissionConditions IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Filter.PermissionConditions
                If RecursiveIsFilterOptionInFilter(FilterCondition, FilterCondition.FilterOption.CheckAllGroupMembers) Then Return True
            Next
        End If
        If Filter IsNot Nothing AndAlso Filter.ObjectConditions IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Filter.ObjectConditions
                If RecursiveIsFilterOptionInFilter(FilterCondition, FilterCondition.FilterOption.CheckAllGroupMembers) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Scans only the permission conditions and their groups for a parent-ACL test.
    ''' </summary>
    Private Function IsParentPermissionQueryInFilter(ByVal Filter As FilterDefinition) As Boolean
        If Filter IsNot Nothing AndAlso Filter.PermissionConditions IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Filter.PermissionConditions
                If RecursiveIsFilterTypeInFilter(FilterCondition, FilterCondition.FilterTargetType.PermissionIsPresentInParentAcl) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Searches a condition and its child groups depth-first, returning True at the first condition
    ''' with the given Type.
    ''' </summary>
    Private Function RecursiveIsFilterTypeInFilter(ByVal Condition As FilterCondition, ByVal TargetType As FilterCondition.FilterTargetType) As Boolean
        If Condition.Type = TargetType Then
            Return True
        ElseIf Condition.Children IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Condition.Children

                If RecursiveIsFilterTypeInFilter(FilterCondition, TargetType) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Works like RecursiveIsFilterTypeInFilter but tests Options. An ObjectAcl condition's Value
    ''' is its nested permission condition, so that condition's option is tested as well.
    ''' </summary>
    Private Function RecursiveIsFilterOptionInFilter(ByVal Condition As FilterCondition, ByVal [Option] As FilterCondition.FilterOption) As Boolean
        If Condition.Options = [Option] OrElse _
                (Condition.Type = FilterCondition.FilterTargetType.ObjectAcl AndAlso CType(Condition.Value, FilterCondition).Options = [Option]) Then
            'Object ACL conditions hold a permission condition as their value so check that too
            Return True
        ElseIf Condition.Children IsNot Nothing Then
            For Each FilterCondition As FilterCondition In Condition.Children

                If RecursiveIsFilterOptionInFilter(FilterCondition, [Option]) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    Private Function ArePermissionsRequiredForObjectFilter(ByVal Filter As FilterDefinition) As Boolean
        'Determines if the filter contains object conditions that reference elements of an ACE
        'If so then we have to collect permissions before processing the object so they can be checked against the filter

        If Filter IsNot Nothing AndAlso Filter.ObjectConditions IsNot Nothing Then
            ' Any ObjectAcl condition at any depth of grouping requires permissions to be
            ' collected before object filtering.
            For Each FilterCondition As FilterCondition In Filter.ObjectConditions
                If RecursiveIsFilterTypeInFilter(FilterCondition, FilterCondition.FilterTargetType.ObjectAcl) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' The comparison ignores case, so User and user both map to User; unlisted classes map to
    ''' Other.
    ''' </summary>
    Private Function GetAdObjectTypeFromSchemaClassName(ByVal ObjectClass As String) As DomainInfo.AdObjectType
        'Translates schema class name to AD object type
        If String.Equals(ObjectClass, "computer", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.Computer
        ElseIf String.Equals(ObjectClass, "contact", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.Contact
        ElseIf String.Equals(ObjectClass, "container", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.Container
        ElseIf String.Equals(ObjectClass, "domainDns", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.Domain
        ElseIf String.Equals(ObjectClass, "group", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.WindowsGroup
        ElseIf String.Equals(ObjectClass, "msDS-GroupManagedServiceAccount", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.GroupManagedServiceAccount
        ElseIf String.Equals(ObjectClass, "groupPolicyContainer", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.GroupPolicyContainer
        ElseIf String.Equals(ObjectClass, "msDS-ManagedServiceAccount", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.ManagedServiceAccount
        ElseIf String.Equals(ObjectClass, "organizationalUnit", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.OrganizationalUnit
        ElseIf String.Equals(ObjectClass, "user", StringComparison.OrdinalIgnoreCase) Then
            Return DomainInfo.AdObjectType.User
        Else
            Return DomainInfo.AdObjectType.Other
        End If
    End Function

    ''' <summary>
    ''' Records how a domain found through its NetBIOS name can be reached: not yet tested, by its
    ''' DNS name, or by its domain controller's address. The value is stored in the Flags of the
    ''' cached domain details.
    ''' </summary>
    Friend Enum DomainContactType
        NotTested = 0
        ByDomainName = 1
        ByDomainController = 2
    End Enum
End Class
