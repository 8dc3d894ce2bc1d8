' Connects the main window to the report run and to the user's report inputs. Domain lookup,
' reporter callbacks and credential entry can arrive on any thread; each handler marshals itself
' onto the UI thread with Dispatcher.Invoke and ignores the call once the window is no longer
' loaded. Dialogs write their results into the shared _CurrentReportSettings, which later dialogs
' read back as defaults. The tree helpers restructure the existing result nodes in place when the
' grouping options change, so no report has to be rerun. The error handlers and the CSV export
' share _ErrorList and the warning and error counters.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.WpfCommon
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.ComponentModel

Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow

#Region "Private Methods"

    ''' <summary>
    ''' Updates the columns displayed in the results list view based
    ''' on the options selected by the user.
    ''' </summary>
    ''' <remarks>
    ''' Async callers: Call from UI thread
    ''' </remarks>
    Private Sub UpdateVisibleColumns()
        Try
            ' Clearing and then re-adding rebuilds the grid in AllColumns order, so the display
            ' order always follows that list rather than any earlier arrangement; if an exception
            ' occurs partway, the grid keeps only the columns added before it.
            DirectCast(TableListView.View, GridView).Columns.Clear()
            For i As Integer = 0 To TableViewColumn.AllColumns.Count - 1
                If TableViewColumn.AllColumns(i).Visible Then
                    DirectCast(TableListView.View, GridView).Columns.Add(TableViewColumn.AllColumns(i).Column)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Error updating visible columns: " & ex.Message, "Error Updating Columns", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a list of domains known to be available and add them
    ''' to the list of available domains
    ''' </summary>
    ''' <remarks>
    ''' Async callers: Call from UI thread
    ''' </remarks>
    Private Sub LoadDomains()
        Try
            ' The local domain is added first, so it is the default picked in LoadDomainsFinished
            ' whenever the combo box is empty.
            Dim newDomainList As New List(Of String)

            ' add the local domain
            newDomainList.Add(DomainInfo.GetLocalDomainName)

            ' get trusted domains
            Dim trustedDomains As List(Of DomainInfo) = DomainInfo.GetAllAvailableDomains
            For Each Domain As DomainInfo In trustedDomains
                ' Duplicates are dropped ignoring case, so a local name "alpha" followed by
                ' trusted names "ALPHA" and "beta" yields the list alpha, beta.
                If Not newDomainList.Contains(Domain.Name, StringComparer.OrdinalIgnoreCase) Then newDomainList.Add(Domain.Name)
            Next

            ' This step is reached only if both lookups succeed; on any exception the failure is
            ' only logged and the existing domain list stays as it was.
            LoadDomainsFinished(newDomainList)

        Catch ex As Exception
            Log.WriteDebugEntry("Error loading domains: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called when the domain lookup is complete and updates
    ''' the list of domains with the new domains found
    ''' </summary>
    ''' <param name="Domains">A list of domains to filter</param>
    ''' <remarks></remarks>
    Private Sub LoadDomainsFinished(ByVal Domains As List(Of String))
        If Me.Dispatcher.CheckAccess = False Then
            ' Invoke is synchronous, so a background caller waits until the UI thread has finished
            ' updating the list and saving it.
            Me.Dispatcher.Invoke(New Action(Of List(Of String))(AddressOf LoadDomainsFinished), Domains)
            Return
        Else
            ' A window that has closed or is not yet loaded is left untouched, and the found
            ' domains are then not saved either.
            If Not Me.IsLoaded Then Return
            If Domains Is Nothing Then Return

            For Each domain In Domains
                ' Names are appended in the order given, with no check against entries already in
                ' _DomainList.
                _DomainList.Add(domain)
            Next

            ' A domain the user already typed or chose is kept; the first found name is filled in
            ' only when the box is empty.
            If Domains.Count > 0 AndAlso String.IsNullOrEmpty(DomainCombo.Text) Then
                DomainCombo.Text = Domains(0)
            End If

            ' Save list of domains
            Try
                ' The remembered list is replaced by this lookup's list rather than merged with
                ' it; a save failure is only logged so the UI update still stands.
                RememberedDomains = Domains
                SaveRememberedDomains()
            Catch ex As Exception
                Log.WriteDebugEntry("Error saving remembered domains: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub SelectFilterBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SelectFilterBtn.Click
        ' Nothing happens unless CheckActivation returns True.
        If Not CheckActivation() Then Exit Sub

        Dim diag As New SelectFilterDialog

        ' The dialog is seeded with the current filter and stored credentials, so it can query the
        ' domain as the same account.
        diag.SelectedFilter = _CurrentReportSettings.Filter
        diag.Domain = DomainCombo.Text
        diag.Username = _CurrentReportSettings.Username
        diag.Password = _CurrentReportSettings.Password

        ' ShowDialog returns a nullable Boolean; only True replaces the filter, so cancelling
        ' keeps the previous one.
        If diag.ShowDialog Then
            _CurrentReportSettings.Filter = diag.SelectedFilter
        End If
    End Sub

    Private Sub ResultsTreeItem_PreviewMouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' The click source is usually an inner visual element such as text, so the search
            ' climbs the visual tree to the TreeViewItem that contains it, and that item is
            ' selected before any context menu acts on the selection.
            Dim item As TreeViewItem = UiHelpers.VisualUpwardSearch(Of TreeViewItem)(e.OriginalSource)
            item.IsSelected = True
        Catch ex As Exception
            MessageBox.Show("Failed to locate item that was clicked due to the following error: " & ex.Message, "Error Locating Selected Item", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' The event is marked handled even when the lookup fails, which stops it from routing any
        ' further.
        e.Handled = True
    End Sub

    Private Sub Reporter_ResultFound(ByVal Result As ADObjectResult)
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of ADObjectResult)(AddressOf Reporter_ResultFound), Result)
            Return
        Else
            If Not Me.IsLoaded Then Return
            ' Passing Nothing as the parent makes each reported result a new top-level node, and
            ' it starts expanded.
            Dim newNode As New ResultsTreeItem(Result, Nothing)
            newNode.IsExpanded = True
            _TreeResults.Add(newNode)
        End If
    End Sub

    Private Sub Reporter_ProgressUpdate(ByVal Message As String)
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf Reporter_ProgressUpdate), Message)
            Return
        Else
            If Not Me.IsLoaded Then Return
            StatusLbl.Text = Message
        End If
    End Sub

    Private Sub Reporter_ErrorEncountered(ByVal ErrorInfo As ErrorDetails)
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of ErrorDetails)(AddressOf Reporter_ErrorEncountered), ErrorInfo)
            Return
        Else
            If Not Me.IsLoaded Then Return
            ' Each error is recorded both in the result set and, wrapped in an ErrorDetailItem, in
            ' the list bound to the error view.
            _ResultsSet.ErrorsEncounterd.Add(ErrorInfo)
            Dim newItem As New ErrorDetailItem
            newItem.ErrorData = ErrorInfo
            _ErrorList.Add(newItem)
            ' Only the Warning type counts as a warning; every other type adds to the error count.
            If ErrorInfo.Type = Permissions.ErrorDetails.ErrorType.Warning Then
                _WarningCount += 1
            Else
                _ErrorCount += 1
            End If
            ' The tab count label becomes visible on the first error and then stays visible.
            ErrorTabCountLbl.Visibility = Windows.Visibility.Visible
            ErrorTabCountLbl.Text = "(" & TotalErrorCount & " Errors Encountered)"
            WarningCountLbl.Text = _WarningCount.ToString
            ErrorCountLbl.Text = _ErrorCount.ToString
        End If
    End Sub


    Private Sub AltCredentialsBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AltCredentialsBtn.Click
        SpecifyCredentials(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Opens a dialog to ask the user for credentials required to run the report
    ''' </summary>
    ''' <param name="PresetUsername">If a value is passed here the dialog will not allow the user to choose another value</param>
    ''' <param name="Description">Optional description that will be displayed in the dialog to explain why the user needs to provide credentials</param>
    ''' <remarks></remarks>
    Private Sub SpecifyCredentials(ByVal PresetUsername As String, ByVal Description As String)
        Dim diag As New EnterCredentialsDialog

        diag.Domain = DomainCombo.Text
        diag.Description = Description

        ' With no preset username the last entered username and password are offered; with a
        ' preset the password field is not filled in.
        If String.IsNullOrEmpty(PresetUsername) Then
            ' if preset username is nothing, pass the last username this user entered in
            diag.Username = _CurrentReportSettings.Username
            diag.Password = _CurrentReportSettings.Password
        Else
            diag.Username = PresetUsername
        End If

        If diag.ShowDialog Then
            ' These values become the credentials that later dialogs and report runs read from
            ' _CurrentReportSettings.
            _CurrentReportSettings.Username = diag.Username
            _CurrentReportSettings.Password = diag.Password

            ' Save last used username
            Try
                ' Only the username is written with SaveSingleValue here; the password is kept
                ' only in _CurrentReportSettings.
                SettingsEditor.SaveSingleValue("LastUsername", _CurrentReportSettings.Username)
            Catch ex As Exception
                Log.WriteDebugEntry("Error saving username: " & ex.Message)
            End Try

            ' Add new username to the remember list if it's not already there
            Try
                ' Each save has its own Try, so a failure saving the last username does not stop
                ' the remembered list from being updated. Empty names are skipped, and names
                ' already present in any casing are not added again.
                If Not String.IsNullOrEmpty(_CurrentReportSettings.Username) AndAlso Not RememberedUsernames.Contains(_CurrentReportSettings.Username, StringComparer.OrdinalIgnoreCase) Then
                    RememberedUsernames.Add(_CurrentReportSettings.Username)
                    SaveRememberedUsernames()
                End If
            Catch ex As Exception
                Log.WriteDebugEntry("Error saving remembered usernames: " & ex.Message)
            End Try

        End If
    End Sub

    Private Sub CancelReportBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelReportBtn.Click
        CancelReport()
    End Sub

    Private Sub CancelReport()
        ' Cancel is only requested and not awaited, so both cancel buttons are disabled to stop a
        ' second request while the reporter winds down.
        _Reporter.Cancel()
        CancelReportBtn.IsEnabled = False
        StatusLbl.Text = "Cancelling..."
        CancelBtn.IsEnabled = False
    End Sub

    Private Sub ResultsTreeView_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If Not Me.IsLoaded Then Exit Sub

        ' A plain TreeViewItem or an empty selection carries no result data, so both detail tabs
        ' are disabled and the warning banners are hidden.
        If ResultsTreeView.SelectedItem Is Nothing OrElse ResultsTreeView.SelectedItem.GetType Is GetType(TreeViewItem) Then
            TreeObjectDetailsTab.IsSelected = False
            TreeObjectDetailsTab.IsEnabled = False
            TreePermissionDetailsTab.IsSelected = False
            TreePermissionDetailsTab.IsEnabled = False
            PermissionWarningLabelGrid.Visibility = Windows.Visibility.Collapsed
            ObjectFilterWarningGrid.Visibility = Windows.Visibility.Collapsed
            Exit Sub
        End If

        PermissionWarningLabelGrid.Visibility = Windows.Visibility.Visible
        ObjectFilterWarningGrid.Visibility = Windows.Visibility.Visible

        TreeObjectDetailsTab.IsEnabled = True
        TreePermissionDetailsTab.IsEnabled = True

        ' Beyond this point the selected item must be a ResultsTreeItem, because DirectCast fails
        ' on any other type.
        Select Case DirectCast(ResultsTreeView.SelectedItem, ResultsTreeItem).NodeType
            ' Object-level nodes show the object details tab; every other node type, such as
            ' PermissionsNode, shows the permission details tab.
            Case ResultsTreeItem.TreeItemType.ADObject, ResultsTreeItem.TreeItemType.PermissionsParentNode, ResultsTreeItem.TreeItemType.ErrorNode, ResultsTreeItem.TreeItemType.ChildLeafObjectsNode
                TreePermissionDetailsTab.Visibility = Windows.Visibility.Collapsed
                TreeObjectDetailsTab.Visibility = Windows.Visibility.Visible
                TreeObjectDetailsTab.IsSelected = True
                TreePermissionDetailsTab.IsSelected = False
            Case Else
                TreeObjectDetailsTab.Visibility = Windows.Visibility.Collapsed
                TreePermissionDetailsTab.Visibility = Windows.Visibility.Visible
                TreePermissionDetailsTab.IsSelected = True
                TreeObjectDetailsTab.IsSelected = False

                ' resize the table view
                UiHelpers.ResizeColumn(TreeDetailsPermissionTableColumn)
        End Select
    End Sub

    Private Sub GetGroupMembersChk_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles GetGroupMembersChk.Unchecked
        If Not Me.IsLoaded Then Return
        ' The nested and primary group options are cleared whenever group member retrieval is
        ' turned off.
        GetNestedGroupMembersChk.IsChecked = False
        GetPrimaryGroupMembersChk.IsChecked = False
    End Sub

    Private Sub BrowseOUBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BrowseOUBtn.Click
        Try
            ' The object browser needs a domain to search, so without one the user is sent to the
            ' Report tab and no dialog is opened.
            If String.IsNullOrEmpty(DomainCombo.Text) Then
                MessageBox.Show("Please enter the full DNS name of the domain you would like to report on in the Report ribbon tab", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            Else
                Dim obdiag As New SelectADObjectDialog()
                obdiag.Domain = DomainCombo.Text

                ' pass the last username used
                If Not String.IsNullOrEmpty(_CurrentReportSettings.Username) Then
                    obdiag.Username = _CurrentReportSettings.Username
                    obdiag.Password = _CurrentReportSettings.Password
                End If

                If obdiag.ShowDialog Then
                    ' Only a confirmed dialog changes the path box, so cancelling keeps the
                    ' previous path.
                    SpecificObjectPathCombo.Text = obdiag.SelectedPath
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Error getting selected object: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ShowOptions()
        Dim optDiag As New OptionsDialog
        ' Both options are captured before the dialog opens and read again after it closes, so
        ' only options whose value actually changed cause the tree to be restructured.
        Dim addPermNodes As Boolean = PermissionsInSeparateTreeNode
        Dim addObNodes As Boolean = LeafObjectsInSeparateTreeNode

        If optDiag.ShowDialog Then
            ' If separate permissions tree node option changed
            If PermissionsInSeparateTreeNode <> addPermNodes Then
                If PermissionsInSeparateTreeNode Then
                    ' add the parent nodes
                    Try
                        ' Each top-level result is restructured recursively; an exception shows
                        ' one message and stops processing of the remaining roots for that option.
                        For Each r As ResultsTreeItem In _TreeResults
                            AddPermissionsParentNodes(r)
                        Next
                    Catch ex As Exception
                        MessageBox.Show("Error adding permissions parent nodes to tree view: " & ex.Message, "Error Updating View", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                Else
                    ' remove the parent nodes
                    Try
                        For Each r As ResultsTreeItem In _TreeResults
                            RemovePermissionsParentNodes(r)
                        Next
                    Catch ex As Exception
                        MessageBox.Show("Error removing permissions parent nodes from tree view: " & ex.Message, "Error Updating View", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End If

            ' If child leaf object separation changed
            If LeafObjectsInSeparateTreeNode <> addObNodes Then
                If LeafObjectsInSeparateTreeNode Then
                    ' add the parent nodes
                    Try
                        ' The leaf grouping runs after the permissions change, so permission nodes
                        ' are already in their final form when leaf objects are moved.
                        For Each r As ResultsTreeItem In _TreeResults
                            AddLeafParentNodes(r)
                        Next
                    Catch ex As Exception
                        MessageBox.Show("Error adding child object parent nodes to tree view: " & ex.Message, "Error Updating View", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                Else
                    ' remove the parent nodes
                    Try
                        For Each r As ResultsTreeItem In _TreeResults
                            RemoveLeafParentNodes(r)
                        Next
                    Catch ex As Exception
                        MessageBox.Show("Error removing child object parent nodes from tree view: " & ex.Message, "Error Updating View", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub AddLeafParentNodes(ByVal Root As ResultsTreeItem)
        If Root.Children Is Nothing Then Exit Sub

        Dim parentNode As ResultsTreeItem = Nothing

        ' The loop runs backwards so that RemoveAt(i) shifts only positions already visited, and a
        ' grouping node appended at the end lies beyond i and is never revisited. For children [A
        ' leaf, B, C leaf]: C moves to a new group G giving [A, B, G{C}], B is recursed into, then
        ' A moves to give [B, G{C, A}].
        For i As Integer = Root.Children.Count - 1 To 0 Step -1
            Dim child As ResultsTreeItem = Root.Children(i)

            If child.NodeType = ResultsTreeItem.TreeItemType.ADObject Then
                If child.ADObjectData IsNot Nothing AndAlso child.ADObjectData.IsCommonLeafObject Then
                    If parentNode Is Nothing Then
                        parentNode = New ResultsTreeItem
                        parentNode.NodeType = ResultsTreeItem.TreeItemType.ChildLeafObjectsNode
                        ' The grouping node shares the parent's directory object data, so
                        ' selecting it shows the same object in the details tab.
                        parentNode.ADObjectData = Root.ADObjectData
                        parentNode.Children = New SortableObservableCollection(Of ResultsTreeItem)
                        Root.Children.Add(parentNode)
                    End If

                    parentNode.Children.Add(child)
                    Root.Children.RemoveAt(i)
                End If
                ' Every ADObject child is recursed into, including leaf objects that were just
                ' moved into the group.
                AddLeafParentNodes(child)
            End If
        Next
    End Sub

    Private Sub RemoveLeafParentNodes(ByVal Root As ResultsTreeItem)
        If Root.Children Is Nothing Then Exit Sub

        For i As Integer = Root.Children.Count - 1 To 0 Step -1
            ' Items moved out of a grouping node are appended after the last index and are
            ' therefore not visited again in this pass; the empty grouping node is then removed at
            ' its old position.
            If Root.Children(i).NodeType = ResultsTreeItem.TreeItemType.ChildLeafObjectsNode Then
                If Root.Children(i).Children IsNot Nothing Then
                    Dim parentNode As ResultsTreeItem = Root.Children(i)
                    For Each child In parentNode.Children
                        Root.Children.Add(child)
                    Next
                End If
                Root.Children.RemoveAt(i)
            ElseIf Root.Children(i).NodeType = ResultsTreeItem.TreeItemType.ADObject Then
                ' Only ADObject children are searched for deeper grouping nodes.
                RemoveLeafParentNodes(Root.Children(i))
            End If
        Next
    End Sub

    Private Sub AddPermissionsParentNodes(ByVal Root As ResultsTreeItem)
        If Root.Children Is Nothing Then Exit Sub

        For i As Integer = Root.Children.Count - 1 To 0 Step -1
            ' Direct PermissionsNode children are removed before AddPermissionsNodes runs, so they
            ' do not remain beside whatever that method adds.
            If Root.Children(i).NodeType = ResultsTreeItem.TreeItemType.PermissionsNode Then
                Root.Children.RemoveAt(i)
            End If
        Next

        Root.AddPermissionsNodes()

        For Each child In Root.Children
            ' The search descends through leaf grouping nodes as well, so objects moved into a
            ' group are also handled.
            If child.NodeType = ResultsTreeItem.TreeItemType.ADObject OrElse child.NodeType = ResultsTreeItem.TreeItemType.ChildLeafObjectsNode Then
                AddPermissionsParentNodes(child)
            End If
        Next
    End Sub

    Private Sub RemovePermissionsParentNodes(ByVal Root As ResultsTreeItem)
        If Root.Children Is Nothing Then Exit Sub

        For i As Integer = Root.Children.Count - 1 To 0 Step -1
            ' Same backward pattern as RemoveLeafParentNodes: the grouping node's children are
            ' appended at the end and the grouping node is removed.
            If Root.Children(i).NodeType = ResultsTreeItem.TreeItemType.PermissionsParentNode Then
                If Root.Children(i).Children IsNot Nothing Then
                    Dim parentNode As ResultsTreeItem = Root.Children(i)
                    For Each child In parentNode.Children
                        Root.Children.Add(child)
                    Next
                End If
                Root.Children.RemoveAt(i)
            ElseIf Root.Children(i).NodeType = ResultsTreeItem.TreeItemType.ADObject OrElse Root.Children(i).NodeType = ResultsTreeItem.TreeItemType.ChildLeafObjectsNode Then
                RemovePermissionsParentNodes(Root.Children(i))
            End If
        Next
    End Sub

    Private Sub CopyErrorDetailsMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Nothing is copied when no error is selected or when its details are empty, so the
        ' clipboard keeps its contents.
        If ErrorLogListView.SelectedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(DirectCast(ErrorLogListView.SelectedItem, ErrorDetailItem).ErrorData.Details) Then
            Try
                My.Computer.Clipboard.SetText(DirectCast(ErrorLogListView.SelectedItem, ErrorDetailItem).ErrorData.Details)
            Catch ex As Exception
                MessageBox.Show("Error copying details: " & ex.Message, "Error Copying Details", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub CopyErrorLdapPathMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Same guard as the details copy: an empty LDAP path leaves the clipboard unchanged.
        If ErrorLogListView.SelectedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(DirectCast(ErrorLogListView.SelectedItem, ErrorDetailItem).ErrorData.LdapPath) Then
            Try
                My.Computer.Clipboard.SetText(DirectCast(ErrorLogListView.SelectedItem, ErrorDetailItem).ErrorData.LdapPath)
            Catch ex As Exception
                MessageBox.Show("Error copying object path: " & ex.Message, "Error Copying Path", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub ExportAllErrors()
        ' An empty list gives a notice instead of a dialog, so no header-only file is ever
        ' written.
        If _ErrorList.Count = 0 Then
            MessageBox.Show("There are no error items to be exported", "No Errors Logged", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' Export error log if there are errors to export
        Try
            Dim saveFileDiag As New SaveFileDialog
            saveFileDiag.Filter = "CSV Files (*.csv)|*.csv"
            saveFileDiag.FileName = "ADPR Error Log Export"
            If saveFileDiag.ShowDialog Then
                ' FileMode.Create overwrites a file that already exists at the chosen path.
                Using fs As New FileStream(saveFileDiag.FileName, FileMode.Create)
                    ' Encoding.UTF8 makes the StreamWriter write a byte order mark at the start of
                    ' the file.
                    Using sw As New StreamWriter(fs, System.Text.Encoding.UTF8)

                        'write header row
                        sw.WriteLine("""Type"",""Time"",""Details"",""Encountered On""")

                        ' write each row
                        For i As Integer = 0 To _ErrorList.Count - 1
                            ' Every field is wrapped in quotes, and quotes inside the details and
                            ' path are doubled to follow CSV quoting, so details Access "denied"
                            ' are written as "Access ""denied""".
                            sw.WriteLine("""" & _ErrorList(i).TypeDisplayText & """,""" & _ErrorList(i).TimeDisplayText & """,""" & _ErrorList(i).ErrorData.Details.Replace("""", """""") & """,""" & _ErrorList(i).ErrorData.LdapPath.Replace("""", """""") & """")
                        Next
                    End Using
                End Using

                ' The success message appears only after both streams have been closed by their
                ' Using blocks.
                MessageBox.Show("Error log exported successfully", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Ironically there was an error exporting the log of errors: " & ex.Message, "Error Exporting Error Log", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExportAllErrorsMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ExportAllErrors()
    End Sub

    Private Sub CheckForUpdatesOnLaunchChk_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckForUpdatesOnLaunchChk.Checked
        ' The Checked and Unchecked handlers both lead here, so one method saves either state.
        CheckForUpdatesChanged()
    End Sub

    Private Sub CheckForUpdatesChanged()
        ' The flag is set when the program itself changes the check box, which stops such changes
        ' from being saved as a user choice.
        If Not _ProgramChangingUpdateChk Then
            Try
                ' The value is saved before the in-memory setting is updated, so a failed save
                ' leaves CheckForUpdatesOnLaunch as it was.
                SettingsEditor.SaveSingleValue("CheckForUpdates", CBool(CheckForUpdatesOnLaunchChk.IsChecked))
                CheckForUpdatesOnLaunch = CheckForUpdatesOnLaunchChk.IsChecked
            Catch ex As Exception
                MessageBox.Show("Error saving CheckForUpdates value to registry: " & ex.Message, "Error Saving Setting", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub CheckForUpdatesOnLaunchChk_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckForUpdatesOnLaunchChk.Unchecked
        CheckForUpdatesChanged()
    End Sub

#End Region

End Class
