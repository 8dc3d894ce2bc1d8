Imports Prinovan.ActiveDirectory.Permissions
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Prinovan.Updater
Imports Infragistics.Windows.Ribbon


Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow

    Private Sub ExplainChildFilterLnk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Shows a fixed explanation of why objects that fail the filter can still appear in the
        ' tree. It reads and changes no state.
        MessageBox.Show("If an object does not match the specified filter but child objects " &
                        "within it do, then the object must be shown in the tree view to allow you to " &
                        "drill down to the child objects that do match the filter. " & vbCrLf & vbCrLf &
                        "Permissions are not shown in the tree view for these objects that are only being " &
                        "displayed due to their child objects matching the filter, and as such they will " &
                        "not be included in the table view at all (permissions from the child objects " &
                        "that did match the filter will still be included in both views though).",
                        "Child Matches Filter", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub ExportErrorLogBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportErrorLogBtn.Click

        ExportAllErrors()

    End Sub

    Private Sub RefineResultsBtn_Click(sender As Object, e As RoutedEventArgs) Handles RefineResultsBtn.Click

    End Sub

#Region "CHECK FOR UPDATES"

    ''' <summary>
    ''' Runs the check on a separate thread so the window stays responsive. Silent is boxed into
    ''' Thread.Start's single Object parameter, which is why CheckForUpdates takes Object.
    ''' </summary>
    Private Sub CheckForUpdatesAsync(Silent As Boolean)

        'Spins up a dedicated thread to check whether updates are available

        'Debug logging will be handled on the thread
        Dim UpdateThread As New System.Threading.Thread(AddressOf CheckForUpdates)
        ' As a background thread, it does not keep the process alive if the window closes
        ' mid-check.
        UpdateThread.IsBackground = True
        UpdateThread.Name = "UPDATE_CHECK_THREAD"
        UpdateThread.Start(Silent)

    End Sub

    ''' <summary>
    ''' Runs on the update thread. Silent is converted with CBool at each use. When it is True, the
    ''' no-update and error messages are suppressed, but the download dialog still appears whenever
    ''' an update exists.
    ''' </summary>
    Private Sub CheckForUpdates(Silent As Object)

        Log.WriteDebugEntry("Checking for available updates...")

        Try

            'specify the URL that describes the latest available version
            'and download location for the latest version
            Dim Mgr As New UpdateManager("AD Permissions Reporter",
                                         My.Application.Info.Version,
                                         "https://updates.example/AdPermissionsReporter/LatestVersion.xml",
                                         "https://updates.example/AdPermissionsReporter/ADPermissionsReporter.zip")

            If Mgr.IsUpdateAvailable(Not CBool(Silent)) Then

                ' The download dialog is UI, so it has to run on the window's thread. From the
                ' worker, CheckAccess is False, and Dispatcher.Invoke runs the call there and
                ' blocks the worker until it returns.
                If Me.CheckAccess Then
                    Mgr.ShowDownloadDialog()
                Else
                    Me.Dispatcher.Invoke(New System.Action(AddressOf Mgr.ShowDownloadDialog))
                End If

            Else
                Log.WriteDebugEntry("No updates available")

                If Not CBool(Silent) Then
                    'Show message when check was performed manually but no updates were available
                    NoUpdatesAvailable(String.Empty)
                End If
            End If

        Catch ex As Exception
            ' A silent check ends quietly on failure. A manual check passes the exception text on
            ' so the user sees the reason.
            If Not CBool(Silent) Then
                NoUpdatesAvailable(ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' An empty ErrorMessage means the check finished with nothing newer, and any other text is
    ''' shown as the failure reason. The method can be called from any thread.
    ''' </summary>
    Private Sub NoUpdatesAvailable(ErrorMessage As String)

        ' Off the UI thread, the method calls itself again through the dispatcher with the same
        ' message, so that second pass takes this branch.
        If Me.Dispatcher.CheckAccess Then

            If Me.IsLoaded Then

                'If IsLoaded property not yet set then the Window that is owner has not
                'been displayed yet, and therefore if we try to display a MessageBox the
                'whole thing will crash just as it's loading so dont try that

                If String.IsNullOrEmpty(ErrorMessage) Then
                    MessageBox.Show("No updates available. You are using the latest version " &
                                    "of this application",
                                    "No Updates Available", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    MessageBox.Show("Failed to check for updates due to the following error: " & ErrorMessage &
                                    vbCrLf & vbCrLf & "Please check that your proxy settings are configured " &
                                    "correctly and if this error persists then contact support@vendor-uk.example",
                                    "Error Checking For Updates", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf NoUpdatesAvailable), ErrorMessage)
        End If

    End Sub

    Private Sub CheckForUpdatesBtn_Click(sender As Object, e As RoutedEventArgs) Handles CheckForUpdatesBtn.Click

        ' A manual check is never silent, so once the window is loaded the user sees an outcome:
        ' the download dialog, the no-updates message or the error.
        CheckForUpdatesAsync(False)

    End Sub
#End Region

    Private Sub ExportCsvBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportCsvBtn.Click

        ExportResults(ResultsExporter.ExportFileFormat.CSV)

    End Sub

    ''' <summary>
    ''' The CSV, HTML and Excel buttons share this method. The format and the current results are
    ''' handed to the export dialog, which does the writing.
    ''' </summary>
    Private Sub ExportResults(ExportFormat As ResultsExporter.ExportFileFormat)

        ' With no loaded results the export dialog is never opened; a warning is shown instead.
        If _ResultsSet Is Nothing Then
            MessageBox.Show("Please run a report or load a report from an existing ADPR file first", "No Results To Export", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim Exporter As New ExportResultsDialog
        Exporter.ExportFormat = ExportFormat
        Exporter.Results = _ResultsSet
        Exporter.ShowDialog()

    End Sub

    Private Sub ExportHtmlBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportHtmlBtn.Click

        ExportResults(ResultsExporter.ExportFileFormat.HTML)

    End Sub

    Private Sub ExportXlsxBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportXlsxBtn.Click

        ' Excel export requires activation, while CSV and HTML go straight to ExportResults.
        If Not Core.CheckActivation() Then Exit Sub

        ExportResults(ResultsExporter.ExportFileFormat.Excel)

    End Sub

    Private Sub ExportAdprBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportAdprBtn.Click

        ' The activation check comes before the results check, so an unactivated copy is told
        ' about the edition even with no results loaded.
        If Not Core.CheckActivation() Then Exit Sub

        ExportToAdpr()

    End Sub

    Private Sub ExportToAdpr()

        ' Unlike the other exports, ADPR output also needs the report's Settings, so results
        ' without settings are refused here.
        If _ResultsSet Is Nothing OrElse _ResultsSet.Settings Is Nothing Then

            MessageBox.Show("Please run a report first", "No Results To Export",
                            MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub

        End If

        Try

            Dim dlg As New Microsoft.Win32.SaveFileDialog()
            dlg.Filter = "AD Permissions Reporter Files (*.ADPR)|*.ADPR"

            ' GetValueOrDefault turns a cancelled dialog's False or Nothing into False, so only a
            ' chosen file continues.
            If dlg.ShowDialog().GetValueOrDefault = True Then
                Dim SaveWin As New AdprLoadingWindow
                ' The loading window that opens ADPR files writes one when IsExport is set. The
                ' path and report are assigned before ShowDialog so the window has them when it
                ' runs.
                SaveWin.IsExport = True
                SaveWin.FilePath = dlg.FileName
                SaveWin.Report = _ResultsSet
                ' The success message appears only when the window returns True. A False or
                ' Nothing result shows nothing further here.
                If SaveWin.ShowDialog().GetValueOrDefault Then
                    MessageBox.Show("Report exported to ADPR file successfully",
                                    "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Error preparing results for export: " & ex.Message,
                            "Error Exporting", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub LoadSettingsAppMenuBtn_Click(sender As Object, e As RoutedEventArgs)

        ' Nothing makes LoadReportSettings ask for the file, and True shows a confirmation once it
        ' has loaded.
        LoadReportSettings(Nothing, True)

    End Sub


#Region "EXPORT SETTINGS"

    Private Sub ExportCurrentSettings()

        Try
            Dim Settings As ReportSettings = GetCurrentSettings()

            ' When no current settings are available, the export ends before any save dialog
            ' opens.
            If Settings Is Nothing Then Exit Sub

            Dim dlg As New Microsoft.Win32.SaveFileDialog()
            dlg.Filter = "XML Files (*.xml)|*.xml"
            dlg.FileName = "Report Settings.xml"

            ' A failure while writing the file is caught below, so the success message only
            ' follows a completed save.
            If dlg.ShowDialog().GetValueOrDefault() = True Then
                Settings.SaveToFile(dlg.FileName)
                MessageBox.Show("Report settings saved to file successfully", "Settings Saved", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("Error saving settings to file: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ExportSettingsAppMenuBtn_Click(sender As Object, e As RoutedEventArgs)

        ExportCurrentSettings()

    End Sub

#End Region

#Region "APPLICATION MENU BUTTONS"

    Private Sub ExitBtn_Click(sender As Object, e As RoutedEventArgs)

        Me.Close()

    End Sub

    Private Sub AppMenuOptionsBtn_Click(sender As Object, e As RoutedEventArgs)

        ShowOptions()

    End Sub

#End Region

#Region "IMPORT EXPORT SETTINGS"

    Private Sub ExportReportSettingsRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportSettingsRibbonBtn.Click

        ExportCurrentSettings()

    End Sub

    Private Sub ImportReportSettingsRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles ImportReportSettingsRibbonBtn.Click

        LoadReportSettings(Nothing, True)

    End Sub

    ''' <summary>
    ''' Applies a saved settings file to the report controls in a fixed sequence: domain first, then
    ''' root and path, then options, filter and credentials. A null or empty FilePath opens a file
    ''' picker.
    ''' </summary>
    Private Sub LoadReportSettings(FilePath As String, ShowSuccessMessage As Boolean)

        If String.IsNullOrEmpty(FilePath) Then
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.Filter = "XML Files (*.xml)|*.xml"

            ' ShowDialog returns a nullable Boolean. Comparing it with True gives Nothing on an
            ' undecided result, which If treats as False, so only a chosen file continues.
            If dlg.ShowDialog() = True Then
                FilePath = dlg.FileName
            Else
                Exit Sub
            End If
        End If

        'Load all the saved settings
        Try
            Dim Settings As ReportSettings = ReportSettings.LoadFromFile(FilePath)

            ' A Nothing result leaves every control untouched and shows no message, even when
            ' ShowSuccessMessage is True.
            If Settings Is Nothing Then Exit Sub

            'Apply the settings to the UI
            DomainCombo.Text = Settings.Domain
            ' NewDomainSelected runs right after the domain text is set, before any root or path
            ' control is filled from the file.
            NewDomainSelected()

            ' Each root type checks only its own radio button and fields, and controls belonging
            ' to other root types keep their current values. For Domain, an empty RootDn selects
            ' the whole domain. Otherwise the object path and child-depth choice are applied.
            Select Case Settings.RootType

                Case ReportSettings.ReportRootType.Domain
                    DomainObjectsRadio.IsChecked = True

                    If String.IsNullOrEmpty(Settings.RootDn) Then
                        EntireDomainRadio.IsChecked = True

                    Else
                        SpecificObjectRadio.IsChecked = True

                        SpecificObjectPathCombo.Text = Settings.RootDn

                        ' ExcludeChildrenAfterLevel takes precedence over
                        ' DoNotIncludeChildObjects, and with neither set child objects are
                        ' included. For example, ExcludeChildrenAfterLevel True with
                        ' ChildLevelLimit 2 checks the level radio and puts "2" in the box.
                        If Settings.ExcludeChildrenAfterLevel Then
                            OnlyIncludeChildLevelRadio.IsChecked = True
                            MaxChildLimitBox.Text = Settings.ChildLevelLimit
                        ElseIf Settings.DoNotIncludeChildObjects Then
                            DoNotIncludeChildObjectsRadio.IsChecked = True
                        Else
                            IncludeChildObjectsRadio.IsChecked = True
                        End If
                    End If

                ' A GPO root sets only the radio button. No path, server or depth from the file is
                ' applied.
                Case ReportSettings.ReportRootType.GPO
                    GroupPolicyRadio.IsChecked = True


                Case ReportSettings.ReportRootType.Custom
                    CustomRootRadio.IsChecked = True

                    CustomPathCombo.Text = Settings.RootDn

                    ' Only the custom root applies LdapServer from the file. It then follows the
                    ' same depth precedence as the domain branch.
                    CustomLdapServerBox.Text = Settings.LdapServer

                    If Settings.ExcludeChildrenAfterLevel Then
                        CustomOnlyIncludeChildLevelRadio.IsChecked = True
                        CustomMaxSubLevelBox.Text = Settings.ChildLevelLimit
                    ElseIf Settings.DoNotIncludeChildObjects Then
                        CustomDoNotIncludeChildRadio.IsChecked = True
                    Else
                        CustomIncludeChildRadio.IsChecked = True
                    End If

            End Select

            ' The member, display name and owner options are applied for every root type.
            GetGroupMembersChk.IsChecked = Settings.GetDirectMembers
            GetNestedGroupMembersChk.IsChecked = Settings.GetNestedMembers
            GetPrimaryGroupMembersChk.IsChecked = Settings.GetPrimaryMembers
            GetDisplayNamesChk.IsChecked = Settings.GetDisplayNames
            GetOwnersChk.IsChecked = Settings.GetOwners

            'Find the matching filter and set that
            If Not Settings.Filter Is Nothing Then
                ' The filter is matched by UniqueID against the local filter files, and the local
                ' copy is the one assigned. If the file has no filter, the current report filter
                ' is left unchanged.
                Dim FilterFound As Boolean = False
                Dim FilePaths() As String

                ' A missing filter folder counts as no match and leads to the prompt below.
                If IO.Directory.Exists(Core.FilterPath) Then
                    FilePaths = IO.Directory.GetFiles(Core.FilterPath, "*.xml")

                    For Each s As String In FilePaths
                        ' A filter file that fails to load is logged and skipped, so one
                        ' unreadable file does not stop the search.
                        Try
                            Dim f As FilterDefinition = FilterDefinition.LoadFromFile(s)

                            If Not f Is Nothing Then

                                ' The first file with a matching UniqueID is used and the search
                                ' stops.
                                If f.UniqueID = Settings.Filter.UniqueID Then
                                    _CurrentReportSettings.Filter = f
                                    FilterFound = True
                                    Exit For
                                End If

                            End If
                        Catch ex As Exception
                            Log.WriteDebugEntry("Error loading filter from file " & s & " - " & ex.Message)
                        End Try
                    Next
                End If

                'didnt find any matching filters so ask if we should create
                If Not FilterFound Then

                    ' The prompt appears whenever no saved filter matched. Answering No leaves the
                    ' current report's filter as it was.
                    If MessageBox.Show("The filter specified in the selected report settings could not be found in " &
                                           "your list of existing filters so it cannot currently be used. Would you " &
                                           "like to add it to your list of filters now so that you can use it?",
                                           "Filter Not Found", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then

                        Try
                            ' The new file is named after the filter's UniqueID inside the filter
                            ' folder, so a later load of the same settings finds it. If SaveToFile
                            ' throws, the current filter is not replaced.
                            Settings.Filter.FilePath = IO.Path.Combine(Core.FilterPath, Settings.Filter.UniqueID.ToString & ".xml")
                            Settings.Filter.SaveToFile()
                            _CurrentReportSettings.Filter = Settings.Filter
                        Catch ex As Exception
                            MessageBox.Show("Error creating filter file: " & ex.Message,
                                                "Error Creating Filter", MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try

                    End If

                End If

            End If

            'Only if username is blank set the password null. If the loaded settings has
            'got a username but password is null then show the dialog to enter it, but if
            'we already loaded a saved password then dont prompt for a new one
            If String.IsNullOrEmpty(Settings.Username) Then

                'No user account specified in file so ensure none of the creds in current settings set
                _CurrentReportSettings.Username = Nothing
                _CurrentReportSettings.Password = Nothing

            ElseIf String.IsNullOrEmpty(_CurrentReportSettings.Username) OrElse
                    Not String.Equals(Settings.Username, _CurrentReportSettings.Username, StringComparison.OrdinalIgnoreCase) Then

                ' Credentials are requested only when the file names a different user than the
                ' current one, compared ignoring case. If the same user is named, the stored
                ' password is kept. For example, a current "DOM\admin" and a file value of
                ' "dom\ADMIN" cause no prompt.
                SpecifyCredentials(Settings.Username, "The settings file that has been loaded specified alternate " &
                                                      "credentials for the domain connection. For security reasons the " &
                                                      "password is not stored with the settings file, so you must enter " &
                                                      "it now or choose to use your current logon credentials instead")

            End If

            If ShowSuccessMessage Then
                MessageBox.Show("Settings loaded successfully", "Settings Loaded",
                                MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            'Select the report settings tab
            ReportRibbonTab.IsSelected = True

        Catch ex As Exception
            ' Any exception stops the remaining steps, and controls already filled from the file
            ' keep their new values.
            MessageBox.Show("Error loading settings from file " & FilePath & " : " &
                                ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#End Region

#Region "HELP BUTTONS"

    Private Sub AboutBtn_Click(sender As Object, e As RoutedEventArgs) Handles AboutBtn.Click

        Dim win As New AboutWindow
        win.ShowDialog()

    End Sub

    Private Sub FeedbackBtn_Click(sender As Object, e As RoutedEventArgs) Handles FeedbackBtn.Click

        Try
            ' The mailto subject carries the edition name and the running version. Starting it
            ' hands the message to the system's default mail handler.
            Process.Start("mailto:support@vendor.example?Subject=AD Permissions Reporter " & Core.EditionDisplayName &
                          " Feedback (Version: " & My.Application.Info.Version.ToString & ")")
        Catch ex As Exception
            MessageBox.Show("Unable to create email message, please manually send your feedback support@vendor.example",
                            "Error Creating Email", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try

    End Sub

    Private Sub ConfigProxyBtn_Click(sender As Object, e As RoutedEventArgs) Handles ConfigProxyBtn.Click

        UpdateManager.ShowProxySettingsDialog()

    End Sub

#End Region

#Region "LOAD TABLE VIEW"

    ''' <summary>
    ''' The table is built on a background thread. The load button stays disabled, with the progress
    ''' bar and cancel button shown, until LoadTableViewFinished restores them.
    ''' </summary>
    Private Sub LoadTableViewBtn_Click(sender As Object, e As RoutedEventArgs) Handles LoadTableViewBtn.Click

        ' With no tree results there is nothing to flatten, so no thread is started and the
        ' controls are left alone.
        If _TreeResults Is Nothing OrElse _TreeResults.Count = 0 Then
            MessageBox.Show("Please run a report that generates at least one result in the tree view first",
                            "No Results To Load", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        LoadTableViewBtn.IsEnabled = False
        TableLoadProgBar.Visibility = Windows.Visibility.Visible

        CancelTableLoadBtn.Visibility = Windows.Visibility.Visible
        CancelTableLoadBtn.IsEnabled = True

        Dim StartLoadThread As New System.Threading.Thread(AddressOf LoadTableView)
        StartLoadThread.IsBackground = True
        StartLoadThread.Name = "LOAD_TABLE_THREAD"

        ' The in-progress flag is set before Start, so it is already True when the worker begins.
        ' The worker clears it in its Finally.
        _LoadTableViewInProgress = True
        ' Reset here, not on the worker, so a Cancel made before the worker starts still counts
        _LoadTableViewCancelled = False

        StartLoadThread.Start()

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It walks each root of _TreeResults depth first into a new list,
    ''' and only LoadTableViewFinished hands that list to the table, so the bound view is never
    ''' changed from this thread.
    ''' </summary>
    Private Sub LoadTableView()

        Dim ErrorMessage As String = String.Empty
        Dim ResultsList As New ObservableCollection(Of ResultsTreeItem)

        Try

            If Not _TreeResults Is Nothing Then

                For Each Item In _TreeResults
                    RecursiveAddTableItem(Item, ResultsList)
                    ' Cancellation is checked here between roots and at each node inside
                    ' RecursiveAddTableItem. A cancel therefore stops the walk at the next node
                    ' visited.
                    If _LoadTableViewCancelled Then Exit For
                Next

            End If

        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            _LoadTableViewInProgress = False
            LoadTableViewFinished(ErrorMessage, ResultsList)
        End Try

    End Sub

    ''' <summary>
    ''' Collects permission and group member nodes. Other nodes are not added, but their children
    ''' are still searched. For example, an object node with two permission children and a child
    ''' object that holds one permission adds three items.
    ''' </summary>
    Private Sub RecursiveAddTableItem(CurrentItem As ResultsTreeItem, CurrentList As ObservableCollection(Of ResultsTreeItem))

        'For permissions nodes add this permission to the list. For group member nodes add as well
        'so that group members can also be displayed in table view (these wont display on tree view).
        'For other nodes do not add, but recursively check its children regardless

        If Not _LoadTableViewCancelled Then

            ' Each call tests the cancel flag, so once it is set every pending call returns
            ' without adding more.
            If CurrentItem Is Nothing Then Exit Sub

            If CurrentItem.NodeType = ResultsTreeItem.TreeItemType.PermissionsNode OrElse
                CurrentItem.NodeType = ResultsTreeItem.TreeItemType.GroupMemberNode Then

                CurrentList.Add(CurrentItem)
            End If

            If Not CurrentItem.Children Is Nothing Then
                For Each Item In CurrentItem.Children
                    RecursiveAddTableItem(Item, CurrentList)
                Next
            End If
        End If

    End Sub

    Private Sub LoadTableViewFinished(ErrorMessage As String, Results As ObservableCollection(Of ResultsTreeItem))

        ' When called from the worker, the method calls itself again on the UI thread, and the
        ' worker blocks until the view has been updated.
        If Me.Dispatcher.CheckAccess Then

            ' If the window is no longer loaded, the controls are left as they are and the results
            ' are dropped.
            If Me.IsLoaded Then

                CancelTableLoadBtn.Visibility = Windows.Visibility.Collapsed
                TableLoadProgBar.Visibility = Windows.Visibility.Collapsed
                LoadTableViewBtn.IsEnabled = True

                If Not String.IsNullOrEmpty(ErrorMessage) Then
                    MessageBox.Show("Unexpected error building table view: " & ErrorMessage, "Error Generating Table View",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End If

                ' A cancelled load discards the partial list and leaves the table empty. Otherwise
                ' the list is shown even when an error cut it short, after the error message.
                If _LoadTableViewCancelled Then
                    TableListView.ItemsSource = Nothing
                Else
                    TableListView.ItemsSource = Results
                End If

            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of String, ObservableCollection(Of ResultsTreeItem))(AddressOf LoadTableViewFinished), ErrorMessage, Results)
        End If

    End Sub

    Private Sub CancelTableLoadBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelTableLoadBtn.Click

        ' This only sets the flag. The worker sees it at its next node check, and the finish step
        ' then clears the table.
        _LoadTableViewCancelled = True

    End Sub

#End Region

    Private Sub CopyObjectPathMenuItem_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not TableListView.SelectedItem Is Nothing Then
                ' DirectCast throws if the selected row is not a ResultsTreeItem, and the catch
                ' below reports that as an error instead of letting it escape the handler.
                Dim CurrentItem As ResultsTreeItem = DirectCast(TableListView.SelectedItem, ResultsTreeItem)
                If CurrentItem.ADObjectData IsNot Nothing AndAlso
                    Not String.IsNullOrEmpty(CurrentItem.ADObjectData.DisplayPathReversed) Then

                    ' The table copies DisplayPathReversed, while the tree's copy item uses
                    ' DisplayPath. An empty value copies nothing and the clipboard keeps its
                    ' contents.
                    My.Computer.Clipboard.SetText(CurrentItem.ADObjectData.DisplayPathReversed)

                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying text to clipboard: " & ex.Message,
                            "Error Copying Text", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub CopyAccountNameMenuItem_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not TableListView.SelectedItem Is Nothing Then
                Dim CurrentItem As ResultsTreeItem = DirectCast(TableListView.SelectedItem, ResultsTreeItem)
                ' Both PermissionData and Principal are checked before the name is read, so a row
                ' without account data copies nothing.
                If Not CurrentItem.PermissionData Is Nothing AndAlso Not CurrentItem.PermissionData.Principal Is Nothing AndAlso
                    Not String.IsNullOrEmpty(CurrentItem.PermissionData.Principal.DomainAndUsername) Then

                    My.Computer.Clipboard.SetText(CurrentItem.PermissionData.Principal.DomainAndUsername)

                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying text to clipboard: " & ex.Message,
                            "Error Copying Text", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub CopyAccountSIDMenuItem_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not TableListView.SelectedItem Is Nothing Then
                Dim CurrentItem As ResultsTreeItem = DirectCast(TableListView.SelectedItem, ResultsTreeItem)
                ' Same guards as the account name copy, applied to the SID string.
                If Not CurrentItem.PermissionData Is Nothing AndAlso Not CurrentItem.PermissionData.Principal Is Nothing AndAlso
                    Not String.IsNullOrEmpty(CurrentItem.PermissionData.Principal.SidString) Then

                    My.Computer.Clipboard.SetText(CurrentItem.PermissionData.Principal.SidString)

                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error copying text to clipboard: " & ex.Message,
                            "Error Copying Text", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub SelectColumnsMenuItem_Click(sender As Object, e As RoutedEventArgs)

        Dim ColDlg As New SelectVisibleColumnsDialog
        ' Columns are updated and saved only when the dialog returns True. Cancelling leaves both
        ' the view and the stored list unchanged.
        If ColDlg.ShowDialog().GetValueOrDefault Then

            ' The view is updated before the save, so if saving fails the chosen columns still
            ' show for this session.
            UpdateVisibleColumns()

            'save preferences to the registry
            Try
                Dim VisibleCols As New List(Of String)

                ' The list holds only the visible columns, by Type name and in AllColumns order. A
                ' hidden column is recorded by its absence.
                For i = 0 To TableViewColumn.AllColumns.Count - 1
                    If TableViewColumn.AllColumns(i).Visible Then
                        'Add to list of visible columns
                        'When reloading table we use the Type enum to map the settings list to actual column definitions so cast the 
                        'enum down to a string
                        VisibleCols.Add(TableViewColumn.AllColumns(i).Type.ToString)
                    End If
                Next

                'Save the list of visible columns to the registry
                'Saving entire list as a single value so that if for any reason any entry gets corrupted (eg manually editing the reg key
                'and screws up) then only that entry will be dropped instead of all the entries after it
                SettingsEditor.SaveMultiValue("VisibleColumns", VisibleCols)

            Catch ex As Exception
                MessageBox.Show("Error saving visible columns preferences: " & ex.Message, "Error Saving Columns",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub

    Private Sub LoadReportBtn_Click(sender As Object, e As RoutedEventArgs) Handles LoadReportBtn.Click

        ' Nothing makes LoadFromAdpr ask for the file, the same as the application menu's open
        ' button.
        LoadFromAdpr(Nothing)

    End Sub
End Class
