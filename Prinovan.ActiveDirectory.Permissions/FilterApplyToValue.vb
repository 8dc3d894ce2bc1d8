''' <summary>
''' Pairs a PermissionEntry.ApplyToType value with an ADSchemaEntry, set through either constructor
''' or the properties.
''' </summary>
Public Class FilterApplyToValue
    Public Property ApplyTo As PermissionEntry.ApplyToType
    Public Property SchemaEntry As ADSchemaEntry

    Public Sub New()
    End Sub

    Public Sub New(ByVal ApplyToItem As PermissionEntry.ApplyToType, ByVal SchemaEntryItem As ADSchemaEntry)
        Me.ApplyTo = ApplyToItem
        Me.SchemaEntry = SchemaEntryItem
    End Sub
End Class
