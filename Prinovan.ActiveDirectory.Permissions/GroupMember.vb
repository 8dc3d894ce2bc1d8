''' <summary>
''' Records a principal in a group, how it became a member, and the parent group name.
''' </summary>
Public Class GroupMember

    Public Enum GroupMembershipType
        Direct
        Primary
        Nested
    End Enum

    Public Property Principal As PrincipalDetails
    Public Property MembershipType As GroupMembershipType
    Public Property ParentGroupName As String

End Class
