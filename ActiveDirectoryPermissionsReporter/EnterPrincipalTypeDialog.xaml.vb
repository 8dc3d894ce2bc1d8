' Lets the caller ask the user for an Active Directory object type and read the choice back after
' the dialog closes. Before showing the dialog, the caller sets Prompt and can set SelectedType.
' Window_Loaded copies these into the label and the radio buttons. OKBtn_Click turns the checked
' radio button back into SelectedType before closing with True, and Cancel closes without changing
' it.
Imports System.Windows

Public Class EnterPrincipalTypeDialog
    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String
    Public Property SelectedType As Prinovan.ActiveDirectory.DomainInfo.AdObjectType?
    Public Property Prompt As String

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' If the icons fail to load, only a warning is shown. Loading carries on, so the prompt
        ' and the preselected type still apply.
        Try
            'Load images
            UserImg.Source = Prinovan.ActiveDirectory.Icons.UserImage
            GroupImg.Source = Prinovan.ActiveDirectory.Icons.GroupImage
            CompImg.Source = Prinovan.ActiveDirectory.Icons.ComputerImage
        Catch ex As Exception
            MessageBox.Show("Error loading AD icons: " & ex.Message, "Error Loading Icons", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try

        PromptLbl.Text = Prompt

        ' When SelectedType is Nothing, this code checks no radio button, so the XAML defaults
        ' stand. Any type other than the three listed, such as Unspecified, selects Other.
        If SelectedType IsNot Nothing Then
            If SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.Computer Then
                ComputerRadio.IsChecked = True
            ElseIf SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.WindowsGroup Then
                GroupRadio.IsChecked = True
            ElseIf SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.User Then
                UserRadio.IsChecked = True
            Else
                'Default to Other
                OtherRadio.IsChecked = True
            End If
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes the window, and ShowDialog returns False. SelectedType keeps
        ' whatever the caller passed in.
        DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' IsChecked is a nullable Boolean, and a Nothing value counts as false here. If no button
        ' is checked, the result is Unspecified, the same as choosing Other.
        If UserRadio.IsChecked Then
            SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.User
        ElseIf ComputerRadio.IsChecked Then
            SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.Computer
        ElseIf GroupRadio.IsChecked Then
            SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.WindowsGroup
        Else
            SelectedType = Prinovan.ActiveDirectory.DomainInfo.AdObjectType.Unspecified
        End If
        DialogResult = True
    End Sub
End Class
