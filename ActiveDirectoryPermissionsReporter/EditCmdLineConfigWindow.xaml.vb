' Lets the user create or edit a command-line report configuration and save it as an XML file.
' Window_Loaded either puts a new empty CommandLineConfig in CmdFile or copies an existing one
' into the controls. While the window is open, the credentials, filter, export-column and SMTP
' dialogs write their results straight into CmdFile. OKBtn_Click validates the controls and builds
' a fresh CommandLineConfig from them, plus the parts that only CmdFile holds: username, encrypted
' password, filter, export settings, SMTP settings and file path. It then saves that config,
' asking for a path only when CmdFile has none.
Imports System.Windows
Imports Prinovan.ActiveDirectory.Permissions.Standard
Imports Prinovan.ActiveDirectory.Permissions

Public Class EditCmdLineConfigWindow
    ''' <summary>
    ''' Set by the caller before the window loads to edit an existing config; if left Nothing,
    ''' Window_Loaded replaces it with a new empty config. The other handlers read it without a null
    ''' check, so they depend on Loaded having already run.
    ''' </summary>
    Public Property CmdFile As CommandLineConfig

#Region "Buttons"

    ''' <summary>
    ''' Closes without writing a file, but changes that the side dialogs already pushed into CmdFile
    ''' are not rolled back.
    ''' </summary>
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each check below shows a message and returns with the window still open, so only the first
    ''' failing check is reported. Only after every check passes is the config built and saved.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' Only the presence of a dot is tested, so "corp" is rejected as a NetBIOS-style name
        ' while "corp.local" passes; no other DNS syntax is checked.
        If String.IsNullOrWhiteSpace(DomainBox.Text) OrElse Not DomainBox.Text.Contains(".") Then
            MessageBox.Show("Invalid domain name specified. Note that the domain name must be specified in DNS format (e.g mydomain.local) not NetBIOS format", "Invalid Domain", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' The ADPR format skips this check, since its export-settings button is disabled and no
        ' column choice applies to it.
        If Not AdprRadio.IsChecked AndAlso CmdFile.ExportSettings.SelectedColumns.Count = 0 Then
            MessageBox.Show("Please select at least one column to be included in the results file. Columns can be selected by clicking the Configure Export Options button", "No Columns Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If SpecificObjectRadio.IsChecked AndAlso String.IsNullOrWhiteSpace(SpecificObjectPathBox.Text) Then
            MessageBox.Show("Please enter the full LDAP path (distinguished name) for the object you would like to start the report from, or select to start the report at the domain level", "No DN Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If CustomRadio.IsChecked AndAlso (String.IsNullOrWhiteSpace(CustomLdapServerBox.Text) OrElse String.IsNullOrWhiteSpace(CustomPathBox.Text)) Then
            MessageBox.Show("Please enter the LDAP server and root distinguished name that you would like to report on, or select a type of report other than custom", "Invalid Custom Input", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If Not EmailChk.IsChecked AndAlso Not ExportFileChk.IsChecked Then
            MessageBox.Show("Please select to either export the results to file or email them, as without selecting either of these options you have no way to view the results of the command line report", "No Result Export Method Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If ExportFileChk.IsChecked AndAlso String.IsNullOrWhiteSpace(ExportFilePathBox.Text) Then
            MessageBox.Show("Please enter the path of the file that results should be exported to", "No Export File Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The text must be numeric here because the config-building step below converts it with
        ' CType to Integer.
        If ChildLevelRadio.IsChecked AndAlso (String.IsNullOrWhiteSpace(MaxChildLimitBox.Text) OrElse Not IsNumeric(MaxChildLimitBox.Text)) Then
            MessageBox.Show("Please specify a valid number of levels to exclude child objects after or select to include/exclude all child objects", "Invalid Child Level Limit Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If EmailChk.IsChecked Then
            If String.IsNullOrWhiteSpace(EmailRecipientBox.Text) OrElse Not EmailRecipientBox.Text.Contains("@") Then
                MessageBox.Show("Please enter the email address that you would like results to be sent to", "Invalid Recipient Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            Else
                ' SMTP settings are Nothing until the Edit SMTP dialog has supplied some or the
                ' loaded file carried some. In that case the remembered defaults are read through
                ' SettingsEditor and stored on CmdFile, so later clicks reuse them instead of
                ' reading again.
                If CmdFile.SmtpSettings Is Nothing Then
                    Try
                        CmdFile.SmtpSettings = New SmtpSettings
                        CmdFile.SmtpSettings.Server = SettingsEditor.ReadStringValue("SmtpServer")
                        Dim port As Integer? = SettingsEditor.ReadIntegerValue("SmtpPort")
                        ' A missing or zero stored port falls back to 25: a stored 0 gives 25, and
                        ' a stored 587 stays 587.
                        If port.HasValue AndAlso port <> 0 Then
                            CmdFile.SmtpSettings.Port = CType(port, Integer)
                        Else
                            CmdFile.SmtpSettings.Port = 25
                        End If
                        CmdFile.SmtpSettings.Sender = SettingsEditor.ReadStringValue("SmtpSenderAddress")
                        CmdFile.SmtpSettings.Username = SettingsEditor.ReadStringValue("SmtpUsername")
                        ' The stored value goes straight into EncryptedPassword without passing
                        ' through Keys.
                        CmdFile.SmtpSettings.EncryptedPassword = SettingsEditor.ReadStringValue("SmtpPassword")
                        Dim ssl As Boolean? = SettingsEditor.ReadBooleanValue("SmtpUseSsl")
                        ' UseSsl is only assigned when a value is stored; otherwise it keeps
                        ' whatever a new SmtpSettings starts with.
                        If ssl.HasValue Then
                            CmdFile.SmtpSettings.UseSsl = CType(ssl, Boolean)
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Error loading remembered SMTP settings from registry: " & ex.Message & vbCrLf & "Please specify your settings again in the Edit SMTP Settings window", "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
                        ' The partly filled settings are dropped, so the next OK reloads them
                        ' rather than saving them half-filled.
                        CmdFile.SmtpSettings = Nothing
                        Exit Sub
                    End Try
                End If
                ' These checks apply whichever way the settings arrived. The port check can only
                ' fail for settings from the dialog or the loaded file, because the
                ' remembered-defaults path never leaves the port at 0.
                If String.IsNullOrWhiteSpace(CmdFile.SmtpSettings.Server) Then
                    MessageBox.Show("No SMTP server specified", "Invalid SMTP Settings", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                ElseIf String.IsNullOrWhiteSpace(CmdFile.SmtpSettings.Sender) Then
                    MessageBox.Show("No sender email address specified", "Invalid SMTP Settings", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                ElseIf CmdFile.SmtpSettings.Port = 0 Then
                    MessageBox.Show("No SMTP port specified", "Invalid SMTP Settings", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If
            End If
        End If

        ' The outer Try reports failures while copying control values into the new config, such as
        ' the Integer conversion of the child level. The inner Try separately reports failures
        ' from the save itself.
        Try
            ' A new object is built rather than editing CmdFile. Fields that no longer apply
            ' therefore stay at their defaults instead of being carried over, for example RootDn
            ' after switching from Custom to GPO.
            Dim newConfig As New CommandLineConfig
            newConfig.ReportSettings.Domain = DomainBox.Text
            newConfig.ReportSettings.Username = CmdFile.ReportSettings.Username
            newConfig.FilePath = CmdFile.FilePath
            ' The encrypted password is only carried with a username, matching
            ' SetCredentialsBtn_Click, which clears both together when current logon credentials
            ' are chosen.
            If Not String.IsNullOrEmpty(newConfig.ReportSettings.Username) Then
                newConfig.EncryptedPassword = CmdFile.EncryptedPassword
            End If

            If DomainRadio.IsChecked Then
                ' With SpecificObjectRadio unchecked, RootDn is left empty; Window_Loaded later
                ' reads an empty RootDn on a Domain root as meaning the whole domain.
                newConfig.ReportSettings.RootType = ReportSettings.ReportRootType.Domain
                If SpecificObjectRadio.IsChecked Then
                    newConfig.ReportSettings.RootDn = SpecificObjectPathBox.Text
                End If
            ElseIf GpoRadio.IsChecked Then
                newConfig.ReportSettings.RootType = ReportSettings.ReportRootType.GPO
            ElseIf CustomRadio.IsChecked Then
                newConfig.ReportSettings.RootType = ReportSettings.ReportRootType.Custom
                newConfig.ReportSettings.LdapServer = CustomLdapServerBox.Text
                newConfig.ReportSettings.RootDn = CustomPathBox.Text
            End If
            ' Child-object options are ignored for GPO reports. If neither the no-children nor the
            ' level radio is checked, both flags keep their defaults, which Window_Loaded reads
            ' back as the remaining child option.
            If Not GpoRadio.IsChecked Then
                If NoChildrenRadio.IsChecked Then
                    newConfig.ReportSettings.DoNotIncludeChildObjects = True
                ElseIf ChildLevelRadio.IsChecked Then
                    newConfig.ReportSettings.ExcludeChildrenAfterLevel = True
                    newConfig.ReportSettings.ChildLevelLimit = CType(MaxChildLimitBox.Text, Integer)
                End If
            End If

            ' The filter, export settings and SMTP settings come from CmdFile because only the
            ' side dialogs change them; the window's controls merely display them.
            newConfig.ReportSettings.Filter = CmdFile.ReportSettings.Filter
            newConfig.ReportSettings.GetDirectMembers = CBool(GetDirectMembersChk.IsChecked)
            newConfig.ReportSettings.GetDisplayNames = CBool(GetDisplayNamesChk.IsChecked)
            newConfig.ReportSettings.GetNestedMembers = CBool(GetNestedMembersChk.IsChecked)
            newConfig.ReportSettings.GetPrimaryMembers = CBool(GetPrimaryMembersChk.IsChecked)
            newConfig.ReportSettings.GetOwners = CBool(GetOwnersChk.IsChecked)

            ' If no format radio is checked, ExportFormat keeps the new config's default.
            If CsvRadio.IsChecked Then
                newConfig.ExportFormat = ResultsExporter.ExportFileFormat.CSV
            ElseIf AdprRadio.IsChecked Then
                newConfig.ExportFormat = ResultsExporter.ExportFileFormat.ADPR
            ElseIf ExcelRadio.IsChecked Then
                newConfig.ExportFormat = ResultsExporter.ExportFileFormat.Excel
            ElseIf HtmlRadio.IsChecked Then
                newConfig.ExportFormat = ResultsExporter.ExportFileFormat.HTML
            End If
            newConfig.ExportSettings = CmdFile.ExportSettings

            newConfig.ExportToFile = CBool(ExportFileChk.IsChecked)
            newConfig.SendEmail = CBool(EmailChk.IsChecked)
            If newConfig.SendEmail Then
                newConfig.SmtpSettings = CmdFile.SmtpSettings
                ' The recipient lives inside SmtpSettings, so it is set after those settings are
                ' attached.
                newConfig.SmtpSettings.Recipient = EmailRecipientBox.Text
            End If
            ' When file export is off, ExportFilePath stays unset even if the box holds text.
            If newConfig.ExportToFile Then
                newConfig.ExportFilePath = ExportFilePathBox.Text
            End If

            Try
                ' A config that was loaded from a file is saved back to the same path without
                ' asking. Only a config with no FilePath prompts for a location, suggesting
                ' ADPR_Config.xml.
                Dim path As String = newConfig.FilePath
                If String.IsNullOrEmpty(path) Then
                    Dim dlg As New Microsoft.Win32.SaveFileDialog
                    dlg.Filter = "XML Files (*.xml)|*.xml"
                    dlg.FileName = "ADPR_Config.xml"
                    ' ShowDialog returns a nullable Boolean; both False and Nothing count as
                    ' cancel. Cancelling exits with nothing saved and the window still open.
                    If dlg.ShowDialog Then
                        path = dlg.FileName
                    Else
                        Exit Sub
                    End If
                End If
                newConfig.SaveToFile(path)
                MessageBox.Show("Command line config file saved successfully", "File Saved Successfully", MessageBoxButton.OK, MessageBoxImage.Information)
                ' The window closes only after a successful save; a save error leaves it open so
                ' the user can retry.
                Me.Close()
            Catch ex As Exception
                MessageBox.Show("Error saving config file: " & ex.Message, "Error Saving File", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Catch ex As Exception
            MessageBox.Show("Error constructing config file contents from user input: " & ex.Message, "Error Generating File", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The current SMTP settings, possibly Nothing, are handed to the dialog and replaced only on
    ''' OK. Once settings are present, OKBtn_Click no longer falls back to the remembered defaults.
    ''' </summary>
    Private Sub EditSmtpBtn_Click(sender As Object, e As RoutedEventArgs) Handles EditSmtpBtn.Click
        Dim dlg As New EditSmtpSettingsDialog
        dlg.Settings = CmdFile.SmtpSettings
        If dlg.ShowDialog Then
            CmdFile.SmtpSettings = dlg.Settings
        End If
    End Sub

    ''' <summary>
    ''' The IsLoaded guard ignores Checked events raised before the window has loaded. ADPR output
    ''' disables column selection, which is also why OKBtn_Click skips the column check for it.
    ''' </summary>
    Private Sub AdprRadio_Checked(sender As Object, e As RoutedEventArgs) Handles AdprRadio.Checked
        If Me.IsLoaded Then SetExportSettingsBtn.IsEnabled = False
    End Sub

    Private Sub AdprRadio_Unchecked(sender As Object, e As RoutedEventArgs) Handles AdprRadio.Unchecked
        If Me.IsLoaded Then SetExportSettingsBtn.IsEnabled = True
    End Sub

    ''' <summary>
    ''' GPO reports keep the domain panel visible but disabled and hide the custom panel.
    ''' Child-object options are disabled because OKBtn_Click ignores them for GPO.
    ''' </summary>
    Private Sub GpoRadio_Checked(sender As Object, e As RoutedEventArgs) Handles GpoRadio.Checked
        If Me.IsLoaded Then
            DomainObjectsPanel.IsEnabled = False
            DomainObjectsPanel.Visibility = Windows.Visibility.Visible
            CustomPanel.Visibility = Windows.Visibility.Collapsed
            ChildObjectsPanel.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Re-enables both panels that GPO mode disabled and brings the domain panel back in place of
    ''' the custom one.
    ''' </summary>
    Private Sub DomainRadio_Checked(sender As Object, e As RoutedEventArgs) Handles DomainRadio.Checked
        If Me.IsLoaded Then
            DomainObjectsPanel.IsEnabled = True
            ChildObjectsPanel.IsEnabled = True
            DomainObjectsPanel.Visibility = Windows.Visibility.Visible
            CustomPanel.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Custom reports replace the domain panel with the LDAP server and root DN inputs, and they do
    ''' use the child-object options.
    ''' </summary>
    Private Sub CustomRadio_Checked(sender As Object, e As RoutedEventArgs) Handles CustomRadio.Checked
        DomainObjectsPanel.Visibility = Windows.Visibility.Collapsed
        CustomPanel.Visibility = Windows.Visibility.Visible
        ChildObjectsPanel.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The selected format is passed to the dialog; ADPR has no branch because this button is
    ''' disabled while ADPR is selected. The current export settings are offered for editing and
    ''' replaced only on OK.
    ''' </summary>
    Private Sub SetExportSettingsBtn_Click(sender As Object, e As RoutedEventArgs) Handles SetExportSettingsBtn.Click
        Dim dlg As New ExportResultsDialog
        If CsvRadio.IsChecked Then
            dlg.ExportFormat = ResultsExporter.ExportFileFormat.CSV
        ElseIf HtmlRadio.IsChecked Then
            dlg.ExportFormat = ResultsExporter.ExportFileFormat.HTML
        ElseIf ExcelRadio.IsChecked Then
            dlg.ExportFormat = ResultsExporter.ExportFileFormat.Excel
        End If
        dlg.CommandLineConfigMode = True
        dlg.SelectedSettings = CmdFile.ExportSettings
        If dlg.ShowDialog Then
            CmdFile.ExportSettings = dlg.SelectedSettings
        End If
    End Sub

    ''' <summary>
    ''' For an existing config, each field is copied into its control. Setting the radio buttons
    ''' here raises their Checked handlers, which update panel visibility and enabled state to
    ''' match.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If CmdFile Is Nothing Then
            CmdFile = New CommandLineConfig
            Me.Title = "New Command Line Config File"
            TitleLbl.Text = Me.Title
        Else
            DomainBox.Text = CmdFile.ReportSettings.Domain
            If Not String.IsNullOrWhiteSpace(CmdFile.ReportSettings.Username) Then
                UsernameLbl.Text = CmdFile.ReportSettings.Username
            End If
            Select Case CmdFile.ReportSettings.RootType
                ' A Domain root with a non-empty RootDn is shown as a specific starting object; an
                ' empty RootDn leaves the domain-level choice as the window starts.
                Case ReportSettings.ReportRootType.Domain
                    DomainRadio.IsChecked = True
                    If Not String.IsNullOrEmpty(CmdFile.ReportSettings.RootDn) Then
                        SpecificObjectRadio.IsChecked = True
                        SpecificObjectPathBox.Text = CmdFile.ReportSettings.RootDn
                    Else
                        ' do nothing
                    End If
                Case ReportSettings.ReportRootType.GPO
                    GpoRadio.IsChecked = True
                Case ReportSettings.ReportRootType.Custom
                    CustomRadio.IsChecked = True
                    CustomPathBox.Text = CmdFile.ReportSettings.RootDn
                    CustomLdapServerBox.Text = CmdFile.ReportSettings.LdapServer
            End Select
            ' This relies on the Select above, which checks GpoRadio for GPO configs, so a GPO
            ' config's child settings are never shown.
            If Not GpoRadio.IsChecked Then
                If CmdFile.ReportSettings.DoNotIncludeChildObjects Then
                    NoChildrenRadio.IsChecked = True
                ElseIf CmdFile.ReportSettings.ExcludeChildrenAfterLevel Then
                    ChildLevelRadio.IsChecked = True
                    MaxChildLimitBox.Text = CmdFile.ReportSettings.ChildLevelLimit.ToString
                End If
            End If
            ' Only the filter name is shown; the filter object itself stays in CmdFile for
            ' OKBtn_Click to copy.
            If CmdFile.ReportSettings.Filter IsNot Nothing Then
                FilterLbl.Text = CmdFile.ReportSettings.Filter.Name
            End If
            GetDirectMembersChk.IsChecked = CmdFile.ReportSettings.GetDirectMembers
            GetDisplayNamesChk.IsChecked = CmdFile.ReportSettings.GetDisplayNames
            GetNestedMembersChk.IsChecked = CmdFile.ReportSettings.GetNestedMembers
            GetPrimaryMembersChk.IsChecked = CmdFile.ReportSettings.GetPrimaryMembers
            GetOwnersChk.IsChecked = CmdFile.ReportSettings.GetOwners

            Select Case CmdFile.ExportFormat
                Case ResultsExporter.ExportFileFormat.CSV
                    CsvRadio.IsChecked = True
                Case ResultsExporter.ExportFileFormat.Excel
                    ExcelRadio.IsChecked = True
                Case ResultsExporter.ExportFileFormat.HTML
                    HtmlRadio.IsChecked = True
                Case ResultsExporter.ExportFileFormat.ADPR
                    AdprRadio.IsChecked = True
            End Select

            ' The export path is copied even when file export is off, so it reappears if the user
            ' turns export back on.
            EmailChk.IsChecked = CmdFile.SendEmail
            ExportFileChk.IsChecked = CmdFile.ExportToFile
            ExportFilePathBox.Text = CmdFile.ExportFilePath
            ' The recipient is stored inside SmtpSettings, so it can only be restored when the
            ' config carried those settings.
            If CmdFile.SmtpSettings IsNot Nothing Then
                EmailRecipientBox.Text = CmdFile.SmtpSettings.Recipient
            End If
        End If
    End Sub

    ''' <summary>
    ''' The filter dialog gets the domain text and, when a username is set, the decrypted password,
    ''' so it can connect the same way the report will. On OK a Nothing selection clears the filter
    ''' and resets the label; on cancel nothing changes.
    ''' </summary>
    Private Sub BrowseFilterBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseFilterBtn.Click
        Dim dlg As New SelectFilterDialog
        dlg.Domain = DomainBox.Text
        If Not String.IsNullOrEmpty(CmdFile.ReportSettings.Username) Then
            dlg.Username = CmdFile.ReportSettings.Username
            dlg.Password = Keys.DecryptString(CmdFile.EncryptedPassword)
        End If
        dlg.SelectedFilter = CmdFile.ReportSettings.Filter
        If dlg.ShowDialog Then
            CmdFile.ReportSettings.Filter = dlg.SelectedFilter
            If CmdFile.ReportSettings.Filter Is Nothing Then
                FilterLbl.Text = "[No filter specified]"
            Else
                FilterLbl.Text = CmdFile.ReportSettings.Filter.Name
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty username from the dialog means using the current logon context. In that case the
    ''' username, ReportSettings.Password and the encrypted password are all cleared. Otherwise only
    ''' the password encrypted by Keys.EncryptString is kept on CmdFile, and ReportSettings.Password
    ''' is left alone.
    ''' </summary>
    Private Sub SetCredentialsBtn_Click(sender As Object, e As RoutedEventArgs) Handles SetCredentialsBtn.Click
        Dim dlg As New EnterCredentialsDialog
        dlg.Description = "Specify credentials to be used for the command line report. If you select to use current logon credentials then the report will be run as the security context that your script or scheduled task is running as"
        dlg.Domain = DomainBox.Text
        dlg.Username = CmdFile.ReportSettings.Username
        ' The password is decrypted only when one is stored, so a new config opens the dialog with
        ' an empty password.
        If Not String.IsNullOrEmpty(CmdFile.EncryptedPassword) Then
            dlg.Password = Keys.DecryptString(CmdFile.EncryptedPassword)
        End If
        If dlg.ShowDialog Then
            If String.IsNullOrEmpty(dlg.Username) Then
                CmdFile.EncryptedPassword = Nothing
                CmdFile.ReportSettings.Username = Nothing
                CmdFile.ReportSettings.Password = Nothing
                UsernameLbl.Text = "Current user"
            Else
                UsernameLbl.Text = dlg.Username
                CmdFile.ReportSettings.Username = dlg.Username
                CmdFile.EncryptedPassword = Keys.EncryptString(dlg.Password)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the help window without blocking this one.
    ''' </summary>
    Private Sub HelpLnk_Click(sender As Object, e As RoutedEventArgs)
        Dim wnd As New CommandLineHelpWindow
        wnd.Show()
    End Sub

    ''' <summary>
    ''' The file-type filter follows the selected format; with no format radio checked, no filter is
    ''' set. The chosen path only goes into the text box, and OKBtn_Click reads it from there when
    ''' file export is on.
    ''' </summary>
    Private Sub BrowseExportFileBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseExportFileBtn.Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog
        If CsvRadio.IsChecked Then
            dlg.Filter = "CSV Files (*.csv)|*.csv"
        ElseIf HtmlRadio.IsChecked Then
            dlg.Filter = "HTML Files (*.html)|*.html"
        ElseIf ExcelRadio.IsChecked Then
            dlg.Filter = "Excel Files (*.xlsx)|*.xlsx"
        ElseIf AdprRadio.IsChecked Then
            dlg.Filter = "ADPR Files (*.adpr)|*.adpr"
        End If
        If dlg.ShowDialog Then
            ExportFilePathBox.Text = dlg.FileName
        End If
    End Sub

    ''' <summary>
    ''' Browsing needs the domain name, and uses the stored credentials when a username is set. The
    ''' chosen DN only fills SpecificObjectPathBox, which OKBtn_Click uses only while the
    ''' specific-object radio is checked.
    ''' </summary>
    Private Sub BrowseOUBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseOUBtn.Click
        Try
            If String.IsNullOrEmpty(DomainBox.Text) Then
                MessageBox.Show("Please enter the full DNS name of the domain you would like to report on in the Report ribbon tab", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            Dim dlg As New SelectADObjectDialog
            dlg.Domain = DomainBox.Text
            If Not String.IsNullOrEmpty(CmdFile.ReportSettings.Username) Then
                dlg.Username = CmdFile.ReportSettings.Username
                dlg.Password = Keys.DecryptString(CmdFile.EncryptedPassword)
            End If
            If dlg.ShowDialog Then
                SpecificObjectPathBox.Text = dlg.SelectedPath
            End If
        Catch ex As Exception
            MessageBox.Show("Error getting selected object: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a summary of the current filter in a window that does not block this one; with no
    ''' filter there is nothing to show.
    ''' </summary>
    Private Sub ViewFilterBtn_Click(sender As Object, e As RoutedEventArgs) Handles ViewFilterBtn.Click
        If CmdFile.ReportSettings.Filter Is Nothing Then
            MessageBox.Show("No filter has been selected so there is nothing to view", "No Filter Selected", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Exit Sub
        End If
        Dim win As New FilterSummaryWindow
        win.Filter = CmdFile.ReportSettings.Filter
        win.Show()
    End Sub

#End Region

End Class
