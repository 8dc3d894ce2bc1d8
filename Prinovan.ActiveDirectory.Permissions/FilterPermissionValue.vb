''' <summary>
''' Pairs a set of directory rights with the schema entry they apply to, and both constructors only
''' set these two properties.
''' </summary>
Public Class FilterPermissionValue
    Public Property AdRights As DirectoryServices.ActiveDirectoryRights
    Public Property SchemaEntry As ADSchemaEntry

    Public Sub New()

    End Sub

    Public Sub New(ByVal Rights As DirectoryServices.ActiveDirectoryRights, ByVal Schema As ADSchemaEntry)
        AdRights = Rights
        SchemaEntry = Schema
    End Sub

End Class
