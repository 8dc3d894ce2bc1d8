' Holds one permission entry's display text and allow/deny flag, and orders entries by their text
' through PermissionStringComparer so that lists of them can be sorted.
Imports Prinovan.ActiveDirectory.Permissions

Public Class PermissionEditorItem
    Implements IComparable(Of PermissionEditorItem)

    Private _DisplayText As String = String.Empty
    Private _AllowOrDeny As Boolean

    Property DisplayText As String
        Get
            Return _DisplayText
        End Get
        Set(value As String)
            _DisplayText = value
        End Set
    End Property

    Property AllowOrDeny As Boolean
        Get
            Return _AllowOrDeny
        End Get
        Set(value As Boolean)
            _AllowOrDeny = value
        End Set
    End Property

    ReadOnly Property Allow As Boolean
        Get
            Return AllowOrDeny
        End Get
    End Property

    ReadOnly Property Deny As Boolean
        Get
            ' Always the opposite of Allow, because both read the single AllowOrDeny flag.
            Return Not AllowOrDeny
        End Get
    End Property

    Public Function CompareTo(other As PermissionEditorItem) As Integer Implements IComparable(Of PermissionEditorItem).CompareTo
        ' A null other returns -1, so this item sorts before any null entry.
        If other Is Nothing Then : Return -1 : End If

        Return PermissionStringComparer.ComparePermissionString(Me.DisplayText, other.DisplayText)
    End Function
End Class
