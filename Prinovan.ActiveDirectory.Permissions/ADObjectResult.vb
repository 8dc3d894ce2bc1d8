' Represents one directory object from a permission scan, with its access entries, owner, dates
' and child objects, linked into a tree through Parent and Children. Read-only properties turn the
' raw fields into display text, and take the name and path from the distinguished name through the
' Paths helper. Listeners learn of changes through events. AddChildObject links a child and raises
' ChildObjectAdded. Processing, filter and permission-removal events fire only when callers invoke
' the matching Raise methods, because setting a property raises nothing.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports Prinovan.WindowsApi.DirectoryServices
Imports Prinovan.WindowsApi
Public Class ADObjectResult
    Implements IComparable(Of ADObjectResult)

    Public Event ChildObjectAdded(ChildObject As ADObjectResult)
    Public Event ProcessingStateChanged()
    Public Event FilterStatusChanged()
    Public Event PermissionRemoved(Permission As PermissionEntry)
    Public Property DistinguishedName As String = String.Empty
    Public Property CreatedDate As Date
    Public Property ModifiedDate As Date
    Public Property ObjectClass As String
    Public Property ObjectType As DomainInfo.AdObjectType
    Public Property ACL As New List(Of PermissionEntry)
    Public Property Children As New List(Of ADObjectResult)
    Public Property Owner As PrincipalDetails
    Public Property FilterState As FilterDefinition.FilterStatus
    Public Property ProcessingState As ResultState
    Public Property InheritsPermissions As Boolean = True
    ''' <summary>
    ''' Left out of XML serialization because a child-to-parent link would form a cycle with
    ''' Children, so Parent is Nothing on a deserialized object.
    ''' </summary>
    <XmlIgnore()>
    Public Property Parent As ADObjectResult
    ''' <summary>
    ''' A new Guid is made for every instance, so identity does not depend on DistinguishedName,
    ''' which can be empty.
    ''' </summary>
    Public Property UniqueID As Guid = Guid.NewGuid()
    Public Property ShowInAdvancedViewOnly As Boolean = False
    Public Property OverrideName As String = String.Empty

    Enum ResultState
        Processing
        Completed
        Errored
        Cancelled
    End Enum
#Region "Runtime"
    ''' <summary>
    ''' OverrideName takes precedence, then the CN taken from DistinguishedName, and an empty string
    ''' when neither is set.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If Not String.IsNullOrEmpty(OverrideName) Then
                Return OverrideName
            End If
            If Not String.IsNullOrEmpty(DistinguishedName) Then
                Return Paths.GetCnFromDistinguishedName(DistinguishedName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property DisplayPath As String
        Get
            If Not String.IsNullOrEmpty(DistinguishedName) Then
                Try
                    ' A domain root holds only DC components and becomes a dotted name. For
                    ' example, "DC=corp,DC=example" loses its first three characters to give
                    ' "corp,DC=example", then becomes "corp.example".
                    If DistinguishedName.StartsWith("DC=", StringComparison.OrdinalIgnoreCase) AndAlso Not DistinguishedName.Contains(",CN=") AndAlso Not DistinguishedName.Contains(",OU=") Then
                        Return DistinguishedName.Remove(0, 3).Replace(",DC=", ".")
                    Else
                        ' Any other object shows its own name, a slash, then its parent container.
                        Return Paths.GetCnFromDistinguishedName(DistinguishedName) & "/" & Paths.GetParentContainerFromPath(DistinguishedName)
                    End If
                Catch ex As Exception
                    ' Exceptions from the path helpers become display text instead of propagating
                    ' to whatever binds to this property.
                    Return ("Error: " & ex.Message.Trim())
                End Try
            Else
                Return "Unknown"
            End If
        End Get
    End Property
    Public ReadOnly Property DisplayPathReversed As String
        Get
            Dim fromPath = DisplayPath
            If String.IsNullOrEmpty(fromPath) Then
                Return String.Empty
            End If
            ' The segments are joined in reverse order with backslashes, so "A/B/C" becomes
            ' "C\B\A", putting the container first.
            Dim splitParts = DisplayPath.Split("/"c)
            Dim path As String = String.Empty
            For i = splitParts.Length - 1 To 0 Step -1
                If i <> 0 Then
                    path &= splitParts(i) & "\"
                Else
                    path &= splitParts(i)
                End If
            Next
            Return path
        End Get
    End Property
    Public ReadOnly Property OwnerDisplayName As String
        Get
            If Owner IsNot Nothing Then
                Return Owner.DomainAndDisplayName
            End If
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property TypeDisplayText As String
        Get
            ' Leaf and Unknown types show the raw ObjectClass, because the type alone does not say
            ' what kind of object it is. Other types use their friendly text.
            If ObjectType = DomainInfo.AdObjectType.Leaf OrElse ObjectType = DomainInfo.AdObjectType.Unknown Then
                If Not String.IsNullOrEmpty(ObjectClass) Then
                    Return ObjectClass
                Else
                    Return "Unknown"
                End If
            Else
                Return DomainInfo.GetFriendlyObjectTypeText(ObjectType)
            End If
        End Get
    End Property
    Public ReadOnly Property CreatedDateDisplayText As String
        Get
            ' Uses the current culture's short date and time formats, and a date never set shows
            ' the Date default.
            Return CreatedDate.ToShortDateString() & " " & CreatedDate.ToShortTimeString()
        End Get
    End Property
    Public ReadOnly Property ModifiedDateDisplayText As String
        Get
            Return ModifiedDate.ToShortDateString() & " " & ModifiedDate.ToShortTimeString()
        End Get
    End Property
    Public ReadOnly Property InheritsPermissionsDisplayText As String
        Get
            If InheritsPermissions Then
                Return "Yes"
            Else
                Return "No"
            End If
        End Get
    End Property
    Public ReadOnly Property IsCommonLeafObject As Boolean
        Get
            ' The comparison ignores case, and a Nothing or empty class gives False.
            If Not String.IsNullOrEmpty(ObjectClass) AndAlso (String.Equals("user", ObjectClass, StringComparison.OrdinalIgnoreCase) OrElse
                                                                 String.Equals("contact", ObjectClass, StringComparison.OrdinalIgnoreCase) OrElse
                                                                 String.Equals("computer", ObjectClass, StringComparison.OrdinalIgnoreCase) OrElse
                                                                 String.Equals("group", ObjectClass, StringComparison.OrdinalIgnoreCase) OrElse
                                                                 String.Equals("msDS-ManagedServiceAccount", ObjectClass, StringComparison.OrdinalIgnoreCase) OrElse
                                                                 String.Equals("msDS-GroupManagedServiceAccount", ObjectClass, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The parent is set before the add and the event, so handlers receive a fully linked child.
    ''' There is no duplicate check, so adding an object twice lists it twice.
    ''' </summary>
    Public Sub AddChildObject(NewADObject As ADObjectResult)
        NewADObject.Parent = Me
        Me.Children.Add(NewADObject)
        RaiseEvent ChildObjectAdded(NewADObject)
    End Sub
    ''' <summary>
    ''' These wrappers exist because a Visual Basic event can be raised only inside the class that
    ''' declares it.
    ''' </summary>
    Public Sub RaiseProcessingStateChangedEvent()
        RaiseEvent ProcessingStateChanged()
    End Sub
    Public Sub RaiseFilterStatusChangedEvent()
        RaiseEvent FilterStatusChanged()
    End Sub
    Public Sub RaisePermissionRemovedEvent(PermissionRemovedItem As PermissionEntry)
        RaiseEvent PermissionRemoved(PermissionRemovedItem)
    End Sub
#End Region
    Public Function CompareTo(other As ADObjectResult) As Integer Implements IComparable(Of ADObjectResult).CompareTo
        ' A Nothing argument sorts before any instance.
        If other Is Nothing Then
            Return 1
        End If
        ' Compares Name without regard to case, so an OverrideName changes the sort order, and two
        ' objects with equal names compare as 0.
        Return String.Compare(Me.Name, other.Name, True)
    End Function
End Class
