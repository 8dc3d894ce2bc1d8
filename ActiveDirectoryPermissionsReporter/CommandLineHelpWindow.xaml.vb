''' <summary>
''' A static help dialog whose only behaviour is closing when its Close button is clicked.
''' </summary>
Public Class CommandLineHelpWindow

    Private Sub CloseBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CloseBtn.Click
        Me.Close()
    End Sub

End Class
