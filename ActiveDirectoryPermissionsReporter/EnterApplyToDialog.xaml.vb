' A WPF dialog that lets the user choose how a permission filter applies: this object and all
' children, this object only, children only, or one specific schema class. The caller sets Domain,
' Username, Password and optionally SelectedApplyToType before showing it. Window_Loaded checks
' the radio button that matches the current value. OKBtn_Click builds a new FilterApplyToValue
' from the checked radio and closes with DialogResult True. The class list is fetched on a
' background thread the first time the specific-class radio is checked, and LoadClassesFinished
' brings the result back to the UI thread, fills the list and reselects the configured class.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Threading
Imports Prinovan.ActiveDirectory.Permissions

Class EnterApplyToDialog
    Inherits Window


    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String

    Public Property Prompt As String

    Public Property SelectedApplyToType As FilterApplyToValue

    ''' <summary>
    ''' Set when the load starts, not when it ends, so checking the class radio again during a
    ''' fetch, or after a failed one, never starts a second thread.
    ''' </summary>
    Private _ClassesLoaded As Boolean

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub LoadClasses()
        ' Runs on the worker thread; the Finally passes the error text and the list (Nothing if
        ' GetAllClasses threw) to LoadClassesFinished, so completion runs on success and failure
        ' alike.
        Dim ErrorMessage As String = String.Empty, ClassList As List(Of ADSchemaEntry) = Nothing
        Try
            ClassList = ADSchemaEntry.GetAllClasses(Domain, Username, Password)
        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            LoadClassesFinished(ErrorMessage, ClassList)
        End Try
    End Sub

    Private Sub LoadClassesFinished(ErrorMessage As String, ClassList As List(Of ADSchemaEntry))
        ' Called from the worker thread, CheckAccess is False and the Else branch re-invokes this
        ' same method through Dispatcher.Invoke, so the UI branch only ever runs on the window's
        ' thread.
        If Dispatcher.CheckAccess = True Then
            ' Results are applied only while the window is still loaded.
            If IsLoaded = True Then

                LoadingLbl.Visibility = Visibility.Collapsed

                If String.IsNullOrEmpty(ErrorMessage) = False Then
                    MessageBox.Show("Error loading class list from Active Directory: " & ErrorMessage, "Error Loading Classes", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' On failure ClassList is Nothing, so only the error message appears and the list
                ' stays empty.
                If ClassList IsNot Nothing Then
                    ChildClassBox.ItemsSource = ClassList
                    Try
                        'Try to select the selected class from the list
                        If SelectedApplyToType IsNot Nothing Then
                            If SelectedApplyToType.ApplyTo = PermissionEntry.ApplyToType.SpecificClassOnly Then
                                If SelectedApplyToType.SchemaEntry IsNot Nothing Then
                                    ' Matches by GUID, so the configured SchemaEntry need not be
                                    ' the same object as any entry in the list.
                                    For iClass = 0 To ClassList.Count - 1
                                        If ClassList(iClass).GUID = SelectedApplyToType.SchemaEntry.GUID Then
                                            ChildClassBox.SelectedIndex = iClass
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Error selecting currently configured value from list of classes: " & ex.Message, "Error Selecting Value", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End If
        Else
            Dispatcher.Invoke(New Action(Of String, List(Of ADSchemaEntry))(AddressOf LoadClassesFinished), ErrorMessage, ClassList)
        End If
    End Sub

    Private Sub ChildOnlyRadio_Checked(sender As Object, e As RoutedEventArgs) Handles ChildOnlyRadio.Checked
        ' Changes made before the window has loaded are ignored here.
        If IsLoaded = True Then
            'Unset any others so we can currently only select one value
            ChildClassRadio.IsChecked = False
        End If
    End Sub

    Private Sub ThisOnlyRadio_Checked(sender As Object, e As RoutedEventArgs) Handles ThisOnlyRadio.Checked
        If IsLoaded = True Then
            'Unset any others so we can currently only select one value
            ChildClassRadio.IsChecked = False
        End If
    End Sub

    Private Sub AllRadio_Checked(sender As Object, e As RoutedEventArgs) Handles AllRadio.Checked
        If IsLoaded = True Then
            'Unset any others so we can currently only select one value
            ChildClassRadio.IsChecked = False
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Set the current value in the control
        Try
            If SelectedApplyToType IsNot Nothing Then
                ' There is no Case Else, so any other ApplyTo value leaves the radios as the XAML
                ' sets them.
                Select Case SelectedApplyToType.ApplyTo
                    Case PermissionEntry.ApplyToType.ThisObjectAndAllChildren
                        AllRadio.IsChecked = True
                    Case PermissionEntry.ApplyToType.ThisObjectOnly
                        ThisOnlyRadio.IsChecked = True
                    Case PermissionEntry.ApplyToType.ChildrenOnly
                        ChildOnlyRadio.IsChecked = True
                    Case PermissionEntry.ApplyToType.SpecificClassOnly
                        ' This raises ChildClassRadio_Checked, which starts the class load whose
                        ' completion reselects the configured class.
                        ChildClassRadio.IsChecked = True
                End Select
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading current value in to window: " & ex.Message, "Error Loading Value", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Setting DialogResult here closes the dialog as cancelled.
            DialogResult = False
        End Try
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'Decide which ones are checked, then assign a new value
        If ChildClassRadio.IsChecked = True AndAlso ChildClassBox.SelectedItem Is Nothing Then
            MessageBox.Show("Please select an object class from the list", "No Class Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' If no radio is checked, SelectedApplyToType keeps its old value but the dialog still
        ' returns True.
        If AllRadio.IsChecked = True Then
            SelectedApplyToType = New FilterApplyToValue(PermissionEntry.ApplyToType.ThisObjectAndAllChildren, Nothing)
        ElseIf ChildOnlyRadio.IsChecked = True Then
            SelectedApplyToType = New FilterApplyToValue(PermissionEntry.ApplyToType.ChildrenOnly, Nothing)
        ElseIf ThisOnlyRadio.IsChecked = True Then
            SelectedApplyToType = New FilterApplyToValue(PermissionEntry.ApplyToType.ThisObjectOnly, Nothing)
        ElseIf ChildClassRadio.IsChecked = True Then
            ' The cast holds because ChildClassBox is filled only from the ADSchemaEntry list.
            SelectedApplyToType = New FilterApplyToValue(PermissionEntry.ApplyToType.SpecificClassOnly, CType(ChildClassBox.SelectedItem, ADSchemaEntry))
        End If

        DialogResult = True
    End Sub

    Private Sub ChildClassRadio_Checked(sender As Object, e As RoutedEventArgs) Handles ChildClassRadio.Checked
        If IsLoaded = True Then
            'Unset any others so we can currently only select one value
            AllRadio.IsChecked = False
            ThisOnlyRadio.IsChecked = False
            ChildOnlyRadio.IsChecked = False


            ' Once loaded, the list stays bound, so toggling back to this radio reuses it.
            If _ClassesLoaded = False Then
                _ClassesLoaded = True

                LoadingLbl.Visibility = Visibility.Visible

                ' The Active Directory query runs off the UI thread so the window stays
                ' responsive; IsBackground lets the process exit without waiting for it.
                Dim LoadClassesThread As New Thread(AddressOf LoadClasses)
                LoadClassesThread.IsBackground = True
                LoadClassesThread.Name = "LOAD_CLASSES_THREAD"
                LoadClassesThread.Start()
            End If
        End If
    End Sub
End Class
