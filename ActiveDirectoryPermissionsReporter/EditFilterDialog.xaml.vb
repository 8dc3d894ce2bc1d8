' Lets the user build or edit a named filter made of two separate trees of conditions, one for
' objects and one for permissions, where groups hold nested conditions and each item carries an
' AND/OR link to the item before it. On load, the filter passed in SelectedFilter is copied and
' each of its conditions is wrapped in a FilterTreeItem. These items are held in two top-level
' collections bound to the tree views; with no filter passed, a blank one is started. The add,
' group, move, operator, edit and delete buttons each call a shared method with a flag choosing
' the object or permission tree, and structural changes end by calling
' FilterTreeItem.UpdateFirstItemAndParents on each collection they touched. OK turns the trees
' back into condition lists, saves the filter to its XML file and hands it back through
' SelectedFilter.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Prinovan

Public Class EditFilterDialog
    ''' <summary>
    ''' Domain and the two credential properties below are only forwarded to each
    ''' EditAdvancedFilterItemDialog opened here; an empty Domain just triggers a warning before a
    ''' condition is added.
    ''' </summary>
    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String
    ''' <summary>
    ''' Read on load as the filter to edit (Nothing means a new filter) and replaced with the saved
    ''' working filter only when OK succeeds.
    ''' </summary>
    Public Property SelectedFilter As ActiveDirectory.Permissions.FilterDefinition
    ''' <summary>
    ''' Working filter that BuildFilterDefinition fills and OK saves; it stays a fresh blank
    ''' definition unless Window_Loaded replaces it with a copy of SelectedFilter.
    ''' </summary>
    Private _CurrentFilter As New ActiveDirectory.Permissions.FilterDefinition
    ''' <summary>
    ''' Top-level items of the object tree, bound as ObjectFilterTreeView's ItemsSource; an item
    ''' with no Parent lives here, and nested items live in a group's Children.
    ''' </summary>
    Private _ObjectConditions As New ObservableCollection(Of FilterTreeItem)
    Private _PermissionConditions As New ObservableCollection(Of FilterTreeItem)
    Private Sub HelpLnk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim h As New HelpWindow
        h.Subject = HelpWindow.HelpSubject.FiltersSummary
        h.Show()
    End Sub
    ''' <summary>
    ''' Binding the collections happens before any items are added, so the tree views show the
    ''' loaded conditions without a rebinding step.
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        OuImg.Source = ActiveDirectory.Icons.OrgImage
        ObjectFilterTreeView.ItemsSource = _ObjectConditions
        PermissionFilterTreeView.ItemsSource = _PermissionConditions
        If SelectedFilter Is Nothing Then
            Me.Title = "New Filter"
            TitleLbl.Text = "New Filter"
        Else
            Try
                ' The copy is edited rather than SelectedFilter itself, so cancelling leaves the
                ' caller's filter as it was.
                _CurrentFilter = SelectedFilter.Copy
                NameBox.Text = _CurrentFilter.Name
                GuidBox.Text = _CurrentFilter.UniqueID.ToString
                For Each c In _CurrentFilter.ObjectConditions
                    _ObjectConditions.Add(New FilterTreeItem(c))
                Next
                For Each c In _CurrentFilter.PermissionConditions
                    _PermissionConditions.Add(New FilterTreeItem(c))
                Next
                ' Top-level lists are refreshed with Nothing as the parent, the same convention
                ' every other top-level change here follows.
                FilterTreeItem.UpdateFirstItemAndParents(_ObjectConditions, Nothing)
                FilterTreeItem.UpdateFirstItemAndParents(_PermissionConditions, Nothing)
            Catch ex As Exception
                MessageBox.Show("Error loading filter: " & ex.Message, "Error Loading Filter", MessageBoxButton.OK, MessageBoxImage.Error)
                ' A failed load closes the dialog with a negative result instead of leaving a
                ' half-filled editor open.
                DialogResult = False
            End Try
        End If
    End Sub
    Private Sub NewObjectFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles NewObjectFilterBtn.Click
        NewFilterItem(True, GetSelectedItem(True))
    End Sub
    ''' <summary>
    ''' Places a new condition relative to the selection: no selection appends it to the top-level
    ''' list, a selected group gets it as its last child, and a selected condition gets it directly
    ''' after itself among its siblings. Example: top level [A, B, C] with B selected and new D
    ''' gives [A, B, D, C].
    ''' </summary>
    Private Sub NewFilterItem(ObjectOrPermission As Boolean, SelectedItem As FilterTreeItem)
        ' Only a warning; the condition dialog still opens so domain-independent items can be
        ' configured.
        If String.IsNullOrEmpty(Domain) Then
            MessageBox.Show("No domain is currently selected in the main window so some filter items will not be configurable as they require selecting objects from a domain. It is recommended to specify a domain first before configuring a filter", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
        Dim e As New EditAdvancedFilterItemDialog
        e.Domain = Domain
        e.Username = Username
        e.Password = Password
        e.IsNewCondition = True
        e.IsObjectFilter = ObjectOrPermission
        ' ShowDialog returns a nullable Boolean, and a closed-without-result dialog counts as
        ' False here, so nothing is added.
        If e.ShowDialog Then
            If SelectedItem Is Nothing Then
                If ObjectOrPermission Then
                    _ObjectConditions.Add(New FilterTreeItem(e.SelectedCondition))
                    FilterTreeItem.UpdateFirstItemAndParents(_ObjectConditions, Nothing)
                Else
                    _PermissionConditions.Add(New FilterTreeItem(e.SelectedCondition))
                    FilterTreeItem.UpdateFirstItemAndParents(_PermissionConditions, Nothing)
                End If
            ElseIf SelectedItem.FilterData.IsGroup Then
                SelectedItem.Children.Add(New FilterTreeItem(e.SelectedCondition))
                FilterTreeItem.UpdateFirstItemAndParents(SelectedItem.Children, SelectedItem)
            Else
                If SelectedItem.Parent Is Nothing Then
                    If ObjectOrPermission Then
                        ' The selected item's position is found by matching UniqueID, then the new
                        ' item goes at i + 1, right after it.
                        For i = 0 To _ObjectConditions.Count - 1
                            If _ObjectConditions(i).UniqueID = SelectedItem.UniqueID Then
                                _ObjectConditions.Insert(i + 1, New FilterTreeItem(e.SelectedCondition))
                                FilterTreeItem.UpdateFirstItemAndParents(_ObjectConditions, SelectedItem.Parent)
                                Return
                            End If
                        Next
                    Else
                        ' Same placement as the object branch, but the position comes from IndexOf
                        ' instead of a UniqueID search.
                        _PermissionConditions.Insert(_PermissionConditions.IndexOf(SelectedItem) + 1, New FilterTreeItem(e.SelectedCondition))
                        FilterTreeItem.UpdateFirstItemAndParents(_PermissionConditions, Nothing)
                    End If
                Else
                    ' Nested condition: insert after it within its parent's Children, then refresh
                    ' that list with the parent passed in.
                    For i = 0 To SelectedItem.Parent.Children.Count - 1
                        If SelectedItem.Parent.Children(i).UniqueID = SelectedItem.UniqueID Then
                            SelectedItem.Parent.Children.Insert(i + 1, New FilterTreeItem(e.SelectedCondition))
                            FilterTreeItem.UpdateFirstItemAndParents(SelectedItem.Parent.Children, SelectedItem.Parent)
                            Return
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the selected node of the chosen tree view, or Nothing when nothing is selected;
    ''' callers treat Nothing as "no selection".
    ''' </summary>
    Private Function GetSelectedItem(IsObjectFilter As Boolean) As FilterTreeItem
        If IsObjectFilter Then
            If ObjectFilterTreeView.SelectedItem Is Nothing Then Return Nothing
            Return CType(ObjectFilterTreeView.SelectedItem, FilterTreeItem)
        Else
            If PermissionFilterTreeView.SelectedItem Is Nothing Then Return Nothing
            Return CType(PermissionFilterTreeView.SelectedItem, FilterTreeItem)
        End If
    End Function
    Private Sub NewPermissionFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles NewPermissionFilterBtn.Click
        NewFilterItem(False, GetSelectedItem(False))
    End Sub
    ''' <summary>
    ''' Rebuilds both condition lists of _CurrentFilter from the trees from scratch, so item order
    ''' in the tree views becomes condition order in the saved filter.
    ''' </summary>
    Private Sub BuildFilterDefinition()

        _CurrentFilter.Name = NameBox.Text
        ' Clearing first means items deleted in the tree are not carried over from the loaded
        ' filter.
        _CurrentFilter.ObjectConditions.Clear()
        _CurrentFilter.PermissionConditions.Clear()

        For i = 0 To _ObjectConditions.Count - 1
            ' A top-level group with no children is dropped; conditions and non-empty groups are
            ' converted recursively.
            If Not _ObjectConditions(i).FilterData.IsGroup OrElse _ObjectConditions(i).Children.Count <> 0 Then
                _CurrentFilter.ObjectConditions.Add(RecursiveGetFilterItem(_ObjectConditions(i)))
            End If
        Next
        For i = 0 To _PermissionConditions.Count - 1
            If Not _PermissionConditions(i).FilterData.IsGroup OrElse _PermissionConditions(i).Children.Count <> 0 Then
                _CurrentFilter.PermissionConditions.Add(RecursiveGetFilterItem(_PermissionConditions(i)))
            End If
        Next

    End Sub
    ''' <summary>
    ''' Each step that fails shows a message and returns with the dialog still open, so the user can
    ''' correct and retry.
    ''' </summary>
    Private Sub OKBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        If String.IsNullOrEmpty(NameBox.Text) Then
            MessageBox.Show("Please enter a name for this filter", "No Name Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        Try
            BuildFilterDefinition()
        Catch ex As Exception
            MessageBox.Show("Error building filter from configured filter items: " & ex.Message, "Error Building Filter", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try
        Try
            ' A new filter gets a file named after its UniqueID under Core.FilterPath; an existing
            ' path is kept so the same file is overwritten on edit.
            If String.IsNullOrEmpty(_CurrentFilter.FilePath) Then
                _CurrentFilter.FilePath = IO.Path.Combine(Core.FilterPath, _CurrentFilter.UniqueID.ToString & ".xml")
            End If
            _CurrentFilter.SaveToFile()
        Catch ex As Exception
            MessageBox.Show("Error saving filter to file: " & ex.Message, "Error Saving Filter", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try
        ' Set only after a successful save, so the caller never receives a filter that failed to
        ' build or save.
        SelectedFilter = _CurrentFilter
        DialogResult = True
    End Sub
    ''' <summary>
    ''' Returns the item's FilterData with its Children replaced by the converted tree children,
    ''' recursing depth-first. Empty groups are skipped by the same test as at top level. A group
    ''' whose only child is an empty group passes the test itself and ends up with no children.
    ''' </summary>
    Private Function RecursiveGetFilterItem(Root As FilterTreeItem) As ActiveDirectory.Permissions.FilterCondition
        Dim x = Root.FilterData
        x.Children.Clear()
        For i = 0 To Root.Children.Count - 1
            If Not Root.Children(i).FilterData.IsGroup OrElse Root.Children(i).Children.Count <> 0 Then
                x.Children.Add(RecursiveGetFilterItem(Root.Children(i)))
            End If
        Next
        Return x
    End Function
    Private Sub ObjectMoveUpBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ObjectMoveUpBtn.Click
        MoveItemUp(True)
    End Sub
    ''' <summary>
    ''' Moves the selection one step down, crossing group boundaries: at top level it enters a
    ''' following group as its first child, and as the last child of a group it leaves the group.
    ''' </summary>
    Private Sub MoveItemDown(IsObjectFilter As Boolean)
        Try
            Dim i = GetSelectedItem(IsObjectFilter)
            If i Is Nothing Then
                MessageBox.Show("Please select an item first", "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            If i.Parent Is Nothing Then
                Dim c As ObservableCollection(Of FilterTreeItem) = Nothing
                If IsObjectFilter Then
                    c = _ObjectConditions
                Else
                    c = _PermissionConditions
                End If
                For index = 0 To c.Count - 1
                    If c(index).UniqueID = i.UniqueID Then
                        If index = c.Count - 1 Then
                            MessageBox.Show("This item is already the last item in the list so cannot be moved any further down", "Cannot Move", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            Return
                        End If
                        ' After removing i, index points at the item that followed it. Example:
                        ' [A, B, G, C] with G a group, moving B gives [A, G, C] and B becomes G's
                        ' first child; moving A in [A, B] gives [B, A].
                        c.Remove(i)
                        If c(index).FilterData.IsGroup Then
                            c(index).Children.Insert(0, i)
                            FilterTreeItem.UpdateFirstItemAndParents(c(index).Children, c(index))
                        Else
                            c.Insert(index + 1, i)
                        End If
                        FilterTreeItem.UpdateFirstItemAndParents(c, Nothing)
                        Return
                    End If
                Next
            Else
                Dim collection = i.Parent.Children
                For index = 0 To collection.Count - 1
                    If collection(index).UniqueID = i.UniqueID Then
                        ' The last child of a group moves out to sit directly after its parent
                        ' group in the tree's top-level list.
                        If index = collection.Count - 1 Then
                            Dim c2 As ObservableCollection(Of FilterTreeItem) = Nothing
                            If IsObjectFilter Then
                                c2 = _ObjectConditions
                            Else
                                c2 = _PermissionConditions
                            End If
                            ' Only the top-level list is searched for the parent, so the move
                            ' happens only when the parent group is itself top-level; otherwise
                            ' the loop ends and nothing changes.
                            For index2 = 0 To c2.Count - 1
                                If c2(index2).UniqueID = i.Parent.UniqueID Then
                                    collection.Remove(i)
                                    c2.Insert(index2 + 1, i)
                                    ' i.Parent here still names the group the item left; the first
                                    ' call refreshes that group's remaining children, and the
                                    ' second refreshes the list the group sits in, using its own
                                    ' Parent.
                                    FilterTreeItem.UpdateFirstItemAndParents(collection, i.Parent)
                                    FilterTreeItem.UpdateFirstItemAndParents(c2, i.Parent.Parent)
                                    Return
                                End If
                            Next
                            Return
                        End If
                        ' Inside a group an item simply swaps with its next sibling and never
                        ' enters a sibling group. Example: [X, Y, Z] moving X gives [Y, X, Z].
                        collection.Remove(i)
                        collection.Insert(index + 1, i)
                        FilterTreeItem.UpdateFirstItemAndParents(collection, i.Parent)
                        Return
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error moving item: " & ex.Message, "Error Moving Item", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of MoveItemDown: at top level an item enters a preceding group as its last child, and
    ''' the first child of a group leaves it to sit just before the group.
    ''' </summary>
    Private Sub MoveItemUp(IsObjectFilter As Boolean)
        Try
            Dim i = GetSelectedItem(IsObjectFilter)
            If i Is Nothing Then
                MessageBox.Show("Please select an item first", "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            If i.Parent Is Nothing Then
                Dim c As ObservableCollection(Of FilterTreeItem) = Nothing
                If IsObjectFilter Then
                    c = _ObjectConditions
                Else
                    c = _PermissionConditions
                End If
                For index = 0 To c.Count - 1
                    If c(index).UniqueID = i.UniqueID Then
                        If index = 0 Then
                            MessageBox.Show("This item is already the first item in the list so cannot be moved any further up", "Cannot Move", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            Return
                        End If
                        c.Remove(i)
                        ' After removing i, index - 1 is the item that preceded it. Example: [A,
                        ' G, B] with G a group, moving B up appends B to G's children; [A, B]
                        ' becomes [B, A].
                        If c(index - 1).FilterData.IsGroup Then
                            c(index - 1).Children.Add(i)
                            FilterTreeItem.UpdateFirstItemAndParents(c(index - 1).Children, c(index - 1))
                        Else
                            c.Insert(index - 1, i)
                        End If
                        FilterTreeItem.UpdateFirstItemAndParents(c, Nothing)
                        Return
                    End If
                Next
            Else
                Dim collection = i.Parent.Children
                For index = 0 To collection.Count - 1
                    If collection(index).UniqueID = i.UniqueID Then
                        ' The first child of a group moves out; as in MoveItemDown, only a
                        ' top-level parent is found, otherwise nothing moves.
                        If index = 0 Then
                            Dim c2 As ObservableCollection(Of FilterTreeItem) = Nothing
                            If IsObjectFilter Then
                                c2 = _ObjectConditions
                            Else
                                c2 = _PermissionConditions
                            End If
                            For index2 = 0 To c2.Count - 1
                                If c2(index2).UniqueID = i.Parent.UniqueID Then
                                    collection.Remove(i)
                                    ' Inserting at the parent's own index puts the item directly
                                    ' before the group.
                                    c2.Insert(index2, i)
                                    FilterTreeItem.UpdateFirstItemAndParents(collection, i.Parent)
                                    FilterTreeItem.UpdateFirstItemAndParents(c2, i.Parent.Parent)
                                    Return
                                End If
                            Next
                            Return
                        End If
                        collection.Remove(i)
                        collection.Insert(index - 1, i)
                        FilterTreeItem.UpdateFirstItemAndParents(collection, i.Parent)
                        Return
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error moving item: " & ex.Message, "Error Moving Item", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub PermissionMoveUpBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles PermissionMoveUpBtn.Click
        MoveItemUp(False)
    End Sub
    Private Sub ObjectMoveDownBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ObjectMoveDownBtn.Click
        MoveItemDown(True)
    End Sub
    Private Sub PermissionMoveDownBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles PermissionMoveDownBtn.Click
        MoveItemDown(False)
    End Sub
    ''' <summary>
    ''' Adds an empty group at the selection's level, never inside the selection. No selection or a
    ''' top-level selection appends to the top-level list, even if the selected item is a group; a
    ''' nested selection appends to the end of its parent's children.
    ''' </summary>
    Private Sub NewGroup(IsObjectFilter As Boolean)
        Dim i = GetSelectedItem(IsObjectFilter)
        If i Is Nothing OrElse i.Parent Is Nothing Then
            If IsObjectFilter Then
                ' The group is marked with the tree kind it belongs to and starts selected, so the
                ' next action in this tree targets it. It is dropped on save unless it gets
                ' children.
                _ObjectConditions.Add(New FilterTreeItem(New ActiveDirectory.Permissions.FilterCondition With {.IsGroup = True, .IsObjectCondition = IsObjectFilter}) With {.IsSelected = True})
                FilterTreeItem.UpdateFirstItemAndParents(_ObjectConditions, Nothing)
            Else
                _PermissionConditions.Add(New FilterTreeItem(New ActiveDirectory.Permissions.FilterCondition With {.IsGroup = True, .IsObjectCondition = IsObjectFilter}) With {.IsSelected = True})
                FilterTreeItem.UpdateFirstItemAndParents(_PermissionConditions, Nothing)
            End If
        Else
            i.Parent.Children.Add(New FilterTreeItem(New ActiveDirectory.Permissions.FilterCondition With {.IsGroup = True, .IsObjectCondition = IsObjectFilter}) With {.IsSelected = True})
            FilterTreeItem.UpdateFirstItemAndParents(i.Parent.Children, i.Parent)
        End If
    End Sub
    Private Sub NewGroupObjectFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles NewGroupObjectFilterBtn.Click
        NewGroup(True)
    End Sub
    Private Sub NewGroupPermissionFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles NewGroupPermissionFilterBtn.Click
        NewGroup(False)
    End Sub
    ''' <summary>
    ''' Flips the AND/OR link of the selected item, group or condition, to the item before it, then
    ''' refreshes its display text.
    ''' </summary>
    Private Sub ChangeOperator(IsObjectFilter As Boolean)
        Try
            Dim i = GetSelectedItem(IsObjectFilter)
            If i Is Nothing Then
                MessageBox.Show("Please select an item first", "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            i.FilterData.OperatorToPreviousIsOr = Not i.FilterData.OperatorToPreviousIsOr
            i.UpdateDisplayText()
        Catch ex As Exception
            MessageBox.Show("Error updating operator and display text: " & ex.Message, "Error Changing Operator", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub ChangeOperatorPermissionFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ChangeOperatorPermissionFilterBtn.Click
        ChangeOperator(False)
    End Sub
    Private Sub ChangeOperatorObjectFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ChangeOperatorObjectFilterBtn.Click
        ChangeOperator(True)
    End Sub
    ''' <summary>
    ''' Deletes the selected item; a group's nested items go with it because they are held in its
    ''' Children.
    ''' </summary>
    Private Sub RemoveItem(IsObjectFilter As Boolean)
        Dim i = GetSelectedItem(IsObjectFilter)
        If i Is Nothing Then
            MessageBox.Show("Please select an item first", "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' Top-level items are found by UniqueID in the tree's list; nested items are removed
        ' directly from their parent's Children.
        If i.Parent Is Nothing Then
            Dim x As Integer
            If IsObjectFilter Then
                For x = 0 To _ObjectConditions.Count - 1
                    If _ObjectConditions(x).UniqueID = i.UniqueID Then
                        _ObjectConditions.RemoveAt(x)
                        FilterTreeItem.UpdateFirstItemAndParents(_ObjectConditions, Nothing)
                        Return
                    End If
                Next
            Else
                For x = 0 To _PermissionConditions.Count - 1
                    If _PermissionConditions(x).UniqueID = i.UniqueID Then
                        _PermissionConditions.RemoveAt(x)
                        FilterTreeItem.UpdateFirstItemAndParents(_PermissionConditions, Nothing)
                        Return
                    End If
                Next
            End If
        Else
            i.Parent.Children.Remove(i)
            FilterTreeItem.UpdateFirstItemAndParents(i.Parent.Children, i.Parent)
        End If
    End Sub
    Private Sub DeleteObjectFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DeleteObjectFilterBtn.Click
        RemoveItem(True)
    End Sub
    Private Sub DeletePermissionFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DeletePermissionFilterBtn.Click
        RemoveItem(False)
    End Sub
    Private Sub EditObjectFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles EditObjectFilterBtn.Click
        EditItem(True)
    End Sub
    Private Sub EditPermissionFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles EditPermissionFilterBtn.Click
        EditItem(False)
    End Sub
    ''' <summary>
    ''' Only conditions are edited in the condition dialog; groups carry no settings beyond their
    ''' AND/OR link, which ChangeOperator handles.
    ''' </summary>
    Private Sub EditItem(IsObjectFilter As Boolean)
        Dim i = GetSelectedItem(IsObjectFilter)
        If i Is Nothing Then
            MessageBox.Show("Please select an item first", "No Filter Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If i.FilterData.IsGroup Then
            MessageBox.Show("Please select a filter condition item, not a group. To change a group to be combined with an OR operator instead of an AND operator simply use the ""Change AND/OR"" button", "No Filter Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        Dim e As New EditAdvancedFilterItemDialog
        e.Domain = Domain
        e.Username = Username
        e.Password = Password
        e.IsObjectFilter = IsObjectFilter
        ' The existing condition is passed in for editing, and on acceptance the item's FilterData
        ' is replaced with whatever the dialog returns.
        e.SelectedCondition = i.FilterData
        If e.ShowDialog Then
            i.FilterData = e.SelectedCondition
            i.UpdateDisplayText()
        End If
    End Sub
End Class
