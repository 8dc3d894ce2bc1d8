Imports System.Windows
Imports System.Windows.Markup
Imports Prinovan.ActiveDirectory

''' <summary>
''' This dialog allows the user to select a specific path in AD
''' </summary>
Public Class SelectADObjectDialog


#Region "Properties"

    ''' <summary>
    ''' The path selected by the user, either the distinguished name of the users
    ''' selected account or the full ADSI path if an org unit is selected 
    ''' </summary>
    Public Property SelectedPath As String = String.Empty


    ''' <summary>
    ''' The domain to which we need to limit our selection
    ''' </summary>
    Public Property Domain As String = String.Empty


    ''' <summary>
    ''' If the user needs to log on with a username and password then these are the details
    ''' </summary>
    Public Property Username As String = String.Empty
    Public Property Password As String = String.Empty

#End Region


#Region "Initialisation"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' When we first load this dialog we need to load the icons for the OU and the Accounts buttons
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            AccountsImg.Source = Icons.UserImage
            OUImg.Source = Icons.OrgImage

        Catch ex As Exception
            ' A failure here only costs the icons. The dialog remains usable.
            MessageBox.Show("Error loading icons: " & ex.Message, "Error Loading Icons", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

#End Region


#Region "User Interaction"

    ''' <summary>
    ''' The user has clicked the option to cancel the dialog
    ''' </summary>
    Private Sub CancelBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        ' SelectedPath is left unchanged, so callers must check the result first.
        DialogResult = False
    End Sub


    ''' <summary>
    ''' OK opens the browser of the option chosen with the radio buttons, which returns the
    ''' choice the same way as its own button.
    ''' </summary>
    Private Sub OKBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        If AccountsRadio.IsChecked Then
            BrowseAccountsBtn_Click(sender, e)
        Else
            BrowseOUsBtn_Click(sender, e)
        End If
    End Sub


    ''' <summary>
    ''' The user wants to manually select a user, therefore we'll show our
    ''' Select AD Object Dialog to allow the user to select an account
    ''' </summary>
    Private Sub BrowseAccountsBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BrowseAccountsBtn.Click
        ' Qualified by Dialogs, so this is a separate dialog type and not this window, despite the
        ' similar name.
        Dim ofd As Dialogs.SelectAdObjectDialog
        Dim allowedTypes As List(Of DomainInfo.AdObjectType)

        Try
            ofd = New Dialogs.SelectAdObjectDialog
            ofd.AllowDomainChange = False
            ' With AllowDomainChange off, the picker is held to Domain.
            ofd.DefaultDomain = Domain
            ofd.SelectSingleAccount = True

            ' Credentials are passed only when a username is given. Otherwise Password is ignored.
            If Not String.IsNullOrEmpty(Username) Then
                ofd.Username = Username
                ofd.Password = Password
            End If

            allowedTypes = New List(Of DomainInfo.AdObjectType)

            allowedTypes.Add(DomainInfo.AdObjectType.UsersGroup)
            allowedTypes.Add(DomainInfo.AdObjectType.DomainUsersGroup)
            allowedTypes.Add(DomainInfo.AdObjectType.User)
            allowedTypes.Add(DomainInfo.AdObjectType.Service)
            allowedTypes.Add(DomainInfo.AdObjectType.ComputerGroup)
            allowedTypes.Add(DomainInfo.AdObjectType.DomainComputers)

            ofd.AllowedTypes = allowedTypes
            ofd.DefaultObjectTypeSelection = DomainInfo.AdObjectType.User
            ofd.Title = "Select AD Object"

            If ofd.ShowDialog Then
                ' SelectSingleAccount is set above, so only the first selected account is read. An
                ' account yields its distinguished name, while the container route yields whatever
                ' SelectedContainer returns.
                SelectedPath = ofd.SelectedAccounts(0).DistinguishedName
                ' Setting DialogResult closes this window. The caller gets True only once
                ' SelectedPath has been set.
                DialogResult = True
            End If

        Catch ex As Exception
            ' On failure SelectedPath keeps its previous value and this dialog stays open.
            MessageBox.Show("Error selecting AD object: " & ex.Message, "Error Selecting Object", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' The user wants to select an OU so we'll display our SelectContainer dialog
    ''' </summary>
    Private Sub BrowseOUsBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BrowseOUsBtn.Click
        Dim scd As Dialogs.SelectContainerDialog

        Try
            scd = New Dialogs.SelectContainerDialog

            scd.AllowMultipleSelections = False
            scd.Title = "Select OU or Container"
            scd.DomainName = Domain
            If Not String.IsNullOrEmpty(Username) Then
                scd.Username = Username
                scd.Password = Password
            End If

            scd.DoNotEscapeAdsiChars = True
            If scd.ShowDialog Then
                SelectedPath = scd.SelectedContainer
                DialogResult = True
            End If

        Catch ex As Exception
            MessageBox.Show("Error selecting OU: " & ex.Message, "Error Selecting OU", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region


#Region "Event Handlers"

    ''' <summary>
    ''' The user has changed the toggle buttons which determine which option they'll be selecting
    ''' </summary>
    Private Sub AccountsRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AccountsRadio.Checked
        ' The two radio buttons use different GroupNames, so WPF does not uncheck one when the
        ' other is checked. These handlers do it instead, and they ignore Checked events raised
        ' before the window has loaded.
        If IsLoaded Then
            ContainerRadio.IsChecked = False
        End If
    End Sub


    ''' <summary>
    ''' The user has changed the toggle buttons which determine which option they'll be selecting
    ''' </summary>
    Private Sub ContainerRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ContainerRadio.Checked
        If IsLoaded Then
            AccountsRadio.IsChecked = False
        End If
    End Sub

#End Region


End Class
