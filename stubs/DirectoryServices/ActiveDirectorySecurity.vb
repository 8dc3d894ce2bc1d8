' Stands in for Windows' System.DirectoryServices.ActiveDirectorySecurity and
' ActiveDirectoryAccessRule, built on mscorlib's DirectoryObjectSecurity / ObjectAccessRule
' (which work under Mono). The DACL and its protection flag are read from the descriptor itself,
' as Mono's base classes lose some of them, and SDDL aliases Mono lacks (the domain-relative
' ones among them) are resolved before parsing.
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text.RegularExpressions

Public Class ActiveDirectorySecurity
    Inherits DirectoryObjectSecurity

    ''' <summary>
    ''' SID of the domain (and of the forest root domain) whose entry was bound most recently.
    ''' Windows resolves domain-relative SDDL aliases (DA, DU, ...) against its own domain; a
    ''' New ActiveDirectorySecurity here has no server, so it uses the domain last bound to.
    ''' Set by LdapSession when it binds to a server with credentials.
    ''' </summary>
    Friend Shared LastDomainSid As String
    Friend Shared LastRootDomainSid As String

    ' Alias -> RID in the domain; the second table in the forest root domain.
    Private Shared ReadOnly DomainAliases As New Dictionary(Of String, Integer) From {
        {"LA", 500}, {"LG", 501}, {"DA", 512}, {"DU", 513}, {"DG", 514}, {"DC", 515}, {"DD", 516},
        {"CA", 517}, {"PA", 520}, {"CN", 522}, {"AP", 525}, {"KA", 526}, {"RS", 553}}
    Private Shared ReadOnly RootDomainAliases As New Dictionary(Of String, Integer) From {
        {"RO", 498}, {"SA", 518}, {"EA", 519}, {"EK", 527}}
    ' Well-known aliases that Mono's SDDL parser does not know either.
    Private Shared ReadOnly OtherAliases As New Dictionary(Of String, String) From {
        {"AA", "S-1-5-32-579"}, {"AC", "S-1-15-2-1"}, {"AS", "S-1-18-1"}, {"CD", "S-1-5-32-574"},
        {"CY", "S-1-5-32-569"}, {"ER", "S-1-5-32-573"}, {"ES", "S-1-5-32-576"}, {"HA", "S-1-5-32-578"},
        {"HI", "S-1-16-12288"}, {"IS", "S-1-5-32-568"}, {"LU", "S-1-5-32-559"}, {"LW", "S-1-16-4096"},
        {"ME", "S-1-16-8192"}, {"MP", "S-1-16-8448"}, {"OW", "S-1-3-4"}, {"RA", "S-1-5-32-575"},
        {"RM", "S-1-5-32-580"}, {"SI", "S-1-16-16384"}, {"SS", "S-1-18-2"}, {"UD", "S-1-5-84-0-0-0-0-0"},
        {"WR", "S-1-5-33"}}

    ' Mono's ObjectSecurity keeps neither the descriptor's control flags nor object ACEs that
    ' are inherit-only (its CommonAcl drops them), so the DACL is read from the descriptor
    ' as given, kept here.
    Private _Descriptor As RawSecurityDescriptor

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>A security object holding the given binary security descriptor.</summary>
    Friend Sub New(ByVal Descriptor As Byte())
        MyBase.New()
        SetSecurityDescriptorBinaryForm(Descriptor)
        _Descriptor = New RawSecurityDescriptor(Descriptor, 0)
    End Sub

    ''' <summary>As ObjectSecurity's, after replacing domain-relative aliases by SID strings.</summary>
    Public Shadows Sub SetSecurityDescriptorSddlForm(ByVal sddlForm As String, ByVal includeSections As AccessControlSections)
        ' Mono's parser also refuses ACL sections without entries ("D:", "D:S:" in the schema);
        ' they are read as absent, which gives the same (empty) list of rules.
        Dim Resolved As String = Regex.Replace(ResolveDomainAliases(sddlForm), "[DS]:[A-Z_]*(?=[DS]:|$)", String.Empty)
        _Descriptor = If(Resolved.Length = 0, New RawSecurityDescriptor(ControlFlags.None, Nothing, Nothing, Nothing, Nothing), New RawSecurityDescriptor(Resolved))
        Dim Binary(_Descriptor.BinaryLength - 1) As Byte
        _Descriptor.GetBinaryForm(Binary, 0)
        MyBase.SetSecurityDescriptorBinaryForm(Binary, includeSections)
    End Sub

    ''' <summary>True when the DACL does not inherit from the parent.</summary>
    Public Shadows ReadOnly Property AreAccessRulesProtected As Boolean
        Get
            If _Descriptor Is Nothing Then Return MyBase.AreAccessRulesProtected
            Return (_Descriptor.ControlFlags And ControlFlags.DiscretionaryAclProtected) <> 0
        End Get
    End Property

    ''' <summary>The DACL's access entries in their stored order, as ActiveDirectoryAccessRule.</summary>
    Public Shadows Function GetAccessRules(ByVal includeExplicit As Boolean, ByVal includeInherited As Boolean, ByVal targetType As Type) As AuthorizationRuleCollection
        If _Descriptor Is Nothing Then Return MyBase.GetAccessRules(includeExplicit, includeInherited, targetType)
        Dim Rules As New AuthorizationRuleCollection
        If _Descriptor.DiscretionaryAcl Is Nothing Then Return Rules
        For Each Ace As GenericAce In _Descriptor.DiscretionaryAcl
            Dim Qualified As QualifiedAce = TryCast(Ace, QualifiedAce)
            If Qualified Is Nothing OrElse Qualified.AceQualifier = AceQualifier.SystemAudit OrElse Qualified.AceQualifier = AceQualifier.SystemAlarm Then Continue For
            If Not If(Ace.IsInherited, includeInherited, includeExplicit) Then Continue For
            Dim Identity As IdentityReference = Qualified.SecurityIdentifier
            If targetType IsNot GetType(SecurityIdentifier) Then Identity = Identity.Translate(targetType)
            Dim ObjectType As Guid = Guid.Empty
            Dim InheritedObjectType As Guid = Guid.Empty
            Dim AsObjectAce As ObjectAce = TryCast(Ace, ObjectAce)
            If AsObjectAce IsNot Nothing Then
                If (AsObjectAce.ObjectAceFlags And ObjectAceFlags.ObjectAceTypePresent) <> 0 Then ObjectType = AsObjectAce.ObjectAceType
                If (AsObjectAce.ObjectAceFlags And ObjectAceFlags.InheritedObjectAceTypePresent) <> 0 Then InheritedObjectType = AsObjectAce.InheritedObjectAceType
            End If
            Rules.AddRule(New ActiveDirectoryAccessRule(Identity, Qualified.AccessMask, Ace.IsInherited, Ace.InheritanceFlags, Ace.PropagationFlags, ObjectType, InheritedObjectType,
                If(Qualified.AceQualifier = AceQualifier.AccessAllowed, AccessControlType.Allow, AccessControlType.Deny)))
        Next
        Return Rules
    End Function

    Private Shared Function ResolveDomainAliases(ByVal Sddl As String) As String
        ' Trustees stand as O:xx, G:xx or as the last field of an ACE "(...;...;xx)".
        Return Regex.Replace(Sddl, "(?<=(?:^|[OG]:)|;)([A-Z]{2})(?=\)|[DGS]:|$)",
            Function(m)
                Dim Rid As Integer
                Dim Sid As String = Nothing
                If OtherAliases.TryGetValue(m.Value, Sid) Then Return Sid
                If DomainAliases.TryGetValue(m.Value, Rid) Then Return RequireSid(LastDomainSid, m.Value) & "-" & Rid
                If RootDomainAliases.TryGetValue(m.Value, Rid) Then Return RequireSid(If(LastRootDomainSid, LastDomainSid), m.Value) & "-" & Rid
                Return m.Value
            End Function)
    End Function

    Private Shared Function RequireSid(ByVal Sid As String, ByVal AliasName As String) As String
        If Sid Is Nothing Then Throw New ArgumentException("The SDDL alias " & AliasName & " needs the domain SID; no domain has been bound yet")
        Return Sid
    End Function

    Public Overrides ReadOnly Property AccessRightType As Type
        Get
            Return GetType(ActiveDirectoryRights)
        End Get
    End Property

    Public Overrides ReadOnly Property AccessRuleType As Type
        Get
            Return GetType(ActiveDirectoryAccessRule)
        End Get
    End Property

    Public Overrides ReadOnly Property AuditRuleType As Type
        Get
            Return GetType(ObjectAuditRule)
        End Get
    End Property

    Public Overrides Function AccessRuleFactory(ByVal identityReference As IdentityReference, ByVal accessMask As Integer, ByVal isInherited As Boolean, ByVal inheritanceFlags As InheritanceFlags, ByVal propagationFlags As PropagationFlags, ByVal type As AccessControlType) As AccessRule
        Return New ActiveDirectoryAccessRule(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, Guid.Empty, Guid.Empty, type)
    End Function

    Public Overrides Function AccessRuleFactory(ByVal identityReference As IdentityReference, ByVal accessMask As Integer, ByVal isInherited As Boolean, ByVal inheritanceFlags As InheritanceFlags, ByVal propagationFlags As PropagationFlags, ByVal type As AccessControlType, ByVal objectType As Guid, ByVal inheritedObjectType As Guid) As AccessRule
        Return New ActiveDirectoryAccessRule(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, objectType, inheritedObjectType, type)
    End Function

    ''' <summary>The SACL is never requested (SD flags ask for owner, group and DACL only).</summary>
    Public Overrides Function AuditRuleFactory(ByVal identityReference As IdentityReference, ByVal accessMask As Integer, ByVal isInherited As Boolean, ByVal inheritanceFlags As InheritanceFlags, ByVal propagationFlags As PropagationFlags, ByVal flags As AuditFlags) As AuditRule
        Throw New NotSupportedException("Audit rules are not read")
    End Function
End Class

Public Class ActiveDirectoryAccessRule
    Inherits ObjectAccessRule

    Friend Sub New(ByVal Identity As IdentityReference, ByVal AccessMask As Integer, ByVal IsInherited As Boolean, ByVal InheritanceFlags As InheritanceFlags, ByVal PropagationFlags As PropagationFlags, ByVal ObjectType As Guid, ByVal InheritedObjectType As Guid, ByVal Type As AccessControlType)
        MyBase.New(Identity, AccessMask, IsInherited, InheritanceFlags, PropagationFlags, ObjectType, InheritedObjectType, Type)
    End Sub

    Public ReadOnly Property ActiveDirectoryRights As ActiveDirectoryRights
        Get
            Return CType(AccessMask, ActiveDirectoryRights)
        End Get
    End Property

    ''' <summary>Derived from the inheritance and propagation flags as .NET does.</summary>
    Public ReadOnly Property InheritanceType As ActiveDirectorySecurityInheritance
        Get
            If (InheritanceFlags And InheritanceFlags.ContainerInherit) = 0 Then Return ActiveDirectorySecurityInheritance.None
            Dim InheritOnly As Boolean = (PropagationFlags And PropagationFlags.InheritOnly) <> 0
            Dim NoPropagate As Boolean = (PropagationFlags And PropagationFlags.NoPropagateInherit) <> 0
            If InheritOnly AndAlso NoPropagate Then Return ActiveDirectorySecurityInheritance.Children
            If InheritOnly Then Return ActiveDirectorySecurityInheritance.Descendents
            If NoPropagate Then Return ActiveDirectorySecurityInheritance.SelfAndChildren
            Return ActiveDirectorySecurityInheritance.All
        End Get
    End Property
End Class
