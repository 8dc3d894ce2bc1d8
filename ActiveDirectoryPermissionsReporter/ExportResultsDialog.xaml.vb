Imports Prinovan.ActiveDirectory.Permissions.ResultsExporter
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports Prinovan.ActiveDirectory.Permissions

Public Class ExportResultsDialog

    ''' <summary>
    ''' These are read in Loaded, so they must be set before the dialog is shown.
    ''' </summary>
    Public Property ExportFormat As ExportFileFormat
    Public Property Results As ResultSet
    Public Property CommandLineConfigMode As Boolean
    Public Property SelectedSettings As ExportSettings

    ''' <summary>
    ''' These are new column objects, so ticking or unticking in the list changes only these
    ''' copies and not the Visible flags of TableViewColumn.AllColumns.
    ''' </summary>
    Private _Columns As New ObservableCollection(Of TableViewColumn)
    Private _Exporter As New ResultsExporter
    ''' <summary>
    ''' Chooses between HTML table and tree export, and whether the two node options are stored
    ''' for HTML.
    ''' </summary>
    Private _IsTableFormat As Boolean = True

    '' <summary>
    '' Handles the Closing event of the ExportResultsDialog control.
    '' </summary>
    '' <param name="sender">The source of the event.</param>
    '' <param name="e">The <see cref="CancelEventArgs"/> instance containing the event data.</param>
    Private Sub ExportResultsDialog_Closing(sender As System.Object, e As CancelEventArgs) Handles Me.Closing

        ' Make sure results exporter is cancelled.
        _Exporter.Cancelled = True
    End Sub

    '' <summary>
    '' Handles the Loaded event of the Window control.
    '' </summary>
    '' <param name="sender">The source of the event.</param>
    '' <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ColumnsListBox.ItemsSource = _Columns

        ' Each column starts ticked according to its default Visible flag.
        For Each Column In TableViewColumn.AllColumns

            _Columns.Add(New TableViewColumn With {
                         .Header = Column.Header,
                         .Type = Column.Type,
                         .IsChecked = Column.Visible
                    })

        Next

        ' Based on export format, hide options that don't apply.
        Select Case ExportFormat

            ' Options hidden here are the ones the OK handler does not read for this format.
            Case ResultsExporter.ExportFileFormat.CSV

                TitleImg.Source = New BitmapImage(New Uri("\..\Images\csv_48.png", UriKind.Relative))
                TitleLbl.Text = "Export Results To CSV File"
                IncludeMetaDataChk.Visibility = Windows.Visibility.Collapsed
                GroupLeafObjectsChk.Visibility = Windows.Visibility.Collapsed
                PermissionsInSeparateNodeChk.Visibility = Windows.Visibility.Collapsed
                GroupMembersOnSeparateSheetChk.Visibility = Windows.Visibility.Collapsed
                OnlyShowObjectPathOnceChk.Visibility = Windows.Visibility.Collapsed
                ColourPermissionsChk.Visibility = Windows.Visibility.Collapsed

            Case ResultsExporter.ExportFileFormat.Excel

                TitleImg.Source = New BitmapImage(New Uri("\..\Images\xls_48.png", UriKind.Relative))
                TitleLbl.Text = "Export Results To XLSX File"
                IncludeHeadersChk.Visibility = Windows.Visibility.Collapsed
                GroupLeafObjectsChk.Visibility = Windows.Visibility.Collapsed
                PermissionsInSeparateNodeChk.Visibility = Windows.Visibility.Collapsed

            Case ResultsExporter.ExportFileFormat.HTML

                TitleImg.Source = New BitmapImage(New Uri("\..\Images\html_file_48.png", UriKind.Relative))
                TitleLbl.Text = "Export Results To HTML File"
                IncludeHeadersChk.Visibility = Windows.Visibility.Collapsed
                GroupMembersOnSeparateSheetChk.Visibility = Windows.Visibility.Collapsed
                ' The tree layout is offered only for exports made here; the command line
                ' program writes the table. The two node options apply to the tree only.
                If Me.CommandLineConfigMode Then
                    GroupLeafObjectsChk.Visibility = Windows.Visibility.Collapsed
                    PermissionsInSeparateNodeChk.Visibility = Windows.Visibility.Collapsed
                Else
                    TreeLayoutChk.Visibility = Windows.Visibility.Visible
                End If

        End Select

        ' If dialog is being presented as config mode for command line results exports then
        ' most other options will be hidden.
        If Me.CommandLineConfigMode Then

            ' This follows the format switch so it replaces the format-specific title.
            TitleLbl.Text = "Configure Export Options"

            ' Set values based on export settings that have been passed.
            If Not SelectedSettings Is Nothing Then

                ' Every option is loaded here, including ones hidden for this format. The OK
                ' handler copies back only the options shown for the current format. Any other
                ' values in the returned settings come from the exporter's own settings, not
                ' from the ones passed in.
                CombinePermissionsChk.IsChecked = SelectedSettings.CombineSimilarPermissions
                ColourPermissionsChk.IsChecked = SelectedSettings.UseColours
                IncludeMetaDataChk.IsChecked = SelectedSettings.IncludeReportDetails
                OnlyShowObjectPathOnceChk.IsChecked = SelectedSettings.OnlyShowObjectPathOnce
                GroupMembersOnSeparateSheetChk.IsChecked = SelectedSettings.GroupsOnSeparateSheet
                GroupLeafObjectsChk.IsChecked = SelectedSettings.LeafObjectsInSeparateNode
                PermissionsInSeparateNodeChk.IsChecked = SelectedSettings.PermissionsInSeparateNode
                IncludeHeadersChk.IsChecked = SelectedSettings.IncludeHeaders

                Dim ColumnFound As Boolean

                ' Check column selections.
                For Each Column In _Columns

                    ' Set to True only when this column's type is in the passed selection. So
                    ' columns missing from that list end up unticked, whatever their default
                    ' visibility. An empty selection unticks them all.
                    ColumnFound = False

                    For Each SelectedColumn In SelectedSettings.SelectedColumns

                        If Column.Type = SelectedColumn Then

                            Column.IsChecked = True
                            ColumnFound = True
                            Exit For

                        End If

                    Next

                    If Not ColumnFound Then Column.IsChecked = False

                Next

            End If

        End If

    End Sub

    '' <summary>
    '' Handles the Click event of the CancelBtn control.
    '' </summary>
    '' <param name="sender">The source of the event.</param>
    '' <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click

        ' Closing the dialog also cancels any export that is still running.
        Me.DialogResult = False
    End Sub

    '' <summary>
    '' Handles the Click event of the OKBtn control.
    '' </summary>
    '' <param name="sender">The source of the event.</param>
    '' <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        Dim SelectedColumns As New List(Of ColumnType)
        Dim ColumnSelected As Boolean = False

        ' Get column selections.
        For Each Column In _Columns

            If Column.IsChecked Then

                ColumnSelected = True
                SelectedColumns.Add(Column.Type)
            End If

        Next

        ' OK with no columns ticked leaves the dialog open and changes no settings.
        If Not ColumnSelected Then

            MessageBox.Show("Please select at least one column to be exported",
                            "No Columns Selected",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)

            Exit Sub

        End If

        _Exporter.Settings.SelectedColumns = SelectedColumns
        _Exporter.ResultsData = Results

        ' The save dialog is created first so each format can set its own filter. In config
        ' mode it is never shown.
        Dim Dialog As New Microsoft.Win32.SaveFileDialog

        ' Handle export settings options based on result format.
        Select Case ExportFormat

            Case ResultsExporter.ExportFileFormat.CSV

                _Exporter.Settings.CombineSimilarPermissions = CombinePermissionsChk.IsChecked
                _Exporter.Settings.IncludeHeaders = IncludeHeadersChk.IsChecked
                Dialog.Filter = "CSV Files (*.csv)|*.csv"

            Case ResultsExporter.ExportFileFormat.Excel

                Dialog.Filter = "Excel Files (*.xlsx)|*.xlsx"
                _Exporter.Settings.CombineSimilarPermissions = CombinePermissionsChk.IsChecked
                _Exporter.Settings.UseColours = ColourPermissionsChk.IsChecked
                _Exporter.Settings.IncludeReportDetails = IncludeMetaDataChk.IsChecked
                _Exporter.Settings.OnlyShowObjectPathOnce = OnlyShowObjectPathOnceChk.IsChecked
                _Exporter.Settings.GroupsOnSeparateSheet = GroupMembersOnSeparateSheetChk.IsChecked

            Case ResultsExporter.ExportFileFormat.HTML

                Dialog.Filter = "HTML Files (*.html)|*.html"
                _IsTableFormat = Not TreeLayoutChk.IsChecked
                _Exporter.Settings.UseColours = ColourPermissionsChk.IsChecked
                _Exporter.Settings.CombineSimilarPermissions = CombinePermissionsChk.IsChecked
                _Exporter.Settings.IncludeReportDetails = IncludeMetaDataChk.IsChecked
                _Exporter.Settings.OnlyShowObjectPathOnce = OnlyShowObjectPathOnceChk.IsChecked

                ' Dependent on report layout
                If Not _IsTableFormat Then

                    ' The two node options are stored only for the tree layout.
                    _Exporter.Settings.LeafObjectsInSeparateNode = GroupLeafObjectsChk.IsChecked
                    _Exporter.Settings.PermissionsInSeparateNode = PermissionsInSeparateNodeChk.IsChecked

                End If

        End Select

        ' If dialog is being used for config mode then just return the selected settings to 
        ' calling code.
        If Me.CommandLineConfigMode Then

            ' The exporter's own settings object is handed back, and setting DialogResult
            ' closes the dialog.
            Me.SelectedSettings = _Exporter.Settings
            Me.DialogResult = True
            Exit Sub

        End If

        ' Display save dialog to select file for export.
        If Dialog.ShowDialog = True Then

            ' Run the export code on a background thread.
            Dim ExportThread As New Thread(AddressOf DoExport)
            ' A background thread does not keep the process alive if the application exits
            ' before the export ends.
            ExportThread.IsBackground = True
            ExportThread.Name = "EXPORT_THREAD"

            ' The option panel and OK are disabled so a second export cannot start on the same
            ' exporter while this thread runs. Cancel stays enabled, and closing the window
            ' sets the exporter's Cancelled flag.
            OKBtn.IsEnabled = False
            MainPanel.IsEnabled = False
            ProgressPanel.Visibility = Windows.Visibility.Visible

            ' File path selected in save dialog is passed to the thread as a parameterised start.
            ExportThread.Start(Dialog.FileName)

        End If

    End Sub

    '' <summary>
    '' Does an export of values to file of the selected format.
    '' </summary>
    '' <param name="FilePath">The path to the file where the data is to be saved.</param>
    Private Sub DoExport(FilePath As Object)

        ' An empty message means the export succeeded, because ExportFinished tests it with
        ' IsNullOrEmpty.
        Dim ErrorMessage As String = String.Empty

        ' Finally makes sure ExportFinished runs after both success and failure. It moves to
        ' the UI thread and does nothing if the window has already closed.
        Try

            ' Run the exporter.
            If Me.ExportFormat = ResultsExporter.ExportFileFormat.CSV Then

                ' A parameterised thread start passes the path as Object, so it is converted
                ' back to a String here.
                _Exporter.ExportToCsv(CStr(FilePath))

            ElseIf Me.ExportFormat = ResultsExporter.ExportFileFormat.Excel Then

                _Exporter.ExportToXlsx(CStr(FilePath))

            ElseIf Me.ExportFormat = ResultsExporter.ExportFileFormat.HTML Then

                If _IsTableFormat Then

                    _Exporter.ExportToHtmlTable(CStr(FilePath))
                Else

                    _Exporter.ExportToHtmlTree(CStr(FilePath))
                End If

            End If

        Catch ex As Exception

            ' Pass any exception along to the main thread.
            ErrorMessage = ex.Message

        Finally

            ' Pass result back to main thread.
            ExportFinished(ErrorMessage)

        End Try

    End Sub

    '' <summary>
    '' Handles the result of the export operation.
    '' </summary>
    '' <param name="ErrorMessage">A string containing the error message if any error occurred during the export.</param>
    Private Sub ExportFinished(ErrorMessage As String)

        ' Run on UI thread.
        If Me.Dispatcher.CheckAccess Then

            ' Make sure window is still loaded.
            If Me.IsLoaded Then

                ' Hide the progress panel.
                ProgressPanel.Visibility = Windows.Visibility.Collapsed

                If String.IsNullOrEmpty(ErrorMessage) Then

                    ' Export complete.
                    MessageBox.Show("Results exported successfully",
                                    "Export Complete",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)

                    ' Setting DialogResult closes the dialog and returns True to the caller.
                    Me.DialogResult = True

                Else

                    ' Exception occurred.
                    MessageBox.Show("Error encountered during results export: " & ErrorMessage,
                                    "Error Exporting Results",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)

                    ' Re-enabled after a failure so the user can try again, for example with
                    ' another path. The same exporter and its settings are reused.
                    OKBtn.IsEnabled = True
                    MainPanel.IsEnabled = True

                End If

            End If

        Else

            ' Not on the UI thread, so dispatch once again.
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf ExportFinished), ErrorMessage)

        End If

    End Sub

End Class
