''' <summary>
''' Export options. Every Boolean starts False, and SelectedColumns starts as an empty list
''' rather than Nothing.
''' </summary>
Public Class ExportSettings
    ''' <summary>
    ''' Holds export options as plain backing fields behind get/set properties, with no validation
    ''' or links between them, so any combination of flags can be True at once. The empty
    ''' constructor adds nothing to the field initializers, which leave every flag False and create
    ''' the column list before any caller can read it.
    ''' </summary>
    Public Sub New()
    End Sub

    Private _CombineSimilarPermissions As Boolean
    Public Property CombineSimilarPermissions() As Boolean
        Get
            Return _CombineSimilarPermissions
        End Get
        Set(ByVal value As Boolean)
            ' Each setter stores the value as given and raises no event, so code that copied a
            ' value earlier is not told of later changes.
            _CombineSimilarPermissions = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live list, so callers add columns to it directly. The setter
    ''' replaces the reference, and it accepts Nothing.
    ''' </summary>
    Private _SelectedColumns As New List(Of ResultsExporter.ColumnType)
    ''' <summary>
    ''' The list keeps whatever order and duplicates callers add, since this property neither sorts
    ''' nor filters column types.
    ''' </summary>
    Public Property SelectedColumns() As List(Of ResultsExporter.ColumnType)
        Get
            Return _SelectedColumns
        End Get
        Set(ByVal value As List(Of ResultsExporter.ColumnType))
            ' Assigning a list shares that reference with the caller, so later changes to the
            ' caller's list show up here too.
            _SelectedColumns = value
        End Set
    End Property

    Private _IncludeHeaders As Boolean
    Public Property IncludeHeaders() As Boolean
        Get
            Return _IncludeHeaders
        End Get
        Set(ByVal value As Boolean)
            _IncludeHeaders = value
        End Set
    End Property

    Private _UseColours As Boolean
    Public Property UseColours() As Boolean
        Get
            Return _UseColours
        End Get
        Set(ByVal value As Boolean)
            _UseColours = value
        End Set
    End Property

    Private _IncludeReportDetails As Boolean
    Public Property IncludeReportDetails() As Boolean
        Get
            Return _IncludeReportDetails
        End Get
        Set(ByVal value As Boolean)
            _IncludeReportDetails = value
        End Set
    End Property

    Private _OnlyShowObjectPathOnce As Boolean
    Public Property OnlyShowObjectPathOnce() As Boolean
        Get
            ' The getter returns the stored field unchanged, False until a caller sets it.
            Return _OnlyShowObjectPathOnce
        End Get
        Set(ByVal value As Boolean)
            _OnlyShowObjectPathOnce = value
        End Set
    End Property

    Private _LeafObjectsInSeparateNode As Boolean
    Public Property LeafObjectsInSeparateNode() As Boolean
        Get
            Return _LeafObjectsInSeparateNode
        End Get
        Set(ByVal value As Boolean)
            _LeafObjectsInSeparateNode = value
        End Set
    End Property

    Private _PermissionsInSeparateNode As Boolean
    Public Property PermissionsInSeparateNode() As Boolean
        Get
            Return _PermissionsInSeparateNode
        End Get
        Set(ByVal value As Boolean)
            _PermissionsInSeparateNode = value
        End Set
    End Property

    Private _GroupsOnSeparateSheet As Boolean
    Public Property GroupsOnSeparateSheet() As Boolean
        Get
            Return _GroupsOnSeparateSheet
        End Get
        Set(ByVal value As Boolean)
            _GroupsOnSeparateSheet = value
        End Set
    End Property


End Class
