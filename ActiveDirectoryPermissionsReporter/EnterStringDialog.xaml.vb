' A WPF dialog collects one text value for a filter condition, with an optional group-membership
' setting. The caller sets the properties before showing it, and Window_Loaded uses them to decide
' whether the browse button and membership options appear and to prefill an earlier value.
' Browsing opens an Active Directory picker limited to Domain and copies the chosen principal's
' SID or name into the text box. Confirming checks the text, sets Options from the radio buttons
' and returns the value through SelectedString with DialogResult True.
Imports System.Windows
Imports Prinovan.ActiveDirectory.DomainInfo
Imports Prinovan.ActiveDirectory.Permissions

Public Class EnterStringDialog
    Public Property SelectedString As String
    Public Property Prompt As String
    Public Property IsPrincipalType As Boolean
    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String
    Public Property IsSid As Boolean
    Public Property Options As FilterCondition.FilterOption
    Public Property ShowBrowseButton As Boolean
    Public Property SelectedOperator As FilterCondition.FilterOperator

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes a modal dialog, and the caller's ShowDialog returns False.
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        ' Empty or whitespace-only input leaves the dialog open and SelectedString unchanged.
        If String.IsNullOrWhiteSpace(Me.ValueBox.Text) Then
            MessageBox.Show("Please enter a value", "No Value Entered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

       

        Options = FilterCondition.FilterOption.None
        ' Radio buttons are read for a principal with Equals, or for DoesNotEqual with any type.
        ' If neither radio is checked, Options stays None.
        If (Me.IsPrincipalType AndAlso Me.SelectedOperator = FilterCondition.FilterOperator.Equals) OrElse Me.SelectedOperator = FilterCondition.FilterOperator.DoesNotEqual Then
            If Me.DirectGroupRadio.IsChecked Then
                Options = FilterCondition.FilterOption.CheckDirectGroupMembers
            ElseIf Me.NestedGroupRadio.IsChecked Then
                Options = FilterCondition.FilterOption.CheckAllGroupMembers
            End If
        Else
            Options = FilterCondition.FilterOption.None
        End If

        Me.SelectedString = ValueBox.Text
        Me.DialogResult = True

    End Sub


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Me.PromptLbl.Text = Prompt


        If Me.IsPrincipalType Then

            Me.BrowseBtn.Visibility = Windows.Visibility.Visible
            Me.AdImg.Source = Prinovan.ActiveDirectory.Icons.UserImage

            ' Membership options appear only for principal values compared with Equals or
            ' DoesNotEqual.
            If Me.SelectedOperator = FilterCondition.FilterOperator.Equals OrElse Me.SelectedOperator = FilterCondition.FilterOperator.DoesNotEqual Then
                Me.OptionsPanel.Visibility = Windows.Visibility.Visible
            End If
            
        End If

        ' Non-principal values get the browse button only when the caller asks for it.
        If Me.ShowBrowseButton AndAlso Not Me.IsPrincipalType Then
            Me.BrowseBtn.Visibility = Windows.Visibility.Visible
            Me.AdImg.Source = Prinovan.ActiveDirectory.Icons.UserImage

        End If

        'If a value has been passed in for SelectedString, insert it in the textbox and check the appropriate options button
        If Not String.IsNullOrEmpty(SelectedString) Then
            Me.ValueBox.Text = Me.SelectedString
            If Me.Options = FilterCondition.FilterOption.CheckAllGroupMembers Then
                Me.NestedGroupRadio.IsChecked = True
            ElseIf Me.Options = FilterCondition.FilterOption.CheckDirectGroupMembers Then
                Me.DirectGroupRadio.IsChecked = True
            End If

        End If

        Me.ValueBox.Focus()

    End Sub

    Private Sub BrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseBtn.Click

        Dim Dlg = New Prinovan.ActiveDirectory.Dialogs.SelectAdObjectDialog With {.Title = "Select Security Principal", .SelectSingleAccount = True}
        Dlg.AllowedTypes = New List(Of AdObjectType) From {AdObjectType.WindowsGroup, AdObjectType.User, AdObjectType.Computer, AdObjectType.ForeignSecurityPrincipal, AdObjectType.WellKnownSecurityPrincipal}
        Dlg.AllowDomainChange = False
        Dlg.DefaultDomain = Domain
        ' Credentials go to the picker only when a username is supplied.
        If Not String.IsNullOrEmpty(Username) Then
            Dlg.Username = Username
            Dlg.Password = Password
        End If
        Dlg.DefaultObjectTypeSelection = AdObjectType.User

        ' The picker allows a single selection, so index 0 is the chosen principal.
        If Dlg.ShowDialog Then


            If Me.IsSid Then

                Me.ValueBox.Text = Dlg.SelectedAccounts(0).SidStringForm

            Else

                ' For example, NetBIOS domain "CORP" and principal "Admins" give "CORP\Admins".
                ' Without a NetBIOS domain, the bare name is used.
                If String.IsNullOrEmpty(Dlg.SelectedAccounts(0).NetbiosDomainName) Then
                    Me.ValueBox.Text = Dlg.SelectedAccounts(0).PrincipalName
                Else
                    Me.ValueBox.Text = Dlg.SelectedAccounts(0).NetbiosDomainName & "\" & Dlg.SelectedAccounts(0).PrincipalName
                End If
            End If

        End If

    End Sub
End Class
