' Asks for a number of days under a prompt the caller supplies. The caller may preset SelectedDays
' and reads it back after ShowDialog returns True.
Imports System.Windows

Public Class EnterDaysDialog

    Public Property SelectedDays As Integer
    Public Property Prompt As String


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PromptLbl.Text = Prompt
        ValueBox.Focus()
        ' Comparing with Nothing means comparing with 0, so a preset of zero leaves the box empty.
        If SelectedDays <> Nothing Then
            ValueBox.Text = CStr(SelectedDays)
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If String.IsNullOrWhiteSpace(ValueBox.Text) OrElse Not IsNumeric(ValueBox.Text) Then
            MessageBox.Show("Please enter a valid number of days", "Invalid Input", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            ' IsNumeric also accepts decimals, and CInt rounds them to even: "2.5" becomes 2.
            SelectedDays = CInt(ValueBox.Text)
            Me.DialogResult = True
        End If
    End Sub

End Class
