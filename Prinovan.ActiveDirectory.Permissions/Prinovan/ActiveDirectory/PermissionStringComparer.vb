' Sorts permission display names so that a fixed set of well-known rights comes first in a set
' rank, and all other names follow in case-insensitive alphabetical order. Compare handles Nothing
' by placing it first and then defers to the shared ComparePermissionString. SharedComparer gives
' callers one ready instance to pass to sort calls.
Imports Prinovan.ActiveDirectory.Permissions
Namespace Global.Prinovan.ActiveDirectory
Namespace Permissions 
Public Class PermissionStringComparer
    Implements IComparer(Of String)

    Public Shared Property SharedComparer As PermissionStringComparer = New PermissionStringComparer

    Public Shared Function ComparePermissionString(ByVal Source As String, ByVal Other As String) As Integer
        ' Equal strings must return 0 here, or two identical ranked names would each claim to come
        ' first.
        If Source = Other Then Return 0

        ' Each name is checked for Source and then for Other, so the earliest listed name that
        ' either argument matches decides. For example, with "Delete" against "Read permissions",
        ' the Delete pair is reached first and returns -1.
        If Source = "Full control" Then Return -1
        If Other = "Full control" Then Return 1
        If Source = "Write all properties" Then Return -1
        If Other = "Write all properties" Then Return 1
        If Source = "Read all properties" Then Return -1
        If Other = "Read all properties" Then Return 1
        If Source = "Delete" Then Return -1
        If Other = "Delete" Then Return 1
        If Source = "Delete subtree" Then Return -1
        If Other = "Delete subtree" Then Return 1
        If Source = "Delete all child objects" Then Return -1
        If Other = "Delete all child objects" Then Return 1
        If Source = "Modify permissions" Then Return -1
        If Other = "Modify permissions" Then Return 1
        If Source = "Modify owner" Then Return -1
        If Other = "Modify owner" Then Return 1
        If Source = "All validated writes" Then Return -1
        If Other = "All validated writes" Then Return 1
        If Source = "All extended rights" Then Return -1
        If Other = "All extended rights" Then Return 1
        If Source = "Read permissions" Then Return -1
        If Other = "Read permissions" Then Return 1
        If Source = "List contents" Then Return -1
        If Other = "List contents" Then Return 1
        If Source = "List" Then Return -1
        If Other = "List" Then Return 1
        If Source = "Create all child objects" Then Return -1
        If Other = "Create all child objects" Then Return 1

        ' Only reached when neither string is ranked, so ranked names always sort before unranked
        ' ones; "alpha" against "Beta" gives a negative result because case is ignored.
        Return String.Compare(Source, Other, True)
    End Function

    Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
        ' Nothing sorts before any string, and two Nothing values count as equal.
        If x Is Nothing AndAlso y Is Nothing Then Return 0
        If x Is Nothing AndAlso y IsNot Nothing Then Return -1
        If x IsNot Nothing AndAlso y Is Nothing Then Return 1

        Return ComparePermissionString(x, y)
    End Function
End Class
End Namespace
End Namespace
