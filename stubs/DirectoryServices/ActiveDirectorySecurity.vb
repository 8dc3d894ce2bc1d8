' Stands in for Windows' System.DirectoryServices.ActiveDirectorySecurity and
' ActiveDirectoryAccessRule, built on mscorlib's DirectoryObjectSecurity / ObjectAccessRule
' (which work under Mono). Adds what Mono's SDDL parser lacks: domain-relative SID aliases.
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

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>As ObjectSecurity's, after replacing domain-relative aliases by SID strings.</summary>
    Public Shadows Sub SetSecurityDescriptorSddlForm(ByVal sddlForm As String, ByVal includeSections As AccessControlSections)
        MyBase.SetSecurityDescriptorSddlForm(ResolveDomainAliases(sddlForm), includeSections)
    End Sub

    Private Shared Function ResolveDomainAliases(ByVal Sddl As String) As String
        ' Trustees stand as O:xx, G:xx or as the last field of an ACE "(...;...;xx)".
        Return Regex.Replace(Sddl, "(?<=(?:^|[OG]:)|;)([A-Z]{2})(?=\)|[DGS]:|$)",
            Function(m)
                Dim Rid As Integer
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
