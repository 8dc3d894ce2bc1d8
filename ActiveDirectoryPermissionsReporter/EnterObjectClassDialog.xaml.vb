' Lets the user pick an Active Directory object class, either one of six common classes through
' radio buttons or any other class from a list read from the schema. The caller sets the
' connection properties, Prompt and optionally SelectedClassName before showing the window. On
' load, a preset name either selects its radio or is placed in the other box. Checking the Other
' radio starts a one-time background load of schema class names, which is marshalled back to the
' UI thread. OK writes the chosen name into SelectedClassName and closes with DialogResult True.
Imports System.Threading
Imports System.Windows
Imports Prinovan.ActiveDirectory.Permissions

Public Class EnterObjectClassDialog

    ''' <summary>
    ''' Domain, Username and Password are passed unchanged to ADSchemaEntry.GetAllClasses when the
    ''' class list is loaded.
    ''' </summary>
    Public Property Domain As String

    Public Property Username As String

    Public Property Password As String

    ''' <summary>
    ''' Holds the preselected class on the way in and the chosen class after OK. Window_Loaded
    ''' clears it when it matches a built-in radio, so LoadClassesFinished cannot later copy that
    ''' stale name into OtherBox.
    ''' </summary>
    Public Property SelectedClassName As String

    Public Property Prompt As String

    Private Sub CancelBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click

        Me.DialogResult = False

    End Sub

    ''' <summary>
    ''' Set before the worker starts, so the schema is queried at most once per dialog, even if
    ''' Other is checked repeatedly or the first load failed.
    ''' </summary>
    Dim _ClassesLoaded As Boolean = False

    ''' <summary>
    ''' The IsLoaded guard ignores Checked events raised before the window has loaded. Clearing the
    ''' six built-in radios by hand keeps Other as the only selected option.
    ''' </summary>
    Private Sub OtherRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OtherRadio.Checked

        'The "other object type" radio was checked by the user
        'Load the additional classes
        If Me.IsLoaded Then

            'OU radio button
            Me.OuRadio.IsChecked = False

            'Contact radio button
            Me.ContactRadio.IsChecked = False

            'Container radio button
            Me.ContainerRadio.IsChecked = False

            'Group radio button
            Me.GroupRadio.IsChecked = False

            'User radio button
            Me.UserRadio.IsChecked = False

            'Computer radio button
            Me.ComputerRadio.IsChecked = False

            If Me._ClassesLoaded = False Then

                Me.LoadingLbl.Visibility = Windows.Visibility.Visible

                Me._ClassesLoaded = True

                ' The schema query runs off the UI thread so the dialog stays responsive, and
                ' IsBackground lets the process exit without waiting for it.
                Dim loadclassesthread As New Thread(AddressOf LoadClasses)
                loadclassesthread.IsBackground = True
                loadclassesthread.Name = "LOAD_CLASSES_THREAD"
                loadclassesthread.Start()

            End If


        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and gathers sorted display names. On an exception only the message
    ''' is kept, with the list left as gathered so far, possibly empty. Finally guarantees
    ''' LoadClassesFinished runs, so the loading label is hidden even after a failure.
    ''' </summary>
    Private Sub LoadClasses()

        Dim ErrorMessage As String = String.Empty
        Dim ClassList As New List(Of String)

        Try

            Dim Schemes As List(Of ADSchemaEntry) = ADSchemaEntry.GetAllClasses(Me.Domain, Me.Username, Me.Password)

            ' A Nothing result yields an empty list and no error message.
            If Schemes IsNot Nothing Then

                For Each s As ADSchemaEntry In Schemes
                    ClassList.Add(s.DisplayName)
                Next

                ClassList.Sort()

            End If

        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally

            Me.LoadClassesFinished(ErrorMessage, ClassList)

        End Try

    End Sub

    ''' <summary>
    ''' First called from the worker, where CheckAccess is false, so it re-invokes itself
    ''' synchronously through the Dispatcher with the same arguments. The second, UI-thread call
    ''' does the work, and it skips all updates when IsLoaded is false.
    ''' </summary>
    Private Sub LoadClassesFinished(ByVal ErrorMessage As String, ByVal ClassList As List(Of String))

        If Me.Dispatcher.CheckAccess Then

            If Me.IsLoaded Then

                Me.LoadingLbl.Visibility = Windows.Visibility.Collapsed

                If Not String.IsNullOrEmpty(ErrorMessage) Then

                    MessageBox.Show("Error loading object class list from schema: " & ErrorMessage, _
                                    "Error Loading Class List", MessageBoxButton.OK, MessageBoxImage.Error)

                End If

                ' The list is bound even after an error, so the user can still type a class name
                ' by hand.
                Me.OtherBox.ItemsSource = ClassList

                ' Reapplies a non-built-in preset name once the list is bound, keeping the
                ' caller's class shown in the box.
                If Not String.IsNullOrEmpty(Me.SelectedClassName) Then
                    Me.OtherBox.Text = Me.SelectedClassName
                End If

            End If

        Else

            Me.Dispatcher.Invoke(New Action(Of String, List(Of String))(AddressOf LoadClassesFinished), ErrorMessage, ClassList)

        End If

    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Icon loading is isolated so a failure only shows a message and the dialog remains
        ' usable.
        Try

            Me.OuImg.Source = Prinovan.ActiveDirectory.Icons.OrgImage
            Me.ContainerImg.Source = Prinovan.ActiveDirectory.Icons.ContainerImage
            Me.UserImg.Source = Prinovan.ActiveDirectory.Icons.UserImage
            Me.GroupImg.Source = Prinovan.ActiveDirectory.Icons.GroupImage
            Me.ComputerImg.Source = Prinovan.ActiveDirectory.Icons.ComputerImage
            Me.ContactImg.Source = Prinovan.ActiveDirectory.Icons.ContactImage

        Catch ex As Exception

            MessageBox.Show("Error loading AD icons: " & ex.Message, _
                                "Error Loading Icons", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

        Me.PromptLbl.Text = Me.Prompt

        If Not String.IsNullOrEmpty(Me.SelectedClassName) Then

            ' Any name other than these six goes into OtherBox and checks OtherRadio, which
            ' triggers the schema load through OtherRadio_Checked.
            Select Case Me.SelectedClassName

                Case "organizationalUnit"
                    Me.OuRadio.IsChecked = True
                    Me.SelectedClassName = Nothing

                Case "container"
                    Me.ContainerRadio.IsChecked = True
                    Me.SelectedClassName = Nothing

                Case "user"
                    Me.UserRadio.IsChecked = True
                    Me.SelectedClassName = Nothing

                Case "computer"
                    Me.ComputerRadio.IsChecked = True
                    Me.SelectedClassName = Nothing

                Case "group"
                    Me.GroupRadio.IsChecked = True
                    Me.SelectedClassName = Nothing

                Case "contact"
                    Me.ContactRadio.IsChecked = True
                    Me.SelectedClassName = Nothing

                Case Else
                    Me.OtherBox.Text = Me.SelectedClassName
                    Me.OtherRadio.IsChecked = True

            End Select


        End If

    End Sub

    ''' <summary>
    ''' Validates before closing. If Other is checked with blank text, or no radio is checked, it
    ''' warns and returns, leaving the dialog open. Otherwise it maps the checked radio to its class
    ''' name, and setting DialogResult closes the window.
    ''' </summary>
    Private Sub OKBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKBtn.Click

        If Me.OtherRadio.IsChecked AndAlso String.IsNullOrWhiteSpace(Me.OtherBox.Text) Then
            MessageBox.Show("Please select an object class from the list or enter one manually", _
                            "No Object Class Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        Else

            If Me.OuRadio.IsChecked Then
                Me.SelectedClassName = "organizationalUnit"
            ElseIf Me.ContainerRadio.IsChecked Then
                Me.SelectedClassName = "container"
            ElseIf Me.UserRadio.IsChecked Then
                Me.SelectedClassName = "user"
            ElseIf Me.ComputerRadio.IsChecked Then
                Me.SelectedClassName = "computer"
            ElseIf Me.GroupRadio.IsChecked Then
                Me.SelectedClassName = "group"
            ElseIf Me.ContactRadio.IsChecked Then
                Me.SelectedClassName = "contact"
            ElseIf Me.OtherRadio.IsChecked Then
                Me.SelectedClassName = Me.OtherBox.Text
            Else
                MessageBox.Show("Please select an object type", _
                                "No Object Class Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

        End If

        Me.DialogResult = True

    End Sub

    Private Sub OuRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OuRadio.Checked
        Me.UncheckOtherRadio()
    End Sub

    ''' <summary>
    ''' Called from each built-in radio's Checked handler, mirroring OtherRadio_Checked so that
    ''' Other and the six built-in radios exclude each other once the window is loaded.
    ''' </summary>
    Private Sub UncheckOtherRadio()
        If Me.IsLoaded Then
            Me.OtherRadio.IsChecked = False
        End If
    End Sub

    Private Sub ContainerRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ContainerRadio.Checked
        Me.UncheckOtherRadio()
    End Sub

    Private Sub UserRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles UserRadio.Checked
        Me.UncheckOtherRadio()
    End Sub

    Private Sub GroupRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles GroupRadio.Checked
        Me.UncheckOtherRadio()
    End Sub

    Private Sub ComputerRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ComputerRadio.Checked
        Me.UncheckOtherRadio()
    End Sub

    Private Sub ContactRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ContactRadio.Checked
        Me.UncheckOtherRadio()
    End Sub

End Class
