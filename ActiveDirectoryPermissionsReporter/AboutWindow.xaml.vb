' An About dialog. On load it fills three labels with the assembly version, a fixed build-date
' string and the edition name from Core. Its link and close handlers open the product web page in
' the default browser or close the window.
Imports System.Windows
Public Class AboutWindow
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The version comes from the assembly's version attribute through My.Application.Info, so
        ' it tracks the built assembly rather than a literal.
        Me.VersionLbl.Text = My.Application.Info.Version.ToString
        Me.BuildDateLbl.Text = "17th January 2020"
        Me.EditionLbl.Text = Core.EditionDisplayName
    End Sub

    Private Sub WebsiteLnk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            'Load the prinovan webpage
            Process.Start("http://www.prinovan.com/Software.html")
        Catch ex As Exception
            ' If no browser or URL handler can be launched, Process.Start throws, and the error is
            ' shown in a message box instead of escaping the click handler.
            MessageBox.Show("Error launching browser:" & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CancelBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub
End Class
