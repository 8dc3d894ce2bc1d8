Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' One condition or group of a filter shown in a tree. The item's children mirror the
''' condition's children when it is created.
''' </summary>
Public Class FilterTreeItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _IsFirstItem As Boolean

    Public Sub New(Condition As FilterCondition)
        FilterData = Condition
        If Condition.Children IsNot Nothing Then
            For Each child In Condition.Children
                Children.Add(New FilterTreeItem(child))
            Next
        End If
    End Sub

    Public Property FilterData As FilterCondition
    Public Property Children As New ObservableCollection(Of FilterTreeItem)
    Public Property Parent As FilterTreeItem
    Public Property UniqueID As Guid = Guid.NewGuid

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
    ''' The condition text, preceded by AND or OR except on the first item of a list, whose
    ''' operator the filter ignores.
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Dim text = If(FilterData.IsGroup, "Group", FilterData.FullDisplayText)
            If _IsFirstItem Then Return text
            Return If(FilterData.OperatorToPreviousIsOr, "OR ", "AND ") & text
        End Get
    End Property

    Public Sub UpdateDisplayText()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayText"))
    End Sub

    ''' <summary>
    ''' Sets the parent and the first-item flag of every item in the list and, in turn, of their
    ''' children, and refreshes their text.
    ''' </summary>
    Public Shared Sub UpdateFirstItemAndParents(Items As ObservableCollection(Of FilterTreeItem), Parent As FilterTreeItem)
        For i = 0 To Items.Count - 1
            Items(i).Parent = Parent
            Items(i)._IsFirstItem = (i = 0)
            Items(i).UpdateDisplayText()
            UpdateFirstItemAndParents(Items(i).Children, Items(i))
        Next
    End Sub
End Class
