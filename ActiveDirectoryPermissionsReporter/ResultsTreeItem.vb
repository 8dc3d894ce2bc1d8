Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.WpfCommon

''' <summary>
''' A node of the results tree. Permission and group member nodes are also the rows of the table
''' view. A node made for a result still being reported follows the result's events, which arrive on the report
''' thread and are handled on the UI thread.
''' </summary>
Public Class ResultsTreeItem
    Implements INotifyPropertyChanged

    Public Enum TreeItemType
        ADObject
        PermissionsParentNode
        PermissionsNode
        GroupMemberNode
        ErrorNode
        ChildLeafObjectsNode
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property NodeType As TreeItemType
    ''' <summary>
    ''' The AD object of the node, or the object a permission or group member row belongs to.
    ''' </summary>
    Public Property ADObjectData As ADObjectResult
    ''' <summary>
    ''' For a group member node, a copy of the group's permission entry with the member as
    ''' principal.
    ''' </summary>
    Public Property PermissionData As PermissionEntry
    Public Property GroupMemberData As GroupMember
    Public Property Parent As ResultsTreeItem
    Public Property Children As SortableObservableCollection(Of ResultsTreeItem)

    Private _IsExpanded As Boolean
    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            _IsExpanded = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsExpanded"))
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the node of an AD object with its permission nodes. Child objects are added by the
    ''' caller, or as the report adds them.
    ''' </summary>
    Public Sub New(Result As ADObjectResult, Parent As ResultsTreeItem)
        NodeType = TreeItemType.ADObject
        ADObjectData = Result
        Me.Parent = Parent
        Children = New SortableObservableCollection(Of ResultsTreeItem)
        AddPermissionsNodes()

        AddHandler Result.ChildObjectAdded, Sub(child) OnUiThread(Sub() AddChildObjectNode(New ResultsTreeItem(child, Me)))
        AddHandler Result.PermissionRemoved, Sub(permission) OnUiThread(Sub() RemovePermissionNode(permission))
        AddHandler Result.FilterStatusChanged, Sub() OnUiThread(AddressOf FilterStatusChanged)
    End Sub

#Region "Tree structure"

    ''' <summary>
    ''' Adds a node per permission entry of the object, under a "Permissions" node when that option
    ''' is on, ahead of the child objects. Entries already marked as not matching the filter are
    ''' left out. Only AD object nodes hold permissions.
    ''' </summary>
    Public Sub AddPermissionsNodes()
        If NodeType <> TreeItemType.ADObject OrElse ADObjectData Is Nothing OrElse ADObjectData.ACL Is Nothing Then Return
        Dim permissions = ADObjectData.ACL.Where(Function(p) p.FilterState <> FilterDefinition.FilterStatus.DoesNotMatchFilter).ToList
        If permissions.Count = 0 Then Return

        Dim target = Children
        If Core.PermissionsInSeparateTreeNode Then
            Dim holder As New ResultsTreeItem With {.NodeType = TreeItemType.PermissionsParentNode, .ADObjectData = ADObjectData, .Parent = Me,
                                                    .Children = New SortableObservableCollection(Of ResultsTreeItem)}
            Children.Insert(0, holder)
            target = holder.Children
        End If

        For i = 0 To permissions.Count - 1
            target.Insert(i, CreatePermissionNode(permissions(i)))
        Next
    End Sub

    Private Function CreatePermissionNode(Permission As PermissionEntry) As ResultsTreeItem
        Dim node As New ResultsTreeItem With {.NodeType = TreeItemType.PermissionsNode, .ADObjectData = ADObjectData, .PermissionData = Permission, .Parent = Me,
                                              .Children = New SortableObservableCollection(Of ResultsTreeItem)}
        If Permission.Principal IsNot Nothing AndAlso Permission.Principal.GroupMembers IsNot Nothing Then
            ' Copying an entry copies its principal's member list, so the list is copied once
            ' here rather than once per member.
            Dim memberTemplate = Permission.Copy
            memberTemplate.Principal = Nothing
            For Each member In Permission.Principal.GroupMembers
                Dim memberPermission = memberTemplate.Copy
                memberPermission.Principal = member.Principal
                node.Children.Add(New ResultsTreeItem With {.NodeType = TreeItemType.GroupMemberNode, .ADObjectData = ADObjectData, .PermissionData = memberPermission,
                                                            .GroupMemberData = member, .Parent = node, .Children = New SortableObservableCollection(Of ResultsTreeItem)})
            Next
        End If
        Return node
    End Function

    ''' <summary>
    ''' Adds a child object's node; a common leaf object goes under the leaf objects node when
    ''' that option is on.
    ''' </summary>
    Private Sub AddChildObjectNode(Child As ResultsTreeItem)
        If Core.LeafObjectsInSeparateTreeNode AndAlso Child.ADObjectData.IsCommonLeafObject Then
            Dim leafNode = Children.FirstOrDefault(Function(c) c.NodeType = TreeItemType.ChildLeafObjectsNode)
            If leafNode Is Nothing Then
                leafNode = New ResultsTreeItem With {.NodeType = TreeItemType.ChildLeafObjectsNode, .ADObjectData = ADObjectData, .Parent = Me,
                                                     .Children = New SortableObservableCollection(Of ResultsTreeItem)}
                Children.Add(leafNode)
            End If
            leafNode.Children.Add(Child)
        Else
            Children.Add(Child)
        End If
    End Sub

    ''' <summary>
    ''' Removes the first node matching the test from Children or from a grouping node in it.
    ''' </summary>
    Private Sub RemoveNode(Test As Func(Of ResultsTreeItem, Boolean))
        For Each list In {Children}.Concat(Children.Where(Function(c) c.NodeType = TreeItemType.PermissionsParentNode OrElse c.NodeType = TreeItemType.ChildLeafObjectsNode).Select(Function(c) c.Children)).ToList
            Dim node = list.FirstOrDefault(Test)
            If node IsNot Nothing Then
                list.Remove(node)
                Return
            End If
        Next
    End Sub

    Private Sub RemovePermissionNode(Permission As PermissionEntry)
        RemoveNode(Function(n) n.NodeType = TreeItemType.PermissionsNode AndAlso n.PermissionData Is Permission)
    End Sub

    ''' <summary>
    ''' The report settles an object's filter state after its children: an object kept only for
    ''' its children loses its own permissions, and one that matches nothing leaves its parent.
    ''' </summary>
    Private Sub FilterStatusChanged()
        For i = Children.Count - 1 To 0 Step -1
            If Children(i).NodeType = TreeItemType.PermissionsNode OrElse Children(i).NodeType = TreeItemType.PermissionsParentNode Then Children.RemoveAt(i)
        Next
        AddPermissionsNodes()

        If ADObjectData.FilterState = FilterDefinition.FilterStatus.DoesNotMatchFilter AndAlso Parent IsNot Nothing Then
            Parent.RemoveNode(Function(n) n Is Me)
        End If
    End Sub

    Private Shared Sub OnUiThread(Action As Action)
        If Application.Current Is Nothing Then Return
        If Application.Current.Dispatcher.CheckAccess Then
            Action()
        Else
            Application.Current.Dispatcher.Invoke(Action)
        End If
    End Sub

#End Region

#Region "Display"

    Public ReadOnly Property DisplayText As String
        Get
            Select Case NodeType
                Case TreeItemType.ADObject
                    ' A root shows its path, so the domain shows as its DNS name.
                    Return If(Parent Is Nothing, ADObjectData.DisplayPath, ADObjectData.Name)
                Case TreeItemType.PermissionsParentNode
                    Return "Permissions"
                Case TreeItemType.ChildLeafObjectsNode
                    Return "Users, computers, groups and contacts"
                Case TreeItemType.PermissionsNode
                    Return PermissionData.Principal.DomainAndUsername & " - " & PermissionData.AllowOrDenyDisplayText & ": " & PermissionData.PermissionsDisplayText
                Case TreeItemType.GroupMemberNode
                    Return PermissionData.Principal.DomainAndUsername & " (" & GroupMemberData.MembershipType.ToString & " member of " & FromGroup & ")"
                Case Else
                    Return "Error"
            End Select
        End Get
    End Property

    Public ReadOnly Property Icon As ImageSource
        Get
            Select Case NodeType
                Case TreeItemType.ADObject
                    Return GetIcon(ADObjectData.ObjectType, Icons.ContainerImage)
                Case TreeItemType.PermissionsNode, TreeItemType.GroupMemberNode
                    Return GetIcon(PermissionData.Principal.Type, Icons.UserImage)
                Case TreeItemType.ChildLeafObjectsNode
                    Return Icons.UserImage
                Case Else
                    Return Icons.ContainerImage
            End Select
        End Get
    End Property

    Private Shared Function GetIcon(ObjectType As DomainInfo.AdObjectType, DefaultImage As ImageSource) As ImageSource
        Select Case ObjectType
            Case DomainInfo.AdObjectType.OrganizationalUnit
                Return Icons.OrgImage
            Case DomainInfo.AdObjectType.User
                Return Icons.UserImage
            Case DomainInfo.AdObjectType.Computer
                Return Icons.ComputerImage
            Case DomainInfo.AdObjectType.Contact
                Return Icons.ContactImage
            Case DomainInfo.AdObjectType.WindowsGroup
                Return Icons.GroupImage
            Case Else
                Return DefaultImage
        End Select
    End Function

#End Region

    ''' <summary>
    ''' The group a group member row comes from; empty on the group's own row.
    ''' </summary>
    Public ReadOnly Property FromGroup As String
        Get
            Return GroupMemberData?.ParentGroupName
        End Get
    End Property

End Class
