Imports System.DirectoryServices
Imports System.Security.Principal

Namespace Global.Prinovan.ActiveDirectory
    ''' <summary>
    ''' Directory searches that the report engine shares.
    ''' </summary>
    Public Class DomainSearcher
        ''' <summary>
        ''' Turns a GUID into the escaped octet string that LDAP filters on binary GUID attributes
        ''' (schemaIDGUID, attributeSecurityGUID) take, in the byte order the directory stores.
        ''' </summary>
        Public Shared Function GetGuidLdapQuery(ByVal GuidString As String) As String
            Dim Query As String = String.Empty
            For Each Octet As Byte In New System.Guid(GuidString).ToByteArray()
                Query &= "\" & Octet.ToString("x2")
            Next
            Return Query
        End Function

        ''' <summary>
        ''' The SIDs of the group's direct members, read from its member values. Large groups
        ''' hand these out in ranges, so they are read range by range. A foreign security
        ''' principal's name is its SID. Members without a SID (contacts) are left out.
        ''' </summary>
        Public Shared Function GetGroupMembersSids(ByVal GroupEntry As DirectoryEntry) As List(Of String)
            Dim MemberDns As New List(Of String)
            Dim RangeStart As Integer = 0
            Do While RangeStart >= 0
                Using Searcher As New DirectorySearcher(GroupEntry)
                    Searcher.Filter = "(objectClass=*)"
                    Searcher.PropertiesToLoad.Add("member;range=" & RangeStart & "-*")
                    Using Results As SearchResultCollection = Searcher.FindAll()
                        RangeStart = -1
                        If Results.Count = 0 Then Exit Do
                        For Each PropertyName As String In Results(0).Properties.PropertyNames
                            If Not PropertyName.StartsWith("member;range=", StringComparison.OrdinalIgnoreCase) Then Continue For
                            For Each MemberDn As String In Results(0).Properties(PropertyName)
                                MemberDns.Add(MemberDn)
                            Next
                            ' "member;range=0-1499" means more follow; a range ending in "*" is the last.
                            Dim RangeEnd As String = PropertyName.Substring(PropertyName.LastIndexOf("-"c) + 1)
                            If RangeEnd <> "*" Then RangeStart = CInt(RangeEnd) + 1
                        Next
                    End Using
                End Using
            Loop

            Dim ServerPath As String = GroupEntry.Path.Substring(0, GroupEntry.Path.IndexOf("/"c, "LDAP://".Length) + 1)
            Dim Sids As New List(Of String)
            For Each MemberDn As String In MemberDns
                If MemberDn.IndexOf(",CN=ForeignSecurityPrincipals,", StringComparison.OrdinalIgnoreCase) > 0 Then
                    Sids.Add(MemberDn.Substring(3, MemberDn.IndexOf(","c) - 3))
                    Continue For
                End If
                Using MemberEntry As New DirectoryEntry(ServerPath & MemberDn.Replace("/", "\/"))
                    MemberEntry.AuthenticationType = AuthenticationTypes.Secure
                    If Not String.IsNullOrEmpty(GroupEntry.Username) Then
                        MemberEntry.Username = GroupEntry.Username
                        MemberEntry.Password = GroupEntry.Password
                    End If
                    ' Contacts can be members too, but they hold no SID
                    If MemberEntry.Properties.Contains("objectSid") Then Sids.Add(New SecurityIdentifier(DirectCast(MemberEntry.Properties("objectSid").Value, Byte()), 0).Value)
                End Using
            Next
            Return Sids
        End Function

        ''' <summary>
        ''' The accounts under SearchRoot whose primary group is the group, found by its RID in
        ''' primaryGroupID, since the group's member values leave them out. Returns their SIDs,
        ''' or their distinguished names when ReturnSids is False.
        ''' </summary>
        Public Shared Function GetGroupPrimaryMembers(ByVal SearchRoot As DirectoryEntry, ByVal GroupSid As String, ByVal ReturnSids As Boolean) As List(Of String)
            Dim Members As New List(Of String)
            Using Searcher As New DirectorySearcher(SearchRoot)
                Searcher.PageSize = 1000
                Searcher.Filter = "(primaryGroupID=" & GroupSid.Substring(GroupSid.LastIndexOf("-"c) + 1) & ")"
                Searcher.PropertiesToLoad.AddRange(New String() {"objectSid", "distinguishedName"})
                Using Results As SearchResultCollection = Searcher.FindAll()
                    For Each Result As SearchResult In Results
                        If ReturnSids Then
                            Members.Add(New SecurityIdentifier(DirectCast(Result.Properties("objectSid")(0), Byte()), 0).Value)
                        Else
                            Members.Add(CStr(Result.Properties("distinguishedName")(0)))
                        End If
                    Next
                End Using
            End Using
            Return Members
        End Function
    End Class
End Namespace
