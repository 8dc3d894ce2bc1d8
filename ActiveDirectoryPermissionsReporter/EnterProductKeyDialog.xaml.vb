' Takes a product key, checks its format locally, then passes it to a separate activation
' executable that must sit in the application's directory. The steps run in order: reject an empty
' key, validate it, find the executable, start it with the key as its argument, and wait up to 8
' seconds. An exit code of 0 counts as success and restarts the application. Every other outcome
' shows a message and leaves the dialog open, so the user can retry.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Diagnostics
Public Class EnterProductKeyDialog
    Private Sub ActivateBtn_Click(sender As Object, e As RoutedEventArgs) Handles ActivateBtn.Click
        ' Whitespace-only input counts as empty. Later the key is trimmed both before validation
        ' and before it is passed on.
        If String.IsNullOrWhiteSpace(Me.ProductKeyBox.Text) = True Then
            MessageBox.Show("Please enter a product key", "No Product Key Entered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        'Validate the product key
        Try
            ' Any exception from validation, from starting the process or from reading its state
            ' is caught below and shown as a validation error.
            If Prinovan.ActiveDirectory.Permissions.Standard.Keys.IsValidProductKey(Me.ProductKeyBox.Text.Trim) = True Then
                Dim ActivationExe As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "ADPermissionsReporterActivation.exe")
                If IO.File.Exists(ActivationExe) = False Then
                    MessageBox.Show("ADPermissionsReporterActivation.exe could not be found in the same directory as AD Permissions Reporter", "Activation Program Not Found", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                'Start the activation program and wait for it to exit
                Dim ActivationProcess As Process = Process.Start(ActivationExe, """" & Me.ProductKeyBox.Text.Trim & """")
                ' Process.Start can return Nothing, and that case falls through to the failure
                ' message. The key is wrapped in double quotes so it arrives as one argument even
                ' if it contains spaces.
                If ActivationProcess IsNot Nothing Then
                    'Wait for it to finish
                    ActivationProcess.WaitForExit(8000) 'Wait a maximum of 8 seconds for any network connectivity before an error is generated
                    ' If the process is still running when the wait ends, this counts as failure.
                    ' ExitCode is only read once the process has exited, because reading it
                    ' earlier throws.
                    If ActivationProcess.HasExited = True Then
                        'Check the result code
                        If ActivationProcess.ExitCode = 0 Then
                            'Success, activated. Restart now
                            MessageBox.Show("Product key activated successfully. The application will now restart", "Activation Successful", MessageBoxButton.OK, MessageBoxImage.Information)
                            ' A new instance is started from the running assembly's location
                            ' before this one shuts down. Exit Sub is needed because Shutdown does
                            ' not leave this method, and without it the failure message below
                            ' would also appear.
                            Process.Start(Application.ResourceAssembly.Location)
                            Application.Current.Shutdown()
                            Exit Sub
                        End If
                    End If
                End If
                'If here then activation failed
                MessageBox.Show("Product could not be activated due to an unknown error", "Activation Failed", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                MessageBox.Show("Invalid product key entered", "Invalid Key", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("Error validating product key: " & ex.Message, "Error Validating Product Key", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Gives the key box focus so the user can type straight away.
        Me.ProductKeyBox.Focus()
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Closes the dialog without starting activation.
        Me.DialogResult = False
    End Sub
End Class
