' Lets the user choose which table columns are shown and in what order, working on two local lists
' split from the shared TableViewColumn.AllColumns list. The Loaded handler fills the lists:
' visible columns in their current order, and hidden ones shown sorted by Header. The move
' handlers only edit these local collections, which the list boxes are bound to, so the screen
' follows each change. OK rebuilds AllColumns from them, and Cancel leaves AllColumns untouched.
' The lists start empty until the window has loaded.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data

Public Class SelectVisibleColumnsDialog
    ''' <summary>
    ''' Hidden columns, in the order they were added. The Header sort applies only to the list box's
    ''' view, not to this collection.
    ''' </summary>
    Private _Available As New ObservableCollection(Of TableViewColumn)
    ''' <summary>
    ''' Visible columns in display order. The reorder methods change this order, and OK writes it
    ''' back to AllColumns.
    ''' </summary>
    Private _Visible As New ObservableCollection(Of TableViewColumn)

#Region "Methods"

    Private Sub MoveUpMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        MoveUp()
    End Sub

    Private Sub MoveDownMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        MoveDown()
    End Sub

    Private Sub MoveToTopMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If VisibleListBox.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim idx As Integer = VisibleListBox.SelectedIndex
        Dim col As TableViewColumn = CType(VisibleListBox.SelectedItem, TableViewColumn)

        If idx = 0 Then ' already at the top
            Exit Sub
        End If

        ' Removing the item clears the list box selection, so the column is selected again after
        ' it is inserted.
        _Visible.RemoveAt(VisibleListBox.SelectedIndex)
        _Visible.Insert(0, col)
        VisibleListBox.SelectedItem = col
    End Sub

    Private Sub MoveToBottomMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If VisibleListBox.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim idx As Integer = VisibleListBox.SelectedIndex
        Dim col As TableViewColumn = CType(VisibleListBox.SelectedItem, TableViewColumn)

        If idx = _Visible.Count - 1 Then ' already at the bottom
            Exit Sub
        End If

        _Visible.RemoveAt(VisibleListBox.SelectedIndex)
        ' Count is read after the removal, so this inserts at the end.
        _Visible.Insert(_Visible.Count, col)
        VisibleListBox.SelectedItem = col
    End Sub

    Private Sub CancelBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        ' With no visible columns the dialog stays open and nothing is written.
        If _Visible.Count = 0 Then
            MessageBox.Show("At least one column must be visible", "No Columns Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Try
            Dim originalColCount As Integer = TableViewColumn.AllColumns.Count
            ' AllColumns is rebuilt from scratch. If an exception occurs after this point,
            ' AllColumns holds only the columns added so far, and the dialog stays open.
            TableViewColumn.AllColumns.Clear()

            ' The order of these two loops determines the initial display column order when the application runs next

            Dim vis As Integer
            For vis = 0 To _Visible.Count - 1
                _Visible(vis).Visible = True
                TableViewColumn.AllColumns.Add(_Visible(vis))
            Next

            Dim avail As Integer
            ' Hidden columns are appended in the order they were moved, not in the Header order
            ' shown on screen.
            For avail = 0 To _Available.Count - 1
                _Available(avail).Visible = False
                TableViewColumn.AllColumns.Add(_Available(avail))
            Next

            ' The rebuilt list should hold every column that was loaded. On a mismatch the user is
            ' warned, but the result is still accepted.
            If TableViewColumn.AllColumns.Count <> originalColCount Then
                MessageBox.Show("Internal error: Total column count after modification is not the same as original total column count" & vbCrLf & _
                                "Some columns may not be available to be made visible again until the application is restarted. If this error persists then please report it to support@support-desk.example", _
                                "That Was Not Meant To Happen", MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            DialogResult = True

        Catch ex As Exception
             MessageBox.Show("Error saving visible column selections: " & ex.Message, "Error Saving Columns", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub MoveUpBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MoveUpBtn.Click
        MoveUp()
    End Sub

    Private Sub MoveDownBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MoveDownBtn.Click
        MoveDown()
    End Sub

    Private Sub MoveUp()
        If VisibleListBox.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim idx As Integer = VisibleListBox.SelectedIndex
        Dim col As TableViewColumn = CType(VisibleListBox.SelectedItem, TableViewColumn)

        If idx = 0 Then ' already at the top
            Exit Sub
        End If

        _Visible.RemoveAt(VisibleListBox.SelectedIndex)
        ' For example, selecting C in [A,B,C,D] gives idx 2. Removing it leaves [A,B,D], and
        ' inserting at 1 gives [A,C,B,D].
        _Visible.Insert(idx - 1, col)
        VisibleListBox.SelectedItem = col
    End Sub

    Private Sub MoveDown()
        If VisibleListBox.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim idx As Integer = VisibleListBox.SelectedIndex
        Dim col As TableViewColumn = CType(VisibleListBox.SelectedItem, TableViewColumn)

        If idx = _Visible.Count - 1 Then ' already at the bottom
            Exit Sub
        End If

        _Visible.RemoveAt(VisibleListBox.SelectedIndex)
        ' For example, selecting B in [A,B,C,D] gives idx 1. Removing it leaves [A,C,D], and
        ' inserting at 2 gives [A,C,B,D].
        _Visible.Insert(idx + 1, col)
        VisibleListBox.SelectedItem = col
    End Sub

    Private Sub MoveToVisibleBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MoveToVisibleBtn.Click
        If AvailableListBox.SelectedItem IsNot Nothing Then
            ' The column is added before it is removed, because removing it clears SelectedItem.
            ' The added column goes to the bottom of the visible order.
            _Visible.Add(CType(AvailableListBox.SelectedItem, TableViewColumn))
            _Available.Remove(CType(AvailableListBox.SelectedItem, TableViewColumn))
        End If
    End Sub

    Private Sub MoveToAvailableBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MoveToAvailableBtn.Click
        If VisibleListBox.SelectedItem IsNot Nothing Then
            ' The column is added before the removal for the same reason. It then appears by
            ' Header in the sorted available view.
            _Available.Add(CType(VisibleListBox.SelectedItem, TableViewColumn))
            _Visible.Remove(CType(VisibleListBox.SelectedItem, TableViewColumn))
        End If
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim availColView As New ListCollectionView(_Available)
        ' Sorting by the Header property affects only what is displayed.
        availColView.SortDescriptions.Add(New SortDescription("Header", ListSortDirection.Ascending))

        AvailableListBox.ItemsSource = availColView
        VisibleListBox.ItemsSource = _Visible

        Dim allIdx As Integer
        ' The split keeps the existing relative order of the columns, so visible columns keep
        ' their current display order.
        For allIdx = 0 To TableViewColumn.AllColumns.Count - 1
            If TableViewColumn.AllColumns(allIdx).Visible Then
                _Visible.Add(TableViewColumn.AllColumns(allIdx))
            Else
                _Available.Add(TableViewColumn.AllColumns(allIdx))
            End If
        Next
    End Sub
#End Region
End Class
