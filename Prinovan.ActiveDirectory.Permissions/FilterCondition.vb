' Models one condition of a permissions filter, together with shared lookup tables for every
' target type. A condition is either a single test of a target against a value or a group whose
' Children hold further conditions. For each FilterTargetType, GetExpectedValueType gives the kind
' of value, GetAllowedOperatorsForFilterType gives the operators offered,
' GetDisplayTextForFilterType gives its label, and GetAllAvailableFilterTypes splits the targets
' into an object set and a permission set. FullDisplayText joins the label, the
' GetDisplayTextForOperator text and ValueDisplayTextWithOptions, which formats Value through the
' GetValueDisplayText overloads keyed on the expected kind. The XmlInclude attributes let
' XmlSerializer handle the three extra types the untyped Value can hold, and Copy duplicates a
' condition with its whole child tree.
Imports System.Xml.Serialization

''' <summary>
''' Represents a condition within a filter. Conditions are combined together in lists to make filters.
''' </summary>
''' <remarks>A single condition is represented by one item in the filter list, or an item within a sub list of conditions if in a group.</remarks>
<Serializable()> _
<XmlInclude(GetType(FilterApplyToValue))> _
<XmlInclude(GetType(DomainInfo.AdObjectType))> _
<XmlInclude(GetType(FilterPermissionValue))> _
Public Class FilterCondition

#Region "Constructors"

  ''' <summary>
  ''' Parameterless constructor, which XmlSerializer needs in order to rebuild conditions. Every
  ''' property starts at its default: enums at their zero member, so Operator is Unknown, Options is
  ''' None and Type is Unknown. Children is already an empty list.
  ''' </summary>
  Sub New()

  End Sub

#End Region

#Region "Properties"

  ''' <summary>
  ''' Copy carries this flag across; no other member of this class reads it.
  ''' </summary>
  Public Property IsObjectCondition As Boolean
  ''' <summary>
  ''' What type of value it contains as well as which value to test for. For object conditions, it could be name, object type, or sid.
  ''' For ACL conditions, this could be sid, rule type (allow/deny), rights, or inheritance type.
  ''' </summary>
  ''' <value>The type.</value>
  Public Property Type As FilterTargetType

  ''' <summary>
  ''' The value being tested for. This can be text to search for, or for ACL conditions, possibly a specific SID
  ''' or a specific right.
  ''' </summary>
  ''' <value>The value.</value>
  Public Property Value As Object

  ''' <summary>
  ''' Holds one option, not a combination: the enum has no Flags attribute and
  ''' ValueDisplayTextWithOptions compares it for equality. Only the three group and property-set
  ''' options add text; None and ExplicitOnly display nothing extra.
  ''' </summary>
  Public Property Options As FilterOption

  ''' <summary>
  ''' Indicates whether this condition is a group of other conditions, or a normal condition that isn't a group of other conditions because it has no children.
  ''' </summary>
  ''' <value>True if the condition is the start of a group of other conditions, false if it is not a group and it is a standard condition.</value>
  Public Property IsGroup As Boolean


  ''' <summary>
  ''' FullDisplayText uses neither this flag nor IsGroup or Children, so it describes this one
  ''' condition alone. Copy carries the flag across.
  ''' </summary>
  Public Property OperatorToPreviousIsOr As Boolean

  ''' <summary>
  ''' List of child conditions if this condition's IsGroup value is true.
  ''' </summary>
  ''' <value>The child conditions.</value>
  Public Property Children As New List(Of FilterCondition)

  ''' <summary>
  ''' The type of comparison that will be performed during filtering between the condition value and the ACLItem value.
  ''' </summary>
  Public Property [Operator] As FilterCondition.FilterOperator

  ''' <summary>
  ''' Copy carries this flag across; no other member of this class reads it.
  ''' </summary>
  Public Property IsSimpleFilterCondition As Boolean

  ''' <summary>
  ''' Builds a one-line sentence for this condition from three parts joined by single spaces. For
  ''' example, Type = ObjectName, Operator = Contains and Value = "admin" give "Name contains
  ''' admin".
  ''' </summary>
  Public ReadOnly Property FullDisplayText As String
    Get
      ' When Value is Nothing the last part is empty, so the result keeps a trailing space, e.g.
      ' "Name contains ".
      Return GetDisplayTextForFilterType(Me.Type) & " " & GetDisplayTextForOperator(Me.Operator) & " " & Me.ValueDisplayTextWithOptions

    End Get
  End Property

  ''' <summary>
  ''' Gets the value display text, with the text for any condition options appended to the end.
  ''' </summary>
  Public ReadOnly Property ValueDisplayTextWithOptions As String
    Get

      ' Returns an empty string here rather than the "[No Value]" text that GetValueDisplayText
      ' would give, so options are never appended to a missing value.
      If Me.Value Is Nothing Then
        Return String.Empty

      Else

        ' Dispatches on Type, so the same Value renders differently per target. For example, True
        ' shows as "Allow" for PermissionAllowOrDeny but as "True" for PermissionIsInherited.
        Dim txt = GetValueDisplayText(Me.Type, Me.Value)

        ' These are equality checks, so at most one suffix is added. For example, "bob" with
        ' CheckAllGroupMembers gives "bob (also check direct and nested group members)".
        If Me.Options = FilterOption.CheckDirectGroupMembers Then
          txt = txt & " (also check direct group members)"
        ElseIf Me.Options = FilterOption.CheckAllGroupMembers Then
          txt = txt & " (also check direct and nested group members)"
        ElseIf Me.Options = FilterOption.CheckPropertySets Then
          txt = txt & " (also check property sets)"
        End If

        Return txt

      End If

    End Get
  End Property

  Public ReadOnly Property ExpectedValueType As FilterCondition.FilterExpectedValueType
    Get

      ' Derived from Type on every read rather than stored, so it follows any change to Type; as a
      ' read-only property it is not written by XmlSerializer.
      Return GetExpectedValueType(Me.Type)

    End Get

  End Property

#End Region

#Region "Enums"

  ''' <summary>
  ''' Comparison chosen for a condition. HasNoValue and HasAnyValue have display text, but
  ''' GetAllowedOperatorsForFilterType offers neither for any target. Unknown, the default, displays
  ''' as "Unrecognised operator".
  ''' </summary>
  Public Enum FilterOperator
    Unknown

    Equals
    DoesNotEqual

    Contains
    DoesNotContain

    StartsWith
    EndsWith

    DoesNotStartWith
    DoesNotEndWith

    HasNoValue
    HasAnyValue

    IsWithinLast
    IsNotWithinLast

  End Enum

  ''' <summary>
  ''' Extra checks attached to a condition's value; ValueDisplayTextWithOptions shows the text each
  ''' one adds.
  ''' </summary>
  Public Enum FilterOption
    None
    CheckDirectGroupMembers
    CheckAllGroupMembers
    CheckPropertySets
    ExplicitOnly
  End Enum

  ''' <summary>
  ''' The types of data that can be filtered
  ''' </summary>
  Public Enum FilterTargetType
    ''' <summary>
    ''' Unknown, and ObjectLdapAttribute below, have no case in any of the lookup functions. They
    ''' map to UnknownType, get an empty operator list and display "Unrecognised filter property".
    ''' </summary>
    Unknown

    'AD object properties
    ObjectOwnerUsername
    ObjectOwnerDisplayName
    ObjectOwnerSid
    ObjectClass
    ObjectLdapAttribute
    ObjectName
    ObjectPath

    'ACL item properties
    PermissionPrincipalSid
    PermissionPrincipalUsername
    PermissionPrincipalDisplayName
    PermissionAllowOrDeny

    'Mixed properties
    ObjectAcl
    ''' <summary>
    ''' Members above take implicit values from Unknown = 0 to ObjectAcl = 12, and this explicit 14
    ''' leaves 13 unassigned. Later members continue from 15. Adding two members above this line
    ''' would push ObjectAcl to 14, the same number as this member.
    ''' </summary>
    ObjectInheritsPermissions = 14
    PermissionIsInherited
    ObjectOwnerCannotBeResolved
    PermissionSidCannotBeResolved
    PermissionIndividualPermissionItem
    ObjectShowInAdvancedViewOnly
    PermissionApplyTo
    PermissionApplyToDirectChildrenOnly
    PermissionIsPresentInParentAcl
    PermissionDomainNameNetbios
    PermissionDomainNameDns
    PermissionIsPartOfDefaultPermissions
    PermissionPrincipalAccountType
    ObjectCreatedDate
    ObjectModifiedDate
  End Enum

  ''' <summary>
  ''' Kind of value a condition holds. GetExpectedValueType derives it from the target, and
  ''' GetValueDisplayText uses it to choose the cast and formatting for Value.
  ''' </summary>
  Public Enum FilterExpectedValueType
    UnknownType
    BooleanType
    StringType
    PermissionEntryFromFullAclType
    IndividualPermissionType
    ApplyToType
    PrincipalClassType
    DaysType
  End Enum

#End Region

#Region "Shared Methods"

  ''' <summary>
  ''' Target-aware overload: it handles the one target whose text differs from its value kind, then
  ''' defers to the value-kind overload.
  ''' </summary>
  Public Shared Function GetValueDisplayText(PropertyType As FilterTargetType, Value As Object) As String
    Try

      If Value Is Nothing Then
        Return "[No Value]"
      End If


      ' PermissionAllowOrDeny maps to BooleanType, which would print "True" or "False"; here True
      ' reads "Allow" and False reads "Deny".
      If PropertyType = FilterTargetType.PermissionAllowOrDeny Then

        If CBool(Value) Then
          Return "Allow"
        Else
          Return "Deny"
        End If

      Else
        ' The argument is a FilterExpectedValueType, so this call resolves to the other overload
        ' rather than recursing into this one.
        Return GetValueDisplayText(GetExpectedValueType(PropertyType), Value)

      End If

    Catch ex As Exception
      ' Any conversion failure, such as a Value that CBool cannot convert, is logged and replaced
      ' by fixed text, so display code never sees the exception.
      Log.WriteDebugEntry("Error getting value display text for filter: " & ex.Message)
      Return "Error getting value text"
    End Try

  End Function

  ''' <summary>
  ''' Formats Value according to its expected kind. Value must already hold the type that kind
  ''' implies, otherwise the cast throws and the catch below returns the error text.
  ''' </summary>
  Public Shared Function GetValueDisplayText(PropertyExpectedType As FilterExpectedValueType, Value As Object) As String
    Try

      If Value Is Nothing Then
        Return "[No Value]"
      End If

      Select Case PropertyExpectedType
        Case FilterExpectedValueType.ApplyToType
          ' DirectCast requires Value to be a FilterApplyToValue; both its ApplyTo and its
          ' SchemaEntry are passed on to build the text.
          Dim filterApplyToValue As FilterApplyToValue = DirectCast(Value, FilterApplyToValue)
          Return PermissionEntry.GetApplyToDisplayText(filterApplyToValue.ApplyTo, filterApplyToValue.SchemaEntry)

        Case FilterExpectedValueType.BooleanType
          Return CBool(Value).ToString

        Case FilterExpectedValueType.IndividualPermissionType
          'Will return a list of all individual permissions that contained the listed access rights. Probably only one item.
          Dim filterPermissionValue As FilterPermissionValue = DirectCast(Value, FilterPermissionValue)
          Dim AdRightsDescs As List(Of String) = PermissionEntry.GetIndividualPermissionsDescriptions(filterPermissionValue.AdRights, filterPermissionValue.SchemaEntry)
          ' Zero descriptions and several descriptions both yield an empty string, so text appears
          ' only for an exact single match.
          If AdRightsDescs.Count = 1 Then
            'Return the only item
            Return AdRightsDescs(0)
          Else
            Return String.Empty
          End If

        Case FilterExpectedValueType.PermissionEntryFromFullAclType
          ' Here Value is itself a FilterCondition describing one permission entry, so this
          ' recurses through its FullDisplayText. For example, it gives "permission entry where
          ' Account username contains bob".
          Return "permission entry where " & DirectCast(Value, FilterCondition).FullDisplayText

        Case FilterExpectedValueType.PrincipalClassType
          ' Value is converted to DomainInfo.AdObjectType before DomainInfo supplies its friendly
          ' text.
          Return DomainInfo.GetFriendlyObjectTypeText(CType(Value, DomainInfo.AdObjectType))

        Case FilterExpectedValueType.DaysType
          ' The value is converted to an integer and suffixed, e.g. 30 gives "30 days".
          Return CInt(Value) & " days"

        Case Else
          ' StringType and UnknownType land here; CStr also turns other simple values into text,
          ' e.g. a Boolean into "True".
          Return CStr(Value)

      End Select

    Catch ex As Exception
      Log.WriteDebugEntry("Error getting value display text for filter: " & ex.Message)
      Return "Error getting value text"
    End Try

  End Function

  ''' <summary>
  ''' Maps each target to the kind of value it compares against. Name, SID, path, class and domain
  ''' targets are StringType, and yes/no targets are BooleanType. The two date targets are DaysType,
  ''' which is a count of days rather than a date.
  ''' </summary>
  Public Shared Function GetExpectedValueType(PropertyType As FilterTargetType) As FilterExpectedValueType

    Select Case PropertyType
      Case FilterTargetType.ObjectAcl
        Return FilterExpectedValueType.PermissionEntryFromFullAclType

      Case FilterTargetType.ObjectClass
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.ObjectInheritsPermissions
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.ObjectName
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.ObjectOwnerCannotBeResolved
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.ObjectOwnerDisplayName
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.ObjectOwnerSid
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.ObjectOwnerUsername
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.ObjectPath
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.PermissionIsPresentInParentAcl
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.ObjectShowInAdvancedViewOnly
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.PermissionAllowOrDeny
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.PermissionApplyTo
        Return FilterExpectedValueType.ApplyToType

      Case FilterTargetType.PermissionApplyToDirectChildrenOnly
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.PermissionIndividualPermissionItem
        'Will return yes/no as to whether the permission item contained the listed access rights
        Return FilterExpectedValueType.IndividualPermissionType

      Case FilterTargetType.PermissionDomainNameDns
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.PermissionDomainNameNetbios
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.PermissionIsInherited
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.PermissionIsPartOfDefaultPermissions
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.PermissionPrincipalDisplayName
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.PermissionPrincipalSid
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.PermissionPrincipalUsername
        Return FilterExpectedValueType.StringType

      Case FilterTargetType.PermissionSidCannotBeResolved
        Return FilterExpectedValueType.BooleanType

      Case FilterTargetType.PermissionPrincipalAccountType
        Return FilterExpectedValueType.PrincipalClassType

      ' Both dates share DaysType because their only operators, IsWithinLast and IsNotWithinLast,
      ' take a number of days.
      Case FilterTargetType.ObjectCreatedDate, FilterTargetType.ObjectModifiedDate
        Return FilterExpectedValueType.DaysType

      ' Unknown and ObjectLdapAttribute reach this branch.
      Case Else
        Return FilterExpectedValueType.UnknownType
    End Select

  End Function

  ''' <summary>
  ''' Builds a new list on every call, so callers may change it freely. Text targets get all eight
  ''' operators in the order equals, contains, ends-with, starts-with, each with its negation.
  ''' Yes/no and fixed-choice targets get only Equals and DoesNotEqual.
  ''' </summary>
  Public Shared Function GetAllowedOperatorsForFilterType(TargetType As FilterTargetType) As List(Of FilterOperator)

    Dim operators As New List(Of FilterOperator)

    Select Case TargetType

      ' ObjectAcl holds a nested FilterCondition as its Value (see PermissionEntryFromFullAclType)
      ' and is offered only Contains and DoesNotContain.
      Case FilterTargetType.ObjectAcl
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)

      ' ObjectClass is StringType yet, unlike the other text targets, is limited to Equals and
      ' DoesNotEqual.
      Case FilterTargetType.ObjectClass
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.ObjectInheritsPermissions
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.ObjectName
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.ObjectOwnerCannotBeResolved
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.ObjectOwnerDisplayName
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.ObjectOwnerSid
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.ObjectOwnerUsername
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.ObjectPath
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.PermissionIsPresentInParentAcl
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.ObjectShowInAdvancedViewOnly
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionAllowOrDeny
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionApplyTo
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionApplyToDirectChildrenOnly
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionIndividualPermissionItem
        'Will return yes/no as to whether the permission item contained the listed access rights
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionDomainNameDns
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.PermissionDomainNameNetbios
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.PermissionIsInherited
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionIsPartOfDefaultPermissions
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionPrincipalDisplayName
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.PermissionPrincipalSid
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.PermissionPrincipalUsername
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)
        operators.Add(FilterOperator.Contains)
        operators.Add(FilterOperator.DoesNotContain)
        operators.Add(FilterOperator.EndsWith)
        operators.Add(FilterOperator.DoesNotEndWith)
        operators.Add(FilterOperator.StartsWith)
        operators.Add(FilterOperator.DoesNotStartWith)

      Case FilterTargetType.PermissionSidCannotBeResolved
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      Case FilterTargetType.PermissionPrincipalAccountType
        operators.Add(FilterOperator.Equals)
        operators.Add(FilterOperator.DoesNotEqual)

      ' Date targets pair with a day count in Value. For example, IsWithinLast with 7 reads
      ' "Creation date is within the last 7 days" in FullDisplayText.
      Case FilterTargetType.ObjectCreatedDate
        operators.Add(FilterOperator.IsWithinLast)
        operators.Add(FilterOperator.IsNotWithinLast)

      Case FilterTargetType.ObjectModifiedDate
        operators.Add(FilterOperator.IsWithinLast)
        operators.Add(FilterOperator.IsNotWithinLast)
    End Select

    ' The list is empty when TargetType has no case above, e.g. Unknown or ObjectLdapAttribute.
    Return operators

  End Function

  ''' <summary>
  ''' Gets the text that will be displayed in the the third section of the filter condition in the UI.
  ''' </summary>
  Public Shared Function GetDisplayTextForOperator(FilterOperator As FilterOperator) As String
    ' Wording is chosen to read as part of a sentence after the target label, hence Equals is "is"
    ' and DoesNotEqual is "is not".
    Select Case FilterOperator
      Case FilterOperator.Contains
        Return "contains"

      Case FilterOperator.DoesNotContain
        Return "does not contain"

      Case FilterOperator.DoesNotEndWith
        Return "does not end with"

      Case FilterOperator.DoesNotEqual
        Return "is not"

      Case FilterOperator.DoesNotStartWith
        Return "does not start with"

      Case FilterOperator.EndsWith
        Return "ends with"

      Case FilterOperator.Equals
        Return "is"

      Case FilterOperator.HasAnyValue
        Return "has any value"

      Case FilterOperator.HasNoValue
        Return "has no value"

      Case FilterOperator.StartsWith
        Return "starts with"

      Case FilterOperator.IsNotWithinLast
        Return "is not within the last"

      Case FilterOperator.IsWithinLast
        Return "is within the last"

      ' Reached by Unknown, the operator of a newly constructed condition.
      Case Else
        Return "Unrecognised operator"
    End Select
  End Function

  ''' <summary>
  ''' Gets the text that will be displayed in the the second section of the filter condition in the UI.
  ''' </summary>
  Public Shared Function GetDisplayTextForFilterType(TargetType As FilterTargetType) As String

    ' Labels here start the sentence that FullDisplayText continues with the operator text and
    ' value.
    Select Case TargetType
      Case FilterTargetType.ObjectAcl
        Return "Full permissions list on object"

      Case FilterTargetType.ObjectClass
        Return "Object type"

      Case FilterTargetType.ObjectInheritsPermissions
        Return "Inherits permissions from parent"

      Case FilterTargetType.ObjectName
        Return "Name"

      Case FilterTargetType.ObjectOwnerCannotBeResolved
        Return "Owner SID cannot be resolved to name"

      Case FilterTargetType.ObjectOwnerDisplayName
        Return "Owner display name"

      Case FilterTargetType.ObjectOwnerSid
        Return "Owner SID"

      Case FilterTargetType.ObjectOwnerUsername
        Return "Owner username"

      Case FilterTargetType.ObjectPath
        Return "Path"

      Case FilterTargetType.PermissionIsPresentInParentAcl
        Return "Same permission exists on parent AD object"

      Case FilterTargetType.ObjectShowInAdvancedViewOnly
        Return "Show in advanced view only"

      Case FilterTargetType.PermissionAllowOrDeny
        Return "Rule type (allow or deny)"

      Case FilterTargetType.PermissionApplyTo
        Return "Apply to"

      Case FilterTargetType.PermissionApplyToDirectChildrenOnly
        Return "Apply to objects in this container only"

      Case FilterTargetType.PermissionIndividualPermissionItem
        'Will return yes/no as to whether the permission item contained the listed access rights
        Return "Permission"

      Case FilterTargetType.PermissionDomainNameDns
        Return "Account domain name (DNS)"

      Case FilterTargetType.PermissionDomainNameNetbios
        Return "Account domain name (NetBIOS)"

      Case FilterTargetType.PermissionIsInherited
        Return "Inherited"

      Case FilterTargetType.PermissionIsPartOfDefaultPermissions
        Return "Part of default permissions"

      Case FilterTargetType.PermissionPrincipalDisplayName
        Return "Account display name"

      Case FilterTargetType.PermissionPrincipalSid
        Return "Account SID"

      Case FilterTargetType.PermissionPrincipalUsername
        Return "Account username"

      Case FilterTargetType.PermissionSidCannotBeResolved
        Return "Account SID cannot be resolved to name"

      Case FilterTargetType.PermissionPrincipalAccountType
        Return "Account type"

      Case FilterTargetType.ObjectCreatedDate
        Return "Creation date"

      Case FilterTargetType.ObjectModifiedDate
        Return "Last modified date"

      ' Unknown and ObjectLdapAttribute reach this branch.
      Case Else
        Return "Unrecognised filter property"
    End Select

  End Function

  ''' <summary>
  ''' True returns the 12 object targets and False the 14 permission targets, each in the order
  ''' listed and in a new list per call. The mixed targets are split between the two sets, and
  ''' Unknown and ObjectLdapAttribute appear in neither.
  ''' </summary>
  Public Shared Function GetAllAvailableFilterTypes(ObjectOrPermission As Boolean) As List(Of FilterTargetType)

    Dim p As New List(Of FilterTargetType)

    If ObjectOrPermission Then
      p.Add(FilterTargetType.ObjectName)
      p.Add(FilterTargetType.ObjectClass)
      p.Add(FilterTargetType.ObjectAcl)
      p.Add(FilterTargetType.ObjectPath)
      p.Add(FilterTargetType.ObjectInheritsPermissions)
      p.Add(FilterTargetType.ObjectShowInAdvancedViewOnly)
      p.Add(FilterTargetType.ObjectOwnerCannotBeResolved)
      p.Add(FilterTargetType.ObjectOwnerDisplayName)
      p.Add(FilterTargetType.ObjectOwnerSid)
      p.Add(FilterTargetType.ObjectOwnerUsername)
      p.Add(FilterTargetType.ObjectCreatedDate)
      p.Add(FilterTargetType.ObjectModifiedDate)

    Else
      p.Add(FilterTargetType.PermissionAllowOrDeny)
      p.Add(FilterTargetType.PermissionIsInherited)
      p.Add(FilterTargetType.PermissionIndividualPermissionItem)
      p.Add(FilterTargetType.PermissionPrincipalDisplayName)
      p.Add(FilterTargetType.PermissionPrincipalAccountType)
      p.Add(FilterTargetType.PermissionPrincipalSid)
      p.Add(FilterTargetType.PermissionPrincipalUsername)
      p.Add(FilterTargetType.PermissionSidCannotBeResolved)
      p.Add(FilterTargetType.PermissionIsPresentInParentAcl)
      p.Add(FilterTargetType.PermissionIsPartOfDefaultPermissions)
      p.Add(FilterTargetType.PermissionApplyTo)
      p.Add(FilterTargetType.PermissionApplyToDirectChildrenOnly)
      p.Add(FilterTargetType.PermissionDomainNameDns)
      p.Add(FilterTargetType.PermissionDomainNameNetbios)
    End If

    Return p

  End Function

#End Region

  ''' <summary>
  ''' Returns a separate condition tree: each property is assigned and each child is copied through
  ''' this same method. Adding or removing entries in the copy's Children leaves the original's list
  ''' untouched.
  ''' </summary>
  Public Function Copy() As FilterCondition

    Dim newCondition As New FilterCondition

    newCondition.IsGroup = Me.IsGroup
    newCondition.IsObjectCondition = Me.IsObjectCondition
    newCondition.OperatorToPreviousIsOr = Me.OperatorToPreviousIsOr
    newCondition.Options = Me.Options
    newCondition.Type = Me.Type
    ' Value is assigned as is, not cloned. For ObjectAcl it is a FilterCondition, so the original
    ' and the copy share that nested condition, and a change to it shows in both.
    newCondition.Value = Me.Value
    newCondition.Operator = Me.Operator
    newCondition.IsSimpleFilterCondition = Me.IsSimpleFilterCondition

    ' Guards against Children having been set to Nothing; in that case the new condition keeps its
    ' own empty list.
    If Me.Children IsNot Nothing Then

      For Each Condition In Me.Children

        ' Recursion depth equals the nesting depth of groups, and each child's own Children are
        ' copied the same way.
        newCondition.Children.Add(Condition.Copy)

      Next

    End If

    Return newCondition

  End Function

End Class
