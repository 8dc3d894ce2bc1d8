' A WPF dialog for editing the SMTP settings used to send email, with the values remembered in the
' registry between uses. On load it fills the fields from the Settings property, reading the
' registry first if the caller passed nothing in. Both OK and Test run ValidSettings before doing
' anything else. OK builds a fresh SmtpSettings from the fields, with the password passed through
' EncryptString, then writes each value back to the registry. Test sends one email built straight
' from the current fields.
Imports System.Windows
Imports Prinovan.ActiveDirectory.Permissions
Imports Prinovan.ActiveDirectory.Permissions.Standard
Imports Prinovan.ActiveDirectory.Permissions.Standard.Keys

Public Class EditSmtpSettingsDialog

    ''' <summary>
    ''' Set this before showing the dialog to prefill the fields; OK replaces it with a new object,
    ''' which callers read after a True result.
    ''' </summary>
    Public Property Settings As SmtpSettings

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes a dialog opened with ShowDialog and returns False to the
        ' caller.
        Me.DialogResult = False
        Exit Sub
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        ' ValidSettings shows its own message, so on failure the dialog just stays open.
        If ValidSettings() = True Then

            Dim tmpSettings As SmtpSettings = New SmtpSettings
            tmpSettings.Server = SmtpServerBox.Text
            ' ValidSettings has already confirmed numeric text between 1 and 65535, so CInt cannot
            ' overflow here.
            tmpSettings.Port = CInt(SmtpPortBox.Text)
            tmpSettings.Sender = SmtpFromAddressBox.Text
            tmpSettings.Username = SmtpUsernameBox.Text
            tmpSettings.EncryptedPassword = EncryptString(SmtpPasswordBox.Password)
            tmpSettings.UseSsl = CBool(SmtpUseEncryptionChk.IsChecked)

            ' Settings is assigned before the registry writes, so the caller still gets the new
            ' values if saving fails.
            Me.Settings = tmpSettings

            Try
                ' Values are written one at a time, so if one write throws, the later ones are
                ' skipped and the registry can hold old and new values together.
                Prinovan.ActiveDirectory.Permissions.SettingsEditor.WriteSingleRegistryValue("SmtpServer", Me.Settings.Server, Microsoft.Win32.RegistryValueKind.String)
                Prinovan.ActiveDirectory.Permissions.SettingsEditor.WriteSingleRegistryValue("SmtpPort", Me.Settings.Port, Microsoft.Win32.RegistryValueKind.DWord)
                Prinovan.ActiveDirectory.Permissions.SettingsEditor.WriteSingleRegistryValue("SmtpSenderAddress", Me.Settings.Sender, Microsoft.Win32.RegistryValueKind.String)
                Prinovan.ActiveDirectory.Permissions.SettingsEditor.WriteSingleRegistryValue("SmtpUsername", Me.Settings.Username, Microsoft.Win32.RegistryValueKind.String)
                Prinovan.ActiveDirectory.Permissions.SettingsEditor.WriteSingleRegistryValue("SmtpPassword", Me.Settings.EncryptedPassword, Microsoft.Win32.RegistryValueKind.String)
                Prinovan.ActiveDirectory.Permissions.SettingsEditor.WriteSingleRegistryValue("SmtpUseSsl", Me.Settings.UseSsl, Microsoft.Win32.RegistryValueKind.DWord)
            Catch ex As Exception
                MessageBox.Show("Your settings have been applied successfully but there was an error saving them to the registry so that they are remembered next time you use this window: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

            ' The dialog still closes with True after a registry error, because the settings were
            ' already applied.
            Me.DialogResult = True
        End If

    End Sub

    ''' <summary>
    ''' Checks the server, then the port, then the sender, and reports only the first failure; the
    ''' username and password may be left empty.
    ''' </summary>
    Private Function ValidSettings() As Boolean

        If String.IsNullOrEmpty(SmtpServerBox.Text) = True Then
            MessageBox.Show("Please specify an SMTP server", "No Server Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        ' OrElse stops at the first true test, so CDbl only runs on numeric text: "abc" stops at
        ' IsNumeric, "0" fails the lower bound and "70000" fails the upper one.
        If String.IsNullOrEmpty(SmtpPortBox.Text) = True OrElse IsNumeric(SmtpPortBox.Text) = False OrElse CDbl(SmtpPortBox.Text) < 1 OrElse CDbl(SmtpPortBox.Text) > 65535 Then
            MessageBox.Show("Please specify a valid TCP port", "Invalid Port Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        If String.IsNullOrEmpty(SmtpFromAddressBox.Text) = True Then
            MessageBox.Show("Please specify the email address that emails should be sent from", "No Sender Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The test uses the raw field values and the unencrypted password, not Settings, so it can run
    ''' before OK is pressed.
    ''' </summary>
    Private Sub TestBtn_Click(sender As Object, e As RoutedEventArgs) Handles TestBtn.Click
        Try
            If ValidSettings() = False Then
                Exit Sub
            End If

            If String.IsNullOrEmpty(TestRecipientBox.Text) = True Then
                MessageBox.Show("Please enter a valid test email recipient address", "No Recipient Email Address Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Using client As New System.Net.Mail.SmtpClient(SmtpServerBox.Text, CInt(SmtpPortBox.Text))
                client.EnableSsl = CBool(SmtpUseEncryptionChk.IsChecked)
                ' Credentials are set only when a username is given; otherwise the client keeps
                ' its defaults.
                If String.IsNullOrEmpty(SmtpUsernameBox.Text) = False Then
                    client.UseDefaultCredentials = False
                    client.Credentials = New System.Net.NetworkCredential(SmtpUsernameBox.Text, SmtpPasswordBox.Password)
                End If

                client.Send(SmtpFromAddressBox.Text, TestRecipientBox.Text, "AD Permissions Reporter Test Email", "This is a test email from AD Permissions Reporter that has been sent by " & Environment.UserName)

                ' Success means only that the server accepted the message.
                MessageBox.Show("Test email submitted to SMTP server successfully", "Email Sent", MessageBoxButton.OK, MessageBoxImage.Information)
            End Using
        Catch ex As Exception
            ' When the exception wraps another one, the inner message is shown instead.
            If ex.InnerException Is Nothing Then
                MessageBox.Show("Error sending test email: " & ex.Message, "Error Sending Test Email", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                MessageBox.Show("Error sending test email: " & ex.InnerException.Message, "Error Sending Test Email", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End Try
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The registry is read only when the caller supplied no settings.
        If Me.Settings Is Nothing Then
            Try
                Dim tmpSettings As SmtpSettings = New SmtpSettings
                tmpSettings.Server = SettingsEditor.ReadStringValue("SmtpServer")
                Dim port As Integer? = SettingsEditor.ReadIntegerValue("SmtpPort")
                ' A missing port value falls back to 25.
                If port.HasValue = True Then
                    tmpSettings.Port = port.Value
                Else
                    tmpSettings.Port = 25
                End If
                tmpSettings.Sender = SettingsEditor.ReadStringValue("SmtpSenderAddress")
                tmpSettings.Username = SettingsEditor.ReadStringValue("SmtpUsername")
                tmpSettings.EncryptedPassword = SettingsEditor.ReadStringValue("SmtpPassword")
                Dim useSsl As Boolean? = SettingsEditor.ReadBooleanValue("SmtpUseSsl")
                ' A missing SmtpUseSsl value leaves UseSsl at its SmtpSettings starting value.
                If useSsl.HasValue = True Then
                    tmpSettings.UseSsl = useSsl.Value
                End If
                Me.Settings = tmpSettings
            Catch ex As Exception
                ' After a read error, Settings stays Nothing and the fields keep their designer
                ' values.
                MessageBox.Show("Error loading remembered SMTP settings from registry: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        If Me.Settings IsNot Nothing Then
            SmtpServerBox.Text = Me.Settings.Server
            ' A port of 0, such as on a caller object whose port was never set, becomes 25, and
            ' that value is also written back into Settings.
            If Me.Settings.Port = 0 Then
                Me.Settings.Port = 25
            End If
            SmtpPortBox.Text = Me.Settings.Port.ToString
            SmtpFromAddressBox.Text = Me.Settings.Sender
            SmtpUseEncryptionChk.IsChecked = Me.Settings.UseSsl
            SmtpUsernameBox.Text = Me.Settings.Username
            ' This undoes the EncryptString call made in OKBtn_Click, so the stored password shows
            ' again in the box.
            SmtpPasswordBox.Password = DecryptString(Me.Settings.EncryptedPassword)
        End If
    End Sub
End Class
