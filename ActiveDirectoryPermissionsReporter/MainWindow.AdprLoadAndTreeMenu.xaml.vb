' Loads a saved report from a file into the main window's results tree and error log, and handles
' the tree's context menu and several ribbon buttons. LoadFromAdpr gets a path, asking with an
' open-file dialog when none is given, and passes it to AdprLoadingWindow, which does the reading.
' On success it replaces _ResultsSet, rebuilds _TreeResults through RecursiveLoadTreeItems (and
' AddLeafParentNodes when Core.LeafObjectsInSeparateTreeNode is set), then refills _ErrorList and
' the warning and error counters. The context-menu handlers all treat ResultsTreeView.SelectedItem
' as a ResultsTreeItem. TreeViewContextMenu_Opened picks which copy items are visible for that
' node, and each copy handler puts one field on the clipboard only when that field is non-empty.
Imports System.Windows
Imports Prinovan.ActiveDirectory.Permissions

Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow

    ''' <summary>
    ''' Loads results from ADPR file
    ''' </summary>
    ''' <param name="FilePath">The file path to ADPR file. If null or empty a dialog will be presented to the user</param>
    Private Sub LoadFromAdpr(ByVal FilePath As String)
        ' This check runs before any dialog, so when Core.CheckActivation is False nothing is
        ' asked for and nothing in the view changes.
        If Core.CheckActivation = False Then Exit Sub
        Try
            ' Nothing or an empty string means ask the user, which is why OpenAdprAppMenuBtn_Click
            ' passes Nothing; cancelling the dialog leaves the current results as they are.
            If String.IsNullOrEmpty(FilePath) Then
                Dim d As New Microsoft.Win32.OpenFileDialog
                d.Filter = "AD Permissions Reporter Files (*.ADPR)|*.ADPR"
                If d.ShowDialog Then
                    FilePath = d.FileName
                Else
                    Exit Sub
                End If
            End If

            'Show loading window
            Dim lw As New AdprLoadingWindow
            ' Only a True dialog result counts as a successful load; any other result leaves the
            ' previous report, tree and error log on screen.
            lw.FilePath = FilePath
            If lw.ShowDialog Then
                'If we received valid data then output it
                _ResultsSet = lw.Report
                ' The old tree and table are cleared before the null check, so a report that comes
                ' back as Nothing leaves an empty view rather than stale data.
                _TreeResults.Clear()
                TableListView.ItemsSource = Nothing

                If _ResultsSet IsNot Nothing Then


                    'Populate tree view with data
                    Try
                        If _ResultsSet.Results IsNot Nothing Then
                            For i As Integer = 0 To _ResultsSet.Results.Count - 1
                                ' Child objects are added after each node is made, so leaf objects
                                ' are grouped once the whole branch is loaded.
                                Dim rootNode = RecursiveLoadTreeItems(_ResultsSet.Results(i), Nothing)
                                ' Grouping runs on the finished root so AddLeafParentNodes sees
                                ' the whole branch. An exception here stops the remaining roots,
                                ' but roots already added stay in the tree.
                                If Core.LeafObjectsInSeparateTreeNode Then AddLeafParentNodes(rootNode)
                                _TreeResults.Add(rootNode)
                            Next

                            'Don't populate table data here, user needs to set some settings to do that
                        End If
                    Catch ex As Exception
                        ' Tree failures are caught here rather than by the outer handler, so the
                        ' tabs are still enabled and the error log is still loaded below.
                        MessageBox.Show("Data loaded from ADPR file successfully but error encountered whilst loading results in to tree view: " & ex.Message, "Error Updating View", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try


                    ' These are enabled whenever a report object came back, even if building the
                    ' tree failed.
                    ViewSettingsForCurrentResultsLnk.IsEnabled = True
                    TreeDetailsTabControl.IsEnabled = True


                    'Output error log if present
                    Try
                        ' The list is cleared before the null check; when the report has no error
                        ' collection, the counters and their labels keep their earlier values.
                        _ErrorList.Clear()
                        If _ResultsSet.ErrorsEncounterd IsNot Nothing Then
                            _ErrorCount = 0
                            _WarningCount = 0

                            ' With an empty collection the count label is hidden, but both
                            ' counters are still reset to 0 and written to their labels below.
                            If _ResultsSet.ErrorsEncounterd.Count = 0 Then
                                'No errors or warnings encountered
                                ErrorTabCountLbl.Visibility = Windows.Visibility.Collapsed
                            Else
                                'Loop through warnings/errors and catagorise in to error and warning types
                                ErrorTabCountLbl.Visibility = Windows.Visibility.Visible


                                For i As Integer = 0 To _ResultsSet.ErrorsEncounterd.Count - 1
                                    _ErrorList.Add(New ErrorDetailItem With {.ErrorData = _ResultsSet.ErrorsEncounterd(i)})
                                    ' Any type other than Warning counts as an error. For example,
                                    ' 3 warnings and 2 errors set WarningCountLbl to "3" and
                                    ' ErrorCountLbl to "2".
                                    If _ResultsSet.ErrorsEncounterd(i).Type = ErrorDetails.ErrorType.Warning Then
                                        _WarningCount += 1
                                    Else
                                        _ErrorCount += 1
                                    End If
                                Next
                            End If
                            ' The tab label shows TotalErrorCount rather than either of the two
                            ' counters.
                            ErrorTabCountLbl.Text = "(" & TotalErrorCount & " Errors Encountered)"
                            WarningCountLbl.Text = _WarningCount.ToString
                            ErrorCountLbl.Text = _ErrorCount.ToString
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Error loading error log from ADPR file in to error log table: " & ex.Message, "Error Loading Error Log", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End If
        Catch ex As Exception
            ' This catches failures outside the two inner blocks, such as from the dialogs or from
            ' clearing the views.
            MessageBox.Show("Error loading report data from ADPR file: " & ex.Message, "Error Loading Report", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the node for Root with its parent link, then builds the children depth-first,
    ''' passing the new node as each child's parent. A child that throws is logged and skipped
    ''' together with its subtree, while its siblings continue. For example, with children A and B
    ''' where B throws, the node gets only A. Root itself must not be Nothing, because Root.Children
    ''' is read without a check; LoadFromAdpr catches that case.
    ''' </summary>
    Private Function RecursiveLoadTreeItems(ByVal Root As ADObjectResult, ByVal Parent As ResultsTreeItem) As ResultsTreeItem
        Dim n As New ResultsTreeItem(Root, Parent)
        If Root.Children IsNot Nothing Then
            For i As Integer = 0 To Root.Children.Count - 1
                Try
                    n.Children.Add(RecursiveLoadTreeItems(Root.Children(i), n))
                Catch ex As Exception
                    Log.WriteDebugEntry("Error loading result item in to tree view from ADPR file: " & ex.Message)
                End Try
            Next
        End If
        Return n
    End Function

    ''' <summary>
    ''' Cancels report or load in progress when user clicks cancel button 
    ''' </summary>
    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        CancelReport()
    End Sub

    ''' <summary>
    ''' With no CmdFile set, the editor starts from a new config; Show is non-modal, so this handler
    ''' returns at once.
    ''' </summary>
    Private Sub CreateCmdLineBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CreateCmdLineBtn.Click
        If Core.CheckActivation = False Then Exit Sub
        Dim w As New EditCmdLineConfigWindow
        w.Show()
    End Sub

    ''' <summary>
    ''' Loads command line config from file to edit 
    ''' </summary>
    Private Sub EditCmdLineBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles EditCmdLineBtn.Click
        If Core.CheckActivation = False Then Exit Sub
        Dim d As New Microsoft.Win32.OpenFileDialog
        d.Filter = "XML Files (*.xml)|*.xml"
        If d.ShowDialog Then
            Try
                ' Any exception from LoadFromFile, including a parse failure, goes to the message
                ' box below; the editor opens only after a successful load, with CmdFile set
                ' before Show.
                Dim config = Prinovan.ActiveDirectory.Permissions.Standard.CommandLineConfig.LoadFromFile(d.FileName)
                Dim w As New EditCmdLineConfigWindow
                w.CmdFile = config
                w.Show()
            Catch ex As Exception
                MessageBox.Show("Error loading command line config file: " & ex.Message & vbNewLine _
                                & "If this command line file was generated using a different version of AD Permissions Reporter then ensure you are running the same version (or later)" _
                                , "Error Parsing File", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub CopyNameMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                ' If the selected item is not a ResultsTreeItem, CType throws and the message box
                ' reports it. When ADObjectData is Nothing or the name is empty, the clipboard is
                ' left unchanged.
                Dim s As ResultsTreeItem = CType(ResultsTreeView.SelectedItem, ResultsTreeItem)
                If s.ADObjectData IsNot Nothing AndAlso String.IsNullOrEmpty(s.ADObjectData.Name) = False Then
                    My.Computer.Clipboard.SetText(s.ADObjectData.Name)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying name to clipboard: " & ex.Message, "Error Copying Data", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CopyPathMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                Dim s As ResultsTreeItem = CType(ResultsTreeView.SelectedItem, ResultsTreeItem)
                ' Same pattern as the name copy, but uses DisplayPath; an empty path copies
                ' nothing.
                If s.ADObjectData IsNot Nothing AndAlso String.IsNullOrEmpty(s.ADObjectData.DisplayPath) = False Then
                    My.Computer.Clipboard.SetText(s.ADObjectData.DisplayPath)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying LDAP path to clipboard: " & ex.Message, "Error Copying Data", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' This runs when the menu opens. If nothing is selected, the items keep the visibility they
    ''' had the last time the menu opened.
    ''' </summary>
    Private Sub TreeViewContextMenu_Opened(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If ResultsTreeView.SelectedItem IsNot Nothing Then
            Try


                Dim s As ResultsTreeItem = CType(ResultsTreeView.SelectedItem, ResultsTreeItem)
                ' The three account items, whose handlers read PermissionData.Principal, show only
                ' for these two node types. Every other node type gets the name and path items,
                ' whose handlers read ADObjectData.
                If s.NodeType = ResultsTreeItem.TreeItemType.PermissionsNode OrElse s.NodeType = ResultsTreeItem.TreeItemType.GroupMemberNode Then
                    'Permissions node or group member node selected
                    TreeCopyAccountDisplayNameMenuItem.Visibility = Windows.Visibility.Visible
                    TreeCopySidMenuItem.Visibility = Windows.Visibility.Visible
                    TreeCopyAccountNameMenuItem.Visibility = Windows.Visibility.Visible

                    TreeCopyNameMenuItem.Visibility = Windows.Visibility.Collapsed
                    TreeCopyPathMenuItem.Visibility = Windows.Visibility.Collapsed
                Else
                    'Directory object selected or other node
                    TreeCopyAccountDisplayNameMenuItem.Visibility = Windows.Visibility.Collapsed
                    TreeCopySidMenuItem.Visibility = Windows.Visibility.Collapsed
                    TreeCopyAccountNameMenuItem.Visibility = Windows.Visibility.Collapsed

                    TreeCopyNameMenuItem.Visibility = Windows.Visibility.Visible
                    TreeCopyPathMenuItem.Visibility = Windows.Visibility.Visible
                End If
            Catch ex As Exception
                MessageBox.Show("Error selecting item: " & ex.Message, "Error Selecting Item", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub CopySidMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                Dim s As ResultsTreeItem = CType(ResultsTreeView.SelectedItem, ResultsTreeItem)
                ' Copies nothing when PermissionData is Nothing or the SID string is empty.
                If s.PermissionData IsNot Nothing AndAlso String.IsNullOrEmpty(s.PermissionData.Principal.SidString) = False Then
                    My.Computer.Clipboard.SetText(s.PermissionData.Principal.SidString)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying SID to clipboard: " & ex.Message, "Error Copying Data", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub TreeCopyAccountNameMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                Dim s As ResultsTreeItem = CType(ResultsTreeView.SelectedItem, ResultsTreeItem)
                ' Copies nothing when PermissionData is Nothing or the domain-and-username string
                ' is empty.
                If s.PermissionData IsNot Nothing AndAlso String.IsNullOrEmpty(s.PermissionData.Principal.DomainAndUsername) = False Then
                    My.Computer.Clipboard.SetText(s.PermissionData.Principal.DomainAndUsername)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying username to clipboard: " & ex.Message, "Error Copying Data", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub TreeExpandAllMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                ' Expands only the selected node and its descendants, not the whole tree.
                ExpandAll(CType(ResultsTreeView.SelectedItem, ResultsTreeItem))
            End If
        Catch ex As Exception
            MessageBox.Show("Error expanding items:: " & ex.Message, "Error Expanding Items", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets IsExpanded on each node before its children, depth-first; a Children collection that is
    ''' Nothing ends that branch.
    ''' </summary>
    Private Sub ExpandAll(ByVal Root As ResultsTreeItem)
        Root.IsExpanded = True
        If Root.Children IsNot Nothing Then
            For Each r As ResultsTreeItem In Root.Children
                ExpandAll(r)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors ExpandAll, setting IsExpanded to False through the whole subtree, including the
    ''' starting node.
    ''' </summary>
    Private Sub CollapseAll(ByVal Root As ResultsTreeItem)
        Root.IsExpanded = False
        If Root.Children IsNot Nothing Then
            For Each r As ResultsTreeItem In Root.Children
                CollapseAll(r)
            Next
        End If
    End Sub

    Private Sub TreeCollapseAllMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                CollapseAll(CType(ResultsTreeView.SelectedItem, ResultsTreeItem))
            End If
        Catch ex As Exception
            MessageBox.Show("Error collapsing items:: " & ex.Message, "Error Collapsing Items", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub TreeCopyAccountDisplayNameMenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ResultsTreeView.SelectedItem IsNot Nothing Then
                Dim s As ResultsTreeItem = CType(ResultsTreeView.SelectedItem, ResultsTreeItem)
                ' Copies nothing when PermissionData is Nothing or the display name is empty.
                If s.PermissionData IsNot Nothing AndAlso String.IsNullOrEmpty(s.PermissionData.Principal.DisplayName) = False Then
                    My.Computer.Clipboard.SetText(s.PermissionData.Principal.DisplayName)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying display name to clipboard: " & ex.Message, "Error Copying Data", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CmdLineHelpBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CmdLineHelpBtn.Click
        Dim h As New CommandLineHelpWindow
        h.Show()
    End Sub

    Private Sub OpenAdprAppMenuBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passing Nothing makes LoadFromAdpr show its open-file dialog.
        LoadFromAdpr(Nothing)
    End Sub

    Private Sub ActivateBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ActivateBtn.Click
        Dim k As New EnterProductKeyDialog
        ' The dialog is modal, and its result is not used here.
        k.ShowDialog()
    End Sub

    Private Sub PurchaseBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PurchaseBtn.Click
        Try
            ' Process.Start with a web address opens it with the system's default handler; if the
            ' launch fails, the error is shown in a message box.
            Process.Start("http://software.example/Software/ADPermissionsReporter/Info.html")
        Catch ex As Exception
            MessageBox.Show("Error launching browser:" & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
