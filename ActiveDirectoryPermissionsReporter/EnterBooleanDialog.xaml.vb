' A WPF dialog asking a true/false question; the caller sets Prompt, optional label texts and
' SelectedValue, Window_Loaded applies them, and OKBtn_Click stores whether TrueRadio is checked.
Imports System.Windows
Imports System.Windows.Controls

Class EnterBooleanDialog
    Inherits Window

    Public Property SelectedValue As Boolean?
    Public Property CustomTrueText As String
    Public Property CustomFalseText As String
    Public Property Prompt As String

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' CBool turns an unset IsChecked (Nothing) into False, so OK always yields True or False.
        SelectedValue = CBool(TrueRadio.IsChecked)
        DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If String.IsNullOrEmpty(CustomFalseText) = False Then
            FalseLbl.Text = CustomFalseText
        End If
        If String.IsNullOrEmpty(CustomTrueText) = False Then
            TrueLbl.Text = CustomTrueText
        End If

        PromptLbl.Text = Prompt


        If SelectedValue IsNot Nothing Then
            ' Only False is applied; True or Nothing leaves the radios as the XAML sets them.
            If Not SelectedValue Then
                FalseRadio.IsChecked = True
            End If
        End If
    End Sub
End Class
