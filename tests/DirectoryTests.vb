Imports System.DirectoryServices
Imports System.IO
Imports Prinovan.ActiveDirectory.Permissions
Imports Xunit

''' <summary>
''' Reports and schema lists read from the test domain controller (stubs/dc/testdc.sh).
''' </summary>
Public Class DirectoryTests
    ''' <summary>
    ''' The schema naming context under Configuration, used to bind directly to the schema for the
    ''' property-set lookup.
    ''' </summary>
    Private Const SchemaDn As String = "CN=Schema,CN=Configuration," & TestDomain.DomainDn

    ''' <summary>Runs a report and returns its root results and the errors it raised.</summary>
    Private Shared Function Run(ByVal Settings As ReportSettings, Optional ByVal Errors As List(Of ErrorDetails) = Nothing) As List(Of ADObjectResult)
        ' A report can raise several roots; a GPO report raises one per policy. Errors are only
        ' observed when a list is passed. Exceptions from RunReport pass through to the caller.
        Dim Roots As New List(Of ADObjectResult)
        Dim Reporter As New PermissionsReporter
        AddHandler Reporter.RootResultFound, Sub(r) Roots.Add(r)
        If Errors IsNot Nothing Then AddHandler Reporter.ErrorEncountered, Sub(e) Errors.Add(e)
        Reporter.RunReport(Settings)
        Return Roots
    End Function

    Private Shared Function Entry(ByVal Result As ADObjectResult, ByVal Account As String, ByVal Permissions As String) As PermissionEntry
        ' Single throws on zero or several matches, so each asserted account and permission-text
        ' pair must be unique on the object.
        Return Result.ACL.Single(Function(p) p.Principal.DomainAndUsername = Account AndAlso p.PermissionsDisplayText = Permissions)
    End Function

    Private Shared Function Child(ByVal Result As ADObjectResult, ByVal Name As String) As ADObjectResult
        ' Children are matched by their Name, for example "Archive" for OU=Archive.
        Return Result.Children.Single(Function(c) c.Name = Name)
    End Function

    <Theory>
    <InlineData("localhost")>
    <InlineData("")>
    Public Sub SalesReportShowsTheOuItsChildrenAndTheirEntries(ByVal LdapServer As String)
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        ' An explicit server and an empty one must both produce the same tree.
        Settings.LdapServer = LdapServer
        Dim Sales As ADObjectResult = Run(Settings).Single()

        Assert.Equal(TestDomain.SalesDn, Sales.DistinguishedName)
        ' Exactly these eight children, in ordinal order, with no others.
        Assert.Equal({"Alice Archer", "Archive", "Bob Baker", "Carol Carter", "Dave Contact", "SALES-PC01", "Sales Managers", "Sales Team"},
                     Sales.Children.Select(Function(c) c.Name).OrderBy(Function(n) n, StringComparer.Ordinal))

        ' The display text joins the entry's two rights with a comma.
        Dim Managers As PermissionEntry = Entry(Sales, "CORP\Sales Managers", "Create child user objects, Delete child user objects")
        Assert.Equal("This object only", Managers.ApplyToDisplayText)
        Assert.True(Managers.AllowOrDeny)
        Assert.False(Managers.IsInherited)
        Assert.Equal("user child objects", Entry(Sales, "CORP\Sales Team", "Read all properties").ApplyToDisplayText)
        Assert.Equal("user child objects", Entry(Sales, "CORP\Helpdesk", "User Force Change Password").ApplyToDisplayText)
        ' AllowOrDeny False marks a deny entry.
        Assert.False(Entry(Sales, "Everyone", "Delete, Delete subtree").AllowOrDeny)
        ' An entry set on the domain root that reaches OU=Sales by inheritance.
        Dim FromDomain As PermissionEntry = Entry(Sales, "CORP\Enterprise Admins", "Full control")
        Assert.True(FromDomain.IsInherited)
        Assert.Equal("This object and all child objects", FromDomain.ApplyToDisplayText)

        ' Entries set on the OU reach its children as inherited ones.
        Assert.True(Entry(Child(Sales, "Alice Archer"), "CORP\Sales Team", "Read all properties").IsInherited)

        ' OU=Archive blocks inheritance: no inherited entries, only its own.
        Dim Archive As ADObjectResult = Child(Sales, "Archive")
        Assert.False(Archive.InheritsPermissions)
        Assert.DoesNotContain(Archive.ACL, Function(p) p.IsInherited)
        Assert.False(Entry(Archive, "CORP\Sales Managers", "Read all properties").IsInherited)
    End Sub

    <Fact>
    Public Sub ChildLevelLimitAndNoChildObjectsCutTheTree()
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        ' With the domain as root and a limit of 1, the domain's direct children such as OU=Sales
        ' are reported, but the objects inside them (level 2) are not.
        Settings.RootType = ReportSettings.ReportRootType.Domain
        Settings.RootDn = String.Empty
        Settings.ExcludeChildrenAfterLevel = True
        Settings.ChildLevelLimit = 1
        Dim Domain As ADObjectResult = Run(Settings).Single()
        Assert.Equal(TestDomain.DomainDn, Domain.DistinguishedName)
        Assert.Empty(Child(Domain, "Sales").Children)

        Settings = TestDomain.SalesReportSettings()
        ' DoNotIncludeChildObjects keeps the root's own entries but drops every child.
        Settings.DoNotIncludeChildObjects = True
        Dim Sales As ADObjectResult = Run(Settings).Single()
        Assert.NotEmpty(Sales.ACL)
        Assert.Empty(Sales.Children)
    End Sub

    <Fact>
    Public Sub GpoRootListsThePoliciesByDisplayName()
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        Settings.RootType = ReportSettings.ReportRootType.GPO
        ' Each policy becomes its own root, named by display name. Exactly the two default
        ' policies are expected.
        Assert.Equal({"Default Domain Controllers Policy", "Default Domain Policy"}, Run(Settings).Select(Function(r) r.Name).OrderBy(Function(n) n))
    End Sub

    Private Shared Function Condition(ByVal Type As FilterCondition.FilterTargetType, ByVal Value As Object, Optional ByVal [Or] As Boolean = False, Optional ByVal [Operator] As FilterCondition.FilterOperator = FilterCondition.FilterOperator.Equals) As FilterCondition
        ' With Or set, the condition joins the one before it with OR instead of the default AND.
        ' The operator defaults to Equals.
        Return New FilterCondition With {.Type = Type, .Value = Value, .Operator = [Operator], .OperatorToPreviousIsOr = [Or]}
    End Function

    ''' <summary>Saves the filter as the program does and loads it back, as a report reads it.</summary>
    Private Shared Function SavedAndLoaded(ByVal Filter As FilterDefinition) As FilterDefinition
        ' A fresh GUID name in the temp folder keeps runs from colliding. The file is left in
        ' place.
        Filter.FilePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Filter.SaveToFile()
        Return FilterDefinition.LoadFromFile(Filter.FilePath)
    End Function

    <Fact>
    Public Sub FilterKeepsOnlyMatchingObjectsAndEntries()
        Dim Filter As New FilterDefinition
        ' (class is user OR class is group) AND name does not start with "Bob"
        Dim ClassGroup As New FilterCondition With {.IsGroup = True}
        ClassGroup.Children.Add(Condition(FilterCondition.FilterTargetType.ObjectClass, "user"))
        ClassGroup.Children.Add(Condition(FilterCondition.FilterTargetType.ObjectClass, "group", True))
        Filter.ObjectConditions.Add(ClassGroup)
        ' A top-level condition, joined to the class group with AND.
        Filter.ObjectConditions.Add(Condition(FilterCondition.FilterTargetType.ObjectName, "Bob", False, FilterCondition.FilterOperator.DoesNotStartWith))
        ' (account is CORP\Sales Team OR account is Helpdesk) AND inherited
        Dim AccountGroup As New FilterCondition With {.IsGroup = True}
        AccountGroup.Children.Add(Condition(FilterCondition.FilterTargetType.PermissionPrincipalUsername, "CORP\Sales Team"))
        ' The bare name "Helpdesk" matches CORP\Helpdesk, as the assertion below shows.
        AccountGroup.Children.Add(Condition(FilterCondition.FilterTargetType.PermissionPrincipalUsername, "Helpdesk", True))
        Filter.PermissionConditions.Add(AccountGroup)
        Filter.PermissionConditions.Add(Condition(FilterCondition.FilterTargetType.PermissionIsInherited, True))
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        Settings.Filter = SavedAndLoaded(Filter)

        Dim Sales As ADObjectResult = Run(Settings).Single()

        ' The OU fails the object filter itself but has matching children. It stays as a container
        ' with no entries of its own.
        Assert.Equal(FilterDefinition.FilterStatus.ChildMatchesFilter, Sales.FilterState)
        Assert.Empty(Sales.ACL)
        ' Only four children remain: Bob Baker falls to the name condition, and the other children
        ' to the class group.
        Assert.Equal({"Alice Archer", "Carol Carter", "Sales Managers", "Sales Team"}, Sales.Children.Select(Function(c) c.Name).OrderBy(Function(n) n, StringComparer.Ordinal))
        For Each Matching As ADObjectResult In Sales.Children
            ' Each kept child shows exactly the two inherited entries the account group allows.
            Assert.Equal({"CORP\Helpdesk", "CORP\Sales Team"}, Matching.ACL.Select(Function(p) p.Principal.DomainAndUsername).OrderBy(Function(n) n))
            Assert.All(Matching.ACL, Sub(p) Assert.True(p.IsInherited))
        Next
    End Sub

    <Fact>
    Public Sub ExcludingDefaultPermissionsLeavesTheEntriesBeyondTheSchemaDefaults()
        Dim Filter As New FilterDefinition
        ' Two conditions joined with AND keep entries that are neither schema defaults nor
        ' inherited.
        Filter.PermissionConditions.Add(Condition(FilterCondition.FilterTargetType.PermissionIsPartOfDefaultPermissions, False))
        Filter.PermissionConditions.Add(Condition(FilterCondition.FilterTargetType.PermissionIsInherited, False))
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        Settings.DoNotIncludeChildObjects = True
        Settings.Filter = SavedAndLoaded(Filter)

        Dim Sales As ADObjectResult = Run(Settings).Single()

        ' The seeded entries; the organizationalUnit defaults (System, Domain Admins, Account
        ' Operators, ...) are gone. The fifth names a deleted account, so shows its SID.
        Assert.Equal(5, Sales.ACL.Count)
        ' The deleted account's name is its SID, so it is left out here. Ordinal order puts the
        ' CORP names before Everyone.
        Assert.Equal({"CORP\Helpdesk", "CORP\Sales Managers", "CORP\Sales Team", "Everyone"},
                     Sales.ACL.Select(Function(p) p.Principal.DomainAndUsername).Where(Function(n) Not n.StartsWith("S-1-5-21-")).OrderBy(Function(n) n, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub SchemaListsComeFromTheDirectory()
        ' rightsGuid is text, stored in mixed case as in AD, so those GUIDs are compared as GUIDs.
        Dim Classes As List(Of ADSchemaEntry) = ADSchemaEntry.GetAllClasses(TestDomain.DomainName, TestDomain.ReporterUsername, TestDomain.ReporterPassword)
        ' Class and attribute GUIDs are compared as text, which requires them to come back in
        ' lower case.
        Assert.Contains(Classes, Function(c) c.DisplayName = "user" AndAlso c.GUID = "bf967aba-0de6-11d0-a285-00aa003049e2")
        Dim Properties As List(Of ADSchemaEntry) = ADSchemaEntry.GetAllProperties(TestDomain.DomainName, TestDomain.ReporterUsername, TestDomain.ReporterPassword)
        Assert.Contains(Properties, Function(p) p.DisplayName = "sAMAccountName" AndAlso p.GUID = "3e0abfd0-126a-11d0-a060-00aa006c33ed")
        Assert.Contains(Properties, Function(p) p.DisplayName = "Personal Information  (property set)" AndAlso New Guid(p.GUID) = New Guid("77b5b886-944a-11d1-aebd-0000f80367c1"))
        Assert.Contains(ADSchemaEntry.GetAllExtendedRights(TestDomain.DomainName, TestDomain.ReporterUsername, TestDomain.ReporterPassword),
                        Function(r) r.DisplayName = "User Force Change Password" AndAlso New Guid(r.GUID) = New Guid("00299570-246d-11d0-a768-00aa006e0529") AndAlso r.Type = ADSchemaEntry.SchemaEntryType.ExtendedRight)
        Assert.Contains(ADSchemaEntry.GetAllValidatedWrites(TestDomain.DomainName, TestDomain.ReporterUsername, TestDomain.ReporterPassword),
                        Function(w) w.DisplayName = "Validated SPN" AndAlso New Guid(w.GUID) = New Guid("f3a64788-5306-11d1-a9c5-0000f80367c1") AndAlso w.Type = ADSchemaEntry.SchemaEntryType.ValidatedWrite)
        ' Binds to the schema with the reporter's credentials. Using disposes the entry
        ' afterwards.
        Using SchemaRoot As New DirectoryEntry("LDAP://" & TestDomain.DomainName & "/" & SchemaDn)
            SchemaRoot.Username = TestDomain.ReporterUsername
            SchemaRoot.Password = TestDomain.ReporterPassword
            ' Given a property set's GUID, GetPropertySetMembers returns the attributes in that
            ' set.
            Assert.Contains(ADSchemaEntry.GetPropertySetMembers(SchemaRoot, "77b5b886-944a-11d1-aebd-0000f80367c1"), Function(a) a.DisplayName = "telephoneNumber")
        End Using
    End Sub

    <Fact>
    Public Sub GenericRightsMapToDirectoryRightsAndOtherRightsStay()
        ' GENERIC_READ with the right to read the audit entries (SACL)
        Assert.Equal(ActiveDirectoryRights.GenericRead Or ActiveDirectoryRights.AccessSystemSecurity,
                     GenericPermissionsMapper.MapGenericRights(CType(&H80000000 Or ActiveDirectoryRights.AccessSystemSecurity, ActiveDirectoryRights)))
    End Sub

    <Theory>
    <InlineData("localhost", "wrong password")>
    <InlineData("localhost:1", TestDomain.ReporterPassword)>
    Public Sub BadCredentialsOrUnreachableServerEndTheReportWithAFatalError(ByVal LdapServer As String, ByVal Password As String)
        ' One data row sends a wrong password to a reachable server; the other uses port 1, where
        ' no server answers.
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        Settings.LdapServer = LdapServer
        Settings.Password = Password
        Dim Errors As New List(Of ErrorDetails)
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' RunReport must raise a FatalError event and then throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Sub() Run(Settings, Errors))
        Assert.Contains(Errors, Function(e) e.Type = ErrorDetails.ErrorType.FatalError)
        ' The time bound makes sure an unreachable server fails fast rather than waiting out a
        ' long timeout.
        Assert.True(Watch.Elapsed.TotalSeconds < 20)
    End Sub
End Class
