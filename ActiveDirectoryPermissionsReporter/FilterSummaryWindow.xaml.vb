' Shows a read-only summary of a filter definition, with object conditions and permission
' conditions in two separate tree views. On load, each tree is bound to its own observable
' collection, and each condition of the assigned filter is wrapped in a FilterTreeItem and added
' to the matching list. UpdateFirstItemAndParents then runs on both lists. Filter must be set
' before the window loads, because only the Loaded handler reads it. With no filter, only a
' placeholder name is shown.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Prinovan.ActiveDirectory.Permissions

Public Class FilterSummaryWindow

#Region " Properties "

    Private _Filter As FilterDefinition
    Public Property Filter As FilterDefinition
        Get
            Return _Filter
        End Get
        Set(value As FilterDefinition)
            _Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Window-owned lists used as tree sources; they are filled only in the Loaded handler, so a
    ''' later change to Filter is not reflected.
    ''' </summary>
    Private _ObjectConditions As New ObservableCollection(Of FilterTreeItem)
    Private _PermissionConditions As New ObservableCollection(Of FilterTreeItem)

#End Region

#Region " Events Procedures "

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Me.ObjectFilterTreeView.ItemsSource = _ObjectConditions
        Me.PermissionFilterTreeView.ItemsSource = _PermissionConditions

        If Filter IsNot Nothing Then

            Me.FilterNameLbl.Text = Filter.Name

            For Each objCond As FilterCondition In Filter.ObjectConditions
                _ObjectConditions.Add(New FilterTreeItem(objCond))
            Next

            For Each permCond As FilterCondition In Filter.PermissionConditions
                _PermissionConditions.Add(New FilterTreeItem(permCond))
            Next

            ' Runs only after every condition has been added, so each list is processed as a
            ' whole; Nothing is passed as the second argument for these top-level lists.
            FilterTreeItem.UpdateFirstItemAndParents(_PermissionConditions, Nothing)
            FilterTreeItem.UpdateFirstItemAndParents(_ObjectConditions, Nothing)

        Else

            Me.FilterNameLbl.Text = "[No Filter Used]"

        End If

    End Sub

#End Region

End Class
