' Runs one directory-permissions report at a time from the main window and sets the window up when
' it loads. StartReport checks state, gathers settings, clears the result collections and
' counters, remembers the domain and path, creates a new _ResultsSet, and then starts RunReport on
' its own thread. RunReport applies the Core options to the shared _Reporter and runs it.
' ReportFinished is then always called; it moves back to the UI thread, copies tree results into
' _ResultsSet and turns the controls back on. The Loaded handler binds collections, wires reporter
' events, reads switches and stored settings, restores table columns and chooses a starting
' domain; header clicks sort the table through its default collection view.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Permissions

Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow

#Region " Generate Report Code "

    ''' <summary>
    ''' Starts a report from the current settings, touching nothing if validation fails.
    ''' </summary>
    Private Sub StartReport()
        Try
            ' Refuses to run while a table view is still being built, because the steps below
            ' clear _TreeResults and TableListView.ItemsSource.
            If _LoadTableViewInProgress Then
                MessageBox.Show("Table view is still being generated from currently displayed results. Please cancel table view load or wait for it to complete before running another report",
                                "Table View Generation In Progress", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            ' A Nothing result from GetCurrentSettings ends the method before any UI state or
            ' collection has changed.
            Dim reportSettings = GetCurrentSettings()
            If reportSettings Is Nothing Then Exit Sub

            ' The thread is created here but started only as the last step, after _ResultsSet
            ' exists. IsBackground stays False, so a running report keeps the process alive until
            ' MainWindow_Closing cancels _Reporter.
            Dim reportThread As New System.Threading.Thread(AddressOf RunReport)
            reportThread.Name = "RUN_REPORT_THREAD"
            StatusLbl.Text = "Running report..."
            ResultsLbl.Text = "Running Report"
            ViewSettingsForCurrentResultsLnk.IsEnabled = True
            UIStartingReport()
            ' Results from the previous run are dropped here; the new run fills _TreeResults again
            ' through the reporter events wired in the Loaded handler.
            _TreeResults.Clear()
            TableListView.ItemsSource = Nothing
            _ErrorList.Clear()
            _ErrorCount = 0
            _WarningCount = 0
            ErrorCountLbl.Text = "0"
            WarningCountLbl.Text = "0"
            ErrorTabCountLbl.Visibility = Windows.Visibility.Collapsed
            TreeDetailsTabControl.IsEnabled = True

            ' The worker thread gets reportSettings itself, while Copy results are stored here and
            ' in _ResultsSet.Settings for export and the settings summary.
            _CurrentResultsReportSettings = reportSettings.Copy 'Save the settings in case they want to export them later
            Try
                ' Paths are remembered only for a Domain root with a specific object chosen. A
                ' True return from AddPathToRememberedList triggers both the save and the addition
                ' to the combo's bound list, so the combo shows the new path without a reload.
                If (reportSettings.RootType = ReportSettings.ReportRootType.Domain) AndAlso SpecificObjectRadio.IsChecked Then
                    'If the specified root path is not in the list of remembered paths then save it now
                    If Core.AddPathToRememberedList(reportSettings.Domain, SpecificObjectPathCombo.Text) Then
                        Core.SaveRememberedPaths()
                        _RememberedObjectPathsList.Add(SpecificObjectPathCombo.Text)
                    End If
                End If
            Catch ex As System.Exception
                ' Failures in these bookkeeping steps are only logged and never stop the report.
                Log.WriteDebugEntry("Error saving selected object path: " & ex.Message)
            End Try

            'Save last domain
            Try
                SettingsEditor.SaveSingleValue("LastDomain", reportSettings.Domain)
            Catch ex As System.Exception
                Log.WriteDebugEntry("Error saving last used domain name: " & ex.Message)
            End Try

            'Add the domain to the list of remembered domains if it's not already in there
            Try
                ' Compared case-insensitively, so "Corp.Local" and "corp.local" count as one
                ' entry. _DomainList feeds the combo, while Core.RememberedDomains is the list
                ' that gets saved.
                If Not _DomainList.Contains(DomainCombo.Text, StringComparer.OrdinalIgnoreCase) Then
                    _DomainList.Add(DomainCombo.Text)
                End If
                If Not Core.RememberedDomains.Contains(DomainCombo.Text, StringComparer.OrdinalIgnoreCase) Then
                    Core.RememberedDomains.Add(DomainCombo.Text)
                    Core.SaveRememberedDomains()
                End If
            Catch ex As Exception
                Log.WriteDebugEntry("Error adding domain to remembered domains list: " & ex.Message)
            End Try

            'Set up ResultsSet to save the results of this report for later processing
            _ResultsSet = New ResultSet
            ' A fresh ResultSet is made for each run; ReportFinished fills its Results once the
            ' worker ends.
            _ResultsSet.Settings = reportSettings.Copy
            _ResultsSet.RunAt = Now()
            _ResultsSet.RunBy = Environment.UserName

            'Run the report
            reportThread.Start(reportSettings)
        Catch ex As Exception
            MessageBox.Show("Error collecting settings and starting report: " & ex.Message, "Error Starting Report",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the report thread. The parameter is Object to match the thread start signature; a
    ''' non-ReportSettings value makes DirectCast throw, which is caught below as a fatal error.
    ''' Core options are copied to _Reporter on every run, so changes made between runs take effect.
    ''' </summary>
    Private Sub RunReport(Settings As Object)
        Dim fatalErrorEncountered As String = String.Empty
        Try
            _Reporter.ThrottleCpu = Core.ThrottleCpu
            _Reporter.CacheGroupMembership = Core.CacheGroupMembers
            _Reporter.CachePrincipalDetails = Core.CacheAccountDetails
            _Reporter.RunReport(DirectCast(Settings, ReportSettings))
        Catch ex As Exception
            ' Only the message is kept; an empty string tells ReportFinished that the run ended
            ' without a fatal error.
            fatalErrorEncountered = ex.Message
        Finally
            ' Done in Finally so the controls are re-enabled even when the report throws;
            ' otherwise the ribbon and Start button would stay disabled.
            ReportFinished(fatalErrorEncountered)
        End Try
    End Sub

    ''' <summary>
    ''' Entered from the worker thread and re-entered on the UI thread through Dispatcher.Invoke.
    ''' Invoke is synchronous, so the worker thread waits until this UI work is done.
    ''' </summary>
    Private Sub ReportFinished(FatalError As String)
        If Dispatcher.CheckAccess = False Then
            Dispatcher.Invoke(New Action(Of String)(AddressOf ReportFinished), New Object() {FatalError})
        Else
            'Add the results to the ResultSet
            If IsLoaded Then
                ' When IsLoaded is False, no results are collected and the controls are left as
                ' they are.
                If _TreeResults IsNot Nothing Then
                    For Each result In _TreeResults
                        ' Only roots that carry ADObjectData are stored. For example, three tree
                        ' roots where one has Nothing add two results.
                        If result.ADObjectData IsNot Nothing Then _ResultsSet.Results.Add(result.ADObjectData)
                    Next
                End If

                UIFinishedReport()
                ' The fatal error message is shown after the UI has been restored, so the window
                ' is usable once it is dismissed.
                If Not String.IsNullOrEmpty(FatalError) Then MessageBox.Show("Fatal error encountered during report: " & FatalError, "Fatal Error Encountered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Locks everything that could change settings or load data while a report runs.
    ''' </summary>
    Private Sub UIStartingReport()
        'Disable anything which changes settings, loads report and so forth
        For Each group In ReportRibbonTab.RibbonGroups
            group.IsEnabled = False
        Next
        For Each group In ImportExportRibbonTab.RibbonGroups
            group.IsEnabled = False
        Next
        MainProgBar.Visibility = Windows.Visibility.Visible
        CancelBtn.Visibility = Windows.Visibility.Visible
        CancelBtn.IsEnabled = True
        ' Set after the loops, so if this group sits in either tab it is turned back on, keeping
        ' the report's cancel control reachable.
        RunReportRibbonGroup.IsEnabled = True
        SelectPathPanel.IsEnabled = False
        SelectCustomPathPanel.IsEnabled = False
        CancelReportBtn.IsEnabled = True
        CancelReportBtn.Visibility = Windows.Visibility.Visible
        StartReportBtn.IsEnabled = False
        LoadTableViewBtn.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Undoes UIStartingReport: it enables the ribbon groups and path panels, hides progress and
    ''' cancel controls, and resets the status texts.
    ''' </summary>
    Private Sub UIFinishedReport()
        For Each group In ReportRibbonTab.RibbonGroups
            group.IsEnabled = True
        Next
        For Each group In ImportExportRibbonTab.RibbonGroups
            group.IsEnabled = True
        Next
        MainProgBar.Visibility = Windows.Visibility.Collapsed
        CancelBtn.Visibility = Windows.Visibility.Collapsed
        SelectPathPanel.IsEnabled = True
        SelectCustomPathPanel.IsEnabled = True
        CancelReportBtn.Visibility = Windows.Visibility.Collapsed
        StartReportBtn.IsEnabled = True
        StatusLbl.Text = "Ready"
        MainProgBar.Visibility = Windows.Visibility.Collapsed
        ResultsLbl.Text = "Results: "
        LoadTableViewBtn.IsEnabled = True
    End Sub

    Private Sub StartReportBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles StartReportBtn.Click
        StartReport()
    End Sub

#End Region

#Region " General UI Updates "

    ''' <summary>
    ''' Remembered paths are reloaded only when focus leaves the combo, not on every keystroke.
    ''' Blank text brings back the placeholder prompt.
    ''' </summary>
    Private Sub DomainCombo_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If IsLoaded Then
            If String.IsNullOrWhiteSpace(DomainCombo.Text) Then
                DomainCombo.NullText = "Enter domain name"
            Else
                NewDomainSelected()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the placeholder while the user types into an empty combo.
    ''' </summary>
    Private Sub DomainCombo_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If IsLoaded AndAlso String.IsNullOrWhiteSpace(DomainCombo.Text) Then
            DomainCombo.NullText = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Swaps the path suggestions for the domain now in DomainCombo. The typed path text is saved
    ''' first and put back afterward, because clearing the bound list can change the editable
    ''' combo's text.
    ''' </summary>
    Private Sub NewDomainSelected()
        Try
            Dim specificObjectText = SpecificObjectPathCombo.Text

            'Clear the remembered paths and reload those for this domain in sorted order
            _RememberedObjectPathsList.Clear()
            ' The lookup key is the lower-cased domain text.
            If Core.RememberedPathsByDomain.ContainsKey(DomainCombo.Text.ToLower) Then
                Dim domainPaths = Core.RememberedPathsByDomain(DomainCombo.Text.ToLower)
                If domainPaths IsNot Nothing Then
                    ' Sorts the list held in Core.RememberedPathsByDomain in place, so it stays
                    ' sorted there too.
                    domainPaths.Sort()
                    For Each path In domainPaths
                        _RememberedObjectPathsList.Add(path)
                    Next
                End If
            End If

            SpecificObjectPathCombo.Text = specificObjectText
        Catch ex As Exception
            Log.WriteDebugEntry("Error loading domain specific remembered object paths: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Skipped until the window has loaded; the other two root handlers switch visibility without
    ''' this guard.
    ''' </summary>
    Private Sub DomainObjectsRadio_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles DomainObjectsRadio.Checked
        If IsLoaded Then
            SeparatorBorder.Visibility = Windows.Visibility.Visible
            SelectPathPanel.Visibility = Windows.Visibility.Visible
            SelectCustomPathPanel.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' A Group Policy report needs no root path, so both path panels and their separator are
    ''' hidden.
    ''' </summary>
    Private Sub GroupPolicyRadio_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles GroupPolicyRadio.Checked
        SelectPathPanel.Visibility = Windows.Visibility.Collapsed
        SelectCustomPathPanel.Visibility = Windows.Visibility.Collapsed
        SeparatorBorder.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Shows only the custom root path entry.
    ''' </summary>
    Private Sub CustomRootRadio_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CustomRootRadio.Checked
        SelectCustomPathPanel.Visibility = Windows.Visibility.Visible
        SeparatorBorder.Visibility = Windows.Visibility.Visible
        SelectPathPanel.Visibility = Windows.Visibility.Collapsed
    End Sub

#End Region

#Region " View Settings Of Current Results "

    ''' <summary>
    ''' _ResultsSet stays Nothing until a report runs or one is loaded. Show opens a modeless
    ''' window, so several summaries can be open at once.
    ''' </summary>
    Private Sub ViewSettingsForCurrentResultsLnk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If _ResultsSet Is Nothing Then
            MessageBox.Show("No report has been run yet. Please run a report or load a report file (.ADPR file) first", "No Report Loaded", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim settingsWindow As New ReportSettingsSummaryWindow
        settingsWindow.Report = _ResultsSet
        settingsWindow.Show()
    End Sub

#End Region

    ''' <summary>
    ''' Points logging at Core.LogPath and marks the title. Every call adds another suffix, which is
    ''' why the Loaded handler checks Log.DebugEnabled before a second call.
    ''' </summary>
    Private Sub EnableDebugLogging()
        Try
            Log.LogPath = Core.LogPath
            Log.DebugEnabled = True
            Me.Title = Me.Title & "  DEBUG LOGGING ENABLED"
        Catch ex As Exception
            MessageBox.Show("Error enabling debug logging: " & ex.Message, "Error Enabling Logging", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts the table by the clicked column. A new header starts ascending and the same header
    ''' toggles. For example, clicking Path sorts ascending, clicking it again sorts descending, and
    ''' clicking Owner sorts ascending and removes Path's arrow. Padding headers are the empty
    ''' filler past the last column and are ignored.
    ''' </summary>
    Private Sub GridViewColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim headerClicked = TryCast(e.OriginalSource, GridViewColumnHeader)

        If headerClicked IsNot Nothing AndAlso headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
            ' The header text is mapped to a binding property path; an unknown header gives an
            ' empty path and no sort.
            Dim column As String = TryCast(headerClicked.Column.Header, String)

            'Get the property path from the header text
            column = TableViewColumn.GetPropertyPathFromHeader(column)
            If String.IsNullOrEmpty(column) Then Exit Sub
            ' A cleared table (no items source) has no view to sort.
            If TableListView.ItemsSource Is Nothing Then Exit Sub

            Dim dir As ListSortDirection
            ' Compares header objects by reference, so only a second click on the same header
            ' toggles the direction.
            If headerClicked IsNot _LastColumnClicked Then
                dir = ListSortDirection.Ascending
            Else
                If _LastDirection = ListSortDirection.Ascending Then
                    dir = ListSortDirection.Descending
                Else
                    dir = ListSortDirection.Ascending
                End If
            End If

            SortResultsTable(column, dir)

            ' Show the sort direction arrow on the clicked header
            If dir = ListSortDirection.Ascending Then
                ' Shows an up arrow for ascending and a down arrow for descending, using the
                ' templates in the window resources.
                headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If

            ' Remove arrow from previously sorted header
            If _LastColumnClicked IsNot Nothing AndAlso _LastColumnClicked IsNot headerClicked Then
                _LastColumnClicked.Column.HeaderTemplate = Nothing
            End If

            ' Remembered so the next click can toggle direction and clear this arrow.
            _LastColumnClicked = headerClicked
            _LastDirection = dir
        End If
    End Sub

    ''' <summary>
    ''' Sorts through the default collection view, which the ListView also uses, so the new order
    ''' shows at once. Clearing first keeps a single sort key, and Refresh applies it.
    ''' </summary>
    Private Sub SortResultsTable(ByVal sortBy As String, ByVal direction As ListSortDirection)
        Dim dataView As ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(TableListView.ItemsSource)

        dataView.SortDescriptions.Clear()
        Dim sortDescription As New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sortDescription)
        dataView.Refresh()
    End Sub

#Region " Form Startup and Closing "

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancels any running report so the foreground report thread can end and the process can
        ' exit.
        _Reporter.Cancel()
    End Sub

    ''' <summary>
    ''' Thread names here and on worker threads tell the threads apart while debugging. Settings
    ''' must load before Core.DebugEnabled, the columns, the update option and the domain defaults
    ''' are read. An error in one guarded step is reported or logged, and later steps still run.
    ''' </summary>
    Private Sub XamRibbonWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            System.Threading.Thread.CurrentThread.Name = "USER_INTERFACE_THREAD"

            'Check whether they have standard edition installed
            Try
                ' On an error the message is only logged and Core.Activated is left unchanged.
                If Prinovan.ActiveDirectory.Permissions.Standard.Keys.IsValidProductKeyInstalled() Then Core.Activated = True
            Catch ex As Exception
                'Log only - the window is not shown yet so message boxes would show up behind it
                Log.WriteDebugEntry("Error validating product key installation: " & ex.Message)
            End Try

            'Set titlebar based on activation status
            If Core.Activated Then
                UpgradeRibbonTab.Visibility = Windows.Visibility.Collapsed
                Core.EditionDisplayName = "Standard Edition"
            Else
                'Mark this in the title so they know what they're missing...
                Me.Title = "AD Permissions Reporter (FREE EDITION) - reporter-vendor.example"
            End If

            'Bind combo sources
            SpecificObjectPathCombo.ItemsSource = _RememberedObjectPathsList
            ' The collections are bound before the reporter handlers are added, so the handlers
            ' fill collections the controls already show.
            ResultsTreeView.ItemsSource = _TreeResults
            ErrorLogListView.ItemsSource = _ErrorList
            DomainCombo.ItemsSource = _DomainList

            'Assign event handlers for the permissions reporter thread
            AddHandler _Reporter.RootResultFound, AddressOf Reporter_ResultFound
            AddHandler _Reporter.ErrorEncountered, AddressOf Reporter_ErrorEncountered
            AddHandler _Reporter.ProgressReported, AddressOf Reporter_ProgressUpdate

            ' Kept outside the Try so the /loadreport scan at the end can reuse the arguments.
            Dim arguments As String() = Nothing
            Try
                arguments = Environment.GetCommandLineArgs
                If arguments IsNot Nothing AndAlso arguments.Contains("/debug", StringComparer.OrdinalIgnoreCase) Then
                    EnableDebugLogging()
                End If
            Catch ex As Exception
                MessageBox.Show("Error getting command line arguments: " & ex.Message, "Command Line Argument Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

            'Read the settings
            Try
                ' Set before Core.LoadSettings and before every later SettingsEditor read in this
                ' method.
                SettingsEditor.SettingsPath = "Software\Prinovan\ADPermissionsReporter"
                Core.LoadSettings()
            Catch ex As Exception
                MessageBox.Show("Error loading settings: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

            ' The guard stops a second call when /debug already enabled logging, so the title
            ' suffix is added only once.
            If Not Log.DebugEnabled AndAlso Core.DebugEnabled Then EnableDebugLogging()

            'Load table view columns
            Try
                ' Runs first so each column has its view column before visibility is set. With no
                ' stored list, every column is shown. Otherwise each stored name goes to its
                ' index: ["ObjectPath","Permissions"] puts ObjectPath at 0 and Permissions at 1,
                ' while ["Bad","Permissions"] skips the unknown name and still moves Permissions
                ' to 1.
                LoadColumns()
                'Read the list of visible columns and make them visible in correct order
                Dim visibleColumns = SettingsEditor.ReadMultiValue("VisibleColumns")
                If visibleColumns Is Nothing OrElse visibleColumns.Count = 0 Then
                    For Each column In TableViewColumn.AllColumns
                        column.Visible = True
                    Next
                Else
                    'This will automatically make them visible in the right position
                    For i = 0 To visibleColumns.Count - 1
                        Dim column = TableViewColumn.GetColumnFromTypeText(visibleColumns(i))
                        If column IsNot Nothing Then
                            column.Visible = True
                            TableViewColumn.MoveColumn(column.Type, i)
                        End If
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show("Error setting up table view columns: " & ex.Message, "Error Adding Columns", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

            'Set up columns
            UpdateVisibleColumns()
            ' The flag lets the checkbox change handler tell this programmatic set apart from a
            ' user click.
            _ProgramChangingUpdateChk = True
            CheckForUpdatesOnLaunchChk.IsChecked = Core.CheckForUpdatesOnLaunch
            _ProgramChangingUpdateChk = False

            'Run update checker if configured
            If Core.CheckForUpdatesOnLaunch Then CheckForUpdatesAsync(True)
            'Open the default report settings file if one is configured
            Dim loadedSettings As Boolean = False
            ' A default report settings file takes precedence; when one is loaded, the last domain
            ' and username are not restored.
            If Not String.IsNullOrEmpty(Core.DefaultReportSettingsFile) Then
                LoadReportSettings(Core.DefaultReportSettingsFile, False)
                loadedSettings = True
            End If

            If Not loadedSettings Then
                'Setup the last used domain
                Try
                    Dim lastDomain = SettingsEditor.ReadStringValue("LastDomain")
                    If Not String.IsNullOrEmpty(lastDomain) Then
                        DomainCombo.Text = lastDomain
                        NewDomainSelected()
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error loading last used domain name: " & ex.Message, "Error Getting Last Domain Name", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

                Try
                    Dim lastUsername = SettingsEditor.ReadStringValue("LastUsername")
                    ' Only the username is stored, so the password is requested again.
                    If Not String.IsNullOrEmpty(lastUsername) Then SpecifyCredentials(lastUsername, "Last time you used AD Permissions Reporter you specified alternate credentials for this domain. For security reasons the password is not saved so you must enter it again now, or choose to use your current logon credentials instead")
                Catch ex As Exception
                    MessageBox.Show("Error loading last used username: " & ex.Message, "Error Loading Username", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            'Even if we load the domain from the defaults file show a list of domains in case they want to change it
            If Core.RememberedDomains.Count = 0 Then
                ' Runs only when no domains are remembered. IsBackground lets the process exit
                ' without waiting for this thread.
                Dim loadDomainListThread As New System.Threading.Thread(AddressOf LoadDomains)
                loadDomainListThread.IsBackground = True
                loadDomainListThread.Name = "LOAD_DOMAINS_THREAD"
                loadDomainListThread.Start()
            Else
                'Populate the domain list from the remembered domains
                For Each domain In Core.RememberedDomains
                    _DomainList.Add(domain)
                Next
            End If

            Try
                OuImage.Source = Icons.OrgImage
            Catch ex As System.Exception
                Log.WriteDebugEntry("Error loading OU icon: " & ex.Message)
            End Try

            'Handle any command line arguments
            Try
                ' /loadreport is honored only in the activated edition and only for its first
                ' occurrence. The next argument is taken as the file, so a /loadreport that ends
                ' the command line is ignored.
                If arguments IsNot Nothing AndAlso Core.Activated Then
                    For i = 0 To arguments.Length - 1
                        If String.Equals(arguments(i), "/loadreport", StringComparison.OrdinalIgnoreCase) AndAlso arguments.Length > i + 1 Then
                            LoadFromAdpr(arguments(i + 1))
                            Exit For 'Only process the first one
                        End If
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show("Error parsing command line arguments: " & ex.Message, "Command Line Argument Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Catch ex As Exception
            MessageBox.Show("Unexpected error loading main window: " & ex.Message, "Error Loading Window", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Links each column type to its view column defined in the window resources. The Try wraps the
    ''' whole loop, so if any lookup throws, the loop ends and the remaining columns keep their
    ''' previous Column value. Types not listed in the Select are left unchanged.
    ''' </summary>
    Private Sub LoadColumns()
        Try
            'Do this first to make sure we have column objects to work with next
            For Each column In TableViewColumn.AllColumns
                Select Case column.Type
                    Case ResultsExporter.ColumnType.AllowDeny
                        column.Column = FindResource("AllowDenyCol")
                    Case ResultsExporter.ColumnType.ApplyTo
                        column.Column = FindResource("ApplyToCol")
                    Case ResultsExporter.ColumnType.ApplyToDirectChildrenOnly
                        column.Column = FindResource("ApplyToDirectChildrenOnlyCol")
                    Case ResultsExporter.ColumnType.FromGroup
                        column.Column = FindResource("FromGroupCol")
                    Case ResultsExporter.ColumnType.Inherited
                        column.Column = FindResource("InheritedCol")
                    Case ResultsExporter.ColumnType.ObjectOwner
                        column.Column = FindResource("ObjectOwnerCol")
                    Case ResultsExporter.ColumnType.ObjectPath
                        column.Column = FindResource("ObjectPathCol")
                    Case ResultsExporter.ColumnType.ObjectType
                        column.Column = FindResource("ObjectTypeCol")
                    Case ResultsExporter.ColumnType.Permissions
                        column.Column = FindResource("PermissionsCol")
                    Case ResultsExporter.ColumnType.PrincipalDisplayName
                        column.Column = FindResource("PrincipalDisplayNameCol")
                    Case ResultsExporter.ColumnType.PrincipalName
                        column.Column = FindResource("PrincipalNameCol")
                    Case ResultsExporter.ColumnType.PrincipalSid
                        column.Column = FindResource("PrincipalSidCol")
                    Case ResultsExporter.ColumnType.PrincipalType
                        column.Column = FindResource("PrincipalTypeCol")
                End Select
            Next
        Catch ex As Exception
            'Swallow and continue
        End Try
    End Sub

#End Region

End Class
