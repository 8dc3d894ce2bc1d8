' Models one access control entry on a directory object: its Principal, allow or deny, a rights
' bitmask stored as an Integer for XML, and where it applies (ApplyTo, ChildClassInheriting,
' Target). RawPermissions gives the typed rights. GetIndividualPermissionsDescriptions turns them
' into readable lines, IndividualPermissions caches those lines, and PermissionsDisplayText joins
' them with commas. GetHighestRatedPermission reduces the rights to one of three generic levels.
' Copy duplicates entries, while IsEqualTo and IsEqualOtherThanPermissions compare them, matching
' schema entries by GUID and principals by SID string.
Imports System.DirectoryServices
Imports System.Xml.Serialization
Imports System.Text

Public Class PermissionEntry

    ''' <summary>
    ''' Parameterless constructor that XmlSerializer needs.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Enum ApplyToType
        ThisObjectAndAllChildren
        ThisObjectOnly
        ChildrenOnly
        SpecificClassOnly
        ThisObjectAndSpecificChildClass
    End Enum

    Public Enum PermissionType
        None
        FullControl
        ReadAllProperties
        WriteAllProperties
        ReadSpecificProperty
        WriteSpecificProperty
        CreateAllChildObjects
        CreateSpecificChildObject
        Delete
        DeleteAllChildObjects
        DeleteSpecificChildObjects
        DeleteSubTree
        AllExtendedRights
        SpecificExtendedRights
        ListContents
        List
        ReadPermissions
        AllValidatedWrites
        SpecificValidatedWrite
        ModifyPermissions
        ModifyOwner
    End Enum

    ''' <summary>
    ''' Starts as a new PrincipalDetails rather than Nothing, though the equality methods still
    ''' handle a null Principal.
    ''' </summary>
    Public Property Principal As New PrincipalDetails
    ''' <summary>
    ''' Rights are stored as a plain Integer so that XmlSerializer writes them. RawPermissions is
    ''' the typed view of the same value and is not serialized itself.
    ''' </summary>
    Public Property RawPermissionsInt As Integer

    <XmlIgnore()>
    Public ReadOnly Property RawPermissions As DirectoryServices.ActiveDirectoryRights
        Get
            Return CType(RawPermissionsInt, ActiveDirectoryRights)
        End Get
    End Property
    Public Property FromObjectPath As String
    ''' <summary>
    ''' True means Allow and False means Deny, as AllowOrDenyDisplayText shows.
    ''' </summary>
    Public Property AllowOrDeny As Boolean
    Public Property IsInherited As Boolean
    Public Property ApplyTo As ApplyToType
    Public Property ApplyToDirectChildrenOnly As Boolean
    ''' <summary>
    ''' ApplyToDisplayText uses this to name the class for the SpecificClassOnly and
    ''' ThisObjectAndSpecificChildClass options.
    ''' </summary>
    Public Property ChildClassInheriting As ADSchemaEntry
    Public Property Target As ADSchemaEntry
    Public Property FilterState As FilterDefinition.FilterStatus
    ''' <summary>
    ''' Each new instance gets a new Guid. Copy keeps it, and neither equality method compares it.
    ''' </summary>
    Public Property UniqueID As Guid = Guid.NewGuid

    Public Function ContainsPermission(ByVal Permission As DirectoryServices.ActiveDirectoryRights) As Boolean
        Return ContainsPermission(RawPermissions, Permission)
    End Function

    ''' <summary>
    ''' Returns True only when every bit of Check is set in SourcePermissions, so a composite right
    ''' needs all of its bits. With only ReadProperty (&amp;H10) set, checking GenericAll
    ''' (&amp;HF01FF) leaves &amp;H10 after masking and returns False. A Check of zero always
    ''' returns True.
    ''' </summary>
    Public Shared Function ContainsPermission(ByVal SourcePermissions As DirectoryServices.ActiveDirectoryRights, ByVal Check As DirectoryServices.ActiveDirectoryRights) As Boolean
        If (SourcePermissions And Check) = Check Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Reduces an entry's rights to one of three levels, checked from strongest down. It returns
    ''' GenericAll first, then GenericWrite if any modify, create, delete, extended or
    ''' validated-write bit is set, then GenericRead if any list or read bit is set. For example,
    ''' ReadProperty plus WriteProperty (&amp;H30) returns GenericWrite. A null entry, or rights
    ''' with none of these bits, returns Nothing, which is zero for this value type.
    ''' </summary>
    Public Shared Function GetHighestRatedPermission(ByVal Permission As PermissionEntry) As DirectoryServices.ActiveDirectoryRights
        If Permission Is Nothing Then Return Nothing

        ' This check comes first because GenericAll also contains every write and read bit tested
        ' below.
        If Permission.ContainsPermission(ActiveDirectoryRights.GenericAll) Then
            Return ActiveDirectoryRights.GenericAll
        ElseIf Permission.ContainsPermission(ActiveDirectoryRights.Delete) OrElse _
                Permission.ContainsPermission(ActiveDirectoryRights.DeleteChild) OrElse _
                    Permission.ContainsPermission(ActiveDirectoryRights.DeleteTree) OrElse _
                        Permission.ContainsPermission(ActiveDirectoryRights.CreateChild) OrElse _
                            Permission.ContainsPermission(ActiveDirectoryRights.WriteDacl) OrElse _
                                Permission.ContainsPermission(ActiveDirectoryRights.WriteOwner) OrElse _
                                    Permission.ContainsPermission(ActiveDirectoryRights.WriteProperty) OrElse _
                                        Permission.ContainsPermission(ActiveDirectoryRights.ExtendedRight) OrElse _
                                            Permission.ContainsPermission(ActiveDirectoryRights.Self) Then

            Return ActiveDirectoryRights.GenericWrite
        ElseIf Permission.ContainsPermission(ActiveDirectoryRights.ListChildren) OrElse _
                Permission.ContainsPermission(ActiveDirectoryRights.ListObject) OrElse _
                    Permission.ContainsPermission(ActiveDirectoryRights.ReadControl) OrElse _
                        Permission.ContainsPermission(ActiveDirectoryRights.ReadProperty) Then

            Return ActiveDirectoryRights.GenericRead
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Cache for IndividualPermissions. The MemberwiseClone in Copy leaves the copy sharing this
    ''' list with the original.
    ''' </summary>
    Private _IndividualPermissions As List(Of String)

    <XmlIgnore()> _
    Public ReadOnly Property IndividualPermissions As List(Of String)
        Get
            ' The list is rebuilt while it is null or empty, so an entry with no recognised bits
            ' rebuilds it on every read. Once filled, it is not rebuilt if RawPermissionsInt or
            ' Target changes later.
            If _IndividualPermissions Is Nothing OrElse _IndividualPermissions.Count = 0 Then
                _IndividualPermissions = GetIndividualPermissionsDescriptions(RawPermissions, Target)
            End If
            Return _IndividualPermissions
        End Get
    End Property

    ''' <summary>
    ''' Builds one text line per recognised right, in a fixed order. GenericAll on its own produces
    ''' only "Full control". Otherwise each bit is tested separately, so composite values expand:
    ''' GenericRead (&amp;H20094) with no Target gives "List contents", "List", "Read permissions"
    ''' and "Read all properties". A Target narrows the create, delete, extended, read, write and
    ''' validated-write lines to that schema entry's DisplayName.
    ''' </summary>
    Public Shared Function GetIndividualPermissionsDescriptions(ByVal RawPermissions As ActiveDirectoryRights, ByVal Target As ADSchemaEntry) As List(Of String)
        Dim Result As New List(Of String)

        If (RawPermissions And ActiveDirectoryRights.GenericAll) = ActiveDirectoryRights.GenericAll Then
            Result.Add("Full control")
        Else

            If (RawPermissions And ActiveDirectoryRights.CreateChild) = ActiveDirectoryRights.CreateChild Then
                If Target Is Nothing Then
                    Result.Add("Create all child objects")
                Else
                    Result.Add("Create child " & Target.DisplayName & " objects")
                End If
            End If

            If (RawPermissions And ActiveDirectoryRights.Delete) = ActiveDirectoryRights.Delete Then
                Result.Add("Delete")
            End If

            If (RawPermissions And ActiveDirectoryRights.DeleteChild) = ActiveDirectoryRights.DeleteChild Then
                If Target Is Nothing Then
                    Result.Add("Delete all child objects")
                Else
                    Result.Add("Delete child " & Target.DisplayName & " objects")
                End If
            End If

            If (RawPermissions And ActiveDirectoryRights.DeleteTree) = ActiveDirectoryRights.DeleteTree Then
                Result.Add("Delete subtree")
            End If

            If (RawPermissions And ActiveDirectoryRights.ExtendedRight) = ActiveDirectoryRights.ExtendedRight Then
                If Target Is Nothing Then
                    Result.Add("All extended rights")
                Else
                    ' When Target is a property set and read or write is also granted, the
                    ' extended-right line is left out, because the read or write line below
                    ' already names the same DisplayName.
                    If Not ((PermissionEntry.ContainsPermission(RawPermissions, ActiveDirectoryRights.ReadProperty) _
                            OrElse PermissionEntry.ContainsPermission(RawPermissions, ActiveDirectoryRights.WriteProperty)) AndAlso _
                            Target.Type = ADSchemaEntry.SchemaEntryType.PropertySet) Then 'Skip showing extended rights if we also have read or write to the object
                        Result.Add(Target.DisplayName)
                    End If
                End If
            End If

            If (RawPermissions And ActiveDirectoryRights.ListChildren) = ActiveDirectoryRights.ListChildren Then
                Result.Add("List contents")
            End If
            If (RawPermissions And ActiveDirectoryRights.ListObject) = ActiveDirectoryRights.ListObject Then
                Result.Add("List")
            End If
            If (RawPermissions And ActiveDirectoryRights.ReadControl) = ActiveDirectoryRights.ReadControl Then
                Result.Add("Read permissions")
            End If
            If (RawPermissions And ActiveDirectoryRights.ReadProperty) = ActiveDirectoryRights.ReadProperty Then
                If Target Is Nothing Then
                    Result.Add("Read all properties")
                Else
                    If Target.Type = ADSchemaEntry.SchemaEntryType.Attribute Then
                        Result.Add("Read " & Target.DisplayName & " property")
                    Else
                        Result.Add("Read " & Target.DisplayName)
                    End If
                End If
            End If

            If (RawPermissions And ActiveDirectoryRights.Self) = ActiveDirectoryRights.Self Then
                If Target Is Nothing Then
                    Result.Add("All validated writes")
                Else
                    ' Avoids doubling the prefix when the DisplayName already starts with it.
                    If Target.DisplayName.StartsWith("Validated write to ") Then
                        Result.Add(Target.DisplayName)
                    Else
                        Result.Add("Validated write to " & Target.DisplayName)
                    End If
                End If
            End If

            If (RawPermissions And ActiveDirectoryRights.WriteDacl) = ActiveDirectoryRights.WriteDacl Then
                Result.Add("Modify permissions")
            End If
            If (RawPermissions And ActiveDirectoryRights.WriteOwner) = ActiveDirectoryRights.WriteOwner Then
                Result.Add("Modify owner")
            End If
            If (RawPermissions And ActiveDirectoryRights.WriteProperty) = ActiveDirectoryRights.WriteProperty Then
                If Target Is Nothing Then
                    Result.Add("Write all properties")
                Else
                    If Target.Type = ADSchemaEntry.SchemaEntryType.Attribute Then
                        Result.Add("Write " & Target.DisplayName & " property")
                    Else
                        Result.Add("Write " & Target.DisplayName)
                    End If
                End If
            End If
        End If

        Return Result
    End Function

    Private _PermissionsDisplayText As String = String.Empty

    ''' <summary>
    ''' Returns a comma delimited list of the individual permissions
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property PermissionsDisplayText As String
        Get
            ' Built once from IndividualPermissions and then cached. An empty result is rebuilt on
            ' the next read.
            If String.IsNullOrEmpty(_PermissionsDisplayText) Then
                Dim sb As New StringBuilder
                For Each s As String In IndividualPermissions
                    ' Length is converted to Boolean, so the separator goes before every item
                    ' except the first, and three items give "a, b, c".
                    If sb.Length Then
                        sb.Append(", ")
                    End If
                    sb.Append(s)
                Next
                _PermissionsDisplayText = sb.ToString
            End If

            Return _PermissionsDisplayText
        End Get
    End Property

    Public ReadOnly Property AllowOrDenyDisplayText As String
        Get
            If AllowOrDeny Then
                Return "Allow"
            Else
                Return "Deny"
            End If
        End Get
    End Property

    Public ReadOnly Property IsInheritedDisplayText As String
        Get
            If IsInherited Then
                Return "Yes"
            Else
                Return "No"
            End If
        End Get
    End Property

    Public ReadOnly Property ApplyToDisplayText As String
        Get
            Return GetApplyToDisplayText(ApplyTo, ChildClassInheriting)
        End Get
    End Property

    ''' <summary>
    ''' Tests ApplyTo against each option in turn. For the two class-specific options, a missing
    ''' ChildClass gives placeholder text. Any value outside the five enum members falls through to
    ''' "Unknown".
    ''' </summary>
    Public Shared Function GetApplyToDisplayText(ByVal ApplyTo As ApplyToType, ByVal ChildClass As ADSchemaEntry) As String
        If ApplyTo = ApplyToType.ThisObjectOnly Then
            Return "This object only"
        Else
            If ApplyTo = ApplyToType.ThisObjectAndAllChildren Then
                Return "This object and all child objects"
            Else
                If ApplyTo = ApplyToType.ChildrenOnly Then
                    Return "Child objects only"
                Else
                    If ApplyTo = ApplyToType.SpecificClassOnly Then
                        If ChildClass Is Nothing Then
                            Return "Unknown type of child objects"
                        Else
                            Return ChildClass.DisplayName & " child objects"
                        End If
                    Else
                        If ApplyTo = ApplyToType.ThisObjectAndSpecificChildClass Then
                            If ChildClass Is Nothing Then
                                Return "This object and <unknown type> child objects"
                            Else
                                Return "This object and " & ChildClass.DisplayName & " child objects"
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Makes a shallow clone, then replaces Principal and Target with their own Copy results.
    ''' ChildClassInheriting, UniqueID and both display caches are the same as the original's.
    ''' </summary>
    Public Function Copy() As PermissionEntry
        Dim Result As PermissionEntry = MemberwiseClone()
        If Principal IsNot Nothing Then
            Result.Principal = Principal.Copy
        End If
        If Target IsNot Nothing Then
            Result.Target = Target.Copy
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Compares everything about the entry except the rights: allow or deny, ApplyTo, both
    ''' inheritance flags, the child class by GUID and the principal by SidString. RawPermissions,
    ''' Target, FromObjectPath, FilterState and UniqueID are ignored, so two entries that differ
    ''' only in their rights count as equal.
    ''' </summary>
    Public Function IsEqualOtherThanPermissions(ByVal Other As PermissionEntry) As Boolean
        If Other Is Nothing Then Return False
        If Me.AllowOrDeny <> Other.AllowOrDeny OrElse _
                Me.ApplyTo <> Other.ApplyTo OrElse _
                    Me.IsInherited <> Other.IsInherited OrElse _
                        Me.ApplyToDirectChildrenOnly <> Other.ApplyToDirectChildrenOnly Then Return False

        ' Both null counts as a match, while exactly one null returns False before either GUID is
        ' read.
        If Me.ChildClassInheriting IsNot Nothing OrElse Other.ChildClassInheriting IsNot Nothing Then
            If Me.ChildClassInheriting Is Nothing AndAlso Other.ChildClassInheriting IsNot Nothing Then Return False
            If Other.ChildClassInheriting Is Nothing AndAlso Me.ChildClassInheriting IsNot Nothing Then Return False

            If Me.ChildClassInheriting.GUID <> Other.ChildClassInheriting.GUID Then Return False
        End If

        If Me.Principal IsNot Nothing OrElse Other.Principal IsNot Nothing Then
            If Me.Principal Is Nothing AndAlso Other.Principal IsNot Nothing Then Return False
            If Other.Principal Is Nothing AndAlso Me.Principal IsNot Nothing Then Return False

            ' Principals match on their SID string alone, whatever their other details.
            If Me.Principal.SidString <> Other.Principal.SidString Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Works like IsEqualOtherThanPermissions but also requires equal RawPermissions and matching
    ''' Target GUIDs. IgnoreInheritance skips only the IsInherited check. FromObjectPath,
    ''' FilterState and UniqueID are not compared.
    ''' </summary>
    Public Function IsEqualTo(ByVal Other As PermissionEntry, ByVal IgnoreInheritance As Boolean) As Boolean
        If Other Is Nothing Then Return False
        If Me.AllowOrDeny <> Other.AllowOrDeny OrElse _
                Me.ApplyTo <> Other.ApplyTo OrElse _
                    Me.RawPermissions <> Other.RawPermissions OrElse _
                        Me.ApplyToDirectChildrenOnly <> Other.ApplyToDirectChildrenOnly Then Return False

        If Not IgnoreInheritance Then
            If Me.IsInherited <> Other.IsInherited Then Return False
        End If

        If Me.ChildClassInheriting IsNot Nothing OrElse Other.ChildClassInheriting IsNot Nothing Then
            If Me.ChildClassInheriting Is Nothing AndAlso Other.ChildClassInheriting IsNot Nothing Then Return False
            If Other.ChildClassInheriting Is Nothing AndAlso Me.ChildClassInheriting IsNot Nothing Then Return False

            If Me.ChildClassInheriting.GUID <> Other.ChildClassInheriting.GUID Then Return False
        End If

        ' Null handling is the same as for the child class: both null match, and one null fails.
        If Me.Target IsNot Nothing OrElse Other.Target IsNot Nothing Then
            If Me.Target Is Nothing AndAlso Other.Target IsNot Nothing Then Return False
            If Other.Target Is Nothing AndAlso Me.Target IsNot Nothing Then Return False

            If Me.Target.GUID <> Other.Target.GUID Then Return False
        End If

        If Me.Principal IsNot Nothing OrElse Other.Principal IsNot Nothing Then
            If Me.Principal Is Nothing AndAlso Other.Principal IsNot Nothing Then Return False
            If Other.Principal Is Nothing AndAlso Me.Principal IsNot Nothing Then Return False

            If Me.Principal.SidString <> Other.Principal.SidString Then Return False
        End If

        Return True
    End Function

End Class
