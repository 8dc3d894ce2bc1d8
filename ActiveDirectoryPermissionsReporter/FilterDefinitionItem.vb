Imports System.ComponentModel
Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' One saved filter in the filter list.
''' </summary>
Public Class FilterDefinitionItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _FilterData As FilterDefinition
    Public Property FilterData As FilterDefinition
        Get
            Return _FilterData
        End Get
        Set(value As FilterDefinition)
            _FilterData = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilterData"))
            ' Name is computed from FilterData, so its change is raised here as well. Without
            ' this, a bound list would keep showing the old name after the filter is replaced.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            ' With no filter assigned, the null-conditional read gives Nothing instead of
            ' throwing.
            Return FilterData?.Name
        End Get
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            _IsSelected = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
        End Set
    End Property

    ''' <summary>
    ''' Object condition types that may appear as plain top-level entries in the simple view.
    ''' ObjectClass is further limited to index 0 or to the children of a group.
    ''' </summary>
    Private Shared ReadOnly _SimpleObjectTypes As FilterCondition.FilterTargetType() = {FilterCondition.FilterTargetType.ObjectInheritsPermissions,
                                                                                       FilterCondition.FilterTargetType.ObjectShowInAdvancedViewOnly,
                                                                                       FilterCondition.FilterTargetType.ObjectClass}
    ''' <summary>
    ''' Permission condition types the simple view supports. A condition of any other type sends the
    ''' filter to the advanced view.
    ''' </summary>
    Private Shared ReadOnly _SimplePermissionTypes As FilterCondition.FilterTargetType() = {FilterCondition.FilterTargetType.PermissionAllowOrDeny,
                                                                                           FilterCondition.FilterTargetType.PermissionIsInherited,
                                                                                           FilterCondition.FilterTargetType.PermissionPrincipalUsername,
                                                                                           FilterCondition.FilterTargetType.PermissionIndividualPermissionItem}

    ''' <summary>
    ''' True when the filter has only the shapes the simple editor writes: simple conditions joined
    ''' by AND, object classes last, either one top-level class followed by an OR-joined group of
    ''' the other classes, or one group of OR-joined classes. Anything the advanced editor added or
    ''' rearranged needs the advanced editor.
    ''' </summary>
    Public Shared Function CanFilterBeShownInSimpleView(Filter As FilterDefinition) As Boolean
        If Filter Is Nothing Then Return False

        Dim conditions = Filter.ObjectConditions
        ' Once any class condition has been seen, no plain condition may follow, which keeps
        ' classes last.
        Dim classesSeen As Boolean = False
        For i = 0 To conditions.Count - 1
            If conditions(i).IsGroup Then
                ' A group may come after a class only at index 1, directly after a top-level
                ' ObjectClass, and it must then be joined by OR. Anywhere else it must be joined
                ' by AND. For example, [Inherits=Yes, AND Group(Class=user, OR Class=group)]
                ' passes, and so does [Class=user, OR Group(Class=group)].
                Dim followsClass = (i = 1 AndAlso Not conditions(0).IsGroup AndAlso conditions(0).Type = FilterCondition.FilterTargetType.ObjectClass)
                If (classesSeen AndAlso Not followsClass) OrElse conditions(i).OperatorToPreviousIsOr <> followsClass Then Return False
                For j = 0 To conditions(i).Children.Count - 1
                    ' Every child must be a plain Equals ObjectClass condition. Passing j > 0
                    ' makes the first child require AND and every later child require OR.
                    If Not IsSimpleCondition(conditions(i).Children(j), j > 0) OrElse conditions(i).Children(j).Type <> FilterCondition.FilterTargetType.ObjectClass Then Return False
                Next
                classesSeen = True
            Else
                ' This rejects a plain condition after any class. It also rejects a non-Equals
                ' operator, an OR join, or a type outside the simple object list.
                If classesSeen OrElse Not IsSimpleCondition(conditions(i), False) OrElse Not _SimpleObjectTypes.Contains(conditions(i).Type) Then Return False
                If conditions(i).Type = FilterCondition.FilterTargetType.ObjectClass Then
                    ' A top-level ObjectClass is accepted only at index 0. For example,
                    ' [Inherits=Yes, AND Class=user] fails here.
                    If i <> 0 Then Return False
                    classesSeen = True
                End If
            End If
        Next

        For Each condition In Filter.PermissionConditions
            ' Each permission condition must be flat, use Equals, be joined by AND (including the
            ' first) and have a type in the simple permission list.
            If Not IsSimpleCondition(condition, False) OrElse Not _SimplePermissionTypes.Contains(condition.Type) Then Return False
        Next

        ' A filter with no conditions of either kind reaches here and counts as simple.
        Return True
    End Function

    Private Shared Function IsSimpleCondition(Condition As FilterCondition, JoinedByOr As Boolean) As Boolean
        ' The condition's OR flag must equal JoinedByOr exactly, so an unexpected AND fails just
        ' as an unexpected OR does.
        Return Not Condition.IsGroup AndAlso Condition.IsSimpleFilterCondition AndAlso
            Condition.Operator = FilterCondition.FilterOperator.Equals AndAlso Condition.OperatorToPreviousIsOr = JoinedByOr
    End Function
End Class
