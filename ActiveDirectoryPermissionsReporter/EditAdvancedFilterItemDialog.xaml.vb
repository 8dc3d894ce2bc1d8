' Provides a WPF dialog for creating or editing one advanced filter condition, made of a target
' property, an operator and a value, for either AD objects or permissions. Window_Loaded fills the
' property list and, when editing, restores the existing selection. Each property change rebuilds
' the operator list and clears the value, and each operator change clears the value.
' EditValueBtn_Click opens the value editor that suits the chosen property, and OKBtn_Click checks
' all three parts and writes them into SelectedCondition. The private fields hold the value being
' built, so the combo handlers and the value editors must keep them in step.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Permissions

''' <summary>
''' Code-behind for the dialog; callers set the public properties before ShowDialog and read
''' SelectedCondition after a True result.
''' </summary>
Public Class EditAdvancedFilterItemDialog

    ''' <summary>
    ''' Only changes the window and heading text to the "New" wording; it has no other effect on
    ''' behaviour.
    ''' </summary>
    Property IsNewCondition As Boolean
    ''' <summary>
    ''' Chooses between object and permission conditions: it decides which filter types are offered,
    ''' the prompt wording, and the IsObjectCondition flag written on OK.
    ''' </summary>
    Property IsObjectFilter As Boolean
    ''' <summary>
    ''' Domain and credentials are only passed on to the value entry dialogs that can browse the
    ''' directory.
    ''' </summary>
    Property Domain As String
    Property Username As String
    Property Password As String
    ''' <summary>
    ''' Input and output at once: when set before showing, that condition is loaded for editing, and
    ''' on OK it is filled in place, or created when it was Nothing.
    ''' </summary>
    Property SelectedCondition As FilterCondition
    Property IsFromFullAclQuery As Boolean

    ''' <summary>
    ''' Setting DialogResult closes a window shown with ShowDialog, which then returns False so the
    ''' caller knows to ignore SelectedCondition.
    ''' </summary>
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Each entry pairs the display text shown in the combo (Item1) with the enum value that is
    ''' stored (Item2); other code in this file reads only Item2, apart from the prompt built from
    ''' Item1.
    ''' </summary>
    Private _PropertyList As New ObservableCollection(Of Tuple(Of String, FilterCondition.FilterTargetType))
    ''' <summary>
    ''' Rebuilt from the selected property each time it changes, so it always holds only the
    ''' operators allowed for that property.
    ''' </summary>
    Private _OperatorList As New ObservableCollection(Of Tuple(Of String, FilterCondition.FilterOperator))
    ''' <summary>
    ''' Holds the value chosen in a value editor; its runtime type depends on the property (string,
    ''' Boolean, days, a nested FilterCondition and so on), and Nothing means no value has been
    ''' chosen yet.
    ''' </summary>
    Private _CurrentValue As Object

    ''' <summary>
    ''' Last property and operator applied; the SelectionChanged handlers compare against them so
    ''' that choosing the same entry again does not wipe the value.
    ''' </summary>
    Private _LastSelectedProperty? As FilterCondition.FilterTargetType
    Private _LastSelectedOperator? As FilterCondition.FilterOperator
    ''' <summary>
    ''' Extra options that some value editors return alongside the value; kept with _CurrentValue
    ''' and copied to the condition on OK.
    ''' </summary>
    Private _CurrentOptions As FilterCondition.FilterOption

    ''' <summary>
    ''' Fills the combos and, when editing, restores the existing condition; the order of steps
    ''' matters because selection changes fire the handlers below.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If IsNewCondition Then
            Me.Title = "New Advanced Filter Condition"
            Me.TitleLbl.Text = "New Advanced Filter Condition"
        End If

        If IsObjectFilter Then
            PromptLbl.Text = "Only find AD objects where: "
        End If

        'Load the list of available filter types and add them to the list of filter properties

        For Each targetType In FilterCondition.GetAllAvailableFilterTypes(IsObjectFilter)
            ' Entries follow the order GetAllAvailableFilterTypes returns, and the index loop
            ' below depends on that order to find the saved type.
            _PropertyList.Add(New Tuple(Of String, FilterCondition.FilterTargetType)(FilterCondition.GetDisplayTextForFilterType(targetType),
                                                                                      targetType))
        Next

        ' Both combos are bound to the observable collections, so later Clear and Add calls on the
        ' lists update the drop-downs directly.
        Me.PropertyCombo.ItemsSource = _PropertyList
        Me.OperatorCombo.ItemsSource = _OperatorList

        ' Only editing needs restoring; for a new condition the combos start with nothing selected
        ' and the operator list stays empty.
        If Me.SelectedCondition IsNot Nothing Then
            Try

                'Set the property/target 
                For i As Integer = 0 To _PropertyList.Count - 1
                    If _PropertyList(i).Item2 = Me.SelectedCondition.Type Then
                        ' Setting SelectedIndex raises PropertyCombo_SelectionChanged at once,
                        ' which fills _OperatorList; that is why the operator loop below can find
                        ' anything.
                        Me.PropertyCombo.SelectedIndex = i
                        Exit For
                    End If
                Next

                'Set the operator
                For i As Integer = 0 To _OperatorList.Count - 1
                    ' Selecting the operator raises OperatorCombo_SelectionChanged, which clears
                    ' the value because no previous operator is recorded yet; so the value must be
                    ' restored after this loop, not before.
                    If _OperatorList(i).Item2 = Me.SelectedCondition.Operator Then
                        Me.OperatorCombo.SelectedIndex = i
                        Exit For
                    End If
                Next

                'Set the value text
                Me.ValueBox.Text = Me.SelectedCondition.ValueDisplayTextWithOptions
                ' The stored value and options are copied back last, after both selection handlers
                ' have run and cleared them.
                Me._CurrentValue = Me.SelectedCondition.Value
                Me._CurrentOptions = Me.SelectedCondition.Options
            Catch ex As Exception
                ' A failure here still leaves the dialog open, with whatever parts had been
                ' restored before the error.
                MessageBox.Show("Error setting values from filter that is being edited: " & ex.Message,
                                "Error Setting UI Values",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Keeps the operator list and value in step with the chosen property; a real change resets
    ''' everything that depends on it.
    ''' </summary>
    Private Sub PropertyCombo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PropertyCombo.SelectionChanged
        ' No property means no operators or value can be valid, so all dependent state is cleared
        ' and the operator combo disabled.
        If PropertyCombo.SelectedItem Is Nothing Then
            OperatorCombo.IsEnabled = False
            _OperatorList.Clear()
            ValueBox.Clear()
            EditValueBtn.IsEnabled = False
            _CurrentValue = Nothing
            _CurrentOptions = Nothing

            _LastSelectedProperty = Nothing
            _LastSelectedOperator = Nothing

        Else
            Try
                OperatorCombo.IsEnabled = True
                'Update the available operator list
                If _LastSelectedProperty.HasValue AndAlso CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item2 = _LastSelectedProperty Then Exit Sub
                ' Re-selecting the same property, for example during loading, returns before this
                ' point so the operator and value are kept; only a different property goes on to
                ' reset below.
                _LastSelectedProperty = CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item2

                ' Clearing the operator list removes the selected operator as well, so a value
                ' chosen for the old property cannot be carried over.
                _OperatorList.Clear()
                EditValueBtn.IsEnabled = False
                ValueBox.Clear()
                _CurrentValue = Nothing
                _CurrentOptions = Nothing

                ' Example: switching from one property to another refills the list with only the
                ' second property's allowed operators, each paired with its display text.
                For Each oper In FilterCondition.GetAllowedOperatorsForFilterType(CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item2)
                    _OperatorList.Add(New Tuple(Of String, FilterCondition.FilterOperator)(FilterCondition.GetDisplayTextForOperator(oper), oper))
                Next
            Catch ex As Exception
                MessageBox.Show("Error getting allowed operator list for selected property: " & ex.Message,
                                "Error Getting Operators",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks property, operator and value in that order, stopping at the first missing one with a
    ''' message, so the dialog stays open until all three are present.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'Validate and save, then close dialog

        If PropertyCombo.SelectedItem Is Nothing Then
            MessageBox.Show("Please select the property that you would like to filter on",
                            "No Target Filter Property Selected",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If OperatorCombo.SelectedItem Is Nothing Then
            MessageBox.Show("Please select the operator that you would like to use to compare the value of each object/permission to your specified value",
                            "No Operator Selected",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The value is only set by the Edit Value button or by loading, and any property or
        ' operator change clears it, so this catches a value left over from an earlier choice.
        If _CurrentValue Is Nothing Then
            MessageBox.Show("Please select a value by using the Edit Value button",
                            "No Value Specified",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' A new condition object is made only when nothing was passed in; otherwise the caller's
        ' object is changed in place.
        If Me.SelectedCondition Is Nothing Then Me.SelectedCondition = New FilterCondition

        Me.SelectedCondition.Value = _CurrentValue
        ' Conditions built here are always marked as advanced rather than simple.
        Me.SelectedCondition.IsSimpleFilterCondition = False
        Me.SelectedCondition.IsObjectCondition = Me.IsObjectFilter
        Me.SelectedCondition.Type = CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item2
        Me.SelectedCondition.Operator = CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item2
        Me.SelectedCondition.Options = _CurrentOptions

        ' Setting DialogResult to True closes the dialog and makes ShowDialog return True to the
        ' caller.
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Clears the value when the operator really changes, since a value picked for one operator may
    ''' not suit another.
    ''' </summary>
    Private Sub OperatorCombo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OperatorCombo.SelectionChanged

        ' Runs when the operator list is cleared or emptied; it disables value entry and forgets
        ' the last operator, so the next selection counts as a change.
        If OperatorCombo.SelectedItem Is Nothing Then
            ValueBox.Clear()
            EditValueBtn.IsEnabled = False
            _CurrentValue = Nothing
            _LastSelectedOperator = Nothing
        Else
            Try
                EditValueBtn.IsEnabled = True

                'Update the selected operation (if this operator has changed), which will also clear the value
                If Not (_LastSelectedOperator.HasValue AndAlso CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item2 = _LastSelectedOperator) Then
                    ' Reached only when no operator was recorded or a different one was picked;
                    ' re-selecting the same operator skips this and keeps the value.
                    _LastSelectedOperator = CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item2

                    ValueBox.Clear()
                    _CurrentValue = Nothing
                End If
            Catch ex As Exception
                MessageBox.Show("Error updating UI for selected operator: " & ex.Message,
                                "Error Updating For Operator",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Opens the value editor that fits the selected property and, on OK, stores its result and
    ''' refreshes the value text. Special properties are handled first; the rest fall through to an
    ''' editor chosen by expected value type.
    ''' </summary>
    Private Sub EditValueBtn_Click(sender As Object, e As RoutedEventArgs) Handles EditValueBtn.Click

        Try
            ' The button is enabled only once an operator is selected, but both selections are
            ' checked again because the prompt and editor choice need them.
            If OperatorCombo.SelectedItem Is Nothing OrElse PropertyCombo.SelectedItem Is Nothing Then
                MessageBox.Show("Please select a property to filter on and an operator to use first",
                                "Invalid Selection",
                                MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                Exit Sub
            End If

            'Construct prompt text
            Dim PromptString As String = String.Empty

            ' Prompt is built from the two display texts; for example, property text P and
            ' operator text O on a permission filter give "Only include permissions where P O:".
            If Me.IsObjectFilter Then
                PromptString = "Only include objects where " & CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item1 & " " & _
                    CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item1 & ":"
            Else
                PromptString = "Only include permissions where " & CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item1 & " " & _
                    CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item1 & ":"
            End If

            'Determine data entry method and show value entry dialog
            Select Case CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item2

                ' Each case below handles a property that needs its own editor or settings, then
                ' uses Exit Sub so the generic value-type dispatch further down never runs for it.
                Case FilterCondition.FilterTargetType.ObjectOwnerUsername
                    Dim NameDialog As New EnterStringDialog

                    ' Passing the current value lets the editor open with the earlier entry when
                    ' the user edits again.
                    NameDialog.SelectedString = _CurrentValue
                    NameDialog.Prompt = PromptString
                    NameDialog.ShowBrowseButton = True
                    NameDialog.Domain = Me.Domain
                    NameDialog.Username = Me.Username
                    NameDialog.Password = Me.Password

                    If NameDialog.ShowDialog Then
                        _CurrentValue = NameDialog.SelectedString
                        _CurrentOptions = Nothing
                        ' The display text comes from FilterCondition for this target type, so
                        ' ValueBox shows the same form as the text loaded in Window_Loaded.
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.ObjectOwnerUsername,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Same string editor as the owner name, but with IsSid set so it works with a SID
                ' instead of a name.
                Case FilterCondition.FilterTargetType.ObjectOwnerSid
                    Dim SidDialog As New EnterStringDialog

                    SidDialog.SelectedString = _CurrentValue
                    SidDialog.Prompt = PromptString
                    SidDialog.Domain = Me.Domain
                    SidDialog.Username = Me.Username
                    SidDialog.Password = Me.Password
                    SidDialog.ShowBrowseButton = True
                    SidDialog.IsSid = True

                    If SidDialog.ShowDialog Then
                        _CurrentValue = SidDialog.SelectedString
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.ObjectOwnerSid,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Object class has its own picker, which is also given the directory credentials.
                Case FilterCondition.FilterTargetType.ObjectClass
                    Dim ClassDlg As New EnterObjectClassDialog

                    ClassDlg.Domain = Me.Domain
                    ClassDlg.Username = Me.Username
                    ClassDlg.Password = Me.Password

                    ClassDlg.SelectedClassName = _CurrentValue
                    ClassDlg.Prompt = PromptString

                    If ClassDlg.ShowDialog Then
                        _CurrentValue = ClassDlg.SelectedClassName
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.ObjectClass,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Principal editors also get the chosen operator and the current options, and
                ' their options are read back, unlike most other cases, which reset options to
                ' Nothing.
                Case FilterCondition.FilterTargetType.PermissionPrincipalSid
                    Dim PrincipalSidDialog As New EnterStringDialog

                    PrincipalSidDialog.SelectedString = _CurrentValue
                    PrincipalSidDialog.Prompt = PromptString
                    PrincipalSidDialog.IsPrincipalType = True
                    PrincipalSidDialog.IsSid = True
                    PrincipalSidDialog.SelectedOperator = CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item2
                    PrincipalSidDialog.Domain = Me.Domain
                    PrincipalSidDialog.Username = Me.Username
                    PrincipalSidDialog.Password = Me.Password
                    PrincipalSidDialog.Options = _CurrentOptions

                    If PrincipalSidDialog.ShowDialog Then
                        _CurrentValue = PrincipalSidDialog.SelectedString
                        ' Options come back from the editor together with the value and are kept
                        ' until OK writes them to the condition.
                        _CurrentOptions = PrincipalSidDialog.Options
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.PermissionPrincipalSid,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                Case FilterCondition.FilterTargetType.PermissionPrincipalUsername
                    Dim PrincipalNameDialog As New EnterStringDialog

                    PrincipalNameDialog.SelectedString = _CurrentValue
                    PrincipalNameDialog.Prompt = PromptString
                    PrincipalNameDialog.IsPrincipalType = True
                    PrincipalNameDialog.SelectedOperator = CType(OperatorCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterOperator)).Item2
                    PrincipalNameDialog.Options = _CurrentOptions
                    PrincipalNameDialog.Domain = Me.Domain
                    PrincipalNameDialog.Username = Me.Username
                    PrincipalNameDialog.Password = Me.Password

                    If PrincipalNameDialog.ShowDialog Then
                        _CurrentValue = PrincipalNameDialog.SelectedString
                        _CurrentOptions = PrincipalNameDialog.Options
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.PermissionPrincipalUsername,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Allow/deny is stored as a Boolean, where True is shown as "Allow" and False as
                ' "Deny".
                Case FilterCondition.FilterTargetType.PermissionAllowOrDeny
                    Dim AllowDenyDlg As New EnterBooleanDialog

                    ' CBool is applied only when a value exists, so a new condition leaves the
                    ' dialog's default selection in place.
                    If _CurrentValue IsNot Nothing Then AllowDenyDlg.SelectedValue = CBool(_CurrentValue)
                    AllowDenyDlg.Prompt = PromptString
                    AllowDenyDlg.CustomFalseText = "Deny"
                    AllowDenyDlg.CustomTrueText = "Allow"

                    If AllowDenyDlg.ShowDialog Then
                        _CurrentValue = AllowDenyDlg.SelectedValue
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.PermissionAllowOrDeny,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' An ACL condition's value is itself a full condition, edited by opening a nested
                ' copy of this same dialog with the current nested condition.
                Case FilterCondition.FilterTargetType.ObjectAcl
                    Dim ConditionDlg As New EditAdvancedFilterItemDialog

                    ConditionDlg.Domain = Me.Domain
                    ConditionDlg.Username = Me.Username
                    ConditionDlg.Password = Me.Password
                    ConditionDlg.IsFromFullAclQuery = True
                    ' When _CurrentValue is Nothing the nested dialog acts as a new-condition
                    ' editor and creates its own FilterCondition on OK.
                    ConditionDlg.SelectedCondition = _CurrentValue

                    If ConditionDlg.ShowDialog Then
                        ' The nested dialog fills or creates that condition, and the returned
                        ' object becomes this condition's value.
                        _CurrentValue = ConditionDlg.SelectedCondition
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterExpectedValueType.PermissionEntryFromFullAclType,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Apply-to value is chosen in its own dialog, which starts from the current value.
                Case FilterCondition.FilterTargetType.PermissionApplyTo
                    Dim ApplyToDialog As New EnterApplyToDialog

                    ApplyToDialog.Domain = Me.Domain
                    ApplyToDialog.Username = Me.Username
                    ApplyToDialog.Password = Me.Password
                    ApplyToDialog.Prompt = PromptString
                    ApplyToDialog.SelectedApplyToType = _CurrentValue

                    If ApplyToDialog.ShowDialog Then
                        _CurrentValue = ApplyToDialog.SelectedApplyToType
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.PermissionApplyTo,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Principal account type has its own picker, which is given no directory
                ' credentials.
                Case FilterCondition.FilterTargetType.PermissionPrincipalAccountType
                    Dim PrincipalTypeDlg As New EnterPrincipalTypeDialog

                    PrincipalTypeDlg.SelectedType = _CurrentValue
                    PrincipalTypeDlg.Prompt = PromptString

                    If PrincipalTypeDlg.ShowDialog Then
                        _CurrentValue = PrincipalTypeDlg.SelectedType
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.PermissionPrincipalAccountType,
                                                                            _CurrentValue)
                    End If
                    Exit Sub

                ' Every property not listed above reaches the second Select, which chooses an
                ' editor by expected value type instead of by property.
                Case Else
                    'Go to default handler for types below

            End Select


            'Default routine - based on expected value type
            Select Case FilterCondition.GetExpectedValueType(CType(PropertyCombo.SelectedItem, Tuple(Of String, FilterCondition.FilterTargetType)).Item2)

                ' This branch uses the plain Boolean editor with its default labels, unlike the
                ' allow/deny case above.
                Case FilterCondition.FilterExpectedValueType.BooleanType
                    Dim BooleanDlg As New EnterBooleanDialog

                    ' Same guard as allow/deny: CBool is applied only when a value exists.
                    If _CurrentValue IsNot Nothing Then BooleanDlg.SelectedValue = CBool(_CurrentValue)
                    BooleanDlg.Prompt = PromptString

                    If BooleanDlg.ShowDialog Then
                        _CurrentValue = BooleanDlg.SelectedValue
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterExpectedValueType.BooleanType,
                                                                            _CurrentValue)
                    End If

                Case FilterCondition.FilterExpectedValueType.StringType
                    Dim StringDialog As New EnterStringDialog
                    StringDialog.SelectedString = _CurrentValue

                    StringDialog.Prompt = PromptString

                    If StringDialog.ShowDialog Then
                        _CurrentValue = StringDialog.SelectedString
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterExpectedValueType.StringType,
                                                                            _CurrentValue)
                    End If

                ' Individual permission values come with options, so options are passed in and
                ' read back as in the principal cases.
                Case FilterCondition.FilterExpectedValueType.IndividualPermissionType

                    Dim PermissionDlg As New EnterPermissionDialog
                    PermissionDlg.Domain = Me.Domain
                    PermissionDlg.Username = Me.Username
                    PermissionDlg.Password = Me.Password

                    PermissionDlg.Prompt = PromptString
                    ' Existing options and permission are passed in so the editor opens showing
                    ' the previous choice.
                    PermissionDlg.Options = _CurrentOptions
                    PermissionDlg.SelectedPermission = _CurrentValue
                    If PermissionDlg.ShowDialog Then
                        _CurrentValue = PermissionDlg.SelectedPermission
                        _CurrentOptions = PermissionDlg.Options
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterTargetType.PermissionIndividualPermissionItem,
                                                                            _CurrentValue)
                    End If

                ' A number of days, for properties whose expected value type is days.
                Case FilterCondition.FilterExpectedValueType.DaysType
                    Dim DaysDlg As New EnterDaysDialog
                    DaysDlg.SelectedDays = _CurrentValue

                    DaysDlg.Prompt = PromptString

                    If DaysDlg.ShowDialog Then
                        _CurrentValue = DaysDlg.SelectedDays
                        _CurrentOptions = Nothing
                        ValueBox.Text = FilterCondition.GetValueDisplayText(FilterCondition.FilterExpectedValueType.DaysType,
                                                                            _CurrentValue)
                    End If

                ' Reached only when the property has none of the special editors and its expected
                ' value type has no case here; the value stays unchanged.
                Case Else
                    MessageBox.Show("Unrecognised filter condition type",
                                    "Invalid Filter Type",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)

            End Select

        Catch ex As Exception
            ' Any error while building the prompt or showing an editor is reported here, and the
            ' current value is left as it was.
            MessageBox.Show("Error validating settings and showing value entry dialog: " & ex.Message,
                            "Error Loading Value Entry Dialog",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try

    End Sub

End Class
