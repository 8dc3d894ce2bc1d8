Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq
Imports Prinovan.ActiveDirectory.Permissions

Namespace Global.Prinovan.Updater

    ''' <summary>
    ''' Checks a published version file for a newer version of an application and downloads it.
    ''' The version file is XML whose Version element (or, failing that, root text) holds the
    ''' latest version number. Web requests go through the proxy set in ShowProxySettingsDialog,
    ''' or the system proxy when none is set.
    ''' </summary>
    Public Class UpdateManager

        Private ReadOnly _AppName As String
        Private ReadOnly _CurrentVersion As Version
        Private ReadOnly _LatestVersionXmlUrl As String
        Private ReadOnly _DownloadZipUrl As String
        Private _LatestVersion As Version

        Public Sub New(AppName As String, CurrentVersion As Version, LatestVersionXmlUrl As String, DownloadZipUrl As String)
            _AppName = AppName
            _CurrentVersion = CurrentVersion
            _LatestVersionXmlUrl = LatestVersionXmlUrl
            _DownloadZipUrl = DownloadZipUrl
        End Sub

        ''' <summary>
        ''' Fetches the version file and compares its version with the current one. A failure is
        ''' thrown when ShowErrors is set; otherwise it is logged and counts as no update.
        ''' </summary>
        Public Function IsUpdateAvailable(ShowErrors As Boolean) As Boolean
            Try
                Using client = CreateWebClient()
                    Dim document = XDocument.Parse(client.DownloadString(_LatestVersionXmlUrl))
                    Dim versionElement = document.Descendants("Version").FirstOrDefault()
                    _LatestVersion = New Version(If(versionElement IsNot Nothing, versionElement.Value, document.Root.Value).Trim())
                End Using
                Return _LatestVersion > _CurrentVersion
            Catch ex As Exception When Not ShowErrors
                Log.WriteDebugEntry("Error checking for updates: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Offers the new version and, if accepted, downloads it to a file the user chooses.
        ''' </summary>
        Public Sub ShowDownloadDialog()
            If MessageBox.Show("Version " & _LatestVersion.ToString & " of " & _AppName & " is available (you are using version " & _CurrentVersion.ToString & "). Would you like to download it now?",
                               "Update Available", MessageBoxButton.YesNo, MessageBoxImage.Information) <> MessageBoxResult.Yes Then Return

            Dim dialog As New Microsoft.Win32.SaveFileDialog With {.FileName = System.IO.Path.GetFileName(New Uri(_DownloadZipUrl).LocalPath), .Filter = "ZIP Files (*.zip)|*.zip"}
            If Not dialog.ShowDialog().GetValueOrDefault Then Return

            Dim client = CreateWebClient()
            AddHandler client.DownloadFileCompleted,
                Sub(sender, e)
                    client.Dispose()
                    If e.Error IsNot Nothing Then
                        MessageBox.Show("Error downloading the update: " & e.Error.Message, "Download Failed", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        MessageBox.Show("The update has been downloaded to " & dialog.FileName & ". Close " & _AppName & " and install it from there.", "Download Complete", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End Sub
            client.DownloadFileAsync(New Uri(_DownloadZipUrl), dialog.FileName)
        End Sub

        ''' <summary>
        ''' Lets the user enter a proxy server address, kept in the "ProxyAddress" setting. An
        ''' empty address means the system proxy.
        ''' </summary>
        Public Shared Sub ShowProxySettingsDialog()
            Dim addressBox As New TextBox With {.Text = If(SettingsEditor.ReadStringValue("ProxyAddress"), String.Empty), .Margin = New Thickness(0, 4, 0, 8)}
            Dim okBtn As New Button With {.Content = "OK", .Width = 75, .IsDefault = True, .Margin = New Thickness(0, 0, 6, 0)}
            Dim cancelBtn As New Button With {.Content = "Cancel", .Width = 75, .IsCancel = True}
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okBtn)
            buttons.Children.Add(cancelBtn)
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(New TextBlock With {.Text = "Proxy server address (for example http://proxy:8080). Leave empty to use the system proxy settings.", .TextWrapping = TextWrapping.Wrap})
            panel.Children.Add(addressBox)
            panel.Children.Add(buttons)

            Dim dialogWindow As New Window With {.Title = "Proxy Settings", .Content = panel, .Width = 400, .SizeToContent = SizeToContent.Height,
                                           .ResizeMode = ResizeMode.NoResize, .WindowStartupLocation = WindowStartupLocation.CenterOwner, .Owner = Application.Current.MainWindow}
            AddHandler okBtn.Click, Sub() dialogWindow.DialogResult = True

            If dialogWindow.ShowDialog().GetValueOrDefault Then
                Try
                    SettingsEditor.SaveSingleValue("ProxyAddress", addressBox.Text.Trim())
                Catch ex As Exception
                    MessageBox.Show("Error saving proxy settings: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End Sub

        Private Shared Function CreateWebClient() As WebClient
            Dim client As New WebClient
            Dim proxyAddress = SettingsEditor.ReadStringValue("ProxyAddress")
            If Not String.IsNullOrEmpty(proxyAddress) Then client.Proxy = New WebProxy(proxyAddress) With {.UseDefaultCredentials = True}
            Return client
        End Function

    End Class

End Namespace
