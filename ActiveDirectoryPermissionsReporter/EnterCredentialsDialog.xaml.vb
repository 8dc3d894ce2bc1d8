' Asks for alternate logon credentials for a domain in a modal window. The caller sets Domain and
' Description, and may preset Username and Password, before showing it. Loaded copies these into
' the controls and fills the username list from Core.RememberedUsernames. OK writes Username and
' Password back, or Nothing for both to mean the current logon, and then closes the window with a
' True result.
Imports System.Windows.Threading
Imports System.Windows

Public Class EnterCredentialsDialog

    Public Property Username As String
    Public Property Password As String
    Public Property Domain As String
    Public Property Description As String


    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        ' IsChecked is a nullable Boolean, so an unset state counts as not checked here.
        If AltRadio.IsChecked Then
            If String.IsNullOrWhiteSpace(UsernameCombo.Text) OrElse String.IsNullOrWhiteSpace(PassBox.Password) Then
                MessageBox.Show("Please enter a username and password or choose to use your current logon credentials", "No Username or Password Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            ElseIf String.IsNullOrWhiteSpace(UsernameCombo.Text) Then
                Username = Nothing
                Password = Nothing
            Else
                Username = UsernameCombo.Text
                Password = PassBox.Password
            End If
        Else
            ' Leaving both as Nothing tells the caller to use the current logon credentials.
            Username = Nothing
            Password = Nothing
        End If

        ' Setting DialogResult closes the dialog and makes ShowDialog return True; the earlier
        ' Exit Sub keeps the window open so the user can fix the input.
        Me.DialogResult = True

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If Not String.IsNullOrEmpty(Description) Then
            DescriptionLbl.Text = Description
        End If

        UsernameCombo.ItemsSource = Core.RememberedUsernames

        If Not String.IsNullOrWhiteSpace(Domain) Then
            DomainLbl.Text = Domain
        End If

        ' A preset username selects the alternate-credentials option and puts focus on the
        ' password box, so the user usually only has to type the password.
        If Not String.IsNullOrWhiteSpace(Username) Then
            AltRadio.IsChecked = True
            UsernameCombo.Text = Username
            If Not String.IsNullOrWhiteSpace(Password) Then PassBox.Password = Password
            PassBox.Focus()
        End If

    End Sub

End Class
