' A modal WPF dialog that lets the user pick one Active Directory permission type and, for the
' "specified" types, one schema entry (object class, property, extended right or validated write),
' plus an explicit-only filter option. Before showing it, the caller sets Domain, Username,
' Password and Prompt, and may set SelectedPermission and Options to preselect. Window_Loaded
' fills the permission combo and maps any preselected rights back to a combo entry through
' GetPermissionTypeFromAdRights. Choosing a "specified" type starts a background thread that
' fetches schema entries, and LoadCompleted hands the results back to the UI thread and caches
' them. OKBtn_Click turns the chosen entry into a FilterPermissionValue and closes the dialog with
' DialogResult True.
Imports System.Windows
Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' Interaction logic for EnterPermissionDialog.xaml
''' </summary>
Partial Public Class EnterPermissionDialog
    Inherits Window

    ''' <summary>
    ''' Selects which schema lookup StartLoad runs and which cache field LoadCompleted fills;
    ''' Unknown matches no branch in StartLoad and only raises an error message.
    ''' </summary>
    Private Enum LoadType
        Unknown = 0
        Classes = 1
        ExtendedRight = 2
        ValidatedRights = 3
        Properties = 4
    End Enum

#Region "Properties"

    ''' <summary>
    ''' Domain and the credentials below are read on the background loading thread and passed to
    ''' each ADSchemaEntry lookup.
    ''' </summary>
    Public Property Domain As String

    Public Property Username As String

    Public Property Password As String

    Public Property Options As FilterCondition.FilterOption

    ''' <summary>
    ''' Copied into PromptLbl once, when the window loads, so later changes are not shown.
    ''' </summary>
    Public Property Prompt As String

    ''' <summary>
    ''' Both input and output: if it is set before the dialog loads, its rights choose the
    ''' preselected combo entry, and OK replaces it with the user's choice; Cancel leaves it as it
    ''' was.
    ''' </summary>
    Public Property SelectedPermission As FilterPermissionValue

    ''' <summary>
    ''' Starts at 0, not -1, so if the first selection change picks index 0 (Full control), the
    ''' handler returns early without touching the schema panels.
    ''' </summary>
    Private _LastSelectedPermissionIndex As Integer = 0
#End Region

#Region "Cached properties"
    ''' <summary>
    ''' Each cache holds a sorted list filled only by a successful load in LoadCompleted, and stays
    ''' Nothing after a failed one, so the next selection of that type tries again.
    ''' </summary>
    Private _PropertyList As List(Of ADSchemaEntry)

    Private _RightsList As List(Of ADSchemaEntry)

    Private _ClassList As List(Of ADSchemaEntry)

    Private _ValidatedWriteList As List(Of ADSchemaEntry)
#End Region

#Region "Private functions"

    ''' <summary>
    ''' Reverses the mapping in OKBtn_Click. A missing target gives the "all" or untyped variant,
    ''' and a present target gives the specific one. For example, ReadProperty with Nothing maps to
    ''' ReadAllProperties, and with an entry maps to ReadSpecificProperty.
    ''' </summary>
    Private Function GetPermissionTypeFromAdRights(ByVal Permission As System.DirectoryServices.ActiveDirectoryRights, ByVal Target As ADSchemaEntry) As PermissionEntry.PermissionType
        ' Matches the exact enum value only, so a combined flag value such as ReadProperty Or
        ' WriteProperty hits Case Else, shows a message and falls through to return None.
        Select Case Permission
            Case DirectoryServices.ActiveDirectoryRights.CreateChild : If Target Is Nothing Then Return PermissionEntry.PermissionType.CreateAllChildObjects Else Return PermissionEntry.PermissionType.CreateSpecificChildObject
            Case DirectoryServices.ActiveDirectoryRights.Delete : Return PermissionEntry.PermissionType.Delete
            Case DirectoryServices.ActiveDirectoryRights.DeleteChild : If Target Is Nothing Then Return PermissionEntry.PermissionType.DeleteAllChildObjects Else Return PermissionEntry.PermissionType.DeleteSpecificChildObjects
            Case DirectoryServices.ActiveDirectoryRights.DeleteTree : Return PermissionEntry.PermissionType.DeleteSubTree
            Case DirectoryServices.ActiveDirectoryRights.ExtendedRight : If Target Is Nothing Then Return PermissionEntry.PermissionType.AllExtendedRights Else Return PermissionEntry.PermissionType.SpecificExtendedRights
            Case DirectoryServices.ActiveDirectoryRights.GenericAll : Return PermissionEntry.PermissionType.FullControl
            Case DirectoryServices.ActiveDirectoryRights.ListChildren : Return PermissionEntry.PermissionType.ListContents
            Case DirectoryServices.ActiveDirectoryRights.ListObject : Return PermissionEntry.PermissionType.List
            Case DirectoryServices.ActiveDirectoryRights.ReadControl : Return PermissionEntry.PermissionType.ReadPermissions
            Case DirectoryServices.ActiveDirectoryRights.ReadProperty : If Target Is Nothing Then Return PermissionEntry.PermissionType.ReadAllProperties Else Return PermissionEntry.PermissionType.ReadSpecificProperty
            Case DirectoryServices.ActiveDirectoryRights.Self : If Target Is Nothing Then Return PermissionEntry.PermissionType.AllValidatedWrites Else Return PermissionEntry.PermissionType.SpecificValidatedWrite
            Case DirectoryServices.ActiveDirectoryRights.WriteDacl : Return PermissionEntry.PermissionType.ModifyPermissions
            Case DirectoryServices.ActiveDirectoryRights.WriteOwner : Return PermissionEntry.PermissionType.ModifyOwner
            Case DirectoryServices.ActiveDirectoryRights.WriteProperty : If Target Is Nothing Then Return PermissionEntry.PermissionType.WriteAllProperties Else Return PermissionEntry.PermissionType.WriteSpecificProperty
            Case Else : MessageBox.Show("Unrecognised permission type " & Permission.ToString(), "Invalid Permission", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Select

        ' None is not in the combo list, so when preselecting, no entry matches and nothing is
        ' selected.
        Return PermissionEntry.PermissionType.None
    End Function
#End Region

#Region "Window event handlers"

    ''' <summary>
    ''' Setting DialogResult closes a dialog shown with ShowDialog; SelectedPermission and Options
    ''' are not changed here.
    ''' </summary>
    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        ' No permission type chosen: the message is shown and the dialog stays open, because
        ' DialogResult is not set.
        If PermissionTypeCombo.SelectedItem Is Nothing Then
            MessageBox.Show("Please select a permission type from the list", "No Permission Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' Item2 of the combo tuple holds the permission type. Each "all" type pairs its rights
        ' with Nothing, and each "specified" type pairs the same rights with the chosen schema
        ' entry, which is the pairing GetPermissionTypeFromAdRights reverses.
        Select Case CType(PermissionTypeCombo.SelectedItem, Tuple(Of String, PermissionEntry.PermissionType)).Item2
            Case PermissionEntry.PermissionType.FullControl : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.GenericAll, Nothing)
            Case PermissionEntry.PermissionType.ReadAllProperties : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ReadProperty, Nothing)
            Case PermissionEntry.PermissionType.WriteAllProperties : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.WriteProperty, Nothing)
            Case PermissionEntry.PermissionType.ReadSpecificProperty
                ' While a schema load is running, StartLoad disables this button, so the schema
                ' selection read here is only Nothing if the user made no choice or the load
                ' failed.
                If SchemaCombo.SelectedItem Is Nothing Then
                    MessageBox.Show("Please select a property from the list", "No Property Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
                ' SchemaCombo.SelectedItem is passed as an Object; its items are the ADSchemaEntry
                ' list set by LoadCompleted or taken from a cache.
                Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ReadProperty, SchemaCombo.SelectedItem)
            Case PermissionEntry.PermissionType.WriteSpecificProperty
                If SchemaCombo.SelectedItem Is Nothing Then
                    MessageBox.Show("Please select a property from the list", "No Property Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
                Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.WriteProperty, SchemaCombo.SelectedItem)
            Case PermissionEntry.PermissionType.CreateAllChildObjects : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.CreateChild, Nothing)
            Case PermissionEntry.PermissionType.CreateSpecificChildObject
                If SchemaCombo.SelectedItem Is Nothing Then
                    MessageBox.Show("Please select an object type from the list of AD object classes", "No Object Class Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If

                Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.CreateChild, SchemaCombo.SelectedItem)
            Case PermissionEntry.PermissionType.Delete : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.Delete, Nothing)
            Case PermissionEntry.PermissionType.DeleteAllChildObjects : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.DeleteChild, Nothing)
            Case PermissionEntry.PermissionType.DeleteSpecificChildObjects
                If SchemaCombo.SelectedItem Is Nothing Then
                    MessageBox.Show("Please select an object type from the list of AD object classes", "No Object Class Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If

                Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.DeleteChild, SchemaCombo.SelectedItem)
            Case PermissionEntry.PermissionType.DeleteSubTree : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.DeleteTree, Nothing)
            Case PermissionEntry.PermissionType.AllExtendedRights : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ExtendedRight, Nothing)
            Case PermissionEntry.PermissionType.SpecificExtendedRights
                If SchemaCombo.SelectedItem Is Nothing Then
                    MessageBox.Show("Please select an extended right from the list", "No Extended Right Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
                Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ExtendedRight, SchemaCombo.SelectedItem)
            Case PermissionEntry.PermissionType.ListContents : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ListChildren, Nothing)
            Case PermissionEntry.PermissionType.List : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ListObject, Nothing)
            Case PermissionEntry.PermissionType.ReadPermissions : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.ReadControl, Nothing)
            Case PermissionEntry.PermissionType.AllValidatedWrites : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.Self, Nothing)
            Case PermissionEntry.PermissionType.SpecificValidatedWrite
                If SchemaCombo.SelectedItem Is Nothing Then
                    MessageBox.Show("Please select a validated write from the list", "No Validated Write Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
                Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.Self, SchemaCombo.SelectedItem)
            Case PermissionEntry.PermissionType.ModifyPermissions : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.WriteDacl, Nothing)
            Case PermissionEntry.PermissionType.ModifyOwner : Me.SelectedPermission = New FilterPermissionValue(DirectoryServices.ActiveDirectoryRights.WriteOwner, Nothing)
            ' Returns without setting DialogResult, so the dialog stays open and
            ' SelectedPermission keeps its previous value.
            Case Else : MessageBox.Show("Invalid permission selected", "Invalid Permission", MessageBoxButton.OK, MessageBoxImage.Exclamation) : Return
        End Select

        ' IsChecked is a nullable Boolean; anything other than True gives None.
        If ExplicitChk.IsChecked Then
            ' Options is written only on a successful OK, after SelectedPermission, so a Cancel
            ' leaves both as the caller set them.
            Me.Options = FilterCondition.FilterOption.ExplicitOnly
        Else
            Me.Options = FilterCondition.FilterOption.None
        End If

        ' Setting DialogResult to True closes the dialog; it is reached only after a valid
        ' permission, and where needed a schema entry, has been stored.
        Me.DialogResult = True
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Runs once on Loaded, so the caller must set Prompt, Options and SelectedPermission
        ' before the window is shown.
        Me.PromptLbl.Text = Me.Prompt

        'Populate the permission type combo box
        Dim Types As New List(Of Tuple(Of String, PermissionEntry.PermissionType))

        ' List order sets combo indices, and the preselection loop below searches this same list,
        ' so reordering changes indices but not which type gets selected. None is left out, so an
        ' unrecognised rights value matches no entry.
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Full control", PermissionEntry.PermissionType.FullControl))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Read all properties", PermissionEntry.PermissionType.ReadAllProperties))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Write all properties", PermissionEntry.PermissionType.WriteAllProperties))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Read specified property", PermissionEntry.PermissionType.ReadSpecificProperty))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Write specified property", PermissionEntry.PermissionType.WriteSpecificProperty))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("All extended rights", PermissionEntry.PermissionType.AllExtendedRights))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Specified extended right", PermissionEntry.PermissionType.SpecificExtendedRights))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("All validated writes", PermissionEntry.PermissionType.AllValidatedWrites))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Specified validated write", PermissionEntry.PermissionType.SpecificValidatedWrite))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Create child objects", PermissionEntry.PermissionType.CreateAllChildObjects))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Create child objects of specified type", PermissionEntry.PermissionType.CreateSpecificChildObject))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Delete", PermissionEntry.PermissionType.Delete))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Delete child objects", PermissionEntry.PermissionType.DeleteAllChildObjects))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Delete child objects of specified type", PermissionEntry.PermissionType.DeleteSpecificChildObjects))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Delete subtree", PermissionEntry.PermissionType.DeleteSubTree))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("List contents", PermissionEntry.PermissionType.ListContents))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("List", PermissionEntry.PermissionType.List))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Read permissions", PermissionEntry.PermissionType.ReadPermissions))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Modify permissions", PermissionEntry.PermissionType.ModifyPermissions))
        Types.Add(New Tuple(Of String, PermissionEntry.PermissionType)("Modify owner", PermissionEntry.PermissionType.ModifyOwner))

        Me.PermissionTypeCombo.ItemsSource = Types

        ' Only ExplicitOnly sets the checkbox; any other option leaves the checkbox as the markup
        ' sets it.
        If Me.Options = FilterCondition.FilterOption.ExplicitOnly Then
            ExplicitChk.IsChecked = True
        End If

        If Not Me.SelectedPermission Is Nothing Then
            ' Example: AdRights WriteProperty with a SchemaEntry converts to
            ' WriteSpecificProperty, which is index 4 in Types; setting SelectedIndex to 4 raises
            ' SelectionChanged, and that starts the property load.
            Dim Converted As PermissionEntry.PermissionType = GetPermissionTypeFromAdRights(Me.SelectedPermission.AdRights, Me.SelectedPermission.SchemaEntry)

            For i As Integer = 0 To Types.Count - 1
                If Types(i).Item2 = Converted Then
                    PermissionTypeCombo.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

#Region "Loading schema entries"

    ''' <summary>
    ''' Runs on the UI thread. It hides the schema combo and disables OK and the permission combo so
    ''' the user can neither submit nor switch type until LoadCompleted turns them back on.
    ''' </summary>
    Private Sub StartLoad(ByVal StartSub As LoadType)
        Me.LoadingPanel.Visibility = Windows.Visibility.Visible
        Me.OKBtn.IsEnabled = False
        Me.PermissionTypeCombo.IsEnabled = False
        Me.SchemaCombo.Visibility = Windows.Visibility.Hidden
        Dim Activity As System.Threading.Thread = Nothing

        ' Each branch picks the loader for one LoadType; every loader ends by calling
        ' LoadCompleted with its own LoadType, and that value tells it which cache to fill.
        If StartSub = LoadType.Classes Then
            Activity = New System.Threading.Thread(AddressOf Me.LoadClasses)
        ElseIf StartSub = LoadType.ExtendedRight Then
            Activity = New System.Threading.Thread(AddressOf Me.LoadExtendedRights)
        ElseIf StartSub = LoadType.Properties Then
            Activity = New System.Threading.Thread(AddressOf Me.LoadProperties)
        ElseIf StartSub = LoadType.ValidatedRights Then
            Activity = New System.Threading.Thread(AddressOf Me.LoadValidatedWrites)
        Else
            MessageBox.Show("Internal error: Invalid load type requested", "Invalid Load Type Specified", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' As a background thread it does not keep the process alive if the window closes while a
        ' directory query is still running.
        Activity.IsBackground = True
        Activity.Name = "LOAD_SCHEMA_ENTRIES_THREAD"
        Activity.Start()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Any exception is turned into its message, and Finally makes sure
    ''' LoadCompleted runs in every case, either with a list and an empty message or with Nothing
    ''' and the error text.
    ''' </summary>
    Private Sub LoadClasses()
        Dim ErrorMsg As String = String.Empty
        Dim ClassList As List(Of ADSchemaEntry) = Nothing

        Try : ClassList = ADSchemaEntry.GetAllClasses(Me.Domain, Me.Username, Me.Password)
        Catch ex As Exception : ErrorMsg = ex.Message
        Finally : LoadCompleted(ErrorMsg, LoadType.Classes, ClassList)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadClasses, fetching schema properties into the Properties cache.
    ''' </summary>
    Private Sub LoadProperties()
        Dim ErrorMsg As String = String.Empty
        Dim PropertyList As List(Of ADSchemaEntry) = Nothing

        Try : PropertyList = ADSchemaEntry.GetAllProperties(Me.Domain, Me.Username, Me.Password)
        Catch ex As Exception : ErrorMsg = ex.Message
        Finally : LoadCompleted(ErrorMsg, LoadType.Properties, PropertyList)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadClasses, fetching extended rights into the ExtendedRight cache.
    ''' </summary>
    Private Sub LoadExtendedRights()
        Dim ErrorMsg As String = String.Empty
        Dim ERList As List(Of ADSchemaEntry) = Nothing

        Try : ERList = ADSchemaEntry.GetAllExtendedRights(Me.Domain, Me.Username, Me.Password)
        Catch ex As Exception : ErrorMsg = ex.Message
        Finally : LoadCompleted(ErrorMsg, LoadType.ExtendedRight, ERList)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadClasses, fetching validated writes into the ValidatedRights cache.
    ''' </summary>
    Private Sub LoadValidatedWrites()
        Dim ErrorMsg As String = String.Empty
        Dim VwList As List(Of ADSchemaEntry) = Nothing

        Try : VwList = ADSchemaEntry.GetAllValidatedWrites(Me.Domain, Me.Username, Me.Password)
        Catch ex As Exception : ErrorMsg = ex.Message
        Finally : LoadCompleted(ErrorMsg, LoadType.ValidatedRights, VwList)
        End Try
    End Sub

    Private Sub LoadCompleted(ByVal ErrorMessage As String, ByVal CacheType As LoadType, ByVal Results As List(Of ADSchemaEntry))
        ' When called from the worker thread, CheckAccess is False, so the call goes to the Else
        ' branch, which marshals the same arguments through Dispatcher.Invoke and runs this method
        ' again on the UI thread.
        If Me.Dispatcher.CheckAccess Then
            ' If the window has already unloaded when the load finishes, the results are dropped,
            ' so no control is updated and no cache is filled.
            If Not Me.IsLoaded Then Exit Sub
            Me.LoadingPanel.Visibility = Windows.Visibility.Hidden
            Me.SchemaCombo.Visibility = Windows.Visibility.Visible
            Me.PermissionTypeCombo.IsEnabled = True
            Me.OKBtn.IsEnabled = True
            ' Cleared first so that after an error the combo shows nothing rather than a list from
            ' an earlier type.
            Me.SchemaCombo.ItemsSource = Nothing

            If Not String.IsNullOrEmpty(ErrorMessage) Then
                MessageBox.Show("Error loading list of potential selections from Active Directory: " & ErrorMessage, "Error Populating List", MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf Not Results Is Nothing Then
                ' Sorts in place using ADSchemaEntry's own comparison, so both the combo and the
                ' cached copy hold the sorted order and cached reuse needs no second sort.
                Results.Sort()
                Me.SchemaCombo.ItemsSource = Results

                Select Case CacheType
                    Case LoadType.Classes : _ClassList = Results
                    Case LoadType.ExtendedRight : _RightsList = Results
                    Case LoadType.Properties : _PropertyList = Results
                    Case LoadType.ValidatedRights : _ValidatedWriteList = Results
                End Select
            End If
        Else
            ' Invoke blocks the worker thread until the UI thread has run the call, so the thread
            ' ends only after the controls are updated.
            Me.Dispatcher.Invoke(New Action(Of String, LoadType, List(Of ADSchemaEntry))(AddressOf LoadCompleted), New Object() {ErrorMessage, CacheType, Results})
        End If
    End Sub

#End Region

#Region "Visibility of the property/object class picker"

    Private Sub PermissionTypeCombo_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PermissionTypeCombo.SelectionChanged
        ' Returns early when the index is unchanged or nothing is selected, so reselecting the
        ' same type does not start another load.
        If PermissionTypeCombo.SelectedIndex = _LastSelectedPermissionIndex OrElse PermissionTypeCombo.SelectedItem Is Nothing Then Return

        _LastSelectedPermissionIndex = PermissionTypeCombo.SelectedIndex

        Select Case CType(PermissionTypeCombo.SelectedItem, Tuple(Of String, PermissionEntry.PermissionType)).Item2
            'Classes
            Case PermissionEntry.PermissionType.CreateSpecificChildObject, PermissionEntry.PermissionType.DeleteSpecificChildObjects
                Me.SchemaPanel.Visibility = Windows.Visibility.Visible
                Me.SchemaPromptLbl.Text = "Object class: "

                ' The class case reads its cache here and skips the directory query; the other
                ' "specified" cases below call StartLoad on every change of type.
                If _ClassList Is Nothing Then
                    StartLoad(LoadType.Classes)
                Else
                    'We already have a cached copy of the schema entries
                    Me.SchemaCombo.ItemsSource = _ClassList
                End If

            'Properties
            Case PermissionEntry.PermissionType.ReadSpecificProperty, PermissionEntry.PermissionType.WriteSpecificProperty
                Me.SchemaPanel.Visibility = Windows.Visibility.Visible
                Me.SchemaPromptLbl.Text = "Property: "
                StartLoad(LoadType.Properties)

            'Validated writes
            Case PermissionEntry.PermissionType.SpecificValidatedWrite
                Me.SchemaPanel.Visibility = Windows.Visibility.Visible
                Me.SchemaPromptLbl.Text = "Validated write: "
                StartLoad(LoadType.ValidatedRights)

            'Extended rights
            Case PermissionEntry.PermissionType.SpecificExtendedRights
                Me.SchemaPanel.Visibility = Windows.Visibility.Visible
                Me.SchemaPromptLbl.Text = "Extended right: "
                StartLoad(LoadType.ExtendedRight)

            ' Types with no schema target hide both the picker and the loading indicator; any
            ' SchemaCombo selection is left as is, and OKBtn_Click does not read it for these
            ' types.
            Case Else
                Me.SchemaPanel.Visibility = Windows.Visibility.Hidden
                Me.LoadingPanel.Visibility = Windows.Visibility.Hidden
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Shows the help window without blocking, so the dialog stays usable while the help is open.
    ''' </summary>
    Private Sub ExplainExplicitChk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Help As New HelpWindow
        Help.Subject = HelpWindow.HelpSubject.ExplicitPermissionsOnly
        Help.Show()
    End Sub
End Class
