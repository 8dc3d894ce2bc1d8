Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Permissions
Imports Xunit

''' <summary>
''' The accounts behind permission entries and owners in reports on OU=Sales of the test domain:
''' names, types, display names, group members, and filters that look through membership.
''' </summary>
Public Class AccountTests
    ''' <summary>
    ''' Both caches follow the one Cached flag, so a test can compare a fully cached run with a
    ''' fully uncached one. The handlers capture Root and Errors through closures. If
    ''' RootResultFound never fires, Root stays Nothing. If it fires more than once, the last root
    ''' wins. Errors collects every reported problem, warnings included.
    ''' </summary>
    Private Shared Function RunSalesReport(ByVal Settings As ReportSettings, Optional ByVal Cached As Boolean = True) As (Root As ADObjectResult, Errors As List(Of ErrorDetails))
        Dim Reporter As New PermissionsReporter With {.CachePrincipalDetails = Cached, .CacheGroupMembership = Cached}
        Dim Root As ADObjectResult = Nothing
        Dim Errors As New List(Of ErrorDetails)
        ' The handlers are attached before RunReport because the results are read as soon as it
        ' returns.
        AddHandler Reporter.RootResultFound, Sub(r) Root = r
        AddHandler Reporter.ErrorEncountered, Sub(e) Errors.Add(e)
        Reporter.RunReport(Settings)
        Return (Root, Errors)
    End Function

    ''' <summary>
    ''' OU=Sales with owners, display names and all three kinds of members; only OU=Sales itself
    ''' unless Children is set.
    ''' </summary>
    Private Shared Function SalesSettings(Optional ByVal Children As Boolean = False) As ReportSettings
        ' Every principal lookup is switched on. DoNotIncludeChildObjects is the inverse of
        ' Children, so the default call reads OU=Sales alone.
        Dim Settings As ReportSettings = TestDomain.SalesReportSettings()
        Settings.GetOwners = True
        Settings.GetDisplayNames = True
        Settings.GetDirectMembers = True
        Settings.GetNestedMembers = True
        Settings.GetPrimaryMembers = True
        Settings.DoNotIncludeChildObjects = Not Children
        Return Settings
    End Function

    Private Shared Function AllObjects(ByVal Root As ADObjectResult) As IEnumerable(Of ADObjectResult)
        ' Flattens the tree depth first, each object before its own subtree. A root with children
        ' A (holding A1) and B yields root, A, A1, B.
        Return {Root}.Concat(Root.Children.SelectMany(AddressOf AllObjects))
    End Function

    Private Shared Function Principal(ByVal Root As ADObjectResult, ByVal Name As String) As PrincipalDetails
        ' First throws when no entry names the account, so a missing account fails the test here.
        ' When several entries share the account, the first entry's details are used.
        Return Root.ACL.First(Function(p) p.Principal.PrincipalName = Name).Principal
    End Function

    ''' <summary>"Direct:CORP\alice|Direct:CORP\Sales Managers|..." sorted.</summary>
    Private Shared Function Members(ByVal Group As PrincipalDetails) As String
        ' Sorting ignoring case makes the text independent of the order the reporter gathered
        ' members in. A group with no members gives an empty string.
        Return String.Join("|", Group.GroupMembers.Select(Function(m) m.MembershipType.ToString & ":" & m.Principal.DomainAndUsername).OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>Runs one of Samba's tools against the test domain controller as Administrator.</summary>
    Private Shared Function AsAdministrator(ByVal Tool As String, ByVal Arguments As String, Optional ByVal Input As String = "") As String
        ' Every call gets the local LDAP URL and the administrator credentials appended after the
        ' caller's own arguments.
        Dim Start As New ProcessStartInfo(Tool, Arguments & " -H ldap://127.0.0.1 -U ""CORP\Administrator%Adm1n!Pass2026""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using Running As Process = Process.Start(Start)
            Running.StandardInput.Write(Input)
            ' Closing standard input ends the input for tools that read LDIF from it. With the
            ' default empty Input, the close alone does this.
            Running.StandardInput.Close()
            ' Output is read to the end before waiting, so a tool that fills the pipe cannot block
            ' WaitForExit.
            Dim Output As String = Running.StandardOutput.ReadToEnd()
            Running.WaitForExit()
            Return Output
        End Using
    End Function

    Private Shared Function SidOf(ByVal Dn As String) As String
        ' Reads only the object's objectSid at base scope and takes the first output line that
        ' starts with "objectSid: ". Substring(11) drops that 11-character prefix and leaves the
        ' SID text. First throws if the object does not exist.
        Return AsAdministrator("ldbsearch", "-s base -b """ & Dn & """ objectSid").Split(CChar(vbLf)).First(Function(l) l.StartsWith("objectSid: ")).Substring(11)
    End Function

    <Fact>
    Public Sub SalesReportNamesAccountsOwnersAndGroupMembers()
        ' Children are included so that owners of every object below OU=Sales are checked, not
        ' just the OU's.
        Dim Report = RunSalesReport(SalesSettings(Children:=True))

        Dim Team As PrincipalDetails = Principal(Report.Root, "CORP\Sales Team")
        Assert.Equal(DomainInfo.AdObjectType.WindowsGroup, Team.Type)
        Assert.Equal("Sales Team", Team.DisplayName)
        ' One group carries all three kinds of membership, so this string shows that direct,
        ' nested and primary lookups were all applied.
        Assert.Equal("Direct:CORP\alice|Direct:CORP\Sales Managers|Nested:CORP\bob|Primary:CORP\carol", Members(Team))
        ' Members are full principal records, with display name and account type looked up, not
        ' just names.
        Assert.Equal("Alice Archer", Team.GroupMembers.First(Function(m) m.Principal.PrincipalName = "CORP\alice").Principal.DisplayName)
        Assert.Equal(DomainInfo.AdObjectType.User, Team.GroupMembers.First(Function(m) m.Principal.PrincipalName = "CORP\alice").Principal.Type)

        Dim Objects As List(Of ADObjectResult) = AllObjects(Report.Root).ToList
        Assert.Contains(Objects, Function(o) o.Name = "SALES-PC01")
        For Each Item As ADObjectResult In Objects
            ' The distinguished name is the failure message, so a failing case names the object
            ' whose owner stayed unresolved.
            Assert.False(Item.Owner.NameCannotBeResolved, Item.DistinguishedName)
            Assert.StartsWith("CORP\", Item.Owner.PrincipalName)
        Next

        Dim Names As List(Of String) = Report.Root.ACL.Select(Function(p) p.Principal.PrincipalName).ToList
        Assert.Contains("Everyone", Names)
        Assert.Contains("NT AUTHORITY\Authenticated Users", Names)
        ' SYSTEM is matched ignoring case because its spelling can differ in case. Only the
        ' BUILTIN prefix is checked, not a particular account.
        Assert.Contains(Names, Function(n) String.Equals(n, "NT AUTHORITY\SYSTEM", StringComparison.OrdinalIgnoreCase))
        Assert.Contains(Names, Function(n) n.StartsWith("BUILTIN\"))
    End Sub

    <Theory>
    <InlineData("Nested", "Direct:CORP\alice|Direct:CORP\Sales Managers|Primary:CORP\carol")>
    <InlineData("Primary", "Direct:CORP\alice|Direct:CORP\Sales Managers|Nested:CORP\bob")>
    <InlineData("Direct", "")>
    Public Sub EachMemberOptionTurnedOffDropsThoseMembers(ByVal OptionOff As String, ByVal Expected As String)
        ' Members are only gathered when direct members are asked for, so without them none are shown.
        Dim Settings As ReportSettings = SalesSettings()
        ' Each data row changes at most one flag. Any other OptionOff text would leave all three
        ' on.
        If OptionOff = "Nested" Then Settings.GetNestedMembers = False
        If OptionOff = "Primary" Then Settings.GetPrimaryMembers = False
        If OptionOff = "Direct" Then Settings.GetDirectMembers = False
        ' SalesSettings() without Children reports only OU=Sales, where the group's entry is
        ' looked up.
        Assert.Equal(Expected, Members(Principal(RunSalesReport(Settings).Root, "CORP\Sales Team")))
    End Sub

    <Fact>
    Public Sub CachingOnAndOffGiveTheSamePrincipals()
        ' Owners are looked up without members, so with caching they may share a member list
        ' gathered for a permission entry; only their names are compared.
        Dim Describe = Function(Root As ADObjectResult) String.Join(Environment.NewLine, AllObjects(Root).SelectMany(
            Function(o) o.ACL.Select(Function(p) p.Principal.SidString & " " & p.Principal.PrincipalName & " " & p.Principal.DisplayName & " " & p.Principal.Type.ToString & " " & Members(p.Principal)).Concat(
                {o.DistinguishedName & " owner " & o.Owner.PrincipalName & " " & o.Owner.Type.ToString})))
        ' One line per permission entry (SID, name, display name, type, members) plus one owner
        ' line per object. Any difference in content or order between the cached and uncached runs
        ' fails the equality.
        Dim Cached As String = Describe(RunSalesReport(SalesSettings(Children:=True)).Root)
        Assert.Equal(Cached, Describe(RunSalesReport(SalesSettings(Children:=True), Cached:=False).Root))
        ' Guards against both descriptions being empty or equally bare. The text must hold the
        ' name, display name and type of the group, followed by the start of its sorted member
        ' list.
        Assert.Contains("CORP\Sales Team Sales Team WindowsGroup Direct:CORP\alice", Cached)
    End Sub

    <Fact>
    Public Sub SidOfADeletedAccountStaysASidWithAWarning()
        Dim Report = RunSalesReport(SalesSettings())
        ' Single requires exactly one unresolvable entry on the OU, seeded for a deleted account.
        Dim Gone As PrincipalDetails = Report.Root.ACL.Single(Function(p) p.Principal.NameCannotBeResolved).Principal
        ' Domain account SIDs start with S-1-5-21-. The unresolved name falls back to the SID text
        ' itself.
        Assert.StartsWith("S-1-5-21-", Gone.PrincipalName)
        Assert.Equal(Gone.SidString, Gone.PrincipalName)
        ' The warning's details must carry the same SID, so the log ties back to the entry.
        Assert.Contains(Report.Errors, Function(e) e.Type = ErrorDetails.ErrorType.Warning AndAlso e.Details.Contains(Gone.SidString))
    End Sub

    <Fact>
    Public Sub GroupsHoldingEachOtherAreExpandedOnce()
        ' Two groups in OU=IT that hold each other, and an entry for the second on the first
        Const LoopA As String = "CN=Loop A,OU=IT," & TestDomain.DomainDn, LoopB As String = "CN=Loop B,OU=IT," & TestDomain.DomainDn
        ' The LDIF holds three records separated by blank lines. Loop A must exist before Loop B
        ' can list it as a member, so the loop is closed by a third record that modifies Loop A.
        AsAdministrator("ldbmodify", "", "dn: " & LoopA & vbLf & "changetype: add" & vbLf & "objectClass: group" & vbLf & "sAMAccountName: Loop A" & vbLf & vbLf &
            "dn: " & LoopB & vbLf & "changetype: add" & vbLf & "objectClass: group" & vbLf & "sAMAccountName: Loop B" & vbLf & "member: " & LoopA & vbLf & vbLf &
            "dn: " & LoopA & vbLf & "changetype: modify" & vbLf & "add: member" & vbLf & "member: " & LoopB & vbLf)
        ' Finally deletes both groups even when an assertion fails, so a rerun does not meet
        ' existing objects.
        Try
            Dim SidB As String = SidOf(LoopB)
            ' The SDDL ACE allows Loop B to read properties on Loop A, which puts Loop B into Loop
            ' A's permission list.
            AsAdministrator("samba-tool", "dsacl set --objectdn=""" & LoopA & """ --sddl=""(A;;RP;;;" & SidB & ")""")
            Dim Settings As ReportSettings = SalesSettings()
            ' SalesSettings() leaves child objects off, so only Loop A itself is reported.
            Settings.RootDn = LoopA

            ' With caching off, the second Loop B comes from a fresh lookup rather than a shared
            ' cached record.
            Dim B As PrincipalDetails = Principal(RunSalesReport(Settings, Cached:=False).Root, "CORP\Loop B")
            Assert.Equal("Direct:CORP\Loop A", Members(B))
            ' Met again under Loop A, Loop B is named but not expanded a second time
            Dim BAgain As PrincipalDetails = B.GroupMembers.Single.Principal.GroupMembers.Single.Principal
            ' Each Single on the way requires exactly one member per group. The SID identifies the
            ' inner principal as Loop B again.
            Assert.Equal(B.SidString, BAgain.SidString)
            Assert.Empty(BAgain.GroupMembers)
        Finally
            AsAdministrator("ldbdel", """" & LoopA & """ """ & LoopB & """")
        End Try
    End Sub

    <Fact>
    Public Sub ObjectAclConditionLooksThroughMembershipThatTheReportDoesNotShow()
        ' An OU owned by Domain Admins whose only entries are the reporter's and one for Sales
        ' Managers, of which bob is a direct member
        Const Vault As String = "OU=Vault,OU=IT," & TestDomain.DomainDn
        ' The descriptor in SDDL sets Domain Admins as owner and group. The P flag protects the
        ' DACL, so nothing is inherited from OU=IT. The reporter's own entry lets it list and read
        ' the OU and its security descriptor. Both SidOf lookups run before ldbmodify, while the
        ' string is being built.
        AsAdministrator("ldbmodify", "", "dn: " & Vault & vbLf & "changetype: add" & vbLf & "objectClass: organizationalUnit" & vbLf & "nTSecurityDescriptor: O:DAG:DAD:P(A;;RPLCLORC;;;" &
            SidOf("CN=reporter,CN=Users," & TestDomain.DomainDn) & ")(A;;RP;;;" & SidOf("CN=Sales Managers," & TestDomain.SalesDn) & ")" & vbLf)
        Try
            Dim Settings As ReportSettings = SalesSettings()
            Settings.RootDn = Vault
            ' Members are not gathered for display, so only the filter itself can look through the
            ' group's membership.
            Settings.GetDirectMembers = False
            Settings.Filter = New FilterDefinition
            ' The ObjectAcl condition takes another condition as its value and matches entries
            ' against it. The inner condition accepts an entry whose account is "bob" or a group
            ' with "bob" as a direct member; here only Sales Managers qualifies.
            Settings.Filter.ObjectConditions.Add(New FilterCondition With {.Type = FilterCondition.FilterTargetType.ObjectAcl, .Operator = FilterCondition.FilterOperator.Contains,
                .Value = New FilterCondition With {.Type = FilterCondition.FilterTargetType.PermissionPrincipalUsername, .Operator = FilterCondition.FilterOperator.Equals, .Value = "bob", .Options = FilterCondition.FilterOption.CheckDirectGroupMembers}})

            Dim Report = RunSalesReport(Settings)
            ' MatchesFilter on the root shows that the OU itself matched, not merely something
            ' below it.
            Assert.Equal(FilterDefinition.FilterStatus.MatchesFilter, Report.Root.FilterState)
            ' The owner, a group met nowhere in the entries, is looked up with its members too
            Assert.Equal("CORP\Domain Admins", Report.Root.Owner.PrincipalName)
            ' No errors means the owner and membership lookups behind the filter all succeeded.
            Assert.Empty(Report.Errors)
        Finally
            AsAdministrator("ldbdel", """" & Vault & """")
        End Try
    End Sub

    <Theory>
    <InlineData(FilterCondition.FilterTargetType.PermissionPrincipalUsername, "Sales Team", FilterCondition.FilterOption.None, "CORP\Sales Team", "CORP\Sales Managers")>
    <InlineData(FilterCondition.FilterTargetType.PermissionPrincipalAccountType, DomainInfo.AdObjectType.User, FilterCondition.FilterOption.None, "NT AUTHORITY\System", "CORP\Sales Team")>
    <InlineData(FilterCondition.FilterTargetType.PermissionPrincipalUsername, "bob", FilterCondition.FilterOption.CheckAllGroupMembers, "CORP\Sales Team", "CORP\Helpdesk")>
    <InlineData(FilterCondition.FilterTargetType.PermissionPrincipalUsername, "bob", FilterCondition.FilterOption.CheckDirectGroupMembers, "CORP\Sales Managers", "CORP\Sales Team")>
    <InlineData(FilterCondition.FilterTargetType.PermissionPrincipalUsername, "carol", FilterCondition.FilterOption.CheckDirectGroupMembers, "CORP\Sales Team", "CORP\Sales Managers")>
    Public Sub PermissionFilterMatchesAccountsAndThroughMembership(ByVal Target As FilterCondition.FilterTargetType, ByVal Value As Object, ByVal Options As FilterCondition.FilterOption, ByVal Kept As String, ByVal Dropped As String)
        ' Each row is one Equals condition on the permission entries. Kept must survive and
        ' Dropped must be filtered out. The bare "Sales Team" still matches the account with its
        ' CORP prefix. The type row keeps SYSTEM and drops the group. With all members, "bob"
        ' keeps the group he is nested in. With direct members only, he keeps Sales Managers and
        ' not Sales Team. "carol" shows that a primary member counts as a direct one.
        Dim Settings As ReportSettings = SalesSettings()
        Settings.Filter = New FilterDefinition
        Settings.Filter.PermissionConditions.Add(New FilterCondition With {.Type = Target, .Operator = FilterCondition.FilterOperator.Equals, .Value = Value, .Options = Options})
        Dim Names As List(Of String) = RunSalesReport(Settings).Root.ACL.Select(Function(p) p.Principal.PrincipalName).ToList
        ' Kept is compared ignoring case because the SYSTEM row spells it "System". Dropped is
        ' compared exactly.
        Assert.Contains(Kept, Names, StringComparer.OrdinalIgnoreCase)
        Assert.DoesNotContain(Dropped, Names)
    End Sub
End Class
