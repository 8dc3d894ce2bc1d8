' A WPF dialog that lists the filter definitions stored as XML files under Core.FilterPath. In
' selection mode it returns the user's choice, or no filter, through SelectedFilter. In ManageMode
' it only creates, edits and deletes filters. The caller sets ManageMode, SelectedFilter and the
' Domain, Username and Password credentials before showing it, because Window_Loaded reads them
' once. Filters are held in an observable collection behind a name-sorted view, and new or edited
' filters go through the edit dialogs, which receive the same credentials.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Prinovan.ActiveDirectory.Permissions
Public Class SelectFilterDialog

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '       Selected Filter Property
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private _SelectedFilter As FilterDefinition
    ''' <summary>
    ''' Used both ways: on load, a non-Nothing value preselects the listed filter with the same
    ''' UniqueID; after OK it holds the chosen FilterDefinition, or Nothing when No Filter was
    ''' chosen.
    ''' </summary>
    Public Property SelectedFilter() As FilterDefinition
        Get
            Return _SelectedFilter
        End Get
        Set(ByVal value As FilterDefinition)
            _SelectedFilter = value
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '       Manage Filters Property
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private _ManageMode As Boolean
    ''' <summary>
    ''' Read only in Window_Loaded and the double-click handler, so it must be set before the window
    ''' is shown.
    ''' </summary>
    Public Property ManageMode() As Boolean
        Get
            Return _ManageMode
        End Get
        Set(ByVal value As Boolean)
            _ManageMode = value
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '       Domain Property
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private _Domain As String
    ''' <summary>
    ''' Domain, Username and Password are not used here except to pass them to the edit dialogs.
    ''' </summary>
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '       Username Property
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private _Username As String
    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '       Password Property
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for the list; items added or removed here show up through _FiltersView without
    ''' rebinding.
    ''' </summary>
    Private _Filters As New ObservableCollection(Of FilterDefinitionItem)
    ''' <summary>
    ''' Stays Nothing until Window_Loaded builds it, so Refresh calls are only valid after loading.
    ''' </summary>
    Private _FiltersView As ListCollectionView

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Manage mode hides OK and both radio buttons, leaving Cancel relabelled Close as the only
        ' way out, so the dialog never returns a filter.
        If ManageMode Then
            OKBtn.Visibility = Windows.Visibility.Collapsed
            CancelBtn.Content = "Close"
            Title = "Manage Filters"
            TitleLbl.Text = "Manage Filters"
            SelectFilterRadio.IsChecked = True
            NoFilterRadio.Visibility = Windows.Visibility.Collapsed
            SelectFilterRadio.Visibility = Windows.Visibility.Collapsed
        End If

        ' retrieve all of the available filters
        Try
            ' A missing directory is created and nothing is loaded, leaving the list empty; only
            ' an existing directory is scanned.
            If Not IO.Directory.Exists(Core.FilterPath) Then
                Try
                    IO.Directory.CreateDirectory(Core.FilterPath)
                Catch ex As Exception
                    MessageBox.Show("Error creating filter directory " & Core.FilterPath & vbCrLf & ex.Message, "Error Creating Directory", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ' load the filters from the directory
                For Each filterFilePath In IO.Directory.GetFiles(Core.FilterPath, "*.xml")
                    ' Each file has its own Try, so one unreadable file shows an error and the
                    ' rest still load; a Nothing result is skipped silently.
                    Try
                        Dim filter As FilterDefinition = FilterDefinition.LoadFromFile(filterFilePath)
                        If filter IsNot Nothing Then
                            Me._Filters.Add(New FilterDefinitionItem() With {.FilterData = filter, .IsSelected = False})
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Error loading filter from file " & filterFilePath & vbCrLf & ex.Message, "Error Loading Filter", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading filters: " & ex.Message, "Error Loading Filters", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        _FiltersView = New ListCollectionView(_Filters)
        ' Sorts on the items' Name property; the order is recomputed when the view is refreshed
        ' after an edit.
        _FiltersView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        Me.FilterListBox.ItemsSource = _FiltersView

        ' In selection mode the radio buttons reflect the incoming SelectedFilter: Nothing checks
        ' No Filter and clears the list selection.
        If Not Me.ManageMode Then
            If Me.SelectedFilter Is Nothing Then
                Me.NoFilterRadio.IsChecked = True
                Me.FilterListBox.SelectedIndex = -1
            Else
                ' see if we can match the selected filter
                Me.SelectFilterRadio.IsChecked = True
                ' Matches by UniqueID rather than by reference and stops at the first hit; if no
                ' filter matches, Select Filter stays checked with nothing selected, and OK then
                ' asks the user to pick one.
                For Each fi As FilterDefinitionItem In Me._Filters
                    If fi.FilterData.UniqueID = Me.SelectedFilter.UniqueID Then
                        fi.IsSelected = True
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub EditSelectedFilter()
        Try
            ' With no selection this does nothing and shows no message.
            If Me.FilterListBox.SelectedItem IsNot Nothing Then
                ' see if we can use the simple view to edit this item
                If FilterDefinitionItem.CanFilterBeShownInSimpleView(CType(Me.FilterListBox.SelectedItem, FilterDefinitionItem).FilterData) Then
                    Dim dialog As New EditFilterSimpleDialog
                    dialog.Domain = Me.Domain
                    dialog.Username = Me.Username
                    dialog.Password = Me.Password
                    Dim filter As FilterDefinitionItem = CType(Me.FilterListBox.SelectedItem, FilterDefinitionItem)
                    dialog.SelectedFilter = filter.FilterData
                    If dialog.ShowDialog Then
                        ' The item's FilterData is replaced only when the dialog returns True;
                        ' Refresh then re-sorts in case the name changed.
                        filter.FilterData = dialog.SelectedFilter
                        Me._FiltersView.Refresh()
                    End If
                Else
                    ' nope, we need to use the advanced edit dialog to edit
                    Dim dialog As New EditFilterDialog
                    dialog.Domain = Me.Domain
                    dialog.Username = Me.Username
                    dialog.Password = Me.Password
                    Dim filter As FilterDefinitionItem = CType(Me.FilterListBox.SelectedItem, FilterDefinitionItem)
                    dialog.SelectedFilter = filter.FilterData
                    If dialog.ShowDialog Then
                        filter.FilterData = dialog.SelectedFilter
                        ' Same update as the simple branch: replace FilterData, then refresh so
                        ' the new name is sorted into place.
                        Me._FiltersView.Refresh()
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error editing filter: " & ex.Message, "Error Editing Filter", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub DeleteSelectedFilter()
        ' Needs both a selection and a Yes answer; either being absent leaves everything
        ' unchanged.
        If Me.FilterListBox.SelectedItem IsNot Nothing AndAlso _
            MessageBox.Show("Are you sure you want to delete this filter?", "Confirm Deletion", MessageBoxButton.YesNo, MessageBoxImage.Warning) = Windows.MessageBoxResult.Yes Then

            Try
                ' The file is deleted before the item is removed, so if the delete throws, the
                ' item stays listed and matches what is on disk.
                System.IO.File.Delete(CType(Me.FilterListBox.SelectedItem, FilterDefinitionItem).FilterData.FilePath)
                _Filters.Remove(CType(Me.FilterListBox.SelectedItem, FilterDefinitionItem))
            Catch ex As Exception
                MessageBox.Show("Error removing filter: " & ex.Message, "Error Removing Filter", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub FilterSelected()
        ' IsChecked is a nullable Boolean; if it were Nothing, Not yields Nothing, the If treats
        ' that as False, and the No Filter branch runs.
        If Not Me.NoFilterRadio.IsChecked Then
            ' a filter was selected
            If Me.FilterListBox.SelectedItem Is Nothing Then
                MessageBox.Show("Please select a filter or use the No Filter option", "No Filter Selected", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            ' Setting DialogResult closes the dialog and makes ShowDialog return True to the
            ' caller.
            Me.SelectedFilter = CType(Me.FilterListBox.SelectedItem, FilterDefinitionItem).FilterData
            Me.DialogResult = True
        Else
            ' no filter selected
            Me.SelectedFilter = Nothing
            Me.DialogResult = True
        End If
    End Sub

    Private Sub EditMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        EditSelectedFilter()
    End Sub

    Private Sub DeleteMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DeleteSelectedFilter()
    End Sub

    Private Sub OKBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        FilterSelected()
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        ' DialogResult False closes the window; SelectedFilter keeps whatever value it had on
        ' entry.
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Makes a right-click select the item under the pointer before the context menu opens, so the
    ''' Edit and Delete menu items act on that item.
    ''' </summary>
    Private Sub TreeItem_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Starts from the element actually clicked; the helper's result must be a ListBoxItem,
            ' and a failure, such as clicking empty space, lands in the Catch.
            Dim listBoxItem As ListBoxItem = Prinovan.WpfCommon.UiHelpers.VisualUpwardSearch(Of ListBoxItem)(DirectCast(e.OriginalSource, DependencyObject))
            listBoxItem.IsSelected = True
        Catch ex As Exception
            MessageBox.Show("Failed to locate item that was clicked due to the following error: " & ex.Message, "Error Locating Selected Item", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Marked handled whether or not an item was found, so the right-button press goes no
        ' further after this preview handler.
        e.Handled = True
    End Sub

    Private Sub EditBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles EditBtn.Click
        EditSelectedFilter()
    End Sub

    Private Sub DeleteBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteBtn.Click
        DeleteSelectedFilter()
    End Sub

    Private Sub NewBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NewBtn.Click
        ' New filters always start in the simple dialog, whatever the existing filters need.
        Dim dialog As New EditFilterSimpleDialog
        dialog.Domain = Me.Domain
        dialog.Username = Me.Username
        dialog.Password = Me.Password

        If dialog.ShowDialog Then
            ' The new item is marked selected and appears in Name order through the sorted view.
            Me._Filters.Add(New FilterDefinitionItem() With {.FilterData = dialog.SelectedFilter, .IsSelected = True})
        End If
    End Sub

    Private Sub RightClickMenu_Opened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Edit and Delete are enabled only when an item is selected, rechecked each time the menu
        ' opens.
        Me.EditMenuItem.IsEnabled = Me.FilterListBox.SelectedItem IsNot Nothing
        Me.DeleteMenuItem.IsEnabled = Me.FilterListBox.SelectedItem IsNot Nothing
    End Sub

    Private Sub FilterListBox_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' In manage mode a double-click does nothing, because confirming a choice has no meaning
        ' there.
        If Not Me.ManageMode Then
            FilterSelected()
        End If
    End Sub

    Private Sub FilterListBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles FilterListBox.SelectionChanged
        ' Skips selection changes raised before the window is loaded, when the buttons' initial
        ' state is still being set up.
        If Me.IsLoaded Then
            Me.EditBtn.IsEnabled = Me.FilterListBox.SelectedItem IsNot Nothing
            Me.DeleteBtn.IsEnabled = Me.FilterListBox.SelectedItem IsNot Nothing
        End If
    End Sub

    Private Sub NoFilterRadio_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NoFilterRadio.Checked
        If Me.IsLoaded Then
            ' Choosing No Filter clears the list selection, so FilterSelected cannot return a
            ' leftover highlighted filter; the IsLoaded guard ignores the Checked event raised
            ' before loading.
            Me.FilterListBox.SelectedIndex = -1
        End If
    End Sub
End Class
