' Stands in for the enumerations of Windows' System.DirectoryServices (ADSI client) that the
' projects use: ActiveDirectoryRights (the real access-mask values), ActiveDirectorySecurityInheritance
' and AuthenticationTypes.

<Flags>
Public Enum ActiveDirectoryRights
    CreateChild = &H1
    DeleteChild = &H2
    ListChildren = &H4
    Self = &H8
    ReadProperty = &H10
    WriteProperty = &H20
    DeleteTree = &H40
    ListObject = &H80
    ExtendedRight = &H100
    Delete = &H10000
    ReadControl = &H20000
    GenericExecute = &H20004
    GenericWrite = &H20028
    GenericRead = &H20094
    WriteDacl = &H40000
    WriteOwner = &H80000
    GenericAll = &HF01FF
    Synchronize = &H100000
    AccessSystemSecurity = &H1000000
End Enum

Public Enum ActiveDirectorySecurityInheritance
    None = 0
    All = 1
    Descendents = 2
    SelfAndChildren = 3
    Children = 4
End Enum

''' <summary>Accepted for compatibility; binds are LDAP simple binds whatever is set.</summary>
<Flags>
Public Enum AuthenticationTypes
    None = 0
    Secure = 1
End Enum
