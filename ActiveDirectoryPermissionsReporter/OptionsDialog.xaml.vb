' A modal WPF options dialog that edits settings held on the shared Core object. Loading copies
' Core's values into the checkboxes and path box. OK writes them back, persists them with
' Core.SaveSettings, and only then sets DialogResult True to close the window. Cancel sets
' DialogResult False without touching Core, so unsaved edits are dropped. The other buttons act at
' once: browse checks a report settings file before accepting its path, the clear buttons empty
' and save the remembered lists, and view log opens the log's folder.
Imports System.Windows
Imports System.Windows.Controls
Imports Prinovan.ActiveDirectory.Permissions
Imports Microsoft.Win32

Public Class OptionsDialog
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' If one read throws, the remaining assignments are skipped, but the dialog still
            ' opens after the error message.
            Me.LeafSubNodeChk.IsChecked = Core.LeafObjectsInSeparateTreeNode
            Me.PermissionsSubNodeChk.IsChecked = Core.PermissionsInSeparateTreeNode
            Me.DebugLogChk.IsChecked = Core.DebugEnabled
            Me.ThrottleCpuChk.IsChecked = Core.ThrottleCpu
            Me.ReportSettingsPathBox.Text = Core.DefaultReportSettingsFile
        Catch ex As Exception
            MessageBox.Show("Error loading settings: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        Try
            ' If any step here throws, DialogResult is never set, so the window stays open with
            ' the user's choices intact. Core may still hold the values assigned before the
            ' failure.
            Core.LeafObjectsInSeparateTreeNode = Me.LeafSubNodeChk.IsChecked
            Core.PermissionsInSeparateTreeNode = Me.PermissionsSubNodeChk.IsChecked
            Core.ThrottleCpu = Me.ThrottleCpuChk.IsChecked
            Core.DebugEnabled = Me.DebugLogChk.IsChecked
            Core.DefaultReportSettingsFile = Me.ReportSettingsPathBox.Text
            ' Saving runs before DialogResult is set, so a failed save keeps the dialog open
            ' instead of closing as if it succeeded.
            Core.SaveSettings()
            Me.DialogResult = True
        Catch ex As Exception
            MessageBox.Show("Error saving settings: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ReportSettingsBrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles ReportSettingsBrowseBtn.Click
        Dim browse As New OpenFileDialog()
        browse.Filter = "XML Files (*.xml)|*.xml"
        ' ShowDialog returns a nullable Boolean, and a cancelled dialog leaves the path box
        ' unchanged.
        If browse.ShowDialog() Then
            Try
                ' The file is parsed only to check it; the loaded settings are discarded and only
                ' the path is kept. A Nothing result or an exception both leave the box unchanged.
                Dim settings As ReportSettings = ReportSettings.LoadFromFile(browse.FileName)
                If settings IsNot Nothing Then
                    Me.ReportSettingsPathBox.Text = browse.FileName
                Else
                    MessageBox.Show("Failed to load report settings from specified file. Ensure that this XML file is a valid AD Permissions Reporter report settings file", "Could Not Load File", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Catch ex As Exception
                MessageBox.Show("Failed to load report settings from specified file due to the following error " & ex.Message.Trim() & vbNewLine & vbNewLine & "Ensure that this XML file is a valid AD Permissions Reporter report settings file", "Could Not Load File", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub ClearUsernamesBtn_Click(sender As Object, e As RoutedEventArgs) Handles ClearUsernamesBtn.Click
        Try
            ' The clearing is saved at once, apart from OK and Cancel, so cancelling the dialog
            ' does not bring the usernames back.
            Core.RememberedUsernames.Clear()
            Core.SaveRememberedUsernames()
            MessageBox.Show("Remembered usernames successfully cleared", "Forgotten", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error clearing usernames: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ClearPathsBtn_Click(sender As Object, e As RoutedEventArgs) Handles ClearPathsBtn.Click
        Try
            Core.RememberedPathsByDomain.Clear()
            Core.SaveRememberedPaths()
            MessageBox.Show("Remembered object paths successfully cleared", "Forgotten", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error clearing object paths: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ViewLogBtn_Click(sender As Object, e As RoutedEventArgs) Handles ViewLogBtn.Click
        Try
            If Not System.IO.File.Exists(Core.LogPath) Then
                MessageBox.Show("No debug log has been generated yet. To generate a debug log, either launch the program with the /debug command line argument or select the ""Enable diagnostic logging"" option from the Options window", "No Log Found", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            ' The folder path is quoted so that a path with spaces reaches explorer as one
            ' argument. The log's containing directory is opened, not the log file itself.
            Process.Start("explorer.exe", """" & System.IO.Path.GetDirectoryName(Core.LogPath) & """")
        Catch ex As Exception
            MessageBox.Show("Error showing log: " & ex.Message, "Error Showing Log", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
